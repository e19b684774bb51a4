Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Stores a single Boolean in a per-user file encrypted with Windows DPAPI, so only the same
''' Windows user can read it back. SaveBool writes through a temporary file, LoadBool falls back to
''' its default when the file is missing or can't be decrypted, and StateFileExists checks only
''' whether the file is present.
''' </summary>
Public Module ProtectedState

    Private ReadOnly StatePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Application.CompanyName, "Data\state.bin")
    ''' <summary>
    ''' Protect and Unprotect must get identical entropy, so changing this string leaves existing
    ''' files undecryptable and LoadBool then returns the default.
    ''' </summary>
    Private ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("PW-Whisper:v1:boolstate")
    Private ReadOnly Scope As DataProtectionScope = DataProtectionScope.CurrentUser

    ''' <summary>Speichert einen Boolean-Zustand DPAPI-verschlüsselt.</summary>
    Public Sub SaveBool(value As Boolean)
        Directory.CreateDirectory(Path.GetDirectoryName(StatePath))

        Dim plain As Byte() = New Byte(0) {If(value, CByte(1), CByte(0))}
        Dim cipher As Byte() = ProtectedData.Protect(plain, Entropy, Scope)

        ' Atomar schreiben (erst temp, dann move)
        Dim tmp = StatePath & ".tmp"
        File.WriteAllBytes(tmp, cipher)
        ' File.Move fails if the target already exists, so the old file is removed first.
        If File.Exists(StatePath) Then File.Delete(StatePath)
        File.Move(tmp, StatePath)
    End Sub

    ''' <summary>Lädt den Boolean-Zustand; Fallback auf defaultValue.</summary>
    Public Function LoadBool(Optional defaultValue As Boolean = False) As Boolean
        If Not File.Exists(StatePath) Then Return defaultValue
        Try
            Dim cipher As Byte() = File.ReadAllBytes(StatePath)
            Dim plain As Byte() = ProtectedData.Unprotect(cipher, Entropy, Scope)
            If plain Is Nothing OrElse plain.Length < 1 Then Return defaultValue
            ' Any nonzero first byte reads as True.
            Return plain(0) <> 0
        Catch
            ' Datei beschädigt/anderer Benutzer/andere Maschine etc.
            Return defaultValue
        End Try
    End Function

    ''' <summary>Komfort: existiert der Store?</summary>
    Public Function StateFileExists() As Boolean
        Return File.Exists(StatePath)
    End Function

End Module
