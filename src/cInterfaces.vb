' Maps the Interfaces table, whose rows hold a RecordType, a FieldNo and a text ItemValue beside
' the ID key, onto the cRecordset base. It also supplies the list of interface kinds the program
' offers. The first construction fills shared field, index and program metadata, and every later
' instance reuses it through the overriding properties. eInterfaceType numbers each kind,
' GetInterfaceDesc turns a number into display text, and InitProgramView fills a list view with
' one row per offered kind, with that number as ItemData. DecodeRenvaDexLine takes one delimited
' line, finds the row with the same RecordType and FieldNo, and then inserts or updates that row
' field by field.
Option Strict On
Option Explicit On


Partial Public Class cInterfaces
    Inherits cRecordset

    ''' <summary>
    ''' Shared metadata is built once, by the first constructor call, and handed out by the
    ''' overriding properties below. Only the constructor assigns these fields, so each stays
    ''' Nothing until some instance has been created.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Returns the shared index list, which holds the single RecordType index that the constructor
    ''' adds. It is Nothing before any instance exists.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    ''' <summary>
    ''' Returns the shared program list, which holds the one entry registered in the constructor.
    ''' </summary>
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared four-field description that DecodeRenvaDexLine's caller and the base
    ''' class work from.
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Sets the table name on every instance but fills each shared collection only while it is
    ''' still Nothing. The metadata is therefore built on the first New, and later calls skip
    ''' straight past these blocks. Each Add call sits inside its Is Nothing block, so it runs once
    ''' per process rather than once per instance.
    ''' </summary>
    Public Sub New()
        TableName = "Interfaces"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            ' Registers the single program entry for this table under
            ' enumProgramOptions.eInterfaces with the form name frmInterfaces. The remaining flags
            ' and strings are passed to AddProg as they stand.
            AddProg(cProgramItems.enumProgramOptions.eInterfaces, "Interfaces", "frmInterfaces", 0, True, False, False, True, False, False, True, False, "", False, "")
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            ' ID is the key column. RecordType and FieldNo are numeric with size 6, and ItemValue
            ' is an nVarChar of size 1000. Only RecordType passes True as the fifth argument.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("RecordType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "RecordType")
            AddField("FieldNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "FieldNo")
            AddField("ItemValue", cFieldInfo.enumdbFieldType.nVarCharField, 0, 1000, False, "ItemValue")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' A one-element column array, so the index built below covers RecordType alone.
            ' RecordType is also the first column DecodeRenvaDexLine filters on.
            Dim arrColumns(0) As String
            arrColumns(0) = "RecordType"

            AddIndex(1, arrColumns, False)

        End If
    End Sub

    ''' <summary>
    ''' These are shared by all instances rather than held per record set. The first two start as
    ''' Nothing, and m_objCacheLock is created with the type, so a lock object is present from first
    ''' use.
    ''' </summary>
    Private Shared m_objInterface As cInterfacesRec = Nothing
    Private Shared m_Cache As Hashtable = Nothing
    Private Shared m_objCacheLock As Object = New Object

    ''' <summary>
    ''' Each interface kind carries an explicit number from 1 to 55, so reordering the source or
    ''' appending a member leaves existing numbers unchanged. InitProgramView stores these numbers
    ''' as ItemData. A new member needs its own Case in GetInterfaceDesc, or it displays as Unknown,
    ''' and its own block in InitProgramView to be listed.
    ''' </summary>
    Enum eInterfaceType
        eMyCheck = 1
        eToggle = 2
        eLogicGroup = 3
        eThankQ = 4
        eYOYO = 5
        eZapper = 6
        eLiveStore = 7
        eTransactionXML = 8
        eGivex = 9
        eTimeServer = 10
        eNOIP = 11
        eProxy = 12
        eEmail = 13
        eTableReservations = 14
        ePaydiantQRScan = 15
        ePepper = 16
        ''' <summary>
        ''' GetInterfaceDesc describes member 17, but InitProgramView adds no row for it.
        ''' </summary>
        eWebVouchers = 17
        eTescoClubcard = 18
        eTimeAttendance = 19
        eComoLoyalty = 20
        eSMSService = 21
        eFishBowl = 22
        eFLYPay = 23
        ePassbook = 24
        eAtreemo = 25
        eWhiteOctober = 26
        eRippleEffect = 27
        e5Loyalty = 28
        eEagleEye = 29
        ''' <summary>
        ''' Member 30 is displayed as Rooms, and like member 17 it gets no row in InitProgramView.
        ''' </summary>
        eoldRooms = 30
        eTabPaymentsV1 = 31
        eTabPaymentsV2 = 32
        eEPoSManager = 33
        eLoke = 34
        eAcrelecKiosk = 35
        eGenericKiosk = 36
        ePaymentSenseCloud = 37
        eSteltronic = 38
        eHuggg = 39
        eSagePay = 40
        iCoupon = 41
        eTableCodeInterface = 42
        eSodaVouchers = 43
        eMenuManager = 44
        eAdyen = 45
        eViva = 46
        ePlaytechNeon = 47
        eGammaGiftCard = 48
        eAcrelecArise = 49
        eGuestPay = 50
        eDrinkExchange = 51
        eRetailForceFiscalisation = 52
        eGuestVoucherInterface = 53
        eKitchenBrains = 54
        eOrderGenie = 55
    End Enum

    ''' <summary>
    ''' Maps a kind to its display text with one Case per member. VB does not check enum casts, so a
    ''' value with no named member, such as CType(0, eInterfaceType) or CType(56, eInterfaceType),
    ''' reaches Case Else and returns Unknown. InitProgramView shows this text, so editing a string
    ''' here changes the list label.
    ''' </summary>
    Public Shared Function GetInterfaceDesc(ByVal eType As eInterfaceType) As String

        Select Case eType
            Case eInterfaceType.eMyCheck
                Return "My Check"

            Case eInterfaceType.eToggle
                Return "Toggle"

            Case eInterfaceType.eLogicGroup
                Return "Logic Group"

            Case eInterfaceType.eThankQ
                Return "Thank Q"

            Case eInterfaceType.eYOYO
                Return "YOYO Wallet"

            Case eInterfaceType.eZapper
                Return "Zapper"

            Case eInterfaceType.eLiveStore
                Return "LiveStore"

            Case eInterfaceType.eTransactionXML
                Return "Transaction XML"

            Case eInterfaceType.eGivex
                Return "Givex"

            Case eInterfaceType.eTimeServer
                Return "Internet TimeServer"

            Case eInterfaceType.eNOIP
                Return "Dynamic DNS"

            Case eInterfaceType.eProxy
                Return "Proxy"

            Case eInterfaceType.eEmail
                Return "Email"

            Case eInterfaceType.eTableReservations
                Return "Table Reservations"

            Case eInterfaceType.ePaydiantQRScan
                Return "Paydiant QRScan"

            Case eInterfaceType.ePepper
                Return "Pepper"

            Case eInterfaceType.eWebVouchers
                Return "Web Vouchers"

            Case eInterfaceType.eTescoClubcard
                Return "Tesco Clubcard"

            Case eInterfaceType.eTimeAttendance
                Return "Time Attendance"

            Case eInterfaceType.eComoLoyalty
                Return "Como Loyalty"

            Case eInterfaceType.eSMSService
                Return "SMS Service"

            Case eInterfaceType.eFishBowl
                Return "Fishbowl"

            Case eInterfaceType.eFLYPay
                Return "FlyPay"

            Case eInterfaceType.ePassbook
                Return "Passbook"

            Case eInterfaceType.eAtreemo
                Return "Atreemo"

            Case eInterfaceType.eWhiteOctober
                Return "White October"
            Case eInterfaceType.eRippleEffect
                Return "RippleEffect"
            Case eInterfaceType.e5Loyalty
                Return "5 Loyalty"
            Case eInterfaceType.eEagleEye
                Return "Eagle Eye"
            ' The text shown is just Rooms, without the prefix used in the member name.
            Case eInterfaceType.eoldRooms
                Return "Rooms"
            Case eInterfaceType.eTabPaymentsV1
                Return "Tab Payments V1"
            Case eInterfaceType.eTabPaymentsV2
                Return "Tab Payments V2"
            Case eInterfaceType.eEPoSManager
                Return "EPoS Manager"
            Case eInterfaceType.eLoke
                Return "Loke Payments"
            Case eInterfaceType.eAcrelecKiosk
                Return "Acrelec Kiosk"
            Case eInterfaceType.eGenericKiosk
                Return "Generic Kiosk"
            Case eInterfaceType.ePaymentSenseCloud
                Return "Paymentsense Cloud"
            Case eInterfaceType.eSteltronic
                Return "Steltronic"
            Case eInterfaceType.eHuggg
                Return "Huggg"
            Case eInterfaceType.eSagePay
                Return "SagePay"
            Case eInterfaceType.iCoupon
                Return "iCoupon"
            Case eInterfaceType.eTableCodeInterface
                Return "Table Code Creation"
            Case eInterfaceType.eSodaVouchers
                Return "Soda Vouchers"
            Case eInterfaceType.eMenuManager
                Return "Fabrikam Menu Manager"
            Case eInterfaceType.eAdyen
                Return "Adyen"
            Case eInterfaceType.eViva
                Return "Viva"
            Case eInterfaceType.ePlaytechNeon
                Return "Playtech Neon"
            Case eInterfaceType.eGammaGiftCard
                Return "Gamma Gift Card"
            Case eInterfaceType.eAcrelecArise
                Return "Acrelec - Customer Order Display (COD)"
            Case eInterfaceType.eGuestPay
                Return "Guest Pay"
            Case eInterfaceType.eDrinkExchange
                Return "Drink Exchange"
            Case eInterfaceType.eRetailForceFiscalisation
                Return "RetailForce Fiscalisation"
            Case eInterfaceType.eGuestVoucherInterface
                Return "Guest Voucher"
            Case eInterfaceType.eKitchenBrains
                Return "Kitchenbrains"
            Case eInterfaceType.eOrderGenie
                Return "Order Genie"
            ' Also reached by any member added to the enum without a matching Case above.
            Case Else
                Return "Unknown"
        End Select

    End Function


    ''' <summary>
    ''' Rebuilds the list from scratch, so a repeat call leaves the same rows rather than a second
    ''' copy. It adds 53 rows, one for each member except 17 and 30, in the order written here
    ''' rather than numeric order. For example, member 4 comes after 47, and member 36 comes after
    ''' 40. In each row the cell at (1,1) is left empty, (2,1) gets the GetInterfaceDesc text, and
    ''' ItemData gets the enum value. A row therefore stays tied to its kind even if its description
    ''' text changes.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()

        ' One variable is reused throughout, but each block assigns a fresh item before filling
        ' it, so an item already passed to AddItem is never modified by a later block.
        Dim lvwItem As CustomControl.RoundedListview.RoundedListViewItem = Nothing

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eMyCheck)
        lvwItem.ItemData = eInterfaceType.eMyCheck
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eToggle)
        lvwItem.ItemData = eInterfaceType.eToggle
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eLogicGroup)
        lvwItem.ItemData = eInterfaceType.eLogicGroup
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eYOYO)
        lvwItem.ItemData = eInterfaceType.eYOYO
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eZapper)
        lvwItem.ItemData = eInterfaceType.eZapper
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eLiveStore)
        lvwItem.ItemData = eInterfaceType.eLiveStore
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eTransactionXML)
        lvwItem.ItemData = eInterfaceType.eTransactionXML
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eGivex)
        lvwItem.ItemData = eInterfaceType.eGivex
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eTimeServer)
        lvwItem.ItemData = eInterfaceType.eTimeServer
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eNOIP)
        lvwItem.ItemData = eInterfaceType.eNOIP
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eProxy)
        lvwItem.ItemData = eInterfaceType.eProxy
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eEmail)
        lvwItem.ItemData = eInterfaceType.eEmail
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eTableReservations)
        lvwItem.ItemData = eInterfaceType.eTableReservations
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.ePaydiantQRScan)
        lvwItem.ItemData = eInterfaceType.ePaydiantQRScan
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.ePepper)
        lvwItem.ItemData = eInterfaceType.ePepper
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eTescoClubcard)
        lvwItem.ItemData = eInterfaceType.eTescoClubcard
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eTimeAttendance)
        lvwItem.ItemData = eInterfaceType.eTimeAttendance
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eComoLoyalty)
        lvwItem.ItemData = eInterfaceType.eComoLoyalty
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eSMSService)
        lvwItem.ItemData = eInterfaceType.eSMSService
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eFishBowl)
        lvwItem.ItemData = eInterfaceType.eFishBowl
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eFLYPay)
        lvwItem.ItemData = eInterfaceType.eFLYPay
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.ePassbook)
        lvwItem.ItemData = eInterfaceType.ePassbook
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eAtreemo)
        lvwItem.ItemData = eInterfaceType.eAtreemo
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eWhiteOctober)
        lvwItem.ItemData = eInterfaceType.eWhiteOctober
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eRippleEffect)
        lvwItem.ItemData = eInterfaceType.eRippleEffect
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.e5Loyalty)
        lvwItem.ItemData = eInterfaceType.e5Loyalty
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eEagleEye)
        lvwItem.ItemData = eInterfaceType.eEagleEye
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eTabPaymentsV1)
        lvwItem.ItemData = eInterfaceType.eTabPaymentsV1
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eTabPaymentsV2)
        lvwItem.ItemData = eInterfaceType.eTabPaymentsV2
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eAcrelecKiosk)
        lvwItem.ItemData = eInterfaceType.eAcrelecKiosk
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.ePaymentSenseCloud)
        lvwItem.ItemData = eInterfaceType.ePaymentSenseCloud
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eSteltronic)
        lvwItem.ItemData = eInterfaceType.eSteltronic
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eHuggg)
        lvwItem.ItemData = eInterfaceType.eHuggg
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eSagePay)
        lvwItem.ItemData = eInterfaceType.eSagePay
        objView.AddItem(lvwItem)

        ' Member 36 is placed here, after 40, out of numeric order.
        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eGenericKiosk)
        lvwItem.ItemData = eInterfaceType.eGenericKiosk
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.iCoupon)
        lvwItem.ItemData = eInterfaceType.iCoupon
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eTableCodeInterface)
        lvwItem.ItemData = eInterfaceType.eTableCodeInterface
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eSodaVouchers)
        lvwItem.ItemData = eInterfaceType.eSodaVouchers
        objView.AddItem(lvwItem)

        ' Members 33 and 34 are listed after 43, not in their numeric place.
        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eEPoSManager)
        lvwItem.ItemData = eInterfaceType.eEPoSManager
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eLoke)
        lvwItem.ItemData = eInterfaceType.eLoke
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eMenuManager)
        lvwItem.ItemData = eInterfaceType.eMenuManager
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eAdyen)
        lvwItem.ItemData = eInterfaceType.eAdyen
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eViva)
        lvwItem.ItemData = eInterfaceType.eViva
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.ePlaytechNeon)
        lvwItem.ItemData = eInterfaceType.ePlaytechNeon
        objView.AddItem(lvwItem)

        ' Member 4 is placed here, after 47, so it appears near the bottom of the list rather than
        ' fourth.
        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eThankQ)
        lvwItem.ItemData = eInterfaceType.eThankQ
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eGammaGiftCard)
        lvwItem.ItemData = eInterfaceType.eGammaGiftCard
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eAcrelecArise)
        lvwItem.ItemData = eInterfaceType.eAcrelecArise
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eGuestPay)
        lvwItem.ItemData = eInterfaceType.eGuestPay
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eDrinkExchange)
        lvwItem.ItemData = eInterfaceType.eDrinkExchange
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eRetailForceFiscalisation)
        lvwItem.ItemData = eInterfaceType.eRetailForceFiscalisation
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eGuestVoucherInterface)
        lvwItem.ItemData = eInterfaceType.eGuestVoucherInterface
        objView.AddItem(lvwItem)

        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eKitchenBrains)
        lvwItem.ItemData = eInterfaceType.eKitchenBrains
        objView.AddItem(lvwItem)

        ' This is the last row. A newly added enum member needs its own block like this one to
        ' appear in the list.
        lvwItem = New CustomControl.RoundedListview.RoundedListViewItem
        lvwItem.Item(1, 1) = String.Empty
        lvwItem.Item(2, 1) = GetInterfaceDesc(eInterfaceType.eOrderGenie)
        lvwItem.ItemData = eInterfaceType.eOrderGenie
        objView.AddItem(lvwItem)
    End Sub


    ''' <summary>
    ''' Clears the cache of the object FindCache returns for this kind. The result is used straight
    ''' away with no Nothing check, so FindCache must return an object for whatever kind is passed.
    ''' </summary>
    Public Sub DeleteCache(ByVal eType As eInterfaceType)

        FindCache(eType).DeleteCache()

    End Sub

    ''' <summary>
    ''' Shorthand for the two-argument overload, passing String.Empty as the second argument. The
    ''' result comes back typed as cBaseInterfaceRec.
    ''' </summary>
    Public Function GetInterFace(ByVal eType As eInterfaceType) As cBaseInterfaceRec

        Return GetInterFace(eType, String.Empty)

    End Function

    ''' <summary>
    ''' Applies one incoming line to this table as an insert or an update. The line is split into
    ''' columns that must line up one to one with arrFields. RecordType and FieldNo pick the target
    ''' row, and then every non-Nothing entry of arrFields is written from its column. Nothing
    ''' changes for a line that is empty, has the wrong column count, or matches more than one
    ''' existing row.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)

        ' Nothing and empty lines are dropped before Split is called on the string.
        If szLine Is Nothing Then Exit Sub
        If szLine.Length = 0 Then Exit Sub

        ' The separator is the character with code 3. Example: a line whose four parts are 7, 13,
        ' 2 and some text splits into szSplit(0) to szSplit(3), which fits an arrFields with four
        ' entries.
        Dim szSplit() As String = szLine.Split(Chr(3))

        ' Column i is paired with arrFields(i) below, so a count mismatch would shift or overrun
        ' values. Such lines are skipped whole, before any record set is opened.
        If szSplit.Length <> arrFields.Count Then
            Exit Sub
        End If

        ' The two lookup values are fetched by field name rather than position and turned into
        ' Integers by StringToInt. In the example, if RecordType and FieldNo are the second and
        ' third fields, lType is 13 and lFieldNo is 2.
        Dim lType As Integer = cUtilities.StringToInt(GetRecievedFieldVal("RecordType", szSplit, arrFields))

        Dim lFieldNo As Integer = cUtilities.StringToInt(GetRecievedFieldVal("FieldNo", szSplit, arrFields))


        ' For the example this opens WHERE RecordType=13 AND FieldNo=2. If Open returns False
        ' nothing is written, but the Close at the end still runs.
        If Open("Select * From " & TableName & " WHERE RecordType=" & lType & " AND FieldNo=" & lFieldNo) Then
            ' Two or more rows with the same pair are ambiguous, so the line is dropped rather
            ' than updating just one of them. Close is called here because Exit Sub skips the
            ' Close at the end.
            If RecordCount > 1 Then
                Close()
                Exit Sub
            End If

            ' With no match, AddNew starts a new row. With exactly one match, Edit reuses it, so a
            ' line whose RecordType and FieldNo pair already exists updates that row instead of
            ' adding another.
            If EOF Then
                AddNew()
            Else
                Edit()
            End If

            ' Walks arrFields by position. An entry that is Nothing is skipped, and its column's
            ' value is left unwritten.
            For lCount As Integer = 0 To arrFields.Count - 1
                Dim objField As cFieldInfo = CType(arrFields(lCount), cFieldInfo)
                If objField Is Nothing = False Then
                    Dim szValue As String = szSplit(lCount)

                    ' Bit fields accept only the exact text 1 as True. A 0, an empty column, or
                    ' other text such as true or -1 stores False. Every other field type is
                    ' assigned the raw column text unchanged.
                    Select Case objField.Type
                        Case cFieldInfo.enumdbFieldType.BitField
                            If szSplit(lCount) = "1" Then
                                Fields(objField.FieldName) = True
                            Else
                                Fields(objField.FieldName) = False
                            End If
                        Case Else
                            Fields(objField.FieldName) = szValue
                    End Select
                End If
            Next

            ' Commits the AddNew or Edit started above. It runs only when Open succeeded and zero
            ' or one row matched.
            Update()
        End If

        ' Runs whether or not Open succeeded, so the record set is closed on every path that got
        ' past the column-count check.
        Close()

    End Sub

End Class
