' Stand-in for System.Security.Cryptography.X509Certificates.CertificateRequest: Mono 6.8 refuses
' CreateSelfSigned, so the certificate is built and signed by BouncyCastle. Only the members that
' BrineRia calls are here (RSA keys, PKCS#1 signatures).
Imports System.Collections.ObjectModel
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Namespace BrineRia

    Public NotInheritable Class CertificateRequest

        Private ReadOnly _subjectName As X500DistinguishedName
        Private ReadOnly _key As System.Security.Cryptography.RSA
        Private ReadOnly _hashAlgorithm As HashAlgorithmName

        Public ReadOnly Property CertificateExtensions As New Collection(Of X509Extension)

        ''' <summary>
        ''' The padding argument is ignored and signatures are always PKCS#1 v1.5, whereas the .NET
        ''' CertificateRequest signs with PSS when given RSASignaturePadding.Pss.
        ''' </summary>
        Public Sub New(subjectName As X500DistinguishedName, key As System.Security.Cryptography.RSA, hashAlgorithm As HashAlgorithmName, padding As RSASignaturePadding)
            _subjectName = subjectName
            _key = key
            _hashAlgorithm = hashAlgorithm
        End Sub

        ''' <summary>The certificate signed by its own key, with that private key attached.</summary>
        Public Function CreateSelfSigned(notBefore As DateTimeOffset, notAfter As DateTimeOffset) As X509Certificate2
            Dim keyParameters = _key.ExportParameters(True)
            Dim pair = DotNetUtilities.GetRsaKeyPair(keyParameters)
            Dim name = Org.BouncyCastle.Asn1.X509.X509Name.GetInstance(Asn1Object.FromByteArray(_subjectName.RawData))

            Dim generator As New X509V3CertificateGenerator()
            Dim serial(15) As Byte
            RandomNumberGenerator.Create().GetBytes(serial)
            serial(0) = serial(0) And CByte(&H7F)
            generator.SetSerialNumber(New Org.BouncyCastle.Math.BigInteger(1, serial))
            generator.SetIssuerDN(name)
            generator.SetSubjectDN(name)
            ' Nothing checks that notAfter is not earlier than notBefore, while the .NET method
            ' throws ArgumentException in that case.
            generator.SetNotBefore(notBefore.UtcDateTime)
            generator.SetNotAfter(notAfter.UtcDateTime)
            generator.SetPublicKey(pair.Public)
            For Each requested In CertificateExtensions
                generator.AddExtension(requested.Oid.Value, requested.Critical, Asn1Object.FromByteArray(requested.RawData))
            Next
            Dim signed = generator.Generate(New Asn1SignatureFactory(_hashAlgorithm.Name & "WITHRSA", pair.Private))
            Return New X509Certificate2(signed.GetEncoded(), New RSA(keyParameters))
        End Function

    End Class

End Namespace
