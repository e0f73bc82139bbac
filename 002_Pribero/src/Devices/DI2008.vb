Option Explicit On
Imports System.Text
Imports System.ComponentModel
Imports Pribero.Channels
Imports Pribero.Connections
Namespace Devices
''' <summary>
''' Implements the DI-2008 device
''' </summary>
''' <remarks></remarks>
Public Class DI2008
    Implements IDevice


    Friend Const ModelName As String = "DI-2008"

    Private _Channels(12) As IChannel
    Friend _SampleRatePerChannel As Double
    Private _Description As String
    Private _Running As Boolean
    Public WithEvents _Connection As IConnection = Nothing
    Friend _commandBuffer() As Byte
    Private _acquiring As Boolean = False
    Private _DataBuffer() As Int16
    Friend _channelsEnabled As Integer = 0
    Private _rateDivider As Integer = 0
    Private _headIndex As Integer = 0
    Friend _interleavedTailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _availableScans As Integer = 0
    Private _newDataMinimum As Integer = 0
    Friend _scanList As New List(Of IChannel)
    Private _gainList() As Double
    Private _offsetList() As Double
    Private _asciData As String = ""
    Private _digitalChannelEnabled As Boolean = False
    Private _BaseClockFrequency As Double = 8000
    Private _ClockDivider As List(Of Double)

    'Device Channels

    Private ch0 As IChannel
    Private ch1 As IChannel
    Private ch2 As IChannel
    Private ch3 As IChannel
    Private ch4 As IChannel
    Private ch5 As IChannel
    Private ch6 As IChannel
    Private ch7 As IChannel
    Private ch8 As IChannel
    Private ch9 As IChannel
    Private ch10 As IChannel
    Private ch11 As IChannel
    Private ch12 As IChannel

    'Sample rate divider settings
    Friend _SF As Integer
    Friend _AF As Integer
    Friend _Sinc4 As Integer


    ''' <summary>
    ''' The device starts with channels 0 to 7 as analog voltage inputs, 8 to 12 as digital inputs,
    ''' and a single rate divider of 80.
    ''' </summary>
    Public Sub New()
        Array.Clear(_Channels, 0, _Channels.Count)

        'Set up analog channel array
        ch0 = New DI2008AnalogVoltageIn(Me)
        CType(ch0, DI2008AnalogVoltageIn)._Number = 0
        _Channels(0) = ch0
        ch1 = New DI2008AnalogVoltageIn(Me)
        CType(ch1, DI2008AnalogVoltageIn)._Number = 1
        _Channels(1) = ch1
        ch2 = New DI2008AnalogVoltageIn(Me)
        CType(ch2, DI2008AnalogVoltageIn)._Number = 2
        _Channels(2) = ch2
        ch3 = New DI2008AnalogVoltageIn(Me)
        CType(ch3, DI2008AnalogVoltageIn)._Number = 3
        _Channels(3) = ch3
        ch4 = New DI2008AnalogVoltageIn(Me)
        CType(ch4, DI2008AnalogVoltageIn)._Number = 4
        _Channels(4) = ch4
        ch5 = New DI2008AnalogVoltageIn(Me)
        CType(ch5, DI2008AnalogVoltageIn)._Number = 5
        _Channels(5) = ch5
        ch6 = New DI2008AnalogVoltageIn(Me)
        CType(ch6, DI2008AnalogVoltageIn)._Number = 6
        _Channels(6) = ch6
        ch7 = New DI2008AnalogVoltageIn(Me)
        CType(ch7, DI2008AnalogVoltageIn)._Number = 7
        _Channels(7) = ch7

        'Set up digital channel array
        ch8 = New DI2008DigitalIn(Me)
        CType(ch8, DI2008DigitalIn)._Number = 8
        _Channels(8) = ch8
        ch9 = New DI2008DigitalIn(Me)
        CType(ch9, DI2008DigitalIn)._Number = 9
        _Channels(9) = ch9
        ch10 = New DI2008DigitalIn(Me)
        CType(ch10, DI2008DigitalIn)._Number = 10
        _Channels(10) = ch10
        ch11 = New DI2008DigitalIn(Me)
        CType(ch11, DI2008DigitalIn)._Number = 11
        _Channels(11) = ch11
        ch12 = New DI2008DigitalIn(Me)
        CType(ch12, DI2008DigitalIn)._Number = 12
        _Channels(12) = ch12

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
    ''' DI2008 base frequency is 8kHz</remarks>
    Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return _BaseClockFrequency
        End Get
    End Property
    ''' <summary>Gets the fixed set of burst divider factors</summary>
    ''' <returns>The fixed set of available multipliers.
    ''' <example>  The DI2008 reports a factor of 80.  Therefore both bulkDivider and SampleRatePerChannel
    ''' must be a multiple of 80</example></returns>
    ''' <remarks></remarks>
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
    ''' <remarks>Setting this property to nothing causes the Connection to be unrevocably removed.  A new
    ''' object supporting IConnection must be set in order to connect to a device.
    ''' After creating a new connection, connect by calling Connect() to the device </remarks>
    Public Property Connection As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(ByVal newConnection As IConnection)
            _Connection = newConnection
            'Add a new handler
            'new connection must be ready to go 
            If _Connection IsNot Nothing Then
                ' The new connection must also implement IConnectionIO, or this cast throws.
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
    ''' <returns><c>True</c> if successful.  False otherwise</returns>
    ''' <remarks>The new channel retains the same channel number 
    ''' but no calibration is preserved.
    ''' <para>
    ''' A non-device type, excess type, or invalid channel type will return false with no error.
    ''' </para>
    ''' </remarks>
    Public Function ChangeChannelType(number As Integer, newType As Type) As Boolean Implements IDevice.ChangeChannelType
        'If supported type, replace
        If (newType Is GetType(DI2008AnalogVoltageIn)) Then
            ' Analog voltage and thermocouple types are accepted only on 0 to 7, and digital and
            ' counter types on 8 to 11, chosen by number - 8. Each replacement is a new object
            ' placed in both _Channels and its chN field.
            Select Case number
                Case 0 : ch0 = New DI2008AnalogVoltageIn(Me)
                    CType(ch0, DI2008AnalogVoltageIn)._Number = 0
                    _Channels(0) = ch0
                Case 1 : ch1 = New DI2008AnalogVoltageIn(Me)
                    CType(ch1, DI2008AnalogVoltageIn)._Number = 1
                    _Channels(1) = ch1
                Case 2 : ch2 = New DI2008AnalogVoltageIn(Me)
                    CType(ch2, DI2008AnalogVoltageIn)._Number = 2
                    _Channels(2) = ch2
                Case 3 : ch3 = New DI2008AnalogVoltageIn(Me)
                    CType(ch3, DI2008AnalogVoltageIn)._Number = 3
                    _Channels(3) = ch3
                Case 4 : ch4 = New DI2008AnalogVoltageIn(Me)
                    CType(ch4, DI2008AnalogVoltageIn)._Number = 4
                    _Channels(4) = ch4
                Case 5 : ch5 = New DI2008AnalogVoltageIn(Me)
                    CType(ch5, DI2008AnalogVoltageIn)._Number = 5
                    _Channels(5) = ch5
                Case 6 : ch6 = New DI2008AnalogVoltageIn(Me)
                    CType(ch6, DI2008AnalogVoltageIn)._Number = 6
                    _Channels(6) = ch6
                Case 7 : ch7 = New DI2008AnalogVoltageIn(Me)
                    CType(ch7, DI2008AnalogVoltageIn)._Number = 7
                    _Channels(7) = ch7
                Case Else : Return False
            End Select
        ElseIf (newType Is GetType(DI2008ThermocoupleIn)) Then
            Select Case number
                Case 0 : ch0 = New DI2008ThermocoupleIn(Me)
                    CType(ch0, DI2008ThermocoupleIn)._Number = 0
                    _Channels(0) = ch0
                Case 1 : ch1 = New DI2008ThermocoupleIn(Me)
                    CType(ch1, DI2008ThermocoupleIn)._Number = 1
                    _Channels(1) = ch1
                Case 2 : ch2 = New DI2008ThermocoupleIn(Me)
                    CType(ch2, DI2008ThermocoupleIn)._Number = 2
                    _Channels(2) = ch2
                Case 3 : ch3 = New DI2008ThermocoupleIn(Me)
                    CType(ch3, DI2008ThermocoupleIn)._Number = 3
                    _Channels(3) = ch3
                Case 4 : ch4 = New DI2008ThermocoupleIn(Me)
                    CType(ch4, DI2008ThermocoupleIn)._Number = 4
                    _Channels(4) = ch4
                Case 5 : ch5 = New DI2008ThermocoupleIn(Me)
                    CType(ch5, DI2008ThermocoupleIn)._Number = 5
                    _Channels(5) = ch5
                Case 6 : ch6 = New DI2008ThermocoupleIn(Me)
                    CType(ch6, DI2008ThermocoupleIn)._Number = 6
                    _Channels(6) = ch6
                Case 7 : ch7 = New DI2008ThermocoupleIn(Me)
                    CType(ch7, DI2008ThermocoupleIn)._Number = 7
                    _Channels(7) = ch7
                Case Else : Return False
            End Select
        ElseIf (newType Is GetType(DI2008DigitalIn)) Then
            Select Case number - 8
                Case 0 : ch8 = New DI2008DigitalIn(Me)
                    CType(ch8, DI2008DigitalIn)._Number = 8
                    _Channels(8) = ch8
                Case 1 : ch9 = New DI2008DigitalIn(Me)
                    CType(ch9, DI2008DigitalIn)._Number = 9
                    _Channels(9) = ch9
                Case 2 : ch10 = New DI2008DigitalIn(Me)
                    CType(ch10, DI2008DigitalIn)._Number = 10
                    _Channels(10) = ch10
                Case 3 : ch11 = New DI2008DigitalIn(Me)
                    CType(ch11, DI2008DigitalIn)._Number = 11
                    _Channels(11) = ch11
                Case Else : Return False
            End Select
        ElseIf newType Is GetType(DI2008CounterIn) Then
            Select Case number - 8
                Case 0 : ch8 = New DI2008CounterIn(Me)
                    CType(ch8, DI2008CounterIn)._Number = 8
                    _Channels(8) = ch8
                Case 1 : ch9 = New DI2008CounterIn(Me)
                    CType(ch9, DI2008CounterIn)._Number = 9
                    _Channels(9) = ch9
                Case 2 : ch10 = New DI2008CounterIn(Me)
                    CType(ch10, DI2008CounterIn)._Number = 10
                    _Channels(10) = ch10
                Case 3 : ch11 = New DI2008CounterIn(Me)
                    CType(ch11, DI2008CounterIn)._Number = 11
                    _Channels(11) = ch11
                Case Else : Return False
            End Select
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
        _asciData = ""
        ResetChannels()

        ' Only channels 0 to 7 are counted for the rate derivation.
        Dim maxChannels As Integer = GetMaxChannelsEnabled()
        DeriveSampleRate(_SampleRatePerChannel, maxChannels, _SF, _AF, _Sinc4)
        ' The three divider parts are packed into one number: SF in the low byte, AF from bit 8
        ' and Sinc4 at bit 12. SF 3, AF 0, Sinc4 1 give 4096 + 3 = 4099. AF 7, SF 79, Sinc4 0 give
        ' 7 * 256 + 79 = 1871.
        sampleDivider = (_Sinc4 * 4096) + (_AF * 256) + _SF
        Dim actualSampleRate As Integer
        ' This is the integer rate sent with the divider. AF 0 with SF 3 gives 8000 \ 4 = 2000. AF
        ' 7 with SF 79 gives 8000 \ (80 * 10) = 10.
        If _AF = 0 Then
            actualSampleRate = 8000 \ (_SF + 1)
        Else
            actualSampleRate = (8000 \ ((_SF + 1) * (_AF + 3)))
        End If
        ' Slow settings can round below 5, for example SF 123 with AF 15 gives 8000 \ 2232 = 3, so
        ' the rate sent is floored at 5.
        If actualSampleRate < 5 Then
            actualSampleRate = 5
        End If

        ' Str puts a leading space before a non-negative number, which supplies the separators:
        ' "xrate 4099 2000" followed by a carriage return.
        chanString = "xrate" & Str(sampleDivider) & " " & Str(actualSampleRate) & vbCr
        'put it to the sample divider with some divider
        Dim bytes As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(chanString)
        ' ASCII maps one character to one byte, so the string length equals the number of bytes
        ' written.
        CType(_Connection, IConnectionIO).Write(bytes, 0, Len(chanString))
        ' The scan-list commands are sent only after a one-second pause following the rate
        ' command.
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

        'check for any responses from the calibration which follow the "Start"
        If CType(_Connection, IConnectionIO).Available > 0 Then
            Dim iBytes As Integer = CType(_Connection, IConnectionIO).Available
            Dim staleBytes(iBytes - 1) As Byte
            Dim iRead As Integer = CType(_Connection, IConnectionIO).Read(staleBytes, 0, iBytes)
            Dim rx_data As String = System.Text.Encoding.ASCII.GetString(staleBytes)
        End If
        s = "start" & vbCr
        CType(_Connection, IConnectionIO).Write(System.Text.ASCIIEncoding.ASCII.GetBytes(s), 0, Len(s))


        Dim startBuffer(0) As Byte
        Dim aStr As String = ""
        'stopwatch to measure send time.
        Dim swatch = New Stopwatch()

        ' OnNewData ignores incoming bytes until this flag is set, which happens only after
        ' "start" has been written.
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
            Dim staleBytes As Byte()
            ReDim staleBytes(iBytes)
            Dim iRead As Integer = CType(_Connection, IConnectionIO).Read(staleBytes, 0, iBytes)
        End If
    End Sub

    ''' <summary>Transfers data from the device buffer into the user defined array.</summary> 
    ''' <typeparam name="T">The type of data in the array.</typeparam>
    ''' <param name="buffer">An array of <typeparamref name="T"/> containig the transferred data</param>
    ''' <param name="offset">The zero-based position to begin writing to the buffer.</param>
    ''' <param name="scans">The total number of scans to read.  Each channel number of samples is read.</param>
    ''' <returns><c>-1</c> on error.  Number of scans read for each channel on success</returns>
    ''' <remarks>To find the number of scans available use <see cref="Pribero.Devices.DI2008.NumberOfScansAvailable" /> property.
    ''' <para>
    ''' The device buffer is a circular buffer.  As it accumulates sample
    ''' data for the channels enabled.  Older data is overwritten when the buffer accepts 
    ''' newer data.  If the host is not read quickly enough, the buffer will overflow.
    ''' This function transfers data from the oldest data to newest. 
    ''' </para>
    ''' <para>
    ''' No attempt is made to determine whether data has been overwritten.
    ''' </para>
    ''' <example>This example shows the use of getting data from the device into a user buffer
    ''' <code>
    ''' Dim data(1023) As Int16
    ''' Dim dataCount as Integer = device.GetInterleavedData(data, 0, 100)
    ''' </code>
    ''' </example>
    ''' </remarks>
    Public Function GetInterleavedData(Of T)(buffer() As T, offset As Integer, scans As Integer) As Integer Implements IDevice.GetInterleavedData
        Try
            Dim scansToGet As Integer = scans
            Dim numberOfAvailableScans As Integer = 0
            Dim counter As Integer = 0
            Dim numberOfItemsTransfered As Integer = 0
            Dim index As Integer = offset
            Dim a As Integer = 0
            Dim b As Integer = 0
            Dim queueList As New List(Of Queue(Of Int16))
            Dim channel As IIn
            Dim tailBefore As Integer = _interleavedTailIndex

            Dim tempBuffer() As Int16
            'select all enabled channels and transfer the data
            '
            'Collect data into the queueList array from each enabled channel
            For Each channel In Channels()
                If channel.Enabled Then
                    'wait until enough scans are available; 10 s with no new scan gives -1
                    numberOfAvailableScans = WaitForScans(channel, scans, numberOfAvailableScans)
                    If numberOfAvailableScans < scans Then Return -1
                    ' ReDim(scans) holds scans + 1 elements; only the first scans of them are
                    ' dequeued below.
                    ReDim tempBuffer(scans)
                    channel.GetData(tempBuffer, 0, scans)
                    Dim channelQueue As New Queue(Of Int16)(tempBuffer)
                    queueList.Add(channelQueue)
                End If
            Next

            'For each channel copy into caller's buffer
            Dim m As Integer = scans - 1
            Dim n As Integer = _channelsEnabled - 1
            ' Output is scan-major. With 2 channels and 3 scans, the order from offset is c0, c1,
            ' c0, c1, c0, c1, so buffer needs offset + scans * channel count elements.
            For a = 0 To m
                For b = 0 To n
                    buffer.SetValue(queueList(b).Dequeue, index)
                    index += 1
                Next
            Next
            ' The channels' GetData have moved _interleavedTailIndex. As for their own rings, the
            ' reader is on the writer's lap again once it reaches or passes the ring end.
            SyncLock Me
                If tailBefore + scans * _channelsEnabled >= _DataBuffer.Length Or _previousWrapCount + 1 < _currentWrapCount Then _previousWrapCount = _currentWrapCount
            End SyncLock
            ' After the loop, a equals scans. With scans 0 nothing is copied and 0 is returned.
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
    Private Const DI2008_DESCRIPTION_OFFSET As Integer = 1024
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
            ' The description is always stored as exactly 16 characters: "Rig" becomes "Rig" plus
            ' 13 spaces, and longer text is cut. A Nothing value throws here.
            If value.Length > 16 Then
                str = value.Substring(0, 16)
            ElseIf value.Length < 16 Then
                str = value + Space(16 - value.Length)
            Else : str = value
            End If

            result = StoreToFlash(str, DI2008_DESCRIPTION_OFFSET)

            _Description = str
        End Set
    End Property



    ''' <summary>
    ''' Called when new data is available.
    ''' </summary>
    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
        If _acquiring Then
            'Here process the binary data.  Note that reads which do not end
            'on binary sample boundaries must be handled.

            Threading.Thread.Sleep(10)
            ' The 10 ms pause before this call lets more of the stream arrive. Bytes past the last
            ' whole scan stay queued for the next event.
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

    ''' <summary> .NET port from device driver sample code. Function DI_DeriveSampleRate used in Start()
    ''' </summary>
    ''' <remarks>This function uses a starting sample rate to derive the closest rate possible
    ''' related to the 8kHz base clock frequency.  It reports the SF, AF and Sinc4 values
    ''' so they can be combined into the divisor that is passed to the device.</remarks>
    Public Function DeriveSampleRate(ByVal SampleRate As Double, _
                                     ByVal ChannelCount As Integer, _
                                     ByRef SF As Integer, _
                                     ByRef AF As Integer, _
                                     ByRef Sinc4 As Integer) As Double

        Dim resultAF, resultSF As Integer
        Dim resSampleRate As Double = SampleRate
        Dim diff As Double = Double.MaxValue
        Dim sfValue As Double

        'with more than one channel the rate is scaled by 10
        If ChannelCount > 1 Then
            ' With more than one channel, the rate used by the branches below is ten times the
            ' request.
            resSampleRate = SampleRate * 10
        End If

        ' A single channel above 64 Hz needs no averaging factor: SF = round(8000 / rate - 1), so
        ' 1000 Hz gives SF 7.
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
            'we have a slow one, so let's see what we can do with it
            Dim tempAF As Integer
            ' get the AF that best accomodates the requested sample rate per channel.
            For tempAF = 1 To 15

                ' The slow path tries each AF from 1 to 15, with SF capped at 123. It keeps the
                ' pair closest to the (scaled) rate and stops at an exact match; the first pair
                ' always beats the starting error. A single channel at 10 Hz with AF 7 gives SF =
                ' 8000 / 10 / 10 - 1 = 79, and 8000 / 80 / 10 = 10 exactly.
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
            ' below 16 also turns Sinc4 on, otherwise off.
            If SF < 3 Then
                SF = 3
            End If
            If SF < 16 Then
                Sinc4 = 1
            Else
                Sinc4 = 0
            End If
            ' Start does not use this return value; it recomputes the rate from the SF and AF it
            ' gets back.
            Return 8000.0 / (SF + 1)
        Else
            Sinc4 = 0
            Return (8000.0 / (AF + 3) / (SF + 1))
        End If

    End Function


    Friend Function GetActualSampleRate(ByVal SampleRate As Double, ByVal ChannelCount As Integer) As Double
        Dim returnValue As Double = 0
        ' The aggregate rate is split over the channels. SF 19, AF 0 and 4 channels give 8000 / 20
        ' / 4 = 100 Hz. A channel count of zero or less gives -1.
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

    Friend Function GetMaxChannelsEnabled() As Integer
        ' The counter is not reset between the two groups of four, so the result is the number of
        ' enabled channels among 0 to 7. Channels 0, 1 and 5 enabled give 3.
        Dim counter As Integer = 0
        Dim maxChannels As Integer = 0
        Dim I, J As Integer
        For I = 0 To 1 Step 1
            For J = 0 To 3 Step 1
                If (Me.Channels(I * 4 + J).Enabled) Then
                    counter += 1
                End If

            Next
            If counter > maxChannels Then
                maxChannels = counter
            End If
        Next

        Return maxChannels
    End Function


    Private Function CalculateAvailableScans() As Integer
        Try
            ' An empty scan list reports no data before the divisions below.
            If _channelsEnabled = 0 Then Return 0
            If _channelsEnabled < 0 Then Return -1

            ' The order of the cases matters. An equal wrap count is tested first, then two or
            ' more wraps behind, then exactly one behind. A previous count ahead of the current
            ' one is reported as -1.
            Select Case _previousWrapCount
                Case _currentWrapCount
                    ' Same wrap: the scans between tail and head. Head 12, tail 4 and 4 channels
                    ' give (12 - 4) \ 4 = 2.
                    Dim scansAvailable As Integer = (_headIndex - _interleavedTailIndex) \ _channelsEnabled

                    If scansAvailable < 0 Then
                        scansAvailable = 0
                    End If
                    Return scansAvailable

                ' Two or more wraps behind means everything has been overwritten at least once, so
                ' the whole 1,000,000-scan capacity is reported.
                Case Is < _currentWrapCount - 1
                    Dim scansAvailable As Integer = 1000000

                    If scansAvailable < 0 Then
                        scansAvailable = 0
                    End If
                    Return scansAvailable

                Case Is < _currentWrapCount
                    ' One wrap behind, with the head at or past the tail, means the buffer has
                    ' been lapped and is full.
                    If _headIndex >= _interleavedTailIndex Then
                        Return 1000000
                    Else
                        ' Otherwise the unread part spans the end of the buffer. With 4 channels,
                        ' tail 3,999,996 and head 4: 1,000,000 - 3,999,992 \ 4 = 2 scans.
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
            Dim msg As String = ex.Message

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' .NET port from device driver sample code. Function Di_GetDescription used in 
    ''' Property Description
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDescription() As String
        ' The query is a NUL byte followed by "A9". The reply is read straight from the serial
        ' port after 100 ms, so Connection must be a UsbConnection.
        Dim s As String = Chr(0) & "A9"
        Dim bytes As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(s)
        CType(_Connection, IConnectionIO).Write(bytes, 0, Len(s))

        System.Threading.Thread.Sleep(100)
        s = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
        ' The 16 characters right after the echoed "A9" are the description. A reply under 19
        ' characters gives an empty string.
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

    Private Function GetSerialNumber() As String
        Dim result As String = Chr(0) & "N0"

        Dim bytes() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(result)
        CType(_Connection, IConnectionIO).Write(bytes, 0, Len(result))

        System.Threading.Thread.Sleep(100)
        result = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

        If Len(result) >= (10 + 2) Then
            Try
                Dim i As Integer = result.IndexOf("N0")
                ' One character after "N0" is skipped, and the next 8 are the serial number.
                ' Replies shorter than 12 characters give an empty string.
                result = result.Substring(i + 3, 8)
            Catch ex As Exception
                result = ""
            End Try
        Else
            result = ""
        End If

        Return result

    End Function


    Private Function ResetChannels() As Integer
        Try
            Dim chan As IChannel
            _scanList.Clear()
            Dim channelsEnabled As Integer = 0

            For Each chan In _Channels
                If TypeOf chan Is DI2008AnalogVoltageIn Then
                    CType(chan, DI2008AnalogVoltageIn)._headIndex = 0
                    CType(chan, DI2008AnalogVoltageIn)._tailIndex = 0
                    CType(chan, DI2008AnalogVoltageIn)._currentWrapCount = 0
                    CType(chan, DI2008AnalogVoltageIn)._previousWrapCount = 0
                    CType(chan, DI2008AnalogVoltageIn)._Available = 0

                ElseIf TypeOf chan Is DI2008DigitalIn Then
                    CType(chan, DI2008DigitalIn)._headIndex = 0
                    CType(chan, DI2008DigitalIn)._tailIndex = 0
                    CType(chan, DI2008DigitalIn)._currentWrapCount = 0
                    CType(chan, DI2008DigitalIn)._previousWrapCount = 0
                    CType(chan, DI2008DigitalIn)._Available = 0
                ElseIf TypeOf chan Is DI2008ThermocoupleIn Then
                    CType(chan, DI2008ThermocoupleIn)._headIndex = 0
                    CType(chan, DI2008ThermocoupleIn)._tailIndex = 0
                    CType(chan, DI2008ThermocoupleIn)._currentWrapCount = 0
                    CType(chan, DI2008ThermocoupleIn)._previousWrapCount = 0
                    CType(chan, DI2008ThermocoupleIn)._Available = 0
                ElseIf TypeOf chan Is DI2008CounterIn Then
                    CType(chan, DI2008CounterIn)._headIndex = 0
                    CType(chan, DI2008CounterIn)._tailIndex = 0
                    CType(chan, DI2008CounterIn)._currentWrapCount = 0
                    CType(chan, DI2008CounterIn)._previousWrapCount = 0
                    CType(chan, DI2008CounterIn)._Available = 0
                End If
            Next

            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Gives every channel ring the device's wrap count, whatever the channel's type; called when
    ''' the interleaved ring wraps, which is when the 1,000,000-entry channel rings wrap too.
    ''' </summary>
    Private Sub SetChannelWrapCounts()
        For Each chan As IChannel In _Channels
            If TypeOf chan Is DI2008AnalogVoltageIn Then CType(chan, DI2008AnalogVoltageIn)._currentWrapCount = _currentWrapCount
            If TypeOf chan Is DI2008ThermocoupleIn Then CType(chan, DI2008ThermocoupleIn)._currentWrapCount = _currentWrapCount
            If TypeOf chan Is DI2008DigitalIn Then CType(chan, DI2008DigitalIn)._currentWrapCount = _currentWrapCount
            If TypeOf chan Is DI2008CounterIn Then CType(chan, DI2008CounterIn)._currentWrapCount = _currentWrapCount
        Next
    End Sub


    Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer
        Dim I As Integer = 0

        For Each chan As IChannel In scanList
            ' Applies to any channel implementing IAnalogVoltage, but the cast below requires a
            ' DI2008AnalogVoltageIn.
            If GetType(IAnalogVoltage).IsAssignableFrom(chan.GetType) Then
                Dim max As Double = CType(chan, DI2008AnalogVoltageIn).InputRange.Maximum
                Dim min As Double = CType(chan, DI2008AnalogVoltageIn).InputRange.Minimum
                ' Maps the 16-bit count range onto the input span. A ±10 V range gives 20 / 65536,
                ' about 0.000305 V per count, with the offset at the midpoint 0.
                Dim slope As Double = (max - min) / 65536

                CType(chan, DI2008AnalogVoltageIn)._slope = slope
                CType(chan, DI2008AnalogVoltageIn)._offset = (max + min) / 2
            End If
            If GetType(IThermocouple).IsAssignableFrom(chan.GetType) Then
                Dim max As Double = CType(chan, DI2008ThermocoupleIn).InputRange.Maximum
                Dim min As Double = CType(chan, DI2008ThermocoupleIn).InputRange.Minimum
                Dim slope As Double = (max - min) / 65536

                CType(chan, DI2008ThermocoupleIn)._slope = slope
                CType(chan, DI2008ThermocoupleIn)._offset = (max + min) / 2

            End If
        Next

        ' Always returns 0.
        Return I
    End Function


    Private Function ProcessBinaryData() As Integer
        Dim e As New NewDataEventArgs
        Dim g As New GapEventArgs
        Dim tempChannelsEnabled, numberOfScans, numberOfSamples As Integer

        If _Channels(4).Enabled Then
            tempChannelsEnabled = _channelsEnabled
        Else
            tempChannelsEnabled = _channelsEnabled

        End If

        Dim sample As System.Int16 = &H0

        If tempChannelsEnabled <= 0 Then
            Return 0
        End If

        ' This counts whole scans, not bytes: Available is divided by two bytes per sample times
        ' the channel count. With 4 channels and 21 bytes waiting, 21 \ 8 = 2 scans, so 8 samples
        ' (16 bytes) are read and the last 5 bytes stay queued for the next event.
        numberOfScans = CType(_Connection, IConnectionIO).Available \ (2 * tempChannelsEnabled)

        numberOfSamples = numberOfScans * tempChannelsEnabled

        Dim remainingBufferLength As Integer = _DataBuffer.Count - _headIndex
        Dim channelNumber As Integer = 0
        Dim temp As Integer
        Dim I, sampleCount, threadSafeHead As Integer
        Dim bytes() As Byte
        Dim index As Integer = 0
        threadSafeHead = _headIndex
        Dim idx As Integer = 0

        Try
            If numberOfScans >= 1 Then
                SyncLock Me


                    'Data is streamed from the device.  First
                    'data is written to the common buffer based
                    'on having found the required buffer space.
                    'The head index is adjusted for the number of 
                    'scans read.  If this is larger than the buffer size
                    'the head index is wrapped.
                    ReDim bytes(numberOfSamples * 2 - 1)
                    'Read everything into a local buffer
                    CType(_Connection, IConnectionIO).Read(bytes, 0, numberOfSamples * 2)

                    For V As Integer = 0 To (numberOfSamples - 1) * 2 Step 2

                        ' The channel for each sample comes from its interleaved position modulo
                        ' the channel count. Every read must therefore end on a scan boundary, or
                        ' all later samples would land on the wrong channel.
                        channelNumber = _scanList(threadSafeHead Mod tempChannelsEnabled).Number

                        If TypeOf _Channels(channelNumber) Is DI2008AnalogVoltageIn Then
                            ' Samples arrive low byte first, so bytes &H34 then &H12 give &H1234.
                            ' A high byte of &H80 or more gives a negative Int16.
                            _DataBuffer(threadSafeHead) = CType(bytes(V + 1), Int16) << 8 Or bytes(V)
                            ' The per-channel index is the scan number. With 4 channels,
                            ' interleaved position 9 is scan 2 of the second scan-list entry.
                            CType(_Channels(channelNumber), DI2008AnalogVoltageIn)._channelBuffer(threadSafeHead \ tempChannelsEnabled) = _DataBuffer(threadSafeHead)
                            temp = ((threadSafeHead \ tempChannelsEnabled) + 1)
                            ' Per-channel heads wrap at 1,000,000, the scan capacity allocated in
                            ' Start.
                            If temp >= 1000000 Then                         'Wrap around if needed
                                temp = 0
                            End If
                            CType(_Channels(channelNumber), DI2008AnalogVoltageIn)._headIndex = temp
                            ' When the head catches the tail, the tail moves forward one place and
                            ' the oldest sample is dropped.
                            If CType(_Channels(channelNumber), DI2008AnalogVoltageIn)._tailIndex = CType(_Channels(channelNumber), DI2008AnalogVoltageIn)._headIndex Then
                                CType(_Channels(channelNumber), DI2008AnalogVoltageIn)._tailIndex += 1

                                If CType(_Channels(channelNumber), DI2008AnalogVoltageIn)._tailIndex >= 1000000 Then
                                    CType(_Channels(channelNumber), DI2008AnalogVoltageIn)._tailIndex = 0
                                End If
                            End If

                            'Thread Safe Increment
                            threadSafeHead = Threading.Interlocked.Increment(threadSafeHead)

                            ' When the interleaved head passes the end, it restarts at 0 and the
                            ' wrap count goes up. CalculateAvailableScans compares this count with
                            ' _previousWrapCount to tell how far the reader has fallen behind.
                            If threadSafeHead >= _DataBuffer.Length Then
                                threadSafeHead = 0       ' wrap the buffer
                                _currentWrapCount = Threading.Interlocked.Increment(_currentWrapCount)    ' next loop around we will have one more
                                SetChannelWrapCounts()
                            End If

                        ElseIf TypeOf _Channels(channelNumber) Is DI2008ThermocoupleIn Then
                            _DataBuffer(threadSafeHead) = CType(bytes(V + 1), Int16) << 8 Or bytes(V)
                            CType(_Channels(channelNumber), DI2008ThermocoupleIn)._channelBuffer(threadSafeHead \ tempChannelsEnabled) = _DataBuffer(threadSafeHead)
                            temp = ((threadSafeHead \ tempChannelsEnabled) + 1)
                            If temp >= 1000000 Then                         'Wrap around if needed
                                temp = 0
                            End If
                            CType(_Channels(channelNumber), DI2008ThermocoupleIn)._headIndex = temp
                            If CType(_Channels(channelNumber), DI2008ThermocoupleIn)._tailIndex = CType(_Channels(channelNumber), DI2008ThermocoupleIn)._headIndex Then
                                CType(_Channels(channelNumber), DI2008ThermocoupleIn)._tailIndex += 1

                                If CType(_Channels(channelNumber), DI2008ThermocoupleIn)._tailIndex >= 1000000 Then
                                    CType(_Channels(channelNumber), DI2008ThermocoupleIn)._tailIndex = 0
                                End If
                            End If

                            'Thread Safe Increment
                            threadSafeHead = Threading.Interlocked.Increment(threadSafeHead)

                            If threadSafeHead >= _DataBuffer.Length Then
                                threadSafeHead = 0       ' wrap the buffer
                                _currentWrapCount = Threading.Interlocked.Increment(_currentWrapCount)    ' next loop around we will have one more
                                SetChannelWrapCounts()
                            End If
                        ElseIf TypeOf _Channels(channelNumber) Is DI2008DigitalIn Then
                            ' Digital samples keep two bits only. Bit 1 of the high byte stays bit
                            ' 1, and bit 7 of the low byte becomes bit 0. High &H02 with low &H80
                            ' gives 3, so the result is always 0 to 3.
                            _DataBuffer(threadSafeHead) = CType(bytes(V + 1) And &H2, Int16) Or CType(((bytes(V) And &H80) >> 7), Int16)
                            CType(_Channels(channelNumber), DI2008DigitalIn)._channelBuffer(threadSafeHead \ tempChannelsEnabled) = _DataBuffer(threadSafeHead)
                            CType(_Channels(channelNumber), DI2008DigitalIn)._headIndex = ((threadSafeHead \ tempChannelsEnabled) + 1) Mod 1000000
                            If CType(_Channels(channelNumber), DI2008DigitalIn)._tailIndex = CType(_Channels(channelNumber), DI2008DigitalIn)._headIndex Then
                                CType(_Channels(channelNumber), DI2008DigitalIn)._tailIndex += 1

                                If CType(_Channels(channelNumber), DI2008DigitalIn)._tailIndex >= 1000000 Then
                                    CType(_Channels(channelNumber), DI2008DigitalIn)._tailIndex = 0
                                End If
                            End If

                            threadSafeHead += 1

                            If threadSafeHead >= _DataBuffer.Length Then
                                threadSafeHead = 0       ' wrap the buffer
                                _currentWrapCount += 1   ' next loop around we will have one more
                                SetChannelWrapCounts()
                            End If
                        ElseIf TypeOf _Channels(channelNumber) Is DI2008CounterIn Then
                            ' A counter slot is a 16-bit word, low byte first, like the analog samples.
                            _DataBuffer(threadSafeHead) = CType(bytes(V + 1), Int16) << 8 Or bytes(V)
                            With CType(_Channels(channelNumber), DI2008CounterIn)
                                ._channelBuffer(threadSafeHead \ tempChannelsEnabled) = _DataBuffer(threadSafeHead)
                                ._headIndex = ((threadSafeHead \ tempChannelsEnabled) + 1) Mod 1000000
                                If ._tailIndex = ._headIndex Then ._tailIndex = (._tailIndex + 1) Mod 1000000
                            End With
                            threadSafeHead += 1
                            If threadSafeHead >= _DataBuffer.Length Then
                                threadSafeHead = 0
                                _currentWrapCount += 1
                                SetChannelWrapCounts()
                            End If
                        Else
                            Throw New NotImplementedException()
                        End If
                    Next
                    ' The head is published once per batch, inside the lock, so
                    ' NumberOfScansAvailable never sees a half-processed batch.
                    _headIndex = threadSafeHead
                    If threadSafeHead >= _DataBuffer.Length Then
                        threadSafeHead = 0       ' wrap the buffer
                        _currentWrapCount += 1   ' next loop around we will have one more
                        CType(ch0, DI2008AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                        CType(ch1, DI2008AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                        CType(ch2, DI2008AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                        CType(ch3, DI2008AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                        CType(ch4, DI2008DigitalIn)._currentWrapCount = _currentWrapCount

                    End If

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
                ' The value returned is the number of samples (scans times channels) read in this
                ' batch.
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
        Dim commandString As String
        Dim channelCode As Integer

        ' Scan order is slot order 0 to 12. ProcessBinaryData relies on _scanList matching the
        ' order in which samples arrive.
        For Each channel As IChannel In _Channels

            If channel.Enabled Then

                If TypeOf channel Is DI2008AnalogVoltageIn Then
                    _scanList.Add(channel)
                    ''Extract ADC gain from user's gain
                    channelCode = ((CType(channel, DI2008AnalogVoltageIn)._gainIndex * &H100) + channel.Number)
                    commandString = "chn " & chanCount & " " & channelCode.ToString & vbCr
                    chanCount += 1
                ElseIf TypeOf channel Is DI2008ThermocoupleIn Then
                    _scanList.Add(channel)
                    ''Extract ADC gain from user's gain
                    channelCode = &H1000 + ((CType(channel, DI2008ThermocoupleIn)._gainIndex * &H100) + channel.Number)
                    commandString = "chn " & chanCount & " " & channelCode.ToString & vbCr
                    chanCount += 1
                ElseIf TypeOf channel Is DI2008DigitalIn Then
                    _scanList.Add(channel)
                    ' dchn uses mode 0 for digital inputs and mode 1 for counters. Both are
                    ' numbered by their own count, separate from chanCount.
                    commandString = "dchn " & digitalCount.ToString & " 0" & vbCr
                    digitalCount = digitalCount + 1
                    CType(_Connection, IConnectionIO).Write(System.Text.ASCIIEncoding.ASCII.GetBytes(commandString), _
                                                                        0, Len(commandString))
                    chanCount += 1
                ElseIf TypeOf channel Is DI2008CounterIn Then
                    _scanList.Add(channel)
                    commandString = "dchn " & digitalCount.ToString & " 1" & vbCr
                    digitalCount = digitalCount + 1

                    CType(_Connection, IConnectionIO).Write(System.Text.ASCIIEncoding.ASCII.GetBytes(commandString), _
                                  0, Len(commandString))
                    chanCount += 1
                End If

                CType(_Connection, IConnectionIO).Write(System.Text.ASCIIEncoding.ASCII.GetBytes(commandString), _
                0, Len(commandString))

                ' Each reply is waited for and discarded so it does not mix into the binary stream
                ' later.
                System.Threading.Thread.Sleep(100)
                If CType(_Connection, IConnectionIO).Available > 0 Then
                    ReDim bytes(CType(_Connection, IConnectionIO).Available)
                    CType(_Connection, IConnectionIO).Read(bytes, _
                    0, CType(_Connection, IConnectionIO).Available)
                    Dim s As String = System.Text.Encoding.ASCII.GetString(bytes)
                End If

            Else

            End If

        Next

        'all channels have been setup.

        Return _scanList.Count()
    End Function


    Private Function StoreToFlash(ByVal Data As String, ByVal offset As Integer) As Integer
        ' Any error along the way makes the function return -1.
        On Error GoTo STORE_FLASH_END

        Dim tempstr As String
        Dim i, offsetnumber, temp, addr As Integer
        Dim c() As Byte

        c = System.Text.ASCIIEncoding.ASCII.GetBytes(Data)

        'get the initial 512 block address
        offsetnumber = offset Mod 512
        'get the remaining number for the address
        addr = offset - offsetnumber

        ' The offset is split into a 512-byte block address and a position inside it. 1024 gives
        ' block 1024, position 0, and 1030 would give 1024 and 6.
        tempstr = "ewrite -1 " & addr.ToString & vbCr

        Dim bytes() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(tempstr)
        CType(_Connection, IConnectionIO).Write(bytes, 0, bytes.GetUpperBound(0) + 1)

        System.Threading.Thread.Sleep(100)

        ' One ewrite goes out per character, each followed by a 100 ms pause, so 16 characters
        ' take over 1.6 s. Str supplies the space after "ewrite", and the byte goes out as its
        ' decimal value, as in "ewrite 0 82". Characters outside ASCII are sent as "?".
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
