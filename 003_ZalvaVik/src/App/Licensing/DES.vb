Imports System.Security.Cryptography

Namespace App.Licensing
    ''' <summary>
    ''' Encrypts and decrypts the licence texts with DES under the key and initialisation vector
    ''' it is made with; the cipher text is carried as Base64.
    ''' </summary>
    Friend Class DES
        Private ReadOnly _key() As Byte
        Private ReadOnly _iv() As Byte

        Public Sub New(ByVal key() As Byte, ByVal iv() As Byte)
            _key = key
            _iv = iv
        End Sub

        Public Function Encrypt(ByVal plainText As String) As String
            Using provider As New DESCryptoServiceProvider()
                Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(plainText)
                Dim result() As Byte = provider.CreateEncryptor(_key, _iv).TransformFinalBlock(data, 0, data.Length)
                Return Convert.ToBase64String(result)
            End Using
        End Function

        Public Function Decrypt(ByVal cipherText As String) As String
            Using provider As New DESCryptoServiceProvider()
                Dim data() As Byte = Convert.FromBase64String(cipherText)
                Dim result() As Byte = provider.CreateDecryptor(_key, _iv).TransformFinalBlock(data, 0, data.Length)
                Return System.Text.Encoding.UTF8.GetString(result)
            End Using
        End Function
    End Class
End Namespace
