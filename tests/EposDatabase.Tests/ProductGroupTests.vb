''' <summary>
''' J17: what the product reference tables do beyond plain save and load. Keys 7500-7899.
''' </summary>
Public Class ProductGroupTests

    <Fact>
    Public Sub PluPrinterFlagsFollowItsSalesMajorAndPrimaryGroups()
        Dim szPath As String = TestDatabase.AppPath
        AddRow(New cPrimaryGroups, "PrimaryGroupNo", 75, "Description", "Drinks", "PrinterFlags", 4)
        AddRow(New cMajorGroups, "MajorGroupNo", 76, "Description", "Hot drinks", "PrimaryGroupNo", 75, "PrinterFlags", 2)
        AddRow(New cSalesGroups, "SalesGroupNo", 77, "Description", "Coffee", "MajorGroupNo", 76, "PrinterFlags", 1)
        Call New cPrimaryGroups().Cache()
        Call New cMajorGroups().Cache()
        Call New cSalesGroups().Cache()
        AddRow(New cPlu, "PluNo", 7501, "Description", "Mocha", "SalesGroupNo", 77, "PrinterFlags", 8,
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
        AddRow(New cDietaryRequirements, "Offset", 7511, "Description", "Milk free", "InUse", True)
        AddRow(New cDietaryRequirements, "Offset", 7512, "Description", "Nut free", "InUse", True)
        AddRow(New cPLUAllergens, "PLU", 7510, "Offset", 7511, "ContainsAllergens", "Yes", "IsAllergenPresent", "May contain")
        AddRow(New cPLUAllergens, "PLU", 7510, "Offset", 7513, "ContainsAllergens", "No", "IsAllergenPresent", "Yes")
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

End Class
