'=============================================================================================
'   File                : DI149AnalogVoltageIn.vb
'---------------------------------------------------------------------------------------------
'
'   Environment         : Visual Basic .NET Framework 4
'
'=============================================================================================

Imports System.Threading

Namespace Channels
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' AnalogVoltageIn class provides a specific context in which to interpret an allowable 
    ''' range of data values in a sample.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class DI149AnalogVoltageIn
        Implements Pribero.Channels.IAnalogVoltage, Pribero.Channels.IIn

        ''' <summary>
        ''' The channel keeps its device because the sample rate, the scan-list size and the
        ''' interleaved tail index are shared by every channel of the device. The device object is
        ''' also the lock that guards this channel's ring buffer.
        ''' </summary>
        Dim _Device As Pribero.Devices.IDevice
        Dim _Enabled As Boolean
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
        ''' This is a ring buffer of 1,000,000 samples. The literal 1000000 in GetData and
        ''' CalculateAvailablePoints must match this allocation, so change them together.
        ''' </summary>
        Friend _channelBuffer() As Short
        Friend _channelQueue As Queue

        ''' <summary>
        ''' Nothing in this class moves _headIndex; only GetData moves _tailIndex. The tail stays
        ''' within 0 to 999999 and goes back to 0 when a read ends exactly at the end of the buffer.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0

        ''' <summary>
        ''' _currentWrapCount is only read in this class. _previousWrapCount is set equal to it
        ''' whenever the tail wraps, so their difference is the number of laps the head is ahead. At
        ''' 0, head - tail samples are waiting. At 1, the waiting data crosses the buffer end. At 2
        ''' or more, CalculateAvailablePoints reports a full buffer.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0

        Friend _Available As Integer = 0

        ''' <summary>
        ''' This is the desired rate last stored by any channel's SampleRate setter. The getter
        ''' turns it into an achievable rate on every read.
        ''' </summary>
        Friend _sampleRate As Double

        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.New(ByVal device As Pribero.Devices.IDevice)
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : device - IDevice object
        '   Returns     : -
        ' ----------------------------------------------------------------------------------------
        '   Description : Constructor
        '=========================================================================================
        Friend Sub New(ByVal device As Pribero.Devices.IDevice)
            _channelQueue = New Queue
            ' An upper bound of 999999 gives 1,000,000 elements, indices 0 to 999999.
            _channelBuffer = New Short(999999) {}

            _headIndex = 0
            _tailIndex = 0
            _Available = 0

            _Device = device

            _Enabled = False
            _Number = 0

            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1

            _UnitsRange.Minimum = -10
            _UnitsRange.Maximum = 10

            _InputLevel.Minimum = -10
            _InputLevel.Maximum = 10

            _InputRange.Minimum = -10
            _InputRange.Maximum = 10

            '-2048 to 2048
            _DataRange.Minimum = -2048
            _DataRange.Maximum = 2048

            ' The default of 100 divides 750000 exactly (divisor 7500), so SampleRate reads back
            ' 100 with up to 11 channels enabled.
            _sampleRate = 100
        End Sub

        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.Enabled
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Boolean do enable the channel
        '   Returns     : Boolean 
        ' ----------------------------------------------------------------------------------------
        '   Description : Enable or disable the channel
        '=========================================================================================
        Public Property Enabled As Boolean Implements IAnalogVoltage.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.Number
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the channel number 
        '=========================================================================================
        Public ReadOnly Property Number As Integer Implements IAnalogVoltage.Number
            Get
                Return _Number
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.SampleRate
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Double 
        '   Returns     : Double
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the actual sample rate, sets the desired sample rate of all channels
        '=========================================================================================
        Public Property SampleRate As Double Implements IAnalogVoltage.SampleRate
            Get
                ' This throws ArgumentException when the stored rate is zero or negative. The
                ' setter stores any value unchecked, and validation only happens here.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' All eleven channels share one rate. Indices 0 to 7 must be DI149AnalogVoltageIn,
                ' 8 DI149DigitalIn, 9 DI149FrequencyIn and 10 DI149CounterIn. Otherwise CType
                ' throws InvalidCastException partway through, after the earlier channels were
                ' already updated.
                For i = 0 To 7
                    CType(_Device.Channels.Item(i), Pribero.Channels.DI149AnalogVoltageIn)._sampleRate = value
                Next
                CType(_Device.Channels.Item(8), Pribero.Channels.DI149DigitalIn)._sampleRate = value
                CType(_Device.Channels.Item(9), Pribero.Channels.DI149FrequencyIn)._sampleRate = value
                CType(_Device.Channels.Item(10), Pribero.Channels.DI149CounterIn)._sampleRate = value
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.OversamplingFactor
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Double 
        '   Returns     : Double
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the oversampling factor, setting throws NotImplementedException
        '=========================================================================================
        Public Property OversamplingFactor As Double Implements IOversampling.OversamplingFactor
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                ' Oversampling stays fixed at factor 1 with LastPoint, and both setters reject any
                ' change.
                Throw New NotImplementedException
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.OversamplingMethod
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : OversamplingMethod
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the oversampling method, setting throws NotImplementedException
        '=========================================================================================
        Public Property OversamplingMethod As OversamplingMethod Implements IOversampling.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.InputRange
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Range<Double>
        '   Returns     : Range<Double>
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets or sets the input range
        '=========================================================================================
        Public Property InputRange As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                ' The value is stored as given, without checking it against DataRange.
                _InputRange = value
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.PossibleInputRanges
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : List(Of Range(Of Double))
        ' ----------------------------------------------------------------------------------------
        '   Description : Returns list with single Range<Double>
        '=========================================================================================
        Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' A new list is built on every call with the current InputRange as its only entry,
                ' so changing the returned list does not change the channel.
                Dim ranges As New List(Of Range(Of Double))
                ranges.Add(_InputRange)
                Return ranges
            End Get
        End Property

        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.DataRange
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Range<Double>
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the data range
        '=========================================================================================
        Public ReadOnly Property DataRange As Range(Of Double) Implements IAnalogVoltage.DataRange
            Get
                Return _DataRange
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.Available
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the number of samples available in the internal queue buffer of the channel
        '=========================================================================================
        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' The result is also cached in _Available. It can be -1 when _previousWrapCount is
                ' ahead of _currentWrapCount.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.GetData
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : buffer -> Data buffer to copy the values to
        '                 offset -> Index at which to begin storing data retrieved from the queue buffer
        '                 size -> Wanted number of samples from the channel
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Returns the requested number of samples from the input queue buffer of the channel
        '=========================================================================================
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IIn.GetData
            ' Copies exactly size samples into buffer starting at offset, and does not return
            ' until all of them are copied. When nothing is waiting, the loop re-checks at once
            ' with no wait. Returns size on success, or -1 on any exception; samples copied in
            ' earlier passes are then already consumed. A size of zero or less returns at once.
            Dim count, copyCount, secondCopyCount As Integer
            Dim sizeLeft As Integer

            sizeLeft = size
            count = 0
            Dim availablePoints As Integer = 0
            ' Array.Copy converts Short to T only for widening primitive types such as Integer,
            ' Long, Single or Double. Any other T, or a buffer shorter than offset + size, throws,
            ' and the method returns -1.
            Dim targetIndex As Integer = offset
            Try
                While sizeLeft > 0
                    ' The lock is released between this check and the copy below, so count comes
                    ' from this earlier reading.
                    SyncLock _Device
                        availablePoints = CalculateAvailablePoints()
                    End SyncLock

                    If availablePoints > 0 Then
                        SyncLock _Device

                            If availablePoints > sizeLeft Then
                                count = sizeLeft
                            Else
                                count = availablePoints
                            End If

                            ' Example: with tail at 999900 and count 250, 100 samples are copied
                            ' from the end and 150 from the start, leaving the tail at 150.
                            If (_tailIndex + count) > (1000000) Then

                                copyCount = 1000000 - _tailIndex

                                Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, copyCount)
                                targetIndex = targetIndex + copyCount

                                secondCopyCount = count - copyCount

                                Array.Copy(_channelBuffer, 0, buffer, targetIndex, secondCopyCount)
                                targetIndex = targetIndex + secondCopyCount

                                _tailIndex = (count - copyCount)

                                ' The tail has finished a lap, so the wrap counters are made equal
                                ' again.
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            Else

                                ' A read ending exactly at the end sets the tail to 0 instead of
                                ' 1000000, which is not a valid index.
                                If ((_tailIndex + count) = (1000000)) Then

                                    Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, count)

                                    targetIndex = targetIndex + count

                                    _tailIndex = 0

                                    Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                                Else

                                    Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, count)

                                    targetIndex = targetIndex + count
                                    _tailIndex = (_tailIndex + count)

                                    ' If the reader was more than one lap behind before this read,
                                    ' the tail is now on the head's lap when the head is past it,
                                    ' else one lap behind.
                                    If ((_previousWrapCount + 1) < _currentWrapCount) Then

                                        If (_headIndex > _tailIndex) Then

                                            _previousWrapCount = _currentWrapCount

                                        Else

                                            _previousWrapCount = (_currentWrapCount - 1)

                                        End If
                                    End If
                                End If
                            End If

                            sizeLeft = (sizeLeft - count)
                            count = 0
                        End SyncLock
                    End If
                End While

                ' Publishes this channel's position in the device's interleaved stream: a tail of
                ' 1000 with 3 enabled channels gives 3000. The cast requires a DI149 device.
                ' Otherwise the exception is caught and -1 is returned after the samples were
                ' already taken.
                CType(_Device, Pribero.Devices.DI149)._interleavedTailIndex = _tailIndex * CType(_Device, Pribero.Devices.DI149)._channelsEnabled
                CType(_Device, Pribero.Devices.DI149)._previousWrapCount = _previousWrapCount

                ' Returns the requested size, never a partial count.
                Return size
            Catch ex As Exception

                Return -1
            End Try
        End Function
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.CalculateAvailablePoints
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Private function which calculates the number of samples available in the internal client queue buffer
        '=========================================================================================
        Private Function CalculateAvailablePoints() As Integer
            ' On the same lap, returns head - tail, clamped at 0. Returns the whole 1000000 when
            ' more than a lap behind, or when one lap behind with head at or past tail.
            Try
                'Get the current wrap count
                If _previousWrapCount = _currentWrapCount Then
                    'Producer should be ahead of consumer
                    Dim availableCount As Integer = _headIndex - _tailIndex
                    If availableCount < 0 Then
                        availableCount = 0
                    End If
                    Return availableCount
                End If

                If _previousWrapCount < (_currentWrapCount - 1) Then
                    'We're a full wrap behind the producer
                    'This was a consumer error
                    'Drop this packet on the floor
                    Return 1000000
                End If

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
                        ' Example: tail 999000 and head 500 one lap behind gives 1000000 - 998500
                        ' = 1500 samples.
                        If availableCount < 0 Then
                            availableCount = 0
                        End If
                        Return availableCount
                    End If
                End If
            Catch ex As Exception
                Return -1
            End Try
            ' This is reached only when _previousWrapCount is ahead of _currentWrapCount. GetData
            ' then copies nothing and keeps looping.
            Return -1
        End Function
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.GetScanListSize
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the number of channels that are currently added to the scan list.
        '=========================================================================================
        Private Function GetScanListSize() As Integer
            Dim enabledChannelCount As Integer = 0
            ' This assumes exactly 11 channels at indices 0 to 10.
            For i = 0 To 10
                If _Device.Channels.Item(i).Enabled Then
                    enabledChannelCount = (enabledChannelCount + 1)
                End If
            Next
            Return enabledChannelCount
        End Function
        '=========================================================================================
        '   Name        : DI149AnalogVoltageIn.GetActualSampleRate
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : _desiredSampleRate - desired sample rate
        '   Returns     : Double
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the sample rate at which data can be collected for the enabled channels.
        '=========================================================================================
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            If (_desiredSampleRate > 0) Then

                Dim currentEnabledChannels As Integer = GetScanListSize()
                If (currentEnabledChannels > 0) Then


                    ' The achievable rate is 750000 divided by a whole-number divisor. Math.Round
                    ' rounds halves to even. The cast throws OverflowException when the quotient
                    ' exceeds the Integer range, that is, for a desired rate below about 0.00035.
                    Dim currentDivisor As Integer = CType(Math.Round(750000 / _desiredSampleRate), Integer)

                    'boundary checking, setting minimum supported sample rate
                    If (currentDivisor < (75 * currentEnabledChannels)) Then
                        ' The lower bound grows by 75 for each enabled channel. Example: 1000 with
                        ' 11 channels gives divisor 825 instead of 750, an actual rate of about
                        ' 909.09.
                        currentDivisor = (75 * currentEnabledChannels)
                    ElseIf (currentDivisor > 65535) Then
                        ' The divisor must fit in 16 bits, which sets the slowest rate. Example: a
                        ' request of 10 gives 75000, capped at 65535, about 11.44.
                        currentDivisor = 65535
                    End If


                    Return 750000 / currentDivisor
                Else

                    ' With no channel enabled, the rate reads as 0 instead of throwing.
                    Return 0
                End If
            Else

                ' The desired rate is zero or negative.
                Throw New ArgumentException
            End If
        End Function

        Private Sub New()
        End Sub

    End Class
End Namespace
