Namespace Devices
    ''' <summary>The wait each model's GetInterleavedData makes for a channel's scans.</summary>
    Friend Module ScanWait
        ''' <summary>
        ''' Polls the channel every 5 ms until it holds scans, from the count already seen, and
        ''' returns the last count; it stays below scans once no new scan has come for 10 s.
        ''' </summary>
        Friend Function WaitForScans(ByVal channel As Channels.IIn, ByVal scans As Integer, ByVal seen As Integer) As Integer
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Do While seen < scans And watch.ElapsedMilliseconds < 10000
                Dim waiting As Integer = channel.Available
                If waiting > seen Then watch.Restart()
                seen = waiting
                If seen < scans Then Thread.Sleep(5)
            Loop
            Return seen
        End Function
    End Module
End Namespace
