Namespace Channels
    ''' <summary>
    ''' Enumerates the possible methods of oversampling.
    ''' </summary>
    ''' <remarks>
    ''' <para>During oversampling, data is taken at a rate faster than can be handled by USB, and converted to a different value based on the selected Oversampling Method. Only Average, Min, Max, and RMS are supported on ethernet devices.</para>
    ''' </remarks>
    Public Enum OversamplingMethod
        ''' <summary>
        ''' Indicates the Average value.
        ''' </summary>
        ''' <remarks></remarks>
        Average
        ''' <summary>
        ''' Indicates the Maximum value.
        ''' </summary>
        ''' <remarks></remarks>
        Maximum
        ''' <summary>
        ''' Indicates the Minimum value.
        ''' </summary>
        ''' <remarks></remarks>
        Minimum
        ''' <summary>
        ''' Indicates the Root-Mean-Square Value
        ''' </summary>
        ''' <remarks></remarks>
        RMS
        ''' <summary>
        ''' Indiciates the frequency subsampling method. Note: The use of this method will not perform any actual frequency measurement based on input signal. Frequency measurement is performed by setting a channel as a Frequency Channel.
        ''' </summary>
        ''' <remarks></remarks>
        Frequency
        ''' <summary>
        ''' Indiciates the last sample acquired in the sample period. Note that this is not an officially supported oversampling method. Use of this method might not function as expected.
        ''' </summary>
        ''' <remarks></remarks>
        LastPoint = 7
    End Enum
End Namespace
