' Decides whether an adjustment may be applied to the current transaction and gathers the basket
' lines it would act on. CanUseAdjustment runs CheckAdjustmentRestrictions, which covers the
' disabled flag, location, seating area, run dates, date and time restrictions, track type, usage
' cap, covers and loyalty card. It then needs a cached watch set, resolves the journal's selected
' PLU line and calls Requirementsmet, the sale-total check and the once-per-sale and once-per-card
' checks, stopping at the first error. GetBasketArray filters PLU lines by basket number, and
' MarkItems sorts them and fills a cMarkedRec by the watch's requirement method. MarkItemsFinal
' flags the cheapest entry of such a record and appends linked condiments. The methods share the
' transaction lines' QtyToAdjust and AdjustMentKeys, which MarkItems raises to reserve quantity
' and lowers again when a requirement cannot be filled.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.HttpUtility
Imports CustomControl
Imports EposDatabase.cTransaction
Imports Newtonsoft.Json

Partial Public Class cTransaction

#Region "Private Methods - Allows access from Child Transactions"
    ''' <summary>
    ''' Returns the uncorrected PLU lines that use basket iBasketNo, minus those excluded by the
    ''' adjustment's settings. A line that fails its sold-time restriction sets m_bError and the
    ''' message, but the loop carries on, so the result can hold matches and an error together, with
    ''' the last failure's text kept. m_arrRet is never Nothing; with no matches it is an empty
    ''' list.
    ''' </summary>
    Private Function GetBasketArray(ByVal objAdjustment As cAdjustmentsItem, ByVal iBasketNo As Integer, ByVal bIgnoreComps As Boolean) As cGetBasketArrayResult
        Dim bBasketMatchFound As Boolean = False
        Dim bInAdjustmentTimeFrame As Boolean
        ' Created once and reused for the sold-time check of every line.
        Dim objTimeRestriction As New cTimeRestrictions
        Dim bDontIncludeComponentItems As Boolean
        Dim objReturn As New cGetBasketArrayResult
        objReturn.m_szError = String.Empty
        objReturn.m_arrRet = New ArrayList

        If Not Me.TransItems Is Nothing Then
            If Not Me.TransItems.Items Is Nothing Then
                For Each objTransLine As cTransItem In Me.TransItems.Items
                    If Not objTransLine Is Nothing Then
                        If objTransLine.LineType = cTransItem.eLineTypes.ePLU Then
                            ' Despite its name, True here means the line is kept. It turns False
                            ' only when bIgnoreComps is set and the line has a nonzero CompValue,
                            ' so component lines are dropped.
                            bDontIncludeComponentItems = True
                            If bIgnoreComps AndAlso objTransLine.CompValue <> 0 Then bDontIncludeComponentItems = False
                            If bDontIncludeComponentItems Then
                                If objTransLine.ErrorCorrected = False Then
                                    bBasketMatchFound = False
                                    ' Basket membership is decided by the line itself. The
                                    ' following checks can only clear the match, never set it.
                                    If objTransLine.UsesBasket(iBasketNo) Then bBasketMatchFound = True
                                    If bBasketMatchFound Then
                                        ' Lines with a MainPlu hang off another line; they are
                                        ' dropped when the adjustment ignores condiments in the
                                        ' basket.
                                        If objAdjustment.IgnoreCondimentsInBasket AndAlso Not objTransLine.MainPlu Is Nothing Then bBasketMatchFound = False
                                    End If
                                    If bBasketMatchFound Then
                                        ' Lines that already carry an adjustment are excluded when
                                        ' only undiscounted items may be discounted.
                                        If objAdjustment.m_bOnlyDiscountNonDiscountedItems AndAlso objTransLine.ItemHasBeenAdjusted Then
                                            bBasketMatchFound = False
                                        End If
                                    End If
                                    If bBasketMatchFound Then
                                        If objAdjustment.m_bDontDiscountZeroValueItems Then
                                            'Skip If Item Total Is Zero
                                            If objTransLine.TotalValue() = 0 Then bBasketMatchFound = False
                                        End If
                                    End If
                                    If bBasketMatchFound Then
                                        'Has This Adjustment Been Barred By A Table Setting ?
                                        If objAdjustment.CheckItemSoldTimeForRestriction Then
                                            bInAdjustmentTimeFrame = objTimeRestriction.IsAllowed(cTimeRestrictionsRec.eNumRestrictionTypes.eAdjustments, objAdjustment.m_lAdjustMentNo, objTransLine.DateTimeSold)
                                        Else
                                            bInAdjustmentTimeFrame = True
                                        End If
                                        If bInAdjustmentTimeFrame Then
                                            objReturn.m_arrRet.Add(objTransLine)
                                        Else
                                            objReturn.m_bError = True
                                            objReturn.m_szError = "Not Allowed Due To Date/Time Restriction"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return objReturn
    End Function

    ''' <summary>
    ''' Collects the lines for the watch's group number, with component lines ignored, sorts them
    ''' and fills a cMarkedRec with quantity, journal count and subtotal by the watch's requirement
    ''' method. m_bReturn True means the requirement was met. The two order-X methods reserve units
    ''' by raising each line's QtyToAdjust, so later passes see only AdjustedQty - QtyToAdjust. When
    ''' the requirement cannot be filled, entries for lines whose AdjustMentKeys contains
    ''' szAdjustGUID are reversed.
    ''' </summary>
    Private Function MarkItems(ByVal objAdjustment As cAdjustmentsItem, ByVal objSelectedItem As cTransItem, ByVal objWatch As cAdjustmentWatchesItem, ByVal szAdjustGUID As String, ByVal iWatchPos As Integer) As cMarkedRec
        Dim objReturn As New cMarkedRec
        Dim objAdd As cMarkedRec.cAddedItems
        objReturn.m_bReturn = False
        Dim objItemArray As cGetBasketArrayResult = Me.GetBasketArray(objAdjustment, objWatch.m_AdjustMentGroupNumber, True)
        Dim objSort As New cTransactionSorter
        Dim arrItemArray As ArrayList
        Dim objTran As cTransItem
        Dim iCount As Integer
        Dim iReqQty As Double
        Dim dItemValue As Double
        Dim dActualValue As Double
        Dim iQtyAllocated As Integer
        Dim bThisWasSet As Boolean
        Dim iAdjustmentQty As Integer

        ' At adjustment level the flag maps directly: most expensive first sorts high to low. At
        ' watch level the percent-discount-cheapest reward flips the direction. With that reward,
        ' "most expensive first" sorts low to high and the other setting sorts high to low.
        If objAdjustment.m_eDiscountUsing = cAdjustmentsItem.eDiscountUsingType.eAdjustmentLevel Then
            'Adjustment Level Sort
            If objAdjustment.m_bDiscountMostExpensiveItemsFirst Then
                objSort.SortOrder = cTransactionSorter.cTransSorterItem.eSortOrder.eSortPriceHighToLow
            Else
                objSort.SortOrder = cTransactionSorter.cTransSorterItem.eSortOrder.eSortPriceLowToHigh
            End If
        Else
            'Watch Level Sort
            If objAdjustment.m_bDiscountMostExpensiveItemsFirst Then
                If objWatch.m_RewardMethod = cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentDiscCheapestItem Then
                    objSort.SortOrder = cTransactionSorter.cTransSorterItem.eSortOrder.eSortPriceLowToHigh
                Else
                    objSort.SortOrder = cTransactionSorter.cTransSorterItem.eSortOrder.eSortPriceHighToLow
                End If
            Else
                If objWatch.m_RewardMethod = cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentDiscCheapestItem Then
                    objSort.SortOrder = cTransactionSorter.cTransSorterItem.eSortOrder.eSortPriceHighToLow
                Else
                    objSort.SortOrder = cTransactionSorter.cTransSorterItem.eSortOrder.eSortPriceLowToHigh
                End If
            End If
        End If

        ' Whether condiment lines travel with their main items in the sort follows the
        ' adjustment's link setting.
        objSort.m_bIncCondiments = objAdjustment.LinkCondimentsToMainPluItems
        arrItemArray = objSort.SortTransacton(Me, objItemArray.m_arrRet)

        'Set Array ID
        For iCount = 0 To Me.TransItems.Items.Count - 1
            objTran = Me.TransItems.Items()(iCount)
            If Not objTran Is Nothing Then Me.TransItems.SetKey(iCount, objTran.Key)
        Next

        Select Case objWatch.m_RequireMentMethod
            ' Every sorted line is added at its full Quantity. The subtotal sums AdjustedValue,
            ' limited to this adjustment number's view when other discounts are excluded. The
            ' requirement counts as met only if at least one line matched; an empty basket leaves
            ' m_bReturn False.
            Case cAdjustmentWatchesItem.eNumReqMethod.eReqMethodAllInBasket
                If arrItemArray.Count > 0 Then
                    For Each objItem As cTransItem In arrItemArray
                        objReturn.AddTranItem(objItem.Quantity, objItem, False, False, objWatch)

                        objReturn.m_iActualQty = objReturn.m_iActualQty + objItem.AdjustedQty
                        objReturn.m_iJournalCount = objReturn.m_iJournalCount + 1

                        Dim dValue As Double
                        If objAdjustment.DontIncludeOtherDiscountValues = True Then
                            'Compiled Disc
                            dValue = objItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
                        Else
                            'Normal Disc
                            dValue = objItem.AdjustedValue(True)
                        End If

                        objReturn.m_dSubTotal = objReturn.m_dSubTotal + dValue
                    Next
                    objReturn.m_bReturn = True
                End If
            ' Uses the selected line only, so objSelectedItem must be set for this method.
            ' Once-per-item counts a single unit at ItemPrice, negated for refunds, and only while
            ' the line still has unreserved quantity. Otherwise the whole line is counted at its
            ' AdjustedValue.
            Case cAdjustmentWatchesItem.eNumReqMethod.eReqMethodSelectedItem
                Dim iQty As Integer
                Dim dValue As Double

                If objAdjustment.m_bOnlyOncePerItem Then
                    dValue = 0
                    iQty = 1
                    ' When AdjustedQty equals QtyToAdjust, every unit is already reserved and
                    ' nothing is added, so m_bReturn stays False.
                    If objSelectedItem.AdjustedQty - objSelectedItem.QtyToAdjust <> 0 Then
                        If Me.RefundFlags.IsRefund() Then
                            dValue = objSelectedItem.ItemPrice * -1
                        Else
                            dValue = objSelectedItem.ItemPrice
                        End If
                        objReturn.m_iActualQty = objReturn.m_iActualQty + iQty
                        objReturn.m_iJournalCount = objReturn.m_iJournalCount + 1
                        objReturn.m_dSubTotal = objReturn.m_dSubTotal + (iQty * dValue)
                        objReturn.AddTranItem(iQty, objSelectedItem, False, False, objWatch)
                        objReturn.m_bReturn = True
                    End If
                Else
                    objReturn.m_iActualQty = objReturn.m_iActualQty + objSelectedItem.AdjustedQty
                    objReturn.m_iJournalCount = objReturn.m_iJournalCount + 1
                    If objAdjustment.DontIncludeOtherDiscountValues = True Then
                        dValue = objSelectedItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
                    Else
                        dValue = objSelectedItem.AdjustedValue(True)
                    End If
                    objReturn.m_dSubTotal = objReturn.m_dSubTotal + dValue
                    objReturn.AddTranItem(objSelectedItem.Quantity, objSelectedItem, False, False, objWatch)
                    objReturn.m_bReturn = True
                End If

            ' Totals AdjustedQty per ItemModifierKey, then tries keys whose total reaches
            ' RequireMentValue. Each line with that key gives at most its unreserved units, in
            ' sorted order. Example: requirement 3 and two like lines with 2 unreserved each; the
            ' first gives 2 and the second 1, iReqQty reaches 0 and m_bReturn is True.
            Case cAdjustmentWatchesItem.eNumReqMethod.eReqMethodOrderXSameItems
                'Get Item Total Of Like Items
                Dim objItemTotals As New Hashtable
                Dim objItemQty As cTransItem
                Dim iCurrQty As Integer
                Dim objHashEntry As DictionaryEntry

                For Each objItem As cTransItem In arrItemArray
                    'Add Entry
                    If objItemTotals.ContainsKey(objItem.ItemModifierKey) Then
                        ' Hashtable values come back as Object; with Option Strict Off the stored
                        ' count converts back to Integer here.
                        iCurrQty = objItemTotals.Item(objItem.ItemModifierKey)
                    Else
                        iCurrQty = 0
                        objItemTotals.Add(objItem.ItemModifierKey, iCurrQty)
                    End If

                    iCurrQty = iCurrQty + objItem.AdjustedQty
                    objItemTotals.Item(objItem.ItemModifierKey) = iCurrQty
                Next

                Dim objTotalCountEnum As IDictionaryEnumerator = objItemTotals.GetEnumerator
                ' Hashtable enumeration order is not defined, so when several keys qualify, which
                ' one is tried first does not follow the sorted line order.
                Do While objTotalCountEnum.MoveNext
                    objHashEntry = objTotalCountEnum.Current
                    iCurrQty = objHashEntry.Value
                    ' The total uses AdjustedQty, not unreserved quantity. A key can therefore
                    ' qualify and still fail to fill because earlier passes reserved its units;
                    ' the rollback below handles that.
                    If iCurrQty >= objWatch.m_RequireMentValue Then
                        iReqQty = objWatch.m_RequireMentValue
                        bThisWasSet = False
                        For Each objItemQty In arrItemArray
                            If objItemQty.ItemModifierKey = objHashEntry.Key Then
                                If Me.RefundFlags.IsRefund() Then
                                    dItemValue = objItemQty.ItemPrice * -1
                                Else
                                    dItemValue = objItemQty.ItemPrice
                                End If
                                iQtyAllocated = objItemQty.AdjustedQty - objItemQty.QtyToAdjust
                                If iQtyAllocated > 0 Then
                                    ' Takes the smaller of what is still needed and what the line
                                    ' has unreserved. Example: need 3 with 2 unreserved gives 2,
                                    ' leaving 1 for the next like line.
                                    If iQtyAllocated >= iReqQty Then
                                        iAdjustmentQty = iReqQty
                                    Else
                                        iAdjustmentQty = iQtyAllocated
                                    End If
                                    objReturn.m_iActualQty = objReturn.m_iActualQty + iAdjustmentQty
                                    objReturn.m_iJournalCount = objReturn.m_iJournalCount + 1
                                    objReturn.m_dSubTotal = objReturn.m_dSubTotal + (iAdjustmentQty * dItemValue)
                                    objReturn.AddTranItem(iAdjustmentQty, objItemQty, False, False, objWatch)
                                    objItemQty.QtyToAdjust = objItemQty.QtyToAdjust + iAdjustmentQty
                                    bThisWasSet = True
                                    iReqQty = iReqQty - iAdjustmentQty
                                    If iReqQty < 1 Then Exit For
                                End If
                            End If
                        Next

                        ' The key could not be filled. Every added entry whose line holds
                        ' szAdjustGUID has its quantity, journal count, price-based subtotal and
                        ' QtyToAdjust reversed, and m_XQty is zeroed. The walk covers all of
                        ' ItemsAdded, not just this key, and m_bReturn False moves the loop to the
                        ' next key.
                        If iReqQty > 0 Then
                            If bThisWasSet = True Then
                                For Each objAdd In objReturn.ItemsAdded.Items
                                    objItemQty = objAdd.m_objTranItem
                                    If objItemQty.AdjustMentKeys.Contains(szAdjustGUID) Then
                                        objReturn.m_iActualQty = objReturn.m_iActualQty - objAdd.m_XQty
                                        objReturn.m_iJournalCount = objReturn.m_iJournalCount - 1
                                        If Me.RefundFlags.IsRefund() Then
                                            dActualValue = objAdd.m_XQty * (objItemQty.ItemPrice * -1)
                                        Else
                                            dActualValue = objAdd.m_XQty * objItemQty.ItemPrice
                                        End If
                                        objReturn.m_dSubTotal = objReturn.m_dSubTotal - dActualValue
                                        objItemQty.AdjustMentKeys.Remove(szAdjustGUID)
                                        objItemQty.QtyToAdjust = objItemQty.QtyToAdjust - objAdd.m_XQty
                                        objAdd.m_XQty = 0
                                    End If
                                Next
                            End If
                            objReturn.m_bReturn = False
                        Else
                            objReturn.m_bReturn = True
                        End If
                    End If
                    ' Stops at the first key that fills its requirement; later qualifying keys are
                    ' not tried.
                    If objReturn.m_bReturn = True Then Exit Do
                Loop
            ' Same filling as the like-items case but across all sorted lines regardless of key,
            ' so the sort order chosen above decides which lines are taken. Example: requirement 4
            ' with lines holding 3 and 5 unreserved takes 3 then 1.
            Case cAdjustmentWatchesItem.eNumReqMethod.eReqMethodOrderXItems
                iReqQty = objWatch.m_RequireMentValue
                bThisWasSet = False
                For Each objItemQty As cTransItem In arrItemArray
                    If Me.RefundFlags.IsRefund() Then
                        dItemValue = objItemQty.ItemPrice * -1
                    Else
                        dItemValue = objItemQty.ItemPrice
                    End If
                    iQtyAllocated = objItemQty.AdjustedQty - objItemQty.QtyToAdjust
                    If iQtyAllocated > 0 Then
                        If iQtyAllocated >= iReqQty Then
                            iAdjustmentQty = iReqQty
                        Else
                            iAdjustmentQty = iQtyAllocated
                        End If
                        objReturn.m_iActualQty = objReturn.m_iActualQty + iAdjustmentQty
                        objReturn.m_iJournalCount = objReturn.m_iJournalCount + 1
                        objReturn.m_dSubTotal = objReturn.m_dSubTotal + (iAdjustmentQty * dItemValue)
                        objReturn.AddTranItem(iAdjustmentQty, objItemQty, False, False, objWatch)
                        objItemQty.QtyToAdjust = objItemQty.QtyToAdjust + iAdjustmentQty
                        bThisWasSet = True
                        iReqQty = iReqQty - iAdjustmentQty
                        If iReqQty < 1 Then Exit For
                    End If
                Next

                ' Not enough unreserved units in the whole basket. Partial reservations for lines
                ' holding szAdjustGUID are reversed exactly as in the like-items case, and the
                ' result reports failure.
                If iReqQty > 0 Then
                    If bThisWasSet = True Then
                        For Each objAdd In objReturn.ItemsAdded.Items
                            Dim objItem As cTransItem = objAdd.m_objTranItem
                            If objItem.AdjustMentKeys.Contains(szAdjustGUID) Then
                                objReturn.m_iActualQty = objReturn.m_iActualQty - objAdd.m_XQty
                                objReturn.m_iJournalCount = objReturn.m_iJournalCount - 1
                                If Me.RefundFlags.IsRefund() Then
                                    dActualValue = objAdd.m_XQty * (objItem.ItemPrice * -1)
                                Else
                                    dActualValue = objAdd.m_XQty * objItem.ItemPrice
                                End If
                                objReturn.m_dSubTotal = objReturn.m_dSubTotal - dActualValue
                                objItem.AdjustMentKeys.Remove(szAdjustGUID)
                                objItem.QtyToAdjust = objItem.QtyToAdjust - objAdd.m_XQty
                                objAdd.m_XQty = 0
                            End If
                        Next
                    End If
                    objReturn.m_bReturn = False
                Else
                    objReturn.m_bReturn = True
                End If
        End Select
        Return objReturn
    End Function

    ''' <summary>
    ''' Works on a filled cMarkedRec in place. It first flags the cheapest non-condiment entry. When
    ''' condiments are linked, it then appends every uncorrected condiment line whose MainPlu is one
    ''' of the added main lines, adding each once and updating quantity, journal count and subtotal.
    ''' </summary>
    Private Sub MarkItemsFinal(ByVal objAdjustment As cAdjustmentsItem, ByRef objReturn As cMarkedRec)
        Dim objAddItem As cTransItem
        Dim objCheapestItem As cMarkedRec.cAddedItems = Nothing
        Dim bThisIsTheBatchMember As Boolean
        Dim objWatch As cAdjustmentWatchesItem = Nothing

        'Flag Cheapest Item
        For Each objAdd As cMarkedRec.cAddedItems In objReturn.ItemsAdded.Items
            objAddItem = objAdd.m_objTranItem
            If objAdd.m_bLinkedCondiment = False Then
                ' The first entry seeds the search. The strict less-than keeps the earliest entry
                ' when prices tie, so exactly one entry is flagged whenever any non-condiment
                ' entry exists.
                If objCheapestItem Is Nothing Then objCheapestItem = objAdd
                If Not objCheapestItem Is Nothing AndAlso objAdd.ItemPrice < objCheapestItem.ItemPrice Then
                    objCheapestItem = objAdd
                End If
            End If
        Next
        If Not objCheapestItem Is Nothing Then objCheapestItem.m_bCheapestItem = True

        'Add Condiments If Not Already Added
        If objAdjustment.LinkCondimentsToMainPluItems Then
            ' Keys of lines already in the record go into this table so condiments collected
            ' earlier by MarkItems are not added a second time.
            Dim objAdded As New Hashtable
            'Add Batch Items To Hash So They Are Not Duplicated
            For Each objAdd As cMarkedRec.cAddedItems In objReturn.ItemsAdded.Items
                objAddItem = objAdd.m_objTranItem
                If objAdded.ContainsKey(objAddItem.Key) = False Then objAdded.Add(objAddItem.Key, Nothing)
            Next
            Dim arrCondimentsAdded As New ArrayList
            For Each objAdd As cMarkedRec.cAddedItems In objReturn.ItemsAdded.Items
                objAddItem = objAdd.m_objTranItem
                ' Condiments are looked up only for main lines, those with no MainPlu, by scanning
                ' the whole transaction for uncorrected lines pointing at them.
                If objAddItem.MainPlu Is Nothing Then
                    'Look For Condiment
                    For Each objCondimentAdd As cTransItem In TransItems.Items
                        If objCondimentAdd.ErrorCorrected = False AndAlso Not objCondimentAdd.MainPlu Is Nothing Then
                            If objAddItem.Key = objCondimentAdd.MainPlu.Key Then
                                ' Each matching condiment's price is added to the main entry's
                                ' extra condiment total, whether or not the condiment is newly
                                ' added.
                                objAdd.m_dAdditionalCondimentPrices = objAdd.m_dAdditionalCondimentPrices + objCondimentAdd.ItemPrice()
                                If objAdded.ContainsKey(objCondimentAdd.Key) = False Then
                                    ' A newly linked condiment takes its main line's QtyToAdjust,
                                    ' so it follows the main item's reservation.
                                    objCondimentAdd.QtyToAdjust = objAddItem.QtyToAdjust
                                    objAdded.Add(objCondimentAdd.Key, Nothing)
                                    arrCondimentsAdded.Add(objCondimentAdd)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            Dim objBatchMember As cTransaction.cMarkedRec.cAddedItems
            ' Each new condiment was found through an added main line, so this search always finds
            ' that entry and takes its watch.
            For Each objCondimentItem As cTransItem In arrCondimentsAdded
                'Find Batch Member
                For Each objAdd2 As cMarkedRec.cAddedItems In objReturn.ItemsAdded.Items
                    objBatchMember = objAdd2
                    If Not objCondimentItem.MainPlu Is Nothing AndAlso objCondimentItem.MainPlu.Key = objBatchMember.m_objTranItem.Key Then
                        objWatch = objBatchMember.m_objWatch
                        Exit For
                    End If
                Next

                ' The condiment is marked as the batch member when its main line is the entry
                ' flagged cheapest above.
                bThisIsTheBatchMember = False
                If Not objCheapestItem Is Nothing AndAlso Not objCondimentItem.MainPlu Is Nothing Then
                    If objCheapestItem.m_objTranItem.Key = objCondimentItem.MainPlu.Key Then bThisIsTheBatchMember = True
                End If
                objReturn.AddTranItem(objCondimentItem.Quantity, objCondimentItem, True, bThisIsTheBatchMember, objWatch)
                objReturn.m_iActualQty = objReturn.m_iActualQty + objCondimentItem.AdjustedQty
                objReturn.m_iJournalCount = objReturn.m_iJournalCount + 1
                Dim dValue As Decimal
                If objAdjustment.DontIncludeOtherDiscountValues = True Then
                    'Compiled Disc
                    dValue = objCondimentItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
                Else
                    'Normal Disc
                    dValue = objCondimentItem.AdjustedValue(True)
                End If
                objReturn.m_dSubTotal = objReturn.m_dSubTotal + dValue
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the restriction checks in a fixed order and returns at the first failure. All failures
    ''' use the title built from objAdjustment(False) plus " Error". A Nothing adjustment returns
    ''' eNoError. iCurrentQty is set to the existing usage count only when a maximum quantity
    ''' applies; otherwise it comes back 0.
    ''' </summary>
    Public Function CheckAdjustmentRestrictions(ByVal objThisEcr As cECRRec, ByVal lEcrLocation As Long, ByVal objAdjustment As cAdjustmentsItem, ByRef iCurrentQty As Integer, ByVal bUnattended As Boolean) As cAdjustmentResult
        Dim objReturn As New cAdjustmentResult
        Dim iCovers As Integer
        Dim objAllocated As cTransactionItems.cLoyaltyInfo

        iCovers = Me.Covers(True)

        objReturn.ReturnCode = enumErrorStatus.eNoError
        objReturn.ErrorText = String.Empty
        objReturn.MsgBoxTitle = String.Empty

        If objAdjustment Is Nothing Then Return objReturn

        'If Adjustment Is Disabled
        If objAdjustment.Disabled = True Then
            objReturn.ReturnCode = enumErrorStatus.eError
            objReturn.ErrorText = "Adjustment Disabled"
            objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
            Return objReturn
        End If

        'Get Seating Area
        Dim iSeatingArea As Integer = Me.SeatingArea
        ' Reset here so callers see 0 unless the maximum-quantity check below counts existing
        ' uses.
        iCurrentQty = 0

        ' With no seating area on the transaction, the ECR default is used. For unattended use,
        ' the last seating area used replaces it, even when a default was found.
        If iSeatingArea < 1 Then
            If Not objThisEcr Is Nothing Then iSeatingArea = objThisEcr.DefaultSeatArea
            If bUnattended Then iSeatingArea = Me.GetLastSeatingAreaUsed(objThisEcr)
        End If

        ' A cached location restriction for this location and adjustment blocks it outright; only
        ' when none is found do the remaining checks run.
        If (New cLocationsRestrict).FindCache(lEcrLocation, cLocationsRestrict.eRestrictType.eNumAdjustments, objAdjustment.m_lAdjustMentNo) Is Nothing Then
            Dim objSaRestict As New cSeatingAreaRestrictions
            Dim objSaReturn As cSeatingAreaRestrictions.cIsAllowedResult
            objSaReturn = objSaRestict.IsAllowed(cSeatingAreaRestrictionsRec.eNumRestrictionTypes.eAdjustments, objAdjustment.m_lAdjustMentNo, iSeatingArea)

            If objSaReturn.m_bOK = True Then
                If objAdjustment.DatesOK(objThisEcr) = False Then
                    objReturn.ReturnCode = enumErrorStatus.eError
                    objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                    ' Dates are compared as short date strings, so time of day is ignored.
                    ' Example: a run from 09:00 to 17:00 on one day gives the single-date "Only
                    ' Allowed On" message.
                    If objAdjustment.m_dtRunFrom.ToShortDateString = objAdjustment.m_dtRunTo.ToShortDateString Then
                        objReturn.ErrorText = "Only Allowed On " & cUtilities.FormatDateString(objAdjustment.m_dtRunFrom, False, "/")
                    Else
                        objReturn.ErrorText = "Only Allowed Between " & cUtilities.FormatDateString(objAdjustment.m_dtRunFrom, False, "/") & " And " & cUtilities.FormatDateString(objAdjustment.m_dtRunTo, False, "/")
                    End If
                    Return objReturn
                End If

                Dim objRestrict As New cDateRestrictions
                Dim sText As String = String.Empty
                ' Checked against the ECR's business date; sText is filled by the restriction
                ' check with the allowed dates shown in the message.
                If (objRestrict.IsAllowed(cDateRestrictionsRec.eNumRestrictionTypes.eAdjustments, objAdjustment.m_lAdjustMentNo, objThisEcr.BusinessDate, sText) = False) Then
                    objReturn.ReturnCode = enumErrorStatus.eError
                    objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                    objReturn.ErrorText = "Only Allowed On The Following Date: " & vbCrLf & sText
                    Return objReturn
                End If

                ' Skipped when sold-time checking is on, because GetBasketArray then tests each
                ' line's own sale time.
                If objAdjustment.CheckItemSoldTimeForRestriction = False Then
                    Dim objTime As New cTimeRestrictions
                    If (objTime.IsAllowed(cTimeRestrictionsRec.eNumRestrictionTypes.eAdjustments, objAdjustment.m_lAdjustMentNo) = False) Then
                        objReturn.ReturnCode = enumErrorStatus.eError
                        objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                        objReturn.ErrorText = "Not Allowed Due To Time Restriction"
                        Return objReturn
                    End If
                End If

                'Check Applys To Track
                If objAdjustment.m_eApplysToTrack <> cTransaction.eTrackType.eNone Then
                    If Me.TrackType <> objAdjustment.m_eApplysToTrack Then
                        objReturn.ReturnCode = enumErrorStatus.eError
                        objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                        objReturn.ErrorText = "Only Allowed On " & Me.TrackTypeDescription(objAdjustment.m_eApplysToTrack) & " Transactions"
                        Return objReturn
                    End If
                End If

                'Limit Usage of Adjustments Once Qty Criteria Has Been Met
                If objAdjustment.MaxAdjustmentQty > 0 Then
                    Dim arrItems As ArrayList = Me.GetLineItems(cTransItem.eLineTypes.eAdjustment, objAdjustment.m_lAdjustMentNo)
                    If Not arrItems Is Nothing Then
                        For Each objAdjItem As cTransItem In arrItems
                            iCurrentQty = iCurrentQty + objAdjItem.Quantity
                        Next
                    End If
                    If iCurrentQty >= objAdjustment.MaxAdjustmentQty Then
                        objReturn.ReturnCode = enumErrorStatus.eError
                        objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                        If objAdjustment.MaxAdjustmentQty > 1 Then
                            objReturn.ErrorText = "Only Allowed " & objAdjustment.MaxAdjustmentQty & " Times Per Sale"
                        Else
                            objReturn.ErrorText = "Only Allowed " & objAdjustment.MaxAdjustmentQty & " Time Per Sale"
                        End If
                        Return objReturn
                    End If
                End If

                'Check Covers
                If objAdjustment.m_iMinCovers > 0 AndAlso iCovers < objAdjustment.m_iMinCovers Then
                    objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                    objReturn.ReturnCode = enumErrorStatus.eError
                    objReturn.ErrorText = "Covers Must Be Greater Than " & objAdjustment.m_iMinCovers - 1
                    Return objReturn
                End If
                If objAdjustment.m_iMaxCovers > 0 AndAlso iCovers > objAdjustment.m_iMaxCovers Then
                    objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                    objReturn.ReturnCode = enumErrorStatus.eError
                    objReturn.ErrorText = "Covers Must Be Less Than " & objAdjustment.m_iMaxCovers
                    Return objReturn
                End If
                ' A missing card or an empty card number both set the error, but the method does
                ' not return here. The scheme check can still replace the text, and otherwise the
                ' final Return carries this error.
                objAllocated = Me.GetLastLoyaltyCard
                If objAdjustment.m_bOnlyAvailableAfterLoyaltySwipe = True Then
                    If Not objAllocated Is Nothing Then
                        If objAllocated.CardNo.Length = 0 Then
                            objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                            objReturn.ReturnCode = enumErrorStatus.eError
                            objReturn.ErrorText = "Only Allowed If Loyalty Card Used"
                        End If
                    Else
                        objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                        objReturn.ReturnCode = enumErrorStatus.eError
                        objReturn.ErrorText = "Only Allowed If Loyalty Card Used"
                    End If
                End If
                If objAllocated IsNot Nothing Then
                    ' Cards limited to scheme adjustments reject any adjustment the card does not
                    ' hold.
                    If objAllocated.OnlySchemeAdjustmentsAllowed AndAlso Not objAllocated.HasAdjustment(objAdjustment.m_lAdjustMentNo) Then
                        objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                        objReturn.ReturnCode = enumErrorStatus.eError
                        objReturn.ErrorText = "Only Adjustments Linked To Scheme Allowed"
                        Return objReturn
                    End If
                End If
            Else
                objReturn.ReturnCode = enumErrorStatus.eError
                objReturn.ErrorText = objSaReturn.m_szError
                objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                Return objReturn
            End If
        Else
            objReturn.ReturnCode = enumErrorStatus.eError
            objReturn.ErrorText = "Not Allowed Due To Location Restriction"
            objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
            Return objReturn
        End If

        Return objReturn
    End Function
#End Region

#Region "Private Methods"

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Public gate for applying an adjustment. It runs the restriction checks, requires a cached
    ''' watch set, then checks requirements, sale totals and once-per-sale and once-per-card limits.
    ''' The first failure is returned and eNoError means usable. The journal's selected line feeds
    ''' the requirement check only when it is a PLU line.
    ''' </summary>
    Public Function CanUseAdjustment(ByVal objJournal As CustomJournal, ByVal lEcrLocation As Long, ByVal objEcr As cECRRec, ByVal objAdjustment As cAdjustmentsItem, ByVal szCurrSymbol As String, ByVal bUnattended As Boolean) As cAdjustmentResult
        Dim objReturn As New cAdjustmentResult
        Dim iCurrentQty As Integer
        Dim objRestictionResult As cAdjustmentResult
        Dim objItem As cTransItem = Nothing
        Dim szWatchError As String = String.Empty

        ' iCurrentQty is filled by the restriction check but is not used further in this method.
        objRestictionResult = Me.CheckAdjustmentRestrictions(objEcr, lEcrLocation, objAdjustment, iCurrentQty, bUnattended)
        If objRestictionResult.ReturnCode = enumErrorStatus.eError Then
            Return objRestictionResult
        End If

        Dim objWatches As New cAdjustmentWatches
        Dim objWatchCache As cAdjustmentWatchCacheRec
        objWatchCache = objWatches.FindCache(objAdjustment.m_lAdjustMentNo)
        If objWatchCache Is Nothing Then
            objReturn.ReturnCode = enumErrorStatus.eError
            objReturn.ErrorText = "No Adjustment Watches Configured"
            objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
            Return objReturn
        End If

        If Not objJournal Is Nothing Then
            If Not objJournal.SelectedItem Is Nothing Then
                ' The selected journal line is mapped to its transaction line by VisibleKey.
                ' Non-PLU lines are treated as no selection, so Requirementsmet receives Nothing.
                objItem = Me.TransItems.Item(objJournal.SelectedItem.VisibleKey)
                If Not objItem Is Nothing Then If objItem.LineType <> cTransItem.eLineTypes.ePLU Then objItem = Nothing
            End If
        End If

        'Check Requirement Has Been Met
        If Me.Requirementsmet(objAdjustment, objItem, szWatchError, False).Count() = 0 Then
            objReturn.ReturnCode = enumErrorStatus.eError
            If szWatchError.Length > 0 Then
                objReturn.ErrorText &= vbCrLf & szWatchError
            End If
            Return objReturn
        End If

        'Check Applies To Sale Value - Totals/Qty
        Dim objSaleResult As cAdjustmentResult
        ' Only the code, title and text of the sale-total result are copied across.
        objSaleResult = Me.CheckAdjustmentSaleTotals(objAdjustment, szCurrSymbol)
        If objSaleResult.ReturnCode = enumErrorStatus.eError Then
            objReturn.ReturnCode = objSaleResult.ReturnCode
            objReturn.MsgBoxTitle = objSaleResult.MsgBoxTitle
            objReturn.ErrorText = objSaleResult.ErrorText
            Return objReturn
        End If

        'Check If Adjustment Can Only Be Used Once Per Transaction
        If Not objAdjustment.m_bOnlyOncePerSale = False Then
            If Me.AdjustmentTriggered(objAdjustment.m_lAdjustMentNo, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit)) = True Then
                objReturn.ReturnCode = enumErrorStatus.eError
                objReturn.ErrorText = objAdjustment(False) & vbCrLf & "Only Allowed Once Per Sale"
                objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                Return objReturn
            End If
        End If

        'Check If Adjustment Can Only Be Used Once Per Card
        If Not objAdjustment.m_bOnlyOncePerCard = False Then
            If Me.AdjustmentTriggeredOnCard(objAdjustment.m_lAdjustMentNo, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit)) = True Then
                objReturn.ReturnCode = enumErrorStatus.eError
                objReturn.ErrorText = objAdjustment(False) & " Only Allowed Once Per Card"
                objReturn.MsgBoxTitle = objAdjustment(False) & " Error"
                Return objReturn
            End If
        End If

        Return objReturn
    End Function
#End Region
End Class
