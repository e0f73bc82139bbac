' Three channel types (analog voltage, digital and thermocouple) each hand out 16-bit samples from
' their own ring buffer of 1,000,000 Short values, and each works through a Pribero.Devices.DI2008
' device object. Nothing here writes _headIndex or _currentWrapCount. This code reads them and
' moves _tailIndex and _previousWrapCount forward as GetData copies samples out.
' CalculateAvailablePoints turns the two indexes and the two lap counts into a count of unread
' samples, and both the count and the copy run while holding a lock on the device object. After
' each read, GetData writes the tail, scaled by the number of enabled channels, back to the
' device's _interleavedTailIndex, while setting the analog InputRange or the thermocouple Type
' picks a range, stores a gain code in _gainIndex and derives _slope and _offset from it.
Imports Pribero.Devices
Imports System.Threading

Namespace Channels
    ''' <summary>
    ''' Voltage channel whose requested input range is snapped to the nearest of twelve fixed
    ''' symmetric ranges; GetInputRange sets the gain code and the InputRange setter derives _slope
    ''' and _offset from the result.
    ''' </summary>
    Public Class DI2008AnalogVoltageIn
        Implements IAnalogVoltage
        Implements IIn

        ''' <summary>
        ''' Serves as the lock object for every buffer access in this class and is cast to DI2008
        ''' for the sample rate and the interleaved tail; a device of another type makes those casts
        ''' throw.
        ''' </summary>
        Private _Device As IDevice
        Private _Enabled As Boolean
        ''' <summary>
        ''' Set to 0 by the constructor; Number exposes it read-only.
        ''' </summary>
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        ''' <summary>
        ''' Once the constructor ends, this holds one of the _inputRangeList objects, as stored by
        ''' the InputRange setter.
        ''' </summary>
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)
        Dim _DesiredInputRange As New Range(Of Double)
        ''' <summary>
        ''' The chosen span divided by 65536, set only by the InputRange setter; for ±10 this is
        ''' 20/65536, about 0.000305.
        ''' </summary>
        Friend _slope As Double
        ''' <summary>
        ''' Midpoint of the chosen range; every entry in _inputRangeList is symmetric, so this comes
        ''' out 0.
        ''' </summary>
        Friend _offset As Double
        ''' <summary>
        ''' Ring of 1,000,000 samples, indexes 0 to 999999; the literal 1000000 in GetData and
        ''' CalculateAvailablePoints must match this length.
        ''' </summary>
        Friend _channelBuffer As Short()
        Friend _channelQueue As Queue
        ''' <summary>
        ''' Write position; this class reads it but never changes it. Head equal to tail on the same
        ''' lap means nothing is unread.
        ''' </summary>
        Friend _headIndex As Integer = 0
        ''' <summary>
        ''' Read position: the index of the next sample GetData returns. It goes back to 0 when a
        ''' copy ends at or passes the end of the ring.
        ''' </summary>
        Friend _tailIndex As Integer = 0
        ''' <summary>
        ''' Laps completed by the writer; this class only reads it.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        ''' <summary>
        ''' Laps completed by the reader. Equal to _currentWrapCount means the head is ahead on the
        ''' same lap, one less means the writer has wrapped and the reader has not, and further
        ''' behind means the writer has lapped the reader.
        ''' </summary>
        Friend _previousWrapCount As Integer = 0
        ''' <summary>
        ''' Last value computed by Available; GetData does not update it.
        ''' </summary>
        Friend _Available As Integer = 0
        Friend _inputRangeList As New List(Of Range(Of Double))
        ''' <summary>
        ''' Gain code from the last GetInputRange call; it starts at 0, but the constructor's
        ''' InputRange assignments replace it with 8.
        ''' </summary>
        Friend _gainIndex As Integer

        ''' <summary>
        ''' Allocates the ring, fills _inputRangeList from widest to narrowest, then selects ±50.
        ''' The list must be complete before InputRange is set, because GetInputRange reads items 0
        ''' to 11.
        ''' </summary>
        Public Sub New(ByVal device As IDevice)
            _channelBuffer = New Short(999999) {}
            _headIndex = 0
            _tailIndex = 0
            _Available = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            ' Replaced by the InputRange assignments at the end of this constructor.
            _InputRange.Minimum = -50
            _InputRange.Maximum = 50
            ' The bounds differ by 65536, the same divisor the InputRange setter uses for _slope.
            _DataRange.Minimum = -32768
            _DataRange.Maximum = 32768
            _gainIndex = 0
            ' The position of each range in _inputRangeList decides its gain code in GetInputRange.
            ' Entries 0 to 5 map to codes 8 to 13, and entries 6 to 11 map to codes 0 to 5.
            ' Reordering or inserting entries changes the gain sent for a given range.
            Dim max50, max25, max10, max5, max2_5, max1, max0_5, _
           max0_25, max0_1, max0_05, max0_025, max0_01 As Range(Of Double)
            max50 = New Range(Of Double)
            max50.Maximum = 50
            max50.Minimum = -50
            _inputRangeList.Add(max50)
            max25 = New Range(Of Double)
            max25.Maximum = 25
            max25.Minimum = -25
            _inputRangeList.Add(max25)
            max10 = New Range(Of Double)
            max10.Maximum = 10
            max10.Minimum = -10
            _inputRangeList.Add(max10)
            max5 = New Range(Of Double)
            max5.Maximum = 5
            max5.Minimum = -5
            _inputRangeList.Add(max5)
            max2_5 = New Range(Of Double)
            max2_5.Maximum = 2.5
            max2_5.Minimum = -2.5
            _inputRangeList.Add(max2_5)
            max1 = New Range(Of Double)
            max1.Maximum = 1
            max1.Minimum = -1
            _inputRangeList.Add(max1)
            max0_5 = New Range(Of Double)
            max0_5.Maximum = 0.5
            max0_5.Minimum = -0.5
            _inputRangeList.Add(max0_5)
            max0_25 = New Range(Of Double)
            max0_25.Maximum = 0.25
            max0_25.Minimum = -0.25
            _inputRangeList.Add(max0_25)
            max0_1 = New Range(Of Double)
            max0_1.Maximum = 0.1
            max0_1.Minimum = -0.1
            _inputRangeList.Add(max0_1)
            max0_05 = New Range(Of Double)
            max0_05.Maximum = 0.05
            max0_05.Minimum = -0.05
            _inputRangeList.Add(max0_05)
            max0_025 = New Range(Of Double)
            max0_025.Maximum = 0.025
            max0_025.Minimum = -0.025
            _inputRangeList.Add(max0_025)
            max0_01 = New Range(Of Double)
            max0_01.Maximum = 0.01
            max0_01.Minimum = -0.01
            _inputRangeList.Add(max0_01)
            ' Runs GetInputRange on a fresh Range; the range, gain code and slope it produces are
            ' all replaced by the next assignment.
            InputRange = New Range(Of Double)
            ' Going through the setter runs GetInputRange. It picks ±50 with gain code 8 and sets
            ' _slope to 100/65536 and _offset to 0.
            InputRange = max50
        End Sub

        Public ReadOnly Property DataRange() As Range(Of Double) Implements Pribero.Channels.IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property Enabled() As Boolean Implements Pribero.Channels.IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements Pribero.Channels.IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
            Get
                Return _OverSamplingFactor

            End Get
            Set(ByVal Value As Double)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property SampleRate() As Double Implements Pribero.Channels.IChannel.SampleRate
            Get
                ' The device computes the actual rate from its per-channel rate and
                ' GetMaxChannelsEnabled; the digital and thermocouple channels pass
                ' _channelsEnabled instead.
                Return CType(_Device, Pribero.Devices.DI2008).GetActualSampleRate(CType(_Device, Pribero.Devices.DI2008)._SampleRatePerChannel, CType(_Device, Pribero.Devices.DI2008).GetMaxChannelsEnabled)
            End Get
            Set(ByVal Value As Double)
                ' Stored on the device object rather than on the channel, so any channel built on
                ' the same device reads the new value back.
                CType(_Device, Pribero.Devices.DI2008)._SampleRatePerChannel = Value
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements Pribero.Channels.IIn.Available
            Get
                Dim temp As Integer
                ' Recomputes on every read under the device lock and caches the count in
                ' _Available; -1 means the reader's lap count is ahead of the writer's.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    temp = _Available
                End SyncLock
                Return temp
            End Get
        End Property

        ''' <summary>
        ''' Blocks until size samples have been copied into buffer from offset on, then returns
        ''' size. Any exception, such as a buffer too short or an element type that Array.Copy
        ''' cannot widen Short into, gives -1, and the tail stays past every chunk that finished
        ''' copying.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IIn.GetData
            Dim pointsRequested As Integer = size
            Dim pointsToCopy As Integer = 0, numAvailablePts As Integer = 0
            Dim currentBufferOffset As Integer = offset
            Dim result As Integer
            Try

                ' Each pass copies at most what is available, and with nothing available it polls
                ' again at once without waiting, so the call returns only when the whole request
                ' is met. A size of 0 or less skips the loop.
                While pointsRequested > 0
                    SyncLock _Device
                        numAvailablePts = CalculateAvailablePoints()
                    End SyncLock
                    ' A negative count, where the reader's lap is ahead of the writer's, is
                    ' handled like an empty ring: poll again.
                    If (numAvailablePts < 0) Then
                        Continue While
                    ElseIf (numAvailablePts <= 0) Then
                        Continue While
                    Else
                        ' pointsToCopy is capped by the count taken under the earlier lock, not by
                        ' one taken inside this block.
                        SyncLock (_Device)
                            ' Example: with 5,000 available and 2,000 requested it copies 2,000;
                            ' with 500 available it copies 500 and loops for the other 1,500.
                            If numAvailablePts > pointsRequested Then
                                pointsToCopy = pointsRequested
                            Else
                                pointsToCopy = numAvailablePts
                            End If
                            ' The copy crosses the end of the ring. Example: tail 999,000 and
                            ' 3,000 to copy gives 1,000 from the end, 2,000 from index 0 and a new
                            ' tail of 2,000.
                            If _tailIndex + pointsToCopy > 1000000 Then
                                Dim samplesToEnd As Integer = 1000000 - _tailIndex
                                'copy to end of buffer
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, samplesToEnd)
                                ' currentBufferOffset tracks where the next chunk lands in the
                                ' caller's buffer across loop passes.
                                currentBufferOffset += samplesToEnd
                                'get data from beginning of buffer
                                Dim remainingSamples As Integer = pointsToCopy - samplesToEnd
                                Array.Copy(_channelBuffer, 0, buffer, currentBufferOffset, remainingSamples)
                                currentBufferOffset += remainingSamples
                                ' The new tail equals the number of samples taken from the start
                                ' of the ring.
                                _tailIndex = pointsToCopy - samplesToEnd
                                ' The reader has finished a lap, so its lap count catches up to
                                ' the writer's, and CalculateAvailablePoints then measures head
                                ' minus tail on the same lap.
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            ElseIf _tailIndex + pointsToCopy = 1000000 Then
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, pointsToCopy)
                                currentBufferOffset += pointsToCopy
                                _tailIndex = 0
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, pointsToCopy)
                                currentBufferOffset += pointsToCopy
                                _tailIndex = _tailIndex + pointsToCopy
                                ' When the reader is more than one lap behind, its lap count is
                                ' pulled up to one lap behind, or to level when the head is past
                                ' the new tail. Example: previous 0, current 3, head 500 and new
                                ' tail 10 give previous 3 and 490 available next time.
                                If _previousWrapCount + 1 < _currentWrapCount Then
                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If
                            pointsRequested = pointsRequested - pointsToCopy
                            pointsToCopy = 0
                        End SyncLock
                    End If
                End While
                ' Tail in interleaved terms: tail 2,000 with 4 channels enabled writes 8,000. Each
                ' channel's call overwrites this device field, so the value from the last reader
                ' stands.
                CType(_Device, Pribero.Devices.DI2008)._interleavedTailIndex = _tailIndex * CType(_Device, DI2008)._channelsEnabled
                ' Success always reports the full request, since the loop exits only when
                ' pointsRequested reaches exactly 0.
                result = size
            Catch e As Exception
                Return -1
            End Try
            Return result
        End Function

        Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get

            Set(ByVal Value As Range(Of Double))
                ' The stored range is the chosen list entry itself, not Value. Example: desired ±3
                ' gives ±2.5 and gain code 12, because its maximum is 0.5 away, closer than ±5 or
                ' ±1 at 2.
                _InputRange = GetInputRange(Value)
                ' Span over 65536 codes: ±2.5 gives 5/65536, about 0.0000763.
                _slope = ((_InputRange.Maximum - _InputRange.Minimum) / 65536)
                ' Reads back through the getter, so it uses the range stored two lines above.
                _offset = ((Me.InputRange.Maximum + Me.InputRange.Minimum) / 2)
            End Set
        End Property

        ''' <summary>
        ''' Returns the live list, not a copy; a caller that reorders or edits it changes which
        ''' ranges and gain codes GetInputRange picks.
        ''' </summary>
        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements Pribero.Channels.IIn.PossibleInputRanges
            Get
                Return _inputRangeList
            End Get
        End Property

        ''' <summary>
        ''' Turns head, tail and the two lap counts into the number of unread samples; every caller
        ''' holds the device lock around it.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Dim pts As Integer
            Try
                If _previousWrapCount = _currentWrapCount Then
                    ' Example: head 500 and tail 200 on the same lap give 300.
                    pts = _headIndex - _tailIndex
                    If pts < 0 Then
                        pts = 0
                    End If
                    Return pts
                ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                    ' The writer has lapped the reader, so the whole ring counts as unread.
                    Return 1000000
                ElseIf _previousWrapCount < _currentWrapCount Then
                    If _headIndex >= _tailIndex Then
                        ' The writer has wrapped and reached or passed the tail, so the ring is
                        ' reported full.
                        Return 1000000
                    Else
                        ' Example: tail 900,000 and head 100,000 give 1,000,000 - 800,000 =
                        ' 200,000, the samples from the tail to the end plus those before the
                        ' head.
                        pts = 1000000 - (_tailIndex - _headIndex)
                        If pts < 0 Then
                            pts = 0
                        End If
                        Return pts
                    End If
                End If
                ' Reached only when the reader's lap count is ahead of the writer's.
                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Picks the list entry whose maximum is closest to the desired maximum and breaks ties by
        ''' the closer minimum. A candidate must be strictly closer to replace the current pick, so
        ''' ties keep the earlier, wider range: desired ±3.75 is 1.25 from both ±5 and ±2.5 on each
        ''' bound, so ±5 stays.
        ''' </summary>
        Private Function GetInputRange(ByVal desiredInputRange As Range(Of Double)) As Range(Of Double)
            Dim maxDifference As Double
            Dim minDifference As Double
            ' Matches the starting pick, item 0 (±50), which never replaces itself in the first
            ' loop, so this preset is what gives it its code.
            _gainIndex = 8
            Dim candidate As Range(Of Double)
            Dim bestFit As Range(Of Double) = _inputRangeList.Item(0)
            maxDifference = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
            minDifference = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
            ' Indexes 0 to 5 and 6 to 11 use different code formulas, which is why the same
            ' comparison runs in two loops.
            For index As Integer = 0 To 5
                candidate = _inputRangeList.Item(index)
                If maxDifference > Math.Abs(candidate.Maximum - desiredInputRange.Maximum) Then
                    bestFit = candidate
                    _gainIndex = index + 8
                    maxDifference = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                    minDifference = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                ElseIf maxDifference = Math.Abs(candidate.Maximum - desiredInputRange.Maximum) Then
                    If minDifference > Math.Abs(candidate.Minimum - desiredInputRange.Minimum) Then
                        bestFit = candidate
                        _gainIndex = index + 8
                        maxDifference = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                        minDifference = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                    End If
                End If
            Next

            ' Continues from the best fit of the first loop. Example: desired ±0.03 ends at
            ' ±0.025, 0.005 away, with code 10 - 6 = 4.
            For index As Integer = 6 To 11
                candidate = _inputRangeList.Item(index)
                If maxDifference > Math.Abs(candidate.Maximum - desiredInputRange.Maximum) Then
                    bestFit = candidate
                    _gainIndex = index - 6
                    maxDifference = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                    minDifference = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                ElseIf maxDifference = Math.Abs(candidate.Maximum - desiredInputRange.Maximum) Then
                    If minDifference > Math.Abs(candidate.Minimum - desiredInputRange.Minimum) Then
                        bestFit = candidate
                        _gainIndex = index - 6
                        maxDifference = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                        minDifference = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                    End If
                End If
            Next

            Return bestFit
        End Function
    End Class

    ''' <summary>
    ''' Digital input channel with a fixed 0 to 1 range; it reads its ring buffer the same way as
    ''' the analog channel, and no code in this class assigns _slope or _offset, so they stay 0.
    ''' </summary>
    Public Class DI2008DigitalIn
        Implements IDigital
        Implements IIn

        Private _Device As IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)
        Dim _DesiredInputRange As New Range(Of Double)
        Friend _slope As Double
        Friend _offset As Double
        ''' <summary>
        ''' Ring of 1,000,000 samples, matching the literal bounds in GetData.
        ''' </summary>
        Friend _channelBuffer As Short()
        Friend _channelQueue As Queue
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _inputRangeList As New List(Of Range(Of Double))
        Friend _gainIndex As Integer

        ''' <summary>
        ''' Sets the 0 to 1 range and data range directly; the device is kept for locking and
        ''' sample-rate calls.
        ''' </summary>
        Public Sub New(ByVal device As IDevice)
            _channelBuffer = New Short(999999) {}
            _headIndex = 0
            _tailIndex = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _OverSamplingFactor = 1.0
            _InputRange.Minimum = 0

            _InputRange.Maximum = 1
            _DataRange.Minimum = 0
            _DataRange.Maximum = 1
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            Dim digitalRange As Range(Of Double) = New Range(Of Double)
            digitalRange.Maximum = 1
            digitalRange.Minimum = 0
            _inputRangeList.Add(digitalRange)
            InputRange = New Range(Of Double)
            InputRange = _InputRange
        End Sub

        ''' <summary>
        ''' Private, so outside code must use the constructor that takes a device.
        ''' </summary>
        Private Sub New()
        End Sub

        Public ReadOnly Property DataRange() As Range(Of Double) Implements Pribero.Channels.IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property Enabled() As Boolean Implements Pribero.Channels.IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements Pribero.Channels.IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor

            End Get
            Set(ByVal Value As Double)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property SampleRate() As Double Implements Pribero.Channels.IChannel.SampleRate
            Get
                ' Unlike the analog channel, passes _channelsEnabled rather than
                ' GetMaxChannelsEnabled.
                Return CType((_Device), Pribero.Devices.DI2008).GetActualSampleRate(CType(_Device, Pribero.Devices.DI2008)._SampleRatePerChannel, CType(_Device, Pribero.Devices.DI2008)._channelsEnabled)
            End Get
            Set(ByVal Value As Double)
                CType((_Device), Pribero.Devices.DI2008)._SampleRatePerChannel = Value
            End Set
        End Property

        Public Property Direction() As IODirection Implements IDigital.Direction
            Get
                ' Always reports Input.
                Return IODirection.Input
            End Get
            Set(ByVal value As IODirection)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements Pribero.Channels.IIn.Available
            Get
                Dim temp As Integer
                ' Same locked recompute as the analog channel; -1 means the reader's lap count is
                ' ahead.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    temp = _Available
                End SyncLock
                Return temp
            End Get
        End Property
        ''' <summary>
        ''' Same blocking copy as the analog channel: returns size once every point is copied, or -1
        ''' on an exception, and writes the device's _interleavedTailIndex.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IIn.GetData
            Dim pointsRequested As Integer = size
            Dim pointsToCopy As Integer = 0, numAvailablePts As Integer = 0
            Dim currentBufferOffset As Integer = offset
            Dim result As Integer
            Try

                While pointsRequested > 0
                    SyncLock _Device
                        numAvailablePts = CalculateAvailablePoints()
                    End SyncLock
                    If (numAvailablePts < 0) Then
                        Continue While
                    ElseIf (numAvailablePts <= 0) Then
                        Continue While
                    Else
                        SyncLock (_Device)
                            If numAvailablePts > pointsRequested Then
                                pointsToCopy = pointsRequested
                            Else
                                pointsToCopy = numAvailablePts
                            End If
                            ' Example: tail 999,500 with 800 to copy gives 500 from the end, 300
                            ' from the start and a tail of 300.
                            If _tailIndex + pointsToCopy > 1000000 Then
                                Dim samplesToEnd As Integer = 1000000 - _tailIndex
                                'copy to end of buffer
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, samplesToEnd)
                                currentBufferOffset += samplesToEnd
                                'get data from beginning of buffer
                                Dim remainingSamples As Integer = pointsToCopy - samplesToEnd
                                Array.Copy(_channelBuffer, 0, buffer, currentBufferOffset, remainingSamples)
                                currentBufferOffset += remainingSamples
                                _tailIndex = pointsToCopy - samplesToEnd
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            ElseIf _tailIndex + pointsToCopy = 1000000 Then
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, pointsToCopy)
                                currentBufferOffset += pointsToCopy
                                _tailIndex = 0
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, pointsToCopy)
                                currentBufferOffset += pointsToCopy
                                _tailIndex = _tailIndex + pointsToCopy
                                ' Example: previous 1, current 4, head 100 and new tail 600 give
                                ' previous 3, one lap behind, so the next count is 1,000,000 - 500
                                ' = 999,500.
                                If _previousWrapCount + 1 < _currentWrapCount Then
                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If
                            pointsRequested = pointsRequested - pointsToCopy
                            pointsToCopy = 0
                        End SyncLock
                    End If
                End While
                ' Tail 300 with 2 channels enabled writes 600 to the device.
                CType(_Device, Pribero.Devices.DI2008)._interleavedTailIndex = _tailIndex * CType(_Device, DI2008)._channelsEnabled
                result = size
            Catch e As Exception
                Return -1
            End Try
            Return result
        End Function

        Public Property InputRange() As Range(Of Double)
            Get
                Return _InputRange
            End Get

            Set(ByVal Value As Range(Of Double))
            End Set
        End Property

        ''' <summary>
        ''' Builds a fresh one-item list on every call, holding the current range object rather than
        ''' the _inputRangeList entry; editing the returned list does not affect the channel.
        ''' </summary>
        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements Pribero.Channels.IIn.PossibleInputRanges
            Get
                Dim ranges As New List(Of Range(Of Double))
                ranges.Add(_InputRange)
                Return ranges
            End Get
        End Property

        Private Function CalculateAvailablePoints() As Integer
            Dim pts As Integer
            Try
                If _previousWrapCount = _currentWrapCount Then
                    ' Same lap arithmetic as the analog channel; for example, head 40 and tail 50
                    ' on the same lap clamp to 0.
                    pts = _headIndex - _tailIndex
                    If pts < 0 Then
                        pts = 0
                    End If
                    Return pts
                ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                    Return 1000000
                ElseIf _previousWrapCount < _currentWrapCount Then
                    If _headIndex >= _tailIndex Then
                        Return 1000000
                    Else
                        pts = 1000000 - (_tailIndex - _headIndex)
                        If pts < 0 Then
                            pts = 0
                        End If
                        Return pts
                    End If
                End If
                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Thermocouple channel whose range, gain code and slope come from the chosen TCType rather
    ''' than from a requested range.
    ''' </summary>
    Public Class DI2008ThermocoupleIn
        Implements IThermocouple
        Implements IIn

        Private _Device As IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)
        Dim _DesiredInputRange As New Range(Of Double)
        ''' <summary>
        ''' Degrees per count, set in Type as the range maximum over 32768; type T gives 400/32768,
        ''' about 0.0122.
        ''' </summary>
        Friend _slope As Double
        Friend _offset As Double
        Friend _channelBuffer As Short()
        Friend _channelQueue As Queue
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _inputRangeList As New List(Of Range(Of Double))
        ''' <summary>
        ''' Thermocouple gain code from GetInputRange; 3 for the default type K.
        ''' </summary>
        Friend _gainIndex As Integer
        ''' <summary>
        ''' Replaced by TCType.K in the constructor.
        ''' </summary>
        Private _TCType As TCType = Nothing

        ''' <summary>
        ''' Sets defaults and fills _inputRangeList, which only feeds PossibleInputRanges; Type
        ''' never consults that list.
        ''' </summary>
        Public Sub New(ByVal device As IDevice)
            _channelBuffer = New Short(999999) {}
            _headIndex = 0
            _tailIndex = 0
            _Available = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            ' Replaced by the range Type builds at the end of this constructor.
            _InputRange.Minimum = -200
            _InputRange.Maximum = 1200
            _DataRange.Minimum = -32768
            _DataRange.Maximum = 32768
            _gainIndex = 0
            _TCType = TCType.K
            ' The list order here does not follow the gain codes, and R and S share one entry.
            ' Gain codes come only from the TCType switch in GetInputRange.
            Dim typeB, typeE, typeR, typeN As Range(Of Double)
            Dim typeJ As New Range(Of Double)
            typeJ.Maximum = 1200
            typeJ.Minimum = -210
            _inputRangeList.Add(typeJ)
            Dim typeK As New Range(Of Double)
            typeK.Maximum = 1372
            typeK.Minimum = -200
            _inputRangeList.Add(typeK)
            Dim typeT As New Range(Of Double)
            typeT.Maximum = 400
            typeT.Minimum = -200
            _inputRangeList.Add(typeT)
            typeB = New Range(Of Double)
            typeB.Maximum = 1820
            typeB.Minimum = 250
            _inputRangeList.Add(typeB)
            typeR = New Range(Of Double)
            typeR.Maximum = 1768
            typeR.Minimum = -50
            _inputRangeList.Add(typeR)
            typeE = New Range(Of Double)
            typeE.Maximum = 1000
            typeE.Minimum = -200
            _inputRangeList.Add(typeE)
            typeN = New Range(Of Double)
            typeN.Maximum = 1300
            typeN.Minimum = -200
            _inputRangeList.Add(typeN)
            ' The default type goes through Type, which sets the range, gain code and slope.
            Type = TCType.K
        End Sub

        Public ReadOnly Property Available() As Integer Implements Pribero.Channels.IIn.Available
            Get
                Dim temp As Integer
                ' Same locked recompute and cache as the other channels.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    temp = _Available
                End SyncLock
                Return temp
            End Get
        End Property
        ''' <summary>
        ''' Same blocking ring copy as the other two channels; returns size, or -1 when an exception
        ''' is caught.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IIn.GetData
            Dim pointsRequested As Integer = size
            Dim pointsToCopy As Integer = 0, numAvailablePts As Integer = 0
            Dim currentBufferOffset As Integer = offset
            Dim result As Integer
            Try

                While pointsRequested > 0
                    SyncLock _Device
                        numAvailablePts = CalculateAvailablePoints()
                    End SyncLock
                    If (numAvailablePts < 0) Then
                        Continue While
                    ElseIf (numAvailablePts <= 0) Then
                        Continue While
                    Else
                        SyncLock (_Device)
                            If numAvailablePts > pointsRequested Then
                                pointsToCopy = pointsRequested
                            Else
                                pointsToCopy = numAvailablePts
                            End If
                            ' Example: tail 998,000 and 5,000 to copy split into 2,000 from the
                            ' end and 3,000 from the start, leaving the tail at 3,000.
                            If _tailIndex + pointsToCopy > 1000000 Then
                                Dim samplesToEnd As Integer = 1000000 - _tailIndex
                                'copy to end of buffer
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, samplesToEnd)
                                currentBufferOffset += samplesToEnd
                                'get data from beginning of buffer
                                Dim remainingSamples As Integer = pointsToCopy - samplesToEnd
                                Array.Copy(_channelBuffer, 0, buffer, currentBufferOffset, remainingSamples)
                                currentBufferOffset += remainingSamples
                                _tailIndex = pointsToCopy - samplesToEnd
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            ElseIf _tailIndex + pointsToCopy = 1000000 Then
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, pointsToCopy)
                                currentBufferOffset += pointsToCopy
                                _tailIndex = 0
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferOffset, pointsToCopy)
                                currentBufferOffset += pointsToCopy
                                _tailIndex = _tailIndex + pointsToCopy
                                ' Brings a reader that is more than one lap behind back within one
                                ' lap, as in the other channels.
                                If _previousWrapCount + 1 < _currentWrapCount Then
                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If
                            pointsRequested = pointsRequested - pointsToCopy
                            pointsToCopy = 0
                        End SyncLock
                    End If
                End While
                ' Tail 3,000 with 8 channels enabled writes 24,000.
                CType(_Device, Pribero.Devices.DI2008)._interleavedTailIndex = _tailIndex * CType(_Device, DI2008)._channelsEnabled
                result = size
            Catch e As Exception
                Return -1
            End Try
            Return result
        End Function

        Public Property InputRange() As Range(Of Double)
            Get
                ' Holds the range that Type last built.
                Return _InputRange
            End Get

            Set(ByVal Value As Range(Of Double))

            End Set
        End Property

        ''' <summary>
        ''' Live list of the seven ranges built in the constructor; R and S share one entry here,
        ''' and Type does not use this list.
        ''' </summary>
        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements Pribero.Channels.IIn.PossibleInputRanges
            Get
                Return _inputRangeList
            End Get
        End Property

        Public ReadOnly Property DataRange() As Range(Of Double) Implements Pribero.Channels.IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property Enabled() As Boolean Implements Pribero.Channels.IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements Pribero.Channels.IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor

            End Get
            Set(ByVal Value As Double)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New System.NotImplementedException
            End Set
        End Property

        Public Property SampleRate() As Double Implements Pribero.Channels.IChannel.SampleRate
            Get
                ' Rate computed by the device from its per-channel rate and _channelsEnabled.
                Return CType(_Device, Pribero.Devices.DI2008).GetActualSampleRate(CType(_Device, Pribero.Devices.DI2008)._SampleRatePerChannel, CType(_Device, Pribero.Devices.DI2008)._channelsEnabled)
            End Get
            Set(ByVal Value As Double)
                CType(_Device, Pribero.Devices.DI2008)._SampleRatePerChannel = Value
            End Set
        End Property

        Public Property Type() As TCType Implements IThermocouple.Type
            Get
                ' Returns the last stored type, even when the Type setter threw afterwards.
                Return _TCType
            End Get
            Set(ByVal Value As TCType)
                ' _TCType is stored before GetInputRange runs. If that call throws, the new type is
                ' kept while the old range, slope and gain remain.
                _TCType = Value
                _InputRange = GetInputRange(Value)
                ' Degrees per count over the positive half of the data range, with no offset. For
                ' type K this is 1372/32768, about 0.0419.
                _slope = _InputRange.Maximum / 32768
                _offset = 0
            End Set
        End Property

        Private Function CalculateAvailablePoints() As Integer
            Dim pts As Integer
            Try
                ' Example: with the writer one lap ahead, tail 700,000 and head 200,000, the count
                ' is 1,000,000 - 500,000 = 500,000.
                If _previousWrapCount = _currentWrapCount Then
                    pts = _headIndex - _tailIndex
                    If pts < 0 Then
                        pts = 0
                    End If
                    Return pts
                ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                    Return 1000000
                ElseIf _previousWrapCount < _currentWrapCount Then
                    If _headIndex >= _tailIndex Then
                        Return 1000000
                    Else
                        pts = 1000000 - (_tailIndex - _headIndex)
                        If pts < 0 Then
                            pts = 0
                        End If
                        Return pts
                    End If
                End If
                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Maps each TCType to its standard range and gain code. The codes are B 0, E 1, J 2, K 3,
        ''' N 4, R 5, S 6 and T 7.
        ''' </summary>
        Private Function GetInputRange(ByVal value As TCType) As Range(Of Double)
            ' A new Range is built on every call, so the stored InputRange is never one of the
            ' PossibleInputRanges objects, only equal to one in its bounds.
            Dim range As New Range(Of Double)
            Select Case value
                Case TCType.J
                    range.Maximum = 1200
                    range.Minimum = -210
                    _gainIndex = 2
                Case TCType.K
                    range.Maximum = 1372
                    range.Minimum = -200
                    _gainIndex = 3
                Case TCType.T
                    range.Maximum = 400
                    range.Minimum = -200
                    _gainIndex = 7
                Case TCType.B
                    range.Maximum = 1820
                    range.Minimum = 250
                    _gainIndex = 0
                Case TCType.R
                    range.Maximum = 1768
                    range.Minimum = -50
                    _gainIndex = 5
                Case TCType.E
                    range.Maximum = 1000
                    range.Minimum = -200
                    _gainIndex = 1
                Case TCType.N
                    range.Maximum = 1300
                    range.Minimum = -200
                    _gainIndex = 4
                ' S gets the same bounds as R; only the gain code differs.
                Case TCType.S
                    range.Maximum = 1768
                    range.Minimum = -50
                    _gainIndex = 6
                ' Any TCType value outside these eight throws NotSupportedException, which reaches
                ' the caller of Type.
                Case Else
                    Throw New NotSupportedException
            End Select
            Return range
        End Function
    End Class

End Namespace
