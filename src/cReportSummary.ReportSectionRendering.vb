Imports CustomControl

Partial Public Class cReportSummary

    ''' <summary>
    ''' Renders the section of this summary that answers one batch report line: a heading, then
    ''' either the journal lines or the totals grouped by the report's offsets, with each sub
    ''' level indented, and the total when the line asks for it. A hidden section, or one with no
    ''' lines, adds nothing. The first section rendered is preceded by the till's name and sets
    ''' bReportFound.
    ''' </summary>
    Public Sub MakeReport(ByRef objReportView As ReportView, ByVal objTARecords As Collection, ByVal objBatchDetRec As cBatchReportsDetRec, _
                          ByVal szFontName As String, ByVal iFontSize As Integer, ByRef bFirst As Boolean, ByVal objEcrRec As cECRRec, _
                          ByRef bReportFound As Boolean, ByVal eTimeZone As cReportTotals.cTimeBandArray.eBandIntervals, _
                          ByVal arrSelectedTills As ArrayList, ByVal objThisEcrRec As cECRRec, ByVal bFromTCPSession As Boolean)
        ' Sections are filed under "ReportType:ReportSeq", as AddRec builds the key.
        Dim szKey As String = CInt(objBatchDetRec.m_eReportType) & ":" & objBatchDetRec.m_lReportSeq
        If objBatchDetRec.m_bHideSection OrElse Not m_CollTypes.Contains(szKey) Then Return

        Dim objSummaryRec As cReportSummaryRec = CType(m_CollTypes.Item(szKey), cReportSummaryRec)
        If objSummaryRec.ReportLines.Count = 0 Then Return
        Dim objReport As cReportTotals.cReports = objSummaryRec.Report
        Dim bShowQty As Boolean = objReport.ShowQtyInReports AndAlso Not objBatchDetRec.m_bHideQty

        If bFirst Then
            objReportView.ClearCols()
            objReportView.ColInfo(1, New ReportViewCol(-1, objReportView.ViewWidth, System.Drawing.StringAlignment.Center, iFontSize, szFontName))
            objReportView.AddLine(New String() {objEcrRec.FormattedDescription}, szFontName, 10, FontStyle.Bold, Color.Empty, ReportViewLine.enumPrinterLineTypes.CentredText, False)
            bFirst = False
        End If

        objReportView.ClearCols()
        If objBatchDetRec.m_szReportDesc IsNot Nothing AndAlso objBatchDetRec.m_szReportDesc.Length > 0 Then
            DoStandardHeading(objBatchDetRec.m_szReportDesc, objReportView, szFontName, False)
        Else
            DoStandardHeading(objReport.Description, objReportView, szFontName, False)
        End If

        ' Journal lines are shown as they were written; the others are grouped by offset, in key
        ' order.
        Dim objFont As Font = Nothing
        Dim objSorted As New SortedList
        For Each objRec As cReportTotalsRec In objSummaryRec.ReportLines.Items
            If objRec.JournalText.Length > 0 Then
                Dim objLines As cFormatJournalLineResult = FormatJournalLine(STD_QTY_WIDTH, STD_DES_WIDTH, szFontName, iFontSize, STD_VAL_WIDTH, objRec, objFont, objRec.JournalText)
                If objLines.m_arrRows IsNot Nothing Then
                    For Each objLine As cJournalLine In objLines.m_arrRows
                        AddJournalRow(objReportView, objLine)
                    Next
                End If
            Else
                objSorted(objRec.Key) = objRec
            End If
        Next

        If objSorted.Count > 0 Then
            Dim objSorter As New cOffsetSorter(objSorted)
            objSorter.SortList(3, objReport, objReport.ReportOrder(1), objReport.ReportOrder(2), objReport.ReportOrder(3), eTimeZone)
            For Each objSortedRec As cOffsetSorter.cOffsetSortedRec In objSorter.Records
                AddSortedRec(objReportView, objSortedRec, String.Empty, szFontName, iFontSize, bShowQty, objReport.ShowValInReports)
            Next
            If objBatchDetRec.m_bShowTotal Then
                DoStandardFooter(objSorter.TotalQty, objSorter.TotalValue, objReportView, objReport.ShowValInReports, String.Empty, szFontName, String.Empty, bShowQty)
            End If
        End If

        bReportFound = True
    End Sub

    ''' <summary>
    ''' One description, quantity and value line for a grouped total, followed by its sub levels
    ''' indented by two more spaces each.
    ''' </summary>
    Private Sub AddSortedRec(ByVal objReportView As ReportView, ByVal objRec As cOffsetSorter.cOffsetSortedRec, ByVal szIndent As String, _
                             ByVal szFontName As String, ByVal iFontSize As Integer, ByVal bShowQty As Boolean, ByVal bShowVal As Boolean)
        Dim arrText(2) As String
        Dim eStyle As FontStyle = FontStyle.Regular

        objReportView.ClearCols()
        objReportView.ColInfo(1, New ReportViewCol(-1, STD_DES_WIDTH, System.Drawing.StringAlignment.Near, iFontSize, szFontName))
        objReportView.ColInfo(2, New ReportViewCol(-1, STD_QTY_WIDTH, System.Drawing.StringAlignment.Near, iFontSize, szFontName))
        objReportView.ColInfo(3, New ReportViewCol(-1, STD_VAL_WIDTH, System.Drawing.StringAlignment.Far, iFontSize, szFontName))

        arrText(0) = szIndent & objRec.Description
        arrText(1) = String.Empty
        arrText(2) = String.Empty
        ' As in the footers, a whole quantity shows as it is and a part one with two decimals.
        If bShowQty Then
            If objRec.Qty.ToString.IndexOf(".") <> -1 Then
                arrText(1) = Format(objRec.Qty, "##,##0.00")
            Else
                arrText(1) = CStr(objRec.Qty)
            End If
        End If
        If bShowVal Then arrText(2) = Format(objRec.Value, "##,##0.00")
        If objRec.Bold Then eStyle = FontStyle.Bold

        objReportView.AddLine(arrText, szFontName, iFontSize, eStyle, Color.Empty, ReportViewLine.enumPrinterLineTypes.plNormal, False)

        For Each objChild As cOffsetSorter.cOffsetSortedRec In objRec.Records
            AddSortedRec(objReportView, objChild, szIndent & "  ", szFontName, iFontSize, bShowQty, bShowVal)
        Next
    End Sub

    ''' <summary>
    ''' Puts one row formatted by FormatJournalLine on the view, each cell in the column it was
    ''' laid out in.
    ''' </summary>
    Private Sub AddJournalRow(ByVal objReportView As ReportView, ByVal objLine As cJournalLine)
        Dim arrText() As String = Nothing

        objReportView.ClearCols()
        If objLine.m_arrColls IsNot Nothing Then
            ReDim arrText(objLine.m_arrColls.Length - 1)
            For c As Integer = 0 To objLine.m_arrColls.Length - 1
                With objLine.m_arrColls(c)
                    objReportView.ColInfo(c + 1, New ReportViewCol(.m_lLeft, .m_lWidth, .m_Alignment, .m_iFontSize, .m_szFontName))
                    arrText(c) = .m_szText
                End With
            Next
        End If

        objReportView.AddLine(arrText, objLine.m_szFont, objLine.m_iFontSize, objLine.m_eStyle, objLine.m_FontColour, objLine.m_ePrinterLineType, objLine.m_bIsJournalData)
    End Sub

End Class
