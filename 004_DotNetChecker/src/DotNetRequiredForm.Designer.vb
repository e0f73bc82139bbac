<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public NotInheritable Class DotNetRequiredForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblDotNet45 As System.Windows.Forms.LinkLabel
    Friend WithEvents lblDotNet403 As System.Windows.Forms.LinkLabel
    Friend WithEvents lblMessage As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblDotNet45 = New System.Windows.Forms.LinkLabel()
        Me.lblDotNet403 = New System.Windows.Forms.LinkLabel()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(12, 9)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(360, 60)
        Me.lblMessage.TabIndex = 0
        '
        'lblDotNet45
        '
        Me.lblDotNet45.AutoSize = True
        Me.lblDotNet45.Location = New System.Drawing.Point(12, 78)
        Me.lblDotNet45.Name = "lblDotNet45"
        Me.lblDotNet45.TabIndex = 1
        Me.lblDotNet45.TabStop = True
        '
        'lblDotNet403
        '
        Me.lblDotNet403.AutoSize = True
        Me.lblDotNet403.Location = New System.Drawing.Point(12, 102)
        Me.lblDotNet403.Name = "lblDotNet403"
        Me.lblDotNet403.TabIndex = 2
        Me.lblDotNet403.TabStop = True
        '
        'DotNetRequiredForm
        '
        Me.ClientSize = New System.Drawing.Size(384, 135)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.lblDotNet45)
        Me.Controls.Add(Me.lblDotNet403)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "DotNetRequiredForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DotNetChecker"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
