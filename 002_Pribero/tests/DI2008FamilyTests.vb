''' <summary>
''' The DI-2008 and the DI-808, which share one protocol, through the library on the stand-in's
''' pseudo-terminal. A derived class names the model and its channel classes.
''' </summary>
Public MustInherit Class DI2008FamilyTests
    Inherits AsciiFamilyTest
    Implements IDisposable

    Protected ReadOnly s As DI2008Family
    Protected ReadOnly dev As IDevice
    ''' <summary>The same DI2008 or DI808, for its members outside IDevice.</summary>
    Protected ReadOnly model As Object
    Private ReadOnly thermocouple, counter, digitalOut As Type

    Protected Sub New(name As String, device As IDevice, thermocouple As Type, counter As Type, digitalOut As Type)
        s = New DI2008Family(name)
        dev = device
        model = device
        Me.thermocouple = thermocouple
        Me.counter = counter
        Me.digitalOut = digitalOut
        Dim usb As New UsbConnection(device.GetType()) With {.Port = s.OnPseudoTerminal()}
        dev.Connection = usb
        Assert.Equal(StartResultCode.Success, model.Connect())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopped first: data still arriving on a closed port would throw on a pool thread.
        If dev.IsRunning Then dev.Stop()
        model.Disconnect()
        s.Dispose()
    End Sub

    <Fact>
    Public Sub ReadsTheSerialNumber()
        s.Serial = "Q5W8E2R7"
        Assert.Equal("Q5W8E2R7", dev.SerialNumber)
    End Sub

    <Fact>
    Public Sub ReadsAndStoresTheDescription()
        s.Description = "Bench B"
        Assert.Equal("Bench B         ", CStr(model.Description))
        model.Description = "Kiln 2"
        Assert.Equal("Kiln 2          ", CStr(model.Description))
        Assert.Equal(DescriptionWrites("Kiln 2"), Sent(s, "ewrite"))
    End Sub

    <Fact>
    Public Sub ProgramsChannelTypesAndRanges()
        ' Thermocouples on 0..6: B, E, J, channel 3 keeping the default K, N, R, S.
        Dim types = {TCType.B, TCType.E, TCType.J, TCType.K, TCType.N, TCType.R, TCType.S}
        For n = 0 To 6
            Assert.True(dev.ChangeChannelType(n, thermocouple))
            If n <> 3 Then CType(dev.Channels(n), IThermocouple).Type = types(n)
        Next
        CType(dev.Channels(7), IAnalogVoltage).InputRange = New Range(Of Double) With {.Minimum = -10, .Maximum = 10}
        Assert.True(dev.ChangeChannelType(9, counter))
        For n = 0 To 9
            dev.Channels(n).Enabled = True
        Next
        Assert.Equal(StartResultCode.Success, dev.Start())
        dev.Stop()
        ' Thermocouple: &H1000 + gain * 256 + number, the gains B 0, E 1, J 2, K 3, N 4, R 5, S 6.
        ' Voltage: gain * 256 + number, ±10 V being gain 10. Then digital input 0, counter 1.
        Dim codes = Enumerable.Range(0, 7).Select(Function(n) $"chn {n} {4096 + 257 * n}")
        Assert.Equal(codes.Concat({"chn 7 2567"}), Sent(s, "chn"))
        Assert.Equal({"dchn 0 0", "dchn 1 1"}, Sent(s, "dchn").Distinct())
    End Sub

    <Fact>
    Public Sub SendsTheRate()
        dev.Channels(0).Enabled = True
        dev.Channels(2).Enabled = True
        dev.Channels(0).SampleRate = 0.5
        Assert.Equal(StartResultCode.Success, dev.Start())
        dev.Stop()
        ' Two channels at 0.5 Hz aim at 5 Hz: the slow path, exact at AF 13 and SF 99 (8000 / 100
        ' / 16), the word 13 * 256 + 99.
        Assert.Equal({"xrate 3427 5"}, Sent(s, "xrate"))
    End Sub

    <Fact>
    Public Sub StreamsVoltageThermocoupleDigitalAndCounter()
        Assert.True(dev.ChangeChannelType(1, thermocouple))
        Assert.True(dev.ChangeChannelType(9, counter))
        For Each n In {0, 1, 8, 9}
            dev.Channels(n).Enabled = True
        Next
        s.Values(0) = 32767
        s.Values(1) = -32768
        s.Values(8) = 2
        s.Values(9) = 4660
        Assert.Equal(StartResultCode.Success, dev.Start())
        Assert.Equal(Repeated(50, 32767, -32768, 2, 4660), ReadScans(dev, 50))
        dev.Stop()
    End Sub

    <Fact>
    Public Sub ResetsTheCounter()
        Assert.True(dev.ChangeChannelType(8, counter))
        dev.Channels(8).Enabled = True
        s.Values(8) = 4660
        Assert.Equal(StartResultCode.Success, dev.Start())
        Assert.Equal({4660S}, ReadScans(dev, 1))
        dev.Stop()
        CType(dev.Channels(8), ICounter).Reset()
        ' The next run counts from 0, in a counter ring started afresh like the others.
        Assert.Equal(StartResultCode.Success, dev.Start())
        Assert.Equal({0S, 0S}, ReadScans(dev, 2))
        dev.Stop()
    End Sub

    <Fact>
    Public Sub SetsTheDigitalOutputs()
        Dim outputs = CType(Activator.CreateInstance(digitalOut, dev), IOut)
        Assert.Equal(0, outputs.SetData({5}, 0, 1))
        Assert.True(WaitUntil(Function() s.DigitalOutputs = 5))
    End Sub

    <Theory>
    <InlineData(100.0, 1, 79, 0, 0, 100.0)>
    <InlineData(100.0, 2, 3, 0, 1, 2000.0)>
    <InlineData(0.5, 2, 99, 13, 0, 5.0)>
    <InlineData(1.0, 1, 123, 15, 0, 8000 / 18 / 124)>
    Public Sub DerivesTheRate(rate As Double, channels As Integer, sf As Integer, af As Integer, sinc4 As Integer, result As Double)
        ' One channel above 64 Hz: AF 0 and SF = 8000 / rate - 1. Several: the target is 10 * rate,
        ' AF 0 and SF = 8000 / target / channels - 1 from 50 Hz on. Slower: AF 1..15 searched for
        ' the rate nearest the target, the slowest (AF 15, SF 123) below it. Sinc4 is on below SF
        ' 16 with AF 0, else off, whatever it was before.
        Dim gotSF, gotAF As Integer
        Dim gotSinc4 = 1
        Assert.Equal(result, CDbl(model.DeriveSampleRate(rate, channels, gotSF, gotAF, gotSinc4)), 9)
        Assert.Equal({sf, af, sinc4}, {gotSF, gotAF, gotSinc4})
    End Sub

    <Fact>
    Public Sub ReadsAcrossTheRingEnd()
        ReadAcrossTheRingEnd(s, dev, 8, Function() model.NumberOfScansAvailable)
    End Sub

    <Fact>
    Public Sub GivesUpOnScansThatNeverCome()
        GiveUpOnScansThatNeverCome(s, dev)
    End Sub

    <Fact>
    Public Sub ChangeChannelTypeRefusesWhatItDoesNotPlace()
        Dim before = dev.Channels
        Dim digital = before(8).GetType()
        Assert.False(dev.ChangeChannelType(8, thermocouple))
        Assert.False(dev.ChangeChannelType(12, digital))
        Assert.False(dev.ChangeChannelType(7, digital))
        Assert.False(dev.ChangeChannelType(12, counter))
        Assert.False(dev.ChangeChannelType(3, counter))
        Assert.Equal(before, dev.Channels)
    End Sub

End Class

Public Class DI2008Tests
    Inherits DI2008FamilyTests

    Public Sub New()
        MyBase.New("DI-2008", New DI2008(), GetType(DI2008ThermocoupleIn), GetType(DI2008CounterIn), GetType(DI2008DigitalOut))
    End Sub
End Class

Public Class DI808Tests
    Inherits DI2008FamilyTests

    Public Sub New()
        MyBase.New("DI-808", New DI808(), GetType(DI808ThermocoupleIn), GetType(DI808CounterIn), GetType(DI808DigitalOut))
    End Sub

    <Fact>
    Public Sub WorksOverTcp()
        Using t As New DI2008Family("DI-808")
            Dim d As New DI808()
            d.Connection = New TCPConnection(GetType(DI808)) With {.IPAddress = "127.0.0.1", .Port = t.OnTcp()}
            Try
                Assert.Equal(StartResultCode.Success, d.Connect())
                t.Serial = "T3C9P0R1"
                Assert.Equal("T3C9P0R1", d.SerialNumber)
                d.Channels(0).Enabled = True
                d.Channels(8).Enabled = True
                t.Values(0) = -1000
                t.Values(8) = 1
                Assert.Equal(StartResultCode.Success, d.Start())
                Assert.Equal(Repeated(50, -1000, 1), ReadScans(d, 50))
            Finally
                If d.IsRunning Then d.Stop()
                d.Disconnect()
            End Try
        End Using
    End Sub
End Class
