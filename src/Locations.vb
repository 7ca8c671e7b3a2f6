' Wraps the Locations table, whose rows pair a location number with a description. cLocations sets
' up the table's program, field and index definitions in shared collections when the first
' instance is built. It feeds report printing, list views and combo boxes with rows ordered by
' location number. It keeps a shared in-memory cache of cLocationsRec copies keyed by location
' number, which FindCache loads on first use. InitStaticEntrys seeds eight default locations into
' an empty table.
Imports CustomControl

''' <summary>
''' In-memory copy of one Locations row, held in the shared cache and reused as a scratch record
''' while printing.
''' </summary>
Public Class cLocationsRec
    Public m_lLocationNo As Integer
    Public m_szDescription As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the description, so a control that displays this object as text shows the location's
    ''' name.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = m_szDescription
    End Function

    ''' <summary>
    ''' Copies from whatever row dbRec is currently on, so the recordset must be positioned on a row
    ''' whose query included LocationNo and Description.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)

        m_lLocationNo = dbRec.Fields("LocationNo")
        m_szDescription = dbRec.Fields("Description")

    End Sub

End Class

Public Class cLocations
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance and filled only by the first constructor call, so all instances
    ''' describe the table with the same collections.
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
    ''' TableName is set for every instance, but the program, field and index definitions are added
    ''' only while their shared collection is still Nothing, so only the first instance builds them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Define the database table...
        TableName = "Locations"
        RenvaDexTableName = "PosLocations"

        'Define program items...
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eLocations, "Location", "frmLocations", 0, True, False, True, True, False, True, True, False, "", True, "")
        End If

        If (m_FieldInfo Is Nothing) Then

            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            ' LocationNo is the business key used for ordering, cache keys and list item data; ID
            ' is the separate key field.
            AddField("LocationNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "LocationNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 20, False, "Description")
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            ' Index 1 on LocationNo is what PrintProgram reads through GetIndexFields(1) to choose
            ' its sort order.
            AddIndex(1, {"LocationNo"}, False)
        End If

    End Sub

    ''' <summary>
    ''' Prints a heading line, then a bold three-column header and underline, then one line per
    ''' location in index order. It returns True in every case, including when there is no view or
    ''' the query fails to open.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As ReportView, ByVal objProg As cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        Dim objLocationRec As cLocationsRec
        Dim szFields() As String
        ' Three flags, indexes 0 to 2, one for each of the three header columns.
        Dim bUnderLines(2) As Boolean

        If (objReportView Is Nothing) Then Return True

        ' One record object is reused for every row; this works because each row's values are
        ' copied into szFields before the next row overwrites the record.
        objLocationRec = New cLocationsRec

        bUnderLines(0) = True
        bUnderLines(1) = True
        bUnderLines(2) = True

        ReDim szFields(0)

        objReportView.ClearCols()
        objReportView.ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        szFields(0) = objProg.Description & " Program"
        objReportView.AddLine(szFields, "", 12, FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.ePrintHeading, False)
        Call objReportView.AddLine(Nothing, "", 8)

        objReportView.ClearCols()
        ' Three columns: number, description, and a right-aligned third column that is always left
        ' blank.
        objReportView.ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        objReportView.ColInfo(2, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        objReportView.ColInfo(3, New ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))
        ReDim szFields(2)

        szFields(0) = "No."
        szFields(1) = "Description"
        szFields(2) = ""

        objReportView.AddLine(szFields, "", , FontStyle.Bold)
        objReportView.AddUnderLine(bUnderLines, "", 0, FontStyle.Bold, True)

        Dim colIndexFields() As String
        colIndexFields = GetIndexFields(1)
        ' With index 1 defined on LocationNo, this builds "Select * From Locations Order By
        ' LocationNo".
        If (Open("Select * From " & TableName & " Order By " & colIndexFields(0), True) = True) Then
            Do While (EOF = False)

                objLocationRec.InitFromDatabase(Me)

                ReDim szFields(2)

                szFields(0) = objLocationRec.m_lLocationNo
                szFields(1) = objLocationRec.m_szDescription
                szFields(2) = ""

                objReportView.AddLine(szFields)

                MoveNext()
            Loop

            Call objReportView.AddLine(Nothing, "", 8)
            objReportView.autoCalcWidths()
        End If
        ' Runs whether or not Open succeeded.
        Close()

        Return True
    End Function

    ''' <summary>
    ''' Maps LocationNo, stored as a boxed Long, to a cLocationsRec. It stays Nothing until Cache or
    ''' UpdateCache first runs.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Converts the text key back to Long because the cache stores Long keys, and a string key
    ''' would never match one. A blank key, or a cache that was never built, does nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (szKey Is Nothing) OrElse (szKey.Length = 0) OrElse (m_Cache Is Nothing) Then Exit Sub

        Dim lKey As Long

        lKey = CLng(szKey)

        If (m_Cache.Contains(lKey)) Then
            m_Cache.Remove(lKey)
        End If

    End Sub

    ''' <summary>
    ''' The location number as text, the form RemoveCacheRec converts back to a Long key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("LocationNo")
        End Get
    End Property

    ''' <summary>
    ''' Adds or refreshes the entry for the current row. An existing entry is updated in place, so
    ''' any caller already holding that cLocationsRec sees the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKey As Long
        Dim objOptionRec As cLocationsRec

        lKey = Me.Fields("LocationNo")

        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        End If

        If (m_Cache IsNot Nothing) Then
            If (m_Cache.ContainsKey(lKey)) Then
                objOptionRec = m_Cache(lKey)
            Else
                objOptionRec = New cLocationsRec
                m_Cache.Add(lKey, objOptionRec)
            End If
            objOptionRec.InitFromDatabase(Me)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from the table. The cache is emptied first, so deleted rows do not
    ''' linger.
    ''' </summary>
    Public Overrides Sub Cache()
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If (Me.Open("Select * from " & TableName & " Order By LocationNo", True) = True) Then
            Do While (EOF = False)
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Loads the full cache on first use, then looks up by number. For example, FindCache(3)
    ''' returns the record for location 3, or Nothing if no such row exists. The Long parameter
    ''' keeps the lookup key the same type as the stored keys.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cLocationsRec
        If (m_Cache Is Nothing) Then
            Call Cache()
        End If
        If (m_Cache.ContainsKey(lOffset)) Then
            FindCache = m_Cache(lOffset)
        Else
            FindCache = Nothing
        End If
    End Function

    ''' <summary>
    ''' Fills the program list in LocationNo order with the number and description, and uses the
    ''' number as item data. Rows with a number of 0 or less are left out. The text from MakeFilter
    ''' is placed directly between the table name and ORDER BY.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim szSql As String
        Dim szOrderBy As String
        Dim objViewItem As RoundedListview.RoundedListViewItem
        Dim szFilterStr As String

        objView.ClearItems()

        szFilterStr = MakeFilter(szFilterField, szFilter)
        szOrderBy = "LocationNo"

        szSql = "SELECT LocationNo,Description FROM " & TableName & szFilterStr & " ORDER BY " & szOrderBy

        If (Open(szSql, True) = True) Then
            Do While (EOF = False)
                If (Fields(szOrderBy) > 0) Then
                    objViewItem = New RoundedListview.RoundedListViewItem
                    objViewItem.Cols(1) = Fields(szOrderBy)
                    objViewItem.Cols(2) = Fields("Description")
                    objViewItem.ItemData = Fields(szOrderBy)
                    objView.AddItem(objViewItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Same layout and the same rule of skipping numbers of 0 or less as InitProgramView, but with
    ''' no filter. It always returns True.
    ''' </summary>
    Public Function InitListView(ByVal objView As ListBoxEx) As Boolean
        Dim objViewItem As ListBoxEx.ListBoxExItem
        Dim szSql As String

        objView.Items.Clear()
        szSql = "SELECT LocationNo,Description FROM " & TableName & " ORDER BY LocationNo"
        If (Me.Open(szSql, False) = True) Then
            Do While (EOF = False)
                If (Fields("LocationNo") > 0) Then
                    objViewItem = New ListBoxEx.ListBoxExItem
                    objViewItem.Cols(1) = Me.Fields("LocationNo")
                    objViewItem.Cols(2) = Fields("Description")
                    objViewItem.ItemData = Fields("LocationNo")
                    objView.Items.Add(objViewItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds an optional "none" entry whose number and item data are 0, followed by every location,
    ''' with no skipping of numbers of 0 or less. szNoneText must not be Nothing, because its Length
    ''' is read; pass an empty string to leave the entry out.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        Dim objComboItem As ComboBoxExItem

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 40)
        objCombo.AddCol(2, 400)

        If (szNoneText.Length > 0) Then
            objComboItem = New ComboBoxExItem
            objComboItem.Cols(1) = 0
            objComboItem.Cols(2) = szNoneText
            objComboItem.ItemData = 0
            objCombo.Items.Add(objComboItem)
        End If

        If (Open("SELECT LocationNo,Description FROM " & TableName & " ORDER BY LocationNo", True) = True) Then

            Do While (EOF = False)

                objComboItem = New ComboBoxExItem
                objComboItem.Cols(1) = Fields("LocationNo")
                objComboItem.Cols(2) = Fields("Description")
                objComboItem.ItemData = Fields("LocationNo")
                objCombo.Items.Add(objComboItem)

                MoveNext()
            Loop
        End If

        Close()
        objCombo.EndUpdate()

    End Sub

    ''' <summary>
    ''' Same as the ComboBoxEx overload apart from a narrower first column.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx2, ByVal szNoneText As String)
        Dim objComboItem As ComboBoxExItem

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)

        If (szNoneText.Length > 0) Then
            objComboItem = New ComboBoxExItem
            objComboItem.Cols(1) = 0
            objComboItem.Cols(2) = szNoneText
            objComboItem.ItemData = 0
            objCombo.Items.Add(objComboItem)
        End If

        If (Open("SELECT LocationNo,Description FROM " & TableName & " ORDER BY LocationNo", True) = True) Then

            Do While (EOF = False)

                objComboItem = New ComboBoxExItem
                objComboItem.Cols(1) = Fields("LocationNo")
                objComboItem.Cols(2) = Fields("Description")
                objComboItem.ItemData = Fields("LocationNo")
                objCombo.Items.Add(objComboItem)

                MoveNext()
            Loop
        End If

        Close()
        objCombo.EndUpdate()

    End Sub

    ''' <summary>
    ''' Only when the table has no rows, this adds locations 1 to 8 described as "Location 1" and so
    ''' on. A separate instance does the work so this instance's recordset is left untouched. Each
    ''' number is checked with Find before adding, and the recordset is closed on every pass.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        Dim objLocation As cLocations
        Dim lIndex As Integer

        'If there are no entrys, add 8 locations...
        If (GetRecordCount("") = 0) Then
            objLocation = New cLocations
            For lIndex = 1 To 8
                If (objLocation.Find("LocationNo = " & lIndex, False) = False) Then
                    objLocation.AddNew()
                    objLocation.Fields("LocationNo") = lIndex
                    objLocation.Fields("Description") = "Location " & lIndex
                    objLocation.Update()
                End If
                objLocation.Close()
            Next lIndex
        End If

    End Sub
End Class
