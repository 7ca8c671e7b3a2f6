' Reloads a saved transaction from a file, posts a transaction's pending sales and journal lines,
' and picks which lines belong on fiscal documents. It also defines helpers that adjustment logic
' uses to count and price items, plus serializable flag classes for interval printing and wastage.
' WritePendingSales collects lines from m_collTransactions and m_collJournalItems into a
' cReportTotals and a cJournalFile, then calls ProcessItems on each and reports both outcomes in
' one cWritePendingSalesResult. It runs inside a lock, sets each line's JournalWritten flag and
' empties m_collJournalItems, so a second call does not post the same lines again. cWatchBasket
' keeps its claims in the items' QtyToAdjust and in a per-key table, so Reset must run before a
' new requirement is tested.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Imports EposDatabase.JournalItem
Imports Database
Imports Newtonsoft.Json

Partial Public Class cTransaction

#Region "Class Variables"


    ' ''' <summary>
    ' ''' construct from a file
    ' ''' </summary>
    ' ''' <param name="szFileName">name of file containing serialization of cTransaction</param>
    ' ''' <param name="bDeleteIfFaultyTransaction">if true the file will be deleted</param>
    ' ''' <param name="szErr">Returned error</param>
    ' ''' <returns>New Transaction</returns>
    Public Shared Function Deserialize(ByVal szFileName As String, ByVal bDeleteIfFaultyTransaction As Boolean, _
                                                                                 ByRef szErr As String) As cTransaction
        Dim oTrans As cTransaction
        oTrans = Nothing
        ' Sleep(0) only gives up the rest of the current time slice; it does not wait for a fixed
        ' time.
        If (bDeleteIfFaultyTransaction) Then
            Threading.Thread.Sleep(0)
        End If
        ' A null or empty name skips all work and returns Nothing, and szErr is left exactly as
        ' the caller passed it.
        If (String.IsNullOrEmpty(szFileName) = False) Then

            Dim objFile As System.IO.FileStream = Nothing
            Dim bError As Boolean = False
            ' From here on szErr is never Nothing, so callers can read or concatenate it safely
            ' even when there was no failure.
            If (szErr Is Nothing) Then
                szErr = String.Empty
            End If

            ' When the file is missing, no open is tried, szErr names the file and Nothing is
            ' returned.
            If (cUtilities.FileExists(szFileName)) Then
                ' Makes up to five open attempts with a 300 ms wait after each failure, so the
                ' worst case is about 1.5 s of waiting. If every attempt fails, szErr holds the
                ' last exception message and no deserialization is tried.
                For n As Integer = 1 To 5
                    Try
                        objFile = New System.IO.FileStream(szFileName, IO.FileMode.Open, IO.FileAccess.Read)
                    Catch ex As Exception
                        objFile = Nothing
                        szErr = "Cannot Open File: " & szFileName & " Error: " & ex.Message
                    End Try
                    If (objFile Is Nothing) Then
                        Threading.Thread.Sleep(300)
                    Else
                        ' A later successful open clears the message left by an earlier failed
                        ' attempt.
                        szErr = String.Empty
                        Exit For
                    End If
                Next
            Else
                szErr = "File Not Found: " & szFileName
            End If


            If (objFile Is Nothing = False) Then

                ' Only an error reported in this result sets bError, and bError alone decides
                ' whether the file is deleted below.
                Dim objResults As cUtilities.DeSerializeResult = cUtilities.Deserialize(oTrans, objFile)

                If (objResults.m_bError = True) Then
                    szErr = objResults.m_szError
                    bError = True
                Else
                    Dim lLen As Long = objResults.m_lFileLen
                End If
                ' The stream is closed whether deserialization succeeded or failed, so the file
                ' can then be deleted.
                cUtilities.CloseFileStream(objFile)
            End If

            ' Deletion happens only after a deserialization error, never when the file was missing
            ' or could not be opened.
            If (bError = True) Then
                If (bDeleteIfFaultyTransaction = True) Then
                    cUtilities.DeleteFile(szFileName)
                    ' The path is lowered before the search, so the folder match ignores case. The
                    ' track to delete is the file name without its extension, so a file named
                    ' 1234.xml in that folder removes track "1234".
                    If szFileName.ToLower.IndexOf("\trackmaster\") > -1 Then
                        Dim objTracklist As New cTrackingMaster()

                        Dim szTrackName As String = IO.Path.GetFileNameWithoutExtension(szFileName)
                        objTracklist.DeleteTrack(szTrackName, False)
                        objTracklist.Close()

                    End If
                End If
            End If

        End If
        ' Returns Nothing when the name is empty, the file is missing or it cannot be opened.
        ' Otherwise it returns whatever cUtilities.Deserialize left in oTrans.
        Return oTrans
    End Function

    ''' <summary>
    ''' Posts one line to both the sales totals and the journal. Then, for each consolidated
    ''' adjustment on the line that is not corrected, it builds and posts an ePlusDiscount line that
    ''' copies the parent's sale, correction, refund and comp details, so the discount is counted in
    ''' the same places as the parent. A line with no adjustment keys, or an empty set of keys,
    ''' posts only itself.
    ''' </summary>
    Private Sub AddTransItem(ByVal objECR As cECRRec, ByVal objItem As cTransItem, _
                                                 ByRef objSalesDataFinal As cReportTotals, ByRef objJournalFileFinal As cJournalFile)
        objSalesDataFinal.AddAllItem(objItem, objECR.BusinessDate, objECR.EcrNo, RecalledTransaction)
        objJournalFileFinal.AddAllItem(objItem, objECR.BusinessDate)

        Dim collKeys As SortedList = objItem.ConsolidatedAdjustMentKeys
        If Not collKeys Is Nothing Then
            If collKeys.Count > 0 Then
                Dim objAdj As cAdjustmentTotal
                ' A SortedList enumerates as DictionaryEntry pairs in key order, so the discount
                ' lines are posted in key order. Entries whose value is Nothing are skipped.
                For Each objVal In collKeys
                    Dim objEntry As DictionaryEntry = CType(objVal, DictionaryEntry)

                    objAdj = CType(objEntry.Value, cAdjustmentTotal)
                    If objAdj Is Nothing = False Then
                        If objAdj.bCorrected = False Then
                            Dim objItemAdj As New cTransItem
                            objItemAdj.LineSalesMode = objItem.LineSalesMode
                            objItemAdj.LineSalesType = objItem.LineSalesType
                            objItemAdj.Offset = objItem.Offset
                            objItemAdj.AdjustmentNo = objAdj.lAdjustMentNo

                            ' The parent's Offset is kept both in Offset and in LongData1, and
                            ' LinkedLineKey ties the discount to the parent line.
                            objItemAdj.LongData1 = objItem.Offset
                            objItemAdj.LineType = cTransItem.eLineTypes.ePlusDiscount
                            objItemAdj.TotalValue = objAdj.dValue
                            objItemAdj.Description = "Disc For: " & objItem.Description
                            objItemAdj.LinkedLineKey = objItem.LineKey
                            objItemAdj.BusDateSold = objItem.BusDateSold
                            objItemAdj.EcrSoldItem = objItem.EcrSoldItem
                            objItemAdj.TimeSold = objItem.TimeSold
                            ' The discount always counts once and carries the whole adjustment
                            ' value. A parent of quantity 3 with an adjustment of 1.50 gives one
                            ' line of quantity 1 and value 1.50.
                            objItemAdj.Quantity = 1
                            objItemAdj.StockQuantity = 1
                            objItemAdj.ClerkSoldItem = objItem.ClerkSoldItem
                            objItemAdj.CorrectedStatus = objItem.CorrectedStatus
                            objItemAdj.BusDateCorrected = objItem.BusDateCorrected
                            objItemAdj.EcrCorrectedItem = objItem.EcrCorrectedItem
                            objItemAdj.TimeCorrected = objItem.TimeCorrected
                            objItemAdj.ClerkCorrectedItem = objItem.ClerkCorrectedItem
                            objItemAdj.RefundType = objItem.RefundType
                            objItemAdj.ErrorCorrectReason = objItem.ErrorCorrectReason
                            objItemAdj.RefundReason = objItem.RefundReason
                            objItemAdj.IsServiceCharge = objAdj.bServiceCharge
                            objItemAdj.SeatingArea = objItem.SeatingArea
                            objItemAdj.TimeComped = objItem.TimeComped
                            objItemAdj.ClerkCompedItem = objItem.ClerkCompedItem

                            objSalesDataFinal.AddAllItem(objItemAdj, objECR.BusinessDate, objECR.EcrNo, RecalledTransaction)
                            objJournalFileFinal.AddAllItem(objItemAdj, objECR.BusinessDate)
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorts the transaction's lines against fiscal documents. A line with no FiscalDocRef is
    ''' listed as to be processed only if it is uncorrected and counts toward the subtotal. A
    ''' referenced line goes into m_arrItemsWritten if its document recorded it as uncorrected. It
    ''' is also listed as to be processed when its correction status has changed since that
    ''' document, so a line written uncorrected and later voided appears in both lists.
    ''' </summary>
    Public Function GetItemsToBeWritten() As cGetFiscalItemsResult
        Dim objResult As New cGetFiscalItemsResult
        objResult.m_objTransaction = Me
        ' An empty item list returns a result that holds only the transaction reference.
        If Not TransItems.Items() Is Nothing AndAlso TransItems.Items().Count > 0 AndAlso _
           Not TransItems Is Nothing AndAlso Not TransItems.Items() Is Nothing Then
            For Each objItem As cTransItem In TransItems.Items()
                If objItem Is Nothing = False Then
                    If objItem.FiscalDocRef Is Nothing Then
                        If objItem.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected AndAlso objItem.AddToSubTotal Then
                            objResult.m_arrPlusProcessed.Add(objItem)
                        End If
                    Else
                        If objItem.FiscalDocRef.CorrectionStatus = cTransItem.eCorrectionType.eNotCorrected Then
                            objResult.m_arrItemsWritten.Add(objItem)
                        End If
                        If objItem.FiscalDocRef.CorrectionStatus <> objItem.CorrectedStatus AndAlso objItem.AddToSubTotal Then
                            objResult.m_arrPlusProcessed.Add(objItem)
                        End If
                    End If
                End If
            Next
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Unlike GetItemsToBeWritten, this picks every line already referenced by a fiscal document
    ''' that counts toward the subtotal, whatever its correction status.
    ''' </summary>
    Public Function GetFiscalOrders() As cGetFiscalItemsResult
        Dim objResult As New cGetFiscalItemsResult
        objResult.m_objTransaction = Me
        If Not TransItems Is Nothing AndAlso Not TransItems.Items() Is Nothing AndAlso TransItems.Items().Count > 0 Then
            For Each objItem As cTransItem In TransItems.Items()
                If Not objItem Is Nothing AndAlso Not objItem.FiscalDocRef Is Nothing AndAlso objItem.AddToSubTotal Then
                    objResult.m_arrPlusProcessed.Add(objItem)
                End If
            Next
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Builds fresh sales totals and a fresh journal file for this call, fills them from the
    ''' transaction, and processes them. Each ProcessItems returns success, and the result stores
    ''' the negated value as m_bJournalError or m_bSalesError. The lists in the result record which
    ''' lines and which PLU lines were handled.
    ''' </summary>
    Public Function WritePendingSales(ByVal szAppPath As String, ByVal objECR As cECRRec, ByVal dtBusDate As Date, _
                                      ByVal bSendTransactions As Boolean, ByVal bAlertOnError As Boolean, _
                                      ByVal iSendSalesToTerminal As Integer, ByVal lTransactionNo As Long, _
                                      ByRef objCurrentClerk As cClerkRec, ByVal bSalesByTransaction As Boolean, _
                                      ByVal bFinal As Boolean, ByRef objPosError As cPosError, ByVal szLocation As String, _
                                      ByVal iSessionNo As Integer, ByVal bOnThread As Boolean, _
                                      ByVal eLogFile As cLog.eLogType) As cWritePendingSalesResult
        Dim objResult As New cWritePendingSalesResult
        ' A final write always logs to eCompleteTransaction, whatever log type the caller passed.
        If bFinal Then
            eLogFile = cLog.eLogType.eCompleteTransaction
        End If
        ' The lock object is created on first use. Everything below runs inside it, so calls that
        ' share this lock object post and process one at a time.
        If _WritePendingSalesLock Is Nothing Then
            _WritePendingSalesLock = New Object
        End If
        SyncLock _WritePendingSalesLock
            Dim bJournalChanged As Boolean = False
            ' Every line not yet journaled is marked written. OutPutLinkedIDs runs only when at
            ' least one flag changed, so repeated calls do not output the linked IDs again.
            For Each objItem As cTransItem In TransItems.Items()
                If Not objItem Is Nothing AndAlso objItem.JournalWritten = False Then
                    objItem.JournalWritten = True
                    bJournalChanged = True
                End If
            Next
            If bJournalChanged Then
                OutPutLinkedIDs(lTransactionNo, objCurrentClerk, objECR)
            End If

            ' For an engineer track, the journal is still processed but the sales totals are
            ' skipped.
            Dim bWriteSales As Boolean = True
            If EngineerTrack Then
                bWriteSales = False
            End If
            If bFinal Then
                cLog.Log(szAppPath, eLogFile, "In WritePendingSales 1 SalesByTransaction = " & bSalesByTransaction)
            End If

            Dim objSalesData As New cReportTotals
            Dim objJournalFile As New cJournalFile
            cLog.Log(szAppPath, eLogFile, "In WritePendingSales SalesByTransaction: " & bSalesByTransaction & _
                     " Final: " & bFinal & " BusDate: " & cUtilities.FormatDate(dtBusDate) & _
                     " SendTransactions: " & bSendTransactions & " SendSalesToTerminal: " & iSendSalesToTerminal)

            ' The whole transaction set is posted only when writing by transaction and only on the
            ' final call. Every line not Nothing is listed as processed, and PLU lines are also
            ' listed as PLUs.
            If bSalesByTransaction Then
                If bFinal AndAlso Not m_collTransactions Is Nothing AndAlso m_collTransactions.Count > 0 Then
                    For Each objTransItems As cTransactionItems In m_collTransactions.Items()
                        For Each objItem As cTransItem In objTransItems.Items.Items()
                            If Not objItem Is Nothing Then
                                If objItem.LineType = cTransItem.eLineTypes.ePLU Then
                                    objResult.m_arrPlusProcessed.Add(objItem)
                                End If
                                objResult.m_arrItemsProcessed.Add(objItem)
                                If objItem.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected Then
                                    AddTransItem(objECR, objItem, objSalesData, objJournalFile)
                                Else
                                    ' A corrected line is posted twice: first as a copy marked
                                    ' uncorrected, then as itself. The totals therefore receive
                                    ' the original sale and also the line with its correction
                                    ' status.
                                    Dim objCopy As cTransItem = objItem.CreateCopy()
                                    objCopy.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected
                                    AddTransItem(objECR, objCopy, objSalesData, objJournalFile)
                                    AddTransItem(objECR, objItem, objSalesData, objJournalFile)
                                End If
                            End If
                        Next
                    Next

                    ' When the service charge was removed, the values of all error-corrected
                    ' service-charge adjustments are added up in Decimal. The first such line is
                    ' cloned as a template. One eServiceChargeRemoved line carrying the sum is
                    ' posted, so charges of 2.00 and 1.50 give a single 3.50 line. A total of zero
                    ' posts nothing.
                    Dim dServiceCharge As Decimal = 0
                    If ServiceChargeRemoved Then
                        Dim objServiceCharge As cTransItem = Nothing
                        Dim arrAdjustments As ArrayList = GetLineItems(cTransItem.eLineTypes.eAdjustment)
                        If Not arrAdjustments Is Nothing Then
                            For Each objAdj As cTransItem In arrAdjustments
                                If objAdj.IsServiceCharge AndAlso objAdj.ErrorCorrected Then
                                    dServiceCharge = CDec(dServiceCharge + objAdj.TotalValue)
                                    If objServiceCharge Is Nothing Then
                                        objServiceCharge = New cTransItem
                                        objServiceCharge = CType(objAdj.Clone(), cTransItem)
                                    End If
                                End If
                            Next
                            If dServiceCharge <> 0 AndAlso Not objServiceCharge Is Nothing Then
                                objServiceCharge.TotalValue = CDbl(dServiceCharge)
                                objServiceCharge.LineType = cTransItem.eLineTypes.eServiceChargeRemoved
                                ' The summary line is kept out of the subtotal, counts once, is
                                ' marked uncorrected and has its correcting clerk cleared,
                                ' whatever the template held.
                                objServiceCharge.AddToSubTotal = False
                                objServiceCharge.Quantity = 1
                                objServiceCharge.StockQuantity = 1
                                objServiceCharge.TotalValue = CDbl(dServiceCharge)
                                objServiceCharge.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected
                                objServiceCharge.ClerkCorrectedItem = 0
                                AddTransItem(objECR, objServiceCharge, objSalesData, objJournalFile)
                            End If
                        End If
                    End If
                End If
            End If

            ' Loose journal lines always go into the sales totals through AddItem rather than
            ' AddAllItem. They reach the journal file and the processed lists only when not
            ' writing by transaction. The collection is then cleared, so the next call does not
            ' post them again.
            If Not m_collJournalItems Is Nothing AndAlso m_collJournalItems.Count > 0 Then
                cLog.Log(szAppPath, eLogFile, "In WritePendingSales Items: " & m_collJournalItems.Count & " Track: " & TrackDescription)
                For Each objJournalItem As cTransItem In m_collJournalItems
                    objSalesData.AddItem(objJournalItem, objECR.BusinessDate, objECR.EcrNo, RecalledTransaction)
                    If Not bSalesByTransaction Then
                        objResult.m_arrItemsProcessed.Add(objJournalItem)
                        If objJournalItem.LineType = cTransItem.eLineTypes.ePLU Then
                            objResult.m_arrPlusProcessed.Add(objJournalItem)
                        End If
                        objJournalFile.AddItem(objJournalItem, objECR.BusinessDate)
                    End If
                Next
                m_collJournalItems.Clear()
            End If

            If bFinal Then
                cLog.Log(szAppPath, eLogFile, "In WritePendingSales 2 ECR: " & objECR.EcrNo)
            End If

            ' The two calls differ only in the on-thread argument: a final write always passes
            ' False, and other writes pass bOnThread through.
            If bFinal Then
                objResult.m_bJournalError = Not objJournalFile.ProcessItems(szAppPath, dtBusDate, bSendTransactions, Me, objECR, bAlertOnError, _
                                                                            iSendSalesToTerminal, False, lTransactionNo, bSalesByTransaction, bFinal, _
                                                                            objPosError, iSessionNo)
            Else
                objResult.m_bJournalError = Not objJournalFile.ProcessItems(szAppPath, dtBusDate, bSendTransactions, Me, objECR, bAlertOnError, _
                                                                            iSendSalesToTerminal, bOnThread, lTransactionNo, bSalesByTransaction, bFinal, _
                                                                            objPosError, iSessionNo)
            End If

            If bFinal Then
                cLog.Log(szAppPath, eLogFile, "In WritePendingSales 3")
            End If

            ' The sales ProcessItems takes bOnThread as its last argument, unlike the journal call
            ' above, which takes it before lTransactionNo. When sales are skipped, m_bSalesError
            ' is never assigned here.
            If bWriteSales Then
                objResult.m_bSalesError = Not objSalesData.ProcessItems(szAppPath, dtBusDate, bSendTransactions, Me, objECR, bAlertOnError, _
                                                                        iSendSalesToTerminal, lTransactionNo, bSalesByTransaction, bFinal, _
                                                                        objPosError, iSessionNo, bOnThread)
            End If

            If bFinal Then
                cLog.Log(szAppPath, eLogFile, "In WritePendingSales 4 bWriteSales = " & bWriteSales & _
                         " SalesError = " & objResult.m_bSalesError & " JournalError = " & objResult.m_bJournalError)
            End If
        End SyncLock
        Return objResult
    End Function

#Region "WriteDataToPC"
    ''' <summary>
    ''' Wraps a list of transaction lines so adjustment rules can test and claim quantities. The
    ''' wrappers hold references to the transaction's own cTransItem objects, so changes to
    ''' QtyToAdjust land on those lines. m_dSubTotal adds up the value of the units each test
    ''' examines.
    ''' </summary>
    Private Class cWatchBasket
        Private m_arrItems As ArrayList  ' contains cWatchItem
        ''' <summary>
        ''' Maps each ItemModifierKey to the quantity already claimed for it by a successful
        ''' same-item test, and lasts across calls until Reset. It is created on first use by those
        ''' tests.
        ''' </summary>
        Private m_CollTempDeduction As Hashtable
        ''' <summary>
        ''' Grown only through AddToSubTotal and read through CalcedSubTotal. It is unrelated to
        ''' SubTotal, which adds up the full adjusted values each time it is read.
        ''' </summary>
        Private m_dSubTotal As Decimal = 0

        Public Property CalcedSubTotal As Decimal
            Get
                Return m_dSubTotal
            End Get
            Set(ByVal value As Decimal)
                m_dSubTotal = value
            End Set
        End Property

        ''' <summary>
        ''' Clears all three kinds of state. Without this, claims from an earlier evaluation would
        ''' shrink the free quantities and inflate the subtotal for the next one.
        ''' </summary>
        Public Sub Reset()
            m_dSubTotal = 0
            If m_arrItems Is Nothing = False Then
                For Each objItem As cWatchItem In m_arrItems
                    objItem.m_objItem.QtyToAdjust = 0
                Next
            End If
            If Not m_CollTempDeduction Is Nothing Then
                m_CollTempDeduction.Clear()
            End If
        End Sub

        Private Class cWatchItem
            Public m_objItem As cTransItem
        End Class

        ''' <summary>
        ''' Lines that are Nothing are dropped and the rest keep their order, which is the order
        ''' DedcutTemp uses when claiming.
        ''' </summary>
        Public Sub New(ByVal arrItems As ArrayList, ByVal objAdjustment As cAdjustmentsItem, _
                                ByVal objTrans As cTransaction, ByRef objWatch As cAdjustmentWatchesItem)
            m_arrItems = New ArrayList
            If Not arrItems Is Nothing Then
                For Each objItem As cTransItem In arrItems
                    If objItem Is Nothing = False Then
                        Dim objWatchItem As New cWatchItem
                        objWatchItem.m_objItem = objItem
                        m_arrItems.Add(objWatchItem)
                    End If
                Next
            End If
        End Sub

        ''' <summary>deducts the itemcount from the objects based in the priority</summary>
        Public Sub DedcutTemp(ByVal iRequireMentValue As Integer)
            ' Claims greedily in list order. Each line gives its free quantity (AdjustedQty −
            ' QtyToAdjust) up to what is still needed, and the claim is added to its QtyToAdjust
            ' and priced into the subtotal. Needing 5 from lines with 3 and 4 free claims 3, then
            ' 2, then stops. If there is too little free quantity, all of it is claimed and the
            ' method returns without saying so. A requirement of 0 claims nothing.
            Dim iStockQuantity As Integer = 0
            Dim iAddToStock As Integer = 0
            Dim iAdjust As Integer = 0
            For Each objWatchItem As cWatchItem In m_arrItems
                iStockQuantity = objWatchItem.m_objItem.AdjustedQty - objWatchItem.m_objItem.QtyToAdjust
                If (iStockQuantity > 0) Then

                    If (iStockQuantity >= iRequireMentValue - iAddToStock) Then
                        iAdjust = iRequireMentValue - iAddToStock
                    Else
                        iAdjust = iStockQuantity
                    End If

                    objWatchItem.m_objItem.QtyToAdjust += iAdjust
                    iAddToStock += iAdjust
                    AddToSubTotal(iAdjust, objWatchItem.m_objItem)
                End If

                If (iAddToStock >= iRequireMentValue) Then Return
            Next

        End Sub

        ''' <summary>
        ''' The unit price is AdjustedValue(True) divided by Quantity, or the whole value when
        ''' Quantity is 0, and it is multiplied by the units used. A value of 6.00 on quantity 3
        ''' with 2 units used adds 4.00. Zero or negative use adds nothing.
        ''' </summary>
        Private Sub AddToSubTotal(ByVal iUse As Integer, ByVal objItem As cTransItem)
            If (iUse > 0) Then
                Dim dTotal As Double = objItem.AdjustedValue(True)
                Dim dItemPrice As Double
                If (objItem.Quantity <> 0) Then
                    dItemPrice = dTotal / objItem.Quantity
                Else
                    dItemPrice = dTotal
                End If
                m_dSubTotal = CDec(m_dSubTotal + dItemPrice * iUse)
            End If
        End Sub


#Region "ADJUSTIBASED ON ITEMCOUNT"


        Public Function TestItemCount(ByVal dRequireMentValue As Double) As Boolean
            ' test to see if we have enough items to bother with
            ' say we need to adjust 5 items ,priority 1-2 ,if we only have 3 items on priority 1-5 there is no point in loooking for more items 
            'return true if we have enough
            Dim iItemCount As Integer = 0
            ' Only reads: free quantities are added as they are, with no claim and no change to
            ' the subtotal, stopping as soon as the requirement is reached.
            Dim iStockQuantity As Integer = 0
            For Each objWatchItem As cWatchItem In m_arrItems
                iStockQuantity = objWatchItem.m_objItem.AdjustedQty - objWatchItem.m_objItem.QtyToAdjust
                iItemCount += iStockQuantity
                If iItemCount >= dRequireMentValue Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The full adjusted value of every line, ignoring claims and priorities.
        ''' </summary>
        Public ReadOnly Property SubTotal As Double
            Get
                Dim dTotal As Double = 0.0
                For Each objWatchItem As cWatchItem In m_arrItems
                    dTotal += CDbl(objWatchItem.m_objItem.AdjustedValue(True))
                Next
                Return dTotal
            End Get
        End Property
#End Region

        ''' <summary>test to see if we have enough of any items matching the ItemModifierKey</summary>
        Public Function TestSameItemCountWithPriorty(ByVal iPriority As Integer, ByVal bIgnoreLower As Boolean, ByVal bignoreHigher As Boolean, ByVal lNeeded As Long) As Boolean
            'say we need to adjust  48 Soup,Individually at priorty 4. todeduct 48 individualy at priority 4 we have
            'need 2 soup sandwich at priority1 price £2.50
            'and need 3 Soup Spicy with priority 1 price at £1
            'and need 40 Soup Spicy with priority 6 price at 80p

            Dim collItems As New Hashtable()
            ' collItems is local and keeps a running total per key of the quantity that qualifies
            ' at this priority. m_CollTempDeduction keeps the claims from earlier successes. The
            ' test succeeds at the first line where one key's total minus its claims reaches
            ' lNeeded. QtyToAdjust is not subtracted here.
            If (Me.m_CollTempDeduction Is Nothing) Then
                Me.m_CollTempDeduction = New Hashtable()
            End If

            For Each objWatchItem As cWatchItem In m_arrItems
                Dim iAddtoPriority As Integer
                Dim iUseMe As Integer
                If (collItems.ContainsKey(objWatchItem.m_objItem.ItemModifierKey)) Then
                    iAddtoPriority = CInt(collItems(objWatchItem.m_objItem.ItemModifierKey))
                Else
                    iAddtoPriority = 0
                    collItems.Add(objWatchItem.m_objItem.ItemModifierKey, iAddtoPriority)
                End If

                iUseMe = objWatchItem.m_objItem.AdjustedQtyWithPriorty(iPriority, bIgnoreLower, bignoreHigher)
                iAddtoPriority = iAddtoPriority + iUseMe

                Dim iAlreadyDeducted As Integer
                If (Me.m_CollTempDeduction.Contains(objWatchItem.m_objItem.ItemModifierKey) = True) Then
                    iAlreadyDeducted = CInt(Me.m_CollTempDeduction(objWatchItem.m_objItem.ItemModifierKey))
                Else
                    iAlreadyDeducted = 0
                    Me.m_CollTempDeduction.Add(objWatchItem.m_objItem.ItemModifierKey, iAlreadyDeducted)
                End If

                collItems(objWatchItem.m_objItem.ItemModifierKey) = iAddtoPriority
                ' Every examined line's qualifying quantity is priced into the subtotal, even when
                ' the call returns False and even beyond the amount finally claimed.
                Me.AddToSubTotal(iUseMe, objWatchItem.m_objItem)

                'values for the adjustment
                If (iAddtoPriority - iAlreadyDeducted) >= lNeeded Then

                    ' On success the quantity needed is added to what is recorded as claimed for the key.
                    ' Example: items of 2 and 3 with key A and 4 needed succeed at the second item
                    ' and record 4. A second call needing 4 then sees 2-4 and 5-4, and fails.
                    iAlreadyDeducted += CInt(lNeeded)
                    Me.m_CollTempDeduction(objWatchItem.m_objItem.ItemModifierKey) = iAlreadyDeducted
                    collItems.Clear()

                    Return True
                End If
            Next
            collItems.Clear()
            Return False

        End Function

        ''' <summary>Test How many items we can reward for cash back, spend 2 get 1 free</summary>
        Public Function TestSameItemCount(ByVal lNeeded As Long) As Boolean
            ' Works like the priority version but counts each line's whole AdjustedQty. With three
            ' key-A lines of quantity 1 and lNeeded 2, the second line succeeds and claims 2. A
            ' repeat call then sees 1−2, 2−2 and 3−2, and returns False.
            Dim collItems As New Hashtable()
            If (Me.m_CollTempDeduction Is Nothing) Then
                Me.m_CollTempDeduction = New Hashtable()
            End If

            For Each objWatchItem As cWatchItem In m_arrItems
                Dim iAddtoPriority As Integer
                Dim iUseMe As Integer

                If (collItems.ContainsKey(objWatchItem.m_objItem.ItemModifierKey)) Then
                    iAddtoPriority = CInt(collItems(objWatchItem.m_objItem.ItemModifierKey))
                Else
                    iAddtoPriority = 0
                    collItems.Add(objWatchItem.m_objItem.ItemModifierKey, iAddtoPriority)
                End If

                iUseMe = objWatchItem.m_objItem.AdjustedQty()
                iAddtoPriority = iAddtoPriority + iUseMe

                Dim iAlreadyDeducted As Integer
                If (Me.m_CollTempDeduction.ContainsKey(objWatchItem.m_objItem.ItemModifierKey) = True) Then
                    iAlreadyDeducted = CInt(Me.m_CollTempDeduction(objWatchItem.m_objItem.ItemModifierKey))
                Else
                    iAlreadyDeducted = 0
                    Me.m_CollTempDeduction.Add(objWatchItem.m_objItem.ItemModifierKey, iAlreadyDeducted)
                End If

                collItems(objWatchItem.m_objItem.ItemModifierKey) = iAddtoPriority

                ' The subtotal grows for every line examined, whether or not the call succeeds.
                Me.AddToSubTotal(iUseMe, objWatchItem.m_objItem)

                'values for the adjustment
                If (iAddtoPriority - iAlreadyDeducted) >= lNeeded Then
                    ' CInt throws OverflowException if lNeeded is above Integer.MaxValue.
                    iAlreadyDeducted += CInt(lNeeded)
                    Me.m_CollTempDeduction(objWatchItem.m_objItem.ItemModifierKey) = iAlreadyDeducted
                    collItems.Clear()
                    Return True
                End If

            Next
            collItems.Clear()
            Return False

        End Function

#Region "NOTINDATE"
        ' is this item intended for notindate
        Public Function TestItemCountWithPriorty(ByVal iPriority As Integer, ByVal bIgnoreLower As Boolean, ByVal bignoreHigher As Boolean, ByVal objTrans As cTransaction, ByVal dRequireMentValue As Double) As Boolean
            ' Adds up each line's quantity that qualifies at this priority, minus what is already
            ' claimed through QtyToAdjust, and prices each positive count into the subtotal.
            ' Needing 4 from unclaimed lines of 3 and 2 returns True at the second line, having
            ' priced all 5 units.
            Dim iItemCount As Integer = 0
            Dim iInstancecount As Integer = 0
            For Each objWatchItem As cWatchItem In m_arrItems

                iInstancecount = objWatchItem.m_objItem.AdjustedQtyWithPriorty(iPriority, bIgnoreLower, bignoreHigher) - objWatchItem.m_objItem.QtyToAdjust
                iItemCount += iInstancecount
                AddToSubTotal(iInstancecount, objWatchItem.m_objItem)
                If iItemCount >= dRequireMentValue Then Return True
            Next
            Return False
        End Function

        Public ReadOnly Property ItemCount As Integer
            Get
                ' Raw Quantity of every line, ignoring adjustments, priorities and claims.
                Dim iItemCount As Integer = 0
                For Each objWatchItem As cWatchItem In m_arrItems
                    iItemCount += objWatchItem.m_objItem.Quantity
                Next
                Return iItemCount
            End Get
        End Property
        ''' <summary>
        ''' totals the cuttent quantities of all items in the collection
        ''' </summary>
        Public ReadOnly Property NotInDateItemCount As Integer
            Get
                ' Same raw Quantity sum as ItemCount.
                Dim iItemCount As Integer = 0
                For Each objWatchItem As cWatchItem In m_arrItems
                    iItemCount += objWatchItem.m_objItem.Quantity
                Next
                Return iItemCount
            End Get
        End Property
#End Region
    End Class
    
#Region "WriteDataToPC.Multiply"
    ''' <summary>
    ''' Holds one evaluation's outcome: a result flag, a subtotal, an actual quantity and a journal
    ''' count as public fields. It also owns the collection of added lines, which is created in the
    ''' constructor so AddTranItem works straight away.
    ''' </summary>
    Private Class cMarkedRec
        Public m_bReturn As Boolean
        Public m_dSubTotal As Double
        Public m_iActualQty As Integer
        Public m_iJournalCount As Integer
        Private m_collItemsUsed As cCollection

        Public Sub AddTranItem(ByVal iXQty As Integer, ByVal objItem As cTransItem, _
                                        ByVal bLinkedCondiment As Boolean, ByVal bCheapestItem As Boolean, _
                                        ByVal objWatch As cAdjustmentWatchesItem)
            Dim objAdded As New cAddedItems(iXQty, objItem, bLinkedCondiment, bCheapestItem, objWatch)
            m_collItemsUsed.AddItem(Nothing, objAdded)
        End Sub
#Region "WriteDataToPC.Multiply.ADDED"
        ''' <summary>
        ''' One line used by a multiply adjustment, with its multiple, the condiment and cheapest
        ''' flags, its watch, and an extra charge worked out at construction.
        ''' </summary>
        Public Class cAddedItems
            Public m_objTranItem As cTransItem
            Public m_XQty As Integer
            Public m_bLinkedCondiment As Boolean
            Public m_dAdditionalCondimentPrices As Decimal
            Public m_bCheapestItem As Boolean
            Public m_objWatch As cAdjustmentWatchesItem
            Public m_dExtraCharge As Decimal

            Public m_dRewardVal As Decimal


            ''' <summary>
            ''' Adds the line's ItemPrice to m_dAdditionalCondimentPrices, which the constructor
            ''' does not set.
            ''' </summary>
            Public ReadOnly Property ItemPriceWithCondiments() As Decimal
                Get
                    ItemPriceWithCondiments = m_dAdditionalCondimentPrices
                    If Not m_objTranItem Is Nothing Then
                        ItemPriceWithCondiments = CDec(ItemPriceWithCondiments + m_objTranItem.ItemPrice)
                    End If
                End Get
            End Property
            ''' <summary>
            ''' The line's ItemPrice as Decimal, or 0 when there is no line.
            ''' </summary>
            Public ReadOnly Property ItemPrice() As Decimal
                Get
                    ItemPrice = 0
                    If Not m_objTranItem Is Nothing Then
                        ItemPrice = CDec(ItemPrice + m_objTranItem.ItemPrice)
                    End If
                End Get
            End Property

            ''' <summary>
            ''' objWatch must not be Nothing, because its threshold is read at once. The line is
            ''' read only when the threshold is nonzero. The extra charge is (price − threshold) ×
            ''' m_XQty, rounded to 2 places away from zero, and negated for a refunded line. Price
            ''' 3.75 with threshold 3.00 and m_XQty 2 gives 1.50, or −1.50 if refunded.
            ''' </summary>
            Public Sub New(ByVal iXQTY As Integer, ByVal objItem As cTransItem, ByVal bLinkedCondiment As Boolean, ByVal bCheapestItem As Boolean, ByVal objWatch As cAdjustmentWatchesItem)
                m_XQty = iXQTY
                m_objTranItem = objItem
                m_bCheapestItem = bCheapestItem
                m_bLinkedCondiment = bLinkedCondiment
                m_objWatch = objWatch
                If m_objWatch.m_dChargeExtraOver <> 0 Then
                    If m_objTranItem.ItemPrice > m_objWatch.m_dChargeExtraOver Then
                        m_dExtraCharge = CDec((m_objTranItem.ItemPrice - m_objWatch.m_dChargeExtraOver) * m_XQty)
                        m_dExtraCharge = Math.Round(m_dExtraCharge, 2, MidpointRounding.AwayFromZero)
                        If m_objTranItem.Refunded Then
                            m_dExtraCharge *= -1
                        End If
                    End If
                End If
            End Sub
        End Class
#End Region

        Public ReadOnly Property ItemsAdded As cCollection
            Get
                Return m_collItemsUsed
            End Get
        End Property

        Public Sub New()
            m_collItemsUsed = New cCollection
        End Sub

    End Class
#End Region ' WriteDataToPC.Multiply

#End Region ' WriteDataToPC


#End Region ' Class Variables


#Region "Interval Printing"

    ''' <summary>
    ''' Field-mode JSON and [Serializable] both save the private fields, including both flag arrays.
    ''' </summary>
    <Serializable(), JsonObject(MemberSerialization.Fields)>
    Public Class cIntervalFlags
        Private m_bKPRedirect As Boolean
        Private m_bKVRedirect As Boolean
        Private m_arrKPs As Boolean()
        Private m_arrKVs As Boolean()
        Private m_lInterval As Long
        Private m_lBillNo As Long

        Public Property Interval() As Long
            Get
                Return m_lInterval
            End Get
            Set(ByVal Value As Long)
                m_lInterval = Value
            End Set
        End Property

        ''' <summary>
        ''' This is the default property, so flags(3) reads SendToKP(3). Valid indexes are 0 to 16,
        ''' and any other index throws IndexOutOfRangeException.
        ''' </summary>
        Default Public Property SendToKP(ByVal iKP As Integer) As Boolean
            Get
                Return m_arrKPs(iKP)
            End Get
            Set(ByVal Value As Boolean)
                m_arrKPs(iKP) = Value
            End Set
        End Property

        ''' <summary>
        ''' Same index range as SendToKP, but it must be named because it is not the default
        ''' property.
        ''' </summary>
        Public Property SendToKV(ByVal iKV As Integer) As Boolean
            Get
                Return m_arrKVs(iKV)
            End Get
            Set(ByVal Value As Boolean)
                m_arrKVs(iKV) = Value
            End Set
        End Property

        Public Property BillNo() As Long
            Get
                Return m_lBillNo
            End Get
            Set(ByVal Value As Long)
                m_lBillNo = Value
            End Set
        End Property

        Public Property KPRedirect() As Boolean
            Get
                Return m_bKPRedirect
            End Get
            Set(ByVal Value As Boolean)
                m_bKPRedirect = Value
            End Set
        End Property

        Public Property KVRedirect() As Boolean
            Get
                Return m_bKVRedirect
            End Get
            Set(ByVal Value As Boolean)
                m_bKVRedirect = Value
            End Set
        End Property

        Public Sub New()
            ' In VB, New Boolean(16) gives 17 elements, indexes 0 to 16, all False at first.
            m_arrKPs = New Boolean(16) {}
            m_arrKVs = New Boolean(16) {}
        End Sub
    End Class


#End Region


    <Serializable(), JsonObject(MemberSerialization.Fields)>
    Partial Public Class cWastageFlags
        Public m_lSelectedReason As Long          ' reason
        Public m_bPromptForComments As Boolean
        Public m_iMethod As Integer
        Public m_bDontShowPricesOnReceipt As Boolean

        ''' <summary>
        ''' Though private, it is saved along with the public fields, because the class uses
        ''' field-mode JSON and [Serializable].
        ''' </summary>
        Private m_szRequestGuid As String
    End Class

End Class
