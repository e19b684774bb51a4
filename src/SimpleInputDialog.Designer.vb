Partial Class SimpleInputDialog
    Inherits Form

    Private ReadOnly lblPrompt As New Label
    Private ReadOnly txtInput As New TextBox
    Private ReadOnly btnOk As New Button
    Private ReadOnly btnCancel As New Button

End Class
