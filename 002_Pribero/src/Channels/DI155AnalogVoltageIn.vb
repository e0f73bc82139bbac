' Reads one analog voltage input of a DI155 device from its own ring buffer of one million Int16
' samples. The head index and current wrap count are Friend fields advanced outside this class.
' GetData moves the tail and the previous wrap count, and CalculateAvailablePoints compares the
' two index/wrap pairs to find how many unread samples exist. All access to these indices is
' guarded by SyncLock on the device object, which every channel of that device shares. The class
' also snaps a requested input range to one of eight fixed ranges and derives the scale slope from
' it. It computes the achievable sample rate from how many of the device's seven channels are
' enabled.
Imports System.Collections.Generic
Imports System.Threading
Imports Pribero.Devices

Namespace Channels
Public Class DI155AnalogVoltageIn
    Implements IAnalogVoltage
    Implements IIn

#Region " ctor/dtor "
    ''' <summary>
    ''' Requires a device whose Channels list holds the seven members that SampleRate casts. The
    ''' eight ranges are added from widest to narrowest, and that list position is the gain index
    ''' GetInputRange records.
    ''' </summary>
    Public Sub New(ByVal device As IDevice)
        _inputRangeList = New List(Of Range(Of Double))
        ' One million slots. Every index test below uses 1000000 to match this size, so changing
        ' one means changing all of them.
        _channelBuffer = New Int16(999999) {}
        _headIndex = 0
        _tailIndex = 0
        _Available = 0
        _Device = device
        _Enabled = False
        _Number = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1

        _InputRange.Minimum = -50
        _InputRange.Maximum = 50
        _DataRange.Minimum = -8192
        _DataRange.Maximum = 8192
        _gainIndex = 0
        _sampleRate = 100
        Dim range50 As Range(Of Double)
        range50 = New Range(Of Double)()
        range50.Maximum = 50
        range50.Minimum = -50
        _inputRangeList.Add(range50)
        Dim range25 As Range(Of Double)
        range25 = New Range(Of Double)()
        range25.Maximum = 25
        range25.Minimum = -25
        _inputRangeList.Add(range25)
        Dim range12p5 As Range(Of Double)
        range12p5 = New Range(Of Double)()
        range12p5.Maximum = 12.5
        range12p5.Minimum = -12.5
        _inputRangeList.Add(range12p5)
        Dim range10 As Range(Of Double)
        range10 = New Range(Of Double)()
        range10.Maximum = 10
        range10.Minimum = -10
        _inputRangeList.Add(range10)
        Dim range6p25 As Range(Of Double)
        range6p25 = New Range(Of Double)()
        range6p25.Maximum = 6.25
        range6p25.Minimum = -6.25
        _inputRangeList.Add(range6p25)
        Dim range5 As Range(Of Double)
        range5 = New Range(Of Double)()
        range5.Maximum = 5
        range5.Minimum = -5
        _inputRangeList.Add(range5)
        Dim range3p125 As Range(Of Double)
        range3p125 = New Range(Of Double)()
        range3p125.Maximum = 3.125
        range3p125.Minimum = -3.125
        _inputRangeList.Add(range3p125)
        Dim range2p5 As Range(Of Double)
        range2p5 = New Range(Of Double)()
        range2p5.Maximum = 2.5
        range2p5.Minimum = -2.5
        _inputRangeList.Add(range2p5)

        ' Goes through the property setter so _slope and _gainIndex are set too. For ±50 the slope
        ' is 100 / 16384 ≈ 0.0061 per count.
        Me.InputRange = range50
    End Sub
#End Region

    Public Property Enabled() As Boolean Implements IChannel.Enabled
        Get
            Return _Enabled
        End Get
        Set
            _Enabled = Value
        End Set
    End Property
    Public ReadOnly Property Number() As Integer Implements IChannel.Number
        Get
            Return _Number
        End Get
    End Property
    Public Property SampleRate() As Double Implements IChannel.SampleRate
        Get
            ' Returns the rate the hardware can reach rather than the stored request; see
            ' GetActualSampleRate.
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal Value As Double)
            ' Writes the same requested rate into all seven channels of the device so they share
            ' one rate. The casts assume slots 0 to 3 are analog, 4 digital, 5 frequency and 6
            ' counter, and throw InvalidCastException for any other layout.
            Dim index As Integer
            For index = 0 To 3
                DirectCast(_Device.Channels(index), DI155AnalogVoltageIn)._sampleRate = Value
            Next index
            DirectCast(_Device.Channels(4), DI155DigitalIn)._sampleRate = Value
            DirectCast(_Device.Channels(5), DI155FrequencyIn)._sampleRate = Value
            DirectCast(_Device.Channels(6), DI155CounterIn)._sampleRate = Value
        End Set
    End Property
    Friend _Number As Integer
    Private _Device As IDevice
    Private _Enabled As Boolean
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    Private _DesiredInputRange As New Range(Of Double)
    Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set
            Throw New System.NotImplementedException
        End Set
    End Property
    Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
        Get
            Return _OverSamplingFactor
        End Get
        Set
            Throw New System.NotImplementedException
        End Set
    End Property
    Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
        Get
            Return _InputRange
        End Get
        Set
            ' Snaps the request to the nearest supported range, which also updates _gainIndex. The
            ' slope divides that span by the 16384-count span of _DataRange, so ±10 gives 20 /
            ' 16384 ≈ 0.00122.
            _InputRange = GetInputRange(value)
            _slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384
        End Set
    End Property
    Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Return _inputRangeList
        End Get
    End Property
    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            ' Takes the device-wide lock so the indices are not read while another thread moves
            ' them. The result is also cached in _Available.
            SyncLock _Device
                _Available = CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property


    ''' <summary>
    ''' Blocks until size samples have been copied into buffer starting at offset, polling with no
    ''' sleep or timeout, and returns size, or -1 if any exception is raised. Array.Copy only
    ''' performs widening primitive conversions, so T must hold Int16 values, as Int16, Int32 or
    ''' Double do. Otherwise the exception is caught and -1 returned, possibly after some samples
    ''' were already consumed.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        Dim pointsNeeded As Integer = size
        Dim pointsToCopy As Integer = 0
        Dim pointsAvailable As Integer = 0
        Dim bufferIndex As Integer = offset
        Try
            'Wait for the points we need to be available in the channel buffer
            Do While pointsNeeded > 0
                SyncLock _Device
                    ' A result of 0 or -1 skips the copy, and the loop simply polls again.
                    pointsAvailable = CalculateAvailablePoints()
                End SyncLock
                'while there are points available in the data buffer
                If pointsAvailable > 0 Then
                    SyncLock _Device
                        ' Takes no more than what is still needed, so the total copied never
                        ' exceeds size.
                        If pointsAvailable > pointsNeeded Then
                            pointsToCopy = pointsNeeded
                        Else
                            pointsToCopy = pointsAvailable
                        End If
                        ' The read crosses the end of the ring. For example, a tail of 999900 with
                        ' 300 points copies 100 from the end, then 200 from index 0, leaving the
                        ' tail at 200.
                        If (_tailIndex + pointsToCopy) > 1000000 Then
                            'This is the number of points from _tailIndex to the end of the buffer
                            Dim firstHalfCount As Integer = (1000000 - _tailIndex)
                            System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, firstHalfCount)
                            bufferIndex += firstHalfCount


                            'this is the second half of the buffer. points from 0 to _headIndex
                            Dim secondHalfCount As Integer = pointsToCopy - firstHalfCount
                            System.Array.Copy(_channelBuffer, 0, buffer, bufferIndex, secondHalfCount)
                            bufferIndex += secondHalfCount

                            'At this point we should have already processed the whole buffer
                            _tailIndex = pointsToCopy - firstHalfCount
                            ' The tail has wrapped, so the reader is now on the head's wrap.
                            ' Exchange makes the store atomic.
                            Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                        ElseIf (_tailIndex + pointsToCopy) = 1000000 Then
                            System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, pointsToCopy)
                            bufferIndex += pointsToCopy

                            _tailIndex = 0
                            Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                        Else
                            'If _tailIndex is less than the end of the buffer
                            System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, pointsToCopy)
                            bufferIndex += pointsToCopy

                            _tailIndex += pointsToCopy
                            ' Entered when the reader had fallen more than one wrap behind. The
                            ' tail is now on the head's wrap when the head is past it, else one
                            ' wrap behind.
                            If _previousWrapCount + 1 < _currentWrapCount Then
                                If _headIndex > _tailIndex Then
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If
                        pointsNeeded -= pointsToCopy
                        pointsToCopy = 0
                    End SyncLock
                End If
            Loop

            'In case attempting a call while a read is in progress
            DirectCast(_Device, DI155)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI155)._channelsEnabled
            DirectCast(_Device, DI155)._previousWrapCount = _previousWrapCount
            Return size
        Catch e As Exception
            Return -1
        End Try
    End Function

    Friend _slope As Double
    Friend _offset As Double
    Friend _channelBuffer As Int16()
    Friend _channelQueue As System.Collections.Queue
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    ''' <summary>
    ''' Derives the unread count from the two index/wrap pairs. Returns -1 when the reader's wrap
    ''' count is ahead of the writer's, or on any exception.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        Try
            ' On the same wrap, the unread points lie between tail and head, and a negative
            ' difference is clamped to 0.
            If _previousWrapCount = _currentWrapCount Then
                'All the points are at the end of the buffer
                Dim availablePoints As Integer = _headIndex - _tailIndex
                If availablePoints < 0 Then
                    availablePoints = 0
                End If
                Return availablePoints
            ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                'Consumer is too slow.
                Return 1000000
            ElseIf _previousWrapCount < _currentWrapCount Then
                'There are points at the beginning of the queue and at the end of the queue.
                If _headIndex >= _tailIndex Then
                    'Both lists of points are in order as are the indexes.
                    Return 1000000
                Else
                    'We have passed the end of the array and are back at 0. The tail index wasn't reset
                    'and the head index isn't the beginning of the list, so we need to add the end of the list
                    'to the beginning of the list to get the number of points. _tailIndex may be a large number
                    'and _headIndex will be a small number.
                    Dim availablePoints As Integer = 1000000 - (_tailIndex - _headIndex)
                    ' With the tail at 999000 and the head at 500, the count is 1000000 - 998500 =
                    ' 1500.
                    If availablePoints < 0 Then
                        availablePoints = 0
                    End If
                    Return availablePoints
                End If
            End If
            Return -1
        Catch e As Exception
            Return -1
        End Try
    End Function
#Region " Gain Index to Range "
    Friend _inputRangeList As List(Of Range(Of Double))
    Friend _gainIndex As Integer
    ''' <summary>
    ''' Picks the supported range whose maximum is closest to the request, breaking ties by the
    ''' closer minimum, and records its list position in _gainIndex. On a full tie the earlier range
    ''' is kept. For a request of -8 to 8, the maximum distances are 42, 17, 4.5, 2, 1.75, 3, 4.875
    ''' and 5.5, so ±6.25 is chosen with gain index 4.
    ''' </summary>
    Private Function GetInputRange(ByVal desiredInputRange As Range(Of Double)) As Range(Of Double)
        Dim bestFit As Range(Of Double)
        Dim index As Integer = 0
        _gainIndex = 0
        bestFit = _inputRangeList(0)
        Dim CurrentMaximumDelta As Double = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
        Dim CurrentMinimumDelta As Double = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)

        ' Index 0 is compared with itself first and never replaces the seed, so index stays in
        ' step with every element.
        For Each range As Range(Of Double) In _inputRangeList
            If CurrentMaximumDelta > Math.Abs(range.Maximum - desiredInputRange.Maximum) Then
                bestFit = range
                _gainIndex = index
                CurrentMaximumDelta = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                CurrentMinimumDelta = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
            ElseIf CurrentMaximumDelta = Math.Abs(range.Maximum - desiredInputRange.Maximum) Then
                If CurrentMinimumDelta > Math.Abs(range.Minimum - desiredInputRange.Minimum) Then
                    bestFit = range
                    _gainIndex = index
                    CurrentMaximumDelta = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                    CurrentMinimumDelta = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                End If
            End If
            index += 1
        Next
        Return bestFit
    End Function

#End Region

#Region " Sample Rate "

    ''' <summary>
    ''' Counts enabled channels among slots 0 to 6 of the device, including the non-analog ones.
    ''' This is the scan list length the base rate is divided by.
    ''' </summary>
    Private Function GetScanListSize() As Integer
        Dim enabledChannels As Integer = 0
        For index As Integer = 0 To 6
            If _Device.Channels(index).Enabled Then
                enabledChannels += 1
            End If
        Next index
        Return enabledChannels
    End Function

    Friend _sampleRate As Double = 0
    ''' <summary>
    ''' Turns a requested rate into one reachable by dividing 750000 by an integer factor per
    ''' enabled channel, with the factor held between 75 and 65535. With two channels at 100 the
    ''' factor is 3750 and the result is exactly 100. With one channel at 20000 the factor rounds to
    ''' 38, is raised to 75, and the result is 10000. Returns 0 when no channel is enabled and
    ''' throws ArgumentException for a rate of 0 or less.
    ''' </summary>
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
        If _desiredSampleRate > 0 Then
            Dim scanListSize As Integer = GetScanListSize()
            If scanListSize > 0 Then
                ' CInt rounds to nearest with ties to even rather than truncating. It throws
                ' OverflowException if the quotient leaves the Int32 range, as with a very small
                ' requested rate.
                Dim decimationFactor As Int32 = CInt(750000 / (scanListSize * _desiredSampleRate))
                If decimationFactor < 75 Then
                    decimationFactor = 75
                ElseIf decimationFactor > 65535 Then
                    decimationFactor = 65535
                End If
                Return 750000 / (scanListSize * decimationFactor)
            End If
            Return 0
        End If
        Throw New ArgumentException
    End Function


#End Region
    ''' <summary>
    ''' Private, so a channel cannot be built without a device.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
