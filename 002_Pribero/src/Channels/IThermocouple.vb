Namespace Channels
    ''' <summary>
    ''' Specifies a Thermocouple channel
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IThermocouple
        Inherits IChannel
        ''' <summary>
        ''' Specifies the current active 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Type() As TCType
    End Interface
End Namespace
