Imports System.Security.Cryptography

Namespace HelpersAutoprov

    ''' <summary>
    ''' The encoding shared by this server and the softphone, and the building of license files.
    ''' </summary>
    Public Class HelpersNinjaTools

        ''' <summary>
        ''' AES-256-CBC of the UTF-8 text, as Base64. The key is SHA-256 and the IV MD5 of the
        ''' session key (UTF-8), so both sides derive them from the session ID alone.
        ''' </summary>
        Public Shared Function EncryptString(text As String, sessionKey As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Using aes As Aes = CreateAes(sessionKey), encryptor = aes.CreateEncryptor()
                Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
                Return Convert.ToBase64String(encryptor.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        ''' <summary>Reverses EncryptString; "" for empty text or text that was not encrypted with this session key.</summary>
        Public Shared Function DecryptString(text As String, sessionKey As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Try
                Using aes As Aes = CreateAes(sessionKey), decryptor = aes.CreateDecryptor()
                    Dim data As Byte() = Convert.FromBase64String(text)
                    Return System.Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length))
                End Using
            Catch ex As FormatException
                Return ""
            Catch ex As CryptographicException
                Return ""
            End Try
        End Function

        Private Shared Function CreateAes(sessionKey As String) As Aes
            Dim keyBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(If(sessionKey, ""))
            Dim aes As Aes = Aes.Create()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            Using sha As SHA256 = SHA256.Create(), md5 As MD5 = MD5.Create()
                aes.Key = sha.ComputeHash(keyBytes)
                aes.IV = md5.ComputeHash(keyBytes)
            End Using
            Return aes
        End Function

        ''' <summary>
        ''' The license file: the template file's bytes followed by the parameter file text (UTF-8).
        ''' Nothing with the reason in [error] when the template cannot be read.
        ''' </summary>
        Public Shared Function GenerateKeyBuffer(ByRef [error] As String, flags As Integer, templatePath As String, parametersFile As String, password As String) As Byte()
            Try
                Dim template As Byte() = System.IO.File.ReadAllBytes(templatePath)
                Dim params As Byte() = System.Text.Encoding.UTF8.GetBytes(If(parametersFile, ""))
                Dim result(template.Length + params.Length - 1) As Byte
                System.Buffer.BlockCopy(template, 0, result, 0, template.Length)
                System.Buffer.BlockCopy(params, 0, result, template.Length, params.Length)
                Return result
            Catch ex As Exception
                [error] = ex.Message
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
