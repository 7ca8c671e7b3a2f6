Imports CustomControl
'
Public Class cPrintGroup
    Inherits cRecordset
    'Shared vars for field and program
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    'Used to keep a record of which cache item we are working with
    Private m_lCachePos As Integer = 0
    Private Shared m_Cache As cCollection = Nothing
    '
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    '
    ''' <summary>
    ''' Program Options used to setup security permissions 
    ''' </summary>
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    '
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
    '
    Public ReadOnly Property CacheRec() As cPrintGroupRec
        Get
            ' Returns the record at the cursor by position in Items, or Nothing once the cursor
            ' has passed the last item. EOFCache uses the same test.
            If m_lCachePos > (m_Cache.Items.Count - 1) Then
                Return Nothing
            End If
            '
            Return CType(m_Cache.Item(m_lCachePos), cPrintGroupRec)
        End Get
    End Property
    '
    Public ReadOnly Property PrintOrderCache() As ArrayList
        Get
            ' Builds the print order list. Records with a nonzero PrintOrder come first, sorted
            ' ascending, followed by all records with PrintOrder 0 in cache order. For example,
            ' PrintOrder values 3, 0, 1, 0 give 1, 3, 0, 0. This property does not call Cache, so
            ' an unloaded cache gives an empty list.
            Dim arrAllItems As New ArrayList
            Dim arrItemsWithPrintOrder As New ArrayList
            Dim arrItemsWithoutPrintOrder As New ArrayList
            '
            If m_Cache IsNot Nothing AndAlso m_Cache.Items IsNot Nothing Then
                Dim bAns As Boolean
                For Each objItem As cPrintGroupRec In m_Cache.Items
                    If objItem IsNot Nothing Then
                        ' A PrintOrder of 0 sends the record to the unsorted tail of the list.
                        bAns = (objItem.PrintOrder <> 0)
                        '
                        If bAns = True Then
                            arrItemsWithPrintOrder.Add(objItem)
                        Else
                            arrItemsWithoutPrintOrder.Add(objItem)
                        End If
                    End If
                Next
            End If
            '
            If arrItemsWithPrintOrder.Count > 0 Then
                ' A fresh cPrintGroupRec is used only as the IComparer. Its own field values take
                ' no part in the comparison.
                Dim objGroupSort As New cPrintGroupRec
                '
                objGroupSort.SortOrder = cPrintGroupRec.eSortType.eSortPrintOrderAssending
                ' ArrayList.Sort is not stable, so groups with the same nonzero PrintOrder may
                ' come out in any relative order.
                arrItemsWithPrintOrder.Sort(objGroupSort)
                '
                For Each objItem As cPrintGroupRec In arrItemsWithoutPrintOrder
                    arrItemsWithPrintOrder.Add(objItem)
                Next
                '
                Return arrItemsWithPrintOrder
            Else
                ' When no record has a nonzero PrintOrder, cache order is returned unchanged.
                Return arrItemsWithoutPrintOrder
            End If
        End Get
    End Property
    '
    Public Sub MoveFirstCache()
        ' Loads the cache on first use so that EOFCache and CacheRec have a collection to index.
        ' The expected walk is MoveFirstCache, then CacheRec and MoveNextCache until EOFCache is
        ' True.
        If m_Cache Is Nothing Then
            Cache()
        End If
        '
        m_lCachePos = 0
    End Sub
    '
    Public ReadOnly Property EOFCache() As Boolean
        Get
            ' Becomes True once the cursor passes the last index. For an empty cache this is
            ' already true at position 0.
            If m_lCachePos > (m_Cache.Items.Count - 1) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    '
    Public Sub MoveNextCache()
        ' Only advances the cursor; EOFCache and CacheRec do the bounds checks.
        m_lCachePos += 1
    End Sub
    '
    Public Sub New()
        ' The Shared collections are filled only while still Nothing, so later instances skip the
        ' AddProg, AddField and AddIndex calls.
        MyBase.TableName = "PrintingGroups"
        '
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePrinterGroups, "Printer Groups", "frmPrintingGroups", 0, True, False, True, True, False, True, True, False, "", True, "")
        End If
        '
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            '
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            ' The cache, the index, the lists and the combos are all keyed or ordered by
            ' PrintGroupNo.
            AddField("PrintGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "PrintGroupNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Flags1")
            AddField("JournalText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "JournalText")
            AddField("StatusColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "StatusColour")
            AddField("ResStatusCode", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ResStatusCode")
            AddField("KPFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KPFlag")
            AddField("KVFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KVFlag")
            ' PrintOrder drives PrintOrderCache, where 0 places a record after the ordered ones.
            AddField("PrintOrder", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PrintOrder")
            AddField("KVTicketType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KVTicketType")
            '
        End If
        '
        If m_CollIndexes Is Nothing Then
            ' Index 1 covers PrintGroupNo alone. PrintProgram reads it back through
            ' GetIndexFields(1).
            m_CollIndexes = New cCollection
            '
            Dim arrFields(0) As String
            '
            arrFields(0) = "PrintGroupNo"
            '
            AddIndex(1, arrFields, False)
        End If
        '
    End Sub
    '
    ''' <summary>
    ''' Print out a list of all members for a given class type
    ''' </summary>
    ''' <param name="objReportView">The reportview to draw the listing on</param>
    ''' <param name="objProg">The program information item that was selected in the options list</param>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cRecordset.cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        ' With nothing to draw on, the call reports success without touching the database.
        If objReportView Is Nothing Then
            Return True
        End If
        '
        Dim txts As String()
        ' One record object is reused for every row, and InitFromDatabase overwrites its values on
        ' each pass.
        Dim objItem As New cPrintGroupRec
        ' There is one True per column, so the header underline spans all three columns.
        Dim bArrayExp(2) As Boolean
        bArrayExp(0) = True
        bArrayExp(1) = True
        bArrayExp(2) = True
        '
        objReportView.ClearCols()
        ' A single column carries the title line before the three-column layout is set up.
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        '
        ReDim txts(0)
        txts(0) = objProg.Description & " Program"
        objReportView.AddLine(txts, "", 12, FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eCol1NoBounds, False)
        objReportView.AddLine(Nothing, "", 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
        '
        objReportView.ClearCols()
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        ' The third column is right aligned and gets empty text on every line.
        objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))
        '
        ReDim txts(2)
        txts(0) = "No."
        txts(1) = "Description"
        txts(2) = ""
        objReportView.AddLine(txts, "", -1, FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
        objReportView.AddUnderLine(bArrayExp, "", 0, FontStyle.Bold, True)
        '
        Dim szIndexes() As String = GetIndexFields(1)
        If Open("Select * From " & Me.TableName & " Order By " & szIndexes(0), True) Then
            Do While EOF = False
                objItem.InitFromDatabase(Me)
                '
                ReDim txts(2)
                txts(0) = CStr(objItem.m_lPrintGroupNo)
                txts(1) = objItem.Description
                txts(2) = ""
                objReportView.AddLine(txts, "", -1, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
                MoveNext()
            Loop
            '
            objReportView.AddLine(Nothing, "", 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
            ' Column widths are computed only after every row has been added.
            objReportView.autoCalcWidths()
        End If
        ' Close runs whether or not Open succeeded, and the function returns True in both cases.
        Close()
        '
        Return True
    End Function
    '
    ''' <summary>
    ''' This procedure is used to initialise the field display descriptions and is used in the validation form.
    ''' </summary>
    Public Overloads Sub InitFlagDescriptions(ByVal szField As String, ByVal objControl As FlagsControl)
        ' Clearing first means any field name other than Flags1 leaves the control with no flag
        ' labels.
        objControl.ClearFlagDescriptions()
        '
        Select Case szField
            Case "Flags1"
                ' These seven labels follow the bit order in which cPrintGroupRec.InitFromDatabase
                ' unpacks Flags1: double height, double width, bold, red, course status, KP
                ' override, KV override.
                objControl.FlagText(1) = "Print Double Height"
                objControl.FlagText(2) = "Print Double Width"
                objControl.FlagText(3) = "Print Bold"
                objControl.FlagText(4) = "Print Red"
                objControl.FlagText(5) = "Update Course Status"
                objControl.FlagText(6) = "Override PLU KP Setting"
                objControl.FlagText(7) = "Override PLU KV Setting"
        End Select
    End Sub
    '
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        ' A null key, an empty key, an unloaded cache and an unknown key all leave the cache
        ' unchanged.
        If szKey Is Nothing OrElse szKey.Length <= 0 Then
            Exit Sub
        End If
        '
        If m_Cache Is Nothing Then
            Exit Sub
        End If
        '
        If m_Cache.Contains(szKey) = True Then
            m_Cache.Remove(szKey)
        End If
    End Sub
    '
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            ' This is the same key format UpdateCache uses, so passing CacheKey to RemoveCacheRec
            ' drops the current row's entry.
            Return CStr(Me.Fields("PrintGroupNo"))
        End Get
    End Property
    '
    Public Overrides Sub UpdateCache()
        Dim objItem As cPrintGroupRec
        ' The key is the current row's PrintGroupNo as text; for example, group 12 becomes key
        ' "12".
        Dim szCacheID As String = CStr(Me.Fields("PrintGroupNo"))
        '
        If m_Cache Is Nothing Then
            m_Cache = New cCollection()
        End If
        '
        If m_Cache IsNot Nothing Then
            If m_Cache.Contains(szCacheID) Then
                ' An existing entry is refreshed in place, so any holder of that record object
                ' sees the new values. A repeated PrintGroupNo therefore ends up with the last
                ' row's data.
                objItem = DirectCast(m_Cache.Item(szCacheID), cPrintGroupRec)
            Else
                objItem = New cPrintGroupRec
                m_Cache.AddItem(szCacheID, objItem)
            End If
            '
            objItem.InitFromDatabase(Me)
        End If
    End Sub
    '
    Public Overrides Sub Cache()
        ' Rebuilding replaces the Shared cache for every instance. Cursors held by other instances
        ' are not reset.
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If
        'Set up the cache collection 
        m_Cache = New cCollection
        '
        'Get all print groups
        If Open("Select * from PrintingGroups order by PrintGroupNo", True) Then
            Do While EOF = False
                UpdateCache()
                MoveNext()
            Loop
        End If
        ' Close runs even when Open fails, which leaves a loaded but empty cache.
        Close()
    End Sub
    '
    Public ReadOnly Property CacheCount() As Long
        Get
            ' Loads the cache on first call. Later database changes show up only after Cache or
            ' UpdateCache.
            If m_Cache Is Nothing Then
                Cache()
            End If
            '
            If m_Cache IsNot Nothing Then
                Return m_Cache.Count
            End If
            '
            Return 0
        End Get
    End Property
    '
    Public Function FindNextHighestGroup(ByVal lOffset As Long) As cPrintGroupRec
        ' Returns the group with the smallest PrintGroupNo strictly greater than lOffset. For
        ' groups 2, 5 and 9, an lOffset of 5 gives group 9 and an lOffset of 9 gives Nothing.
        If m_Cache Is Nothing Then
            Cache()
        End If
        '
        'Order the groups by group number
        Dim arrSortedItems As New SortedList
        '
        If m_Cache IsNot Nothing Then
            For Each objItem As cPrintGroupRec In m_Cache.Items
                ' The SortedList keeps keys ascending. For a repeated group number only the first
                ' record seen is kept.
                If objItem IsNot Nothing AndAlso arrSortedItems.ContainsKey(objItem.m_lPrintGroupNo) = False Then
                    arrSortedItems.Add(objItem.m_lPrintGroupNo, objItem)
                End If
            Next
        End If
        '
        Dim objSortEnum As IDictionaryEnumerator = arrSortedItems.GetEnumerator
        Dim objListItem As DictionaryEntry
        Dim objPrintGroupRec As cPrintGroupRec
        Do While objSortEnum.MoveNext
            objListItem = CType(objSortEnum.Current, DictionaryEntry)
            objPrintGroupRec = DirectCast(objListItem.Value, cPrintGroupRec)
            ' Because the enumeration is ascending, the first match is the nearest higher group.
            If objPrintGroupRec.m_lPrintGroupNo > lOffset Then
                Return objPrintGroupRec
            End If
        Loop
        '
        Return Nothing
    End Function
    '
    Public Function FindCache(ByVal lOffset As Long) As cPrintGroupRec
        If m_Cache Is Nothing Then
            Cache()
        End If
        Dim objItem As cPrintGroupRec
        '
        Dim szKey As String = CStr(lOffset)
        If m_Cache.Contains(szKey) = True Then
            objItem = DirectCast(m_Cache.Item(szKey), cPrintGroupRec)
        Else
            objItem = Nothing
        End If
        Return objItem
    End Function
    '
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        '
        Dim objListItem As CustomControl.RoundedListview.RoundedListViewItem
        ' The clause from MakeFilter is appended straight after the table name, before the ORDER
        ' BY.
        Dim szFilterClause As String = MakeFilter(szFilterField, szFilter)
        Dim szID As String = "PrintGroupNo"
        '
        If Open("SELECT PrintGroupNo,Description " & _
            "FROM " & TableName & _
            szFilterClause & _
            " ORDER BY " & szID, True) Then

            Do While EOF = False
                ' Rows with a PrintGroupNo of 0 or less are left out.
                If LongValue(szID) > 0 Then
                    objListItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objListItem.SubItem(1, 1) = LongValue(szID)
                    objListItem.SubItem(2, 1) = Me.Fields("Description")
                    ' ItemData carries the group number so a selected item maps back to its
                    ' record.
                    objListItem.ItemData = LongValue(szID)
                    objView.AddItem(objListItem)
                End If
                '
                MoveNext()
            Loop
            '
            Close()
        End If
    End Sub
    '
    Public Sub InitListView(objView As CustomControl.ListBoxEx)
        ' Gives the same listing as InitProgramView without a filter, for a ListBoxEx. Groups
        ' numbered 0 or below are skipped.
        objView.Items.Clear()
        '
        Dim itmX As CustomControl.ListBoxEx.ListBoxExItem
        '
        If Open("SELECT PrintGroupNo,Description FROM " & TableName & " ORDER BY PrintGroupNo", False) Then
            Do While EOF = False
                If LongValue("PrintGroupNo") > 0 Then
                    itmX = New CustomControl.ListBoxEx.ListBoxExItem
                    itmX.SubItem(1, 1) = LongValue("PrintGroupNo")
                    itmX.SubItem(2, 1) = Me.Fields("Description")
                    itmX.ItemData = LongValue("PrintGroupNo")
                    objView.Items.Add(itmX)
                End If
                '
                MoveNext()
            Loop
            '
            Close()
        End If
    End Sub
    '
    Public Sub InitCombo2(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String, ByVal szMinusOneText As String)
        ' Fills a two-column combo with the optional special entries first (-1 above 0), then
        ' every group in PrintGroupNo order. Both text arguments must be non-null because their
        ' Length is read, and an empty one leaves out its entry.
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)
        objCombo.BeginUpdate()
        '
        Dim itmX As CustomControl.ComboBoxExItem
        '
        If szMinusOneText.Length > 0 Then
            itmX = New CustomControl.ComboBoxExItem
            ' Unlike the three-argument InitCombo, the number column shows -1 and 0 for the
            ' special entries.
            itmX.SubItem(1) = -1
            itmX.SubItem(2) = szMinusOneText
            itmX.ItemData = -1
            objCombo.Items.Add(itmX)
        End If
        '
        If szNoneText.Length > 0 Then
            itmX = New CustomControl.ComboBoxExItem
            itmX.SubItem(1) = 0
            itmX.SubItem(2) = szNoneText
            itmX.ItemData = 0
            objCombo.Items.Add(itmX)
        End If
        '
        If Open("SELECT PrintGroupNo,Description FROM " & TableName & " ORDER BY PrintGroupNo", True) Then
            Do While EOF = False
                ' Unlike the list views, groups numbered 0 or below are not skipped here.
                itmX = New CustomControl.ComboBoxExItem
                itmX.SubItem(1) = Me.Fields("PrintGroupNo")
                itmX.SubItem(2) = Me.Fields("Description")
                itmX.ItemData = Me.Fields("PrintGroupNo")
                objCombo.Items.Add(itmX)
                '
                MoveNext()
            Loop
            '
        End If
        ' BeginUpdate and EndUpdate bracket all additions, and EndUpdate runs even when Open
        ' fails.
        Close()
        objCombo.EndUpdate()
        '
    End Sub
    ''' <summary>
    ''' Adds only the optional 0 entry. The &lt;&gt; comparison treats Nothing like an empty string,
    ''' so a null szNoneText just leaves that entry out.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)
        objCombo.BeginUpdate()
        '
        Dim itmX As CustomControl.ComboBoxExItem
        '
        If szNoneText <> "" Then
            itmX = New CustomControl.ComboBoxExItem
            itmX.SubItem(1) = 0
            itmX.SubItem(2) = szNoneText
            itmX.ItemData = 0
            objCombo.Items.Add(itmX)
        End If
        'Dont search on the description column, as this is not indexed and it is way slower
        If Open("SELECT PrintGroupNo,Description FROM " & TableName & " ORDER BY PrintGroupNo", True) Then
            Do While EOF = False
                itmX = New CustomControl.ComboBoxExItem
                itmX.SubItem(1) = Me.Fields("PrintGroupNo")
                itmX.SubItem(2) = Me.Fields("Description")
                itmX.ItemData = Me.Fields("PrintGroupNo")
                objCombo.Items.Add(itmX)
                '
                MoveNext()
            Loop
            '
        End If
        Close()
        objCombo.EndUpdate()
        '
    End Sub
    '
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String, ByVal szMinusOneText As String)
        ' Same as InitCombo2, except the special entries show a blank number column and store
        ' Integer ItemData values.
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)
        objCombo.BeginUpdate()
        '
        Dim itmX As CustomControl.ComboBoxExItem
        '
        If szMinusOneText.Length > 0 Then
            itmX = New CustomControl.ComboBoxExItem
            itmX.SubItem(1) = ""
            itmX.SubItem(2) = szMinusOneText
            itmX.ItemData = CInt(-1)
            objCombo.Items.Add(itmX)
        End If
        '
        If szNoneText.Length > 0 Then
            itmX = New CustomControl.ComboBoxExItem
            itmX.SubItem(1) = ""
            itmX.SubItem(2) = szNoneText
            itmX.ItemData = CInt(0)
            objCombo.Items.Add(itmX)
        End If
        '
        'Dont search on the description column, as this is not indexed and it is way slower
        If Open("SELECT PrintGroupNo,Description FROM " & TableName & " ORDER BY PrintGroupNo", True) Then
            Do While EOF = False
                itmX = New CustomControl.ComboBoxExItem
                itmX.SubItem(1) = Me.Fields("PrintGroupNo")
                itmX.SubItem(2) = Me.Fields("Description")
                itmX.ItemData = Me.Fields("PrintGroupNo")
                objCombo.Items.Add(itmX)
                '
                MoveNext()
            Loop
            '
        End If
        Close()
        objCombo.EndUpdate()
        '
    End Sub
    '
End Class
'
