''' <summary>
''' J41 to J46: sales rung through cTransaction reach the report totals, the X and Z reports,
''' the electronic journal, the sales history, the send files and the cash-off totals. The data
''' here uses numbers 4000-4999 (PLUs, groups, media, clerk, table, batch report) and terminal 44.
''' Report levels: the X/Z test owns level 2, the cash declaration level 3, the sales history
''' level 4; each clears its own level first, so the order the tests run in does not matter.
''' </summary>
Public Class ReportTests

    Private Const PLU_TEA As Long = 4001
    Private Const PLU_CAKE As Long = 4002
    Private Const BATCH_NO As Long = 4001

    <Fact>
    Public Sub SaleLinesAddToReportTotalsByReportAndOffset()
        Dim szPath As String = ReportData.Setup()
        Dim arrTea() As Double = ReportData.Levels(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1)
        Dim dGroup As Double = ReportData.Value(cReportTotals.eNumReports.SalesGroups, ReportData.SALES_GROUP, 0, 1)
        Dim dMedia As Double = ReportData.Value(cReportTotals.eNumReports.ConsolidatedMedia, ReportData.MEDIA_NO, 0, 1)

        ReportData.RingSale(szPath, 5001, {PLU_TEA, PLU_TEA, PLU_CAKE})

        ' Every level of the PLU's row at price level 1 gains the two teas.
        Dim arrAfter() As Double = ReportData.Levels(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1)
        For i As Integer = 0 To 3
            Assert.Equal(arrTea(i) + 2, arrAfter(i), 6)
            Assert.Equal(arrTea(i + 4) + 5.0, arrAfter(i + 4), 6)
        Next
        Assert.Equal(dGroup + 8.0, ReportData.Value(cReportTotals.eNumReports.SalesGroups, ReportData.SALES_GROUP, 0, 1), 6)
        Assert.Equal(dMedia + 8.0, ReportData.Value(cReportTotals.eNumReports.ConsolidatedMedia, ReportData.MEDIA_NO, 0, 1), 6)

        ' Written on a thread, the totals are there once the writers have finished.
        ReportData.RingSale(szPath, 5009, {PLU_CAKE}, bOnThread:=True)
        cReportTotals.WaitForUnlock(Nothing)
        Assert.Equal(0L, cReportTotals.ProcessCount())
        Assert.Equal(dGroup + 11.0, ReportData.Value(cReportTotals.eNumReports.SalesGroups, ReportData.SALES_GROUP, 0, 1), 6)
    End Sub

    <Fact>
    Public Sub CorrectedLinesComeOffTheTotalsAndTrainingLinesStayOut()
        Dim szPath As String = ReportData.Setup()
        Dim objTrans As cTransaction = ReportData.RingSale(szPath, 5010, {PLU_TEA})
        Dim arrBefore() As Double = ReportData.Levels(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1)
        Dim objTea As cTransItem = Nothing
        For Each objItem As cTransItem In objTrans.TransItems.Items
            If objItem.LineType = cTransItem.eLineTypes.ePLU Then objTea = objItem
        Next

        ' The tea corrected after the sale, then the same tea rung in training mode.
        Dim objCorrected As cTransItem = objTea.CreateCopy()
        objCorrected.CorrectedStatus = cTransItem.eCorrectionType.eClerkCorrected
        Dim objTraining As cTransItem = objTea.CreateCopy()
        objTraining.LineSalesMode = cTransItem.eLineSalesMode.eTraining
        Dim objTotals As New cReportTotals
        objTotals.AddItem(objCorrected, Today, ReportData.ECR_NO, False)
        objTotals.AddItem(objTraining, Today, ReportData.ECR_NO, False)
        Assert.True(objTotals.ProcessItems(szPath, Today, False, objTrans, ReportData.Ecr(), False, 0, 5010, False, True, New cPosError, 0, False))

        Dim arrAfter() As Double = ReportData.Levels(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1)
        Assert.Equal(arrBefore(0) - 1, arrAfter(0))
        Assert.Equal(arrBefore(4) - 2.5, arrAfter(4), 6)
    End Sub

    <Fact>
    Public Sub XReportShowsTheSalesAndZClearsItsLevel()
        Dim szPath As String = ReportData.Setup()
        Dim objTotals As cReportTotals = ReportData.ClearLevel(szPath, 2)
        Dim lX As Long = ReportData.Counter(BATCH_NO, 2, False)
        Dim lZ As Long = ReportData.Counter(BATCH_NO, 2, True)
        Dim dLevel1 As Double = ReportData.Value(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1, 1)

        ReportData.RingSale(szPath, 5002, {PLU_TEA})
        ReportData.RingSale(szPath, 5003, {PLU_TEA, PLU_CAKE})

        ' X: the batch report's lines, rendered as the till shows them, then the X count bumped.
        Dim objHead As cBatchReportsHeadRec = ReportData.BatchHead(BATCH_NO)
        Dim objSummary As cReportSummary = objTotals.BuildReport(szPath, ReportData.ECR_NO, ReportData.Requests(BATCH_NO, False, objHead.m_lLevelNo), Today, False)
        Assert.False(objSummary.ZReport)
        Assert.Equal(lX + 1, CLng(objSummary.XCount))
        Dim arrLines As List(Of String) = ReportData.Produce(objSummary, objHead)
        Assert.Contains("Report Tea|2|5.00", arrLines)
        Assert.Contains("Report Cake|1|3.00", arrLines)
        Assert.Contains("Report Cash|2|8.00", arrLines)
        Assert.Contains("Report Clerk|2|8.00", arrLines)
        Assert.Contains("Report Group|3|8.00", arrLines)
        Assert.Contains("  Report Tea|2|5.00", arrLines)
        Assert.Contains("Total:|3|8.00", arrLines)
        Assert.Equal(2, arrLines.FindAll(Function(s) s = "Total:|2|8.00").Count)
        ' The footer: the X count, then the clerk who took the report.
        Assert.Contains("X:" & CStr(lX + 1).PadLeft(6, "0"c), arrLines)
        Assert.Contains("Report Clerk", arrLines)

        ' A report fetched from another till comes as a file and renders the same.
        Dim szFile As String = szPath & "report.bin"
        Using objStream As New FileStream(szFile, FileMode.Create)
            Assert.False(cUtilities.Serialize(objSummary, objStream).m_bError)
        End Using
        Dim szError As String = Nothing
        Dim objCopy As cReportSummary = cReportSummary.DeSerialize(szFile, szError)
        Assert.Equal("", szError)
        Dim arrCopy As List(Of String) = ReportData.Produce(objCopy, objHead)
        Assert.Equal(arrLines.Count, arrCopy.Count)
        Assert.Equal(arrLines.GetRange(0, arrLines.Count - 1), arrCopy.GetRange(0, arrCopy.Count - 1))
        Assert.True(New cBatchReportCounters().UpdateCounters(BATCH_NO, objHead.m_lLevelNo, False))
        Assert.Equal(lX + 1, ReportData.Counter(BATCH_NO, 2, False))

        ' A custom total that first takes a line away starts below zero.
        Dim objLess As New cReportTotalsRec
        objLess.RepValue = 4.0
        objSummary.SubtractRec(objTotals(cReportTotals.eNumReports.CustomTotal1), objLess, 9)
        Assert.Equal(-4.0, objSummary.GetRec(cReportTotals.eNumReports.CustomTotal1, 9, 0, 0, 0).RepValue)

        ' One line of the batch report alone, as BuildSingleReport renders it (it reads level 1).
        Dim objDet As New cBatchReportsDetRec
        objDet.m_lReportNo = BATCH_NO
        objDet.m_lReportSeq = 1
        objDet.m_eReportType = cReportTotals.eNumReports.PluBylevel
        objDet.m_lReportOffset = PLU_TEA
        objDet.m_lReportSubOffset = -1
        objDet.m_lReportSubOffset2 = -1
        Dim objView As New CustomControl.ReportView
        Assert.True(objTotals.BuildSingleReport(szPath, ReportData.Clerk(), ReportData.Ecr(), objDet, Today, objView, cReportTotals.cTimeBandArray.eBandIntervals.e60Mins, ReportData.Ecr(), False))
        Dim arrTea() As Double = ReportData.Levels(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1)
        Assert.Contains("Report Tea|" & arrTea(0) & "|" & Format(arrTea(4), "##,##0.00"), ReportData.Texts(objView))

        ' Z: the same report with the Z flag, then the level cleared and the Z count bumped.
        objSummary = objTotals.BuildReport(szPath, ReportData.ECR_NO, ReportData.Requests(BATCH_NO, True, objHead.m_lLevelNo), Today, False)
        Assert.True(objSummary.ZReport)
        Assert.Contains("Z:" & CStr(lZ + 1).PadLeft(6, "0"c), ReportData.Produce(objSummary, objHead))
        Dim dGT2 As Double = ReportData.Value(cReportTotals.eNumReports.GrossTotals, 2, 0, 2)
        Assert.NotEqual(0.0, dGT2)
        Assert.True(objTotals.ResetSales(szPath, objHead.m_lLevelNo, False, cLog.eLogType.eEposErrors))
        Assert.True(New cBatchReportCounters().UpdateCounters(BATCH_NO, objHead.m_lLevelNo, True))
        Assert.Equal(lZ + 1, ReportData.Counter(BATCH_NO, 2, True))
        Assert.Equal(0.0, ReportData.Value(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1, 2))
        ' The second gross total runs on through the Z; the first is cleared with the level.
        Assert.Equal(dGT2, ReportData.Value(cReportTotals.eNumReports.GrossTotals, 2, 0, 2), 6)
        Assert.Equal(0.0, ReportData.Value(cReportTotals.eNumReports.GrossTotals, 1, 0, 2))
        Assert.Equal(dLevel1 + 5.0, ReportData.Value(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1, 1), 6)
        objSummary = objTotals.BuildReport(szPath, ReportData.ECR_NO, ReportData.Requests(BATCH_NO, False, objHead.m_lLevelNo), Today, False)
        Assert.DoesNotContain("Report Tea|2|5.00", ReportData.Produce(objSummary, objHead))

        ' Clearing all sales empties the totals and reports success.
        Assert.True(objTotals.ClearAllSales(szPath))
        Assert.Equal(0L, objTotals.GetRecordCount())
    End Sub

    <Fact>
    Public Sub JournalHoldsTheSaleAndResetArchivesIt()
        Dim szPath As String = ReportData.Setup()
        Dim szJournal As String = szPath & "Journal/Journal.txt"
        Dim objTrans As cTransaction = ReportData.RingSale(szPath, 5004, {PLU_CAKE})

        ' One line a sale line, each carrying the sale's GUID: the cake, the cash and the final line.
        Dim arrSale As List(Of String) = File.ReadAllLines(szJournal).Where(Function(s) s.Contains(objTrans.TransactionGUID)).ToList()
        Assert.Equal(3, arrSale.Count)
        Assert.Contains("Report Cake", arrSale(0))
        Assert.Contains("Report Cash", arrSale(1))

        cJournalFile.AddJournalEntry(szPath, "Report entry 4004", cTransaction.eManualJournalTypes.eZReport, ReportData.Ecr(), ReportData.Clerk(), Nothing, False, 0, 0, Nothing, 0, 0)
        Assert.Contains(File.ReadAllLines(szJournal), Function(s) s.Contains("Report entry 4004"))
        ' Lines added as an array carry the transaction number they are given.
        cJournalFile.AddJournalEntryArray(szPath, New ArrayList({"Report array entry"}), cTransaction.eManualJournalTypes.eZReport, ReportData.Ecr(), ReportData.Clerk(), False, Nothing, 4005, 0)
        Assert.Contains(ChrW(31) & "4005" & ChrW(31), File.ReadAllLines(szJournal).Single(Function(s) s.Contains("Report array entry")))

        ' The reset moves the journal under the copy folder, named by the business date, and
        ' starts a new one with the reset line (written on a thread).
        Dim iArchives As Integer = ReportData.Files(szPath & "Journal/Archive", Today.ToString("yyyyMMdd") & "*.txt").Count
        cJournalFile.ResetJournal(szPath, ReportData.Ecr(), ReportData.Clerk(), Today, "Archive", 0, cLog.eLogType.eEposErrors)
        Dim arrArchives As List(Of String) = ReportData.Files(szPath & "Journal/Archive", Today.ToString("yyyyMMdd") & "*.txt")
        Assert.Equal(iArchives + 1, arrArchives.Count)
        Assert.Contains(arrArchives, Function(f) File.ReadAllText(f).Contains("Report entry 4004"))
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until File.Exists(szJournal) AndAlso File.ReadAllText(szJournal).Contains("RESET ALL SALES") OrElse sw.ElapsedMilliseconds > 5000
            Threading.Thread.Sleep(50)
        Loop
        Dim szNew As String = File.ReadAllText(szJournal)
        Assert.Contains("RESET ALL SALES", szNew)
        Assert.DoesNotContain("Report entry 4004", szNew)
    End Sub

    <Fact>
    Public Sub SendFilesCarryTheSalesOnlyWhenSendingIsOn()
        Dim szPath As String = ReportData.Setup()
        Dim szSales As String = szPath & "SalesDataToSend"
        Dim objRec As New cReportTotals.cReportTotalsDatabaseRec(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1, 0, ReportData.ECR_NO)
        objRec.AddQtyValue(1, 2.5, 1, 0)
        cGlobalFlags.UpdateFlag(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet, False)
        Dim iBefore As Integer = ReportData.Files(szSales, "*.txt").Count
        Assert.False(cReportTotals.CreateSendFile(Today, szPath, ReportData.ECR_NO, objRec, 0))
        Assert.Equal(iBefore, ReportData.Files(szSales, "*.txt").Count)
        ReportData.RingSale(szPath, 5004, {PLU_TEA})
        Dim dGT2 As Double = ReportData.Value(cReportTotals.eNumReports.GrossTotals, 2, 0, 1)

        Try
            cGlobalFlags.UpdateFlag(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet, True)
            Dim arrOld As List(Of String) = ReportData.Files(szSales, "*.txt")
            Dim arrOldJnl As List(Of String) = ReportData.Files(szPath & "JournalDataToSend", "*.jnl")
            ReportData.RingSale(szPath, 5005, {PLU_TEA}, True)

            ' The sale's own totals, one line a report row, named by date, terminal and session.
            Dim arrNew As List(Of String) = ReportData.Files(szSales, "*.txt").Except(arrOld).ToList()
            Assert.Single(arrNew)
            Assert.StartsWith(Today.ToString("yyyyMMdd") & "044000-", Path.GetFileName(arrNew(0)))
            Assert.Contains(objRec.RenvaDexFileString, File.ReadAllLines(arrNew(0)))
            ' The second gross total is added to the database once and goes as its running total.
            Assert.Equal(dGT2 + 2.5, ReportData.Value(cReportTotals.eNumReports.GrossTotals, 2, 0, 1), 6)
            Dim objGT2 As New cReportTotals.cReportTotalsDatabaseRec(cReportTotals.eNumReports.GrossTotals, 2, 0, 0, ReportData.ECR_NO)
            objGT2.Value = dGT2 + 2.5
            objGT2.Quantity = ReportData.Levels(cReportTotals.eNumReports.GrossTotals, 2, 0)(0)
            Assert.Contains(objGT2.RenvaDexFileString, File.ReadAllLines(arrNew(0)))
            Dim arrJnl As List(Of String) = ReportData.Files(szPath & "JournalDataToSend", "*.jnl").Except(arrOldJnl).ToList()
            Assert.Single(arrJnl)
            Assert.Contains("Report Tea", File.ReadAllText(arrJnl(0)))

            ' SendSales sends the level 1 totals of the matching rows, one file a row.
            arrOld = ReportData.Files(szSales, "*.txt")
            Dim arrTea() As Double = ReportData.Levels(cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1)
            Call New cReportTotals().SendSales(Today, szPath, cReportTotals.eNumReports.PluBylevel, PLU_TEA, 1, -1, ReportData.ECR_NO, 0)
            arrNew = ReportData.Files(szSales, "*.txt").Except(arrOld).ToList()
            Assert.Single(arrNew)
            Dim objSent As New cReportTotals.cReportTotalsDatabaseRec
            objSent.DecodeRenvaDexFileString(File.ReadAllLines(arrNew(0))(0))
            Assert.Equal(cReportTotals.eNumReports.PluBylevel, objSent.ReportType)
            Assert.Equal(arrTea(0), objSent.Quantity)
            Assert.Equal(arrTea(4), objSent.Value, 6)
        Finally
            cGlobalFlags.UpdateFlag(cGlobalFlags.eFlagOptions.SendTransactionsViaInternet, False)
        End Try
    End Sub

    <Fact>
    Public Sub SalesHistoryRecordsLevelFourThenClearsIt()
        Dim szPath As String = ReportData.Setup()
        ReportData.ClearLevel(szPath, 4)
        ReportData.RingSale(szPath, 5006, {PLU_TEA, PLU_CAKE})
        Dim dLevel1 As Double = ReportData.Value(cReportTotals.eNumReports.PluBylevel, PLU_CAKE, 1, 1)

        Dim objHistory As New cSalesHistory
        Dim objResult As cSalesHistory.cRecordSalesResult = objHistory.RecordSales(Today, szPath, cLog.eLogType.eEposErrors, 0, "", "", ReportData.ECR_NO, "1")
        Assert.False(objResult.m_bError)

        ' This terminal's file holds the day's rows; GetSales reads them back.
        Dim arrFiles As List(Of String) = ReportData.Files(szPath & "SalesHistory", Today.ToString("yyyyMMdd") & "-44-*.txt")
        Assert.NotEmpty(arrFiles)
        Dim objSales As cSalesHistory.GetSalesResult = objHistory.GetSales(szPath, Today, cReportTotals.eNumReports.PluBylevel, PLU_CAKE, 1, -1)
        Assert.Equal(1.0, objSales.m_dTotalQty)
        Assert.Equal(3.0, objSales.m_dTotalValue, 6)
        objSales = objHistory.GetSales(szPath, Today, cReportTotals.eNumReports.SalesGroups, ReportData.SALES_GROUP, -1, -1)
        Assert.Equal(5.5, objSales.m_dTotalValue, 6)

        ' ClearSales drops the day's history files.
        cSalesHistory.ClearSales(Today, szPath, cLog.eLogType.eEposErrors)
        Assert.Empty(ReportData.Files(szPath & "SalesHistory", Today.ToString("yyyyMMdd") & "*.txt"))
        Assert.Equal(0.0, objHistory.GetSales(szPath, Today, cReportTotals.eNumReports.SalesGroups, ReportData.SALES_GROUP, -1, -1).m_dTotalValue)

        ' Level 4 is cleared; the other levels keep their totals.
        Assert.Equal(0.0, ReportData.Value(cReportTotals.eNumReports.PluBylevel, PLU_CAKE, 1, 4))
        Assert.Equal(dLevel1, ReportData.Value(cReportTotals.eNumReports.PluBylevel, PLU_CAKE, 1, 1), 6)
    End Sub

    <Fact>
    Public Sub ClosedTableIsCashedOffAndReported()
        Dim szPath As String = ReportData.Setup()
        Dim objTrans As cTransaction = ReportData.RingSale(szPath, 5007, {PLU_TEA, PLU_CAKE}, False, cTransaction.eTrackType.eTable, 4007)

        ' The closed table is kept by its GUID, found by the clerk who cashed it off.
        Dim objTables As New cCashOffTables
        Assert.True(objTables.FindByClerkCashedOff({CStr(ReportData.CLERK_ID)}))
        Dim objRec As cCashOffTablesRec = Nothing
        Do Until objTables.EOF
            If objTables.StringValue("TransGUID") = objTrans.TransactionGUID Then
                objRec = New cCashOffTablesRec
                objRec.InitFromDataBase(objTables)
            End If
            objTables.MoveNext()
        Loop
        objTables.Close()
        Assert.NotNull(objRec)
        Assert.Equal(4007L, objRec.TableNo)
        Assert.Equal(5.5, objRec.TotalSale, 6)
        Assert.Equal(2L, objRec.ItemCount)
        Assert.Equal(ReportData.ECR_NO, CInt(objRec.EcrCashedOff))

        ' The closed tables report carries each table's back-office line, which reads back whole.
        Dim objSummary As cReportSummary = New cReportTotals().BuildReport(szPath, ReportData.ECR_NO, {ReportData.Request(BATCH_NO, 1, False, 1, cReportTotals.eNumReports.ClosedTablesReport, CStr(ReportData.CLERK_ID))}, Today, False)
        Dim objLines As cReportSummaryRec = CType(objSummary.Reports.Item(CInt(cReportTotals.eNumReports.ClosedTablesReport) & ":1"), cReportSummaryRec)
        Dim szLine As String = Nothing
        For Each objLine As cReportTotalsRec In objLines.ReportLines.Items
            If objLine.JournalText.Contains(objTrans.TransactionGUID) Then szLine = objLine.JournalText
        Next
        Assert.Equal(objRec.BackOfficeReplyString(), szLine)
        Dim objBack As New cCashOffTablesRec
        objBack.DecodeBackOfficeReplyString(szLine)
        Assert.Equal(objRec.ReportTotalsString, objBack.ReportTotalsString)

        ' The back-office file: a header line, then one line a closed table.
        Dim szFile As String = szPath & "cashoff.txt"
        Dim lCount As Long
        Using objFs As New StreamWriter(szFile)
            lCount = New cCashOffTables().CreateBackOfficeFile(ReportData.Ecr(), objFs)
        End Using
        Dim arrFile() As String = File.ReadAllLines(szFile)
        Assert.Equal(lCount + 1, arrFile.Length)
        Assert.StartsWith("0" & ChrW(31) & ReportData.ECR_NO & ChrW(31), arrFile(0))
        Assert.Contains(arrFile, Function(s) s.StartsWith("80" & ChrW(31) & "4007" & ChrW(31)) AndAlso s.Contains(objTrans.TransactionGUID))
    End Sub

    <Fact>
    Public Sub CashDeclarationIsSetAgainstTheMediaTakings()
        Dim szPath As String = ReportData.Setup()
        Dim objTotals As cReportTotals = ReportData.ClearLevel(szPath, 3)
        ReportData.RingSale(szPath, 5008, {PLU_TEA, PLU_CAKE})

        ' The clerk counts two of the custom £5 denomination of the cash media, and the
        ' declaration is stored against the media.
        Dim objDenom As cCustomCashDecRec = New cCustomCashDec().FindCache(4001)
        Assert.NotNull(objDenom)
        Assert.Equal(ReportData.MEDIA_NO, objDenom.m_lMediaNo)
        Dim objStored As cReportTotals.cReturnedTotalsResult = objTotals.UpdateQtyVal(cReportTotals.eNumReports.CashDecTotals, ReportData.ECR_NO, objDenom.m_lMediaNo, 0, 0, 2, 2 * objDenom.m_dFactor, 2, 0)
        Assert.Equal("", objStored.m_szError)

        ' The cash declaration report sets the declared value against the takings.
        Dim objSummary As cReportSummary = objTotals.BuildReport(szPath, ReportData.ECR_NO, {ReportData.Request(BATCH_NO, 1, False, 3, cReportTotals.eNumReports.CashDecTotals, CStr(ReportData.MEDIA_NO))}, Today, False)
        Dim objRec As cReportTotalsRec = objSummary.GetRec(cReportTotals.eNumReports.CashDecTotals, 1, ReportData.MEDIA_NO, 0, 0)
        Assert.NotNull(objRec)
        Assert.Equal(5.5, objRec.CashDecMediaTotal, 6)
        Assert.Equal(10.0, objRec.RepValue, 6)
    End Sub

    <Fact>
    Public Sub FixedReportListsTheDisabledPlus()
        Dim szPath As String = ReportData.Setup()
        Dim objView As New CustomControl.ReportView
        Assert.True(New cReportSummary().ProduceFixedReport(ReportData.Clerk(), ReportData.Ecr(), cFunctions.FunctionKey.PluDisabledReport, objView, False))
        Dim arrLines As List(Of String) = ReportData.Texts(objView)
        Assert.Equal("Plu Disabled Report", arrLines(0))
        Assert.Contains("4003|Report Old|", arrLines)
        Assert.DoesNotContain("4001|Report Tea|", arrLines)
        Assert.Contains("Report Clerk", arrLines)

        ' The stock quantity report shows each count-down item's quantity in its third column.
        Call New cPluStock().SetQty(cPluStockRec.eNumCountDownType.ePlu, 4003, 12)
        Assert.True(New cReportSummary().ProduceFixedReport(ReportData.Clerk(), ReportData.Ecr(), cFunctions.FunctionKey.PluStockQtyReport, objView, False))
        Assert.Contains("4003|Report Old|12", ReportData.Texts(objView))
    End Sub

End Class

''' <summary>
''' The store data the report tests sell from, a sale rung as a host rings it, and readers of the
''' totals and report views.
''' </summary>
Public Module ReportData

    Public Const ECR_NO As Integer = 44
    Public Const CLERK_ID As Long = 4001
    Public Const SALES_GROUP As Integer = 4001
    Public Const MAJOR_GROUP As Integer = 4001
    Public Const MEDIA_NO As Long = 4001

    Private m_bDone As Boolean = False

    ''' <summary>
    ''' Adds the clerk, groups, media, PLUs with their prices and the batch report once, and
    ''' returns the app path.
    ''' </summary>
    Public Function Setup() As String
        Dim szPath As String = TestDatabase.AppPath
        If Not m_bDone Then
            ' The host's folder for the markers the sales writers leave while they run.
            Directory.CreateDirectory(szPath & "ProcessMarkers")
            StoreRows.InsertRow(New cClerk, "ClerkID", CLERK_ID, "Description", "Report Clerk")
            StoreRows.InsertRow(New cMajorGroups, "MajorGroupNo", MAJOR_GROUP, "Description", "Report Major")
            StoreRows.InsertRow(New cSalesGroups, "SalesGroupNo", SALES_GROUP, "Description", "Report Group", "MajorGroupNo", MAJOR_GROUP)
            StoreRows.InsertRow(New cMedia, "MediaNo", MEDIA_NO, "Description", "Report Cash", "MediaType", CInt(cMediaRec.eNumMediaTypes.CASH))
            StoreRows.InsertRow(New cPlu, "PluNo", 4001L, "Description", "Report Tea", "SalesGroupNo", SALES_GROUP)
            StoreRows.InsertRow(New cPlu, "PluNo", 4002L, "Description", "Report Cake", "SalesGroupNo", SALES_GROUP)
            StoreRows.InsertRow(New cPlu, "PluNo", 4003L, "Description", "Report Old", "SalesGroupNo", SALES_GROUP, "PluDisabled", True)
            StoreRows.InsertRow(New cBatchReportsHead, "ReportNo", 4001L, "Description", "Report Test", "LevelNo", 2)
            ' The batch report's lines, in order.
            Dim arrLines() As cReportTotals.eNumReports = {cReportTotals.eNumReports.PluBylevel, cReportTotals.eNumReports.ConsolidatedMedia, cReportTotals.eNumReports.ClerkByMedia, cReportTotals.eNumReports.PluByGroup}
            For i As Integer = 0 To arrLines.Length - 1
                StoreRows.InsertRow(New cBatchReportsDet, "ReportNo", 4001L, "ReportSeq", i + 1, "ReportType", CInt(arrLines(i)), "ReportOffset", -1, "ReportSubOffset", -1, "ReportSubOffset2", -1, "ShowTotal", True)
            Next
            StoreRows.InsertRow(New cCustomCashDec, "CustomCashNo", 4001L, "Description", "Report Five", "MediaNo", MEDIA_NO, "Factor", 5.0)
            m_bDone = True
        End If
        Return szPath
    End Function

    Public Function BatchHead(ByVal lReportNo As Long) As cBatchReportsHeadRec
        Dim objHead As New cBatchReportsHead
        Assert.True(objHead.Find(lReportNo))
        Dim objRec As New cBatchReportsHeadRec
        objRec.InitFromDatabase(objHead)
        objHead.Close()
        Return objRec
    End Function

    ''' <summary>
    ''' One request line for each line of the batch report, in the form BuildSingleReport gives:
    ''' batch number, sequence, Z flag, level, report type and the three offsets.
    ''' </summary>
    Public Function Requests(ByVal lReportNo As Long, ByVal bZ As Boolean, ByVal iLevel As Integer) As String()
        Dim arrLines As New List(Of String)
        Dim objDet As New cBatchReportsDet
        If objDet.Find("ReportNo=" & lReportNo & " ORDER BY ReportSeq", True) Then
            Do Until objDet.EOF
                Dim objRec As New cBatchReportsDetRec
                objRec.InitFromDatabase(objDet)
                arrLines.Add(Request(objRec.m_lReportNo, objRec.m_lReportSeq, bZ, iLevel, objRec.m_eReportType, CStr(objRec.m_lReportOffset), CStr(objRec.m_lReportSubOffset), CStr(objRec.m_lReportSubOffset2)))
                objDet.MoveNext()
            Loop
        End If
        objDet.Close()
        Return arrLines.ToArray()
    End Function

    Public Function Request(ByVal lReportNo As Long, ByVal lSeq As Long, ByVal bZ As Boolean, ByVal iLevel As Integer, ByVal eReport As cReportTotals.eNumReports, _
                            ByVal szOffset As String, Optional ByVal szSubOffset As String = "-1", Optional ByVal szSubOffset2 As String = "-1") As String
        Return String.Join(ChrW(2), {CStr(lReportNo), CStr(lSeq), CStr(bZ), CStr(iLevel), CStr(CInt(eReport)), szOffset, szSubOffset, szSubOffset2, ""})
    End Function

    ''' <summary>
    ''' Renders the summary as the till does and gives its lines, columns joined by "|".
    ''' </summary>
    Public Function Produce(ByVal objSummary As cReportSummary, ByVal objHead As cBatchReportsHeadRec) As List(Of String)
        Dim objView As New CustomControl.ReportView
        objSummary.ProduceReport(Clerk(), Ecr(), objHead, objView, False, Nothing, cReportTotals.cTimeBandArray.eBandIntervals.e60Mins, Nothing, Ecr(), False)
        Return Texts(objView)
    End Function

    Public Function Texts(ByVal objView As CustomControl.ReportView) As List(Of String)
        Dim arrLines As New List(Of String)
        For Each objLine As CustomControl.ReportViewLine In objView.Lines
            If objLine.m_arrText IsNot Nothing Then arrLines.Add(String.Join("|", objLine.m_arrText))
        Next
        Return arrLines
    End Function

    ''' <summary>
    ''' Zeroes one report level on every row, as a Z does, and gives the totals table.
    ''' </summary>
    Public Function ClearLevel(ByVal szPath As String, ByVal iLevel As Integer) As cReportTotals
        Dim objTotals As New cReportTotals
        Assert.True(objTotals.ResetSales(szPath, iLevel, False, cLog.eLogType.eEposErrors))
        Return objTotals
    End Function

    Public Function Files(ByVal szFolder As String, ByVal szMask As String) As List(Of String)
        If Not Directory.Exists(szFolder) Then Return New List(Of String)
        Return Directory.GetFiles(szFolder, szMask).ToList()
    End Function

    Public Function Counter(ByVal lReportNo As Long, ByVal iLevel As Integer, ByVal bZ As Boolean) As Long
        Dim objRec As cBatchReportCountersRec.cCounterRec = New cBatchReportCounters().FindCounters(lReportNo, iLevel)
        If objRec Is Nothing Then Return 0
        Return If(bZ, objRec.m_lZCount, objRec.m_lXCount)
    End Function

    Public Function Ecr() As cECRRec
        Dim objEcr As New cECRRec
        objEcr.EcrNo = ECR_NO
        objEcr.BusinessDate = Today
        Return objEcr
    End Function

    Public Function Clerk() As cClerkRec
        Return New cClerk().FindCache(CLERK_ID)
    End Function

    Public Function Price(ByVal lPlu As Long) As Double
        If lPlu = 4001 Then Return 2.5
        Return 3.0
    End Function

    ''' <summary>
    ''' Rings one of each PLU, pays the exact total in cash, ends the sale and writes it to the
    ''' totals and the journal, as the till does at the end of a sale.
    ''' </summary>
    Public Function RingSale(ByVal szPath As String, ByVal lTransNo As Long, ByVal arrPlus() As Long, _
                             Optional ByVal bSend As Boolean = False, Optional ByVal eTrack As cTransaction.eTrackType = cTransaction.eTrackType.eNone, _
                             Optional ByVal lTrackOffset As Long = 0, Optional ByVal bOnThread As Boolean = False) As cTransaction
        Dim objEcr As cECRRec = Ecr()
        Dim objClerk As cClerkRec = Clerk()
        Assert.NotNull(objClerk)
        Dim objTrans As New cTransaction(eTrack, lTrackOffset, CLERK_ID, ECR_NO, False, 0, False, 0)
        Dim objRear As CustomControl.frmRearScreen = Nothing
        Dim objStatus As CustomControl.StatusBarControl = Nothing
        Dim dTotal As Double = 0
        For Each lPlu As Long In arrPlus
            Dim objPlu As cPluRec = New cPlu().FindCache(lPlu)
            Assert.NotNull(objPlu)
            Dim dPrice As Double = Price(lPlu)
            dTotal += dPrice
            Assert.NotNull(objTrans.AddPlu(szPath, Nothing, "£", 1, dPrice, objPlu, dPrice, objClerk, objEcr, "", Nothing, "", False, True, objRear, 1, Nothing, Nothing, 0, False, 0, 0, False, False, "", 0, 0, 0, Nothing, "", False, objStatus, "", False, 1, 0, False, Date.MinValue, "", "", 0, False, "", False, 0, cTransItem.eAddSource.ePosLink, 0, False, "", 0, False, Date.MinValue, False, "", 0, 0, 0D))
        Next
        Dim objMedia As cMediaRec = New cMedia().FindCache(MEDIA_NO)
        Assert.NotNull(objMedia)
        Assert.NotNull(objTrans.AddMedia(Nothing, "£", objMedia, dTotal, objClerk, objEcr, objRear, Nothing, Nothing, 0, "", 0, Nothing, Date.MinValue, "", 0, "", "", "", 0, 0, 0, 0, "", 1, False, 0, 0, cTransItem.eAddSource.ePosLink, "", "", 0, "", 0, 0, 0, "", "", 0, "", "", "", Date.MinValue, "", "", "", 0, ""))
        objTrans.EndTransaction(Nothing, "£", objClerk, objEcr, objRear, Today, Nothing, Nothing, Nothing, False, szPath, False, False, lTransNo, bSend, 0, False, False, False, 0, cTransItem.eAddSource.ePosLink)
        Dim objError As New cPosError
        Dim objResult As cTransaction.cWritePendingSalesResult = objTrans.WritePendingSales(szPath, objEcr, Today, bSend, False, 0, lTransNo, objClerk, False, True, objError, "", 0, bOnThread, cLog.eLogType.eCompleteTransaction)
        Assert.False(objResult.m_bSalesError)
        Assert.False(objResult.m_bJournalError)
        Assert.False(objError.HasError, objError.ErrorMessage)
        Return objTrans
    End Function

    ''' <summary>
    ''' The level's value summed over this terminal's rows of one report and offset pair.
    ''' </summary>
    Public Function Value(ByVal eReport As cReportTotals.eNumReports, ByVal lOffset As Long, ByVal lSubOffset As Long, ByVal iLevel As Integer) As Double
        Return CDbl(New cReportTotals().GetSalesTotal(ECR_NO, eReport, lOffset, lSubOffset, -1, iLevel))
    End Function

    ''' <summary>
    ''' Quantities of levels 1 to 4, then values of levels 1 to 4, of this terminal's row.
    ''' </summary>
    Public Function Levels(ByVal eReport As cReportTotals.eNumReports, ByVal lOffset As Long, ByVal lSubOffset As Long) As Double()
        Dim arrRet(7) As Double
        Dim objTotals As New cReportTotals
        If objTotals.Open("Select * From ReportTotals Where TerminalNo=" & ECR_NO & " AND ReportType=" & CInt(eReport) & " AND ReportOffset=" & lOffset & " AND SubReportOffset=" & lSubOffset, True) Then
            Do Until objTotals.EOF
                For i As Integer = 1 To 4
                    arrRet(i - 1) += objTotals.DoubleValue("RepQuantityL" & i)
                    arrRet(i + 3) += objTotals.DoubleValue("RepValueL" & i)
                Next
                objTotals.MoveNext()
            Loop
        End If
        objTotals.Close()
        Return arrRet
    End Function

End Module
