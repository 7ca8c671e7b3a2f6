''' <summary>
''' One row per seating area and default line, pointing at a main keyboard. The fields are
''' Shared, so every instance uses the same schema, indexes and cache.
''' </summary>
Public Class cSeatingAreaDefaultKeyboards
    Inherits cRecordset

    ''' <summary>
    ''' Filled once by the first constructor and then reused by every later instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

#Region " Class Record "

    ''' <summary>
    ''' In-memory copy of one row. The cache and list item Tags hold these objects.
    ''' </summary>
    Public Class cSeatingAreaDefaultKeyboardsRec
        Public m_iLineNum As Integer
        Public m_lKeyboardNo As Long
        Public m_lAreaNo As Long
        Public m_lID As Long

        Public Sub New()
        End Sub

        Public Sub InitFromDatabase(ByVal dbrec As cRecordset)
            m_iLineNum = dbrec.IntValue("LineNum")
            m_lKeyboardNo = dbrec.LongValue("KeyboardNo")
            m_lAreaNo = dbrec.LongValue("AreaNo")
            m_lID = dbrec.LongValue("ID")
        End Sub

    End Class

#End Region


    Private Shared m_Cache As Hashtable = Nothing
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
    ''' The cache is reloaded after every save, even a failed one, unless IGNOREUPDATECACHE is
    ''' set. Cache queries and closes this same recordset, so the current row is not kept after
    ''' Update.
    ''' </summary>
    Public Overrides Function Update() As Boolean
        Dim bReturn As Boolean

        bReturn = MyBase.Update()

        If Not IGNOREUPDATECACHE Then
            Cache()
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Empty keys and keys not in the cache are ignored without error.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing AndAlso m_Cache.Contains(szKey) Then
            m_Cache.Remove(szKey)
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("AreaNo").ToString & ":" & IntValue("LineNum").ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the cache has not been built yet. Unlike GetCache, this never loads
    ''' it.
    ''' </summary>
    Public Function FindCache(ByVal lAreaNo As Long, ByVal iLineNo As Integer) As cSeatingAreaDefaultKeyboardsRec
        Dim szKey As String = lAreaNo.ToString & ":" & iLineNo.ToString

        If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(szKey) Then
            Return m_Cache.Item(szKey)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' An existing entry is refreshed in place, so references already handed out see the new
    ''' values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cSeatingAreaDefaultKeyboardsRec
        Dim szKey As String

        szKey = CacheKey

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(szKey) Then
                objRec = m_Cache.Item(szKey)
            Else
                objRec = New cSeatingAreaDefaultKeyboardsRec
                m_Cache.Add(szKey, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If

    End Sub

    ''' <summary>
    ''' Clears and rebuilds the whole cache, so entries for deleted rows drop out.
    ''' </summary>
    Public Overrides Sub Cache()
        Dim bResult As Boolean

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        bResult = Find("", True)

        If bResult Then
            Do While Not EOF()
                UpdateCache()
                MoveNext()
            Loop
        End If

        Close()
    End Sub

    ''' <summary>
    ''' Empties the whole table and the cache before a fetch. If the delete fails, the cache is
    ''' left as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If Me.Execute("Delete From " & TableName, True) Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
        End If
    End Sub

    Public Sub AddListItem(ByVal objDetRec As cSeatingAreaDefaultKeyboardsRec, ByVal objListView As ListView)
        Dim cItem As ListViewItem

        cItem = New ListViewItem

        InitItem(cItem, objDetRec)

        objListView.Items.Add(cItem)
    End Sub

    ''' <summary>
    ''' Keyboard numbers of 0 or below show "No Change". A keyboard missing from the keyboard
    ''' cache shows "Keyboard N", for example "Keyboard 7".
    ''' </summary>
    Public Sub InitItem(ByVal cItem As ListViewItem, ByVal objDetRec As cSeatingAreaDefaultKeyboardsRec)
        Dim objKeyboardHead As cKeyboardHead
        Dim objKeyboardRec As cKeyboardHeadRec

        cItem.Tag = objDetRec
        cItem.Text = objDetRec.m_iLineNum

        If objDetRec.m_lKeyboardNo > 0 Then
            objKeyboardHead = New cKeyboardHead
            objKeyboardRec = objKeyboardHead.FindCache(cKeyboardHeadRec.eKeyBoardType.eMainKeyboard, objDetRec.m_lKeyboardNo)
            If objKeyboardRec IsNot Nothing Then
                UpdateSubItem(cItem, "1", objKeyboardRec.Description)
            Else
                UpdateSubItem(cItem, "1", "Keyboard " & objDetRec.m_lKeyboardNo)
            End If
        Else
            UpdateSubItem(cItem, "1", "No Change")
        End If
    End Sub

    ''' <summary>
    ''' Works on the sub-item named by szKey, so InitItem can run again on the same item and
    ''' only changes the text, without adding columns.
    ''' </summary>
    Private Sub UpdateSubItem(ByVal cItem As ListViewItem, ByVal szKey As String, ByVal szText As String)
        Dim cSubItem As ListViewItem.ListViewSubItem

        If cItem.SubItems.ContainsKey(szKey) Then
            cItem.SubItems(szKey).Text = szText
        Else
            cSubItem = New ListViewItem.ListViewSubItem
            cSubItem.Text = szText
            cSubItem.Name = szKey

            cItem.SubItems.Add(cSubItem)
        End If
    End Sub


    Public Sub InitListView(ByVal lOffset As Long, ByVal objListView As ListView)
        Dim objRec As cSeatingAreaDefaultKeyboardsRec
        Dim objRecs As SortedList(Of Integer, cSeatingAreaDefaultKeyboardsRec)
        Dim iCount As Integer

        objListView.Columns.Clear()

        objListView.Columns.Add("Default", 85, HorizontalAlignment.Left)
        objListView.Columns.Add("Keyboard", 275, HorizontalAlignment.Left)

        objListView.Items.Clear()

        objRecs = New SortedList(Of Integer, cSeatingAreaDefaultKeyboardsRec)

        ' Reads the table directly, not the cache, so the list shows what is stored now.
        If Open("Select * From " & TableName & " Where AreaNo=" & lOffset & " Order By LineNum", False) Then
            Do While Not EOF()
                objRec = New cSeatingAreaDefaultKeyboardsRec

                objRec.InitFromDatabase(Me)

                ' If two rows share a line number, only the first one read is shown.
                If Not objRecs.ContainsKey(objRec.m_iLineNum) Then
                    objRecs.Add(objRec.m_iLineNum, objRec)
                End If

                MoveNext()
            Loop
        End If

        Close()

        ' Fill in missing rows
        For iCount = 1 To 10
            ' Placeholders have ID 0 and keyboard 0. SaveListView skips keyboard 0, so unused
            ' lines are never stored.
            If Not objRecs.ContainsKey(iCount) Then
                objRec = New cSeatingAreaDefaultKeyboardsRec
                objRec.m_iLineNum = iCount
                objRec.m_lAreaNo = lOffset
                objRec.m_lID = 0
                objRec.m_lKeyboardNo = 0

                objRecs.Add(iCount, objRec)
            End If
        Next

        ' SortedList returns values in key order, so filled-in lines take their place among
        ' the stored ones.
        For Each objRec In objRecs.Values
            AddListItem(objRec, objListView)
        Next

    End Sub

    ''' <summary>
    ''' Drops every cache entry for one area, whatever its line number.
    ''' </summary>
    Private Sub RemoveCache(ByVal lTypeOffset As Long)
        Dim objRec As cSeatingAreaDefaultKeyboardsRec
        Dim objItemEntry As DictionaryEntry
        Dim szKey As String
        Dim objKeysToRemove As ArrayList
        Dim e As IDictionaryEnumerator

        If m_Cache IsNot Nothing Then
            ' Can't modify collection while enumerating it, so explicitly remove
            objKeysToRemove = New ArrayList

            e = m_Cache.GetEnumerator

            Do While e.MoveNext
                objItemEntry = CType(e.Current, DictionaryEntry)
                objRec = objItemEntry.Value
                If objRec IsNot Nothing Then
                    If objRec.m_lAreaNo = lTypeOffset Then
                        szKey = objItemEntry.Key
                        objKeysToRemove.Add(szKey)
                    End If
                End If
            Loop

            For Each szKey In objKeysToRemove
                m_Cache.Remove(szKey)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Replaces all rows for the area. They are deleted first, then one row is added per list
    ''' item with a keyboard above 0. If the delete fails, nothing is written and the result is
    ''' False.
    ''' </summary>
    Public Function SaveListView(ByVal lOffset As Long, ByVal objListView As ListView) As Boolean
        Dim objDetRec As cSeatingAreaDefaultKeyboardsRec
        Dim iCount As Integer
        Dim bSuccess As Boolean = True

        If Execute("Delete From " & TableName & " Where AreaNo=" & lOffset, False) Then
            ' The deleted rows' cache entries go now. Each Update below reloads the cache with
            ' the new rows.
            RemoveCache(lOffset)

            For iCount = 0 To objListView.Items.Count - 1
                objDetRec = CType(objListView.Items(iCount).Tag, cSeatingAreaDefaultKeyboardsRec)

                If objDetRec IsNot Nothing AndAlso objDetRec.m_lKeyboardNo > 0 Then
                    ' A row is added only when none exists for that line, so duplicate line
                    ' numbers in the list store just the first. An item whose query cannot be
                    ' opened is skipped and does not change the result.
                    If Open("Select * From " & TableName & " Where AreaNo=" & lOffset & " AND LineNum=" & objDetRec.m_iLineNum, False) AndAlso EOF() Then
                        AddNew()

                        Fields("AreaNo", Nothing) = lOffset
                        Fields("LineNum", Nothing) = objDetRec.m_iLineNum
                        Fields("KeyboardNo", Nothing) = objDetRec.m_lKeyboardNo

                        If Not Update() Then
                            bSuccess = False
                        End If
                    End If

                    Close()
                End If
            Next
        Else
            bSuccess = False
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' RenvaDexTableName differs from TableName, so the fetch uses another table name than
    ''' local storage.
    ''' </summary>
    Public Sub New()
        Me.TableName = "SeatingAreaDefaultKeyboards"
        Me.RenvaDexTableName = "SeatingAreaKeyboards"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eSeatingAreas, "Seating Area Default Keyboards", "", 0, True, False, True, True, True, True, True, False, "", True, "")
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("AreaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "AreaNo")
            AddField("LineNum", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("KeyboardNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyboardNo")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            AddIndex(1, {"AreaNo"}, False)
            ' Matches the AreaNo and LineNum lookup used in SaveListView.
            AddIndex(2, {"AreaNo", "LineNum"}, False)
        End If
    End Sub

    ''' <summary>
    ''' Builds the cache on first use and returns a shallow copy. Callers can add or remove keys
    ''' freely, but the record objects are still shared.
    ''' </summary>
    Public ReadOnly Property GetCache() As Hashtable
        Get
            If m_Cache Is Nothing Then
                Cache()
            End If

            If m_Cache IsNot Nothing Then
                Return m_Cache.Clone
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Deletes rows whose AreaNo no longer exists in SeatingAreas. Rows with AreaNo 0 or below
    ''' are kept. The cache is not touched here.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim objUsageTimesRec As cSeatingAreaDefaultKeyboards
        Dim objListM As ArrayList

        objListM = New ArrayList

        If Open("SELECT * FROM " & TableName & " ORDER BY ID", False) Then
            Do While Not EOF()
                If LongValue("AreaNo") > 0 Then
                    ' A second recordset runs the lookup, so this one's position in the scan
                    ' is not lost.
                    objUsageTimesRec = New cSeatingAreaDefaultKeyboards
                    If objUsageTimesRec.Open("Select * From SeatingAreas Where AreaNo=" & LongValue("AreaNo"), False) Then
                        If objUsageTimesRec.EOF Then
                            objListM.Add(LongValue("ID"))
                        End If
                    End If
                    objUsageTimesRec.Close()
                End If
                MoveNext()
            Loop
        End If
        Close()

        ' IDs are collected first and deleted only after the scan is closed.
        For Each K As Long In objListM
            Execute("Delete From " & TableName & " Where ID=" & K, True)
        Next
    End Sub
End Class
