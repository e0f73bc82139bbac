Namespace Channels
    ''' <summary>
    ''' Specifies the functionality of an input channel.
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IIn
        Inherits IChannel
        ''' <summary>
        ''' Returns the complete list of all of the possible input ranges available for this channel
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double))
        ''' <summary>
        ''' While in streaming mode, gets the amount of data, in bytes, currently available to be returned.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property Available() As Integer
        ''' <summary>
        ''' Acquires and returns requested data from the device, as engineering units.
        ''' </summary>
        ''' <typeparam name="T">One of the various data types corresponding to numbers, booleans, or decimals.</typeparam>
        ''' <param name="buffer">An array of which to place the data.</param>
        ''' <param name="offset">Specifies the array index at which to begin placing data.</param>
        ''' <param name="size">Specifies the desired number of scans to return.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer
    End Interface
End Namespace
