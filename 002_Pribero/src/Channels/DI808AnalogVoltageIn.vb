' Models one analog voltage input of a DI808 device: raw samples sit in a 1,000,000-entry Short
' ring buffer, and a requested voltage span is snapped to one of twelve fixed ranges with a
' matching gain code. The class only reads the write position and lap (_headIndex,
' _currentWrapCount), while GetData advances the read position and lap (_tailIndex,
' _previousWrapCount). Available and GetData both call CalculateAvailablePoints under a lock on
' the device object to compare the two pairs. Setting InputRange picks the range and refreshes
' _slope and _offset, and SampleRate is stored on and computed by the DI808 device.
Imports System.Threading
Imports Pribero.Devices

Namespace Channels
Public Class DI808AnalogVoltageIn
    Implements IAnalogVoltage
    Implements IIn
    ''' <summary>
    ''' The owning device. It is also the lock object for every buffer access here. SampleRate and
    ''' GetData cast it to DI808, so with any other IDevice, SampleRate throws and GetData returns
    ''' -1.
    ''' </summary>
    Private _Device As IDevice
    Private _Enabled As Boolean
    ''' <summary>
    ''' Reported by the read-only Number. Nothing in this class changes it from 0, so only code in
    ''' the same assembly can give the channel its index.
    ''' </summary>
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    Private _DesiredInputRange As New Range(Of Double)
    ''' <summary>
    ''' Volts per raw count and the range midpoint, both recomputed by the InputRange setter; for
    ''' ±50 they are 100/65536 ≈ 0.001526 and 0.
    ''' </summary>
    Friend _slope As Double
    Friend _offset As Double
    ''' <summary>
    ''' Ring buffer of 1,000,000 raw samples, since ReDim 999999 gives indices 0 through 999999. The
    ''' literal 1000000 in GetData and CalculateAvailablePoints must stay equal to this length.
    ''' </summary>
    Friend _channelBuffer() As Short
    Friend _channelQueue As Queue
    ''' <summary>
    ''' _headIndex is one past the newest sample and _tailIndex is the next sample to read; within
    ''' the same lap their difference is the unread count.
    ''' </summary>
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    ''' <summary>
    ''' Lap counters for the writer and the reader. When they are equal, both are in the same pass
    ''' over the buffer; when the reader is one behind, the writer has wrapped to the start since
    ''' the reader last did.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    ''' <summary>
    ''' PossibleInputRanges hands out this same list, so a caller that edits it also changes what
    ''' GetInputRange searches and the index-to-gain mapping it relies on.
    ''' </summary>
    Friend _inputRangeList As List(Of Range(Of Double))
    ''' <summary>
    ''' Gain code set by GetInputRange; after the constructor it is 8, the code for ±50.
    ''' </summary>
    Friend _gainIndex As Integer
    ''' <summary>
    ''' Allocates the buffer and fills the range table, then assigns InputRange so that the gain,
    ''' slope and offset come from ±50 instead of staying at 0.
    ''' </summary>
    Public Sub New(ByVal device As IDevice)
        _inputRangeList = New List(Of Range(Of Double))
        ReDim _channelBuffer(999999)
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
        _DataRange.Minimum = -32768
        _DataRange.Maximum = 32768
        _gainIndex = 0

        ' Twelve ranges from ±50 down to ±0.01. GetInputRange depends on this order: entries 0–5
        ' map to gain indices 8–13 and entries 6–11 to gain indices 0–5.
        Dim inputrangenumberone As New Range(Of Double)
        inputrangenumberone.Maximum = 50
        inputrangenumberone.Minimum = -50
        _inputRangeList.Add(inputrangenumberone)

        Dim inputrangenumbertwo As New Range(Of Double)
        inputrangenumbertwo.Maximum = 25
        inputrangenumbertwo.Minimum = -25
        _inputRangeList.Add(inputrangenumbertwo)

        Dim inputrangenumberthree As New Range(Of Double)
        inputrangenumberthree.Maximum = 10
        inputrangenumberthree.Minimum = -10
        _inputRangeList.Add(inputrangenumberthree)

        Dim inputrangenumberfour As New Range(Of Double)
        inputrangenumberfour.Maximum = 5
        inputrangenumberfour.Minimum = -5
        _inputRangeList.Add(inputrangenumberfour)


        Dim inputrangenumberfive As New Range(Of Double)
        inputrangenumberfive.Maximum = 2.5
        inputrangenumberfive.Minimum = -2.5
        _inputRangeList.Add(inputrangenumberfive)

        Dim inputrangenumbersix As New Range(Of Double)
        inputrangenumbersix.Maximum = 1
        inputrangenumbersix.Minimum = -1
        _inputRangeList.Add(inputrangenumbersix)

        Dim inputrangenumberseven As New Range(Of Double)
        inputrangenumberseven.Maximum = 0.5
        inputrangenumberseven.Minimum = -0.5
        _inputRangeList.Add(inputrangenumberseven)

        Dim inputrangenumbereight As New Range(Of Double)
        inputrangenumbereight.Maximum = 0.25
        inputrangenumbereight.Minimum = -0.25
        _inputRangeList.Add(inputrangenumbereight)


        Dim inputrangenumbernine As New Range(Of Double)
        inputrangenumbernine.Maximum = 0.1
        inputrangenumbernine.Minimum = -0.1
        _inputRangeList.Add(inputrangenumbernine)

        Dim inputrangenumberten As New Range(Of Double)
        inputrangenumberten.Maximum = 0.05
        inputrangenumberten.Minimum = -0.05
        _inputRangeList.Add(inputrangenumberten)

        Dim inputrangenumbereleven As New Range(Of Double)
        inputrangenumbereleven.Maximum = 0.025
        inputrangenumbereleven.Minimum = -0.025
        _inputRangeList.Add(inputrangenumbereleven)


        Dim inputrangenumbertwelve As New Range(Of Double)
        inputrangenumbertwelve.Maximum = 0.01
        inputrangenumbertwelve.Minimum = -0.01
        _inputRangeList.Add(inputrangenumbertwelve)


        InputRange = New Range(Of Double)
        InputRange = inputrangenumberone
    End Sub
    Public ReadOnly Property DataRange() As Range(Of Double) Implements IAnalogVoltage.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    Public Property Enabled() As Boolean Implements IAnalogVoltage.Enabled
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements IAnalogVoltage.Number
        Get
            Return _Number
        End Get
    End Property
    ''' <summary>
    ''' Always reports the 1 set in the constructor, and assigning throws NotImplementedException;
    ''' OversamplingMethod behaves the same way with LastPoint.
    ''' </summary>
    Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    ''' <summary>
    ''' The stored rate is a per-channel request kept on the device and shared by its channels.
    ''' Reading asks the device for the achievable rate given that request and the count from
    ''' GetMaxChannelsEnabled, so the result can differ from what was assigned.
    ''' </summary>
    Public Property SampleRate() As Double Implements IAnalogVoltage.SampleRate
        Get
            Dim device808 As DI808 = _Device

            Return device808.GetActualSampleRate(device808._SampleRatePerChannel, device808.GetMaxChannelsEnabled)
        End Get
        Set(ByVal value As Double)
            Dim device808 As DI808 = _Device
            device808._SampleRatePerChannel = value

        End Set
    End Property

    ''' <summary>
    ''' Recomputed on every read under the device lock; the result is -1 if the reader's lap count
    ''' has got ahead of the writer's.
    ''' </summary>
    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            SyncLock _Device
                _Available = CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Copies exactly size samples into buffer from offset onward and returns size, looping without
    ''' sleeping until enough have arrived, so it blocks while the channel is idle. Any exception
    ''' returns -1, possibly after some data was copied and _tailIndex moved. Examples are too small
    ''' a buffer or a T that Array.Copy cannot convert Short into. A size of 0 or less skips the
    ''' loop.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        Dim remaining As Integer = size
        Dim toCopy As Integer = 0
        Dim availablePoints As Integer = 0
        Dim bufferIndex As Integer = offset

        Try
            Dim firstCopyCount As Integer
            ' The count is taken in one lock and the copy is done in a second; when nothing is
            ' available, the loop goes straight back to counting.
            Do While remaining > 0
                SyncLock _Device
                    availablePoints = CalculateAvailablePoints()
                End SyncLock

                If availablePoints > 0 Then
                SyncLock _Device
                    If availablePoints > remaining Then
                        toCopy = remaining
                    Else
                        toCopy = availablePoints
                    End If
                    ' The read crosses the buffer end. With _tailIndex 999000 and toCopy 3000,
                    ' 1000 samples come from 999000–999999 and 2000 from 0–1999, leaving
                    ' _tailIndex at 2000. Having wrapped, the reader now shares the writer's lap.
                    If _tailIndex + toCopy > 1000000 Then
                        firstCopyCount = 1000000 - _tailIndex
                        System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, firstCopyCount)
                        bufferIndex += firstCopyCount
                        Dim secondCopyCount As Integer = toCopy - firstCopyCount
                        System.Array.Copy(_channelBuffer, 0, buffer, bufferIndex, secondCopyCount)
                        bufferIndex += secondCopyCount
                        _tailIndex = toCopy - firstCopyCount
                        Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                    ElseIf _tailIndex + toCopy = 1000000 Then
                        System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, toCopy)
                        bufferIndex += toCopy
                        _tailIndex = 0
                        Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                    Else
                        System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, toCopy)
                        bufferIndex += toCopy
                        _tailIndex += toCopy
                        ' A writer two or more laps ahead would keep CalculateAvailablePoints at
                        ' 1000000. The reader's lap is therefore pulled up: to the writer's lap
                        ' when head is still ahead of the new tail, otherwise to one lap behind.
                        If _previousWrapCount + 1 < _currentWrapCount Then
                            If _headIndex > _tailIndex Then
                                _previousWrapCount = _currentWrapCount
                            Else
                                _previousWrapCount = _currentWrapCount - 1
                            End If
                        End If
                    End If
                    remaining -= toCopy
                    toCopy = 0
                End SyncLock
                End If
            Loop
            ' Tells the device where reading stopped in interleaved units: the per-channel tail
            ' times the enabled channel count. A tail of 500 with 4 channels gives 2000.
            DirectCast(_Device, DI808)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI808)._channelsEnabled
            Return size
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            _InputRange = GetInputRange(value)
            ' 65536 counts span the chosen range, so ±10 gives 20/65536 ≈ 0.000305 V per count.
            ' The offset is the midpoint, which is 0 for each listed range because all of them are
            ' symmetric.
            _slope = (_InputRange.Maximum - _InputRange.Minimum) / (65536)
            _offset = (InputRange.Maximum + InputRange.Minimum) / 2
        End Set
    End Property

    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Return _inputRangeList
        End Get
    End Property

    ''' <summary>
    ''' In the same lap, the count is head minus tail, clamped at 0. With the reader one lap behind,
    ''' it is 1000000 minus the gap from head to tail: tail 900000 and head 100000 give 200000, or
    ''' 1000000 once head has reached tail. Two or more laps behind also gives 1000000. A reader
    ''' ahead of the writer, or any exception, gives -1.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        Try
            If _previousWrapCount = _currentWrapCount Then
                Dim availableCount As Integer = _headIndex - _tailIndex
                If availableCount < 0 Then
                    availableCount = 0
                End If
                Return availableCount
            ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                Return 1000000
            ElseIf _previousWrapCount < _currentWrapCount Then
                If _headIndex >= _tailIndex Then
                    Return 1000000
                Else
                    Dim availableCount As Integer = 1000000 - (_tailIndex - _headIndex)
                    If availableCount < 0 Then
                        availableCount = 0
                    End If
                    Return availableCount
                End If
            Else
                Return -1
            End If
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the correct gain and input voltage range based on input gain range.
    ''' </summary>
    ''' <param name="desiredInputRange">The desired input range for the gain</param>
    ''' <returns>The proper gain and input voltage range.</returns>
    Private Function GetInputRange(ByVal desiredInputRange As Range(Of Double)) As Range(Of Double)
        ' The entry whose Maximum is closest to the requested Maximum wins, a closer Minimum
        ' breaks ties, and an exact tie keeps the earlier entry. For ±7 the distances run 43, 18,
        ' 3, 2 and then grow, so ±5 (entry 3, gain 11) is returned. For ±0.3, ±0.25 (entry 7) wins
        ' with gain 1.
        Dim i As Integer = 0

        _gainIndex = 8

        Dim bestSoFar As Range(Of Double)
        bestSoFar = _inputRangeList.Item(0)
        Dim minimumMax As Double = Math.Abs(bestSoFar.Maximum - (desiredInputRange.Maximum))
        Dim minimumMin As Double = Math.Abs(bestSoFar.Minimum - (desiredInputRange.Minimum))
        Dim thisRange As Range(Of Double)
        For i = 0 To 5
            thisRange = _inputRangeList.Item(i)

            If (minimumMax > Math.Abs((thisRange.Maximum) - (desiredInputRange.Maximum))) Then
                bestSoFar = thisRange
                _gainIndex = i + 8
                minimumMax = Math.Abs(bestSoFar.Maximum - (desiredInputRange.Maximum))
                minimumMin = Math.Abs(bestSoFar.Minimum - (desiredInputRange.Minimum))
            ElseIf minimumMax = (Math.Abs((thisRange.Maximum) - (desiredInputRange.Maximum))) Then
                If minimumMin > (Math.Abs((thisRange.Minimum) - (desiredInputRange.Minimum))) Then
                    bestSoFar = thisRange
                    _gainIndex = i + 8
                    minimumMax = Math.Abs(bestSoFar.Maximum - (desiredInputRange.Maximum))
                    minimumMin = Math.Abs(bestSoFar.Minimum - (desiredInputRange.Minimum))
                End If
            End If
        Next

        For i = 6 To 11
            thisRange = _inputRangeList.Item(i)

            If (minimumMax > Math.Abs((thisRange.Maximum) - (desiredInputRange.Maximum))) Then
                bestSoFar = thisRange
                _gainIndex = i - 6
                minimumMax = Math.Abs(bestSoFar.Maximum - (desiredInputRange.Maximum))
                minimumMin = Math.Abs(bestSoFar.Minimum - (desiredInputRange.Minimum))
            ElseIf minimumMax = (Math.Abs((thisRange.Maximum) - (desiredInputRange.Maximum))) Then
                If minimumMin > (Math.Abs((thisRange.Minimum) - (desiredInputRange.Minimum))) Then
                    bestSoFar = thisRange
                    _gainIndex = i - 6
                    minimumMax = Math.Abs(bestSoFar.Maximum - (desiredInputRange.Maximum))
                    minimumMin = Math.Abs(bestSoFar.Minimum - (desiredInputRange.Minimum))
                End If
            End If

        Next

        Return bestSoFar
    End Function
End Class
End Namespace
