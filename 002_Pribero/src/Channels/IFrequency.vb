Namespace Channels
    ''' <summary>
    ''' Specifies a Frequency channel
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IFrequency
        Inherits IChannel
        ''' <summary>
        ''' Gets or sets the current Rate readout of the channel.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Rate() As Double
    End Interface
End Namespace
