''' <summary>
''' Shared by the DI-245, DI-2008 and DI-808 tests, which drive the library against the stand-in
''' DI2008Family as a user does.
''' </summary>
Public MustInherit Class AsciiFamilyTest

    ''' <summary>Polls condition until it holds, for 20 s at most.</summary>
    Protected Shared Function WaitUntil(condition As Func(Of Boolean)) As Boolean
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do Until condition()
            If watch.ElapsedMilliseconds > 20000 Then Return False
            Thread.Sleep(5)
        Loop
        Return True
    End Function

    ''' <summary>Reads scans scans with GetInterleavedData once every enabled channel holds them.</summary>
    Protected Shared Function ReadScans(dev As IDevice, scans As Integer) As Short()
        Dim inputs = dev.Channels.Where(Function(c) c.Enabled).Cast(Of IIn)().ToList()
        Assert.True(WaitUntil(Function() inputs.All(Function(c) c.Available >= scans)), "the scans never arrived")
        Dim data(scans * inputs.Count - 1) As Short
        Assert.Equal(scans, dev.GetInterleavedData(data, 0, scans))
        Return data
    End Function

    ''' <summary>One scan's values repeated, as ReadScans returns scans of them.</summary>
    Protected Shared Function Repeated(scans As Integer, ParamArray scan As Short()) As Short()
        Return Enumerable.Repeat(scan, scans).SelectMany(Function(v) v).ToArray()
    End Function

    ''' <summary>The commands the stand-in got whose first word is word, runs of spaces made one.</summary>
    Protected Shared Function Sent(s As Instrument, word As String) As String()
        Return s.Commands.Where(Function(c) c.StartsWith(word & " ")) _
            .Select(Function(c) String.Join(" ", c.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))).ToArray()
    End Function

    ''' <summary>The ewrite sequence storing text as the 16-character description at flash byte 1024.</summary>
    Protected Shared Function DescriptionWrites(text As String) As String()
        Dim bytes = System.Text.Encoding.ASCII.GetBytes(text.PadRight(16))
        Return {"ewrite -1 1024"}.Concat(bytes.Select(Function(b, i) $"ewrite {i} {b}")).Concat({"ewrite -1 -1"}).ToArray()
    End Function

    ''' <summary>
    ''' The ring wrap: one digital input alone streams 1,000,000 scans and the stand-in goes quiet
    ''' there, so the last batch decoded ends exactly at the end of the 1,000,000-scan rings. The
    ''' reader then crosses the end, and reading goes on after it.
    ''' </summary>
    Protected Shared Sub ReadAcrossTheRingEnd(s As DI2008Family, dev As IDevice, digital As Integer, scansAvailable As Func(Of Integer))
        Dim input = CType(dev.Channels(digital), IIn)
        input.Enabled = True
        s.Values(digital) = 3
        s.ScanLimit = 1000000
        ' Fast only once started: before, the device decodes nothing, and a full pseudo-terminal
        ' would hold the stream back.
        Assert.Equal(StartResultCode.Success, dev.Start())
        s.ScansPerTick = 10000
        s.TickMilliseconds = 1
        For chunk = 1 To 9
            Assert.Equal(Repeated(100000, 3), ReadScans(dev, 100000))
        Next
        ' The channel's head is back at 0, one wrap ahead of its tail at 900,000.
        Assert.True(WaitUntil(Function() input.Available = 100000), "available at the ring end: " & input.Available)
        Assert.Equal(Repeated(100000, 3), ReadScans(dev, 100000))
        ' The reader has crossed the end as well: nothing waits, for the channel or the device.
        Assert.Equal(0, input.Available)
        Assert.Equal(0, scansAvailable())
        s.Values(digital) = 1
        s.ScanLimit = 1001000
        Assert.Equal(Repeated(1000, 1), ReadScans(dev, 1000))
        dev.Stop()
    End Sub

    ''' <summary>
    ''' A read of more scans than will ever come: after Stop, one more scan than the device holds
    ''' is asked for. Once no new scan has come for 10 s, the read gives -1, and the scans held
    ''' are still there to read.
    ''' </summary>
    Protected Shared Sub GiveUpOnScansThatNeverCome(s As DI2008Family, dev As IDevice)
        Dim input = CType(dev.Channels(0), IIn)
        input.Enabled = True
        s.Values(0) = 100
        Assert.Equal(StartResultCode.Success, dev.Start())
        Assert.True(WaitUntil(Function() input.Available >= 10), "the scans never arrived")
        dev.Stop()
        Dim held = input.Available
        Dim data(held) As Short
        Dim read = Task.Run(Function() dev.GetInterleavedData(data, 0, held + 1))
        Assert.True(read.Wait(40000), "the read never gave up")
        Assert.Equal(-1, read.Result)
        Assert.Equal(Repeated(held, 100), ReadScans(dev, held))
    End Sub

End Class
