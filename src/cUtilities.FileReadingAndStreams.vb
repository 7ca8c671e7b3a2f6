' Shared helpers on cUtilities for reading and creating files, pulling values out of XML nodes,
' GZip compression, closing streams, reading and setting monitor brightness over WMI, loading mail
' settings, drawing onto a Graphics surface and replacing brace placeholders in text. The open
' helpers try up to five times with a 300 ms pause after each failure and return Nothing rather
' than throwing. The read helpers pair them with CloseFileStream or CloseStreamReader. The close
' helpers take the stream ByRef and set the caller's variable to Nothing. Many methods catch
' exceptions and fall back to an empty string, Nothing, zero or the default DateTime. The drawing
' helpers advance a ByRef Y position so that consecutive calls stack downwards.
Imports System.IO
Imports System.Xml
Imports System.Management
Imports Newtonsoft.Json

Partial Public Class cUtilities

	''' <summary>
	''' Returns Nothing when FileExists is false or all five attempts fail; a failed attempt always
	''' sleeps 300 ms, so a locked file blocks the caller for about 1.5 s before Nothing comes back.
	''' </summary>
	Public Shared Function OpenFileStream(ByVal szFileName As String) As FileStream

		Dim fs As FileStream = Nothing

		If FileExists(szFileName) = True Then

			For i = 1 To 5
				Try
					' The file is opened for reading only, so a read-only file can be opened.
					fs = New FileStream(szFileName, FileMode.Open, FileAccess.Read)
				Catch ex As Exception
					fs = Nothing
				End Try

				If fs IsNot Nothing Then
					Exit For
				End If

				Threading.Thread.Sleep(300)

			Next

		End If

		Return fs

	End Function


	''' <summary>
	''' Expects text shaped like Y-M-DTh:m:s with an optional "Z"; the time zone is otherwise
	''' ignored. Input without exactly one "T" leaves every part at 0. A numeric offset such as
	''' "+01:00" splits the time into four pieces, so the time parts stay 0.
	''' </summary>
	Public Shared Function DecodeXMLDate2(ByVal szDate As String) As DateTime

		Dim dtx As DateTime

		Dim arrd() As String
		Dim arrt() As String

		Dim arr() As String

		Dim iYear As Integer
		Dim iMonth As Integer
		Dim iDay As Integer

		Dim iHr As Integer
		Dim iMin As Integer
		Dim iSec As Integer

		arr = szDate.Split("T")

		If arr.Length = 2 Then

			Dim szDateValues As String
			Dim szTimeValues As String

			szDateValues = arr(0)
			szTimeValues = arr(1)

			arrd = szDateValues.Split("-")
			arrt = szTimeValues.Split(":")

			If arrd.Length = 3 Then

				Try
					' Implicit string-to-Integer conversion; non-numeric text throws and is
					' replaced by 0, which later makes the DateTime constructor fail.
					iYear = arrd(0)
				Catch ex As Exception
					iYear = 0
				End Try

				Try
					iMonth = arrd(1)
				Catch ex As Exception
					iMonth = 0
				End Try

				Try
					iDay = arrd(2)
				Catch ex As Exception
					iDay = 0
				End Try

			End If

			If arrt.Length = 3 Then

				iHr = StringToInt(arrt(0))
				iMin = StringToInt(arrt(1))
				Dim szSec As String = arrt(2)
				If szSec IsNot Nothing Then
					szSec = szSec.Replace("Z", "")
				End If
				iSec = StringToInt(szSec)

			End If

		End If

		' A zero or out-of-range part makes the constructor throw; dtx then keeps its default
		' value, which is also what callers get for unparseable input.
		Try
			dtx = New DateTime(iYear, iMonth, iDay, iHr, iMin, iSec)
		Catch ex As Exception

		End Try

		Return dtx

	End Function

	''' <summary>
	''' Reads the whole file in one Read call into an array sized from the stream length; a
	''' zero-length file gives an empty array, and an unopenable file gives Nothing.
	''' </summary>
	Public Shared Function ReadBytesFromFile(ByVal szFileName As String) As Byte()
		Dim fs As FileStream
		Dim arrBytes() As Byte
		fs = OpenFileStream(szFileName)
		arrBytes = Nothing
		If fs IsNot Nothing Then
			Try
				ReDim arrBytes(fs.Length - 1)
				fs.Read(arrBytes, 0, fs.Length)
			Catch ex As Exception
				arrBytes = Nothing
			End Try
		End If
		CloseFileStream(fs)

		Return arrBytes

	End Function

	''' <summary>
	''' An empty mask lists every subdirectory. A Nothing mask throws on .Length, as does a missing
	''' or inaccessible folder, and every such exception is caught, so Nothing comes back.
	''' </summary>
	Public Shared Function GetDirectories(ByVal szFolder As String, ByVal szMask As String) As String()

		GetDirectories = Nothing

		Try
			If szMask.Length > 0 Then
				GetDirectories = System.IO.Directory.GetDirectories(szFolder, szMask)
			Else
				GetDirectories = System.IO.Directory.GetDirectories(szFolder)
			End If
		Catch ex As Exception

		End Try

	End Function

	''' <summary>
	''' Text is decoded with Encoding.Default through the one-argument OpenFileStreamReader; a
	''' missing or unopenable file yields an empty string.
	''' </summary>
	Public Shared Function ReadFile(ByVal szFileName As String) As String

		Dim szx As String = String.Empty
		Dim sr As StreamReader

		If FileExists(szFileName) Then

			sr = OpenFileStreamReader(szFileName)

			If sr IsNot Nothing Then

				szx = sr.ReadToEnd()

			End If

			CloseStreamReader(sr)

		End If

		Return szx

	End Function

	''' <summary>
	''' Returns only the first line. For an existing but empty file ReadLine returns Nothing, so the
	''' result can be Nothing rather than empty.
	''' </summary>
	Public Shared Function ReadFileLine(ByVal szFileName As String) As String

		Dim szx As String = String.Empty
		Dim sr As StreamReader

		If FileExists(szFileName) Then

			sr = OpenFileStreamReader(szFileName)

			If sr IsNot Nothing Then

				szx = sr.ReadLine

			End If

			CloseStreamReader(sr)

		End If

		Return szx

	End Function

	''' <summary>
	''' Empty lines are dropped here, unlike FileToArray, which keeps them.
	''' </summary>
	Public Shared Function ReadFileLines(ByVal szFileName As String) As ArrayList

		Dim arr As New ArrayList
		Dim sr As StreamReader

		If FileExists(szFileName) Then

			sr = OpenFileStreamReader(szFileName)

			If sr IsNot Nothing Then

				Dim szLine As String
				szLine = sr.ReadLine

				Do While szLine IsNot Nothing
					If szLine.Length > 0 Then
						arr.Add(szLine)
					End If
					szLine = sr.ReadLine

				Loop


			End If

			CloseStreamReader(sr)

		End If

		Return arr

	End Function

	''' <summary>
	''' Same five-try, 300 ms retry pattern as OpenFileStream, always decoding with
	''' Encoding.Default.
	''' </summary>
	Public Shared Function OpenFileStreamReader(ByVal szFileName As String) As StreamReader

		Dim sr As StreamReader = Nothing

		If FileExists(szFileName) Then

			For i = 1 To 5

				Try
					sr = New StreamReader(szFileName, System.Text.Encoding.Default)
				Catch ex As Exception
					sr = Nothing
				End Try

				If sr IsNot Nothing Then
					Exit For
				End If

				Threading.Thread.Sleep(300)

			Next

		End If

		Return sr

	End Function


	''' <summary>
	''' A Nothing encoding falls back to StreamReader's own default, which is UTF-8 with
	''' byte-order-mark detection, instead of Encoding.Default.
	''' </summary>
	Public Shared Function OpenFileStreamReader(ByVal szFileName As String, ByVal objEncoding As System.Text.Encoding) As StreamReader

		Dim sr As StreamReader = Nothing

		If FileExists(szFileName) Then

			For i = 1 To 5

				Try
					If objEncoding Is Nothing Then
						sr = New StreamReader(szFileName)
					Else
						sr = New StreamReader(szFileName, objEncoding)
					End If

				Catch ex As Exception
					sr = Nothing
				End Try

				If sr IsNot Nothing Then
					Exit For
				End If

				Threading.Thread.Sleep(300)

			Next

		End If

		Return sr


	End Function

	Public Shared Function GetFileNameWithoutExt(ByVal szFileName As String) As String

		Dim szOut As String = String.Empty

		Try
			szOut = Path.GetFileNameWithoutExtension(szFileName)
		Catch ex As Exception
			szOut = String.Empty
		End Try

		Return szOut

	End Function

	''' <summary>
	''' Looks only at the last five characters of the file name, so extensions of up to four
	''' characters are found. Example "report.pdf": Mid from 6 gives "t.pdf", the dot is at index 1,
	''' Mid from 3 gives "pdf", returned as "PDF". Names of four characters or fewer, or with no dot
	''' in the last five, come back as the whole file name, not upper-cased.
	''' </summary>
	Public Shared Function GetFilesExtension(ByVal szFileName As String) As String

		Dim szExt As String = String.Empty

		Try
			szExt = Path.GetFileName(szFileName)
		Catch ex As Exception
			szExt = String.Empty
		End Try

		If szExt.Length > 4 Then
			Dim szTypeSection As String

			szTypeSection = Mid(szExt, szExt.Length - 4)
			Dim iPos As Integer = szTypeSection.IndexOf(".")
			If iPos > -1 Then

				szExt = Mid(szTypeSection, iPos + 2)
				szExt = szExt.ToUpper()

			End If

		End If

		Return szExt

	End Function

	Public Shared Function GetFileName(ByVal szFileName As String) As String

		Dim szOut As String = String.Empty

		Try
			szOut = Path.GetFileName(szFileName)
		Catch ex As Exception
			szOut = String.Empty
		End Try

		Return szOut

	End Function

	''' <summary>
	''' Any existing file is deleted first, then it is recreated write-only with the same five-try
	''' retry; Nothing means every attempt failed.
	''' </summary>
	Public Shared Function CreateFileStream(ByVal szFileName As String) As FileStream

		Dim fs As FileStream = Nothing

		cUtilities.DeleteFile(szFileName)

		For i = 1 To 5

			Try
				fs = New FileStream(szFileName, FileMode.Create, FileAccess.Write)
			Catch ex As Exception
				fs = Nothing
			End Try

			If fs IsNot Nothing Then
				Exit For
			End If

			Threading.Thread.Sleep(300)

		Next

		Return fs

	End Function

	''' <summary>
	''' objNode(szField) is XmlNode's indexer for the first child element with that name. A missing
	''' child gives an empty string, and a Nothing node throws inside the Try, which also gives an
	''' empty string.
	''' </summary>
	Public Shared Function GetNodeString(ByVal objNode As XmlNode, ByVal szField As String) As String

		Dim szOut As String = String.Empty

		Try
			If objNode(szField) IsNot Nothing Then
				szOut = objNode(szField).InnerText
			End If
		Catch ex As Exception
			szOut = String.Empty
		End Try

		Return szOut

	End Function

	''' <summary>
	''' A missing or empty field returns the default DateTime (year 1); callers can pass the result
	''' through FixDate to clamp it.
	''' </summary>
	Public Shared Function GetNodeDate(ByVal objNode As XmlNode, ByVal szField As String) As DateTime

		Dim szDate As String = GetNodeString(objNode, szField)
		Dim dtx As DateTime
		If szDate.Length > 0 Then
			dtx = DecodeXMLDate2(szDate)
		End If

		Return dtx

	End Function

	''' <summary>
	''' Any year before 1900, including the default DateTime, becomes January 1, 1900.
	''' </summary>
	Public Shared Function FixDate(ByVal dtDate As DateTime) As DateTime

		Dim dtOut As DateTime = dtDate

		If dtOut.Year < 1900 Then
			dtOut = New DateTime(1900, 1, 1)
		End If

		Return dtOut

	End Function

	''' <summary>
	''' InnerText is converted implicitly to Long; non-numeric or overflowing text returns 0, the
	''' same as a missing field.
	''' </summary>
	Public Shared Function GetNodeVal(ByVal objNode As XmlNode, ByVal szField As String) As Long

		Dim lOut As Long = 0

		Try
			If objNode(szField) IsNot Nothing Then
				lOut = objNode(szField).InnerText
			End If
		Catch ex As Exception
			lOut = 0
		End Try

		Return lOut

	End Function

	''' <summary>
	''' The size comes from a StreamReader's BaseStream.Length. Returns True whenever nothing is
	''' deleted: the file is missing or unopenable, or its size is at or below lBytes. Otherwise it
	''' returns DeleteFile's result.
	''' </summary>
	Public Shared Function DeleteIfFileLargerThan(ByVal szFile As String, ByVal lBytes As Long) As Boolean

		Dim bDel As Boolean = False

		Dim bFileExists As Boolean = False
		Try
			bFileExists = FileExists(szFile)
		Catch ex As Exception
			bFileExists = False
		End Try

		If bFileExists = True Then
			Dim fs As StreamReader
			fs = OpenFileStreamReader(szFile)
			If fs IsNot Nothing Then
				If fs.BaseStream.Length > lBytes Then
					bDel = True
				End If
				CloseStreamReader(fs)
			End If
		End If

		If bDel = True Then
			Return DeleteFile(szFile)

		Else
			Return True
		End If

	End Function

	''' <summary>
	''' A Bitmap loaded from a stream depends on that stream, so the pixels are copied into a new
	''' Bitmap before the MemoryStream is closed. The resolution is copied explicitly to keep the
	''' source DPI. Invalid image bytes return Nothing.
	''' </summary>
	Public Shared Function BitMapFromByteArray(ByVal arrBytes() As Byte) As System.Drawing.Bitmap

		Dim objImage As Drawing.Bitmap = Nothing

		Dim ms As MemoryStream = New MemoryStream(arrBytes)

		Try
			Using objTemp As New Drawing.Bitmap(ms)
				objImage = New Drawing.Bitmap(objTemp)
				objImage.SetResolution(objTemp.HorizontalResolution, objTemp.VerticalResolution)
			End Using
		Catch ex As Exception

		End Try

		ms.Close()
		ms.Dispose()
		ms = Nothing

		Return objImage

	End Function

	''' <summary>
	''' leaveOpen is True so the MemoryStream survives the GZipStream's disposal. Disposing the
	''' GZipStream writes the final compressed block, so ToArray must come after the inner Using
	''' ends.
	''' </summary>
	Public Shared Function Compress(ByVal buffer() As Byte) As Byte()
		Using msBufferAfterWrite As New System.IO.MemoryStream()
			Using g As New System.IO.Compression.GZipStream(msBufferAfterWrite, System.IO.Compression.CompressionMode.Compress, True)
				g.Write(buffer, 0, buffer.Length)
			End Using
			Return msBufferAfterWrite.ToArray()
		End Using
	End Function


	''' <summary>
	''' Reads the decompressed data one byte at a time until ReadByte returns -1. Invalid GZip data
	''' is not caught here, so its exception reaches the caller.
	''' </summary>
	Public Shared Function Decompress(ByVal arrCompressedBytes() As Byte) As Byte()

		Dim readBuffer(1024 - 1) As Byte
		Dim arr As New System.Collections.Generic.List(Of Byte)

		Using msCompressed = New IO.MemoryStream(arrCompressedBytes)

			Using g As New System.IO.Compression.GZipStream(msCompressed, System.IO.Compression.CompressionMode.Decompress, True)
				Dim b As Integer = g.ReadByte
				Do While b <> -1
					arr.Add(CByte(b))
					b = g.ReadByte
				Loop
			End Using

		End Using

		Return arr.ToArray

	End Function

	''' <summary>
	''' Close flushes buffered text, so a failure there is reported as False; Dispose is still
	''' attempted. A Nothing writer returns True.
	''' </summary>
	Public Shared Function CloseStreamWriter(ByRef fs As StreamWriter) As Boolean

		Dim bSuccess As Boolean = True

		If fs IsNot Nothing Then

			Try
				fs.Close()
			Catch ex As Exception
				bSuccess = False
			End Try

			Try
				fs.Dispose()
			Catch ex As Exception

			End Try

			fs = Nothing

		End If

		Return bSuccess

	End Function

	''' <summary>
	''' szError is cleared first so that the caller never sees text from an earlier call when the
	''' close succeeds.
	''' </summary>
	Public Shared Function CloseStreamWriter(ByRef fs As StreamWriter, ByRef szError As String) As Boolean

		szError = String.Empty
		Dim bSuccess As Boolean = True

		If fs IsNot Nothing Then

			Try
				fs.Close()
			Catch ex As Exception
				szError = ex.Message
				bSuccess = False
			End Try

			Try
				fs.Dispose()
			Catch ex As Exception

			End Try

			fs = Nothing

		End If

		Return bSuccess

	End Function

	''' <summary>
	''' Errors while closing the response are ignored, and the caller's reference is cleared either
	''' way.
	''' </summary>
	Public Shared Sub CloseHTTPWebResponse(ByRef objResp As Net.HttpWebResponse)

		If objResp IsNot Nothing Then
			Try
				objResp.Close()
			Catch ex As Exception

			End Try
			objResp = Nothing
		End If

	End Sub

	''' <summary>
	''' Close and Dispose errors are both swallowed, and the caller's variable is always set to
	''' Nothing.
	''' </summary>
	Public Shared Sub CloseStream(ByRef fs As Stream)

		If fs IsNot Nothing Then

			Try
				fs.Close()
			Catch ex As Exception

			End Try

			Try
				fs.Dispose()
			Catch ex As Exception

			End Try

			fs = Nothing

		End If

	End Sub

	''' <summary>
	''' Keeps empty lines. szLine starts as an empty string only so that the loop is entered; the
	''' Nothing check stops the final end-of-file read from being added.
	''' </summary>
	Public Shared Function FileToArray(ByVal szFileName As String) As ArrayList

		Dim arr As New ArrayList

		If FileExists(szFileName) = True Then

			Dim fs As StreamReader

			fs = OpenFileStreamReader(szFileName)

			If fs IsNot Nothing Then

				Dim szLine As String = String.Empty
				Do While szLine IsNot Nothing
					szLine = fs.ReadLine
					If szLine IsNot Nothing Then arr.Add(szLine)
				Loop
			End If

			CloseStreamReader(fs)

		End If

		Return arr

	End Function

	''' <summary>
	''' Unlike ReadBytesFromFile, an empty file returns Nothing here. An exception during Read is
	''' swallowed and leaves the array as it stands.
	''' </summary>
	Public Shared Function FileToBytes(ByVal szFileName As String) As Byte()

		Dim arrBytes() As Byte = Nothing

		If FileExists(szFileName) = True Then

			Dim fs As FileStream
			fs = OpenFileStream(szFileName)

			If fs IsNot Nothing Then

				Dim iLength As Integer
				iLength = fs.Length

				If iLength > 0 Then

					ReDim arrBytes(iLength - 1)

					Try
						fs.Read(arrBytes, 0, iLength)
					Catch ex As Exception

					End Try

				End If

			End If

			CloseFileStream(fs)

		End If

		Return arrBytes

	End Function


	''' <summary>
	''' Close and Dispose errors are swallowed, and the caller's variable is set to Nothing so that
	''' a second call does nothing.
	''' </summary>
	Public Shared Sub CloseStreamReader(ByRef fs As StreamReader)

		If fs IsNot Nothing Then

			Try
				fs.Close()
			Catch ex As Exception

			End Try

			Try
				fs.Dispose()
			Catch ex As Exception

			End Try

			fs = Nothing

		End If

	End Sub

	''' <summary>
	''' WmiSetBrightness takes a timeout (here 1) and a brightness value, and only the first monitor
	''' instance is changed. Only ManagementException is caught.
	''' </summary>
	Public Shared Sub SetBrightness(ByVal iLevel As Integer)
		Try

			Dim ciScope As ManagementScope
			Dim moca As ManagementClass
			Dim moc As ManagementObjectCollection

			ciScope = New ManagementScope("\\.\root\wmi")

			moca = New ManagementClass("WmiMonitorBrightnessMethods")
			moca.Scope = ciScope

			moc = moca.GetInstances()

			For Each mo As ManagementObject In moc

				mo.InvokeMethod("WmiSetBrightness", New Object() {CType(1, UInt64), CType(iLevel, Byte)})

				Exit For
			Next

			moc.Dispose()
			moc = Nothing

			moca.Dispose()
			moca = Nothing

		Catch ex As ManagementException

		End Try
	End Sub

	''' <summary>
	''' Each property is read in its own Try so that one failure does not stop the others; m_szError
	''' keeps only the last message. With several monitors, later instances overwrite earlier
	''' values. With none, the returned object stays at its defaults.
	''' </summary>
	Public Shared Function MonitorBrightnessLevel() As cMonitorBrightnessLevel

		Dim objBR As New cMonitorBrightnessLevel

		Dim objMOS As ManagementObjectSearcher = Nothing

		Try
			objMOS = New ManagementObjectSearcher("root\WMI", "Select * From WmiMonitorBrightness")
		Catch ex As Exception
			objBR.m_bError = True
			objBR.m_szError = ex.Message
			objMOS = Nothing
		End Try

		If objMOS IsNot Nothing Then

			Try
				For Each objMO As ManagementObject In objMOS.Get

					Try
						objBR.m_szActive = objMO.GetPropertyValue("Active").ToString
					Catch ex As Exception
						objBR.m_bError = True
						objBR.m_szError = ex.Message
					End Try

					Try
						objBR.m_iCurrentBrightNess = CInt(objMO.GetPropertyValue("CurrentBrightness"))
					Catch ex As Exception
						objBR.m_bError = True
						objBR.m_szError = ex.Message
					End Try

					Try
						objBR.m_szInstanceName = CStr(objMO.GetPropertyValue("InstanceName"))
					Catch ex As Exception
						objBR.m_bError = True
						objBR.m_szError = ex.Message
					End Try

					Try
						objBR.m_iLevel = CType(objMO.GetPropertyValue("Level"), Byte())
					Catch ex As Exception
						objBR.m_bError = True
						objBR.m_szError = ex.Message
					End Try

					Try
						objBR.m_iLevels = CInt(objMO.GetPropertyValue("Levels"))
					Catch ex As Exception
						objBR.m_bError = True
						objBR.m_szError = ex.Message
					End Try

				Next

			Catch ex As Exception
				objBR.m_bError = True
				objBR.m_szError = ex.Message
			End Try

			objMOS.Dispose()
			objMOS = Nothing

		End If


		Return objBR

	End Function

	''' <summary>
	''' Returns -1 when the file cannot be opened; otherwise it returns the length in bytes.
	''' </summary>
	Public Shared Function Filesize(ByVal szFile As String) As Long

		Dim fs As System.IO.FileStream = cUtilities.OpenFileStream(szFile)
		Dim l As Long = -1
		If fs IsNot Nothing Then
			l = fs.Length
			cUtilities.CloseFileStream(fs)
		End If
		Return l

	End Function

	''' <summary>
	''' A bound whose year is 1900 or earlier counts as unset, and both bounds are inclusive. This
	''' means a date clamped by FixDate to January 1, 1900 disables that bound, as does the default
	''' DateTime.
	''' </summary>
	Public Shared Function CheckDateRange(ByVal dtDate As DateTime, ByVal dtStartDate As DateTime, ByVal dtEndDate As DateTime) As Boolean

		Dim bOkStart As Boolean = False
		Dim bOkEnd As Boolean = False
		If dtStartDate.Year > 1900 Then
			If dtDate >= dtStartDate Then
				bOkStart = True
			End If
		Else
			bOkStart = True
		End If

		If dtEndDate.Year > 1900 Then
			If dtDate <= dtEndDate Then
				bOkEnd = True
			End If
		Else
			bOkEnd = True
		End If

		If bOkStart = True And bOkEnd = True Then
			Return True
		Else
			Return False
		End If

	End Function

	''' <summary>
	''' Returns everything after the first "="; for "HOST=a=b" it returns "a=b". Without an "=", the
	''' result is empty.
	''' </summary>
	Private Shared Function GetVal(ByVal szVal As String) As String

		Dim szx As String = String.Empty
		Dim bStart As Boolean = Nothing
		If szVal IsNot Nothing AndAlso szVal.Length > 0 Then
			For i = 0 To szVal.Length - 1
				If bStart = True Then
					szx += szVal(i)
				End If
				If szVal(i) = "=" Then
					bStart = True
				End If
			Next
		End If

		Return szx

	End Function

	''' <summary>
	''' szAppPath is joined directly to the file name, so it must already end with a path separator.
	''' A key seen twice keeps its last value. m_bRead becomes True once the file opens, even if no
	''' keys are found.
	''' </summary>
	Public Shared Function ReadSettingsFile(ByVal szAppPath As String) As cMailSettings

		Dim objms As New cMailSettings
		objms.m_bRead = False
		objms.m_szFrom = String.Empty
		objms.m_szHost = String.Empty
		objms.m_szPass = String.Empty
		objms.m_szTo = String.Empty
		objms.m_szUser = String.Empty

		If szAppPath IsNot Nothing Then

			Dim szFileName As String = szAppPath + "EmailSettings.txt"

			If FileExists(szFileName) = True Then

				Dim aes As New AesEncryption

				Dim fs As StreamReader
				fs = OpenFileStreamReader(szFileName)
				If fs IsNot Nothing Then

					objms.m_bRead = True

					Dim szLine As String = String.Empty
					Do While szLine IsNot Nothing
						szLine = fs.ReadLine

						If szLine IsNot Nothing Then


							If szLine.StartsWith("FROM=") Then
								objms.m_szFrom = GetVal(szLine)
							End If


							If szLine.StartsWith("TO=") Then
								objms.m_szTo = GetVal(szLine)
							End If

							If szLine.StartsWith("HOST=") Then
								objms.m_szHost = GetVal(szLine)
							End If

							If szLine.StartsWith("USER=") Then
								' USER and PASS values are stored encrypted in the file and
								' decrypted with AesEncryption, which needs no key arguments here.
								objms.m_szUser = aes.Decrypt(GetVal(szLine))
							End If

							If szLine.StartsWith("PASS=") Then
								objms.m_szPass = aes.Decrypt(GetVal(szLine))
							End If

							If szLine.StartsWith("PORT=") Then
								Try
									' Implicit conversion to the port number; non-numeric text
									' leaves m_iPort at its previous value.
									objms.m_iPort = GetVal(szLine)
								Catch ex As Exception

								End Try


							End If

							If szLine.StartsWith("SSL=") Then
								If GetVal(szLine).ToLower = "true" Then
									objms.m_bSSL = True
								Else
									objms.m_bSSL = False
								End If

							End If


						End If

					Loop

					CloseStreamReader(fs)

				End If

			End If

		End If

		Return objms

	End Function

	''' <summary>
	''' Aligns the image within a column iMaxWith wide that starts at ixPos. Example for Center:
	''' ixPos 10, iMaxWith 200, image width 50 gives a centre of 110 and a start of 110 - 25 = 85.
	''' iYpos then moves down by the image height plus 2.
	''' </summary>
	Public Shared Sub OutPutImage(ByVal e As Graphics, ByVal objImage As System.Drawing.Image, ByVal eJustify As System.Drawing.StringAlignment, ByVal iMaxWith As Integer, ByVal ixPos As Integer, ByRef iYpos As Integer)

		If e Is Nothing = False Then
			If objImage IsNot Nothing Then

				Dim rect As Rectangle
				rect = New Rectangle
				rect.X = ixPos
				rect.Y = iYpos
				rect.Width = iMaxWith
				rect.Height = objImage.Height

				Select Case eJustify
					Case StringAlignment.Near
						e.DrawImage(objImage, ixPos, iYpos)
					Case StringAlignment.Far
						Dim iXP As Integer
						iXP = rect.X + rect.Width - objImage.Width
						e.DrawImage(objImage, iXP, iYpos)
					Case StringAlignment.Center
						Dim iCentre As Integer
						Dim iHC As Integer
						Dim iStartPos As Integer
						' "/" produces a Double that is rounded when stored in an Integer, so an
						' odd width such as 101 gives 50 by banker's rounding.
						iCentre = rect.X + (rect.Width / 2)
						iHC = (objImage.Width / 2)
						iStartPos = iCentre - iHC
						e.DrawImage(objImage, iStartPos, iYpos)

				End Select

				iYpos += objImage.Height + 2

			End If
		End If

	End Sub

	''' <summary>
	''' Centres a horizontal line in the span from 0 to iMaxWith; there is no X offset. Example:
	''' iMaxWith 200 and iLineWidth 80 give a centre of 100 and a line from 60 to 140. iYpos then
	''' advances by the thickness plus 1.
	''' </summary>
	Public Shared Sub OutPutLine(ByVal e As Graphics, ByVal objColor As Color, ByVal iLineWidth As Integer, ByVal iLineThick As Integer, ByVal iMaxWith As Integer, ByRef iYpos As Integer)

		If e Is Nothing = False Then

			Dim p As New Pen(objColor)
			p.Width = iLineThick

			Dim iCenter As Integer
			Dim iHalfLine As Integer
			Dim iLeft As Integer
			Dim iYTop As Integer
			Dim iRight As Integer
			Dim iYBottom As Integer

			iCenter = (iMaxWith / 2)
			iHalfLine = iLineWidth / 2
			iLeft = iCenter - (iHalfLine)
			iYTop = iYpos
			iYBottom = iYpos
			iRight = iLeft + iLineWidth

			e.DrawLine(p, iLeft, iYTop, iRight, iYBottom)

			p.Dispose()
			p = Nothing

			iYpos += 1
			iYpos += iLineThick

		End If

	End Sub

	''' <summary>
	''' Only the all-lower-case and all-upper-case forms of szFind are replaced. With szFind "Name",
	''' "name" and "NAME" change but "Name" itself stays.
	''' </summary>
	Public Shared Sub ReplaceString2(ByRef szOriginalString As String, ByVal szFind As String, ByVal szReplaceWith As String)

		If szOriginalString IsNot Nothing Then
			If szOriginalString.Length > 0 Then
				If szFind.Length > 0 Then


					szOriginalString = szOriginalString.Replace(szFind.ToLower, szReplaceWith)
					szOriginalString = szOriginalString.Replace(szFind.ToUpper, szReplaceWith)

				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Finds each brace-delimited placeholder whose inner text starts with szField, ignoring case,
	''' and replaces the whole placeholder. Because it matches a prefix, szField "NAME" also
	''' replaces "{NAMES}" and "{NAME:upper}". Text without both braces is unchanged, and a Nothing
	''' string becomes empty.
	''' </summary>
	Public Shared Sub ReplaceString(ByRef szOriginalString As String, ByVal szField As String, ByVal szReplaceWith As String)

		If szOriginalString IsNot Nothing Then

			Dim i As Integer
			Dim iStart As Integer = -1
			Dim iLen As Integer
			Dim szVariable As String = String.Empty
			Dim szTempOriginalString As String = String.Empty
			Dim szReplacedVal As String = String.Empty
			Dim myArr As New ArrayList
			Dim srr As cUtilities.cStringVarReplacerResult
			Dim szx As String = String.Empty


			Dim startChar As Char = CChar("{")
			Dim endChar As Char = CChar("}")

			If szOriginalString.IndexOf(startChar) <> -1 AndAlso szOriginalString.IndexOf(endChar) <> -1 Then

				If szOriginalString.Length > 0 Then
					For i = 1 To szOriginalString.Length
						Dim c As Char = CChar(Mid(szOriginalString, i, 1))
						' A second "{" before a "}" restarts the placeholder, so in "{a{b}" only
						' "{b}" is considered.
						If c = startChar Then
							iStart = i
						End If
						If c = endChar Then
							If iStart > -1 Then
								iLen = i - iStart
								' Converts the 1-based Mid position to a 0-based Substring index.
								' The added 1 includes both braces. Example "a{x}": "{" at 2 and
								' "}" at 4 give Substring(1, 3) = "{x}".
								iStart -= 1
								iLen += 1
								If iStart > -1 Then
									szVariable = szOriginalString.Substring(iStart, iLen)
									If Mid(szVariable.Replace(startChar, "").Replace(endChar, ""), 1, szField.Length).ToUpper = szField.ToUpper Then
										myArr.Add(New cStringVarReplacerResult(szVariable, szReplaceWith))
									End If
								End If
							End If
							iStart = -1
						End If

					Next

				End If
				' Matches are collected first and replaced afterwards, so replacement text
				' containing braces is not scanned again.
				szx = szOriginalString
				For Each srr In myArr
					szx = szx.Replace(srr.m_szOldString, srr.m_szNewString)
				Next
				szOriginalString = szx
			End If
		Else
			szOriginalString = String.Empty
		End If

	End Sub

End Class
