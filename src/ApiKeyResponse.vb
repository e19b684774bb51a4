''' <summary>
''' Receives the JSON object that HentApiKeyAsync deserializes, matching property names
''' case-insensitively.
''' </summary>
Public Class ApiKeyResponse
    Public Property nameId As String
    Public Property secretKey As String
End Class
