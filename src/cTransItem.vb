Option Explicit On

Imports Newtonsoft.Json

<Serializable()>
<JsonObject(MemberSerialization.Fields)>
Partial Public Class cTransItem
    Implements IComparer, ICloneable

    ''' <summary>
    ''' Json.NET is set to MemberSerialization.Fields, so it writes these private fields under their
    ''' own names rather than the public properties. Renaming or retyping a field changes the JSON,
    ''' and data saved earlier no longer maps back onto it. &lt;Serializable()&gt; likewise ties
    ''' binary serialization to this set of fields.
    ''' </summary>
    Private m_iQty As Integer
    Private m_iLastSentKitchenBrainQty As Integer
    Private m_szPepperRewardID As String
    Private m_szEmployeeRewardID As String
    Private m_dValueSentToYOYO As Double
    Private m_lTaxNo As Long
    Private m_lSeatingArea As Long
    Private m_bWantNotifications As Boolean
    Private m_dStockQty As Double
    Private m_bPrintGroupModified As Boolean
    Private m_bIgnoreQtyForReports As Boolean
    Private m_bAdHocCondiment As Boolean
    Private m_iTempAdjustQty As Integer
    Private m_szSecondaryDesc As String
    Private m_szReceiptDescription As String
    Private m_dValue As Double
    Private m_dPreAuthIncrement As Decimal
    Private m_dSetMenuAdjustments As Decimal
    Private m_dCondimentValue As Double
    Private m_dCompValue As Decimal
    Private m_dSetMenuDeductionValueForCondiment As Decimal
    Private m_szCompResonDesc As String
    Private m_dBonusPoints As Decimal
    Private m_dMediaBaseValue As Double  ' Used for tendering subitems so that we don't always assume they have the same currency
    Private m_arrEmployeeRedemptions As String()
    Private m_iEmployeePoints As Integer
    Private m_eReaderType As cKeyboardWedge.ReaderTypes
    Private m_szAuthCode As String
    Private m_dExchRate As Double

    Private m_eType As eLineTypes
    Private m_eAddSource As eAddSource
    Private m_eVerifyResult As eVerifyResult
    Private m_eVerifyMethod As eVerifyMethod
    Private m_lPreSalesDetID As Long    ' ID of any sales detail this item might have added to a Pre-sales extract
    Private m_dSubTotalAtTime As Double ' Subtotal of transaction when this item was added
    Private m_bCompulsoryCovers As Boolean
    Private m_bNoLoyaltyPointsOnItem As Boolean ' True if the loyalty points for the attached media should only be given once for this transaction
    '                                           in response to a spend threshold.
    Private m_bCommitToSalesTotalsAtFinal As Boolean
    Private m_szPepperLineKey As String  ' The string that refers to this line to the Pepper Device

    ' PepperBuzz specific
    Private m_lPepperRefundLineID As Long

    Private m_szLastChecksum As String      ' Checksum passed back on the last reply

    Private m_szPepperReference As String
    Private m_szPassCode As String
    Private m_szPassPhrase As String
    Private m_lOffset As Long
    Private m_lCustomerNo As Long

    Private m_eErrorCorrectType As eCorrectionType
    Private m_bIsRecalled As Boolean
    Private m_bCorrectedBeforeRecall As Boolean

    Private m_eItemSplitType As eItemSplitType

    ' PlayLink
    Private m_iPlayLinkGroup As Integer          ' Group for one booking (actually an Offset into the Items Array in the Booking record)
    Private m_lPlayLinkBookingRef As Long      ' Reference number for a Booking

    Private m_bKroyPrinted As Boolean


    'Pass Control
    Private m_lSalesGroup As Integer ' Temporary store for Security Clearance - Used by PPV
    Private m_bManualCardEntry As Boolean ' used by Email Integration (so when the card is slid it goes into the Manual Card Entry dialog)

    Private m_iReceiptCopies As Integer ' Used by Pass Control - Multiple Bar Tabs (Special Prices) bill print

    Private m_dChangeValue As Double

    Private m_lMajorGroup As Integer

    Private m_bDrawerFired As Boolean
    Private m_bPrePay As Boolean ' Prepay item, used by UK and USA (not Brazil). Immediate takings, allow post pay as well
    ' e.g. sell some tokens for gaming. Get money now
    Private m_iOpensDrawer As Integer 'Opens Drawer Flag Set in plu Definition

    ' FishBowl
    Private m_lLongData1 As Long   ' Used for various things, FishBowl discount.
    Private m_lFishBowlPromoID As Long   ' 0, or GUID for 'FishBowl' promotion scheme
    Private m_lFishBowlDiscountID As Long   ' 0, or GUID for a 'FishBowl' discount
    Private m_szFishBowlRedeptionID As String
    Private m_iIntData1 As Integer ' Used for holding PillarBox Flags

    ' End Fishbowl.
    Private m_szUserID As String
    Private m_szWalletId As String
    Private m_szTabID As String ' Tab Id Selected by the user
    Private m_szStringData1 As String
    Private m_szStringData2 As String
    Private m_objFiscalDocRef As cDocumentReference

    Private m_szPointsDescrition As String
    Private m_szValueDescription As String

    Private m_szEmployeeSpendLimits As String ' Used to process employee spend limits

    Private m_bDirectDiscount As Boolean ' Used when adding a discount directly rather than as an array which then needs to be setup
    '                       by running the logic in ProcessCreditPermits()

    Private m_szPrintText2 As String
    Private m_szPrintText1 As String
    Private m_bWebSalesItem As Boolean
    Private m_dOutStandingAmount As Double
    Private m_szTransactionRef As String
    Private m_szOtherCurrencyCode As String
    Private m_szEFTToken As String

    Private m_iLoyaltyBonusPoints As Integer
    Private m_dLoyaltyPointValue As Double
    Private m_iLoyaltyMinRedemption As Integer
    Private m_dDecimalData1 As Decimal
    Private m_iPrimaryGroup As Integer
    Private m_iQSRCourseNo As Integer

    ' Simphony
    Private m_lKVDocSeqNo As Long
    Private m_lKVDocID As Long
    Private m_iQSRItemType As Integer
    Private m_iQSRCheckNo As Integer

    Private m_iCIDNumber As Integer

    Private m_lMediaRestriction As Long ' This is the media code to use when reversing a correction

    Private m_dItemPrice As Double

    Private m_eRefundType As eRefundType
    Private m_lClerkIDSoldItem As Long
    Private m_lPickUpFromClerk As Long

    Private m_bCorrectedInPayment As Boolean

    Private m_lClerkCorrectedItem As Long
    Private m_lClerkCompedItem As Long

    Private m_lClerkCompedOverrideItem As Long

    Private m_dCookingTimeMins As Double

    Private m_iSoldAtECR As Integer
    Private m_iPickupFromECR As Integer
    Private m_iEcrCorrectedItem As Integer
    Private m_dCoversFactor As Double

    Private m_iEcrLocationSoldAt As Integer

    Private m_DateSold As String
    Private m_TimeSold As String
    Private m_szPickUpFromTime As String
    Private m_TimeCorrected As String
    Private m_TimeComped As String
    Private m_BusDateSold As String
    Private m_szPickUpFromBusDate As String
    Private m_BusDateCorrected As String

    Private m_lPriceLevel As Long
    Private m_lSecurityOverrideClerkID As Long     ' Not used for Cash Tendered.
    Private m_bManualMessage As Boolean ' the price cannot be over-ridden

    ' Tax calculation data
    Private m_dTaxTotalAddOn As Double
    Private m_dTaxTotalNonAddOn As Double
    Private b_useRecalValues As Boolean
    ' Service Charge
    Private m_lItemFlag1 As Long

    Private m_dKPSendQty As Integer
    Private m_bSentToKPKV As Boolean
    Private m_iQSRItemNumber As Integer
    Private m_iQSRParentItemNumber As Integer

    Private m_dKvSendQty As Integer

    Private m_iQtyMultiplyer As Integer

    Private m_bCondimentsGrouped As Boolean

    ' Cash Back Media
    Private m_bCashBackMedia As Boolean  ' True is this item is not to be used when calculating the items paid, but is still to be added to the transaction

    ' Seat Numbers.
    Private m_iSeatNo As Integer
    Private m_bAutoTriggerLine As Boolean
    ''' <summary>
    ''' XMLString writes this line's LineKey as MainPluKey, or 0 when it is Nothing.
    ''' </summary>
    Private m_objMainPluForCondiment As cTransItem

    Private m_iPrintGroup As Integer
    Private m_lPrinterGroupKVLineNo As Long
    Private m_lOriginalLineNum As Long ' So we can track how many Kitchen Printers a line was sent to, and therefore correct the right one.

    Private m_lLoyaltyTransID As Long 'This number increments each transaction, quickly searchable for Receipt reprint
    Private m_bItemHeld As Boolean 'Used to hold items in transaction to pay at a later date.
    Private m_szCashLessTransGUID As String

    Private m_bSoldAsCondiment As Boolean

    Private m_lCompCode As Integer

    Private m_iTaxCode As Integer

    Private m_bStored As Boolean
    Private m_bDontShowOnReceiptIfZeroValue As Boolean

    ''' <summary>
    ''' Stays Nothing until AssignBasket is first called, and holds boxed Integers with no repeats.
    ''' </summary>
    Private m_arrBelongsToBasket As System.Collections.ArrayList ' List of Set Menu Baskets that this item belongs to.

    Private m_lCountDownGroup As Long

    Private m_bSalesRecorded As Boolean

    Private m_dStockModifier As Double

    Private m_szPluPrefix As String ' Several prefixes creates the pluNo, especially after major and primnary groups are added

    Private m_iModifierNo As Integer
    Private m_bHiddenOnJournal As Boolean
    Private m_bHiddenOnReceipt As Boolean

    Private m_eSortOrder As eSortOrder

    'International Currency
    Private m_szOrderID As String
    Private m_lBrandId As Long
    Private m_szPepperLocationID As String
    Private m_szPhoto As String

    Private m_szCheckedInName As String


    Private m_lRefundReason As Long
    Private m_lErrorCorrectReason As Long

    'Error Correction 
    Private m_bAddToSubTotal As Boolean
    'Item should be taxed at zero rate.
    Private m_bZeroTaxItem As Boolean
    'This item has condiments or not
    Private m_bThisItemHasCondiments As Boolean

    Private m_szTrackStoreGUID As String

    Private m_bPriceWasOverride As Boolean

    Private m_bIsServiceCharge As Boolean
    ' Used in combination with m_bIsServiceCharge.
    Private m_bDontRecalcAdjustmentAtSubTotal As Boolean

    Private m_dLastTopUpValue As Double

    Private m_eCreditType As eCreditType
    Private m_iDRSValue As Integer ' Deposit Return System
    Private m_dDRSRate As Decimal

    Private m_iPendingCallBack As Integer ' Used to track when the info for a master item has been requested

    Private m_eAdjustmentRewardType As enumAdjustmentRewardType
    Private m_eLineSaleType As eLineSaleType
    Private m_eLineSalesMode As eLineSalesMode

    Private m_bSoldFrom_GroupsKeyboard As Boolean
    Private m_lSoldFrom_KeyboardNo As Long
    Private m_iSoldFrom_KeyboardPageNo As Integer
    Private m_lSoldFrom_QuickServiceKeyboardNo As Long

    Private m_iTicketsToPrint As Integer
    Private m_iTicketsPrinted As Integer

    Private m_iLastPassControlSendQty As Integer
    Private m_eComoSource As eComoIdentifier

    Private m_szGivexExpireDate As String

    Private m_eApiStatus As eApiStatus

    Private m_eCardTypeUsed As eCardType
    Private m_szEFTCardScheme As String

    Private m_lClerkManagerOverride As Long

    Private m_dOpeningBalance As Double
    Private m_dCardBalance As Double
    Private m_bMultiUseDiscount As Boolean
    Private m_iCardPointsUsed As Integer
    Private m_iCardPointsGained As Integer
    Private m_szGivexAddPointsReplyString As String
    Private m_dCardCashUsed As Double
    Private m_dCardCashGained As Double
    Private m_bExtraReceiptNeeded As Boolean
    Private m_bNotToBeUsedWithOtherAdjustments As Boolean
    Private m_bSubTotalAppliedAdjustment As Boolean
    Private m_bFormatValueAsLong As Boolean
    Private m_bSubtotalPerformed As Boolean

    Private m_bValueColoumHidden As Boolean
    Private m_bCoversAppliedAdjustment As Boolean
    Private m_bQuantityColoumHidden As Boolean

    ''' <summary>
    ''' Nothing until the first reward is added or set. AddLoyaltyReward grows it one slot at a
    ''' time, and GetLoyaltyRewards hands out this same array.
    ''' </summary>
    Private m_arrRewards As cTransactionItems.cLoyaltyInfo.cCounterResult()
    Private m_iCondimentListPositionUsed As Integer
    Private m_dOnePointWorth As Double

    Private m_bNewMember As Boolean

    'Need to register what tier we were when we started this transaction - fixes resign/early re-sign problem.
    Private m_lSchemeNoUsed As Long
    Private m_bOffLineSchemeType As Boolean
    Private m_szEmailAddress As String

    Private m_bOffLine As Boolean

    Private m_lLineKey As Long  ' Like offset, but won't change once it is added to a transaction
    Private m_lParentLineKey As Long

    Private m_szLinkedReference As String
    Private m_bEmployeeMedia As Boolean
    Private m_szEmployeeCardNoUsed As String

    Private m_szRoomNo As String
    Private m_szRoomFolioID As String
    Private m_iRoomsPersonID As Integer
    Private m_iRoomsEventModuleID As Integer
    Private m_szRoomsAreaID As String
    Private m_iRoomsExtraPrinter As Integer
    Private m_szRoomsSiteID As String
    Private m_szRoomDesc As String
    Private m_lRoomSiteIdOffset As Long

    Private m_szBookingRef As String

    Private m_eTrackType As cTransaction.eTrackType
    Private m_lTrackOffset As Long
    Private m_bJournalWritten As Boolean

    'Consolidate Condiments Printer on Receipt.
    Private m_bConsolidateCondimentItemsOnReceipt As Boolean

    'These properties show on the Reports when unrecorded cards or other media has been played.
    Private m_dtCardExpireDate As DateTime
    Private m_dtCardIssuedDate As DateTime
    Private m_bCardEnabled As Boolean

    Private m_lTaxGroupNo As Long
    Private m_bUpdated As Boolean
    Private m_bDoesNotEffectQty As Boolean
    Private m_iTransPos As Integer
    Private m_dtLastBillPrintTime As DateTime

    Private m_iChargeMins As Integer
    Private m_szVoucherCodeUsed As String
    Private m_szPayAtTableRef As String

    'Don't need Voucher system no.  It is saved an pulled down as a property of the Voucher Code.
    Private m_bVoucherBurned As Boolean


    'Voucher system property. Needs to be set for redemptions. 
    Private m_iVoucherSystem As Integer
    Private m_bCorrectionPrinted As Boolean

    Private m_bNeedRedemption As Boolean
    Private m_bAdjustmentTestItem As Boolean

    ' This propperty is to be used when the redemption should occur only for an approved transaction. For example, spend condiments.
    ' If the transaction gets voided the condiments should be submitted for redemption as refunds.
    Private m_bRedeemVoucherAtEnd As Boolean

    ' Needed to to find out when a compulsory receipt should be printed.
    Private m_bCompulsoryReceipt As Boolean

    Private m_dCreditLimit As Double

    ' Cashless
    Private m_lHotelID As Long
    Private m_lReservationID As Long
    Private m_iProfileID As Integer
    Private m_szPluSuffix As String


    'NeonPlaytech
    Private m_dNeonPlaytechCashBalance As Double
    Private m_dNeonPlaytechCompBalance As Double
    Private m_dNeonPlaytechFreeplayBalance As Double
    Private m_dNeonPlaytechLoyaltyBalance As Double
    Private m_bNeonPlaytechHideBalance As Boolean
    Private m_dNeonPlaytechLoyaltyAvailable As Double
    Private m_szMembershipType As String
    Private m_szNeonPlaytechTierName As String



    Public Function HasUserId(ByVal szUserId As String) As Boolean
        ' An empty szUserId matches every line, so a caller filtering by user gets all lines when
        ' no user is given. A Nothing szUserId throws here rather than matching. The compare
        ' against UserID is case-sensitive.
        If szUserId.Length > 0 Then
            If UserID = szUserId Then Return True
        Else
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Exact, case-sensitive match on ID, and the first hit wins. Returns Nothing when no rewards
    ''' are held or none match.
    ''' </summary>
    Public Function GetPepperRewardRec(szRewardID As String) As cTransactionItems.cLoyaltyInfo.cCounterResult
        If m_arrRewards IsNot Nothing Then
            For Each reward As cTransactionItems.cLoyaltyInfo.cCounterResult In m_arrRewards
                If reward.ID = szRewardID Then
                    Return reward
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the stored array itself, not a copy, so element changes made by the caller reach
    ''' this line. It is Nothing until a reward is added or set.
    ''' </summary>
    Public Function GetLoyaltyRewards() As cTransactionItems.cLoyaltyInfo.cCounterResult()
        Return m_arrRewards
    End Function
    ''' <summary>
    ''' Keeps the caller's array as it is. Passing Nothing clears the rewards, and the next
    ''' AddLoyaltyReward then starts again from a single slot.
    ''' </summary>
    Public Sub SetLoyaltyRewards(ByVal arrRewards As cTransactionItems.cLoyaltyInfo.cCounterResult())
        m_arrRewards = arrRewards
    End Sub
    ''' <summary>
    ''' Same search as GetPepperRewardRec, but case-insensitive through ToLower, and empty slots in
    ''' the array are skipped. szID must not be Nothing, since it is lowered for every reward
    ''' compared.
    ''' </summary>
    Public Function GetLoyaltyRewardFromID(szID As String) As cTransactionItems.cLoyaltyInfo.cCounterResult
        If m_arrRewards IsNot Nothing AndAlso m_arrRewards.Length > 0 Then
            For Each reward As cTransactionItems.cLoyaltyInfo.cCounterResult In m_arrRewards
                If reward IsNot Nothing AndAlso reward.ID.ToLower = szID.ToLower Then
                    Return reward
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Always appends. An ID already present is not replaced, so a repeated ID leaves two records
    ''' and the lookups return the earlier one. The returned object is the one stored, so changes
    ''' the caller makes to it show up on this line.
    ''' </summary>
    Public Function AddLoyaltyReward(lAdjustMentNo As Long, dtFrom As DateTime, dtTo As DateTime, lQtyUsed As Long, dValueUsed As Double, eDateType As cTransactionItems.cLoyaltyInfo.eDateTypes, szID As String, iMaxQtyAllowed As Integer, dMaxValueAllowed As Double, szRewardType As String, szDescription As String, lCost As Long, bAutoApply As Boolean) As cTransactionItems.cLoyaltyInfo.cCounterResult
        Dim objReward As New cTransactionItems.cLoyaltyInfo.cCounterResult
        With objReward
            .m_lAdjustMentNo = lAdjustMentNo
            .m_dtDateFrom = dtFrom
            .m_dtDateTo = dtTo
            .m_lQtyUsed = lQtyUsed
            .m_dValueUsed = dValueUsed
            .m_eNumDateTypes = eDateType
            .ID = szID
            .m_lQtyAllowed = iMaxQtyAllowed
            .m_dValueAllowed = dMaxValueAllowed
            .RewardType = szRewardType
            .Description = szDescription
            .m_lCost = lCost
            .m_bAutoApply = bAutoApply
        End With
        Dim lArraySize As Integer
        If m_arrRewards Is Nothing Then
            lArraySize = 0
        Else
            lArraySize = m_arrRewards.Length
        End If
        ' ReDim Preserve takes an upper bound, so this grows the array by exactly one slot. With
        ' two rewards held, lArraySize is 2, the array becomes indexes 0 to 2, and the new reward
        ' lands at index 2. The whole array is copied on every call.
        ReDim Preserve m_arrRewards(lArraySize)
        m_arrRewards(lArraySize) = objReward
        Return objReward
    End Function

    Public Property ChargeMinutes() As Integer
        Get
            Return m_iChargeMins
        End Get
        Set(ByVal Value As Integer)
            m_iChargeMins = Value
        End Set
    End Property

    Public Property LastBillPrintTime() As DateTime
        Get
            Return m_dtLastBillPrintTime
        End Get
        Set(ByVal Value As DateTime)
            m_dtLastBillPrintTime = Value
        End Set
    End Property

    Public Property SoldFrom_GroupsKeyboard() As Boolean
        Get
            Return m_bSoldFrom_GroupsKeyboard
        End Get
        Set(ByVal Value As Boolean)
            m_bSoldFrom_GroupsKeyboard = Value
        End Set
    End Property

    Public Property SoldFrom_KeyboardNo() As Long
        Get
            Return m_lSoldFrom_KeyboardNo
        End Get
        Set(ByVal Value As Long)
            m_lSoldFrom_KeyboardNo = Value
        End Set
    End Property

    Public Property SoldFrom_KeyboardPageNo() As Integer
        Get
            Return m_iSoldFrom_KeyboardPageNo
        End Get
        Set(ByVal Value As Integer)
            m_iSoldFrom_KeyboardPageNo = Value
        End Set
    End Property

    Public Property SoldFrom_QuickServiceKeyboardNo() As Long
        Get
            Return m_lSoldFrom_QuickServiceKeyboardNo
        End Get
        Set(ByVal Value As Long)
            m_lSoldFrom_QuickServiceKeyboardNo = Value
        End Set
    End Property

    Public Property QSRItemNumber() As Integer
        Get
            Return m_iQSRItemNumber
        End Get
        Set(ByVal Value As Integer)
            m_iQSRItemNumber = Value
        End Set
    End Property
    Public Property QSRParentItemNumber() As Integer
        Get
            Return m_iQSRParentItemNumber
        End Get
        Set(ByVal Value As Integer)
            m_iQSRParentItemNumber = Value
        End Set
    End Property

    Public Sub AssignBasket(iBasketNo As Integer)
        ' The list is created on first use. An item never assigned to a basket keeps Nothing, and
        ' UsesBasket returns False for it.
        If m_arrBelongsToBasket Is Nothing Then m_arrBelongsToBasket = New System.Collections.ArrayList
        ' Duplicates are ignored. ArrayList.Contains compares the boxed Integers by value, so
        ' adding the same basket number twice keeps one entry.
        If (m_arrBelongsToBasket.Contains(iBasketNo) = False) Then
            m_arrBelongsToBasket.Add(iBasketNo)
        End If
    End Sub

    ''' <summary>
    ''' False both when the list was never created and when the basket number is absent.
    ''' </summary>
    Public Function UsesBasket(iBasketNo As Integer) As Boolean
        If Not m_arrBelongsToBasket Is Nothing AndAlso m_arrBelongsToBasket.Contains(iBasketNo) Then Return True
        Return False
    End Function

    Public Function RenvaDexReplyString(szTransGUID As String) As String
        ' Seven fields, each followed by Chr(31) including the last, so the reply always ends with
        ' a separator. CStr gives the enum's number for LineType and formats TotalValue with the
        ' current culture's decimal separator. A Nothing description becomes an empty field
        ' because + treats a Nothing string as empty.
        Return (szTransGUID + Chr(31) + CStr(m_lLineKey) + Chr(31) + CStr(LineType) + Chr(31) + CStr(m_iQty) + Chr(31) + m_szDescription + Chr(31) + CStr(TotalValue) + Chr(31) + CStr(Offset) + Chr(31))
    End Function

    ' grab all the adjustments with a value
    Public Function CreateFlyPayJSON(szLF As String) As String
        ' szLF is placed after each opening brace and each field. Passing "" gives the whole item
        ' on one line.
        Dim szTemp As New System.Text.StringBuilder("")
        Dim objItem As cAdjustmentTotal
        szTemp.Append("{" + szLF)
        ' Offset serves as the item ID. Numbers go through CStr, so their text follows the current
        ' culture.
        szTemp.Append("""itemId"": " + CStr(Offset) + "," + szLF)
        szTemp.Append("""quantity"": " + CStr(Quantity) + "," + szLF)
        szTemp.Append("""price"": " + CStr(ItemPrice) + szLF)
        Dim arrListDiscounts As New System.Collections.ArrayList
        ' Only live, non-zero adjustments that are not service charges are sent as discounts.
        ' Corrected adjustments and service charges are left out of the payment request. The
        ' collection is enumerated without a check, so it must exist before this is called.
        For Each objItem In m_CollAdjustMentKeys.Items
            If objItem.bCorrected = False Then
                If objItem.dValue <> 0 Then
                    If objItem.bServiceCharge = False Then
                        arrListDiscounts.Add(objItem)
                    End If
                End If
            End If
        Next
        ' When nothing qualifies, the "discounts" key is left out entirely rather than sent as an
        ' empty array, and price is the last field. Otherwise the comma after price opens it.
        If arrListDiscounts.Count > 0 Then
            szTemp.Append(",""discounts"": [" + szLF)
            For iIndex As Integer = 0 To arrListDiscounts.Count - 1
                objItem = arrListDiscounts.Item(iIndex)
                szTemp.Append("{" + szLF)
                szTemp.Append("""discountId"": " + CStr(objItem.lAdjustMentNo) + "," + szLF)
                szTemp.Append("""adjustment"": " + CStr(objItem.dValue) + szLF)
                szTemp.Append("}")
                ' A comma goes between discount objects but not after the last one.
                If iIndex <> (arrListDiscounts.Count - 1) Then
                    szTemp.Append(",")
                End If
                szTemp.Append(szLF)
            Next
            szTemp.Append("]")
        End If
        szTemp.Append("}")
        Return szTemp.ToString
    End Function

    Public Function XMLString(ByVal szLF As String, ByVal dDiscTotal As Double, ByVal dTaxTotal As Double) As String
        Dim szTemp2 As New System.Text.StringBuilder("")
        ' One cClerk is created per call and used only for cache lookups of clerk names.
        Dim objClerk As New cClerk
        Dim objClerkRec As cClerkRec
        Dim eMediaType As cMediaRec.eNumMediaTypes

        szTemp2.Append("  <Item>" + szLF)
        szTemp2.Append("    <ItemKey>" + CStr(LineKey) + "</ItemKey>" + szLF)
        szTemp2.Append("    <LinkedItemKey>" + CStr(LinkedLineKey) + "</LinkedItemKey>" + szLF)
        szTemp2.Append("    <Timestamp>" + cUtilities.XMLTimeStamp(Me.DateTimeSold, True) + "</Timestamp>" + szLF)
        szTemp2.Append("    <Type>" + CStr(LineType) + "</Type>" + szLF)
        szTemp2.Append("    <Offset>" + CStr(Offset) + "</Offset>" + szLF)

        szTemp2.Append("    <Description>" + Me.XMLFriendlyDescription + "</Description>" + szLF)

        szTemp2.Append("    <CorrectStatus>" + CStr(CorrectedStatus) + "</CorrectStatus>" + szLF)
        szTemp2.Append("    <SeatingArea>" + CStr(SeatingArea) + "</SeatingArea>" + szLF)

        ' The correcting clerk is written only for a corrected line with a clerk ID above zero.
        ' The name element is added only when that clerk is found in the cache, so readers must
        ' treat it as optional.
        If CorrectedStatus <> cTransItem.eCorrectionType.eNotCorrected AndAlso ClerkCorrectedItem > 0 Then
            szTemp2.Append("    <ClerkIDCorrectedItem>" + CStr(ClerkCorrectedItem) + "</ClerkIDCorrectedItem>" + szLF)
            objClerkRec = objClerk.FindCache(ClerkCorrectedItem)
            If Not objClerkRec Is Nothing Then szTemp2.Append("    <ClerkNameCorrectedItem>" + System.Security.SecurityElement.Escape(objClerkRec.Description) + "</ClerkNameCorrectedItem>" + szLF)
        End If

        szTemp2.Append("    <Qty>" + CStr(Quantity) + "</Qty>" + szLF)
        szTemp2.Append("    <StockQty>" + CStr(StockQuantity) + "</StockQty>" + szLF)
        ' Weight appears only for a non-zero weight. With no weight the element is absent, not
        ' written as zero.
        If PluWeight <> 0 Then szTemp2.Append("    <Weight>" + CStr(PluWeight) + "</Weight>" + szLF)
        szTemp2.Append("    <Modifier>" + CStr(ModifierNo) + "</Modifier>" + szLF)
        szTemp2.Append("    <PriceLevel>" + CStr(PriceLevel) + "</PriceLevel>" + szLF)

        ' A line with no main PLU writes 0, so the element is always present.
        If Not MainPlu Is Nothing Then
            szTemp2.Append("    <MainPluKey>" + CStr(MainPlu.LineKey) + "</MainPluKey>" + szLF)
        Else
            szTemp2.Append("    <MainPluKey>0</MainPluKey>" + szLF)
        End If
        szTemp2.Append("    <ClerkID>" + CStr(ClerkSoldItem) + "</ClerkID>" + szLF)
        ' Same rule for the selling clerk: the ID is always written, but the name appears only for
        ' an ID above zero that the cache knows.
        If ClerkSoldItem > 0 Then
            objClerkRec = objClerk.FindCache(ClerkSoldItem)
            If Not objClerkRec Is Nothing Then szTemp2.Append("    <ClerkName>" + System.Security.SecurityElement.Escape(objClerkRec.Description) + "</ClerkName>" + szLF)
        End If
        ' The voucher system is written only together with a voucher code, never on its own.
        If VoucherCodeUsed.Length > 0 Then
            szTemp2.Append("    <VoucherCodeUsed>" + VoucherCodeUsed + "</VoucherCodeUsed>" + szLF)
            szTemp2.Append("    <VoucherSystem>" + CStr(VoucherSystem) + "</VoucherSystem>" + szLF)
        End If
        If CardNoUsed.Length > 0 Then szTemp2.Append("    <CardNoUsed>" + CardNoUsed + "</CardNoUsed>" + szLF)
        If CardNoHash.Length > 0 Then szTemp2.Append("    <CardNoHash>" + CardNoHash + "</CardNoHash>" + szLF)
        szTemp2.Append("    <PrintGroup>" + CStr(PrinterGroup) + "</PrintGroup>" + szLF)
        szTemp2.Append("    <SalesGroup>" + CStr(SalesGroup) + "</SalesGroup>" + szLF)
        szTemp2.Append("    <MajorGroup>" + CStr(MajorGroup) + "</MajorGroup>" + szLF)
        szTemp2.Append("    <PrimaryGroup>" + CStr(PrimaryGroup) + "</PrimaryGroup>" + szLF)
        szTemp2.Append("    <Price>" + FormatVal("", ItemPrice) + "</Price>" + szLF)

        szTemp2.Append("    <TotalValue>" + FormatVal("", TotalValue) + "</TotalValue>" + szLF)

        ' Both totals come from the caller and are written only when non-zero.
        If dDiscTotal <> 0 Then szTemp2.Append("    <Adjustment>" + FormatVal("", dDiscTotal) + "</Adjustment>" + szLF)
        If dTaxTotal <> 0 Then szTemp2.Append("    <Tax>" + FormatVal("", dTaxTotal) + "</Tax>" + szLF)

        ' Add the Payment details
        If LineType = eLineTypes.eMedia Then
            Try
                ' On a media line SalesGroup carries the media type number. If the conversion
                ' throws, the line is reported as CASH.
                eMediaType = CType(SalesGroup, cMediaRec.eNumMediaTypes)
            Catch ex As Exception
                eMediaType = cMediaRec.eNumMediaTypes.CASH
            End Try

            ' CStr writes the enum's number, not its name.
            szTemp2.Append("    <PaymentType>" + CStr(eMediaType) + "</PaymentType>" + szLF)

            ' Only EFT media add card details. CardNoUsed can then appear twice, once as
            ' CardNoUsed above and again as CardNo here.
            If eMediaType = cMediaRec.eNumMediaTypes.EFT Then
                ' Add the Credit Card Details
                If AuthCode.Length > 0 Then szTemp2.Append("    <AuthCode>" + AuthCode + "</AuthCode>" + szLF)
                If CardNoUsed.Length > 0 Then szTemp2.Append("    <CardNo>" + CardNoUsed + "</CardNo>" + szLF)
            End If
        End If

        szTemp2.Append("  </Item>" + szLF)
        Return szTemp2.ToString

    End Function

End Class
