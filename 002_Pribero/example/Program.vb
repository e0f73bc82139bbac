' The library's example: opens a DI-145, DI-149 or DI-155 on a serial port, enables the input
' channels asked for, streams a number of scans, prints them (raw counts) and stops.
'   dotnet run --project 002_Pribero/example -- MODEL PORT CHANNELS SCANS
'   e.g.  dotnet run --project 002_Pribero/example -- DI-149 /dev/pts/3 0,8,10 5
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("usage: MODEL PORT CHANNELS SCANS, e.g. DI-149 /dev/pts/3 0,8,10 5")
            Return 2
        End If
        Dim device As IDevice
        Select Case args(0).ToUpperInvariant()
            Case "DI-145" : device = New DI145()
            Case "DI-149" : device = New DI149()
            Case "DI-155" : device = New DI155()
            Case Else
                Console.Error.WriteLine("unknown model " & args(0))
                Return 2
        End Select
        CType(device.Connection, UsbConnection).Port = args(1)
        Dim numbers = args(2).Split(","c).Select(AddressOf Integer.Parse).ToList()
        Dim inputs = device.Channels.Where(Function(c) TypeOf c Is IIn AndAlso numbers.Contains(c.Number)).ToList()
        For Each channel In inputs
            channel.Enabled = True
        Next
        Dim scans = Integer.Parse(args(3))

        device.Connection.Connect()
        Console.WriteLine(device.Connection.Model & " serial " & device.SerialNumber)
        device.Start()
        Dim data(scans * inputs.Count - 1) As Short
        device.GetInterleavedData(data, 0, scans)
        device.Stop()
        device.Connection.Disconnect()

        ' GetInterleavedData gives each scan's values in the order of the device's channels.
        Console.WriteLine("scan" & String.Concat(inputs.Select(Function(c) vbTab & "ch" & c.Number)))
        For scan = 0 To scans - 1
            Console.WriteLine(scan & String.Concat(data.Skip(scan * inputs.Count).Take(inputs.Count).Select(Function(v) vbTab & v)))
        Next
        Return 0
    End Function
End Module
