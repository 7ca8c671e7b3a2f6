''' <summary>
''' Describes the CIDTypes table to the shared cRecordset layer and serves its rows to the rest of
''' the program. The constructor registers the program, field and index definitions once, in shared
''' collections that the overridden info properties return. Rows are read through this object's own
''' recordset. Cache loads every row into a shared Hashtable keyed by CIDNo as a Long. UpdateCache
''' adds or refreshes one entry, FindCache reads an entry, and RemoveCacheRec drops one using the
''' string from CacheKey. The other methods open the table ordered by CIDNo, fill a report, list,
''' combo or program view, and then close the recordset.
''' </summary>
Public Class cCIDTypes
    Inherits cRecordset
    ''' <summary>
    ''' Shared by every instance, like the other collections below. The first constructor call fills
    ''' it, and FieldInfo returns it.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Maps CIDNo, boxed as a Long, to a cCIDRec. It is shared across instances, so a reload
    ''' through any instance changes what FindCache returns everywhere. It stays Nothing until
    ''' Cache, UpdateCache or FindCache first runs.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    Public Sub New()
        ' Every query in this class builds its SQL from TableName.
        MyBase.TableName = "CIDTypes"

        ' Each block creates its shared collection before the matching MyBase call. Because of the
        ' Is Nothing test, only the first instance in the process runs the block, and later
        ' instances reuse the same definitions.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            MyBase.AddProg(cProgramItems.enumProgramOptions.eCIDTypes, "CID Types", "frmCID", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            MyBase.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            MyBase.AddField("CIDNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "CIDNo")
            MyBase.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            MyBase.AddField("CurrencySymbol", cFieldInfo.enumdbFieldType.nVarCharField, 0, 10, False, "CurrencySymbol")
        End If

        If m_CollIndexes Is Nothing Then
            Dim arrFields() As String
            m_CollIndexes = New cCollection
            arrFields = New String() {"CIDNo"}
            ' PrintProgram reads index 1 back through GetIndexFields(1) to order its rows, so
            ' changing this index changes the report order.
            MyBase.AddIndex(1, arrFields, False)
        End If
    End Sub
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
    ''' Seeds the table only when it holds no rows at all. With an empty table, the loop adds CIDNo
    ''' 1 described as "CID 1" and CIDNo 2 as "CID 2". Once any row exists, nothing is added, even
    ''' if 1 or 2 is missing.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        Dim i As Integer
        Dim obj As cCIDTypes
        If MyBase.GetRecordCount("") = 0 Then
            obj = New cCIDTypes
            For i = 1 To 2
                ' Find prevents a duplicate CIDNo. The work uses a separate instance, so this
                ' object's own recordset is not moved, and that instance is closed after each
                ' pass.
                If Not obj.Find("CIDNo=" & i, False) Then
                    obj.AddNew()
                    obj.Fields("CIDNo", Nothing) = i
                    obj.Fields("Description", Nothing) = "CID " & i
                    obj.Update()
                End If
                obj.Close()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache: the Hashtable is created on first use or emptied, then every row,
    ''' in CIDNo order, goes through UpdateCache. If Open fails, the cache is left empty. This
    ''' instance's recordset is closed at the end either way, so any recordset this instance already
    ''' had open is closed too.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If MyBase.Open("Select * from " & Me.TableName & " Order by CIDNo", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub


    ''' <summary>
    ''' Writes a title line, a three-column header with an underline, one row per CIDNo, a trailing
    ''' blank line and a width calculation. Always returns True. A Nothing view produces no output
    ''' and never opens the recordset.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cRecordset.cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        Dim arrColWidths() As Boolean
        Dim arrCols() As String
        Dim arrKey() As String

        If Not objReportView Is Nothing Then
            ' One cCIDRec is refilled for every row. Its values are copied into arrCols at once,
            ' so reusing it does not mix rows.
            Dim objCID As New cCIDRec
            ' All three flags are True, so AddUnderLine draws under every column.
            ReDim arrColWidths(2)
            arrColWidths(0) = True
            arrColWidths(1) = True
            arrColWidths(2) = True
            ReDim arrCols(0)

            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, System.Drawing.StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            arrCols(0) = objProg.Description & " Program"
            objReportView.AddLine(arrCols, String.Empty, 12, System.Drawing.FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eCentredText, False)
            objReportView.AddLine(Nothing, String.Empty, 8, System.Drawing.FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eLeftText, False) 'Single Blank Line

            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, System.Drawing.StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, 0, System.Drawing.StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            ' The third column is right-aligned and always printed empty.
            objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, 0, System.Drawing.StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))
            ReDim arrCols(2)
            arrCols(0) = "No."
            arrCols(1) = "Description"
            arrCols(2) = String.Empty
            objReportView.AddLine(arrCols, String.Empty, -1, System.Drawing.FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eLeftText, False)
            objReportView.AddUnderLine(arrColWidths, String.Empty, 0, System.Drawing.FontStyle.Bold, True)

            arrKey = GetIndexFields(1)

            ' Rows follow the first field of index 1, which the constructor registers as CIDNo.
            If MyBase.Open("Select * From " & Me.TableName & " Order By " & arrKey(0), True) Then
                While Not EOF
                    objCID.InitFromDatabase(Me)
                    ReDim arrCols(2)
                    arrCols(0) = objCID.m_CIDNo
                    arrCols(1) = objCID.Description
                    arrCols(2) = String.Empty
                    objReportView.AddLine(arrCols, String.Empty, -1, System.Drawing.FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eLeftText, False)
                    MoveNext()
                End While
                objReportView.AddLine(Nothing, String.Empty, 8, System.Drawing.FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.eLeftText, False)
                ' The blank line and width calculation happen only when Open succeeds, while the
                ' Close below runs either way.
                objReportView.autoCalcWidths()
            End If
            Me.Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the cached cCIDRec for a CIDNo, or Nothing when it is not cached. The first call
    ''' loads the cache through Cache, which uses and then closes this instance's recordset. The
    ''' object returned is the cached instance itself, so a later UpdateCache for the same CIDNo
    ''' refills it in place.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cCIDRec
        Dim obj As cCIDRec

        If m_Cache Is Nothing Then Cache()
        If m_Cache.ContainsKey(lOffset) Then
            obj = m_Cache.Item(lOffset)
        Else
            obj = Nothing
        End If
        Return obj
    End Function
    ''' <summary>
    ''' Drops one cached row by the string form of its CIDNo, as CacheKey produces it. A Nothing or
    ''' empty key does nothing, and so does a cache not yet built. A non-numeric key makes the CType
    ''' conversion throw. The conversion to Long is needed because entries are keyed by boxed Long
    ''' values, which a string key would not match.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then
            Dim lKey As Long
            If m_Cache IsNot Nothing Then
                lKey = CType(szKey, Long)
                If m_Cache.Contains(lKey) Then
                    m_Cache.Remove(lKey)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The current row's CIDNo, which RemoveCacheRec converts back to a Long key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("CIDNo", Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Copies the current row into the cache under its CIDNo. An existing cCIDRec is refilled in
    ''' place rather than replaced, so objects already handed out by FindCache see the new values. A
    ''' new key gets a fresh cCIDRec. The recordset must be positioned on a row.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKey As Long
        Dim objCID As cCIDRec

        lKey = CType(Me.Fields("CIDNo", Nothing), Long)
        If m_Cache Is Nothing Then m_Cache = New Hashtable
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lKey) Then
                objCID = CType(m_Cache.Item(lKey), cCIDRec)
            Else
                objCID = New cCIDRec
                m_Cache.Add(lKey, objCID)
            End If
            objCID.InitFromDatabase(Me)
        End If
    End Sub
    ''' <summary>
    ''' Fills a standard ListView with one item per row: the CIDNo as both text and Tag, and the
    ''' description as a subitem. Existing items are cleared even when Open fails.
    ''' </summary>
    Public Sub InitListView(ByVal objView As System.Windows.Forms.ListView)
        objView.Items.Clear()

        If MyBase.Open("SELECT CIDNo,Description FROM " & Me.TableName & " ORDER BY CIDNo", True) Then
            While Not EOF
                Dim objLvItem As System.Windows.Forms.ListViewItem

                objLvItem = New System.Windows.Forms.ListViewItem
                objLvItem.Text = Me.Fields("CIDNo", Nothing)
                objLvItem.Tag = Me.Fields("CIDNo", Nothing)
                objLvItem.SubItems.Add(Me.StringValue("Description").ToString)
                objView.Items.Add(objLvItem)
                MoveNext()
            End While
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Same fill for a RoundedListview, with the filter text from MakeFilter inserted before ORDER
    ''' BY. Rows whose CIDNo is 0 or less are skipped, so only positive numbers are listed. ItemData
    ''' carries the CIDNo.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, _
                                         ByVal szFilter As String, ByVal szAppPath As String)
        Dim objLvItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szFilterText As String
        Dim szKeyField As String

        objView.ClearItems()
        szFilterText = Me.MakeFilter(szFilterField, szFilter)
        szKeyField = "CIDNo"
        If MyBase.Open("SELECT CIDNo,Description FROM " & Me.TableName & szFilterText & " ORDER BY " & szKeyField, True) Then
            While Not EOF
                If Me.Fields(szKeyField, Nothing) > 0 Then
                    objLvItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objLvItem(1, 1) = Me.Fields(szKeyField, Nothing)
                    objLvItem(2, 1) = Me.StringValue("Description")
                    objLvItem.ItemData = Me.Fields(szKeyField, Nothing)
                    objView.AddItem(objLvItem)
                End If
                Me.MoveNext()
            End While
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' ListBoxEx version of the list fill. It returns True whether or not Open succeeded.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        objView.Items.Clear()

        If MyBase.Open("SELECT CIDNo,Description FROM " & Me.TableName & " ORDER BY CIDNo", True) Then
            While Not EOF
                Dim objLvItem As CustomControl.ListBoxEx.ListBoxExItem

                objLvItem = New CustomControl.ListBoxEx.ListBoxExItem
                objLvItem.ItemData = Me.Fields("CIDNo", Nothing)
                objLvItem.Cell(1, 1) = Me.Fields("CIDNo", Nothing)
                objLvItem.Cell(2, 1) = Me.StringValue("Description")
                objView.Items.Add(objLvItem)
                MoveNext()
            End While
            Me.Close()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sets up two columns with widths 25 and 400, then adds one item per row holding the CIDNo and
    ''' description, with ItemData as the CIDNo. A non-empty szNoneText adds a leading item with 0
    ''' as both number and ItemData. szNoneText must not be Nothing, because its Length is read
    ''' directly. Close runs even when Open fails.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim objItem As CustomControl.ComboBoxExItem

        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)

        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.Cell(1) = 0
            objItem.Cell(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If MyBase.Open("SELECT CIDNo,Description FROM " & Me.TableName & " ORDER BY CIDNo", True) Then
            While Not EOF
                objItem = New CustomControl.ComboBoxExItem
                objItem.Cell(1) = Me.Fields("CIDNo", Nothing)
                objItem.Cell(2) = Me.StringValue("Description")
                objItem.ItemData = Me.Fields("CIDNo", Nothing)
                objCombo.Items.Add(objItem)
                MoveNext()
            End While
        End If
        Close()
    End Sub
    ''' <summary>
    ''' The same fill for ComboBoxEx2. The two bodies are identical, so a change to one belongs in
    ''' both.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx2, ByVal szNoneText As String)
        Dim objItem As CustomControl.ComboBoxExItem

        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)

        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.Cell(1) = 0
            objItem.Cell(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If MyBase.Open("SELECT CIDNo,Description FROM " & Me.TableName & " ORDER BY CIDNo", True) Then
            While Not EOF
                objItem = New CustomControl.ComboBoxExItem
                objItem.Cell(1) = Me.Fields("CIDNo", Nothing)
                objItem.Cell(2) = Me.StringValue("Description")
                objItem.ItemData = Me.Fields("CIDNo", Nothing)
                objCombo.Items.Add(objItem)
                MoveNext()
            End While
        End If
        Close()
    End Sub
End Class
