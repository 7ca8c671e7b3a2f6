' Gathers shared cUtilities helpers: Base32 decoding, the haversine central angle, parsing dates
' and times from text, currency-style rounding, hex-encoded hashes, URL encoding and stream
' writers opened with retries. The command helpers follow one pattern. OpenStreamWriter writes a
' small batch or script file into the current directory, Shell runs it hidden, and a redirected
' output text file is read back line by line and matched against fixed English phrases. Because
' those file names are fixed and relative, calls for the same command must not overlap in one
' directory. Most parsers and hash helpers swallow exceptions and return a default DateTime, an
' empty string or the input unchanged.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Management
Imports System.Globalization

Imports System.Runtime.InteropServices

Imports System.Security.Cryptography
Imports System.IO

Partial Public Class cUtilities


#Region "Base32 Encode And Decode"

	''' <summary>
	''' Each character's position in this string is its 5-bit value: 'A' is 0, 'Z' is 25 and '2' is
	''' 26.
	''' </summary>
	Private Const cBase32Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"


	''' <summary>
	''' Packs up to eight characters (40 bits) into one Long per group, then emits five bytes per
	''' group, most significant first, and drops the bytes that only padding produced. Trailing '='
	''' is ignored. Example: "MY======" trims to "MY". Values 12 and 24 pack to 408, which is
	''' shifted left by 30 bits, so the top byte is 102. The count rule keeps 2 * 5 \ 8 = 1 byte, so
	''' the result is the single byte 102.
	''' </summary>
	Public Shared Function FromBase32String(ByVal Data As String) As Byte()
		Dim outBytes As New List(Of Byte)()

		Dim outBuffer As New List(Of Long)
		Data = Data.TrimEnd("="c)

		Dim i As Integer = 0
		Dim b As Long, n As Integer
		Do While (i < Data.Length)
			b = 0
			n = 0
			Do While (i < Data.Length() And n < 8)
				b = b << 5
				' IndexOf returns -1 for a character outside the alphabet, lower-case letters
				' included, and Or with -1 sets every bit of b, so the input must be upper-case
				' Base32.
				b = b Or cBase32Alphabet.IndexOf(Data(i))
				i += 1
				n += 1
			Loop
			' In VB, * binds tighter than <<, so a short group of n characters is shifted by 5 *
			' (8 - n) bits. This left-aligns it in the 40-bit field as if the missing characters
			' were zeros.
			b = b << 5 * (8 - n)
			outBuffer.Add(b)
		Loop

		For Each l As Long In outBuffer
			For j As Integer = 0 To 4
				' Shifting by (4 - j) * 8 selects byte j of the 40-bit group: j = 0 takes bits
				' 32-39 and j = 4 takes bits 0-7.
				outBytes.Add(CByte((l >> (4 - j) * 8) And CLng(&HFFL)))
			Next
		Next

		' The padding bytes of a short last group are dropped: n characters carry n * 5 \ 8 bytes.
		Dim count As Integer = outBytes.Count - Data.Length * 5 \ 8
		' Example: 13 characters form two groups and ten bytes; 13 * 5 \ 8 = 8 are kept, so count
		' is 2.
		outBytes.RemoveRange(outBytes.Count - count, count)

		Return outBytes.ToArray()
	End Function


#End Region

#Region "Miles Nautical miles "

    ''' <summary>
    ''' Haversine formula: degrees become radians, a is the squared half-chord and c is the central
    ''' angle in radians. The caller multiplies c by a sphere radius in the wanted unit. Arguments
    ''' are longitude first, then latitude, and the ByRef values are only read. Example: from (lon
    ''' 0, lat 0) to (lon 90, lat 0), a = sin²(45°) = 0.5 and c = 2·atan2(√0.5, √0.5) = π/2.
    ''' </summary>
    Private Shared Function GetDistanceRadians(ByRef dLon1 As Double, ByRef dLat1 As Double, ByRef dLon2 As Double, ByRef dLat2 As Double) As Double
        Dim dlat1r As Double = dLat1 * (PI / 180.0)
        Dim dlon1r As Double = dLon1 * (PI / 180.0)

        Dim dlat2r As Double = dLat2 * (PI / 180.0)
        Dim dlon2r As Double = dLon2 * (PI / 180.0)

        Dim dlon As Double = dlon2r - dlon1r
        Dim dlat As Double = dlat2r - dlat1r

        Dim a As Double = (Sin(dlat / 2) ^ 2) + Cos(dlat1r) * Cos(dlat2r) * (Sin(dlon / 2) ^ 2)
        Dim c As Double = 2 * Atan2(Sqrt(a), Sqrt(1 - a))
        Return c
    End Function

#End Region

#Region "Add Firewall Rule"
    ''' <summary>
    ''' Asks netsh whether a rule named szName exists and, if netsh reports none, adds an inbound
    ''' allow rule for szProtocol. The status text returned is "&lt;name&gt; Rule Added",
    ''' "&lt;name&gt; Already Exists", a failure message, or netsh's own lines when neither phrase
    ''' was recognised.
    ''' </summary>
    Public Shared Function AddFirewallRule(ByVal szAppPath As String, ByVal szName As String, ByVal szProtocol As String) As String
        Dim arrCmdLines As ArrayList = New ArrayList
        Dim szCmdLine As String
        Dim bFirewallOn As Boolean
        Dim bOkRuleAdded As Boolean
        Dim bAlreadyExists As Boolean

        Dim szRetInfo As String = String.Empty

        bFirewallOn = False
        bOkRuleAdded = False
        bAlreadyExists = False

        ' szName and szProtocol end up inside a batch-file line built by RunDOSCommand, so quote,
        ' redirection, pipe, escape, percent and line-break characters are refused. The protocol
        ' also may not contain a space because it is not quoted. A Nothing value passes this
        ' check.
        Dim arrUnsafeChars() As Char = {""""c, "&"c, "|"c, "<"c, ">"c, "^"c, "%"c, ControlChars.Cr, ControlChars.Lf}
        If (Not szName Is Nothing AndAlso szName.IndexOfAny(arrUnsafeChars) > -1) OrElse (Not szProtocol Is Nothing AndAlso (szProtocol.IndexOfAny(arrUnsafeChars) > -1 OrElse szProtocol.IndexOf(" "c) > -1)) Then
            Return "Invalid Firewall Rule Parameters"
        End If

        ' Wrapping the name in double quotes keeps a name with spaces as one netsh argument.
        szCmdLine = "advfirewall firewall show rule name=""" & szName & """"
        If RunDOSCommand("netsh.exe", szCmdLine, arrCmdLines, True) Then

            If Not arrCmdLines Is Nothing Then
                For Each szLine As String In arrCmdLines
                    If Not szLine Is Nothing Then

                        ' "No rules match" means the rule is missing. Despite the flag's name,
                        ' this triggers the add step, and it is tested before bAlreadyExists
                        ' below.
                        If szLine.ToLower.IndexOf("no rules match") > -1 Then
                            bFirewallOn = True
                        End If

                        ' Any output line that contains the name counts as evidence of an existing
                        ' rule.
                        If szLine.IndexOf(szName) > -1 Then
                            bAlreadyExists = True
                        End If

                    End If
                Next
            End If

            If bFirewallOn Then
                szCmdLine = "advfirewall firewall add rule name=""" & szName & """ dir=in action=allow protocol=" & szProtocol
                ' arrCmdLines is passed ByRef again and RunDOSCommand clears it, so from here on
                ' it holds only the add command's output.
                If RunDOSCommand("netsh.exe", szCmdLine, arrCmdLines, True) Then
                    If Not arrCmdLines Is Nothing Then
                        For Each szLine As String In arrCmdLines
                            If Not szLine Is Nothing Then
                                ' Success is any line that contains "ok" in any letter case.
                                If szLine.ToLower.IndexOf("ok") > -1 Then
                                    bOkRuleAdded = True
                                End If
                            End If
                        Next
                    End If

                    If bOkRuleAdded Then
                        szRetInfo = szName & " Rule Added"
                    Else
                        ' On failure, netsh's lines are appended after the heading, one per line.
                        szRetInfo = "Failed To Add Rule: " & szName
                        If Not arrCmdLines Is Nothing Then
                            For Each szLine As String In arrCmdLines
                                If Not szLine Is Nothing Then
                                    If szRetInfo.Length > 0 Then
                                        szRetInfo &= vbNewLine
                                    End If
                                    szRetInfo &= szLine
                                End If
                            Next
                        End If
                    End If


                Else
                    szRetInfo = "Failed To Run Dos Command 2"
                End If


            ElseIf bAlreadyExists Then
                szRetInfo = szName & " Already Exists"
            Else
                ' Neither phrase was found, so the raw netsh output is returned one line per
                ' entry; with no output the result is an empty string.
                If Not arrCmdLines Is Nothing Then
                    For Each szLine As String In arrCmdLines
                        If Not szLine Is Nothing Then
                            If szRetInfo.Length > 0 Then
                                szRetInfo &= vbNewLine
                            End If
                            szRetInfo &= szLine
                        End If
                    Next
                End If
            End If

        Else
            szRetInfo = "Failed To Run Dos Command"
        End If


        Return szRetInfo
    End Function

    ''' <summary>
    ''' Writes "&lt;szCmd&gt; &lt;szParams&gt; &gt; &lt;base&gt;_OutPut.txt" into
    ''' &lt;base&gt;_OutPut.bat, where base is szCmd's file name without extension (netsh.exe gives
    ''' netsh_OutPut.bat). It runs the batch hidden with Shell and loads each non-empty output line
    ''' into arrLines. Both files are relative paths in the current directory; the batch is deleted
    ''' afterwards, but the output file stays until the next call for the same command. The result
    ''' is True on every path, so a failure shows only as missing lines. szParams must not be
    ''' Nothing.
    ''' </summary>
    Public Shared Function RunDOSCommand(ByVal szCmd As String, ByVal szParams As String, ByRef arrLines As ArrayList, ByVal bWaitForExit As Boolean) As Boolean
        Dim bRetOK As Boolean

        bRetOK = True

        Dim szCmdFileName As String
        Dim szOutputFileName As String
        Dim szExt As String
        ' szExt holds the file name without its extension and is the shared prefix of both
        ' temporary files.
        szExt = Path.GetFileNameWithoutExtension(szCmd)
        szOutputFileName = szExt & "_OutPut.txt"
        szCmdFileName = szExt & "_OutPut.bat"

        ' Files left from an earlier run are removed first, so the lines read below cannot come
        ' from a previous command.
        cUtilities.DeleteFile(szOutputFileName)
        cUtilities.DeleteFile(szCmdFileName)

        ' A Nothing list is replaced and an existing one is emptied, so the caller gets only this
        ' run's lines.
        If arrLines Is Nothing Then
            arrLines = New ArrayList
        Else
            arrLines.Clear()
        End If

        Dim fs As IO.StreamWriter = cUtilities.OpenStreamWriter(szCmdFileName, False, False)
        If Not fs Is Nothing Then
            Dim szLine As String
            szLine = szCmd
            If szParams.Length > 0 Then
                szLine &= " " & szParams
            End If
            ' Only standard output is redirected; text the command writes to standard error does
            ' not reach the file.
            fs.WriteLine(szLine & " > " & szOutputFileName)
            cUtilities.CloseStreamWriter(fs)
        End If

        Try
            ' Launch errors are swallowed; the missing output file then leaves arrLines empty.
            Shell(szCmdFileName, AppWinStyle.Hide, bWaitForExit)
        Catch ex As Exception
        End Try

        ' Without waiting, a fixed one-second pause is the only delay before the file is read, so
        ' a slower command can leave the list partial or empty.
        If Not bWaitForExit Then
            System.Threading.Thread.Sleep(1000)
        End If

        Dim ss As IO.StreamReader


        If (FileExists(szOutputFileName)) Then
            ss = cUtilities.OpenFileStreamReader(szOutputFileName)
            If Not ss Is Nothing Then
                Dim szload As String = String.Empty
                While Not szload Is Nothing
                    szload = ss.ReadLine
                    If Not szload Is Nothing Then
                        If szload.Length > 0 Then
                            arrLines.Add(szload)
                        End If
                    End If
                End While
                cUtilities.CloseStreamReader(ss)
            End If
        End If

        cUtilities.DeleteFile(szCmdFileName)

        Return bRetOK
    End Function

#End Region

#Region "Date Functions "

    ''' <summary>
    ''' Parses day/month/year text split on "/", or failing that on "-". The Date constructor
    ''' converts each part to Integer implicitly. Any other shape, a non-numeric part or an
    ''' impossible date leaves dtRet at its default, DateTime.MinValue. A time after the year makes
    ''' the year part fail to convert, so that text also returns the default.
    ''' </summary>
    Public Shared Function StringToDate(ByVal szDate As String) As DateTime
        Dim arrData() As String
        Dim dtRet As DateTime
        Dim szDay As String
        Dim szMonth As String
        Dim szYear As String

        arrData = szDate.Split(New Char() {"/"c})
        ' "/" is used only when it yields exactly three parts; otherwise "-" is tried, so text
        ' mixing both separators gives the default.
        If arrData.Length = 3 Then
            szDay = arrData(0)
            szMonth = arrData(1)
            szYear = arrData(2)
            Try
                dtRet = New Date(szYear, szMonth, szDay, 0, 0, 0)
            Catch ex As Exception
            End Try
        Else
            arrData = szDate.Split(New Char() {"-"c})
            If arrData.Length = 3 Then
                szDay = arrData(0)
                szMonth = arrData(1)
                szYear = arrData(2)
                Try
                    dtRet = New Date(szYear, szMonth, szDay, 0, 0, 0)
                Catch ex As Exception
                End Try
            End If
        End If

        Return dtRet
    End Function


    ''' <summary>
    ''' Reads year-month-day text such as the date part of an ISO 8601 timestamp: when the text
    ''' contains exactly one "T", only what precedes it is kept. At least three "-" parts are
    ''' needed, and parts after the day are ignored. Failures return the default DateTime.
    ''' </summary>
    Public Shared Function StringToDateYYMMDD(ByVal szDate As String) As DateTime
        Dim arrData() As String
        Dim dtRet As DateTime
        Dim szDay As String
        Dim szMonth As String
        Dim szYear As String

        Dim szDateOnly As String = szDate

        Dim arrData2() As String = szDate.Split(New Char() {"T"c})
        If arrData2.Length = 2 Then
            szDateOnly = arrData2(0)
        End If

        arrData = szDateOnly.Split(New Char() {"-"c})
        If arrData.Length >= 3 Then
            szDay = arrData(2)
            szMonth = arrData(1)
            szYear = arrData(0)
            Try
                dtRet = New Date(szYear, szMonth, szDay, 0, 0, 0)
            Catch ex As Exception
            End Try
        End If

        Return dtRet
    End Function


    ''' <summary>
    ''' Like StringToDate but month first: "3/4/yyyy" is read as month 3, day 4.
    ''' </summary>
    Public Shared Function StringToDate_USFormatString(ByVal szDate As String) As DateTime
        Dim arrData() As String
        Dim dtRet As DateTime
        Dim szDay As String
        Dim szMonth As String
        Dim szYear As String

        arrData = szDate.Split(New Char() {"/"c})
        If arrData.Length = 3 Then
            szMonth = arrData(0)
            szDay = arrData(1)
            szYear = arrData(2)
            Try
                dtRet = New Date(szYear, szMonth, szDay, 0, 0, 0)
            Catch ex As Exception
            End Try
        Else
            arrData = szDate.Split(New Char() {"-"c})
            If arrData.Length = 3 Then
                szMonth = arrData(0)
                szDay = arrData(1)
                szYear = arrData(2)
                Try
                    dtRet = New Date(szYear, szMonth, szDay, 0, 0, 0)
                Catch ex As Exception
                End Try
            End If
        End If

        Return dtRet
    End Function

    ''' <summary>
    ''' Combines the calendar date of dtDate with a time read from szTime, discarding dtDate's own
    ''' time. Text ending in AM or PM, in any case, must be "h:mm" without seconds; other text must
    ''' be "h:m:s". Example: "7:45pm" gives 19:45, "12:10AM" gives 00:10, and "12:30PM" stays 12:30.
    ''' Any other shape or an out-of-range part returns the default DateTime, not dtDate.
    ''' </summary>
    Public Shared Function StringToTime(ByVal dtDate As DateTime, ByVal szTime As String) As DateTime
        ' This split serves only the 24-hour branch; the AM/PM branch splits again after the
        ' suffix is removed.
        Dim arrData() As String = szTime.Split(New Char() {":"c})
        Dim dtRet As DateTime
        Dim szHour As String
        Dim szMin As String
        Dim szSec As String

        Dim szAMPM = String.Empty
        If szTime.ToUpper.EndsWith("AM") Then
            szAMPM = "AM"
            ' Mid is 1-based, so Mid(szTime, 1, Length - 2) drops the last two characters.
            szTime = Mid(szTime, 1, szTime.Length - 2)
        End If
        If szTime.ToUpper.EndsWith("PM") Then
            szAMPM = "PM"
            szTime = Mid(szTime, 1, szTime.Length - 2)
        End If

        If szAMPM.Length > 0 Then
            arrData = szTime.Split(New Char() {":"c})
            If arrData.Length = 2 Then
                szHour = arrData(0)
                szMin = arrData(1)
                Dim iHour As Integer = StringToInt(szHour)
                Dim iMin As Integer = StringToInt(szMin)

                ' PM adds 12 to hours 1-11 and leaves 12 as noon; AM maps hour 12 to midnight, 0.
                If szAMPM = "PM" Then
                    If iHour < 12 Then
                        iHour += 12
                    End If
                ElseIf iHour = 12 Then
                    iHour = 0
                End If
                Try
                    dtRet = New Date(dtDate.Year, dtDate.Month, dtDate.Day, iHour, iMin, 0)
                Catch ex As Exception
                End Try
            End If
        Else
            ' Without a suffix the seconds are required, so "14:05" splits into two parts and
            ' returns the default.
            If arrData.Length = 3 Then
                szHour = arrData(0)
                szMin = arrData(1)
                szSec = arrData(2)
                Try
                    dtRet = New Date(dtDate.Year, dtDate.Month, dtDate.Day, szHour, szMin, szSec)
                Catch ex As Exception
                End Try
            End If
        End If

        Return dtRet
    End Function
#End Region

#Region "Win Update"
    ''' <summary>
    ''' Runs two update triggers in order and waits for each. First is a batch calling wuauclt.exe
    ''' with /resetauthorization /detectnow /updatenow. Second is a VBScript that creates the
    ''' Microsoft.Update.AutoUpdate COM object and calls DetectNow. szErr holds the message of the
    ''' last launch exception, if any, and the function returns True on every path.
    ''' </summary>
    Public Shared Function CheckWindowsUpdateAtEOD(ByVal szAppPath As String, ByRef szErr As String) As Boolean
        Dim bRet As Boolean = True

        cUtilities.DeleteFile("RunWinUpd.Bat")

        ' Both branches clear szErr, so any text the caller passed in is discarded.
        If szErr Is Nothing Then
            szErr = String.Empty
        Else
            szErr = String.Empty
        End If

        Dim fs As IO.StreamWriter = cUtilities.OpenStreamWriter("RunWinUpd.Bat", False, False)
        If Not fs Is Nothing Then
            fs.WriteLine("wuauclt.exe /resetauthorization /detectnow /updatenow")
            cUtilities.CloseStreamWriter(fs)
        End If

        Try
            Shell("RunWinUpd.Bat", AppWinStyle.Hide, True)
        Catch ex As Exception
            szErr = ex.Message
        End Try

        cUtilities.DeleteFile("RunWinUpd.vbs")
        fs = cUtilities.OpenStreamWriter("RunWinUpd.vbs", False, False)
        If Not fs Is Nothing Then
            fs.WriteLine("Set automaticUpdates = CreateObject(""Microsoft.Update.AutoUpdate"")")
            fs.WriteLine("automaticUpdates.DetectNow()")
            cUtilities.CloseStreamWriter(fs)
        End If

        Try
            ' The .vbs is opened through cmd.exe /C so its file association picks the script host.
            Shell("cmd.exe /C RunWinUpd.vbs", AppWinStyle.Hide, True)
        Catch ex As Exception
            szErr = ex.Message
        End Try

        Return bRet
    End Function
#End Region

#Region "Shell chkdsk Dos"
    ''' <summary>
    ''' Runs ChkDsk.exe without repair switches through a batch that redirects its report to
    ''' DiskOutput.txt, then scans the report. It returns False with szErr set when a line says
    ''' access is denied, asks for a /f run, or says read-only mode cannot continue. An empty or
    ''' missing report replaces szErr with the "Could Not Run" message, but the result stays True.
    ''' </summary>
    Public Shared Function Chkdsk(ByVal szAppPath As String, ByRef szErr As String) As Boolean
        Dim bRet As Boolean = True

        cUtilities.DeleteFile("DiskOutput.txt")
        cUtilities.DeleteFile("RunChkDsk.Bat")

        If szErr Is Nothing Then
            szErr = String.Empty
        Else
            szErr = String.Empty
        End If

        Dim fs As IO.StreamWriter = cUtilities.OpenStreamWriter("RunChkDsk.Bat", False, False)
        If Not fs Is Nothing Then
            fs.WriteLine("ChkDsk.exe > DiskOutput.txt")
            cUtilities.CloseStreamWriter(fs)
        End If

        Try
            Shell("RunChkDsk.Bat", AppWinStyle.Hide, True)
        Catch ex As Exception
            szErr = ex.Message
        End Try


        Dim ss As IO.StreamReader
        Dim lLineCounter As Long = 0
        Dim bRunChkDsk As Boolean = False

        ' DiskOutput.txt is deleted at the start, so if it exists here, this run's redirect
        ' created it.
        If (FileExists("DiskOutput.txt")) Then
            ss = cUtilities.OpenFileStreamReader("DiskOutput.txt")
            If Not ss Is Nothing Then
                Dim szload As String = String.Empty
                While Not szload Is Nothing
                    szload = ss.ReadLine
                    If Not szload Is Nothing Then
                        If szload.Length > 0 Then
                            lLineCounter += 1

                            ' Phrases are matched in lower case against English chkdsk text. The
                            ' loop exits at the first matching line, so szErr describes the
                            ' earliest problem.
                            If szload.ToLower.IndexOf("chkdsk cannot continue in read-only mode") > -1 Then
                                bRunChkDsk = True
                            End If

                            If szload.ToLower.IndexOf("run chkdsk with the /f") > -1 Then
                                bRunChkDsk = True
                            End If

                            ' The access-denied test runs before the bRunChkDsk test, so that
                            ' line's own text becomes szErr instead of the generic disk message.
                            If szload.ToLower.IndexOf("access denied") > -1 Then
                                szErr = szload
                                bRet = False
                                Exit While
                            End If

                            If bRunChkDsk Then
                                szErr = "Errors Detected With Disk"
                                bRet = False
                                Exit While
                            End If

                        End If
                    End If
                End While
                cUtilities.CloseStreamReader(ss)
            End If
        Else
            szErr = "Failed To Open OutPut From ChkDsk"
        End If

        cUtilities.DeleteFile("RunChkDsk.Bat")

        ' This runs after the scan, so it overwrites "Failed To Open OutPut From ChkDsk" when the
        ' report file was missing.
        If lLineCounter = 0 Then
            szErr = "Could Not Run ChkDsk.exe Check That The File Exists"
        End If

        Return bRet
    End Function
#End Region

#Region "Base Util"

    ''' <summary>
    ''' Ensures a non-empty path ends with "\" so a file name can be appended: "C:\Data" becomes
    ''' "C:\Data\". Nothing becomes an empty string, and an empty string gets no slash.
    ''' </summary>
    Public Shared Sub CheckForLastSlash(ByRef szFile As String)
        If szFile Is Nothing Then
            szFile = String.Empty
        End If

        If szFile.Length > 0 Then
            If Mid(szFile, szFile.Length, 1) <> "\" Then
                szFile &= "\"
            End If
        End If
    End Sub

#End Region

#Region "Port Does Not Exist"
    ''' <summary>
    ''' Returns True when the text contains "does not exist" or "port name is invalid", ignoring
    ''' case; Nothing or empty text gives False.
    ''' </summary>
    Public Shared Function PortDoesNotExists(ByVal szException As String) As Boolean
        If Not szException Is Nothing Then
            If szException.Length > 0 Then
                If szException.ToLower.IndexOf("does not exist") <> -1 Then
                    Return True
                End If

                If szException.ToLower.IndexOf("port name is invalid") <> -1 Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function
#End Region

#Region "Open Stream Writer With Encoding"
    ''' <summary>
    ''' Opens a file for writing in up to five attempts 300 ms apart, and on success writes the name
    ''' actually opened back into szFileName. With bAppendTrys and a "." in the name, attempts 2 to
    ''' 5 use "name(i).ext"; otherwise every attempt reuses the same name. When bAppendIfExists is
    ''' False the file is deleted and overwritten. A Nothing encoding leaves StreamWriter's default,
    ''' UTF-8 without a byte order mark. The result is Nothing when all attempts fail.
    ''' </summary>
    Public Shared Function OpenStreamWriter(ByRef szFileName As String, ByVal bAppendIfExists As Boolean, ByVal bAppendTrys As Boolean, ByVal encoding As System.Text.Encoding) As System.IO.StreamWriter
        Dim fs As System.IO.StreamWriter
        Dim szNewFileName As String
        Dim i As Integer
        Dim iDecPlace As Integer

        fs = Nothing

        szNewFileName = String.Empty
        For i = 1 To 5
            If i = 1 Then
                szNewFileName = szFileName
            Else
                iDecPlace = -1
                If bAppendTrys Then
                    ' IndexOf finds the first "." while GetExtension takes the text after the last
                    ' one, so "a.b.txt" becomes "a(2).txt" on the second attempt.
                    iDecPlace = szFileName.IndexOf(".")
                End If
                If iDecPlace <> -1 Then
                    szNewFileName = Mid(szFileName, 1, iDecPlace)
                    szNewFileName &= "(" & i & ")"
                    szNewFileName &= Path.GetExtension(szFileName)
                Else
                    szNewFileName = szFileName
                End If
            End If

            If Not bAppendIfExists Then
                DeleteFile(szNewFileName)
            Else
                ' Sleep(0) only yields the thread; in append mode the existing file is kept.
                System.Threading.Thread.Sleep(0)
            End If

            If encoding Is Nothing Then
                Try
                    fs = New System.IO.StreamWriter(szNewFileName, bAppendIfExists)
                Catch ex As Exception
                    fs = Nothing
                End Try
            Else
                Try
                    fs = New System.IO.StreamWriter(szNewFileName, bAppendIfExists, encoding)
                Catch ex As Exception
                    fs = Nothing
                End Try
            End If

            If Not fs Is Nothing Then
                szFileName = szNewFileName
                Exit For
            Else
                ' The pause follows only a failed attempt, so five failures cost about 1.5
                ' seconds.
                System.Threading.Thread.Sleep(300)
            End If
        Next
        Return fs
    End Function
#End Region

#Region "Round To 10 Or 5"
    ''' <summary>
    ''' Moves the hundredths digit onto 0 or 5 for a sale: 1 and 2 drop to 0, 6 and 7 drop to 5, 3
    ''' and 4 rise to 5, and 8 and 9 rise to the next 0. Example: 12.37 becomes 12.35 and 12.38
    ''' becomes 12.40. With bRefund the same step sizes apply with the opposite sign, and digits 0
    ''' and 5 are left unchanged.
    ''' </summary>
    Public Shared Function RoundTo10Or5(ByVal dblValue As Double, ByVal bRefund As Boolean) As Double
        Dim dblRet As Double

        ' Format uses the current culture, so where the decimal separator is not ".", the split
        ' yields one part and the value is returned unchanged.
        Dim arrData() As String = Format(dblValue, "#0.00000000").Split(New Char() {"."c})
        If arrData.Length = 2 Then
            Dim szCents As String = arrData(1)
            szCents = szCents.PadLeft(2, "0"c)
            If szCents.Length > 2 Then
                szCents = Mid(szCents, 1, 2)
            End If

            Dim iLen As Integer = szCents.Length
            Dim chars() As Char = szCents.ToCharArray
            Dim dblAdd As Double = 0.0

            ' chars(1) is the hundredths digit; the format always produces eight decimals, so both
            ' characters exist.
            Select Case chars(1)
                Case "1"c
                    If bRefund Then
                        dblAdd = 0.01
                    Else
                        dblAdd = -0.01
                    End If
                Case "2"c
                    If bRefund Then
                        dblAdd = 0.02
                    Else
                        dblAdd = -0.02
                    End If
                Case "6"c
                    If bRefund Then
                        dblAdd = 0.01
                    Else
                        dblAdd = -0.01
                    End If
                Case "7"c
                    If bRefund Then
                        dblAdd = 0.02
                    Else
                        dblAdd = -0.02
                    End If
                Case "3"c
                    If bRefund Then
                        dblAdd = -0.02
                    Else
                        dblAdd = 0.02
                    End If
                Case "4"c
                    If bRefund Then
                        dblAdd = -0.01
                    Else
                        dblAdd = 0.01
                    End If
                Case "8"c
                    If bRefund Then
                        dblAdd = -0.02
                    Else
                        dblAdd = 0.02
                    End If
                Case "9"c
                    If bRefund Then
                        dblAdd = -0.01
                    Else
                        dblAdd = 0.01
                    End If
            End Select

            ' The sum is not rounded again, so it can carry binary fraction noise.
            dblRet = dblValue + dblAdd
        Else
            dblRet = dblValue
        End If

        Return dblRet
    End Function
#End Region

#Region "Pad Stars"
    ''' <summary>
    ''' Builds iLen asterisks, so 3 gives "***"; zero or a negative length gives an empty string.
    ''' </summary>
    Public Shared Function PadStars(ByVal iLen As Integer) As String
        Dim szRet As String = String.Empty
        If iLen > 0 Then
            szRet = szRet.PadLeft(iLen, "*"c)
        End If
        Return szRet
    End Function
#End Region

#Region "Round Down"
    ''' <summary>
    ''' Truncates toward zero to dp decimals by cutting the decimal text: 3.14159 with dp 2 gives
    ''' 3.14, and -3.14159 gives -3.14. Rounding to 8 decimals first makes noise such as
    ''' 2.67999999999 read as 2.68 before the cut. Zero returns 0, and a dp of 0 or less drops all
    ''' decimals.
    ''' </summary>
    Public Shared Function RoundDown(ByVal dblValue As Double, ByVal dp As Integer) As Double
        Dim dblRet As Double
        dblRet = dblValue

        If dblValue <> 0 Then
            ' Invariant culture guarantees "." as the separator, which InStr and Double.Parse
            ' below rely on.
            Dim szNbr As String = Math.Round(dblValue, 8, MidpointRounding.AwayFromZero).ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' InStr is 1-based, so for "3.14159" iDecPos is 2 and Left(szNbr, 2) is "3.".
            Dim iDecPos As Long = InStr(1, szNbr, ".", CompareMethod.Text)
            If iDecPos > 0 Then
                ' This interim value is replaced by the parse below or by the Catch fallback.
                dblRet = Left(szNbr, iDecPos)
                Dim szStart As String = Left(szNbr, iDecPos)
                Dim szEnd As String = String.Empty
                If dp > 0 Then
                    szEnd = Mid(szNbr, iDecPos + 1, dp)
                Else
                    szEnd = "0"
                End If
                Dim szNew As String = szStart & szEnd
                Try
                    dblRet = Double.Parse(szNew, System.Globalization.CultureInfo.InvariantCulture)
                Catch ex As Exception
                    ' The fallback rounds normally, then steps 0.01 back toward zero if rounding
                    ' went past the value; the step is 0.01 for any dp.
                    dblRet = System.Math.Round(dblValue, dp)

                    If dblRet < 0 Then
                        If dblRet < dblValue Then
                            dblRet += 0.01
                        End If
                    Else
                        If dblRet > dblValue Then
                            dblRet -= 0.01
                        End If
                    End If

                End Try
            Else
                ' Text with no ".", such as a whole number or exponent form like "1E+20", is
                ' converted back with Val.
                dblRet = Val(szNbr)
            End If
        Else
            dblRet = 0
        End If

        Return dblRet
    End Function
#End Region

#Region "Get Licence URL"
    ''' <summary>
    ''' Returns the text ReadFileLine gives for LicenceURL.txt when it is longer than five
    ''' characters, otherwise a built-in host name. szAppPath is joined by plain concatenation, so
    ''' it needs a trailing separator, which CheckForLastSlash provides.
    ''' </summary>
    Public Shared Function GetLicenceURL(ByVal szAppPath As String) As String
        Dim szURL As String = ReadFileLine(szAppPath & "LicenceURL.txt")
        If szURL.Length > 5 Then
            Return szURL
        Else
            Return "keys.vendor.example"
        End If
    End Function
#End Region

#Region "Hash"
    ''' <summary>
    ''' Trims the text, hashes its UTF-8 bytes with SHA-512 and returns 128 upper-case hex
    ''' characters. Leading and trailing spaces therefore do not affect the hash, and Nothing input
    ''' throws at Trim.
    ''' </summary>
    Public Shared Function GenerateHash(strText As [String]) As [String]
        strText = strText.Trim()
        Dim algorithm As SHA512 = SHA512.Create()
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(strText)
        Dim hash As Byte() = algorithm.ComputeHash(bytes)
        Dim stringBuilder As New StringBuilder()
        For count As Integer = 0 To hash.Length - 1
            stringBuilder.Append(hash(count).ToString("X2"))
        Next
        algorithm.Clear()
        Return stringBuilder.ToString()
    End Function
#End Region

#Region "Create Sha1256"

    ''' <summary>
    ''' Hashes the UTF-8 bytes of text followed directly by password with SHA-1 and returns 40
    ''' lower-case hex characters. With no separator, ("ab", "c") and ("a", "bc") hash alike. Any
    ''' exception yields an empty string.
    ''' </summary>
    Public Shared Function CreateSHA1Hash(ByVal text As String, password As String) As String

        Dim sha1Hash = [String].Empty
        Try
            Dim textToHash As Byte() = System.Text.Encoding.UTF8.GetBytes(text + password)

            Dim hash As Byte() = System.Security.Cryptography.SHA1.Create().ComputeHash(textToHash)

            Dim hashLower As String = [String].Empty
            For i As Integer = 0 To hash.Length - 1
                hashLower += hash(i).ToString("x2", CultureInfo.InvariantCulture).ToLowerInvariant()
            Next
            sha1Hash = hashLower
        Catch e As Exception

        End Try

        Return sha1Hash

    End Function
#End Region

#Region "CreateSha1256"

    ''' <summary>
    ''' Returns the SHA-256 of the UTF-8 bytes as 64 lower-case hex characters, or an empty string
    ''' when hashing throws, as it does for Nothing text.
    ''' </summary>
    Public Shared Function CreateSHA256Hash(ByVal text As String) As String
        Dim sha256Hash As [String] = [String].Empty
        Try
            Dim textToHash As Byte() = System.Text.Encoding.UTF8.GetBytes(text)


            Dim hash As Byte() = System.Security.Cryptography.SHA256.Create().ComputeHash(textToHash)


            Dim hashLower As [String] = [String].Empty
            For i As Integer = 0 To hash.Length - 1
                hashLower += hash(i).ToString("x2", CultureInfo.InvariantCulture).ToLowerInvariant()
            Next
            sha256Hash = hashLower
        Catch e As Exception
        End Try
        Return sha256Hash
    End Function


#End Region

#Region "UTF8String"
    ''' <summary>
    ''' Re-encodes with the system default encoding and decodes those bytes as UTF-8, which repairs
    ''' UTF-8 text that was read as ANSI: on a Windows-1252 system, "Ã©" becomes "é". Nothing or
    ''' empty input gives an empty string. Text that was not mis-read this way can come back
    ''' altered.
    ''' </summary>
    Public Shared Function UTF8String(ByVal szString As String) As String
        Dim szRet As String = String.Empty

        If Not szString Is Nothing Then
            If szString.Length > 0 Then
                Try
                    Dim newBytes As Byte() = System.Text.Encoding.Default.GetBytes(szString)
                    szRet = System.Text.Encoding.UTF8.GetString(newBytes)
                Catch ex As Exception
                    'Possible Mixed Language String Will Get Exception
                    szRet = szString
                End Try
            End If
        End If

        Return szRet
    End Function

#End Region

#Region "Url Encode "
    ''' <summary>
    ''' UrlEncode copies these characters unchanged: ASCII letters, digits, "-", "_", "." and "~".
    ''' </summary>
    Private Shared unreservedChars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~"

    ''' <summary>
    ''' Percent-encodes every other character by its UTF-16 code, not its UTF-8 bytes. A space
    ''' becomes "%20", "é" becomes "%E9", and a code above FF gives more than two hex digits, so "€"
    ''' becomes "%20AC". Nothing input throws in the For Each.
    ''' </summary>
    Public Shared Function UrlEncode(value As String) As String
        Dim result As New StringBuilder()

        For Each symbol As Char In value
            If unreservedChars.IndexOf(symbol) <> -1 Then
                result.Append(symbol)
            Else
                result.Append("%" & [String].Format("{0:X2}", Convert.ToInt32(symbol)))
            End If
        Next

        Return result.ToString()
    End Function

    Public Shared Function UrlEncode2(ByVal value As String) As String
        ' HttpUtility encodes UTF-8 bytes, writes a space as "+" and uses lower-case hex, so its
        ' output differs from UrlEncode for the same text.
        Return System.Web.HttpUtility.UrlEncode(value, System.Text.Encoding.UTF8)
    End Function

    Public Shared Function UrlEncode3(ByVal value As String) As String
        Return System.Web.HttpUtility.UrlEncode(value)
    End Function

#End Region

#Region "Round  Up "
    ''' <summary>
    ''' Rounds away from zero to dp decimals: 2.341 with dp 2 gives 2.35, and -2.341 gives -2.35.
    ''' Zero, and values that already have dp or fewer decimals, are returned unchanged.
    ''' </summary>
    Public Shared Function RoundUp(ByVal dblValue As Double, ByVal dp As Integer) As Double
        Dim dblRet, dblValueUp As Double
        Dim bNeg As Boolean = False
        Dim dblRetStore As Double = 0.0

        If dblValue <> 0 Then
            Dim arrCheck() As String
            ' Formatting with up to 16 invariant-culture decimals shows whether the value already
            ' fits: 2.5 with dp 2 splits into "2" and "5", length 1, so it is returned as is.
            arrCheck = dblValue.ToString("#0.################", System.Globalization.CultureInfo.InvariantCulture).Split(New Char() {"."c})
            If arrCheck.Length = 2 Then
                If Not arrCheck(1) Is Nothing Then
                    If arrCheck(1).Length <= dp Then
                        Return dblValue
                    End If
                End If
            End If

            ' Ceiling rounds toward positive infinity, so the sign is removed first and restored
            ' after; this moves negatives away from zero as well.
            If dblValue < 0 Then
                bNeg = True
                dblValue *= -1
            End If

            ' Example: 2.341 * 100 = 234.1, whose ceiling is 235, and dividing by 100 gives 2.35.
            dblValueUp = Math.Ceiling((dblValue * Math.Pow(10, dp))) / Math.Pow(10, dp)
            If bNeg Then
                dblValueUp *= -1
            End If

            ' Formatting to at most 16 decimals and parsing back clears noise from the division.
            ' Both steps use the current culture, so they agree; if parsing fails the unformatted
            ' value is kept.
            Dim szValue As String = dblValueUp.ToString("#0.################")
            Try
                dblRetStore = CDbl(szValue)
            Catch ex As Exception
                dblRetStore = dblValueUp
            End Try
        End If

        dblRet = dblRetStore
        Return dblRet
    End Function

#End Region


#Region "Not Updated for Windows So Beware Tabs *****************************************************8"

    ''' <summary>
    ''' Opens the file for overwrite with objEncoding, deleting it before each of up to five
    ''' attempts 300 ms apart. iDecPlace is always -1, so every retry uses the same name and
    ''' szFileName comes back unchanged. A Nothing encoding makes the constructor throw, so every
    ''' attempt fails and Nothing is returned.
    ''' </summary>
    Public Shared Function OpenStreamWriter(ByRef szFileName As String, ByVal objEncoding As System.Text.Encoding) As System.IO.StreamWriter
        Dim fs As System.IO.StreamWriter
        Dim szNewFileName As String
        Dim i As Integer
        Dim iDecPlace As Integer

        fs = Nothing

        szNewFileName = String.Empty
        For i = 1 To 5
            If i = 1 Then
                szNewFileName = szFileName
            Else
                iDecPlace = -1
                If iDecPlace <> -1 Then
                    szNewFileName = Mid(szFileName, 1, iDecPlace)
                    szNewFileName &= "(" & i & ")"
                    szNewFileName &= Path.GetExtension(szFileName)
                Else
                    szNewFileName = szFileName
                End If
            End If

            cUtilities.DeleteFile(szNewFileName)
            Try
                fs = New System.IO.StreamWriter(szNewFileName, False, objEncoding)
            Catch ex As Exception
                fs = Nothing
            End Try

            If Not fs Is Nothing Then
                szFileName = szNewFileName
                Exit For
            Else
                System.Threading.Thread.Sleep(300)
            End If
        Next
        Return fs
    End Function

    ''' <summary>
    ''' Follows the same retry and renaming rules as the four-argument overload but always writes
    ''' with Encoding.Default. RunDOSCommand and the batch writers above use this overload, so batch
    ''' text is written in that encoding.
    ''' </summary>
    Public Shared Function OpenStreamWriter(ByRef szFileName As String, ByVal bAppendIfExists As Boolean, ByVal bAppendTrys As Boolean) As System.IO.StreamWriter
        Dim fs As System.IO.StreamWriter
        Dim szNewFileName As String
        Dim i As Integer
        Dim iDecPlace As Integer

        fs = Nothing

        szNewFileName = String.Empty
        For i = 1 To 5
            If i = 1 Then
                szNewFileName = szFileName
            Else
                iDecPlace = -1
                If bAppendTrys Then
                    iDecPlace = szFileName.IndexOf(".")
                End If
                If iDecPlace <> -1 Then
                    szNewFileName = Mid(szFileName, 1, iDecPlace)
                    szNewFileName &= "(" & i & ")"
                    szNewFileName &= Path.GetExtension(szFileName)
                Else
                    szNewFileName = szFileName
                End If
            End If

            If Not bAppendIfExists Then
                DeleteFile(szNewFileName)
            Else
                System.Threading.Thread.Sleep(0)
            End If

            Try
                fs = New System.IO.StreamWriter(szNewFileName, bAppendIfExists, System.Text.Encoding.Default)
            Catch ex As Exception
                fs = Nothing
            End Try

            If Not fs Is Nothing Then
                szFileName = szNewFileName
                Exit For
            Else
                System.Threading.Thread.Sleep(300)
            End If
        Next
        Return fs
    End Function

    ''' <summary>
    ''' Returns only the remainder through iRemain and discards the quotient. The remainder takes
    ''' the dividend's sign: (17, 5) gives 2 and (-17, 5) gives -2. A zero divisor throws
    ''' DivideByZeroException.
    ''' </summary>
    Public Shared Sub DivRem(ByVal iInt1 As Integer, ByVal iInt2 As Integer, ByRef iRemain As Integer)
        Math.DivRem(iInt1, iInt2, iRemain)
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing for a Nothing writer or a failed write, so the caller must
    ''' check the result to notice a lost line.
    ''' </summary>
    Public Shared Function WriteLine(ByVal fs As System.IO.StreamWriter, ByVal szLine As String) As Boolean
        Dim bRet As Boolean = True

        If Not fs Is Nothing Then
            Try
                fs.WriteLine(szLine)
            Catch ex As Exception
                bRet = False
            End Try
        Else
            bRet = False
        End If

        Return bRet
    End Function

#End Region

End Class
