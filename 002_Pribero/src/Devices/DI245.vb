' Drives a five-slot acquisition device over a UsbConnection: slots 0 to 3 hold either an analog
' voltage or a thermocouple channel object, slot 4 holds a digital input, and setup, start, stop
' and identity queries go out as short ASCII commands. Start derives clock settings from the
' requested per-channel rate, sends them, registers the enabled channels as the scan list, sizes
' the buffers and waits for the start command's echo before marking the device as acquiring. While
' acquiring, each NewData event of the connection runs ProcessBinaryData, which decodes whole
' scans of two-byte samples into an interleaved ring and into each channel's own ring, raising Gap
' on a scan-alignment bit mismatch and NewData once enough scans wait. Readers take scans back
' through GetInterleavedData or the channels' GetData, and a writer lap count compared with the
' reader's lap count tells how much of the ring is unread.
Imports System.Threading
Imports Pribero.Channels
Imports Pribero.Connections

Namespace Devices
    ''' <summary>
    ''' Device object for one unit. It owns the channel objects in its five slots and the
    ''' connection, and it writes into the rings that the channels later read from.
    ''' </summary>
    Public Class DI245
        Implements IDevice

#Region "Ctors and Data Members - Public, Friend, Private"

        'DI-245 data members - includes channels and properties and other internals

        Friend Const ModelName As String = "DI-245"

        'DI-245 Channels
        Private _Channels(4) As IChannel
        ''' <summary>
        ''' Requested sample rate per channel, which Start passes to DeriveSampleRate. This class
        ''' never assigns it, so it has to be set from elsewhere before Start.
        ''' </summary>
        Friend _SampleRatePerChannel As Double
        Private _Description As String
        Private _Running As Boolean
        ''' <summary>
        ''' Besides the WithEvents binding, the Connection setter attaches OnNewData to this
        ''' connection's NewData event.
        ''' </summary>
        Public WithEvents _Connection As UsbConnection
        Friend _commandBuffer As Byte()
        ''' <summary>
        ''' Gate for OnNewData. It is set only after Start sees the start echo and cleared first
        ''' thing in Stop, so bytes that arrive outside acquisition are not decoded.
        ''' </summary>
        Private _acquiring As Boolean = False
        ''' <summary>
        ''' Interleaved ring of decoded samples. Start sizes it to _channelsEnabled * 1,000,000,
        ''' which is exactly 1,000,000 scans, so every scan starts at an index that is a multiple of
        ''' _channelsEnabled.
        ''' </summary>
        Private _DataBuffer As Short()
        ''' <summary>
        ''' Number of entries in the scan list, digital included. Start keeps the previous value
        ''' when SetUpScanList reports none.
        ''' </summary>
        Friend _channelsEnabled As Integer = 0
        Private _rateDivider As Integer = 0
        ''' <summary>
        ''' Next write position in _DataBuffer. Only ProcessBinaryData advances it, and it wraps to
        ''' 0 at the buffer length.
        ''' </summary>
        Private _headIndex As Integer = 0
        ''' <summary>
        ''' Read position in _DataBuffer. ProcessBinaryData pushes it one sample forward when the
        ''' head lands on it, and Start resets it.
        ''' </summary>
        Friend _interleavedTailIndex As Integer = 0
        ''' <summary>
        ''' Number of times the writer has wrapped _DataBuffer since Start. It is copied into every
        ''' channel object on each wrap.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        ''' <summary>
        ''' The reader's lap. GetInterleavedData brings it up to _currentWrapCount, and
        ''' CalculateAvailableScans compares the two to choose how to count unread scans.
        ''' </summary>
        Friend _previousWrapCount As Integer = 0
        ''' <summary>
        ''' Cached result of the last CalculateAvailableScans in ProcessBinaryData, reported in the
        ''' NewData event arguments.
        ''' </summary>
        Friend _availableScans As Integer = 0
        Private _newDataMinimum As Integer = 0
        ''' <summary>
        ''' Channels in the order they were registered with the device. Sample k of every scan
        ''' belongs to _scanList(k), so this order must match the order of the "chn" commands.
        ''' </summary>
        Friend _scanList As List(Of IChannel)
        Private _gainList() As Double
        Private _offsetList() As Double
        Private _asciData As String = ""
        Private _digitalChannelEnabled As Boolean = False
        ''' <summary>
        ''' Used by GetActualSampleRate. DeriveSampleRate and Start use the literal 8000 rather than
        ''' this field.
        ''' </summary>
        Private _BaseClockFrequency As Double = 8000.0
        ''' <summary>
        ''' Holds a single value of 80.0 set in the constructor. BurstRateDivider hands out copies
        ''' of it.
        ''' </summary>
        Dim _ClockDivider As List(Of Double)

        ''' <summary>
        ''' These fields mirror _Channels(0) to _Channels(4). ProcessBinaryData pushes wrap counts
        ''' through them, so a slot must always be replaced in both places, as the constructor and
        ''' ChangeChannelType do.
        ''' </summary>
        Dim ch0 As IChannel    'an interface - could be one of several different channel types
        Dim ch1 As IChannel
        Dim ch2 As IChannel
        Dim ch3 As IChannel
        Dim ch4 As IChannel
        ''' <summary>
        ''' Cached serial number. An empty string means not yet read, and it also covers a read that
        ''' failed.
        ''' </summary>
        Private _serialNumber As String
        ''' <summary>
        ''' _SF, _AF and _Sinc4 are the clock settings DeriveSampleRate produced in the last Start.
        ''' GetActualSampleRate reads _SF and _AF back to report the rate in effect.
        ''' </summary>
        Friend _SF As Integer
        Friend _AF As Integer
        Friend _Sinc4 As Integer

        ''' <summary>
        ''' StoreToFlash splits this offset into a 512-byte sector and an address within it: 1024
        ''' Mod 512 = 0, so the sector is 1024 and the description is written from address 0.
        ''' </summary>
        Const DI245_DESCRIPTION_OFFSET As Integer = 1024    'Offset in Flash for setting DI-245 id (USER:)

        'Constructor
        'The 245 constructor. Instantiates the underlying connection object as type UsbConnection.
        Public Sub New()
            ' Goes through the Connection property rather than the field, so the NewData handler
            ' is attached as well.
            Connection = New UsbConnection(GetType(DI245))
            _scanList = New List(Of IChannel)

            Array.Clear(_Channels, 0, _Channels.Count)

            ' Slots 0 to 3 start as analog voltage inputs, and _number is set to the slot index so
            ' each channel knows its position. Any of these four slots can later be swapped with
            ' ChangeChannelType.
            ch0 = New DI245AnalogVoltageIn(Me)
            CType(ch0, DI245AnalogVoltageIn)._number = 0
            _Channels(0) = ch0

            ch1 = New DI245AnalogVoltageIn(Me)
            CType(ch1, DI245AnalogVoltageIn)._number = 1
            _Channels(1) = ch1

            ch2 = New DI245AnalogVoltageIn(Me)
            CType(ch2, DI245AnalogVoltageIn)._number = 2
            _Channels(2) = ch2

            ch3 = New DI245AnalogVoltageIn(Me)
            CType(ch3, DI245AnalogVoltageIn)._number = 3
            _Channels(3) = ch3

            ' Slot 4 is always the digital input. ChangeChannelType accepts only slots 0 to 3, so
            ' this object is never replaced.
            ch4 = New DI245DigitalIn(Me)
            CType(ch4, DI245DigitalIn)._number = 4
            _Channels(4) = ch4

            _Description = ""
            _Running = False
            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0
            _BaseClockFrequency = 8000.0
            ' One fixed divider entry, which BurstRateDivider reports.
            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(80.0)
            _serialNumber = ""

        End Sub

#End Region

#Region "Properties - Public, Friend, Private"

        'DI-245 device properties.

        'Channels. Returns list of all channels in device as read-only.
        Public ReadOnly Property Channels() As System.Collections.Generic.List(Of Pribero.Channels.IChannel) Implements Pribero.Devices.IDevice.Channels
            Get
                ' A new list is built on each access, so adding to or removing from it leaves the
                ' device's slots unchanged. The channel objects in it are the device's own,
                ' though, so setting Enabled through them does change the device.
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property

        'Returns whether acquisiton is activcely running.
        Public ReadOnly Property IsRunning() As Boolean Implements Pribero.Devices.IDevice.IsRunning
            Get
                ' Set to True by Start only after the echo arrives, and set to False by Stop.
                Return _Running
            End Get
        End Property

        'The base clock rate on the DI-245 is fixed at 8 kHz.
        Public ReadOnly Property BaseClockFrequency() As Double Implements Pribero.Devices.IDevice.BaseClockFrequency
            Get
                Return _BaseClockFrequency
            End Get
        End Property

        'The calculated clock divider from the DI-245 base clock used to acquire data at the requested sample rate
        Public ReadOnly Property BurstRateDivider() As List(Of Double) Implements Pribero.Devices.IDevice.BurstRateDivider
            Get
                ' A copy, so callers cannot change the stored divider.
                Return New List(Of Double)(_ClockDivider)
            End Get
        End Property

#End Region

#Region "IDevice Members and Events"

        ''' <summary>
        ''' (Read-only) Returns the alphanumeric serial number for the instance of the DI-245 device. The first time it is called it will query the device and then cache 
        ''' the value. Subsequently, it will return the cached value and immediately.
        ''' </summary>
        Public ReadOnly Property SerialNumber() As String Implements IDevice.SerialNumber
            Get
                ' Queries the device only while the cache is empty. Because a failed read also
                ' returns an empty string, a failed query is simply retried on the next access.
                If _serialNumber = "" Then
                    _serialNumber = GetSerialNumber()
                End If
                Return _serialNumber
            End Get
        End Property


        ''' <summary>
        ''' Each set attaches OnNewData to the assigned connection's NewData event. Assigning the
        ''' same connection a second time attaches the handler twice, and ProcessBinaryData would
        ''' then run twice per event.
        ''' </summary>
        Public Property Connection() As IConnection Implements Pribero.Devices.IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal value As IConnection)
                _Connection = value
                AddHandler _Connection.NewData, AddressOf OnNewData
            End Set
        End Property

        'Gets or sets the minimum number of valid new samples in the buffer required to fire the NewData event
        Public Property NewDataMinimum() As Integer Implements Pribero.Devices.IDevice.NewDataMinimum
            Get
                ' ProcessBinaryData raises NewData when the available scans are at least this
                ' value. With the default of 0, every batch that contains a full scan raises the
                ' event.
                Return _newDataMinimum
            End Get
            Set(ByVal value As Integer)
                _newDataMinimum = value
            End Set
        End Property

        'Number of scans available to be retrieved from the buffer.
        Public ReadOnly Property NumberOfScansAvailable() As Integer
            Get
                ' Takes the same lock ProcessBinaryData holds while it moves the head and lap
                ' counts, so the counters are read as one consistent set.
                SyncLock (Me)
                    Return CalculateAvailableScans()
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Replaces the channel object in slot 0 to 3 with a new analog voltage or thermocouple
        ''' object and returns True. The old object is dropped, so nothing set on it carries over.
        ''' The type must match exactly; a subclass, any other type, or slot 4 or higher returns
        ''' False and leaves the slots unchanged.
        ''' </summary>
        Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements Pribero.Devices.IDevice.ChangeChannelType
            'Can the incoming type be assigned to an IAnalogVoltageIn interface?
            If newType Is GetType(DI245AnalogVoltageIn) Then
                'Yes, so put a channel in the device.
                Select Case number
                    Case 0
                        'put analog voltage channel into position 0
                        ch0 = New DI245AnalogVoltageIn(Me)
                        CType(ch0, DI245AnalogVoltageIn)._number = 0
                        _Channels(0) = ch0
                    Case 1
                        'put analog voltage channel into position 1
                        ch1 = New DI245AnalogVoltageIn(Me)
                        CType(ch1, DI245AnalogVoltageIn)._number = 1
                        _Channels(1) = ch1
                    Case 2
                        'put analog voltage channel into position 2
                        ch2 = New DI245AnalogVoltageIn(Me)
                        CType(ch2, DI245AnalogVoltageIn)._number = 2
                        _Channels(2) = ch2
                    Case 3
                        'put analog voltage channel into position 3
                        ch3 = New DI245AnalogVoltageIn(Me)
                        CType(ch3, DI245AnalogVoltageIn)._number = 3
                        _Channels(3) = ch3
                    Case Else
                        Return False   'shouldn't get here; the only numbers passed in by the display presenter for DI-245 are the ones above, so error
                End Select
                Return True
            Else
                'It wasn't an analog voltage channel. Is it maybe a thermocouple channel?
            End If
            ' Reached only when the type was not an analog voltage channel, because that branch
            ' always returns.
            If newType Is GetType(DI245ThermocoupleIn) Then
                'Yes, so put a channel in the device.
                Select Case number
                    Case 0
                        'put thermocouple channel into position 0
                        ch0 = New DI245ThermocoupleIn(Me)
                        CType(ch0, DI245ThermocoupleIn)._number = 0
                        _Channels(0) = ch0
                    Case 1
                        'put thermocouple channel into position 1
                        ch1 = New DI245ThermocoupleIn(Me)
                        CType(ch1, DI245ThermocoupleIn)._number = 1
                        _Channels(1) = ch1
                    Case 2
                        'put thermocouple channel into position 2
                        ch2 = New DI245ThermocoupleIn(Me)
                        CType(ch2, DI245ThermocoupleIn)._number = 2
                        _Channels(2) = ch2
                    Case 3
                        'put thermocouple channel into position 3
                        ch3 = New DI245ThermocoupleIn(Me)
                        CType(ch3, DI245ThermocoupleIn)._number = 3
                        _Channels(3) = ch3
                    Case Else
                        Return False
                End Select
            Else
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Connects to the device with the option to set some specific values.
        ''' </summary>
        Public Function Connect() As StartResultCode
            ' Any exception from the connection becomes GeneralFailure, as does a connect that
            ' returns without the connection reporting itself connected.
            Try
                _Connection.Connect()
                If _Connection.IsConnected Then
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try

        End Function

        ''' <summary>
        ''' Disconnects from the device.
        ''' </summary>
        Public Function Disconnect() As StartResultCode
            ' Mirrors Connect. It succeeds only if the connection reports itself disconnected
            ' afterwards.
            Try
                _Connection.Disconnect()
                If Not _Connection.IsConnected Then
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try

        End Function

        ''' <summary>
        ''' Runs in a fixed order: reset the rings, set the clock, register the scan list, size the
        ''' buffer, set the calibration, drain pending replies, then send the start command and wait
        ''' up to 10 s for its echo. It returns Success only when the echo is seen; otherwise it
        ''' returns the GeneralFailure set below.
        ''' </summary>
        Public Function Start() As StartResultCode Implements Pribero.Devices.IDevice.Start

            Dim command As String = ""
            Dim response As String = ""
            Dim success As Boolean = False
            Dim buffer As Byte()
            Dim numRead As Integer
            Dim stopWatch As Stopwatch

            ' Stays the result on timeout, because the function only returns explicitly on
            ' success.
            Start = StartResultCode.GeneralFailure

            ' A restart begins from an empty ring on lap 0, so data from a previous run is never
            ' counted as available.
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _previousWrapCount = 0
            _currentWrapCount = 0

            _asciData = ""
            ' Also clears _scanList before SetUpScanList rebuilds it.
            ResetChannels()
            ' Counts only slots 0 to 3, so the digital input does not affect the rate chosen here,
            ' although it does count in _channelsEnabled below.
            Dim channelsEnabled As Integer = GetChannelsEnabled()
            ' Results come back through the ByRef _SF, _AF and _Sinc4. The returned rate is
            ' discarded and recomputed below.
            DeriveSampleRate(_SampleRatePerChannel, channelsEnabled, _SF, _AF, _Sinc4)
            ' Packs the settings into one number: Sinc4 times 4096, AF times 256, and SF in the
            ' low byte. SF is at most 124, so it fits there. Example: SF 3, AF 0 and Sinc4 1 give
            ' 4096 + 0 + 3 = 4099.
            Dim frequencySetting As Integer = (_Sinc4 * 4096) + (_AF * 256) + _SF
            Dim actualSampleRate As Integer

            ' actualSampleRate is the resulting aggregate rate, computed with the same 8000-based
            ' formula as DeriveSampleRate and floored at 5. Example: SF 3 with AF 0 gives 8000 \ 4 =
            ' 2000.
            If _AF = 0 Then
                actualSampleRate = 8000 \ (_SF + 1)
            Else
                actualSampleRate = 8000 \ ((_SF + 1) * (_AF + 3))
            End If

            If actualSampleRate < 5 Then actualSampleRate = 5

            ' Str puts a leading space before a non-negative number, which supplies the
            ' separators. With the example above the command reads "xrate 4099 2000" followed by a
            ' carriage return.
            command = "xrate" + Str(frequencySetting) + " " + Str(actualSampleRate) + vbCr
            buffer = System.Text.Encoding.ASCII.GetBytes(command)
            _Connection.Write(buffer, 0, Len(command))
            ' The reply to this command is not read here. It is drained together with the others
            ' before the start command is sent.
            Thread.Sleep(100)

            ' Counts every registered channel, digital included. When nothing is enabled,
            ' _channelsEnabled keeps its previous value, which is 0 on the first Start.
            channelsEnabled = SetUpScanList()
            If channelsEnabled > 0 Then _channelsEnabled = channelsEnabled
            ' The variable is reused as the ring length: 4 scan-list entries give 4,000,000 Short
            ' values. With 0 entries, ReDim to -1 makes an empty array, and ProcessBinaryData then
            ' does nothing because it sees no channels.
            channelsEnabled = _channelsEnabled * 1000000
            ReDim _DataBuffer(channelsEnabled - 1)
            ' wait a little bit
            Thread.Sleep(100)

            ' Sets slope and offset on each analog or thermocouple channel in the new scan list.
            ' It must run after SetUpScanList has filled that list.
            channelsEnabled = CalculateCalConstants(_scanList)

            ' Whatever the configuration commands left in the receive buffer is read and thrown
            ' away, so the echo search starts after those bytes.
            If _Connection.Available > 0 Then
                numRead = _Connection.Available
                ReDim buffer(numRead - 1)
                numRead = _Connection.Read(buffer, 0, numRead)
                response = System.Text.Encoding.ASCII.GetString(buffer)
            End If

            ' The leading Chr(0) goes out with the start command. After that, the variable is
            ' reused as the echo text to match.
            command = Chr(0) + "S1"
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            command = "S1"

            ' One-byte buffer, because the echo is collected a byte at a time.
            ReDim buffer(0)
            response = ""

            ' The echo search gives up after 10 s. _acquiring then stays False and Start returns
            ' GeneralFailure.
            stopWatch = New Stopwatch
            stopWatch.Start()

            ' The echo is read one byte at a time and built up. A partial reply that stops being a
            ' prefix of "S1" loses its first bytes until it is one again, so stray bytes before the
            ' echo do not block the match.
            ' The leading Chr(0) is sent but is not expected back.
            While Not success And stopWatch.ElapsedMilliseconds < 10000
                Thread.Sleep(5)
                If _Connection.Available > 0 Then
                    numRead = _Connection.Read(buffer, 0, 1)
                    response = response + System.Text.Encoding.ASCII.GetString(buffer)
                    If response = command Then success = True
                    For i As Integer = 0 To Len(response) - 1
                        ' Because the loop bound is fixed at the length the reply had on entry, a
                        ' reply of "SS" is trimmed once to "S", which is still a prefix and is
                        ' kept. "SX" is trimmed twice, to "X" and then to the empty string.
                        If Not response.Substring(0) = command.Substring(0, Len(response)) Then
                            response = response.Substring(1)
                        End If
                    Next

                End If
            End While

            If success Then
                ' Only now are decoded bytes accepted by OnNewData.
                _acquiring = True
                _Running = True
                Return StartResultCode.Success
            End If

        End Function

        ''' <summary>
        ''' Stops acquisition. 
        ''' </summary>
        Public Sub [Stop]() Implements Pribero.Devices.IDevice.Stop
            Dim command As String
            Dim response As Byte()
            Dim numToRead As Integer
            Dim numRead As Integer
            ' The flags are cleared before the stop command is sent, so bytes that arrive while
            ' the device winds down are ignored by OnNewData.
            _acquiring = False
            _Running = False
            command = Chr(0) + "S0"
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            ' After 100 ms, whatever is waiting, including any reply to the stop command, is read
            ' and discarded, so the next Start does not see it.
            Thread.Sleep(100)
            If _Connection.Available > 0 Then
                numToRead = _Connection.Available
                ReDim response(numToRead)
                numRead = _Connection.Read(response, 0, _
                numToRead)
            End If
        End Sub

        ''' <summary>
        ''' Writes scans * _channelsEnabled values into buffer starting at offset, scan by scan,
        ''' with channels in slot order, and returns the number of scans. It returns -1 if any
        ''' enabled input channel cannot supply all the scans or if anything throws. Example: two
        ''' enabled channels A and B with scans 3 give A0 B0 A1 B1 A2 B2.
        ''' </summary>
        Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements Pribero.Devices.IDevice.GetInterleavedData
            Dim latestTail As Integer = 0
            Dim currentPosition As Integer = 0
            Dim scansAvailable As Integer
            Dim numTicks As Integer
            Dim currentSample As Integer = offset
            Dim scan As Integer = 0
            Dim i As Integer = 0
            ' Local variable names
            Dim nchans As Integer     ' Number of channels
            Dim nscans As Integer     ' Number of scans to read
            Dim iscans As Integer     ' Used to index nth scan

            Dim chanQueueList As List(Of Queue(Of Short))
            ' The tail index before the channels' GetData calls move it. It is used below to tell
            ' whether this read crossed the end of the ring.
            Dim tailBefore As Integer = _interleavedTailIndex


            Try
                nscans = scans      ' To be internally consistent, use _nscans
                nchans = 0          ' Start with no channels
                scansAvailable = 0      ' Also no samples
                numTicks = 0        ' Reading 0 ticks

                chanQueueList = New List(Of Queue(Of Short))

                ' Walks a fresh copy of the slots, so the channel order matches slot order and
                ' therefore scan-list order.
                For Each chan As IChannel In Channels
                    If GetType(IIn).IsAssignableFrom(chan.GetType) Then
                        If chan.Enabled Then
                            ' A wait in which no new scan comes for 10 s gives -1, as Start gives up
                            ' on its echo after 10 s.
                            scansAvailable = WaitForScans(CType(chan, IIn), scans, scansAvailable)
                            If scansAvailable < scans Then Return -1

                            ' The array has one more element than GetData fills. Only the first
                            ' scans values are taken from the queue below, so the extra element is
                            ' never used.
                            Dim data(scans) As Short
                            CType(chan, IIn).GetData(data, 0, scans)

                            Dim chanQueue As Queue(Of Short) = New Queue(Of Short)(data)

                            chanQueueList.Add(chanQueue)
                            'Read from this channel into an array,
                            'then create an instance of a queue, init the queue with the array
                            'and put the instance of the queue into a list.
                        End If
                    End If
                Next

                ' Each pass takes one value from every channel queue in turn. _channelsEnabled
                ' must equal the number of queues built above; a larger count indexes past the
                ' list and the call ends with -1.
                For iscans = 0 To scans - 1         ' iscans gives which scan index we are on
                    For i = 0 To _channelsEnabled - 1
                        buffer.SetValue(chanQueueList(i).Dequeue(), currentSample)
                        currentSample += 1
                    Next

                Next
                ' The channels' GetData have moved _interleavedTailIndex. As for their own rings, the
                ' reader is on the writer's lap again once it reaches or passes the ring end.
                SyncLock Me
                    ' Example: 4 channels in a 4,000,000-value ring, tail 3,999,996 and 2 scans
                    ' gives 4,000,004, which is past the end, so the reader moves onto the
                    ' writer's lap. A reader two or more laps behind is also moved onto the
                    ' current lap.
                    If tailBefore + scans * _channelsEnabled >= _DataBuffer.Length Or _previousWrapCount + 1 < _currentWrapCount Then _previousWrapCount = _currentWrapCount
                End SyncLock

                ' After the loop finishes, iscans equals scans, so a complete read returns the
                ' number of scans asked for. A request for 0 scans returns 0.
                Return iscans


            Catch ex As Exception
                Return -1
            End Try

        End Function

        Public Event NewData As NewDataEventHandler Implements Pribero.Devices.IDevice.NewData
        Public Event Gap As GapEventHandler Implements Pribero.Devices.IDevice.Gap

        ''' <summary>
        ''' The getter asks the device every time rather than returning the stored _Description. The
        ''' setter stores exactly 16 characters: "Lab" is padded with 13 spaces, and a 20-character
        ''' value is cut to its first 16. The stored field is updated even when the flash write
        ''' reports -1.
        ''' </summary>
        Public Property Description() As String
            Get
                Return GetDescription()
            End Get
            Set(ByVal value As String)
                Dim newValue As String = ""
                If value.Length > 16 Then
                    newValue = value.Substring(0, 16)
                ElseIf value.Length < 16 Then
                    newValue = value & Space(16 - value.Length)
                Else
                    newValue = value
                End If

                Dim result As Integer = StoreToFlash(newValue, DI245_DESCRIPTION_OFFSET)

                _Description = newValue

            End Set
        End Property

#End Region

        ''' <summary>
        ''' Runs on the connection's NewData event. It does nothing unless Start has seen the echo.
        ''' </summary>
        Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
            If _acquiring Then


                ' Waits 10 ms first, so bytes that arrive in that time are read in the same batch.
                Thread.Sleep(10)
                Dim r As Integer = ProcessBinaryData()

            Else

            End If

        End Sub

        ''' <summary>
        ''' Re-raises Gap with this device as the sender.
        ''' </summary>
        Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent Gap(Me, e)
        End Sub

#Region "DI-245 Specific Methods -  Public, Friend, Private"

        'DI-245 specific methods

        Public Function DeriveSampleRate(ByVal SampleRate As Double, ByVal ChannelCount As Integer, ByRef SF As Integer, ByRef AF As Integer, ByRef Sinc4 As Integer) As Double

            Dim lowestError As Double = 10000.0
            Dim newAF As Integer
            Dim newSF As Integer
            Dim exactSF As Double
            Dim exactError As Double
            Dim i As Integer
            ' The target is the requested rate itself for one channel, or the rate * 10 * channel
            ' count for several. Example: 2 channels at 50 Hz give 1000.
            Dim testSampleRate As Double = SampleRate

            If ChannelCount > 1 Then
                testSampleRate = SampleRate * 10.0 * ChannelCount
            End If

            ' Fast targets use AF 0 and round SF directly: one channel above 64 Hz, or several
            ' channels at 500 Hz aggregate or more. A channel count of 0 always falls through to
            ' the search.
            If testSampleRate > 64 And ChannelCount = 1 Then
                exactSF = 8000 / testSampleRate - 1.0
                exactSF = Math.Round(exactSF, MidpointRounding.AwayFromZero)
                newAF = 0
                newSF = exactSF
            ElseIf testSampleRate >= 500 And ChannelCount > 1 Then
                exactSF = 8000.0 / testSampleRate - 1.0
                exactSF = Math.Round(exactSF, MidpointRounding.AwayFromZero)
                newAF = 0
                newSF = exactSF
            Else
                'Loop through all possible values of AF
                'Find SF value for each of the AF values
                'Calculate SF value closest to an integer
                'Find closest resultant rate of available rates
                For i = 1 To 15
                    ' For each AF from 1 to 15, SF is rounded and capped at 123, and the rate it
                    ' produces is compared with the target. Example: one channel at 10 Hz gives
                    ' errors of about -6.13, -2.9, -0.75 and -0.025 for AF 1 to 4, then exactly 0
                    ' for AF 5 with SF 99, so the search stops there.
                    exactSF = 8000.0 / testSampleRate / (i + 3) - 1.0
                    exactSF = System.Math.Round(exactSF, MidpointRounding.AwayFromZero)
                    If exactSF > 123.0 Then
                        exactSF = 123.0
                    End If
                    exactError = testSampleRate - (8000.0 / (exactSF + 1.0) / (i + 3))
                    If exactError = 0.0 Then
                        'We hit it right on!
                        newAF = i
                        newSF = exactSF
                        Exit For
                    End If
                    ' The comparison is strict, so when two AF values give the same error the
                    ' smaller AF is kept. The starting lowestError of 10000 lets the first
                    ' candidate in.
                    If Math.Abs(exactError) < Math.Abs(lowestError) Then
                        lowestError = exactError
                        newAF = i
                        newSF = exactSF
                    End If
                Next
            End If

            SF = newSF
            AF = newAF

            'Now we have the values for SF and AF that we need to set. Calculate our actual frequency.
            If AF = 0 Then
                ' SF is the caller's ByRef variable, so this floor of 3 changes the caller's value
                ' too. Example: one channel at 4000 Hz rounds to SF 1, which is raised to 3 and
                ' yields 2000. Sinc4 is 1 only on this AF 0 path and only when SF is below 16.
                If SF < 3 Then SF = 3
                If SF < 16 Then Sinc4 = 1 Else Sinc4 = 0
                Return 8000.0 / (SF + 1)
            Else
                Sinc4 = 0
                Return 8000.0 / (AF + 3) / (SF + 1)
            End If

        End Function

        ''' <summary>
        ''' Per-channel rate from the settings chosen by the last Start. Example: SF 7, AF 0 and 2
        ''' channels give 8000 / 8 / 2 = 500. A channel count of 0 or less returns -1.
        ''' </summary>
        Friend Function GetActualSampleRate(ByVal SampleRate As Double, ByVal ChannelCount As Integer) As Double
            Dim rate As Double = 0.0

            If ChannelCount > 0 Then
                If _AF > 0 Then
                    rate = _BaseClockFrequency / (_SF + 1) / (_AF + 3)
                    Return rate / ChannelCount
                Else
                    rate = _BaseClockFrequency / (_SF + 1)
                    Return (rate / ChannelCount)
                End If
            Else
                Return -1.0
            End If

        End Function

        ''' <summary>
        ''' Counts the enabled channels in slots 0 to 3 and leaves out the digital slot. Each
        ''' Me.Channels access builds a new list.
        ''' </summary>
        Friend Function GetChannelsEnabled() As Integer
            ' Determine the total number of enabled channels.

            ' First add up all of the enabled channels.
            Dim channelsEnabled As Integer = 0
            For i As Integer = 0 To 3
                If Me.Channels(i).Enabled Then channelsEnabled += 1
            Next

            Return channelsEnabled

        End Function

        ' Returns the number of scans available in the data buffer.
        Private Function CalculateAvailableScans() As Integer
            ' Counts whole unread scans in _DataBuffer by comparing laps. On the same lap, (head -
            ' tail) \ channels is returned, so 4 channels with head 40 and tail 8 give 8. Two or
            ' more laps ahead, the full 1,000,000 is returned. One lap ahead, the result is
            ' 1,000,000 minus the gap from head to tail, so tail 100 and head 20 give 999,980. A
            ' reader ahead of the writer gives -1. Callers hold SyncLock Me.
            Dim temp As Integer

            Try
                ' Calculate the number of scans available.
                If _channelsEnabled = 0 Then
                    ' Nothing enabled to read.
                    Return 0
                ElseIf _channelsEnabled < 0 Then
                    ' Unknown error.
                    Return -1
                Else
                    With Me
                        Select Case ._previousWrapCount
                            Case ._currentWrapCount
                                temp = (._headIndex - ._interleavedTailIndex) \ ._channelsEnabled
                                If temp < 0 Then temp = 0
                                Return temp
                            Case Is < (._currentWrapCount - 1)
                                temp = 1000000
                                If temp < 0 Then temp = 0
                                Return temp
                            Case Is < ._currentWrapCount
                                If ._headIndex >= ._interleavedTailIndex Then
                                    Return 1000000
                                Else
                                    Dim i As Integer
                                    i = 1000000 - (._interleavedTailIndex - ._headIndex) \ ._channelsEnabled
                                    If i < 0 Then i = 0
                                    Return i
                                End If
                            Case Else
                                ' This should probably be some kind of error in
                                ' the future?
                                Return -1
                        End Select
                    End With
                End If
            Catch ex As Exception
                Dim c As String = ex.Message
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Sends the "A9" query, waits 100 ms and takes the 16 characters after the first "A9" in
        ''' whatever arrived. A reply shorter than 19 characters, or an exception while cutting it,
        ''' yields an empty string.
        ''' </summary>
        Private Function GetDescription() As String

            Dim command As String
            Dim response As String
            Dim buffer As Byte()

            command = Chr(0) + "A9"
            buffer = System.Text.Encoding.ASCII.GetBytes(command)
            _Connection.Write(buffer, 0, Len(command))
            Thread.Sleep(100)
            response = _Connection._SerialPort.ReadExisting
            If Len(response) >= 16 + 2 + 1 Then
                Try
                    Dim i As Integer = response.IndexOf("A9")
                    response = response.Substring(i + 2, 16)
                Catch ex As Exception
                    response = ""
                End Try
            Else
                response = ""
            End If
            Return response

        End Function

        ''' <summary>
        ''' Same pattern as GetDescription, with the "N0" query and an 8-character value. The reply
        ''' must be at least 12 characters long.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim command As String
            Dim response As String
            Dim buffer As Byte()

            command = Chr(0) + "N0"
            buffer = System.Text.Encoding.ASCII.GetBytes(command)
            _Connection.Write(buffer, 0, Len(command))

            Thread.Sleep(100)

            response = _Connection._SerialPort.ReadExisting

            If Len(response) >= 8 + 2 + 2 Then
                Try
                    Dim i As Integer = response.IndexOf("N0")
                    response = response.Substring(i + 2, 8)
                Catch ex As Exception
                    response = ""
                End Try
            Else
                response = ""
            End If
            Return response

        End Function

        ''' <summary>
        ''' Empties the scan list and puts each channel's own ring back to index 0, lap 0, with
        ''' nothing available. Start ignores the 0 or -1 it returns.
        ''' </summary>
        Private Function ResetChannels() As Integer
            Try
                _scanList.Clear()
                ' Reset all of the channels
                For Each ch As IChannel In _Channels
                    If TypeOf (ch) Is DI245AnalogVoltageIn Then
                        CType(ch, DI245AnalogVoltageIn)._headIndex = 0
                        CType(ch, DI245AnalogVoltageIn)._tailIndex = 0
                        CType(ch, DI245AnalogVoltageIn)._currentWrapCount = 0
                        CType(ch, DI245AnalogVoltageIn)._previousWrapCount = 0
                        CType(ch, DI245AnalogVoltageIn)._Available = 0
                    ElseIf TypeOf (ch) Is DI245DigitalIn Then
                        CType(ch, DI245DigitalIn)._headIndex = 0
                        CType(ch, DI245DigitalIn)._tailIndex = 0
                        CType(ch, DI245DigitalIn)._currentWrapCount = 0
                        CType(ch, DI245DigitalIn)._previousWrapCount = 0
                        CType(ch, DI245DigitalIn)._Available = 0
                    ElseIf TypeOf (ch) Is DI245ThermocoupleIn Then
                        CType(ch, DI245ThermocoupleIn)._headIndex = 0
                        CType(ch, DI245ThermocoupleIn)._tailIndex = 0
                        CType(ch, DI245ThermocoupleIn)._currentWrapCount = 0
                        CType(ch, DI245ThermocoupleIn)._previousWrapCount = 0
                        CType(ch, DI245ThermocoupleIn)._Available = 0
                    Else
                    End If
                Next
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Each analog or thermocouple channel gets a slope of span / 16384 and an offset at the
        ''' midpoint of its input range. The decoded samples are 14-bit values centred on 0, -8192
        ''' to 8191. Example: a range of -10 to 10 gives about 0.00122 per count and an offset of 0.
        ''' The function always returns 0.
        ''' </summary>
        Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer
            Dim retVal As Integer = 0
            Dim max As Double, min As Double, slope As Double

            For Each ct As IChannel In scanList
                'Determine if the channel is an analog voltage. If so, calculate its
                'volts per count and offset.
                If GetType(IAnalogVoltage).IsAssignableFrom(ct.GetType) Then
                    max = CType(ct, DI245AnalogVoltageIn).InputRange.Maximum
                    min = CType(ct, DI245AnalogVoltageIn).InputRange.Minimum

                    slope = (max - min) / 16384
                    CType(ct, DI245AnalogVoltageIn)._slope = slope
                    CType(ct, DI245AnalogVoltageIn)._offset = (max + min) / 2
                End If
                ' A separate If rather than ElseIf, so a channel type that implemented both
                ' interfaces would have both conversions applied.
                If GetType(IThermocouple).IsAssignableFrom(ct.GetType) Then
                    max = CType(ct, DI245ThermocoupleIn).InputRange.Maximum
                    min = CType(ct, DI245ThermocoupleIn).InputRange.Minimum

                    slope = (max - min) / 16384.0
                    CType(ct, DI245ThermocoupleIn)._slope = slope
                    CType(ct, DI245ThermocoupleIn)._offset = (max + min) / 2
                End If
            Next


            Return retVal
        End Function

        ''' <summary>
        ''' Reads whole scans from the connection and decodes each two-byte sample into _DataBuffer
        ''' and into its channel's ring. It returns the number of samples handled, 0 when there are
        ''' no channels or not yet a full scan, and -1 on any exception, including a slot holding an
        ''' unknown type.
        ''' </summary>
        Private Function ProcessBinaryData() As Integer
            Dim N As Integer
            Dim scan As Integer
            Dim strobeValue As Short
            Dim eventArgs As New NewDataEventArgs
            Dim gapEventArgs As New GapEventArgs
            ' TRUE == Thermocouple STROBE channel selected.
            ' FALSE == No STROBE channel selected
            Dim tc As Boolean = _Channels(4).Enabled

            Dim data As Byte()
            Dim headIndex As Integer
            Dim channel As Integer
            Dim fullScans As Integer
            Dim tickCount As Integer
            Dim channelCount As Integer
            Dim nchan As Integer
            Dim samples As Integer

            If tc Then
                nchan = _channelsEnabled
            Else
                nchan = _channelsEnabled
            End If

            strobeValue = 0

            ' With no scan-list entries, _DataBuffer is empty, so nothing is read and the bytes
            ' stay queued.
            If nchan <= 0 Then
                ProcessBinaryData = 0
            Else
                ' Only whole scans are read, so headIndex Mod channelCount stays aligned with the
                ' scan list across calls. Example: 4 channels with 37 bytes available give 37 \ 8
                ' = 4 scans and samples = 16, so 32 bytes are read and the other 5 wait for the
                ' next event.
                fullScans = _Connection.Available \ (2 * nchan)
                samples = fullScans * nchan
                channelCount = nchan
                ' Not used.
                tickCount = (_DataBuffer.Count) - _headIndex
                scan = 0
                N = 0
                headIndex = _headIndex
                channel = 0

                Try
                    If fullScans >= 1 Then
                        ' The head, the rings and both lap counts change together under this lock,
                        ' which NumberOfScansAvailable and GetInterleavedData also take.
                        SyncLock Me

                            ReDim data((2 * samples) - 1)
                            _Connection.Read(data, 0, 2 * samples)

                            For i As Integer = 0 To ((samples - 1) * 2) Step 2
                                ' The low bit of each sample's first byte marks alignment: 0 is
                                ' expected on the first sample of a scan and 1 on the others. A
                                ' mismatch raises Gap with the current ring position, but the
                                ' sample is still stored. This check relies on the ring length
                                ' being a multiple of channelCount.
                                If headIndex Mod channelCount = 0 Then
                                    If (data(i) Mod 2) = 1 Then
                                        gapEventArgs.Position = headIndex
                                        RaiseEvent Gap(Me, gapEventArgs)
                                    End If
                                Else
                                    If (data(i) Mod 2) = 0 Then
                                        gapEventArgs.Position = headIndex
                                        RaiseEvent Gap(Me, gapEventArgs)
                                    End If
                                End If

                                ' The position within the scan selects the scan-list entry, and
                                ' its Number selects the slot whose channel receives the value.
                                channel = _scanList(headIndex Mod channelCount).Number

                                If TypeOf (_Channels(channel)) Is DI245AnalogVoltageIn Then

                                    ' Seven bits from the second byte (bits 1 to 7, shifted into
                                    ' bits 7 to 13) are joined with the first byte's upper seven
                                    ' bits to form a 14-bit count, and 8192 is subtracted to
                                    ' centre it. Example: &H03 then &H81 give 8192 + 1 - 8192 = 1.
                                    _DataBuffer(headIndex) = CType(((CType(data(i + 1) And &HFE, Short) << 6) Or CType(data(i) >> 1, Short) And &H7F) - 8192, Short)
                                    ' headIndex \ channelCount is the scan number, which is also
                                    ' the write index in the channel's own ring of 1,000,000. The
                                    ' channel's head is set one past it, wrapping to 0.
                                    CType(_Channels(channel), DI245AnalogVoltageIn)._channelBuffer(headIndex \ channelCount) = _DataBuffer(headIndex)
                                    Dim indexIntoCircularQueue As Integer = (headIndex \ channelCount) + 1

                                    If indexIntoCircularQueue >= 1000000 Then indexIntoCircularQueue = 0

                                    CType(_Channels(channel), DI245AnalogVoltageIn)._headIndex = indexIntoCircularQueue

                                    ' When the channel's writer reaches its reader, the channel's
                                    ' tail is pushed one place forward, so the oldest value is
                                    ' dropped rather than the ring reading as empty.
                                    If CType(_Channels(channel), DI245AnalogVoltageIn)._tailIndex = CType(_Channels(channel), DI245AnalogVoltageIn)._headIndex Then
                                        CType(_Channels(channel), DI245AnalogVoltageIn)._tailIndex += 1
                                        If CType(_Channels(channel), DI245AnalogVoltageIn)._tailIndex >= 1000000 Then
                                            CType(_Channels(channel), DI245AnalogVoltageIn)._tailIndex = 0
                                        End If
                                    End If

                                    headIndex = Threading.Interlocked.Increment(headIndex)
                                    ' On a wrap, the new lap count is copied to all five channel
                                    ' objects. The casts assume slots 0 to 3 hold analog or
                                    ' thermocouple channels and slot 4 holds the digital one.
                                    If headIndex >= _DataBuffer.Length Then
                                        headIndex = 0
                                        _currentWrapCount = Threading.Interlocked.Increment(_currentWrapCount)

                                        If TypeOf (_Channels(0)) Is DI245AnalogVoltageIn Then
                                            CType(ch0, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                        Else
                                            CType(ch0, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                        End If

                                        If TypeOf (_Channels(1)) Is DI245AnalogVoltageIn Then
                                            CType(ch1, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                        Else
                                            CType(ch1, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                        End If

                                        If TypeOf (_Channels(2)) Is DI245AnalogVoltageIn Then
                                            CType(ch2, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                        Else
                                            CType(ch2, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                        End If

                                        If TypeOf (_Channels(3)) Is DI245AnalogVoltageIn Then
                                            CType(ch3, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                        Else
                                            CType(ch3, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                        End If
                                        CType(ch4, DI245DigitalIn)._currentWrapCount = _currentWrapCount

                                    End If
                                Else
                                    If TypeOf (_Channels(channel)) Is DI245ThermocoupleIn Then
                                        _DataBuffer(headIndex) = CType(((CType(data(i + 1) And &HFE, Short) << 6) Or CType(data(i) >> 1, Short) And &H7F) - 8192, Short)
                                        CType(_Channels(channel), DI245ThermocoupleIn)._channelBuffer(headIndex \ channelCount) = _DataBuffer(headIndex)
                                        Dim indexIntoCircularQueue As Integer = (headIndex \ channelCount) + 1

                                        If indexIntoCircularQueue >= 1000000 Then indexIntoCircularQueue = 0

                                        CType(_Channels(channel), DI245ThermocoupleIn)._headIndex = indexIntoCircularQueue

                                        If CType(_Channels(channel), DI245ThermocoupleIn)._tailIndex = CType(_Channels(channel), DI245ThermocoupleIn)._headIndex Then
                                            CType(_Channels(channel), DI245ThermocoupleIn)._tailIndex += 1
                                            If CType(_Channels(channel), DI245ThermocoupleIn)._tailIndex >= 1000000 Then
                                                CType(_Channels(channel), DI245ThermocoupleIn)._tailIndex = 0
                                            End If
                                        End If

                                        headIndex = Threading.Interlocked.Increment(headIndex)
                                        If headIndex >= _DataBuffer.Length Then
                                            headIndex = 0
                                            _currentWrapCount = Threading.Interlocked.Increment(_currentWrapCount)

                                            If TypeOf (_Channels(0)) Is DI245AnalogVoltageIn Then
                                                CType(ch0, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                            Else
                                                CType(ch0, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                            End If

                                            If TypeOf (_Channels(1)) Is DI245AnalogVoltageIn Then
                                                CType(ch1, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                            Else
                                                CType(ch1, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                            End If

                                            If TypeOf (_Channels(2)) Is DI245AnalogVoltageIn Then
                                                CType(ch2, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                            Else
                                                CType(ch2, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                            End If

                                            If TypeOf (_Channels(3)) Is DI245AnalogVoltageIn Then
                                                CType(ch3, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                            Else
                                                CType(ch3, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                            End If
                                            CType(ch4, DI245DigitalIn)._currentWrapCount = _currentWrapCount

                                        End If
                                    Else
                                        If TypeOf (_Channels(channel)) Is DI245DigitalIn Then
                                            ' The digital value takes bit 1 of the second byte as
                                            ' value 2 and bit 7 of the first byte as value 1,
                                            ' giving 0 to 3. Example: &H80 then &H02 give 3.
                                            _DataBuffer(headIndex) = CType(data(i + 1) And &H2, Short) Or (CType(data(i) And &H80, Short) >> 7)
                                            CType(_Channels(channel), DI245DigitalIn)._channelBuffer(headIndex \ channelCount) = _DataBuffer(headIndex)
                                            CType(_Channels(channel), DI245DigitalIn)._headIndex = ((headIndex \ channelCount) + 1) Mod 1000000
                                            If CType(_Channels(channel), DI245DigitalIn)._tailIndex = CType(_Channels(channel), DI245DigitalIn)._headIndex Then
                                                CType(_Channels(channel), DI245DigitalIn)._tailIndex += 1
                                                If CType(_Channels(channel), DI245DigitalIn)._tailIndex >= 1000000 Then
                                                    CType(_Channels(channel), DI245DigitalIn)._tailIndex = 0
                                                End If
                                            End If

                                            'Now update all of the counters and indexes and pointers and such
                                            headIndex += 1
                                            If headIndex >= _DataBuffer.Length Then
                                                headIndex = 0
                                                _currentWrapCount += 1

                                                If TypeOf (_Channels(0)) Is DI245AnalogVoltageIn Then
                                                    CType(ch0, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                                Else
                                                    CType(ch0, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                                End If

                                                If TypeOf (_Channels(1)) Is DI245AnalogVoltageIn Then
                                                    CType(ch1, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                                Else
                                                    CType(ch1, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                                End If

                                                If TypeOf (_Channels(2)) Is DI245AnalogVoltageIn Then
                                                    CType(ch2, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                                Else
                                                    CType(ch2, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                                End If

                                                If TypeOf (_Channels(3)) Is DI245AnalogVoltageIn Then
                                                    CType(ch3, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                                Else
                                                    CType(ch3, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                                End If
                                                CType(ch4, DI245DigitalIn)._currentWrapCount = _currentWrapCount
                                            End If
                                        Else
                                            ' Unknown channel type
                                            Throw New NotSupportedException
                                        End If
                                    End If
                                End If
                            Next

                            ' The updated head is published once the whole batch is stored.
                            _headIndex = headIndex
                            If headIndex >= _DataBuffer.Length Then
                                headIndex = 0
                                _currentWrapCount += 1

                                If TypeOf (_Channels(0)) Is DI245AnalogVoltageIn Then
                                    CType(ch0, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    CType(ch0, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If

                                If TypeOf (_Channels(1)) Is DI245AnalogVoltageIn Then
                                    CType(ch1, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    CType(ch1, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If

                                If TypeOf (_Channels(2)) Is DI245AnalogVoltageIn Then
                                    CType(ch2, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    CType(ch2, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If

                                If TypeOf (_Channels(3)) Is DI245AnalogVoltageIn Then
                                    CType(ch3, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    CType(ch3, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                CType(ch4, DI245DigitalIn)._currentWrapCount = _currentWrapCount
                            End If

                            ' If the writer has landed on the reader's tail, the tail is pushed
                            ' one sample forward, wrapping at the ring end.
                            If _headIndex = _interleavedTailIndex Then
                                _interleavedTailIndex += 1
                                If _interleavedTailIndex >= _DataBuffer.Length Then
                                    _interleavedTailIndex = 0
                                End If
                            End If
                        End SyncLock

                        SyncLock Me
                            _availableScans = CalculateAvailableScans()

                        End SyncLock

                        ' Raised after the lock is released, so handlers run without holding it.
                        ' The reported count may come from an earlier batch if a handler has
                        ' already read some scans.
                        If _availableScans >= _newDataMinimum Then

                            eventArgs.ChannelsEnabled = nchan
                            eventArgs.Scans = _availableScans

                            RaiseEvent NewData(Me, eventArgs)
                        End If

                        ProcessBinaryData = samples
                    Else
                        ProcessBinaryData = 0
                    End If
                Catch ex As Exception
                    ProcessBinaryData = -1
                End Try
            End If
        End Function

        'What this actually does is set up the list of channels to be queried and converted next time 
        'a scan is asked for. Very confusing, but since in the end we only need to write the STROBE command
        'to the device, it's the only command set up for conversion on the list. The NextPacket command
        'will return all of the analog voltage channel data, as happens every time a Start is issued.
        'This is because the original command to issue a list of channels to be queried is ONLY an option
        'for the device. In the Windows API, exposing this command to the application seems to have been
        'overkill. In the ASCII protocol, however. the individual commands to include channels such as
        'thermocouple that just don't stream in wth the analog voltage channels have been included in the
        'ASCII protocol. In coding for NorsaVo, we don't expose these methods to use via NorsaVo for several
        'reasons.
        ' Failure will return a negative number otherwise how
        ' ever many valid channels were found and queued up.
        Private Function SetUpScanList() As Integer
            Dim channelCode As Integer
            Dim channelCount As Integer = 0
            Dim command As String
            Dim response As Byte()
            Dim numRead As Integer
            Dim temp As String

            ' Start the process by clearing all of the channels.
            ' The channels do not need to be cleaned up
            ' themselves. The next time they are enabled they will
            ' be reinitialized.

            _scanList.Clear()

            ' Select all of the enabled channels and queue them up
            ' to have data acquired on them.
            For Each chan As IChannel In _Channels
                If chan.Enabled Then
                    If TypeOf chan Is DI245AnalogVoltageIn Then
                        _scanList.Add(chan)
                        ' Example: an analog channel in slot 1 with gain index 2 gives 513 Or
                        ' &HE000 = 57857, sent as "chn 0 57857" when it is the first enabled
                        ' entry.
                        channelCode = (CType(chan, DI245AnalogVoltageIn)._gainIndex * 256) + chan.Number
                        channelCode = channelCode Or &HE000
                        command = "chn " & channelCount & " " & channelCode.ToString() & vbCr
                        channelCount += 1
                    Else
                        If TypeOf chan Is DI245ThermocoupleIn Then
                            _scanList.Add(chan)
                            ' Example: a thermocouple in slot 2 with gain index 0 gives 4096 + 2 =
                            ' 4098.
                            channelCode = &H1000 + (CType(chan, DI245ThermocoupleIn)._gainIndex * 256) + chan.Number
                            command = "chn " & channelCount & " " & channelCode.ToString & vbCr
                            channelCount += 1
                        Else
                            If TypeOf chan Is DI245DigitalIn Then
                                _scanList.Add(chan)
                                command = "dchn 1" & vbCr
                                ' This write is followed by the general write below, which sends
                                ' the same "dchn 1" command a second time.
                                _Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
                                channelCount += 1
                            End If
                        End If
                    End If
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
                    Thread.Sleep(100)
                    ' The reply is read after 100 ms and thrown away, so it does not mix into the
                    ' data or the start echo.
                    If _Connection.Available > 0 Then
                        ReDim response(_Connection.Available)
                        numRead = _Connection.Read(response, 0, _Connection.Available)
                        temp = System.Text.Encoding.ASCII.GetString(response)
                    End If
                Else
                    ' A disabled digital input is turned off explicitly with "dchn 0". Disabled
                    ' analog and thermocouple channels send nothing.
                    If TypeOf chan Is DI245DigitalIn Then
                        command = "dchn 0" & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
                        Thread.Sleep(100)
                        If _Connection.Available > 0 Then
                            ReDim response(_Connection.Available)
                            numRead = _Connection.Read(response, 0, _Connection.Available)
                            temp = System.Text.Encoding.ASCII.GetString(response)
                        End If
                    End If
                End If
            Next

            Return _scanList.Count
        End Function

        ''' <summary>
        ''' Writes an ASCII string into device flash at a byte offset and returns 0. Any runtime
        ''' error jumps to the label and returns -1. Non-ASCII characters are encoded as "?", so the
        ''' byte count still equals the character count.
        ''' </summary>
        Private Function StoreToFlash(ByVal Data As String, ByVal offset As Integer) As Integer
            On Error GoTo STORE_FLASH_END

            ' Convert the string into an array of bytes
            Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(Data)
            ' Example: offset 1030 gives address 6 within sector 1024, so the bytes go to
            ' addresses 6, 7 and so on.
            Dim addr As Integer = offset Mod 512
            Dim sect As Integer = offset - addr
            ' "ewrite -1" with the sector number opens the sector for writing before the bytes are
            ' sent.
            Dim command As String = "ewrite -1 " & sect.ToString & vbCr
            Dim commandBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(command)

            ' Send the ewrite command. Force the memory into program mode
            _Connection.Write(commandBytes, 0, commandBytes.GetUpperBound(0) + 1)
            ' Total kludge < wish there was a response
            ' to the command
            Thread.Sleep(100)

            ' Start writing the bytes
            For i As Integer = 0 To Len(Data) - 1
                ' Str adds the leading space, so the first byte of "Lab" at address 0 is sent as
                ' "ewrite 0 76". With 100 ms after each byte, a 16-character description takes
                ' about 1.6 s.
                command = "ewrite" & Str(i + addr) & " " & bytes(i).ToString & vbCr
                commandBytes = System.Text.Encoding.ASCII.GetBytes(command)
                _Connection.Write(commandBytes, 0, commandBytes.GetUpperBound(0) + 1)
                ' Total kludge < wish there was a response
                Thread.Sleep(100)
            Next
            ' "ewrite -1 -1" commits the bytes. No reply is read, so a return of 0 means only that
            ' every write call completed without error.
            command = "ewrite -1 -1" & vbCr      ' Write it
            ' Note QUICK response
            commandBytes = System.Text.Encoding.ASCII.GetBytes(command)
            _Connection.Write(commandBytes, 0, commandBytes.GetUpperBound(0) + 1)

            'Flash was written successfully
            Return 0

STORE_FLASH_END:
            'Flash was not written
            Return -1

        End Function

#End Region

    End Class

End Namespace
