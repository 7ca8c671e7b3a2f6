' Stores per-terminal restriction rows in the TillRestrictions table and answers, from a shared
' in-memory cache, whether an item identified by a restriction type and offset is allowed on a
' given terminal. The cache maps "type:offset:terminal" keys to record objects; it is filled
' lazily on first lookup, refreshed row by row through UpdateCache, and pruned by type, by type
' and offset, or by key whenever rows are deleted. A ListView editor path loads the terminals for
' one type and offset, keeps each record in the item's Tag, and saves by deleting every row for
' that type and offset and reinserting one row per list item.
Imports System.Collections.Generic
Imports System.Windows.Forms


Public Class cTillRestrictions
    Inherits cRecordset
    ''' <summary>
    ''' Field, program and index definitions are Shared, so they are built once by the first
    ''' instance's constructor and reused by every later instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Shared across all instances and created on first use; keys are
    ''' "RestrictionType:TypeOffset:TerminalNo" and values are cTillRestrictionsRec objects.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    Public Overloads Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property


    Public Overloads Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Deletes the rows selected by the program's where clause; if the delete fails it returns
    ''' False before any cache entries are cleared.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean

        If Not Execute("Delete From " & TableName & " WHERE " & objProgInfo.szWhereClause, True) Then
            Return False
        End If

        Select Case objProgInfo.ProgramNo
            Case cProgramItems.enumProgramOptions.eRearImages

                ' Drops the cached rear-image entries so lookups do not see rows that were just
                ' deleted.
                ClearCache(cTillRestrictionsRec.eNumRestrictionTypes.eRearImages)

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Removes every cache entry whose key begins with the type's number and a colon. With type 2,
    ''' the key "2:25:3" matches but "12:25:3" does not, because of the colon.
    ''' </summary>
    Public Sub ClearCache(ByVal eType As cTillRestrictionsRec.eNumRestrictionTypes)

        Dim szKey As String
        Dim cDic As DictionaryEntry
        Dim arKeys As New ArrayList
        If m_Cache IsNot Nothing Then

            ' Keys are collected first and removed in a second loop, because removing from a
            ' Hashtable while enumerating it throws. When the cache is Nothing the list stays
            ' empty and nothing is removed.
            For Each cDic In m_Cache
                szKey = CStr(cDic.Key)
                If szKey IsNot Nothing AndAlso szKey.StartsWith(CStr(eType) & ":") Then
                    arKeys.Add(szKey)
                End If
            Next

        End If

        For Each szKey In arKeys
            If m_Cache.ContainsKey(szKey) Then
                m_Cache.Remove(szKey)
            End If
        Next

    End Sub

    ''' <summary>
    ''' TableName is set for every instance, while the shared collections are filled only while they
    ''' are still Nothing.
    ''' </summary>
    Sub New()

        TableName = "TillRestrictions"

        If m_CollProgramInfo Is Nothing Then

            m_CollProgramInfo = New cCollection()

            AddProg(cProgramItems.enumProgramOptions.eRearImages, "RearImageTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & cTillRestrictionsRec.eNumRestrictionTypes.eRearImages, True, "RestrictionType=" & cTillRestrictionsRec.eNumRestrictionTypes.eRearImages)


        End If


        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)

            AddField("RestrictionType", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "RestrictionType")
            AddField("TypeOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "TypeOffset")
            AddField("TerminalNo", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "TerminalNo")

        End If

        If m_CollIndexes Is Nothing Then

            m_CollIndexes = New cCollection

            ' Builds a two-field index on RestrictionType then TypeOffset, the pair that every
            ' query and cache scan in this class filters on.
            Dim arIndexFields(1) As String
            arIndexFields(0) = "RestrictionType"
            arIndexFields(1) = "TypeOffset"

            AddIndex(1, arIndexFields, False)

        End If
    End Sub

    ''' <summary>
    ''' Deletes rows with a RestrictionType below 1, then removes duplicate rows that share the same
    ''' type, offset and terminal.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim objDupsHashtable As Hashtable
        Dim arIDs As ArrayList
        Dim szKey As String
        Dim iIndex As Integer
        DeleteALL("RestrictionType < 1")
        objDupsHashtable = New Hashtable
        arIDs = New ArrayList
        ' Reading in ID order keeps the lowest-ID row of each duplicate group and marks every
        ' later one for deletion.
        If (Open("Select * from " & Me.TableName & " order by ID", True)) Then

            While Not EOF
                szKey = IntValue("RestrictionType") & ":" & LongValue("TypeOffset") & ":" & IntValue("TerminalNo")
                If (objDupsHashtable.ContainsKey(szKey) = False) Then
                    objDupsHashtable.Add(szKey, Nothing)
                Else
                    arIDs.Add(Fields("ID", Nothing))
                End If


                MoveNext()
            End While


        End If
        ' The recordset is closed before the deletes run, and the duplicates are deleted one at a
        ' time by ID.
        Close()
        For iIndex = 0 To arIDs.Count - 1
            DeleteALL("ID=" & arIDs(iIndex))
        Next
    End Sub

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing AndAlso m_Cache.Contains(szKey) Then
            m_Cache.Remove(szKey)
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            ' Builds the same key format that UpdateCache and CleanUpRecords use, so a record can
            ' be found in the cache from its own field values.
            Return IntValue("RestrictionType") & ":" & LongValue("TypeOffset") & ":" & IntValue("TerminalNo")
        End Get
    End Property

    ''' <summary>
    ''' Matches on the cached record's type and offset rather than on the key, so entries for every
    ''' terminal under that type and offset are removed.
    ''' </summary>
    Private Sub RemoveCache(ByVal lTypeOffset As Long, ByVal eType As cTillRestrictionsRec.eNumRestrictionTypes)

        Dim cRestrictionTypes As cTillRestrictionsRec


        If m_Cache IsNot Nothing Then


            Dim arKeys As New ArrayList
            Dim szKey As String
            Dim cDic As DictionaryEntry

            For Each cDic In m_Cache
                cRestrictionTypes = CType(cDic.Value, cTillRestrictionsRec)
                If (Not cRestrictionTypes Is Nothing) Then
                    If (cRestrictionTypes.m_eRestrictionType = eType And cRestrictionTypes.m_TypeOffset = lTypeOffset) Then
                        szKey = CStr(cDic.Key)
                        arKeys.Add(szKey)
                    End If
                End If
            Next

            For Each szKey In arKeys
                m_Cache.Remove(szKey)
            Next


        End If

    End Sub

    ''' <summary>
    ''' Caches the current row. If an entry with the same key already exists, that same object is
    ''' re-initialised in place, so references already handed out by GetRestrictions see the new
    ''' values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szKey As String
        Dim cItem As cTillRestrictionsRec
        szKey = IntValue("RestrictionType") & ":" & LongValue("TypeOffset") & ":" & IntValue("TerminalNo")

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        If m_Cache IsNot Nothing Then

            If (m_Cache.ContainsKey(szKey)) Then
                cItem = CType(m_Cache(szKey), cTillRestrictionsRec)
            Else
                cItem = New cTillRestrictionsRec
                m_Cache.Add(szKey, cItem)
            End If
            cItem.InitFromDatabase(Me)

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from the table. An existing Hashtable is cleared and reused instead
    ''' of being replaced.
    ''' </summary>
    Public Overrides Sub Cache()


        If m_Cache Is Nothing Then

            m_Cache = New Hashtable

        Else

            m_Cache.Clear()

        End If

        If (Open("Select * From " & TableName, True)) Then

            While Not EOF
                UpdateCache()
                MoveNext()
            End While

        End If

        Close()


    End Sub


    ''' <summary>
    ''' Offsets below 1 are always allowed. Otherwise the rows for the type and offset list the
    ''' terminals where the item is allowed, and an item with no rows at all is allowed on every
    ''' terminal.
    ''' </summary>
    Default Public ReadOnly Property IsAllowed(ByVal eType As cTillRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long, ByVal iThisTerminalNo As Integer) As Boolean
        Get

            If (lOffset < 1) Then
                Return True
            End If

            If (m_Cache Is Nothing) Then
                Cache()
            End If

            'Default is allowed.
            'If there are any restrictions in the list for other terminals.. it's automatically not allowed on this terminal.



            Dim cItem As cTillRestrictionsRec = Nothing


            Dim bIsAllowed As Boolean = True
            Dim lNumOfOthers As Long = 0

            If (Not m_Cache Is Nothing) Then

                Dim cDic As DictionaryEntry
                For Each cDic In m_Cache
                    cItem = CType(cDic.Value, cTillRestrictionsRec)

                    If (Not cItem Is Nothing) Then
                        If (cItem.m_eRestrictionType = eType And cItem.m_TypeOffset = lOffset) Then


                            'Time Restriction.
                            lNumOfOthers += 1

                            If (cItem.m_iTerminalNo = iThisTerminalNo) Then
                                bIsAllowed = False
                                Exit For
                            End If

                        End If
                    End If

                Next


            End If

            ' Traced: with no matching rows the flag becomes False and the result is True. If rows
            ' exist for terminals 3 and 5, terminal 3 sets the flag to False and gets True, while
            ' terminal 4 leaves it True and gets False.
            If (lNumOfOthers = 0) Then
                bIsAllowed = False
            End If
            Return (Not bIsAllowed)

        End Get
    End Property

    ''' <summary>
    ''' Returns the cached record objects themselves, not copies. Their order follows Hashtable
    ''' enumeration and is not sorted.
    ''' </summary>
    Public Function GetRestrictions(ByVal eType As cTillRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long) As ArrayList

        If (m_Cache Is Nothing) Then
            Cache()
        End If

        Dim cItem As cTillRestrictionsRec = Nothing

        'Returns all restrictions, for an offset given, for a particular enum type. 
        Dim objRestrictions As New ArrayList

        If (Not m_Cache Is Nothing) Then


            Dim cDic As DictionaryEntry
            For Each cDic In m_Cache
                cItem = CType(cDic.Value, cTillRestrictionsRec)

                If (Not cItem Is Nothing) Then
                    If (cItem.m_eRestrictionType = eType And cItem.m_TypeOffset = lOffset) Then

                        objRestrictions.Add(cItem)

                    End If
                End If

            Next


        End If

        Return objRestrictions
    End Function

    ''' <summary>
    ''' Sub-items are looked up by name, so calling InitItem again on the same ListViewItem updates
    ''' the description instead of adding another column.
    ''' </summary>
    Private Sub UpdateSubItem(ByVal cItem As ListViewItem, ByVal szKey As String, ByVal szText As String)

        If (cItem.SubItems.ContainsKey(szKey)) Then
            cItem.SubItems(szKey).Text = szText
        Else     'Add this SubItem.
            Dim cSubItem As New ListViewItem.ListViewSubItem
            cSubItem.Text = szText
            cSubItem.Name = szKey
            cItem.SubItems.Add(cSubItem)
        End If

    End Sub
    Public Sub InitItem(ByVal cItem As ListViewItem, ByVal objDetRec As cTillRestrictionsRec)

        Dim szText As String = String.Empty
        Dim szKey As String = String.Empty


        ' The record is kept in Tag because SaveListView reads the terminal number back from it.
        cItem.Tag = objDetRec

        Dim objIRCFile As New cIRCFile

        cItem.Text = CStr(objDetRec.m_iTerminalNo)
        Dim objECRRec As cECRRec

        ' Uses the cached terminal description when one exists, and otherwise falls back to
        ' "Terminal" followed by the number.
        objECRRec = objIRCFile.FindCache(objDetRec.m_iTerminalNo)

        If (Not objECRRec Is Nothing) Then
            UpdateSubItem(cItem, "1", objECRRec.Description)
        Else
            UpdateSubItem(cItem, "1", "Terminal " & objDetRec.m_iTerminalNo)
        End If

    End Sub

    ''' <summary>
    ''' Only the first selected item is removed, even when several are selected.
    ''' </summary>
    Public Sub RemoveSelectedItem(ByVal objListView As ListView)

        If (objListView.SelectedItems.Count = 0) Then
            Exit Sub
        End If

        Dim cItem As ListViewItem = objListView.SelectedItems(0)

        If (Not cItem Is Nothing) Then

            RemoveItem(cItem, objListView)

        End If


    End Sub
    Public Sub RemoveItem(ByVal cItem As ListViewItem, ByVal objListView As ListView)

        If (Not cItem Is Nothing) Then
            objListView.Items.Remove(cItem)
        End If

    End Sub
    Public Sub AddListItem(ByVal objDetRec As cTillRestrictionsRec, ByVal objListView As ListView)
        Dim newItem As New ListViewItem


        InitItem(newItem, objDetRec)

        objListView.Items.Add(newItem)

    End Sub

    ''' <summary>
    ''' Deletes the rows for every terminal under this type and offset. The cache is pruned only if
    ''' the delete succeeds.
    ''' </summary>
    Public Function DeleteRestriction(ByVal eType As cTillRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long) As Boolean

        'Delete all rows that have lOffset.
        DeleteRestriction = False

        If (Execute("Delete From " & TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType, False)) Then
            DeleteRestriction = True
            RemoveCache(lOffset, eType)
        End If


    End Function

    ''' <summary>
    ''' Replaces all rows for the type and offset with one row for each list item whose Tag holds a
    ''' record. If the initial delete fails, nothing is inserted.
    ''' </summary>
    Public Function SaveListView(ByVal lOffset As Long, ByVal objListView As ListView, ByVal eType As cTillRestrictionsRec.eNumRestrictionTypes) As Boolean


        'SAVEDetails, must clear the old details first.

        Dim cItem As ListViewItem
        Dim iIndex As Integer
        Dim cRestrictionTypes As cTillRestrictionsRec

        SaveListView = True

        If Not (Execute("Delete From " & TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType, False)) Then
            SaveListView = False
            Exit Function
        End If

        RemoveCache(lOffset, eType)

        For iIndex = 0 To objListView.Items.Count - 1

            cItem = objListView.Items(iIndex)

            cRestrictionTypes = CType(cItem.Tag, cTillRestrictionsRec)

            If (Not cRestrictionTypes Is Nothing) Then

                ' Opening with ID=-1 gives an empty, updatable recordset that AddNew can append
                ' to.
                Me.Open("Select * From " & TableName & " Where ID=-1", False)
                Me.AddNew()
                Fields("RestrictionType", Nothing) = eType
                Fields("TypeOffset", Nothing) = lOffset

                Fields("TerminalNo", Nothing) = cRestrictionTypes.m_iTerminalNo

                ' A failed insert sets the result to False, but the loop still goes on to save the
                ' remaining items.
                If (Me.Update() = False) Then
                    SaveListView = False
                End If
                Me.Close()

            End If


        Next


    End Function

    ''' <summary>
    ''' Columns are created only when the control has none, so calling this again keeps the existing
    ''' layout; items are always cleared and reloaded.
    ''' </summary>
    Public Sub InitListView(ByVal lOffset As Long, ByVal objListView As ListView, ByVal eType As cTillRestrictionsRec.eNumRestrictionTypes)

        Dim cRestrictions As cTillRestrictionsRec

        'Make the columns.
        If objListView.Columns.Count < 1 Then

            objListView.Columns.Clear()
            'Columns for the listview control

            objListView.Columns.Add("TillNo", 150, System.Windows.Forms.HorizontalAlignment.Left)
            objListView.Columns.Add("Description", 140, System.Windows.Forms.HorizontalAlignment.Left)

        End If

        objListView.Items.Clear()

        If (Open("Select * From " & Me.TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType & " Order By TerminalNo", False)) Then

            While EOF = False

                ' Each row gets a new record object rather than the cached one, so editing the
                ' list does not change the cache.
                cRestrictions = New cTillRestrictionsRec
                cRestrictions.InitFromDatabase(Me)
                Me.AddListItem(cRestrictions, objListView)
                MoveNext()

            End While

        End If

        Me.Close()

    End Sub

    ''' <summary>
    ''' Builds a filter from the arguments; a zero or negative offset or terminal number is left
    ''' out, which means any value. For type 2, offset 0 and terminal 5 the filter is
    ''' "RestrictionType=2 AND TerminalNo=5".
    ''' </summary>
    Public Overloads Function Find(ByVal lOffset As Long, ByVal eType As cTillRestrictionsRec.eNumRestrictionTypes, ByVal iTerminalNo As Integer) As Boolean

        Dim szFilter As String
        szFilter = "RestrictionType=" & eType
        If (lOffset > 0) Then
            szFilter = szFilter & " AND TypeOffset=" & lOffset
        End If

        If (iTerminalNo > 0) Then
            szFilter = szFilter & " AND TerminalNo=" & iTerminalNo
        End If
        ' The ordering is set before the base Find is called, so matches are visited in terminal
        ' order.
        Me.OrderBy = "TerminalNo"
        Return Me.Find(szFilter, False)

    End Function

End Class
