''' <summary>
''' The jobs of the DI-145, DI-149 and DI-155, driven through the library as a user drives them,
''' against the instrument stand-in (stubs/Instruments, DI14x) on a pseudo-terminal.
''' </summary>
Public Class DI14xTests
    Implements IDisposable

    Private standIn As DI14x
    Private dev As IDevice

    ' What each model's stand-in streams on the channels a test enables (channel number, raw value):
    ' analog inputs, digital inputs (8), frequency (9) and counter (10).
    Private Shared Function Given(model As String) As Dictionary(Of Integer, Integer)
        Select Case model
            Case "DI-145" : Return New Dictionary(Of Integer, Integer) From {{0, -1234}, {3, 2047}, {8, 2}}
            Case "DI-149" : Return New Dictionary(Of Integer, Integer) From {{2, 1500}, {7, -2048}, {8, 9}, {9, 4321}, {10, 16000}}
            Case Else : Return New Dictionary(Of Integer, Integer) From {{1, -5000}, {3, 8191}, {8, 21}, {9, 1234}, {10, 9999}}
        End Select
    End Function

    ' Plays the model on a new pseudo-terminal, gives its path to a new device as Port and enables
    ' the channels numbered.
    Private Function Open(model As String, ParamArray enabled As Integer()) As IDevice
        standIn = New DI14x(model)
        dev = If(model = "DI-145", New DI145(), If(model = "DI-149", CType(New DI149(), IDevice), New DI155()))
        CType(dev.Connection, UsbConnection).Port = standIn.OnPseudoTerminal()
        For Each number In enabled
            Channel(number).Enabled = True
        Next
        Return dev
    End Function

    Private Function Channel(number As Integer) As IChannel
        Return dev.Channels.First(Function(c) c.Number = number)
    End Function

    ' Runs a call that blocks until data comes, failing the test rather than hanging it.
    Private Shared Function Within(Of T)(blocking As Func(Of T)) As T
        Dim task = Tasks.Task.Run(blocking)
        Assert.True(task.Wait(60000), "the call did not return")
        Return task.Result
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            Assert.True(watch.ElapsedMilliseconds < 60000, "timed out")
            Thread.Sleep(5)
        Loop
    End Sub

    Private Function Read(number As Integer, count As Integer) As Short()
        Dim buffer(count - 1) As Short
        Assert.Equal(count, Within(Function() CType(Channel(number), IIn).GetData(buffer, 0, count)))
        Return buffer
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If dev IsNot Nothing AndAlso dev.IsRunning Then dev.Stop()
        dev?.Connection.Disconnect()
        standIn?.Dispose()
    End Sub

    <Theory, InlineData("DI-145"), InlineData("DI-149"), InlineData("DI-155")>
    Public Sub OpensAndReadsTheSerialNumber(model As String)
        Open(model)
        standIn.Serial = "Q7W8E9R0"
        Assert.Equal(StartResultCode.Success, CObj(dev).Connect())
        Assert.True(dev.Connection.IsConnected)
        Assert.Equal("Q7W8E9R0", dev.SerialNumber)
        Assert.Contains("info 6", standIn.Commands)
    End Sub

    <Theory>
    <InlineData("DI-145", "slist 0 0|slist 1 3|slist 2 8")>
    <InlineData("DI-149", "slist 0 2|slist 1 7|slist 2 8|slist 3 777|slist 4 10")>
    <InlineData("DI-155", "slist 0 769|slist 1 3|slist 2 8|slist 3 777|slist 4 10")>
    Public Sub ChosenChannelsAndRangesMakeTheScanList(model As String, scanList As String)
        Open(model, Given(model).Keys.ToArray())
        ' DI-155 analog ranges and DI-149/155 frequency ranges go into the code's high byte.
        If model = "DI-155" Then CType(Channel(1), IAnalogVoltage).InputRange = CType(Channel(1), IIn).PossibleInputRanges(3)
        If model <> "DI-145" Then CObj(Channel(9)).InputRange = CType(Channel(9), IIn).PossibleInputRanges(2)
        dev.Start()
        Assert.Equal(scanList.Split("|"c), standIn.Commands.Where(Function(c) c.StartsWith("slist")))
    End Sub

    <Theory>
    <InlineData("DI-145", 120.0, Nothing)>
    <InlineData("DI-149", 1000.0, "srate 750")>
    <InlineData("DI-155", 1000.0, "srate 375")>
    Public Sub SampleRateIsSentAndSharedByAllChannels(model As String, rate As Double, srate As String)
        Open(model, 0, If(model = "DI-145", 8, 10))
        Channel(0).SampleRate = 1000
        ' The DI-149 digital output has no rate: it reports 0.
        Assert.All(dev.Channels.Where(Function(c) Not TypeOf c Is DI149DigitalOut), Sub(c) Assert.Equal(rate, c.SampleRate, 6))
        dev.Start()
        Assert.Equal(If(srate Is Nothing, New String() {}, {srate}), standIn.Commands.Where(Function(c) c.StartsWith("srate")))
    End Sub

    <Theory, InlineData("DI-145"), InlineData("DI-149"), InlineData("DI-155")>
    Public Sub StreamsTheGivenValuesToGetDataAndGetInterleavedData(model As String)
        Dim values = Given(model)
        Open(model, values.Keys.ToArray())
        For Each pair In values
            standIn.Values(pair.Key) = pair.Value
        Next
        dev.Start()
        ' Each read asks for more samples than have come yet.
        For Each pair In values
            Assert.All(Read(pair.Key, CType(Channel(pair.Key), IIn).Available + 20), Sub(v) Assert.Equal(pair.Value, v))
        Next
        Dim interleaved(20 * values.Count - 1) As Short
        Assert.Equal(20, Within(Function() dev.GetInterleavedData(interleaved, 0, 20)))
        Assert.Equal(Enumerable.Repeat(values.Values, 20).SelectMany(Function(v) v).Select(Function(v) CShort(v)), interleaved)
    End Sub

    <Theory, InlineData("DI-145"), InlineData("DI-149"), InlineData("DI-155")>
    Public Sub RaisesNewDataAndAGapOnAStrayByte(model As String)
        Open(model, Given(model).Keys.ToArray())
        Dim newData As NewDataEventArgs = Nothing, gaps As Integer
        AddHandler dev.NewData, Sub(s, e) newData = CType(e, NewDataEventArgs)
        AddHandler dev.Gap, Sub(s, e) Interlocked.Increment(gaps)
        dev.Start()
        WaitFor(Function() newData IsNot Nothing AndAlso newData.Scans > 0)
        Assert.Equal(Given(model).Count, newData.ChannelsEnabled)
        Assert.Equal(0, gaps)
        standIn.Send(New Byte() {0})
        WaitFor(Function() gaps > 0)
    End Sub

    ' A read of more scans than will ever come, after Stop: once no new scan has come for 10 s it
    ' gives -1, and the scans held are still there to read.
    <Theory, InlineData("DI-145"), InlineData("DI-149"), InlineData("DI-155")>
    Public Sub GivesUpOnScansThatNeverCome(model As String)
        Open(model, 0)
        standIn.Values(0) = 100
        dev.Start()
        WaitFor(Function() CType(Channel(0), IIn).Available >= 10)
        dev.Stop()
        Dim held = CType(Channel(0), IIn).Available
        Dim buffer(held) As Short
        Assert.Equal(-1, Within(Function() dev.GetInterleavedData(buffer, 0, held + 1)))
        Assert.Equal(held, Within(Function() dev.GetInterleavedData(buffer, 0, held)))
        Assert.All(buffer.Take(held), Sub(v) Assert.Equal(100S, v))
    End Sub

    ' On an instrument that answers nothing, Connect and the serial number query give up (no
    ' serial number) rather than wait for ever.
    <Theory, InlineData("DI-145"), InlineData("DI-149"), InlineData("DI-155")>
    Public Sub ASilentDeviceGivesNoSerialNumber(model As String)
        Using silent As New SilentInstrument()
            Open(model)
            CType(dev.Connection, UsbConnection).Port = silent.OnPseudoTerminal()
            Assert.Equal(StartResultCode.Success, Within(Of StartResultCode)(Function() CObj(dev).Connect()))
            Assert.True(String.IsNullOrEmpty(Within(Function() dev.SerialNumber)))
        End Using
    End Sub

    ' With no echo of "start", Start fails and the device is not running.
    <Theory, InlineData("DI-145"), InlineData("DI-149"), InlineData("DI-155")>
    Public Sub StartFailsWhenTheDeviceDoesNotEcho(model As String)
        Using silent As New SilentInstrument()
            Open(model, 0)
            CType(dev.Connection, UsbConnection).Port = silent.OnPseudoTerminal()
            Assert.Equal(StartResultCode.GeneralFailure, Within(Function() dev.Start()))
            Assert.False(dev.IsRunning)
        End Using
    End Sub

    <Theory, InlineData("DI-149"), InlineData("DI-155")>
    Public Sub DigitalOutputSendsTheDCommand(model As String)
        Open(model)
        CObj(dev).Connect()
        Dim output = dev.Channels.OfType(Of IOut)().Single()
        Assert.Equal(IODirection.Output, CType(output, IDigital).Direction)
        Assert.Equal(0, output.SetData(New Integer() {10}, 0, 1))
        Assert.True(standIn.WaitForCommand("D0A"))
    End Sub

    <Theory, InlineData("DI-149"), InlineData("DI-155")>
    Public Sub CounterResetStartsTheCountAgain(model As String)
        Open(model, 10)
        standIn.Values(10) = 500
        dev.Start()
        Assert.All(Read(10, 5), Sub(v) Assert.Equal(500S, v))
        CType(Channel(10), ICounter).Reset()
        Assert.True(standIn.WaitForCommand("R1"))
        WaitFor(Function() Read(10, 1)(0) = 0)
    End Sub

    <Fact>
    Public Sub DI145ConvertsRawCountsToVolts()
        Open("DI-145", 0, 1)
        standIn.Values(0) = 1024
        standIn.Values(1) = -2048
        dev.Start()
        Dim analog = CType(Channel(0), DI145AnalogVoltageIn)
        Assert.All(analog.ConvertToVolts(Of Short, Double)(Read(0, 5)), Sub(v) Assert.Equal(5.0, v, 6))
        Assert.All(analog.ConvertToVolts(Of Short, Double)(Read(1, 5)), Sub(v) Assert.Equal(-10.0, v, 6))
    End Sub

    ' The ring rules, on channels that each stream a ramp (one more every scan, wrapping at the
    ' channel's mask) fast enough to fill the 1,000,000-scan ring within seconds.
    Private numbers, masks As Integer()
    Private last As Integer?()

    Private Sub StreamRamps(model As String, channels As Integer(), channelMasks As Integer(), scanLimit As Integer)
        Open(model, channels)
        numbers = channels
        masks = channelMasks
        ReDim last(channels.Length - 1)
        For Each number In channels
            standIn.Steps(number) = 1
        Next
        standIn.ScanLimit = scanLimit
    End Sub

    ' The ramps stream fast only once Start has returned: the device decodes nothing before, and a
    ' pseudo-terminal filled up by then would hold the stream back with no new data to report.
    Private Sub StartRamps()
        dev.Start()
        standIn.ScansPerTick = 20000
        standIn.TickMilliseconds = 1
    End Sub

    ' Checks that each channel's values went up by one from sample to sample.
    Private Sub AssertRamp(values As Short(), channels As Integer, first As Integer)
        Dim breaks = 0
        For i = 0 To values.Length - 1
            Dim j = first + i Mod channels
            If last(j).HasValue AndAlso ((values(i) - last(j).Value) And masks(j)) <> 1 Then breaks += 1
            last(j) = values(i)
        Next
        Assert.Equal(0, breaks)
    End Sub

    Private Sub ReadInterleaved(scans As Integer)
        Dim buffer(numbers.Length * scans - 1) As Short
        Assert.Equal(scans, Within(Function() dev.GetInterleavedData(buffer, 0, scans)))
        AssertRamp(buffer, numbers.Length, 0)
    End Sub

    ' Each channel's Available, then the device's NumberOfScansAvailable.
    Private Function Counts() As Integer()
        Return numbers.Select(Function(n) CType(Channel(n), IIn).Available).Append(CInt(CObj(dev).NumberOfScansAvailable)).ToArray()
    End Function

    <Theory>
    <InlineData("DI-145", New Integer() {8}, New Integer() {3})>
    <InlineData("DI-149", New Integer() {0, 10}, New Integer() {4095, 16383})>
    <InlineData("DI-155", New Integer() {0, 9}, New Integer() {16383, 16383})>
    Public Sub ScanCountsAndDataHoldAcrossTheRingWrap(model As String, channels As Integer(), channelMasks As Integer())
        StreamRamps(model, channels, channelMasks, 1000000)
        Dim scans As Integer = -1, mostAfterWrap As Integer
        AddHandler dev.NewData, Sub(s, e)
                                    scans = CType(e, NewDataEventArgs).Scans
                                    If standIn.ScanLimit > 1000000 Then mostAfterWrap = Math.Max(mostAfterWrap, scans)
                                End Sub
        StartRamps()
        ReadInterleaved(400000)
        ' Exactly one lap streamed: 600,000 scans are left, on every count.
        WaitFor(Function() standIn.ScansSent = 1000000 AndAlso scans = 600000)
        Assert.All(Counts(), Sub(count) Assert.Equal(600000, count))
        standIn.ScanLimit = 1100000
        For i = 1 To 7
            ReadInterleaved(100000)
        Next
        Assert.All(Counts(), Sub(count) Assert.Equal(0, count))
        Assert.InRange(mostAfterWrap, 1, 700000)
    End Sub

    ' A serial number asked for while the device streams is not queried then: the query would
    ' drop stream bytes and put its reply among them. The ramps go on unbroken across it.
    <Theory>
    <InlineData("DI-145", New Integer() {0, 8}, New Integer() {4095, 3})>
    <InlineData("DI-149", New Integer() {0, 10}, New Integer() {4095, 16383})>
    <InlineData("DI-155", New Integer() {0, 9}, New Integer() {16383, 16383})>
    Public Sub ReadingTheSerialNumberWhileStreamingKeepsTheStream(model As String, channels As Integer(), channelMasks As Integer())
        StreamRamps(model, channels, channelMasks, 0)
        dev.Start()
        ReadInterleaved(20)
        Within(Function() dev.SerialNumber)
        ReadInterleaved(100)
        Assert.DoesNotContain("info 6", standIn.Commands)
    End Sub

    ' Not on the DI-145: its decoding waits 10 ms on each port event, so two laps take it half a minute.
    <Theory>
    <InlineData("DI-149", New Integer() {0, 10}, New Integer() {4095, 16383})>
    <InlineData("DI-155", New Integer() {0, 9}, New Integer() {16383, 16383})>
    Public Sub AnOverrunRingKeepsTheNewestScansInOrder(model As String, channels As Integer(), channelMasks As Integer())
        StreamRamps(model, channels, channelMasks, 2100000)
        StartRamps()
        ' Left unread, the ring is overrun twice; once all is sent and the port stays drained, each
        ' channel holds a full ring.
        Dim port = CType(dev.Connection, UsbConnection), drained = Stopwatch.StartNew()
        WaitFor(Function()
                    If standIn.ScansSent < 2100000 OrElse port.Available > 0 Then drained.Restart()
                    Return drained.ElapsedMilliseconds > 200
                End Function)
        ' A first short read ends before the ring's end; the rest is still there after it.
        For j = 0 To channels.Length - 1
            Assert.Equal(1000000, CType(Channel(channels(j)), IIn).Available)
            AssertRamp(Read(channels(j), 1000), 1, j)
            AssertRamp(Read(channels(j), 899000), 1, j)
        Next
    End Sub
End Class
