' Stand-in for System.Security.Cryptography.X509Certificates.X509Certificate2 as BrineRia uses
' it: under Mono a PFX made by Export(Pfx) loses its private key, and the RSA key would refuse
' OAEP-SHA256. The certificate itself stays the system one; the private key, PFX export and PFX
' import are done here with BouncyCastle. Only the members that BrineRia calls are here.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Namespace BrineRia

    Public Class X509Certificate2
        Inherits System.Security.Cryptography.X509Certificates.X509Certificate2

        ' Nothing when the certificate came without its private key.
        Private ReadOnly _privateKey As RSA

        Friend Sub New(rawData As Byte(), privateKey As RSA)
            MyBase.New(rawData)
            _privateKey = privateKey
        End Sub

        Private Sub New(pfx As Tuple(Of Byte(), RSA))
            Me.New(pfx.Item1, pfx.Item2)
        End Sub

        ''' <summary>
        ''' Reads a PFX; a wrong password throws CryptographicException. The key storage flags do
        ''' not matter here: the key stays with this object, and X509Store keeps it on disk.
        ''' </summary>
        Public Sub New(rawData As Byte(), password As String, keyStorageFlags As X509KeyStorageFlags)
            Me.New(ReadPfx(rawData, password))
        End Sub

        Public Sub New(fileName As String, password As String, keyStorageFlags As X509KeyStorageFlags)
            Me.New(ReadPfx(File.ReadAllBytes(fileName), password))
        End Sub

        Public Function GetRSAPublicKey() As RSA
            Dim publicKey = CType(New X509CertificateParser().ReadCertificate(RawData).GetPublicKey(), RsaKeyParameters)
            Return New RSA(DotNetUtilities.ToRSAParameters(publicKey))
        End Function

        ''' <summary>A new key object each call (callers dispose it); Nothing without a private key.</summary>
        Public Function GetRSAPrivateKey() As RSA
            If _privateKey Is Nothing Then Return Nothing
            Return New RSA(_privateKey.ExportParameters(True))
        End Function

        ''' <summary>PFX of the certificate and its private key under the password.</summary>
        Public Overrides Function Export(contentType As X509ContentType, password As String) As Byte()
            If contentType <> X509ContentType.Pfx Then Return MyBase.Export(contentType, password)
            Dim store = New Pkcs12StoreBuilder().Build()
            Dim entry As New X509CertificateEntry(New X509CertificateParser().ReadCertificate(RawData))
            Dim keyPair = DotNetUtilities.GetRsaKeyPair(_privateKey.ExportParameters(True))
            store.SetKeyEntry("key", New AsymmetricKeyEntry(keyPair.Private), {entry})
            Using stream As New MemoryStream()
                store.Save(stream, If(password, "").ToCharArray(), New SecureRandom())
                Return stream.ToArray()
            End Using
        End Function

        Private Shared Function ReadPfx(rawData As Byte(), password As String) As Tuple(Of Byte(), RSA)
            Dim store = New Pkcs12StoreBuilder().Build()
            Try
                store.Load(New MemoryStream(rawData), If(password, "").ToCharArray())
            Catch ex As IOException
                Throw New CryptographicException("The specified network password is not correct.", ex)
            End Try
            Dim keyAlias = store.Aliases.FirstOrDefault(Function(a) store.IsKeyEntry(a))
            Dim certAlias = If(keyAlias, store.Aliases.FirstOrDefault())
            If certAlias Is Nothing Then Throw New CryptographicException("The PFX holds no certificate.")
            Dim key As RSA = Nothing
            If keyAlias IsNot Nothing Then key = New RSA(DotNetUtilities.ToRSAParameters(CType(store.GetKey(keyAlias).Key, RsaPrivateCrtKeyParameters)))
            Return Tuple.Create(store.GetCertificate(certAlias).Certificate.GetEncoded(), key)
        End Function

    End Class

End Namespace
