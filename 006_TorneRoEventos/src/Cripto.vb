Imports System.Security.Cryptography
Imports System.Text

' Decrypts a whole-file DES payload sent by the agents, as 005 does for SINF, SRV and PJA (CBC, PKCS7).
' DES takes 8 bytes: key and IV are the ASCII bytes of the key string's first 8 characters.
Public Class Cripto

    Public Shared Sub DecryptFile(ByVal inputFile As String, ByVal outputFile As String, ByVal key As String)
        Dim desencryption As New DESCryptoServiceProvider()
        desencryption.Key = ASCIIEncoding.ASCII.GetBytes(Left(key, 8))
        desencryption.IV = ASCIIEncoding.ASCII.GetBytes(Left(key, 8))
        Using fs As New IO.FileStream(inputFile, IO.FileMode.Open, IO.FileAccess.Read)
            Using crypStream As New CryptoStream(fs, desencryption.CreateDecryptor(), CryptoStreamMode.Read)
                Dim texto As String = New IO.StreamReader(crypStream).ReadToEnd
                IO.File.WriteAllText(outputFile, texto)
            End Using
        End Using
        desencryption.Dispose()
    End Sub

End Class
