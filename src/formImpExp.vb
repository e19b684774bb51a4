' Moves credentials between the credential store and a password-protected .pww file. Export asks
' for a file password and a certificate password, each entered twice, and checks both against
' ExportImportCrypto's rules. It then collects the pairs CredentialHelper lists under APP_PREFIX
' and passes them to ExportImportCrypto with a chosen path. Import decrypts a chosen file and
' merges each username into the account list kept in My.Settings.MyList. It saves each password
' through CredentialHelper and writes the settings only when the account list changed.
Imports System.Collections.Specialized

Public Class formImpExp
    Private Const APP_PREFIX As String = "BrineRia:"
    ''' <summary>
    ''' Shown when MeetsPasswordRequirements rejects either the file password or the certificate
    ''' password.
    ''' </summary>
    Private Const PasswordRequirementsText As String =
    "Password must be at least 8 characters and include at least one uppercase letter, one number, and one special character."

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        Dim ownerForm = Me.Owner
        If ownerForm IsNot Nothing Then
            ' Centres the form over its owner once its real size is known, using integer division;
            ' an owner at Left 100 and Width 800 with a form Width of 400 gives X = 100 + 400 \ 2
            ' = 300.
            Me.Location = New Point(
                ownerForm.Left + (ownerForm.Width - Me.Width) \ 2,
                ownerForm.Top + (ownerForm.Height - Me.Height) \ 2)
        End If
    End Sub

    Private Sub formImpExp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set theme
        Dim currentTheme = ThemeManager.ParseTheme(My.Settings.UiTheme, ThemeManager.AppTheme.DarkSteelBlue)
        ThemeManager.SetTheme(currentTheme, False)
        ThemeManager.ApplyTheme(Me)
        ' Re-themes every other open form too, not just this one.
        ThemeManager.ApplyToOpenForms()

    End Sub

    Private Sub ButtonExport_Click(sender As Object, e As EventArgs) Handles ButtonExport.Click
        ' Lets the input and file dialogs opened below appear above this form.
        Me.TopMost = False

        ' Password for export file
        Dim filePass1 As String = SimpleInputDialog.Show(Me, "File password", "Enter a password for the export file:", "", True)
        ' A Nothing or empty result ends the export before anything is read or written.
        If String.IsNullOrEmpty(filePass1) Then
            MsgBox("Password can not be empty", MsgBoxStyle.Critical)
            Exit Sub
        End If

        Dim filePass2 As String = SimpleInputDialog.Show(Me, "Confirm file password", "Enter password again to confirm:", "", True)
        If String.IsNullOrEmpty(filePass2) Then
            MsgBox("Password can not be empty", MsgBoxStyle.Critical)
            Exit Sub
        End If

        If filePass1 <> filePass2 Then
            MsgBox("Password does not match. Try again", MsgBoxStyle.Critical, "Password error")
            Exit Sub
        End If

        ' At this point both entries are equal, so checking the second one checks both.
        If Not ExportImportCrypto.MeetsPasswordRequirements(filePass2) Then
            MsgBox(PasswordRequirementsText, MsgBoxStyle.Critical, "Weak password")
            Exit Sub
        End If

        ' Password for cert
        Dim certPass1 As String = SimpleInputDialog.Show(Me, "Cert password", "Enter a password for the certificate (PFX):", "", True)
        If String.IsNullOrEmpty(certPass1) Then
            MsgBox("Password can not be empty", MsgBoxStyle.Critical)
            Exit Sub
        End If

        Dim certPass2 As String = SimpleInputDialog.Show(Me, "Confirm cert password", "Enter cert password again to confirm:", "", True)
        If String.IsNullOrEmpty(certPass2) Then
            MsgBox("Password can not be empty", MsgBoxStyle.Critical)
            Exit Sub
        End If

        If certPass1 <> certPass2 Then
            MsgBox("Password does not match. Try again", MsgBoxStyle.Critical, "Password error")
            Exit Sub
        End If

        If Not ExportImportCrypto.MeetsPasswordRequirements(certPass2) Then
            MsgBox(PasswordRequirementsText, MsgBoxStyle.Critical, "Weak password")
            Exit Sub
        End If

        ' Retrieve all relevant Credentials
        Dim pairs As List(Of (String, String)) = CredentialHelper.EnumerateAllWithPrefix(APP_PREFIX)

        ' Choose target file
        Dim savePath As String = Nothing

        Using sfd As New SaveFileDialog
            sfd.Title = "Save file"
            sfd.Filter = "BrineRia-file (*.pww)|*.pww"
            sfd.DefaultExt = "pww"
            sfd.AddExtension = True
            sfd.FileName = "pw-whisper-export"

            sfd.OverwritePrompt = True
            ' Cancelling leaves savePath as Nothing, so the check below ends the export without
            ' writing a file, although the credentials have already been read.
            If sfd.ShowDialog(Me) = DialogResult.OK Then
                savePath = sfd.FileName
            End If
        End Using
        If String.IsNullOrEmpty(savePath) Then
            Exit Sub
        End If

        ' Export to file 
        ExportImportCrypto.ExportCredentialsToEncryptedFile(
            pairs,
            savePath,
            filePass2,
            certPass2,
            True
        )

        ' The PFX path reported is the export path with its extension swapped, so
        ' C:\x\pw-whisper-export.pww is reported as C:\x\pw-whisper-export.pfx.
        System.Windows.Forms.MessageBox.Show(
            "Export completed." & Environment.NewLine &
            "File: " & savePath & Environment.NewLine &
            "PFX: " & IO.Path.ChangeExtension(savePath, ".pfx"))

        ' Export only hides the form, while import closes it.
        Me.Hide()
        Me.Owner?.BringToFront()
    End Sub


    Private Sub ButtonImport_Click(sender As Object, e As EventArgs) Handles ButtonImport.Click
        Me.TopMost = False

        ' Password for export file
        Dim filePass As String = SimpleInputDialog.Show(Me, "File password", "Enter the password for the export file:", "", True)
        If String.IsNullOrEmpty(filePass) Then
            MsgBox("Password can not be empty", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Password for cert, can be cancel/nothing/empty
        Dim certPass As String = SimpleInputDialog.Show(Me, "Cert password", "Enter certificate (PFX) password (Cancel if cert is already in cert-store):", "", True)
        ' An empty or Nothing certificate password is passed on as "", the case the prompt
        ' describes for a certificate already in the store.
        If certPass Is Nothing Then certPass = ""

        ' Choose import file
        Dim openPath As String = Nothing

        Using ofd As New OpenFileDialog()
            ofd.Title = "Open file"
            ofd.Filter = "BrineRia-file (*.pww)|*.pww"
            ofd.DefaultExt = "pww"
            ofd.AddExtension = True
            ofd.CheckFileExists = True
            ofd.CheckPathExists = True
            ofd.Multiselect = False

            If ofd.ShowDialog(Me) = DialogResult.OK Then
                openPath = ofd.FileName
            End If
        End Using

        If String.IsNullOrEmpty(openPath) Then Return


        Dim pairs As List(Of (String, String))
        Try
            ' Any exception here is shown to the user and ends the import before any account or
            ' credential is touched.
            pairs = ExportImportCrypto.ImportCredentialsFromEncryptedFile(openPath, filePass, certPass)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Import failed")
            Exit Sub
        End Try

        ' Access the user settings list
        Dim listObj = My.Settings.MyList
        ' Creates and stores an empty collection, so that loading and saving the accounts always
        ' get a list.
        If listObj Is Nothing Then
            listObj = New StringCollection()
            My.Settings.MyList = listObj
        End If

        Dim migrated As Boolean = False
        ' LoadAccountsFromSettings reports through migrated whether it changed the stored format,
        ' which makes the settings get saved even if no account is added.
        Dim accounts = AccountCatalog.LoadAccountsFromSettings(listObj, migrated)
        Dim changed = migrated ' write once if updated

        For Each p In pairs
            ' Pairs with a blank username are skipped entirely, but they still count in the
            ' completion message.
            If String.IsNullOrWhiteSpace(p.Item1) Then Continue For

            ' Matching ignores case, so "Alice" in the file matches an existing "alice"; the
            ' credential is then saved under the existing spelling and Id.
            Dim account = accounts.FirstOrDefault(Function(a) String.Equals(a.Username, p.Item1, StringComparison.OrdinalIgnoreCase))
            If account Is Nothing Then
                account = New AccountItem() With {
                    .Id = Guid.NewGuid().ToString("D"),
                    .Username = p.Item1
                }
                accounts.Add(account)
                changed = True
            End If

            ' Runs for every matched or new account, so existing accounts also get the imported
            ' password saved.
            CredentialHelper.SaveSingle(account.Username, p.Item2, account.Id)
        Next

        ' Settings are written once at the end, and only if an account was added or a migration
        ' happened.
        If changed Then
            AccountCatalog.SaveAccountsToSettings(listObj, accounts)
            My.Settings.Save()
        End If

        System.Windows.Forms.MessageBox.Show("Import completed: " & pairs.Count & " entries.")
        Me.Close()
        Me.Owner?.BringToFront()
    End Sub

End Class
