Imports CustomControl

''' <summary>
''' J33 to J40: the sale path as a host drives it, on the shared store database, with the PLUs,
''' tax and clerk of SaleBuilder.
''' </summary>
Public Class SaleTests

    ''' <summary>J33: two PLUs rung up give the totals, the VAT of tax group 51 and two journal lines.</summary>
    <Fact>
    Public Sub RingUpASaleTotalsItsLinesAndTaxes()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 2)
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_COLA, 1)

        Dim objTotals As cGetTotalsResult = objSale.GetTotals(False)
        Assert.Equal(10.25D, objTotals.m_dSaleTotal)
        Assert.Equal(3L, objTotals.m_lPluCount)
        Assert.Equal(2, objJournal.Items.Count)
        Assert.Equal("Burger", objJournal.Items(0).Description)
        Assert.Equal(9.0, objJournal.Items(0).Items(0).Value)

        objSale.CalcTaxes(objJournal, False, 0, cOptionsRec.eTaxCalcSystem.eUseLastTerminalSeatArea, False, True, 0, False, _
                          SaleBuilder.Ecr(), "£", SaleBuilder.Clerk(), Nothing, Nothing, Nothing, Nothing, "GB")
        Dim objVat As cTaxRatesRec = CType(objSale.GetTaxTotals().Item(CStr(SaleBuilder.TAX_NO)), cTaxRatesRec)
        Assert.Equal(1.71D, Math.Round(objVat.m_dTotalNonAddOnTax, 2))
    End Sub

    ''' <summary>
    ''' J34: fries trigger adjustment 5001 by themselves (0.50 off); the clerk's 1.00 discount is
    ''' spread over the lines; both come off the sale total.
    ''' </summary>
    <Fact>
    Public Sub AdjustmentsTriggeredAndKeyedComeOffTheTotal()
        Dim szPath As String = SaleBuilder.Setup()
        Dim objJournal As New CustomJournal
        Dim objSale As cTransaction = SaleBuilder.NewSale()
        SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_BURGER, 1)
        Assert.Equal(0D, objSale.GetTotals(False).m_dAdjustmentTotal)
        Dim objFries As cTransItem = SaleBuilder.RingPlu(objSale, objJournal, SaleBuilder.PLU_FRIES, 1)
        Assert.Contains(SaleBuilder.ADJ_FRIES, objFries.AssignedBaskets.Cast(Of Integer))
        Assert.Equal(-0.5D, objSale.GetTotals(False).m_dAdjustmentTotal)

        Dim objRear As frmRearScreen = Nothing
        Dim objResult As cTransaction.AddDiscountResult = objSale.AddDiscount(objJournal, SaleBuilder.Clerk(), SaleBuilder.ADJ_STAFF, "Staff Discount", -1.0, _
            SaleBuilder.Ecr(), objRear, Nothing, Nothing, Nothing, Nothing, 1, cTransItem.eAddSource.ePosLink, "£", String.Empty, _
            FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, String.Empty, cTransItem.enumAdjustmentRewardType.eNone, False, szPath, "test")
        Assert.False(objResult.m_bError, objResult.m_szError)

        Dim objTotals As cGetTotalsResult = objSale.GetTotals(False)
        Assert.Equal(-1.5D, objTotals.m_dAdjustmentTotal)
        Assert.Equal(5D, objTotals.m_dTotalToPay)
        Assert.Equal(5D, objTotals.m_dSaleTotal)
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

        Dim dPluAfter() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.PluBylevel, SaleBuilder.PLU_BURGER, 1)
        Assert.Equal({2.0, 9.0}, {dPluAfter(0) - dPluBefore(0), Math.Round(dPluAfter(1) - dPluBefore(1), 2)})
        Dim dCashAfter() As Double = SaleBuilder.ReportRow(cReportTotals.eNumReports.ConsolidatedMedia, SaleBuilder.MEDIA_CASH, 0)
        Assert.Equal(10.25, Math.Round(dCashAfter(1) - dCashBefore(1), 2))

        Dim szSep As String = ChrW(31) & objSale.TransactionGUID & ChrW(31)
        Dim arrLines() As String = IO.File.ReadAllLines(szPath & "Journal/Journal.txt").Where(Function(szLine) szLine.Contains(szSep)).ToArray()
        Assert.Contains(arrLines, Function(szLine) szLine.Contains("Burger") AndAlso szLine.Contains("£9.00"))
        Assert.Contains(arrLines, Function(szLine) szLine.Contains("Sale Cash") AndAlso szLine.Contains("£20.00"))
        Assert.Contains(IO.Directory.GetFiles(szPath & "TransactionsToSend"), _
                        Function(szFile) IO.File.ReadAllText(szFile).Contains("HDR" & szSep))
    End Sub

End Class
