''' <summary>
''' Recordset over the SalesGroups table that builds display text, report rows, combo, list and tree
''' entries from its rows, and keeps a shared in-memory cache of cSalesGroupRec objects keyed by
''' group number. Field, index and program metadata are shared by all instances and built by the
''' first constructor call. Cache fills the whole cache, UpdateCache refreshes one entry from the
''' current row, RemoveCacheRec and ClearCache drop entries, and FindCache and GetDescription read
''' from it unless IgnoreCache sends each lookup to the database. Every UI filler queries the table
''' ordered by SalesGroupNo and closes the recordset afterwards.
''' </summary>
Public Class cSalesGroups
    Inherits cRecordset

    ''' <summary>
    ''' These collections are Shared, so each is built once by the first constructor that finds it
    ''' Nothing and then reused by all later instances.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keys are Integer group numbers and values are cSalesGroupRec; Nothing means the cache has
    ''' not been loaded or was cleared.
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
        MyBase.New()


        ' TableName is concatenated into every SQL string in this class.
        MyBase.TableName = "SalesGroups"
        MyBase.RenvaDexTableName = "SalesGroup"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eSalesGroups, "Sales Groups", "frmSalesGroups", 32767, True, False, True, True, False, True, True, False, "", True, "")
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("SalesGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "SalesGroup")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("MajorGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MajorGroup")
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags1")
            AddField("RoomChargeCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoomChargeCode")
            AddField("PrinterFlags", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PrinterFlags")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' A single-column index on SalesGroupNo, the same column used for ordering, cache keys
            ' and lookups.
            Dim Index() As String = {"SalesGroupNo"}
            AddIndex(1, Index, False)
        End If

        Return

    End Sub

    ''' <summary>
    ''' Clears the control first so labels from a previous field do not linger; only "Flags1" gets
    ''' labels, so any other name leaves the control empty. Positions 1 to 7 match the argument
    ''' order used to unpack Flags1 in cSalesGroupRec.InitFromDatabase.
    ''' </summary>
    Public Sub InitFlagDescriptions(ByVal szField As String, ByVal objControl As CustomControl.FlagsControl)

        objControl.ClearFlagDescriptions()
        Select Case szField
            Case "Flags1"

                objControl.FlagText(1) = "Compulsory Table Number"
                objControl.FlagText(2) = "Compulsory Bill Number"
                objControl.FlagText(3) = "Compulsory Track Number"
                objControl.FlagText(4) = "Compulsory Covers"
                objControl.FlagText(5) = "No Loyalty Points"
                objControl.FlagText(6) = "Compulsory Pager Number"
                objControl.FlagText(7) = "Compulsory Mobile Number"

        End Select

    End Sub

    ''' <summary>
    ''' Writes a title, a three-column header with an underline, and one row per group in number
    ''' order. It returns True in every case, including when there is no view or the query does not
    ''' open.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        Dim objSalesGroupRec As cSalesGroupRec
        ' One entry per column, all True, so the underline runs under No., Description and Major.
        Dim bLines(2) As Boolean
        Dim szSearch As String
        Dim Line() As String

        If objReportView Is Nothing Then Return True

        ' A single record object is reused for every row; its values are copied into the Line
        ' strings before the next row overwrites them.
        objSalesGroupRec = New cSalesGroupRec

        bLines(0) = True
        bLines(1) = True
        bLines(2) = True

        ReDim Line(0)
        objReportView.ClearCols()
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        Line(0) = TableName & " Program"
        objReportView.AddLine(Line, "", 12, FontStyle.Bold, Nothing, CustomControl.ReportView.PRINTER_LINE_FORMFEED_CLOSE + CustomControl.ReportView.PRINTER_LINE_REJECT_ON_EJECT, False)
        objReportView.AddLine(Nothing, "", 8, FontStyle.Regular, Nothing, CustomControl.ReportView.PRINTER_LINE_FORMFEED_OPEN, False)


        objReportView.ClearCols()

        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))

        ReDim Line(2)
        Line(0) = "No."
        Line(1) = "Description"
        Line(2) = "Major"
        objReportView.AddLine(Line, "", -1, FontStyle.Bold, Nothing, CustomControl.ReportView.PRINTER_LINE_FORMFEED_OPEN, False)
        objReportView.AddUnderLine(bLines, "", 0, FontStyle.Bold, True)

        szSearch = "Select * From " & TableName & " Order By SalesGroupNo"
        If Open(szSearch, True) Then
            While EOF = False
                ' Me is passed because this class is the recordset currently positioned on the row
                ' being printed.
                objSalesGroupRec.InitFromDatabase(Me)
                'Format is "No.", "Description", "Major"
                ReDim Line(2)
                Line(0) = objSalesGroupRec.m_iSalesGroup
                ' Uses the Description property, so a group with no text prints as "Sales Group
                ' n".
                Line(1) = objSalesGroupRec.Description
                Line(2) = objSalesGroupRec.m_iMajorGroup
                objReportView.AddLine(Line, "", -1, FontStyle.Regular, Nothing, CustomControl.ReportView.PRINTER_LINE_FORMFEED_OPEN, False)
                MoveNext()
            End While
            objReportView.AddLine(Nothing, "", 8, FontStyle.Regular, Nothing, CustomControl.ReportView.PRINTER_LINE_FORMFEED_OPEN, False)
            ' Runs only when the query opened, after every row has been added.
            objReportView.autoCalcWidths()
        End If
        ' Close runs whether or not Open succeeded.
        Close()

        Return True
    End Function

    ''' <summary>
    ''' A single filter on MajorGroupNo. The collection initializer calls Collection.Add with item,
    ''' key, before and after, and the last three are Nothing.
    ''' </summary>
    Public Overrides Function FilterFields() As Collection
        Return New Collection _
            From {
               {New cFilterField("Major Group", "MajorGroupNo", cFilterField.eFilterType.eMajorGroup), Nothing, Nothing, Nothing}
           }
    End Function

    ''' <summary>
    ''' szKey is the text form of a group number as produced by CacheKey. CInt turns it into an
    ''' Integer because the cache keys are Integer, and a boxed Long would never match them.
    ''' Nothing, empty text or an unloaded cache make this do nothing, and non-numeric text throws
    ''' from CInt.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(szKey As String)
        Dim lKey As Integer
        If szKey IsNot Nothing Then
            If szKey.Length > 0 Then
                If m_Cache IsNot Nothing Then
                    lKey = CInt(szKey)
                    If m_Cache.Contains(lKey) Then
                        m_Cache.Remove(lKey)
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting the table to Nothing makes the next FindCache reload every row through Cache.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The current row's group number as text, the same form RemoveCacheRec parses back.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CStr(Fields("SalesGroupNo", Nothing))
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the entry for the current row in place. An existing cSalesGroupRec is reloaded
    ''' rather than replaced, so objects already handed out by FindCache see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim iKey As Integer
        Dim objCachedRec As cSalesGroupRec

        ' LongValue is narrowed into an Integer so the key type matches FindCache's Integer
        ' lookups; Long 5 and Integer 5 are different Hashtable keys.
        iKey = LongValue("SalesGroupNo")
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(iKey) Then
                objCachedRec = CType(m_Cache(iKey), cSalesGroupRec)
            Else
                objCachedRec = New cSalesGroupRec
                m_Cache.Add(iKey, objCachedRec)
            End If
            objCachedRec.InitFromDatabase(Me)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the cache from scratch: existing entries are cleared first so deleted rows drop
    ''' out, then each row returned by Find is added through UpdateCache.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Find("", True) Then
            Do Until EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        ' Leaves m_Cache as a non-Nothing table even when Find fails, which FindCache relies on
        ' straight after calling this.
        Close()
    End Sub


    ''' <summary>
    ''' Returns Nothing when the group does not exist, on either path. With IgnoreCache set, each
    ''' call runs its own query and builds a fresh record; otherwise the first call loads the whole
    ''' table and later calls share the cached objects.
    ''' </summary>
    Public Function FindCache(ByVal iOffset As Integer) As cSalesGroupRec
        Dim objFind As cSalesGroupRec = Nothing

        If IgnoreCache Then
            ' Find the Rec on the database
            If Open("Select * From " & TableName & " Where SalesGroupNo=" & iOffset, True) Then
                If EOF = False Then
                    objFind = New cSalesGroupRec
                    objFind.InitFromDatabase(Me)
                End If
            End If
            Close()
        Else

            ' Lazy load: the first lookup after startup or after ClearCache pays for reading the
            ' whole table.
            If m_Cache Is Nothing Then Cache()

            If m_Cache.ContainsKey(iOffset) Then
                objFind = CType(m_Cache(iOffset), cSalesGroupRec)
            End If
        End If

        Return objFind
    End Function

    ''' <summary>
    ''' Values below 1 give "No Sales Group". A missing group gives "Sales Group n", and so does a
    ''' group with a blank description, through the Description property. CInt throws if lOffset is
    ''' above the Integer range.
    ''' </summary>
    Public Overloads Function GetDescription(ByVal lOffset As Long) As String
        Dim objFindRec As cSalesGroupRec

        If lOffset < 1 Then
            Return "No Sales Group"
        End If
        objFindRec = FindCache(CInt(lOffset))
        If objFindRec IsNot Nothing Then
            Return objFindRec.Description
        Else
            Return ("Sales Group " & lOffset)
        End If
    End Function
    Public Sub InitTree(ByVal objTreeControl As CustomControl.TriStateTreeViewEx, ByVal objParentNode As TreeNodeCollection, ByVal objCheckState As CustomControl.CheckBoxState)
        ' ********************************************************************************************
        '
        '   Description:    Initialise the Tree with the Sales Groups
        '
        ' ********************************************************************************************

        If Open("SELECT SalesGroupNo,Description FROM " & TableName & " ORDER BY SalesGroupNo", True) Then
            Do While EOF = False
                ' Node text is "number: description" taken straight from the row, so a blank
                ' description shows as "5: ". Each node carries a tree record tagged as a sales
                ' group link for that number. Unlike the list fillers, this one does not skip
                ' numbers of 0 or below.
                objTreeControl.AddTreeNode(objParentNode, Fields("SalesGroupNo", Nothing) & ": " & StringValue("Description"), 0, objCheckState, New cTaxGroupLinks.cTaxGroupsLinksTreeRec(cTaxGroupLinks.cTaxGroupsLinksTreeRec.eTaxGroupLinkNodeType.eOffset, cTaxGroupLinks.eLinkType.eSalesGroup, -1, -1, -1, Fields("SalesGroupNo", Nothing)))
                MoveNext()
            Loop
        End If
        Close()

    End Sub
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim objComboItem As CustomControl.ComboBoxExItem
        ' ********************************************************************************************
        '
        '   Description:    Initialise the ComboBox with the Group Numbers and references
        '
        ' ********************************************************************************************
        objCombo.Items.Clear()
        ' Column 1 holds the number and column 2 the description, at fixed widths of 25 and 200.
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)
        objCombo.BeginUpdate()
        ' The optional none entry goes first with value 0. Rows numbered 0 or below are skipped
        ' further down, so 0 stays unique to this entry.
        If szNoneText <> "" Then
            objComboItem = New CustomControl.ComboBoxExItem
            objComboItem.Item(1) = 0
            objComboItem.Item(2) = szNoneText
            objComboItem.ItemData = 0
            objCombo.Items.Add(objComboItem)

        End If

        If Open("SELECT SalesGroupNo,Description FROM " & TableName & " ORDER BY SalesGroupNo", True) Then
            Do While EOF = False
                If Fields("SalesGroupNo", Nothing) > 0 Then
                    objComboItem = New CustomControl.ComboBoxExItem
                    objComboItem.Item(1) = Fields("SalesGroupNo", Nothing)
                    objComboItem.Item(2) = StringValue("Description")
                    objComboItem.ItemData = Fields("SalesGroupNo", Nothing)
                    objCombo.Items.Add(objComboItem)
                End If
                MoveNext()
            Loop
        End If
        Close()
        ' EndUpdate pairs with the earlier BeginUpdate and runs even when the query fails, after
        ' Close.
        objCombo.EndUpdate()

    End Sub


    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szIdField As String
        Dim szSearch As String
        Dim szSearchFilter As String


        ' ********************************************************************************************
        '
        '   Description:    Initialise the ListBox with the Group Numbers and references
        '
        ' ********************************************************************************************

        objView.ClearItems()
        ' The text MakeFilter returns is placed between the table name and ORDER BY, so it carries
        ' its own spacing and keywords.
        szSearchFilter = MakeFilter(szFilterField, szFilter)

        szIdField = "SalesGroupNo"

        szSearch = "SELECT SalesGroupNo,Description FROM " & TableName & szSearchFilter & " ORDER BY " & szIdField
        If Open(szSearch, True) Then
            Do While EOF = False
                If Fields(szIdField, Nothing) > 0 Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem.Item(1, 1) = Fields(szIdField, Nothing)
                    objItem.Item(2, 1) = StringValue("Description")
                    objItem.ItemData = Fields(szIdField, Nothing)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            ' Here Close runs only when Open succeeded, unlike the other fillers.
            Close()
        End If
    End Sub

    Public Sub InitListView(ByVal objView As CustomControl.RoundedListview, ByVal szNoneText As String, ByVal bIncludeBlankDescriptions As Boolean)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim bBlankItem As Boolean

        ' ********************************************************************************************
        '
        '   Description:    Initialise the ListView with the Group Number and Description
        '
        ' ********************************************************************************************
        objView.ClearCols()
        objView.AddCol(1, 1, 75, StringAlignment.Near, "Group")
        objView.AddCol(2, 1, 600, StringAlignment.Near, "Description")
        objView.ClearItems()

        ' The none row has a blank number column and ItemData 0, which real groups cannot have
        ' because rows numbered 0 or below are skipped.
        If szNoneText <> "" Then
            objItem = New CustomControl.RoundedListview.RoundedListViewItem
            objItem.Item(1, 1) = ""
            objItem.Item(2, 1) = szNoneText
            objItem.ItemData = 0
            objView.AddItem(objItem)

        End If

        If Open("SELECT SalesGroupNo,Description FROM " & TableName & " ORDER BY SalesGroupNo", True) Then
            Do While EOF = False
                If Fields("SalesGroupNo", Nothing) > 0 Then
                    bBlankItem = True
                    ' Both tests are always evaluated because And does not short-circuit. With
                    ' bIncludeBlankDescriptions False, a group 4 that has an empty Description is
                    ' left out. With it True, every positive group is listed, even blank ones.
                    If bIncludeBlankDescriptions = False And StringValue("Description") = String.Empty Then bBlankItem = False
                    If bBlankItem Then
                        objItem = New CustomControl.RoundedListview.RoundedListViewItem
                        objItem.Item(1, 1) = Fields("SalesGroupNo", Nothing)
                        objItem.Item(2, 1) = StringValue("Description")
                        objItem.ItemData = Fields("SalesGroupNo", Nothing)
                        objView.AddItem(objItem)
                    End If
                End If
                MoveNext()
            Loop
        End If
        Close()

    End Sub

    ''' <summary>
    ''' Simpler overload for a ListBoxEx: no columns are set up, there is no none entry and blank
    ''' descriptions are kept. Only groups numbered above 0 are listed.
    ''' </summary>
    Public Sub InitListView(ByVal objView As CustomControl.ListBoxEx)
        Dim objItem As CustomControl.ListBoxEx.ListBoxExItem

        ' ********************************************************************************************
        '
        '   Description:  Initialise the ListView with the Group Number and Description
        '
        ' ********************************************************************************************
        objView.Items.Clear()
        If Open("SELECT SalesGroupNo,Description FROM " & TableName & " ORDER BY SalesGroupNo", True) Then
            Do While EOF = False
                If Fields("SalesGroupNo", Nothing) > 0 Then
                    objItem = New CustomControl.ListBoxEx.ListBoxExItem
                    objItem.Item(1, 1) = Fields("SalesGroupNo", Nothing)
                    objItem.Item(2, 1) = StringValue("Description")
                    objItem.ItemData = Fields("SalesGroupNo", Nothing)
                    objView.Items.Add(objItem)
                End If
                MoveNext()
            Loop

            Close()
        End If

    End Sub

End Class 'cSalesGroups
