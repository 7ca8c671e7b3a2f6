' Works out one requirement-based adjustment (a discount, surcharge or set price) across the items
' marked for it, and attaches it to a transaction. ApplyRequirementDiscount walks the marked items
' four times. The first pass totals their values and the largest amount an entered value may
' reach. The second finds the total value affected and the last item that carries value. The third
' splits the reward value into per-item shares and sums the discount. The fourth recomputes each
' item's discount, spreads any min/max correction and attaches a cAddAdjustmentTotal to the item.
' The limit checks run last, and a failure hands the attached totals to RemoveLinkedDiscounts.
Imports System.Xml.Serialization
Imports CustomControl
Imports Newtonsoft.Json
Imports EposDatabase.FunctionFlags
Imports System.Data.SqlServerCe
Imports EposDatabase.EnumData
Imports EposDatabase.EposGlobal

Partial Public Class cTransaction

    ''' <summary>
    ''' Returns a cAdjustmentItemResult whose dValue is the signed total (discount plus extra
    ''' charge) and whose arrDiscAdded lists every total attached. objWatch is ByRef because an open
    ''' value typed on the keypad is stored on it for reuse. dCurrentDiscountTotal and
    ''' iItemDiscAddedCount are ByRef so they keep adding up over repeated calls.
    ''' dCurrentDiscountTotal also feeds the dMaxDiscountAllowed check. Attaching happens before the
    ''' limit checks, so the failure path must undo what it attached.
    ''' </summary>
    Private Function ApplyRequirementDiscount(ByVal objAdjustment As cAdjustmentsItem, _
           ByVal stMarked As cTransaction.cMarkedRec, _
           ByVal szAdjustGUID As String, _
           ByRef objWatch As cAdjustmentWatchesItem, _
           ByVal objEcr As cECRRec, _
           ByVal dTotalAdjustment As Double, _
           ByVal szCurrSymbol As String, _
           ByVal dMaxDiscountAllowed As Double, _
           ByRef dCurrentDiscountTotal As Double, _
           ByRef iItemDiscAddedCount As Integer, _
           ByVal eRewardType As cTransItem.enumAdjustmentRewardType, _
           ByVal eVoucherSystem As cRedeemWebVoucher.enumVoucherSystem, _
           ByVal bUnattended As Boolean) As cAdjustmentItemResult

        Dim dTotalDisc As Decimal = 0.0
        Dim dTotalLoyaltyPoints As Decimal = 0.0
        Dim dDisc As Decimal = 0.0
        Dim dLoyaltyPoints As Decimal = 0.0
        Dim iQty As Integer = 0
        Dim dAmountAtThisItem As Decimal = 0.0
        Dim dTotalQty As Integer = 0
        Dim dPercentage As Double = 0.0
        Dim dRewardValue As Double = 0.0
        ' In the first pass this gathers the total value of the quantities to be adjusted; an
        ' entered open amount is checked against it. In XItems mode, the third and fourth passes
        ' later overwrite it with the current item's positive value.
        Dim dExceedsMax As Double = 0.0
        Dim objItems As cMarkedRec.cAddedItems
        ' Sum of every marked item's m_dExtraCharge; it is added to the returned value and to the
        ' projected sale total, but it is not part of dTotalDisc.
        Dim dTotalExtraCharge As Double = 0.0
        Dim resAdjustment As New cAdjustmentItemResult

        '
        ' /Set some mark points
        '
        Dim dOpenVal As Double = objWatch.m_RewardValue
        ' Correction needed to pull the summed discount inside the watch's min/max reward value;
        ' it stays 0 when no limit is broken.
        Dim dVal2Per As Decimal = 0.0
        Dim objItem As cTransItem
        ' Sum of the marked items' adjusted values, used only to cap a fixed-value reward when
        ' m_bRewardValueIsSubTotalIfGreaterThanSubTotal is set.
        Dim dCurrSubtotal As Decimal = 0.0

        resAdjustment.szSessionGUID = szAdjustGUID
        resAdjustment.szError = String.Empty

        Dim Tot As cTransItem.cAddAdjustmentTotal
        Dim dVal As Decimal
        Dim dValPer As Decimal
        Dim iMarkToIgnorePoints As Integer = 0

        ' First pass: totals the marked values and counts the items before any value is asked for,
        ' so the keypad limit is known in advance.
        For Each objItems In stMarked.ItemsAdded.Items
            objItem = objItems.m_objTranItem

            ' The flag picks which AdjustedValue overload is used; this same choice is repeated in
            ' every later pass so all four passes price the items alike.
            If objAdjustment.DontIncludeOtherDiscountValues = True Then
                dVal = objItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
            Else
                dVal = objItem.AdjustedValue(True)
            End If

            dCurrSubtotal += dVal

            ' A zero quantity would divide by zero, so the whole row value is then treated as the
            ' per-unit value.
            If objItem.Quantity <> 0 Then
                dValPer = (dVal / objItem.Quantity)
            Else
                dValPer = dVal
            End If

            If RefundFlags.IsRefund = True Then
                dValPer = dValPer * -1
            End If

            ' XItems mode prices QtyToAdjust units; otherwise m_XQty units of the row are priced.
            ' In a refund the per-unit negation above and the one below cancel out, so the product
            ' keeps the sign of the item value.
            If objWatch.XItemsAdjustment = True Then
                dDisc = (objItem.QtyToAdjust * dValPer)

                If RefundFlags.IsRefund = True Then
                    dDisc = (dDisc * -1)
                End If
            Else
                dDisc = (objItems.m_XQty * dValPer)
            End If

            dExceedsMax += dDisc
            dTotalExtraCharge += objItems.m_dExtraCharge

            If dDisc <> 0 Then iMarkToIgnorePoints += 1
            ' dTotalQty counts every marked item, zero-valued ones included; the fourth pass
            ' compares its position counter with it to find the final item.
            dTotalQty += 1
        Next

        '1. Check if we need to get values
        Dim sPrompt As String = ""
        Dim bIsAmount As Boolean = False

        ' Only the open reward methods ask for a value; bIsAmount marks the two whose entry must
        ' not exceed dExceedsMax. The open surcharges are not capped this way.
        Select Case objWatch.m_RewardMethod

            Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercDisc
                sPrompt = "Enter Discount %"
            Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountDisc
                sPrompt = "Enter Discount Value"
                bIsAmount = True
            Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountSurcharge
                sPrompt = "Enter Surcharge Value"
            Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercentSurcharge
                sPrompt = "Enter Surcharge %"
            Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenSetPrice
                sPrompt = "Enter Value"
                bIsAmount = True
            Case Else
                sPrompt = String.Empty
        End Select

        ' For an open method the configured m_RewardValue is discarded and replaced by the typed
        ' value. If nothing is ever entered, the value stays 0.
        If sPrompt.Length > 0 Then
            'So we need to get values
            dOpenVal = 0.0
            ' The keypad is shown only the first time for this watch. Later calls reuse
            ' m_bOpenDiscValueEntered, so re-applying the adjustment does not prompt again.
            If objWatch.m_bOpenDiscEntered = False Then
                If bUnattended = False Then
                    Dim frmKeyPad As New CustomControl.frmPopupKeypad(Nothing, 2, cGlobalOptions.GetOption.m_BackGround1, cGlobalOptions.GetOption.m_BackGround2, cGlobalOptions.GetOption.m_ButtonColour, cGlobalOptions.GetOption.m_TextColour, objEcr.ButtonTheme, objEcr.Flag1(cECRRec.eFlags1.eDisableBeep), cGlobalOptions.GetOption.DefaultFontName, cGlobalOptions.GetOption.DefaultFontSize, cGlobalOptions.GetOption.DefaultFontStyle, cGlobalOptions.GetOption.m_ButtonTextColour, False)

                    frmKeyPad.Title = sPrompt
                    ' The keypad opens showing 0 because dOpenVal was just cleared.
                    frmKeyPad.Value = dOpenVal
                    frmKeyPad.ShowDialog()
                    If frmKeyPad.DialogResult = Windows.Forms.DialogResult.OK Then
                        Try
                            ' Val turns the keypad value into a Double; if this throws, the entry
                            ' falls back to 0.
                            dOpenVal = Val(frmKeyPad.Value)
                        Catch ex As Exception
                            dOpenVal = 0
                        End Try

                        If bIsAmount = True Then
                            ' Example: marked items worth 8.50 and an entry of 10 give the error
                            ' "Discount Cannot Be More Than 8.50", and the value is not stored on
                            ' the watch.
                            If dOpenVal > dExceedsMax Then
                                resAdjustment.bError = True
                                resAdjustment.szError = "Discount Cannot Be More Than " & Format(dExceedsMax, "#0.00")
                            End If
                        End If
                    Else
                        ' A cancelled keypad sets bError with an empty szError, so the caller gets
                        ' a failure with no message.
                        resAdjustment.bError = True
                    End If
                    frmKeyPad.Dispose()
                    frmKeyPad = Nothing
                Else
                    ' With no operator present, an open value cannot be asked for, so the whole
                    ' adjustment fails.
                    resAdjustment.szError = cUsrTxt.Txt("Not Allowed Unattended")
                    resAdjustment.bError = True
                End If


                ' The entry is kept on the watch only when it passed the checks above; a rejected
                ' or cancelled entry leaves m_bOpenDiscEntered False, so the next call prompts
                ' again.
                If resAdjustment.bError = False Then
                    objWatch.m_bOpenDiscEntered = True
                    objWatch.m_bOpenDiscValueEntered = dOpenVal
                End If
            Else
                dOpenVal = objWatch.m_bOpenDiscValueEntered
            End If
        End If

        ' For a per-cover surcharge the reward value is a per-cover rate: 1.50 with 4 covers gives
        ' 6.00. Zero covers fails the adjustment.
        If objWatch.m_RewardMethod = cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurchargePerCover Then
            If Covers(True) > 0 Then
                dOpenVal = dOpenVal * Covers(True)
            Else
                resAdjustment.bError = True
                resAdjustment.szError = "No Covers Entered"
            End If
        End If

        ' A fixed-value reward is cut down to the marked subtotal when the adjustment asks for it.
        ' Example: a reward of 10.00 on items totalling 7.40 becomes 7.40. The subtotal is negated
        ' in a refund so the comparison is made between positive amounts.
        If objWatch.IsFixedValueAdjustment = True Then
            If objAdjustment.m_bRewardValueIsSubTotalIfGreaterThanSubTotal = True Then
                Dim dPC As Decimal = cUtilities.FormatDouble(dCurrSubtotal)

                If RefundFlags.IsRefund Then
                    dPC = dPC * -1
                End If

                If dOpenVal > dPC Then dOpenVal = dPC
            End If
        End If

        ' This early return happens before any item has been changed, so there is nothing to undo
        ' yet.
        If resAdjustment.bError = True Then
            Return resAdjustment
        End If

        ' iMarkSoPointsApplyToFirstIfMoreOneItem serves as the item position counter in the third
        ' and fourth passes. iMarkedLast is the position of the last item with a non-zero amount.
        Dim iMarkSoPointsApplyToFirstIfMoreOneItem As Integer = 0
        Dim bApplied As Boolean = False
        Dim iLast As Integer = 0
        Dim iMarkedLast As Integer = 0
        Dim dCountTotalGoingToBeAffected As Decimal = 0

        ' Second pass: needs the total value affected and the last valued item before shares can
        ' be handed out in the third pass.
        For Each objItems In stMarked.ItemsAdded.Items
            objItem = objItems.m_objTranItem
            If objAdjustment.DontIncludeOtherDiscountValues = True Then
                dAmountAtThisItem = objItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
            Else
                dAmountAtThisItem = objItem.AdjustedValue(True)
            End If

            ' In XItems mode the amount comes from TotalValue per unit times QtyToAdjust, and not
            ' from the adjusted value read above.
            If objWatch.XItemsAdjustment = True Then
                If objItem.Quantity <> 0 Then
                    dValPer = (objItem.TotalValue / objItem.Quantity)
                Else
                    dValPer = dAmountAtThisItem
                End If

                If RefundFlags.IsRefund = True Then
                    dValPer = dValPer * -1
                End If

                dAmountAtThisItem = (dValPer * objItem.QtyToAdjust)
            End If

            ' iMarkedLast ends as the position of the last item whose amount is non-zero. If every
            ' amount is zero, it stays 0 and the first item takes the remainder.
            If dAmountAtThisItem <> 0 Then
                iMarkedLast = iLast
            End If

            ' Refunded rows count against the total, so their share of an amount reward comes out
            ' with the opposite sign.
            If objItem.Refunded = True Then
                dCountTotalGoingToBeAffected += (dAmountAtThisItem * -1)
            Else
                dCountTotalGoingToBeAffected += dAmountAtThisItem
            End If

            iLast += 1
        Next

        ' Running remainder of the value still to hand out, reduced by each item's share in the
        ' third pass.
        Dim dOpenValToLookAt As Decimal = dOpenVal


        ' Third pass: sets each item's m_dRewardVal share and sums a provisional discount. The
        ' fourth pass reads these shares, so this pass must run first.
        For Each objItems In stMarked.ItemsAdded.Items
            ' Cleared first so an item skipped by every branch below keeps no share left over from
            ' an earlier call.
            objItems.m_dRewardVal = 0.0

            objItem = objItems.m_objTranItem

            If objAdjustment.DontIncludeOtherDiscountValues = True Then
                dAmountAtThisItem = objItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
            Else
                dAmountAtThisItem = objItem.AdjustedValue(True)
            End If

            dDisc = 0.0
            iQty = 0
            dLoyaltyPoints = 0.0
            If objWatch.XItemsAdjustment = True Then
                '
                ' /Get the amount needed at this item
                '  if refunded row item value = original item value
                '
                iQty = objItem.QtyToAdjust
                If objItem.Quantity <> 0 Then
                    dValPer = (objItem.TotalValue / objItem.Quantity)
                Else
                    dValPer = dAmountAtThisItem
                End If

                If RefundFlags.IsRefund = True Then
                    dValPer = dValPer * -1
                End If

                dAmountAtThisItem = (dValPer * iQty)
                ' iQty becomes the negative of QtyToAdjust and is what gets stored in the total's
                ' m_iQty. A non-zero iQty makes the fourth pass attach a total even when the
                ' discount is 0.
                iQty = (iQty * -1)

                If RefundFlags.IsRefund = True Then
                    dExceedsMax = (dAmountAtThisItem * -1)
                Else
                    dExceedsMax = dAmountAtThisItem
                End If
            End If

            ' Amount rewards are split in proportion to each item's value. Example: 10.00 over
            ' three items of 3.00 each gives 3.33 and 3.33 rounded down, and the last valued item
            ' takes the remaining 3.34, so the shares add up exactly.
            If objWatch.IsAmountDiscount = True Then
                '
                '  /Percentage of the amount to his item proportioned on its distribution
                '
                If dCountTotalGoingToBeAffected <> 0 Then
                    dPercentage = (dAmountAtThisItem / dCountTotalGoingToBeAffected)
                Else
                    dPercentage = 0.0
                End If

                ' The item at iMarkedLast receives whatever is left instead of a rounded share, so
                ' rounding-down losses land on it. Zero-valued items after it get a zero share.
                If iMarkSoPointsApplyToFirstIfMoreOneItem = iMarkedLast Then
                    objItems.m_dRewardVal = dOpenValToLookAt
                Else
                    objItems.m_dRewardVal = cUtilities.RoundDown((dOpenVal * dPercentage), 2)
                End If

                dOpenValToLookAt = dOpenValToLookAt - objItems.m_dRewardVal
            Else
                ' Percentage and other non-amount rewards are not split; every item gets the full
                ' value, for example 15 for a 15 % discount.
                objItems.m_dRewardVal = dOpenVal
                dOpenValToLookAt = 0
            End If

            ' The sign rule in this pass is that discounts come out negative and surcharges
            ' positive on a sale, and the reverse in a refund.
            Select Case objWatch.m_RewardMethod
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentageDisc
                    dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)
                    dDisc = (dDisc * -1)
                ' Only the item flagged as cheapest is discounted, and from ItemPrice, one unit,
                ' rather than the row value. Example: 20 % of 4.00 gives -0.80, or +0.80 in a
                ' refund.
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentDiscCheapestItem
                    If objItems.m_bCheapestItem = True Then
                        dAmountAtThisItem = objItem.ItemPrice
                        dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)
                        If RefundFlags.IsRefund = False Then
                            dDisc = (dDisc * -1)
                        End If
                    End If
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercDisc
                    dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)
                    dDisc = (dDisc * -1)
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardNONE
                    dDisc = 0.0

                ' For amount discounts the item's share becomes its discount directly; the amount
                ' is negated only for the zero test. Items with no value get no discount.
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountDiscount
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If

                        dRewardValue = objItems.m_dRewardVal
                        dPercentage = 1.0
                        If RefundFlags.IsRefund = False Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If

                        dDisc = Math.Round(dDisc, 2)
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountDisc
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If
                        dRewardValue = objItems.m_dRewardVal
                        dPercentage = 1.0
                        If RefundFlags.IsRefund = False Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If

                        dDisc = Math.Round(dDisc, 2)
                    End If
                ' Set price gives the difference between the item's share of the target price and
                ' its current value. Example: a share of 5.00 on an item at 6.50 gives -1.50. An
                ' item below its share gets a positive value.
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardSetPrice
                    'We need to look at fixed value over the items 
                    'we need to get difference
                    If RefundFlags.IsRefund = True Then
                        dAmountAtThisItem = (dAmountAtThisItem * -1)
                    End If

                    dPercentage = 1.0
                    dRewardValue = CDbl(objItems.m_dRewardVal) - CDbl(dAmountAtThisItem)

                    If RefundFlags.IsRefund Then
                        dRewardValue = dRewardValue * -1
                    End If

                    dDisc = (dPercentage * dRewardValue)
                    dDisc = Math.Round(dDisc, 2)

                    If iMarkSoPointsApplyToFirstIfMoreOneItem = iMarkedLast Then
                        If bApplied = True Then
                            If RefundFlags.IsRefund = True Then
                                dDisc = dExceedsMax - dTotalDisc - objItems.m_dRewardVal
                            Else
                                dDisc = dExceedsMax + dTotalDisc - objItems.m_dRewardVal
                                dDisc = (dDisc * -1)
                            End If
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenSetPrice
                    'We need to look at fixed value over the items 
                    'we need to get difference
                    If RefundFlags.IsRefund = True Then
                        dAmountAtThisItem = (dAmountAtThisItem * -1)
                    End If

                    dPercentage = 1.0
                    dRewardValue = CDbl(objItems.m_dRewardVal) - CDbl(dAmountAtThisItem)
                    If RefundFlags.IsRefund Then
                        dRewardValue = dRewardValue * -1
                    End If
                    dDisc = (dPercentage * dRewardValue)
                    dDisc = Math.Round(dDisc, 2)

                    If iMarkSoPointsApplyToFirstIfMoreOneItem = iMarkedLast Then
                        If bApplied = True Then
                            If RefundFlags.IsRefund = True Then
                                dDisc = dExceedsMax - dTotalDisc - objItems.m_dRewardVal
                            Else
                                dDisc = dExceedsMax + dTotalDisc - objItems.m_dRewardVal
                                dDisc = (dDisc * -1)
                            End If
                        End If
                    End If

                ' Amount surcharges add the item's share: +2.00 on a sale, -2.00 in a refund.
                ' Zero-valued items are skipped.
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurcharge
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If
                        dPercentage = 1.0
                        dRewardValue = objItems.m_dRewardVal
                        If RefundFlags.IsRefund = True Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If
                        dDisc = Math.Round(dDisc, 2)

                        If iMarkSoPointsApplyToFirstIfMoreOneItem = iMarkedLast Then
                            If bApplied = True Then
                                If RefundFlags.IsRefund = False Then
                                    dDisc = (objItems.m_dRewardVal - dTotalDisc)
                                Else
                                    dDisc = objItems.m_dRewardVal + dTotalDisc
                                    dDisc = (dDisc * -1)
                                End If
                            End If
                        End If
                    End If
                ' The percentage surcharges are not negated, so their sign follows the item
                ' amount.
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentSurcharge
                    dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountSurcharge
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If
                        dPercentage = 1.0
                        dRewardValue = objItems.m_dRewardVal
                        If RefundFlags.IsRefund = True Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If
                        dDisc = Math.Round(dDisc, 2)

                        If iMarkSoPointsApplyToFirstIfMoreOneItem = iMarkedLast Then
                            If bApplied = True Then
                                If RefundFlags.IsRefund = False Then
                                    dDisc = (objItems.m_dRewardVal - dTotalDisc)
                                Else
                                    dDisc = objItems.m_dRewardVal + dTotalDisc
                                    dDisc = (dDisc * -1)
                                End If
                            End If
                        End If
                    End If
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurchargePerCover
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If
                        dPercentage = 1.0
                        dRewardValue = objItems.m_dRewardVal
                        If RefundFlags.IsRefund = True Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If
                        dDisc = Math.Round(dDisc, 2)

                        If iMarkSoPointsApplyToFirstIfMoreOneItem = iMarkedLast Then
                            If bApplied = True Then
                                If RefundFlags.IsRefund = False Then
                                    dDisc = (objItems.m_dRewardVal - dTotalDisc)
                                Else
                                    dDisc = objItems.m_dRewardVal + dTotalDisc
                                    dDisc = (dDisc * -1)
                                End If
                            End If
                        End If
                    End If
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercentSurcharge
                    dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)
            End Select

            iMarkSoPointsApplyToFirstIfMoreOneItem += 1
            ' Each item's discount is totalled here. The total is then used as the basis for the
            ' min/max correction and for the later limit checks.
            dTotalDisc += dDisc
            dTotalLoyaltyPoints += dLoyaltyPoints
        Next

        ' The summed discount and points pass through RoundAdjustmentVal with this adjustment
        ' before being compared with the reward limits.
        dTotalDisc = RoundAdjustmentVal(dTotalDisc, objAdjustment)
        dTotalLoyaltyPoints = RoundAdjustmentVal(dTotalLoyaltyPoints, objAdjustment)

        '
        ' /Now we have the values to caculate as this is a per item discount and we have the reward value
        '

        If objWatch.SetPriceAdjustment = True Then
            Dim dPriceSet As Decimal = dOpenVal
            Dim dVarianceOfWhatTheseItemsAreFrom As Double = cUtilities.FormatDouble(dCountTotalGoingToBeAffected - dPriceSet)

            If RefundFlags.IsRefund = False Then
                dVarianceOfWhatTheseItemsAreFrom = dVarianceOfWhatTheseItemsAreFrom * -1
            End If
        End If

        ' When the absolute discount exceeds m_RewardMaxValue, the excess becomes the correction.
        ' Example: a sale total of -12.00 against a maximum of 10.00 gives 2.00, made -2.00 for a
        ' sale. Later, -12.00 minus -2.00 leaves -10.00.
        If objWatch.m_RewardMaxValue <> 0.0 Then
            Dim dMaxAmount As Double = objWatch.m_RewardMaxValue
            Dim dOverAmount As Double = dTotalDisc
            If dOverAmount < 0.0 Then dOverAmount = (dOverAmount * -1)
            If dOverAmount <> 0.0 Then
                If dOverAmount > dMaxAmount Then
                    dVal2Per = (dOverAmount - dMaxAmount)
                End If

                If RefundFlags.IsRefund = False Then
                    dVal2Per = (dVal2Per * -1)
                End If
            End If
        End If


        ' This check runs after the maximum check and overwrites its correction if it also fires.
        ' Example: -3.00 against a minimum of 5.00 gives -2.00, made +2.00 for a sale, so the
        ' total becomes -5.00.
        If objWatch.m_RewardMinValue <> 0.0 Then
            Dim dMaxAmount As Double = objWatch.m_RewardMinValue
            Dim dOverAmount As Double = dTotalDisc
            If dOverAmount < 0.0 Then dOverAmount = (dOverAmount * -1)
            If dOverAmount <> 0.0 Then
                If dOverAmount < dMaxAmount Then
                    dVal2Per = (dOverAmount - dMaxAmount)

                    If RefundFlags.IsRefund = False Then
                        dVal2Per = (dVal2Per * -1)
                    End If
                End If
            End If
        End If


        ' dItemTotalVal starts at the summed discount, and each item's rounded discount is taken
        ' off it. What remains after the fourth pass is the rounding leftover that gets passed to
        ' PortionDiscRemain.
        Dim dItemTotalVal As Decimal = dTotalDisc
        ' dBackupVal is the correction still to be spread; the final item takes all that remains
        ' of it.
        Dim dBackupVal As Decimal = dVal2Per

        Dim dRunningAmount As Decimal = 0.0
        Dim dRunningAdjustmentAmount As Decimal = 0.0
        Dim dRunningPoints As Decimal = 0.0

        Dim dRunningPointsNeeded As Decimal = dTotalLoyaltyPoints

        Dim sAddedItemsToAdjust As New ArrayList
        ' The position counter is reset so the fourth pass can recognise the final item by
        ' comparing it with dTotalQty.
        iMarkSoPointsApplyToFirstIfMoreOneItem = 0

        ' Fourth pass: recomputes each item's discount from the shares set in the third pass,
        ' shifts it by its part of the correction and attaches the result to the item.
        For Each objItems In stMarked.ItemsAdded.Items
            objItem = objItems.m_objTranItem

            If objAdjustment.DontIncludeOtherDiscountValues = True Then
                dAmountAtThisItem = objItem.AdjustedValue(objAdjustment.m_lAdjustMentNo, True)
            Else
                dAmountAtThisItem = objItem.AdjustedValue(True)
            End If

            iQty = 0
            dDisc = 0

            If objWatch.XItemsAdjustment = True Then
                '
                ' /Get the amount needed at this item
                '  if refunded row item value = original item value
                '
                iQty = objItem.QtyToAdjust
                If objItem.Quantity <> 0 Then
                    dValPer = (objItem.TotalValue / objItem.Quantity)
                Else
                    dValPer = dAmountAtThisItem
                End If

                If RefundFlags.IsRefund = True Then
                    dValPer = dValPer * -1
                End If

                dAmountAtThisItem = (dValPer * iQty)
                iQty = iQty * -1

                If RefundFlags.IsRefund = True Then
                    dExceedsMax = (dAmountAtThisItem * -1)
                Else
                    dExceedsMax = dAmountAtThisItem
                End If
            End If

            Select Case objWatch.m_RewardMethod
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentageDisc
                    dDisc = (dAmountAtThisItem * objItems.m_dRewardVal) / 100
                    dDisc = dDisc * -1

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentDiscCheapestItem
                    If objItems.m_bCheapestItem = True Then
                        dAmountAtThisItem = objItem.ItemPrice
                        dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)
                        If RefundFlags.IsRefund = False Then
                            dDisc = (dDisc * -1)
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercDisc
                    dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)
                    dDisc = dDisc * -1

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountDiscount
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If

                        dPercentage = 1.0
                        dRewardValue = objItems.m_dRewardVal
                        If RefundFlags.IsRefund = False Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountDisc
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If

                        dPercentage = 1.0
                        dRewardValue = objItems.m_dRewardVal
                        If RefundFlags.IsRefund = False Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardSetPrice
                    If RefundFlags.IsRefund = True Then
                        dAmountAtThisItem = (dAmountAtThisItem * -1)
                    End If
                    dPercentage = 1.0

                    'We get value set price
                    dRewardValue = CDbl(objItems.m_dRewardVal) - CDbl(dAmountAtThisItem)
                    If RefundFlags.IsRefund = True Then
                        dRewardValue = dRewardValue * -1
                    End If
                    dDisc = (dPercentage * dRewardValue)
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenSetPrice
                    If RefundFlags.IsRefund = True Then
                        dAmountAtThisItem = (dAmountAtThisItem * -1)
                    End If
                    dPercentage = 1.0
                    'We get value set price
                    dRewardValue = CDbl(objItems.m_dRewardVal) - CDbl(dAmountAtThisItem)
                    If RefundFlags.IsRefund = True Then
                        dRewardValue = dRewardValue * -1
                    End If
                    dDisc = (dPercentage * dRewardValue)

                    'Now the discount is a plus 
                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurcharge
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If
                        dPercentage = 1.0
                        dRewardValue = objItems.m_dRewardVal
                        If RefundFlags.IsRefund = True Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountSurchargePerCover
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If
                        dPercentage = 1.0
                        dRewardValue = objItems.m_dRewardVal
                        If RefundFlags.IsRefund = True Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardPercentSurcharge
                    dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)


                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenAmountSurcharge
                    If dAmountAtThisItem <> 0 Then
                        If RefundFlags.IsRefund = True Then
                            dAmountAtThisItem = (dAmountAtThisItem * -1)
                        End If
                        dPercentage = 1.0
                        dRewardValue = objItems.m_dRewardVal
                        If RefundFlags.IsRefund = True Then
                            dDisc = (dPercentage * dRewardValue * -1)
                        Else
                            dDisc = (dPercentage * dRewardValue)
                        End If
                    End If

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardOpenPercentSurcharge
                    dDisc = ((dAmountAtThisItem * objItems.m_dRewardVal) / 100)

                Case cAdjustmentWatchesItem.enumRewardMethod.eNumRewardNONE
                    dDisc = 0

            End Select

            iMarkSoPointsApplyToFirstIfMoreOneItem += 1

            ' Unlike the third pass, discounts here are rounded with RoundDown to two places, and
            ' no last-item remainder is applied before the correction.
            dDisc = RoundDown(dDisc, 2)

            ' This is taken off before the correction below is applied, so dItemTotalVal tracks
            ' only the rounding difference from the summed discount.
            dItemTotalVal = dItemTotalVal - dDisc

            dLoyaltyPoints = RoundDown(dLoyaltyPoints, 2)

            dRunningPointsNeeded = dRunningPointsNeeded - dLoyaltyPoints


            ' The correction is shared by each item's part of the summed discount. Example: a
            ' correction of -2.00 over two items of -6.00 each gives -1.00 to the first; the final
            ' item takes the remaining -1.00, leaving -5.00 on each.
            If dVal2Per <> 0 Then
                If dTotalDisc <> 0 Then
                    dPercentage = (dDisc / dTotalDisc)
                Else
                    dPercentage = 1.0
                End If

                dRunningAmount = (dPercentage * dVal2Per)
                ' The counter was already advanced for this item, so it equals dTotalQty only on
                ' the final marked item.
                If iMarkSoPointsApplyToFirstIfMoreOneItem = dTotalQty Then
                    dRunningAmount = dBackupVal
                Else
                    dRunningAmount = RoundDown(dRunningAmount, 2)
                End If

                dBackupVal = dBackupVal - dRunningAmount
                dDisc = dDisc - dRunningAmount
            End If

            ' A total is attached only when it carries a discount, a quantity or points, so
            ' untouched items are left without an entry.
            If dDisc <> 0 OrElse iQty <> 0 OrElse dLoyaltyPoints <> 0 Then
                Tot = New cTransItem.cAddAdjustmentTotal
                Tot.m_iQty = iQty
                Tot.m_dValue = dDisc
                ' The recorded value at the time of adjustment always comes from
                ' AdjustedValue(True), whichever overload priced the item above.
                Tot.m_dValueAtTimeOfAdjustment = objItem.AdjustedValue(True)
                Tot.m_iUseItemQty = objItems.m_XQty
                Tot.m_dPoints = dLoyaltyPoints
                Tot.m_dExtraCharge = objItems.m_dExtraCharge
                Tot.m_objTransItem = objItem
                Tot.m_eRewardMethod = objWatch.m_RewardMethod
                Tot.m_eVoucherSystem = eVoucherSystem
                Tot.m_eRewardType = eRewardType
                Tot.m_dAdjustmentRewardValue = objItems.m_dRewardVal

                ' The total is attached to the item at once. It is also recorded in arrDiscAdded
                ' for a possible undo, and in sAddedItemsToAdjust for PortionDiscRemain.
                objItem.AddAdjustMent(objAdjustment, szAdjustGUID, Tot)
                resAdjustment.arrDiscAdded.Add(Tot)
                sAddedItemsToAdjust.Add(objItem)

                iItemDiscAddedCount += 1
            End If

            dRunningAdjustmentAmount = dRunningAdjustmentAmount + dDisc
            dRunningPoints = dRunningPoints + dLoyaltyPoints

            ' QtyToAdjust is cleared only after all four passes have read it, so a later call does
            ' not adjust the same units again.
            objItem.QtyToAdjust = 0
        Next


        ' After this, dTotalDisc equals what was attached, capped or raised by the min/max
        ' correction, and the checks below use it.
        dTotalDisc = dTotalDisc - dVal2Per

        ' A non-zero rounding leftover is handed to PortionDiscRemain, together with the items
        ' that received a total and the running amount attached.
        If dItemTotalVal <> 0 Then
            PortionDiscRemain(objAdjustment, szAdjustGUID, sAddedItemsToAdjust, dItemTotalVal, dRunningAdjustmentAmount)
        End If

        '
        ' /Now get those messages
        '
        Dim szPriceMinMax As String = String.Empty

        '2. Min/Max

        If szPriceMinMax.Length = 0 Then
            ' Each check runs only if no earlier check has set a message, so the first failure
            ' found is the one reported. A limit of 0 means the check is off.
            If Not objWatch.m_RewardMinValue = 0 Then
                Dim dAmount As Double = dTotalDisc
                If dAmount < 0.0 Then dAmount = (dAmount * -1)

                If dAmount < objWatch.m_RewardMinValue Then
                    szPriceMinMax = "Discount Cannot Be < " & Format(objWatch.m_RewardMinValue, "#0.00")
                End If
            End If
        End If

        If szPriceMinMax.Length = 0 Then
            If Not objWatch.m_RewardMaxValue = 0 Then
                Dim dAmount As Double = dTotalDisc
                If dAmount < 0.0 Then dAmount = (dAmount * -1)

                If dAmount > objWatch.m_RewardMaxValue Then
                    szPriceMinMax = "Discount Cannot Be > " & Format(objWatch.m_RewardMaxValue, "#0.00")
                End If
            End If
        End If

        If szPriceMinMax.Length = 0 Then
            If dMaxDiscountAllowed <> 0.0 Then
                ' The transaction-wide limit also counts the discounts already applied by earlier
                ' calls, through dCurrentDiscountTotal.
                Dim dAmount As Double = dTotalDisc + dCurrentDiscountTotal
                If dAmount < 0.0 Then dAmount = (dAmount * -1)

                If dAmount > dMaxDiscountAllowed Then
                    szPriceMinMax = "Discount Cannot Be > " & Format(dMaxDiscountAllowed, "#0.00")
                End If
            End If
        End If


        'Now check max/min after
        Dim dNewPrice As Decimal = (SaleTotal(False, False) + (dTotalDisc + dTotalExtraCharge) + dTotalAdjustment)

        ' The projected sale total is the current SaleTotal plus this discount and extra charge
        ' plus dTotalAdjustment, rounded to five places to drop floating noise before the
        ' comparisons.
        dNewPrice = Math.Round(dNewPrice, 5)

        ' A refund total is negated so the same positive min/max and negative-sale comparisons
        ' work for both sales and refunds.
        If RefundFlags.IsRefund = True Then
            dNewPrice = dNewPrice * -1
        End If


        ' Subtotal limits are checked against the projected total only when the adjustment asks
        ' for it.
        If objAdjustment.CheckSubtotalMinMaxAfterAdjustment = True Then
            If szPriceMinMax.Length = 0 Then
                If objAdjustment.MinSubTotal <> 0 Then
                    If dNewPrice < objAdjustment.MinSubTotal Then
                        szPriceMinMax = "Sub Total Must Be > Than " & FormatVal(szCurrSymbol, objAdjustment.MinSubTotal)
                    End If
                End If
            End If

            If szPriceMinMax.Length = 0 Then
                If objAdjustment.MaxSubTotal <> 0 Then
                    If dNewPrice > objAdjustment.MaxSubTotal Then
                        szPriceMinMax = "Sub Total Must Be < Than " & FormatVal(szCurrSymbol, objAdjustment.MaxSubTotal)
                    End If
                End If
            End If
        End If

        ' A sale whose projected total is below zero is refused in every case.
        If szPriceMinMax.Length = 0 Then
            If dNewPrice < 0 Then
                szPriceMinMax = "Sale Will Become Negative"
            End If
        End If


        ' The totals are already attached to items, so on failure the result, whose arrDiscAdded
        ' lists them, is passed to RemoveLinkedDiscounts before an error with a zero value is
        ' returned.
        If szPriceMinMax.Length > 0 Then
            RemoveLinkedDiscounts(resAdjustment)

            resAdjustment.dValue = 0
            resAdjustment.bError = True
            resAdjustment.szError = szPriceMinMax
            Return resAdjustment
        Else
            ' On success the value returned and added to dCurrentDiscountTotal includes the extra
            ' charges, so the next call's transaction limit counts them too.
            resAdjustment.dValue = dTotalDisc + dTotalExtraCharge
            resAdjustment.dLoyaltyPoints = dTotalLoyaltyPoints

            '
            ' /Add to total discounts done for this
            '
            dCurrentDiscountTotal += resAdjustment.dValue

            Return resAdjustment
        End If
    End Function


End Class
