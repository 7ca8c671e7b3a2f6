' Stands in for the CustomControl Windows Forms controls library (not to be had): the report
' view that keeps a report's columns and lines for showing and printing.
Namespace CustomControl

    ''' <summary>
    ''' Layout of one report column: left edge (-1 places it after the previous column), width
    ''' (0 lets autoCalcWidths size it), alignment and font.
    ''' </summary>
    Public Class ReportViewCol

        Private m_eAlignment As System.Drawing.StringAlignment
        Public Left As Single
        Public Width As Single
        Public FontSize As Single
        Public FontName As String
        Public FontColour As Color = Color.Black
        Public StringFormat As StringFormatFlags = 0

        Public Sub New(ByVal fLeft As Single, ByVal fWidth As Single, ByVal eAlignment As System.Drawing.StringAlignment, ByVal fFontSize As Single, ByVal szFontName As String)
            Left = fLeft
            Width = fWidth
            m_eAlignment = eAlignment
            FontSize = fFontSize
            FontName = szFontName
        End Sub

        ''' <summary>
        ''' The column's alignment. Typed as System.Drawing.StringAlignment so that
        ''' StringAlignment.Near means the same enum value wherever this member is in scope.
        ''' </summary>
        Public ReadOnly Property StringAlignment() As System.Drawing.StringAlignment
            Get
                Return m_eAlignment
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One line of a report: the texts per column with the font and line type it was added with.
    ''' </summary>
    Public Class ReportViewLine

        ''' <summary>How a report line is shown and printed; values combine with Or.</summary>
        <Flags()>
        Public Enum enumPrinterLineTypes As Long
            eNormal = 0
            plNormal = 1L << 0
            plSale = 1L << 1
            plSpacer = 1L << 2
            plTextOnly = 1L << 3
            Text = 1L << 4
            Blank = 1L << 5
            CRLF = 1L << 6
            Divider = 1L << 7
            HorizontalLine = 1L << 8
            SingleDashes = 1L << 9
            CentredText = 1L << 10
            eCentredText = 1L << 11
            eLeftText = 1L << 12
            eLineCenter = 1L << 13
            eLineEdsBoth = 1L << 14
            eLineNoFormfeed = 1L << 15
            eNoUnderLine = 1L << 16
            eBoth = 1L << 17
            eAlwaysPrinted = 1L << 18
            ePrintedOnFirstPage = 1L << 19
            eHeading = 1L << 20
            ePrintHeading = 1L << 21
            ReportHeading = 1L << 22
            eTitle = 1L << 23
            ePrinterFlushColumns = 1L << 24
            ePrinterEndTable = 1L << 25
            ePrinterNewLine = 1L << 26
            ImmediatePrintLine = 1L << 27
            AutoColumnWidths = 1L << 28
            StandardFooterWithLine = 1L << 29
            StandardFooterWithLineAsLong = 1L << 30
            A3_Small_DQV1V2 = 1L << 31
            PluStockItem = 1L << 32
            r8cpi = 1L << 33
            eOn2Bar_LargeTxt = 1L << 34
            eCol1NoBounds = 1L << 35
            eColsCelss = 1L << 36
            _emptylinecells = 1L << 37
            eEnter = 1L << 38
            eedtField = 1L << 39
        End Enum

        Public m_arrText As String()
        Public m_arrAlign As System.Drawing.StringAlignment()
        Public m_arrUnderLine As Boolean()
        Public m_szFontName As String
        Public m_iFontSize As Integer
        Public m_eStyle As FontStyle
        Public m_Colour As Color
        Public m_eLineType As enumPrinterLineTypes
        Public m_bIsJournalData As Boolean
        Public m_szCurrencySymbol As String = String.Empty

    End Class

    ''' <summary>
    ''' A report on screen: the columns set by ColInfo and the heading, text and underline lines
    ''' added in order, kept so they can be shown, scrolled and printed.
    ''' </summary>
    Public Class ReportView
        Inherits UserControl

        Public Enum enumColTypes
            eDefault = 0
        End Enum

        Public Const PRINTER_LINE_FORMFEED_OPEN As ReportViewLine.enumPrinterLineTypes = CType(1L << 40, ReportViewLine.enumPrinterLineTypes)
        Public Const PRINTER_LINE_FORMFEED_CLOSE As ReportViewLine.enumPrinterLineTypes = CType(1L << 41, ReportViewLine.enumPrinterLineTypes)
        Public Const PRINTER_LINE_REJECT_ON_EJECT As ReportViewLine.enumPrinterLineTypes = CType(1L << 42, ReportViewLine.enumPrinterLineTypes)

        Private ReadOnly m_dictCols As New SortedDictionary(Of Integer, ReportViewCol)
        Public ReadOnly Lines As New List(Of ReportViewLine)
        Private m_iHeadingLines As Integer = 0

        Public ShowScrollKeys As Boolean

        ''' <summary>Sets the layout of column iCol (from 1).</summary>
        Public Sub ColInfo(ByVal iCol As Integer, ByVal objCol As ReportViewCol)
            m_dictCols(iCol) = objCol
        End Sub

        ''' <summary>
        ''' The columns by number, so that ColInfo(iCol) = objCol sets a column as ColInfo(iCol,
        ''' objCol) does.
        ''' </summary>
        Public Function ColInfo() As SortedDictionary(Of Integer, ReportViewCol)
            Return m_dictCols
        End Function

        Public Sub ClearCols()
            m_dictCols.Clear()
        End Sub

        Public Sub ClearReport()
            Lines.Clear()
            m_iHeadingLines = 0
        End Sub

        Public ReadOnly Property HeadingLines() As Integer
            Get
                Return m_iHeadingLines
            End Get
        End Property

        Public ReadOnly Property ViewWidth() As Integer
            Get
                Return ClientSize.Width
            End Get
        End Property

        Public Property ReportVisible() As Boolean
            Get
                Return Visible
            End Get
            Set(ByVal Value As Boolean)
                Visible = Value
            End Set
        End Property

        Public Sub AddHeading(ByVal szText As String, ByVal szFontName As String)
            AddLine(New String() {szText}, szFontName, -1, FontStyle.Bold, Color.Black, ReportViewLine.enumPrinterLineTypes.ReportHeading, False)
            m_iHeadingLines += 1
        End Sub

        Public Sub AddLine(Optional ByVal arrText As String() = Nothing, Optional ByVal szFontName As String = "", Optional ByVal iFontSize As Integer = -1, Optional ByVal eStyle As FontStyle = FontStyle.Regular, Optional ByVal objColour As Color = Nothing, Optional ByVal eLineType As ReportViewLine.enumPrinterLineTypes = ReportViewLine.enumPrinterLineTypes.eNormal, Optional ByVal bIsJournalData As Boolean = False)
            AddLine(arrText, Nothing, szFontName, iFontSize, eStyle, objColour, eLineType, bIsJournalData)
        End Sub

        Public Sub AddLine(ByVal arrText As String(), ByVal eLineType As ReportViewLine.enumPrinterLineTypes, Optional ByVal szCurrencySymbol As String = "")
            AddLine(arrText, String.Empty, -1, FontStyle.Regular, Color.Black, eLineType, False)
            Lines(Lines.Count - 1).m_szCurrencySymbol = szCurrencySymbol
        End Sub

        ''' <summary>Adds a line whose texts take the alignments in arrAlign, column by column.</summary>
        Public Sub AddLine(ByVal arrText As String(), ByVal arrAlign As System.Drawing.StringAlignment(), ByVal szFontName As String, ByVal iFontSize As Integer, ByVal eStyle As FontStyle, ByVal objColour As Color, ByVal eLineType As ReportViewLine.enumPrinterLineTypes, ByVal bIsJournalData As Boolean)
            Dim objLine As New ReportViewLine
            ' Callers reuse one text array from line to line, so each line keeps its own copy.
            objLine.m_arrText = If(arrText Is Nothing, Nothing, CType(arrText.Clone(), String()))
            objLine.m_arrAlign = arrAlign
            objLine.m_szFontName = If(String.IsNullOrEmpty(szFontName), Font.Name, szFontName)
            objLine.m_iFontSize = If(iFontSize > 0, iFontSize, CInt(Font.Size))
            objLine.m_eStyle = eStyle
            objLine.m_Colour = If(objColour.IsEmpty, Color.Black, objColour)
            objLine.m_eLineType = eLineType
            objLine.m_bIsJournalData = bIsJournalData
            Lines.Add(objLine)
            RoundedListview.SafeInvalidateControl(Me)
        End Sub

        ''' <summary>Adds a line that underlines the columns whose flag in arrUnderLine is True.</summary>
        Public Sub AddUnderLine(ByVal arrUnderLine As Boolean(), Optional ByVal szFontName As String = "", Optional ByVal iFontSize As Integer = 0, Optional ByVal eStyle As FontStyle = FontStyle.Regular, Optional ByVal bAlwaysPrinted As Boolean = True)
            AddLine(Nothing, szFontName, iFontSize, eStyle, Color.Black, If(bAlwaysPrinted, ReportViewLine.enumPrinterLineTypes.eAlwaysPrinted, ReportViewLine.enumPrinterLineTypes.eNormal), False)
            Lines(Lines.Count - 1).m_arrUnderLine = arrUnderLine
        End Sub

        ''' <summary>
        ''' Sizes every column added with width 0 to its widest text and places columns added with
        ''' left -1 straight after the previous one.
        ''' </summary>
        Public Sub autoCalcWidths()
            Dim fLeft As Single = 0
            For Each objEntry As KeyValuePair(Of Integer, ReportViewCol) In m_dictCols
                Dim objCol As ReportViewCol = objEntry.Value
                If objCol.Width <= 0 Then
                    For Each objLine As ReportViewLine In Lines
                        If objLine.m_arrText IsNot Nothing AndAlso objEntry.Key <= objLine.m_arrText.Length Then
                            Using objFont As New Font(objLine.m_szFontName, objLine.m_iFontSize, objLine.m_eStyle)
                                objCol.Width = Math.Max(objCol.Width, TextRenderer.MeasureText(If(objLine.m_arrText(objEntry.Key - 1), String.Empty), objFont).Width)
                            End Using
                        End If
                    Next
                End If
                If objCol.Left < 0 Then objCol.Left = fLeft
                fLeft = objCol.Left + objCol.Width
            Next
        End Sub

        Public Sub ScrollToTop()
            AutoScrollPosition = Point.Empty
        End Sub

    End Class

End Namespace
