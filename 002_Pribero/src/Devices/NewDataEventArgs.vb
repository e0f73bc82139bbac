' Event data types with plain settable properties that start at zero and are not validated.
' NewDataEventArgs carries a scan count and an enabled-channel count. GapEventArgs carries a
' single integer position.
Namespace Devices
Public Class NewDataEventArgs
    Inherits EventArgs

#Region "Declarations"

    Dim _scans As Integer = 0
    Dim _channelsEnabled As Integer = 0

#End Region

#Region "Properties"

    ''' <summary>
    ''' Holds whatever count the raiser assigns, with no range check, so zero or negative values
    ''' pass through unchanged.
    ''' </summary>
    Public Property Scans() As Integer
        Get
            Return _scans
        End Get
        Set(ByVal Value As Integer)
            _scans = Value
        End Set
    End Property

    Public Property ChannelsEnabled() As Integer
        Get
            Return _channelsEnabled
        End Get
        Set(ByVal Value As Integer)
            _channelsEnabled = Value
        End Set
    End Property

#End Region

End Class

Public Class GapEventArgs
    Inherits EventArgs

#Region "Declarations"

    Dim _position As Integer = 0

#End Region

#Region "Properties"

    Public Property Position() As Integer
        Get
            Return _position
        End Get
        Set(ByVal Value As Integer)
            _position = Value
        End Set
    End Property

#End Region

End Class
End Namespace
