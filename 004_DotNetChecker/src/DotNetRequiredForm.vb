Partial Public NotInheritable Class DotNetRequiredForm

    ''' <summary>
    ''' Process.Start opens each of these addresses through the shell, so the link handlers below
    ''' show the page in the default browser.
    ''' </summary>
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

    ''' <summary>
    ''' Load runs before the form is first shown, so these texts replace whatever the designer set
    ''' on the labels.
    ''' </summary>
    Private Sub DotNetRequiredForm_Load(sender As Object, e As EventArgs)
        lblMessage.Text = "This program needs the Microsoft .NET Framework 4.0.3 or 4.5." &
            " Download and install it from one of the links below, then start the program again."
        lblDotNet45.Text = "Download the .NET Framework 4.5"
        lblDotNet403.Text = "Download the .NET Framework 4.0.3"
    End Sub

    Private Sub lblDotNet45_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' A failure to start the browser is not caught here and would reach the form's event loop.
        Process.Start(DOTNET_4_5_LINK)
    End Sub

    Private Sub lblDotNet403_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Process.Start(DOTNET_4_0_3_LINK)
    End Sub

    Private Sub DotNetRequiredForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' Closing this form ends the message loop of the current thread, which stops the program
        ' instead of leaving it running without a window.
        Application.ExitThread()
    End Sub

End Class
