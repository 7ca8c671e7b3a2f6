''' <summary>
''' Holds the settings of one EFT payment device as loaded from one database row, and derives
''' behaviour for each EFT system from the stored system type. InitFromDatabase fills the fields
''' from a cRecordset, unpacking a packed integer of boolean options with
''' cRecordset.ConvertDecimalToFlag. The properties then expose those values, and most text getters
''' turn a null field into an empty string. Several read-only properties map m_eEftSystem to flags,
''' a log type or text, so they only answer correctly after the system field has been set. SetLock
''' writes the lock state straight to the EFTDevices table and leaves m_bDeviceLocked as it was, so
''' DeviceLocked reports the value from the last load.
''' </summary>
Public Class cEFTDeviceRec
    ''' <summary>
    ''' Loaded from the EFTPrinting column as an integer, so member order fixes the stored values:
    ''' ePOS is 0 and ePDQ is 1.
    ''' </summary>
    Public Enum eEFTPrinting
        ePOS
        ePDQ
    End Enum
    ''' <summary>
    ''' Loaded from the WorldPayType column by integer value, so reordering members would change
    ''' what existing rows mean.
    ''' </summary>
    Public Enum eWorldPayType
        ePayAtCounter
        ePayAtTable
    End Enum
    ''' <summary>
    ''' Stored in the RegisterAccountOnFile column by position: a zero column gives eNotSet and
    ''' eRegisterDeclineTransactionIFFail is 4.
    ''' </summary>
    Public Enum eRegAccountOnFile
        eNotSet
        eDoNotRegister
        eRegister
        eRegisterOnly
        eRegisterDeclineTransactionIFFail
    End Enum

    ''' <summary>
    ''' Key of the EFTDevices row; SetLock uses it in its WHERE clause and does nothing while it is
    ''' zero or negative.
    ''' </summary>
    Public m_EFTNo As Integer
    Private m_szDescription As String
    Public m_eEftSystem As cEFTDevices.eEFTSystem
    Public m_eEftPrinting As eEFTPrinting
    Public m_iComPort As Integer
    Public m_iBaudRate As Integer
    Private m_szIP As String = String.Empty
    ''' <summary>
    ''' These Boolean options, and the private ones below, are filled together from the Flags1
    ''' column in InitFromDatabase, where the argument position in ConvertDecimalToFlag decides
    ''' which flag each receives.
    ''' </summary>
    Public m_bPromptForGratuityOnPOS As Boolean
    Public m_bPromptForGratuityOnPED As Boolean
    Private m_bPromptForCashBack As Boolean
    Private m_bEnableKeyedTransaction As Boolean
    Public m_bEnablePinByPass As Boolean
    Public m_bPromptForCustomerPresent As Boolean
    Private m_bSendOffLineTransactionsAtBootEOD As Boolean
    Private m_bPromptForEFTCustomerReceipt As Boolean
    Private m_bPromptForEFTMerchantReceipt As Boolean
    Public m_bMonitorPPP As Boolean
    Public m_bShowStatusMessages As Boolean
    Public m_bDontShowInDeviceSelection As Boolean
    Public m_dIntegrationVersion As Double
    Private m_bDisableNewTransaction As Boolean
    Private m_eLogoffType As cEFTDevices.eLogoffType
    Public m_eRegisterAccountOnFile As eRegAccountOnFile
    Public m_eWorldPayType As eWorldPayType
    Private m_eCommsType As cEFTDevices.eCommsType
    Private m_iPortNo As Integer
    Private m_szUSERID As String
    Private m_szTerminalID As String
    Private m_szPIN As String
    Private m_szMgrPin As String
    Private m_bConfirmCashBack As Boolean
    Private m_szPrinterPickupFolder As String
    Private m_iWorldPayInstanceNo As Integer
    Private m_bDisableChipAndPinConfirm As Boolean
    Private m_bDisableCancelTransaction As Boolean

    ''' <summary>
    ''' True for the two Ocius engage system types; both of these are also counted by IsSentinel.
    ''' </summary>
    Public ReadOnly Property IsVerifoneEngage() As Boolean
        Get
            Return m_eEftSystem = cEFTDevices.eEFTSystem.eOciusPaymentApplication OrElse _
                     m_eEftSystem = cEFTDevices.eEFTSystem.eOciusEngagePAT
        End Get
    End Property

    Private m_ePaySenseTerminalType As cEFTDevices.ePaySenseTerminalType
    Private m_szLastLoggedInUser As String
    Private m_szLastLoggedInPass As String

    ''' <summary>
    ''' Set only by InitFromDatabase; SetLock does not change it.
    ''' </summary>
    Private m_bDeviceLocked As Boolean

    Private m_eEftMode As cEFTDevices.eEftMode

    ''' <summary>
    ''' Sets DEVICELOCKED to 1 or 0 on this device's row through a new cEFTDevices, closed straight
    ''' afterwards. A record with no EFTNo yet writes nothing.
    ''' </summary>
    Public Sub SetLock(ByVal bLock As Boolean)
        If (m_EFTNo > 0) Then
            Dim EftDevices As New cEFTDevices
            If (bLock) Then
                EftDevices.Execute("UPDATE EFTDevices SET DEVICELOCKED=1 WHERE EFTNO=" & m_EFTNo, True)
            Else
                EftDevices.Execute("UPDATE EFTDevices SET DEVICELOCKED=0 WHERE EFTNO=" & m_EFTNo, True)
            End If
            EftDevices.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reflects the lock state read at load time, not any later SetLock call on this object.
    ''' </summary>
    Public ReadOnly Property DeviceLocked() As Boolean
        Get
            Return m_bDeviceLocked
        End Get
    End Property

    ''' <summary>
    ''' Gives a display name for each known EFT system; eNONE gives "NONE".
    ''' </summary>
    Public ReadOnly Property DeviceTypeDescription() As String
        Get
            Select Case m_eEftSystem
                Case Is = cEFTDevices.eEFTSystem.eNONE
                    Return "NONE"
                Case Is = cEFTDevices.eEFTSystem.eOciusDirectLink
                    Return "OciusDirectLink"
                Case Is = cEFTDevices.eEFTSystem.eOciusPaymentApplication
                    Return "OciusPaymentApplication"
                Case Is = cEFTDevices.eEFTSystem.eOciusEngagePAT
                    Return "OciusEngagePAT"
                Case Is = cEFTDevices.eEFTSystem.eVerifonePoint
                    Return "VerifonePoint"
                Case Is = cEFTDevices.eEFTSystem.eOciusDirectLinkRS232
                    Return "OciusDirectLinkRS232"
                Case Is = cEFTDevices.eEFTSystem.eOciusForPCScreenLess
                    Return "OciusForPCScreenLess"
                Case Is = cEFTDevices.eEFTSystem.ePaymentSenseV1
                    Return "PaymentSense"
                Case Is = cEFTDevices.eEFTSystem.ePaymentSenseConnect
                    Return "PaymentSenseConnect"
                Case Is = cEFTDevices.eEFTSystem.eAdyen
                    Return "Adyen"
                Case Is = cEFTDevices.eEFTSystem.eSagem
                    Return "Sagem"
                Case Is = cEFTDevices.eEFTSystem.eSentinalScreenLess
                    Return "SentinalScreenLess"
                Case Is = cEFTDevices.eEFTSystem.eWorldPay
                    Return "WorldPay"
                Case Is = cEFTDevices.eEFTSystem.eWorldPayHospitality
                    Return "WorldPay Hospitality"
                Case Is = cEFTDevices.eEFTSystem.eSagePay
                    Return "SagePay"
                Case Is = cEFTDevices.eEFTSystem.eService
                    Return "eService"
                Case Is = cEFTDevices.eEFTSystem.eSagePayDirect
                    Return "SagePay Direct"
                Case Is = cEFTDevices.eEFTSystem.ePAX
                    Return "PAX"
                Case Is = cEFTDevices.eEFTSystem.eGlobalPayPAC
                    Return "GlobalPay"
                ' Any system value missing from the list above gives an empty string, not an
                ' error.
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property


    Public Property CommsType() As cEFTDevices.eCommsType
        Get
            Return Me.m_eCommsType
        End Get
        Set(ByVal value As cEFTDevices.eCommsType)
            Me.m_eCommsType = value
        End Set
    End Property

    Public Property PortNo() As Integer
        Get
            Return Me.m_iPortNo
        End Get
        Set(ByVal value As Integer)
            Me.m_iPortNo = value
        End Set
    End Property

    Public Property SendOffLineTransactionsAtBootEOD() As Boolean
        Get
            Return Me.m_bSendOffLineTransactionsAtBootEOD
        End Get
        Set(ByVal value As Boolean)
            Me.m_bSendOffLineTransactionsAtBootEOD = value
        End Set
    End Property

    Public Overloads Property LastLoggedInUser() As String
        Get
            ' Null becomes an empty string, so callers can compare or measure the result without a
            ' null check.
            If (m_szLastLoggedInUser Is Nothing) Then Return String.Empty
            Return Me.m_szLastLoggedInUser
        End Get
        Set(ByVal value As String)
            Me.m_szLastLoggedInUser = value
        End Set
    End Property

    Public Overloads Property LastLoggedInPass() As String
        Get
            If (m_szLastLoggedInPass Is Nothing) Then Return String.Empty
            Return Me.m_szLastLoggedInPass
        End Get
        Set(ByVal value As String)
            Me.m_szLastLoggedInPass = value
        End Set
    End Property

    Public Property MgrPin() As String
        Get
            ' Like the other PIN and user text, a null stored value is read back as an empty
            ' string.
            If (Me.m_szMgrPin Is Nothing) Then Return String.Empty
            Return Me.m_szMgrPin
        End Get
        Set(ByVal value As String)
            Me.m_szMgrPin = value
        End Set
    End Property

    Public Property PaySenseTerminalType() As cEFTDevices.ePaySenseTerminalType
        Get
            Return Me.m_ePaySenseTerminalType
        End Get
        Set(ByVal value As cEFTDevices.ePaySenseTerminalType)
            Me.m_ePaySenseTerminalType = value
        End Set
    End Property

    Public Property EftMode() As cEFTDevices.eEftMode
        Get
            Return Me.m_eEftMode
        End Get
        Set(ByVal value As cEFTDevices.eEftMode)
            Me.m_eEftMode = value
        End Set
    End Property

    ''' <summary>
    ''' Normalises the folder on read, while the setter stores the raw value.
    ''' </summary>
    Public Property PrinterPickupFolder() As String
        Get
            If (m_szPrinterPickupFolder Is Nothing) Then m_szPrinterPickupFolder = String.Empty
            ' A null or empty folder is reported as "C:\", but the field itself stays empty.
            If (m_szPrinterPickupFolder.Length = 0) Then
                Return "C:\"
            Else
                ' Adds a trailing backslash and keeps it in the field: "D:\Print" is stored and
                ' returned as "D:\Print\", so paths can be built by plain concatenation.
                If (m_szPrinterPickupFolder.EndsWith("\") = False) Then m_szPrinterPickupFolder &= "\"
                Return m_szPrinterPickupFolder
            End If
        End Get
        Set(ByVal value As String)
            Me.m_szPrinterPickupFolder = value
        End Set
    End Property

    Private m_szLastConnectedIp As String = ""
    Public Property LastConnectedIp() As String
        Get
            ' A null value is replaced by an empty string and kept that way.
            If (m_szLastConnectedIp Is Nothing) Then m_szLastConnectedIp = String.Empty
            Return m_szLastConnectedIp
        End Get
        Set(ByVal value As String)
            m_szLastConnectedIp = value
        End Set
    End Property


    Public ReadOnly Property IPAddressLocalIfNone() As String
        Get
            If Me.IP.Length = 0 Then
                Return "127.0.0.1"
            Else
                Return Me.IP
            End If
        End Get
    End Property

    Public Property WorldPayInstanceNo() As Integer
        Get
            Return Me.m_iWorldPayInstanceNo
        End Get
        Set(ByVal value As Integer)
            Me.m_iWorldPayInstanceNo = value
        End Set
    End Property


    Public Property IP() As String
        Get
            If (m_szIP Is Nothing) Then Return String.Empty
            If (m_szIP = "0.0.0.0") Then Return String.Empty
            Return Me.m_szIP
        End Get
        Set(ByVal value As String)
            Me.m_szIP = value
        End Set
    End Property

    Public ReadOnly Property ConfirmCashBack() As Boolean
        Get
            Return Me.m_bConfirmCashBack
        End Get
    End Property


    Public Property Description() As String
        Get
            If (m_szDescription Is Nothing) Then Return String.Empty
            Return m_szDescription
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property


    Public ReadOnly Property DisableNewTransaction() As Boolean
        Get
            Return Me.m_bDisableNewTransaction
        End Get
    End Property

    Public ReadOnly Property LogoffType() As cEFTDevices.eLogoffType
        Get
            Return Me.m_eLogoffType
        End Get
    End Property


    Public ReadOnly Property PIN() As String
        Get
            If (Me.m_szPIN Is Nothing) Then Return String.Empty
            Return Me.m_szPIN
        End Get
    End Property

    Public ReadOnly Property UserID() As String
        Get
            If (m_szUSERID Is Nothing) Then Return String.Empty
            Return Me.m_szUSERID
        End Get
    End Property


    Public ReadOnly Property TerminalID() As String
        Get
            If (m_szTerminalID Is Nothing) Then Return String.Empty
            Return Me.m_szTerminalID
        End Get
    End Property

    ''' <summary>
    ''' Returns a hint for a failed connection chosen by system type; for any system not given a
    ''' hint the result is an empty string.
    ''' </summary>
    Public ReadOnly Property DeviceConnectError() As String
        Get
            Dim Guidance As String = String.Empty
            Select Case Me.m_eEftSystem
                Case Is = cEFTDevices.eEFTSystem.eOciusForPCScreenLess
                    Guidance = "Check Ocius Is Running And In ScreenLess Mode"
                Case Is = cEFTDevices.eEFTSystem.eOciusPaymentApplication, cEFTDevices.eEFTSystem.eOciusEngagePAT
                    Guidance = "Check Network Connection"
                Case Is = cEFTDevices.eEFTSystem.eOciusDirectLink
                    Guidance = "Check Network Connection"
                Case Is = cEFTDevices.eEFTSystem.eOciusDirectLinkRS232
                    Guidance = "Check Serial Port Connection"
                Case Is = cEFTDevices.eEFTSystem.eSentinalScreenLess
                    Guidance = "Check Ocius Is Running And In ScreenLess Mode"
                Case Is = cEFTDevices.eEFTSystem.eVerifonePoint
                    Guidance = "Check Network Connection"
                ' These three cases set no hint, so WorldPay, WorldPay Hospitality and
                ' PaymentSenseV1 devices get an empty string.
                Case Is = cEFTDevices.eEFTSystem.eWorldPay
                Case Is = cEFTDevices.eEFTSystem.eWorldPayHospitality
                Case Is = cEFTDevices.eEFTSystem.ePaymentSenseV1
            End Select
            Return Guidance
        End Get
    End Property

    ''' <summary>
    ''' For Sentinel-type systems the getter always returns False, whatever flag was loaded or set.
    ''' </summary>
    Public Property EnableKeyedTransaction() As Boolean
        Get
            If (IsSentinel = True) Then Return False
            Return Me.m_bEnableKeyedTransaction
        End Get
        Set(ByVal value As Boolean)
            ' Stores the value even for Sentinel-type systems, where the getter ignores it.
            Me.m_bEnableKeyedTransaction = value
        End Set
    End Property

    ''' <summary>
    ''' True for SentinalScreenLess and the two Ocius engage types; EnableKeyedTransaction depends
    ''' on this.
    ''' </summary>
    Public ReadOnly Property IsSentinel() As Boolean
        Get
            Select Case Me.m_eEftSystem
                Case Is = cEFTDevices.eEFTSystem.eSentinalScreenLess, cEFTDevices.eEFTSystem.eOciusPaymentApplication, cEFTDevices.eEFTSystem.eOciusEngagePAT
                    Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Both WorldPay system types log to the WorldPay log; every other system, including eNONE,
    ''' logs to the Commidea log.
    ''' </summary>
    Public ReadOnly Property LogID() As cLog.eLogType
        Get
            Select Case Me.m_eEftSystem
                Case Is = cEFTDevices.eEFTSystem.eWorldPay, cEFTDevices.eEFTSystem.eWorldPayHospitality
                    Return cLog.eLogType.eWorldPayLog
            End Select
            Return cLog.eLogType.eCommideaLog
        End Get
    End Property
    ''' <summary>
    ''' True for exactly four systems: the two screenless types and the two WorldPay types.
    ''' </summary>
    Public ReadOnly Property NeedsFilePrintMonitor() As Boolean
        Get
            Select Case Me.m_eEftSystem
                Case Is = cEFTDevices.eEFTSystem.eSentinalScreenLess
                    Return True
                Case Is = cEFTDevices.eEFTSystem.eOciusForPCScreenLess
                    Return True
                Case Is = cEFTDevices.eEFTSystem.eWorldPay
                    Return True
                Case Is = cEFTDevices.eEFTSystem.eWorldPayHospitality
                    Return True
            End Select
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Copies one EFTDevices row into this object; enum fields take the integer column values
    ''' directly, so the column numbers must match the enum member order.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal objRec As cRecordset)
        Me.m_EFTNo = objRec.LongValue("EFTNo")
        Me.m_szDescription = objRec.StringValue("Description")
        Me.m_eEftSystem = objRec.LongValue("EFTSystem")
        Me.m_eEftPrinting = objRec.IntValue("EFTPrinting")
        Me.m_iComPort = objRec.LongValue("ComPort")
        Me.m_iBaudRate = objRec.LongValue("BaudRate")
        Me.m_szIP = objRec.StringValue("IPAddress")
        Me.m_bDontShowInDeviceSelection = objRec.BoolValue("DontShowInDeviceSelection")

        ' Unpacks the Flags1 integer into fifteen option flags plus a final fixed False; changing
        ' the argument order here would swap the meaning of stored bits.
        cRecordset.ConvertDecimalToFlag(objRec.LongValue("Flags1"), Me.m_bPromptForGratuityOnPOS, Me.m_bPromptForGratuityOnPED, Me.m_bPromptForCashBack, Me.m_bEnableKeyedTransaction, Me.m_bEnablePinByPass, Me.m_bDisableNewTransaction, Me.m_bPromptForCustomerPresent, Me.m_bSendOffLineTransactionsAtBootEOD, Me.m_bMonitorPPP, Me.m_bShowStatusMessages, Me.m_bConfirmCashBack, Me.m_bDisableChipAndPinConfirm, Me.m_bDisableCancelTransaction, Me.m_bPromptForEFTCustomerReceipt, Me.m_bPromptForEFTMerchantReceipt, False)

        Me.m_dIntegrationVersion = objRec.DoubleValue("IntegrationVersion")
        Me.m_eRegisterAccountOnFile = objRec.LongValue("RegisterAccountOnFile")
        Me.m_eWorldPayType = objRec.IntValue("WorldPayType")
        Me.m_szUSERID = objRec.StringValue("UserID")
        ' The only place the lock state is read; later lock changes are seen only after a new
        ' load.
        Me.m_bDeviceLocked = objRec.BoolValue("DeviceLocked")
        Me.m_szTerminalID = objRec.StringValue("TerminalID")
        Me.m_szPIN = objRec.StringValue("UserPin")
        ' Goes through the property setter, which stores the raw text; the trailing backslash is
        ' added only when the folder is first read.
        Me.PrinterPickupFolder = objRec.StringValue("PrinterPickupFolder")
        Me.PaySenseTerminalType = objRec.IntValue("PaySenseTerminal")
        Me.m_szMgrPin = objRec.StringValue("MgrPin")
        Me.m_szLastLoggedInPass = objRec.StringValue("LastLoggedInPass")
        Me.m_szLastLoggedInUser = objRec.StringValue("LastLoggedInUser")
        Me.m_eCommsType = objRec.IntValue("CommsType")
        Me.m_eLogoffType = objRec.IntValue("LogoffType")
        Me.m_iPortNo = objRec.IntValue("PortNo")
        Me.m_iWorldPayInstanceNo = objRec.IntValue("WorldPayInstanceNo")
        ' EftMode and LastConnectedIp are also set through their plain property setters, so no
        ' conversion happens on load.
        Me.EftMode = objRec.IntValue("EftMode")
        Me.LastConnectedIp = objRec.StringValue("LastConnectedIp")
    End Sub

    Public ReadOnly Property PromptForCashBack() As Boolean
        Get
            Return Me.m_bPromptForCashBack
        End Get
    End Property


    Public ReadOnly Property DisableChipAndPinConfirm() As Boolean
        Get
            Return Me.m_bDisableChipAndPinConfirm
        End Get
    End Property


    Public ReadOnly Property DisableCancelTransaction() As Boolean
        Get
            Return Me.m_bDisableCancelTransaction
        End Get
    End Property

    Public ReadOnly Property PromptForEFTCustomerReceipt() As Boolean
        Get
            Return Me.m_bPromptForEFTCustomerReceipt
        End Get
    End Property

    Public ReadOnly Property PromptForEFTMerchantReceipt() As Boolean
        Get
            Return Me.m_bPromptForEFTMerchantReceipt
        End Get
    End Property


    ''' <summary>
    ''' True for seven system types; PaymentSenseConnect, eService and any unlisted system,
    ''' including eNONE, give False.
    ''' </summary>
    Public ReadOnly Property SoftWareDevice() As Boolean
        Get
            Select Case Me.m_eEftSystem
                Case Is = cEFTDevices.eEFTSystem.eOciusForPCScreenLess
                    Return True
                Case Is = cEFTDevices.eEFTSystem.eSentinalScreenLess
                    Return True
                Case Is = cEFTDevices.eEFTSystem.eWorldPay
                    Return True
                Case Is = cEFTDevices.eEFTSystem.ePaymentSenseV1
                   Return True
                ' Listed explicitly although it returns the same False as the fallback below.
                Case Is = cEFTDevices.eEFTSystem.ePaymentSenseConnect
                    Return false
                Case Is = cEFTDevices.eEFTSystem.eWorldPayHospitality
                    Return True
                Case Is = cEFTDevices.eEFTSystem.eSagePay
                    Return True
                Case Is = cEFTDevices.eEFTSystem.eService
                    Return false
                Case Is = cEFTDevices.eEFTSystem.eSagePayDirect
                    Return true
            End Select
            Return False
        End Get
    End Property
End Class
