' Accumulates report totals into summary records and draws report footers, headings, end markers
' and two fixed PLU reports into a ReportView. Every add or subtract method builds the key
' "ReportNo:Seq", finds or creates a cReportSummaryRec in m_CollTypes under that key, and hands
' the record on to it; GetRec reads back with the same key format. The X/Z counters and the
' per-ECR counter list are held alongside for callers to fill and read. The footer and heading
' methods size their columns from the shared STD_ widths, which ProduceFixedReport sets from a
' font measurement.
Imports System.Drawing

<Serializable()>
Partial Public Class cReportSummary

    ''' <summary>
    ''' X and Z counts, read and written only through the XCount and ZCount properties.
    ''' </summary>
    Private m_XCount As Integer
    Private m_ZCount As Integer
    Private m_bIsZReport As Boolean
    ''' <summary>
    ''' The date of the last Z report is held as three separate integer parts, each with its own
    ''' property.
    ''' </summary>
    Private m_LastZDay As Integer
    Private m_LastZMonth As Integer
    Private m_LastZYear As Integer
    Private m_bZReportClearAllReports As Boolean


    Private Const PRINTER_DESC_WIDTH As Integer = 32    ' changed to 32 from 25 to reduce width between DQTY - VALUE - in receipt standard now
    Private Const PRINTER_QTY_WIDTH As Integer = 6      ' changed from 8 to 6 so right side of report is more 
    Private Const PRINTER_VAL_WIDTH As Integer = 9

    ''' <summary>
    ''' Applies one custom operator to the summary for this report and sequence. Quantity operators
    ''' keep only the quantity and value operators keep only the value, then the record is added or
    ''' subtracted.
    ''' </summary>
    Public Sub AddsubtractValueRec(ByVal objReport As cReportTotals.cReports, ByVal objRec As cReportTotalsRec, ByVal iReportSeq As Integer, ByVal eType As cBatchReportsDetRec.eCustomOperator)

        Dim objRepRec As cReportSummaryRec
        Dim szKey As String

        ' Must clone record otherwise we change original data due to reference problems.
        Dim objTmpRec As New cReportTotalsRec

        ' The field-by-field copy lets the zeroing below leave the caller's record untouched. Any
        ' field not listed here starts at the new record's defaults.
        objTmpRec.CashDecMediaTotal = objRec.CashDecMediaTotal
        objTmpRec.EcrNo = objRec.EcrNo
        objTmpRec.JournalText = objRec.JournalText
        objTmpRec.ReportOffset = objRec.ReportOffset
        objTmpRec.ReportType = objRec.ReportType
        objTmpRec.RepValue = objRec.RepValue
        objTmpRec.RepQuantity = objRec.RepQuantity
        objTmpRec.RepWeight = objRec.RepWeight
        objTmpRec.SubReportOffset = objRec.SubReportOffset
        objTmpRec.SubReportOffset2 = objRec.SubReportOffset2
        objTmpRec.SubReportType = objRec.SubReportType

        ' For example, value 12.50 and quantity 3 with eADD_Qty becomes value 0 and quantity 3.
        ' Operators outside these four leave both fields as copied.
        Select Case eType
            Case cBatchReportsDetRec.eCustomOperator.eADD_Qty
                objTmpRec.RepValue = 0
            Case cBatchReportsDetRec.eCustomOperator.eADD_Val
                objTmpRec.RepQuantity = 0
            Case cBatchReportsDetRec.eCustomOperator.eSUBTRACT_Qty
                objTmpRec.RepValue = 0
            Case cBatchReportsDetRec.eCustomOperator.eSUBTRACT_Val
                objTmpRec.RepQuantity = 0

        End Select

        'Parameters are fine
        szKey = CStr(objReport.ReportNo) & ":" & CStr(iReportSeq)

        ' ReportNo 5 with sequence 2 gives the key "5:2". A missing key creates an empty summary
        ' record first, so a first subtraction starts from the new record's initial totals.
        If (m_CollTypes.Contains(szKey) = True) Then
            objRepRec = CType(m_CollTypes.Item(szKey), cReportSummaryRec)
        Else
            'If we couldn't find a record then create a new one in our collection
            objRepRec = New cReportSummaryRec

            objRepRec.Report = objReport
            objRepRec.ReportSequence = iReportSeq
            m_CollTypes.AddItem(szKey, objRepRec)
        End If

        ' An operator outside these four still leaves the newly created summary record in the
        ' collection, but nothing is added to it or taken from it.
        Select Case eType
            Case cBatchReportsDetRec.eCustomOperator.eADD_Qty
                objRepRec.AddRec(objTmpRec)
            Case cBatchReportsDetRec.eCustomOperator.eADD_Val
                objRepRec.AddRec(objTmpRec)
            Case cBatchReportsDetRec.eCustomOperator.eSUBTRACT_Qty
                objRepRec.SubTractRec(objTmpRec)
            Case cBatchReportsDetRec.eCustomOperator.eSUBTRACT_Val
                objRepRec.SubTractRec(objTmpRec)
        End Select


    End Sub

    ''' <summary>
    ''' Appends one snapshot of an ECR's counters to m_arrCounters. There is no duplicate check, so
    ''' calling it twice for the same ECR gives two entries. The footer list is stored as the same
    ''' ArrayList reference the caller passed.
    ''' </summary>
    Public Sub AddCounters(ByVal objEcr As cECRRec, ByVal lZCount As Long, ByVal lXCount As Long, ByVal iLastZYear As Integer, ByVal iLastZDay As Integer, ByVal iLastZMonth As Integer, ByVal arrFooters As System.Collections.ArrayList)
        Dim objRec As New CouterRec
        objRec.m_iEcrNo = objEcr.EcrNo
        objRec.m_szEcrDesc = objEcr.Description
        objRec.m_lZCount = lZCount
        objRec.m_lXCount = lXCount
        objRec.m_iLastZYear = iLastZYear
        objRec.m_iLastZDay = iLastZDay
        objRec.m_iLastZMonth = iLastZMonth
        objRec.m_arrFooters = arrFooters
        m_arrCounters.Add(objRec)
    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy, so callers can change the counters held here.
    ''' </summary>
    Public ReadOnly Property Counters() As System.Collections.ArrayList
        Get
            Return m_arrCounters
        End Get
    End Property
    ''' <summary>
    ''' Adds the record to the summary for this report and sequence, creating that summary if
    ''' needed. The caller's record goes in as it is, with no clone, unlike the value and quantity
    ''' variants.
    ''' </summary>
    Public Sub AddRec(ByVal objReport As cReportTotals.cReports, ByVal objRec As cReportTotalsRec, ByVal iReportSeq As Integer)

        Dim objRepRec As cReportSummaryRec
        Dim szKey As String

        'Parameters are fine
        szKey = CStr(objReport.ReportNo) & ":" & CStr(iReportSeq)

        If (m_CollTypes.Contains(szKey) = True) Then
            objRepRec = CType(m_CollTypes.Item(szKey), cReportSummaryRec)
        Else
            'If we couldn't find a record then create a new one in our collection
            objRepRec = New cReportSummaryRec

            objRepRec.Report = objReport
            objRepRec.ReportSequence = iReportSeq
            m_CollTypes.AddItem(szKey, objRepRec)
        End If

        objRepRec.AddRec(objRec)

    End Sub

    ''' <summary>
    ''' Looks up the summary by report and sequence, then asks it for the entry at the given
    ''' offsets. Returns Nothing when no summary exists for the key.
    ''' </summary>
    Public Function GetRec(ByVal eReport As cReportTotals.eNumReports, ByVal iReportSeq As Integer, ByVal lReportOffset As Long, ByVal lReportSubOffset As Long, ByVal lReportSubOffset2 As Long) As cReportTotalsRec

        Dim objRepRec As cReportSummaryRec = Nothing
        Dim szKey As String
        Dim objRetRec As cReportTotalsRec = Nothing

        'Parameters are fine
        szKey = CStr(eReport) & ":" & CStr(iReportSeq)

        If (m_CollTypes.Contains(szKey) = True) Then
            objRepRec = CType(m_CollTypes.Item(szKey), cReportSummaryRec)
        End If

        If (objRepRec IsNot Nothing) Then
            objRetRec = objRepRec.GetRec(lReportOffset, lReportSubOffset, lReportSubOffset2)
        End If

        Return objRetRec

    End Function

    ''' <summary>
    ''' Subtracts only the value side of the record. The quantity is zeroed on a copy, so the
    ''' caller's record keeps its quantity.
    ''' </summary>
    Public Sub SubtractValueRec(ByVal objReport As cReportTotals.cReports, ByVal objRec As cReportTotalsRec, ByVal iReportSeq As Integer)

        Dim objRepRec As cReportSummaryRec
        Dim szKey As String

        szKey = CStr(objReport.ReportNo) & ":" & CStr(iReportSeq)

        ' Must clone record otherwise we change original data due to reference problems.
        Dim objTmpRec As New cReportTotalsRec

        objTmpRec.CashDecMediaTotal = objRec.CashDecMediaTotal
        objTmpRec.EcrNo = objRec.EcrNo
        objTmpRec.JournalText = objRec.JournalText
        objTmpRec.ReportOffset = objRec.ReportOffset
        objTmpRec.ReportType = objRec.ReportType
        ' For example, value 4.00 and quantity 2 subtracts 4.00 and 0. The weight and other copied
        ' fields still go through unchanged.
        objTmpRec.RepQuantity = 0
        objTmpRec.RepValue = objRec.RepValue
        objTmpRec.RepWeight = objRec.RepWeight
        objTmpRec.SubReportOffset = objRec.SubReportOffset
        objTmpRec.SubReportOffset2 = objRec.SubReportOffset2
        objTmpRec.SubReportType = objRec.SubReportType

        ' As in the add paths, a missing key creates a fresh summary record before the subtraction
        ' is applied.
        If (m_CollTypes.Contains(szKey) = True) Then
            objRepRec = CType(m_CollTypes.Item(szKey), cReportSummaryRec)
        Else
            objRepRec = New cReportSummaryRec
            objRepRec.Report = objReport
            objRepRec.ReportSequence = iReportSeq
            m_CollTypes.AddItem(szKey, objRepRec)
        End If

        objRepRec.SubTractRec(objTmpRec)

    End Sub


    ''' <summary>
    ''' Subtracts the whole record, quantity and value, from the keyed summary. No clone is made, so
    ''' the summary receives the caller's own object.
    ''' </summary>
    Public Sub SubtractRec(ByVal objReport As cReportTotals.cReports, ByVal objRec As cReportTotalsRec, ByVal iReportSeq As Integer)

        Dim objRepRec As cReportSummaryRec
        Dim szKey As String

        szKey = CStr(objReport.ReportNo) & ":" & CStr(iReportSeq)

        If (m_CollTypes.Contains(szKey) = True) Then
            objRepRec = CType(m_CollTypes.Item(szKey), cReportSummaryRec)
        Else
            objRepRec = New cReportSummaryRec
            objRepRec.Report = objReport
            objRepRec.ReportSequence = iReportSeq
            m_CollTypes.AddItem(szKey, objRepRec)
        End If

        objRepRec.SubTractRec(objRec)

    End Sub

    Public Property ZReport() As Boolean
        Get
            Return m_bIsZReport
        End Get
        Set(ByVal value As Boolean)
            m_bIsZReport = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live footer list held by this object.
    ''' </summary>
    Public ReadOnly Property FooterLines() As System.Collections.ArrayList
        Get
            Return m_arrFooterLines
        End Get
    End Property

    Public Property ZReportClearAllReports() As Boolean
        Get
            Return m_bZReportClearAllReports
        End Get
        Set(ByVal value As Boolean)
            m_bZReportClearAllReports = value
        End Set
    End Property

    Public Property XCount() As Integer
        Get
            Return m_XCount
        End Get
        Set(ByVal value As Integer)
            m_XCount = value
        End Set
    End Property

    Public Property ZCount() As Integer
        Get
            Return m_ZCount
        End Get
        Set(ByVal value As Integer)
            m_ZCount = value
        End Set
    End Property

    Public Property LastZYear() As Integer
        Get
            Return m_LastZYear
        End Get
        Set(ByVal value As Integer)
            m_LastZYear = value
        End Set
    End Property

    Public Property LastZMonth() As Integer
        Get
            Return m_LastZMonth
        End Get
        Set(ByVal value As Integer)
            m_LastZMonth = value
        End Set
    End Property

    Public Property LastZDay() As Integer
        Get
            Return m_LastZDay
        End Get
        Set(ByVal value As Integer)
            m_LastZDay = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the keyed collection of cReportSummaryRec entries built by the add and subtract
    ''' methods.
    ''' </summary>
    Public ReadOnly Property Reports() As cCollection
        Get
            Return m_CollTypes
        End Get
    End Property

    ''' <summary>
    ''' Draws a "Total:" row with one quantity column and two value columns, framed by an underline
    ''' above and below. The description column is narrowed by STD_VAL_WIDTH to make room for the
    ''' second value column.
    ''' </summary>
    Public Sub DoStandardFooter_1Qty_2Val(ByVal dQtyTotal As Double, ByVal dVal1Total As Double, ByVal dVal2Total As Double, _
                                    ByVal objReportView As CustomControl.ReportView, _
                                    ByVal bWantValue As Boolean, ByVal szSymbolAfterVal As String, _
                                    ByVal szFontName As String, ByVal szSymbolBeforeQty As String, _
                                    ByVal szVal1Mask As String, ByVal szVal2Mask As String, ByVal bPrintTheLine As Boolean)
        Dim szArr(3) As String
        Dim bArr(3) As Boolean

        bArr(0) = True
        bArr(1) = True
        bArr(2) = True
        bArr(3) = True

        objReportView.ClearCols()
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, STD_DES_WIDTH - STD_VAL_WIDTH, StringAlignment.Near, 8, szFontName))
        objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, STD_QTY_WIDTH, StringAlignment.Near, 8, szFontName))
        objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, STD_VAL_WIDTH, StringAlignment.Far, 8, szFontName))
        objReportView.ColInfo(4, New CustomControl.ReportViewCol(-1, STD_VAL_WIDTH, StringAlignment.Far, 8, szFontName))

        ' bPrintTheLine is passed through to both underlines, so the caller decides whether they
        ' reach the printed output.
        objReportView.AddUnderLine(bArr, CustomControl.cFonts.DefaultFontName, 4, FontStyle.Bold, bPrintTheLine)

        szArr(0) = "Total:"

        ' An empty mask falls back to two decimals with thousands grouping.
        If szVal1Mask.Length = 0 Then szVal1Mask = "##,##0.00"
        If szVal2Mask.Length = 0 Then szVal2Mask = "##,##0.00"

        ' If the quantity's default text contains a '.', it is formatted to two decimals;
        ' otherwise it is printed as is. For example, 2.5 becomes "2.50" and 3 becomes "3".
        If dQtyTotal.ToString.IndexOfAny(".") <> -1 Then
            szArr(1) = szSymbolBeforeQty & Format(dQtyTotal, "##,##0.00")
        Else
            szArr(1) = szSymbolBeforeQty & CStr(dQtyTotal)
        End If

        If bWantValue Then
            szArr(2) = Format(dVal1Total, szVal1Mask) & szSymbolAfterVal
        Else
            szArr(2) = String.Empty
        End If
        ' This check runs after the first value is already set, so a zero quantity blanks only the
        ' second value column.
        If dQtyTotal = 0 Then
            bWantValue = False
        End If
        If bWantValue Then
            szArr(3) = Format(dVal2Total, szVal2Mask) & szSymbolAfterVal
        Else
            szArr(3) = String.Empty
        End If

        objReportView.AddLine(szArr, CustomControl.ReportViewLine.enumPrinterLineTypes.A3_Small_DQV1V2)

        objReportView.AddUnderLine(bArr, CustomControl.cFonts.DefaultFontName, 4, FontStyle.Bold, bPrintTheLine)
    End Sub

    ''' <summary>
    ''' Draws a three-column "Total:" row, with an underline above and below. bWantQty and
    ''' bWantValue blank their columns independently.
    ''' </summary>
    Public Sub DoStandardFooter(ByVal dQtyTotal As Double, ByVal dValTotal As Double, _
                                ByVal objReportView As CustomControl.ReportView, _
                                ByVal bWantValue As Boolean, ByVal szSymbolAfterVal As String, _
                                ByVal szFontName As String, ByVal szSymbolBeforeQty As String, _
                                ByVal bWantQty As Boolean)
        Dim szArr(2) As String
        Dim bArr(2) As Boolean

        bArr(0) = True
        bArr(1) = True
        bArr(2) = True

        objReportView.ClearCols()
        ' The three standard widths come from the shared STD_ fields, so the layout matches
        ' whatever ProduceFixedReport last measured.
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, STD_DES_WIDTH, StringAlignment.Near, 8, szFontName))
        objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, STD_QTY_WIDTH, StringAlignment.Near, 8, szFontName))
        objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, STD_VAL_WIDTH, StringAlignment.Far, 8, szFontName))

        objReportView.AddUnderLine(bArr, CustomControl.cFonts.DefaultFontName, 4, FontStyle.Bold, False)

        szArr(0) = "Total:"

        If bWantQty Then
            ' Same quantity rule as above: text containing '.' gets two decimals, otherwise the
            ' raw number is shown.
            If dQtyTotal.ToString.IndexOfAny(".") <> -1 Then
                szArr(1) = szSymbolBeforeQty & Format(dQtyTotal, "##,##0.00")
            Else
                szArr(1) = szSymbolBeforeQty & CStr(dQtyTotal)
            End If
        Else
            szArr(1) = String.Empty
        End If

        If bWantValue Then
            szArr(2) = Format(dValTotal, "##,##0.00") & szSymbolAfterVal
        Else
            szArr(2) = String.Empty
        End If

        objReportView.AddLine(szArr, CustomControl.ReportViewLine.enumPrinterLineTypes.StandardFooterWithLine)

        objReportView.AddUnderLine(bArr, CustomControl.cFonts.DefaultFontName, 4, FontStyle.Bold, False)
    End Sub

    ''' <summary>
    ''' Works like the three-column footer above, but with a caller-supplied label in place of
    ''' "Total:". The currency symbol is also passed to AddLine.
    ''' </summary>
    Public Sub DoStandardFooter(ByVal szTotalText As String, ByVal dQtyTotal As Double, ByVal dValTotal As Double, _
                                ByVal objReportView As CustomControl.ReportView, _
                                ByVal bWantValue As Boolean, ByVal szSymbolAfterVal As String, _
                                ByVal szFontName As String, ByVal szSymbolBeforeQty As String, ByVal szCurrSymbol As String, _
                                ByVal bShowQty As Boolean)
        Dim szArr(2) As String
        Dim bArr(2) As Boolean

        bArr(0) = True
        bArr(1) = True
        bArr(2) = True

        objReportView.ClearCols()
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, STD_DES_WIDTH, StringAlignment.Near, 8, szFontName))
        objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, STD_QTY_WIDTH, StringAlignment.Near, 8, szFontName))
        objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, STD_VAL_WIDTH, StringAlignment.Far, 8, szFontName))

        objReportView.AddUnderLine(bArr, CustomControl.cFonts.DefaultFontName, 4, FontStyle.Bold, False)

        szArr(0) = szTotalText

        If bShowQty Then
            If dQtyTotal.ToString.IndexOfAny(".") <> -1 Then
                szArr(1) = szSymbolBeforeQty & Format(dQtyTotal, "##,##0.00")
            Else
                szArr(1) = szSymbolBeforeQty & CStr(dQtyTotal)
            End If
        Else
            szArr(1) = String.Empty
        End If

        If bWantValue Then
            szArr(2) = Format(dValTotal, "##,##0.00") & szSymbolAfterVal
        Else
            szArr(2) = String.Empty
        End If

        ' szCurrSymbol goes to the line itself rather than into the value text, which still uses
        ' szSymbolAfterVal.
        objReportView.AddLine(szArr, CustomControl.ReportViewLine.enumPrinterLineTypes.StandardFooterWithLine, szCurrSymbol)

        objReportView.AddUnderLine(bArr, CustomControl.cFonts.DefaultFontName, 4, FontStyle.Bold, False)

    End Sub

    ''' <summary>
    ''' Adds a bold centred end-of-report line across the full view width, then sets the view's
    ''' visibility. It does nothing when the view is Nothing.
    ''' </summary>
    Public Sub DoEndReportMarker(ByVal objReportView As CustomControl.ReportView, ByVal bShowOnScreen As Boolean)
        If objReportView Is Nothing = False Then
            Dim szArr(0) As String

            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, objReportView.ViewWidth, StringAlignment.Center, 8, String.Empty))

            szArr(0) = "- END OF REPORT -"

            objReportView.AddLine(szArr, String.Empty, 8, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.CentredText, False)
            objReportView.ReportVisible = bShowOnScreen

            ' The view is repainted only when it is to be shown on screen.
            If bShowOnScreen Then
                objReportView.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a value-only total row with an empty quantity column. The value is shown either as a
    ''' whole number or with two decimals and a trailing symbol.
    ''' </summary>
    Public Sub DoStandardFooter(ByVal dValTotal As Double, ByVal objReportView As CustomControl.ReportView, ByVal szSymbolAfterVal As String, ByVal szFontName As String, ByVal bShowValueasLong As Boolean)
        Dim szArr(2) As String
        Dim bArr(2) As Boolean

        bArr(0) = True
        bArr(1) = True
        bArr(2) = True

        objReportView.ClearCols()
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, STD_DES_WIDTH, StringAlignment.Near, 8, szFontName))
        objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, STD_QTY_WIDTH, StringAlignment.Near, 8, szFontName))
        objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, STD_VAL_WIDTH, StringAlignment.Far, 8, szFontName))

        objReportView.AddUnderLine(bArr, CustomControl.cFonts.DefaultFontName, 4, FontStyle.Bold, False)

        szArr(0) = "Total:"

        szArr(1) = Nothing

        If bShowValueasLong Then
            Dim lTotal As Long = 0
            Try
                ' CLng rounds to the nearest whole number, with halves going to even: 12.6 gives
                ' "13" and 2.5 gives "2". A value too large for Long throws, and the raw double
                ' text is used instead.
                lTotal = CLng(dValTotal)
                szArr(2) = CStr(lTotal)
            Catch ex As Exception
                szArr(2) = CStr(dValTotal)
            End Try
        Else
            szArr(2) = Format(dValTotal, "##,##0.00") & szSymbolAfterVal
        End If


        ' The whole-number form uses its own line type, and no symbol is appended to it.
        If bShowValueasLong Then
            objReportView.AddLine(szArr, CustomControl.ReportViewLine.enumPrinterLineTypes.StandardFooterWithLineAsLong)
        Else
            objReportView.AddLine(szArr, CustomControl.ReportViewLine.enumPrinterLineTypes.StandardFooterWithLine)
        End If

        objReportView.AddUnderLine(bArr, CustomControl.cFonts.DefaultFontName, 4, FontStyle.Bold, False)
    End Sub

    ''' <summary>
    ''' Adds a divider and then a bold heading row spanning all three standard column widths.
    ''' Nothing is added when the description is Nothing or empty.
    ''' </summary>
    Public Sub DoStandardHeading(ByVal szReportDesc As String, ByVal objReportView As CustomControl.ReportView, _
                                    ByVal szfontName As String, ByVal bIsJournalData As Boolean)
        Dim szarr(1) As String

        If szReportDesc Is Nothing = False AndAlso szReportDesc.Length > 0 Then

            objReportView.AddLine(Nothing, szfontName, 6, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.Divider, bIsJournalData)

            ' Only column 1 is redefined here, and ClearCols is not called first.
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, STD_DES_WIDTH + STD_VAL_WIDTH + STD_QTY_WIDTH, StringAlignment.Near, 8, szfontName))
            szarr(0) = szReportDesc
            szarr(1) = Nothing
            objReportView.AddLine(szarr, szfontName, 10, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.ReportHeading, bIsJournalData)

        End If
    End Sub

    ''' <summary>
    ''' Maps a function-count offset to its display label and a flag saying whether its value should
    ''' be negated. The offset passed in is echoed back unchanged in the result.
    ''' </summary>
    Private Function GetFunctionDescription(ByVal eReportoffset As cReportTotals.eFunctionCounts) As GetFunctionDescription_Result
        'Returns the total value index against the offset and also whether or not to negate the value

        Dim retRes As New GetFunctionDescription_Result

        ' Defaults are no negation and empty text. The Case Else branch always replaces the text,
        ' so every result carries a label.
        retRes.bReversePolarity = False
        retRes.szText = String.Empty
        retRes.eReportoffset = eReportoffset

        Select Case eReportoffset
            ' Corrections, corrections after store and removed service charge are the three cases
            ' flagged for reversed polarity.
            Case cReportTotals.eFunctionCounts.eCorrections
                retRes.szText = "Corrections"
                retRes.bReversePolarity = True
            Case cReportTotals.eFunctionCounts.eVoidTransactions
                retRes.szText = "Void Transaction"
            Case cReportTotals.eFunctionCounts.eRefundBackToStock
                retRes.szText = "Refund Back To Stock"
            Case cReportTotals.eFunctionCounts.eRefundNoStock
                retRes.szText = "Refund"
            Case cReportTotals.eFunctionCounts.eNoSale
                retRes.szText = "No Sale"
            Case cReportTotals.eFunctionCounts.eTrainingSales
                retRes.szText = "Training Sales"
            Case cReportTotals.eFunctionCounts.eCorrectionsAfterStore
                retRes.szText = "Corrections After Store"
                retRes.bReversePolarity = True
            Case cReportTotals.eFunctionCounts.eTransCount
                retRes.szText = "Transactions"
            Case cReportTotals.eFunctionCounts.eTips
                retRes.szText = "Tips"
            Case cReportTotals.eFunctionCounts.eRemovedServiceCharge
                retRes.szText = "Removed Serv Charge"
                retRes.bReversePolarity = True
            Case cReportTotals.eFunctionCounts.eCovers
                retRes.szText = "Covers"
            Case cReportTotals.eFunctionCounts.eServiceCharge
                retRes.szText = "Service Charge"
            Case cReportTotals.eFunctionCounts.eEFTCashBack
                retRes.szText = "EFT CashBack"
            Case cReportTotals.eFunctionCounts.eEFTCharityDonation
                retRes.szText = "EFT Charity Donation"
            Case cReportTotals.eFunctionCounts.eEFTGratuity
                retRes.szText = "EFT Gratuity"
            Case cReportTotals.eFunctionCounts.eOnAccount
                retRes.szText = "On Account"
            Case cReportTotals.eFunctionCounts.ePaidOut
                retRes.szText = "Paid Out"
            Case cReportTotals.eFunctionCounts.eDRSPaidOut
                retRes.szText = "DRS Paid Out"
            Case cReportTotals.eFunctionCounts.ePaidIn
                retRes.szText = "Paid In"
            Case cReportTotals.eFunctionCounts.eFloat
                retRes.szText = "Float"
            Case cReportTotals.eFunctionCounts.eRoomSettleMents
                retRes.szText = "Room Settlements"
            Case cReportTotals.eFunctionCounts.eComplimentary
                retRes.szText = "Complimentary"
            Case cReportTotals.eFunctionCounts.eWastage
                retRes.szText = "Wastage"
            Case cReportTotals.eFunctionCounts.eSalesRoundingAdjustment
                retRes.szText = "Sales Rounding Adjustment"
            Case cReportTotals.eFunctionCounts.eDepositReceived
                retRes.szText = "Deposit Received"
            Case cReportTotals.eFunctionCounts.eLedgerSettlement
                retRes.szText = "Ledger Settlement"
            Case cReportTotals.eFunctionCounts.eWebOrdersSettled
                retRes.szText = "Web Orders Settled"
            Case cReportTotals.eFunctionCounts.eGiftCardSales
                retRes.szText = "Gift Card Sales"
            Case cReportTotals.eFunctionCounts.eExtraCharge
                retRes.szText = "Extra Charge"
            Case cReportTotals.eFunctionCounts.eRecallTransaction
                retRes.szText = "Recalled Transaction"
            Case Else
                ' An offset with no case gets its numeric value, for example "Unknown Type 99".
                retRes.szText = "Unknown Type " & CInt(eReportoffset)
        End Select


        Return retRes

    End Function

    ''' <summary>
    ''' Builds a fixed PLU stock-quantity or disabled-PLU report in the view. It ends with a clerk
    ''' line, an ID code line and a timestamp, and it always returns True.
    ''' </summary>
    Public Function ProduceFixedReport(ByVal objClerkRec As cClerkRec, ByVal objEcrRec As cECRRec, ByVal eFunction As cFunctions.FunctionKey, ByVal objReportView As CustomControl.ReportView, ByVal bShowOnScreen As Boolean) As Boolean
        Dim szFontName As String = cGlobalOptions.GetOption.m_ReportFontName
        Dim lFontSize As Integer = 8
        Dim szLines() As String
        Dim bLinesPrinted As Boolean = False

        objReportView.ClearReport()

        objReportView.ShowScrollKeys = True
        objReportView.ReportVisible = bShowOnScreen

        ' The bitmap only provides a Graphics surface for measuring text; it is disposed once the
        ' widths are known.
        Dim objBm As New Bitmap(objReportView.ViewWidth, objReportView.Height)
        Dim objGrapics As Graphics = Graphics.FromImage(objBm)
        Dim objFont As Font = CustomControl.cFonts.GetFont(szFontName, lFontSize, FontStyle.Regular)
        Dim objSize As SizeF
        ' Quantity and value columns both take the width of "9999999" in the report font, and the
        ' description column gets the remainder less 3. For example, a view width of 300 and a
        ' measured width of 50 give 50, 50 and 197.
        objSize = objGrapics.MeasureString("9999999", objFont)
        STD_QTY_WIDTH = objSize.Width
        objSize = objGrapics.MeasureString("9999999", objFont)
        STD_VAL_WIDTH = objSize.Width
        STD_DES_WIDTH = objReportView.ViewWidth - STD_QTY_WIDTH - STD_VAL_WIDTH - 3
        objFont.Dispose()
        objGrapics.Dispose()
        objBm.Dispose()


        ' Function keys other than these two add no lines, so they fall through to the fallback
        ' line below.
        Select Case eFunction
            Case cFunctions.FunctionKey.PluStockQtyReport
                Dim szLine(2) As String

                objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, objReportView.ViewWidth, StringAlignment.Near, lFontSize, szFontName))
                objReportView.AddHeading("Plu Stock Qty Report", szFontName)

                ' Create connection to database.
                Dim objPlu As New cPlu
                Dim objPluStock As New cPluStock
                Dim objPluRec As New cPluRec
                Dim objPluStockRec As New cPluStockRec

                ' OPEN CONNECTION TO DB
                If objPlu.Open("Select * From PLUS Order By PluNo", True) = True Then

                    While objPlu.EOF = False

                        objPluRec.InitFromDatabase(objPlu)

                        ' A PLU in a count-down group uses the group's stock record; otherwise its
                        ' own PLU stock record is used.
                        Dim lGrpNo As Long = cPLUCountDownGroupsDet.FindGroupForPLU(objPluRec.m_lPluNo)
                        If lGrpNo > 0 Then
                            objPluStockRec = objPluStock.FindCache(cPluStockRec.eNumCountDownType.eGroup, lGrpNo)
                        Else

                            objPluStockRec = objPluStock.FindCache(cPluStockRec.eNumCountDownType.ePlu, objPluRec.m_lPluNo)
                        End If

                        ' Only items with count-down enabled are listed.
                        If objPluStockRec Is Nothing = False AndAlso objPluStockRec.m_bEnablePluCountdown = True Then
                            szLine(0) = CStr(objPluRec.m_lPluNo)
                            szLine(1) = objPluRec.Description
                            szLine(2) = CStr(objPluStockRec.m_dPluCountDownQty)

                            ' Columns are redefined for every row, because the heading set column
                            ' 1 to the full view width.
                            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, STD_QTY_WIDTH, StringAlignment.Near, lFontSize, szFontName))
                            objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, STD_DES_WIDTH, StringAlignment.Near, lFontSize, szFontName))
                            objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, STD_VAL_WIDTH, StringAlignment.Far, lFontSize, szFontName))
                            objReportView.AddLine(szLine, String.Empty, -1, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.PluStockItem, False)
                            bLinesPrinted = True
                        End If

                        objPlu.MoveNext()

                    End While

                End If

                ' Close is called whether or not Open succeeded.
                objPlu.Close()

            ' Lists every PLU the query returns, with number and description only; no stock lookup
            ' is made.
            Case cFunctions.FunctionKey.PluDisabledReport
                Dim szLine(2) As String


                objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, objReportView.ViewWidth, StringAlignment.Near, lFontSize, szFontName))
                objReportView.AddHeading("Plu Disabled Report", szFontName)

                ' Create connection to database.
                Dim objPlu As New cPlu
                Dim objPluRec As New cPluRec

                ' OPEN CONNECTION TO DB
                If objPlu.Open("Select * From PLUS Where PluDisabled = 1 ORDER BY PluNo", True) = True Then

                    While objPlu.EOF = False

                        ' Any row from the query marks the report as having content, so the
                        ' fallback line is skipped.
                        bLinesPrinted = True

                        objPluRec.InitFromDatabase(objPlu)

                        szLine(0) = CStr(objPluRec.m_lPluNo)
                        szLine(1) = objPluRec.Description

                        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, STD_QTY_WIDTH, StringAlignment.Near, lFontSize, szFontName))
                        objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, STD_DES_WIDTH, StringAlignment.Near, lFontSize, szFontName))
                        objReportView.AddLine(szLine, String.Empty, -1, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.PluStockItem, False)
                        objPlu.MoveNext()

                    End While

                End If

                objPlu.Close()

        End Select

        ' If no lines printed then add No items found
        If bLinesPrinted = False Then
            Dim szArr(0) As String

            ' The fallback line shows the ECR's formatted description in bold red, centred, in a
            ' column 200 wide.
            szArr(0) = objEcrRec.FormattedDescription

            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 200, StringAlignment.Near, lFontSize, szFontName))
            objReportView.AddLine(szArr, szFontName, 10, FontStyle.Bold, Color.Red, CustomControl.ReportViewLine.enumPrinterLineTypes.CentredText, False)
            objReportView.AddLine(Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.Divider)

        Else
            objReportView.AddLine(Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.Divider)


        End If

        objReportView.ClearCols()
        ' The trailer uses one centred column spanning all three measured widths.
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, STD_QTY_WIDTH + STD_DES_WIDTH + STD_VAL_WIDTH, StringAlignment.Center, 10, szFontName))

        szLines = New String(0) {}
        szLines(0) = objClerkRec.Description
        objReportView.AddLine(szLines, szFontName, lFontSize, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.CentredText, False)

        Dim szEcrId As String
        Dim szClerkID As String
        Dim szLocationCode As String
        Dim szCode As String

        szEcrId = CStr(objEcrRec.EcrNo)
        ' Padding only widens short IDs; PadLeft never trims longer ones. For example, ECR 7
        ' becomes "007".
        szEcrId = szEcrId.PadLeft(3, "0"c)
        ' An engineer clerk is shown as "###" instead of a number.
        If objClerkRec.EngineerClerk Then
            szClerkID = "###"
        Else
            szClerkID = objClerkRec.ClerkID.ToString.PadLeft(3, "0"c)
        End If
        szClerkID = szClerkID.PadLeft(3, "0"c)
        szLocationCode = cGlobalOptions.GetOption.LocationCode
        szLocationCode = szLocationCode.PadLeft(4, "0"c)


        ' For example, ECR 7, clerk 12 and location "55" give "#007-012-0018-0055".
        szCode = "#" & szEcrId & "-" & szClerkID & "-0018-" & szLocationCode

        szLines(0) = szCode
        objReportView.AddLine(szLines, szFontName, lFontSize, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.CentredText, False)

        Dim dtNow As Date = Date.Now
        ' The date and short time are followed by "-X".
        szLines(0) = cUtilities.FormatDateString(dtNow, True, "/") & " " & dtNow.ToShortTimeString & "-X"
        objReportView.AddLine(szLines, szFontName, lFontSize, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.CentredText, False)

        objReportView.AddLine(Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.Divider)
        objReportView.ScrollToTop()
        objReportView.Refresh()

        Return True
    End Function

    ''' <summary>
    ''' Applies one column definition to the view and to the journal-line result, skipping whichever
    ''' of the two is Nothing.
    ''' </summary>
    Private Sub AddReportCol(ByRef objRet As cFormatJournalLineResult, ByRef objReportView As CustomControl.ReportView, ByVal lCol As Integer, ByVal objCol As CustomControl.ReportViewCol)
        If objReportView Is Nothing = False Then objReportView.ColInfo(lCol, objCol)

        If objRet Is Nothing = False Then
            objRet.ColInfo(lCol, objCol)
        End If

    End Sub

End Class
