' Byte transport behind both the TCP and USB connections; callers write bytes and read them back
' once Available or NewData shows data arrived.
Namespace Connections
    Friend Interface IConnectionIO
        Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer
        ''' <summary>
        ''' Results differ by transport: TCP returns 0, or -1 on failure, while USB returns size and
        ''' lets failures throw.
        ''' </summary>
        Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer
        ReadOnly Property Available() As Integer
        Event NewData As NewDataEventHandler
    End Interface
End Namespace
