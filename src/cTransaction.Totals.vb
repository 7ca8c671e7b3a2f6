' Builds a cGetTotalsResult summary of money, counts and flags by walking transaction lines once
' and sorting each into running totals by its line type. GetTotalsByTransPOS sums every stored
' transaction block whose TransPos matches the argument. GetTotals either sums every stored block
' or only this object's own TransItems. All three loops apply the same per-line rules: lines
' marked ErrorCorrected are skipped entirely, tax records are summed for every kept line, and
' lines flagged AddToSubTotal feed the sale total and the amount to pay. Only GetTotals rounds its
' main money fields and applies the wastage override before returning.
Option Explicit On

Imports EposDatabase.cTransItem
Imports EposDatabase.cTransItem.eLineTypes
Imports EposDatabase.cTransItem.eLineSaleType
Imports System.Xml.Serialization
Imports System.Data.SqlServerCe
Imports System.Data.Common

Partial Public Class cTransaction
    

    ''' <summary>
    ''' Returns totals for the stored transaction blocks whose TransPos equals iTransPOS. Each call
    ''' starts from a fresh cGetTotalsResult, so results never carry over between calls. If nothing
    ''' matches, or the collection is missing, the result comes back with every field at its
    ''' starting value. No rounding and no wastage override are applied here, unlike GetTotals.
    ''' </summary>
    Public Function GetTotalsByTransPOS(iTransPOS As Integer) As cGetTotalsResult

        Dim oTransLine As cTransItem
        Dim oTaxRate As cTaxRatesRec
        Dim dAddTaxTotal As Decimal
        Dim dnonAddTaxTotal As Decimal

        Dim oTotalsResult As New cGetTotalsResult

        ' Both the collection and its Items list are checked before looping, so a missing
        ' collection gives an empty result rather than an exception.
        If Not m_collTransactions Is Nothing AndAlso Not m_collTransactions.Items Is Nothing Then

            For Each oTrans As cTransactionItems In m_collTransactions.Items

                ' Every block with this TransPos is added into the same result, so two blocks
                ' sharing one position give combined totals.
                If oTrans.TransPos = iTransPOS Then

                    For Each oTransLine In oTrans.Items.Items
                        If Not oTransLine Is Nothing Then
                            ' Error-corrected lines contribute nothing at all: no type totals, no
                            ' taxes, no subtotal and no clerk ID.
                            If Not oTransLine.ErrorCorrected Then

                                ' Each later line with a clerk above zero overwrites this, so the
                                ' closing clerk is the last non-zero clerk in line order. Lines
                                ' with clerk 0 leave the previous value in place.
                                If oTransLine.ClerkSoldItem > 0 Then
                                    oTotalsResult.m_lClerkIDClosed = oTransLine.ClerkSoldItem
                                End If

                                ' Line types not listed here add nothing type-specific, but they
                                ' still reach the tax sum and the AddToSubTotal step below.
                                Select Case oTransLine.LineType

                                    Case eLineTypes.eEFTCharityDonation

                                        oTotalsResult.m_dTotalCharityDonations += oTransLine.TotalValue

                                    Case eLineTypes.eAdjustment

                                        ' Each adjustment goes into exactly one of the
                                        ' service-charge or discount buckets, and always into the
                                        ' combined adjustment total on the next lines.
                                        If oTransLine.IsServiceCharge Then
                                            oTotalsResult.m_dTotalServiceCharge += oTransLine.TotalValue
                                        Else
                                            oTotalsResult.m_dTotalDiscountsExServiceCharge += oTransLine.TotalValue
                                        End If
                                        oTotalsResult.m_dAdjustmentTotal += oTransLine.TotalValue
                                        ' The subtraction here undoes the adjustment in the
                                        ' no-adjustments total. For example, a -2.00 discount that
                                        ' is also AddToSubTotal adds -2.00 below and subtracts
                                        ' -2.00 here, so m_dTotalToPayNoAdjustments is unchanged
                                        ' while m_dTotalToPay drops by 2.00. The order of the two
                                        ' steps does not affect the result.
                                        oTotalsResult.m_dTotalToPayNoAdjustments -= oTransLine.TotalValue

                                    Case eLineTypes.ePlusTax

                                        oTotalsResult.m_dPlusTax += oTransLine.TotalValue

                                    Case eLineTypes.eDRSPaidOut

                                        ' A zero-value DRS paid-out line is ignored, so
                                        ' m_bHasDRSPaidOut is set only when money actually moves.
                                        If oTransLine.TotalValue <> 0 Then
                                            oTotalsResult.m_dDrsPaidOut += oTransLine.TotalValue
                                            oTotalsResult.m_bHasDRSPaidOut = True
                                        End If

                                    Case eLineTypes.eEFTCashBack

                                        oTotalsResult.m_dTotalCashBack += oTransLine.TotalValue

                                    Case eLineTypes.eEFTGratuity

                                        oTotalsResult.m_dTotalEFTGratuity += oTransLine.TotalValue

                                    Case eLineTypes.eTaxValueLine

                                        oTotalsResult.m_dTaxValueLine += oTransLine.TotalValue

                                    Case eLineTypes.eLedgerSettleMent

                                        oTotalsResult.m_bHasLedgerSettlement = True

                                    Case eLineTypes.eDepositReceived

                                        oTotalsResult.m_bHasDepositRecieved = True
                                        oTotalsResult.m_dDepositRecievedValue += oTransLine.TotalValue

                                    Case eLineTypes.ePLU

                                        ' PLU quantities are counted here whether or not the line
                                        ' is AddToSubTotal. m_lSubTotalItemsCount below counts
                                        ' only subtotal lines.
                                        oTotalsResult.m_lPluCount += oTransLine.Quantity

                                        ' A PLU can also be a deposit or ledger item through its
                                        ' credit type. Its value then goes into the deposit total
                                        ' here, and it may also reach the sale total through
                                        ' AddToSubTotal.
                                        Select Case oTransLine.CreditType
                                            Case cTransItem.eCreditType.eDepositRecieved
                                                oTotalsResult.m_bHasDepositRecieved = True
                                                oTotalsResult.m_dDepositRecievedValue += oTransLine.TotalValue
                                            Case cTransItem.eCreditType.eLedgerSettleMent
                                                oTotalsResult.m_bHasLedgerSettlement = True
                                        End Select
                                            
                                    Case eLineTypes.ePaidIn

                                        ' Paid-in, paid-out, no-sale and void lines all write the
                                        ' same sales-type field, so the last such line in order
                                        ' decides it. The reason code is likewise the last paid-in
                                        ' or paid-out line's.
                                        oTotalsResult.m_lPaidInOutReasonCode = oTransLine.PaidOutReason
                                        oTotalsResult.m_eTransactionSalestype = eLineSaleType.ePaidIn
                                        oTotalsResult.m_bHasPaidIn = True

                                    Case eLineTypes.ePaidOut

                                        oTotalsResult.m_lPaidInOutReasonCode = oTransLine.PaidOutReason
                                        oTotalsResult.m_eTransactionSalestype = eLineSaleType.ePaidOut
                                        oTotalsResult.m_bHasPaidOut = True

                                    Case eLineTypes.eCovers

                                        oTotalsResult.m_lCovers += oTransLine.Quantity

                                    Case eLineTypes.eNoSale

                                        oTotalsResult.m_eTransactionSalestype = eLineSaleType.eNoSale

                                    Case eLineTypes.eVoidTransaction

                                        oTotalsResult.m_eTransactionSalestype = eLineSaleType.eVoidTransaction

                                    Case eLineTypes.eMedia

                                        ' The first media line with a non-zero Offset becomes the
                                        ' main media. A media line with Offset 0 leaves the field
                                        ' at 0, so the next media line can still claim it.
                                        If oTotalsResult.m_lMainMedia = 0 Then
                                            oTotalsResult.m_lMainMedia = oTransLine.Offset
                                        End If

                                        ' AllMediaString is a comma-terminated list such as
                                        ' "3,7,". Adding a leading comma lets every entry be
                                        ' matched as ",n,". For example, ",3,7," contains ",7,",
                                        ' so 7 is not added again, and ",13," would not be
                                        ' mistaken for ",3,".
                                        If Not ("," & oTotalsResult.AllMediaString).Contains("," & oTransLine.Offset & ",") Then
                                            oTotalsResult.AllMediaString += oTransLine.Offset & ","
                                        End If

                                        ' Payments reduce the amount still to pay. For example, a
                                        ' 10.00 sale line and a 12.00 media line give
                                        ' m_dTotalTakings 12.00 and m_dTotalToPay -2.00.
                                        oTotalsResult.m_dTotalTakings += oTransLine.MediaBaseValue
                                        oTotalsResult.m_dTotalToPay -= oTransLine.MediaBaseValue
                                        oTotalsResult.m_dTotalToPayNoAdjustments -= oTransLine.MediaBaseValue

                                        ' A room entry is added for every qualifying media line,
                                        ' with no check for repeats. Two payments to the same room
                                        ' give two entries.
                                        If oTransLine.RoomsExtraPrinter > 0 AndAlso oTransLine.CardTypeUsed = cTransItem.eCardType.eRooms Then
                                            Dim oTmp As New cGetTotalsResult.cRoomsUsed
                                            oTmp.m_iRoomExtraPrinter = oTransLine.RoomsExtraPrinter
                                            oTmp.m_szRoomNo = oTransLine.RoomNo
                                            oTotalsResult.m_arrRoomsUsed.Add(oTmp)
                                        End If

                                        ' For deposit media, the posted deposit comes from
                                        ' LastTopUpValue rather than the line's media value.
                                        If oTransLine.CreditType = cTransItem.eCreditType.eDepositRecieved Then
                                            oTotalsResult.m_dDepositPostedValue += oTransLine.LastTopUpValue
                                        End If

                                    Case eLineTypes.eChangeLine

                                        ' The change media keeps the first non-zero Offset.
                                        ' m_dChange, by contrast, is overwritten by each change
                                        ' line, so it holds the last change line's value, not a
                                        ' sum.
                                        If oTotalsResult.m_lChangeMedia = 0 Then
                                            oTotalsResult.m_lChangeMedia = oTransLine.Offset
                                        End If

                                        oTotalsResult.m_dChange = oTransLine.MediaBaseValue


                                End Select

                                ' Tax records are summed for every kept line, whatever its type
                                ' and whether or not it is AddToSubTotal.
                                If Not oTransLine.Taxes Is Nothing Then
                                    For Each oTaxRate In oTransLine.Taxes.Items
                                        oTotalsResult.m_dTotalAddOnTax += oTaxRate.m_dTotalAddOnTax
                                        oTotalsResult.m_dTotalNonAddOnTax += oTaxRate.m_dTotalNonAddOnTax
                                    Next
                                End If

                                ' Only AddToSubTotal lines set the opening clerk and ECR and feed
                                ' the sale, to-pay and item-count totals.
                                If oTransLine.AddToSubTotal Then

                                    ' The opening clerk is the first subtotal line's clerk. If
                                    ' that clerk is 0, the next subtotal line's clerk is taken
                                    ' instead. The ECR below follows the same rule.
                                    If oTotalsResult.m_lClerkIDOpened = 0 Then
                                        oTotalsResult.m_lClerkIDOpened = oTransLine.ClerkSoldItem
                                    End If

                                    If oTotalsResult.m_iEcrOpened = 0 Then
                                        oTotalsResult.m_iEcrOpened = oTransLine.EcrSoldItem
                                    End If

                                    ' m_dSaleTotal only grows with subtotal lines, while
                                    ' m_dTotalToPay also falls with media lines, so the two differ
                                    ' by the amount already tendered.
                                    oTotalsResult.m_dSaleTotal += oTransLine.TotalValue
                                    oTotalsResult.m_dTotalToPay += oTransLine.TotalValue
                                    oTotalsResult.m_dTotalToPayNoAdjustments += oTransLine.TotalValue
                                    oTotalsResult.m_lSubTotalItemsCount += oTransLine.Quantity

                                End If

                            End If
                        End If
                    Next

                End If

            Next


        End If


        ' Returned unrounded. Callers comparing m_dTotalToPay with zero get the raw Decimal sum.
        Return oTotalsResult

    End Function

    ''' <summary>
    ''' Returns totals either across every stored transaction block (bAllTransactions True) or for
    ''' this object's own TransItems only (False). Both paths share the same per-line rules as
    ''' GetTotalsByTransPOS, then round seven money fields to six decimals and set the sales type to
    ''' wastage when WastageFlags says so.
    ''' </summary>
    Public Function GetTotals(bAllTransactions As Boolean) As cGetTotalsResult

        Dim oTransLine As cTransItem
        Dim oTaxRate As cTaxRatesRec
        Dim dAddTaxTotal As Decimal
        Dim dnonAddTaxTotal As Decimal

        Dim oTotalsResult As New cGetTotalsResult

        ' The True path filters by nothing. Every block in m_collTransactions is summed, whatever
        ' its TransPos.
        If bAllTransactions Then

            If Not m_collTransactions Is Nothing AndAlso Not m_collTransactions.Items Is Nothing Then

                For Each oTrans As cTransactionItems In m_collTransactions.Items

                    For Each oTransLine In oTrans.Items.Items
                        If Not oTransLine Is Nothing Then
                            If Not oTransLine.ErrorCorrected Then

                                If oTransLine.ClerkSoldItem > 0 Then
                                    oTotalsResult.m_lClerkIDClosed = oTransLine.ClerkSoldItem
                                End If

                                ' These cases match those in GetTotalsByTransPOS one for one. A
                                ' change to how a line type is totalled needs making in all three
                                ' loops to keep the results consistent.
                                Select Case oTransLine.LineType

                                    Case eLineTypes.eEFTCharityDonation

                                        oTotalsResult.m_dTotalCharityDonations += oTransLine.TotalValue

                                    Case eLineTypes.eAdjustment

                                        If oTransLine.IsServiceCharge Then
                                            oTotalsResult.m_dTotalServiceCharge += oTransLine.TotalValue
                                        Else
                                            oTotalsResult.m_dTotalDiscountsExServiceCharge += oTransLine.TotalValue
                                        End If
                                        oTotalsResult.m_dAdjustmentTotal += oTransLine.TotalValue
                                        oTotalsResult.m_dTotalToPayNoAdjustments -= oTransLine.TotalValue

                                    Case eLineTypes.ePlusTax

                                        oTotalsResult.m_dPlusTax += oTransLine.TotalValue

                                    Case eLineTypes.eDRSPaidOut

                                        ' As above, zero-value DRS paid-out lines neither add
                                        ' value nor set the flag.
                                        If oTransLine.TotalValue <> 0 Then
                                            oTotalsResult.m_dDrsPaidOut += oTransLine.TotalValue
                                            oTotalsResult.m_bHasDRSPaidOut = True
                                        End If

                                    Case eLineTypes.eEFTCashBack

                                        oTotalsResult.m_dTotalCashBack += oTransLine.TotalValue

                                    Case eLineTypes.eEFTGratuity

                                        oTotalsResult.m_dTotalEFTGratuity += oTransLine.TotalValue

                                    Case eLineTypes.eTaxValueLine

                                        oTotalsResult.m_dTaxValueLine += oTransLine.TotalValue

                                    Case eLineTypes.eLedgerSettleMent

                                        oTotalsResult.m_bHasLedgerSettlement = True

                                    Case eLineTypes.eDepositReceived

                                        oTotalsResult.m_bHasDepositRecieved = True
                                        oTotalsResult.m_dDepositRecievedValue += oTransLine.TotalValue

                                    Case eLineTypes.ePLU

                                        oTotalsResult.m_lPluCount += oTransLine.Quantity

                                        Select Case oTransLine.CreditType
                                            Case cTransItem.eCreditType.eDepositRecieved
                                                oTotalsResult.m_bHasDepositRecieved = True
                                                oTotalsResult.m_dDepositRecievedValue += oTransLine.TotalValue
                                            Case cTransItem.eCreditType.eLedgerSettleMent
                                                oTotalsResult.m_bHasLedgerSettlement = True
                                        End Select

                                    Case eLineTypes.ePaidIn

                                        oTotalsResult.m_lPaidInOutReasonCode = oTransLine.PaidOutReason
                                        oTotalsResult.m_eTransactionSalestype = eLineSaleType.ePaidIn
                                        oTotalsResult.m_bHasPaidIn = True

                                    Case eLineTypes.ePaidOut

                                        oTotalsResult.m_lPaidInOutReasonCode = oTransLine.PaidOutReason
                                        oTotalsResult.m_eTransactionSalestype = eLineSaleType.ePaidOut
                                        oTotalsResult.m_bHasPaidOut = True

                                    Case eLineTypes.eCovers

                                        oTotalsResult.m_lCovers += oTransLine.Quantity

                                    Case eLineTypes.eNoSale

                                        oTotalsResult.m_eTransactionSalestype = eLineSaleType.eNoSale

                                    Case eLineTypes.eVoidTransaction

                                        oTotalsResult.m_eTransactionSalestype = eLineSaleType.eVoidTransaction

                                    Case eLineTypes.eMedia

                                        If oTotalsResult.m_lMainMedia = 0 Then
                                            oTotalsResult.m_lMainMedia = oTransLine.Offset
                                        End If

                                        ' Uses the same leading-comma membership test, now shared
                                        ' across all blocks, so a media offset used in several
                                        ' transactions appears once.
                                        If Not ("," & oTotalsResult.AllMediaString).Contains("," & oTransLine.Offset & ",") Then
                                            oTotalsResult.AllMediaString += oTransLine.Offset & ","
                                        End If

                                        oTotalsResult.m_dTotalTakings += oTransLine.MediaBaseValue
                                        oTotalsResult.m_dTotalToPay -= oTransLine.MediaBaseValue
                                        oTotalsResult.m_dTotalToPayNoAdjustments -= oTransLine.MediaBaseValue

                                        If oTransLine.RoomsExtraPrinter > 0 AndAlso oTransLine.CardTypeUsed = cTransItem.eCardType.eRooms Then
                                            Dim oTmp As New cGetTotalsResult.cRoomsUsed
                                            oTmp.m_iRoomExtraPrinter = oTransLine.RoomsExtraPrinter
                                            oTmp.m_szRoomNo = oTransLine.RoomNo
                                            ' Room entries from every block are collected into one
                                            ' list, in block order and then line order.
                                            oTotalsResult.m_arrRoomsUsed.Add(oTmp)
                                        End If

                                        If oTransLine.CreditType = cTransItem.eCreditType.eDepositRecieved Then
                                            oTotalsResult.m_dDepositPostedValue += oTransLine.LastTopUpValue
                                        End If

                                    Case eLineTypes.eChangeLine

                                        If oTotalsResult.m_lChangeMedia = 0 Then
                                            oTotalsResult.m_lChangeMedia = oTransLine.Offset
                                        End If

                                        oTotalsResult.m_dChange = oTransLine.MediaBaseValue


                                End Select

                                If Not oTransLine.Taxes Is Nothing Then
                                    For Each oTaxRate In oTransLine.Taxes.Items
                                        oTotalsResult.m_dTotalAddOnTax += oTaxRate.m_dTotalAddOnTax
                                        oTotalsResult.m_dTotalNonAddOnTax += oTaxRate.m_dTotalNonAddOnTax
                                    Next
                                End If

                                If oTransLine.AddToSubTotal Then

                                    If oTotalsResult.m_lClerkIDOpened = 0 Then
                                        oTotalsResult.m_lClerkIDOpened = oTransLine.ClerkSoldItem
                                    End If

                                    If oTotalsResult.m_iEcrOpened = 0 Then
                                        oTotalsResult.m_iEcrOpened = oTransLine.EcrSoldItem
                                    End If

                                    oTotalsResult.m_dSaleTotal += oTransLine.TotalValue
                                    oTotalsResult.m_dTotalToPay += oTransLine.TotalValue
                                    oTotalsResult.m_dTotalToPayNoAdjustments += oTransLine.TotalValue
                                    oTotalsResult.m_lSubTotalItemsCount += oTransLine.Quantity

                                End If

                            End If
                        End If
                    Next

                Next


            End If

        Else

            ' This path reads TransItems directly, with no null check on the list itself, so
            ' TransItems is expected to exist when bAllTransactions is False.
            For Each oTransLine In TransItems.Items
                If Not oTransLine Is Nothing Then
                    If Not oTransLine.ErrorCorrected Then

                        If oTransLine.ClerkSoldItem > 0 Then
                            oTotalsResult.m_lClerkIDClosed = oTransLine.ClerkSoldItem
                        End If

                        ' Ledger settlement is listed earlier here than in the other loops.
                        ' Because each line matches only one case, the order of the cases does not
                        ' change any total.
                        Select Case oTransLine.LineType

                            Case eLineTypes.eEFTCharityDonation

                                oTotalsResult.m_dTotalCharityDonations += oTransLine.TotalValue


                            Case eLineTypes.eAdjustment

                                If oTransLine.IsServiceCharge Then
                                    oTotalsResult.m_dTotalServiceCharge += oTransLine.TotalValue
                                Else
                                    oTotalsResult.m_dTotalDiscountsExServiceCharge += oTransLine.TotalValue
                                End If
                                oTotalsResult.m_dAdjustmentTotal += oTransLine.TotalValue
                                ' Same balancing as above: a subtotal adjustment changes
                                ' m_dTotalToPay but leaves m_dTotalToPayNoAdjustments as if no
                                ' adjustment were made.
                                oTotalsResult.m_dTotalToPayNoAdjustments -= oTransLine.TotalValue


                            Case eLineTypes.eLedgerSettleMent

                                oTotalsResult.m_bHasLedgerSettlement = True

                            Case eLineTypes.ePlusTax

                                oTotalsResult.m_dPlusTax += oTransLine.TotalValue

                            Case eLineTypes.eDRSPaidOut

                                If oTransLine.TotalValue <> 0 Then
                                    oTotalsResult.m_dDrsPaidOut += oTransLine.TotalValue
                                    oTotalsResult.m_bHasDRSPaidOut = True
                                End If

                            Case eLineTypes.eEFTCashBack

                                oTotalsResult.m_dTotalCashBack += oTransLine.TotalValue

                            Case eLineTypes.eEFTGratuity

                                oTotalsResult.m_dTotalEFTGratuity += oTransLine.TotalValue

                            Case eLineTypes.eTaxValueLine

                                oTotalsResult.m_dTaxValueLine += oTransLine.TotalValue

                            Case eLineTypes.eDepositReceived

                                oTotalsResult.m_bHasDepositRecieved = True
                                oTotalsResult.m_dDepositRecievedValue += oTransLine.TotalValue

                            Case eLineTypes.ePLU

                                oTotalsResult.m_lPluCount += oTransLine.Quantity

                                Select Case oTransLine.CreditType
                                    Case cTransItem.eCreditType.eDepositRecieved
                                        oTotalsResult.m_bHasDepositRecieved = True
                                        oTotalsResult.m_dDepositRecievedValue += oTransLine.TotalValue
                                    Case cTransItem.eCreditType.eLedgerSettleMent
                                        oTotalsResult.m_bHasLedgerSettlement = True
                                End Select

                            Case eLineTypes.ePaidIn

                                oTotalsResult.m_lPaidInOutReasonCode = oTransLine.PaidOutReason
                                oTotalsResult.m_eTransactionSalestype = eLineSaleType.ePaidIn
                                oTotalsResult.m_bHasPaidIn = True

                            Case eLineTypes.ePaidOut

                                oTotalsResult.m_lPaidInOutReasonCode = oTransLine.PaidOutReason
                                oTotalsResult.m_eTransactionSalestype = eLineSaleType.ePaidOut
                                oTotalsResult.m_bHasPaidOut = True

                            Case eLineTypes.eCovers

                                oTotalsResult.m_lCovers += oTransLine.Quantity

                            Case eLineTypes.eNoSale

                                oTotalsResult.m_eTransactionSalestype = eLineSaleType.eNoSale

                            Case eLineTypes.eVoidTransaction

                                oTotalsResult.m_eTransactionSalestype = eLineSaleType.eVoidTransaction

                            Case eLineTypes.eMedia

                                If oTotalsResult.m_lMainMedia = 0 Then
                                    oTotalsResult.m_lMainMedia = oTransLine.Offset
                                End If

                                If Not ("," & oTotalsResult.AllMediaString).Contains("," & oTransLine.Offset & ",") Then
                                    ' The trailing comma kept on every entry is what the next
                                    ' membership test relies on. An entry appended without it
                                    ' would never match ",n,".
                                    oTotalsResult.AllMediaString += oTransLine.Offset & ","
                                End If

                                oTotalsResult.m_dTotalTakings += oTransLine.MediaBaseValue
                                oTotalsResult.m_dTotalToPay -= oTransLine.MediaBaseValue
                                oTotalsResult.m_dTotalToPayNoAdjustments -= oTransLine.MediaBaseValue


                                If oTransLine.RoomsExtraPrinter > 0 AndAlso oTransLine.CardTypeUsed = cTransItem.eCardType.eRooms Then
                                    Dim oTmp As New cGetTotalsResult.cRoomsUsed
                                    oTmp.m_iRoomExtraPrinter = oTransLine.RoomsExtraPrinter
                                    oTmp.m_szRoomNo = oTransLine.RoomNo
                                    oTotalsResult.m_arrRoomsUsed.Add(oTmp)
                                End If

                                If oTransLine.CreditType = cTransItem.eCreditType.eDepositRecieved Then
                                    oTotalsResult.m_dDepositPostedValue += oTransLine.LastTopUpValue
                                End If

                            Case eLineTypes.eChangeLine

                                If oTotalsResult.m_lChangeMedia = 0 Then
                                    oTotalsResult.m_lChangeMedia = oTransLine.Offset
                                End If

                                ' Last change line wins here as in the other loops.
                                oTotalsResult.m_dChange = oTransLine.MediaBaseValue


                        End Select

                        ' Add-on and non-add-on tax are kept as separate sums. Neither is added
                        ' into m_dTotalToPay, so any add-on tax must already be inside a line's
                        ' TotalValue or be applied by the caller.
                        If Not oTransLine.Taxes Is Nothing Then
                            For Each oTaxRate In oTransLine.Taxes.Items
                                oTotalsResult.m_dTotalAddOnTax += oTaxRate.m_dTotalAddOnTax
                                oTotalsResult.m_dTotalNonAddOnTax += oTaxRate.m_dTotalNonAddOnTax
                            Next
                        End If

                        ' The ECR and clerk opening values use zero as "not yet set", so a genuine
                        ' ID of 0 can be replaced by a later line.
                        If oTransLine.AddToSubTotal Then

                            If oTotalsResult.m_lClerkIDOpened = 0 Then
                                oTotalsResult.m_lClerkIDOpened = oTransLine.ClerkSoldItem
                            End If

                            If oTotalsResult.m_iEcrOpened = 0 Then
                                oTotalsResult.m_iEcrOpened = oTransLine.EcrSoldItem
                            End If

                            oTotalsResult.m_dSaleTotal += oTransLine.TotalValue
                            oTotalsResult.m_dTotalToPay += oTransLine.TotalValue
                            oTotalsResult.m_dTotalToPayNoAdjustments += oTransLine.TotalValue
                            oTotalsResult.m_lSubTotalItemsCount += oTransLine.Quantity

                        End If

                    End If
                End If
            Next

        End If

        ' Rounding to six places removes Decimal noise built up by repeated adds and subtracts.
        ' Math.Round on Decimal uses round-half-to-even by default. Service charge, tax, deposit,
        ' cash-back, gratuity and donation totals are left unrounded.
        oTotalsResult.m_dTotalToPay = Math.Round(oTotalsResult.m_dTotalToPay, 6)
        oTotalsResult.m_dTotalToPayNoAdjustments = Math.Round(oTotalsResult.m_dTotalToPayNoAdjustments, 6)
        oTotalsResult.m_dSaleTotal = Math.Round(oTotalsResult.m_dSaleTotal, 6)
        oTotalsResult.m_dTotalTakings = Math.Round(oTotalsResult.m_dTotalTakings, 6)
        oTotalsResult.m_dChange = Math.Round(oTotalsResult.m_dChange, 6)
        oTotalsResult.m_dAdjustmentTotal = Math.Round(oTotalsResult.m_dAdjustmentTotal, 6)
        ' The discount total is rounded but the service-charge total beside it is not, so
        ' comparing the two may show extra decimal places on the service side.
        oTotalsResult.m_dTotalDiscountsExServiceCharge = Math.Round(oTotalsResult.m_dTotalDiscountsExServiceCharge, 6)

        ' Wastage overrides any sales type set by paid-in, paid-out, no-sale or void lines,
        ' because it is applied after all lines have been read. The money totals are left as
        ' computed.
        If WastageFlags.IsWastage Then
            oTotalsResult.m_eTransactionSalestype = eLineSaleType.eWasteage
        End If

        ' Both paths return a new object built in this call, so changing the result does not
        ' affect the stored transaction lines' values.
        Return oTotalsResult

    End Function

End Class
