Imports System.Security.Cryptography
Imports System.Text.Json

' Each test gets empty user data (Mono takes LocalApplicationData from XDG_DATA_HOME), so the
' certificate store starts empty; switching to another empty folder removes the store copy.
Public Class ExportImportCryptoTests
    Implements IDisposable

    ''' <summary>
    ''' Two separate passwords: the file password protects the export, and the certificate password
    ''' protects the PFX written beside it. Both must pass MeetsPasswordRequirements, because an
    ''' export with a weak one is refused, as the last test shows.
    ''' </summary>
    Private Const FilePassword As String = "File#Pass1"
    Private Const CertPassword As String = "Cert#Pass2"
    Private ReadOnly _savedDataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    ''' <summary>
    ''' Each test gets a unique temp folder, because xunit makes a new instance for every test. So
    ''' no two tests share files, and Dispose removes the whole folder with everything in it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "eic-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The export file; the first test checks that export also writes backup.pfx into this same
    ''' folder.
    ''' </summary>
    Private ReadOnly _pww As String = Path.Combine(_dir, "backup.pww")

    Public Sub New()
        Directory.CreateDirectory(_dir)
        UseFreshUserData()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The variable is restored before the delete, so later test classes see the real user data
        ' even if deleting the folder throws.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _savedDataHome)
        Directory.Delete(_dir, True)
    End Sub

    Private Sub UseFreshUserData()
        ' A new GUID each time names a folder that nothing has created yet, so the certificate
        ' store read through it is empty.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(_dir, "data-" & Guid.NewGuid().ToString("N")))
    End Sub

    Private Sub Export()
        ' Two credentials, one with a non-ASCII character in its password and one with an empty
        ' password, so the round trip covers UTF-8 text and empty values.
        ExportImportCrypto.ExportCredentialsToEncryptedFile({("alice", "pw-Æ1"), ("bob", "")}, _pww, FilePassword, CertPassword)
    End Sub

    Private Function Import(filePassword As String, certPassword As String) As List(Of (Username As String, Password As String))
        Return ExportImportCrypto.ImportCredentialsFromEncryptedFile(_pww, filePassword, certPassword)
    End Function

    Private Function ImportFails(filePassword As String, certPassword As String) As String
        ' Returns the message so callers can tell which failure path was taken: the file password,
        ' the store certificate, or the PFX.
        Return Assert.Throws(Of CryptographicException)(Function() Import(filePassword, certPassword)).Message
    End Function

    <Fact>
    Public Sub ExportThenImport_GivesBackTheCredentials_WithTheCertFromTheStore()
        Export()
        Assert.True(File.Exists(Path.Combine(_dir, "backup.pfx")))
        ' An empty certificate password is enough here because the export left the certificate in
        ' the store of the current user data.
        Assert.Equal({("alice", "pw-Æ1"), ("bob", "")}, Import(FilePassword, ""))
    End Sub

    <Fact>
    Public Sub Import_WithoutTheStoreCopy_NeedsThePfxAndItsPassword()
        Export()
        UseFreshUserData()
        ' With fresh user data the store copy is gone, and an empty certificate password is
        ' refused with a request for it.
        Assert.Equal("Certificate cannot be used from the certificate store. Enter the certificate password to install the PFX in the certificate store.", ImportFails(FilePassword, ""))
        ' A wrong certificate password also fails; only the exception type is checked.
        ImportFails(FilePassword, "Wrong#Pass3")
        Assert.Equal(2, Import(FilePassword, CertPassword).Count)
        ' The PFX import put the certificate in the store, so its password is not needed again.
        Assert.Equal(2, Import(FilePassword, "").Count)

        UseFreshUserData()
        ' With neither the store copy nor the PFX there is nothing to decrypt with, even with the
        ' right certificate password.
        File.Delete(Path.Combine(_dir, "backup.pfx"))
        Assert.Equal("Certificate cannot be used from the certificate store, and the PFX file is not next to the export file.", ImportFails(FilePassword, CertPassword))
    End Sub

    <Fact>
    Public Sub Import_WithAWrongFilePassword_Fails()
        Export()
        ' A wrong file password gives the same message whether the certificate would come from the
        ' store or from the PFX.
        Assert.Equal("Incorrect file password (or the file has been tampered with).", ImportFails("File#Pass9", ""))
        UseFreshUserData()
        Assert.Equal("Incorrect file password (or the file has been tampered with).", ImportFails("File#Pass9", CertPassword))
    End Sub

    <Fact>
    Public Sub Import_OfAChangedFile_Fails()
        Export()
        Dim original = File.ReadAllText(_pww)
        ' Flips the lowest bit of the first byte of one Base64 field, in a fresh copy of the
        ' original container, so each field is changed on its own while the other two stay intact.
        Dim changeByte =
            Sub(field As Func(Of ExportContainerV1, String), setField As Action(Of ExportContainerV1, String))
                Dim container = JsonSerializer.Deserialize(Of ExportContainerV1)(original)
                Dim bytes = Convert.FromBase64String(field(container))
                bytes(0) = bytes(0) Xor CByte(1)
                setField(container, Convert.ToBase64String(bytes))
                File.WriteAllText(_pww, JsonSerializer.Serialize(container))
            End Sub

        changeByte(Function(c) c.PayloadCipherB64, Sub(c, v) c.PayloadCipherB64 = v)
        ' A changed payload must fail too, whatever message it gives.
        ImportFails(FilePassword, "")
        changeByte(Function(c) c.KeyCipherPwdB64, Sub(c, v) c.KeyCipherPwdB64 = v)
        ' The two key copies fail differently: the password-wrapped copy fails as a wrong file
        ' password, the certificate-wrapped copy as a certificate failure.
        Assert.Equal("Incorrect file password (or the file has been tampered with).", ImportFails(FilePassword, ""))
        changeByte(Function(c) c.KeyCipherCertB64, Sub(c, v) c.KeyCipherCertB64 = v)
        Assert.Equal("Certificate/private key cannot decrypt data. Incorrect certificate or file has been tampered with.", ImportFails(FilePassword, ""))
    End Sub

    <Fact>
    Public Sub PasswordRequirements_NeedEightCharsAnUpperADigitAndASpecial()
        Assert.True(ExportImportCrypto.MeetsPasswordRequirements("ABCDEFG1!"))
        ' A space counts as the special character, and eight characters is already long enough.
        Assert.True(ExportImportCrypto.MeetsPasswordRequirements("Abcdef1 "))
        ' Each weak case breaks one rule: Nothing and empty, seven characters, no upper case, no
        ' digit, no special character. The value is also passed as the failure message, so a
        ' failing case names itself.
        For Each weak In {Nothing, "", "Abcde1!", "abcdefg1!", "Abcdefgh!", "Abcdefgh1"}
            Assert.False(ExportImportCrypto.MeetsPasswordRequirements(weak), weak)
        Next
        ' A weak password is refused at export before any file is written.
        Assert.Throws(Of ArgumentException)(Sub() ExportImportCrypto.ExportCredentialsToEncryptedFile({("a", "b")}, _pww, FilePassword, "Abcdefgh1"))
        ' GetFiles lists only files at the top level, and the fresh user data is a subfolder, so
        ' this shows that neither the export file nor the PFX was written.
        Assert.Empty(Directory.GetFiles(_dir))
    End Sub

End Class
