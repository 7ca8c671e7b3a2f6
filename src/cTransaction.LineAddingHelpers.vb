Imports CustomControl

Partial Public Class cTransaction

#Region "Sale details"

    ''' <summary>
    ''' The lines of the bill at the current TransactionPos. The bill is created when it does not
    ''' exist yet, so this never returns Nothing.
    ''' </summary>
    Public ReadOnly Property TransItems() As cCollection
        Get
            Return Transaction.Items
        End Get
    End Property

    ''' <summary>
    ''' Every bill held by this sale, one cTransactionItems per TransactionPos. Empty when none.
    ''' </summary>
    Public Function GetTransactions() As ArrayList
        If m_collTransactions Is Nothing Then Return New ArrayList
        Return m_collTransactions.Items
    End Function

    Public ReadOnly Property ClerkCreatedSale() As Long
        Get
            Return m_lClerkIDCreated
        End Get
    End Property

    Public ReadOnly Property TimeCreated() As DateTime
        Get
            Return m_dtTimeCreated
        End Get
    End Property

    ''' <summary>
    ''' 0 means no seat is selected, so lines go on the shared bill.
    ''' </summary>
    Public Property CurrentSeatNo() As Integer
        Get
            Return m_iCurrentSeatNo
        End Get
        Set(ByVal Value As Integer)
            m_iCurrentSeatNo = Value
        End Set
    End Property

    ''' <summary>
    ''' A year of 1900 or earlier means no bill has been printed.
    ''' </summary>
    Public Property BillPrintTime() As DateTime
        Get
            Return m_dtBillPrintTime
        End Get
        Set(ByVal Value As DateTime)
            m_dtBillPrintTime = Value
        End Set
    End Property

    Public Property LastStoredTime() As DateTime
        Get
            Return m_dtLastStoredTime
        End Get
        Set(ByVal Value As DateTime)
            m_dtLastStoredTime = Value
        End Set
    End Property

    Public Property LastStoredClerk() As Long
        Get
            Return m_lLastStoredClerk
        End Get
        Set(ByVal Value As Long)
            m_lLastStoredClerk = Value
        End Set
    End Property

    Public Property LastEcrStored() As Integer
        Get
            Return m_iLastEcrStored
        End Get
        Set(ByVal Value As Integer)
            m_iLastEcrStored = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the current bill holds a live PLU line for lPluNo.
    ''' </summary>
    Public Function HasSoldPlu(ByVal lPluNo As Long) As Boolean
        For Each objItem As cTransItem In TransItems.Items
            If objItem IsNot Nothing AndAlso Not objItem.ErrorCorrected AndAlso _
               objItem.LineType = cTransItem.eLineTypes.ePLU AndAlso objItem.Offset = lPluNo Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#Region "Adding lines"

    ''' <summary>
    ''' With bAddToSales a copy of the line carrying iQty, dStockQty and dValue is queued in the
    ''' journal items for the sales totals and the journal file. With bAddToTransaction the line
    ''' itself joins the current bill after szInsertAfterKey (empty or Nothing appends) and is shown
    ''' on the journal and the customer displays.
    ''' </summary>
    Private Sub AddItemToCollection(ByVal iQty As Integer, ByVal dStockQty As Double, ByVal dValue As Double, _
                                    ByVal objItem As cTransItem, ByVal szInsertAfterKey As String, _
                                    ByVal bAddToSales As Boolean, ByVal bAddToTransaction As Boolean, _
                                    ByVal objJournal As CustomJournal, ByRef objRearForm As frmRearScreen, _
                                    ByVal objRearDisplay As cRearDisplay)
        If szInsertAfterKey Is Nothing Then szInsertAfterKey = String.Empty

        If bAddToSales Then AddToSalesArray(objItem, dValue, iQty, dStockQty)

        If bAddToTransaction Then
            If szInsertAfterKey.Length > 0 Then
                TransItems.AddItemAfter(objItem.Key, objItem, szInsertAfterKey)
            Else
                TransItems.AddItem(objItem.Key, objItem)
            End If
            AddToJournal(objJournal, objItem, True, True, szInsertAfterKey, objRearForm, objRearDisplay, eJournalAddTypes.eAll)
        End If
    End Sub

    ''' <summary>
    ''' Queues a copy of the line, keyed like it, in the journal items. A change of value alone
    ''' is queued with no quantity, so the item is not counted twice.
    ''' </summary>
    Private Sub AddToSalesArray(ByVal objItem As cTransItem, ByVal dValue As Double, _
                                Optional ByVal iQty As Integer = 0, Optional ByVal dStockQty As Double = 0)
        Dim objCopy As cTransItem = CType(objItem.Clone, cTransItem)
        objCopy.Quantity = iQty
        objCopy.StockQuantity = dStockQty
        objCopy.TotalValue = dValue
        m_collJournalItems.Add(objCopy)
    End Sub

    ''' <summary>
    ''' Adds a manual entry, such as a seat area change, to this sale's journal items, where the
    ''' shared cJournalFile.AddJournalEntry writes one straight away.
    ''' </summary>
    Public Sub AddJournalEntry(ByVal szText As String, ByVal eType As eManualJournalTypes, ByVal objThisEcr As cECRRec, _
                               ByVal objClerk As cClerkRec, ByVal iSalesGroup As Integer, ByVal lClerkManagerOverride As Long)
        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineType = cTransItem.eLineTypes.eManualJournalEntry
        objItem.Offset = eType
        objItem.SalesGroup = iSalesGroup
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.Description = szText
        AddItemToCollection(0, 0, 0, objItem, String.Empty, True, False, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Adds the line for one tax rate's totals. Add-on tax is owed on top, so such a line joins
    ''' the subtotal; tax included in the prices is shown for information only. The line shows on
    ''' the journal when the rate says so, or always when the journal shows the subtotal then tax.
    ''' A rate with no tax on this sale adds nothing and gives Nothing.
    ''' </summary>
    Private Function AddTaxItem(ByVal objJournal As CustomJournal, ByVal szCurrSymbol As String, ByVal objTaxRatesRec As cTaxRatesRec, _
                                ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As frmRearScreen, _
                                ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, _
                                ByVal objCCTV As cCCTVDevice, ByVal eJournalDisplay As cOptionsRec.eJournalDisplay) As cTransItem
        If objTaxRatesRec.TotalTax = 0 Then Return Nothing
        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eTaxValueLine
        objItem.Offset = objTaxRatesRec.m_lTaxNo
        objItem.TaxNo = objTaxRatesRec.m_lTaxNo
        objItem.Description = objTaxRatesRec.Description
        objItem.Quantity = 1
        objItem.TotalValue = objTaxRatesRec.TotalTax
        objItem.TaxTotalAddOn = objTaxRatesRec.TotalAddOnTax
        objItem.TaxTotalNonAddOn = objTaxRatesRec.TotalNonAddOnTax
        objItem.StockModifier = objTaxRatesRec.m_dBaseValueUsed
        objItem.AddToSubTotal = (objTaxRatesRec.m_dTotalAddOnTax <> 0)
        objItem.HiddenOnJournal = Not (objTaxRatesRec.m_bShowOnJournal OrElse eJournalDisplay = cOptionsRec.eJournalDisplay.eSubTotalThenTax)
        objItem.HiddenOnReceipt = Not objTaxRatesRec.ShowOnReceipt
        objItem.QuantityColoumHidden = True
        objItem.AllowErrorCorrect = False
        StampNewLine(objItem, szCurrSymbol, objClerk)

        PushSales(objSalesBroadcast, objCCTV, objItem, 0, False, WastageFlags.IsWastage)
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        Return objItem
    End Function

    ''' <summary>
    ''' Gives a new line the currency symbol (unless the option hides it), the clerk, the sales
    ''' mode and type and the current price level.
    ''' </summary>
    Private Sub StampNewLine(ByVal objItem As cTransItem, ByVal szCurrSymbol As String, ByVal objClerk As cClerkRec)
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objItem.CurrencySymbol = szCurrSymbol
        End If
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.PriceLevel = PriceLevel
    End Sub

    ''' <summary>
    ''' Sets the price level for the lines that follow. bOnceOnly keeps it until the next item and
    ''' stores the current level, or the till's default when none is set, to return to. Otherwise,
    ''' unless this is that return, the level and bTimed become the sale's base.
    ''' </summary>
    Public Sub SetPriceLevel(ByRef objStatusBarBottom As CustomControl.StatusBarControl, ByVal bOnceOnly As Boolean, _
                             ByVal iPriceLevel As Integer, ByVal bTimed As Boolean, ByVal objThisEcr As cECRRec, _
                             ByVal bFromRevertBack As Boolean)
        If m_objRevertBackPriceLevel Is Nothing Then m_objRevertBackPriceLevel = New cRevertBack
        m_objRevertBackPriceLevel.Reset()

        If bOnceOnly Then
            If m_iCurrentPriceLevel < 1 Then
                m_objRevertBackPriceLevel.BackToOffset = objThisEcr.DefaultPriceLevel
            Else
                m_objRevertBackPriceLevel.BackToOffset = m_iCurrentPriceLevel
            End If
        ElseIf Not bFromRevertBack Then
            m_iBasePriceLevel = iPriceLevel
            m_bBasePriceLevelIsTimed = bTimed
        End If

        m_iCurrentPriceLevel = iPriceLevel
    End Sub

#End Region

#Region "Adjustments"

    ''' <summary>
    ''' Lists the live adjustment lines linked to objItem, each once. The arrays come in with one
    ''' empty slot and leave holding exactly iCount entries: the adjustment keys in szKeys and the
    ''' lines in arrAdjustments.
    ''' </summary>
    Private Sub AdjustmentListForPlus(ByVal objItem As cTransItem, ByRef szKeys() As String, _
                                      ByRef arrAdjustments() As cTransItem, ByRef iCount As Integer)
        For Each objTotal As cAdjustmentTotal In objItem.AdjustMentKeys.Items
            If objTotal IsNot Nothing AndAlso Not objTotal.bCorrected AndAlso Array.IndexOf(szKeys, objTotal.szKey) < 0 Then
                Dim objAdjustment As cTransItem = FindItem(objTotal.szKey)
                If objAdjustment IsNot Nothing AndAlso Not objAdjustment.ErrorCorrected Then
                    ReDim Preserve szKeys(iCount)
                    ReDim Preserve arrAdjustments(iCount)
                    szKeys(iCount) = objTotal.szKey
                    arrAdjustments(iCount) = objAdjustment
                    iCount += 1
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the line for an adjustment triggered iQty times, worth dValue in all, under the key
    ''' szAdjustGUID that its shares on the PLU lines already carry, and queues the hidden
    ''' discount entries for those shares.
    ''' </summary>
    Private Function AddAdjustment(ByVal objJournal As CustomJournal, ByVal szCurrSymbol As String, ByVal iQty As Integer, _
                                   ByVal dValue As Double, ByVal szAdjustGUID As String, ByVal objAdjustment As cAdjustmentsItem, _
                                   ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal bAutoTriggered As Boolean, _
                                   ByVal objWatch As cAdjustmentWatchesItem, ByRef objRearForm As frmRearScreen, _
                                   ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, _
                                   ByVal bFromSubTotal As Boolean, ByVal lReasonCode As Long, ByVal bFromCoverEntry As Boolean, _
                                   ByVal objCCTV As cCCTVDevice, ByVal szVoucherCode As String, ByVal dLoyPts As Decimal, _
                                   ByVal eVoucherSystem As FunctionFlags.cRedeemWebVoucher.enumVoucherSystem, _
                                   ByVal szLoyCardNo As String, ByVal lSchemeNo As Long, ByVal lClerkManagerOverride As Long, _
                                   ByVal bRedeemVoucherAtEnd As Boolean, ByVal eRewardType As cTransItem.enumAdjustmentRewardType, _
                                   ByVal lEcrLocation As Long, ByVal iUsePoints As Integer, ByVal bTestItem As Boolean, _
                                   ByVal szAppPath As String, ByVal szCallingProc As String) As cTransItem
        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        objItem.Key = szAdjustGUID
        objItem.EcrLocationSoldAt = CInt(lEcrLocation)
        objItem.LineType = cTransItem.eLineTypes.eAdjustment
        objItem.Offset = objAdjustment.m_lAdjustMentNo
        objItem.AdjustmentNo = objAdjustment.m_lAdjustMentNo
        objItem.AdjustmentReason = lReasonCode
        objItem.Description = objAdjustment.Description(False)
        objItem.Quantity = iQty
        objItem.StockQuantity = iQty
        objItem.TotalValue = dValue
        StampNewLine(objItem, szCurrSymbol, objClerk)
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.AddToSubTotal = True
        objItem.RefundType = RefundFlags.RefundType
        objItem.RefundReason = RefundFlags.m_lSelectedReason
        objItem.IsServiceCharge = objAdjustment.m_bServiceCharge
        objItem.NotToBeUsedWithOtherAdjustments = objAdjustment.m_bNotToBeUsedWithOtherAdjustments
        objItem.DontRecalcAdjustmentAtSubTotal = objAdjustment.m_bDontRecalcAtSubTotal
        objItem.ExtraReceiptNeeded = objAdjustment.m_bExtraReceipt
        objItem.AutoAddedLine = bAutoTriggered
        objItem.SubTotalAppliedAdjustment = bFromSubTotal
        objItem.CoversAppliedAdjustment = bFromCoverEntry
        objItem.VoucherCodeUsed = szVoucherCode
        objItem.VoucherSystem = eVoucherSystem
        objItem.RedeemVoucherAtEnd = bRedeemVoucherAtEnd
        objItem.CardNoUsed = szLoyCardNo
        objItem.SchemeNoUsed = lSchemeNo
        objItem.BonusPoints = dLoyPts
        objItem.CardPointsUsed = iUsePoints
        objItem.AdjustmentRewardType = eRewardType
        objItem.AdjustmentTestItem = bTestItem

        ' A test line is taken out again by the caller, so it records no sales.
        If Not bTestItem Then PushSales(objSalesBroadcast, objCCTV, objItem, 0, False, WastageFlags.IsWastage)
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, Not bTestItem, True, objJournal, objRearForm, objRearDisplay)
        If Not bTestItem Then AddPluDiscEntry(objJournal, objItem.Offset, szAdjustGUID, lReasonCode, objItem.TotalValue, objItem.IsServiceCharge, objItem.ClerkSoldItem, objThisEcr, szAppPath, szCallingProc)

        Return objItem
    End Function

    ''' <summary>
    ''' Adds a moved adjustment line whose share of objPLUItem is objTotal, keyed by the line.
    ''' </summary>
    Private Sub AddAdjustment(ByVal objAdjustmentItem As cTransItem, ByVal objPLUItem As cTransItem, ByVal objTotal As cAdjustmentTotal, _
                              ByVal objJournal As CustomJournal, ByVal bAddToSales As Boolean, ByVal lClerk As Long, _
                              ByRef objRearForm As frmRearScreen, ByVal eRewardType As cTransItem.enumAdjustmentRewardType, _
                              ByVal objThisEcr As cECRRec)
        objAdjustmentItem.ClerkSoldItem = lClerk
        objAdjustmentItem.AdjustmentRewardType = eRewardType
        objPLUItem.AddAdjustMentTotal(objTotal.szKey, objTotal)
        If bAddToSales Then AddPluDiscLine(objPLUItem, objTotal, objAdjustmentItem, objThisEcr)
        AddItemToCollection(objAdjustmentItem.Quantity, objAdjustmentItem.StockQuantity, objAdjustmentItem.TotalValueIgnoreComps, _
                            objAdjustmentItem, String.Empty, bAddToSales, True, objJournal, objRearForm, Nothing)
    End Sub

    ''' <summary>
    ''' Adds a moved adjustment line together with its shares of objPLUItem, each total in
    ''' arrTotals being keyed by the line.
    ''' </summary>
    Private Sub AddAdj2(ByVal szAppPath As String, ByVal objJournal As CustomJournal, ByVal objAdjustmentItem As cTransItem, _
                        ByVal arrTotals As ArrayList, ByVal objPLUItem As cTransItem, ByVal bAddToSales As Boolean, _
                        ByRef objClerk As cClerkRec, ByVal objThisEcr As cECRRec)
        objAdjustmentItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        For Each objTotal As cAdjustmentTotal In arrTotals
            objPLUItem.AddAdjustMentTotal(objTotal.szKey, objTotal)
            If bAddToSales Then AddPluDiscLine(objPLUItem, objTotal, objAdjustmentItem, objThisEcr)
        Next
        AddItemToCollection(objAdjustmentItem.Quantity, objAdjustmentItem.StockQuantity, objAdjustmentItem.TotalValueIgnoreComps, _
                            objAdjustmentItem, String.Empty, bAddToSales, True, objJournal, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Queues a hidden plus-discount line for every live share of the adjustment line
    ''' szAdjustGUID on the PLU lines of the current bill. A difference between the shares and
    ''' dValue is logged.
    ''' </summary>
    Private Sub AddPluDiscEntry(ByVal objJournal As CustomJournal, ByVal lAdjustmentNo As Long, ByVal szAdjustGUID As String, _
                                ByVal lReasonNo As Long, ByVal dValue As Double, ByVal bIsServiceCharge As Boolean, _
                                ByVal lClerk As Long, ByVal objThisEcr As cECRRec, ByVal szAppPath As String, _
                                ByVal szCallingProc As String)
        Dim objAdjustmentItem As cTransItem = FindItem(szAdjustGUID)
        Dim dShares As Double = 0

        For Each objPLUItem As cTransItem In TransItems.Items
            If objPLUItem.LineType = cTransItem.eLineTypes.ePLU AndAlso objPLUItem.AdjustMentKeys.Contains(szAdjustGUID) Then
                Dim objTotal As cAdjustmentTotal = CType(objPLUItem.AdjustMentKeys.Item(szAdjustGUID), cAdjustmentTotal)
                If objTotal.dValue <> 0 AndAlso Not objTotal.bCorrected Then
                    Dim objLine As cTransItem = AddPluDiscLine(objPLUItem, objTotal, objAdjustmentItem, objThisEcr)
                    objLine.AdjustmentNo = lAdjustmentNo
                    objLine.AdjustmentReason = lReasonNo
                    objLine.IsServiceCharge = bIsServiceCharge
                    objLine.ClerkSoldItem = lClerk
                    dShares += objTotal.dValue
                End If
            End If
        Next

        If Math.Round(dShares, 2) <> Math.Round(dValue, 2) Then
            cLog.Log(szAppPath, cLog.eLogType.eCompleteTransaction, szCallingProc & " AddPluDiscEntry " & dValue & " <> " & dShares)
        End If
    End Sub

    ''' <summary>
    ''' Queues the hidden plus-discount line for one share, keyed by the share's PluDiscLineGUID
    ''' (set here when empty) so corrections can find it, and returns the queued copy.
    ''' </summary>
    Private Function AddPluDiscLine(ByVal objPLUItem As cTransItem, ByVal objTotal As cAdjustmentTotal, _
                                    ByVal objAdjustmentItem As cTransItem, ByVal objThisEcr As cECRRec) As cTransItem
        Dim objNewItem As New cTransItem
        If objTotal.PluDiscLineGUID.Length = 0 Then objTotal.PluDiscLineGUID = objNewItem.Key
        objNewItem.Key = objTotal.PluDiscLineGUID
        objNewItem.LineType = cTransItem.eLineTypes.ePlusDiscount
        objNewItem.Offset = objPLUItem.Offset
        objNewItem.AdjustmentNo = objTotal.lAdjustMentNo
        objNewItem.HiddenOnJournal = True
        objNewItem.Description = "Disc For: " & objPLUItem.Description
        objNewItem.PriceLevel = objPLUItem.PriceLevel
        objNewItem.ClerkSoldItem = objPLUItem.ClerkSoldItem
        objNewItem.LineSalesType = objPLUItem.LineSalesType
        objNewItem.LineSalesMode = objPLUItem.LineSalesMode
        objNewItem.EcrSoldItem = objPLUItem.EcrSoldItem
        objNewItem.SetEcrDetails(objThisEcr)
        objNewItem.SeatNo = objPLUItem.SeatNo
        objNewItem.SeatingArea = objPLUItem.SeatingArea
        objNewItem.AddToSubTotal = False
        objNewItem.RefundType = RefundFlags.RefundType
        objNewItem.IsServiceCharge = objTotal.bServiceCharge
        objNewItem.LineKey = objTotal.lLineKey
        If objAdjustmentItem IsNot Nothing Then objNewItem.LinkedLineKey = objAdjustmentItem.LineKey

        AddItemToCollection(1, 1, objTotal.dValue, objNewItem, String.Empty, True, False, Nothing, Nothing, Nothing)
        Return CType(m_collJournalItems(m_collJournalItems.Count - 1), cTransItem)
    End Function

#End Region

End Class
