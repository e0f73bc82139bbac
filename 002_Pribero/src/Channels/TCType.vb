Namespace Channels
    ''' <summary>
    ''' Enumerates the available types of Thermocouples that Pribero supports. All of these types are not available on all devices.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TCType
        ''' <summary>
        ''' Values number from 0 in declaration order, so reordering changes stored values.
        ''' </summary>
        J
        K
        T
        B
        R
        E
        N
        S
    End Enum
End Namespace
