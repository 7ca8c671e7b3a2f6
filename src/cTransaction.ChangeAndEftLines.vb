' Builds the non-product lines of a transaction: change, no change given, tax shift, covers, EFT
' gratuity, EFT cash back, charity donation and extra charge. The instance Add methods share one
' pattern: the journal-facing ones first clear the journal, write any pending pickup marker and
' refresh the journal when flagged, then each fills a new cTransItem, broadcasts it with PushSales
' and appends it with AddItemToCollection. The change line also spreads the change amount back
' over the media lines that were paid, and the cash-back line adds a negative media line linked to
' itself. The shared subs fill combo boxes with track-type choices whose item values are 0 for the
' none text, 1 Clerk, 2 Table, 3 Tab and -1 ALL.
Option Strict On

Imports CustomControl

Partial Public Class cTransaction

    ''' <summary>
    ''' Adds a change line for the given change media and records on the matching media lines how
    ''' much of that change belongs to each one. It returns the new change item.
    ''' </summary>
    Public Function AddChangeLine(ByVal objJournal As CustomControl.CustomJournal, ByVal szMainCurrSymbol As String, ByVal objChangeMediaRec As cMediaRec, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal dChange As Double, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal dRoundedPayTotal As Decimal, ByVal dRoundedSaleTotal As Decimal, ByVal szBaseCurrencyType As String) As cTransItem
        ' Runs before the item is built, so the pickup marker and any journal refresh land ahead
        ' of the new line. Each flag is reset once used, so only the next line added does this
        ' work.
        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szMainCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        Dim iQty As Integer = 1
        Dim dStockQty As Double = 1
        Dim dChangeValue As Double = dChange
        Dim colMediaLines As ArrayList
        Dim colMatchedLines As ArrayList
        Dim objMediaLine As cTransItem
        Dim dMediaTotal As Double = 0
        Dim dPayTotal As Decimal
        Dim dSaleTotal As Decimal

        ' For a foreign-currency media with a non-zero rate, the change is recomputed from the
        ' rounded totals rather than the passed base value. Example: pay 50.00 and sale 42.30 at
        ' rate 1.25 give 40.00 and 33.84, so the change is 6.16. When pay does not exceed sale,
        ' dChangeValue keeps dChange.
        If objChangeMediaRec.OtherCurrency AndAlso objChangeMediaRec.m_dExchRate <> 0 Then
            dPayTotal = CDec(Math.Round(CDbl(dRoundedPayTotal) / objChangeMediaRec.m_dExchRate, 2))
            dSaleTotal = CDec(Math.Round(CDbl(dRoundedSaleTotal) / objChangeMediaRec.m_dExchRate, 2))
            If dPayTotal > dSaleTotal Then
                dChangeValue = Math.Round(CDbl(dPayTotal - dSaleTotal), 2)
            End If
        End If

        ' In a negative-type sale both the displayed value and the base change are negated, so the
        ' item and the media-line shares below all carry the refund sign.
        If NegativeTypeSale Then
            iQty = -1
            dStockQty = -1
            objItem.RefundReason = RefundFlags.m_lSelectedReason
            dChangeValue *= -1
            dChange *= -1
        End If

        objItem.LineType = cTransItem.eLineTypes.eChangeLine
        objItem.Offset = objChangeMediaRec.m_lMediaNo
        objItem.SalesGroup = CInt(objChangeMediaRec.MediaType)
        ' TotalValue holds the change in the media's own currency, while MediaBaseValue and
        ' PluWeight keep the base-currency amount dChange.
        objItem.TotalValue = dChangeValue
        objItem.Description = "Change"
        objItem.CurrencySymbol = objChangeMediaRec.CurrencySymbol
        ' The main currency symbol is used only for base-currency media that has no symbol of its
        ' own. The exchange rate is stored only in that branch, so a foreign-currency change line
        ' keeps the item's default rate.
        If objItem.CurrencySymbol.Length = 0 AndAlso Not objChangeMediaRec.OtherCurrency Then
            objItem.CurrencySymbol = szMainCurrSymbol
            objItem.ExchRate = objChangeMediaRec.m_dExchRate
        End If
        objItem.Quantity = iQty
        objItem.MediaBaseValue = dChange
        objItem.PluWeight = dChange
        objItem.RefundType = RefundFlags.RefundType
        objItem.StockQuantity = dStockQty
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.CIDType = objChangeMediaRec.m_iCidTotal
        objItem.AllowErrorCorrect = False
        objItem.QuantityColoumHidden = True
        objItem.PriceLevel = PriceLevel
        If objChangeMediaRec.OtherCurrency Then
            objItem.OtherCurrencyCode = objChangeMediaRec.OtherCurrencyType
        Else
            objItem.OtherCurrencyCode = szBaseCurrencyType
        End If
        ' A positive transaction seating area takes priority. Otherwise the terminal's default
        ' seating area is used.
        If SeatingArea > 0 Then
            objItem.SeatingArea = SeatingArea
        Else
            objItem.SeatingArea = objThisEcr.DefaultSeatArea
        End If

        PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
        ' The journal, rear form and rear display are passed in, so this line is shown to the
        ' operator. This differs from the hidden lines further down, which pass Nothing.
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        ' Share the change out across the media lines paid with this media type
        colMediaLines = GetLineItemsNotCorrected(cTransItem.eLineTypes.eMedia)
        ' Only uncorrected media lines whose SalesGroup equals this media type share the change.
        ' dMediaTotal sums their base values and is used as the weight for each share.
        colMatchedLines = New ArrayList
        For Each objMediaLine In colMediaLines
            If objMediaLine.SalesGroup = CInt(objChangeMediaRec.MediaType) Then
                colMatchedLines.Add(objMediaLine)
                dMediaTotal += objMediaLine.MediaBaseValue
            End If
        Next

        ' If nothing was paid with this media type, the whole change is charged to the last
        ' uncorrected media line. When there are no media lines at all, no ChangeValue is set
        ' anywhere.
        If colMatchedLines.Count = 0 AndAlso colMediaLines.Count > 0 Then
            objMediaLine = CType(colMediaLines(colMediaLines.Count - 1), cTransItem)
            colMatchedLines.Add(objMediaLine)
            dMediaTotal += objMediaLine.MediaBaseValue
        End If

        ' Each line except the last gets its proportional share rounded down to two places. The
        ' last line gets whatever is left, so the shares always add up to dChange. Example: 1.00
        ' change over three 10.00 lines gives 0.33, 0.33 and then 0.34. If dMediaTotal is 0, every
        ' share is 0 and the last line takes the full amount.
        If colMatchedLines.Count > 0 Then
            ' The remainder is kept as Decimal so that repeated subtraction does not build up
            ' binary floating-point error before the final round to two places.
            Dim dRemaining As Decimal = CDec(dChange)
            Dim dShare As Double
            For iIndex As Integer = 0 To colMatchedLines.Count - 1
                objMediaLine = CType(colMatchedLines(iIndex), cTransItem)
                If dMediaTotal <> 0 Then
                    dShare = objMediaLine.MediaBaseValue / dMediaTotal
                Else
                    dShare = 0
                End If
                If iIndex = colMatchedLines.Count - 1 Then
                    objMediaLine.ChangeValue = CDbl(Math.Round(dRemaining, 2))
                Else
                    objMediaLine.ChangeValue = cUtilities.RoundDown(dChange * dShare, 2)
                End If
                dRemaining = CDec(dRemaining - objMediaLine.ChangeValue)
            Next
        End If

        ' The journal is refreshed once here, after the change line has been added and the media
        ' lines have been updated.
        If objJournal IsNot Nothing Then
            objJournal.SafeUpdate()
        End If
        Return objItem
    End Function

    ''' <summary>
    ''' Records change that was owed but not handed over. The line is hidden on the journal and is
    ''' added without any display targets. Unlike the other Add methods, it does not clear the
    ''' journal or write the pickup marker.
    ''' </summary>
    Public Function AddNoChangeGiven(ByVal objJournal As CustomControl.CustomJournal, ByVal objChangeMediaRec As cMediaRec, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal dNoChangeVal As Double, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal lCIDToUse As Long, ByVal objCCTV As cCCTVDevice) As cTransItem
        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        Dim iQty As Integer = 1
        Dim dStockQty As Double = 1
        ' The sign is flipped before conversion, so both the converted TotalValue and the
        ' unconverted MediaBaseValue carry the refund sign.
        If NegativeTypeSale Then
            iQty = -1
            dStockQty = -1
            objItem.RefundReason = RefundFlags.m_lSelectedReason
            dNoChangeVal *= -1
        End If

        Dim dValue As Double = dNoChangeVal
        ' For a foreign-currency media, TotalValue is the base amount divided by the rate and
        ' rounded to two places. Example: 5.00 at rate 2 gives 2.50. A zero rate leaves the value
        ' unconverted, but that rate is still stored on the item.
        If objChangeMediaRec.OtherCurrency Then
            If objChangeMediaRec.m_dExchRate <> 0 Then
                dValue = dNoChangeVal / objChangeMediaRec.m_dExchRate
                dValue = Math.Round(dValue, 2)
            End If
            objItem.ExchRate = objChangeMediaRec.m_dExchRate
        End If

        objItem.LineType = cTransItem.eLineTypes.eNoChangeGiven
        objItem.Offset = objChangeMediaRec.m_lMediaNo
        objItem.SalesGroup = CInt(objChangeMediaRec.MediaType)
        objItem.TotalValue = dValue
        objItem.CurrencySymbol = objChangeMediaRec.CurrencySymbol
        ' Base-currency media without a symbol also takes the media's rate. Unlike the change
        ' line, no fallback currency symbol is applied here.
        If objItem.CurrencySymbol.Length = 0 AndAlso Not objChangeMediaRec.OtherCurrency Then
            objItem.ExchRate = objChangeMediaRec.m_dExchRate
        End If
        objItem.AllowErrorCorrect = False
        ' MajorGroup carries the current bill number rather than a product group.
        objItem.MajorGroup = CInt(m_lBillNo)
        objItem.Description = String.Empty
        objItem.PriceLevel = PriceLevel
        objItem.RefundType = RefundFlags.RefundType
        objItem.Quantity = iQty
        objItem.StockQuantity = dStockQty
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.MediaBaseValue = dNoChangeVal
        objItem.PluWeight = dNoChangeVal
        ' A caller-supplied CID of 0 or above overrides the media's own CID total. Passing -1
        ' keeps the media's value.
        If lCIDToUse > -1 Then
            objItem.CIDType = CInt(lCIDToUse)
        Else
            objItem.CIDType = objChangeMediaRec.m_iCidTotal
        End If
        objItem.HiddenOnJournal = True

        PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, Nothing, Nothing, Nothing)
        Return objItem
    End Function

    ''' <summary>
    ''' Adds a zero-value, hidden tax-shift marker only when the shift number is positive and a
    ''' clerk is given. In any other case it returns Nothing and leaves both the journal and the
    ''' transaction untouched.
    ''' </summary>
    Public Function AddTaxShift(ByVal objJournal As CustomControl.CustomJournal, ByVal iTaxShiftNo As Integer, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal szCurrencySymbol As String, ByVal objRearScreen As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szTaxID As String, ByVal iReceiptCopies As Integer, ByVal lClerkManagerOverride As Long, ByRef objRearForm As CustomControl.frmRearScreen) As cTransItem
        Dim objItem As cTransItem = Nothing
        If iTaxShiftNo > 0 AndAlso objClerk IsNot Nothing Then
            ClearJournalProc(objJournal, objRearForm)
            If m_bWritePickupMarker Then
                AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
                m_bWritePickupMarker = False
            End If
            If m_bRefreshJournalOnNextKey Then
                FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
                m_bRefreshJournalOnNextKey = False
            End If

            ' Marks the transaction for a sub-adjustment recalculation, because a tax shift can
            ' change what the adjustments work out to.
            Transaction.NeedSubAdjustmentRecalc = True
            objItem = New cTransItem
            objItem.SetEcrDetails(objThisEcr)
            objItem.LineType = cTransItem.eLineTypes.eTaxShiftLine
            objItem.Offset = iTaxShiftNo
            objItem.SalesGroup = 0
            objItem.TotalValue = 0
            objItem.AllowErrorCorrect = False
            objItem.MajorGroup = 0
            objItem.Description = "Tax Shift: " & CStr(iTaxShiftNo)
            objItem.PriceLevel = PriceLevel
            objItem.RefundType = RefundFlags.RefundType
            objItem.Quantity = 1
            objItem.ClerkManagerOverride = lClerkManagerOverride
            objItem.StockQuantity = 1
            objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
            objItem.LineSalesMode = GetLineSalesMode(objClerk)
            objItem.LineSalesType = GetLineSalesType
            objItem.QuantityColoumHidden = True
            objItem.ValueColoumHidden = True
            objItem.HiddenOnJournal = True
            ' AltDescription holds the supplied tax ID, and ReceiptCopies stores how many receipt
            ' copies the caller asked for.
            objItem.AltDescription = szTaxID
            objItem.ReceiptCopies = iReceiptCopies

            PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
            AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, Nothing, Nothing, Nothing)
        End If
        Return objItem
    End Function

    ''' <summary>
    ''' Records a change in covers as a hidden line whose quantity is the difference from the
    ''' current count, not the new total. The journal is cleared and its covers display is updated
    ''' even when the count does not change.
    ''' </summary>
    Public Function AddCovers(ByVal objJournal As CustomControl.CustomJournal, ByVal iCovers As Integer, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal szCurrencySymbol As String, ByVal objRearScreen As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByRef objRearForm As CustomControl.frmRearScreen, ByVal bUnattended As Boolean) As cTransItem
        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        ' iCovers is the new absolute total. Example: current 4 and new 6 give a line of +2
        ' ("COVERS: 2"), while current 4 and new 3 give -1.
        Dim iCurrentCovers As Integer = Covers(False)
        Dim iCoverChange As Integer = iCovers - iCurrentCovers
        If objJournal IsNot Nothing Then
            objJournal.Covers = iCovers
        End If

        Dim objItem As cTransItem = Nothing
        ' When the count is unchanged, no line is added and Nothing is returned.
        If iCoverChange <> 0 Then
            Transaction.NeedSubAdjustmentRecalc = True
            objItem = New cTransItem
            objItem.SetEcrDetails(objThisEcr)
            objItem.LineType = cTransItem.eLineTypes.eCovers
            objItem.Offset = 0
            objItem.ClerkManagerOverride = lClerkManagerOverride
            objItem.SalesGroup = 0
            objItem.TotalValue = 0
            objItem.AllowErrorCorrect = False
            objItem.MajorGroup = 0
            objItem.Description = "COVERS: " & CStr(iCoverChange)
            objItem.PriceLevel = PriceLevel
            objItem.RefundType = RefundFlags.RefundType
            objItem.Quantity = iCoverChange
            objItem.StockQuantity = iCoverChange
            objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
            objItem.LineSalesMode = GetLineSalesMode(objClerk)
            objItem.LineSalesType = GetLineSalesType
            objItem.QuantityColoumHidden = True
            objItem.ValueColoumHidden = True
            objItem.HiddenOnJournal = True

            PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
            AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, Nothing, Nothing, Nothing)
        End If
        Return objItem
    End Function

    ''' <summary>
    ''' Adds the tip taken on an EFT payment as a visible line counted in the subtotal. Quantity is
    ''' always 1 and the value is used exactly as passed, so a refund does not change its sign here.
    ''' </summary>
    Public Function AddEFTGratuity(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal dGratuityValue As Double, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal eSource As cTransItem.eAddSource, ByVal szTransactionRef As String) As cTransItem
        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eEFTGratuity
        objItem.Offset = 0
        objItem.TotalValue = dGratuityValue
        objItem.Description = "Gratuity"
        objItem.PriceLevel = PriceLevel
        objItem.TransactionRef = szTransactionRef
        ' The global option can suppress currency symbols on item lines. In that case
        ' CurrencySymbol keeps the item's default.
        If Not cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) Then
            objItem.CurrencySymbol = szCurrSymbol
        End If
        objItem.AddSource = eSource
        objItem.Quantity = 1
        objItem.StockQuantity = 1
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.CIDType = 0
        objItem.AddToSubTotal = True
        objItem.AllowErrorCorrect = False
        objItem.QuantityColoumHidden = True
        objItem.RefundType = RefundFlags.RefundType

        PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        Return objItem
    End Function

    ''' <summary>
    ''' Adds an EFT cash-back line that is kept out of the subtotal, then adds a negative media line
    ''' for the cash paid out and links that media line back to this item.
    ''' </summary>
    Public Function AddEFTCashBack(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal dCashBackValue As Double, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal iCashBackMediaNo As Integer, ByVal lMediaSeqNo As Long, ByVal szCardToken As String, ByVal objEFTMedia As cMediaRec, ByVal iCardPointsUsed As Integer, ByVal dCardCashUsed As Double, ByVal bCashBackPrintsExtraReceipt As Boolean, ByVal lClerkManagerOverride As Long, ByVal szTransactionRef As String, ByVal lEcrlocation As Long, ByVal eSource As cTransItem.eAddSource, ByVal bAllowErrorCorrect As Boolean, ByVal szBaseCurrencyType As String) As cTransItem
        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objItem As New cTransItem
        objItem.AddSource = eSource
        objItem.SetEcrDetails(objThisEcr)
        objItem.EcrLocationSoldAt = CInt(lEcrlocation)
        objItem.LineType = cTransItem.eLineTypes.eEFTCashBack
        objItem.Offset = 0
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.TotalValue = dCashBackValue
        objItem.Description = "CashBack"
        objItem.PriceLevel = PriceLevel
        If Not cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) Then
            objItem.CurrencySymbol = szCurrSymbol
        End If

        Dim iQty As Integer = 1
        Dim dStockQty As Double = 1
        Dim dMediaValue As Double
        Dim objCashMediaRec As cMediaRec
        Dim objMedia As cMedia

        ' Trace for a refund: with eRefundNoStock or eRefundBackToStock, the quantity is set to -1
        ' and then multiplied by -1, ending at +1. With any other refund type it stays 1 and
        ' becomes -1. Outside a refund it is 1.
        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    iQty = -1
                    dStockQty = -1
                    objItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    iQty = -1
                    dStockQty = -1
                    objItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select
            iQty = iQty * -1
            dStockQty *= -1
        End If

        objItem.Quantity = iQty
        objItem.StockQuantity = dStockQty
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.CIDType = 0
        ' Cash back is kept out of the subtotal, unlike the gratuity and charity lines. The
        ' balancing media line added below carries the cash paid out.
        objItem.AddToSubTotal = False
        objItem.AllowErrorCorrect = bAllowErrorCorrect
        objItem.QuantityColoumHidden = True
        objItem.ExtraReceiptNeeded = bCashBackPrintsExtraReceipt
        objItem.RefundType = RefundFlags.RefundType

        PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        ' The media value is the negated cash back, rounded to four places. Example: 20.00 cash
        ' back gives a media line of -20.00.
        dMediaValue = dCashBackValue * -1
        dMediaValue = Math.Round(dMediaValue, 4)
        objCashMediaRec = Nothing
        ' The media to pay the cash out with is chosen in this order: the configured media number
        ' when positive and found in the cache, then the cash media, then the EFT media that was
        ' passed in.
        objMedia = New cMedia
        If iCashBackMediaNo > 0 Then
            objCashMediaRec = objMedia.FindCache(iCashBackMediaNo)
        End If
        If objCashMediaRec Is Nothing Then
            objCashMediaRec = objMedia.CashMedia
        End If
        If objCashMediaRec Is Nothing Then
            objCashMediaRec = objEFTMedia
        End If

        ' When a media record is found, the cash-back item is hidden on the receipt and the new
        ' media line gets this item's key as its LinkedItemKey. With no media record, the
        ' cash-back line stays visible on the receipt and no media line is added.
        If objCashMediaRec IsNot Nothing Then
            objItem.HiddenOnReceipt = True
            Dim dtNoDate As Date = cUtilities.MakeDate(1, 1, 1900, 0, 0, 0)
            AddMediaSubFunction(objJournal, szCurrSymbol, objCashMediaRec, dMediaValue, objClerk, objThisEcr, objRearForm, objRearDisplay, objSalesBroadcast, -1L, String.Empty, 0.0, objCCTV, dtNoDate, String.Empty, lMediaSeqNo, szCardToken, False, String.Empty, String.Empty, iCardPointsUsed, dCardCashUsed, 0L, lClerkManagerOverride, szTransactionRef, 1, False, lEcrlocation, 0, eSource, String.Empty, True, String.Empty, 0L, String.Empty, 0, 0L, cKeyboardWedge.ReaderTypes.eUnknown, String.Empty, szBaseCurrencyType, FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, String.Empty, String.Empty, String.Empty, Date.MinValue, String.Empty, String.Empty, String.Empty, 0L, String.Empty).LinkedItemKey = objItem.Key
        Else
            objItem.HiddenOnReceipt = False
        End If
        Return objItem
    End Function

    ''' <summary>
    ''' Fills the combo with the none entry, Clerk, Table, Tab and an ALL entry whose value is -1.
    ''' Any existing items are cleared first.
    ''' </summary>
    Public Shared Sub InitTrackTypeComboWithALL(ByRef objCombo As CustomControl.ComboBoxEx2, ByVal szNoneText As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        objCombo.Items.Add(New CustomControl.ComboBoxExItem(szNoneText, 0L))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Clerk", 1L))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Table", 2L))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Tab", 3L))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("ALL", -1L))
    End Sub

    ''' <summary>
    ''' Same list as the ALL variant but without the -1 entry, for a ComboBoxEx2.
    ''' </summary>
    Public Shared Sub InitTrackTypeCombo(ByRef objCombo As CustomControl.ComboBoxEx2, ByVal szNoneText As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        objCombo.Items.Add(New CustomControl.ComboBoxExItem(szNoneText, 0L))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Clerk", 1L))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Table", 2L))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Tab", 3L))
    End Sub

    ''' <summary>
    ''' The overload for ComboBoxEx goes through a DirectCast to the Windows Forms ComboBox to reach
    ''' its Items collection. The values are the same as in the ComboBoxEx2 version.
    ''' </summary>
    Public Shared Sub InitTrackTypeCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Clear()
        objCombo.AddCol(1, 500)
        DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Add(New CustomControl.ComboBoxExItem(szNoneText, 0L))
        DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Add(New CustomControl.ComboBoxExItem("Clerk", 1L))
        DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Add(New CustomControl.ComboBoxExItem("Table", 2L))
        DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Add(New CustomControl.ComboBoxExItem("Tab", 3L))
    End Sub

    ''' <summary>
    ''' Offers only Table and Tab, keeping the values 2 and 3 so selections match the other
    ''' track-type combos. The none entry is added only when its text is not empty.
    ''' </summary>
    Public Shared Sub InitTrackTypeComboTableTab(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Clear()
        objCombo.AddCol(1, 500)
        If szNoneText.Length > 0 Then
            DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Add(New CustomControl.ComboBoxExItem(szNoneText, 0L))
        End If
        DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Add(New CustomControl.ComboBoxExItem("Table", 2L))
        DirectCast(objCombo, System.Windows.Forms.ComboBox).Items.Add(New CustomControl.ComboBoxExItem("Tab", 3L))
    End Sub

    ''' <summary>
    ''' Adds a charity donation taken through EFT as a line counted in the subtotal. Refund signs
    ''' follow the same trace as cash back: the two named refund types end at +1, and any other
    ''' refund type ends at -1.
    ''' </summary>
    Public Function AddEFTCharityDonation(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal dCharityDonationValue As Double, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal eSource As cTransItem.eAddSource, ByVal bAllowErrorCorrect As Boolean, ByVal iRoundMethod As Integer) As cTransItem
        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objItem As New cTransItem
        objItem.AddSource = eSource
        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eEFTCharityDonation
        objItem.Offset = 0
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.TotalValue = dCharityDonationValue
        objItem.Description = "Charity Donation"
        objItem.PriceLevel = PriceLevel
        If Not cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) Then
            objItem.CurrencySymbol = szCurrSymbol
        End If

        Dim iQty As Integer = 1
        Dim dStockQty As Double = 1
        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    iQty = -1
                    dStockQty = -1
                    objItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    iQty = -1
                    dStockQty = -1
                    objItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select
            iQty = iQty * -1
            dStockQty *= -1
        End If

        objItem.Quantity = iQty
        objItem.StockQuantity = dStockQty
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.CIDType = 0
        objItem.AddToSubTotal = True
        objItem.AllowErrorCorrect = bAllowErrorCorrect
        objItem.QuantityColoumHidden = True
        objItem.RefundType = RefundFlags.RefundType
        ' IntData1 carries the caller's rounding method, which is stored on the item and not used
        ' in this method.
        objItem.IntData1 = iRoundMethod

        PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        Return objItem
    End Function

    ''' <summary>
    ''' Adds a caller-described charge with a caller-given quantity and amount, counted in the
    ''' subtotal and never zero-rated for tax.
    ''' </summary>
    Public Function AddExtraCharge(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal iQty As Integer, ByVal dAmount As Double, ByVal szDescription As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long) As cTransItem
        ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim dStockQty As Double = iQty
        Dim dValue As Double = dAmount
        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        ' Any refund negates the quantity, stock quantity and value, whatever the refund type.
        ' Example: quantity 2 at 3.50 in a refund becomes -2 and -3.50.
        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select
            iQty = iQty * -1
            dStockQty *= -1
            dValue *= -1
        End If

        objItem.LineType = cTransItem.eLineTypes.eExtraCharge
        objItem.Offset = 0
        objItem.TotalValue = dValue
        objItem.Description = szDescription
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.PriceLevel = PriceLevel
        If Not cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) Then
            objItem.CurrencySymbol = szCurrSymbol
        End If
        objItem.Quantity = iQty
        objItem.StockQuantity = dStockQty
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.CIDType = 0
        objItem.AddToSubTotal = True
        objItem.ZeroTaxItem = False
        objItem.RefundType = RefundFlags.RefundType
        ' This assignment is unconditional, so RefundReason ends up as the selected reason even
        ' outside a refund, overriding the Select Case above.
        objItem.RefundReason = RefundFlags.m_lSelectedReason

        PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        Return objItem
    End Function

End Class
