' Stand-in for System.Security.Cryptography.RSA as BrineRia uses it: Mono 6.8 refuses
' RSAEncryptionPadding.OaepSHA256, so key generation and Encrypt/Decrypt are done by BouncyCastle.
' Only the members that BrineRia calls are here.
Imports System.Security.Cryptography
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Encodings
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

Namespace BrineRia

    Public Class RSA
        Inherits System.Security.Cryptography.RSA

        Private _parameters As RSAParameters

        Public Sub New(parameters As RSAParameters)
            LegalKeySizesValue = {New KeySizes(512, 16384, 8)}
            ImportParameters(parameters)
        End Sub

        Public Shared Shadows Function Create(keySizeInBits As Integer) As RSA
            Dim generator As New RsaKeyPairGenerator()
            generator.Init(New RsaKeyGenerationParameters(New Org.BouncyCastle.Math.BigInteger("65537"), New SecureRandom(), keySizeInBits, 100))
            Dim pair = generator.GenerateKeyPair()
            Return New RSA(DotNetUtilities.ToRSAParameters(CType(pair.Private, RsaPrivateCrtKeyParameters)))
        End Function

        Friend ReadOnly Property HasPrivateKey As Boolean
            Get
                Return _parameters.D IsNot Nothing
            End Get
        End Property

        Public Overrides Function ExportParameters(includePrivateParameters As Boolean) As RSAParameters
            If Not includePrivateParameters Then Return New RSAParameters With {.Modulus = _parameters.Modulus, .Exponent = _parameters.Exponent}
            If Not HasPrivateKey Then Throw New CryptographicException("The key has no private part.")
            Return _parameters
        End Function

        Public Overrides Sub ImportParameters(parameters As RSAParameters)
            _parameters = parameters
            KeySizeValue = parameters.Modulus.Length * 8
        End Sub

        Public Overrides Function Encrypt(data As Byte(), padding As RSAEncryptionPadding) As Byte()
            Dim cipher = CreateCipher(padding)
            cipher.Init(True, DotNetUtilities.GetRsaPublicKey(_parameters))
            Return cipher.ProcessBlock(data, 0, data.Length)
        End Function

        Public Overrides Function Decrypt(data As Byte(), padding As RSAEncryptionPadding) As Byte()
            If Not HasPrivateKey Then Throw New CryptographicException("The key has no private part.")
            Dim cipher = CreateCipher(padding)
            cipher.Init(False, DotNetUtilities.GetRsaKeyPair(_parameters).Private)
            Try
                Return cipher.ProcessBlock(data, 0, data.Length)
            Catch ex As InvalidCipherTextException
                Throw New CryptographicException("Error occurred while decoding OAEP padding.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Every padding is taken as OAEP with its hash, so this stub has no PKCS#1 v1.5
        ''' encryption, which the .NET RSA applies for RSAEncryptionPadding.Pkcs1.
        ''' </summary>
        Private Shared Function CreateCipher(padding As RSAEncryptionPadding) As IAsymmetricBlockCipher
            Return New OaepEncoding(New RsaEngine(), DigestUtilities.GetDigest(padding.OaepHashAlgorithm.Name))
        End Function

    End Class

End Namespace
