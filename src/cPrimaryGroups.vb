''' <summary>
''' Table class for PrimaryGroups. Its metadata and cache are Shared and separate from cPricelevels.
''' </summary>
Public Class cPrimaryGroups

    Inherits cRecordset


#Region "Fields & Collections"

    ''' <summary>
    ''' Shared field definitions, filled once by the first constructor and then reused by every
    ''' instance through FieldInfo.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection

    ''' <summary>
    ''' Shared program-option list, holding the single Primary Groups entry that the constructor
    ''' adds.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection

    ''' <summary>
    ''' Shared index definitions, holding one index on PrimaryGroupNo.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection


#End Region

#Region "Table requirements"

    ''' <summary>
    ''' Returns the Shared collection that the constructor fills on the first instance, so every
    ''' instance sees the same object.
    ''' </summary>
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

    ''' <summary>
    ''' The table names are set on each instance, but each Shared collection is built only while it
    ''' is still Nothing, so the first instance builds the metadata and later instances reuse it.
    ''' The three checks are independent of each other.
    ''' </summary>
    Public Sub New()
        Me.TableName = "PrimaryGroups"
        Me.RenvaDexTableName = "PrimaryGroup"

        If (m_CollProgramInfo Is Nothing = True) Then

            m_CollProgramInfo = New cCollection

            '* Main Options 
            AddProg(cProgramItems.enumProgramOptions.ePrimaryGroups, "Primary Groups", "frmPrimaryGroups", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)

        End If


        '* Fields
        If (m_FieldInfo Is Nothing = True) Then

            m_FieldInfo = New cCollection

            ' ID is the key field, but PrimaryGroupNo, not ID, is the number used by the cache,
            ' the tree, the lists and GetDescription.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            ' PrimaryGroupNo is the only field here whose fifth argument is True.
            AddField("PrimaryGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "PrimaryGroup")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("RoomChargeCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoomChargeCode")
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags1")
            AddField("PrinterFlags", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PrinterFlags")
        End If

        '* Indexes
        If (m_CollIndexes Is Nothing = True) Then

            m_CollIndexes = New cCollection

            ' A one-element array builds an index over the single column PrimaryGroupNo,
            ' registered as index number 1.
            Dim szFields(0) As String
            szFields(0) = "PrimaryGroupNo"
            AddIndex(1, szFields, False)

        End If

    End Sub

#End Region

#Region "Flags"

    ''' <summary>
    ''' Only flag 1 is labelled, matching the single flag InitFromDatabase reads from Flags1.
    ''' </summary>
    Public Sub InitFlagDescriptions(ByVal objControl As CustomControl.FlagsControl)

        ' Earlier labels are cleared first, so a control reused from another table ends up
        ' labelled only as set below.
        objControl.ClearFlagDescriptions()
        '* Flag1
        objControl.FlagText(1) = "Compulsory Covers"

    End Sub

#End Region

#Region "Tree "

    ''' <summary>
    ''' Adds one node per primary group as "number: description", for example "5: Bar". Each node
    ''' carries a primary-group link record whose offset is PrimaryGroupNo. The raw description is
    ''' used, so a blank one gives "5: ".
    ''' </summary>
    Public Sub InitTree(ByVal objTreeControl As CustomControl.TriStateTreeViewEx, ByVal objParentNode As System.Windows.Forms.TreeNodeCollection, ByVal objCheckState As CustomControl.CheckBoxState)

        '*
        If (Me.Open("Select * From PrimaryGroups Order By PrimaryGroupNo", False) = True) Then
            ' Rows arrive in PrimaryGroupNo order, so the nodes are added in ascending group
            ' order, for example 1, 2, 10.
            Do While (Me.EOF() = False)
                ' The label uses LongValue, while the node record takes the same column through
                ' CLng of Fields, so both carry the group number of the current row.
                objTreeControl.AddTreeNode(objParentNode, CStr(Me.LongValue("PrimaryGroupNo")) + ": " + Me.StringValue("Description"), 0, objCheckState, New cTaxGroupLinks.cTaxGroupsLinksTreeRec(cTaxGroupLinks.cTaxGroupsLinksTreeRec.eTaxGroupLinkNodeType.eOffset, cTaxGroupLinks.eLinkType.ePrimaryGroup, -1, -1, -1, CLng(Me.Fields("PrimaryGroupNo", Nothing))))
                Me.MoveNext()
            Loop
        End If
        ' Close is called whether or not Open succeeded.
        Me.Close()

    End Sub


#End Region

#Region "Cache"

    ''' <summary>
    ''' Keyed by PrimaryGroupNo as Long, with the same key-type rule as the price level cache.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Cache keys are boxed Longs, so the string key has to be converted with CLng before lookup. A
    ''' Hashtable holding Long 5 does not match the string "5". A Nothing or empty key, or a cache
    ''' that has not been created, does nothing, and a non-numeric key makes CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (szKey Is Nothing = False AndAlso szKey.Length > 0 AndAlso m_Cache Is Nothing = False) Then
            Dim lOffset As Long = CLng(szKey)
            If (m_Cache.Contains(lOffset) = True) Then
                m_Cache.Remove(lOffset)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The string form of the current row's PrimaryGroupNo, which RemoveCacheRec turns back into
    ''' the Long key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CStr(Me.Fields("PrimaryGroupNo", Nothing))
        End Get
    End Property

    ''' <summary>
    ''' Copies the current row into the cache, creating the table if needed. An existing record for
    ''' the same number is refreshed in place rather than replaced, so any reference already held to
    ''' that record sees the new values. For a row with PrimaryGroupNo 5, entry 5L is updated or
    ''' added.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lNo As Long = CLng(Me.Fields("PrimaryGroupNo", Nothing))
        '*
        If (m_Cache Is Nothing) Then m_Cache = New Hashtable()
        Dim objRec As cPrimaryGroupsRec
        If (m_Cache Is Nothing = False) Then
            If (m_Cache.ContainsKey(lNo) = True) Then
                objRec = m_Cache(lNo)
            Else
                objRec = New cPrimaryGroupsRec
                m_Cache.Add(lNo, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Empties and reloads the whole cache from the table, one UpdateCache per row. Two rows with
    ''' the same PrimaryGroupNo collapse into one entry holding whichever row was read last.
    ''' </summary>
    Public Overrides Sub Cache()
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable()
        Else
            m_Cache.Clear()
        End If
        ' Close below runs even when Open fails, which leaves the cache empty but not Nothing.
        If (Me.Open("Select * from " + Me.TableName + " Order By PrimaryGroupNo", True) = True) Then
            Do While (Me.EOF() = False)
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads m_Cache directly and never loads it. This returns Nothing until Cache, FindCache or
    ''' UpdateCache has run, and it enumerates the live table rather than a copy.
    ''' </summary>
    Public ReadOnly Property SortedCache() As System.Collections.SortedList
        Get
            ' This stays Nothing even when the cache exists but is empty, because the list is
            ' created only for the first entry.
            Dim _iList As System.Collections.SortedList = Nothing
            If (m_Cache Is Nothing = False) Then
                Dim Key As DictionaryEntry
                Dim objEnum As IDictionaryEnumerator = m_Cache.GetEnumerator()
                Do While (objEnum.MoveNext() = True)
                    Key = CType(objEnum.Current, DictionaryEntry)
                    '*
                    If (_iList Is Nothing = True) Then _iList = New System.Collections.SortedList
                    ' SortedList orders entries by their Long keys, so groups come out
                    ' numerically, for example 2, 5, 10 rather than 10, 2, 5. Hashtable keys are
                    ' unique, so Add never meets a duplicate here.
                    _iList.Add(Key.Key, Key.Value)
                Loop
            End If
            Return _iList
        End Get
    End Property

    ''' <summary>
    ''' Loads the cache on first use and returns Nothing for an unknown group.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cPrimaryGroupsRec
        ' The load happens only while the cache is Nothing. An existing empty cache is not
        ' reloaded, so an unknown number does not trigger a new read.
        If (m_Cache Is Nothing) Then Me.Cache()
        If (m_Cache.ContainsKey(lOffset) = True) Then
            ' lOffset is already a Long, so it matches the boxed Long keys added by UpdateCache.
            Return m_Cache(lOffset)
        End If
        Return Nothing
    End Function

#End Region

#Region "Access Functions"

    ''' <summary>
    ''' Example: 0 gives "No Primary Group", and an unknown 7 gives "Primary Group 7". Lookups go
    ''' through the cache, so a row added after caching needs UpdateCache or Cache to be found.
    ''' </summary>
    Public Function GetDescription(ByVal lOffset As Long) As String
        ' Zero and negative numbers return the fixed text without touching the cache.
        If (lOffset < 1) Then
            Return "No Primary Group"
        End If
        Dim szReturn As String = String.Empty
        Dim objRec As cPrimaryGroupsRec = Me.FindCache(lOffset)
        If (objRec Is Nothing = False) Then
            szReturn = objRec.Description
        End If
        ' Both a missing record and a blank stored description fall back to the numbered text.
        If (szReturn.Length = 0) Then
            szReturn = "Primary Group " + CStr(lOffset)
        End If
        Return szReturn
    End Function

    ''' <summary>
    ''' The title uses TableName, so it reads "PrimaryGroups Program" whatever objProg holds.
    ''' Returns True even when nothing is printed.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cRecordset.cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        '*
        If (objReportView Is Nothing = False) Then
            '*
            Dim objRec As New cPrimaryGroupsRec
            ' There is one underline flag per report column, three in all.
            Dim bLineType(2) As Boolean
            bLineType(0) = True
            bLineType(1) = True
            bLineType(2) = True
            Dim szFields(0) As String
            '* Title
            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            ' This is a single-column title row built from the table name.
            szFields(0) = Me.TableName + " Program"
            objReportView.AddLine(szFields, String.Empty, 12, FontStyle.Bold, Nothing, CType(6, CustomControl.ReportViewLine.enumPrinterLineTypes), False)
            objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.r8cpi, False)
            '* Table Info
            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))
            ' The array is resized to three columns, matching ColInfo 1 to 3.
            ReDim szFields(2)
            szFields(0) = "No."
            szFields(1) = "Description"
            szFields(2) = "Room Charge"
            objReportView.AddLine(szFields, String.Empty, -1, FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.r8cpi, False)
            objReportView.AddUnderLine(bLineType, String.Empty, 0, FontStyle.Bold, True)
            ' The report reads the table directly rather than the cache, so rows added since
            ' caching still appear. The single objRec is overwritten by InitFromDatabase for each
            ' row.
            If (Me.Open("Select * From " + Me.TableName + " Order By PrimaryGroupNo", True) = True) Then
                Do While (Me.EOF() = False)
                    objRec.InitFromDatabase(Me)
                    ' A fresh array for each line means no printed line shares its array with the
                    ' next.
                    ReDim szFields(2)
                    szFields(0) = CStr(objRec.m_lPrimaryGroup)
                    szFields(1) = objRec.Description
                    szFields(2) = CStr(objRec.m_lRoomChargeCode)
                    objReportView.AddLine(szFields, String.Empty, -1, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.r8cpi, False)
                    Me.MoveNext()
                Loop
                objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.r8cpi, False)
                ' Widths are computed only after every line is added, and only when Open
                ' succeeded.
                objReportView.autoCalcWidths()
            End If
            Me.Close()
        End If
        '*
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds columns and items. A non-empty szNoneText adds a first item with ItemData 0 and a
    ''' blank group column. Groups of zero or less are skipped, and so are blank stored descriptions
    ''' when bIncludeBlankDescriptions is False.
    ''' </summary>
    Public Sub InitListView(ByVal objView As CustomControl.RoundedListview, ByVal szNoneText As String, ByVal bIncludeBlankDescriptions As Boolean)
        ' Columns are cleared and redefined on every call, so repeated calls do not stack columns.
        objView.ClearCols()
        objView.AddCol(1, 1, 75, StringAlignment.Near, "Group")
        objView.AddCol(2, 1, 600, StringAlignment.Near, "Description")
        objView.ClearItems()
        Dim listitem As CustomControl.RoundedListview.RoundedListViewItem
        ' This compares against "", which VB also treats as equal to Nothing.
        If (szNoneText <> "") Then
            listitem = New CustomControl.RoundedListview.RoundedListViewItem
            listitem.Col(1, 1) = ""
            listitem.Col(2, 1) = szNoneText
            listitem.ItemData = 0
            objView.AddItem(listitem)
        End If
        If (Me.Open("SELECT PrimaryGroupNo,Description FROM " + Me.TableName + " ORDER BY PrimaryGroupNo", True) = True) Then
            Do While (Me.EOF() = False)
                If (Me.LongValue("PrimaryGroupNo") > 0) Then
                    Dim bAdd As Boolean = True
                    ' Only an exactly empty string counts as blank, so a description of spaces is
                    ' still listed.
                    If (bIncludeBlankDescriptions = False And Me.StringValue("Description") = String.Empty) Then
                        bAdd = False
                    End If
                    If (bAdd = True) Then
                        listitem = New CustomControl.RoundedListview.RoundedListViewItem
                        listitem.Col(1, 1) = Me.LongValue("PrimaryGroupNo")
                        listitem.Col(2, 1) = Me.StringValue("Description")
                        ' ItemData carries the group number, so a caller reads the selected group
                        ' from it and gets 0 for the "none" item.
                        listitem.ItemData = Me.LongValue("PrimaryGroupNo")
                        objView.AddItem(listitem)
                    End If
                End If
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Fills items only and leaves the existing columns in place. The filter text from MakeFilter
    ''' is joined straight between the table name and ORDER BY, so it must bring its own leading
    ''' space or be empty.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        Dim listitem As CustomControl.RoundedListview.RoundedListViewItem
        objView.ClearItems()
        Dim szFilterCmd As String = MakeFilter(szFilterField, szFilter)
        Dim szOrderField As String = "PrimaryGroupNo"

        If (Me.Open("SELECT PrimaryGroupNo,Description FROM " + Me.TableName + szFilterCmd + " ORDER BY " + szOrderField, True) = True) Then
            Do While (Me.EOF() = False)
                If (Me.LongValue(szOrderField) > 0) Then
                    listitem = New CustomControl.RoundedListview.RoundedListViewItem
                    listitem.Col(1, 1) = Me.LongValue(szOrderField)
                    ' Description is taken through Fields rather than StringValue, unlike
                    ' InitListView.
                    listitem.Col(2, 1) = Me.Fields("Description", Nothing)
                    listitem.ItemData = Me.LongValue(szOrderField)
                    objView.AddItem(listitem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Always returns True, even when Open fails.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        ' The ListBox cast reaches the base Items collection, which then holds ListBoxExItem
        ' objects.
        CType(objView, System.Windows.Forms.ListBox).Items.Clear()
        ' Only the two listed columns are read, in group-number order.
        If (Me.Open("SELECT PrimaryGroupNo,Description FROM " + Me.TableName + " ORDER BY PrimaryGroupNo", False) = True) Then
            Do While (Me.EOF() = False)
                If (Me.LongValue("PrimaryGroupNo") > 0) Then
                    Dim item As New CustomControl.ListBoxEx.ListBoxExItem
                    item.Col(1, 1) = Me.LongValue("PrimaryGroupNo")
                    item.Col(2, 1) = Me.Fields("Description", Nothing)
                    item.ItemData = Me.LongValue("PrimaryGroupNo")
                    CType(objView, System.Windows.Forms.ListBox).Items.Add(item)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' szNoneText &lt;&gt; "" is also False for Nothing in VB, so Nothing simply adds no "none"
    ''' item. All rows are listed, including zero or less.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        '*
        CType(objCombo, System.Windows.Forms.ComboBox).Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)
        Dim comboitem As CustomControl.ComboBoxExItem
        If (szNoneText <> "") Then
            comboitem = New CustomControl.ComboBoxExItem
            ' The "none" item shows 0 in its first column, whereas the list-view version leaves it
            ' blank.
            comboitem.Col(1) = 0
            comboitem.Col(2) = szNoneText
            comboitem.ItemData = 0
            CType(objCombo, System.Windows.Forms.ComboBox).Items.Add(comboitem)
        End If
        If (Me.Open("SELECT PrimaryGroupNo,Description FROM " + Me.TableName + " ORDER BY PrimaryGroupNo", True) = True) Then
            Do While (Me.EOF() = False)
                comboitem = New CustomControl.ComboBoxExItem
                ' The raw field values are stored directly, including ItemData, with no conversion
                ' to Long.
                comboitem.Col(1) = Me.Fields("PrimaryGroupNo", Nothing)
                comboitem.Col(2) = Me.Fields("Description", Nothing)
                comboitem.ItemData = Me.Fields("PrimaryGroupNo", Nothing)
                CType(objCombo, System.Windows.Forms.ComboBox).Items.Add(comboitem)
                Me.MoveNext()
            Loop
        End If
        ' Close runs even when Open failed, leaving the combo with at most the "none" item.
        Me.Close()
    End Sub

#End Region

End Class
