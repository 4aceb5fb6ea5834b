Namespace Passwordstate

    Public Class Crypto

        ''' <summary>
        ''' Undoes the XOR encoding of a value: each character was XOR-ed with the key's character
        ''' (the key repeats) and written as two hex digits.
        ''' </summary>
        Public Shared Function XORDecryption(ByVal Key As String, ByVal Value As String) As String
            Dim Decrypted As New System.Text.StringBuilder()
            For i As Integer = 0 To Value.Length \ 2 - 1
                Decrypted.Append(ChrW(Convert.ToInt32(Value.Substring(i * 2, 2), 16) Xor AscW(Key(i Mod Key.Length))))
            Next
            Return Decrypted.ToString()
        End Function

    End Class

End Namespace
