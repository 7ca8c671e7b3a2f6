Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports System.ComponentModel


Partial Public Class cUtilities

    ''' <summary>
    ''' Matching is on the module file name only, ignoring case. A name is added once for every
    ''' running instance that activates, so it can appear several times. A failed activation is
    ''' skipped and its name is not added.
    ''' </summary>
    Public Shared Function ActivateProcesses(ByVal arrApps() As String) As ArrayList

        Dim arrResult As New ArrayList
        If (Not arrApps Is Nothing) Then
            If (arrApps.Length > 0) Then

                Dim szApp As String
                For Each objProcess As Process In Process.GetProcesses

                    ' module name
                    Try
                        ' MainModule throws for processes this one may not inspect, such as other
                        ' users' or system processes. Those are treated as having no name and
                        ' skipped.
                        szApp = objProcess.MainModule.ModuleName
                    Catch ex As Exception
                        szApp = String.Empty
                    End Try

                    If (szApp.Length > 0) Then

                        For Each szTemp As String In arrApps

                            ' 23Jul13 - szTemp may contain the full path
                            If (szApp.ToLower = Path.GetFileName(szTemp).ToLower) Then

                                ' activate
                                Try
                                    AppActivate(objProcess.Id)
                                    arrResult.Add(szApp)
                                Catch ex As Exception

                                End Try

                            End If
                        Next

                    End If

                    ' Each Process from GetProcesses holds a handle, so it is released whether it
                    ' matched or not.
                    objProcess.Dispose()
                Next
            End If
        End If

        Return arrResult

    End Function

    ''' <summary>
    ''' The result has one entry per running instance, so its count gives the number of copies
    ''' running, not just whether the program is running.
    ''' </summary>
    Public Shared Function AppLoaded(ByVal arrApps() As String) As ArrayList

        Dim arrResult As New ArrayList
        If (Not arrApps Is Nothing) Then
            If (arrApps.Length > 0) Then

                Dim szApp As String
                For Each objProcess As Process In Process.GetProcesses

                    ' module name
                    Try
                        szApp = objProcess.MainModule.ModuleName
                    Catch ex As Exception
                        szApp = String.Empty
                    End Try

                    If (szApp.Length > 0) Then

                        For Each szTemp As String In arrApps

                            ' 23Jul13 - szTemp may contain the full path
                            If (szApp.ToLower = Path.GetFileName(szTemp).ToLower) Then

                                ' store
                                Try
                                    arrResult.Add(szApp)
                                Catch ex As Exception

                                End Try

                            End If
                        Next

                    End If

                    objProcess.Dispose()
                Next
            End If
        End If

        Return arrResult

    End Function

    Public Shared Function DirectoryExists(ByVal szDir As String) As Boolean

        Dim bReturn As Boolean = False

        ' check directory exists?
        ' we need to trap any exceptions here
        Try
            bReturn = Directory.Exists(szDir)
        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' fs is ByRef so the caller's variable is always cleared. A failed Close still disposes and
    ''' clears it, but returns False. A stream that is already Nothing returns True.
    ''' </summary>
    Public Shared Function CloseFileStream(ByRef fs As FileStream) As Boolean

        Dim bReturn As Boolean = True

        ' close / dispose the fiilestream
        If (Not (fs Is Nothing)) Then

            ' close
            Try
                fs.Close()
            Catch ex As Exception
                bReturn = False
            End Try

            ' dispose
            Try
                fs.Dispose()
            Catch ex As Exception

            End Try

            fs = Nothing

        End If

        Return bReturn

    End Function

    ' memory used by this process in MB
    Public Shared ReadOnly Property UsingMemory() As Double
        Get

            Dim dResult As Double
            Dim objProcess As Process = Nothing

            ' current process
            Try
                objProcess = Process.GetCurrentProcess
            Catch ex As Exception

            End Try

            If (Not objProcess Is Nothing) Then
                ' 1048576 bytes is 1 MB, so 157286400 bytes gives 150.00. If the current process
                ' cannot be read, the result is 0.
                dResult = Math.Round(objProcess.WorkingSet64 / 1048576, 2)
                objProcess.Dispose()
            End If

            ' round
            Return Math.Round(dResult, 2)

        End Get
    End Property

    ' the total physical memory of the computer in MB
    Public Shared ReadOnly Property ComputerMemory() As Integer
        Get
            Dim dTotalPhysicalMemory As Integer = 0

            Dim objComputerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo

            ' work this out
            Try
                ' CInt rounds to whole MB: 8589934592 bytes gives 8192. A result too large for an
                ' Integer gives 0.
                dTotalPhysicalMemory = CInt(objComputerInfo.TotalPhysicalMemory / 1024 / 1024)
            Catch ex As Exception
                dTotalPhysicalMemory = 0
            End Try

            Return dTotalPhysicalMemory

        End Get
    End Property

    ' convert seconds to days, hours, minutes and seconds!
    Public Shared Function TimeFromSeconds(ByVal iSeconds As Integer) As String

        ' For 90061 seconds this gives "1 Day 1 Hour 1 Minute 1 Second", and 3600 gives "1 Hour".
        ' Zero or negative input gives an empty string, because every negative part fails the ">
        ' 0" checks.
        Dim szReturn As String = String.Empty

        ' form timespan object
        Dim objTime As New TimeSpan(0, 0, iSeconds)

        ' days?
        If (objTime.Days > 0) Then
            If (szReturn.Length > 0) Then szReturn += " "
            If (objTime.Days > 1) Then
                szReturn += objTime.Days & " Days"
            Else
                szReturn += objTime.Days & " Day"
            End If
        End If

        ' hours?
        If (objTime.Hours > 0) Then
            If (szReturn.Length > 0) Then szReturn += " "
            If (objTime.Hours > 1) Then
                szReturn += objTime.Hours & " Hours"
            Else
                szReturn += objTime.Hours & " Hour"
            End If
        End If

        ' minutes?
        If (objTime.Minutes > 0) Then
            If (szReturn.Length > 0) Then szReturn += " "
            If (objTime.Minutes > 1) Then
                szReturn += objTime.Minutes & " Minutes"
            Else
                szReturn += objTime.Minutes & " Minute"
            End If
        End If

        ' seconds?
        If (objTime.Seconds > 0) Then
            If (szReturn.Length > 0) Then szReturn += " "
            If (objTime.Seconds > 1) Then
                szReturn += objTime.Seconds & " Seconds"
            Else
                szReturn += objTime.Seconds & " Second"
            End If
        End If

        Return szReturn

    End Function

    ' we want a copy of all files that match, GetFiles should take a single mask so can be called multiple times by
    ' this function
    Public Shared Function GetFilesEx(ByVal szFolder As String, ByVal szSearchMask As String) As String()

        ' Returns Nothing, not an empty array, when the folder is missing or the search fails, so
        ' callers must check for Nothing.
        Dim arrReturn() As String = Nothing

        ' see if the directory actually exists?
        If (System.IO.Directory.Exists(szFolder)) Then

            ' get files
            Try

                ' get files
                arrReturn = System.IO.Directory.GetFiles(szFolder, szSearchMask)

            Catch ex As Exception

            End Try

        End If

        ' returm
        Return arrReturn

    End Function

    ' strip out the directory name from a full file name
    Public Shared Function GetDirectoryName(ByVal szFullFile As String) As String

        Dim szReturn As String = String.Empty

        ' validate
        If (szFullFile Is Nothing) Then szFullFile = String.Empty

        ' get path
        Try
            ' Path.GetDirectoryName throws on an empty path, which is caught so an empty string
            ' comes back. For a root such as "C:\" it returns Nothing.
            szReturn = System.IO.Path.GetDirectoryName(szFullFile)
        Catch ex As Exception

        End Try

        Return szReturn

    End Function

    ' 17Sep12 - round down / round up times
    Public Shared Function RoundDownTime(ByVal dtDate As DateTime) As DateTime
        ' Seconds and sub-second ticks are dropped, and the result's Kind is always Unspecified
        ' whatever the input's Kind was.
        Return New DateTime(dtDate.Year, dtDate.Month, dtDate.Day, dtDate.Hour, dtDate.Minute, 0)
    End Function

    Public Shared Function RoundUpTime(ByVal dtDate As DateTime) As DateTime

        ' seconds?
        If dtDate.Second < 30 Then
            ' This rounds to the nearest minute: 10:15:29 gives 10:15 and 10:15:30 gives 10:16.
            ' Adding the minute afterwards lets 23:59:45 roll over to midnight of the next day.
            Return New DateTime(dtDate.Year, dtDate.Month, dtDate.Day, dtDate.Hour, dtDate.Minute, 0)
        Else
            ' round up - add 1 minute first
            Dim dtResult As New DateTime(dtDate.Year, dtDate.Month, dtDate.Day, dtDate.Hour, dtDate.Minute, 0)
            dtResult = dtResult.AddMinutes(1)
            Return dtResult
        End If

    End Function

    ' return the domain from a URL
    Public Shared Function GetDomainFromURL(ByVal szURL As String) As String

        Dim szReturn As String = String.Empty

        If (szURL Is Nothing) OrElse (szURL.Length = 0) Then
        Else

            szReturn = szURL

            ' find scheme first - http://
            Dim iPos As Integer

            iPos = szURL.IndexOf("://")

            ' if we have the scheme then remove that first
            If (iPos > -1) Then
                ' remove scheme
                Dim szTemp As String = Mid(szURL, iPos + 4)

                ' locate any folder
                Dim iPos2 As Integer = szTemp.IndexOf("/")

                ' folder present?
                If (iPos2 > -1) Then
                    ' strip to get the domain
                    szReturn = Mid(szTemp, 1, iPos2)
                Else
                    ' no folder - the rest is the domain
                    szReturn = szTemp
                End If

            End If

        End If

        Return szReturn

    End Function

    ' 11Jan09 - just want the URL not the folder path
    Public Shared Function GetURL(ByVal szURL As String) As String

        Dim szReturn As String = String.Empty

        If (Not szURL Is Nothing) AndAlso (szURL.Length > 0) Then

            Dim objUri As Uri = Nothing

            ' try to get the URL
            Try
                objUri = New Uri(szURL)
            Catch ex As Exception
                objUri = Nothing
            End Try

            ' url OK?
            If (Not objUri Is Nothing) Then
                If (Not objUri.Host Is Nothing) AndAlso (objUri.Host.Length > 0) Then
                    ' Only the scheme and host are kept. Port, path and query are dropped.
                    ' Relative or unparseable input, or a URI with an empty host such as a file
                    ' path, gives an empty string.
                    szReturn = objUri.Scheme & "://" & objUri.Host
                End If
            End If

        End If

        Return szReturn

    End Function

    ' Create folder if it does not exist
    Public Shared Function CreateFolder(ByVal szFolder As String) As Boolean

        Dim bExists As Boolean = False
        Dim bError As Boolean = False

        ' check directory exists?
        ' we need to trap any exceptions here
        Try
            bExists = Directory.Exists(szFolder)
        Catch ex As Exception
            bError = True
        End Try

        ' try creating if it does not exist
        If (bExists = False) Then
            Try
                ' CreateDirectory also creates any missing parent folders. If the existence check
                ' threw, creation is still attempted, but the result is False either way.
                Directory.CreateDirectory(szFolder)
            Catch ex As Exception
                bError = True
            End Try
        End If

        Return (bError = False)

    End Function

    ' encrypt with Public key
    Public Shared Function RSAEncrypt(ByVal DataToEncrypt() As Byte, ByVal RSAKeyInfo As RSAParameters, ByVal DoOAEPPadding As Boolean) As Byte()
        ' Only CryptographicException is turned into a Nothing result; other exceptions, for
        ' example from null data, reach the caller. Input must be smaller than the key: for a
        ' 2048-bit key at most 214 bytes with OAEP, or 245 bytes without.
        Try
            Dim RSA As New System.Security.Cryptography.RSACryptoServiceProvider
            Dim arrReturn() As Byte = Nothing

            ' Import the RSA Key information. This needs
            '  to include just the public key information.
            RSA.ImportParameters(RSAKeyInfo)

            ' Encrypt the passed byte array and specify OAEP padding.  
            '  OAEP padding is only available on Microsoft Windows XP or
            '  later.  
            arrReturn = RSA.Encrypt(DataToEncrypt, DoOAEPPadding)
            Return arrReturn

        Catch e As CryptographicException
            Console.WriteLine(e.Message)
            Return Nothing
        End Try
    End Function

    ' decrypt using private key
    Public Shared Function RSADecrypt(ByVal DataToDecrypt() As Byte, ByVal RSAKeyInfo As RSAParameters, ByVal DoOAEPPadding As Boolean) As Byte()
        ' DoOAEPPadding must match the value used when encrypting, otherwise decryption fails and
        ' Nothing is returned.
        Try

            Dim RSA As New System.Security.Cryptography.RSACryptoServiceProvider
            Dim arrReturn() As Byte = Nothing

            ' Import the RSA Key information. This needs
            '  to include the private key information.
            RSA.ImportParameters(RSAKeyInfo)

            ' Decrypt the passed byte array and specify OAEP padding.  
            '  OAEP padding is only available on Microsoft Windows XP or
            '  later.  

            arrReturn = RSA.Decrypt(DataToDecrypt, DoOAEPPadding)
            Return arrReturn

        Catch e As CryptographicException
            Console.WriteLine(e.ToString())
            Return Nothing
        End Try
    End Function

    ' return type of objects for a file
    Public Shared Function GetFileInfo(ByVal szFileName As String) As cFileInfoResult

        Dim objFileInfo As System.IO.FileInfo = Nothing
        Dim objResult As New cFileInfoResult

        Try
            ' The FileInfo constructor only checks the path format. A missing file does not throw
            ' here, so its times and age are still filled in from whatever FileInfo reports.
            objFileInfo = New System.IO.FileInfo(szFileName)
        Catch ex As Exception

        End Try

        If (Not objFileInfo Is Nothing) Then

            ' set
            objResult.m_dtLastWriteTime = objFileInfo.LastWriteTime
            objResult.m_dtCreateTime = objFileInfo.CreationTime

            ' age
            Try
                objResult.m_objAge = Date.Now - objResult.m_dtCreateTime
            Catch ex As Exception

            End Try

        End If

        Return objResult

    End Function

    ' file date
    Public Shared Function FileDate(ByVal szFileName As String) As Date

        Dim objFileInfo As System.IO.FileInfo = Nothing

        Try
            objFileInfo = New System.IO.FileInfo(szFileName)
        Catch ex As Exception

        End Try

        If (Not objFileInfo Is Nothing) Then
            Return objFileInfo.LastWriteTime
        Else
            ' This value is reached only when the path itself is rejected. A well-formed path to a
            ' missing file returns FileInfo's own value instead.
            Return New DateTime(1900, 1, 1)
        End If

    End Function

    ' 15Oct09 - pull a single structure from some data
    Public Shared Function GetTVL(ByRef szdata As String, ByRef szType As String) As String

        ' szdata is consumed. Each call removes one record from the caller's string and puts its
        ' type in szType, so repeated calls walk the records in order.
        Dim szData_TVL As String = ""

        ' lngth of passed data
        If (Not szdata Is Nothing) AndAlso (szdata.Length > 0) Then

            ' get TYPE
            Try
                szType = Mid(szdata, 1, 1)
            Catch ex As Exception
                szType = ""
            End Try

            ' type : we insist on the type so we can keep on going through the file
            ' if the file is corrupt then there is no way of knowingf where the next TVL structure starts
            ' if we encounter an error with any part of a TVL then we will stop the whole finger process
            ' we're scanning

            If (szType.Length > 0) Then

                ' get LENGTH
                Dim szLength As String
                Dim lLength As Long

                Try
                    szLength = Mid(szdata, 2, 2)
                    szLength = Trim(szLength)
                Catch ex As Exception
                    szLength = ""
                End Try

                ' validate - must be 2 bytes
                lLength = 0
                If (szLength.Length > 0) Then
                    ' The two length characters are trimmed first, so a space-padded length such
                    ' as " 5" still converts.
                    lLength = hextoLong(szLength)
                End If

                If (lLength > 0) Then

                    ' now get the full DATA if any
                    Try
                        ' Mid does not throw when the length runs past the end of the input. A
                        ' short final record comes back shorter than its stated length rather than
                        ' failing.
                        szData_TVL = Mid(szdata, 4, CInt(lLength))
                    Catch ex As Exception
                        szData_TVL = ""
                    End Try

                    ' strip off the current tvl from the data
                    ' each tvl will be at least 4 bytes - remember length is in bytes
                    Dim iPos As Integer
                    ' Each record is one type character, two length characters, then the data. For
                    ' "A05HELLO…" the length is 5, the data is "HELLO" and the rest of the input
                    ' starts at position 5 + 4 = 9, because Mid counts from 1.
                    iPos = CInt(lLength + 4)

                    Try
                        szdata = Mid(szdata, iPos)
                    Catch ex As Exception
                        szdata = ""
                    End Try

                Else
                    ' 23Apr13 - not a valid tlv
                    szType = ""
                    ' A zero or unreadable length clears both ByRef values, so a caller looping
                    ' until szdata is empty stops here. A corrupt record leaves no way to find
                    ' where the next one starts.
                    szdata = ""
                End If

            End If

        End If

        ' return tvl
        Return szData_TVL

    End Function


    Public Shared Property ScreenSaverEnabled() As Boolean
        Get
            Dim szScreenSaveActive As String = "0"
            Try
                ' GetValue returns the default only when the value is missing. A missing key gives
                ' Nothing, which is handled below.
                szScreenSaveActive = CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "0"))
            Catch ex As Exception
                szScreenSaveActive = "0"
            End Try

            If (szScreenSaveActive Is Nothing) Then szScreenSaveActive = "0"

            ' Only the exact text "1" counts as enabled.
            If (szScreenSaveActive = "1") Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Try
                If (value = True) Then
                    ' The value is written as a string, matching the type the getter reads back
                    ' with CStr. A failed write is ignored, so the setter can have no effect
                    ' without any error.
                    Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "1")
                Else
                    Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "0")
                End If

            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Shared Function ColourFromString(ByVal szTemp As String) As Color

        If (Not szTemp Is Nothing) AndAlso (szTemp.Length > 0) Then

            Dim iInt As Integer = 0
            Try
                iInt = CInt(szTemp)
            Catch ex As Exception
                iInt = 0
            End Try

            ' FromArgb takes alpha from the top byte, so "255" gives blue with alpha 0, which is
            ' fully transparent. Non-numeric text gives 0, transparent black.
            Return Color.FromArgb(iInt)

        End If

    End Function

    ' return the string value, or empty if nothing
    Public Shared Function StringValue(ByVal szTemp As String) As String

        If (szTemp Is Nothing) Then
            Return String.Empty
        Else
            Return szTemp
        End If

    End Function

    Public Shared Function DateFromTicks(ByVal lTicks As Long) As DateTime

        ' as there is values from other systems the date can easily be out of range of a dot net datetime
        ' object
        ' date range:
        '  System.DateTime.MinValue = 01/01/0001
        '  System.DateTime.MaxValue = 31/12/9999

        Try
            ' A failed conversion returns Nothing, which for a DateTime is DateTime.MinValue.
            Return New DateTime(lTicks, DateTimeKind.Unspecified)
        Catch ex As Exception
            ' ignore so we just return nothing
        End Try

    End Function

    Public Shared Function StringToLong(ByVal szTemp As String) As Long

        Dim lReturn As Long = 0

        If (Not szTemp Is Nothing) AndAlso (szTemp.Length > 0) Then
            Try
                ' CLng rounds fractional text the same way, so "2.5" gives 2. Text that is not a
                ' number, or is out of range, gives 0.
                lReturn = CLng(szTemp)
            Catch ex As Exception
                lReturn = 0
            End Try
        End If

        Return lReturn

    End Function

    ' 02Jan13 - for converting amounts
    Public Shared Function DoubleToLong(ByVal dVal As Double) As Long

        Dim lReturn As Long = 0

        Try
            ' CLng uses banker's rounding: 2.5 becomes 2 and 3.5 becomes 4. NaN or values outside
            ' the Long range give 0.
            lReturn = CLng(dVal)
        Catch ex As Exception
            lReturn = 0
        End Try

        Return lReturn

    End Function

    ' 06Aug14
    Public Shared Function ValueCorrectDP(ByVal dVal As Double, ByVal iDP As Integer) As Boolean

        ' val?
        If (dVal = 0) Then
            ' Zero always passes, whatever iDP is.
            Return True
        End If

        If (dVal < 0) Then dVal = dVal * -1

        ' For 1.234 with iDP 2 the fraction part "234" has 3 digits and the result is False. The
        ' sign is removed first so it never counts.
        Dim arr() As String = CStr(dVal).Split(CChar("."))
        If (arr.Length = 2) Then
            ' decimal places
            If (arr(1).Length > iDP) Then
                Return False
            End If
        End If

        Return True

    End Function

    Public Shared Function StringToSingle(ByVal szTemp As String) As Single

        Dim lReturn As Single = 0

        If (Not szTemp Is Nothing) AndAlso (szTemp.Length > 0) Then
            Try
                ' CSng reads the text using the current culture's decimal separator.
                lReturn = CSng(szTemp)
            Catch ex As Exception
                lReturn = 0
            End Try
        End If

        Return lReturn

    End Function

    ' track data
    Public Shared Sub FormatTrackData(ByRef szTrack1 As String, ByRef szTrack2 As String, ByRef szTrack3 As String)

        ' Each track loses at most one leading sentinel ("%", ";" or "+") and one trailing "?".
        ' Tracks without them, or tracks that are Nothing, are left unchanged.
        If Not (szTrack1 Is Nothing) Then
            If (szTrack1.StartsWith("%")) Then
                ' remove the first byte
                szTrack1 = szTrack1.Remove(0, 1)
            End If

            ' remove final question mark?
            If (szTrack1.EndsWith("?")) Then
                ' remove
                szTrack1 = szTrack1.Remove(szTrack1.Length - 1, 1)
            End If
        End If

        If Not (szTrack2 Is Nothing) Then
            If (szTrack2.StartsWith(";")) Then
                ' remove the first byte
                szTrack2 = szTrack2.Remove(0, 1)
            End If

            ' remove final question mark?
            If (szTrack2.EndsWith("?")) Then
                ' remove
                szTrack2 = szTrack2.Remove(szTrack2.Length - 1, 1)
            End If
        End If

        If Not (szTrack3 Is Nothing) Then
            If (szTrack3.StartsWith("+")) Then
                ' remove the first byte
                szTrack3 = szTrack3.Remove(0, 1)
            End If

            ' remove final question mark?
            If (szTrack3.EndsWith("?")) Then
                ' remove
                szTrack3 = szTrack3.Remove(szTrack3.Length - 1, 1)
            End If
        End If

    End Sub

    Public Shared Function StringToInt(ByVal szTemp As String) As Integer

        Dim iReturn As Integer = 0

        If (Not szTemp Is Nothing) AndAlso (szTemp.Length > 0) Then
            Try
                iReturn = CInt(szTemp)
            Catch ex As Exception
                iReturn = 0
            End Try
        End If

        Return iReturn

    End Function

    ' 16May14 - just need to convert this. there is no '.' 
    ' " 0100" = 1.00
    Public Shared Function LongStringToDouble(ByVal szVal As String) As Double

        Dim dResult As Double = 0

        If Not (szVal Is Nothing) Then

            ' length of zero?
            If (szVal.Length = 0) Then
                ' convert to zero
                szVal = "0"
            End If

            ' padding not present?
            If (szVal.Length < 3) Then
                szVal = "00" & szVal
            End If

            ' insert decimal point
            If (szVal.Length > 2) Then
                Dim iPos As Integer = szVal.Length - 2
                ' Val always reads "." as the decimal point, whatever the culture, so inserting
                ' "." works everywhere. "5" becomes "005" then "0.05"; "0100" becomes "01.00"
                ' which is 1; "" becomes "000" then "0.00" which is 0.
                szVal = szVal.Insert(iPos, ".")
            End If

            dResult = cUtilities.StringToDouble(szVal)

        Else
            dResult = 0
        End If

        Return dResult

    End Function

    Public Shared Function DateFromTicks(ByVal szTemp As String) As DateTime

        If (Not szTemp Is Nothing) AndAlso (szTemp.Length > 0) Then

            Dim lNum As Long = StringToLong(szTemp)
            Try
                ' Non-numeric text converts to 0 ticks, and null, empty or negative input falls
                ' through to Nothing. Both come back as DateTime.MinValue.
                Return New DateTime(lNum)
            Catch ex As Exception
            End Try

        End If

    End Function

    ' 06Aug14 - just for parsing an amount from the soap xml
    Public Shared Function StringToDouble(ByVal szTemp As String) As Double

        ' Val ignores the current culture and any text after the number, unlike CDbl.
        Dim dReturn As Double = 0

        If (Not szTemp Is Nothing) AndAlso (szTemp.Length > 0) Then
            Try
                ' Visual Basic’s Val() function. It is quite happy parsing a string of any length for numbers
                ' so long as the string starts with numbers and ignores any text following the number. 
                ' for example, Val("1A2A3") returns 1
                ' also handles negative numbers
                dReturn = Val(szTemp)

            Catch ex As Exception
                dReturn = 0
            End Try
        End If

        Return dReturn

    End Function

    Public Shared Function StringToDecimal(ByVal szTemp As String) As Decimal

        Dim dReturn As Decimal = 0

        If (Not szTemp Is Nothing) AndAlso (szTemp.Length > 0) Then
            Try
                ' Visual Basic’s Val() function. It is quite happy parsing a string of any length for numbers
                ' so long as the string starts with numbers and ignores any text following the number. 
                ' for example, Val("1A2A3") returns 1
                ' also handles negative numbers
                dReturn = CDec(Val(szTemp))

            Catch ex As Exception
                ' CDec fails for values beyond the Decimal range; those give 0.
                dReturn = 0
            End Try
        End If

        Return dReturn

    End Function

    ' get files by an ordered array of masks. This function is specifically for recursing folders looking for files to 
    ' update in a specific order. e.g. eposcf*.dat then eposcs.dat then eposinv.dat
    ' eposcs.dat must always be done before eposcf*.dat
    ' eposinv.dat must always be done before eposcs.dat
    Public Shared Function GetFiles(ByVal szFolder As String, ByVal arrMasks As ArrayList, ByVal eSortOrder As clsCompareFileInfo.eSortOrder) As ArrayList

        Dim arrResult As New ArrayList

        Dim arrFiles() As System.IO.FileInfo = Nothing        ' array of files

        Dim objDir As System.IO.DirectoryInfo = Nothing
        Dim arrTemp() As System.IO.FileInfo = Nothing
        Dim szTemp As String = String.Empty
        Dim objFile As System.IO.FileInfo

        ' load all file objects into an array ..
        Try
            ' DirectoryInfo does not check that the folder exists. A missing folder makes each
            ' GetFiles call below throw, and the result is an empty list.
            objDir = New System.IO.DirectoryInfo(szFolder)
        Catch ex As Exception
            objDir = Nothing
        End Try

        ' loop through each mast
        If (Not objDir Is Nothing) Then

            ' object
            Dim objCompare As New clsCompareFileInfo

            ' sort order
            objCompare.SortOrder = eSortOrder

            For Each szMask As String In arrMasks

                Try
                    arrTemp = objDir.GetFiles(szMask)
                    ' Each mask's files are sorted on their own, so the masks keep their order.
                    ' Array.Sort is not stable, so files the comparer treats as equal can come out
                    ' in any order.
                    Array.Sort(arrTemp, objCompare)
                Catch ex As Exception
                    arrTemp = Nothing
                End Try

                ' copy over to array 
                If (Not arrTemp Is Nothing) Then

                    Dim iCnt As Integer

                    For Each objFile In arrTemp

                        ' file count
                        If (arrFiles Is Nothing) Then
                            iCnt = 0
                        Else
                            iCnt = arrFiles.Length
                        End If

                        ' redim
                        If (iCnt = 0) Then
                            ' A file that matches more than one mask is added once per mask, so it
                            ' can appear twice in the result.
                            ReDim arrFiles(iCnt)
                        Else
                            ReDim Preserve arrFiles(iCnt)
                        End If

                        ' store
                        arrFiles(iCnt) = objFile

                    Next

                End If

            Next

            ' now we have all the files, each mask's sorted
            If (Not arrFiles Is Nothing) Then
                If (arrFiles.Length > 0) Then

                    ' now look through the array so we can produce our own version as normal strings
                    For Each objFile In arrFiles

                        ' just store the name
                        Try
                            szTemp = objFile.FullName.ToString

                        Catch ex As Exception
                            szTemp = String.Empty
                        End Try

                        If (szTemp.Length > 0) Then
                            arrResult.Add(szTemp)
                        End If

                    Next

                End If
            End If

        End If

        Return arrResult
    End Function

    ' get all files by mask, sorted ...
    Public Shared Function GetFiles(ByVal szFolder As String, ByVal szMask As String, ByVal eSortOrder As clsCompareFileInfo.eSortOrder) As ArrayList

        Dim arrResult As New ArrayList

        Dim objDir As System.IO.DirectoryInfo = Nothing
        Dim arrTemp() As System.IO.FileInfo = Nothing
        Dim szTemp As String = String.Empty
        Dim objFile As System.IO.FileInfo

        ' does folder exist?
        If (DirectoryExists(szFolder)) Then
            ' make sure we hold a ref to the directory info object ..
            Try
                objDir = New System.IO.DirectoryInfo(szFolder)
            Catch ex As Exception
                objDir = Nothing
            End Try

            If (Not objDir Is Nothing) Then
                ' get files
                Try
                    ' Only the top folder is searched; subfolders are not.
                    arrTemp = objDir.GetFiles(szMask)
                Catch ex As Exception
                    arrTemp = Nothing
                End Try

                ' got some?
                If Not (arrTemp Is Nothing) AndAlso (arrTemp.Length > 0) Then

                    ' object
                    Dim objCompare As New clsCompareFileInfo

                    ' sort order
                    objCompare.SortOrder = eSortOrder

                    ' sort array
                    Array.Sort(arrTemp, objCompare)

                    ' now look through the array so we can produce our own version as normal strings
                    If (arrTemp.Length > 0) Then

                        For Each objFile In arrTemp

                            ' just store the name
                            Try
                                szTemp = objFile.FullName.ToString
                            Catch ex As Exception
                                szTemp = String.Empty
                            End Try

                            If (szTemp.Length > 0) Then
                                arrResult.Add(szTemp)
                            End If

                        Next

                    End If

                End If
            End If
        End If

        Return arrResult

    End Function

    Public Shared Function GetFolders(ByVal szFolder As String) As ArrayList

        Dim arrReturn As New ArrayList

        Dim objDir As System.IO.DirectoryInfo = Nothing
        Dim arrDir() As System.IO.DirectoryInfo = Nothing
        Dim objDirTemp As System.IO.DirectoryInfo
        Dim szTemp As String = String.Empty

        ' does folder exist?
        If (DirectoryExists(szFolder)) Then

            ' make sure we hold a ref to the directory info object ..
            Try
                objDir = New System.IO.DirectoryInfo(szFolder)
            Catch ex As Exception
                objDir = Nothing
            End Try

            If (Not objDir Is Nothing) Then

                ' get folders
                Try
                    ' Only the immediate subfolders are returned, in whatever order the file
                    ' system gives them.
                    arrDir = objDir.GetDirectories
                Catch ex As Exception
                    arrDir = Nothing
                End Try

                If (Not arrDir Is Nothing) AndAlso (arrDir.Length > 0) Then
                    For Each objDirTemp In arrDir

                        ' just store the name
                        Try
                            szTemp = objDirTemp.FullName.ToString
                        Catch ex As Exception
                            szTemp = String.Empty
                        End Try

                        If (szTemp.Length > 0) Then
                            arrReturn.Add(szTemp)
                        End If

                    Next
                End If

            End If
        End If

        Return arrReturn

    End Function

    Public Shared Function SetRegValue(ByVal szKey As String, ByVal szValueName As String, ByVal szVal As Object) As Boolean

        Dim bReturn As Boolean = True

        ' store
        Try
            ' szKey must start with a root name such as HKEY_CURRENT_USER, and a missing key is
            ' created. The type of szVal decides how the value is stored, for example a String as
            ' text and an Integer as a DWORD.
            Microsoft.Win32.Registry.SetValue(szKey, szValueName, szVal)
        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn

    End Function


    ' abort a thread
    Public Shared Sub ThreadAbort(ByRef objThread As Thread)

        If (Not objThread Is Nothing) Then

            ' abort the thread, ignore any errors
            Try
                ' Abort only requests the stop and does not wait for the thread to end. The
                ' caller's variable is not cleared.
                objThread.Abort()
            Catch ex As Exception
            End Try

        End If

    End Sub

End Class
