Imports System.Text
Imports Pribero.Channels
Imports Pribero.Connections
Namespace Devices
''' <summary>
''' Implements the DI-808 device
''' </summary>
''' <remarks>The DI-808 speaks the same ASCII protocol as the DI-2008, and all traffic goes through
''' IConnectionIO, so the device works over a UsbConnection or a TCPConnection.</remarks>
Public Class DI808
    Implements IDevice


    Friend Const ModelName As String = "DI-808"

    Private _Channels(12) As IChannel
    Friend _SampleRatePerChannel As Double
    Private _Description As String
    Private _Running As Boolean
    Public WithEvents _Connection As IConnection = Nothing
    Private _acquiring As Boolean = False
    Private _DataBuffer() As Int16
    Friend _channelsEnabled As Integer = 0
    Private _headIndex As Integer = 0
    Friend _interleavedTailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _availableScans As Integer = 0
    Private _newDataMinimum As Integer = 0
    Friend _scanList As New List(Of IChannel)
    Private _BaseClockFrequency As Double = 8000
    Private _ClockDivider As List(Of Double)

    'Sample rate divider settings
    Friend _SF As Integer
    Friend _AF As Integer
    Friend _Sinc4 As Integer


    ''' <summary>
    ''' The device starts with channels 0 to 7 as analog voltage inputs, 8 to 11 as digital inputs,
    ''' 12 as a counter input, no connection (set Connection) and a single rate divider of 80.
    ''' </summary>
    Public Sub New()
        Array.Clear(_Channels, 0, _Channels.Count)

        'Set up analog channel array
        For number As Integer = 0 To 7
            Dim analog As New DI808AnalogVoltageIn(Me)
            analog._Number = number
            _Channels(number) = analog
        Next

        'Set up digital channel array
        For number As Integer = 8 To 11
            Dim digital As New DI808DigitalIn(Me)
            digital._Number = number
            _Channels(number) = digital
        Next

        'Counter after the digital inputs
        Dim counter As New DI808CounterIn(Me)
        counter._Number = 12
        _Channels(12) = counter

        _Description = ""
        _Running = False
        _acquiring = False
        _availableScans = 0
        _newDataMinimum = 0
        _BaseClockFrequency = 8000
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(80)

        _serialNumber = ""
    End Sub


    ''' <summary>
    ''' Returns a copy, so replacing list entries does not change the device; the channel objects
    ''' themselves are shared.
    ''' </summary>
    Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
        Get
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property


    Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get
            Return _Running
        End Get
    End Property

    ''' <summary>Gets the baseclock frequency</summary>
    ''' <returns>the base frequency in Hz</returns>
    ''' <remarks>The frequency must be used with the multiplier.  
    ''' DI808 base frequency is 8kHz</remarks>
    Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return _BaseClockFrequency
        End Get
    End Property
    ''' <summary>Gets the fixed set of burst divider factors</summary>
    ''' <returns>The fixed set of available multipliers (a single factor of 80).</returns>
    Public ReadOnly Property BurstRateDivider As List(Of Double) Implements IDevice.BurstRateDivider
        Get
            Return New List(Of Double)(_ClockDivider)
        End Get
    End Property



    Private _serialNumber As String
    Public ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
        Get
            ' An empty result is not cached, so the device is queried again on the next read.
            If _serialNumber = "" Then
                _serialNumber = GetSerialNumber()
            End If
            Return _serialNumber
        End Get
    End Property

    ''' <summary>
    ''' Property for getting and setting the IConnection for this device.
    ''' </summary>
    ''' <value>An object supporting IConnection</value>
    ''' <returns>An object supporting IConnection</returns>
    ''' <remarks>After setting a new connection, connect by calling Connect() to the device.
    ''' The connection must also implement IConnectionIO.</remarks>
    Public Property Connection As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(ByVal newConnection As IConnection)
            _Connection = newConnection
            If _Connection IsNot Nothing Then
                AddHandler CType(_Connection, IConnectionIO).NewData, AddressOf OnNewData
            End If
        End Set
    End Property


    Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum
        End Get
        Set(value As Integer)
            _newDataMinimum = value
        End Set
    End Property

    Public ReadOnly Property NumberOfScansAvailable As Integer
        Get
            ' Locks the same object as ProcessBinaryData, so head, tail and wrap counts are read
            ' together.
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock
        End Get
    End Property


    ''' <summary>Changes the channels type to the requested type and number</summary>
    ''' <param name="number">Channel number that should be changed to another type</param>
    ''' <param name="newType">Type of channel to instantiate.  Please see channels namespace</param>
    ''' <returns><c>True</c> if the channel was replaced.  False otherwise</returns>
    ''' <remarks>The new channel retains the same channel number but no calibration is preserved.
    ''' Analog voltage and thermocouple types are accepted on 0 to 7, digital input and counter
    ''' types on 8 to 11. Any other type or number returns False with no change.</remarks>
    Public Function ChangeChannelType(number As Integer, newType As Type) As Boolean Implements IDevice.ChangeChannelType
        If newType Is GetType(DI808AnalogVoltageIn) Then
            If number < 0 Or number > 7 Then Return False
            Dim channel As New DI808AnalogVoltageIn(Me)
            channel._Number = number
            _Channels(number) = channel
        ElseIf newType Is GetType(DI808ThermocoupleIn) Then
            If number < 0 Or number > 7 Then Return False
            Dim channel As New DI808ThermocoupleIn(Me)
            channel._Number = number
            _Channels(number) = channel
        ElseIf newType Is GetType(DI808DigitalIn) Then
            If number < 8 Or number > 11 Then Return False
            Dim channel As New DI808DigitalIn(Me)
            channel._Number = number
            _Channels(number) = channel
        ElseIf newType Is GetType(DI808CounterIn) Then
            If number < 8 Or number > 11 Then Return False
            Dim channel As New DI808CounterIn(Me)
            channel._Number = number
            _Channels(number) = channel
        Else : Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A missing connection or any exception from Connect is reported as GeneralFailure, not
    ''' thrown.
    ''' </summary>
    Public Function Connect() As StartResultCode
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
    Public Function Disconnect() As StartResultCode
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

    Public Function Start() As StartResultCode Implements IDevice.Start
        Dim s, chanString As String
        Dim sampleDivider As Integer

        ' Indices, wrap counts and per-channel rings are zeroed before any command is sent, so the
        ' first streamed sample maps to the first scan-list entry.
        _headIndex = 0
        _interleavedTailIndex = 0

        'reset buffer and channel parameters
        _availableScans = 0
        _previousWrapCount = 0
        _currentWrapCount = 0
        ResetChannels()

        ' Only channels 0 to 7 are counted for the rate derivation.
        Dim maxChannels As Integer = GetMaxChannelsEnabled()
        DeriveSampleRate(_SampleRatePerChannel, maxChannels, _SF, _AF, _Sinc4)
        ' SF in the low byte, AF from bit 8 and Sinc4 at bit 12.
        sampleDivider = (_Sinc4 * 4096) + (_AF * 256) + _SF
        Dim actualSampleRate As Integer
        If _AF = 0 Then
            actualSampleRate = 8000 \ (_SF + 1)
        Else
            actualSampleRate = (8000 \ ((_SF + 1) * (_AF + 3)))
        End If
        ' The rate sent is floored at 5.
        If actualSampleRate < 5 Then
            actualSampleRate = 5
        End If

        ' Str supplies the separating spaces: "xrate 4099 2000" followed by a carriage return.
        chanString = "xrate" & Str(sampleDivider) & " " & Str(actualSampleRate) & vbCr
        Dim bytes As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(chanString)
        CType(_Connection, IConnectionIO).Write(bytes, 0, Len(chanString))
        System.Threading.Thread.Sleep(1000)


        Dim retval As Integer = SetUpScanList()
        ' With no enabled channels, the previous _channelsEnabled is kept.
        If retval > 0 Then _channelsEnabled = retval

        're-allocate input buffer memory
        'set sufficient buffer for up to one million scans
        ReDim _DataBuffer(_channelsEnabled * 1000000 - 1)

        System.Threading.Thread.Sleep(1000)

        ' Runs after SetUpScanList because it walks the freshly built _scanList.
        CalculateCalConstants(_scanList)

        'discard any responses still waiting before the "start"
        If CType(_Connection, IConnectionIO).Available > 0 Then
            Dim iBytes As Integer = CType(_Connection, IConnectionIO).Available
            Dim staleBytes(iBytes - 1) As Byte
            CType(_Connection, IConnectionIO).Read(staleBytes, 0, iBytes)
        End If
        s = "start" & vbCr
        CType(_Connection, IConnectionIO).Write(System.Text.ASCIIEncoding.ASCII.GetBytes(s), 0, Len(s))

        ' OnNewData ignores incoming bytes until this flag is set.
        _acquiring = True
        _Running = True
        Return StartResultCode.Success

    End Function


    Public Sub [Stop]() Implements IDevice.[Stop]
        ' Acquisition is flagged off before "stop" is sent, so OnNewData stops parsing. Bytes
        ' still arriving in the next 100 ms are read and discarded.
        _acquiring = False
        _Running = False

        Dim s As String = "stop" & vbCr
        CType(_Connection, IConnectionIO).Write(System.Text.ASCIIEncoding.ASCII.GetBytes(s), 0, Len(s))
        System.Threading.Thread.Sleep(100)
        If CType(_Connection, IConnectionIO).Available > 0 Then
            Dim iBytes As Integer = CType(_Connection, IConnectionIO).Available
            Dim staleBytes(iBytes - 1) As Byte
            CType(_Connection, IConnectionIO).Read(staleBytes, 0, iBytes)
        End If
    End Sub

    ''' <summary>Transfers data from the device buffer into the user defined array.</summary> 
    ''' <typeparam name="T">The type of data in the array.</typeparam>
    ''' <param name="buffer">An array of <typeparamref name="T"/> containig the transferred data</param>
    ''' <param name="offset">The zero-based position to begin writing to the buffer.</param>
    ''' <param name="scans">The total number of scans to read.  Each channel number of samples is read.</param>
    ''' <returns><c>-1</c> on error.  Number of scans read for each channel on success</returns>
    ''' <remarks>To find the number of scans available use <see cref="Pribero.Devices.DI808.NumberOfScansAvailable" /> property.
    ''' Output is scan-major: with 2 channels and 3 scans the order from offset is c0, c1, c0, c1,
    ''' c0, c1. The buffer is circular; no attempt is made to determine whether data has been
    ''' overwritten.</remarks>
    Public Function GetInterleavedData(Of T)(buffer() As T, offset As Integer, scans As Integer) As Integer Implements IDevice.GetInterleavedData
        Try
            Dim numberOfAvailableScans As Integer = 0
            Dim index As Integer = offset
            Dim a As Integer = 0
            Dim b As Integer = 0
            Dim queueList As New List(Of Queue(Of Int16))
            Dim channel As IIn
            ' Where the interleaved reader stood before this read.
            Dim tailBefore As Integer = _interleavedTailIndex

            Dim tempBuffer() As Int16
            'Collect data into the queueList array from each enabled channel
            For Each channel In Channels()
                If channel.Enabled Then
                    'wait until enough scans are available; 10 s with no new scan gives -1
                    numberOfAvailableScans = WaitForScans(channel, scans, numberOfAvailableScans)
                    If numberOfAvailableScans < scans Then Return -1
                    ReDim tempBuffer(scans)
                    channel.GetData(tempBuffer, 0, scans)
                    Dim channelQueue As New Queue(Of Int16)(tempBuffer)
                    queueList.Add(channelQueue)
                End If
            Next

            'For each channel copy into caller's buffer
            Dim m As Integer = scans - 1
            Dim n As Integer = _channelsEnabled - 1
            For a = 0 To m
                For b = 0 To n
                    buffer.SetValue(queueList(b).Dequeue, index)
                    index += 1
                Next
            Next

            ' The channels' GetData have moved _interleavedTailIndex. As they do for their own
            ' rings, the reader is on the writer's lap again once it reaches or passes the ring end.
            SyncLock Me
                If tailBefore + scans * _channelsEnabled >= _channelsEnabled * 1000000 Then
                    _previousWrapCount = _currentWrapCount
                ElseIf _previousWrapCount + 1 < _currentWrapCount Then
                    If _headIndex > _interleavedTailIndex Then
                        _previousWrapCount = _currentWrapCount
                    Else
                        _previousWrapCount = _currentWrapCount - 1
                    End If
                End If
            End SyncLock

            ' After the loop, a equals scans.
            Return a

        Catch ex As Exception
            ' A buffer that is too short, or one whose element type cannot take an Int16, ends
            ' here with -1.
            Return -1
        End Try
    End Function

    ''' <summary>This event is raised when new data has been received from the device.</summary>
    Public Event NewData As NewDataEventHandler Implements IDevice.NewData
    ''' <summary>This event is raised when data was lost between the device and host.</summary>
    Public Event Gap As GapEventHandler Implements IDevice.Gap

    ''' <summary>
    ''' This is the flash byte offset of the description; StoreToFlash splits it into block 1024,
    ''' position 0.
    ''' </summary>
    Private Const DI808_DESCRIPTION_OFFSET As Integer = 1024
    ''' <summary>
    ''' This property is used to set or get a string value used that the user may 
    ''' wish to identify which device this is.  This function restricts the decription to 16
    ''' characters.  If longer than 16, it only uses the first 16.  If shorter than 16
    ''' spaces are added until 16 characters.
    ''' </summary>
    Public Property Description As String
        Get
            Return GetDescription()
        End Get
        Set(value As String)
            Dim result As Integer
            Dim str As String = ""
            If value.Length > 16 Then
                str = value.Substring(0, 16)
            ElseIf value.Length < 16 Then
                str = value + Space(16 - value.Length)
            Else : str = value
            End If

            result = StoreToFlash(str, DI808_DESCRIPTION_OFFSET)

            _Description = str
        End Set
    End Property



    ''' <summary>
    ''' Called when new data is available.
    ''' </summary>
    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
        If _acquiring Then
            ' The pause lets more of the stream arrive. Bytes past the last whole scan stay
            ' queued for the next event.
            Threading.Thread.Sleep(10)
            Dim retVal As Integer = ProcessBinaryData()
        Else
            'no processing outside of acquisition
        End If


    End Sub
    ''' <summary>
    '''    Notifies of lost data
    '''  </summary>
    Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Gap(Me, e)

    End Sub

    ''' <summary>Derives the closest rate possible related to the 8kHz base clock frequency.
    ''' Used in Start()</summary>
    ''' <remarks>It reports the SF, AF and Sinc4 values so they can be combined into the divisor
    ''' that is passed to the device. SF, AF and Sinc4 are all set on every call.</remarks>
    Public Function DeriveSampleRate(ByVal SampleRate As Double, _
                                     ByVal ChannelCount As Integer, _
                                     ByRef SF As Integer, _
                                     ByRef AF As Integer, _
                                     ByRef Sinc4 As Integer) As Double

        Dim resultAF, resultSF As Integer
        Dim resSampleRate As Double = SampleRate
        Dim sfValue As Double

        'with more than one channel the rate is scaled by 10
        If ChannelCount > 1 Then
            resSampleRate = SampleRate * 10
        End If

        If (resSampleRate > 64) And (ChannelCount = 1) Then
            sfValue = 8000 / resSampleRate - 1
            sfValue = Math.Round(sfValue, MidpointRounding.AwayFromZero)
            resultAF = 0
            resultSF = CInt(sfValue)
        ElseIf ((resSampleRate * 10 * ChannelCount) >= 500) And (ChannelCount > 1) Then
            sfValue = 8000 / resSampleRate / ChannelCount - 1
            sfValue = Math.Round(sfValue, MidpointRounding.AwayFromZero)
            resultAF = 0
            resultSF = CInt(sfValue)
        Else
            'we have a slow one: keep the AF and SF whose rate is nearest the (scaled) request,
            'stopping at an exact match. The first candidate always beats the starting error.
            Dim diff As Double = Double.MaxValue
            Dim tempAF As Integer
            For tempAF = 1 To 15
                sfValue = 8000 / resSampleRate / (tempAF + 3) - 1
                sfValue = Math.Round(sfValue, MidpointRounding.AwayFromZero)
                If (sfValue > 123) Then
                    sfValue = 123
                End If

                Dim rateError As Double = resSampleRate - 8000 / (sfValue + 1) / (tempAF + 3)

                If rateError = 0 Then
                    resultAF = tempAF
                    resultSF = CInt(sfValue)
                    Exit For
                End If
                If Math.Abs(rateError) < Math.Abs(diff) Then
                    diff = rateError
                    resultAF = tempAF
                    resultSF = CInt(sfValue)
                End If
            Next
        End If

        SF = resultSF
        AF = resultAF

        'Return the approximation
        If (AF = 0) Then
            ' With AF 0, SF never drops below 3, so the fastest rate is 8000 / 4 = 2000. An SF
            ' below 16 turns Sinc4 on, otherwise off.
            If SF < 3 Then
                SF = 3
            End If
            If SF < 16 Then
                Sinc4 = 1
            Else
                Sinc4 = 0
            End If
            Return 8000.0 / (SF + 1)
        Else
            Sinc4 = 0
            Return (8000.0 / (AF + 3) / (SF + 1))
        End If

    End Function


    Friend Function GetActualSampleRate(ByVal SampleRate As Double, ByVal ChannelCount As Integer) As Double
        Dim returnValue As Double = 0
        ' The aggregate rate is split over the channels. A channel count of zero or less gives -1.
        If (ChannelCount > 0) Then
            If _AF > 0 Then
                returnValue = _BaseClockFrequency / (_SF + 1) / (_AF + 3)
                Return returnValue / ChannelCount
            Else
                returnValue = _BaseClockFrequency / (_SF + 1)
                Return returnValue / ChannelCount

            End If
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' The number of enabled channels among 0 to 7.
    ''' </summary>
    Friend Function GetMaxChannelsEnabled() As Integer
        Dim maxChannels As Integer = 0
        For I As Integer = 0 To 7
            If _Channels(I).Enabled Then
                maxChannels += 1
            End If
        Next

        Return maxChannels
    End Function


    Private Function CalculateAvailableScans() As Integer
        Try
            ' An empty scan list reports no data before the divisions below.
            If _channelsEnabled = 0 Then Return 0
            If _channelsEnabled < 0 Then Return -1

            Select Case _previousWrapCount
                Case _currentWrapCount
                    ' Same wrap: the scans between tail and head.
                    Dim scansAvailable As Integer = (_headIndex - _interleavedTailIndex) \ _channelsEnabled

                    If scansAvailable < 0 Then
                        scansAvailable = 0
                    End If
                    Return scansAvailable

                ' Two or more wraps behind: the whole 1,000,000-scan capacity.
                Case Is < _currentWrapCount - 1
                    Return 1000000

                Case Is < _currentWrapCount
                    ' One wrap behind, with the head at or past the tail, means the buffer is full.
                    If _headIndex >= _interleavedTailIndex Then
                        Return 1000000
                    Else
                        ' Otherwise the unread part spans the end of the buffer.
                        Dim scansAvailable As Integer = 1000000 - (_interleavedTailIndex - _headIndex) \ _channelsEnabled

                        If scansAvailable < 0 Then
                            scansAvailable = 0
                        End If
                        Return scansAvailable
                    End If

                Case Else
                    ' error condition
                    Return -1

            End Select


        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reads the 16-character description: a NUL byte followed by "A9" is sent, and the 16
    ''' characters after the echoed "A9" are returned. A reply under 19 characters gives "".
    ''' </summary>
    Private Function GetDescription() As String
        Dim s As String = Chr(0) & "A9"
        Dim bytes As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(s)
        CType(_Connection, IConnectionIO).Write(bytes, 0, Len(s))

        System.Threading.Thread.Sleep(100)
        s = ReadReply()
        If Len(s) >= (17 + 2) Then
            Try
                Dim i As Integer = s.IndexOf("A9")
                s = s.Substring(i + 2, 16)
            Catch ex As Exception
                s = ""
            End Try
        Else
            s = ""

        End If

        Return s
    End Function

    ''' <summary>
    ''' Reads the serial number: a NUL byte followed by "N0" is sent; one character after the
    ''' echoed "N0" is skipped and the next 8 are returned. A reply under 12 characters gives "".
    ''' </summary>
    Private Function GetSerialNumber() As String
        Dim result As String = Chr(0) & "N0"

        Dim bytes() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(result)
        CType(_Connection, IConnectionIO).Write(bytes, 0, Len(result))

        System.Threading.Thread.Sleep(100)
        result = ReadReply()

        If Len(result) >= (10 + 2) Then
            Try
                Dim i As Integer = result.IndexOf("N0")
                result = result.Substring(i + 3, 8)
            Catch ex As Exception
                result = ""
            End Try
        Else
            result = ""
        End If

        Return result

    End Function

    ''' <summary>
    ''' Reads whatever bytes are waiting on the connection as ASCII text, or "" if none are.
    ''' </summary>
    Private Function ReadReply() As String
        Dim reply As String = ""
        Dim iBytes As Integer = CType(_Connection, IConnectionIO).Available
        If iBytes > 0 Then
            Dim bytes(iBytes - 1) As Byte
            CType(_Connection, IConnectionIO).Read(bytes, 0, iBytes)
            reply = System.Text.Encoding.ASCII.GetString(bytes)
        End If
        Return reply
    End Function


    Private Function ResetChannels() As Integer
        Try
            Dim chan As IChannel
            _scanList.Clear()

            For Each chan In _Channels
                If TypeOf chan Is DI808AnalogVoltageIn Then
                    CType(chan, DI808AnalogVoltageIn)._headIndex = 0
                    CType(chan, DI808AnalogVoltageIn)._tailIndex = 0
                    CType(chan, DI808AnalogVoltageIn)._currentWrapCount = 0
                    CType(chan, DI808AnalogVoltageIn)._previousWrapCount = 0
                    CType(chan, DI808AnalogVoltageIn)._Available = 0
                ElseIf TypeOf chan Is DI808DigitalIn Then
                    CType(chan, DI808DigitalIn)._headIndex = 0
                    CType(chan, DI808DigitalIn)._tailIndex = 0
                    CType(chan, DI808DigitalIn)._currentWrapCount = 0
                    CType(chan, DI808DigitalIn)._previousWrapCount = 0
                    CType(chan, DI808DigitalIn)._Available = 0
                ElseIf TypeOf chan Is DI808ThermocoupleIn Then
                    CType(chan, DI808ThermocoupleIn)._headIndex = 0
                    CType(chan, DI808ThermocoupleIn)._tailIndex = 0
                    CType(chan, DI808ThermocoupleIn)._currentWrapCount = 0
                    CType(chan, DI808ThermocoupleIn)._previousWrapCount = 0
                    CType(chan, DI808ThermocoupleIn)._Available = 0
                ElseIf TypeOf chan Is DI808CounterIn Then
                    CType(chan, DI808CounterIn)._headIndex = 0
                    CType(chan, DI808CounterIn)._tailIndex = 0
                    CType(chan, DI808CounterIn)._currentWrapCount = 0
                    CType(chan, DI808CounterIn)._previousWrapCount = 0
                    CType(chan, DI808CounterIn)._Available = 0
                End If
            Next

            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Gives every channel ring the device's wrap count; called when the interleaved ring wraps,
    ''' which is when the 1,000,000-entry channel rings wrap too.
    ''' </summary>
    Private Sub SetChannelWrapCounts()
        For Each chan As IChannel In _Channels
            If TypeOf chan Is DI808AnalogVoltageIn Then
                CType(chan, DI808AnalogVoltageIn)._currentWrapCount = _currentWrapCount
            ElseIf TypeOf chan Is DI808DigitalIn Then
                CType(chan, DI808DigitalIn)._currentWrapCount = _currentWrapCount
            ElseIf TypeOf chan Is DI808ThermocoupleIn Then
                CType(chan, DI808ThermocoupleIn)._currentWrapCount = _currentWrapCount
            ElseIf TypeOf chan Is DI808CounterIn Then
                CType(chan, DI808CounterIn)._currentWrapCount = _currentWrapCount
            End If
        Next
    End Sub


    Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer
        For Each chan As IChannel In scanList
            ' Maps the 16-bit count range onto the input span, with the offset at the midpoint.
            If TypeOf chan Is DI808AnalogVoltageIn Then
                Dim max As Double = CType(chan, DI808AnalogVoltageIn).InputRange.Maximum
                Dim min As Double = CType(chan, DI808AnalogVoltageIn).InputRange.Minimum
                CType(chan, DI808AnalogVoltageIn)._slope = (max - min) / 65536
                CType(chan, DI808AnalogVoltageIn)._offset = (max + min) / 2
            ElseIf TypeOf chan Is DI808ThermocoupleIn Then
                Dim max As Double = CType(chan, DI808ThermocoupleIn).InputRange.Maximum
                Dim min As Double = CType(chan, DI808ThermocoupleIn).InputRange.Minimum
                CType(chan, DI808ThermocoupleIn)._slope = (max - min) / 65536
                CType(chan, DI808ThermocoupleIn)._offset = (max + min) / 2
            End If
        Next

        Return 0
    End Function


    ''' <summary>
    ''' Stores one sample at scanIndex in a channel's 1,000,000-entry ring and moves its head on,
    ''' wrapping at the ring end. When the head catches the tail, the tail moves forward one place
    ''' (also wrapping at the ring end) and the oldest sample is dropped.
    ''' </summary>
    Private Sub PutSample(ByVal ring() As Short, ByRef head As Integer, ByRef tail As Integer, _
                          ByVal scanIndex As Integer, ByVal sample As Int16)
        ring(scanIndex) = sample
        head = scanIndex + 1
        If head >= 1000000 Then                         'Wrap around if needed
            head = 0
        End If
        If tail = head Then
            tail += 1
            If tail >= 1000000 Then
                tail = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes the whole scans waiting on the connection into the interleaved ring and the
    ''' channels' rings, then raises NewData. Returns the number of samples read, 0 if none, or -1
    ''' on error.
    ''' </summary>
    Private Function ProcessBinaryData() As Integer
        Dim e As New NewDataEventArgs
        Dim tempChannelsEnabled, numberOfScans, numberOfSamples As Integer

        tempChannelsEnabled = _channelsEnabled

        If tempChannelsEnabled <= 0 Then
            Return 0
        End If

        ' Whole scans only: with 4 channels and 21 bytes waiting, 21 \ 8 = 2 scans, so 8 samples
        ' (16 bytes) are read and the last 5 bytes stay queued for the next event.
        numberOfScans = CType(_Connection, IConnectionIO).Available \ (2 * tempChannelsEnabled)

        numberOfSamples = numberOfScans * tempChannelsEnabled

        Dim channelNumber As Integer = 0
        Dim threadSafeHead, scanIndex As Integer
        Dim bytes() As Byte
        Dim sample As Int16
        Dim channel As IChannel

        Try
            If numberOfScans >= 1 Then
                SyncLock Me
                    threadSafeHead = _headIndex

                    ReDim bytes(numberOfSamples * 2 - 1)
                    'Read everything into a local buffer
                    CType(_Connection, IConnectionIO).Read(bytes, 0, numberOfSamples * 2)

                    For V As Integer = 0 To (numberOfSamples - 1) * 2 Step 2

                        ' The channel for each sample comes from its interleaved position modulo
                        ' the channel count; the per-channel index is the scan number.
                        channelNumber = _scanList(threadSafeHead Mod tempChannelsEnabled).Number
                        channel = _Channels(channelNumber)
                        scanIndex = threadSafeHead \ tempChannelsEnabled

                        If TypeOf channel Is DI808DigitalIn Then
                            ' Digital samples keep two bits only: bit 1 of the high byte stays bit
                            ' 1, and bit 7 of the low byte becomes bit 0.
                            sample = CType(bytes(V + 1) And &H2, Int16) Or CType(((bytes(V) And &H80) >> 7), Int16)
                        Else
                            ' 16-bit samples arrive low byte first, so &H34 then &H12 give &H1234.
                            sample = CType(bytes(V + 1), Int16) << 8 Or bytes(V)
                        End If
                        _DataBuffer(threadSafeHead) = sample

                        If TypeOf channel Is DI808AnalogVoltageIn Then
                            With CType(channel, DI808AnalogVoltageIn)
                                PutSample(._channelBuffer, ._headIndex, ._tailIndex, scanIndex, sample)
                            End With
                        ElseIf TypeOf channel Is DI808ThermocoupleIn Then
                            With CType(channel, DI808ThermocoupleIn)
                                PutSample(._channelBuffer, ._headIndex, ._tailIndex, scanIndex, sample)
                            End With
                        ElseIf TypeOf channel Is DI808DigitalIn Then
                            With CType(channel, DI808DigitalIn)
                                PutSample(._channelBuffer, ._headIndex, ._tailIndex, scanIndex, sample)
                            End With
                        ElseIf TypeOf channel Is DI808CounterIn Then
                            With CType(channel, DI808CounterIn)
                                PutSample(._channelBuffer, ._headIndex, ._tailIndex, scanIndex, sample)
                            End With
                        End If

                        threadSafeHead += 1

                        ' When the interleaved head passes the end, it restarts at 0 and the wrap
                        ' count goes up, for the device and for every channel.
                        If threadSafeHead >= _DataBuffer.Length Then
                            threadSafeHead = 0       ' wrap the buffer
                            _currentWrapCount += 1   ' next loop around we will have one more
                            SetChannelWrapCounts()
                        End If
                    Next
                    ' The head is published once per batch, inside the lock, so
                    ' NumberOfScansAvailable never sees a half-processed batch.
                    _headIndex = threadSafeHead

                    ' test if we have a gap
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

                ' With NewDataMinimum at 0 the event fires after every batch. Scans carries the
                ' total waiting, not just this batch.
                If _availableScans >= _newDataMinimum Then
                    e.ChannelsEnabled = tempChannelsEnabled
                    e.Scans = _availableScans
                    RaiseEvent NewData(Me, e)
                End If
                Return numberOfSamples

            End If

            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Sets up the scan list to match the users settings.
    ''' This includes which channel, all the channel settings and order the channels are to be scanned
    ''' </summary>
    Private Function SetUpScanList() As Integer
        _scanList.Clear()

        Dim bytes() As Byte
        Dim chanCount As Integer = 0
        Dim digitalCount As Integer = 0
        Dim commandString As String = ""
        Dim channelCode As Integer

        ' Scan order is slot order 0 to 12. ProcessBinaryData relies on _scanList matching the
        ' order in which samples arrive.
        For Each channel As IChannel In _Channels

            If channel.Enabled Then

                If TypeOf channel Is DI808AnalogVoltageIn Then
                    _scanList.Add(channel)
                    channelCode = ((CType(channel, DI808AnalogVoltageIn)._gainIndex * &H100) + channel.Number)
                    commandString = "chn " & chanCount & " " & channelCode.ToString & vbCr
                    chanCount += 1
                ElseIf TypeOf channel Is DI808ThermocoupleIn Then
                    _scanList.Add(channel)
                    channelCode = &H1000 + ((CType(channel, DI808ThermocoupleIn)._gainIndex * &H100) + channel.Number)
                    commandString = "chn " & chanCount & " " & channelCode.ToString & vbCr
                    chanCount += 1
                ElseIf TypeOf channel Is DI808DigitalIn Then
                    _scanList.Add(channel)
                    ' dchn uses mode 0 for digital inputs and mode 1 for counters, numbered by
                    ' their own count.
                    commandString = "dchn " & digitalCount.ToString & " 0" & vbCr
                    digitalCount = digitalCount + 1
                    chanCount += 1
                ElseIf TypeOf channel Is DI808CounterIn Then
                    _scanList.Add(channel)
                    commandString = "dchn " & digitalCount.ToString & " 1" & vbCr
                    digitalCount = digitalCount + 1
                    chanCount += 1
                End If

                CType(_Connection, IConnectionIO).Write(System.Text.ASCIIEncoding.ASCII.GetBytes(commandString), _
                0, Len(commandString))

                ' Each reply is waited for and discarded so it does not mix into the binary stream
                ' later.
                System.Threading.Thread.Sleep(100)
                If CType(_Connection, IConnectionIO).Available > 0 Then
                    ReDim bytes(CType(_Connection, IConnectionIO).Available - 1)
                    CType(_Connection, IConnectionIO).Read(bytes, 0, bytes.Length)
                End If

            End If

        Next

        'all channels have been setup.

        Return _scanList.Count()
    End Function


    ''' <summary>
    ''' Writes Data to flash from the byte offset on: "ewrite -1 block" selects the 512-byte block,
    ''' one "ewrite position value" per character follows, and "ewrite -1 -1" ends. Returns 0, or
    ''' -1 on any error.
    ''' </summary>
    Private Function StoreToFlash(ByVal Data As String, ByVal offset As Integer) As Integer
        On Error GoTo STORE_FLASH_END

        Dim tempstr As String
        Dim i, offsetnumber, addr As Integer
        Dim c() As Byte

        c = System.Text.ASCIIEncoding.ASCII.GetBytes(Data)

        'get the initial 512 block address
        offsetnumber = offset Mod 512
        'get the remaining number for the address
        addr = offset - offsetnumber

        tempstr = "ewrite -1 " & addr.ToString & vbCr

        Dim bytes() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(tempstr)
        CType(_Connection, IConnectionIO).Write(bytes, 0, bytes.GetUpperBound(0) + 1)

        System.Threading.Thread.Sleep(100)

        ' Str supplies the space after "ewrite", and the byte goes out as its decimal value, as in
        ' "ewrite 0 82".
        For i = 0 To Len(Data) - 1
            tempstr = "ewrite" + Str(i + offsetnumber) + " " + _
             c(i).ToString + vbCr
            bytes = System.Text.ASCIIEncoding.ASCII.GetBytes(tempstr)
            CType(_Connection, IConnectionIO).Write(bytes, 0, bytes.GetUpperBound(0) + 1)
            System.Threading.Thread.Sleep(100)

        Next i

        tempstr = "ewrite -1 -1" & vbCr

        bytes = System.Text.ASCIIEncoding.ASCII.GetBytes(tempstr)
        CType(_Connection, IConnectionIO).Write(bytes, 0, bytes.GetUpperBound(0) + 1)

        StoreToFlash = 0
        Exit Function

STORE_FLASH_END:
        StoreToFlash = -1
    End Function


End Class
End Namespace
