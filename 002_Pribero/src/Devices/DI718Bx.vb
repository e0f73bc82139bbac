' Drives a 16-input analog plus one digital acquisition device over a connection that must also be
' an IConnectionIO. It configures the device with null-prefixed ASCII commands and decodes its
' two-byte samples into a shared interleaved ring and into per-channel buffers. Start resets the
' ring state, derives clock dividers, reads calibration constants, sends the scan list and
' dividers, allocates the ring, and waits for the start echo. After that, each connection NewData
' event runs ProcessBinaryData, which moves the head and the wrap count, while GetInterleavedData
' moves the tail. Both sides lock on SyncLock Me, and the wrap counts tell a full ring from an
' empty one.
Imports System.Threading
Imports System.Text
Imports Pribero.Connections
Imports Pribero.Channels
Namespace Devices
Public Class DI718Bx
    Implements IDevice
    Friend Const ModelName As String = "DI-718Bx"
    Private _Channels As List(Of IChannel)
    ''' <summary>
    ''' Holds the requested rate going into Start. DeriveSampleRate replaces it with the rate the
    ''' chosen dividers actually give, so afterwards it reads back as the achieved rate.
    ''' </summary>
    Friend _SampleRate As Double
    Private _Description As String
    ''' <summary>
    ''' Assigned through the Connection property, which also subscribes OnNewData to its
    ''' IConnectionIO NewData event. Every device exchange casts this field to IConnectionIO or, in
    ''' some methods, to UsbConnection.
    ''' </summary>
    Public WithEvents _Connection As IConnection
    ''' <summary>
    ''' Enabled channels in _Channels order, rebuilt by SetUpScanList. A channel's place in this
    ''' list is its sample's place within every scan, which ProcessBinaryData finds as the head
    ''' index Mod the channel count.
    ''' </summary>
    Private _scanList As List(Of IChannel)
    Friend _BaseClockFrequency As Double
    ''' <summary>
    ''' Has two entries: index 0 is the clock divider and index 1 the burst divider.
    ''' DeriveClockDividers writes both and SendClockDividers sends them.
    ''' </summary>
    Friend _ClockDivider As List(Of Double)
    Private _Running As Boolean
    ''' <summary>
    ''' _acquiring gates OnNewData and decides whether the ChannelsEnabled getter may overwrite
    ''' _channelsEnabled; _Running is only reported through IsRunning.
    ''' </summary>
    Private _acquiring As Boolean
    ''' <summary>
    ''' Smallest number of available scans that makes ProcessBinaryData raise NewData. At 0, every
    ''' processed batch raises it unless the count comes back as -1.
    ''' </summary>
    Private _newDataMinimum As Int32
    ''' <summary>
    ''' Written only by ProcessBinaryData. It counts samples, not scans, and stays on a scan
    ''' boundary because only whole scans are decoded and the ring length is a multiple of the
    ''' channel count.
    ''' </summary>
    Friend _headIndex As Integer 'index into _DataBuffer, variables are aligned across channels
    ''' <summary>
    ''' Advanced by GetInterleavedData, and pushed one scan forward by ProcessBinaryData when the
    ''' head lands on it.
    ''' </summary>
    Friend _interleavedTailIndex As Integer 'index into _DataBuffer, variables are aligned across channels
    ''' <summary>
    ''' Interleaved ring of converted samples, allocated in Start as _channelsEnabled * 1000000
    ''' elements, so it holds 1000000 scans whatever the channel count. Decoded Single values are
    ''' narrowed to Int16 when stored here.
    ''' </summary>
    Private _DataBuffer() As Int16
    ''' <summary>
    ''' Samples per scan. Start sets it from the ChannelsEnabled getter and then from the count
    ''' SetUpScanList returns; every ring calculation divides by it.
    ''' </summary>
    Friend _channelsEnabled As Integer
    Friend _currentWrapCount As Integer
    ''' <summary>
    ''' _currentWrapCount rises each time the head wraps, and the reader brings _previousWrapCount
    ''' up when the tail wraps. Equal values mean the same lap, one apart means the head is one lap
    ''' ahead, and more than one apart means unread data was overwritten.
    ''' </summary>
    Friend _previousWrapCount As Integer
    Private _asciData As String
    ''' <summary>
    ''' Last count from CalculateAvailableScans taken in ProcessBinaryData and passed out in the
    ''' NewData arguments.
    ''' </summary>
    Private _availableScans As Integer
    ''' <summary>
    ''' Added to the channel count in every rate and divider formula; it is zero as constructed.
    ''' </summary>
    Friend _StorageEnabled As Integer
    ''' <summary>
    ''' When True, DeriveClockDividers searches clock dividers starting from 0 instead of from 13.
    ''' </summary>
    Friend _PGHFlag As Boolean '=true, PGH is OFF
    ''' <summary>
    ''' One multiplier per gain index 0 to 3, applied to each decoded analog sample. GetCalConstants
    ''' replaces them with the parsed device value divided by 32768.
    ''' </summary>
    Private _CalConstant(3) As Double
    ''' <summary>
    ''' Same objects as entries 0 to 16 of _Channels. ProcessBinaryData copies the wrap count into
    ''' each of them through these fields, whether the channel is enabled or not.
    ''' </summary>
    Private ch0 As DI718BxAnalogVoltageIn
    Private ch1 As DI718BxAnalogVoltageIn
    Private ch2 As DI718BxAnalogVoltageIn
    Private ch3 As DI718BxAnalogVoltageIn
    Private ch4 As DI718BxAnalogVoltageIn
    Private ch5 As DI718BxAnalogVoltageIn
    Private ch6 As DI718BxAnalogVoltageIn
    Private ch7 As DI718BxAnalogVoltageIn
    Private ch8 As DI718BxAnalogVoltageIn
    Private ch9 As DI718BxAnalogVoltageIn
    Private ch10 As DI718BxAnalogVoltageIn
    Private ch11 As DI718BxAnalogVoltageIn
    Private ch12 As DI718BxAnalogVoltageIn
    Private ch13 As DI718BxAnalogVoltageIn
    Private ch14 As DI718BxAnalogVoltageIn
    Private ch15 As DI718BxAnalogVoltageIn
    Private ch16 As DI718BxDigital
    Friend Lockobject As New Object()
    Private _serialNumber As [String]

    ''' <summary>
    ''' Raised by ProcessBinaryData after its lock is released, carrying the channel count and the
    ''' number of available scans.
    ''' </summary>
    Public Event NewData As NewDataEventHandler Implements IDevice.NewData
    ''' <summary>
    ''' Raised by ProcessBinaryData for each sample whose scan-start flag bit disagrees with its
    ''' place in the scan, with the interleaved ring index as Position.
    ''' </summary>
    Public Event Gap As GapEventHandler Implements IDevice.Gap

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Builds the 17 channels and the default settings. Several fields are assigned twice here
        ' and the later assignments win: the dividers end as 144 and 0, the requested rate as 100
        ' and the base clock as 14400.
        _Connection = Nothing
        _headIndex = 0
        _interleavedTailIndex = 0
        _channelsEnabled = 0
        _currentWrapCount = 0
        _previousWrapCount = 0
        _asciData = ""
        _availableScans = 0
        _StorageEnabled = 0
        _PGHFlag = True
        _scanList = New List(Of IChannel)
        _BaseClockFrequency = 14400
        _acquiring = False
        _Running = False
        _newDataMinimum = 0
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(0)
        _ClockDivider.Add(0)
        _Channels = New List(Of IChannel)
        ' Each channel is added at the list position equal to the number it is given, because
        ' ProcessBinaryData indexes _Channels by a scan-list channel's Number.
        ch0 = New DI718BxAnalogVoltageIn(Me)
        ch0._ChannelNumber = 0
        _Channels.Add(ch0)
        ch1 = New DI718BxAnalogVoltageIn(Me)
        ch1._ChannelNumber = 1
        _Channels.Add(ch1)
        ch2 = New DI718BxAnalogVoltageIn(Me)
        ch2._ChannelNumber = 2
        _Channels.Add(ch2)
        ch3 = New DI718BxAnalogVoltageIn(Me)
        ch3._ChannelNumber = 3
        _Channels.Add(ch3)
        ch4 = New DI718BxAnalogVoltageIn(Me)
        ch4._ChannelNumber = 4
        _Channels.Add(ch4)
        ch5 = New DI718BxAnalogVoltageIn(Me)
        ch5._ChannelNumber = 5
        _Channels.Add(ch5)
        ch6 = New DI718BxAnalogVoltageIn(Me)
        ch6._ChannelNumber = 6
        _Channels.Add(ch6)
        ch7 = New DI718BxAnalogVoltageIn(Me)
        ch7._ChannelNumber = 7
        _Channels.Add(ch7)
        ch8 = New DI718BxAnalogVoltageIn(Me)
        ch8._ChannelNumber = 8
        _Channels.Add(ch8)
        ch9 = New DI718BxAnalogVoltageIn(Me)
        ch9._ChannelNumber = 9
        _Channels.Add(ch9)
        ch10 = New DI718BxAnalogVoltageIn(Me)
        ch10._ChannelNumber = 10
        _Channels.Add(ch10)
        ch11 = New DI718BxAnalogVoltageIn(Me)
        ch11._ChannelNumber = 11
        _Channels.Add(ch11)
        ch12 = New DI718BxAnalogVoltageIn(Me)
        ch12._ChannelNumber = 12
        _Channels.Add(ch12)
        ch13 = New DI718BxAnalogVoltageIn(Me)
        ch13._ChannelNumber = 13
        _Channels.Add(ch13)
        ch14 = New DI718BxAnalogVoltageIn(Me)
        ch14._ChannelNumber = 14
        _Channels.Add(ch14)
        ch15 = New DI718BxAnalogVoltageIn(Me)
        ch15._ChannelNumber = 15
        _Channels.Add(ch15)
        ' The only digital channel, at position 16; GetScanlistElement gives it a fixed element.
        ch16 = New DI718BxDigital(Me)
        ch16._ChannelNumber = 16
        _Channels.Add(ch16)
        ' Start replaces these through GetCalConstants, and Start fails if they cannot be read.
        _CalConstant(0) = 32768 'initial calibration constants
        _CalConstant(1) = 32768
        _CalConstant(2) = 32768
        _CalConstant(3) = 32768

        _SampleRate = 100
        _Description = ""
        _Running = False
        _acquiring = False
        _availableScans = 0
        _newDataMinimum = 0
        _BaseClockFrequency = 14400
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(144)
        _ClockDivider.Add(0)
        _serialNumber = ""
    End Sub

    ''' <summary>
    ''' Counts under the same lock as the reader and the writer, instead of returning the cached
    ''' _availableScans, so the result reflects the current head and tail.
    ''' </summary>
    Public ReadOnly Property NumberOfScansAvailable As Integer
        Get
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock
        End Get
    End Property

    Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean _
                             Implements IDevice.ChangeChannelType
        Throw New System.NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns a new list each time, so callers cannot add or remove channels. The channel objects
    ''' themselves are shared, so changing Enabled or gain through them affects the next Start.
    ''' </summary>
    Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
        Get
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property

    ''' <summary>
    ''' Queries the device only when no number is cached; Connect also fills the cache. Any failure
    ''' in GetSerialNumber is passed on to the caller.
    ''' </summary>
    Public ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
        Get

            Try
                If _serialNumber = "" Then
                    _serialNumber = GetSerialNumber()
                End If
                Return _serialNumber
            Catch ex As Exception
                Throw ex

            End Try

        End Get
    End Property

    Public Property Connection As IConnection Implements IDevice.Connection
        Set(value As IConnection)
            ' Assigning a connection that is not an IConnectionIO throws at the cast. Each
            ' assignment adds a handler without removing an earlier one, so assigning the same
            ' connection twice runs OnNewData twice per event.
            _Connection = value
            AddHandler CType(_Connection, IConnectionIO).NewData, AddressOf OnNewData
        End Set
        Get

            Return _Connection
        End Get
    End Property


    ''' <summary>
    ''' Removes samples from the device memory, converts to voltage and stores in buffer.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="buffer">Container for de-interleaved scaled data.</param>
    ''' <param name="offset">Starting point of the place in buffer where the extracted data will be stored.</param>
    ''' <param name="scans">Number of scans to be returned.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInterleavedData(Of T)(ByVal buffer() As T, _
                                                ByVal offset As Integer, _
                                                ByVal scans As Integer) As Integer _
                                                Implements IDevice.GetInterleavedData

        ' Blocks until scans * _channelsEnabled samples have been copied from the tail onward into
        ' buffer at offset. While nothing is available it polls every 50 ms, with no time limit.
        ' Samples are copied as stored in the ring, and Array.Copy widens Int16 into T, so T must
        ' be a type it can widen to, such as Int16, Int32, Single or Double. The buffer must also
        ' hold offset plus that many elements; otherwise the copy throws and -1 is returned.
        Try

            Dim scansRemaining As Integer = scans
            Dim scansToTake As Integer = 0
            Dim availableScans As Integer = 0
            Dim numberOfSamplesToCopy As Integer
            Dim timeOutCount As Integer = 0
            Dim iterationCount As Integer = 0
            Dim currentOffset As Integer = offset

            While scansRemaining > 0
                SyncLock Me
                    availableScans = CalculateAvailableScans()
                End SyncLock
                If availableScans <= 0 Then
                    Thread.Sleep(50)
                    timeOutCount = 0
                    timeOutCount = timeOutCount + 1
                    Continue While
                End If

                SyncLock Me
                    ' Takes the smaller of what is available and what is still wanted, so a large
                    ' request is filled across several passes of the loop.
                    If (availableScans > scansRemaining) Then

                        scansToTake = scansRemaining
                    Else
                        scansToTake = availableScans
                    End If

                    iterationCount = iterationCount + 1

                    ' The ring length in samples is 1000000 * _channelsEnabled. Example with 2
                    ' channels: the length is 2000000, the tail is 1999996 and 5 scans are wanted.
                    ' Since 1999996 + 10 passes the end, 4 samples come from the tail, the other 6
                    ' come from index 0, and the tail ends at 6.
                    If ((_interleavedTailIndex + (scansToTake * _channelsEnabled)) > (1000000 * _channelsEnabled)) Then

                        'copy first bit
                        numberOfSamplesToCopy = (1000000 * _channelsEnabled) - _interleavedTailIndex
                        Array.Copy(_DataBuffer,
                                    _interleavedTailIndex,
                                    buffer,
                                    currentOffset,
                                    numberOfSamplesToCopy)

                        currentOffset = currentOffset + numberOfSamplesToCopy

                        'wrap
                        Array.Copy(_DataBuffer,
                                    0,
                                    buffer,
                                    currentOffset,
                                    (scansToTake * _channelsEnabled) - numberOfSamplesToCopy)

                        _interleavedTailIndex = (scansToTake * _channelsEnabled) - numberOfSamplesToCopy
                        ' The tail has crossed the end of the ring, so it is now on the same lap
                        ' as the head.
                        _previousWrapCount = _currentWrapCount
                        currentOffset = currentOffset + (scansToTake * _channelsEnabled) - numberOfSamplesToCopy
                    Else

                        ' When the copy reaches the end exactly, the tail goes to 0 and joins the
                        ' head's lap, so CalculateAvailableScans then compares both indices within
                        ' the same wrap.
                        If ((_interleavedTailIndex + (scansToTake * _channelsEnabled)) = 1000000 * _channelsEnabled) Then
                            Array.Copy(_DataBuffer,
                                        _interleavedTailIndex,
                                        buffer,
                                        currentOffset,
                                        (scansToTake * _channelsEnabled))
                            _interleavedTailIndex = 0
                            _previousWrapCount = _currentWrapCount
                            currentOffset = currentOffset + (scansToTake * _channelsEnabled)
                        Else

                            Array.Copy(_DataBuffer,
                                        _interleavedTailIndex,
                                        buffer,
                                        currentOffset,
                                        (scansToTake * _channelsEnabled))

                            _interleavedTailIndex = _interleavedTailIndex + (scansToTake * _channelsEnabled)
                            currentOffset = currentOffset + (scansToTake * _channelsEnabled)
                            ' Being more than one lap behind means data was overwritten. The
                            ' previous wrap is set to the current wrap when the head is above the
                            ' tail (same lap), and to one less otherwise (head one lap ahead), so
                            ' the next count is bounded again.
                            If (_previousWrapCount + 1) < _currentWrapCount Then 'we have lost data
                                If _headIndex > _interleavedTailIndex Then
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If

                    End If
                    scansRemaining = scansRemaining - scansToTake
                    scansToTake = 0
                End SyncLock
            End While

            ' Returns samples, not scans: 10 scans of 3 channels return 30. The value is the
            ' requested amount, since the loop ends only when all of it has been copied.
            Return scans * _channelsEnabled

        Catch ex As Exception
            Return -1
        End Try

    End Function

    Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get
            Return _Running
        End Get
    End Property

    Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return _BaseClockFrequency
        End Get
    End Property

    ''' <summary>
    ''' Copies both dividers, clock divider first, not just the burst divider.
    ''' </summary>
    Public ReadOnly Property BurstRateDivider As List(Of Double) Implements IDevice.BurstRateDivider
        Get
            Return New List(Of Double)(_ClockDivider)
        End Get
    End Property

    Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum
        End Get
        Set(value As Integer)
            _newDataMinimum = value
        End Set
    End Property

    ''' <summary>
    ''' Read while idle, this also stores the count in _channelsEnabled; during acquisition the ring
    ''' arithmetic keeps the scan list's count. The loop assumes exactly 17 channels at indices 0
    ''' to 16.
    ''' </summary>
    Public ReadOnly Property ChannelsEnabled As Integer
        Get
            Dim count As Integer = 0
            For ix = 0 To 16
                If (Channels(ix).Enabled = True) Then
                    count = count + 1
                End If

            Next
            If Not _acquiring Then _channelsEnabled = count
            Return count
        End Get
    End Property

    ''' <summary>
    ''' Connects and, on success, reads the serial number, which drains any pending input and
    ''' exchanges the N0 command. Any exception, including a failed serial number read, gives
    ''' GeneralFailure even though the connection may stay open.
    ''' </summary>
    Public Function Connect() As StartResultCode
        Try
            _Connection.Connect()
            If _Connection.IsConnected Then

                _serialNumber = GetSerialNumber()
                Return StartResultCode.Success
            Else

                Return StartResultCode.GeneralFailure
            End If

        Catch ex As Exception

            Return StartResultCode.GeneralFailure
        End Try

    End Function

    ''' <summary>
    ''' Success is judged by IsConnected after Disconnect; any exception gives GeneralFailure.
    ''' </summary>
    Public Function DisConnect() As StartResultCode
        Try
            _Connection.Disconnect()
            If _Connection.IsConnected Then

                Return StartResultCode.GeneralFailure
            Else

                Return StartResultCode.Success
            End If

        Catch ex As Exception

            Return StartResultCode.GeneralFailure
        End Try

    End Function

    ''' <summary>
    ''' Each set-up step returns GeneralFailure on a negative result, and so does any exception. The
    ''' flags are set only after the echo arrives, so a failed Start leaves _acquiring False and
    ''' incoming bytes wait in the connection.
    ''' </summary>
    Public Function Start() As StartResultCode Implements IDevice.Start
        Try
            Dim result As Integer
            '--Start of section that may not change for the same model/#ofchannels
            Dim startCommand As String
            Dim serverReply As String
            Dim serverReplyCollected As Boolean
            Dim serverReplyBytes() As Byte
            Dim derivedSampleRate As Double
            serverReplyCollected = False
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _currentWrapCount = 0
            _previousWrapCount = 0
            _asciData = ""
            ResetChannels()
            ' Counts the enabled channels before DeriveSampleRate, which divides by this value.
            ' SetUpScanList later replaces it with the scan-list count.
            _channelsEnabled = ChannelsEnabled
            ' Also fills _ClockDivider, which SendClockDividers sends, and overwrites _SampleRate
            ' with the achieved rate.
            derivedSampleRate = DeriveSampleRate(_SampleRate)

            If (_Connection.IsConnected = False) Then
                _Connection.Connect()
            End If

            ' Reads and discards whatever is already waiting, so earlier replies or samples cannot
            ' be mistaken for the responses to the set-up commands.
            If (CType(_Connection, IConnectionIO).Available > 0) Then
                Dim available As Integer = CType(_Connection, IConnectionIO).Available
                Dim readBuffer(0 To available - 1) As Byte
                Dim readLen As Integer = CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
                Dim readString As String = Encoding.ASCII.GetString(readBuffer)
            End If

            result = GetCalConstants()
            If result < 0 Then
                Return StartResultCode.GeneralFailure
            End If

            result = SetUpScanList()
            If result >= 0 Then
                _channelsEnabled = result
            Else
                Return StartResultCode.GeneralFailure
            End If

            result = SendClockDividers(_SampleRate)
            If result >= 0 Then
            Else
                Return StartResultCode.GeneralFailure
            End If

            ' Reallocated on every Start after the scan list is known, which drops any previous
            ' data. It must exist before _acquiring turns on, because ProcessBinaryData writes
            ' into it.
            ReDim _DataBuffer(0 To (_channelsEnabled * 1000000) - 1)
            Thread.Sleep(100)
            ' Head, tail and current wrap are set again right before the start command, so the
            ' ring begins at index 0 on lap 0.
            _headIndex = 0
            _interleavedTailIndex = 0
            _currentWrapCount = 0
            _availableScans = 0
            ' Sends a null byte and S1. The echo is awaited below, with S1 as the expected text.
            startCommand = ControlChars.NullChar & "S1"
            CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(startCommand), 0, Len(startCommand))

            startCommand = "S1"
            ReDim serverReplyBytes(0 To 0)
            serverReply = ""
            Dim elapsedTimer As Stopwatch = New Stopwatch()
            elapsedTimer.Start()
            ' Reads one byte at a time so that sample bytes arriving right after the echo stay in
            ' the connection for ProcessBinaryData. The collected text loses its first bytes while it
            ' is not a prefix of "S1". Without the full echo within 10 seconds, Start fails.
            While (serverReplyCollected = False) And (elapsedTimer.ElapsedMilliseconds < 10000)

                Thread.Sleep(5)
                Dim readLength As Integer
                If (CType(_Connection, IConnectionIO).Available() > 0) Then
                    readLength = CType(_Connection, IConnectionIO).Read(serverReplyBytes, 0, 1)
                    serverReply = serverReply + Encoding.ASCII.GetString(serverReplyBytes)
                    If (serverReply = startCommand) Then
                        serverReplyCollected = True
                    End If

                    ' Example: the bytes x, S and 1 arrive. x is not a prefix of S1 and is
                    ' dropped, S is kept, and on the third read the text equals S1 before this
                    ' trimming runs.
                    For ix As Integer = 0 To Len(serverReply) - 1
                        If (serverReply.Substring(0) <> startCommand.Substring(0, Len(serverReply))) Then
                            serverReply = serverReply.Substring(1)
                        End If

                    Next

                End If

            End While
            If (serverReplyCollected = False) Then
                Return StartResultCode.GeneralFailure
            End If

            ' Only from here on does OnNewData decode. Bytes that arrived earlier stay in the
            ' connection and are read on the next NewData event.
            _acquiring = True
            _Running = True
            Return StartResultCode.Success

        Catch ex As Exception

            Return StartResultCode.GeneralFailure
        End Try

    End Function

    ''' <summary>
    ''' Sends a null byte and T0, waits 100 ms, and discards whatever is waiting, which may include
    ''' the last samples. A connection that is not an IConnectionIO throws NotImplementedException
    ''' and leaves both flags set.
    ''' </summary>
    Public Sub [Stop]() Implements IDevice.Stop
        Dim stopCommand As String = ControlChars.NullChar & "T0"
        If GetType(IConnectionIO).IsAssignableFrom(_Connection.GetType) = True Then

            CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(stopCommand), _
                                                    0, Len(stopCommand))
            System.Threading.Thread.Sleep(100)
            If (CType(_Connection, IConnectionIO).Available() > 0) Then
                Dim available As Integer = CType(_Connection, IConnectionIO).Available
                Dim readBuffer(0 To available) As Byte
                CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            End If

        Else

            Throw New NotImplementedException
        End If

        _acquiring = False
        _Running = False
    End Sub

    ''' <summary>
    ''' Sender is the connection, e.Length is # of bytes available.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnNewData(ByVal sender As Object, _
                                        ByVal e As EventArgs)

        ' e is not read, because ProcessBinaryData asks the connection how many bytes are
        ' available. Its result, including -1 on error, is not used here.
        If (_acquiring = True) Then
            Dim result As Integer = ProcessBinaryData()
        Else

        End If
    End Sub

    Protected Overridable Sub OnGap(ByVal sender As Object, _
                                    ByVal e As EventArgs)

        RaiseEvent Gap(Me, e)
    End Sub

    ''' <summary>
    ''' Clears the scan list and zeroes each channel's ring indices, wrap counts and availability;
    ''' channels of other types are left alone. Start resets the interleaved indices itself.
    ''' </summary>
    Private Function ResetChannels() As Integer
        Try
            _scanList.Clear()
            Dim channelIndex As Integer = 0

            For Each ch As IChannel In _Channels
                If TypeOf (ch) Is DI718BxAnalogVoltageIn Then

                    CType(ch, DI718BxAnalogVoltageIn)._HeadIndex = 0
                    CType(ch, DI718BxAnalogVoltageIn)._TailIndex = 0
                    CType(ch, DI718BxAnalogVoltageIn)._CurrentWrapCount = 0
                    CType(ch, DI718BxAnalogVoltageIn)._PreviousWrapCount = 0
                    CType(ch, DI718BxAnalogVoltageIn)._Available = 0
                ElseIf TypeOf (ch) Is DI718BxDigital Then

                    CType(ch, DI718BxDigital)._HeadIndex = 0
                    CType(ch, DI718BxDigital)._TailIndex = 0
                    CType(ch, DI718BxDigital)._CurrentWrapCount = 0
                    CType(ch, DI718BxDigital)._PreviousWrapCount = 0
                    CType(ch, DI718BxDigital)._Available = 0
                Else

                End If

            Next

            Return 0

        Catch ex As Exception
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Performs the N0 exchange directly on the serial port of a UsbConnection, so the cast throws
    ''' for any other connection. It waits until 6 bytes are buffered and takes all buffered text.
    ''' With at least 12 characters it returns the 8 after the first N0; a shorter reply or a failed
    ''' substring gives an empty string.
    ''' </summary>
    Private Function GetSerialNumberOld() As String

        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "N0")
        Dim elapsedTimer As Stopwatch = New Stopwatch()
        elapsedTimer.Start()
        While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 6)
            Thread.Sleep(10)
        End While

        elapsedTimer.Stop()
        Dim response As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
        If Len(response) >= 12 Then
            Try
                Dim echoIndex As Integer = response.IndexOf("N0")
                response = response.Substring(echoIndex + 2, 8)
            Catch ex As Exception
                response = ""
            End Try

        Else

            response = ""
        End If

        Return response
    End Function

    ''' <summary>
    ''' Flushes input, sends "N0", waits up to 10 seconds for 12 bytes, and returns the 8 bytes
    ''' after the echoed "N0" as ASCII. If the reply is too short, GetBytesAfterSignature returns
    ''' Nothing and GetString throws.
    ''' </summary>
    Private Function GetSerialNumber() As String


        Try
            Dim available As Integer = CType(_Connection, IConnectionIO).Available()
            'flush the buffers
            If available > 0 Then
                Dim flush(0 To available - 1) As Byte
                CType(_Connection, IConnectionIO).Read(flush, 0, available)
            End If

            Dim command As String
            command = ControlChars.NullChar & "N0"
            Dim writeBuffer As Byte()
            writeBuffer = System.Text.Encoding.ASCII.GetBytes(command)
            CType(_Connection, IConnectionIO).Write(writeBuffer, 0, Len(command))
            Dim elapsedTimer As Stopwatch = New Stopwatch()
            elapsedTimer.Start()
            While CType(_Connection, IConnectionIO).Available < 12 And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                System.Threading.Thread.Sleep(10) 'give it time to receive the bytes.

            End While

            elapsedTimer.Stop()
            available = CType(_Connection, IConnectionIO).Available()
            Dim readBuffer(0 To available - 1) As Byte
            CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            ' Example: a reply of N0 followed by 8 characters gives those 8 characters; bytes
            ' before the echo are skipped by the signature search.
            Dim serialBytes As Byte() = GetBytesAfterSignature(readBuffer, System.Text.Encoding.ASCII.GetBytes("N0"), 0, 8)
            command = System.Text.Encoding.ASCII.GetString(serialBytes)
            Return command
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Scans inBuffer for the first complete run of signature bytes and copies length bytes
    ''' starting offset bytes after the signature's last byte. Example with signature N0, offset 0
    ''' and length 8: N at 0 and 0 at 1 complete the match at index 1, so bytes 2 to 9 are copied,
    ''' and the buffer must hold at least 10 bytes. A buffer that is too short gives Nothing. An
    ''' empty signature throws at signature(0), and the catch also returns Nothing.
    ''' </summary>
    Private Shared Function GetBytesAfterSignature(ByVal inBuffer() As Byte, _
                                                   ByVal signature() As Byte, _
                                                   ByVal offset As Integer, _
                                                   ByVal length As Integer) As Byte()
        Try

            Dim signatureIndex As Integer = 0
            Dim signatureElement As Byte = signature(0)
            Dim signatureFound As Boolean = False
            Dim resultBuffer() As Byte

            ReDim resultBuffer(0 To (length - 1))
            For ix As Integer = 0 To inBuffer.Count - 1
                If signatureElement = inBuffer(ix) Then
                    signatureFound = True
                    signatureIndex = signatureIndex + 1
                    If (signatureIndex = signature.Length) Then
                        ' From here on, signatureIndex holds the buffer position of the
                        ' signature's last byte instead of a match count.
                        signatureIndex = ix
                        Exit For
                    Else

                        signatureElement = signature(signatureIndex)
                    End If
                    'establish the signature
                ElseIf signatureFound = True Then
                    ' A mismatch restarts the match, and this byte may begin it.
                    signatureFound = False
                    signatureElement = signature(0)
                    signatureIndex = 0
                    ix -= 1
                End If

            Next

            ' Moves past the signature's last byte, then on by offset.
            signatureIndex = signatureIndex + offset + 1

            If inBuffer.Count() >= (signatureIndex + length) Then
                System.Buffer.BlockCopy(inBuffer, signatureIndex, resultBuffer, 0, length)
            Else

                resultBuffer = Nothing
            End If


            Return resultBuffer

        Catch ex As Exception

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns the dividers back into the rate they produce, which the next Start asks for.
    ''' Example: base 14400, 1 channel, no storage and dividers 0 and 143 give 14400 / (1 * 144)
    ''' = 100.
    ''' </summary>
    Private Function DeriveSampleRate(ByVal _DesiredSampleRate As Double) As Double
        Try

            ' Its return value is not checked. When it refuses (negative rate or no enabled
            ' channels), the dividers already in _ClockDivider are used.
            DeriveClockDividers(_DesiredSampleRate)
            _SampleRate = _BaseClockFrequency / ((_ClockDivider(0) + 1) * (_channelsEnabled + _StorageEnabled + _ClockDivider(1)))
            If _SampleRate > 0 Then
                Return _SampleRate
            Else

                Return -1
            End If

        Catch ex As Exception
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Drains pending input, sends E06A4 and discards its reply, then sends Y0008 and parses that
    ''' reply into the four calibration constants. It returns 0 on success and -1 when fewer than 29
    ''' characters arrive or parsing fails. Constants parsed before a failure keep their new values.
    ''' </summary>
    Private Function GetCalConstants() As Integer
        'flush the buffers
        Dim available As Integer = CType(_Connection, IConnectionIO).Available

        If available > 0 Then
            Dim readBuffer(0 To available - 1) As Byte
            CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
        End If

        Dim command As String
        command = ControlChars.NullChar & "E06A4"
        CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
        Dim elapsedTimer As Stopwatch = New Stopwatch()
        elapsedTimer.Start()
        While (CType(_Connection, IConnectionIO).Available < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
            System.Threading.Thread.Sleep(10) 'give it time to receive the bytes.
            'timeout checking

        End While

        elapsedTimer.Stop()
        available = CType(_Connection, IConnectionIO).Available
        ' With nothing available, the array is sized 0 To -1, which is empty, and the read asks
        ' for 0 bytes.
        If available >= 0 Then
            Dim readBuffer(0 To available - 1) As Byte
            CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
        End If

        command = ControlChars.NullChar & "Y0008"
        CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))

        ' Start resumes the stopwatch without resetting it, so this wait shares the 10 seconds
        ' with the first one.
        elapsedTimer.Start()
        While (CType(_Connection, IConnectionIO).Available < 29) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
            System.Threading.Thread.Sleep(10) 'give it time to receive the bytes.
            'timeout checking

        End While

        elapsedTimer.Stop()
        available = CType(_Connection, IConnectionIO).Available
        If available >= 0 Then
            Dim readBuffer(0 To available - 1) As Byte
            CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            command = Encoding.ASCII.GetString(readBuffer)
        Else

            command = ""
        End If

        ' The reply must hold the Y0008 echo, one separator character, and 23 characters of eight
        ' space-separated two-digit hex bytes (8 * 2 + 7 = 23).
        If (Len(command) >= 29) Then
            Dim markerIndex As Integer
            Dim calstring As String
            Dim calTokens() As String
            Try
                markerIndex = command.IndexOf("Y0008")
                calstring = command.Substring(markerIndex + 6, 23)
                calTokens = Split(calstring)
                ' Each constant joins two tokens, with the second token as the high byte. Example:
                ' tokens 00 and 80 give &H8000 = 32768, and 32768 / 32768 = 1.0; tokens FF and FF
                ' give 65535, just under 2.0.
                command = "&H" & calTokens(1) & calTokens(0)
                _CalConstant(0) = CInt(command) / 32768
                command = "&H" & calTokens(3) & calTokens(2)
                _CalConstant(1) = CInt(command) / 32768
                command = "&H" & calTokens(5) & calTokens(4)
                _CalConstant(2) = CInt(command) / 32768
                command = "&H" & calTokens(7) & calTokens(6)
                _CalConstant(3) = CInt(command) / 32768
            Catch ex As Exception
                Return -1
            End Try

        Else

            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Runs the same two-command exchange and parsing as GetCalConstants, but directly through the
    ''' serial port of a UsbConnection using DiscardInBuffer and ReadExisting, so it needs that
    ''' connection type.
    ''' </summary>
    Private Function GetCalConstantsOld() As Integer
        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "E06A4")
        Dim elapsedTimer As Stopwatch = New Stopwatch()
        elapsedTimer.Start()
        While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
            Thread.Sleep(10)
        End While

        elapsedTimer.Stop()
        Dim response As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "Y0008")
        elapsedTimer.Start()
        While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 29) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
            Thread.Sleep(10)
        End While

        elapsedTimer.Stop()
        response = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
        If (Len(response) >= 29) Then
            Dim markerIndex As Integer
            Dim calstring As String
            Dim calTokens() As String
            Try
                markerIndex = response.IndexOf("Y0008")
                calstring = response.Substring(markerIndex + 6, 23)
                calTokens = Split(calstring)
                response = "&H" & calTokens(1) & calTokens(0)
                _CalConstant(0) = CInt(response) / 32768
                response = "&H" & calTokens(3) & calTokens(2)
                _CalConstant(1) = CInt(response) / 32768
                response = "&H" & calTokens(5) & calTokens(4)
                _CalConstant(2) = CInt(response) / 32768
                response = "&H" & calTokens(7) & calTokens(6)
                _CalConstant(2) = CInt(response) / 32768
            Catch ex As Exception
                Return -1
            End Try

        Else

            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Sends the scan list, then the channel count, and returns the number of enabled channels,
    ''' which Start stores as _channelsEnabled; it returns -1 on any failure. Each reply is only
    ''' waited for and discarded, not checked.
    ''' </summary>
    Private Function SetUpScanList() As Integer
        'Turn on the specified scan list
        'form the scanlist
        Try
            Dim chanCount As Integer = 0
            Dim returnval As Integer = 0
            Dim scanListElement As String = ""
            _scanList.Clear()
            ' The string starts with a null byte and L00, gets one 4-digit hex element per enabled
            ' channel in _Channels order, and ends with a null byte. Example: analog channel 0,
            ' single-ended at gain 0, plus the digital channel give L00, E000 and F010 between the
            ' nulls.
            Dim scanListstr As String = ControlChars.NullChar & "L00"

            For Each ch As IChannel In _Channels

                If ch.Enabled = True Then
                    _scanList.Add(ch)
                    scanListElement = GetScanlistElement(ch)
                    If scanListElement.Length > 0 Then
                        If scanListElement = "-1" Then
                            Return -1
                        End If

                        scanListstr = scanListstr + scanListElement
                    End If
                End If

            Next

            scanListstr = scanListstr + ControlChars.NullChar
            Dim available As Integer = CType(_Connection, IConnectionIO).Available()
            'flush the buffers
            If available > 0 Then
                Dim flush(0 To available - 1) As Byte
                CType(_Connection, IConnectionIO).Read(flush, 0, available)
            End If

            Dim command As String
            command = ControlChars.NullChar + scanListstr
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            Dim elapsedTimer As Stopwatch = New Stopwatch()
            elapsedTimer.Start()
            ' Waits for as many bytes as the list text minus 2, for up to 10 seconds. In the
            ' example above that is 13 - 2 = 11 bytes.
            While CType(_Connection, IConnectionIO).Available < scanListstr.Count - 2 And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                System.Threading.Thread.Sleep(10) 'give it time to receive the bytes.
                'timeout checking

            End While

            elapsedTimer.Stop()
            available = CType(_Connection, IConnectionIO).Available
            If available >= 0 Then
                Dim readBuffer(0 To available - 1) As Byte
                CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            End If

            ' The channel count goes out as two hex digits, taken from _channelsEnabled as Start
            ' set it before this call; 2 channels give C02.
            command = ControlChars.NullChar & "C" & _channelsEnabled.ToString("X2")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            ' Restart, unlike Start, gives this wait its own 10 seconds.
            elapsedTimer.Restart()
            While CType(_Connection, IConnectionIO).Available < 3 And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                System.Threading.Thread.Sleep(10) 'give it time to receive the bytes.
                'timeout checking

            End While

            elapsedTimer.Stop()
            available = CType(_Connection, IConnectionIO).Available
            If available >= 0 Then
                Dim readBuffer(0 To available - 1) As Byte
                CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            End If

            Return _scanList.Count

        Catch ex As Exception
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Builds the same scan list and count commands as SetUpScanList but writes them through the
    ''' serial port of a UsbConnection. It discards input before sending the list and takes the
    ''' replies with ReadExisting.
    ''' </summary>
    Private Function SetUpScanListOld() As Integer
        'Turn on the specified scan list
        'form the scanlist
        Try
            Dim chanCount As Integer = 0
            Dim returnval As Integer = 0
            Dim scanListElement As String = ""
            _scanList.Clear()
            Dim scanListstr As String = ControlChars.NullChar & "L00"
            For Each ch As IChannel In _Channels
                If ch.Enabled = True Then
                    _scanList.Add(ch)
                    scanListElement = GetScanlistElement(ch)
                    If scanListElement.Length > 0 Then
                        If scanListElement = "-1" Then
                            Return -1
                        End If

                        scanListstr = scanListstr + scanListElement
                    End If
                End If

            Next

            scanListstr = scanListstr + ControlChars.NullChar
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar + scanListstr)
            Dim elapsedTimer As Stopwatch = New Stopwatch()
            elapsedTimer.Start()
            While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < (scanListstr.Count - 2)) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            Dim response As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Dim command As String = ControlChars.NullChar & "C" & _channelsEnabled.ToString("X2")
            elapsedTimer.Restart()
            CType(_Connection, UsbConnection)._SerialPort.Write(command)
            elapsedTimer.Start()
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 3 And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            response = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return _scanList.Count

        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Talks to the serial port of a UsbConnection directly. It sends E05F2, then W with the burst
    ''' divider, then W with the clock divider, then E0600, then W with the burst divider again,
    ''' each divider as four hex digits. After each command it waits for 5 reply bytes and discards
    ''' them. It returns 0, or -1 if anything throws.
    ''' </summary>
    Private Function SendClockDividersOld(ByVal requestedRate As Double) As Integer
        Try

            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "E05F2")
            Dim elapsedTimer As Stopwatch = New Stopwatch()
            elapsedTimer.Start()
            While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            Dim _BinString As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            _BinString = ControlChars.NullChar & "W" & CInt(_ClockDivider(1)).ToString("X4")

            CType(_Connection, UsbConnection)._SerialPort.Write(_BinString)
            ' Start resumes rather than resets the stopwatch, so these waits draw on one 10-second
            ' budget until the Restart before E0600.
            elapsedTimer.Start()
            While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            _BinString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            _BinString = ControlChars.NullChar & "W" & CInt(_ClockDivider(0)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(_BinString)
            elapsedTimer.Start()
            While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            _BinString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "E0600")
            elapsedTimer.Restart()
            While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            _BinString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            _BinString = ControlChars.NullChar & "W" & CInt(_ClockDivider(1)).ToString("X4")

            CType(_Connection, UsbConnection)._SerialPort.Write(_BinString)
            elapsedTimer.Start()
            While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            _BinString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return 0

        Catch ex As Exception
            Return -1
        End Try
    End Function

    '' <summary>
    '' SendClockDividers
    '' sets the DI718B counter/timer, divider first
    '' </summary>
    '' <param name="requestedRate"></param>
    '' <returns></returns>
    '' <remarks></remarks>
    Private Function SendClockDividers(ByVal requestedRate As Double) As Integer
        ' Sends the sample divider as "X" with two hex digits and then the burst divider as "M"
        ' with four, waiting for 3 and then 5 reply bytes. Example: 0 and 143 give "X00" and
        ' "M008F".
        Try

            ''Flush the input buffer
            Dim available As Integer = CType(_Connection, IConnectionIO).Available
            ' Drains stale input so that the byte counts awaited below come only from these
            ' replies.
            If available > 0 Then
                Dim readBuffer(0 To available - 1) As Byte
                CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            End If

            Dim elapsedTimer As Stopwatch = New Stopwatch()

            ' X2 fits clock dividers up to 255, the top of the search in DeriveClockDividers, and
            ' X4 below fits the burst cap of 32767.
            Dim command = ControlChars.NullChar & "X" & CInt(_ClockDivider(0)).ToString("X2")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            elapsedTimer.Start()
            While (CType(_Connection, IConnectionIO).Available < 3) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                'Wait for 3 bytes XoFF
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            available = CType(_Connection, IConnectionIO).Available
            If available >= 0 Then
                Dim readBuffer(0 To available - 1) As Byte
                CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            End If

            command = ControlChars.NullChar & "M" & CInt(_ClockDivider(1)).ToString("X4")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            ' Start resumes the stopwatch, so this wait gets only the time left over from the
            ' first one.
            elapsedTimer.Start()
            While (CType(_Connection, IConnectionIO).Available < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            available = CType(_Connection, IConnectionIO).Available
            If available >= 0 Then
                Dim readBuffer(0 To available - 1) As Byte
                CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            End If

            Return 0

        Catch ex As Exception
            Return -1
        End Try
    End Function

    '' <summary>
    '' SetCounterOnDevice
    '' sets the DI718B counter/timer, divider first
    '' </summary>
    '' <param name="requestedRate"></param>
    '' <returns></returns>
    '' <remarks></remarks>
    Private Function SetCounterOnDevice(ByVal requestedRate As Double) As Integer
        ' Sends an X command and then an M command, both built from _ClockDivider(1). The first
        ' goes through IConnectionIO and the second directly on the serial port of a
        ' UsbConnection. Any exception, including the cast failing for another connection type,
        ' returns -1.
        Try

            Dim available As Integer = CType(_Connection, IConnectionIO).Available
            'flush the buffer
            If available > 0 Then
                Dim readBuffer(0 To available - 1) As Byte
                CType(_Connection, IConnectionIO).Read(readBuffer, 0, available)
            End If


            Dim buffer As Byte()
            Dim command As String
            Dim elapsedTimer As Stopwatch = New Stopwatch()
            command = ControlChars.NullChar & "X" & CInt(_ClockDivider(1)).ToString("X2")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            elapsedTimer.Start()
            While (CType(_Connection, IConnectionIO).Available < 3) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                'Wait for 3 bytes XoFF
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            available = CType(_Connection, IConnectionIO).Available
            If available >= 0 Then
                ReDim buffer(0 To available - 1)
                CType(_Connection, IConnectionIO).Read(buffer, 0, available)
                command = Encoding.ASCII.GetString(buffer)
            Else

                command = ""
            End If

            command = ControlChars.NullChar & "M" & CInt(_ClockDivider(1)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(command)
            elapsedTimer.Restart()
            While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead() < 5) And (elapsedTimer.ElapsedMilliseconds < 10000) '10 second timeout
                Thread.Sleep(10)
            End While

            elapsedTimer.Stop()
            command = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return 0

        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' ProcessBinaryData
    ''' </summary>
    ''' <returns>The number of samples returned if successful, -1 otherwise</returns>
    ''' <remarks>Assumes loaded scan list</remarks>
    Private Function ProcessBinaryData() As Integer

        ' Decodes every whole scan waiting in the connection at two bytes per sample. Each sample
        ' is written at the head of the interleaved ring and at the scan's position in its
        ' channel's own buffer. Bytes of a partial scan stay in the connection for the next call.
        ' It returns the number of samples decoded, 0 when no whole scan is waiting, and -1 on an
        ' exception.
        Try
            Dim workValue As Single
            Dim localHead As Integer
            Dim scanCount As Integer
            Dim lastSampleByteIndex As Integer
            Dim myReadBuffer() As Byte
            Dim analogChannel As DI718BxAnalogVoltageIn
            Dim channelNumber As Integer
            Dim channelHeadIndex As Integer
            Dim digitalChannel As DI718BxDigital
            Dim maxSamplesToRead As Integer
            Dim indexLeft As Integer
            Dim newDataArg As NewDataEventArgs
            Dim gapArg As GapEventArgs
            newDataArg = New NewDataEventArgs
            gapArg = New GapEventArgs

            '--
            lastSampleByteIndex = 0
            channelNumber = 0
            localHead = _headIndex
            ' Guards the division below; with no channels enabled, nothing is read.
            If (_channelsEnabled <= 0) Then
                Return 0
            End If
            ' Example: 3 channels and 20 bytes waiting give 20 \ 6 = 3 scans, so 9 samples and 18
            ' bytes are read, and 2 bytes wait for the next event.
            scanCount = CType(_Connection, IConnectionIO).Available \ (2 * _channelsEnabled)
            'no full scans available, jump out
            maxSamplesToRead = scanCount * _channelsEnabled
            indexLeft = _DataBuffer.Count - _headIndex
            If scanCount >= 1 Then
                SyncLock Me
                    ReDim myReadBuffer(0 To ((2 * maxSamplesToRead) - 1))
                    CType(_Connection, IConnectionIO).Read(myReadBuffer, 0, 2 * maxSamplesToRead)
                    lastSampleByteIndex = (2 * (maxSamplesToRead - 1))
                    For inputByteIndex = 0 To lastSampleByteIndex Step 2
                        ' Bit 0 of each sample's first byte flags its place in the scan: clear on
                        ' a scan's first sample and set on the others. A mismatch means the stream
                        ' and the head are out of step and raises Gap; decoding continues
                        ' regardless.
                        If localHead Mod _channelsEnabled = 0 Then
                            If (myReadBuffer(inputByteIndex) Mod 2 = 1) Then
                                gapArg.Position = localHead
                                RaiseEvent Gap(Me, gapArg)
                            End If
                        Else

                            If (myReadBuffer(inputByteIndex) Mod 2 = 0) Then
                                gapArg.Position = localHead
                                RaiseEvent Gap(Me, gapArg)
                            End If
                        End If
                        ' The head's position within the scan picks the scan-list entry, whose
                        ' Number indexes _Channels.
                        channelNumber = _scanList(localHead Mod _channelsEnabled).Number
                        'get the data from the buffer, unwrap
                        If (TypeOf (_Channels(channelNumber)) Is DI718BxAnalogVoltageIn) Then
                            analogChannel = CType(_Channels(channelNumber), DI718BxAnalogVoltageIn)
                            ' Drops bit 0 of each byte and joins the remaining seven bits into a
                            ' 14-bit value: bits 1-7 of the second byte become bits 7-13 and bits
                            ' 1-7 of the first become bits 0-6. The value is subtracted from
                            ' &H2000 and scaled by the channel's constant; _GainIndex must be 0 to
                            ' 3. Example at 1.0: bytes &HFE and &HFE give 16383, so 8192 - 16383 =
                            ' -8191; bytes &H00 and &H80 give 8192, so 0.
                            workValue = (&H2000 - (((myReadBuffer(inputByteIndex + 1) And &HFE) << 6) Or ((myReadBuffer(inputByteIndex) And &HFE) >> 1))) * _CalConstant(analogChannel._GainIndex)
                            _DataBuffer(localHead) = workValue
                            ' The channel buffer index is the scan number in the ring, localHead \
                            ' _channelsEnabled. The channel head becomes the next scan and wraps
                            ' at 1000000, so the channel rings and the interleaved ring wrap
                            ' together.
                            analogChannel._ChannelBuffer(localHead \ _channelsEnabled) = _DataBuffer(localHead) 'store value in channel buffer
                            channelHeadIndex = (localHead \ _channelsEnabled) + 1
                            'setting new channelHeadIndex
                            If channelHeadIndex >= 1000000 Then
                                channelHeadIndex = 0
                            End If

                            analogChannel._HeadIndex = channelHeadIndex
                            ' A full channel ring drops its oldest value by moving the tail on by
                            ' one.
                            If analogChannel._TailIndex = analogChannel._HeadIndex Then
                                analogChannel._TailIndex += 1
                                If analogChannel._TailIndex >= analogChannel._ChannelBuffer.Length Then
                                    analogChannel._TailIndex = 0
                                End If

                            End If

                            ' The head moves on by one sample. Reaching the ring length sends it
                            ' to 0 and increments the wrap count, which is then copied to every
                            ' channel.
                            localHead = Threading.Interlocked.Increment(localHead)
                            If localHead >= _DataBuffer.Length Then
                                localHead = 0
                                _currentWrapCount = Threading.Interlocked.Increment(_currentWrapCount)
                                'sync wrapcounts
                                Me.ch0._CurrentWrapCount = _currentWrapCount
                                Me.ch1._CurrentWrapCount = _currentWrapCount
                                Me.ch2._CurrentWrapCount = _currentWrapCount
                                Me.ch3._CurrentWrapCount = _currentWrapCount
                                Me.ch4._CurrentWrapCount = _currentWrapCount
                                Me.ch5._CurrentWrapCount = _currentWrapCount
                                Me.ch6._CurrentWrapCount = _currentWrapCount
                                Me.ch7._CurrentWrapCount = _currentWrapCount
                                Me.ch8._CurrentWrapCount = _currentWrapCount
                                Me.ch9._CurrentWrapCount = _currentWrapCount
                                Me.ch10._CurrentWrapCount = _currentWrapCount
                                Me.ch11._CurrentWrapCount = _currentWrapCount
                                Me.ch12._CurrentWrapCount = _currentWrapCount
                                Me.ch13._CurrentWrapCount = _currentWrapCount
                                Me.ch14._CurrentWrapCount = _currentWrapCount
                                Me.ch15._CurrentWrapCount = _currentWrapCount
                                Me.ch16._CurrentWrapCount = _currentWrapCount
                            End If
                        ElseIf TypeOf (_Channels(channelNumber)) Is DI718BxDigital Then
                            digitalChannel = CType(_Channels(channelNumber), DI718BxDigital)
                            ' The digital value takes bits 1-7 of the second byte as bits 1-7 and
                            ' bit 7 of the first byte as bit 0. Example: &H80 then &HA5 give &HA4
                            ' Or 1 = &HA5.
                            workValue = (myReadBuffer(inputByteIndex + 1) And &HFE) Or ((myReadBuffer(inputByteIndex) And &H80) >> 7)
                            _DataBuffer(localHead) = workValue
                            digitalChannel._ChannelBuffer(localHead \ _channelsEnabled) = _DataBuffer(localHead) 'store value in channel buffer
                            channelHeadIndex = (localHead \ _channelsEnabled) + 1
                            'setting new channelHeadIndex
                            If channelHeadIndex >= 1000000 Then
                                channelHeadIndex = 0
                            End If

                            digitalChannel._HeadIndex = channelHeadIndex
                            If digitalChannel._TailIndex = digitalChannel._HeadIndex Then
                                digitalChannel._TailIndex += 1
                                If (digitalChannel._TailIndex >= digitalChannel._ChannelBuffer.Length) Then
                                    digitalChannel._TailIndex = 0
                                End If

                            End If

                            ' Same head advance and wrap handling as in the analog branch.
                            localHead = Threading.Interlocked.Increment(localHead)
                            If localHead >= _DataBuffer.Length Then
                                localHead = 0
                                _currentWrapCount = Threading.Interlocked.Increment(_currentWrapCount)
                                Me.ch0._CurrentWrapCount = _currentWrapCount
                                Me.ch1._CurrentWrapCount = _currentWrapCount
                                Me.ch2._CurrentWrapCount = _currentWrapCount
                                Me.ch3._CurrentWrapCount = _currentWrapCount
                                Me.ch4._CurrentWrapCount = _currentWrapCount
                                Me.ch5._CurrentWrapCount = _currentWrapCount
                                Me.ch6._CurrentWrapCount = _currentWrapCount
                                Me.ch7._CurrentWrapCount = _currentWrapCount
                                Me.ch8._CurrentWrapCount = _currentWrapCount
                                Me.ch9._CurrentWrapCount = _currentWrapCount
                                Me.ch10._CurrentWrapCount = _currentWrapCount
                                Me.ch11._CurrentWrapCount = _currentWrapCount
                                Me.ch12._CurrentWrapCount = _currentWrapCount
                                Me.ch13._CurrentWrapCount = _currentWrapCount
                                Me.ch14._CurrentWrapCount = _currentWrapCount
                                Me.ch15._CurrentWrapCount = _currentWrapCount
                                Me.ch16._CurrentWrapCount = _currentWrapCount
                            End If
                        Else
                            Throw New NotSupportedException()
                        End If

                    Next

                    ' In the same wrap, head equal to tail reads as no data in
                    ' CalculateAvailableScans. So when writing catches the reader, the tail is
                    ' moved on one scan.
                    _headIndex = localHead
                    If _headIndex = _interleavedTailIndex Then
                        _interleavedTailIndex += _channelsEnabled
                        If _interleavedTailIndex >= _DataBuffer.Length Then
                            _interleavedTailIndex = 0
                        End If

                    End If

                End SyncLock
                SyncLock Me
                    _availableScans = CalculateAvailableScans()
                End SyncLock
                ' Raised after the lock is released, so the Scans value is the count just computed
                ' and may already be stale when a handler reads it.
                If _availableScans >= _newDataMinimum Then
                    newDataArg.ChannelsEnabled = _channelsEnabled
                    newDataArg.Scans = _availableScans
                    RaiseEvent NewData(Me, newDataArg)
                End If

                Return maxSamplesToRead
            Else
                Return 0
            End If

        Catch ex As Exception
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Returns the number of unread scans from the tail to the head, using the wrap counts to tell
    ''' an empty ring from a full one. It returns 0 with no channels, and -1 for a negative channel
    ''' count or when the previous wrap is ahead of the current one. Every caller holds SyncLock Me
    ''' around it.
    ''' </summary>
    Private Function CalculateAvailableScans() As Integer
        Try

            If _channelsEnabled = 0 Then
                Return 0
            ElseIf _channelsEnabled < 0 Then
                Return -1
            End If

            Select Case _previousWrapCount
                Case _currentWrapCount
                    'Both indices are in the same wrap
                    Dim newSamples As Integer
                    ' On the same lap, the sample difference is turned into scans; for example,
                    ' head 30 and tail 12 with 3 channels give 6.
                    newSamples = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                    If newSamples < 0 Then
                        newSamples = 0
                    End If

                    Return newSamples
                ' More than one lap behind, the whole ring of 1000000 scans counts as unread.
                Case Is < _currentWrapCount - 1
                    Dim newSamples As Integer
                    newSamples = 1000000
                    If newSamples < 0 Then
                        newSamples = 0
                    End If

                    Return newSamples
                ' One lap apart, a head at or past the tail means the ring is full; otherwise the
                ' gap behind the tail is subtracted from the capacity. Example with 2 channels:
                ' tail 1999990 and head 10 give 1000000 - (1999980 \ 2) = 10 scans.
                Case Is < _currentWrapCount
                    'head is in the next wrap
                    If _headIndex >= _interleavedTailIndex Then
                        Return 1000000
                    End If

                    Dim newSamples As Integer
                    newSamples = 1000000 - ((_interleavedTailIndex - _headIndex) \ _channelsEnabled)
                    If newSamples < 0 Then
                        newSamples = 0
                    End If

                    Return newSamples
            End Select

            ' Reached only when the previous wrap is ahead of the current one.
            Return -1
        Catch ex As Exception
            Dim errorMessage = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Tries clock dividers and, for each, the nearest burst divider, keeping the pair whose rate,
    ''' base / ((channels + storage + burst) * (clock + 1)), is closest to the request. It returns
    ''' -1 for a negative rate or no enabled channels, leaving _ClockDivider unchanged. A rate of 0
    ''' makes the estimate infinite, the Integer conversion throws, and -1 is returned as well.
    ''' </summary>
    Private Function DeriveClockDividers(ByVal requestedRate As Double) As Integer
        Try
            Dim bestClockDiv As Integer
            Dim burstDiv As Integer
            Dim bestBurstDiv As Integer
            Dim modeOneClockRateResult As Double
            Dim calculatedRate As Double
            Dim clockDiv As Integer
            Dim modeOneError As Double
            Dim rateError As Double
            Dim minError As Double
            Dim firstEstimate As Double

            If (requestedRate < 0) Or (_channelsEnabled < 1) Then
                Return -1
            End If

            clockDiv = 0
            burstDiv = 0
            firstEstimate = 0.0
            modeOneClockRateResult = 0.0  '-1 = error
            minError = _BaseClockFrequency
            modeOneError = 0.0
            bestBurstDiv = 0
            bestClockDiv = 0
            rateError = 0.0
            calculatedRate = 0.0 '-1 = error
            ' The clock divider that would be needed with no burst padding; for example, 1 channel
            ' at 10 gives 1440 / 1 - 1 = 1439.
            firstEstimate = (_BaseClockFrequency / requestedRate) / (_channelsEnabled + _StorageEnabled + burstDiv) - 1
            'this is for the CLK divider (T0) For only 31 or less channels
            If (_PGHFlag = True) Or (firstEstimate < 13) Then
                For clockDiv = 0 To 255
                    'first try mode 0 timer calculations
                    'calculate for the WRITE divider(T1)
                    burstDiv = Math.Round((_BaseClockFrequency / requestedRate) / (clockDiv + 1) - (_channelsEnabled + _StorageEnabled))
                    If burstDiv > 32767 Then 'maximum 15 bits
                        burstDiv = 32767
                    End If

                    calculatedRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + burstDiv) * (clockDiv + 1)) 'if 0 then break
                    rateError = Math.Abs(calculatedRate - requestedRate)
                    ' Strict less-than keeps the smallest clock divider among equal errors.
                    ' minError starts at the base frequency, so the first candidate within 14400
                    ' of the request is taken.
                    If rateError < minError Then
                        'save this mode if there is less error
                        minError = rateError
                        bestBurstDiv = burstDiv
                        bestClockDiv = clockDiv
                    End If

                    If minError = 0 Then
                        Exit For 'Ideal divisors found, exit
                    End If

                Next

            Else

                'next try mode 1 first 4 bits of CLK divider
                For clockDiv = 13 To 255
                    'calculate for the WRITE divider(T1)
                    burstDiv = Math.Round((_BaseClockFrequency / requestedRate) / (clockDiv + 1) - (_channelsEnabled + _StorageEnabled))
                    If burstDiv > 32767 Then 'maximum 15 bits
                        burstDiv = 32767
                    End If

                    calculatedRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + burstDiv) * (clockDiv + 1)) 'if 0 then break
                    rateError = Math.Abs(calculatedRate - requestedRate)
                    If rateError < minError Then
                        'save this mode if there is less error
                        minError = rateError
                        bestBurstDiv = burstDiv
                        bestClockDiv = clockDiv
                    End If

                    If minError = 0 Then
                        Exit For 'Ideal divisors found, exit
                    End If

                Next

            End If

            ' If no candidate beats the initial error, both dividers become 0 here rather than
            ' keeping their earlier values.
            _ClockDivider(0) = bestClockDiv 'return the clockDivider and the burstDivider
            _ClockDivider(1) = bestBurstDiv
            Return 0

        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Encodes one scan-list entry as four hex digits. For an analog channel, &amp;HF000 marks
    ''' differential and &amp;HE000 otherwise, the gain index is shifted into bits 8 and up, and the
    ''' channel number fills the low bits. Example: channel 5, single-ended at gain index 2, gives
    ''' &amp;HE000 Or &amp;H200 Or 5 = E205. The digital channel always gives F010. Other channel
    ''' types, and any exception, give an empty string, which SetUpScanList leaves out of the list
    ''' text.
    ''' </summary>
    Private Function GetScanlistElement(ByVal _channel As IChannel) As String
        Try
            Dim channelScanlist As Int32 = 0
            If TypeOf (_channel) Is DI718BxAnalogVoltageIn Then
                Dim chan As DI718BxAnalogVoltageIn = CType(_channel, DI718BxAnalogVoltageIn)

                If chan.InputConfiguration = InputConfiguration.Differential Then
                    channelScanlist = &HF000
                Else

                    channelScanlist = &HE000
                End If

                channelScanlist = channelScanlist Or (chan._GainIndex << 8)
                channelScanlist = channelScanlist Or chan.Number
            ElseIf TypeOf (_channel) Is DI718BxDigital Then
                channelScanlist = &HF010
            Else

                Return ""
            End If

            Return channelScanlist.ToString("X4")
        Catch ex As Exception

            Return ""
        End Try
    End Function

End Class

End Namespace
