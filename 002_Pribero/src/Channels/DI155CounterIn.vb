' Reads the counter input of a DI155 device through the same one-million-slot ring buffer scheme
' as the analog channels. The head and current wrap count are Friend fields advanced outside this
' class, and GetData moves the tail and previous wrap count, all under SyncLock on the shared
' device object. Its single input range and its data range both run from 0 to 16384, and
' InputRange ignores writes. Sample rate is stored in every channel of the device and turned into
' a reachable rate from the enabled channel count. Reset sends a text command over the device's
' connection.
Imports Pribero.Devices

Namespace Channels
Public Class DI155CounterIn
    Implements ICounter
    Implements IIn

    ''' <summary>
    ''' Friend, so only code in this assembly creates it. The one range object is both InputRange
    ''' and the only entry of PossibleInputRanges.
    ''' </summary>
    Friend Sub New(ByVal device As IDevice)
        _channelBuffer = New Int16(999999) {}
        _headIndex = 0
        _tailIndex = 0
        _Device = device
        _Enabled = False
        _Number = 0

        _inputRange.Minimum = 0
        _inputRange.Maximum = 16384
        _inputRangeList.Add(_inputRange)
        _DataRange.Minimum = 0
        _DataRange.Maximum = 16384
        _Available = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _sampleRate = 100
    End Sub

#Region " Sample Rate "
    Public Property OversamplingMethod() As OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set
            Throw New System.NotImplementedException
        End Set
    End Property
    Public Property OversamplingFactor() As Double
        Get
            Return _OverSamplingFactor
        End Get
        Set
            Throw New System.NotImplementedException
        End Set
    End Property
    ''' <summary>
    ''' The setter discards the value, so the range stays 0 to 16384.
    ''' </summary>
    Public Property InputRange() As Range(Of Double)
        Get
            Return _inputRange
        End Get
        Set
        End Set
    End Property

    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Return _inputRangeList
        End Get
    End Property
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
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal Value As Double)
            ' Stores the requested rate in all seven channels by position, casting slots 0 to 3 to
            ' analog, 4 digital, 5 frequency and 6 counter. A device laid out differently throws
            ' InvalidCastException.
            Dim index As Integer
            For index = 0 To 3
                DirectCast(_Device.Channels(index), DI155AnalogVoltageIn)._sampleRate = Value
            Next index
            DirectCast(_Device.Channels(4), DI155DigitalIn)._sampleRate = Value
            DirectCast(_Device.Channels(5), DI155FrequencyIn)._sampleRate = Value
            DirectCast(_Device.Channels(6), DI155CounterIn)._sampleRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the analog channels, this counts the input slots 0 to 6.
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
    ''' Same computation as the analog channels. With three enabled channels and 100 requested, the
    ''' factor is 750000 / 300 = 2500 and the result is 100. A factor below 75 is raised, so three
    ''' channels cannot exceed 750000 / 225 ≈ 3333.3.
    ''' </summary>
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
        If _desiredSampleRate > 0 Then
            Dim scanListSize As Integer = GetScanListSize()
            If scanListSize > 0 Then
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

    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
        End Get
    End Property


    ''' <summary>
    ''' Sends R1 followed by a carriage return, three ASCII bytes, when the connection is open. With
    ''' the connection closed it throws NotImplementedException.
    ''' </summary>
    Public Sub Reset() Implements ICounter.Reset
        If _Device.Connection.IsConnected Then
            Dim command As String = "R1" & ControlChars.Cr
            DirectCast(_Device, DI155)._Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
        Else
            Throw New NotImplementedException
        End If
    End Sub

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            SyncLock _Device
                _Available = CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Spins until size samples are copied, returning size, or -1 on any exception. Unlike the
    ''' analog channel, it updates _previousWrapCount with plain assignments and relies on the
    ''' device lock alone.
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
                    pointsAvailable = CalculateAvailablePoints()
                End SyncLock
                'while there are points available in the data buffer
                If pointsAvailable > 0 Then
                    SyncLock _Device
                        If pointsAvailable > pointsNeeded Then
                            pointsToCopy = pointsNeeded
                        Else
                            pointsToCopy = pointsAvailable
                        End If
                        ' Split copy across the ring end. A tail of 999999 with 5 points takes 1
                        ' from the end and 4 from the start, and the tail becomes 4.
                        If (_tailIndex + pointsToCopy) > 1000000 Then
                            'This is the number of points from _tailIndex to the end of the buffer
                            Dim firstHalfCount As Integer = (1000000 - _tailIndex)
                            System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, firstHalfCount)
                            bufferIndex += firstHalfCount


                            'this is the second half of the buffer. points from 0 to _headIndex
                            System.Array.Copy(_channelBuffer, 0, buffer, bufferIndex, pointsToCopy - firstHalfCount)
                            bufferIndex += pointsToCopy - firstHalfCount

                            'At this point we should have already processed the whole buffer
                            _tailIndex = pointsToCopy - firstHalfCount
                            _previousWrapCount = _currentWrapCount
                        ElseIf (_tailIndex + pointsToCopy) = 1000000 Then
                            System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, pointsToCopy)
                            bufferIndex += pointsToCopy


                            _tailIndex = 0
                            _previousWrapCount = _currentWrapCount
                        Else
                            'If _tailIndex is less than the end of the buffer
                            System.Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, pointsToCopy)
                            bufferIndex += pointsToCopy

                            _tailIndex += pointsToCopy
                            ' The reader was more than one wrap behind. After this read the tail
                            ' is placed on the head's wrap if the head is still ahead of it,
                            ' otherwise one wrap back.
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
            ' The device's wrap count is taken from this channel right after its interleaved tail,
            ' so both reflect the last completed read.
            DirectCast(_Device, DI155)._previousWrapCount = _previousWrapCount
            Return size
        Catch e As Exception
            Return -1
        End Try
    End Function

    Friend _channelBuffer As Int16()
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    ''' <summary>
    ''' Same cases as the analog channel. Equal wraps give head minus tail, never negative. A lag of
    ''' two or more wraps, or a lag of one with the head at or past the tail, gives the full
    ''' 1000000. A lag of one with the head behind gives 1000000 - (tail - head), and anything else
    ''' gives -1.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        Try
            If _previousWrapCount = _currentWrapCount Then
                Dim availablePoints As Integer = _headIndex - _tailIndex
                If availablePoints < 0 Then
                    availablePoints = 0
                End If
                Return availablePoints
            ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                Return 1000000
            ElseIf _previousWrapCount < _currentWrapCount Then
                If _headIndex >= _tailIndex Then
                    Return 1000000
                Else
                    Dim availablePoints As Integer = 1000000 - (_tailIndex - _headIndex)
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


    Private _Device As IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _DataRange As New Range(Of Double)
    Private _inputRange As New Range(Of Double)
    ''' <summary>
    ''' Created at declaration so the constructor can add the single range to it.
    ''' </summary>
    Private _inputRangeList As New System.Collections.Generic.List(Of Range(Of Double))
End Class
End Namespace
