' Stand-in for isiKernel2022S.Encriptacao of the maker's kernel library (not to be had here).
' The real scheme is unknown: this one is AES-256-CBC over Base64 text with the key and IV below,
' so that "openssl enc -aes-256-cbc -base64 -K <Key> -iv <IV>" produces a stored value.
Imports System.Security.Cryptography

Namespace isiKernel2022S

    Public Class Encriptacao
        Public Const Key As String = "5374616e642d696e206b6579206f6e6c79202d206e6f742061207265616c206b"
        Public Const IV As String = "73746f72656420706173737764212121"

        ''' <summary>Plain text of a stored (encrypted, Base64) value; an empty value stays empty.</summary>
        Public Function Desencripta(ByVal sTexto As String) As String
            If String.IsNullOrEmpty(sTexto) Then Return String.Empty
            Using oAes As Aes = Aes.Create()
                oAes.Key = FromHex(Key)
                oAes.IV = FromHex(IV)
                Dim bIn As Byte() = Convert.FromBase64String(sTexto)
                Using oDec As ICryptoTransform = oAes.CreateDecryptor()
                    Return Text.Encoding.UTF8.GetString(oDec.TransformFinalBlock(bIn, 0, bIn.Length))
                End Using
            End Using
        End Function

        Private Shared Function FromHex(ByVal sHex As String) As Byte()
            Dim b(sHex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To b.Length - 1
                b(i) = Convert.ToByte(sHex.Substring(i * 2, 2), 16)
            Next
            Return b
        End Function
    End Class

End Namespace
