''' <summary>
''' AES in CBC mode with PKCS7 padding, for short settings text stored as Base64, such as the mail
''' user and password in EmailSettings.txt. The 256-bit key is the SHA-256 of the key text and
''' the IV is the MD5 of the same text, both over its UTF-8 bytes.
''' </summary>
Public Class AesEncryption

    Private Const KEY_TEXT As String = "YOUR_KEY"

    Private ReadOnly m_arrKey As Byte()
    Private ReadOnly m_arrIV As Byte()

    Public Sub New()
        Dim arrKeyText As Byte() = System.Text.Encoding.UTF8.GetBytes(KEY_TEXT)
        Using objSha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            m_arrKey = objSha.ComputeHash(arrKeyText)
        End Using
        Using objMd5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            m_arrIV = objMd5.ComputeHash(arrKeyText)
        End Using
    End Sub

    ''' <summary>
    ''' Nothing, empty text, text that is not Base64 or that does not decrypt gives an empty
    ''' string.
    ''' </summary>
    Public Function Decrypt(ByVal szText As String) As String
        Dim szResult As String = String.Empty

        If szText IsNot Nothing AndAlso szText.Length > 0 Then
            Try
                Dim arrInput As Byte() = Convert.FromBase64String(szText)
                Using objAes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                    Using objDecryptor As System.Security.Cryptography.ICryptoTransform = objAes.CreateDecryptor(m_arrKey, m_arrIV)
                        Dim arrOutput As Byte() = objDecryptor.TransformFinalBlock(arrInput, 0, arrInput.Length)
                        szResult = System.Text.Encoding.UTF8.GetString(arrOutput)
                    End Using
                End Using
            Catch ex As Exception
                szResult = String.Empty
            End Try
        End If

        Return szResult
    End Function

End Class
