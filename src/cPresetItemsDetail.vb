''' <summary>
''' Stores the numbered detail lines of each preset type and keeps a shared two-level cache of them:
''' a Hashtable keyed by preset type whose values are cPresetItemsDetCacheRec objects, each holding
''' a SortedList of cPresetItemsDetailRec keyed by line number. Cache loads every row through
''' UpdateCache, which sends the current row to its type bucket and then to its line record, and
''' ReCache rebuilds one type. FindCache and UpdateCacheRec first load the whole cache when it has
''' not been built. cPresetItemsDetailRec.UpdateRec and DecodeRenvaDexLine write to the table, each
''' inserting or editing the row matched on PresetType and LineNum.
''' </summary>
Public Class cPresetItemsDetail
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance and maps a preset type to its cPresetItemsDetCacheRec. It stays
    ''' Nothing until Cache, UpdateCache or a lazy lookup creates it.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Cached indexed by iLineNum
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cPresetItemsDetCacheRec
        ''' <summary>
        ''' Maps line number to cPresetItemsDetailRec. Because it is a SortedList, enumeration runs
        ''' in ascending line order.
        ''' </summary>
        Private m_arrRecs As SortedList

        Public Sub New()
            m_arrRecs = New SortedList
        End Sub
        ''' <summary>
        ''' Upserts the line for the recordset's current row. An existing record for that LineNum is
        ''' reused and refilled, so a second row with the same line number overwrites the first
        ''' instead of raising a duplicate-key error.
        ''' </summary>
        Public Sub InitFromDatabase(objRec As cRecordset)
            Dim iLineNo As Integer
            Dim prid As cPresetItemsDetailRec
            iLineNo = objRec.IntValue("LineNum")
            If (m_arrRecs.ContainsKey(iLineNo) = True) Then
                prid = m_arrRecs.Item(iLineNo)
            Else
                prid = New cPresetItemsDetailRec()
                m_arrRecs.Add(iLineNo, prid)
            End If

            prid.InitFromDatabase(objRec)

        End Sub
        ''' <summary>
        ''' Copies the fields of objRec into the cached record for its line, creating that record
        ''' when absent. The caller's object itself is never stored, so later changes to it do not
        ''' reach the cache.
        ''' </summary>
        Public Sub UpdateRec(objRec As cPresetItemsDetailRec)
            Dim objlinedet As cPresetItemsDetailRec

            If (m_arrRecs.ContainsKey(objRec.m_iLineNum) = True) Then
                objlinedet = m_arrRecs.Item(objRec.m_iLineNum)
            Else
                objlinedet = New cPresetItemsDetailRec()
                m_arrRecs.Add(objRec.m_iLineNum, objlinedet)
            End If
            'Update
            objlinedet.ItemText = objRec.ItemText
            objlinedet.ItemValueString1 = objRec.ItemValueString1
            objlinedet.ItemValueString2 = objRec.ItemValueString2
            objlinedet.m_iLineNum = objRec.m_iLineNum
            objlinedet.m_lID = objRec.m_lID
            objlinedet.m_ePresetType = objRec.m_ePresetType

        End Sub
        ''' <summary>
        ''' Returns a shallow copy. Adding or removing entries on the result leaves the cache
        ''' untouched, but the record objects are shared, so editing one edits the cached line.
        ''' </summary>
        Public Function GetCache() As SortedList
            If (m_arrRecs IsNot Nothing) Then
                Return m_arrRecs.Clone
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Returns Nothing when the line is not cached.
        ''' </summary>
        Public Function GetCacheRec(iLineNo As Integer) As cPresetItemsDetailRec
            If (m_arrRecs IsNot Nothing) Then
                If (m_arrRecs.ContainsKey(iLineNo) = True) Then
                    Return m_arrRecs.Item(iLineNo)
                End If
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Matches ItemText without regard to case, scanning in ascending line order, so when two
        ''' lines share a text the lowest line number wins. Returns Nothing when nothing matches;
        ''' szDesc must not be Nothing.
        ''' </summary>
        Public Function GetCacheFromDescription(ByVal szDesc As String) As cPresetItemsDetailRec
            Dim objRec As cPresetItemsDetailRec
            objRec = Nothing
            If (m_arrRecs IsNot Nothing) Then
                For Each objItem As DictionaryEntry In m_arrRecs
                    objRec = objItem.Value
                    If (objRec.ItemText.ToLower = szDesc.ToLower) Then
                        Return objRec
                    End If
                Next objItem
            End If
            Return Nothing
        End Function
        Public Sub Clear()
            m_arrRecs.Clear()
        End Sub
        ''' <summary>
        ''' Line numbers that are not present are ignored.
        ''' </summary>
        Public Sub RemoveLine(iLineNo As Integer)
            If (m_arrRecs.ContainsKey(iLineNo)) Then
                m_arrRecs.Remove(iLineNo)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' This is a representation of the database record
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cPresetItemsDetailRec
        ''' <summary>
        ''' PresetType plus LineNum identify the row in UpdateRec; m_lID is only read from the
        ''' database and never written back.
        ''' </summary>
        Public m_lID As Long
        Public m_ePresetType As cPresetItemsHead.eNumType
        Public m_iLineNum As Integer
        Private m_szVal1 As String
        Private m_szVal2 As String
        Private m_szText As String  'Description

        Sub New()

        End Sub

        ''' <summary>
        ''' The three string properties return String.Empty instead of Nothing when unset, so
        ''' comparisons and the numeric conversions below need no null checks.
        ''' </summary>
        Public Property ItemText() As String
            Get
                If (m_szText Is Nothing) Then
                    Return String.Empty
                Else
                    Return m_szText
                End If
            End Get
            Set(ByVal value As String)
                m_szText = value
            End Set
        End Property

        Public Property ItemValueString1() As String
            Get
                If (m_szVal1 Is Nothing) Then
                    Return String.Empty
                Else
                    Return m_szVal1
                End If
            End Get
            Set(ByVal value As String)
                m_szVal1 = value
            End Set
        End Property

        Public Property ItemValueString2() As String
            Get
                If (m_szVal2 Is Nothing) Then
                    Return String.Empty
                Else
                    Return m_szVal2
                End If
            End Get
            Set(ByVal value As String)
                m_szVal2 = value
            End Set
        End Property
        ''' <summary>
        ''' These are numeric views of the two value strings, parsed by cUtilities on each read; the
        ''' stored data stays text.
        ''' </summary>
        Public ReadOnly Property ItemValueInt1() As Integer
            Get
                Return cUtilities.StringToInt(ItemValueString1)
            End Get
        End Property
        Public ReadOnly Property ItemValueDouble1() As Double
            Get
                Return cUtilities.StringToDouble(ItemValueString1)
            End Get
        End Property
        Public ReadOnly Property ItemValueInt2() As Integer
            Get
                Return cUtilities.StringToInt(ItemValueString2)
            End Get
        End Property
        Public ReadOnly Property ItemValueLong1() As Long
            Get
                Return cUtilities.StringToLong(ItemValueString1)
            End Get
        End Property
        Public ReadOnly Property ItemValueLong2() As Long
            Get
                Return cUtilities.StringToLong(ItemValueString2)
            End Get
        End Property

        Public ReadOnly Property ItemValueDouble2() As Double
            Get
                Return cUtilities.StringToDouble(ItemValueString2)
            End Get
        End Property

        ''' <summary>
        ''' Expects the recordset to be positioned on a row of this table. PresetType is read as an
        ''' integer and converted to the enum.
        ''' </summary>
        Public Sub InitFromDatabase(dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_ePresetType = dbRec.IntValue("PresetType")
            m_iLineNum = dbRec.IntValue("LineNum")
            m_szVal1 = dbRec.StringValue("ItemData")
            m_szText = dbRec.StringValue("ItemText")
            m_szVal2 = dbRec.StringValue("ItemData2")

        End Sub
        ''' <summary>
        ''' Writes this record to the row matching PresetType and LineNum, inserting one when no row
        ''' matches. Returns the result of Update, or False when the query cannot be opened; the
        ''' recordset is closed in both cases. The in-memory cache is not touched here.
        ''' </summary>
        Public Function UpdateRec() As Boolean
            Dim iLineNo As Integer
            Dim objPresetItemsDet As cPresetItemsDetail

            objPresetItemsDet = New cPresetItemsDetail()

            iLineNo = m_iLineNum
            If (objPresetItemsDet.Open("Select * From " & objPresetItemsDet.TableName & " Where PresetType=" & m_ePresetType & " AND LineNum=" & iLineNo, False) = True) Then
                If (objPresetItemsDet.EOF = True) Then
                    ' Only a new row needs its key columns set; an edited row already has them
                    ' because it was found by them.
                    objPresetItemsDet.AddNew()
                    objPresetItemsDet.Fields("PresetType") = m_ePresetType
                    objPresetItemsDet.Fields("LineNum") = m_iLineNum
                Else
                    objPresetItemsDet.Edit()
                End If

                objPresetItemsDet.Fields("ItemData") = m_szVal1
                objPresetItemsDet.Fields("ItemText") = m_szText
                objPresetItemsDet.Fields("ItemData2") = m_szVal2

                UpdateRec = objPresetItemsDet.Update()

            End If

            objPresetItemsDet.Close()

        End Function

    End Class

    ''' <summary>
    ''' Metadata is built once by the first constructor and then shared by all instances through
    ''' ProgramInfo, FieldInfo and IndexInfo.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' TableName is set for each instance before any query. The shared collections are filled only
    ''' while they are still Nothing, so later instances skip the AddProg, AddField and AddIndex
    ''' calls.
    ''' </summary>
    Sub New()
        TableName = "PresetItemsDetail"
        RenvaDexTableName = "PresetItemsDetail"
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection()

            AddProg(cProgramItems.enumProgramOptions.ePresetValues, "Preset Items", "frmPresetItems", 0, True, True, False, True, True, True, True, False, String.Empty, False, String.Empty)

        End If

        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection()
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)

            AddField("PresetType", cFieldInfo.enumdbFieldType.Int, 0, 6, True, "")
            AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("ItemData", cFieldInfo.enumdbFieldType.nVarCharField, 0, 120, False, "")
            AddField("ItemText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 120, False, "")
            AddField("ItemData2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 120, False, "")

        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection()

            ' Builds a single-column index on PresetType, the column every query in this class
            ' filters or orders by.
            Dim sArray(0) As String

            sArray(0) = "PresetType"

            AddIndex(1, sArray, False)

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
    ''' Imports one transfer line whose fields are separated by Chr(3) and must match arrFields in
    ''' number and order; otherwise the line is skipped. The row with the same PresetType and
    ''' LineNum is edited, or added when none exists, and nothing is written when more than one row
    ''' matches.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(arrFields As ArrayList, objProgram As cProgInfo, szLine As String)
        Dim RecFields() As String
        Dim szFields As String
        Dim szReportName As String
        Dim objUserGroup As cPresetItemsHead.eNumType
        Dim iOption As Integer
        Dim iLineNo As Integer

        If (szLine IsNot Nothing) Then
            If (szLine.Length > 0) Then

                RecFields = szLine.Split(Chr(3))

                szFields = String.Empty
                szReportName = String.Empty

                If (RecFields.Length = arrFields.Count) Then

                    objUserGroup = cPresetItemsHead.eNumType.eNONE
                    objUserGroup = cUtilities.StringToInt(GetRecievedFieldVal("PresetType", RecFields, arrFields))

                    iLineNo = cUtilities.StringToInt(GetRecievedFieldVal("LineNum", RecFields, arrFields))

                    If (Open("Select * From " & TableName & " WHERE PresetType=" & objUserGroup & " AND LineNum=" & iLineNo, False) = True) Then
                        If (RecordCount <= 1) Then
                            If (EOF = True Or BOF = True) Then
                                AddNew()
                            Else
                                Edit()
                            End If
                            'Write fields
                            For iOption = 0 To arrFields.Count - 1
                                Dim objField As cFieldInfo = arrFields(iOption)
                                If (objField IsNot Nothing) Then
                                    Dim szVal As String = RecFields(iOption)

                                    Select Case objField.Type

                                        ' Bit fields become True only for the text "1"; every
                                        ' other field type gets the raw string.
                                        Case cFieldInfo.enumdbFieldType.BitField
                                            If RecFields(iOption) = "1" Then
                                                Fields(objField.FieldName) = True
                                            Else
                                                Fields(objField.FieldName) = False
                                            End If
                                        Case Else
                                            Fields(objField.FieldName) = szVal
                                    End Select
                                End If
                            Next
                            Update()
                        End If
                    End If
                    ' Close runs whenever the field count matched, whether or not a row was
                    ' written.
                    Close()
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Empties the whole table before an import, so lines decoded afterwards rebuild it. Returns
    ''' the Execute result.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean

        If (Execute("Delete From " & TableName, True) = True) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Routes the current row into the shared cache: it finds or creates the bucket for the row's
    ''' PresetType, then lets that bucket upsert the line. Cache and ReCache call it once per row
    ''' while walking an open recordset.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim db As cPresetItemsHead.eNumType
        Dim cacheRec As cPresetItemsDetCacheRec

        db = Me.IntValue("PresetType")

        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable()
        End If

        If (m_Cache IsNot Nothing) Then

            If (m_Cache.ContainsKey(db) = True) Then
                cacheRec = m_Cache(db)
            Else
                cacheRec = New cPresetItemsDetCacheRec()
                m_Cache.Add(db, cacheRec)
            End If
            cacheRec.InitFromDatabase(Me)

        End If

    End Sub
    Public Sub ClearCache()
        If (m_Cache IsNot Nothing) Then
            m_Cache.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Updates the cache only, not the database. When the cache has never been built it is first
    ''' loaded in full, so the change lands in a complete cache rather than a one-entry one.
    ''' </summary>
    Public Sub UpdateCacheRec(objRec As cPresetItemsDetailRec)
        Dim db As cPresetItemsHead.eNumType
        Dim cacheRec As cPresetItemsDetCacheRec

        db = objRec.m_ePresetType

        If (m_Cache Is Nothing) Then
            Cache()
        End If

        If (m_Cache IsNot Nothing) Then
            If (m_Cache.ContainsKey(db) = True) Then
                cacheRec = m_Cache(db)
            Else
                cacheRec = New cPresetItemsDetCacheRec()
                m_Cache.Add(db, cacheRec)
            End If
            cacheRec.UpdateRec(objRec)
        End If
    End Sub
    Public Overrides Sub RemoveCacheRec(szKey As String)
        Dim db As cPresetItemsHead.eNumType
        Dim cacheRec As cPresetItemsDetCacheRec
        If (szKey IsNot Nothing) Then
            If (szKey.Length > 0) Then
                If (m_Cache IsNot Nothing) Then
                    Dim i() As String = szKey.Split(":")
                    Dim iLineNo As Integer = -1
                    db = CInt(i(0))

                    If (i.Length >= 2) Then
                        iLineNo = CInt(i(1))
                    Else
                        iLineNo = 0
                    End If
                    If (iLineNo <> -1) Then
                        If (m_Cache.ContainsKey(db) = True) Then
                            cacheRec = m_Cache(db)
                            If (iLineNo > 0) Then
                                cacheRec.RemoveLine(iLineNo)
                            Else
                                cacheRec.Clear()
                            End If
                        End If
                    End If
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Reloads one preset type. With an existing cache, the type's lines are first cleared by
    ''' passing the type as a key with no line part, so rows deleted from the table leave the cache.
    ''' With no cache, a full Cache load runs first.
    ''' </summary>
    Public Sub ReCache(ByVal ePresetType As cPresetItemsHead.eNumType)
        If (m_Cache Is Nothing) Then
            Cache()
        Else
            RemoveCacheRec(ePresetType)
        End If
        If (Me.Open("Select * from " & TableName & " Where PresetType=" & ePresetType & " Order By PresetType,LineNum", True) = True) Then
            Do While (Me.EOF = False)
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Performs a full rebuild: it empties or creates the shared table, then feeds every row
    ''' through UpdateCache. Existing buckets are discarded, not merged.
    ''' </summary>
    Public Overrides Sub Cache()
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable()
        Else
            m_Cache.Clear()
        End If

        If (Me.Open("Select * from " & TableName & " Order By PresetType", True) = True) Then

            While (Me.EOF = False)

                Me.UpdateCache()

                Me.MoveNext()

            End While

        End If

        Me.Close()
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.IntValue("PresetType") & ":" & Me.IntValue("LineNum")
        End Get
    End Property

    ''' <summary>
    ''' Returns a new SortedList holding the type's lines. The list is empty, never Nothing, when
    ''' the type has no cached lines, and the entries are the cached record objects themselves.
    ''' </summary>
    Public Function GetCacheArray(ePresetType As cPresetItemsHead.eNumType) As SortedList
        Dim hrt As New SortedList
        Dim objCache As cPresetItemsDetCacheRec

        objCache = FindCache(ePresetType)

        If (objCache IsNot Nothing) Then
            Dim c As SortedList
            c = objCache.GetCache
            If (c IsNot Nothing) Then
                For Each kvp As DictionaryEntry In c
                    hrt.Add(kvp.Key, kvp.Value)
                Next
            End If
        End If

        Return hrt

    End Function

    ''' <summary>
    ''' Loads the whole cache on first use and returns Nothing when the type has no rows.
    ''' </summary>
    Public Function FindCache(ePresetType As cPresetItemsHead.eNumType) As cPresetItemsDetCacheRec
        Dim rrr As cPresetItemsDetCacheRec
        If (m_Cache Is Nothing) Then
            Cache()
        End If

        If (m_Cache.ContainsKey(ePresetType) = True) Then
            rrr = m_Cache(ePresetType)
        Else
            rrr = Nothing
        End If

        Return rrr
    End Function

    Public Function FindCache(ePresetType As cPresetItemsHead.eNumType, iLineNum As Integer) As cPresetItemsDetailRec
        Dim objRec As cPresetItemsDetailRec

        Dim objCache As cPresetItemsDetCacheRec

        objCache = FindCache(ePresetType)
        If (objCache IsNot Nothing) Then
            ' The SortedList indexer returns Nothing for a missing line number, so an absent line
            ' yields Nothing rather than an exception.
            objRec = objCache.GetCache()(iLineNum)
        Else
            objRec = Nothing
        End If

        Return objRec
    End Function


    ''' <summary>
    ''' Fills the combo straight from the table, not the cache, in line order. Each item's ItemData
    ''' is its line number, and the optional none entry uses 0. SelectedIndex is set to 0 once, when
    ''' the first table row is added.
    ''' </summary>
    Public Sub InitCombo(eType As cPresetItemsHead.eNumType, ByRef objCombo As CustomControl.ComboBoxEx, szNoneText As String)
        Dim oItem As CustomControl.ComboBoxExItem
        Dim bFirst As Boolean = True
        Dim iIndex As Integer = 0
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        ' szNoneText must not be Nothing; an empty string adds no none entry.
        If (szNoneText.Length > 0) Then

            Dim objText As cPresetItemsDetail.cPresetItemsDetailRec
            objText = New cPresetItemsDetail.cPresetItemsDetailRec()
            oItem = New CustomControl.ComboBoxExItem()
            oItem.Item(1) = szNoneText
            oItem.ItemData = 0
            objCombo.Items.Add(oItem)
        End If
        If (Me.Open("SELECT * FROM " & TableName & " Where PresetType=" & eType & " ORDER BY LineNum", True)) Then
            While Me.EOF = False
                Dim r As New cPresetItemsDetail.cPresetItemsDetailRec
                r.InitFromDatabase(Me)
                oItem = New CustomControl.ComboBoxExItem()
                oItem.Item(1) = Me.StringValue("ItemText")
                oItem.ItemData = Me.LongValue("LineNum")
                objCombo.Items.Add(oItem)
                If (bFirst = True) Then
                    objCombo.SelectedIndex = iIndex
                    bFirst = False
                End If
                iIndex = iIndex + 1
                Me.MoveNext()
            End While
        End If
        Me.Close()
    End Sub

End Class
