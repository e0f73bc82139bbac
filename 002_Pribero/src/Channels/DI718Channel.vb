Namespace Channels
''' <summary>
''' What the DI-718's analog and digital channels share: the enabled state, the channel number,
''' the rate the device was set to, and the ring of 1,000,000 samples that DI718.ProcessBinaryData
''' fills (it moves _HeadIndex and _CurrentWrapCount; GetData moves the tail and the reader's lap).
''' </summary>
Public MustInherit Class DI718Channel
    Implements IChannel
    Implements IIn
    Protected _Device As Devices.DI718
    Private _Enabled As Boolean
    Protected _DataRange As New Range(Of Double)
    Friend _ChannelBuffer(999999) As Short
    Friend _ChannelNumber As Integer
    Friend _HeadIndex As Integer = 0
    Friend _TailIndex As Integer = 0
    Friend _CurrentWrapCount As Integer = 0
    Friend _PreviousWrapCount As Integer = 0
    Friend _Available As Integer = 0

    Protected Sub New(ByVal device As Devices.DI718)
        _Device = device
    End Sub

    Public Property Enabled As Boolean Implements IChannel.Enabled
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number As Integer Implements IChannel.Number
        Get
            Return _ChannelNumber
        End Get
    End Property

    Public ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    ''' <summary>
    ''' Gets the rate the device's clock dividers give, or sets the rate the device derives its
    ''' dividers from at the next Start. All channels of the device share it.
    ''' </summary>
    Public Property SampleRate As Double Implements IChannel.SampleRate
        Get
            Return _Device._BaseClockFrequency / ((_Device._ClockDivider(0) + 1) * (_Device._channelsEnabled + _Device._StorageEnabled + _Device._ClockDivider(1)))
        End Get
        Set(ByVal value As Double)
            _Device._SampleRate = value
        End Set
    End Property

    Public MustOverride ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges

    Public ReadOnly Property Available As Integer Implements IIn.Available
        Get
            _Available = CalculateAvailablePoints()
            Return _Available
        End Get
    End Property

    ''' <summary>
    ''' Copies size samples from the ring into buffer from offset on, waiting until they have all
    ''' arrived. Returns size, or -1 when the copy fails (a buffer too short, say).
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        Dim availableToGet = size
        Dim points = 0
        Dim startPoint As Integer = offset
        Try
            While (availableToGet > 0)
                SyncLock _Device
                    points = Math.Min(CalculateAvailablePoints(), availableToGet)
                    If points > 0 Then
                        If ((_TailIndex + points) >= 1000000) Then
                            'Copy from the tail to the end of the ring, then from its start
                            Dim firstRunCount = 1000000 - _TailIndex
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, startPoint, firstRunCount)
                            Array.Copy(_ChannelBuffer, 0, buffer, startPoint + firstRunCount, points - firstRunCount)
                            _TailIndex = points - firstRunCount
                            Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                        Else
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, startPoint, points)
                            _TailIndex += points
                            'A writer two or more laps ahead: resynchronize to the lap it is on
                            If (_PreviousWrapCount + 1) < _CurrentWrapCount Then
                                If _HeadIndex > _TailIndex Then
                                    _PreviousWrapCount = _CurrentWrapCount
                                Else
                                    _PreviousWrapCount = _CurrentWrapCount - 1
                                End If
                            End If
                        End If
                        startPoint += points
                        availableToGet -= points
                    End If
                End SyncLock
            End While
            _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
            _Device._previousWrapCount = _PreviousWrapCount
            Return size
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The number of unread samples in the ring: 1,000,000 when the writer is a lap or more ahead.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        Dim wrapAround = _PreviousWrapCount
        If (wrapAround = _CurrentWrapCount) Then
            Return _HeadIndex - _TailIndex
        ElseIf (wrapAround < (_CurrentWrapCount - 1)) OrElse (_HeadIndex >= _TailIndex) Then
            Return 1000000
        Else
            Return 1000000 - (_TailIndex - _HeadIndex)
        End If
    End Function
End Class
End Namespace
