Imports System.Collections.Generic
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Management

Partial Public Class cTransaction

#Region "Fields"
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Builds totals from every non-null, non-error-corrected line in the rows whose TransPos
    ''' equals iTransPOS. If the transaction collection is empty or missing, every total stays at
    ''' its default, and only the wastage check below can change the sale type.
    ''' </summary>
    Public Function GetTotalsForTransPos(ByVal iTransPOS As Integer) As cGetTotalsResult
        Dim res As New cGetTotalsResult
        Dim item As cTransItem
        Dim ritem As cTaxRatesRec
        Dim RoomsUsed As cGetTotalsResult.cRoomsUsed

        If Not (Me.m_collTransactions Is Nothing) AndAlso Not (Me.m_collTransactions.Items() Is Nothing) Then
            For Each TransRow As cTransactionItems In Me.m_collTransactions.Items

                If TransRow.TransPos = iTransPOS Then
                    For Each item In TransRow.Items.Items
                        If Not (item Is Nothing) AndAlso Not item.ErrorCorrected Then
                            If item.ClerkSoldItem > 0 Then
                                ' Each line with a clerk overwrites this, so the last such line in
                                ' the loop decides the closing clerk.
                                res.m_lClerkIDClosed = item.ClerkSoldItem
                            End If

                            Select Case item.LineType
                                Case cTransItem.eLineTypes.eEFTCharityDonation
                                    res.m_dTotalCharityDonations += item.TotalValue
                                Case cTransItem.eLineTypes.eAdjustment
                                    'sc need to subtract these from toal sales too
                                    If item.IsServiceCharge Then
                                        res.m_dTotalServiceCharge += item.TotalValue
                                    Else
                                        res.m_dTotalDiscountsExServiceCharge += item.TotalValue
                                    End If
                                    res.m_dAdjustmentTotal += item.TotalValue
                                    res.m_dTotalToPayNoAdjustments -= item.TotalValue

                                Case cTransItem.eLineTypes.ePlusTax
                                    res.m_dPlusTax += item.TotalValue
                                Case cTransItem.eLineTypes.eDRSPaidOut
                                    ' Zero-value lines are ignored, so they neither add to the
                                    ' total nor set the has-paid-out flag.
                                    If item.TotalValue <> 0 Then
                                        res.m_dDrsPaidOut += item.TotalValue
                                        res.m_bHasDRSPaidOut = True
                                    End If
                                Case cTransItem.eLineTypes.eEFTCashBack
                                    res.m_dTotalCashBack += item.TotalValue
                                Case cTransItem.eLineTypes.eEFTGratuity
                                    res.m_dTotalEFTGratuity += item.TotalValue
                                Case cTransItem.eLineTypes.eTaxValueLine
                                    res.m_dTaxValueLine += item.TotalValue
                                Case cTransItem.eLineTypes.eLedgerSettleMent
                                    res.m_bHasLedgerSettlement = True
                                Case cTransItem.eLineTypes.eDepositReceived
                                    res.m_bHasDepositRecieved = True
                                    res.m_dDepositRecievedValue += item.TotalValue
                                Case cTransItem.eLineTypes.ePLU
                                    ' This counts quantity, not lines, so one line of 3 adds 3.
                                    res.m_lPluCount += item.Quantity
                                    Select Case item.CreditType
                                        Case cTransItem.eCreditType.eDepositRecieved
                                            res.m_bHasDepositRecieved = True
                                            res.m_dDepositRecievedValue += item.TotalValue

                                        Case cTransItem.eCreditType.eLedgerSettleMent
                                            res.m_bHasLedgerSettlement = True

                                    End Select
                                ' When several paid in, paid out, no sale or void lines exist, the
                                ' last one read sets the sale type and reason code.
                                Case cTransItem.eLineTypes.ePaidIn
                                    res.m_lPaidInOutReasonCode = item.PaidOutReason
                                    res.m_eTransactionSalestype = cTransItem.eLineSaleType.ePaidIn
                                    res.m_bHasPaidIn = True
                                Case cTransItem.eLineTypes.ePaidOut
                                    res.m_lPaidInOutReasonCode = item.PaidOutReason
                                    res.m_eTransactionSalestype = cTransItem.eLineSaleType.ePaidOut
                                    res.m_bHasPaidOut = True
                                Case cTransItem.eLineTypes.eCovers
                                    res.m_lCovers += item.Quantity
                                Case cTransItem.eLineTypes.eNoSale
                                    res.m_eTransactionSalestype = cTransItem.eLineSaleType.eNoSale
                                Case cTransItem.eLineTypes.eVoidTransaction
                                    res.m_eTransactionSalestype = cTransItem.eLineSaleType.eVoidTransaction
                                Case cTransItem.eLineTypes.eMedia
                                    ' The first media line with a non-zero offset becomes the main
                                    ' media. A zero offset leaves the field open for a later line.
                                    If (res.m_lMainMedia = 0) Then
                                        res.m_lMainMedia = item.Offset
                                    End If
                                    ' AllMediaString holds each media offset once, each followed
                                    ' by a comma.
                                    If Not ("," & res.AllMediaString).Contains("," & item.Offset & ",") Then res.AllMediaString &= item.Offset & ","
                                    res.m_dTotalTakings += item.MediaBaseValue
                                    ' Media lines reduce both to-pay figures by MediaBaseValue, so
                                    ' an overpaid sale leaves them negative. For example, a 10.00
                                    ' sale tendered with 12.00 gives -2.00.
                                    res.m_dTotalToPay -= item.MediaBaseValue
                                    res.m_dTotalToPayNoAdjustments -= item.MediaBaseValue
                                    '10/10/2005: Added in rooms
                                    If item.RoomsExtraPrinter > 0 AndAlso item.CardTypeUsed = cTransItem.eCardType.eRooms Then
                                        RoomsUsed = New cGetTotalsResult.cRoomsUsed
                                        RoomsUsed.m_iRoomExtraPrinter = item.RoomsExtraPrinter
                                        RoomsUsed.m_szRoomNo = item.RoomNo
                                        res.m_arrRoomsUsed.Add(RoomsUsed)
                                    End If
                                    'added 3.13.23
                                    If (item.CreditType = cTransItem.eCreditType.eDepositRecieved) Then
                                        res.m_dDepositPostedValue += item.LastTopUpValue
                                    End If
                                Case cTransItem.eLineTypes.eChangeLine
                                    ' The first change line with a non-zero offset decides the
                                    ' change media.
                                    If (res.m_lChangeMedia = 0) Then
                                        res.m_lChangeMedia = item.Offset
                                    End If
                                    ' This is an assignment, not a running sum, so when a sale has
                                    ' several change lines, the last one read sets the change
                                    ' figure.
                                    res.m_dChange = CDec(item.MediaBaseValue)
                            End Select

                            If (item.Taxes IsNot Nothing) Then
                                For Each ritem In item.Taxes.Items()
                                    res.m_dTotalAddOnTax += ritem.m_dTotalAddOnTax
                                    res.m_dTotalNonAddOnTax += ritem.m_dTotalNonAddOnTax
                                Next
                            End If
                            'Total Items
                            If item.AddToSubTotal Then
                                ' The opening clerk and terminal come from the first subtotal line
                                ' that has a non-zero value. A zero leaves the field open for
                                ' later lines.
                                If (res.m_lClerkIDOpened = 0) Then
                                    res.m_lClerkIDOpened = item.ClerkSoldItem
                                End If
                                If (res.m_iEcrOpened = 0) Then
                                    res.m_iEcrOpened = item.EcrSoldItem
                                End If
                                ' An item counts here as well as in its line-type bucket above. An
                                ' adjustment marked AddToSubTotal therefore changes both the
                                ' adjustment totals and the sale total.
                                res.m_dSaleTotal += item.TotalValue
                                res.m_dTotalToPay += item.TotalValue
                                res.m_dTotalToPayNoAdjustments += item.TotalValue
                                res.m_lSubTotalItemsCount += item.Quantity
                            End If
                        End If
                    Next
                End If
            Next

        End If

        '07/04/2008: Round to 6 decimal places to avoid rounding errors.
        res.m_dTotalToPay = Math.Round(res.m_dTotalToPay, 6)
        ' Only these figures are rounded. The other totals, such as charity, cash back, service
        ' charge, gratuity and tax, keep their full summed value.
        res.m_dTotalToPayNoAdjustments = Math.Round(res.m_dTotalToPayNoAdjustments, 6)
        res.m_dSaleTotal = Math.Round(res.m_dSaleTotal, 6)
        res.m_dTotalTakings = Math.Round(res.m_dTotalTakings, 6)
        res.m_dChange = Math.Round(res.m_dChange, 6)
        res.m_dAdjustmentTotal = Math.Round(res.m_dAdjustmentTotal, 6)
        res.m_dTotalDiscountsExServiceCharge = Math.Round(res.m_dTotalDiscountsExServiceCharge, 6)

        ' Wastage is applied after the loop, so it overrides any paid in, paid out, no sale or
        ' void type set by the lines.
        If Me.WastageFlags.IsWastage Then res.m_eTransactionSalestype = cTransItem.eLineSaleType.eWasteage

        Return res

    End Function

    ''' <summary>
    ''' Returns the description of the first live loyalty or reward line in the current sale, or an
    ''' empty string if there is none.
    ''' </summary>
    Public Function LoyaltyCustomerName() As String

        For Each item As cTransItem In Me.TransItems.Items
            If Not (item Is Nothing) AndAlso Not item.ErrorCorrected Then
                Select Case item.LineType
                    Case cTransItem.eLineTypes.eLoyaltyCustomer, cTransItem.eLineTypes.e5LoyaltyCustomer, cTransItem.eLineTypes.eAtreemoCustomer, cTransItem.eLineTypes.eGivexCustomer, cTransItem.eLineTypes.eLogicGroupLoyaltyCustomer, cTransItem.eLineTypes.ePepperCustomer, cTransItem.eLineTypes.eEagleEyeRewardCard, cTransItem.eLineTypes.eEagleEyeStampCard, cTransItem.eLineTypes.eExternalLoyalty
                        Return item.Description
                End Select
            End If
        Next

        Return ""

    End Function



    ''' <summary>
    ''' Amount still owed on the current sale. Subtotal lines add TotalValue and media lines
    ''' subtract MediaBaseValue, formatted after each step. Any exception stops the loop and returns
    ''' the sum reached so far.
    ''' </summary>
    Public Function TotalToPay() As Double

        Dim res As Double = 0.0

        Try

            If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then
                For Each item As cTransItem In Me.TransItems.Items
                    If Not (item Is Nothing) AndAlso Not item.ErrorCorrected Then
                        If item.AddToSubTotal Then res = cUtilities.FormatDouble(res + item.TotalValue)
                        If item.LineType = cTransItem.eLineTypes.eMedia Then res = cUtilities.FormatDouble(res - item.MediaBaseValue)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Decimal version of the to-pay figure. With bAllTransactions it covers every held row that is
    ''' not cashed off, otherwise only the current sale.
    ''' </summary>
    Public Function TotalToPay(bAllTransactions As Boolean) As Decimal

        Dim res As Decimal = 0
        Dim item As cTransItem

        If bAllTransactions Then

            If Not (Me.m_collTransactions Is Nothing) AndAlso Not (Me.m_collTransactions.Items() Is Nothing) Then
                For Each TransRow As cTransactionItems In Me.m_collTransactions.Items
                    If Not TransRow.CashedOff Then
                        For Each item In TransRow.Items.Items
                            ' A null item adds nothing to the total.
                            If Not (item Is Nothing) Then
                                If Not item.ErrorCorrected Then
                                    If item.AddToSubTotal Then res += item.TotalValue
                                    If item.LineType = cTransItem.eLineTypes.eMedia Then res -= item.MediaBaseValue
                                End If
                            Else

                                '28.5.27 - Created during testing of stock update - sometimes come through as null - dont know why
                                System.Threading.Thread.Sleep(0)


                            End If
                        Next
                    End If
                Next
            End If

        Else

            For Each item In Me.TransItems.Items
                If Not (item Is Nothing) AndAlso Not item.ErrorCorrected Then
                    If item.AddToSubTotal Then res += item.TotalValue
                    If item.LineType = cTransItem.eLineTypes.eMedia Then res -= item.MediaBaseValue
                End If
            Next

        End If



        Return res
    End Function

    ''' <summary>
    ''' Returns 0 when no seat is set.
    ''' </summary>
    Public ReadOnly Property MaxSeatNo() As Integer
        Get
            Dim iMax As Integer = 0
            Dim iSeatNo As Integer
            Dim se As DictionaryEntry

            For Each se In Me.Seats
                iSeatNo = CInt(se.Value)
                If (iSeatNo > iMax) Then iMax = iSeatNo
            Next

            Return iMax

        End Get
    End Property

    ''' <summary>
    ''' Only live subtotal lines with a seat number above 0 contribute.
    ''' </summary>
    Public ReadOnly Property Seats() As SortedList
        Get
            Dim res As New SortedList
            Dim sKey As String
            For Each item As Object In Me.TransItems.Items
                If Not (item Is Nothing) AndAlso Not item.ErrorCorrected AndAlso item.AddToSubTotal AndAlso item.SeatNo > 0 Then
                    'don't add the same seat more than once
                    sKey = item.SeatNo.ToString.PadLeft(10, "0"c)
                    If Not res.ContainsKey(sKey) Then
                        res.Add(sKey, item.SeatNo)
                    End If
                End If
            Next
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Sums TotalValue of live subtotal lines, ignoring tenders. bIncludeCashedOffSales only has an
    ''' effect when bAllTransactions is True.
    ''' </summary>
    Public Function SaleTotal(ByVal bAllTransactions As Boolean, ByVal bIncludeCashedOffSales As Boolean) As Decimal
        'WR14189 - appears to be used in accountancy but in completely wrong way - list tranactions (where transaction = trans header, so transaction), then items in it (i.e. not just transitems, including any with transpos = 0 which is in the header), then trans items (Items collection).

        Dim res As Decimal = 0
        Dim item As cTransItem

        If bAllTransactions Then

            If Not (Me.m_collTransactions Is Nothing) AndAlso Not (Me.m_collTransactions.Items() Is Nothing) Then
                For Each TransRow As cTransactionItems In Me.m_collTransactions.Items
                    Dim bContinue As Boolean = True
                    If Not bIncludeCashedOffSales AndAlso TransRow.CashedOff Then bContinue = False
                    If (bContinue) Then
                        'each transaction here is a group of items for a single trans pos
                        For Each item In TransRow.Items.Items     'changed 3.8.68 was for each to .items
                            If Not (item Is Nothing) AndAlso Not item.ErrorCorrected AndAlso item.AddToSubTotal Then
                                res += item.TotalValue
                            End If
                        Next
                    End If
                Next
            End If

        Else

            '15/06/06 - My earlier change to use the .items collection caused the overall sales total
            'in the transs and items accountancy report to be double what it should be.  The sales total
            'was also greater than the drawer total, which is obviously wrong.  So i've gone back to using 
            'the TransItems collection, i.e. the same as the monitors, which does return the right figure.
            'The difference presumably lies in this being a .trans file figure and the side effects mentioned
            'already regarding .items.
            For Each item In Me.TransItems.Items     'changed 3.8.68 was for each to .items
                If Not (item Is Nothing) AndAlso Not item.ErrorCorrected AndAlso item.AddToSubTotal Then
                    res += item.TotalValue
                End If
            Next

        End If

        Return res

    End Function

    ''' <summary>
    ''' Same as SaleTotal, except that lines with IsRecalled set are left out.
    ''' </summary>
    Public Function RecalledSaleTotal(ByVal bAllTransactions As Boolean, ByVal bIncludeCashedOffSales As Boolean) As Decimal
        'WR14189 - appears to be used in accountancy but in completely wrong way - list tranactions (where transaction = trans header, so transaction), then items in it (i.e. not just transitems, including any with transpos = 0 which is in the header), then trans items (Items collection).

        Dim res As Decimal = 0

        If bAllTransactions Then

            If Not (Me.m_collTransactions Is Nothing) AndAlso Not (Me.m_collTransactions.Items() Is Nothing) Then
                For Each TransRow As cTransactionItems In Me.m_collTransactions.Items
                    Dim bContinue As Boolean = True
                    If Not bIncludeCashedOffSales AndAlso TransRow.CashedOff Then bContinue = False
                    If (bContinue) Then
                        'each transaction here is a group of items for a single trans pos
                        For Each item As cTransItem In TransRow.Items.Items     'changed 3.8.68 was for each to .items
                            If Not (item Is Nothing) AndAlso Not item.IsRecalled AndAlso Not item.ErrorCorrected AndAlso item.AddToSubTotal Then
                                res += item.TotalValue
                            End If
                        Next
                    End If
                Next
            End If

        Else

            '15/06/06 - My earlier change to use the .items collection caused the overall sales total
            'in the transs and items accountancy report to be double what it should be.  The sales total
            'was also greater than the drawer total, which is obviously wrong.  So i've gone back to using 
            'the TransItems collection, i.e. the same as the monitors, which does return the right figure.
            'The difference presumably lies in this being a .trans file figure and the side effects mentioned
            'already regarding .items.
            For Each item As cTransItem In Me.TransItems.Items     'changed 3.8.68 was for each to .items
                If Not (item Is Nothing) AndAlso Not item.ErrorCorrected AndAlso item.AddToSubTotal AndAlso Not item.IsRecalled Then
                    res += item.TotalValue
                End If
            Next

        End If

        Return res

    End Function


    ''' <summary>
    ''' Covers every held row that is not cashed off. Each value is rounded to 2 places before it is
    ''' added, so this can differ from TotalToPay(True). For example, three lines of 0.333 give 0.99
    ''' here and 0.999 there.
    ''' </summary>
    Public ReadOnly Property TrackStorePickupTotal() As Decimal
        Get
            Dim res As Decimal = 0

            If Not (Me.m_collTransactions Is Nothing) AndAlso Not (Me.m_collTransactions.Items() Is Nothing) Then
                For Each TransRow As cTransactionItems In Me.m_collTransactions.Items
                    If Not TransRow.CashedOff Then
                        For Each item As cTransItem In TransRow.Items.Items
                            If Not (item Is Nothing) AndAlso Not item.ErrorCorrected Then
                                ' A failing line only loses its own contribution, and the
                                ' remaining lines are still summed.
                                Try
                                    If item.AddToSubTotal Then res += Math.Round(item.TotalValue, 2)
                                    If item.LineType = cTransItem.eLineTypes.eMedia Then res -= Math.Round(item.MediaBaseValue, 2)
                                Catch ex As Exception

                                End Try

                            End If
                        Next
                    End If
                Next
            End If

            Return res
        End Get
    End Property

    ''' <summary>
    ''' Current sale only. Sums cash back lines that are not error-corrected.
    ''' </summary>
    Public ReadOnly Property CashBackTotal() As Double
        Get
            Dim item As cTransItem
            Dim res As Double = 0.0
            For Each item In Me.TransItems.Items
                If Not (item Is Nothing) AndAlso item.LineType = cTransItem.eLineTypes.eEFTCashBack AndAlso Not item.ErrorCorrected Then
                    res += item.TotalValue
                End If
            Next
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Current sale only. Sums every charity donation line and returns 0 when there are none.
    ''' </summary>
    Public ReadOnly Property EFTCharityDonationTotal() As Double
        Get
            Dim item As cTransItem
            Dim res As Double = 0.0
            For Each item In Me.TransItems.Items
                If Not (item Is Nothing) AndAlso item.LineType = cTransItem.eLineTypes.eEFTCharityDonation Then
                    res += item.TotalValue
                End If
            Next
            Return res
        End Get
    End Property


    ''' <summary>
    ''' Sums TotalValue of current-sale media lines whose Offset equals lMediaNo. Any exception
    ''' returns the sum reached so far.
    ''' </summary>
    Public Function TotalTenderedToMedia(ByVal lMediaNo As Long) As Decimal

        '2/9/05: Added this to allow only specified media types values to be added together
        Dim res As Decimal = 0

        Try

            If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then
                For Each item As cTransItem In Me.TransItems.Items
                    If Not (item Is Nothing) AndAlso Not item.ErrorCorrected Then
                        If item.LineType = cTransItem.eLineTypes.eMedia AndAlso item.Offset = lMediaNo Then
                            res += item.TotalValue
                        End If

                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        Return res

    End Function

    ''' <summary>
    ''' Sums TotalValue of media lines, whereas the to-pay figures subtract MediaBaseValue instead.
    ''' In the all-transactions branch, an exception returns the sum reached so far.
    ''' </summary>
    Public Function TotalTendered(ByVal bAllTransactions As Boolean, ByVal bIncludeCashedOffSales As Boolean) As Decimal
        Dim res As Decimal = 0
        Dim item As cTransItem


        If bAllTransactions Then

            Try

                If Not (Me.m_collTransactions Is Nothing) AndAlso Not (Me.m_collTransactions.Items() Is Nothing) Then
                    For Each TransRow As cTransactionItems In Me.m_collTransactions.Items
                        Dim bContinue As Boolean = True
                        If Not bIncludeCashedOffSales AndAlso TransRow.CashedOff Then bContinue = False
                        If (bContinue) Then
                            'each transaction here is a group of items for a single trans pos
                            For Each item In TransRow.Items.Items     'changed 3.8.68 was for each to .items
                                If Not (item Is Nothing) AndAlso Not item.ErrorCorrected Then
                                    If item.LineType = cTransItem.eLineTypes.eMedia Then
                                        res += item.TotalValue
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
        Else

            '15/06/06 - My earlier change to use the .items collection caused the overall sales total
            'in the transs and items accountancy report to be double what it should be.  The sales total
            'was also greater than the drawer total, which is obviously wrong.  So i've gone back to using 
            'the TransItems collection, i.e. the same as the monitors, which does return the right figure.
            'The difference presumably lies in this being a .trans file figure and the side effects mentioned
            'already regarding .items.
            For Each item In Me.TransItems.Items     'changed 3.8.68 was for each to .items
                If Not (item Is Nothing) AndAlso Not item.ErrorCorrected Then
                    If item.LineType = cTransItem.eLineTypes.eMedia Then
                        res += item.TotalValue
                    End If
                End If
            Next

        End If

        Return res

    End Function

    ''' <summary>
    ''' Counts lines, not quantities, and includes error-corrected and non-sale lines.
    ''' </summary>
    Public Function TotalItemsCount(ByVal bAllTransactions As Boolean, ByVal bIncludeCashedOffSales As Boolean) As Integer

        Dim res As Integer = 0

        If bAllTransactions Then
            Try
                If Not (Me.m_collTransactions Is Nothing) AndAlso Not (Me.m_collTransactions.Items() Is Nothing) Then
                    For Each TransRow As cTransactionItems In Me.m_collTransactions.Items
                        Dim bContinue As Boolean = True
                        If Not bIncludeCashedOffSales AndAlso TransRow.CashedOff Then bContinue = False
                        If (bContinue) Then
                            'each transaction here is a group of items for a single trans pos
                            For Each item As cTransItem In TransRow.Items.Items     'changed 3.8.68 was for each to .items
                                If Not (item Is Nothing) Then
                                    res += 1
                                End If
                            Next
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
        Else

            res = Me.TransItems.Items.Count

        End If

        Return res

    End Function

    ''' <summary>
    ''' Counts stored lines that are not error-corrected. Unlike the other all-transactions totals,
    ''' cashed-off rows are included here.
    ''' </summary>
    Public Function StoredItemsCount(ByVal bAllTransactions As Boolean) As Integer

        Dim res As Integer = 0
        Dim item As cTransItem

        If bAllTransactions Then

            If Not (Me.m_collTransactions Is Nothing) AndAlso Not (Me.m_collTransactions.Items() Is Nothing) Then
                For Each TransRow As cTransactionItems In Me.m_collTransactions.Items
                    For Each item In TransRow.Items.Items     'changed 3.8.68 was for each to .items
                        ' Each stored line counts once whatever its quantity.
                        If Not (item Is Nothing) AndAlso Not item.ErrorCorrected AndAlso item.Stored Then
                            res += 1
                        End If
                    Next
                Next
            End If

        Else

            '15/06/06 - My earlier change to use the .items collection caused the overall sales total
            'in the transs and items accountancy report to be double what it should be.  The sales total
            'was also greater than the drawer total, which is obviously wrong.  So i've gone back to using 
            'the TransItems collection, i.e. the same as the monitors, which does return the right figure.
            'The difference presumably lies in this being a .trans file figure and the side effects mentioned
            'already regarding .items.
            For Each item In Me.TransItems.Items     'changed 3.8.68 was for each to .items
                If Not (item Is Nothing) AndAlso Not item.ErrorCorrected AndAlso item.Stored Then
                    res += 1
                End If
            Next

        End If

        Return res

    End Function


#End Region


End Class
