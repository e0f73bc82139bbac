' Drives a twelve-channel acquisition device over a USB connection and turns its binary sample
' stream into per-channel ring buffers. The constructor fixes the channel layout. Start then
' resets every index, programs the scan list and sample-rate divider with ASCII commands, computes
' per-channel slopes and waits for the device to echo its start command. After that, each NewData
' notification from the connection runs ProcessBinaryData, which decodes whole scans into the
' interleaved buffer and into each input channel's buffer under SyncLock Me, advances the head,
' tail and wrap counters, and raises NewData once enough scans are waiting. GetInterleavedData
' reads each enabled input and re-interleaves its values, and Stop clears the acquisition flags
' before it writes its command.
Option Explicit On
Imports Pribero.Channels

Namespace Devices

    Public Class DI149
        Implements IDevice

        Friend Const ModelName As String = "DI-149"
        ''' <summary>
        ''' Twelve slots, indices 0 to 11. Each slot index equals the _Number the constructor gives
        ''' that channel, and ProcessBinaryData relies on this when it looks a channel up as
        ''' _Channels(channel.Number).
        ''' </summary>
        Private _Channels As IChannel() = New IChannel(11) {}
        Private _SampleRate As Double
        Private _Description As String
        Private _Running As Boolean
        ''' <summary>
        ''' Both the constructor and the Connection setter attach OnNewData to this object's NewData
        ''' event, so incoming bytes reach ProcessBinaryData only through that handler.
        ''' </summary>
        Public WithEvents _Connection As Connections.UsbConnection
        Friend _commandBuffer() As Byte
        ''' <summary>
        ''' Gate for OnNewData and for the SerialNumber query. Start sets it only after the start
        ''' echo arrives, and Stop clears it before anything else.
        ''' </summary>
        Private _acquiring As Boolean = False
        ''' <summary>
        ''' Interleaved ring of decoded samples, sized in Start to _channelsEnabled × 1,000,000. The
        ''' sample at position p belongs to scan-list slot p Mod _channelsEnabled and to scan p \
        ''' _channelsEnabled.
        ''' </summary>
        Private _DataBuffer() As Short
        ''' <summary>
        ''' Number of inputs in the scan list, which is the number of samples per scan. It divides
        ''' every position calculation; at zero, ProcessBinaryData exits at once and
        ''' CalculateAvailableScans returns 0.
        ''' </summary>
        Friend _channelsEnabled As Integer = 0
        Private _rateDivider As Integer = 0
        ''' <summary>
        ''' Next write position in _DataBuffer. ProcessBinaryData works on a local copy and stores
        ''' it back only after a whole batch of scans is decoded.
        ''' </summary>
        Private _headIndex As Integer = 0
        ''' <summary>
        ''' Oldest unread position in _DataBuffer. It moves forward one step when the head lands on
        ''' it, so a full ring drops its oldest sample.
        ''' </summary>
        Friend _interleavedTailIndex As Integer = 0
        ''' <summary>
        ''' Counts how many times the write position has wrapped to 0. It is also copied into
        ''' channels 0 through 10 on each wrap.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        ''' <summary>
        ''' Compared with _currentWrapCount in CalculateAvailableScans to tell whether the head has
        ''' lapped the tail. In this class only Start sets it, to 0.
        ''' </summary>
        Friend _previousWrapCount As Integer = 0
        Private _availableScans As Integer = 0
        ''' <summary>
        ''' Threshold for raising NewData. With 0, every batch that decodes at least one scan raises
        ''' the event.
        ''' </summary>
        Private _newDataMinimum As Integer = 0
        ''' <summary>
        ''' Enabled inputs in the order their slist commands were sent. The device sends samples in
        ''' this order, so slot k of every scan belongs to _scanList(k).
        ''' </summary>
        Private _scanList As New List(Of IChannel)
        ''' <summary>
        ''' Sized to the full channel count by CalculateCalConstants; no values are stored in it in
        ''' this class.
        ''' </summary>
        Private _gainList() As Double
        Private _offsetList() As Double
        Private _Dataqueue As Queue
        ''' <summary>
        ''' Text left over from the previous ProcessAscData call that had no terminating CR yet.
        ''' </summary>
        Private _asciData As String = ""
        ''' <summary>
        ''' Set to 750000 in the constructor. Start and DeriveSampleRate use the literal 750000
        ''' rather than reading this field.
        ''' </summary>
        Private _BaseClockFrequency As Double
        ''' <summary>
        ''' Holds the single divider 7500 from the constructor. 750000 / 7500 = 100, which matches
        ''' the default sample rate.
        ''' </summary>
        Private _ClockDivider As List(Of Double)
        ''' <summary>
        ''' Typed references to the same objects held in _Channels. ProcessBinaryData uses them to
        ''' push the shared wrap count into each input without a cast.
        ''' </summary>
        Private ch0 As DI149AnalogVoltageIn
        Private ch1 As DI149AnalogVoltageIn
        Private ch2 As DI149AnalogVoltageIn
        Private ch3 As DI149AnalogVoltageIn
        Private ch4 As DI149AnalogVoltageIn
        Private ch5 As DI149AnalogVoltageIn
        Private ch6 As DI149AnalogVoltageIn
        Private ch7 As DI149AnalogVoltageIn
        Private ch8 As DI149DigitalIn
        Private ch9 As DI149FrequencyIn
        Private ch10 As DI149CounterIn
        Private ch11 As DI149DigitalOut
        ''' <summary>
        ''' Cached result of GetSerialNumber; an empty string means it has not been read
        ''' successfully.
        ''' </summary>
        Private _serialNumber As String
        ''' <summary>
        ''' Creates the connection, passing this type, and hooks its data event before building the
        ''' channels. Because of that, the channel array must be filled before the connection can
        ''' deliver data that gets decoded; OnNewData still ignores everything until Start sets
        ''' _acquiring.
        ''' </summary>
        Public Sub New()
            _Connection = New Connections.UsbConnection(GetType(DI149))
            AddHandler _Connection.NewData, AddressOf Me.OnNewData

            ' create 12 channels
            Array.Clear(_Channels, 0, _Channels.Count)

            ' create channels with specific types then create entries in the channel array
            ch0 = New DI149AnalogVoltageIn(Me)
            ' Number must equal the array slot, because the scan-list code and the decoder use
            ' Number as the index into _Channels.
            ch0._Number = 0
            _Channels(0) = ch0
            ch1 = New DI149AnalogVoltageIn(Me)
            ch1._Number = 1
            _Channels(1) = ch1
            ch2 = New DI149AnalogVoltageIn(Me)
            ch2._Number = 2
            _Channels(2) = ch2
            ch3 = New DI149AnalogVoltageIn(Me)
            ch3._Number = 3
            _Channels(3) = ch3
            ch4 = New DI149AnalogVoltageIn(Me)
            ch4._Number = 4
            _Channels(4) = ch4
            ch5 = New DI149AnalogVoltageIn(Me)
            ch5._Number = 5
            _Channels(5) = ch5
            ch6 = New DI149AnalogVoltageIn(Me)
            ch6._Number = 6
            _Channels(6) = ch6
            ch7 = New DI149AnalogVoltageIn(Me)
            ch7._Number = 7
            _Channels(7) = ch7
            ch8 = New DI149DigitalIn(Me)
            ch8._Number = 8
            _Channels(8) = ch8
            ch9 = New DI149FrequencyIn(Me)
            ch9._Number = 9
            _Channels(9) = ch9
            ch10 = New DI149CounterIn(Me)
            ch10._Number = 10
            _Channels(10) = ch10
            ch11 = New DI149DigitalOut(Me)
            ch11._number = 11
            _Channels(11) = ch11

            ' set default parameters
            _SampleRate = 100
            ' Defaults: 100 samples per second, not running and no data minimum. The clock values
            ' below give the same 100 through 750000 / 7500.
            _Description = ""
            _Running = False

            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0

            _BaseClockFrequency = 750000
            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(7500)

            _serialNumber = ""

        End Sub

#Region " General Device Properties "


        ''' <summary>
        ''' Returns a new list on each call, so changes to the list leave _Channels alone, while the
        ''' channel objects in it are the live ones. Start and GetInterleavedData both go through
        ''' this property.
        ''' </summary>
        Public ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
            Get
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
            Get
                Return (_Running)
            End Get
        End Property

        Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
            Get
                Return _BaseClockFrequency
            End Get
        End Property

        ''' <summary>
        ''' Returns a copy, so callers cannot change the stored divider list.
        ''' </summary>
        Public ReadOnly Property BurstRateDivider As List(Of Double) Implements IDevice.BurstRateDivider
            Get
                Return New List(Of Double)(_ClockDivider)
            End Get
        End Property

        ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
            Get
                ' The serial number is queried once and cached. An empty result is queried again
                ' on the next read, but not while the device streams.
                If _serialNumber = "" And Not _acquiring Then
                    ' GetSerialNumber discards the serial input buffer, so querying during
                    ' streaming would throw away sample bytes. That is why the query is skipped
                    ' while _acquiring is set.
                    _serialNumber = GetSerialNumber()
                Else
                End If
                Return _serialNumber
            End Get
        End Property

        ''' <summary>
        ''' The setter attaches OnNewData to the new connection, so data from it is decoded as soon
        ''' as acquisition is running.
        ''' </summary>
        Public Property Connection As Connections.IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(value As Connections.IConnection)
                _Connection = value
                AddHandler _Connection.NewData, AddressOf Me.OnNewData
            End Set
        End Property

#End Region

#Region " Basic Acquisition Properties "

        ''' <summary>
        ''' Compared with the available scan count after each decoded batch; raising it makes
        ''' NewData fire less often, with more scans each time.
        ''' </summary>
        Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
            Get
                Return _newDataMinimum
            End Get
            Set(value As Integer)
                _newDataMinimum = value
            End Set
        End Property

        ''' <summary>
        ''' Takes the same lock as the decode step in ProcessBinaryData, so head, tail and wrap
        ''' count are read as one consistent set.
        ''' </summary>
        Public ReadOnly Property NumberOfScansAvailable As Integer
            Get
                SyncLock Me
                    Return (CalculateAvailableScans())
                End SyncLock
            End Get
        End Property
#End Region

        Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements IDevice.ChangeChannelType
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Opens the connection and reads the serial number straight away, while _acquiring is
        ''' still false. It reports Success only if the connection then says it is connected; any
        ''' exception becomes GeneralFailure.
        ''' </summary>
        Public Function Connect() As StartResultCode
            Try
                _Connection.Connect()
                _serialNumber = GetSerialNumber()
                If _Connection.IsConnected = True Then
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try

        End Function

        ''' <summary>
        ''' Mirrors Connect: Success only if the connection reports it is no longer connected, and
        ''' GeneralFailure if it is still connected or an exception occurs.
        ''' </summary>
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
        ''' Order matters here. Indices are cleared, then the scan list, rate divider and mode are
        ''' sent with a pause and a drain after each command. The ring buffer is sized from the
        ''' final _channelsEnabled, indices are zeroed again, and only then is start sent.
        ''' Acquisition flags are set last, so OnNewData ignores every byte that arrives before the
        ''' echo.
        ''' </summary>
        Public Function Start() As StartResultCode Implements IDevice.Start
            Dim checkmark As Boolean = False
            Dim responseTimer As Stopwatch
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _previousWrapCount = 0
            _currentWrapCount = 0
            _asciData = ""

            ' Zeroes the ring indices and wrap counts of every input channel so the new run starts
            ' with empty per-channel buffers.
            ResetChannels()
            Dim cmdString As String
            Dim enabledCount As Integer

            ' Besides the rate, this recounts _channelsEnabled over all twelve channels, the
            ' output included. The scan-list count replaces it just below only when at least one
            ' input is enabled.
            Dim daqReturnRate As Double = DeriveSampleRate(_SampleRate)

            ' Connects on demand, so Start also works without a prior Connect call.
            If _Connection.IsConnected = False Then
                _Connection.Connect()
            Else
                ' do nothing
            End If

            ' Sends one slist command per enabled input and returns how many inputs are in the
            ' scan list.
            enabledCount = SetUpScanList()
            If enabledCount > 0 Then
                _channelsEnabled = enabledCount
            Else
            End If

            ' set sample rate
            _rateDivider = CInt(750000 / Channels(0).SampleRate)
            ' The divider computed just above comes from channel 0's SampleRate, not from
            ' _SampleRate. For example, 100 gives 750000 / 100 = 7500, so the device receives
            ' "srate 7500" followed by CR.
            cmdString = "srate " & CStr(_rateDivider) & vbCr
            Dim cmdBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(cmdString)
            ' The ASCII encoding uses one byte per character, so the string length equals the byte
            ' count being written.
            _Connection.Write(cmdBytes, 0, Len(cmdString))
            ' The pause lets the device reply. The reply is then read and discarded so it does not
            ' stay buffered ahead of later responses and sample data.
            System.Threading.Thread.Sleep(100)

            If _Connection.Available > 0 Then
                Dim dataLength As Integer = _Connection.Available
                Dim dataIn(dataLength - 1) As Byte
                Dim rxBytes As Integer = _Connection.Read(dataIn, 0, dataLength)
                Dim dataReceived As String = System.Text.Encoding.ASCII.GetString(dataIn)
            Else
                'do nothing
            End If
            ' define data buffer
            enabledCount = _channelsEnabled * 1000000
            ' One million samples per input. For example, 3 inputs give 3,000,000 shorts, and each
            ' channel's part matches the 1,000,000 wrap limit used in ProcessBinaryData and
            ' CalculateAvailableScans.
            ReDim _DataBuffer(enabledCount - 1)

            System.Threading.Thread.Sleep(100)

            ' Sets the counts-to-units slope on each analog and frequency channel in the scan list
            ' before any sample is decoded.
            enabledCount = CalculateCalConstants(_scanList)


            ' calibration factors here

            If _Connection.Available > 0 Then
                Dim dataLength As Integer = _Connection.Available
                Dim dataIn(dataLength - 1) As Byte
                Dim rxBytes As Integer = _Connection.Read(dataIn, 0, dataLength)
                Dim dataReceived As String = System.Text.Encoding.ASCII.GetString(dataIn)
            Else
                'do nothing
            End If
            ' Sent before start. Once streaming begins, the incoming bytes are decoded only by
            ' ProcessBinaryData, two bytes per sample.
            cmdString = "bin" & vbCr
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
            System.Threading.Thread.Sleep(100)
            If _Connection.Available > 0 Then
                Dim dataLength As Integer = _Connection.Available
                Dim dataIn(dataLength - 1) As Byte
                Dim rxBytes As Integer = _Connection.Read(dataIn, 0, dataLength)
                Dim dataReceived As String = System.Text.Encoding.ASCII.GetString(dataIn)
            Else
                'do nothing
            End If
            ' Zeroed right before start so the first streamed sample lands at position 0, which is
            ' slot 0 of scan 0.
            _headIndex = 0
            _interleavedTailIndex = 0
            _currentWrapCount = 0
            _availableScans = 0

            ' start data
            cmdString = "start" & vbCr
            ' Whole command, CR included. The echo loop below compares against this same string,
            ' so both must stay identical.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
            Dim charByte(0) As Byte
            'next receive data
            Dim daqReturn As String = ""
            responseTimer = New Stopwatch
            responseTimer.Start()
            ' Bytes are read one at a time until the device echoes exactly "start" plus CR.
            ' Whenever the text so far stops being a prefix of the command, its first bytes are
            ' dropped until it is one again. For example, a stray "x" is dropped before "s" starts
            ' a fresh match, and a stray "s" before the echo leaves the echo's "s". With no echo
            ' within 10 s, Start fails.
            While checkmark = False And responseTimer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(5)
                If _Connection.Available > 0 Then
                    Dim totalbytes As Integer = _Connection.Read(charByte, 0, 1)
                    daqReturn += System.Text.Encoding.ASCII.GetString(charByte)
                    ' The trimming below keeps daqReturn no longer than cmdString, so the
                    ' Substring on cmdString never goes out of range.
                    If daqReturn = cmdString Then checkmark = True
                    For index As Integer = 0 To Len(daqReturn) - 1

                        ' The loop bound is fixed on entry, so one pass can drop several leading
                        ' characters. For example, "stx" becomes "tx", then "x", then "" because
                        ' none of them starts "start".
                        If daqReturn.Substring(0) <> cmdString.Substring(0, Len(daqReturn)) Then daqReturn = daqReturn.Substring(1)
                    Next
                Else

                End If
            End While
            ' On timeout the flags stay false, so OnNewData keeps ignoring any bytes that arrive
            ' later.
            If checkmark = False Then Return StartResultCode.GeneralFailure

            ' From here on, each data notification from the connection is decoded.
            _acquiring = True
            _Running = True
            Return StartResultCode.Success
        End Function

        ''' <summary>
        ''' Clears both flags first so OnNewData stops decoding before the command goes out. After
        ''' 100 ms any pending bytes are read and dropped.
        ''' </summary>
        Public Sub [Stop]() Implements IDevice.Stop
            _acquiring = False
            _Running = False
            ' Written as raw ASCII. Unlike the commands in Start, it carries a leading NUL
            ' character and no CR.
            Dim cmdString As String = Chr(0) & "S0"
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
            System.Threading.Thread.Sleep(100)
            If _Connection.Available > 0 Then
                Dim dataLength As Integer = _Connection.Available
                Dim dataIn(dataLength) As Byte
                _Connection.Read(dataIn, 0, dataLength)
            Else
                'do nothing
            End If
        End Sub

        ''' <summary>
        ''' Goes through the inputs in channel-array order, which is also scan-list order, and
        ''' copies scans values from each enabled input into a queue. It then writes them scan by
        ''' scan from offset: with inputs A and B and scans = 3, the buffer gets A0 B0 A1 B1 A2 B2.
        ''' It returns -1 if any channel has fewer scans or if any exception occurs.
        ''' </summary>
        Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData

            Try


                Dim returnScans As Integer = scans
                Dim scanStart As Integer = 0
                Dim scansAvailable As Integer = 0
                Dim scanCounter As Integer = 0
                Dim scanEnd As Integer = 0
                Dim bufferPosition As Integer = offset
                Dim bytesConverted As Integer = 0
                Dim channelcounter As Integer = 0
                Dim Dataqueues As New List(Of Queue(Of Short))
                ' Channels is rebuilt from _Channels on each call; only input types are read, so
                ' the digital output is skipped.
                For Each channel In Channels
                    ' loop thru all enabled channels
                    If GetType(IIn).IsAssignableFrom(channel.GetType) Then 'Kludgy
                        If channel.Enabled = True Then
                            'Pull in data from channels; 10 s with no new scan gives -1
                            scansAvailable = WaitForScans(CType(channel, IIn), scans, scansAvailable)
                            ' Gives up on the first short channel, so no data is written to buffer
                            ' unless every channel can supply the full count.
                            If scansAvailable < scans Then Return -1
                            Dim channelData(scans) As Short
                            CType(channel, IIn).GetData(Of Short)(channelData, 0, scans)
                            Dim tempQueue As New Queue(Of Short)(channelData)
                            Dataqueues.Add(tempQueue)
                        End If
                    End If
                Next
                ' The inner loop runs _channelsEnabled times and indexes Dataqueues by position,
                ' so it relies on that count matching the number of queues filled above.
                For scanCounter = 0 To scans - 1
                    For channelcounter = 0 To _channelsEnabled - 1
                        ' Values go in through Array.SetValue. A T that cannot accept a Short
                        ' value throws here, and the method returns -1.
                        buffer.SetValue(Dataqueues(channelcounter).Dequeue, bufferPosition)
                        bufferPosition += 1
                    Next
                Next


                ' After a completed For loop the counter is one past its end, so this returns
                ' scans; with scans = 0 the loop never runs and 0 is returned.
                Return scanCounter
            Catch ex As Exception
                Return -1

            End Try
        End Function

        ''' <summary>
        ''' Raised by ProcessBinaryData and ProcessAscData when the available scans reach
        ''' NewDataMinimum, carrying the enabled-channel count and the scan count.
        ''' </summary>
        Public Event NewData As NewDataEventHandler Implements IDevice.NewData

        ''' <summary>
        ''' Raised when a sample's sync bit does not match its slot, when an ASCII line is not data,
        ''' and through OnGap.
        ''' </summary>
        Public Event Gap As GapEventHandler Implements IDevice.Gap

        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                Throw New NotImplementedException
            End Set
        End Property

        ''' <summary>
        ''' Notifications that arrive before Start completes, or after Stop, are ignored, so the
        ''' buffers are never touched outside a run.
        ''' </summary>
        Protected Overridable Sub OnNewData(sender As Object, e As System.EventArgs)
            If _acquiring = False Then
                Exit Sub  'Not running
            End If
            Dim bytesRead As Integer = ProcessBinaryData()

        End Sub

        ''' <summary>
        ''' Forwards the arguments unchanged as this device's Gap event.
        ''' </summary>
        Protected Overridable Sub OnGap(sender As Object, e As System.EventArgs)
            RaiseEvent Gap(Me, e)
        End Sub

        ''' <summary>
        ''' For example, 100 gives a divider of 7500 and returns 100. 333 gives Round(2252.25) =
        ''' 2252 and returns about 333.04. With no enabled channel the divider is 0, and the Double
        ''' division returns Infinity instead of throwing.
        ''' </summary>
        Private Function DeriveSampleRate(ByVal sampleRate As Double) As Double
            _rateDivider = DeriveRateDivider(sampleRate)
            Return 750000 / _rateDivider
        End Function

        ''' <summary>
        ''' Counts enabled channels over the whole array, the digital output included. It returns 0
        ''' when none is enabled.
        ''' </summary>
        Private Function DeriveRateDivider(ByVal sampleRate As Double) As Integer
            _channelsEnabled = 0
            Dim chCount As Integer = 0

            For Each Channel As IChannel In _Channels
                If Channel.Enabled = True Then _channelsEnabled += 1

            Next

            ' calculate counter max / sample rate
            ' round to integer so DaqBoard value will be integer
            If _channelsEnabled > 0 Then
                ' Math.Round rounds halves to even by default, so a quotient of exactly 2.5
                ' becomes 2.
                _rateDivider = CInt(Math.Round(750000 / sampleRate))

            Else
                _rateDivider = 0
            End If

            Return _rateDivider
        End Function

        ' private members
        Private Function ResetChannels() As Integer
            ' Clears the scan list and zeroes the head, tail, wrap counts and available count of
            ' every input channel; the digital output is left as it is. It returns 0, or -1 if
            ' anything throws.
            Try
                _scanList.Clear()
                Dim countScans As Integer = 0

                For Each channel In _Channels
                    If TypeOf (channel) Is DI149AnalogVoltageIn Then
                        CType(channel, DI149AnalogVoltageIn)._headIndex = 0
                        CType(channel, DI149AnalogVoltageIn)._tailIndex = 0
                        CType(channel, DI149AnalogVoltageIn)._currentWrapCount = 0
                        CType(channel, DI149AnalogVoltageIn)._previousWrapCount = 0
                        CType(channel, DI149AnalogVoltageIn)._Available = 0

                    ElseIf TypeOf (channel) Is DI149DigitalIn Then
                        CType(channel, DI149DigitalIn)._headIndex = 0
                        CType(channel, DI149DigitalIn)._tailIndex = 0
                        CType(channel, DI149DigitalIn)._currentWrapCount = 0
                        CType(channel, DI149DigitalIn)._previousWrapCount = 0
                        CType(channel, DI149DigitalIn)._Available = 0
                    ElseIf TypeOf (channel) Is DI149FrequencyIn Then
                        CType(channel, DI149FrequencyIn)._headIndex = 0
                        CType(channel, DI149FrequencyIn)._tailIndex = 0
                        CType(channel, DI149FrequencyIn)._currentWrapCount = 0
                        CType(channel, DI149FrequencyIn)._previousWrapCount = 0
                        CType(channel, DI149FrequencyIn)._Available = 0
                    ElseIf TypeOf (channel) Is DI149CounterIn Then
                        CType(channel, DI149CounterIn)._headIndex = 0
                        CType(channel, DI149CounterIn)._tailIndex = 0
                        CType(channel, DI149CounterIn)._currentWrapCount = 0
                        CType(channel, DI149CounterIn)._previousWrapCount = 0
                        CType(channel, DI149CounterIn)._Available = 0
                    Else
                        ' do nothing - channel isn't an input
                    End If
                Next

                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Walks _Channels in index order and gives each enabled input the next slot, starting at
        ''' 0. For example, with channels 0, 3 and 9 enabled it sends slots 0, 1 and 2, and samples
        ''' then arrive in that order within every scan. Each command is followed by a 100 ms pause
        ''' and a drain of the reply. It returns the scan-list length.
        ''' </summary>
        Private Function SetUpScanList() As Integer
            _scanList.Clear()
            Dim channelcheckcount As Integer

            Dim slotIndex As Integer = 0
            Dim cmdString As String
            Dim streamByte As Byte
            Dim daqLengthByte() As Byte
            Dim daqBytesRead As Integer
            Dim daqResponse As String
            Dim daqStreamByte() As Byte

            Dim startByte As Byte
            Dim slistValue As Integer
            Dim slist As String

            channelcheckcount = 0 ' Reset all channel check counts to 0
            ' Only the four input types enter the scan list; any other channel type is passed over
            ' without a command.
            For Each channel In _Channels

                ' check type of channel - is it a scanable type - 149xx doesn't have for example so channel type is tested before including channel info
                ' into scan list (or the device won't enumerate when started.)

                ' for type test channel using GetType() and TypeOf functions

                If TypeOf (channel) Is DI149AnalogVoltageIn Then
                    If channel.Enabled = True Then
                        _scanList.Add(channel)

                        ' Analog, digital and counter inputs send just their channel number as the
                        ' second value.
                        cmdString = "slist " & CStr(slotIndex) & " " & channel.Number & vbCr

                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
                        slotIndex += 1

                        System.Threading.Thread.Sleep(100)
                        If _Connection.Available > 0 Then
                            ReDim daqStreamByte(_Connection.Available)
                            daqBytesRead = _Connection.Read(daqStreamByte, 0, _Connection.Available)
                            daqResponse = System.Text.Encoding.ASCII.GetString(daqStreamByte)
                        Else
                        End If

                        channelcheckcount += 1 ' increment channel counter for each channel that is enabled
                    Else

                    End If

                ElseIf TypeOf (channel) Is DI149DigitalIn Then
                    If channel.Enabled = True Then
                        _scanList.Add(channel)

                        cmdString = "slist " & CStr(slotIndex) & " " & channel.Number & vbCr

                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
                        slotIndex += 1

                        System.Threading.Thread.Sleep(100)
                        If _Connection.Available > 0 Then
                            ReDim daqStreamByte(_Connection.Available)
                            daqBytesRead = _Connection.Read(daqStreamByte, 0, _Connection.Available)
                            daqResponse = System.Text.Encoding.ASCII.GetString(daqStreamByte)
                        Else
                        End If

                        channelcheckcount += 1 ' increment channel counter for each channel that is enabled
                    Else

                    End If

                ElseIf TypeOf (channel) Is DI149FrequencyIn Then
                    If channel.Enabled = True Then
                        _scanList.Add(channel)
                        Dim channelCode As Integer
                        channelCode = CType(channel, DI149FrequencyIn)._gainIndex
                        ' The gain index goes above the low 8 bits. For example, gain index 2 on
                        ' channel 9 sends 2 × 256 + 9 = 521.
                        channelCode = (channelCode << 8) + channel.Number
                        cmdString = "slist " & CStr(slotIndex) & " " & CStr(channelCode) & vbCr

                        slotIndex += 1

                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))

                        System.Threading.Thread.Sleep(100)
                        If _Connection.Available > 0 Then
                            ReDim daqStreamByte(_Connection.Available)
                            daqBytesRead = _Connection.Read(daqStreamByte, 0, _Connection.Available)
                            daqResponse = System.Text.Encoding.ASCII.GetString(daqStreamByte)
                        Else
                        End If

                        channelcheckcount += 1 ' increment channel counter for each channel that is enabled
                    Else

                    End If
                ElseIf TypeOf (channel) Is DI149CounterIn Then
                    If channel.Enabled = True Then
                        _scanList.Add(channel)

                        cmdString = "slist " & CStr(slotIndex) & " " & channel.Number & vbCr

                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
                        slotIndex += 1

                        System.Threading.Thread.Sleep(100)
                        If _Connection.Available > 0 Then
                            ReDim daqStreamByte(_Connection.Available)
                            daqBytesRead = _Connection.Read(daqStreamByte, 0, _Connection.Available)
                            daqResponse = System.Text.Encoding.ASCII.GetString(daqStreamByte)
                        Else
                        End If

                        channelcheckcount += 1 ' increment channel counter for each channel that is enabled
                    Else

                    End If

                Else
                    ' do nothing - channel isn't an input
                End If
            Next
            ' return channel count

            Return _scanList.Count
        End Function

#Region " Data Acq Support Functions "

        ''' <summary>
        ''' Reads everything available, appends it to the carried text and splits on CR. Each line
        ''' starting "sc" has its first three characters removed and is queued, and any other line
        ''' raises Gap with its index. For example, "sc 12 34" + CR + "sc 5" queues "12 34" and then
        ''' handles "sc 5" as the last piece.
        ''' </summary>
        Private Function ProcessAscData() As Integer
            Dim ascString As String
            Dim daqStreamByte() As Byte
            Dim newDataArgs As New NewDataEventArgs
            Dim gapArgs As New GapEventArgs
            Dim daqReadings() As String
            Dim lastIndex As Integer
            Dim index As Integer
            ' Reads exactly the byte count reported at entry; bytes that arrive later wait for the
            ' next call.
            Dim totalBytes As Integer = _Connection.Available
            ReDim daqStreamByte(totalBytes - 1)
            _Connection.Read(daqStreamByte, 0, totalBytes)

            _asciData = _asciData & System.Text.Encoding.ASCII.GetString(daqStreamByte)

            daqReadings = Split(_asciData, Chr(13))
            lastIndex = daqReadings.Count - 1

            ' After the loop, index equals lastIndex, so the line read next is the final piece of
            ' the split. With a single piece the loop does not run and index stays 0.
            If lastIndex >= 0 Then
                For index = 0 To lastIndex - 1
                    ascString = daqReadings(index)
                    If Left(ascString, 2) = "sc" Then
                        ascString = ascString.Substring(3, Len(ascString) - 3)
                        _Dataqueue.Enqueue(ascString)
                    Else
                        gapArgs.Position = index
                        RaiseEvent Gap(Me, gapArgs)
                    End If
                Next
                ' pick up last reading not pass the Chr(13)
                ascString = daqReadings(index)
                If (Left(ascString, 2) = "sc") Then
                    If (Right(ascString, 1) = Chr(13)) Then
                        ascString = ascString.Substring(3, Len(ascString) - 3)
                        _Dataqueue.Enqueue(ascString)
                    Else
                        _asciData = ascString ' not complete so save for the next read
                    End If
                Else
                End If
                ' In this mode the available count is simply the number of queued lines.
                _availableScans = _Dataqueue.Count
            End If
            If _Dataqueue.Count >= _newDataMinimum Then

                newDataArgs.ChannelsEnabled = _channelsEnabled
                newDataArgs.Scans = _availableScans
                RaiseEvent NewData(Me, newDataArgs)

            End If

            Return _availableScans
        End Function

        ''' <summary>
        ''' Decodes only whole scans. For example, with 3 inputs and 20 bytes available, 20 \ 6 = 3
        ''' scans, 9 samples and 18 bytes are read, and 2 bytes wait for the next call. Each
        ''' two-byte sample goes to the interleaved ring and to its channel's ring, then NewData is
        ''' raised when enough scans wait. It returns the samples decoded, 0 on an early exit, or -1
        ''' on any exception.
        ''' </summary>
        Private Function ProcessBinaryData() As Integer
            Dim newDataArgs As New NewDataEventArgs
            Dim gapArgs As New GapEventArgs
            Dim index As Integer
            Dim Scans As Integer
            Dim samples As Integer
            Dim daqStreamByte() As Byte
            ' With no enabled inputs the scan size would be zero, so it leaves before dividing by
            ' it.
            If _channelsEnabled <= 0 Then Exit Function
            ' get number of complete scans in buffer
            Scans = _Connection.Available \ (2 * _channelsEnabled)
            ' Number of two-byte samples to read; always a multiple of _channelsEnabled.
            samples = Scans * _channelsEnabled
            Dim registerCount As Integer = _DataBuffer.Count - _headIndex
            Dim dataindex As Integer = 0
            ' Decoding starts at the committed head. The head is always a scan boundary, because
            ' whole scans are written and the buffer length is a multiple of _channelsEnabled.
            Dim position As Integer = _headIndex
            Dim slistnumber As Integer = 0

            Try
                '  output the bytes from the buffer

                If Scans < 1 Then Exit Function
                ' The lock covers reading, decoding and committing the head, so
                ' NumberOfScansAvailable never sees a half-written batch.
                SyncLock Me
                    ReDim daqStreamByte((2 * samples) - 1)
                    _Connection.Read(daqStreamByte, 0, 2 * samples)
                    ' dataindex steps through the first byte of each pair, from 0 to 2 × (samples
                    ' − 1).
                    For dataindex = 0 To (samples - 1) * 2 Step 2
                        ' The lowest bit of each pair's first byte must be 0 for the first sample
                        ' of a scan and 1 for every other sample. A mismatch raises Gap with the
                        ' buffer position but still decodes the sample.
                        If position Mod _channelsEnabled = 0 Then
                            If (daqStreamByte(dataindex) Mod 2 = 1) Then
                                gapArgs.Position = position
                                RaiseEvent Gap(Me, gapArgs)
                            Else
                                'do nothing
                            End If
                        Else
                            If (daqStreamByte(dataindex) Mod 2 = 0) Then
                                gapArgs.Position = position
                                RaiseEvent Gap(Me, gapArgs)
                            Else
                                'do nothing
                            End If
                        End If
                        ' The scan-list slot gives the channel number, which is also its index in
                        ' _Channels.
                        slistnumber = _scanList(position Mod _channelsEnabled).Number
                        If TypeOf (_Channels(slistnumber)) Is DI149AnalogVoltageIn Then
                            ' Builds a 12-bit count: bits 1–7 of the second byte become bits 5–11,
                            ' and bits 3–7 of the first byte become bits 0–4. Subtracting 2048
                            ' centres it. For example, a second byte of 128 and a first byte of 0
                            ' give 2048 − 2048 = 0, and 254 with 248 give 4095 − 2048 = 2047.
                            _DataBuffer(position) = CShort(((daqStreamByte(dataindex + 1) And 254) << 4) Or (daqStreamByte(dataindex) >> 3) And 31) - 2048
                            ' The channel's own ring is indexed by scan number, which stays below
                            ' 1,000,000 because the interleaved ring holds exactly 1,000,000
                            ' scans.
                            CType(_Channels(slistnumber), DI149AnalogVoltageIn)._channelBuffer(position \ _channelsEnabled) = _DataBuffer(position)
                            ' The head points one past the scan just written and wraps to 0 at
                            ' 1,000,000.
                            index = (position \ _channelsEnabled) + 1
                            If index >= 1000000 Then index = 0
                            CType(_Channels(slistnumber), DI149AnalogVoltageIn)._headIndex = index
                            ' When the head reaches the tail the ring is full, so the tail moves
                            ' one step forward and the oldest value is given up.
                            If CType(_Channels(slistnumber), DI149AnalogVoltageIn)._tailIndex = CType(_Channels(slistnumber), DI149AnalogVoltageIn)._headIndex Then
                                CType(_Channels(slistnumber), DI149AnalogVoltageIn)._tailIndex += 1
                                If CType(_Channels(slistnumber), DI149AnalogVoltageIn)._tailIndex >= 1000000 Then
                                    CType(_Channels(slistnumber), DI149AnalogVoltageIn)._tailIndex = 0
                                End If
                            End If
                            position += 1
                            ' When the end of the interleaved ring is reached, writing continues
                            ' at 0 and the wrap count grows by one.
                            If position >= _DataBuffer.Length Then
                                position = 0
                                _currentWrapCount += 1
                                ' The new wrap count goes to channels 0 through 10; the digital
                                ' output channel has no counter to update.
                                ch0._currentWrapCount = _currentWrapCount
                                ch1._currentWrapCount = _currentWrapCount
                                ch2._currentWrapCount = _currentWrapCount
                                ch3._currentWrapCount = _currentWrapCount
                                ch4._currentWrapCount = _currentWrapCount
                                ch5._currentWrapCount = _currentWrapCount
                                ch6._currentWrapCount = _currentWrapCount
                                ch7._currentWrapCount = _currentWrapCount
                                ch8._currentWrapCount = _currentWrapCount
                                ch9._currentWrapCount = _currentWrapCount
                                ch10._currentWrapCount = _currentWrapCount
                            End If
                        ElseIf TypeOf (_Channels(slistnumber)) Is DI149DigitalIn Then
                            ' Builds a 4-bit value: bits 1–3 of the second byte stay in place, and
                            ' bit 7 of the first byte becomes bit 0. For example, 14 and 128 give
                            ' 15.
                            _DataBuffer(position) = CShort((daqStreamByte(dataindex + 1) And 14) Or ((daqStreamByte(dataindex) And 128) >> 7))
                            CType(_Channels(slistnumber), DI149DigitalIn)._channelBuffer(position \ _channelsEnabled) = _DataBuffer(position)
                            CType(_Channels(slistnumber), DI149DigitalIn)._headIndex = ((position \ _channelsEnabled) + 1) Mod 1000000
                            If CType(_Channels(slistnumber), DI149DigitalIn)._tailIndex = CType(_Channels(slistnumber), DI149DigitalIn)._headIndex Then
                                CType(_Channels(slistnumber), DI149DigitalIn)._tailIndex += 1
                                If CType(_Channels(slistnumber), DI149DigitalIn)._tailIndex >= 1000000 Then
                                    CType(_Channels(slistnumber), DI149DigitalIn)._tailIndex = 0
                                End If
                            End If
                            position += 1
                            If position >= _DataBuffer.Length Then
                                position = 0
                                _currentWrapCount += 1
                                ch0._currentWrapCount = _currentWrapCount
                                ch1._currentWrapCount = _currentWrapCount
                                ch2._currentWrapCount = _currentWrapCount
                                ch3._currentWrapCount = _currentWrapCount
                                ch4._currentWrapCount = _currentWrapCount
                                ch5._currentWrapCount = _currentWrapCount
                                ch6._currentWrapCount = _currentWrapCount
                                ch7._currentWrapCount = _currentWrapCount
                                ch8._currentWrapCount = _currentWrapCount
                                ch9._currentWrapCount = _currentWrapCount
                                ch10._currentWrapCount = _currentWrapCount
                            End If
                        ElseIf TypeOf (_Channels(slistnumber)) Is DI149CounterIn Then
                            ' Builds a 14-bit count: bits 1–7 of the second byte become bits 7–13,
                            ' and bits 1–7 of the first byte become bits 0–6, giving 0 to 16383.
                            _DataBuffer(position) = CShort(((daqStreamByte(dataindex + 1) And 254) << 6) Or (daqStreamByte(dataindex) >> 1) And 127)
                            CType(_Channels(slistnumber), DI149CounterIn)._channelBuffer(position \ _channelsEnabled) = _DataBuffer(position)
                            CType(_Channels(slistnumber), DI149CounterIn)._headIndex = ((position \ _channelsEnabled) + 1) Mod 1000000
                            If CType(_Channels(slistnumber), DI149CounterIn)._tailIndex = CType(_Channels(slistnumber), DI149CounterIn)._headIndex Then
                                CType(_Channels(slistnumber), DI149CounterIn)._tailIndex += 1
                                If CType(_Channels(slistnumber), DI149CounterIn)._tailIndex >= 1000000 Then
                                    CType(_Channels(slistnumber), DI149CounterIn)._tailIndex = 0
                                End If
                            End If
                            position += 1
                            If position >= _DataBuffer.Length Then
                                position = 0
                                _currentWrapCount += 1
                                ch0._currentWrapCount = _currentWrapCount
                                ch1._currentWrapCount = _currentWrapCount
                                ch2._currentWrapCount = _currentWrapCount
                                ch3._currentWrapCount = _currentWrapCount
                                ch4._currentWrapCount = _currentWrapCount
                                ch5._currentWrapCount = _currentWrapCount
                                ch6._currentWrapCount = _currentWrapCount
                                ch7._currentWrapCount = _currentWrapCount
                                ch8._currentWrapCount = _currentWrapCount
                                ch9._currentWrapCount = _currentWrapCount
                                ch10._currentWrapCount = _currentWrapCount
                            End If
                        ElseIf TypeOf (_Channels(slistnumber)) Is DI149FrequencyIn Then
                            ' Same 14-bit layout as the counter input, which matches the divisor
                            ' of 16384 used for the frequency slope in CalculateCalConstants.
                            _DataBuffer(position) = CShort(((daqStreamByte(dataindex + 1) And 254) << 6) Or (daqStreamByte(dataindex) >> 1) And 127)
                            CType(_Channels(slistnumber), DI149FrequencyIn)._channelBuffer(position \ _channelsEnabled) = _DataBuffer(position)
                            CType(_Channels(slistnumber), DI149FrequencyIn)._headIndex = ((position \ _channelsEnabled) + 1) Mod 1000000
                            If CType(_Channels(slistnumber), DI149FrequencyIn)._tailIndex = CType(_Channels(slistnumber), DI149FrequencyIn)._headIndex Then
                                CType(_Channels(slistnumber), DI149FrequencyIn)._tailIndex += 1
                                If CType(_Channels(slistnumber), DI149FrequencyIn)._tailIndex >= 1000000 Then
                                    CType(_Channels(slistnumber), DI149FrequencyIn)._tailIndex = 0
                                End If
                            End If
                            position += 1
                            If position >= _DataBuffer.Length Then
                                position = 0
                                _currentWrapCount += 1
                                ch0._currentWrapCount = _currentWrapCount
                                ch1._currentWrapCount = _currentWrapCount
                                ch2._currentWrapCount = _currentWrapCount
                                ch3._currentWrapCount = _currentWrapCount
                                ch4._currentWrapCount = _currentWrapCount
                                ch5._currentWrapCount = _currentWrapCount
                                ch6._currentWrapCount = _currentWrapCount
                                ch7._currentWrapCount = _currentWrapCount
                                ch8._currentWrapCount = _currentWrapCount
                                ch9._currentWrapCount = _currentWrapCount
                                ch10._currentWrapCount = _currentWrapCount
                            End If
                        Else
                            ' Any other channel type in the scan list ends the batch through the
                            ' Catch, so the method returns -1 without committing the head.
                            Throw New NotImplementedException
                        End If
                    Next

                    ' update data buffer after samples are transferred to all channels so that each channel will carry wrapped value for all channels
                    ' including current channel until next scan. - Seems odd but in input listener thread, this channel is updated before the 
                    ' wrap values for the rest of the channels updated which can cause a condition where userland application can read data
                    ' before the Scans available is lagging the data in the buffer.
                    _headIndex = position
                    ' Same full-ring rule as in the channel rings, applied to the interleaved tail
                    ' once per batch.
                    If _headIndex = _interleavedTailIndex Then
                        _interleavedTailIndex += 1
                        If _interleavedTailIndex >= _DataBuffer.Length Then _interleavedTailIndex = 0
                    End If
                End SyncLock

                SyncLock Me

                    ' Recomputed under the lock; the event below is raised after the lock is
                    ' released, so handlers do not run while it is held.
                    _availableScans = CalculateAvailableScans()
                End SyncLock

                ' With NewDataMinimum at 0, every batch raises NewData.
                If _availableScans >= _newDataMinimum Then
                    newDataArgs.ChannelsEnabled = _channelsEnabled
                    newDataArgs.Scans = _availableScans
                    RaiseEvent NewData(Me, newDataArgs)

                End If
                Return samples
            Catch ex As Exception
                Return (-1)
            End Try
        End Function

        ''' <summary>
        ''' Compares the wrap counts to see how far the head is ahead of the tail, in whole scans,
        ''' capped at the ring's 1,000,000 scans. It returns 0 with no enabled inputs, and -1 for a
        ''' negative channel count, a tail ahead in wraps or an exception.
        ''' </summary>
        Private Function CalculateAvailableScans() As Integer
            Try
                Dim interleavedBlocksAvailable As Integer
                Dim wrapcount As Integer

                If _channelsEnabled = 0 Then
                    Return (0)
                ElseIf _channelsEnabled < 0 Then
                    Return (-1)
                Else
                    ' do nothing
                End If

                wrapcount = _previousWrapCount
                ' Same lap: for example, with 2 inputs, head 10 and tail 0, 10 \ 2 = 5 scans are
                ' available.
                If wrapcount = _currentWrapCount Then
                    interleavedBlocksAvailable = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                    If interleavedBlocksAvailable < 0 Then interleavedBlocksAvailable = 0
                    Return (interleavedBlocksAvailable)
                ElseIf wrapcount < _currentWrapCount - 1 Then
                    ' Two or more laps behind means the ring is completely full.
                    interleavedBlocksAvailable = 1000000
                    If interleavedBlocksAvailable < 0 Then interleavedBlocksAvailable = 0
                    Return (interleavedBlocksAvailable)
                ElseIf wrapcount < _currentWrapCount Then
                    ' One lap behind. With the head at or past the tail the ring is full;
                    ' otherwise the gap is subtracted. For example, with 2 inputs, tail 1,999,990
                    ' and head 10: 1,000,000 − 1,999,980 \ 2 = 10 scans.
                    If (_headIndex >= _interleavedTailIndex) Then
                        Return (1000000)
                    Else
                        interleavedBlocksAvailable = 1000000 - ((_interleavedTailIndex - _headIndex) \ _channelsEnabled)
                        If interleavedBlocksAvailable < 0 Then interleavedBlocksAvailable = 0
                        Return (interleavedBlocksAvailable)
                    End If
                Else
                    ' error
                    Return (-1)
                End If

            Catch ex As Exception
                Return (-1)
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Works only on the scan list: each analog input gets a slope of its range span over 4096
        ''' counts, and each frequency input gets its maximum over 16384 counts. These slopes match
        ''' the 12-bit and 14-bit values ProcessBinaryData decodes. It always returns 0.
        ''' </summary>
        Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer


            ' determine calibration factors and
            ' put in channel object for real time acquisition of data

            ' create a temp packet that determines slope and offset for the channels gains selected.

            Dim slope As Double = 1.0
            Dim offset As Double = 0.0
            Dim channelValue As Double = 5.12
            ' testing 5.12 so value is easy divide by 1000 for mV
            Dim testgain As Double = 1.0

            Dim cmdbytes() As Byte
            Dim readDataBytes As Integer
            Dim readDataString As String
            Dim readbytes() As Byte

            ' The gain and offset arrays are sized from the device's channel count, not from
            ' the scan list.
            ReDim _gainList(_Channels.Count - 1)
            ' Both arrays have one entry per device channel, twelve in all, whatever the scan list
            ' holds.
            ReDim _offsetList(_Channels.Count - 1)
            Dim slopeDouble, offsetDouble As Double
            Dim index As Integer = 0

            For Each channel In scanList
                If GetType(IAnalogVoltage).IsAssignableFrom(channel.GetType) Then
                    Dim maxValue As Double = CType(channel, DI149AnalogVoltageIn).InputRange.Maximum
                    Dim minValue As Double = CType(channel, DI149AnalogVoltageIn).InputRange.Minimum
                    ' For example, a range of −10 to 10 gives 20 / 4096, about 0.00488 per count.
                    Dim cvSlope As Double = (maxValue - minValue) / 4096
                    CType(channel, DI149AnalogVoltageIn)._slope = cvSlope
                End If
                If GetType(IFrequency).IsAssignableFrom(channel.GetType) Then
                    Dim maxValue As Double = CType(channel, DI149FrequencyIn).InputRange.Maximum
                    Dim minValue As Double = CType(channel, DI149FrequencyIn).InputRange.Minimum
                    ' Only the maximum is used, so a count of 16383 maps to just below the range
                    ' maximum.
                    Dim cvSlope As Double = (maxValue) / 16384
                    CType(channel, DI149FrequencyIn)._slope = cvSlope

                End If

            Next

            Return (0)

        End Function

        ''' <summary>
        ''' Talks to the underlying serial port directly, outside the connection's own read path. It
        ''' waits up to 3 s for a reply of at least 12 bytes, needs at least 18 characters, and
        ''' returns the 8 characters that start seven characters after the echoed "info 6". Any
        ''' shortfall or exception gives an empty string.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim posIndex As Integer
            ' Drops pending input so the reply is not mixed with older bytes; during streaming
            ' this would also drop samples.
            _Connection._SerialPort.DiscardInBuffer()
            _Connection._SerialPort.Write("info 6" & Chr(13))
            Dim responseTimer As Stopwatch
            responseTimer = New Stopwatch
            responseTimer.Start()
            ' This waits until at least 12 bytes are buffered; after 3 s the serial number is empty.
            While (_Connection._SerialPort.BytesToRead < 12)
                System.Threading.Thread.Sleep(10)
                If responseTimer.ElapsedMilliseconds > 3000 Then Return ""
            End While
            responseTimer.Stop()
            ' ReadExisting returns everything buffered at this moment, which may be more than the
            ' 12 bytes waited for.
            Dim response As String = _Connection._SerialPort.ReadExisting()
            If Len(response) >= 18 Then
                Try
                    ' If the echo is missing, IndexOf gives −1 and the 8 characters start at index
                    ' 6. A start or length past the end throws, and the Catch turns that into "".
                    posIndex = response.IndexOf("info 6")
                    response = response.Substring(posIndex + 7, 8)
                Catch ex As Exception
                    response = ""

                End Try


            Else
                response = ""
            End If
            Return response
        End Function

        Private Sub DI149_NewData(sender As Object, e As System.EventArgs) Handles Me.NewData

        End Sub
    End Class

End Namespace
