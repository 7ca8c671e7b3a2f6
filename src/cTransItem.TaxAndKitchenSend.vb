' Keeps one sale line's tax records and its kitchen-printer (KP) and kitchen-video (KV) send
' state, next to many plain stored flags and codes for the line. CalcTax clears the tax collection
' m_CollTaxRates through ClearTax and then has CalcLineTax fill it, either through ApplyTax or by
' taking the collection a tax group builds. TotalTax, TotalTax_AddOn, TotalTax_NonAddOn and
' TaxRateUsed read that collection back, and AddManualTax merges extra amounts into it. Kitchen
' routing uses per-station "need to send" flag arrays, per-station last-sent quantity arrays and
' the pending KPSendQty and KVSendQty. WantKPSend and WantKVSend compare these for each station,
' and ResetKPKVSendQty or ClearKPKVSendQty then rewrite them after a send.
Imports System.Web

Partial Public Class cTransItem
    Implements System.ICloneable
    Implements IComparer

    ''' <summary>
    ''' Adds tax amounts to this line by hand. If the collection already holds a record for lTaxNo,
    ''' both amounts are added to that record and nothing else changes. Otherwise a new band is
    ''' built from the cached tax rate and the line's value. Nothing happens when the collection is
    ''' Nothing or when lTaxNo is not in the tax rate cache.
    ''' </summary>
    Public Sub AddManualTax(ByVal lTaxNo As Long, ByVal dAddOnValue As Double, ByVal dNonAddValue As Double)
        'Taken from CCalcTax
        Dim objTaxItem As cTaxRatesRec

        If m_CollTaxRates IsNot Nothing Then
            'Look for Last Entry
            For Each objTaxItem In m_CollTaxRates.Items
                ' Null entries in the collection are skipped, so a gap never stops the search for
                ' a matching tax number.
                If objTaxItem IsNot Nothing Then
                    If objTaxItem.m_lTaxNo = lTaxNo Then
                        objTaxItem.m_dTotalAddOnTax += dAddOnValue
                        objTaxItem.m_dTotalNonAddOnTax += dNonAddValue
                        ' Returns at the first match, so only one record per tax number is ever
                        ' topped up.
                        Exit Sub
                    End If
                End If
            Next

            'Find Tax Record
            Dim objTaxRates As cTaxRatesRec = (New cTaxRates).FindCache(lTaxNo)

            ' An unknown tax number falls through silently, and the amounts passed in are dropped.
            If objTaxRates IsNot Nothing Then
                Dim dbValue As Double

                'Value to calculate tax on.
                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.TaxCalcOnAdjustedValue) Then
                    ' The global option picks the base: the adjusted value when it is on, the
                    ' plain line total when it is off. The same base is stored both as the taxable
                    ' subtotal and as the base value used.
                    dbValue = Me.AdjustedValueForTax
                Else
                    dbValue = Me.TotalValue
                End If

                Dim objNewTaxBand As New cTaxRatesRec
                objNewTaxBand.m_lTaxGroupUsed = 0
                objNewTaxBand.Description = objTaxRates.Description
                objNewTaxBand.m_lTaxNo = objTaxRates.m_lTaxNo
                ' The add-on and non-add-on amounts are taken as given and are not worked out from
                ' the rate. The rate is only recorded for reporting.
                objNewTaxBand.m_dNonAddTaxableSubtotal = CDec(dbValue)
                objNewTaxBand.m_dTotalNonAddOnTax = CDec(dNonAddValue)
                objNewTaxBand.m_dTotalAddOnTax = CDec(dAddOnValue)

                objNewTaxBand.m_dTaxRateUsed = CDec(objTaxRates.TaxRate)
                objNewTaxBand.m_dBaseValueUsed = CDec(dbValue)
                objNewTaxBand.m_eRoundMethod = objTaxRates.m_eRoundMethod

                ' Records are keyed by the tax number as text, which matches the key used in
                ' ApplyTax and ClearTax.
                m_CollTaxRates.AddItem(objNewTaxBand.m_lTaxNo.ToString, objNewTaxBand)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds up TotalTax over every non-null record, whether add-on or not. It returns 0 when there
    ''' is no collection or the collection is empty.
    ''' </summary>
    Public ReadOnly Property TotalTax() As Double
        Get
            ' Created for the tax rate change.
            Dim dVAT_Value As Double = 0.0
            Dim objTaxRecord As cTaxRatesRec

            If m_CollTaxRates IsNot Nothing Then
                For Each objTaxRecord In m_CollTaxRates.Items
                    If objTaxRecord IsNot Nothing Then
                        dVAT_Value += CDbl(objTaxRecord.TotalTax)
                    End If
                Next
            Else
                dVAT_Value = 0.0
            End If

            Return dVAT_Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the rate of the first record, in collection order, whose rate is non-zero. For
    ''' example, with records at rates 0 and 20 it returns 20. It returns 0 when no record has a
    ''' rate or there is no collection.
    ''' </summary>
    Public ReadOnly Property TaxRateUsed() As Double
        Get
            '***************************************************
            ' STAFF ASCENDED VAT RATES.
            Dim objTaxRecord As cTaxRatesRec
            Dim dblTaxRate As Double

            If m_CollTaxRates IsNot Nothing Then
                For Each objTaxRecord In m_CollTaxRates.Items
                    If objTaxRecord IsNot Nothing Then
                        ' Zero-rate bands, such as the one inserted for untaxed lines, are passed
                        ' over so that a real rate is reported when one exists.
                        If objTaxRecord.m_dTaxRateUsed <> 0 Then
                            dblTaxRate = CDbl(objTaxRecord.m_dTaxRateUsed)
                            Exit For
                        End If
                    End If
                Next
            Else
                dblTaxRate = 0.0
            End If

            Return dblTaxRate
        End Get
    End Property

    ''' <summary>
    ''' Adds up TotalTax only over records flagged as add-on. TotalTax_NonAddOn takes the rest, so
    ''' the two always sum to TotalTax.
    ''' </summary>
    Public ReadOnly Property TotalTax_AddOn() As Double
        Get
            ' Created for the tax rate change.
            Dim dVAT_Value As Double = 0.0
            Dim objTaxRecord As cTaxRatesRec

            If m_CollTaxRates IsNot Nothing Then
                For Each objTaxRecord In m_CollTaxRates.Items
                    If objTaxRecord IsNot Nothing Then
                        If objTaxRecord.m_bAddOn = True Then
                            dVAT_Value += CDbl(objTaxRecord.TotalTax)
                        End If
                    End If
                Next
            Else
                dVAT_Value = 0.0
            End If

            Return dVAT_Value
        End Get
    End Property

    ''' <summary>
    ''' Counterpart of TotalTax_AddOn: adds up TotalTax over the records whose add-on flag is False.
    ''' </summary>
    Public ReadOnly Property TotalTax_NonAddOn() As Double
        Get
            ' Created for the tax rate change.
            Dim dVAT_Value As Double = 0.0
            Dim objTaxRecord As cTaxRatesRec
            If m_CollTaxRates IsNot Nothing Then
                For Each objTaxRecord In m_CollTaxRates.Items
                    If objTaxRecord IsNot Nothing Then
                        If objTaxRecord.m_bAddOn = False Then
                            dVAT_Value += CDbl(objTaxRecord.TotalTax)
                        End If
                    End If
                Next
            Else
                dVAT_Value = 0.0
            End If

            Return dVAT_Value
        End Get
    End Property


    Public Property IntervalNumber() As Long
        Get
            Return m_lIntervalNumber
        End Get
        Set(ByVal Value As Long)
            m_lIntervalNumber = Value
        End Set
    End Property

    Public Property IntervalBillNumber() As Long
        Get
            Return m_lIntervalBillNumber
        End Get
        Set(ByVal Value As Long)
            m_lIntervalBillNumber = Value
        End Set
    End Property

    Public Property TicketsToPrint() As Integer
        Get
            Return m_iTicketsToPrint
        End Get
        Set(ByVal Value As Integer)
            m_iTicketsToPrint = Value
        End Set
    End Property

    Public Property TicketsPrinted() As Integer
        Get
            Return m_iTicketsPrinted
        End Get
        Set(ByVal Value As Integer)
            m_iTicketsPrinted = Value
        End Set
    End Property

    Public Property LastPassControlSendQty() As Integer
        Get
            Return m_iLastPassControlSendQty
        End Get
        Set(ByVal Value As Integer)
            m_iLastPassControlSendQty = Value
        End Set
    End Property


    Public Property ItemSplitType() As eItemSplitType
        Get
            Return m_eItemSplitType
        End Get
        Set(ByVal Value As eItemSplitType)

            ' Assigns only when the value changes; the stored result is the same as a plain
            ' assignment.
            If Value <> m_eItemSplitType Then
                m_eItemSplitType = Value
            End If
        End Set
    End Property

    Public Property IsRecalled() As Boolean
        Get
            Return m_bIsRecalled
        End Get
        Set(ByVal Value As Boolean)
            m_bIsRecalled = Value
        End Set
    End Property

    Public Property CorrectedBeforeRecall() As Boolean
        Get
            Return m_bCorrectedBeforeRecall
        End Get
        Set(ByVal Value As Boolean)
            m_bCorrectedBeforeRecall = Value
        End Set
    End Property

    ''' <summary>
    ''' Any non-zero correction type counts as corrected. This flag reverses the sign of the kitchen
    ''' send quantity in the Want and Need checks, and it stops CalcTax from building tax.
    ''' </summary>
    Public ReadOnly Property ErrorCorrected() As Boolean
        Get
            Select Case m_eErrorCorrectType
                Case 0 : Return False
                Case Else : Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' MemberwiseClone copies every field shallowly, so reference fields such as the tax collection
    ''' and MainPlu are shared between this line and the object returned.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim objSaleItem As cTransItem

        '****-----------------------------------------------------------------------
        objSaleItem = Me.MemberwiseClone

        m_dLastKPSendQty = CType(m_dLastKPSendQty.Clone, Integer())
        m_dLastKVSendQty = CType(m_dLastKVSendQty.Clone, Integer())

        m_bNeedKPSend = CType(m_bNeedKPSend.Clone, Boolean())
        m_bNeedKVSend = CType(m_bNeedKVSend.Clone, Boolean())
        '****-----------------------------------------------------------------------

        Return objSaleItem
    End Function

    Public Property CashBackMedia() As Boolean
        Get
            Return m_bCashBackMedia
        End Get
        Set(ByVal Value As Boolean)
            m_bCashBackMedia = Value
        End Set
    End Property

    ''' <summary>
    ''' The property that states that this item is no longer shown on 
    ''' journals at all, anywhere, ever.
    ''' </summary>
    ''' <value>When true this item should never be printed or shown
    ''' on any sales journal.</value>
    ''' <remarks>The purpose of this is to keep a clean 
    ''' set of sales journals and to stop wastage of paper
    ''' </remarks>
    Public Property HiddenOnJournal() As Boolean
        Get
            Return m_bHiddenOnJournal
        End Get
        Set(ByVal Value As Boolean)
            m_bHiddenOnJournal = Value
        End Set
    End Property

    Public Property HiddenOnReceipt() As Boolean
        Get
            Return m_bHiddenOnReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bHiddenOnReceipt = Value
        End Set
    End Property

    Public Property ModifierNo() As Integer
        Get
            Return m_iModifierNo
        End Get
        Set(ByVal Value As Integer)
            m_iModifierNo = Value
        End Set
    End Property

    Public Property CountDownGroup() As Long
        Get
            Return m_lCountDownGroup
        End Get
        Set(ByVal Value As Long)
            m_lCountDownGroup = Value
        End Set
    End Property

    Public Property SalesRecorded() As Boolean
        Get
            Return m_bSalesRecorded
        End Get
        Set(ByVal Value As Boolean)
            m_bSalesRecorded = Value
        End Set
    End Property

    '*** Stock. ********************************************************
    '*******************************************************************
    Public Property StockModifier() As Double
        Get
            Return m_dStockModifier
        End Get
        Set(ByVal Value As Double)
            m_dStockModifier = Value
        End Set
    End Property

    ''' <summary>
    ''' A prefix that was never set reads as an empty string, so callers can join it to text without
    ''' a null check. PLUSuffix works the same way.
    ''' </summary>
    Public Property PLUPrefix() As String
        Get
            If m_szPluPrefix Is Nothing Then
                Return String.Empty
            Else
                Return m_szPluPrefix
            End If
        End Get
        Set(ByVal Value As String)
            m_szPluPrefix = Value
        End Set
    End Property

    Public Property PLUSuffix() As String
        Get
            If m_szPluSuffix Is Nothing Then
                Return String.Empty
            Else
                Return m_szPluSuffix
            End If
        End Get
        Set(ByVal Value As String)
            m_szPluSuffix = Value
        End Set
    End Property

    Public Property NotToBeUsedWithOtherAdjustments() As Boolean
        Get
            Return m_bNotToBeUsedWithOtherAdjustments
        End Get
        Set(ByVal pnotToBeUsedWithOtherAdjustments As Boolean)
            m_bNotToBeUsedWithOtherAdjustments = pnotToBeUsedWithOtherAdjustments
        End Set
    End Property
    '*******************************************************************

    '*** -------------------------------------------------------------------
    '*** Comp Charge Overrides.
    Public ReadOnly Property CompCode() As Integer
        Get
            Return m_lCompCode
        End Get
    End Property

    ''' <summary>
    ''' Records a comp (complimentary charge) on the line. The code, value and reason are always
    ''' stored. The time and the clerk numbers are filled only when the value is non-zero, and they
    ''' are cleared when it is zero. CompedItem depends on the code alone, so a positive code with a
    ''' zero value still counts as comped, but it has no time stamp.
    ''' </summary>
    Public Sub SetAsComp(ByVal lCompCode As Integer, ByVal dVal As Decimal, ByVal szReasonDesc As String, ByRef objCurrentClerk As cClerkRec, ByVal lSecurityClerkOverride As Long)
        '************************************************************************************
        '************************************************************************************
        '*** Prime the comps.
        m_lCompCode = lCompCode
        m_dCompValue = dVal
        m_szCompResonDesc = szReasonDesc

        '************************************************************************************
        '************************************************************************************
        'Add comp time. ************
        If m_dCompValue <> 0 Then
            '*** Add time item was comped. ********************
            Dim dtNow As DateTime = DateTime.Now
            ' Builds the time stamp by hand as day/month/year hour:minute:second from the local
            ' clock, with two-digit padding. For example, 5 March at 9:07:03 gives "05/03/<year>
            ' 09:07:03".
            TimeComped = dtNow.Day.ToString.PadLeft(2, "0"c) & "/" & dtNow.Month.ToString.PadLeft(2, "0"c) & "/" & dtNow.Year & " " & _
                         dtNow.Hour.ToString.PadLeft(2, "0"c) & ":" & dtNow.Minute.ToString.PadLeft(2, "0"c) & ":" & dtNow.Second.ToString.PadLeft(2, "0"c)
            '*** Add time item was comped. ********************

            '*** Add the clerk's number to the item that is being comped. ********
            ClerkCompedOverrideItem = lSecurityClerkOverride
            ' With no current clerk, ClerkCompedItem keeps whatever value it held before, while
            ' the override clerk is still written.
            If objCurrentClerk IsNot Nothing Then
                ClerkCompedItem = objCurrentClerk.ClerkID
            End If
            '*** Add the clerk's number to the item that is being comped. ********

        Else
            '*** No comp time. ***********
            TimeComped = String.Empty
            ClerkCompedItem = 0
            ClerkCompedOverrideItem = 0
            '*** No comp time. ***********
        End If
        'Add comp time. ************
        '************************************************************************************
        '************************************************************************************

    End Sub

    Public Property CompReasonDesc() As String
        Get
            If m_szCompResonDesc Is Nothing Then
                Return String.Empty
            Else
                Return m_szCompResonDesc
            End If
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and "" as equal, so setting "" over Nothing
            ' stores nothing. The getter returns an empty string in both cases anyway.
            If m_szCompResonDesc <> Value Then
                m_szCompResonDesc = Value
            End If
        End Set
    End Property

    Public Property TaxCode() As Integer
        Get
            Return m_iTaxCode
        End Get
        Set(ByVal Value As Integer)
            m_iTaxCode = Value
        End Set

    End Property

    ''' <summary>
    ''' True only for a positive comp code; a zero or negative code means the line is not comped.
    ''' </summary>
    Public ReadOnly Property CompedItem() As Boolean
        Get
            If CompCode > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property FontSize() As Integer
        Get
            Return m_FontSize
        End Get
        Set(ByVal Value As Integer)
            m_FontSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Does this line represent a loaded item e.g. frequent shopper gift voucher
    ''' many tags used as loaded to his account
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>No problem at all if stored so boolean value</remarks>
    Public Property Stored() As Boolean
        Get
            Return m_bStored
        End Get
        Set(ByVal Value As Boolean)
            m_bStored = Value
        End Set
    End Property

    ''' <summary>
    ''' Does the master item want this hidden from a receipt if the value is zero
    ''' examples include carrier bag (freebie) with value in the price switch 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>By default discount and condiment are not shown on a Receipt if the value is zero.  This forces a display anyway.
    ''' carrier bag - price switch is zero, value applied in price - always want to display on the receipt  
    ''' </remarks>
    Public Property DontShowOnReceiptIfZeroValue() As Boolean
        Get
            Return m_bDontShowOnReceiptIfZeroValue
        End Get
        Set(ByVal Value As Boolean)
            m_bDontShowOnReceiptIfZeroValue = Value
        End Set
    End Property

    Public Property CompulsoryReceipt() As Boolean
        Get
            Return m_bCompulsoryReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bCompulsoryReceipt = Value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored as a Boolean. Any non-zero Long stored becomes True, and VB converts
    ''' True back to -1. So setting 5 reads back as -1, and setting 0 reads back as 0.
    ''' </summary>
    Public Property CorrectionPrinted() As Long
        Get
            Return CType(m_bCorrectionPrinted, Integer)
        End Get
        Set(ByVal Value As Long)
            m_bCorrectionPrinted = CType(Value, Boolean)
        End Set
    End Property

    Public Property JournalWritten() As Boolean
        Get
            Return m_bJournalWritten
        End Get
        Set(ByVal Value As Boolean)
            m_bJournalWritten = Value
        End Set
    End Property

    Public Property ConsolidateCondimentItemsOnReceipt() As Boolean
        Get
            Return m_bConsolidateCondimentItemsOnReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bConsolidateCondimentItemsOnReceipt = Value
        End Set
    End Property

    Public Property SoldAsCondiment() As Boolean
        Get
            Return m_bSoldAsCondiment
        End Get
        Set(ByVal value As Boolean)
            m_bSoldAsCondiment = value
        End Set
    End Property

    ''' <summary>
    ''' True only for a condiment line whose TotalValue is exactly 0.
    ''' </summary>
    Public ReadOnly Property SoldAsZeroPriceCondiment() As Boolean
        Get
            If SoldAsCondiment AndAlso TotalValue = 0 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Public Property PrinterGroup() As Integer
        Get
            Return m_iPrintGroup
        End Get
        Set(ByVal Value As Integer)
            m_iPrintGroup = Value
        End Set
    End Property

    Public Property PrinterGroupKVLineNo() As Long
        Get
            Return m_lPrinterGroupKVLineNo
        End Get
        Set(ByVal value As Long)
            m_lPrinterGroupKVLineNo = value
        End Set
    End Property

    Public Property ItemHeld() As Boolean
        Get
            Return m_bItemHeld
        End Get
        Set(ByVal Value As Boolean)
            m_bItemHeld = Value
        End Set
    End Property

    Public Property OriginalLineNum() As Long
        Get
            Return m_lOriginalLineNum
        End Get
        Set(ByVal Value As Long)
            m_lOriginalLineNum = Value
        End Set
    End Property

    Public Property LoyaltyTransID() As Long
        Get
            Return m_lLoyaltyTransID
        End Get
        Set(ByVal Value As Long)
            m_lLoyaltyTransID = Value
        End Set
    End Property

    Public Property CashLessTransGUID() As String
        Get
            If m_szCashLessTransGUID Is Nothing Then
                Return String.Empty
            Else
                Return m_szCashLessTransGUID
            End If
        End Get
        Set(ByVal Value As String)
            m_szCashLessTransGUID = Value
        End Set
    End Property

    Public Property ItemFlag1() As Long
        Get
            Return m_lItemFlag1
        End Get
        Set(ByVal Value As Long)
            m_lItemFlag1 = Value
        End Set
    End Property

    Public Property ManualMessage() As Boolean
        Get
            Return m_bManualMessage
        End Get
        Set(ByVal Value As Boolean)
            m_bManualMessage = Value
        End Set
    End Property

    Public Property MainPlu() As cTransItem
        Get
            Return m_objMainPluForCondiment
        End Get
        Set(ByVal Value As cTransItem)
            m_objMainPluForCondiment = Value
        End Set
    End Property

    Public Property ErrorCorrectReason() As Long
        Get
            Return m_lErrorCorrectReason
        End Get
        Set(ByVal Value As Long)
            m_lErrorCorrectReason = Value
        End Set
    End Property

    Public Property RefundReason() As Long
        Get
            Return m_lRefundReason
        End Get
        Set(ByVal Value As Long)
            m_lRefundReason = Value
        End Set
    End Property

    Public Property ReasonCode() As Long
        Get
            Return m_lReasonCode
        End Get
        Set(ByVal Value As Long)
            m_lReasonCode = Value
        End Set
    End Property

    Public Property AdjustmentReason() As Long
        Get
            Return m_lAdjustmentReason
        End Get
        Set(ByVal Value As Long)
            m_lAdjustmentReason = Value
        End Set
    End Property

    Public Property AdjustmentNo() As Long
        Get
            Return m_lAdjustMentNo
        End Get
        Set(ByVal Value As Long)
            m_lAdjustMentNo = Value
        End Set
    End Property

    Public Property PaidOutReason() As Long
        Get
            Return m_lPaidOutReason
        End Get
        Set(ByVal Value As Long)
            m_lPaidOutReason = Value
        End Set
    End Property

    Public Property AutoAddedLine() As Boolean
        Get
            Return m_bAutoTriggerLine
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoTriggerLine = Value
        End Set
    End Property

    Public Property FontName() As String
        Get
            ' Unlike PLUPrefix, this getter writes the empty string back into the field, so after
            ' the first read the field is no longer Nothing.
            If m_FontName Is Nothing Then
                m_FontName = String.Empty
            End If
            Return m_FontName
        End Get
        Set(ByVal Value As String)
            m_FontName = Value
        End Set
    End Property

    Public Property FontColour() As Int64
        Get
            Return m_FontColour
        End Get
        Set(ByVal Value As Int64)
            m_FontColour = Value
        End Set
    End Property

    Public Property BackColour() As Int64
        Get
            Return m_BackColour
        End Get
        Set(ByVal Value As Int64)
            m_BackColour = Value
        End Set
    End Property

    ''' <summary>
    ''' True when any kitchen printer flagged for this line still needs the current send quantity.
    ''' It uses the same per-printer rule as WantKPSend. If no printer qualifies, the getter ends
    ''' without a Return, and VB then yields False.
    ''' </summary>
    Public ReadOnly Property NeedKPSend() As Boolean
        Get
            ' For a corrected line the target quantity is negated, so a line sent as 2 and later
            ' corrected must send -2 to cancel.
            Dim dSendQty As Integer = KPSendQty

            ' Example: KPSendQty is 2 and the line is corrected, so the target is -2. A printer
            ' that last got 2 differs and is non-zero, so it needs a send. A printer that last got
            ' -2 is already up to date. A printer that last got 0 never saw the item, so it gets
            ' no send.
            If ErrorCorrected Then
                dSendQty = dSendQty * (-1)
            End If

            ' Printer numbers 1 to 16 are checked, and index 0 of the arrays is never looked at
            ' here.
            For iTrav As Integer = 1 To 16
                For iKp As Integer = 1 To 16
                    If NeedToSendToKP(iKp) Then
                        ' Me(iKp) is the default indexed property LastSentKPQty. A printer that
                        ' already holds the target quantity is skipped.
                        If Me(iKp) = dSendQty Then
                            Continue For
                        End If
                        ' The Integer is converted to Boolean, so any non-zero last-sent quantity
                        ' counts as True. A printer that got a different non-zero quantity always
                        ' needs an update. One that got nothing needs a send only when the line is
                        ' not corrected.
                        If Me(iKp) Then
                            Return True
                        ElseIf ErrorCorrected = False Then
                            Return True
                        End If
                    End If
                Next
            Next
        End Get
    End Property

    ''' <summary>
    ''' Kitchen-video counterpart of NeedKPSend, checking screens 1 to 16 through LastSentKVQty. It
    ''' returns False by default when no screen qualifies.
    ''' </summary>
    Public ReadOnly Property NeedKVSend() As Boolean
        Get
            Dim dSendQty As Integer = KVSendQty

            If ErrorCorrected Then
                dSendQty = dSendQty * (-1)
            End If

            For iKV As Integer = 1 To 16
                If NeedToSendToKV(iKV) Then
                    If Me.LastSentKVQty(iKV) = dSendQty Then
                        Continue For
                    End If
                    If Me.LastSentKVQty(iKV) Then
                        Return True
                    ElseIf ErrorCorrected = False Then
                        Return True
                    End If
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' The default property, so Me(n) and item(n) read or write the last quantity sent to kitchen
    ''' printer n. There is no bounds check: an index outside the array throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Default Public Property LastSentKPQty(ByVal lKpNo As Integer) As Integer
        Get
            Return m_dLastKPSendQty(lKpNo)
        End Get
        Set(ByVal Value As Integer)
            m_dLastKPSendQty(lKpNo) = Value
        End Set
    End Property

    Public Property SentToKPKV() As Boolean
        Get
            Return m_bSentToKPKV
        End Get
        Set(ByVal Value As Boolean)
            If m_bSentToKPKV <> Value Then
                m_bSentToKPKV = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes iQty into every slot, index 0 included. SetAllLastSentKVQty does the same for the
    ''' kitchen-video array.
    ''' </summary>
    Public Sub SetAllLastSentKPQty(ByVal iQty As Integer)
        For lTrav As Integer = 0 To m_dLastKPSendQty.Length - 1
            m_dLastKPSendQty(lTrav) = iQty
        Next
    End Sub

    Public Sub SetAllLastSentKVQty(ByVal iQty As Integer)
        For lTrav As Integer = 0 To m_dLastKVSendQty.Length - 1
            m_dLastKVSendQty(lTrav) = iQty
        Next
    End Sub


    Public Property KPSendQty() As Integer
        Get
            Return m_dKPSendQty
        End Get
        Set(ByVal Value As Integer)
            m_dKPSendQty = Value
        End Set
    End Property

    Public Property KVSendQty() As Integer
        Get
            Return m_dKVSendQty
        End Get
        Set(ByVal value As Integer)
            m_dKVSendQty = value
        End Set
    End Property

    Public Property QtyMultiplyer() As Integer
        Get
            Return m_iQtyMultiplyer
        End Get
        Set(ByVal value As Integer)
            m_iQtyMultiplyer = value
        End Set
    End Property

    Public Property CondimentsGrouped() As Boolean
        Get
            Return m_bCondimentsGrouped
        End Get
        Set(ByVal value As Boolean)
            m_bCondimentsGrouped = value
        End Set
    End Property


    ''' <summary>
    ''' Last quantity sent to kitchen video n. Indexes above the array's upper bound read as 0, and
    ''' writes to them are dropped after only yielding the thread.
    ''' </summary>
    Public Property LastSentKVQty(ByVal lKvNo As Integer) As Integer
        Get
            ' Only the upper bound is checked, so a negative index still reaches the array and
            ' throws.
            If lKvNo <= m_dLastKVSendQty.Length - 1 Then
                Return m_dLastKVSendQty(lKvNo)
            Else
                Return 0
            End If

        End Get
        Set(ByVal Value As Integer)
            If lKvNo <= m_dLastKVSendQty.Length - 1 Then
                m_dLastKVSendQty(lKvNo) = Value
            Else
                '****************************************************
                Threading.Thread.Sleep(0)
                '****************************************************

            End If
        End Set
    End Property

    Public Property SeatNo() As Integer
        Get
            Return m_iSeatNo
        End Get
        Set(ByVal Value As Integer)
            m_iSeatNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Decides whether kitchen video iKVNo should get this line now. The screen must be flagged in
    ''' NeedToSendToKV, and its last-sent quantity must differ from KVSendQty, which is negated when
    ''' the line is corrected. After that, a non-zero last-sent value always sends, and a zero one
    ''' sends only on an uncorrected line.
    ''' </summary>
    Public Function WantKVSend(ByVal iKVNo As Integer) As Boolean
        Dim dSendQty As Integer = 0
        Dim bSend As Boolean = False

        dSendQty = KVSendQty

        ' Example: KVSendQty is 3 and the line is not corrected. A screen that last got 0 gets a
        ' send, a screen that last got 3 does not, and a screen that last got 1 gets the update.
        If ErrorCorrected Then
            dSendQty = KVSendQty * (-1)
        End If

        If NeedToSendToKV(iKVNo) Then
            ' The empty Then branch means that a screen already showing the target quantity leaves
            ' bSend False.
            If Me.LastSentKVQty(iKVNo) = dSendQty Then
            Else
                If Me.LastSentKVQty(iKVNo) Then
                    bSend = True
                ElseIf ErrorCorrected = False Then
                    bSend = True
                End If
            End If
        End If

        Return bSend

    End Function

    ''' <summary>
    ''' Builds a 16-character mask with one character per kitchen video, screen 1 first. "1" means
    ''' WantKVSend is true for that screen. For example, "0100000000000000" means only screen 2
    ''' needs this line.
    ''' </summary>
    Public ReadOnly Property KVSendString() As String
        Get
            Dim objBuilder As New System.Text.StringBuilder("")

            For iTrav As Integer = 1 To 16
                If WantKVSend(iTrav) Then
                    objBuilder.Append("1")
                Else
                    objBuilder.Append("0")
                End If
            Next

            Return objBuilder.ToString

        End Get
    End Property

    ''' <summary>
    ''' True if any kitchen printer or kitchen video numbered 1 to 16 is flagged for this line,
    ''' whatever quantities were sent before. Kitchen printers are checked first, and the
    ''' kitchen-video loop runs only if none was flagged.
    ''' </summary>
    Public ReadOnly Property NeedToSendToKPKV() As Boolean
        Get
            Dim bRes As Boolean = False


            ' bRes is still False at this point, so the kitchen-printer check always runs.
            If bRes = False Then
                '*** Check KP. ****************************
                For iTrav As Integer = 1 To 16
                    If NeedToSendToKP(iTrav) Then
                        bRes = True
                        Exit For
                    End If
                Next
            End If


            If bRes = False Then
                For iTrav As Integer = 1 To 16
                    If NeedToSendToKV(iTrav) Then
                        bRes = True
                        Exit For
                    End If
                Next
            End If


            Return bRes
        End Get
    End Property

    ''' <summary>
    ''' Returns the lowest kitchen-video number from 1 to 16 that wants this line. Returning Nothing
    ''' from an Integer property gives 0, so 0 means none.
    ''' </summary>
    Public ReadOnly Property KVSendNo() As Integer
        Get
            For iTrav As Integer = 1 To 16
                If WantKVSend(iTrav) Then
                    Return iTrav
                End If
            Next

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same as KVSendNo for kitchen printers; 0 means no printer wants the line.
    ''' </summary>
    Public ReadOnly Property KPSendNo() As Integer
        Get
            For iTrav As Integer = 1 To 16
                If WantKPSend(iTrav) Then
                    Return iTrav
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Per-printer form of the rule in NeedKPSend. The printer must be flagged, and its last-sent
    ''' quantity, read through the default property, must differ from KPSendQty, which is negated
    ''' when the line is corrected. After that, a non-zero last-sent value always sends, and a zero
    ''' one sends only on an uncorrected line.
    ''' </summary>
    Public Function WantKPSend(ByVal iKPNo As Integer) As Boolean
        Dim dSendQty As Integer = KPSendQty
        Dim bSend As Boolean = False

        If ErrorCorrected Then
            dSendQty = KPSendQty * (-1)
        End If

        If NeedToSendToKP(iKPNo) Then
            If Me(iKPNo) = dSendQty Then
            Else
                If Me(iKPNo) Then
                    bSend = True
                ElseIf ErrorCorrected = False Then
                    bSend = True
                End If
            End If
        End If

        Return bSend

    End Function

    ' These 2 functions resets LastSentKPKVQty to be the KPKVQty and then sets the KPKVQty
    ' to zero

    Public Sub ResetKPKVSendQty()
        ' Zeroes every last-sent quantity and sets each pending send quantity to the line's
        ' Quantity if at least one station wanted a send, or to 0 if none did. Each station's Want
        ' check runs before its slot is zeroed, so the decision uses the old values and the old
        ' KPSendQty and KVSendQty.
        Dim bWantKP As Boolean = False
        Dim bWantKV As Boolean = False


        ' Loops over the length of the flag arrays, index 0 included, and writes through the
        ' last-sent arrays. This relies on the flag and quantity arrays having the same length.
        For lTrav As Integer = 0 To m_bNeedKPSend.Length - 1
            If Me.WantKPSend(lTrav) Then
                bWantKP = True
            End If
            Me(lTrav) = 0
        Next
        For lTrav As Integer = 0 To m_bNeedKVSend.Length - 1
            If Me.WantKVSend(lTrav) Then
                bWantKV = True
            End If

            Me.LastSentKVQty(lTrav) = 0
        Next

        ' Example: Quantity is 2 and printer 3 had last got 1. WantKPSend(3) was true, so
        ' KPSendQty becomes 2 and every last-sent slot is 0.
        If bWantKP Then
            Me.KPSendQty = Me.Quantity
        Else
            Me.KPSendQty = 0
        End If

        If bWantKV Then
            Me.KVSendQty = Me.Quantity
        Else
            Me.KVSendQty = 0
        End If

    End Sub

    ''' <summary>
    ''' Marks the line as needing nothing. It unflags every kitchen printer and kitchen video,
    ''' zeroes their last-sent quantities and zeroes both pending send quantities. After this,
    ''' NeedKPSend, NeedKVSend and NeedToSendToKPKV all read False.
    ''' </summary>
    Public Sub ClearKPKVSendQty()

        ' Clear All KP's and KV's as sent.
        For lTrav As Integer = 0 To m_bNeedKPSend.Length - 1
            Me.NeedToSendToKP(lTrav) = False
            Me(lTrav) = 0
        Next
        For lTrav As Integer = 0 To m_bNeedKVSend.Length - 1
            Me.NeedToSendToKV(lTrav) = False

            Me.LastSentKVQty(lTrav) = 0
        Next

        Me.KPSendQty = 0
        Me.KVSendQty = 0
    End Sub


    ''' <summary>
    ''' Per-printer routing flag, indexed directly into the array with no bounds check.
    ''' </summary>
    Public Property NeedToSendToKP(ByVal lKpNo As Integer) As Boolean
        Get
            Return m_bNeedKPSend(lKpNo)
        End Get
        Set(ByVal Value As Boolean)
            m_bNeedKPSend(lKpNo) = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter treats a missing array or an index above the upper bound as "not needed".
    ''' </summary>
    Public Property NeedToSendToKV(ByVal lKvNo As Integer) As Boolean
        Get
            If m_bNeedKVSend IsNot Nothing Then
                If lKvNo <= m_bNeedKVSend.Length - 1 Then
                    Return m_bNeedKVSend(lKvNo)
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' The setter checks only the upper bound before writing. An index past the end is
            ' dropped after only yielding the thread.
            If lKvNo <= m_bNeedKVSend.Length - 1 Then
                m_bNeedKVSend(lKvNo) = Value
            Else
                '****************************************************
                Threading.Thread.Sleep(0)
                '****************************************************

            End If
        End Set
    End Property

    ''' <summary>
    ''' Empties the line's tax collection. Before that, for a corrected line that was recalled and
    ''' not corrected before the recall, any existing records are added, keyed by tax number, to the
    ''' before-recall collection. That collection therefore receives entries only on that first
    ''' correction after a recall.
    ''' </summary>
    Public Sub ClearTax()
        If m_CollTaxRates IsNot Nothing Then
            '****************************************************************######
            '****************************************************************######
            If ErrorCorrected Then
                '****************************************************************######
                '****************************************************************######
                'There is a previous tax structure.

                If IsRecalled = True AndAlso CorrectedBeforeRecall = False AndAlso
                        m_CollTaxRates.Count > 0 Then
                    '****************************************************************######

                    'Save the current tax records in the pre recall cache.
                    'but this is only done on the first correction of this
                    'recall item, i.e after within the same session the item
                    'is re called.
                    '****************************************************************######
                    '****************************************************************######
                    For Each objTaxRates As cTaxRatesRec In m_CollTaxRates.Items
                        ' Keys are the tax number as text, one entry per record, the same key form
                        ' used by AddManualTax and ApplyTax.
                        m_CollTaxRatesBeforeRecall.AddItem(objTaxRates.m_lTaxNo.ToString, objTaxRates)
                    Next

                    '****************************************************************######
                    '****************************************************************######
                End If
            End If
            '****************************************************************######
            '****************************************************************######

            m_CollTaxRates.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the line's tax from scratch. It returns the tax group number used, or 0 when the
    ''' simple system ran, when no group was found or when the line is corrected.
    ''' </summary>
    Public Function CalcTax(ByVal bUseSimpleTaxSystem As Boolean, ByVal lSeatingArea As Long, ByVal bCalcOnAdjustedValue As Boolean, ByVal iDefaultTaxNo As Integer, _
                        ByVal bTaxRoundingOnEachPLU As Boolean, ByVal iTaxShiftNo As Integer) As Long

        Dim lTaxGroupUsed As Long = 0

        ' Clearing comes first, so a recalculation never adds bands on top of old ones.
        ClearTax()

        ' Corrected lines are left with an empty tax collection and contribute no tax.
        If ErrorCorrected = False Then
            lTaxGroupUsed = CalcLineTax(bUseSimpleTaxSystem, lSeatingArea, bCalcOnAdjustedValue, iDefaultTaxNo, _
                                        bTaxRoundingOnEachPLU, iTaxShiftNo, m_CollTaxRates)
        End If

        Return lTaxGroupUsed

    End Function

    ''' <summary>
    ''' Adds one tax band to objCollTaxes for iTaxCode, computed on dBaseValue. A code of 0 or less
    ''' uses the system's zero tax rate instead. A code or zero rate that is not found adds nothing.
    ''' </summary>
    Private Sub ApplyTax(ByVal iTaxCode As Integer, ByVal dBaseValue As Double, _
                         ByVal bTaxRoundingOnEachPLU As Boolean, ByVal iTaxShiftNo As Integer, _
                         ByRef objCollTaxes As cCollection)

        Dim objTaxRates As New cTaxRates
        Dim objTaxDetail As cTaxGroupsDetail.cTaxGroupsDetailRec
        Dim objResult As cTaxGroupsDetail.cTaxGroupsDetailRec.cCalcTaxResult
        Dim objNewTaxBand As cTaxRatesRec
        Dim objTaxRateRecord As cTaxRatesRec

        If iTaxCode > 0 Then
            objTaxRateRecord = objTaxRates.FindCache(iTaxCode)

            If objTaxRateRecord IsNot Nothing Then
                objTaxDetail = New cTaxGroupsDetail.cTaxGroupsDetailRec
                objTaxDetail.m_lTaxNo = objTaxRateRecord.m_lTaxNo
                ' The tax value and the rate actually applied both come from the tax group
                ' detail's CalcTax for this tax number, with the per-PLU rounding and tax shift
                ' passed through.
                objResult = objTaxDetail.CalcTax(dBaseValue, bTaxRoundingOnEachPLU, iTaxShiftNo)

                objNewTaxBand = New cTaxRatesRec
                objNewTaxBand.m_lTaxGroupUsed = 0
                objNewTaxBand.Description = objTaxRateRecord.Description
                objNewTaxBand.m_lTaxNo = objTaxRateRecord.m_lTaxNo

                objNewTaxBand.m_dNonAddTaxableSubtotal = CDec(dBaseValue)
                objNewTaxBand.m_dTotalNonAddOnTax = CDec(objResult.m_dResult)

                objNewTaxBand.m_dTaxRateUsed = CDec(objResult.m_dTaxRateUsed)
                objNewTaxBand.m_dBaseValueUsed = CDec(dBaseValue)
                objNewTaxBand.m_eRoundMethod = objTaxRateRecord.m_eRoundMethod

                ' The whole result is stored as non-add-on tax, with the base as the taxable
                ' subtotal.
                objCollTaxes.AddItem(objNewTaxBand.m_lTaxNo.ToString, objNewTaxBand)
            End If

        Else
            ' No Pluy Tax. so insert zero tax rate into the sale record. - 15/06/2006

            objTaxRateRecord = objTaxRates.FindZeroTaxRate()

            ' The zero-rate band is built the same way as the coded one, so the line still carries
            ' a tax record, and the sum of bands still covers its value.
            If objTaxRateRecord IsNot Nothing Then
                objTaxDetail = New cTaxGroupsDetail.cTaxGroupsDetailRec
                objTaxDetail.m_lTaxNo = objTaxRateRecord.m_lTaxNo
                objResult = objTaxDetail.CalcTax(dBaseValue, bTaxRoundingOnEachPLU, iTaxShiftNo)

                objNewTaxBand = New cTaxRatesRec
                objNewTaxBand.m_lTaxGroupUsed = 0
                objNewTaxBand.m_lTaxNo = objTaxRateRecord.m_lTaxNo
                objNewTaxBand.Description = objTaxRateRecord.Description

                objNewTaxBand.m_dNonAddTaxableSubtotal = CDec(dBaseValue)
                objNewTaxBand.m_dTotalNonAddOnTax = CDec(objResult.m_dResult)

                objNewTaxBand.m_dTaxRateUsed = CDec(objResult.m_dTaxRateUsed)
                objNewTaxBand.m_dBaseValueUsed = CDec(dBaseValue)
                objNewTaxBand.m_eRoundMethod = objTaxRateRecord.m_eRoundMethod

                objCollTaxes.AddItem(objNewTaxBand.m_lTaxNo.ToString, objNewTaxBand)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills objCollTaxes for this line and returns the tax group number used, or 0 if none. The
    ''' parameter is ByRef: when a tax group is found, the caller's collection variable is replaced
    ''' by the group's result and is not added to. When called from CalcTax, that replaces
    ''' m_CollTaxRates itself.
    ''' </summary>
    Public Function CalcLineTax(ByVal bUseSimpleTaxSystem As Boolean, ByVal lSeatingArea As Long, ByVal bCalcOnAdjustedValue As Boolean, ByVal iDefaultTaxNo As Integer, _
                        ByVal bTaxRoundingOnEachPLU As Boolean, ByVal iTaxShiftNo As Integer, ByRef objCollTaxes As cCollection) As Long
        Dim iTaxCode As Integer
        Dim dBaseValue As Double
        Dim lTaxGroupUsed As Long = 0


        ' Only PLU lines get real tax. Other lines get a zero-rate band, and only when they are
        ' zero-tax items added to the subtotal.
        If m_eType = eLineTypes.ePLU Then
            If bCalcOnAdjustedValue Then
                dBaseValue = AdjustedValueForTax()
            Else
                dBaseValue = TotalValue()
            End If

            If bUseSimpleTaxSystem Then
                iTaxCode = Me.TaxCode

                ' The simple system uses the item's own tax code and falls back to the default
                ' when that code is below 1. If both are below 1, no band is added.
                If iTaxCode < 1 Then iTaxCode = iDefaultTaxNo

                ' does this need to be exit sub anymore. - look in the validate sale verification. - ' AndAlso Not bCalable 15/06/2006.
                If iTaxCode > 0 Then
                    ApplyTax(iTaxCode, dBaseValue, bTaxRoundingOnEachPLU, iTaxShiftNo, objCollTaxes)
                End If
            Else

                ' Outside the simple system, the tax group comes from the first link, in the order
                ' PLU, sales group, major group, PLU tax code, then system, that has a detail for
                ' this seating area. For example, with no PLU link but a sales-group link covering
                ' area 3, the sales-group link is used and the later types are never looked up.
                Dim objLinks As New cTaxGroupLinks
                Dim objLink As cTaxGroupLinksRec
                Dim objLinkDetail As cTaxGroupLinksRec.cTaxGroupLinksDetailRec = Nothing

                Dim aryLinkTypes() As cTaxGroupLinks.eLinkType

                ' ReDim with an upper bound of 4 gives five slots, one per link type.
                ReDim aryLinkTypes(4)

                ' Link Types in order of preference.
                aryLinkTypes(0) = cTaxGroupLinks.eLinkType.ePlu
                aryLinkTypes(1) = cTaxGroupLinks.eLinkType.eSalesGroup
                aryLinkTypes(2) = cTaxGroupLinks.eLinkType.eMajorGroup
                aryLinkTypes(3) = cTaxGroupLinks.eLinkType.ePluTaxCode
                aryLinkTypes(4) = cTaxGroupLinks.eLinkType.eSystem


                For Each eLinkType As cTaxGroupLinks.eLinkType In aryLinkTypes

                    objLink = Nothing

                    ''Search for a PLU Link First
                    Select Case eLinkType
                        Case cTaxGroupLinks.eLinkType.ePlu : objLink = objLinks.FindCache(eLinkType, Me.Offset)
                        Case cTaxGroupLinks.eLinkType.eSalesGroup : objLink = objLinks.FindCache(eLinkType, Me.SalesGroup)
                        Case cTaxGroupLinks.eLinkType.eMajorGroup : objLink = objLinks.FindCache(eLinkType, Me.MajorGroup)
                        Case cTaxGroupLinks.eLinkType.ePluTaxCode : objLink = objLinks.FindCache(eLinkType, Me.TaxCode)
                        ' The system-wide link is looked up with key 0, so it works as the last
                        ' fallback for every item.
                        Case cTaxGroupLinks.eLinkType.eSystem : objLink = objLinks.FindCache(eLinkType, 0)

                    End Select

                    If objLink IsNot Nothing Then

                        ' A link with no detail for this seating area does not count, and the
                        ' search moves on to the next link type.
                        objLinkDetail = objLink.Link(lSeatingArea)

                        If objLinkDetail IsNot Nothing Then
                            Exit For
                        End If
                    End If
                Next

                Dim objTaxGroups As New cTaxGroupsHeader
                Dim objTaxGroup As cTaxGroupsHeader.cTaxGroupsHeaderRec = Nothing
                Dim sTaxGroupFound As Boolean = False

                ' A link that points at a tax group missing from the cache is treated as no link,
                ' so the default tax number is used instead.
                If objLinkDetail IsNot Nothing Then
                    objTaxGroup = objTaxGroups.FindCache(objLinkDetail.m_lTaxGroup)
                    If objTaxGroup IsNot Nothing Then
                        sTaxGroupFound = True
                    End If


                End If

                If sTaxGroupFound Then
                    If objTaxGroup IsNot Nothing Then
                        lTaxGroupUsed = objTaxGroup.m_TaxGroupNo
                        ' The group's CalcTax result replaces the collection outright, so records
                        ' already in it are dropped.
                        objCollTaxes = objTaxGroup.CalcTax(dBaseValue, bTaxRoundingOnEachPLU, iTaxShiftNo)

                    End If
                Else
                    ' No Pluy Tax. so insert zero tax rate into the sale record. - 15/06/2006

                    If iDefaultTaxNo > 0 Then
                        ' With no usable group and no positive default tax number, the line ends
                        ' with no tax bands.
                        ApplyTax(iDefaultTaxNo, dBaseValue, bTaxRoundingOnEachPLU, iTaxShiftNo, objCollTaxes)

                    End If


                End If

            End If

            ' Each adjustment key on the line gets its tax-number list rebuilt from the bands just
            ' calculated. Adjustments marked as corrected are left with an empty list.
            If m_CollAdjustMentKeys IsNot Nothing AndAlso m_CollAdjustMentKeys.Items IsNot Nothing Then
                For Each objAdjust As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                    If objAdjust.arrTaxNos IsNot Nothing Then
                        objAdjust.arrTaxNos.Clear()

                        If objAdjust.bCorrected = False Then
                            For Each objTaxRate As cTaxRatesRec In objCollTaxes.Items
                                objAdjust.arrTaxNos.Add(objTaxRate.m_lTaxNo)
                            Next
                        End If
                    End If
                Next
            End If
        Else
            ' No Pluy Tax. so insert zero tax rate into the sale record. - 15/06/2006
            If Me.ZeroTaxItem = True AndAlso Me.AddToSubTotal = True Then
                Dim dTotalSubTotal As Double
                dTotalSubTotal = Me.TotalValue
                ' Passing 0 makes ApplyTax insert the zero-rate band, computed on the line's full
                ' TotalValue.
                ApplyTax(0, dTotalSubTotal, bTaxRoundingOnEachPLU, iTaxShiftNo, objCollTaxes)
            End If
        End If

        Return lTaxGroupUsed

    End Function

End Class
