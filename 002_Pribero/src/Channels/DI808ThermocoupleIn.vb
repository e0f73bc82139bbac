' Models a DI808 thermocouple input channel: raw samples collect in a 1,000,000-entry Short ring
' buffer that GetData drains, and the chosen thermocouple type fixes the temperature range, gain
' code and conversion slope. Assigning Type runs GetInputRange, which looks the type up in a fixed
' table and writes _gainIndex, and then derives _slope. Available and GetData both call
' CalculateAvailablePoints under a lock on the device object to compare the read position and lap
' with the Friend write position and lap. InputRange cannot be assigned, so Type is the only way
' to change the range.
Imports System.Threading
Imports Pribero.Devices

Namespace Channels
Public Class DI808ThermocoupleIn
    Implements IThermocouple
    Implements IIn
    ''' <summary>
    ''' Owning device. It is the lock object for the buffer and, cast to DI808, holds the sample
    ''' rate and the interleaved read position.
    ''' </summary>
    Private _Device As IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    Private _DesiredInputRange As New Range(Of Double)
    Friend _slope As Double
    Friend _offset As Double
    ''' <summary>
    ''' Fixed at 1,000,000 slots; the buffer methods hard-code that length in their wrap tests.
    ''' </summary>
    Friend _channelBuffer() As Short
    Friend _channelQueue As Queue
    ''' <summary>
    ''' Within a lap, head minus tail is the unread count.
    ''' </summary>
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    ''' <summary>
    ''' Writer and reader lap counts; GetData sets the reader's count equal to the writer's whenever
    ''' it wraps to slot 0.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    ''' <summary>
    ''' Only PossibleInputRanges uses this list. GetInputRange keeps its own copy of the ranges in a
    ''' Select Case, so a range changed in one place must be changed in the other.
    ''' </summary>
    Friend _inputRangeList As List(Of Range(Of Double))
    ''' <summary>
    ''' Gain code written by GetInputRange; it is 3 after construction, for type K.
    ''' </summary>
    Friend _gainIndex As Integer
    Private _TCType As TCType = Nothing
    ''' <summary>
    ''' The -200 to 1200 first set on _InputRange does not last; the Type assignment at the end
    ''' replaces it with K's -200 to 1372.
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
        _InputRange.Minimum = -200
        _InputRange.Maximum = 1200
        _DataRange.Minimum = -32768
        _DataRange.Maximum = 32768
        _gainIndex = 0
        ' Storing the field alone does not set the range or slope, which is why the property is
        ' assigned again at the end.
        _TCType = TCType.K

        ' These are the same ranges, in the same order, as GetInputRange's cases J, K, T, B, R, E,
        ' N. S reuses R's range and so has no entry of its own.
        Dim inputrangenumberone As New Range(Of Double)
        inputrangenumberone.Maximum = 1200
        inputrangenumberone.Minimum = -210
        _inputRangeList.Add(inputrangenumberone)

        Dim inputrangenumbertwo As New Range(Of Double)
        inputrangenumbertwo.Maximum = 1372
        inputrangenumbertwo.Minimum = -200
        _inputRangeList.Add(inputrangenumbertwo)

        Dim inputrangenumberthree As New Range(Of Double)
        inputrangenumberthree.Maximum = 400
        inputrangenumberthree.Minimum = -200
        _inputRangeList.Add(inputrangenumberthree)

        Dim inputrangenumberfour As New Range(Of Double)
        inputrangenumberfour.Maximum = 1820
        inputrangenumberfour.Minimum = 250
        _inputRangeList.Add(inputrangenumberfour)


        Dim inputrangenumberfive As New Range(Of Double)
        inputrangenumberfive.Maximum = 1768
        inputrangenumberfive.Minimum = -50
        _inputRangeList.Add(inputrangenumberfive)

        Dim inputrangenumbersix As New Range(Of Double)
        inputrangenumbersix.Maximum = 1000
        inputrangenumbersix.Minimum = -200
        _inputRangeList.Add(inputrangenumbersix)

        Dim inputrangenumberseven As New Range(Of Double)
        inputrangenumberseven.Maximum = 1300
        inputrangenumberseven.Minimum = -200
        _inputRangeList.Add(inputrangenumberseven)



        ' The default type goes through Type, which sets the range, gain index and slope.
        Type = TCType.K
    End Sub
    ''' <summary>
    ''' Unread count computed under the device lock and cached in _Available; it is -1 when the
    ''' reader's lap is ahead of the writer's.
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
    ''' Returns size only after that many samples have been copied to buffer from offset, spinning
    ''' while none are available. An exception returns -1 even if some samples were already copied
    ''' and consumed.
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
                        ' From tail 999500, 1200 samples split into 500 from the end and 700 from
                        ' the start; tail becomes 700 and the reader joins the writer's lap.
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
                            ' Pulls a reader that is two or more laps behind up to the writer's
                            ' lap, or to one lap behind it, depending on whether head is still
                            ' ahead of the new tail.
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
            ' Reports the read position in interleaved samples; with 3 channels enabled, a tail of
            ' 100 becomes 300.
            DirectCast(_Device, DI808)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI808)._channelsEnabled
            Return size
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The setter has an empty body; assign Type to change the range.
    ''' </summary>
    Public Property InputRange() As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list. Picking an entry from it has no effect, since InputRange ignores
    ''' assignment.
    ''' </summary>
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
    ''' Reads 1 and assigning throws; OversamplingMethod likewise reads LastPoint and rejects
    ''' assignment.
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

    ''' <summary>
    ''' The rate per channel is held by the device; the getter asks the device what it can actually
    ''' deliver for that request and _channelsEnabled.
    ''' </summary>
    Public Property SampleRate() As Double Implements IChannel.SampleRate
        Get
            Dim device808 As DI808 = _Device

            Return device808.GetActualSampleRate(device808._SampleRatePerChannel, device808._channelsEnabled)
        End Get
        Set(ByVal value As Double)
            Dim device808 As DI808 = _Device
            device808._SampleRatePerChannel = value

        End Set
    End Property

    ''' <summary>
    ''' _TCType is stored before the lookup, so an unsupported type still changes Type. The range,
    ''' gain code and slope keep their previous values, because GetInputRange throws first.
    ''' </summary>
    Public Property Type() As TCType Implements IThermocouple.Type
        Get
            Return _TCType
        End Get
        Set(ByVal value As TCType)
            _TCType = value
            _InputRange = GetInputRange(value)
            ' A count of 32768 maps to the range Maximum; for K, 1372/32768 ≈ 0.0419 per count.
            ' The offset is 0 whatever the range's Minimum.
            _slope = _InputRange.Maximum / 32768
            _offset = 0
        End Set
    End Property

    ''' <summary>
    ''' Same lap: head minus tail, floored at 0. One lap behind: 1000000 − (tail − head), e.g. tail
    ''' 600000 and head 200000 give 600000, or 1000000 if head ≥ tail. Further behind: 1000000.
    ''' Reader ahead, or an exception: -1.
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
    ''' A fixed table per type that also sets _gainIndex as a side effect. Any type not listed
    ''' throws NotSupportedException. R and S share the 1768/-50 range but get gain indices 5 and 6.
    ''' </summary>
    Private Function GetInputRange(ByVal value As TCType) As Range(Of Double)
        ' A new Range is built on every call, so _InputRange never shares an object with the
        ' PossibleInputRanges list.
        Dim returnRange As New Range(Of Double)
        ' The gain codes follow the alphabetical order of the type letters: B 0, E 1, J 2, K 3, N
        ' 4, R 5, S 6, T 7.
        Select Case value
            Case TCType.J
                returnRange.Maximum = 1200
                returnRange.Minimum = -210
                _gainIndex = 2
            Case TCType.K
                returnRange.Maximum = 1372
                returnRange.Minimum = -200
                _gainIndex = 3
            Case TCType.T
                returnRange.Maximum = 400
                returnRange.Minimum = -200
                _gainIndex = 7
            Case TCType.B
                returnRange.Maximum = 1820
                returnRange.Minimum = 250
                _gainIndex = 0
            Case TCType.R
                returnRange.Maximum = 1768
                returnRange.Minimum = -50
                _gainIndex = 5
            Case TCType.E
                returnRange.Maximum = 1000
                returnRange.Minimum = -200
                _gainIndex = 1
            Case TCType.N
                returnRange.Maximum = 1300
                returnRange.Minimum = -200
                _gainIndex = 4
            Case TCType.S
                returnRange.Maximum = 1768
                returnRange.Minimum = -50
                _gainIndex = 6

            Case Else
                Throw New NotSupportedException
        End Select

        Return returnRange
    End Function

End Class
End Namespace
