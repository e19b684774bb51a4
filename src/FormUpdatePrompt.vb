''' <summary>
''' Asks the user whether to install a newer version and leaves the choice in PromptResult for the
''' caller to read after the dialog closes. Update Now gives OK with the UpdateNow action. The other
''' button gives Cancel with Skip plus the snooze and never-ask choices. A mandatory update disables
''' those controls. Closing any other way falls back to a one-day skip.
''' </summary>
Public Class FormUpdatePrompt
    Public Property PromptResult As UpdatePromptResult

    ''' <summary>
    ''' Set once in the constructor and read again when the No button builds its result.
    ''' </summary>
    Private ReadOnly _isMandatory As Boolean

    Public Sub New(currentVersion As String, latestVersion As String, isMandatory As Boolean)
        InitializeComponent()
        _isMandatory = isMandatory
        cboSnoozeUnit.DropDownStyle = ComboBoxStyle.DropDownList
        cboSnoozeUnit.Items.Clear()
        cboSnoozeUnit.Items.Add("Hour(s)")
        cboSnoozeUnit.Items.Add("Days")
        cboSnoozeUnit.Items.Add("Weeks")
        ' The item order must match the index cases in btnNo_Click: 0 is Hours, 1 is Days, 2 is
        ' Weeks.
        cboSnoozeUnit.SelectedIndex = 0

        ' The range 1 to 999 keeps the snooze value positive and well inside Int32 when it is
        ' converted.
        nudSnoozeValue.Minimum = 1
        nudSnoozeValue.Maximum = 999
        nudSnoozeValue.Value = 1

        lblMessage.Text = $"There is a new version of BrineRia.{vbCrLf}" &
                          $"Current version: {currentVersion}{vbCrLf}" &
                          $"New version: {latestVersion}"

        If isMandatory Then
            lblMessage.Text &= $"{vbCrLf}{vbCrLf}This update is mandatory."
            nudSnoozeValue.Enabled = False
            cboSnoozeUnit.Enabled = False
            chkNeverAskAgain.Enabled = False
            btnNo.Text = "Close"
        End If
    End Sub

    Private Sub btnUpdateNow_Click(sender As Object, e As EventArgs) Handles btnUpdateNow.Click
        PromptResult = New UpdatePromptResult With {
            .Action = UpdatePromptAction.UpdateNow
        }

        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
        ' Stays Hours if no unit item is selected, for example when SelectedIndex is -1.
        Dim selectedUnit As SnoozeUnit = SnoozeUnit.Hours

        Select Case cboSnoozeUnit.SelectedIndex
            Case 0
                selectedUnit = SnoozeUnit.Hours
            Case 1
                selectedUnit = SnoozeUnit.Days
            Case 2
                selectedUnit = SnoozeUnit.Weeks
        End Select

        ' NeverAskAgain is forced to False for mandatory updates, whatever the checkbox state.
        PromptResult = New UpdatePromptResult With {
            .Action = UpdatePromptAction.Skip,
            .NeverAskAgain = chkNeverAskAgain.Checked AndAlso Not _isMandatory,
            .SnoozeValue = Convert.ToInt32(nudSnoozeValue.Value),
            .SnoozeUnit = selectedUnit
        }

        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub FormUpdatePrompt_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Both buttons set PromptResult before calling Close, so this only fills it when the form
        ' closes some other way, such as the title-bar close box.
        If PromptResult Is Nothing Then
            PromptResult = New UpdatePromptResult With {
                .Action = UpdatePromptAction.Skip,
                .NeverAskAgain = False,
                .SnoozeValue = 1,
                .SnoozeUnit = SnoozeUnit.Days
            }
        End If
    End Sub

    ''' <summary>
    ''' Parses the saved UiTheme setting, with DarkSteelBlue passed as the default, applies it to
    ''' this form, then calls ApplyToOpenForms.
    ''' </summary>
    Private Sub FormUpdatePrompt_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ThemeManager.SetTheme(
            ThemeManager.ParseTheme(My.Settings.UiTheme,
            ThemeManager.AppTheme.DarkSteelBlue),
            False
        )
        ThemeManager.ApplyTheme(Me)
        ThemeManager.ApplyToOpenForms()
    End Sub
End Class
