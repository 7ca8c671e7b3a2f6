' Builds and removes the non-sale lines of a transaction: plain and per-media subtotal lines,
' interval markers, the hidden final line with its linked-transaction ID lines, and adjustment
' lines. The adding methods share a preamble: ClearJournalProc, then a one-shot pickup marker when
' m_bWritePickupMarker is set, then a one-shot journal refill when m_bRefreshJournalOnNextKey is
' set, each flag cleared once acted on. They then fill a new cTransItem with clerk, ECR, price
' level, seating and loyalty details and hand it to AddItemToCollection. Removal mostly goes
' through ErrorCorrect with eRemoveOff, while lines flagged CommitToSalesTotalsAtFinal are taken
' out directly with RemoveItem.
Imports System.Web.UI.WebControls
Imports CustomControl
Imports Newtonsoft.Json


Partial Public Class cTransaction

    ''' <summary>
    ''' Error-corrects every adjustment line whose Offset is a key in arrAdjustments and which is
    ''' not already error corrected. Returns True when at least one such line was found. A Nothing
    ''' or empty hashtable returns False without touching any line.
    ''' </summary>
    Public Function RemoveAdjustmentLines(ByVal szAppPath As String, ByVal arrAdjustments As Hashtable, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long) As Boolean
        Dim retsvals As Boolean
        Dim arrRemovalList As New ArrayList
        If Not arrAdjustments Is Nothing Then
            If arrAdjustments.Count > 0 Then
                ' Matches are gathered into arrRemovalList first and corrected in a second loop,
                ' so any change ErrorCorrect makes to TransItems.Items cannot disturb this
                ' enumeration.
                For Each objItem As cTransItem In TransItems.Items
                    If Not objItem Is Nothing Then
                        If Not objItem.ErrorCorrected Then
                            If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                ' Only the hashtable keys matter; the values are ignored.
                                ' Hashtable compares boxed keys with Equals, so a key must have
                                ' the same numeric type as Offset to match. For example, keys 3
                                ' and 7 select the adjustment lines with Offset 3 or 7.
                                If arrAdjustments.ContainsKey(objItem.Offset) Then
                                    arrRemovalList.Add(objItem)
                                End If
                            End If
                        End If
                    End If
                Next
                For Each objItem As cTransItem In arrRemovalList
                    ' Unlike the corrections in RemoveSubTotalLines, this call passes on objCCTV
                    ' and the caller's manager override.
                    ErrorCorrect(szAppPath, eLog, objJournal, szCurrencySymbol, objItem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eRemoveOff, Nothing, Nothing, objCCTV, True, 0, False, False, lClerkManagerOverride, True, False)
                Next
            End If
        End If
        ' The result reflects how many lines were found, not whether each ErrorCorrect call
        ' succeeded.
        If arrRemovalList.Count > 0 Then
            retsvals = True
        Else
            retsvals = False
        End If
        Return retsvals
    End Function
    ''' <summary>
    ''' Thin wrapper over m_bPastKioskStart with no extra logic.
    ''' </summary>
    Public Property PastKioskStart As Boolean
        Get
            Return m_bPastKioskStart
        End Get
        Set(value As Boolean)
            m_bPastKioskStart = value
        End Set
    End Property
    ''' <summary>
    ''' Clears CorrectedInPayment on adjustment lines and counts how many were actually changed. The
    ''' recalculation flag is raised only when at least one changed, and it is never lowered here.
    ''' For example, two flagged adjustments give i = 2 and set the flag, while none leaves it as it
    ''' was.
    ''' </summary>
    Public Sub ResetCorrectedInPayment()
        Dim i As Integer
        i = 0
        For Each objItem As cTransItem In TransItems.Items
            If Not objItem Is Nothing Then
                If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                    If objItem.CorrectedInPayment = True Then
                        objItem.CorrectedInPayment = False
                        i += 1
                    End If
                End If
            End If
        Next
        If i > 0 Then
            ' The flag is set on the Transaction object rather than through a member of this
            ' instance.
            Transaction.NeedSubAdjustmentRecalc = True
        End If
    End Sub
    ''' <summary>
    ''' Strips subtotal-related lines before the sale is re-totalled: subtotals, temp subtotals,
    ''' tax, DRS and tax-discount lines, change, rounding and final lines. It also removes any media
    ''' item passed in and every centred message line in the journal. Returns True if either ledger
    ''' lines or journal message lines were removed.
    ''' </summary>
    Public Function RemoveSubTotalLines(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String,
                                        ByVal ObjMediaItemToRemove As cTransItem,
                                        ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal bRemoveSubTotalAdjustments As Boolean, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objCCTV As cCCTVDevice) As Boolean

        Dim arrRemovalList As New ArrayList
        Dim arrLinkedSalesTaxSubLinesList As New ArrayList
        Dim bretvals As Boolean
        Dim objJournalItem As CustomControl.CustomJournal.CJournalItem
        Dim objItem As cTransItem
        bretvals = False

        ' Journal redraws stay suspended for the whole removal and resume only after
        ' RECalcSubtotal, inside the later journal check.
        If Not objJournal Is Nothing Then
            objJournal.SuspendUpdate = True
        End If
        ' Subtotal adjustments are removed before the scan below, so they are gone before the
        ' remaining lines are classified.
        If bRemoveSubTotalAdjustments = True Then
            RemoveSubTotalAdjustmentLines(szAppPath, eLog, objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objRearForm, objRearDisplay, objCCTV, False, 0)
        End If
        ' The supplied media line goes to the front of the error-correct list and is removed along
        ' with the subtotal lines.
        If Not ObjMediaItemToRemove Is Nothing Then
            arrRemovalList.Add(ObjMediaItemToRemove)
        End If
        For Each objItem In TransItems.Items
            If Not objItem Is Nothing Then
                ' Subtotal, temp subtotal, change, sales rounding, final and split-bill final
                ' lines always go to error correction. The tax sub, tax value, plus-tax, DRS and
                ' discount-to-tax-code lines are split by CommitToSalesTotalsAtFinal. Any other
                ' line type, such as sales items, stays in the transaction.
                Select Case objItem.LineType
                    Case cTransItem.eLineTypes.eSubTotalLine
                        arrRemovalList.Add(objItem)
                    Case cTransItem.eLineTypes.eTaxSubLine
                        ' A line flagged CommitToSalesTotalsAtFinal goes through RemoveItem
                        ' instead of ErrorCorrect, so it is taken out directly rather than
                        ' reversed by a correction.
                        If objItem.CommitToSalesTotalsAtFinal Then
                            arrLinkedSalesTaxSubLinesList.Add(objItem)
                        Else
                            arrRemovalList.Add(objItem)
                        End If
                    Case cTransItem.eLineTypes.eTaxValueLine
                        If objItem.CommitToSalesTotalsAtFinal Then
                            arrLinkedSalesTaxSubLinesList.Add(objItem)
                        Else
                            arrRemovalList.Add(objItem)
                        End If
                    Case cTransItem.eLineTypes.ePlusTax
                        If objItem.CommitToSalesTotalsAtFinal Then
                            arrLinkedSalesTaxSubLinesList.Add(objItem)
                        Else
                            arrRemovalList.Add(objItem)
                        End If
                    Case cTransItem.eLineTypes.eDrsItem
                        If objItem.CommitToSalesTotalsAtFinal Then
                            arrLinkedSalesTaxSubLinesList.Add(objItem)
                        Else
                            arrRemovalList.Add(objItem)
                        End If
                    Case cTransItem.eLineTypes.ePlusDiscountToTaxCode
                        If objItem.CommitToSalesTotalsAtFinal Then
                            arrLinkedSalesTaxSubLinesList.Add(objItem)
                        Else
                            arrRemovalList.Add(objItem)
                        End If
                    Case cTransItem.eLineTypes.eTempSubtotalLine
                        arrRemovalList.Add(objItem)
                    Case cTransItem.eLineTypes.eChangeLine
                        arrRemovalList.Add(objItem)
                    Case cTransItem.eLineTypes.eSalesRoundingLine
                        arrRemovalList.Add(objItem)
                    Case cTransItem.eLineTypes.eFinalLine, cTransItem.eLineTypes.eSplitBillFinalLine
                        arrRemovalList.Add(objItem)
                End Select
            End If
        Next

        ' These direct removals run before any error correction, and both loops work from the
        ' lists built above rather than from TransItems.Items.
        For Each objItem In arrLinkedSalesTaxSubLinesList
            RemoveItem(objJournal, objItem, True, objRearForm)
        Next

        For Each objItem In arrRemovalList
            ' Unlike RemoveAdjustmentLines, this call passes Nothing for the CCTV device and 0 for
            ' the manager override.
            ErrorCorrect(szAppPath, eLog, objJournal, szCurrencySymbol, objItem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eRemoveOff, Nothing, Nothing, Nothing, True, 0, False, False, 0, False, False)
        Next
        If arrRemovalList.Count > 0 Then
            bretvals = True
        End If
        arrRemovalList.Clear()

        ''do not change the removal declaration as relating to the above loop
        If Not objJournal Is Nothing Then
            ' Centred message lines are collected first and then removed in a second loop, so the
            ' journal's Items collection is not altered while it is being enumerated.
            For Each objJournalItem In objJournal.Items
                If objJournalItem.LineType = CustomControl.CustomJournal.eLineTypes.eMessageLineCentred Then
                    arrRemovalList.Add(objJournalItem)
                End If
            Next
            If Not arrRemovalList Is Nothing Then
                For Each objJournalItem In arrRemovalList
                    objJournal.RemoveItem(objJournalItem)
                Next
            End If
        End If

        If Not objJournal Is Nothing Then
            ' Clears the short-media subtotal state before the subtotal is recalculated.
            If objJournal.SubTotalIsShortMedia = True Then
                objJournal.SubTotalIsShortMedia = False
            End If
            ' The subtotal is recalculated while updates are still suspended, so the new figure is
            ' in place when the journal resumes redrawing.
            RECalcSubtotal(objJournal, objRearForm)

            objJournal.SuspendUpdate = False
        End If
        If Not objRearForm Is Nothing Then
            ' The rear screen receives a TOTAL balance line from SaleTotal(False, True) even when
            ' no journal was passed.
            objRearForm.AddLine2WithValue("TOTAL:", szCurrencySymbol, 1, SaleTotal(False, True), True, CustomControl.frmRearScreen.eLineType.eBalance)
        End If
        ' Because the list now holds journal items, this makes the result True even when only
        ' message lines were removed.
        If arrRemovalList.Count > 0 Then
            bretvals = True
        End If

        Return bretvals
    End Function
    ''' <summary>
    ''' Adds a subtotal line for one media, valued at the media-rounded amount, with Offset set to
    ''' the media number and SalesGroup 1. The new line is returned after it has been added to the
    ''' collection and journal.
    ''' </summary>
    Public Function AddOtherSubtotalLine(ByVal objJournal As CustomControl.CustomJournal,
                                         ByVal objClerk As cClerkRec,
                                         ByVal objThisEcr As cECRRec,
                                         ByVal objMediaRec As cMediaRec,
                                         ByVal szCurrSymbol As String,
                                         ByVal dValue As Double,
                                         ByRef objRearForm As CustomControl.frmRearScreen,
                                         ByVal objRearDisplay As cRearDisplay,
                                         ByVal objSalesBroadcast As cSalesBroadcast,
                                         ByVal objCCTV As cCCTVDevice, ByVal dRate As Double, ByVal szTotalDesc As String, ByVal lClerkManagerOverride As Long, ByVal dMediaBaseValue As Double) As cTransItem
        Dim objItem As cTransItem
        Dim dRoundVal As Double
        Dim szAddDesc As String
        Dim dRoundOffRat As Double
        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "")
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            'Can only be used on a network till
            'Called when a refund pick closed for last
            'seat
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If
        ' objMediaRec is used here before the Nothing check below, and again at the Offset and
        ' Description assignments, so it must not be Nothing. The transaction's refund state is
        ' passed in so the media's rounding can take it into account.
        dRoundVal = objMediaRec.HandleRounding(dValue, dRoundOffRat, RefundFlags.IsRefund)
        szAddDesc = ""
        If Not objMediaRec Is Nothing Then
            ' The exchange-rate suffix is added only for a foreign-currency media with a non-empty
            ' currency type and a positive rate. For example, a rate of 1.15 appends " @" followed
            ' by FormatVal's rendering of 1.15.
            If objMediaRec.OtherCurrency = True Then
                If objMediaRec.OtherCurrencyType.Length > 0 Then
                    If objMediaRec.m_dExchRate > 0 Then
                        szAddDesc = " @" & FormatVal("", objMediaRec.m_dExchRate)
                    End If
                End If
            End If
        End If
        objItem = New cTransItem()

        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eSubTotalLine
        objItem.Offset = objMediaRec.m_lMediaNo
        objItem.TotalValue = dRoundVal
        ' TotalValue holds the rounded amount, while ItemPrice carries the caller's rate.
        objItem.ItemPrice = dRate
        ' Description is the translated total text, a space, the media description and any
        ' exchange suffix.
        objItem.Description = cUsrTxt.Txt(szTotalDesc) & " " & objMediaRec.Description & szAddDesc
        objItem.Quantity = 1
        objItem.StockQuantity = 1
        objItem.MediaBaseValue = dMediaBaseValue
        If objMediaRec.OtherCurrency = True Then
            objItem.ExchRate = objMediaRec.m_dExchRate
        End If
        objItem.PriceLevel = PriceLevel
        objItem.ClerkManagerOverride = lClerkManagerOverride
        ' SalesGroup 1 marks a per-media subtotal. AddSubtotalLine skips a new line only when the
        ' last line is a subtotal with SalesGroup 0, so a media subtotal never blocks a following
        ' plain subtotal.
        objItem.SalesGroup = 1
        objItem.CurrencySymbol = szCurrSymbol
        objItem.HiddenOnJournal = False
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.AllowErrorCorrect = False
        objItem.QuantityColoumHidden = True

        InitLineLoyalty(objItem)

        ' A positive transaction seating area takes precedence; otherwise the till's default seat
        ' area is used.
        If SeatingArea > 0 Then
            objItem.SeatingArea = SeatingArea
        Else
            objItem.SeatingArea = objThisEcr.DefaultSeatArea
        End If

        ' The journal is updated, but Nothing is passed for the rear form and display, so the rear
        ' screen is not touched by this call.
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, "", True, True, objJournal, Nothing, Nothing)

        Return objItem
    End Function

    ''' <summary>
    ''' Adds a plain subtotal line worth TotalToPay() with SalesGroup 0. It returns Nothing when no
    ''' line was added, so callers must handle a Nothing result.
    ''' </summary>
    Public Function AddSubtotalLine(ByVal objJournal As CustomControl.CustomJournal,
                                    ByVal objClerk As cClerkRec,
                                    ByVal objThisEcr As cECRRec,
                                    ByVal szCurrSymbol As String,
                                    ByRef objRearForm As CustomControl.frmRearScreen,
                                    ByVal objRearDisplay As cRearDisplay,
                                    ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szCountryCode As String, ByVal szTotalDescription As String, ByVal lClerkManagerOverride As Long) As cTransItem
        Dim lMaxTrans As Integer
        Dim bAddLine As Boolean
        Dim szAddLineDescription As String
        Dim objItem As cTransItem
        Dim objPrevItem As cTransItem

        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "")
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            'Can only be used on a network till
            'Called when a refund pick closed for last
            'seat
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If
        lMaxTrans = TransItems.Count
        bAddLine = True
        ' Only the last line is checked. For example, with [sale, subtotal SalesGroup 0] no line
        ' is added and Nothing is returned. With [sale, subtotal SalesGroup 1] a new line is
        ' added. An empty transaction always gets a line.
        If lMaxTrans > 0 Then
            objPrevItem = TransItems.Item(lMaxTrans - 1)
            If objPrevItem.LineType = cTransItem.eLineTypes.eSubTotalLine Then
                If objPrevItem.SalesGroup = 0 Then
                    bAddLine = False
                End If
            End If
        End If


        szAddLineDescription = cUsrTxt.Txt(szTotalDescription)
        ' szCountryCode must not be Nothing. An empty code leaves the translated description
        ' unchanged; otherwise the code is appended after a space.
        If szCountryCode.Length > 0 Then
            szAddLineDescription = szAddLineDescription & " " & szCountryCode
        End If

        objItem = Nothing

        If bAddLine = True Then
            objItem = New cTransItem()
            objItem.SetEcrDetails(objThisEcr)
            objItem.LineType = cTransItem.eLineTypes.eSubTotalLine
            objItem.Offset = 0
            ' The amount to pay is captured once, when the line is created.
            objItem.TotalValue = TotalToPay()
            objItem.Description = szAddLineDescription
            objItem.Quantity = 1
            objItem.StockQuantity = 1
            objItem.ItemPrice = 0
            objItem.SalesGroup = 0
            objItem.CurrencySymbol = szCurrSymbol
            objItem.HiddenOnJournal = False
            objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
            objItem.LineSalesMode = GetLineSalesMode(objClerk)
            objItem.LineSalesType = GetLineSalesType
            objItem.AllowErrorCorrect = False
            objItem.QuantityColoumHidden = True
            objItem.ClerkManagerOverride = lClerkManagerOverride

            InitLineLoyalty(objItem)


            objItem.PriceLevel = PriceLevel
            If SeatingArea > 0 Then
                objItem.SeatingArea = SeatingArea
            Else
                objItem.SeatingArea = objThisEcr.DefaultSeatArea
            End If

            AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, "", True, True, objJournal, Nothing, Nothing)
        End If

        Return objItem
    End Function
    ''' <summary>
    ''' Adds a zero-value interval marker that is excluded from the subtotal and shows neither
    ''' quantity nor value. It stores the interval and redirect settings on IntervalFlags,
    ''' broadcasts the line, and then adds it to the journal and the rear display.
    ''' </summary>
    Public Function AddIntervalLine(ByVal objJournal As CustomControl.CustomJournal,
                                    ByVal szCurrSymbol As String,
                                    ByVal objClerk As cClerkRec,
                                    ByVal objThisEcr As cECRRec,
                                    ByRef objRearForm As CustomControl.frmRearScreen,
                                    ByVal objRearDisplay As cRearDisplay,
                                    ByVal objSalesBroadcast As cSalesBroadcast, ByVal bKPRedirect As Boolean, ByVal bKVRedirect As Boolean, ByVal lInterVal As Long, ByVal szDescription As String, ByVal lIntervalOrderNo As Long, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long) As cTransItem
        Dim objItem As cTransItem


        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "")
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            'Can only be used on a network till
            'Called when a refund pick closed for last
            'seat
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        objItem = New cTransItem()
        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eIntervalLine
        objItem.Offset = 0
        ' AddToSubTotal False keeps this marker out of the running total, and FormatValueAsLong
        ' changes how its value is formatted.
        objItem.AddToSubTotal = False
        objItem.Quantity = 1
        objItem.TotalValue = 0
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.FormatValueAsLong = True
        objItem.StockQuantity = 1
        objItem.ItemPrice = 0
        objItem.SalesGroup = 0
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.AllowErrorCorrect = False
        objItem.RefundType = RefundFlags.RefundType
        objItem.RefundReason = RefundFlags.m_lSelectedReason
        objItem.QuantityColoumHidden = True
        objItem.ValueColoumHidden = True
        objItem.IntervalNumber = lInterVal
        objItem.IntervalBillNumber = lIntervalOrderNo
        ' The order number appears only as the alternate description, and only when it is
        ' positive; the main description is the same in both branches.
        If lIntervalOrderNo > 0 Then
            objItem.Description = szDescription
            objItem.AltDescription = cUsrTxt.Txt("Order No #1", lIntervalOrderNo)
        Else
            objItem.Description = szDescription
        End If
        objItem.PriceLevel = PriceLevel
        ' The interval settings are kept on the transaction-level IntervalFlags as well as on the
        ' line, so they stay set after this call returns.
        IntervalFlags.KPRedirect = bKPRedirect
        IntervalFlags.KVRedirect = bKVRedirect
        IntervalFlags.Interval = lInterVal
        IntervalFlags.BillNo = lIntervalOrderNo

        ' The line is broadcast with multiplier 1 and the current wastage state before it is added
        ' to the collection.
        PushSales(objSalesBroadcast, objCCTV, objItem, 1, True, WastageFlags.IsWastage)

        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, "", True, True, objJournal, objRearForm, objRearDisplay)


        Return objItem
    End Function
    ''' <summary>
    ''' Copies the card number, scheme, customer and offline details from GetLastLoyaltyCard onto
    ''' the line. When there is no card or no line, the item's loyalty fields are left as they were.
    ''' </summary>
    Private Sub InitLineLoyalty(ByRef objItem As cTransItem)
        Dim objLoyaltyInfo As cTransactionItems.cLoyaltyInfo
        If Not objItem Is Nothing Then
            objLoyaltyInfo = GetLastLoyaltyCard()
            If Not objLoyaltyInfo Is Nothing Then
                objItem.CardNoUsed = objLoyaltyInfo.CardNo
                objItem.SchemeNoUsed = objLoyaltyInfo.m_lSchemeNo
                objItem.CustomerNo = objLoyaltyInfo.m_lCustomerNo
                objItem.OffLine = objLoyaltyInfo.m_bOffLine
                objItem.OffLineSchemeType = objLoyaltyInfo.m_bOffLineSchemeType
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the hidden final line that carries the transaction totals in general-purpose item
    ''' fields. A split payment uses GetTotals(False) and the split-bill line type; otherwise
    ''' GetTotals(True) is used. For a non-split sale, one hidden linked-ID line is then added for
    ''' each non-empty linked transaction entry.
    ''' </summary>
    Private Function AddFinalLine(ByVal objJournal As CustomControl.CustomJournal,
                                  ByVal szCurrSymbol As String,
                                  ByVal objClerk As cClerkRec,
                                  ByVal objThisEcr As cECRRec,
                                  ByRef objRearForm As CustomControl.frmRearScreen,
                                  ByVal objRearDisplay As cRearDisplay,
                                  ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal bSplitPayment As Boolean, ByVal lCurrentTransNo As Long) As cTransItem
        Dim objTotals As cGetTotalsResult
        Dim objItem As cTransItem
        Dim lSalesMultiplier As Integer
        Dim objTransaction As cTransactionItems
        Dim objLinkedItem As cTransItem
        Dim szLoopAddsz As String
        Dim arsLinkedTracks As ArrayList
        Dim szIDFormat As String

        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "")
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            'Can only be used on a network till
            'Called when a refund pick closed for last
            'seat
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        objItem = New cTransItem()
        objItem.SetEcrDetails(objThisEcr)
        If bSplitPayment = True Then
            objTotals = GetTotals(False)
            objItem.LineType = cTransItem.eLineTypes.eSplitBillFinalLine
            objItem.Description = "Split Bill Final Line"
        Else
            objTotals = GetTotals(True)
            objItem.LineType = cTransItem.eLineTypes.eFinalLine
            objItem.Description = "Final Line"
        End If

        'IMPORTANT - should be kept up to date with that set in sales.cFinalTotal

        objItem.PluWeight = objTotals.m_dTotalServiceCharge
        ' Field mapping: PluWeight holds the service charge and ItemPrice the discounts excluding
        ' service charge. MajorGroup holds covers, PrimaryGroup the PLU count, PrinterGroup the
        ' main media and ModifierNo the change media. StockModifier holds total takings and
        ' DecimalData1 the change given.
        objItem.TotalValue = objTotals.m_dSaleTotal
        objItem.ItemPrice = objTotals.m_dTotalDiscountsExServiceCharge
        objItem.TaxTotalAddOn = objTotals.m_dTotalAddOnTax
        objItem.TaxTotalNonAddOn = objTotals.m_dTotalNonAddOnTax
        objItem.MajorGroup = objTotals.m_lCovers
        objItem.PrimaryGroup = objTotals.m_lPluCount
        objItem.PaidOutReason = objTotals.m_lPaidInOutReasonCode
        objItem.LineSalesType = objTotals.m_eTransactionSalestype
        objItem.PrinterGroup = objTotals.m_lMainMedia
        objItem.ModifierNo = objTotals.m_lChangeMedia
        objItem.StockModifier = objTotals.m_dTotalTakings
        objItem.DecimalData1 = objTotals.m_dChange

        ' Records the clerk ID and ECR number that opened the transaction.
        objItem.LongData1 = objTotals.m_lClerkIDOpened
        objItem.IntData1 = objTotals.m_iEcrOpened

        ' Offset holds the current transaction number; the linked-ID lines below use the same
        ' value.
        objItem.Offset = lCurrentTransNo

        ' TransPos is set to one past the current Transaction's position only when more than one
        ' transaction exists; otherwise it keeps its default.
        If TotalTransactionCount > 1 Then
            objTransaction = Transaction
            If Not objTransaction Is Nothing Then
                objItem.TransPos = objTransaction.TransPos + 1
            End If
        End If
        ' Both refund types give a multiplier of -1, and every other refund type keeps 1. For
        ' example, a back-to-stock refund broadcasts the final line with -1. The multiplier
        ' affects only PushSales, not the stored values.
        lSalesMultiplier = 1
        Select Case RefundFlags.RefundType
            Case cTransItem.eRefundType.eNotRefunded
                lSalesMultiplier = 1
            Case cTransItem.eRefundType.eRefundBackToStock, cTransItem.eRefundType.eRefundNoStock
                lSalesMultiplier = lSalesMultiplier * -1
                objItem.RefundReason = RefundFlags.m_lSelectedReason
        End Select
        objItem.Quantity = 1
        objItem.StockQuantity = 1
        objItem.SalesGroup = 0
        objItem.HiddenOnJournal = True
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.BillNo = BillNo
        objItem.AllowErrorCorrect = False
        objItem.RefundType = RefundFlags.RefundType
        objItem.RefundReason = RefundFlags.m_lSelectedReason
        objItem.PriceLevel = PriceLevel
        InitLineLoyalty(objItem)
        If SeatingArea > 0 Then
            objItem.SeatingArea = SeatingArea
        Else
            objItem.SeatingArea = objThisEcr.DefaultSeatArea
        End If
        ' Nothing is passed for the journal, rear form and display, so the final line is recorded
        ' but never shown.
        PushSales(objSalesBroadcast, objCCTV, objItem, lSalesMultiplier, True, WastageFlags.IsWastage)

        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, "", True, True, Nothing, Nothing, Nothing)

        'Print the linked transaction numbers in the journal
        ' only if transaction is not a split-bill

        If bSplitPayment = False Then
            arsLinkedTracks = LinkedTransactions
            szLoopAddsz = ""
            szIDFormat = ""
            ' Each entry is read as a string and upper-cased with its hyphens removed, so "ab-12"
            ' is stored as "AB12". Nothing or empty entries are skipped.
            For Each deItem As Object In arsLinkedTracks
                szLoopAddsz = deItem
                If Not szLoopAddsz Is Nothing Then
                    If szLoopAddsz.Length > 0 Then
                        szIDFormat = szLoopAddsz.ToUpper
                        szIDFormat = szIDFormat.Replace("-", "")
                        objLinkedItem = New cTransItem
                        objLinkedItem.SetEcrDetails(objThisEcr)
                        objLinkedItem.LineType = cTransItem.eLineTypes.eLinkedTrackGUID
                        objLinkedItem.Offset = lCurrentTransNo
                        If Not objClerk Is Nothing Then
                            objLinkedItem.ClerkSoldItem = objClerk.ClerkID
                        End If
                        objLinkedItem.LineSalesType = GetLineSalesType
                        objLinkedItem.LineSalesMode = GetLineSalesMode(objClerk)
                        objLinkedItem.TotalValue = 0
                        ' These lines use SalesGroup 1 and pass True as the seventh
                        ' AddItemToCollection argument. OutPutLinkedIDs uses SalesGroup 0 and
                        ' False instead.
                        objLinkedItem.SalesGroup = 1
                        objLinkedItem.HiddenOnJournal = True
                        objLinkedItem.AllowErrorCorrect = False
                        objLinkedItem.AltDescription = szIDFormat
                        objLinkedItem.RefundReason = RefundFlags.m_lSelectedReason
                        objLinkedItem.PriceLevel = PriceLevel
                        objLinkedItem.AllowErrorCorrect = False
                        objLinkedItem.RefundType = RefundFlags.RefundType

                        AddItemToCollection(objLinkedItem.Quantity, objLinkedItem.StockQuantity, objLinkedItem.TotalValueIgnoreComps, objLinkedItem, "", True, True, Nothing, Nothing, Nothing)

                    End If
                End If
            Next
        End If

        Return objItem

    End Function
    ''' <summary>
    ''' Writes one hidden zero-value linked-ID line per non-empty LinkedTransactions entry, tagged
    ''' with the given transaction number, without touching any display. LinkedTransactions must not
    ''' be Nothing, because For Each over Nothing throws.
    ''' </summary>
    Private Sub OutPutLinkedIDs(ByVal lCurrentTransNo As Long, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec)
        Dim objItem As cTransItem
        Dim arsLinkedTracks As ArrayList
        Dim szIDFormat As String
        Dim szLoopAddsz As String = ""
        arsLinkedTracks = LinkedTransactions
        szLoopAddsz = String.Empty
        szIDFormat = String.Empty
        For Each deItem As Object In arsLinkedTracks
            szLoopAddsz = deItem
            If Not szLoopAddsz Is Nothing Then
                If szLoopAddsz.Length > 0 Then
                    szIDFormat = szLoopAddsz.ToUpper
                    szIDFormat = szIDFormat.Replace("-", "")
                    objItem = New cTransItem
                    objItem.SetEcrDetails(objThisEcr)
                    objItem.LineType = cTransItem.eLineTypes.eLinkedTrackGUID
                    objItem.Offset = lCurrentTransNo
                    If Not objClerk Is Nothing Then
                        objItem.ClerkSoldItem = objClerk.ClerkID
                    End If
                    objItem.LineSalesType = GetLineSalesType
                    objItem.LineSalesMode = GetLineSalesMode(objClerk)
                    objItem.TotalValue = 0
                    objItem.SalesGroup = 0
                    objItem.HiddenOnJournal = True
                    objItem.AllowErrorCorrect = False
                    objItem.AltDescription = szIDFormat
                    objItem.RefundReason = RefundFlags.m_lSelectedReason
                    objItem.PriceLevel = PriceLevel
                    objItem.AllowErrorCorrect = False
                    objItem.RefundType = RefundFlags.RefundType
                    ' The seventh argument is False here, whereas AddFinalLine passes True for its
                    ' linked lines.
                    AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, "", True, False, Nothing, Nothing, Nothing)

                End If
            End If
        Next
    End Sub

End Class
