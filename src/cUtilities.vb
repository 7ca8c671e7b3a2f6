' Gathers shared helpers used across the program: locating the application and data folders,
' growing byte arrays, MD5 checksums of files and strings, tests for date and time windows, date
' stamp formatting, name building, hardware queries and a network adapter restart through WMI, and
' JWT-style encodings plus forgiving type conversions. Every method here is Shared and none keeps
' state between calls, so they can be called in any order. GetAppPath lets an optional
' DataFolder.txt redirect replace the assembly folder, while GetRunningAppPath and
' CurrentDirectory return the folders without that redirect. Most converters and lookups catch
' exceptions and fall back to empty strings, zero or False rather than throwing.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Reflection
Imports System.Data.SqlServerCe
Imports ICSharpCode.SharpZipLib
Imports System.Data.Odbc
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Management
Imports System.Text
Imports System.Drawing.Imaging

Partial Public Class cUtilities

#Region "Constant"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the folder that data files should be read from. It starts from the folder of the
    ''' executing assembly. If a DataFolder.txt file sits there, the folder named in that file is
    ''' returned instead, so a deployment can move its data without changing the binaries.
    ''' </summary>
    Public Shared Function GetAppPath() As String

        Dim szBinDir As String = String.Empty
        Dim szFile As String

        Try
            ' If the assembly location cannot be read, szBinDir stays empty and the DataFolder.txt
            ' lookup below works from that empty base.
            szBinDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        Catch ex As Exception

        End Try

        '-- get the pointer to the data folder
        Const cDataFolder As String = "DataFolder.txt"

        szFile = szBinDir
        ' The file name is appended straight after this, so the directory has to be passed through
        ' CheckForLastSlash first.
        CheckForLastSlash(szFile)

        If FileExists(szFile & cDataFolder) = True Then
            Dim szDataFolder As String = ReadFile(szFile & cDataFolder)
            ' An empty DataFolder.txt is ignored and the assembly folder is kept.
            If szDataFolder.Length > 0 Then
                ' Only CR LF pairs are removed, so the file is expected to hold the folder path on
                ' one line. Any other whitespace is kept as part of the path.
                szDataFolder = szDataFolder.Replace("" & Chr(13) & Chr(10), "")
                szBinDir = szDataFolder
            End If
        End If

        Dim iFileLen As Integer = szBinDir.Length

        CheckForLastSlash(szBinDir)

        Return szBinDir

    End Function

    ''' <summary>
    ''' Same starting folder as GetAppPath, but DataFolder.txt is never consulted, so this always
    ''' points at the binaries themselves.
    ''' </summary>
    Public Shared Function GetRunningAppPath() As String

        Dim szBinDir As String = String.Empty

        Try
            szBinDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        Catch ex As Exception

        End Try

        Dim iFileLen As Integer = szBinDir.Length

        CheckForLastSlash(szBinDir)

        Return szBinDir

    End Function

    ''' <summary>
    ''' GetCallingAssembly gives the assembly of the method that called AssemblyName, not this
    ''' utility assembly, so the result depends on who calls it. On any failure the result is an
    ''' empty string.
    ''' </summary>
    Public Shared Function AssemblyName() As String

        Dim szAss As String = ""

        Try
            szAss = Assembly.GetCallingAssembly.ManifestModule.Name
            If Not szAss Is Nothing Then
                szAss = Path.GetFileNameWithoutExtension(szAss)
            End If
        Catch ex As Exception

        End Try

        Return szAss

    End Function

    Public Shared Function CurrentDirectory() As String

        Dim szBinDir As String = String.Empty

        ' This is the process working directory, which can differ from the assembly folder when
        ' the program is started from a shortcut or by a service.
        szBinDir = System.IO.Directory.GetCurrentDirectory()

        Dim iFileLen As Integer = szBinDir.Length

        CheckForLastSlash(szBinDir)

        Return szBinDir

    End Function

    ''' <summary>
    ''' Appends one byte by growing arrMain by exactly one element. Appending n bytes one at a time
    ''' therefore copies the array n times, so AddToArray suits larger blocks better.
    ''' </summary>
    Public Shared Sub AddByteToArray(ByVal b As Byte, ByRef arrMain As Byte())

        Dim lTotal As Integer

        If arrMain Is Nothing Then
            lTotal = 0
        Else
            lTotal = arrMain.Length
        End If

        If lTotal = 0 Then
            ' A Nothing or zero-length array is created fresh with one slot; otherwise Preserve
            ' keeps the existing bytes while adding the new slot at index lTotal.
            ReDim arrMain(lTotal + 1 - 1)
        Else
            ReDim Preserve arrMain(lTotal + 1 - 1)
        End If

        arrMain(lTotal) = b

    End Sub

    ''' <summary>
    ''' Appends the first lBytesToAdd bytes of arrToAdd to the end of arrMain, creating arrMain if
    ''' it is Nothing. For example, a 3-byte arrMain plus 2 bytes becomes 5 long, and the copy
    ''' starts at index 3.
    ''' </summary>
    Public Shared Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)

        Dim lTotal As Long

        If Not arrMain Is Nothing Then
            lTotal = arrMain.Length
            ReDim Preserve arrMain(lTotal + lBytesToAdd - 1)
        Else
            ReDim arrMain(lBytesToAdd - 1)
        End If

        System.Array.Copy(arrToAdd, 0, arrMain, lTotal, lBytesToAdd)


    End Sub

    ''' <summary>
    ''' Same as the overload above, but the copy is read from arrToAdd starting at iStartPos. This
    ''' lets a caller append a slice of a buffer, such as the bytes read into a receive buffer.
    ''' </summary>
    Public Shared Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long, ByVal iStartPos As Integer)

        Dim lTotal As Long

        If Not arrMain Is Nothing Then
            lTotal = arrMain.Length
            ReDim Preserve arrMain(lTotal + lBytesToAdd - 1)
        Else
            ReDim arrMain(lBytesToAdd - 1)
        End If

        System.Array.Copy(arrToAdd, iStartPos, arrMain, lTotal, lBytesToAdd)


    End Sub

    ''' <summary>
    ''' Appends the whole of arrToAdd. A Nothing arrToAdd leaves arrMain untouched, and a Nothing
    ''' arrMain becomes a copy of arrToAdd.
    ''' </summary>
    Public Shared Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte)

        If arrToAdd Is Nothing = False Then

            Dim lTotal As Long

            If Not arrMain Is Nothing Then
                lTotal = arrMain.Length
                ReDim Preserve arrMain(lTotal + arrToAdd.Length - 1)
            Else
                ReDim arrMain(arrToAdd.Length - 1)
            End If

            System.Array.Copy(arrToAdd, 0, arrMain, lTotal, arrToAdd.Length)

        End If

    End Sub

    ''' <summary>
    ''' Calculate the MD5 CheckSum of a file
    ''' </summary>
    ''' <param name="szFile">String</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function FileChecksum(ByVal szFile As String) As String
        Dim sbChcksum As New System.Text.StringBuilder
        Dim hFile As FileStream
        Try
            ' If the file cannot be opened, for example because it is missing or locked for
            ' writing, hFile is Nothing and the method returns an empty string instead of a hash.
            hFile = New FileStream(szFile, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
        Catch ex As Exception
            hFile = Nothing
        End Try
        If Not hFile Is Nothing Then
            Try
                Dim hMD5 As MD5 = MD5.Create()
                hMD5.ComputeHash(hFile)

                For Each b As Byte In hMD5.Hash
                    ' Each of the 16 hash bytes becomes two uppercase hex digits, so a successful
                    ' result is always 32 characters long.
                    sbChcksum.Append(String.Format("{0:X2}", b))
                Next
            Catch ex As Exception

            End Try
        End If
        ' CloseFileStream is called on both paths, including when hFile is Nothing.
        CloseFileStream(hFile)
        Return sbChcksum.ToString
    End Function

    ''' <summary>
    ''' Get the MD5 CheckSum of a string
    ''' </summary>
    ''' <param name="szData">String</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function StringChecksum(ByVal szData As String) As String
        Dim sbChcksum As New System.Text.StringBuilder
        Dim hFile As MemoryStream
        ' The string is hashed as UTF-8 bytes, so the same text always gives the same 32-character
        ' uppercase hex result whatever the machine's code page is.
        Dim b() As Byte = cUtilities.ConvertStringToByteArray(szData, EncodingFormat.eUTF8)

        hFile = New MemoryStream(b, False)
        If Not hFile Is Nothing Then
            Try
                Dim hMD5 As MD5 = MD5.Create()
                hMD5.ComputeHash(hFile)
                For Each b2 As Byte In hMD5.Hash
                    sbChcksum.Append(String.Format("{0:X2}", b2))
                Next
            Catch ex As Exception : End Try
        End If
        CloseMemoryStream(hFile)
        Return sbChcksum.ToString
    End Function

    ''' <summary>
    ''' True when the current moment falls after midnight at the start of dtFrom's day and before
    ''' 23:59:59 on dtTo's day. The time parts of both arguments are ignored. Equal arguments act as
    ''' a switch that always passes, even if both hold the same day and different times would
    ''' otherwise be compared.
    ''' </summary>
    Public Shared Function inDateRange(ByVal dtFrom As Date, ByVal dtTo As Date) As Boolean

        '-- if from and to dates are the same then we are forcing everything
        If dtFrom = dtTo Then
            inDateRange = True
            Exit Function
        End If

        Dim datestart As Date
        Dim dateend As Date

        datestart = New Date(dtFrom.Year, dtFrom.Month, dtFrom.Day)
        dateend = New Date(dtTo.Year, dtTo.Month, dtTo.Day, 23, 59, 59)

        ' Both ends are strict comparisons against Date.Now, which is read twice, once for each
        ' comparison.
        If Date.Now > datestart AndAlso Date.Now < dateend Then
            inDateRange = True
        Else
            inDateRange = False
        End If

    End Function

    ''' <summary>
    ''' Tests whether the current time lies in a window of whole hours, inclusive at both ends.
    ''' Hours must be 0 to 23, otherwise the DateTime constructor throws. Equal hours mean an empty
    ''' window.
    ''' </summary>
    Public Shared Function inHour(ByVal iHourFrom As Integer, ByVal iHourTo As Integer) As Boolean

        '-- if from and to hours are the same then nothing is in the hour range
        If iHourFrom = iHourTo Then
            Return False
        End If

        Dim datestart As DateTime
        Dim dateend As DateTime
        Dim dateNow As DateTime = DateTime.Now

        datestart = New DateTime(dateNow.Year, dateNow.Month, dateNow.Day, iHourFrom, 0, 0)
        dateend = New DateTime(dateNow.Year, dateNow.Month, dateNow.Day, iHourTo, 0, 0)

        ' A window that crosses midnight, such as 22 to 6, has its end moved to the next day. At
        ' 23:00 the window runs from 22:00 today to 06:00 tomorrow, so the result is True.
        If (dateend < datestart) Then
            dateend = dateend.AddDays(1)
        End If

        If (dateNow >= datestart) AndAlso (dateNow <= dateend) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds the millisecond count to 1 January 1900. For example, 86,400,000 milliseconds gives 2
    ''' January 1900.
    ''' </summary>
    Private Shared Function ComputeDate(ByVal milliseconds As Decimal) As Date
        ' Returns a date based on the specified
        ' number of milliseconds.
        Dim ts As TimeSpan = TimeSpan.FromMilliseconds(Convert.ToDouble(milliseconds))
        Dim dt As New Date(1900, 1, 1)
        dt = dt.Add(ts)
        Return dt
    End Function

    ''' <summary>
    ''' Builds a timestamp in the yyyy-MM-ddTHH:mm:ss form. When bUTC is set, the value is converted
    ''' to UTC first and suffixed with Z. Otherwise the local time is written with no offset, and
    ''' fractional seconds are always dropped.
    ''' </summary>
    Public Shared Function MakeJSONDateTime(ByVal dtDate As DateTime, ByVal bUTC As Boolean) As String
        Dim dtWorking As DateTime = dtDate
        Dim szUTC As String = String.Empty
        If bUTC = True Then
            dtWorking = dtWorking.ToUniversalTime()
            szUTC = "Z"
        End If
        ' The year is not padded, so a year below 1000 would give fewer than four digits.
        Dim szJSON As String = dtWorking.Year & "-" & dtWorking.Month.ToString.PadLeft(2, "0") & "-" & dtWorking.Day.ToString.PadLeft(2, "0") & "T" & dtWorking.Hour.ToString.PadLeft(2, "0") & ":" & dtWorking.Minute.ToString.PadLeft(2, "0") & ":" & dtWorking.Second.ToString.PadLeft(2, "0") & szUTC
        Return szJSON
    End Function

    ''' <summary>
    ''' Date-only form yyyy-MM-dd. When bUTC is set, the date is taken after converting to UTC,
    ''' which near midnight can be a different day from the local date.
    ''' </summary>
    Public Shared Function MakeJSONDate(ByVal dtDate As DateTime, ByVal bUTC As Boolean) As String
        Dim dtWorking As DateTime = dtDate
        If bUTC = True Then
            dtWorking = dtWorking.ToUniversalTime()
        End If
        Dim szJSON As String = dtWorking.Year & "-" & dtWorking.Month.ToString.PadLeft(2, "0") & "-" & dtWorking.Day.ToString.PadLeft(2, "0")
        Return szJSON
    End Function

    ''' <summary>
    ''' Produces exactly the same text as MakeJSONDateTime for the same arguments.
    ''' </summary>
    Public Shared Function XMLTimeStamp(ByVal dtDate As DateTime, ByVal bUTC As Boolean) As String
        Dim dtWorking As DateTime = dtDate
        Dim szUTC As String = String.Empty
        If bUTC = True Then
            dtWorking = dtWorking.ToUniversalTime()
            szUTC = "Z"
        End If
        Dim szXML As String = dtWorking.Year & "-" & dtWorking.Month.ToString.PadLeft(2, "0") & "-" & dtWorking.Day.ToString.PadLeft(2, "0") & "T" & dtWorking.Hour.ToString.PadLeft(2, "0") & ":" & dtWorking.Minute.ToString.PadLeft(2, "0") & ":" & dtWorking.Second.ToString.PadLeft(2, "0") & szUTC
        Return szXML
    End Function

    Public Shared Function ConvertXml(ByVal s As String) As String
        Dim r As String = s
        If Not String.IsNullOrEmpty(r) Then
            r = r.Replace("&apos;", "'")
            r = r.Replace("&quot;", Chr(34))
            r = r.Replace("&gt;", ">")
            r = r.Replace("&lt;", "<")
            ' &amp; is decoded last so that text such as "&amp;lt;" becomes "&lt;" and not "<".
            ' Only one level of escaping is removed. Moving this line earlier would decode twice.
            r = r.Replace("&amp;", "&")
        End If
        Return r
    End Function

    ''' <summary>
    ''' This overload always converts to UTC but uses a space instead of T between date and time and
    ''' adds no Z suffix, so its output differs from the two-argument overload.
    ''' </summary>
    Public Shared Function XMLTimeStamp(ByVal dtDate As DateTime) As String
        Dim dtWorking As DateTime = dtDate
        dtWorking = dtWorking.ToUniversalTime
        Dim szXML As String = dtWorking.Year & "-" & dtWorking.Month.ToString.PadLeft(2, "0") & "-" & dtWorking.Day.ToString.PadLeft(2, "0") & " " & dtWorking.Hour.ToString.PadLeft(2, "0") & ":" & dtWorking.Minute.ToString.PadLeft(2, "0") & ":" & dtWorking.Second.ToString.PadLeft(2, "0")
        Return szXML
    End Function

    ''' <summary>
    ''' Times are given as HHMM integers. For example, 930 is padded to "0930" and read as 09:30.
    ''' Values whose hour part exceeds 23 or whose minute part exceeds 59 make the Date constructor
    ''' throw.
    ''' </summary>
    Public Shared Function inTimeRange(ByVal iFromTime As Integer, ByVal iToTime As Integer) As Boolean

        Dim szFromDT As String = iFromTime.ToString.PadLeft(4, "0")
        Dim szToDT As String = iToTime.ToString.PadLeft(4, "0")

        Dim datestart As Date
        Dim dateend As Date

        Dim dtNow As Date = Now()

        Dim iHour As Integer = CInt(Mid(szFromDT, 1, 2))
        Dim iMin As Integer = CInt(Mid(szFromDT, 3, 2))
        Dim iToHour As Integer = CInt(Mid(szToDT, 1, 2))
        Dim iToMin As Integer = CInt(Mid(szToDT, 3, 2))

        datestart = New Date(dtNow.Year, dtNow.Month, dtNow.Day, iHour, iMin, 0)
        dateend = New Date(dtNow.Year, dtNow.Month, dtNow.Day, iToHour, iToMin, 0)

        ' Equal start and end times make the window cover the whole day.
        If (datestart = dateend) Then
            inTimeRange = True
        Else

            If dateend < datestart Then
                ' When the end is earlier than the start, the window wraps past midnight. With
                ' 2200 to 0600, the result is True after 22:00 or before 06:00.
                inTimeRange = (dtNow > datestart OrElse dtNow < dateend)
            ElseIf dtNow > datestart AndAlso dtNow < dateend Then
                inTimeRange = True
            Else
                inTimeRange = False
            End If

        End If

    End Function

    ''' <summary>
    ''' Formats decimal hours as "Hh MMm". For example, 1.5 rounds to "1.5", giving hours "1" and a
    ''' fraction of "5", which is padded to 50 hundredths, giving 30 minutes and "1h 30m". A whole
    ''' number such as 2 gets a dot appended so the split still works, and gives "2h 00m".
    ''' </summary>
    Public Shared Function DoubleToTime(ByVal dHours As Double) As String

        Dim iMinute As Integer
        Dim sHours As String

        '-- round the incoming value
        dHours = Math.Round(dHours, 2)
        ' Invariant culture guarantees a dot as the decimal separator, which the IndexOf below
        ' depends on.
        Dim szNum As String = dHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim sVal As Integer = szNum.IndexOf(".")
        If sVal = -1 Then
            szNum = szNum & "."
            sVal = szNum.IndexOf(".")
        End If

        sHours = szNum.Substring(0, sVal)

        '-- the fraction is in hundredths of an hour
        iMinute = CInt(Val(szNum.Substring(sVal + 1).PadRight(2, "0"c)))
        ' A fraction of 0.99 gives 59.4, which CInt rounds to 59. Minutes therefore stay below 60
        ' after rounding to two places.
        iMinute = CInt(iMinute / 100 * 60)

        DoubleToTime = sHours & "h " & iMinute.ToString.PadLeft(2, "0") & "m"

    End Function

    ''' <summary>
    ''' Make a Customer/Member Name from Title, First and Last Name paramaters
    ''' </summary>
    ''' <param name="szTitle">String - Title</param>
    ''' <param name="szFirstName">String - FirstName</param>
    ''' <param name="szLastName">String - LastName</param>
    ''' <returns>String - Customer/Member Name</returns>
    ''' <remarks></remarks>
    Public Shared Function MakeName(ByVal iCustomerNo As Long, ByVal szTitle As String, ByVal szFirstName As String, ByVal szLastName As String) As String
        ' Parts are joined with single spaces, and empty, Nothing or "(null)" parts are skipped.
        ' The "(null)" check ignores case, so it also matches database placeholders written as
        ' "(NULL)".
        Dim szTheName As String = String.Empty
        If szTitle Is Nothing = False Then
            If szTitle.ToLower = "(null)" Then szTitle = String.Empty
            If szTitle.Length > 0 Then
                If szTheName.Length > 0 Then szTheName = szTheName & " "
                szTheName = szTheName & szTitle
            End If
        End If
        If szFirstName Is Nothing = False Then
            If szFirstName.ToLower = "(null)" Then szFirstName = String.Empty
            If szFirstName.Length > 0 Then
                If szTheName.Length > 0 Then szTheName = szTheName & " "
                szTheName = szTheName & szFirstName
            End If
        End If
        If szLastName Is Nothing = False Then
            If szLastName.ToLower = "(null)" Then szLastName = String.Empty
            If szLastName.Length > 0 Then
                If szTheName.Length > 0 Then szTheName = szTheName & " "
                szTheName = szTheName & szLastName
            End If
        End If

        ' When no name part survives and the customer number is positive, a fallback such as
        ' "Customer 42" is returned. Otherwise the result may be an empty string.
        If iCustomerNo > 0 AndAlso szTheName.Length = 0 Then
            szTheName = "Customer " & iCustomerNo
        End If
        Return szTheName
    End Function

    ''' <summary>
    ''' Multiplies the radian distance from GetDistanceRadians by 3956 and rounds it to iDP decimal
    ''' places. For example, 0.01 radians gives 39.56 at two places.
    ''' </summary>
    Public Shared Function GetMilesApart(ByVal dLon1 As Double, ByVal dLat1 As Double, ByVal dLon2 As Double, ByVal dLat2 As Double, ByVal iDP As Integer) As Double
        Dim d As Double = GetDistanceRadians(dLon1, dLat1, dLon2, dLat2)
        Dim miles As Double = 3956.0 * d
        Return Math.Round(miles, iDP)
    End Function

    ''' <summary>
    ''' Restarts every adapter whose WMI Name matches szAdaptor exactly by calling Disable and then
    ''' Enable. Each step is logged. The method blocks for about 10 seconds per matching adapter
    ''' because of the two sleeps.
    ''' </summary>
    Public Shared Sub ResetNetworkCard(ByVal szAppPath As String, ByVal szAdaptor As String)

        cLog.Log(szAppPath, cLog.eLogType.eNetworkReboot, "In ResetNetworkCard: " & szAdaptor)

        Dim searcher As ManagementObjectSearcher = Nothing

        Try
            '-- escape the adaptor name for the WQL string literal
            Dim szSafeAdaptor As String = StringtoString(szAdaptor).Replace("\", "\\").Replace("'", "\'")
            searcher = New ManagementObjectSearcher("select * from win32_networkadapter where Name='" & szSafeAdaptor & "'")
        Catch ex As Exception
            searcher = Nothing
        End Try

        If Not searcher Is Nothing Then

            Try
                For Each Lan As ManagementObject In searcher.Get()
                    cLog.Log(szAppPath, cLog.eLogType.eNetworkReboot, "Got Adaptor")
                    Try
                        Lan.InvokeMethod("Disable", Nothing)
                        ' The pauses give the driver time to finish each state change before the
                        ' next call. Disable and Enable each have their own Try, so a failed
                        ' Disable still leads to an Enable attempt.
                        Threading.Thread.Sleep(3000)
                    Catch ex As Exception
                        cLog.Log(szAppPath, cLog.eLogType.eNetworkReboot, "Disable EX: " & ex.Message)
                    End Try
                    Try
                        Lan.InvokeMethod("Enable", Nothing)
                        Threading.Thread.Sleep(7000)
                    Catch ex As Exception
                        cLog.Log(szAppPath, cLog.eLogType.eNetworkReboot, "Enable EX: " & ex.Message)
                    End Try
                Next
            Catch ex As Exception
                cLog.Log(szAppPath, cLog.eLogType.eNetworkReboot, "ResetNetworkCard EX: " & ex.Message)
            End Try

            searcher.Dispose()
            searcher = Nothing
        Else
            cLog.Log(szAppPath, cLog.eLogType.eNetworkReboot, "No Searcher For: " & szAdaptor)
        End If

        cLog.Log(szAppPath, cLog.eLogType.eNetworkReboot, "Out ResetNetworkCard")

    End Sub

    ''' <summary>
    ''' Collects baseboard and BIOS identifiers through two separate WMI queries into one
    ''' cMotherBoardInfo. All string fields start empty so callers never see Nothing from a failed
    ''' lookup.
    ''' </summary>
    Public Shared Function GetMotherBoardInfo() As cMotherBoardInfo

        Dim oRet As New cMotherBoardInfo
        With oRet
            .m_szMotherboardManufacturer = String.Empty
            .m_szMotherboardSerialNo = String.Empty
            .m_szMotherboardProductID = String.Empty

            .m_szBiosSerial = String.Empty
            .m_szBiosManufacturer = String.Empty
            .m_szBiosVersion = String.Empty

            .m_szError = String.Empty
        End With

        Dim searcher As ManagementObjectSearcher = Nothing

        'http://msdn.microsoft.com/en-us/library/aa394072%28v=vs.85%29.aspx
        'Win32_BaseBoard
        Try
            searcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BaseBoard")
        Catch ex As Exception
            oRet.m_bError = True
            oRet.m_szError = ex.Message
            searcher = Nothing
        End Try

        If Not searcher Is Nothing Then
            Try
                ' If WMI returns several instances, later ones overwrite earlier values, so the
                ' last instance wins.
                For Each oMgt As ManagementObject In searcher.Get()
                    ' Each property is read in its own Try, so one missing or null property does
                    ' not lose the others. GetPropertyValue returning Nothing makes ToString
                    ' throw, which is recorded here. m_szError keeps only the most recent message.
                    Try
                        oRet.m_szMotherboardManufacturer = oMgt.GetPropertyValue("Manufacturer").ToString
                    Catch ex As Exception
                        oRet.m_bError = True
                        oRet.m_szError = ex.Message
                    End Try
                    Try
                        oRet.m_szMotherboardSerialNo = oMgt.GetPropertyValue("SerialNumber").ToString
                    Catch ex As Exception
                        oRet.m_bError = True
                        oRet.m_szError = ex.Message
                    End Try
                    Try
                        oRet.m_szMotherboardProductID = oMgt.GetPropertyValue("Product").ToString
                    Catch ex As Exception
                        oRet.m_bError = True
                        oRet.m_szError = ex.Message
                    End Try
                Next
            Catch ex As Exception
                oRet.m_bError = True
                oRet.m_szError = ex.Message
            End Try

            searcher.Dispose()
            searcher = Nothing

        End If

        Try
            searcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BIOS")
        Catch ex As Exception
            oRet.m_bError = True
            oRet.m_szError = ex.Message
            searcher = Nothing
        End Try

        If Not searcher Is Nothing Then
            Try
                For Each oMgt As ManagementObject In searcher.Get()
                    Try
                        oRet.m_szBiosSerial = oMgt.GetPropertyValue("SerialNumber").ToString
                    Catch ex As Exception
                        oRet.m_bError = True
                        oRet.m_szError = ex.Message
                    End Try
                    Try
                        oRet.m_szBiosManufacturer = oMgt.GetPropertyValue("Manufacturer").ToString
                    Catch ex As Exception
                        oRet.m_bError = True
                        oRet.m_szError = ex.Message
                    End Try
                    Try
                        oRet.m_szBiosVersion = oMgt.GetPropertyValue("SMBIOSBIOSVersion").ToString
                    Catch ex As Exception
                        oRet.m_bError = True
                        oRet.m_szError = ex.Message
                    End Try
                Next
            Catch ex As Exception
                oRet.m_bError = True
                oRet.m_szError = ex.Message
            End Try

            searcher.Dispose()
            searcher = Nothing

        End If

        ' When both serials are present, the BIOS serial text and any slashes are removed from the
        ' board serial. For example, a board serial "ABC/XYZ" with BIOS serial "XYZ" becomes
        ' "ABC".
        If oRet.m_szMotherboardSerialNo Is Nothing = False AndAlso oRet.m_szMotherboardSerialNo.Length > 0 AndAlso
            oRet.m_szBiosSerial Is Nothing = False AndAlso oRet.m_szBiosSerial.Length > 0 Then
            oRet.m_szMotherboardSerialNo = oRet.m_szMotherboardSerialNo.Replace(oRet.m_szBiosSerial, "")
            oRet.m_szMotherboardSerialNo = oRet.m_szMotherboardSerialNo.Replace("/", "")
        End If

        Return oRet
    End Function

    ''' <summary>
    ''' Checks dtTodayDate against an optional window whose bounds are inclusive. A bound whose year
    ''' is 1900 or earlier, including DateTime.MinValue, counts as not set and passes. For example,
    ''' from 1/1/1900 means no lower limit.
    ''' </summary>
    Public Shared Function DateRangeValid(ByVal dtTodayDate As DateTime, ByVal dtFrom As DateTime, ByVal dtTo As DateTime) As Boolean
        Dim bRet As Boolean = True
        If bRet Then
            If dtFrom.Year > 1900 Then
                If dtTodayDate >= dtFrom Then
                    bRet = True ' Date OK
                Else
                    bRet = False
                End If
            Else
                bRet = True ' No Date specified : OK
            End If
        End If

        If bRet Then
            If dtTo.Year > 1900 Then
                If dtTodayDate <= dtTo Then
                    bRet = True ' Date OK
                Else
                    bRet = False
                End If
            Else
                bRet = True ' No Date specified : OK
            End If
        End If

        Return bRet
    End Function

#End Region

#Region "JWT Routines"

    ''' <summary>
    ''' Signs input with HMAC-SHA256 using szSecret's UTF-8 bytes as the key and input's UTF-8 bytes
    ''' as the message. The result is Base64url text without padding, the form used for a JWT
    ''' signature.
    ''' </summary>
    Public Shared Function HMACSHA256(ByVal input As String, ByVal szSecret As String) As String
        Dim keyByte As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
        Dim messageBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(szSecret)
        Dim oHmac As New System.Security.Cryptography.HMACSHA256(messageBytes)

        Dim hashmessage As Byte() = oHmac.ComputeHash(keyByte)
        Dim s As String = Convert.ToBase64String(hashmessage)

        ' Base64url replaces + and / with - and _ and drops the = padding, so the value can sit in
        ' a URL or a dot-separated token unchanged.
        Dim sBase64Url As String = s.Replace("+"c, "-"c).Replace("/"c, "_"c).Replace("=", "")

        Return sBase64Url

    End Function

    ''' <summary>
    ''' Encodes the UTF-8 bytes of input as unpadded Base64url, the form used for JWT header and
    ''' payload segments.
    ''' </summary>
    Public Shared Function Base64UrlEncode(ByVal input As String) As String
        Dim keyByte As Byte() = System.Text.Encoding.UTF8.GetBytes(input)

        Return System.Convert.ToBase64String(keyByte).Replace("+"c, "-"c).Replace("/"c, "_"c).Replace("=", "")
    End Function

    ''' <summary>
    ''' Standard Base64 with padding. FromBase64String reverses it.
    ''' </summary>
    Public Shared Function ToBase64String(ByVal szData As String) As String
        ToBase64String = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(szData))
    End Function

    ''' <summary>
    ''' Encodes bytes in Base32 by packing up to five bytes into the low 40 bits of a Long and
    ''' reading them back out as eight 5-bit indexes into cBase32Alphabet. An empty array gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function ToBase32String(Data As Byte(), Optional IncludePadding As Boolean = True) As String
        Dim Base32String = ""

        '   Set variables
        '   Set a list to store the broken up and padded 5-byte groups
        Dim DataSetList As New List(Of Long)

        '   Loop through the data provided and break into 5-byte groups
        Dim i = 0
        While (i < Data.Length)

            ' Set the buffer
            Dim buff As Long = 0
            Dim byteCount = 0

            ' Add the data bytes to the buffer
            While (i < Data.Length And byteCount < 5)
                buff = buff << 8
                buff = buff + Data(i)
                i = i + 1
                byteCount = byteCount + 1
            End While

            '   Pad the initial 5-byte groups if needed
            buff = buff << ((5 - byteCount) * 8)
            DataSetList.Add(buff)

        End While

        '   Loop through the 5-byte groups and get the 8 characters needed to represent each
        '   group in the base32 string
        For Each DataSet In DataSetList

            For x As Int32 = 0 To 7

                ' Shift the 5 bits of this character down and mask them
                Dim chunk As Long = (DataSet >> ((7 - x) * 5)) And 31L

                ' Translates the chunk into a character via the alphabet and adds it
                ' to the String
                Base32String = Base32String & cBase32Alphabet(CInt(chunk))

            Next

        Next

        ' This assumes that for every multiple of 5 bytes, there will be 8 characters
        ' to represent the 5 bytes. This is based on the original algorithm where 5
        ' bytes can be represented with 8 characters and that for any fraction of 5
        ' bytes, we'd need to represent each byte or fraction of each byte with 8/5
        ' characters.

        ' Working from the assumption that for each number of bytes left over there
        ' is a certain number of characters we can call numChars. Once again, this
        ' works due to our assumption that the original algorithm can represent 5
        ' bytes with 8 characters.
        Dim numChars As Int32 = CInt(Math.Ceiling((Data.Length Mod 5) * 8 / 5))
        ' A complete last group keeps all of its 8 characters
        If numChars = 0 Then numChars = 8

        ' Strip out the extra trailing characters
        Base32String = Base32String.Substring(0, Base32String.Length - (8 - numChars))

        ' Include the MIME padding character '=' based on the length of the
        ' string. This means the total size of the string must be a multiple of 8.
        If IncludePadding Then
            Base32String = Base32String & New String("="c, 8 - numChars)
        End If

        ' Send it back.
        Return Base32String

    End Function

    ''' <summary>
    ''' Returns False for Nothing or for anything CBool cannot convert, such as "yes" or DBNull.
    ''' StringToBool accepts more words.
    ''' </summary>
    Public Shared Function ObjectToBool(ByVal obj As Object) As Boolean
        Dim b As Boolean = False
        If obj Is Nothing = False Then
            Try
                b = CBool(obj)
            Catch ex As Exception
            End Try
        End If
        Return b
    End Function

    ''' <summary>
    ''' Returns 0 for Nothing or for a failed conversion. CInt rounds halves to even, so 2.5 gives 2
    ''' and 3.5 gives 4.
    ''' </summary>
    Public Shared Function ObjectToInt(ByVal obj As Object) As Integer
        Dim i As Integer = 0
        If obj Is Nothing = False Then
            Try
                i = CInt(obj)
            Catch ex As Exception
            End Try
        End If
        Return i
    End Function

    ''' <summary>
    ''' Same rules as ObjectToInt but with Long range. Values beyond that range also fall back to 0.
    ''' </summary>
    Public Shared Function ObjectToLong(ByVal obj As Object) As Long
        Dim l As Long = 0
        If obj Is Nothing = False Then
            Try
                l = CLng(obj)
            Catch ex As Exception
            End Try
        End If
        Return l
    End Function

    ''' <summary>
    ''' Returns an empty string rather than Nothing when obj is Nothing or CStr fails, for example
    ''' on DBNull.
    ''' </summary>
    Public Shared Function ObjectToString(ByVal obj As Object) As String
        Dim s As String = String.Empty
        If obj Is Nothing = False Then
            Try
                s = CStr(obj)
            Catch ex As Exception
            End Try
        End If
        Return s
    End Function

    ''' <summary>
    ''' Returns 0 for Nothing, DBNull or text that CDbl cannot parse under the current culture.
    ''' </summary>
    Public Shared Function ObjectToDouble(ByVal obj As Object) As Double
        Dim d As Double = 0
        If obj Is Nothing = False Then
            Try
                d = CDbl(obj)
            Catch ex As Exception
            End Try
        End If
        Return d
    End Function

    ''' <summary>
    ''' Treats the string as a whole number of hundredths, so a parsed value of 1234 gives 12.34. A
    ''' value of 0 returns 0 without dividing.
    ''' </summary>
    Public Shared Function DoubleFromLongString(ByVal szVal As String) As Double
        Dim lValue As Long = StringToLong(szVal)
        Dim dRet As Double = 0
        If lValue <> 0 Then
            Try
                dRet = lValue / 100
            Catch ex As Exception
            End Try
        End If
        Return dRet
    End Function

    ''' <summary>
    ''' Convert a string to a Non Nullable String
    ''' </summary>
    ''' <param name="szVal">String</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function StringtoString(ByVal szVal As String) As String
        If szVal Is Nothing Then
            StringtoString = String.Empty
        Else
            StringtoString = szVal
        End If
    End Function

    ''' <summary>
    ''' Convert a string to a Boolean
    ''' </summary>
    ''' <param name="szVal">String</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function StringToBool(ByVal szVal As String) As Boolean
        Dim b As Boolean = False
        If szVal Is Nothing = False AndAlso szVal.Length > 0 Then
            If szVal.ToLower = "true" Then b = True
            If szVal.ToLower = "1" Then b = True
            If szVal.ToLower = "yes" Then b = True
            If szVal.ToLower = "y" Then b = True
            If szVal.ToLower = "ok" Then b = True
        End If
        Return b
    End Function

    Public Shared Function FromBase64String(ByVal base64Encoded As String) As String
        FromBase64String = String.Empty
        ' Nothing or empty input returns an empty string without attempting a decode.
        If base64Encoded Is Nothing = False AndAlso base64Encoded.Length > 0 Then
            Dim rb As Byte() = Nothing
            Try
                rb = Convert.FromBase64String(base64Encoded)
            Catch ex As Exception
            End Try
            If rb Is Nothing = False Then
                Try
                    ' The bytes are read as UTF-8, matching ToBase64String. Invalid
                    ' Base64 returns an empty string.
                    FromBase64String = Encoding.UTF8.GetString(rb)
                Catch
                    FromBase64String = String.Empty
                End Try
            End If
        End If
    End Function

#End Region

#Region "License Code"

#End Region

End Class
