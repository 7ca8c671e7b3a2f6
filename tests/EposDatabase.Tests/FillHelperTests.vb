Imports System.Windows.Forms
Imports CustomControl

''' <summary>
''' J54 to J57: the back-office fill helpers fill the CustomControl controls from rows stored in
''' the store database, print a program listing and bind a settings form. Keys 3000 to 3999.
''' </summary>
Public Class FillHelperTests

    ''' <summary>Major group 3001 (flags 1 and 3) with sales groups 3001 and 3002, and 3003 in group 3002.</summary>
    Private Shared m_bGroupsStored As Boolean = False

    Private Shared Sub StoreGroups()
        Dim szPath As String = TestDatabase.AppPath
        If m_bGroupsStored Then Return
        m_bGroupsStored = True
        StoreRows.InsertRow(New cMajorGroups, "MajorGroupNo", 3001, "Description", "Ui2 Drinks", "Flags1", 5)
        StoreRows.InsertRow(New cSalesGroups, "SalesGroupNo", 3001, "Description", "Ui2 Beer", "MajorGroupNo", 3001)
        StoreRows.InsertRow(New cSalesGroups, "SalesGroupNo", 3002, "Description", "Ui2 Wine", "MajorGroupNo", 3001)
        StoreRows.InsertRow(New cSalesGroups, "SalesGroupNo", 3003, "Description", "Ui2 Food", "MajorGroupNo", 3002)
    End Sub

    ''' <summary>Column 1 and 2 texts and the item data of each row, as "1|2|data".</summary>
    Private Shared Function Rows(ByVal arrItems As IEnumerable) As List(Of String)
        Dim arrRows As New List(Of String)
        For Each objItem As ComboBoxExItem In arrItems
            arrRows.Add(CStr(objItem(1)) & "|" & CStr(objItem(2)) & "|" & CStr(objItem.ItemData))
        Next
        Return arrRows
    End Function

    <Fact>
    Public Sub ProgramViewListsTheStoredGroupsOfTheFilteredMajorGroup()
        StoreGroups()
        Dim objView As New RoundedListview
        Call New cSalesGroups().InitProgramView(objView, cProgramItems.enumProgramOptions.eSalesGroups, "MajorGroupNo", "3001", TestDatabase.AppPath)
        Assert.Equal(New String() {"3001|Ui2 Beer|3001", "3002|Ui2 Wine|3002"}, Rows(objView.Items))
        Call New cSalesGroups().InitProgramView(objView, cProgramItems.enumProgramOptions.eSalesGroups, "Description LIKE", "Ui2 W", TestDatabase.AppPath)
        Assert.Equal(New String() {"3002|Ui2 Wine|3002"}, Rows(objView.Items))
        Call New cSalesGroups().InitProgramView(objView, cProgramItems.enumProgramOptions.eSalesGroups, "Description", "Ui2 Wine", TestDatabase.AppPath)
        Assert.Equal(New String() {"3002|Ui2 Wine|3002"}, Rows(objView.Items))
    End Sub

    <Fact>
    Public Sub FilterComboListsEachMajorGroupOnceByItsDescription()
        StoreGroups()
        Dim objSalesGroups As New cSalesGroups
        Dim objFilter As cFilterField = CType(objSalesGroups.FilterFields()(1), cFilterField)
        Dim objCombo As New ComboBoxEx
        Assert.True(objSalesGroups.InitDistinctValues(objFilter, objCombo))
        Dim arrRows As List(Of String) = Rows(objCombo.Items)
        Assert.Equal(1, arrRows.FindAll(Function(sz) sz.EndsWith("|3001")).Count)
        Assert.Contains("Ui2 Drinks", arrRows.Find(Function(sz) sz.EndsWith("|3001")))
        Assert.Contains("Major Group 3002", arrRows.Find(Function(sz) sz.EndsWith("|3002")))
    End Sub

    <Fact>
    Public Sub CombosListBoxesAndTreesFillFromTheStoredGroups()
        StoreGroups()
        Dim objCombo As New ComboBoxEx
        Call New cSalesGroups().InitCombo(objCombo, "No Group")
        Dim arrRows As List(Of String) = Rows(objCombo.Items)
        Assert.Equal("0|No Group|0", arrRows(0))
        Assert.Contains("3002|Ui2 Wine|3002", arrRows)
        objCombo.SelectedItemData = 3002L
        Assert.Equal("Ui2 Wine", CStr(CType(objCombo.SelectedItem, ComboBoxExItem)(2)))

        Dim objList As New ListBoxEx
        Call New cSalesGroups().InitListView(objList)
        Assert.Contains("3003|Ui2 Food|3003", Rows(objList.Items))

        StoreRows.InsertRow(New cPrompGroupsHead, "PromptGroupNo", 3001, "Description", "Ui2 Sauces")
        Dim objPromptCombo As New ComboBoxEx
        Call New cPrompGroupsHead().FillCombo(objPromptCombo)
        Assert.Contains("3001|Ui2 Sauces|3001", Rows(objPromptCombo.Items))

        Dim objTree As New TriStateTreeViewEx
        Call New cMajorGroups().InitTree(objTree, objTree.Nodes, CheckBoxState.Checked)
        Dim objNode As TreeNode = objTree.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "3001: Ui2 Drinks")
        Assert.Equal(CheckBoxState.Checked, objTree.GetTreeNodeState(objNode))
        Assert.Equal(3001L, CType(objNode.Tag, cTaxGroupLinks.cTaxGroupsLinksTreeRec).m_lItemOffset)
    End Sub

    <Fact>
    Public Sub TaxGroupComboAndPlayLinkGroupViewFillFromTheStoredRows()
        Dim szPath As String = TestDatabase.AppPath
        StoreRows.InsertRow(New cTaxGroupsHeader, "TaxGroupNo", 3001, "Description", "Ui2 Takeaway")
        StoreRows.InsertRow(New cPlayLinkGroups, "Offset", 3001, "Description", "Ui2 Toddlers")
        Dim objCombo As New ComboBoxEx
        Call New cTaxGroupsHeader().InitCombo(objCombo, "")
        Assert.Contains("3001|Ui2 Takeaway|3001", Rows(objCombo.Items))
        Dim objView As New RoundedListview
        Call New cPlayLinkGroups().InitProgramView(objView, cProgramItems.enumProgramOptions.ePlayLinkGroups, "", "", szPath)
        Assert.Contains("3001|Ui2 Toddlers|3001", Rows(objView.Items))
    End Sub

    <Fact>
    Public Sub FlagsControlCaptionsMatchTheFlagsAGroupReadsBack()
        StoreGroups()
        Dim objGroups As New cMajorGroups
        Dim objFlags As New FlagsControl
        objGroups.InitFlagDescriptions(objFlags)
        Dim objRec As cMajorGroupRec = Nothing
        If objGroups.Open("Select * From MajorGroups Where MajorGroupNo=3001", True) Then
            objRec = New cMajorGroupRec
            objRec.InitFromDatabase(objGroups)
            objFlags.Flag = objGroups.LongValue("Flags1")
        End If
        objGroups.Close()
        Assert.Equal("Compulsory Covers", objFlags.FlagText(1))
        Assert.True(objFlags.FlagValue(1))
        Assert.Equal("Compulsory Table Number", objFlags.FlagText(3))
        Assert.True(objFlags.FlagValue(3))
        Assert.False(objFlags.FlagValue(2))
        Assert.True(objRec.m_bCompulsoryCovers AndAlso objRec.CompulsoryTables AndAlso Not objRec.m_bNoLoyaltyPointsOnItem)
    End Sub

    <Fact>
    Public Sub ProgramListingPrintsEveryStoredGroup()
        StoreGroups()
        Dim objReport As New ReportView
        Dim objGroups As New cSalesGroups
        Assert.True(objGroups.PrintProgram(objReport, CType(objGroups.ProgramInfo.Item(0), cRecordset.cProgInfo), New cECRRec))
        Dim arrLines As List(Of String) = objReport.Lines.Where(Function(l) l.m_arrText IsNot Nothing).Select(Function(l) String.Join("|", l.m_arrText)).ToList()
        Assert.Equal("SalesGroups Program", arrLines(0))
        Assert.Equal("No.|Description|Major", arrLines(1))
        Assert.Contains("3002|Ui2 Wine|3001", arrLines)
        Assert.Contains("3003|Ui2 Food|3002", arrLines)
    End Sub

    <Fact>
    Public Sub SettingsFormShowsTheStoredCashDrawerSettingsAndSavesTheEditedOnes()
        Dim szPath As String = TestDatabase.AppPath
        Dim objSettings As New cGlobalSettings
        Dim objDrawer As cGlobalSettings.cCashDrawerSettings = CType(objSettings.GetInterFace(cGlobalSettings.eGlobalSettingsType.eCashDrawer), cGlobalSettings.cCashDrawerSettings)
        objDrawer.DrawerAlarmStartTime = 30
        objDrawer.Flags1 = 4
        Assert.True(objDrawer.SaveRecord(Nothing))

        Using objForm As New Form
            Dim txt1 As New InputBox With {.Name = "txtStringVal1"}, txt2 As New InputBox With {.Name = "txtStringVal2"}
            Dim objFlags As New FlagsControl With {.Name = "Flags1"}
            Dim lbl1 As New Label, lblFlags As New Label
            objForm.Controls.AddRange(New Control() {lbl1, txt1, txt2, lblFlags, objFlags})
            objSettings.Cache()
            objDrawer = CType(objSettings.GetInterFace(cGlobalSettings.eGlobalSettingsType.eCashDrawer), cGlobalSettings.cCashDrawerSettings)
            objDrawer.AddControl(lbl1, txt1)
            objDrawer.AddControl(Nothing, txt2)
            objDrawer.AddControl(lblFlags, objFlags)
            objDrawer.InitSetupScreen(objForm)
            Assert.True(objDrawer.LoadRecord(objForm, cGlobalSettings.eGlobalSettingsType.eCashDrawer))
            Assert.Equal("Sound Alarm After Seconds:", lbl1.Text)
            Assert.Equal("30", txt1.Text)
            Assert.Equal("Dont Open Drawer On Zero Balance", objFlags.FlagText(3))
            Assert.Equal(4L, objFlags.Flag)

            txt2.Text = "90"
            objFlags.FlagValue(1) = True
            Assert.True(objDrawer.SaveRecord(objForm))
        End Using

        objSettings.Cache()
        objDrawer = CType(objSettings.GetInterFace(cGlobalSettings.eGlobalSettingsType.eCashDrawer), cGlobalSettings.cCashDrawerSettings)
        Assert.Equal(90, objDrawer.DrawerAlarmTimeout)
        Assert.True(objDrawer(cGlobalSettings.cCashDrawerSettings.eCashDrawerFlags.eDrawerMustBeClosed))
        Assert.True(objDrawer(cGlobalSettings.cCashDrawerSettings.eCashDrawerFlags.eDontOpenCashDrawerOnZeroBalance))
        Assert.False(objDrawer(cGlobalSettings.cCashDrawerSettings.eCashDrawerFlags.eDrawerOpensInTrainingMode))
    End Sub

End Class
