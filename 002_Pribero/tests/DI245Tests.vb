''' <summary>The DI-245 through the library, on the stand-in's pseudo-terminal.</summary>
Public Class DI245Tests
    Inherits AsciiFamilyTest
    Implements IDisposable

    Private ReadOnly s As New DI2008Family("DI-245")
    Private ReadOnly dev As New DI245()

    Public Sub New()
        CType(dev.Connection, UsbConnection).Port = s.OnPseudoTerminal()
        Assert.Equal(StartResultCode.Success, dev.Connect())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopped first: data still arriving on a closed port would throw on a pool thread.
        If dev.IsRunning Then dev.Stop()
        dev.Disconnect()
        s.Dispose()
    End Sub

    <Fact>
    Public Sub ReadsTheSerialNumber()
        s.Serial = "K7M2Q9X4"
        Assert.Equal("K7M2Q9X4", dev.SerialNumber)
    End Sub

    <Fact>
    Public Sub ReadsAndStoresTheDescription()
        s.Description = "Bench A"
        Assert.Equal("Bench A         ", dev.Description)
        dev.Description = "Oven probe 3"
        Assert.Equal("Oven probe 3    ", dev.Description)
        Assert.Equal(DescriptionWrites("Oven probe 3"), Sent(s, "ewrite"))
    End Sub

    <Fact>
    Public Sub ProgramsChannelTypesAndRanges()
        CType(dev.Channels(0), IAnalogVoltage).InputRange = New Range(Of Double) With {.Minimum = -10, .Maximum = 10}
        Assert.True(dev.ChangeChannelType(1, GetType(DI245ThermocoupleIn)))
        Assert.True(dev.ChangeChannelType(2, GetType(DI245ThermocoupleIn)))
        CType(dev.Channels(2), IThermocouple).Type = TCType.K
        For Each n In {0, 1, 2, 4}
            dev.Channels(n).Enabled = True
        Next
        Assert.Equal(StartResultCode.Success, dev.Start())
        dev.Stop()
        ' Voltage: &HE000 Or gain * 256 + number, ±10 V being gain 10. Thermocouple: &H1000 +
        ' gain * 256 + number, channel 1 keeping the default type J (gain 2), channel 2 K (gain 3).
        Assert.Equal({"chn 0 59904", "chn 1 4609", "chn 2 4866"}, Sent(s, "chn"))
        Assert.Equal({"dchn 1"}, Sent(s, "dchn").Distinct())
    End Sub

    <Fact>
    Public Sub SendsTheRate()
        dev.Channels(0).Enabled = True
        dev.Channels(0).SampleRate = 10
        Assert.Equal(StartResultCode.Success, dev.Start())
        dev.Stop()
        ' 10 Hz on one channel: AF 5 and SF 99 (8000 / 100 / 8), the word 5 * 256 + 99.
        Assert.Equal({"xrate 1379 10"}, Sent(s, "xrate"))
    End Sub

    <Fact>
    Public Sub StreamsVoltageThermocoupleAndDigital()
        dev.ChangeChannelType(1, GetType(DI245ThermocoupleIn))
        For Each n In {0, 1, 4}
            dev.Channels(n).Enabled = True
        Next
        s.Values(0) = 8191
        s.Values(1) = -8192
        s.Values(4) = 2
        Assert.Equal(StartResultCode.Success, dev.Start())
        Assert.Equal(Repeated(50, 8191, -8192, 2), ReadScans(dev, 50))
        dev.Stop()
    End Sub

    <Theory>
    <InlineData(100.0, 1, 79, 0, 0, 100.0)>
    <InlineData(100.0, 2, 3, 0, 1, 2000.0)>
    <InlineData(0.5, 2, 99, 5, 0, 10.0)>
    Public Sub DerivesTheRate(rate As Double, channels As Integer, sf As Integer, af As Integer, sinc4 As Integer, result As Double)
        ' One channel above 64 Hz: AF 0 and SF = 8000 / rate - 1. Several: the target is 10 * rate *
        ' channels, AF 0 from 500 Hz up. Slower: AF 1..15 searched. Sinc4 is on below SF 16 with
        ' AF 0, else off, whatever it was before.
        Dim gotSF, gotAF As Integer
        Dim gotSinc4 = 1
        Assert.Equal(result, dev.DeriveSampleRate(rate, channels, gotSF, gotAF, gotSinc4), 9)
        Assert.Equal({sf, af, sinc4}, {gotSF, gotAF, gotSinc4})
    End Sub

    <Fact>
    Public Sub ReadsAcrossTheRingEnd()
        ReadAcrossTheRingEnd(s, dev, 4, Function() dev.NumberOfScansAvailable)
    End Sub

    <Fact>
    Public Sub GivesUpOnScansThatNeverCome()
        GiveUpOnScansThatNeverCome(s, dev)
    End Sub

    <Fact>
    Public Sub ChangeChannelTypeRefusesWhatItDoesNotPlace()
        Dim before = dev.Channels
        Assert.False(dev.ChangeChannelType(4, GetType(DI245ThermocoupleIn)))
        Assert.False(dev.ChangeChannelType(4, GetType(DI245AnalogVoltageIn)))
        Assert.False(dev.ChangeChannelType(0, GetType(DI245DigitalIn)))
        Assert.Equal(before, dev.Channels)
    End Sub

End Class
