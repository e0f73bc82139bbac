' Drives a device with four analog inputs and one digital input over a UsbConnection. Start sets
' up the scan list, switches the device to binary mode and waits for the echo of its start
' command; Stop halts it. While acquiring, each NewData event from the connection runs
' ProcessBinaryData. That method decodes whole scans of two-byte samples into one interleaved ring
' buffer and into each channel's own buffer, raises Gap when a framing bit does not match, and
' raises NewData once enough scans are unread. The interleaved head, tail and wrap counters are
' shared with CalculateAvailableScans and the channel objects, and ProcessBinaryData and
' NumberOfScansAvailable lock on the instance around them. GetInterleavedData reads the data back
' channel by channel and re-interleaves it for the caller.
Option Strict On
Imports System.Threading
Imports Pribero.Channels
Imports Pribero.Connections

Namespace Devices
Public Class DI145
    Implements IDevice

    Friend Const ModelName As String = "DI-145"
    ''' <summary>
    ''' Five slots: indexes 0 to 3 hold the analog inputs numbered 0 to 3, and index 4 holds the
    ''' digital input numbered 8. ProcessBinaryData maps number 8 to index 4 by subtracting 4.
    ''' </summary>
    Private _Channels(4) As Channels.IChannel
    Private _SampleRate As Double
    Private _Description As String
    Private _Running As Boolean
    Public WithEvents _Connection As UsbConnection
    Friend _commandBuffer() As Byte
    Private _acquiring As Boolean = False
    ''' <summary>
    ''' Interleaved samples, one per enabled channel per scan, in scan-list order. Start sizes it to
    ''' _channelsEnabled * 1000000, which is room for one million scans.
    ''' </summary>
    Private _DataBuffer() As Int16
    ''' <summary>
    ''' Samples per scan. It is the divisor for every index-to-scan conversion, so values of zero or
    ''' below make ProcessBinaryData and CalculateAvailableScans return early.
    ''' </summary>
    Friend _channelsEnabled As Integer = 0
    ''' <summary>
    ''' Next write position in _DataBuffer. It is reset to 0 by Start and wraps to 0 at the buffer
    ''' length.
    ''' </summary>
    Private _headIndex As Integer = 0
    ''' <summary>
    ''' Oldest unread sample in _DataBuffer. ProcessBinaryData moves it forward by one when the head
    ''' lands on it, so the oldest sample is overwritten instead of the buffer stalling.
    ''' </summary>
    Friend _interleavedTailIndex As Integer = 0
    ''' <summary>
    ''' Counts how many times the interleaved head has wrapped. It is copied to every channel on
    ''' each wrap, and CalculateAvailableScans compares it with _previousWrapCount.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _availableScans As Integer = 0
    ''' <summary>
    ''' NewData is raised only when at least this many scans are unread. With 0 it fires after every
    ''' batch that decodes at least one scan.
    ''' </summary>
    Private _newDataMinimum As Integer = 0
    ''' <summary>
    ''' Order in which the device sends channels within a scan. Position k in this list was sent as
    ''' "slist k &lt;number&gt;", and sample k of each scan belongs to it.
    ''' </summary>
    Friend _scanList As List(Of Channels.IChannel)
    Private _gainList() As Double
    Private _offsetList() As Double
    Private _asciData As String = ""
    Private _digitalChannelEnabled As Boolean = False
    Private _BaseClockFrequency As Double = 750000
    ''' <summary>
    ''' Holds one divider, 7500. The base clock of 750000 divided by 7500 gives 100, the initial
    ''' _SampleRate.
    ''' </summary>
    Private _ClockDivider As List(Of Double)

    Private ch0 As DI145AnalogVoltageIn
    Private ch1 As DI145AnalogVoltageIn
    Private ch2 As DI145AnalogVoltageIn
    Private ch3 As DI145AnalogVoltageIn
    Private ch8 As DI145DigitalIn
    Private _serialNumber As String

    Public Sub New()
        MyBase.New()

        'Initialize connections list
        _Connection = New UsbConnection(Me.GetType)
        ' The handler is attached by hand because OnNewData has no Handles clause. Without it no
        ' incoming bytes would ever be decoded.
        AddHandler _Connection.NewData, AddressOf OnNewData
        _scanList = New List(Of Channels.IChannel)

        'Initialize channels
        Array.Clear(_Channels, 0, _Channels.Count)

        ch0 = New DI145AnalogVoltageIn(Me)
        ch0._Number = 0
        _Channels(0) = ch0

        ch1 = New DI145AnalogVoltageIn(Me)
        ch1._Number = 1
        _Channels(1) = ch1

        ch2 = New DI145AnalogVoltageIn(Me)
        ch2._Number = 2
        _Channels(2) = ch2

        ch3 = New DI145AnalogVoltageIn(Me)
        ch3._Number = 3
        _Channels(3) = ch3

        ch8 = New DI145DigitalIn(Me)
        ch8._Number = 8
        _Channels(4) = ch8

        _SampleRate = 100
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

    Public ReadOnly Property Channels As System.Collections.Generic.List(Of Channels.IChannel) Implements IDevice.Channels
        Get
            ' A new list is built on each call, so callers can reorder or clear it without
            ' touching _Channels. The channel objects themselves are shared.
            Return New List(Of Channels.IChannel)(_Channels)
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
            ' Returns a copy, so callers cannot change the divider list held here.
            Return New List(Of Double)(_ClockDivider)
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
        Get
            ' An empty result is not cached, so the device is queried again on every access until
            ' it returns a serial number. It is not queried while it streams.
            If _serialNumber = "" And Not _acquiring Then
                _serialNumber = GetSerialNumber()
            End If
            Return _serialNumber
        End Get
    End Property

    Public Property Connection As Connections.IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(ByVal value As Connections.IConnection)
            _Connection = CType(value, UsbConnection)
            ' OnNewData has no Handles clause, so the constructor hooks its own connection and an
            ' assigned one is hooked here. Each assignment adds a handler without removing the
            ' previous one. A connection that is not a UsbConnection makes CType throw.
            AddHandler _Connection.NewData, AddressOf OnNewData
        End Set
    End Property

    Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum
        End Get
        Set(ByVal value As Integer)
            _newDataMinimum = value
        End Set
    End Property

    Public ReadOnly Property NumberOfScansAvailable As Integer
        Get
            ' Takes the same lock as ProcessBinaryData, so the head, tail and wrap counters are
            ' read as one consistent set.
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock
        End Get
    End Property

    Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As Type) As Boolean Implements IDevice.ChangeChannelType
        ' Channel types are fixed by the constructor, so every request is refused.
        Return False
    End Function

    ''' <summary>
    ''' Success is judged by IsConnected after the call, not by the call returning. Any exception is
    ''' reported as GeneralFailure.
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

    ''' <summary>
    ''' Mirrors Connect. Success means IsConnected is false after the call, and any exception gives
    ''' GeneralFailure.
    ''' </summary>
    Public Function Disconnect() As StartResultCode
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

    Public Function Start() As StartResultCode Implements IDevice.Start
        Dim startCommand As String
        Dim confirmation As String
        Dim binBuffer() As Byte
        Dim startSW As Stopwatch
        Dim gotConfirmation As Boolean = False

        ' Clears the interleaved counters and the per-channel counters before anything is sent, so
        ' data from a previous run is never counted as new.
        _headIndex = 0
        _interleavedTailIndex = 0
        _availableScans = 0
        _currentWrapCount = 0
        _previousWrapCount = 0
        _asciData = ""
        ResetChannels()

        'open connection if not already opened
        If Not _Connection.IsConnected Then
            _Connection.Connect()
        End If

        Dim bytesReady As Integer
        Dim ignore As String
        ' Discards any bytes already waiting, so later replies and the start echo are not mixed
        ' with leftovers. Each drain below follows a command for the same reason.
        If _Connection.Available > 0 Then
            bytesReady = _Connection.Available
            Dim trashBuffer(bytesReady - 1) As Byte
            Dim amountReceived = _Connection.Read(trashBuffer, 0, bytesReady)
            ignore = System.Text.ASCIIEncoding.ASCII.GetString(trashBuffer)
        End If

        ' A NUL-prefixed "N0" is written first, then after 100 ms whatever the device sent back is
        ' thrown away.
        Dim stopCommand As String = Chr(0) & "N0"
        Dim stopBuffer() As Byte
        stopBuffer = System.Text.ASCIIEncoding.ASCII.GetBytes(stopCommand)
        _Connection.Write(stopBuffer, 0, Len(stopCommand))
        System.Threading.Thread.Sleep(100)
        If _Connection.Available > 0 Then
            bytesReady = _Connection.Available
            Dim trashBuffer(bytesReady - 1) As Byte
            Dim amountReceived = _Connection.Read(trashBuffer, 0, bytesReady)
            ignore = System.Text.ASCIIEncoding.ASCII.GetString(trashBuffer)
        End If

        'set up scan list
        Dim scansToRun As Integer = SetUpScanList()
        ' When no channel is enabled, or setup throws and returns -1, _channelsEnabled keeps its
        ' value from the previous run.
        If scansToRun > 0 Then
            _channelsEnabled = scansToRun
        End If

        'clear register
        System.Threading.Thread.Sleep(100)
        If _Connection.Available > 0 Then
            bytesReady = _Connection.Available
            Dim trashBuffer(bytesReady - 1) As Byte
            Dim amountReceived = _Connection.Read(trashBuffer, 0, bytesReady)
            ignore = System.Text.ASCIIEncoding.ASCII.GetString(trashBuffer)
        End If

        'set up data buffer
        scansToRun = _channelsEnabled * 1000000
        ReDim _DataBuffer(scansToRun - 1)

        'Send change to binary mode
        System.Threading.Thread.Sleep(100)
        ' Sets each enabled analog channel's slope from its input range before data arrives. The
        ' returned value is always 0.
        Dim uCal As Integer = CalculateCalConstants(_scanList)
        If _Connection.Available > 0 Then
            bytesReady = _Connection.Available
            Dim trashBuffer(bytesReady - 1) As Byte
            Dim amountReceived = _Connection.Read(trashBuffer, 0, bytesReady)
            ignore = System.Text.ASCIIEncoding.ASCII.GetString(trashBuffer)
        End If
        stopCommand = "bin" & Chr(13)

        'send command twice b/c sometimes it gets stuck and won't respond. Sending the command more than once repairs this. I'm
        'suspecting that this is a band-aid that will be exposed by some other process and I need to jump-start the DI-145 instead,
        'but that's how it is now.
        _Connection.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(stopCommand), 0, Len(stopCommand))
        System.Threading.Thread.Sleep(100)
        stopCommand = "bin" & Chr(13)
        _Connection.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(stopCommand), 0, Len(stopCommand))
        System.Threading.Thread.Sleep(100)

        'clear register
        If _Connection.Available > 0 Then
            bytesReady = _Connection.Available
            Dim trashBuffer(bytesReady - 1) As Byte
            Dim amountReceived = _Connection.Read(trashBuffer, 0, bytesReady)
            ignore = System.Text.ASCIIEncoding.ASCII.GetString(trashBuffer)
        End If

        'Start the data acquisition.
        _headIndex = 0
        _interleavedTailIndex = 0
        _currentWrapCount = 0
        _availableScans = 0

        startCommand = "start" & Chr(13)
        _Connection.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(startCommand), 0, Len(startCommand))

        'Look for start response (echo) 
        ReDim binBuffer(0)
        confirmation = ""
        startSW = New Stopwatch
        startSW.Start()
        ' Bytes are read one at a time; when the text so far stops being a prefix of the command,
        ' its first bytes are dropped until it is one again. The loop ends when the whole echo has
        ' arrived or after 10 s, when Start fails.
        Do Until gotConfirmation Or startSW.ElapsedMilliseconds >= 10000
            Thread.Sleep(5)

            If _Connection.Available > 0 Then
                Dim amountReceived = _Connection.Read(binBuffer, 0, 1)
                confirmation = confirmation & System.Text.ASCIIEncoding.ASCII.GetString(binBuffer)
                ' The full match is checked before trimming. The trim loop then drops leading
                ' characters until the text is a prefix of "start" followed by a carriage return.
                If confirmation = startCommand Then gotConfirmation = True
                For i As Integer = 0 To Len(confirmation) - 1
                    If Not confirmation.Substring(0) = startCommand.Substring(0, Len(confirmation)) Then
                        confirmation = confirmation.Substring(1)
                    End If
                Next i
            End If
        Loop
        ' On timeout _acquiring stays False, so any data that arrives later is ignored by
        ' OnNewData.
        If Not gotConfirmation Then Return StartResultCode.GeneralFailure


        ' Acquisition is flagged only after the echo, so bytes received before it are never
        ' decoded as samples.
        _acquiring = True
        _Running = True
        Return StartResultCode.Success
    End Function

    Public Sub [Stop]() Implements IDevice.Stop
        ' Flags are cleared before the stop command is sent, so OnNewData ignores bytes that
        ' arrive while the device is stopping. Leftover bytes are then drained and discarded.
        _acquiring = False
        _Running = False
        Dim stopCommand As String = Chr(0) & "S0"
        _Connection.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(stopCommand), 0, Len(stopCommand))
        System.Threading.Thread.Sleep(100)
        If _Connection.Available > 0 Then
            Dim bytesReady = _Connection.Available
            Dim trashBuffer(bytesReady - 1) As Byte
            Dim amountReceived = _Connection.Read(trashBuffer, 0, bytesReady)
        End If
    End Sub


#Region "           Private Methods         "
    ''' <param name="buffer"></param>
    ''' <param name="offset"></param>
    ''' <param name="scans"></param>
    Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
        ' Each enabled input channel, in Channels order (0, 1, 2, 3, then 8), is read into its own
        ' queue of scans. The buffer is then filled scan by scan with one value per channel. For
        ' example, with 2 channels and 3 scans it receives a0 b0 a1 b1 a2 b2 starting at offset.
        ' The result is scans on success, or -1 on timeout or any exception.
        Dim i As Integer
        Try
            Dim scanCount As Integer = 0
            Dim minAvailable As Integer = 0
            Dim available As Integer = 0
            Dim minAvailableIndex As Integer = 0
            Dim counter As Integer = 0
            Dim j As Integer = 0
            Dim interleaveList As New List(Of Queue(Of Int16))
            For Each ch As Channels.IChannel In Channels
                If GetType(IIn).IsAssignableFrom(ch.GetType) Then
                    If ch.Enabled Then
                        ' Waits while available is below scans; 10 s with no new scan gives -1.
                        ' available is not reset between channels.
                        available = WaitForScans(CType(ch, IIn), scans, available)
                        If available < scans Then Return -1

                        Dim arr(scans) As Int16
                        CType(ch, IIn).GetData(arr, 0, scans)
                        Dim q As New Queue(Of Int16)(arr)
                        interleaveList.Add(q)
                    End If
                End If
            Next

            Dim bufferMax As Integer = scans - 1
            ' The interleave uses _channelsEnabled from the last Start, so it must equal the
            ' number of queues built above.
            Dim channelMax As Integer = _channelsEnabled - 1

            For i = 0 To bufferMax
                For j = 0 To channelMax
                    buffer.SetValue(interleaveList(j).Dequeue, offset)
                    offset = offset + 1
                Next
            Next
            ' After the loop i equals bufferMax + 1, which is scans.
            Return i
        Catch ex As Exception
            Return -1
        End Try
    End Function
#End Region

#Region "           Events              "
    Public Event NewData As NewDataEventHandler Implements IDevice.NewData
    Public Event Gap As GapEventHandler Implements IDevice.Gap
#End Region

#Region "           Stubs               "
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
        End Set
    End Property
#End Region

#Region "           Event Handlers                  "
    ''' <summary>
    ''' Runs on the connection's event. The 10 ms pause lets more bytes arrive before
    ''' ProcessBinaryData counts Available, and the count it returns is not used.
    ''' </summary>
    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
        If _acquiring Then
            System.Threading.Thread.Sleep(10)

            Dim amountRead As Integer = ProcessBinaryData()

        Else
            'do nothing, we're stopping for now...
        End If
    End Sub
    ''' <summary>
    ''' Forwards a gap notification from a sender unchanged as this device's Gap event.
    ''' </summary>
    Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Gap(Me, e)
    End Sub
#End Region

#Region "       Private Methods"
    ''' <summary>
    ''' Resets all channel counters and status's
    ''' </summary>
    Private Function ResetChannels() As Integer
        ' Empties the scan list and zeroes every channel's head, tail, wrap counts and Available.
        ' Returns 0, or -1 if anything throws.
        Try
            _scanList.Clear()
            Dim channelCounter As Integer = 0

            For Each ch As Channels.IChannel In _Channels
                If TypeOf (ch) Is DI145AnalogVoltageIn Then
                    CType(ch, DI145AnalogVoltageIn)._headIndex = 0
                    CType(ch, DI145AnalogVoltageIn)._tailIndex = 0
                    CType(ch, DI145AnalogVoltageIn)._currentWrapCount = 0
                    CType(ch, DI145AnalogVoltageIn)._previousWrapCount = 0
                    CType(ch, DI145AnalogVoltageIn)._Available = 0
                ElseIf TypeOf (ch) Is DI145DigitalIn Then
                    CType(ch, DI145DigitalIn)._headIndex = 0
                    CType(ch, DI145DigitalIn)._tailIndex = 0
                    CType(ch, DI145DigitalIn)._currentWrapCount = 0
                    CType(ch, DI145DigitalIn)._previousWrapCount = 0
                    CType(ch, DI145DigitalIn)._Available = 0
                Else
                End If
            Next
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts channels into scan list and sets indexes
    ''' </summary>
    Private Function SetUpScanList() As Integer
        ' Enabled channels are added in _Channels order, and each one is told to the device as
        ' "slist <position> <number>" followed by a carriage return. After 100 ms any reply is
        ' read and discarded. Returns the scan-list size, or -1 on an exception.
        Dim command As String
        Try
            _scanList.Clear()

            Dim analogChannelsEnabled As Integer = 0
            Dim channelCounter As Integer = 0

            For Each ch As Channels.IChannel In _Channels
                If TypeOf (ch) Is DI145AnalogVoltageIn Then
                    If ch.Enabled Then
                        _scanList.Add(ch)

                        command = "slist " & CStr(channelCounter) & " " & CStr(ch.Number) & Chr(13)
                        _Connection.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(command), 0, Len(command))
                        channelCounter = channelCounter + 1
                        System.Threading.Thread.Sleep(100)
                        Dim resultBuff() As Byte
                        Dim readCount As Integer
                        Dim result As String
                        If _Connection.Available > 0 Then
                            ReDim resultBuff(_Connection.Available)
                            readCount = _Connection.Read(resultBuff, 0, _Connection.Available)
                            result = System.Text.ASCIIEncoding.ASCII.GetString(resultBuff)
                        End If

                        analogChannelsEnabled = analogChannelsEnabled + 1
                    End If
                ElseIf TypeOf (ch) Is DI145DigitalIn Then
                    If ch.Enabled Then
                        _scanList.Add(ch)

                        command = "slist " & CStr(channelCounter) & " " & CStr(ch.Number) & Chr(13)
                        _Connection.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(command), 0, Len(command))
                        channelCounter = channelCounter + 1
                        System.Threading.Thread.Sleep(100)
                        Dim resultBuff() As Byte
                        Dim readCount As Integer
                        Dim result As String
                        If _Connection.Available > 0 Then
                            ReDim resultBuff(_Connection.Available)
                            readCount = _Connection.Read(resultBuff, 0, _Connection.Available)
                            result = System.Text.ASCIIEncoding.ASCII.GetString(resultBuff)
                        End If
                        analogChannelsEnabled = analogChannelsEnabled + 1
                    End If
                Else
                End If
            Next


            Return _scanList.Count
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the scan count from the last ProcessBinaryData without reading the port.
    ''' </summary>
    Private Function ProcessAscData() As Integer
        Return _availableScans
    End Function

    ''' <summary>
    ''' Reads available orphan binary data (from channels 0:3 & 8 only) 
    ''' into data buffer and updates indexes and counters as required. 
    ''' </summary>
    Private Function ProcessBinaryData() As Integer
        Dim newData As New NewDataEventArgs
        Dim gapArgs As New GapEventArgs
        Dim sendGap As Boolean = _Channels(4).Enabled
        Dim gapState As Int16 = 0

        ' Returning here avoids dividing by zero when no scan list has been set up.
        If _channelsEnabled <= 0 Then
            Return 0
        End If

        ' Only whole scans are read. uScans is the scan count. With 4 channels and 37 bytes
        ' waiting, 37 \ 8 = 4 scans, so 16 samples (32 bytes) are read and 5 bytes stay in the
        ' port for the next event.
        Dim uScans As Integer = _Connection.Available \ (2 * _channelsEnabled)
        Dim uSamples As Integer = uScans * _channelsEnabled
        Dim uFIFO_Available As Integer = _DataBuffer.Count - _headIndex
        Dim uByteCounter As Integer = 0
        Dim uSampleCounter As Integer = 0
        Dim uChanIndex As Integer = _headIndex

        Dim chanCode As Integer = 0
        Dim byteArr As Integer = 0

        Try
            ' When less than one whole scan has arrived nothing is read and NewData is not raised.
            ' The bytes wait for the next event.
            If uScans < 1 Then Return 0
            SyncLock Me
                Dim bIn(((2 * uSamples) - 1)) As Byte
                _Connection.Read(bIn, 0, (2 * uSamples))

                For uByteCounter = 0 To (uSamples - 1) * 2 Step 2

                    ' Framing check on the low bit of each sample's first byte. The first channel
                    ' of a scan must have it clear and every other channel must have it set. A
                    ' mismatch raises Gap with the sample's interleaved position.
                    If (uChanIndex Mod _channelsEnabled) = 0 Then
                        If (bIn(uByteCounter) Mod 2) = 1 Then
                            gapArgs.Position = uChanIndex
                            RaiseEvent Gap(Me, gapArgs)
                        End If
                    Else
                        If (bIn(uByteCounter) Mod 2) = 0 Then
                            gapArgs.Position = uChanIndex
                            RaiseEvent Gap(Me, gapArgs)
                        End If
                    End If


                    ' The sample's channel comes from its place in the scan. Numbers above 7,
                    ' which here means only the digital input 8, are mapped to slot 4 of
                    ' _Channels.
                    chanCode = _scanList(uChanIndex Mod _channelsEnabled).Number

                    If chanCode > 7 Then
                        chanCode = chanCode - 4
                    End If
                    If TypeOf (_Channels(chanCode)) Is DI145AnalogVoltageIn Then

                        ' Builds a 12-bit value: bits 1 to 7 of the second byte become the upper
                        ' seven bits and bits 3 to 7 of the first byte the lower five, then 2048
                        ' is subtracted. For example, first byte 248 and second byte 254 give 4064
                        ' Or 31 = 4095, which becomes 2047. Two zero bytes give -2048.
                        _DataBuffer(uChanIndex) = ((CShort(bIn(uByteCounter + 1) And 254) << 4) Or (CShort(bIn(uByteCounter) >> 3) And 31S)) - 2048S
                        ' The channel buffer index is the scan number, because each scan holds one
                        ' sample per channel.
                        CType(_Channels(chanCode), DI145AnalogVoltageIn)._channelBuffer(uChanIndex \ _channelsEnabled) = _DataBuffer(uChanIndex)

                        ' The channel head points just past the scan written, wrapping at one
                        ' million. If it reaches the tail, the tail moves forward, dropping the
                        ' oldest unread value.
                        Dim tHead As Integer = (uChanIndex \ _channelsEnabled) + 1
                        If tHead >= 1000000 Then tHead = 0
                        CType(_Channels(chanCode), DI145AnalogVoltageIn)._headIndex = tHead
                        If CType(_Channels(chanCode), DI145AnalogVoltageIn)._tailIndex = CType(_Channels(chanCode), DI145AnalogVoltageIn)._headIndex Then
                            CType(_Channels(chanCode), DI145AnalogVoltageIn)._tailIndex += 1
                            If CType(_Channels(chanCode), DI145AnalogVoltageIn)._tailIndex >= 1000000 Then CType(_Channels(chanCode), DI145AnalogVoltageIn)._tailIndex = 0
                        End If

                        uChanIndex = Threading.Interlocked.Increment(uChanIndex)

                        ' On wrapping the interleaved buffer, the new wrap count is copied to
                        ' every channel, so per-channel availability checks see the same count.
                        If uChanIndex >= _DataBuffer.Length Then
                            uChanIndex = 0
                            _currentWrapCount = Threading.Interlocked.Increment(_currentWrapCount)
                            Threading.Interlocked.Exchange(ch0._currentWrapCount, _currentWrapCount)
                            ch1._currentWrapCount = _currentWrapCount
                            ch2._currentWrapCount = _currentWrapCount
                            ch3._currentWrapCount = _currentWrapCount
                            ch8._currentWrapCount = _currentWrapCount

                        End If

                    ElseIf TypeOf (_Channels(chanCode)) Is DI145DigitalIn Then

                        ' Builds a value from 0 to 3: bit 1 comes from bit 1 of the second byte
                        ' and bit 0 from bit 7 of the first byte. For example, bytes 128 and 2
                        ' give 3.
                        _DataBuffer(uChanIndex) = CShort((bIn(uByteCounter + 1) And 2) Or ((bIn(uByteCounter) And 128) >> 7))
                        CType(_Channels(chanCode), DI145DigitalIn)._channelBuffer(uChanIndex \ _channelsEnabled) = _DataBuffer(uChanIndex)

                        CType(_Channels(chanCode), DI145DigitalIn)._headIndex = ((uChanIndex \ _channelsEnabled) + 1) Mod 1000000
                        If CType(_Channels(chanCode), DI145DigitalIn)._tailIndex = CType(_Channels(chanCode), DI145DigitalIn)._headIndex Then
                            CType(_Channels(chanCode), DI145DigitalIn)._tailIndex += 1
                            If CType(_Channels(chanCode), DI145DigitalIn)._tailIndex >= 1000000 Then CType(_Channels(chanCode), DI145DigitalIn)._tailIndex = 0
                        End If

                        uChanIndex += 1

                        If uChanIndex >= _DataBuffer.Length Then
                            uChanIndex = 0
                            _currentWrapCount = _currentWrapCount + 1
                            ch0._currentWrapCount = _currentWrapCount
                            ch1._currentWrapCount = _currentWrapCount
                            ch2._currentWrapCount = _currentWrapCount
                            ch3._currentWrapCount = _currentWrapCount
                            ch8._currentWrapCount = _currentWrapCount
                        End If

                    Else

                    End If

                Next
                ' Stores the new write position for the next batch and for
                ' CalculateAvailableScans.
                _headIndex = uChanIndex
                If uChanIndex >= _DataBuffer.Length Then
                    uChanIndex = 0
                    _currentWrapCount = _currentWrapCount + 1
                    ch0._currentWrapCount = _currentWrapCount
                    ch1._currentWrapCount = _currentWrapCount
                    ch2._currentWrapCount = _currentWrapCount
                    ch3._currentWrapCount = _currentWrapCount
                    ch8._currentWrapCount = _currentWrapCount
                End If

                ' Checked once per batch. If the head ends on the tail, the tail moves one sample
                ' forward, wrapping at the buffer length.
                If _headIndex = _interleavedTailIndex Then
                    _interleavedTailIndex = _interleavedTailIndex + 1
                    If _interleavedTailIndex >= _DataBuffer.Length Then
                        _interleavedTailIndex = 0
                    End If
                End If
            End SyncLock

            SyncLock Me
                ' Updated under the lock so the count matches the indexes just written. NewData
                ' then reports this count along with the channels per scan.
                _availableScans = CalculateAvailableScans()
            End SyncLock

            If _availableScans >= _newDataMinimum Then
                newData.ChannelsEnabled = _channelsEnabled
                newData.Scans = _availableScans
                RaiseEvent NewData(Me, newData)
            End If

            Return uSamples
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Calculates available scans in internal buffer.
    ''' </summary>
    Friend Overloads Function CalculateAvailableScans() As Integer
        ' Returns unread scans from the interleaved head, tail and wrap counts. With equal wrap
        ' counts the result is (head - tail) \ channels: head 40, tail 8 and 4 channels give 8.
        ' When the head is one wrap ahead and behind the tail, the result is 1000000 minus the gap
        ' in scans: 2 channels, tail 1999000 and head 1000 give 1000000 - 999000 = 1000. A head
        ' two or more wraps ahead, or one wrap ahead at or past the tail, reports a full 1000000.
        ' A previous count above the current one gives -1.
        Dim temp As Integer
        Try

            If _channelsEnabled = 0 Then
                Return 0
            ElseIf _channelsEnabled < 0 Then
                Return -1
            Else
                Select Case _previousWrapCount
                    Case _currentWrapCount
                        temp = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                        If temp < 0 Then temp = 0
                        Return temp 'New scans are between tail and head (if tail = head then no new data)
                    Case Is < _currentWrapCount - 1 'Head wrapped. Tail should be in wrap behind. If Tail = head then there is more than 1 Fifo worth of new data
                        temp = 1000000
                        If temp < 0 Then temp = 0
                        Return temp 'OverFlow
                    Case Is < _currentWrapCount 'Once Head increments, Calc won't start happening until Tail also wraps
                        If _headIndex >= _interleavedTailIndex Then
                            Return 1000000
                        Else
                            temp = 1000000 - (_interleavedTailIndex - _headIndex) \ _channelsEnabled
                            If temp < 0 Then temp = 0
                            Return temp
                        End If
                    Case Else
                        Return -1
                End Select
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sets the Gain (slope) and offset for any channels to be enabled...
    ''' </summary>
    ''' <param name="scanList">Scan List</param>
    Private Function CalculateCalConstants(ByVal scanList As List(Of Channels.IChannel)) As Integer
        ' Slope is the input range split into 4096 steps with zero offset. For example, a range of
        ' -10 to 10 gives 20 / 4096, about 0.00488 per count.
        Dim result As Integer = 0
        For Each ch As Channels.IChannel In scanList
            If GetType(Channels.IAnalogVoltage).IsAssignableFrom(ch.GetType) Then
                Dim maxV As Double = CType(ch, Channels.DI145AnalogVoltageIn).InputRange.Maximum
                Dim minV As Double = CType(ch, Channels.DI145AnalogVoltageIn).InputRange.Minimum
                Dim gain As Double = (maxV - minV) / 4096
                Dim offset As Double = 0
                CType(ch, Channels.DI145AnalogVoltageIn)._slope = gain
                CType(ch, Channels.DI145AnalogVoltageIn)._offset = offset
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads the serial port directly. It drops pending input, sends "info 6" with a carriage
    ''' return, and waits up to 3 s for at least 12 bytes. A reply shorter than 18 characters gives
    ''' "". Otherwise the result is the 8 characters that start 7 places after "info 6", and any
    ''' Substring failure also gives "".
    ''' </summary>
    Private Function GetSerialNumber() As String

        _Connection._SerialPort.DiscardInBuffer()
        _Connection._SerialPort.Write("info 6" & Chr(13))

        Dim timer As New Stopwatch
        timer.Start()
        'response format...
        'info 6 "serial number"
        Do Until _Connection._SerialPort.BytesToRead >= 12
            Thread.Sleep(10) ' do nothing...
            If timer.ElapsedMilliseconds > 3000 Then Return ""
        Loop
        timer.Stop()

        Dim response As String
        response = _Connection._SerialPort.ReadExisting
        If Len(response) >= 18 Then
            Dim location As Integer
            Try
                location = response.IndexOf("info 6")

                response = response.Substring(location + 7, 8)

            Catch ex As Exception
                response = ""
            End Try
        Else
            response = ""
        End If
        Return response
    End Function


    ''' <summary>
    ''' Handles this device's own NewData event and does nothing.
    ''' </summary>
    Private Sub DI145_NewData(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.NewData

    End Sub
#End Region

End Class
End Namespace
