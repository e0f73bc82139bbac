''' <summary>The rules of the two connections that every device's job rests on.</summary>
Public Class ConnectionTests

    <Fact>
    Public Sub UsbReadReturnsTheBytesThatCame()
        Using silent As New SilentInstrument()
            Dim usb As New UsbConnection(GetType(DI149)) With {.Port = silent.OnPseudoTerminal()}
            usb.Connect()
            silent.Send(New Byte() {1, 2, 3})
            Assert.True(SpinWait.SpinUntil(Function() usb.Available = 3, 5000))
            Dim buffer(9) As Byte
            Assert.Equal(3, usb.Read(buffer, 0, 10))
            usb.Disconnect()
        End Using
    End Sub

    ''' <summary>The DI-710, DI-718 and DI-718Bx open at 38400 baud, the others at 115200.</summary>
    <Theory>
    <InlineData(GetType(DI710), 38400)>
    <InlineData(GetType(DI718Bx), 38400)>
    <InlineData(GetType(DI155), 115200)>
    <InlineData(GetType(DI2008), 115200)>
    Public Sub UsbOpensAtTheModelsBaudRate(model As Type, baud As Integer)
        Using silent As New SilentInstrument()
            Dim usb As New UsbConnection(model) With {.Port = silent.OnPseudoTerminal()}
            usb.Connect()
            Dim port = CType(GetType(UsbConnection).GetProperty("_SerialPort", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(usb), IO.Ports.SerialPort)
            Assert.Equal(baud, port.BaudRate)
            usb.Disconnect()
        End Using
    End Sub

    ''' <summary>
    ''' A connect that the peer accepts at once is not taken for a timeout (ReadTimeout never set),
    ''' and a second Connect keeps the connection; a refused one connects nothing, and a later
    ''' Connect tries again.
    ''' </summary>
    <Fact>
    Public Sub TcpConnectsOnceAndAgain()
        Dim logged = If(IO.File.Exists("Connect.txt"), IO.File.ReadAllLines("Connect.txt").Length, 0)
        Using silent As New SilentInstrument()
            Dim tcp As New TCPConnection(GetType(DI710)) With {.IPAddress = "127.0.0.1", .Port = silent.OnTcp()}
            tcp.Connect()
            Assert.True(tcp.IsConnected)
            Assert.DoesNotContain(IO.File.ReadAllLines("Connect.txt").Skip(logged), Function(line) line.Contains("timeout"))
            tcp.Connect()
            Assert.True(tcp.IsConnected)
            tcp.Disconnect()
        End Using
        Dim closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closed.Start()
        Dim refused As New TCPConnection(GetType(DI710)) With {.IPAddress = "127.0.0.1", .Port = CType(closed.LocalEndpoint, Net.IPEndPoint).Port}
        closed.Stop()
        For attempt = 1 To 2
            refused.Connect()
            Assert.False(refused.IsConnected)
        Next
    End Sub
End Class
