' Builds the JSON order document for one transaction position, taking header fields from the
' sale's own properties and the caller's arguments and then writing a set of named item arrays.
' Lines from the matching transaction group go through a cPluConsolidator in up to three batches:
' the lines already in the sale, the caller's new lines, and the caller's removal lines that are
' no longer in the sale, which are marked as system corrected. The consolidated records are sorted
' by line type into separate lists. Each list is written as its own array through
' CreateOrderItemJSON or CreateOrderJsonBlock, and every call gets the same adjustment-key table.
' Caller-supplied errors are appended last, and the whole text is returned as one string with szLF
' after each field.
Imports System.Text
Imports System.Web
Imports EposDatabase.cTransactionItems
Imports EposDatabase.cTransaction
Imports EposDatabase.cPluConsolidator
Imports System.Xml.Serialization
Imports Newtonsoft.Json

'''<summary>The Transaction class is the top level of the database hierachy. It includes all the information 
'''that needs to be settled together.</summary>
Partial Public Class cTransaction

#Region "WebOrderInfo"

    ''' <summary>
    ''' Returns an empty string when m_collTransactions is Nothing or no group matches iTransPOS;
    ''' otherwise it returns one JSON object for each matching group. The Length of szOrderID,
    ''' szPosVersion, szPrintText and szDeviceID is read without a Nothing check, so callers must
    ''' pass empty strings rather than Nothing. szLF ends every field, so vbCrLf gives one field per
    ''' line and an empty string gives compact text. arrRemoveItems is changed in place: any key
    ''' still found in the sale is taken out of the caller's table.
    ''' </summary>
    Public Function CreateOrderJSON(ByVal szOrderID As String, ByVal szPrimaryUserId As String, ByVal iTransPOS As Integer, ByVal szIBSOrderID As String,
                                    ByVal szPepperLocationID As String, ByVal szLF As String,
                                    ByVal arrNewItems As ArrayList,
                                    ByVal bISOpen As Boolean, ByVal bAllDeleted As Boolean,
                                    ByVal arrRemoveItems As Hashtable, ByVal iOrderType As Integer, ByVal eTrackType As eTrackType,
                                    ByVal lTrackOffset As Long, ByVal szDeviceID As String, ByVal eKioskOrderStatus As cKioskOrders.cKioskOrdersRec.eStatusCode, ByVal szPosVersion As String,
                                    ByVal szPrintText As String, ByVal arrErrors As List(Of JsonErrorsItem)) As String

        ' Order type 3 fills in missing identifiers: an empty szOrderID becomes LongGUID and an
        ' empty szIBSOrderID becomes TransactionGUID, so id and ibsid both carry a value. For
        ' other order types an empty szOrderID just leaves the id field out.
        If iOrderType = 3 Then
            If szOrderID.Length = 0 Then szOrderID = LongGUID
            If szIBSOrderID.Length = 0 Then szIBSOrderID = TransactionGUID
        End If

        Dim sb As New StringBuilder("")
        If iOrderType = 1 Then
            If szPrimaryUserId IsNot Nothing Then
                If szPrimaryUserId.Length > 0 Then
                End If
            End If
        End If
        ' sbTmp is reused for every array section below. Each section sets its Length to 0 before
        ' collecting entries, so the comma test inside a section only sees that section's own
        ' entries.
        Dim sbTmp As New StringBuilder("")
        If m_collTransactions IsNot Nothing Then
            ' Every group whose TransPos equals iTransPOS produces its own complete object, which
            ' is appended to sb; Nothing entries in the collection are skipped.
            For Each TransactionItem As cTransactionItems In m_collTransactions.Items()
                If TransactionItem Is Nothing Then Continue For
                If TransactionItem.TransPos = iTransPOS Then
                    ' Totals are read once for each matching group. Worked example: a sale total
                    ' of 15.456 with 10 taken gives saletotal 15.46 and amountdue 5.46. Math.Round
                    ' to two places is applied separately to the total and to the difference,
                    ' while amountpaid is written unrounded.
                    Dim GetTotalsResult = GetTotalsByTransPOS(iTransPOS)
                    Dim dTotalPaid As Double = GetTotalsResult.m_dTotalTakings
                    Dim dAmountDue As Double = Math.Round(GetTotalsResult.m_dSaleTotal - dTotalPaid, 2)
                    Dim dSaleTotal As Double = Math.Round(GetTotalsResult.m_dSaleTotal, 2)
                    'Cache which adjustments are present
                    Dim arrAdds As New Hashtable
                    ' arrAdds starts empty for each group. It is filled with adjustment line keys
                    ' while the consolidated records are sorted, and that sorting finishes before
                    ' any CreateOrderItemJSON call, so every call sees the full set of keys.
                    arrAdds.Clear()
                    ' The opening brace is written here and the matching closing brace comes after
                    ' all sections. Header fields pass True as the last AddJSONField argument,
                    ' while the array bracket tokens below pass False.
                    sb.Append("{" & szLF)
                    If szOrderID.Length > 0 Then
                        ' An id made only of digits is written with False as the third argument,
                        ' the same choice used for numeric fields. So 12345 goes out the way
                        ' numbers do, while A12-7 goes out the way the other text fields do.
                        If cUtilities.AllNumbers(szOrderID) Then
                            sb.Append(cUtilities.AddJSONField("id", szOrderID, False, True) & szLF)
                        Else
                            sb.Append(cUtilities.AddJSONField("id", szOrderID, True, True) & szLF)
                        End If
                    End If
                    ' ibsid is always written as text, even when it is empty for order types other
                    ' than 3.
                    sb.Append(cUtilities.AddJSONField("ibsid", szIBSOrderID, True, True) & szLF)
                    If szPosVersion.Length > 0 Then
                        sb.Append(cUtilities.AddJSONField("version", szPosVersion, True, True) & szLF)
                    End If

                    ' The primary user is left out when it is Nothing, empty or the value "0".
                    If szPrimaryUserId IsNot Nothing Then
                        If szPrimaryUserId <> "0" Then
                            If szPrimaryUserId.Length > 0 Then
                                sb.Append(cUtilities.AddJSONField("primaryUserId", szPrimaryUserId, True, True) & szLF)
                            End If
                        End If
                    End If

                    If szPepperLocationID IsNot Nothing Then
                        If szPepperLocationID.Length > 0 Then
                            sb.Append(cUtilities.AddJSONField("locationId", szPepperLocationID, True, True) & szLF)
                        End If
                    End If
                    ' amountpaid is the group's total takings exactly as returned, without
                    ' rounding. orderstatus passes the kiosk status enum with False as the third
                    ' argument, like the other non-text fields.
                    sb.Append(cUtilities.AddJSONField("transactionpos", iTransPOS, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("amountpaid", dTotalPaid, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("orderstatus", eKioskOrderStatus, False, True) & szLF)

                    sb.Append(cUtilities.AddJSONField("saletotal", dSaleTotal, False, True) & szLF)
                    ' A negative amount due means more was taken than the sale total. Worked
                    ' example: a total of 12.50 with 20.00 paid gives -7.50. That value is written
                    ' as-is on a refund and as 0 on an ordinary sale, so only refunds report a
                    ' negative balance.
                    If dAmountDue < 0 Then
                        If RefundFlags.IsRefund Then
                            sb.Append(cUtilities.AddJSONField("amountdue", dAmountDue, False, True) & szLF)
                        Else
                            sb.Append(cUtilities.AddJSONField("amountdue", 0, False, True) & szLF)
                        End If
                    Else
                        sb.Append(cUtilities.AddJSONField("amountdue", dAmountDue, False, True) & szLF)
                    End If
                    ' printtext is written only when the caller supplies non-empty text.
                    If szPrintText.Length > 0 Then
                        sb.Append(cUtilities.AddJSONField("printtext", szPrintText, True, True) & szLF)
                    End If

                    'Ensure we add the Clerkid created and the name they were saved with
                    If ClerkCreatedSale > 0 Then
                        ' The clerk is looked up in the clerk cache. If the id is not found there,
                        ' neither clerkid nor clerkname is written, so the two fields appear
                        ' together or not at all.
                        Dim Clerks As New cClerk
                        Dim Clerk As cClerkRec = Clerks.FindCache(ClerkCreatedSale)
                        If Clerk IsNot Nothing Then
                            sb.Append(cUtilities.AddJSONField("clerkid", ClerkCreatedSale, False, True) & szLF)
                            sb.Append(cUtilities.AddJSONField("clerkname", Clerk.Description, True, True) & szLF)
                        End If
                    End If
                    sb.Append(cUtilities.AddJSONField("isOpen", bISOpen, False, True) & szLF)
                    'Number of covers
                    sb.Append(cUtilities.AddJSONField("covers", Covers(False), False, True) & szLF)
                    ' integratorId is written only when non-empty. The fields after it, from
                    ' billno through tablebookingid, are written every time.
                    If IntegratorId.Length > 0 Then
                        sb.Append(cUtilities.AddJSONField("integratorId", IntegratorId, True, True) & szLF)
                    End If
                    sb.Append(cUtilities.AddJSONField("billno", BillNo, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("poslocation", Location, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("isTraining", TrainingTrack, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("serviceChargeRemoved", ServiceChargeRemoved, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("isRefund", RefundFlags.IsRefund, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("ordertype", iOrderType, False, True) & szLF)
                    ' The bill print time is formatted through MakeJSONDateTime and then written
                    ' as a text field.
                    sb.Append(cUtilities.AddJSONField("billprinttime",
                                                      cUtilities.MakeJSONDateTime(BillPrintTime, True), True, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("mincookingtimemins", MinCookingTimeMins, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("confirmonpos", ConfirmOnPos, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("seatingarea", SeatingArea, False, True) & szLF)
                    sb.Append(cUtilities.AddJSONField("tablebookingid", ResCheckID, True, True) & szLF)
                    ' deviceid is left out when the caller passes an empty device id.
                    If szDeviceID.Length > 0 Then sb.Append(cUtilities.AddJSONField("deviceid", szDeviceID, True, True) & szLF)
                    ' A track type of eNone in the argument means the sale's own TrackType is
                    ' used. Any other value overrides it.
                    If eTrackType <> cTransaction.eTrackType.eNone Then
                        sb.Append(cUtilities.AddJSONField("tracktype", eTrackType, False, True) & szLF)
                    Else
                        sb.Append(cUtilities.AddJSONField("tracktype", TrackType, False, True) & szLF)
                    End If
                    ' A zero lTrackOffset falls back to the sale's own Offset, so a caller cannot
                    ' send zero in place of a non-zero Offset.
                    If lTrackOffset <> 0 Then
                        sb.Append(cUtilities.AddJSONField("trackoffset", lTrackOffset, False, True) & szLF)
                    Else
                        sb.Append(cUtilities.AddJSONField("trackoffset", Offset, False, True) & szLF)
                    End If

                    If WebOrderDisplayNo.Length > 0 Then
                        sb.Append(cUtilities.AddJSONField("weborderdisplayno", WebOrderDisplayNo, True, True) & szLF)
                    End If
                    If WebOrderName.Length > 0 Then
                        sb.Append(cUtilities.AddJSONField("webordername", WebOrderName, True, True) & szLF)
                    End If
                    If WebOrderPhone.Length > 0 Then
                        sb.Append(cUtilities.AddJSONField("weborderphone", WebOrderPhone, True, True) & szLF)
                    End If
                    ' webordertype is left out only for the invalid enum value; any other value is
                    ' written.
                    If WebOrderType <> cTransaction.eNumWebOrderType.ecWebOrderInvalid Then
                        sb.Append(cUtilities.AddJSONField("webordertype", WebOrderType, False, True) & szLF)
                    End If
                    ' Collection times in the year 1900 or earlier, such as a DateTime left at
                    ' year 1, count as not set and are left out. Each bound is checked on its own,
                    ' so one can appear without the other.
                    If WebOrderCollectionTimeFrom.Year > 1900 Then
                        sb.Append(cUtilities.AddJSONField("webordertimefrom", cUtilities.MakeJSONDateTime(WebOrderCollectionTimeFrom, True), True, True) & szLF)
                    End If
                    If WebOrderCollectionTimeTo.Year > 1900 Then
                        sb.Append(cUtilities.AddJSONField("webordertimeto", cUtilities.MakeJSONDateTime(WebOrderCollectionTimeTo, True), True, True) & szLF)
                    End If
                    ' tmpSb holds one entry at a time for the payment and error arrays. This lets
                    ' an entry that produces no text be skipped without leaving a stray comma.
                    Dim tmpSb As New StringBuilder("")
                    'Add the different consolidated payment types
                    Dim oConsolidator As New cPluConsolidator(True, False, False, True, False, False)
                    ' First batch: every line already in the group. When a line's key is also in
                    ' arrRemoveItems, it is taken out of that caller-owned table, so only removals
                    ' no longer present in the sale are left for the third batch.
                    For Each TransactionItem2 As cTransItem In TransactionItem.Items.Items()
                        oConsolidator.ProcessItem(TransactionItem2)
                        If arrRemoveItems IsNot Nothing AndAlso arrRemoveItems.ContainsKey(TransactionItem2.PepperLineKey) Then
                            arrRemoveItems.Remove(TransactionItem2.PepperLineKey)
                        End If
                    Next
                    oConsolidator.CompleteItemBasket()

                    ' Second batch: the caller's new lines, which are not part of the group's own
                    ' Items. A missing or empty list skips this batch and its CompleteItemBasket
                    ' call.
                    If arrNewItems IsNot Nothing Then
                        If arrNewItems.Count > 0 Then
                            For Each NewItem As cTransItem In arrNewItems
                                oConsolidator.ProcessItem(NewItem)
                            Next
                            oConsolidator.CompleteItemBasket()
                        End If
                    End If

                    'Add the items that have the changed using the oConsolidator library which
                    'will remove the items.
                    If arrRemoveItems IsNot Nothing Then
                        If arrRemoveItems.Count > 0 Then
                            Dim tmpEnum As IDictionaryEnumerator = arrRemoveItems.GetEnumerator()
                            While tmpEnum.MoveNext()
                                Dim entry As System.Collections.DictionaryEntry = tmpEnum.Current
                                Dim oTransItem As cTransItem = CType(entry.Value, cTransItem)
                                ' Each leftover removal line is processed. When ProcessItem
                                ' returns a record, that record's TransactionItem is set to
                                ' eSystemCorrected; a Nothing result leaves the line unmarked. The
                                ' loop only reads the table, so no entry is added or removed while
                                ' enumerating.
                                Dim TmpItem As cPluConsolidator.cPluRec = oConsolidator.ProcessItem(oTransItem)
                                If TmpItem IsNot Nothing Then
                                    TmpItem.TransactionItem.CorrectedStatus = cTransItem.eCorrectionType.eSystemCorrected
                                End If
                            End While
                            oConsolidator.CompleteItemBasket()
                        End If
                    End If

                    ' When the consolidator returns no list, every item section is skipped,
                    ' including the adjustment and payment arrays, but caller errors are still
                    ' added.
                    Dim arrRecs As ArrayList = oConsolidator.Items
                    Dim sbXML2 As New StringBuilder("")
                    If arrRecs IsNot Nothing Then
                        Dim arrPlus As New ArrayList
                        Dim arrMedia As New ArrayList
                        Dim arr5LoyaltyCustomers As New ArrayList
                        Dim arrPepperCustomers As New ArrayList
                        Dim arrAtreemoCustomers As New ArrayList
                        Dim arrAgeVerify As New ArrayList
                        Dim arrTableCodes As New ArrayList
                        Dim arrLoyaltyCustomer As New ArrayList
                        Dim arrAdjustments As New ArrayList
                        Dim arrTotalTakings As New ArrayList
                        Dim arrReceiptText As New ArrayList
                        Dim arrKPText As New ArrayList
                        Dim arrEagleEyeRewardCustomer As New ArrayList
                        Dim arrEagleEyeStampCustomer As New ArrayList
                        Dim arrDRSItems As New ArrayList
                        Dim arrCharityDonations As New ArrayList

                        ' Each consolidated record is routed by line type into one list. Gratuity
                        ' and tip lines share the tips list, change lines join media in
                        ' paymentitems, and both age verification types share one list. A line of
                        ' an unlisted type is kept among the sale items only when AddToSubTotal is
                        ' set; otherwise it is dropped.
                        For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrRecs
                            Select Case RecLine.TransItem.LineType
                                Case cTransItem.eLineTypes.ePLU : arrPlus.Add(RecLine)
                                Case cTransItem.eLineTypes.eEFTGratuity, cTransItem.eLineTypes.eTip : arrTotalTakings.Add(RecLine)
                                Case cTransItem.eLineTypes.eReceiptFooterTextInfo : arrReceiptText.Add(RecLine)
                                Case cTransItem.eLineTypes.eKPFooterTextInfo : arrKPText.Add(RecLine)
                                Case cTransItem.eLineTypes.eEFTCharityDonation : arrCharityDonations.Add(RecLine)
                                Case cTransItem.eLineTypes.eAdjustment
                                    arrAdjustments.Add(RecLine)
                                    'If the adjusment number is present then, store it, so that
                                    'we can delete the ones that have been modified.
                                    'This tells us which ones have been changed, removed or are new.
                                    If arrAdds.ContainsKey(RecLine.TransItem.PepperLineKey) Then Continue For
                                    ' The ContainsKey test before this line matters because
                                    ' Hashtable.Add throws on a duplicate key. A repeated
                                    ' adjustment key is still listed in arrAdjustments, but it is
                                    ' stored here only once, with Nothing as its value.
                                    arrAdds.Add(RecLine.TransItem.PepperLineKey, Nothing)
                                Case cTransItem.eLineTypes.eMedia : arrMedia.Add(RecLine)
                                Case cTransItem.eLineTypes.eChangeLine : arrMedia.Add(RecLine)
                                Case cTransItem.eLineTypes.e5LoyaltyCustomer : arr5LoyaltyCustomers.Add(RecLine)
                                Case cTransItem.eLineTypes.eAtreemoCustomer : arrAtreemoCustomers.Add(RecLine)
                                Case cTransItem.eLineTypes.eEagleEyeRewardCard : arrEagleEyeRewardCustomer.Add(RecLine)
                                Case cTransItem.eLineTypes.eEagleEyeStampCard : arrEagleEyeStampCustomer.Add(RecLine)
                                Case cTransItem.eLineTypes.eAgeNotVerifyedLine : arrAgeVerify.Add(RecLine)
                                Case cTransItem.eLineTypes.eAgeVerifyedLine : arrAgeVerify.Add(RecLine)
                                Case cTransItem.eLineTypes.eTableCode : arrTableCodes.Add(RecLine)
                                Case cTransItem.eLineTypes.eLoyaltyCustomer : arrLoyaltyCustomer.Add(RecLine)
                                Case cTransItem.eLineTypes.eDrsItem : arrDRSItems.Add(RecLine)
                                Case cTransItem.eLineTypes.ePepperCustomer 'Cannot call this command again
                                Case Else : If RecLine.TransItem.AddToSubTotal Then arrPlus.Add(RecLine)
                            End Select
                        Next

                        ' Sections are joined by writing a comma before a section only when sbXML2
                        ' already holds text, so the first section carries no leading comma.
                        ' Entries within a section are joined by the same rule through sbTmp.
                        If arrPlus.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then
                                sbXML2.Append(",")
                            End If
                            sbXML2.Append(cUtilities.AddJSONField("transactionitems", "[", False, False) & szLF)
                            ' Entries keep the consolidator's order. bAllDeleted, the order type
                            ' and the position go to every call, so the item writer sees the same
                            ' context as the header.
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrPlus
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next

                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If
                        ' Unlike most lists, adjustmentitems is written even when it has no
                        ' entries, giving an empty array. Readers therefore always get this key
                        ' whenever the consolidator returned a list.
                        sbTmp.Length = 0
                        If sbXML2.Length > 0 Then
                            sbXML2.Append(",")
                        End If
                        sbXML2.Append(cUtilities.AddJSONField("adjustmentitems", "[", False, False) & szLF)
                        For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrAdjustments
                            If sbTmp.Length > 0 Then sbTmp.Append(",")
                            'Get the correct items that are new,changed/removed.
                            sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                        Next

                        sbXML2.Append(sbTmp.ToString())
                        sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)

                        ' Gratuity and tip lines go out under tips, through the same per-item call
                        ' as the sale items.
                        If arrTotalTakings.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then sbXML2.Append(",")
                            sbXML2.Append(cUtilities.AddJSONField("tips", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrTotalTakings
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        ' Charity donations go through CreateOrderJsonBlock, which gets the same
                        ' section builder, line ending, adjustment keys and flags that the inline
                        ' loops pass to CreateOrderItemJSON.
                        CreateOrderJsonBlock("charitydonations", arrCharityDonations, sbXML2, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS)

                        If arrReceiptText.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then
                                sbXML2.Append(",")
                            End If
                            sbXML2.Append(cUtilities.AddJSONField("receipttext", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrReceiptText
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        If arrKPText.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then
                                sbXML2.Append(",")
                            End If
                            sbXML2.Append(cUtilities.AddJSONField("kptext", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrKPText
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        If arr5LoyaltyCustomers.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then sbXML2.Append(",")
                            sbXML2.Append(cUtilities.AddJSONField("5loyaltycustomers", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arr5LoyaltyCustomers
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        If arrPepperCustomers.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then sbXML2.Append(",")
                            sbXML2.Append(cUtilities.AddJSONField("peppercustomers", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrPepperCustomers
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        If arrAtreemoCustomers.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then sbXML2.Append(",")
                            sbXML2.Append(cUtilities.AddJSONField("atreemocustomers", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrAtreemoCustomers
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        ' Both card line types go through CreateOrderJsonBlock in the same way as
                        ' the charity donations, each under its own key.
                        CreateOrderJsonBlock("eagleEyeRewardCustomers", arrEagleEyeRewardCustomer, sbXML2, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS)

                        CreateOrderJsonBlock("eagleEyeStampCustomers", arrEagleEyeStampCustomer, sbXML2, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS)

                        If arrTableCodes.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then sbXML2.Append(",")
                            sbXML2.Append(cUtilities.AddJSONField("tablecodes", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrTableCodes
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        If arrLoyaltyCustomer.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then sbXML2.Append(",")
                            sbXML2.Append(cUtilities.AddJSONField("pelvivioloyalty", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrLoyaltyCustomer
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        ' Lines of type eDrsItem are written under drsCharges, and the section is
                        ' left out when there are none.
                        If arrDRSItems.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then sbXML2.Append(",")
                            sbXML2.Append(cUtilities.AddJSONField("drsCharges", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrDRSItems
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        ' Verified and not-verified lines share the ageverification array, in the
                        ' order the consolidator returned them.
                        If arrAgeVerify.Count > 0 Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then
                                sbXML2.Append(",")
                            End If
                            sbXML2.Append(cUtilities.AddJSONField("ageverification", "[", False, False) & szLF)
                            For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrAgeVerify
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                'Get the correct items that are new,changed/removed.
                                sbTmp.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            Next
                            sbXML2.Append(sbTmp.ToString())
                            sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                        End If

                        ' The spend limit is taken straight from the transaction for this position
                        ' rather than from the consolidated records. It is written as a single
                        ' object, not an array, and its warnatpercent value comes from the line's
                        ' SalesGroup field.
                        Dim oTrackSpendLimit As cTransItem = GetLineItemWithTransPOS(cTransItem.eLineTypes.eTrackSpendLimit, iTransPOS)
                        If oTrackSpendLimit IsNot Nothing Then
                            sbTmp.Length = 0
                            If sbXML2.Length > 0 Then sbXML2.Append(",")
                            sbTmp.Append(cUtilities.AddJSONField("trackspendlimit", "{", False, False) & szLF)
                            sbTmp.Append(cUtilities.AddJSONField("linekey", oTrackSpendLimit.PepperLineKey, True, True) & szLF)
                            sbTmp.Append(cUtilities.AddJSONField("totalvalue", oTrackSpendLimit.TotalValue, False, True) & szLF)
                            sbTmp.Append(cUtilities.AddJSONField("warnatpercent", oTrackSpendLimit.SalesGroup, False, True) & szLF)
                            ' OutputClerk is given sbTmp and the line, so anything it writes lands
                            ' inside this object ahead of the deleted field.
                            OutputClerk(sbTmp, oTrackSpendLimit, szLF)
                            ' When bAllDeleted is set, the object is marked deleted whatever the
                            ' line's own ErrorCorrected flag says.
                            If bAllDeleted Then
                                sbTmp.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, False) & szLF)
                            Else : sbTmp.Append(cUtilities.AddJSONField("deleted", oTrackSpendLimit.ErrorCorrected, False, False) & szLF)
                            End If
                            sbTmp.Append("}")
                            sbXML2.Append(sbTmp.ToString)
                        End If

                        ' paymentitems is written whenever the consolidator returned a list, even
                        ' as an empty array.
                        sbTmp.Length = 0
                        If sbXML2.Length > 0 Then sbXML2.Append(",")
                        sbXML2.Append(cUtilities.AddJSONField("paymentitems", "[", False, False) & szLF)
                        For Each RecLine As cPluConsolidator.cPluConsolidatedRec In arrMedia
                            tmpSb.Length = 0
                            'Get the correct items that are new,changed/removed.
                            tmpSb.Append(CreateOrderItemJSON(RecLine, szLF, arrAdds, bAllDeleted, iOrderType, iTransPOS))
                            ' An entry whose JSON comes back empty is skipped. Worked example:
                            ' three media lines where the second returns empty text give two
                            ' entries joined by one comma, with no dangling comma.
                            If tmpSb.Length > 0 Then
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                sbTmp.Append(tmpSb.ToString())
                            End If
                        Next
                        sbXML2.Append(sbTmp.ToString())
                        sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                    End If

                    ' Errors are written whether or not the consolidator produced records. Each
                    ' error supplies its own JSON through Json(szLF), and empty results are
                    ' skipped as in the payment section.
                    If arrErrors IsNot Nothing AndAlso arrErrors.Count > 0 Then
                        sbTmp.Length = 0
                        If sbXML2.Length > 0 Then
                            sbXML2.Append(",")
                        End If
                        sbXML2.Append(cUtilities.AddJSONField("errors", "[", False, False) & szLF)
                        For Each OrderError In arrErrors
                            tmpSb.Length = 0
                            tmpSb.Append(OrderError.Json(szLF))
                            If tmpSb.Length > 0 Then
                                If sbTmp.Length > 0 Then sbTmp.Append(",")
                                sbTmp.Append(tmpSb.ToString())
                            End If
                        Next
                        sbXML2.Append(sbTmp.ToString())
                        sbXML2.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                    End If
                    ' The header fields and all sections are joined, then the object is closed.
                    ' With several matching groups, the objects follow one another in sb with
                    ' nothing between them.
                    sb.Append(sbXML2.ToString())
                    sb.Append("}" & szLF)
                End If
            Next
        End If
        ' The result is an empty string when no group matched iTransPOS.
        Return sb.ToString()
    End Function
#End Region
End Class
