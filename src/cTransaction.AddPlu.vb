Imports System.Drawing

Partial Public Class cTransaction

#Region " Declarations "

    'A flag that tells the transaction to change it's revert back codes to actual revert backs.
    ' Typically this flag would be set if the trnsaction is split and the revert back codes
    ' are handed back into the existing transaction to be finalised

    ' m_iEFTLockECR is set to the ECR number that pressing the 

#End Region

#Region "Add code"

    ' THIS Adds A Plu  TO THE ARRAY
    Public Function AddPlu(ByVal szAppPath As String, _
                           ByVal objJournal As CustomControl.CustomJournal, _
                           ByVal szCurrSymbol As String, _
                           ByVal iQty As Integer, _
                           ByVal dPluPrice As Double, _
                           ByVal objPluRec As cPluRec, _
                           ByVal dTotalValue As Double, _
                           ByVal objClerk As cClerkRec, _
                           ByVal objThisEcr As cECRRec, _
                           ByVal szAfterKey As String, _
                           ByVal objMainPlu As cTransItem, _
                           ByVal szKPMessage As String, _
                           ByVal bThisMainPluHasCondiments As Boolean, _
                           ByVal bCanBeErrorCorrected As Boolean, _
                           ByRef objRearForm As CustomControl.frmRearScreen, _
                           ByVal lPriceLevel As Integer, _
                           ByVal objRearDisplay As cRearDisplay, _
                           ByVal objSalesBroadcast As cSalesBroadcast, _
                           ByVal lSoldFromKeyboardNo As Long, _
                           ByVal bSoldFromGroupsKeyboard As Boolean, _
                           ByVal lUsePrintGroup As Long, _
                           ByVal lUpSoldFromPLUNo As Long, _
                           ByVal bRefundsGotoKP As Boolean, _
                           ByVal bWastageGotoKP As Boolean, _
                           ByVal szCardNoUsed As String, _
                           ByVal lSchemeNoUsed As Long, _
                           ByVal dPluWeight As Double, _
                           ByVal iModifierNo As Integer, _
                           ByVal objCCTV As cCCTVDevice, _
                           ByVal szAltDescription As String, _
                           ByVal bManualWeightEntry As Boolean, _
                           ByRef objStatusBarBottom As CustomControl.StatusBarControl, _
                           ByVal szPLUPreFix As String, _
                           ByVal bCondimentsGrouped As Boolean, _
                           ByVal iQtyMultiplyer As Integer, _
                           ByVal lSoldFromQuickServiceKeyboardNo As Long, _
                           ByVal bPriceWasOverride As Boolean, _
                           ByVal dtCardExpireDate As Date, _
                           ByVal szStringData1 As String, _
                           ByVal szGuestName As String, _
                           ByVal lClerkManagerOverride As Long, _
                           ByVal bAdHocCondiment As Boolean, _
                           ByVal szDescription As String, _
                           ByVal bUnattended As Boolean, _
                           ByVal lEcrLocation As Long, _
                           ByVal eSource As cTransItem.eAddSource, _
                           ByVal lPreSalesDetID As Long, _
                           ByVal bCheckAdjustmentTrigger As Boolean, _
                           ByVal szLinkedPluModGUID As String, _
                           ByVal dCondimentValue As Double, _
                           ByVal bIgnoreChargeMins As Boolean, _
                           ByVal dtCardIssuedDate As Date, _
                           ByVal bCardEnabled As Boolean, _
                           ByVal szPLUSuffix As String, _
                           ByVal iSoldFromKeyboardPageNo As Integer, _
                           ByVal iSeatingArea As Integer, _
                           ByVal dSetMenuDeductionValForCondiment As Decimal) _
                           As cTransItem

        ' *******************************************************************
        '
        '   Purpose: To add a key to the array
        '
        '*******************************************************************  
        Dim szTempDescription As String
        Dim szSecondaryDescription As String
        Dim szTempReceiptDescription As String
        Dim szTempKPDescription As String
        Dim objLastPluSold As cTransItem = Nothing
        Dim dStockQuantity As Double = 0
        Dim dCovers As Double = 0

        ' This procedure calls add to both the journal object and collection
        ClearJournalProc(objJournal, objRearForm)

        ' The pickup marker is written once, ahead of the first item added after the flag is set.
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        ' Refills the whole journal once before this item is added, then clears the request.
        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        If bThisMainPluHasCondiments Then

        End If

        ' We need to reset the bill print time to zero, as the next transaction
        '  is "fresh" and it seemed to be flagging as having a print time when moved from journal.
        If m_dtBillPrintTime.Year > 1900 Then
            ' 1 Jan 1900 marks no bill print time. The Year test means an unset time is not
            ' rewritten.
            m_dtBillPrintTime = cUtilities.MakeDate(1, 1, 1900, 0, 0, 0)
        End If


        ' A missing PLU record returns Nothing. By this point the journal clear, pickup marker,
        ' journal refresh and bill time reset above have already happened.
        If objPluRec Is Nothing Then
            AddPlu = Nothing
            Exit Function
        End If


        ' aNd create a key
        szTempDescription = objPluRec.Description
        szSecondaryDescription = objPluRec.SecondaryReceiptDesc
        szTempReceiptDescription = objPluRec.ReceiptDescription
        szTempKPDescription = objPluRec.KPDescription
        ' Covers scale with quantity: a factor of 0.5 sold 4 times gives 2 covers. Refunds negate
        ' this below.
        dCovers = objPluRec.CoversFactor * iQty

        ' Alternative description used for this item
        If szDescription IsNot Nothing AndAlso szDescription.Length > 0 Then
            ' The alternative description replaces all three descriptions but not the secondary
            ' receipt description. A KP message below takes precedence over it.
            szTempDescription = szDescription
            szTempReceiptDescription = szDescription
            szTempKPDescription = szDescription
        End If

        Dim objNewPlu As New cTransItem
        objNewPlu.SetEcrDetails(objThisEcr)
        objNewPlu.EcrLocationSoldAt = lEcrLocation
        If szKPMessage <> String.Empty Then
            szTempDescription = szKPMessage
            szTempReceiptDescription = szKPMessage
            szTempKPDescription = szKPMessage

            ' We do not need to see the PLU cost if it is a KP message
            If dTotalValue = 0 Then
                ' A KP message with a non-zero value still shows its price.
                objNewPlu.ValueColoumHidden = True
            End If
        End If

        ' Revert back codes
        ' ensure that when this code is added to the transaction,
        '  it doesn't revert back straight away (so start count of 0)
        ' The AddPLU, the number of items added is zero and they are
        '  incremented later on. Therefore we do not decrement times here
        '  except for the seating change.
        ' Call the Change seat No
        CheckRevertBack(objStatusBarBottom, objJournal, objMainPlu, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, objRearForm, 0)

        ' Both revert backs count this item only after CheckRevertBack has run, so the check above
        ' sees the count from before this item.
        If Not m_objRevertBackSeatingArea Is Nothing Then
            m_objRevertBackSeatingArea.IncTimes()
        End If

        If Not m_objRevertBackPriceLevel Is Nothing Then
            m_objRevertBackPriceLevel.IncTimes()
        End If

        Dim szMod1Prefix As String = String.Empty
        Dim szMod1Suffix As String = String.Empty

        ' Modifiers

        If iModifierNo > 1 Then
            ' Modifier for this item passed in from app-proc
            Dim objModifiers As New cModifiers
            Dim objModifiersRec As cModifiersRec = Nothing
            ' The factor stays at 1 when the modifier is not in the cache, although the modifier
            ' number is still recorded.
            Dim iFactor As Double = 1

            objModifiersRec = objModifiers.FindCache(iModifierNo)
            If Not objModifiersRec Is Nothing Then
                szMod1Prefix = objModifiersRec.ItemPrefix
                szMod1Suffix = objModifiersRec.ItemSuffix
                iFactor = objModifiersRec.Factor
            End If
            objNewPlu.ModifierNo = iModifierNo
            objNewPlu.StockModifier = iFactor

        Else

            ' Modifier selected on the menu
            ' No modifier applied, however this could be PLU with a 
            ' modifier on the PLU itself
            objNewPlu.ModifierNo = 1
            ' Modifier numbers of 1 or less land here and are stored as 1, with the PLU's own
            ' modifier text used instead.
            objNewPlu.StockModifier = 1

            ' Modifer from the PLU record rather than the key
            szMod1Prefix = objPluRec.Modifier1Prefix
            szMod1Suffix = objPluRec.Modifier1Suffix

        End If

        ' Does this item have default prefix ? 
        If szMod1Prefix.Length > 0 Then
            ' Prefixes are only added to non-empty descriptions that do not already start with the
            ' prefix and a space, so the prefix is never doubled. "Large" on "Cola" gives "Large
            ' Cola", and "Large Cola" stays as is.
            If szTempDescription.Length > 0 AndAlso _
                            Not szTempDescription.StartsWith(szMod1Prefix & " ") Then
                szTempDescription = szMod1Prefix & " " & szTempDescription
            End If

            If szTempKPDescription.Length > 0 AndAlso _
                            Not szTempKPDescription.StartsWith(szMod1Prefix & " ") Then
                szTempKPDescription = szMod1Prefix & " " & szTempKPDescription
            End If

            If szTempReceiptDescription.Length > 0 AndAlso _
                            Not szTempReceiptDescription.StartsWith(szMod1Prefix & " ") Then
                szTempReceiptDescription = szMod1Prefix & " " & szTempReceiptDescription
            End If
        End If

        If szMod1Suffix.Length > 0 Then
            ' Same rule for suffixes: only non-empty descriptions not already ending in a space
            ' and the suffix are changed.
            If szTempDescription.Length > 0 AndAlso _
                            Not szTempDescription.EndsWith(" " & szMod1Suffix) Then
                szTempDescription = szTempDescription & " " & szMod1Suffix
            End If

            If szTempKPDescription.Length > 0 AndAlso _
                            Not szTempKPDescription.EndsWith(" " & szMod1Suffix) Then
                szTempKPDescription = szTempKPDescription & " " & szMod1Suffix
            End If

            If szTempReceiptDescription.Length > 0 AndAlso _
                            Not szTempReceiptDescription.EndsWith(" " & szMod1Suffix) Then
                szTempReceiptDescription = szTempReceiptDescription & " " & szMod1Suffix
            End If
        End If

        ' Plu prefix 
        If szPLUPreFix IsNot Nothing AndAlso _
            szPLUPreFix.Length > 0 Then

            objNewPlu.PLUPrefix = szPLUPreFix

            ' The PLU prefix is added without a duplicate check, outside any modifier prefix:
            ' "Half" on "Large Cola" gives "Half Large Cola". Empty descriptions also receive it.
            szTempDescription = szPLUPreFix & " " & szTempDescription
            szTempKPDescription = szPLUPreFix & " " & szTempKPDescription
            szTempReceiptDescription = szPLUPreFix & " " & szTempReceiptDescription
        End If

        ' Plu suffix 
        If szPLUSuffix IsNot Nothing AndAlso _
            szPLUSuffix.Length > 0 Then

            objNewPlu.PLUSuffix = szPLUSuffix

            ' The PLU suffix is likewise added without a check, after any modifier suffix.
            szTempDescription = String.Concat(szTempDescription, " ", szPLUSuffix)
            szTempKPDescription = String.Concat(szTempKPDescription, " ", szPLUSuffix)
            szTempReceiptDescription = String.Concat(szTempReceiptDescription, " ", szPLUSuffix)
        End If

        ' DRS details are only stored when the record exists and has a positive rate. The item
        ' takes the record's Offset, not the PLU's DRSValue.
        If objPluRec.DRSValue > 0 Then
            Dim objDRSRec As cDRSValuesRec = (New cDRSValues).FindCache(objPluRec.DRSValue)
            If Not objDRSRec Is Nothing Then
                If objDRSRec.Rate > 0 Then
                    objNewPlu.DRSValue = objDRSRec.Offset
                    objNewPlu.DRSRate = objDRSRec.Rate
                End If
            End If
        End If

        ' Refund negation happens before quantity, stock, value, weight and covers are written to
        ' the item, so every later use (KP quantities, bonus points, totals) sees negative
        ' figures. A back to stock refund of 2 items with a stock factor of 0.5 gives a stock
        ' quantity of -1. A no stock refund leaves the stock quantity at zero so stock is not
        ' touched.
        Select Case RefundFlags.RefundType
            ' Do stuff depending on whether the item is refunded or not
            Case cTransItem.eRefundType.eNotRefunded
                ' not refunded
                dStockQuantity = iQty * objNewPlu.StockModifier
                objNewPlu.RefundReason = 0
            Case cTransItem.eRefundType.eRefundBackToStock
                iQty = iQty * -1
                dTotalValue = dTotalValue * -1
                dStockQuantity = iQty * objNewPlu.StockModifier
                dPluWeight = dPluWeight * -1
                objNewPlu.RefundReason = RefundFlags.m_lSelectedReason
                dCovers = (dCovers * -1)
            Case cTransItem.eRefundType.eRefundNoStock
                iQty = iQty * -1
                dTotalValue = dTotalValue * -1
                dPluWeight = dPluWeight * -1
                ' It's refunded, then we don't add back to stock
                objNewPlu.RefundReason = RefundFlags.m_lSelectedReason
                dCovers = (dCovers * -1)
        End Select


        ' Credit CardPlu 
        objNewPlu.CreditType = objPluRec.m_eCreditPluType

        Select Case objNewPlu.CreditType
            Case cTransItem.eCreditType.ePelviVioGiftCard
                ' Pelvivio queries this card before sending the purchase to the POS
                objNewPlu.CardNoUsed = szCardNoUsed
                objNewPlu.CardTypeUsed = cTransItem.eCardType.ePelviVioGiftCard

            Case cTransItem.eCreditType.ePosLinkCashless
                ' Pelvivio queries this card before sending the purchase to the POS
                ' CardType set to Cashless card
                objNewPlu.CardNoUsed = szCardNoUsed
                objNewPlu.CardTypeUsed = cTransItem.eCardType.ePosLinkCashless

            Case cTransItem.eCreditType.eNewPelviVioLoyaltyCard
                objNewPlu.CardNoUsed = szCardNoUsed
                objNewPlu.CardTypeUsed = cTransItem.eCardType.ePelviVioLoyalty

            Case cTransItem.eCreditType.eNewGivexCard
                objNewPlu.CardNoUsed = szCardNoUsed
                ' Givex cards show the masked card number as the alternative description, which
                ' further down also turns on SizeDescriptionOnJournal.
                szAltDescription = MaskCard(szCardNoUsed)
                objNewPlu.CardTypeUsed = cTransItem.eCardType.eGivex

            Case cTransItem.eCreditType.eCreditGivexCard
                objNewPlu.CardNoUsed = szCardNoUsed
                szAltDescription = MaskCard(szCardNoUsed)
                objNewPlu.CardTypeUsed = cTransItem.eCardType.eGivex

            Case cTransItem.eCreditType.eToggleGiftCard
                objNewPlu.CardNoUsed = szCardNoUsed
                objNewPlu.CardTypeUsed = cTransItem.eCardType.eToggleGiftCard

            Case cTransItem.eCreditType.eDidixGiftCard
                objNewPlu.CardNoUsed = szCardNoUsed
                objNewPlu.CardTypeUsed = cTransItem.eCardType.eDidixGiftCard

            Case cTransItem.eCreditType.ePelviVioLoyaltyTopUp
                objNewPlu.CardNoUsed = szCardNoUsed
                objNewPlu.CardTypeUsed = cTransItem.eCardType.ePelviVioLoyalty
            ' Renew loyalty and no-credit PLUs keep the card number without a card type. Credit
            ' types not listed here store no card number.
            Case cTransItem.eCreditType.eRenewLoyaltyCard
                objNewPlu.CardNoUsed = szCardNoUsed
            Case cTransItem.eCreditType.eNONE
                objNewPlu.CardNoUsed = szCardNoUsed
        End Select

        objNewPlu.QSRItemType = objPluRec.QSRItemType

        objNewPlu.AddSource = eSource
        objNewPlu.PreSalesDetID = lPreSalesDetID
        objNewPlu.RoomDescription = szGuestName
        objNewPlu.StringData1 = szStringData1
        objNewPlu.CardExpireDate = dtCardExpireDate
        objNewPlu.CardIssuedDate = dtCardIssuedDate
        objNewPlu.CardEnabled = bCardEnabled

        ' Covers
        objNewPlu.CoversFactor = dCovers
        objNewPlu.ConsolidateCondimentItemsOnReceipt = objPluRec.PrinterControlFlags.ConsolidateCondimentItemsOnReceipt
        objNewPlu.ExtraReceiptNeeded = objPluRec.PrinterControlFlags.ExtraReceiptWithSignature
        objNewPlu.PrintRececiptDescUnderDesc = objPluRec.PrinterControlFlags.PrintReceiptDescriptionUnderDescription
        objNewPlu.CompulsoryReceipt = objPluRec.PrinterControlFlags.CompulsoryReceipt
        objNewPlu.DontShowOnReceiptIfZeroValue = objPluRec.PrinterControlFlags.DontShowOnReceiptIfZeroValue
        objNewPlu.SchemeNoUsed = lSchemeNoUsed

        ' Now set up what kind of data they have added
        objNewPlu.LineType = cTransItem.eLineTypes.ePLU

        objNewPlu.Offset = objPluRec.m_lPluNo
        objNewPlu.TaxNo = objPluRec.TaxCode

        'Auto 3k.17 - To allow Set Menu option on items sold as condiments
        objNewPlu.SetMenuDeductionValueForCondiment = dSetMenuDeductionValForCondiment

        objNewPlu.TotalValue = dTotalValue

        ' Ad-hoc condiment tagging 
        objNewPlu.AdHocCondiment = bAdHocCondiment

        '2k.22
        objNewPlu.PriceWasOverride = bPriceWasOverride
        objNewPlu.ClerkManagerOverride = lClerkManagerOverride

        objNewPlu.HasCondiments = bThisMainPluHasCondiments
        objNewPlu.AllowErrorCorrect = bCanBeErrorCorrected

        ' CANOT BE SPLIT OVER A TRANSACTION !
        objNewPlu.RefundType = RefundFlags.RefundType

        ' Signed: negative for a back to stock refund, zero for a no stock refund.
        objNewPlu.StockQuantity = dStockQuantity


        ' 2k.21 to get the linked button sold
        objNewPlu.LinkedPluModGUID = szLinkedPluModGUID

        ' Our new code
        objNewPlu.CountDownGroup = cPLUCountDownGroupsDet.FindGroupForPLU(objPluRec.m_lPluNo)

        objNewPlu.Description = szTempDescription
        objNewPlu.SecondaryDesc = szSecondaryDescription

        objNewPlu.ReceiptDescription = szTempReceiptDescription
        objNewPlu.KPDescription = szTempKPDescription

        ' The KP and KV send quantities start at the full signed quantity.
        objNewPlu.Quantity = iQty
        objNewPlu.KPSendQty = iQty
        objNewPlu.KVSendQty = iQty

        objNewPlu.QtyMultiplyer = iQtyMultiplyer
        objNewPlu.CondimentsGrouped = bCondimentsGrouped ' CONDIMENT_GRP 1.1072

        objNewPlu.TaxCode = objPluRec.TaxCode

        objNewPlu.ChargeMinutes = CInt(objPluRec.ChargeMinutes) 'CHARGE_MINS 1.1126

        ' Write the PLU's play link group to the item
        objNewPlu.PlayLinkGroup = objPluRec.PlayLinkGroup

        'Auto 2.54 - Item on comsole orders
        objNewPlu.CookingTimeMins = objPluRec.CookingTimeMins

        ' Dynamic PLU pricing - Condiment pricing based on quantity of items
        objNewPlu.CondimentValue = dCondimentValue

        ' With bIgnoreChargeMins the passed value is kept for a timed item. Otherwise its value is
        ' zeroed here, while ItemPrice below is still derived from the signed total.
        If Not bIgnoreChargeMins AndAlso objNewPlu.ChargeMinutes > 0 Then
            objNewPlu.TotalValue = 0 ' Price will calculated during payTotal
        End If

        ' When quantity is non-zero, the unit price comes from the signed total rather than the
        ' passed price. A total of 7.50 for 3 gives 2.50, and a refund negates both so the price
        ' stays positive. With a zero quantity the passed dPluPrice is kept.
        If iQty <> 0 Then dPluPrice = dTotalValue / iQty
        objNewPlu.ItemPrice = dPluPrice


        objNewPlu.ManualMessage = objPluRec.m_bManualMessage

        ' Add the interval details so we can see where this item will go
        ' SAVE money, but checking if we need to KP the item or not
        objNewPlu.IntervalNumber = IntervalFlags.Interval
        objNewPlu.IntervalBillNumber = IntervalFlags.BillNo


        objNewPlu.UpSoldFromPLU = lUpSoldFromPLUNo

        objNewPlu.PluWeight = dPluWeight

        objNewPlu.AltDescription = szAltDescription

        ' ensure that currency is on all items (generally for the local currency)
        ' This may cause too much information on the customer receipt, should be 
        ' controlled by Global Flags (options) for a specific customer need.

        ' We only add the currency symbol if requested by an option!
        If Not cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) Then
            objNewPlu.CurrencySymbol = szCurrSymbol
        End If


        objNewPlu.ManualWeightEntry = bManualWeightEntry

        ' Sizes are only mandatory when there is an alternative description
        ' as that indicates a differing PLU offset was found for the 
        ' selected size/price
        If objNewPlu.AltDescription.Length > 0 Then
            objNewPlu.SizeDescriptionOnJournal = True
        End If

        ' Set the seating area, unless the passed value is specific:
        ' Overrides the current seating area
        ' Specifies a particular ECR's default seating area
        ' otherwise use the current seating area specified in the transaction 
        If iSeatingArea > 0 Then
            ' Seating area precedence: the passed area, then the transaction's area, then the ECR
            ' default.
            objNewPlu.SeatingArea = iSeatingArea
        Else
            If Me.SeatingArea > 0 Then
                objNewPlu.SeatingArea = SeatingArea
            Else
                objNewPlu.SeatingArea = objThisEcr.DefaultSeatArea
            End If
        End If

        ' via the key it was sold from but nothing to do with the PLU pg no
        ' it is to determine a soft control from what key the plu came from
        objNewPlu.SoldFrom_KeyboardNo = lSoldFromKeyboardNo
        objNewPlu.SoldFrom_KeyboardPageNo = iSoldFromKeyboardPageNo  'KEYBOARD_PAGES 1.1128

        objNewPlu.SoldFrom_GroupsKeyboard = bSoldFromGroupsKeyboard
        objNewPlu.SoldFrom_QuickServiceKeyboardNo = lSoldFromQuickServiceKeyboardNo

        ' Set the number of tickets to print
        objNewPlu.TicketsToPrint = objPluRec.m_iTicketsToPrint

        ' Set Pricelevel as we add it
        If lPriceLevel > 0 Then
            ' A passed price level above zero wins over the transaction's current level.
            objNewPlu.PriceLevel = lPriceLevel
        Else
            objNewPlu.PriceLevel = PriceLevel
        End If

        ' If MainPlu IS NOT NOTHING, then back all items up to the LastPluSold.
        If Not objMainPlu Is Nothing Then
            objLastPluSold = objMainPlu.MainPlu
        End If

        objNewPlu.SalesGroup = objPluRec.m_iSalesGroup

        objNewPlu.SeatNo = CurrentSeatNo

        '' Set the new items main plu to be the last one (plu) added
        objNewPlu.MainPlu = objMainPlu

        ' this basically mean to add the Item, not fiddle about it !
        objNewPlu.AddToSubTotal = True
        ' ie: if the was 0 AND it was a condiment...should be True
        '  and if the PLU had a value...it should be False ???



        If Not objMainPlu Is Nothing Then
            objNewPlu.CondimentListPositionUsed = objMainPlu.NewCondiments.ListPos
        End If


        Dim objLastPluSold2 As cTransItem = Nothing
        ' A passed print group equal to the PLU's own group is treated as none, so the item is not
        ' flagged PrintGroupModified further down.
        If lUsePrintGroup > 0L AndAlso objPluRec.m_iPrinterGroup = lUsePrintGroup Then
            lUsePrintGroup = 0
        End If

        If lUsePrintGroup > 0 Then
            ' Use Printer Group passed in
            '***********************PRINTER_GROUP 1.1045
            objNewPlu.PrinterGroup = CInt(lUsePrintGroup)

        Else
            '***********************PRINTER_GROUP 1.1045
            objNewPlu.PrinterGroup = objPluRec.m_iPrinterGroup
        End If
        ' The last PLU's printer group overrides both the passed group and the PLU's own one. When
        ' no last PLU is found, the earlier choice stands.
        If objPluRec.m_bUseLastPluPrintGroupAndKP Then 'MARKER 1.1126
            objLastPluSold2 = LastPluSold(False, szAfterKey)
            If Not objLastPluSold2 Is Nothing Then
                '***********************PRINTER_GROUP 1.1045
                objNewPlu.PrinterGroup = objLastPluSold2.PrinterGroup
            End If
        End If


        Dim bSendKP As Boolean = True

        ' Wastage is tested after refunds, so a wastage refund follows bWastageGotoKP.
        If RefundFlags.RefundType <> cTransItem.eRefundType.eNotRefunded Then
            bSendKP = bRefundsGotoKP
        End If

        If WastageFlags.IsWastage Then
            bSendKP = bWastageGotoKP
        End If

        ' When nothing goes to KP, the KP and KV routing is not set here. Condiments below still
        ' copy their main item's routing regardless.
        If bSendKP Then
            ' Set the various KP switches.
            Dim bKPRecCopied As Boolean = False
            If objPluRec.m_bUseLastPluPrintGroupAndKP Then
                ' Copying from the last PLU sold replaces the printer group and interval logic
                ' below. If it returns False, including when there is no last PLU, the normal
                ' rules apply.
                If SetKPKVProperties(objLastPluSold2, objNewPlu) = True Then
                    bKPRecCopied = True
                End If
            End If

            If bKPRecCopied = False Then
                ' Init the KP Fridge..THEN overwrite IF there is an INTERVAL
                ' Now check the PrinterGroupOveride, knowing that would set toggletype too !
                Dim objPrinterGroup As cPrintGroupRec = Nothing
                If objNewPlu.PrinterGroup > 0 Then
                    objPrinterGroup = (New cPrintGroup).FindCache(objNewPlu.PrinterGroup)
                End If

                ' An active interval redirect replaces both the PLU and the printer group KP
                ' settings for all 16 fridges. The printer group override only applies without a
                ' redirect.
                If IntervalFlags.KPRedirect AndAlso IntervalFlags.Interval > 0 Then

                    For iFridgeNo As Integer = 1 To 16
                        objNewPlu.LastSentKPQty(iFridgeNo) = 0
                        objNewPlu.NeedToSendToKP(iFridgeNo) = (IntervalFlags.SendToKP(iFridgeNo))
                    Next

                Else

                    For iFridgeNo As Integer = 1 To 16
                        objNewPlu.LastSentKPQty(iFridgeNo) = 0
                        objNewPlu.NeedToSendToKP(iFridgeNo) = objPluRec.SendToKP(CByte(iFridgeNo))

                        ' The Printer Group can override the KP setting
                        If Not objPrinterGroup Is Nothing AndAlso objPrinterGroup.OverridePLUKPSetting = True Then
                            objNewPlu.NeedToSendToKP(iFridgeNo) = objPrinterGroup.SendToKP(CByte(iFridgeNo))
                        End If
                    Next

                End If
                'OLDKPORDER 1.09
                ' Now check the PrinterGroupOveride, knowing that would set toggletype too !
                If IntervalFlags.KVRedirect AndAlso IntervalFlags.Interval > 0 Then

                    ' Same precedence as the KP loops above, applied to the KV flags.
                    For iFridgeNo As Integer = 1 To 16
                        objNewPlu.LastSentKVQty(iFridgeNo) = 0
                        objNewPlu.NeedToSendToKV(iFridgeNo) = IntervalFlags.SendToKV(iFridgeNo)
                    Next
                Else

                    For iFridgeNo As Integer = 1 To 16
                        objNewPlu.LastSentKVQty(iFridgeNo) = 0
                        objNewPlu.NeedToSendToKV(iFridgeNo) = objPluRec.SendToKV(CByte(iFridgeNo))

                        ' The Printer Group can override the KV setting
                        If Not objPrinterGroup Is Nothing AndAlso objPrinterGroup.OverridePLUKVSetting = True Then
                            objNewPlu.NeedToSendToKV(iFridgeNo) = objPrinterGroup.SendToKV(CByte(iFridgeNo))
                        End If
                    Next

                End If
                ' End of OLDKPORDER 1.09


            End If

        End If

        objNewPlu.ClerkSoldItem = GetClerkSoldItem(objClerk)
        ' Only the first item sold by a clerk sets FirstClerkSoldItem. A missing clerk gives 0,
        ' which leaves it unset.
        If FirstClerkSoldItem < 1 Then
            FirstClerkSoldItem = objNewPlu.ClerkSoldItem
        End If

        objNewPlu.LineSalesMode = GetLineSalesMode(objClerk)
        objNewPlu.LineSalesType = GetLineSalesType()
        objNewPlu.NoLoyaltyPointsOnItem = objPluRec.m_bNoLoyaltyPointsOnItem

        Dim objSalesGroups As New cSalesGroups
        Dim objMajorGroups As New cMajorGroups

        Dim objSalesGroupRec As cSalesGroupRec = Nothing
        Dim objMajorGroupRec As cMajorGroupRec = Nothing

        ' The sales group, then the major group, can only switch loyalty points off, never back
        ' on. MajorGroup is only assigned here when the PLU has a sales group.
        If objPluRec.m_iSalesGroup > 0 Then
            objSalesGroupRec = objSalesGroups.FindCache(objPluRec.m_iSalesGroup)

            If Not objSalesGroupRec Is Nothing Then

                '3k.17 Sales Group
                If Not objNewPlu.NoLoyaltyPointsOnItem Then
                    objNewPlu.NoLoyaltyPointsOnItem = objSalesGroupRec.m_bNoLoyaltyPointsOnItem
                End If

                objNewPlu.MajorGroup = objSalesGroupRec.m_iMajorGroup
            Else
                objNewPlu.MajorGroup = 0
            End If
        End If


        ' The major group lookup uses the value just taken from the sales group record.
        If objNewPlu.MajorGroup > 0 Then
            objMajorGroupRec = objMajorGroups.FindCache(objNewPlu.MajorGroup)


            If Not objMajorGroupRec Is Nothing Then

                '3k.17 Sales Group
                If Not objNewPlu.NoLoyaltyPointsOnItem Then
                    objNewPlu.NoLoyaltyPointsOnItem = objMajorGroupRec.m_bNoLoyaltyPointsOnItem
                End If

                objNewPlu.PrimaryGroup = objMajorGroupRec.m_lPrimaryGroup
            Else
                objNewPlu.PrimaryGroup = 0
            End If
        End If

        ' if the main plu is something and therefore the condiments are not null,
        ' the set the iParentplukey , so the items sold can be set as condimnets to the parentplukey

        If Not objMainPlu Is Nothing Then
            objNewPlu.ParentLineKey = objMainPlu.LineKey

            objNewPlu.SoldAsCondiment = True

            objNewPlu.FontColour = Color.Gray.ToArgb

            ' and all the codes from this plu , should be the .Parent plu ....

            If Not objPluRec.PrinterControlFlags.IfCondimentUseOwnKP Then

                ' Unless the condiment PLU is flagged to use its own KP, it takes the main item's
                ' printer group and KP/KV flags. This overwrites all routing set above, including
                ' interval redirects and the bSendKP decision.
                objNewPlu.PrinterGroup = objMainPlu.PrinterGroup
                'OLDKPORDER 1.09

                For iKPNo As Integer = 1 To 16
                    objNewPlu.LastSentKPQty(iKPNo) = 0
                    objNewPlu.NeedToSendToKP(iKPNo) = (objMainPlu.NeedToSendToKP(iKPNo))
                Next

                For iKVNo As Integer = 1 To 16
                    objNewPlu.LastSentKVQty(iKVNo) = 0
                    objNewPlu.NeedToSendToKV(iKVNo) = (objMainPlu.NeedToSendToKV(iKVNo))
                Next

                ' End of OLDKPORDER 1.09
            End If

        End If

        ' At this point we shall check and override the compulsory receipt flag in order to print the receipt.
        If Not objNewPlu.CompulsoryReceipt Then
            ' This runs after condiment inheritance, so the receipt is forced on the final
            ' routing. Any one of the 16 KP flags being set is enough.
            If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AlwaysPrintReceiptIfKPItem) Then
                For iKPNo As Integer = 1 To 16
                    If objNewPlu.NeedToSendToKP(iKPNo) = True Then
                        objNewPlu.CompulsoryReceipt = True
                        Exit For
                    End If
                Next
            End If
        End If

        If Not objNewPlu.NoLoyaltyPointsOnItem AndAlso objPluRec.BonusPoints > 0 Then
            ' Points scale with signed quantity: 2 items at 10 bonus points give 20, and a refund
            ' of 2 gives -20.
            objNewPlu.LoyaltyBonusPoints = (objNewPlu.Quantity * objPluRec.BonusPoints)
        End If

        ' Compulsory covers is set if any of the major group, the sales group or the PLU requires
        ' it. objPluRec cannot be Nothing here, as it was checked on entry.
        If Not objNewPlu.CompulsoryCovers AndAlso Not objMajorGroupRec Is Nothing Then
            objNewPlu.CompulsoryCovers = objMajorGroupRec.m_bCompulsoryCovers
        End If

        If Not objNewPlu.CompulsoryCovers AndAlso Not objSalesGroupRec Is Nothing Then
            objNewPlu.CompulsoryCovers = objSalesGroupRec.m_bCompulsoryCovers
        End If

        If Not objNewPlu.CompulsoryCovers AndAlso Not objPluRec Is Nothing Then
            objNewPlu.CompulsoryCovers = objPluRec.m_bCompulsoryCovers
        End If

        Dim iMajorGroup As Integer = objNewPlu.MajorGroup

        Dim bAddToRearDisplay As Boolean = True

        ' Only zero value items can be hidden from the rear display. A timed item is zero at this
        ' point unless charge minutes were ignored, so the flag also hides it.
        If objNewPlu.TotalValue = 0 AndAlso objPluRec.m_bDontShowOnRearDispIfZero Then
            bAddToRearDisplay = False
        End If

        Dim iTotalKeyQty As Integer = objNewPlu.Quantity
        Dim dStockQty As Double = objNewPlu.StockQuantity

        ' The item keeps its own Quantity and StockQuantity; only the amounts passed to the
        ' collection totals are zeroed.
        If objPluRec.m_bPluDoesNotEffectQty Then
            ' if does not affect qty set Itemqty to 0 for addition purposes
            iTotalKeyQty = 0
            dStockQty = 0
            objNewPlu.DoesNotEffectQty = True
        End If

        If szAfterKey Is Nothing Then szAfterKey = String.Empty

        ' Sales are pushed to the broadcast and CCTV before the item enters the collection and
        ' journal.
        PushSales(objSalesBroadcast, objCCTV, objNewPlu, 0, False, WastageFlags.IsWastage)

        If bAddToRearDisplay Then
            AddItemToCollection(iTotalKeyQty, dStockQty, objNewPlu.TotalValueIgnoreComps, objNewPlu, szAfterKey, _
                                True, True, objJournal, objRearForm, objRearDisplay)
        Else
            AddItemToCollection(iTotalKeyQty, dStockQty, objNewPlu.TotalValueIgnoreComps, objNewPlu, szAfterKey, _
                                True, True, objJournal, Nothing, Nothing)
        End If


        ' Wastage lines go into no basket, and the check below triggers no automatic adjustments
        ' for them.
        If Not WastageFlags.IsWastage Then AddToBasket(objNewPlu)

        ' Add the new item to the transaction

        If bCheckAdjustmentTrigger AndAlso Not WastageFlags.IsWastage Then
            ' This runs after AddToBasket; the matching in CheckAutoApplyAdjustents reads the
            ' item's AssignedBaskets.
            CheckAutoApplyAdjustents(szAppPath, objJournal, szCurrSymbol, objClerk, objThisEcr, objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, lClerkManagerOverride, bUnattended, lEcrLocation, objNewPlu)
        End If


        ' PluShift
        ' If u have sold a PLUshift item, the lets do it. 
        If PluShift > 0 AndAlso Not PluShiftStaysAfterItem Then
            ' A PLU shift lasts for one item unless PluShiftStaysAfterItem is set.
            PluShift = 0
            PluShiftFunctionNo = 0
        End If

        ' We set the print group modifed flag of the item to true to signify
        ' that the printer group was modified for the main plu (should also be
        ' for all condiments moved with the main plu like a comboitem.
        If Not objNewPlu Is Nothing AndAlso lUsePrintGroup > 0 Then
            ' lUsePrintGroup is only above zero here when it differed from the PLU's own group.
            objNewPlu.PrintGroupModified = True
        End If

        ' Only a main item that takes no condiments reverts the seating area and price level here.
        ' Condiments, and items expecting condiments, leave them in force.
        If objMainPlu Is Nothing AndAlso _
           Not bThisMainPluHasCondiments Then

            ' if it is a main plu i.e no mainplu reference set and the main plu  is not going to have condiments
            ' revert back to the original seat or price level

            ' Revert back the seating area for items that do not have condiments 
            ' Main et al
            ' It is presumed that revert backs on main plus are removed,
            '  as the seatingchange function only removes seating chanages up to
            '  1 key before the next main plu.
            ' Need to look for the condiments.

            ' Revert back the seating area for items that do not have condiments
            If Not m_objRevertBackSeatingArea Is Nothing Then
                ' Check if the revert back is still in force
                If m_objRevertBackSeatingArea.RevertBack Then
                    ' BackToOffset holds the seating area to restore.
                    Dim objSeatingAreaRecord As cSeatingAreasRec = (New cSeatingAreas).FindCache(m_objRevertBackSeatingArea.BackToOffset)
                    ChangeSeatingArea(objJournal, objSeatingAreaRecord, szCurrSymbol, objClerk, objThisEcr, _
                                      objSalesBroadcast, objCCTV, False, objRearForm, True)
                End If
            End If

            ' Revert back the price level
            If Not m_objRevertBackPriceLevel Is Nothing AndAlso m_objRevertBackPriceLevel.RevertBack Then
                ' BackToOffset holds the price level to restore.
                SetPriceLevel(objStatusBarBottom, False, CInt(m_objRevertBackPriceLevel.BackToOffset), BasePriceLevelIsTimed, objThisEcr, True)
            End If
        End If

        AddPlu = objNewPlu
    End Function


    ' Loop through the transaction items, and find and check auto apply adjustments
    Public Sub CheckAutoApplyAdjustents(ByVal szAppPath As String, ByRef objJournal As CustomControl.CustomJournal, _
                                        ByVal szCurrSymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, _
                                        ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, _
                                        ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, _
                                        ByVal lClerkManagerOverride As Long, ByVal bUnattended As Boolean, _
                                        ByVal lEcrLocationSoldAt As Long, ByVal objItem As cTransItem)


        'IF the item has basket assigned, find any auto apply adjustments using this basket.
        'If any adjustments match the item basket, then fire the adjustment.


        Dim bItemHasBasket As Boolean = False
        ' Fires each auto apply adjustment whose watched baskets include one of the item's
        ' baskets. With no item, every auto apply adjustment fires; an item with no baskets fires
        ' none.
        Dim objAdjustments As cAdjustments = New cAdjustments
        Dim objAdjHash As Hashtable = objAdjustments.GetCache
        Dim objAdjWatchTable As New cAdjustmentWatches
        ' Shared across all adjustments in this call, so an adjustment reached both directly and
        ' through a link fires only once.
        Dim objAdjustmentsChecked As New Hashtable
        Dim objAdjRec As cAdjustmentsItem
        Dim objAdjEnum As IDictionaryEnumerator
        Dim objAdjEntry As DictionaryEntry

        'If the adjustment has any basket assigned, then the item must have the same basket.
        'Firstly, populate the table with adjustments.
        If Not objAdjHash Is Nothing Then
            objAdjEnum = objAdjHash.GetEnumerator

            ' Hashtable enumeration order is not defined, so the order in which adjustments fire
            ' is not fixed.
            While objAdjEnum.MoveNext

                objAdjEntry = objAdjEnum.Current
                objAdjRec = objAdjEntry.Value

                'If trigger method is auto apply then proceed
                If Not objAdjRec Is Nothing AndAlso objAdjRec.m_ApplyMethod = cAdjustmentsItem.eAutoApplyMethod.eAutoApply Then
                    bItemHasBasket = False

                    If Not objItem Is Nothing Then

                        For intItemBasketCount As Integer = 0 To objItem.AssignedBaskets.Count - 1

                            If objAdjWatchTable.AdjustMentUsesBasket(objAdjRec.m_lAdjustMentNo, CInt(objItem.AssignedBaskets.Item(intItemBasketCount))) Then
                                bItemHasBasket = True
                                Exit For
                            End If

                        Next intItemBasketCount

                    Else
                        'IF the item is nothing, this adjustment can still be applied e.g. total pay
                        bItemHasBasket = True
                    End If

                    If bItemHasBasket = True Then

                        'Now that the basket on the item has been validated, fire the adjustment.
                        Dim objTempListOfAdjustmnetsToApply As ArrayList = GetAdjustmentsAndLinked(objAdjRec)

                        For Each objAdjItem As cAdjustmentsItem In objTempListOfAdjustmnetsToApply
                            If Not objAdjustmentsChecked.ContainsKey(objAdjItem.m_lAdjustMentNo) Then
                                objAdjustmentsChecked.Add(objAdjItem.m_lAdjustMentNo, Nothing)
                                CheckAdjustment(szAppPath, 0, objJournal, szCurrSymbol, objAdjItem, objClerk, objThisEcr, True, objRearForm,
                                                objRearDisplay, objSalesBroadcast, False, False, False, objCCTV, "", -1,
                                                0, String.Empty, 0, lClerkManagerOverride, bUnattended, _
                                               False, 0, lEcrLocationSoldAt, 0, 0, 0, 0, False)
                            End If
                        Next
                    End If
                End If
            End While

        End If

    End Sub

    ''' <summary>
    ''' Returns the adjustment followed by its chain of linked adjustments. The chain stops at a
    ''' link of 0, a repeated number, or a number missing from the cache. For example, 5 linking to
    ''' 7 linking back to 5 returns 5 then 7.
    ''' </summary>
    Private Function GetAdjustmentsAndLinked(ByVal objMainAdjustment As cAdjustmentsItem) As ArrayList

        Dim objAdjustmentsToReturn As New ArrayList 'Result
        Dim objAdjustmentsToCheckRecord As New Hashtable

        objAdjustmentsToReturn.Add(objMainAdjustment)
        If Not objAdjustmentsToCheckRecord.ContainsKey(objMainAdjustment.m_lAdjustMentNo) Then
            objAdjustmentsToCheckRecord.Add(objMainAdjustment.m_lAdjustMentNo, Nothing)
        End If

        Dim lLinkedAdjustment As Long = objMainAdjustment.m_lLinkedAdjustment

        Dim objLinkedAdjRec As cAdjustmentsItem
        Dim objAdjustments As New cAdjustments

        While lLinkedAdjustment > 0

            'Handle circular looping
            If objAdjustmentsToCheckRecord.ContainsKey(lLinkedAdjustment) Then
                Exit While
            Else
                objAdjustmentsToCheckRecord.Add(lLinkedAdjustment, Nothing)
            End If

            objLinkedAdjRec = objAdjustments.FindCache(lLinkedAdjustment)
            If Not objLinkedAdjRec Is Nothing Then
                objAdjustmentsToReturn.Add(objLinkedAdjRec)
                lLinkedAdjustment = objLinkedAdjRec.m_lLinkedAdjustment
            Else
                Exit While
            End If
        End While

        Return objAdjustmentsToReturn

    End Function

    Private ReadOnly Property GetLineSalesType() As cTransItem.eLineSaleType
        Get
            If WastageFlags.IsWastage Then
                Return cTransItem.eLineSaleType.eWasteage
            End If
            Return cTransItem.eLineSaleType.eNormal
        End Get
    End Property

    Public Function GetLineSalesMode(ByVal objCurrentClerk As cClerkRec) As cTransItem.eLineSalesMode
        Dim objClerk = objCurrentClerk
        ' Training takes precedence over engineer when a clerk is both; no clerk gives normal
        ' mode.
        If Not objClerk Is Nothing AndAlso objClerk.TrainingClerk Then
            Return cTransItem.eLineSalesMode.eTraining
        End If
        If Not objClerk Is Nothing AndAlso objClerk.EngineerClerk Then
            Return cTransItem.eLineSalesMode.eEngineer
        End If
        Return cTransItem.eLineSalesMode.eNormal
    End Function

    Public Function GetClerkSoldItem(ByVal objCurrentClerk As cClerkRec) As Long
        If Not objCurrentClerk Is Nothing Then
            Return objCurrentClerk.ClerkID
        End If
        Return 0
    End Function

    Public Property EFTLockECR() As Integer
        Get
            Return m_iEFTLockECR
        End Get
        Set(ByVal Value As Integer)
            m_iEFTLockECR = Value
        End Set
    End Property


    ''' <summary>
    ''' Reprices every live timed item in the transaction from the time elapsed since it was sold.
    ''' </summary>
    Public Sub CalcTimedPlus(ByVal objJournal As CustomControl.CustomJournal, ByVal objSalesBroadcast As cSalesBroadcast, _
                             ByVal objCCTVDevice As cCCTVDevice, ByRef objCurrentClerk As cClerkRec, _
                             ByVal objThisEcr As cECRRec)

        ' Add all allow charge amounts to collection
        Dim arlChargeMins As New ArrayList
        ' Timed items are gathered first, so the repricing loop below does not enumerate
        ' TransItems.Items while corrections are posted. Error corrected and non-PLU lines are
        ' skipped.
        If Not Me.TransItems Is Nothing AndAlso Not Me.TransItems.Items Is Nothing Then
            For Each objItem1 As cTransItem In Me.TransItems.Items
                If Not objItem1 Is Nothing AndAlso Not objItem1.ErrorCorrected AndAlso objItem1.LineType = cTransItem.eLineTypes.ePLU AndAlso objItem1.ChargeMinutes > 0 Then
                    arlChargeMins.Add(objItem1)
                End If
            Next
        End If

        ' Loop through these entries and find their timespan
        For Each objItem As cTransItem In arlChargeMins
            ' Elapsed time runs from when the item was sold to the local clock now.
            Dim tsTimespan As TimeSpan = Date.Now - objItem.DateTimeSold

            Dim decIncrementPrice As Decimal
            ' Always true here, because only items with ChargeMinutes above zero are collected.
            If objItem.ChargeMinutes <> 0 Then
                decIncrementPrice = CDec(objItem.ItemPrice / objItem.ChargeMinutes)
            Else
                decIncrementPrice = CDec(objItem.ItemPrice)
            End If

            Dim iCookingTimeMins As Integer = CInt(RoundUp(tsTimespan.TotalMinutes, 0))

            ' ChargeMinutes is the minimum billed time, so an item is never charged below its
            ' first block.
            If iCookingTimeMins < objItem.ChargeMinutes Then
                iCookingTimeMins = objItem.ChargeMinutes
            End If

            ' Example: an ItemPrice of 6.00 over 30 charge minutes is 0.20 a minute. After 45
            ' minutes the charge is 9.00. After 10 minutes it is raised to the 30 minute minimum
            ' and charges 6.00.
            Dim decNewPrice As Decimal = Math.Round(decIncrementPrice * iCookingTimeMins, 2)

            ' Items whose recalculated value already matches are left alone, so a repeat call with
            ' no change in price posts no corrections.
            If CDbl(decNewPrice) <> objItem.TotalValue Then
                ' The item is error corrected out at its old value before TotalValue changes, then
                ' added back at the new value. The reprice therefore shows as a reversal of the
                ' old amount and a sale of the new one. Swapping the order would reverse the new
                ' amount instead.
                SystemErrorCorrectItem(objCurrentClerk, objItem, True, objSalesBroadcast, objCCTVDevice, objThisEcr, objJournal)
                objItem.TotalValue = CDbl(decNewPrice)
                SystemErrorCorrectItem(objCurrentClerk, objItem, False, objSalesBroadcast, objCCTVDevice, objThisEcr, objJournal)

                If Not objJournal Is Nothing Then
                    objJournal.UpDateTotalValue(objItem.Key, objItem.TotalValue)
                End If
            End If
        Next
    End Sub

#End Region

End Class
