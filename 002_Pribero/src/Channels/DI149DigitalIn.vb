' Reads one channel's readings from a 1,000,000-slot ring buffer of Short values and reports the
' rate the device can actually sample at. The head index and the writer's wrap count are Friend
' fields that this class only reads. Available and GetData lock the device object and compare them
' with the reader's tail and wrap count through CalculateAvailablePoints. GetData copies the
' readings out and then passes the final tail back to the DI149 device. Setting SampleRate stores
' the request in all eleven input channels, and reading it recomputes the rate from the enabled
' channels.
Imports Pribero.Devices
Imports Pribero.Connections
Imports System.Threading


Namespace Channels
Public Class DI149DigitalIn
    Implements IDigital, IIn

#Region "private data"

    Private _Device As IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double


    Private _UnitsRange As New Range(Of Double)
    Private _InputLevel As New Range(Of Double)
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)

    Friend _slope As Double
    Friend _offset As Double

#End Region

#Region "channel buffer data"
    ''' <summary>
    ''' Ring storage with indices 0 to 999,999; the literal 1000000 in GetData and
    ''' CalculateAvailablePoints is its length.
    ''' </summary>
    Friend _channelBuffer As Short()
    Friend _channelQueue As Queue

    ''' <summary>
    ''' Head is the next write slot and tail the next read slot. _currentWrapCount is the writer's
    ''' pass and _previousWrapCount the reader's pass, so equal counts mean both are in the same
    ''' pass.
    ''' </summary>
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0

    Friend _Available As Integer = 0
    Friend _sampleRate As Double = 0.0
#End Region

#Region "constructor"
    'the constructor is always an internal constructor
    Friend Sub New(device As Pribero.Devices.IDevice)

        ReDim _channelBuffer(999999)

        _headIndex = 0
        _tailIndex = 0
        _Device = device
        _Enabled = False
        _Number = 0

        _UnitsRange.Minimum = 0
        _UnitsRange.Maximum = 15

        _InputLevel.Minimum = 0
        _InputLevel.Maximum = 15

        _InputRange.Minimum = 0
        _InputRange.Maximum = 15

        _DataRange.Minimum = 0
        _DataRange.Maximum = 15

        _Available = 0

        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _sampleRate = 100.0
    End Sub
#End Region

#Region "properties"
    Public Property OversamplingMethod() As OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(value As OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property OversamplingFactor() As Double
        Get
            Return _OverSamplingFactor
        End Get
        Set(value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property InputRange() As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(value As Range(Of Double))
            _InputRange = value
        End Set
    End Property
    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            ' A new list is built on each call, but it always holds the same InputRange object, so
            ' only one range is offered.
            Dim ranges As List(Of Range(Of Double)) = New List(Of Range(Of Double))
            ranges.Add(_InputRange)
            Return ranges
        End Get
    End Property

    Public Property Enabled() As Boolean Implements IChannel.Enabled
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements IChannel.Number
        Get
            Return _Number
        End Get
    End Property


    ''' <summary>
    ''' Gets or sets the sample rate for this channel. The
    ''' sample rate affects all channels and the value
    ''' is stored internally in each channel class.
    ''' </summary>
    ''' <value>sample rate in samples/second</value>
    ''' <returns>sample rate in samples/second</returns>
    Public Property SampleRate() As Double Implements IChannel.SampleRate
        Get
            ' Returns the achievable rate, not the stored request, so a stored value of 0 or less
            ' makes this getter throw ArgumentException.
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(value As Double)
            'ignore the actual sample rate. wait until we know all of the scanlist
            'information to figure this out
            For i As Integer = 0 To 7
                ' Stores the raw request in every input channel's field. The casts need channels 0
                ' to 7 to be analog voltage inputs and channels 8 to 10 the digital, frequency and
                ' counter inputs; otherwise InvalidCastException is thrown.
                DirectCast(_Device.Channels(i), DI149AnalogVoltageIn)._sampleRate = value
            Next i
            DirectCast(_Device.Channels(8), DI149DigitalIn)._sampleRate = value
            DirectCast(_Device.Channels(9), DI149FrequencyIn)._sampleRate = value
            DirectCast(_Device.Channels(10), DI149CounterIn)._sampleRate = value
        End Set
    End Property

    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    Public Property Direction() As IODirection Implements IDigital.Direction
        Get
            Return IODirection.Input
        End Get
        Set(value As IODirection)
            Throw New NotImplementedException
        End Set
    End Property
#End Region

#Region "public methods"

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            ' Locking on the device object serializes this count with the copy and index updates
            ' in GetData.
            SyncLock _Device
                _Available = CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Copies in chunks until size readings are taken and returns size only after the full count is
    ''' copied, waiting while none are available. Returns 0 on an invalid count, -1 on any exception.
    ''' </summary>
    Public Function GetData(Of T)(buffer() As T, offset As Integer, size As Integer) As Integer Implements IIn.GetData
        Dim sizeLeft As Integer = size
        Dim chunkSize As Integer = 0
        Dim availableCount As Integer = 0

        Dim currentBufferIndex As Integer = offset

        Try
            While (sizeLeft > 0)

                SyncLock _Device
                    ' The count is taken under one lock and the copy under a second lock, so chunk
                    ' sizes come from this snapshot.
                    availableCount = CalculateAvailablePoints()
                End SyncLock

                ' A count of -1 means the reader's wrap count is ahead of the writer's or the
                ' count failed. The call then ends with 0, even after earlier chunks were copied.
                If (availableCount < 0) Then
                    Return 0
                End If

                ' The loop retries at once with no pause until the writer advances.
                If (availableCount = 0) Then
                    Continue While
                End If

                SyncLock _Device
                    If (availableCount > sizeLeft) Then
                        chunkSize = sizeLeft
                    Else
                        chunkSize = availableCount
                    End If

                    If chunkSize < 0 Then
                        Return 0
                    End If

                    ' This read crosses the buffer end. For example, tail 999,900 with chunk 300
                    ' copies 100 slots from the end and 200 from index 0. The tail ends at 200,
                    ' and the reader's wrap count becomes the writer's.
                    If (_tailIndex + chunkSize) > 1000000 Then
                        Dim copyChunk As Integer = 1000000 - _tailIndex
                        ' Array.Copy accepts T only if a Short fits into it, such as Short, a
                        ' wider numeric type or Object. Any other T throws, and GetData returns
                        ' -1.
                        Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferIndex, copyChunk)
                        currentBufferIndex = currentBufferIndex + copyChunk
                        Dim remaining As Integer = chunkSize - copyChunk
                        If (remaining <= 0) Then Return 0
                        Array.Copy(_channelBuffer, 0, buffer, currentBufferIndex, remaining)
                        currentBufferIndex = currentBufferIndex + remaining

                        _tailIndex = chunkSize - copyChunk
                        Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                    ElseIf (_tailIndex + chunkSize = 1000000) Then
                        Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferIndex, chunkSize)
                        currentBufferIndex = currentBufferIndex + chunkSize
                        _tailIndex = 0
                        Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                    Else
                        Array.Copy(_channelBuffer, _tailIndex, buffer, currentBufferIndex, chunkSize)
                        currentBufferIndex = currentBufferIndex + chunkSize
                        _tailIndex = _tailIndex + chunkSize

                        ' A writer more than one wrap ahead has overrun unread data: the tail is
                        ' now on the writer's wrap when the head is past it, else one wrap behind.
                        If (_previousWrapCount + 1 < _currentWrapCount) Then
                            Dim wroteEarly As Boolean = _headIndex > _tailIndex
                            If (wroteEarly) Then
                                _previousWrapCount = _currentWrapCount
                            Else
                                _previousWrapCount = _currentWrapCount - 1
                            End If
                        End If
                    End If

                    sizeLeft = sizeLeft - chunkSize
                    chunkSize = 0

                End SyncLock
            End While

            ' Turns the per-channel tail into a position in the device's interleaved stream. For
            ' example, tail 200 with 4 enabled channels gives 800.
            DirectCast(_Device, DI149)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI149)._channelsEnabled
            DirectCast(_Device, DI149)._previousWrapCount = _previousWrapCount

            Return size

        Catch e As Exception
            Return -1
        End Try

    End Function
#End Region

#Region "helper methods"

    ''' <summary>
    ''' Counts unread readings. In the same pass it is head minus tail (head 500, tail 200 gives
    ''' 300), never below 0. With the writer one pass ahead it is 1,000,000 if head has reached
    ''' tail, else 1,000,000 minus the gap (tail 900,000, head 100,000 gives 200,000). With the
    ''' writer two or more passes ahead it is 1,000,000, and with the reader ahead it is -1.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        Dim availablePoints As Integer

        Try
            If (_previousWrapCount = _currentWrapCount) Then
                availablePoints = _headIndex - _tailIndex
                If (availablePoints < 0) Then availablePoints = 0
                Return availablePoints
            ElseIf (_previousWrapCount < _currentWrapCount - 1) Then
                'the entire buffer is filled - overrun condition
                Return 1000000
            ElseIf (_previousWrapCount < _currentWrapCount) Then
                If _headIndex >= _tailIndex Then
                    Return 1000000
                Else
                    availablePoints = 1000000 - (_tailIndex - _headIndex)
                    If (availablePoints < 0) Then availablePoints = 0
                    Return availablePoints
                End If
            Else
                Return -1
            End If

        Catch e As Exception
            Return -1
        End Try
    End Function
    Private Function GetScanListSize() As Integer
        Dim scanListSize As Integer = 0
        For i As Integer = 0 To 10
            If (_Device.Channels(i).Enabled) Then scanListSize = scanListSize + 1
        Next i
        Return scanListSize
    End Function
    ''' <summary>
    ''' Turns the request into a divisor of 750,000 and clamps it between 75 per enabled channel and
    ''' 65,535. For example, 10,000 Hz with three channels gives 75, raised to 225, for about
    ''' 3,333.3 Hz, while 5 Hz gives 150,000, cut to 65,535, for about 11.44 Hz. With no enabled
    ''' channels it returns 0.
    ''' </summary>
    Private Function GetActualSampleRate(_desiredSampleRate As Double) As Double
        If (_desiredSampleRate > 0) Then
            Dim scanListSize As Integer = GetScanListSize()
            If (scanListSize > 0) Then
                Dim currentDivisor As Integer = CType(Math.Round(750000 / _desiredSampleRate), Integer)
                If (currentDivisor < 75 * scanListSize) Then
                    currentDivisor = 75 * scanListSize
                ElseIf (currentDivisor > 65535) Then
                    currentDivisor = 65535
                End If
                Return 750000 / (currentDivisor)
            Else
                Return 0
            End If
        Else
            Throw New ArgumentException()
        End If
    End Function
    Private Sub New()
    End Sub


#End Region

End Class
End Namespace
