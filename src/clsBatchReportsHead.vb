''' <summary>
''' Holds one BatchReportsHead row in memory (cBatchReportsHeadRec) and wraps the table itself
''' (cBatchReportsHead). InitFromDatabase copies the current row of an open recordset into the
''' record. The getters of the record add defaults: a generated description, at least one print
''' copy, and a Z reset that only counts on a Z-clear level. cBatchReportsHead builds its Shared
''' field, program and index collections on first construction, like the detail table. It fills
''' combos, list views and program views from ReportNo and Description, and PrintProgram reuses one
''' record object while walking every row into a printed listing. InitCombo, InitProgramView and the
''' ListBoxEx overload of InitListView skip reports numbered 0 or below; the ListView overload and
''' PrintProgram list every row.
''' </summary>
Public Class cBatchReportsHeadRec
    ''' <summary>
    ''' Also supplies the number in the generated Description when no text is stored.
    ''' </summary>
    Public m_lReportNo As Long
    Private m_szDescription As String
    Public m_lLevelNo As Integer
    Public m_bZClearLevel As Boolean
    ''' <summary>
    ''' Set by InitFromDatabase from the integer ViewType column without any range check.
    ''' </summary>
    Public m_eViewType As cBatchReportsHead.eNumViewTypes
    Public m_bConsolidate As Boolean
    Public m_bCashdec As Boolean
    Public m_iCashDrawer As Integer
    Public m_bNoTerminalSelection As Boolean
    Public m_bShowDateOnHeader As Boolean
    Private m_bCheckForOpenTracks As Boolean
    Private m_bCheckForOpenDeposits As Boolean
    Public m_lSelectLocation As Long
    Private m_bZResetAllReports As Boolean
    ''' <summary>
    ''' Declared Integer despite its prefix; read through PrintReportCopies, which raises values
    ''' below 1.
    ''' </summary>
    Private m_lPrintReportCopies As Integer
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, until InitFromDatabase overwrites it.
    ''' </summary>
    Private m_szEmailReportTo As String = String.Empty
    Private m_bCheckForUnallocatedTables As Boolean
    Private m_bSendToRenvaDex As Boolean
    Private m_bDontAllowIfOpenTracks As Boolean
    Private m_bDontAllowIfOpenWastageEntrys As Boolean

    ''' <summary>
    ''' Blank text falls back to a generated name: report 7 with Nothing or "" stored reads as
    ''' "Batch Report 7". Because the setter stores the value unchanged, assigning "" brings the
    ''' generated name back.
    ''' </summary>
    Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                Return "Batch Report " & m_lReportNo
            ElseIf m_szDescription.Length = 0 Then
                Return "Batch Report " & m_lReportNo
            Else
                Return m_szDescription
            End If
        End Get
        Set(ByVal Value As String)
            m_szDescription = Value
        End Set
    End Property

    Public Property CheckForOpenTracks() As Boolean
        Get
            Return m_bCheckForOpenTracks
        End Get
        Set(ByVal Value As Boolean)
            m_bCheckForOpenTracks = Value
        End Set
    End Property

    Public Property CheckForOpenDeposits() As Boolean
        Get
            Return m_bCheckForOpenDeposits
        End Get
        Set(ByVal Value As Boolean)
            m_bCheckForOpenDeposits = Value
        End Set
    End Property

    Public Property DontAllowIfOpenWastageEntrys() As Boolean
        Get
            Return m_bDontAllowIfOpenWastageEntrys
        End Get
        Set(ByVal Value As Boolean)
            m_bDontAllowIfOpenWastageEntrys = Value
        End Set
    End Property

    Public Property DontAllowIfOpenTracks() As Boolean
        Get
            Return m_bDontAllowIfOpenTracks
        End Get
        Set(ByVal Value As Boolean)
            m_bDontAllowIfOpenTracks = Value
        End Set
    End Property

    Public Property SendToRenvaDex() As Boolean
        Get
            Return m_bSendToRenvaDex
        End Get
        Set(ByVal Value As Boolean)
            m_bSendToRenvaDex = Value
        End Set
    End Property

    Public Property EMailReportTo() As String
        Get
            Return m_szEmailReportTo
        End Get
        Set(ByVal Value As String)
            m_szEmailReportTo = Value
        End Set
    End Property

    Public Property CheckForUnallocatedTables() As Boolean
        Get
            Return m_bCheckForUnallocatedTables
        End Get
        Set(ByVal Value As Boolean)
            m_bCheckForUnallocatedTables = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter writes back as well as reads: a stored 0 or -2 becomes 1 and stays 1, while a
    ''' stored 3 is returned as 3.
    ''' </summary>
    Public Property PrintReportCopies() As Integer
        Get
            If m_lPrintReportCopies < 1 Then
                m_lPrintReportCopies = 1
            End If
            Return m_lPrintReportCopies
        End Get
        Set(ByVal Value As Integer)
            m_lPrintReportCopies = Value
        End Set
    End Property

    ''' <summary>
    ''' Has no setter and is filled only by InitFromDatabase; it reads False whenever m_bZClearLevel
    ''' is False, whatever the stored flag.
    ''' </summary>
    Public ReadOnly Property ZResetAllReports() As Boolean
        Get
            If m_bZClearLevel Then
                Return m_bZResetAllReports
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' ZResetAllReports can be True only when m_bZClearLevel is True, so the result always equals
    ''' m_bZClearLevel.
    ''' </summary>
    Public ReadOnly Property DoesZClear() As Boolean
        Get
            If ZResetAllReports Then
                Return True
            ElseIf m_bZClearLevel Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies the row the recordset is currently on, so the caller must have it positioned on a
    ''' record. The column names must match the fields registered in cBatchReportsHead.New. ZCount
    ''' and XCount are not read.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Me.m_lReportNo = dbRec.LongValue("ReportNo")
        Me.m_szDescription = dbRec.StringValue("Description")
        ' Reads the raw field and relies on implicit conversion to Integer, unlike the typed
        ' getters used for the other columns.
        Me.m_lLevelNo = dbRec.Fields("LevelNo")
        Me.m_bZClearLevel = dbRec.BoolValue("ZClearLevel")
        Me.m_eViewType = dbRec.IntValue("ViewType")
        Me.m_bConsolidate = dbRec.BoolValue("Consolidate")
        Me.m_bCashdec = dbRec.BoolValue("Cashdec")
        Me.m_iCashDrawer = dbRec.IntValue("CashDrawer")
        Me.m_bNoTerminalSelection = dbRec.BoolValue("NoTerminalSelection")
        Me.m_bShowDateOnHeader = dbRec.BoolValue("ShowDateOnHeader")
        Me.m_bCheckForOpenTracks = dbRec.BoolValue("CheckForOpenTracks")
        Me.m_bCheckForOpenDeposits = dbRec.BoolValue("CheckForOpenDeposits")
        Me.m_lSelectLocation = dbRec.LongValue("SelectLocation")
        Me.m_bZResetAllReports = dbRec.BoolValue("ZResetAllReports")
        Me.m_lPrintReportCopies = dbRec.IntValue("PrintReportCopies")
        Me.m_szEmailReportTo = dbRec.StringValue("EmailReportTo")
        Me.m_bCheckForUnallocatedTables = dbRec.BoolValue("CheckForUnallocatedTables")
        Me.m_bSendToRenvaDex = dbRec.BoolValue("SendToRenvaDex")

        Me.m_bDontAllowIfOpenTracks = dbRec.BoolValue("DontAllowIfOpenTracks")
        Me.m_bDontAllowIfOpenWastageEntrys = dbRec.BoolValue("DontAllowIfOpenWastageEntrys")
    End Sub

End Class

Public Class cBatchReportsHead
    Inherits cRecordset

    ''' <summary>
    ''' Shared like the detail class: built by the first constructor and returned by the overridden
    ''' properties for every instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Sets the table name and fills each Shared collection only while it is still Nothing, so the
    ''' work happens once for the whole class.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        Me.TableName = "BatchReportsHead"


        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            Me.AddProg(cProgramItems.enumProgramOptions.eBatchReports, "Batch Reports", "frmBatchReports", 0, True, True, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()

            ' Twenty-three fields starting with the key ID, among them ZCount and XCount, which
            ' the record class does not load.
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("ReportNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "ReportNo")
            Me.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            Me.AddField("LevelNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LevelNo")
            Me.AddField("ZClearLevel", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ZClearLevel")
            Me.AddField("ViewType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ViewType")
            Me.AddField("Consolidate", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Consolidate")
            Me.AddField("ZCount", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ZCount")
            Me.AddField("XCount", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "XCount")
            Me.AddField("Cashdec", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Cashdec")
            Me.AddField("CashDrawer", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CashDrawer")
            Me.AddField("NoTerminalSelection", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "NoTerminalSelection")
            Me.AddField("ShowDateOnHeader", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ShowDateOnHeader")
            Me.AddField("CheckForOpenTracks", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "CheckForOpenTracks")
            Me.AddField("SelectLocation", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "SelectLocation")
            Me.AddField("ZResetAllReports", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ZResetAllReports")
            Me.AddField("PrintReportCopies", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "PrintReportCopies")
            Me.AddField("EmailReportTo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, "EmailReportTo")
            Me.AddField("CheckForUnallocatedTables", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "CheckForUnallocatedTables")
            Me.AddField("SendToRenvaDex", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "SendToRenvaDex")
            Me.AddField("DontAllowIfOpenTracks", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "DontAllowIfOpenTracks")
            Me.AddField("DontAllowIfOpenWastageEntrys", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "DontAllowIfOpenWastageEntrys")
            Me.AddField("CheckForOpenDeposits", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "CheckForOpenDeposits")
        End If

        ' Index 1 is ReportNo alone; PrintProgram reads it back through GetIndexFields(1) to
        ' choose its sort column.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim Fields(0) As String
            Fields(0) = "ReportNo"
            AddIndex(1, Fields, False)
        End If

    End Sub

    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' Column 1 is sized to fit "999". szNoneText must not be Nothing because its Length is read.
    ''' When it is non-empty, a row valued 0 is added first, which cannot clash with a real report
    ''' because only ReportNo values above 0 are added. Close and EndUpdate run whether or not Open
    ''' succeeded.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        objCombo.AddCol(1, CInt(objCombo.GetCharWidth("999", -1, FontStyle.Regular)))
        objCombo.AddCol(2, 400)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        Dim itm As CustomControl.ComboBoxExItem
        If szNoneText.Length > 0 Then
            itm = New CustomControl.ComboBoxExItem
            itm(1) = 0
            itm(2) = szNoneText
            itm.ItemData = 0
            itm.ItemData2 = 0
            objCombo.Items.Add(itm)
        End If
        If Me.Open("Select ReportNo,Description From " & TableName & " ORDER BY ReportNo", True) Then
            Do While Me.EOF = False
                If Me.LongValue("ReportNo") > 0 Then
                    itm = New CustomControl.ComboBoxExItem
                    itm(1) = Me.LongValue("ReportNo")
                    itm(2) = Me.StringValue("Description")
                    itm.ItemData = Me.LongValue("ReportNo")
                    objCombo.Items.Add(itm)
                End If
                Me.MoveNext()
            Loop
        End If
        Me.Close()
        objCombo.EndUpdate()
    End Sub
    ''' <summary>
    ''' A positive number becomes the criterion "ReportNo=" &amp; number, so Find(5) searches with
    ''' "ReportNo=5"; zero or a negative number passes an empty criterion instead.
    ''' </summary>
    Public Overloads Function Find(ByVal lReportNo As Long) As Boolean
        If lReportNo > 0 Then
            Find = MyBase.Find("ReportNo=" & lReportNo, False)
        Else
            Find = MyBase.Find("", False)
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the view from ReportNo and Description. The MakeFilter result is joined straight
    ''' after the table name, and rows numbered 0 or below are skipped. lProgNo and szAppPath are
    ''' not used.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim szFilterText As String
        Dim szSortBy As String
        Dim itm As CustomControl.RoundedListview.RoundedListViewItem

        objView.ClearItems()

        szFilterText = MakeFilter(szFilterField, szFilter)

        szSortBy = "ReportNo"

        If Open("SELECT ReportNo,Description FROM " & TableName & szFilterText & " ORDER BY " & szSortBy, True) Then
            While Me.EOF = False
                If Me.LongValue(szSortBy) > 0 Then
                    itm = New CustomControl.RoundedListview.RoundedListViewItem
                    itm(1, 1) = Me.LongValue(szSortBy)
                    itm(2, 1) = Me.StringValue("Description")
                    itm.ItemData = Me.LongValue(szSortBy)
                    objView.AddItem(itm)
                End If
                Me.MoveNext()
            End While
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Sets OrderBy before Find so the rows come back by ReportNo. Unlike the other fillers, this
    ''' one lists every row, including a ReportNo of 0.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView)
        Dim szDesc As String
        objView.BeginUpdate()
        objView.Items.Clear()
        Me.OrderBy = "ReportNo"
        If Me.Find("", True) Then
            Do While Me.EOF = False
                szDesc = Me.StringValue("Description")
                Dim itm As New ListViewItem()
                itm.Text = Me.LongValue("ReportNo")
                itm.Tag = Me.LongValue("ReportNo")
                itm.SubItems.Add(szDesc)
                objView.Items.Add(itm)
                Me.MoveNext()
            Loop
            Me.Close()
        End If
        objView.EndUpdate()
    End Sub

    ''' <summary>
    ''' A Nothing view gives True without output. Otherwise it builds a heading, a three-column
    ''' header with an underline and one line per table row sorted by the first index field; the
    ''' result is True in every case.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        If objReportView IsNot Nothing Then
            Dim objReportHead As New cBatchReportsHeadRec
            Dim szData() As String
            ' One flag per column, passed to AddUnderLine for the three header columns.
            Dim bShowTotals(2) As Boolean
            bShowTotals(0) = True
            bShowTotals(1) = True
            bShowTotals(2) = True

            ReDim szData(0)
            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))

            szData(0) = objProg.Description & " Program"
            objReportView.AddLine(szData, String.Empty, 12, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eHeading, False)

            objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eBoth, False)
            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))
            ReDim szData(2)
            szData(0) = "No."
            szData(1) = "Description"
            szData(2) = "LevelNo"

            objReportView.AddLine(szData, String.Empty, -1, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eBoth, False)
            objReportView.AddUnderLine(bShowTotals, String.Empty, 0, FontStyle.Bold, True)

            Dim arrStr() As String
            ' Returns the columns of index 1, whose first entry is ReportNo.
            arrStr = GetIndexFields(1)

            If Me.Open("Select * From " & TableName & " Order By " & arrStr(0), True) Then
                While Me.EOF = False
                    ' The same record object is reused for every row. InitFromDatabase overwrites
                    ' all of its fields, and Description supplies the generated name for blank
                    ' rows.
                    Call objReportHead.InitFromDatabase(Me)
                    ReDim szData(2)
                    szData(0) = objReportHead.m_lReportNo
                    szData(1) = objReportHead.Description
                    szData(2) = objReportHead.m_lLevelNo
                    objReportView.AddLine(szData, String.Empty, -1, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eBoth, False)
                    MoveNext()
                End While
                objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eBoth, False)
                objReportView.autoCalcWidths()
            End If
            Close()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same listing as InitProgramView but for a ListBoxEx, with the table name written into the
    ''' query. Rows numbered 0 or below are skipped, and the result is True whether or not Open
    ''' succeeded.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        Dim itm As CustomControl.ListBoxEx.ListBoxExItem

        objView.Items.Clear()

        If Me.Open("SELECT ReportNo,Description FROM BatchReportsHead ORDER BY ReportNo", False) Then
            Do While Me.EOF = False
                If Me.LongValue("ReportNo") > 0 Then
                    itm = New CustomControl.ListBoxEx.ListBoxExItem
                    itm(1, 1) = Me.LongValue("ReportNo")
                    itm(2, 1) = Me.StringValue("Description")
                    itm.ItemData = Me.LongValue("ReportNo")
                    objView.Items.Add(itm)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Values read from the ViewType column through InitFromDatabase; a stored value outside 0 to 3
    ''' is kept as it is.
    ''' </summary>
    Public Enum eNumViewTypes
        eBoth = 0
        eScreenOnly = 1
        ePrinterOnly = 2
        eUserChoice = 3
    End Enum
End Class
