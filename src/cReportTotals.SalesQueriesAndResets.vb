' Queries, clears and rebuilds the sales report totals held in the ReportTotals table. Each row
' there is keyed by report type, terminal and three offsets, and carries quantity, stock quantity,
' value and weight for four report levels. The find methods open the recordset inherited from
' cRecordset and leave it positioned for the caller to walk and Close, as CashDecRequired does
' with FindSales. The clear, zero and delete methods send UPDATE or DELETE statements through
' Execute, where an offset of -1 or a terminal number at or below zero means no filter on that
' column. ResetSales and FixTable keep the gross-totals rows at ReportOffset 2 by reading them
' first and writing them back afterwards, and AddAllItem only buffers transaction lines into
' m_arrAllItems.
Option Explicit On

Imports System.Web
Imports System.Xml.Serialization

Imports Newtonsoft.Json

Partial Public Class cReportTotals
    Inherits cRecordset

    ''' <summary>
    ''' Selects every row of the table, sorted by the three offsets, and leaves the recordset open
    ''' on the first row for the caller to walk with MoveNext. It returns True only when the open
    ''' succeeds and at least one row came back, and bReadOnly is passed straight to Open.
    ''' </summary>
    Public Function FindAllSales(ByVal bReadOnly As Boolean) As Boolean
        Dim szSql As String = String.Empty
        Dim szOrder As String = String.Empty

        '===============================================================================
        ' Create The SQL
        '===============================================================================
        szSql += "SELECT * From ReportTotals"

        szOrder = " ORDER BY ReportOffset, SubReportOffset, SubReportOffset2"

        '===============================================================================
        ' Do The Find
        '===============================================================================
        If Open(szSql & szOrder, bReadOnly) Then
            FindAllSales = (EOF = False)
        Else
            FindAllSales = False
        End If

    End Function


    ''' <summary>
    ''' Overrides the base hook with an empty body, so any call made on this class does nothing.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' Rebuilds the table while keeping the gross-totals rows at ReportOffset 2: it reads them into
    ''' memory, drops and recreates the table, then inserts each saved row again. The order matters,
    ''' because the rows must be copied out before DropTable removes them and the shared recordset
    ''' must be closed before the drop.
    ''' </summary>
    Public Sub FixTable(ByVal szAppPath As String, ByVal eLogid As cLog.eLogType)
        Dim eCreateTableRes As cRecordset.eCreateTableResult
        Dim objFix As cLevelTotal
        Dim arrFix As New ArrayList
        Dim oFix As IEnumerator

        cLog.Log(szAppPath, eLogid, "In FixTable")

        ' This open is read-only. Each row is copied into a cLevelTotal by InitFromDatabase, and
        ' rows whose loaded ID is zero or less are skipped, so only rows read as real records are
        ' restored later.
        If Open("Select * From " & TableName & " WHERE ReportType=" & cReportTotals.eNumReports.GrossTotals & " AND ReportOffset=2", True) Then
            If Not EOF Then

                While Not EOF

                    objFix = New cLevelTotal

                    objFix.InitFromDatabase(Me)

                    ' Only Save Those That Are A Record
                    If (objFix.m_lID > 0) Then
                        ' Add Item To Array
                        arrFix.Add(objFix)
                    End If

                    ' Move To Next
                    MoveNext()

                End While

            Else

                cLog.Log(szAppPath, eLogid, "In FixTable No GT2 Records")

            End If

        Else

            cLog.Log(szAppPath, eLogid, "In FixTable Failed To Open For GT2")

        End If
        ' Closes the shared recordset on every path, so the table is not held open when it is
        ' dropped.
        Close()

        If DropTable() Then

            eCreateTableRes = CreateTable()
            If eCreateTableRes = eCreateTableResult.eTableCreated Then

                cLog.Log(szAppPath, eLogid, "In FixTable Table Created OK")

            Else

                cLog.Log(szAppPath, eLogid, "In FixTable Failed To Create Table: " & eCreateTableRes)

            End If

            ' Update The GT2 Data With Original Value
            If (arrFix.Count > 0) Then

                ' Runs only when rows were saved; with none, this method puts no rows back into
                ' the rebuilt table.
                cLog.Log(szAppPath, eLogid, "In FixTable We Have GT2 Records: " & arrFix.Count)

                Try

                    ' If GetEnumerator throws, oFix stays Nothing and the TypeOf test in the
                    ' Finally block is False, so the cleanup does not fail as well.
                    oFix = arrFix.GetEnumerator

                    While oFix.MoveNext

                        objFix = oFix.Current()

                        ' Opens writable (False) on the full key of the saved row. An empty result
                        ' means the row is absent and it is added; an existing row is left alone
                        ' and only logged, so a key is never inserted twice.
                        If Open("Select * From " & TableName & " WHERE ReportType=" & objFix.m_eReportType _
                                & " AND TerminalNo=" & objFix.m_iTerminalNo _
                                & " AND ReportOffset=" & objFix.m_lReportOffset _
                                & " AND SubReportOffset=" & objFix.m_lSubReportOffset _
                                & " AND SubReportOffset2=" & objFix.m_lSubReportOffset2 _
                                , False) Then

                            If EOF Then

                                AddNew()

                                ' The key and all four levels of quantity, stock quantity, value
                                ' and weight are copied back, so the restored row carries the same
                                ' totals that were read before the drop.
                                Fields("ReportType") = objFix.m_eReportType
                                Fields("TerminalNo") = objFix.m_iTerminalNo
                                Fields("ReportOffset") = objFix.m_lReportOffset
                                Fields("SubReportOffset") = objFix.m_lSubReportOffset
                                Fields("SubReportOffset2") = objFix.m_lSubReportOffset2

                                Fields("RepQuantityL1") = objFix.m_dQty1
                                Fields("RepStockQuantityL1") = objFix.m_dStockQty1
                                Fields("RepValueL1") = objFix.m_dVal1
                                Fields("RepWeightL1") = objFix.m_dWeight1

                                Fields("RepQuantityL2") = objFix.m_dQty2
                                Fields("RepStockQuantityL2") = objFix.m_dStockQty2
                                Fields("RepValueL2") = objFix.m_dVal2
                                Fields("RepWeightL2") = objFix.m_dWeight2

                                Fields("RepQuantityL3") = objFix.m_dQty3
                                Fields("RepStockQuantityL3") = objFix.m_dStockQty3
                                Fields("RepValueL3") = objFix.m_dVal3
                                Fields("RepWeightL3") = objFix.m_dWeight3

                                Fields("RepQuantityL4") = objFix.m_dQty4
                                Fields("RepStockQuantityL4") = objFix.m_dStockQty4
                                Fields("RepValueL4") = objFix.m_dVal4
                                Fields("RepWeightL4") = objFix.m_dWeight4

                                ' A failed Update is logged with the last error and the loop moves
                                ' on to the next saved row, so one bad row does not stop the
                                ' others.
                                If Update() = False Then

                                    cLog.Log(szAppPath, eLogid, "In FixTable Failed To Update Table For GT2 Add " & GetLastError().Description)

                                End If
                            Else

                                cLog.Log(szAppPath, eLogid, "In FixTable GT2 Not EOF")

                            End If
                        Else

                            cLog.Log(szAppPath, eLogid, "In FixTable Failed To Open Table For GT2 Add " & GetLastError().Description)

                        End If
                        ' Closed on each pass because every iteration reopens the recordset with a
                        ' new query.
                        Close()

                    End While

                Finally

                    ' The enumerator is disposed only when it implements IDisposable; the type
                    ' check lets the same cleanup serve either case.
                    If TypeOf oFix Is IDisposable Then

                        DirectCast(oFix, IDisposable).Dispose()

                    End If

                End Try


            End If

        Else

            cLog.Log(szAppPath, eLogid, "In FixTable Failed To Drop Table " & GetLastError().Description)

        End If

        cLog.Log(szAppPath, eLogid, "Out FixTable")

    End Sub

    ''' <summary>
    ''' Zeroes one report level across every row of the table, with iLevel choosing the L1 to L4
    ''' column suffix. Unless bResetGT2 is True, the value column of the gross-totals rows at
    ''' ReportOffset 2 is saved first and written back afterwards. Those rows keep their level
    ''' value, but their quantity, stock quantity and weight at that level are still zeroed. Returns
    ''' True only when all four column clears succeed; the restores and the level-1 deletions do not
    ''' affect the result.
    ''' </summary>
    Public Function ResetSales(ByVal szAppPath As String, ByVal iLevel As Integer, ByVal bResetGT2 As Boolean, ByVal eLogid As cLog.eLogType) As Boolean
        Dim bReportLevelOneCleared As Boolean = True
        Dim bReportLevelTwoCleared As Boolean = True
        Dim bReportLevelThreeCleared As Boolean = True
        Dim bReportLevelFourCleared As Boolean = True

        Dim szSql As String

        Dim dSave As Double = 0


        Dim lSave As Long

        Dim iCount As Integer

        Dim arrID As New ArrayList
        Dim arrVal As New ArrayList

        cLog.Log(szAppPath, eLogid, "In ResetSales For Level: " & iLevel & " Reset GT2: " & bResetGT2)

        If (bResetGT2 = False) Then

            szSql = "Select * From " & TableName & " WHERE ReportType=" & cReportTotals.eNumReports.GrossTotals
            szSql &= " AND ReportOffset=2"

            If Open(szSql, True) Then

                While EOF = False

                    ' A row whose field read throws is marked with -1, and rows with an ID of zero
                    ' or less fail the same check, so neither is saved. IDs and values go into two
                    ' parallel lists at the same index, and the restore loop depends on that
                    ' pairing.
                    Try

                        ' Record Correct
                        dSave = DoubleValue("RepValueL" & iLevel)
                        lSave = LongValue("ID")

                    Catch ex As Exception

                        ' Record Not Correct
                        lSave = -1

                    End Try

                    ' Save Old Value In Array
                    If (lSave > 0) Then

                        arrID.Add(lSave)
                        arrVal.Add(dSave)

                    End If

                    MoveNext()

                End While

            Else

                cLog.Log(szAppPath, eLogid, "In ResetSales Failed To Open For GT2")

            End If
            Close()

        End If

        ' Each column clear is tried up to four times and stops at the first success. If every
        ' attempt fails the flag stays False, which is logged and later makes the method return
        ' False. There is no WHERE clause, so every row is cleared at this level; the same pattern
        ' repeats for stock quantity, value and weight.
        For iCount = 1 To 4
            ' Clear Quantity
            bReportLevelOneCleared = Execute("UPDATE " & TableName & " SET RepQuantityL" & iLevel & " = 0", True)
            If bReportLevelOneCleared Then Exit For
        Next
        If bReportLevelOneCleared = False Then
            cLog.Log(szAppPath, eLogid, "In ResetSales Failed Delete For Result 1")

        End If

        For iCount = 1 To 4
            ' Clear Stock Quantity
            bReportLevelTwoCleared = Execute("UPDATE " & TableName & " SET RepStockQuantityL" & iLevel & " = 0", True)
            If bReportLevelTwoCleared Then Exit For
        Next
        If bReportLevelTwoCleared = False Then
            cLog.Log(szAppPath, eLogid, "In ResetSales Failed Delete For Result 2")
        End If

        ' The value column is cleared before the saved gross-totals values are written back below;
        ' doing the restore first would have it wiped by this update.
        For iCount = 1 To 4
            ' Clear Value
            bReportLevelThreeCleared = Execute("UPDATE " & TableName & " SET RepValueL" & iLevel & " = 0", True)
            If bReportLevelThreeCleared Then Exit For
        Next
        If bReportLevelThreeCleared = False Then
            cLog.Log(szAppPath, eLogid, "In ResetSales Failed Delete For Result 3")
        End If

        For iCount = 1 To 4
            ' Clear Weight
            bReportLevelFourCleared = Execute("UPDATE " & TableName & " SET RepWeightL" & iLevel & " = 0", True)
            If bReportLevelFourCleared Then Exit For
        Next
        If bReportLevelFourCleared = False Then
            cLog.Log(szAppPath, eLogid, "In ResetSales Failed Delete For Result 4")

        End If

        ' Reset GT2
        For iCount = 0 To arrID.Count - 1

            ' Restores each saved value by its ID; when bResetGT2 is True the lists are empty and
            ' this loop body never runs.
            lSave = arrID.Item(iCount)

            dSave = arrVal.Item(iCount)

            ' InvariantCulture keeps a dot as the decimal separator in the SQL text whatever the
            ' machine locale. Example: iLevel 2, ID 17 and a saved 150.5 give UPDATE ... SET
            ' RepValueL2 = 150.5 WHERE ID=17. The Execute result is not checked here.
            Execute("UPDATE " & TableName & " SET RepValueL" & iLevel & " = " & dSave.ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE ID=" & lSave, True)

        Next

        arrID.Clear()
        arrVal.Clear()

        ' Only a level-1 reset also removes the cash-off and EFT card scheme totals and the
        ' IntervalDrinks report files under szAppPath; other levels leave them in place.
        If (iLevel = 1) Then

            ' Delete Cashoff Totals
            Call New cCashOffTables().DeleteALL(String.Empty)

            ' Delete EFT Card Scheme Totals
            Call New cEFTCardSchemeTotals().DeleteALL(String.Empty)

            ' Delete Any IntervalDrinks_*.rpt
            Call cUtilities.DeleteFilesFromFolder(szAppPath, "InterValDrinks_*.rpt", 0)
        End If

        If bReportLevelOneCleared AndAlso bReportLevelTwoCleared AndAlso bReportLevelThreeCleared AndAlso bReportLevelFourCleared Then
            ResetSales = True
        Else
            ResetSales = False
        End If
    End Function

    ''' <summary>
    ''' Sums RepValueL1 over all cash-declaration groups and over all consolidated-media groups,
    ''' with -1 disabling every offset filter, and returns both sums through the ByRef arguments. It
    ''' returns True only when there are sales but nothing declared. Sales of 250 with 0 declared
    ''' give True; sales of 250 with 240 declared, or sales of 0, give False.
    ''' </summary>
    Public Function CashDecRequired(ByRef dCashDecTotal As Double, ByRef dSalesTotal As Double) As Boolean
        ' Initialize CashDec
        dCashDecTotal = 0
        dSalesTotal = 0

        ' Calc Cash Dec Total (All Terminals)
        If FindSales(eNumReports.CashDecTotals, -1, -1, -1) Then

            Do Until EOF

                ' FindSales groups rows by offsets and not by terminal, so adding each group's
                ' value totals every terminal together.
                dCashDecTotal += DoubleValue("RepValueL1")

                MoveNext()

            Loop

        End If
        ' Close runs whether or not FindSales found rows, so the second query starts on a closed
        ' recordset.
        Close()

        ' Calc Sales Value (All Terminals)
        If FindSales(eNumReports.ConsolidatedMedia, -1, -1, -1) Then

            Do Until EOF

                dSalesTotal += DoubleValue("RepValueL1")

                MoveNext()

            Loop

        End If
        Close()

        ' Check If We Need Cash Declared
        If dSalesTotal <> 0 AndAlso dCashDecTotal = 0 Then

            ' We Need Cash Declared
            CashDecRequired = True

        Else

            CashDecRequired = False

        End If

    End Function

    ''' <summary>
    ''' Returns the value total for one level. With no GROUP BY, SUM collapses all matching rows
    ''' into one row, and only the value column picked by iTotalField is read from it: iTotalField 3
    ''' reads RepValueL3. An offset of -1 or a terminal number of zero or less drops that filter, so
    ''' terminal 0 totals all terminals. The result stays 0 when the open fails or the recordset is
    ''' at EOF.
    ''' </summary>
    Public Function GetSalesTotal(ByVal iTerminalNo As Integer, ByVal eReport As eNumReports, ByVal lReportOffset As Long, ByVal lSubReportOffset As Long, ByVal lSubReportOffset2 As Long, ByVal iTotalField As Integer) As Decimal
        Dim szSql As String = String.Empty
        Dim szOrder As String = String.Empty
        Dim eNumReport As Integer
        Dim szField As String

        '===============================================================================
        ' Update Object Values First
        '===============================================================================
        eNumReport = eReport

        GetSalesTotal = 0

        '===============================================================================
        ' Create The SQL
        '===============================================================================
        szSql += "SELECT "

        szSql += "SUM(ReportTotals.RepQuantityL1) AS RepQuantityL1, SUM(ReportTotals.RepWeightL1) AS RepWeightL1, SUM(ReportTotals.RepStockQuantityL1) AS RepStockQuantityL1, SUM(ReportTotals.RepValueL1) AS RepValueL1, "
        szSql += "SUM(ReportTotals.RepQuantityL2) AS RepQuantityL2, SUM(ReportTotals.RepWeightL2) AS RepWeightL2, SUM(ReportTotals.RepStockQuantityL2) AS RepStockQuantityL2, SUM(ReportTotals.RepValueL2) AS RepValueL2, "
        szSql += "SUM(ReportTotals.RepQuantityL3) AS RepQuantityL3, SUM(ReportTotals.RepWeightL3) AS RepWeightL3, SUM(ReportTotals.RepStockQuantityL3) AS RepStockQuantityL3, SUM(ReportTotals.RepValueL3) AS RepValueL3, "
        szSql += "SUM(ReportTotals.RepQuantityL4) AS RepQuantityL4, SUM(ReportTotals.RepWeightL4) AS RepWeightL4, SUM(ReportTotals.RepStockQuantityL4) AS RepStockQuantityL4, SUM(ReportTotals.RepValueL4) AS RepValueL4 "

        szSql += "FROM ReportTotals "

        szSql &= "WHERE ReportType = " & eNumReport

        If lReportOffset > -1 Then szSql &= " AND ReportOffset = " & lReportOffset
        If lSubReportOffset > -1 Then szSql &= " AND SubReportOffset = " & lSubReportOffset
        If lSubReportOffset2 > -1 Then szSql &= " AND SubReportOffset2 = " & lSubReportOffset2
        If iTerminalNo > 0 Then szSql &= " AND TerminalNo = " & iTerminalNo

        '-------------------------------------------------------------------------------
        ' Do The Find
        '-------------------------------------------------------------------------------
        If Open(szSql, True) Then

            If EOF = False Then

                szField = "RepValueL" & iTotalField

                GetSalesTotal = DecimalValue(szField)

            End If


        End If
        Close()

    End Function

    ''' <summary>
    ''' Groups by report type and the three offsets but not by terminal, so each returned row sums
    ''' all terminals for one offset combination, and an offset of -1 drops its filter. The
    ''' recordset is left open on the first group for the caller to read and Close. Returns True
    ''' only when at least one group exists.
    ''' </summary>
    Public Function FindSales(ByVal eReport As eNumReports, _
                              ByVal lReportOffset As Long, _
                              ByVal lSubReportOffset As Long, _
                              ByVal lSubReportOffset2 As Long) As Boolean
        Dim szSql As String = String.Empty
        Dim szOrder As String = String.Empty
        Dim eNumReport As Integer

        '===============================================================================
        ' Update Object Values First
        '===============================================================================
        eNumReport = eReport

        '===============================================================================
        ' Create The SQL
        '===============================================================================
        szSql += "SELECT ReportType, ReportOffset, SubReportOffset, SubReportOffset2, "
        szSql += "SUM(ReportTotals.RepQuantityL1) AS RepQuantityL1, SUM(ReportTotals.RepWeightL1) AS RepWeightL1, SUM(ReportTotals.RepStockQuantityL1) AS RepStockQuantityL1, SUM(ReportTotals.RepValueL1) AS RepValueL1, "
        szSql += "SUM(ReportTotals.RepQuantityL2) AS RepQuantityL2, SUM(ReportTotals.RepWeightL2) AS RepWeightL2, SUM(ReportTotals.RepStockQuantityL2) AS RepStockQuantityL2, SUM(ReportTotals.RepValueL2) AS RepValueL2, "
        szSql += "SUM(ReportTotals.RepQuantityL3) AS RepQuantityL3, SUM(ReportTotals.RepWeightL3) AS RepWeightL3, SUM(ReportTotals.RepStockQuantityL3) AS RepStockQuantityL3, SUM(ReportTotals.RepValueL3) AS RepValueL3, "
        szSql += "SUM(ReportTotals.RepQuantityL4) AS RepQuantityL4, SUM(ReportTotals.RepWeightL4) AS RepWeightL4, SUM(ReportTotals.RepStockQuantityL4) AS RepStockQuantityL4, SUM(ReportTotals.RepValueL4) AS RepValueL4 "
        szSql += "FROM ReportTotals "

        szSql &= "WHERE ReportType = " & eNumReport

        If lReportOffset > -1 Then szSql &= " AND ReportOffset = " & lReportOffset
        If lSubReportOffset > -1 Then szSql &= " AND SubReportOffset = " & lSubReportOffset
        If lSubReportOffset2 > -1 Then szSql &= " AND SubReportOffset2 = " & lSubReportOffset2

        szSql &= " GROUP BY ReportType, ReportOffset, SubReportOffset, SubReportOffset2 "

        '===============================================================================
        ' Do The Find
        '===============================================================================
        If Open(szSql, True) Then
            FindSales = (EOF = False)
        Else
            FindSales = False
        End If

    End Function

    ''' <summary>
    ''' Works like FindSales, but each offset column can be filtered by a list of values through an
    ''' IN clause instead of a single value.
    ''' </summary>
    Public Function FindSalesMultiOffsets(ByVal eReport As eNumReports, _
                              ByVal arrOffset1() As String, _
                              ByVal arrOffset2() As String, _
                              ByVal arrOffset3() As String) As Boolean
        Dim szSql As String = String.Empty
        Dim szOrder As String = String.Empty
        Dim eNumReport As Integer

        '===============================================================================
        ' Update Object Values First
        '===============================================================================
        eNumReport = eReport

        '===============================================================================
        ' Create The SQL
        '===============================================================================
        szSql += "SELECT ReportType, ReportOffset, SubReportOffset, SubReportOffset2, "
        szSql += "SUM(ReportTotals.RepQuantityL1) AS RepQuantityL1, SUM(ReportTotals.RepWeightL1) AS RepWeightL1, SUM(ReportTotals.RepStockQuantityL1) AS RepStockQuantityL1, SUM(ReportTotals.RepValueL1) AS RepValueL1, "
        szSql += "SUM(ReportTotals.RepQuantityL2) AS RepQuantityL2, SUM(ReportTotals.RepWeightL2) AS RepWeightL2, SUM(ReportTotals.RepStockQuantityL2) AS RepStockQuantityL2, SUM(ReportTotals.RepValueL2) AS RepValueL2, "
        szSql += "SUM(ReportTotals.RepQuantityL3) AS RepQuantityL3, SUM(ReportTotals.RepWeightL3) AS RepWeightL3, SUM(ReportTotals.RepStockQuantityL3) AS RepStockQuantityL3, SUM(ReportTotals.RepValueL3) AS RepValueL3, "
        szSql += "SUM(ReportTotals.RepQuantityL4) AS RepQuantityL4, SUM(ReportTotals.RepWeightL4) AS RepWeightL4, SUM(ReportTotals.RepStockQuantityL4) AS RepStockQuantityL4, SUM(ReportTotals.RepValueL4) AS RepValueL4 "
        szSql += "FROM ReportTotals "

        szSql &= "WHERE ReportType = " & eNumReport

        '---------------------------------------------------------------------------
        ' Setup Offset1 List
        '---------------------------------------------------------------------------
        Dim bOkay As Boolean = True
        Dim lOffset As Long
        Dim szOffsetList As String = String.Empty

        If arrOffset1 Is Nothing Then

            bOkay = False

        Else

            ' Each string goes through Val, so non-numeric text becomes 0. The IN filter is added
            ' only when the array is not Nothing and no converted value is negative. For example,
            ' {"3","7"} adds AND ReportOffset In(3,7), while {"3","-1"} or Nothing leaves
            ' ReportOffset unfiltered.
            For Each szOffset As String In arrOffset1

                lOffset = Val(szOffset)

                If (lOffset < 0) Then
                    bOkay = False
                End If

                If szOffsetList.Length > 0 Then szOffsetList &= ","
                szOffsetList &= lOffset

            Next

        End If

        If (bOkay) Then szSql &= " AND ReportOffset In(" & szOffsetList & ")"

        '---------------------------------------------------------------------------
        ' Setup Offset2 List
        '---------------------------------------------------------------------------
        bOkay = True
        ' bOkay and szOffsetList are reset so this list is judged on its own; the third list
        ' repeats the same steps for SubReportOffset2.
        szOffsetList = String.Empty

        If arrOffset2 Is Nothing Then

            bOkay = False

        Else

            For Each szOffset As String In arrOffset2

                lOffset = Val(szOffset)

                If (lOffset < 0) Then
                    bOkay = False
                End If

                If szOffsetList.Length > 0 Then szOffsetList &= ","
                szOffsetList &= lOffset

            Next

        End If

        If (bOkay) Then szSql &= " AND SubReportOffset In(" & szOffsetList & ")"

        '---------------------------------------------------------------------------
        ' Setup Offset3 List
        '---------------------------------------------------------------------------
        bOkay = True
        szOffsetList = String.Empty

        If arrOffset3 Is Nothing Then

            bOkay = False

        Else

            For Each szOffset As String In arrOffset3

                lOffset = Val(szOffset)

                If (lOffset < 0) Then
                    bOkay = False
                End If

                If szOffsetList.Length > 0 Then szOffsetList &= ","
                szOffsetList &= lOffset

            Next

        End If

        If (bOkay) Then szSql &= " AND SubReportOffset2 In(" & szOffsetList & ")"

        szSql &= " GROUP BY ReportType, ReportOffset, SubReportOffset, SubReportOffset2 "

        '===============================================================================
        ' Do The Find
        '===============================================================================
        If Open(szSql, True) Then
            FindSalesMultiOffsets = (EOF = False)
        Else
            FindSalesMultiOffsets = False
        End If

    End Function

    ''' <summary>
    ''' Deletes every row of this table, then the cash-off and EFT card scheme totals, the time and
    ''' attendance data and the IntervalDrinks report files. The return value reflects only this
    ''' table's DeleteALL, not the other deletions.
    ''' </summary>
    Public Function ClearAllSales(ByVal szAppPath As String) As Boolean
        Dim bOk As Boolean
        Dim objCashTotals As cCashOffTables
        Dim objEFTCardTotals As cEFTCardSchemeTotals
        Dim objTA As cTimeAttendance

        ClearAllSales = False

        bOk = DeleteALL(String.Empty)
        objCashTotals = New cCashOffTables
        objCashTotals.DeleteALL(String.Empty)

        objEFTCardTotals = New cEFTCardSchemeTotals
        objEFTCardTotals.DeleteALL(String.Empty)

        objTA = New cTimeAttendance
        objTA.ClearTAData()

        ' Delete Any IntervalDrinks_*.rpt
        Call cUtilities.DeleteFilesFromFolder(szAppPath, "InterValDrinks_*.rpt", 0)
        ClearAllSales = bOk
    End Function

    ''' <summary>
    ''' Zeroes the quantity, stock quantity, value and weight columns of one level for rows of one
    ''' report type, across all terminals, since TerminalNo is not filtered. The level enum is
    ''' converted to an integer to form the column suffix, so a level value of 2 gives RepQuantityL2
    ''' through RepWeightL2. An offset of -1 drops its filter.
    ''' </summary>
    Public Function ClearSales(ByVal eReport As eNumReports, _
                               ByVal lReportOffset As Long, _
                               ByVal lSubReportOffset As Long, _
                               ByVal lSubReportOffset2 As Long, _
                               ByVal eReportLevel As eReportLevel) As Boolean
        Dim szSql As String = String.Empty
        Dim iLevel As Integer
        Dim eNumReport As Integer
        Dim szQuantityFieldName As String
        Dim szStockQuantityFieldName As String
        Dim szValueFieldName As String
        Dim szWeightFieldName As String
        Dim bExecuteOK As Boolean = False

        '===============================================================================
        ' Update Object Values First
        '===============================================================================
        eNumReport = eReport

        iLevel = eReportLevel

        szQuantityFieldName = "RepQuantityL" & iLevel
        szStockQuantityFieldName = "RepStockQuantityL" & iLevel
        szValueFieldName = "RepValueL" & iLevel
        szWeightFieldName = "RepWeightL" & iLevel

        '===============================================================================
        ' Create The SQL
        '===============================================================================
        szSql &= "UPDATE " & TableName _
                 & " SET " & szQuantityFieldName & " = 0," _
                 & szStockQuantityFieldName & " = 0," _
                 & szValueFieldName & " = 0," _
                 & szWeightFieldName & " = 0" _
                 & " WHERE "

        szSql &= "ReportType = " & eNumReport

        If lReportOffset > -1 Then szSql &= " AND ReportOffset = " & lReportOffset
        If lSubReportOffset > -1 Then szSql &= " AND SubReportOffset = " & lSubReportOffset
        If lSubReportOffset2 > -1 Then szSql &= " AND SubReportOffset2 = " & lSubReportOffset2

        '===============================================================================
        ' Do The Clear

        bExecuteOK = Execute(szSql, True)

        'CU-182 for cash declaration
        If eReport = cReportTotals.eNumReports.CashDecTotals And bExecuteOK Then
            'reset PosTAX AND BaseTAX records
            szSql = String.Empty
            ' Runs only after a successful cash-declaration clear. The same level and offset
            ' filters are applied to report type 83, clearing quantity, stock quantity and value
            ' but leaving weight, and this second Execute result replaces the first as the return
            ' value.
            eNumReport = 83

            szSql &= "UPDATE " & TableName _
                     & " SET " & szQuantityFieldName & " = 0," _
                     & szStockQuantityFieldName & " = 0," _
                     & szValueFieldName & " = 0" _
                     & " WHERE "

            szSql &= "ReportType = " & eNumReport

            If lReportOffset > -1 Then szSql &= " AND ReportOffset = " & lReportOffset
            If lSubReportOffset > -1 Then szSql &= " AND SubReportOffset = " & lSubReportOffset
            If lSubReportOffset2 > -1 Then szSql &= " AND SubReportOffset2 = " & lSubReportOffset2

            '===============================================================================
            ' Do The Clear

            bExecuteOK = Execute(szSql, True)
        End If

        ClearSales = bExecuteOK

    End Function

    ''' <summary>
    ''' Deletes rows of one report type. A terminal number of zero or less, or an offset of -1,
    ''' drops that filter, so DeleteSales(0, r, -1, -1, -1) removes every row of report type r.
    ''' Returns the Execute result.
    ''' </summary>
    Public Function DeleteSales(ByVal iTerminalNo As Integer, _
                               ByVal eReport As eNumReports, _
                               ByVal lReportOffset As Long, _
                               ByVal lSubReportOffset As Long, _
                               ByVal lSubReportOffset2 As Long) As Boolean
        Dim szSql As String = "DELETE FROM " & TableName & " WHERE "
        Dim eNumReport As Integer

        '===============================================================================
        ' Update Object Values First
        '===============================================================================
        eNumReport = eReport

        '===============================================================================
        ' Create The SQL
        '===============================================================================
        szSql &= "ReportType = " & eNumReport
        If (iTerminalNo > 0) Then szSql &= " AND TerminalNo=" & iTerminalNo
        If lReportOffset > -1 Then szSql &= " AND ReportOffset=" & lReportOffset
        If lSubReportOffset > -1 Then szSql &= " AND SubReportOffset=" & lSubReportOffset
        If lSubReportOffset2 > -1 Then szSql &= " AND SubReportOffset2=" & lSubReportOffset2

        '===============================================================================
        ' Do The Delete
        '===============================================================================

        DeleteSales = Execute(szSql, True)

    End Function

    ''' <summary>
    ''' Zeroes quantity, stock quantity and value at all four levels for the matching rows but
    ''' leaves the weight columns unchanged. Filters follow the same rules as DeleteSales.
    ''' </summary>
    Public Function ZeroSales(ByVal iTerminalNo As Integer, _
                               ByVal eReport As eNumReports, _
                               ByVal lReportOffset As Long, _
                               ByVal lSubReportOffset As Long, _
                               ByVal lSubReportOffset2 As Long) As Boolean
        Dim szSql As String = "UPDATE " & TableName & " SET " _
                        & "RepQuantityL1=0, RepQuantityL2=0, RepQuantityL3=0, RepQuantityL4=0, " _
                        & "RepStockQuantityL1=0, RepStockQuantityL2=0, RepStockQuantityL3=0, RepStockQuantityL4=0, " _
                        & "RepValueL1=0, RepValueL2=0, RepValueL3=0, RepValueL4=0 " _
                        & "WHERE "
        Dim eNumReport As Integer

        '===============================================================================
        ' Update Object Values First
        '===============================================================================
        eNumReport = eReport

        '===============================================================================
        ' Create The SQL
        '===============================================================================
        szSql &= "ReportType = " & eNumReport
        If (iTerminalNo > 0) Then szSql &= " AND TerminalNo=" & iTerminalNo
        If lReportOffset > -1 Then szSql &= " AND ReportOffset=" & lReportOffset
        If lSubReportOffset > -1 Then szSql &= " AND SubReportOffset=" & lSubReportOffset
        If lSubReportOffset2 > -1 Then szSql &= " AND SubReportOffset2=" & lSubReportOffset2

        '===============================================================================
        ' Do The Update
        '===============================================================================

        ZeroSales = Execute(szSql, True)

    End Function

    ''' <summary>
    ''' Builds a condition string starting at ReportType, using the same filter rules as
    ''' DeleteSales, adds an ORDER BY on the three offsets, and hands both to the base Find overload
    ''' with False as its second argument.
    ''' </summary>
    Public Overloads Function Find(ByVal iTerminalNo As Integer, _
                         ByVal eReport As eNumReports, _
                         ByVal lReportOffset As Long, _
                         ByVal lSubReportOffset As Long, _
                         ByVal lSubReportOffset2 As Long) As Boolean
        Dim szSql As String = String.Empty
        Dim szOrder As String
        Dim eNumReport As Integer

        '===============================================================================
        ' Update Object Values First
        '===============================================================================
        eNumReport = eReport

        '===============================================================================
        ' Create The SQL
        '===============================================================================
        szSql &= "ReportType = " & eNumReport
        If (iTerminalNo > 0) Then szSql &= " AND TerminalNo=" & iTerminalNo
        If lReportOffset > -1 Then szSql &= " AND ReportOffset=" & lReportOffset
        If lSubReportOffset > -1 Then szSql &= " AND SubReportOffset=" & lSubReportOffset
        If lSubReportOffset2 > -1 Then szSql &= " AND SubReportOffset2=" & lSubReportOffset2

        szOrder = " ORDER BY ReportOffset, SubReportOffset, SubReportOffset2"

        '===============================================================================
        ' Do The Find
        '===============================================================================

        Find = Me.Find(szSql & szOrder, False)

    End Function

    ''' <summary>
    ''' Copies the fields of one transaction line into a new cProcessItem and appends it to
    ''' m_arrAllItems; a Nothing item adds nothing and leaves the no-sale flag untouched.
    ''' </summary>
    Public Sub AddAllItem(ByVal objItem As cTransItem, ByVal dtBusDate As Date, ByVal iTerminalNo As Integer, ByVal bRecalledTrans As Boolean)
        Dim objProcessItem As cProcessItem

        If objItem IsNot Nothing Then

            ' Create Process Item
            objProcessItem = New cProcessItem

            objProcessItem.m_iTerminalNo = iTerminalNo

            objProcessItem.m_dQty = objItem.Quantity
            objProcessItem.m_bRecalledTrans = bRecalledTrans
            objProcessItem.m_dStockQty = objItem.StockQuantity
            objProcessItem.m_dValue = objItem.TotalValue
            objProcessItem.m_dCompedValue = objItem.CompValue
            objProcessItem.m_eLineType = objItem.LineType
            objProcessItem.m_eAddSource = objItem.AddSource
            objProcessItem.m_bHiddenOnJournal = objItem.HiddenOnJournal
            objProcessItem.m_eLineSalesType = objItem.LineSalesType
            objProcessItem.m_eLineSalesMode = objItem.LineSalesMode
            objProcessItem.m_bStored = objItem.Stored
            objProcessItem.m_dPluWeight = objItem.PluWeight
            objProcessItem.m_lPriceLevel = objItem.PriceLevel
            objProcessItem.m_iModifierNo = objItem.ModifierNo
            objProcessItem.m_iCompCode = objItem.CompCode
            objProcessItem.m_iCIDType = objItem.CIDType
            objProcessItem.m_lOffset = objItem.Offset
            objProcessItem.m_bAddsToSubTotal = objItem.AddToSubTotal
            objProcessItem.m_lCorrectReason = objItem.ErrorCorrectReason
            objProcessItem.m_lClerkManagerOverride = objItem.ClerkManagerOverride
            objProcessItem.m_iSoldOnECR = objItem.EcrSoldItem
            objProcessItem.m_lClerkSoldItem = objItem.ClerkSoldItem
            objProcessItem.m_lClerkCorrectedItem = objItem.ClerkCorrectedItem
            objProcessItem.m_lClerkCompedItem = objItem.ClerkCompedItem
            objProcessItem.m_lAdjustmentNo = objItem.AdjustmentNo
            objProcessItem.m_lMajorGroup = objItem.MajorGroup
            objProcessItem.m_lSalesGroup = objItem.SalesGroup
            objProcessItem.m_lPrimaryGroup = objItem.PrimaryGroup
            objProcessItem.m_szTimeSold = objItem.TimeSold
            objProcessItem.m_lRefundReason = objItem.RefundReason
            objProcessItem.m_lReasonCode = objItem.ReasonCode
            objProcessItem.m_lTaxNo = objItem.TaxNo
            objProcessItem.m_lTaxGroupNo = objItem.TaxGroupNo
            objProcessItem.m_lSeatingArea = objItem.SeatingArea
            objProcessItem.m_lAdjustmentReason = objItem.AdjustmentReason
            objProcessItem.m_lIntervalNo = objItem.IntervalNumber
            objProcessItem.m_lPaidOutReason = objItem.PaidOutReason
            objProcessItem.m_iHourSold = objItem.HourSold
            objProcessItem.m_bServiceCharge = objItem.IsServiceCharge
            objProcessItem.m_eCorrectionStatus = objItem.CorrectedStatus
            objProcessItem.m_eRefundType = objItem.RefundType
            objProcessItem.m_szAltDesc = objItem.AltDescription
            objProcessItem.m_dTaxTotalAddOn = objItem.TaxTotalAddOn
            objProcessItem.m_dTaxTotalNonAddOn = objItem.TaxTotalNonAddOn
            objProcessItem.m_szStringData1 = objItem.StringData1
            objProcessItem.m_szEFTCardScheme = objItem.EFTCardScheme
            objProcessItem.m_dStockModifier = objItem.StockModifier

            ' Save In Array
            m_arrAllItems.Add(objProcessItem)

            ' Check For No Sale
            If (objItem.LineType = cTransItem.eLineTypes.eNoSale) Then
                ' This method sets the flag but never clears it, so once any no-sale line is added
                ' it stays True for later calls.
                m_bIsNoSale = True
            End If

        End If

    End Sub

End Class
