' Holds one terminal's configuration and network identity as a serializable record. Its getters
' clamp or substitute defaults for missing or out-of-range values instead of rejecting them when
' they are set. Records travel between terminals as TCPSendString text that DecodePacket reads
' back by position; they are also loaded from an IRC database row by InitFromIRCDatabase and
' duplicated by InitFromEcrRec or CreateCopy. Three groups of sixteen boolean options are packed
' into m_lFlags1–3 and read or written one option at a time through Flag1, Flag2 and Flag3. Some
' changes to EcrNo, VLan or IsMaster raise NeedsFullIRCInit, and separate override fields can
' stand in for the configured keyboard and function-bar values without losing them.
Imports CustomControl
''' <summary>
''' The Serializable attribute lets the runtime serializer walk every field of the record, private
''' ones included. CreateCopy passes the record to cUtilities.SerializeCopy for a deep copy and
''' falls back to a shallow clone only when that leaves the result as Nothing, so any field added
''' here needs a serializable type.
''' </summary>
<Serializable()> Public Class cECRRec


    ''' <summary>
    ''' Held in m_ePosMode and sent as its number in packet field 19 by TCPSendString, then read
    ''' back by DecodePacket, so these numbers are part of the exchange between terminals and must
    ''' keep their values. PosModeDescription and InitPosModeCombo supply the matching labels.
    ''' </summary>
    Public Enum eNumPosMode
        eStandard = 0
        eQuickService = 1
        eKioskMode = 2
        eKeyboardGroups = 3
    End Enum

    ''' <summary>
    ''' Only RearLCDDisplayType stores this choice; InitFromEcrRec copies it between records, but it
    ''' is not part of the TCP packet.
    ''' </summary>
    Public Enum eRearLCDType
        e2Line = 0
        eJournal = 1
    End Enum

    ''' <summary>
    ''' Sent as a number in packet field 16 and loaded from the Platform column in
    ''' InitFromIRCDatabase. PlatFormString and InitPlatFormCombo map the same four values to text,
    ''' and any other number is shown as "Unknown".
    ''' </summary>
    Public Enum eNumPlatform
        eUnknown = 0
        eWin32 = 1
        ePocketPC = 2
        eWindowsCE = 3

    End Enum
    ''' <summary>
    ''' Sent as a number in packet field 17. DeviceTypeString labels ePosTerminal, eKVMonitor and
    ''' eClockOnClockOff and reports everything else, eUnknown included, as "Unknown".
    ''' </summary>
    Public Enum eNumDeviceType
        eUnknown = 0
        ePosTerminal = 1
        eKVMonitor = 2
        eClockOnClockOff = 3
    End Enum

    'IF YOU ADD A NEW OPTION TO THE THE LIST ALSO ADD TO 
    '<cECRRec.InitChangeFlagsCombo> below!
    Public Enum eChangeFlagOptions As Byte
        ''' <summary>
        ''' Each value becomes the item value of one entry in InitChangeFlagsCombo, which adds every
        ''' member exactly once but not in numeric order, so a selection has to be matched on its
        ''' item value rather than its list position. These numbers are separate from the flag
        ''' indices of eFlags1–3 even where names match: eNoSaleDisabled is 49 here but 14 in
        ''' eFlags3.
        ''' </summary>
        eNone = 0
        eDisableBeep = 1 '1
        eShowTablePlanAsScreenSaver = 2 '2
        ePaymentsDisabled = 3 '3
        eDefaultKeyboard = 4 '4
        eDefaultPriceLevel = 5
        eIRCLocation = 6 '6
        ''' <summary>
        ''' eEnableDisableKP01 to KP16 form the unbroken run 7–22, so the value minus 6 gives the KP
        ''' number passed to GetKPDescription for the same combo entry (eEnableDisableKP05 = 11
        ''' gives 5).
        ''' </summary>
        eEnableDisableKP01 = 7 '7
        eEnableDisableKP02 = 8 '8
        eEnableDisableKP03 = 9 '9
        eEnableDisableKP04 = 10 '10
        eEnableDisableKP05 = 11 '11
        eEnableDisableKP06 = 12 '12
        eEnableDisableKP07 = 13 '13
        eEnableDisableKP08 = 14 '14
        eEnableDisableKP09 = 15 '15
        eEnableDisableKP10 = 16 '16
        eEnableDisableKP11 = 17 '17
        eEnableDisableKP12 = 18 '18
        eEnableDisableKP13 = 19 '19
        eEnableDisableKP14 = 20 '20
        eEnableDisableKP15 = 21 '21
        eEnableDisableKP16 = 22 '22
        eSetScreenSaverStartTime = 23 '23
        eScaleLink = 24
        eQuickServiceMode = 25
        eDefaultQuickServiceKeyboardTop = 26
        eDefaultQuickServiceKeyboardBottom = 27
        eReceiptPrinter = 28
        ''' <summary>
        ''' eEnableDisableKV01 to KV16 form the run 29–44, so the value minus 28 gives the KV number
        ''' (eEnableDisableKV10 = 38 gives 10), matching the GetKVDescription argument used for the
        ''' same entry.
        ''' </summary>
        eEnableDisableKV01 = 29
        eEnableDisableKV02 = 30
        eEnableDisableKV03 = 31
        eEnableDisableKV04 = 32
        eEnableDisableKV05 = 33
        eEnableDisableKV06 = 34
        eEnableDisableKV07 = 35
        eEnableDisableKV08 = 36
        eEnableDisableKV09 = 37
        eEnableDisableKV10 = 38
        eEnableDisableKV11 = 39
        eEnableDisableKV12 = 40
        eEnableDisableKV13 = 41
        eEnableDisableKV14 = 42
        eEnableDisableKV15 = 43
        eEnableDisableKV16 = 44
        eDefaultFunctionBarPage = 45
        eDefaultPaymentPage = 46
        eLoadTablePlanOnClerkLogon = 47
        eDefaultFloorPlanLevel = 48
        eNoSaleDisabled = 49
        eDefaultEFTDevice = 50
        eExitWindowsExplorerOnStartup = 51
        eBillManagerReceiptOnPED = 52
    End Enum


    'Flags 2
    Public Enum eFlags2 As Byte
        ''' <summary>
        ''' Each value is an index from 1 to 16 into the array that Flag2 unpacks from m_lFlags2,
        ''' and InitFlags case 2 labels the same indices in the same order. The group is full: a
        ''' seventeenth member would index past arrFlags(16).
        ''' </summary>
        ePaymentsDisabled = 1
        eOverrideButtonStyle = 2 'true - use ecrrec button theme-false, use cglobaloptions.defaulttheme
        eDisableRearScreen = 3
        eEnableReceiptOnOffBottomPane = 4
        eBillManagerShowsClerks = 5
        eBillManagerShowsTables = 6
        eBillManagerShowsTabs = 7
        eBillManagerOnlyShowTracksWithBillPrinted = 8
        eIgnoreGlobalProxySettings = 9
        eShowShutDownTerminalWhenNotLoggedOn = 10
        eDisableBiometricBeep = 11
        eLockKioskAfterPaperLow = 12
        eShowKioskHelpIcon = 13
        eBillManagerReceiptAlwaysOn = 14
        eBeepOnScannerInput = 15
        ''' <summary>
        ''' InitFlags labels index 16 "Set Processor Priority High".
        ''' </summary>
        eBoostProcessor = 16

    End Enum

    ''' <summary>
    ''' Indices 1–16 into the array that Flag3 unpacks from m_lFlags3, labelled in this order by
    ''' InitFlags case 3; like the other groups it cannot grow past sixteen members.
    ''' </summary>
    Public Enum eFlags3 As Byte
        eClerkMustBeAllocatedToTerminal = 1
        eSpeakKioskText = 2
        eNoCompulsoryBillNumbers = 3
        eNoCompulsoryTrackNumbers = 4
        eNoCompulsoryCovers = 5
        eNoCompulsoryTrackName = 6
        eNoCompulsorySeatingArea = 7
        eNoCompulsoryTables = 8
        eDisableWebOrderPolling = 9
        eIgnoreNotifications = 10
        eDisableClockOnClockOff = 11
        eNoCompulsoryPagerNo = 12
        eNoCompulsoryMobileNo = 13
        eNoSaleDisabled = 14
        eExitWindowsExplorerOnStartup = 15
        eBillManagerReceiptOnPED = 16
    End Enum

    'Flags 1
    Public Enum eFlags1 As Byte
        ''' <summary>
        ''' Indices 1–16 into the array that Flag1 unpacks from m_lFlags1, labelled in this order by
        ''' InitFlags case 1. Each name reads one position in the packed value, so reordering or
        ''' renumbering members would make stored m_lFlags1 values read as different options.
        ''' </summary>
        eDisableBeep = 1
        ''' <summary>
        ''' Index 2 stays reserved and is labelled "NOT USED", so later indices keep their positions
        ''' in existing packed values.
        ''' </summary>
        eFlag2NotUsed_oldquickserviceflag = 2
        eReceiptOffOnStartup = 3
        eHideMouseCursor = 4
        eClerksFloat = 5
        eTablesFloat = 6
        eTabsFloat = 7
        ePaymentKeypadHas2DP = 8
        euseSoundCardForClick = 9
        eIgnoreClerkBootDefaults = 10
        eStoreSendDoesNotLogoffClerk = 11
        eDisableMainMenuLockTerminal = 12
        eDisableMainMenuClockOn = 13
        eOpenTableRestrictedBySeatingArea = 14
        eLoadTablePlanOnSignOn = 15
        eShowTablePlanAsScreenSaver = 16
    End Enum

    ''' <summary>
    ''' The numbering skips 2 and 3. Values are held by BillManagerEFTSystem and copied as numbers,
    ''' so existing members must keep the numbers they have.
    ''' </summary>
    Public Enum eEFTBillSystem As Integer
        eVerifone = 0
        eWorldPay = 1
        ePaymentSenseCloud = 4
        eSagePay = 5
        eVerifoneEngage = 6
        eGlobalPayPAT = 7
        eVerifonePsdk = 8
    End Enum

    ''' <summary>
    ''' eClerkSecurityControl is 0, so it is the value a new record holds, because the constructor
    ''' never assigns m_eClerkLogoffAfterSale.
    ''' </summary>
    Public Enum eClerkLogoffAfterSale As Byte
        eClerkSecurityControl = 0
        eClerkLogoff = 1
        eClerkStayDown = 2
    End Enum

    ''' <summary>
    ''' Same pattern: 0 (eClerkSecurityControl) is what a fresh record holds in
    ''' m_eClerkLogonLoadsTablePlan.
    ''' </summary>
    Public Enum eClerkLogonLoadsTablePlan As Byte
        eClerkSecurityControl = 0
        eLoadTablePlan = 1
        eDontLoadTablePlan = 2
    End Enum


    ''' <summary>
    ''' Again 0 (eClerkSecurityControl) is the starting value of m_eCompulsoryTables in a new
    ''' record.
    ''' </summary>
    Public Enum eCompulsoryTables As Byte
        eClerkSecurityControl = 0
        eTablesCompulsory = 1
        eTablesNotCompulsory = 2
    End Enum

    Public Enum eCashDrawerType As Byte
        eNone = 0
        ePortDriver = 1
        eSerial = 2
        eReceiptPrinter = 3
        ePortDriverCD1 = 4
        ePortDriverCD2 = 5
        eOPOSCD1 = 6
        eOPOSCD2 = 7
        ePortDriverCD3 = 8
        eMSCashDrawerUSB = 9
    End Enum


    ''' <summary>
    ''' Stored through EcrModel and copied by InitFromEcrRec. As a Byte enum its values can only run
    ''' from 0 to 255, and eNONE (0) is what a record holds until a model is set.
    ''' </summary>
    Public Enum eTillModels As Byte
        eNONE = 0

        eAures = 1
        eJ2580 = 2
        eAures55 = 3
        ePT6200 = 4
        eJ2650 = 5

        eSTA10 = 6
        ePT6800 = 7
        ePT6900 = 8
        eSharpUPX500 = 9
        eJ2615 = 10
        eSharpUPV5500 = 11
        ePT6212 = 12
        eJ2630 = 13
        eSTA12 = 14
        ePoindus715 = 15
        eDigiPosTPC = 16
        eOdysse2 = 17
        eElios = 18
        eIBMSurePos500 = 19
        eFrontier1478 = 20
        eTabletPC = 21
        eSTA20 = 22
        eJ2680 = 23
        eJ2225 = 24
        eAuresSango = 25
        eVariPOS815 = 26
        eFEC_RP3500 = 27
        eDigiPosA300 = 28
        ePTSP1000C = 29
        eStandardPC = 30
        ePosiFlexKS7215 = 31
        ePoindus715S = 32
        ePT6315C = 33
        eVariPOS815S = 34
        ePosBankAnyshopD5 = 35
        ePT6515 = 36
        eAuresWTouch = 37
        eJ2240 = 38
        eSAM4STitan150160 = 39
        ePTSP1030 = 40
        eFEC_PP9645 = 41
        eDataVanG615S = 42
        eOxhooU356WLC = 43
        eOxhooU190BLC = 44
        eFLYTECH455 = 45
        eSP1060 = 46
        eSP5514 = 47
        eMicrosWS6 = 48
        eFEC_PP9635C = 49
        ePoindus240 = 50
        eOKPOS_KPOS = 51
        ePAT_120 = 52
        eTC_TOUCH_A8 = 53
        eVariPOS850 = 54
        ePoindus256A_PE24 = 55
        ePoindus750_PE24 = 56
        ePoindusPT56_PE24 = 57


    End Enum

    ''' <summary>
    ''' Offered by InitBillMgrClerkTYpe and held in BillManagerClerkType; eLastClerk (0) is the
    ''' starting value.
    ''' </summary>
    Public Enum eBillMgrClerkType
        eLastClerk = 0
        eTrackOwner = 1
    End Enum


    ''' <summary>
    ''' The constructor starts every record at Net20, and the value travels as a number in packet
    ''' field 22. FrameWorkString names only Unknown, Net20 and NetCore8, so eGradual is displayed
    ''' as "Unknown".
    ''' </summary>
    Public Enum SoftwareFrameWorkTypes

        Unknown = 0
        Net20 = 1
        NetCore8 = 2
        eGradual = 3
    End Enum


    Public Const APP_TERMINALNO As Integer = 95
    ''' <summary>
    ''' Read only through OnLine, which reports False whenever IPAddress is empty, whatever this
    ''' field holds. DecodePacket sets it to True when the decoded terminal number is above zero.
    ''' </summary>
    Private m_bOnLine As Boolean
    Private m_iEcrNo As Integer
    Private m_szDescription As String = String.Empty
    Private m_szIPADDRESS As String = String.Empty
    Private m_szHostName As String = String.Empty
    Private m_iReceiptPrinter As Integer
    Private m_bIsMaster As Boolean
    Private m_iLocation As Integer
    Private m_bHandHeld As Boolean
    Private m_ePosMode As cECRRec.eNumPosMode
    Private m_ePlatform As cECRRec.eNumPlatform
    Private m_eDeviceType As cECRRec.eNumDeviceType
    Private m_lMainMenuKeyboard As Long = 0
    ''' <summary>
    ''' The constructor sets it to the MakeDate(1, 1, 1900) marker, and LastTableStoredTime raises
    ''' earlier years to that marker. TCPSendString sends its parts as packet fields 9–14.
    ''' </summary>
    Private m_dtLastTableStoredTime As DateTime
    Private m_lDefaultKeyboardLevel As Long
    Private m_iDefaultPriceLevel As Integer
    Private m_eSoftwareFrameWork As SoftwareFrameWorkTypes
    Private m_iDefaultFloorPlanLevel As Integer = 0
    Private m_iKioskTableNo As Integer = 0

    Private m_iClerkTimeout As Integer
    Private m_iSalesModeTimeOut As Integer

    Private m_iRearJournalFontSize As Integer

    Private m_iVLanNo As Integer
    Private m_bMultiAddressesDetected As Boolean

    ''' <summary>
    ''' Stays at DateTime's default (year 1) until it is set. BusinessDate replaces any year of 1900
    ''' or earlier with today's date on first read.
    ''' </summary>
    Private m_dtBusinessDate As DateTime

    Private m_eEcrModel As eTillModels
    Private m_szBroadCastAddress As String = String.Empty
    Private m_szGateWayAddress As String
    ''' <summary>
    ''' Declared with upper bound 16, so it has 17 slots (0–16). KP numbers 1–16 use slots 1–16 and
    ''' InitFromEcrRec copies only those; slot 0 is reached only through EnabledKPs with an index of
    ''' 0 or below.
    ''' </summary>
    Private m_arrEnabledKPs(16) As Boolean
    ''' <summary>
    ''' Same layout as m_arrEnabledKPs: slots 1–16 hold KV 1–16, and slot 0 catches indexes at or
    ''' below zero in EnabledKVs.
    ''' </summary>
    Private m_arrEnabledKVs(16) As Boolean

    Private m_lLicenceNo As Long

    ''' <summary>
    ''' Public packed groups of sixteen booleans. Flag1, Flag2 and Flag3 unpack and repack them one
    ''' option at a time, whereas assigning these fields directly replaces a whole group at once, as
    ''' InitFromEcrRec does.
    ''' </summary>
    Public m_lFlags1 As Long
    Public m_lFlags2 As Long
    Public m_lFlags3 As Long

    Private m_szLocalRange As String = String.Empty

    Public m_bConnectFailure As Boolean

    Private m_iDefaultSeatArea As Integer
    Private m_lQuickServiceTopKeyboard As Long
    Private m_lQuickServiceBottomKeyboard As Long
    Private m_iTerminalToSendSales As Integer
    Private m_szOciusUserID As String = String.Empty
    Private m_szOciusUserPin As String = String.Empty
    Private m_szOciusAccountNo As String = String.Empty
    Private m_szOciusAccountID As String = String.Empty

    Public m_bUseBackUpDomain As Boolean
    Public m_lDefaultEFTDeviceNo As Long

    Private m_bTimedKeyboard As Boolean

    Private m_iDefaultFunctionBarPage As Integer
    Private m_iDefaultPaymentScreenPage As Integer

    ''''''''''''''''''''''''''''''''''''''''
    '                                      '
    'Button Style for this terminal        '
    '                                      '
    ''''''''''''''''''''''''''''''''''''''''
    Private m_eThisEcrButtonTheme As fsButton.Themes

    Private m_iScreenSaverPlanLevel As Integer = 0
    Private m_bPaymentDisabled As Boolean
    Private m_szPosLinkVersion As String = String.Empty
    Private m_szSubNetMask As String = String.Empty
    Private m_szMACAddress As String = String.Empty
    Private m_iScreenSaverStartTime As Integer = 0
    Private m_szOPOSCD1LogicalName_DONTUSE As String = String.Empty
    Private m_szOPOSCD2LogicalName_DONTUSE As String = String.Empty

    Private m_iKeyGap As Integer
    Private m_eRearLCDDisplayType As cECRRec.eRearLCDType
    Private m_eEFTBillSystem As cECRRec.eEFTBillSystem

    'If the following options are found to be non zero (0) then 
    'the decimal value is used instead of the options in Global/ChildKeyboards and FunctionBar 
    Private m_lOVERRIDE_QuickServiceTopKeyboard As Long
    ''' <summary>
    ''' The QuickServiceBottomKeyboard setter zeroes this, so assigning a configured value also
    ''' drops any override; OverrideQuickService sets it.
    ''' </summary>
    Private m_lOVERRIDE_QuickServiceBottomKeyboard As Long
    ''' <summary>
    ''' Unlike the quick-service pair, the DefaultKeyboardLevel setter leaves this override in
    ''' place. While it is non-zero, a newly set level is stored but not returned.
    ''' </summary>
    Private m_lOVERRIDE_DefaultKeyboardLevel As Long
    ''' <summary>
    ''' DefaultFunctionBarPage returns this whenever it is non-zero, and its setter leaves it
    ''' untouched; only OverrideDefaultFunctionBarPage changes it.
    ''' </summary>
    Private m_lOVERRIDE_DefaultFunctionBarPage As Int32
    Private m_szNetWorkInterface As String = String.Empty
    ''' <summary>
    ''' The IsMaster, VLan and EcrNo setters raise this when those identity values change. Nothing
    ''' in this class clears it except a caller assigning NeedsFullIRCInit.
    ''' </summary>
    Private m_bNeedsIRCInit As Boolean = False
    ''' <summary>
    ''' Captures the first terminal number above zero given through the EcrNo setter, and
    ''' TerminalNoChanged compares the current number with it. Assignments that write m_iEcrNo
    ''' directly (InitFromEcrRec, DecodePacket, InitFromIRCDatabase) do not update it.
    ''' </summary>
    Private m_iTempTerminalNo As Integer = 0

    Private m_eClerkLogoffAfterSale As cECRRec.eClerkLogoffAfterSale
    Private m_eCompulsoryTables As cECRRec.eCompulsoryTables
    Private m_eClerkLogonLoadsTablePlan As cECRRec.eClerkLogonLoadsTablePlan

    Private m_iBillManagerEFTMediaNo As Integer
    Private m_iBilManagerEFTBillReleaseTimeout As Integer
    Private m_iBillManagerCashMediaNo As Integer
    Private m_iRoomSiteID As Integer

    Private m_iBillManagerPrinterNo As Integer
    Private m_eBillManagerClerkType As eBillMgrClerkType

    Private m_bHandHeldQtrScreen As Boolean
    ''' <summary>
    ''' Upper bound 5 gives six receipt header lines, indexes 0–5, all of which InitFromEcrRec
    ''' copies.
    ''' </summary>
    Private m_szReceiptHeaderText(5) As String
    Private m_bOverrideGlobalFlagsReceipt As Boolean
    Private m_szPepperTerminalCode As String

    Private m_iMasterConnectAutoRetrys As Integer
    Private m_iMasterConnectTimeoutSeconds As Integer

    Private m_iBillManagerRetrys As Integer
    Private m_iBillManagerTimeout As Integer
    Private m_iSubTotalFontSize As Integer
    Private m_iFontSize As Integer
    Private m_iKeyTextFontSize As Integer
    Private m_iJournalFontSize As Integer
    Private m_iHeaderFontSize As Integer
    Private m_iBillManagerPortNo As Integer
    Private m_szLocalApp1 As String
    Private m_szBillManagerIP As String
    ''' <summary>
    ''' 0 is the starting mode; InitFromEcrRec copies it through ScreenSaver.
    ''' </summary>
    Private m_eScreenSaver As CustomControl.ScreenSaver.enumMode = 0

    Public Property ClerkLogoffAfterSale() As cECRRec.eClerkLogoffAfterSale
        Get
            Return m_eClerkLogoffAfterSale
        End Get
        Set(ByVal Value As cECRRec.eClerkLogoffAfterSale)
            m_eClerkLogoffAfterSale = Value
        End Set
    End Property

    Public Property PosMode() As cECRRec.eNumPosMode
        Get
            Return m_ePosMode
        End Get
        Set(ByVal Value As cECRRec.eNumPosMode)
            m_ePosMode = Value
        End Set
    End Property

    Public Property ReceiptPrinter() As Integer
        Get
            Return m_iReceiptPrinter
        End Get
        Set(ByVal Value As Integer)
            m_iReceiptPrinter = Value
        End Set
    End Property

    ''' <summary>
    ''' Negative values are corrected to 0 and written back into the field, so reading this property
    ''' changes the stored value. Several getters here follow the same write-back pattern, and
    ''' InitFromEcrRec reads through them, so a copy holds corrected values.
    ''' </summary>
    Public Property MasterConnectRetrys() As Integer
        Get
            If m_iMasterConnectAutoRetrys < 0 Then m_iMasterConnectAutoRetrys = 0
            Return m_iMasterConnectAutoRetrys
        End Get
        Set(ByVal Value As Integer)
            m_iMasterConnectAutoRetrys = Value
        End Set
    End Property

    ''' <summary>
    ''' Clamps to 0–10 and stores the result: a stored 25 reads, and is kept, as 10, and -3 becomes
    ''' 0.
    ''' </summary>
    Public Property MasterConnectTimeoutSeconds() As Integer
        Get
            If m_iMasterConnectTimeoutSeconds < 0 Then m_iMasterConnectTimeoutSeconds = 0
            If m_iMasterConnectTimeoutSeconds > 10 Then m_iMasterConnectTimeoutSeconds = 10
            Return m_iMasterConnectTimeoutSeconds
        End Get
        Set(ByVal Value As Integer)
            m_iMasterConnectTimeoutSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing reads as an empty string, but the field itself is left as Nothing.
    ''' </summary>
    Public Property LocalApp1() As String
        Get
            Dim szValue As String
            If m_szLocalApp1 Is Nothing Then
                szValue = String.Empty
            Else
                szValue = m_szLocalApp1
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)
            m_szLocalApp1 = Value
        End Set
    End Property

    Public Property ScreenSaver() As CustomControl.ScreenSaver.enumMode
        Get
            Return m_eScreenSaver
        End Get
        Set(ByVal Value As CustomControl.ScreenSaver.enumMode)
            m_eScreenSaver = Value
        End Set
    End Property

    Public Property BillManagerIP() As String
        Get
            Dim szValue As String
            If m_szBillManagerIP Is Nothing Then
                szValue = "127.0.0.1"
            ElseIf m_szBillManagerIP.Length = 0 Then
                szValue = "127.0.0.1"
            Else
                szValue = m_szBillManagerIP
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)
            m_szBillManagerIP = Value
        End Set
    End Property

    ''' <summary>
    ''' Any value outside the TCP port range 1–65535 reads as 0 rather than being clamped to the
    ''' nearest limit: 70000 and -1 both read 0, while 8080 reads 8080. The field is not rewritten.
    ''' </summary>
    Public Property BillManagerPortNo() As Integer
        Get
            Dim iValue As Integer
            If m_iBillManagerPortNo < 1 Then
                iValue = 0
            ElseIf m_iBillManagerPortNo > 65535 Then
                iValue = 0
            Else
                iValue = m_iBillManagerPortNo
            End If
            Return iValue
        End Get
        Set(ByVal Value As Integer)
            m_iBillManagerPortNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads are limited to 5–20 without changing the field: a stored 0 reads 5, 30 reads 20, and
    ''' 12 reads 12.
    ''' </summary>
    Public Property BillManagerTimeout() As Integer
        Get
            Dim iValue As Integer
            If m_iBillManagerTimeout < 5 Then
                iValue = 5
            ElseIf m_iBillManagerTimeout > 20 Then
                iValue = 20
            Else
                iValue = m_iBillManagerTimeout
            End If
            Return iValue
        End Get
        Set(ByVal Value As Integer)
            m_iBillManagerTimeout = Value
        End Set
    End Property

    Public Property FontSize() As Integer
        Get
            Return m_iFontSize
        End Get
        Set(ByVal Value As Integer)
            m_iFontSize = Value
        End Set
    End Property

    Public Property JournalFontSize() As Integer
        Get
            Return m_iJournalFontSize
        End Get
        Set(ByVal Value As Integer)
            m_iJournalFontSize = Value
        End Set
    End Property

    Public Property HeaderFontSize() As Integer
        Get
            Return m_iHeaderFontSize
        End Get
        Set(ByVal Value As Integer)
            m_iHeaderFontSize = Value
        End Set
    End Property

    Public Property KeyTextFontSize() As Integer
        Get
            Return m_iKeyTextFontSize
        End Get
        Set(ByVal Value As Integer)
            m_iKeyTextFontSize = Value
        End Set
    End Property

    Public Property SubTotalFontSize() As Integer
        Get
            Return m_iSubTotalFontSize
        End Get
        Set(ByVal Value As Integer)
            m_iSubTotalFontSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads are limited to 0–10 without rewriting the field, so a stored 15 reads 10 and -4 reads
    ''' 0.
    ''' </summary>
    Public Property BillManagerRetrys() As Integer
        Get
            Dim iValue As Integer
            If m_iBillManagerRetrys < 0 Then
                iValue = 0
            ElseIf m_iBillManagerRetrys > 10 Then
                iValue = 10
            Else
                iValue = m_iBillManagerRetrys
            End If
            Return iValue
        End Get
        Set(ByVal Value As Integer)
            m_iBillManagerRetrys = Value
        End Set
    End Property

    ''' <summary>
    ''' As the Default property, objEcr(3) reads EnabledKPs(3). The index is clamped into 0–16
    ''' instead of raising an error, so -2 reads or writes slot 0 and 20 reads or writes slot 16; a
    ''' caller with a bad KP number silently affects an end slot.
    ''' </summary>
    Default Public Property EnabledKPs(ByVal ikpNo As Integer) As Boolean
        Get
            If ikpNo < 0 Then ikpNo = 0
            If ikpNo >= m_arrEnabledKPs.Length Then ikpNo = m_arrEnabledKPs.Length - 1
            Return m_arrEnabledKPs(ikpNo)
        End Get
        Set(ByVal value As Boolean)
            If ikpNo < 0 Then ikpNo = 0
            If ikpNo >= m_arrEnabledKPs.Length Then ikpNo = m_arrEnabledKPs.Length - 1
            m_arrEnabledKPs(ikpNo) = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing reads as an empty string without rewriting the field; OciusUserID, OciusUserPin and
    ''' OciusAccountNo follow the same rule.
    ''' </summary>
    Public Property OciusAccountID() As String
        Get
            Dim szValue As String
            If m_szOciusAccountID Is Nothing Then
                szValue = String.Empty
            Else
                szValue = m_szOciusAccountID
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)
            m_szOciusAccountID = Value
        End Set
    End Property

    Public Property DefaultSeatArea() As Integer
        Get
            Return m_iDefaultSeatArea
        End Get
        Set(ByVal Value As Integer)
            m_iDefaultSeatArea = Value
        End Set
    End Property

    Public Property OciusUserID() As String
        Get
            Dim szValue As String
            If m_szOciusUserID Is Nothing Then
                szValue = String.Empty
            Else
                szValue = m_szOciusUserID
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)
            m_szOciusUserID = Value
        End Set
    End Property

    Public Property OciusUserPin() As String
        Get
            Dim szValue As String
            If m_szOciusUserPin Is Nothing Then
                szValue = String.Empty
            Else
                szValue = m_szOciusUserPin
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)
            m_szOciusUserPin = Value
        End Set
    End Property

    Public Property OciusAccountNo() As String
        Get
            Dim szValue As String
            If m_szOciusAccountNo Is Nothing Then
                szValue = String.Empty
            Else
                szValue = m_szOciusAccountNo
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)
            m_szOciusAccountNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Applies the same 0–16 clamping as EnabledKPs, but this property is not the Default one, so
    ''' it must be called by name.
    ''' </summary>
    Public Property EnabledKVs(ByVal ikvNo As Integer) As Boolean
        Get
            If ikvNo < 0 Then ikvNo = 0
            If ikvNo >= m_arrEnabledKVs.Length Then ikvNo = m_arrEnabledKVs.Length - 1
            Return m_arrEnabledKVs(ikvNo)
        End Get
        Set(ByVal value As Boolean)
            If ikvNo < 0 Then ikvNo = 0
            If ikvNo >= m_arrEnabledKVs.Length Then ikvNo = m_arrEnabledKVs.Length - 1
            m_arrEnabledKVs(ikvNo) = value
        End Set
    End Property

    Public Property BillManagerPrinterNo() As Integer
        Get
            Return m_iBillManagerPrinterNo
        End Get
        Set(ByVal Value As Integer)
            m_iBillManagerPrinterNo = Value
        End Set
    End Property

    Public Property BillManagerClerkType() As cECRRec.eBillMgrClerkType
        Get
            Return m_eBillManagerClerkType
        End Get
        Set(ByVal Value As cECRRec.eBillMgrClerkType)
            m_eBillManagerClerkType = Value
        End Set
    End Property

    Public Property RoomSiteID() As Integer
        Get
            Return m_iRoomSiteID
        End Get
        Set(ByVal Value As Integer)
            m_iRoomSiteID = Value
        End Set
    End Property

    ''' <summary>
    ''' Negative values are set to 0 and written back on read; BillManagerEFTMediaNo and
    ''' BilManagerEFTBillReleaseTimeout do the same.
    ''' </summary>
    Public Property BillManagerCashMediaNo() As Integer
        Get
            If m_iBillManagerCashMediaNo < 0 Then m_iBillManagerCashMediaNo = 0
            Return m_iBillManagerCashMediaNo
        End Get
        Set(ByVal Value As Integer)
            m_iBillManagerCashMediaNo = Value
        End Set
    End Property

    Public Property BillManagerEFTMediaNo() As Integer
        Get
            If m_iBillManagerEFTMediaNo < 0 Then m_iBillManagerEFTMediaNo = 0
            Return m_iBillManagerEFTMediaNo
        End Get
        Set(ByVal Value As Integer)
            m_iBillManagerEFTMediaNo = Value
        End Set
    End Property

    Public Property BilManagerEFTBillReleaseTimeout() As Integer
        Get
            If m_iBilManagerEFTBillReleaseTimeout < 0 Then m_iBilManagerEFTBillReleaseTimeout = 0
            Return m_iBilManagerEFTBillReleaseTimeout
        End Get
        Set(ByVal Value As Integer)
            m_iBilManagerEFTBillReleaseTimeout = Value
        End Set
    End Property

    Public Property HandHeldQtrScreen() As Boolean
        Get
            Return m_bHandHeldQtrScreen
        End Get
        Set(ByVal Value As Boolean)
            m_bHandHeldQtrScreen = Value
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''
    '                                          '
    'Receipt Header Text for this terminal     '
    '                                          '
    ''''''''''''''''''''''''''''''''''''''''''''

    Public Property ReceiptHeaderText(ByVal iLine As Integer) As String
        Get
            ' The Try turns an index outside 0–5 into an empty string on read, and Nothing lines
            ' also read as empty. The setter has no such guard, so writing index 6 or -1 raises
            ' IndexOutOfRangeException to the caller.
            Try
                If m_szReceiptHeaderText(iLine) Is Nothing Then Return String.Empty
                Return m_szReceiptHeaderText(iLine)
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As String)
            m_szReceiptHeaderText(iLine) = value
        End Set
    End Property

    ''' <summary>
    ''' Fills this record's network identity from AdapterInfo.IPInfo.GetThisIPInfo, passing the
    ''' record itself with logging set to eNONE. It then falls back to loopback when no address was
    ''' found.
    ''' </summary>
    Public Sub InitIPDetails(ByVal szAppPath As String)
        Dim rec1 As AdapterInfo.IPInfo.cIPINFO_STRUCT
        rec1 = AdapterInfo.IPInfo.GetThisIPInfo(szAppPath, Me, False, False, cLog.eLogType.eNONE)
        Me.HostName = rec1.HostName
        Me.IPAddress = rec1.IPAddress
        MultiAddressesDetected = rec1.m_bMultiAddressesDetected
        ' Stored as given. If it is empty, BroadcastAddress derives a value from IPAddress on its
        ' first read, which may come after the loopback fallback below and then gives 127.0.0.255.
        Me.BroadcastAddress = rec1.BroadCastAddress
        Me.GateWayAddress = rec1.GateWayAddress
        SubNetMask = rec1.SubNetMask
        MACAddress = rec1.MACAddress

        If Me.IPAddress.Length = 0 Then
            If rec1.m_bNoIpAddressesDetected = True Then
                If Me.IPAddress.Length = 0 Then
                    Me.IPAddress = "127.0.0.1"
                    cLog.Log(szAppPath, cLog.eLogType.eTCPClient, "InitIPDetails - m_bNoIpAddressesDetected Setting to 127.0.0.1")
                End If
            End If
        End If

    End Sub

    Public Property OverrideGlobalFlagsReceipt() As Boolean
        Get
            Return m_bOverrideGlobalFlagsReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bOverrideGlobalFlagsReceipt = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing reads as an empty string; the field is not rewritten.
    ''' </summary>
    Public Property PepperTerminalCode() As String
        Get
            Dim szValue As String
            If m_szPepperTerminalCode Is Nothing Then
                szValue = String.Empty
            Else
                szValue = m_szPepperTerminalCode
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)
            m_szPepperTerminalCode = Value
        End Set
    End Property

    Public Property EcrModel() As eTillModels
        Get
            Return m_eEcrModel
        End Get
        Set(ByVal Value As eTillModels)
            m_eEcrModel = Value
        End Set
    End Property

    Public Property ClerkLogonLoadsTablePlan() As cECRRec.eClerkLogonLoadsTablePlan
        Get
            Return m_eClerkLogonLoadsTablePlan
        End Get
        Set(ByVal Value As cECRRec.eClerkLogonLoadsTablePlan)
            m_eClerkLogonLoadsTablePlan = Value
        End Set
    End Property

    Public Property CompulsoryTables() As cECRRec.eCompulsoryTables
        Get
            Return m_eCompulsoryTables
        End Get
        Set(ByVal Value As cECRRec.eCompulsoryTables)
            m_eCompulsoryTables = Value
        End Set
    End Property

    Public Property KeyGap() As Integer
        Get
            Return m_iKeyGap
        End Get
        Set(ByVal Value As Integer)
            m_iKeyGap = Value
        End Set
    End Property

    Public Property RearLCDDisplayType() As cECRRec.eRearLCDType
        Get
            Return m_eRearLCDDisplayType
        End Get
        Set(ByVal Value As cECRRec.eRearLCDType)
            m_eRearLCDDisplayType = Value
        End Set
    End Property

    Public Property BillManagerEFTSystem() As cECRRec.eEFTBillSystem
        Get
            Return m_eEFTBillSystem
        End Get
        Set(ByVal Value As cECRRec.eEFTBillSystem)
            m_eEFTBillSystem = Value
        End Set
    End Property

    'Button Style for this terminal
    Public Property ThisEcrButtonTheme() As fsButton.Themes
        Get
            Return m_eThisEcrButtonTheme
        End Get
        Set(ByVal Value As fsButton.Themes)
            m_eThisEcrButtonTheme = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this if you care about the Template theme.
    ''' </summary>
    Public ReadOnly Property ButtonTheme() As fsButton.Themes
        Get
            'IF ALTERED THEN DO SAME IN ECRSELECT.ecrselected
            If Flag2(eFlags2.eOverrideButtonStyle) = True Then
                'Set Theme on this terminal
                Return ThisEcrButtonTheme
            Else
                'Set theme from Globals
                Return cGlobalOptions.GetOption.DefaultTheme
            End If

        End Get
    End Property

    ''' <summary>
    ''' Builds a path from BusinessDate's year, two-digit month and two-digit day, then the current
    ''' hour, minute and second padded to two digits and the millisecond padded to four (millisecond
    ''' 45 gives 0045), then the extension. Returns an empty string when szPath does not exist or
    ''' when ten attempts 100 ms apart all find existing files.
    ''' </summary>
    Public ReadOnly Property MakeFileName(ByVal szPath As String, ByVal szExt As String) As String
        Get
            Dim szFileName As String = String.Empty
            If IO.Directory.Exists(szPath) Then
                cUtilities.CheckForLastSlash(szPath)
                For iFailsafe As Integer = 1 To 10
                    szFileName = String.Empty
                    szFileName &= BusinessDate.Year.ToString
                    szFileName &= BusinessDate.Month.ToString.PadLeft(2, "0"c)
                    szFileName &= BusinessDate.Day.ToString.PadLeft(2, "0"c)
                    Dim dtNow As Date = Date.Now
                    szFileName &= dtNow.Hour.ToString.PadLeft(2, "0"c)
                    szFileName &= dtNow.Minute.ToString.PadLeft(2, "0"c)
                    szFileName &= dtNow.Second.ToString.PadLeft(2, "0"c)
                    szFileName &= dtNow.Millisecond.ToString.PadLeft(4, "0"c)

                    ' A free name ends the loop with szFileName set. Otherwise the name is
                    ' cleared, so using up all ten tries leaves it empty, and the 100 ms wait
                    ' makes the next attempt take a later time.
                    If IO.File.Exists(szPath & szFileName & "." & szExt) = False Then Exit For
                    szFileName = String.Empty
                    Threading.Thread.Sleep(100)
                Next
            End If
            If szFileName.Length > 0 Then
                Return (szPath & szFileName & "." & szExt)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public Property MultiAddressesDetected() As Boolean
        Get
            Return m_bMultiAddressesDetected
        End Get
        Set(ByVal value As Boolean)
            m_bMultiAddressesDetected = value
        End Set
    End Property

    Public Property SubNetMask() As String
        Get
            If m_szSubNetMask Is Nothing Then m_szSubNetMask = String.Empty
            Return m_szSubNetMask
        End Get
        Set(ByVal value As String)
            m_szSubNetMask = value
        End Set
    End Property

    Public Property MACAddress() As String
        Get
            If m_szMACAddress Is Nothing Then m_szMACAddress = String.Empty
            Return m_szMACAddress
        End Get
        Set(ByVal value As String)
            m_szMACAddress = value
        End Set
    End Property

    Public Property NeedsFullIRCInit() As Boolean
        Get
            Return m_bNeedsIRCInit
        End Get
        Set(ByVal value As Boolean)
            m_bNeedsIRCInit = value
        End Set
    End Property

    ''' <summary>
    ''' The text follows OnLine, so a record with an empty IP address shows "OffLine" even when
    ''' m_bOnLine is True.
    ''' </summary>
    Public ReadOnly Property OnLineString() As String
        Get
            If Me.OnLine = True Then
                Return "OnLine"
            Else
                Return "OffLine"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads the field directly, so the text matches IsMaster exactly.
    ''' </summary>
    Public ReadOnly Property MasterSlaveString() As String
        Get
            If m_bIsMaster = True Then
                Return "Master"
            Else
                Return "Slave"
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when objThisRec is given, this record is OnLine (which needs a non-empty IP) and
    ''' both VLan values match after clamping. A stored VLan of 300 reads as 0 and so matches a
    ''' record on VLan 0.
    ''' </summary>
    Public ReadOnly Property OnLineVlanMatch(ByVal objThisRec As cECRRec) As Boolean
        Get
            If objThisRec IsNot Nothing Then
                If Me.OnLine = True Then
                    If Me.VLan = objThisRec.VLan Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Get
    End Property

    Public Property OnLine() As Boolean
        Get
            If Me.IPAddress.Length = 0 Then Return False
            Return m_bOnLine
        End Get
        Set(ByVal Value As Boolean)
            m_bOnLine = Value
        End Set
    End Property

    Public Property SoftwareFrameWork() As SoftwareFrameWorkTypes
        Get
            Return m_eSoftwareFrameWork
        End Get
        Set(ByVal Value As SoftwareFrameWorkTypes)
            m_eSoftwareFrameWork = Value
        End Set
    End Property

    ''' <summary>
    ''' Values below 1 are raised to 1 and written back, so a fresh record reads price level 1.
    ''' InitFromEcrRec reads its source through this getter, which also rewrites the source's field.
    ''' </summary>
    Public Property DefaultPriceLevel() As Integer
        Get
            If m_iDefaultPriceLevel < 1 Then m_iDefaultPriceLevel = 1
            Return m_iDefaultPriceLevel
        End Get
        Set(ByVal Value As Integer)
            m_iDefaultPriceLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Negative values are read and stored as 0, so level 0 is the lowest a caller ever sees.
    ''' </summary>
    Public Property DefaultFloorPlanLevel() As Integer
        Get
            If m_iDefaultFloorPlanLevel < 0 Then m_iDefaultFloorPlanLevel = 0
            Return m_iDefaultFloorPlanLevel
        End Get
        Set(ByVal Value As Integer)
            m_iDefaultFloorPlanLevel = Value
        End Set
    End Property

    Public Property KioskTableNo() As Integer
        Get
            Return m_iKioskTableNo
        End Get
        Set(ByVal Value As Integer)
            m_iKioskTableNo = Value
        End Set
    End Property

    Public Property ScreenSaverPlanLevel() As Integer
        Get
            If m_iScreenSaverPlanLevel < 0 Then m_iScreenSaverPlanLevel = 0
            Return m_iScreenSaverPlanLevel
        End Get
        Set(ByVal Value As Integer)
            m_iScreenSaverPlanLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by m_iScreenSaverStartTime, the value the change-flags combo labels as start time in
    ''' seconds. Negative values become 0 and are written back.
    ''' </summary>
    Public Property ScreenSaverTimeout() As Integer
        Get
            If m_iScreenSaverStartTime < 0 Then m_iScreenSaverStartTime = 0
            Return m_iScreenSaverStartTime
        End Get
        Set(ByVal Value As Integer)
            m_iScreenSaverStartTime = Value
        End Set
    End Property

    Public Property RearJournalFontSize() As Integer
        Get
            If m_iRearJournalFontSize < 0 Then m_iRearJournalFontSize = 0
            Return m_iRearJournalFontSize
        End Get
        Set(ByVal Value As Integer)
            m_iRearJournalFontSize = Value
        End Set
    End Property

    Public Property SalesModeTimeOut() As Integer
        Get
            If m_iSalesModeTimeOut < 0 Then m_iSalesModeTimeOut = 0
            Return m_iSalesModeTimeOut
        End Get
        Set(ByVal Value As Integer)
            m_iSalesModeTimeOut = Value
        End Set
    End Property

    Public Property ClerkTimeOut() As Integer
        Get
            If m_iClerkTimeout < 0 Then m_iClerkTimeout = 0
            Return m_iClerkTimeout
        End Get
        Set(ByVal Value As Integer)
            m_iClerkTimeout = Value
        End Set
    End Property


    ''' <summary>
    ''' Nothing or an empty string is replaced by "DEFAULT" and stored, so this property never reads
    ''' as empty.
    ''' </summary>
    Public Property LocalRange() As String
        Get
            If m_szLocalRange Is Nothing Then m_szLocalRange = String.Empty
            If m_szLocalRange.Length = 0 Then m_szLocalRange = "DEFAULT"
            Return m_szLocalRange
        End Get
        Set(ByVal Value As String)
            m_szLocalRange = Value
        End Set
    End Property

    ''' <summary>
    ''' Combines BusinessDate with the global business-day start hour and minute. A start hour above
    ''' 12 returns that same moment; 12 or below moves it one day on. For example, a 06:00 start
    ''' gives the day after BusinessDate at 06:00, and an 18:00 start gives BusinessDate itself at
    ''' 18:00.
    ''' </summary>
    Public ReadOnly Property NextBusinessDate() As DateTime
        Get
            Dim dtCurrent As DateTime
            dtCurrent = cUtilities.MakeDate(Me.BusinessDate.Day, Me.BusinessDate.Month, Me.BusinessDate.Year, cGlobalOptions.GetOption.BusDayStartHour, cGlobalOptions.GetOption.BusDayStartMin, 0)
            If cGlobalOptions.GetOption.BusDayStartHour > 12 Then
                Return dtCurrent
            Else
                Return dtCurrent.AddDays(1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Applies the same rule as NextBusinessDate and then steps back one day. A 06:00 start gives
    ''' BusinessDate at 06:00, and an 18:00 start gives the day before BusinessDate at 18:00, so the
    ''' result is always one day before NextBusinessDate.
    ''' </summary>
    Public ReadOnly Property CurrentBusinessDateTime() As DateTime
        Get
            Dim dtCurrent As DateTime
            Dim dtValue As DateTime
            dtCurrent = cUtilities.MakeDate(Me.BusinessDate.Day, Me.BusinessDate.Month, Me.BusinessDate.Year, cGlobalOptions.GetOption.BusDayStartHour, cGlobalOptions.GetOption.BusDayStartMin, 0)
            If cGlobalOptions.GetOption.BusDayStartHour > 12 Then
                dtValue = dtCurrent
            Else
                dtValue = dtCurrent.AddDays(1)
            End If
            dtValue = dtValue.AddDays(-1)
            Return dtValue
        End Get
    End Property

    ''' <summary>
    ''' Get the current business date of the day, this date has no time attached
    ''' </summary>
    Public Property BusinessDate() As DateTime
        Get
            ' A year of 1900 or earlier, including DateTime's default, counts as unset. It is
            ' replaced by today's day, month and year with no time part, and stored. The setter
            ' applies the same test, so BusinessDate never returns such a year.
            If m_dtBusinessDate.Year <= 1900 Then
                Dim dtNow As Date = Date.Now
                m_dtBusinessDate = cUtilities.MakeDate(dtNow.Day, dtNow.Month, dtNow.Year)
            End If
            Return m_dtBusinessDate
        End Get
        Set(ByVal Value As DateTime)
            m_dtBusinessDate = Value
            If m_dtBusinessDate.Year <= 1900 Then
                Dim dtNow As Date = Date.Now
                m_dtBusinessDate = cUtilities.MakeDate(dtNow.Day, dtNow.Month, dtNow.Year)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Values below 1 are raised to 1 and stored, so the constructor's 0 reads as location 1.
    ''' </summary>
    Public Property EcrLocation() As Integer
        Get
            If m_iLocation < 1 Then m_iLocation = 1
            Return m_iLocation
        End Get
        Set(ByVal Value As Integer)
            m_iLocation = Value
        End Set
    End Property

    Public Property GateWayAddress() As String
        Get
            Dim szValue As String
            If m_szGateWayAddress Is Nothing Then
                szValue = String.Empty
            Else
                szValue = m_szGateWayAddress
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)
            m_szGateWayAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' When nothing is stored, a dotted four-part IPAddress gives its first three parts plus .255
    ''' (a.b.c.d becomes a.b.c.255), whatever SubNetMask holds; anything else falls back to
    ''' 255.255.255.255. The derived value is stored, so a later change of IP does not update it.
    ''' </summary>
    Public Property BroadcastAddress() As String
        Get
            If m_szBroadCastAddress Is Nothing Then m_szBroadCastAddress = String.Empty
            If m_szBroadCastAddress.Length = 0 Then
                If Me.IPAddress.Length > 0 Then
                    Dim arr() As String = Split(Me.IPAddress, ".")
                    If arr.Length = 4 Then
                        m_szBroadCastAddress = arr(0) & "." & arr(1) & "." & arr(2) & ".255"
                    End If
                End If
            End If
            If m_szBroadCastAddress.Length = 0 Then m_szBroadCastAddress = "255.255.255.255"
            Return m_szBroadCastAddress
        End Get
        Set(ByVal Value As String)
            m_szBroadCastAddress = Value
        End Set
    End Property

    Public Property IPAddress() As String
        Get
            If m_szIPADDRESS Is Nothing Then m_szIPADDRESS = String.Empty
            If m_szIPADDRESS = "0.0.0.0" Then m_szIPADDRESS = String.Empty
            Return m_szIPADDRESS
        End Get
        Set(ByVal Value As String)
            m_szIPADDRESS = Value
        End Set
    End Property

    Public Property IsMaster() As Boolean
        Get
            Return m_bIsMaster
        End Get
        Set(ByVal Value As Boolean)
            ' VB evaluates this as (Value = m_bIsMaster) = False, so the body runs only when the
            ' value changes. Unlike EcrNo and VLan, every change of master status requests a full
            ' IRC init.
            If Value = m_bIsMaster = False Then
                m_bNeedsIRCInit = True
                m_bIsMaster = Value
            End If
        End Set
    End Property

    Public Property VLan() As Integer
        Get
            ' Values outside 0–255 read as 0 and are stored as 0. The setter accepts any number,
            ' so the clamp takes effect on the next read.
            If m_iVLanNo > 255 Then m_iVLanNo = 0
            If m_iVLanNo < 0 Then m_iVLanNo = 0
            Return m_iVLanNo
        End Get
        Set(ByVal Value As Integer)
            ' Runs only when the value changes. A full IRC init is requested only when moving
            ' between two non-zero VLANs, so a first assignment from 0, or a reset to 0, does not
            ' raise it.
            If Value = m_iVLanNo = False Then
                If m_iVLanNo <> 0 And Value <> 0 Then
                    m_bNeedsIRCInit = True
                End If
                m_iVLanNo = Value
            End If

        End Set
    End Property

    ''' <summary>
    ''' True unless the record is a handheld, has terminal number 0 after EcrNo's 0–255 clamp, or
    ''' has no IP address.
    ''' </summary>
    Public ReadOnly Property IsValidBackup() As Boolean
        Get
            Dim bValue As Boolean = True

            If m_bHandHeld = True Then bValue = False
            If Me.EcrNo = 0 Then bValue = False
            If Me.IPAddress.Length = 0 Then bValue = False

            Return bValue
        End Get
    End Property

    ''' <summary>
    ''' Both the terminal number and the normalised IP text must match; Nothing as the other record
    ''' gives False.
    ''' </summary>
    Public ReadOnly Property EcrMatch(ByVal objCompareEcr As cECRRec) As Boolean
        Get
            If objCompareEcr IsNot Nothing Then
                If EcrNo = objCompareEcr.EcrNo Then
                    If Me.IPAddress = objCompareEcr.IPAddress Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Either match is enough, so two records with different numbers count as the same when both
    ''' have empty IP addresses.
    ''' </summary>
    Public ReadOnly Property EcrNoOrIPSame(ByVal objCompareEcr As cECRRec) As Boolean
        Get
            If objCompareEcr IsNot Nothing Then
                If EcrNo = objCompareEcr.EcrNo Then
                    Return True
                End If
                If Me.IPAddress = objCompareEcr.IPAddress Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <remarks>
    ''' ECR has to have an EcrNo between 1, 255
    ''' </remarks>
    Public Property EcrNo() As Integer
        Get
            ' Numbers outside 0–255 read as 0 and are stored as 0.
            If m_iEcrNo > 255 Then m_iEcrNo = 0
            If m_iEcrNo < 0 Then m_iEcrNo = 0
            Return m_iEcrNo
        End Get
        Set(ByVal Value As Integer)
            ' Uses the same changed-value test as IsMaster. A full IRC init is requested only when
            ' renumbering from one non-zero terminal to another, and the first non-zero number is
            ' remembered. For example, setting 5 then 7 leaves the temp at 5, raises
            ' NeedsFullIRCInit and makes TerminalNoChanged True.
            If Value = m_iEcrNo = False Then
                If m_iEcrNo <> 0 And Value <> 0 Then
                    m_bNeedsIRCInit = True
                End If
                m_iEcrNo = Value
                If m_iEcrNo > 0 Then
                    If m_iTempTerminalNo < 1 Then
                        m_iTempTerminalNo = m_iEcrNo
                    End If
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Compares the raw fields, so it is True whenever the current number differs from the first
    ''' non-zero number set through EcrNo. That includes a temp still at 0 while m_iEcrNo was
    ''' written directly by a decode or a copy.
    ''' </summary>
    Public ReadOnly Property TerminalNoChanged() As Boolean
        Get
            If m_iEcrNo <> m_iTempTerminalNo Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property HostName() As String
        Get
            If m_szHostName Is Nothing Then m_szHostName = String.Empty
            Return m_szHostName
        End Get
        Set(ByVal Value As String)
            m_szHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty description becomes "Terminal " plus the number and is stored. The Formatted*
    ''' properties test m_szDescription itself, so reading this first changes their output: with
    ''' number 4 and no text, FormattedDescription gives "Terminal: 4" before the read and
    ''' "Terminal: 4 (Terminal 4)" after it.
    ''' </summary>
    Public Property Description() As String
        Get
            If m_szDescription Is Nothing Then m_szDescription = String.Empty
            If m_szDescription.Length = 0 Then
                If m_iEcrNo > 0 Then m_szDescription = "Terminal " & m_iEcrNo
            End If
            Return m_szDescription
        End Get
        Set(ByVal Value As String)
            m_szDescription = Value
        End Set
    End Property


    ''' <summary>
    ''' Copies objEcr's settings into this record, mostly field to field, so setter side effects
    ''' such as NeedsFullIRCInit and the temp terminal number do not fire. Values read through
    ''' getters arrive corrected or defaulted. Fields not assigned here keep this record's values,
    ''' for example the clerk-logoff, compulsory-tables, table-plan-on-logon and button-theme
    ''' choices and the software framework. Passing Nothing does nothing.
    ''' </summary>
    Public Sub InitFromEcrRec(ByVal objEcr As cECRRec)
        If objEcr IsNot Nothing Then
            m_bOnLine = objEcr.m_bOnLine
            m_iEcrNo = objEcr.m_iEcrNo
            m_szDescription = objEcr.m_szDescription
            m_szIPADDRESS = objEcr.m_szIPADDRESS
            m_szHostName = objEcr.m_szHostName
            m_iReceiptPrinter = objEcr.ReceiptPrinter
            m_bIsMaster = objEcr.m_bIsMaster
            m_iLocation = objEcr.m_iLocation
            m_bHandHeld = objEcr.m_bHandHeld
            m_ePlatform = objEcr.m_ePlatform
            m_eDeviceType = objEcr.m_eDeviceType
            m_dtLastTableStoredTime = objEcr.m_dtLastTableStoredTime
            m_lDefaultKeyboardLevel = objEcr.m_lDefaultKeyboardLevel
            ' Reading DefaultPriceLevel on objEcr raises the source's own field to at least 1 as a
            ' side effect.
            m_iDefaultPriceLevel = objEcr.DefaultPriceLevel
            Me.DefaultFloorPlanLevel = objEcr.DefaultFloorPlanLevel
            m_iClerkTimeout = objEcr.m_iClerkTimeout
            m_iSalesModeTimeOut = objEcr.m_iSalesModeTimeOut
            m_iRearJournalFontSize = objEcr.RearJournalFontSize
            m_iVLanNo = objEcr.m_iVLanNo
            m_bMultiAddressesDetected = objEcr.m_bMultiAddressesDetected
            ' Goes through the setter, so a source year of 1900 or earlier arrives as today's
            ' date.
            Me.BusinessDate = objEcr.m_dtBusinessDate
            m_eEcrModel = objEcr.m_eEcrModel

            m_iBillManagerEFTMediaNo = objEcr.BillManagerEFTMediaNo
            m_iBilManagerEFTBillReleaseTimeout = objEcr.BilManagerEFTBillReleaseTimeout
            m_iBillManagerCashMediaNo = objEcr.BillManagerCashMediaNo
            m_iRoomSiteID = objEcr.RoomSiteID
            m_iBillManagerPrinterNo = objEcr.BillManagerPrinterNo
            m_eBillManagerClerkType = objEcr.BillManagerClerkType

            m_lMainMenuKeyboard = objEcr.MainMenuKeyboard

            m_bHandHeldQtrScreen = objEcr.HandHeldQtrScreen
            ' The getter turns Nothing lines into empty strings, so a copy never holds Nothing
            ' here.
            m_szReceiptHeaderText(0) = objEcr.ReceiptHeaderText(0)
            m_szReceiptHeaderText(1) = objEcr.ReceiptHeaderText(1)
            m_szReceiptHeaderText(2) = objEcr.ReceiptHeaderText(2)
            m_szReceiptHeaderText(3) = objEcr.ReceiptHeaderText(3)
            m_szReceiptHeaderText(4) = objEcr.ReceiptHeaderText(4)
            m_szReceiptHeaderText(5) = objEcr.ReceiptHeaderText(5)
            m_bOverrideGlobalFlagsReceipt = objEcr.OverrideGlobalFlagsReceipt
            m_iMasterConnectAutoRetrys = objEcr.MasterConnectRetrys
            m_iMasterConnectTimeoutSeconds = objEcr.MasterConnectTimeoutSeconds
            m_iBillManagerTimeout = objEcr.BillManagerTimeout
            m_iBillManagerRetrys = objEcr.BillManagerRetrys
            ' Read through the getter, so an out-of-range source port arrives as 0. BillManagerIP
            ' on the next line likewise arrives as loopback when the source has none, and the
            ' timeout and retry counts above arrive already clamped.
            m_iBillManagerPortNo = objEcr.BillManagerPortNo
            m_szLocalApp1 = objEcr.LocalApp1
            m_szBillManagerIP = objEcr.BillManagerIP
            m_eScreenSaver = objEcr.ScreenSaver
            m_iKioskTableNo = objEcr.KioskTableNo

            'Network Settings
            m_szBroadCastAddress = objEcr.m_szBroadCastAddress
            m_szGateWayAddress = objEcr.GateWayAddress
            m_szSubNetMask = objEcr.SubNetMask
            m_szMACAddress = objEcr.MACAddress

            m_ePosMode = objEcr.PosMode
            m_iFontSize = objEcr.FontSize
            m_iSubTotalFontSize = objEcr.SubTotalFontSize
            m_iKeyTextFontSize = objEcr.KeyTextFontSize
            m_iJournalFontSize = objEcr.JournalFontSize
            m_iHeaderFontSize = objEcr.HeaderFontSize
            Dim i As Integer
            ' Both loops start at 1, so slot 0 of each array keeps this record's own value.
            For i = 1 To m_arrEnabledKPs.Length - 1
                m_arrEnabledKPs(i) = objEcr.m_arrEnabledKPs(i)
            Next
            For i = 1 To m_arrEnabledKVs.Length - 1
                m_arrEnabledKVs(i) = objEcr.m_arrEnabledKVs(i)
            Next

            m_lLicenceNo = objEcr.m_lLicenceNo
            ' The packed flag groups are copied whole, so every Flag1, Flag2 and Flag3 option
            ' follows the source at once.
            m_lFlags1 = objEcr.m_lFlags1
            m_lFlags2 = objEcr.m_lFlags2
            m_lFlags3 = objEcr.m_lFlags3
            m_szLocalRange = objEcr.m_szLocalRange
            m_bConnectFailure = objEcr.m_bConnectFailure
            m_iDefaultSeatArea = objEcr.m_iDefaultSeatArea
            m_lQuickServiceTopKeyboard = objEcr.m_lQuickServiceTopKeyboard
            m_lQuickServiceBottomKeyboard = objEcr.m_lQuickServiceBottomKeyboard
            m_iTerminalToSendSales = objEcr.m_iTerminalToSendSales
            m_szOciusUserID = objEcr.m_szOciusUserID
            m_szOciusUserPin = objEcr.m_szOciusUserPin
            m_szOciusAccountNo = objEcr.m_szOciusAccountNo
            m_szOciusAccountID = objEcr.m_szOciusAccountID
            m_bUseBackUpDomain = objEcr.m_bUseBackUpDomain
            m_lDefaultEFTDeviceNo = objEcr.m_lDefaultEFTDeviceNo
            Me.NetWorkInterface = objEcr.NetWorkInterface
            m_bTimedKeyboard = objEcr.m_bTimedKeyboard
            m_iDefaultFunctionBarPage = objEcr.m_iDefaultFunctionBarPage
            m_iDefaultPaymentScreenPage = objEcr.m_iDefaultPaymentScreenPage


            m_iScreenSaverPlanLevel = objEcr.m_iScreenSaverPlanLevel
            m_iKioskTableNo = objEcr.KioskTableNo
            m_bPaymentDisabled = objEcr.m_bPaymentDisabled
            m_szPosLinkVersion = objEcr.PosLinkVersion
            m_iScreenSaverStartTime = objEcr.ScreenSaverTimeout
            Me.KeyGap = objEcr.KeyGap
            Me.RearLCDDisplayType = objEcr.RearLCDDisplayType
            Me.BillManagerEFTSystem = objEcr.BillManagerEFTSystem


            ' Overrides are copied raw, so the copy reports the same effective keyboards and
            ' function bar page as the source, not only the configured ones.
            m_lOVERRIDE_QuickServiceTopKeyboard = objEcr.m_lOVERRIDE_QuickServiceTopKeyboard
            m_lOVERRIDE_QuickServiceBottomKeyboard = objEcr.m_lOVERRIDE_QuickServiceBottomKeyboard
            m_lOVERRIDE_DefaultKeyboardLevel = objEcr.m_lOVERRIDE_DefaultKeyboardLevel
            m_lOVERRIDE_DefaultFunctionBarPage = objEcr.m_lOVERRIDE_DefaultFunctionBarPage
        End If
    End Sub


    Public Property Platform() As eNumPlatform
        Get
            Return m_ePlatform
        End Get
        Set(ByVal Value As eNumPlatform)
            m_ePlatform = Value
        End Set
    End Property


    Public Property DeviceType() As eNumDeviceType
        Get
            Return m_eDeviceType
        End Get
        Set(ByVal Value As eNumDeviceType)
            m_eDeviceType = Value
        End Set
    End Property

    Public Property MainMenuKeyboard() As Long
        Get
            Return m_lMainMenuKeyboard
        End Get
        Set(ByVal Value As Long)
            m_lMainMenuKeyboard = Value
        End Set
    End Property


    Public Property LicenceNo() As Long
        Get
            Return m_lLicenceNo
        End Get
        Set(ByVal Value As Long)
            m_lLicenceNo = Value
        End Set
    End Property

    Public ReadOnly Property DeviceTypeString() As String
        Get
            Select Case m_eDeviceType
                Case cECRRec.eNumDeviceType.ePosTerminal
                    Return "Pos Terminal"
                Case cECRRec.eNumDeviceType.eKVMonitor
                    Return "KV Monitor"
                Case cECRRec.eNumDeviceType.eClockOnClockOff
                    Return "ClockOn Device"
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property


    Public ReadOnly Property FrameWorkString() As String
        Get
            Select Case m_eSoftwareFrameWork
                Case SoftwareFrameWorkTypes.Unknown
                    Return "Unknown"
                Case SoftwareFrameWorkTypes.Net20
                    Return "Net 2.0"
                Case SoftwareFrameWorkTypes.NetCore8
                    Return "NetCore 8"
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property

    Public ReadOnly Property PlatFormString() As String
        Get
            Select Case m_ePlatform
                Case cECRRec.eNumPlatform.eWin32
                    Return "Windows"
                Case cECRRec.eNumPlatform.ePocketPC
                    Return "PocketPC"
                Case cECRRec.eNumPlatform.eWindowsCE
                    Return "Windows CE"
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Nothing reads as an empty string and is stored; DecodePacket fills this from packet field
    ''' 15.
    ''' </summary>
    Public Property PosLinkVersion() As String
        Get
            If m_szPosLinkVersion Is Nothing Then m_szPosLinkVersion = String.Empty
            Return m_szPosLinkVersion
        End Get
        Set(ByVal Value As String)
            m_szPosLinkVersion = Value
        End Set
    End Property


    ''' <summary>
    ''' Years before 1900 are raised to the 1900 marker and stored. As a result TCPSendString never
    ''' sends year 0, and the receiving DecodePacket always rebuilds the time.
    ''' </summary>
    Public Property LastTableStoredTime() As DateTime
        Get
            If m_dtLastTableStoredTime.Year < 1900 Then
                m_dtLastTableStoredTime = cUtilities.MakeDate(1, 1, 1900)
            End If
            Return m_dtLastTableStoredTime
        End Get
        Set(ByVal Value As DateTime)
            m_dtLastTableStoredTime = Value
        End Set
    End Property


    Public Property PaymentDisabled() As Boolean
        Get
            Return m_bPaymentDisabled
        End Get
        Set(ByVal Value As Boolean)
            m_bPaymentDisabled = Value
        End Set
    End Property


    ''' <summary>
    ''' The configured page is raised to at least 1 and stored, but a non-zero override wins:
    ''' configured 0 with no override reads 1, and override 3 reads 3. The setter also enforces the
    ''' minimum of 1 and leaves the override as it is.
    ''' </summary>
    Public Property DefaultFunctionBarPage() As Integer
        Get
            If m_iDefaultFunctionBarPage < 1 Then m_iDefaultFunctionBarPage = 1
            If m_lOVERRIDE_DefaultFunctionBarPage = 0 Then
                Return m_iDefaultFunctionBarPage
            Else
                Return m_lOVERRIDE_DefaultFunctionBarPage
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iDefaultFunctionBarPage = Value
            If m_iDefaultFunctionBarPage < 1 Then m_iDefaultFunctionBarPage = 1
        End Set
    End Property

    ''' <summary>
    ''' The minimum of 1 is enforced both on read, where it is stored back, and on write. There is
    ''' no override for this page.
    ''' </summary>
    Public Property DefaultPaymentScreenPage() As Integer
        Get
            If m_iDefaultPaymentScreenPage < 1 Then m_iDefaultPaymentScreenPage = 1
            Return m_iDefaultPaymentScreenPage
        End Get
        Set(ByVal Value As Integer)
            m_iDefaultPaymentScreenPage = Value
            If m_iDefaultPaymentScreenPage < 1 Then m_iDefaultPaymentScreenPage = 1
        End Set
    End Property

    ''' <summary>
    ''' A non-zero override replaces the configured keyboard. Assigning a value stores it and zeroes
    ''' the override, so the assignment takes effect at once.
    ''' </summary>
    Public Property QuickServiceTopKeyboard() As Long
        Get
            If m_lOVERRIDE_QuickServiceTopKeyboard = 0 Then
                Return m_lQuickServiceTopKeyboard
            Else
                Return m_lOVERRIDE_QuickServiceTopKeyboard
            End If
        End Get
        Set(ByVal Value As Long)
            m_lQuickServiceTopKeyboard = Value
            m_lOVERRIDE_QuickServiceTopKeyboard = 0
        End Set
    End Property

    Public Property TimedKeyboard() As Boolean
        Get
            Return m_bTimedKeyboard
        End Get
        Set(ByVal Value As Boolean)
            m_bTimedKeyboard = Value
        End Set
    End Property

    ''' <summary>
    ''' A non-zero override replaces the configured level. The setter does not clear it, so
    ''' OverrideDefaultKeyboardLevel(0) is needed before a newly set level is returned.
    ''' </summary>
    Public Property DefaultKeyboardLevel() As Long
        Get
            If m_lOVERRIDE_DefaultKeyboardLevel = 0 Then
                Return m_lDefaultKeyboardLevel
            Else
                Return m_lOVERRIDE_DefaultKeyboardLevel
            End If
        End Get
        Set(ByVal Value As Long)
            m_lDefaultKeyboardLevel = Value
        End Set
    End Property

    Public Property QuickServiceBottomKeyboard() As Long
        Get
            If m_lOVERRIDE_QuickServiceBottomKeyboard = 0 Then
                Return m_lQuickServiceBottomKeyboard
            Else
                Return m_lOVERRIDE_QuickServiceBottomKeyboard
            End If
        End Get
        Set(ByVal Value As Long)
            m_lQuickServiceBottomKeyboard = Value
            m_lOVERRIDE_QuickServiceBottomKeyboard = 0
        End Set
    End Property

    ''' <summary>
    ''' Passing 0 for either argument restores the configured keyboard for that half. InitFromEcrRec
    ''' copies these overrides, but they are not part of the TCP packet.
    ''' </summary>
    Public Sub OverrideQuickService(ByVal lTop As Long, ByVal lBottom As Long)
        m_lOVERRIDE_QuickServiceTopKeyboard = lTop
        m_lOVERRIDE_QuickServiceBottomKeyboard = lBottom
    End Sub
    Public Sub OverrideDefaultKeyboardLevel(ByVal lLevel As Long)
        m_lOVERRIDE_DefaultKeyboardLevel = lLevel
    End Sub
    ''' <summary>
    ''' Passing 0 makes DefaultFunctionBarPage return the configured page again.
    ''' </summary>
    Public Sub OverrideDefaultFunctionBarPage(ByVal iPage As Integer)
        m_lOVERRIDE_DefaultFunctionBarPage = iPage
    End Sub


    Public Property NetWorkInterface() As String
        Get
            Dim szValue As String
            If m_szNetWorkInterface Is Nothing Then
                szValue = String.Empty
            Else
                szValue = m_szNetWorkInterface
            End If
            Return szValue
        End Get
        Set(ByVal Value As String)

            m_szNetWorkInterface = Value
        End Set
    End Property

    ''' <summary>
    ''' Clamps the stored target into 0–255 and writes it back, then reports 0 when the target is
    ''' this terminal itself: with EcrNo 2, a target of 2 reads 0 and a target of 5 reads 5. The
    ''' setter converts with CInt, which raises OverflowException for a Long outside the Integer
    ''' range.
    ''' </summary>
    Public Property SendSalesToTerminal() As Long
        Get
            If m_iTerminalToSendSales > 255 Then m_iTerminalToSendSales = 0
            If m_iTerminalToSendSales < 0 Then m_iTerminalToSendSales = 0
            If m_iTerminalToSendSales = m_iEcrNo Then
                Return 0
            Else
                Return m_iTerminalToSendSales
            End If
        End Get
        Set(ByVal Value As Long)
            m_iTerminalToSendSales = CInt(Value)
        End Set
    End Property

    Public Property Flag1(ByVal eFlag As eFlags1) As Boolean
        Get
            ' ConvertDecimalToFlag fills slots 1–16 from the packed value and never sets slot 0,
            ' so the enum value is used directly as the slot number. A value outside 0–16 raises
            ' IndexOutOfRangeException here, unlike Flag3.
            Dim arrFlags(16) As Boolean
            cRecordset.ConvertDecimalToFlag(m_lFlags1, arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
            Return arrFlags(eFlag)
        End Get
        Set(ByVal value As Boolean)
            ' A read-modify-write: unpack all sixteen, change one slot, repack into m_lFlags1, so
            ' the other fifteen options keep their values. For example, setting
            ' Flag1(eHideMouseCursor) to True changes only slot 4.
            Dim arrFlags(16) As Boolean
            cRecordset.ConvertDecimalToFlag(m_lFlags1, arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
            arrFlags(eFlag) = value
            m_lFlags1 = cRecordset.ConvertFlagToDecimal(arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
        End Set
    End Property

    Public Property Flag2(ByVal eFlag As eFlags2) As Boolean
        Get
            Dim arrFlags(16) As Boolean
            ' Same unpacking as Flag1. ButtonTheme reads eOverrideButtonStyle (slot 2) here to
            ' choose between ThisEcrButtonTheme and the global default theme.
            cRecordset.ConvertDecimalToFlag(m_lFlags2, arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
            Return arrFlags(eFlag)
        End Get
        Set(ByVal value As Boolean)
            Dim arrFlags(16) As Boolean
            cRecordset.ConvertDecimalToFlag(m_lFlags2, arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
            arrFlags(eFlag) = value
            m_lFlags2 = cRecordset.ConvertFlagToDecimal(arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
        End Set
    End Property

    Public Property Flag3(ByVal eFlag As eFlags3) As Boolean
        Get
            Dim arrFlags(16) As Boolean
            cRecordset.ConvertDecimalToFlag(m_lFlags3, arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
            ' The Try makes an out-of-range flag number read as False instead of raising; the
            ' setter below has no such guard.
            Try
                Return arrFlags(eFlag)
            Catch ex As Exception
            End Try
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim arrFlags(16) As Boolean
            cRecordset.ConvertDecimalToFlag(m_lFlags3, arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
            arrFlags(eFlag) = value
            m_lFlags3 = cRecordset.ConvertFlagToDecimal(arrFlags(1), arrFlags(2), arrFlags(3), arrFlags(4), arrFlags(5), arrFlags(6), arrFlags(7), arrFlags(8), arrFlags(9), arrFlags(10), arrFlags(11), arrFlags(12), arrFlags(13), arrFlags(14), arrFlags(15), arrFlags(16))
        End Set
    End Property

    ''' <summary>
    ''' Starts a record at terminal 0 with no address and offline. SendSalesToTerminal is set
    ''' through its property, LastTableStoredTime starts at the 1900 marker, and the framework
    ''' starts as Net20. Fields not set here keep their declared or default values, so getters such
    ''' as EcrLocation and DefaultPriceLevel supply 1 on first read.
    ''' </summary>
    Public Sub New()
        m_bOnLine = False
        m_iEcrNo = 0
        m_szDescription = String.Empty
        m_szIPADDRESS = String.Empty
        m_szHostName = String.Empty
        m_iReceiptPrinter = 0
        m_bIsMaster = False
        m_iLocation = 0
        m_bHandHeld = False
        m_iVLanNo = 0
        m_lLicenceNo = 0
        Me.SendSalesToTerminal = 0
        m_dtLastTableStoredTime = cUtilities.MakeDate(1, 1, 1900)
        m_eSoftwareFrameWork = SoftwareFrameWorkTypes.Net20
    End Sub

    ''' <summary>
    ''' Tries a deep copy through cUtilities.SerializeCopy first; MemberwiseClone is used only when
    ''' that leaves objCopy as Nothing.
    ''' </summary>
    Public Function CreateCopy() As cECRRec
        Dim objCopy As cECRRec = Nothing
        cUtilities.SerializeCopy(Me, objCopy)
        If objCopy Is Nothing Then
            'Use memberwise clone (shallow copy only -NOT VERY GOOD!
            objCopy = New cECRRec()
            ' MemberwiseClone copies array references, so in this branch the clone shares
            ' m_arrEnabledKPs, m_arrEnabledKVs and m_szReceiptHeaderText with this record. A
            ' change made through either object shows in both.
            objCopy = DirectCast(MemberwiseClone(), cECRRec)
            Return objCopy
        Else
            Return objCopy
        End If

    End Function

    ''' <summary>
    ''' Fills objCombo with one entry per eChangeFlagOptions member, with the text first and the
    ''' enum value as a Long item value, and BeginUpdate and EndUpdate bracketing the rebuild. KP
    ''' and KV entries take their names from cKPKVOptions, so their text depends on those
    ''' descriptions.
    ''' </summary>
    Public Sub InitChangeFlagsCombo(ByRef objCombo As CustomControl.ComboBoxEx)

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        'When adding new entries increment cECRRec.eChangeFlagOptions
        Dim objKP As New cKPKVOptions
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("None", CLng(eChangeFlagOptions.eNone)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Disable Beep", CLng(eChangeFlagOptions.eDisableBeep)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Show Table Plan As ScreenSaver", CLng(eChangeFlagOptions.eShowTablePlanAsScreenSaver)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Tendering Disabled", CLng(eChangeFlagOptions.ePaymentsDisabled)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Default Keyboard", CLng(eChangeFlagOptions.eDefaultKeyboard)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Default Price Level", CLng(eChangeFlagOptions.eDefaultPriceLevel)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("IRC Location", CLng(eChangeFlagOptions.eIRCLocation)))
        ' Listed next to the other single settings although its value (23) falls between the KP
        ' and quick-service ranges; the item value, not the position, identifies it.
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Screen Saver Start Time (Secs)", CLng(eChangeFlagOptions.eSetScreenSaverStartTime)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(1), CLng(eChangeFlagOptions.eEnableDisableKP01)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(2), CLng(eChangeFlagOptions.eEnableDisableKP02)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(3), CLng(eChangeFlagOptions.eEnableDisableKP03)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(4), CLng(eChangeFlagOptions.eEnableDisableKP04)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(5), CLng(eChangeFlagOptions.eEnableDisableKP05)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(6), CLng(eChangeFlagOptions.eEnableDisableKP06)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(7), CLng(eChangeFlagOptions.eEnableDisableKP07)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(8), CLng(eChangeFlagOptions.eEnableDisableKP08)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(9), CLng(eChangeFlagOptions.eEnableDisableKP09)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(10), CLng(eChangeFlagOptions.eEnableDisableKP10)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(11), CLng(eChangeFlagOptions.eEnableDisableKP11)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(12), CLng(eChangeFlagOptions.eEnableDisableKP12)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(13), CLng(eChangeFlagOptions.eEnableDisableKP13)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(14), CLng(eChangeFlagOptions.eEnableDisableKP14)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(15), CLng(eChangeFlagOptions.eEnableDisableKP15)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKPDescription(16), CLng(eChangeFlagOptions.eEnableDisableKP16)))

        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(1), CLng(eChangeFlagOptions.eEnableDisableKV01)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(2), CLng(eChangeFlagOptions.eEnableDisableKV02)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(3), CLng(eChangeFlagOptions.eEnableDisableKV03)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(4), CLng(eChangeFlagOptions.eEnableDisableKV04)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(5), CLng(eChangeFlagOptions.eEnableDisableKV05)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(6), CLng(eChangeFlagOptions.eEnableDisableKV06)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(7), CLng(eChangeFlagOptions.eEnableDisableKV07)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(8), CLng(eChangeFlagOptions.eEnableDisableKV08)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(9), CLng(eChangeFlagOptions.eEnableDisableKV09)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(10), CLng(eChangeFlagOptions.eEnableDisableKV10)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(11), CLng(eChangeFlagOptions.eEnableDisableKV11)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(12), CLng(eChangeFlagOptions.eEnableDisableKV12)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(13), CLng(eChangeFlagOptions.eEnableDisableKV13)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(14), CLng(eChangeFlagOptions.eEnableDisableKV14)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(15), CLng(eChangeFlagOptions.eEnableDisableKV15)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Enable Disable " & objKP.GetKVDescription(16), CLng(eChangeFlagOptions.eEnableDisableKV16)))

        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Scale Link", CLng(eChangeFlagOptions.eScaleLink)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Quick Service Mode", CLng(eChangeFlagOptions.eQuickServiceMode)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Default QSR Top Keyboard", CLng(eChangeFlagOptions.eDefaultQuickServiceKeyboardTop)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Default QSR Bottom Keyboard", CLng(eChangeFlagOptions.eDefaultQuickServiceKeyboardBottom)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Receipt Printer", CLng(eChangeFlagOptions.eReceiptPrinter)))

        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Default Function Bar Page", CLng(eChangeFlagOptions.eDefaultFunctionBarPage)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Default Payment Page", CLng(eChangeFlagOptions.eDefaultPaymentPage)))


        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Load TablePlan On Clerk Logon", CLng(eChangeFlagOptions.eLoadTablePlanOnClerkLogon)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Default Floor Plan Level", CLng(eChangeFlagOptions.eDefaultFloorPlanLevel)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("No Sale Disabled", CLng(eChangeFlagOptions.eNoSaleDisabled)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Default EFT Device", CLng(eChangeFlagOptions.eDefaultEFTDevice)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Exit Windows Explorer On Startup", CLng(eChangeFlagOptions.eExitWindowsExplorerOnStartup)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Bill Manager Receipt On PED", CLng(eChangeFlagOptions.eBillManagerReceiptOnPED)))
        objCombo.EndUpdate()

    End Sub

    ''' <summary>
    ''' Clears the control's labels, then names the sixteen positions of the chosen group in enum
    ''' order: 1 for eFlags1, 2 for eFlags2, 3 for eFlags3. Any other number leaves the control with
    ''' no labels.
    ''' </summary>
    Public Sub InitFlags(ByVal lFlagNo As Long, ByVal objFlagControl As CustomControl.FlagsControl)

        objFlagControl.ClearFlagDescriptions()

        Select Case lFlagNo
            Case 1
                objFlagControl.FlagText(1) = "Disable Beep"
                objFlagControl.FlagText(2) = "NOT USED"
                objFlagControl.FlagText(3) = "Receipt Off On Startup"
                objFlagControl.FlagText(4) = "Hide Mouse Cursor"
                objFlagControl.FlagText(5) = "Floating Clerks"
                objFlagControl.FlagText(6) = "Floating Tables"
                objFlagControl.FlagText(7) = "Floating Tabs"
                objFlagControl.FlagText(8) = "Payment KeyPad Has 2 DP"
                objFlagControl.FlagText(9) = "Use SoundCard For Click Sound"
                objFlagControl.FlagText(10) = "Ignore Clerk Boot Defaults"
                objFlagControl.FlagText(11) = "Store/Send Does NOT Logoff Clerk"
                objFlagControl.FlagText(12) = "Disable Main Menu Lock Terminal"
                objFlagControl.FlagText(13) = "Disable Main Menu Clock On"
                objFlagControl.FlagText(14) = "Tables Restricted By Seating Area"
                objFlagControl.FlagText(15) = "Load Table Plan On Clerk Logon"
                objFlagControl.FlagText(16) = "Show Table Plan As ScreenSaver"
            Case 2
                objFlagControl.FlagText(1) = "Tendering Disabled"
                objFlagControl.FlagText(2) = "Override Button Style"
                objFlagControl.FlagText(3) = "Disable Rear Screen"
                objFlagControl.FlagText(4) = "Enable Receipt OnOff Bottom Pane"
                objFlagControl.FlagText(5) = "Bill Manager Shows Clerks"
                objFlagControl.FlagText(6) = "Bill Manager Shows Tables"
                objFlagControl.FlagText(7) = "Bill Manager Shows Tabs"
                objFlagControl.FlagText(8) = "Bill Manager Only Show Bill Printed Tracks"
                objFlagControl.FlagText(9) = "Ignore Global Proxy Settings"
                objFlagControl.FlagText(10) = "Show ShutDown Terminal When Not Logged On"
                objFlagControl.FlagText(11) = "Disable BioMetric Beep"
                objFlagControl.FlagText(12) = "Lock Kiosk After Paper Low"
                objFlagControl.FlagText(13) = "Show Kiosk Help Button"
                objFlagControl.FlagText(14) = "Bill Manager Receipt Always On"
                objFlagControl.FlagText(15) = "Beep On Scanner Input"
                objFlagControl.FlagText(16) = "Set Processor Priority High"

            Case 3
                objFlagControl.FlagText(1) = "Clerk Must Be Allocated To Terminal"
                objFlagControl.FlagText(2) = "Speak Kiosk Text"
                objFlagControl.FlagText(3) = "No Compulsory Bill Numbers"
                objFlagControl.FlagText(4) = "No Compulsory Track Numbers"
                objFlagControl.FlagText(5) = "No Compulsory Covers"
                objFlagControl.FlagText(6) = "No Compulsory Track Name"
                objFlagControl.FlagText(7) = "No Compulsory Seating Area"
                objFlagControl.FlagText(8) = "No Compulsory Tables"
                objFlagControl.FlagText(9) = "Disable Web Order Polling"
                objFlagControl.FlagText(10) = "Ignore Notifications"
                objFlagControl.FlagText(11) = "Disable ClockOn/ClockOff"
                objFlagControl.FlagText(12) = "No Compulsory Pager Number"
                objFlagControl.FlagText(13) = "No Compulsory Mobile Number"
                objFlagControl.FlagText(14) = "No Sale Disabled"
                objFlagControl.FlagText(15) = "Exit Windows Explorer On Startup"
                objFlagControl.FlagText(16) = "Bill Manager Receipt On PED"
        End Select
    End Sub


    ''' <summary>
    ''' Only group 1 is labelled, with seven names, and these positions have no enum in this class.
    ''' Any other number leaves the control cleared.
    ''' </summary>
    Public Sub InitOciusFlags(ByVal lFlagNo As Long, ByVal objFlagControl As CustomControl.FlagsControl)
        objFlagControl.ClearFlagDescriptions()
        Select Case lFlagNo
            Case 1
                objFlagControl.FlagText(1) = "Prompt For Gratuity On POS"
                objFlagControl.FlagText(2) = "Prompt For Gratuity On PED Option"
                objFlagControl.FlagText(3) = "Prompt For CashBack"
                objFlagControl.FlagText(4) = "Enable Keyed Transaction Prompt"
                objFlagControl.FlagText(5) = "Enable Pin ByPass Prompt"
                objFlagControl.FlagText(6) = "Ocius V2"
                objFlagControl.FlagText(7) = "Allow EFT Device Selection"

        End Select

    End Sub

    ''' <summary>
    ''' Loads identity columns from dbRec straight into the fields, bypassing setters, so neither
    ''' NeedsFullIRCInit nor the temp terminal number changes. Most columns come through
    ''' Fields(name, Nothing) with CType, while ReceiptPrinter, PosMode, DefaultKeyboardLevel,
    ''' DefaultPriceLevel and SoftwareFrameWork use the typed LongValue and IntValue readers.
    ''' Settings outside these columns keep their current values.
    ''' </summary>
    Public Sub InitFromIRCDatabase(ByVal dbRec As cIRCFile)
        m_iEcrNo = CType(dbRec.Fields("EcrNo", Nothing), Integer)
        m_szDescription = dbRec.StringValue("Description")
        m_szIPADDRESS = CType(dbRec.Fields("IPAddress", Nothing), String)
        m_bOnLine = CType(dbRec.Fields("EcrOnLine", Nothing), Boolean)
        m_szHostName = CType(dbRec.Fields("HostName", Nothing), String)
        m_bIsMaster = CType(dbRec.Fields("IsMaster", Nothing), Boolean)
        m_iLocation = CType(dbRec.Fields("Location", Nothing), Integer)
        m_bHandHeld = CType(dbRec.Fields("IsHandHeld", Nothing), Boolean)
        m_iVLanNo = CType(dbRec.Fields("VLanNo", Nothing), Integer)
        m_lLicenceNo = CType(dbRec.Fields("LicenceNo", Nothing), Long)
        m_ePlatform = CType(dbRec.Fields("Platform", Nothing), eNumPlatform)
        m_eDeviceType = CType(dbRec.Fields("DeviceType", Nothing), eNumDeviceType)
        m_iReceiptPrinter = CType(dbRec.LongValue("ReceiptPrinter"), Integer)
        m_ePosMode = CType(dbRec.LongValue("PosMode"), eNumPosMode)
        m_lDefaultKeyboardLevel = dbRec.LongValue("DefaultKeyboardLevel")
        m_iDefaultPriceLevel = dbRec.IntValue("DefaultPriceLevel")
        m_eSoftwareFrameWork = CType(dbRec.IntValue("SoftwareFrameWork"), SoftwareFrameWorkTypes)
    End Sub

    ''' <summary>
    ''' Uses PosMode, so any number outside the four defined modes shows "Unknown".
    ''' </summary>
    Public ReadOnly Property PosModeDescription() As String
        Get
            Select Case Me.PosMode
                Case cECRRec.eNumPosMode.eStandard : Return "Standard"
                Case cECRRec.eNumPosMode.eQuickService : Return "Quick Service"
                Case cECRRec.eNumPosMode.eKioskMode : Return "Kiosk"
                Case cECRRec.eNumPosMode.eKeyboardGroups : Return "Keyboard Groups"
                Case Else : Return "Unknown"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Decodes a terminal record sent as a line feed separated list (see TCPSendString)
    ''' </summary>
    Public Sub DecodePacket(ByVal arrdata() As String)
        ' Fields are identified only by their position in arrdata, so the order must match
        ' TCPSendString exactly. Position 0 is the number and 1–8 the identity fields; 9–14 are
        ' the day, month, year, hour, minute and second of the last table store; 15 is the PosLink
        ' version; 16–22 are platform, device, printer, mode, keyboard level, price level and
        ' framework. Missing trailing elements leave their fields untouched, and extra elements
        ' are ignored.
        Dim iDay As Integer = 0
        Dim iMonth As Integer = 0
        Dim iYear As Integer = 0
        Dim iHour As Integer = 0
        Dim iMin As Integer = 0
        Dim iSec As Integer = 0
        Dim s As String
        Dim i As Integer = 0
        If arrdata Is Nothing = False Then
            For Each s In arrdata
                ' A Nothing element is treated as empty text before conversion.
                If s Is Nothing Then s = String.Empty
                Select Case i
                    ' Values go straight into fields without setters, so a decode does not affect
                    ' NeedsFullIRCInit or the temp terminal number.
                    Case 0 : Me.m_iEcrNo = cUtilities.StringToInt(s)
                    Case 1 : Me.m_szDescription = cUtilities.StringtoString(s)
                    Case 2 : Me.m_szIPADDRESS = cUtilities.StringtoString(s)
                    Case 3 : Me.m_szHostName = cUtilities.StringtoString(s)
                    Case 4 : Me.m_bIsMaster = cUtilities.StringToBool(s)
                    Case 5 : Me.m_iLocation = cUtilities.StringToInt(s)
                    Case 6 : Me.m_bHandHeld = cUtilities.StringToBool(s)
                    Case 7 : Me.m_iVLanNo = cUtilities.StringToInt(s)
                    Case 8 : Me.m_lLicenceNo = cUtilities.StringToLong(s)
                    Case 9 : iDay = cUtilities.StringToInt(s)
                    Case 10 : iMonth = cUtilities.StringToInt(s)
                    Case 11 : iYear = cUtilities.StringToInt(s)
                    Case 12 : iHour = cUtilities.StringToInt(s)
                    Case 13 : iMin = cUtilities.StringToInt(s)
                    Case 14 : iSec = cUtilities.StringToInt(s)
                    Case 15 : Me.m_szPosLinkVersion = cUtilities.StringtoString(s)
                    Case 16 : Me.m_ePlatform = CType(cUtilities.StringToInt(s), cECRRec.eNumPlatform)
                    Case 17 : Me.m_eDeviceType = CType(cUtilities.StringToInt(s), cECRRec.eNumDeviceType)
                    Case 18 : Me.m_iReceiptPrinter = cUtilities.StringToInt(s)
                    Case 19 : Me.m_ePosMode = CType(cUtilities.StringToInt(s), cECRRec.eNumPosMode)
                    Case 20 : Me.m_lDefaultKeyboardLevel = cUtilities.StringToLong(s)
                    Case 21 : Me.m_iDefaultPriceLevel = cUtilities.StringToInt(s)
                    Case 22 : Me.m_eSoftwareFrameWork = CType(cUtilities.StringToInt(s), cECRRec.SoftwareFrameWorkTypes)
                End Select
                i += 1
            Next
            ' A packet with a non-zero terminal number marks the record online. A number of 0
            ' leaves m_bOnLine as it was, and nothing here sets it to False.
            If Me.m_iEcrNo > 0 Then
                m_bOnLine = True
            End If
            ' The six time parts replace the stored time only when a year arrived, so a short
            ' packet keeps the previous value. Packets built by TCPSendString always carry a year
            ' of at least 1900.
            If iYear <> 0 Then
                Me.m_dtLastTableStoredTime = cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMin, iSec)
            End If
        End If
    End Sub


#Region " [ Setting1: ScreenLayout ] "

    ''' <summary>
    ''' Shared, so it can fill a platform picker without a record; the item values are the
    ''' eNumPlatform numbers carried in packet field 16.
    ''' </summary>
    Public Shared Sub InitPlatFormCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Unknown", CLng(eNumPlatform.eUnknown)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Windows", CLng(eNumPlatform.eWin32)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("PocketPC", CLng(eNumPlatform.ePocketPC)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Windows CE", CLng(eNumPlatform.eWindowsCE)))

    End Sub

    Public Shared Sub InitDeviceTypeCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Unknown", CLng(eNumDeviceType.eUnknown)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Pos Terminal", CLng(eNumDeviceType.ePosTerminal)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("KV Monitor", CLng(eNumDeviceType.eKVMonitor)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("ClockOn Device", CLng(eNumDeviceType.eClockOnClockOff)))

    End Sub

    ''' <summary>
    ''' Text with a non-zero number gives "Terminal: 4 (Front)"; text with number 0 gives just the
    ''' text; no text gives "Terminal: 4" or "Terminal: 0". It reads m_szDescription directly, so
    ''' the "Terminal N" default from Description does not apply unless Description was read
    ''' earlier.
    ''' </summary>
    Public ReadOnly Property FormattedDescription() As String
        Get
            If m_szDescription Is Nothing Then m_szDescription = String.Empty
            If m_szDescription.Length > 0 Then
                If m_iEcrNo > 0 Then
                    Return "Terminal: " & m_iEcrNo & " (" & m_szDescription & ")"
                Else
                    Return m_szDescription
                End If
            Else
                Return "Terminal: " & m_iEcrNo
            End If
        End Get
    End Property


    ''' <summary>
    ''' Pads the number to three digits after the text, as in "Front (004)". Without text it falls
    ''' back to the same "Terminal: N" form as FormattedDescription.
    ''' </summary>
    Public ReadOnly Property FormattedDescriptionWithNo() As String
        Get
            If m_szDescription Is Nothing Then m_szDescription = String.Empty
            If m_szDescription.Length > 0 Then
                If m_iEcrNo > 0 Then
                    Return m_szDescription & " (" & m_iEcrNo.ToString.PadLeft(3, "0"c) & ")"
                Else
                    Return m_szDescription
                End If
            Else
                Return "Terminal: " & m_iEcrNo
            End If
        End Get
    End Property

    Public ReadOnly Property FormattedDescriptionWithIP() As String
        Get
            Dim szValue As String = String.Empty

            If m_szDescription Is Nothing Then m_szDescription = String.Empty
            If m_szDescription.Length > 0 Then
                szValue = m_iEcrNo & " - " & m_szDescription
            Else
                szValue = "Terminal: " & m_iEcrNo
            End If
            If m_szIPADDRESS.Length > 0 Then
                szValue &= " (" & m_szIPADDRESS & ")"
            End If
            Return szValue
        End Get
    End Property

    Public Shared Sub InitBillMgrClerkTYpe(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Last Clerk", CLng(eBillMgrClerkType.eLastClerk)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Track Owner", CLng(eBillMgrClerkType.eTrackOwner)))
    End Sub

    ''' <summary>
    ''' Shared; the item values are the eNumPosMode numbers that PosMode stores and packet field 19
    ''' carries.
    ''' </summary>
    Public Shared Sub InitPosModeCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Standard", CLng(eNumPosMode.eStandard)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Quick Service", CLng(eNumPosMode.eQuickService)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Kiosk", CLng(eNumPosMode.eKioskMode)))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Keyboard Groups", CLng(eNumPosMode.eKeyboardGroups)))

    End Sub


#End Region
    Public Function TCPSendString() As String
        Return (String.Empty & Me.EcrNo & vbLf _
                & Me.Description & vbLf _
                & Me.IPAddress & vbLf _
                & Me.HostName & vbLf _
                    & Me.m_bIsMaster & vbLf _
                    & Me.EcrLocation & vbLf _
                    & Me.m_bHandHeld & vbLf _
                    & Me.VLan & vbLf _
                    & Me.m_lLicenceNo & vbLf _
                    & Me.LastTableStoredTime.Day & vbLf _
                    & Me.LastTableStoredTime.Month & vbLf _
                    & Me.LastTableStoredTime.Year & vbLf _
                    & Me.LastTableStoredTime.Hour & vbLf _
                    & Me.LastTableStoredTime.Minute & vbLf _
                    & Me.LastTableStoredTime.Second & vbLf _
                & Me.PosLinkVersion & vbLf _
                & Me.m_ePlatform & vbLf _
                & Me.m_eDeviceType & vbLf _
                & Me.ReceiptPrinter & vbLf _
                & Me.PosMode & vbLf _
                    & Me.DefaultKeyboardLevel & vbLf _
                    & Me.DefaultPriceLevel & vbLf _
                & Me.SoftwareFrameWork & vbLf _
                )

    End Function

End Class
