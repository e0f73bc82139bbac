'=============================================================================================
'   File                : DI149FrequencyIn.vb
'---------------------------------------------------------------------------------------------
'
'   Environment         : Visual Basic .NET Framework 4
'
'=============================================================================================
Imports System.Threading

Namespace Channels
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Provides a specific context in which to interpret an allowable range
    ''' of data values in a sample.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class DI149FrequencyIn
        Implements Pribero.Channels.IFrequency, Pribero.Channels.IIn

        ''' <summary>
        ''' Owning device. Its instance is the lock for every buffer access. GetData and the
        ''' SampleRate setter rely on it being a DI149 whose eleven channels sit in a fixed order.
        ''' </summary>
        Dim _Device As Pribero.Devices.IDevice
        Dim _Enabled As Boolean
        ''' <summary>
        ''' Assigned by device code after construction. The SampleRate setter expects this channel
        ''' at item 9 of the device's channel list.
        ''' </summary>
        Friend _Number As Integer

        Dim _AcquisitionMethod As OversamplingMethod

        Dim _OverSamplingFactor As Double

        ''' <summary>
        ''' Currently selected input range. It starts as 0..10000, the same bounds as the first
        ''' entry of _inputRangeList, and only the InputRange setter replaces it.
        ''' </summary>
        Dim _InputRange As New Range(Of Double)
        ''' <summary>
        ''' Fixed 0..16384 data range. No member of this class changes it after construction.
        ''' </summary>
        Dim _DataRange As New Range(Of Double)

        Friend _slope As Double
        Friend _offset As Double

        ''' <summary>
        ''' Ring buffer of 1,000,000 samples read by GetData. The wrap arithmetic there and in
        ''' CalculateAvailablePoints hard-codes that length.
        ''' </summary>
        Friend _channelBuffer() As Short
        Friend _channelQueue As Queue

        ''' <summary>
        ''' Producer position and reader position in the ring. Both stay within 0..999999, and tail
        ''' only moves inside GetData.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0

        ''' <summary>
        ''' Laps of the head versus laps consumed by the tail. When they are equal, the available
        ''' count is simply head minus tail.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0

        Friend _Available As Integer = 0

        ''' <summary>
        ''' Value stored and returned as-is by the Rate property. No code in this class uses it in
        ''' any calculation.
        ''' </summary>
        Friend _rate As Double
        Friend _gain As Double = 1
        ''' <summary>
        ''' Eleven candidate ranges from 0..10000 down to 0..5, ordered by falling maximum. Their
        ''' order fixes the gain index GetInputRange assigns.
        ''' </summary>
        Friend _inputRangeList As List(Of Range(Of Double))
        ''' <summary>
        ''' 1-based position in _inputRangeList of the selected range. The initial 1 matches the
        ''' initial 0..10000 input range.
        ''' </summary>
        Friend _gainIndex As Integer

        ''' <summary>
        ''' Desired rate in samples per second. The SampleRate setter writes it in every channel,
        ''' and the constructor sets 100.
        ''' </summary>
        Friend _sampleRate As Double = 0

        '=========================================================================================
        '   Name        : DI149FrequencyIn.New(ByVal device As Pribero.Devices.IDevice)
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : device - IDevice object
        '   Returns     : -
        ' ----------------------------------------------------------------------------------------
        '   Description : Constructor
        '=========================================================================================
        Friend Sub New(ByVal device As Pribero.Devices.IDevice)
            ' Filled below with exactly eleven entries, so GetInputRange's read of element 0
            ' always has something to read.
            _inputRangeList = New List(Of Range(Of Double))

            _channelBuffer = New Short(999999) {}

            _headIndex = 0
            _tailIndex = 0

            _Device = device
            _Enabled = False
            _Number = 0

            _InputRange.Minimum = 0
            _InputRange.Maximum = 10000

            _DataRange.Minimum = 0
            _DataRange.Maximum = 16384

            _Available = 0

            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1

            'default value for HZ
            _rate = 10000

            _sampleRate = 100

            ' Kept in step with _InputRange, which starts on the 0..10000 range at list position
            ' 1.
            _gainIndex = 1

            ' Each candidate is a separate Range with minimum 0. The maxima run 10000, 5000, 2000,
            ' 1000, 500, 200, 100, 50, 20, 10, 5, and insertion order gives gain indices 1 through
            ' 11.
            Dim ir1 As New Range(Of Double)
            ir1.Maximum = 10000
            ir1.Minimum = 0
            _inputRangeList.Add(ir1)

            Dim ir2 As New Range(Of Double)
            ir2.Maximum = 5000
            ir2.Minimum = 0
            _inputRangeList.Add(ir2)

            Dim ir3 As New Range(Of Double)
            ir3.Maximum = 2000
            ir3.Minimum = 0
            _inputRangeList.Add(ir3)

            Dim ir4 As New Range(Of Double)
            ir4.Maximum = 1000
            ir4.Minimum = 0
            _inputRangeList.Add(ir4)

            Dim ir5 As New Range(Of Double)
            ir5.Maximum = 500
            ir5.Minimum = 0
            _inputRangeList.Add(ir5)

            Dim ir6 As New Range(Of Double)
            ir6.Maximum = 200
            ir6.Minimum = 0
            _inputRangeList.Add(ir6)

            Dim ir7 As New Range(Of Double)
            ir7.Maximum = 100
            ir7.Minimum = 0
            _inputRangeList.Add(ir7)

            Dim ir8 As New Range(Of Double)
            ir8.Maximum = 50
            ir8.Minimum = 0
            _inputRangeList.Add(ir8)

            Dim ir9 As New Range(Of Double)
            ir9.Maximum = 20
            ir9.Minimum = 0
            _inputRangeList.Add(ir9)

            Dim ir10 As New Range(Of Double)
            ir10.Maximum = 10
            ir10.Minimum = 0
            _inputRangeList.Add(ir10)

            ' The last and narrowest entry, gain index 11. GetInputRange picks it for any desired
            ' maximum of 7 or less, including 0 and negative values.
            Dim ir11 As New Range(Of Double)
            ir11.Maximum = 5
            ir11.Minimum = 0
            _inputRangeList.Add(ir11)
        End Sub

        '=========================================================================================
        '   Name        : DI149FrequencyIn.OversamplingMethod
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : OversamplingMethod
        '   Returns     : OversamplingMethod
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the oversampling method, setting throws NotImplementedException
        '=========================================================================================
        Public Property OversamplingMethod As OversamplingMethod
            Get
                ' The setter throws, so LastPoint, set in the constructor, is the only method ever
                ' reported.
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.OversamplingFactor
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Double
        '   Returns     : Double
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the oversampling factor, setting throws NotImplementedException
        '=========================================================================================
        Public Property OversamplingFactor As Double
            Get
                ' Always 1 because the setter throws before assigning anything.
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.Enabled
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : True/False
        '   Returns     : Boolean
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets and Sets the Enabled/Disabled Channel. 
        '=========================================================================================
        Public Property Enabled As Boolean Implements IFrequency.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.Number
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Get the channel number
        '=========================================================================================
        Public ReadOnly Property Number As Integer Implements IFrequency.Number
            Get
                Return _Number
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.SampleRate
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Double
        '   Returns     : Double
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the actual sample rate, sets the desired sample rate of all channels
        '=========================================================================================
        Public Property SampleRate As Double Implements IFrequency.SampleRate
            Get
                ' Reports the rate the hardware can achieve, not the stored value. For example, a
                ' desired 100 with 1 to 11 enabled channels gives divisor 7500 and exactly 100
                ' back.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Assumes analog channels at items 0-7, digital at 8, frequency at 9 and counter
                ' at 10. A mismatched item throws InvalidCastException after the earlier items
                ' were already updated.
                For i = 0 To 7
                    CType(_Device.Channels.Item(i), Pribero.Channels.DI149AnalogVoltageIn)._sampleRate = value
                Next
                CType(_Device.Channels.Item(8), Pribero.Channels.DI149DigitalIn)._sampleRate = value
                CType(_Device.Channels.Item(9), Pribero.Channels.DI149FrequencyIn)._sampleRate = value
                CType(_Device.Channels.Item(10), Pribero.Channels.DI149CounterIn)._sampleRate = value
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.DataRange
        ' ----------------------------------------------------------------------------------------
        '   Parameters  :
        '   Returns     : Range(Of Double)
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the frequency data range. Data ranges is a fixed value.
        '=========================================================================================
        Public ReadOnly Property DataRange As Range(Of Double) Implements IFrequency.DataRange
            Get
                Return _DataRange
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.InputRange
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Range<Double>
        '   Returns     : Range<Double>
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the input range, setting selects the closest supported input range.
        '=========================================================================================
        Public Property InputRange As Range(Of Double)
            Get
                ' Returns the range chosen by the last set, which may differ from the value that
                ' was passed in.
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                ' The argument itself is not stored; the nearest list entry is. _gainIndex is
                ' updated as a side effect of the lookup.
                _InputRange = GetInputRange(value)
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.PossibleInputRanges
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : 
        '   Returns     : List<Range<Double>>
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the possible input ranges for frequency modules. 
        '=========================================================================================
        Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' Returns the internal list itself. A caller that adds, removes or reorders
                ' entries changes what the InputRange setter can select and the gain index it
                ' assigns.
                Return _inputRangeList
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.Rate
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : Double
        '   Returns     : Double
        ' ----------------------------------------------------------------------------------------
        '   Description : Sets and gets the value of the rate.
        '=========================================================================================
        Public Property Rate As Double Implements IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(ByVal value As Double)
                ' Stored with no range check; any Double, including 0 or negative values, is
                ' accepted.
                _rate = value
            End Set
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.Available
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : -
        '   Returns     : Integer
        ' ----------------------------------------------------------------------------------------
        '   Description : Gets the number of samples available in the queue buffer of the channel.
        '=========================================================================================
        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' Uses the same lock object as GetData, so the indices and lap counters are read
                ' together.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property
        '=========================================================================================
        '   Name        : DI149FrequencyIn.GetData of T
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : buffer -> type of T, represented an buffer array
        '                 offset - > type of int, offset index
        '                 size -> type of int, size
        '   Returns     : Int
        ' ----------------------------------------------------------------------------------------
        '   Description : Copies the requested number of samples from the queue buffer of the channel
        '                 into the given buffer.
        '=========================================================================================
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IIn.GetData
            Dim count, copyCount, secondCopyCount As Integer
            Dim sizeLeft As Integer

            sizeLeft = size
            count = 0
            Dim availablePoints As Integer = 0
            Dim targetIndex As Integer = offset
            Try
                ' Keeps polling until the whole size has been copied. There is no timeout, so the
                ' call returns only when enough samples have arrived or an exception occurs.
                While sizeLeft > 0
                    SyncLock _Device
                        availablePoints = CalculateAvailablePoints()
                    End SyncLock

                    ' A count of 0 skips the copy block and loops straight back to re-check
                    ' availability.
                    If availablePoints > 0 Then
                        SyncLock _Device

                            ' Copies no more than is still wanted. For example, 5000 available
                            ' with 1200 wanted copies 1200, and the loop then ends.
                            If availablePoints > sizeLeft Then
                                count = sizeLeft
                            Else
                                count = availablePoints
                            End If

                            ' Split copy. For example, tail 999000 and count 2500 copy 1000
                            ' samples up to the end, then 1500 from index 0, leaving tail at 1500.
                            If (_tailIndex + count) > (1000000) Then

                                copyCount = 1000000 - _tailIndex

                                ' The source is Short, so T must be Short or a primitive
                                ' Array.Copy can widen it into, such as Integer, Single or Double.
                                ' Anything else throws, and the method returns -1.
                                Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, copyCount)
                                targetIndex = targetIndex + copyCount

                                secondCopyCount = count - copyCount

                                Array.Copy(_channelBuffer, 0, buffer, targetIndex, secondCopyCount)
                                targetIndex = targetIndex + secondCopyCount

                                _tailIndex = (count - copyCount)

                                ' Sets the previous lap count to the current one. The old value
                                ' that Interlocked.Exchange returns is discarded.
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            Else

                                ' The read finishes exactly on the last element. The tail restarts
                                ' at 0 and the reader is counted as being on the head's lap.
                                If ((_tailIndex + count) = (1000000)) Then

                                    Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, count)

                                    targetIndex = targetIndex + count

                                    _tailIndex = 0

                                    Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                                Else

                                    Array.Copy(_channelBuffer, _tailIndex, buffer, targetIndex, count)

                                    targetIndex = targetIndex + count
                                    ' The sum was checked to be below 1000000, so the tail needs
                                    ' no wrap here.
                                    _tailIndex = (_tailIndex + count)

                                    ' If the reader was more than one lap behind before this read,
                                    ' the tail is now on the head's lap when the head is past it,
                                    ' else one lap behind.
                                    If ((_previousWrapCount + 1) < _currentWrapCount) Then

                                        ' Example: with previous 1 and current 3, a tail of 200000
                                        ' and a head of 250000 set previous to 3. A head of 150000
                                        ' sets it to 2.
                                        If (_headIndex > _tailIndex) Then

                                            _previousWrapCount = _currentWrapCount

                                        Else

                                            _previousWrapCount = (_currentWrapCount - 1)

                                        End If
                                    End If
                                End If
                            End If

                            ' count is cleared so the next pass takes a fresh availability
                            ' reading.
                            sizeLeft = (sizeLeft - count)
                            count = 0
                        End SyncLock
                    End If
                End While

                ' Writes the tail multiplied by the enabled-channel count, and the lap counter,
                ' onto the DI149 device. For example, tail 250 with 3 enabled channels gives 750.
                ' Each channel's GetData overwrites the same fields.
                CType(_Device, Pribero.Devices.DI149)._interleavedTailIndex = _tailIndex * CType(_Device, Pribero.Devices.DI149)._channelsEnabled
                CType(_Device, Pribero.Devices.DI149)._previousWrapCount = _previousWrapCount

                ' Always returns the requested size on success, whatever the offset. Any
                ' exception, such as a target buffer too short or a device that is not DI149,
                ' returns -1.
                Return size
            Catch ex As Exception

                Return -1
            End Try
        End Function
        '=========================================================================================
        '   Name        : DI149FrequencyIn.CalculateAvailablePoints
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : 
        '   Returns     : Int
        ' ----------------------------------------------------------------------------------------
        '   Description : Calculate the number of available points in the channel buffer
        '=========================================================================================
        Private Function CalculateAvailablePoints() As Integer
            ' Works out the count from head, tail and both lap counters, so the caller must hold
            ' the device lock. The result is 0..1000000 on the paths that return a count.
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

                ' The head has lapped the reader two or more times. The full buffer length is
                ' reported, so the next read takes up to 1,000,000 samples from the current tail.
                If _previousWrapCount < (_currentWrapCount - 1) Then
                    'We're a full wrap behind the producer
                    'This was a consumer error
                    'Drop this packet on the floor
                    Return 1000000
                End If

                ' One lap behind. With head at or past the tail, the buffer is reported full.
                ' Otherwise, for example, tail 600000 and head 200000 give 1000000 - 400000 =
                ' 600000 available.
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
            ' Reached only when the previous lap count exceeds the current one, which none of the
            ' branches above handles.
            Return -1
        End Function
        '=========================================================================================
        '   Name        : DI149FrequencyIn.GetInputRange
        ' ----------------------------------------------------------------------------------------
        '   Parameters  : desiredInputRange - desired input range
        '   Returns     : Range(Of Double)
        ' ----------------------------------------------------------------------------------------
        '   Description : Selects the closest supported input range and its gain index.
        '=========================================================================================
        Private Function GetInputRange(ByVal desiredInputRange As Range(Of Double)) As Range(Of Double)
            ' Zero-based position of the entry being examined. The stored gain index is this value
            ' plus one.
            Dim currentIndex As Integer = 0
            ' Reset to 1 to match the starting candidate, element 0, so a search that never
            ' improves still leaves the index consistent.
            _gainIndex = 1
            Dim suitableInputRange As Range(Of Double) = _inputRangeList(0)
            ' Distances start from the first entry. That entry's own turn in the loop then ties on
            ' both distances and changes nothing.
            Dim closestDifferenceMax As Double = Math.Abs(suitableInputRange.Maximum - desiredInputRange.Maximum)
            Dim closestDifferenceMin As Double = Math.Abs(suitableInputRange.Minimum - desiredInputRange.Minimum)
            For Each candidateRange As Range(Of Double) In _inputRangeList
                ' The nearest maximum wins. For example, a desired maximum of 300 is 200 from 500
                ' and 100 from 200, so 0..200 is chosen with gain index 6.
                If (closestDifferenceMax > Math.Abs(candidateRange.Maximum - desiredInputRange.Maximum)) Then
                    suitableInputRange = candidateRange
                    _gainIndex = (currentIndex + 1)
                    closestDifferenceMax = Math.Abs(suitableInputRange.Maximum - desiredInputRange.Maximum)
                    closestDifferenceMin = Math.Abs(suitableInputRange.Minimum - desiredInputRange.Minimum)

                ElseIf closestDifferenceMax = Math.Abs(candidateRange.Maximum - desiredInputRange.Maximum) Then
                    ' A tie on the maximum is broken by the nearer minimum. Every entry has
                    ' minimum 0 and the test is strict, so the earlier entry keeps the tie: a
                    ' desired 750 picks 0..1000, gain index 4, over 0..500.
                    If closestDifferenceMin > Math.Abs(candidateRange.Minimum - desiredInputRange.Minimum) Then

                        suitableInputRange = candidateRange
                        _gainIndex = (currentIndex + 1)
                        closestDifferenceMax = Math.Abs(suitableInputRange.Maximum - desiredInputRange.Maximum)
                        closestDifferenceMin = Math.Abs(suitableInputRange.Minimum - desiredInputRange.Minimum)
                    End If
                End If
                currentIndex = (currentIndex + 1)
            Next
            ' Returns the list's own element. Any desired maximum above 10000 selects 0..10000
            ' with gain index 1.
            Return suitableInputRange
        End Function

        ''' <summary>
        ''' Counts enabled channels among items 0 through 10. The count sets the lower bound on the
        ''' divisor in GetActualSampleRate.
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
        ''' Maps the desired rate to 750000 divided by an integer divisor, clamped between 75 per
        ''' enabled channel and 65535. Returns 0 when no channel is enabled and throws
        ''' ArgumentException for a zero or negative desired rate.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            If (_desiredSampleRate > 0) Then

                Dim currentEnabledChannels As Integer = GetScanListSize()
                If (currentEnabledChannels > 0) Then


                    ' Math.Round rounds halves to the even integer, for example 2.5 becomes 2. A
                    ' quotient beyond Integer range makes the conversion throw OverflowException.
                    Dim currentDivisor As Integer = CType(Math.Round(750000 / _desiredSampleRate), Integer)

                    'boundary checking, setting minimum supported sample rate
                    If (currentDivisor < (75 * currentEnabledChannels)) Then
                        ' Caps the rate. For example, 11 enabled channels force a divisor of at
                        ' least 825, so any request above about 909.09 per second returns 909.09.
                        currentDivisor = (75 * currentEnabledChannels)
                    ElseIf (currentDivisor > 65535) Then
                        ' Floors the rate at 750000 / 65535, about 11.44 per second. A request for
                        ' 5 per second returns that value instead.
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
