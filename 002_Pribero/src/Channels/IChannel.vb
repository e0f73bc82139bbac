Namespace Channels
    ''' <summary>
    ''' Contains the common members of all channel types. Not all members apply to all channel types.
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IChannel
        ''' <summary>
        ''' Specifies whether or not the channel has been enabled for sampling.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Enabled() As Boolean
        ''' <summary>
        ''' Specifies the number of this channel
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property Number() As Integer
        ''' <summary>
        ''' Specifies the sample rate of this channel.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property SampleRate() As Double
        ''' <summary>
        ''' Specifies the d range of this channel.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property DataRange() As Range(Of Double)
    End Interface
End Namespace
