Namespace Channels
    ''' <summary>
    ''' Specifies a channel whose samples can be oversampled.
    ''' </summary>
    Public Interface IOversampling
        Property OversamplingFactor() As Double
        Property OversamplingMethod() As OversamplingMethod
    End Interface
End Namespace
