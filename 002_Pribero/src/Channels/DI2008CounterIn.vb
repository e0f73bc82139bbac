Imports Pribero.Devices
Imports Pribero.Connections
Imports System.Text

Namespace Channels
    Public Class DI2008CounterIn
        Implements ICounter
        Implements IIn

        Public Property OversamplingMethod As OversamplingMethod

            Get
                Return _AcquisitionMethod
            End Get
            Set(value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor As Double

            Get
                Return _OverSamplingFactor
            End Get
            Set(value As Double)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property InputRange As Range(Of Double)
            Get
                Return _inputRange
            End Get
            Set(value As Range(Of Double))
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _inputRangeList
            End Get
        End Property

        Public Property Enabled As Boolean Implements IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
            End Set
        End Property

        Public ReadOnly Property Number As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property SampleRate As Double Implements IChannel.SampleRate

            Get
                ' Rate and channel count live on the device, so every channel reports the same
                ' value. The cast requires _Device to be a DI2008.
                Return CType(_Device, DI2008).GetActualSampleRate(CType(_Device, DI2008)._SampleRatePerChannel, CType(_Device, DI2008)._channelsEnabled)
            End Get
            Set(value As Double)
                ' This stores a per-channel rate on the device, shared by all channels, not on
                ' this channel.
                CType(_Device, DI2008)._SampleRatePerChannel = value
            End Set
        End Property

        Public ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Sub Reset() Implements ICounter.Reset
            If _Device.Connection.IsConnected Then
                Dim command As String = "R1" & vbCr
                ' ASCII gives one byte per character, so Len(command) is also the byte count. It goes
                ' through the device's own connection. When not connected, NotImplementedException
                ' is thrown.
                CType(_Device.Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(command), 0, Len(command))
            Else
                Throw New NotImplementedException
            End If
        End Sub
#Region "IIn: Available"
        'This property is to get the number of unread points in the ring buffer.
        'It queries the head and tail pointers and wrap counters and returns the number of available points in the buffer.
        ' -----------------------------------------------------------
        ' DI2008CounterInputChannel(Available) : Definition
        ' -----------------------------------------------------------
        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' This takes the same lock on _Device as GetData, so reading Available does not
                ' interleave with a tail update there.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property
#End Region
#Region "IIn: GetData"
        'This method is to request data transfer from an input channel.
        'Its primary function is to request a specified number of data  points from the ring buffer, starting at the Tail pointer.
        'Returns the actual number of data points copied from the ring buffer into "Buffer".
        ' -----------------------------------------------------------
        ' DI2008CounterInputChannel(GetData) : Definition
        ' -----------------------------------------------------------
#End Region
#Region "Input Channels : Private Methods"
        '%%%%%%%%%%% INPUT CHANNELS  %%%%%%%%%%%%%%%%
        'NOTE:  Much of the code below is executed whether or not the channel belongs to a DI-2008 device
        '       in future this code should be distributed between the various Device classes as appropriate.
        'NOTE:  Source of original code was the DI155_OnReadComplete() routine in the VB6 DACqData project.
#End Region

        Private _Device As IDevice      'this device to be initialised in _COnstructor




        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _DataRange As New Range(Of Double)
        Private _inputRange As New Range(Of Double)
        Private _inputRangeList As New List(Of Range(Of Double))

        '------------------------------------------------------------
        ' DI2008CounterInputChannel(Device) : Declaration - Device and other inits are also done here itself
        '-----------------------------------------------------------
        Friend Sub New(device As IDevice)               'This constructor should not be available outside of Pribero.Channels

            ' 1,000,000 elements, indices 0 to 999,999. The literal 1000000 in GetData and
            ' CalculateAvailablePoints must match this size.
            ReDim _channelBuffer(0 To 999999)

            _headIndex = 0
            _tailIndex = 0

            'This constructor may access only publicly available information within its containing DLL

            _Device = device                            'This is the device to which the channel is associated
            _Enabled = False                                'All channels are disabled by default
            _Number = 0                                     'The channel index

            _inputRange.Minimum = 0
            ' 4.294967296 * 10 ^ 9 is 2^32.
            _inputRange.Maximum = 4.294967296 * 10 ^ 9
            _inputRangeList.Add(_inputRange)

            _DataRange.Minimum = 0
            _DataRange.Maximum = 4.294967296 * 10 ^ 9

            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1

            _sampleRate = 100.0
        End Sub


        '-----------------------------------------------------------
        ' DI2008CounterInputChannel(Available) : Private Declaration
        '-----------------------------------------------------------
        Friend _Available As Integer = 0
        Friend _sampleRate As Double = 0

        '--------------------------------------------------------------
        ' Ring buffer : Declarations
        '--------------------------------------------------------------
        Friend _channelBuffer() As Int16
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0

        '--------------------------------------------------------------
        ' GetData(buffer) : Definition and Usage
        '--------------------------------------------------------------
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            ' Blocks until exactly size points have been copied into buffer from index offset,
            ' then returns size. After the loop the tail is written back to the device multiplied
            ' by _channelsEnabled. Example: tail 1,500 with 4 enabled channels gives 6,000. Any
            ' exception returns -1 instead, including a T that Array.Copy cannot store Int16 into
            ' or a buffer too short for offset + size.
            Try

                '--------------------------------------------------------------
                ' GetData(buffer) : Private Declarations
                '--------------------------------------------------------------
                Dim pointsRemaining As Integer = size
                Dim pointsAvailable As Integer = 0
                Dim pointsToRead As Integer = 0
                ' This counts elements of buffer, not bytes. It advances after every copy so that
                ' later passes append.
                Dim bufferOffset As Integer = offset  'is this optional for current design?

                ' Nothing here waits between polls. While no points are available, or the count is
                ' -1, the loop checks again at once, taking and releasing the lock each time.
                While (pointsRemaining > 0)
                    SyncLock Me._Device
                        pointsAvailable = CalculateAvailablePoints()
                    End SyncLock
                    If (pointsAvailable > 0) Then  'otherwise keep waiting for points
                        ' The count is taken again under this second lock only through the earlier
                        ' value. Points the writer adds between the two locks are left for the
                        ' next pass.
                        SyncLock Me._Device     'SYNCHRONIZE ON THE DEVICE
                            If pointsAvailable > pointsRemaining Then
                                pointsToRead = pointsRemaining  'Read only what remains
                            Else
                                pointsToRead = pointsAvailable  'Read what is available
                            End If

                            ' A read that runs past the ring end is split in two. Example: tail
                            ' 999,990 and 25 points to read copy 10 from the end and 15 from index
                            ' 0, leaving the tail at 15.
                            If (_tailIndex + pointsToRead) > 1000000 Then  'CASE 1
                                '------------------------------------------
                                Dim startHalf As Integer = 1000000 - _tailIndex

                                Array.Copy(Me._channelBuffer, _tailIndex, buffer, bufferOffset, startHalf)
                                bufferOffset += startHalf  'point the offset to the start of the spliced array.

                                Array.Copy(Me._channelBuffer, 0, buffer, bufferOffset, pointsToRead - startHalf)
                                bufferOffset += (pointsToRead - startHalf)  'point the offset to the next element in buffer to be iterated.

                                ' The tail has crossed the end, so the wrap counts are brought
                                ' level on the next line. CalculateAvailablePoints then goes back
                                ' to plain head minus tail.
                                _tailIndex = pointsToRead - startHalf

                                '-----------------------------------------------
                                _previousWrapCount = _currentWrapCount  'NOTE:  Was this intended to compensate for missed "wraps"?  This seems incorrect!
                                '
                            ElseIf (_tailIndex + pointsToRead) = 1000000 Then
                                '------------------------------------------
                                Array.Copy(Me._channelBuffer, _tailIndex, buffer, bufferOffset, pointsToRead)
                                bufferOffset += pointsToRead  'point the offset to the start of the next subarray in buffer
                                ' Ending exactly at 1,000,000 counts as a wrap, so index 1,000,000
                                ' is never used as a tail.
                                _tailIndex = 0  'set to the beginning of the ring buffer
                                '------------------------------------------
                                _previousWrapCount = _currentWrapCount
                                '
                            Else
                                '------------------------------------------
                                Array.Copy(Me._channelBuffer, _tailIndex, buffer, bufferOffset, pointsToRead)
                                bufferOffset += pointsToRead 'point the offset to the start of the next subarray in buffer
                                _tailIndex = _tailIndex + pointsToRead
                                '-----------------------------------------------
                                'NOTE:  Similar to _headIndex check below, I think this addresses a situation that should
                                '       not occur unless there is a bug in the processing loop elsewhere.  This converts the
                                '       scenario in which one or more complete wraps are missed into a single complete wrap,
                                '       this preventing a total catastrophe.
                                '       However, this also masks what I believe to be a bug as I don't see how a partially
                                '       completed loop can result in a wrap being missed unless its occurring faster than the
                                '       execution speed of the code with respect to points remaining.  However, I don't find
                                '       how the points remaining (which ultimately correlates to the number of points in the
                                '       user buffer) can in any way affect the incidence of a wrap, which is determined by the
                                '       rollover of hardware buffer managed by the scheduler and polling code!
                                '
                                '       Perhaps this is a legacy of the old polling software, in which the OnReadComplete
                                '       event will be triggered once and address the condition introduced by the previous
                                '       read of all available points, and now the wrap counts needs to be catchup to the
                                '       "current" wrap count. (_crntWrapCnt - 1)
                                If (_previousWrapCount + 1) < _currentWrapCount Then
                                    'The user must have been processing data points?
                                    '  SO: _tailIndex < _headIndex OR _tailIndex > _headIndex
                                    If _headIndex > _tailIndex Then    'Incremental
                                        'This is the normal condition for processing data points incrementally.
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        'This is an abnormal condition that is occurring when the available points
                                        'calculated based on _previousWrapCount and _currentWrapCount is in error
                                        'because more than one full cycle has occurred.  So, we're trying to bump
                                        'the previous count here, not set it to current count.  At least that is
                                        'my understanding of the programmer's original intent (though, by all means
                                        'it's not a good one).
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If
                            '------------------------------------------
                            pointsRemaining = pointsRemaining - pointsToRead
                            pointsToRead = 0
                            '------------------------------------------
                        End SyncLock
                    End If
                End While
                '------------------------------------------
                'Sync the tail back to the device class
                CType(Me._Device, DI2008)._interleavedTailIndex = _tailIndex * CType(Me._Device, DI2008)._channelsEnabled
                '------------------------------------------

                Return size
            Catch ex As Exception
                ' -1 is the only failure signal; the exception itself is dropped.
                Return -1
            End Try
        End Function


        ''' <summary>
        ''' Counts unread points in the 1,000,000-point ring from the head, tail and wrap counts. It
        ''' returns -1 when _previousWrapCount is ahead of _currentWrapCount or anything throws.
        ''' Callers must hold the lock on _Device so that all four fields are read as one consistent
        ''' state.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                ' Same wrap cycle gives head minus tail, floored at 0. More than one wrap behind
                ' gives the full 1,000,000. One wrap behind with the head at or past the tail also
                ' gives 1,000,000.
                If _previousWrapCount = _currentWrapCount Then
                    'Current wrap cycle
                    '  SO: _tailIndex < _headIndex OR _tailIndex > _headIndex
                    CalculateAvailablePoints = _headIndex - _tailIndex
                    'non-negative
                    If CalculateAvailablePoints < 0 Then
                        CalculateAvailablePoints = 0
                    End If
                ElseIf _previousWrapCount < (_currentWrapCount - 1) Then
                    'Multi-wrap without reading (this is a problem!).
                    'NOTE:  Not sure if this is what the code should do in this situation
                    '       though, it's probably some kind of catastrophe (like if more than
                    '       one wrap occurs but the OnReadComplete event handler doesn't ever
                    '       complete (crashed), or if user buffer doesn't have enough points
                    '       to include "remaining" points.  Should likely be trapped elsewhere.
                    CalculateAvailablePoints = 1000000
                ElseIf _previousWrapCount < _currentWrapCount Then
                    'Next wrap cycle (not wrapped around to owner).
                    '  SO: _tailIndex < _headIndex OR _tailIndex > _headIndex
                    If _headIndex >= _tailIndex Then
                        'This is a bad situation indicating lost wraparounds.
                        'NOTE:  I don't know why a wraparound would be "lost", so I'm treating it as an error?
                        CalculateAvailablePoints = 1000000
                    Else
                        ' One wrap behind with the head below the tail means the unread points run
                        ' from the tail to the end and then from 0 to the head. Example: tail
                        ' 999,000 and head 500 give 1,000,000 - 998,500 = 1,500.
                        CalculateAvailablePoints = 1000000 - (_tailIndex - _headIndex)
                        'non-negative
                        If CalculateAvailablePoints < 0 Then
                            CalculateAvailablePoints = 0
                        End If
                    End If
                Else
                    'Error
                    CalculateAvailablePoints = -1
                End If
            Catch ex As Exception
                CalculateAvailablePoints = -1
            End Try
        End Function


        '-----------------------------------------------------------
        ' DI2008CounterInputChannel(GetScanListSize) : Private Definition
        '-----------------------------------------------------------
        Private Function GetScanListSize() As Int32

            GetScanListSize = 0

            ' Reads Channels indices 0 to 10 only, so Channels must hold at least eleven entries.
            For index As Integer = 0 To 10
                If _Device.Channels(index).Enabled Then
                    GetScanListSize = GetScanListSize + 1
                End If
            Next
        End Function


        '-----------------------------------------------------------
        ' DI2008CounterInputChannel(GetActualSampleRate) : Private Definition
        '-----------------------------------------------------------
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double

            '-----------------------------------------------------------
            ' DI2008CounterInputChannel(GetActualSampleRate) : Private Declarations
            '-----------------------------------------------------------
            Dim nScanListSize As Int32
            Dim nPreScale As Int32

            ' A zero or negative desired rate throws ArgumentException. No enabled channels gives
            ' 0.
            If _desiredSampleRate > 0 Then
                nScanListSize = GetScanListSize()
                If nScanListSize > 0 Then
                    ' The 750,000 base is divided by channels times desired rate, then clamped to
                    ' 75..65,535. Very small desired rates push the quotient past Int32 and CInt
                    ' throws OverflowException before the clamp.
                    nPreScale = CInt(Math.Round(750000 / (nScanListSize * _desiredSampleRate)))
                    If nPreScale < 75 Then
                        nPreScale = 75
                    ElseIf nPreScale > 65535 Then
                        nPreScale = 65535
                    End If
                    ' Example: 2 channels at 100 give prescale 3,750 and an actual 100. One
                    ' channel at 20,000 clamps to 75 and gives 10,000. One channel at 5 clamps to
                    ' 65,535 and gives about 11.44.
                    GetActualSampleRate = 750000 / (nScanListSize * nPreScale)
                Else
                    GetActualSampleRate = 0
                End If

            Else   'This should not occur and may be due to an application bug(!)
                Throw New System.ArgumentException()
            End If
        End Function

    End Class
    Public Class DI2008DigitalOut

        Implements IDigital
        Implements IOut

        Public Property OversamplingMethod As OversamplingMethod

            Get
                Return _acquisitionMethod
            End Get
            Set(value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(value As Double)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property Enabled As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
            End Set
        End Property

        Public ReadOnly Property Number As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property SampleRate As Double Implements IChannel.SampleRate
            Get
                Return CType(_Device, DI2008).GetActualSampleRate(CType(_Device, DI2008)._SampleRatePerChannel, CType(_Device, DI2008)._channelsEnabled)
            End Get
            Set(value As Double)
                CType(_Device, DI2008)._SampleRatePerChannel = value
            End Set
        End Property

        Public ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property

#Region "IDigitalOut : Direction"
        '-----------------------------------------------------------
        ' DI2008DigitalOutChannel(Direction) : Public Declarations
        '-----------------------------------------------------------
        Public Property Direction As IODirection Implements IDigital.Direction
            Get
                Return _IOdirection
            End Get
            Set(value As IODirection)
            End Set
        End Property
#End Region


        '--------------------------------------------------------------
        ' SetData(buffer) : Definition and Usage
        '--------------------------------------------------------------
        Public Function SetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IOut.SetData

            '--------------------------------------------------------------
            ' SetData(buffer) : Private Declarations
            '--------------------------------------------------------------

            Dim strBuff As String

            ' Only buffer(0) is sent; offset and size are not read. A value whose text CInt cannot
            ' parse returns -1.
            Try

                'Convert.ToString will provided no validation and may fail erroneously without trying
                'NOTE:  If the user passed in a Single, only digits n.000 will work to convert correctly.  Otherwise, only
                '       the integer portion will be set.
                strBuff = CInt(buffer(0).ToString).ToString

                ' CInt rounds the text to the nearest integer, halves to even. "3.7" gives 4 and
                ' "2.5" gives 2, so that is the value sent after "dout -1 ".
                Dim strCommand As String = "dout -1 " & strBuff & vbCr

                ' ASCII gives one byte per character, so Len is the byte count. Connection must
                ' implement IConnectionIO or the cast throws and -1 is returned.
                CType(Me._Device.Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(strCommand), 0, Len(strCommand))
                ' 0 means the command was written, not that the device applied it.
                Return 0


            Catch ex As Exception

                Return -1   'INVALID_DEVICE_PARAMETER

            End Try

        End Function

        Private _Device As IDevice      'this device to be initialised in _COnstructor
        '-----------------------------------------------------------
        ' DI2008DigitalOutChannel(Device) : Declaration - Device and other inits are also done here itself
        '-----------------------------------------------------------
        Public Sub New(ByVal device As IDevice)
            _Device = device       'This is the device to which the channel is associated
            _enabled = False                                'All channels are disabled by default

            _acquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            _dataRange.Maximum = 1
            _dataRange.Minimum = 0
            _IOdirection = IODirection.Output
        End Sub

        ''' <summary>
        ''' 11 is outside the 0 to 10 range that GetScanListSize reads.
        ''' </summary>
        Friend _number As Integer = 11
        Private _enabled As Boolean
        Private _acquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _dataRange As New Range(Of Double)
        Private _IOdirection As IODirection

        '-----------------------------------------------------------
        Friend _sampleRate As Double = 0

        '-----------------------------------------------------------
        ' DI2008DigitalOutChannel(GetScanListSize) : Private Definition
        '-----------------------------------------------------------
        Private Function GetScanListSize() As Int32

            GetScanListSize = 0

            For index As Integer = 0 To 10
                If _Device.Channels(index).Enabled Then
                    GetScanListSize = GetScanListSize + 1
                End If
            Next
        End Function


        '-----------------------------------------------------------
        ' DI2008DigitalOutChannel(GetActualSampleRate) : Private Definition
        '-----------------------------------------------------------
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double

            '-----------------------------------------------------------
            ' DI2008DigitalOutChannel(GetActualSampleRate) : Private Declarations
            '-----------------------------------------------------------
            Dim nScanListSize As Int32
            Dim nPreScale As Int32

            If _desiredSampleRate > 0 Then
                nScanListSize = GetScanListSize()
                If nScanListSize > 0 Then
                    ' Same prescale rule as the counter input: 750,000 divided by channels times
                    ' rate, clamped to 75..65,535.
                    nPreScale = CInt(Math.Round(750000 / (nScanListSize * _desiredSampleRate)))
                    If nPreScale < 75 Then
                        nPreScale = 75
                    ElseIf nPreScale > 65535 Then
                        nPreScale = 65535
                    End If
                    GetActualSampleRate = 750000 / (nScanListSize * nPreScale)
                Else
                    GetActualSampleRate = 0
                End If

            Else   'This should not occur and may be due to an application bug(!)
                Throw New System.ArgumentException()
            End If
        End Function
    End Class
End Namespace
