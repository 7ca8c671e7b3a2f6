Option Strict On
Option Explicit On

Imports CustomControl
Imports System.ComponentModel
Imports Newtonsoft.Json

Partial Public Class cTransaction

#Region "Start of Transactions Code"

#End Region

#Region "Print Check Code"

#End Region

#Region "Flag so know when to refresh journal when doing a system lock."

#End Region

#Region "Creating the Fly Pay JSON Menu object"
    Public Function CreateFlyPayJSON() As String

        Dim objStr As New System.Text.StringBuilder("")
        Dim lf As String = vbCrLf

        ' Create a list of transactions (bill) without flowthough items - if any exist then create JSON
        Dim objBills As cTransactionItems
        Dim objBillList As New ArrayList
        If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items() IsNot Nothing Then
            For Each objBills In m_collTransactions.Items()
                ' Bills already cashed off are left out. Each remaining bill is a candidate for a
                ' "bill" entry.
                If objBills IsNot Nothing AndAlso (objBills.CashedOff = False) Then
                    objBillList.Add(objBills)
                End If
            Next
        End If

        ' Three included JSON header items = {"tableId": 616, "table": "616", "isFlyTableActive": true, 
        ' Minimum menu display JSON - {"bill": {"total": 3,"outstanding": 3,"items": [
        ' Minimum item display JSON - {"instructions": {"promptText": "Instructions?"},"priority": 21,"name": "Coke","price": 2,"menuItemId": 21
        ' Finish off with footer - ]}}
        Dim j As Integer
        ' With no uncashed bill the result is an empty string, not an empty JSON object.
        If objBillList.Count > 0 Then

            ' Main part of JSON for displaying on the menu.
            objStr.Append("{" + lf)
            ' The table number is this transaction's Offset.
            objStr.Append("""tableId"": " & Offset & lf)
            For j = 0 To objBillList.Count - 1
                objBills = CType(objBillList.Item(j), cTransactionItems)

                ' Create an array object to hold valid items
                Dim objItemslist As New ArrayList
                Dim objItems As cTransItem
                objItemslist.Clear()

                ' Loop through each item in the transaction and only add not error corrected items to the array
                For Each objItems In objBills.Items.Items
                    ' Only PLU lines that are not error corrected are sent. Media, text and other
                    ' non-sale lines are left out.
                    If (objItems.ErrorCorrected = False) AndAlso (objItems.LineType = cTransItem.eLineTypes.ePLU) Then
                        objItemslist.Add(objItems)
                    End If
                Next

                ' Now we can write info to the JSON file if any transaction and items exist
                If objItemslist.Count > 0 Then
                    ' A bill with no such lines writes nothing at all, rather than an empty bill.
                    objStr.Append("," & lf)
                    objStr.Append("""bill"": {" + lf)
                    objStr.Append("""total"": " & objBills.TransactionTotal & "," & lf)
                    objStr.Append("""outstanding"": " & objBills.SubTotal & "," & lf)
                    objStr.Append("""serviceCharge"": " & objBills.ServiceCharge & "," & lf)
                    objStr.Append("""items"": [" + lf)
                    For k As Integer = 0 To objItemslist.Count - 1
                        objItems = CType(objItemslist.Item(k), cTransItem)
                        ' Each item writes its own JSON body. Commas between items are added here,
                        ' with none after the last.
                        objStr.Append(objItems.CreateFlyPayJSON(lf))

                        ' Write a coma if necessary.
                        If k <> objItemslist.Count - 1 Then
                            objStr.Append(",")
                        End If
                        objStr.Append(lf)
                    Next
                    objStr.Append("]}")
                    objStr.Append(lf)
                End If
            Next
            objStr.Append("}" + lf)
        End If
        Return objStr.ToString()
    End Function
#End Region


#Region "Create UEML Metadata for whole transaction"


    Public Function CreateUemlMetadata(szAppPath As String, objThisEcr As cECRRec, objFinalClerk As cClerkRec, lCurrentTransNo As Long, szTotalReceiptStream As String) As String

        Dim objStr As New System.Text.StringBuilder("")
        Dim lf As String = vbCrLf
        Dim szTabs As String = String.Empty
        Dim dTotalTax As Double

        ' List of zero priced condiment lines
        Dim objCondimentLines As New ArrayList

        ' Get a list of pluline items
        Const XMLNS_RT As String = "http://com.vigilancepro/schemas/policyenforce/v1.2/ueml-extensions/retail.xsd"""
        Const XMLNS As String = "http://com.vigilancepro/schemas/policyenforce/v1.2/ueml.xsd"
        Dim szXmlns As String = XMLNS_RT & " xmlns=""" & XMLNS

        Dim keyArray As New ArrayList
        keyArray.Add(New cUemlMetadataItemProperty("PolicyEngine.Test.Version", "7.0"))
        Dim hTAddedItems As New Hashtable
        Dim objPluLines As New ArrayList

        Dim dTaxPerItem As Double
        Dim dCurrentTax As Double
        Dim objItem As cTransItem
        Dim dRunningTotal As Double
        Dim hTTaxPerKey As Hashtable
        Dim dTaxSoFar As Double

        ' Create Hashtable for UEML Metadata
        ' Sales tax (target USA value: 0.08 ; no value transmitted from POS)
        ' VAT (target UK value: 0.2) 
        ' GST (target Canada value: 0.05) 
        ' Tax 6a (target Korea value: 0.1) 
        ' PST (Saskatchewan and Manitoba) 5% 
        ' QST (Quebec) 7.5% 
        ' HST (Nova Scotia, New Brunswick, Newfoundland and Labrador, and Prince Edward Island are 13% 
        ' No Tax (In-Store Sales) 0% 
        ' National Cash Register (NCR) Corporation adjusts for the dual-taxation regime of provinces that have harmonized their tax with the GST 
        ' PST Alberta 8% 
        ' PST British Columbia 7% 

        ' Sum up tax entered
        For Each objItem In TransItems.Items()
            ' Condiment lines are collected before the error-correction check, so corrected
            ' condiments are in this list too. The list is handed to every line's
            ' CreateUemlMetadata.
            If objItem IsNot Nothing AndAlso (objItem.SoldAsZeroPriceCondiment = True) Then
                objCondimentLines.Add(objItem)
            End If
            If objItem IsNot Nothing AndAlso (objItem.ErrorCorrected = False) Then


                If objItem.LineType = cTransItem.eLineTypes.eTaxValueLine Then
                    dTotalTax += objItem.TotalValue
                End If

                If objItem.LineType = cTransItem.eLineTypes.eMedia Then
                    ' Media descriptions are keyed on Offset, so only the first media line for
                    ' each Offset adds a MediaDescription item.
                    If hTAddedItems.ContainsKey(objItem.Offset) = False Then
                        keyArray.Add(New cTransaction.cUemlMetadataItemProperty("MediaDescription" & objItem.Offset, objItem.XMLFriendlyDescription))
                        hTAddedItems.Add(objItem.Offset, objItem)
                    End If
                End If

                ' Only PLU lines that are not zero-priced condiments and have non-zero per-unit
                ' tax join the split. Every other line is written with tax 0.
                If objItem.LineType = cTransItem.eLineTypes.ePLU AndAlso (objItem.SoldAsZeroPriceCondiment = False) Then

                    ' Work out tax per line item.
                    If objItem.Quantity <> 0 Then
                        dTaxPerItem = objItem.TotalTax / objItem.Quantity
                    Else
                        dTaxPerItem = 0
                    End If

                    ' Only add to line items so we can easily work out tax per line.
                    If dTaxPerItem <> 0 Then
                        objPluLines.Add(objItem)
                    End If

                End If

            End If
        Next
        dRunningTotal = dTotalTax

        ' Now apportion the tax for each line
        hTTaxPerKey = New Hashtable
        ' Each taxed PLU line except the last gets its line tax rounded to 2 places. The last
        ' line takes whatever is left of dTotalTax, so the shares add up exactly to the TotalTax
        ' written below. Example: a total of 1.00 over three lines at 0.333 each gives 0.33, 0.33
        ' and 0.34. With a single line, that line gets the whole total.
        For z As Integer = 0 To objPluLines.Count - 1
            objItem = CType(objPluLines(z), cTransItem)

            ' Work out tax per line item.
            ' Note if last line then put in the rest of the tax so no rounding errors occur in total tax remaining.
            If z = objPluLines.Count - 1 Then
                dCurrentTax = dRunningTotal
            ElseIf objItem.Quantity <> 0 Then
                dCurrentTax = objItem.TotalTax
            Else
                dCurrentTax = 0
            End If
            ' Math.Round without a mode rounds halves to even, so 0.125 becomes 0.12, not 0.13.
            dCurrentTax = Math.Round(dCurrentTax, 2)
            ' The remainder is rounded on every pass so no drift builds up. It is not bounded by
            ' the last line's own tax, and reaches zero or below when earlier shares take the
            ' whole total.
            dRunningTotal = Math.Round(dRunningTotal - dCurrentTax, 2)

            ' Add relevant tax per line for this line to hasharray
            If hTTaxPerKey.ContainsKey(objItem.LineKey) = False Then
                ' Lines sharing a LineKey all read the share stored for the first of them. The
                ' later ones still take their share from the running total.
                hTTaxPerKey.Add(objItem.LineKey, dCurrentTax)
            End If
        Next

        ' Get the type of Uml Metadata event
        Dim eEventType As eUemlEventTypes

        ' Default if not otherwise set.
        eEventType = eUemlEventTypes.eUnknown

        ' Nosale?
        If eEventType = eUemlEventTypes.eUnknown AndAlso (IsNoSale = True) Then
            eEventType = eUemlEventTypes.eCashDrawerOpen
            ' These marker values may be used in possible future alerts.
            keyArray.Add(New cTransaction.cUemlMetadataItemProperty("NOSALE", "1"))
        End If

        ' Each check only runs while the type is still unknown, so the order No Sale, Paid In,
        ' Paid Out, Wastage, then Refund or Sale decides the type. Only the first match adds its
        ' marker items.
        If eEventType = eUemlEventTypes.eUnknown AndAlso (IsPaidIn = True) Then
            eEventType = eUemlEventTypes.eManualDeposit
            ' These marker values may be used in possible future alerts.
            keyArray.Add(New cTransaction.cUemlMetadataItemProperty("PaidInReasonCode", CStr(Me.PaidInOutReasonCode)))
        End If

        If eEventType = eUemlEventTypes.eUnknown AndAlso (IsPaidOut = True) Then
            eEventType = eUemlEventTypes.eDisbursement
            ' These marker values may be used in possible future alerts.
            keyArray.Add(New cTransaction.cUemlMetadataItemProperty("PaidOutReasonCode", CStr(Me.PaidInOutReasonCode)))
        End If

        If eEventType = eUemlEventTypes.eUnknown AndAlso (Me.WastageFlags.IsWastage = True) Then
            eEventType = eUemlEventTypes.eStatusUpdate
            ' These marker values may be used in possible future alerts.
            keyArray.Add(New cTransaction.cUemlMetadataItemProperty("WastageReason", Me.WastageFlags.m_szReasonDesc))
            keyArray.Add(New cTransaction.cUemlMetadataItemProperty("WastageReasonCode", CStr(Me.WastageFlags.m_lSelectedReason)))
            keyArray.Add(New cTransaction.cUemlMetadataItemProperty("WastageNumber", CStr(Me.WastageFlags.m_lWastageNo)))
        End If

        ' The recall ID is added whatever the event type turns out to be.
        If Me.RecalledTransaction Then
            keyArray.Add(New cTransaction.cUemlMetadataItemProperty("RecallTransactionID", "{" & Me.TransactionGUID & "}"))
        End If

        If eEventType = eUemlEventTypes.eUnknown Then
            If Me.RefundFlags.IsRefund = True Then
                eEventType = eUemlEventTypes.eRefund
            Else
                eEventType = eUemlEventTypes.eSale
            End If
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' Transaction Root line
        objStr.Append("<?xml version=""1.0"" encoding=""UTF-8""?>" & lf)
        objStr.Append("<UemlEvents xmlns:rt=""" & szXmlns & """>" & lf)

        ' Transaction ID
        objStr.Append("<Id>{" & TransactionGUID & "}</Id>" & lf)
        ' The Id above is the transaction GUID and stays the same across calls. Every UemlEvent Id
        ' is a new GUID, so rebuilding the same transaction gives different event IDs.
        objStr.Append("<GeneratedBy>PosLink</GeneratedBy>" & lf)

        ' Transaction Event line.
        objStr.Append("<UemlEvent>" & lf)

        ' Create a new GUID
        objStr.Append(szTabs & "<Id>{" & Guid.NewGuid.ToString() & "}</Id>" & lf)

        ' Record timestamp and info of when ECR started writing to the pooldb database.
        objStr.Append(szTabs & "<EventTimestamp>" & cUtilities.XMLTimeStamp(Date.Now(), True) & "</EventTimestamp>" & lf)
        ' The EventTimestamp above is the time the export is built, not the sale time. SaleBegan
        ' below carries the sale start.
        objStr.Append(szTabs & "<EventCategory>4</EventCategory>" & lf)
        objStr.Append(szTabs & "<EventType>" & CStr(eEventType) & "</EventType>" & lf)
        objStr.Append(szTabs & "<Where>" & System.Security.SecurityElement.Escape(objThisEcr.Description) & "</Where>" & lf)
        If objFinalClerk IsNot Nothing Then
            objStr.Append(szTabs & "<Who>" & System.Security.SecurityElement.Escape(objFinalClerk.Description) & "</Who>" & lf)
        End If

        objStr.Append(szTabs & "<UemlMetadata>" & lf)

        For Each objMetadata As cTransaction.cUemlMetadataItemProperty In keyArray
            objStr.Append(szTabs & "<UemlMetadataItem Property=""" & objMetadata.m_szDesc & """ Value=""" & objMetadata.m_szVal & """/>" & lf)
        Next

        ' UEL does not need the actual receipt but the raw total receipt stream to send to the cloud for servicing.
        If szTotalReceiptStream.Length > 0 Then
            ' szTotalReceiptStream must not be Nothing, because its Length is read. An empty
            ' string leaves the Retail.TillRoll item out.
            objStr.Append(szTabs & "<UemlMetadataItem Property=""Retail.TillRoll"" Value=""" & szTotalReceiptStream & """/>" & lf)
        End If


        ' PoS tag
        Dim tDateTime As System.DateTime = TimeCreated
        ' SaleBegan is the earliest DateTimeSold among lines that add to the subtotal, and is
        ' never later than TimeCreated. Lines with AddToSubTotal False, such as loyalty bonus
        ' items, do not move it.
        For Each objItem In TransItems.Items()
            If (objItem IsNot Nothing) AndAlso (objItem.AddToSubTotal = True) Then
                If System.DateTime.Compare(objItem.DateTimeSold, tDateTime) < 0 Then
                    tDateTime = objItem.DateTimeSold
                End If
            End If
        Next

        ' Start sale begin time is time of first pos item added to the transaction.
        objStr.Append(szTabs & "<rt:UemlRetail>" & lf)
        objStr.Append(szTabs & "<rt:SaleBegan>" & cUtilities.XMLTimeStamp(tDateTime, True) & "</rt:SaleBegan>" & lf)
        If objFinalClerk IsNot Nothing Then
            objStr.Append(szTabs & "<rt:ClerkId>" & CStr(objFinalClerk.ClerkID) & "</rt:ClerkId>" & lf)
        End If
        objStr.Append(szTabs & "<rt:TillId>" & CStr(objThisEcr.EcrNo) & "</rt:TillId>" & lf)
        objStr.Append(szTabs & "<rt:ReceiptNumber>" & CStr(lCurrentTransNo) & "</rt:ReceiptNumber>" & lf)

        ' Get Seating Area Desc
        Dim objSeatingAreas As New cSeatingAreas
        Dim objSeat As cSeatingAreasRec
        ' A seating area of 0, or one not found in the cache, is reported as TakeOut.
        If Me.SeatingArea > 0 Then
            objSeat = objSeatingAreas.FindCache(CInt(Me.SeatingArea))
            If objSeat IsNot Nothing Then
                objStr.Append(szTabs & "<rt:SaleType>" & objSeat.Description & "</rt:SaleType>" & lf)
            Else
                objStr.Append(szTabs & "<rt:SaleType>TakeOut</rt:SaleType>" & lf)
            End If
        Else
            objStr.Append(szTabs & "<rt:SaleType>TakeOut</rt:SaleType>" & lf)
        End If

        objStr.Append(szTabs & "<rt:TotalCost>" & CStr(Me.SaleTotal(False, True)) & "</rt:TotalCost>" & lf)
        ' This is the unrounded sum of the tax value lines, the same figure the per-line split is
        ' drawn from.
        objStr.Append(szTabs & "<rt:TotalTax>" & CStr(dTotalTax) & "</rt:TotalTax>" & lf)

        Dim iItemCount As Integer = 0
        Dim iTenderCount As Integer = 0

        For Each objItem In TransItems.Items()
            If objItem IsNot Nothing Then
                ' Media and change lines are kept out of the items block and written in the
                ' tenders block instead.
                Dim bWriteRetailItems As Boolean = True

                ' Media lines are not counted as items
                If (objItem.LineType = cTransItem.eLineTypes.eMedia) OrElse (objItem.LineType = cTransItem.eLineTypes.eChangeLine) Then
                    bWriteRetailItems = False
                End If

                If bWriteRetailItems Then

                    ' Do not track if commission only
                    If objItem.AddToSubTotal = False Then
                        bWriteRetailItems = False
                    End If

                    ' Do not write condiment/modifier lines
                    If bWriteRetailItems AndAlso (objItem.SoldAsZeroPriceCondiment = False) Then

                        ' Write out retail item info
                        If hTTaxPerKey.ContainsKey(objItem.LineKey) Then
                            dTaxSoFar = CDbl(hTTaxPerKey.Item(objItem.LineKey))
                        Else
                            dTaxSoFar = 0
                        End If
                        ' dTaxSoFar is 0 for any line not in the split table.
                        Dim szLineData As String = objItem.CreateUemlMetadata(objCondimentLines, szTabs, lf, dTaxSoFar)
                        If szLineData.Length > 0 Then
                            ' The items wrapper opens only when the first line returns data, and
                            ' closes only if one did, so an empty block is never written.
                            If iItemCount = 0 Then
                                objStr.Append(szTabs & "<rt:UemlRetailItems>" & lf)
                            End If
                            objStr.Append(szLineData)
                            iItemCount += 1
                        End If
                    End If
                End If
            End If
        Next
        If iItemCount > 0 Then
            objStr.Append(szTabs & "</rt:UemlRetailItems>" & lf)
        End If

        ' Write out tenders/media.
        For Each objItem In TransItems.Items()
            If objItem IsNot Nothing Then
                If (objItem.LineType = cTransItem.eLineTypes.eMedia) OrElse (objItem.LineType = cTransItem.eLineTypes.eChangeLine) Then
                    ' Tender lines carry no tax share.
                    Dim szLineData As String = objItem.CreateUemlMetadata(objCondimentLines, szTabs, lf, 0)
                    If szLineData.Length > 0 Then
                        If iTenderCount = 0 Then
                            objStr.Append(szTabs & "<rt:UemlRetailTenders>" & lf)
                        End If
                        objStr.Append(szLineData)
                        iTenderCount += 1
                    End If
                End If
            End If
        Next
        If iTenderCount > 0 Then
            objStr.Append(szTabs & "</rt:UemlRetailTenders>" & lf)
        End If

        ' End which retail item.
        objStr.Append(szTabs & "</rt:UemlRetail>" & lf)

        objStr.Append(szTabs & "</UemlMetadata>" & lf)
        objStr.Append(szTabs & "</UemlEvent>" & lf)


        ' Add any extra UEML events if required.
        Dim objManagers As New cClerk
        Dim objManagerRec As cClerkRec
        Dim objReason As New cReasonCodes
        Dim objReasonRec As cReasonCodesRec

        ' At most one extra event is written, and a voided transaction wins over a refund. Either
        ' one needs a manager override above 0 that is found in the clerk cache, otherwise no
        ' extra event appears. The void event is stamped with the void line's sale time.
        If TransactionSaleType = cTransItem.eLineSaleType.eVoidTransaction Then
            Dim objVoidItem As cTransItem = GetLineItem(cTransItem.eLineTypes.eVoidTransaction)
            If objVoidItem IsNot Nothing AndAlso (objVoidItem.ClerkManagerOverride > 0) Then
                objManagerRec = objManagers.FindCache(objVoidItem.ClerkManagerOverride)
                If objManagerRec IsNot Nothing Then

                    ' Transaction Event line.
                    objStr.Append(szTabs & "<UemlEvent>" & lf)

                    ' Create a new GUID
                    objStr.Append(szTabs & "<Id>{" & Guid.NewGuid.ToString() & "}</Id>" & lf)

                    ' Record timestamp and info of when ECR started writing to the pooldb database.
                    objStr.Append(szTabs & "<EventTimestamp>" & cUtilities.XMLTimeStamp(objVoidItem.DateTimeSold, True) & "</EventTimestamp>" & lf)
                    objStr.Append(szTabs & "<EventCategory>4</EventCategory>" & lf)
                    objStr.Append(szTabs & "<EventType>" & CStr(eUemlEventTypes.eErrorCorrection) & "</EventType>" & lf)
                    objStr.Append(szTabs & "<Where>" & System.Security.SecurityElement.Escape(objThisEcr.Description) & "</Where>" & lf)
                    If objFinalClerk IsNot Nothing Then
                        objStr.Append(szTabs & "<Who>" & System.Security.SecurityElement.Escape(objFinalClerk.Description) & "</Who>" & lf)
                    End If

                    objStr.Append(szTabs & "<UemlMetadata>" & lf)

                    ' Write actual metadata here.
                    objStr.Append(szTabs & "<rt:UemlRetail>" & lf)
                    If objVoidItem.ErrorCorrectReason > 0 Then
                        objReasonRec = objReason.FindCache(cReasonCodes.eReasonCodes.eVoidTransaction, objVoidItem.ErrorCorrectReason)
                        If objReasonRec IsNot Nothing Then
                            objStr.Append(szTabs & "<rt:Reason>" & objReasonRec.Description & "</rt:Reason>" & lf)
                        End If
                    End If
                    ' ClerkId here is the overriding manager, while Who still names the final
                    ' clerk.
                    objStr.Append(szTabs & "<rt:ClerkId>" & CStr(objVoidItem.ClerkManagerOverride) & "</rt:ClerkId>" & lf)
                    objStr.Append(szTabs & "<rt:TillId>" & CStr(objThisEcr.EcrNo) & "</rt:TillId>" & lf)
                    objStr.Append(szTabs & "<rt:ManagerName>" & System.Security.SecurityElement.Escape(objManagerRec.Description) & "</rt:ManagerName>" & lf)
                    objStr.Append(szTabs & "<rt:ReceiptNumber>" & CStr(lCurrentTransNo) & "</rt:ReceiptNumber>" & lf)
                    objStr.Append(szTabs & "</rt:UemlRetail>" & lf)

                    objStr.Append(szTabs & "</UemlMetadata>" & lf)
                    objStr.Append(szTabs & "</UemlEvent>" & lf)
                End If
            End If
        ElseIf Me.RefundFlags.IsRefund AndAlso (Me.RefundFlags.m_lClerkManagerOverride > 0) Then
            ' This event is stamped with the time the refund was selected, and its ClerkId is the
            ' overriding manager.
            objManagerRec = objManagers.FindCache(Me.RefundFlags.m_lClerkManagerOverride)
            If objManagerRec IsNot Nothing Then

                ' Transaction Event line.
                objStr.Append(szTabs & "<UemlEvent>" & lf)

                ' Create a new GUID
                objStr.Append(szTabs & "<Id>{" & Guid.NewGuid.ToString() & "}</Id>" & lf)

                ' Record timestamp and info of when ECR started writing to the pooldb database.
                objStr.Append(szTabs & "<EventTimestamp>" & cUtilities.XMLTimeStamp(Me.RefundFlags.m_dtTimeSelected, True) & "</EventTimestamp>" & lf)
                objStr.Append(szTabs & "<EventCategory>4</EventCategory>" & lf)
                objStr.Append(szTabs & "<EventType>" & CStr(eUemlEventTypes.eErrorCorrection) & "</EventType>" & lf)
                objStr.Append(szTabs & "<Where>" & System.Security.SecurityElement.Escape(objThisEcr.Description) & "</Where>" & lf)
                If objFinalClerk IsNot Nothing Then
                    objStr.Append(szTabs & "<Who>" & System.Security.SecurityElement.Escape(objFinalClerk.Description) & "</Who>" & lf)
                End If

                objStr.Append(szTabs & "<UemlMetadata>" & lf)

                ' Write actual metadata here.
                objStr.Append(szTabs & "<rt:UemlRetail>" & lf)
                If Me.RefundFlags.m_lSelectedReason > 0 Then
                    objReasonRec = objReason.FindCache(cReasonCodes.eReasonCodes.eRefundReasons, CLng(Me.RefundFlags.m_lSelectedReason))
                    If objReasonRec IsNot Nothing Then
                        objStr.Append(szTabs & "<rt:Reason>" & objReasonRec.Description & "</rt:Reason>" & lf)
                    End If
                End If
                objStr.Append(szTabs & "<rt:ClerkId>" & CStr(Me.RefundFlags.m_lClerkManagerOverride) & "</rt:ClerkId>" & lf)
                objStr.Append(szTabs & "<rt:TillId>" & CStr(objThisEcr.EcrNo) & "</rt:TillId>" & lf)
                objStr.Append(szTabs & "<rt:ManagerName>" & System.Security.SecurityElement.Escape(objManagerRec.Description) & "</rt:ManagerName>" & lf)
                objStr.Append(szTabs & "<rt:ReceiptNumber>" & CStr(lCurrentTransNo) & "</rt:ReceiptNumber>" & lf)
                objStr.Append(szTabs & "</rt:UemlRetail>" & lf)

                objStr.Append(szTabs & "</UemlMetadata>" & lf)
                objStr.Append(szTabs & "</UemlEvent>" & lf)
            End If
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''
        objStr.Append("</UemlEvents>" & lf)
        Return objStr.ToString()
    End Function

#End Region

#Region "Add an age verify line to the transaction"

    Public Function AddAgeVerifyLine(ByVal objJournal As CustomControl.CustomJournal, _
                               ByVal szCurrSymbol As String, _
                               ByVal lAgeChecked As Integer, _
                               ByVal bWasOldEnough As Boolean, _
                               ByVal objClerk As cClerkRec, _
                               ByVal objThisEcr As cECRRec, _
                               ByRef objRearForm As CustomControl.frmRearScreen, _
                               ByVal objRearDisplay As cRearDisplay, _
                               ByVal objSalesBroadcast As cSalesBroadcast, _
                               ByVal objCCTV As cCCTVDevice, _
                               ByVal lClerkManagerOverride As Long) As cTransItem

        ' NOTE: If the type of line is changed here also change cTransaction.IsBeginType().

        Me.ClearJournalProc(objJournal, objRearForm)
        ' The journal is cleared first. Then any pending pickup marker is written so it lands
        ' before this line, and the journal is refilled if flagged. Both flags are cleared after
        ' use, so each runs once.
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            Me.FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        ' Add scan ID taken line.
        Dim objThisItem As New cTransItem
        objThisItem.SetEcrDetails(objThisEcr)

        ' bWasOldEnough only picks the line type. The line is recorded either way.
        If bWasOldEnough Then
            objThisItem.LineType = cTransItem.eLineTypes.eAgeVerifyedLine
        Else
            objThisItem.LineType = cTransItem.eLineTypes.eAgeNotVerifyedLine
        End If
        ' Record how many years the patron is (if anymore).
        ' We will add any years.
        objThisItem.Offset = lAgeChecked

        objThisItem.TotalValue = 0.0#
        objThisItem.Description = "Age Verify"

        objThisItem.Quantity = 1

        objThisItem.StockQuantity = 1.0#
        objThisItem.SalesGroup = 0
        ' The line is hidden on the journal and added without a journal or rear display, so the
        ' check is recorded but not shown.
        objThisItem.HiddenOnJournal = True
        objThisItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
        objThisItem.ClerkManagerOverride = lClerkManagerOverride
        objThisItem.LineSalesMode = Me.GetLineSalesMode(objClerk)

        ' 9771 If a refund then update the type accordingly.
        objThisItem.LineSalesType = Me.GetLineSalesType

        ' The line cannot be error corrected, so the age check stays on record.
        objThisItem.AllowErrorCorrect = False
        ' Do not show a QTY/value for this item on the ECRs
        objThisItem.QuantityColoumHidden = True
        objThisItem.ValueColoumHidden = True

        ' Price level
        objThisItem.PriceLevel = Me.PriceLevel

        ' Tell line broadcast server (if enabled).
        Me.PushSales(objSalesBroadcast, objCCTV, objThisItem, 0, False, Me.WastageFlags.IsWastage)

        ' Add a copy of transaction to our collection.
        Me.AddItemToCollection(objThisItem.Quantity, _
                                           objThisItem.StockQuantity, _
                                           objThisItem.TotalValueIgnoreComps, _
                                           objThisItem, String.Empty, True, True, Nothing, Nothing, Nothing)

        Return objThisItem
    End Function

#End Region

#Region "Add the Print Check line."

    ''' <summary>
    ''' This method does not clear the journal or act on the pickup-marker and journal-refresh
    ''' flags. Any pending flag stays set for the next Add method that checks them.
    ''' </summary>
    Public Function AddPrintBillLine(objThisEcr As cECRRec, objClerk As cClerkRec) As cTransItem

        Dim objThisItem As New cTransItem
        objThisItem.SetEcrDetails(objThisEcr)
        objThisItem.LineType = cTransItem.eLineTypes.ePrintBill
        objThisItem.Offset = 0
        objThisItem.TotalValue = 0.0#
        objThisItem.Description = "PRINT_CHECK"
        objThisItem.Quantity = 1
        ' Stock quantity 0 means the line moves no stock. It is hidden on both journal and
        ' receipt.
        objThisItem.StockQuantity = 0.0#
        objThisItem.ItemPrice = 0.0#
        objThisItem.SalesGroup = 0
        objThisItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
        objThisItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
        objThisItem.LineSalesType = Me.GetLineSalesType
        objThisItem.AllowErrorCorrect = False
        ' Do not show a QTY/value for this item on the ECRs
        objThisItem.QuantityColoumHidden = True
        objThisItem.ValueColoumHidden = True
        objThisItem.PriceLevel = Me.PriceLevel
        objThisItem.HiddenOnJournal = True
        objThisItem.HiddenOnReceipt = True

        ' Tell line broadcast server (if enabled).
        Me.PushSales(Nothing, Nothing, objThisItem, 0, False, Me.WastageFlags.IsWastage)

        ' Add a copy of transaction to our collection.
        Me.AddItemToCollection(objThisItem.Quantity, _
                                objThisItem.StockQuantity, _
                                objThisItem.TotalValueIgnoreComps, _
                                objThisItem, String.Empty, True, True, Nothing, Nothing, Nothing)

        Return objThisItem
    End Function

#End Region

#Region "Add a free text line to the transaction"

    Public Function AddTextInfo(ByVal objJournal As CustomControl.CustomJournal, _
                                 ByVal szCurrSymbol As String, _
                                 ByVal szText As String, _
                                 ByVal objClerk As cClerkRec, _
                                 ByVal objThisEcr As cECRRec, _
                                 ByRef objRearForm As CustomControl.frmRearScreen, _
                                 ByVal objRearDisplay As cRearDisplay, _
                                 ByVal objSalesBroadcast As cSalesBroadcast, _
                                 ByVal objCCTV As cCCTVDevice) As cTransItem

        ' Same pre-steps as the age check line. Unlike the hidden lines, the journal, rear form
        ' and rear display are passed on when adding, so the text is shown.
        Me.ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            Me.FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objThisItem As New cTransItem
        objThisItem.SetEcrDetails(objThisEcr)
        objThisItem.LineType = cTransItem.eLineTypes.eTextInfo
        objThisItem.Offset = 0
        objThisItem.TotalValue = 0.0#
        ' The free text is stored as the description. The line has no value and moves no stock.
        objThisItem.Description = szText

        ' There is only 1 price for this item
        objThisItem.Quantity = 1
        objThisItem.StockQuantity = 0.0#
        objThisItem.ItemPrice = 0.0#


        objThisItem.SalesGroup = 0
        objThisItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
        objThisItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
        objThisItem.LineSalesType = Me.GetLineSalesType
        objThisItem.AllowErrorCorrect = False
        ' Do not show a QTY/value for this item on the ECRs
        objThisItem.QuantityColoumHidden = True
        objThisItem.ValueColoumHidden = True
        objThisItem.PriceLevel = Me.PriceLevel

        ' Tell line broadcast server (if enabled).
        Me.PushSales(objSalesBroadcast, objCCTV, objThisItem, 0, False, Me.WastageFlags.IsWastage)

        ' Add a copy of transaction to our collection.
        Me.AddItemToCollection(objThisItem.Quantity, _
                                objThisItem.StockQuantity, _
                                objThisItem.TotalValueIgnoreComps, _
                                objThisItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        Return objThisItem
    End Function

#End Region

#Region "Add Clockon/clockoff info to the transaction."

    Public Function AddClockOnClockOffInfo(ByVal objClerk As cClerkRec, _
                                           ByVal objThisEcr As cECRRec, _
                                           ByVal dtTime As Date, _
                                           ByVal lJobCode As Long, _
                                           ByVal szDesc As String, _
                                           ByVal eType As cTransItem.eLineTypes, _
                                           ByVal szEmployeeNo As String) As cTransItem

        ' Add item to the end of the collection
        Dim objThisItem As New cTransItem
        ' The line's time is the given dtTime, not the moment it is added.
        objThisItem.SetDateTimeSold(dtTime)
        objThisItem.SetEcrDetails(objThisEcr)
        objThisItem.LineType = eType
        objThisItem.Offset = 0
        objThisItem.TotalValue = 0.0#
        objThisItem.Description = szDesc
        objThisItem.Quantity = 1
        objThisItem.StockQuantity = 0.0#
        objThisItem.ItemPrice = 0.0#
        ' The job code is kept in SalesGroup. CInt throws OverflowException if lJobCode is outside
        ' the Integer range.
        objThisItem.SalesGroup = CInt(lJobCode)
        objThisItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
        ' Clock on and clock off lines set LineSalesType and leave LineSalesMode unset. Any other
        ' type gets the clerk's sales mode and leaves LineSalesType at its default.
        Select Case eType
            Case cTransItem.eLineTypes.eClockOn
                objThisItem.LineSalesType = cTransItem.eLineSaleType.eClockOn
            Case cTransItem.eLineTypes.eClockOff
                objThisItem.LineSalesType = cTransItem.eLineSaleType.eClockOff
            Case Else
                objThisItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
        End Select

        objThisItem.AllowErrorCorrect = False
        ' Do not show a QTY/value for this item on the ECRs
        objThisItem.QuantityColoumHidden = True
        objThisItem.ValueColoumHidden = True
        objThisItem.PriceLevel = Me.PriceLevel


        ' Get decimalised time string in stringdata1
        objThisItem.StringData1 = cUtilities.FormatDateTime(dtTime)
        ' The employee number is kept in CardNoUsed. This method touches no journal and does not
        ' call PushSales.
        objThisItem.CardNoUsed = szEmployeeNo

        ' Add a copy of transaction to our collection.
        Me.AddItemToCollection(objThisItem.Quantity, _
                                objThisItem.StockQuantity, _
                                objThisItem.TotalValueIgnoreComps, _
                                objThisItem, String.Empty, True, True, Nothing, Nothing, Nothing)

        Return objThisItem
    End Function

#End Region

#Region "Add a loyalty card bonus item to the visible transaction list"

    Public Function AddLoyaltyBonusItem(ByVal objJournal As CustomControl.CustomJournal, _
                                        szCurrencySymbol As String, _
                                        ByVal objClerk As cClerkRec, _
                                        ByVal objThisEcr As cECRRec, _
                                        ByRef objRearForm As CustomControl.frmRearScreen, _
                                        ByVal objRearDisplay As cRearDisplay, _
                                        ByVal bHideOnJournal As Boolean, _
                                        ByVal objSalesBroadcast As cSalesBroadcast, _
                                        ByVal objCCTV As cCCTVDevice, _
                                        ByVal lBonusOfferNo As Long, _
                                        ByVal szDesc As String, _
                                        ByVal lBonusPoints As Long, _
                                        ByVal dCashValue As Double, _
                                        ByVal dBaseCashValue As Double) As cTransItem

        Me.ClearJournalProc(objJournal, objRearForm)
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If m_bRefreshJournalOnNextKey Then
            Me.FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objLastCard As cTransactionItems.cLoyaltyInfo = Me.GetLastLoyaltyCard()

        ' With no loyalty card nothing is added or broadcast and Nothing is returned, so callers
        ' must check the result.
        Dim objThisItem As cTransItem = Nothing

        ' We should ALWAYS have a card if we are in here.
        If objLastCard IsNot Nothing Then
            objThisItem = New cTransItem
            objThisItem.LineType = cTransItem.eLineTypes.eLoyaltyBonusItem
            ' TotalValue below holds bonus points, not money. The cash value goes in ItemPrice and
            ' the base cash value in PluWeight.
            objThisItem.FormatValueAsLong = True

            objThisItem.SetEcrDetails(objThisEcr)

            ' Take the card number and customer no from the bonus card(s)
            If objLastCard IsNot Nothing Then
                ' Offset is overwritten with the bonus offer number further down. The customer
                ' number survives in CustomerNo and LongData1.
                objThisItem.Offset = objLastCard.m_lCustomerNo
                objThisItem.CardNoUsed = objLastCard.CardNo
                objThisItem.SchemeNoUsed = objLastCard.m_lSchemeNo
                objThisItem.CustomerNo = objLastCard.m_lCustomerNo
                ' Only set the cards off line flag and type
                objThisItem.OffLine = objLastCard.m_bOffLine
                objThisItem.OffLineSchemeType = objLastCard.m_bOffLineSchemeType
                ' Longdata 1 stores the customer no associated with the item at time of transaction for loyalty
                objThisItem.LongData1 = objLastCard.m_lCustomerNo
            End If

            objThisItem.QuantityColoumHidden = True

            ' Store the Bonus Offer No
            objThisItem.Offset = lBonusOfferNo

            objThisItem.Description = szDesc
            ' There is only 1 price for this item
            objThisItem.Quantity = 1
            objThisItem.StockQuantity = 1.0#

            ' Store the Bonus points here
            objThisItem.TotalValue = lBonusPoints
            ' Store the bonus item's cash value here
            objThisItem.ItemPrice = dCashValue
            ' Store the bonus item's base cash value here
            objThisItem.PluWeight = dBaseCashValue

            objThisItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
            objThisItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
            ' 9771 If a refund then update the type accordingly.
            objThisItem.LineSalesType = Me.GetLineSalesType
            objThisItem.AllowErrorCorrect = False
            ' Bonus item are not sold for CASH
            objThisItem.AddToSubTotal = False


            objThisItem.PriceLevel = Me.PriceLevel

            ' The till's default seating area is used when the transaction has none.
            If Me.SeatingArea > 0 Then
                objThisItem.SeatingArea = Me.SeatingArea
            Else
                objThisItem.SeatingArea = objThisEcr.DefaultSeatArea
            End If

            ' bHideOnJournal only hides the line. The journal is still passed when the line is
            ' added.
            If bHideOnJournal Then
                objThisItem.HiddenOnJournal = True
            End If

            ' Tell line broadcast server (if enabled).
            Me.PushSales(objSalesBroadcast, objCCTV, objThisItem, 1, False, Me.WastageFlags.IsWastage)

            ' Add a copy of transaction to our collection.
            Me.AddItemToCollection(objThisItem.Quantity, _
                                    objThisItem.StockQuantity, _
                                    objThisItem.TotalValueIgnoreComps, objThisItem, String.Empty, True, True, objJournal, Nothing, Nothing)

        End If

        Return objThisItem
    End Function

#End Region

End Class
