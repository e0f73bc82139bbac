Namespace Channels
    ''' <summary>
    ''' Unlike the other channel interfaces, IOut does not inherit IChannel, so an output channel
    ''' must also implement IChannel to appear in IDevice.Channels.
    ''' </summary>
    Public Interface IOut
        ''' <summary>
        ''' Add engineering units specified in data to the output queue if possible.
        ''' </summary>
        ''' <typeparam name="T">One of the various data types corresponding to doubles, integers, or decimals.</typeparam>
        ''' <param name="buffer">An array of which to place the data.</param>
        ''' <param name="offset">Specifies the array index at which to begin placing data.</param>
        ''' <param name="size">Specifies the desired number of scans to return.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function SetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer
    End Interface
End Namespace
