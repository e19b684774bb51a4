' Stand-in for System.Security.Cryptography.CryptographicOperations (not in .NET Framework 4.8).
' Only the members that BrineRia calls are here.
Namespace BrineRia

    Public NotInheritable Class CryptographicOperations

        ''' <summary>Compares without stopping at the first difference.</summary>
        Public Shared Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
            If left.Length <> right.Length Then Return False
            Dim diff = 0
            For i = 0 To left.Length - 1
                diff = diff Or (CInt(left(i)) Xor right(i))
            Next
            Return diff = 0
        End Function

        Public Shared Sub ZeroMemory(buffer As Byte())
            Array.Clear(buffer, 0, buffer.Length)
        End Sub

    End Class

End Namespace
