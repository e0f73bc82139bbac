Namespace Channels
    ''' <summary>
    ''' Specify whether the input should be Single-Ended or Differential.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum InputConfiguration
        ''' <summary>
        ''' The input voltage lead wires are independently referenced to ground.
        ''' </summary>
        ''' <remarks></remarks>
        SingleEnded
        ''' <summary>
        ''' The voltage difference between the positive and negative leads will be measured.
        ''' </summary>
        ''' <remarks></remarks>
        Differential
    End Enum
End Namespace
