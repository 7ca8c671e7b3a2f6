' Holds the settings of one adjustment (a discount or surcharge rule) and loads them from a data
' row, with a date-window check on top. There are two loaders: InitFromSqlCeResultSet reads
' columns by position and InitFromDatabase reads them by name. Both fill the same fields and use
' cRecordset.ConvertDecimalToFlag to unpack the packed flag columns into separate Booleans. Public
' fields can be written by any caller. Private fields change only through the loaders and are
' exposed through read-only properties. Description, ReceiptDescription and ValidationCode hide
' Nothing from callers, DatesOK tests a business date against the run window, and Clone gives a
' memberwise copy.
Imports System.Data.SqlServerCe

''' <summary>
''' Every field is a value type, an enum or a String, so the memberwise copy made by Clone shares no
''' mutable state with the original.
''' </summary>
<System.Serializable()> Public Class cAdjustmentsItem
    Implements System.ICloneable

    ''' <summary>
    ''' Also used by Description to build the fallback name "Adjustment " followed by this number
    ''' when no usable text is set.
    ''' </summary>
    Public m_lAdjustMentNo As Long ' primary key

    ''' <summary>
    ''' Stays Nothing until a loader or the Description setter assigns it; Description treats
    ''' Nothing and an empty string the same way.
    ''' </summary>
    Private m_Description As String = Nothing
    Public Enum eAutoApplyMethod
        eAutoApplyNone = 0 ' this is a manual Discount
        eAutoApply = 1
        eApplyAtSubtotal = 2
        eApplyAtCoversEntry = 3
    End Enum
    ''' <summary>
    ''' The loaders assign the stored integer straight into this enum without a range check, so a
    ''' value outside 0 to 3 is kept as read.
    ''' </summary>
    Public m_ApplyMethod As eAutoApplyMethod ' 0= none, 1=automatic application, 2=apply at subtotal, 3 = apply at Covers Entry
    Public m_bOnlyOncePerSale As Boolean ' don't apply twice
    Public m_bOnlyOncePerCard As Boolean ' if True only allow Once Per Card


    ''' <summary>
    ''' Set only by the two loaders; there is no public setter.
    ''' </summary>
    Private m_lLoyaltyScheme As Long
    Public ReadOnly Property LoyaltyScheme() As Long
        Get
            Return m_lLoyaltyScheme
        End Get
    End Property

    Public m_bServiceCharge As Boolean
    Public Enum eDiscountUsingType
        eRequirementLevel = 0
        eAdjustmentLevel = 1
    End Enum
    Public m_eDiscountUsing As eDiscountUsingType
    Public Enum eRoundMethod
        eRoundDown = 0
        eRoundup = 1
        eRound54 = 2
        eRound10or5 = 3
    End Enum
    Public m_eRoundMethod As eRoundMethod

    ''' <summary>
    ''' IsFixedValueAdjustment decides its result from this value alone.
    ''' </summary>
    Public m_RewardMethod As cAdjustmentWatchesItem.enumRewardMethod
    Public m_RewardValue As Double
    Public m_RewardMinValue As Double
    Public m_RewardMaxValue As Double

    Public m_lPriority As Integer ' 1= highest
    Public m_bUseDates As Boolean
    ''' <summary>
    ''' Only the date parts of m_dtRunFrom and m_dtRunTo are compared in DatesOK, and they are
    ''' ignored entirely unless m_bUseDates is True.
    ''' </summary>
    Public m_dtRunFrom As Date 'run from inclusive
    Public m_dtRunTo As Date ' run to inclusive

    Public m_bOpenDiscEntered As Boolean
    Public m_bOpenDiscValueEntered As Double
    Public m_bExtraReceipt As Boolean ' print any printer 2 receipt then print an additional 2 copies of printer2 (DISCOUNT COPY , DISCOUNT COPY)
    Public m_bDontRecalcAtSubTotal As Boolean
    Public m_bPrintBold As Boolean
    Public m_bPrintDBLHeight As Boolean
    Public m_bIncludeDiscountPercInDesciption As Boolean
    Public m_bDiscountMostExpensiveItemsFirst As Boolean
    Public m_lRoomChargeCode As Long
    Private m_bPromptForReason As Boolean
    Public ReadOnly Property PromptForReason() As Boolean
        Get
            Return m_bPromptForReason
        End Get
    End Property
    Public m_lLinkedAdjustment As Long
    Public m_bNotToBeUsedWithOtherAdjustments As Boolean
    Public m_eApplysToTrack As cTransaction.eTrackType

    Public m_iMinCovers As Integer
    Public m_iMaxCovers As Integer
    Public m_bRemoveLowerPriorityAdjustments As Boolean
    Public m_bNoQtyLessThan2 As Boolean
    Public m_bRemoveHigherPriorityAdjustments As Boolean
    Public m_bRemoveAdjustmentsinOtherSchemes As Boolean
    Public m_bOnlyOncePerItem As Boolean
    Public m_lReasonCode As Long
    Public m_bOnlyAvailableAfterLoyaltySwipe As Boolean
    ''' <summary>
    ''' True when either remove flag is set; for example, Higher False and Lower True gives True,
    ''' and both False gives False.
    ''' </summary>
    Public ReadOnly Property RemoveDifferentPriorityAdjustments() As Boolean
        Get
            If m_bRemoveHigherPriorityAdjustments = True Then
                Return True
            End If
            If m_bRemoveLowerPriorityAdjustments = True Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' These private settings start as Nothing or False and are replaced only when a loader runs.
    ''' </summary>
    Private m_szValidationCode As String = Nothing
    Private m_szReceiptDescription As String = Nothing
    Public m_bRewardValueIsSubTotalIfGreaterThanSubTotal As Boolean = False
    Public m_bOnlyDiscountNonDiscountedItems As Boolean = False
    Public m_bDontDiscountZeroValueItems As Boolean = False
    Private m_bIgnoreInTaxCalculations As Boolean = False
    Private m_bDontIncludeOtherDiscountValues As Boolean = False

    ''' <summary>
    ''' Both bounds default to 0 and are exposed through MinSubTotal and MaxSubTotal; this class
    ''' does not test a subtotal against them.
    ''' </summary>
    Private m_dMinSubtotal As Double = 0
    Private m_dMaxSubTotal As Double = 0

    Private m_bLinkCondimentsToMainPluItems As Boolean = False

    Private m_bIgnoreCondimentsInBasket As Boolean = False

    Private m_bCheckSubtotalMinMaxAfterAdjustment As Boolean = False

    Private m_bCheckItemSoldTimeForRestriction As Boolean = False
    Public ReadOnly Property CheckItemSoldTimeForRestriction() As Boolean
        Get
            Return m_bCheckItemSoldTimeForRestriction
        End Get
    End Property


    Private m_bDontRemoveSubTotalAdjustmentsInPayment As Boolean
    Public ReadOnly Property DontRemoveSubTotalAdjustmentsInPayment() As Boolean
        Get
            Return m_bDontRemoveSubTotalAdjustmentsInPayment
        End Get
    End Property
    Private m_bReasonCodeCompulsory As Boolean
    Public ReadOnly Property ReasonCodeCompulsory() As Boolean
        Get
            Return m_bReasonCodeCompulsory
        End Get
    End Property

    ''' <summary>
    ''' Exposed read-only through MaxAdjustmentQty and set only by the loaders.
    ''' </summary>
    Private m_iMaxAdjustmentQty As Integer

    Private m_bDisabled As Boolean


    Public ReadOnly Property IgnoreCondimentsInBasket() As Boolean
        Get
            Return m_bIgnoreCondimentsInBasket
        End Get
    End Property
    Public ReadOnly Property CheckSubtotalMinMaxAfterAdjustment() As Boolean
        Get
            Return m_bCheckSubtotalMinMaxAfterAdjustment
        End Get
    End Property
    Public ReadOnly Property LinkCondimentsToMainPluItems() As Boolean
        Get
            Return m_bLinkCondimentsToMainPluItems
        End Get
    End Property
    Public ReadOnly Property MinSubTotal() As Double
        Get
            Return m_dMinSubtotal
        End Get
    End Property
    Public ReadOnly Property MaxSubTotal() As Double
        Get
            Return m_dMaxSubTotal
        End Get
    End Property
    Public ReadOnly Property MaxAdjustmentQty() As Integer
        Get
            Return m_iMaxAdjustmentQty
        End Get
    End Property

    ''' <summary>
    ''' Returns String.Empty instead of Nothing so callers, including Description, can test Length
    ''' without a null check.
    ''' </summary>
    Public ReadOnly Property ReceiptDescription() As String
        Get

            If m_szReceiptDescription Is Nothing Then
                Return String.Empty
            End If
            Return m_szReceiptDescription
        End Get
    End Property
    Public ReadOnly Property IgnoreInTaxCalculations() As Boolean
        Get
            Return m_bIgnoreInTaxCalculations
        End Get
    End Property
    Public ReadOnly Property DontIncludeOtherDiscountValues() As Boolean
        Get
            Return m_bDontIncludeOtherDiscountValues
        End Get
    End Property

    ''' <summary>
    ''' This is the class's default property, so an item can be read as item(True) or item(False).
    ''' With True, a non-empty receipt description wins. Otherwise the plain description is used,
    ''' and if that is Nothing or empty the result is generated. For example, number 42 with both
    ''' texts empty gives "Adjustment 42". The setter writes only m_Description and leaves the
    ''' receipt description unchanged.
    ''' </summary>
    Default Public Property Description(ByVal bUseReceiptDesc As Boolean) As String
        Get
            If bUseReceiptDesc = True Then
                If ReceiptDescription.Length > 0 Then
                    Return ReceiptDescription
                End If
            End If
            If m_Description IsNot Nothing Then
                If m_Description.Length = 0 Then
                    Return "Adjustment " & m_lAdjustMentNo
                Else
                    Return m_Description
                End If
            End If
            Return "Adjustment " & m_lAdjustMentNo
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    Public ReadOnly Property Disabled() As Boolean
        Get
            Return m_bDisabled
        End Get
    End Property
    ''' <summary>
    ''' Returns True for exactly seven reward methods: the amount discount, surcharge, per-cover
    ''' surcharge, open amount and set-price kinds. Any other method value, including one not in the
    ''' enum, falls through to False.
    ''' </summary>
    Public ReadOnly Property IsFixedValueAdjustment() As Boolean
        Get
            Select Case m_RewardMethod
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountDiscount
                    Return True
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurcharge
                    Return True
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurchargePerCover
                    Return True
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountDisc
                    Return True
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountSurcharge
                    Return True
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardSetPrice
                    Return True
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenSetPrice
                    Return True

            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' On the first read a Nothing field is replaced with String.Empty and stored, so the getter
    ''' changes state once and later reads return the same empty string.
    ''' </summary>
    Public ReadOnly Property ValidationCode() As String
        Get
            If m_szValidationCode Is Nothing Then
                m_szValidationCode = String.Empty
            End If
            Return m_szValidationCode
        End Get

    End Property
    ''' <summary>
    ''' A shallow copy; because no field holds a mutable reference, changing the copy's fields does
    ''' not affect the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Return MemberwiseClone()


    End Function

    ''' <summary>
    ''' Columns are read by position, so the query that fills objRec must return them in exactly
    ''' this order. The key is passed in as lAdjustMentNo and not read from the row. A value left
    ''' Nothing by OpenResultSetItemString stays Nothing here and is handled later by the
    ''' properties.
    ''' </summary>
    Public Sub InitFromSqlCeResultSet(ByVal lAdjustMentNo As Long, ByRef objRec As cRecordset)
        m_lAdjustMentNo = lAdjustMentNo
        m_Description = objRec.OpenResultSetItemString(2)
        m_ApplyMethod = objRec.OpenResultSetItemDecimal(3)
        ' The order of the sixteen Boolean arguments decides which stored flag lands in which
        ' field. InitFromDatabase passes the same order for Flags1, so a change here must be
        ' repeated there or the two loaders will disagree.
        cRecordset.ConvertDecimalToFlag(objRec.OpenResultSetItemDecimal(4), _
            m_bOnlyOncePerSale, m_bServiceCharge, m_bExtraReceipt, _
            m_bIncludeDiscountPercInDesciption, m_bDiscountMostExpensiveItemsFirst, _
            m_bPromptForReason, m_bNotToBeUsedWithOtherAdjustments, _
            m_bOnlyOncePerCard, m_bRemoveLowerPriorityAdjustments, _
            m_bNoQtyLessThan2, m_bRemoveHigherPriorityAdjustments, _
            m_bRemoveAdjustmentsinOtherSchemes, m_bOnlyOncePerItem, _
            m_bOnlyAvailableAfterLoyaltySwipe, m_bRewardValueIsSubTotalIfGreaterThanSubTotal, m_bOnlyDiscountNonDiscountedItems)
        m_lLoyaltyScheme = objRec.OpenResultSetItemDecimal(5)
        m_eDiscountUsing = objRec.OpenResultSetItemDecimal(6)
        m_RewardMethod = objRec.OpenResultSetItemDecimal(7)
        m_RewardValue = objRec.OpenResultSetItemDecimal(8)
        m_RewardMinValue = objRec.OpenResultSetItemDecimal(9)
        m_RewardMaxValue = objRec.OpenResultSetItemDecimal(10)
        m_lPriority = objRec.OpenResultSetItemDecimal(11)
        m_bUseDates = objRec.OpenResultSetItemBool(12)
        m_dtRunFrom = objRec.OpenResultSetItemDate(13)
        m_dtRunTo = objRec.OpenResultSetItemDate(14)
        Dim lFlags As Long = objRec.OpenResultSetItemDecimal(15)
        ' Only the first two flags of the print column are used; Nothing fills the remaining
        ' fourteen slots so the call keeps its sixteen-flag shape.
        cRecordset.ConvertDecimalToFlag(lFlags, m_bPrintBold, m_bPrintDBLHeight, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        m_lRoomChargeCode = objRec.OpenResultSetItemDecimal(16)
        m_lLinkedAdjustment = objRec.OpenResultSetItemDecimal(17)
        m_eApplysToTrack = objRec.OpenResultSetItemDecimal(18)
        m_iMinCovers = objRec.OpenResultSetItemDecimal(19)


        m_lReasonCode = objRec.OpenResultSetItemDecimal(20)

        m_szValidationCode = objRec.OpenResultSetItemString(21)

        m_szReceiptDescription = objRec.OpenResultSetItemString(22)

        Dim lflags3 As Long = objRec.OpenResultSetItemDecimal(23)
        ' The third flag column carries ten settings, with Nothing in the last six slots. The
        ' order must match the Flags3 call in InitFromDatabase.
        cRecordset.ConvertDecimalToFlag(lflags3, m_bIgnoreInTaxCalculations, m_bDontDiscountZeroValueItems, m_bDontIncludeOtherDiscountValues, m_bLinkCondimentsToMainPluItems, m_bIgnoreCondimentsInBasket,
                                               m_bCheckSubtotalMinMaxAfterAdjustment, m_bCheckItemSoldTimeForRestriction, m_bDontRemoveSubTotalAdjustmentsInPayment, m_bReasonCodeCompulsory,
                                               m_bDontRecalcAtSubTotal, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Decimal columns are narrowed implicitly into Double, Integer and enum fields here, as in
        ' the lines above.
        m_dMinSubtotal = objRec.OpenResultSetItemDecimal(24)
        m_dMaxSubTotal = objRec.OpenResultSetItemDecimal(25)
        m_iMaxCovers = objRec.OpenResultSetItemDecimal(26)
        m_eRoundMethod = objRec.OpenResultSetItemDecimal(27)
        m_iMaxAdjustmentQty = objRec.OpenResultSetItemDecimal(29)
        m_bDisabled = objRec.OpenResultSetItemBool(30)
    End Sub
    ''' <summary>
    ''' Fills the same fields as InitFromSqlCeResultSet but by column name, and it takes the
    ''' adjustment number from the record itself. A field added to one loader needs the matching
    ''' line in the other.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lAdjustMentNo = dbRec.LongValue("AdjustMentNo")
        m_Description = dbRec.StringValue("Description")
        m_ApplyMethod = dbRec.IntValue("AutoApplyMethod")
        ' Must list the flags in the same order as the positional loader, because both read the
        ' same packed column.
        cRecordset.ConvertDecimalToFlag(dbRec.LongValue("Flags1"), _
            m_bOnlyOncePerSale, m_bServiceCharge, _
            m_bExtraReceipt, m_bIncludeDiscountPercInDesciption, m_bDiscountMostExpensiveItemsFirst, _
            m_bPromptForReason, m_bNotToBeUsedWithOtherAdjustments, m_bOnlyOncePerCard, _
            m_bRemoveLowerPriorityAdjustments, m_bNoQtyLessThan2, _
            m_bRemoveHigherPriorityAdjustments, m_bRemoveAdjustmentsinOtherSchemes, m_bOnlyOncePerItem, m_bOnlyAvailableAfterLoyaltySwipe, m_bRewardValueIsSubTotalIfGreaterThanSubTotal, m_bOnlyDiscountNonDiscountedItems)


        m_lLoyaltyScheme = dbRec.LongValue("LoyaltyScheme")
        m_RewardMethod = dbRec.IntValue("RewardMethod")
        m_RewardValue = dbRec.DoubleValue("RewardValue")
        m_RewardMinValue = dbRec.DoubleValue("RewardMinValue")
        m_RewardMaxValue = dbRec.DoubleValue("RewardMaxValue")
        m_eDiscountUsing = dbRec.IntValue("DiscountUsing")
        m_lPriority = dbRec.IntValue("Priority")
        m_bUseDates = dbRec.BoolValue("UseDates")
        m_dtRunFrom = dbRec.DateValue("StartDate")
        m_dtRunTo = dbRec.DateValue("EndDate")
        Dim lFlags As Long = dbRec.LongValue("PrintFlag")
        cRecordset.ConvertDecimalToFlag(lFlags, m_bPrintBold, m_bPrintDBLHeight, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        m_lRoomChargeCode = dbRec.LongValue("RoomChargeCode")
        m_lLinkedAdjustment = dbRec.LongValue("LinkedAdjustment")
        m_eApplysToTrack = dbRec.IntValue("ApplysToTrack")
        m_iMinCovers = dbRec.IntValue("MinCovers")

        m_lReasonCode = dbRec.LongValue("ReasonCode")

        m_szValidationCode = dbRec.StringValue("ValidationCode")

        m_szReceiptDescription = dbRec.StringValue("ReceiptDescription")


        Dim lflags3 As Long = dbRec.LongValue("Flags3")
        cRecordset.ConvertDecimalToFlag(lflags3, m_bIgnoreInTaxCalculations, m_bDontDiscountZeroValueItems, m_bDontIncludeOtherDiscountValues, m_bLinkCondimentsToMainPluItems, m_bIgnoreCondimentsInBasket,
                                               m_bCheckSubtotalMinMaxAfterAdjustment, m_bCheckItemSoldTimeForRestriction, m_bDontRemoveSubTotalAdjustmentsInPayment, m_bReasonCodeCompulsory,
                                               m_bDontRecalcAtSubTotal, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Min and max subtotal are read as Double here, while the positional loader converts them
        ' from Decimal columns.
        m_dMinSubtotal = dbRec.DoubleValue("MinSubTotal")
        m_dMaxSubTotal = dbRec.DoubleValue("MaxSubTotal")
        m_iMaxCovers = dbRec.IntValue("MaxCovers")
        m_eRoundMethod = dbRec.IntValue("RoundMethod")

        m_iMaxAdjustmentQty = dbRec.IntValue("MaxAdjustmentQty")
        m_bDisabled = dbRec.BoolValue("Disabled")
    End Sub
    ''' <summary>
    ''' Returns True when there is no record to check against or when date limits are switched off.
    ''' Otherwise it compares the business date, not the current clock time, with the run window.
    ''' </summary>
    Public Function DatesOK(ByVal objEcrRec As cECRRec) As Boolean
        If objEcrRec Is Nothing Then
            Return True
        End If
        If m_bUseDates = False Then
            Return True
        End If
        ' check the trading date here not just the date time if it is set...

        Dim dtDate As New Date(objEcrRec.BusinessDate.Year, objEcrRec.BusinessDate.Month, objEcrRec.BusinessDate.Day)
        Dim dtRunFrom As New Date(m_dtRunFrom.Year, m_dtRunFrom.Month, m_dtRunFrom.Day)
        Dim dtRunTo As New Date(m_dtRunTo.Year, m_dtRunTo.Month, m_dtRunTo.Day)
        ' Both ends are inclusive, so a window whose from and to fall on the same day matches just
        ' that one business day.
        If (dtDate >= dtRunFrom) And (dtDate <= dtRunTo) = True Then
            Return True
        End If
        Return False
    End Function
End Class
