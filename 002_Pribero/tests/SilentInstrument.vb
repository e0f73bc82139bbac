''' <summary>
''' An instrument that answers nothing and streams nothing: a bare pseudo-terminal or TCP port
''' (OnPseudoTerminal, OnTcp) that records what the library sends, for the waits on a silent device.
''' </summary>
Public NotInheritable Class SilentInstrument
    Inherits Instrument

    Protected Overrides Sub Received(buffer As Byte(), count As Integer)
        Record(System.Text.Encoding.ASCII.GetString(buffer, 0, count))
    End Sub

    Protected Overrides Function EncodeSample(channel As Integer, value As Integer, first As Boolean) As Byte()
        Return New Byte() {}
    End Function
End Class
