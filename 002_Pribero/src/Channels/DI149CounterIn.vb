'=============================================================================================
'   File                : DI149CounterIn.vb
'---------------------------------------------------------------------------------------------
'
'   Environment         : Visual Basic .NET Framework 4
'
'=============================================================================================
Imports System.Threading

Imports Pribero.Devices

Namespace Channels
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Provides a specific context in which to interpret an allowable range
    ''' of data values in a sample.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class DI149CounterIn
        Implements Pribero.Channels.ICounter, Pribero.Channels.IIn

        ''' <summary>
        ''' Owning device. GetData, Reset and the SampleRate setter cast it to DI149 and reach into
        ''' its channel list, connection and shared indices. The same instance is also the lock
        ''' object for every buffer access in this class.
        ''' </summary>
        Dim _Device As Pribero.Devices.IDevice
        Dim _Enabled As Boolean
        ''' <summary>
        ''' Starts at 0 and is Friend so device code can assign the real position. The SampleRate
        ''' setter expects this channel to be item 10 of the device's channel list.
        ''' </summary>
        Friend _Number As Integer

        Dim _AcquisitionMethod As OversamplingMethod

        Dim _OverSamplingFactor As Double

        Dim _UnitsRange As New Range(Of Double)
        Dim _InputLevel As New Range(Of Double)

        Dim _InputRange As New Range(Of Double)
        Dim _DataRange As New Range(Of Double)

        Friend _slope As Double
        Friend _offset As Double

        ''' <summary>
        ''' Ring buffer of 1,000,000 samples. Every wrap test in GetData and
        ''' CalculateAvailablePoints uses the literal 1000000, so changing the array size means
        ''' changing those constants as well.
        ''' </summary>
        Friend _channelBuffer() As Short
        Friend _channelQueue As Queue

        ''' <summary>
        ''' The head is the producer position and the tail is the next sample GetData will read.
        ''' Both stay within 0..999999.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0

        ''' <summary>
        ''' Lap counters. The current count is compared with the previous count to tell whether the
        ''' head has wrapped past the tail. GetData brings the previous count level when the tail
        ''' wraps or catches up.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0

        ''' <summary>
        ''' Holds the last value computed by the Available getter. GetData does not read it back.
        ''' </summary>
        Friend _Available As Integer = 0

        ''' <summary>
        ''' Desired rate in samples per second. The SampleRate setter copies it into all eleven
        ''' channels, and the constructor replaces this 0 with 100.
        ''' </summary>
        Friend _sampleRate As Double = 0

        '=========================================================================================
        '   Name        : DI149CounterIn.New(ByVal device As Pribero.Devices.IDevice)
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : device - IDevice object
        '   Returns     : -
        ' ----------------------------------------------------------------------------------------
        '   Description : Constructor
        '=========================================================================================
        Friend Sub New(ByVal device As Pribero.Devices.IDevice)
            ' 999999 is the upper bound, so the array has exactly 1,000,000 elements, indices 0 to
            ' 999999.
            _channelBuffer = New Short(999999) {}

            _headIndex = 0
            _tailIndex = 0

            _Device = device
            _Enabled = False
            _Number = 0

            _OverSamplingFactor = 1

            'not important
            _UnitsRange.Minimum = 0
            ' All four counter ranges span 0 to 16384. The input range stays fixed because the
            ' InputRange setter discards its argument.
            _UnitsRange.Maximum = 16384

            _InputLevel.Minimum = 0
            _InputLevel.Maximum = 16384

            _InputRange.Minimum = 0
            _InputRange.Maximum = 16384

            _DataRange.Minimum = 0
            _DataRange.Maximum = 16384

            _Available = 0

            _AcquisitionMethod = OversamplingMethod.LastPoint

            _sampleRate = 100
        End Sub

        '=========================================================================================
        '   Name        : DI149CounterIn.OversamplingMethod
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : OversamplingMethod
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the Oversampling Method ( LastPoint or Average ),
        '                 setting throws NotImplementedException
        '=========================================================================================
        Public Property OversamplingMethod As OversamplingMethod
            Get
                ' The constructor sets LastPoint and the setter throws, so LastPoint is the only
                ' value ever reported.
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149CounterIn.OversamplingFactor
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Double
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the Oversampling factor, setting throws NotImplementedException
        '=========================================================================================
        Public Property OversamplingFactor As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149CounterIn.InputRange
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Range(Of Double)
        '   Returns     : Range(Of Double)
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the input range, setting has no effect
        '=========================================================================================
        Public Property InputRange As Range(Of Double)
            Get
                ' Returns the field set in the constructor to 0..16384. It is never replaced
                ' afterwards.
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149CounterIn.PossibleInputRanges
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : List<Range<Double>>
        ' ----------------------------------------------------------------------------------------
        '   Description : Returns list with single Range<Double>
        '=========================================================================================
        Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' Builds a new list on each call, holding only the single fixed input range.
                Dim ranges As New List(Of Range(Of Double))
                ranges.Add(_InputRange)
                Return ranges
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149CounterIn.Enabled
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Boolean
        '   Returns     : Boolean
        ' ----------------------------------------------------------------------------------------
        '   Description : Enable or disable the channel
        '=========================================================================================
        Public Property Enabled As Boolean Implements ICounter.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149CounterIn.Number
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the channel number 
        '=========================================================================================
        Public ReadOnly Property Number As Integer Implements ICounter.Number
            Get
                Return _Number
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149CounterIn.SampleRate
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Double
        '   Returns     : Double
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the actual sample rate, sets the desired sample rate of all channels
        '=========================================================================================
        Public Property SampleRate As Double Implements ICounter.SampleRate
            Get
                ' Reports the achievable rate, not the stored desired value. For example, a stored
                ' 10000 with three enabled channels comes back as 750000 / 225 = 3333.33.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Items 0-7 must be DI149AnalogVoltageIn, 8 DI149DigitalIn, 9 DI149FrequencyIn and
                ' 10 DI149CounterIn. Otherwise a cast throws InvalidCastException part-way
                ' through, and the channels already assigned keep the new value.
                For i = 0 To 7
                    CType(_Device.Channels.Item(i), Pribero.Channels.DI149AnalogVoltageIn)._sampleRate = value
                Next
                CType(_Device.Channels.Item(8), Pribero.Channels.DI149DigitalIn)._sampleRate = value
                CType(_Device.Channels.Item(9), Pribero.Channels.DI149FrequencyIn)._sampleRate = value
                CType(_Device.Channels.Item(10), Pribero.Channels.DI149CounterIn)._sampleRate = value
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149CounterIn.DataRange
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Range(Of Double)
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the data range
        '=========================================================================================
        Public ReadOnly Property DataRange As Range(Of Double) Implements ICounter.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Sub Reset() Implements ICounter.Reset
            ' The command is the literal text R1 followed by a carriage return, three ASCII bytes.
            ' Len(request) equals the byte count because each character encodes to one ASCII byte.
            Dim request As String = "R1" & vbCr
            ' Writes straight to the device connection and does not wait for a reply. This
            ' channel's buffer, indices and lap counters are left untouched.
            CType(_Device, Pribero.Devices.DI149)._Connection.Write(System.Text.Encoding.ASCII.GetBytes(request), 0, Len(request))
        End Sub
        '=========================================================================================
        '   Name        : DI149CounterIn.Available
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the number of samples available in the internal queue buffer of the channel
        '=========================================================================================
        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' Locks the device instance, the same object GetData locks, so head, tail and both
                ' lap counters are read together rather than mid-update by code holding that lock.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property

        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Dim count, copyCount, secondCopyCount As Integer
            Dim sizeLeft As Integer

            ' sizeLeft counts down to zero. The loop exits only once size samples have been
            ' copied, so a request larger than what ever arrives keeps the call polling.
            sizeLeft = size
            count = 0
            Dim availablePoints As Integer = 0
            Dim targetIndex As Integer = offset
            Try
                While sizeLeft > 0
                    SyncLock _Device
                        ' Availability is sampled under one lock and the copy runs under a second
                        ' one. Between them the head may advance, which can only leave more data
                        ' present than count assumes.
                        availablePoints = CalculateAvailablePoints()
                    End SyncLock

                    ' When nothing is available, the loop goes straight back to re-check without
                    ' sleeping or yielding.
                    If availablePoints > 0 Then
                        SyncLock _Device

                            ' count becomes the smaller of what is available and what is still
                            ' wanted. For example, 800 available with 300 wanted copies 300.
                            If availablePoints > sizeLeft Then
                                count = sizeLeft
                            Else
                                count = availablePoints
                            End If

                            ' The read runs past the buffer end, so it is split into two copies.
                            ' For example, tail 999990 and count 30 copy 10 samples from 999990,
                            ' then 20 from index 0, leaving tail at 20.
                            If (_tailIndex + count) > (1000000) Then

                                copyCount = 1000000 - _tailIndex

                                ' Array.Copy from Short accepts T of Short or a primitive it can
                                ' widen into, such as Integer or Double. Any other T throws, and
                                ' the Catch turns that into -1.
                                Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, copyCount)
                                targetIndex = targetIndex + copyCount

                                secondCopyCount = count - copyCount

                                Array.Copy(_channelBuffer, 0, buffer, targetIndex, secondCopyCount)
                                targetIndex = targetIndex + secondCopyCount

                                _tailIndex = (count - copyCount)

                                ' The tail has completed a lap, so the previous count is set equal
                                ' to the current count, marking the reader as being on the head's
                                ' lap.
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            Else

                                ' The read ends exactly at the buffer end. The tail returns to 0
                                ' and the lap is counted as caught up, the same as in the split
                                ' case.
                                If ((_tailIndex + count) = (1000000)) Then

                                    Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, count)

                                    targetIndex = targetIndex + count

                                    _tailIndex = 0

                                    Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                                Else

                                    Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, count)

                                    targetIndex = targetIndex + count
                                    _tailIndex = (_tailIndex + count)

                                    ' If the reader was more than one lap behind, the tail is now on
                                    ' the head's lap when the head is past it, else one lap behind.
                                    If ((_previousWrapCount + 1) < _currentWrapCount) Then

                                        ' Example: with previous 0 and current 2, a head of 500000
                                        ' and a tail now at 400000 sets previous to 2. A head of
                                        ' 300000 sets it to 1 instead.
                                        If (_headIndex > _tailIndex) Then

                                            _previousWrapCount = _currentWrapCount

                                        Else

                                            _previousWrapCount = (_currentWrapCount - 1)

                                        End If
                                    End If
                                End If
                            End If

                            ' count is cleared so the next pass recomputes it from fresh
                            ' availability.
                            sizeLeft = (sizeLeft - count)
                            count = 0
                        End SyncLock
                    End If
                End While

                ' Publishes the tail scaled by _channelsEnabled, together with the lap counter,
                ' onto the device. For example, tail 1000 with 4 enabled channels gives 4000.
                ' Whichever channel calls GetData last overwrites these device fields.
                CType(_Device, Pribero.Devices.DI149)._interleavedTailIndex = _tailIndex * CType(_Device, Pribero.Devices.DI149)._channelsEnabled
                CType(_Device, Pribero.Devices.DI149)._previousWrapCount = _previousWrapCount

                ' Returns the requested size, not a count of copied samples. -1 signals any
                ' exception, such as an offset or buffer too small for the copy, or a device that
                ' is not DI149.
                Return size
            Catch ex As Exception

                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Derives the count from head, tail and the two lap counters, so callers must hold the
        ''' device lock. The result is 0..1000000, and the full 1000000 whenever the reader is
        ''' judged to have been lapped.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                'Get the current wrap count
                If _previousWrapCount = _currentWrapCount Then
                    'Producer should be ahead of consumer
                    Dim availableCount As Integer = _headIndex - _tailIndex
                    ' A head behind the tail on the same lap is reported as empty rather than as a
                    ' negative count.
                    If availableCount < 0 Then
                        availableCount = 0
                    End If
                    Return availableCount
                End If

                ' Two or more laps behind: the whole buffer is treated as readable, so the next
                ' GetData copies up to 1,000,000 samples starting from the current tail.
                If _previousWrapCount < (_currentWrapCount - 1) Then
                    'We're a full wrap behind the producer
                    'This was a consumer error
                    'Drop this packet on the floor
                    Return 1000000
                End If

                ' Exactly one lap behind. With head at or past the tail, the buffer is reported
                ' full. Otherwise, for example, tail 900000 and head 100000 give 1000000 - 800000
                ' = 200000: 100000 before the end plus 100000 after the wrap.
                If _previousWrapCount < _currentWrapCount Then
                    'We are a half wrap behind the producer
                    If _headIndex >= _tailIndex Then
                        'Head and tail are in sync.  This was a 
                        'consumer error.  All data for this 
                        'command has arrived The contents of the 
                        'internal buffers are intact
                        'Return what we've already put into the 
                        'buffer and stop this read

                        'returning 1000000 available points, all points have been overwritten
                        Return 1000000
                    Else
                        'This is the standard producer ahead of consumer condition
                        'Compute the available bytes
                        Dim availableCount As Integer = 1000000 - (_tailIndex - _headIndex)
                        If availableCount < 0 Then
                            availableCount = 0
                        End If
                        Return availableCount
                    End If
                End If
            Catch ex As Exception
                Return -1
            End Try
            ' Reached only when the previous count is ahead of the current count, a case none of
            ' the three tests above handles.
            Return -1
        End Function

        ''' <summary>
        ''' Counts enabled channels among the eleven items 0 through 10. Each enabled channel raises
        ''' the minimum divisor in GetActualSampleRate by 75.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim enabledChannelCount As Integer = 0
            For i = 0 To 10
                If _Device.Channels.Item(i).Enabled Then
                    enabledChannelCount = (enabledChannelCount + 1)
                End If
            Next
            Return enabledChannelCount
        End Function

        ''' <summary>
        ''' Quantises the desired rate to 750000 divided by an integer divisor. The divisor is
        ''' bounded below by 75 per enabled channel and above by 65535. Returns 0 when no channel is
        ''' enabled and throws ArgumentException for a zero or negative rate.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            If (_desiredSampleRate > 0) Then

                Dim currentEnabledChannels As Integer = GetScanListSize()
                If (currentEnabledChannels > 0) Then


                    ' Math.Round rounds half to even, so 100 per second gives 7500 and 300000
                    ' gives 2.5, which rounds to 2. A desired rate small enough that the quotient
                    ' exceeds Integer range makes the conversion throw OverflowException.
                    Dim currentDivisor As Integer = CType(Math.Round(750000 / _desiredSampleRate), Integer)

                    'boundary checking, setting minimum supported sample rate
                    If (currentDivisor < (75 * currentEnabledChannels)) Then
                        ' Fastest allowed rate: with 2 enabled channels the divisor is at least
                        ' 150, capping the result at 5000 per second.
                        currentDivisor = (75 * currentEnabledChannels)
                    ElseIf (currentDivisor > 65535) Then
                        ' Slowest allowed rate: 750000 / 65535 is about 11.44 per second, so any
                        ' smaller request is raised to that.
                        currentDivisor = 65535
                    End If


                    Return 750000 / currentDivisor
                Else

                    Return 0
                End If
            Else

                Throw New ArgumentException
            End If
        End Function

    End Class
End Namespace
