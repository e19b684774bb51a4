''' <summary>
''' Plain holder pairing a username string with a password string.
''' </summary>
Public Class CredentialEntry

    Public Property Username As String

    Public Property Password As String

End Class
