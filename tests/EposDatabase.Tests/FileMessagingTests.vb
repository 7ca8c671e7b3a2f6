Imports System.Threading

''' <summary>
''' Files and messaging (D37, D38, D40, D41, D44): the watched folder, the outbound sales and
''' command files, the track and sales-history strings, the small state files and the error post.
''' </summary>
Public Class FileMessagingTests

    Private Shared Function NewFolder() As String
        Dim szPath As String = Path.Combine(Path.GetTempPath(), "eposfiles-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(szPath)
        Return szPath
    End Function

    <Fact>
    Public Sub TextFileListenerDropsOldFilesAndRaisesNewOnesWithTheirLines()
        Dim szPath As String = NewFolder()
        File.WriteAllText(szPath & "old.txt", "stale" & vbCrLf)
        Dim objListener As New cTextFileListener
        Dim objGot As cTextFileListener.TextFileEventArgs = Nothing
        Dim objDone As New ManualResetEvent(False)
        Dim iGot As Integer = 0
        AddHandler objListener.GotFile, Sub(sender, e)
                                            If Interlocked.Increment(iGot) = 1 Then objGot = e
                                            objDone.Set()
                                        End Sub
        objListener.AddListener(szPath, "*.txt")
        objListener.StartListen()
        Try
            Dim dtEnd As Date = Date.Now.AddSeconds(5)
            While File.Exists(szPath & "old.txt") AndAlso Date.Now < dtEnd
                Thread.Sleep(10)
            End While
            Assert.False(File.Exists(szPath & "old.txt"))
            ' Written under another name and renamed, as a sender hands over a finished file.
            File.WriteAllText(szPath & "order.tmp", "PLU 12" & vbCrLf & vbCrLf & "QTY 2" & vbCrLf)
            File.Move(szPath & "order.tmp", szPath & "order.txt")
            Assert.True(objDone.WaitOne(5000))
            ' A file left in place is reported once, not again on every pass.
            objListener.DontDeleteFile = True
            objDone.Reset()
            File.WriteAllText(szPath & "kept.tmp", "PLU 13" & vbCrLf)
            File.Move(szPath & "kept.tmp", szPath & "kept.txt")
            Assert.True(objDone.WaitOne(5000))
            Thread.Sleep(200)
        Finally
            objListener.StopListen()
        End Try
        Assert.Equal(2, iGot)
        Assert.True(File.Exists(szPath & "kept.txt"))
        Assert.Equal(szPath & "order.txt", objGot.FileName)
        Assert.Equal(New Object() {"PLU 12", "QTY 2"}, objGot.LinesArray.ToArray())
        Assert.False(File.Exists(szPath & "order.txt"))
    End Sub

    <Fact>
    Public Sub SalesFileWriterNamesTheFileAndRenamesItOnClose()
        Dim szPath As String = NewFolder()
        Dim objWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.eSalesDataToSend, szPath, New Date(2024, 3, 5), 7, 12, "txt")
        objWriter.IncludeCRLFInByteStream = True
        Assert.True(objWriter.OpenFile())
        Assert.True(objWriter.WriteLine("A" & Chr(31) & "1"))
        Assert.True(objWriter.Write("B"))
        Assert.Equal("A" & Chr(31) & "1" & vbCrLf & "B" & vbCrLf, Text.Encoding.ASCII.GetString(objWriter.GetByteArray()))
        Assert.True(objWriter.CloseFile())

        Dim arrFiles As String() = Directory.GetFiles(szPath & "SalesDataToSend")
        Assert.Single(arrFiles)
        Assert.Equal(arrFiles(0), objWriter.FileNameUsed.Replace("\", "/").Replace("//", "/"))
        Assert.Matches("^20240305007012-[0-9a-f-]{36}-\d{6}\.txt$", Path.GetFileName(arrFiles(0)))
        Assert.Equal("A" & Chr(31) & "1" & Environment.NewLine & "B", File.ReadAllText(arrFiles(0)))

        ' A cancelled file and a closed empty file leave nothing behind.
        Assert.True(objWriter.OpenFile())
        objWriter.WriteLine("dropped")
        objWriter.CancelFile()
        Assert.True(objWriter.OpenFile())
        Assert.True(objWriter.CloseFile())
        Assert.Single(Directory.GetFiles(szPath & "SalesDataToSend"))
    End Sub

    <Fact>
    Public Sub PosLinkCommandFileWritesTheEndOfSessionLine()
        Dim szPath As String = NewFolder()
        Dim objTill3 As New cECRRec
        objTill3.EcrNo = 3
        Dim objTill7 As New cECRRec
        objTill7.EcrNo = 7
        Dim objFile As New cPosLinkCommandFile(szPath, 2, New Date(2024, 3, 5), cPosLinkCommandFile.eNumPosLinkCommands.eEndOfSession, Nothing, 4)
        Assert.True(objFile.RecordEOS(1, "G-1", "LOC1", 4, 5, 2, New Date(2024, 3, 5), New ArrayList From {objTill3, objTill7}, True, True))
        objFile.Close()
        Dim arrFiles As String() = Directory.GetFiles(szPath & "SalesDataToSend", "*.cmd")
        Assert.Single(arrFiles)
        Dim c As String = Chr(31)
        Assert.Equal("5" & c & "1" & c & "G-1" & c & "LOC1" & c & "4" & c & "2" & c & "5" & c & "3" & c & "2024" & c & "3" & Chr(2) & "7" & c & "5" & c & "True" & c & "True" & c,
                     File.ReadAllText(arrFiles(0)).TrimEnd())

        ' A till that sends its sales to another terminal writes to the hand-held folder, and a
        ' cancelled command leaves no file.
        Dim objEcr As New cECRRec
        objEcr.SendSalesToTerminal = 1
        Dim objHandHeld As New cPosLinkCommandFile(szPath, 2, New Date(2024, 3, 5), cPosLinkCommandFile.eNumPosLinkCommands.ePaidOut, objEcr, 4)
        Assert.True(objHandHeld.Open())
        objHandHeld.AddLine("1.50")
        objHandHeld.Cancel()
        Assert.Empty(Directory.GetFiles(szPath & "HandHeldSalesToSend"))
    End Sub

    <Fact>
    Public Sub TrackSendDataCarriesATransactionToAnotherTill()
        Dim objTrans As New cTransaction(cTransaction.eTrackType.eTable, 14, 9101, 3, False, 2, False, 0)
        Dim objItem As New cTransItem
        objItem.LineType = cTransItem.eLineTypes.ePLU
        objItem.Offset = 9102
        objItem.Quantity = 2
        objItem.TotalValue = 7.5
        objItem.AddToSubTotal = True
        objTrans.Transaction.Items.AddItem(objItem.Key, objItem)
        objTrans.BillPrintTime = New Date(2024, 3, 5, 14, 5, 9)

        Dim objSend As New cTrackSendData
        objSend.InitFromTrans(objTrans)
        objSend.ExternalTabID = "EXT9"
        objSend.PassCode = "PC1"
        objSend.ReleaseTrackLock = True

        Dim objReply As New cTrackSendData
        objReply.DecodeReply(objSend.SendString)
        Assert.Equal(cTransaction.eTrackType.eTable, objReply.TrackType)
        Assert.Equal(14L, objReply.TrackOffset)
        Assert.Equal(objTrans.TransactionGUID, objReply.TrackGUID)
        Assert.Equal(7.5, objReply.SubTotal)
        Assert.Equal(2L, objReply.PLUCount)
        Assert.Equal(New Date(2024, 3, 5, 14, 5, 9), objReply.BillDate)
        Assert.Equal("EXT9", objReply.ExternalTabID)
        Assert.True(objReply.ReleaseTrackLock)
        Assert.Equal("PC1", objReply.PassCode)
    End Sub

    <Fact>
    Public Sub SalesHistoryRecordsTheDayAndSendsItsTotals()
        Dim szPath As String = TestDatabase.AppPath
        Directory.CreateDirectory(szPath & "SalesHistory")
        Dim dtDay As New Date(2024, 3, 6)
        cSalesHistory.ClearSales(dtDay, szPath, cLog.eLogType.eEposErrors)
        InsertRow(New cReportTotals, "TerminalNo", 9103, "ReportType", cReportTotals.eNumReports.PluBylevel, "ReportOffset", 9104,
                  "SubReportOffset", 0, "SubReportOffset2", 0, "RepQuantityL4", 3, "RepValueL4", 4.5, "RepStockQuantityL4", 3, "RepWeightL4", 0)
        Dim objHistory As New cSalesHistory
        Assert.False(objHistory.RecordSales(dtDay, szPath, cLog.eLogType.eEposErrors, 1, "C", "L", 9103, "1").m_bError)
        ' A second close of the same day goes to a file of its own, and both are read back.
        InsertRow(New cReportTotals, "TerminalNo", 9103, "ReportType", cReportTotals.eNumReports.PluBylevel, "ReportOffset", 9104,
                  "SubReportOffset", 0, "SubReportOffset2", 0, "RepQuantityL4", 1, "RepValueL4", 1.25, "RepStockQuantityL4", 1, "RepWeightL4", 0)
        Assert.False(objHistory.RecordSales(dtDay, szPath, cLog.eLogType.eEposErrors, 1, "C", "L", 9103, "1").m_bError)
        Assert.True(File.Exists(szPath & "SalesHistory/20240306-9103-1.txt"))

        Dim objSales As cSalesHistory.GetSalesResult = objHistory.GetSales(szPath, dtDay, cReportTotals.eNumReports.PluBylevel, 9104, -1, -1)
        Assert.Equal(2, objSales.m_arrReportLines.Count)
        Assert.Equal(5.75, objSales.m_dTotalValue)
        Dim objRemote As New cSalesHistory.GetSalesResult
        objRemote.DecodeTcpSendString(Chr(2), objSales.TcpSendString(Chr(2)))
        Assert.Equal(4.0, objRemote.m_dTotalQty)
        Assert.Equal(4.0, objRemote.m_dTotalStockQty)
        Assert.Equal(5.75, objRemote.m_dTotalValue)
    End Sub

    <Fact>
    Public Sub SessionNumberIsKeptInItsFile()
        Dim szPath As String = NewFolder()
        Assert.Equal(1, New cSession(szPath).CurrentSession())
        Dim objSession As New cSession(szPath)
        Assert.True(objSession.SetSessionNo(27))
        Assert.False(objSession.SetSessionNo(0))
        Assert.Equal(27, New cSession(szPath).CurrentSession())
    End Sub

    <Fact>
    Public Sub FileStreamReadsWhatArrivesOnItsHandle()
        Dim szFile As String = NewFolder() & "device"
        File.WriteAllBytes(szFile, New Byte() {2, 65, 3})
        Dim objFile As New FileStream(szFile, FileMode.Open, FileAccess.Read)
        Dim hRead As IntPtr = objFile.SafeFileHandle.DangerousGetHandle()
        ' cFileStream owns the handle from here.
        objFile.SafeFileHandle.SetHandleAsInvalid()
        GC.SuppressFinalize(objFile)
        Using objStream As New cFileStream(hRead, FileAccess.Read, 64, False)
            Dim arrBuf(9) As Byte
            Assert.Equal(3, objStream.ReadWithTimeOut(arrBuf, 0, 10))
            Assert.Equal(New Byte() {2, 65, 3}, arrBuf.Take(3).ToArray())
            objStream.ClosePort()
            Assert.Equal(-1, objStream.Read(arrBuf, 0, 10))
            Assert.False(objStream.Write(arrBuf, 0, 1))
        End Using
    End Sub

End Class
