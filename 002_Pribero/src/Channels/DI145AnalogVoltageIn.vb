' Buffers and reads one analog voltage input of a DI145 device through a ring of 1,000,000 Short
' samples. _headIndex and _currentWrapCount are never advanced in this class. GetData reads them
' as the fill position and lap count, copies from _tailIndex forward, wraps at the ring end, and
' reports the new tail and lap back to the device as an interleaved position. Available and
' GetData both lock on the device object, so counting and copying see consistent indices. The
' sample rate is shared: setting it writes channels 0 to 3, and reading it divides a fixed 240
' among the enabled channels.
Imports System.Collections
Imports Pribero.Channels

Namespace Channels

Public class DI145AnalogVoltageIn
    Implements IAnalogVoltage
    Implements IIn

#Region "Declarations"

    ''' <summary>
    ''' Serves as the lock object for Available and GetData. It is also the route to sibling
    ''' channels through Channels.Item.
    ''' </summary>
    Private _Device As Pribero.Devices.IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As Pribero.Channels.OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _UnitsRange As New Range(Of Double)
    Private _InputLevel As New Range(Of Double)
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    ''' <summary>
    ''' _slope and _offset are not assigned in this class, so both stay 0 until set from outside.
    ''' ConvertToVolts applies raw * _slope + _offset with them.
    ''' </summary>
    Friend _slope As Double
    Friend _offset As Double
    ''' <summary>
    ''' The ring holds 1,000,000 samples, indexed 0 to 999,999. Every wrap test below uses that same
    ''' literal size, so the allocation and those tests must change together.
    ''' </summary>
    Friend _channelBuffer() As Short
    Friend _channelQueue As Queue
    ''' <summary>
    ''' _tailIndex is the next sample GetData copies. _headIndex is compared with it to count the
    ''' waiting samples.
    ''' </summary>
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    ''' <summary>
    ''' The two lap counters drive the count. Equal means head and tail are on the same lap. Current
    ''' one higher means the head has wrapped and the tail has not. Two or more higher is the
    ''' overrun case.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    Friend _sampleRate As Double

#End Region


#Region "Constructors"

    Public Sub New(ByVal device As Devices.IDevice)
        _channelQueue = New Queue

        ' VB array syntax gives the upper bound, so Short(999999) allocates 1,000,000 elements.
        _channelBuffer = New Short(999999) {}
        _headIndex = 0
        _tailIndex = 0

        _Device = device

        _Enabled = False
        _Number = 0
        _AcquisitionMethod = Pribero.Channels.OversamplingMethod.LastPoint
        _OverSamplingFactor = 0.00000

        _UnitsRange.Minimum = -10.0
        _UnitsRange.Maximum = 10.0
        _InputLevel.Minimum = -10.0
        _InputLevel.Maximum = 10.0
        _InputRange.Minimum = -10.0
        _InputRange.Maximum = 10.0
        _DataRange.Minimum = -2048.0
        _DataRange.Maximum = 2048.0
        _Available = 0

        ' Matters only for its sign. GetActualSampleRate checks that it is above 0 and otherwise
        ' ignores the value.
        _sampleRate = 100

    End Sub

#End Region


    Public Property Enabled() As Boolean Implements Pribero.Channels.IAnalogVoltage.Enabled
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

    Public Property SampleRate() As Double Implements IAnalogVoltage.SampleRate
        Get
            ' The result depends on how many channels are enabled, not on the stored number. For
            ' example, two enabled channels read as 120 whatever value was set.
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal Value As Double)
            ' Writes the value into the first four channels. Each must be a DI145AnalogVoltageIn,
            ' or DirectCast throws InvalidCastException. A value of 0 or less makes every later
            ' SampleRate read throw.
            For i As Integer = 0 To 3
                DirectCast(_Device.Channels.Item(i), DI145AnalogVoltageIn)._sampleRate = Value
            Next
        End Set
    End Property

    Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal Value As OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Public ReadOnly Property DataRange() As Range(Of Double) Implements IAnalogVoltage.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
        Get
            Return _InputRange
        End Get
        Set(ByVal Value As Range(Of Double))
        End Set
    End Property

    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            ' Only the current input range is offered, in a new one-element list on each call.
            Dim _returnList As New System.Collections.Generic.List(Of Range(Of Double))
            _returnList.Add(_InputRange)
            Return _returnList
        End Get
    End Property

    '---------------------------------------------------------------------
    Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y()
        ' Any failure returns Nothing instead of throwing. Examples are a Nothing array, or a
        ' reference-type Y whose Nothing default makes GetType throw.
        Try
            ' The result has the same length as the input. For an empty input UBound is -1, so the
            ' loop is skipped and an empty array comes back.
            Dim _returnArray(UBound(rawData)) As Y
            Dim _volts As Double
            Dim i As Integer
            Dim _tempResult As Y

            For i = 0 To UBound(rawData)
                ' Each element goes through its text form and Val, so T can be any type whose
                ' ToString yields a number. With _slope 0.005 and _offset -10, a raw 1024 becomes
                ' 5.12 - 10 = -4.88.
                _volts = Val(rawData(i).ToString) * _slope + _offset
                ' The Double is converted to the runtime type of Y's default value. With Y as
                ' Integer, for example, -4.88 becomes -5.
                _tempResult = CType(Convert.ChangeType(_volts, _tempResult.GetType), Y)
                _returnArray(i) = _tempResult
            Next
            Return _returnArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            SyncLock (_Device)
                ' Also caches the count in _Available. Doing this under the device lock keeps
                ' head, tail and lap fields from changing mid-calculation relative to GetData.
                _Available = CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property

    Public Function GetData(Of T)(ByVal buffer() As T, _
                     ByVal offset As Integer, _
                     ByVal size As Integer) As Integer Implements IIn.GetData
        ' Returns size on success and -1 on any exception. Failures include a destination too
        ' short from offset, or a T that Array.Copy cannot widen Short into, such as Byte.
        Try
            Dim _copySize As Integer
            Dim _availableCount As Integer = 0
            Dim _bufferPosition As Integer = offset
            Dim _firstCopySize As Integer
            Dim _secondCopySize As Integer

            Dim _sizeCounter As Integer = size

            ' Keeps polling until size samples have been copied. When nothing is waiting, it loops
            ' straight back without sleeping, so the call only returns once enough samples have
            ' arrived.
            Do Until (_sizeCounter <= 0)

                SyncLock _Device
                    _availableCount = CalculateAvailablePoints()
                End SyncLock

                ' A negative count, from a lap state CalculateAvailablePoints does not classify,
                ' and zero both do nothing and poll again.
                If (_availableCount < 0) Then
                ElseIf (_availableCount = 0) Then
                Else
                    ' The lock is taken a second time for the copy. The copy uses the count
                    ' measured under the first lock.
                    SyncLock _Device

                        If (_availableCount > _sizeCounter) Then
                            _copySize = _sizeCounter
                        Else
                            _copySize = _availableCount
                        End If

                        ' The copy would run past the ring end, so it is split. Example: tail
                        ' 999,990 with 25 to copy gives 10 from the end and 15 from index 0. The
                        ' new tail is 15, and the tail's lap catches up to the head's.
                        If (_tailIndex + _copySize > 1000000) Then

                            _firstCopySize = 1000000 - _tailIndex

                            Array.Copy(_channelBuffer, _tailIndex, buffer, _bufferPosition, _firstCopySize)
                            _bufferPosition += _firstCopySize

                            _secondCopySize = _copySize - _firstCopySize

                            Array.Copy(_channelBuffer, 0, buffer, _bufferPosition, _secondCopySize)
                            _bufferPosition += _secondCopySize

                            _tailIndex = _copySize - _firstCopySize

                            Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)


                        Else

                            ' When the copy ends exactly on the ring end, one copy suffices. The
                            ' tail returns to 0 and the laps become equal.
                            If (_tailIndex + _copySize = 1000000) Then

                                Array.Copy(_channelBuffer, _tailIndex, buffer, _bufferPosition, _copySize)
                                _bufferPosition += _copySize

                                _tailIndex = 0

                                Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            Else

                                Array.Copy(_channelBuffer, _tailIndex, buffer, _bufferPosition, _copySize)
                                _bufferPosition += _copySize

                                _tailIndex += _copySize

                                ' Check the wrap count for an overflow condition.

                                If (_previousWrapCount + 1 < _currentWrapCount) Then
                                    ' The head is two or more laps ahead. The tail's lap is set to
                                    ' the head's if the head is still past the tail, otherwise to
                                    ' one lap behind, giving CalculateAvailablePoints a state it
                                    ' can count.
                                    If (_headIndex > _tailIndex) Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If

                                End If

                            End If

                        End If

                        _sizeCounter = _sizeCounter - _copySize
                        _copySize = 0
                    End SyncLock
                End If
            Loop

            ' Tells the device where reading stopped in its interleaved stream: the per-channel
            ' tail times the enabled channel count. For example, tail 500 with 3 channels gives
            ' 1500. The cast requires the device to be a Devices.DI145.
            CType(_Device, Devices.DI145)._interleavedTailIndex = _tailIndex * CType(_Device, Devices.DI145)._channelsEnabled
            CType(_Device, Devices.DI145)._previousWrapCount = _previousWrapCount

            Return size
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Being private, this constructor blocks outside code, so instances built from outside always
    ''' receive a device.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Same lap: head - tail, clamped to 0, so head 300 and tail 100 give 200. Head one lap ahead
    ''' of the tail: ring size less the gap, so tail 999,000 and head 500 give 1,500. A tail lap
    ''' above the head lap reaches the final -1.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer

        Try

            If (_previousWrapCount = _currentWrapCount) Then

                Dim availableCount As Integer = _headIndex - _tailIndex

                If (availableCount < 0) Then
                    availableCount = 0
                End If

                Return availableCount

            Else
                If (_previousWrapCount < _currentWrapCount - 1) Then
                    'More than 1 rollover occurred.  An error has occurred within the buffering process.
                    Return 1000000
                Else

                    If (_previousWrapCount < _currentWrapCount) Then

                        ' With the head one lap ahead and not behind the tail, a full ring is
                        ' reported.
                        If (_headIndex >= _tailIndex) Then
                            'Rollover occurred
                            Return 1000000
                        Else
                            Dim availableCount As Integer = 1000000 - (_tailIndex - _headIndex)
                            If (availableCount < 0) Then
                                availableCount = 0
                            End If
                            Return availableCount
                        End If

                    End If

                End If

            End If

            'Unknown condition (which is a bad thing)
            Return -1

        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' This counts enabled channels among Item(0) to Item(4), as the digital channel does.
    ''' </summary>
    Private Function GetScanListSize() As Integer

        Dim _count As Integer = 0

        ' Only items 0 to 4 are examined, so the device must hold at least five channels, and any
        ' channel past Item(4) never counts.
        For i As Integer = 0 To 4
            If _Device.Channels.Item(i).Enabled Then
                _count += 1
            End If
        Next
        Return _count

    End Function

    ''' <summary>
    ''' The enabled channels, Item(4) included, share 240 samples per second, so three enabled
    ''' channels get 80 each. With none enabled, the rate is 0. A stored rate of zero or less
    ''' throws ArgumentException.
    ''' </summary>
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double

        If _desiredSampleRate > 0.0 Then

            Dim _count As Integer = GetScanListSize()

            If _count > 0 Then
                ' For example, five enabled channels give 48 each.
                Return 240.0 / _count
            Else
                If _Device.Channels.Item(4).Enabled = True And _count = 0 Then
                    Return 240.0
                Else
                    Return 0.0
                End If
            End If

        Else
            Throw New ArgumentException()
        End If

    End Function


End Class
End Namespace
