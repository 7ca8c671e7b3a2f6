''' <summary>
''' J17: what the product reference tables do beyond plain save and load. Keys 7500-7899.
''' </summary>
Public Class ProductGroupTests

    <Fact>
    Public Sub PluPrinterFlagsFollowItsSalesMajorAndPrimaryGroups()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cPrimaryGroups, "PrimaryGroupNo", 75, "Description", "Drinks", "PrinterFlags", 4)
        InsertRow(New cMajorGroups, "MajorGroupNo", 76, "Description", "Hot drinks", "PrimaryGroupNo", 75, "PrinterFlags", 2)
        InsertRow(New cSalesGroups, "SalesGroupNo", 77, "Description", "Coffee", "MajorGroupNo", 76, "PrinterFlags", 1)
        Call New cPrimaryGroups().Cache()
        Call New cMajorGroups().Cache()
        Call New cSalesGroups().Cache()
        InsertRow(New cPlu, "PluNo", 7501, "Description", "Mocha", "SalesGroupNo", 77, "PrinterFlags", 8,
               "UsePrinterControlFlags", cPluRec.eUsePrinterControlFlags.eUSEMAJORGROUP)
        Dim objPlu As cPluRec = New cPlu().FindCache(7501)
        Assert.Equal(2L, objPlu.PrinterControlFlags.Flag)
        Dim objPlus As New cPlu
        Assert.True(objPlus.Open("Select * From Plus Where PluNo=7501", False))
        objPlus.Edit()
        objPlus.Fields("UsePrinterControlFlags") = cPluRec.eUsePrinterControlFlags.eUSEPRIMARYGROUP
        Assert.True(objPlus.Update())
        objPlus.Close()
        Assert.Equal(4L, objPlu.PrinterControlFlags.Flag)

        Assert.Equal("Coffee", New cSalesGroups().GetDescription(77))
        Assert.Equal("Hot drinks", New cMajorGroups().GetDescription(76))
        Assert.Equal("Primary Group 7599", New cPrimaryGroups().GetDescription(7599))
        Assert.Equal("No Sales Group", New cSalesGroups().GetDescription(0))
    End Sub

    <Fact>
    Public Sub PriceLevelsAndModifiersStartSeededAndPriceLevelsSave()
        Dim szPath As String = TestDatabase.AppPath
        Dim objLevels As New cPricelevels
        Assert.Equal("Normal", objLevels.GetDescription(1))
        Assert.Equal("Normal", New cModifiers().FindCache(1).Description)
        Assert.Equal(1.0, New cModifiers().FindCache(1).Factor)

        Dim objLevel As New cPriceLevelsRec
        objLevel.m_PriceLevelNo = 75
        objLevel.Description = "Happy hour"
        Assert.True(objLevels.Save(objLevel))
        objLevel.Description = "Late"
        Assert.True(objLevels.Save(objLevel))
        Assert.Equal("Late", objLevels.GetDescription(75))
        Assert.Equal(1L, objLevels.Count("ID", "PriceLevelNo=75"))
        objLevel.m_PriceLevelNo = 0
        Assert.False(objLevels.Save(objLevel))
        Assert.Equal("Price Level 76", New cPriceLevelsRec With {.m_PriceLevelNo = 76}.Description)
    End Sub

    <Fact>
    Public Sub PluAllergensAnswerACustomersDietRequirements()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cDietaryRequirements, "Offset", 7511, "Description", "Milk free", "InUse", True)
        InsertRow(New cDietaryRequirements, "Offset", 7512, "Description", "Nut free", "InUse", True)
        InsertRow(New cPLUAllergens, "PLU", 7510, "Offset", 7511, "ContainsAllergens", "Yes", "IsAllergenPresent", "May contain")
        InsertRow(New cPLUAllergens, "PLU", 7510, "Offset", 7513, "ContainsAllergens", "No", "IsAllergenPresent", "Yes")
        Call New cDietaryRequirements().Cache()
        Dim objAllergens As New cPLUAllergens
        objAllergens.Cache()
        Dim objPlu As cPLUAllergens.cPluDietReqHead = objAllergens.FindCache(7510)
        Assert.True(objPlu.HasAllergen(7511))
        Assert.False(objPlu.HasAllergen(7513))
        Assert.False(objPlu.HasAllergen(7512))
        ' Rule 2 is "does not want", rule 1 "wants".
        Assert.Equal(New ArrayList({"Does Contain: Milk free", "Does Not Contain: Nut free"}), objPlu.CheckRequirements("7511,2:7512,1"))
        Assert.Empty(objPlu.CheckRequirements("7512,2"))
    End Sub

    <Fact>
    Public Sub CondimentOptionsOfferAPluItsStoredChoiceAndSaveANewOne()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cCondimentOptionsSections, "Offset", 7600, "SectionNo", 1, "Description", "Milk")
        For Each arrButton() As Object In {New Object() {1, "Whole", 11}, New Object() {2, "Skimmed", 12}, New Object() {3, "", 0}}
            InsertRow(New cCondimentOptionsDetail, "Offset", 7600, "SectionNo", 1, "RowNo", 1, "ButtonNo", arrButton(0),
                   "KeyText", arrButton(1), "KeyOffset", arrButton(2), "GroupGUID", "g-7600")
        Next
        InsertRow(New cPluOptions, "PluNo", 7601, "GroupGUID", "g-7600", "ButtonNo", 2)
        Dim objDetails As New cCondimentOptionsDetail
        objDetails.Cache()
        Assert.Equal("Skimmed", objDetails.FindCache(7600, 1, 1, 2).KeyText)
        Assert.Null(objDetails.FindCache(7600, 2, 1, 2))

        ' The tree shows the section, its group and the group's buttons, the PLU's choice ticked.
        Dim objTree As New CustomControl.TriStateTreeViewEx
        Call New cCondimentOptionsHeader().BuildTree(7600, 7601, objTree)
        Dim objGroup As Windows.Forms.TreeNode = objTree.Nodes(0).Nodes(0)
        Assert.Equal("Milk", objTree.Nodes(0).Text)
        Assert.Equal("g-7600", objGroup.Text)
        Assert.Equal(2, objGroup.Nodes.Count)
        Assert.False(objGroup.Nodes(0).Checked)
        Assert.True(objGroup.Nodes(1).Checked)
        objGroup.Nodes(0).Checked = True
        objGroup.Nodes(1).Checked = False
        Call New cPluOptions().SaveTree(objTree, 7602)
        Dim objOptions As New cPluOptions
        Assert.True(objOptions.Find("PluNo=7602", True))
        Assert.Equal(1L, objOptions.LongValue("ButtonNo"))
        objOptions.Close()

        Assert.True(objDetails.DeleteDet(7600))
        Assert.Null(objDetails.FindCache(7600))
    End Sub

    <Fact>
    Public Sub PresetItemsAreKeptPerTypeAndLine()
        Dim szPath As String = TestDatabase.AppPath
        Dim objHead As New cPresetItemsHead
        objHead.UpdateDet(71, cPresetItemsHead.eNumType.eSMSMessages, "Table ready", "5", "2.5")
        objHead.UpdateDet(72, cPresetItemsHead.eNumType.eSMSMessages, "Order late", "10", "")
        objHead.UpdateDet(71, cPresetItemsHead.eNumType.eSMSMessages, "Your table is ready", "6", "2.5")
        Dim objDetail As New cPresetItemsDetail
        objDetail.ReCache(cPresetItemsHead.eNumType.eSMSMessages)
        Dim objLine As cPresetItemsDetail.cPresetItemsDetailRec = objDetail.FindCache(cPresetItemsHead.eNumType.eSMSMessages, 71)
        Assert.Equal("Your table is ready", objLine.ItemText)
        Assert.Equal(6, objLine.ItemValueInt1)
        Assert.Equal(2.5, objLine.ItemValueDouble2)
        Assert.Equal(72, objDetail.FindCache(cPresetItemsHead.eNumType.eSMSMessages).GetCacheFromDescription("ORDER LATE").m_iLineNum)
        Assert.Equal(2, objDetail.GetCacheArray(cPresetItemsHead.eNumType.eSMSMessages).Count)
        Assert.Null(objDetail.FindCache(cPresetItemsHead.eNumType.eSMSMessages, 73))
    End Sub

    <Fact>
    Public Sub PromptGroupsAndCountdownGroupsAreFoundByNumber()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cPrompGroupsHead, "PromptGroupNo", 7700, "Description", "Size", "DialogPrompt", "Which size?", "Flags1", cRecordset.ConvertFlagToDecimal(False, True))
        InsertRow(New cPrompGroupsDetail, "PromptGroupNo", 7700, "LineNum", 1, "ButtonText", "Large", "ButtonType", cPrompGroupsDetail.ePromptType.eReplaceWithPlu, "ButtonOffset", 7701)
        Dim objHeads As New cPrompGroupsHead
        objHeads.Cache()
        Dim objGroup As cPrompGroupsHead.cPrompGroupsHeadRec = objHeads.FindCache(7700)
        Assert.Equal("Which size?", objGroup.m_szPrompt)
        Assert.True(objGroup.m_bOnlyIfLoyaltyCardUsed)
        Assert.False(objGroup.m_bNotForModifiedPlus)
        Assert.Equal("Prompt Group 7799", objHeads.GetDescription(7799))
        Dim objLines As New cPrompGroupsDetail
        Assert.True(objLines.Find("PromptGroupNo=7700", True))
        Dim objLine As New cPrompGroupsDetail.cPrompGroupsDetailRec
        objLine.initFromDatabase(objLines)
        objLines.Close()
        Assert.Equal(7701L, objLine.m_lOffset)
        Assert.Equal("Replace Plu", objLine.PromptTypeDesc)

        InsertRow(New cPluCountDownGroups, "Offset", 7710, "Description", "Desserts")
        InsertRow(New cPLUCountDownGroupsDet, "Offset", 7710, "PluNo", 7711)
        InsertRow(New cPLUCountDownGroupsDet, "Offset", 7710, "PluNo", 7712)
        InsertRow(New cPlu, "PluNo", 7711, "Description", "Trifle", "Flag2", 2)
        InsertRow(New cPlu, "PluNo", 7712, "Description", "Sundae")
        Call New cPluCountDownGroups().Cache()
        Dim objMembers As New cPLUCountDownGroupsDet
        objMembers.Cache()
        Assert.Equal("Desserts", New cPluCountDownGroups().FindCache(objMembers.FindCache(7712).m_lOffset).m_szDescription)
        ' Filtered by the PLU search flag, the stock list leaves out the PLU hidden from the search.
        Dim objView As New CustomControl.RoundedListview
        objMembers.InitListViewForStockCountDown(objView, 7710, True)
        Assert.Single(objView.Items)
        objMembers.RemoveAllCacheDets("7710")
        Assert.Null(objMembers.FindCache(7711))
        Assert.Null(objMembers.FindCache(7712))
    End Sub

    <Fact>
    Public Sub UpSellRulesSuggestTheShowItemsOfTheRulesASaleTriggers()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cSalesGroups, "SalesGroupNo", 78, "Description", "Sauces")
        InsertRow(New cPlu, "PluNo", 7801, "Description", "Chips", "SalesGroupNo", 78)
        InsertRow(New cPlu, "PluNo", 7802, "Description", "Ketchup", "SalesGroupNo", 78)
        InsertRow(New cPlu, "PluNo", 7803, "Description", "Drink", "SalesGroupNo", 79)
        InsertRow(New cUpSellRulesHead, "RuleNo", 7800, "Description", "With chips", "ChangeRule", False, "MaxItemsToShow", 4)
        InsertRow(New cUpSellRulesDet, "RuleNo", 7800, "RuleCat", cUpSellRulesDetRec.eRuleCat.eApplyiesTo, "RuleType", cUpSellRulesDetRec.eRuleType.ePLU, "RuleOffset", 7801)
        InsertRow(New cUpSellRulesDet, "RuleNo", 7800, "RuleCat", cUpSellRulesDetRec.eRuleCat.eShowItems, "RuleType", cUpSellRulesDetRec.eRuleType.eSalesGroup, "RuleOffset", 78)
        InsertRow(New cUpSellRulesDet, "RuleNo", 7800, "RuleCat", cUpSellRulesDetRec.eRuleCat.eShowItems, "RuleType", cUpSellRulesDetRec.eRuleType.ePLU, "RuleOffset", 7803)
        Call New cPlu().Cache()
        Call New cUpSellRulesHead().Cache()
        Call New cUpSellRulesDet().Cache()

        Dim objResult As GetUpSellListResult = cUpSellRulesDet.GetUpSellList(New cPlu().FindCache(7801), New cTransaction())
        Assert.Equal("With chips", objResult.m_szRuleDesc)
        Assert.Equal(4, objResult.m_iMaxToShow)
        ' The sold PLU itself is not suggested.
        Dim arrPlus As New List(Of Long)
        For Each objPlu As cPluRec In objResult.m_arrPlus
            arrPlus.Add(objPlu.m_lPluNo)
        Next
        arrPlus.Sort()
        Assert.Equal({7802L, 7803L}, arrPlus)
        Assert.Equal(0L, cUpSellRulesDet.GetUpSellList(New cPlu().FindCache(7803), New cTransaction()).m_lRulesFound)
    End Sub

End Class
