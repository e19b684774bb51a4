<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ErrorReportForm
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' ErrorReportForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Name = "ErrorReportForm"
        Text = "ErrorReportForm"
        ResumeLayout(False)
    End Sub

#Disable Warning IDE1006 ' Naming Styles
    Private ReadOnly lblInfo As New Label()               ' Information text block (plain-language explanation)
    Private ReadOnly txtErrorDetails As New TextBox()     ' Main details area (scrollable, multiline)
    Private ReadOnly lblComment As New Label()            ' Prompt for optional user comment
    Private ReadOnly txtComment As New TextBox()          ' User comment / contact info (multiline)
    Private ReadOnly btnSend As New Button()              ' Send report (Enabled if internet connected)
    Private ReadOnly btnCancel As New Button()            ' Close without sending
    Private ReadOnly lblInternetStatus As New Label()     ' Internet connection status label
#Enable Warning IDE1006 ' Naming Styles
End Class
