Namespace Channels
    ''' <summary>
    ''' Specifies an Analog Voltage channel
    ''' </summary>
    Public Interface IAnalogVoltage
        Inherits IChannel, IOversampling
        ''' <summary>
        ''' Gets or sets the input range of the channel.
        ''' </summary>
        Property InputRange() As Range(Of Double)
    End Interface
End Namespace
