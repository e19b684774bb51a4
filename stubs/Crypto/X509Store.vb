' Stand-in for System.Security.Cryptography.X509Certificates.X509Store: Mono 6.8 keeps a
' certificate in CurrentUser\My but drops its private key. This store keeps each certificate as
' <thumbprint>.cer in a folder under LocalApplicationData, and its private key beside it as
' <thumbprint>.key (PKCS#8, protected with ProtectedData for the current user), as Windows does.
' Only the members that BrineRia calls are here.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security

Namespace BrineRia

    Public NotInheritable Class X509Store
        Implements IDisposable

        Private ReadOnly _folder As String

        Public Sub New(storeName As StoreName, storeLocation As StoreLocation)
            _folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                   "X509Store", storeLocation.ToString(), storeName.ToString())
        End Sub

        ''' <summary>Nothing to open: the folder is read and written on each call.</summary>
        Public Sub Open(flags As OpenFlags)
        End Sub

        ''' <summary>Adds the certificate; a private key it carries replaces any stored one.</summary>
        Public Sub Add(certificate As X509Certificate2)
            Directory.CreateDirectory(_folder)
            File.WriteAllBytes(Path.Combine(_folder, certificate.Thumbprint & ".cer"), certificate.RawData)
            Dim key = certificate.GetRSAPrivateKey()
            If key Is Nothing Then Exit Sub
            Using key
                Dim pkcs8 = PrivateKeyInfoFactory.CreatePrivateKeyInfo(DotNetUtilities.GetRsaKeyPair(key.ExportParameters(True)).Private).GetEncoded()
                File.WriteAllBytes(Path.Combine(_folder, certificate.Thumbprint & ".key"),
                                   ProtectedData.Protect(pkcs8, Nothing, DataProtectionScope.CurrentUser))
                Array.Clear(pkcs8, 0, pkcs8.Length)
            End Using
        End Sub

        ''' <summary>The stored certificates, each with its private key where one is stored.</summary>
        Public ReadOnly Property Certificates As List(Of X509Certificate2)
            Get
                Dim result As New List(Of X509Certificate2)
                If Not Directory.Exists(_folder) Then Return result
                For Each cerPath In Directory.GetFiles(_folder, "*.cer")
                    Dim keyPath = Path.ChangeExtension(cerPath, ".key")
                    Dim key As RSA = Nothing
                    If File.Exists(keyPath) Then
                        Dim pkcs8 = ProtectedData.Unprotect(File.ReadAllBytes(keyPath), Nothing, DataProtectionScope.CurrentUser)
                        key = New RSA(DotNetUtilities.ToRSAParameters(CType(PrivateKeyFactory.CreateKey(pkcs8), RsaPrivateCrtKeyParameters)))
                        Array.Clear(pkcs8, 0, pkcs8.Length)
                    End If
                    result.Add(New X509Certificate2(File.ReadAllBytes(cerPath), key))
                Next
                Return result
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
