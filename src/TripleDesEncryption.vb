Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

' Triple-DES without the use of a KEY Container.
Public Class TripleDesEncryption

#Region "Class level declarations"
   ' You'll need two things. The KEY and the IV.
   Private lngSpeedbps As Long
   Private intPercent As Integer
   ' This is your IV value ("Initialization Vector")
   Private ReadOnly myb64IV As String = "54DYA3extuk="

   ' These are your KEY values. 
   ' Note: You will use the same KEY and IV to decrypt.
   Private ReadOnly myb64KEY As String = "<TRIPLE_DES_KEY_BASE64>"

   ' The base Provider (class level)
   Private ReadOnly objTripleDES As TripleDES

#End Region

#Region "Constructor"
   Public Sub New()
     ' The base TripleDES provider.
     ' -> Instantiate the base TripleDES provider (class level)
     ' -> Build our KEY array and IV array
     ' In order to decrypt back to an original value, both KEY and IV must be identical.
     objTripleDES = TripleDES.Create()
     objTripleDES.Key = System.Convert.FromBase64String(myb64KEY)
     objTripleDES.IV = System.Convert.FromBase64String(myb64IV)
   End Sub

#End Region

#Region "Private Methods"

   Private Function CalcBps(ByVal TimeElapsed As Long, ByVal StartSize As Long, ByVal EndSize As Long) As Long

     ' Calculates the speed of encrypting/decrypting
     Dim calc As Long
     calc = CLng((EndSize - StartSize) / (TimeElapsed / 10000000)) ' Calc bytes per second

     lngSpeedbps = calc

     Return calc

   End Function

#End Region

#Region "Public Methods"

   Public Sub DecryptFile(ByVal FileInPath As String, ByVal FileOutPath As String)
     ' Triple DES Decryption Method for files
     Dim fsIn As FileStream = Nothing
     Dim fsOut As FileStream = Nothing

     Try
       ' Create File Streams
       fsIn = New FileStream(FileInPath, FileMode.Open, FileAccess.Read)
       fsOut = New FileStream(FileOutPath, FileMode.Create, FileAccess.Write)

       ' Construct a CryptoStream (use of CREATEDECRYPTOR method)
       DecryptStream(fsIn, fsOut)

     Catch e As Exception
       Throw e
     Finally
       cUtilities.CloseFileStream(fsIn)
       cUtilities.CloseFileStream(fsOut)
     End Try

   End Sub

   Public Sub DecryptStream(ByVal fsIn As Stream, ByRef fsOut As Stream)
     ' Triple DES Decryption Method for streams
     Dim intLastPercent As Integer = 0
     Dim lngTmpPosition As Long = 0
     Dim lngTmpTime As Long = 0
     'Create a decryptor to perform the stream transform.
     ' -> DECRYPTOR uses the class-level defined KEY and IV values.

     Dim objDecryptor As ICryptoTransform = objTripleDES.CreateDecryptor()

     Dim myData(2048) As Byte
     Dim CryptoStr As CryptoStream = New CryptoStream(fsIn, objDecryptor, CryptoStreamMode.Read)

     fsIn.Position = 0
     Dim intReadLen As Integer = CryptoStr.Read(myData, 0, myData.Length)
     While (intReadLen > 0)
       fsOut.Write(myData, 0, intReadLen) 'Read from the secure file stream and write to the outstream
       Dim lngElapsed As Long = Now.Ticks - lngTmpTime
       If lngElapsed > 10000000 Then ' Update only once a second
         CalcBps(lngElapsed, lngTmpPosition, fsIn.Position)
         lngTmpPosition = fsIn.Position
         lngTmpTime = Now.Ticks
       End If
       intPercent = CInt(System.Math.Round((fsIn.Position / fsIn.Length * 100), 0))
       If intLastPercent <> intPercent Then
         intLastPercent = intPercent
       End If
       intReadLen = CryptoStr.Read(myData, 0, myData.Length)
     End While
     fsOut.Position = 0
     fsIn.Position = 0
     'Lastly, close the CryptoStream.
     cUtilities.CloseCryptoStream(CryptoStr)

   End Sub

   Public Sub EncryptFile(ByVal FileInPath As String, ByVal FileOutPath As String)
     ' Triple DES Encryption Method for files
     Dim fsIn As FileStream = Nothing
     Dim fsOut As FileStream = Nothing

     Try
       ' Create File Streams

       fsIn = New FileStream(FileInPath, FileMode.Open, FileAccess.Read)
       fsOut = New FileStream(FileOutPath, FileMode.Create, FileAccess.Write)

       ' Construct a CryptoStream (use of CREATEENCRYPTOR method)
       EncryptStream(fsIn, fsOut)
     Catch err As Exception
       Throw err
     Finally
       cUtilities.CloseFileStream(fsIn)
       cUtilities.CloseFileStream(fsOut)

     End Try

   End Sub

   Public Sub EncryptStream(ByVal fsIn As Stream, ByRef fsOut As Stream)
     ' Triple DES Encryption Method for streams
     Dim intLastPercent As Integer = 0
     Dim lngTmpPosition As Long = 0
     'Create an encryptor to perform the stream transform..
     ' -> ENCRYPTOR uses the class-level defined KEY and IV values.
     Dim objEncryptor As ICryptoTransform = objTripleDES.CreateEncryptor()

     Dim myData(2048) As Byte
     Dim CryptoStr As CryptoStream = New CryptoStream(fsOut, objEncryptor, CryptoStreamMode.Write)
     fsIn.Position = 0
     'Get the contents of the File to encrypt.
     ' With a CryptoStream ENCRYPTION is the Write to the output stream,
     ' with a CryptoStream DECRYPTION is the Read from the input stream.
     Dim intReadLen As Integer = fsIn.Read(myData, 0, myData.Length)
     Dim lngStartTime As Long = Now.Ticks
     While (intReadLen > 0)
       CryptoStr.Write(myData, 0, intReadLen)
       Dim lngtmp As Long = Now.Ticks - lngStartTime
       If lngtmp > 10000000 Then ' Update only once a second
         CalcBps(lngtmp, lngTmpPosition, fsIn.Position)
         lngTmpPosition = fsIn.Position
         lngStartTime = Now.Ticks
       End If
       intPercent = CInt(System.Math.Round((fsIn.Position / fsIn.Length * 100), 0))
       If intLastPercent <> intPercent Then
         intLastPercent = intPercent
       End If
       intReadLen = fsIn.Read(myData, 0, myData.Length)
     End While
     CryptoStr.FlushFinalBlock()
     fsOut.Position = 0
     fsIn.Position = 0
     cUtilities.CloseCryptoStream(CryptoStr)
   End Sub

   Public Function EncryptString(ByVal Data As String) As String
     Dim byResult() As Byte
     'Convert the string data into an array of bytes.
     Dim byData() As Byte = System.Text.Encoding.Default.GetBytes(Data)
     Dim objEncryptor As ICryptoTransform = objTripleDES.CreateEncryptor

     byResult = objEncryptor.TransformFinalBlock(byData, 0, byData.Length)

     Return Convert.ToBase64String(byResult)  'Base64 Encoding.

   End Function

#End Region

#Region "Properties"

   Public Property Percent() As Integer
     Get
       Return Me.intPercent
     End Get
     Set(ByVal Value As Integer)
       Me.intPercent = Value
     End Set
   End Property

   Public Property Speedbps() As Long
     Get
       Return Me.lngSpeedbps
     End Get
     Set(ByVal Value As Long)
       Me.lngSpeedbps = Value
     End Set
   End Property

#End Region

 End Class
