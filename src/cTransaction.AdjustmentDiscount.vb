' Works out a discount or surcharge for a set of marked transaction items, spreads it over those
' items and checks the result against the adjustment's limits; it also supplies track-type labels
' and simple item filters for the transaction. ApplyAdjustmentDiscount makes two passes over the
' marked items. The first prompts for an open value when needed and builds a raw adjustment total.
' The second spreads the rounded total back over the items in proportion to their value, with the
' item at lLastEntry taking any rounding remainder, and records each line on its item under the
' session GUID. If any limit check then fails, RemoveLinkedDiscounts strips every line recorded
' under that GUID. The two ByRef counters let callers carry a running discount total and line
' count across repeated calls.
Partial Public Class cTransaction

#Region "Private Methods"
    ' ********************************************************************************
    ' Private methods.
    ' ********************************************************************************
    Private Sub RemoveLinkedDiscounts(ByVal objResult As cAdjustmentItemResult)
        ' Undoes the lines ApplyAdjustmentDiscount recorded in this result: each one is removed
        ' from its own transaction item using the session GUID it was added under. A Nothing
        ' result or an empty list does nothing.
        If objResult Is Nothing Then Exit Sub
        '
        If objResult.arrDiscAdded Is Nothing = False Then
            If objResult.arrDiscAdded.Count > 0 Then
                '+++ Remove previously applied linked adjustments
                If objResult.szSessionGUID Is Nothing = False AndAlso objResult.szSessionGUID.Length > 0 Then
                    ' Removal needs the GUID the lines were added with, so without one the items
                    ' keep their lines, although the list is still cleared below.
                    For Each obj In objResult.arrDiscAdded
                        If obj.m_objTransItem Is Nothing = False Then
                            obj.m_objTransItem.RemoveAdjustment(objResult.szSessionGUID, obj)
                        End If
                    Next
                End If
                ' Clearing the list means a second call on the same result has nothing left to
                ' remove.
                objResult.arrDiscAdded.Clear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a result with bError and szError set on failure, or with dValue set to the
    ''' adjustment total plus extra charges on success. dTotalAdjustment only affects the projected
    ''' sale total used for the subtotal and negative-sale checks. A dMaxDiscountAllowed of zero
    ''' turns off the cumulative cap. On success dCurrentDiscountTotal grows by the returned value.
    ''' iItemDiscAddedCount goes up by one for each line recorded.
    ''' </summary>
    Private Function ApplyAdjustmentDiscount(ByVal stMarked As cMarkedRec, ByVal szAdjustGUID As String, _
                                        ByVal objAdjustment As cAdjustmentsItem, ByVal objEcr As cECRRec, _
                                        ByVal dTotalAdjustment As Double, ByVal szCurrSymbol As String, _
                                        ByVal bUnattended As Boolean, ByVal dMaxDiscountAllowed As Double, _
                                        ByRef dCurrentDiscountTotal As Double, ByRef iItemDiscAddedCount As Integer, _
                                        ByVal eRewardType As cTransItem.enumAdjustmentRewardType, _
                                        ByVal eVoucherSystem As FunctionFlags.cRedeemWebVoucher.enumVoucherSystem) As cAdjustmentItemResult


        Dim decAdjustValue As Decimal = 0D
        Dim decAdjustLoyaltyPoints As Decimal = 0D
        Dim dTotal As Double = 0
        Dim decAdjustmentValue As Decimal = 0D
        Dim decAdjustPointsValue As Decimal = 0D
        Dim decWorkingAdjustmentTotal As Decimal = 0D
        Dim dCurrentTransItem As Double
        Dim dPercent As Double
        Dim iCounter As Integer = 0
        Dim objAdded As cMarkedRec.cAddedItems
        Dim objWatch As cAdjustmentWatchesItem
        Dim objTransactionItem As cTransItem
        Dim iWorkingQty As Integer
        Dim dTempTotal As Decimal
        ' dChargeLimitValue starts as the configured reward value and may be capped or replaced by
        ' a keypad entry. The percentage methods treat it as a percent; the amount methods treat
        ' it as money; the set-price methods treat it as the target total.
        Dim dChargeLimitValue As Double = objAdjustment.m_RewardValue
        Dim objResult As New cAdjustmentItemResult
        Dim dTotalExtra As Double = 0D
        Dim decSubTotalForValue As Decimal = 0D
        ' lLastEntry is the 1-based position of the item that absorbs rounding remainders in both
        ' passes.
        Dim lLastEntry As Integer = 0
        ' Sum of one unit's value from each marked line, used as the cap for fixed-value rewards.
        Dim decAlphaSubTotalLimit As Decimal = 0D

        objResult.szError = String.Empty
        objResult.szSessionGUID = szAdjustGUID

        '+++ Get the last added entry index
        For Each objAdded In stMarked.ItemsAdded.Items
            ' This pass only gathers figures; no adjustment is worked out here.
            objTransactionItem = objAdded.m_objTranItem

            '+++ Calculate Total Of Items To Apply Adjustment Too
            Dim dItemVal As Double = 0
            If objAdjustment.DontIncludeOtherDiscountValues Then
                dItemVal = objTransactionItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
            Else
                dItemVal = objTransactionItem.AdjustedValue(True)
            End If

            '****** Latest Addition
            iCounter += 1
            ' The total built here is overwritten by stMarked.m_dSubTotal after the loop, so every
            ' proportional share below is measured against the marked subtotal.
            dTotal += dItemVal
            If objTransactionItem.Quantity <> 0 Then
                ' Per-unit value of the line. Lines with zero quantity are skipped so the division
                ' never runs with a zero divisor.
                decAlphaSubTotalLimit += (objTransactionItem.AdjustedValue(True) / objTransactionItem.Quantity)
            End If

            If objTransactionItem.TotalValue <> 0D Then
                ' Example: with marked lines worth 4.00, 6.00 and 0.00, lLastEntry ends at 2, so
                ' the zero-value third line never takes the remainder.
                lLastEntry = iCounter
            End If

            ' Extra charges are kept out of the adjustment itself, but they are added to the
            ' projected sale total and to the returned dValue.
            dTotalExtra += objAdded.m_dExtraCharge
        Next

        If lLastEntry = 0 Then
            ' If every marked line has zero value, the last line in the list takes the remainder.
            lLastEntry = stMarked.ItemsAdded.Items.Count
        End If

        '+++ Assign the total
        dTotal = stMarked.m_dSubTotal

        ' ******** Latest addition
        If objAdjustment.IsFixedValueAdjustment AndAlso objAdjustment.m_bRewardValueIsSubTotalIfGreaterThanSubTotal Then
            ' Example: lines of 2 x 3.00 (adjusted 6.00) and 1 x 4.00 give a per-unit sum of 7.00.
            ' A reward value of 10.00 is then cut to 7.00.
            Dim decSubAdjust = Convert.ToDecimal(cUtilities.FormatDouble(decAlphaSubTotalLimit))
            If Me.RefundFlags.IsRefund Then
                ' On a refund the values are negative, so the cap is negated to match the sign of
                ' the reward.
                decSubAdjust = decSubAdjust * -1D
            End If
            '
            If CDec(objAdjustment.m_RewardValue) > decSubAdjust Then
                dChargeLimitValue = decSubAdjust
            End If
        End If

        '+++ Apply adjustment to all items in adjustment collection
        Dim bApply As Boolean = True
        Dim bBothPercSetPriceAoc As Boolean = False
        Dim bAmount As Boolean = False
        Dim iFirstLoop As Integer = 0
        ' iFirstLoop starts at 1 and only goes up at the end of each iteration, so while the loop
        ' handles the k-th item it equals k and can be compared with lLastEntry.
        iFirstLoop = 1
        '
        ' ******** CalcAdjustment
        For Each objAdded In stMarked.ItemsAdded.Items
            ' First pass: works out each item's raw adjustment and the running total that the
            ' second pass will spread.
            objTransactionItem = objAdded.m_objTranItem

            '+++ Calculate Total Of Items To Apply Adjustment Too
            If objAdjustment.DontIncludeOtherDiscountValues Then
                decSubTotalForValue = objTransactionItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
            Else
                decSubTotalForValue = objTransactionItem.AdjustedValue(True)
            End If

            '+++ Calculate Adjustment
            decAdjustValue = 0D
            iWorkingQty = 0
            decAdjustPointsValue = 0D
            objWatch = objAdded.m_objWatch
            '
            '+++ Check if dynamic value has been set
            bBothPercSetPriceAoc = False
            bAmount = False
            '
            If objAdjustment.m_bOpenDiscEntered = False Then
                ' Open reward methods prompt only once per adjustment object. After a value is
                ' accepted, m_bOpenDiscEntered stays set, so later items in this loop and later
                ' calls skip the prompt. Methods that are not open leave szPrompt empty.
                Dim szPrompt As String = String.Empty
                '+++ Prompt for open value/perc
                Select Case objAdjustment.m_RewardMethod
                    Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercDisc
                        szPrompt = "Enter Discount %"
                    Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountDisc
                        szPrompt = "Enter Discount Value"
                        ' bAmount marks methods whose entry is a sum of money, which must not
                        ' exceed the subtotal.
                        bAmount = True
                    Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountSurcharge
                        szPrompt = "Enter Surcharge Value"
                    Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercentSurcharge
                        szPrompt = "Enter Surcharge %"
                    Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenSetPrice
                        szPrompt = "Enter Value"
                        bAmount = True
                    Case Else
                        szPrompt = String.Empty
                End Select


                If szPrompt.Length > 0 Then
                    ' In unattended mode no dialog is shown and bError stays false, so the open
                    ' value is marked as entered and the configured dChargeLimitValue is kept.
                    If bUnattended = False Then
                        dChargeLimitValue = 0D
                        Dim objKeypadPopup As New CustomControl.frmPopupKeypad(Nothing, 2, cGlobalOptions.GetOption.m_BackGround1, cGlobalOptions.GetOption.m_BackGround2, cGlobalOptions.GetOption.m_ButtonColour, cGlobalOptions.GetOption.m_TextColour, objEcr.ButtonTheme, objEcr.Flag1(cECRRec.eFlags1.eDisableBeep), cGlobalOptions.GetOption.DefaultFontName, cGlobalOptions.GetOption.DefaultFontSize, cGlobalOptions.GetOption.DefaultFontStyle, cGlobalOptions.GetOption.m_ButtonTextColour, False)
                        objKeypadPopup.Title = szPrompt
                        objKeypadPopup.Value = dChargeLimitValue
                        objKeypadPopup.ShowDialog()
                        If objKeypadPopup.DialogResult = Windows.Forms.DialogResult.OK Then
                            Try
                                ' Val reads the keypad text. If reading it throws, the value falls
                                ' back to 0 instead of failing.
                                dChargeLimitValue = Val(objKeypadPopup.Value)
                            Catch ex As Exception
                                dChargeLimitValue = 0D
                            End Try
                            '
                            '+++ Check if amount is greater than subtotal
                            If bAmount Then
                                Dim decAdjVal As Decimal = dChargeLimitValue
                                '
                                If Me.RefundFlags.IsRefund Then
                                    ' On a refund the subtotal is negative, so the entry is
                                    ' negated and the test is reversed. Example: with a refund
                                    ' subtotal of -20.00, an entry of 25 becomes -25, which is
                                    ' below -20, so it is rejected.
                                    decAdjVal = dChargeLimitValue * -1D
                                End If

                                If (Me.RefundFlags.IsRefund = False AndAlso decAdjVal > dTotal) OrElse (Me.RefundFlags.IsRefund AndAlso decAdjVal < dTotal) Then
                                    objResult.bError = True
                                    objResult.szError = "Discount Cannot Be More Than " & Format(dTotal, "#0.00")
                                End If
                            End If
                        Else
                            ' Cancelling the keypad counts as an error but leaves szError empty.
                            objResult.bError = True
                        End If
                        '
                        objKeypadPopup.Dispose()
                        objKeypadPopup = Nothing
                    End If

                    If objResult.bError = False Then
                        ' The accepted value is stored only when there is no error, so a cancelled
                        ' or rejected entry will prompt again on the next call.
                        objAdjustment.m_bOpenDiscEntered = True
                        objAdjustment.m_bOpenDiscValueEntered = dChargeLimitValue
                    End If
                End If
            End If
            '
            '+++ Check if an error has occured
            If objResult.bError Then
                ' This returns before any line has been added to an item, so there is nothing to
                ' remove.
                ApplyAdjustmentDiscount = objResult
                Exit Function
            End If

            '+++ Set Up Quantity
            If objWatch.XItemsAdjustment Then
                ' For X-item watches the base is the unit price times the counted quantity instead
                ' of the line's adjusted value. The quantity is recorded on the line as a
                ' negative. Example: a price of 2.50 with XQty 2 gives a base of 5.00 and a
                ' quantity of -2.
                iWorkingQty = objAdded.m_XQty
                decSubTotalForValue = objTransactionItem.ItemPrice * iWorkingQty
                If Me.RefundFlags.IsRefund Then
                    decSubTotalForValue = decSubTotalForValue * -1D
                End If
                '
                iWorkingQty = iWorkingQty * -1
            End If
            '
            If objWatch.m_RequireMentMethod = cAdjustmentWatchesItem.eNumReqMethod.eReqMethodSelectedItem AndAlso objAdjustment.m_bOnlyOncePerItem Then
                ' Selected-item watches on once-per-item adjustments use the same unit-price base
                ' and negative quantity as X-item watches.
                iWorkingQty = objAdded.m_XQty
                decSubTotalForValue = objTransactionItem.ItemPrice * iWorkingQty
                If Me.RefundFlags.IsRefund Then
                    decSubTotalForValue = decSubTotalForValue * -1D
                End If
                '
                iWorkingQty = iWorkingQty * -1
            End If

            '+++ Calculate Adjustment Value
            Select Case objAdjustment.m_RewardMethod
                ' The target price is spread by each item's share of the subtotal. Example:
                ' subtotal 10.00, items 3.00 and 7.00, set price 8.00. The difference is -2.00, so
                ' the first item gets 0.3 x -2.00 = -0.60.
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardSetPrice
                    '+++ Distribute adjustment throughout entire transaction
                    '    if last entry Then use subtotal
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    '
                    Dim dTotalAdjustVal = dChargeLimitValue
                    If Me.RefundFlags.IsRefund Then
                        dTotalAdjustVal = dTotalAdjustVal * -1D
                    End If
                    '
                    Dim dDiff As Double = dTotalAdjustVal - dTotal
                    decAdjustValue = dCurrentTransItem * dDiff
                    ' Rounding to two places can leave the items short of the full difference. The
                    ' last entry makes up the gap.
                    decAdjustValue = RoundDown(decAdjustValue, 2)
                    '
                    '+++ Round Down
                    If iFirstLoop = lLastEntry Then
                        ' Continuing the example, the second item gets -2.00 - (-0.60) = -1.40, so
                        ' the total is exactly -2.00.
                        decAdjustValue = dTotalAdjustVal - dTotal - decWorkingAdjustmentTotal
                    End If

                ' Same distribution as a fixed set price, but the target comes from the keypad
                ' entry.
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenSetPrice
                    '+++ Distribute adjustment throughout entire transaction
                    '    if last entry Then use subtotal
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    '
                    Dim dTotalAdjustVal = dChargeLimitValue
                    If Me.RefundFlags.IsRefund Then
                        dTotalAdjustVal = dTotalAdjustVal * -1D
                    End If
                    '
                    Dim dDiff As Double = dTotalAdjustVal - dTotal
                    decAdjustValue = dCurrentTransItem * dDiff
                    decAdjustValue = RoundDown(decAdjustValue, 2)
                    '
                    '+++ Round Down
                    If iFirstLoop = lLastEntry Then
                        '
                        '+++ Apply overall difference to last entry
                        decAdjustValue = dTotalAdjustVal - dTotal - decWorkingAdjustmentTotal
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentageDisc
                    '+++ Calculate %
                    decAdjustValue = cUtilities.FormatDouble(decSubTotalForValue * dChargeLimitValue / 100D)
                    decAdjustValue = decAdjustValue * -1D
                    '
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentDiscCheapestItem
                    ' Only items flagged as the cheapest receive the percentage; the rest stay at
                    ' zero.
                    If objAdded.m_bCheapestItem Then
                        '+++ Calculate %
                        decAdjustValue = cUtilities.FormatDouble(decSubTotalForValue * dChargeLimitValue / 100D)
                        decAdjustValue = decAdjustValue * -1D
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercDisc
                    '+++ Calculate %
                    decAdjustValue = cUtilities.FormatDouble(decSubTotalForValue * dChargeLimitValue / 100D)
                    decAdjustValue = decAdjustValue * -1D
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountDiscount
                    ' bApply is true only for the first item, so the whole amount lands there. The
                    ' second pass then spreads it by value. A discount is negative on a sale and
                    ' positive on a refund.
                    If bApply = True Then
                        decAdjustValue = dChargeLimitValue
                        If Me.RefundFlags.IsRefund = False Then
                            decAdjustValue = decAdjustValue * -1D
                        End If
                    End If

                    '****** Latest addition
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountDisc
                    If bApply = True Then
                        decAdjustValue = dChargeLimitValue
                        If Me.RefundFlags.IsRefund = False Then
                            decAdjustValue = decAdjustValue * -1D
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurcharge
                    If bApply = True Then
                        ' Surcharges take the opposite sign to discounts: positive on a sale and
                        ' negative on a refund.
                        decAdjustValue = dChargeLimitValue
                        If Me.RefundFlags.IsRefund Then
                            decAdjustValue = decAdjustValue * -1D
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentSurcharge
                    '+++ Calculate %
                    decAdjustValue = cUtilities.FormatDouble(decSubTotalForValue * dChargeLimitValue / 100D)
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountSurcharge
                    If bApply = True Then
                        decAdjustValue = dChargeLimitValue
                        If Me.RefundFlags.IsRefund Then
                            decAdjustValue = decAdjustValue * -1D
                        End If
                    End If
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurchargePerCover
                    If bApply = True Then
                        ' The per-cover amount is multiplied by the cover count. Example: 1.50 x 4
                        ' covers = 6.00.
                        decAdjustValue = dChargeLimitValue * Covers(True)
                        If Me.RefundFlags.IsRefund Then
                            decAdjustValue = decAdjustValue * -1D
                        End If
                    End If
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercentSurcharge
                    '+++ Calculate %
                    decAdjustValue = cUtilities.FormatDouble(decSubTotalForValue * dChargeLimitValue / 100D)
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardNONE
                    decAdjustValue = 0D
            End Select

            iFirstLoop += 1
            ' Running raw total. It is the only value from this pass that the second pass uses,
            ' apart from the stored open value.
            decWorkingAdjustmentTotal = decWorkingAdjustmentTotal + decAdjustValue
            decAdjustLoyaltyPoints += decAdjustPointsValue
            ' Clearing bApply keeps the fixed-amount methods from adding their amount again on
            ' later items.
            bApply = False
        Next

        ' The total goes through the adjustment's own rounding, and the second pass spreads this
        ' rounded figure.
        decWorkingAdjustmentTotal = RoundAdjustmentVal(decWorkingAdjustmentTotal, objAdjustment)
        decAdjustLoyaltyPoints = RoundAdjustmentVal(decAdjustLoyaltyPoints, objAdjustment)

        '+++ Check for no value in the list
        If objAdjustment.m_RewardMaxValue <> 0D Then
            Dim dVal1 As Double = objAdjustment.m_RewardMaxValue
            Dim dVal2 As Double = decWorkingAdjustmentTotal
            If dVal2 < 0D Then dVal2 = dVal2 * -1D
            '
            If dVal2 <> 0D Then
                If dVal2 > dVal1 Then
                    ' When the total is within the maximum, dTempTotal stays 0, and the sign flip
                    ' below leaves it at 0.
                    dTempTotal = Convert.ToDecimal(dVal2 - dVal1)
                End If

                If Me.RefundFlags.IsRefund = False Then
                    dTempTotal = dTempTotal * -1D
                End If
            End If
        End If

        ' The minimum check runs after the maximum check and overwrites dTempTotal. Example: a
        ' sale discount of -3.00 against a minimum of 5.00 gives -2.00, signed 2.00, and
        ' subtracting it makes the discount -5.00.
        If objAdjustment.m_RewardMinValue <> 0D Then
            Dim dVal1 As Double = objAdjustment.m_RewardMinValue
            Dim dVal2 As Double = decWorkingAdjustmentTotal
            If dVal2 < 0D Then dVal2 = dVal2 * -1D
            '
            If dVal2 <> 0D Then
                If dVal2 < dVal1 Then
                    dTempTotal = Convert.ToDecimal(dVal2 - dVal1)

                    If Me.RefundFlags.IsRefund = False Then
                        dTempTotal = dTempTotal * -1D
                    End If
                End If
            End If
        End If
        ' The balances begin at the full totals and drop by each item's share, so the last entry
        ' receives exactly what is left.
        Dim decBalanceAdjustment As Decimal = decWorkingAdjustmentTotal
        Dim decBalancePoints As Decimal = decAdjustLoyaltyPoints
        Dim decOriginalBalancePoints As Decimal = 0D
        ' decOptionBalance tracks the limit correction still to be spread, in the same way as
        ' decBalanceAdjustment.
        Dim decOptionBalance As Decimal = dTempTotal
        ' This time the counter starts at 0 and goes up before the comparison, so again it equals
        ' k while the loop handles item k.
        iFirstLoop = 0
        Dim decOptionAdjVal As Decimal = 0D
        '
        ' ******** CalcAdjustment
        '+++ Apply adjustment to all items in adjustment collection
        For Each objAdded In stMarked.ItemsAdded.Items
            ' Second pass: works out each item's final share of the rounded total, applies the
            ' limit correction and records the line on the item.
            objTransactionItem = objAdded.m_objTranItem

            '+++ Calculate Total Of Items To Apply Adjustment Too
            If objAdjustment.DontIncludeOtherDiscountValues Then
                decSubTotalForValue = objTransactionItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
            Else
                decSubTotalForValue = objTransactionItem.AdjustedValue(True)
            End If

            '+++ Calculate Adjustment
            decAdjustValue = 0D
            iWorkingQty = 0
            decAdjustPointsValue = 0D
            objWatch = objAdded.m_objWatch

            '+++ Set Up Quantity
            If objWatch.XItemsAdjustment Then
                iWorkingQty = objAdded.m_XQty
                decSubTotalForValue = objTransactionItem.ItemPrice * iWorkingQty
                If Me.RefundFlags.IsRefund Then
                    decSubTotalForValue = decSubTotalForValue * -1D
                End If
                '
                iWorkingQty = iWorkingQty * -1
            End If
            '
            If objWatch.m_RequireMentMethod = cAdjustmentWatchesItem.eNumReqMethod.eReqMethodSelectedItem AndAlso objAdjustment.m_bOnlyOncePerItem Then
                iWorkingQty = objAdded.m_XQty
                decSubTotalForValue = objTransactionItem.ItemPrice * iWorkingQty
                If Me.RefundFlags.IsRefund Then
                    decSubTotalForValue = decSubTotalForValue * -1D
                End If
                '
                iWorkingQty = iWorkingQty * -1
            End If

            '+++ Calculate Adjustment Value
            Select Case objAdjustment.m_RewardMethod
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardSetPrice
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    '
                    Dim dTotalAdjustVal = dChargeLimitValue
                    If Me.RefundFlags.IsRefund Then
                        dTotalAdjustVal = dTotalAdjustVal * -1D
                    End If
                    ' The share is left unrounded here; rounding or the remaining balance is
                    ' applied after the Select.
                    dPercent = dCurrentTransItem * (dTotalAdjustVal - dTotal)
                    decAdjustValue = dPercent

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenSetPrice
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    '
                    Dim dTotalAdjustVal = dChargeLimitValue
                    If Me.RefundFlags.IsRefund Then
                        dTotalAdjustVal = dTotalAdjustVal * -1D
                    End If
                    dPercent = dCurrentTransItem * (dTotalAdjustVal - dTotal)
                    decAdjustValue = dPercent

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentageDisc
                    '+++ Calculate %
                    decAdjustValue = decSubTotalForValue * dChargeLimitValue / 100D
                    decAdjustValue = decAdjustValue * -1D
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentDiscCheapestItem
                    If objAdded.m_bCheapestItem Then
                        '+++ Calculate %
                        decAdjustValue = decSubTotalForValue * dChargeLimitValue / 100D
                        decAdjustValue = decAdjustValue * -1D
                    End If
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercDisc
                    '+++ Calculate %
                    decAdjustValue = decSubTotalForValue * dChargeLimitValue / 100D
                    decAdjustValue = decAdjustValue * -1D
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountDiscount
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    ' Amount methods spread the single first-pass amount by value share. Example:
                    ' a 5.00 discount over items worth 3.00 and 7.00 gives -1.50 for the first
                    ' item, and the last item gets the remaining -3.50.
                    decAdjustValue = dCurrentTransItem * decWorkingAdjustmentTotal

                    '****** Latest addition
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountDisc
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    decAdjustValue = dCurrentTransItem * decWorkingAdjustmentTotal

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurcharge
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    decAdjustValue = dCurrentTransItem * decWorkingAdjustmentTotal
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentSurcharge
                    '+++ Calculate %
                    decAdjustValue = decSubTotalForValue * dChargeLimitValue / 100D
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountSurcharge
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    decAdjustValue = dCurrentTransItem * decWorkingAdjustmentTotal
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurchargePerCover
                    If dTotal <> 0 Then
                        dCurrentTransItem = decSubTotalForValue / dTotal
                    Else
                        dCurrentTransItem = 0D
                    End If
                    decAdjustValue = dCurrentTransItem * decWorkingAdjustmentTotal
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercentSurcharge
                    '+++ Calculate %
                    decAdjustValue = decSubTotalForValue * dChargeLimitValue / 100D
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardNONE
                    decAdjustValue = 0D
            End Select
            iFirstLoop += 1
            '
            '+++ Set the balance as the last value
            If iFirstLoop = lLastEntry Then
                ' The last entry takes whatever balance is left, so the item values add up exactly
                ' to decWorkingAdjustmentTotal.
                decAdjustValue = decBalanceAdjustment
                decAdjustPointsValue = decBalancePoints
            Else
                decAdjustValue = RoundDown(decAdjustValue, 2)
                decAdjustPointsValue = RoundDown(decAdjustPointsValue, 2)
            End If
            '
            decBalanceAdjustment = decBalanceAdjustment - decAdjustValue
            decBalancePoints = decBalancePoints - decAdjustPointsValue
            '
            '+++ Adjush the value so that any linked adjustment % values are ok
            If dTempTotal <> 0D Then
                ' dTempTotal is only set when the rounded total is nonzero, so this division
                ' always has a nonzero divisor. Each item carries the same fraction of the
                ' correction as it does of the adjustment.
                dPercent = decAdjustValue / decWorkingAdjustmentTotal
                decOptionAdjVal = dPercent * dTempTotal
                '
                If iFirstLoop = lLastEntry Then
                    ' The last entry takes the rest of the correction, so the items together give
                    ' back exactly dTempTotal.
                    decOptionAdjVal = decOptionBalance
                Else
                    decOptionAdjVal = RoundDown(decOptionAdjVal, 2)
                End If
                decOptionBalance = decOptionBalance - decOptionAdjVal
                decAdjustValue = decAdjustValue - decOptionAdjVal
            End If
            '
            '+++ Check if value has changed
            If decAdjustValue <> 0D OrElse iWorkingQty <> 0 OrElse decAdjustPointsValue <> 0 Then
                Dim objAdjust = New cTransItem.cAddAdjustmentTotal()

                objAdjust.m_iQty = iWorkingQty
                objAdjust.m_dValue = decAdjustValue
                ' The item's adjusted value is recorded before this adjustment is added to it.
                objAdjust.m_dValueAtTimeOfAdjustment = objTransactionItem.AdjustedValue(True)
                objAdjust.m_iUseItemQty = objAdded.m_XQty
                objAdjust.m_dPoints = decAdjustPointsValue
                objAdjust.m_dExtraCharge = objAdded.m_dExtraCharge
                objAdjust.m_objTransItem = objTransactionItem
                objAdjust.m_eRewardMethod = objAdjustment.m_RewardMethod
                objAdjust.m_eVoucherSystem = eVoucherSystem
                objAdjust.m_eRewardType = eRewardType
                objAdjust.m_dAdjustmentRewardValue = dChargeLimitValue
                ' The line is filed under szAdjustGUID and kept in arrDiscAdded, so
                ' RemoveLinkedDiscounts can find and remove it later.
                objTransactionItem.AddAdjustMent(objAdjustment, szAdjustGUID, objAdjust)
                objResult.arrDiscAdded.Add(objAdjust)
                iItemDiscAddedCount += 1
            Else
                Threading.Thread.Sleep(0)
            End If

            decAdjustmentValue = decAdjustmentValue + decAdjustValue
            decOriginalBalancePoints = decOriginalBalancePoints + decAdjustPointsValue

            '****** Latest addition
            objTransactionItem.QtyToAdjust = 0
        Next

        ' Brings the total in line with the capped or raised value that the items actually
        ' received.
        decWorkingAdjustmentTotal = decWorkingAdjustmentTotal - dTempTotal
        '
        Dim szAdjError As String = String.Empty
        '
        '+++ Check Minimum charge limit value
        If szAdjError.Length = 0 AndAlso objAdjustment.m_RewardMinValue <> 0D Then
            ' The limit checks compare magnitudes, so sales and refunds are treated the same way.
            ' The first failing check sets the message, and the later checks are skipped.
            Dim dVal1 As Double = decWorkingAdjustmentTotal
            If dVal1 < 0D Then dVal1 = dVal1 * -1D
            '
            If dVal1 < objAdjustment.m_RewardMinValue Then
                szAdjError = "Discount Cannot Be < " & Format(objAdjustment.m_RewardMinValue, "#0.00")
            End If
        End If

        If szAdjError.Length = 0 AndAlso objAdjustment.m_RewardMaxValue <> 0D Then
            Dim dVal1 As Double = decWorkingAdjustmentTotal
            If dVal1 < 0D Then dVal1 = dVal1 * -1D
            '
            If dVal1 > objAdjustment.m_RewardMaxValue Then
                szAdjError = "Discount Cannot Be > " & Format(objAdjustment.m_RewardMaxValue, "#0.00")
            End If
        End If

        If szAdjError.Length = 0 AndAlso dMaxDiscountAllowed <> 0D Then
            ' The cap covers every adjustment in the running total. Example: a current total of
            ' -30.00 plus -25.00 from this adjustment gives a magnitude of 55.00, which exceeds a
            ' cap of 50.00.
            Dim dTotVal As Double = CDbl(decWorkingAdjustmentTotal) + dCurrentDiscountTotal
            If dTotVal < 0D Then dTotVal = dTotVal * -1D
            '
            If dTotVal > dMaxDiscountAllowed Then
                szAdjError = "Discount Cannot Be > " & Format(dMaxDiscountAllowed, "#0.00")
            End If
        End If

        '+++ Carried Forward To this so that this doesn't take account of options 
        '    thay may have been chosen for the adjsutment
        Dim decNewSignedSaleTotal As Decimal = SaleTotal(False, False) + decWorkingAdjustmentTotal + dTotalExtra + dTotalAdjustment

        ' The refund total is negated so that the positive subtotal limits and the negative-sale
        ' test work the same way for refunds.
        decNewSignedSaleTotal = Math.Round(decNewSignedSaleTotal, 5)
        If Me.RefundFlags.IsRefund Then
            decNewSignedSaleTotal = decNewSignedSaleTotal * -1D
        End If

        ' ******** CalcAdjustment
        If objAdjustment.CheckSubtotalMinMaxAfterAdjustment Then
            '+++ Make sure that sale is still within collar
            If szAdjError.Length = 0 AndAlso objAdjustment.MinSubTotal <> 0D AndAlso decNewSignedSaleTotal < objAdjustment.MinSubTotal Then
                ' Subtotal limits are only enforced after the adjustment when the adjustment asks
                ' for it. A limit of zero is ignored.
                szAdjError = "Sub Total Must Be > Than " & FormatVal(szCurrSymbol, objAdjustment.MinSubTotal)
            End If

            If szAdjError.Length = 0 AndAlso objAdjustment.MaxSubTotal <> 0D AndAlso decNewSignedSaleTotal > objAdjustment.MaxSubTotal Then
                szAdjError = "Sub Total Must Be < Than " & FormatVal(szCurrSymbol, objAdjustment.MaxSubTotal)
            End If
        End If

        If szAdjError.Length = 0 AndAlso decNewSignedSaleTotal < 0 Then
            ' This check runs even when the subtotal limits are off.
            szAdjError = "Sale Will Become Negative"
        End If
        '
        If szAdjError.Length > 0 Then
            '
            RemoveLinkedDiscounts(objResult)
            '
            objResult.dValue = 0D
            ' Every line added in the second pass is removed under the session GUID before the
            ' error is returned, so the items go back to their earlier adjustments.
            objResult.bError = True
            objResult.szError = szAdjError
            ApplyAdjustmentDiscount = objResult
        Else

            ' The returned value includes the extra charges, and that same sum is added to the
            ' caller's running total.
            objResult.dValue = decWorkingAdjustmentTotal + dTotalExtra
            objResult.dLoyaltyPoints = decAdjustLoyaltyPoints
            '
            dCurrentDiscountTotal = dCurrentDiscountTotal + objResult.dValue
            '
            ApplyAdjustmentDiscount = objResult
        End If

    End Function

#End Region

#Region "Public Methods"
    ' ********************************************************************************
    ' Public methods.
    ' ********************************************************************************

    Public Function TrackTypeDescription(ByVal eType As eTrackType) As String
        ' Returns the localized label for the track type. eNone and any unmatched value give an
        ' empty string.
        TrackTypeDescription = String.Empty
        Select Case eType
            Case eTrackType.eClerk
                TrackTypeDescription = cUsrTxt.Txt("Clerk")
                '        
            Case eTrackType.eTable
                TrackTypeDescription = cUsrTxt.Txt("Table")
                '
            Case eTrackType.eTab
                TrackTypeDescription = cUsrTxt.Txt("Tab")
                '
            Case eTrackType.eNone
                TrackTypeDescription = String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Builds the label with its offset. Example: eTable with offset 12 gives the localized table
    ''' text followed by " 12". An offset of zero or below gives the label alone.
    ''' </summary>
    Public Shared Function TrackTypeDescription(ByVal eType As eTrackType, ByVal lOffset As Int64) As String
        TrackTypeDescription = String.Empty
        Dim szTxt As String = String.Empty
        Select Case eType
            Case eTrackType.eClerk
                szTxt = cUsrTxt.Txt("Clerk")
                Select Case lOffset
                    ' These three clerk offsets return fixed English labels directly, without the
                    ' localized text or the number.
                    Case 999999997L
                        Return "App Clerk"
                    Case 999999998L
                        Return "Kiosk Clerk"
                    Case 999999999L
                        Return "Engineer"
                End Select
            Case eTrackType.eTable
                szTxt = cUsrTxt.Txt("Table")
                '
            Case eTrackType.eTab
                szTxt = cUsrTxt.Txt("Tab")
                '
            Case eTrackType.eNone
                ' eNone returns "None", whatever the offset.
                Return "None"
        End Select
        '
        If lOffset > 0 Then
            Return szTxt & " " & lOffset.ToString
        Else
            Return szTxt
        End If
    End Function

    Public ReadOnly Property TrackDescription() As String
        Get
            TrackDescription = String.Empty
            ' The offset is always appended after a space, even for eNone, which leaves a leading
            ' space before the number.
            Select Case Me.TrackType
                Case eTrackType.eClerk
                    TrackDescription = cUsrTxt.Txt("Clerk")
                    '        
                Case eTrackType.eTable
                    TrackDescription = cUsrTxt.Txt("Table")
                    '
                Case eTrackType.eTab
                    TrackDescription = cUsrTxt.Txt("Tab")
                    '
                Case eTrackType.eNone
                    TrackDescription = String.Empty
            End Select
            '
            Return TrackDescription & " " & Me.Offset
        End Get
    End Property

    ''' <summary>
    ''' Adds up the adjusted quantity of every line with the given offset and modifier. Returns 0
    ''' when nothing matches. Every entry in arrItems must be a cTransItem for the loop's cast to
    ''' succeed.
    ''' </summary>
    Private Function SoldCount(ByVal lOffset As Long, ByVal lModifier As Long, ByVal arrItems As ArrayList) As Integer
        Dim iSoldCount As Integer

        Dim objItem As cTransItem
        For Each objItem In arrItems
            If objItem.Offset = lOffset AndAlso objItem.ModifierNo = lModifier Then
                iSoldCount = iSoldCount + objItem.AdjustedQty
            End If
        Next
        Return iSoldCount
    End Function

    Public ReadOnly Property GetBonusItems() As ArrayList
        Get
            ' A new list is built on each read, so changing it does not change the transaction. It
            ' is empty when there is no transaction or no item list.
            Dim arrItems As New ArrayList

            If Transaction Is Nothing Then
            ElseIf Transaction.Items Is Nothing Then
            Else
                ' Keeps only loyalty bonus lines that are not Nothing and have not been
                ' error-corrected.
                For Each objItem As cTransItem In Transaction.Items.Items
                    If objItem Is Nothing Then
                    ElseIf objItem.ErrorCorrected Then

                    ElseIf objItem.LineType <> cTransItem.eLineTypes.eLoyaltyBonusItem Then

                    Else
                        arrItems.Add(objItem)

                    End If
                Next
            End If
            Return arrItems
        End Get
    End Property

    ''' <summary>
    ''' Returns the lines whose main item key equals szMainKey, skipping lines that are Nothing,
    ''' error-corrected or have no main item. The result is a new list that is empty when there is
    ''' no transaction.
    ''' </summary>
    Public Function GetCondiments(ByVal szMainKey As String) As ArrayList
        Dim arrItems As New ArrayList

        If Transaction Is Nothing Then
        ElseIf Transaction.Items Is Nothing Then
        Else
            For Each objItem As cTransItem In Transaction.Items.Items
                If objItem Is Nothing Then
                ElseIf objItem.ErrorCorrected Then

                ElseIf objItem.MainPlu Is Nothing Then

                ElseIf objItem.MainPlu.Key <> szMainKey Then

                Else
                    arrItems.Add(objItem)

                End If
            Next
        End If
        Return arrItems
    End Function


#End Region

End Class
