Imports Pribero.Connections
Imports Pribero.Channels
Imports System.Threading

Namespace Devices
''' <summary>
''' Driver for the DI-718. It holds eight analog channels and one digital channel (ch8). Decoded
''' samples go into one interleaved ring, _DataBuffer, and also into each channel's own ring. Both
''' rings are indexed by scan.
''' </summary>
Public Class DI718
    Implements IDevice
    Friend Const ModelName As String = "DI-718"
    Private _Channels As List(Of IChannel)
    Friend _SampleRate As Double
    Private _Description As String
    Public WithEvents _Connection As IConnection = Nothing
    Private _scanList As List(Of IChannel)
    Friend _BaseClockFrequency As Double
    Friend _ClockDivider As List(Of Double)
    Private _Running As Boolean
    Private _acquiring As Boolean
    Private _newDataMinimum As Integer
    Friend _headIndex As Integer = 0
    Friend _interleavedTailIndex As Integer = 0
    Private _DataBuffer() As Int16
    Friend _channelsEnabled As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Private _asciData As String = ""
    Private _availableScans As Integer = 0
    Friend _StorageEnabled As Integer = 0
    Friend _PGHFlag As Boolean = False
    Private _CalConstant(7) As Double   'array to store calibration constants.
    Private ch0 As DI718AnalogVoltageIn
    Private ch1 As DI718AnalogVoltageIn
    Private ch2 As DI718AnalogVoltageIn
    Private ch3 As DI718AnalogVoltageIn
    Private ch4 As DI718AnalogVoltageIn
    Private ch5 As DI718AnalogVoltageIn
    Private ch6 As DI718AnalogVoltageIn
    Private ch7 As DI718AnalogVoltageIn
    Private ch8 As DI718Digital
    Friend Lockobject As New Object
    Private _serialNumber As String
    Public Event NewData As NewDataEventHandler Implements IDevice.NewData
    Public Event Gap As GapEventHandler Implements IDevice.Gap
    ''' <summary>
    ''' Channels are added in number order, so _Channels(n) is channel n. ProcessBinaryData looks up
    ''' _Channels and _CalConstant by channel number.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        _scanList = New List(Of IChannel)
        _BaseClockFrequency = 14400
        _acquiring = False
        _Running = False
        _newDataMinimum = 0
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(0)   'clock divider for crystal
        _ClockDivider.Add(0)  'clock divider for instruction rate
        _Channels = New List(Of IChannel)
        ch0 = New DI718AnalogVoltageIn(Me)
        ch0._ChannelNumber = 0
        _Channels.Add(ch0)
        ch1 = New DI718AnalogVoltageIn(Me)
        ch1._ChannelNumber = 1
        _Channels.Add(ch1)
        ch2 = New DI718AnalogVoltageIn(Me)
        ch2._ChannelNumber = 2
        _Channels.Add(ch2)
        ch3 = New DI718AnalogVoltageIn(Me)
        ch3._ChannelNumber = 3
        _Channels.Add(ch3)
        ch4 = New DI718AnalogVoltageIn(Me)
        ch4._ChannelNumber = 4
        _Channels.Add(ch4)
        ch5 = New DI718AnalogVoltageIn(Me)
        ch5._ChannelNumber = 5
        _Channels.Add(ch5)
        ch6 = New DI718AnalogVoltageIn(Me)
        ch6._ChannelNumber = 6
        _Channels.Add(ch6)
        ch7 = New DI718AnalogVoltageIn(Me)
        ch7._ChannelNumber = 7
        _Channels.Add(ch7)
        ch8 = New DI718Digital(Me)
        ch8._ChannelNumber = 8
        _Channels.Add(ch8)
        _CalConstant(0) = 32768  'defaulting to 32768: no calibration performed.
        _CalConstant(1) = 32768
        _CalConstant(2) = 32768
        _CalConstant(3) = 32768
        _CalConstant(4) = 32768
        _CalConstant(5) = 32768
        _CalConstant(6) = 32768
        _CalConstant(7) = 32768
        _SampleRate = 100
        _Description = ""
        _Running = False
        _acquiring = False
        _availableScans = 0
        _newDataMinimum = 0
        _BaseClockFrequency = 14400
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(144)   'clock divider for crystal
        _ClockDivider.Add(0)  'clock divider for instruction rate
        _serialNumber = ""
    End Sub
    Public ReadOnly Property NumberOfScansAvailable() As Integer
        Get
            ' ProcessBinaryData holds this same lock while it moves the head, so head and tail are
            ' read as a pair.
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock

        End Get
    End Property
    Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements Pribero.Devices.IDevice.ChangeChannelType
        Throw New NotImplementedException
    End Function
    Public ReadOnly Property Channels() As List(Of IChannel) Implements Pribero.Devices.IDevice.Channels
        Get
            ' Shallow copy: callers cannot change the driver's list, but the channel objects are
            ' shared.
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property
    Public ReadOnly Property SerialNumber() As String Implements Pribero.Devices.IDevice.SerialNumber
        Get
            Try
                ' Empty means the serial number has not been read yet. The first read queries the
                ' unit, and Connect refreshes it.
                If _serialNumber = "" Then
                    _serialNumber = GetSerialNumber()
                End If
                Return _serialNumber
            Catch ex As Exception
                Throw ex
            End Try
        End Get
    End Property
    Public Property Connection As IConnection Implements Devices.IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As IConnection)
            _Connection = value
            ' Throws InvalidCastException unless the connection implements IConnectionIO. Each
            ' assignment adds one more handler and removes none.
            AddHandler DirectCast(_Connection, IConnectionIO).NewData, AddressOf OnNewData
        End Set
    End Property

    ''' <summary>
    ''' Blocks until each enabled channel has scans samples, then writes them scan by scan from
    ''' offset. Example: two channels and three scans give a0 b0 a1 b1 a2 b2. buffer needs offset +
    ''' scans × enabled channels elements. Returns scans, or -1 on error.
    ''' </summary>
    Public Function GetInterleavedData(Of T)(buffer() As T, offset As Integer, scans As Integer) As Integer Implements Devices.IDevice.GetInterleavedData
        Dim returnCode As Integer

        Try

            Dim scansReady As Integer = 0
            Dim numberOfScans As Integer = scans
            Dim loopcount As Integer = 0
            Dim available As Integer = 0
            Dim index As Integer = 0
            Dim converted As Integer = 0
            Dim bufferIndex As Integer = offset
            Dim bufferPosition As Integer = 0
            Dim chindex As Integer = 0

            Dim queues As New List(Of Queue(Of Int16))  'create a list of queues.
            For Each ch In Me.Channels  'each channel gets its own queue.
                If DirectCast(ch, IIn).Enabled Then   'if the channel is enables

                    ' Spins without sleeping and without a time limit.
                    While available < scans  'loop until there are enough scans
                        available = DirectCast(ch, IIn).Available
                    End While

                    'Get the data from the input buffer
                    Dim scanBuffer() As Int16 = New Int16(scans) {}
                    DirectCast(ch, IIn).GetData(scanBuffer, 0, scans)

                    ' scanBuffer has scans + 1 elements because a VB array bound is the upper
                    ' index; only the first scans elements are dequeued.
                    Dim Q As New Queue(Of Int16)(scanBuffer)    'create the queue and load the input buffer
                    queues.Add(Q)   'add the queue to the list
                End If
            Next

            For index = 0 To scans - 1      'for each scan
                ' Queue k belongs to the k-th enabled channel in _Channels order, so
                ' _channelsEnabled must equal the number of queues.
                For chindex = 0 To _channelsEnabled - 1 'for each enabled channel

                    buffer.SetValue(queues(chindex).Dequeue, bufferIndex) 'load the queue into the buffer
                    bufferIndex += 1
                Next
            Next

            Return index
        Catch ex As Exception

            returnCode = -1
        End Try

        Return returnCode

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

    Public ReadOnly Property BurstRateDivider As List(Of Double) Implements IDevice.BurstRateDivider
        Get
            Return New List(Of Double)(_ClockDivider)
        End Get
    End Property
    Public Property NewDataMinimum() As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum
        End Get
        Set(ByVal value As Integer)
            _newDataMinimum = value
        End Set
    End Property
    Public ReadOnly Property ChannelsEnabled() As Integer
        Get

            ' Read while idle, this also stores the count in _channelsEnabled; during acquisition
            ' the decoder keeps the scan list's count.
            Dim count As Integer = 0

            For index As Integer = 0 To Channels.Count - 1
                If Channels(index).Enabled = True Then
                    count = count + 1
                End If
            Next
            If Not _acquiring Then _channelsEnabled = count
            Return count
        End Get
    End Property
    ''' <summary>
    ''' Opening the connection also refreshes the cached serial number. Any exception gives
    ''' GeneralFailure.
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
    Public Function DisConnect() As StartResultCode
        Try

            _Connection.Disconnect()
            If _Connection.IsConnected = False Then
                Return StartResultCode.Success
            Else
                Return StartResultCode.GeneralFailure
            End If
        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try
    End Function
    ''' <summary>
    ''' The order of steps matters. Ring and channel indices are reset first. Calibration, scan list
    ''' and divider commands go out before the ring is allocated, because its size depends on the
    ''' enabled count. Acquisition starts last. Any failed step or exception gives GeneralFailure.
    ''' </summary>
    Public Function Start() As StartResultCode Implements IDevice.Start
        Try
            Dim responseFound As Boolean = False
            Dim rcode As Integer

            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _currentWrapCount = 0
            _previousWrapCount = 0
            _asciData = ""
            Me.ResetChannels()
            Dim expectedSampleRate As Double
            _channelsEnabled = ChannelsEnabled
            expectedSampleRate = DeriveSampleRate(_SampleRate)
            If _Connection.IsConnected = False Then
                _Connection.Connect()
            End If
            ' Stale bytes are read and dropped, so the command replies below start from clean
            ' input.
            If CType(_Connection, IConnectionIO).Available > 0 Then
                Dim bytesRead As Integer
                Dim buffer As Byte()
                Dim numberOfBytes As Integer = CType(_Connection, IConnectionIO).Available()
                ReDim buffer(numberOfBytes - 1)
                bytesRead = CType(_Connection, IConnectionIO).Read(buffer, 0, numberOfBytes)
                Dim discardString As String
                discardString = System.Text.Encoding.ASCII.GetString(buffer)
            End If

            rcode = GetCalConstants()
            If rcode < 0 Then Return StartResultCode.GeneralFailure

            rcode = SetUpScanList()
            If rcode >= 0 Then
                _channelsEnabled = rcode
            Else
                Return StartResultCode.GeneralFailure
            End If

            rcode = SendClockDividers(_SampleRate)
            If rcode < 0 Then
                Return StartResultCode.GeneralFailure
            End If

            ' The interleaved ring holds 1,000,000 scans. With three channels that is 3,000,000
            ' Int16 values, or 6,000,000 bytes.
            Dim bufferSize As Integer = _channelsEnabled * 1000000
            ReDim _DataBuffer(bufferSize - 1)
            Thread.Sleep(100)

            _headIndex = 0
            _interleavedTailIndex = 0

            _currentWrapCount = 0
            _availableScans = 0
            Dim command As String
            ' Every command sent to the unit starts with a zero byte.
            command = Chr(0) & "S1"  'start acquisition with packet mode enabled
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            command = "S1"  'look for the return of the S1 command
            Dim echoByte(0) As Byte
            Dim returnString As String = ""
            Dim watch As New Stopwatch
            watch.Start()
            ' Bytes are read one at a time. Whenever the text so far stops being a prefix of "S1",
            ' its first bytes are dropped, so stray bytes before the echo are skipped. Without the
            ' echo within 10 seconds, Start fails.
            While responseFound = False And watch.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(5)

                If CType(_Connection, IConnectionIO).Available > 0 Then
                    Dim abyte As Integer = CType(_Connection, IConnectionIO).Read(echoByte, 0, 1)
                    returnString = returnString & System.Text.Encoding.ASCII.GetString(echoByte)

                    If returnString = command Then
                        responseFound = True
                    End If
                    For index As Integer = 0 To Len(returnString) - 1
                        If returnString.Substring(0) <> command.Substring(0, Len(returnString)) Then
                            returnString = returnString.Substring(1)
                        End If
                    Next
                End If
            End While
            If Not responseFound Then Return StartResultCode.GeneralFailure


            ' Until this is set, OnNewData decodes nothing.
            _acquiring = True
            _Running = True
            Return StartResultCode.Success
        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try

    End Function
    ''' <summary>
    ''' Sends T0, waits 100 ms and drains the reply. A connection that is not IConnectionIO throws
    ''' NotImplementedException before the flags are cleared.
    ''' </summary>
    Public Sub [Stop]() Implements IDevice.Stop
        Dim commandString As String
        commandString = Chr(0) & "T0"
        If GetType(IConnectionIO).IsAssignableFrom(_Connection.GetType) Then

            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))
            Thread.Sleep(100)
            If CType(_Connection, IConnectionIO).Available > 0 Then
                Dim bytesRead As Integer
                Dim buffer As Byte()
                Dim numberOfBytes As Integer = CType(_Connection, IConnectionIO).Available()
                ReDim buffer(numberOfBytes)
                bytesRead = CType(_Connection, IConnectionIO).Read(buffer, 0, numberOfBytes)
            End If
        Else
            Throw New NotImplementedException
        End If
        _acquiring = False
        _Running = False
    End Sub
    Protected Overridable Sub OnNewData(sender As Object, e As EventArgs)

        ' Outside acquisition the event is ignored, and the bytes stay in the connection until the
        ' next command's flush.
        If _acquiring Then  'after acquisition has begun
            Dim converted As Integer = ProcessBinaryData()
        Else

        End If
    End Sub

    Protected Overridable Sub OnGap(sender As Object, e As EventArgs)
        RaiseEvent Gap(Me, e)
    End Sub
    Private Function ResetChannels() As Integer

        Try
            _scanList.Clear()
            For Each channel In _Channels
                If TypeOf (channel) Is DI718AnalogVoltageIn Then
                    DirectCast(channel, DI718AnalogVoltageIn)._HeadIndex = 0
                    DirectCast(channel, DI718AnalogVoltageIn)._TailIndex = 0
                    DirectCast(channel, DI718AnalogVoltageIn)._CurrentWrapCount = 0
                    DirectCast(channel, DI718AnalogVoltageIn)._PreviousWrapCount = 0
                    DirectCast(channel, DI718AnalogVoltageIn)._Available = 0
                ElseIf TypeOf (channel) Is DI718Digital Then
                    DirectCast(channel, DI718Digital)._HeadIndex = 0
                    DirectCast(channel, DI718Digital)._TailIndex = 0
                    DirectCast(channel, DI718Digital)._CurrentWrapCount = 0
                    DirectCast(channel, DI718Digital)._PreviousWrapCount = 0
                    DirectCast(channel, DI718Digital)._Available = 0
                Else

                End If

            Next
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Serial-port variant that also sets _PGHFlag from the two characters after the 8-character
    ''' serial number. "00" clears the flag and anything else sets it. _PGHFlag widens the
    ''' crystal-divider search in DeriveClockDividers. This needs a UsbConnection and waits with no
    ''' time limit for 6 bytes.
    ''' </summary>
    Private Function GetSerialNumberOld() As String

        DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        DirectCast(_Connection, UsbConnection)._SerialPort.Write("" & Chr(0) & "N0")
        Dim watch As New Stopwatch
        watch.Start()
        While DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead() < 6
            Thread.Sleep(10)
        End While
        watch.Stop()
        Dim returnString As String = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
        ' A reply shorter than 12 characters, or one that fails to parse, gives an empty string.
        If Len(returnString) >= 12 Then
            Try
                Dim Index As Integer = returnString.IndexOf("N0")
                Dim pghString As String = returnString.Substring(Index + 10, 2)
                If pghString = "00" Then
                    _PGHFlag = False
                Else
                    _PGHFlag = True
                End If
                returnString = returnString.Substring(Index + 2, 8)
            Catch ex As Exception
                returnString = ""
            End Try

        Else
            returnString = ""
        End If

        Return returnString
    End Function
    ''' <summary>
    ''' Flushes pending bytes, sends N0, waits up to 10 seconds for 12 bytes, and returns the 8
    ''' characters after "N0". When those are missing, GetBytesAfterSignature returns Nothing,
    ''' GetString throws ArgumentNullException, and the exception is rethrown to the caller.
    ''' </summary>
    Private Function GetSerialNumber() As String

        Dim count As Integer
        Try
            count = CType(_Connection, IConnectionIO).Available
            If count > 0 Then
                Dim flushBuffer(count - 1) As Byte
                Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(flushBuffer, 0, count)
            End If

            Dim s As String = Chr(0) & "N0"
            Dim cbytes() As Byte = System.Text.Encoding.ASCII.GetBytes(s)
            CType(_Connection, IConnectionIO).Write(cbytes, 0, Len(s))
            Dim watch As New Stopwatch
            watch.Start()
            While CType(_Connection, IConnectionIO).Available < 12 And watch.ElapsedMilliseconds < 10000
                Thread.Sleep(10)
            End While
            watch.Stop()
            count = CType(_Connection, IConnectionIO).Available
            Dim replyBuffer(count - 1) As Byte
            Dim actuallyRead As Integer = CType(_Connection, IConnectionIO).Read(replyBuffer, 0, count)

            Dim buffer() As Byte = GetBytesAfterSignature(replyBuffer, System.Text.Encoding.ASCII.GetBytes("N0"), 0, 8)
            s = System.Text.Encoding.ASCII.GetString(buffer)
            Return s
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the length bytes that start offset bytes after the end of the first match of
    ''' signature. Returns Nothing when fewer than length bytes follow the match, or on error.
    ''' Example: in "xN012345678" with "N0", offset 0 and length 8, the match ends at index 2, and
    ''' bytes 3–10, "12345678", are copied.
    ''' </summary>
    Private Shared Function GetBytesAfterSignature(ByVal inBuffer() As Byte, ByVal signature() As Byte, ByVal offset As Integer, ByVal length As Integer) As Byte()

        Try
            Dim index As Integer = 0
            Dim charFind As Byte = signature(0)
            Dim signatureFound As Boolean = False
            Dim returnBuffer() As Byte = New Byte(length - 1) {}

            For ctr As Integer = 0 To inBuffer.Count - 1
                If charFind = inBuffer(ctr) Then
                    signatureFound = True
                    index += 1
                    If index = signature.Length Then
                        index = ctr
                        Exit For
                    End If
                    charFind = signature(index)
                Else
                    If signatureFound Then
                        ' A mismatch restarts the match, and this byte may begin it.
                        signatureFound = False
                        charFind = signature(0)
                        index = 0
                        ctr -= 1
                    End If
                End If
            Next
            index += offset + 1
            If inBuffer.Count >= index + length Then
                Buffer.BlockCopy(inBuffer, index, returnBuffer, 0, length)
            Else
                returnBuffer = Nothing
            End If
            Return returnBuffer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces _SampleRate with the rate the chosen dividers give, so later reads see the
    ''' achievable rate rather than the requested one. Returns -1 when the result is not positive,
    ''' or on error.
    ''' </summary>
    Private Function DeriveSampleRate(_DesiredSampleRate As Double) As Double
        Dim _CalculatedSampleRate As Double
        Try
            Dim ret As Integer = DeriveClockDividers(_DesiredSampleRate)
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
    ''' Reads eight calibration factors, one per analog channel. It sends E0728 and drains the
    ''' reply, then sends Y0010 and waits up to 10 seconds for at least 53 characters. Returns -1
    ''' when the reply is short or does not parse; factors parsed before the failure stay updated.
    ''' </summary>
    Private Function GetCalConstants() As Integer

        Dim count As Integer = CType(_Connection, IConnectionIO).Available
        If count > 0 Then
            Dim buffer(count - 1) As Byte
            Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, count)
        End If

        Dim s As String = Chr(0) & "E0728"
        CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(s), 0, Len(s))
        Dim watch As New Stopwatch
        watch.Start()
        While CType(_Connection, IConnectionIO).Available < 5 And watch.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(10)
        End While
        watch.Stop()

        count = CType(_Connection, IConnectionIO).Available
        If count >= 0 Then
            Dim buffer(count - 1) As Byte
            Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, count)

        End If

        s = Chr(0) & "Y0010"
        CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(s), 0, Len(s))
        watch.Start()
        While CType(_Connection, IConnectionIO).Available < 53 And watch.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(10)
        End While
        watch.Stop()
        count = CType(_Connection, IConnectionIO).Available
        If count >= 0 Then
            Dim buffer(count - 1) As Byte
            Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, count)
            s = System.Text.Encoding.ASCII.GetString(buffer)
        Else
            s = ""
        End If
        If Len(s) >= 53 Then

            Try
                Dim Index As Integer = s.IndexOf("Y0010")
                ' The 47 characters after the echo are 16 two-digit hex bytes separated by single
                ' spaces: 16 × 2 + 15 = 47.
                Dim calString As String = s.Substring(Index + 6, 47)
                Dim calTokens() As String = Split(calString)

                ' Each factor is a 16-bit little-endian word, with the high byte second, divided
                ' by 32768. Example: "00 40" gives &H4000 = 16384, a factor of 0.5.
                s = "&H" & calTokens(1) & calTokens(0)
                _CalConstant(0) = CInt(s) / 32768
                s = "&H" & calTokens(3) & calTokens(2)
                _CalConstant(1) = CInt(s) / 32768
                s = "&H" & calTokens(5) & calTokens(4)
                _CalConstant(2) = CInt(s) / 32768
                s = "&H" & calTokens(7) & calTokens(6)
                _CalConstant(3) = CInt(s) / 32768
                s = "&H" & calTokens(9) & calTokens(8)
                _CalConstant(4) = CInt(s) / 32768
                s = "&H" & calTokens(11) & calTokens(10)
                _CalConstant(5) = CInt(s) / 32768
                s = "&H" & calTokens(13) & calTokens(12)
                _CalConstant(6) = CInt(s) / 32768
                s = "&H" & calTokens(15) & calTokens(14)
                _CalConstant(7) = CInt(s) / 32768

            Catch ex As Exception
                Return -1
            End Try
        Else
            Return -1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Builds the L00 command from one four-hex-digit code per enabled channel, in _Channels order,
    ''' and fills _scanList in that same order. ProcessBinaryData maps the k-th sample of each scan
    ''' to _scanList(k), so the two orders must match. Returns the number of enabled channels, or -1
    ''' on error.
    ''' </summary>
    Private Function SetUpScanList() As Integer
        Try
            Dim count As Integer = 0
            Dim available As Integer = 0
            Dim scanlistElement As String = ""

            _scanList.Clear()
            'create the scanlist command
            Dim scanListCommand As String = Chr(0) & "L00"
            For Each channel In _Channels
                If channel.Enabled = True Then
                    _scanList.Add(channel)
                    scanlistElement = GetScanlistElement(channel)
                    If scanlistElement.Length > 0 Then
                        If scanlistElement = "-1" Then Return -1
                        scanListCommand = scanListCommand & scanlistElement
                    End If

                End If
            Next

            scanListCommand = scanListCommand & Chr(0)

            'read all unread data
            available = CType(_Connection, IConnectionIO).Available
            If available > 0 Then
                Dim buffer(available - 1) As Byte
                Dim bytesDiscarded As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, available)
            End If

            'send the scanlist command to the device
            Dim s As String = Chr(0) & scanListCommand
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(s), 0, Len(s))

            'wait for the device to return the scanlist.
            Dim watch As New Stopwatch
            watch.Start()
            ' Waits up to 10 seconds for as many bytes as the command has characters, minus two.
            ' Example: two channels give 4 + 8 + 1 = 13 characters, so it waits for 11 bytes.
            While CType(_Connection, IConnectionIO).Available < scanListCommand.Count - 2 And watch.ElapsedMilliseconds < 10000
                Thread.Sleep(10)
            End While
            watch.Stop()

            available = CType(_Connection, IConnectionIO).Available
            If available >= 0 Then

                Dim buffer(available - 1) As Byte
                Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, available)
            End If

            ' The count is sent as at least two upper-case hex digits, so 9 goes as "09".
            s = Chr(0) & "C" & _channelsEnabled.ToString("X2")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(s), 0, Len(s))

            Dim replyBytesRead As Integer
            Dim replyBuffer() As Byte
            watch.Restart()
            While CType(_Connection, IConnectionIO).Available < 3 And watch.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(10)
            End While
            watch.Stop()


            available = CType(_Connection, IConnectionIO).Available
            If available >= 0 Then
                ReDim replyBuffer(available - 1)
                replyBytesRead = CType(_Connection, IConnectionIO).Read(replyBuffer, 0, available)

            End If

            Return _scanList.Count
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Sends the sample divider in an X command and the burst divider in an M command. It waits
    ''' up to 10 seconds for a 3-byte and then a 5-byte reply and drains each. Start uses this
    ''' variant.
    ''' Returns -1 on error.
    ''' </summary>
    Private Function SendClockDividers(requestedRate As Double) As Integer
        Try

            Dim count As Integer = CType(_Connection, IConnectionIO).Available
            If count > 0 Then
                Dim buffer(count - 1) As Byte
                Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, count)
            End If

            Dim watch As New Stopwatch
            ' X2 and X4 set only a minimum width, so 300 would go as "12C" and "012C". Example:
            ' dividers 15 and 7 send "X0F" and then "M0007".
            Dim s As String = Chr(0) & "X" & CInt(_ClockDivider(0)).ToString("X2")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(s), 0, Len(s))
            watch.Start()
            While CType(_Connection, IConnectionIO).Available < 3 And watch.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(10)
            End While
            watch.Stop()
            count = CType(_Connection, IConnectionIO).Available
            If count >= 0 Then
                Dim buffer(count - 1) As Byte
                Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, count)
            End If

            s = Chr(0) & "M" & CInt(_ClockDivider(1)).ToString("X4")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(s), 0, Len(s))
            watch.Start()
            While CType(_Connection, IConnectionIO).Available < 5 And watch.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(10)
            End While
            watch.Stop()
            count = CType(_Connection, IConnectionIO).Available
            If count >= 0 Then
                Dim buffer(count - 1) As Byte
                Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, count)
            End If
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Same commands as SendClockDividers, but M goes straight to the serial port. The connection
    ''' must therefore be a UsbConnection; any other type throws InvalidCastException and this
    ''' returns -1.
    ''' </summary>
    Private Function SetCounterOnDevice(requestedRate As Double) As Integer

        Try
            Dim count As Integer = CType(_Connection, IConnectionIO).Available
            If count > 0 Then
                Dim buffer(count - 1) As Byte
                Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, count)
            End If

            Dim watch As New Stopwatch
            Dim s As String = Chr(0) & "X" & CInt(_ClockDivider(1)).ToString("X2")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(s), 0, Len(s))
            watch.Start()
            While CType(_Connection, IConnectionIO).Available < 3 And watch.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(10)
            End While
            watch.Stop()
            count = CType(_Connection, IConnectionIO).Available
            If count >= 0 Then
                Dim buffer(count - 1) As Byte
                Dim bytesRead As Integer = CType(_Connection, IConnectionIO).Read(buffer, 0, count)
                s = System.Text.Encoding.ASCII.GetString(buffer)
            Else
                s = ""
            End If

            s = Chr(0) & "M" & CInt(_ClockDivider(1)).ToString("X4")
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(s)
            watch.Restart()
            While DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And watch.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(10)
            End While
            watch.Stop()
            s = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
    Private Function ProcessBinaryData() As Integer

        Try
            Dim bytesConverted As Integer = 0       'number of bytes converted this pass on the data
            Dim index As Integer = 0               'index into byte array
            Dim localHead As Integer = _headIndex   'head of buffer.
            Dim dataArgs As New NewDataEventArgs
            Dim gapArgs As New GapEventArgs
            Dim channelNumber As Integer = 0    'channel on which the data arrived.


            If _channelsEnabled <= 0 Then
                Return 0    'should not be converting data if no channels are enabled.
            End If

            'retrieve the data from the device's input buffer. Everything available is taken.
            Dim scans As Integer = CType(_Connection, IConnectionIO).Available \ (1 * 2 * _channelsEnabled)
            Dim sampleCount As Integer = scans * _channelsEnabled
            Dim remainingbufferspace = _DataBuffer.Count - _headIndex

            ' Only whole scans are read, and leftover bytes stay in the connection for the next
            ' event. Example: three channels and 20 bytes available give 20 \ 6 = 3 scans, so 18
            ' bytes are read and 2 are left. sampleCount counts samples, not bytes.
            If scans >= 1 Then
                SyncLock Me

                    REM Error goes undetected for N scan calls and then N-1 scan call in a run. The following covers that case 
                    REM Empty the Usb buffer
                    REM 2 bytes per channel in the scan
                    Dim buffer(2 * sampleCount - 1) As Byte
                    CType(_Connection, IConnectionIO).Read(buffer, 0, 2 * sampleCount)
                    index = 2 * (sampleCount - 1)

                    ' Each sample is two bytes. For an analog channel, bits 1–7 of the first byte
                    ' become bits 0–6 of the raw value, and bits 1–7 of the second byte become
                    ' bits 7–13, so the raw value runs 0 to 16383. The stored value is 8192 minus
                    ' the raw value, scaled by the channel's calibration factor. Example: bytes
                    ' &H41 and &H03 give 32 Or 128 = 160, and 8192 − 160 = 8032 before scaling.
                    For pos As Integer = 0 To index Step 2
                        ' Bit 0 of the first byte marks the scan position. It must be 0 on the
                        ' first sample of a scan and 1 on every other sample, and any mismatch
                        ' raises Gap with the interleaved buffer index. The check assumes
                        ' _headIndex sits on a scan boundary; this holds because the ring is
                        ' allocated as a whole number of scans. Gap handlers run while the
                        ' SyncLock on Me is held.
                        If localHead Mod _channelsEnabled = 0 Then
                            If buffer(pos) Mod 2 = 1 Then
                                gapArgs.Position = localHead
                                RaiseEvent Gap(Me, gapArgs)
                            End If

                        Else
                            If buffer(pos) Mod 2 = 0 Then
                                gapArgs.Position = localHead
                                RaiseEvent Gap(Me, gapArgs)
                            End If
                        End If

                        REM     frame EC SP ID AT MX MX AN DN
                        REM     00  01 00 01 10 3E 3E 0F 0F  this is for scan of 1 channel pair
                        REM     01  01 00 01 11 3F 3F 1F  1F
                        REM     02  01 00 01 00 00 00 0F 0F
                        REM     03  01 00 01 01 01 01 1F 1F
                        channelNumber = _scanList(localHead Mod _channelsEnabled).Number

                        'analog voltage input
                        If TypeOf (_Channels(channelNumber)) Is DI718AnalogVoltageIn Then
                            'get the channel from the channel list
                            Dim channel As DI718AnalogVoltageIn = _Channels(channelNumber)
                            '(buffer[pos]>>1) get locations 1 2 3 4 5 6 7 and in the end, put 1 in location 0
                            '((buffer[pos+1] & 0xfe) << 6) extract 4 bits from that, and in the end put them in locations 6 5 4 3

                            'put the converted data into the ring buffer
                            _DataBuffer(localHead) = CType(CType((CType((8192 - ((CType(((buffer(pos + 1) And &HFE) << 6), Int16) Or CType(((buffer(pos) And &HFE) >> 1), Int16)))), Int16) * _CalConstant(channelNumber)), Single), Int16)

                            'put the converted data into the channel buffer
                            channel._ChannelBuffer(localHead \ _channelsEnabled) = _DataBuffer(localHead)

                            'increment the head index
                            Dim newHead As Integer = localHead \ _channelsEnabled + 1

                            ' localHead \ _channelsEnabled is the scan number, so each channel
                            ' buffer holds one entry per scan. Its head wraps at 1,000,000, which
                            ' is the ring's capacity in scans.
                            If newHead >= 1000000 Then
                                newHead = 0
                            End If

                            channel._HeadIndex = newHead

                            'if head equals tail - need to update the channel lists tail pointer
                            'this is a data overrun situation and the oldest data is overwritten in the channel list.
                            'we want to alert the application that data is being overwritten by changing the channels tail index.

                            If channel._TailIndex = channel._HeadIndex Then
                                channel._TailIndex += 1
                                If channel._TailIndex >= channel._ChannelBuffer.Length Then
                                    channel._TailIndex = 0
                                End If
                            End If
                            localHead = System.Threading.Interlocked.Increment(localHead)
                            If localHead >= _DataBuffer.Length Then
                                localHead = 0
                                ' Every channel gets the same wrap count, so each can tell how far
                                ' its reader has fallen behind.
                                _currentWrapCount = System.Threading.Interlocked.Increment(_currentWrapCount)
                                ch0._CurrentWrapCount = _currentWrapCount
                                ch1._CurrentWrapCount = _currentWrapCount
                                ch2._CurrentWrapCount = _currentWrapCount
                                ch3._CurrentWrapCount = _currentWrapCount
                                ch4._CurrentWrapCount = _currentWrapCount
                                ch5._CurrentWrapCount = _currentWrapCount
                                ch6._CurrentWrapCount = _currentWrapCount
                                ch7._CurrentWrapCount = _currentWrapCount
                                ch8._CurrentWrapCount = _currentWrapCount
                            End If

                        ElseIf TypeOf (_Channels(channelNumber)) Is DI718Digital Then
                            Dim channel As DI718Digital = _Channels(channelNumber)
                            ' Bits 1–7 of the second byte stay in place, and bit 7 of the first
                            ' byte becomes bit 0. Example: &HA4 and &H80 give &HA5.
                            _DataBuffer(localHead) = (buffer(pos + 1) And &HFE) Or ((buffer(pos) And &H80) >> 7)

                            'put the converted data into the channel buffer
                            channel._ChannelBuffer(localHead \ _channelsEnabled) = _DataBuffer(localHead)

                            'increment the head index
                            Dim newHead As Integer = localHead \ _channelsEnabled + 1

                            If newHead >= 1000000 Then
                                newHead = 0
                            End If
                            channel._HeadIndex = newHead

                            'if head equals tail - need to update the channel lists tail pointer
                            'this is a data overrun situation and the oldest data is overwritten in the channel list.
                            'we want to alert the application that data is being overwritten by changing the channels tail index.

                            If channel._TailIndex = channel._HeadIndex Then
                                channel._TailIndex += 1
                                If channel._TailIndex >= channel._ChannelBuffer.Length Then
                                    channel._TailIndex = 0
                                End If
                            End If

                            localHead = System.Threading.Interlocked.Increment(localHead)
                            If localHead >= _DataBuffer.Length Then
                                localHead = 0
                                _currentWrapCount = System.Threading.Interlocked.Increment(_currentWrapCount)
                                ch0._CurrentWrapCount = _currentWrapCount
                                ch1._CurrentWrapCount = _currentWrapCount
                                ch2._CurrentWrapCount = _currentWrapCount
                                ch3._CurrentWrapCount = _currentWrapCount
                                ch4._CurrentWrapCount = _currentWrapCount
                                ch5._CurrentWrapCount = _currentWrapCount
                                ch6._CurrentWrapCount = _currentWrapCount
                                ch7._CurrentWrapCount = _currentWrapCount
                                ch8._CurrentWrapCount = _currentWrapCount
                            End If
                        Else
                            Throw New NotSupportedException
                        End If

                    Next

                    _headIndex = localHead  'now that the convert is completed, _head is updated with the completed localhead value (The _headIndex is also used by the application)
                    'increment the tail if it = head.
                    If _headIndex = _interleavedTailIndex Then
                        _interleavedTailIndex += _channelsEnabled
                        If _interleavedTailIndex >= _DataBuffer.Length Then
                            _interleavedTailIndex = 0
                        End If
                    End If
                End SyncLock
                'calculate the number of scans available and notify the app if > _newDataMinimum
                SyncLock Me
                    _availableScans = CalculateAvailableScans()
                End SyncLock
                ' NewData is raised outside the lock, and only when the available count reaches
                ' _newDataMinimum. With the default of 0, every pass that decodes a scan raises
                ' it.
                If _availableScans >= _newDataMinimum Then
                    dataArgs.ChannelsEnabled = _channelsEnabled
                    dataArgs.Scans = _availableScans
                    RaiseEvent NewData(Me, dataArgs)
                End If
                ' The return value counts samples, not bytes.
                Return sampleCount

            Else       'there is no data to convert
                Return 0
            End If

        Catch e As Exception

            ' Any exception ends the pass here without advancing _headIndex, including an
            ' OverflowException when a scaled value falls outside the Int16 range. The bytes
            ' already taken from the connection are not read again.
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Counts unread scans in the interleaved ring from head, tail and the two wrap counts. Callers
    ''' hold SyncLock Me, so head and tail come from the same decoding pass. Returns -1 when the
    ''' previous wrap count is ahead of the current one, or on error.
    ''' </summary>
    Private Function CalculateAvailableScans() As Integer

        Try

            If _channelsEnabled = 0 Then
                Return 0
            End If

            If _channelsEnabled < 0 Then
                Return -1
            End If

            Select Case _previousWrapCount
                Case _currentWrapCount

                    ' Same wrap. Example: head 30, tail 6 and three channels give (30 − 6) \ 3 = 8
                    ' scans.
                    Dim iscans As Integer = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                    If iscans < 0 Then
                        iscans = 0
                    End If
                    Return iscans

                ' When the reader is more than one wrap behind, the whole ring of 1,000,000 scans
                ' is reported.
                Case Is < _currentWrapCount - 1

                    Dim iscans As Integer = 1000000

                    If iscans < 0 Then
                        iscans = 0
                    End If
                    Return iscans

                Case Is < _currentWrapCount
                    'the host is one behind
                    If _headIndex >= _interleavedTailIndex Then

                        Return 1000000

                    Else

                        ' One wrap behind with head below tail. Example: tail 30, head 6 and three
                        ' channels give 1,000,000 − 8 = 999,992 scans.
                        Dim iscans As Integer = 1000000 - (_interleavedTailIndex - _headIndex) \ _channelsEnabled

                        If iscans < 0 Then
                            iscans = 0
                        End If
                        Return iscans
                    End If
            End Select

            Return -1

        Catch e As Exception
            Dim serror As String = e.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Tries each crystal divider and, for each one, the instruction-rate divider that brings the
    ''' rate closest to the request, where rate = base / ((channels + storage + IRateDiv) ×
    ''' (CrystalDiv + 1)). Example: 100 per second, two channels, no storage, starting at 13.
    ''' Divider 13 gives IRateDiv 8 and about 102.86, divider 14 gives 8 and 96, and divider 15
    ''' gives 7 and exactly 100, so the search stops at 15 and 7. Returns -1 for a negative rate or
    ''' when no channels are enabled. A rate of 0 makes the quotient infinite, the Integer
    ''' assignment throws, and the result is also -1.
    ''' </summary>
    Private Function DeriveClockDividers(requestedRate As Double) As Integer
        Try
            'Exceptional cases first
            If requestedRate < 0 Or _channelsEnabled < 1 Then Return -1
            Dim CrystalDiv As Integer
            Dim IRateDiv As Integer
            Dim firstEstimate As Double
            Dim calculatedSampleRate As Double
            Dim SampleRateDifference As Double
            Dim AllowedError As Double
            Dim MinDiff As Double
            Dim Best_CrystalDiv As Integer
            Dim Best_IRateDiv As Integer
            Dim Best_SampleRate As Double
            Dim Calc_SampleRate As Double  'The final answer
            'Initialisation
            CrystalDiv = 0
            IRateDiv = 0
            firstEstimate = 0
            calculatedSampleRate = 0
            SampleRateDifference = 0
            MinDiff = _BaseClockFrequency
            AllowedError = 0
            Best_CrystalDiv = 0
            Best_IRateDiv = 0
            Best_SampleRate = 0
            ' This is an initial calculation of Instruction rate divider. I think, that it is
            ' essentially, calculating the maximum possible instruction rate divider, with
            ' the assumption that the crystal divider is at its best value, zero
            firstEstimate = _BaseClockFrequency / requestedRate / (_channelsEnabled + _StorageEnabled + IRateDiv) - 1

            ' The search starts at crystal divider 0 when _PGHFlag is set or the first estimate is
            ' below 13; otherwise it starts at 13.
            If _PGHFlag Or firstEstimate < 13 Then   'DI 4000 or low end devices PG-HR
                'Determine at which crystal divider, is the instruction rate the closest to integer
                'Basically, you want calculatedSampleRate to be as close to an integer as possible.
                For CrystalDiv = 0 To 255 Step 1
                    ' This IRateDiv is one less than what you really need.
                    'for example if you need a divider of 10, this is 9. It is compensated
                    'in the very next step
                    ' By the calculation you see here, you incorporate both the complement((channelsEnabled + CrystalDiv)),
                    'as well as the limitations of the instruction rate divider(0-32,767)
                    'So, this below statement, is for if you desire a very low sample rate, the value of the divider does not
                    'end up exceeding 32767.
                    IRateDiv = _BaseClockFrequency / requestedRate / (CrystalDiv + 1) - (_channelsEnabled + _StorageEnabled)
                    'In the event you have a maximum limitation of 32,767
                    If IRateDiv > 32767 Then
                        ' Assigning the Double to Integer rounds to the nearest whole number
                        ' before this cap, so the value sent is at most 32767.
                        IRateDiv = 32767
                    End If
                    ' This time, the IRate + 1 divider is finally used to calculate the expected sampling rate
                    calculatedSampleRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + IRateDiv) * (CrystalDiv + 1))
                    SampleRateDifference = Math.Abs(calculatedSampleRate - requestedRate)

                    ' The strict comparison keeps the smallest crystal divider among equal
                    ' differences.
                    If (SampleRateDifference < MinDiff) Then
                        MinDiff = SampleRateDifference
                        Best_IRateDiv = IRateDiv
                        Best_CrystalDiv = CrystalDiv
                    End If
                    'in the event that the desired sample rate is met exactly, exit the loop
                    If MinDiff = 0 Then
                        Exit For
                    End If
                Next
            Else    'high end devices  DI POP-HR
                For CrystalDiv = 13 To 255 Step 1
                    'Determine the quotient. By the choice of loop below, the instruction rate divider will not
                    'be violated/exceed if you swing at the wrong crystal divider. That is, products divided will be less than 32767
                    ' This IRateDiv is one less than what you really need.
                    'for example if you need a divider of 10, this is 9. It is compensated
                    'in the very next step
                    ' By the calculation you see here, you incorporate both the complement((channelsEnabled + CrystalDiv)),
                    'as well as the limitations of the instruction rate divider(0-32,767)
                    IRateDiv = _BaseClockFrequency / requestedRate / (CrystalDiv + 1) - (_channelsEnabled + _StorageEnabled)
                    'In the event you have a maximum limitation of 32,767
                    If IRateDiv > 32767 Then
                        IRateDiv = 32767
                    End If
                    ' This time, the IRate + 1 divider is finally used to calculate the expected sampling rate
                    calculatedSampleRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + IRateDiv) * (CrystalDiv + 1))
                    'We want to minimize the difference between the actual expected and the calculated sample rate.
                    SampleRateDifference = Math.Abs(calculatedSampleRate - requestedRate)

                    If SampleRateDifference < MinDiff Then
                        MinDiff = SampleRateDifference
                        Best_IRateDiv = IRateDiv
                        Best_CrystalDiv = CrystalDiv
                    End If
                    'in the event that the desired sample rate is met exactly, exit the loop
                    If MinDiff = 0 Then
                        Exit For
                    End If
                Next
            End If
            'Assigment of OldClockdivider
            _ClockDivider(0) = Best_CrystalDiv
            ' SendClockDividers sends these values. If the search throws first, they keep their
            ' previous values.
            _ClockDivider(1) = Best_IRateDiv

            Return 0
        Catch E As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' The code is &amp;HF000 for differential or &amp;HE000 otherwise, with the gain index shifted
    ''' into bits 8–11 and the channel number in the low byte. Example: differential, gain index 2
    ''' and channel 3 give "F203". The digital channel always gets "F010". Any other channel type,
    ''' or an exception, gives an empty string, which adds nothing to the command.
    ''' </summary>
    Private Function GetScanlistElement(_channel As IChannel) As String

        Try
            Dim channelCode As Integer = 0

            If TypeOf (_channel) Is DI718AnalogVoltageIn Then
                Dim diChannel As DI718AnalogVoltageIn = _channel
                If diChannel.InputConfiguration = InputConfiguration.Differential Then
                    channelCode = &HF000
                Else
                    channelCode = &HE000
                End If
                ' The gain index must be 0–15 to stay inside bits 8–11.
                channelCode = channelCode Or (diChannel._GainIndex << 8)
                channelCode = channelCode Or diChannel.Number
            ElseIf TypeOf (_channel) Is DI718Digital Then  ' The concept here is that, if the channel is digital, you return this value. For a digital channel
                'like CH8, the x and y are different, while others are same.
                channelCode = &HF000 Or &H10
            Else
                Return ""
            End If
            Return channelCode.ToString("X4")
        Catch ex As Exception
            Return ""
        End Try

    End Function
End Class
End Namespace
