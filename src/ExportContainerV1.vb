''' <summary>
''' Holds the fields of a version-1 export record as Base64 strings and plain values: payload nonce,
''' cipher and tag, PBKDF2 salt and iterations, password-side key fields, and certificate details.
''' </summary>
Public Class ExportContainerV1

    Public Property Version As Integer = 1
    Public Property PayloadNonceB64 As String
    Public Property PayloadCipherB64 As String
    Public Property PayloadTagB64 As String

    Public Property Pbkdf2SaltB64 As String
    Public Property Pbkdf2Iterations As Integer

    Public Property KeyNoncePwdB64 As String
    Public Property KeyCipherPwdB64 As String
    Public Property KeyTagPwdB64 As String

    Public Property KeyCipherCertB64 As String
    Public Property CertThumbprint As String
    Public Property CertSubject As String
    Public Property PfxFileName As String

End Class
