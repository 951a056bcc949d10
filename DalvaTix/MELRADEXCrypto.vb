Imports System.Security.Cryptography

Namespace MELRADEXCrypto

    ''' <summary>Symmetric decryption of the values the product stores, such as the SQL user and password registers.</summary>
    Public Class Symmetric

        Public Enum Provider
            AESOfMELRADEX
        End Enum

        ''' <summary>
        ''' Text is Base64 of a 16-byte IV followed by the AES-CBC cipher text; n (the register number)
        ''' picks the key, the SHA-256 of "MELRADEX" and n.
        ''' </summary>
        Public Shared Function TranslateFrom(Text As String, n As Integer) As String
            Dim Data As Byte() = Convert.FromBase64String(Text)
            Using Alg As Aes = Aes.Create(), Sha As SHA256 = SHA256.Create()
                Alg.Key = Sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes("MELRADEX" & n))
                Alg.IV = Data.Take(16).ToArray()
                Using Decryptor As ICryptoTransform = Alg.CreateDecryptor()
                    Return System.Text.Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(Data, 16, Data.Length - 16))
                End Using
            End Using
        End Function
    End Class
End Namespace
