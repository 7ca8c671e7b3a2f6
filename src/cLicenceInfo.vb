Imports System.IO
Imports System.ServiceProcess
Imports System.Management


''' <summary>
''' Holds a licence record that is tied to one PC. It reads the record from an encrypted file,
''' checks the serial number stored there against one worked out for this machine, and writes the
''' record back when fields are filled in or repaired. The constructor builds sixteen wheel tables
''' and works out the PC serial. PopulateMembers decrypts the file, splits it on ChrW(3) into fields
''' by position and fills the members; FileString and UpdateFile write the same field order back, so
''' the two must change together. SerialNoMatch works out the PC serial again, using the method
''' recorded in the file, when the two serials differ. CreateKey turns a serial into a
''' five-character key, and RemainingDays counts down from the start date over the grace period.
''' </summary>
Public Class cLicenceInfo

    Public Enum eProduct
        eUnknown = 0
        ePosLink = 1
        ePosLinkKV = 2
        eClockOnClockOff = 3
        ePosLinkHandheld = 4
    End Enum

    Public Enum eSerialNoGenMethod
        eUnknown = 0
        eDLL = 1
        eDeviceID = 2
        eMac = 3
    End Enum

    ''' <summary>
    ''' Serial read from field 0 of the licence file, or bound to this PC's serial on first load
    ''' when that field is empty.
    ''' </summary>
    Private m_szSerialNoInFile As String = ""
    ''' <summary>
    ''' Method recorded in field 14 for how the file's serial was made; SerialNoMatch uses it to
    ''' pick the method when it works out the PC serial again.
    ''' </summary>
    Private m_eSerialNoInFileGenMethod As eSerialNoGenMethod
    Private m_eProduct As eProduct = eProduct.eUnknown
    ''' <summary>
    ''' Field 15 of the file; PopulateMembers never leaves it below 1.
    ''' </summary>
    Private m_iRDPConnections As Integer
    Private m_bLicenceDisabled As Boolean
    Public m_dtStartDate As Date
    Public m_dtExpireDate As Date
    Public m_bHasExpireDate As Boolean
    Public m_bPayCodeEntered As Boolean
    Private m_szPayCode As String = ""
    Private m_szExtraCode As String = ""
    Public m_bExtraCodeEntered As Boolean
    ''' <summary>
    ''' Number of days after m_dtStartDate that the licence runs; PopulateMembers falls back to 90
    ''' when field 12 cannot be read.
    ''' </summary>
    Public m_lGracePeriod As Long
    Public m_lLicenceNo As Long
    Public m_lLastPaymentPromptDay As Integer = 0
    ''' <summary>
    ''' Serial worked out for this machine in the constructor and refreshed by SerialNoMatch; it
    ''' stays empty when the constructor is given a Nothing path.
    ''' </summary>
    Private m_szPcSerialNo As String = ""
    Private m_ePcSerialNoGenMethod As eSerialNoGenMethod
    Private m_bNewDLL As Boolean
    Private m_bIs64Bit As Boolean
    Private m_szCompanyCode As String
    Private m_szLocationCode As String
    Private m_iTerminalNo As Integer
    Private m_iReceiptPrinterNo As Integer
    Private m_iTillModel As Integer
    Private m_iPosMode As Integer
    Private m_bIsMaster As Boolean
    Private m_szWebServiceURL As String
    ''' <summary>
    ''' Last error text from the hardware-ID calls, or "DLL NOT FOUND", kept for display after
    ''' PcSerialNumber returns an empty serial.
    ''' </summary>
    Private m_szSerialNoException As String = ""
    ''' <summary>
    ''' Sixteen entries so that any single hex digit from 0 to F can select a wheel in CreateKey.
    ''' </summary>
    Public m_ObjWheels(15) As cWheelCodes
    ''' <summary>
    ''' Extra days added to the grace period once the extra code has been entered.
    ''' </summary>
    Private Const GRACE_DAYS As Integer = 28
    Private ReadOnly m_szLicFile As String = String.Empty
    Private ReadOnly m_szAppPath As String = String.Empty

    ''' <summary>
    ''' m_bOK is False when the file is missing, cannot be opened or a required field fails to
    ''' convert; m_bFileCorrupt marks text that is empty or splits into fewer than two fields;
    ''' m_iGenMethod carries the PC's serial method.
    ''' </summary>
    Public Class cPopulateMembersResult
        Public m_bOK As Boolean
        Public m_bFileCorrupt As Boolean
        Public m_iGenMethod As Integer
    End Class

    ''' <summary>
    ''' m_NewDLL records whether SetLicenseKey succeeded, which decides whether GetHardwareID2 or
    ''' the keyed GetHardwareID is called.
    ''' </summary>
    Private Class cPcSerialNoResult
        Public m_szSerialNo As String
        Public m_eMethod As eSerialNoGenMethod
        Public m_NewDLL As Boolean
    End Class


    ''' <summary>
    ''' Encrypts the raw server bytes into Licence.Lic, then loads the members from that file.
    ''' szAppPath is joined directly to the file name, so it must end with a path separator. The
    ''' result reports only whether the stream could be opened.
    ''' </summary>
    Function WriteDataFromServer(ByVal szAppPath As String, ByVal arrServerData() As Byte) As Boolean
        If arrServerData IsNot Nothing Then
            Dim szLicFile As String = szAppPath & "Licence.Lic"
            Dim fs As FileStream = cUtilities.CreateFileStream(szLicFile)
            If fs IsNot Nothing Then
                Dim strEncriptedBytes() As Byte = DesEncryption.Encrypt(arrServerData, "YOUR_KEY")
                Try
                    fs.Write(strEncriptedBytes, 0, strEncriptedBytes.Length)
                Catch ex As Exception
                End Try
                cUtilities.CloseFileStream(fs)
                PopulateMembers(szLicFile)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same write as WriteDataFromServer but shared and without reloading members, so it can run
    ''' without an instance.
    ''' </summary>
    Shared Function SaveLicenceDataFromServer(ByVal szLicenceFile As String, ByVal arrServerData() As Byte) As Boolean
        If arrServerData IsNot Nothing Then
            Dim fs As FileStream = cUtilities.CreateFileStream(szLicenceFile)
            If fs IsNot Nothing Then
                Dim strEncriptedBytes() As Byte = DesEncryption.Encrypt(arrServerData, "YOUR_KEY")
                Try
                    fs.Write(strEncriptedBytes, 0, strEncriptedBytes.Length)
                Catch ex As Exception
                End Try
                cUtilities.CloseFileStream(fs)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds the wheel tables, then works out this machine's serial. Each wheel pairs a
    ''' 16-character string with five numbers; CreateKey reads five positions from a wheel by index
    ''' 0 to 4 and uses them to index the 16-character cleaned serial.
    ''' </summary>
    Public Sub New(ByVal szAppPath As String, ByVal szLicFile As String, ByVal eProduct As eProduct)
        MyBase.New()
        m_szAppPath = szAppPath
        m_szLicFile = szLicFile
        m_eDefaultProduct = eProduct
        Dim ObjWheel As cWheelCodes
        ObjWheel = New cWheelCodes
        'Wheel 1
        ObjWheel.AddPattern("5499164925AHQLV5", 1, 7, 15, 4, 12)
        m_ObjWheels(0) = ObjWheel

        'Wheel 2
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("2545185AUD4MQPBT", 6, 8, 3, 1, 9)
        m_ObjWheels(1) = ObjWheel

        'Wheel 3
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("MK5837DS97LP39FM", 15, 1, 12, 6, 2)
        m_ObjWheels(2) = ObjWheel

        'Wheel 4
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("GURT6852MKB8519M", 4, 12, 0, 9, 3)
        m_ObjWheels(3) = ObjWheel

        'Wheel 5
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("IBS1996STFCKWILM", 8, 2, 6, 8, 1)
        m_ObjWheels(4) = ObjWheel

        'Wheel 6
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("J8DLDS9DSFJVK62K", 1, 5, 13, 15, 12)
        m_ObjWheels(5) = ObjWheel

        'Wheel 7
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("KEMADKIL5487UILT", 10, 12, 1, 2, 8)
        m_ObjWheels(6) = ObjWheel

        'Wheel 8
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("PAD873MKG7PHMAQW", 2, 4, 10, 12, 15)
        m_ObjWheels(7) = ObjWheel

        'Wheel 9
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("813HDA147TYPE91Z", 8, 2, 11, 10, 12)
        m_ObjWheels(8) = ObjWheel

        'Wheel 10
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("813HDA147TYPE91H", 9, 1, 4, 8, 7)
        m_ObjWheels(9) = ObjWheel

        'Wheel 1
        ObjWheel = New cWheelCodes
        ' The entries at indexes 10 to 15 reuse strings from earlier wheels with other numbers, so
        ' the label above each block is not the array index CreateKey selects by.
        ObjWheel.AddPattern("5499164925AHQLV5", 4, 5, 14, 15, 2)
        m_ObjWheels(10) = ObjWheel

        'Wheel 2
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("2545185AUD4MQPBT", 5, 7, 2, 2, 10)
        m_ObjWheels(11) = ObjWheel

        'Wheel 3
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("MK5837DS97LP39FM", 12, 11, 10, 1, 3)
        m_ObjWheels(12) = ObjWheel

        'Wheel 7
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("KEMADKIL5487UILT", 1, 2, 8, 3, 11)
        m_ObjWheels(13) = ObjWheel

        'Wheel 8
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("PAD873MKG7PHMAQW", 12, 14, 2, 3, 9)
        m_ObjWheels(14) = ObjWheel

        'Wheel 10
        ObjWheel = New cWheelCodes
        ObjWheel.AddPattern("813HDA147TYPE91N", 7, 14, 1, 2, 7)
        m_ObjWheels(15) = ObjWheel
        ' With a Nothing path no hardware probing is done, so PcSerialNo stays empty and
        ' PCSerialNoGenMethod stays eUnknown. Passing eUnknown skips both preferred branches of
        ' PcSerialNumber, so the DLL is tried first and the MAC-based ID second.
        If (szAppPath IsNot Nothing) Then
            Dim Result As cPcSerialNoResult = PcSerialNumber(eSerialNoGenMethod.eUnknown, szAppPath)
            m_szPcSerialNo = Result.m_szSerialNo
            m_ePcSerialNoGenMethod = Result.m_eMethod
            m_bNewDLL = Result.m_NewDLL
        End If
    End Sub

    Public Property SerialNoInFileGenMethod() As eSerialNoGenMethod
        Get
            Return m_eSerialNoInFileGenMethod
        End Get
        Set(ByVal Value As eSerialNoGenMethod)
            m_eSerialNoInFileGenMethod = Value
        End Set
    End Property

    Public ReadOnly Property NewDLL() As Boolean
        Get
            Return m_bNewDLL
        End Get
    End Property

    Public ReadOnly Property IS64Bit() As Boolean
        Get
            Return m_bIs64Bit
        End Get
    End Property

    Public ReadOnly Property PCSerialNoGenMethod() As eSerialNoGenMethod
        Get
            Return m_ePcSerialNoGenMethod
        End Get
    End Property

    ''' <summary>
    ''' Reading this property can change state: an unknown product is replaced by the default
    ''' product, so FileString writes the default in place of 0.
    ''' </summary>
    Public Property Product() As eProduct
        Get
            If m_eProduct = eProduct.eUnknown Then
                m_eProduct = m_eDefaultProduct
            End If
            Return m_eProduct
        End Get
        Set(ByVal eproduct As eProduct)
            m_eProduct = eproduct
        End Set
    End Property

    Public ReadOnly Property RDPConnections() As Integer
        Get
            Return m_iRDPConnections
        End Get
    End Property

    Public Property LicenceDisabled() As Boolean
        Get
            Return m_bLicenceDisabled
        End Get
        Set(ByVal value As Boolean)
            m_bLicenceDisabled = value
        End Set
    End Property

    Private m_eDefaultProduct As eProduct = eProduct.eUnknown
    Public Property DefaultProduct() As eProduct
        Get
            Return m_eDefaultProduct
        End Get
        Set(ByVal value As eProduct)
            m_eDefaultProduct = value
        End Set
    End Property


    ''' <summary>
    ''' Builds text such as "L/N:1234, " followed by either the registered text or the days-left
    ''' text from DaysLeftString.
    ''' </summary>
    Public ReadOnly Property LicenceDesc() As String
        Get
            Dim szStatus As String = New String(cUsrTxt.Txt("NO LICENCE"))
            Dim sz As String = New String(cUsrTxt.Txt("NOT REGISTERED"))
            If m_bPayCodeEntered Then
                sz = cUsrTxt.Txt("REGISTERED")
            Else
                sz = DaysLeftString
            End If
            Return "L/N:" & m_lLicenceNo & ", " & sz
        End Get
    End Property

    Public ReadOnly Property SerialNoException() As String
        Get
            Return m_szSerialNoException
        End Get
    End Property

    Public Property Paycode() As String
        Get
            If m_szPayCode Is Nothing Then m_szPayCode = String.Empty
            Return m_szPayCode
        End Get
        Set(ByVal szPayCode As String)
            m_szPayCode = szPayCode
        End Set
    End Property

    ''' <summary>
    ''' The getter upper-cases the code, but the stored value keeps the case it was set with, and
    ''' FileString writes it unchanged.
    ''' </summary>
    Public Property ExtraCode() As String
        Get
            Return m_szExtraCode.ToUpper
        End Get
        Set(ByVal szExtraCode As String)
            m_szExtraCode = szExtraCode
        End Set
    End Property

    Public ReadOnly Property PcSerialNo() As String
        Get
            If m_szPcSerialNo Is Nothing Then m_szPcSerialNo = String.Empty
            Return m_szPcSerialNo
        End Get
    End Property

    ''' <summary>
    ''' When the new file serial equals this PC's serial, the PC's method is copied so that the
    ''' record states how the serial was made. PopulateMembers assigns the field directly and so
    ''' bypasses this.
    ''' </summary>
    Public Property SerialNoInFile() As String
        Get
            If m_szSerialNoInFile Is Nothing Then m_szSerialNoInFile = String.Empty
            Return m_szSerialNoInFile
        End Get
        Set(ByVal szSerialNo As String)
            If m_szSerialNoInFile <> szSerialNo Then
                m_szSerialNoInFile = szSerialNo
                If (SerialNoInFile = PcSerialNo) Then
                    SerialNoInFileGenMethod = PCSerialNoGenMethod
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' RemainingDays is worked out anew on each read here, so the three reads each use the current
    ''' time. Because RemainingDays is clamped at 0, the payment-code prompt replaces the count once
    ''' the period has run out; a value of 1 selects the singular text.
    ''' </summary>
    Public ReadOnly Property DaysLeftString() As String
        Get
            Dim sz As String
            sz = RemainingDays
            If RemainingDays = 1 Then
                sz = cUsrTxt.Txt("#1 Day Left", sz)
            Else
                sz = cUsrTxt.Txt("#1 Days Left", sz)
            End If
            If RemainingDays < 1 Then sz = cUsrTxt.Txt("Enter Payment Code")
            Return sz
        End Get
    End Property

    ''' <summary>
    ''' Rounds a positive fraction up by splitting its text at the decimal point. For example, 2.3
    ''' becomes "2" and "3", so the result is 3; 2.0 prints as "2" with no point, so the result is
    ''' 2.
    ''' </summary>
    Public Function GoHigher(ByVal var As Double) As Long
        Dim szstr As String = CStr(var)
        Dim index As Integer = szstr.IndexOf(".")
        Dim lResult As Long = 0
        If index = -1 Then
            lResult = CLng(var)
        Else
            Dim sz() As String = Split(CStr(var), ".")
            If CDbl(sz(1)) > 0 Then
                lResult = CLng(CDbl(sz(0)) + 1)
            Else
                lResult = var
            End If
        End If
        Return lResult
    End Function
    ''' <summary>
    ''' The end date is the start date plus the grace period, plus 28 days when the extra code has
    ''' been entered. For example, with a grace period of 90 and the current time 1.5 days before
    ''' the end date, GoHigher gives 2. Negative results are reported as 0.
    ''' </summary>
    Public ReadOnly Property RemainingDays() As Long
        Get
            Dim dtD As DateTime
            Dim lDays As Long
            lDays = m_lGracePeriod
            If m_bExtraCodeEntered Then
                lDays = lDays + GRACE_DAYS
            End If
            dtD = m_dtStartDate.AddDays(lDays) 'the end date
            Dim DaysLeft As New TimeSpan
            DaysLeft = dtD - Date.Now
            Dim lNoOfDays As Long = GoHigher(DaysLeft.TotalDays)
            If (lNoOfDays < 0) Then lNoOfDays = 0
            Return lNoOfDays
        End Get
    End Property

    ''' <summary>
    ''' Total length of the licence in days, whatever the current date: 90, or 118 with the extra
    ''' code.
    ''' </summary>
    Public ReadOnly Property DaysToExpire() As Long
        Get
            Dim lDays As Long
            lDays = m_lGracePeriod
            If m_bExtraCodeEntered Then
                lDays += GRACE_DAYS
            End If
            Return lDays
        End Get
    End Property

    ''' <summary>
    ''' A 32-bit process checks that kernel32 exports IsWow64Process before calling it, because
    ''' older systems lack it. Any failure counts as not 64-bit.
    ''' </summary>
    Public Shared Function Is64BitOperatingSystem() As Boolean
        ' Check if this process is natively an x64 process. If it is, it
        ' certainly is running on a 64-bit operating system.
        If (IntPtr.Size = 8) Then
            Return True
        End If

        ' Check if this process is an x86 process running on a 64-bit
        ' operating system.
        Dim retVal As Boolean
        Dim isWow64 As Boolean = False
        Dim Result As Boolean
        Try
            Result = NativeMethods.DoesWin32MethodExist("kernel32.dll", "IsWow64Process")
        Catch ex As Exception
            Result = False
        End Try
        If (Result = True) Then
            Try
                ' The call's return value only signals that the call succeeded; retVal holds the
                ' actual answer, so both must be True.
                isWow64 = NativeMethods.IsWow64Process(NativeMethods.GetCurrentProcess(), retVal) AndAlso retVal
            Catch ex As Exception
                isWow64 = False
            End Try
        End If
        Return (isWow64)
    End Function
    ''' <summary>
    ''' Produces this machine's serial and records how it was obtained. The requested method is
    ''' tried first, then the hardware-ID DLL (only on a 32-bit OS), then the MAC-based ID. If all
    ''' of these fail, the serial is empty and the method is eUnknown. This also sets m_bIs64Bit and
    ''' may set m_szSerialNoException.
    ''' </summary>
    Private Function PcSerialNumber(ByVal eUseType As eSerialNoGenMethod, ByVal szAppPath As String) As cPcSerialNoResult
        Dim b1 As Boolean = True
        Dim b2 As Boolean = False
        Dim b3 As Boolean = False
        Dim b4 As Boolean = False
        Dim Result As New cPcSerialNoResult()
        Result.m_szSerialNo = String.Empty
        Result.m_eMethod = eSerialNoGenMethod.eUnknown
        ' Created up front because both the eMac branch and the final fallback read PCID from it.
        Dim ObjMac As New cCodeFromMac(szAppPath)
        m_bIs64Bit = Is64BitOperatingSystem()
        cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "PcSerialNumber - 64: " & m_bIs64Bit & " Type: " & eUseType)
        Select Case eUseType
            Case eSerialNoGenMethod.eDLL
                If Result.m_szSerialNo.Length = 0 AndAlso Not m_bIs64Bit Then
                    'Setkeycode before excall GetHardwareID.
                    'If not setkeycode, a Dialogbox "LCD File missing, Do you want activate trial license?" will be appear.
                    'With trial period, you are allowed to use H3ID for maximum 7 days. Once it is expired, this error message will be appeared again & again.
                    'When call SetLicenseKey, expdate property in LCD file will be updated.
                    Result.m_NewDLL = False
                    Try
                        'With new software key (key4), serial # will be different than what is set for the old software key. Need to issue new code.
                        NativeMethods.SetLicenseKey("YOUR-HARDWAREID-LICENSE-KEY")
                        ' Set only when SetLicenseKey did not throw; it selects GetHardwareID2,
                        ' which needs no key, over the older keyed GetHardwareID.
                        Result.m_NewDLL = True
                    Catch ex As Exception
                        cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "PcSerialNumber - SetLicenseKey Ex: " & ex.Message)
                    End Try
                    'set keycode when call GetHardwareID2 is not required
                    If (cUtilities.FileExists(szAppPath & "HardwareID.dll") = True) Then
                        Try
                            If Result.m_NewDLL Then
                                Result.m_szSerialNo = NativeMethods.GetHardwareID2(b1, b2, b3, b4)
                            Else
                                Result.m_szSerialNo = NativeMethods.GetHardwareID(b1, b2, b3, b4, "YOUR-KEY")
                            End If
                        Catch ex As Exception
                            cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "PcSerialNumber - GetHardwareID New: " & Result.m_NewDLL & " Ex: " & ex.Message)
                            m_szSerialNoException = ex.Message
                            Result.m_szSerialNo = String.Empty
                        End Try
                    Else
                        cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "PcSerialNumber - GetHardwareID DLL NOT FOUND")
                        m_szSerialNoException = "DLL NOT FOUND"
                        Result.m_szSerialNo = String.Empty
                    End If
                    ' The method is recorded only for a non-empty serial, so a failed attempt
                    ' leaves eUnknown and lets the fallbacks below run.
                    If Result.m_szSerialNo.Length > 0 Then
                        Result.m_eMethod = eSerialNoGenMethod.eDLL
                    End If
                End If
            Case eSerialNoGenMethod.eMac
                If Result.m_szSerialNo.Length = 0 Then
                    Result.m_szSerialNo = ObjMac.PCID
                    If Result.m_szSerialNo.Length > 0 Then
                        Result.m_eMethod = eSerialNoGenMethod.eMac
                    End If
                End If
        End Select
        ' Runs when no method was requested, or when the requested method produced nothing. On a
        ' 64-bit OS the DLL is never tried, and the MAC fallback decides.
        If Result.m_szSerialNo.Length = 0 AndAlso Not m_bIs64Bit Then
            Try
                'With new software key (key4), serial # will be different than what is set for the old software key. Need to issue new code.
                NativeMethods.SetLicenseKey("YOUR-HARDWAREID-LICENSE-KEY")
                Result.m_NewDLL = True
            Catch ex As Exception
                cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "PcSerialNumber - SetLicenseKey2 EX: " & ex.Message)
            End Try
            'set keycode when call GetHardwareID2 is not required
            If (cUtilities.FileExists(szAppPath & "HardwareID.dll") = True) Then
                Try
                    If Result.m_NewDLL Then
                        Result.m_szSerialNo = NativeMethods.GetHardwareID2(b1, b2, b3, b4)
                    Else
                        Result.m_szSerialNo = NativeMethods.GetHardwareID(b1, b2, b3, b4, "YOUR-KEY")
                    End If
                Catch ex As Exception
                    cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "PcSerialNumber - GetHardwareID2 New: " & Result.m_NewDLL & " Ex: " & ex.Message)
                    m_szSerialNoException = ex.Message
                    Result.m_szSerialNo = String.Empty
                End Try
            Else
                cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "PcSerialNumber - GetHardwareID DLL NOT FOUND")
                m_szSerialNoException = "DLL NOT FOUND"
                Result.m_szSerialNo = String.Empty
            End If
            If Result.m_szSerialNo.Length > 0 Then
                Result.m_eMethod = eSerialNoGenMethod.eDLL
            End If
        End If
        ' Last resort; if PCID is also empty, the caller receives an empty serial with eUnknown.
        If Result.m_szSerialNo.Length = 0 Then
            Result.m_szSerialNo = ObjMac.PCID
            If Result.m_szSerialNo.Length > 0 Then
                Result.m_eMethod = eSerialNoGenMethod.eMac
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Writes the encrypted FileString as a single line, and the result reports only whether the
    ''' writer could be opened. PopulateMembers reads the whole text back and decrypts it with
    ''' DecryptText, so the EncryptText and DecryptText pair must stay matched.
    ''' </summary>
    Public Function UpdateFile(ByVal szFile As String) As Boolean
        Dim bResult As Boolean = False
        Dim sw As StreamWriter
        sw = cUtilities.OpenStreamWriter(szFile, False, False)
        If sw IsNot Nothing Then
            Dim szStr As String = FileString()
            'encode the string. Encryption
            Dim szEncrypt As String = EncryptText(szStr)
            Try
                sw.WriteLine(szEncrypt)
            Catch ex As Exception
            End Try
            cUtilities.CloseStreamWriter(sw)
            bResult = True
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Builds the plain record, with fields separated by ChrW(3) in this order: 0 serial, 1 pay
    ''' code, 2 extra code, 3–5 start day, month and year, 6–8 expiry or 0s, 9 licence number, 10
    ''' and 11 entered flags, 12 grace period, 13 product, 14 serial method, 15 RDP, 16 disabled,
    ''' then 17–24 the site settings. PopulateMembers reads fields by these indexes. The trailing
    ''' separator adds an empty 26th part when split, so the record splits into more than 18 parts
    ''' and the optional fields are parsed.
    ''' </summary>
    Public Function FileString() As String
        Dim szStr As String = ""
        szStr += SerialNoInFile
        szStr += ChrW(3) & m_szPayCode

        szStr += ChrW(3) & m_szExtraCode
        szStr += ChrW(3) & m_dtStartDate.Day
        szStr += ChrW(3) & m_dtStartDate.Month
        szStr += ChrW(3) & m_dtStartDate.Year
        szStr += ChrW(3)
        ' With no expiry date the three parts are written as 0, and PopulateMembers then reads the
        ' record back as having no expiry, since any zero part clears m_bHasExpireDate.
        If m_bHasExpireDate Then
            szStr &= m_dtExpireDate.Day
            szStr += ChrW(3) & m_dtExpireDate.Month
            szStr += ChrW(3) & m_dtExpireDate.Year
            szStr += ChrW(3)
        Else
            szStr += "0"
            szStr += ChrW(3) & "0"
            szStr += ChrW(3) & "0"
            szStr += ChrW(3)
        End If
        szStr &= m_lLicenceNo
        szStr += ChrW(3)
        If m_bPayCodeEntered Then
            szStr += "1"
        Else
            szStr += "0"
        End If

        szStr += ChrW(3)
        If m_bExtraCodeEntered Then
            szStr += "1"
        Else
            szStr += "0"
        End If

        szStr += ChrW(3) & m_lGracePeriod
        ' Goes through the Product property, so an unknown product is written as the default
        ' product.
        szStr += ChrW(3) & CInt(Product)
        ' The enum is written as its number, which PopulateMembers reads back with CInt.
        szStr += ChrW(3) & SerialNoInFileGenMethod

        szStr += ChrW(3) & m_iRDPConnections
        szStr += ChrW(3)

        If m_bLicenceDisabled Then
            szStr += "1"
        Else
            szStr += "0"
        End If

        szStr += ChrW(3) & CompanyCode
        szStr += ChrW(3) & LocationCode
        szStr += ChrW(3) & TerminalNo
        szStr += ChrW(3) & TillModel
        szStr += ChrW(3) & PosMode
        szStr += ChrW(3) & ReceiptPrinterNo
        ' Written as the text form of the Boolean and parsed back by StringToBool in
        ' PopulateMembers.
        szStr += ChrW(3) & IsMaster
        szStr += ChrW(3) & WebServiceURL
        szStr += ChrW(3)

        Return szStr
    End Function

    ''' <summary>
    ''' The getters return an empty string in place of Nothing, so FileString and other callers see
    ''' an empty field.
    ''' </summary>
    Public Property CompanyCode() As String
        Get
            If m_szCompanyCode Is Nothing Then Return String.Empty Else Return m_szCompanyCode
        End Get
        Set(ByVal szStr As String)
            m_szCompanyCode = szStr
        End Set
    End Property
    Public Property LocationCode() As String
        Get
            If m_szLocationCode Is Nothing Then Return String.Empty Else Return m_szLocationCode
        End Get
        Set(ByVal szStr As String)
            m_szLocationCode = szStr
        End Set
    End Property
    Public Property WebServiceURL() As String
        Get
            If m_szWebServiceURL Is Nothing Then Return String.Empty Else Return m_szWebServiceURL
        End Get
        Set(ByVal szStr As String)
            m_szWebServiceURL = szStr
        End Set
    End Property
    Public Property TerminalNo() As Integer
        Get
            Return m_iTerminalNo
        End Get
        Set(ByVal iNo As Integer)
            m_iTerminalNo = iNo
        End Set
    End Property
    Public Property ReceiptPrinterNo() As Integer
        Get
            Return m_iReceiptPrinterNo
        End Get
        Set(ByVal iNo As Integer)
            m_iReceiptPrinterNo = iNo
        End Set
    End Property
    Public Property TillModel() As Integer
        Get
            Return m_iTillModel
        End Get
        Set(ByVal iNo As Integer)
            m_iTillModel = iNo
        End Set
    End Property
    Public Property PosMode() As Integer
        Get
            Return m_iPosMode
        End Get
        Set(ByVal iNo As Integer)
            m_iPosMode = iNo
        End Set
    End Property
    Public Property IsMaster() As Boolean
        Get
            Return m_bIsMaster
        End Get
        Set(ByVal iNo As Boolean)
            m_bIsMaster = iNo
        End Set
    End Property
    ''' <summary>
    ''' Loads every member from the encrypted file and rewrites the file when a default had to be
    ''' filled in or a first-use binding was made. Fields 0–5 are required: a failure there sets
    ''' m_bOK to False. Later fields fall back to defaults without affecting m_bOK.
    ''' </summary>
    Public Function PopulateMembers(ByVal szFile As String) As cPopulateMembersResult
        Dim sr As StreamReader = Nothing
        Dim szText As String = String.Empty
        Dim objResult As cPopulateMembersResult = New cPopulateMembersResult
        ' A missing file clears the serial and its method and returns at once, without defaults or
        ' a rewrite. m_bFileCorrupt stays False, which tells absence apart from corruption.
        If Not System.IO.File.Exists(szFile) Then
            m_szSerialNoInFile = String.Empty
            m_eSerialNoInFileGenMethod = eSerialNoGenMethod.eUnknown
            objResult.m_bOK = False
            Return objResult
        End If
        sr = cUtilities.OpenFileStreamReader(szFile)
        If sr IsNot Nothing Then
            Try
                szText = sr.ReadToEnd
            Catch ex As Exception
                szText = String.Empty
            End Try
            ' m_bOK becomes True once the text is read; the field checks below can set it back to
            ' False. If the reader cannot be opened, m_bOK stays False and the empty text is then
            ' reported as corrupt.
            objResult.m_bOK = True
            cUtilities.CloseStreamReader(sr)
        Else
            cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - Failed To Open: " & szFile)
        End If
        Dim bWriteChanges As Boolean = False
        If (szText IsNot Nothing) Then
            If szText.Length > 0 Then
                cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - DATA: " & szText)
                Dim szDecr As String = DecryptText(szText)
                Dim sz2() As String = Split(szDecr, ChrW(3))
                ' A single part means the decrypted text held no separators at all, so the whole
                ' file is treated as corrupt.
                If sz2.Length > 1 Then
                    Dim iDay As Integer
                    Dim iMonth As Integer
                    Dim iYear As Integer
                    Dim lNo As Integer
                    Try
                        m_szSerialNoInFile = sz2(0)
                    Catch ex As Exception
                        m_szSerialNoInFile = String.Empty
                        objResult.m_bOK = False
                    End Try
                    If m_szSerialNoInFile IsNot Nothing Then
                        cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - SN: " & m_szSerialNoInFile)
                    End If
                    Try
                        m_szPayCode = sz2(1)
                    Catch ex As Exception
                        m_szPayCode = String.Empty
                        objResult.m_bOK = False
                    End Try
                    Try
                        m_szExtraCode = sz2(2)
                    Catch ex As Exception
                        m_szExtraCode = String.Empty
                        objResult.m_bOK = False
                    End Try

                    ' The field text is converted to Integer implicitly; text that is not numeric,
                    ' or a field that is absent, throws and marks the result as not OK.
                    Try
                        iDay = sz2(3)
                    Catch ex As Exception
                        iDay = 0
                        objResult.m_bOK = False
                    End Try
                    Try
                        iMonth = sz2(4)
                    Catch ex As Exception
                        iMonth = 0
                        objResult.m_bOK = False
                    End Try
                    Try
                        iYear = sz2(5)
                    Catch ex As Exception
                        iYear = 0
                        objResult.m_bOK = False
                    End Try
                    m_dtStartDate = cUtilities.MakeDate(iDay, iMonth, iYear)

                    ' A start year of 1900 or earlier marks the result as not OK, but the date is
                    ' kept.
                    If m_dtStartDate.Year <= 1900 Then
                        objResult.m_bOK = False
                    End If
                    Try
                        iDay = sz2(6)
                    Catch ex As Exception
                        iDay = 0
                    End Try
                    Try
                        iMonth = sz2(7)
                    Catch ex As Exception
                        iMonth = 0
                    End Try
                    Try
                        iYear = sz2(8)
                    Catch ex As Exception
                        iYear = 0
                    End Try
                    ' The expiry is set only when all three parts are non-zero, which matches the
                    ' 0/0/0 that FileString writes for no expiry.
                    If iYear <> 0 And iMonth <> 0 And iDay <> 0 Then
                        m_dtExpireDate = cUtilities.MakeDate(iDay, iMonth, iYear)
                        m_bHasExpireDate = True
                    Else
                        m_bHasExpireDate = False
                    End If
                    Try
                        lNo = sz2(9)
                    Catch ex As Exception
                        lNo = 0
                    End Try
                    m_lLicenceNo = lNo
                    Try
                        lNo = sz2(10)
                    Catch ex As Exception
                        lNo = 0
                    End Try
                    ' Only the exact value 1 counts as entered; any other number, or a missing
                    ' field, means not entered.
                    If lNo = 1 Then
                        m_bPayCodeEntered = True
                    Else
                        m_bPayCodeEntered = False
                    End If
                    Try
                        lNo = sz2(11)
                    Catch ex As Exception
                        lNo = 0
                    End Try

                    If lNo = 1 Then
                        m_bExtraCodeEntered = True
                    Else
                        m_bExtraCodeEntered = False
                    End If

                    ' Records written before this field existed get 90 days; an explicit 0 is kept
                    ' as 0.
                    Try
                        m_lGracePeriod = sz2(12)
                    Catch ex As Exception
                        m_lGracePeriod = 90
                    End Try

                    ' Any integer is accepted here, including values outside eProduct; 0 is
                    ' replaced by the default product further down.
                    Try
                        m_eProduct = CInt(sz2(13))
                    Catch ex As Exception
                        m_eProduct = eProduct.eUnknown
                    End Try

                    Try
                        m_eSerialNoInFileGenMethod = CInt(sz2(14))
                    Catch ex As Exception
                        m_eSerialNoInFileGenMethod = eSerialNoGenMethod.eUnknown
                    End Try
                    cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - GenMethod: " & m_eSerialNoInFileGenMethod)
                    ' An empty field becomes 1 and schedules a rewrite; a missing field also
                    ' becomes 1 but without a rewrite. After that, a stored 0 or a negative value
                    ' is lifted to 1, again without a rewrite.
                    Try
                        If sz2(15).Length > 0 Then
                            m_iRDPConnections = sz2(15)
                        Else
                            m_iRDPConnections = 1
                            bWriteChanges = True
                        End If
                    Catch ex As Exception

                        m_iRDPConnections = 1
                    End Try

                    If m_iRDPConnections < 1 Then m_iRDPConnections = 1

                    ' Any positive number disables the licence; an empty field is written back as
                    ' "0".
                    Try
                        If sz2(16).Length > 0 Then
                            If CInt(sz2(16)) > 0 Then
                                m_bLicenceDisabled = True
                            Else
                                m_bLicenceDisabled = False
                            End If
                        Else
                            m_bLicenceDisabled = False
                            bWriteChanges = True
                        End If
                    Catch ex As Exception
                        m_bLicenceDisabled = False
                    End Try

                    Dim szStr As String = String.Empty
                    ' The optional site fields are read only when the record has more than 18
                    ' parts. Empty parts are skipped, so the current property values are kept, and
                    ' the trailing empty part at index 25 matches no case.
                    If sz2.Length > 18 Then
                        For i As Integer = 17 To sz2.Length - 1
                            Try
                                szStr = sz2(i)
                            Catch ex As Exception
                                szStr = Nothing
                            End Try

                            If szStr IsNot Nothing AndAlso szStr.Length > 0 Then
                                Select Case i
                                    Case 17
                                        CompanyCode = szStr
                                    Case 18
                                        LocationCode = szStr
                                    Case 19
                                        TerminalNo = cUtilities.StringToInt(szStr)
                                    Case 20
                                        TillModel = cUtilities.StringToInt(szStr)
                                    Case 21
                                        PosMode = cUtilities.StringToInt(szStr)
                                    Case 22
                                        ReceiptPrinterNo = cUtilities.StringToInt(szStr)
                                    Case 23
                                        IsMaster = cUtilities.StringToBool(szStr)
                                    Case 24
                                        WebServiceURL = cUtilities.StringtoString(szStr)
                                End Select
                            End If
                        Next
                    End If
                Else
                    cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - Bit Length Invalid Decoded: " & szDecr)
                    objResult.m_bOK = False
                    objResult.m_bFileCorrupt = True
                End If
            Else
                cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - NO DATA LEN")
                objResult.m_bOK = False
                objResult.m_bFileCorrupt = True
            End If
        Else
            cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - NO DATA NULL")
            objResult.m_bOK = False
            objResult.m_bFileCorrupt = True
        End If
        ' Always reports the PC's method, not the file's.
        objResult.m_iGenMethod = PCSerialNoGenMethod()
        ' First-use binding: a readable record with no serial is tied to this PC, but only when
        ' the PC serial is longer than 8 characters. Its method is recorded and the record is
        ' scheduled for writing back.
        If objResult.m_bOK And SerialNoInFile.Length = 0 Then
            If PcSerialNo.Length > 8 Then
                'set to the first 1
                cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - LockFile1: " & PCSerialNoGenMethod & " SN: " & PcSerialNo & " Gen: " & PCSerialNoGenMethod)
                m_szSerialNoInFile = PcSerialNo
                m_eSerialNoInFileGenMethod = PCSerialNoGenMethod
                bWriteChanges = True
            End If
        End If
        ' Records whose serial already matches this PC but that have no method get the PC's method
        ' filled in.
        If objResult.m_bOK AndAlso SerialNoInFile = PcSerialNo AndAlso SerialNoInFileGenMethod = eSerialNoGenMethod.eUnknown AndAlso PCSerialNoGenMethod <> eSerialNoGenMethod.eUnknown Then
            m_eSerialNoInFileGenMethod = PCSerialNoGenMethod
            bWriteChanges = True
            cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - LockFile2: " & PCSerialNoGenMethod & " SN: " & PcSerialNo & " Gen: " & PCSerialNoGenMethod)
        End If

        'set to the first 1
        If (m_eProduct = eProduct.eUnknown) Then
            m_eProduct = m_eDefaultProduct
            cLog.Log(m_szAppPath, cLog.eLogType.eLicenceInfo, "PopulateMemebrs - LockFile3: " & PCSerialNoGenMethod & " SN: " & PcSerialNo & " Gen: " & PCSerialNoGenMethod)
            bWriteChanges = True
        End If

        ' The rewrite depends only on bWriteChanges, so it can also run after a failed read when
        ' the product default step sets the flag.
        If bWriteChanges Then
            UpdateFile(szFile)
        End If

        Return objResult
    End Function
    ''' <summary>
    ''' Used by UpdateFile on the string that FileString builds.
    ''' </summary>
    Public Function EncryptText(ByVal strText As String) As String
        Return (DesEncryption.Encrypt(strText, "YOUR_KEY"))
    End Function

    ''' <summary>
    ''' Used by PopulateMembers before splitting the text on ChrW(3).
    ''' </summary>
    Public Function DecryptText(ByVal strText As String) As String
        Return DesEncryption.Decrypt(strText, "YOUR_KEY")
    End Function

    ''' <summary>
    ''' Removes dashes, pads the serial on the left with '0' to 16 characters and reads its last
    ''' character as a hex digit to choose a wheel. Each of that wheel's five positions selects a
    ''' serial character, and that character's hex value indexes the wheel's characters. For
    ''' example, "ABCD-1234" becomes "00000000ABCD1234", the final '4' selects m_ObjWheels(4), and
    ''' any position holding 'A' contributes GetChar(10).
    ''' </summary>
    Public Function CreateKey(ByVal szSerial As String) As String
        Dim c As Char
        Dim szClean As String = String.Empty
        Dim arrChars() As Char
        Dim szHex As String
        Dim iWheel As Integer
        Dim ObjWheel As cWheelCodes
        Dim i As Integer
        Dim szKey As String
        For Each c In szSerial
            If CStr(c) <> "-" Then
                szClean &= CStr(c)
            End If
        Next
        ' Shorter serials are padded; longer ones are kept as they are, so only character 15 and
        ' the wheel's positions are used.
        If szClean.Length <> 16 Then
            szClean = szClean.PadLeft(16, "0"c)
        End If
        arrChars = szClean.ToCharArray
        szHex = CStr(szClean(15))
        szHex = "&H" & szHex
        iWheel = cUtilities.hextoInt(szHex)
        ObjWheel = m_ObjWheels(iWheel)
        szKey = String.Empty
        For i = 0 To 4
            Dim iPos As Integer = ObjWheel(i)
            Dim cDigit As Char = arrChars(iPos)
            szHex = "&H" & CStr(cDigit)
            Dim iIndex As Integer = cUtilities.hextoInt(szHex)
            szKey &= CStr(ObjWheel.GetChar(iIndex))
        Next
        Return szKey.ToUpper
    End Function


    ''' <summary>
    ''' Returns True only when both products are known and equal. Because the Product getter
    ''' replaces an unknown product with the default, a record with no product matches any known
    ''' default.
    ''' </summary>
    Public Function ProductTypeMatch() As Boolean
        Dim bResult As Boolean = False
        If Product <> eProduct.eUnknown Then
            If DefaultProduct <> eProduct.eUnknown Then
                If (Product = DefaultProduct) Then
                    bResult = True
                End If
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Equal serials match at once. Otherwise the check goes further only when both methods are
    ''' known. The PC serial is then worked out again using the file's method, and the PC fields are
    ''' refreshed from that result before the two serials are compared again.
    ''' </summary>
    Public Function SerialNoMatch(ByVal szAppPath As String) As Boolean
        Dim bResult As Boolean = False
        If PcSerialNo <> SerialNoInFile Then
            cLog.Log(szAppPath, cLog.eLogType.eLicenceInfo, "SerialNoMatch PcSerialNo <> SerialNoInFile: PcSerialNo: " & PcSerialNo & " SerialNoInFile: " & SerialNoInFile & " PCSerialNoGenMethod: " & PCSerialNoGenMethod & " SerialNoInFileGenMethod: " & SerialNoInFileGenMethod)
            If PCSerialNoGenMethod <> eSerialNoGenMethod.eUnknown AndAlso SerialNoInFileGenMethod <> eSerialNoGenMethod.eUnknown Then
                Dim Result As cPcSerialNoResult = PcSerialNumber(SerialNoInFileGenMethod, szAppPath)
                ' When the method actually obtained differs from the file's, the in-memory file
                ' serial and method are replaced with the new result. Nothing is saved here;
                ' UpdateFile must be called to keep the change.
                If (Result.m_eMethod <> SerialNoInFileGenMethod) Then
                    SerialNoInFileGenMethod = Result.m_eMethod
                    SerialNoInFile = Result.m_szSerialNo
                End If
                m_szPcSerialNo = Result.m_szSerialNo
                m_ePcSerialNoGenMethod = Result.m_eMethod
                m_bNewDLL = Result.m_NewDLL
                If (PcSerialNo = SerialNoInFile) Then bResult = True
            End If
        Else
            bResult = True
        End If
        Return bResult
    End Function

End Class
