Namespace Channels
    ''' <summary>
    ''' Specifies a Digital channel
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IDigital
        Inherits IChannel
        ''' <summary>
        ''' Specifies whether the Digital channel is currently input, output, or both.
        ''' </summary>
        ''' <value>Both is not supported for any device.</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Direction() As IODirection
    End Interface
End Namespace
