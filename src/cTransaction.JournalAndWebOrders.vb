' Extends cTransaction with the code that puts bill lines onto the operator journal and the
' customer-facing rear screens, removes lines from the current or any held bill, computes bill
' summaries, allocates the transaction number and holds web order details. An added line flows
' through AddToJournal: AddItemType filters it by line type, a journal line is built and the
' journal subtotal updated, then OutPutRearDisplay mirrors the line onto the rear display and rear
' form. Two item stores are shared throughout: TransItems holds the current bill, while
' m_collTransactions holds every bill, and methods taking bAllTrans choose between them.
' CalcKPPrintTime derives PrintOrderToKPDateTime and OrderKPStatus from the web order collection
' time and the cooking times of the items.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports EposDatabase.cUtilities

Partial Public Class cTransaction

#Region "Transaction level variables"

#End Region

    ''' <summary>
    ''' Gives the cached print group record of the last uncorrected PLU line whose print group has
    ''' m_bUpdateCourseStatus set, or Nothing when no line qualifies.
    ''' </summary>
    Public ReadOnly Property CourseStatusRec() As cPrintGroupRec
        Get
            ' Find the last print group on the bill that updates the course status...
            Dim objCourseRec As cPrintGroupRec
            ' Staying at 0 means no qualifying line was found, which leads to the Nothing result
            ' below.
            Dim iPrinterGroup As Integer = 0
            Dim objPrintGroup As New cPrintGroup
            Dim objFoundRec As cPrintGroupRec = Nothing

            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then
                ' Every qualifying line overwrites iPrinterGroup, so the last one in bill order
                ' wins; with PLUs in groups 4 (flag set), 7 (flag clear) and 9 (flag set), the
                ' result is group 9's record.
                For Each objItem As cTransItem In TransItems.Items
                    If objItem IsNot Nothing AndAlso Not objItem.ErrorCorrected AndAlso _
                     objItem.LineType = cTransItem.eLineTypes.ePLU AndAlso objItem.PrinterGroup > 0 Then
                        objFoundRec = objPrintGroup.FindCache(objItem.PrinterGroup)
                        If objFoundRec IsNot Nothing AndAlso objFoundRec.m_bUpdateCourseStatus = True Then
                            iPrinterGroup = objItem.PrinterGroup
                        End If
                    End If
                Next
            End If

            ' The record is looked up again by the chosen group number rather than kept from the
            ' loop, because objFoundRec holds whichever group was checked last, flagged or not.
            If iPrinterGroup > 0 Then
                objCourseRec = objPrintGroup.FindCache(iPrinterGroup)
            Else
                objCourseRec = Nothing
            End If

            Return objCourseRec
        End Get
    End Property

#Region "Add Methods"

    ''' <summary>
    ''' Returns True when a line of this type belongs on the journal under the given filter mode;
    ''' the three filtering modes read cItem.LineType, so cItem must be set for them.
    ''' </summary>
    Private Function AddItemType(eItemTypes As eJournalAddTypes, cItem As cTransItem) As Boolean
        ' Check that we want to add the item to the journal by item type...

        Dim bAddItem = True

        Select Case eItemTypes

            ' Only PLU lines pass; every other type, media included, is left off.
            Case eJournalAddTypes.ePLUSOnly

                If cItem.LineType = cTransItem.eLineTypes.ePLU Then
                    bAddItem = True
                Else
                    bAddItem = False
                End If

            ' Starts from True and clears it only for the listed bookkeeping and marker types, so
            ' any type not listed, such as ePLU, eMedia, eAdjustment or eCovers, is added.
            Case eJournalAddTypes.eSaleItemsAndMedias

                Select Case cItem.LineType

                    Case cTransItem.eLineTypes.eAgeNotVerifyedLine : bAddItem = False
                    Case cTransItem.eLineTypes.eAgeVerifyedLine : bAddItem = False
                    Case cTransItem.eLineTypes.eChangeLine : bAddItem = False
                    Case cTransItem.eLineTypes.eSalesRoundingLine : bAddItem = False
                    Case cTransItem.eLineTypes.eCondimentListMarker : bAddItem = False
                    Case cTransItem.eLineTypes.eFinalLine : bAddItem = False
                    Case cTransItem.eLineTypes.eLinkedTrackGUID : bAddItem = False
                    Case cTransItem.eLineTypes.eItemSplitFromBill : bAddItem = False
                    Case cTransItem.eLineTypes.eItemSplitIntoBill : bAddItem = False
                    Case cTransItem.eLineTypes.eLoyaltyCustomer : bAddItem = False
                    Case cTransItem.eLineTypes.eLoyaltyNewBalance : bAddItem = False
                    Case cTransItem.eLineTypes.eNoSale : bAddItem = False
                    Case cTransItem.eLineTypes.eSubTotalLine : bAddItem = False
                    Case cTransItem.eLineTypes.eTaxValueLine : bAddItem = False
                    Case cTransItem.eLineTypes.eTaxSubLine : bAddItem = False
                    Case cTransItem.eLineTypes.eTempSubtotalLine : bAddItem = False
                    Case cTransItem.eLineTypes.eTextInfo : bAddItem = False
                    Case cTransItem.eLineTypes.eTrackStoreMarker : bAddItem = False
                    Case cTransItem.eLineTypes.eUnknown : bAddItem = False

                End Select

            ' Same list as the previous mode plus eMedia, so payment lines are also left off.
            Case eJournalAddTypes.eSaleItemsOnly

                Select Case cItem.LineType

                    Case cTransItem.eLineTypes.eAgeNotVerifyedLine : bAddItem = False
                    Case cTransItem.eLineTypes.eAgeVerifyedLine : bAddItem = False
                    Case cTransItem.eLineTypes.eChangeLine : bAddItem = False
                    Case cTransItem.eLineTypes.eSalesRoundingLine : bAddItem = False
                    Case cTransItem.eLineTypes.eCondimentListMarker : bAddItem = False
                    Case cTransItem.eLineTypes.eFinalLine : bAddItem = False
                    Case cTransItem.eLineTypes.eLinkedTrackGUID : bAddItem = False
                    Case cTransItem.eLineTypes.eItemSplitFromBill : bAddItem = False
                    Case cTransItem.eLineTypes.eItemSplitIntoBill : bAddItem = False
                    Case cTransItem.eLineTypes.eLoyaltyCustomer : bAddItem = False
                    Case cTransItem.eLineTypes.eLoyaltyNewBalance : bAddItem = False
                    Case cTransItem.eLineTypes.eMedia : bAddItem = False
                    Case cTransItem.eLineTypes.eNoSale : bAddItem = False
                    Case cTransItem.eLineTypes.eSubTotalLine : bAddItem = False
                    Case cTransItem.eLineTypes.eTaxValueLine : bAddItem = False
                    Case cTransItem.eLineTypes.eTaxSubLine : bAddItem = False
                    Case cTransItem.eLineTypes.eTempSubtotalLine : bAddItem = False
                    Case cTransItem.eLineTypes.eTextInfo : bAddItem = False
                    Case cTransItem.eLineTypes.eTrackStoreMarker : bAddItem = False
                    Case cTransItem.eLineTypes.eUnknown : bAddItem = False

                End Select

            ' Any other mode applies no filter and adds every line type.
            Case Else

                bAddItem = True ' Add all line types...

        End Select

        Return bAddItem
    End Function

    ''' <summary>
    ''' Adds one transaction line to the journal and the rear screens, inserting it after
    ''' szInsertAfterKey when that key is non-empty and appending it otherwise; the line is also
    ''' counted into the journal subtotal.
    ''' </summary>
    Private Sub AddToJournal(objJournal As CustomControl.CustomJournal, _
     cItem As cTransItem, bSelect As Boolean, bScrollToLast As Boolean, _
     szInsertAfterKey As String, ByRef objRearForm As CustomControl.frmRearScreen, _
     ByVal objRearDisplay As cRearDisplay, ByVal eItemTypes As eJournalAddTypes)

        ' Check that we want to add the item to the journal...
        Dim bAddItem = AddItemType(eItemTypes, cItem)

        ' The global option overrides whatever selection the caller asked for, both on the journal
        ' and on the rear form.
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontAutoSelectLastItemInJournal) = True Then
            bSelect = False
        End If

        If bAddItem = True Then

            ' Stays Nothing for a hidden line, which tells OutPutRearDisplay to skip building a
            ' rear form journal entry.
            Dim objNewItem As CustomControl.CustomJournal.CJournalItem = Nothing

            ' Do not show line on journal...
            If Not cItem Is Nothing AndAlso cItem.HiddenOnJournal = False Then


                objNewItem = New CustomControl.CustomJournal.CJournalItem(CustomControl.CustomJournal.CJournalItem.eJournalLineType.eSingleLine, _
                cItem.FontName, cItem.FontSize, cItem.FontColour, cItem.BackColour, _
                cItem.Description, cItem.LineType, cItem.CompCode, cItem.SoldAsCondiment, _
                cItem.CurrencySymbol, cItem.Stored, cItem.Offset, cItem.FormatValueAsLong, cItem.ValueColoumHidden, cItem.QuantityColoumHidden, cItem.AltDescription, cItem.SizeDescriptionOnJournal, cItem.AdjustedTimes, cItem.ItemHeld, cItem.DateTimeSold, cItem.SentToKPKV, cItem.LinkedPluModGUID)

                If objJournal IsNot Nothing Then
                    ' szInsertAfterKey must not be Nothing, since its Length is read; callers pass
                    ' String.Empty to append.
                    If szInsertAfterKey.Length > 0 Then
                        objJournal.InsertItemAfter(objNewItem, szInsertAfterKey, cItem.Key, cItem.Quantity, cItem.TotalValueIgnoreComps, cItem.ErrorCorrected, bSelect, bScrollToLast)
                    Else
                        objJournal.AddItem(objNewItem, cItem.Key, cItem.Quantity, cItem.TotalValueIgnoreComps, cItem.ErrorCorrected, bSelect, bScrollToLast, False)
                    End If
                End If

            End If

            ' This runs even for lines hidden from the journal, so a hidden line still counts
            ' toward the subtotal. The subtotal uses TotalValue, while the journal line shows
            ' TotalValueIgnoreComps.
            If objJournal IsNot Nothing AndAlso cItem IsNot Nothing AndAlso _
             cItem.AddToSubTotal = True AndAlso cItem.ErrorCorrected = False Then
                ' Don't update sub total for things like discount items etc. (not those that affect every item...)
                UpdateJournalTotal(objJournal, CDec(cItem.TotalValue))
            End If

            If cItem IsNot Nothing Then
                ' The rear screens are updated even when objJournal is Nothing; only a passed
                ' filter and a non-Nothing item are needed.
                OutPutRearDisplay(cItem, objRearDisplay, objRearForm, szInsertAfterKey, bSelect, bScrollToLast, objNewItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves an item's value up or down by dVal, then applies the same signed change to its journal
    ''' line, the sales data and the journal subtotal; a zero dVal or Nothing item changes nothing.
    ''' </summary>
    Public Sub ChangeTotalValue(objItem As cTransItem, _
     dVal As Decimal, objJournal As CustomControl.CustomJournal, bIncreaseVal As Boolean)
        ' Take items value...
        Dim dNewValue As Decimal

        If objItem IsNot Nothing AndAlso dVal <> 0 Then

            ' Increase/decrease value of item...
            If bIncreaseVal = True Then
                dNewValue = dVal
            Else
                dNewValue = dVal * -1
            End If

            ' A refund flips the sign again: dVal 1.50 with bIncreaseVal False gives -1.50, and on
            ' a refund +1.50 is applied.
            If RefundFlags.IsRefund = True Then
                dNewValue *= -1
            End If

            ' The change is added to both TotalValue and SetMenuAdjustments, so the two move
            ' together on every call.
            objItem.TotalValue += CDbl(dNewValue)
            objItem.SetMenuAdjustments += dNewValue

            If objJournal IsNot Nothing Then
                Dim objJournalItem As CustomControl.CustomJournal.CJournalItem = _
                 objJournal.GetItem(objItem.Key)
                If objJournalItem IsNot Nothing Then
                    Dim objCustomItem As CustomControl.CustomJournal.CJournalItem.cItem = _
                     objJournalItem.GetItem(objItem.Key)
                    If objCustomItem IsNot Nothing Then
                        ' The journal shows TotalValueIgnoreComps, not the TotalValue just
                        ' changed; the line is found by the item's Key in both lookups.
                        objCustomItem.Value = objItem.TotalValueIgnoreComps
                    End If
                End If
            End If

            ' Put original item into sales data array...
            If objItem.SalesRecorded = True Then
                AddToSalesArray(objItem, CDbl(dNewValue))
            Else
                ' May have already been put into the saels data...
                Dim cItem As cTransItem = GetJournalItem(objItem.Key)
                If cItem IsNot Nothing Then
                    ' Adjust value of item for sales array...
                    cItem.TotalValue += CDbl(dNewValue)
                Else
                    ' not yet added to sales array...
                    ' Put original item into sales data array...
                    AddToSalesArray(objItem, CDbl(dNewValue))
                End If
            End If

            ' Passes the signed change, so the subtotal moves by the same amount as the item.
            UpdateJournalTotal(objJournal, dNewValue)

        End If

    End Sub

    ''' <summary>
    ''' A Nothing journal is ignored, so callers without a journal can call this freely.
    ''' </summary>
    Public Sub UpdateJournalTotal(objJournal As CustomControl.CustomJournal, dValue As Decimal)

        If objJournal IsNot Nothing Then
            objJournal.SubTotal += CDbl(dValue)
        End If

    End Sub

    ''' <summary>
    ''' Formats a value to two decimals after the currency symbol; a Nothing symbol is treated as
    ''' empty.
    ''' </summary>
    Private Function FormatVal(szCurrencySymbol As String, dValue As Double) As String

        If szCurrencySymbol Is Nothing Then szCurrencySymbol = String.Empty

        ' The "#0.00" pattern keeps a leading digit, so 0.5 becomes "0.50".
        Dim szVal As String = szCurrencySymbol & Format(dValue, "#0.00")

        ' Remove currency symbol if price is negative ie move the minus sign before the
        ' english pound symbol...
        If szCurrencySymbol.Length > 0 AndAlso dValue < 0.0 Then
            ' With a symbol and a negative value, the sign moves in front: "£" and -2.5 first give
            ' "£-2.50", then "-£2.50". With no symbol, Format's own "-2.50" is kept.
            dValue = dValue * -1.0
            szVal = "-" & szCurrencySymbol & Format(dValue, "#0.00")
        End If

        Return szVal

    End Function

    ''' <summary>
    ''' Mirrors one line onto the rear display (two text lines) and onto the rear form (two lines
    ''' plus, when the line is visible, a copy of its journal entry and a subtotal update).
    ''' </summary>
    Private Sub OutPutRearDisplay(objItem As cTransItem, objRearDisplay As cRearDisplay, _
     ByRef objRearForm As CustomControl.frmRearScreen, szInsertAfterKey As String, _
     bSelect As Boolean, bScrollToLast As Boolean, _
     objJournalItem As CustomControl.CustomJournal.CJournalItem)
        ' Output item to rear display...
        Dim szAltDescription As String = objItem.AltDescription
        Dim iQty As Integer = objItem.Quantity
        If iQty < 0 Then
            iQty = iQty * -1
        End If
        ' The quantity prefix is added for any quantity other than 1 or -1. It uses the signed
        ' quantity, so -3 gives a prefix of "-3 x ", while 0 gives no prefix.
        If iQty <> 0 AndAlso iQty <> 1 Then
            szAltDescription = objItem.Quantity.ToString & " x " & objItem.AltDescription
        End If

        If objRearDisplay IsNot Nothing Then
            Dim objDisplayLines As New cRearDisplayLines

            Dim szDescription As String = objItem.Description
            ' Only PLU lines swap in the receipt description on the rear display; the rear form
            ' below always shows Description.
            If objItem.LineType = cTransItem.eLineTypes.ePLU AndAlso _
             objItem.ReceiptDescription.Length > 0 Then
                szDescription = objItem.ReceiptDescription
            End If

            objDisplayLines.AddLine1WithValue(szDescription, _
             objItem.CurrencySymbol, objItem.Quantity, CDec(objItem.TotalValue), True, objItem.FormatValueAsLong)

            If objItem.AltDescription.Length > 0 Then
                objDisplayLines.AddLine2WithValue(szAltDescription, _
                 String.Empty, 1, 0D, False, objItem.FormatValueAsLong)
            Else
                ' Without an alternative description, the second line shows the running sale total
                ' instead, so the customer sees the total after each line is added.
                objDisplayLines.AddLine2WithValue("TOTAL:", _
                 objItem.CurrencySymbol, 1, SaleTotal(False, True), True, objItem.FormatValueAsLong)
            End If
            objRearDisplay.AddDisplayLines(objDisplayLines)

        End If

        ' The rear form path is independent of the rear display path above; either, both or
        ' neither may be present.
        If objRearForm IsNot Nothing Then
            ' Unlike the rear display, this line passes TotalValue unconverted and always uses
            ' Description, not ReceiptDescription.
            objRearForm.AddLine1WithValue _
             (objItem.Description, objItem.CurrencySymbol, objItem.Quantity, objItem.TotalValue, _
             True, CustomControl.frmRearScreen.eLineType.eLargeLine)
            If objItem.AltDescription.Length > 0 Then
                objRearForm.AddLine2WithValue(szAltDescription, String.Empty, 0, _
                 0.0, False, CustomControl.frmRearScreen.eLineType.eSmallLine)
            Else
                objRearForm.AddLine2WithValue("TOTAL:", objItem.CurrencySymbol, 1, _
                 CDbl(SaleTotal(False, True)), True, CustomControl.frmRearScreen.eLineType.eTotalLine)
            End If

            ' We have to recreate something similar to the journal item...
            If objJournalItem IsNot Nothing Then
                ' Add sub total first (as the journal item display text altd...)
                Dim objNewItem As CustomControl.CustomJournal.CJournalItem = New CustomControl.CustomJournal.CJournalItem( _
                objJournalItem.JournalLineType, _
                objJournalItem.FontName, objJournalItem.FontSize, objJournalItem.JournalTextColour, _
                objJournalItem.BackColor, _
                objJournalItem.Description, objJournalItem.LineType, objJournalItem.ComplimentaryCode, _
                objJournalItem.CondimentItem, objJournalItem.CurrencySymbol, objJournalItem.Stored, _
                objJournalItem.Offset, objJournalItem.FormatValueAsLong, objJournalItem.ValueColoumHidden, objJournalItem.QuantityColoumHidden, _
                objJournalItem.AltDescription, objJournalItem.SizeDescriptionOnJournal, _
                objJournalItem.AdjustedTimes, objJournalItem.ItemHeld, objJournalItem.SoldDate, objJournalItem.SentToKPKV, objJournalItem.LinkedPluModGUID)

                ' Matches the journal subtotal rule in AddToJournal, so the rear form subtotal and
                ' the journal subtotal rise by the same amounts.
                If objItem.AddToSubTotal = True AndAlso objItem.ErrorCorrected = False Then
                    ' Don't update sub total for things like discount items etc. (not those that affect every item...)
                    objRearForm.AddSubTotal(objItem.TotalValue)
                End If

                ' A separate CJournalItem built from the journal line's properties is given to the
                ' rear form, so the form never holds the same instance as the main journal;
                ' placement follows the same insert-or-append rule as the journal.
                If szInsertAfterKey.Length > 0 Then
                    objRearForm.InsertJournalItemAfter(objNewItem, szInsertAfterKey, _
                     objItem.Key, objItem.Quantity, objItem.TotalValueIgnoreComps, objItem.ErrorCorrected, _
                     bSelect, bScrollToLast)
                Else
                    objRearForm.AddJournalItem(objNewItem, objItem.Key, objItem.Quantity, _
                     objItem.TotalValueIgnoreComps, objItem.ErrorCorrected, bSelect, bScrollToLast, False)
                End If

            End If

        End If
    End Sub
#End Region

#Region "Remove Methods"

    ''' <summary>
    ''' Removes a line from the current bill only, by its Key, and returns whether it was found;
    ''' objItem must not be Nothing.
    ''' </summary>
    Public Function RemoveItem(objJournal As CustomControl.CustomJournal, objItem As cTransItem, _
     bRemoveFromBasket As Boolean, ByRef objRearForm As CustomControl.frmRearScreen) As Boolean

        Dim bRemoved As Boolean = False
        Dim szKey As String = objItem.Key

        If TransItems.Contains(szKey) = True Then
            ' Remove item from journal...
            If objJournal IsNot Nothing Then objJournal.RemoveItem(szKey)
            TransItems.Remove(szKey)
            bRemoved = True
        End If

        ' The subtotal is recalculated on every call, even when the key was not in the bill.
        RECalcSubtotal(objJournal, objRearForm)

        Return bRemoved

    End Function


    ''' <summary>
    ''' Searches every bill in m_collTransactions for the item's key and removes it from the first
    ''' bill that has it. Returns False for a Nothing item or a key found nowhere, and in that case
    ''' the subtotal is not recalculated.
    ''' </summary>
    Public Function RemoveItemFromAnyTransction(objJournal As CustomControl.CustomJournal, objItem As cTransItem, _
     ByRef objRearForm As CustomControl.frmRearScreen) As Boolean
        ' Try and remove the item from any collectd bill currently stored on the 
        ' coll of bills...
        Dim bItemRemoved As Boolean = False

        If objItem IsNot Nothing Then

            Dim szKey As String = objItem.Key

            ' Try from the collection of hold bills...
            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then

                Dim objItems As cTransactionItems
                ' Bills are checked in collection order; the journal removal by key happens
                ' whichever bill holds the line.
                For Each objItems In m_collTransactions.Items
                    If objItems.Items.Contains(szKey) = True Then
                        ' Remove item from journal...
                        If objJournal IsNot Nothing Then objJournal.RemoveItem(szKey)
                        objItems.Items.Remove(szKey)
                        bItemRemoved = True
                        RECalcSubtotal(objJournal, objRearForm)

                        ' If we have removed an adjustment item we have to make
                        ' sure that all plu items no longer have reference to the 
                        ' removed adjustment key...
                        If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                            RemoveAdjustmentLinks(objItem)
                        End If

                        ' Stops after the first match, so a key present in two bills is removed
                        ' only from the first.
                        Exit For

                    End If
                Next

            End If
        End If

        Return bItemRemoved

    End Function

    ''' <summary>
    ''' Removes every reference to an adjustment's key from the AdjustMentKeys of PLU lines across
    ''' all bills; a non-adjustment or Nothing argument does nothing.
    ''' </summary>
    Public Sub RemoveAdjustmentLinks(objAdjustment As cTransItem)

        If objAdjustment IsNot Nothing AndAlso objAdjustment.LineType = cTransItem.eLineTypes.eAdjustment AndAlso m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then

            For Each objItems As cTransactionItems In m_collTransactions.Items
                For Each objItem As cTransItem In objItems.Items.Items
                    If objItem.LineType = cTransItem.eLineTypes.ePLU Then
                        ' Matches are gathered first and removed afterwards, so AdjustMentKeys is
                        ' not changed while its Items are being enumerated.
                        Dim arrRemovedKeys As New ArrayList
                        For Each objLink As cAdjustmentTotal In objItem.AdjustMentKeys.Items
                            If objLink.szKey = objAdjustment.Key Then
                                arrRemovedKeys.Add(objLink)
                            End If
                        Next
                        If arrRemovedKeys.Count > 0 Then
                            ' Removal is by key, so each gathered link causes a Remove call with
                            ' the adjustment's key.
                            For Each objLink As cAdjustmentTotal In arrRemovedKeys
                                objItem.AdjustMentKeys.Remove(objLink.szKey)
                            Next
                            ' item no longer has any links to the Adjustment key...
                        End If
                    End If
                Next
            Next

        End If

    End Sub
#End Region

#Region "Construction"

    ''' <summary>
    ''' Read-only here; it is set only through GenerateTransactionNo.
    ''' </summary>
    Public ReadOnly Property TransNo() As Long
        Get
            Return m_lTransNo
        End Get
    End Property

    ''' <summary>
    ''' Allocates a number from cTransNo.NextTransNo only while the stored number is below 1. Later
    ''' calls return the same number, so calling it repeatedly on one transaction never uses up
    ''' extra numbers.
    ''' </summary>
    Public Function GenerateTransactionNo() As Long
        ' Generate new transaction no...
        If m_lTransNo < 1& Then
            m_lTransNo = cTransNo.NextTransNo
        Else
            Dim lDummy As Integer = TransactionCount
        End If
        Return m_lTransNo
    End Function

#End Region

#Region "Transaction Summary"


    ' Number of covers for the bill...
    ' Possibly get a number of covers for the whole transaction

    Public Function Covers(bAllTrans As Boolean) As Integer

        ' Sums the Quantity of uncorrected eCovers lines, across all bills when bAllTrans is True
        ' or in the current bill only otherwise. Cover lines of 2 and 3 plus a corrected line of 2
        ' give 5.
        Dim lCovers As Integer

        If bAllTrans = True Then

            ' An exception ends the count silently and returns the total reached so far.
            Try

                If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                    For Each objTrans As cTransactionItems In m_collTransactions.Items
                        For Each cItem As cTransItem In objTrans.Items.Items
                            If cItem IsNot Nothing AndAlso Not cItem.ErrorCorrected AndAlso cItem.LineType = cTransItem.eLineTypes.eCovers Then
                                lCovers = lCovers + cItem.Quantity
                            End If
                        Next
                    Next
                End If

            Catch ex As Exception

            End Try

        ElseIf TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then
            For Each cItem As cTransItem In TransItems.Items
                If Not cItem Is Nothing AndAlso Not cItem.ErrorCorrected AndAlso _
                 cItem.LineType = cTransItem.eLineTypes.eCovers Then
                    lCovers = lCovers + cItem.Quantity
                End If
            Next
        End If

        Return lCovers
    End Function

    ' Number of covers based on the factor on the stock items...

    Public Function CoversFromFactor(bAllTrans As Boolean) As Integer
        ' Sums the CoversFactor of uncorrected PLU lines with a non-zero factor, from all bills or
        ' the current bill. The running sum passes through FormatDouble after each addition:
        ' factors 0.5, 0.5 and 0.25 give 1.25 before rounding.
        Dim dblCovers As Double = 0.0#

        If bAllTrans = True Then

            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                For Each objTrans As cTransactionItems In m_collTransactions.Items
                    For Each cItem As cTransItem In objTrans.Items.Items
                        If cItem IsNot Nothing AndAlso Not cItem.ErrorCorrected AndAlso cItem.LineType = cTransItem.eLineTypes.ePLU AndAlso cItem.CoversFactor <> 0.0# Then
                            dblCovers = FormatDouble(dblCovers + cItem.CoversFactor)
                        End If
                    Next
                Next
            End If

        Else
            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then
                For Each cItem As cTransItem In TransItems.Items
                    If cItem IsNot Nothing AndAlso Not cItem.ErrorCorrected AndAlso _
                     cItem.LineType = cTransItem.eLineTypes.ePLU AndAlso cItem.CoversFactor <> 0.0# Then
                        dblCovers = FormatDouble(dblCovers + cItem.CoversFactor)
                    End If
                Next
            End If
        End If
        ' The sum goes through RoundUp to zero decimal places, then to Integer; no qualifying
        ' lines gives 0.
        Return CInt(RoundUp(dblCovers, 0))
    End Function

    ' Number of correction for the bill...

    Public ReadOnly Property Corrections() As cTotals
        Get
            ' Totals quantity and value of the corrected lines in the current bill only.
            Dim objTotal As New cTotals
            Dim objItem As cTransItem
            For Each objItem In TransItems.Items
                If objItem.ErrorCorrected = True Then
                    objTotal.dQty += objItem.Quantity
                    objTotal.dValue += objItem.TotalValue
                End If
            Next
            Return objTotal
        End Get
    End Property

    Public ReadOnly Property Refunds() As cTotals
        Get
            ' Counts refunded lines that are not also corrected, so a corrected refund is counted
            ' in Corrections and not here.
            Dim objTotal As New cTotals
            Dim objItem As cTransItem
            For Each objItem In TransItems.Items
                If objItem.ErrorCorrected = False AndAlso objItem.Refunded = True Then
                    objTotal.dQty += objItem.Quantity
                    objTotal.dValue += objItem.TotalValue
                End If
            Next
            Return objTotal
        End Get
    End Property

    ''' <summary>
    ''' Gives the Offset of the uncorrected media line with the largest TotalValue, or 0 when the
    ''' bill has no media line.
    ''' </summary>
    Public ReadOnly Property MainMediaNo As Integer
        Get
            ' In future we will allow more than one media on a bill...

            Dim dLargest As Double = 0.0
            Dim iLargestMedia As Integer = 0

            Try
                For Each objItem As cTransItem In TransItems.Items
                    If objItem IsNot Nothing Then
                        If objItem.ErrorCorrected = False AndAlso _
                         objItem.LineType = cTransItem.eLineTypes.eMedia Then
                            ' The first media line seeds the result, so a bill whose only media
                            ' values are zero or negative still returns that first line's offset.
                            If iLargestMedia = 0 Then
                                iLargestMedia = CInt(objItem.Offset)
                            End If
                            ' The strict comparison keeps the earlier line on a tie: offsets 3 and
                            ' 5 both worth 10 give 3, while 3 worth 10 and 5 worth 25 give 5.
                            If objItem.TotalValue > dLargest Then
                                iLargestMedia = CInt(objItem.Offset)
                                dLargest = objItem.TotalValue
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try

            ' An exception while scanning returns whatever offset was found before it.
            Return iLargestMedia

        End Get
    End Property

#End Region

#Region "Local Variables"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Plain stored value with no validation.
    ''' </summary>
    Public Property BillNo() As Long
        Get
            Return m_lBillNo
        End Get
        Set(ByVal value As Long)
            m_lBillNo = value
        End Set
    End Property

    ''' <summary>
    ''' Plain stored value with no validation.
    ''' </summary>
    Public Property WebOrderNo() As Long
        Get
            Return m_lWebOrderNo
        End Get
        Set(ByVal value As Long)
            m_lWebOrderNo = value
        End Set
    End Property

    ''' <summary>
    ''' The getter turns a Nothing field into String.Empty, so callers can read Length without a
    ''' check; the setter stores Nothing as given. The other text web order properties below follow
    ''' the same rule.
    ''' </summary>
    Public Property WebOrderAddress1() As String
        Get
            Dim szAddress As String
            If m_szWebOrderAddress1 Is Nothing Then
                szAddress = String.Empty
            Else
                szAddress = m_szWebOrderAddress1
            End If
            Return szAddress
        End Get
        Set(ByVal value As String)
            m_szWebOrderAddress1 = value
        End Set
    End Property

    Public Property WebOrderAddress2() As String
        Get
            Dim szAddress As String
            If m_szWebOrderAddress2 Is Nothing Then
                szAddress = String.Empty
            Else
                szAddress = m_szWebOrderAddress2
            End If
            Return szAddress
        End Get
        Set(ByVal value As String)
            m_szWebOrderAddress2 = value
        End Set
    End Property

    Public Property WebOrderAddress3() As String
        Get
            Dim szAddress As String
            If m_szWebOrderAddress3 Is Nothing Then
                szAddress = String.Empty
            Else
                szAddress = m_szWebOrderAddress3
            End If
            Return szAddress
        End Get
        Set(ByVal value As String)
            m_szWebOrderAddress3 = value
        End Set
    End Property


    Public Property WebOrderAddress4() As String
        Get
            Dim szAddress As String
            If m_szWebOrderAddress4 Is Nothing Then
                szAddress = String.Empty
            Else
                szAddress = m_szWebOrderAddress4
            End If
            Return szAddress
        End Get
        Set(ByVal value As String)
            m_szWebOrderAddress4 = value
        End Set
    End Property


    Public Property WebOrderPostCode() As String
        Get
            Dim szAddress As String
            If m_szWebOrderPostCode Is Nothing Then
                szAddress = String.Empty
            Else
                szAddress = m_szWebOrderPostCode
            End If
            Return szAddress
        End Get
        Set(ByVal value As String)
            m_szWebOrderPostCode = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, separate from the numeric WebOrderNo.
    ''' </summary>
    Public Property WebOrderDisplayNo() As String
        Get
            Dim szDisplayNo As String
            If m_szWebOrderDisplayNo Is Nothing Then
                szDisplayNo = String.Empty
            Else
                szDisplayNo = m_szWebOrderDisplayNo
            End If
            Return szDisplayNo
        End Get
        Set(ByVal value As String)
            m_szWebOrderDisplayNo = value
        End Set
    End Property

    Public Property WebOrderName() As String
        Get
            Dim szDisplayNo As String
            If m_szWebOrderName Is Nothing Then
                szDisplayNo = String.Empty
            Else
                szDisplayNo = m_szWebOrderName
            End If
            Return szDisplayNo
        End Get
        Set(ByVal value As String)
            m_szWebOrderName = value
        End Set
    End Property

    Public Property WebOrderNamePrintFlags() As Integer
        Get
            Return m_iWebOrderNamePrintFlags
        End Get
        Set(ByVal value As Integer)
            m_iWebOrderNamePrintFlags = value
        End Set
    End Property


    Public Property WebOrderPhone() As String
        Get
            Dim szDisplayNo As String
            If m_szWebOrderPhone Is Nothing Then
                szDisplayNo = String.Empty
            Else
                szDisplayNo = m_szWebOrderPhone
            End If
            Return szDisplayNo
        End Get
        Set(ByVal value As String)
            m_szWebOrderPhone = value
        End Set
    End Property

    ''' <summary>
    ''' CalcKPPrintTime reads this value; a year of 1900 or earlier, including an unset DateTime
    ''' whose year is 1, counts as no collection time.
    ''' </summary>
    Public Property WebOrderCollectionTimeFrom() As DateTime
        Get
            Return m_dtWebOrderCollectionTimeFrom
        End Get
        Set(ByVal value As DateTime)
            m_dtWebOrderCollectionTimeFrom = value
        End Set
    End Property

    Public Property WebOrderCollectionTimeTo() As DateTime
        Get
            Return m_dtWebOrderCollectionTimeTo
        End Get
        Set(ByVal value As DateTime)
            m_dtWebOrderCollectionTimeTo = value
        End Set
    End Property

    ''' <summary>
    ''' Schedules the kitchen print of a web order for the start of its collection window, minus the
    ''' longest cooking time. Uncorrected PLU lines across all bills are counted, and their cooking
    ''' times are compared against dMinTime as a floor.
    ''' </summary>
    Public Sub CalcKPPrintTime(dMinTime As Double)
        ' Set print web order to KP date and time...
        If WebOrderCollectionTimeFrom.Year > 1900 Then
            Dim iItems As Integer = 0
            ' Seeding with dMinTime makes it a lower bound: with a collection time of 18:30, a
            ' floor of 10 and items of 15 and 25 minutes, the print time is 18:05; with a floor of
            ' 30 it is 18:00.
            Dim dMaxTime As Double = dMinTime

            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                For Each objTrans As cTransactionItems In m_collTransactions.Items
                    For Each cItem As cTransItem In objTrans.Items.Items
                        If Not cItem.ErrorCorrected AndAlso cItem.LineType = cTransItem.eLineTypes.ePLU Then
                            iItems += 1

                            If cItem.CookingTimeMins > dMaxTime Then
                                dMaxTime = cItem.CookingTimeMins
                            End If
                        End If
                    Next
                Next
            End If

            ' With no PLU lines the schedule is cleared, so an order holding only non-item lines
            ' is never queued.
            If iItems > 0 Then
                PrintOrderToKPDateTime = WebOrderCollectionTimeFrom
                If dMaxTime > 0 Then
                    PrintOrderToKPDateTime = PrintOrderToKPDateTime.AddMinutes(dMaxTime * -1)
                End If

                ' Only set to waiting if not printed...
                If OrderKPStatus <> eOrderKPStatus.printed Then
                    ' An order already printed keeps that status when its time is recalculated, so
                    ' it is not queued for printing again.
                    OrderKPStatus = eOrderKPStatus.waiting
                End If
            Else
                ' Reached when no PLU lines exist; the status is reset to none even if the order
                ' was printed earlier.
                PrintOrderToKPDateTime = Nothing
                OrderKPStatus = eOrderKPStatus.none
            End If
        Else
            ' No date off...
            PrintOrderToKPDateTime = Nothing
            OrderKPStatus = eOrderKPStatus.none
        End If

    End Sub


    ''' <summary>
    ''' The largest CookingTimeMins among uncorrected PLU lines in all bills, or 0 when there are
    ''' none; unlike CalcKPPrintTime, there is no minimum floor here.
    ''' </summary>
    Public ReadOnly Property CookingTimeMins As Double
        Get
            ' This is the cooking time of the slowest cooking item...
            Dim dblCookingTime As Double = 0.0

            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                For Each objTrans As cTransactionItems In m_collTransactions.Items
                    For Each cItem As cTransItem In objTrans.Items.Items
                        If Not cItem.ErrorCorrected AndAlso cItem.LineType = cTransItem.eLineTypes.ePLU AndAlso cItem.CookingTimeMins > dblCookingTime Then
                            dblCookingTime = cItem.CookingTimeMins
                        End If
                    Next
                Next
            End If

            Return dblCookingTime
        End Get

    End Property

    ''' <summary>
    ''' The getter returns the stored list itself, which may be Nothing, so changes made through it
    ''' change this transaction's list.
    ''' </summary>
    Public Property WebOrderText() As ArrayList
        Get
            Return m_arrWebOrderText
        End Get
        Set(ByVal value As ArrayList)
            m_arrWebOrderText = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; no code that sets m_lTrackNumber appears in this part of the class.
    ''' </summary>
    Public ReadOnly Property TrackNumber() As Long
        Get
            Return m_lTrackNumber
        End Get
    End Property

#End Region

End Class
