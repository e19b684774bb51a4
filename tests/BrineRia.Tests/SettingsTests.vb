Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text
Imports BrineRia

Public Class SettingsTests

    <Fact>
    Public Sub SettingsHelper_RoundTripsEveryKindOfSetting()
        ' A temp file from the system; each import reads back exactly what the export before it
        ' wrote.
        Dim file = Path.GetTempFileName()
        My.Settings.MyList = New StringCollection From {"a", "b"}
        My.Settings.UiTheme = "Nord"
        My.Settings.UpdateNeverAskAgain = True
        My.Settings.UpdateSnoozeUntil = New Date(2030, 5, 6, 7, 8, 9)
        ' Four kinds of setting: a string collection, a string, a Boolean and a date.
        SettingsHelper.ExportSelectedSettings(file, "MyList", "UiTheme", "UpdateNeverAskAgain", "UpdateSnoozeUntil")
        ' Every value is changed, and MyList even goes to Nothing, so the asserts can only pass if
        ' the import set them again.
        My.Settings.MyList = Nothing
        My.Settings.UiTheme = "Dracula"
        My.Settings.UpdateNeverAskAgain = False
        My.Settings.UpdateSnoozeUntil = Date.MinValue

        SettingsHelper.ImportSelectedSettings(file, "MyList", "UiTheme", "UpdateNeverAskAgain", "UpdateSnoozeUntil")
        Assert.Equal({"a", "b"}, My.Settings.MyList.Cast(Of String)())
        Assert.Equal("Nord", My.Settings.UiTheme)
        Assert.True(My.Settings.UpdateNeverAskAgain)
        Assert.Equal(New Date(2030, 5, 6, 7, 8, 9), My.Settings.UpdateSnoozeUntil)

        My.Settings.UiTheme = "Dracula"
        ' Given no names, this import still restores UiTheme from the four-setting file.
        SettingsHelper.ImportMatchingSettings(file)
        Assert.Equal("Nord", My.Settings.UiTheme)

        ' The full export overwrites the four-setting file. HotKey is changed after it and must
        ' come back from the file.
        SettingsHelper.ExportAllSettings(file)
        My.Settings.HotKey = "Ctrl+Q"
        My.Settings.UiTheme = "Dracula"
        Dim exported = IO.File.ReadAllText(file)
        SettingsHelper.ImportAllSettings(file)
        Assert.Equal("Nord", My.Settings.UiTheme)
        ' NotEqual rather than Equal, because the exported HotKey is whatever earlier tests left.
        Assert.NotEqual("Ctrl+Q", My.Settings.HotKey)
        ' The full export also includes ApiUrl, which none of the selected exports above named.
        Assert.Contains("ApiUrl", exported)
    End Sub

    <Fact>
    Public Sub SettingsHelper_RoundTripsNumbersAndColorsInAnyCulture()
        Dim file = Path.GetTempFileName()
        ' Saved so that Finally can put the culture back for the tests that follow.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Settings of kinds the program has none of yet, made like its own.
        For Each kind In {GetType(Double), GetType(Color)}
            ' The copy constructor takes UiTheme's provider and attributes; only the name, type
            ' and default are changed.
            My.Settings.Properties.Add(New Configuration.SettingsProperty(My.Settings.Properties("UiTheme")) With {.Name = "Added" & kind.Name, .PropertyType = kind, .DefaultValue = Nothing})
        Next
        Try
            ' Danish writes 1.5 with a decimal comma, so a culture-bound export or import would
            ' not round trip the number.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("da-DK")
            My.Settings("AddedDouble") = 1.5
            My.Settings("AddedColor") = Color.FromArgb(1, 2, 3)
            SettingsHelper.ExportAllSettings(file)
            ' Reset to values that differ from the exported ones, so the asserts prove the import.
            My.Settings("AddedDouble") = 0.0
            My.Settings("AddedColor") = Color.Empty

            SettingsHelper.ImportAllSettings(file)
            Assert.Equal(1.5, My.Settings("AddedDouble"))
            Assert.Equal(Color.FromArgb(1, 2, 3), My.Settings("AddedColor"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            ' Removed again so later tests and saves see only the program's own settings.
            My.Settings.Properties.Remove("AddedDouble")
            My.Settings.Properties.Remove("AddedColor")
        End Try
    End Sub

    <Fact>
    Public Sub Save_KeepsTheSettingsLeftAtTheirDefaults()
        ' Saves first, so there is a user.config to find.
        My.Settings.Save()
        ' Takes the newest user.config under local application data, since more than one may be
        ' present.
        Dim userConfig = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)).
            GetFiles("user.config", SearchOption.AllDirectories).OrderBy(Function(f) f.LastWriteTimeUtc).Last().FullName
        ' Deleted so the next save writes the file from scratch.
        IO.File.Delete(userConfig)
        ' A fresh instance, as at a start of the program, has read none of its values yet.
        Dim started As New My.MySettings()
        ' Only UiTheme is set. The two URL settings are never touched on this instance, yet they
        ' must still be written.
        started.UiTheme = "Nord"
        started.Save()

        ' What the next start reads.
        Dim saved = IO.File.ReadAllText(userConfig)
        Assert.Contains("<value>Nord</value>", saved)
        Assert.Contains("<value>https://vendor.example/brineria/version.json</value>", saved)
        Assert.Contains("<value>https://vendor.example/api/errorreport</value>", saved)
        ' Brings My.Settings back in line with the file just written.
        My.Settings.Reload()
    End Sub

    <Fact>
    Public Sub SettingsHelper_RejectsUnknownNamesAndWrongKinds()
        Dim file = Path.GetTempFileName()
        ' An unknown name fails already at export.
        Assert.Throws(Of ArgumentException)(Sub() SettingsHelper.ExportSelectedSettings(file, "NoSuchSetting"))
        ' A JSON string where a Boolean is expected.
        IO.File.WriteAllText(file, "{""UpdateNeverAskAgain"": ""true""}")
        ' A value of the wrong JSON kind gives InvalidOperationException and an unknown name gives
        ' ArgumentException, so the two mistakes can be told apart.
        Assert.Throws(Of InvalidOperationException)(Sub() SettingsHelper.ImportSelectedSettings(file, "UpdateNeverAskAgain"))
        Assert.Throws(Of ArgumentException)(Sub() SettingsHelper.ImportSelectedSettings(file, "NoSuchSetting"))
    End Sub

    <Fact>
    Public Sub ProtectedState_SavesLoadsAndFallsBack()
        ' Round trips both values. Passing True as the fallback makes the False result prove it
        ' came from the file.
        ProtectedState.SaveBool(True)
        Assert.True(ProtectedState.StateFileExists())
        Assert.True(ProtectedState.LoadBool())
        ProtectedState.SaveBool(False)
        Assert.False(ProtectedState.LoadBool(True))

        ' StatePath is private and shared, so it is read by reflection in order to damage and then
        ' delete the real file.
        Dim statePath = CStr(GetType(ProtectedState).GetField("StatePath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        ' Bytes that are no valid protected state make LoadBool return its fallback instead of
        ' throwing.
        IO.File.WriteAllBytes(statePath, {1, 2, 3})
        Assert.True(ProtectedState.LoadBool(True))
        IO.File.Delete(statePath)
        Assert.False(ProtectedState.StateFileExists())
        ' A missing file also gives the fallback.
        Assert.True(ProtectedState.LoadBool(True))
    End Sub

    <Fact>
    Public Sub ApiKeyService_KeepsAndDeletesTheSecret()
        ApiKeyService.SaveSecret("app-secret-1")
        Assert.True(ApiKeyService.SecretExists())
        Assert.True(ApiKeyService.HttpsAPIkeyExists())
        Assert.Equal("app-secret-1", ApiKeyService.LoadSecret())
        ' The file on disk must not hold the secret as plain UTF-8 text.
        Assert.NotEqual("app-secret-1", Encoding.UTF8.GetString(IO.File.ReadAllBytes(ApiKeyService.SecretPath)))

        ' DeleteSecret is an instance method, unlike the other members used here.
        Call New ApiKeyService().DeleteSecret()
        Assert.False(ApiKeyService.SecretExists())
        Assert.Null(ApiKeyService.LoadSecret())
        ' A blank secret is refused.
        Assert.Throws(Of ArgumentException)(Sub() ApiKeyService.SaveSecret(" "))
    End Sub

    <Fact>
    Public Sub SecretStore_SavesReadsAndClearsTheApiKey()
        ' A secret must exist first, because the stored key's cipher key is derived from it, as
        ' EncryptWithSalt below shows.
        ApiKeyService.SaveSecret("app-secret-2")
        ' Surrounding spaces are trimmed when the key is saved.
        SecretStore.SaveApiKey(" key-123 ")
        Assert.NotEqual("key-123", My.Settings.ApiKeyEncoded)
        Assert.Equal("key-123", SecretStore.GetApiKey())
        ' CreateCipherForSettings gives the same format that the setting holds, checked by storing
        ' its output and reading it back.
        Assert.Equal("key-123", DecryptWith(SecretStore.CreateCipherForSettings("key-123")))

        SecretStore.ClearSavedApiKey()
        ' xunit's Throws checks the exact type, so this expects a plain Exception.
        Assert.Throws(Of Exception)(Sub() SecretStore.GetApiKey())
        My.Settings.ApiUrl = " "
        ' A blank URL throws, and one with spaces around it is trimmed.
        Assert.Throws(Of Exception)(Sub() SecretStore.GetApiUrl())
        My.Settings.ApiUrl = " https://vendor.example/api/errorreport "
        Assert.Equal("https://vendor.example/api/errorreport", SecretStore.GetApiUrl())
    End Sub

    <Fact>
    Public Sub SecretStore_ReadsALegacyCipherAndMigratesIt()
        ApiKeyService.SaveSecret("app-secret-3")
        ' The legacy format used a salt made from a fixed string, not the installation salt.
        Dim legacy = EncryptWithSalt("legacy-key", Encoding.UTF8.GetBytes("WisperWS.ApiKey.v1"))
        My.Settings.ApiKeyEncoded = legacy

        Assert.Equal("legacy-key", SecretStore.GetApiKey())
        Dim migrated = My.Settings.ApiKeyEncoded
        ' Reading a legacy value rewrites it in the current format.
        Assert.NotEqual(legacy, migrated)
        ' The migrated value decrypts under the installation salt and is not rewritten again.
        Assert.Equal("legacy-key", SecretStore.GetApiKey())
        Assert.Equal(migrated, My.Settings.ApiKeyEncoded)
    End Sub

    ' The stored format: a 16-byte IV, then AES-CBC under PBKDF2-SHA256(secret, salt, 100000).
    Private Shared Function EncryptWithSalt(plain As String, salt As Byte()) As String
        ' A 32-byte key, so AES-256.
        Using aesAlg = Aes.Create(), derive As New Rfc2898DeriveBytes(ApiKeyService.LoadSecret(), salt, 100000, HashAlgorithmName.SHA256)
            aesAlg.Key = derive.GetBytes(32)
            aesAlg.IV = New Byte(15) {}
            Dim data = Encoding.UTF8.GetBytes(plain)
            Dim cipher = aesAlg.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
            ' The IV goes before the cipher text, and both are Base64-encoded together.
            Return Convert.ToBase64String(aesAlg.IV.Concat(cipher).ToArray())
        End Using
    End Function

    Private Shared Function DecryptWith(cipherB64 As String) As String
        ' Decrypts by going through the setting, exactly as a stored value would, and overwrites
        ' ApiKeyEncoded.
        My.Settings.ApiKeyEncoded = cipherB64
        Return SecretStore.GetApiKey()
    End Function

End Class
