Imports System.Security.Cryptography
Imports System.Text

' Decrypts a whole-file DES payload sent by the agents, as 005 does for SINF, SRV and PJA (CBC, PKCS7).
' DES takes 8 bytes: key and IV are the ASCII bytes of the key string's first 8 characters.
Public Class Cripto

    Public Shared Sub DecryptFile(ByVal inputFile As String, ByVal outputFile As String, ByVal key As String)
        Dim chave As Byte() = ASCIIEncoding.ASCII.GetBytes(Left(key, 8))
        Using desencryption As New DESCryptoServiceProvider(),
              fs As New IO.FileStream(inputFile, IO.FileMode.Open, IO.FileAccess.Read),
              crypStream As New CryptoStream(fs, desencryption.CreateDecryptor(chave, chave), CryptoStreamMode.Read)
            IO.File.WriteAllText(outputFile, New IO.StreamReader(crypStream).ReadToEnd)
        End Using
    End Sub

End Class
