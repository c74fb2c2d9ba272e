' BelmeTec's licensing library: the helpers that the licensing service uses to read licence keys
' (hex text, XOR with a key) and to name this computer. It holds no key encoder.
Namespace BelmeTec

    Public Class Common

        ' Each pair of hex digits becomes one character.
        Public Shared Function HexToStr(ByVal HexString As String) As String
            Dim strResult As New System.Text.StringBuilder
            For i As Integer = 0 To HexString.Length - 2 Step 2
                strResult.Append(ChrW(Convert.ToInt32(HexString.Substring(i, 2), 16)))
            Next
            Return strResult.ToString
        End Function

        ' Each character of the text XOR the key's character at the same position, the key repeated.
        Public Shared Function StrXOR(ByVal Text As String, ByVal Key As String) As String
            Dim strResult As New System.Text.StringBuilder
            For i As Integer = 0 To Text.Length - 1
                strResult.Append(ChrW(AscW(Text(i)) Xor AscW(Key(i Mod Key.Length))))
            Next
            Return strResult.ToString
        End Function

        ' A number of at most 15 digits worked out from this computer's name: the same on every call and run.
        Public Shared Function GetMachineID() As Long
            Dim Hash() As Byte = System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant()))
            Return CLng(BitConverter.ToUInt64(Hash, 0) Mod 1000000000000000UL)
        End Function

    End Class

End Namespace
