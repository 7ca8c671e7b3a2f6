' Builds an on-screen or printable batch report on a ReportView, and loads a saved summary back
' from a file. ProduceReport writes an optional heading, then folds summary totals into custom
' totalizer reports. It then hands each detail row of the batch report to MakeReport and ends with
' an X/Z footer block that is also kept in m_arrFooterLines. The nested journal classes copy rows
' and column geometry into plain arrays. cOffsetSorter groups totals records by up to three offset
' levels.
Imports System.Data.SqlClient
Imports CustomControl
Imports System.IO

Partial Public Class cReportSummary

#Region "Variables"

    ''' <summary>
    ''' Summary records keyed as "ReportType:ReportSeq", the same key ProduceReport builds from a
    ''' detail row when it collects custom totals.
    ''' </summary>
    Private m_CollTypes As New cCollection

    ''' <summary>
    ''' NonSerialized keeps this list out of serialized data, so a deserialized instance can hold
    ''' Nothing here.
    ''' </summary>
    <NonSerialized()>
    Private m_arrCounters As New ArrayList()
    ''' <summary>
    ''' Footer text lines from the last ProduceReport call, in the order they were printed.
    ''' ProduceReport recreates the list when it is Nothing, which can be the case after
    ''' deserialization.
    ''' </summary>
    <NonSerialized()>
    Private m_arrFooterLines As New ArrayList()

    ''' <summary>
    ''' Column widths in pixels used when laying out report lines. These starting values are
    ''' replaced by measured widths on every ProduceReport call.
    ''' </summary>
    Private STD_DES_WIDTH As Integer = 140
    Private STD_QTY_WIDTH As Integer = 40
    Private STD_VAL_WIDTH As Integer = 50

#End Region

#Region "Methods"

    ''' <summary>
    ''' Does nothing when objReportView is Nothing. Otherwise runs three passes in a fixed order.
    ''' The heading is written first. Custom totalizers are filled before MakeReport reads them. The
    ''' footer is written last, so it always follows the report body.
    ''' </summary>
    Public Sub ProduceReport(ByVal objClerkRec As cClerkRec, ByVal objEcrRec As cECRRec, ByVal objBatchReportHeadRec As cBatchReportsHeadRec, ByRef objReportView As ReportView, ByVal bShowOnScreen As Boolean, _
        ByVal objTARecords As Collection, ByVal eTimeZone As cReportTotals.cTimeBandArray.eBandIntervals, ByVal arrSelectedTills As ArrayList, ByVal objThisEcrRec As cECRRec, ByVal bFromTCPSession As Boolean)

        If objReportView IsNot Nothing Then

            Dim szFontName As String = cGlobalOptions.GetOption.m_ReportFontName
            Dim iFontSize As Integer = 8

            ' The font is replaced only when its name differs, so a view already using the report
            ' font keeps its current font object.
            If objReportView.Font.Name <> szFontName Then
                objReportView.Font = cFonts.GetFont(szFontName, iFontSize, System.Drawing.FontStyle.Regular)
            End If

            objReportView.ShowScrollKeys = True
            objReportView.ReportVisible = bShowOnScreen

            ' The bitmap exists only to get a Graphics for measuring text. Its size is clamped to
            ' at least 100x100 so a collapsed view still yields a valid bitmap.
            Dim iWidth As Integer = objReportView.ViewWidth
            Dim iHeight As Integer = objReportView.Height

            If iWidth < 100 Then
                iWidth = 100
            End If

            If iHeight < 100 Then
                iHeight = 100
            End If

            Dim objBitmap As New System.Drawing.Bitmap(iWidth, iHeight)
            Dim objGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(objBitmap)
            Dim objFont As System.Drawing.Font = cFonts.GetFont(szFontName, iFontSize, System.Drawing.FontStyle.Regular)
            Dim objSize As System.Drawing.SizeF = objGraphics.MeasureString("99999", objFont)

            ' Quantity and value widths are the measured widths of five and eight digits in the
            ' report font. The description takes what is left. For example, a ViewWidth of 300
            ' with quantity 30 and value 48 leaves 300-30-48-3 = 219. The unclamped ViewWidth is
            ' used here, not iWidth.
            STD_QTY_WIDTH = CInt(objSize.Width)
            objSize = objGraphics.MeasureString("99999999", objFont)
            STD_VAL_WIDTH = CInt(objSize.Width)
            STD_DES_WIDTH = objReportView.ViewWidth - STD_QTY_WIDTH - STD_VAL_WIDTH - 3

            ' These drawing objects were created here only to measure the digit strings, so they
            ' are disposed as soon as the widths are stored.
            objFont.Dispose()
            objGraphics.Dispose()
            objBitmap.Dispose()

            Dim arrText(0) As String
            Dim bHeaderLines As Boolean = False
            Dim bReportFound As Boolean
            Dim objDet As cBatchReportsDet
            Dim objTotals As cReportTotals
            Dim objDetRec As cBatchReportsDetRec
            Dim szKey As String
            Dim objDetScan As cBatchReportsDet
            Dim objScanRec As cBatchReportsDetRec
            Dim objReport As cReportTotals.cReports
            Dim objCustomReport As cReportTotals.cReports
            Dim arrFooter() As String
            Dim szType As String
            Dim szCount As String
            Dim szEcr As String
            Dim szClerk As String
            Dim szLocation As String

            ' The heading is written only when the view has no heading lines yet, so calling again
            ' on the same view does not repeat it.
            If objBatchReportHeadRec IsNot Nothing AndAlso objReportView.HeadingLines = 0 Then

                objReportView.ColInfo(1, New ReportViewCol(-1, objReportView.ViewWidth, System.Drawing.StringAlignment.Near, iFontSize, szFontName))
                objReportView.AddHeading(objBatchReportHeadRec.Description, szFontName)
                Dim dtNow As DateTime = DateTime.Now

                If objBatchReportHeadRec.m_bShowDateOnHeader Then
                    objReportView.ColInfo(1, New ReportViewCol(-1, objReportView.ViewWidth, System.Drawing.StringAlignment.Center, iFontSize, szFontName))
                    arrText(0) = "Report Run On " & cUtilities.FormatDateString(dtNow, True, "/") & " " & dtNow.Hour.ToString.PadLeft(2, "0"c) & ":" & dtNow.Minute.ToString.PadLeft(2, "0"c) & ":" & dtNow.Second.ToString.PadLeft(2, "0"c)
                    objReportView.AddLine(arrText, String.Empty, 8, System.Drawing.FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.Text, False)
                    bHeaderLines = True
                End If

                Dim tsDiff As TimeSpan
                Dim dtLastZ As DateTime
                Dim dtToday As DateTime
                Dim lDays As Long = 0

                ' An invalid stored last-Z date makes the DateTime constructor throw. The 1900
                ' fallback then means the day count stays 0 and no "days since" line appears.
                Try
                    dtLastZ = New DateTime(LastZYear, LastZMonth, LastZDay, 0, 0, 0)
                Catch ex As Exception
                    dtLastZ = New DateTime(1900, 1, 1)
                End Try

                ' Both dates are at midnight, so TotalDays is a whole number. For example, a last
                ' Z three days ago gives 3 and "3 Days Since Last Z Reset", while 1 gives the
                ' singular "Day". A zero or negative count prints nothing.
                dtToday = New DateTime(dtNow.Year, dtNow.Month, dtNow.Day, 0, 0, 0)

                If dtLastZ.Year > 1900 Then
                    tsDiff = dtToday - dtLastZ
                    lDays = CLng(tsDiff.TotalDays)
                End If

                If lDays > 0 Then
                    objReportView.ColInfo(1, New ReportViewCol(-1, objReportView.ViewWidth, System.Drawing.StringAlignment.Center, iFontSize, szFontName))

                    If lDays > 1 Then
                        arrText(0) = CStr(lDays) & " Days Since Last Z Reset"
                    Else
                        arrText(0) = CStr(lDays) & " Day Since Last Z Reset"
                    End If

                    objReportView.AddLine(arrText, String.Empty, 8, System.Drawing.FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.Text, False)
                    bHeaderLines = True
                End If

                ' The separator line is drawn only if at least one of the date lines was printed
                ' above it.
                If bHeaderLines Then
                    objReportView.AddLine(Nothing, ReportViewLine.enumPrinterLineTypes.HorizontalLine)
                End If

            End If

            bReportFound = False
            objDet = New cBatchReportsDet
            objTotals = New cReportTotals
            objDetScan = New cBatchReportsDet
            objReport = Nothing
            objCustomReport = Nothing

            ' First pass: for each detail row whose report type is a custom totalizer, every
            ' detail row of the same batch report is scanned again. This finds the rows that feed
            ' that totalizer.
            If objBatchReportHeadRec IsNot Nothing AndAlso objDetScan.Find("ReportNo=" & CStr(objBatchReportHeadRec.m_lReportNo) & " ORDER BY ReportSeq", False) Then

                Do While Not objDetScan.EOF

                    objScanRec = New cBatchReportsDetRec
                    objScanRec.InitFromDatabase(objDetScan)

                    ' Looks up the totals report for this row's type. Rows with no report, or
                    ' whose report is not a custom totalizer, are skipped.
                    objReport = objTotals(objScanRec.m_eReportType)

                    If objReport IsNot Nothing AndAlso objReport.CustomTotalizer Then

                        ' objDet is reopened for every matching scan row and closed after its
                        ' inner loop. This leaves it free for the second pass below.
                        If objDet.Find("ReportNo=" & CStr(objBatchReportHeadRec.m_lReportNo) & " ORDER BY ReportSeq", False) Then

                            Do While Not objDet.EOF

                                objDetRec = New cBatchReportsDetRec
                                objDetRec.InitFromDatabase(objDet)

                                If objDetRec.m_lCustomTotalizer > 0 Then

                                    objCustomReport = Nothing

                                    ' Only totalizer numbers 1 to 5 map to a custom report. Any
                                    ' other positive number leaves objCustomReport as Nothing, and
                                    ' the row is ignored.
                                    Select Case objDetRec.m_lCustomTotalizer
                                        Case 1
                                            objCustomReport = objTotals(cReportTotals.eNumReports.CustomTotal1)
                                        Case 2
                                            objCustomReport = objTotals(cReportTotals.eNumReports.CustomTotal2)
                                        Case 3
                                            objCustomReport = objTotals(cReportTotals.eNumReports.CustomTotal3)
                                        Case 4
                                            objCustomReport = objTotals(cReportTotals.eNumReports.CustomTotal4)
                                        Case 5
                                            objCustomReport = objTotals(cReportTotals.eNumReports.CustomTotal5)
                                    End Select

                                    ' A row contributes only when its totalizer is the report
                                    ' currently being scanned. This stops a row from feeding a
                                    ' different custom total.
                                    If objCustomReport IsNot Nothing AndAlso objCustomReport.ReportNo = objReport.ReportNo Then

                                        ' The key comes from the raw database columns and matches
                                        ' the key format of m_CollTypes. Rows with no collected
                                        ' summary add nothing.
                                        szKey = objDet.LongValue("ReportType").ToString & ":" & objDet.LongValue("ReportSeq").ToString

                                        If m_CollTypes.Contains(szKey) Then

                                            Dim objSummaryRec As cReportSummaryRec = CType(m_CollTypes.Item(szKey), cReportSummaryRec)
                                            Dim objLineRec As cReportTotalsRec
                                            Dim objSumRec As New cReportTotalsRec

                                            ' The summed record has all offsets at 0, so all of
                                            ' this row's summary lines collapse into one total of
                                            ' value, quantity and weight.
                                            objSumRec.ReportOffset = 0
                                            objSumRec.SubReportOffset = 0
                                            objSumRec.SubReportOffset2 = 0
                                            objSumRec.ReportType = objReport.ReportNo

                                            For Each objLineRec In objSummaryRec.ReportLines.Items
                                                objSumRec.RepValue = objSumRec.RepValue + objLineRec.RepValue
                                                objSumRec.RepQuantity = objSumRec.RepQuantity + objLineRec.RepQuantity
                                                objSumRec.RepWeight = objSumRec.RepWeight + objLineRec.RepWeight
                                            Next

                                            ' eNone adds nothing. The other operators add or
                                            ' subtract quantity and value together, or value only,
                                            ' or quantity only. The sequence passed is that of the
                                            ' scanned totalizer row, not of the contributing row.
                                            Select Case objDetRec.m_eCustomOperator
                                                Case cBatchReportsDetRec.eCustomOperator.eNone
                                                Case cBatchReportsDetRec.eCustomOperator.eADD_QtyVal
                                                    AddRec(objCustomReport, objSumRec, CInt(objScanRec.m_lReportSeq))
                                                Case cBatchReportsDetRec.eCustomOperator.eSUBTRACT_QtyVal
                                                    SubtractRec(objCustomReport, objSumRec, CInt(objScanRec.m_lReportSeq))
                                                Case cBatchReportsDetRec.eCustomOperator.eADD_Val
                                                    AddsubtractValueRec(objCustomReport, objSumRec, CInt(objScanRec.m_lReportSeq), objDetRec.m_eCustomOperator)
                                                Case cBatchReportsDetRec.eCustomOperator.eSUBTRACT_Val
                                                    AddsubtractValueRec(objCustomReport, objSumRec, CInt(objScanRec.m_lReportSeq), objDetRec.m_eCustomOperator)
                                                Case cBatchReportsDetRec.eCustomOperator.eADD_Qty
                                                    AddsubtractValueRec(objCustomReport, objSumRec, CInt(objScanRec.m_lReportSeq), objDetRec.m_eCustomOperator)
                                                Case cBatchReportsDetRec.eCustomOperator.eSUBTRACT_Qty
                                                    AddsubtractValueRec(objCustomReport, objSumRec, CInt(objScanRec.m_lReportSeq), objDetRec.m_eCustomOperator)
                                            End Select

                                        End If
                                    End If
                                End If

                                objDet.MoveNext()
                            Loop
                        End If

                        objDet.Close()
                    End If

                    objDetScan.MoveNext()
                Loop
            End If

            objDetScan.Close()

            ' Second pass: each detail row of the batch report is handed to MakeReport in
            ' ReportSeq order. bFirst and bReportFound travel with every call.
            If objBatchReportHeadRec IsNot Nothing AndAlso objDet.Find("ReportNo = " & CStr(objBatchReportHeadRec.m_lReportNo) & " ORDER BY ReportSeq", False) Then

                Dim bFirst As Boolean = True
                ' A single record object is reloaded from each row rather than created anew for
                ' each row.
                Dim objBatchDetRec As New cBatchReportsDetRec

                Do While Not objDet.EOF
                    objBatchDetRec.InitFromDatabase(objDet)
                    MakeReport(objReportView, objTARecords, objBatchDetRec, szFontName, iFontSize, bFirst, objEcrRec, bReportFound, eTimeZone, arrSelectedTills, objThisEcrRec, bFromTCPSession)
                    objDet.MoveNext()
                Loop
            End If

            objDet.Close()

            ' When bReportFound is still False after the detail pass, the till description is
            ' printed in bold red, followed by a separator.
            If Not bReportFound Then
                Dim arrEcr(0) As String
                arrEcr(0) = objEcrRec.FormattedDescription
                objReportView.ColInfo(1, New ReportViewCol(-1, 200, System.Drawing.StringAlignment.Near, iFontSize, szFontName))
                objReportView.AddLine(arrEcr, szFontName, 10, System.Drawing.FontStyle.Bold, System.Drawing.Color.Red, ReportViewLine.enumPrinterLineTypes.Text, False)
                objReportView.AddLine(Nothing, ReportViewLine.enumPrinterLineTypes.HorizontalLine)
            End If

            ' The footer uses one centred column that spans the full description, quantity and
            ' value width.
            objReportView.ClearCols()
            objReportView.ColInfo(1, New ReportViewCol(-1, STD_QTY_WIDTH + STD_DES_WIDTH + STD_VAL_WIDTH, System.Drawing.StringAlignment.Center, 10, szFontName))

            ReDim arrFooter(0)

            ' The footer list is emptied on every call, so it always mirrors only the footer just
            ' printed.
            If m_arrFooterLines Is Nothing Then
                m_arrFooterLines = New ArrayList
            Else
                m_arrFooterLines.Clear()
            End If

            If ZReport Then
                szType = "Z"
                szCount = CStr(m_ZCount)
            Else
                szType = "X"
                szCount = CStr(m_XCount)
            End If

            ' A count of 0 prints "Consolidated". Otherwise the count is zero-padded to six
            ' digits. For example, a Z count of 42 gives "Z:000042".
            If szCount = "0" Then
                arrFooter(0) = szType & ":Consolidated"
            Else
                arrFooter(0) = szType & ":" & szCount.PadLeft(6, "0"c)
            End If

            m_arrFooterLines.Add(arrFooter(0))
            objReportView.AddLine(arrFooter, szFontName, iFontSize, System.Drawing.FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.Text, False)

            szEcr = objEcrRec.EcrNo.ToString.PadLeft(3, "0"c)
            szClerk = "###"
            szLocation = cGlobalOptions.GetOption.LocationCode.PadLeft(4, "0"c)

            ' With no clerk, or with an engineer clerk, the clerk part stays "###". Only a normal
            ' clerk gets a three-digit ID.
            If objClerkRec IsNot Nothing Then
                arrFooter(0) = objClerkRec.Description
                m_arrFooterLines.Add(arrFooter(0))
                objReportView.AddLine(arrFooter, szFontName, iFontSize, System.Drawing.FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.Text, False)

                szClerk = objClerkRec.ClerkID.ToString.PadLeft(3, "0"c)

                If objClerkRec.EngineerClerk Then
                    szClerk = "###"
                End If
            End If

            ' For example, ECR 5, clerk 12 and location "7" give "#005-012-0007".
            arrFooter(0) = "#" & szEcr & "-" & szClerk & "-" & szLocation
            m_arrFooterLines.Add(arrFooter(0))
            objReportView.AddLine(arrFooter, szFontName, iFontSize, System.Drawing.FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.Text, False)

            Dim dtFooter As DateTime = DateTime.Now
            ' The timestamp is taken now, after the body is built, and is suffixed with the report
            ' type, for example "-Z".
            arrFooter(0) = cUtilities.FormatDateString(dtFooter, True, "/") & " " & dtFooter.Hour.ToString.PadLeft(2, "0"c) & ":" & dtFooter.Minute.ToString.PadLeft(2, "0"c) & ":" & dtFooter.Second.ToString.PadLeft(2, "0"c) & "-" & szType
            m_arrFooterLines.Add(arrFooter(0))
            objReportView.AddLine(arrFooter, szFontName, iFontSize, System.Drawing.FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.Text, False)

            objReportView.AddLine(Nothing, ReportViewLine.enumPrinterLineTypes.HorizontalLine)
            ' The view is scrolled to the top and refreshed only after every line is added, so it
            ' shows the start of the finished report.
            objReportView.ScrollToTop()
            objReportView.Refresh()

        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing on any failure and reports the reason through szError, which is first
    ''' normalised from Nothing to an empty string.
    ''' </summary>
    Public Shared Function DeSerialize(ByVal szFile As String, ByRef szError As String) As cReportSummary

        Dim objSummary As cReportSummary = Nothing
        Dim bError As Boolean = False

        If szError Is Nothing Then
            szError = String.Empty
        End If

        ' If the file cannot be opened, only the message is set. bError stays False, so the file
        ' is not deleted.
        Dim objStream As FileStream = cUtilities.OpenFileStream(szFile)

        If objStream IsNot Nothing Then

            ' objSummary is filled through the call's arguments. The stream is closed whether or
            ' not deserialization reported an error.
            Dim objResult As cUtilities.DeSerializeResult = cUtilities.Deserialize(objSummary, objStream)

            If objResult.m_bError Then
                szError = objResult.m_szError
                bError = True
            End If

            cUtilities.CloseFileStream(objStream)
        Else
            szError = "Failed To Open File: " & szFile
        End If

        ' The file is deleted only when deserialization reported an error and produced no object.
        If bError AndAlso objSummary Is Nothing Then
            cUtilities.DeleteFile(szFile)
        End If

        Return objSummary

    End Function

#End Region

#Region "Class"

    ''' <summary>
    ''' Serializable record of one till's X and Z counts, its last Z date parts, and its footer
    ''' lines.
    ''' </summary>
    <Serializable()>
    Public Class CouterRec
        Public m_iEcrNo As Integer
        Public m_szEcrDesc As String
        Public m_lZCount As Long
        Public m_lXCount As Long
        Public m_iLastZYear As Integer
        Public m_iLastZDay As Integer
        Public m_iLastZMonth As Integer
        Public m_arrFooters As ArrayList
    End Class

    ''' <summary>
    ''' One journal row: its cells plus the line type, font, style, colour and journal flag shared
    ''' by the whole row.
    ''' </summary>
    Public Class cJournalLine

        Public m_arrColls As cJournalCell()
        Public m_ePrinterLineType As ReportViewLine.enumPrinterLineTypes
        Public m_szFont As String
        Public m_iFontSize As Integer
        Public m_eStyle As System.Drawing.FontStyle
        Public m_FontColour As System.Drawing.Color
        Public m_bIsJournalData As Boolean
        ''' <summary>
        ''' iCol is 1-based. The cell array grows only when iCol lies beyond its end. For example,
        ''' AddCol(3, …) on a one-cell array gives three cells, and index 1 stays Nothing. An
        ''' existing cell at that position is replaced.
        ''' </summary>
        Public Sub AddCol(ByVal iCol As Integer, ByVal objCol As ReportViewCol, ByVal iFontSize As Single, ByVal szFontName As String, ByVal szText As String)

            Dim i As Integer = 0
            Dim c As Integer = iCol - 1

            If (m_arrColls IsNot Nothing) Then
                i = m_arrColls.Length
            End If

            If (iCol > i) Then
                ReDim Preserve m_arrColls(c)
            End If

            m_arrColls(c) = New cJournalCell

            ' Position, width, alignment, colour and format are copied only when a column
            ' definition is given. Otherwise they keep their default values.
            If objCol IsNot Nothing Then

                m_arrColls(c).m_Alignment = objCol.StringAlignment
                m_arrColls(c).m_FontColor = objCol.FontColour
                m_arrColls(c).m_FormatFlags = objCol.StringFormat
                m_arrColls(c).m_lLeft = objCol.Left
                m_arrColls(c).m_lWidth = objCol.Width

            End If

            m_arrColls(c).m_szFontName = szFontName
            m_arrColls(c).m_iFontSize = iFontSize
            m_arrColls(c).m_szText = szText

        End Sub

    End Class

    ''' <summary>
    ''' A flat copy of one cell's text, geometry and font details, detached from the ReportView
    ''' column it came from.
    ''' </summary>
    Public Class cJournalCell
        Public m_szText As String
        Public m_lLeft As Single
        Public m_lWidth As Single
        Public m_FormatFlags As Drawing.StringFormatFlags
        Public m_Alignment As Drawing.StringAlignment
        Public m_FontColor As Drawing.Color
        Public m_iFontSize As Single
        Public m_szFontName As String
    End Class

    ''' <summary>
    ''' Collects rows and column layout in the same call pattern as ReportView's ColInfo and
    ''' AddLine, but stores them in arrays.
    ''' </summary>
    Public Class cFormatJournalLineResult

        Public m_arrRows As cJournalLine()
        ''' <summary>
        ''' Column definitions by 1-based position, held at index position minus 1.
        ''' </summary>
        Private m_Colls As ReportViewCol()

        ''' <summary>
        ''' The array grows to hold lCol when needed, and an existing column at that position is
        ''' overwritten. Column lCol-1 must already be set before an auto-placed column above 1 is
        ''' added.
        ''' </summary>
        Public Sub ColInfo(ByVal lCol As Integer, ByVal objCol As ReportViewCol)

            Dim ic As Integer = 0
            Dim c As Integer = lCol - 1

            If (m_Colls IsNot Nothing) Then
                ic = m_Colls.Length
            End If

            If (lCol > ic) Then
                ReDim Preserve m_Colls(c)
            Else
                System.Threading.Thread.Sleep(0)
            End If

            ' A Left of -1 asks for automatic placement. Column 1 starts at 0, and each later
            ' column starts at the previous column's Left plus its Width. Two pixels are added
            ' when the previous column is right-aligned. For example, 0+140 gives 140, or 142
            ' after a Far column.
            If (objCol.Left = -1) Then

                If (lCol = 1) Then
                    objCol.Left = 0
                Else
                    objCol.Left = m_Colls(c - 1).Left + (m_Colls(c - 1).Width)
                    If (m_Colls(c - 1).StringAlignment = System.Drawing.StringAlignment.Far) Then
                        objCol.Left += 2
                    End If
                End If
            End If

            m_Colls(c) = objCol

        End Sub
        ''' <summary>
        ''' Appends one row, growing the row array by exactly one element on each call.
        ''' </summary>
        Public Sub AddLine(ByVal arrText As String(), ByVal szFont As String, ByVal iFontSize As Integer, ByVal eStyle As Drawing.FontStyle, ByVal FontColour As System.Drawing.Color, ByVal ePrinterLineType As ReportViewLine.enumPrinterLineTypes, ByVal bIsJournalData As Boolean)

            Dim row As Integer = 0

            If m_arrRows IsNot Nothing Then
                row = m_arrRows.Length
            End If

            If row = 0 Then
                ReDim m_arrRows(row)
            Else
                ReDim Preserve m_arrRows(row)
            End If
            m_arrRows(row) = New cJournalLine

            m_arrRows(row).m_ePrinterLineType = ePrinterLineType
            m_arrRows(row).m_bIsJournalData = bIsJournalData
            m_arrRows(row).m_eStyle = eStyle
            m_arrRows(row).m_FontColour = FontColour
            m_arrRows(row).m_iFontSize = iFontSize
            m_arrRows(row).m_szFont = szFont

            If ePrinterLineType = ReportViewLine.enumPrinterLineTypes.HorizontalLine Then
                System.Threading.Thread.Sleep(0)
            End If

            Dim szCell As String
            Dim objColumn As ReportViewCol

            ' Each text item takes the column definition at the same position. Items beyond the
            ' defined columns get no geometry.
            If arrText IsNot Nothing Then

                For c As Integer = 0 To arrText.Length - 1
                    szCell = arrText(c)

                    If m_Colls IsNot Nothing Then
                        If m_Colls.Length >= c + 1 Then
                            objColumn = m_Colls(c)
                        Else
                            objColumn = Nothing
                        End If
                    Else
                        objColumn = Nothing
                    End If

                    m_arrRows(row).AddCol(c + 1, objColumn, iFontSize, szFont, szCell)

                Next

            Else

                ' With no text, the row gets one empty cell for each defined column, as in a
                ' horizontal line.
                For c As Integer = 0 To m_Colls.Length - 1

                    objColumn = m_Colls(c)
                    m_arrRows(row).AddCol(c + 1, objColumn, iFontSize, szFont, Nothing)

                Next
            End If

        End Sub

    End Class

    Partial Private Class cOffsetSorter

        ''' <summary>
        ''' Top-level groups keyed by the first-level offset written as a string.
        ''' </summary>
        Private m_arrRecs As New cCollection
        ''' <summary>
        ''' The totals records to be grouped. SortList may replace this list when a time-band offset
        ''' is involved.
        ''' </summary>
        Private m_arrSortedList As SortedList

        Public ReadOnly Property Records As ArrayList
            Get
                Return m_arrRecs.Items
            End Get
        End Property
        ''' <summary>
        ''' Sums only the top-level groups. Each record is counted once there, so child groups are
        ''' not added again. TotalValue works the same way.
        ''' </summary>
        Public ReadOnly Property TotalQty As Double
            Get
                Dim dbQty As Double = 0

                Dim oOffset As cOffsetSortedRec
                For Each oOffset In m_arrRecs.Items
                    dbQty = dbQty + oOffset.Qty
                Next

                Return dbQty

            End Get
        End Property
        Public ReadOnly Property TotalValue As Double
            Get
                Dim dbValue As Double = 0

                Dim oOffset As cOffsetSortedRec
                For Each oOffset In m_arrRecs.Items
                    dbValue = dbValue + oOffset.Value
                Next

                Return dbValue

            End Get
        End Property

        ''' <summary>
        ''' Each requested offset type is matched to its position 1 to 3 in the report's OffsetType
        ''' list. A type not found gives position 0, which reads as offset 0. Levels 2 and 3 are
        ''' only built when their type is not None, and level 3 only under level 2.
        ''' </summary>
        Public Sub SortList(ByVal iReportTiers As Integer, ByVal objReportRec As cReportTotals.cReports, ByVal eOffsetType1 As cReportTotals.eNumMainOffsetTypes, _
            ByVal eOffsetType2 As cReportTotals.eNumMainOffsetTypes, ByVal eOffsetType3 As cReportTotals.eNumMainOffsetTypes, ByVal eTimeZone As cReportTotals.cTimeBandArray.eBandIntervals)
            Dim objTotal As cReportTotalsRec
            Dim oDic As DictionaryEntry
            Dim lOff1 As Long
            Dim lOff2 As Long
            Dim lOff3 As Long
            Dim szOffset As String

            Dim oSortedRec As cOffsetSortedRec

            Dim oChild2 As cOffsetSortedRec
            Dim oChild3 As cOffsetSortedRec

            Dim bBreakOn2 As Boolean = True
            Dim bBreakOn3 As Boolean = True

            Dim iIndexOffset1 As Integer = 0
            Dim iIndexOffset2 As Integer = 0
            Dim iIndexOffset3 As Integer = 0
            Dim i As Integer

            ' Sets the shared time-band interval before any time-zone offsets are fixed.
            cReportTotals.TimeBands.CurrentBanding = eTimeZone

            If eOffsetType2 = cReportTotals.eNumMainOffsetTypes.None Then
                bBreakOn2 = False
            End If

            If eOffsetType3 = cReportTotals.eNumMainOffsetTypes.None Then
                bBreakOn3 = False
            End If

            ' If one offset type occurs at several positions, the last matching position wins. A
            ' position holding TimeZones replaces the sorted list with the one from FixOffsets.
            For i = 1 To 3

                If eOffsetType1 = objReportRec.OffsetType(i) Then
                    iIndexOffset1 = i
                End If

                If eOffsetType2 = objReportRec.OffsetType(i) Then
                    iIndexOffset2 = i
                End If

                If eOffsetType3 = objReportRec.OffsetType(i) Then
                    iIndexOffset3 = i
                End If

                If objReportRec.OffsetType(i) = cReportTotals.eNumMainOffsetTypes.TimeZones Then
                    m_arrSortedList = cReportTotals.TimeBands.FixOffsets(i, m_arrSortedList, objReportRec.ReportNo)
                End If

            Next


            For Each oDic In m_arrSortedList

                objTotal = CType(oDic.Value, cReportTotalsRec)

                ' Position 1 reads ReportOffset, position 2 SubReportOffset and position 3
                ' SubReportOffset2. Position 0 gives 0 for every record, which merges all records
                ' into one group.
                Select Case iIndexOffset1
                    Case 0
                        lOff1 = 0
                    Case 1
                        lOff1 = objTotal.ReportOffset
                    Case 2
                        lOff1 = objTotal.SubReportOffset
                    Case 3
                        lOff1 = objTotal.SubReportOffset2
                End Select

                Select Case iIndexOffset2
                    Case 0
                        lOff2 = 0
                    Case 1
                        lOff2 = objTotal.ReportOffset
                    Case 2
                        lOff2 = objTotal.SubReportOffset
                    Case 3
                        lOff2 = objTotal.SubReportOffset2
                End Select

                Select Case iIndexOffset3
                    Case 0
                        lOff3 = 0
                    Case 1
                        lOff3 = objTotal.ReportOffset
                    Case 2
                        lOff3 = objTotal.SubReportOffset
                    Case 3
                        lOff3 = objTotal.SubReportOffset2
                End Select


                ' For example, a first-level offset of 12 groups under the key "12". Records with
                ' the same offset add into the existing group.
                szOffset = lOff1.ToString

                If m_arrRecs.Contains(szOffset) = True Then
                    oSortedRec = CType(m_arrRecs.Item(szOffset), cOffsetSortedRec)
                Else
                    oSortedRec = New cOffsetSortedRec(eOffsetType1)
                    oSortedRec.Offset = lOff1
                    m_arrRecs.AddItem(szOffset, oSortedRec)
                End If

                ' Every record adds to its top-level group before any children are built, so group
                ' totals cover all of its children.
                oSortedRec.Qty = oSortedRec.Qty + objTotal.RepQuantity
                oSortedRec.Value = oSortedRec.Value + objTotal.RepValue
                oSortedRec.Weight = oSortedRec.Weight + objTotal.RepWeight

                ' The child group returned at level 2 is the parent for level 3, so each record is
                ' counted once at each level it breaks on.
                If bBreakOn2 Then

                    oChild2 = oSortedRec.AddChildRec(eOffsetType2, objTotal, lOff2)

                    If bBreakOn3 Then

                        oChild3 = oChild2.AddChildRec(eOffsetType3, objTotal, lOff3)
                    End If
                End If
            Next

        End Sub
        ''' <summary>
        ''' The given list is used directly, not copied. SortList adds to the groups already
        ''' present, so a second call accumulates.
        ''' </summary>
        Public Sub New(ByVal arrSortedList As SortedList)
            m_arrSortedList = arrSortedList
        End Sub

        Partial Public Class cOffsetSortedRec

            ''' <summary>
            ''' Running quantity, value and weight added up for this offset group.
            ''' </summary>
            Private m_RepQuantity As Double
            Private m_RepValue As Double
            Private m_RepWeight As Double

            ''' <summary>
            ''' Display state for this group: bold flag and the offset type it was created for.
            ''' </summary>
            Private m_bBold As Boolean
            Private m_eOffsetType As cReportTotals.eNumMainOffsetTypes

            Public ReadOnly Property Description As String
                Get
                    Return m_szDescription
                End Get
            End Property

        End Class

    End Class

#End Region

End Class
