' Models a DI808 digital input channel whose state samples arrive in a 1,000,000-entry Short ring
' buffer and are read out with the same lap-counting scheme as the analog channel. GetData drains
' the buffer from _tailIndex and updates the reader lap. CalculateAvailablePoints compares that
' lap against the Friend write position and lap under a lock on the device object. Range,
' direction and oversampling are fixed, since their setters throw or ignore the value, and
' SampleRate lives on the DI808 device.
Imports System.Threading
Imports Pribero.Devices

Namespace Channels
Public Class DI808DigitalIn
    Implements IDigital
    Implements IIn
    ''' <summary>
    ''' Owning device, used as the lock for buffer access and cast to DI808 by SampleRate and
    ''' GetData.
    ''' </summary>
    Private _Device As IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    Private _DesiredInputRange As New Range(Of Double)
    ''' <summary>
    ''' Nothing in this class assigns these, so they stay 0.
    ''' </summary>
    Friend _slope As Double
    Friend _offset As Double
    ''' <summary>
    ''' 1,000,000 slots (indices 0–999999); GetData and CalculateAvailablePoints hard-code that
    ''' length.
    ''' </summary>
    Friend _channelBuffer() As Short
    Friend _channelQueue As Queue
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    ''' <summary>
    ''' Writer and reader lap counts. The reader may be level with the writer or one lap behind;
    ''' anything further behind is treated as a full buffer.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    Friend _inputRangeList As List(Of Range(Of Double))
    Friend _gainIndex As Integer
    ''' <summary>
    ''' Fixes the input and data range at 0 to 1. The closing InputRange assignments change nothing
    ''' because that setter discards its value, and _gainIndex keeps its default of 0.
    ''' </summary>
    Public Sub New(ByVal device As IDevice)
        _inputRangeList = New List(Of Range(Of Double))
        ReDim _channelBuffer(999999)
        _headIndex = 0
        _tailIndex = 0
        _Device = device
        _Enabled = False
        _Number = 0
        _OverSamplingFactor = 1
        _InputRange.Minimum = 0
        _InputRange.Maximum = 1
        _DataRange.Minimum = 0
        _DataRange.Maximum = 1
        _Available = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        Dim inputrangeinlist As New Range(Of Double)
        inputrangeinlist.Maximum = 1
        inputrangeinlist.Minimum = 0
        _inputRangeList.Add(inputrangeinlist)
        InputRange = New Range(Of Double)
        InputRange = _InputRange
    End Sub
    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    Public Property Enabled() As Boolean Implements IChannel.Enabled
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements IChannel.Number
        Get
            Return _Number
        End Get
    End Property

    ''' <summary>
    ''' Not bound to any interface member here. It reads 1 and assigning throws; OversamplingMethod
    ''' does the same, reading LastPoint.
    ''' </summary>
    Public Property OversamplingFactor() As Double
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New NotImplementedException
        End Set

    End Property

    Public Property OversamplingMethod() As OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property SampleRate() As Double Implements IChannel.SampleRate
        Get
            Dim device808 As DI808 = _Device

            ' Asks the device for the achievable rate from the per-channel request and
            ' _channelsEnabled; the setter only stores the request on the device, where every
            ' channel sees it.
            Return device808.GetActualSampleRate(device808._SampleRatePerChannel, device808._channelsEnabled)
        End Get
        Set(ByVal value As Double)
            Dim device808 As DI808 = _Device
            device808._SampleRatePerChannel = value

        End Set
    End Property

    Public Property Direction() As IODirection Implements IDigital.Direction
        Get
            ' The channel is input only; assigning a direction throws NotImplementedException.
            Return IODirection.Input
        End Get
        Set(ByVal value As IODirection)
            Throw New NotImplementedException
        End Set
    End Property

    ''' <summary>
    ''' Unread count computed under the device lock and cached in _Available; it is -1 if the reader
    ''' lap is ahead.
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
    ''' Spins until size samples have been copied into buffer starting at offset, then returns size.
    ''' Any exception returns -1, and by then part of the data may already have been consumed.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        Dim remaining As Integer = size
        Dim toCopy As Integer = 0
        Dim availablePoints As Integer = 0
        Dim bufferIndex As Integer = offset

        Try
            Dim firstCopyCount As Integer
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
                        ' Split copy across the end: starting from tail 999990, 30 samples take 10
                        ' from the end and 20 from the start, leaving tail at 20 and the reader on
                        ' the writer's lap.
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
                            ' Resynchronises a reader left two or more laps behind, so later
                            ' counts use the same-lap or one-lap formula.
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
            ' Reports the read position to the device in interleaved samples: tail times the
            ' number of enabled channels.
            DirectCast(_Device, DI808)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI808)._channelsEnabled
            Return size
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The setter has an empty body, so the range stays 0 to 1.
    ''' </summary>
    Public Property InputRange() As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))

        End Set
    End Property

    Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            ' Builds a new one-entry list on each call, holding the current _InputRange.
            Dim list As New List(Of Range(Of Double))
            list.Add(Me._InputRange)
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Private, so outside code must supply a device; this constructor leaves the buffer and the
    ''' range list unset.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' One lap behind with tail 999000 and head 500 gives 1000000 − 998500 = 1500 unread; head at
    ''' or past tail gives a full 1000000.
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

End Class
End Namespace
