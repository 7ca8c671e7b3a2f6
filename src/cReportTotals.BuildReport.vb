' Builds one cReportSummary from a set of report requests, drawing rows from this recordset's
' totals and from other tables and text files. Each request is split into a batch number,
' end-of-batch value, Z flag, interval, report number and up to three comma lists of level
' offsets. The report number picks a definition from ReportArray and a Select Case branch, which
' queries its source, filters and reshapes the rows, and passes each one to AddRec. Branches that
' query through Me close it before the next request reuses the same cursor. After every request is
' handled, the batch and interval of the last accepted request decide the X and Z counters and the
' last Z reset date written onto the summary.
Partial Public Class cReportTotals
    Inherits cRecordset

    ''' <summary>
    ''' Each element of arrData is one request. iThisEcr becomes EcrNo on every record added.
    ''' szAppPath is joined directly to folder and file names for the journal and interval drinks
    ''' reports, so it has to end with a path separator. The summary is created before any request
    ''' is parsed, so a caller always gets an object back, with its counters filled in even when
    ''' every request was skipped.
    ''' </summary>
    Public Function BuildReport(ByVal szAppPath As String, ByVal iThisEcr As Integer, ByVal arrData() As String,
                                ByVal dtBusDate As Date, ByVal bFromTCPSession As Boolean) As cReportSummary
        Dim oLoop As Integer
        ' Overwritten by each accepted request, so only the last accepted request's batch number
        ' decides the counter lookup after the loop.
        Dim iBatchNo As Integer
        ' Passed through CInt on every AddRec call, so a value outside the Integer range throws
        ' OverflowException rather than being truncated.
        Dim lEndOfBatch As Long
        ' Picks which of the three column sets, suffixed L1 to L3, the totals branches read. The
        ' value from the last accepted request is also used for the counter lookup after the loop.
        Dim iIntervalFlag As Integer
        ' The report definition found in ReportArray for the current request. Its ReportNo chooses
        ' the branch, and it is passed to every AddRec call for that request.
        Dim oEpos As cReportTotals.cReports
        Dim arrFields() As String
        ' Like iBatchNo and iIntervalFlag, this is overwritten by each accepted request, so the
        ' flag placed on the summary comes from the last one.
        Dim bZReport As Boolean
        ' Only assigned when a request carries at least ten fields. A shorter request leaves
        ' whatever an earlier request set, and with no such request it stays False.
        Dim bClearAllReports As Boolean
        Dim eNumReport As cReportTotals.eNumReports
        Dim szLevel As String = String.Empty
        Dim szSubLevel As String = String.Empty
        Dim szSubLevel2 As String = String.Empty
        ' Holds the ReportOffset value of the tax-code rows, and the second half of their pooled
        ' hash keys, in the two MajorGroupByTaxCode branches.
        Dim lBusDate As Long

        Dim oCol1List As cCollection
        ' Running row number for branches that build records from plain lists (time attendance,
        ' tables, tracks) instead of totals rows. Each such branch restarts it at 1.
        Dim lCol1Offset As Long

        ' Every request adds into this single summary, so records from all requests in arrData end
        ' up together in the returned object.
        Dim oThisSumRec As cReportSummary = New cReportSummary


        ' These three lookups are created once and shared by every request and branch. oPlu and
        ' oSalGroup map PLUs to sales and major groups. oTrack serves both the track queries and,
        ' in KVStatCounters, its OffsetMatch helper.
        Dim oPlu As New cPlu
        Dim oSalGroup As New cSalesGroups
        Dim oTrack As New cTrackingMaster

        ' For TCP sessions, IgnoreCache is set on the shared PLU and sales-group lookups before
        ' any branch uses them. The two MajorGroupByTaxCode branches also set it on oPlu, and that
        ' setting stays for every later request in the same call.
        If bFromTCPSession = True Then
            oPlu.IgnoreCache = True
            oSalGroup.IgnoreCache = True
        End If

        ' With an empty array no request is handled. iBatchNo stays 0, so the summary comes back
        ' with zero counters and both flags False.
        If arrData.Length > 0 Then
            For oLoop = 0 To arrData.Length - 1

                ' Request fields are separated by ChrW(2): index 0 is the batch number, 1 the end
                ' of batch, 2 the Z report flag, 3 the interval, 4 the report number, 5 to 7 comma
                ' lists of level offsets, and 8 the clear-all flag.
                arrFields = Split(arrData(oLoop), ChrW(2))

                ' A request with an empty first field or fewer than nine fields is skipped whole.
                ' It leaves the header values of the previous accepted request in place, so the
                ' counters and flags still follow that earlier request.
                If arrFields(0) <> String.Empty AndAlso arrFields.Length >= 9 Then
                    iBatchNo = cUtilities.StringToInt(arrFields(0))
                    lEndOfBatch = cUtilities.StringToLong(arrFields(1))
                    bZReport = cUtilities.StringToBool(arrFields(2))
                    iIntervalFlag = cUtilities.StringToInt(arrFields(3))
                    Try
                        ' If converting the report number throws, the request falls back to
                        ' eNumReports.Unknown. That value then goes through the ReportArray lookup
                        ' like any other number.
                        eNumReport = cUtilities.StringToInt(arrFields(4))
                    Catch oErr As Exception
                        eNumReport = eNumReports.Unknown
                    End Try

                    Try
                        szLevel = arrFields(5)
                    Catch oErr As Exception
                        szLevel = "-1"
                    End Try
                    Try
                        szSubLevel = arrFields(6)
                    Catch oErr As Exception
                        szSubLevel = "-1"
                    End Try

                    Try
                        szSubLevel2 = arrFields(7)
                    Catch oErr As Exception
                        szSubLevel2 = "-1"
                    End Try

                    ' Clamps the interval into 1 to 3 so the column names built below always name
                    ' one of the three column sets. For example, "0" becomes 1 and "5" becomes 3.
                    If iIntervalFlag < 1 Then iIntervalFlag = 1
                    If iIntervalFlag > 3 Then iIntervalFlag = 3

                    ' Index 8 is read only when there are ten or more fields, so a request with
                    ' exactly nine fields does not change bClearAllReports.
                    If arrFields.Length >= 10 Then
                        bClearAllReports = cUtilities.StringToBool(arrFields(8))
                    End If

                    Dim iReportNo As Integer = eNumReport
                    ' With interval 2 these become RepQuantityL2, RepValueL2, RepWeightL2 and
                    ' RepStockQuantityL2. Every branch that reads totals from a query uses these
                    ' names, so one request sees only one interval's columns.
                    Dim szRepQtyField As String = "RepQuantityL" & iIntervalFlag
                    Dim szRepValField As String = "RepValueL" & iIntervalFlag
                    Dim szRepWeightField As String = "RepWeightL" & iIntervalFlag
                    Dim szRepStockQuantity As String = "RepStockQuantityL" & iIntervalFlag

                    ' ReportArray is keyed by the report number as text. A number with no
                    ' definition leaves oEpos Nothing, so the request adds no records, although
                    ' its batch, interval and flags have already been taken.
                    If ReportArray.Contains(iReportNo.ToString) Then
                        oEpos = ReportArray.Item(iReportNo.ToString)
                    Else
                        oEpos = Nothing
                    End If

                    ' Each level field is split on commas, so "3,7" gives {"3","7"} and "-1" gives
                    ' {"-1"}. The resulting arrays are the filters handed to OffsetMatch and
                    ' FindSalesMultiOffsets, and arrL1(0) is also converted to a number by several
                    ' branches.
                    Dim arrL1() As String = szLevel.Split(",")
                    Dim arrL2() As String = szSubLevel.Split(",")
                    Dim arrL3() As String = szSubLevel2.Split(",")

                    If oEpos IsNot Nothing Then

                        oCol1List = Nothing

                        ' The branch is chosen by the definition's ReportNo. Most named branches
                        ' rebuild records from other report types and stamp the requested type on
                        ' them, while Case Else copies the report's own rows.
                        Select Case oEpos.ReportNo
                            Case eNumReports.TimeAttendance
                                ' The list-style branches (time attendance, closed tables, card
                                ' schemes, table summary, open tracks, journal and interval
                                ' drinks) only produce records for interval 1. A request for
                                ' interval 2 or 3 of any of them adds nothing.
                                If iIntervalFlag <> 1 Then Exit Select

                                Dim oTimeAttendance As New cTimeAttendance
                                Dim szFilter As String = String.Empty
                                Dim oTimeAttendanceRec As New cTimeAttendanceRec

                                ' Offsets number the attendance rows 1, 2, 3 in the order Find
                                ' returns them. The totals fields are zero, and each row's
                                ' BackOfficeReplyString carries the content in JournalText.
                                lCol1Offset = 1

                                ' Find is called with an empty filter. Each row is loaded into the
                                ' same oTimeAttendanceRec before its reply string is read, so that
                                ' object is reused for every row.
                                If oTimeAttendance.Find("", False) Then
                                    Do While oTimeAttendance.EOF = False
                                        oTimeAttendanceRec.InitFromDataBase(oTimeAttendance)

                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                        Dim oReportRec1 As New cReportTotalsRec

                                        oReportRec1.EcrNo = iThisEcr
                                        oReportRec1.ReportOffset = lCol1Offset
                                        oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                        oReportRec1.RepQuantity = 0
                                        oReportRec1.RepWeight = 0
                                        oReportRec1.RepValue = 0
                                        oReportRec1.SubReportOffset = 0
                                        oReportRec1.SubReportOffset2 = 0
                                        oReportRec1.JournalText = oTimeAttendanceRec.BackOfficeReplyString()
                                        ' AddRec receives the report definition, the record and
                                        ' the end-of-batch value. Every branch hands its records
                                        ' to the summary this way, with the same CInt conversion
                                        ' of lEndOfBatch.
                                        oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                        lCol1Offset += 1
                                        oTimeAttendance.MoveNext()
                                    Loop
                                End If
                                ' Close runs whether or not Find returned rows.
                                oTimeAttendance.Close()

                                ' If lCol1Offset is still 1, no attendance row was added. One
                                ' record with empty JournalText is then added at offset 1, so this
                                ' request always yields at least one entry.
                                If lCol1Offset = 1 Then

                                    If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                    Dim oReportRec1 As New cReportTotalsRec
                                    oReportRec1.EcrNo = iThisEcr
                                    oReportRec1.ReportOffset = lCol1Offset
                                    oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                    oReportRec1.RepQuantity = 0
                                    oReportRec1.RepWeight = 0
                                    oReportRec1.RepValue = 0
                                    oReportRec1.SubReportOffset = 0
                                    oReportRec1.SubReportOffset2 = 0
                                    oReportRec1.JournalText = String.Empty
                                    oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                    lCol1Offset += 1
                                End If

                            ' The four labour reports read the same clerk function counts, limited
                            ' to eClock, and copy each row unchanged except ReportType, which
                            ' comes from the requested report. No level filter is applied.
                            Case eNumReports.LabourCost
                                If FindSales(eNumReports.FunctionCountsByClerk, -1, cReportTotals.eFunctionCounts.eClock, -1) Then
                                    While Me.EOF = False
                                        ' The test (quantity = 0 And value = 0) = False keeps a
                                        ' row when either total is non-zero. Quantity 0 with value
                                        ' 12.50 is kept; quantity 0, value 0 and weight 3 is
                                        ' dropped, since weight is not part of the test. The same
                                        ' test, or its Or form, guards most totals branches below.
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then
                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                            Dim oReportRec1 As New cReportTotalsRec
                                            oReportRec1.EcrNo = iThisEcr
                                            ' ReportOffset, SubReportOffset and SubReportOffset2
                                            ' are copied unchanged from the source row, so the
                                            ' record keeps the source row's keys. Only EcrNo and
                                            ' ReportType are replaced.
                                            oReportRec1.ReportOffset = Me.LongValue("ReportOffset")
                                            oReportRec1.ReportType = oEpos.ReportNo
                                            oReportRec1.RepQuantity = Me.DoubleValue(szRepQtyField)
                                            oReportRec1.RepValue = Me.DoubleValue(szRepValField)
                                            oReportRec1.RepWeight = Me.DoubleValue(szRepWeightField)
                                            oReportRec1.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oReportRec1.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                ' Close runs even when FindSales found nothing, so Me is free for
                                ' the next request whatever this branch found. Every branch that
                                ' queries through Me ends the same way.
                                Me.Close()

                            Case eNumReports.LabourClerkSales
                                If FindSales(eNumReports.FunctionCountsByClerk, -1, cReportTotals.eFunctionCounts.eClock, -1) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then
                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                            Dim oReportRec1 As New cReportTotalsRec
                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = Me.LongValue("ReportOffset")
                                            oReportRec1.ReportType = oEpos.ReportNo
                                            oReportRec1.RepQuantity = Me.DoubleValue(szRepQtyField)
                                            oReportRec1.RepValue = Me.DoubleValue(szRepValField)
                                            oReportRec1.RepWeight = Me.DoubleValue(szRepWeightField)
                                            oReportRec1.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oReportRec1.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                            Case eNumReports.LabourClerkTotalSales
                                If FindSales(eNumReports.FunctionCountsByClerk, -1, cReportTotals.eFunctionCounts.eClock, -1) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then
                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                            Dim oReportRec1 As New cReportTotalsRec
                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = Me.LongValue("ReportOffset")
                                            oReportRec1.ReportType = oEpos.ReportNo
                                            oReportRec1.RepQuantity = Me.DoubleValue(szRepQtyField)
                                            oReportRec1.RepValue = Me.DoubleValue(szRepValField)
                                            oReportRec1.RepWeight = Me.DoubleValue(szRepWeightField)
                                            oReportRec1.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oReportRec1.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                            Case eNumReports.LabourClockedOn
                                If FindSales(eNumReports.FunctionCountsByClerk, -1, cReportTotals.eFunctionCounts.eClock, -1) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then
                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                            Dim oReportRec1 As New cReportTotalsRec
                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = Me.LongValue("ReportOffset")
                                            oReportRec1.ReportType = oEpos.ReportNo
                                            oReportRec1.RepQuantity = Me.DoubleValue(szRepQtyField)
                                            oReportRec1.RepValue = Me.DoubleValue(szRepValField)
                                            oReportRec1.RepWeight = Me.DoubleValue(szRepWeightField)
                                            oReportRec1.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oReportRec1.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                            Case eNumReports.ClosedTablesReport
                                If iIntervalFlag <> 1 Then Exit Select

                                ' Table rows are read through their own cCashOffTables object, not
                                ' through Me, so this branch leaves the recordset cursor
                                ' untouched.
                                Dim oCashOffTables As New cCashOffTables

                                Dim szFilter As String = String.Empty
                                Dim oCashOffTablesRec As New cCashOffTablesRec

                                lCol1Offset = 1

                                ' The ordering is set on the object before FindByClerkCashedOff
                                ' issues its query.
                                oCashOffTables.OrderBy = "TableNo"

                                ' arrL1 is passed to FindByClerkCashedOff as its filter. Each
                                ' returned row becomes a record with a sequential ReportOffset and
                                ' its BackOfficeReplyString as JournalText.
                                If oCashOffTables.FindByClerkCashedOff(arrL1) Then
                                    Do While oCashOffTables.EOF = False
                                        ' The same oCashOffTablesRec is refilled for each row
                                        ' before its reply string is taken.
                                        oCashOffTablesRec.InitFromDataBase(oCashOffTables)

                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                        Dim oReportRec1 As New cReportTotalsRec

                                        oReportRec1.EcrNo = iThisEcr
                                        oReportRec1.ReportOffset = lCol1Offset
                                        oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                        oReportRec1.RepQuantity = 0
                                        oReportRec1.RepValue = 0
                                        oReportRec1.RepWeight = 0
                                        oReportRec1.SubReportOffset = 0
                                        oReportRec1.SubReportOffset2 = 0
                                        oReportRec1.JournalText = oCashOffTablesRec.BackOfficeReplyString()
                                        oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                        lCol1Offset += 1
                                        oCashOffTables.MoveNext()
                                    Loop
                                End If
                                oCashOffTables.Close()

                            Case eNumReports.EFTCardSchemeTotals
                                If iIntervalFlag <> 1 Then Exit Select

                                Dim oEFTCardSchemeTotals As New cEFTCardSchemeTotals

                                Dim szFilter As String = String.Empty
                                Dim oEFTCardSchemeTotalsRec As New cEFTCardSchemeTotalsRec

                                ' Numbering starts at 1 for this request, independent of any
                                ' earlier request's list branch.
                                lCol1Offset = 1

                                oEFTCardSchemeTotals.OrderBy = "CardScheme"

                                ' Opens the whole EFTCardSchemeTotals table with a fixed query. No
                                ' level filter is applied, so every row becomes a numbered record.
                                If oEFTCardSchemeTotals.Open("Select * From EFTCardSchemeTotals", False) Then
                                    Do While oEFTCardSchemeTotals.EOF = False
                                        oEFTCardSchemeTotalsRec.InitFromDataBase(oEFTCardSchemeTotals)

                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                        Dim oReportRec1 As New cReportTotalsRec

                                        oReportRec1.EcrNo = iThisEcr
                                        oReportRec1.ReportOffset = lCol1Offset
                                        oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                        oReportRec1.RepQuantity = 0
                                        oReportRec1.RepValue = 0
                                        oReportRec1.RepWeight = 0
                                        oReportRec1.SubReportOffset = 0
                                        oReportRec1.SubReportOffset2 = 0
                                        oReportRec1.JournalText = oEFTCardSchemeTotalsRec.BackOfficeReplyString()
                                        oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                        ' The offset advances once per row, so ReportOffset runs 1
                                        ' to n over the rows read.
                                        lCol1Offset += 1
                                        oEFTCardSchemeTotals.MoveNext()
                                    Loop
                                End If
                                oEFTCardSchemeTotals.Close()

                            Case eNumReports.TableSummary
                                If iIntervalFlag <> 1 Then Exit Select

                                Dim eTrackType As cTransaction.eTrackType
                                Dim lLastUsedClerk As Long = 0

                                eTrackType = cTransaction.eTrackType.eTable
                                ' Both lCol1Offset and lLastUsedClerk are reset here, so a second
                                ' TableSummary request in the same call numbers its rows from 1
                                ' again.
                                lCol1Offset = 1
                                lLastUsedClerk = 0

                                ' This is the first of three passes that share lCol1Offset, which
                                ' keeps offsets unique across them. Example: three matching tracks
                                ' here, two in the second pass and four cashed-off tables give
                                ' offsets 1 to 3 and 4 to 5 with SubReportOffset 1, then 6 to 9
                                ' with SubReportOffset 2.
                                If oTrack.FindTrack(False, -1, eTrackType, -1, -1, False, False, False, False) Then
                                    Do While oTrack.EOF = False

                                        ' The clerk checked against arrL1 is LockedToClerk when it
                                        ' is above zero, otherwise ClerkLastUsed. ClerkLastUsed 4
                                        ' with LockedToClerk 9 tests 9; with LockedToClerk 0 it
                                        ' tests 4.
                                        lLastUsedClerk = oTrack.LongValue("ClerkLastUsed")
                                        If oTrack.LongValue("LockedToClerk") > 0 Then lLastUsedClerk = oTrack.LongValue("LockedToClerk")

                                        If oTrack.OffsetMatch(arrL1, lLastUsedClerk) Then

                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                            Dim oReportRec1 As New cReportTotalsRec

                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = lCol1Offset
                                            oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                            oReportRec1.RepQuantity = 0
                                            oReportRec1.RepValue = 0
                                            oReportRec1.RepWeight = 0
                                            ' SubReportOffset 1 marks track rows, and the
                                            ' cashed-off table rows of the third pass carry 2, so
                                            ' the two kinds of row carry different sub-offsets
                                            ' within this report.
                                            oReportRec1.SubReportOffset = 1
                                            oReportRec1.SubReportOffset2 = 0
                                            ' ReplyString is given the ECR number, and the text it
                                            ' returns becomes JournalText.
                                            oReportRec1.JournalText = oTrack.ReplyString(iThisEcr)
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                            lCol1Offset += 1
                                        End If
                                        ' MoveNext runs for every row, matched or not, while
                                        ' lCol1Offset only advances for rows that were added, so
                                        ' offsets have no gaps.
                                        oTrack.MoveNext()
                                    Loop

                                End If
                                ' oTrack is closed before the second FindTrack because the same
                                ' object runs both queries.
                                oTrack.Close()

                                ' The same query as the first pass, except that the first argument
                                ' is True. The same clerk rule and arrL1 filter apply, and
                                ' numbering carries on from the first pass.
                                If oTrack.FindTrack(True, -1, eTrackType, -1, -1, False, False, False, False) Then
                                    Do While oTrack.EOF = False
                                        lLastUsedClerk = oTrack.LongValue("ClerkLastUsed")
                                        If oTrack.LongValue("LockedToClerk") > 0 Then lLastUsedClerk = oTrack.LongValue("LockedToClerk")

                                        If oTrack.OffsetMatch(arrL1, lLastUsedClerk) Then

                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                            Dim oReportRec1 As New cReportTotalsRec

                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = lCol1Offset
                                            oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                            oReportRec1.RepQuantity = 0
                                            oReportRec1.RepValue = 0
                                            oReportRec1.RepWeight = 0
                                            oReportRec1.SubReportOffset = 1
                                            oReportRec1.SubReportOffset2 = 0
                                            oReportRec1.JournalText = oTrack.ReplyString(iThisEcr)
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                            lCol1Offset += 1
                                        End If
                                        oTrack.MoveNext()
                                    Loop

                                End If
                                ' Closed again before the cashed-off tables pass, so oTrack is
                                ' free for any later request that uses it.
                                oTrack.Close()

                                Dim oCashOffTables As New cCashOffTables

                                Dim szFilter As String = String.Empty
                                Dim oCashOffTablesRec As New cCashOffTablesRec

                                oCashOffTables.OrderBy = "TableNo"

                                ' Third pass: cashed-off tables filtered through
                                ' FindByClerkCashedOff with arrL1. It continues the same offset
                                ' sequence and marks its rows with SubReportOffset 2.
                                If oCashOffTables.FindByClerkCashedOff(arrL1) Then
                                    Do While oCashOffTables.EOF = False
                                        oCashOffTablesRec.InitFromDataBase(oCashOffTables)

                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                        Dim oReportRec1 As New cReportTotalsRec

                                        oReportRec1.EcrNo = iThisEcr
                                        oReportRec1.ReportOffset = lCol1Offset
                                        oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                        oReportRec1.RepQuantity = 0
                                        oReportRec1.RepValue = 0
                                        oReportRec1.RepWeight = 0
                                        oReportRec1.SubReportOffset = 2
                                        oReportRec1.SubReportOffset2 = 0
                                        oReportRec1.JournalText = oCashOffTablesRec.BackOfficeReplyString()
                                        oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                        lCol1Offset += 1
                                        oCashOffTables.MoveNext()
                                    Loop
                                End If
                                ' The third pass uses its own cCashOffTables object, closed here
                                ' whether or not rows were found.
                                oCashOffTables.Close()


                            Case eNumReports.OpenTracks
                                If iIntervalFlag <> 1 Then Exit Select

                                Dim eTrackType As cTransaction.eTrackType
                                Dim lLastUsedClerk As Long = 0

                                'Get Any Tracks OPen Tables, Tabs or Seats
                                lCol1Offset = 1
                                lLastUsedClerk = 0
                                ' FindAllTracks(False, False, True) supplies the rows. The
                                ' LockedToClerk-over-ClerkLastUsed rule and the arrL1 filter match
                                ' TableSummary, but SubReportOffset stays 0 and there is no second
                                ' pass.
                                If oTrack.FindAllTracks(False, False, True) Then
                                    Do While oTrack.EOF = False

                                        lLastUsedClerk = oTrack.LongValue("ClerkLastUsed")
                                        If oTrack.LongValue("LockedToClerk") > 0 Then lLastUsedClerk = oTrack.LongValue("LockedToClerk")

                                        If oTrack.OffsetMatch(arrL1, lLastUsedClerk) Then

                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                            Dim oReportRec1 As New cReportTotalsRec

                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = lCol1Offset
                                            oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                            oReportRec1.RepQuantity = 0
                                            oReportRec1.RepValue = 0
                                            oReportRec1.RepWeight = 0
                                            oReportRec1.SubReportOffset = 0
                                            oReportRec1.SubReportOffset2 = 0
                                            ' The track's ReplyString for this ECR is carried as
                                            ' JournalText, with all totals zero.
                                            oReportRec1.JournalText = oTrack.ReplyString(iThisEcr)
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                            lCol1Offset += 1
                                        End If
                                        oTrack.MoveNext()
                                    Loop

                                End If
                                oTrack.Close()

                            Case eNumReports.Journal
                                If iIntervalFlag <> 1 Then Exit Select

                                Dim oJournal As System.IO.StreamReader = Nothing
                                ' szAppPath is joined without a separator, so "C:\App\" gives
                                ' "C:\App\Journal\". A path without the trailing backslash would
                                ' name a different folder.
                                Dim szJournalPath As String = szAppPath & "Journal\"
                                Dim tDestJournal As String = String.Empty

                                ' The folder is created if needed and then checked. If it still
                                ' does not exist, the branch adds nothing.
                                cUtilities.CreateFolder(szJournalPath)

                                If cUtilities.DirectoryExists(szJournalPath) Then

                                    ' The copy's name ends in the literal text ".{d}". Lines are
                                    ' read from this copy rather than from Journal.txt itself, and
                                    ' the copy is deleted once read.
                                    tDestJournal = szJournalPath & "Journal.{d}"

                                    szJournalPath &= "Journal.txt"

                                    ' If Journal.txt is missing or the copy does not appear,
                                    ' nothing is added and nothing is deleted.
                                    If cUtilities.FileExists(szJournalPath) Then
                                        cUtilities.CopyFile(szJournalPath, tDestJournal)

                                        If cUtilities.FileExists(tDestJournal) Then
                                            ' OpenFileStreamReader may return Nothing. In that
                                            ' case no lines are read, but the copy is still
                                            ' deleted below.
                                            oJournal = cUtilities.OpenFileStreamReader(tDestJournal)

                                            If oJournal IsNot Nothing Then
                                                Dim szJournalLine As String = String.Empty
                                                ' lCheckNoOffset counts only non-empty lines, so
                                                ' lines "A", "", "B" become offsets 1 and 2.
                                                Dim lCheckNoOffset As Long = 1

                                                ' szJournalLine starts as an empty string so the
                                                ' loop is entered. ReadLine returns Nothing at end
                                                ' of file, which fails the inner test and then ends
                                                ' the loop.
                                                Do While szJournalLine IsNot Nothing
                                                    szJournalLine = oJournal.ReadLine

                                                    If szJournalLine IsNot Nothing AndAlso szJournalLine.Length > 0 Then

                                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                                        Dim oReportRec1 As New cReportTotalsRec

                                                        oReportRec1.EcrNo = iThisEcr
                                                        oReportRec1.ReportOffset = lCheckNoOffset
                                                        oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                                        oReportRec1.RepQuantity = 0
                                                        oReportRec1.RepValue = 0
                                                        oReportRec1.RepWeight = 0
                                                        oReportRec1.SubReportOffset = 0
                                                        oReportRec1.SubReportOffset2 = 0
                                                        ' The whole journal line is carried unchanged as
                                                        ' JournalText, and all totals are zero.
                                                        oReportRec1.JournalText = szJournalLine
                                                        oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                                        lCheckNoOffset += 1
                                                    End If
                                                Loop

                                                ' The reader is closed before DeleteFile runs, so
                                                ' the copy is no longer held open when it is
                                                ' removed.
                                                cUtilities.CloseStreamReader(oJournal)
                                            End If

                                            cUtilities.DeleteFile(tDestJournal)
                                        End If
                                    End If

                                End If

                            Case eNumReports.IntervalDrinks
                                If iIntervalFlag <> 1 Then Exit Select

                                Dim oIntervalDrinks As System.IO.StreamReader = Nothing
                                Dim szIntervalDrinksPath As String = String.Empty
                                Dim tDestIntervalDrinks As String = String.Empty
                                Dim szFilesToSearchFor As String
                                Dim arrFiles() As String
                                Dim lResetOffset As Long = 1
                                Dim szFilesToSearchForMsg As String = String.Empty
                                Dim tFile As String
                                Dim arrResetB4() As String
                                Dim lRAM As Long

                                ' arrL1(0) is a string compared with 1, so Visual Basic converts
                                ' it to a number. "0" or "-1" searches for every
                                ' InterValDrinks_*.rpt file, while "2" searches for
                                ' InterValDrinks_2*.rpt, a prefix pattern that also matches a
                                ' suffix such as 20. A first level that is not a number throws
                                ' InvalidCastException.
                                If arrL1(0) < 1 Then
                                    szFilesToSearchFor = "InterValDrinks_*.rpt"
                                Else
                                    szFilesToSearchFor = "InterValDrinks_" & arrL1(0) & "*.rpt"
                                End If
                                'This will return the .rpt file to be used
                                arrFiles = cUtilities.GetFilesEx(szAppPath, szFilesToSearchFor)

                                ' GetFilesEx may return Nothing, in which case no file is read.
                                If arrFiles IsNot Nothing Then
                                    For Each tFile In arrFiles
                                        ' Each match is copied into szAppPath under its own base
                                        ' name with the extension ".{d}", read from there and then
                                        ' deleted. The .rpt file itself is left untouched.
                                        szIntervalDrinksPath = szAppPath & System.IO.Path.GetFileNameWithoutExtension(tFile) & ".{d}"
                                        'System.IO.Path.GetFileNameWithoutExtension(tFile)    ->  InterValDrinks_20
                                        'InterValDrinks_20                                    ->  {Array {InterValDrinks, 20}}
                                        'Need to set filename the same as the text file
                                        arrResetB4 = System.IO.Path.GetFileNameWithoutExtension(tFile).Split("_")

                                        ' The part after the underscore is converted to Long and
                                        ' stored as SubReportOffset on every record from this
                                        ' file. A suffix that is not a number throws
                                        ' InvalidCastException here.
                                        lRAM = arrResetB4(1)
                                        cUtilities.CopyFile(tFile, szIntervalDrinksPath)

                                        If cUtilities.FileExists(szIntervalDrinksPath) Then
                                            ' If the reader cannot be opened, the file contributes
                                            ' no lines, but its copy is still deleted.
                                            oIntervalDrinks = cUtilities.OpenFileStreamReader(szIntervalDrinksPath)

                                            If oIntervalDrinks IsNot Nothing Then
                                                Dim szIntervalDrinksLine As String = String.Empty


                                                'If RP is a Drinks From Reset - Items B4 should be flagged
                                                Do While szIntervalDrinksLine IsNot Nothing
                                                    szIntervalDrinksLine = oIntervalDrinks.ReadLine

                                                    ' Blank lines are skipped without using up an
                                                    ' offset.
                                                    If szIntervalDrinksLine IsNot Nothing AndAlso szIntervalDrinksLine.Length > 0 Then

                                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                                        Dim oReportRec1 As New cReportTotalsRec

                                                        oReportRec1.EcrNo = iThisEcr
                                                        ' Records carry the whole line as JournalText; only
                                                        ' their offsets are derived from it.
                                                        oReportRec1.ReportOffset = lResetOffset
                                                        oReportRec1.ReportType = CInt(oEpos.ReportNo)
                                                        oReportRec1.RepQuantity = 0
                                                        oReportRec1.RepValue = 0
                                                        oReportRec1.RepWeight = 0

                                                        ' Each line is split on ChrW(31), reusing arrFields.
                                                        ' The request's own fields were all read before the
                                                        ' Select, so overwriting the array here does not
                                                        ' affect them.
                                                        arrFields = szIntervalDrinksLine.Split(ChrW(31))
                                                        Try
                                                            ' The sixth field becomes SubReportOffset2. A line
                                                            ' with fewer than six fields, or a sixth field that
                                                            ' is not a number, raises an exception that the
                                                            ' Catch turns into 0.
                                                            oReportRec1.SubReportOffset2 = arrFields(5)
                                                        Catch ex As Exception
                                                            oReportRec1.SubReportOffset2 = 0
                                                        End Try

                                                        oReportRec1.SubReportOffset = lRAM
                                                        oReportRec1.JournalText = szIntervalDrinksLine
                                                        oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                                        ' lResetOffset is not reset between files, so a file
                                                        ' of three lines gets offsets 1 to 3 and the next
                                                        ' file starts at 4. Offsets therefore stay unique
                                                        ' across all files in this request.
                                                        lResetOffset += 1
                                                    End If
                                                Loop

                                                cUtilities.CloseStreamReader(oIntervalDrinks)
                                            End If

                                            ' Only the temporary copy is deleted; the source .rpt
                                            ' file remains for later requests.
                                            cUtilities.DeleteFile(szIntervalDrinksPath)

                                        End If
                                    Next
                                End If

                            Case eNumReports.KVStatCounters
                                ' Reads every PluBylevel row with no query filter. ReportOffset is
                                ' taken as the PLU and SubReportOffset as the modifier, and
                                ' filtering happens row by row below.
                                If FindSales(eNumReports.PluBylevel, -1, -1, -1) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then

                                            Dim lPlu As Long = Me.LongValue("ReportOffset")
                                            Dim lModifier As Long = Me.LongValue("SubReportOffset")

                                            ' The PLU must match arrL1 and the modifier arrL2;
                                            ' oTrack only lends its OffsetMatch here. And
                                            ' evaluates both calls even when the first one fails.
                                            If oTrack.OffsetMatch(arrL1, lPlu) And oTrack.OffsetMatch(arrL2, lModifier) Then
                                                ' A PLU that FindCache cannot find is dropped, as is
                                                ' one whose m_bAddToKVStats flag is off.
                                                Dim oPluRec As cPluRec = oPlu.FindCache(lPlu)

                                                If oPluRec IsNot Nothing Then
                                                    If oPluRec.m_bAddToKVStats Then
                                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                        Dim oReportRec1 As New cReportTotalsRec
                                                        oReportRec1.EcrNo = iThisEcr
                                                        oReportRec1.ReportOffset = Me.LongValue("ReportOffset")
                                                        oReportRec1.ReportType = cReportTotals.eNumReports.KVStatCounters
                                                        oReportRec1.RepQuantity = Me.DoubleValue(szRepQtyField)
                                                        oReportRec1.RepValue = Me.DoubleValue(szRepValField)
                                                        oReportRec1.RepWeight = Me.DoubleValue(szRepWeightField)
                                                        oReportRec1.SubReportOffset = Me.LongValue("SubReportOffset")
                                                        oReportRec1.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                                        ' Kept rows are stamped KVStatCounters, with totals
                                                        ' and all three offsets copied from the source row.
                                                        oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                                    End If
                                                End If
                                            End If
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                            Case eNumReports.ClerkMediaReconciliation
                                ' The three level lists go straight to FindSalesMultiOffsets over
                                ' ClerkByMedia rows, so filtering happens in the query. Each row
                                ' with a non-zero quantity or value is copied with its type
                                ' changed to ClerkMediaReconciliation.
                                If FindSalesMultiOffsets(eNumReports.ClerkByMedia, arrL1, arrL2, arrL3) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then

                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                            Dim oReportRec1 As New cReportTotalsRec
                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = Me.LongValue("ReportOffset")
                                            oReportRec1.ReportType = cReportTotals.eNumReports.ClerkMediaReconciliation
                                            oReportRec1.RepQuantity = Me.DoubleValue(szRepQtyField)
                                            oReportRec1.RepValue = Me.DoubleValue(szRepValField)
                                            oReportRec1.RepWeight = Me.DoubleValue(szRepWeightField)
                                            oReportRec1.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oReportRec1.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                            Case eNumReports.MajorGroupByTaxCodeGross
                                ' Rows are pooled in this hashtable under string keys before any
                                ' record is added, so each group and offset pair yields one
                                ' record.
                                Dim oMajorGroupHash As New System.Collections.Hashtable
                                Dim oEposTotals As cTotals
                                Dim oSalesGroups As New cSalesGroups
                                Dim oSalGroupRec As cSalesGroupRec
                                Dim lMajorGroup As Long
                                Dim szHashKey As String
                                Dim lPlu As Long
                                Dim lMajGrp As Long
                                Dim oKey As System.Collections.IDictionaryEnumerator
                                Dim oEntry As System.Collections.DictionaryEntry
                                Dim oPluRec As cPluRec

                                ' IgnoreCache is set on the local sales-group lookup and on the
                                ' shared oPlu, which keeps that setting for later requests in the
                                ' same call.
                                oSalesGroups.IgnoreCache = True
                                oPlu.IgnoreCache = True

                                ' Reads every MajorGroupByTaxCodeGross row with no level filter
                                ' and no zero test. SubReportOffset holds the PLU, and
                                ' ReportOffset is carried into the pooling key.
                                If FindSales(eNumReports.MajorGroupByTaxCodeGross, -1, -1, -1) Then
                                    Do While Me.EOF = False

                                        lPlu = LongValue("SubReportOffset")
                                        lBusDate = LongValue("ReportOffset")

                                        lMajGrp = 0

                                        ' The chain runs PLU to sales group to major group. A
                                        ' missing PLU or sales group leaves the major group at 0,
                                        ' so those rows are pooled under group 0.
                                        oPluRec = oPlu.FindCache(lPlu)
                                        If oPluRec IsNot Nothing Then
                                            oSalGroupRec = oSalesGroups.FindCache(oPluRec.m_iSalesGroup)
                                            If oSalGroupRec IsNot Nothing Then
                                                lMajGrp = oSalGroupRec.m_iMajorGroup
                                            End If
                                        End If

                                        ' Rows are pooled per major group and ReportOffset pair.
                                        ' Major group 5 with ReportOffset 3 gives key "5:3", and
                                        ' two such rows with quantities 2 and 4 end as one entry
                                        ' with quantity 6.
                                        szHashKey = lMajGrp & ":" & lBusDate
                                        If oMajorGroupHash.ContainsKey(szHashKey) Then
                                            oEposTotals = oMajorGroupHash.Item(szHashKey)
                                        Else
                                            oEposTotals = New cTotals
                                            ' The new cTotals is stored before anything is added
                                            ' to it; because the hashtable holds the object
                                            ' itself, the additions below update the stored entry.
                                            oMajorGroupHash.Add(szHashKey, oEposTotals)
                                        End If

                                        oEposTotals.dQty += DoubleValue(szRepQtyField)
                                        ' The column summed into dValue here is the weight column,
                                        ' and that sum is what becomes RepValue below, with
                                        ' RepWeight written as 0.
                                        oEposTotals.dValue += DoubleValue(szRepWeightField)

                                        Me.MoveNext()
                                    Loop
                                End If
                                ' Me is closed before the pooled entries are emitted, since the
                                ' emitting loop reads only the hashtable.
                                Me.Close()

                                oKey = oMajorGroupHash.GetEnumerator

                                ' Hashtable enumeration order is not defined, so the order in
                                ' which these records reach AddRec does not follow group or offset
                                ' order.
                                Do While oKey.MoveNext
                                    oEntry = CType(oKey.Current, System.Collections.DictionaryEntry)
                                    oEposTotals = oEntry.Value
                                    ' The key is split back on ":" to recover the major group and
                                    ' ReportOffset. These become the record's ReportOffset and
                                    ' SubReportOffset.
                                    Dim arrKey() As String = oEntry.Key.ToString.Split(":")
                                    lMajGrp = arrKey(0)
                                    lBusDate = arrKey(1)

                                    ' The arrL1 filter is tested on the major group only after
                                    ' pooling, so groups it excludes are still summed but never
                                    ' added.
                                    If OffsetMatch(arrL1, lMajGrp) Then
                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                        Dim oMajorGroupRec As New cReportTotalsRec
                                        oMajorGroupRec.EcrNo = iThisEcr
                                        oMajorGroupRec.ReportOffset = lMajGrp
                                        oMajorGroupRec.SubReportOffset = lBusDate
                                        oMajorGroupRec.ReportType = eNumReports.MajorGroupByTaxCodeGross
                                        oMajorGroupRec.RepQuantity = oEposTotals.dQty
                                        oMajorGroupRec.RepValue = oEposTotals.dValue
                                        oMajorGroupRec.RepWeight = 0
                                        oThisSumRec.AddRec(oEpos, oMajorGroupRec, CInt(lEndOfBatch))
                                    End If

                                Loop

                                oMajorGroupHash.Clear()
                                oMajorGroupHash = Nothing

                            Case eNumReports.MajorGroupByTaxCodeNet
                                Dim oMajorGroupHash As New System.Collections.Hashtable
                                Dim oEposTotals As cTotals
                                Dim oSalesGroups As New cSalesGroups
                                Dim oTaxRates As New cTaxRates
                                Dim oTaxRatesRec As cTaxRatesRec
                                Dim oSalGroupRec As cSalesGroupRec
                                Dim lMajorGroup As Long
                                Dim szHashKey As String
                                Dim lPlu As Long
                                Dim lMajGrp As Long
                                Dim oKey As System.Collections.IDictionaryEnumerator
                                Dim oEntry As System.Collections.DictionaryEntry
                                Dim oPluRec As cPluRec
                                Dim dGross As Double
                                Dim dNet As Double

                                oSalesGroups.IgnoreCache = True
                                oPlu.IgnoreCache = True

                                ' Reads the same MajorGroupByTaxCodeGross rows as the gross branch
                                ' and pools them the same way, but stores net amounts.
                                If FindSales(eNumReports.MajorGroupByTaxCodeGross, -1, -1, -1) Then
                                    Do While Me.EOF = False

                                        lPlu = LongValue("SubReportOffset")
                                        lBusDate = LongValue("ReportOffset")

                                        lMajGrp = 0

                                        oPluRec = oPlu.FindCache(lPlu)
                                        ' The tax rate record is looked up by the row's
                                        ' ReportOffset value, held in lBusDate. When none is
                                        ' found, the value column is used without rounding.
                                        oTaxRatesRec = oTaxRates.FindCache(lBusDate)

                                        If oPluRec IsNot Nothing Then
                                            oSalGroupRec = oSalesGroups.FindCache(oPluRec.m_iSalesGroup)
                                            If oSalGroupRec IsNot Nothing Then
                                                lMajGrp = oSalGroupRec.m_iMajorGroup
                                            End If
                                        End If

                                        szHashKey = lMajGrp & ":" & lBusDate


                                        If oMajorGroupHash.ContainsKey(szHashKey) Then
                                            oEposTotals = oMajorGroupHash.Item(szHashKey)
                                        Else
                                            oEposTotals = New cTotals
                                            oMajorGroupHash.Add(szHashKey, oEposTotals)
                                        End If

                                        dGross = Me.DoubleValue(szRepWeightField)
                                        dNet = Me.DoubleValue(szRepValField)

                                        If oTaxRatesRec IsNot Nothing Then
                                            ' RoundTaxValue rounds the value column using the
                                            ' rate's m_eRoundMethod before it is taken away from
                                            ' the weight column.
                                            dNet = cTaxGroupsDetail.cTaxGroupsDetailRec.RoundTaxValue(dNet, oTaxRatesRec.m_eRoundMethod)
                                        End If

                                        ' Net is the weight column minus the rounded value column.
                                        ' Weight 12.00 with a value of 2.004 that RoundTaxValue
                                        ' returns as 2.00 gives 10.00 added to the entry.
                                        dNet = dGross - dNet

                                        oEposTotals.dQty += DoubleValue(szRepQtyField)
                                        ' Quantity is pooled exactly as in the gross branch; only
                                        ' dValue differs.
                                        oEposTotals.dValue += dNet

                                        Me.MoveNext()
                                    Loop
                                End If
                                Me.Close()

                                oKey = oMajorGroupHash.GetEnumerator

                                Do While oKey.MoveNext
                                    oEntry = CType(oKey.Current, System.Collections.DictionaryEntry)
                                    oEposTotals = oEntry.Value
                                    Dim arrKey() As String = oEntry.Key.ToString.Split(":")
                                    lMajGrp = arrKey(0)
                                    lBusDate = arrKey(1)

                                    If OffsetMatch(arrL1, lMajGrp) Then
                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                        Dim oMajorGroupRec As New cReportTotalsRec
                                        oMajorGroupRec.EcrNo = iThisEcr
                                        oMajorGroupRec.ReportOffset = lMajGrp
                                        oMajorGroupRec.SubReportOffset = lBusDate
                                        oMajorGroupRec.ReportType = eNumReports.MajorGroupByTaxCodeNet
                                        oMajorGroupRec.RepQuantity = oEposTotals.dQty
                                        oMajorGroupRec.RepValue = oEposTotals.dValue
                                        oMajorGroupRec.RepWeight = 0
                                        oThisSumRec.AddRec(oEpos, oMajorGroupRec, CInt(lEndOfBatch))
                                    End If

                                Loop

                                oMajorGroupHash.Clear()
                                oMajorGroupHash = Nothing

                            Case eNumReports.PluAfterDiscount
                                Dim oHash As System.Collections.Hashtable
                                Dim oEposTotals As cTotals
                                Dim oKey As System.Collections.IDictionaryEnumerator
                                Dim oEntry As System.Collections.DictionaryEntry
                                Dim dDiscAmt As Double
                                Dim oReportRec As cReportTotalsRec
                                Dim lPlu As Long

                                ' Discount totals are kept per PLU in oHash, with boxed Long keys.
                                ' Lookups below also use Long variables, since a boxed Integer of
                                ' the same number would not match.
                                oHash = New System.Collections.Hashtable

                                ' First pass: every DiscountByPlu row is summed into oHash by PLU,
                                ' with no zero test or level filter.
                                If FindSales(eNumReports.DiscountByPlu, -1, -1, -1) Then
                                    While Me.EOF = False
                                        lPlu = LongValue("ReportOffset")
                                        If oHash.ContainsKey(lPlu) Then
                                            oEposTotals = oHash.Item(lPlu)
                                        Else
                                            oEposTotals = New cTotals
                                            oHash.Add(lPlu, oEposTotals)
                                        End If
                                        oEposTotals.dQty += DoubleValue(szRepQtyField)
                                        oEposTotals.dValue += DoubleValue(szRepValField)
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                                ' Second pass: ConsolidatedPlu rows with a non-zero quantity or
                                ' value whose PLU matches arrL1 become PluAfterDiscount records.
                                If FindSales(eNumReports.ConsolidatedPlu, -1, -1, -1) Then
                                    While Me.EOF = False
                                        Dim bAllowed As Boolean = False
                                        If DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0 Then
                                            lPlu = LongValue("ReportOffset")

                                            If OffsetMatch(arrL1, lPlu) Then bAllowed = True
                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oPluAfterDiscount As New cReportTotalsRec
                                                oPluAfterDiscount.EcrNo = iThisEcr
                                                oPluAfterDiscount.ReportOffset = lPlu
                                                oPluAfterDiscount.ReportType = cReportTotals.eNumReports.PluAfterDiscount
                                                oPluAfterDiscount.RepQuantity = DoubleValue(szRepQtyField)
                                                oPluAfterDiscount.RepValue = DoubleValue(szRepValField)
                                                oPluAfterDiscount.RepWeight = DoubleValue(szRepWeightField)
                                                ' The PLU's pooled discount value is added to the
                                                ' sales value, and the entry is removed so it cannot
                                                ' be emitted again. Value 10.00 with a discount
                                                ' entry of -1.50 gives 8.50. The discount quantity
                                                ' is not added to RepQuantity.
                                                If oHash.ContainsKey(lPlu) Then
                                                    oEposTotals = oHash.Item(lPlu)
                                                    oPluAfterDiscount.RepValue += oEposTotals.dValue
                                                    oHash.Remove(lPlu)
                                                End If
                                                oThisSumRec.AddRec(oEpos, oPluAfterDiscount, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    End While

                                End If

                                Me.Close()

                                ' Third pass: entries still in oHash belong to PLUs that had no
                                ' matching non-zero ConsolidatedPlu row. They are emitted on their
                                ' own with the discount quantity and value, again only if the PLU
                                ' matches arrL1.
                                oKey = oHash.GetEnumerator

                                Do While oKey.MoveNext
                                    oEntry = CType(oKey.Current, System.Collections.DictionaryEntry)
                                    oEposTotals = oEntry.Value
                                    If OffsetMatch(arrL1, CLng(oEntry.Key)) Then
                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                        Dim oPluAfterDiscount As New cReportTotalsRec
                                        oPluAfterDiscount.EcrNo = iThisEcr
                                        oPluAfterDiscount.ReportOffset = CLng(oEntry.Key)
                                        oPluAfterDiscount.ReportType = cReportTotals.eNumReports.PluAfterDiscount
                                        oPluAfterDiscount.RepQuantity = oEposTotals.dQty
                                        oPluAfterDiscount.RepValue = oEposTotals.dValue
                                        oPluAfterDiscount.RepWeight = 0
                                        ' Leftover discount records carry weight 0 and no
                                        ' sub-offsets.
                                        oThisSumRec.AddRec(oEpos, oPluAfterDiscount, CInt(lEndOfBatch))
                                    End If
                                Loop

                                ' The hashtable is local to this branch, so each request builds
                                ' its own pools from scratch.
                                oHash.Clear()
                                oHash = Nothing

                            Case eNumReports.PrimaryGroupAfterDiscount
                                Dim oHash As New System.Collections.Hashtable
                                Dim oSalesGroups As New cSalesGroups
                                Dim oEposTotals As cTotals
                                Dim oPluRec As cPluRec
                                Dim lPlu As Long
                                Dim bAllowed As Boolean
                                Dim lSalesGroup As Long
                                Dim lMajorGroup As Long
                                Dim lPrimGroup As Long
                                Dim oKey As System.Collections.IDictionaryEnumerator
                                Dim oEntry As System.Collections.DictionaryEntry
                                Dim oPluOffsetRec As cReportTotalsRec

                                Dim oSalGroupRec As cSalesGroupRec
                                Dim oMajGroup As New cMajorGroups
                                Dim oMajGroupRec As cMajorGroupRec

                                ' First pass pools DiscountByPlu rows by primary group, reached
                                ' through PLU, sales group and major group. Any link that is not
                                ' found falls back to 0, and the chain continues from that 0.
                                If FindSales(eNumReports.DiscountByPlu, -1, -1, -1) Then
                                    While Me.EOF = False

                                        lPlu = LongValue("ReportOffset")
                                        oPluRec = oPlu.FindCache(lPlu)

                                        If oPluRec IsNot Nothing Then
                                            lSalesGroup = oPluRec.m_iSalesGroup
                                        Else
                                            lSalesGroup = 0
                                        End If
                                        ' Sales groups are read through the shared oSalGroup
                                        ' lookup, the one that has IgnoreCache set for TCP
                                        ' sessions.
                                        oSalGroupRec = oSalGroup.FindCache(CInt(lSalesGroup))

                                        If oSalGroupRec IsNot Nothing Then
                                            lMajorGroup = oSalGroupRec.m_iMajorGroup
                                        Else
                                            lMajorGroup = 0
                                        End If

                                        ' The major group record supplies m_lPrimaryGroup; when it
                                        ' is missing, the amount is pooled under primary group 0.
                                        oMajGroupRec = oMajGroup.FindCache(CInt(lMajorGroup))

                                        If oMajGroupRec IsNot Nothing Then
                                            lPrimGroup = oMajGroupRec.m_lPrimaryGroup
                                        Else
                                            lPrimGroup = 0
                                        End If

                                        ' Keys are the Long primary group, matching the Long
                                        ' lookups in the later passes.
                                        If oHash.ContainsKey(lPrimGroup) Then
                                            oEposTotals = oHash.Item(lPrimGroup)
                                        Else
                                            oEposTotals = New cTotals
                                            oHash.Add(lPrimGroup, oEposTotals)
                                        End If

                                        oEposTotals.dQty += DoubleValue(szRepQtyField)
                                        oEposTotals.dValue += DoubleValue(szRepValField)

                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                                ' Second pass over PluByPrimaryGroup: rows with a non-zero
                                ' quantity or value whose primary group matches arrL1 are emitted
                                ' with that group's pooled discount value added, and the entry is
                                ' removed. This is the same merge as PluAfterDiscount.
                                If FindSales(eNumReports.PluByPrimaryGroup, -1, -1, -1) Then
                                    Do While Me.EOF = False
                                        bAllowed = False
                                        If (DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0) Then
                                            lPrimGroup = LongValue("ReportOffset")

                                            If OffsetMatch(arrL1, lPrimGroup) Then
                                                bAllowed = True
                                            End If

                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                oPluOffsetRec = New cReportTotalsRec
                                                oPluOffsetRec.EcrNo = iThisEcr
                                                oPluOffsetRec.ReportOffset = lPrimGroup
                                                oPluOffsetRec.ReportType = eNumReports.PrimaryGroupAfterDiscount
                                                oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                                oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                                oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                                If oHash.ContainsKey(lPrimGroup) Then
                                                    oEposTotals = oHash.Item(lPrimGroup)
                                                    oPluOffsetRec.RepValue += oEposTotals.dValue
                                                    oHash.Remove(lPrimGroup)
                                                End If
                                                oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    Loop


                                End If
                                Me.Close()

                                oKey = oHash.GetEnumerator

                                ' Third pass: primary groups that had discounts but no emitted
                                ' PluByPrimaryGroup row are added from their pooled discount
                                ' totals alone, subject to arrL1.
                                Do While oKey.MoveNext
                                    oEntry = CType(oKey.Current, System.Collections.DictionaryEntry)
                                    oEposTotals = oEntry.Value
                                    If OffsetMatch(arrL1, CLng(oEntry.Key)) Then
                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                        oPluOffsetRec = New cReportTotalsRec
                                        oPluOffsetRec.EcrNo = iThisEcr
                                        oPluOffsetRec.ReportOffset = CLng(oEntry.Key)
                                        oPluOffsetRec.ReportType = eNumReports.PrimaryGroupAfterDiscount
                                        oPluOffsetRec.RepQuantity = oEposTotals.dQty
                                        oPluOffsetRec.RepValue = oEposTotals.dValue
                                        oPluOffsetRec.RepWeight = 0
                                        oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                    End If
                                Loop

                                oHash.Clear()
                                oHash = Nothing

                            Case eNumReports.MajorGroupAfterDiscount
                                Dim oHash As New System.Collections.Hashtable
                                Dim oSalesGroups As New cSalesGroups
                                Dim oEposTotals As cTotals
                                Dim oPluRec As cPluRec
                                Dim lPlu As Long
                                Dim bAllowed As Boolean
                                Dim lSalesGroup As Long
                                Dim lMajorGroup As Long
                                Dim oKey As System.Collections.IDictionaryEnumerator
                                Dim oEntry As System.Collections.DictionaryEntry
                                Dim oPluOffsetRec As cReportTotalsRec
                                Dim oSalGroupRec As cSalesGroupRec

                                ' Same three passes as PrimaryGroupAfterDiscount, one level
                                ' shorter: discounts pool by major group through PLU and sales
                                ' group, then merge into MajorGroups rows.
                                If FindSales(eNumReports.DiscountByPlu, -1, -1, -1) Then
                                    While Me.EOF = False

                                        lPlu = LongValue("ReportOffset")
                                        oPluRec = oPlu.FindCache(lPlu)

                                        If oPluRec IsNot Nothing Then
                                            lSalesGroup = oPluRec.m_iSalesGroup
                                        Else
                                            lSalesGroup = 0
                                        End If
                                        oSalGroupRec = oSalGroup.FindCache(CInt(lSalesGroup))

                                        If oSalGroupRec IsNot Nothing Then
                                            lMajorGroup = oSalGroupRec.m_iMajorGroup
                                        Else
                                            lMajorGroup = 0
                                        End If

                                        ' A PLU with no record pools under sales group 0, and so
                                        ' under whatever major group sales group 0 maps to, or 0
                                        ' if it has none.
                                        If oHash.ContainsKey(lMajorGroup) Then
                                            oEposTotals = oHash.Item(lMajorGroup)
                                        Else
                                            oEposTotals = New cTotals
                                            oHash.Add(lMajorGroup, oEposTotals)
                                        End If

                                        oEposTotals.dQty += DoubleValue(szRepQtyField)
                                        oEposTotals.dValue += DoubleValue(szRepValField)

                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                                If FindSales(eNumReports.MajorGroups, -1, -1, -1) Then
                                    Do While Me.EOF = False
                                        bAllowed = False
                                        If (DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0) Then
                                            lMajorGroup = LongValue("ReportOffset")

                                            If OffsetMatch(arrL1, lMajorGroup) Then
                                                bAllowed = True
                                            End If

                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                oPluOffsetRec = New cReportTotalsRec
                                                oPluOffsetRec.EcrNo = iThisEcr
                                                oPluOffsetRec.ReportOffset = lMajorGroup
                                                oPluOffsetRec.ReportType = eNumReports.MajorGroupAfterDiscount
                                                oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                                oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                                oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                                ' Matching MajorGroups rows take the pooled discount
                                                ' value onto RepValue, and the entry is removed so
                                                ' the leftover pass skips it.
                                                If oHash.ContainsKey(lMajorGroup) Then
                                                    oEposTotals = oHash.Item(lMajorGroup)
                                                    oPluOffsetRec.RepValue += oEposTotals.dValue
                                                    oHash.Remove(lMajorGroup)
                                                End If
                                                oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    Loop


                                End If
                                Me.Close()

                                ' Remaining major group entries are emitted from discount totals
                                ' alone, with weight 0.
                                oKey = oHash.GetEnumerator

                                Do While oKey.MoveNext
                                    oEntry = CType(oKey.Current, System.Collections.DictionaryEntry)
                                    oEposTotals = oEntry.Value
                                    If OffsetMatch(arrL1, CLng(oEntry.Key)) Then
                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                        oPluOffsetRec = New cReportTotalsRec
                                        oPluOffsetRec.EcrNo = iThisEcr
                                        oPluOffsetRec.ReportOffset = CLng(oEntry.Key)
                                        oPluOffsetRec.ReportType = eNumReports.MajorGroupAfterDiscount
                                        oPluOffsetRec.RepQuantity = oEposTotals.dQty
                                        oPluOffsetRec.RepValue = oEposTotals.dValue
                                        oPluOffsetRec.RepWeight = 0
                                        oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                    End If
                                Loop

                                oHash.Clear()
                                oHash = Nothing

                            Case eNumReports.SalesGroupAfterDiscount
                                Dim oHash As New System.Collections.Hashtable
                                Dim oEposTotals As cTotals
                                Dim oPluRec As cPluRec
                                Dim lPlu As Long
                                Dim bAllowed As Boolean
                                Dim lSalesGroup As Long
                                Dim oKey As System.Collections.IDictionaryEnumerator
                                Dim oEntry As System.Collections.DictionaryEntry
                                Dim oPluOffsetRec As cReportTotalsRec

                                ' Same three passes again, pooled by the PLU's sales group alone
                                ' and merged into SalesGroups rows. A PLU that is not found pools
                                ' under sales group 0.
                                If FindSales(eNumReports.DiscountByPlu, -1, -1, -1) Then
                                    While Me.EOF = False

                                        lPlu = LongValue("ReportOffset")
                                        oPluRec = oPlu.FindCache(lPlu)

                                        If oPluRec IsNot Nothing Then
                                            lSalesGroup = oPluRec.m_iSalesGroup
                                        Else
                                            lSalesGroup = 0
                                        End If

                                        If oHash.ContainsKey(lSalesGroup) Then
                                            oEposTotals = oHash.Item(lSalesGroup)
                                        Else
                                            oEposTotals = New cTotals
                                            oHash.Add(lSalesGroup, oEposTotals)
                                        End If

                                        oEposTotals.dQty += DoubleValue(szRepQtyField)
                                        oEposTotals.dValue += DoubleValue(szRepValField)

                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                                If FindSales(eNumReports.SalesGroups, -1, -1, -1) Then
                                    Do While Me.EOF = False
                                        bAllowed = False
                                        If (DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0) Then
                                            lSalesGroup = LongValue("ReportOffset")

                                            If OffsetMatch(arrL1, lSalesGroup) Then
                                                bAllowed = True
                                            End If

                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                oPluOffsetRec = New cReportTotalsRec
                                                oPluOffsetRec.EcrNo = iThisEcr
                                                oPluOffsetRec.ReportOffset = lSalesGroup
                                                oPluOffsetRec.ReportType = eNumReports.SalesGroupAfterDiscount
                                                oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                                oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                                oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                                ' A sales group's pooled discount value is added
                                                ' once, to the first matching SalesGroups row,
                                                ' because the entry is removed immediately
                                                ' afterwards.
                                                If oHash.ContainsKey(lSalesGroup) Then
                                                    oEposTotals = oHash.Item(lSalesGroup)
                                                    oPluOffsetRec.RepValue += oEposTotals.dValue
                                                    oHash.Remove(lSalesGroup)
                                                End If
                                                oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    Loop


                                End If
                                Me.Close()

                                ' Sales groups left in the hash are emitted from discount totals
                                ' alone.
                                oKey = oHash.GetEnumerator

                                Do While oKey.MoveNext
                                    oEntry = CType(oKey.Current, System.Collections.DictionaryEntry)
                                    oEposTotals = oEntry.Value
                                    If OffsetMatch(arrL1, CLng(oEntry.Key)) Then
                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                        oPluOffsetRec = New cReportTotalsRec
                                        oPluOffsetRec.EcrNo = iThisEcr
                                        oPluOffsetRec.ReportOffset = CLng(oEntry.Key)
                                        oPluOffsetRec.ReportType = eNumReports.SalesGroupAfterDiscount
                                        oPluOffsetRec.RepQuantity = oEposTotals.dQty
                                        oPluOffsetRec.RepValue = oEposTotals.dValue
                                        oPluOffsetRec.RepWeight = 0
                                        oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                    End If
                                Loop

                                oHash.Clear()
                                oHash = Nothing

                            Case eNumReports.PluByGroup
                                ' Each ConsolidatedPlu row with a non-zero quantity or value is
                                ' kept when its PLU's sales group matches arrL1. The record is
                                ' keyed by sales group, with the PLU moved to SubReportOffset, so
                                ' PLU 1203 in group 4 gives ReportOffset 4 and SubReportOffset
                                ' 1203.
                                If FindSales(eNumReports.ConsolidatedPlu, -1, -1, -1) Then
                                    While Me.EOF = False
                                        Dim bAllowed As Boolean = False
                                        If (DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0) Then
                                            Dim lPlu As Long = LongValue("ReportOffset")

                                            ' A PLU that is not found maps to sales group 0, so it
                                            ' is kept only if arrL1 matches 0.
                                            Dim oPluRec As cPluRec = oPlu.FindCache(lPlu)

                                            Dim lSalesGroup As Long
                                            If oPluRec IsNot Nothing Then
                                                lSalesGroup = oPluRec.m_iSalesGroup
                                            Else
                                                lSalesGroup = 0
                                            End If

                                            ' The filter tests the sales group, not the PLU, so
                                            ' arrL1 here lists sales groups.
                                            If OffsetMatch(arrL1, lSalesGroup) Then
                                                bAllowed = True
                                            End If

                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oPluOffsetRec As New cReportTotalsRec
                                                oPluOffsetRec.EcrNo = iThisEcr
                                                oPluOffsetRec.ReportOffset = lSalesGroup
                                                oPluOffsetRec.ReportType = eNumReports.PluByGroup
                                                oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                                oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                                oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                                oPluOffsetRec.SubReportOffset = Me.LongValue("ReportOffset")
                                                oPluOffsetRec.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                                oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    End While


                                End If
                                Me.Close()

                            Case eNumReports.PrimaryGroup
                                ' PluByPrimaryGroup rows with a non-zero quantity or value whose
                                ' ReportOffset matches arrL1 are copied with the type changed.
                                ' SubReportOffset is set to that same ReportOffset value rather
                                ' than copied from the row.
                                If FindSales(eNumReports.PluByPrimaryGroup, -1, -1, -1) Then
                                    While Me.EOF = False
                                        Dim bAllowed As Boolean = False
                                        If (DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0) Then
                                            Dim lPrimaryGroup As Long = LongValue("ReportOffset")

                                            If OffsetMatch(arrL1, lPrimaryGroup) Then
                                                bAllowed = True
                                            End If

                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oPrimaryGroupRec As New cReportTotalsRec
                                                oPrimaryGroupRec.EcrNo = iThisEcr
                                                oPrimaryGroupRec.ReportOffset = lPrimaryGroup
                                                oPrimaryGroupRec.ReportType = eNumReports.PrimaryGroup
                                                oPrimaryGroupRec.RepQuantity = Me.Fields(szRepQtyField)
                                                oPrimaryGroupRec.RepValue = Me.Fields(szRepValField)
                                                oPrimaryGroupRec.RepWeight = Me.Fields(szRepWeightField)
                                                oPrimaryGroupRec.SubReportOffset = Me.LongValue("ReportOffset")
                                                oPrimaryGroupRec.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                                oThisSumRec.AddRec(oEpos, oPrimaryGroupRec, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    End While


                                End If
                                Me.Close()

                            Case eNumReports.PluByMajorGroup
                                ' arrL1(0) is converted to Long here, so a first level that is not
                                ' a number, such as an empty field, throws InvalidCastException
                                ' before any row is read.
                                Dim lMajorGroup As Long = arrL1(0)

                                ' Works like PluByGroup one level up: PLU to sales group to major
                                ' group, filtered by arrL1 on the major group. The record carries
                                ' the major group as ReportOffset and the PLU as SubReportOffset.
                                If FindSales(eNumReports.ConsolidatedPlu, -1, -1, -1) Then
                                    While Me.EOF = False
                                        Dim bAllowed As Boolean = False
                                        If (DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0) Then
                                            Dim lPlu As Long = LongValue("ReportOffset")

                                            Dim oPluRec As cPluRec = oPlu.FindCache(lPlu)

                                            Dim lSalesGroup As Long
                                            If oPluRec IsNot Nothing Then
                                                lSalesGroup = oPluRec.m_iSalesGroup
                                            Else
                                                lSalesGroup = 0
                                            End If

                                            ' A missing PLU or sales group record makes the major
                                            ' group 0 for this row.
                                            Dim oSalGroupRec As cSalesGroupRec = oSalGroup.FindCache(lSalesGroup)

                                            Dim lMasgerGroup As Long
                                            If oSalGroupRec IsNot Nothing Then
                                                lMasgerGroup = oSalGroupRec.m_iMajorGroup
                                            Else
                                                lMasgerGroup = 0
                                            End If

                                            If OffsetMatch(arrL1, lMasgerGroup) Then
                                                bAllowed = True
                                            End If

                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oPluOffsetRec As New cReportTotalsRec
                                                oPluOffsetRec.EcrNo = iThisEcr
                                                oPluOffsetRec.ReportOffset = lMasgerGroup
                                                oPluOffsetRec.ReportType = eNumReports.PluByMajorGroup
                                                oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                                oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                                oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                                oPluOffsetRec.SubReportOffset = Me.LongValue("ReportOffset")
                                                oPluOffsetRec.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                                oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    End While


                                End If
                                Me.Close()

                            Case eNumReports.PluWeightByLevel
                                ' Filtering happens in FindSalesMultiOffsets. Rows are kept only
                                ' when the weight column is non-zero, whatever their quantity and
                                ' value.
                                If FindSalesMultiOffsets(eNumReports.PluBylevel, arrL1, arrL2, arrL3) Then
                                    While Me.EOF = False
                                        If Me.Fields(szRepWeightField) <> 0 Then
                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                            Dim oPluOffsetRec As New cReportTotalsRec
                                            oPluOffsetRec.EcrNo = iThisEcr
                                            oPluOffsetRec.ReportOffset = Me.LongValue("ReportOffset")
                                            oPluOffsetRec.ReportType = eNumReports.PluWeightByLevel
                                            oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                            oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                            oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                            oPluOffsetRec.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oPluOffsetRec.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                        End If

                                        Me.MoveNext()
                                    End While


                                End If
                                Me.Close()

                            Case eNumReports.PluStock
                                If FindSalesMultiOffsets(eNumReports.ConsolidatedPlu, arrL1, arrL2, arrL3) Then
                                    While Me.EOF = False
                                        ' Keeps ConsolidatedPlu rows whose stock quantity or value
                                        ' is non-zero, with filtering done in the query.
                                        If Me.Fields(szRepStockQuantity) <> 0 Or Me.Fields(szRepValField) <> 0 Then
                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                            Dim oPluOffsetRec As New cReportTotalsRec
                                            oPluOffsetRec.EcrNo = iThisEcr
                                            oPluOffsetRec.ReportOffset = Me.LongValue("ReportOffset")
                                            oPluOffsetRec.ReportType = eNumReports.PluStock
                                            ' RepQuantity is taken from the stock quantity column,
                                            ' so the sales quantity of the interval is not sent
                                            ' for this report.
                                            oPluOffsetRec.RepQuantity = Me.Fields(szRepStockQuantity)
                                            oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                            oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                            oPluOffsetRec.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oPluOffsetRec.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                        End If

                                        Me.MoveNext()
                                    End While


                                End If
                                Me.Close()

                            Case eNumReports.MajorGroupBySeatingArea
                                ' The same Long conversion of arrL1(0) as in PluByMajorGroup, with
                                ' the same exception for a non-numeric first level.
                                Dim lMajorGroup As Long = arrL1(0)

                                ' Uses the same mapping as PluByMajorGroup but over
                                ' PluBySeatingArea rows.
                                If FindSales(eNumReports.PluBySeatingArea, -1, -1, -1) Then
                                    While Me.EOF = False
                                        Dim bAllowed As Boolean = False
                                        If (DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0) Then
                                            Dim lPlu As Long = LongValue("ReportOffset")

                                            Dim oPluRec As cPluRec = oPlu.FindCache(lPlu)

                                            Dim lSalesGroup As Long
                                            If oPluRec IsNot Nothing Then
                                                lSalesGroup = oPluRec.m_iSalesGroup
                                            Else
                                                lSalesGroup = 0
                                            End If

                                            Dim oSalGroupRec As cSalesGroupRec = oSalGroup.FindCache(lSalesGroup)

                                            Dim lMasgerGroup As Long
                                            If oSalGroupRec IsNot Nothing Then
                                                lMasgerGroup = oSalGroupRec.m_iMajorGroup
                                            Else
                                                lMasgerGroup = 0
                                            End If

                                            If OffsetMatch(arrL1, lMasgerGroup) Then
                                                bAllowed = True
                                            End If

                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oPluOffsetRec As New cReportTotalsRec
                                                oPluOffsetRec.EcrNo = iThisEcr
                                                oPluOffsetRec.ReportOffset = lMasgerGroup
                                                oPluOffsetRec.ReportType = eNumReports.MajorGroupBySeatingArea
                                                oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                                oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                                oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                                ' SubReportOffset and SubReportOffset2 are copied
                                                ' from the source row instead of being replaced by
                                                ' the PLU, so the source's sub-keys survive under
                                                ' the major group.
                                                oPluOffsetRec.SubReportOffset = Me.LongValue("SubReportOffset")
                                                oPluOffsetRec.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                                oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    End While


                                End If
                                Me.Close()

                            Case eNumReports.SalesGroupBySeatingArea
                                ' arrL1(0) is converted to Long here as well, so a non-numeric
                                ' first level throws before the query runs.
                                Dim lMajorGroup As Long = arrL1(0)

                                ' PluBySeatingArea rows are filtered by the PLU's sales group
                                ' against arrL1 and keyed by that sales group, with the source
                                ' sub-offsets copied.
                                If FindSales(eNumReports.PluBySeatingArea, -1, -1, -1) Then
                                    While Me.EOF = False
                                        Dim bAllowed As Boolean = False
                                        If (DoubleValue(szRepQtyField) <> 0 Or DoubleValue(szRepValField) <> 0) Then
                                            Dim lPlu As Long = LongValue("ReportOffset")

                                            Dim oPluRec As cPluRec = oPlu.FindCache(lPlu)

                                            Dim lSalesGroup As Long
                                            If oPluRec IsNot Nothing Then
                                                lSalesGroup = oPluRec.m_iSalesGroup
                                            Else
                                                lSalesGroup = 0
                                            End If

                                            If OffsetMatch(arrL1, lSalesGroup) Then
                                                bAllowed = True
                                            End If

                                            If bAllowed Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oPluOffsetRec As New cReportTotalsRec
                                                oPluOffsetRec.EcrNo = iThisEcr
                                                oPluOffsetRec.ReportOffset = lSalesGroup
                                                oPluOffsetRec.ReportType = eNumReports.SalesGroupBySeatingArea
                                                oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                                oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                                oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                                oPluOffsetRec.SubReportOffset = Me.LongValue("SubReportOffset")
                                                oPluOffsetRec.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                                oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                            End If
                                        End If

                                        Me.MoveNext()
                                    End While


                                End If
                                Me.Close()

                            Case eNumReports.AveragePluWeightPrice
                                ' Same query and non-zero weight test as PluWeightByLevel; only
                                ' ReportType differs. The raw quantity, value and weight are sent,
                                ' and nothing here divides them.
                                If FindSalesMultiOffsets(eNumReports.PluBylevel, arrL1, arrL2, arrL3) Then
                                    While Me.EOF = False
                                        If Me.Fields(szRepWeightField) <> 0 Then
                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                            Dim oPluOffsetRec As New cReportTotalsRec
                                            oPluOffsetRec.EcrNo = iThisEcr
                                            oPluOffsetRec.ReportOffset = Me.LongValue("ReportOffset")
                                            oPluOffsetRec.ReportType = eNumReports.AveragePluWeightPrice
                                            oPluOffsetRec.RepQuantity = Me.Fields(szRepQtyField)
                                            oPluOffsetRec.RepValue = Me.Fields(szRepValField)
                                            oPluOffsetRec.RepWeight = Me.Fields(szRepWeightField)
                                            oPluOffsetRec.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oPluOffsetRec.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oPluOffsetRec, CInt(lEndOfBatch))
                                        End If

                                        Me.MoveNext()
                                    End While


                                End If
                                Me.Close()

                            Case eNumReports.ClerkByAdjustment
                                ' Reads every ClerkAdjustmentsByReason row. ReportOffset is tested
                                ' against arrL1 and SubReportOffset against arrL2, and a row must
                                ' match both.
                                If FindSales(eNumReports.ClerkAdjustmentsByReason, -1, -1, -1) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then

                                            Dim lClerk As Long = Me.LongValue("ReportOffset")
                                            Dim lAdjustmentReason As Long = Me.LongValue("SubReportOffset")

                                            Dim bRecOK As Boolean = True

                                            ' bRecOK starts True and either failed match clears
                                            ' it, which makes the two filters an AND.
                                            If OffsetMatch(arrL1, lClerk) = False Then bRecOK = False
                                            If OffsetMatch(arrL2, lAdjustmentReason) = False Then bRecOK = False

                                            If bRecOK Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oReportRec1 As New cReportTotalsRec
                                                oReportRec1.EcrNo = iThisEcr
                                                oReportRec1.ReportOffset = lClerk
                                                oReportRec1.ReportType = eNumReports.ClerkByAdjustment
                                                oReportRec1.RepQuantity = Me.Fields(szRepQtyField)
                                                oReportRec1.RepValue = Me.Fields(szRepValField)
                                                oReportRec1.RepWeight = Me.Fields(szRepWeightField)
                                                oReportRec1.SubReportOffset = lAdjustmentReason
                                                oReportRec1.SubReportOffset2 = 0
                                                oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                            End If
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()


                            Case eNumReports.ClerkByMajorGroup
                                ' Reads every ClerkByPLU row and regroups it by the PLU's major
                                ' group.
                                If FindSales(eNumReports.ClerkByPLU, -1, -1, -1) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then

                                            Dim lClerk As Long = Me.LongValue("ReportOffset")
                                            Dim lPlu As Long = Me.LongValue("SubReportOffset")
                                            Dim oPluRec As cPluRec
                                            Dim oSalesGroupRec As cSalesGroupRec
                                            Dim lSalesGroup As Long
                                            Dim lMasterGroup As Long
                                            Dim bRecOK As Boolean = False

                                            ' The PLU in SubReportOffset is mapped to its major
                                            ' group through its sales group, with 0 for any link
                                            ' that is not found.
                                            oPluRec = oPlu.FindCache(lPlu)
                                            If oPluRec IsNot Nothing Then
                                                lSalesGroup = oPluRec.m_iSalesGroup
                                            Else
                                                lSalesGroup = 0
                                            End If

                                            oSalesGroupRec = oSalGroup.FindCache(lSalesGroup)
                                            If oSalesGroupRec IsNot Nothing Then
                                                lMasterGroup = oSalesGroupRec.m_iMajorGroup
                                            Else
                                                lMasterGroup = 0
                                            End If

                                            bRecOK = True

                                            If OffsetMatch(arrL1, lClerk) = False Then bRecOK = False
                                            ' ReportOffset must match arrL1 and the derived major
                                            ' group must match arrL2.
                                            If OffsetMatch(arrL2, lMasterGroup) = False Then bRecOK = False

                                            If bRecOK Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oReportRec1 As New cReportTotalsRec
                                                oReportRec1.EcrNo = iThisEcr
                                                oReportRec1.ReportOffset = lClerk
                                                oReportRec1.ReportType = oEpos.ReportNo
                                                oReportRec1.RepQuantity = Me.Fields(szRepQtyField)
                                                oReportRec1.RepValue = Me.Fields(szRepValField)
                                                oReportRec1.RepWeight = Me.Fields(szRepWeightField)
                                                ' The major group replaces the PLU as
                                                ' SubReportOffset, so several PLUs of one group
                                                ' under one clerk produce separate records with the
                                                ' same offsets.
                                                oReportRec1.SubReportOffset = lMasterGroup
                                                oReportRec1.SubReportOffset2 = 0
                                                oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                            End If
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                            Case eNumReports.ClerkBySalesGroup
                                ' Same as ClerkByMajorGroup but stops at the sales group, which
                                ' must match arrL2 and becomes SubReportOffset.
                                If FindSales(eNumReports.ClerkByPLU, -1, -1, -1) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then

                                            Dim lClerk As Long = Me.LongValue("ReportOffset")
                                            Dim lPlu As Long = Me.LongValue("SubReportOffset")
                                            Dim oPluRec As cPluRec
                                            Dim lSalesGroup As Long
                                            Dim bRecOK As Boolean = False

                                            oPluRec = oPlu.FindCache(lPlu)
                                            If oPluRec IsNot Nothing Then
                                                lSalesGroup = oPluRec.m_iSalesGroup
                                            Else
                                                lSalesGroup = 0
                                            End If

                                            bRecOK = True

                                            If OffsetMatch(arrL1, lClerk) = False Then bRecOK = False
                                            If OffsetMatch(arrL2, lSalesGroup) = False Then bRecOK = False

                                            If bRecOK Then
                                                If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary
                                                Dim oReportRec1 As New cReportTotalsRec
                                                oReportRec1.EcrNo = iThisEcr
                                                oReportRec1.ReportOffset = lClerk
                                                oReportRec1.ReportType = oEpos.ReportNo
                                                oReportRec1.RepQuantity = Me.Fields(szRepQtyField)
                                                oReportRec1.RepValue = Me.Fields(szRepValField)
                                                oReportRec1.RepWeight = Me.Fields(szRepWeightField)
                                                oReportRec1.SubReportOffset = lSalesGroup
                                                oReportRec1.SubReportOffset2 = 0
                                                oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                            End If
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()


                                'CashDecTotals
                                'Get all the cash Dec details
                            Case eNumReports.CashDecTotals
                                Dim lMediaType As Long


                                ' First pass: ConsolidatedMedia rows with a non-zero quantity or
                                ' value, filtered in the query, become CashDecTotals records keyed
                                ' by media.
                                If FindSalesMultiOffsets(eNumReports.ConsolidatedMedia, arrL1, arrL2, arrL3) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then

                                            lMediaType = Me.LongValue("ReportOffset")


                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                            Dim oReportRec1 As New cReportTotalsRec
                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = lMediaType
                                            oReportRec1.ReportType = eNumReports.CashDecTotals
                                            oReportRec1.RepQuantity = Me.Fields(szRepQtyField)
                                            ' RepValue starts at 0 and the media value is kept in
                                            ' CashDecMediaTotal, leaving RepValue free for the
                                            ' second pass to fill.
                                            oReportRec1.RepValue = 0
                                            oReportRec1.RepWeight = 0
                                            oReportRec1.SubReportOffset = 0
                                            oReportRec1.SubReportOffset2 = 0
                                            oReportRec1.CashDecMediaTotal = Me.Fields(szRepValField)
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))

                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()

                                ' Second pass over the CashDecTotals rows themselves, with no zero
                                ' test.
                                If FindSalesMultiOffsets(oEpos.ReportNo, arrL1, arrL2, arrL3) Then
                                    Dim oCashDecRec As cReportTotalsRec

                                    While Me.EOF = False


                                        If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                        ' GetRec looks for a record already in the summary with
                                        ' type CashDecTotals, this batch value, and the row's
                                        ' three offsets.
                                        oCashDecRec = oThisSumRec.GetRec(cReportTotals.eNumReports.CashDecTotals, CInt(lEndOfBatch), Me.LongValue("ReportOffset"), Me.LongValue("SubReportOffset"), Me.LongValue("SubReportOffset2"))

                                        If oCashDecRec Is Nothing Then
                                            oCashDecRec = New cReportTotalsRec
                                            oCashDecRec.EcrNo = iThisEcr
                                            oCashDecRec.ReportOffset = Me.LongValue("ReportOffset")
                                            ' A row with no matching record from the first pass is
                                            ' added with ReportType taken from the row and both
                                            ' sub-offsets 0.
                                            oCashDecRec.ReportType = CType(Me.IntValue("ReportType"), eNumReports)
                                            oCashDecRec.RepQuantity = Me.Fields(szRepQtyField)
                                            oCashDecRec.RepValue = Me.Fields(szRepValField)
                                            oCashDecRec.RepWeight = Me.Fields(szRepWeightField)
                                            oCashDecRec.SubReportOffset = 0
                                            oCashDecRec.SubReportOffset2 = 0
                                            oThisSumRec.AddRec(oEpos, oCashDecRec, CInt(lEndOfBatch))
                                        Else
                                            ' A row that finds a record overwrites that record's
                                            ' RepValue and RepWeight and keeps its quantity. Media
                                            ' 1 with a consolidated value of 250.00 and a
                                            ' CashDecTotals row value of 240.00 ends as one record
                                            ' with CashDecMediaTotal 250.00 and RepValue 240.00.
                                            oCashDecRec.RepValue = Me.Fields(szRepValField)
                                            oCashDecRec.RepWeight = Me.Fields(szRepWeightField)
                                        End If

                                        Me.MoveNext()
                                    End While

                                End If
                                Me.Close()

                            Case Else
                                Dim lOffset As Long


                                ' Default path: the report's own rows, filtered by
                                ' FindSalesMultiOffsets on the three level lists, are copied when
                                ' their quantity or value is non-zero.
                                If FindSalesMultiOffsets(oEpos.ReportNo, arrL1, arrL2, arrL3) Then
                                    While Me.EOF = False
                                        If (Me.DoubleValue(szRepQtyField) = 0 And Me.DoubleValue(szRepValField) = 0) = False Then
                                            If oThisSumRec Is Nothing Then oThisSumRec = New cReportSummary

                                            Dim oReportRec1 As New cReportTotalsRec
                                            oReportRec1.EcrNo = iThisEcr
                                            oReportRec1.ReportOffset = Me.LongValue("ReportOffset")
                                            ' ReportType comes from the row rather than from the
                                            ' definition.
                                            oReportRec1.ReportType = CType(Me.IntValue("ReportType"), eNumReports)

                                            If oCol1List IsNot Nothing Then
                                                lOffset = oReportRec1.ReportOffset
                                                Dim szOffset As String = New String(lOffset.ToString)
                                                If oCol1List.Contains(szOffset) Then
                                                    oReportRec1.CashDecMediaTotal = oCol1List.Item(szOffset)
                                                End If
                                            End If
                                            oReportRec1.RepQuantity = Me.DoubleValue(szRepQtyField)
                                            oReportRec1.RepValue = Me.DoubleValue(szRepValField)
                                            oReportRec1.RepWeight = Me.DoubleValue(szRepWeightField)
                                            ' Both sub-offsets are copied unchanged, so the record
                                            ' keeps the same three keys as its source row.
                                            oReportRec1.SubReportOffset = Me.LongValue("SubReportOffset")
                                            oReportRec1.SubReportOffset2 = Me.LongValue("SubReportOffset2")
                                            oThisSumRec.AddRec(oEpos, oReportRec1, CInt(lEndOfBatch))
                                        End If
                                        Me.MoveNext()
                                    End While
                                End If
                                Me.Close()
                        End Select
                    End If
                End If

            Next
        End If

        ' Counters are only looked up for a positive batch number from the last accepted request.
        ' Otherwise all counters and the last Z date are 0.
        If iBatchNo > 0 Then
            'Get The XZ Counts
            Dim oBatchCounters As New cBatchReportCounters
            ' FindCounters is given the batch number and interval from the last accepted request,
            ' and returns Nothing when there is no stored record.
            Dim oCountersRec As cBatchReportCountersRec.cCounterRec

            'Set Counts from the Batch Reports Table
            oCountersRec = oBatchCounters.FindCounters(iBatchNo, iIntervalFlag)

            If oCountersRec IsNot Nothing Then
                ' The stored counts are incremented by one, so a stored Z count of 41 is sent as
                ' 42. CInt throws OverflowException if the sum leaves the Integer range.
                oThisSumRec.XCount = CInt(oCountersRec.m_lXCount + 1)
                oThisSumRec.ZCount = CInt(oCountersRec.m_lZCount + 1)
                ' The last Z reset date is split into separate day, month and year fields.
                oThisSumRec.LastZDay = oCountersRec.m_dtLastZReset.Day
                oThisSumRec.LastZMonth = oCountersRec.m_dtLastZReset.Month
                oThisSumRec.LastZYear = oCountersRec.m_dtLastZReset.Year
            Else
                ' With no counter record, both counts start at 1 and the date fields are 0.
                oThisSumRec.XCount = 1
                oThisSumRec.ZCount = 1
                oThisSumRec.LastZDay = 0
                oThisSumRec.LastZMonth = 0
                oThisSumRec.LastZYear = 0
            End If

            ' Closed only on this path; the zero path below never opens counters.
            oBatchCounters.Close()

        Else
            oThisSumRec.XCount = 0
            oThisSumRec.ZCount = 0
            oThisSumRec.LastZDay = 0
            oThisSumRec.LastZMonth = 0
            oThisSumRec.LastZYear = 0
        End If

        ' Both flags carry the values from the last accepted request, or False if no request was
        ' accepted.
        oThisSumRec.ZReport = bZReport

        oThisSumRec.ZReportClearAllReports = bClearAllReports

        ' The summary returned is the one created at the start, holding every record added across
        ' all requests.
        Return oThisSumRec

    End Function

End Class
