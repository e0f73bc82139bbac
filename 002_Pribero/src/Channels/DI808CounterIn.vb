' Holds one counter input channel of a DI808 device as a ring buffer of 1,000,000 Short samples
' that this class drains and never fills. The writer side advances _headIndex and
' _currentWrapCount, and GetData advances _tailIndex and _previousWrapCount.
' CalculateAvailablePoints compares the two index/wrap pairs to find how many unread samples there
' are. Both Available and GetData take a SyncLock on the owning device object, so reads share one
' lock with anything else that locks the device. After a read, GetData hands the new tail back to
' the device in interleaved units.
Imports Pribero.Connections
Imports Pribero.Devices

Namespace Channels
    Public Class DI808CounterIn
        Implements ICounter, IIn

        Dim _Device As IDevice
        Dim _Enabled As Boolean
        ''' <summary>
        ''' Set to 0 here and left for other code to assign, since it is Friend and this class never
        ''' changes it after construction.
        ''' </summary>
        Friend _Number As Integer
        Dim _AcquisitionMethod As OversamplingMethod
        Dim _OverSamplingFactor As Double
        Dim _DataRange As New Range(Of Double)
        Dim _inputRange As New Range(Of Double)
        Dim _inputRangeList As New List(Of Range(Of Double))

        ''' <summary>
        ''' Sized to 1,000,000 elements, the same constant used as the wrap point in GetData and
        ''' CalculateAvailablePoints; changing one size requires changing them all.
        ''' </summary>
        Friend _channelBuffer As Short()

        ''' <summary>
        ''' Nothing in this class writes _headIndex or _currentWrapCount after construction; it only
        ''' reads them to compute availability.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0

        Friend _Available As Integer = 0
        Friend _sampleRate As Double = 0

        Friend Sub New(ByVal device As IDevice)
            _channelBuffer = New Short(999999) {}
            _headIndex = 0
            _tailIndex = 0

            _Device = device
            _Enabled = False
            _Number = 0

            _inputRange.Minimum = 0
            _inputRange.Maximum = 4294967296
            _inputRangeList.Add(_inputRange)

            _DataRange.Minimum = 0
            _DataRange.Maximum = 4294967296
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0
            _sampleRate = 100

        End Sub

        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set

        End Property

        Public Property InputRange() As Range(Of Double)
            Get
                Return _inputRange
            End Get
            Set(ByVal value As Range(Of Double))

            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _inputRangeList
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

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' Rate state lives on the DI808 object and is shared by every channel on it, so
                ' this getter reports the device rate adjusted for how many channels are enabled.
                Dim device As DI808 = _Device
                Return device.GetActualSampleRate(device._SampleRatePerChannel, device._channelsEnabled)
            End Get
            Set(ByVal value As Double)
                Dim device As DI808 = _Device
                ' Stores the requested per-channel rate on the device, so setting it through any
                ' channel changes it for all of them.
                device._SampleRatePerChannel = value
            End Set
        End Property

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Sub Reset() Implements ICounter.Reset
            ' Sends the ASCII command "R1" followed by a carriage return only when the connection
            ' reports it is connected.
            If _Device.Connection.IsConnected Then
                Dim command As String = "R1" + vbCr
                CType(_Device.Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            Else
                Throw New NotImplementedException
            End If

        End Sub

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                ' Locks the same device object that GetData locks, so the count is not computed
                ' while a copy is moving the tail.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Copies exactly size samples into buffer starting at offset and returns size, or returns
        ''' -1 if any exception occurs, for example when T cannot hold a Short. When no samples are
        ''' available it keeps polling in a loop with no delay, so the call does not return until
        ''' enough data has arrived.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData

            Dim result As Integer = 0
            Dim firstPartCount, toBeCopied As Integer
            toBeCopied = size
            Dim actualCopied As Integer = 0
            Dim availablePoints As Integer = 0
            Dim copiedTillNow As Integer = offset
            Try

                Do While toBeCopied > 0

                    SyncLock _Device
                        availablePoints = CalculateAvailablePoints()
                    End SyncLock

                    If Not availablePoints <= 0 Then

                        SyncLock _Device


                            ' Each pass takes the smaller of what remains to copy and what is
                            ' available.
                            If availablePoints > toBeCopied Then

                                actualCopied = toBeCopied

                            Else

                                actualCopied = availablePoints

                            End If

                            ' Splits a copy that runs past the buffer end. For example, with tail
                            ' 999000 and 3000 to copy, 1000 samples come from 999000 and 2000 from
                            ' 0, leaving tail at 2000.
                            If _tailIndex + actualCopied > 1000000 Then
                                firstPartCount = 1000000 - _tailIndex
                                Array.Copy(Me._channelBuffer, _tailIndex, buffer, copiedTillNow, firstPartCount)
                                copiedTillNow += firstPartCount
                                Array.Copy(Me._channelBuffer, 0, buffer, copiedTillNow, actualCopied - firstPartCount)
                                copiedTillNow += actualCopied - firstPartCount
                                _tailIndex = actualCopied - firstPartCount
                                ' Crossing the end means the reader has caught up to the writer's
                                ' wrap, so the wrap counts are made equal again.
                                _previousWrapCount = _currentWrapCount
                            ElseIf _tailIndex + actualCopied = 1000000 Then
                                Array.Copy(Me._channelBuffer, _tailIndex, buffer, copiedTillNow, actualCopied)
                                copiedTillNow += actualCopied
                                _tailIndex = 0
                                _previousWrapCount = _currentWrapCount
                            Else
                                Array.Copy(Me._channelBuffer, _tailIndex, buffer, copiedTillNow, actualCopied)
                                copiedTillNow += actualCopied
                                _tailIndex = _tailIndex + actualCopied
                                ' When the writer is more than one wrap ahead, the reader's wrap
                                ' count is resynchronised. It is set to the current wrap if the
                                ' head is still ahead of the tail, or to one behind if not.
                                If _previousWrapCount + 1 < _currentWrapCount Then
                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If

                            toBeCopied -= actualCopied
                            actualCopied = 0

                        End SyncLock
                    End If

                Loop
                ' Converts the per-channel tail into a position in the device's interleaved stream
                ' by multiplying by the number of enabled channels.
                CType(_Device, Pribero.Devices.DI808)._interleavedTailIndex = _tailIndex * CType(_Device, Pribero.Devices.DI808)._channelsEnabled
                result = size

            Catch ex As Exception
                result = -1
            End Try
            Return result
        End Function

        ''' <summary>
        ''' With equal wrap counts, the result is head minus tail, clamped at 0. With the writer
        ''' more than one wrap ahead, or exactly one wrap ahead with head at or past tail, the
        ''' buffer counts as full at 1,000,000. Otherwise it is 1,000,000 minus (tail − head); for
        ''' example, tail 900000 and head 100000 give 200000. A reader wrap count ahead of the
        ''' writer's gives -1.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer

            Try

                If _previousWrapCount = _currentWrapCount Then
                    Dim availableCount = _headIndex - _tailIndex
                    If availableCount < 0 Then availableCount = 0
                    Return availableCount

                ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                    Return 1000000
                ElseIf _previousWrapCount < _currentWrapCount Then
                    If _headIndex >= _tailIndex Then
                        Return 1000000

                    Else
                        Dim availableCount = 1000000 - (_tailIndex - _headIndex)
                        If availableCount < 0 Then availableCount = 0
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
        ''' Counts the enabled channels among device channel indices 0 to 10.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim i As Integer
            Dim scansize As Integer = 0
            For i = 0 To 10
                If _Device.Channels(i).Enabled = True Then
                    scansize += 1
                End If
            Next
            Return scansize
        End Function

        ''' <summary>
        ''' Rounds 750000/(scansize × rate) to an integer interval, clamps it to 75..65535, and then
        ''' inverts it. For example, 2 channels at 100 give an interval of 3750 and return exactly
        ''' 100. At 10000, Math.Round(37.5) gives 38, which is raised to 75, so the result is 5000.
        ''' A rate of 0 or less throws, and no enabled channels returns 0.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double

            Dim interval As Integer
            If _desiredSampleRate > 0 Then
                Dim scansize As Integer = GetScanListSize()

                If scansize > 0 Then
                    interval = CInt(Math.Round(750000 / (scansize * _desiredSampleRate)))
                    If interval < 75 Then
                        interval = 75

                    ElseIf interval > 65535 Then
                        interval = 65535
                    End If

                    Return 750000 / (scansize * interval)
                Else
                    Return 0
                End If
            Else
                Throw New ArgumentException
            End If
        End Function

    End Class
End Namespace
