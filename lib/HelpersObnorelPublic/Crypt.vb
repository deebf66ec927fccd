Namespace HelpersObnorelPublic.Crypt

    ''' <summary>
    ''' AES (PKCS7 padding) with key and IV given as text, turned into bytes by the given encoding and
    ''' cut or filled with zero bytes to the key size and the block size (no text counts as empty).
    ''' </summary>
    Public Class AES
        Private pKey As Byte()
        Private pIV As Byte()
        Private ReadOnly pKeySize As Integer
        Private ReadOnly pMode As System.Security.Cryptography.CipherMode
        Private ReadOnly pEncoding As System.Text.Encoding

        Public Sub New(key As String, iv As String, keySize As Integer, mode As System.Security.Cryptography.CipherMode, encoding As System.Text.Encoding)
            pKey = encoding.GetBytes(If(key, ""))
            pIV = encoding.GetBytes(If(iv, ""))
            ReDim Preserve pKey(keySize \ 8 - 1)
            ReDim Preserve pIV(15)
            pKeySize = keySize
            pMode = mode
            pEncoding = encoding
        End Sub

        Private Function CreateAlgorithm() As System.Security.Cryptography.Aes
            Dim algorithm As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            algorithm.KeySize = pKeySize
            algorithm.Mode = pMode
            algorithm.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            algorithm.Key = pKey
            algorithm.IV = pIV
            Return algorithm
        End Function

        Public Function EncryptData(data As Byte()) As Byte()
            Using algorithm = CreateAlgorithm(), transform = algorithm.CreateEncryptor()
                Return transform.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Function

        Public Function DecryptData(data As Byte()) As Byte()
            Using algorithm = CreateAlgorithm(), transform = algorithm.CreateDecryptor()
                Return transform.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Function

        ''' <summary>The text encrypted, as Base64.</summary>
        Public Function EncryptData(text As String) As String
            Return Convert.ToBase64String(EncryptData(pEncoding.GetBytes(text)))
        End Function

        ''' <summary>The Base64 text decrypted.</summary>
        Public Function DecryptData(base64 As String) As String
            Return pEncoding.GetString(DecryptData(Convert.FromBase64String(base64)))
        End Function
    End Class

    Public NotInheritable Class SHA
        Public Enum SHALength
            SHA256
        End Enum

        ''' <summary>The hash of the UTF-8 text as lower-case hex.</summary>
        Public Shared Function GenerateSHAString(text As String, length As SHALength) As String
            Using algorithm = System.Security.Cryptography.SHA256.Create()
                Return ToHex(algorithm.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text)))
            End Using
        End Function

        Friend Shared Function ToHex(hash As Byte()) As String
            Dim result As New System.Text.StringBuilder(hash.Length * 2)
            For Each b As Byte In hash
                result.Append(b.ToString("x2"))
            Next
            Return result.ToString
        End Function
    End Class

    Public NotInheritable Class MD5
        Public Enum MD5Format
            ''' <summary>Lower-case hex, 32 characters.</summary>
            hex3
        End Enum

        ''' <summary>The MD5 hash of the UTF-8 text in the given format.</summary>
        Public Shared Function MD5Hash(text As String, format As MD5Format) As String
            Using algorithm = System.Security.Cryptography.MD5.Create()
                Return SHA.ToHex(algorithm.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text)))
            End Using
        End Function
    End Class

End Namespace
