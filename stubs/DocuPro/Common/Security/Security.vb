' Stand-in for the maker's data library (DocuPro; its security utility DocuProSecUtil), written for this project.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace DocuProSecUtil

    ''' <summary>Encrypts sensitive text (e.g. a social security number) with a key string.</summary>
    Public Class Security

        Private Const SaltSize As Integer = 16
        Private Const Iterations As Integer = 10000

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Encrypts plainText (UTF-8) with AES-256-CBC. The key is derived from key with
        ''' PBKDF2 (HMAC-SHA1, 10000 rounds) and a random 16-byte salt; the IV is random.
        ''' Returns Base64 of salt + IV + ciphertext, so equal inputs give different outputs.
        ''' Nothing gives Nothing; an empty key throws ArgumentException.
        ''' </summary>
        Public Function Encrypt(plainText As String, key As String) As String
            If plainText Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(key) Then Throw New ArgumentException("An encryption key is required.", NameOf(key))

            Dim salt(SaltSize - 1) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(salt)
            End Using

            Using derive As New Rfc2898DeriveBytes(key, salt, Iterations)
                Using aes As Aes = Aes.Create()
                    aes.KeySize = 256
                    aes.Mode = CipherMode.CBC
                    aes.Padding = PaddingMode.PKCS7
                    aes.Key = derive.GetBytes(32)
                    aes.GenerateIV()

                    Using output As New MemoryStream()
                        output.Write(salt, 0, salt.Length)
                        output.Write(aes.IV, 0, aes.IV.Length)
                        Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                            Using crypto As New CryptoStream(output, encryptor, CryptoStreamMode.Write)
                                Dim data = Encoding.UTF8.GetBytes(plainText)
                                crypto.Write(data, 0, data.Length)
                                crypto.FlushFinalBlock()
                            End Using
                        End Using
                        Return Convert.ToBase64String(output.ToArray())
                    End Using
                End Using
            End Using
        End Function

    End Class

End Namespace
