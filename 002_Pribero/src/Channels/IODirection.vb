Namespace Channels
    ''' <summary>
    ''' Indicates the direction that is currently configured for the device. Also used to specify a direction change.
    ''' </summary>
    ''' <remarks>Both is only used for some types of channels.</remarks>
    Public Enum IODirection
        ''' <summary>
        ''' An channel is capable of receiving input
        ''' </summary>
        ''' <remarks></remarks>
        Input
        ''' <summary>
        ''' An channel is capable of generating output
        ''' </summary>
        ''' <remarks></remarks>
        Output
        ''' <summary>
        ''' An channel is capable of receiving input and generating output.
        ''' </summary>
        ''' <remarks></remarks>
        Both
    End Enum
End Namespace
