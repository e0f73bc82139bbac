''' <summary>
''' The DI-710, DI-718, DI-718Bx and DI-161 driven as a user drives them, against the stand-in
''' (ScanListInstrument) on a TCP port of 127.0.0.1 or on a pseudo-terminal; then the rules their
''' jobs rest on.
''' </summary>
Public Class ScanListModelTests

    ''' <summary>A stand-in instrument and a device of its model, connected to it over TCP or serial.</summary>
    Private NotInheritable Class Session
        Implements IDisposable
        Public ReadOnly Instrument As ScanListInstrument
        Public ReadOnly Device As IDevice

        Public Sub New(model As String, Optional serial As Boolean = False)
            Instrument = New ScanListInstrument(model)
            Device = NewDevice(model)
            If serial Then
                Device.Connection = New UsbConnection(Device.GetType()) With {.Port = Instrument.OnPseudoTerminal()}
            Else
                Device.Connection = New TCPConnection(Device.GetType()) With {.IPAddress = "127.0.0.1", .Port = Instrument.OnTcp()}
            End If
        End Sub

        ' Connect and DisConnect are on each device class, not on IDevice. Connect and Start
        ' wait up to 10 seconds for a reply.
        Public Function Connect() As StartResultCode
            Return Within(Of StartResultCode)(Function() CObj(Device).Connect())
        End Function

        Public Function Start() As StartResultCode
            Return Within(Function() Device.Start())
        End Function

        Public Function Disconnect() As StartResultCode
            Return CObj(Device).DisConnect()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
            Instrument.Dispose()
        End Sub
    End Class

    Private Shared Function NewDevice(model As String) As IDevice
        Select Case model
            Case "DI-710" : Return New DI710()
            Case "DI-718" : Return New DI718()
            Case "DI-718Bx" : Return New DI718Bx()
            Case Else : Return New DI161()
        End Select
    End Function

    ''' <summary>Runs work on a thread of its own and fails unless it ends within 30 seconds (some of the library's waits have no bound).</summary>
    Private Shared Function Within(Of T)(work As Func(Of T)) As T
        Dim task = Tasks.Task.Run(work)
        Assert.True(task.Wait(30000), "no result within 30 s")
        Return task.Result
    End Function

    <Theory>
    <InlineData("DI-710")>
    <InlineData("DI-718")>
    <InlineData("DI-718Bx")>
    <InlineData("DI-161")>
    Public Sub ConnectsOverTcpAndReadsTheSerialNumber(model As String)
        Using s As New Session(model)
            s.Instrument.Serial = "T1C2P3I4"
            Assert.Equal(StartResultCode.Success, s.Connect())
            Assert.Equal("T1C2P3I4", s.Device.SerialNumber)
        End Using
    End Sub

    <Theory>
    <InlineData("DI-710")>
    <InlineData("DI-718")>
    <InlineData("DI-718Bx")>
    Public Sub ConnectsAndStreamsOverSerial(model As String)
        Using s As New Session(model, serial:=True)
            s.Instrument.Serial = "S7E5R1A9"
            Assert.Equal(StartResultCode.Success, s.Connect())
            Assert.Equal("S7E5R1A9", s.Device.SerialNumber)
            s.Device.Channels(0).Enabled = True
            s.Instrument.Values(0) = 8192 - 100
            Assert.Equal(StartResultCode.Success, s.Start())
            Dim buffer(1) As Short
            Assert.NotEqual(-1, Within(Function() s.Device.GetInterleavedData(buffer, 0, 2)))
            Assert.Equal({100S, 100S}, buffer)
            s.Device.Stop()
        End Using
    End Sub

    ''' <summary>
    ''' Channel 2 differential on the second range of its list, channel 5 single-ended on the third,
    ''' and the digital input give the words F102, E205 and F010.
    ''' </summary>
    <Theory>
    <InlineData("DI-710", 1.0, 0.1)>
    <InlineData("DI-718", 1.0, 0.1)>
    <InlineData("DI-718Bx", 2.5, 1.25)>
    <InlineData("DI-161", 1.0, 0.1)>
    Public Sub ScanListCarriesRangeAndInputConfiguration(model As String, volts2 As Double, volts5 As Double)
        Using s As New Session(model)
            Assert.Equal(StartResultCode.Success, s.Connect())
            For Each channel In {2, 5, s.Instrument.DigitalChannel}
                s.Device.Channels(channel).Enabled = True
            Next
            CType(s.Device.Channels(2), IAnalogVoltage).InputRange = New Range(Of Double) With {.Minimum = -volts2, .Maximum = volts2}
            CType(s.Device.Channels(5), IAnalogVoltage).InputRange = New Range(Of Double) With {.Minimum = -volts5, .Maximum = volts5}
            CObj(s.Device.Channels(2)).InputConfiguration = InputConfiguration.Differential
            Assert.Equal(StartResultCode.Success, s.Start())
            s.Device.Stop()
            Assert.Contains("L00F102E205F010", s.Instrument.Commands)
        End Using
    End Sub

    ''' <summary>
    ''' The rate is set with two channels enabled and a third is enabled after it: each Start sends
    ''' the count of three and the dividers of 75 scans a second for three channels.
    ''' </summary>
    <Theory>
    <InlineData("DI-710", "X0F", "M0009")>
    <InlineData("DI-718", "X0F", "M0009")>
    <InlineData("DI-718Bx", "X00", "M00BD")>
    <InlineData("DI-161", "X0F", "M0009")>
    Public Sub RateSetsTheDividersAtEveryStart(model As String, x As String, m As String)
        Using s As New Session(model)
            Assert.Equal(StartResultCode.Success, s.Connect())
            s.Device.Channels(0).Enabled = True
            s.Device.Channels(1).Enabled = True
            s.Device.Channels(0).SampleRate = 75
            s.Device.Channels(s.Instrument.DigitalChannel).Enabled = True
            For start = 1 To 2
                Assert.Equal(StartResultCode.Success, s.Start())
                s.Device.Stop()
            Next
            Assert.Equal({"C03", x, m, "C03", x, m}, s.Instrument.Commands.Where(Function(c) "CXM".Contains(c(0))))
        End Using
    End Sub

    ''' <summary>
    ''' Each calibration constant the instrument reports differs (0.5, 0.625, 0.75 ...); a sample is
    ''' 8192 minus the raw value times the constant of its channel's gain (the DI-718: of its channel
    ''' number), and the digital input reads its eight bits.
    ''' </summary>
    <Theory>
    <InlineData("DI-710")>
    <InlineData("DI-718")>
    <InlineData("DI-718Bx")>
    <InlineData("DI-161")>
    Public Sub StreamsValuesScaledByTheReportedCalibration(model As String)
        Using s As New Session(model)
            For i = 0 To s.Instrument.Calibration.Length - 1
                s.Instrument.Calibration(i) = &H4000 + &H1000 * i
            Next
            Assert.Equal(StartResultCode.Success, s.Connect())
            Dim digital = s.Instrument.DigitalChannel
            For Each channel In {2, 6, digital}
                s.Device.Channels(channel).Enabled = True
            Next
            Dim gains = {0, 0, 3, 0, 0, 0, 1}
            For Each channel In {2, 6}
                CType(s.Device.Channels(channel), IAnalogVoltage).InputRange = CType(s.Device.Channels(channel), IIn).PossibleInputRanges(gains(channel))
            Next
            s.Instrument.Values(2) = 8192 + 2400
            s.Instrument.Values(6) = 8192 - 1000
            s.Instrument.Values(digital) = &HA5
            Assert.Equal(StartResultCode.Success, s.Start())
            Dim buffer(3 * 4 - 1) As Short
            Assert.NotEqual(-1, Within(Function() s.Device.GetInterleavedData(buffer, 0, 4)))
            s.Device.Stop()
            Dim scale = Function(channel As Integer) (&H4000 + &H1000 * If(model = "DI-718", channel, gains(channel))) / 32768
            Dim scan = {CShort(-2400 * scale(2)), CShort(1000 * scale(6)), &HA5S}
            Assert.Equal(Enumerable.Repeat(scan, 4).SelectMany(Function(v) v), buffer)
        End Using
    End Sub

    ''' <summary>
    ''' The ring holds 1,000,000 scans: once the reader has followed the writer past its end, the
    ''' scans the device counts as unread after Stop are there to read.
    ''' </summary>
    <Theory>
    <InlineData("DI-710")>
    <InlineData("DI-718")>
    <InlineData("DI-718Bx")>
    <InlineData("DI-161")>
    Public Sub ScanCountHoldsPastTheRingsEnd(model As String)
        Using s As New Session(model)
            Assert.Equal(StartResultCode.Success, s.Connect())
            s.Device.Channels(0).Enabled = True
            Assert.Equal(StartResultCode.Success, s.Start())
            s.Instrument.ScansPerTick = 20000
            Dim buffer(999999) As Short
            For chunk = 1 To 5
                Assert.NotEqual(-1, Within(Function() s.Device.GetInterleavedData(buffer, 0, 250000)))
            Next
            s.Device.Stop()
            Dim unread As Integer = CObj(s.Device).NumberOfScansAvailable
            Assert.NotEqual(-1, Within(Function() s.Device.GetInterleavedData(buffer, 0, unread)))
        End Using
    End Sub

    <Theory>
    <InlineData("DI-710")>
    <InlineData("DI-718")>
    <InlineData("DI-718Bx")>
    <InlineData("DI-161")>
    Public Sub AStrayByteInTheStreamRaisesGap(model As String)
        Using s As New Session(model), data As New ManualResetEventSlim(), gap As New ManualResetEventSlim()
            Assert.Equal(StartResultCode.Success, s.Connect())
            s.Device.Channels(0).Enabled = True
            s.Device.Channels(s.Instrument.DigitalChannel).Enabled = True
            AddHandler s.Device.NewData, Sub() data.Set()
            AddHandler s.Device.Gap, Sub() gap.Set()
            Assert.Equal(StartResultCode.Success, s.Start())
            Assert.True(data.Wait(10000))
            Assert.False(gap.IsSet)
            s.Instrument.Send(New Byte() {&H55})
            Assert.True(gap.Wait(10000))
            s.Device.Stop()
        End Using
    End Sub

    <Theory>
    <InlineData("DI-710")>
    <InlineData("DI-718")>
    <InlineData("DI-718Bx")>
    <InlineData("DI-161")>
    Public Sub StopsAndConnectsAgain(model As String)
        Using s As New Session(model)
            Assert.Equal(StartResultCode.Success, s.Connect())
            s.Device.Channels(0).Enabled = True
            Assert.Equal(StartResultCode.Success, s.Start())
            s.Device.Stop()
            Assert.False(s.Device.IsRunning)
            Assert.True(SpinWait.SpinUntil(Function() Not s.Instrument.IsStreaming, 10000))
            Assert.Equal(StartResultCode.Success, s.Disconnect())
            Assert.Equal(StartResultCode.Success, s.Connect())
            Assert.Equal(2, s.Instrument.Commands.Where(Function(c) c = "N0").Count())
        End Using
    End Sub

    ''' <summary>
    ''' Rule: a divider search picks, of all the pairs it tries (each first divider k from 0, or
    ''' from 13 on a device without PGH when the rate needs a k of 13 or more, with its nearest
    ''' second divider d), the pair whose rate, 14400 / ((k + 1) * (channels + d)), is nearest the
    ''' request. Both searches are held to it: a channel's, run by setting its rate (a DI-718
    ''' channel only keeps the rate), and the device's own, which Start runs; Start only ever asks
    ''' it for rates some pair gives exactly, so it is called here directly.
    ''' </summary>
    <Theory>
    <InlineData("DI-710", False)>
    <InlineData("DI-718", False)>
    <InlineData("DI-718Bx", True)>
    <InlineData("DI-161", False)>
    Public Sub DividersGiveTheNearestRate(model As String, pgh As Boolean)
        Dim device = NewDevice(model)
        device.Channels(0).Enabled = True
        device.Channels(1).Enabled = True
        Dim miss = Function(k As Double, d As Double) Math.Abs(14400 / ((k + 1) * (2 + d)) - 32.5)
        Dim first = If(pgh, 0, 13)
        Dim nearest = Enumerable.Range(first, 256 - first).Min(Function(k) miss(k, Math.Round(14400 / 32.5 / (k + 1) - 2)))
        If model <> "DI-718" Then
            device.Channels(0).SampleRate = 32.5
            Assert.Equal(nearest, miss(device.BurstRateDivider(0), device.BurstRateDivider(1)), 9)
        End If
        ' Reading the count also sets it for the device's search.
        Assert.Equal(2, CObj(device).ChannelsEnabled)
        device.GetType().GetMethod("DeriveClockDividers", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(device, {32.5})
        Assert.Equal(nearest, miss(device.BurstRateDivider(0), device.BurstRateDivider(1)), 9)
    End Sub

    ''' <summary>
    ''' Rule: no search picks a negative second divider. Where the nearest d of some k falls below 0
    ''' (500 scans a second on two channels, or 5,000 on four, more than the device gives), the
    ''' pair is the nearest of those whose d is 0 or more; so for the search of an analog channel,
    ''' of the device and of the digital channel.
    ''' </summary>
    <Theory>
    <InlineData("DI-710", 2, 500.0)>
    <InlineData("DI-710", 4, 5000.0)>
    <InlineData("DI-161", 2, 500.0)>
    <InlineData("DI-161", 4, 5000.0)>
    Public Sub DividersAreNeverNegative(model As String, channels As Integer, rate As Double)
        Dim device = NewDevice(model)
        For channel = 0 To channels - 1
            device.Channels(channel).Enabled = True
        Next
        Assert.Equal(channels, CObj(device).ChannelsEnabled)
        Dim miss = Function(k As Double, d As Double) Math.Abs(14400 / ((k + 1) * (channels + d)) - rate)
        Dim first = If(14400 / rate / channels - 1 < 13, 0, 13)
        Dim nearest = Enumerable.Range(first, 256 - first).Min(Function(k) miss(k, Math.Max(0, Math.Round(14400 / rate / (k + 1) - channels))))
        Dim derive = device.GetType().GetMethod("DeriveClockDividers", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For Each search As Action In {Sub() device.Channels(0).SampleRate = rate, Sub() derive.Invoke(device, {rate}), Sub() device.Channels(16).SampleRate = rate}
            search()
            Assert.InRange(device.BurstRateDivider(1), 0, 32767)
            Assert.Equal(nearest, miss(device.BurstRateDivider(0), device.BurstRateDivider(1)), 9)
        Next
    End Sub

    ''' <summary>
    ''' A rate set on the digital channel holds at Start, as one set on an analog channel does: 75
    ''' scans a second on two channels are the dividers 15 and 10, sent as "X0F" and "M000A".
    ''' </summary>
    <Theory>
    <InlineData("DI-710")>
    <InlineData("DI-161")>
    Public Sub DigitalChannelSetsTheRate(model As String)
        Using s As New Session(model)
            Assert.Equal(StartResultCode.Success, s.Connect())
            s.Device.Channels(0).Enabled = True
            s.Device.Channels(16).Enabled = True
            s.Device.Channels(16).SampleRate = 75
            Assert.Equal(StartResultCode.Success, s.Start())
            s.Device.Stop()
            Assert.Equal({"X0F", "M000A"}, s.Instrument.Commands.Where(Function(c) "XM".Contains(c(0))))
        End Using
    End Sub

    ''' <summary>Rule: the serial number is what follows the first whole "N0", whatever comes before it.</summary>
    <Theory>
    <InlineData("DI-710")>
    <InlineData("DI-718")>
    <InlineData("DI-718Bx")>
    <InlineData("DI-161")>
    Public Sub SerialNumberFollowsTheWholeSignature(model As String)
        Using s As New Session(model)
            s.Instrument.Noise = "N"
            Assert.Equal(StartResultCode.Success, s.Connect())
            Assert.Equal(s.Instrument.Serial, s.Device.SerialNumber)
        End Using
    End Sub

    ''' <summary>
    ''' Reading the enabled count while streaming, after a channel was turned off, leaves the
    ''' decoder on the scan list it started with: the stream of two channels decodes without a gap.
    ''' </summary>
    <Theory>
    <InlineData("DI-718")>
    <InlineData("DI-718Bx")>
    Public Sub ReadingTheCountWhileStreamingKeepsTheScanList(model As String)
        Using s As New Session(model), data As New ManualResetEventSlim(), gap As New ManualResetEventSlim()
            Assert.Equal(StartResultCode.Success, s.Connect())
            s.Device.Channels(0).Enabled = True
            s.Device.Channels(1).Enabled = True
            AddHandler s.Device.NewData, Sub() data.Set()
            AddHandler s.Device.Gap, Sub() gap.Set()
            Assert.Equal(StartResultCode.Success, s.Start())
            s.Device.Channels(1).Enabled = False
            Dim count As Integer = CObj(s.Device).ChannelsEnabled
            ' The second batch after the read is decoded wholly after it.
            For batch = 1 To 2
                data.Reset()
                Assert.True(data.Wait(10000))
            Next
            s.Device.Stop()
            Assert.False(gap.IsSet)
        End Using
    End Sub

    ''' <summary>The waits on a device that does not answer: a class of its own, which runs beside the others.</summary>
    Public Class Unanswered

        ''' <summary>
        ''' A device that leaves the serial number query unanswered fails Connect, and one that
        ''' leaves the start unanswered fails Start and does not run, each after 10 seconds; a stray
        ''' "S" just before the start's echo does not hide it.
        ''' </summary>
        <Theory>
        <InlineData("DI-710")>
        <InlineData("DI-718")>
        <InlineData("DI-718Bx")>
        <InlineData("DI-161")>
        Public Sub UnansweredConnectAndStartFail(model As String)
            Using silent As New SilentInstrument(), instrument As New StartReply()
                Dim device = NewDevice(model)
                device.Connection = New TCPConnection(device.GetType()) With {.IPAddress = "127.0.0.1", .Port = silent.OnTcp()}
                Assert.Equal(StartResultCode.GeneralFailure, Within(Of StartResultCode)(Function() CObj(device).Connect()))
                CObj(device).DisConnect()
                device = NewDevice(model)
                device.Connection = New TCPConnection(device.GetType()) With {.IPAddress = "127.0.0.1", .Port = instrument.OnTcp()}
                device.Channels(0).Enabled = True
                Assert.Equal(StartResultCode.GeneralFailure, Within(Function() device.Start()))
                Assert.False(device.IsRunning)
                instrument.StartEcho = "SS1"
                Assert.Equal(StartResultCode.Success, Within(Function() device.Start()))
                device.Stop()
                CObj(device).DisConnect()
            End Using
        End Sub

        ''' <summary>
        ''' Echoes each command and answers "Y" with calibration words of 1.0, as the stand-in does,
        ''' but answers "S1" with StartEcho, nothing at first.
        ''' </summary>
        Private NotInheritable Class StartReply
            Inherits Instrument
            Public StartEcho As String = ""

            Protected Overrides Sub Received(buffer As Byte(), count As Integer)
                For Each received As String In System.Text.Encoding.ASCII.GetString(buffer, 0, count).Split(ChrW(0), StringSplitOptions.RemoveEmptyEntries)
                    Record(received)
                    If received.StartsWith("Y") Then
                        Send(received & String.Concat(Enumerable.Repeat(" 00 80", Convert.ToInt32(received.Substring(1), 16) \ 2)))
                    ElseIf received <> "S1" Then
                        Send(received)
                    ElseIf StartEcho <> "" Then
                        Send(StartEcho)
                    End If
                Next
            End Sub

            Protected Overrides Function EncodeSample(channel As Integer, value As Integer, first As Boolean) As Byte()
                Return New Byte() {}
            End Function
        End Class
    End Class
End Class
