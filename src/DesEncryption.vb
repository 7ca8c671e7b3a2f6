Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class DesEncryption
	Private Shared m_bIVector As Byte() = New Byte() {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}


#Region "Byte Array Routines"

   Public Shared Function Encrypt(ByVal inputByteArray() As Byte, ByVal strEncrKey As String) As Byte()
     Dim cResult() As Byte = Nothing

     If inputByteArray IsNot Nothing AndAlso inputByteArray.Length > 0 Then
       Dim dEncrypt As DES = DES.Create
       Dim dCryptoStream As CryptoStream = Nothing
       Dim dMemoryStream As MemoryStream = Nothing
       Dim bITextAsByteArray() As Byte
       Dim byteTemp() As Byte

       Try
         byteTemp = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, m_bIVector.Length))

         dMemoryStream = New MemoryStream()
         dCryptoStream = New CryptoStream(dMemoryStream, dEncrypt.CreateEncryptor(byteTemp, m_bIVector), CryptoStreamMode.Write)
         dCryptoStream.Write(inputByteArray, 0, inputByteArray.Length)
         dCryptoStream.FlushFinalBlock()
         cResult = cUtilities.ConvertStringToByteArray(Convert.ToBase64String(dMemoryStream.ToArray()), cUtilities.EncodingFormat.eUTF8)
       Catch ex As Exception

       End Try

       dEncrypt.Clear()
       cUtilities.CloseCryptoStream(dCryptoStream)
       cUtilities.CloseMemoryStream(dMemoryStream)
     End If
     Return cResult
   End Function

#End Region

#Region "String Routines"
   Public Shared Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String
     Dim strResult As String = String.Empty

     If strText IsNot Nothing AndAlso strText.Length > 0 Then
       Dim dEncrypt As DES = DES.Create
       Dim dCryptoStream As CryptoStream = Nothing
       Dim dMemoryStream As MemoryStream = Nothing
       Dim bITextAsByteArray() As Byte
       Dim byteTemp() As Byte
       Try
         byteTemp = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, m_bIVector.Length))
         bITextAsByteArray = System.Text.Encoding.UTF8.GetBytes(strText)

         dMemoryStream = New MemoryStream()
         dCryptoStream = New CryptoStream(dMemoryStream, dEncrypt.CreateEncryptor(byteTemp, m_bIVector), CryptoStreamMode.Write)
         dCryptoStream.Write(bITextAsByteArray, 0, bITextAsByteArray.Length)
         dCryptoStream.FlushFinalBlock()
         strResult = Convert.ToBase64String(dMemoryStream.ToArray())
       Catch err As Exception
         strResult = err.Message
       End Try
       dEncrypt.Clear()
       cUtilities.CloseCryptoStream(dCryptoStream)
       cUtilities.CloseMemoryStream(dMemoryStream)
     End If
     Return strResult
   End Function

   Public Shared Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String
     Dim strResult As String = String.Empty

     If strText IsNot Nothing AndAlso strText.Length > 0 Then
       Dim byteTemp() As Byte
       Dim byteDeCrypted() As Byte
       Dim bInputByteArray() As Byte
       Dim strOut As Stream
       Dim utf8encoder As UTF8Encoding = New UTF8Encoding()

       Dim dEncrypt As DES = DES.Create
       Dim dCryptoStream As CryptoStream = Nothing
       Dim dMemoryStream As MemoryStream = Nothing

       Try

         byteTemp = utf8encoder.GetBytes(Left(sDecrKey, m_bIVector.Length))

         bInputByteArray = Convert.FromBase64String(strText)

         dMemoryStream = New MemoryStream()
         dCryptoStream = New CryptoStream(dMemoryStream, dEncrypt.CreateDecryptor(byteTemp, m_bIVector), CryptoStreamMode.Write)
         dCryptoStream.Write(bInputByteArray, 0, bInputByteArray.Length)
         dCryptoStream.FlushFinalBlock()
         strResult = Encoding.UTF8.GetString(dMemoryStream.ToArray, 0, dMemoryStream.ToArray.Length)
       Catch err As Exception
         strResult = err.Message
       End Try
       dEncrypt.Clear()
       cUtilities.CloseCryptoStream(dCryptoStream)
       cUtilities.CloseMemoryStream(dMemoryStream)
     End If
     Return strResult
   End Function


#End Region


 End Class
