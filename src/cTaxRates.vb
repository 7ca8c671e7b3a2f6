''' <summary>
''' Maps the TaxRates table onto the cRecordset base. The first instance built fills the shared
''' field, index and program metadata, and later instances reuse it through the overridden
''' properties. A shared Hashtable keyed by TaxNo as a Long holds one cTaxRatesRec per row. Cache
''' reloads it from every row through UpdateCache, FindCache fills it on first use, and UpdateVat
''' and RemoveCacheRec keep it in step with edits. The other methods open queries ordered by TaxNo
''' to fill combos, lists, trees and program views, and InitStaticEntrys seeds an empty table.
''' </summary>
Public Class cTaxRates
    Inherits cRecordset

    ''' <summary>
    ''' Metadata is shared and filled only while still Nothing, so only the first constructor call
    ''' builds it.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keys are TaxNo boxed as Long; a String or Integer key would not match them, which is why
    ''' RemoveCacheRec converts to Long first.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

#Region "Overrides"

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
#End Region

#Region "Constructor"
    Public Sub New()
        TableName = "TaxRates"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eTaxRates, "Tax Rates", "frmTaxRates", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            ' TaxNo is the only field whose fifth argument is True; it is also the single indexed
            ' column and the cache key.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("TaxNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "TaxNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("TaxRate", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "TaxRate")
            AddField("RoundMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoundMethod")
            AddField("MinVal", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "MinVal")
            AddField("ShiftTaxRate1", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "ShiftTaxRate1")
            AddField("ShiftTaxRate2", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "ShiftTaxRate2")
            AddField("ShiftTaxRate3", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "ShiftTaxRate3")
            AddField("ShiftTaxRate4", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "ShiftTaxRate4")
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags1")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            'Index field numbers (Primary, 0, 1, ...)
            Dim Fields() As String
            ReDim Fields(0)
            Fields(0) = "TaxNo"
            AddIndex(1, Fields, False)
        End If

    End Sub

    ''' <summary>
    ''' Drops the existing entries, then passes each row that Find returns for empty criteria
    ''' through UpdateCache. Close runs whether or not Find succeeded, so an empty table leaves an
    ''' empty but non-Nothing cache that FindCache will not reload.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        'Find All Records (Empty Criteria)
        If Find("", True) Then
            While EOF = False
                UpdateCache()
                MoveNext()
            End While
        End If

        Close()
    End Sub

#End Region

#Region "Special Init functions"
    ''' <summary>
    ''' Adds four fixed entries whose first column and ItemData are the numbers 1 to 4, numbered
    ''' like the ShiftTaxRate1 to ShiftTaxRate4 fields; nothing is read from the table.
    ''' </summary>
    Public Sub InitTaxShiftCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 300)

        Dim objItem As New CustomControl.ComboBoxExItem
        objItem.Item(1) = 1
        objItem.Item(2) = "Tax Shift 1"
        objItem.ItemData = 1
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = 2
        objItem.Item(2) = "Tax Shift 2"
        objItem.ItemData = 2
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = 3
        objItem.Item(2) = "Tax Shift 3"
        objItem.ItemData = 3
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = 4
        objItem.Item(2) = "Tax Shift 4"
        objItem.ItemData = 4
        objCombo.Items.Add(objItem)
    End Sub

    ''' <summary>
    ''' Adds one node per row in TaxNo order, labelled as TaxNo, a colon and Description, for
    ''' example "2: Vat". Each node's record gets the TaxNo as a Long as its last argument and -1 in
    ''' the three arguments before it. Close runs even when Open fails.
    ''' </summary>
    Public Sub InitTree(ByVal objTreeControl As CustomControl.TriStateTreeViewEx, ByVal objParentNode As System.Windows.Forms.TreeNodeCollection, ByVal objCheckState As CustomControl.CheckBoxState)
        If Open("Select * From " & TableName & " Order By TaxNo", False) = True Then
            While Not EOF
                objTreeControl.AddTreeNode(objParentNode, Me.Fields("TaxNo") & ": " & Me.Fields("Description"), _
                0, objCheckState, New cTaxGroupLinks.cTaxGroupsLinksTreeRec(cTaxGroupLinks.cTaxGroupsLinksTreeRec.eTaxGroupLinkNodeType.eOffset, _
                                                                            cTaxGroupLinks.eLinkType.ePluTaxCode, -1, -1, -1, CLng(Me.Fields("TaxNo"))))
                MoveNext()
            End While
        End If
        Close()
    End Sub
#End Region

#Region "Utility Functions"
    ''' <summary>
    ''' Changes every row whose TaxRate equals dOldRate, not a single TaxNo. The invariant culture
    ''' keeps a dot in the SQL, so 17.5 is written as 17.5 and not 17,5 under a comma-decimal
    ''' locale. On success the whole cache is rebuilt.
    ''' </summary>
    Public Function UpdateVat(ByVal dOldRate As Double, ByVal dNewRate As Double) As Boolean
        Dim szSQL As String = "UPDATE " & TableName & " SET TaxRate=" & dNewRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE TaxRate=" & dOldRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim bSucess As Boolean = Execute(szSQL, True)

        If bSucess = True Then
            Cache()
        End If

        Return bSucess
    End Function

    ''' <summary>
    ''' Builds a new SortedList on each read, in ascending TaxNo order, holding what each cached
    ''' record's Clone returns. It returns Nothing rather than an empty list when the cache is
    ''' Nothing or empty, because the list is only created at the first entry.
    ''' </summary>
    Public ReadOnly Property SortedCache() As System.Collections.SortedList
        Get
            Dim objSorted As System.Collections.SortedList = Nothing

            If m_Cache Is Nothing = False Then
                Dim o As Object
                For Each o In m_Cache
                    Dim objCurrent As DictionaryEntry = CType(o, DictionaryEntry)

                    If objSorted Is Nothing Then objSorted = New SortedList

                    Dim objTaxRate As cTaxRatesRec = CType(CType(objCurrent.Value, cTaxRatesRec).Clone, cTaxRatesRec)
                    objSorted.Add(objCurrent.Key, objTaxRate)
                Next
            End If

            Return objSorted
        End Get
    End Property

    ''' <summary>
    ''' lOffset is the TaxNo. Returns the cached object itself, so edits to it show in later calls,
    ''' or Nothing when no row has that TaxNo.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cTaxRatesRec
        If m_Cache Is Nothing Then Cache()

        Dim objRec As cTaxRatesRec = Nothing
        If m_Cache.ContainsKey(lOffset) = True Then objRec = CType(m_Cache(lOffset), cTaxRatesRec)

        Return objRec
    End Function

    ''' <summary>
    ''' Scans SortedCache in ascending order, so the zero-rate row with the lowest TaxNo wins; with
    ''' the seeded rows that is TaxNo 1. If SortedCache is Nothing, the empty Catch absorbs the For
    ''' Each failure and the function returns Nothing.
    ''' </summary>
    Public Function FindZeroTaxRate() As cTaxRatesRec
        If m_Cache Is Nothing Then Cache()

        Try
            Dim obj As Object
            For Each obj In SortedCache
                Dim objCurrent As DictionaryEntry = CType(obj, DictionaryEntry)
                Dim objRec As cTaxRatesRec = CType(objCurrent.Value, cTaxRatesRec)

                If objRec.TaxRate = 0 Then
                    Return objRec
                End If
            Next
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
#End Region

#Region "Cache"

    ''' <summary>
    ''' The text key produced by CacheKey is turned back into a Long, so "2" becomes 2L. Nothing, an
    ''' empty key or an unloaded cache is ignored, and a non-numeric key makes CType throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey Is Nothing = False AndAlso szKey.Length > 0 AndAlso m_Cache Is Nothing = False Then
            Dim lOffset As Long = CType(szKey, Long)

            If m_Cache.Contains(lOffset) = True Then
                m_Cache.Remove(lOffset)
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CStr(Me.Fields("TaxNo"))
        End Get
    End Property

    ''' <summary>
    ''' An existing record for the TaxNo is refreshed in place, so references already returned by
    ''' FindCache see the new values. The cache is created here if needed, so this can run before
    ''' Cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim nTaxNo As Long = CLng(Me.Fields("TaxNo"))

        If m_Cache Is Nothing Then m_Cache = New Hashtable

        If m_Cache Is Nothing = False Then
            Dim objTaxRate As cTaxRatesRec
            If m_Cache.ContainsKey(nTaxNo) = True Then
                objTaxRate = CType(m_Cache(nTaxNo), cTaxRatesRec)
            Else
                objTaxRate = New cTaxRatesRec
                m_Cache.Add(nTaxNo, objTaxRate)
            End If

            objTaxRate.InitFromDatabase(Me)
        End If
    End Sub
#End Region

#Region "Program View List"

    ''' <summary>
    ''' Applies the criteria that MakeFilter builds and skips rows whose TaxNo is zero or less.
    ''' Close is only reached when Open succeeds.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        objView.ClearItems()

        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem

        Dim szCriteria As String = MakeFilter(szFilterField, szFilter)
        Dim szOrderField As String = "TaxNo"
        If Open("SELECT TaxNo,Description FROM " & TableName & szCriteria & " ORDER BY " & szOrderField, True) = True Then
            While EOF = False
                If Fields(szOrderField) > 0 Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem.Item(1, 1) = Fields(szOrderField)
                    objItem.Item(2, 1) = Fields("Description")
                    objItem.ItemData = Fields(szOrderField)
                    objView.AddItem(objItem)
                End If

                MoveNext()
            End While
            Close()
        End If

    End Sub

#End Region

#Region "Init Controls"
    ''' <summary>
    ''' Unlike the ListBoxEx overload, this does not filter rows, so a TaxNo of zero or less still
    ''' appears.
    ''' </summary>
    Public Sub InitListView(ByVal objView As System.Windows.Forms.ListView)
        objView.Items.Clear()

        If Open("SELECT TaxNo,Description FROM " & TableName & " ORDER BY TaxNo", True) = True Then
            While EOF = False
                Dim objItem As New System.Windows.Forms.ListViewItem
                objItem.Text = CStr(Me.Fields("TaxNo"))
                objItem.Tag = Me.Fields("TaxNo")
                objItem.SubItems.Add(CStr(Me.Fields("Description")))
                objView.Items.Add(objItem)
                MoveNext()
            End While
            Close()
        End If
    End Sub

    Public Sub InitListView(ByVal objView As CustomControl.ListBoxEx)
        objView.Items.Clear()

        If Open("SELECT TaxNo,Description FROM " & TableName & " ORDER BY TaxNo", False) = True Then
            While EOF = False

                If Fields("TaxNo") > 0 Then
                    Dim objNewItem As New CustomControl.ListBoxEx.ListBoxExItem
                    objNewItem.Item(1, 1) = Fields("TaxNo")
                    objNewItem.Item(2, 1) = Fields("Description")
                    objNewItem.ItemData = Fields("TaxNo")
                    objView.Items.Add(objNewItem)
                End If

                MoveNext()
            End While
            Close()
        End If
    End Sub

    ''' <summary>
    ''' A non-empty szNoneText adds a first entry with ItemData 0. Table rows follow with no TaxNo
    ''' filter.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        objCombo.Items.Clear()

        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 100)

        Dim objItem As CustomControl.ComboBoxExItem
        Dim lName As Integer = 0

        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = 0
            objItem.Item(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If Open("SELECT TaxNo,Description FROM " & TableName & " ORDER BY TaxNo", True) = True Then
            While EOF = False
                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = Fields("TaxNo")
                objItem.Item(2) = Fields("Description")
                objItem.ItemData = Fields("TaxNo")
                objCombo.Items.Add(objItem)
                lName = lName + 1

                MoveNext()
            End While
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Runs only on an empty table and writes TaxNo 1 "Zero" at rate 0 and TaxNo 2 "Vat" at rate
    ''' 20. A separate cTaxRates object does the writing, so this instance's recordset is not moved.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        If GetRecordCount("") = 0 Then
            Dim objTaxRec As New cTaxRates

            If objTaxRec.Find("TaxNo = 1", False) = False Then
                objTaxRec.AddNew()
                objTaxRec.Fields("TaxNo") = 1
                objTaxRec.Fields("Description") = "Zero"
                objTaxRec.Fields("TaxRate") = 0
                objTaxRec.Fields("RoundMethod") = cTaxRatesRec.eRoundMethod.eNone
                objTaxRec.Fields("ShiftTaxRate1") = 0
                objTaxRec.Fields("ShiftTaxRate2") = 0
                objTaxRec.Fields("ShiftTaxRate3") = 0
                objTaxRec.Fields("ShiftTaxRate4") = 0
                objTaxRec.Fields("MinVal") = 0
                objTaxRec.Fields("Flags1") = 0
                objTaxRec.Update()
            End If
            ' Closing between the checks lets the second Find start a fresh query.
            objTaxRec.Close()

            If objTaxRec.Find("TaxNo = 2", False) = False Then
                objTaxRec.AddNew()
                objTaxRec.Fields("TaxNo") = 2
                objTaxRec.Fields("Description") = "Vat"
                objTaxRec.Fields("TaxRate") = 20.0
                objTaxRec.Fields("RoundMethod") = cTaxRatesRec.eRoundMethod.eNone
                objTaxRec.Fields("ShiftTaxRate1") = 0
                objTaxRec.Fields("ShiftTaxRate2") = 0
                objTaxRec.Fields("ShiftTaxRate3") = 0
                objTaxRec.Fields("ShiftTaxRate4") = 0
                objTaxRec.Fields("MinVal") = 0
                objTaxRec.Fields("Flags1") = 0
                objTaxRec.Update()
            End If
            objTaxRec.Close()
        End If
    End Sub

#End Region

End Class
