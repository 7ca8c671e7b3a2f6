' Maps the CustomCashDec table onto the cRecordset base and keeps an in-memory cache of its rows.
' The constructor builds shared field, program and index descriptions once per process, and the
' overridden IndexInfo, ProgramInfo and FieldInfo properties expose them. Cache reads every row
' and calls UpdateCache for each one, which builds or refreshes a cCustomCashDecRec keyed by
' CustomCashNo as a Long. FindCache and GetCache load the cache on first use, and RemoveCacheRec
' drops one key. The Init methods read CustomCashNo and Description straight from the table into
' list and combo controls.
Imports CustomControl.RoundedListview
Public Class cCustomCashDec
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keys are boxed Long values, so every lookup must convert to Long first: a Hashtable does not
    ''' treat an Integer 3 and a Long 3 as the same key.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing ' Cache of records ( Hash table keyed on CustomCashNo )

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
    ''' TableName is set on every instance, while the shared descriptions are built only by the
    ''' first one. CustomCashNo gets the one index, and it is also the cache key and the sort order
    ''' of every query below.
    ''' </summary>
    Public Sub New()
        TableName = "CustomCashDec"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eCustomCashDec, "Custom Cash Dec", "frmCustomCashDec", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("CustomCashNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "CustomCashNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("MediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MediaNo")
            AddField("Factor", cFieldInfo.enumdbFieldType.NumericField, 4, 12, False, "Factor")
            AddField("EnterByValue", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "EnterByValue")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szKey() As String = {"CustomCashNo"}
            AddIndex(1, szKey, False)
        End If

    End Sub

    ''' <summary>
    ''' Reloads the whole cache. An existing table is cleared rather than replaced, so the shared
    ''' Hashtable is emptied and refilled in place. If Open fails, the cache is left empty but not
    ''' Nothing, and Close is called either way.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * from " & TableName & " order by CustomCashNo", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()

        Return

    End Sub

    ''' <summary>
    ''' Returns a shallow copy of the cache. Callers can add or remove keys without touching the
    ''' shared table, but the cCustomCashDecRec objects inside are the same ones UpdateCache
    ''' refreshes.
    ''' </summary>
    Public ReadOnly Property GetCache() As Hashtable
        Get
            If m_Cache Is Nothing Then
                Cache()
            End If
            If Not m_Cache Is Nothing Then
                Return m_Cache.Clone()
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loads the whole table on first use. Because Cache always creates the Hashtable before
    ''' reading, a failed load makes this return Nothing rather than throw. The result is the cached
    ''' object itself, not a copy.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cCustomCashDecRec
        If m_Cache Is Nothing Then
            Cache()
        End If
        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache(lOffset)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A Nothing or empty key is ignored, and so is a cache that was never loaded. CLng turns the
    ''' string into the Long form UpdateCache stores, so "12" removes key 12. A non-numeric key
    ''' makes CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso Len(szKey) > 0 Then
            If Not m_Cache Is Nothing Then
                Dim lOffs As Long = CLng(szKey)
                If m_Cache.Contains(lOffs) Then
                    m_Cache.Remove(lOffs)
                End If
            End If
        End If
        Return
    End Sub

    ''' <summary>
    ''' Gives the current row's CustomCashNo as a string, the form that RemoveCacheRec converts back
    ''' to a Long key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("CustomCashNo")
        End Get
    End Property

    ''' <summary>
    ''' Must be called while a row is current, as Cache does inside its read loop. An existing
    ''' cCustomCashDecRec is updated in place rather than replaced, so references already returned
    ''' by FindCache see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lOffset As Long = Fields("CustomCashNo")

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        Dim objCash As cCustomCashDecRec
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lOffset) Then
                objCash = m_Cache(lOffset)
            Else
                objCash = New cCustomCashDecRec
                m_Cache.Add(lOffset, objCash)
            End If
            objCash.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Applies the filter built by MakeFilter and lists code and description in CustomCashNo order.
    ''' Rows whose CustomCashNo is zero or negative are skipped, and ItemData holds the number.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        Dim szFilt As String = MakeFilter(szFilterField, szFilter)
        Dim szOrderBy As String = "CustomCashNo"
        Dim oI As RoundedListViewItem
        If Open("SELECT CustomCashNo,Description FROM " & Me.TableName & szFilt & " ORDER BY " & szOrderBy, True) Then
            While Not EOF
                If Me.LongValue(szOrderBy) > 0 Then
                    oI = New RoundedListViewItem
                    oI.Item(1, 1) = Me.LongValue(szOrderBy)
                    oI.Item(2, 1) = Me.StringValue("Description")
                    oI.ItemData = Me.LongValue(szOrderBy)
                    objView.AddItem(oI)
                End If
                Me.MoveNext()
            End While
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other fillers, this one adds every row, including any whose CustomCashNo is 0 or
    ''' negative. Tag keeps the raw field value, and the first column shows it as text.
    ''' </summary>
    Public Sub InitListView(ByVal objView As System.Windows.Forms.ListView)
        Dim oI As System.Windows.Forms.ListViewItem
        objView.BeginUpdate()
        objView.Items.Clear()
        Me.OrderBy = "CustomCashNo"
        If Open("SELECT CustomCashNo,Description FROM " & Me.TableName & " ORDER BY CustomCashNo", True) Then
            While Not EOF
                oI = New System.Windows.Forms.ListViewItem
                oI.Text = CStr(Me.Fields("CustomCashNo"))
                oI.Tag = Me.Fields("CustomCashNo")
                oI.SubItems.Add(Me.StringValue("Description"))
                objView.Items.Add(oI)
                Me.MoveNext()
            End While
            Me.Close()
        End If
        objView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Lists the same rows as InitProgramView but with no filter, and also skips numbers below 1.
    ''' It returns True whether or not the query opened.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        Dim oI As CustomControl.ListBoxEx.ListBoxExItem
        objView.Items.Clear()

        If Me.Open("SELECT CustomCashNo,Description FROM " & Me.TableName & " ORDER BY CustomCashNo", False) Then
            While Not Me.EOF
                If Me.LongValue("CustomCashNo") > 0 Then
                    oI = New CustomControl.ListBoxEx.ListBoxExItem
                    oI.Item(1, 1) = Me.LongValue("CustomCashNo")
                    oI.Item(2, 1) = Me.StringValue("Description")
                    oI.ItemData = Me.LongValue("CustomCashNo")
                    objView.Items.Add(oI)
                End If
                Me.MoveNext()
            End While
            Me.Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' When szNoneText is given, a first row with value 0 stands for no selection. Table rows
    ''' follow in CustomCashNo order without the zero filter, so a stored 0 would share that value.
    ''' The items are cleared first, and Close runs even if Open failed.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, Optional ByVal szNoneText As String = "")
        Dim oI As CustomControl.ComboBoxExItem
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 26)
        objCombo.AddCol(2, 120)

        If szNoneText <> "" Then
            oI = New CustomControl.ComboBoxExItem
            oI.Item(1) = 0
            oI.Item(2) = szNoneText
            oI.ItemData = 0
            objCombo.Items.Add(oI)
        End If

        If Me.Open("SELECT CustomCashNo,Description FROM " & Me.TableName & " ORDER BY CustomCashNo", True) Then
            While Not Me.EOF
                oI = New CustomControl.ComboBoxExItem
                oI.Item(1) = Me.Fields("CustomCashNo")
                oI.Item(2) = Me.StringValue("Description")
                oI.ItemData = Me.Fields("CustomCashNo")
                objCombo.Items.Add(oI)
                Me.MoveNext()
            End While
        End If
        Me.Close()
        objCombo.EndUpdate()
    End Sub
End Class
