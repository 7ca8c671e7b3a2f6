Imports CustomControl

''' <summary>
''' J33 to J40: the sale path as a host drives it, on the shared store database, with the PLUs,
''' tax and clerk of SaleBuilder.
''' </summary>
Public Class SaleTests

    ''' <summary>
    ''' J33: two PLUs rung up give the totals, the VAT of tax group 51, two journal lines and, on
    ''' the customer screen, the last line over the running total.
    ''' </summary>
    <Fact>
    Public Sub RingUpASaleTotalsItsLinesAndTaxes()
        SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objRear As New frmRearScreen
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 2, objRear, New StatusBarControl)
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_COLA, 1, objRear, New StatusBarControl)

        Dim objTotals As cGetTotalsResult = objSale.GetTotals(False)
        Assert.Equal(10.25D, objTotals.m_dSaleTotal)
        Assert.Equal(3L, objTotals.m_lPluCount)
        Assert.Equal(2, objJournal.Items.Count)
        Assert.Equal("Burger", objJournal.Items(0).Description)
        Assert.Equal(9.0, objJournal.Items(0).Items(0).Value)
        Assert.Equal({"Cola", "TOTAL:"}, {objRear.Line1.m_szText, objRear.Line2.m_szText})
        Assert.Equal({10.25, 10.25}, {objRear.Line2.m_dValue, objRear.Journal.SubTotal})

        objSale.CalcTaxes(objJournal, False, 0, cOptionsRec.eTaxCalcSystem.eUseLastTerminalSeatArea, False, True, 0, False, _
                          SaleBuilder.Ecr(), "£", SaleBuilder.Clerk(), Nothing, Nothing, Nothing, Nothing, "GB")
        Dim objVat As cTaxRatesRec = CType(objSale.GetTaxTotals().Item(CStr(SaleBuilder.TAX_NO)), cTaxRatesRec)
        Assert.Equal(1.71D, Math.Round(objVat.m_dTotalNonAddOnTax, 2))

        ' A timed cola (30 charge minutes) rings at 0 and is priced for its first 30 minutes.
        Dim objColaPlu As cPluRec = New cPlu().FindCache(SaleBuilder.PLU_COLA)
        objColaPlu.ChargeMinutes = 30
        Try
            Dim objTimed As cTransaction = SaleBuilder.NewSale()
            SaleBuilder.RingPlu(objTimed, objJournal, SaleBuilder.PLU_COLA, 1)
            objTimed.CalcTimedPlus(objJournal, Nothing, Nothing, SaleBuilder.Clerk(), SaleBuilder.Ecr())
            Assert.Equal(1.25D, objTimed.GetTotals(False).m_dSaleTotal)
        Finally
            objColaPlu.ChargeMinutes = 0
        End Try
    End Sub

    ''' <summary>
    ''' J34: fries trigger adjustment 5001 by themselves (0.50 off); the clerk's 1.00 discount is
    ''' spread over the lines; both come off the sale total and reach their ReportTotals rows.
    ''' </summary>
    <Fact>
    Public Sub AdjustmentsTriggeredAndKeyedComeOffTheTotal()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        Dim objPlain As cTransItem = SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 1)
        Assert.Equal(0D, objSale.GetTotals(False).m_dAdjustmentTotal)
        Dim objFries As cTransItem = SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_FRIES, 1)
        Assert.Contains(SaleBuilder.ADJ_FRIES, objFries.AssignedBaskets.Cast(Of Integer))
        Assert.Equal(-0.5D, objSale.GetTotals(False).m_dAdjustmentTotal)
        ' The payment JSON of each line, the burger's with no discounts and the fries' with theirs,
        ' has no comma before a closing brace or bracket (Json.NET would let one through).
        Dim szPlainJson As String = objPlain.CreateFlyPayJSON(vbLf)
        Dim szFriesJson As String = objFries.CreateFlyPayJSON(vbLf)
        Assert.DoesNotMatch(",\s*[}\]]", szPlainJson & szFriesJson)
        Assert.Null(Newtonsoft.Json.Linq.JObject.Parse(szPlainJson)("discounts"))
        Assert.Equal(-0.5, CDbl(Newtonsoft.Json.Linq.JObject.Parse(szFriesJson)("discounts")(0)("adjustment")))

        Dim objRear As frmRearScreen = Nothing
        Dim objResult As cTransaction.AddDiscountResult = objSale.AddDiscount(objJournal, SaleBuilder.Clerk(), SaleBuilder.ADJ_STAFF, "Staff Discount", -1.0, _
            SaleBuilder.Ecr(), objRear, Nothing, Nothing, Nothing, Nothing, 1, cTransItem.eAddSource.ePosLink, "£", String.Empty, _
            FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, String.Empty, cTransItem.enumAdjustmentRewardType.eNone, False, szPath, "test")
        Assert.False(objResult.m_bError, objResult.m_szError)

        Dim objTotals As cGetTotalsResult = objSale.GetTotals(False)
        Assert.Equal(-1.5D, objTotals.m_dAdjustmentTotal)
        Assert.Equal(5D, objTotals.m_dTotalToPay)
        Assert.Equal(5D, objTotals.m_dSaleTotal)

        Dim dAutoBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.Adjustments, SaleBuilder.ADJ_FRIES, 0)
        Dim dStaffBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.Adjustments, SaleBuilder.ADJ_STAFF, 0)
        ' A voucher (media 5051) then cash (media 51): each offset is listed once.
        SaleBuilder.PayCash(objSale, objJournal, 1, SaleBuilder.MEDIA_VOUCHER)
        SaleBuilder.PayCash(objSale, objJournal, 4)
        Assert.Equal("5051,51,", objSale.GetTotals(False).AllMediaString)
        SaleBuilder.EndSale(objSale, objJournal)
        Assert.Equal({1.0, -0.5}, SaleBuilder.RowChange(dAutoBefore, cReportTotals.eNumReports.Adjustments, SaleBuilder.ADJ_FRIES, 0))
        Assert.Equal({1.0, -1.0}, SaleBuilder.RowChange(dStaffBefore, cReportTotals.eNumReports.Adjustments, SaleBuilder.ADJ_STAFF, 0))

        ' A 3.50 charge over a 4.50 burger and 2.50 of cola is spread in proportion to them.
        Dim objCharged As cTransaction = SaleBuilder.NewSale()
        Dim objBurger As cTransItem = SaleBuilder.RingPlu(objCharged, objJournal, SaleBuilder.PLU_BURGER, 1)
        Dim objCola As cTransItem = SaleBuilder.RingPlu(objCharged, objJournal, SaleBuilder.PLU_COLA, 2)
        objCharged.AddDiscount2(objJournal, SaleBuilder.Clerk(), SaleBuilder.ADJ_STAFF, "Charge", 3.5, SaleBuilder.Ecr(), objRear, Nothing, Nothing, Nothing, _
            Nothing, 1, cTransItem.eAddSource.ePosLink, "£", String.Empty, FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, String.Empty, _
            cTransItem.enumAdjustmentRewardType.eNone, True, szPath, "test")
        Assert.Equal({6.75D, 3.75D}, {objBurger.AdjustedValue(True), objCola.AdjustedValue(True)})
    End Sub

    ''' <summary>
    ''' J35: cash over the total gives change; ending and writing the sale adds it to the PLU and
    ''' media rows of ReportTotals, appends its lines to Journal/Journal.txt and writes the send file.
    ''' </summary>
    <Fact>
    Public Sub TenderedSaleIsStoredInReportTotalsJournalAndSendFile()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        Dim dPluBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.PluBylevel, SaleBuilder.PLU_BURGER, 1)
        Dim dCashBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.ConsolidatedMedia, SaleBuilder.MEDIA_CASH, 0)
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 2)
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_COLA, 1)
        SaleBuilder.PayCash(objSale, objJournal, 20)
        Dim objRear As frmRearScreen = Nothing
        objSale.AddChangeLine(objJournal, "£", New cMedia().FindCache(SaleBuilder.MEDIA_CASH), SaleBuilder.Clerk(), SaleBuilder.Ecr(), 9.75, objRear, _
                              Nothing, Nothing, Nothing, 20D, 10.25D, String.Empty)
        Dim objTotals As cGetTotalsResult = objSale.GetTotals(False)
        Assert.Equal(20D, objTotals.m_dTotalTakings)
        Assert.Equal(9.75D, objTotals.m_dChange)

        SaleBuilder.EndSale(objSale, objJournal)

        Assert.Equal({2.0, 9.0}, SaleBuilder.RowChange(dPluBefore, cReportTotals.eNumReports.PluBylevel, SaleBuilder.PLU_BURGER, 1))
        Assert.Equal(10.25, SaleBuilder.RowChange(dCashBefore, cReportTotals.eNumReports.ConsolidatedMedia, SaleBuilder.MEDIA_CASH, 0)(1))

        Dim arrLines() As String = SaleBuilder.JournalLines(objSale)
        Assert.Contains(arrLines, Function(szLine) szLine.Contains("Burger") AndAlso szLine.Contains("£9.00"))
        Assert.Contains(arrLines, Function(szLine) szLine.Contains("Sale Cash") AndAlso szLine.Contains("£20.00"))
        Assert.Contains(IO.Directory.GetFiles(szPath & "TransactionsToSend"), _
                        Function(szFile) IO.File.ReadAllText(szFile).Contains("HDR" & ChrW(31) & objSale.TransactionGUID & ChrW(31)))
    End Sub

    ''' <summary>
    ''' J36: an error-corrected line leaves the total, a void corrects the rest; the written sale
    ''' adds nothing to the PLU rows and counts the correction and the void.
    ''' </summary>
    <Fact>
    Public Sub CorrectedAndVoidedLinesLeaveTheTotals()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 1)
        Dim objCola As cTransItem = SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_COLA, 1)
        Dim objRear As frmRearScreen = Nothing
        objSale.ErrorCorrect(szPath, cLog.eLogType.eCompleteTransaction, objJournal, "£", objCola, SaleBuilder.Clerk(), SaleBuilder.Ecr(), Nothing, _
                             cTransItem.eCorrectionType.eClerkCorrected, objRear, Nothing, Nothing, False, 0, False, False, 0, True, False)
        Assert.True(objCola.ErrorCorrected)
        Assert.Equal(4.5D, objSale.GetTotals(False).m_dSaleTotal)

        objSale.VOIDTransaction(szPath, cLog.eLogType.eCompleteTransaction, objJournal, "£", SaleBuilder.Clerk(), SaleBuilder.Ecr(), objRear, Nothing, Nothing, Nothing, 0, 0)
        Assert.Equal(0D, objSale.GetTotals(False).m_dSaleTotal)

        Dim dPluBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.PluBylevel, SaleBuilder.PLU_BURGER, 1)
        Dim dCorrectBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.FunctionCounts, 1, 0)
        Dim dVoidBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.FunctionCounts, 12, 0)
        SaleBuilder.EndSale(objSale, objJournal)

        Assert.Equal(dPluBefore, SaleBuilder.ReportRow(cReportTotals.eNumReports.PluBylevel, SaleBuilder.PLU_BURGER, 1))
        Assert.Equal({-1.0, -1.25}, SaleBuilder.RowChange(dCorrectBefore, cReportTotals.eNumReports.FunctionCounts, 1, 0))
        Assert.Equal({1.0, -4.5}, SaleBuilder.RowChange(dVoidBefore, cReportTotals.eNumReports.FunctionCounts, 12, 0))
        Assert.Contains(SaleBuilder.JournalLines(objSale), Function(szLine) szLine.Contains("VOIDED TRANSACTION"))
    End Sub

    ''' <summary>
    ''' J36: a back-to-stock refund rings the PLU negative, is paid out in cash and takes the
    ''' quantity and value off the PLU row.
    ''' </summary>
    <Fact>
    Public Sub RefundTakesThePluOffTheReportTotals()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        objSale.RefundFlags.SetRefundType(cTransItem.eRefundType.eRefundBackToStock)
        Dim objItem As cTransItem = SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 1)
        Assert.Equal({-1.0, -4.5}, {CDbl(objItem.Quantity), objItem.TotalValue})
        SaleBuilder.PayCash(objSale, objJournal, -4.5)
        Assert.Equal(-4.5D, objSale.GetTotals(False).m_dSaleTotal)

        Dim dPluBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.PluBylevel, SaleBuilder.PLU_BURGER, 1)
        Dim dRefundBefore() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.RefundReasonsByPlu, 0, SaleBuilder.PLU_BURGER)
        SaleBuilder.EndSale(objSale, objJournal)
        Assert.Equal({-1.0, -4.5}, SaleBuilder.RowChange(dPluBefore, cReportTotals.eNumReports.PluBylevel, SaleBuilder.PLU_BURGER, 1))
        Assert.Equal({-1.0, -4.5}, SaleBuilder.RowChange(dRefundBefore, cReportTotals.eNumReports.RefundReasonsByPlu, 0, SaleBuilder.PLU_BURGER))
    End Sub

    ''' <summary>
    ''' J37: a paid-in of 5.00 and a paid-out of 3.00, each settled in cash, and a no-sale are
    ''' written as their own transactions and counted in ReportTotals.
    ''' </summary>
    <Fact>
    Public Sub PaidInPaidOutAndNoSaleAreCounted()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objRear As frmRearScreen = Nothing

        Dim objBefore As New Hashtable
        For Each lOffset As Long In {18, 16, 3}
            objBefore(lOffset) = SaleBuilder.ReportRow(cReportTotals.eNumReports.FunctionCounts, lOffset, 0)
        Next

        Dim objPaidIn As cTransaction = SaleBuilder.NewSale()
        Assert.Equal(5.0, objPaidIn.AddPaidIn(objJournal, "£", 5, 0, "Float", SaleBuilder.Clerk(), SaleBuilder.Ecr(), objRear, Nothing, Nothing, Nothing, String.Empty, 0).TotalValue)
        SaleBuilder.PayCash(objPaidIn, objJournal, 5)
        SaleBuilder.EndSale(objPaidIn, objJournal)

        Dim objPaidOut As cTransaction = SaleBuilder.NewSale()
        Assert.Equal(-3.0, objPaidOut.AddPaidOut(objJournal, "£", 3, 0, "Milk", SaleBuilder.Clerk(), SaleBuilder.Ecr(), objRear, Nothing, Nothing, Nothing, String.Empty, 0, 0).TotalValue)
        SaleBuilder.PayCash(objPaidOut, objJournal, -3)
        SaleBuilder.EndSale(objPaidOut, objJournal)

        Dim objNoSale As cTransaction = SaleBuilder.NewSale()
        objNoSale.AddNoSale(objJournal, "£", SaleBuilder.Clerk(), SaleBuilder.Ecr(), objRear, Nothing, Nothing, Nothing, 1, 0, 0)
        SaleBuilder.EndSale(objNoSale, objJournal)

        ' FunctionCounts rows: 18 paid-ins, 16 paid-outs, 3 no-sales.
        For Each arrExpect() As Double In {New Double() {18, 1, 5}, New Double() {16, 1, -3}, New Double() {3, 1, 0}}
            Assert.Equal({arrExpect(1), arrExpect(2)}, SaleBuilder.RowChange(CType(objBefore(CLng(arrExpect(0))), Double()), cReportTotals.eNumReports.FunctionCounts, CLng(arrExpect(0)), 0))
        Next
        Assert.Contains(SaleBuilder.JournalLines(objNoSale), Function(szLine) szLine.Contains("NO SALE"))
    End Sub

    ''' <summary>
    ''' J38: table 5001 is stored to its track file and listed in TrackingMaster; found there
    ''' again, its file gives back the same sale.
    ''' </summary>
    <Fact>
    Public Sub StoredTableIsRecalledFromItsTrackFile()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objTable As New cTransaction(cTransaction.eTrackType.eTable, 5001, SaleBuilder.CLERK_ID, 51, False, 1, False, 0)
        SaleBuilder.RingPlu(objTable, objJournal, SaleBuilder.PLU_BURGER, 1)
        SaleBuilder.RingPlu(objTable, objJournal, SaleBuilder.PLU_COLA, 2)
        Dim szErr As String = String.Empty
        Dim szFile As String = objTable.TrackFileName(szPath)
        Assert.True(objTable.Serialize(szFile, szErr) > 0, szErr)
        Dim objTracks As New cTrackingMaster
        Assert.True(objTracks.AddBackupTrack(szFile))

        Assert.True(objTracks.FindTrack(False, 1, cTransaction.eTrackType.eTable, 5001, -1, True, False, False, False, True).m_bFound)
        Assert.Equal(7D, objTracks.DecimalValue("SubTotal"))
        Dim objRecalled As cTransaction = cTransaction.Deserialize(szPath & "TrackMaster\" & objTracks.StringValue("TrackFileName") & ".Bin", False, szErr)
        objTracks.Close()
        Assert.NotNull(objRecalled)
        Assert.Equal(objTable.TransactionGUID, objRecalled.TransactionGUID)
        Assert.Equal(7D, objRecalled.GetTotals(False).m_dSaleTotal)
        Assert.Equal(3L, objRecalled.GetTotals(False).m_lPluCount)
        ' A stream of a framework type the program never stores is not read back.
        Using objStream As New IO.MemoryStream()
            Assert.False(cUtilities.Serialize(New Hashtable(), objStream).m_bError)
            objStream.Position = 0
            Dim objHash As Hashtable = Nothing
            Assert.True(cUtilities.Deserialize(objHash, objStream).m_bError)
        End Using
    End Sub

    ''' <summary>
    ''' J39: lines rung on seats 1 and 2 make two bills with their own values; the shared burger
    ''' split three ways keeps one share on its line and gives two to new lines, the total unchanged.
    ''' </summary>
    <Fact>
    Public Sub SeatsSplitTheBillAndASharedItemIsDividedUp()
        SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objTable As New cTransaction(cTransaction.eTrackType.eTable, 5002, SaleBuilder.CLERK_ID, 51, False, 1, False, 0)
        objTable.CurrentSeatNo = 1
        SaleBuilder.RingPlu(objTable, objJournal, SaleBuilder.PLU_BURGER, 1)
        objTable.CurrentSeatNo = 2
        SaleBuilder.RingPlu(objTable, objJournal, SaleBuilder.PLU_COLA, 2)
        objTable.CurrentSeatNo = 0
        Dim objShared As cTransItem = SaleBuilder.RingPlu(objTable, objJournal, SaleBuilder.PLU_BURGER, 1)
        Assert.Equal(2, objTable.BillsFromSeats())
        Assert.Equal({4.5D, 2.5D}, {objTable.SeatItemValue(1), objTable.SeatItemValue(2)})
        Assert.Equal(2.5, objTable.RECalcSubtotalForSeat(objJournal, 2, cTransaction.eJournalAddTypes.eAll))

        Dim objShares As cTransaction.cShareItemResult = objTable.ShareItem(TestDatabase.AppPath, SaleBuilder.Clerk(), objShared, 3, SaleBuilder.Ecr())
        Assert.Equal(1.5, objShared.TotalValue)
        Assert.Equal({1.5, 1.5}, objShares.m_arrSharedItems.Values.Cast(Of cTransaction.cShareItemResult.cShareItem)() _
                     .Where(Function(objShare) Not objShare.m_bSource).Select(Function(objShare) objShare.m_objNewPLU.TotalValue))

        ' A burger with 1.00 off shared three ways: 0.33 stays on the table's adjustment line and
        ' the new shares take 0.33 and the remaining 0.34.
        Dim objDiscounted As New cTransaction(cTransaction.eTrackType.eTable, 5003, SaleBuilder.CLERK_ID, 51, False, 1, False, 0)
        Dim objBurger As cTransItem = SaleBuilder.RingPlu(objDiscounted, objJournal, SaleBuilder.PLU_BURGER, 1)
        objDiscounted.AddDiscount(objJournal, SaleBuilder.Clerk(), SaleBuilder.ADJ_STAFF, "Staff Discount", -1.0, SaleBuilder.Ecr(), Nothing, Nothing, Nothing, Nothing, _
            Nothing, 1, cTransItem.eAddSource.ePosLink, "£", String.Empty, FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, String.Empty, _
            cTransItem.enumAdjustmentRewardType.eNone, False, TestDatabase.AppPath, "test")
        objShares = objDiscounted.ShareItem(TestDatabase.AppPath, SaleBuilder.Clerk(), objBurger, 3, SaleBuilder.Ecr())
        Assert.Equal(-0.33D, objDiscounted.GetTotals(False).m_dAdjustmentTotal)
        Assert.Equal({-0.33, -0.34}, objShares.m_arrSharedItems.Values.Cast(Of cTransaction.cShareItemResult.cShareItem)() _
                     .Where(Function(objShare) Not objShare.m_bSource).Select(Function(objShare) objShare.m_objNewPLU.AdjustMentKeys.Items.Cast(Of cAdjustmentTotal)().Last().dValue))
    End Sub

    ''' <summary>
    ''' J40: the paid sale as order JSON (its lines through the two-argument AddJSONField), as
    ''' journal data lines and as transaction XML.
    ''' </summary>
    <Fact>
    Public Sub SaleIsExportedAsOrderJsonJournalDataAndXml()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 2)
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_COLA, 1)
        SaleBuilder.PayCash(objSale, objJournal, 10.25)

        Dim szJson As String = objSale.CreateOrderJSON(String.Empty, String.Empty, objSale.TransactionPos, String.Empty, String.Empty, vbLf, Nothing, True, False, Nothing, 3, _
            cTransaction.eTrackType.eNone, 0, String.Empty, cKioskOrders.cKioskOrdersRec.eStatusCode.eOrderPaid, String.Empty, String.Empty, Nothing)
        Dim objOrder As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(szJson)
        Assert.Equal(10.25, CDbl(objOrder("saletotal")))
        Assert.Equal(10.25, CDbl(objOrder("amountpaid")))
        Assert.Equal(objSale.TransactionGUID, CStr(objOrder("ibsid")))
        Dim objLines As IEnumerable(Of Newtonsoft.Json.Linq.JToken) = CType(objOrder("transactionitems"), Newtonsoft.Json.Linq.JArray)
        Dim objBurger As Newtonsoft.Json.Linq.JToken = objLines.First(Function(objLine) CLng(objLine("offset")) = SaleBuilder.PLU_BURGER)
        Assert.Equal(Newtonsoft.Json.Linq.JTokenType.Integer, objBurger("quantity").Type)
        Assert.Equal(2, CInt(objBurger("quantity")))

        Dim szData As String = objSale.CreateJournalData(szPath, SaleBuilder.Ecr(), objSale.TransactionPos, vbLf)
        Assert.Contains(szData.Split(ChrW(10)), Function(szLine) szLine.Contains(ChrW(31) & "Burger" & ChrW(31)))

        objSale.TrackName = "Smith & Jones"
        ' The selling clerk's name holds '&' too, for this export only.
        SaleBuilder.Clerk().Description = "Sale & Clerk"
        Dim szXml As String
        Try
            szXml = String.Concat(objSale.CreateTransactionXML(szPath, "CO", "0001", SaleBuilder.Ecr(), 7, objSale.TransactionPos, vbLf).ToArray())
        Finally
            SaleBuilder.Clerk().Description = "Sale Clerk"
        End Try
        Dim objXml As XElement = XElement.Parse(szXml)
        Assert.Equal("10.25", objXml.Element("Total").Value)
        Assert.Equal("7", objXml.Element("TransNo").Value)
        Assert.Equal("Smith & Jones", objXml.Element("TrackName").Value)
        Assert.Equal("Sale & Clerk", objXml.Element("Item").Element("ClerkName").Value)
        Assert.Equal({"9.00", "1.25", "10.25"}, objXml.Elements("Item").Select(Function(objItem) objItem.Element("TotalValue").Value))

        ' As UEML, on a till named "Bar & Grill": the two burgers carry their line's 1.50 VAT.
        objSale.CalcTaxes(objJournal, False, 0, cOptionsRec.eTaxCalcSystem.eUseLastTerminalSeatArea, False, True, 0, False, _
                          SaleBuilder.Ecr(), "£", SaleBuilder.Clerk(), Nothing, Nothing, Nothing, Nothing, "GB")
        Dim objTill As cECRRec = SaleBuilder.Ecr()
        objTill.Description = "Bar & Grill"
        Dim objUeml As XDocument = XDocument.Parse(objSale.CreateUemlMetadata(szPath, objTill, SaleBuilder.Clerk(), 7, String.Empty))
        Dim nsRt As XNamespace = "http://com.vigilancepro/schemas/policyenforce/v1.2/ueml-extensions/retail.xsd"
        Dim objUemlBurger As XElement = objUeml.Descendants(nsRt + "UemlRetailItem").First(Function(objItem) objItem.Element(nsRt + "Code").Value = CStr(SaleBuilder.PLU_BURGER))
        Assert.Equal(1.5, CDbl(objUemlBurger.Element(nsRt + "Tax").Value))
    End Sub

    ''' <summary>
    ''' J33: tax added on top (sales tax 52 on the book) joins the total to pay; tax included in
    ''' the price (VAT 51 on the burger) is shown but leaves the total alone.
    ''' </summary>
    <Fact>
    Public Sub AddOnTaxJoinsTheTotalAndIncludedTaxDoesNot()
        SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 1)
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BOOK, 1)
        objSale.CalcTaxes(objJournal, False, 0, cOptionsRec.eTaxCalcSystem.eUseLastTerminalSeatArea, False, True, 0, False, _
                          SaleBuilder.Ecr(), "£", SaleBuilder.Clerk(), Nothing, Nothing, Nothing, Nothing, "GB")

        Dim objTotals As cGetTotalsResult = objSale.GetTotals(False)
        Assert.Equal({1D, 0.75D}, {objTotals.m_dTotalAddOnTax, objTotals.m_dTotalNonAddOnTax})
        Assert.Equal(15.5D, objTotals.m_dTotalToPay)
        Assert.Contains(objJournal.Items, Function(objLine) objLine.Description = "Sales Tax 10" AndAlso objLine.Items(0).Value = 1.0)
    End Sub

End Class
