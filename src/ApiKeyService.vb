' Keeps one secret string on disk, encrypted with Windows DPAPI at machine scope, in a company
' folder under the common application data directory. SaveSecret writes it, LoadSecret reads it
' back, and both existence checks and DeleteSecret use the same file path. SecretStore loads this
' secret as the password for its AES key derivation, so a secret must be saved before any API key
' can be encrypted or decrypted. Separately, HentApiKeyAsync fetches an ApiKeyResponse over HTTPS
' with one shared HttpClient and returns Nothing on any failure.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class ApiKeyService
    ''' <summary>
    ''' Shared by every call; HentApiKeyAsync clears and rewrites its default headers each time, so
    ''' those headers are process-wide state.
    ''' </summary>
    Private Shared ReadOnly client As New HttpClient()

    ''' <summary>
    ''' SecretStore keeps its salt file in this same Data folder, next to the secret file.
    ''' </summary>
    Private Shared ReadOnly AppFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        Application.CompanyName, "Data\")
    Private Shared ReadOnly SecretFilePath As String = Path.Combine(AppFolder, "HttpsData.dat")
    ''' <summary>
    ''' Protect and Unprotect must get identical entropy, so changing this value makes existing
    ''' secret files unreadable.
    ''' </summary>
    Private Shared ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("Whisper-App-Entropy-v1")

    Public Shared ReadOnly Property SecretPath As String
        Get
            Return SecretFilePath
        End Get
    End Property

    Public Shared Sub SaveSecret(secretValue As String)
        If String.IsNullOrWhiteSpace(secretValue) Then Throw New ArgumentException("secretValue er tom.")
        Directory.CreateDirectory(AppFolder)
        Dim plain As Byte() = Nothing
        Dim protectedBytes As Byte() = Nothing
        Try
            plain = Encoding.UTF8.GetBytes(secretValue)
            ' LocalMachine scope lets any account on this machine unprotect the file, but the file
            ' cannot be decrypted on another machine.
            protectedBytes = ProtectedData.Protect(plain, Entropy, DataProtectionScope.LocalMachine)
            File.WriteAllBytes(SecretFilePath, protectedBytes)
        Finally
            ' Clears the byte copies once the write succeeds or fails; the secretValue string
            ' itself is not cleared.
            If plain IsNot Nothing Then Array.Clear(plain, 0, plain.Length)
            If protectedBytes IsNot Nothing Then Array.Clear(protectedBytes, 0, protectedBytes.Length)
        End Try
    End Sub

    Public Shared Function HttpsAPIkeyExists() As Boolean
        Return System.IO.File.Exists(SecretFilePath)
    End Function

    Public Shared Function LoadSecret() As String
        ' A missing file yields Nothing, which SecretStore turns into an InvalidOperationException
        ' when it derives a key.
        If Not File.Exists(SecretFilePath) Then Return Nothing
        Dim protectedBytes As Byte() = Nothing
        Dim unprotected As Byte() = Nothing
        Try
            protectedBytes = File.ReadAllBytes(SecretFilePath)
            ' A file from another machine or written with different entropy makes Unprotect throw;
            ' the exception propagates after the Finally block clears the buffers.
            unprotected = ProtectedData.Unprotect(protectedBytes, Entropy, DataProtectionScope.LocalMachine)
            ' The string is built before Finally clears the unprotected array, so clearing does
            ' not affect the returned value.
            Return Encoding.UTF8.GetString(unprotected)
        Finally
            If protectedBytes IsNot Nothing Then Array.Clear(protectedBytes, 0, protectedBytes.Length)
            If unprotected IsNot Nothing Then Array.Clear(unprotected, 0, unprotected.Length)
        End Try
    End Function

    Public Shared Function SecretExists() As Boolean
        Return File.Exists(SecretFilePath)
    End Function
    ''' <summary>
    ''' Without this file SecretStore cannot derive a key, so stored ciphertext stays unreadable
    ''' until the same secret is saved again.
    ''' </summary>
    Public Sub DeleteSecret()
        If File.Exists(SecretFilePath) Then File.Delete(SecretFilePath)
    End Sub
    Public Shared Async Function HentApiKeyAsync() As Task(Of ApiKeyResponse)
        Dim url = "https://apikeys.example/APIKEY_service/apikey.ashx?nameId=WhisperWSSKey1"
        ' Clearing before adding keeps repeated calls from piling up duplicate User-Agent entries.
        client.DefaultRequestHeaders.Clear()
        client.DefaultRequestHeaders.UserAgent.ParseAdd("MyApp/1.0 Whisper")
        Try
            ' Hent data
            Using response As HttpResponseMessage = Await client.GetAsync(url)
                ' A non-success status throws here and ends in the catch below, which returns
                ' Nothing.
                response.EnsureSuccessStatusCode()

                ' Læs data og deserialiser fra Json til objekt (Vb-class)
                Dim jsonText = Await response.Content.ReadAsStringAsync()
                Dim options As New JsonSerializerOptions With {
                    .PropertyNameCaseInsensitive = True
                }
                ' Case-insensitive matching lets fields such as "NameId" fill nameId; a JSON body
                ' of null yields Nothing, which the next line turns into an exception.
                Dim obj = JsonSerializer.Deserialize(Of ApiKeyResponse)(jsonText, options)

                'Returner Json formateret data i vb-class
                If obj Is Nothing Then Throw New Exception("JSON kunne ikke parses.")
                Return obj
            End Using

        Catch ex As Exception
            ' Network errors, bad status codes and unparsable or null JSON all collapse into
            ' Nothing, so callers must check for Nothing and cannot tell the causes apart.
            Return Nothing
        End Try
    End Function

End Class
