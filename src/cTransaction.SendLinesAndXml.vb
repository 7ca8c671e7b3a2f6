' Turns a transaction held by cTransaction into outgoing text: a receipt reference, a header
' record and journal lines whose fields are joined by ChrW(31), and XML fragments.
' DoCreateSendTransactionProc numbers each item line, adds discount and tax lines derived from
' each item, and puts the header from CreateJournalDataLine first; ReceiptRef supplies part of
' that header. CreateTransactionXML wraps XMLString's header elements and each item's own XML in a
' PosTransaction element. RoundDown and RoundAdjustmentVal round adjustment values to two places,
' using the method the adjustment record selects.
Imports System.Text

Partial Public Class cTransaction

    ''' <summary>
    ''' Joins fixed-width pieces: the configured location code padded to 4 digits, the ECR number
    ''' padded to 3, and the transaction number padded to 6. The transaction position follows
    ''' unpadded, then the formatted business date. E.g. location "12", ECR 5, transaction 123 and
    ''' position 1 give "0012" "005" "000123" "1" and then the date text. PadLeft never truncates,
    ''' so a longer value widens the reference, as does a position of 10 or more, and every later
    ''' piece shifts.
    ''' </summary>
    Public Function ReceiptRef(ByVal szLocation As String, ByVal iEcrNo As Integer, ByVal iTransactionPos As Integer, ByVal lCurrentTransNo As Long, ByVal dtBusinessDate As Date) As String

        Dim szECRNo As String = iEcrNo.ToString().PadLeft(3, "0"c)
        Dim szReceiptRef As String = cGlobalOptions.GetOption.LocationCode.PadLeft(4, "0"c) & szECRNo & lCurrentTransNo.ToString().PadLeft(6, "0"c) & iTransactionPos & cUtilities.FormatDateString(dtBusinessDate, True, "")

        Return szReceiptRef

    End Function


#Region "New Create Journal Line"


    ''' <summary>
    ''' Builds the transaction header record: the literal HDR tag followed by fields separated by
    ''' ChrW(31), the ASCII unit separator. Fields carry no names, so a reader can only tell them
    ''' apart by position; adding, removing or reordering one shifts every later field. The
    ''' multi-transaction flag is 1 when more than one transaction is held, and the last two fields
    ''' come from the fiscal data of the transaction group at iTransPos.
    ''' </summary>
    Public Function CreateJournalDataLine(ByVal objThisEcr As cECRRec, ByVal iTransPos As Integer, ByVal lCurrentTransNo As Long, ByVal iTotalLines As Integer, ByVal dPluTotal As Double, ByVal dDiscTotal As Double, _
                                              ByVal dTaxTotal As Double, ByVal dMediaTotal As Double, ByVal szLocation As String, lPagerNo As Long, eTransSaleMode As cTransItem.eLineSalesMode, bSalesByTransaction As Boolean, bFinal As Boolean, eTransSaleType As cTransItem.eLineSaleType) As String

        Dim szReceiptRef As String = ReceiptRef(cGlobalOptions.GetOption.LocationCode, objThisEcr.EcrNo, iTransPos, lCurrentTransNo, objThisEcr.BusinessDate)
        Dim bMultiTransaction As Boolean = False
        If Me.TransactionCount > 1 Then bMultiTransaction = True

        ' Fetched only for the fiscal QR code data and fiscal print message that close the record.
        Dim objTrans As cTransactionItems = GetTransactionObject(iTransPos)
        Dim az As String
        ' Numeric values such as the four totals are turned into text by concatenation, which uses
        ' the current culture, so the decimal separator follows the machine's regional settings.
        az = "HDR" & ChrW(31) & Me.TransactionGUID & ChrW(31) & "0" & ChrW(31) & lCurrentTransNo & ChrW(31) & iTotalLines & ChrW(31) & ResStatus & ChrW(31) & ResType & ChrW(31) & _
                ResCheckID & ChrW(31) & ResBookingRef & ChrW(31) & TrackType & ChrW(31) & Offset & ChrW(31) & _
             Covers(False) & ChrW(31) & BillNo.ToString & ChrW(31) & RefundFlags.RefundType & ChrW(31) & RefundFlags.m_lSelectedReason & ChrW(31) & _
             RefundFlags.m_lClerkManagerOverride & ChrW(31) & WastageFlags.m_lSelectedReason & ChrW(31) & cRecordset.BoolToInt(RecalledTransaction) & ChrW(31) & iTransPos & ChrW(31) & cRecordset.BoolToInt(bMultiTransaction) & ChrW(31) & _
             dPluTotal & ChrW(31) & dDiscTotal & ChrW(31) & _
             dTaxTotal & ChrW(31) & dMediaTotal & ChrW(31) & CustomerFeedBackID & ChrW(31) & szLocation & ChrW(31) & objThisEcr.EcrNo & ChrW(31) & Me.TransactionSaleType & ChrW(31) & _
             lPagerNo.ToString() & ChrW(31) & TrackNumber & ChrW(31) & TrackDescription & ChrW(31) & eTransSaleMode & ChrW(31) & cRecordset.BoolToInt(bSalesByTransaction) & ChrW(31) & cRecordset.BoolToInt(bFinal) & ChrW(31) & _
             szReceiptRef & ChrW(31) & WastageFlags.m_lSelectedReason & ChrW(31) & OriginalTransID & ChrW(31) & IntegratorId & ChrW(31) & OrderType & ChrW(31) & WebOrderType & ChrW(31) & WebOrderName & ChrW(31) & _
             objTrans.FiscalQrCodeDataString & ChrW(31) & objTrans.FiscalPrintMessage

        Return az
    End Function


    ''' <summary>
    ''' Produces the journal text for one transaction group: the header record first, then, for each
    ''' kept item, its own line followed by one discount line per live adjustment and one tax line
    ''' per tax rate. iLineCount, dItemDisc and dItemTax are ByRef. On return iLineCount is the next
    ''' free line number, and both totals have been increased, never reset, by what was written. An
    ''' empty arrItems returns the header alone. If arrItems has entries but every one is skipped,
    ''' the list comes back empty.
    ''' </summary>
    Private Function DoCreateSendTransactionProc(ByVal arrItems As ArrayList, szAppPath As String, ByVal objThisEcr As cECRRec, ByVal lCurrentTransNo As Long, ByRef iLineCount As Integer, ByVal iTotalLines As Integer, ByVal lTransactionReason As Long, ByVal iTransPos As Integer,
                                            ByVal bSplit As Boolean, ByVal dPluTotal As Decimal, ByVal dDiscTotal As Decimal, ByVal dTaxTotal As Decimal, ByVal dMediaTotal As Decimal, ByRef dItemDisc As Double, ByRef dItemTax As Decimal, szLocation As String, eTransSaleMode As cTransItem.eLineSalesMode, bSalesByTransaction As Boolean, bFinal As Boolean, lPagerNo As Long) As ArrayList

        Dim arrRet As New ArrayList


        ' Including-total passed on every line; a recalled transaction reports its recalled total
        ' instead of the current sale total.
        Dim dTransTotalInc As Decimal = 0.0

        If Me.RecalledTransaction = True Then
            dTransTotalInc = Me.RecalledSaleTotal(True, True)
        Else
            dTransTotalInc = Me.SaleTotal(True, True)
        End If

        If arrItems.Count > 0 Then

            Dim arrJournalLineItems As New ArrayList, arrAdjustmentLineItems As New ArrayList
            ' Line numbers already taken, keyed and valued by the number, so that newly numbered
            ' lines can avoid them.
            Dim dctUsedLineNums As New Hashtable

            Dim lHighestLine As Integer = 0
            ' First pass: reserve the original numbers of live, previously numbered items before
            ' any new number is assigned. Without it, a new item early in the list could take a
            ' number that a later item already owns.
            For Each objItem As cTransItem In arrItems
                If objItem Is Nothing OrElse objItem.IsRecalled = True Then Continue For
                If objItem.OriginalLineNum <= 0 Then Continue For

                ' A duplicated original number is recorded once; both items sharing it keep that
                ' number in the second pass.
                If dctUsedLineNums.ContainsKey(objItem.OriginalLineNum) = False Then dctUsedLineNums.Add(objItem.OriginalLineNum, objItem.OriginalLineNum)

                If objItem.OriginalLineNum > lHighestLine Then lHighestLine = objItem.OriginalLineNum
            Next

            ' Second pass: decide which items are journalled and under which number. Existing tax
            ' items are passed over; tax lines are produced from each item's Taxes further down.
            For Each objItem As cTransItem In arrItems
                If objItem Is Nothing Then Continue For
                If objItem.LineType = cTransItem.eLineTypes.ePlusTax Then Continue For

                ' Live items are taken as they are. Recalled items go on only to the reversal
                ' below, and a recalled item that does not qualify there is left out of the
                ' journal.
                If objItem.IsRecalled = False Then
                    Dim lNewLineNum As Long
                    If objItem.OriginalLineNum > 0 Then
                        lNewLineNum = objItem.OriginalLineNum
                    Else
                        ' A new item starts at one past the count of lines listed so far and steps
                        ' past taken numbers. E.g. with 1, 2 and 4 taken and two lines listed, it
                        ' tries 3 and keeps it; with three lines listed it tries 4, which is
                        ' taken, and gets 5.
                        lNewLineNum = CLng(arrJournalLineItems.Count + 1)

                        While dctUsedLineNums.ContainsKey(lNewLineNum) = True
                            lNewLineNum += 1
                        End While
                    End If

                    Dim objLineItem As New JournalLineItem
                    objLineItem.m_objItem = objItem
                    objLineItem.m_iLineNo = lNewLineNum
                    arrJournalLineItems.Add(objLineItem)

                    If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                        arrAdjustmentLineItems.Add(objLineItem)
                    End If

                    If objLineItem.m_iLineNo > lHighestLine Then lHighestLine = objLineItem.m_iLineNo

                    ' Recording the number makes later new items skip it as well.
                    If dctUsedLineNums.ContainsKey(lNewLineNum) = False Then dctUsedLineNums.Add(lNewLineNum, lNewLineNum)

                    Continue For
                End If

                'When we dealt with the error correction....
                'Means had already done the recalled item, now we need to modify
                '1. Quantity - Make negative
                '2. Set values as negatives.
                '3. Set correction flags
                If objItem.ErrorCorrected = True AndAlso objItem.CorrectedBeforeRecall = False Then
                    ' A recalled item that was error-corrected after the recall is sent again as a
                    ' reversing line. This is a clone set to use recall values, with its sign
                    ' changed and flagged as an error correction. Its line number follows the same
                    ' rule as a live item.
                    Dim lNewLineNum As Long
                    If objItem.OriginalLineNum > 0 Then
                        lNewLineNum = objItem.OriginalLineNum
                    Else
                        lNewLineNum = CLng(arrJournalLineItems.Count + 1)

                        While dctUsedLineNums.ContainsKey(lNewLineNum) = True
                            lNewLineNum += 1
                        End While
                    End If

                    Dim objLineItem As New JournalLineItem
                    objLineItem.m_objItem = objItem.Clone()

                    'Since we are sending in a recalled item, but as a negative to reverse the recall
                    ' enabled the bUseRecallValues for this item while sending
                    objLineItem.m_objItem.UseRecallValues = True


                    ' Multiplying by -1 flips the sign, so a recalled line of 3 units worth 37.50
                    ' is sent as -3 units worth -37.50. The per-rate tax totals and the
                    ' uncorrected adjustments get the same sign change below.
                    objLineItem.m_objItem.TotalValue *= -1
                    objLineItem.m_objItem.Quantity *= -1
                    objLineItem.m_objItem.StockQuantity *= -1

                    If objLineItem.m_objItem.Taxes IsNot Nothing Then
                        For Each objTr As cTaxRatesRec In objLineItem.m_objItem.Taxes.Items
                            If objTr Is Nothing Then Continue For
                            objTr.m_dTotalAddOnTax = Decimal.Negate(objTr.m_dTotalAddOnTax)
                            objTr.m_dTotalNonAddOnTax = Decimal.Negate(objTr.m_dTotalNonAddOnTax)
                        Next
                    End If

                    If objLineItem.m_objItem.AdjustMentKeys IsNot Nothing Then
                        For Each objAdj As cAdjustmentTotal In objLineItem.m_objItem.AdjustMentKeys.Items()
                            ' Adjustments already marked corrected keep their sign.
                            If objAdj.bCorrected = True Then Continue For
                            objAdj.dValue *= -1
                        Next
                    End If

                    SetCorrectionState(objLineItem.m_objItem, cTransItem.eCorrectionType.eErrorCorrect, 0, Nothing, objThisEcr, False, Nothing)

                    objLineItem.m_iLineNo = lNewLineNum
                    arrJournalLineItems.Add(objLineItem)
                    If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                        arrAdjustmentLineItems.Add(objLineItem)
                    End If

                    If objLineItem.m_iLineNo > lHighestLine Then lHighestLine = objLineItem.m_iLineNo

                    If dctUsedLineNums.ContainsKey(lNewLineNum) = False Then dctUsedLineNums.Add(lNewLineNum, lNewLineNum)
                End If
            Next


            ' Discount and tax lines are numbered after every item line. E.g. if the highest item
            ' number is 7, the first discount or tax line gets 8 and each following one adds 1, so
            ' none collides with an item's number.
            iLineCount = lHighestLine + 1

            ' Third pass writes the output in list order; each item line is followed at once by
            ' its own discount lines and then its tax lines.
            For Each objJournalLineItem As JournalLineItem In arrJournalLineItems
                If objJournalLineItem Is Nothing Then Continue For
                If objJournalLineItem.m_objItem.LineType = cTransItem.eLineTypes.ePlusTax Then Continue For

                Dim iBusDateLen As Integer = objJournalLineItem.m_objItem.BusDateSold.Length

                ' The header is added just before the first line of output, so it is always
                ' element 0; the same guard is repeated before discount and tax lines.
                If arrRet.Count = 0 Then 'If we haven't written the header yet.

                    arrRet.Add(CreateJournalDataLine(objThisEcr, iTransPos, lCurrentTransNo, iTotalLines, dPluTotal, dDiscTotal, _
                                              dTaxTotal, dMediaTotal, szLocation, lPagerNo, eTransSaleMode, bSalesByTransaction, bFinal, Me.TransactionSaleType))

                End If
                ' Item lines carry their assigned number as the last argument, while generated
                ' discount and tax lines use iLineCount.
                arrRet.Add(objJournalLineItem.m_objItem.CreateJournalDataLine(Me.TransactionGUID, lCurrentTransNo, Me.BillNo, Me.TrackType, Me.Offset, dTransTotalInc, Me.TrainingTrack, _
                            objThisEcr.IPAddress, Me.RCount, iTransPos, Me.WastageFlags.IsWastage, EngineerTrack, Transactions.Count(), True, objJournalLineItem.m_iLineNo))

                Dim eTransType As cTransItem.eLineTypes = objJournalLineItem.m_objItem.LineType

                ' Consolidated adjustments for the item; a SortedList enumerates in key order,
                ' which fixes the order of the discount lines.
                Dim sl As SortedList = objJournalLineItem.m_objItem.ConsolidatedAdjustMentKeys2()

                If sl IsNot Nothing AndAlso sl.Count > 0 Then
                    Dim dEnumerated As System.Collections.IDictionaryEnumerator = sl.GetEnumerator()
                    While dEnumerated.MoveNext = True
                        Dim val As DictionaryEntry = CType(dEnumerated.Current, DictionaryEntry)


                        Dim objAdjTotal As cAdjustmentTotal = CType(val.Value, cAdjustmentTotal)

                        ' Corrected and zero-value adjustments produce no line and add nothing to
                        ' dItemDisc.
                        If objAdjTotal Is Nothing OrElse objAdjTotal.bCorrected = True Then Continue While
                        If objAdjTotal.dValue = 0.0 Then Continue While 'Ignore zero value adjustments

                        ' Parent line: the number of the first adjustment-type journal line whose
                        ' Key equals the adjustment's key, or 0 when none matches. It is carried
                        ' in IntData1.
                        Dim lParentLineNo As Long = 0
                        For Each ljli As JournalLineItem In arrAdjustmentLineItems
                            If ljli.m_objItem.Key = objAdjTotal.szKey Then
                                lParentLineNo = ljli.m_iLineNo
                                Exit For
                            End If
                        Next

                        ' The discount line takes the adjustment number as its Offset and the
                        ' parent item's Offset in LongData1, and links to the item by LineKey. It
                        ' copies the item's sale, correction, refund, seating and comp details and
                        ' takes its ECR details from SetEcrDetails. Stock quantity is fixed at 1,
                        ' while Quantity follows the item.
                        Dim objAdjItems As New cTransItem
                        objAdjItems.Offset = objAdjTotal.lAdjustMentNo
                        objAdjItems.AdjustmentNo = objAdjTotal.lAdjustMentNo
                        objAdjItems.LongData1 = objJournalLineItem.m_objItem.Offset
                        objAdjItems.LineType = cTransItem.eLineTypes.ePlusDiscount
                        objAdjItems.TotalValue = objAdjTotal.dValue
                        objAdjItems.Description = "Disc For: " & objJournalLineItem.m_objItem.Description
                        objAdjItems.LinkedLineKey = objJournalLineItem.m_objItem.LineKey


                        objAdjItems.SetEcrDetails(objThisEcr)

                        objAdjItems.EcrSoldItem = objJournalLineItem.m_objItem.EcrSoldItem
                        objAdjItems.TimeSold = objJournalLineItem.m_objItem.TimeSold
                        objAdjItems.Quantity = objJournalLineItem.m_objItem.Quantity
                        objAdjItems.StockQuantity = 1

                        objAdjItems.ClerkSoldItem = objJournalLineItem.m_objItem.ClerkSoldItem

                        objAdjItems.CorrectedStatus = objJournalLineItem.m_objItem.CorrectedStatus
                        objAdjItems.BusDateCorrected = objJournalLineItem.m_objItem.BusDateCorrected

                        objAdjItems.EcrCorrectedItem = objJournalLineItem.m_objItem.EcrCorrectedItem
                        objAdjItems.TimeCorrected = objJournalLineItem.m_objItem.TimeCorrected
                        objAdjItems.ClerkCorrectedItem = objJournalLineItem.m_objItem.ClerkCorrectedItem

                        objAdjItems.RefundType = objJournalLineItem.m_objItem.RefundType
                        objAdjItems.ErrorCorrectReason = objJournalLineItem.m_objItem.ErrorCorrectReason
                        objAdjItems.RefundReason = objJournalLineItem.m_objItem.RefundReason
                        objAdjItems.IsServiceCharge = objAdjTotal.bServiceCharge

                        objAdjItems.SeatingArea = objJournalLineItem.m_objItem.SeatingArea
                        objAdjItems.TimeComped = objJournalLineItem.m_objItem.TimeComped

                        objAdjItems.ClerkCompedItem = objJournalLineItem.m_objItem.ClerkCompedItem

                        objAdjItems.IntData1 = lParentLineNo

                        ' Running total over every item of this call, returned through the ByRef
                        ' argument.
                        dItemDisc += objAdjTotal.dValue

                        If arrRet.Count = 0 Then 'If we haven't written the header yet.
                            arrRet.Add(CreateJournalDataLine(objThisEcr, iTransPos, lCurrentTransNo, iTotalLines, dPluTotal, dDiscTotal, _
                                      dTaxTotal, dMediaTotal, szLocation, lPagerNo, eTransSaleMode, bSalesByTransaction, bFinal, Me.TransactionSaleType))
                        End If

                        arrRet.Add(objAdjItems.CreateJournalDataLine(Me.TransactionGUID, lCurrentTransNo, Me.BillNo, Me.TrackType, Me.Offset, dTransTotalInc, Me.TrainingTrack, _
                                    objThisEcr.IPAddress, Me.RCount, iTransPos, Me.WastageFlags.IsWastage, EngineerTrack, Transactions.Count(), True, iLineCount))

                        ' Each generated line uses one number, so the value left in iLineCount is
                        ' one past the last one written.
                        iLineCount += 1

                    End While
                End If

                ' Every non-null tax rate gives a tax line, including rates whose total is zero,
                ' unlike the discount loop above.
                Dim collTaxRate As cCollection = objJournalLineItem.m_objItem.Taxes

                If collTaxRate IsNot Nothing AndAlso collTaxRate.Count() > 0 Then
                    For Each objTaxRate As cTaxRatesRec In collTaxRate.Items
                        If objTaxRate Is Nothing Then Continue For

                        ' Tax lines take the tax number as Offset and also record the tax group,
                        ' tax number and the add-on and non-add-on parts. Unlike discount lines,
                        ' they copy BusDateSold from the item instead of calling SetEcrDetails,
                        ' and they set no seating area.
                        Dim objTaxItems As New cTransItem
                        objTaxItems.Offset = objTaxRate.m_lTaxNo
                        objTaxItems.LongData1 = objJournalLineItem.m_objItem.Offset
                        objTaxItems.LineType = cTransItem.eLineTypes.ePlusTax
                        objTaxItems.TotalValue = objTaxRate.TotalTax


                        objTaxItems.Description = "Tax For: " & objJournalLineItem.m_objItem.Description
                        objTaxItems.LinkedLineKey = objJournalLineItem.m_objItem.LineKey

                        objTaxItems.BusDateSold = objJournalLineItem.m_objItem.BusDateSold


                        objTaxItems.EcrSoldItem = objJournalLineItem.m_objItem.EcrSoldItem
                        objTaxItems.TimeSold = objJournalLineItem.m_objItem.TimeSold
                        objTaxItems.Quantity = objJournalLineItem.m_objItem.Quantity

                        objTaxItems.ClerkSoldItem = objJournalLineItem.m_objItem.ClerkSoldItem

                        objTaxItems.CorrectedStatus = objJournalLineItem.m_objItem.CorrectedStatus

                        objTaxItems.BusDateCorrected = objJournalLineItem.m_objItem.BusDateCorrected


                        objTaxItems.EcrCorrectedItem = objJournalLineItem.m_objItem.EcrCorrectedItem
                        objTaxItems.TimeCorrected = objJournalLineItem.m_objItem.TimeCorrected
                        objTaxItems.ClerkCorrectedItem = objJournalLineItem.m_objItem.ClerkCorrectedItem

                        objTaxItems.RefundType = objJournalLineItem.m_objItem.RefundType
                        objTaxItems.ErrorCorrectReason = objJournalLineItem.m_objItem.ErrorCorrectReason
                        objTaxItems.RefundReason = objJournalLineItem.m_objItem.RefundReason

                        objTaxItems.TaxGroupNo = objTaxRate.m_lTaxGroupUsed
                        objTaxItems.TaxNo = objTaxRate.m_lTaxNo
                        objTaxItems.TaxTotalAddOn = objTaxRate.TotalAddOnTax
                        objTaxItems.TaxTotalNonAddOn = objTaxRate.TotalNonAddOnTax

                        objTaxItems.TimeComped = objJournalLineItem.m_objItem.TimeComped
                        objTaxItems.ClerkCompedItem = objJournalLineItem.m_objItem.ClerkCompedItem

                        ' Adds to the caller's ByRef total in the same way as dItemDisc.
                        dItemTax += objTaxRate.TotalTax

                        If arrRet.Count = 0 Then 'If we haven't written the header yet.
                            arrRet.Add(CreateJournalDataLine(objThisEcr, iTransPos, lCurrentTransNo, iTotalLines, dPluTotal, dDiscTotal, _
                                      dTaxTotal, dMediaTotal, szLocation, lPagerNo, eTransSaleMode, bSalesByTransaction, bFinal, Me.TransactionSaleType))
                        End If

                        arrRet.Add(objTaxItems.CreateJournalDataLine(Me.TransactionGUID, lCurrentTransNo, Me.BillNo, Me.TrackType, Me.Offset, dTransTotalInc, Me.TrainingTrack, _
                                    objThisEcr.IPAddress, Me.RCount, iTransPos, Me.WastageFlags.IsWastage, EngineerTrack, Transactions.Count(), True, iLineCount))

                        iLineCount += 1
                    Next
                End If
            Next

        Else 'No Items to send, send a blank transaction header
            ' With no items at all the result is the header alone, so the output still carries the
            ' transaction's header fields and totals.
            If arrRet.Count = 0 Then 'If we haven't written the header yet.
                arrRet.Add(CreateJournalDataLine(objThisEcr, iTransPos, lCurrentTransNo, iTotalLines, dPluTotal, dDiscTotal, _
                                              dTaxTotal, dMediaTotal, szLocation, lPagerNo, eTransSaleMode, bSalesByTransaction, bFinal, Me.TransactionSaleType))
            End If
        End If

        Return arrRet
    End Function

#End Region

    ''' <summary>
    ''' Returns the header elements of a PosTransaction document, without the enclosing element: one
    ''' element per line, indented two spaces and ended with szLF. Only the track name, booking
    ''' reference and feedback ID go through SecurityElement.Escape, which replaces &lt;, &gt;,
    ''' &amp;, quotes and apostrophes with entity references. Numbers are written in the current
    ''' culture's format. FeedBackID is written only when it is non-empty. Total always comes from
    ''' SaleTotal, also for recalled transactions, whereas the journal header uses the recalled
    ''' total.
    ''' </summary>
    Public Function XMLString(ByVal objThisEcr As cECRRec, ByVal szCompanyCode As String, ByVal szLocationCode As String, ByVal lTransNo As String, ByVal lTransPos As Long, ByVal szLF As String) As String


        Dim sbXML As New StringBuilder("")
        sbXML.Append("  <GUID>" & Me.TransactionGUID & "</GUID>" & szLF)
        sbXML.Append("  <CompanyCode>" & szCompanyCode & "</CompanyCode>" & szLF)
        sbXML.Append("  <Location>" & szLocationCode & "</Location>" & szLF)
        sbXML.Append("  <TransNo>" & lTransNo & "</TransNo>" & szLF)
        sbXML.Append("  <TransPos>" & lTransPos & "</TransPos>" & szLF)

        'Normally Transaction consists of transactions for a single day. But in case of a 
        'resume after overnight this will not be the case.
        'But for now just use the BusinessDate 

        sbXML.Append("  <BusDate>" & cUtilities.FormatDateString(objThisEcr.BusinessDate, False, "/") & "</BusDate>" & szLF)
        sbXML.Append("  <EcrNo>" & objThisEcr.EcrNo & "</EcrNo>" & szLF)
        sbXML.Append("  <BillNo>" & BillNo & "</BillNo>" & szLF)
        sbXML.Append("  <Covers>" & Covers(True) & "</Covers>" & szLF)
        sbXML.Append("  <Refund>" & cRecordset.BoolToInt(RefundFlags.IsRefund) & "</Refund>" & szLF)
        sbXML.Append("  <TransactionType>" & TransactionSaleType() & "</TransactionType>" & szLF)
        sbXML.Append("  <TrackName>" & System.Security.SecurityElement.Escape(TrackName) & "</TrackName>" & szLF)
        sbXML.Append("  <TrackType>" & TrackType & "</TrackType>" & szLF)
        sbXML.Append("  <TrackOffset>" & Offset & "</TrackOffset>" & szLF)
        sbXML.Append("  <Training>" & cRecordset.BoolToInt(TrainingTrack) & "</Training>" & szLF)

        sbXML.Append("  <Total>" & SaleTotal(True, True) & "</Total>" & szLF)

        sbXML.Append("  <ResBookingRef>" & System.Security.SecurityElement.Escape(Me.ResBookingRef) & "</ResBookingRef>" & szLF)

        If Me.CustomerFeedBackID.Length > 0 Then
            sbXML.Append("  <FeedBackID>" & System.Security.SecurityElement.Escape(Me.CustomerFeedBackID) & "</FeedBackID>" & szLF)
        End If

        Return sbXML.ToString
    End Function
    ''' <summary>
    ''' Assembles a PosTransaction document as a list of fragments: the opening tag, XMLString's
    ''' header elements, one fragment per qualifying item of the group whose TransPos equals
    ''' iTransPos, and the closing tag. If the transaction collection or its items are Nothing, the
    ''' list is returned empty, without even the enclosing tags. Each item's XML receives the sum of
    ''' its uncorrected consolidated adjustments and the sum of its tax totals.
    ''' </summary>
    Public Function CreateTransactionXML(szAppPath As String, ByVal szCompanyCode As String, ByVal szLocationCode As String, ByVal objThisEcr As cECRRec, ByVal lCurrentTransNo As Long, ByVal iTransPos As Integer, ByVal szLF As String) As ArrayList
        Dim arrRet As New ArrayList


        Dim dItemDisc As Double
        Dim dItemTax1 As Double
        Dim bAdd As Boolean


        If Me.m_collTransactions Is Nothing Then Return arrRet
        If Me.m_collTransactions.Items Is Nothing Then Return arrRet


        arrRet.Add("<PosTransaction>" & szLF)
        arrRet.Add(XMLString(objThisEcr, szCompanyCode, szLocationCode, lCurrentTransNo, iTransPos, szLF))
        For Each objTran As cTransactionItems In Me.m_collTransactions.Items

            If objTran.TransPos = iTransPos Then
                For Each objItem As cTransItem In objTran.Items.Items
                    If objItem Is Nothing Then Continue For
                    ' An item is written if it adds to the subtotal or is a media, change or
                    ' loyalty customer line of one of the three listed kinds. Tax lines are
                    ' excluded even when they add to the subtotal, because their check runs after
                    ' the subtotal check.
                    bAdd = False
                    If objItem.AddToSubTotal = True Then bAdd = True
                    If objItem.LineType = cTransItem.eLineTypes.eMedia Then bAdd = True
                    If objItem.LineType = cTransItem.eLineTypes.eChangeLine Then bAdd = True
                    If objItem.LineType = cTransItem.eLineTypes.ePlusTax Then bAdd = False
                    If objItem.LineType = cTransItem.eLineTypes.e5LoyaltyCustomer Then bAdd = True
                    If objItem.LineType = cTransItem.eLineTypes.ePepperCustomer Then bAdd = True
                    If objItem.LineType = cTransItem.eLineTypes.eLoyaltyCustomer Then bAdd = True


                    If bAdd = True Then
                        ' Reset for each item, so each fragment carries only its own discount and
                        ' tax, unlike the running totals in DoCreateSendTransactionProc.
                        dItemDisc = 0
                        dItemTax1 = 0

                        Dim iBusDateLen As Integer = objItem.BusDateSold.Length
                        ' Uses ConsolidatedAdjustMentKeys rather than the variant used for the
                        ' journal; zero-value adjustments are not skipped here, but they add
                        ' nothing to the sum.
                        Dim sl As SortedList = objItem.ConsolidatedAdjustMentKeys


                        If sl IsNot Nothing Then
                            Dim dEnumerated As System.Collections.IDictionaryEnumerator = sl.GetEnumerator()

                            While dEnumerated.MoveNext = True
                                Dim val As DictionaryEntry = CType(dEnumerated.Current, DictionaryEntry)
                                Dim objAdjTotal As cAdjustmentTotal = CType(val.Value, cAdjustmentTotal)
                                If objAdjTotal Is Nothing OrElse objAdjTotal.bCorrected = True Then Continue While

                                dItemDisc += objAdjTotal.dValue
                            End While
                        End If


                        Dim collTaxRate As cCollection = objItem.Taxes
                        If collTaxRate IsNot Nothing Then
                            For Each objTaxRate As cTaxRatesRec In collTaxRate.Items
                                If objTaxRate Is Nothing Then Continue For
                                dItemTax1 += objTaxRate.TotalTax
                            Next
                        End If

                        arrRet.Add(objItem.XMLString(szLF, dItemDisc, dItemTax1))
                    End If
                Next
            End If
        Next
        arrRet.Add("</PosTransaction>" & szLF)

        Return arrRet
    End Function

    ''' <summary>
    ''' Cuts a value to dp decimal places toward zero using its text: it keeps the digits before the
    ''' point and the first dp digits after it. E.g. 12.3456 with dp 2 becomes "12." plus "34", so
    ''' 12.34, and -12.3456 becomes -12.34. With dp 0 it appends "0", so 12.3456 becomes 12. Zero
    ''' returns at once.
    ''' </summary>
    Private Function RoundDown(dblValue As Double, dp As Integer) As Double

        Dim dblCalcVal As Double = 0
        If dblValue = 0 Then Return 0


        ' Rounding to 8 places first removes binary noise, so a value stored as 2.9999999999 reads
        ' as 3 instead of being cut to 2.99. The invariant culture makes the point the separator
        ' searched for below.
        Dim strVal As String = Math.Round(dblValue, 8, MidpointRounding.AwayFromZero).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim iLoc As Long = InStr(1, strVal, ".", CompareMethod.Text)

        If iLoc > 0 Then
            dblCalcVal = (Left(strVal, iLoc))
            Dim strNew As String = Left(strVal, iLoc)
            Dim strNew2 As String = String.Empty
            If dp > 0 Then
                ' Mid returns fewer than dp digits when the fraction is shorter, e.g. 1.5 with dp
                ' 2 keeps "5", giving 1.5.
                strNew2 = Mid(strVal, iLoc + 1, dp)
            Else
                strNew2 = "0"
            End If

            Dim strAdjValue As String = strNew & strNew2

            Try
                dblCalcVal = Double.Parse(strAdjValue, System.Globalization.CultureInfo.InvariantCulture)

            Catch ex As Exception

                ' Fallback if the rebuilt text cannot be parsed: Math.Round, which rounds
                ' midpoints to even by default, then a step of 0.01 back toward zero when rounding
                ' moved away from zero. E.g. 1.236 rounds to 1.24, above the value, so 1.23 is
                ' returned; -1.236 rounds to -1.24 and becomes -1.23.
                dblCalcVal = Math.Round(dblValue, dp)

                If dblCalcVal < 0 Then
                    If dblCalcVal < dblValue Then dblCalcVal += 0.01
                ElseIf dblCalcVal > dblValue Then
                    dblCalcVal -= 0.01  'Try to make sure that we aren't adding
                End If

            End Try

        Else
            ' Text without a point is a whole number, which Val reads directly, e.g. "12" gives
            ' 12.
            dblCalcVal = Val(strVal)
        End If
        Return dblCalcVal
    End Function
    ''' <summary>
    ''' Rounds an adjustment value by the method the adjustment record selects; zero returns
    ''' unchanged without reading the record. eRoundDown truncates to two places through RoundDown,
    ''' while eRoundup, eRound54 and eRound10or5 are handed to RoundUp, Round54 and RoundTo10Or5.
    ''' </summary>
    Private Function RoundAdjustmentVal(dVal As Double, objAdjustmentRec As cAdjustmentsItem) As Double

        Dim dRet As Double = 0

        If dVal = 0 Then Return 0

        Select Case objAdjustmentRec.m_eRoundMethod
            Case cAdjustmentsItem.eRoundMethod.eRoundDown
                dRet = RoundDown(dVal, 2)
            Case cAdjustmentsItem.eRoundMethod.eRoundup
                dRet = RoundUp(dVal, 2)
            Case cAdjustmentsItem.eRoundMethod.eRound54
                dRet = cTaxGroupsDetail.cTaxGroupsDetailRec.Round54(dVal)
            Case cAdjustmentsItem.eRoundMethod.eRound10or5
                dRet = RoundTo10Or5(dVal)
            Case Else
                ' Any other method formats the value with up to 16 decimals, reads it back and
                ' rounds to two places. Formatting and reading both use the current culture, and
                ' Math.Round rounds midpoints to even. If the text cannot be read back, the raw
                ' value is rounded instead. E.g. 3.14159 gives 3.14.
                Dim az As String = dVal.ToString("#0.################")
                Try
                    dRet = CDbl(az)
                Catch ex As Exception
                    dRet = dVal

                End Try
                dRet = Math.Round(dRet, 2)
        End Select

        Return dRet

    End Function

End Class
