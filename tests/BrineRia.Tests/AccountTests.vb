Imports System.Collections.Specialized
Imports BrineRia
Imports CredentialManagement

''' <summary>
''' Every test here shares the Windows credential store, My.Settings.MyList and the Form1 default
''' instance. Tests that depend on the store contents call ClearStore first, so the tests do not
''' depend on the order in which they run.
''' </summary>
Public Class AccountTests

    ''' <summary>
    ''' The "*" filter loads every credential in the store, not only the BrineRia: ones. This also
    ''' removes entries such as Other:1 that an earlier test left behind.
    ''' </summary>
    Private Shared Sub ClearStore()
        For Each c In New CredentialSet("*").Load()
            c.Delete()
        Next
    End Sub

    <Fact>
    Public Sub LoadAccounts_MigratesBareUserNamesOnce()
        Dim id = Guid.NewGuid().ToString("D")
        ' The id|name entry keeps its id, and the bare name gets a fresh GUID and counts as a
        ' migration. The empty entry yields no account, so exactly two accounts come back.
        Dim list As New StringCollection From {id & "|bob", "carol", ""}
        Dim migrated = False
        Dim accounts = AccountCatalog.LoadAccountsFromSettings(list, migrated)

        Assert.True(migrated)
        Assert.Equal({"bob", "carol"}, accounts.Select(Function(a) a.Username))
        Assert.Equal(id, accounts(0).Id)
        Assert.True(Guid.TryParse(accounts(1).Id, Nothing))

        ' Saving writes the ids back into the same collection. The second load then finds only
        ' id|name entries, reports no migration and returns the same ids as the first load.
        AccountCatalog.SaveAccountsToSettings(list, accounts)
        migrated = False
        Dim again = AccountCatalog.LoadAccountsFromSettings(list, migrated)
        Assert.False(migrated)
        Assert.Equal(accounts.Select(Function(a) a.Id), again.Select(Function(a) a.Id))
    End Sub

    <Fact>
    Public Sub Credentials_OnlyThePrefixIsExportedAndDeleted()
        ClearStore()
        CredentialHelper.SaveSingle("dave", "pw1", "1")
        CredentialHelper.SaveSingle("erin", "pw2", "2")
        Dim other As New Credential With {.Target = "Other:1", .Username = "frank", .Password = "pw3"}
        other.Save()

        ' Only the two credentials saved through SaveSingle carry the BrineRia: prefix. They are
        ' sorted by user name because the enumeration order is not asserted.
        Assert.Equal({("dave", "pw1"), ("erin", "pw2")}, CredentialHelper.EnumerateAllWithPrefix("BrineRia:").OrderBy(Function(p) p.Item1))
        Dim result = CredentialHelper.DeleteAllBrineRiaCredentials()
        ' With two prefixed credentials in the store, the result must be (2, 2, 0). Afterwards the
        ' Other:1 credential, which was saved directly, must remain.
        Assert.Equal((2, 2, 0), result)
        Assert.Empty(CredentialHelper.EnumerateAllWithPrefix("BrineRia:"))
        Assert.Single(New CredentialSet("Other:*").Load())
    End Sub

    <Fact>
    Public Sub DeleteAllCredentials_AsksTwiceThenClearsStoreListAndMainWindow()
        ClearStore()
        CredentialHelper.SaveSingle("gina", "pw", "7")
        My.Settings.MyList = New StringCollection From {"7|gina"}
        My.Forms.Form1.Show()
        My.Forms.Form1.LoadUserNames()
        Using helpSet As New FormHelpSet()
            helpSet.Show()
            DialogDriver.Pump(300)

            ' The driver answers the dialogs in order. The second answer does not match the
            ' required confirmation text, so nothing is deleted and the credential stays.
            Using driver As New DialogDriver("delete", "DELETE ONE")
                helpSet.BtnDeleteAllCreds.PerformClick()
                Assert.Equal({"Deletion cancelled. Confirmation text did not match."}, driver.Messages)
            End Using
            Assert.Single(CredentialHelper.EnumerateAllWithPrefix("BrineRia:"))

            ' With both answers matching, the credential, the saved account list and the main
            ' window's user list are all cleared together.
            Using driver As New DialogDriver("DELETE", "DELETE ALL")
                helpSet.BtnDeleteAllCreds.PerformClick()
                Assert.Equal({"Done. Deleted 1 of 1 credential(s)."}, driver.Messages)
            End Using
            Assert.Empty(CredentialHelper.EnumerateAllWithPrefix("BrineRia:"))
            Assert.Null(My.Settings.MyList)
            Assert.Empty(My.Forms.Form1.ComboBoxUserName.Items)

            ' The same answers on an empty store only produce the nothing-found message.
            Using driver As New DialogDriver("DELETE", "DELETE ALL")
                helpSet.BtnDeleteAllCreds.PerformClick()
                Assert.Equal({"No BrineRia credentials were found in Windows Credential Store."}, driver.Messages)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ExportedAccounts_ComeBackToTheStoreAndTheMainWindowList()
        ClearStore()
        CredentialHelper.SaveSingle("hanna", "pw-1", "8")
        Dim backup = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "backup.pww")
        Directory.CreateDirectory(Path.GetDirectoryName(backup))
        My.Forms.Form1.Show()
        ' The answers are the file password twice, the certificate password twice and then the
        ' backup path. The export must also leave a .pfx file beside the backup.
        Using impExp As New formImpExp(), driver As New DialogDriver("File-Pass1!", "File-Pass1!", "Cert-Pass1!", "Cert-Pass1!", backup)
            impExp.Show(My.Forms.Form1)
            impExp.ButtonExport.PerformClick()
            Assert.StartsWith("Export completed.", driver.Messages.Single())
        End Using
        Assert.True(File.Exists(Path.ChangeExtension(backup, ".pfx")))

        ClearStore()
        ' Clearing the list means the imported entry has to put the account back by itself.
        My.Settings.MyList = Nothing
        ' The certificate is still in the store, so its password is cancelled.
        Using impExp As New formImpExp(), driver As New DialogDriver("File-Pass1!", Nothing, backup)
            impExp.Show(My.Forms.Form1)
            impExp.ButtonImport.PerformClick()
            Assert.Equal({"Import completed: 1 entries."}, driver.Messages)
        End Using
        ' The combo box only shows the imported account once the user names are loaded again.
        My.Forms.Form1.LoadUserNames()

        Assert.Equal({("hanna", "pw-1")}, CredentialHelper.EnumerateAllWithPrefix("BrineRia:"))
        Assert.Equal({"hanna"}, My.Forms.Form1.ComboBoxUserName.Items.Cast(Of AccountItem)().Select(Function(a) a.Username))
    End Sub

    <Fact>
    Public Sub Export_RefusesEmptyMismatchedAndWeakPasswordsBeforeAskingForAFile()
        My.Forms.Form1.Show()
        Using impExp As New formImpExp()
            impExp.Show(My.Forms.Form1)
            ' Each attempt pairs the driver's answers with the expected start of the message. The
            ' fourth attempt gets past the file password and fails on the mismatched certificate
            ' password.
            For Each attempt In {({""}, "Password can not be empty"),
                                 ({"File-Pass1!", "File-Pass2!"}, "Password does not match. Try again"),
                                 ({"weakpassword", "weakpassword"}, "Password must be at least 8 characters"),
                                 ({"File-Pass1!", "File-Pass1!", "Cert-Pass1!", "Cert-Pass1?"}, "Password does not match. Try again")}
                Using driver As New DialogDriver(attempt.Item1)
                    impExp.ButtonExport.PerformClick()
                    Assert.StartsWith(attempt.Item2, driver.Messages.Single())
                    ' No window may have been opened by any refused attempt.
                    Assert.Empty(driver.Windows)
                End Using
            Next
        End Using
    End Sub

End Class
