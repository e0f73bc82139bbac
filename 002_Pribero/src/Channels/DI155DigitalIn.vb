' Exposes the DI-155 digital input as a channel that readers drain from a 1,000,000-sample Int16
' ring buffer. The write side is the Friend pair _headIndex and _currentWrapCount, which this
' class only reads. The read side is _tailIndex and _previousWrapCount, which GetData advances.
' Available and GetData both count unread points through CalculateAvailablePoints while holding a
' lock on the device object. GetData copies up to the end of the buffer and then continues from
' index 0. Setting SampleRate stores one request on all seven input channels, and reading it turns
' that request into the rate the decimation limits allow.
Imports System.IO.Ports

Namespace Channels
    ''' <summary>
    ''' DI-155 digital input channel class
    ''' </summary>
    Public Class DI155DigitalIn
        Implements IDigital
        Implements IIn

        Private _Device As Devices.IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _UnitsRange As New Range(Of Double)
        Private _InputLevel As New Range(Of Double)
        Private _InputRange As New Range(Of Double)
        Private _inputRangeList As New List(Of Range(Of Double))
        Private _DataRange As New Range(Of Double)
        Friend _slope As Double
        Friend _offset As Double
        ''' <summary>
        ''' Holds 1,000,000 samples. GetData tests wraps against the same literal 1000000, so
        ''' resizing the buffer means changing both places.
        ''' </summary>
        Friend _channelBuffer() As Int16
        Friend _channelQueue As Queue
        ''' <summary>
        ''' _headIndex is the next slot to be filled and _tailIndex is the next slot GetData reads.
        ''' Together with the two lap counts below, they decide how many points are unread.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        ''' <summary>
        ''' _currentWrapCount counts the head's laps and _previousWrapCount counts the tail's laps.
        ''' Each time the tail passes the end of the buffer, GetData copies the head's count into
        ''' the tail's.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _sampleRate As Double = 0.0#

        ''' <summary>
        ''' Starts with an empty buffer, with head and tail at 0 on lap 0, the channel disabled and
        ''' a requested rate of 100. _InputRange is also the only entry in the possible-ranges list,
        ''' so both refer to the same 0 to 15 object.
        ''' </summary>
        Friend Sub New(ByVal device As Devices.IDevice)

            _channelBuffer = New Int16(999999) {}
            _headIndex = 0
            _tailIndex = 0

            _Device = device
            _Enabled = False
            _Number = 0
            _UnitsRange.Minimum = -10.0#
            _UnitsRange.Maximum = 10.0#

            _InputLevel.Minimum = -10.0#
            _InputLevel.Maximum = 10.0#

            _InputRange.Minimum = 0.0#
            _InputRange.Maximum = 15.0#
            _inputRangeList.Add(_InputRange)

            _DataRange.Minimum = 0.0#
            _DataRange.Maximum = 15.0#
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0#
            _sampleRate = 100.0#
        End Sub

        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return Me._AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor() As Double
            Get
                Return Me._OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property InputRange() As Range(Of Double)
            Get
                Return Me._InputRange
            End Get
            Set
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return Me._inputRangeList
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
        ''' The getter passes the stored request through GetActualSampleRate. With 3 enabled
        ''' channels, a request of 100 reads back as 100. With no channel enabled, it reads 0.
        ''' </summary>
        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                Return Me.GetActualSampleRate(Me._sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Writes the raw request to all seven input slots so every input channel reports
                ' the same rate. Each slot must hold the type it is cast to, or an
                ' InvalidCastException is thrown.
                For i As Integer = 0 To 3
                    CType(Me._Device.Channels(i), DI155AnalogVoltageIn)._sampleRate = value
                Next
                CType(Me._Device.Channels(4), DI155DigitalIn)._sampleRate = value
                CType(Me._Device.Channels(5), DI155FrequencyIn)._sampleRate = value
                CType(Me._Device.Channels(6), DI155CounterIn)._sampleRate = value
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
            Set(ByVal value As IODirection)
                Throw New NotImplementedException
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                ' Takes the lock on the device object, the same object GetData locks, while the
                ' unread count is computed and cached in _Available.
                SyncLock (_Device)
                    _Available = Me.CalculateAvailablePoints()
                    Return Me._Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Copies size points into buffer starting at offset and returns size, or -1 if any step
        ''' throws. The loop runs until every requested point is copied. When nothing is available
        ''' it polls again without waiting, so the call returns only after enough data has arrived.
        ''' Array.Copy converts each Int16, so T must be a type Int16 widens to, such as Int16,
        ''' Int32 or Double; otherwise the copy throws and the result is -1.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Dim sizeLeft As Integer = size
            Dim count As Integer = 0
            Dim availableCount As Integer = 0
            Dim currentOffset As Integer = offset
            Dim rc As Integer
            Try

                While (sizeLeft > 0)

                    SyncLock (Me._Device)
                        availableCount = Me.CalculateAvailablePoints()
                    End SyncLock
                    ' A negative count, meaning the tail's lap is ahead of the head's, and a zero
                    ' count both skip copying and go round the loop again.
                    If (availableCount < 0) Then
                    ElseIf (availableCount = 0) Then
                    Else
                        SyncLock (Me._Device)

                            ' Takes the smaller of what is unread and what is still wanted.
                            If (availableCount > sizeLeft) Then
                                count = sizeLeft
                            Else
                                'get what data is available
                                count = availableCount
                            End If

                            ' The read crosses the end of the ring. For example, tail 999,000 and
                            ' count 1,500 copy 1,000 points up to the end, then 500 from index 0,
                            ' leaving the tail at 500.
                            If (_tailIndex + count) > 1000000 Then
                                Dim firstHalf As Integer = 1000000 - _tailIndex
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, firstHalf)
                                currentOffset += firstHalf
                                Dim secondHalf As Integer = count - firstHalf
                                Array.Copy(_channelBuffer, 0, buffer, currentOffset, secondHalf)
                                currentOffset += secondHalf
                                _tailIndex = count - firstHalf
                                ' The tail has finished its lap, so it now shares the head's lap
                                ' count.
                                Threading.Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                            ElseIf (_tailIndex + count = 1000000) Then
                                ' The read ends exactly on the last slot. The tail returns to 0
                                ' and takes the head's lap count, as in the wrapping case.
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, count)
                                currentOffset += count
                                _tailIndex = 0
                                Threading.Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, count)
                                currentOffset += count
                                _tailIndex = _tailIndex + count
                                ' After a gap of two or more laps the tail is on the head's lap when
                                ' the head is past it, else one lap behind.
                                If (_previousWrapCount + 1) < Me._currentWrapCount Then
                                    If (Me._headIndex > _tailIndex) Then
                                        _previousWrapCount = Me._currentWrapCount
                                    Else
                                        _previousWrapCount = Me._currentWrapCount - 1
                                    End If
                                End If
                            End If
                            sizeLeft -= count
                            count = 0
                        End SyncLock
                    End If
                End While
                ' Reports the read position to the device in interleaved units: this channel's
                ' tail times _channelsEnabled. For example, tail 500 with 3 channels gives 1,500.
                ' The channel's lap count is reported alongside it.
                CType(Me._Device, Devices.DI155)._interleavedTailIndex = _tailIndex * CType(Me._Device, Devices.DI155)._channelsEnabled
                CType(Me._Device, Devices.DI155)._previousWrapCount = _previousWrapCount
                rc = size
            Catch ex As Exception
                ' Indices advanced in earlier passes of the loop stay advanced when a later copy
                ' throws.
                rc = -1
            End Try
            Return rc
        End Function

        ''' <summary>
        ''' Counts unread points from the head and tail positions and their lap counts. On the same
        ''' lap, the count is head minus tail, never below 0. With the tail two or more laps behind,
        ''' it is the whole buffer. With the tail one lap behind, it is the whole buffer if the head
        ''' has reached the tail, otherwise the gap across the end. For example, tail 999,000 and
        ''' head 500 give 1,000,000 - 998,500 = 1,500. A tail lap ahead of the head's, or any
        ''' exception, gives -1.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                Dim availableCount As Integer
                If Me._previousWrapCount = Me._currentWrapCount Then
                    availableCount = Me._headIndex - Me._tailIndex
                    If availableCount < 0 Then
                        availableCount = 0
                    End If
                    Return availableCount
                ElseIf Me._previousWrapCount < Me._currentWrapCount - 1 Then
                    'under flow
                    Return (Me._channelBuffer.Length)
                ElseIf Me._previousWrapCount < Me._currentWrapCount Then
                    'if the wrapcounts are different then the difference can be no more than one.
                    'That means that the tailindex did not finish it's lap and the headindex did.
                    If (Me._headIndex >= _tailIndex) Then
                        'under flow
                        Return (Me._channelBuffer.Length)
                    Else
                        availableCount = Me._channelBuffer.Length - (_tailIndex - _headIndex)
                        If (availableCount < 0) Then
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

#Region "Private"
        ''' <summary>
        ''' Counts enabled channels among the input slots 0 to 6, as the analog channels do.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim size As Integer = 0
            For i As Integer = 0 To 6
                If Me._Device.Channels(i).Enabled Then
                    size = size + 1
                End If
            Next
            Return size
        End Function

        ''' <summary>
        ''' The per-channel rate is 750,000 / (channels × decimation), with decimation rounded and
        ''' clamped to 75..65535. For example, 7 channels at 2,000 round to 54, clamp to 75 and
        ''' give 1,428.57.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            Dim rc As Double
            If (_desiredSampleRate > 0) Then
                Dim scanlistSize As Integer = Me.GetScanListSize
                'Mimimum decimation factor is 75
                'Max decimation factor is 65535
                If (scanlistSize > 0) Then
                    ' Math.Round rounds halves to even. CInt throws OverflowException when the
                    ' quotient exceeds Int32; for one channel this happens with requests below
                    ' about 0.00035.
                    Dim decimationFactor As Integer = CInt(Math.Round(750000.0 / (scanlistSize * _desiredSampleRate)))
                    If (decimationFactor < 75) Then
                        decimationFactor = 75
                    ElseIf (decimationFactor > 65535) Then
                        decimationFactor = 65535
                    End If
                    rc = 750000.0 / (scanlistSize * decimationFactor)
                Else
                    rc = 0.0#
                End If
            Else
                Throw New ArgumentException
            End If
            Return rc
        End Function
#End Region

        Private Sub New()
        End Sub
    End Class


End Namespace
