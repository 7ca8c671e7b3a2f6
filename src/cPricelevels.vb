''' <summary>
''' Maps the PriceLevels table onto the shared cRecordset machinery. The constructor registers one
''' program entry, four fields and one index in shared collections, and the three property overrides
''' hand those collections back. A shared Hashtable keyed by Long PriceLevelNo holds one
''' cPriceLevelsRec per row: Cache rebuilds it, UpdateCache refreshes one row, FindCache and
''' GetCache build it on first use, and RemoveCacheRec drops one entry. The other methods each open
''' their own query, walk it with EOF and MoveNext, and close it. They fill a report, a combo, list
''' controls or a list view, save one record, seed the default level or look up a description.
''' </summary>
Public Class cPricelevels

    Inherits cRecordset


#Region "Fields & Collections"

    ''' <summary>
    ''' Field definitions shared by all instances; the first constructor call fills it and later
    ''' instances reuse it.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection

    ''' <summary>
    ''' Program registration, likewise filled once by the first constructor call.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection

    ''' <summary>
    ''' Index definitions; index 1 on PriceLevelNo is what PrintProgram sorts by through
    ''' GetIndexFields(1).
    ''' </summary>
    Private Shared m_CollIndexes As cCollection


#End Region

#Region "Table requirements"

    ''' <summary>
    ''' All three overrides return the shared collections built in New, so every instance reports
    ''' the same definitions.
    ''' </summary>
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

#End Region

#Region "Cache"

    ''' <summary>
    ''' Keys are PriceLevelNo boxed as Long; a boxed Integer or String key never equals a boxed
    ''' Long, which is why FindCache takes a Long and RemoveCacheRec converts its key to Long.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Rebuilds the whole cache from the table in PriceLevelNo order; an existing Hashtable is
    ''' cleared rather than replaced.
    ''' </summary>
    Public Overrides Sub Cache()
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable()
        Else
            m_Cache.Clear()
        End If
        ' If the query fails the cache stays empty but not Nothing, so FindCache and GetCache will
        ' not try to load it again until Cache is called.
        If (Me.Open("Select * from " + Me.TableName + " order by PriceLevelNo", True) = True) Then
            Do While (Me.EOF() = False)
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes a title line, a three-column header with underline and one line per price level;
    ''' returns True in every case, including when objReportView is Nothing and nothing is written.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cRecordset.cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        If (objReportView Is Nothing = False) Then
            Dim objRec As New cPriceLevelsRec
            ' One flag per header column, all set, passed to AddUnderLine.
            Dim bLineType(2) As Boolean
            bLineType(0) = True
            bLineType(1) = True
            bLineType(2) = True
            ' One element for the title; it is ReDim'd to three for the header and again for each
            ' data row, so no value carries over from the previous line.
            Dim szFields(0) As String

            '* Title
            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            szFields(0) = objProg.Description + " Program"
            objReportView.AddLine(szFields, String.Empty, 12, FontStyle.Bold, Nothing, CType(6, CustomControl.ReportViewLine.enumPrinterLineTypes), False)
            objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.r8cpi, False)
            '* Table Info
            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            ' The third column is right-aligned and is only ever filled with empty text.
            objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))
            ReDim szFields(2)
            szFields(0) = "No."
            szFields(1) = "Description"
            szFields(2) = String.Empty
            objReportView.AddLine(szFields, String.Empty, -1, FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.r8cpi, False)
            objReportView.AddUnderLine(bLineType, String.Empty, 0, FontStyle.Bold, True)
            Dim iIndexNo As Integer = 1
            ' Index 1 is defined in New as PriceLevelNo alone, so rows come out in ascending level
            ' number.
            Dim szSortFields() As String = Me.GetIndexFields(iIndexNo)
            If (Me.Open("Select * From " + Me.TableName + " Order By " + szSortFields(0), True) = True) Then
                Do While (Me.EOF = False)
                    ' The same cPriceLevelsRec is reinitialised for each row, and its values are
                    ' read before moving to the next.
                    objRec.InitFromDatabase(Me)
                    ReDim szFields(2)
                    szFields(0) = CStr(objRec.m_PriceLevelNo)
                    szFields(1) = objRec.Description
                    szFields(2) = String.Empty
                    objReportView.AddLine(szFields, String.Empty, -1, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.r8cpi, False)
                    Me.MoveNext()
                Loop
                objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.r8cpi, False)
                ' Column widths are computed only after every line has been added.
                objReportView.autoCalcWidths()
            End If
            Me.Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the cached record for a level number, building the cache on first use; an unknown
    ''' number gives Nothing, e.g. FindCache(7) when the table holds only level 1.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cPriceLevelsRec
        If (m_Cache Is Nothing) Then Me.Cache()
        If (m_Cache.ContainsKey(lOffset) = True) Then
            Return m_Cache(lOffset)
        End If
        Return Nothing
    End Function

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        ' Does nothing for a null or empty key or before the cache exists; the key must be numeric
        ' text such as CacheKey produces, since CLng throws InvalidCastException for text like
        ' abc.
        If (szKey Is Nothing = False AndAlso szKey.Length > 0 AndAlso m_Cache Is Nothing = False) Then
            ' Converted to Long because entries are stored under Long keys; the raw string would
            ' never match.
            Dim lOffset As Long = CLng(szKey)
            If (m_Cache.Contains(lOffset) = True) Then
                m_Cache.Remove(lOffset)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The current row's PriceLevelNo as text, the form RemoveCacheRec expects.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CStr(Me.Fields("PriceLevelNo", Nothing))
        End Get
    End Property

    ''' <summary>
    ''' Adds or refreshes the entry for the row the recordset is on, so the caller must have it
    ''' positioned on a row, as Cache does inside its EOF loop.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lNo As Long = CLng(Me.Fields("PriceLevelNo", Nothing))
        '*
        If (m_Cache Is Nothing) Then m_Cache = New Hashtable()
        Dim objRec As cPriceLevelsRec
        If (m_Cache Is Nothing = False) Then
            ' An existing entry is reinitialised instead of added again, because Hashtable.Add
            ' throws ArgumentException on a duplicate key.
            If (m_Cache.ContainsKey(lNo) = True) Then
                objRec = m_Cache(lNo)
            Else
                objRec = New cPriceLevelsRec
                m_Cache.Add(lNo, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If
    End Sub

#End Region

#Region "InitStaticEntries"

    ''' <summary>
    ''' Seeds level 1 as Normal only when the table has no rows at all; a table with any rows, even
    ''' without level 1, is left unchanged.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        If (Me.GetRecordCount("") = 0) Then

            '* Add static entrys
            Dim objRec As New cPricelevels
            If (objRec.Find("PriceLevelNo=1", False) = False) Then
                objRec.AddNew()
                objRec.Fields("PriceLevelNo", Nothing) = 1
                objRec.Fields("Description", Nothing) = "Normal"
                objRec.Update()
            End If
            objRec.Close()
        End If
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Inserts or updates the row for objRec.m_PriceLevelNo and writes its description; returns
    ''' Update's result, or False without touching the table when objRec is Nothing or its number is
    ''' 0 or below.
    ''' </summary>
    Public Function Save(ByVal objRec As cPriceLevelsRec) As Boolean
        Dim Ok As Boolean = False
        If (objRec Is Nothing = False) Then
            If (objRec.m_PriceLevelNo > 0) Then
                ' An existing row is edited in place; PriceLevelNo is only written for a new row,
                ' so an existing row's number is never changed here.
                If (Me.Find("PriceLevelNo=" + CStr(objRec.m_PriceLevelNo), False) = True) Then
                    Me.Edit()
                Else
                    Me.AddNew()
                    Me.Fields("PriceLevelNo", Nothing) = objRec.m_PriceLevelNo
                End If
                Me.Fields("Description", Nothing) = objRec.Description

                Ok = Me.Update()
                ' The recordset is closed after Update whichever branch ran, so each Save starts
                ' from a fresh Find.
                Me.Close()
            End If
        End If
        Return Ok
    End Function

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Table names are set on every instance, but the program, field and index collections are
    ''' built only while still Nothing, so only the first instance creates them.
    ''' </summary>
    Public Sub New()
        Me.TableName = "PriceLevels"
        Me.RenvaDexTableName = "PLUPriceLevels"

        If (m_CollProgramInfo Is Nothing = True) Then

            m_CollProgramInfo = New cCollection

            '* Main Options 
            AddProg(cProgramItems.enumProgramOptions.ePriceLevels, "Price Levels", "frmPriceLevels", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)

        End If


        '* Fields
        If (m_FieldInfo Is Nothing = True) Then

            m_FieldInfo = New cCollection

            ' ID is the key field, PriceLevelNo is numeric with width 6 and Description is limited
            ' to 40 characters.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PriceLevelNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "PriceLevel")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("Disabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Disabled")

        End If

        '* Indexes
        If (m_CollIndexes Is Nothing = True) Then

            m_CollIndexes = New cCollection

            Dim szFields(0) As String
            szFields(0) = "PriceLevelNo"
            ' Index 1 on PriceLevelNo alone; PrintProgram looks it up by that number.
            AddIndex(1, szFields, False)

        End If

    End Sub

#End Region

#Region "Access Functions"

    ''' <summary>
    ''' Copies the cache into a SortedList ordered by Long key, so levels 10, 2 and 1 come out as 1,
    ''' 2, 10 instead of hash order; returns Nothing for an empty cache as well as a missing one,
    ''' because the list is only created on the first entry.
    ''' </summary>
    Public ReadOnly Property SortedCache() As System.Collections.SortedList
        Get
            Dim _iList As System.Collections.SortedList = Nothing
            ' Enumerates a clone, so changes to the shared cache during the loop cannot disturb
            ' the enumerator.
            Dim _iTable As Hashtable = Me.GetCache
            If (_iTable Is Nothing = False) Then
                Dim [Enum] As IDictionaryEnumerator = _iTable.GetEnumerator()
                Do While ([Enum].MoveNext() = True)
                    Dim Key As DictionaryEntry = CType([Enum].Current, DictionaryEntry)
                    '*
                    If (_iList Is Nothing = True) Then _iList = New System.Collections.SortedList
                    _iList.Add(Key.Key, Key.Value)
                Loop
            End If
            Return _iList
        End Get
    End Property

    ''' <summary>
    ''' Builds the cache on first use and returns a shallow Hashtable clone, so callers may add or
    ''' remove entries without altering m_Cache.
    ''' </summary>
    Public ReadOnly Property GetCache() As Hashtable
        Get
            If (m_Cache Is Nothing) Then
                Me.Cache()
            End If
            If (m_Cache Is Nothing = False) Then
                Return CType(m_Cache.Clone(), Hashtable)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Fills the combo with number and description columns and shows the description; szNoneText
    ''' must not be Nothing, since its Length is read.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        '*
        CType(objCombo, System.Windows.Forms.ComboBox).BeginUpdate()
        CType(objCombo, System.Windows.Forms.ComboBox).Items.Clear()
        objCombo.AddCol(1, 45)
        objCombo.AddCol(2, 400)
        Dim comboitem As CustomControl.ComboBoxExItem
        ' A non-empty szNoneText adds a first entry with number and ItemData 0 ahead of the table
        ' rows.
        If (szNoneText.Length > 0) Then
            comboitem = New CustomControl.ComboBoxExItem
            comboitem.Col(1) = 0
            comboitem.Col(2) = szNoneText
            comboitem.ItemData = 0
            comboitem.ToStringCol = 2
            CType(objCombo, System.Windows.Forms.ComboBox).Items.Add(comboitem)
        End If
        ' Unlike InitProgramView and the ListBoxEx overload, rows numbered 0 or below are not
        ' skipped here.
        If (Me.Open("SELECT PriceLevelNo,Description FROM " + Me.TableName + " ORDER BY PriceLevelNo", True) = True) Then
            Do While (Me.EOF() = False)
                comboitem = New CustomControl.ComboBoxExItem
                comboitem.Col(1) = Me.Fields("PriceLevelNo", Nothing)
                comboitem.Col(2) = Me.Fields("Description", Nothing)
                comboitem.ItemData = Me.Fields("PriceLevelNo", Nothing)
                comboitem.ToStringCol = 2
                CType(objCombo, System.Windows.Forms.ComboBox).Items.Add(comboitem)
                Me.MoveNext()
            Loop
        End If
        Me.Close()
        ' Close and EndUpdate run even when the query fails, leaving the combo holding only the
        ' optional none entry.
        CType(objCombo, System.Windows.Forms.ComboBox).EndUpdate()
    End Sub

    ''' <summary>
    ''' Fills the rounded list view with levels above 0, narrowed by whatever MakeFilter builds from
    ''' szFilterField and szFilter; lProgNo and szAppPath are not used.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        Dim comboitem As CustomControl.RoundedListview.RoundedListViewItem
        objView.ClearItems()
        Dim szFilterCmd As String = MakeFilter(szFilterField, szFilter)
        Dim szOrderField As String = "PriceLevelNo"

        ' The MakeFilter text is appended directly after the table name and before ORDER BY.
        If (Me.Open("SELECT PriceLevelNo,Description FROM " + Me.TableName + szFilterCmd + " ORDER BY " + szOrderField, True) = True) Then
            Do While (Me.EOF() = False)
                ' Level numbers of 0 or below are skipped.
                If (Me.LongValue(szOrderField) > 0) Then
                    comboitem = New CustomControl.RoundedListview.RoundedListViewItem
                    comboitem.Col(1, 1) = Me.LongValue(szOrderField)
                    comboitem.Col(2, 1) = Me.Fields("Description", Nothing)
                    comboitem.ItemData = Me.LongValue(szOrderField)
                    objView.AddItem(comboitem)
                End If
                Me.MoveNext()
            Loop
            ' Close is only reached when Open succeeded.
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Lists every row, including numbers of 0 or below; the number goes into Text and Tag and the
    ''' description into the first subitem.
    ''' </summary>
    Public Sub InitListView(ByVal objView As System.Windows.Forms.ListView)
        objView.Items.Clear()
        If (Me.Open("SELECT PriceLevelNo,Description FROM " + Me.TableName + " ORDER BY PriceLevelNo", True) = True) Then
            Do While (Me.EOF() = False)
                Dim item As New System.Windows.Forms.ListViewItem
                item.Text = CStr(Me.Fields("PriceLevelNo", Nothing))
                item.Tag = Me.Fields("PriceLevelNo", Nothing)
                item.SubItems.Add(CStr(Me.Fields("Description", Nothing)))
                objView.Items.Add(item)
                Me.MoveNext()
            Loop
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Same query as the ListView overload, but rows numbered 0 or below are skipped and Open is
    ''' passed False instead of True.
    ''' </summary>
    Public Sub InitListView(ByVal objView As CustomControl.ListBoxEx)
        CType(objView, System.Windows.Forms.ListBox).Items.Clear()
        If (Me.Open("SELECT PriceLevelNo,Description FROM " + Me.TableName + " ORDER BY PriceLevelNo", False) = True) Then
            Do While (Me.EOF() = False)
                If (Me.LongValue("PriceLevelNo") > 0) Then
                    Dim item As New CustomControl.ListBoxEx.ListBoxExItem
                    item.Col(1, 1) = Me.LongValue("PriceLevelNo")
                    item.Col(2, 1) = Me.Fields("Description", Nothing)
                    item.ItemData = Me.LongValue("PriceLevelNo")
                    CType(objView, System.Windows.Forms.ListBox).Items.Add(item)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored description, or Price Level n when no row matches, e.g. GetDescription(5)
    ''' with no level 5 gives Price Level 5.
    ''' </summary>
    Public Function GetDescription(ByVal lOffset As Long) As String
        Dim szReturn As String = ""
        If (Me.Find("PriceLevelNo = " + CStr(lOffset), False) = True) Then
            szReturn = CStr(Me.Fields("Description", Nothing))
        Else
            szReturn = "Price Level " + CStr(lOffset)
        End If
        Me.Close()
        Return szReturn
    End Function

#End Region

End Class
