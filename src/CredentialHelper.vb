Imports CredentialManagement

''' <summary>
''' The app's passwords in the credential store, each under the target "BrineRia:" & account Id.
''' </summary>
Public Module CredentialHelper

    Public Const TargetPrefix As String = "BrineRia:"

    Public Sub SaveSingle(username As String, password As String, id As String)
        Dim credential As New Credential With {
            .Target = TargetPrefix & id,
            .Username = username,
            .Password = password
        }
        If Not credential.Save() Then Throw New InvalidOperationException($"Could not save the credential of {username}.")
    End Sub

    ''' <summary>
    ''' Deletes every credential whose target starts with the prefix, and counts them.
    ''' </summary>
    Public Function DeleteAllBrineRiaCredentials() As (Found As Integer, Deleted As Integer, Failed As Integer)
        Dim found, deleted, failed As Integer
        For Each credential In LoadWithPrefix(TargetPrefix)
            found += 1
            If credential.Delete() Then deleted += 1 Else failed += 1
        Next
        Return (found, deleted, failed)
    End Function

    ''' <summary>
    ''' User name and password of every credential whose target starts with prefix.
    ''' </summary>
    Public Function EnumerateAllWithPrefix(prefix As String) As List(Of (String, String))
        Return LoadWithPrefix(prefix).Select(Function(c) (c.Username, c.Password)).ToList()
    End Function

    Friend Function LoadWithPrefix(prefix As String) As List(Of Credential)
        Dim credentials As New CredentialSet(prefix & "*")
        credentials.Load()
        Return credentials.Where(Function(c) c.Target.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

End Module
