' Records queued sales into running totals and the files that carry them onward.
' ProcessItemsThread waits briefly for an earlier run and drops a marker file. Under
' m_DBUpdateLock it folds the queued items into a Hashtable of totals. It then writes those totals
' to a handheld file or to the ReportTotals table through UpdateQtyVal, plus a RenvaDex send file
' when transactions are sent. The smaller members write single records, lists or command records
' through cSalesFileWriter, zero one GrossTotals column, or pack a batch report row for
' BuildReport.
Imports EposDatabase.cGlobalFlags
Imports Access.AccessZipLib.cAccessZipLib
Imports Newtonsoft.Json
Imports System.ComponentModel

Partial Public Class cReportTotals
    Inherits cRecordset

    ''' <summary>
    ''' Process Items Thread
    ''' </summary>
    Private Sub ProcessItemsThread()

        '-This must only ever run on one thread that is two processitems cannot run at the same time

        '-First check that the previous process items thread has completed

        Dim iErrors As Integer = 0
        Dim szError As String = String.Empty
        ' Holds only the latest per-record or file error text. The database pass resets it for
        ' each record, so it reflects the last record processed rather than the first failure,
        ' while iErrors keeps the full count.
        Dim szErrorPreProc As String = String.Empty
        Dim szMarkerFileName As String = String.Empty
        ' Mirrors m_bFinal and only gates the numbered trace lines written to the
        ' eProcessItemsThread log.
        Dim bDebugging As Boolean = m_bFinal

        If (bDebugging) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 1")
        End If


        ' The count is read outside any lock. There are at most seven checks 500 ms apart, about
        ' 3.5 seconds in all, and the loop leaves early once the count reaches zero. The SyncLock
        ' on m_DBUpdateLock below is what actually serialises runs.
        If (m_iProcessThreadCount > 0) Then
            For i As Integer = 0 To 6

                If (m_iProcessThreadCount <= 0) Then
                    Exit For
                End If

                cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "Waiting .. Count " & m_iProcessThreadCount)
                Threading.Thread.Sleep(500)             '-Wait for other process items thread to complete first
            Next i
        End If

        If (m_iProcessThreadCount > 0) Then
            ' Only a log line: the run carries on and queues on m_DBUpdateLock behind the other
            ' thread.
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "Warning #1 In Process For Sales Already")
        End If


        cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "In ProcessItemsThread ProcessItems Count: " & m_iProcessThreadCount)

        SyncLock m_MarkerUpdateLock
            Try 'create a marker file  -make sure that the marker file is not creating by 2 queued threads
                ' Pauses while holding the lock, so threads passing through it one after another
                ' read later times for the date-time based marker names.
                Threading.Thread.Sleep(30)
                szMarkerFileName = m_szAppPath & "ProcessMarkers\" & cUtilities.CreateDateTimeString(System.DateTime.Now, False) & ".SPM"
                ' Any failure here is swallowed. szMarkerFileName is then still set, and the
                ' delete at the end only logs if the file is absent. The marker stays on disk from
                ' before the database lock until after it is released.
                cUtilities.AddMarkerFile(szMarkerFileName, System.DateTime.Now.ToString)
            Catch ex As Exception
            End Try
        End SyncLock

        If (bDebugging) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 2")
        End If

        SyncLock m_DBUpdateLock

            ' Incremented inside the lock and decremented after the Try, so a caught exception
            ' still restores the count that the wait loop above polls.
            m_iProcessThreadCount = m_iProcessThreadCount + 1

            Try

                If (bDebugging) Then

                    cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 3")

                End If

                Dim objItem As cReportTotals.cProcessItem
                Dim objSalesFileWriter As cSalesFileWriter = Nothing

                Dim objReportTotalsCreator As New cReportTotals

                Dim objReturn As cReportTotals.cReturnedTotalsResult = Nothing

                Dim bOK As Boolean
                Dim iAttempts As Integer
                Dim bWrittenOK As Boolean

                ' Filled by ProcessTheItem and holds cReportTotalsDatabaseRec values. Hashtable
                ' enumeration order is unspecified, so lines are written in no particular order
                ' relative to the items.
                Dim colReportTotals As New Hashtable
                ' Records the GT2CollInOutUnit totals that the first pass has already added to the
                ' database. The second pass checks this list with Contains to avoid adding them
                ' twice.
                Dim arrAddedToDatabase As New ArrayList

                Dim objDataBaseRec As cReportTotals.cReportTotalsDatabaseRec

                Dim lOutputFile As System.IO.StreamWriter = Nothing
                Dim szoutputFileExt As String = "txt"

                If (m_iSendSalesToTerminal > 0) Then       'Till Nov 2017

                    Dim szTxtFile As String = m_szAppPath & "HandHeldSalesToSend\" & m_szFileGUID & ".{d}"
                    ' Handheld mode writes to a temporary ".{d}" file named by m_szFileGUID. It is
                    ' renamed to the .txt extension only after every total is written and the
                    ' writer is closed.
                    lOutputFile = cUtilities.OpenStreamWriter(szTxtFile, False, True)
                    If (lOutputFile Is Nothing) Then
                        ' When this file cannot be created, the second pass writes these totals
                        ' nowhere, because handheld mode never touches the database. Only this
                        ' single error is counted.
                        iErrors = iErrors + 1
                        szErrorPreProc = "Failed To Create File: " & m_szAppPath & "HandHeldSalesToSend\" & m_szFileGUID & ".{d}"
                        cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread ERROR: " & szErrorPreProc)
                    End If
                End If

                If (bDebugging) Then
                    cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 4")
                End If

                Dim dwThread As Int32 = Threading.Thread.CurrentThread.ManagedThreadId
                '===================================POS Link Sales ===============================================
                If (m_arrItems IsNot Nothing) Then
                    If (m_arrItems.Count > 0) Then
                        For Each objItem In m_arrItems
                            ' Both item lists merge into the same colReportTotals. The final
                            ' argument is False for these items and True for m_arrAllItems below.
                            ProcessTheItem(objItem, colReportTotals, iErrors, lOutputFile, szErrorPreProc, False)
                        Next
                    End If
                End If

                '===================================RenvaDex Sales ==============================================

                If (m_arrAllItems IsNot Nothing) Then
                    If (m_arrAllItems.Count > 0) Then
                        For Each objItem In m_arrAllItems
                            ProcessTheItem(objItem, colReportTotals, iErrors, lOutputFile, szErrorPreProc, True)
                        Next
                    End If
                End If


                If (bDebugging) Then
                    cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 5")
                End If

                Dim szErrorThisAttempt As String = String.Empty

                ' The RenvaDex file is written only when transactions are sent, the handheld mode
                ' is off and at least one total was gathered. Handheld mode writes its own file in
                ' the loop below instead.
                If (m_bSendTransactions) AndAlso (m_iSendSalesToTerminal < 1) AndAlso (colReportTotals.Count > 0) Then

                    ' objSalesFileWriter starts as Nothing, so a writer is created on every run
                    ' that reaches this block.
                    If objSalesFileWriter Is Nothing Then

                        ' The send file is keyed by business date, this ECR number and session
                        ' number.
                        objSalesFileWriter = New cSalesFileWriter(cSalesFileWriter.eNumType.eSalesDataToSend,
                                                                            m_szAppPath, m_dtBusDate,
                                                                            m_objThisEcr.EcrNo, m_iSessionNo, szoutputFileExt)
                        ' An open failure is shown, but the writer is kept, so the loop still
                        ' calls WriteLine and CloseFile on it. A failed CloseFile then sets
                        ' szError.
                        If (objSalesFileWriter.OpenFile() = False) Then
                            cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread ERROR: Failed To Open File: " & objSalesFileWriter.FileNameUsed)
                            ShowError("Record Sales Error", "Failed To Open File: " & objSalesFileWriter.FileNameUsed)
                        End If

                    End If

                    ' Counts PluStockStream totals when sales are by transaction. If none are
                    ' found, a zero PluStockStream line is added after the loop.
                    Dim iPosLinkSalesToSend As Integer = 0

                    For Each dbr As DictionaryEntry In colReportTotals

                        objDataBaseRec = CType(dbr.Value, cReportTotals.cReportTotalsDatabaseRec)

                        If (m_bSalesByTransaction AndAlso objDataBaseRec.ReportType = eNumReports.PluStockStream) Then                                  'Always send one even if no sales
                            iPosLinkSalesToSend = iPosLinkSalesToSend + 1
                        End If

                        ' Cleared only for GT2CollInOutUnit, which has its own write path below;
                        ' every other total gets the generic line.
                        bOK = True

                        If (objDataBaseRec.ReportType = cReportTotals.eNumReports.GrossTotals) Then
                            If (objDataBaseRec.ReportOffset = cReports.eGrossTotalReports.GT2CollInOutUnit) Then
                                bOK = False
                                ' GT2CollInOutUnit records are never written through the generic
                                ' write below. A record with figures is added to the database
                                ' here, and the database pass below then skips it. Its line
                                ' carries the accumulated level 1 totals that UpdateQtyVal returns
                                ' in objReturn, not this record's increment. An all-zero record, or
                                ' one whose add failed, writes no line and is left to that pass.
                                objReturn = Nothing
                                If (objDataBaseRec.Quantity <> 0) OrElse (objDataBaseRec.Value <> 0) OrElse (objDataBaseRec.StockQuantity <> 0) OrElse (objDataBaseRec.Weight <> 0) Then
                                    objReturn = UpdateQtyVal(objDataBaseRec.ReportType, objDataBaseRec.TerminalNo, objDataBaseRec.ReportOffset,
                                                                objDataBaseRec.SubReportOffset, objDataBaseRec.SubReportOffset2,
                                                                objDataBaseRec.Quantity, objDataBaseRec.Value, objDataBaseRec.StockQuantity, objDataBaseRec.Weight)
                                    ' This path makes a single add attempt. A failure is not
                                    ' retried here, because the record then stays out of
                                    ' arrAddedToDatabase.
                                    If (objReturn.m_szError.Length = 0) Then
                                        arrAddedToDatabase.Add(objDataBaseRec)
                                    Else
                                        objReturn = Nothing
                                    End If
                                End If
                                If (objSalesFileWriter IsNot Nothing) AndAlso (objReturn IsNot Nothing) Then     'Set initial terminal data

                                    ' For example, stored level 1 values of quantity 10 and value
                                    ' 40 plus an increment of quantity 2 and value 5 give m_dQty1
                                    ' 12 and m_dValue1 45. The line therefore carries 12 and 45.
                                    Dim objNewRec As New cReportTotals.cReportTotalsDatabaseRec
                                    objNewRec.ReportType = objDataBaseRec.ReportType
                                    objNewRec.ReportOffset = objDataBaseRec.ReportOffset
                                    objNewRec.SubReportOffset = objDataBaseRec.SubReportOffset
                                    objNewRec.SubReportOffset2 = objDataBaseRec.SubReportOffset2

                                    objNewRec.Quantity = objReturn.m_dQty1
                                    objNewRec.Value = objReturn.m_dValue1
                                    objNewRec.StockQuantity = objReturn.m_dStockQty1
                                    objNewRec.Weight = objReturn.m_dWeight1

                                    objSalesFileWriter.WriteLine(objNewRec.RenvaDexFileString)
                                End If
                            End If
                        End If
                        If bOK Then
                            If objSalesFileWriter IsNot Nothing Then
                                objSalesFileWriter.WriteLine(objDataBaseRec.RenvaDexFileString)
                            End If
                        End If

                    Next

                    If (m_bSalesByTransaction) Then
                        ' objSalesFileWriter is always set inside this block, so the padding line
                        ' needs no Nothing check. It writes one all-zero PluStockStream record.
                        If iPosLinkSalesToSend = 0 Then
                            Dim objNewRec As New cReportTotals.cReportTotalsDatabaseRec
                            objNewRec.ReportType = eNumReports.PluStockStream
                            objNewRec.ReportOffset = 0
                            objNewRec.SubReportOffset = 0
                            objNewRec.SubReportOffset2 = 0
                            objNewRec.Quantity = 0
                            objNewRec.Value = 0
                            objNewRec.StockQuantity = 0
                            objNewRec.Weight = 0L
                            objSalesFileWriter.WriteLine(objNewRec.RenvaDexFileString)
                        End If
                    End If

                    If (objSalesFileWriter IsNot Nothing) Then
                        ' A failed close sets szError, which leads to the unconditional Critical
                        ' Error box after the lock is released.
                        If Not objSalesFileWriter.CloseFile Then
                            szError = "Failed To Record RenvaDex Sales"
                            cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread ERROR: " & szError & " Fname: " & objSalesFileWriter.FileNameUsed)
                        End If

                        ' The writer is dropped so this run holds no reference to the closed file.
                        objSalesFileWriter = Nothing
                    End If
                End If

                If (bDebugging) Then
                    cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 6")
                End If

                ' The second pass either writes each total to the handheld file or adds it to the
                ' database, never both. The mode depends on m_iSendSalesToTerminal. A total the
                ' send-file pass above already added to the database is not added again.
                For Each dbr As DictionaryEntry In colReportTotals
                    objDataBaseRec = CType(dbr.Value, cReportTotals.cReportTotalsDatabaseRec)

                    If (m_iSendSalesToTerminal > 0) Then  'till Nov 2017

                        If (lOutputFile IsNot Nothing) Then
                            Try
                                ' Handheld lines use ReportTotalsString, not the RenvaDex format.
                                ' A write exception is counted for that line and the loop moves on
                                ' to the next total.
                                lOutputFile.WriteLine(objDataBaseRec.ReportTotalsString)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread WriteLine ERROR: " & ex.Message)
                                iErrors = iErrors + 1
                                szErrorPreProc = ex.Message
                            End Try
                        End If
                    ElseIf (arrAddedToDatabase.Contains(objDataBaseRec) = False) Then
                        ' Database mode makes up to four UpdateQtyVal attempts with no delay and
                        ' logs each failure. One error is counted for the record only if all four
                        ' attempts fail. An all-zero total returns no error without touching the
                        ' table, so it counts as written.
                        bWrittenOK = False
                        szErrorPreProc = String.Empty
                        For iAttempts = 1 To 4
                            objReturn = UpdateQtyVal(objDataBaseRec.ReportType, objDataBaseRec.TerminalNo, objDataBaseRec.ReportOffset,
                                                        objDataBaseRec.SubReportOffset, objDataBaseRec.SubReportOffset2,
                                                        objDataBaseRec.Quantity, objDataBaseRec.Value, objDataBaseRec.StockQuantity, objDataBaseRec.Weight)

                            szErrorPreProc = objReturn.m_szError
                            If (szErrorPreProc.Length = 0) Then
                                bWrittenOK = True
                                Exit For
                            Else
                                cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread UpdateQtyVal ERROR: " & szErrorPreProc)
                            End If
                        Next iAttempts

                        If (bWrittenOK = False) Then
                            iErrors = iErrors + 1
                        End If
                    End If
                Next

                If (bDebugging) Then
                    cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 7")
                End If

                If (lOutputFile IsNot Nothing) Then                                     'Else file would be empty
                    ' The writer is closed before the rename, so the .txt name only ever appears
                    ' on a finished file. A failed rename counts an error and leaves the ".{d}"
                    ' file in place.
                    cUtilities.CloseStreamWriter(lOutputFile)
                    If Not cUtilities.MoveFileEx(m_szAppPath & "HandHeldSalesToSend\" & m_szFileGUID & ".{d}", m_szAppPath & "HandHeldSalesToSend\" & m_szFileGUID & "." & szoutputFileExt) Then
                        iErrors = iErrors + 1
                        szErrorPreProc = ("Failed To Move File " & m_szAppPath & "HandHeldSalesToSend\" & m_szFileGUID & ".{d}")
                    End If
                End If


                If (m_arrItems IsNot Nothing) Then
                    If (m_arrItems.Count > 0) Then
                        ' Reached only when no exception was thrown. After a caught exception,
                        ' both lists keep their items for the next run.
                        m_arrItems.Clear()
                    End If
                End If

                If (m_arrAllItems IsNot Nothing) Then
                    If (m_arrAllItems.Count > 0) Then
                        m_arrAllItems.Clear()
                    End If
                End If

                If (bDebugging) Then
                    cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 8")
                End If

            Catch ex As Exception

                ' Exceptions are only logged. They are neither added to iErrors nor shown to the
                ' user.
                cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread EX: " & ex.Message)
            End Try

            m_iProcessThreadCount = m_iProcessThreadCount - 1

        End SyncLock

        ' The marker is deleted after the database lock is released, whether or not this run had
        ' errors.
        If (cUtilities.DeleteFile(szMarkerFileName) = False) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread Failed To Delete Marker: " & szMarkerFileName)     'maybe it was deleted - by ProcessTask - to make sure that all sales are saved during shutdown
        End If

        If (bDebugging) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 9 " & szError)
        End If

        ' szError is set only when closing the RenvaDex file fails, and that case is always shown.
        ' Per-record errors are shown only when m_bAlertOnError is set.
        If (szError.Length > 0) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread ShowError: " & szError)
            ShowError("Critical Error", szError)
        End If

        If (bDebugging) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "In ProcessItemsThread - 10 " & iErrors.ToString)
        End If
        If (m_bAlertOnError) AndAlso (iErrors > 0) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "ProcessItemsThread ShowError: " & szErrorPreProc)
            ' szErrorPreProc carries only the last error text, so the box can show a detail that
            ' differs from the first failure counted.
            ShowError("Critical Error", "Cannot Save Sales Contact Support " & szErrorPreProc)
        End If

        ' Decremented once per run, after all alerts and outside both locks.
        m_lProcessCount = m_lProcessCount - 1

        cLog.Log(m_szAppPath, cLog.eLogType.eWriteSales, "Out ProcessItemsThread Count: " & m_iProcessThreadCount & " ErrorCount: " & iErrors & " Error: " & szError)

        If (bDebugging) Then
            cLog.Log(m_szAppPath, cLog.eLogType.eProcessItemsThread, "Out ProcessItemsThread Process Count =  " & m_lProcessCount.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Called off the UI thread of objForm, it re-invokes itself there to show the message. Exceptions from Invoke are
    ''' swallowed, so a closed or disposed form drops the message.
    ''' </summary>
    Private Sub ShowMessage(ByVal objForm As Form, ByVal szAppPath As String, ByVal szTitle As String, ByVal szMsg As String)

        'Allows forms background threads to display messages or errors on the UI thread

        Dim bInvokeRequired As Boolean = False
        ' With no form, InvokeRequired stays False and the box is shown with a Nothing owner on
        ' the calling thread.
        If (objForm IsNot Nothing) Then
            bInvokeRequired = objForm.InvokeRequired
        End If

        If bInvokeRequired Then
            ' Invoke runs this same method on the form's thread, where InvokeRequired is False, so
            ' the second call reaches MessageBox.Show.
            Dim d As New DelegateSafeShowMessage(AddressOf ShowMessage)
            Try
                ' Control.Invoke is synchronous, so the background thread waits here until the
                ' modal box is dismissed.
                objForm.Invoke(d, New Object() {objForm, szAppPath, szTitle, szMsg})
            Catch ex As Exception

            End Try
        Else
            MessageBox.Show(objForm, szMsg, szTitle)
        End If
    End Sub

    ''' <summary>
    ''' Despite the comment below, the code zeros RepValue level columns, not stock quantity, on
    ''' GrossTotals rows with ReportOffset 2, for every terminal. An iLevel of 0 or less clears
    ''' levels 1 to 4; a positive iLevel clears only that level. For example, iLevel 3 runs one
    ''' UPDATE on RepValueL3. iLevel goes straight into the column name, so only 1 to 4 match the
    ''' level columns that UpdateQtyVal writes.
    ''' </summary>
    Public Sub ResetGT2(ByVal iLevel As Integer)
        'Runs when tills gt2 are cleared on the EPOS system
        '-Simply clears all the StockQty in the sales.

        Dim I As Integer
        Dim iStart As Integer = 1
        Dim iEnd As Integer = 4
        If (iLevel > 0) Then
            iStart = iLevel
            iEnd = iLevel
        End If

        For I = iStart To iEnd
            ' The ReportOffset is fixed at 2 and the table comes from this recordset's TableName.
            Execute("UPDATE " & TableName & " SET RepValueL" & I & " = 0 Where ReportType=" & CInt(cReportTotals.eNumReports.GrossTotals) & " AND ReportOffset=2", True)
        Next I

    End Sub

    ''' <summary>
    ''' Walks every row that FindSales matches with the report type and three offsets. Each row
    ''' becomes a record stamped with iTerminalNo, and CreateSendFile opens, writes and closes one
    ''' file per row.
    ''' </summary>
    Public Sub SendSales(ByVal dtBusDate As Date, ByVal szAppPath As String,
                         ByVal eReport As cReportTotals.eNumReports,
                         ByVal lOffset1 As Long, ByVal lOffset2 As Long, ByVal lOffset3 As Long,
                         ByVal iTerminalNo As Integer,
                         ByVal iSessionNo As Integer)


        If (FindSales(eReport, lOffset1, lOffset2, lOffset3) = True) Then


            While (Not EOF)

                Dim objDataBaseRec As New cReportTotals.cReportTotalsDatabaseRec
                objDataBaseRec.initFromDataBase(Me, iTerminalNo)

                CreateSendFile(dtBusDate, szAppPath, iTerminalNo, objDataBaseRec, iSessionNo)

                MoveNext()

            End While

        End If

        ' Close runs whether or not FindSales found rows.
        Close()

    End Sub


    ''' <summary>
    ''' Writes one record's RenvaDex line to a new send file. It returns False without creating
    ''' anything when the SendTransactionsViaInternet option is off.
    ''' </summary>
    Public Shared Function CreateSendFile(ByVal dtBusDate As Date, ByVal szAppPath As String,
                                           ByVal iTerminalNo As Integer,
                                           ByVal objDataBaseRec As cReportTotals.cReportTotalsDatabaseRec,
                                           ByVal iSessionNo As Integer) As Boolean

        CreateSendFile = False

        If (cGlobalFlags.GetOption(eFlagOptions.SendTransactionsViaInternet)) Then        '-Default is create file always

            Dim objSalesFileWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.eSalesDataToSend,
                                                               szAppPath, dtBusDate, iTerminalNo, iSessionNo, "txt")
            If objSalesFileWriter.OpenFile Then
                Dim szRecordString As String = objDataBaseRec.RenvaDexFileString
                objSalesFileWriter.WriteLine(szRecordString)
            End If
            ' CloseFile runs even when OpenFile failed, and its result becomes the return value.
            CreateSendFile = objSalesFileWriter.CloseFile

        End If

    End Function

    ''' <summary>
    ''' Writes a single command record only when a company code is set and the
    ''' SendTransactionsViaInternet option is on; otherwise it returns False. The command goes in
    ''' ReportOffset with ReportType RenvaDexCommand.
    ''' </summary>
    Public Shared Function CreateRenvaDexCommand(ByVal dtBusDate As Date, ByVal szAppPath As String,
                                           ByVal iTerminalNo As Integer, ByVal eCommand As cReportTotals.eNumRenvaDexCommands, ByVal szExtraData As String, ByVal iSessionNo As Integer) As Boolean

        CreateRenvaDexCommand = False

        If cGlobalOptions.GetOption.CompanyCode.Length > 0 Then                    '-Requires a company code
            If cGlobalFlags.GetOption(eFlagOptions.SendTransactionsViaInternet) Then        '-Default is create file always
                Dim objSalesFileWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.eSalesDataToSend,
                                                               szAppPath, dtBusDate, iTerminalNo, iSessionNo, "txt")
                ' Unlike CreateSendFile, a failed open returns False without calling CloseFile.
                If objSalesFileWriter.OpenFile Then
                    Dim objDataBaseRec As New cReportTotals.cReportTotalsDatabaseRec
                    With objDataBaseRec
                        .ReportType = eNumReports.RenvaDexCommand
                        .TerminalNo = iTerminalNo
                        .ReportOffset = eCommand
                    End With
                    Dim szRecordString As String = objDataBaseRec.RenvaDexFileString
                    If (szExtraData IsNot Nothing) AndAlso (szExtraData.Length > 0) Then
                        ' Extra data is appended after the record's own fields, followed by one
                        ' SEPERATECHAR. A Nothing or empty szExtraData adds nothing.
                        szRecordString = szRecordString & szExtraData & Chr(cUtilities.eAsciiCodes.SEPERATECHAR)
                    End If
                    objSalesFileWriter.WriteLine(szRecordString)
                    CreateRenvaDexCommand = objSalesFileWriter.CloseFile
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Builds one record from the current row of dbRec and writes it as a single-line send file. It
    ''' returns False if the open fails, else the CloseFile result.
    ''' </summary>
    Public Function WriteSalesData(ByVal szAppPath As String, ByVal dbRec As cReportTotals, ByVal dtBusDate As Date, ByVal iTerminalNo As Integer, ByVal iSessionNo As Integer) As Boolean

        Dim objSalesFileWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.eSalesDataToSend,
                                                           szAppPath, dtBusDate, iTerminalNo, iSessionNo, "txt")
        WriteSalesData = False

        If (objSalesFileWriter.OpenFile = True) Then

            Dim objDBRec As New cReportTotals.cReportTotalsDatabaseRec
            objDBRec.initFromDataBase(dbRec)
            objSalesFileWriter.WriteLine(objDBRec.RenvaDexFileString)
            WriteSalesData = objSalesFileWriter.CloseFile

        End If

    End Function

    ''' <summary>
    ''' Writes every record in the list to one send file. An empty list still opens and closes a
    ''' file with no lines.
    ''' </summary>
    Public Function WriteSalesData(ByVal szAppPath As String, ByVal arrReportTotalsDatabaseRec As ArrayList, ByVal dtBusDate As Date, ByVal iTerminalNo As Integer, ByVal iSessionNo As Integer) As Boolean

        Dim objSalesFileWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.eSalesDataToSend, szAppPath, dtBusDate, iTerminalNo, iSessionNo, "txt")
        WriteSalesData = False

        If (objSalesFileWriter.OpenFile = True) Then

            Dim objDBRec As cReportTotals.cReportTotalsDatabaseRec
            For Each objDBRec In arrReportTotalsDatabaseRec
                objSalesFileWriter.WriteLine(objDBRec.RenvaDexFileString)
            Next
            WriteSalesData = objSalesFileWriter.CloseFile
        End If

    End Function


    ''' <summary>
    ''' Writes to the ePosLinkRoot location rather than eSalesDataToSend. Success is signalled by
    ''' returning the file name used; an empty string means the open or the close failed.
    ''' </summary>
    Public Function WriteSalesDataForImidateSend(ByVal szAppPath As String, ByVal arrReportTotalsDatabaseRec As ArrayList, ByVal dtBusDate As Date, ByVal iTerminalNo As Integer, ByVal iSessionNo As Integer) As String



        Dim objSalesFileWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.ePosLinkRoot, szAppPath, dtBusDate, iTerminalNo, iSessionNo, "txt")
        WriteSalesDataForImidateSend = String.Empty

        If (objSalesFileWriter.OpenFile = True) Then

            Dim objDBRec As cReportTotals.cReportTotalsDatabaseRec
            For Each objDBRec In arrReportTotalsDatabaseRec
                objSalesFileWriter.WriteLine(objDBRec.RenvaDexFileString)
            Next
            If (objSalesFileWriter.CloseFile = True) Then
                WriteSalesDataForImidateSend = objSalesFileWriter.FileNameUsed
            End If

        End If

    End Function

    ''' <summary>
    ''' Adds one set of increments to the ReportTotals row identified by report type, terminal and
    ''' three offsets, creating the row if none exists. It returns the new totals for all four
    ''' levels, or an error text. m_objUpdateLock serialises every caller, including
    ''' ProcessItemsThread and any other thread.
    ''' </summary>
    Public Function UpdateQtyVal(ByVal eReportType As cReportTotals.eNumReports, ByVal iTerminalNo As Integer,
                                 ByVal lReportOffset As Long, ByVal lReportSubOffset1 As Long, ByVal lReportSubOffset2 As Long,
                                 ByVal dQty As Double, ByVal dValue As Double, ByVal dStockQty As Double, ByVal dWeight As Double) As cReportTotals.cReturnedTotalsResult

        Dim objResult As New cReportTotals.cReturnedTotalsResult
        Dim dValues(3) As Double
        Dim dQtys(3) As Double
        Dim dStockQtys(3) As Double
        Dim dWeights(3) As Double

        Dim szSQL As String = "Select ID,ReportType,TerminalNo,ReportOffset,SubReportOffset,SubReportOffset2,RepQuantityL1,RepQuantityL2,RepQuantityL3,RepQuantityL4,RepStockQuantityL1,RepStockQuantityL2, RepStockQuantityL3,RepStockQuantityL4,RepValueL1,RepValueL2,RepValueL3,RepValueL4,RepWeightL1,RepWeightL2,RepWeightL3,RepWeightL4 From ReportTotals WHERE ReportType=" & CInt(eReportType) &
                              " AND TerminalNo=" & iTerminalNo &
                              " AND ReportOffset=" & lReportOffset &
                              " AND SubReportOffset=" & lReportSubOffset1 &
                              " AND SubReportOffset2=" & lReportSubOffset2

        Dim bUpdate As Boolean = True
        ' All four increments zero: nothing is read or written, and the result carries zero totals
        ' with no error, not the stored values.
        If (dQty = 0) AndAlso (dStockQty = 0) AndAlso (dValue = 0) AndAlso (dWeight = 0) Then
            bUpdate = False
        End If

        If bUpdate Then
            SyncLock m_objUpdateLock
                If Open(szSQL, False) Then
                    If Not EOF Then
                        ' An existing row is edited in place; a new row gets its five key fields
                        ' set before the totals are computed.
                        Edit()
                    Else
                        AddNew()
                        Fields("ReportType", Nothing) = eReportType
                        Fields("ReportOffset", Nothing) = lReportOffset
                        Fields("SubReportOffset", Nothing) = lReportSubOffset1
                        Fields("SubReportOffset2", Nothing) = lReportSubOffset2
                        Fields("TerminalNo", Nothing) = iTerminalNo
                    End If

                    ' Each of the four levels receives the same increment on top of its own stored
                    ' total.
                    dQtys(0) = DoubleValue("RepQuantityL1") + dQty
                    dQtys(1) = DoubleValue("RepQuantityL2") + dQty
                    dQtys(2) = DoubleValue("RepQuantityL3") + dQty
                    dQtys(3) = DoubleValue("RepQuantityL4") + dQty

                    dStockQtys(0) = DoubleValue("RepStockQuantityL1") + dStockQty
                    dStockQtys(1) = DoubleValue("RepStockQuantityL2") + dStockQty
                    dStockQtys(2) = DoubleValue("RepStockQuantityL3") + dStockQty
                    dStockQtys(3) = DoubleValue("RepStockQuantityL4") + dStockQty

                    dValues(0) = DoubleValue("RepValueL1") + dValue
                    dValues(1) = DoubleValue("RepValueL2") + dValue
                    dValues(2) = DoubleValue("RepValueL3") + dValue
                    dValues(3) = DoubleValue("RepValueL4") + dValue

                    dWeights(0) = DoubleValue("RepWeightL1") + dWeight
                    dWeights(1) = DoubleValue("RepWeightL2") + dWeight
                    dWeights(2) = DoubleValue("RepWeightL3") + dWeight
                    dWeights(3) = DoubleValue("RepWeightL4") + dWeight

                    objResult.m_dQty1 = dQtys(0)
                    objResult.m_dQty2 = dQtys(1)
                    objResult.m_dQty3 = dQtys(2)
                    objResult.m_dQty4 = dQtys(3)

                    objResult.m_dStockQty1 = dStockQtys(0)
                    objResult.m_dStockQty2 = dStockQtys(1)
                    objResult.m_dStockQty3 = dStockQtys(2)
                    objResult.m_dStockQty4 = dStockQtys(3)

                    ' Values are rounded to 6 decimals and weights to 4; quantities are left as
                    ' computed. For example, 1.1 + 2.2 is 3.3000000000000003 as a Double and is
                    ' stored as 3.3, and 0.1 + 0.2 weight is stored as 0.3.
                    objResult.m_dValue1 = Math.Round(dValues(0), 6)
                    objResult.m_dValue2 = Math.Round(dValues(1), 6)
                    objResult.m_dValue3 = Math.Round(dValues(2), 6)
                    objResult.m_dValue4 = Math.Round(dValues(3), 6)

                    objResult.m_dWeight1 = Math.Round(dWeights(0), 4)
                    objResult.m_dWeight2 = Math.Round(dWeights(1), 4)
                    objResult.m_dWeight3 = Math.Round(dWeights(2), 4)
                    objResult.m_dWeight4 = Math.Round(dWeights(3), 4)

                    Fields("RepQuantityL1", Nothing) = objResult.m_dQty1
                    Fields("RepQuantityL2", Nothing) = objResult.m_dQty2
                    Fields("RepQuantityL3", Nothing) = objResult.m_dQty3
                    Fields("RepQuantityL4", Nothing) = objResult.m_dQty4

                    Fields("RepValueL1", Nothing) = objResult.m_dValue1
                    Fields("RepValueL2", Nothing) = objResult.m_dValue2
                    Fields("RepValueL3", Nothing) = objResult.m_dValue3
                    Fields("RepValueL4", Nothing) = objResult.m_dValue4

                    Fields("RepStockQuantityL1", Nothing) = objResult.m_dStockQty1
                    Fields("RepStockQuantityL2", Nothing) = objResult.m_dStockQty2
                    Fields("RepStockQuantityL3", Nothing) = objResult.m_dStockQty3
                    Fields("RepStockQuantityL4", Nothing) = objResult.m_dStockQty4

                    Fields("RepWeightL1", Nothing) = objResult.m_dWeight1
                    Fields("RepWeightL2", Nothing) = objResult.m_dWeight2
                    Fields("RepWeightL3", Nothing) = objResult.m_dWeight3
                    Fields("RepWeightL4", Nothing) = objResult.m_dWeight4

                    If Not Update() Then
                        ' The returned totals still hold the computed figures when Update fails,
                        ' so callers must check m_szError before using them.
                        objResult.m_szError = GetLastError().Description
                    End If
                Else
                    objResult.m_szError = GetLastError().Description
                End If
                ' Close runs inside the lock on both the success and the failure path, so the next
                ' caller starts with a closed recordset.
                Close()
            End SyncLock
        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Packs one batch report row into the descriptor string that BuildReport takes, then renders
    ''' the result into objReportView. It returns bPrinted, which stays False unless MakeReport
    ''' changes it.
    ''' </summary>
    Public Function BuildSingleReport(ByVal szAppPath As String, ByVal objClerk As cClerkRec, ByVal objEcrRec As cECRRec,
                                      ByVal objBatchReportsDetRec As cBatchReportsDetRec, ByVal dtBusDate As Date,
                                      ByVal objReportView As CustomControl.ReportView,
                                      ByVal eTimeZone As cReportTotals.cTimeBandArray.eBandIntervals,
                                      ByVal objThisEcrRec As cECRRec, ByVal bFromTCPSession As Boolean) As Boolean

        Dim bReset As Boolean = False
        Dim iLevel As Integer = 1
        Dim objReportSummary As cReportSummary = Nothing
        Dim bFirstReport As Boolean = True
        Dim bPrinted As Boolean = False
        Dim arrReports(0) As String
        Dim szReport As String = String.Empty
        Dim szFontName As String = cGlobalOptions.GetOption.m_ReportFontName
        Dim iFontSize As Integer = 8

        ' Only the font name is compared, so a view already using the configured font at another
        ' size keeps that size.
        If (objReportView.Font.Name <> szFontName) Then
            objReportView.Font = CustomControl.cFonts.GetFont(szFontName, iFontSize, FontStyle.Regular)
        End If

        ' Eight fields, each terminated by Chr(2), in this order: report number, sequence, reset
        ' flag, level, report type as an integer, and three offsets.
        szReport = szReport & objBatchReportsDetRec.m_lReportNo & Chr(2)
        szReport = szReport & objBatchReportsDetRec.m_lReportSeq & Chr(2)
        ' The Boolean concatenates as its text, "False", and the level is always 1.
        szReport = szReport & bReset & Chr(2)
        szReport = szReport & iLevel & Chr(2)
        szReport = szReport & CInt(objBatchReportsDetRec.m_eReportType) & Chr(2)
        szReport = szReport & objBatchReportsDetRec.m_lReportOffset & Chr(2)
        szReport = szReport & objBatchReportsDetRec.m_lReportSubOffset & Chr(2)
        szReport = szReport & objBatchReportsDetRec.m_lReportSubOffset2 & Chr(2)
        arrReports(0) = szReport

        ' No report is built without an ECR record or when the report type is zero. MakeReport is
        ' then skipped, and the method returns False.
        If (objEcrRec IsNot Nothing) AndAlso (objBatchReportsDetRec.m_eReportType <> 0) Then
            objReportSummary = BuildReport(szAppPath, objEcrRec.EcrNo, arrReports, dtBusDate, False)
        End If

        If (objReportSummary IsNot Nothing) Then
            objReportSummary.MakeReport(objReportView, Nothing, objBatchReportsDetRec, szFontName, iFontSize, bFirstReport, objEcrRec, bPrinted, eTimeZone, Nothing, objThisEcrRec, bFromTCPSession)
        End If

        Return bPrinted

    End Function

End Class
