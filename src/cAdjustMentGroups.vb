''' <summary>
''' Table class for AdjustmentGroups, one head row per adjustment group (basket); the lines of each
''' group are in cAdjustMentGroupsDetail. Rows are cached in a Shared Hashtable keyed by
''' AdjustMentNo as a boxed Integer, like cAdjustMentGroupsDetail.
''' </summary>
Public Class cAdjustMentGroups
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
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

    Public Sub New()
        TableName = "AdjustmentGroups"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            AddProg(cProgramItems.enumProgramOptions.eAdjustMentGroups, _
                    "Adjustment Groups", "frmAdjustmentGroups", 0, _
                    True, False, True, True, False, _
                    True, True, False, _
                    String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' These column names must match cAdjustMentGroupsRec.InitFromDatabase.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("AdjustMentNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "AdjustMentNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("ModifierNo", cFieldInfo.enumdbFieldType.Int, 0, 1, False, "ModifierNo")
            AddField("ExcludeCondiments", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ExcludeCondiments")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szField(0) As String
            szField(0) = "AdjustMentNo"
            AddIndex(1, szField, False)
        End If
    End Sub

    ''' <summary>
    ''' The optional none row comes first with ItemData 0, then every cached group in number
    ''' order, with ItemData holding the group number.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim objComboItem As CustomControl.ComboBoxExItem

        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)
        If szNoneText <> "" Then
            objComboItem = New CustomControl.ComboBoxExItem
            objComboItem.Item(1) = 0
            objComboItem.Item(2) = szNoneText
            objComboItem.ItemData = 0
            objCombo.Items.Add(objComboItem)
        End If

        Dim srtGroups As SortedList = SortedCache
        If srtGroups IsNot Nothing Then
            For Each objEntry As DictionaryEntry In srtGroups
                Dim objRec As cAdjustMentGroupsRec = CType(objEntry.Value, cAdjustMentGroupsRec)
                objComboItem = New CustomControl.ComboBoxExItem
                objComboItem.Item(1) = objRec.AdjustmentGroupNo
                objComboItem.Item(2) = objRec.Description
                objComboItem.ItemData = objRec.AdjustmentGroupNo
                objCombo.Items.Add(objComboItem)
            Next
        End If
    End Sub

#Region "Cacheing"

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return IntValue("AdjustMentNo").ToString
        End Get
    End Property

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey Is Nothing OrElse szKey.Length <= 0 OrElse m_Cache Is Nothing Then Exit Sub
        ' CInt gives the Integer key form used by UpdateCache. It throws if szKey is not numeric.
        Dim iOffset As Integer = CInt(szKey)
        If m_Cache.ContainsKey(iOffset) Then m_Cache.Remove(iOffset)
    End Sub

    ''' <summary>
    ''' Refreshes the cached record of the current row in place.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim iOffset As Integer = IntValue("AdjustMentNo")
        Dim objRec As cAdjustMentGroupsRec

        If m_Cache Is Nothing Then m_Cache = New Hashtable
        If m_Cache.ContainsKey(iOffset) Then
            objRec = CType(m_Cache(iOffset), cAdjustMentGroupsRec)
        Else
            objRec = New cAdjustMentGroupsRec
            m_Cache.Add(iOffset, objRec)
        End If
        objRec.InitFromDatabase(Me)
    End Sub

    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * From " & TableName & " Order By AdjustMentNo", True) Then
            Do While Not EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' A shallow copy of the cache, keyed by group number; the records are the cached ones.
    ''' </summary>
    Public Function GetCache() As Hashtable
        If m_Cache Is Nothing Then Cache()
        Return CType(m_Cache.Clone, Hashtable)
    End Function

    ''' <summary>
    ''' The cached groups in group number order, or Nothing when there are none.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim objHash As Hashtable = GetCache()
            If objHash.Count = 0 Then Return Nothing
            Return New SortedList(objHash)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the group is not in the table. The cache is loaded on first use.
    ''' </summary>
    Public Function FindCache(ByVal iOffset As Integer) As cAdjustMentGroupsRec
        If m_Cache Is Nothing Then Cache()
        If m_Cache.ContainsKey(iOffset) Then
            Return CType(m_Cache(iOffset), cAdjustMentGroupsRec)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The group's number and description, for example "3 - Drinks", or just the number when the
    ''' group is not in the table.
    ''' </summary>
    Public Shared Function GetCacheDescription(ByVal iOffset As Integer) As String
        Dim objRec As cAdjustMentGroupsRec = (New cAdjustMentGroups).FindCache(iOffset)
        If objRec IsNot Nothing Then
            Return objRec.DescriptionWithNumber
        End If
        Return CStr(iOffset)
    End Function

#End Region

End Class
