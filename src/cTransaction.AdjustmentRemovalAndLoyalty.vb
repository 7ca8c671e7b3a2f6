' Removes adjustment lines from a sale by priority or by scheme, undoes and splits the hidden
' per-item discount lines that record how an adjustment was spread over item lines, and looks up
' loyalty cards held with the transactions. The removal routines scan either the current
' transaction's items or every item collection in m_collTransactions, gather the matching
' uncorrected adjustment lines, then send each through ErrorCorrect as a clerk correction.
' CorrectPlusDiscount and ReducePlusDiscount both work on cAdjustmentTotal entries kept in a PLU
' line's AdjustMentKeys. They find the related hidden ePlusDiscount line through GetJournalItem
' and either change it or add a new line through PushSales and AddItemToCollection. ShareItem
' splits one PLU line into equal shares, then calls ReducePlusDiscount and ReduceItemValue for
' each adjustment part on it. The loyalty routines treat the item collection keyed by
' TransactionPos as the current transaction.
Imports CustomControl

Partial Public Class cTransaction

#Region "Variables"


#End Region

#Region "Functions & Subs"

    ''' <summary>
    ''' Removes every uncorrected adjustment line whose cached adjustment record has a priority
    ''' strictly below lPriorty, recording each as a clerk correction. With lPriorty 3, priorities 1
    ''' and 2 are removed and 3 or above stay. Lines whose Offset finds no cached record are kept.
    ''' </summary>
    Public Sub RemoveAdjustmentsLowerThan(ByVal szAppPath As String, _
                                          ByVal eLog As cLog.eLogType, _
                                          ByVal lPriorty As Long, _
                                          ByVal szCurrSymbol As String, _
                                          ByVal objJournal As CustomJournal, _
                                          ByVal objClerk As cClerkRec, _
                                          ByVal objThisEcr As cECRRec, _
                                          ByVal objSalesBroadcast As cSalesBroadcast, _
                                          ByVal bCurrentTransactionOnly As Boolean, _
                                          ByRef objRearForm As frmRearScreen, _
                                          ByVal objRearDisplay As cRearDisplay, _
                                          ByVal objCCTV As cCCTVDevice, _
                                          ByVal lClerkManagerOverride As Long)

        Dim objAdjustmentsItem As cAdjustmentsItem
        Dim arrPluAdjustments As ArrayList
        Dim objSourceAdjustments As cAdjustments
        Dim objTransactionItems As cTransactionItems
        Dim objTransactionItem As cTransItem

        ' A limit below 1 removes nothing and returns before any scan.
        If lPriorty < 1 Then Exit Sub
        arrPluAdjustments = New ArrayList

        ' Priorities come from FindCache on a fresh cAdjustments, looked up by each adjustment
        ' line's Offset.
        objSourceAdjustments = New cAdjustments

        ' False scans every item collection in m_collTransactions; True scans only the current
        ' transaction's TransItems.
        If bCurrentTransactionOnly = False Then
            If Not m_collTransactions Is Nothing AndAlso _
                Not m_collTransactions.Items Is Nothing Then

                For Each objTransactionItems In m_collTransactions.Items
                    For Each objTransactionItem In objTransactionItems.Items.Items

                        If Not objTransactionItem Is Nothing Then

                            ' Lines already error-corrected are skipped, so a repeated call does
                            ' not pick up the same line again.
                            If objTransactionItem.ErrorCorrected = False Then
                                If objTransactionItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                    objAdjustmentsItem = objSourceAdjustments.FindCache(objTransactionItem.Offset)
                                    If Not objAdjustmentsItem Is Nothing Then

                                        ' Strictly lower: an adjustment whose priority equals the
                                        ' limit is kept.
                                        If objAdjustmentsItem.m_lPriority < lPriorty Then

                                            arrPluAdjustments.Add(objTransactionItem)

                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Next
                Next
            End If
        Else
            If Not TransItems Is Nothing AndAlso _
                Not TransItems.Items Is Nothing Then

                For Each objTransactionItem In TransItems.Items
                    If Not objTransactionItem Is Nothing Then

                        If objTransactionItem.ErrorCorrected = False Then
                            If objTransactionItem.LineType = cTransItem.eLineTypes.eAdjustment Then

                                objAdjustmentsItem = objSourceAdjustments.FindCache(objTransactionItem.Offset)
                                If Not objAdjustmentsItem Is Nothing Then

                                    If objAdjustmentsItem.m_lPriority < lPriorty Then

                                        arrPluAdjustments.Add(objTransactionItem)

                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' Candidates are gathered first and corrected afterwards, so any change ErrorCorrect makes
        ' to the item lists happens outside the enumerations above. Each correction is recorded as
        ' eClerkCorrected and carries the given manager override value.
        For Each objTransactionItem In arrPluAdjustments
            ErrorCorrect(szAppPath, eLog, objJournal, szCurrSymbol, objTransactionItem, objClerk, _
                         objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eClerkCorrected, _
                         Nothing, Nothing, objCCTV, True, 0, False, False, lClerkManagerOverride, True, False)
        Next

        arrPluAdjustments.Clear()

    End Sub

    ''' <summary>
    ''' Mirror of RemoveAdjustmentsLowerThan that removes uncorrected adjustment lines whose cached
    ''' priority is strictly above lPriorty. With lPriorty 3, priorities 4 and up are removed.
    ''' </summary>
    Public Sub RemoveAdjustmentsHigherThan(ByVal szAppPath As String, _
                                           ByVal eLog As cLog.eLogType, _
                                           ByVal lPriorty As Long, _
                                           ByVal szCurrSymbol As String, _
                                           ByVal objJournal As CustomJournal, _
                                           ByVal objClerk As cClerkRec, _
                                           ByVal objThisEcr As cECRRec, _
                                           ByVal objSalesBroadcast As cSalesBroadcast, _
                                           ByVal bCurrentTransactionOnly As Boolean, _
                                           ByRef objRearForm As frmRearScreen, _
                                           ByVal objRearDisplay As cRearDisplay, _
                                           ByVal objCCTV As cCCTVDevice, _
                                           ByVal lClerkManagerOverride As Long)

        Dim objAdjustmentsItem As cAdjustmentsItem
        Dim arrPluAdjustments As ArrayList
        Dim objSourceAdjustments As cAdjustments
        Dim objTransactionItems As cTransactionItems
        Dim objTransactionItem As cTransItem

        ' As in the lower-than removal, a limit below 1 removes nothing.
        If lPriorty < 1 Then Exit Sub
        arrPluAdjustments = New ArrayList

        objSourceAdjustments = New cAdjustments

        If bCurrentTransactionOnly = False Then
            If Not m_collTransactions Is Nothing AndAlso _
                Not m_collTransactions.Items Is Nothing Then

                For Each objTransactionItems In m_collTransactions.Items
                    For Each objTransactionItem In objTransactionItems.Items.Items

                        If Not objTransactionItem Is Nothing Then

                            If objTransactionItem.ErrorCorrected = False Then
                                If objTransactionItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                    objAdjustmentsItem = objSourceAdjustments.FindCache(objTransactionItem.Offset)
                                    If Not objAdjustmentsItem Is Nothing Then

                                        ' Equal priority is kept here too. Calling both removals
                                        ' with the same limit therefore leaves only adjustments at
                                        ' exactly that priority, plus those with no cached record.
                                        If objAdjustmentsItem.m_lPriority > lPriorty Then

                                            arrPluAdjustments.Add(objTransactionItem)

                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Next
                Next
            End If
        Else
            If Not TransItems Is Nothing AndAlso _
                Not TransItems.Items Is Nothing Then

                For Each objTransactionItem In TransItems.Items
                    If Not objTransactionItem Is Nothing Then

                        If objTransactionItem.ErrorCorrected = False Then
                            If objTransactionItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                objAdjustmentsItem = objSourceAdjustments.FindCache(objTransactionItem.Offset)
                                If Not objAdjustmentsItem Is Nothing Then

                                    If objAdjustmentsItem.m_lPriority > lPriorty Then

                                        arrPluAdjustments.Add(objTransactionItem)

                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' Corrected after the scan, as in the lower-than removal, so the lists are not touched
        ' while they are enumerated.
        For Each objTransactionItem In arrPluAdjustments
            ErrorCorrect(szAppPath, eLog, objJournal, szCurrSymbol, objTransactionItem, objClerk, _
                         objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eClerkCorrected, _
                         Nothing, Nothing, objCCTV, True, 0, False, False, lClerkManagerOverride, True, False)
        Next

        arrPluAdjustments.Clear()

    End Sub

    ''' <summary>
    ''' Removes every uncorrected adjustment line whose SchemeNoUsed differs from lCurrentScheme,
    ''' using the same scan and ErrorCorrect call as the priority removals. There is no lower bound:
    ''' any scheme number, including 0, is compared as it stands. With lCurrentScheme 2, lines from
    ''' schemes 0, 1 and 3 are all removed.
    ''' </summary>
    Public Sub RemoveOtherSchemeAdjustments(ByVal szAppPath As String, _
                                            ByVal eLog As cLog.eLogType, _
                                            ByVal lCurrentScheme As Long, _
                                            ByVal szCurrSymbol As String, _
                                            ByVal objJournal As CustomJournal, _
                                            ByVal objClerk As cClerkRec, _
                                            ByVal objThisEcr As cECRRec, _
                                            ByVal objSalesBroadcast As cSalesBroadcast, _
                                            ByVal bCurrentTransactionOnly As Boolean, _
                                            ByRef objRearForm As frmRearScreen, _
                                            ByVal objRearDisplay As cRearDisplay, _
                                            ByVal objCCTV As cCCTVDevice, _
                                            ByVal lClerkManagerOverride As Long)

        Dim arrPluAdjustments As ArrayList
        Dim objTransactionItems As cTransactionItems
        Dim objTransactionItem As cTransItem

        arrPluAdjustments = New ArrayList

        If bCurrentTransactionOnly = False Then
            If Not m_collTransactions Is Nothing AndAlso _
                Not m_collTransactions.Items Is Nothing Then

                For Each objTransactionItems In m_collTransactions.Items
                    For Each objTransactionItem In objTransactionItems.Items.Items

                        If Not objTransactionItem Is Nothing Then

                            If objTransactionItem.ErrorCorrected = False Then
                                If objTransactionItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                    ' No cached adjustment lookup is needed here; the scheme
                                    ' number is read from the line itself.
                                    If objTransactionItem.SchemeNoUsed <> lCurrentScheme Then
                                        arrPluAdjustments.Add(objTransactionItem)
                                    End If
                                End If
                            End If
                        End If

                    Next
                Next
            End If
        Else
            If Not TransItems Is Nothing AndAlso _
                Not TransItems.Items Is Nothing Then

                For Each objTransactionItem In TransItems.Items
                    If Not objTransactionItem Is Nothing Then

                        If objTransactionItem.ErrorCorrected = False Then
                            If objTransactionItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                If objTransactionItem.SchemeNoUsed <> lCurrentScheme Then
                                    arrPluAdjustments.Add(objTransactionItem)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' Each collected line becomes a clerk correction once the scan has finished.
        For Each objTransactionItem In arrPluAdjustments
            ErrorCorrect(szAppPath, eLog, objJournal, szCurrSymbol, objTransactionItem, objClerk, _
                         objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eClerkCorrected, _
                         Nothing, Nothing, objCCTV, True, 0, False, False, lClerkManagerOverride, True, False)
        Next

        arrPluAdjustments.Clear()

    End Sub

    ''' <summary>
    ''' Reports a line to the sales broadcaster and to the CCTV device; either may be Nothing and is
    ''' then skipped. Nothing is sent at all while EngineerTrack is set. The training flag travels
    ''' with the sales record. lQty is narrowed with CInt, which throws OverflowException outside
    ''' the Int32 range.
    ''' </summary>
    Private Sub PushSales(ByVal objSalesBroadcast As cSalesBroadcast,
                          ByVal objCCTV As cCCTVDevice,
                          ByVal objItem As cTransItem,
                          ByVal lQty As Long,
                          ByVal bQtyOverride As Boolean,
                          ByVal bWastage As Boolean)

        If EngineerTrack = False Then
            If Not objSalesBroadcast Is Nothing Then
                objSalesBroadcast.SendSales(Me, objItem,
                                            m_bTrainingTrack, CInt(lQty), bQtyOverride, bWastage)
            End If

            If Not objCCTV Is Nothing Then
                objCCTV.Process(objItem, Me)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Clears the loyalty entry for one card, but only in the item collection keyed by the current
    ''' TransactionPos. Other transactions' loyalty entries are untouched, and nothing happens when
    ''' that key is absent.
    ''' </summary>
    Private Sub ClearLoyalty(ByVal szCardNo As String)

        Dim objTransactionItems As cTransactionItems
        Dim szTransPos As String

        szTransPos = TransactionPos.ToString
        If Not m_collTransactions Is Nothing AndAlso _
            Not m_collTransactions.Items Is Nothing Then

            ' Contains is checked first, so a missing current position does nothing.
            If m_collTransactions.Contains(szTransPos) = True Then

                objTransactionItems = DirectCast(m_collTransactions.Item(szTransPos), cTransactionItems)
                If Not objTransactionItems Is Nothing Then
                    objTransactionItems.ClearLoyalty(szCardNo)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Uses the same lookup as ClearLoyalty, but clears every loyalty entry of the current
    ''' transaction.
    ''' </summary>
    Private Sub ClearAllLoyalty()

        Dim objTransactionItems As cTransactionItems
        Dim szTransPos As String

        szTransPos = TransactionPos.ToString
        If Not m_collTransactions Is Nothing AndAlso _
            Not m_collTransactions.Items Is Nothing Then

            If m_collTransactions.Contains(szTransPos) = True Then

                objTransactionItems = DirectCast(m_collTransactions.Item(szTransPos), cTransactionItems)
                If Not objTransactionItems Is Nothing Then
                    objTransactionItems.ClearAllLoyalty()
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Finds the loyalty record for a card across every transaction, and the first match in
    ''' enumeration order wins. Only when no transaction holds the card and bCreateIfNotExist is
    ''' True is the current transaction asked to supply one, with the flag passed on. Otherwise, or
    ''' when the collection or the current position is missing, Nothing is returned.
    ''' </summary>
    Public Function GetLoyaltyInfo(ByVal szCardNo As String, ByVal bCreateIfNotExist As Boolean) As cTransactionItems.cLoyaltyInfo

        Dim objLoyaltyInfo As cTransactionItems.cLoyaltyInfo
        Dim objTransactionItems As cTransactionItems
        Dim szTransPos As String

        If Not m_collTransactions Is Nothing AndAlso _
            Not m_collTransactions.Items Is Nothing Then

            For Each objTransactionItems In m_collTransactions.Items
                Dim arrLoyaltyInfo As cTransactionItems.cLoyaltyInfo()
                arrLoyaltyInfo = objTransactionItems.GetLoyaltyInfoArray

                If Not arrLoyaltyInfo Is Nothing AndAlso _
                    arrLoyaltyInfo.Length > 0 Then

                    For Each objLoyaltyInfo In arrLoyaltyInfo
                        ' Both sides are lowered before comparing, so the search ignores case and
                        ' "ab12" matches "AB12".
                        If objLoyaltyInfo.CardNo.ToLower = szCardNo.ToLower Then
                            Return objLoyaltyInfo
                        End If
                    Next
                End If

            Next

            ' Creation is delegated only to the current position's collection, so a record made
            ' here belongs to the sale in progress.
            If bCreateIfNotExist = True Then

                szTransPos = TransactionPos.ToString
                If m_collTransactions.Contains(szTransPos) = True Then

                    Return DirectCast(m_collTransactions.Item(szTransPos), cTransactionItems).GetLoyaltyInfo(szCardNo, bCreateIfNotExist)

                End If

            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns a new list of every loyalty record in every transaction, in enumeration order. The
    ''' list is empty when there are no transactions or no records. A card held by two transactions
    ''' appears twice, because nothing is merged.
    ''' </summary>
    Public Function GetLoyaltyCards() As ArrayList

        Dim objLoyaltyInfo As cTransactionItems.cLoyaltyInfo
        Dim objTransactionItems As cTransactionItems
        Dim arrRet As ArrayList
        arrRet = New ArrayList

        If Not m_collTransactions Is Nothing AndAlso _
            Not m_collTransactions.Items Is Nothing Then

            For Each objTransactionItems In m_collTransactions.Items
                Dim arrLoyaltyInfo As cTransactionItems.cLoyaltyInfo()
                arrLoyaltyInfo = objTransactionItems.GetLoyaltyInfoArray

                If Not arrLoyaltyInfo Is Nothing AndAlso _
                    arrLoyaltyInfo.Length > 0 Then

                    For Each objLoyaltyInfo In arrLoyaltyInfo
                        arrRet.Add(objLoyaltyInfo)
                    Next
                End If

            Next

        End If

        Return arrRet

    End Function

    ''' <summary>
    ''' Undoes the hidden per-item discount lines behind an adjustment line that is being corrected.
    ''' Only eAdjustment lines are handled; any other line type falls through the Select and nothing
    ''' happens. For every PLU line in every transaction that carries the adjustment's key, each
    ''' matching uncorrected non-zero cAdjustmentTotal is undone. Either its unwritten hidden
    ''' discount line is queued for removal, or a new offsetting ePlusDiscount line is added.
    ''' dReduce sums what was undone so it can be checked against the adjustment's own value.
    ''' </summary>
    Private Sub CorrectPlusDiscount(ByVal szAppPath As String, _
                                    ByVal eLog As cLog.eLogType, _
                                    ByVal objJournal As CustomJournal, _
                                    ByRef objCurrentClerk As cClerkRec, _
                                    ByVal objItem As cTransItem, _
                                    ByVal objSalesBroadcast As cSalesBroadcast, _
                                    ByVal eCorrectType As cTransItem.eCorrectionType, _
                                    ByVal objCCTV As cCCTVDevice, _
                                    ByVal lReasonCode As Long, _
                                    ByVal lClerkManagerOverride As Long, _
                                    ByVal objThisEcr As cECRRec)

        Dim objPLUItem As cTransItem
        Dim objTotal As cAdjustmentTotal
        Dim objPluDiscItem As cTransItem
        Dim objNewItem As cTransItem
        Dim i As Integer
        Dim dReduce As Double = 0
        Dim lCorrectCount As Integer
        Dim bFound As Boolean
        Dim dSavedAdjustmentValue As Double
        Dim eLineType As cTransItem.eLineTypes

        eLineType = objItem.LineType
        Select Case eLineType
            Case cTransItem.eLineTypes.eAdjustment

                lCorrectCount = 0
                bFound = False
                ' The adjustment's total is saved before any change so it can be compared with the
                ' summed parts at the end.
                dSavedAdjustmentValue = objItem.TotalValue
                If Not m_collTransactions Is Nothing AndAlso _
                    Not m_collTransactions.Items Is Nothing Then

                    Dim objTransactionItems As cTransactionItems
                    Dim arrCorrectedItems As ArrayList
                    arrCorrectedItems = New ArrayList

                    For Each objTransactionItems In m_collTransactions.Items

                        For Each objPLUItem In objTransactionItems.Items.Items
                            ' Only item lines carry adjustment parts, so lines of other types are
                            ' passed over.
                            If objPLUItem.LineType = cTransItem.eLineTypes.ePLU Then
                                If objPLUItem.AdjustMentKeys.Contains(objItem.Key) = True Then

                                    ' A PLU line may hold more than one entry for this key, so
                                    ' every index is checked rather than stopping at the first.
                                    For i = 0 To CInt(objPLUItem.AdjustMentKeys.Count - 1)
                                        If objPLUItem.AdjustMentKeys.GetKey(i) = objItem.Key Then
                                            objTotal = DirectCast(objPLUItem.AdjustMentKeys.Item(i), cAdjustmentTotal)
                                            If Not objTotal Is Nothing Then
                                                ' Zero-valued or already-corrected parts are neither
                                                ' undone nor counted. They still reach the
                                                ' ErrorCorrect and SetAdjustedTimes steps below.
                                                If objTotal.dValue <> 0 AndAlso objTotal.bCorrected = False Then
                                                    ' bFound is reset for each part, so one part's
                                                    ' discount line never stands in for another's.
                                                    bFound = False
                                                    cLog.Log(szAppPath, eLog, "CorrectPlusDiscount Correcting Plu Disc: " & objTotal.PluDiscLineGUID & " VAL = " & objTotal.dValue)

                                                    ' An empty GUID means no hidden discount line was
                                                    ' recorded, so a new line is created below.
                                                    If objTotal.PluDiscLineGUID.Length > 0 Then
                                                        objPluDiscItem = GetJournalItem(objTotal.PluDiscLineGUID)
                                                        If Not objPluDiscItem Is Nothing Then
                                                            If objPluDiscItem.LineType = cTransItem.eLineTypes.ePlusDiscount Then
                                                                ' A discount line not yet written to the journal can
                                                                ' be dropped. A written one is left in place and
                                                                ' offset by a new line instead.
                                                                If objPluDiscItem.JournalWritten = False Then

                                                                    ' Only an exact match queues the line for removal.
                                                                    ' When the values differ, the line is kept and
                                                                    ' nothing is added to dReduce for it, so the totals
                                                                    ' check at the end logs the difference.
                                                                    If objTotal.dValue = objPluDiscItem.TotalValue Then
                                                                        arrCorrectedItems.Add(objPluDiscItem)
                                                                    Else
                                                                        Dim d As Double
                                                                        d = Math.Round((objPluDiscItem.TotalValue - objTotal.dValue), 2)
                                                                    End If
                                                                    bFound = True
                                                                End If

                                                            End If
                                                        End If

                                                    End If

                                                    ' No removable discount line was found, so a new
                                                    ' hidden ePlusDiscount line carrying the part's
                                                    ' value is built. Its item details come from the PLU
                                                    ' line, its correction type, clerk and reason come
                                                    ' from this call, and its adjustment details come
                                                    ' from the adjustment line.
                                                    If bFound = False Then
                                                        objNewItem = New cTransItem

                                                        objNewItem.LineType = cTransItem.eLineTypes.ePlusDiscount
                                                        objNewItem.Offset = objPLUItem.Offset
                                                        objNewItem.HiddenOnJournal = True
                                                        objNewItem.TotalValue = CDbl(objTotal.dValue)
                                                        objNewItem.Description = "Disc For: " & objPLUItem.Description
                                                        objNewItem.PriceLevel = objPLUItem.PriceLevel
                                                        objNewItem.Quantity = 1
                                                        objNewItem.StockQuantity = 1
                                                        objNewItem.ClerkSoldItem = objPLUItem.ClerkSoldItem
                                                        objNewItem.LineSalesType = objPLUItem.LineSalesType
                                                        objNewItem.LineSalesMode = objPLUItem.LineSalesMode
                                                        objNewItem.EcrSoldItem = objPLUItem.EcrSoldItem
                                                        objNewItem.SetEcrDetails(objThisEcr)
                                                        objNewItem.SeatNo = Me.CurrentSeatNo
                                                        objNewItem.CorrectedStatus = eCorrectType
                                                        If Not objCurrentClerk Is Nothing Then
                                                            objNewItem.ClerkCorrectedItem = objCurrentClerk.ClerkID
                                                        End If
                                                        objNewItem.SetCorrectedDetails(objThisEcr)
                                                        objNewItem.AddToSubTotal = False
                                                        objNewItem.RefundType = RefundFlags.RefundType
                                                        objNewItem.AdjustmentReason = objItem.AdjustmentReason
                                                        objNewItem.AdjustmentNo = objItem.AdjustmentNo
                                                        objNewItem.SalesGroup = objPLUItem.SalesGroup
                                                        objNewItem.MajorGroup = objPLUItem.MajorGroup
                                                        objNewItem.PrimaryGroup = objPLUItem.PrimaryGroup
                                                        objNewItem.ModifierNo = objPLUItem.ModifierNo
                                                        objNewItem.ItemPrice = objPLUItem.TotalValue
                                                        objNewItem.SeatingArea = CInt(objPLUItem.SeatingArea)
                                                        objNewItem.SoldAsCondiment = objPLUItem.SoldAsCondiment
                                                        objNewItem.HasCondiments = objPLUItem.HasCondiments
                                                        objNewItem.IsServiceCharge = objItem.IsServiceCharge
                                                        ' LineKey reuses the key stored on the part, and
                                                        ' LinkedLineKey ties the new line to its PLU line.
                                                        objNewItem.LineKey = objTotal.lLineKey

                                                        objNewItem.LinkedLineKey = objPLUItem.LineKey
                                                        objNewItem.ErrorCorrectReason = lReasonCode
                                                        objNewItem.TimeSold = objItem.TimeSold
                                                        objNewItem.DateSold = objItem.DateSold

                                                        ' The new line is reported to sales and CCTV with
                                                        ' quantity 0 before it is added to the transaction.
                                                        Me.PushSales(objSalesBroadcast, objCCTV, objNewItem, 0, False, Me.WastageFlags.IsWastage)


                                                        AddItemToCollection(objNewItem.Quantity, objNewItem.StockQuantity, objNewItem.TotalValueIgnoreComps, _
                                                        objNewItem, "", Not objNewItem.CommitToSalesTotalsAtFinal, False, Nothing, Nothing, Nothing)

                                                        ' Added lines count toward dReduce straight away;
                                                        ' removed lines are added to it after the scan.
                                                        dReduce += CDbl(objTotal.dValue)

                                                    End If

                                                    ' Counts every part that was undone, whether by
                                                    ' removal or by a new line.
                                                    lCorrectCount += 1

                                                End If

                                                ' Parts are marked corrected only when the
                                                ' adjustment line is not recalled; for a recalled
                                                ' line they stay open.
                                                If objItem.IsRecalled = False Then
                                                    objTotal.ErrorCorrect()
                                                End If

                                                ' The journal's adjusted-times figure for the PLU
                                                ' line is refreshed for every matching entry.
                                                If Not objJournal Is Nothing Then
                                                    objJournal.SetAdjustedTimes(objPLUItem.Key, objPLUItem.AdjustedTimes)
                                                End If

                                            End If
                                        End If

                                    Next
                                End If
                            End If

                        Next

                    Next

                    If Not Me.m_collJournalItems Is Nothing AndAlso m_collJournalItems.Count > 0 Then
                        For Each objPluDiscItem In m_collJournalItems
                        Next
                    End If

                    ' Queued lines are removed only after the scan, so GetJournalItem still finds
                    ' every line while the parts are processed. Every queued line came from
                    ' GetJournalItem, which only returns lines when m_collJournalItems exists.
                    For Each objPluDiscItem In arrCorrectedItems

                        If m_collJournalItems.Contains(objPluDiscItem) Then
                            m_collJournalItems.Remove(objPluDiscItem)
                        End If

                        dReduce += objPluDiscItem.TotalValue

                    Next

                    If Not Me.m_collJournalItems Is Nothing AndAlso m_collJournalItems.Count > 0 Then
                        For Each objPluDiscItem In m_collJournalItems
                        Next
                    End If

                End If

                ' The two totals are compared at two decimals. Example: an adjustment of -2.00
                ' split as -1.20 on one PLU, whose unwritten discount line is removed, and -0.80
                ' on another, which gets a new line, gives dReduce -2.00 and no log entry.
                If Math.Round(dSavedAdjustmentValue, 2) <> Math.Round(dReduce, 2) Then
                    cLog.Log(szAppPath, eLog, "CorrectPlusDiscount " & dSavedAdjustmentValue & " <> " & dReduce)
                End If

                ' Logged when the adjustment matched no uncorrected non-zero part anywhere.
                If lCorrectCount = 0 Then
                    cLog.Log(szAppPath, eLog, "CorrectPlusDiscount CorrectCount = 0")
                End If

        End Select

    End Sub


    ''' <summary>
    ''' Takes dVal off one adjustment part's hidden discount line. When there is no unwritten line
    ''' to change, it adds a new system-corrected discount line of value dVal instead. Nothing
    ''' happens when objTotal is Nothing, has value 0 or is already corrected. Each step that fails
    ''' to find a usable line logs why.
    ''' </summary>
    Public Sub ReducePlusDiscount(ByVal szAppPath As String, _
                                  ByVal eLog As cLog.eLogType, _
                                  ByRef objCurrentClerk As cClerkRec, _
                                  ByVal objTotal As cAdjustmentTotal, _
                                  ByVal dVal As Double, _
                                  ByVal objAdjustment As cTransItem, _
                                  ByVal objThisEcr As cECRRec)

        Dim objPluDiscItem As cTransItem
        Dim objNewItem As cTransItem
        Dim lCorrectCount As Integer
        Dim bFound As Boolean

        lCorrectCount = 0

        If Not objTotal Is Nothing Then
            If objTotal.dValue <> 0 Then
                cLog.Log(szAppPath, eLog, "In ReducePlusDiscount Val: " & objTotal.dValue)
                If objTotal.bCorrected = False Then

                    bFound = False
                    If objTotal.PluDiscLineGUID.Length > 0 Then
                        objPluDiscItem = GetJournalItem(objTotal.PluDiscLineGUID)
                        If Not objPluDiscItem Is Nothing Then
                            If objPluDiscItem.LineType = cTransItem.eLineTypes.ePlusDiscount Then
                                If objPluDiscItem.JournalWritten = False Then

                                    ' The line is changed only while it still equals the part's
                                    ' stored value. Example: part -3.00, line -3.00 and dVal -1.00
                                    ' leave the line at -2.00, rounded to four places. If the two
                                    ' values differ, the line is only logged, yet bFound is still
                                    ' set, so no new line is added either.
                                    If objTotal.dValue = objPluDiscItem.TotalValue Then
                                        With objPluDiscItem
                                            .TotalValue -= dVal
                                        End With
                                        objPluDiscItem.TotalValue = Math.Round(objPluDiscItem.TotalValue, 4)
                                        cLog.Log(szAppPath, eLog, "In ReducePlusDiscount Reduce Val: " & dVal & " Item: " & objPluDiscItem.Offset & " - " & objPluDiscItem.Description & " ECStatus: " & CInt(objPluDiscItem.CorrectedStatus))
                                    Else
                                        cLog.Log(szAppPath, eLog, "In ReducePlusDiscount How does this happen investigate " & objTotal.dValue & " <> " & objPluDiscItem.TotalValue)
                                    End If

                                    bFound = True
                                Else
                                    cLog.Log(szAppPath, eLog, "In ReducePlusDiscount objPluDiscItem.JournalWritten")
                                End If

                            Else
                                cLog.Log(szAppPath, eLog, "In ReducePlusDiscount Invalid Line Type: " & objPluDiscItem.LineType & " Desc: " & objPluDiscItem.Description & " Offset: " & objPluDiscItem.Offset)
                            End If
                        Else
                            cLog.Log(szAppPath, eLog, "In ReducePlusDiscount objPluDiscItem Not Found For: " & objTotal.PluDiscLineGUID)
                        End If
                    Else
                        cLog.Log(szAppPath, eLog, "In ReducePlusDiscount objTotal.PluDiscLineGUID.Length = 0")
                    End If

                    ' Reached when the GUID is empty, or the line is missing, has another type or
                    ' was already written. The new line takes its details from the adjustment line
                    ' rather than a PLU line, and its Offset from the part's lPluNo. It is always
                    ' marked eSystemCorrected with reason 0.
                    If bFound = False Then
                        objNewItem = New cTransItem

                        objNewItem.LineType = cTransItem.eLineTypes.ePlusDiscount
                        objNewItem.Offset = objTotal.lPluNo
                        objNewItem.HiddenOnJournal = True
                        objNewItem.TotalValue = CDbl(dVal)
                        objNewItem.Description = objAdjustment.Description
                        objNewItem.PriceLevel = objAdjustment.PriceLevel
                        objNewItem.Quantity = 1
                        objNewItem.StockQuantity = 1
                        objNewItem.ClerkSoldItem = objAdjustment.ClerkSoldItem
                        objNewItem.LineSalesType = objAdjustment.LineSalesType
                        objNewItem.LineSalesMode = objAdjustment.LineSalesMode
                        objNewItem.EcrSoldItem = objAdjustment.EcrSoldItem
                        objNewItem.SetEcrDetails(objThisEcr)
                        objNewItem.SeatNo = Me.CurrentSeatNo
                        objNewItem.CorrectedStatus = cTransItem.eCorrectionType.eSystemCorrected
                        If Not objCurrentClerk Is Nothing Then
                            objNewItem.ClerkCorrectedItem = objCurrentClerk.ClerkID
                        End If
                        objNewItem.SetCorrectedDetails(objThisEcr)
                        objNewItem.AddToSubTotal = False
                        objNewItem.RefundType = RefundFlags.RefundType
                        objNewItem.AdjustmentReason = objAdjustment.AdjustmentReason
                        objNewItem.AdjustmentNo = objAdjustment.AdjustmentNo
                        objNewItem.SalesGroup = objAdjustment.SalesGroup
                        objNewItem.MajorGroup = objAdjustment.MajorGroup
                        objNewItem.PrimaryGroup = objAdjustment.PrimaryGroup
                        objNewItem.ModifierNo = objAdjustment.ModifierNo
                        objNewItem.ItemPrice = objAdjustment.TotalValue
                        objNewItem.SeatingArea = CInt(objAdjustment.SeatingArea)
                        objNewItem.SoldAsCondiment = objAdjustment.SoldAsCondiment
                        objNewItem.HasCondiments = objAdjustment.HasCondiments
                        objNewItem.IsServiceCharge = objAdjustment.IsServiceCharge
                        objNewItem.LineKey = objTotal.lLineKey
                        objNewItem.LinkedLineKey = objAdjustment.LineKey
                        objNewItem.ErrorCorrectReason = 0

                        ' Nothing is passed for both targets, so PushSales reports nothing and the
                        ' line goes straight into the transaction.
                        Me.PushSales(Nothing, Nothing, objNewItem, 0, False, Me.WastageFlags.IsWastage)

                        AddItemToCollection(objNewItem.Quantity, objNewItem.StockQuantity, objNewItem.TotalValueIgnoreComps, _
                        objNewItem, "", Not objNewItem.CommitToSalesTotalsAtFinal, False, Nothing, Nothing, Nothing)


                    End If

                    lCorrectCount += 1

                End If
            End If
        End If

        If lCorrectCount = 0 Then
            cLog.Log(szAppPath, eLog, "In ReducePlusDiscount No Items Corrected")
        End If

    End Sub

    ''' <summary>
    ''' Linear search of m_collJournalItems by Key that returns the first match, or Nothing when
    ''' there is no match or no collection. Both discount routines use it to find a part's hidden
    ''' line through its GUID.
    ''' </summary>
    Public Function GetJournalItem(ByVal szItemKey As String) As cTransItem

        Dim objItem As cTransItem
        If Not m_collJournalItems Is Nothing Then

            For Each objItem In m_collJournalItems
                If objItem.Key = szItemKey Then
                    Return objItem
                End If
            Next

        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Sends one line's corrected flag, by its Key, to the journal control and to the rear screen.
    ''' Either target may be Nothing and is then skipped, and a Nothing line does nothing.
    ''' </summary>
    Private Sub SetErrorCorrect(ByVal objJournal As CustomJournal, ByVal objTransItem As cTransItem, ByRef objRearForm As frmRearScreen, ByVal bCorrected As Boolean)
        If Not objTransItem Is Nothing Then
            If Not objJournal Is Nothing Then
                objJournal.SetErrorCorrect(objTransItem.Key, bCorrected)
            End If
            If Not objRearForm Is Nothing Then objRearForm.SetErrorCorrect(objTransItem.Key, bCorrected)
        End If
    End Sub


    ''' <summary>
    ''' Returns True only for the two clerk correction types; system corrections and every other
    ''' type give False.
    ''' </summary>
    Public Function ClerkCorrection(ByVal eType As cTransItem.eCorrectionType) As Boolean
        Select Case eType
            Case cTransItem.eCorrectionType.eClerkCorrected, cTransItem.eCorrectionType.eClerkCorrectedAfterStore
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Splits a PLU line into iTotalShare shares and returns them in a cShareItemResult. The source
    ''' line stays as the first share and is reduced by each later share, and the last share takes
    ''' whatever remains after rounding. Each uncorrected adjustment part on the line is then spread
    ''' the same way over the shares through ReducePlusDiscount and ReduceItemValue. A Nothing
    ''' source gives an empty result.
    ''' </summary>
    Public Function ShareItem(ByVal szAppPath As String, _
                              ByRef objCurrentClerk As cClerkRec, _
                              ByVal objSourcePLUItem As cTransItem, _
                              ByVal iTotalShare As Integer, _
                              ByVal objThisEcr As cECRRec) As cShareItemResult

        Dim objTotal As cAdjustmentTotal
        Dim objShareItemResult As cShareItemResult
        Dim dReducePlu As Decimal
        Dim dReducePer As Decimal
        Dim i As Integer

        objShareItemResult = New cShareItemResult

        If Not objSourcePLUItem Is Nothing Then

            ' dReducePlu tracks the value not yet given to a share; dReducePer is the unrounded
            ' equal share.
            dReducePlu = CDec(objSourcePLUItem.TotalValue)
            dReducePer = CDec(objSourcePLUItem.TotalValue / iTotalShare)

            For i = 1 To iTotalShare

                ' The last share takes the remainder, so the shares add up to the original after
                ' rounding. Example: 10.00 in 3 shares gives 3.333... per share. The remainder
                ' rounds to 6.67 after the first share and to 3.34 after the second, so the third
                ' share is 3.34.
                If i = iTotalShare Then
                    dReducePer = dReducePlu
                End If

                ' The source line keeps the first share and is reduced by each share split off.
                If i = 1 Then
                    objShareItemResult.AddMainPLU(objSourcePLUItem)
                Else
                    objShareItemResult.AddPLU(objSourcePLUItem, dReducePer, i)
                    ReduceItemValue(objSourcePLUItem, dReducePer)
                End If

                ' Rounding the remainder to two places on each pass keeps it a currency amount,
                ' even though dReducePer itself is not rounded.
                dReducePlu = CDec(dReducePlu - dReducePer)
                dReducePlu = CDec(Math.Round(dReducePlu, 2))


            Next

            Dim s As cTransItem.eLineTypes
            s = objSourcePLUItem.LineType
            ' Adjustment parts are spread after the item value, so every share already exists in
            ' m_arrSharedItems.
            For Each objTotal In objSourcePLUItem.AdjustMentKeys.Items

                ' Corrected parts, and parts whose adjustment line FindItem cannot find, are not
                ' spread.
                If objTotal.bCorrected = False Then
                    Dim objAdjustment As cTransItem
                    objAdjustment = FindItem(objTotal.szKey)
                    If Not objAdjustment Is Nothing Then
                        Dim nAdjVal As Double
                        ' Each share's part is rounded to two places. nLastAdj starts as the whole
                        ' part less one share, and that share belongs to the source.
                        nAdjVal = objTotal.dValue / iTotalShare
                        nAdjVal = Math.Round(nAdjVal, 2)
                        Dim nTotalAdjVal As Double = 0
                        Dim nAdjValToUse As Double
                        Dim iShare As Integer = 1
                        ' Example: a part of -1.00 in 3 shares gives nAdjVal -0.33 and nLastAdj
                        ' -0.67. With the source enumerated first, it keeps -0.33. The second
                        ' share takes -0.33, leaving nLastAdj at -0.34, and the last share takes
                        ' -0.34, so the parts add up to -1.00.
                        Dim nLastAdj As Double = Math.Round(objTotal.dValue - nAdjVal, 4)
                        ' A part too small to give a non-zero rounded share, such as 0.01 in 3, is
                        ' not spread at all.
                        If nAdjVal <> 0 Then
                            For Each objEntry As Object In objShareItemResult.m_arrSharedItems
                                Dim ss As DictionaryEntry = CType(objEntry, DictionaryEntry)
                                Dim itm = CType(ss.Value, cShareItemResult.cShareItem)
                                ' The last entry enumerated takes nLastAdj instead of nAdjVal,
                                ' which absorbs the rounding.
                                If iShare = objShareItemResult.m_arrSharedItems.Count Then
                                    nAdjValToUse = nLastAdj
                                Else
                                    nAdjValToUse = nAdjVal
                                End If
                                ' The hidden discount line is reduced for every share. Only shares
                                ' other than the source record the adjustment part and take it off
                                ' the adjustment line and the remainder, because the source's part
                                ' stays on the line and was taken off nLastAdj up front.
                                ReducePlusDiscount(szAppPath, cLog.eLogType.eSplitBillByItem, objCurrentClerk, objTotal, nAdjValToUse, objAdjustment, objThisEcr)
                                If itm.m_bSource = False Then
                                    itm.AddAdjustment(objTotal, CDec(nAdjValToUse), objAdjustment)
                                    ReduceItemValue(objAdjustment, CDec(nAdjValToUse))
                                End If

                                iShare += 1
                                ' Only non-source shares reduce the remainder, matching the
                                ' source's part that was taken off when nLastAdj was set.
                                If itm.m_bSource = False Then nLastAdj -= nAdjValToUse

                            Next

                        End If
                    End If
                End If

            Next

        End If

        Return objShareItemResult

    End Function

#End Region

End Class
