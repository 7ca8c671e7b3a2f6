' Holds the per-line state of a transaction line: private fields, small nested record and result
' classes, enums for line, card, credit and correction kinds, derived value properties, an
' employee-redemption list and key generation. Employee redemptions are kept as comma-joined
' strings in m_arrEmployeeRedemptions. AddEmployeeRedemption writes each one through
' cEmployeeRedemption.StringData, and every reader rebuilds records with DecodeStringData, so the
' two must keep the same field order. The constructor and SetNewKey both derive the string Key and
' the 64-bit line key from one fresh GUID. cRevertBack is a separate serialisable class that
' counts triggers against a stored offset.
#Region " Imports "

Imports EposDatabase.FunctionFlags.cRedeemWebVoucher
Imports Newtonsoft.Json

#End Region

Partial Public Class cTransItem : Implements ICloneable : Implements IComparer

#Region "Memeber Declarations"

#Region " Private "

    Private m_szDescription As String = String.Empty
    Private m_szKPDescription As String = String.Empty


    ''' <summary>
    ''' The unique PC generated key to represent this line (internal use only)
    ''' </summary>
    Private m_szKey As String = String.Empty

    ''' <summary>
    ''' Collection of adjustment keys
    ''' </summary>
    Private m_CollAdjustMentKeys As New cCollection

    ''' <summary>
    ''' Collection of media keys
    ''' </summary>
    Private m_CollMediaKeys As New cCollection

    ''' <summary>
    ''' Collection of tax rates on this line
    ''' </summary>
    Private m_CollTaxRates As New cCollection
    Private m_CollTaxRatesBeforeRecall As New cCollection
    ''' <summary>
    ''' The last qty of this item which has been sent for KP
    ''' 1-16 = Printer Numbers
    ''' </summary>
    Private m_dLastKPSendQty(16) As Integer
    ''' <summary>
    ''' THe last qty of this item which has been sent for KV
    ''' 1-16 Printer Numbers
    ''' </summary>
    Private m_dLastKVSendQty(16) As Integer
    ''' <summary>
    ''' Declared with upper bound 16, so each array has 17 slots (0 to 16) and printer numbers 1 to
    ''' 16 index directly, matching the bounds of the send-quantity arrays above.
    ''' </summary>
    Private m_bNeedKPSend(16) As Boolean
    Private m_bNeedKVSend(16) As Boolean

    ''' <summary>
    ''' Font name to use when backing up this transaction
    ''' </summary>
    Private m_FontName As String = String.Empty
    ''' <summary>
    ''' Font colour to use when backing up this transaction
    ''' </summary>
    Private m_FontColour As Long = -1
    ''' <summary>
    ''' Background colour to use when backing up this transaction
    ''' </summary>
    Private m_BackColour As Long = -1
    ''' <summary>
    ''' Font Size to use when backing up this transaction
    ''' </summary>
    Private m_FontSize As Integer = -1

    ''' <summary>
    ''' Default currency symbol to use for price points
    ''' </summary>
    Private m_szCurrencySymbol As String = String.Empty

    ''' <summary>
    ''' Has this line been posted to a hotel room
    ''' </summary>
    Private m_szPostedToRoom As String = String.Empty

    ''' <summary>
    ''' The value which was posted to the room
    ''' </summary>
    Private m_dRoomPostedVal As Double = 0

    ''' <summary>
    ''' Is this allowed to be error corrected.
    ''' </summary>
    Private m_bAllowErrorCorrect As Boolean = True

    ''' <summary>
    ''' The transaction guid of an item which can be linked to. E.G Voucher
    ''' </summary>
    Private m_szLinkItemKey As String = String.Empty

    ''' <summary>
    ''' The CReditcard reference no. which has been used for this item
    ''' </summary>
    Private m_szCardNoUsed As String = String.Empty

    ''' <summary>
    ''' The interval number which this media was sold against
    ''' </summary>
    Private m_lIntervalNumber As Long = 0

    ''' <summary>
    ''' The code for the adjustment reason Used 
    ''' </summary>
    Private m_lAdjustmentReason As Long = 0

    ''' <summary>
    ''' A separate code from m_lAdjustmentReason and m_lPaidOutReason; all three start at 0.
    ''' </summary>
    Private m_lReasonCode As Long = 0

    ''' <summary>
    ''' The adjustment number which was used if this is an adjustment line
    ''' </summary>
    Private m_lAdjustMentNo As Long = 0

    ''' <summary>
    ''' The Reason Code if this is a paid in / out line
    ''' </summary>
    Private m_lPaidOutReason As Long = 0

    Private m_lUpSoldFromPLU As Long = 0

    ''' <summary>
    ''' The interval bill no which this item was sold against
    ''' </summary>
    Private m_lIntervalBillNumber As Long = 0

    ''' <summary>
    ''' The online card reader code which has been used.
    ''' </summary>
    Private m_szOnLineCode As String = String.Empty

    Private m_szGivexReplyData As String = String.Empty

	''' <summary>
	''' The new condiment object.
	''' </summary>
	''' <remarks></remarks>
	Private m_NewCondiments As New cNewCondiment

	''' <summary>
	''' The linked item line key.
	''' </summary>
	Private m_lLinkedItemLineKey As Long = 0

    ''' <summary>
    ''' Starts at 0 until a weight is set; m_bManualWeightEntry below is a separate flag that starts
    ''' False.
    ''' </summary>
    Private m_dPluWeight As Double = 0

    Private m_szAltDescription As String = String.Empty
    Private m_szAltDescription2 As String = String.Empty

    ''' <summary>
    ''' Reference Info To store on this line
    ''' </summary>
    ''' <remarks></remarks>
    Private m_szReference As String = String.Empty
    Private m_szAuthDate As String = String.Empty
    Private m_szAuthTime As String = String.Empty
    Private m_szEFTCurrency As String = String.Empty

    ''' <summary>
    ''' Like the other string fields here, these start as String.Empty rather than Nothing, so
    ''' string operations on a new line do not need a null check.
    ''' </summary>
    Private m_szCardIssueCode As String = String.Empty
    Private m_szCardIssueCodeDesc As String = String.Empty
    Private m_szAltDescription3 As String = String.Empty
    Private m_bManualWeightEntry As Boolean = False
    Private m_bPrintRececiptDescUnderDesc As Boolean = False
    Private m_bSizeDescriptionOnJournal As Boolean = False
    Private m_szLinkedTransactionKey As String = String.Empty
    Private m_szLinkedPluModGUID As String = String.Empty
    Private m_szLinkedPluModKey As String = String.Empty
    Private m_szPluModGuid As String = String.Empty
    Private m_szTransactionGUID As String = String.Empty

    Private m_szCardNoHash As String = String.Empty

    Private m_lBillNo As Long = 0

#End Region

#End Region


#Region "Private Types"

#Region " Private-Classes "
    ''' <summary>
    ''' Plain holder for three decoded values; it has no behaviour of its own.
    ''' </summary>
    Public Class cDecodeRes
        Public m_lTransNo As Long
        Public m_dtMediaDate As Date
        Public m_dAdjustedValue As Double
    End Class

    ''' <summary>
    ''' Result holder for a tax calculation. It starts with an empty collection and zero totals, so
    ''' a caller that finds no tax still gets usable zeros instead of Nothing.
    ''' </summary>
    Public Class cCalcTaxValueResult
        Public m_objCollTaxes As New cCollection
        Public m_lTaxGroupUsed As Long = 0
        Public m_dTotalTax As Double = 0
        Public m_dTaxRateUsed As Double = 0
    End Class

    ''' <summary>
    ''' Carries one line's share of an adjustment together with the reward and voucher kind used.
    ''' m_iUseItemQty can be lower than the units the line actually holds.
    ''' </summary>
    Public Class cAddAdjustmentTotal
        Public m_iUseItemQty As Integer 'How Many of this item to use for adjustment, this may not be all available units
        Public m_iQty As Integer
        Public m_dValue As Double
        Public m_dValueAtTimeOfAdjustment As Double
        Public m_dPoints As Double
        Public m_dExtraCharge As Double
        Public m_objTransItem As cTransItem
        Public m_eRewardMethod As cAdjustmentWatchesItem.enumRewardMethod
        Public m_dAdjustmentRewardValue As Double
        Public m_eRewardType As enumAdjustmentRewardType
        Public m_eVoucherSystem As enumVoucherSystem
    End Class

    ''' <summary>
    ''' One employee redemption record that round-trips through a single comma-separated string,
    ''' which is how the owning line stores it.
    ''' </summary>
    Public Class cEmployeeRedemption
        Public m_szTransGUID As String
        Public m_iPLUQtyUsed As Integer
        Public m_iSinglePointsVal As Integer
        Public m_dSingleItemVal As Decimal
        Public m_dPointsRedemptionValue As Decimal
        Public m_szEmployeeID As String
        Public m_lSchemeID As Long

        Public ReadOnly Property StringData() As String
            Get
                ' The field order is GUID, qty used, single points, single item value, redemption
                ' value, employee ID, scheme ID, and DecodeStringData cases 0 to 6 read them back
                ' in that order. For example, GUID "abc", qty 2, points 50, item value 3,
                ' redemption 7, employee "E1" and scheme 4 give "abc,2,50,3,7,E1,4".
                Return m_szTransGUID & "," & m_iPLUQtyUsed & "," & m_iSinglePointsVal & "," & m_dSingleItemVal & "," & m_dPointsRedemptionValue & "," & m_szEmployeeID & "," & m_lSchemeID
            End Get
        End Property

        Public Sub DecodeStringData(ByVal szData As String)
            ' Fields are matched by position only. Extra fields after index 6 are ignored, and a
            ' short string leaves the remaining members at their defaults: Nothing for the
            ' strings, 0 for the numbers.
            Dim arrParams() As String = szData.Split(","c)
            For i As Integer = 0 To arrParams.Length - 1
                Select Case i
                    Case 0 : m_szTransGUID = arrParams(i)
                    Case 1 : m_iPLUQtyUsed = cUtilities.StringToInt(arrParams(i))
                    Case 2 : m_iSinglePointsVal = cUtilities.StringToInt(arrParams(i))
                    ' The Double returned by cUtilities.StringToDouble is converted to Decimal on
                    ' assignment, for this field and the next.
                    Case 3 : m_dSingleItemVal = cUtilities.StringToDouble(arrParams(i))
                    Case 4 : m_dPointsRedemptionValue = cUtilities.StringToDouble(arrParams(i))
                    Case 5 : m_szEmployeeID = arrParams(i)
                    Case 6 : m_lSchemeID = cUtilities.StringToLong(arrParams(i))
                End Select
            Next
        End Sub
    End Class


    ''' <summary>
    ''' Plain record of room-post figures for one line, filled and read by callers; it has no logic
    ''' of its own.
    ''' </summary>
    Public Class cRoomPostTotals
        Public bAddLine As Boolean
        Public dPostVal As Decimal
        Public dAdjustedVal As Decimal
        Public bIsMediaType As Boolean
        Public eLineType As eLineTypes
        Public dDiscountTotal As Decimal
        Public dServiceTotal As Decimal
        Public dNonAddOnTaxTotal As Decimal
        Public dAddOnTaxTotal As Decimal
        Public lOffset As Long
        Public IsChange As Boolean
    End Class

#End Region

#Region " Public-Enums "

    ''' <summary>
    ''' Every enum in this region gives explicit numbers, so an integer already held for a member
    ''' keeps its meaning only while that number stays fixed, whatever order the members are listed
    ''' in.
    ''' </summary>
    Public Enum eAddSource As Integer
        ePosLink = 0
        eEposTabService = 1
        eZapper = 2
        eBillLodge = 3
        ePlayLinkBooking = 4
        eComo = 5
        eFishBowl = 6
        eKiosk = 7
        ePepperApp = 8
        eSteltronic = 9
        eWebOrderPayment = 10
        eInStore = 11
    End Enum

    Public Enum eApiStatus As Integer
        eNone = 0
        eOnLine = 1
        eOffLine = 2
        eError = 3
    End Enum

    ''' <summary>
    ''' No member has the value 4. Casting 4 to this enum still succeeds and yields an unnamed
    ''' value. Values 15 and 16 carry an _OLD suffix but remain valid members.
    ''' </summary>
    Public Enum eCardType As Integer
        eNoCARD = 0
        ePelviVioGiftCard = 1
        ePelviVioLoyalty = 2
        eDepositRecieved = 3
        eNewPelviVioLoyaltyCard = 5
        eExternalLoyalty = 6
        eLedgerSettlement = 7
        ePlayLinkDepositRecieved = 8
        eNewGivexCard = 9
        eGivex = 10
        eLogicGroupCustomer = 11
        ePosLinkCashless = 12
        eYOYO = 13
        eLoyalTek = 14
        ePayPal_OLD = 15
        ePayPalPayCode_OLD = 16
        eRooms = 17
        eToggleGiftCard = 18
        eVoucher = 19
        eDidixGiftCard = 20
        ePepperPayment = 21
        eTrackPickupCard = 22
        eMyCheck = 23
        eTescoClubCard = 24
        eComo = 25
        e5Loyalty = 26
        eSoda = 27
        eLoke = 28
        eAtreemoLoyalty = 29
        ePlayTechNeon = 30
        eThankQ = 31
        eGammaGift = 32
        eEagleEyeStampCard = 33
        eEagleEyeRewardCard = 34
    End Enum

    Public Enum eComoIdentifier As Integer
        eNone = 0
        ePhoneNo = 1
        eEmail = 2
        eMemberID = 3
        eAppClientID = 4
        eCusomID = 5
        eCoupon = 6
    End Enum

    ''' <summary>
    ''' eNotCorrected is 0, so a default-initialised value reads as not corrected.
    ''' </summary>
    Public Enum eCorrectionType As Integer
        eNotCorrected = 0
        eClerkCorrected = 1
        eSystemCorrected = 2
        eTransactionVoid = 3
        eClerkCorrectedAfterStore = 4
        eErrorCorrect = 5
        eNormalAdjustment = 6
        eRemoveOff = 7
        eRecallCorrected = 8
    End Enum

    ''' <summary>
    ''' Kept in CIDType; 0 means the line carries no customer ID.
    ''' </summary>
    Public Enum eCustomerIDType As Integer
        cidNone = 0
    End Enum

    ''' <summary>
    ''' The value 6 has no member here. Members whose names match eCardType do not always share its
    ''' numbers: ledger settlement is 7 in eCardType but 5 here. Casting an eCardType integer to
    ''' this enum therefore does not keep the meaning.
    ''' </summary>
    Public Enum eCreditType As Integer
        eNONE = 0
        ePelviVioLoyaltyTopUp = 1
        ePelviVioGiftCard = 2
        eDepositRecieved = 3
        eNewPelviVioLoyaltyCard = 4
        eLedgerSettleMent = 5
        ePlayLinkDepositRecieved = 7
        eNewGivexCard = 8
        eCreditGivexCard = 9
        ePosLinkCashless = 10
        eToggleGiftCard = 11
        eDidixGiftCard = 12
        eRenewLoyaltyCard = 13
    End Enum

    Public Enum eItemSplitType As Integer
        eNotSplit = 0
        eMainSplitItem = 1
        eSubSplitItem = 2
    End Enum

    ''' <summary>
    ''' A different enum from eLineTypes even where member names repeat: eClockOn is 8 here and 82
    ''' in eLineTypes.
    ''' </summary>
    Public Enum eLineSaleType As Integer
        eNormal = 0
        eWasteage = 1
        ePaidIn = 2
        ePaidOut = 3
        eNoSale = 4
        eVoidTransaction = 5
        eDepositRecieved = 6
        eLedgerSettlement = 7
        eClockOn = 8
        eClockOff = 9
    End Enum

    Public Enum eLineSalesMode As Integer
        eNormal = 0
        eTraining = 1
        eEngineer = 2
    End Enum

    ''' <summary>
    ''' The values 17, 32, 46 and 80 have no member, so those integers do not map to a named line
    ''' type.
    ''' </summary>
    Public Enum eLineTypes As Integer
        eUnknown = 0
        ePLU = 1
        eMedia = 2
        eAdjustment = 3
        eLoyaltyCustomer = 4
        eLoyaltyNewBalance = 5
        eTextInfo = 6
        eCondimentListMarker = 7
        eTrackStoreMarker = 8
        eNoSale = 9
        eChangeLine = 10
        eSubTotalLine = 11
        eAgeVerifyedLine = 12
        eAgeNotVerifyedLine = 13
        eTaxValueLine = 14
        eTempSubtotalLine = 15
        eFinalLine = 16
        eTip = 18
        eServiceChargeRemoved = 19
        eTaxSubLine = 20
        eTrackPickupMarker = 21
        eManualJournalEntry = 22
        ePlusDiscount = 23
        ePlusTax = 24
        eVoidTransaction = 25
        eNoChangeGiven = 26
        eIntervalLine = 27
        eEFTGratuity = 28
        eEFTCashBack = 29
        eOnAccount = 30
        ePaidOut = 31
        eTrackSpendLimit = 33
        eChangePrintGroup = 34
        eCovers = 35
        eExternalLoyalty = 36
        eTrackTransferMarker = 37
        eSuspendSaleMarker = 38
        eResumeSaleMarker = 39
        eLinkedTrackGUID = 40
        eItemSplitFromBill = 41
        eCustomerValidation = 42
        eSplitBillFinalLine = 43
        ePreSalesBooking = 44
        ePaidIn = 45
        eErrorCorrectItem = 47
        eTrackSplitBalanceMarker = 48
        eTrackSplitMarker = 49
        eRoomSettleMentBalance = 50
        eItemSplitIntoBill = 51
        eCreditCardDetails = 52
        ePlayLinkBooking = 53
        eLogicGroupLoyaltyCustomer = 54
        eLogicGroupVoucher = 55
        eSalesRoundingLine = 56
        eTaxShiftLine = 57
        eLoyaltyBonusItem = 58
        eDepositReceived = 59
        eLedgerSettleMent = 60
        eEFTCharityDonation = 61
        ePayPalCustomer_OLD = 62
        eLoyaltyStampsGained = 63
        eLoyaltyStampsUsed = 64
        eRoomCustomer = 65
        ePelviVioGiftCardSale = 66
        ePlusDiscountToTaxCode = 67
        eRoomPostedItem = 68
        eLoyaltyStampsOpening = 69
        eTrackPickupCard = 70
        eGivexCustomer = 71
        eGivexNewBalance = 72
        eComoCustomer = 73
        eExtraCharge = 74
        e5LoyaltyCustomer = 75
        ePepperCustomer = 76
        eEmployee = 77
        eMobileNumber = 78
        ePagerNumber = 79
        ePrintBill = 81
        eClockOn = 82
        eClockOff = 83
        eReceiptFooterTextInfo = 84
        eKPFooterTextInfo = 85
        eTableCode = 86
        eAtreemoCustomer = 87
        ePlayTechNeon = 88
        eThankQMember = 89
        eDrsItem = 90
        eDRSPaidOut = 91
        eEagleEyeStampCard = 92
        eEagleEyeRewardCard = 93
        eKioskData = 94
        ePayment = 95
        eTranDiscount = 96
        eDeptKey = 97
        eItemID = 98
        eDescriptionText = 99
        eOldStyleVoidLastTransaction = 100
    End Enum

    Public Enum eRefundType As Integer
        eNotRefunded = 0
        eRefundNoStock = 1
        eRefundBackToStock = 2
    End Enum

    ''' <summary>
    ''' Numbering starts at 1 with no zero member, so a default-initialised variable of this type
    ''' holds 0, which matches neither sort order.
    ''' </summary>
    Public Enum eSortOrder As Integer
        eSortPriceLowToHigh = 1
        eSortPriceHighToLow = 2
    End Enum

    Public Enum eVerifyMethod As Integer
        eNone = 0
        eManual = 1
        eAPI = 2
    End Enum

    Public Enum eVerifyResult As Integer
        eUnKnown = 0
        eValidated = 1
        eNotValid = 2
    End Enum

    ''' <summary>
    ''' eNone is 0, so cAddAdjustmentTotal.m_eRewardType defaults to no reward type.
    ''' </summary>
    Public Enum enumAdjustmentRewardType As Integer
        eNone = 0
        eAdjustmentReward = 1
        eStampReward = 2
        eWebVoucher = 3
        eReceiptVoucher = 4
        ePromptSchemeAdjustment = 5
        ePointsReward = 6
    End Enum

#End Region

#End Region

#Region "Properties"

#Region " Public-Properties "

    ''' <summary>
    ''' Despite the name, the set-menu adjustments are subtracted, and the comp is removed too when
    ''' CompCode is above 0. For example, value 10, set-menu adjustments 2, comp 3 gives 5 with a
    ''' comp code and 8 without. The result is worked in Decimal and returned as Double.
    ''' </summary>
    Public ReadOnly Property TotalValueIgnoreSetMenu() As Double

        Get

            Dim dValue As Decimal = m_dValue - SetMenuAdjustments
            If CompCode > 0 Then
                dValue = m_dValue - m_dCompValue - SetMenuAdjustments
            End If

            Return dValue

        End Get

    End Property

    ''' <summary>
    ''' The getter returns the value net of the comp when CompCode is above 0, while the setter
    ''' stores the gross figure. For example, setting 4 with a comp of 1 reads back 3.
    ''' </summary>
    Public Property CondimentValue() As Double
        Get
            Dim dValue As Double = m_dCondimentValue
            If CompCode > 0 Then
                dValue = m_dCondimentValue - m_dCompValue
            End If
            Return dValue
        End Get
        Set(ByVal value As Double)
            m_dCondimentValue = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set The Value Of the Comp on this line
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CompValue() As Decimal
        Get
            Return m_dCompValue
        End Get
        Set(ByVal Value As Decimal)
            m_dCompValue = Value
        End Set
    End Property

    ''' <summary>
    ''' For setMenu deals if components are deducted and we have selected 
    ''' free item from those components it must reduce the setMenu value
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SetMenuDeductionValueForCondiment() As Decimal
        Get
            Return m_dSetMenuDeductionValueForCondiment
        End Get
        Set(ByVal Value As Decimal)
            m_dSetMenuDeductionValueForCondiment = Value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set The Value Of the Bonus points
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BonusPoints() As Decimal
        Get
            Return m_dBonusPoints
        End Get
        Set(ByVal Value As Decimal)
            m_dBonusPoints = Value
        End Set
    End Property

    Public Property VoucherBurned() As Boolean
        Get
            Return m_bVoucherBurned
        End Get
        Set(ByVal Value As Boolean)
            m_bVoucherBurned = Value
        End Set
    End Property

    Public Property VoucherCodeUsed() As String
        Get
            ' A Nothing field reads as String.Empty while the field itself stays Nothing.
            ' PayAtTableRef, AuthCode, LastChecksum and the reference property below read the same
            ' way.
            If m_szVoucherCodeUsed Is Nothing Then Return String.Empty
            Return m_szVoucherCodeUsed
        End Get
        Set(ByVal Value As String)
            m_szVoucherCodeUsed = Value
        End Set
    End Property

    Public Property PayAtTableRef() As String
        Get
            If m_szPayAtTableRef Is Nothing Then Return String.Empty
            Return m_szPayAtTableRef
        End Get
        Set(ByVal Value As String)
            m_szPayAtTableRef = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as Integer. GetVouchersUsed compares it directly with an enumVoucherSystem value, so
    ''' both must use the same numbering.
    ''' </summary>
    Public Property VoucherSystem() As Integer
        Get
            Return m_iVoucherSystem
        End Get
        Set(ByVal Value As Integer)
            m_iVoucherSystem = Value
        End Set
    End Property

    Public Property NeedRedemption() As Boolean
        Get
            Return m_bNeedRedemption
        End Get
        Set(ByVal Value As Boolean)
            m_bNeedRedemption = Value
        End Set
    End Property

    Public Property AdjustmentTestItem() As Boolean
        Get
            Return m_bAdjustmentTestItem
        End Get
        Set(ByVal Value As Boolean)
            m_bAdjustmentTestItem = Value
        End Set
    End Property

    Public Property RedeemVoucherAtEnd() As Boolean
        Get
            Return m_bRedeemVoucherAtEnd
        End Get
        Set(ByVal Value As Boolean)
            m_bRedeemVoucherAtEnd = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the raw line value with no comp or set-menu deduction. The setter writes the same
    ''' backing value that TotalValueIgnoreSetMenu and other derived totals start from.
    ''' </summary>
    Public Property TotalValueIgnoreComps() As Double
        Get
            Return CDec(m_dValue)
        End Get
        Set(ByVal value As Double)
            m_dValue = value
        End Set
    End Property

    ''' <summary>
    ''' Used for Adjustment transactions as an initial save of the RingUp / Non adjust (Base value)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MediaBaseValue() As Double
        Get
            Return m_dMediaBaseValue
        End Get
        Set(ByVal Value As Double)
            m_dMediaBaseValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Decodes each stored string and sums the PLU quantities used. With no array the result is 0.
    ''' For example, entries with quantities 2 and 3 give 5.
    ''' </summary>
    Public ReadOnly Property EmployeeRedemptionQty() As Integer
        Get
            Dim iCount As Integer = 0
            If m_arrEmployeeRedemptions Is Nothing = False Then
                For i As Integer = 0 To m_arrEmployeeRedemptions.Length - 1
                    Dim objTemp As New cEmployeeRedemption
                    objTemp.DecodeStringData(m_arrEmployeeRedemptions(i))
                    iCount += objTemp.m_iPLUQtyUsed
                Next
            End If
            Return iCount
        End Get
    End Property

    ''' <summary>
    ''' Sums points per unit times units for each stored entry. For example, entries (50 points, qty
    ''' 2) and (20 points, qty 3) give 100 + 60 = 160.
    ''' </summary>
    Public ReadOnly Property EmployeePointsUsed() As Integer
        Get
            Dim iCount As Integer = 0
            If m_arrEmployeeRedemptions Is Nothing = False Then
                For i As Integer = 0 To m_arrEmployeeRedemptions.Length - 1
                    Dim objTemp As New cEmployeeRedemption
                    objTemp.DecodeStringData(m_arrEmployeeRedemptions(i))
                    iCount += objTemp.m_iSinglePointsVal * objTemp.m_iPLUQtyUsed
                Next
            End If
            Return iCount
        End Get
    End Property


    ''' <summary>
    ''' Returns the first entry whose GUID matches, freshly decoded from its string. Editing the
    ''' returned object does not change the stored string. With no match, or no array, it returns
    ''' Nothing.
    ''' </summary>
    Public Function GetRedemptionItem(ByVal szGUID As String) As cEmployeeRedemption
        If m_arrEmployeeRedemptions Is Nothing = False Then
            For i As Integer = 0 To m_arrEmployeeRedemptions.Length - 1
                Dim objTemp As New cEmployeeRedemption
                objTemp.DecodeStringData(m_arrEmployeeRedemptions(i))
                If objTemp.m_szTransGUID = szGUID Then Return objTemp
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes every entry with the given GUID and keeps the rest in their original order. When
    ''' several entries match, the one returned is the last matched.
    ''' </summary>
    Public Function RemoveRedemptionItem(ByVal szGUID As String) As cEmployeeRedemption
        Dim arrTemp As New ArrayList
        Dim objRemItem As cEmployeeRedemption = Nothing
        If m_arrEmployeeRedemptions Is Nothing = False Then
            For i As Integer = 0 To m_arrEmployeeRedemptions.Length - 1
                Dim objTemp As New cEmployeeRedemption
                objTemp.DecodeStringData(m_arrEmployeeRedemptions(i))
                If objTemp.m_szTransGUID <> szGUID Then
                    arrTemp.Add(m_arrEmployeeRedemptions(i))
                Else
                    objRemItem = objTemp
                End If
            Next
        End If
        ' The array is cleared before rebuilding so that each append below starts at position 0.
        ' If every entry was removed, the field is left as Nothing rather than an empty array,
        ' which the readers above treat as no redemptions.
        m_arrEmployeeRedemptions = Nothing
        For Each objTemp As String In arrTemp
            Dim lArrayPos As Integer
            ' Each kept entry grows the array by one slot through ReDim Preserve.
            If m_arrEmployeeRedemptions Is Nothing Then lArrayPos = 0 Else lArrayPos = m_arrEmployeeRedemptions.Length
            ReDim Preserve m_arrEmployeeRedemptions(lArrayPos)
            m_arrEmployeeRedemptions(lArrayPos) = objTemp
        Next
        Return objRemItem
    End Function

    ''' <summary>
    ''' Returns decoded copies in stored order, or an empty ArrayList (never Nothing) when there are
    ''' no redemptions.
    ''' </summary>
    Public Function GetRedemptions() As ArrayList
        Dim arrRetItems As New ArrayList
        If m_arrEmployeeRedemptions Is Nothing = False Then
            For i As Integer = 0 To m_arrEmployeeRedemptions.Length - 1
                Dim objTemp As New cEmployeeRedemption
                objTemp.DecodeStringData(m_arrEmployeeRedemptions(i))
                arrRetItems.Add(objTemp)
            Next
        End If
        Return arrRetItems
    End Function

    ''' <summary>
    ''' eVoucherSystem is used to filter to already sent via selected system
    ''' </summary>
    ''' <param name="objTrans"></param>
    ''' <param name="eVoucherSystem"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVouchersUsed(ByVal objTrans As cTransaction, ByVal eVoucherSystem As FunctionFlags.cRedeemWebVoucher.enumVoucherSystem) As ArrayList
        ' Media keys are resolved first, then adjustment keys, each through
        ' objTrans.GetItemFromLineGuid at the transaction's current position. Lines that cannot be
        ' found or are error corrected are skipped. No duplicate check is made, so a line reached
        ' through both collections appears twice.
        Dim arrItems As New ArrayList
        If m_CollMediaKeys Is Nothing = False AndAlso m_CollMediaKeys.Items Is Nothing = False Then
            For Each objKey As cMediaTotal In m_CollMediaKeys.Items
                Dim objItem As cTransItem = objTrans.GetItemFromLineGuid(objKey.m_szMediaLineKey, objTrans.TransactionPos)
                If objItem Is Nothing = False AndAlso objItem.ErrorCorrected = False Then
                    If objItem.VoucherSystem = eVoucherSystem Then
                        arrItems.Add(objItem)
                    End If
                End If
            Next
        End If
        If m_CollAdjustMentKeys Is Nothing = False AndAlso m_CollAdjustMentKeys.Items Is Nothing = False Then
            For Each objAdjKey As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                Dim objItem As cTransItem = objTrans.GetItemFromLineGuid(objAdjKey.szKey, objTrans.TransactionPos)
                If objItem Is Nothing = False AndAlso objItem.ErrorCorrected = False Then
                    If objItem.VoucherSystem = eVoucherSystem Then
                        arrItems.Add(objItem)
                    End If
                End If
            Next
        End If
        Return arrItems
    End Function

    ''' <summary>
    ''' The parameters take single points before PLU quantity, while the stored string puts quantity
    ''' before points, so callers must pass them by this signature. A GUID that is already present
    ''' is appended again, and GetRedemptionItem then finds only the first copy.
    ''' </summary>
    Public Function AddEmployeeRedemption(ByVal szTransGUID As String, _
                                        ByVal iSinglePointsVal As Integer, _
                                        ByVal iPLUQtyUsed As Integer, _
                                        ByVal dSingleItemVal As Decimal, _
                                        ByVal dPointsRedemptionValue As Decimal, _
                                        ByVal szEmployeeID As String, _
            ByVal lSchemeNo As Long) As cEmployeeRedemption
        Dim objRedem As New cEmployeeRedemption
        objRedem.m_szTransGUID = szTransGUID
        objRedem.m_iSinglePointsVal = iSinglePointsVal
        objRedem.m_iPLUQtyUsed = iPLUQtyUsed
        objRedem.m_dSingleItemVal = dSingleItemVal
        objRedem.m_dPointsRedemptionValue = dPointsRedemptionValue
        objRedem.m_szEmployeeID = szEmployeeID
        objRedem.m_lSchemeID = lSchemeNo
        Dim lArrayPos As Integer
        If m_arrEmployeeRedemptions Is Nothing Then lArrayPos = 0 Else lArrayPos = m_arrEmployeeRedemptions.Length
        ReDim Preserve m_arrEmployeeRedemptions(lArrayPos)
        ' The record is kept only as its encoded string; the returned object is a separate copy of
        ' the same values.
        m_arrEmployeeRedemptions(lArrayPos) = objRedem.StringData
        Return objRedem
    End Function

    Public Property AuthCode() As String
        Get
            If m_szAuthCode Is Nothing Then Return String.Empty
            Return m_szAuthCode
        End Get
        Set(ByVal Value As String)
            m_szAuthCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The type of creditcard reader connected to this line.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReaderType() As cKeyboardWedge.ReaderTypes
        Get
            Return m_eReaderType
        End Get
        Set(ByVal Value As cKeyboardWedge.ReaderTypes)
            m_eReaderType = Value
        End Set
    End Property

    Public Property EmployeePoints() As Integer
        Get
            Return m_iEmployeePoints
        End Get
        Set(ByVal Value As Integer)
            m_iEmployeePoints = Value
        End Set
    End Property

    Public Property ExchRate() As Double
        Get
            Return m_dExchRate
        End Get
        Set(ByVal Value As Double)
            m_dExchRate = Value
        End Set
    End Property


    ''' <summary>
    ''' Unlike the other string getters, this one repairs a Nothing field by writing String.Empty
    ''' back into it.
    ''' </summary>
    Public Property Key() As String
        Get
            If m_szKey Is Nothing Then m_szKey = String.Empty
            Return m_szKey
        End Get
        Set(ByVal Value As String)
            m_szKey = Value
        End Set
    End Property

    ''' <summary>
    ''' The calculated Checksum of this line excludes a card if used and
    ''' the text info
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LastChecksum() As String
        Get
            If m_szLastChecksum Is Nothing Then Return String.Empty
            Return m_szLastChecksum
        End Get
        Set(value As String)
            m_szLastChecksum = value
        End Set
    End Property

    Public Property PepperRefundLineID() As Long
        Get
            Return m_lPepperRefundLineID
        End Get
        Set(ByVal Value As Long)
            m_lPepperRefundLineID = Value
        End Set
    End Property
    ''' <summary>
    ''' Id If Line Has been sent to Pepper
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PepperLineKey() As String
        Get
            ' An empty or Nothing field is filled from Key and stored. After one read the field is
            ' non-empty, so the read-only flag below returns True from then on.
            If m_szPepperLineKey Is Nothing Then
                m_szPepperLineKey = Key
            ElseIf m_szPepperLineKey.Length = 0 Then
                m_szPepperLineKey = Key
            End If
            Return m_szPepperLineKey
        End Get
        Set(ByVal value As String)
            m_szPepperLineKey = value
        End Set
    End Property
    ''' <summary>
    ''' See if this line has been sent to Pepper
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SentToPepper() As Boolean
        Get
            ' True only when the backing field is non-empty, which includes after the getter above
            ' has filled it from Key.
            If m_szPepperLineKey Is Nothing = False AndAlso m_szPepperLineKey.Length > 0 Then Return True
            Return False
        End Get
    End Property

    Public Property PepperReference() As String
        Get
            If m_szPepperReference Is Nothing Then Return String.Empty
            Return m_szPepperReference
        End Get
        Set(ByVal Value As String)
            m_szPepperReference = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored with Tender Line as a Record for which account filter to use for Customer
    ''' Statement
    ''' </summary>
    Public Property CreditLimit() As Double
        Get
            Return m_dCreditLimit
        End Get
        Set(ByVal Value As Double)
            m_dCreditLimit = Value
        End Set
    End Property

    Public Property HotelID() As Long
        Get
            Return m_lHotelID
        End Get
        Set(ByVal Value As Long)
            m_lHotelID = Value
        End Set
    End Property

    Public Property ProfileID() As Integer
        Get
            Return m_iProfileID
        End Get
        Set(ByVal Value As Integer)
            m_iProfileID = Value
        End Set
    End Property

    Public Property ReservationID() As Long
        Get
            Return m_lReservationID
        End Get
        Set(ByVal Value As Long)
            m_lReservationID = Value
        End Set
    End Property
#End Region

#End Region

#Region "Methods"

#Region " Public-Methods "
    ''' <summary>
    ''' Generates a new unique key for this trans item, so this can be used
    ''' as a copy line
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        '
        ' Creates a GUID which is unique and stores it in szKey, and uses its first 8 bytes as the
        ' line key
        '
        Dim objGuid As Guid = Guid.NewGuid
        ' The full GUID text becomes Key. The 64-bit line key below is cut from the same GUID, so
        ' the two stay paired.
        m_szKey = objGuid.ToString
        ' Date and time sold are stamped at construction. SetNewKey does not restamp them.
        SetDateTimeSold(Date.Now)
        Dim arrData() As Byte = objGuid.ToByteArray

        ' Reads bytes 0 to 7 of the GUID byte array in the machine's byte order as a signed Int64,
        ' so the line key can be negative.
        m_lLineKey = BitConverter.ToInt64(arrData, 0)
    End Sub

    Public Sub SetDateTimeSold(ByVal dtDateTime As Date)
        ' Built from numeric parts rather than a culture format, so the output is always
        ' day/month/year with a 24-hour time. For example, day 5 and month 3 give "05/03/"
        ' followed by the unpadded year, and 9:07:03 gives "09:07:03".
        Me.DateSold = dtDateTime.Day.ToString.PadLeft(2, "0"c) & "/" & dtDateTime.Month.ToString.PadLeft(2, "0"c) & "/" & dtDateTime.Year
        Me.TimeSold = dtDateTime.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDateTime.Minute.ToString.PadLeft(2, "0"c) & ":" & dtDateTime.Second.ToString.PadLeft(2, "0"c)
    End Sub

    ''' <summary>
    ''' Gives the line a new identity by regenerating both Key and the line key from one new GUID.
    ''' The sold date and time are left unchanged.
    ''' </summary>
    Public Sub SetNewKey()

        Dim objGuid As Guid = Guid.NewGuid
        m_szKey = objGuid.ToString
        Dim arrData() As Byte = objGuid.ToByteArray

        m_lLineKey = BitConverter.ToInt64(arrData, 0)

        ' The external line key follows the new Key only when it was already set. An empty field
        ' stays empty, so the line still reads as not sent.
        If m_szPepperLineKey Is Nothing = False AndAlso m_szPepperLineKey.Length > 0 Then
            m_szPepperLineKey = Key
        End If
    End Sub

#End Region

#End Region

End Class

''' <summary>
''' MemberSerialization.Fields makes Json.NET write the private fields rather than the properties,
''' and &lt;Serializable&gt; covers runtime serialisation of the same fields.
''' </summary>
<Serializable>
<JsonObject(MemberSerialization.Fields)>
Public Class cRevertBack

    Private m_lTimesTriggerd As Integer
    Private m_lBackToOffset As Long
    Private m_bOnCondimentScreen As Boolean

    Public Property TimesTriggerd() As Integer
        Get
            Return m_lTimesTriggerd
        End Get
        Set(ByVal Value As Integer)
            If m_lTimesTriggerd <> Value Then
                m_lTimesTriggerd = Value
            End If
        End Set
    End Property

    Public Property OnCondimentScreen As Boolean
        Get
            Return m_bOnCondimentScreen
        End Get
        Set(value As Boolean)
            m_bOnCondimentScreen = value
        End Set
    End Property

    Public Property BackToOffset() As Long
        Get
            Return m_lBackToOffset
        End Get
        Set(ByVal Value As Long)
            If m_lBackToOffset <> Value Then
                m_lBackToOffset = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when both the trigger count and the offset are above 0. A count with offset 0, or
    ''' an offset with no triggers, gives False.
    ''' </summary>
    Public ReadOnly Property RevertBack() As Boolean
        Get
            If TimesTriggerd > 0 AndAlso BackToOffset > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Counts only while an offset is set, so BackToOffset must be assigned before IncTimes. With
    ''' offset 0, calls are ignored and RevertBack stays False.
    ''' </summary>
    Public Sub IncTimes()
        If BackToOffset > 0 Then
            TimesTriggerd += 1
        End If
    End Sub

    ''' <summary>
    ''' Clears the count and the offset but leaves OnCondimentScreen as it was.
    ''' </summary>
    Public Sub Reset()
        TimesTriggerd = 0
        BackToOffset = 0
    End Sub

End Class
