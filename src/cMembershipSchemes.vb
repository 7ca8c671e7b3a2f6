Imports System.Windows.Forms

''' <summary>
''' Membership schemes keyed by Offset. Each cached record also carries its adjustment lines.
''' </summary>
Public Class cMembershipSchemes
    Inherits cRecordset

    Public Class cMembershipSchemesRec

        Public m_lOffset As Long

        Public m_szDescription As String = ""
        Public m_szSchemeCode As String = ""

        Public m_arrDetRecs As New ArrayList

        ''' <summary>
        ''' Costs one extra query for the adjustment lines each time it runs. Cache runs it once
        ''' per scheme, so 50 schemes take 51 queries.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)

            m_lOffset = dbRec.LongValue("Offset")
            m_szDescription = dbRec.StringValue("Description")
            m_szSchemeCode = dbRec.StringValue("SchemeCode")

            ' Clearing first means a refresh of an existing cached record replaces its lines
            ' instead of appending to them.
            m_arrDetRecs.Clear()

            'Read any actions
            Dim rstDet As New cMembershipSchemesAdjustments

            ' A separate recordset reads the lines, so the cursor of the scheme recordset
            ' passed in is left where it is. Lines come back in LineNum order.
            If rstDet.Open("Select * From " & rstDet.TableName & " Where Offset=" & m_lOffset & " Order by LineNum", False) Then

                While Not rstDet.EOF

                    Dim recDet As New cMembershipSchemesAdjustments.cMembershipSchemesAdjustmentsRec

                    recDet.InitFromDatabase(rstDet)

                    m_arrDetRecs.Add(recDet)

                    rstDet.MoveNext
                End While


            End If

            ' Closed whether or not Open succeeded.
            rstDet.Close

        End Sub

    End Class

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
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

        MyBase.New()

        'Save the name
        TableName = "MembershipSchemes"
        RenvaDexTableName = "MembershipSchemes"

        If m_CollProgramInfo Is Nothing Then

            m_CollProgramInfo = New cCollection

            AddProg(cProgramItems.enumProgramOptions.eMembershipSchemes, "Membership Schemes", "frmMembershipSchemes", 0, True, True, True, _
                    True, False, True, False, False, "", True)

        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True)
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40)
            AddField("SchemeCode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30)

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            AddIndex(1, New String() {"Offset"}, False)
        End If

    End Sub

    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)


        objView.ClearItems()

        Dim szFlt As String = MakeFilter(szFilterField, szFilter)
        Dim szOrderBy As String = "Offset"

        If Open("SELECT Offset,Description FROM " & TableName & szFlt & " ORDER BY " & szOrderBy, True) Then


            While Not EOF

                ' Only positive offsets are listed. InitCombo uses 0 as the value of its
                ' optional "none" entry.
                If Fields(szOrderBy) > 0 Then
                    Dim NewItem As New CustomControl.RoundedListview.RoundedListViewItem
                    NewItem(1, 1) = Fields(szOrderBy)
                    NewItem(2, 1) = Fields("Description")

                    NewItem.ItemData = Fields(szOrderBy)
                    objView.AddItem(NewItem)

                End If

                MoveNext()

            End While

            Close()

        End If


    End Sub


    ''' <summary>
    ''' Always returns True, even when Open fails.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean

        objView.Items.Clear()

        If Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", True) Then

            While Not EOF

                If Fields("Offset") > 0 Then

                    Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = LongValue("Offset")
                    objItem(2, 1) = StringValue("Description")

                    objItem.ItemData = LongValue("Offset")
                    objView.Items.Add(objItem)

                End If

                MoveNext()

            End While

            Close()

        End If

        Return True

    End Function

    Public Sub InitListView(ByVal objView As ListView)

        objView.Items.Clear()
        ' BeginUpdate and EndUpdate stay paired because EndUpdate runs even when Open fails.
        objView.BeginUpdate()

        If Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", True) Then

            While Not EOF

                If LongValue("Offset") > 0 Then

                    Dim objItem As New ListViewItem
                    objItem.Text = LongValue("Offset")
                    objItem.Tag = LongValue("Offset")
                    objItem.SubItems.Add(CStr(Fields("Description")))
                    objView.Items.Add(objItem)

                End If

                MoveNext()

            End While

        End If

        Close()
        objView.EndUpdate()

    End Sub

    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        ' Column 1 holds the offset and column 2 the description. Widths are 25 and 400.
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)

        ' The "none" entry is added first, with offset 0, and only when text for it is given.
        If szNoneText <> "" Then
            Dim objNewItem As New CustomControl.ComboBoxExItem
            objNewItem(1) = 0
            objNewItem(2) = szNoneText
            objNewItem.ItemData = 0
            objNewItem.ItemData2 = 0
            objCombo.Items.Add(objNewItem)
        End If

        If Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", True) Then

            While Not EOF

                If LongValue("Offset") > 0 Then

                    Dim newItem As New CustomControl.ComboBoxExItem
                    newItem(1) = LongValue("Offset")
                    newItem(2) = StringValue("Description")
                    newItem.ItemData = LongValue("Offset")
                    objCombo.Items.Add(newItem)
                End If

                MoveNext()

            End While

        End If
        Close()
        objCombo.EndUpdate()
    End Sub

    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New HashTable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * from " & TableName & " Order By Offset", True) Then

            While Not EOF
                UpdateCache()
                MoveNext()
            End While

        End If

        Close()

    End Sub

    ''' <summary>
    ''' Returns a shallow copy. Callers can add or remove entries without changing the shared
    ''' cache, but the records inside are the same instances.
    ''' </summary>
    Public ReadOnly Property GetCache() As Hashtable
        Get
            If m_Cache Is Nothing Then Cache()
            If Not m_Cache Is Nothing Then Return m_Cache.Clone
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Entries are sorted by their Long offset keys in ascending order. Returns Nothing, not an
    ''' empty list, when the cache has no entries.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim objSort As SortedList = Nothing
            Dim objCache As Hashtable = GetCache

            If Not objCache Is Nothing Then

                For Each itmTrans As DictionaryEntry In objCache

                    If objSort Is Nothing Then objSort = New SortedList

                    objSort.Add(itmTrans.Key, itmTrans.Value)

                Next

            End If

            Return objSort
        End Get
    End Property

    ''' <summary>
    ''' The match ignores case. This does not load the cache, so it returns an empty list until
    ''' Cache, FindCache or GetCache has run. szSchemeCode must not be Nothing.
    ''' </summary>
    Public Function FindBySchemeCode(ByVal szSchemeCode As String) As ArrayList

        Dim arrRes As New ArrayList

        If Not m_Cache Is Nothing Then

            For Each cEntry As DictionaryEntry In m_Cache

                Dim MembershipSchemeRec As cMembershipSchemes.cMembershipSchemesRec = cEntry.Value
                If MembershipSchemeRec.m_szSchemeCode.ToLower = szSchemeCode.ToLower Then arrRes.Add(MembershipSchemeRec)

            Next

        End If

        Return arrRes

    End Function

    ''' <summary>
    ''' Loads the whole table on first use. Returns Nothing when the offset is absent.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Int64) As cMembershipSchemes.cMembershipSchemesRec

        If m_Cache Is Nothing Then Cache()

        If m_Cache.ContainsKey(lOffset) Then
            FindCache = m_Cache(lOffset)
        Else
            FindCache = Nothing
        End If

    End Function

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)

        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then

            If Not m_Cache Is Nothing Then

                ' Converting to Long is needed to match the Long keys. Text that is not
                ' numeric throws here.
                Dim i As Long = szKey

                If m_Cache.Contains(i) Then

                    m_Cache.Remove(i)

                End If

            End If

        End If

    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("Offset").ToString
        End Get
    End Property

    ''' <summary>
    ''' If the offset is already cached, the existing record is reloaded in place, so references
    ''' held by callers see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()

        Dim lOffset As Long = LongValue("Offset")

        If m_Cache Is Nothing Then m_Cache = New HashTable

        Dim CacheRec As cMembershipSchemesRec
        If Not m_Cache Is Nothing Then

            If m_Cache.ContainsKey(lOffset) Then
                CacheRec = m_Cache(lOffset)
            Else
                CacheRec = New cMembershipSchemesRec
                m_Cache.Add(lOffset, CacheRec)
            End If

            CacheRec.InitFromDatabase(Me)

        End If

    End Sub

End Class
