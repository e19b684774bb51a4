Imports CredentialManagement

Public Module CredentialHelper2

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
