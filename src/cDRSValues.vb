Imports CustomControl

''' <summary>
''' The cache is keyed by Offset as a boxed Long, not a string. Lookups must pass a Long,
''' because a boxed Integer never matches a boxed Long.
''' </summary>
Public Class cDRSValues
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
        MyBase.New()

        Me.TableName = "DRSValues"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eDRSValues, "Deposit Return Scheme Values", "frmDRSValues", 0, True, False, True, True, False, True, True, False, "", True, "")
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("Offset", cFieldInfo.enumdbFieldType.BIGINT, 0, 10, True, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 128, False, "")
            AddField("Rate", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            AddIndex(1, {"Offset"}, False)
        End If
    End Sub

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
    ''' Offsets of 0 or below are left out. The second column is 300 wide.
    ''' </summary>
    Public Sub InitCombo(objCombo As ComboBoxEx)
        objCombo.Items.Clear()

        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 300)

        If Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", True) Then
            Do While Not EOF()
                If LongValue("Offset") > 0 Then
                    Dim cItem As ComboBoxExItem
                    cItem = New ComboBoxExItem
                    cItem.Item(1) = LongValue("Offset")
                    cItem.Item(2) = StringValue("Description")
                    cItem.ItemData = LongValue("Offset")
                    objCombo.Items.Add(cItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Loads the cache on first call. Returns Nothing for an offset that has no row.
    ''' </summary>
    Public Function FindCache(lOffset As Long) As cDRSValuesRec
        If m_Cache Is Nothing Then
            Me.Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            Return CType(m_Cache.Item(lOffset), cDRSValuesRec)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The string key is turned into a Long to match the cache keys. A non-numeric key makes
    ''' CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim lKey As Long

        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            lKey = CLng(szKey)

            If m_Cache.Contains(lKey) Then
                m_Cache.Remove(lKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Long is turned into text implicitly, for example 12 becomes "12", which
    ''' RemoveCacheRec turns back into 12.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("Offset")
        End Get
    End Property

    ''' <summary>
    ''' An existing entry is refreshed in place, so references already handed out see the new
    ''' values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cDRSValuesRec
        Dim lKey As Long

        lKey = LongValue("Offset")

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lKey) Then
                objRec = CType(m_Cache.Item(lKey), cDRSValuesRec)
            Else
                objRec = New cDRSValuesRec
                m_Cache.Add(lKey, objRec)
            End If

            objRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' The filter text goes straight after the table name. Offsets of 0 or below are not
    ''' listed.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim cItem As RoundedListview.RoundedListViewItem
        Dim szFilterStr As String
        Dim szOrderStr As String

        objView.ClearItems()

        szFilterStr = MakeFilter(szFilterField, szFilter)
        szOrderStr = "Offset"

        If Open("SELECT Offset,Description FROM " & TableName & szFilterStr & " ORDER BY " & szOrderStr, True) Then
            Do While Not EOF()
                If (Fields(szOrderStr, Nothing) > 0) Then
                    cItem = New RoundedListview.RoundedListViewItem
                    cItem.Item(1, 1) = LongValue(szOrderStr)
                    cItem.Item(2, 1) = StringValue("Description")
                    cItem.ItemData = LongValue(szOrderStr)

                    objView.AddItem(cItem)
                End If
                MoveNext()
            Loop

            Close()
        End If

    End Sub

    ''' <summary>
    ''' Unlike the other fill methods, this lists every row, including Offset 0 or below. Tag
    ''' holds the offset.
    ''' </summary>
    Public Sub InitListView(objView As ListView)
        objView.Items.Clear()

        If Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", True) Then
            Do While Not EOF()
                Dim cItem As New ListViewItem
                cItem.Text = LongValue("Offset")
                cItem.Tag = LongValue("Offset")
                cItem.SubItems.Add(StringValue("Description"))
                objView.Items.Add(cItem)
                MoveNext()
            Loop
            Close()
        End If
    End Sub


    ''' <summary>
    ''' Offsets of 0 or below are left out.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListBoxEx)
        objView.Items.Clear()

        If Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", False) Then
            Do While Not EOF()
                If LongValue("Offset") > 0 Then
                    Dim cItem As New ListBoxEx.ListBoxExItem
                    cItem.Item(1, 1) = LongValue("Offset")
                    cItem.Item(2, 1) = StringValue("Description")
                    cItem.ItemData = LongValue("Offset")
                    objView.Items.Add(cItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub

    ''' <summary>
    ''' szNoneText must not be Nothing. An empty string adds no "none" entry. A "none" entry has
    ''' ItemData 0. Stored rows with Offset 0 or below are still listed here.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        Dim cItem As ComboBoxExItem
        Dim iCount As Integer

        objCombo.Items.Clear()

        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 100)

        iCount = 0
        If szNoneText.Length > 0 Then
            cItem = New ComboBoxExItem
            cItem.Item(1) = 0
            cItem.Item(2) = szNoneText
            cItem.ItemData = 0
            objCombo.Items.Add(cItem)
        End If

        If Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", True) Then
            Do While Not EOF()
                cItem = New ComboBoxExItem
                cItem.Item(1) = LongValue("Offset")
                cItem.Item(2) = StringValue("Description")
                cItem.ItemData = LongValue("Offset")
                objCombo.Items.Add(cItem)
                iCount += 1
                MoveNext()
            Loop
        End If
        Close()
    End Sub

End Class
