' Encrypts the API key with AES-256-CBC and stores it as Base64 in My.Settings.ApiKeyEncoded; the
' stored bytes are a 16-byte IV followed by the ciphertext. The AES key comes from PBKDF2 over the
' DPAPI-protected secret from ApiKeyService plus a 16-byte random salt kept in a per-installation
' file. Decryption first tries the installation salt, then falls back to a fixed legacy salt, and
' after a legacy success re-encrypts and saves the value under the installation salt. Changing the
' secret or the salt file therefore makes stored values undecryptable.
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' Sikker lagring af API-nøgle.
''' - Gemmer ikke i klartekst. KUN krypteret.
''' </summary>
Public Module SecretStore

    ''' <summary>
    ''' Sets both the salt file length and, in DecryptString, the IV length, which equals the
    ''' 16-byte AES block size.
    ''' </summary>
    Private Const InstallationSaltSize As Integer = 16
    ''' <summary>
    ''' Used only in the decryption fallback for values encrypted before an installation salt was
    ''' used.
    ''' </summary>
    Private ReadOnly LegacySalt As Byte() = Encoding.UTF8.GetBytes("WisperWS.ApiKey.v1")
    ''' <summary>
    ''' Lies in the same Data folder as ApiKeyService's secret file.
    ''' </summary>
    Private ReadOnly SaltFilePath As String = Path.Combine(Environment.GetFolderPath(
        Environment.SpecialFolder.CommonApplicationData), Application.CompanyName, "Data\HttpsData.salt")

#Region "API key og url"

    ''' <summary>
    ''' Henter API Url fra Settings.
    ''' Kaster Exception hvis url mangler.
    ''' </summary>
    Public Function GetApiUrl() As String
        Dim apiUrl = My.Settings.ApiUrl
        If String.IsNullOrWhiteSpace(apiUrl) Then
            Throw New Exception("ApiUrl is missing in your settings")
        End If
        Return apiUrl.Trim()
    End Function

    ''' <summary>
    ''' Henter den gemte API-nøgle fra Settings, og dekrypterer den.
    ''' Kaster Exception hvis ingen nøgle er gemt.
    ''' </summary>
    Public Function GetApiKey() As String
        Dim apiKey As String = Nothing
        If Not String.IsNullOrWhiteSpace(My.Settings.ApiKeyEncoded) Then
            apiKey = My.Settings.ApiKeyEncoded
        Else
            Throw New Exception("No API-key is configured in your settings.")
        End If

        ' Errors from decryption, such as invalid Base64 or a missing application secret,
        ' propagate to the caller unchanged.
        Return DecryptString(apiKey)
    End Function

    ''' <summary>
    ''' Krypterer og gemmer API-nøglen i Settings.
    ''' Afslutter automatisk med Save().
    ''' </summary>
    Public Sub SaveApiKey(apiKeyPlainText As String)
        If String.IsNullOrWhiteSpace(apiKeyPlainText) Then
            Throw New ArgumentException("API-nøglen er tom.")
        End If

        ' Krypter nøglen og gem i Settings
        My.Settings.ApiKeyEncoded = EncryptString(apiKeyPlainText.Trim())
        ' Save persists the new ciphertext so it is read back on the next start.
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Sletter den gemte API-nøgle.
    ''' </summary>
    Public Sub ClearSavedApiKey()
        ' Slet ved at sætte til tom streng
        My.Settings.ApiKeyEncoded = ""
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Kun en kryptokode, så den kan sættes ind i Settings i linjen.
    ''' (bruges til 1. gangs før opstart)
    ''' </summary>
    Public Function CreateCipherForSettings(apiKeyPlainText As String) As String
        If String.IsNullOrWhiteSpace(apiKeyPlainText) Then
            Throw New ArgumentException("API-nøglen er tom.")
        End If
        ' Produces the same kind of value SaveApiKey stores but saves nothing; it only decrypts
        ' where the same secret and salt file exist.
        Return EncryptString(apiKeyPlainText.Trim())
    End Function

#End Region

#Region "Kryptering"

    ''' <summary>
    ''' Krypterer teksten med AES-CBC (IV prependes) og returnerer Base64.
    ''' Nøgle udledes via PBKDF2 (Rfc2898DeriveBytes, SHA-256, 100k iterationer).
    ''' </summary>
    Private Function EncryptString(plainText As String) As String
        Dim plainBytes As Byte() = Nothing
        Dim salt As Byte() = Nothing
        Dim key As Byte() = Nothing

        Try
            plainBytes = Encoding.UTF8.GetBytes(plainText)
            ' Creates the salt file if it is missing or has the wrong length, so values encrypted
            ' under an earlier salt stop decrypting.
            salt = GetOrCreateInstallationSalt()

            Using aesAlg As Aes = Aes.Create()
                key = DeriveKey(salt)
                aesAlg.Key = key
                ' A fresh random IV per call means encrypting the same key twice gives different
                ' Base64 strings.
                aesAlg.GenerateIV()
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7

                Using encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)
                    Using ms As New MemoryStream()
                        ' Skriv IV først
                        ms.Write(aesAlg.IV, 0, aesAlg.IV.Length)

                        ' Krypter selve teksten
                        Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                            cs.Write(plainBytes, 0, plainBytes.Length)
                            ' FlushFinalBlock writes the PKCS7 padding: a 20-byte key becomes 32
                            ' cipher bytes, 48 bytes with the IV, and 64 Base64 characters.
                            cs.FlushFinalBlock()
                        End Using

                        ' MemoryStream.ToArray still works after the CryptoStream has closed ms.
                        Return Convert.ToBase64String(ms.ToArray())
                    End Using
                End Using
            End Using
        Finally
            ' Ryd følsomt materiale fra hukommelsen
            If plainBytes IsNot Nothing Then Array.Clear(plainBytes, 0, plainBytes.Length)
            ' The salt array is read or created fresh on each call, so clearing it leaves the file
            ' untouched.
            If salt IsNot Nothing Then Array.Clear(salt, 0, salt.Length)
            If key IsNot Nothing Then Array.Clear(key, 0, key.Length)
        End Try
    End Function

    ''' <summary>
    ''' Dekrypterer en Base64 streng (inkl. IV forankret bytes først) til en
    ''' plain text using AES-CBC. Key derivation svarende til EncryptString.
    ''' </summary>
    Private Function DecryptString(cipherTextBase64 As String) As String
        If String.IsNullOrWhiteSpace(cipherTextBase64) Then
            Throw New Exception("Den krypterede værdi er tom.")
        End If

        ' Strips spaces and line breaks that a value pasted into settings may carry, which Base64
        ' decoding here would reject.
        Dim normalizedCipherTextBase64 = Regex.Replace(cipherTextBase64.Trim(), "\s+", "")
        Dim cipherWithIv As Byte() = Nothing
        Dim cipherBytes As Byte() = Nothing
        Dim salt As Byte() = Nothing
        Dim iv As Byte() = New Byte(InstallationSaltSize - 1) {}
        Dim usedLegacySalt = False

        Try
            Try
                cipherWithIv = Convert.FromBase64String(normalizedCipherTextBase64)
            Catch ex As FormatException
                Throw New Exception("Den krypterede værdi i indstillingerne er ikke en gyldig Base64-string.", ex)
            End Try

            ' Needs at least 17 bytes, the 16 IV bytes plus one cipher byte; a misaligned length
            ' still fails later inside decryption.
            If cipherWithIv.Length < InstallationSaltSize + 1 Then
                Throw New Exception("Den krypterede værdi er ugyldig.")
            End If

            ' Find frem til IV, resten er cipherBytes
            Array.Copy(cipherWithIv, 0, iv, 0, iv.Length)

            ' Takes everything after the IV: 48 decoded bytes leave 32 cipher bytes.
            cipherBytes = New Byte(cipherWithIv.Length - iv.Length - 1) {}
            Array.Copy(cipherWithIv, iv.Length, cipherBytes, 0, cipherBytes.Length)

            salt = GetOrCreateInstallationSalt()

            Try
                Return DecryptStringWithSalt(cipherBytes, iv, salt)
            Catch ex As CryptographicException
                usedLegacySalt = True
            End Try

            ' If the legacy salt also fails, its CryptographicException reaches the caller.
            Dim plainTextWithLegacySalt = DecryptStringWithSalt(cipherBytes, iv, LegacySalt)

            If usedLegacySalt Then
                ' After migration, later reads succeed on the first, installation-salt attempt.
                TryMigrateCipherToInstallationSalt(plainTextWithLegacySalt)
            End If

            Return plainTextWithLegacySalt
        Finally
            normalizedCipherTextBase64 = Nothing
            If cipherWithIv IsNot Nothing Then Array.Clear(cipherWithIv, 0, cipherWithIv.Length)
            If cipherBytes IsNot Nothing Then Array.Clear(cipherBytes, 0, cipherBytes.Length)
            If salt IsNot Nothing Then Array.Clear(salt, 0, salt.Length)
            Array.Clear(iv, 0, iv.Length)
        End Try
    End Function

    ''' <summary>
    ''' Derives the key from the given salt and the application secret, then decrypts and decodes
    ''' the result as UTF-8.
    ''' </summary>
    Private Function DecryptStringWithSalt(cipherBytes As Byte(), iv As Byte(), salt As Byte()) As String
        Dim key As Byte() = Nothing

        Try
            Using aesAlg As Aes = Aes.Create()
                key = DeriveKey(salt)
                aesAlg.Key = key
                aesAlg.IV = iv
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7

                Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
                    Using ms As New MemoryStream(cipherBytes)
                        Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                            Using reader As New StreamReader(cs, Encoding.UTF8)
                                ' The padding check runs at the end of the stream, so a wrong key
                                ' usually throws here as a CryptographicException.
                                Return reader.ReadToEnd()
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Finally
            If key IsNot Nothing Then Array.Clear(key, 0, key.Length)
        End Try
    End Function

    Private Function GetOrCreateInstallationSalt() As Byte()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(SaltFilePath))

        Dim existingSalt As Byte() = Nothing
        Try
            If File.Exists(SaltFilePath) Then
                existingSalt = File.ReadAllBytes(SaltFilePath)
                ' Only an exactly 16-byte file is reused; an empty or truncated file is
                ' overwritten with a new random salt.
                If existingSalt IsNot Nothing AndAlso existingSalt.Length = InstallationSaltSize Then
                    Return existingSalt
                End If
            End If

            Dim newSalt = New Byte(InstallationSaltSize - 1) {}
            ' Uses the cryptographic random generator, so each installation gets its own
            ' unpredictable salt.
            RandomNumberGenerator.Create().GetBytes(newSalt)
            File.WriteAllBytes(SaltFilePath, newSalt)
            Return newSalt
        Finally
            ' Clears only a rejected wrong-length read; a returned array belongs to the caller,
            ' which clears it itself.
            If existingSalt IsNot Nothing AndAlso existingSalt.Length <> InstallationSaltSize Then
                Array.Clear(existingSalt, 0, existingSalt.Length)
            End If
        End Try
    End Function

    Private Sub TryMigrateCipherToInstallationSalt(plainText As String)
        If String.IsNullOrWhiteSpace(plainText) Then Return

        Try
            ' On any failure the error is only traced, so the legacy ciphertext stays in place and
            ' the next read decrypts it again through the fallback.
            My.Settings.ApiKeyEncoded = EncryptString(plainText.Trim())
            My.Settings.Save()
        Catch ex As Exception
            Trace.WriteLine("Could not migrate API key encryption to installation salt: " & ex.ToString())
        End Try
    End Sub

    Private Function GetAppSecretForKeyDerivation() As String
        ' The DPAPI-protected secret acts as the PBKDF2 password, so a missing secret file makes
        ' every encrypt and decrypt throw.
        Dim secret = ApiKeyService.LoadSecret()
        If String.IsNullOrWhiteSpace(secret) Then
            Throw New InvalidOperationException("Application secret is missing.")
        End If
        Return secret
    End Function

    Private Function DeriveKey(salt As Byte()) As Byte()
        Dim secret As String = Nothing
        Try
            secret = GetAppSecretForKeyDerivation()
            ' 100,000 rounds of HMAC-SHA256 give the same key for the same secret and salt, which
            ' decryption depends on.
            Using derive As New Rfc2898DeriveBytes(secret, salt, 100_000, HashAlgorithmName.SHA256)
                ' A 32-byte key selects AES-256 when assigned to Aes.Key.
                Return derive.GetBytes(32) ' 256-bit AES-nøgle
            End Using
        Finally
            secret = Nothing
        End Try
    End Function

#End Region

End Module
