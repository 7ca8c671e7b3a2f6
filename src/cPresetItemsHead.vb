''' <summary>
''' Holds one record per preset type and a shared Hashtable cache of them keyed by eNumType. Cache
''' loads every row through UpdateCache, while GetCache, SortedCache and FindCache load it lazily on
''' first use. RemoveCacheRec drops one type using the key CacheKey produces. The class also
''' supplies the labels and list rows for the five listed preset types, and UpdateDet writes a
''' detail line through cPresetItemsDetail without touching either cache.
''' </summary>
Public Class cPresetItemsHead
    Inherits cRecordset

    ''' <summary>
    ''' Maps preset type to cPresetItemsHeadRec and is shared by all instances; it stays Nothing
    ''' until first loaded.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' These values key both this cache and the detail cache and are stored in the integer
    ''' PresetType column.
    ''' </summary>
    Public Enum eNumType
        eNONE = 0
        eCashBack = 1
        eTimeAttendanceBreaks = 2
        eCollectionTimeIntervals = 3
        eSMSMessages = 4
        eTrackPresets = 5
    End Enum

    Public Class cPresetItemsHeadRec
        Public m_lID As Long
        Public m_ePresetType As eNumType
        Sub New()

        End Sub
        ''' <summary>
        ''' Reads the current row, converting the integer PresetType to the enum.
        ''' </summary>
        Public Sub InitFromDatabase(rst As cRecordset)
            m_lID = rst.LongValue("ID")
            m_ePresetType = rst.IntValue("PresetType")

        End Sub
    End Class

    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' TableName is set for each instance, but the shared metadata collections are built only by
    ''' the first instance.
    ''' </summary>
    Sub New()
        TableName = "PresetItemsHead"
        RenvaDexTableName = "PresetItemsHead"
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection()

            AddProg(cProgramItems.enumProgramOptions.ePresetValues, "Preset Items", "frmPresetItems", 0, True, True, False, True, False, True, True, False, String.Empty, False, String.Empty)

        End If

        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection()
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)

            AddField("PresetType", cFieldInfo.enumdbFieldType.Int, 0, 6, True, String.Empty)

        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection()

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

    Public Overrides ReadOnly Property ProgramInfo() As EposDatabase.cCollection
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
    ''' Adds three fixed columns and does nothing when objList is Nothing.
    ''' </summary>
    Public Sub InitListView(objList As ListView)
        If (objList IsNot Nothing) Then
            objList.Columns.Clear()
            objList.Columns.Add("1", 400).Text = "Text"
            objList.Columns.Add("2", 200).Text = "Value1"
            objList.Columns.Add("3", 200).Text = "Value2"
        End If
    End Sub

    ''' <summary>
    ''' Returns the display label for each type; eNONE and any unlisted value give String.Empty.
    ''' </summary>
    Public Function GetDesc(ePresetType As eNumType) As String

        Select Case ePresetType
            Case eNumType.eCashBack
                Return "Cash Back"
            Case eNumType.eTimeAttendanceBreaks
                Return "TA Breaks"
            Case eNumType.eCollectionTimeIntervals
                Return "Collection Time Intervals"
            Case eNumType.eSMSMessages
                Return "SMS Messages"
            Case eNumType.eTrackPresets
                Return "Track Presets"
            Case Else
                Return String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Writes straight to the detail table through UpdateRec, inserting or editing the row for
    ''' eType and iLineNo. Neither cache is updated, so cached lines stay as they were until
    ''' UpdateCacheRec or ReCache runs.
    ''' </summary>
    Public Sub UpdateDet(iLineNo As Integer, eType As eNumType, szText As String, szValue1 As String, szValue2 As String)
        Dim objPresetItemsDet As cPresetItemsDetail

        objPresetItemsDet = New cPresetItemsDetail()
        With New EposDatabase.cPresetItemsDetail.cPresetItemsDetailRec
            .m_ePresetType = eType
            .m_iLineNum = iLineNo
            .ItemText = szText
            .ItemValueString1 = szValue1
            .ItemValueString2 = szValue2
            .UpdateRec()
        End With

    End Sub

    ''' <summary>
    ''' Lists the five preset types in a fixed order regardless of table contents or the filter
    ''' arguments. Each item's ItemData holds its type value.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As EposDatabase.cProgramItems.enumProgramOptions, szFilterField As String, szFilter As String, szAppPath As String)

        objView.ClearItems()

        Dim oItem As CustomControl.RoundedListview.RoundedListViewItem

        oItem = New CustomControl.RoundedListview.RoundedListViewItem
        oItem.Item(1, 1) = String.Empty
        oItem.Item(2, 1) = GetDesc(eNumType.eCashBack)
        oItem.ItemData = eNumType.eCashBack
        objView.AddItem(oItem)

        oItem = New CustomControl.RoundedListview.RoundedListViewItem
        oItem.Item(1, 1) = String.Empty
        oItem.Item(2, 1) = GetDesc(eNumType.eTimeAttendanceBreaks)
        oItem.ItemData = eNumType.eTimeAttendanceBreaks
        objView.AddItem(oItem)

        oItem = New CustomControl.RoundedListview.RoundedListViewItem
        oItem.Item(1, 1) = String.Empty
        oItem.Item(2, 1) = GetDesc(eNumType.eCollectionTimeIntervals)
        oItem.ItemData = eNumType.eCollectionTimeIntervals
        objView.AddItem(oItem)

        oItem = New CustomControl.RoundedListview.RoundedListViewItem
        oItem.Item(1, 1) = String.Empty
        oItem.Item(2, 1) = GetDesc(eNumType.eSMSMessages)
        oItem.ItemData = eNumType.eSMSMessages
        objView.AddItem(oItem)

        oItem = New CustomControl.RoundedListview.RoundedListViewItem
        oItem.Item(1, 1) = String.Empty
        oItem.Item(2, 1) = GetDesc(eNumType.eTrackPresets)
        oItem.ItemData = eNumType.eTrackPresets
        objView.AddItem(oItem)

    End Sub

    ''' <summary>
    ''' Rebuilds the shared cache from every row; types no longer in the table are dropped.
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

    ''' <summary>
    ''' Loads lazily and returns a shallow copy of the Hashtable, so callers can add or remove keys
    ''' freely but share the record objects.
    ''' </summary>
    Public ReadOnly Property GetCache() As Hashtable
        Get

            If (m_Cache Is Nothing) Then
                Cache()
            End If

            If (m_Cache IsNot Nothing) Then
                Return m_Cache.Clone
            End If

            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Copies the cache into a list ordered by type value. It returns Nothing, not an empty list,
    ''' when the cache holds no types, because the list is created only on the first entry.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim SortedList1 As SortedList = Nothing

            Dim h As Hashtable = Me.GetCache()

            If (h IsNot Nothing) Then

                For Each kvp As DictionaryEntry In h

                    If (SortedList1 Is Nothing) Then
                        SortedList1 = New SortedList()
                    End If

                    SortedList1.Add(kvp.Key, kvp.Value)

                Next

            End If

            Return SortedList1

        End Get


    End Property

    ''' <summary>
    ''' Returns Nothing when the type has no head row.
    ''' </summary>
    Public Function FindCache(ePresetType As eNumType) As cPresetItemsHeadRec

        If (m_Cache Is Nothing) Then
            Cache()
        End If

        If (m_Cache.ContainsKey(ePresetType) = True) Then
            Return m_Cache(ePresetType)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' The key is the type number as text, as CacheKey produces, and is parsed with StringToInt;
    ''' for example, "5" removes eTrackPresets.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(szKey As String)
        Dim db As eNumType

        If (szKey IsNot Nothing) Then
            If (szKey.Length > 0) Then

                If (m_Cache IsNot Nothing) Then

                    db = cUtilities.StringToInt(szKey)
                    If (m_Cache.Contains(db)) Then
                        m_Cache.Remove(db)
                    End If

                End If


            End If
        End If

    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.IntValue("PresetType")
        End Get
    End Property

    ''' <summary>
    ''' Keeps one record per type: a second row with the same PresetType refills the existing
    ''' record, so the last row read wins.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim db As eNumType
        Dim prsh As cPresetItemsHeadRec

        db = Me.IntValue("PresetType")

        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable()
        End If

        If (m_Cache IsNot Nothing) Then
            If (m_Cache.ContainsKey(db)) Then
                prsh = m_Cache(db)
            Else
                prsh = New cPresetItemsHeadRec()
                m_Cache.Add(db, prsh)
            End If

            prsh.InitFromDatabase(Me)

        End If

    End Sub

End Class
