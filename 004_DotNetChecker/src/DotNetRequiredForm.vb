Partial Public NotInheritable Class DotNetRequiredForm

    Private Const DOTNET_4_0_3_LINK As String = "http://www.microsoft.com/en-us/download/details.aspx?id=42642"
    Private Const DOTNET_4_5_LINK As String = "http://www.microsoft.com/en-us/download/details.aspx?id=29053"

    Public Sub New()
        InitializeComponent()
        ' Handlers are attached after InitializeComponent, because the link labels are Nothing
        ' until it creates them.
        AddHandler Me.FormClosing, AddressOf DotNetRequiredForm_FormClosing
        AddHandler Me.Load, AddressOf DotNetRequiredForm_Load
        AddHandler lblDotNet45.LinkClicked, AddressOf lblDotNet45_LinkClicked
        AddHandler lblDotNet403.LinkClicked, AddressOf lblDotNet403_LinkClicked
    End Sub

End Class
