Imports Pribero.Channels
Imports Pribero.Connections
Imports System.ComponentModel

Namespace Devices
    ''' <summary>
    ''' Driver for the DI-155. Eight channel slots feed one interleaved ring buffer of
    ''' _channelsEnabled * 1,000,000 samples, which is split into per-channel buffers as it is
    ''' decoded. Decoding runs from the connection's NewData event under SyncLock Me, and
    ''' NumberOfScansAvailable takes the same lock.
    ''' </summary>
    Public Class DI155
        Implements IDevice


#Region "Constructors"
        Public Sub New()
            MyBase.New()
            'Comment following line once implemented
            _Connection = New UsbConnection(GetType(DI155))
            AddHandler _Connection.NewData, AddressOf OnNewData
            _scanList = New List(Of IChannel)
            Array.Clear(_Channels, 0, _Channels.Count)

            'Intitialize channel objects
            ch0 = New DI155AnalogVoltageIn(Me)
            ch0._Number = 0
            _Channels(0) = ch0
            ch1 = New DI155AnalogVoltageIn(Me)
            ch1._Number = 1
            _Channels(1) = ch1
            ch2 = New DI155AnalogVoltageIn(Me)
            ch2._Number = 2
            _Channels(2) = ch2
            ch3 = New DI155AnalogVoltageIn(Me)
            ch3._Number = 3
            _Channels(3) = ch3
            ' Channel numbers 8 to 11 sit in slots 4 to 7, four below their number.
            ' ProcessBinaryData depends on this offset to find the slot for a scan-list entry, so
            ' slots and numbers must keep this layout.
            ch8 = New DI155DigitalIn(Me)
            ch8._Number = 8
            _Channels(4) = ch8
            ch9 = New DI155FrequencyIn(Me)
            ch9._Number = 9
            _Channels(5) = ch9
            ch10 = New DI155CounterIn(Me)
            ch10._Number = 10
            _Channels(6) = ch10
            ch11 = New DI155DigitalOut(Me)
            ch11._number = 11
            _Channels(7) = ch11

            'Set defaults
            _SampleRate = 100.0R
            _Description = ""
            _Running = False
            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0
            ' 750000 / 7500 = 100, the same as the default sample rate above. The rate
            ' calculations in Start and DeriveRateDivider use the literal 750000 rather than
            ' this field.
            _BaseClockFrequency = 750000
            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(7500.0R)
            _serialNumber = ""
        End Sub
#End Region

#Region "Properties"
        Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
            Get
                ' A new list is returned on each call. Callers may reorder or clear it without
                ' touching _Channels, but the channel objects inside are the driver's own
                ' instances.
                Return New List(Of IChannel)((_Channels))
            End Get
        End Property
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
                ' This returns a copy, so changes to the returned list do not reach _ClockDivider.
                Return New List(Of Double)((_ClockDivider))
            End Get
        End Property
        Public ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
            Get
                'call method to get serial number, use read only property in case we
                'want to change ever change how serial number is compiled
                If _serialNumber = "" And Not _acquiring Then
                    ' In VB a Nothing string compares equal to "". A failed read, which returns
                    ' Nothing or "", is therefore retried on the next access instead of being
                    ' cached. The device is not queried while it streams.
                    _serialNumber = GetSerialNumber()
                End If
                Return _serialNumber
            End Get
        End Property
        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal value As IConnection)
                _Connection = value
                ' Each assignment adds another handler, and none is removed here. Assigning the
                ' same connection twice makes OnNewData run twice per event.
                AddHandler _Connection.NewData, AddressOf OnNewData
            End Set
        End Property
        Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
            Get
                Return _newDataMinimum
            End Get
            Set(value As Integer)
                ' Any value is accepted. At zero or below, NewData is raised after every pass that
                ' decodes at least one full scan, unless the count comes back as -1.
                _newDataMinimum = value
            End Set
        End Property
        Public ReadOnly Property NumberOfScansAvailable As Integer
            Get
                ' This uses the same lock as the decoding pass, so the count is never taken while
                ' that pass is updating pointers.
                SyncLock Me
                    Return CalculateAvailableScans()
                End SyncLock
            End Get
        End Property
        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Changes channel type. Currently unsupported.
        ''' </summary>
        Public Function ChangeChannelType(number As Integer, newType As Type) As Boolean Implements IDevice.ChangeChannelType
            Throw New NotImplementedException()
        End Function
        ''' <summary>
        ''' Connect to DI-155. Provides wrapper for Connection.Connect() method.
        ''' </summary>
        ''' <returns>Success or failure (GeneralFailure) enumeration</returns>
        ''' <remarks>Internal state is not updated until after connection process is complete.</remarks>
        Public Function Connect() As StartResultCode
            Try
                _Connection.Connect()
                ' Success is judged by IsConnected after the call, not by Connect returning
                ' without an exception. Any exception is swallowed and reported only as
                ' GeneralFailure.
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
        ''' Disconnect from DI-155.Provides wrapper for Connection.Disconnect() method
        ''' </summary>
        ''' <returns>Success or failure (GeneralFailure) enumeration</returns>
        ''' <remarks>Internal state is not updated until after disconnect process is complete.</remarks>
        Public Function DisConnect() As StartResultCode
            Try
                _Connection.Disconnect()
                ' If the connection is still connected after the call, this counts as failure.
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
        ''' Start Data Acquisition. Prepares DI155 for data acquisition. Checks current conection state. 
        ''' Calls ResetChannels() to clear/initialize data buffers and pointers. 
        ''' Calls SetUpScanList() to prepare device for acquisition.
        ''' Calls CalculateCalConstants() to calculate slope and offset values that are stored in channel objects.
        ''' </summary>
        ''' <returns>Indication of success or failure.</returns>
        ''' <remarks>Must be connected before starting data acqusition.</remarks>
        Public Function Start() As StartResultCode Implements IDevice.Start
            Dim Success As Boolean = False
            Dim commandString As String
            Dim startCommand As String
            Dim sampleRate As Double

            'reset local state
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _currentWrapCount = 0
            _previousWrapCount = 0

            'initialize local buffers
            _asciData = ""

            'reset channels
            ResetChannels()

            'get proper sample rate
            sampleRate = DeriveSampleRate(_SampleRate)

            'check for left overs from previous session
            If _Connection.IsConnected = False Then _Connection.Connect()
            ' Start opens the connection itself if needed. Bytes left from an earlier session are
            ' read and discarded, so they are not mixed with the replies to the set-up commands.
            If _Connection.Available > 0 Then
                Dim available As Integer = _Connection.Available
                Dim tempBuffer(available - 1) As Byte
                Dim readResult As Integer = _Connection.Read(tempBuffer, 0, available)
                Dim tempString As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
            End If
            'turn off software handshaking
            commandString = vbNullChar & "N0"
            Dim byteArray() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString)
            ' Len counts characters, and it equals the byte count only because every character
            ' sent here is ASCII. The 100 ms sleep gives the device time to reply before Available
            ' is checked. The reply is read and discarded without being checked.
            _Connection.Write(byteArray, 0, Len(commandString))
            Threading.Thread.Sleep(100)

            'read response
            If _Connection.Available > 0 Then
                Dim available As Integer = _Connection.Available
                Dim tempBuffer(available - 1) As Byte
                Dim readResult As Integer = _Connection.Read(tempBuffer, 0, available)
                Dim tempString As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
            End If

            'set up the scan list, get the number of enabled channels
            Dim enabledChannelCount As Integer = SetUpScanList()
            ' From here on, _channelsEnabled counts only the input channels placed in the scan
            ' list. This replaces the count DeriveSampleRate took over every enabled slot, which
            ' included the digital output. All later divisions use this count.
            If enabledChannelCount >= 0 Then _channelsEnabled = enabledChannelCount

            'Set the sample rate
            _rateDivider = CInt(750000 / (Me.Channels(0).SampleRate * _channelsEnabled))
            commandString = "srate " & _rateDivider & vbCr
            byteArray = System.Text.Encoding.ASCII.GetBytes(commandString)
            _Connection.Write(byteArray, 0, Len(commandString))
            Threading.Thread.Sleep(100)

            'read response
            If _Connection.Available > 0 Then
                Dim available As Integer = _Connection.Available
                Dim tempBuffer(available - 1) As Byte
                Dim readResult As Integer = _Connection.Read(tempBuffer, 0, available)
                Dim tempString As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
            End If

            'setup data buffer
            enabledChannelCount = _channelsEnabled * 1000000
            ' This allocates one million samples per enabled input channel; for example, 4
            ' channels give 4,000,000 Shorts. Because the length is a multiple of
            ' _channelsEnabled, localHead Mod _channelsEnabled stays aligned with the scan list
            ' across a wrap, and localHead \ _channelsEnabled stays within 0 to 999,999.
            ReDim _DataBuffer(enabledChannelCount - 1)

            Threading.Thread.Sleep(100)

            'calculate sloap and intercept values
            enabledChannelCount = CalculateCalConstants(Me._scanList)

            'check for left overs from previous session
            If _Connection.Available > 0 Then
                Dim available As Integer = _Connection.Available
                Dim tempBuffer(available - 1) As Byte
                Dim readResult As Integer = _Connection.Read(tempBuffer, 0, available)
                Dim tempString As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
            End If

            'try setting binary mode 
            'implied byte pair binary data that is too large
            commandString = "bin" & vbCr
            ' ProcessBinaryData decodes two bytes per sample, which relies on the device being in
            ' the mode this command selects.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))
            Threading.Thread.Sleep(100)

            'checj for response
            If _Connection.Available > 0 Then
                Dim available As Integer = _Connection.Available
                Dim tempBuffer(available - 1) As Byte
                Dim readResult As Integer = _Connection.Read(tempBuffer, 0, available)
                Dim tempString As String = System.Text.Encoding.ASCII.GetString(tempBuffer)
            End If

            'reset local state
            _headIndex = 0
            ' These pointers are cleared again just before the start command, so they begin at
            ' zero with the first streamed sample whatever the set-up steps left behind.
            _interleavedTailIndex = 0
            _currentWrapCount = 0
            _availableScans = 0

            'send start command. Note, string also used to compare with echo
            startCommand = "start" & vbCr
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(startCommand), 0, Len(startCommand))

            'read back response
            Dim buffer(0) As Byte
            Dim bufferString As String = ""
            Dim responseTimer As New Stopwatch
            responseTimer.Start()
            ' This loop waits until the bytes gathered equal "start" & CR, for at most 10 s. When
            ' a byte breaks the prefix, the first bytes gathered are dropped until what is left is
            ' a prefix again, so stray bytes before the echo do not hide it.
            While Success = False And responseTimer.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(5)
                If _Connection.Available > 0 Then
                    'read back what we got
                    Dim returnCount As Integer = _Connection.Read(buffer, 0, 1)
                    bufferString = bufferString & System.Text.Encoding.ASCII.GetString(buffer)
                    'try to match to start command
                    If bufferString = startCommand Then
                        Success = True
                    End If
                    'try to find partial match
                    For index = 0 To Len(bufferString) - 1
                        If bufferString.Substring(0) <> startCommand.Substring(0, Len(bufferString)) Then
                            bufferString = bufferString.Substring(1)
                        End If
                    Next
                End If
            End While
            If Success = False Then Return StartResultCode.GeneralFailure

            'set running flag
            _acquiring = True
            ' With no echo, Start has returned GeneralFailure above. Until _acquiring was set
            ' above, OnNewData ignored events, so stream bytes that arrived after the echo wait in
            ' the connection for the next decoding pass.
            _Running = True

            'indicate success

            Return StartResultCode.Success


        End Function
        ''' <summary>
        ''' Stops data acquisition.
        ''' </summary>
        Public Sub [Stop]() Implements IDevice.Stop
            'turn off data acquisition flag. This flag will 
            ' disable the OnNewData event handler from responding
            _acquiring = False
            _Running = False
            'send stop command
            Dim stopCommand As String = vbNullChar & "S0"
            ' _acquiring is already False, so bytes still arriving are not decoded. NUL then "S0"
            ' stops streaming, and the 100 ms pause gives the tail of the stream time to arrive
            ' before the purge below discards it.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(stopCommand), 0, Len(stopCommand))
            Threading.Thread.Sleep(100)
            'purge serial port buffer
            If _Connection.Available > 0 Then
                Dim available As Integer = _Connection.Available
                Dim tempBuffer(available) As Byte
                Dim readResult As Integer = _Connection.Read(tempBuffer, 0, available)
            End If
        End Sub
        ''' <summary>
        ''' Get interleaved scans. For each scan gets one point of data from each channel for all enabled channels.
        ''' Uses InterleavedBuffer to get data values for each channel to be included in the calling client buffer. 
        ''' If a particular channels has no more data available in its own buffer, it'schannel object data buffer. returns with partial data.
        ''' </summary>
        ''' <param name="Buffer">Client buffer to be filled</param>
        ''' <param name="Offset">Offset into buffer array. First index to fill.</param>
        ''' <param name="Scans">Number of scans to read.</param>
        ''' <returns>Number of values copied to client array. Negative values represent an error.</returns>
        ''' <remarks>Implements IDevice.GetInterleavedData method.</remarks>
        Public Function GetInterleavedData(Of T)(ByVal buffer As T(), ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
            Dim index As Integer
            Dim innerIndex As Integer
            Dim scanCount As Integer
            Dim offsetTo As Integer
            Dim available As Integer
            Dim scanIndex As Integer
            Dim channelScansAvailable As Integer = 0

            Try
                'initialize local variables
                scanCount = scans
                index = 0
                channelScansAvailable = 0
                available = 0
                offsetTo = offset
                scanIndex = 0

                'create a two-dimensional collection so we can queue queques of channel data.
                Dim channelDataQueues As New List(Of Queue(Of Short))
                Dim channelData() As Short 'array to hold changel data. Each channel will use channelData array to populate channelDataQueues
                Dim channelDataQueue As Queue(Of Short) 'the individual channel queques that will be held in channelDataQueues
                Dim channelIndex As Integer = 0 'divice relative channel number for current channel being loaded

                'loop through channels to find the lowest common demoninater in terms of available data per channel
                For Each channel In Me.Channels
                    'only interested in enabled input channels, skip anything disabled and or Analog output channels
                    If GetType(IIn).IsAssignableFrom(channel.GetType) AndAlso channel.Enabled Then
                        'ensure that the min number of interleaved scans are available in the channel buffers;
                        '10 s with no new scan gives -1
                        channelScansAvailable = WaitForScans(DirectCast(channel, IIn), scans, channelScansAvailable)
                        If channelScansAvailable < scans Then Return -1

                        'get the scan counts from the current channel
                        ' populate local channel buffer from channel objects data
                        ReDim channelData(scans)
                        DirectCast(channel, IIn).GetData(channelData, 0, scans)

                        'populate the queue with the collected data
                        channelDataQueue = New Queue(Of Short)((channelData))
                        'add the populated queue to the list of queues.
                        channelDataQueues.Add(channelDataQueue)
                    End If
                Next

                'populate the client buffer using the collection of data queues
                'loop through the queues and populate the client array with just scans
                For index = 0 To scans - 1
                    'for each scan get a value from each queue
                    For innerIndex = 0 To _channelsEnabled - 1
                        ' Values go out in _Channels slot order, which is the order SetUpScanList
                        ' used to build the device scan list. The buffer needs room for scans *
                        ' _channelsEnabled values from offset; for example, 10 scans of 3 channels
                        ' fill offset to offset + 29. T must be Short or a type SetValue can widen
                        ' a Short to. A short buffer or an unsuitable T throws inside the Try, and
                        ' the call returns -1 with the values already written left in place. A
                        ' completed call returns scans, because index equals scans after the loop;
                        ' that is 10 for the example, not the 30 values written.
                        buffer.SetValue(channelDataQueues(innerIndex).Dequeue, offsetTo)
                        offsetTo = offsetTo + 1
                    Next
                Next

                'everything went fine so set result
                'assume that what we copied is the minimum number of interleaved scans
                ' that were avaialble for each enabled channel
                'set the result
                Return index

            Catch ex As Exception
                Return -1 'indicate error
            End Try

        End Function
        ' Fired when new data is avaiable.
        Public Event NewData As NewDataEventHandler Implements IDevice.NewData
        ' Fired when a gap in the data is detected.
        Public Event Gap As GapEventHandler Implements IDevice.Gap
#End Region

#Region "Event Handlers"
        ' Event handler for data acuisition events when data is avaiable.
        Protected Overridable Sub OnNewData(sender As Object, e As EventArgs)
            ' Events before Start completes, or after Stop, are ignored and their bytes stay in
            ' the connection. The result code from ProcessBinaryData is not used.
            If _acquiring Then
                Dim returncode As Integer
                returncode = ProcessBinaryData()
            End If
        End Sub
        ' Event handler for data aquisition events when a gap in the data is detected.
        Protected Overridable Sub OnGap(sender As Object, e As EventArgs)
            RaiseEvent Gap(Me, e)
        End Sub
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Calculates the sample rate. Firt determines channel counts for supplied sample rate by calling DeriveRateDivider() method Then calculates sample rate from values.
        ''' </summary>
        ''' <param name="sampleRate"></param>
        ''' <returns></returns>
        ''' <remarks>_channelsEnabled and _rateDivider must be set for proper calculation</remarks>
        Private Function DeriveSampleRate(sampleRate As Double) As Double
            _rateDivider = DeriveRateDivider(sampleRate)
            ' Example: a counter of 30000 with 4 channels gives 750000 * 4 / 30000 = 100. With no
            ' enabled channels the counter is 0, and 0 / 0 gives NaN rather than an exception.
            Return 750000.0R * (_channelsEnabled / _rateDivider)
        End Function
        ''' <summary>
        ''' Derives the proper base sample rate for the DI-155 based on enabled channels.
        ''' Counts the number of enabled channels and sets that to _channelsEnabled private varidable, used in calculating the channel counter value.
        ''' Channel Counter = 750,000 * _channelsEnabled / sample rate
        ''' </summary>
        ''' <param name="sampleRate">sample rate per channel for base rate.</param>
        ''' <returns>channel counter value for sendidng to DI155 device</returns>
        ''' <remarks></remarks>
        Private Function DeriveRateDivider(sampleRate As Double) As Integer
            'find number of enabled channels
            _channelsEnabled = 0
            Dim enabledIndex As Integer = 0
            For Each channel In _Channels
                If channel.Enabled = True Then
                    _channelsEnabled = _channelsEnabled + 1
                End If
            Next
            If _channelsEnabled > 0 Then
                ' This counts every enabled slot, including the digital output. Math.Round rounds
                ' halves to even. Example: 4 channels at 100 Hz give 750000 * 4 / 100 = 30000. A
                ' sample rate of 0 makes the quotient infinite, and CInt then throws
                ' OverflowException.
                _rateDivider = CInt(Math.Round(750000 * _channelsEnabled / sampleRate))
            Else
                _rateDivider = 0
            End If
            Return _rateDivider
        End Function
        ''' <summary>
        ''' Resets (reinitialies) channel objects between acuisition sessions.
        ''' </summary>
        ''' <remarks>Resets buffer head, tail and wrap values for individual channel objects. 
        ''' By resetting, ensures proper operations between acquisition cycles.
        ''' Also resets _scanList collection.</remarks>
        Private Function ResetChannels() As Integer
            ' Only the four input types have their pointers cleared; the DI155DigitalOut in slot 7
            ' is left as it is. Any exception is reported as -1, which Start does not check.
            Try
                'clear scanlist and enble collections
                _scanList.Clear()

                'find number of enabled channels and reset buffer pointers
                Dim enabledCount As Integer = 0
                For Each channel In _Channels

                    If TypeOf channel Is DI155AnalogVoltageIn Then
                        'reset local pointers
                        DirectCast(channel, DI155AnalogVoltageIn)._headIndex = 0
                        DirectCast(channel, DI155AnalogVoltageIn)._tailIndex = 0
                        DirectCast(channel, DI155AnalogVoltageIn)._currentWrapCount = 0
                        DirectCast(channel, DI155AnalogVoltageIn)._previousWrapCount = 0
                        DirectCast(channel, DI155AnalogVoltageIn)._Available = 0
                    ElseIf TypeOf channel Is DI155DigitalIn Then
                        'reset local pointers
                        DirectCast(channel, DI155DigitalIn)._headIndex = 0
                        DirectCast(channel, DI155DigitalIn)._tailIndex = 0
                        DirectCast(channel, DI155DigitalIn)._currentWrapCount = 0
                        DirectCast(channel, DI155DigitalIn)._previousWrapCount = 0
                        DirectCast(channel, DI155DigitalIn)._Available = 0
                    ElseIf TypeOf channel Is DI155FrequencyIn Then
                        'reset local pointers
                        DirectCast(channel, DI155FrequencyIn)._headIndex = 0
                        DirectCast(channel, DI155FrequencyIn)._tailIndex = 0
                        DirectCast(channel, DI155FrequencyIn)._currentWrapCount = 0
                        DirectCast(channel, DI155FrequencyIn)._previousWrapCount = 0
                        DirectCast(channel, DI155FrequencyIn)._Available = 0
                    ElseIf TypeOf channel Is DI155CounterIn Then
                        'reset local pointers
                        DirectCast(channel, DI155CounterIn)._headIndex = 0
                        DirectCast(channel, DI155CounterIn)._tailIndex = 0
                        DirectCast(channel, DI155CounterIn)._currentWrapCount = 0
                        DirectCast(channel, DI155CounterIn)._previousWrapCount = 0
                        DirectCast(channel, DI155CounterIn)._Available = 0
                    End If
                Next
                Return 0
            Catch ex As Exception
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' Sets up scan list for data collection. Calculates proper base sample rate. Populates local _scanList collection of enabled channels.
        ''' Loops through _Channels array and indexed by _scanOrder array.
        ''' Sets _rateDivider memeber based on enabled channels.
        ''' </summary>
        ''' <returns>Number of enabled channels, indicates success or failure.</returns>
        ''' <remarks> DI155-BASE firmware does not support the querysample rate command
        ''' so, the base sample rate calculation is done during the start process.</remarks>
        Private Function SetUpScanList() As Integer
            ' Scan-list positions run from 0 to n - 1 in _Channels slot order and count only
            ' enabled input channels. The decoder and GetInterleavedData both assume samples
            ' arrive in this order. Each slist reply is read and discarded.
            _scanList.Clear()
            'find number of enabled channels and reset buffer pointers
            Dim enabledCount As Integer = 0
            Dim scanlistIndex As Integer = 0
            For Each channel In _Channels
                Dim commandString As String
                Dim responseString As String
                Dim buffer() As Byte
                Dim channelCode As Integer
                Dim readResult As Integer
                If TypeOf channel Is DI155AnalogVoltageIn Then

                    If channel.Enabled Then

                        'add the enabled channel to the scanlist
                        _scanList.Add(channel)

                        'get the type code for the current channel
                        Dim channeltype As Integer = DirectCast(channel, DI155AnalogVoltageIn)._gainIndex

                        'calculate the channel code
                        channelCode = (channeltype << 8) + channel.Number

                        'Add the current channel
                        commandString = "slist " & scanlistIndex & " " & channelCode & vbCr
                        ' Analog and frequency channels send (_gainIndex << 8) + number. Example:
                        ' _gainIndex 2 on channel 3 gives 512 + 3 = 515, sent as "slist 0 515"
                        ' when it is first in the list. Digital and counter channels send the bare
                        ' number.
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))
                        scanlistIndex = scanlistIndex + 1
                        Threading.Thread.Sleep(100)
                        'check for response
                        If _Connection.Available > 0 Then
                            ReDim buffer(_Connection.Available)
                            readResult = _Connection.Read(buffer, 0, _Connection.Available)
                            responseString = System.Text.Encoding.ASCII.GetString(buffer)
                        End If

                        enabledCount = enabledCount + 1
                    End If

                ElseIf TypeOf channel Is DI155DigitalIn Then

                    If channel.Enabled Then

                        'add the enabled channel to the scanlist
                        _scanList.Add(channel)

                        'Add the current channel
                        commandString = "slist " & scanlistIndex & " " & channel.Number & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))
                        scanlistIndex = scanlistIndex + 1
                        Threading.Thread.Sleep(100)
                        'check for response

                        If _Connection.Available > 0 Then
                            ReDim buffer(_Connection.Available)
                            readResult = _Connection.Read(buffer, 0, _Connection.Available)
                            responseString = System.Text.Encoding.ASCII.GetString(buffer)
                        End If

                        enabledCount = enabledCount + 1

                    End If
                ElseIf TypeOf channel Is DI155FrequencyIn Then

                    If channel.Enabled Then

                        'add the enabled channel to the scanlist
                        _scanList.Add(channel)

                        'get the type code for the current channel
                        Dim channeltype As Integer = DirectCast(channel, DI155FrequencyIn)._gainIndex

                        'calculate the channel code
                        channelCode = (channeltype << 8) + channel.Number

                        'Add the current channel
                        commandString = "slist " & scanlistIndex & " " & channelCode & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))
                        scanlistIndex = scanlistIndex + 1
                        Threading.Thread.Sleep(100)
                        'check for response
                        If _Connection.Available > 0 Then
                            ReDim buffer(_Connection.Available)
                            readResult = _Connection.Read(buffer, 0, _Connection.Available)
                            responseString = System.Text.Encoding.ASCII.GetString(buffer)
                        End If

                        enabledCount = enabledCount + 1
                    End If

                ElseIf TypeOf channel Is DI155CounterIn Then

                    If channel.Enabled Then

                        'add the enabled channel to the scanlist
                        _scanList.Add(channel)

                        'Add the current channel
                        commandString = "slist " & scanlistIndex & " " & channel.Number & vbCr
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(commandString), 0, Len(commandString))
                        scanlistIndex = scanlistIndex + 1
                        Threading.Thread.Sleep(100)
                        'check for response

                        If _Connection.Available > 0 Then
                            ReDim buffer(_Connection.Available)
                            readResult = _Connection.Read(buffer, 0, _Connection.Available)
                            responseString = System.Text.Encoding.ASCII.GetString(buffer)
                        End If

                        enabledCount = enabledCount + 1

                    End If
                End If
            Next
            'success or failure indicated by scanlist.count >= 0
            Return _scanList.Count
        End Function
        ''' <summary>
        ''' Processes ascii binary data and populates channel objects with data. 
        ''' Calculates available scans from cumulative available scans 
        ''' minus scans that have been returned as processed ascii data.
        ''' </summary>
        ''' <returns>Number of Scans Available</returns>
        Private Function ProcessAscData() As Integer
            Return _availableScans
        End Function
        ''' <summary>
        ''' Processes binary interleaved, raw data and populates channel objects with data.
        ''' Computes available scans for each channel and returns the integer value. 
        ''' </summary>
        ''' <returns>Number of full interleaved scans.</returns>
        Private Function ProcessBinaryData() As Integer
            Dim e As New NewDataEventArgs
            Dim g As New GapEventArgs

            'Ensure that admin buffers allocated based on number of channels enabled
            If _channelsEnabled > 0 Then

            Else
                ' Until Start has counted the scan-list channels, nothing is read; this also keeps
                ' the divisions below from dividing by zero.
                Return 0 'indicate nothing processed
            End If

            'check to see the proper number of bytes are in serial port buffer
            ' 2 bytes per channel per scans will constitute a full buffer
            Dim fullScans As Integer = _Connection.Available \ (2 * _channelsEnabled) 'number of full scans available to read
            ' This counts samples rather than bytes, and each sample is two
            ' bytes. Example: 4 channels with 1000 bytes waiting give 1000 \ 8 = 125 scans, 500
            ' samples and a 1000-byte read. Bytes of an incomplete scan stay in the connection for
            ' the next pass.
            Dim fullSamplesAvailable As Integer = fullScans * _channelsEnabled 'number of bytes scans * enabled channels
            Dim tempTailIndex As Integer = _DataBuffer.Count - _headIndex
            Dim tempBuffer() As Byte
            Dim bufferIndex As Integer = 0
            Dim localHead As Integer = _headIndex
            Dim channelIndex As Integer = 0
            Try
                If fullScans >= 1 Then
                    ' Reading and decoding share the lock that NumberOfScansAvailable uses. Gap
                    ' events are raised inside this block, so Gap handlers run while the lock is
                    ' held.
                    SyncLock Me
                        'read full data bytes from com port directly 
                        ReDim tempBuffer(2 * fullSamplesAvailable - 1)
                        _Connection.Read(tempBuffer, 0, 2 * fullSamplesAvailable)
                        For bufferIndex = 0 To (fullSamplesAvailable - 1) * 2 Step 2
                            'figure out enabled channel
                            'this process assumes data always starts with channel 0
                            If (localHead Mod _channelsEnabled) = 0 Then
                                'if the first channel, check to see if data corresponds to first channel
                                ' if not process as a gap 
                                If (tempBuffer(bufferIndex) Mod 2 = 1) Then
                                    ' Bit 0 of a sample's first byte marks where a scan starts. It
                                    ' must be 0 on the first channel of the scan list and 1 on
                                    ' every other channel. A mismatch raises Gap with the
                                    ' interleaved position, but decoding carries on at the same
                                    ' position without resynchronising. The same GapEventArgs
                                    ' object is reused for every Gap in one pass.
                                    g.Position = localHead
                                    RaiseEvent Gap(Me, g)
                                End If
                            Else
                                'if not first channel check to see if corresponds to first channel, if it does
                                ' process as a gap
                                If (tempBuffer(bufferIndex) Mod 2 = 0) Then
                                    g.Position = localHead
                                    RaiseEvent Gap(Me, g)
                                End If
                            End If

                            channelIndex = _scanList(localHead Mod _channelsEnabled).Number
                            'correct the channel index if we have a DAC channel between the
                            'analog input and frequency.counter channels
                            If channelIndex > 7 Then
                                ' Example: scan-list channel 9 maps to slot 5.
                                channelIndex = channelIndex - 4
                            End If
                            'check the current enabled channel type to determine processing metod 
                            ' for the current data point           
                            If TypeOf _Channels(channelIndex) Is DI155AnalogVoltageIn Then
                                'get data, buildword for data count secset the value of the correct "Channel" in the buffer to the word

                                _DataBuffer(localHead) = (((CType(tempBuffer(bufferIndex + 1) And 254, Int16)) << 6) Or ((CType(tempBuffer(bufferIndex) And 254, Int16) >> 1))) - 8192
                                'set the data value in channel object 
                                'don't need to worry about intermediate buffer, can send directly to channel
                                DirectCast(_Channels(channelIndex), DI155AnalogVoltageIn)._channelBuffer((localHead \ (_channelsEnabled)) + 0) = _DataBuffer(localHead)
                                ' The sample above uses bits 1 to 7 of each byte. The second byte
                                ' gives bits 7 to 13 and the first byte gives bits 0 to 6, which
                                ' makes a 14-bit code from 0 to 16383. Subtracting 8192 turns it
                                ' into -8192 to 8191. Example: bytes 0x00 then 0x80 give (128 <<
                                ' 6) - 8192 = 0. The channel slot is localHead \ _channelsEnabled,
                                ' which is the scan number.
                                Dim tmp As Integer = localHead \ _channelsEnabled + 1
                                ' Moving one past slot 999,999 wraps to 0, matching the one
                                ' million scans _DataBuffer holds per channel.
                                If tmp >= 1000000 Then tmp = 0
                                DirectCast(_Channels(channelIndex), DI155AnalogVoltageIn)._headIndex = tmp
                                'Kind of sloppy way to control available buffer space
                                If DirectCast(_Channels(channelIndex), DI155AnalogVoltageIn)._tailIndex = DirectCast(_Channels(channelIndex), DI155AnalogVoltageIn)._headIndex Then
                                    ' When the head lands on the unread tail, the tail moves one
                                    ' ahead. The oldest unread value is overwritten instead of the
                                    ' write being refused.
                                    DirectCast(_Channels(channelIndex), DI155AnalogVoltageIn)._tailIndex += 1
                                    If DirectCast(_Channels(channelIndex), DI155AnalogVoltageIn)._tailIndex >= 1000000 Then
                                        DirectCast(_Channels(channelIndex), DI155AnalogVoltageIn)._tailIndex = 0
                                    End If
                                End If
                                'update head pointer
                                localHead = Threading.Interlocked.Increment(localHead)
                                ' On each wrap of the interleaved buffer, every input channel
                                ' receives the device wrap count; ch11 is not updated.
                                If localHead >= _DataBuffer.Length Then
                                    localHead = 0
                                    _currentWrapCount = Threading.Interlocked.Increment(_currentWrapCount)
                                    Threading.Interlocked.Exchange(ch0._currentWrapCount, _currentWrapCount)
                                    ch1._currentWrapCount = _currentWrapCount
                                    ch2._currentWrapCount = _currentWrapCount
                                    ch3._currentWrapCount = _currentWrapCount
                                    ch8._currentWrapCount = _currentWrapCount
                                    ch9._currentWrapCount = _currentWrapCount
                                    ch10._currentWrapCount = _currentWrapCount
                                End If
                            ElseIf TypeOf _Channels(channelIndex) Is DI155DigitalIn Then
                                'get data, build word for data count secset the value of the correct "Channel" in the buffer to the word
                                _DataBuffer(localHead) = CType(tempBuffer(bufferIndex + 1) And 30, Int16) Or (CType(tempBuffer(bufferIndex) And 128, Int16) >> 7)
                                'set the data value in channel object 
                                'don't need to worry about intermediate buffer, can send directly to channel
                                DirectCast(_Channels(channelIndex), DI155DigitalIn)._channelBuffer((localHead \ (_channelsEnabled)) + 0) = _DataBuffer(localHead)
                                ' The sample above is bits 1 to 4 of the second byte kept in place
                                ' (mask 30), plus bit 7 of the first byte moved to bit 0, giving 0
                                ' to 31. Example: bytes 0x80 then 0x06 give 6 Or 1 = 7.
                                DirectCast(_Channels(channelIndex), DI155DigitalIn)._headIndex = ((localHead \ _channelsEnabled) + 1) Mod 1000000
                                'Kind of sloppy way to control available buffer space
                                If DirectCast(_Channels(channelIndex), DI155DigitalIn)._tailIndex = DirectCast(_Channels(channelIndex), DI155DigitalIn)._headIndex Then
                                    DirectCast(_Channels(channelIndex), DI155DigitalIn)._tailIndex += 1
                                    If DirectCast(_Channels(channelIndex), DI155DigitalIn)._tailIndex >= 1000000 Then
                                        DirectCast(_Channels(channelIndex), DI155DigitalIn)._tailIndex = 0
                                    End If
                                End If
                                'update head pointer
                                localHead = localHead + 1
                                If localHead >= _DataBuffer.Length Then
                                    localHead = 0
                                    _currentWrapCount = _currentWrapCount + 1
                                    ch0._currentWrapCount = _currentWrapCount
                                    ch1._currentWrapCount = _currentWrapCount
                                    ch2._currentWrapCount = _currentWrapCount
                                    ch3._currentWrapCount = _currentWrapCount
                                    ch8._currentWrapCount = _currentWrapCount
                                    ch9._currentWrapCount = _currentWrapCount
                                    ch10._currentWrapCount = _currentWrapCount
                                End If
                            ElseIf TypeOf _Channels(channelIndex) Is DI155CounterIn Then
                                'retrieve 16 bit value
                                _DataBuffer(localHead) = (((CType(tempBuffer(bufferIndex + 1) And 254, Int16)) << 6) Or (tempBuffer(bufferIndex) >> 1) And 127)
                                'set the data value in channel object 
                                'don't need to worry about intermediate buffer, can send directly to channel
                                DirectCast(_Channels(channelIndex), DI155CounterIn)._channelBuffer((localHead \ (_channelsEnabled)) + 0) = _DataBuffer(localHead)
                                ' This uses the same 14-bit packing as the analog branch but stays
                                ' unsigned, from 0 to 16383. Because And binds tighter than Or,
                                ' the low part is (first byte >> 1) And 127. Example: bytes 0xFE
                                ' and 0xFE give 16256 Or 127 = 16383.
                                DirectCast(_Channels(channelIndex), DI155CounterIn)._headIndex = ((localHead \ _channelsEnabled) + 1) Mod 1000000
                                'Kind of sloppy way to control available buffer space
                                If DirectCast(_Channels(channelIndex), DI155CounterIn)._tailIndex = DirectCast(_Channels(channelIndex), DI155CounterIn)._headIndex Then
                                    DirectCast(_Channels(channelIndex), DI155CounterIn)._tailIndex += 1
                                    If DirectCast(_Channels(channelIndex), DI155CounterIn)._tailIndex >= 1000000 Then
                                        DirectCast(_Channels(channelIndex), DI155CounterIn)._tailIndex = 0
                                    End If
                                End If
                                'update head pointer
                                localHead = localHead + 1
                                If localHead >= _DataBuffer.Length Then
                                    localHead = 0
                                    _currentWrapCount = _currentWrapCount + 1
                                    ch0._currentWrapCount = _currentWrapCount
                                    ch1._currentWrapCount = _currentWrapCount
                                    ch2._currentWrapCount = _currentWrapCount
                                    ch3._currentWrapCount = _currentWrapCount
                                    ch8._currentWrapCount = _currentWrapCount
                                    ch9._currentWrapCount = _currentWrapCount
                                    ch10._currentWrapCount = _currentWrapCount
                                End If
                            ElseIf TypeOf _Channels(channelIndex) Is DI155FrequencyIn Then
                                'get data, buildword for data count secset the value of the correct "Channel" in the buffer to the word
                                'identical to CounterIn
                                _DataBuffer(localHead) = (((CType(tempBuffer(bufferIndex + 1) And 254, Int16)) << 6) Or (tempBuffer(bufferIndex) >> 1) And 127)
                                'set the data value in channel object 
                                'don't need to worry about intermediate buffer, can send directly to channel
                                DirectCast(_Channels(channelIndex), DI155FrequencyIn)._channelBuffer((localHead \ (_channelsEnabled)) + 0) = _DataBuffer(localHead)
                                ' This is decoded the same way as the counter branch.
                                ' CalculateCalConstants scales the code by InputRange.Maximum /
                                ' 16384.
                                DirectCast(_Channels(channelIndex), DI155FrequencyIn)._headIndex = ((localHead \ _channelsEnabled) + 1) Mod 1000000
                                'Kind of sloppy way to control available buffer space
                                If DirectCast(_Channels(channelIndex), DI155FrequencyIn)._tailIndex = DirectCast(_Channels(channelIndex), DI155FrequencyIn)._headIndex Then
                                    DirectCast(_Channels(channelIndex), DI155FrequencyIn)._tailIndex += 1
                                    If DirectCast(_Channels(channelIndex), DI155FrequencyIn)._tailIndex >= 1000000 Then
                                        DirectCast(_Channels(channelIndex), DI155FrequencyIn)._tailIndex = 0
                                    End If
                                End If
                                'update head pointer
                                localHead = localHead + 1
                                If localHead >= _DataBuffer.Length Then
                                    localHead = 0
                                    _currentWrapCount = _currentWrapCount + 1
                                    ch0._currentWrapCount = _currentWrapCount
                                    ch1._currentWrapCount = _currentWrapCount
                                    ch2._currentWrapCount = _currentWrapCount
                                    ch3._currentWrapCount = _currentWrapCount
                                    ch8._currentWrapCount = _currentWrapCount
                                    ch9._currentWrapCount = _currentWrapCount
                                    ch10._currentWrapCount = _currentWrapCount
                                End If
                            Else
                                'not implemented error
                                Throw New NotImplementedException
                            End If
                        Next
                        'now that data is in an intermediate buffer, get a little higher level and update pointers and available counts
                        _headIndex = localHead
                        ' If the head ends on the interleaved tail, the tail moves one ahead,
                        ' dropping the oldest unread position the same way the per-channel
                        ' branches do.
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex = _interleavedTailIndex + 1
                            If _interleavedTailIndex >= _DataBuffer.Length Then
                                _interleavedTailIndex = 0
                            End If
                        End If
                    End SyncLock
                    'added code to to get the number of scans avaiable from a channel, which handles wrapping and slowdowns
                    SyncLock Me
                        ' The count is taken under the lock, but NewData is raised after the lock
                        ' is released, so NewData handlers can read NumberOfScansAvailable without
                        ' waiting on this pass. A result of -1 never raises NewData unless
                        ' NewDataMinimum is negative.
                        _availableScans = CalculateAvailableScans()
                    End SyncLock
                    'test whether to fire event
                    If _availableScans >= _newDataMinimum Then
                        e.ChannelsEnabled = _channelsEnabled
                        e.Scans = _availableScans
                        RaiseEvent NewData(Me, e)
                    End If
                    'indicate number of bytes processed
                    Return fullSamplesAvailable
                Else
                    'indicate not enough data available
                    Return 0
                End If
                'indicate success, otherwise catch block will send negative value to indicate failure
            Catch ex As Exception
                ' Any exception ends the pass with -1, which OnNewData discards.
                Return -1 'indicate failure
            End Try

        End Function
        ''' <summary>
        ''' Method to calculate the number of scans that are available to be read. 
        ''' Pulls data from intermediate buffer, being read from serial port.
        ''' Handles wrapping and slowdowns by adjusting available points every time a channel overwrites an unread element.
        ''' </summary>
        ''' <returns>Number of scans available or -1 to indicate an error.</returns>
        ''' <remarks>Need to bee locked when called.</remarks>
        Private Function CalculateAvailableScans() As Integer
            ' Example with no wrap: head 4000, tail 1000 and 3 channels give 3000 \ 3 = 1000
            ' scans. When the previous wrap count is one behind and head < tail, the result is
            ' 1,000,000 - (tail - head) \ n. For example, tail 3,000,000, head 600,000 and n = 4
            ' give 1,000,000 - 600,000 = 400,000. The case order matters: two or more wraps behind
            ' is tested before one behind, and a previous count ahead of the current one gives -1.
            Try
                If _channelsEnabled = 0 Then
                    'no data for disabled channel
                    Return 0
                Else
                    If _channelsEnabled < 0 Then
                        Return -1
                    End If
                End If
                'otherwise proceed with calculation
                Select Case _previousWrapCount
                    Case _currentWrapCount
                        'we have not wrapped yet, just divide the number of data points between
                        ' the head and tail by the number of enabled channels
                        Dim scansAvailable As Integer = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                        If scansAvailable < 0 Then scansAvailable = 0
                        Return scansAvailable
                    Case Is < _currentWrapCount - 1
                        'indicate there is a wrap and we have fallen behind more than one buffer's worth
                        Dim scansAvailable As Integer = 1000000
                        If scansAvailable < 0 Then scansAvailable = 0
                        Return scansAvailable
                    Case Is < _currentWrapCount
                        If _headIndex >= _interleavedTailIndex Then
                            Return 1000000
                        Else
                            'Return the remainder of the current buffer, plus the head of the new
                            Dim scansAvailable As Integer = 1000000 - ((_interleavedTailIndex - _headIndex) \ _channelsEnabled)
                            If scansAvailable < 0 Then scansAvailable = 0
                            Return scansAvailable
                        End If
                    Case Else
                        Return -1 'indicate error
                End Select
            Catch ex As Exception
                Dim msgTest As String = ex.Message
                Return -1
            End Try

        End Function
        Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer
            Dim result As Integer = 0
            For Each channel In scanList
                ' Example: a range of -10 to 10 V gives 20 / 16384, about 0.00122 V per code, one
                ' step of the 14-bit analog samples. Entries that implement these interfaces are
                ' cast to the DI155 classes, so any other implementer makes DirectCast throw out
                ' of Start.
                If GetType(IAnalogVoltage).IsAssignableFrom(channel.GetType) Then
                    Dim maxValue As Double = DirectCast(channel, DI155AnalogVoltageIn).InputRange.Maximum
                    Dim minValue As Double = DirectCast(channel, DI155AnalogVoltageIn).InputRange.Minimum
                    Dim slope As Double = (maxValue - minValue) / (2 ^ 14)
                    DirectCast(channel, DI155AnalogVoltageIn)._slope = slope
                End If
                If GetType(IFrequency).IsAssignableFrom(channel.GetType) Then
                    Dim maxValue As Double = DirectCast(channel, DI155FrequencyIn).InputRange.Maximum
                    Dim minValue As Double = DirectCast(channel, DI155FrequencyIn).InputRange.Minimum
                    ' This scale starts from zero. Example: a Maximum of 10000 Hz gives 10000 /
                    ' 16384, about 0.61 Hz per code.
                    Dim slope As Double = maxValue / (2 ^ 14)
                    DirectCast(channel, DI155FrequencyIn)._slope = slope
                End If
            Next
            Return result
        End Function
        ''' <summary>
        ''' If set commmand is used to turn on device definition info in response to the Info 6 command. 
        ''' Coknows how to interpret information. Will setup connection using SerialPort that is uncoded in UsbConnection object.
        ''' </summary>
        ''' <returns>String containing serial number or cnull if not available</returns>
        ''' <remarks>Will setup connection if not present. Changes connection object. Usually doubel use does not need the connection.
        ''' Assumes that the ASCII command set is enabled.</remarks>
        Private Function GetSerialNumber() As String
            Dim returnString As String
            Try
                Dim wasConnected As Boolean = False
                'setup connection. If already connected. Use that one
                If _Connection.IsConnected Then
                    wasConnected = True
                Else
                    wasConnected = False
                    _Connection.Connect()
                End If
                ' Discarding the input buffer drops any stream bytes waiting in the port, so
                ' SerialNumber does not call this during acquisition.
                _Connection._SerialPort.DiscardInBuffer()
                'send command
                _Connection._SerialPort.Write("info 6" & Chr(13))
                'start timer, if timer runs for three seconds exit and return null
                Dim timer As New Stopwatch
                timer.Start()

                ' This waits for at least 12 bytes, polling every 10 ms, and returns Nothing after
                ' 3 s.
                While _Connection._SerialPort.BytesToRead < 12
                    If timer.ElapsedMilliseconds > 3000 Then
                        'took too long to return, exit and indicate failure
                        Return Nothing
                    End If
                    System.Threading.Thread.Sleep(10)
                End While
                timer.Stop()
                returnString = _Connection._SerialPort.ReadExisting()
                ' The serial number is the 8 characters starting 7 after the start of the "info 6"
                ' echo, which skips the echo and one separator. A reply shorter than 18
                ' characters, or too short after the echo, yields "".
                If Len(returnString) >= 18 Then
                    Try
                        Dim index As Integer = returnString.IndexOf("info 6")
                        returnString = returnString.Substring(index + 7, 8)
                    Catch ex As Exception
                        returnString = ""
                    End Try
                Else
                    returnString = ""

                End If

                Return returnString
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#End Region

        Private Sub DI155_Gap(sender As Object, e As EventArgs) Handles Me.Gap

        End Sub
        Private Sub DI155_NewData(sender As Object, e As EventArgs) Handles Me.NewData

        End Sub

#Region "Contstants"
        Friend Const ModelName As String = "DI-155"
#End Region


#Region "Field Variables"
        'collection of channels
        Private _Channels(7) As IChannel
        'default sample rate
        Private _SampleRate As Double
        'description
        Private _Description As String
        'tracks user start and stop commands
        Private _Running As Boolean
        'Communicaitons object
        Public WithEvents _Connection As UsbConnection
        'command buffer
        Friend _commandBuffer() As Byte
        'tracks whether we are acquiring or just flushing the buffer
        Private _acquiring As Boolean = False
        'data buffer
        Private _DataBuffer() As Short
        'tracks number of enabled channels
        Friend _channelsEnabled As Integer = 0
        'tracks the srate divider sent to the device
        Private _rateDivider As Integer = 0
        'tracks the index for available (unread) data
        Private _headIndex As Integer = 0
        'trackes the "tail" of unread data for the interleaved buffer
        Friend _interleavedTailIndex As Integer = 0
        'tracks the current wrap count to find out if we have lost data
        Friend _currentWrapCount As Integer = 0
        'tracks the previous wrap count to find out if we have lost data
        Friend _previousWrapCount As Integer = 0
        'tracks the number of scans avaiable for reading
        Private _availableScans As Integer = 0
        'tracks the number of interleaved scan required before running the NewData event
        Private _newDataMinimum As Integer = 0
        'collection of enabled channels in scan order
        Private _scanList As List(Of IChannel)
        'list of device gains stored as individual variables
        Private _gainList() As Double
        'list of device offsets stored as individual variables
        Private _offsetList() As Double
        'ascii data buffer
        Private _asciData As String = ""
        'tracks the index of the next gain/range to be evaluated
        Private _gainIndex As Integer = 0
        'tracks the current base clock rate
        Private _BaseClockFrequency As Double
        'collection of clock devisers
        Private _ClockDivider As List(Of Double)
        'channel objects
        Private ch0 As DI155AnalogVoltageIn
        Private ch1 As DI155AnalogVoltageIn
        Private ch2 As DI155AnalogVoltageIn
        Private ch3 As DI155AnalogVoltageIn
        Private ch8 As DI155DigitalIn
        Private ch9 As DI155FrequencyIn
        Private ch10 As DI155CounterIn
        Private ch11 As DI155DigitalOut
        Friend Lockobject As New Object()
        Private _serialNumber As String 'serail number
#End Region
    End Class
End Namespace
