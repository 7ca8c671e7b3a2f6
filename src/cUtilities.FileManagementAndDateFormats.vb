Imports Microsoft.Win32
Imports System.Web
Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports System.Management
Imports System.Diagnostics
Imports System.Threading
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class cUtilities

    ''' <summary>
    ''' Digit alphabet for Base36Encode: a character's index is its digit value, so "Z" is 35.
    ''' </summary>
    Private Const BaseChars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    ''' <summary>
    ''' Digit alphabet for Base34Encode: the letters A–Z followed by the digits 2–9 (0 and 1 are
    ''' left out), 34 characters in all, so "A" is 0 and "9" is 33.
    ''' </summary>
    Private Const BaseChars2 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ23456789"

    ''' <summary>
    ''' Waits up to five times 100 ms for the thread to leave the Running state, aborts it through
    ''' ThreadAbort if it is still Running, then clears the caller's reference. A thread in any
    ''' other state, such as WaitSleepJoin, ends the wait at once and is not aborted.
    ''' </summary>
    Public Shared Sub AbortThread(ByRef objThread As System.Threading.Thread)

        If objThread Is Nothing = False Then

            'If Thread exists, give it a chance to close

            Try
                For X As Integer = 1 To 5
                    If objThread Is Nothing = False Then
                        If objThread.ThreadState = System.Threading.ThreadState.Running Then
                            System.Threading.Thread.Sleep(100)
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try

            If objThread Is Nothing = False Then
                Try
                    If objThread.ThreadState = System.Threading.ThreadState.Running Then
                        ' Checked again here because the thread may have stopped during the last
                        ' sleep.
                        cUtilities.ThreadAbort(objThread)
                    End If
                Catch ex As Exception
                End Try

                ' Cleared whether or not the abort threw, so the caller never keeps a handle to
                ' this thread.
                objThread = Nothing
            End If

        End If

    End Sub

#Region "Registry"
    ''' <summary>
    ''' Registry.GetValue returns Nothing when the key is missing and the default (empty) when only
    ''' the value is missing, so both cases, and any exception, come back as an empty string.
    ''' </summary>
    Public Shared Function GetRegValueString(ByVal szKey As String, ByVal szValueName As String) As String
        Dim szRes As String = String.Empty
        Try
            szRes = Registry.GetValue(szKey, szValueName, szRes)
        Catch ex As Exception
            szRes = String.Empty
        End Try
        If szRes Is Nothing Then
            szRes = String.Empty
        End If
        Return szRes
    End Function
#End Region

#Region "Signal Strength"
    ''' <summary>
    ''' Maps a received signal level in dBm to a band, checking from weakest to strongest. For
    ''' example -75 is not below -81 but is below -71, so it is Low. 0 is taken to mean no wireless
    ''' adapter, and -57 or higher is Excellent.
    ''' </summary>
    Public Shared Function StrengthFromDB(ByVal db As Integer) As StrengthType
        If db = 0 Then
            Return StrengthType.NotAWirelessAdapter
        ElseIf db < -90 Then
            Return StrengthType.NoSignal
        ElseIf db < -81 Then
            Return StrengthType.VeryLow
        ElseIf db < -71 Then
            Return StrengthType.Low
        ElseIf db < -67 Then
            Return StrengthType.Good
        ElseIf db < -57 Then
            Return StrengthType.VeryGood
        End If
        Return StrengthType.Excellent
    End Function

    ''' <summary>
    ''' Asks WMI's root\wmi namespace for the received signal strength of active 802.11 adapters and
    ''' passes the reading to StrengthFromDB. With several adapters the last one read wins. With
    ''' none, or on any error, the value stays 0 and the result is NotAWirelessAdapter.
    ''' </summary>
    Public Shared Function RetrieveSignalStrength() As StrengthType

        Dim s As ManagementObjectSearcher = Nothing
        Dim objManagementObjectCollection As ManagementObjectCollection = Nothing
        Dim objObjectQuery As ObjectQuery = Nothing
        Dim objMS As ManagementScope = Nothing
        Dim objManagementObj As ManagementObject = Nothing

        Dim dSignalStrength As Double

        Try
            Dim Conn As New ConnectionOptions
            objMS = New ManagementScope("root\wmi")
            objObjectQuery = New ObjectQuery("SELECT * FROM MSNdis_80211_ReceivedSignalStrength Where active=true")
            s = New ManagementObjectSearcher(objMS, objObjectQuery)
            objManagementObjectCollection = s.Get()
            dSignalStrength = 0

            For Each objManagementObj In s.Get

                dSignalStrength = Convert.ToDouble(objManagementObj("Ndis80211ReceivedSignalStrength"))

            Next 'Next wireless adapter

        Catch ex As Exception
            dSignalStrength = 0
        End Try

        ' The searcher, the collection and the last adapter object read are all disposed here,
        ' after the Try, so they are released whether or not the query failed.
        If s Is Nothing = False Then
            s.Dispose()
            s = Nothing
        End If
        If objManagementObjectCollection Is Nothing = False Then
            objManagementObjectCollection.Dispose()
            objManagementObjectCollection = Nothing
        End If
        If objManagementObj Is Nothing = False Then
            objManagementObj.Dispose()
            objManagementObj = Nothing
        End If

        ' The reading is a Double and is rounded to an Integer by CInt before being mapped to a
        ' band.
        Return (StrengthFromDB(CInt(dSignalStrength)))

    End Function
#End Region

#Region "File Version"

    Public Shared Function FileVersionString(ByVal szFile As String) As String

        Dim szRes As String = "0.0.0.0"
        Dim szSrch As String = String.Empty
        If cUtilities.FileExists(szFile) = True Then

            Dim fvi As FileVersionInfo = Nothing
            Try
                fvi = FileVersionInfo.GetVersionInfo(szFile)
            Catch ex As Exception
                fvi = Nothing
            End Try

            If fvi Is Nothing = False Then
                Try
                    szRes = fvi.FileVersion
                Catch ex As Exception
                End Try
            End If

        End If

        Return szRes

    End Function

    Public Shared Function FileVersionString(ByVal objAssembly As System.Reflection.Assembly) As String

        Dim szRes As String = "0.0.0.0"

        If objAssembly Is Nothing Then Return szRes

        Dim szSourceFile As String = objAssembly.ManifestModule.FullyQualifiedName
        Dim szSourceFolder As String = String.Empty
        Try
            szSourceFolder = Path.GetDirectoryName(szSourceFile)
        Catch ex As Exception
            szSourceFolder = String.Empty
        End Try
        If szSourceFolder.Length > 0 Then
            cUtilities.CheckForLastSlash(szSourceFolder)
        End If

        If cUtilities.FileExists(szSourceFile) = True Then

            Dim fvi As FileVersionInfo = Nothing
            Try
                fvi = FileVersionInfo.GetVersionInfo(szSourceFile)
            Catch ex As Exception
                fvi = Nothing
            End Try

            If fvi Is Nothing = False Then
                Try
                    szRes = fvi.FileVersion
                Catch ex As Exception
                End Try
            End If

        End If

        Return szRes

    End Function

    ''' <summary>
    ''' Looks for "&lt;module name without extension&gt;\bin\" in the assembly's location, ignoring
    ''' case, and builds "&lt;text before it&gt;&lt;szName&gt;\My Project\version.txt". From that
    ''' file it removes the AssemblyFileVersion attribute wrapper and the quotes, so only the
    ''' version text is left. It returns an empty string when the file is absent.
    ''' </summary>
    Private Shared Function GetVersionFromName(ByVal szName As String, ByVal objAssembly As System.Reflection.Assembly) As String

        Dim szRes As String = ""
        Dim szFind As String = Path.GetFileNameWithoutExtension(objAssembly.ManifestModule.Name) & "\bin\"
        Dim iPos As Integer = objAssembly.Location.ToLower.IndexOf(szFind.ToLower)
        Dim szPath As String = ""
        If iPos > -1 Then
            ' Mid is 1-based, so taking iPos characters keeps everything before the "<name>\bin\"
            ' match.
            szPath = Mid(objAssembly.Location, 1, iPos)
            szPath = szPath & szName & "\My Project\"
        End If

        ' If no match was found, szPath is empty and the check falls back to a bare "version.txt"
        ' path.
        If cUtilities.FileExists(szPath & "version.txt") = True Then
            Dim tRead As String = cUtilities.ReadFile(szPath & "version.txt")
            tRead = tRead.Replace("<Assembly: AssemblyFileVersion(", "")
            tRead = tRead.Replace(")>", "")
            tRead = tRead.Replace("""", "")
            szRes = tRead
        End If


        Return szRes

    End Function
#End Region

    ''' <summary>
    ''' Deletes the destination and then copies over it, making up to five attempts with 300 ms
    ''' between failures. It returns False at once when the source is missing. An attempt whose
    ''' DeleteFile fails skips the copy and counts as a failure.
    ''' </summary>
    Public Shared Function CopyFile(ByVal szFromFile As String, ByVal szToFile As String) As Boolean

        'NB This function deletes the destination file

        Dim bRes As Boolean = False

        If cUtilities.FileExists(szFromFile) = True Then

            For X As Integer = 1 To 5       '5 Attempts
                bRes = False
                If cUtilities.DeleteFile(szToFile) = True Then
                    Try
                        File.Copy(szFromFile, szToFile, True)
                        bRes = True
                    Catch ex As Exception
                        bRes = False
                    End Try
                End If
                If bRes = True Then Exit For
                Thread.Sleep(300)
            Next

        End If

        Return bRes

    End Function

    ''' <summary>
    ''' Same as the two-argument CopyFile, but with iTries attempts, and iTries is also passed to
    ''' DeleteFile. An iTries below 1 makes no attempt and returns False.
    ''' </summary>
    Public Shared Function CopyFile(ByVal szFromFile As String, ByVal szToFile As String, ByVal iTries As Integer) As Boolean

        'NB This function deletes the destination file

        Dim bRes As Boolean = False

        If cUtilities.FileExists(szFromFile) = True Then

            For X As Integer = 1 To iTries
                bRes = False
                If cUtilities.DeleteFile(szToFile, iTries) = True Then
                    Try
                        File.Copy(szFromFile, szToFile, True)
                        bRes = True
                    Catch ex As Exception
                        bRes = False
                    End Try
                End If
                If bRes = True Then Exit For
                Thread.Sleep(300)
            Next

        End If

        Return bRes

    End Function

    ''' <summary>
    ''' Like AbortThread, but waits longer: up to four times 1 s while the thread is Running, then
    ''' aborts it if it is still Running and clears the caller's reference.
    ''' </summary>
    Public Shared Sub CloseThread(ByRef objThread As System.Threading.Thread)

        If objThread Is Nothing = False Then

            'If Thread exists, give it a chance to close

            Try
                For X As Integer = 1 To 4
                    If objThread.ThreadState = System.Threading.ThreadState.Running Then
                        System.Threading.Thread.Sleep(1000)
                    Else
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try

            Try
                If objThread.ThreadState = System.Threading.ThreadState.Running Then
                    cUtilities.ThreadAbort(objThread)
                End If
            Catch ex As Exception
            End Try

            objThread = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Close and Dispose are each trapped on their own, so a failure in one still lets the other
    ''' run, and the caller's variable is always set to Nothing.
    ''' </summary>
    Public Shared Sub CloseCryptoStream(ByRef cs As System.Security.Cryptography.CryptoStream)

        If cs Is Nothing = False Then
            Try
                cs.Close()
            Catch ex As Exception
            End Try
            Try
                cs.Dispose()
            Catch ex As Exception
            End Try
            cs = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Always returns an XmlDocument and never Nothing. If the bytes are Nothing or are not valid
    ''' XML, the document comes back empty.
    ''' </summary>
    Public Shared Function LoadXMLDoc(ByVal arrBytes() As Byte) As XmlDocument

        Dim objduResponseDoc As XmlDocument = New XmlDocument()

        Dim objmsXML As MemoryStream = Nothing
        Try
            objmsXML = New MemoryStream(arrBytes)
        Catch ex As Exception
            objmsXML = Nothing
        End Try

        If objmsXML Is Nothing = False Then
            objduResponseDoc = New XmlDocument()
            ' With no resolver, the document does not fetch external DTDs or entities named in the
            ' XML.
            objduResponseDoc.XmlResolver = Nothing
            Try
                objduResponseDoc.Load(objmsXML)
            Catch ex As Exception
            End Try
        End If

        CloseMemoryStream(objmsXML)
        Return objduResponseDoc

    End Function

#Region "Image Functions"
    ''' <summary>
    ''' Invalid Base64 becomes Nothing, which ImageFromBytes turns into a Nothing bitmap instead of
    ''' an exception.
    ''' </summary>
    Public Shared Function ImageFromBase64String(ByVal szBase64Bytess As String) As Bitmap

        Dim arrPhotoBytes() As Byte
        Try
            arrPhotoBytes = Convert.FromBase64String(szBase64Bytess)
        Catch ex As Exception
            arrPhotoBytes = Nothing
        End Try
        Return ImageFromBytes(arrPhotoBytes)

    End Function

    ''' <summary>
    ''' Copies the bytes into a new MemoryStream and builds a Bitmap from it. It returns Nothing for
    ''' Nothing or empty input, or when the bytes are not an image GDI+ can read.
    ''' </summary>
    Public Shared Function ImageFromBytes(ByVal arrPhotoBytes() As Byte) As Bitmap

        Dim objphotogif As Bitmap = Nothing



        If arrPhotoBytes Is Nothing = False AndAlso arrPhotoBytes.Length > 0 Then
            Dim objmsphotoNew As MemoryStream = Nothing
            Try
                objmsphotoNew = New MemoryStream()
                objmsphotoNew.Write(arrPhotoBytes, 0, arrPhotoBytes.Length)
            Catch ex As Exception
                objmsphotoNew = Nothing
            End Try
            If objmsphotoNew Is Nothing = False Then
                Try
                    objphotogif = New System.Drawing.Bitmap(objmsphotoNew)
                Catch ex As System.Exception
                    objphotogif = Nothing
                End Try
            Else
                objphotogif = Nothing
            End If

            ' GDI+ reads the image from its stream for as long as the Bitmap lives, so the stream
            ' is closed only when no Bitmap was made from it.
            If objphotogif Is Nothing Then CloseMemoryStream(objmsphotoNew)
        End If
        Return objphotogif

    End Function
#End Region

    ''' <summary>
    ''' Cuts an HTML error page down to the text inside its body, with CR and LF removed. If there
    ''' is no body, or it is not closed, it falls back to the text of a "&lt;p xmlns=""&gt;"
    ''' element. When neither is found whole, szError is left as it was.
    ''' </summary>
    Public Shared Sub DecodeXMLError(ByRef szError As String)

        If szError Is Nothing = False AndAlso szError.Length > 0 Then
            Dim szSrch1 As String = "<body>"
            Dim szSrch2 As String = "</body>"
            Dim tSrch As String = szError
            tSrch = tSrch.Replace(Chr(10), "")
            tSrch = tSrch.Replace(Chr(13), "")
            Dim iPos As Integer = tSrch.ToLower.IndexOf(szSrch1)
            Dim t As String = ""
            If iPos > -1 Then
                ' IndexOf is 0-based and Mid is 1-based, so adding the tag length plus 1 starts
                ' just after "<body>". For example, "<body>abc</body>" gives iPos 0 and starts at
                ' character 7, leaving "abc</body>".
                t = Mid(tSrch, iPos + szSrch1.Length + 1)
                iPos = t.ToLower.IndexOf(szSrch2)
                ' Takes the iPos characters before "</body>". With no "</body>" the fallback below is
                ' tried on the whole text.
                If iPos > -1 Then tSrch = Mid(t, 1, iPos)
            End If

            ' When the body was found and closed, iPos is still the "</body>" position, so this
            ' branch is skipped and the cut text is stored below.
            If iPos = -1 Then
                Dim tSrcht As String = tSrch
                Dim tSrch2 As String = "<p xmlns="""">"
                iPos = tSrcht.ToLower.IndexOf(tSrch2)
                If iPos > -1 Then
                    ' As with "<body>", the text starts just past the tag and ends before "</p>".
                    t = Mid(tSrcht, iPos + tSrch2.Length + 1)
                    iPos = t.ToLower.IndexOf("</p>")
                    If iPos > -1 Then szError = Mid(t, 1, iPos)
                End If
                Exit Sub
            Else
                szError = tSrch
            End If

        End If

    End Sub

    ''' <summary>
    ''' Close and Dispose are trapped separately, and the caller's reference is cleared, so calling
    ''' this twice, or with Nothing, is harmless.
    ''' </summary>
    Public Shared Sub CloseMemoryStream(ByRef ms As System.IO.MemoryStream)

        If ms Is Nothing = False Then
            Try
                ms.Close()
            Catch ex As Exception
            End Try
            Try
                ms.Dispose()
            Catch ex As Exception
            End Try
            ms = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Leaves card numbers of 10 characters or fewer, or Nothing, unchanged. For longer ones it
    ''' replaces characters 7 to 11 and the last character with "*". For example "1234567890123456"
    ''' becomes "123456*****2345*".
    ''' </summary>
    Public Shared Function MaskCard(ByVal szCardNo As String) As String

        Dim szRes As String = szCardNo

        If szCardNo Is Nothing OrElse szCardNo.Length <= 10 Then
            'do nothing
        Else
            szRes = String.Empty
            Dim [cChar] As Char
            ' The string is rebuilt one character at a time with 1-based positions, to match the
            ' Idx checks below.
            For Idx As Integer = 1 To szCardNo.Length
                [cChar] = Mid(szCardNo, Idx, 1)
                If Idx >= 7 And Idx <= 11 Then [cChar] = "*"
                If Idx = szCardNo.Length Then [cChar] = "*"
                szRes = szRes & [cChar]
            Next
        End If

        Return szRes

    End Function

    ''' <summary>
    ''' Replaces every character except the last four with "X". For example "1234567890123456"
    ''' becomes "XXXXXXXXXXXX3456". Input of exactly four characters is returned unchanged, and
    ''' Nothing or shorter input is also returned as is.
    ''' </summary>
    Public Shared Function MaskCardShowLast4(ByVal szCardNo As String) As String

        Dim szRes As String = szCardNo

        If szCardNo Is Nothing OrElse szCardNo.Length < 4 Then
            'do nothing
        Else

            Dim szStars As String = ""

            'Get last 4 characters
            Dim szLastFour As String = Mid(szCardNo, szCardNo.Length - 3, 4)

            Dim iStars As Integer = szCardNo.Length - 4
            If iStars > 0 Then
                szStars = "X"
                ' Padding the single "X" to iStars characters gives exactly iStars X's.
                szStars = szStars.PadLeft(iStars, "X")
            End If
            szRes = szStars & szLastFour

        End If

        Return szRes

    End Function

    ''' <summary>
    ''' Builds the exception's stack trace with file and line details, one frame at a time,
    ''' formatted by UnhandledExceptionManager.StackFrameToString. It writes szMsg, the exception
    ''' message and that trace as a single entry through cLog.Log, under the given log type and
    ''' application path.
    ''' </summary>
    Public Shared Sub DoAssert(ByVal ex As System.Exception, ByVal eLogID As cLog.eLogType, ByVal szAppPath As String, ByVal szMsg As String)

        Dim sbStack As New System.Text.StringBuilder()
        Dim st As System.Diagnostics.StackTrace = New System.Diagnostics.StackTrace(ex, True)
        sbStack.Append(vbNewLine)
        sbStack.Append("---- Stack Trace ----")
        sbStack.Append(vbNewLine)
        For i As Integer = 0 To st.FrameCount - 1
            Dim sf As System.Diagnostics.StackFrame = st.GetFrame(i)
            sbStack.Append(UnhandledExceptionManager.StackFrameToString(sf))
        Next
        sbStack.Append(vbNewLine)
        cLog.Log(szAppPath, eLogID, szMsg & " Handled Exception: " & ex.Message & " " & sbStack.ToString)

    End Sub

    ''' <summary>
    ''' Deletes the files in szFolder that match szMask and returns how many deletions succeeded.
    ''' With iGreaterThanDays at 0 every match is deleted. Otherwise only files whose last write is
    ''' strictly more than that many days old are deleted; for example, a file written 3.5 days ago
    ''' is deleted when iGreaterThanDays is 3. A missing folder or an unreadable listing returns 0.
    ''' </summary>
    Public Shared Function DeleteFilesFromFolder(ByVal szFolder As String, ByVal szMask As String, _
                Optional ByVal iGreaterThanDays As Integer = 0) As Long

        Dim lFileCount As Long = 0

        If System.IO.Directory.Exists(szFolder) = True Then

            Dim szNames As String()
            Try
                szNames = System.IO.Directory.GetFiles(szFolder, szMask)
            Catch ex As Exception
                szNames = Nothing
            End Try

            If szNames Is Nothing = False AndAlso szNames.Length > 0 Then
                Dim bOK As Boolean
                Dim ffi As System.IO.FileInfo
                Dim tsSpan As System.TimeSpan
                For Each szFile As String In szNames
                    bOK = False
                    If iGreaterThanDays > 0 Then
                        ffi = New System.IO.FileInfo(szFile)
                        Try
                            tsSpan = System.DateTime.Now - ffi.LastWriteTime
                            If tsSpan.TotalDays > iGreaterThanDays Then bOK = True
                        Catch ex As Exception
                            bOK = False
                        End Try
                    Else
                        bOK = True
                    End If
                    If bOK = True Then
                        If cUtilities.DeleteFile(szFile) = True Then

                            lFileCount = lFileCount + 1

                        End If
                    End If
                Next
            End If
        End If

        Return lFileCount

    End Function

    ''' <summary>
    ''' Returns True only when File.Move succeeds. A missing source returns False. bRes holds
    ''' failure, not success, and is inverted on return.
    ''' </summary>
    Public Shared Function MoveFileEx(ByVal SourceFileName As String, ByVal DestFileName As String) As Boolean

        'Try 5 times to move the file allowing 300mS between attempts

        Dim bRes As Boolean = False
        Dim szMsg As String = String.Empty

        If cUtilities.FileExists(SourceFileName) = False Then
            bRes = True
            szMsg = "File: " & SourceFileName & " Does Not Exist For MoveFileEx"
        Else

            For X As Integer = 1 To 5
                ' bRes becomes False only when the destination was removed, and only then is the
                ' move tried. Otherwise the attempt counts as failed and is retried after 300 ms.
                bRes = Not (cUtilities.DeleteFile(DestFileName))
                If bRes = False Then
                    Try
                        File.Move(SourceFileName, DestFileName)
                    Catch ex As Exception
                        bRes = True
                        szMsg = ex.Message
                    End Try
                End If
                If bRes = False Then Exit For
                Thread.Sleep(300)
            Next

        End If

        Return Not (bRes)

    End Function

    ''' <summary>
    ''' Deletes the files matching szMask whose last write time is strictly earlier than
    ''' dtBeforeDate, and returns how many deletions succeeded. A date in year 1900 or earlier,
    ''' including an unset Date, deletes nothing.
    ''' </summary>
    Public Shared Function DeleteFilesFromFolderBeforeDate(ByVal szFolder As String, ByVal szMask As String, _
                ByVal dtBeforeDate As Date) As Long

        Dim lFileCount As Long = 0

        If dtBeforeDate.Year > 1900 AndAlso System.IO.Directory.Exists(szFolder) = True Then

            Dim szNames As String()
            Try
                szNames = System.IO.Directory.GetFiles(szFolder, szMask)
            Catch ex As Exception
                szNames = Nothing
            End Try

            If szNames Is Nothing = False AndAlso szNames.Length > 0 Then
                Dim bOK As Boolean
                Dim ffi As System.IO.FileInfo
                For Each szFile As String In szNames
                    bOK = False
                    ffi = New System.IO.FileInfo(szFile)
                    Try
                        If ffi.LastWriteTime < dtBeforeDate Then bOK = True
                    Catch ex As Exception
                        bOK = False
                    End Try

                    If bOK = True Then
                        If cUtilities.DeleteFile(szFile) = True Then

                            lFileCount = lFileCount + 1

                        End If
                    End If
                Next
            End If
        End If

        Return lFileCount

    End Function

    ''' <summary>
    ''' Encodes the text as UTF-8 bytes and then as Base64. Nothing or an empty string gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function BaseEncode(ByVal szData As String) As String

        Dim strData As String = String.Empty

        If szData Is Nothing = False AndAlso szData.Length > 0 Then
            Dim byt As Byte() = System.Text.Encoding.UTF8.GetBytes(szData)
            strData = Convert.ToBase64String(byt)
        End If

        Return strData

    End Function

    ''' <summary>
    ''' Builds "&lt;weekday&gt; &lt;day&gt;&lt;suffix&gt; &lt;month&gt;" with English names and no
    ''' year, for example "Monday 22nd March".
    ''' </summary>
    Public Shared Function FormatLongDateString(ByVal dtDate As Date) As String

        Dim strDate As String = String.Empty

        Select Case dtDate.DayOfWeek
            Case DayOfWeek.Friday
                strDate = "Friday"
            Case DayOfWeek.Monday
                strDate = "Monday"
            Case DayOfWeek.Saturday
                strDate = "Saturday"
            Case DayOfWeek.Sunday
                strDate = "Sunday"
            Case DayOfWeek.Thursday
                strDate = "Thursday"
            Case DayOfWeek.Tuesday
                strDate = "Tuesday"
            Case DayOfWeek.Wednesday
                strDate = "Wednesday"
        End Select

        Dim szDay As String = dtDate.Day
        Dim szExt As String = "th"
        ' Days 11 to 13 keep "th". The suffix check works on the day's text, so 21 gives "st", 22
        ' gives "nd" and 12 gives "th".
        If dtDate.Day < 11 OrElse dtDate.Day > 13 Then
            If szDay.EndsWith("1") Then szExt = "st"
            If szDay.EndsWith("2") Then szExt = "nd"
            If szDay.EndsWith("3") Then szExt = "rd"
        End If
        strDate = strDate & " " & dtDate.Day & szExt
        Dim szMonth As String = String.Empty
        Select Case dtDate.Month
            Case 1
                szMonth = "January"
            Case 2
                szMonth = "February"
            Case 3
                szMonth = "March"
            Case 4
                szMonth = "April"
            Case 5
                szMonth = "May"
            Case 6
                szMonth = "June"
            Case 7
                szMonth = "July"
            Case 8
                szMonth = "August"
            Case 9
                szMonth = "September"
            Case 10
                szMonth = "October"
            Case 11
                szMonth = "November"
            Case 12
                szMonth = "December"
        End Select
        strDate = strDate & " " & szMonth

        Return strDate

    End Function

    ''' <summary>
    ''' Describes the span from dtStart to dtEnd in days, hours, minutes and seconds, leaving out
    ''' zero parts and adding a plural "s" above 1. For example 1 day, 2 hours and 5 seconds gives
    ''' "1 Day 2 Hours 5 Secs". An end date in year 1900 or earlier gives an empty string.
    ''' </summary>
    Public Shared Function FormatTimePeriod(ByVal dtStart As Date, ByVal dtEnd As Date) As String

        Dim sdtRes As String = String.Empty

        If dtEnd.Year > 1900 Then
            Dim tsTime As TimeSpan = dtEnd - dtStart

            If tsTime.Days > 0 Then
                If sdtRes.Length > 0 Then sdtRes = sdtRes & " "
                sdtRes = sdtRes & tsTime.Days & " Day"
                If tsTime.Days > 1 Then sdtRes = sdtRes & "s"
            End If

            If tsTime.Hours > 0 Then
                If sdtRes.Length > 0 Then sdtRes = sdtRes & " "
                sdtRes = sdtRes & tsTime.Hours & " Hour"
                If tsTime.Hours > 1 Then sdtRes = sdtRes & "s"
            End If

            If tsTime.Minutes > 0 Then
                If sdtRes.Length > 0 Then sdtRes = sdtRes & " "
                sdtRes = sdtRes & tsTime.Minutes & " Min"
                If tsTime.Minutes > 1 Then sdtRes = sdtRes & "s"
            End If

            If tsTime.Seconds > 0 Then
                If sdtRes.Length > 0 Then sdtRes = sdtRes & " "
                sdtRes = sdtRes & tsTime.Seconds & " Sec"
                If tsTime.Seconds > 1 Then sdtRes = sdtRes & "s"
            End If

            ' A zero or negative span leaves every part at 0 or below, so this fixed text is
            ' returned.
            If sdtRes.Length = 0 Then
                sdtRes = "0 Hours 0 Mins"
            End If

        End If

        Return sdtRes

    End Function

    ''' <summary>
    ''' Produces "dd-MM-yyyy HH:mm" from the parts, padding each to two digits, with ":ss" added
    ''' only when the seconds are not zero. For example (5, 3, 99, 9, 7, 0) gives "05-03-99 09:07".
    ''' </summary>
    Public Shared Function FormatDateTime(ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer, _
                ByVal iHour As Integer, ByVal iMin As Integer, ByVal iSec As Integer) As String

        Dim szRes As String = "" & iDay.ToString.PadLeft(2, "0") & "-" & iMonth.ToString.PadLeft(2, "0") & _
                "-" & iYear.ToString & " " & iHour.ToString.PadLeft(2, "0") & ":" & iMin.ToString.PadLeft(2, "0")
        Dim szSec As String = iSec.ToString.PadLeft(2, "0")
        If szSec = "00" Then
            szSec = String.Empty
        Else
            szSec = ":" & szSec
        End If
        szRes = szRes & szSec
        Return szRes

    End Function

    ''' <summary>
    ''' Joins FormatDateString's output, with "/" as the separator, to the time as "HH:mm" without
    ''' seconds.
    ''' </summary>
    Public Shared Function FormatDateTime(ByVal dtDate As Date) As String
        Dim szDate As String = FormatDateString(dtDate, False, "/") & " " & FormatTime(dtDate, False)
        Return szDate
    End Function

    ''' <summary>
    ''' Treats the integer as HHmm. For example 930 is padded to "0930" and gives "09:30".
    ''' </summary>
    Public Shared Function FormatTime(ByVal iTime As Integer) As String
        Dim sdtRes As String = iTime.ToString.PadLeft(4, "0")
        sdtRes = Mid(sdtRes, 1, 2) & ":" & Mid(sdtRes, 3, 2)
        Return sdtRes
    End Function

    Public Shared Function FormatTime(ByVal dtDate As Date, ByVal bWantSecond As Boolean) As String
        Dim sdtRes As String = dtDate.Hour.ToString.PadLeft(2, "0") & ":" & dtDate.Minute.ToString.PadLeft(2, "0")
        If bWantSecond = True Then
            sdtRes = sdtRes & ":" & dtDate.Second.ToString.PadLeft(2, "0")
        End If
        Return sdtRes
    End Function

    Public Shared Function FormatTime(ByVal iHour As Integer, ByVal iMin As Integer, ByVal iSec As Integer) As String
        Dim sdtRes As String = iHour.ToString.PadLeft(2, "0") & ":" & iMin.ToString.PadLeft(2, "0")
        Return sdtRes
    End Function

    ''' <summary>
    ''' Puts the hours, minutes and optional seconds from an "H:m" or "H:m:s" string onto the date
    ''' part of dtDate. Any other number of parts leaves all three at 0. A non-numeric part throws
    ''' from CInt, because that is outside the Try. An out-of-range time leaves the default Date
    ''' value as the result.
    ''' </summary>
    Public Shared Function FormatTimeFromString(ByVal dtDate As Date, ByVal szTime As String) As Date

        Dim sdtRes As Date

        Dim arrTime As String() = szTime.Split(":")
        Dim iHour As Integer
        Dim iMin As Integer
        Dim iSec As Integer
        Select Case arrTime.Length
            Case 2
                iHour = CInt(arrTime(0))
                iMin = CInt(arrTime(1))
            Case 3
                iHour = CInt(arrTime(0))
                iMin = CInt(arrTime(1))
                iSec = CInt(arrTime(2))
        End Select
        Try
            sdtRes = New Date(dtDate.Year, dtDate.Month, dtDate.Day, iHour, iMin, iSec)
        Catch ex As Exception
        End Try

        Return sdtRes

    End Function

    ''' <summary>
    ''' Writes a non-negative number in base 36 with the most significant digit first, because the
    ''' stack gives back its digits in reverse order of pushing. For example 71 pushes "Z" (71 Mod
    ''' 36 = 35) and then "1", giving "1Z". An input of 0 gives an empty string.
    ''' </summary>
    Public Shared Function Base36Encode(ByVal arg As Long) As String
        Dim chrArray As Char() = BaseChars.ToCharArray()
        Dim s As Stack(Of Char) = New Stack(Of Char)()
        While arg <> 0
            s.Push(chrArray(arg Mod 36))
            arg \= 36
        End While
        Return New String(s.ToArray())
    End Function

    ''' <summary>
    ''' Works like Base36Encode but with the 34-character alphabet. For example 35 pushes "B" (35
    ''' Mod 34 = 1) and then "B" for the remaining 1, giving "BB". An input of 0 gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function Base34Encode(ByVal arg As Long) As String
        Dim chrArray As Char() = BaseChars2.ToCharArray()
        Dim s As Stack(Of Char) = New Stack(Of Char)()
        While arg <> 0
            s.Push(chrArray(arg Mod 34))
            arg \= 34
        End While
        Return New String(s.ToArray())
    End Function

    ''' <summary>
    ''' Sums the digits at odd 1-based positions and multiplies that sum by 3, adds the digits at
    ''' even positions, and returns 10 minus the last digit of the total, or 0 when that digit is 0.
    ''' For example "12345" gives (1+3+5)×3 = 27 plus 2+4 = 6, a total of 33, so the result is 10 -
    ''' 3 = 7. Every character must be a digit, or CInt throws.
    ''' </summary>
    Public Shared Function Mod10CheckDigit(ByVal Barcode As String) As Integer
        Dim Sum1 As Integer
        Dim Sum2 As Integer
        Dim SumTotal As Integer
        Dim Counter As Integer
        Barcode = Trim(Barcode)
        For Counter = 1 To Len(Barcode) Step 2
            Sum1 = Sum1 + CInt(Mid(Barcode, Counter, 1))
        Next
        Sum1 = Sum1 * 3
        Counter = 0
        For Counter = 2 To Len(Barcode) Step 2
            Sum2 = Sum2 + CInt(Mid(Barcode, Counter, 1))
        Next
        SumTotal = Sum1 + Sum2
        Return 10 - IIf(Right(SumTotal, 1) = 0, 10, Right(SumTotal, 1))
    End Function

    ''' <summary>
    ''' Takes the tax back out of a gross amount. For example gross 120 at rate 20 gives a net of
    ''' 120 / 1.2 = 100, so the tax is 20. The division is done in Double and then converted back to
    ''' Decimal.
    ''' </summary>
    Public Shared Function CalcTaxOnGross(ByVal dGross As Decimal, ByVal dRate As Double) As Decimal

        Dim dNet As Decimal
        Dim dRes As Decimal

        dNet = CDec(CDbl(dGross) / (1 + (dRate / 100)))
        dRes = Decimal.Subtract(dGross, dNet)

        Return dRes

    End Function

    ''' <summary>
    ''' Returns value × rate / 100, rounded to six places, and 0 when the rate is zero or negative.
    ''' For example 50 at 20 gives 10.
    ''' </summary>
    Public Shared Function CalcTax(ByVal dValueExVat As Double, ByVal dRate As Double) As Double

        Dim dRes As Double
        If dValueExVat = 0 Then
            dRes = dValueExVat
        Else
            If dRate > 0 Then
                dRes = dValueExVat * (dRate / 100)      'Only calculate tax if currently Tax is applicable
            Else
                dRes = 0
            End If
        End If
        Return Math.Round(dRes, 6)

    End Function

    ''' <summary>
    ''' Adds the digits from left to right, doubling every second one and adding the two digits of
    ''' any doubled result above 9 (7 becomes 14, which adds 1 + 4 = 5). It returns 10 minus the
    ''' last digit of the sum, or 0 when that digit is 0. For example "1234" sums to 1 + 4 + 3 + 8 =
    ''' 16, so the result is 4.
    ''' </summary>
    Public Shared Function calcModulus10(ByVal sNumber As String) As Integer

        Dim calcV As Integer
        Dim ix As Integer
        Dim doubler As Byte
        Dim doub As String

        For ix = 1 To Len(sNumber)
            doubler += 1
            If doubler = 2 Then
                doub = CInt(Mid(sNumber, ix, 1)) * 2
                If Len(doub) > 1 Then
                    calcV = calcV + CInt(Mid(doub, 1, 1)) + _
                        CInt(Mid(doub, 2, 1))
                Else
                    calcV = calcV + CInt(doub)
                End If
                doub = ""
                doubler = 0
            Else
                calcV = calcV + CInt(Mid(sNumber, ix, 1))
            End If
        Next ix

        If Right(calcV, 1) = "0" Then
            calcV = 0
        Else
            ' The two calcV terms cancel out, so this is just 10 minus the last digit of the sum.
            calcV = calcV + 10 - CInt(Right(calcV, 1)) - calcV
        End If
        Return calcV

    End Function


End Class
