Namespace Channels
    ''' <summary>
    ''' Specifies a Counter channel
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface ICounter
        Inherits IChannel
        ''' <summary>
        ''' Resets the value of the counter to 0.
        ''' </summary>
        ''' <remarks></remarks>
        Sub Reset()
    End Interface
End Namespace
