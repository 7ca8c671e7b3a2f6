' Describes the PlayLinkGroups table to the recordset base class and keeps a shared cache of group
' records keyed by Offset, loaded on first use. The constructor sets up the shared program, field
' and index metadata once. Cache reads every row through UpdateCache into cPlayLinkGroupsRec
' objects, and FindCache or GetCache trigger that load when the cache is still Nothing.
' UpdateCache and RemoveCacheRec keep the cache in step with single-record changes, using the
' current row's Offset as the key. Rows with Offset below 1 are skipped by every list and combo
' filler and deleted by CleanUpRecords.
Imports Access.Win

Public Class cPlayLinkGroups
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Shared by all instances and stays Nothing until Cache runs; while it is Nothing, UpdateCache
    ''' and RemoveCacheRec leave it untouched.
    ''' </summary>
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
        TableName = "PlayLinkGroups"

        ' Each shared collection is built only while it is Nothing, so the first instance sets up
        ' the metadata and later instances reuse it.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePlayLinkGroups, "PlayLink Groups", "frmPlayLinkGroups", 5, True, False, True, True, False, True, True, False, "", True, "")
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "ID")
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "Offset")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags1")
            AddField("CapacityUnit", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CapacityUnit")
            AddField("DepositPerc", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "DepositPerc")
            AddField("DepositType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "DepositType")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            AddIndex(1, New String() {"Offset"}, False)
        End If
    End Sub

    ''' <summary>
    ''' In-memory copy of one row. The cache updates the same object in place, so references
    ''' obtained from FindCache see later refreshes.
    ''' </summary>
    Public Class cPlayLinkGroupsRec
        Public m_lID As Long
        Public m_iOffset As Integer
        Public m_szDescription As String = String.Empty
        Public m_iFlags1 As Integer
        Private m_iCapacityUnit As Integer
        Private m_dDepositValue As Double
        Private m_eDepositType As eDepositType

        ''' <summary>
        ''' Values 0 to 4 are what the DepositType column holds, and their order matches the item
        ''' order in InitDepositTypeCombo.
        ''' </summary>
        Public Enum eDepositType
            eNone
            ePercentage
            eItemValue
            eFixedValue
            eFixedPercentage
        End Enum

        Public ReadOnly Property DepositType As eDepositType
            Get
                Return m_eDepositType
            End Get
        End Property

        Public Property DepositValue As Double
            Get
                ' A negative stored amount reads back as 0, and the getter also overwrites the
                ' field with 0.
                If m_dDepositValue < 0 Then
                    m_dDepositValue = 0
                End If

                Return m_dDepositValue
            End Get
            Set(value As Double)
                m_dDepositValue = value
            End Set
        End Property

        Public Property CapacityUnit As Integer
            Get
                Return m_iCapacityUnit
            End Get
            Set(ByVal iValue As Integer)
                m_iCapacityUnit = iValue
            End Set
        End Property

        ''' <summary>
        ''' Reads the current row of dbRec by column name. DepositPerc fills DepositValue, and the
        ''' stored DepositType integer becomes the enum value.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_iOffset = dbRec.IntValue("Offset")
            m_szDescription = dbRec.StringValue("Description")
            m_iFlags1 = dbRec.LongValue("Flags1")
            m_iCapacityUnit = dbRec.LongValue("CapacityUnit")
            m_dDepositValue = dbRec.DoubleValue("DepositPerc")
            m_eDepositType = dbRec.IntValue("DepositType")
        End Sub
    End Class

    Public Shared Sub InitDepositTypeCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()

        objCombo.AddColFromChars(1, "Fixed Percentage..")
        ' Each item carries its enum member as data, so the selected item's data converts straight
        ' back to eDepositType.
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("None", cPlayLinkGroups.cPlayLinkGroupsRec.eDepositType.eNone))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Item Percentage", cPlayLinkGroups.cPlayLinkGroupsRec.eDepositType.ePercentage))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Item Value", cPlayLinkGroups.cPlayLinkGroupsRec.eDepositType.eItemValue))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Fixed Value", cPlayLinkGroups.cPlayLinkGroupsRec.eDepositType.eFixedValue))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Fixed Percentage", cPlayLinkGroups.cPlayLinkGroupsRec.eDepositType.eFixedPercentage))
    End Sub

    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        ' Offset values below 1 count as unused, which matches the Offset > 0 filters in the list
        ' fillers and UpdateCache.
        DeleteALL("Offset < 1")
    End Sub

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (Not szKey Is Nothing) AndAlso (szKey.Length > 0) Then
            If Not m_Cache Is Nothing Then
                ' Converted to Integer because UpdateCache stores boxed Integer keys, and a boxed
                ' Long would not match them. A non-numeric szKey makes CInt throw.
                Dim lKey As Integer = CInt(szKey)

                If m_Cache.Contains(lKey) Then
                    m_Cache.Remove(lKey)
                End If
            End If
        End If
    End Sub


    Public Overrides ReadOnly Property CacheKey() As String
        Get
            ' The key is the Offset as text, which RemoveCacheRec converts back to Integer.
            Return CStr(Fields("Offset").Value)
        End Get
    End Property

    ''' <summary>
    ''' Refreshes or adds the cache entry for the current row. A row with Offset 0 or less, or a
    ''' cache that is not yet loaded, is ignored.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cPlayLinkGroupsRec = Nothing
        Dim iKey As Integer = IntValue("Offset")

        If iKey > 0 Then
            If (m_Cache Is Nothing) Then
                Exit Sub
            End If

            If (Not m_Cache Is Nothing) Then

                If m_Cache.ContainsKey(iKey) Then
                    objRec = DirectCast(m_Cache.Item(iKey), cPlayLinkGroupsRec)
                Else
                    objRec = New cPlayLinkGroupsRec
                    ' The new record is added before it is filled, and InitFromDataBase then fills
                    ' that same object in place.
                    m_Cache.Add(iKey, objRec)
                End If

                objRec.InitFromDataBase(Me)
            End If
        End If
    End Sub

    Public Function GetCache() As Hashtable
        If (m_Cache Is Nothing) Then
            Cache()
        End If

        If (Not m_Cache Is Nothing) Then
            ' Hashtable.Clone is shallow: callers get their own table but the same record objects
            ' the cache holds.
            Return m_Cache.Clone
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Sub Cache()
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        Else
            ' A reused table is cleared first so that rows deleted since the last load do not
            ' linger.
            m_Cache.Clear()
        End If

        ' Each row passes through UpdateCache, which skips any Offset below 1.
        If Open("Select * From " & TableName, True) = True Then
            Do While EOF = False
                UpdateCache()
                MoveNext()
            Loop
        End If

        Close()
    End Sub

    Public Function FindCache(ByVal lOffset As Integer) As cPlayLinkGroupsRec
        If m_Cache Is Nothing Then
            Cache()
        End If

        ' Returns Nothing for an offset with no row, including 0 and negative values.
        If m_Cache.ContainsKey(lOffset) Then
            Return DirectCast(m_Cache.Item(lOffset), cPlayLinkGroupsRec)
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        Dim objLV As CustomControl.RoundedListview.RoundedListViewItem = Nothing
        Dim szSQL As String
        Dim szOrderField As String = "Offset"
        ' The filter text is appended right after the table name, ahead of ORDER BY.
        Dim szFilterSQL As String = MakeFilter(szFilterField, szFilter)

        szSQL = "SELECT Offset,Description FROM " & TableName & szFilterSQL & " ORDER BY " & szOrderField
        If Open(szSQL, True) = True Then
            Do While Me.EOF = False
                ' Only an Offset above 0 is listed. ItemData holds the Offset, so a selection maps
                ' directly to a FindCache key.
                If (Fields(szOrderField) > 0) Then
                    objLV = New CustomControl.RoundedListview.RoundedListViewItem
                    objLV.SubItems(1, 1) = Fields(szOrderField)
                    objLV.SubItems(2, 1) = Fields("Description")
                    objLV.ItemData = Fields(szOrderField)
                    objView.AddItem(objLV)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub


    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        ' Clears the list first, and returns True whether or not the query opened.
        objView.Items.Clear()

        If Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", True) Then
            Do While EOF() = False
                If LongValue("Offset") > 0 Then
                    Dim objLbItem As New CustomControl.ListBoxEx.ListBoxExItem
                    objLbItem.SubItems(1, 1) = LongValue("Offset")
                    objLbItem.SubItems(2, 1) = StringValue("Description")
                    objLbItem.ItemData = LongValue("Offset")

                    objView.Items.Add(objLbItem)
                End If

                MoveNext()
            Loop

            Close()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Unlike the ListBoxEx overload, this one does not clear objView, so rows are appended to what
    ''' it already shows. It returns True in every case.
    ''' </summary>
    Public Function InitListView(objView As CustomControl.RoundedListview) As Boolean
        Dim szSQL As String

        szSQL = "SELECT Offset,Description FROM " & TableName
        szSQL = szSQL & " ORDER BY Offset"

        If Open(szSQL, True) = True Then
            Do While EOF = False
                If LongValue("Offset") > 0 Then
                    Dim objLV As New CustomControl.RoundedListview.RoundedListViewItem
                    objLV.SubItems(1, 1) = LongValue("Offset")
                    objLV.SubItems(2, 1) = StringValue("Description")
                    objLV.ItemData = LongValue("Offset")
                    objView.AddItem(objLV)
                End If
                MoveNext()
            Loop
        End If
        Close()

        Return True
    End Function

    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, szNoneText As String)
        Dim objItem As CustomControl.ComboBoxExItem

        objCombo.AddCol(1, objCombo.GetCharWidth("999"))
        objCombo.AddCol(2, 400)

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        ' szNoneText must not be Nothing. When it is non-empty, a first row with Offset 0 and
        ' ItemData 0 stands for no group.
        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.SubItems(1) = 0
            objItem.SubItems(2) = szNoneText
            objItem.ItemData = 0
            objItem.ItemData2 = 0
            objCombo.Items.Add(objItem)
        End If

        If Open("Select Offset,Description From " & TableName & " ORDER BY Offset", True) = True Then
            Do While EOF = False
                If IntValue("Offset") > 0 Then
                    objItem = New CustomControl.ComboBoxExItem
                    objItem.SubItems(1) = IntValue("Offset")
                    objItem.SubItems(2) = Fields("Description")
                    objItem.ItemData = IntValue("Offset")
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Close()
        objCombo.EndUpdate()
    End Sub

End Class
