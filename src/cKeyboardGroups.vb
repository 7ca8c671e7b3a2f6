' Maps the KeyboardGroups table onto the shared cRecordset base and keeps a process-wide cache of
' group records keyed by group number. Field, index and program metadata live in Shared
' collections, so the first constructor call builds them and every later instance reuses them.
' Cache loads every row through UpdateCache, and FindCache builds the cache on first use. The Init
' methods each run their own query ordered by GroupNo to fill a list view, list box or combo. Each
' query opens and closes the recordset itself, so these methods replace whatever row set the
' instance had open.
Imports CustomControl
Imports EposDatabase.cProgramItems
Imports System.Windows.Forms
Public Class cKeyboardGroups
    Inherits cRecordset

    ''' <summary>
    ''' Shared with the two collections below, so the AddProg, AddField and AddIndex calls in New
    ''' run only when a collection is still Nothing, normally once per process.
    ''' </summary>
    Shared m_FieldInfo As cCollection
    Shared m_CollProgramInfo As cCollection
    Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keys are boxed Long group numbers. A lookup with an Integer of the same value would not
    ''' match, because Hashtable compares boxed types.
    ''' </summary>
    Shared m_Cache As Hashtable = Nothing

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

    Public Sub New()

        TableName = "KeyboardGroups"

        ' Each metadata block checks its own collection separately, so one block can be built
        ' without rebuilding the others.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            Call AddProg(enumProgramOptions.eKeyboardGroups, "Keyboard Groups", "frmKeyboardGroups", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection
            Call AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Call AddField("GroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "GroupNo")
            Call AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            Call AddField("ButtonColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ButtonColour")
            Call AddField("ButtonTextColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ButtonTextColour")
            Call AddField("KeybTheme", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "KeybTheme")
            Call AddField("KeybFontName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "KeybFontName")
            Call AddField("KeybFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeybFontSize")
            Call AddField("KeybFontStyle", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeybFontStyle")

        End If

        If m_CollIndexes Is Nothing Then

            m_CollIndexes = New cCollection

            Dim szIndexFields() As String

            ' Add index for GroupNo field
            ReDim szIndexFields(0)
            szIndexFields(0) = "GroupNo"
            ' GroupNo is the only indexed field; the False flag is passed through as given.
            Call AddIndex(1, szIndexFields, False)

        End If

    End Sub

    Public Overrides Sub Cache()

        ' Clearing rather than replacing keeps the same Hashtable instance for all instances that
        ' share it.
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        ' Cursor is not being used - otherwise it changes the current recordset view
        If Open("Select * from " & TableName & " order by GroupNo", True) Then

            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If

        ' Close runs even when Open fails, so the instance is left with no open set either way.
        Close()

    End Sub

    ''' <summary>
    ''' The key must be a Long to match keys stored by UpdateCache. For example, FindCache(3)
    ''' returns the record for GroupNo 3, or Nothing if no such row was loaded.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cKeyboardGroupsRec

        ' Only an uncreated cache triggers a full load. An existing but incomplete cache is
        ' searched as it is, with no reload on a miss.
        If m_Cache Is Nothing Then
            Call Cache()
        End If
        If m_Cache.ContainsKey(lOffset) Then
            FindCache = CType(m_Cache(lOffset), cKeyboardGroupsRec)
        Else
            FindCache = Nothing
        End If
    End Function

    ''' <summary>
    ''' The key is the text form produced by CacheKey. CLng turns it back into the Long form used
    ''' for stored keys, so "7" removes entry 7. An empty or Nothing key, or an unbuilt cache, does
    ''' nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            Dim lOffset As Long
            lOffset = CLng(szKey)
            If m_Cache.Contains(lOffset) Then
                m_Cache.Remove(lOffset)
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CType(Fields("GroupNo"), String)
        End Get
    End Property

    Public Overrides Sub UpdateCache()

        Dim lOffset As Long
        Dim objRec As cKeyboardGroupsRec

        ' Reads the current row, so the caller must already be positioned on a valid record.
        lOffset = Fields("GroupNo")

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        If m_Cache IsNot Nothing Then
            ' An existing record is refreshed in place, so references to it that were obtained
            ' earlier see the new values.
            If m_Cache.ContainsKey(lOffset) Then
                objRec = CType(m_Cache(lOffset), cKeyboardGroupsRec)
            Else
                objRec = New cKeyboardGroupsRec
                m_Cache.Add(lOffset, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If

    End Sub

    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        Dim objItem As RoundedListview.RoundedListViewItem
        Dim szFilterBy As String, szOrderBy As String

        objView.ClearItems()

        ' The filter text is joined straight after the table name, so it has to carry its own
        ' leading space and WHERE clause, or be empty.
        szFilterBy = MakeFilter(szFilterField, szFilter)
        szOrderBy = "GroupNo"

        ' Cursor is not being used - otherwise it changes the current recordset view
        If Open("SELECT GroupNo,Description FROM " & TableName & szFilterBy & " ORDER BY " & szOrderBy, True) Then

            While Not EOF
                ' Rows with GroupNo 0 or less are left out of this view. The ListView overload
                ' below keeps them.
                If LongValue("GroupNo") > 0 Then
                    objItem = New RoundedListview.RoundedListViewItem
                    objItem.Value(1, 1) = LongValue("GroupNo")
                    objItem.Value(2, 1) = StringValue("Description")
                    objItem.ItemData = LongValue("GroupNo")
                    objView.AddItem(objItem)
                End If
                MoveNext()
            End While

            Call Close()
        End If

    End Sub

    Public Sub InitListView(ByVal objView As ListView)

        Dim objLVItem As ListViewItem

        objView.BeginUpdate()
        objView.Items.Clear()
        ' Only this overload sets OrderBy; the query already orders explicitly.
        OrderBy = "GroupNo"

        ' Cursor is not being used - otherwise it changes the current recordset view
        If Open("SELECT GroupNo,Description FROM " & TableName & " ORDER BY GroupNo", True) Then

            While Not EOF
                objLVItem = New ListViewItem

                objLVItem.Text = Me.Fields("GroupNo")
                objLVItem.Tag = Me.Fields("GroupNo")
                objLVItem.SubItems.Add(Me.StringValue("Description"))
                objView.Items.Add(objLVItem)
                MoveNext()
            End While

            Call Close()

        End If

        objView.EndUpdate()

    End Sub

    ''' <summary>
    ''' The result is always True, whether or not the query opened.
    ''' </summary>
    Public Function InitListView(ByVal objView As ListBoxEx) As Boolean

        Dim objItem As ListBoxEx.ListBoxExItem


        objView.Items.Clear()

        ' Cursor is not being used - otherwise it changes the current recordset view
        If Open("SELECT GroupNo,Description FROM " & TableName & " ORDER BY GroupNo", True) Then

            While Not EOF
                If LongValue("GroupNo") > 0 Then
                    objItem = New ListBoxEx.ListBoxExItem
                    objItem.Value(1, 1) = LongValue("GroupNo")
                    objItem.Value(2, 1) = StringValue("Description")
                    objItem.ItemData = LongValue("GroupNo")
                    objView.Items.Add(objItem)
                End If
                MoveNext()
            End While

            Call Close()

        End If

        Return True
    End Function


    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, Optional ByVal szNoneText As String = "")

        Dim objItem As ComboBoxExItem

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 26)
        objCombo.AddCol(2, 120)

        ' With a non-empty szNoneText such as "None", the first entry is 0 / "None", ahead of the
        ' table rows. No rows are filtered out here, so a stored GroupNo 0 would appear as a
        ' second 0 entry.
        If szNoneText <> "" Then
            objItem = New ComboBoxExItem
            objItem.Value(1) = 0
            objItem.Value(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        ' Cursor is not being used - otherwise it changes the current recordset view
        If Open("SELECT GroupNo,Description FROM " & TableName & " ORDER BY GroupNo", True) Then

            While Not EOF
                objItem = New ComboBoxExItem
                objItem.Value(1) = Me.Fields("GroupNo")
                objItem.Value(2) = Me.StringValue("Description")
                objItem.ItemData = Me.Fields("GroupNo")
                objCombo.Items.Add(objItem)
                MoveNext()
            End While

        End If

        ' Close is called outside the If, so it runs even when Open fails.
        Call Close()

        objCombo.EndUpdate()

    End Sub


End Class
