' Shared helpers for cUtilities: file deletion with retries, zip compression wrappers around
' cZIPUtilitiy, turning integers into English words, business-date windows, image fitting and
' drawing, GTIN check digits, registry reads and writes, monitor power, and an administrator test,
' along with the result holders these return. Most helpers catch their own exceptions and report
' failure through a default value or a result object's error field. FixBrowserVersion calls
' GetEmbVersion, which calls GetBrowserVersion, and writes the resulting number to the registry.
' GetBusinessDate relies on cTestDate windows. GetNumberWords recurses through RootNumbers and
' NumericStrings. The RectangleF DrawImage overload works out a fitted, centred rectangle and then
' calls the stretching overload. CustomBinder limits which types a binary stream may produce.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ICSharpCode.SharpZipLib
Imports Microsoft.Win32
Imports CustomControl
Imports System.Text

Imports System.Management
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.Runtime.Serialization
Imports System.Reflection

Partial Public Class cUtilities
    ''' <summary>
    ''' These two constants form the WM_SYSCOMMAND / SC_MONITORPOWER message pair that TurnOffOnLCD
    ''' sends.
    ''' </summary>
    Private Const SC_MONITORPOWER As Integer = &HF170
    Private Const WM_SYSCOMMAND As Integer = &H112
    ''' <summary>
    ''' Returns True only when the role test on the current process's Windows identity succeeds for
    ''' the built-in Administrators group. Any exception during the lookup leaves the answer False.
    ''' </summary>
    Public Shared Function IsAdministrator() As Boolean
        Dim bIsAdminstrator As Boolean = False
        Try

            Dim user As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
            Dim principal As New System.Security.Principal.WindowsPrincipal(user)
            bIsAdminstrator = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Catch ex As Exception
        End Try
        Return (bIsAdminstrator)
    End Function
    ''' <summary>
    ''' Builds four back-to-back 24-hour windows, each ending at iBusDateHour. The first ends two
    ''' days before the input's date at that hour. The method returns the date of the first window
    ''' that holds the input. Example with hour 6 and input D 02:00: the windows end at D-2 06:00,
    ''' D-1 06:00, D 06:00 and D+1 06:00, so the third window (D-1 06:00 to D 06:00) matches and
    ''' yields D-1. For hours 0 to 23 the windows cover the whole input day, so a match is always
    ''' found. A negative hour makes the DateTime constructor throw.
    ''' </summary>
    Public Shared Function GetBusinessDate(ByVal dtDateTime As DateTime, ByVal iBusDateHour As Integer) As DateTime
        Dim iIdx As Integer
        If (iBusDateHour < 24) Then
            Dim arrTDates As New ArrayList()
            Dim dtStart As New DateTime(dtDateTime.Year, dtDateTime.Month, dtDateTime.Day, iBusDateHour, 0, 0)
            Dim objTDate As cTestDate
            dtStart = dtStart.AddDays(-2)
            For iIdx = 1 To 4
                objTDate = New cTestDate()
                objTDate.m_iBusHour = iBusDateHour
                objTDate.m_dtEnd = dtStart
                objTDate.m_dtStart = objTDate.m_dtEnd.AddDays(-1)
                If (objTDate.InRange(dtDateTime)) Then
                    Return (objTDate.DateOnly)
                End If
                dtStart = dtStart.AddDays(1)
            Next
        End If
        ' Reached only when iBusDateHour is 24 or more. The input comes back unchanged, time of
        ' day included, unlike the date-only value a match returns.
        Return (dtDateTime)
    End Function
    ''' <summary>
    ''' Makes up to five delete attempts, 300 ms apart. A Nothing name, or a file that FileExists
    ''' does not report, counts as success. False means all five attempts threw.
    ''' </summary>
    Public Shared Function DeleteFile(ByVal szFileName As String) As Boolean
        Dim bRet As Boolean = False
        If (szFileName IsNot Nothing) Then
            If (FileExists(szFileName)) Then
                Dim iIdx As Integer
                For iIdx = 1 To 5
                    Try
                        File.Delete(szFileName)
                        bRet = True
                    Catch ex As Exception
                        bRet = False
                    End Try
                    If (bRet) Then
                        Exit For
                    End If
                    ' The wait follows every failed attempt, including the fifth, so a total
                    ' failure takes about 1.5 seconds.
                    System.Threading.Thread.Sleep(300)
                Next
            Else
                bRet = True
            End If
        Else
            bRet = True
        End If
        Return (bRet)
    End Function
    ''' <summary>
    ''' Same as the fixed-count overload, with the caller choosing the attempt count. If iTries is
    ''' zero or negative the loop never runs, and an existing file yields False without any delete
    ''' being tried.
    ''' </summary>
    Public Shared Function DeleteFile(ByVal szFileName As String, ByVal iTries As Integer) As Boolean
        Dim bRet As Boolean = False
        If (szFileName IsNot Nothing) Then
            If (FileExists(szFileName)) Then
                For iIdx As Integer = 1 To iTries
                    Try
                        File.Delete(szFileName)
                        bRet = True
                    Catch ex As Exception
                        bRet = False
                    End Try
                    If (bRet) Then
                        Exit For
                    End If
                    System.Threading.Thread.Sleep(300)
                Next
            Else
                bRet = True
            End If
        Else
            bRet = True
        End If
        Return (bRet)
    End Function
    ''' <summary>
    ''' Nothing or empty input returns m_bCompressed False, m_arrRet Nothing and an empty error.
    ''' Otherwise m_bCompressed mirrors whether ExtractByteArray reported no error, and its bytes
    ''' and error text are passed through.
    ''' </summary>
    Public Shared Function DecompressBytes(ByVal arrCompressedBytes() As Byte) As cDecompressBytesResult
        Dim objRet As New cDecompressBytesResult()
        objRet.m_szError = String.Empty
        objRet.m_arrRet = Nothing
        If (arrCompressedBytes IsNot Nothing) Then
            If (arrCompressedBytes.Length > 0) Then
                Dim objZipLib As New cZIPUtilitiy()
                Dim objZipResult As cZIPUtilitiy.cExtractByteArrayResult
                objZipResult = objZipLib.ExtractByteArray(arrCompressedBytes)
                objRet.m_bCompressed = Not (objZipResult.m_bError)
                objRet.m_arrRet = objZipResult.m_arrRet
                objRet.m_szError = objZipResult.m_szError
            End If
        End If
        Return (objRet)
    End Function
    ''' <summary>
    ''' Enum.GetName gives the member name, which is the English word, or Nothing for a value with
    ''' no member. Every value GetNumberWords passes in (0 to 20, tens, 100, 1000, 10^6, 10^9) has a
    ''' member.
    ''' </summary>
    Private Shared Function GetRootNumberWord(ByVal number As Integer) As String
        Return [Enum].GetName(GetType(RootNumbers), number)
    End Function
    ''' <summary>
    ''' Splits the number into billions, millions, thousands and hundreds, calling itself for each
    ''' group's count, then writes the remainder below 100. Example 1234567: "one million ", then
    ''' 234 gives "two hundred and thirty-four" plus " thousand ", then "five hundred ", then "and
    ''' sixty-seven". When the number ends on a group boundary a trailing space remains: 1000 gives
    ''' "one thousand ". Integer.MinValue makes Math.Abs throw OverflowException.
    ''' </summary>
    Public Shared Function GetNumberWords(ByVal number As Integer) As String
        Dim sb As New StringBuilder()
        If number = 0 Then
            Return GetRootNumberWord(0)
        ElseIf (number < 0) Then
            Return NumericStrings.NegativeString & NumericStrings.SpaceString & GetNumberWords(Math.Abs(number))
        Else
            ' The positions step 9, 6, 3, 2 and then 0, which ends the loop. Each power of ten
            ' used fits in Integer.
            Dim rootPosition As Integer = 9

            While rootPosition > 1
                Dim factor As Integer = CInt(Math.Pow(10, rootPosition))

                ' Each quotient is below 1000, except at 10^9 where it is at most 2, so the
                ' recursive call only ever words a value under 1000.
                If number \ factor > 0 Then
                    sb.Append(GetNumberWords(number \ factor))
                    sb.Append(NumericStrings.SpaceString)
                    sb.Append(GetRootNumberWord(factor))
                    sb.Append(NumericStrings.SpaceString)
                    number = number Mod factor
                End If

                If rootPosition = 9 Then
                    rootPosition = 6
                ElseIf rootPosition = 6 Then
                    rootPosition = 3
                ElseIf rootPosition = 3 Then
                    rootPosition = 2
                Else
                    rootPosition = 0
                End If
            End While

            ' The word "and" is added only when something larger was already written: 5 gives
            ' "five", while 105 gives "one hundred and five".
            If number > 0 Then
                If sb.Length > 0 Then
                    sb.Append(NumericStrings.AndString)
                    sb.Append(NumericStrings.SpaceString)
                End If

                If number < 20 Then
                    sb.Append(GetRootNumberWord(number))
                Else
                    sb.Append(GetRootNumberWord((number \ 10) * 10))
                    Dim underTen As Integer = number Mod 10

                    If underTen > 0 Then
                        sb.Append(NumericStrings.DashString)
                        sb.Append(GetRootNumberWord(underTen))
                    End If
                End If
            End If

            Return sb.ToString()
        End If
    End Function
    ''' <summary>
    ''' Opens the HKLM subkey read-only and copies its subkey names in the order GetSubKeyNames
    ''' returns them. A missing key or an access error gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function GetRegKeys(ByVal szKey As String) As ArrayList
        Dim objKey As RegistryKey = Nothing
        Dim arrkeys() As String
        Dim arrRet As New ArrayList()
        Try
            objKey = Registry.LocalMachine.OpenSubKey(szKey, False)
        Catch ex As Exception
            objKey = Nothing
        End Try
        If (objKey IsNot Nothing) Then
            Try
                arrkeys = objKey.GetSubKeyNames()
            Catch ex As Exception
                arrkeys = Nothing
            End Try
            If (arrkeys IsNot Nothing) Then
                For Each szKey In arrkeys
                    arrRet.Add(szKey)
                Next
            End If
            objKey.Close()
            objKey = Nothing
        End If
        Return (arrRet)
    End Function
    ''' <summary>
    ''' Uses the smaller of the two ratios so both sides fit within the maximum while keeping the
    ''' aspect ratio. Images are enlarged as well as shrunk: 200x100 into 100x100 gives 100x50. A
    ''' non-positive source size with a valid maximum leaves the default 0x0. A non-positive maximum
    ''' returns the source size unchanged.
    ''' </summary>
    Public Shared Function ScaleDimensions(ByVal objSize As Size, ByVal objMaxSize As Size, ByVal iMaxScale As Integer) As Size
        Dim szRet As Size
        Dim bGotMax As Boolean = False
        If (objMaxSize.Width > 0 AndAlso objMaxSize.Height > 0) Then
            bGotMax = True
        End If
        If (bGotMax) Then
            If (Not (objSize.Width <= 0 Or objSize.Height <= 0)) Then
                Dim iHRatio As Double = objMaxSize.Width / objSize.Width
                Dim iVRatio As Double = objMaxSize.Height / objSize.Height
                If (iHRatio < iVRatio) Then
                    szRet.Width = CInt(objSize.Width * iHRatio)
                    szRet.Height = CInt(objSize.Height * iHRatio)
                Else
                    szRet.Width = CInt(objSize.Width * iVRatio)
                    szRet.Height = CInt(objSize.Height * iVRatio)
                End If
            End If
            ' Caps growth on each axis separately, so the aspect ratio can change. Example: 50x25
            ' into 400x400 scales to 400x200. With iMaxScale 100 the width grows 350, so it is cut
            ' back to 150, and the height grows 175, so it is cut back to 125.
            If (iMaxScale > 0) Then
                Dim iDelta As Integer
                iDelta = szRet.Width - objSize.Width
                If (iDelta > iMaxScale) Then
                    szRet.Width -= (iDelta - iMaxScale)
                End If
                iDelta = szRet.Height - objSize.Height
                If (iDelta > iMaxScale) Then
                    szRet.Height -= (iDelta - iMaxScale)
                End If
            End If
        Else
            szRet.Width = objSize.Width
            szRet.Height = objSize.Height
        End If
        Return (szRet)
    End Function
    ''' <summary>
    ''' When stretching, the whole source image is drawn into dstRect. Otherwise it is drawn at its
    ''' own size from dstRect's top-left corner. Drawing exceptions are swallowed, and a Nothing
    ''' image draws nothing.
    ''' </summary>
    Public Shared Sub DrawImage(ByVal objImage As Image, ByVal dstRect As Rectangle, ByVal g As Graphics, ByVal bStrech As Boolean)
        If (objImage IsNot Nothing) Then
            If (bStrech) Then
                Dim rect As New Rectangle(0, 0, objImage.Width, objImage.Height)
                Try
                    g.DrawImage(objImage, dstRect, rect, GraphicsUnit.Pixel)
                Catch ex As Exception
                End Try
            Else
                Try
                    g.DrawImage(objImage, dstRect.X, dstRect.Y)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Centres the image in the rectangle with a 3-pixel margin on each side, shrinking it only
    ''' when it is too large. iMaxH holds the width-derived limit and iMaxW the height-derived one,
    ''' and the comparisons pair them the same way. Example: a 106x56 rectangle with a 200x100 image
    ''' gives limits 100 and 50 and ratio 0.5, so the image is drawn at 100x50 offset by (3,3). A
    ''' Nothing image throws on Width, which is caught as 0, so nothing is drawn.
    ''' </summary>
    Public Shared Sub DrawImage(ByVal e As System.Drawing.Graphics, ByVal objImage As System.Drawing.Image, ByVal objDrawRect As System.Drawing.RectangleF)
        Dim iImageH As Integer = 0
        Dim iImageW As Integer = 0
        Dim iYPos As Integer
        Dim iXPos As Integer
        Dim iMaxH As Integer = CInt(objDrawRect.Width - 6)
        Dim iMaxW As Integer = CInt(objDrawRect.Height - 6)
        Try
            iImageW = objImage.Width
        Catch ex As Exception
            iImageW = 0
        End Try
        Try
            iImageH = objImage.Height
        Catch ex As Exception
            iImageH = 0
        End Try
        If (iImageW > 0 And iImageH > 0) Then
            If (iImageH > iMaxW Or iImageW > iMaxH) Then
                Dim iTImageW As Integer = 0
                Dim iTImageH As Integer = 0
                Dim iTMaxW As Integer = iMaxH
                Dim iTMaxH As Integer = iMaxW
                Try
                    iTImageW = objImage.Width
                Catch ex As Exception
                    iTImageW = 0
                End Try
                Try
                    iTImageH = objImage.Height
                Catch ex As Exception
                    iTImageH = 0
                End Try
                If (iTImageW > 0 And iTImageH > 0) Then
                    ' dH is the width ratio and dW the height ratio, despite the names. The
                    ' smaller of the two keeps the whole image inside the limits.
                    Dim dH As Double = iTMaxW / iTImageW
                    Dim dW As Double = iTMaxH / iTImageH
                    If (dH < dW) Then
                        iImageW = CInt(iTImageW * dH)
                        iImageH = CInt(iTImageH * dH)
                    Else
                        iImageW = CInt(iTImageW * dW)
                        iImageH = CInt(iTImageH * dW)
                    End If
                End If
            End If
            iYPos = CInt(objDrawRect.Height / 2 - iImageH / 2)
            iXPos = CInt(objDrawRect.Width / 2 - iImageW / 2)
            DrawImage(objImage, New Rectangle(CInt(objDrawRect.Left + iXPos), CInt(objDrawRect.Top + iYPos), iImageW, iImageH), e, True)
        End If
    End Sub
    ''' <summary>
    ''' Accepts only ASCII digit strings of length 8, 12, 13 or 14 whose last digit matches the GS1
    ''' mod-10 check. An empty string fails on length. Nothing makes Regex.Replace throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Shared Function IsValidGtin(ByVal code As String) As Boolean
        If code <> New Regex("[^0-9]").Replace(code, "") Then Return False
        Select Case code.Length
            ' Check the length: It should be eight, twelve, thirteen or fourteen
            Case 8
                ' Left-padding to 14 digits keeps the weights aligned from the right, and the
                ' added zeros add nothing to the sum.
                code = "000000" & code
            Case 12
                code = "00" & code
            Case 13
                code = "0" & code
            Case 14
            Case Else
                Return False
        End Select
        ' Weights 3 and 1 alternate over the first 13 digits. Example: "4006381333931" pads to
        ' "04006381333931", the weighted sum is 89, and (10 - 9) Mod 10 = 1, which matches the
        ' last digit.
        Dim r(12) As Integer
        r(0) = Integer.Parse((code(0) & "")) * 3
        r(1) = Integer.Parse((code(1) & ""))
        r(2) = Integer.Parse((code(2) & "")) * 3
        r(3) = Integer.Parse((code(3) & ""))
        r(4) = Integer.Parse((code(4) & "")) * 3
        r(5) = Integer.Parse((code(5) & ""))
        r(6) = Integer.Parse((code(6) & "")) * 3
        r(7) = Integer.Parse((code(7) & ""))
        r(8) = Integer.Parse((code(8) & "")) * 3
        r(9) = Integer.Parse((code(9) & ""))
        r(10) = Integer.Parse((code(10) & "")) * 3
        r(11) = Integer.Parse((code(11) & ""))
        r(12) = Integer.Parse((code(12) & "")) * 3
        Dim sum As Integer = r(0) + r(1) + r(2) + r(3) + r(4) + r(5) + r(6) + r(7) + r(8) + r(9) + r(10) + r(11) + r(12)
        Dim check As Integer = ((10 - (sum Mod 10)) Mod 10)
        Dim last As Integer = Integer.Parse((code(13) & ""))
        Return check = last
    End Function
    ''' <summary>
    ''' m_iCompressType is 0 when m_arrRet is the caller's own bytes and 1 when it holds the zipped
    ''' bytes.
    ''' </summary>
    Public Class cCompressByteArrayResult
        Public m_iCompressType As Integer
        Public m_arrRet() As Byte
        Public m_szError As String
        Public Sub New()
            Me.m_szError = String.Empty
        End Sub
    End Class
    Public Class cDecompressBytesResult
        Public m_bCompressed As Boolean
        Public m_arrRet() As Byte
        Public m_szError As String
        Public Sub New()
            Me.m_szError = String.Empty
        End Sub
    End Class
    ''' <summary>
    ''' The caller's array is returned as-is, with type 0, unless ZipByteArray reports
    ''' m_bCompressed. m_szError is copied only in that case, so it stays empty otherwise.
    ''' </summary>
    Public Shared Function CompressByteArray(ByVal arrBytesToCompress() As Byte) As cCompressByteArrayResult
        Dim objRet As New cCompressByteArrayResult()
        objRet.m_arrRet = arrBytesToCompress
        objRet.m_iCompressType = 0
        If (arrBytesToCompress IsNot Nothing) Then
            If (arrBytesToCompress.Length > 0) Then
                Dim objZipLib As New cZIPUtilitiy()
                Dim objZipResult As cZIPUtilitiy.cZipByteArrayResult
                objZipResult = objZipLib.ZipByteArray(arrBytesToCompress)
                If (objZipResult.m_bCompressed) Then
                    objRet.m_iCompressType = 1
                    objRet.m_arrRet = objZipResult.m_arrRet
                    objRet.m_szError = objZipResult.m_szError
                End If
            End If
        End If
        Return (objRet)
    End Function
    Public Enum EncodingFormat
        eAscII = 0
        eUTF8 = 1
        e858 = 2
        eISO_8859_1 = 3
    End Enum

    ''' <summary>
    ''' These shared fields are set once on first use of the class, so the separators reflect the
    ''' culture current at that moment, not later changes. The protected constructor on a
    ''' NotInheritable class stops any instances from being made.
    ''' </summary>
    Private NotInheritable Class NumericStrings
        Public Const MAX_DECIMAL_VALUE As Decimal = 2147483647.2147483647D
        Public Shared DecimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture. _
            NumberFormat.NumberDecimalSeparator
        Public Shared GroupSeparator As String = System.Globalization.CultureInfo.CurrentCulture. _
            NumberFormat.NumberGroupSeparator

        Public Shared SpaceString As String = " "
        Public Shared AndString As String = "and"
        Public Shared DashString As String = "-"
        Public Shared DecimalString As String = "point"
        Public Shared NegativeString As String = "negative"

        Protected Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' GetNumberWords prints the member names themselves, so renaming a member changes the words
    ''' produced. Every value that method asks for must keep a member here.
    ''' </summary>
    Private Enum RootNumbers
        zero = 0
        one = 1
        two = 2
        three = 3
        four = 4
        five = 5
        six = 6
        seven = 7
        eight = 8
        nine = 9
        ten = 10
        eleven = 11
        twelve = 12
        thirteen = 13
        fourteen = 14
        fifteen = 15
        sixteen = 16
        seventeen = 17
        eighteen = 18
        nineteen = 19
        twenty = 20
        thirty = 30
        forty = 40
        fifty = 50
        sixty = 60
        seventy = 70
        eighty = 80
        ninety = 90
        hundred = 100
        thousand = 1000
        million = 1000000
        billion = 1000000000
    End Enum
    ''' <summary>
    ''' Computes the emulation value once and writes it for "&lt;AppName&gt;.exe" under both HKLM
    ''' and HKCU. It also sets three script-debugger flags to "no". HKLM writes need suitable
    ''' rights, and failures are logged rather than thrown, so the HKCU writes still run.
    ''' </summary>
    Public Shared Sub FixBrowserVersion(ByVal szAppPath As String, ByVal AppName As String)
        Dim ieVersion As Integer = cUtilities.GetEmbVersion()
        FixBrowserVersion_Internal(szAppPath, "HKEY_LOCAL_MACHINE", AppName & ".exe", ieVersion)
        FixBrowserVersion_Internal(szAppPath, "HKEY_CURRENT_USER", AppName & ".exe", ieVersion)
        FixScriptDebugging_Internal(szAppPath, "HKEY_LOCAL_MACHINE", "Disable Script Debugger", "no")
        FixScriptDebugging_Internal(szAppPath, "HKEY_CURRENT_USER", "DisableScriptDebuggerIE", "no")
        FixScriptDebugging_Internal(szAppPath, "HKEY_CURRENT_USER", "Disable Script Debugger", "no")
    End Sub
    ''' <summary>
    ''' On a 64-bit system the value goes to both the Wow6432Node and the native path, so 32-bit and
    ''' 64-bit readers both see it. Registry.SetValue stores the Integer as a DWORD and creates
    ''' missing keys.
    ''' </summary>
    Private Shared Sub FixBrowserVersion_Internal(ByVal szAppPath As String, ByVal root As String, ByVal appName As String, ByVal ieVer As Integer)
        Try
            If (cLicenceInfo.Is64BitOperatingSystem) Then
                Microsoft.Win32.Registry.SetValue(root & "\Software\Wow6432Node\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", appName, ieVer)
                Microsoft.Win32.Registry.SetValue(root & "\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", appName, ieVer)
            Else
                Microsoft.Win32.Registry.SetValue(root & "\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", appName, ieVer)
            End If
        Catch ex As Exception
            cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "FixBrowserVersion_Internal Ex: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The same two-path write as FixBrowserVersion_Internal, but storing a string value.
    ''' </summary>
    Private Shared Sub FixScriptDebugging_Internal(ByVal szAppPath As String, ByVal root As String, ByVal szSetting As String, ByVal szVal As String)
        Try
            If (cLicenceInfo.Is64BitOperatingSystem) Then
                Microsoft.Win32.Registry.SetValue(root & "\Software\Wow6432Node\Microsoft\Internet Explorer\Main", szSetting, szVal)
                Microsoft.Win32.Registry.SetValue(root & "\Software\Microsoft\Internet Explorer\Main", szSetting, szVal)
            Else
                Microsoft.Win32.Registry.SetValue(root & "\Software\Microsoft\Internet Explorer\Main", szSetting, szVal)
            End If
        Catch ex As Exception
            cLog.Log(szAppPath, cLog.eLogType.eEposErrors, "FixScriptDebugging_Internal Ex: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads four version values under the HKLM Internet Explorer key. For each it keeps the text
    ''' before the first dot, parses it, and returns the largest result. "11.0.9600" gives 11.
    ''' Missing values default to "0". If nothing parses, the result is 0.
    ''' </summary>
    Private Shared Function GetBrowserVersion() As Integer
        Dim piMajorBrowserVer As Integer
        Dim basekey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Internet Explorer"
        Dim valueName() As String = New String() {"svcVersion", "svcUpdateVersion", "Version", "W2kVersion"}
        Dim MajorBrowserVer As Integer = 0
        For i As Integer = 0 To valueName.Length - 1
            Dim value As Object = Nothing
            Try
                value = Microsoft.Win32.Registry.GetValue(basekey, valueName(i), "0")
            Catch ex As Exception
                value = Nothing
            End Try
            If Not (value Is Nothing) Then
                Dim ver As String = Convert.ToString(value)
                If Not ver Is Nothing Then
                    Dim dotIndex As Int32 = ver.IndexOf("."c)
                    ' The test requires dotIndex > 0, so a value starting with "." is parsed whole
                    ' and fails TryParse.
                    If dotIndex > 0 Then ver = ver.Substring(0, dotIndex)
                    Dim verNum As Integer = 0
                    If Int32.TryParse(ver, verNum) Then
                        MajorBrowserVer = Math.Max(MajorBrowserVer, verNum)
                    End If
                End If
            End If
        Next
        piMajorBrowserVer = MajorBrowserVer
        Return (piMajorBrowserVer)
    End Function

    ''' <summary>
    ''' Behaves like DeleteFile, but also reports the error. szErr ends holding the last exception
    ''' message after five failures, and is empty on success, on a missing file or on a Nothing
    ''' name.
    ''' </summary>
    Public Shared Function DeleteFileEx(ByVal szFileName As String, ByRef szErr As String) As Boolean
        Dim bRet As Boolean = False
        If (szErr Is Nothing) Then
            szErr = String.Empty
        End If
        If (szFileName IsNot Nothing) Then
            If (FileExists(szFileName)) Then
                Dim iIdx As Integer
                For iIdx = 1 To 5
                    Try
                        File.Delete(szFileName)
                        bRet = True
                    Catch ex As Exception
                        szErr = ex.Message
                        bRet = False
                    End Try
                    If (bRet) Then
                        szErr = String.Empty
                        Exit For
                    End If
                    System.Threading.Thread.Sleep(300)
                Next
            Else
                szErr = String.Empty
                bRet = True
            End If
        Else
            szErr = String.Empty
            bRet = True
        End If
        Return (bRet)
    End Function
    ''' <summary>
    ''' FindWindow with both arguments null returns a top-level window handle. SC_MONITORPOWER is
    ''' sent to it with 2 to switch the display off or -1 to switch it on. If the handle is zero, no
    ''' message is sent. m_iNum holds SendMessage's return value.
    ''' </summary>
    Public Shared Function TurnOffOnLCD(ByVal bOff As Boolean) As cTurnOffOnLCDResult
        Dim objRet As cTurnOffOnLCDResult = New cTurnOffOnLCDResult()
        Try
            objRet.m_lHandle = NativeMethods.FindWindow(vbNullString, vbNullString)
        Catch ex As Exception
            objRet.m_szError = ex.Message
            objRet.m_lHandle = IntPtr.Zero
        End Try
        If (bOff) Then
            If (objRet.m_lHandle <> IntPtr.Zero) Then
                Try
                    objRet.m_iNum = NativeMethods.SendMessage(CType(objRet.m_lHandle, IntPtr).ToInt32, WM_SYSCOMMAND, SC_MONITORPOWER, 2)
                Catch ex As Exception
                    objRet.m_szError = ex.Message
                End Try
            End If
        Else
            If (objRet.m_lHandle <> IntPtr.Zero) Then
                Try
                    objRet.m_iNum = NativeMethods.SendMessage(CType(objRet.m_lHandle, IntPtr).ToInt32, WM_SYSCOMMAND, SC_MONITORPOWER, -1)
                Catch ex As Exception
                    objRet.m_szError = ex.Message
                End Try
            End If
        End If
        Return (objRet)
    End Function
    ''' <summary>
    ''' A zero m_lHandle means the window lookup found nothing or threw.
    ''' </summary>
    Public Class cTurnOffOnLCDResult
        Public m_lHandle As IntPtr
        Public m_iNum As Integer
        Public m_szError As String
        Public Sub New()
            m_szError = String.Empty
        End Sub
    End Class
    ''' <summary>
    ''' Lists the numbers from NDP subkey names that start with "v", other than exactly "v4". The
    ''' leading "v" is removed before the text goes to StringToDouble, and only positive results are
    ''' kept. The console lines are diagnostic only and do not affect the list. An exception in the
    ''' loop ends enumeration, and the values collected so far are returned.
    ''' </summary>
    Public Shared Function GetDotNetVersion() As ArrayList
        Dim arrRet As New ArrayList()
        Dim subkey As RegistryKey
        Try
            subkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\", False)
        Catch ex As Exception
            subkey = Nothing
        End Try

        If Not subkey Is Nothing Then
            Try
                For Each versionKeyName As String In subkey.GetSubKeyNames
                    ' The comparison is exact and case-sensitive, so "v4.0" still passes while
                    ' "v4" does not.
                    If versionKeyName <> "v4" AndAlso versionKeyName.StartsWith("v") Then

                        Dim versionKey = subkey.OpenSubKey(versionKeyName)
                        Dim version = CStr(versionKey.GetValue("Version", ""))
                        Dim servicePack = versionKey.GetValue("SP", "").ToString()
                        Dim install = versionKey.GetValue("Install", "").ToString()
                        Dim dblVer As Double = cUtilities.StringToDouble(Mid(versionKeyName, 2))
                        If (dblVer > 0) Then
                            arrRet.Add(dblVer)
                        End If
                        If String.IsNullOrEmpty(install) Then 'No install info; it must be in a child subkey
                            System.Console.WriteLine(String.Format("{0}  {1}", versionKeyName, version))
                        Else
                            If (Not String.IsNullOrEmpty(servicePack) AndAlso install = "1") Then
                                System.Console.WriteLine(String.Format("{0}  {1}  SP{2}", versionKeyName, version, servicePack))
                            End If
                        End If
                        ' When the version key has no Version value of its own, its child subkeys
                        ' are read instead, for console output only.
                        If String.IsNullOrEmpty(version) Then
                            For Each subKeyName As String In versionKey.GetSubKeyNames()

                                Dim childKey = versionKey.OpenSubKey(subKeyName)
                                version = CStr(childKey.GetValue("Version", ""))
                                If Not String.IsNullOrEmpty(version) Then
                                    servicePack = childKey.GetValue("SP", "").ToString()
                                End If
                                install = childKey.GetValue("Install", "").ToString()
                                If String.IsNullOrEmpty(install) Then 'No install info; it must be in a child subkey
                                    System.Console.WriteLine(String.Format("{0}  {1}", versionKeyName, version))
                                ElseIf (Not String.IsNullOrEmpty(servicePack) AndAlso install = "1") Then
                                    System.Console.WriteLine(String.Format("{0}  {1}  SP{2}", subKeyName, version, servicePack))
                                ElseIf (install = "1") Then
                                    System.Console.WriteLine(String.Format("  {0}  {1}", subKeyName, version))
                                End If
                            Next
                        End If
                    End If
                Next
                subkey.Close()
                subkey = Nothing
            Catch ex As Exception
            End Try
        End If
        Return (arrRet)
    End Function

    ''' <summary>
    ''' Pairs a string with its replacement. Both fields start empty and are overwritten by the
    ''' constructor.
    ''' </summary>
    Private Class cStringVarReplacerResult
        Public m_szOldString As String = String.Empty
        Public m_szNewString As String = String.Empty
        Public Sub New(ByVal szOldString As String, ByVal szNewString As String)
            m_szOldString = szOldString
            m_szNewString = szNewString
        End Sub
    End Class


    Public Enum StrengthType
        Excellent = 6
        Good = 4
        Low = 3
        NoSignal = 1
        NotAWirelessAdapter = 0
        VeryGood = 5
        VeryLow = 2
        NetWorkCard = -1
    End Enum

    ''' <summary>
    ''' In these result holders m_szError starts as an empty string rather than Nothing, so callers
    ''' can test or append to it without a null check.
    ''' </summary>
    Public Class ReportSerializeResult
        Public m_bError As Boolean
        Public m_szError As String = ""
        Public m_lFileLen As Long
        Public m_objResult As cReportSummary
    End Class
    Public Class TransSerializeResult
        Public m_bError As Boolean
        Public m_szError As String = ""
        Public m_lFileLen As Long
        Public m_objResult As cTransaction
    End Class
    Public Class SerializeResult
        Public m_bError As Boolean
        Public m_szError As String = ""
        Public m_lFileLen As Long
    End Class
    Public Class DeSerializeResult
        Public m_bError As Boolean
        Public m_szError As String = ""
        Public m_lFileLen As Long
    End Class
    ''' <summary>
    ''' Only types whose name starts with "eposdatabase", "poslink" or "customcontrol", ignoring
    ''' case, and the framework's System.Collections.ArrayList and System.Object that this program's
    ''' objects hold, are resolved; any other type throws SerializationException. The prefixes are
    ''' plain tests on the name, not namespace matches. A type is taken only from an assembly already
    ''' loaded in the process under the name the stream gives; no assembly is loaded for the stream.
    ''' Types in a new namespace, or other framework types, must be added here or their
    ''' deserialisation fails.
    ''' </summary>
    Public NotInheritable Class CustomBinder
        Inherits SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            'see if this is a system object
            Dim objType As Type
            Dim bSys As Boolean = False
            ' The tests are independent, so any single match marks the type as allowed. The prefix
            ' tests ignore case, while the two framework names must match exactly.
            If (typeName.ToLower().StartsWith("eposdatabase")) Then
                bSys = True
            End If
            If (typeName = "System.Collections.ArrayList" OrElse typeName = "System.Object") Then
                bSys = True
            End If
            If (typeName.ToLower().StartsWith("poslink")) Then
                bSys = True
            End If
            If (typeName.ToLower().StartsWith("customcontrol")) Then
                bSys = True
            End If
            If (Not bSys) Then
                Throw New SerializationException("Type not allowed: " & typeName)
            End If

            ' The type is looked up only in the loaded assemblies with the name the stream gives,
            ' whatever its version. A type not found there throws, as Nothing would let the
            ' formatter load the stream's assembly itself.
            objType = Nothing
            ' Parsing the stream's assembly string and keeping only the simple name means version,
            ' culture and public key token play no part in the match.
            Dim szAssembly As String = New AssemblyName(assemblyName).Name
            For Each objAssembly As [Assembly] In AppDomain.CurrentDomain.GetAssemblies()
                ' Assemblies are tried in load order until one with the same simple name yields
                ' the type. A same-named assembly that lacks the type is passed over for a later
                ' one.
                If (objType Is Nothing AndAlso String.Equals(objAssembly.GetName().Name, szAssembly, StringComparison.OrdinalIgnoreCase)) Then
                    objType = objAssembly.GetType(typeName)
                End If
            Next
            If (objType Is Nothing) Then
                Throw New SerializationException("Type not found: " & typeName)
            End If
            Return (objType)
        End Function
    End Class
    ''' <summary>
    ''' A browser version above 9 gives version*1000+1, so 11 gives 11001. Versions 8 and 9 give
    ''' version*1111, so 9 gives 9999. Anything lower, including 0 when nothing was readable, gives
    ''' the fixed &amp;H2AFA. FixBrowserVersion writes this number.
    ''' </summary>
    Public Shared Function GetEmbVersion() As Integer
        Dim iVer As Integer
        Dim iBrowserVer As Integer = GetBrowserVersion()
        If (iBrowserVer > 9) Then
            iVer = iBrowserVer * 1000 + 1
        Else
            If (iBrowserVer > 7) Then
                iVer = iBrowserVer * 1111
            Else
                iVer = &H2AFA
            End If
        End If
        Return (iVer)
    End Function
    Public Class cMotherBoardInfo
        Public m_szMotherboardManufacturer As String
        Public m_szMotherboardSerialNo As String
        Public m_szMotherboardProductID As String
        Public m_szBiosSerial As String
        Public m_szBiosManufacturer As String
        Public m_szBiosVersion As String
        Public m_bError As Boolean
        Public m_szError As String
    End Class
    Public Class cMonitorBrightnessLevel
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_iLevel() As Byte
        Public m_iLevels As Integer
        Public m_iCurrentBrightNess As Integer
        Public m_szActive As String
        Public m_szInstanceName As String
    End Class
    Public Class cFileInfoResult
        Public m_dtLastWriteTime As DateTime
        Public m_dtCreateTime As DateTime
        Public m_objAge As TimeSpan
    End Class
    ''' <summary>
    ''' A half-open window from m_dtStart up to m_dtEnd, carrying the business hour that decides
    ''' which end names the day.
    ''' </summary>
    Public Class cTestDate
        Public m_dtEnd As DateTime
        Public m_dtStart As DateTime
        Public m_iBusHour As Integer
        Public Function InRange(ByVal dateToCheck As DateTime) As Boolean
            ' The start is inclusive and the end exclusive, so an input exactly at the business
            ' hour belongs to the window that opens then. With hour 6, D 06:00 matches the window
            ' from D 06:00 to D+1 06:00, not the one ending at D 06:00.
            Return dateToCheck >= m_dtStart AndAlso dateToCheck < m_dtEnd
        End Function
        Public ReadOnly Property DateOnly() As DateTime
            Get
                Dim dtRet As DateTime
                ' For hours above 12 the day is named by the window's end date. Hour 18 and input
                ' D 20:00 fall in the window D 18:00 to D+1 18:00, giving D+1. For hours of 12 or
                ' less the start date is used.
                If (m_iBusHour > 12) Then
                    dtRet = New DateTime(m_dtEnd.Year, m_dtEnd.Month, m_dtEnd.Day)
                Else
                    dtRet = New DateTime(m_dtStart.Year, m_dtStart.Month, m_dtStart.Day)
                End If
                Return (dtRet)
            End Get
        End Property
    End Class
End Class
