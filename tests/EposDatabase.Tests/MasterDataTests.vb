''' <summary>
''' Issue 6, J16 and J18: the data classes written for the build (adjustment groups, barcodes, card
''' ranges, printer text), a PLU with its prices and parts, and tax. Keys 7000-7999.
''' </summary>
Public Class MasterDataTests

    <Fact>
    Public Sub AdjustmentGroupHoldsItemsByItsDetailLines()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cSalesGroups, "SalesGroupNo", 71, "Description", "Wine", "MajorGroupNo", 72)
        InsertRow(New cAdjustMentGroups, "AdjustMentNo", 7100, "Description", "Wine deal", "ModifierNo", 2)
        InsertRow(New cAdjustMentGroupsDetail, "AdjustMentNo", 7100, "LineNum", 1, "LinkType", cAdjustMentGroupsDetailRec.enumLinkType.eLinkSalesGrp, "LinkOffset", 71, "IsExclusion", False, "ModifierNo", 0)
        InsertRow(New cAdjustMentGroupsDetail, "AdjustMentNo", 7100, "LineNum", 2, "LinkType", cAdjustMentGroupsDetailRec.enumLinkType.eLinkPLU, "LinkOffset", 7102, "IsExclusion", True, "ModifierNo", 0)

        Dim objPlu As New cPluRec
        objPlu.m_lPluNo = 7101
        objPlu.m_iSalesGroup = 71
        Dim szDesc As String = Nothing
        Dim objDet As New cAdjustMentGroupsDetail
        Assert.True(objDet.BelongsToBasket(7100, objPlu, 0, szDesc, False, szPath))
        Assert.Equal("Wine deal", szDesc)
        ' The group takes only its own modifier.
        Assert.False(objDet.BelongsToBasket(7100, objPlu, 3, szDesc, False, szPath))
        objPlu.m_lPluNo = 7102
        Assert.False(objDet.BelongsToBasket(7100, objPlu, 0, szDesc, False, szPath))
        Assert.True(New cAdjustMentGroups().FindCache(7100).BelongsToBasket(7101, 71, 72, 2, False, 1).m_bOK)

        Assert.True(objDet.DeleteLine(7100, cAdjustMentGroupsDetailRec.enumLinkType.eLinkPLU, 7102))
        Assert.True(objDet.BelongsToBasket(7100, objPlu, 0, szDesc, False, szPath))
        ' A fresh load from the table (the compact engine reads the columns by position) agrees.
        objDet.Cache()
        Assert.True(objDet.BelongsToBasket(7100, objPlu, 0, szDesc, False, szPath))
        Assert.Null(objDet.FindCache(7199))
    End Sub

    <Fact>
    Public Sub BarcodesAreFoundByCodeAndPrefixAndPricedFromTheCode()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cBarcodes, "PluNo", 7201, "Barcode", "7201000000011")
        InsertRow(New cBarcodes, "PluNo", 7201, "Barcode", "7201000000028")
        Dim objBarcodes As New cBarcodes
        Assert.Equal(7201L, objBarcodes.FindCache("7201000000011").m_lPluNo)
        Assert.Equal(2, objBarcodes.FindBarCodes("720100000").Count)
        Assert.Null(objBarcodes.FindCache("7201000000099"))

        ' Deleting a barcode deletes only its own row; the PLU's other barcode stays and is listed.
        objBarcodes.DeleteBarCode(objBarcodes.FindCache("7201000000011"))
        Assert.Null(objBarcodes.FindCache("7201000000011"))
        Assert.True(objBarcodes.Find("PluNo=7201", True))
        Assert.Equal("7201000000028", objBarcodes.StringValue("Barcode"))
        objBarcodes.Close()
        Dim objList As New CustomControl.ListBoxEx
        objBarcodes.InitListView(7201, objList)
        Assert.Single(objList.Items)

        ' The check digit is dropped before the price digits are read from position 8.
        Dim objPrice As cBarcodes.cPriceFromBarCodeResult = cBarcodes.PriceFromBarCode(szPath, 8, "2012340012504", 7201, cOptionsRec.eEmbeddedBarCodeType.ePrice)
        Assert.Equal(12.5D, objPrice.m_dPrice)
        Assert.Equal(1.25D, cBarcodes.PriceFromBarCode(szPath, 8, "2012340012504", 7201, cOptionsRec.eEmbeddedBarCodeType.eWeight).m_dPrice)
        Assert.Equal(0D, cBarcodes.PriceFromBarCode(szPath, 0, "2012340012504", 7201, cOptionsRec.eEmbeddedBarCodeType.ePrice).m_dPrice)
    End Sub

    <Fact>
    Public Sub LoyaltyCardRangeFindsTheSchemeOfACard()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cLoyaltyScheme, "SchemeNo", 7301, "Description", "Gold")
        InsertRow(New cLoyaltySchemeCardRange, "SchemeNo", 7301, "CardFrom", 73000000, "CardTo", 73009999)
        InsertRow(New cLoyaltySchemeCardRange, "SchemeNo", 7399, "CardFrom", 73010000, "CardTo", 73019999)
        Dim objRanges As New cLoyaltySchemeCardRange
        Dim objRange As cLoyaltySchemeCardRangeRec = objRanges.GetSchemeFromCard("73009999")
        Assert.Equal(7301L, objRange.m_lSchemeNo)
        Assert.True(objRange.InRange(73000000))
        Assert.False(objRange.InRange(73010000))
        ' Scheme 7399 does not exist, so its range finds nothing and the clean-up drops it.
        Assert.Null(objRanges.GetSchemeFromCard("73010000"))
        Assert.Null(objRanges.GetSchemeFromCard("card"))
        Dim objList As New CustomControl.ListBoxEx
        objRanges.InitListView(7301, objList)
        Assert.Single(objList.Items)
        objRanges.CleanUpRecords(szPath)
        Assert.False(objRanges.Find("SchemeNo=7399", True))
        objRanges.Close()
    End Sub

    <Fact>
    Public Sub PrinterTextLinesAreSavedPerTypeAndLine()
        Dim szPath As String = TestDatabase.AppPath
        Dim objHead As New cPrinterTextHead
        objHead.UpdateDet(1, "Thank you", cPrinterTextHead.eNumTextType.eEFTBillFooter, True, False, True, cOptionsRec.ePrintAlign.eCenter, False)
        objHead.UpdateDet(1, "Thanks", cPrinterTextHead.eNumTextType.eEFTBillFooter, False, True, False, cOptionsRec.ePrintAlign.eRight, False)
        objHead.UpdateDet(2, "", cPrinterTextHead.eNumTextType.eEFTBillFooter, False, False, False, cOptionsRec.ePrintAlign.eLeft, True)
        objHead.UpdateDet(3, Nothing, cPrinterTextHead.eNumTextType.eEFTBillFooter, False, False, False, cOptionsRec.ePrintAlign.eLeft, False)

        Dim objDet As New cPrinterTextDetail
        Assert.True(objDet.Open("Select * From PrinterTextDetail Where TextType=" & CInt(cPrinterTextHead.eNumTextType.eEFTBillFooter) & " Order By LineNum", True))
        Dim objLine As New cPrinterTextDetail.cPrinterTextDetailRec
        objLine.InitFromDatabase(objDet)
        Assert.Equal("Thanks", objLine.m_szText)
        Assert.Equal(cOptionsRec.ePrintAlign.eRight, objLine.m_eJustification)
        Assert.True(objLine.m_bDBLWidth)
        Assert.False(objLine.m_bDBLHeight)
        objDet.MoveNext()
        objLine.InitFromDatabase(objDet)
        Assert.Equal(3, objLine.m_iLineNum)
        Assert.Equal("", objLine.m_szText)
        objDet.MoveNext()
        Assert.True(objDet.EOF)
        objDet.Close()
    End Sub

    <Fact>
    Public Sub PluIsSavedWithItsPricesAndLoadedAgain()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cPlu, "PluNo", 7401, "Description", "Latte", "SalesGroupNo", 71, "Flag1", cRecordset.ConvertFlagToDecimal(True, False, True),
               "TaxCode", 2, "AltKPDescription", "LAT", "MinOpenValue", 1.5, "IsMealDeal", True, "ShelfLife", 3)
        ' A fresh load: the compact engine reads the PLU columns by position.
        Dim objPlus As New cPlu
        objPlus.Cache()
        Dim objPlu As cPluRec = objPlus.FindCache(7401)
        Assert.Equal("Latte", objPlu.Description)
        Assert.Equal(71, objPlu.m_iSalesGroup)
        Assert.Equal(2, objPlu.TaxCode)
        Assert.Equal(1.5, objPlu.MinOpenValue)
        Assert.True(objPlu.IsMealDeal)
        Assert.Equal(3, objPlu.ShelfLife)
        Assert.Equal("LAT", objPlu.KPDescription)

        Dim objPrice As cPluPricesRec = New cPluPrices().FindCache(7401, 1, True)
        objPrice(1) = 2.75
        objPrice.CondimentPrice(2) = 0.5
        Assert.True(objPrice.Changed)
        Assert.False(objPrice.WriteChanges(True).m_bError)
        Call New cPluPrices().ClearCache()
        objPrice = New cPluPrices().FindCache(7401, 1, False)
        Assert.Equal(2.75, objPrice(1))
        Assert.Equal(0.5, objPrice.CondimentPrice(2))
        Assert.False(objPrice.Changed)
        Assert.Null(New cPluPrices().FindCache(7401, 2, False))

        ' A price level whose prices are all zero is dropped by the clean-up.
        objPrice(1) = 0
        objPrice.CondimentPrice(2) = 0
        Assert.False(objPrice.WriteChanges(True).m_bError)
        Dim objPrices As New cPluPrices
        objPrices.CleanUpRecords(szPath)
        objPrices.ClearCache()
        Assert.Null(objPrices.FindCache(7401, 1, False))
    End Sub

    <Fact>
    Public Sub PluOptionsInfoAndVariantsAreFoundByPlu()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cPluOptions, "PluNo", 7402, "GroupGUID", "g-7402", "ButtonNo", 4)
        InsertRow(New cPluOptions, "PluNo", 7402, "GroupGUID", "g-7402b", "ButtonNo", 6)
        InsertRow(New cPluInfo, "PluNo", 7402, "PluNotes", "Contains nuts", "PluImage", "latte.png")
        InsertRow(New cPLUVariants, "PluNo", 7402, "VariantPlu", 7401)
        InsertRow(New cPLUVariants, "PluNo", 7402, "VariantPlu", 7403)
        Dim objOptions As New cPluOptions
        objOptions.Cache()
        Assert.Equal("g-7402", objOptions.FindCache(7402, "g-7402").m_szGroupGUID)
        Assert.Equal(4L, objOptions.FindCache(7402, "g-7402").m_lButtonNo)
        Assert.Equal(6L, objOptions.FindCache(7402, "g-7402b").m_lButtonNo)
        Dim objInfo As New cPluInfo
        objInfo.Cache()
        Assert.Equal("Contains nuts", objInfo.FindCache(7402).m_szPluNotes)
        Assert.Null(objInfo.FindCache(7403))

        Dim objVariants As New cPLUVariants
        objVariants.Cache()
        Assert.Equal(New ArrayList({7401L, 7403L}), objVariants.GetPLUVariants(7402).GetPLUS())
        objVariants.RemoveCacheRec("7402:7403")
        Assert.Equal(New ArrayList({7401L}), objVariants.GetPLUVariants(7402).GetPLUS())
        Dim objVariant As New cPLUVariants.cPLUVariantsRec
        objVariant.m_lVariantPlu = 7499
        Assert.Equal("Unknown Plu 7499", objVariant.GetDescription())
    End Sub

    <Fact>
    Public Sub TaxIsTakenOutOrAddedAndRoundedByTheRateRule()
        Dim szPath As String = TestDatabase.AppPath
        Dim objLine As New cTaxGroupsDetail.cTaxGroupsDetailRec
        Assert.Equal(20.0, objLine.CalcVat(120, 20, False), 9)
        Assert.Equal(20.0, objLine.CalcVat(100, 20, True), 9)
        Assert.Equal(0.0, objLine.CalcVat(100, 0, True))
        Assert.Equal(2.35, cTaxGroupsDetail.cTaxGroupsDetailRec.Round54(2.345))
        Assert.Equal(1.23, cTaxGroupsDetail.cTaxGroupsDetailRec.Round54(1.2349))
        Assert.Equal(-2.35, cTaxGroupsDetail.cTaxGroupsDetailRec.Round54(-2.345))
        ' A till whose culture writes a decimal comma rounds the same way.
        Dim objCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(2.35, cTaxGroupsDetail.cTaxGroupsDetailRec.Round54(2.345))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = objCulture
        End Try
        Assert.Equal(1.24, cTaxGroupsDetail.cTaxGroupsDetailRec.RoundTaxValue(1.231, cTaxRatesRec.eRoundMethod.eRoundedUp))
        Assert.Equal(1.23, cTaxGroupsDetail.cTaxGroupsDetailRec.RoundTaxValue(1.239, cTaxRatesRec.eRoundMethod.eDiscarded))

        InsertRow(New cTaxRates, "TaxNo", 7901, "Description", "Hot food", "TaxRate", 17.25, "RoundMethod", cTaxRatesRec.eRoundMethod.e54Method, "ShiftTaxRate1", 5)
        objLine.m_lTaxNo = 7901
        Dim objTax As cTaxGroupsDetail.cTaxGroupsDetailRec.cCalcTaxResult = objLine.CalcTax(10, True, 0)
        Assert.Equal(17.25, objTax.m_dTaxRateUsed)
        Assert.Equal(1.47, objTax.m_dResult)
        Assert.Equal(1.471215, objLine.CalcTax(10, False, 0).m_dResult)
        Assert.Equal(0.48, objLine.CalcTax(10, True, 1).m_dResult)
        objLine.m_lTaxNo = 7999
        Assert.Equal(0.0, objLine.CalcTax(10, True, 0).m_dResult)

        ' A rate change moves every tax on the old rate.
        Dim objRates As New cTaxRates
        Assert.True(objRates.UpdateVat(17.25, 18.25))
        Assert.Equal(18.25, objRates.FindCache(7901).TaxRate)
    End Sub

    <Fact>
    Public Sub TaxGroupAddsEachTierOnTheBaseAndTheTaxOfEarlierTiers()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cTaxRates, "TaxNo", 7902, "Description", "Service", "TaxRate", 10)
        InsertRow(New cTaxRates, "TaxNo", 7903, "Description", "City", "TaxRate", 5)
        InsertRow(New cTaxGroupsDetail, "TaxGroupNo", 79, "TaxOrder", 1, "LineNum", 1, "TaxNo", 7902, "AddOn", True)
        InsertRow(New cTaxGroupsDetail, "TaxGroupNo", 79, "TaxOrder", 2, "LineNum", 1, "TaxNo", 7903, "AddOn", True)
        InsertRow(New cTaxGroupsHeader, "TaxGroupNo", 79, "Description", "Room service")
        Dim objGroup As cTaxGroupsHeader.cTaxGroupsHeaderRec = New cTaxGroupsHeader().FindCache(79)
        Dim colTaxes As cCollection = objGroup.CalcTax(100, False, 0)
        Assert.Equal(10D, CType(colTaxes.Item("7902"), cTaxRatesRec).m_dTotalAddOnTax)
        Assert.Equal(5.5D, CType(colTaxes.Item("7903"), cTaxRatesRec).m_dTotalAddOnTax)
        Assert.Equal(110D, CType(colTaxes.Item("7903"), cTaxRatesRec).m_dAddOnTaxableSubtotal)
    End Sub

End Class
