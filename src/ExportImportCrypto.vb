' Encrypts a list of username/password pairs into a JSON container file and decrypts it again
' using both a file password and an RSA certificate. Export encrypts the serialized list with a
' random AES-256-GCM key, then wraps that key twice: with a PBKDF2 key from the file password, and
' with the public key of a new self-signed certificate saved beside the container as a
' password-protected PFX. Import finds that certificate in CurrentUser\My by thumbprint,
' installing it from the PFX if needed, unwraps both copies, requires them to match, and only then
' decrypts the payload. Working byte arrays are wiped in Finally blocks.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json

Public Module ExportImportCrypto

    ' =========================
    ' Public API
    ' =========================
    Private Const GCM_TAG_BYTES As Integer = 16
    ''' <summary>
    ''' Minimum length checked first by MeetsPasswordRequirements, before its character-class rules.
    ''' </summary>
    Private Const PasswordMinLength As Integer = 8

    ''' <summary>
    ''' Eksporterer credentials til en .pwexp (JSON container) og en .pfx (armeret privatnøgle).
    ''' Kravet "password cert" bindes via cert.Export(PFX, certPfxPassword).
    ''' </summary>
    Public Sub ExportCredentialsToEncryptedFile(
        credentials As IEnumerable(Of (Username As String, Password As String)),
        exportFilePath As String,
        filePassword As String,
        certPfxPassword As String,
        Optional installCertInCurrentUserStore As Boolean = True)


        ' Both passwords are checked before anything is generated or written, so a weak password
        ' fails with no files created.
        If String.IsNullOrWhiteSpace(exportFilePath) Then Throw New ArgumentException("exportFilePath is empty")
        If Not MeetsPasswordRequirements(filePassword) Then Throw New ArgumentException("filePassword does not meet minimum requirements")
        If Not MeetsPasswordRequirements(certPfxPassword) Then Throw New ArgumentException("certPfxPassword does not meet minimum requirements")

        ' Sørg for at centrale byte-arrays nulstilles
        Dim plaintext As Byte() = Nothing
        ' Declared outside the Try so the Finally block can wipe whatever was allocated; arrays
        ' still Nothing after an early failure are skipped by ZeroByteArray.
        Dim aesKey As Byte() = Nothing
        Dim payloadNonce As Byte() = Nothing
        Dim payloadCipher As Byte() = Nothing
        Dim payloadTag As Byte() = Nothing

        Dim pbkdfSalt As Byte() = Nothing
        Dim kekPwd As Byte() = Nothing
        Dim keyNoncePwd As Byte() = Nothing
        Dim keyCipherPwd As Byte() = Nothing
        Dim keyTagPwd As Byte() = Nothing

        Dim keyCipherCert As Byte() = Nothing
        Dim certPfxBytes As Byte() = Nothing

        Try
            ' 1) Serialize plaintext
            Dim entries As New List(Of CredentialEntry)()
            ' Each tuple becomes a CredentialEntry, the type import deserializes back into; an
            ' empty sequence serializes to [] and gives a two-byte plaintext.
            For Each c In credentials
                entries.Add(New CredentialEntry() With {.Username = c.Username, .Password = c.Password})
            Next
            Dim json As String = JsonSerializer.Serialize(entries)
            plaintext = Encoding.UTF8.GetBytes(json)
            ' Drops the reference to the JSON text; a .NET string cannot be wiped in place like
            ' the byte arrays.
            json = Nothing

            ' 2) GUID bruges i certifikatets subject
            Dim guidText As String = Guid.NewGuid().ToString("N")

            ' 3) Opret self-signed RSA cert (2048) til keywrap
            Using cert = CreateSelfSignedRsaCert($"CN=PW-Whisper Export {guidText}")

                ' 4) Envelope encryption (AES-256-GCM)
                aesKey = New Byte(31) {}
                ' 32 random bytes make the AES-256 content key; it is stored only in the two
                ' wrapped forms below.
                RandomNumberGenerator.Create().GetBytes(aesKey)

                payloadNonce = New Byte(11) {}
                RandomNumberGenerator.Create().GetBytes(payloadNonce)

                ' GCM adds no padding, so the ciphertext is exactly as long as the plaintext, e.g.
                ' 2 bytes for [].
                payloadCipher = New Byte(plaintext.Length - 1) {}
                payloadTag = New Byte(GCM_TAG_BYTES - 1) {}

                Using gcm As New AesGcm(aesKey, GCM_TAG_BYTES)
                    gcm.Encrypt(payloadNonce, plaintext, payloadCipher, payloadTag)
                End Using

                ' 5) Adgangskodevej: PBKDF2(password) -> KEKpwd ; wrap aesKey med AES-GCM
                pbkdfSalt = New Byte(GCM_TAG_BYTES - 1) {}
                RandomNumberGenerator.Create().GetBytes(pbkdfSalt)

                ' 200,000 PBKDF2-SHA256 iterations over a 16-byte random salt give a 32-byte
                ' key-encryption key; salt and count are stored so import repeats the same
                ' derivation.
                Dim pbkdfIters As Integer = 200000
                kekPwd = DeriveKeyPbkdf2(filePassword, pbkdfSalt, pbkdfIters, 32)

                ' The key wrap has its own nonce and its own key, kekPwd, so it never shares a key
                ' and nonce with the payload encryption.
                keyNoncePwd = New Byte(11) {}
                RandomNumberGenerator.Create().GetBytes(keyNoncePwd)

                ' Wrapping the 32-byte key gives 32 bytes of ciphertext plus a 16-byte tag, which
                ' fails to verify on import if password, salt or iteration count differ.
                keyCipherPwd = New Byte(aesKey.Length - 1) {}
                keyTagPwd = New Byte(GCM_TAG_BYTES - 1) {}

                Using gcmPwd As New AesGcm(kekPwd, GCM_TAG_BYTES)
                    gcmPwd.Encrypt(keyNoncePwd, aesKey, keyCipherPwd, keyTagPwd)
                End Using

                ' 6) Cert-vej: wrap samme aesKey med certens RSA (OAEP-SHA256)
                Using rsaKey = cert.GetRSAPublicKey()
                    ' The same aesKey is encrypted again with RSA-OAEP-SHA256; the 2048-bit key
                    ' gives a 256-byte ciphertext that only the certificate's private key opens.
                    If rsaKey Is Nothing Then Throw New CryptographicException("Certificate public key could not be opened.")
                    keyCipherCert = rsaKey.Encrypt(aesKey, RSAEncryptionPadding.OaepSHA256)
                End Using

                ' 7) Skriv .pfx ud (samme filnavn som export .pwexp, men .pfx)
                Dim exportDir As String = Path.GetDirectoryName(Path.GetFullPath(exportFilePath))
                ' The PFX goes into the export file's directory under its base name, e.g.
                ' exports\backup.pwexp gives backup.pfx there; only the file name is stored, so
                ' import looks beside the container.
                Dim pfxFileName As String = Path.GetFileNameWithoutExtension(exportFilePath) & ".pfx"
                Dim pfxFullPath As String = Path.Combine(exportDir, pfxFileName)

                ' The PFX holds the certificate with its private key, protected by
                ' certPfxPassword; it and the store entry are created before the container is
                ' written.
                certPfxBytes = cert.Export(X509ContentType.Pfx, certPfxPassword)
                File.WriteAllBytes(pfxFullPath, certPfxBytes)

                ' 8) Læg cert i CurrentUser\My (sikrer brugergodkend storage)
                If installCertInCurrentUserStore Then
                    ' Puts the certificate with a persisted private key into the store, so a later
                    ' import can use it without the PFX.
                    InstallCertToCurrentUserMyStore(cert)
                End If

                ' 9) JSON container
                Dim container As New ExportContainerV1() With {
                    .PayloadNonceB64 = Convert.ToBase64String(payloadNonce),
                    .PayloadCipherB64 = Convert.ToBase64String(payloadCipher),
                    .PayloadTagB64 = Convert.ToBase64String(payloadTag),
                    .Pbkdf2SaltB64 = Convert.ToBase64String(pbkdfSalt),
                    .Pbkdf2Iterations = pbkdfIters,
                    .KeyNoncePwdB64 = Convert.ToBase64String(keyNoncePwd),
                    .KeyCipherPwdB64 = Convert.ToBase64String(keyCipherPwd),
                    .KeyTagPwdB64 = Convert.ToBase64String(keyTagPwd),
                    .KeyCipherCertB64 = Convert.ToBase64String(keyCipherCert),
                    .CertThumbprint = cert.Thumbprint,
                    .CertSubject = cert.Subject,
                    .PfxFileName = pfxFileName
                }

                ' Binary fields are Base64 text; import locates the certificate through the stored
                ' thumbprint after normalizing it.
                Dim options As New JsonSerializerOptions() With {.WriteIndented = True}
                Dim containerJson As String = JsonSerializer.Serialize(container, options)
                ' Written last; an existing file at this path, or at the PFX path above, is
                ' overwritten.
                File.WriteAllText(exportFilePath, containerJson, Encoding.UTF8)
            End Using

        Finally
            ' Nul alle sensitive/nøje-håndterede bytes
            ZeroByteArray(plaintext)
            ' Ciphertexts, nonces and tags are cleared along with keys and plaintext, whether the
            ' method returns or throws.
            ZeroByteArray(aesKey)
            ZeroByteArray(payloadNonce)
            ZeroByteArray(payloadCipher)
            ZeroByteArray(payloadTag)
            ZeroByteArray(pbkdfSalt)
            ZeroByteArray(kekPwd)
            ZeroByteArray(keyNoncePwd)
            ZeroByteArray(keyCipherPwd)
            ZeroByteArray(keyTagPwd)
            ZeroByteArray(keyCipherCert)
            ZeroByteArray(certPfxBytes)
        End Try
    End Sub

    ''' <summary>
    ''' Importerer credentials fra en .pwexp og dens tilhørende .pfx (i CurrentUser\My store).
    ''' Decrypts nøjagtig to-faktor (udtrykt som filpassword og pfxpassword).
    ''' </summary>
    Public Function ImportCredentialsFromEncryptedFile(exportFilePath As String,
        filePassword As String,
        certPfxPassword As String) As List(Of (Username As String, Password As String))

        ' Only an empty file password is rejected here, not the export strength rules; a wrong one
        ' is caught later by the GCM unwrap.
        If String.IsNullOrWhiteSpace(exportFilePath) Then Throw New ArgumentException("exportFilePath is empty")
        If String.IsNullOrEmpty(filePassword) Then Throw New ArgumentException("filePassword is empty")
        If Not File.Exists(exportFilePath) Then Throw New FileNotFoundException("Export file not found", exportFilePath)

        Dim cert As X509Certificate2 = Nothing
        Dim saltP As Byte() = Nothing
        Dim kekPwd As Byte() = Nothing
        Dim keyNoncePwd As Byte() = Nothing
        Dim keyCipherPwd As Byte() = Nothing
        Dim keyTagPwd As Byte() = Nothing
        Dim aesKey As Byte() = Nothing
        Dim keyCipherCert As Byte() = Nothing
        Dim keyByCert As Byte() = Nothing
        Dim payloadNonce As Byte() = Nothing
        Dim payloadCipher As Byte() = Nothing
        Dim payloadTag As Byte() = Nothing
        Dim plaintext As Byte() = Nothing

        Try
            ' Version must equal 1; a JSON null container gives Nothing and is rejected with the
            ' same message.
            Dim container As ExportContainerV1 = JsonSerializer.Deserialize(Of ExportContainerV1)(File.ReadAllText(exportFilePath, Encoding.UTF8))
            If container Is Nothing OrElse container.Version <> 1 Then Throw New CryptographicException("Unsupported export format")

            ' 1. Find certifikatet i CurrentUser\My (afledt via thumbprint)
            Dim normalizedTp = NormalizeThumbprint(container.CertThumbprint)
            ' Found means present in CurrentUser\My with an RSA private key that opens; when that
            ' holds, certPfxPassword is not used at all.
            cert = FindUsableCertByThumbprint(normalizedTp)

            ' If the password protected private key already works after restart, nothing more is needed.
            ' If the certificate exists but the key needs restart-stable persistence, the PFX is auto-processed with the certificate password.
            If cert Is Nothing Then
                ' The stored PFX name is joined to the export file's own directory, so the two
                ' files must stay together.
                Dim pfxPath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(exportFilePath)), container.PfxFileName)
                If Not File.Exists(pfxPath) Then _
                Throw New CryptographicException("Certificate cannot be used from the certificate store, and the PFX file is not next to the export file.")
                If String.IsNullOrEmpty(certPfxPassword) Then _
                Throw New CryptographicException("Certificate cannot be used from the certificate store. Enter the certificate password to install the PFX in the certificate store.")
                ' Installs the PFX with a persisted user key, then searches again so the installed
                ' copy passes the same usability test.
                InstallPfxToCurrentUserMyStorePersisted(pfxPath, certPfxPassword)
                cert = FindUsableCertByThumbprint(normalizedTp)
                If cert Is Nothing Then
                    Throw New CryptographicException("Certificate was found/installed, but the RSA private key still cannot be opened.")
                End If
            End If

            ' 2. Unwrap AES-key via password-derived KEK (GCM bekræfter korrekt password)
            saltP = Convert.FromBase64String(container.Pbkdf2SaltB64)
            Dim pbkdfIters As Integer = container.Pbkdf2Iterations
            ' Same derivation as export; a different password yields a different KEK, which the
            ' GCM tag check then rejects.
            kekPwd = DeriveKeyPbkdf2(filePassword, saltP, pbkdfIters, 32)

            keyNoncePwd = Convert.FromBase64String(container.KeyNoncePwdB64)
            keyCipherPwd = Convert.FromBase64String(container.KeyCipherPwdB64)
            keyTagPwd = Convert.FromBase64String(container.KeyTagPwdB64)

            aesKey = New Byte(keyCipherPwd.Length - 1) {}

            ' unwrap AES-key via kekPwd
            Try
                Using gcmPwd As New AesGcm(kekPwd, GCM_TAG_BYTES)
                    ' A tag mismatch raises CryptographicException, rewrapped with a password
                    ' message and the original kept as InnerException.
                    gcmPwd.Decrypt(keyNoncePwd, keyCipherPwd, keyTagPwd, aesKey)
                End Using
            Catch ex As CryptographicException
                ' GCM fejler hvis password er forkert eller filen er manipuleret
                Throw New CryptographicException("Incorrect file password (or the file has been tampered with).", ex)
            End Try

            ' 3. Unwrap AES-key via certifikatets RSA private key
            keyCipherCert = Convert.FromBase64String(container.KeyCipherCertB64)
            Try
                ' Opening and using the private key is the certificate factor; a wrong key or
                ' altered ciphertext makes OAEP decryption throw, which is rewrapped.
                Using rsaKey = cert.GetRSAPrivateKey()
                    If rsaKey Is Nothing Then Throw New CryptographicException("Certificate found, but the RSA private key cannot be opened.")
                    keyByCert = rsaKey.Decrypt(keyCipherCert, RSAEncryptionPadding.OaepSHA256)
                End Using
            Catch ex As CryptographicException
                Throw New CryptographicException("Certificate/private key cannot decrypt data. Incorrect certificate or file has been tampered with.", ex)
            End Try

            ' 2FA: begge veje skal give den samme AES-nøgle
            If (keyByCert.Length <> aesKey.Length) OrElse
                Not CryptographicOperations.FixedTimeEquals(keyByCert, aesKey) Then
                Throw New CryptographicException("Two-factor check failed: file password and certificate do not match this export.")
            End If


            ' 4. Dekrypter payload med aesKey
            payloadNonce = Convert.FromBase64String(container.PayloadNonceB64)
            ' The payload is decoded only after both factors agree; a GCM failure here is not
            ' rewrapped and reaches the caller unchanged.
            payloadCipher = Convert.FromBase64String(container.PayloadCipherB64)
            payloadTag = Convert.FromBase64String(container.PayloadTagB64)
            plaintext = New Byte(payloadCipher.Length - 1) {}

            Using gcm As New AesGcm(aesKey, GCM_TAG_BYTES)
                gcm.Decrypt(payloadNonce, payloadCipher, payloadTag, plaintext)
            End Using

            Dim json As String = Encoding.UTF8.GetString(plaintext)
            Dim entries As List(Of CredentialEntry) = JsonSerializer.Deserialize(Of List(Of CredentialEntry))(json)
            ' A JSON null payload gives Nothing and is reported as a parse failure; an empty array
            ' gives an empty result.
            If entries Is Nothing Then Throw New CryptographicException("Payload parsing failed.")

            Dim result As New List(Of (String, String))
            For Each e In entries
                result.Add((e.Username, e.Password))
            Next
            Return result

        Finally
            ' The certificate returned by the store search is disposed whether decryption
            ' succeeded or not.
            If cert IsNot Nothing Then cert.Dispose()
            ZeroByteArray(saltP)
            ZeroByteArray(kekPwd)
            ZeroByteArray(keyNoncePwd)
            ZeroByteArray(keyCipherPwd)
            ZeroByteArray(keyTagPwd)
            ZeroByteArray(aesKey)
            ZeroByteArray(keyCipherCert)
            ZeroByteArray(keyByCert)
            ZeroByteArray(payloadNonce)
            ZeroByteArray(payloadCipher)
            ZeroByteArray(payloadTag)
            ZeroByteArray(plaintext)
        End Try
    End Function

    ' =========================
    ' Internal helpers
    ' =========================
    Private Sub ZeroByteArray(buffer As Byte())
        ' Null and empty arrays are skipped so callers can pass arrays that were never allocated.
        If buffer IsNot Nothing AndAlso buffer.Length > 0 Then
            CryptographicOperations.ZeroMemory(buffer)
        End If
    End Sub

    Private Function DeriveKeyPbkdf2(password As String, salt As Byte(), iterations As Integer, keyLen As Integer) As Byte()
        ' Deterministic: equal password, salt, iterations and length give equal bytes, which lets
        ' import rebuild the export's KEK.
        Using k As New Rfc2898DeriveBytes(password, salt, iterations, HashAlgorithmName.SHA256)
            Return k.GetBytes(keyLen)
        End Using
    End Function

    Private Function CreateSelfSignedRsaCert(subject As String) As X509Certificate2
        ' 2048-bit RSA, self-signed with SHA-256 and PKCS#1 v1.5 padding; this key is also the one
        ' that wraps the AES key.
        Dim rsaKey As RSA = RSA.Create(2048)
        Dim req As New CertificateRequest(
            New X500DistinguishedName(subject),
            rsaKey,
            HashAlgorithmName.SHA256,
            RSASignaturePadding.Pkcs1
        )

        ' Both extensions are critical: the certificate is not a CA, and its key is limited to key
        ' encipherment and signatures.
        req.CertificateExtensions.Add(New X509BasicConstraintsExtension(False, False, 0, True))
        req.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.KeyEncipherment Or X509KeyUsageFlags.DigitalSignature, True))

        ' notBefore lies five minutes back so the certificate is valid at once; it expires ten
        ' years after creation.
        Dim notBefore As DateTimeOffset = DateTimeOffset.UtcNow.AddMinutes(-5)
        Dim notAfter As DateTimeOffset = DateTimeOffset.UtcNow.AddYears(10)
        Return req.CreateSelfSigned(notBefore, notAfter)
    End Function

    Private Sub InstallCertToCurrentUserMyStore(cert As X509Certificate2)
        If cert Is Nothing Then Exit Sub

        ' 1) Add the public certificate to CurrentUser authentication.
        '    This lets the written .pfx become usable again after an application restart.
        Using myStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
            myStore.Open(OpenFlags.ReadWrite)
            ' Whether this first store entry has a usable persisted private key depends on how the
            ' certificate was made; the check below tests it.
            myStore.Add(cert)
        End Using

        ' 2) PEM/cer receive only the public part of the certificate.
        '    Therefore, if the private key is not present in CurrentUser\My, a PFX must be combined.
        '    UserKeySet + PersistKeySet is used so the key material is not just an in-memory instance.
        Using existing = FindUsableCertByThumbprint(NormalizeThumbprint(cert.Thumbprint))
            If existing IsNot Nothing Then Exit Sub
        End Using

        ' A one-time random password of 32 hex characters protects only this in-memory PFX round
        ' trip.
        Dim pfxPassword As String = Guid.NewGuid().ToString("N")
        Dim pfxBytes As Byte() = Nothing

        Try
            pfxBytes = cert.Export(X509ContentType.Pfx, pfxPassword)

            ' Reloading with UserKeySet and PersistKeySet keeps the private key in the user's
            ' persistent key storage before the certificate is added again.
            Using pfxCert As New X509Certificate2(
            pfxBytes,
            pfxPassword,
            X509KeyStorageFlags.UserKeySet Or X509KeyStorageFlags.PersistKeySet)

                Using myStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
                    myStore.Open(OpenFlags.ReadWrite)
                    myStore.Add(pfxCert)
                End Using
            End Using
        Finally
            ZeroByteArray(pfxBytes)
        End Try
    End Sub
    Private Sub InstallPfxToCurrentUserMyStorePersisted(pfxPath As String, pfxPassword As String)
        ' Loads the PFX with the same persisted user key flags as above; a wrong password makes
        ' the constructor throw.
        Using pfxCert As New X509Certificate2(
            pfxPath,
            pfxPassword,
            X509KeyStorageFlags.UserKeySet Or X509KeyStorageFlags.PersistKeySet)

            Using myStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
                myStore.Open(OpenFlags.ReadWrite)
                myStore.Add(pfxCert)
            End Using
        End Using
    End Sub
    Private Function NormalizeThumbprint(tp As String) As String
        If tp Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(tp.Length)
        For Each ch In tp
            Dim upper = Char.ToUpperInvariant(ch)
            ' Keeps hex digits only, uppercased, e.g. "ab cd:12" becomes "ABCD12"; Nothing became
            ' an empty string above, which the search treats as not found.
            If (upper >= "0"c AndAlso upper <= "9"c) OrElse (upper >= "A"c AndAlso upper <= "F"c) Then sb.Append(upper)
        Next
        Return sb.ToString()
    End Function

    Private Function FindUsableCertByThumbprint(normalizedThumbprint As String) As X509Certificate2
        ' Returns the first certificate in CurrentUser\My whose normalized thumbprint matches and
        ' whose RSA private key opens; the caller disposes it.
        If String.IsNullOrEmpty(normalizedThumbprint) Then Return Nothing

        Using myStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
            myStore.Open(OpenFlags.ReadOnly)
            For Each cert In myStore.Certificates
                If NormalizeThumbprint(cert.Thumbprint) = normalizedThumbprint Then
                    Try
                        ' only return the certificate if CNG has RSA private key in the current CurrentUser-store.
                        Using rsaKey = cert.GetRSAPrivateKey()
                            If rsaKey IsNot Nothing Then
                                Return cert
                            End If
                        End Using
                    Catch
                    End Try
                End If
            Next
        End Using
        Return Nothing
    End Function

    Public Function MeetsPasswordRequirements(password As String) As Boolean
        ' At least 8 characters with an uppercase letter, a digit and a character that is neither
        ' letter nor digit; lowercase is allowed but not required.
        If String.IsNullOrEmpty(password) OrElse password.Length < PasswordMinLength Then Return False

        Dim hasUpper As Boolean = False
        Dim hasDigit As Boolean = False
        Dim hasSpecial As Boolean = False

        For Each ch In password
            ' Each character sets at most one flag; e.g. "Secret1!" sets upper, digit and special
            ' and passes, while "secret1!" has no uppercase letter and fails.
            If Char.IsUpper(ch) Then
                hasUpper = True
            ElseIf Char.IsDigit(ch) Then
                hasDigit = True
            ElseIf Not Char.IsLetterOrDigit(ch) Then
                hasSpecial = True
            End If
        Next

        Return hasUpper AndAlso hasDigit AndAlso hasSpecial
    End Function

End Module
