' Exposes one thermocouple input of a DI245 device as a channel that keeps raw Short samples in a
' 1,000,000-entry circular buffer and hands them to callers through GetData. _headIndex and
' _currentWrapCount mark the write side of that buffer. _tailIndex and _previousWrapCount mark the
' read side, which GetData advances. CalculateAvailablePoints compares the two pairs to count
' unread points, and both it and the copy run under a lock on the device object. Setting Type
' picks the temperature range and gain index for the thermocouple type and derives _slope and
' _offset from that range.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Threading
Imports Pribero.Devices


Namespace Channels

    Public Class DI245ThermocoupleIn
        Implements IThermocouple
        Implements IIn

        Private _Device As Devices.IDevice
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
        ''' Holds 1,000,000 Shorts (indices 0 to 999999). Every wrap test in this class uses the
        ''' literal 1000000, so the buffer size and those literals must change together.
        ''' </summary>
        Friend _channelBuffer() As Short
        Friend _channelQueue As Queue
        ''' <summary>
        ''' _tailIndex is the next position GetData reads from; it returns to 0 when it reaches
        ''' 1000000.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        ''' <summary>
        ''' When the two counters are equal, unread data lies between tail and head. When
        ''' _currentWrapCount is one ahead, unread data runs past the end of the buffer and back to
        ''' head. More than one ahead is treated as a full buffer whose older data was overwritten.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        ''' <summary>
        ''' Holds the last result computed by the Available property.
        ''' </summary>
        Friend _Available As Integer = 0
        ''' <summary>
        ''' Filled in the constructor in the order J, K, T, B, R, E, N, with no entry
        ''' for S. A position in this list is not a _gainIndex.
        ''' </summary>
        Friend _inputRangeList As New List(Of Range(Of Double))
        ''' <summary>
        ''' Set only by GetInputRange, to a value from 0 to 7 that depends on the thermocouple type.
        ''' </summary>
        Friend _gainIndex As Integer

        Sub New(ByVal device As Devices.IDevice)
            ' An upper bound of 999999 gives 1,000,000 elements.
            ReDim Me._channelBuffer(999999)
            _headIndex = 0
            _tailIndex = 0
            _Available = 0
            Me._Device = device
            Me._Enabled = False
            Me._Number = 0

            Me._AcquisitionMethod = OversamplingMethod.LastPoint
            Me._OverSamplingFactor = 1.0

            ' These values do not last; the Type assignment at the end of the constructor replaces
            ' _InputRange with the J range.
            Me._InputRange.Minimum = -200 'This property is based on Thermocoupletype
            Me._InputRange.Maximum = 1200

            Me._DataRange.Minimum = -8192
            Me._DataRange.Maximum = 8192
            Me._gainIndex = 0

            ' The field is set directly here, and the Type setter below then runs the full path
            ' for the same type.
            Me._TCType = TCType.J
            Dim JRange As New Range(Of Double)
            JRange.Maximum = 1200
            JRange.Minimum = -210
            Me._inputRangeList.Add(JRange)
            Dim KRange As New Range(Of Double)
            KRange.Maximum = 1372
            KRange.Minimum = -200
            Me._inputRangeList.Add(KRange)
            Dim TRange As New Range(Of Double)
            TRange.Maximum = 400
            TRange.Minimum = -200
            Me._inputRangeList.Add(TRange)
            Dim BRange As New Range(Of Double)
            BRange.Maximum = 1820
            BRange.Minimum = 250
            Me._inputRangeList.Add(BRange)
            Dim RRange As New Range(Of Double)
            RRange.Maximum = 1768
            RRange.Minimum = -50
            Me._inputRangeList.Add(RRange)
            Dim ERange As New Range(Of Double)
            ERange.Maximum = 1000
            ERange.Minimum = -200
            Me._inputRangeList.Add(ERange)

            Dim NRange As New Range(Of Double)
            NRange.Maximum = 1300
            NRange.Minimum = -200
            Me._inputRangeList.Add(NRange)

            ' Going through the setter sets _InputRange to -210..1200, _gainIndex to 2, _slope to
            ' 1410/32768 ≈ 0.0430 and _offset to (1200 + -210)/2 = 495.
            Me.Type = TCType.J
        End Sub

        ReadOnly Property Available() As Integer Implements Channels.IIn.Available
            Get
                ' The lock on the shared device object keeps the indices and wrap counters from
                ' being read mid-update by code that locks the same object.
                SyncLock Me._Device
                    Me._Available = CalculateAvailablePoints()
                    Return Me._Available
                End SyncLock
            End Get
        End Property

        ''' This function will copy data from thr internal circular buffer into
        ''' THe user provided linear buffer. It can handle copying in pieces to si space
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, _
                                    ByVal size As Integer) As Integer Implements Channels.IIn.GetData

            ' bufferOffset tracks the next free slot in the caller's buffer across loop passes and
            ' wrapped pieces.
            Dim bufferOffset As Integer = offset
            Dim availableCount As Integer = 0

            Dim pointsToCopy As Integer = 0
            Dim FirstPieceRead As Integer
            Dim SecondPieceRead As Integer

            Try


                Dim pointsToRead As Integer = size

                ' Loops until exactly size points are copied. When none are available, the loop
                ' goes straight round again with no wait, so the call holds the calling thread
                ' until enough points exist.
                While (pointsToRead > 0)

                    SyncLock Me._Device
                        availableCount = CalculateAvailablePoints()
                    End SyncLock


                    ' A negative count comes from CalculateAvailablePoints when _previousWrapCount
                    ' is ahead of _currentWrapCount or its own calculation failed; nothing is
                    ' copied and the loop retries.
                    If availableCount < 0 Then
                        '' Part of the current block is not complete
                        pointsToCopy = 0
                    ElseIf availableCount = 0 Then
                        '' No point is ready yet - wait for more to be produced...
                        pointsToCopy = 0
                    Else
                        SyncLock Me._Device


                            ' Copies no more than the caller still needs, so a surplus stays in
                            ' the circular buffer for the next call.
                            If availableCount > pointsToRead Then
                                ' If the time line cam be followed read only what is
                                ' Needed
                                pointsToCopy = pointsToRead
                            Else
                                ' If time line not being followed read as much as we can...
                                pointsToCopy = availableCount
                            End If

                            ' Example: with tail 999000 and 1500 points to copy, the first piece
                            ' is 1000 points (999000 to 999999) and the second is 500 points from
                            ' index 0. Tail ends at 500, and the reader's wrap count catches up
                            ' with the writer's.
                            If (Me._tailIndex + pointsToCopy) > 1000000 Then
                                'Data in internal circular buffer wraps
                                ' Read first piece upto the end of internal buffer

                                FirstPieceRead = 1000000 - Me._tailIndex
                                ' Array.Copy converts each Short to T only where that is a
                                ' widening conversion; any other T makes it throw, and the call
                                ' returns -1.
                                Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, bufferOffset, FirstPieceRead)
                                bufferOffset += FirstPieceRead
                                ''Second piece from begining of interanal buffer
                                SecondPieceRead = pointsToCopy - FirstPieceRead
                                Array.Copy(Me._channelBuffer, 0, buffer, bufferOffset, SecondPieceRead)
                                bufferOffset += SecondPieceRead
                                _tailIndex = pointsToCopy - FirstPieceRead
                                Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)

                            Else
                                ' Reading exactly to the end of the buffer also counts as a wrap,
                                ' so tail resets to 0 and the counters are made equal.
                                If (Me._tailIndex + pointsToCopy) = 1000000 Then
                                    '' Data in internal buffer does not wrap
                                    Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, bufferOffset, pointsToCopy)
                                    bufferOffset += pointsToCopy
                                    '' tailindex wraps to the begining.
                                    Me._tailIndex = 0
                                    Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                                Else
                                    '' Data in internal buffer does not wrap
                                    Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, bufferOffset, pointsToCopy)
                                    bufferOffset += pointsToCopy
                                    Me._tailIndex += pointsToCopy
                                    ' After an overrun (writer at least two laps ahead), the
                                    ' counters are pulled back to a state CalculateAvailablePoints
                                    ' can read. They become equal if head is now ahead of tail,
                                    ' otherwise one apart so data spanning the end is still
                                    ' counted.
                                    If (_previousWrapCount + 1) < _currentWrapCount Then
                                        If (Me._headIndex > Me._tailIndex) Then
                                            Me._previousWrapCount = Me._currentWrapCount
                                        Else
                                            Me._previousWrapCount = Me._currentWrapCount - 1
                                        End If
                                    End If
                                End If
                            End If
                            ' pointsToCopy is reset so that a pass which finds nothing available
                            ' adds nothing.
                            pointsToRead -= pointsToCopy
                            pointsToCopy = 0
                        End SyncLock
                    End If

                End While

                ' Converts the per-channel read position into the device's interleaved position.
                ' With tail at 500 and 3 channels enabled, _interleavedTailIndex becomes 1500. It
                ' is set only once, after the whole request is filled.
                CType(Me._Device, Pribero.Devices.DI245)._interleavedTailIndex = Me._tailIndex * CType(Me._Device, Pribero.Devices.DI245)._channelsEnabled
                ' Returns the requested size. The copied values are raw counts, with no _slope or
                ' _offset applied.
                Return size
            Catch ex As Exception
                ' Any exception, such as a destination too short for offset plus size, returns -1.
                ' Tail moves made by earlier passes of the loop stay in effect.
                Return (-1)
            End Try
        End Function

        Public Property InputRange() As Range(Of Double)
            Get
                Return Me._InputRange
            End Get

            Set(ByVal value As Range(Of Double))

            End Set
        End Property


        ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
            Get
                Return Me._inputRangeList
            End Get
        End Property

        ReadOnly Property DataRange() As Range(Of Double) Implements Channels.IChannel.DataRange
            Get
                ' Always -2^^13 to +2^^13
                Return Me._DataRange
            End Get
        End Property

        Property Enabled() As Boolean Implements Channels.IChannel.Enabled
            Get
                ' Analog input can always be enabled
                Return Me._Enabled
            End Get

            Set(ByVal value As Boolean)
                Me._Enabled = value
            End Set
        End Property

        ReadOnly Property Number() As Integer Implements Channels.IChannel.Number
            Get
                Return Me._Number
            End Get
        End Property

        Public ReadOnly Property OversamplingFactor() As Double
            Get
                Return Me._OverSamplingFactor
            End Get
        End Property

        ''' <summary>
        ''' Api only supports LastPoint
        ''' </summary>
        Public ReadOnly Property OversamplingMethod() As OversamplingMethod
            Get
                Return Me._AcquisitionMethod
            End Get
        End Property

        Public Property SampleRate() As Double Implements Channels.IChannel.SampleRate
            Get
                Dim enabledChannelCount As Integer = 0
                Dim sf As Integer = 0
                Dim af As Integer = 0
                Dim sinc4 As Integer = 0
                Dim channel As IChannel

                ' Counts enabled channels on the device that are voltage or thermocouple inputs;
                ' channels of any other kind do not change the count.
                For Each channel In Me._Device.Channels
                    If GetType(IAnalogVoltage).IsAssignableFrom(channel.GetType) Then
                        If channel.Enabled Then
                            '' Voltage channel is enabled
                            enabledChannelCount += 1
                        End If
                    Else
                        If GetType(IThermocouple).IsAssignableFrom(channel.GetType) Then
                            If channel.Enabled Then
                                '' Temperature channel is enabled
                                enabledChannelCount += 1
                            End If
                        End If
                    End If
                Next

                ' With more than one enabled channel, the derived rate is divided by ten times the
                ' count. With 4 channels it is divided by 40; with none the rate is 0.
                If (enabledChannelCount > 1) Then

                    Return CType(Me._Device, Pribero.Devices.DI245).DeriveSampleRate(CType(Me._Device,  _
                       Pribero.Devices.DI245)._SampleRatePerChannel, enabledChannelCount, sf, _
                       af, sinc4) / (10 * enabledChannelCount)
                ElseIf (enabledChannelCount > 0) Then
                    Return CType(Me._Device, Pribero.Devices.DI245).DeriveSampleRate(CType(Me._Device,  _
                       Pribero.Devices.DI245)._SampleRatePerChannel, enabledChannelCount, sf, _
                       af, sinc4)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Double)
                ' The value is stored on the shared device object, not on this channel. The getter
                ' passes it through DeriveSampleRate, so reading SampleRate need not return the
                ' number just set.
                CType(Me._Device, Pribero.Devices.DI245)._SampleRatePerChannel = value

            End Set
        End Property

        Private _TCType As TCType

        Property Type() As TCType Implements IThermocouple.Type
            Get
                Return Me._TCType
            End Get
            Set(ByVal value As TCType)
                ' _TCType is stored before the range lookup, so a type that GetInputRange rejects
                ' is kept even though the setter throws NotSupportedException.
                Me._TCType = value
                ' GetInputRange also sets _gainIndex for the chosen type.
                Me._InputRange = GetInputRange(value)
                ' Example for type K: slope is (1372 - -200)/32768 = 1572/32768 ≈ 0.0480 and
                ' offset is (1372 + -200)/2 = 586, the midpoint of the range.
                Me._slope = ((Me._InputRange.Maximum - Me._InputRange.Minimum) / 32768.0)
                Me._offset = (InputRange.Maximum + InputRange.Minimum) / 2
            End Set
        End Property

        ''' <summary>
        ''' Callers in this class hold the device lock while calling it. It returns the unread point
        ''' count, 1000000 for a full or overrun buffer, or -1.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                If (Me._previousWrapCount = Me._currentWrapCount) Then
                    ' On the same lap, unread points are head minus tail. A negative difference is
                    ' reported as 0, not as an error.
                    Dim availablePoints As Integer = Me._headIndex - Me._tailIndex
                    If availablePoints < 0 Then
                        availablePoints = 0
                    End If
                    Return availablePoints
                Else
                    ' The writer is at least two laps ahead, so the whole buffer is reported as
                    ' readable.
                    If (Me._previousWrapCount < (Me._currentWrapCount - 1)) Then
                        'loss of data
                        Return 1000000
                    Else
                        If Me._previousWrapCount < Me._currentWrapCount Then
                            ' One lap ahead with head at or past tail means the writer has reached
                            ' the reader, so the buffer counts as full.
                            If Me._headIndex >= Me._tailIndex Then
                                Return 1000000
                            Else
                                ' Example: tail 999000 and head 500 one lap ahead give 1000000 -
                                ' 998500 = 1500, which is the 1000 points to the end plus 500 from
                                ' the start.
                                Dim availablePoints As Integer = 1000000 - (Me._tailIndex - Me._headIndex)
                                If availablePoints < 0 Then
                                    availablePoints = 0
                                End If
                                Return availablePoints
                            End If

                        End If
                    End If

                End If
            Catch ex As Exception
                Return -1
            End Try

            ' Reached only when _previousWrapCount is greater than _currentWrapCount, which none
            ' of the branches above handle.
            Return (-1)
        End Function

        ''' <summary>
        ''' Each type maps to a fixed range and a gain index from 0 to 7. R and S share one range,
        ''' each with its own gain index.
        ''' </summary>
        Private Function GetInputRange(ByVal value As TCType) As Range(Of Double)
            ' A new Range is built on each call, so _InputRange never shares an object with the
            ' entries in _inputRangeList.
            Dim ipRange As New Range(Of Double)
            Select Case value
                Case TCType.J
                    ipRange.Maximum = 1200
                    ipRange.Minimum = -210
                    Me._gainIndex = 2
                Case TCType.K
                    ipRange.Maximum = 1372
                    ipRange.Minimum = -200
                    Me._gainIndex = 3
                Case TCType.T
                    ipRange.Maximum = 400
                    ipRange.Minimum = -200
                    Me._gainIndex = 7
                Case TCType.B
                    ipRange.Maximum = 1820
                    ipRange.Minimum = 250
                    Me._gainIndex = 0
                Case TCType.R
                    ipRange.Maximum = 1768
                    ipRange.Minimum = -50
                    Me._gainIndex = 5
                Case TCType.E
                    ipRange.Maximum = 1000
                    ipRange.Minimum = -200
                    Me._gainIndex = 1
                Case TCType.N
                    ipRange.Maximum = 1300
                    ipRange.Minimum = -200
                    Me._gainIndex = 4
                Case TCType.S
                    ipRange.Maximum = 1768
                    ipRange.Minimum = -50
                    Me._gainIndex = 6
                Case Else
                    ' For an unlisted type, _gainIndex keeps its earlier value, because it is
                    ' assigned only in the matched cases.
                    Throw New NotSupportedException
            End Select
            Return ipRange
        End Function


    End Class

End Namespace
