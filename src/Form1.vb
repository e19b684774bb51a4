Imports System.Collections.Specialized

''' <summary>
''' The main window. Program.Main runs the default instance, which FormHelpSet reaches as Form1.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' "Retrieve last PW with Hotkey"; FormHelpSet pushes its checkbox here.
    ''' </summary>
    Public Property CallPassword As Boolean = My.Settings.CallPWCkhBoxState

    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ThemeManager.SetTheme(ThemeManager.ParseTheme(My.Settings.UiTheme, ThemeManager.AppTheme.DarkSteelBlue), False)
        ThemeManager.ApplyTheme(Me)
        LoadUserNames()

        ' SecretStore derives its key from the app secret, so it is fetched once and kept.
        If Not ApiKeyService.HttpsAPIkeyExists() Then
            Dim response = Await ApiKeyService.HentApiKeyAsync()
            If response IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(response.secretKey) Then
                ApiKeyService.SaveSecret(response.secretKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the accounts of My.Settings.MyList by user name, saving the list once if older entries
    ''' were migrated.
    ''' </summary>
    Public Sub LoadUserNames()
        Dim list = If(My.Settings.MyList, New StringCollection())
        Dim migrated As Boolean = False
        Dim accounts = AccountCatalog.LoadAccountsFromSettings(list, migrated)
        If migrated Then
            AccountCatalog.SaveAccountsToSettings(list, accounts)
            My.Settings.MyList = list
            My.Settings.Save()
        End If
        ComboBoxUserName.DataSource = Nothing
        ComboBoxUserName.DisplayMember = "Username"
        ComboBoxUserName.ValueMember = "Id"
        ComboBoxUserName.DataSource = accounts
    End Sub

    Private Sub chkTopMost_CheckedChanged(sender As Object, e As EventArgs) Handles chkTopMost.CheckedChanged
        Me.TopMost = chkTopMost.Checked
    End Sub

    Private Sub BtnHelpSet_Click(sender As Object, e As EventArgs) Handles BtnHelpSet.Click
        Using helpSet As New FormHelpSet()
            helpSet.ShowDialog(Me)
        End Using
    End Sub

    Private Sub BtnImpExp_Click(sender As Object, e As EventArgs) Handles BtnImpExp.Click
        Using impExp As New formImpExp()
            impExp.ShowDialog(Me)
        End Using
        ' Mono leaves the owner disabled when a modal dialog ends by Hide, as export does.
        Enabled = True
        LoadUserNames()
    End Sub

    Private Sub BtnCoffee_Click(sender As Object, e As EventArgs) Handles BtnCoffee.Click
        Using coffee As New FormCoffee()
            coffee.ShowDialog(Me)
        End Using
    End Sub

End Class
