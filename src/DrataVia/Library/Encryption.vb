Imports System.Security.Cryptography
Imports System.Text

Namespace Library

    ''' <summary>
    ''' AES with a key made from the WFFramework.EncryptionKey setting. The text is given as
    ''' base64 of a random IV followed by the cipher text.
    ''' </summary>
    Public Class Encryption

        Private Shared Function CreateCipher() As Aes
            Dim secret As String = Settings.GetSetting("WFFramework.EncryptionKey", "")
            If secret = "" Then Throw New Configuration.ConfigurationErrorsException("WFFramework.EncryptionKey is not set")
            Dim cipher As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                cipher.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(secret))
            End Using
            Return cipher
        End Function

        ''' <summary>
        ''' Encrypts Text (Nothing as ""); a new IV is drawn for each call, so equal texts give
        ''' different results.
        ''' </summary>
        Public Shared Function Encrypt(ByVal Text As String, Optional ByVal RandomIV As Boolean = True) As String
            Using cipher As Aes = CreateCipher()
                Dim plain As Byte() = Encoding.UTF8.GetBytes(If(Text, ""))
                Dim encrypted As Byte() = cipher.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                Return Convert.ToBase64String(cipher.IV.Concat(encrypted).ToArray())
            End Using
        End Function

        Public Shared Function Decrypt(ByVal Text As String) As String
            Dim data As Byte() = Convert.FromBase64String(Text)
            Using cipher As Aes = CreateCipher()
                cipher.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Function

        ''' <summary>
        ''' Decrypts connection details, such as "UserName=...|UserPWD=..." for an AD provider.
        ''' </summary>
        Public Shared Function DecConnection(ByVal Text As String) As String
            Return Decrypt(Text)
        End Function

    End Class

    ''' <summary>
    ''' One-way hash: base64 of the SHA-256 of the text.
    ''' </summary>
    Public Class Hash

        Public Function GetHash(ByVal Text As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(If(Text, ""))))
            End Using
        End Function

    End Class

End Namespace
