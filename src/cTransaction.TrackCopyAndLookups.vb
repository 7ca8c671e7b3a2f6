' Moves the contents of another transaction object into this one when a track is picked up or a
' stored transaction is recalled, and answers a few read-only lookups over the baskets in
' m_collTransactions. CopyFromTrack and CopyFromStoredTrack both clear the journal, merge header
' data such as bill number, linked GUIDs and seating area, and replay the old journal lines
' through AddItemToCollection. They then write transfer and pickup markers and copy each basket
' into TransItems at a chosen TransactionPos, putting the caller's TransactionPos back at the end.
' CopyInItems is the basket copier used by the first path, and MarkRecalledItems flags the current
' basket's lines as recalled. The remaining functions only read state: tax totals, orders by ID,
' customer details joined into comma lists, open basket positions and which clerks sold items.
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Partial Public Class cTransaction

    ''' <summary>
    ''' Merges a track transaction into this one. Values this transaction already holds, such as
    ''' bill number, seating area and first clerk, are kept, while recall state, training flag and
    ''' web order fields are always taken from objOldTrans. Open baskets are packed into consecutive
    ''' positions from 0. Cashed-off baskets, and baskets meeting a position whose basket here is
    ''' already cashed off, are appended after MaxTransPos.
    ''' </summary>
    Public Sub CopyFromTrack(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal objOldTrans As cTransaction, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByRef objRearForm As CustomControl.frmRearScreen)

        ClearJournalProc(objJournal, objRearForm)

        ' A bill number is adopted only when this transaction has none yet (below 1); e.g. current
        ' 0 and old 57 gives 57, while current 12 keeps 12.
        If objOldTrans.BillNo > 0 AndAlso m_lBillNo < 1 Then m_lBillNo = objOldTrans.BillNo
        RecalledTransaction = objOldTrans.RecalledTransaction

        ' Inherits the old transaction's links and then links the old transaction itself, so a
        ' chain of pickups carries every earlier GUID forward.
        For Each objLinkedTransGUID As String In objOldTrans.LinkedTransactions
            AddLinkedTransactionGUID(objLinkedTransGUID)
        Next
        AddLinkedTransactionGUID(objOldTrans.TransactionGUID)

        ' Old journal lines are replayed only when the old transaction has any; both branches then
        ' write the transfer marker, in a different order relative to the pickup markers.
        If objOldTrans.m_collJournalItems.Count > 0 Then

            'Loop round the old item in the journal and add to the new track any items nor processed on the main screen, but ignore ones
            'that have already been done as they will be on the screen and preserve the link to the original transaction item when tracks offer etc.
            For Each objItem As cTransItem In objOldTrans.m_collJournalItems

                Dim iCounter As Integer = 0
                ' Each old journal line is restamped in place with the old transaction's GUID,
                ' bill, track type and offset, keeping the link back to its source; these writes
                ' land on the old transaction's own item objects.
                objItem.TransactionGUID = objOldTrans.TransactionGUID
                objItem.BillNo = objOldTrans.BillNo
                objItem.TrackType = objOldTrans.TrackType
                objItem.TrackOffset = objOldTrans.Offset
                ' Every arm of this Select Case is empty, so the line type does not change what
                ' happens below.
                Select Case objItem.LineType
                    Case cTransItem.eLineTypes.ePLU    'PLU load in
                    Case cTransItem.eLineTypes.eDeptKey
                    Case cTransItem.eLineTypes.eItemID
                    Case cTransItem.eLineTypes.eDescriptionText
                        'This is the second line of the item
                End Select

                ' Uncorrected mobile number lines set the bill number. Because BillNo was just
                ' overwritten with objOldTrans.BillNo, this assigns the old bill number whenever
                ' it is positive, even over one this transaction already had.
                If Not objItem.ErrorCorrected Then
                    If objItem.LineType = cTransItem.eLineTypes.eMobileNumber Then
                        If objItem.BillNo > 0 Then m_lBillNo = objItem.BillNo
                    End If
                End If

                ' iCounter is still 0 here for every line, so each old journal line is added with
                ' its own quantity, stock quantity and value.
                If iCounter = 0 Then
                    'Not processed by any of the above commands, so JUST ADD the item
                    AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, False, Nothing, Nothing, Nothing)

                    ' Seat info is copied once per seat number: the first line for seat 3 copies
                    ' seat 3 from the old transaction, and later seat 3 lines find SeatExists True
                    ' and skip it.
                    If objItem.SeatNo > 0 AndAlso SeatExists(objItem.SeatNo) = False Then
                        'Copy accross the seating info
                        Dim objSeat As cSeatInfo = objOldTrans.Seat(objItem.SeatNo)
                        AddSeatInfo(objSeat)
                    End If
                End If
            Next

            ' With journal lines present, the transfer marker follows the copied lines and only
            ' this transaction's own pickup flag is honoured. The flag is cleared so a later copy
            ' does not write the marker again.
            AddTrackTransferMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objOldTrans, objSalesBroadcast, objCCTV, False)

            If m_bWritePickupMarker Then
                AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, objOldTrans.TransactionGUID)
                m_bWritePickupMarker = False
            End If
        Else
            'We should do this after the item transfer as that way the "order is shown" of the transfer line as sumamry is generated for the new track
            'and we do not need to worry about the checkJournal call within addtrackPickupMarker which I am unsure of when you call it now!
            If objOldTrans.WritePickUpMarker Then AddTrackPickupMarkerFromTrans(objOldTrans, objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV)
            ' Without journal lines, the old transaction's pickup request has already been written
            ' just before this transfer marker; this transaction's own flag is then handled as in
            ' the other branch.
            AddTrackTransferMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objOldTrans, objSalesBroadcast, objCCTV, False)
            If m_bWritePickupMarker Then
                AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, objOldTrans.TransactionGUID)
                m_bWritePickupMarker = False
            End If
        End If
        ' A pending refresh is done once here, after all journal lines and markers exist, and the
        ' flag is cleared.
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        If objOldTrans.SeatingArea > 0 AndAlso m_iSeatingArea < 1 Then m_iSeatingArea = objOldTrans.SeatingArea

        ' Only allergens whose state is selected are carried over. Keys are converted to Long to
        ' look up the old state, and unselected allergens leave this transaction's state
        ' untouched.
        If Not objOldTrans.Allergens Is Nothing Then
            For Each objAllergen As Object In objOldTrans.Allergens.Keys
                Dim objAllergenState As cAllergenRec = objOldTrans.GetAllergenState(CLng(objAllergen))
                If objAllergenState.m_bSelected Then SetAllergenState(objAllergenState.m_lOffset, objAllergenState.Desctiption, objAllergenState.m_bApplysToAll, objAllergenState.m_bSelected)
            Next
        End If

        m_bTrainingTrack = objOldTrans.TrainingTrack

        ' Web order details are overwritten even when the old values are empty, unlike
        ' TrackFileSent just below, which is copied only when non-empty.
        WebOrderNo = objOldTrans.WebOrderNo
        WebOrderDisplayNo = objOldTrans.WebOrderDisplayNo
        WebOrderPhone = objOldTrans.WebOrderPhone
        WebOrderName = objOldTrans.WebOrderName
        WebOrderCollectionTimeFrom = objOldTrans.WebOrderCollectionTimeFrom
        WebOrderCollectionTimeTo = objOldTrans.WebOrderCollectionTimeTo
        WebOrderText = objOldTrans.WebOrderText

        If objOldTrans.TrackFileSent.Length > 0 Then TrackFileSent = objOldTrans.TrackFileSent

        ' The larger of the two age check values is kept; e.g. 100 here and 250 in the old
        ' transaction gives 250.
        If m_lLastAgeCheck < objOldTrans.LastAgeCheck Then m_lLastAgeCheck = objOldTrans.LastAgeCheck
        If objOldTrans.FirstClerkSoldItem > 0 AndAlso FirstClerkSoldItem <= 0 Then FirstClerkSoldItem = objOldTrans.FirstClerkSoldItem

        ' The recalculation flag can only be raised here, never cleared, so a pending recalc on
        ' either side survives the copy.
        If objOldTrans.Transaction.NeedSubAdjustmentRecalc Then Transaction.NeedSubAdjustmentRecalc = True

        ' TransactionPos is changed repeatedly below to point Transaction and TransItems at
        ' different baskets, so it is saved here and restored after both copy loops.
        Dim iOriginalTransPos As Integer = TransactionPos
        Dim iTransCount As Integer = 0

        'to erorr correct later
        Dim objPaidTransactions As New ArrayList

        If objOldTrans.Transactions Is Nothing = False Then
            'Now start of copy in the new transaction
            For Each objBasketTrans As cTransactionItems In objOldTrans.Transactions.Items
                ' Loyalty info is copied under the basket's original TransPos, before the basket
                ' is moved to its packed position, and this happens for cashed-off baskets too.
                Dim objLoyaltyInfoArray As cTransactionItems.cLoyaltyInfo() = objBasketTrans.GetLoyaltyInfoArray
                If Not objLoyaltyInfoArray Is Nothing AndAlso objLoyaltyInfoArray.Length Then
                    TransactionPos = objBasketTrans.TransPos
                    For Each ObjLoyaltyInfo As cTransactionItems.cLoyaltyInfo In objLoyaltyInfoArray
                        CopyInLoyaltyInfo(ObjLoyaltyInfo)
                    Next
                End If

                If objBasketTrans.CashedOff = False Then
                    'Copy the items with against the nect position (all the ones that are not cashed off)
                    TransactionPos = iTransCount

                    ' A pay-at-table reference is taken only if the target basket has none, so the
                    ' first non-empty one wins; POS EFT references are all added.
                    If objBasketTrans.PayAtTableRef.Length Then

                        If Transaction.PayAtTableRef.Length = 0 Then
                            Transaction.PayAtTableRef = objBasketTrans.PayAtTableRef
                        End If

                    End If

                    If objBasketTrans.GetPOSRefs.Count Then
                        For Each ref As String In objBasketTrans.GetPOSRefs
                            Transaction.AddPOSEFTReference(ref)
                        Next
                    End If


                    ' If the basket already here at iTransCount is cashed off, the old basket is
                    ' deferred and iTransCount is not advanced, so the next open basket meets the
                    ' same position. The pay-at-table and POS references above have already been
                    ' applied to that position by then.
                    If Transaction.CashedOff = False Then 'Added to deal with some scenarios where the certain attributes and items are copied over repeatedly.
                        'Do the new transaction part here
                        CopyInItems(objBasketTrans)
                        iTransCount += 1
                    Else
                        'Transaction closed before already (due to EFTPOS so process later - code added thursday night - 30/8 for callout)
                        objPaidTransactions.Add(objBasketTrans)
                    End If
                Else
                    objPaidTransactions.Add(objBasketTrans)
                End If
            Next
        End If

        'This is code added for the scenario when transaction that is paid off occurs first &.
        'i/e manual take in and the reason that it is addedin at the moment is if there is a lot of code repetition have attributes copied twice etc over. And this scenario has been found.
        iTransCount = MaxTransPos + 1
        For Each objPaidTrans As cTransactionItems In objPaidTransactions
            TransactionPos = iTransCount
            ' CashedOff is set from the deferred basket before its lines are copied, so the
            ' appended basket keeps the old paid state.
            Transaction.CashedOff = objPaidTrans.CashedOff
            CopyInItems(objPaidTrans)
            iTransCount += 1
        Next
        TransactionPos = iOriginalTransPos

    End Sub

    ''' <summary>
    ''' Adds each non-null saved line to TransItems under its existing key, and PLU lines to the
    ''' basket as well. A track name is adopted only while the current one is empty, so the first
    ''' non-empty name wins. Everything goes to whichever basket TransactionPos currently selects,
    ''' so callers must set that first.
    ''' </summary>
    Private Sub CopyInItems(ByVal objItems As cTransactionItems)
        If objItems.TrackName.Length > 0 AndAlso Transaction.TrackName = String.Empty Then Transaction.TrackName = objItems.TrackName
        For Each objSavedItem As cTransItem In objItems.Items.Items
            If objSavedItem Is Nothing = False Then
                TransItems.AddItem(objSavedItem.Key, objSavedItem)
                If objSavedItem.LineType = cTransItem.eLineTypes.ePLU Then AddToBasket(objSavedItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Flags every line in the current basket as recalled. Separately it marks those whose
    ''' CorrectedStatus is anything other than eNotCorrected at this point, so corrections made
    ''' before the recall stay distinguishable.
    ''' </summary>
    Public Sub MarkRecalledItems()

        For Each objSavedItem As cTransItem In Transaction.Items.Items
            objSavedItem.IsRecalled = True
            If Not (objSavedItem.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected) Then
                objSavedItem.CorrectedBeforeRecall = True
            End If
        Next

    End Sub

    ''' <summary>
    ''' Recalls a stored transaction into this one. Unlike CopyFromTrack, subtotal, tax, change,
    ''' rounding and final lines are not re-added but passed to ErrorCorrect as recall corrections,
    ''' and sales records can be posted first. Baskets keep their own TransPos, cashed-off baskets
    ''' contribute only loyalty info, and iOnlyTransPos limits the basket copy to one position
    ''' (negative means all).
    ''' </summary>
    Public Sub CopyFromStoredTrack(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal objOldTrans As cTransaction, _
      ByRef objCurrentClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, _
      ByVal bSalesByTransaction As Boolean, ByRef objRearForm As CustomControl.frmRearScreen, ByRef objPosError As cPosError, ByVal iSessionNo As Integer, ByVal iOnlyTransPos As Integer)

        ClearJournalProc(objJournal, objRearForm)

        ' The pickup marker and the recall journal entry are written before any old line is
        ' replayed, and only when the old current basket has lines.
        If objOldTrans.Transaction.Items.Count > 0 Then
            If m_bWritePickupMarker Then
                AddTrackPickupMarker(objJournal, szCurrSymbol, objCurrentClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
                m_bWritePickupMarker = False
            End If

            AddJournalEntry("Recall Transaction", eManualJournalTypes.eRecallTransaction, objThisEcr, objCurrentClerk, 0, 0)
        End If
        If objOldTrans.BillNo > 0 AndAlso m_lBillNo < 1 Then m_lBillNo = objOldTrans.BillNo
        RecalledTransaction = objOldTrans.RecalledTransaction

        For Each objLinkedTransGUID As String In objOldTrans.LinkedTransactions
            AddLinkedTransactionGUID(objLinkedTransGUID)
        Next
        AddLinkedTransactionGUID(objOldTrans.TransactionGUID)
        Dim bIgnoreItem As Boolean = False
        'Ignore Totals - now use an interim colection for the totals so copy them in after the special recall corrects
        Dim collIgnoredItems As New ArrayList
        If objOldTrans.Transaction.Items.Count > 0 Then

            'NOW Generate the sums of the items transfered for the payments to be ammended for the track sales before doing the rest of the transfer
            'Only do this if we have the sales, by transactions option set
            If bSalesByTransaction Then

                'Generate new sales record.
                Dim objReportTotals As New cReportTotals
                Dim objJournalFile As New cJournalFile

                For Each objItem As cTransItem In objOldTrans.Transaction.Items.Items()
                    If objItem.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected Then
                        Dim objNewItem As cTransItem = objItem.CreateCopy
                        objNewItem.CorrectedStatus = cTransItem.eCorrectionType.eSystemCorrected
                        ' With no current clerk, the correcting clerk is left as CreateCopy set
                        ' it.
                        If objCurrentClerk Is Nothing = False Then objNewItem.ClerkCorrectedItem = objCurrentClerk.ClerkID
                        AddTransItem(objThisEcr, objNewItem, objReportTotals, objJournalFile)
                    End If
                Next
                'Flush out the totals
                objReportTotals.ProcessItems(szAppPath, objThisEcr.BusinessDate, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet), Me, objThisEcr, False, 0, 0, True, True, objPosError, iSessionNo, True)
                objJournalFile.ProcessItems(szAppPath, objThisEcr.BusinessDate, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet), Me, objThisEcr, False, 0, True, 0, True, True, objPosError, iSessionNo)

            End If

            'Loop round the old item in the journal and add to the new track any items not processed on the main screen, but ignore ones
            'that have already been done as they will be on the screen and preserve the link to the original transaction item when tracks offer etc.

            For Each objItem As cTransItem In objOldTrans.Transaction.Items.Items
                bIgnoreItem = False
                objItem.TransactionGUID = objOldTrans.TransactionGUID
                objItem.BillNo = objOldTrans.BillNo
                objItem.TrackType = objOldTrans.TrackType
                objItem.TrackOffset = objOldTrans.Offset

                ' Subtotal, tax, change, rounding and final lines are set aside in their original
                ' order instead of being added through AddItemToCollection.
                Select Case objItem.LineType
                    Case cTransItem.eLineTypes.eSubTotalLine
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.eTaxSubLine  'tax now in as well
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.eTaxValueLine
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.ePlusTax 'Omit as do not want twice.
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.ePlusDiscountToTaxCode
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.eTempSubtotalLine
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.eChangeLine
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.eSalesRoundingLine
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.eFinalLine
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                    Case cTransItem.eLineTypes.eSplitBillFinalLine
                        collIgnoredItems.Add(objItem)
                        bIgnoreItem = True
                End Select
                If bIgnoreItem = False Then
                    AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, False, True, Nothing, Nothing, Nothing)
                End If
            Next
            ' This runs only after all other lines have been added, so the recall corrections for
            ' the set-aside lines follow them.
            For Each objItemIn As cTransItem In collIgnoredItems
                ErrorCorrect(szAppPath, eLog, objJournal, szCurrSymbol, objItemIn, objCurrentClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eRecallCorrected, _
                  Nothing, Nothing, Nothing, True, 0, False, False, lClerkManagerOverride, True, False)
            Next

            ' The transfer marker is written with its last argument True here, where CopyFromTrack
            ' passes False; the pickup flag is then honoured once and cleared.
            AddTrackTransferMarker(objJournal, szCurrSymbol, objCurrentClerk, objThisEcr, objOldTrans, objSalesBroadcast, objCCTV, True)
            If m_bWritePickupMarker Then
                AddTrackPickupMarker(objJournal, szCurrSymbol, objCurrentClerk, objThisEcr, objSalesBroadcast, objCCTV, objOldTrans.TransactionGUID)
                m_bWritePickupMarker = False
            End If
        Else
            'We should do this after the item transfer as that way the "order is shown" of the transfer line as sumamry is generated for the new track
            'and we do not need to worry about the checkJournal call within addtrackPickupMarker which I am unsure of when you call it now!
            If objOldTrans.WritePickUpMarker Then AddTrackPickupMarkerFromTrans(objOldTrans, objJournal, szCurrSymbol, objCurrentClerk, objThisEcr, objSalesBroadcast, objCCTV)
            AddTrackTransferMarker(objJournal, szCurrSymbol, objCurrentClerk, objThisEcr, objOldTrans, objSalesBroadcast, objCCTV, True)
            If m_bWritePickupMarker Then
                AddTrackPickupMarker(objJournal, szCurrSymbol, objCurrentClerk, objThisEcr, objSalesBroadcast, objCCTV, objOldTrans.TransactionGUID)
                m_bWritePickupMarker = False
            End If
        End If

        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        If objOldTrans.SeatingArea > 0 AndAlso m_iSeatingArea < 1 Then m_iSeatingArea = objOldTrans.SeatingArea

        ' The training flag is taken from the old transaction either way, the larger age check
        ' wins, and the recalc flag can only be raised.
        m_bTrainingTrack = objOldTrans.TrainingTrack

        If m_lLastAgeCheck < objOldTrans.LastAgeCheck Then m_lLastAgeCheck = objOldTrans.LastAgeCheck

        If objOldTrans.Transaction.NeedSubAdjustmentRecalc Then Transaction.NeedSubAdjustmentRecalc = True

        Dim iOriginalTransPos As Integer = TransactionPos

        If objOldTrans.Transactions Is Nothing = False Then
            'Now start of copy in the new transaction
            For Each objBasketTrans As cTransactionItems In objOldTrans.Transactions.Items
                Dim bIgnoreTrans As Boolean = False
                ' bIgnoreTrans being True means the basket is copied. That is always the case when
                ' iOnlyTransPos is negative; otherwise only the basket whose TransPos equals it is
                ' copied, e.g. iOnlyTransPos 2 with baskets 0, 1 and 2 copies just basket 2.
                If iOnlyTransPos >= 0 Then
                    'If we have requested a specific transaction then do nopt loop over all of them
                    If objBasketTrans.TransPos = iOnlyTransPos Then
                        bIgnoreTrans = True
                    End If
                Else
                    bIgnoreTrans = True
                End If

                If bIgnoreTrans Then

                    Dim objLoyaltyInfoArray As cTransactionItems.cLoyaltyInfo() = objBasketTrans.GetLoyaltyInfoArray
                    If Not objLoyaltyInfoArray Is Nothing AndAlso objLoyaltyInfoArray.Length Then
                        TransactionPos = objBasketTrans.TransPos
                        For Each ObjLoyaltyInfo As cTransactionItems.cLoyaltyInfo In objLoyaltyInfoArray
                            CopyInLoyaltyInfo(ObjLoyaltyInfo)
                        Next
                    End If

                    ' Open baskets go back to their own TransPos rather than being packed, so a
                    ' basket stored at 4 lands at 4; cashed-off baskets get only the loyalty info
                    ' above.
                    If objBasketTrans.CashedOff = False Then
                        'Copy the items with against the nect position (all the ones that are not cashed off)
                        TransactionPos = objBasketTrans.TransPos
                        Transaction.CashedOff = objBasketTrans.CashedOff

                        If objBasketTrans.PayAtTableRef.Length Then

                            If Transaction.PayAtTableRef.Length = 0 Then
                                Transaction.PayAtTableRef = objBasketTrans.PayAtTableRef
                            End If

                        End If

                        If objBasketTrans.GetPOSRefs.Count Then
                            For Each ref As String In objBasketTrans.GetPOSRefs
                                Transaction.AddPOSEFTReference(ref)
                            Next
                        End If

                        If objBasketTrans.TrackName.Length > 0 AndAlso Transaction.TrackName = String.Empty Then Transaction.TrackName = objBasketTrans.TrackName
                        ' bIgnoreItem is reset to False right before its test, so every non-null
                        ' saved line is added to TransItems, and each PLU line to the basket too.
                        For Each objSavedItem As cTransItem In objBasketTrans.Items.Items
                            If objSavedItem Is Nothing = False Then
                                bIgnoreItem = False
                                If bIgnoreItem = False Then
                                    TransItems.AddItem(objSavedItem.Key, objSavedItem)
                                    If objSavedItem.LineType = cTransItem.eLineTypes.ePLU Then AddToBasket(objSavedItem)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If

        TransactionPos = iOriginalTransPos

    End Sub

    Public Function GetTaxTotals() As cCollection
        Return m_collTaxTotals
    End Function

    ''' <summary>
    ''' Scans lines of eLineType across all baskets for OrderID szOrderNo. The loop never stops
    ''' early, so the last match sets the position, user ID and line key; e.g. matches at positions
    ''' 0 and 3 give m_iTransPos 3. m_bFound stays False when nothing matches, while the
    ''' transaction, track type and offset are filled in regardless.
    ''' </summary>
    Public Function GetOrders(ByVal szOrderNo As String, ByVal eLineType As cTransItem.eLineTypes) As cGetPepperOrderJsonResult

        Dim objRet As New cGetPepperOrderJsonResult
        objRet.m_objTrans = Me
        objRet.m_eTrackType = Me.TrackType
        objRet.m_lTrackOffset = Me.Offset

        Dim aryItems As cGotLineItemRec() = GetLineItemsAllTrans(eLineType)

        If Not aryItems Is Nothing AndAlso aryItems.Length > 0 Then

            For Each rec As cGotLineItemRec In aryItems

                If rec.m_objItem.OrderID = szOrderNo Then
                    objRet.m_bFound = True
                    objRet.m_iTransPos = rec.m_iTransPos
                    objRet.m_szUserID = rec.m_objItem.UserID
                    objRet.m_szibsOrderID = rec.m_objItem.PepperLineKey
                End If

            Next

        End If

        Return objRet

    End Function
    ''' <summary>
    ''' Collects details from uncorrected ePepperCustomer lines in open baskets into six
    ''' comma-separated strings. Each field is joined on its own and empty values are skipped, so
    ''' entries need not line up: two customers with pass codes A and B but a user ID only on the
    ''' second give m_szPassCodes "A,B" and a single user ID.
    ''' </summary>
    Public Function GetPepperDetails() As cPepperDetails

        Dim objRet As New cPepperDetails
        ' Every field starts as an empty string so the Length checks below work before anything
        ' has been appended.
        objRet.m_szPassCodes = String.Empty
        objRet.m_szPassPhrases = String.Empty
        objRet.m_szUserNames = String.Empty
        objRet.m_szUserIDs = String.Empty
        objRet.m_szOrderID = String.Empty
        objRet.m_szPhoto = String.Empty

        If Not m_collTransactions Is Nothing AndAlso Not m_collTransactions.Items Is Nothing Then

            Try

                ' Enumeration runs over ArrayList clones of the basket and line lists, so changes
                ' to the originals during the loop do not break the For Each. Any exception still
                ' ends the whole scan, returning whatever was joined so far.
                Dim aryTrans As ArrayList = m_collTransactions.Items.Clone

                For Each objTrans As cTransactionItems In aryTrans

                    If objTrans.CashedOff = False Then

                        Dim aryItems As ArrayList = objTrans.Items.Items.Clone
                        For Each ObjItem As cTransItem In aryItems

                            If Not ObjItem Is Nothing AndAlso ObjItem.ErrorCorrected = False Then

                                If ObjItem.LineType = cTransItem.eLineTypes.ePepperCustomer Then

                                    If ObjItem.PassCode.Length Then
                                        If objRet.m_szPassCodes.Length Then
                                            objRet.m_szPassCodes += ","
                                        End If
                                        objRet.m_szPassCodes += ObjItem.PassCode
                                    End If

                                    If ObjItem.PassPhrase.Length Then
                                        If objRet.m_szPassPhrases.Length Then
                                            objRet.m_szPassPhrases += ","
                                        End If
                                        objRet.m_szPassPhrases += ObjItem.PassPhrase
                                    End If

                                    If ObjItem.Description.Length Then
                                        If objRet.m_szUserNames.Length Then
                                            objRet.m_szUserNames += ","
                                        End If
                                        objRet.m_szUserNames += ObjItem.Description
                                    End If

                                    If ObjItem.UserID.Length Then
                                        If objRet.m_szUserIDs.Length Then
                                            objRet.m_szUserIDs += ","
                                        End If
                                        objRet.m_szUserIDs += ObjItem.UserID
                                    End If

                                    If ObjItem.OrderID.Length Then
                                        If objRet.m_szOrderID.Length Then
                                            objRet.m_szOrderID += ","
                                        End If
                                        objRet.m_szOrderID += ObjItem.OrderID
                                    End If

                                    If ObjItem.Photo.Length Then
                                        If objRet.m_szPhoto.Length Then
                                            objRet.m_szPhoto += ","
                                        End If
                                        objRet.m_szPhoto += ObjItem.Photo
                                    End If

                                End If

                            End If

                        Next

                    End If

                Next

            Catch ex As Exception
                'Could be an exception due to list changing data in another thread
            End Try

        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Returns the positions of open baskets as a SortedList whose keys and values are both
    ''' TransPos. Enumeration is therefore in ascending order, and a position shared by two baskets
    ''' appears once.
    ''' </summary>
    Public Function GetNonCashedOffTransPOS() As SortedList

        Dim objRet As New SortedList

        If Not m_collTransactions Is Nothing AndAlso Not m_collTransactions.Items Is Nothing Then

            For Each objTrans As cTransactionItems In m_collTransactions.Items
                If objTrans.CashedOff = False AndAlso objRet.ContainsKey(objTrans.TransPos) = False Then
                    objRet.Add(objTrans.TransPos, objTrans.TransPos)
                End If
            Next

        End If

        Return objRet

    End Function

    ''' <summary>
    ''' Finds the first, last and most-selling clerk by summed quantity among uncorrected lines. It
    ''' covers all baskets when bAllTrans is set, otherwise only the current TransItems. Clerk IDs
    ''' of 999999998 and above are left out.
    ''' </summary>
    Public Function GetClerkUsage(ByVal bAllTrans As Boolean) As cClerkUsageResut

        Dim objRet As New cClerkUsageResut
        Dim objHashTable As New Hashtable

        If bAllTrans Then
            If Not m_collTransactions Is Nothing AndAlso Not m_collTransactions.Items Is Nothing Then
                For Each objTrans As cTransactionItems In m_collTransactions.Items
                    For Each objItem As cTransItem In objTrans.Items.Items
                        If Not objItem Is Nothing AndAlso objItem.ErrorCorrected = False AndAlso objItem.ClerkSoldItem < 999999998 Then
                            Dim objTotals As cTotals
                            ' Quantities are summed per clerk ID; e.g. lines for clerk 5 qty 2,
                            ' clerk 7 qty 1 and clerk 5 qty 1 give 5:3 and 7:1, with first 5 and
                            ' last 5.
                            If objHashTable.ContainsKey(objItem.ClerkSoldItem) Then
                                objTotals = DirectCast(objHashTable(objItem.ClerkSoldItem), cTotals)
                            Else
                                objTotals = New cTotals
                                objTotals.lOffset = objItem.ClerkSoldItem
                                objHashTable.Add(objItem.ClerkSoldItem, objTotals)
                            End If
                            objTotals.dQty += objItem.Quantity
                            ' The first ID ends up as the first non-zero one, because 0 here
                            ' counts as unset and is overwritten by the next qualifying line.
                            If objRet.m_lFirstClerkID = 0 Then objRet.m_lFirstClerkID = objItem.ClerkSoldItem
                            objRet.m_lLastClerkID = objItem.ClerkSoldItem
                        End If
                    Next

                Next
            End If
        Else
            If Not TransItems Is Nothing AndAlso Not TransItems.Items Is Nothing Then
                For Each objItem As cTransItem In TransItems.Items
                    If Not objItem Is Nothing AndAlso objItem.ErrorCorrected = False AndAlso objItem.ClerkSoldItem < 999999998 Then
                        Dim objTotals As cTotals
                        If objHashTable.ContainsKey(objItem.ClerkSoldItem) Then
                            objTotals = DirectCast(objHashTable(objItem.ClerkSoldItem), cTotals)
                        Else
                            objTotals = New cTotals
                            objTotals.lOffset = objItem.ClerkSoldItem
                            objHashTable.Add(objItem.ClerkSoldItem, objTotals)
                        End If
                        objTotals.dQty += objItem.Quantity
                        If objRet.m_lFirstClerkID = 0 Then objRet.m_lFirstClerkID = objItem.ClerkSoldItem
                        objRet.m_lLastClerkID = objItem.ClerkSoldItem
                    End If
                Next
            End If
        End If

        Dim objTheTotals As cTotals
        Dim dHighestQty As Double = 0
        ' The highest total wins under a strict comparison, so a tie goes to whichever clerk the
        ' Hashtable enumerates first. IDs of 0 or below never win, and if no total beats 0
        ' m_lMostClerkID keeps whatever the new result object gave it. Only when no line qualified
        ' at all does it fall back to ClerkCreatedSale.
        If objHashTable.Count > 0 Then
            For Each objKey As DictionaryEntry In objHashTable
                objTheTotals = DirectCast(objKey.Value, cTotals)
                If objTheTotals.dQty > dHighestQty AndAlso objTheTotals.lOffset > 0 Then
                    dHighestQty = objTheTotals.dQty
                    objRet.m_lMostClerkID = objTheTotals.lOffset
                End If
            Next
        Else
            'No total of any items, so most is the last anyway.
            objRet.m_lMostClerkID = ClerkCreatedSale
        End If

        ' A last clerk below 1, including when no line qualified, is replaced by ClerkCreatedSale;
        ' m_lFirstClerkID gets no such fallback.
        If objRet.m_lLastClerkID < 1 Then
            objRet.m_lLastClerkID = ClerkCreatedSale
        End If

        Return objRet

    End Function

End Class
