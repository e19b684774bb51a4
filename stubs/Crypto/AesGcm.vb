' Stand-in for System.Security.Cryptography.AesGcm (not in .NET Framework 4.8): AES-GCM done by
' BouncyCastle. Only the members that BrineRia calls are here.
Imports System.Security.Cryptography
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Parameters

Namespace BrineRia

    Public NotInheritable Class AesGcm
        Implements IDisposable

        Private ReadOnly _key As Byte()
        Private ReadOnly _tagSize As Integer

        ''' <summary>
        ''' Unlike the .NET AesGcm, which rejects a key that is not 16, 24 or 32 bytes and an
        ''' unsupported tag size right here, this stub checks neither; a bad key only fails when
        ''' BouncyCastle initialises the cipher in Run.
        ''' </summary>
        Public Sub New(key As Byte(), tagSizeInBytes As Integer)
            _key = CType(key.Clone(), Byte())
            _tagSize = tagSizeInBytes
        End Sub

        ''' <summary>Writes the ciphertext (as long as the plaintext) and the tag.</summary>
        Public Sub Encrypt(nonce As Byte(), plaintext As Byte(), ciphertext As Byte(), tag As Byte())
            Dim output = Run(True, nonce, plaintext)
            Buffer.BlockCopy(output, 0, ciphertext, 0, plaintext.Length)
            Buffer.BlockCopy(output, plaintext.Length, tag, 0, _tagSize)
            Array.Clear(output, 0, output.Length)
        End Sub

        ''' <summary>Writes the plaintext only when the tag matches; otherwise throws.</summary>
        Public Sub Decrypt(nonce As Byte(), ciphertext As Byte(), tag As Byte(), plaintext As Byte())
            Dim input(ciphertext.Length + tag.Length - 1) As Byte
            Buffer.BlockCopy(ciphertext, 0, input, 0, ciphertext.Length)
            Buffer.BlockCopy(tag, 0, input, ciphertext.Length, tag.Length)
            Dim output As Byte()
            Try
                output = Run(False, nonce, input)
            Catch ex As InvalidCipherTextException
                Throw New CryptographicException("The computed authentication tag did not match the input authentication tag.", ex)
            End Try
            Buffer.BlockCopy(output, 0, plaintext, 0, output.Length)
            Array.Clear(output, 0, output.Length)
        End Sub

        Private Function Run(forEncryption As Boolean, nonce As Byte(), input As Byte()) As Byte()
            Dim gcm As New GcmBlockCipher(New AesEngine())
            gcm.Init(forEncryption, New AeadParameters(New KeyParameter(_key), _tagSize * 8, nonce))
            Dim output(gcm.GetOutputSize(input.Length) - 1) As Byte
            Dim n = gcm.ProcessBytes(input, 0, input.Length, output, 0)
            gcm.DoFinal(output, n)
            Return output
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Array.Clear(_key, 0, _key.Length)
        End Sub

    End Class

End Namespace
