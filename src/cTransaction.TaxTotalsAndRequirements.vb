' Builds summaries over a sale's line items: the clerks who sold them, media totals, employee
' points, tax sums and generated tax lines. It also checks whether an adjustment's watch
' requirements are met. Several summing methods take a bAllTrans flag that picks between every
' transaction in m_collTransactions and only the current TransItems, and they skip Nothing and
' error-corrected lines. Per-rate tax totals live in the shared m_collTaxTotals: ClearTaxes
' empties it and clears PLU line taxes, then DoTaxItemProc adds each line's taxes into it and
' appends generated lines to a list the caller owns. Requirementsmet walks an adjustment's cached
' watches in sorted order, letting watches on the same group share one cWatchBasket, and returns
' either every met watch or an empty collection with szError set.
Partial Public Class cTransaction

    'local variable(s) to hold property value(s)
#Region "Property Methods"

    ''' <summary>
    ''' Finds the first clerk, the last clerk and the clerk with the highest summed quantity among
    ''' the qualifying lines of the transaction at iTransPos, and falls back to ClerkCreatedSale
    ''' when nothing qualifies.
    ''' </summary>
    Public Function GetClerkUsagebyTransPos(ByVal iTransPos As Integer) As cClerkUsageResut
        Dim objTotal As cTotals  'total merror sold
        ' Keyed by clerk ID, with a cTotals per clerk whose dQty holds that clerk's running
        ' quantity.
        Dim arrClerksFound As New Hashtable 'collection of clerks used
        Dim dHighestQtyUsed As Double = 0
        Dim objRet As New cClerkUsageResut

        ' Every transaction whose TransPos equals iTransPos contributes; the others are passed
        ' over.
        If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
            For Each objTransaction As cTransactionItems In m_collTransactions.Items  'cycle through each transaction
                If objTransaction.TransPos = iTransPos Then 'this is the transaction we want
                    For Each objTI As cTransItem In objTransaction.Items.Items 'cyle through the items in the transaction
                        'make sure we have a valid transitem, it is not error corrected and we have a clerk assigned to it
                        If objTI IsNot Nothing AndAlso objTI.ErrorCorrected = False AndAlso objTI.ClerkSoldItem < 999999998 Then
                            ' Lines pass only when not error-corrected and when ClerkSoldItem is
                            ' below 999999998.
                            If arrClerksFound.ContainsKey(objTI.ClerkSoldItem) Then  'clerk already in the collection
                                objTotal = CType(arrClerksFound.Item(objTI.ClerkSoldItem), cTotals) 'get clerkk's totals
                            Else 'new clerk - add to collection
                                objTotal = New cTotals()
                                ' lOffset stores the clerk ID so that the later scan over the
                                ' Hashtable values can report the winner without reading the key.
                                objTotal.lOffset = objTI.ClerkSoldItem
                                arrClerksFound.Add(objTI.ClerkSoldItem, objTotal)
                            End If
                            ' Quantities are summed as they are, so a negative quantity lowers
                            ' that clerk's total.
                            objTotal.dQty += objTI.Quantity 'do quantity total for the clerk
                            ' Zero marks the value as unset, so the first qualifying line in
                            ' iteration order fixes the first clerk.
                            If objRet.m_lFirstClerkID = 0 Then  'get first clerkID
                                objRet.m_lFirstClerkID = objTI.ClerkSoldItem
                            End If
                            ' Overwritten on every qualifying line, so it ends holding the clerk
                            ' of the last qualifying line.
                            objRet.m_lLastClerkID = objTI.ClerkSoldItem 'get last clerkID
                        End If
                    Next
                End If
            Next
        End If

        ' Uses a strict greater-than, so only a positive total can win; a clerk whose total is
        ' zero or negative is never picked.
        dHighestQtyUsed = 0
        If arrClerksFound.Count > 0 Then
            'look at totals of the clerks used to find out which sold the most PLU's
            For Each objEntry As DictionaryEntry In arrClerksFound
                objTotal = CType(objEntry.Value, cTotals)
                ' On a tie the clerk enumerated first keeps the win, and Hashtable enumeration
                ' order is not insertion order. For example, clerks 5 and 7 with 3 each leave
                ' whichever one came first. If every total is zero or less, m_lMostClerkID keeps
                ' whatever value it started with.
                If objTotal.dQty > dHighestQtyUsed AndAlso objTotal.lOffset > 0 Then
                    dHighestQtyUsed = objTotal.dQty
                    objRet.m_lMostClerkID = objTotal.lOffset
                End If
            Next
        Else 'none found - use the clerk who started the transaction
            ' Reached only when no line qualified, so the clerk who started the sale stands in as
            ' the top seller.
            objRet.m_lMostClerkID = ClerkCreatedSale
        End If

        ' Below 1 covers both the unset case and non-positive IDs.
        If objRet.m_lLastClerkID < 1 Then 'none found - use the clerk who started the transaction
            objRet.m_lLastClerkID = ClerkCreatedSale
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' Returns the quantity and base value of media lines for eMediaType. When bIncludeChange is
    ''' set, change lines for the same type reduce the value but not the quantity. Example: a 20.00
    ''' cash tender line and a 5.00 cash change line give dValue 15.00 and dQty equal to the tender
    ''' line's quantity.
    ''' </summary>
    Public Function getMediaTotal(ByVal eMediaType As cMediaRec.eNumMediaTypes, ByVal bAllTrans As Boolean, ByVal bIncludeChange As Boolean) As cTotals
        Dim objRet As New cTotals
        ' When set, lines from every transaction in m_collTransactions count; otherwise only the
        ' current TransItems.
        If bAllTrans Then
            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                For Each objItems As cTransactionItems In m_collTransactions.Items
                    For Each x As cTransItem In objItems.Items.Items
                        If x IsNot Nothing AndAlso x.ErrorCorrected = False Then
                            ' SalesGroup holds the media type on media lines, which is why it is
                            ' compared with eMediaType.
                            If x.LineType = cTransItem.eLineTypes.eMedia Then 'Just the payout lines
                                If x.SalesGroup = eMediaType Then
                                    objRet.dQty += x.Quantity
                                    objRet.dValue += x.MediaBaseValue
                                End If
                            End If
                            ' A separate check from the media test, so one line adds or subtracts
                            ' depending on its LineType and is never counted both ways.
                            If bIncludeChange Then
                                If x.LineType = cTransItem.eLineTypes.eChangeLine Then 'Just the payout lines
                                    If x.SalesGroup = eMediaType Then
                                        objRet.dValue -= x.MediaBaseValue

                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Else
            ' Same rules as the all-transactions branch, applied to the current transaction's
            ' lines only.
            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then
                For Each x As cTransItem In TransItems.Items
                    If x IsNot Nothing AndAlso x.ErrorCorrected = False Then
                        If x.LineType = cTransItem.eLineTypes.eMedia Then  'Just the payout lines

                            If x.SalesGroup = eMediaType Then
                                objRet.dQty += x.Quantity
                                objRet.dValue += x.MediaBaseValue
                            End If
                        End If
                        If bIncludeChange Then
                            If x.LineType = cTransItem.eLineTypes.eChangeLine Then 'Just the payout lines
                                If x.SalesGroup = eMediaType Then
                                    objRet.dValue -= x.MediaBaseValue

                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' Returns the current transaction's live PLU lines whose PLU record, looked up in the cache by
    ''' the line's Offset, gives more than zero EmployeePoints. The list holds the line objects
    ''' themselves.
    ''' </summary>
    Public ReadOnly Property GetEmployeePLUItems() As ArrayList
        Get
            Dim objRet As New ArrayList
            ' Created only to reach FindCache.
            Dim objPlu As New cPlu
            Dim objPRec As cPluRec
            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then
                For Each objItem As cTransItem In TransItems.Items  'cycle through each line item
                    If objItem IsNot Nothing AndAlso objItem.ErrorCorrected = False AndAlso objItem.LineType = cTransItem.eLineTypes.ePLU Then 'not been eror corrected - is a PLU sale
                        ' A line whose PLU is missing from the cache gets Nothing here and is left
                        ' out.
                        objPRec = objPlu.FindCache(objItem.Offset)
                        If objPRec IsNot Nothing AndAlso objPRec.EmployeePoints > 0 Then 'Only interested in the items that create points for an employee
                            objRet.Add(objItem)
                        End If
                    End If
                Next
            End If
            Return objRet
        End Get
    End Property
    ''' <summary>
    ''' Sums, over the redemptions on live PLU lines, PLU quantity used times single points value.
    ''' Example: redemptions of 2 × 50 and 1 × 30 give 130.
    ''' </summary>
    Public Function getEmployeePointsUsedTotal(ByVal bAllTrans As Boolean) As Integer
        Dim objRet As Integer = 0
        Dim objRedem As cTransItem.cEmployeeRedemption
        If bAllTrans Then
            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                For Each objTrans As cTransactionItems In m_collTransactions.Items
                    For Each objItem As cTransItem In objTrans.Items.Items
                        If objItem IsNot Nothing AndAlso objItem.ErrorCorrected = False AndAlso objItem.LineType = cTransItem.eLineTypes.ePLU Then
                            ' Lines with no redemption list return Nothing and add nothing.
                            Dim arr As ArrayList = objItem.GetRedemptions
                            If arr IsNot Nothing Then
                                For Each objRedem In arr
                                    objRet += objRedem.m_iPLUQtyUsed * objRedem.m_iSinglePointsVal
                                Next
                            End If
                        End If
                    Next
                Next
            End If
        Else

            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then
                For Each objItem As cTransItem In TransItems.Items
                    If objItem IsNot Nothing AndAlso objItem.ErrorCorrected = False AndAlso objItem.LineType = cTransItem.eLineTypes.ePLU Then
                        Dim arr As ArrayList = objItem.GetRedemptions
                        If arr IsNot Nothing Then
                            For Each objRedem In arr
                                objRet += objRedem.m_iPLUQtyUsed * objRedem.m_iSinglePointsVal
                            Next
                        End If
                    End If
                Next
            End If
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Merges the add-on and non-add-on tax of every tax record on the live lines into one
    ''' cTaxRatesRec, whatever the rate; no other field of the result is filled in. Any line type
    ''' that carries Taxes counts, not only PLU lines.
    ''' </summary>
    Public Function TaxTotal(ByVal bAllTrans As Boolean) As cTaxRatesRec
        Dim objRet As New cTaxRatesRec
        Dim objTaxRec As cTaxRatesRec

        'if a til roll is being used then do all transactions - otherwise only the current transaction but only get those items sold on PLU screen
        If bAllTrans Then
            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                For Each objItems As cTransactionItems In m_collTransactions.Items
                    For Each x As cTransItem In objItems.Items.Items
                        ' Lines without a Taxes collection are skipped instead of raising an
                        ' error.
                        If x IsNot Nothing AndAlso x.ErrorCorrected = False AndAlso x.Taxes IsNot Nothing Then
                            For Each objTaxRec In x.Taxes.Items
                                objRet.m_dTotalAddOnTax += objTaxRec.m_dTotalAddOnTax
                                objRet.m_dTotalNonAddOnTax += objTaxRec.m_dTotalNonAddOnTax
                            Next
                        End If
                    Next
                Next
            End If
        Else
            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then
                For Each x As cTransItem In TransItems.Items
                    If x IsNot Nothing AndAlso x.ErrorCorrected = False AndAlso x.Taxes IsNot Nothing Then
                        For Each objTaxRec In x.Taxes.Items
                            objRet.m_dTotalAddOnTax += objTaxRec.m_dTotalAddOnTax
                            objRet.m_dTotalNonAddOnTax += objTaxRec.m_dTotalNonAddOnTax
                        Next
                    End If
                Next
            End If
        End If
        Return objRet
    End Function


    ''' <summary>
    ''' Checks each watch of the adjustment in the cached SortedList order and collects the watches
    ''' that pass. It stops at the first failure, and any failure empties the result, so callers get
    ''' all the watches or none, with szError giving the first reason found. bCheckPriorityRemoval
    ''' switches item counting to the priority-aware tests.
    ''' </summary>
    Private Function Requirementsmet(ByVal objAdjustment As cAdjustmentsItem, ByVal objSelectedItem As cTransItem, ByRef szError As String, ByVal bCheckPriorityRemoval As Boolean) As cCollection
        Dim colMetReqs As New cCollection
        Dim bError As Boolean = False
        ' Returns the empty collection with a message instead of raising an error.
        If objAdjustment Is Nothing Then  'Shouldn't ever get here - but just in case
            szError = "No Adjustments"
            Return colMetReqs
        End If

        Dim objWatch As cAdjustmentWatchesItem
        Dim colWatches As Hashtable
        ' Watches come from the cache for this adjustment number; with no cache entry, srtList
        ' stays Nothing and the no-watches error is reported below.
        Dim objcache As cAdjustmentWatchCacheRec = (New cAdjustmentWatches).FindCache(objAdjustment.m_lAdjustMentNo)
        Dim srtList As SortedList = Nothing
        ' One basket per adjustment group number. Watches on the same group share it, so items
        ' deducted by an earlier watch lower the counts seen by later ones.
        Dim arrWatchGroups As New Hashtable
        If objcache IsNot Nothing Then
            srtList = objcache.SortedCache
        End If

        If srtList IsNot Nothing Then
            Dim objWatchBasket As cWatchBasket
            For Each objEntryWatch As DictionaryEntry In srtList
                objWatch = CType(objEntryWatch.Value, cAdjustmentWatchesItem)
                If objWatch IsNot Nothing Then
                    If objWatch.m_AdjustMentGroupNumber > 0 Then
                        ' Called for every watch, but its item array only seeds a new basket; on
                        ' reuse it supplies just the error flag and message for the X-items case.
                        Dim arrItemsSold As cGetBasketArrayResult = GetBasketArray(objAdjustment, objWatch.m_AdjustMentGroupNumber, True)
                        If arrWatchGroups.ContainsKey(objWatch.m_AdjustMentGroupNumber) Then
                            objWatchBasket = CType(arrWatchGroups(objWatch.m_AdjustMentGroupNumber), cWatchBasket)
                        Else
                            objWatchBasket = New cWatchBasket(arrItemsSold.m_arrRet, objAdjustment, Me, objWatch)
                            arrWatchGroups.Add(objWatch.m_AdjustMentGroupNumber, objWatchBasket)
                        End If

                        ' Zeroed for each watch, so the min/max checks below see only what this
                        ' watch's case sets; only the selected-item and all-in-basket cases set it
                        ' here.
                        objWatchBasket.CalcedSubTotal = 0
                        Select Case objWatch.m_RequireMentMethod
                            Case cAdjustmentWatchesItem.eNumReqMethod.eReqMethodSelectedItem 'if this is the env variable item
                                Dim bItemSelected As Boolean = False
                                ' The selected item must be a PLU line that has not been
                                ' error-corrected.
                                If objSelectedItem IsNot Nothing AndAlso objSelectedItem.LineType = cTransItem.eLineTypes.ePLU AndAlso objSelectedItem.ErrorCorrected = False Then
                                    bItemSelected = True
                                End If
                                If bItemSelected = False Then
                                    szError = "No Item Selected"
                                    bError = True
                                Else

                                    Dim objAdjG As cAdjustMentGroupsRec = (New cAdjustMentGroups).FindCache(objWatch.m_AdjustMentGroupNumber)
                                    If objAdjG IsNot Nothing Then
                                        ' Membership is tested on the item's offset, sales group,
                                        ' major group, modifier, condiment flag and price level.
                                        Dim objRet As cAdjustMentGroupsRec.cIsItemInGroup = objAdjG.BelongsToBasket(objSelectedItem.Offset, objSelectedItem.SalesGroup, objSelectedItem.MajorGroup, objSelectedItem.ModifierNo, objSelectedItem.SoldAsCondiment, objSelectedItem.PriceLevel)
                                        If objRet.m_bOK = False Then
                                            szError = "Selected Item Not In Basket " & objAdjG.DescriptionWithNumber
                                            bError = True
                                        End If
                                        If bError = False Then 'type of item requires that it has not been discounted by another adjustment in the same watch
                                            ' A later failing check overwrites szError, so when
                                            ' both fail the zero-value message is the one
                                            ' reported.
                                            If objAdjustment.m_bOnlyDiscountNonDiscountedItems AndAlso objSelectedItem.ItemHasBeenAdjusted Then
                                                szError = objSelectedItem.Description & " Has Already Been Discounted"
                                                bError = True
                                            End If
                                            'this type of adjustment cannot discount items with a zero value
                                            If objAdjustment.m_bDontDiscountZeroValueItems AndAlso objSelectedItem.TotalValue = 0 Then
                                                szError = "You Cannot Discount Zero Value Items"
                                                bError = True
                                            End If
                                        End If
                                        'add this items totals to the basket subtotal
                                        If bError = False Then
                                            ' The subtotal is just the selected line's TotalValue,
                                            ' so any min/max bounds apply to that one line.
                                            objWatchBasket.CalcedSubTotal = objSelectedItem.TotalValue
                                        End If
                                    Else
                                        szError = "Adjustment Group " & objWatch.m_AdjustMentGroupNumber & " Not Found"
                                        bError = True
                                    End If 'If objAdjG IsNot Nothing Then


                                End If
                                '###########
                                '# If this is rewuired to have X number of items sold from a basket in order for it to be discounted
                            Case cAdjustmentWatchesItem.eNumReqMethod.eReqMethodOrderXItems
                                ' A requirement value of zero or less is a setup error, not a
                                ' pass.
                                If objWatch.m_RequireMentValue > 0 Then  'check basket items
                                    If bCheckPriorityRemoval = True Then
                                        ' The priority-aware test is also given the adjustment's
                                        ' priority and its flags for removing lower- or
                                        ' higher-priority adjustments.
                                        If objWatchBasket.TestItemCountWithPriorty(objAdjustment.m_lPriority, objAdjustment.m_bRemoveLowerPriorityAdjustments, objAdjustment.m_bRemoveHigherPriorityAdjustments, Me, objWatch.m_RequireMentValue) = False Then
                                            ' A non-empty message from GetBasketArray takes
                                            ' precedence; otherwise the standard text is built,
                                            ' e.g. value 3 gives "3 Items Need To Be Sold From
                                            ' Basket " followed by the group description.
                                            If arrItemsSold.m_bError Then
                                                If arrItemsSold.m_szError.Length > 0 Then
                                                    szError = arrItemsSold.m_szError
                                                Else
                                                    szError = FormatQtyWord(objWatch.m_RequireMentValue, "Item") & " Need To Be Sold From Basket " & cAdjustMentGroups.GetCacheDescription(objWatch.m_AdjustMentGroupNumber)
                                                End If
                                            Else
                                                szError = FormatQtyWord(objWatch.m_RequireMentValue, "Item") & " Need To Be Sold From Basket " & cAdjustMentGroups.GetCacheDescription(objWatch.m_AdjustMentGroupNumber)
                                            End If
                                            bError = True
                                        Else
                                            ' On success the required count is deducted from the
                                            ' shared basket so later watches on this group cannot
                                            ' reuse those items. CInt rounds to nearest even, so
                                            ' 2.5 deducts 2.
                                            objWatchBasket.DedcutTemp(CInt(objWatch.m_RequireMentValue))
                                        End If
                                    Else
                                        ' Same as the priority branch, but uses the plain count
                                        ' test.
                                        If objWatchBasket.TestItemCount(objWatch.m_RequireMentValue) = False Then
                                            If arrItemsSold.m_bError Then
                                                If arrItemsSold.m_szError.Length > 0 Then
                                                    szError = arrItemsSold.m_szError
                                                Else
                                                    szError = FormatQtyWord(objWatch.m_RequireMentValue, "Item") & " Need To Be Sold From Basket " & cAdjustMentGroups.GetCacheDescription(objWatch.m_AdjustMentGroupNumber)
                                                End If
                                            Else
                                                szError = FormatQtyWord(objWatch.m_RequireMentValue, "Item") & " Need To Be Sold From Basket " & cAdjustMentGroups.GetCacheDescription(objWatch.m_AdjustMentGroupNumber)
                                            End If
                                            bError = True
                                        Else
                                            objWatchBasket.DedcutTemp(CInt(objWatch.m_RequireMentValue))
                                        End If
                                    End If
                                Else
                                    szError = "No Quantity Specified For X No Of Items For " & objAdjustment.Description(False)
                                    bError = True
                                End If
                            ' Requires a count of identical items; unlike the X-items case,
                            ' nothing is deducted from the basket on success.
                            Case cAdjustmentWatchesItem.eNumReqMethod.eReqMethodOrderXSameItems
                                If objWatch.m_RequireMentValue > 0 Then  'check basket items
                                    If bCheckPriorityRemoval = True Then
                                        If objWatchBasket.TestSameItemCountWithPriorty(objAdjustment.m_lPriority, objAdjustment.m_bRemoveLowerPriorityAdjustments, objAdjustment.m_bRemoveHigherPriorityAdjustments, CLng(objWatch.m_RequireMentValue)) = False Then
                                            szError = objWatch.m_RequireMentValue & " Of The Same Items" & vbNewLine & "Need To Be Sold"
                                            bError = True
                                        End If
                                    Else
                                        ' CLng drops any fractional part of the requirement value
                                        ' by rounding before the count is tested.
                                        If objWatchBasket.TestSameItemCount(CLng(objWatch.m_RequireMentValue)) = False Then
                                            szError = objWatch.m_RequireMentValue & " Of The Same Items" & vbNewLine & "Need To Be Sold"
                                            bError = True
                                        End If
                                    End If
                                Else
                                    szError = "No Quantity Specified For X No Of Items"
                                    bError = True
                                End If

                            Case cAdjustmentWatchesItem.eNumReqMethod.eReqMethodAllInBasket 'if all items have to be sold from the basket
                                'if basket count = 0 then not all the item have been sold
                                If objWatchBasket.ItemCount = 0 Then
                                    ' The group record is used only to give the message a
                                    ' description; without it the message falls back to the bare
                                    ' group number.
                                    Dim objGrp As cAdjustMentGroupsRec = (New cAdjustMentGroups).FindCache(objWatch.m_AdjustMentGroupNumber)
                                    If objGrp IsNot Nothing Then
                                        ' A non-zero count of time-restricted items means items
                                        ' were sold but excluded, which gets its own message.
                                        If objWatchBasket.NotInDateItemCount <> 0 Then
                                            szError = objWatchBasket.NotInDateItemCount & " Items Not Allowed Due To Time Restriction For Adjustment Group " & objGrp.AdjustmentGroupNo & " - " & objGrp.Description
                                        Else
                                            szError = "No Items Sold For Adjustment Group " & objGrp.AdjustmentGroupNo & " - " & objGrp.Description
                                        End If
                                    Else
                                        If objWatchBasket.NotInDateItemCount <> 0 Then
                                            szError = objWatchBasket.NotInDateItemCount & " Items Not Allowed Due To Time Restriction For Adjustment Group " & objWatch.m_AdjustMentGroupNumber
                                        Else
                                            szError = "No Items Sold For Adjustment Group " & objWatch.m_AdjustMentGroupNumber
                                        End If
                                    End If
                                    bError = True
                                Else
                                    ' For this method the min/max bounds apply to the whole basket
                                    ' subtotal.
                                    objWatchBasket.CalcedSubTotal = objWatchBasket.SubTotal
                                End If
                        End Select
                        'check the double values
                        If bError = False AndAlso objWatch.m_RequireMentMinValue <> 0 Then
                            If objWatchBasket.CalcedSubTotal < objWatch.m_RequireMentMinValue Then
                                szError = "Subtotal For Basket Must Be >= " & Format(objWatch.m_RequireMentMinValue, "#0.00")
                                bError = True
                            End If
                        End If
                        ' Same rule for the upper bound: zero means unlimited, and the message
                        ' formats it to two decimals.
                        If bError = False AndAlso objWatch.m_RequireMentMaxValue <> 0 Then
                            If objWatchBasket.CalcedSubTotal > objWatch.m_RequireMentMaxValue Then
                                szError = "Subtotal For Basket Must Be =< " & Format(objWatch.m_RequireMentMaxValue, "#0.00")
                                bError = True
                            End If
                        End If

                    Else
                        ' A watch whose group number is zero or less fails the whole check.
                        bError = True
                        szError = "Not Linked To An Adjustment Group"
                    End If
                    ' The first failure ends the loop, so szError keeps that watch's message and
                    ' the failing watch is not added.
                    If bError Then Exit For
                    ' Added with no key, so the result keeps the watches in evaluation order.
                    colMetReqs.AddItem(Nothing, objWatch)
                End If
            Next
            ' Every basket built here is reset before returning, whether or not all the
            ' requirements passed.
            For Each objEntryBasket As DictionaryEntry In arrWatchGroups
                objWatchBasket = CType(objEntryBasket.Value, cWatchBasket)
                If objWatchBasket IsNot Nothing Then
                    objWatchBasket.Reset()
                End If
            Next
            ' Catches watch entries that were Nothing: they were neither added nor flagged, so the
            ' count falls short. Any earlier specific message is kept over the generic one.
            If srtList.Count <> colMetReqs.Count Then
                If szError.Length = 0 Then
                    szError = "Not All Requirements Met"
                End If
                bError = True
            End If
        Else
            szError = "No Watches Configured For Adjustment " & objAdjustment.m_lAdjustMentNo
            bError = True
        End If

        ' All-or-nothing: a failure discards the watches already collected.
        If bError Then colMetReqs.Clear()
        Return colMetReqs
    End Function
    ''' <summary>
    ''' Adds "s" only when the value is above 1: 1 gives "1 Item", 0.5 gives "0.5 Item" and 2 gives
    ''' "2 Items".
    ''' </summary>
    Private Function FormatQtyWord(ByVal dVal As Double, ByVal szText As String) As String
        If dVal > 1 Then szText &= "s"
        Return dVal & " " & szText
    End Function

    ''' <summary>
    ''' The first record stored under a key wins; later calls with the same key are ignored without
    ''' notice.
    ''' </summary>
    Public Sub AddTaxTotal(ByVal objTaxRec As cTaxRatesRec, ByVal szKey As String)
        If (Not m_collTaxTotals.Contains(szKey)) Then
            m_collTaxTotals.AddItem(szKey, objTaxRec)
        End If
    End Sub

    ''' <summary>
    ''' Makes sure m_collTaxTotals exists and is empty, then clears the tax on each PLU line so
    ''' totals can be rebuilt without counting old values twice.
    ''' </summary>
    Public Sub ClearTaxes()
        If m_collTaxTotals IsNot Nothing Then
            m_collTaxTotals.Clear()
        Else
            m_collTaxTotals = New cCollection
        End If

        ' Items are read as Object, so LineType and ClearTax are resolved late-bound at run time.
        For Each objTransItem As Object In TransItems.Items
            If objTransItem IsNot Nothing AndAlso objTransItem.LineType = cTransItem.eLineTypes.ePLU Then
                objTransItem.ClearTax()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Computes TransLine's taxes, adds each tax record into the per-key totals in m_collTaxTotals,
    ''' and builds a hidden ePlusTax line for it. It then builds one hidden ePlusDiscountToTaxCode
    ''' line per tax number for each uncorrected adjustment on the line. The new lines go into
    ''' arrItemsToAdd, not into the transaction.
    ''' </summary>
    Private Sub DoTaxItemProc(ByVal objThisEcr As cECRRec, ByVal eTaxCalcSystem As cOptionsRec.eTaxCalcSystem, ByVal TransLine As cTransItem, ByVal bUseSimpleTaxSystem As Boolean, ByVal lAreaToUse As Long, ByVal bCalcOnAdjustedValue As Boolean, ByVal iDefaultTaxNo As Integer, ByVal bTaxRoundingOnEachPLU As Boolean, ByVal iTaxShiftNo As Integer, ByRef arrItemsToAdd As ArrayList)
        Dim i As Integer
        Dim objTaxTotal As cTaxRatesRec
        Dim strTaxKey As String
        Dim objTax As cTaxRatesRec
        Dim objTaxTransItem As cTransItem
        ' The guard reads this transaction's own Offset, not TransLine's; when it is zero or less,
        ' nothing is computed or added.
        If Offset > 0 Then
            ' With this tax system the line's own seating area replaces the one passed in. The
            ' parameter is ByVal, so the caller's value stays unchanged, and the new area is also
            ' stamped on the generated lines.
            If eTaxCalcSystem = cOptionsRec.eTaxCalcSystem.eUseSeatAreaSoldPLU Then  'use the area for the plu 
                lAreaToUse = TransLine.SeatingArea
            End If

            TransLine.CalcTax(bUseSimpleTaxSystem, lAreaToUse, bCalcOnAdjustedValue, iDefaultTaxNo, bTaxRoundingOnEachPLU, iTaxShiftNo)
            If TransLine.Taxes IsNot Nothing Then
                ' The key and the record are read by the same index, so each record is paired with
                ' its own tax key.
                For i = 0 To CInt(TransLine.Taxes.Count - 1)
                    strTaxKey = CStr(TransLine.Taxes.GetKey(i))
                    objTax = CType(TransLine.Taxes.Item(i), cTaxRatesRec)
                    'If this is the first tax for the transaction add the tax rate object at position zero
                    If m_collTaxTotals.Contains(strTaxKey) Then
                        objTaxTotal = CType(m_collTaxTotals.Item(strTaxKey), cTaxRatesRec)
                    Else 'otherwise add all the objTax details into the object
                        objTaxTotal = New cTaxRatesRec
                        ' Val reads the leading number of the key, so key "3" becomes tax number 3
                        ' and a key with no leading digits becomes 0.
                        objTaxTotal.m_lTaxNo = CLng(Val(strTaxKey))
                        objTaxTotal.Description = "Rate: " & strTaxKey
                        m_collTaxTotals.AddItem(strTaxKey, objTaxTotal)
                    End If

                    ' Each tax record gets its own line that copies the source line's identity,
                    ' clerk, ECR, seat, LineKey and sale time so it can be matched to the line
                    ' later.
                    objTaxTransItem = New cTransItem
                    objTaxTransItem.LineType = cTransItem.eLineTypes.ePlusTax
                    objTaxTransItem.Offset = TransLine.Offset
                    objTaxTransItem.ModifierNo = TransLine.ModifierNo
                    ' The line's value is the record's total tax; AddToSubTotal is False below so
                    ' it does not change the sale subtotal.
                    objTaxTransItem.TotalValue = Convert.ToDouble(objTax.TotalTax)
                    objTaxTransItem.ItemPrice = TransLine.TotalValue 'this is used to show the tax percentage on the print out
                    objTaxTransItem.TaxGroupNo = objTax.m_lTaxGroupUsed
                    objTaxTransItem.TaxNo = objTax.m_lTaxNo
                    objTaxTransItem.SeatingArea = lAreaToUse
                    objTaxTransItem.Quantity = TransLine.Quantity
                    objTaxTransItem.StockQuantity = TransLine.StockQuantity
                    objTaxTransItem.ClerkSoldItem = TransLine.ClerkSoldItem
                    objTaxTransItem.LineSalesType = TransLine.LineSalesType
                    objTaxTransItem.LineSalesMode = TransLine.LineSalesMode
                    objTaxTransItem.EcrSoldItem = TransLine.EcrSoldItem
                    objTaxTransItem.SetEcrDetails(objThisEcr)
                    objTaxTransItem.SeatNo = TransLine.SeatNo
                    objTaxTransItem.AddToSubTotal = False  'dont add to subtotal
                    objTaxTransItem.Description = "Tax For: " & TransLine.Description
                    objTaxTransItem.PriceLevel = TransLine.PriceLevel
                    objTaxTransItem.LineKey = TransLine.LineKey
                    objTaxTransItem.HiddenOnJournal = True  'hide this line on the receipt
                    objTaxTransItem.TaxTotalAddOn = objTax.TotalAddOnTax
                    objTaxTransItem.TaxTotalNonAddOn = objTax.TotalNonAddOnTax
                    ' On the tax line, PluWeight holds the source line total and StockModifier
                    ' holds the taxable base used.
                    objTaxTransItem.PluWeight = TransLine.TotalValue
                    objTaxTransItem.StockModifier = Convert.ToDouble(objTax.m_dBaseValueUsed)
                    objTaxTransItem.CommitToSalesTotalsAtFinal = True
                    objTaxTransItem.TimeSold = TransLine.TimeSold
                    objTaxTransItem.DateSold = TransLine.DateSold
                    arrItemsToAdd.Add(objTaxTransItem)
                    ' Running per-key totals. Example: two lines under key "1" with tax 0.50 and
                    ' 0.30 leave m_dTotalAddOnTax and m_dTotalNonAddOnTax summing to 0.80 across
                    ' the two.
                    objTaxTotal.m_dBaseValueUsed += objTax.m_dBaseValueUsed
                    objTaxTotal.m_dAddOnTaxableSubtotal += objTax.m_dAddOnTaxableSubtotal
                    objTaxTotal.m_dNonAddTaxableSubtotal += objTax.m_dNonAddTaxableSubtotal
                    objTaxTotal.m_dTotalAddOnTax += objTax.m_dTotalAddOnTax
                    objTaxTotal.m_dTotalNonAddOnTax += objTax.m_dTotalNonAddOnTax
                Next
            End If
            ' Runs even when TransLine.Taxes is Nothing, so discount-to-tax lines can still be
            ' produced.
            For Each objAdj As cAdjustmentTotal In TransLine.AdjustMentKeys.Items
                If objAdj.bCorrected = False AndAlso objAdj.arrTaxNos IsNot Nothing AndAlso objAdj.arrTaxNos.Count > 0 Then
                    ' The adjustment value is split evenly across its tax numbers; the Count > 0
                    ' check above prevents division by zero. Example: -3.00 over tax numbers 1, 2
                    ' and 4 gives -1.00 each.
                    Dim dSplit As Double = objAdj.dValue / objAdj.arrTaxNos.Count
                    For Each iTaxNo As Integer In objAdj.arrTaxNos
                        Dim objTaxTransItemDisc As New cTransItem

                        objTaxTransItemDisc.LineType = cTransItem.eLineTypes.ePlusDiscountToTaxCode
                        objTaxTransItemDisc.Offset = TransLine.Offset
                        ' Each split share becomes its own line tied to one tax number and to the
                        ' adjustment number.
                        objTaxTransItemDisc.TotalValue = dSplit
                        objTaxTransItemDisc.IsServiceCharge = objAdj.bServiceCharge
                        objTaxTransItemDisc.ItemPrice = 0
                        objTaxTransItemDisc.TaxGroupNo = 0
                        objTaxTransItemDisc.TaxNo = iTaxNo
                        objTaxTransItemDisc.SeatingArea = lAreaToUse
                        objTaxTransItemDisc.AdjustmentNo = objAdj.lAdjustMentNo
                        objTaxTransItemDisc.Quantity = TransLine.Quantity
                        objTaxTransItemDisc.StockQuantity = TransLine.StockQuantity
                        objTaxTransItemDisc.ClerkSoldItem = TransLine.ClerkSoldItem
                        objTaxTransItemDisc.LineSalesType = TransLine.LineSalesType
                        objTaxTransItemDisc.LineSalesMode = TransLine.LineSalesMode
                        objTaxTransItemDisc.EcrSoldItem = TransLine.EcrSoldItem
                        objTaxTransItemDisc.SetEcrDetails(objThisEcr)
                        objTaxTransItemDisc.SeatNo = TransLine.SeatNo
                        objTaxTransItemDisc.AddToSubTotal = False  'dont add to subtotal
                        objTaxTransItemDisc.Description = "Plus Disc Tax For: " & iTaxNo  'no need to show because displaying the transLine anyway
                        ' Takes this transaction's PriceLevel, whereas the tax lines above copy
                        ' TransLine.PriceLevel.
                        objTaxTransItemDisc.PriceLevel = PriceLevel
                        objTaxTransItemDisc.LineKey = TransLine.LineKey
                        objTaxTransItemDisc.HiddenOnJournal = True  'hide this line on the receipt
                        objTaxTransItemDisc.CommitToSalesTotalsAtFinal = True
                        objTaxTransItemDisc.TimeSold = TransLine.TimeSold
                        objTaxTransItemDisc.DateSold = TransLine.DateSold
                        arrItemsToAdd.Add(objTaxTransItemDisc)
                    Next
                End If
            Next

        End If
    End Sub

#End Region
End Class
