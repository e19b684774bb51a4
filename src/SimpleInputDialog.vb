' Builds a modal single-line input dialog entirely in code. The constructor applies the saved
' theme, lays out the prompt, text box and OK/Cancel buttons on a fixed 360x140 client area, and
' maps Enter and Esc to the buttons. The shared Show centers the dialog over the owner form, shows
' it modally and returns the text on OK or Nothing otherwise, disposing the dialog on return. When
' shown, the text box gets focus with its contents selected.
Imports System.Windows.Forms

Public Class SimpleInputDialog

    Public ReadOnly Property InputText As String
        Get
            Return txtInput.Text
        End Get
    End Property

    Public Sub New(title As String, prompt As String, Optional defaultValue As String = "", Optional password As Boolean = False)
        ThemeManager.SetTheme(ThemeManager.ParseTheme(My.Settings.UiTheme, ThemeManager.AppTheme.DarkSteelBlue), False)
        ThemeManager.ApplyTheme(Me)
        Me.Text = title
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
        Me.Font = SystemFonts.MessageBoxFont
        Me.ClientSize = New Size(360, 140)

        ' Prompt
        lblPrompt.Text = prompt
        lblPrompt.AutoSize = False
        lblPrompt.Location = New Point(12, 12)
        ' Leaves 12-pixel margins on both sides: 360 - 24 = 336 pixels wide.
        lblPrompt.Size = New Size(Me.ClientSize.Width - 24, 36)

        ' Input
        txtInput.Location = New Point(12, 54)
        txtInput.Size = New Size(Me.ClientSize.Width - 24, 23)
        txtInput.Text = defaultValue
        txtInput.UseSystemPasswordChar = password

        ' OK
        btnOk.Text = "OK"
        btnOk.Size = New Size(85, 30)
        ' Right-aligns both buttons: 360 - 12 - 85 - 8 - 85 = 170, so OK spans 170 to 255, an
        ' 8-pixel gap follows, and Cancel spans 263 to 348 with a 12-pixel right margin.
        btnOk.Location = New Point(Me.ClientSize.Width - 12 - 85 - 8 - 85, 95)
        ' Clicking a button with DialogResult set closes the modal dialog and returns that value
        ' from ShowDialog.
        btnOk.DialogResult = DialogResult.OK

        ' Cancel
        btnCancel.Text = "Cancel"
        btnCancel.Size = New Size(85, 30)
        btnCancel.Location = New Point(Me.ClientSize.Width - 12 - 85, 95)
        btnCancel.DialogResult = DialogResult.Cancel

        ' Enter = OK, Esc = Cancel
        Me.AcceptButton = btnOk
        Me.CancelButton = btnCancel

        ' Add
        Me.Controls.Add(lblPrompt)
        Me.Controls.Add(txtInput)
        Me.Controls.Add(btnOk)
        Me.Controls.Add(btnCancel)

        ' Focus + select text when visible
        AddHandler Me.Shown, AddressOf OnDialogShown
    End Sub

    Private Sub OnDialogShown(sender As Object, e As EventArgs)
        txtInput.Focus()
        txtInput.SelectAll()
    End Sub

    'Show helper
    Public Shared Function Show(owner As IWin32Window, title As String, prompt As String,
                            Optional defaultValue As String = "", Optional password As Boolean = False) As String
        Using dlg As New SimpleInputDialog(title, prompt, defaultValue, password)
            Dim ownerForm = TryCast(owner, Form)

            If ownerForm IsNot Nothing Then
                dlg.StartPosition = FormStartPosition.Manual
                ' Uses outer sizes and integer division; for example, an owner at Left 100 and
                ' Width 800 with a dialog Width of 380 gives x = 100 + 420 \ 2 = 310.
                dlg.Location = New Point(
                ownerForm.Left + (ownerForm.Width - dlg.Width) \ 2,
                ownerForm.Top + (ownerForm.Height - dlg.Height) \ 2
                )
            End If

            dlg.TopMost = True

            Dim result = dlg.ShowDialog(owner)
            If result = DialogResult.OK Then
                Return dlg.InputText
            Else
                ' Nothing lets callers tell Cancel, Esc or closing the window apart from OK with
                ' an empty text box.
                Return Nothing ' user canceled
            End If
        End Using
    End Function

    ''' <summary>
    ''' MyBase.OnShown raises Shown, so OnDialogShown sets focus before this code re-centers on
    ''' Owner and activates the window.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        Dim parentForm = Me.Owner
        If parentForm IsNot Nothing Then
            Me.Location = New Point(
            parentForm.Left + (parentForm.Width - Me.Width) \ 2,
            parentForm.Top + (parentForm.Height - Me.Height) \ 2
        )
        End If
        Me.Activate()
        Me.BringToFront()
    End Sub

End Class
