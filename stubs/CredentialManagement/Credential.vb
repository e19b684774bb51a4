' Stand-in for the CredentialManagement library (a wrapper of the Windows Credential Manager),
' which cannot be had here. It keeps the current user's generic credentials in one file under
' LocalApplicationData, the password protected with ProtectedData for the current user, as
' Windows does. Only the members that BrineRia calls are here.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace CredentialManagement

    Public Class Credential

        Public Property Target As String
        Public Property Username As String
        Public Property Password As String

        Friend Shared ReadOnly Property StorePath As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CredentialManagement", "credentials.dat")

        ''' <summary>Writes the credential, replacing one with the same target.</summary>
        Public Function Save() As Boolean
            If String.IsNullOrEmpty(Target) Then Return False
            Dim all = ReadAll().Where(Function(c) Not SameTarget(c, Target)).ToList()
            all.Add(Me)
            WriteAll(all)
            Return True
        End Function

        ''' <summary>Returns False when no credential has this target.</summary>
        Public Function Delete() As Boolean
            Dim all = ReadAll()
            Dim kept = all.Where(Function(c) Not SameTarget(c, Target)).ToList()
            If kept.Count = all.Count Then Return False
            WriteAll(kept)
            Return True
        End Function

        Private Shared Function SameTarget(c As Credential, target As String) As Boolean
            Return String.Equals(c.Target, target, StringComparison.OrdinalIgnoreCase)
        End Function

        ' One line a credential: target, user name and protected password, each Base64.
        Friend Shared Function ReadAll() As List(Of Credential)
            Dim result As New List(Of Credential)
            If Not File.Exists(StorePath) Then Return result
            For Each line In File.ReadAllLines(StorePath)
                Dim parts = line.Split(ControlChars.Tab)
                If parts.Length <> 3 Then Continue For
                result.Add(New Credential With {
                    .Target = Encoding.UTF8.GetString(Convert.FromBase64String(parts(0))),
                    .Username = Encoding.UTF8.GetString(Convert.FromBase64String(parts(1))),
                    .Password = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(parts(2)), Nothing, DataProtectionScope.CurrentUser))
                })
            Next
            Return result
        End Function

        Private Shared Sub WriteAll(credentials As IEnumerable(Of Credential))
            Directory.CreateDirectory(Path.GetDirectoryName(StorePath))
            File.WriteAllLines(StorePath, credentials.Select(Function(c) String.Join(ControlChars.Tab,
                Convert.ToBase64String(Encoding.UTF8.GetBytes(c.Target)),
                Convert.ToBase64String(Encoding.UTF8.GetBytes(If(c.Username, ""))),
                Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(If(c.Password, "")), Nothing, DataProtectionScope.CurrentUser)))))
        End Sub

    End Class

    ''' <summary>
    ''' The credentials whose target matches the filter; a trailing "*" matches any rest.
    ''' </summary>
    Public Class CredentialSet
        Inherits List(Of Credential)

        Public Property Target As String

        Public Sub New(target As String)
            Me.Target = target
        End Sub

        Public Function Load() As CredentialSet
            Clear()
            Dim filter = If(Target, "*")
            For Each c In Credential.ReadAll()
                If If(filter.EndsWith("*"), c.Target.StartsWith(filter.TrimEnd("*"c), StringComparison.OrdinalIgnoreCase),
                      String.Equals(c.Target, filter, StringComparison.OrdinalIgnoreCase)) Then Add(c)
            Next
            Return Me
        End Function

    End Class

End Namespace
