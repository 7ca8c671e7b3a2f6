' Stores and checks date-range restrictions held in the DateRestrictions table, where each row is
' tied to a restriction type, a type offset and a line number. Rows arrive from the server through
' DecodeRenvaDexLine, after RenvaDexGetDataPreFetch has deleted the rows for that program's type.
' They are edited through a ListView that InitListView fills and SaveListView writes back in full.
' A Shared Hashtable maps "RestrictionType:TypeOffset:LineNum" keys to cDateRestrictionsRec
' objects; Cache fills it lazily on the first GetRestrictions or IsAllowed call, and each method
' that deletes rows here also drops the matching entries. The field, program and index collections
' are Shared and built once by the first constructor call.
Imports System.ServiceProcess
Imports System.Web
Imports System.Windows.Forms

Public Class cDateRestrictions
    Inherits cRecordset
    ''' <summary>
    ''' These collections are shared by all instances and filled only by the first constructor call,
    ''' so every instance returns the same field, program and index definitions.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Private m_bWantDescription As Boolean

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


    Public Property WantDescription() As Boolean
        Get
            Return m_bWantDescription
        End Get
        Set(ByVal value As Boolean)
            m_bWantDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Runs before a server fetch and deletes the rows matching the program's where clause, which
    ''' the constructor sets to that program's RestrictionType. It then drops cached entries of that
    ''' type so stale rows are not returned. If the delete fails it returns False and leaves the
    ''' cache untouched.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        If Execute("Delete From " & TableName & " WHERE " & objProgInfo.szWhereClause, True) Then
            Select Case objProgInfo.ProgramNo
                Case cProgramItems.enumProgramOptions.eAdjustMents
                    ClearCache(cDateRestrictionsRec.eNumRestrictionTypes.eAdjustments)
                Case cProgramItems.enumProgramOptions.eRearImages
                    ClearCache(cDateRestrictionsRec.eNumRestrictionTypes.eRearImages)
            End Select
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the enabled cached records for the type and offset, loading the whole table on first
    ''' use. The list follows Hashtable enumeration order, not LineNum order, and is empty when
    ''' nothing matches.
    ''' </summary>
    Public Function GetRestrictions(ByVal eType As cDateRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long) As ArrayList
        Dim objRest As cDateRestrictionsRec = Nothing
        Dim arrList As ArrayList = New ArrayList
        ' Once Cache has run, the table is not reloaded here even if it came back empty, because
        ' m_Cache is then non-Nothing.
        If m_Cache Is Nothing Then
            Cache()
        End If
        If Not m_Cache Is Nothing Then
            For Each objDictEntry As DictionaryEntry In m_Cache
                objRest = objDictEntry.Value
                If Not objRest Is Nothing Then
                    If objRest.m_eRestrictionType = eType And objRest.m_Enabled And objRest.m_lTypeOffset = lOffset Then
                        arrList.Add(objRest)
                    End If
                End If
            Next
        End If
        Return arrList
    End Function
    'ID | RestrictionType | TypeOffset | LineNum | DateFrom | DateTo | Enabled 
    'this gets called when we get the date restrictions record from the server. 
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        Dim arrParts() As String
        Dim i As Integer
        Dim objFI As cFieldInfo
        Dim szValue As String

        ' Empty lines are ignored. A line whose Chr(3)-separated part count differs from
        ' arrFields.Count is dropped without touching the table.
        If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
            arrParts = szLine.Split(Chr(3))
            Dim lStockBuildingUnit As Long
            Dim szExternalRef As String = String.Empty
            If arrParts.Length = arrFields.Count Then
                ' The ID = -1 query opens an empty recordset, so EOF is normally true and a new
                ' row is added; Edit only runs if exactly one row with that ID exists.
                If Open("Select * From " & TableName & " WHERE ID = -1", False) AndAlso RecordCount <= 1 Then
                    If EOF Then
                        AddNew()
                    Else
                        Edit()
                    End If
                    ' Parts are matched to arrFields by position, so the incoming column order
                    ' must match arrFields; a Nothing entry skips its part.
                    For i = 0 To arrFields.Count - 1
                        objFI = arrFields(i)
                        If Not objFI Is Nothing Then
                            szValue = arrParts(i)
                            Select Case objFI.Type
                                Case cFieldInfo.enumdbFieldType.DateTime
                                    ' Expects the form day/month/year hours:mins:secs. A value
                                    ' that does not split into exactly two pieces on a space is
                                    ' skipped, leaving the field unset.
                                    Dim arrDateTime() As String = szValue.Split(" ")
                                    If arrDateTime.Length = 2 Then
                                        Dim szDate As String = arrDateTime(0)
                                        Dim szTime As String = arrDateTime(1)
                                        Dim arrDate() As String = szDate.Split("/")
                                        Dim arrTime() As String = szTime.Split(":")
                                        Dim lSeconds As Integer
                                        Dim lMins As Integer
                                        Dim lHours As Integer
                                        Dim lYear As Integer
                                        Dim lMonth As Integer
                                        Dim lDay As Integer
                                        ' Each piece is converted separately, and a piece that
                                        ' fails to convert stays 0. All pieces stay 0 when the
                                        ' date or time does not split into exactly three; for
                                        ' example, a time of 08:30 leaves hours, minutes and
                                        ' seconds all 0.
                                        If arrDate.Length = 3 Then
                                            Try
                                                lDay = arrDate(0)
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                lMonth = arrDate(1)
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                lYear = arrDate(2)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                        If arrTime.Length = 3 Then
                                            Try
                                                lHours = arrTime(0)
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                lMins = arrTime(1)
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                lSeconds = arrTime(2)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                        Fields(objFI.FieldName) = cUtilities.MakeDate(lDay, lMonth, lYear, lHours, lMins, lSeconds)
                                    End If
                                Case cFieldInfo.enumdbFieldType.BitField
                                    ' Only the exact text "1" stores True; "0", "true" or an empty
                                    ' part all store False.
                                    If arrParts(i) = "1" Then
                                        Fields(objFI.FieldName) = True
                                    Else
                                        Fields(objFI.FieldName) = False
                                    End If
                                Case Else
                                    ' All other field types store the raw text unchanged.
                                    Fields(objFI.FieldName) = szValue
                            End Select
                        End If
                    Next
                    Update()
                End If
                ' Close runs even when Open fails.
                Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes every cached record of one type by key prefix. The trailing colon keeps type 1 from
    ''' also clearing type 10 keys such as "10:3:1". Keys are collected first because a Hashtable
    ''' cannot be changed while it is being enumerated.
    ''' </summary>
    Public Sub ClearCache(ByVal eType As cDateRestrictionsRec.eNumRestrictionTypes)
        Dim szKey As String
        Dim arrKeys As New ArrayList

        If Not m_Cache Is Nothing Then
            For Each objDictEntry As DictionaryEntry In m_Cache
                szKey = objDictEntry.Key
                If szKey IsNot Nothing AndAlso szKey.StartsWith(CInt(eType) & ":") Then
                    arrKeys.Add(szKey)
                End If
            Next
        End If
        ' When m_Cache is Nothing, arrKeys stays empty, so this loop never touches the cache.
        For Each szKey In arrKeys
            If m_Cache.ContainsKey(szKey) Then
                m_Cache.Remove(szKey)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Sets the table name on each instance but builds the Shared definitions only while they are
    ''' still Nothing, so later instances reuse the first ones.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        TableName = "DateRestrictions"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            ' Registers one program per restriction type, each filtering on its own
            ' RestrictionType; RenvaDexGetDataPreFetch uses that where clause to delete the type's
            ' rows.
            AddProg(cProgramItems.enumProgramOptions.eAdjustMents, "AdjustmentDateRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & cDateRestrictionsRec.eNumRestrictionTypes.eAdjustments, True, "RestrictionType=" & cDateRestrictionsRec.eNumRestrictionTypes.eAdjustments)
            AddProg(cProgramItems.enumProgramOptions.eRearImages, "RearImageRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & cDateRestrictionsRec.eNumRestrictionTypes.eRearImages, True, "RestrictionType=" & cDateRestrictionsRec.eNumRestrictionTypes.eRearImages)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("RestrictionType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RestrictionType")
            AddField("TypeOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "TypeOffset")
            AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "LineNum")
            AddField("DateFrom", cFieldInfo.enumdbFieldType.DateTime, 0, 5, False, "DateFrom")
            AddField("DateTo", cFieldInfo.enumdbFieldType.DateTime, 0, 5, False, "DateTo")
            AddField("Enabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Enabled")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' The single index covers RestrictionType and TypeOffset, the pair that the queries
            ' and cache lookups here filter on.
            Dim sIndex() As String = {"RestrictionType", "TypeOffset"}
            AddIndex(1, sIndex)
        End If
    End Sub

    ''' <summary>
    ''' First deletes rows with a RestrictionType below 1, then removes rows that repeat the same
    ''' type, offset and line number.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        DeleteALL("RestrictionType < 1")
        Dim arrIDs As New ArrayList
        Dim arrUniqueGroups As New Hashtable
        Dim szGroupKey As String

        'remove duplicate groups. keep the older one.

        If Open("Select * from " & TableName & " order by ID") Then
            While Not EOF
                szGroupKey = LongValue("RestrictionType") & ":" & LongValue("TypeOffset") & ":" & LongValue("LineNum")
                If Not arrUniqueGroups.ContainsKey(szGroupKey) Then
                    arrUniqueGroups.Add(szGroupKey, Nothing)
                Else
                    arrIDs.Add(LongValue("ID"))
                End If
                MoveNext()
            End While
        End If
        ' Deletes run only after Close, so the recordset being scanned is not changed while it is
        ' read.
        Close()
        For i As Integer = 0 To arrIDs.Count - 1
            DeleteALL("ID=" & arrIDs(i))
        Next
    End Sub

    ''' <summary>
    ''' Removes one entry by exact key; an empty key or a cache not yet built is ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not m_Cache Is Nothing Then
            If m_Cache.Contains(szKey) Then
                m_Cache.Remove(szKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Must match the key format built in UpdateCache and the prefix tested in ClearCache, or
    ''' entries cannot be found or cleared.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("RestrictionType") & ":" & LongValue("TypeOffset") & ":" & LongValue("LineNum")
        End Get
    End Property

    'remove all cached restrictions of this type and offset.
    Private Sub RemoveCache(ByVal lTypeOffset As Long, ByVal eType As cDateRestrictionsRec.eNumRestrictionTypes)
        ' Matches on the cached record's own type and offset rather than parsing the key. Removal
        ' happens after the scan because the Hashtable cannot change during enumeration.
        Dim objRest As cDateRestrictionsRec
        Dim szKey As String
        Dim arrKeys As ArrayList
        If Not m_Cache Is Nothing Then
            arrKeys = New ArrayList
            For Each objDictEntry As DictionaryEntry In m_Cache
                objRest = objDictEntry.Value
                If Not objRest Is Nothing AndAlso (objRest.m_eRestrictionType = eType And objRest.m_lTypeOffset = lTypeOffset) Then
                    szKey = objDictEntry.Key
                    arrKeys.Add(szKey)
                End If
            Next
            For Each szKey In arrKeys
                m_Cache.Remove(szKey)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refreshes or adds the cache entry for the row the recordset is currently on, so it must be
    ''' called while positioned on a valid row. An existing record object is reused and overwritten
    ''' in place.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szKey As String
        Dim objRest As cDateRestrictionsRec

        szKey = LongValue("RestrictionType") & ":" & LongValue("TypeOffset") & ":" & LongValue("LineNum")
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(szKey) Then
                objRest = CType(m_Cache.Item(szKey), cDateRestrictionsRec)
            Else
                objRest = New cDateRestrictionsRec
                m_Cache.Add(szKey, objRest)
            End If
            objRest.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from every row, disabled ones included. If Open fails, the cache is
    ''' left empty but non-Nothing, so lazy loads will not retry.
    ''' </summary>
    Public Overrides Sub Cache()
        Dim szKey As String
        Dim objRest As cDateRestrictionsRec
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * From " & TableName) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub

    'check the date and maybe return validdates
    'so we must return true if it passes any tests.
    Public Function IsAllowed(ByVal eType As cDateRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long, ByVal dtTestDate As DateTime, ByRef szValidDates As String) As Boolean
        ' Returns True when the offset is below 1, when no enabled restriction exists for the type
        ' and offset, or when any of them accepts the date through DateValid. It returns False
        ' only if enabled restrictions exist and none accepts the date; for example, two enabled
        ' ranges that both reject the date give False, with szValidDates holding both ranges on
        ' separate lines.
        Dim objRest As cDateRestrictionsRec = Nothing
        Dim bCanDo As Boolean = True
        Dim lNum As Long = 0


        ' On this early return, szValidDates keeps whatever the caller passed in.
        If lOffset < 1 Then
            Return True
        End If

        If m_Cache Is Nothing Then
            Cache()
        End If
        'must scan for all the type an offset.
        szValidDates = String.Empty
        If Not m_Cache Is Nothing Then
            For Each objDictEntry As DictionaryEntry In m_Cache
                objRest = objDictEntry.Value
                If Not objRest Is Nothing AndAlso (objRest.m_eRestrictionType = eType And objRest.m_Enabled And objRest.m_lTypeOffset = lOffset) Then
                    ' lNum counts matches so that "no restrictions" can be told apart from "every
                    ' range rejected the date".
                    lNum = lNum + 1
                    If szValidDates.Length > 0 Then
                        szValidDates = szValidDates & vbNewLine
                    End If
                    ' Scanning stops at the first accepting range, so szValidDates then holds only
                    ' the ranges visited so far, in Hashtable order.
                    szValidDates = szValidDates & objRest.DateRangeString
                    If objRest.DateValid(dtTestDate) Then
                        bCanDo = False
                        Exit For
                    End If
                End If
            Next
        End If
        ' No matching restriction means the type and offset are unrestricted, so bCanDo is forced
        ' to False to make the result True.
        If lNum = 0 Then
            bCanDo = False
        End If
        Return Not bCanDo
    End Function


    ''' <summary>
    ''' Finds a subitem by its Name and sets its text, or appends a new named subitem. Calling
    ''' InitItem again on the same item therefore updates columns rather than duplicating them.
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

    ''' <summary>
    ''' The Tag keeps the record so SaveListView can read it back. Subitems "1" and "2" fill the To
    ''' and Enabled columns, after the item text in the From column.
    ''' </summary>
    Public Sub InitItem(ByVal cItem As ListViewItem, ByVal objDetRec As cDateRestrictionsRec)
        Dim szVal1 As String = String.Empty
        Dim szVal2 As String = String.Empty
        cItem.Tag = objDetRec
        cItem.Text = objDetRec.StartDateString
        UpdateSubItem(cItem, "1", objDetRec.EndDateString)
        UpdateSubItem(cItem, "2", objDetRec.m_Enabled)

    End Sub

    ''' <summary>
    ''' Only the first selected item is removed.
    ''' </summary>
    Public Sub RemoveSelectedItem(ByVal objListView As ListView)
        Dim cItem As ListViewItem
        If objListView.SelectedItems.Count > 0 Then
            cItem = objListView.SelectedItems(0)
            If Not cItem Is Nothing Then
                RemoveItem(cItem, objListView)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the item from the ListView only; the table changes only when SaveListView rewrites
    ''' it.
    ''' </summary>
    Public Sub RemoveItem(ByVal cItem As ListViewItem, ByVal objListView As ListView)
        If Not cItem Is Nothing Then
            objListView.Items.Remove(cItem)
        End If
    End Sub

    Public Sub AddListItem(ByVal objDetRec As cDateRestrictionsRec, ByVal objListView As ListView)
        Dim cItem As ListViewItem
        cItem = New ListViewItem
        InitItem(cItem, objDetRec)
        objListView.Items.Add(cItem)
    End Sub

    ''' <summary>
    ''' Deletes all rows for the type and offset, writing eType as its numeric value. The matching
    ''' cache entries are dropped only if the delete succeeds.
    ''' </summary>
    Public Function DeleteRestriction(ByVal eType As cDateRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long) As Boolean
        Dim bRet As Boolean
        bRet = False
        If Execute("Delete From " & TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType, False) Then
            bRet = True
            RemoveCache(lOffset, eType)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Replaces the saved set with the ListView contents: deletes the type and offset's rows and
    ''' cache entries, then inserts each item's Tag record with LineNum 1, 2, 3 in list order. Items
    ''' without a record are skipped and use no line number. A failed insert sets the result to
    ''' False, but the remaining items are still written; a failed delete returns False with nothing
    ''' inserted.
    ''' </summary>
    Public Function SaveListView(ByVal lOffset As Long, ByVal objListView As ListView, ByVal eType As cDateRestrictionsRec.eNumRestrictionTypes) As Boolean
        Dim bRet As Boolean = True
        Dim i As Integer
        Dim objRec As cDateRestrictionsRec
        Dim lLineNum As Long = 1
        If Execute("Delete From " & TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType, False) Then
            RemoveCache(lOffset, eType)
            For i = 0 To objListView.Items.Count - 1
                objRec = objListView.Items(i).Tag
                If Not objRec Is Nothing Then
                    Open("Select * From " & TableName & " Where ID=-1", False)
                    AddNew()
                    Fields("RestrictionType") = eType
                    Fields("TypeOffset") = lOffset
                    Fields("LineNum") = lLineNum
                    Fields("Enabled") = objRec.m_Enabled
                    Fields("DateFrom") = objRec.m_dtFromDate
                    Fields("DateTo") = objRec.m_dtToDate
                    If Not Update() Then
                        bRet = False
                    End If
                    lLineNum = lLineNum + 1
                    Close()
                End If
            Next
        Else
            bRet = False
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Columns are added only when the ListView has none, so existing columns are kept. Items are
    ''' always rebuilt from the table in LineNum order, the same order SaveListView writes them.
    ''' </summary>
    Public Sub InitListView(ByVal lOffset As Long, ByVal objListView As ListView, ByVal eType As cDateRestrictionsRec.eNumRestrictionTypes)
        Dim objRec As cDateRestrictionsRec
        If objListView.Columns.Count < 1 Then
            objListView.Columns.Clear()
            objListView.Columns.Add("From", 95, HorizontalAlignment.Left)
            objListView.Columns.Add("To", 95, HorizontalAlignment.Left)
            objListView.Columns.Add("Enabled", 80, HorizontalAlignment.Left)
        End If
        objListView.Items.Clear()
        If Open("Select * From " & TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType & " Order By LineNum", False) Then
            While Not EOF
                objRec = New cDateRestrictionsRec
                objRec.InitFromDatabase(Me)
                AddListItem(objRec, objListView)
                MoveNext()
            End While
        End If
        Close()
    End Sub

    ''' <summary>
    ''' An offset or line number of 0 or less omits that filter, so Find(0, eType, 0) matches every
    ''' row of the type. Results are ordered by LineNum before the base Find runs.
    ''' </summary>
    Public Overloads Function Find(ByVal lOffset As Long, ByVal eType As cDateRestrictionsRec.eNumRestrictionTypes, ByVal lLineNum As Long) As Boolean
        Dim szWhere As String
        szWhere = "RestrictionType=" & eType
        If lOffset > 0 Then    'or -1 for group...
            szWhere = szWhere & " AND TypeOffset=" & lOffset
        End If
        If lLineNum > 0 Then
            szWhere = szWhere & " AND LineNum=" & lLineNum
        End If
        OrderBy = "LineNum"
        Return Find(szWhere, False)
    End Function

End Class
