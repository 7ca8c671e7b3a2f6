''' <summary>
''' Reads and displays condiment option data for one header offset, as a recordset over the
''' CondimentOptionsHeader table. Its shared field, index and program metadata are built once, by
''' the first constructor call. InitCombo and InitProgramView list header offsets above zero with
''' their descriptions. BuildList and BuildTree both load the section rows for one offset, then each
''' section's detail rows grouped by row number, and work out which buttons count as default from
''' any saved cPluOptions choices for a PLU. BuildList also applies choices from existing
''' transaction lines and fills a button list, while BuildTree fills a tri-state tree grouped by
''' option group GUID.
''' </summary>
Public Class cCondimentOptionsHeader : Inherits cRecordset

    ''' <summary>
    ''' Holds one header row, filled from an open recordset by InitFromDataBase.
    ''' </summary>
    Public Class cCondimentOptionsHeaderRec
        Public m_lID As Long
        Public m_lOffset As Long
        Public m_szDescription As String

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Copies the ID, Offset and Description columns of the row dbRec is positioned on, so
        ''' dbRec must be open and sitting on a row.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_lOffset = dbRec.LongValue("Offset")
            m_szDescription = dbRec.StringValue("Description")
        End Sub
    End Class


#Region "Cache related"
    Private Shared m_Cache As System.Collections.Hashtable = Nothing
    ''' <summary>
    ''' These collections belong to the class rather than the instance, so the first New() builds
    ''' them and every later instance reuses the same objects.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

#End Region

#Region "Implementation"

#Region "Property Access"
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
    ''' <summary>
    ''' Does nothing, because nothing in this class fills m_Cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()
    End Sub

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Sets the table name on every instance, but fills the shared program, field and index
    ''' collections only while they are still Nothing, so those definitions run once for the class.
    ''' </summary>
    Public Sub New()
        TableName = "CondimentOptionsHeader"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eCondimentOptions, _
            "PLU Options", "frmPLUOptionsSetup", 0, _
            True, False, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' ID is the key field, and Offset carries the single index defined below; the listings
            ' in this class filter and sort on Offset.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 12, True, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim KeyFields(0) As String
            KeyFields(0) = "Offset"
            AddIndex(1, KeyFields, False)
        End If

    End Sub
    ''' <summary>
    ''' Fills a two-column combo with one entry per header offset above zero, in offset order. The
    ''' offset goes in column 1 and in ItemData, and the description goes in column 2.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        ' Column 1 is sized to fit three digits in the regular font, and column 2 is fixed at 400.
        objCombo.AddCol(1, objCombo.GetCharWidth("999", -1, System.Drawing.FontStyle.Regular))
        objCombo.AddCol(2, 400)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        Dim NewItem As CustomControl.ComboBoxExItem
        ' Adds an optional leading entry with value 0 that stands for no selection. It is skipped
        ' when szNoneText is empty, and szNoneText must not be Nothing because its Length is read
        ' directly.
        If szNoneText.Length > 0 Then
            NewItem = New CustomControl.ComboBoxExItem
            NewItem(1) = 0
            NewItem(2) = szNoneText
            NewItem.ItemData = 0
            NewItem.ItemData2 = 0
            objCombo.Items.Add(NewItem)
        End If
        If Open("Select Offset,Description From " & TableName & " ORDER BY Offset", True) Then
            Do While EOF = False
                ' Offsets of zero or below are not offered, so the none entry is the only one that
                ' can carry 0.
                If LongValue("Offset") > 0 Then
                    NewItem = New CustomControl.ComboBoxExItem
                    NewItem(1) = LongValue("Offset")
                    NewItem(2) = StringValue("Description")
                    NewItem.ItemData = LongValue("Offset")
                    objCombo.Items.Add(NewItem)
                End If
                MoveNext()
            Loop
        End If
        ' Close runs whether or not Open succeeded, and EndUpdate pairs with the BeginUpdate
        ' above.
        Close()
        objCombo.EndUpdate()

    End Sub
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        Dim NewItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szFilterText As String = MakeFilter(szFilterField, szFilter)
        ' The same column name is used as the ORDER BY column and as the field read into column 1
        ' and ItemData, so changing it changes both.
        Dim szOrderStr As String = "Offset"
        If Open("SELECT Offset,Description FROM " & TableName & szFilterText & " ORDER BY " & szOrderStr, True) Then
            Do While EOF = False
                If LongValue(szOrderStr) > 0 Then
                    NewItem = New CustomControl.RoundedListview.RoundedListViewItem
                    NewItem(1, 1) = LongValue(szOrderStr)
                    NewItem(2, 1) = StringValue("Description")
                    NewItem.ItemData = LongValue(szOrderStr)
                    objView.AddItem(NewItem)
                End If
                MoveNext()
            Loop
            ' Close is only reached when Open succeeded, unlike in InitCombo.
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Groups the detail rows of one row number by option group GUID, for use by BuildTree. Each
    ''' cRowOptions holds the detail records of one group in the order they were added.
    ''' </summary>
    Private Class cRowSection
        Public Class cRowOptions
            Public m_szGUID As String
            Public m_arrDets As ArrayList
            Public Sub New()
                m_arrDets = New Arraylist
            End Sub
            ''' <summary>
            ''' Builds a new detail record from the current row through its InitFromDatabase and
            ''' appends it to this group's list.
            ''' </summary>
            Public Sub AddDet(rstDet As cRecordSet)
                Dim NewDet As New cCondimentOptionsDetail.cCondimentOptionsDetailRec
                NewDet.InitFromDatabase(rstDet)
                m_arrDets.Add(NewDet)
            End Sub
        End Class
        Public m_lRowNo As Long
        Public m_arrOptions() As cRowOptions
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Adds the current detail row to the group matching its GroupGUID, creating that group the
        ''' first time the GUID is seen. Rows with KeyOffset zero or below are ignored. Groups keep
        ''' their order of first appearance: GUIDs A, B, A give two slots, with A holding two
        ''' details and B holding one.
        ''' </summary>
        Public Sub AddOption(rstDet As cRecordSet)
            Dim iIndex As Integer
            Dim szGroupGUID As String = String.Empty
            Dim lKeyOffset As Long = rstDet.LongValue("KeyOffset")
            szGroupGUID = rstDet.StringValue("GroupGUID")
            If lKeyOffset > 0 Then   ' there is a button here
                iIndex = -1
                ' The first accepted row creates a one-slot array. After that, a linear search by
                ' GUID looks for an existing slot.
                If m_arrOptions Is Nothing Then
                    iIndex = 0
                    ReDim m_arrOptions(iIndex)
                Else
                    For iLoop As Integer = 0 To m_arrOptions.Length - 1
                        If m_arrOptions(iLoop).m_szGUID = szGroupGUID Then
                            iIndex = iLoop
                            Exit For
                        End If
                    Next
                End If
                ' When no slot matches, the array grows by one, earlier slots are kept, and the
                ' new last index is used.
                If iIndex = -1 Then
                    iIndex = m_arrOptions.Length
                    ReDim Preserve m_arrOptions(iIndex)
                End If
                ' A new slot is Nothing until it is filled here. Every slot is therefore populated
                ' before AddOption returns, which the GUID search above relies on when it reads
                ' m_szGUID.
                If m_arrOptions(iIndex) Is Nothing Then
                    m_arrOptions(iIndex) = New cRowOptions
                    m_arrOptions(iIndex).m_szGUID = szGroupGUID
                End If
                m_arrOptions(iIndex).AddDet(rstDet)
            End If

        End Sub

    End Class
    ''' <summary>
    ''' Rebuilds objControl with one section per CondimentOptionsSections row of lOffset, each
    ''' holding rows of buttons from CondimentOptionsDetail. For each button it decides whether the
    ''' button is the default and whether it starts selected. Saved choices come from the
    ''' cPluOptions rows for lPluNo when lPluNo is above zero. Choices already on a transaction come
    ''' from arrExistingItems, which may be Nothing.
    ''' </summary>
    Public Sub BuildList(ByVal szAppPath As String, ByVal objControl As CustomControl.ButtonOptionsList,
                            ByVal lOffset As Long, ByVal lPluNo As Long, ByVal arrExistingItems As Hashtable)

        Dim arrOptions As New Hashtable
        Dim GroupGUID As String
        Dim objPluRec As cPluOptions.cPluOptionsRec
        Dim secsDet As New cCondimentOptionsSections
        Dim DetailDets As New cCondimentOptionsDetail
        ' arrOptions holds the saved PLU choices and arrExistingChoices holds the transaction
        ' choices, both keyed by option group GUID.
        Dim arrExistingChoices As New Hashtable
        Dim NewSection As CustomControl.ButtonOptionsList.cButtonOptionsListSection
        Dim NewRow As CustomControl.ButtonOptionsList.cButtonOptionsListSection.cButtonOptionsRow
        Dim NewButton As CustomControl.ButtonOptionsList.cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem
        Dim RowSecRec As cCondimentOptionsSections.cCondimentOptionsSectionsRec
        Dim lButtonNo As Long
        ' also existing items
        If arrExistingItems IsNot Nothing Then
            Dim iter As IEnumerator = arrExistingItems.GetEnumerator

            Do While iter.MoveNext
                Dim entry As DictionaryEntry = iter.Current
                Dim szKey As String = entry.Key
                Dim line As cTransItem = entry.Value
                ' Keys are expected in the form GUID:ButtonNo, and a key that does not split into
                ' exactly two parts is ignored.
                Dim foundguid() As String = szKey.Split(":")
                If foundguid.Length = 2 Then
                    GroupGUID = foundguid(0)
                    Try
                        ' A non-numeric button part does not stop the build; it simply becomes
                        ' button 0.
                        lButtonNo = CLng(foundguid(1))
                    Catch ex As Exception
                        lButtonNo = 0
                    End Try
                    ' Only the first entry enumerated for a group is stored. It takes its PLU
                    ' number from the line's Offset and keeps the line's key, so the matching
                    ' button can be tied back to that line.
                    If arrExistingChoices.ContainsKey(GroupGUID) Then
                        objPluRec = arrOptions.Item(GroupGUID)
                    Else
                        objPluRec = New cPluOptions.cPluOptionsRec
                        objPluRec.m_lButtonNo = lButtonNo
                        objPluRec.m_lPluNo = line.Offset
                        objPluRec.m_szGroupGUID = GroupGUID
                        objPluRec.m_szExistingLineItemGUID = line.LineKey
                        arrExistingChoices.Add(GroupGUID, objPluRec)
                    End If
                End If
            Loop

        End If

        ' Loads the saved choices for the PLU, keeping only the first row returned for each group
        ' GUID.
        If lPluNo > 0 Then   ' get existing choices
            Dim SearchRst As New cPluOptions
            If SearchRst.Open("Select * From " & SearchRst.TableName & " Where PLUNo=" & lPluNo, False) Then
                Do While SearchRst.EOF = False
                    GroupGUID = SearchRst.StringValue("GroupGUID")
                    If arrOptions.ContainsKey(GroupGUID) Then
                        objPluRec = arrOptions.Item(GroupGUID)
                    Else
                        objPluRec = New cPluOptions.cPluOptionsRec
                        objPluRec.InitFromDatabase(SearchRst)
                        arrOptions.Add(GroupGUID, objPluRec)
                    End If
                    SearchRst.MoveNext()
                Loop
            End If
            SearchRst.Close()
        End If
        objControl.Clear(False)
        ' Every row shares Offset = lOffset, so the order is effectively by SectionNo, which is
        ' also the order in which sections are added to the control.
        If secsDet.Open("Select * From " & secsDet.TableName & " Where Offset=" & lOffset & " Order By Offset, SectionNo", False) Then
            Do While secsDet.EOF = False
                RowSecRec = New cCondimentOptionsSections.cCondimentOptionsSectionsRec
                RowSecRec.InitFromDataBase(secsDet)

                NewSection = New CustomControl.ButtonOptionsList.cButtonOptionsListSection
                NewSection.GroupTitle = secsDet.StringValue("Description")
                NewSection.BackColour = secsDet.ColourValue("BackColour")
                NewSection.FontName = secsDet.StringValue("FontFamily")
                NewSection.FontSize = secsDet.LongValue("FontSize")
                NewSection.m_bFontBold = secsDet.BoolValue("FontBold")
                NewSection.TextColor = secsDet.ColourValue("TextColour")
                NewSection.SetImageFileName(szAppPath, secsDet.StringValue("ImageFileName"))
                NewSection.ImagePosition = secsDet.LongValue("BtnImagePos")
                ' These two settings come from bits of the section's Flags1 unpacked by the
                ' record, not from columns of their own.
                NewSection.UseSectionCounters = RowSecRec.UseSectionCounters
                NewSection.OutPutNoWhenChanging = RowSecRec.OutPutNoWhenChanging
                NewSection.FreeItems = secsDet.IntValue("FreeItems")
                ' get any sort order
                Dim sortedSec As New SortedList
                ' The SortedList keyed by RowNo collects buttons with the same row number into one
                ' row object and later returns the rows in ascending RowNo.
                If DetailDets.Open("Select * From " & DetailDets.TableName & " Where Offset=" & lOffset & " AND SectionNo=" & secsDet.LongValue("SectionNo") & " ORDER BY Rowno, buttonno", False) Then
                    Do While DetailDets.EOF = False
                        Dim lRowNo As Long = DetailDets.LongValue("RowNo")
                        lButtonNo = DetailDets.LongValue("ButtonNo")
                        ' Buttons whose ButtonNo is not below the control's column count are
                        ' dropped entirely. With 4 columns, buttons 0 to 3 appear and button 4 is
                        ' skipped.
                        If lButtonNo < objControl.Cols Then
                            If sortedSec.ContainsKey(lRowNo) Then
                                NewRow = sortedSec(lRowNo)
                            Else
                                NewRow = New CustomControl.ButtonOptionsList.cButtonOptionsListSection.cButtonOptionsRow
                                sortedSec.Add(lRowNo, NewRow)
                            End If
                            NewButton = New CustomControl.ButtonOptionsList.cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem
                            NewButton.KeyText = DetailDets.StringValue("KeyText")
                            NewButton.m_ButtonColour = DetailDets.ColourValue("KeyColour")
                            NewButton.m_lOffset = DetailDets.LongValue("KeyOffset")
                            NewButton.m_lKeysRight = DetailDets.LongValue("KeysRight")
                            NewButton.m_szFontName = DetailDets.StringValue("FontFamily")
                            NewButton.m_iFontSize = DetailDets.LongValue("FontSize")
                            NewButton.m_bFontBold = DetailDets.BoolValue("FontBold")
                            NewButton.m_TextColor = DetailDets.ColourValue("TextColour")
                            NewButton.m_iFactor = DetailDets.LongValue("Factor")
                            NewButton.SetImageFileName(szAppPath, DetailDets.StringValue("ImageFileName"))
                            NewButton.m_eImagePosition = DetailDets.LongValue("BtnImagePos")
                            NewButton.KeyOffset = DetailDets.LongValue("KeyOffset")
                            NewButton.OptionsGroup = DetailDets.StringValue("GroupGUID")
                            NewButton.m_iModifier = DetailDets.IntValue("Modifier")
                            NewButton.m_lButtonNo = lButtonNo
                            NewButton.m_dFactorPrice = DetailDets.DoubleValue("FactorPrice")
                            ' Flags1 is unpacked by bit, but only the first output,
                            ' OverridePLUPrice, is kept here because the remaining arguments are
                            ' literals.
                            ConvertDecimalToFlag(DetailDets.LongValue("Flags1"), NewButton.OverridePLUPrice, _
                                                 False, False, False, False, False, False, False, False, _
                                                 False, False, False, False, False, False, False)
                            Dim bAddTick As Boolean = False
                            Dim bIsDefaultButton As Boolean = False
                            ' A saved PLU choice for the group decides the default and marks only
                            ' its own button. The detail's IsDefault flag applies only when the
                            ' group has no saved choice.
                            If arrOptions.ContainsKey(NewButton.OptionsGroup) Then
                                objPluRec = arrOptions.Item(NewButton.OptionsGroup)
                                If objPluRec.m_lButtonNo = NewButton.m_lButtonNo Then   ' default for existing choice
                                    bIsDefaultButton = True
                                End If
                            Else
                                bIsDefaultButton = DetailDets.BoolValue("IsDefault")
                            End If
                            ' For selection, a transaction choice for the group overrides
                            ' everything and also attaches that line's key to the button. Without
                            ' one, the saved choice decides, and without that, the default does.
                            ' Example: a saved button 3 plus an existing item G:5 leaves button 3
                            ' default but unselected, and button 5 selected.
                            If arrExistingChoices.ContainsKey(NewButton.OptionsGroup) = False Then
                                If arrOptions.ContainsKey(NewButton.OptionsGroup) Then
                                    objPluRec = arrOptions.Item(NewButton.OptionsGroup)
                                    If objPluRec.m_lButtonNo = NewButton.m_lButtonNo Then
                                        bAddTick = True
                                    End If
                                Else
                                    bAddTick = bIsDefaultButton
                                End If
                            Else
                                objPluRec = arrExistingChoices.Item(NewButton.OptionsGroup)
                                If objPluRec.m_lButtonNo = NewButton.m_lButtonNo Then
                                    bAddTick = True
                                    NewButton.ExistingItemKey = objPluRec.m_szExistingLineItemGUID
                                End If
                            End If

                            NewButton.m_bDefault = bIsDefaultButton
                            NewButton.Selected = bAddTick
                            NewRow.AddButton(NewButton, lButtonNo)
                        End If
                        DetailDets.MoveNext()
                    Loop
                End If
                ' The detail recordset is closed after every section, even if Open failed, because
                ' the same object is reopened for the next section.
                DetailDets.Close()
                ' The SortedList enumerates in key order, so rows are added by ascending RowNo. A
                ' section with no buttons is still added, just with no rows.
                If sortedSec.Count > 0 Then
                    Dim sortIter As IEnumerator = sortedSec.GetEnumerator
                    Do While sortIter.MoveNext
                        Dim sortrec As DictionaryEntry = sortIter.Current
                        NewRow = sortrec.Value
                        NewSection.AddRow(NewRow)
                    Loop
                End If
                objControl.AddSection(NewSection)
                secsDet.MoveNext()
            Loop
        End If
        secsDet.Close()
    End Sub
    ''' <summary>
    ''' Fills a tri-state tree for lOffset with three levels: a node per section that has detail
    ''' rows, a node per option group GUID under it, and a node per button in that group. A button
    ''' node is checked when its detail is the default. Saved PLU choices for lPluNo replace the
    ''' detail rows' own default flags for the groups they cover.
    ''' </summary>
    Public Sub BuildTree(ByVal lOffset As Long, ByVal lPluNo As Long, ByVal objTree As CustomControl.TriStateTreeViewEx)
        objTree.BeginUpdate()
        objTree.Nodes.Clear()
        ' first we build a recordset with all the data in it
        Dim secsDets As New cCondimentOptionsSections
        Dim DetDets As New cCondimentOptionsDetail
        Dim lCurrentSection As Long = 0
        Dim lCurrentRow As Long = 0
        Dim CurrentRowRec As cRowSection
        ' Maps RowNo to cRowSection, and is cleared and refilled for each section.
        Dim sortedOptions As New SortedList
        Dim GrpNode As Windows.Forms.TreeNode = Nothing
        Dim szSectionDesc As String
        Dim NewNode As Windows.Forms.TreeNode
        Dim eCheckState As CustomControl.CheckBoxState
        Dim PluOptionsRec As cPluOptions.cPluOptionsRec
        Dim SearchKey As String
        Dim arrOptions As New Hashtable
        Dim iter As IEnumerator
        Dim objPluOptions As cPluOptions
        ' Uses the same load as BuildList: the first row per group GUID wins.
        If lPluNo > 0 Then   ' get existing choices
            objPluOptions = New cPluOptions
            If objPluOptions.Open("Select * From " & objPluOptions.TableName & " Where PLUNo=" & lPluNo, False) Then
                Do While objPluOptions.EOF = False
                    SearchKey = objPluOptions.StringValue("GroupGUID")
                    If arrOptions.ContainsKey(SearchKey) Then
                        PluOptionsRec = arrOptions.Item(SearchKey)
                    Else
                        PluOptionsRec = New cPluOptions.cPluOptionsRec
                        PluOptionsRec.InitFromDatabase(objPluOptions)
                        arrOptions.Add(SearchKey, PluOptionsRec)
                    End If
                    objPluOptions.MoveNext()
                Loop
            End If
            objPluOptions.Close()
        End If
        If secsDets.Open("Select * From " & secsDets.TableName & " Where Offset=" & lOffset & " Order By SectionNo", False) Then
            Do While secsDets.EOF = False
                lCurrentSection = secsDets.LongValue("SectionNo")
                szSectionDesc = secsDets.StringValue("Description")
                ' An untitled section is shown as the word Section plus its number, for example
                ' Section 2.
                If szSectionDesc.Length = 0 Then
                    szSectionDesc = "Section " & lCurrentSection
                End If
                ' now get all the rows and reserve into order
                sortedOptions.Clear()
                If DetDets.Open("Select * From " & DetDets.TableName & " Where Offset=" & lOffset & " And SectionNo=" & lCurrentSection & " ORDER BY RowNo,ButtonNo", False) Then

                    Do While DetDets.EOF = False
                        lCurrentRow = DetDets.LongValue("RowNo")
                        If sortedOptions.ContainsKey(lCurrentRow) Then
                            CurrentRowRec = sortedOptions.Item(lCurrentRow)
                        Else
                            CurrentRowRec = New cRowSection
                            CurrentRowRec.m_lRowNo = lCurrentRow
                            sortedOptions.Add(lCurrentRow, CurrentRowRec)
                        End If
                        ' AddOption drops details with KeyOffset zero or below, so a row record
                        ' can end up with no groups at all.
                        CurrentRowRec.AddOption(DetDets)
                        DetDets.MoveNext()
                    Loop
                End If
                DetDets.Close()
                ' A section with no detail rows gets no tree node. A section whose rows all lack
                ' buttons still gets an empty section node.
                If sortedOptions.Count > 0 Then
                    ' now add a tree node
                    If arrOptions.Count > 0 Then   ' only bother with defaults if there is any
                        iter = sortedOptions.GetEnumerator
                        Do While iter.MoveNext
                            Dim sortrec As DictionaryEntry = iter.Current
                            CurrentRowRec = sortrec.Value
                            If CurrentRowRec.m_arrOptions IsNot Nothing AndAlso CurrentRowRec.m_arrOptions.Length > 0 Then
                                For Each section As cRowSection.cRowOptions In CurrentRowRec.m_arrOptions
                                    If section.m_arrDets IsNot Nothing AndAlso section.m_arrDets.Count > 0 Then
                                        If arrOptions.ContainsKey(section.m_szGUID) Then
                                            PluOptionsRec = arrOptions.Item(section.m_szGUID)
                                            ' now find the corresponding det
                                            Dim iButtonNo As Integer = -1
                                            ' Finds the first detail in the group whose ButtonNo
                                            ' equals the saved choice.
                                            For iLoop As Integer = 0 To section.m_arrDets.Count - 1
                                                Dim objDetRec As cCondimentOptionsDetail.cCondimentOptionsDetailRec = section.m_arrDets(iLoop)
                                                If objDetRec.m_lButtonNo = PluOptionsRec.m_lButtonNo Then
                                                    iButtonNo = iLoop
                                                    Exit For
                                                End If
                                            Next
                                            ' If a match is found, that detail becomes the only
                                            ' default in the group. If the saved button no longer
                                            ' exists, the group's IsDefault flags stay as loaded.
                                            ' This pass must run before the nodes are built,
                                            ' because the nodes read these flags from the records
                                            ' in sortedOptions.
                                            If iButtonNo <> -1 Then
                                                For iLoop As Integer = 0 To section.m_arrDets.Count - 1
                                                    Dim objDetRec As cCondimentOptionsDetail.cCondimentOptionsDetailRec = section.m_arrDets(iLoop)
                                                    If iLoop = iButtonNo Then
                                                        objDetRec.m_bIsDefault = True
                                                    Else
                                                        objDetRec.m_bIsDefault = False
                                                    End If
                                                Next

                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Loop

                    End If
                    ' The section node is tagged with its section number, group nodes with their
                    ' cRowOptions, and button nodes with their detail record.
                    GrpNode = objTree.AddTreeNode(objTree.Nodes, szSectionDesc, 0, 0, lCurrentSection)
                    iter = sortedOptions.GetEnumerator
                    Do While iter.MoveNext
                        Dim sortrec As DictionaryEntry = iter.Current
                        CurrentRowRec = sortrec.Value
                        If CurrentRowRec.m_arrOptions IsNot Nothing AndAlso CurrentRowRec.m_arrOptions.Length > 0 Then
                            For Each section As cRowSection.cRowOptions In CurrentRowRec.m_arrOptions
                                If section.m_arrDets IsNot Nothing AndAlso section.m_arrDets.Count > 0 Then
                                    ' add the groups node to show the dets
                                    NewNode = objTree.AddTreeNode(GrpNode.Nodes, section.m_szGUID, 0, 0, section)
                                    ' Each button node is labelled with its KeyText and gets check
                                    ' state 2 when its detail is the default, or 1 otherwise.
                                    For Each det As cCondimentOptionsDetail.cCondimentOptionsDetailRec In section.m_arrDets
                                        If det.m_bIsDefault = True Then
                                            eCheckState = 2
                                        Else
                                            eCheckState = 1
                                        End If
                                        objTree.AddTreeNode(NewNode.Nodes, det.KeyText, 0, eCheckState, det)
                                    Next
                                End If

                            Next

                        End If

                    Loop
                End If
                secsDets.MoveNext()
            Loop
        End If
        secsDets.Close()
        ' Expands every level before EndUpdate, so the tree repaints once, fully open.
        objTree.ExpandAll()
        objTree.EndUpdate()
    End Sub
#End Region


#End Region
End Class
