''' <summary>
''' J47 to J51: countdown stock, stock balance and wastage, stock taking, loyalty points, stamps and
''' membership, and receipt vouchers. Keys of this file: PLUs 6101-6299, scheme 6501, stamp card
''' 6601, membership scheme 6701, voucher 6801.
''' </summary>
Public Class StockLoyaltyTests

    Private Const PLU_TYPE As cPluStockRec.eNumCountDownType = cPluStockRec.eNumCountDownType.ePlu

    <Fact>
    Public Sub CountdownStockIsSetThenDeductedWithItsTimeStamp()
        Dim szPath As String = TestDatabase.AppPath
        Dim objStock As New cPluStock
        objStock.ClearStockLevels(6101, PLU_TYPE)

        Dim objRec As cPluStockRec = objStock.SetQty(PLU_TYPE, 6101, 10)
        Assert.True(objRec.m_bEnablePluCountdown)
        objRec = objStock.DeductQty(PLU_TYPE, 6101, 3, 5, 6, 2024, 12, 30, 15)
        Assert.Equal(7.0, objRec.m_dPluCountDownQty)
        Assert.Equal(New Date(2024, 6, 5, 12, 30, 15), objRec.LastUpdatedDate)
        Assert.Equal(7.0, objStock.GetStockRec(PLU_TYPE, 6101).m_dPluCountDownQty)
        Assert.Equal(7.0, objStock.FindCache(PLU_TYPE, 6101).m_dPluCountDownQty)
    End Sub

    <Fact>
    Public Sub CountdownDeductIfExistsFloorsAtZeroAndLeavesMissingRowsAlone()
        Dim szPath As String = TestDatabase.AppPath
        Dim objStock As New cPluStock
        objStock.ClearStockLevels(6102, PLU_TYPE)
        objStock.ClearStockLevels(6103, PLU_TYPE)

        Assert.NotNull(objStock.UpdateRec(PLU_TYPE, 6102, 1.5, True, True, 1, 1, 2024, 0, 0, 0))
        Assert.Equal(0.0, objStock.DeductQtyIfExists(PLU_TYPE, 6102, 1, 2, 1, 2024, 0, 0, 0).m_dPluCountDownQty)
        Assert.Null(objStock.DeductQtyIfExists(PLU_TYPE, 6103, 1, 2, 1, 2024, 0, 0, 0))
        Assert.Null(objStock.GetStockRec(PLU_TYPE, 6103))
    End Sub

    <Fact>
    Public Sub StockBalanceSumsProductionAdjustmentsWastageAndSales()
        Dim szPath As String = TestDatabase.AppPath
        Dim dtNow As New Date(2024, 6, 5, 10, 0, 0)
        cPluStockQtyBalance.cEngine.SaveChange(szPath, cPluStockQtyBalance.cEngine.ePLUItemType.eReset, dtNow, 6111, 0, 0, 0)
        Dim lHead As Long = InsertRow(New cPluStockQtyHead, "ProductionDateTime", dtNow, "BusinessDate", dtNow.Date)
        InsertRow(New cPluStockQtyDet, "HeaderId", lHead, "PluNo", 6111, "QuantityMade", 20)

        ' Two adjustments at the same moment share one row.
        cPluStockQtyBalance.cEngine.SaveChange(szPath, cPluStockQtyBalance.cEngine.ePLUItemType.eAdjustment, dtNow, 6111, 1, 4, 0)
        cPluStockQtyBalance.cEngine.SaveChange(szPath, cPluStockQtyBalance.cEngine.ePLUItemType.eAdjustment, dtNow, 6111, 1, 5, 0)
        cPluStockQtyBalance.cEngine.SaveChange(szPath, cPluStockQtyBalance.cEngine.ePLUItemType.eWastage, dtNow, 6111, 1, 7, 0)
        Assert.Equal(1L, New cPluStockQtyAdjustments().GetRecordCount("PluNo=6111"))

        Dim objBalance As cPluStockQtyBalance.cEngine.cBalanceRec = cPluStockQtyBalance.cEngine.MakeBalance(6111)
        Assert.False(objBalance.m_bError, objBalance.m_szError)
        Assert.Equal(20.0, objBalance.m_dOpeningBalance)
        Assert.Equal(2.0, objBalance.m_dAdjustments)
        Assert.Equal(1.0, objBalance.m_dWastage)
        Assert.Equal(21.0, objBalance.m_dBalance)

        objBalance = cPluStockQtyBalance.cEngine.SaveChange(szPath, cPluStockQtyBalance.cEngine.ePLUItemType.eSales, dtNow, 6111, 3, 0, 0)
        Assert.Equal(18.0, objBalance.m_dBalance)
        Assert.Equal(21.0, objBalance.m_dPrevBalanceQty)
        Assert.Equal(18.0, cPluStockQtyBalance.cEngine.MakeBalance(6111).m_dBalance)
        Assert.Equal(lHead, cPluStockQtyHead.GetProductionDate(6111).m_lLastProductionID)
        Assert.Equal(dtNow, cPluStockQtyHead.GetMostRecentAdjustmentDate(6111))

        cPluStockQtyBalance.cEngine.SaveChange(szPath, cPluStockQtyBalance.cEngine.ePLUItemType.eReset, dtNow, 6111, 0, 0, 0)
        Assert.Equal(0L, New cPluStockQtyBalance().GetRecordCount("PluNo=6111"))
        Assert.Equal(0L, New cPluStockQtyWasted().GetRecordCount("PluNo=6111"))
    End Sub

    <Fact>
    Public Sub WastageBookLinesConsolidateAndTravelAsTrackInfo()
        Dim szPath As String = TestDatabase.AppPath
        Dim lHead As Long = InsertRow(New cWastageBookHead, "Busdate", New Date(2024, 6, 5), "ClerkID", 6121, "ReasonCode", 2, "Comments", "Dropped", "ReasonDesc", "Breakage")
        Dim objLine As New cWastageBookDet.cWastageBookDetRec
        objLine.m_lHeaderID = lHead
        objLine.m_lPluNo = 6121
        objLine.m_iQuantity = 2
        objLine.m_dTotalValue = 3.0
        objLine.m_szDescription = "Cake"
        Assert.True(objLine.AddRecord(New cWastageBookDet, True))
        objLine.m_iQuantity = 1
        objLine.m_dTotalValue = 1.5
        Assert.True(objLine.AddRecord(New cWastageBookDet, True))

        Dim objHead As New cWastageBookHead
        Assert.True(objHead.Find("ID=" & lHead, True))
        Dim objRec As New cWastageBookHead.cWastageBookHeadRec
        objRec.InitFromDataBase(objHead)
        objHead.Close()
        Assert.Single(objRec.m_arrLines)
        Assert.Equal(3, objRec.m_arrLines(0).m_iQuantity)
        Assert.Equal(4.5, objRec.m_arrLines(0).m_dTotalValue)

        Dim objCopy As New cWastageBookHead.cWastageBookHeadRec
        objCopy.DecodeTrackInfoReply(objRec.TrackInfoReply())
        Assert.Equal(New Date(2024, 6, 5), objCopy.m_dtBusdate)
        Assert.Equal("Breakage", objCopy.m_szReasonDesc)
        Assert.Equal(objRec.TrackInfoReply(), objCopy.TrackInfoReply())
    End Sub

    <Fact>
    Public Sub StockTakingConvertsUnitsAndFillsCountSheetsAndOrders()
        Dim szPath As String = TestDatabase.AppPath
        Dim objUnits As New cStockTakingUnits
        If objUnits.FindCache("LTR6") Is Nothing Then
            InsertRow(New cStockTakingUnits, "UnitName", "LTR6", "UnitType", "V", "Factor", 1000)
            InsertRow(New cStockTakingUnits, "UnitName", "ML6", "UnitType", "V", "Factor", 1)
            InsertRow(New cStockTakingUnits, "UnitName", "KG6", "UnitType", "W", "Factor", 1000)
        End If
        Assert.Equal(6.0, objUnits.Convert(3, 1, "ltr6", 500, "ML6").m_dResult)
        Assert.Equal("Unit Types Not Compatible: LTR6 <> KG6", objUnits.Convert(3, 1, "LTR6", 1, "KG6").m_szError)
        Assert.True(objUnits.Convert(3, 1, "LTR6", 1, "NONE6").m_bError)
        Assert.Equal("2.5 x KG", objUnits.FormatUnit(2.5, "KG", "x"))
        Assert.Equal("ML6", objUnits.FormatUnit(1, "ML6"))

        Dim objProducts As New cStockTakingProducts
        If objProducts.FindCache("L6", 1, 6131, 1) Is Nothing Then
            InsertRow(New cStockTakingProducts, "Location", "L6", "Category", 1, "ProductNo", 6131, "LineNum", 1, "Description", "Cola 6",
                      "SKSize", 1, "SKUnit", "LTR6", "RUSize", 500, "RUUnit", "ML6", "ProdCost", 1.2, "Supplier", "S6", "InUse", True)
        End If
        Dim objProduct As cStockTakingProducts.cProductRec = objProducts.FindCache("l6", 1, 6131, 1)
        Assert.Equal("Cola 6", objProduct.m_szDescription)

        ' A count of 2 cases and 3 half-litre bottles is 3.5 litres.
        Dim objItem As New cStockTakingItemRec
        objItem.m_lProductNo = 6131
        objItem.m_szDescription = objProduct.m_szDescription
        objItem.SKSize = objProduct.m_dSKSize
        objItem.SKUnitName = objProduct.m_szSKUnit
        objItem.RUSize = objProduct.m_dRUSize
        objItem.RUUnitName = objProduct.m_szRUUnit
        objItem.SKCountQty = 2
        objItem.RUCountQty = 3
        Dim objView As New CustomControl.RoundedListview
        objProducts.InitRoundedListView(objView, New ArrayList({objItem}), 0, FunctionFlags.cStockTaking.eEntryMethod.eBoth, -1)
        Assert.Single(objView.Items)
        Assert.Equal("500 ML6", CStr(objView.Items(0).Item(5, 1)))
        Assert.Equal(3.5, CDbl(objView.Items(0).Item(7, 1)))

        Dim objOrders As New cStockTakingOrderDetail
        objOrders.Execute("Delete From StockTakingOrderDetail Where Location='L6'", True)
        Dim objHeaders As New cStockTakingOrderHeader
        objHeaders.Execute("Delete From StockTakingOrderHeader Where Location='L6'", True)
        Dim eType As cStockTakingOrderHeader.eNumOrderType = cStockTakingOrderHeader.eNumOrderType.eDelivery
        InsertRow(objHeaders, "Location", "L6", "OrderType", eType, "Supplier", "S6", "OrderNo", "D61", "OrderDate", New Date(2024, 6, 5), "Net", 14.4)
        InsertRow(objOrders, "Location", "L6", "OrderType", eType, "Supplier", "S6", "OrderNo", "D61", "ProdNum", 6131, "Category", 1,
                  "Price", 1.2, "Qty", 12, "DelUnit", "LTR6", "DelSize", 1, "VAT", 2.88, "LineNum", 1, "SupLineNum", 1)
        objOrders.InitRoundedListView(eType, "L6", "S6", "D61", objView)
        Assert.Single(objView.Items)
        Assert.Equal("Cola 6", CStr(objView.Items(0).Item(2, 1)))
        Assert.Equal("LTR6", CStr(objView.Items(0).Item(3, 1)))
        Assert.Equal(17.28, CDbl(objView.Items(0).Item(9, 1)), 6)
        objHeaders.InitRoundedListView(eType, "L6", "", objView)
        Assert.Equal("D61", CStr(objView.Items(0).ItemData))
        Assert.Equal("D", objHeaders.GetOrderType(eType))
    End Sub

    <Fact>
    Public Sub LoyaltyPointsAreCalculatedAndRedeemedOffline()
        Dim szPath As String = TestDatabase.AppPath
        Assert.Equal(9L, cLoyaltyScheme.CalcPoints(7.5, 2, 3, 0, False))
        Assert.Equal(11L, cLoyaltyScheme.CalcPoints(7.5, 2, 3, 0, True))
        Assert.Equal(-9L, cLoyaltyScheme.CalcPoints(-7.5, 2, 3, 5, False))
        Assert.Equal(5L, cLoyaltyScheme.CalcPoints(7.5, 2, 3, 5, False))

        Dim objScheme As New cLoyaltyScheme
        If Not objScheme.FindScheme(6501) Then
            InsertRow(New cLoyaltyScheme, "SchemeNo", 6501, "Description", "Points 6", "RedValue", 0.5,
                      "LoyaltySchemeType", cTransactionItems.cLoyaltyInfo.eNumSchemeType.ePoints)
        End If
        objScheme.Close()
        Dim objCard As New cTransactionItems.cLoyaltyInfo
        objCard.CardNo = "CARD6501"
        objCard.m_lSchemeNo = 6501
        ' A daily allowance window from 22:00 to 06:00 runs past midnight, so 23:00 is inside it.
        objCard.PeriodAllowanceFromTime = 2200
        objCard.PeriodAllowanceToTime = 600
        objCard.CustomerAddedTime = New Date(2024, 6, 5, 23, 0, 0)
        Dim dtBus As New Date(2024, 6, 5)

        Dim objResult As cLoyaltyScheme.RedeemStruct = objScheme.UsePointsLocal(szPath, "£", objCard, 5.25, dtBus, 10, 61, 6, 1, False, False)
        Assert.False(objResult.bError, objResult.szError)
        Assert.Equal(11L, objResult.lPointsUsed)
        Assert.Equal(5.5, objResult.dCashUsed)
        Dim arrFiles() As String = IO.Directory.GetFiles(szPath & "LoyaltyDataToSend", "20240605061001-*.USE")
        Assert.Single(arrFiles)
        Assert.StartsWith("USE" & ChrW(31) & "CARD6501" & ChrW(31) & "5.5" & ChrW(31) & "11" & ChrW(31) & "5" & ChrW(31) & "6" & ChrW(31) & "2024", IO.File.ReadAllText(arrFiles(0)))
        Assert.EndsWith("23" & ChrW(31) & "0" & ChrW(31) & "False" & ChrW(31), IO.File.ReadAllText(arrFiles(0)).TrimEnd())

        Assert.True(objScheme.UsePointsLocal(szPath, "£", objCard, 12, dtBus, 10, 61, 6, 1, False, False).bError)
        objCard.m_lSchemeNo = 6599
        Assert.Equal("Local Scheme 6599 Not Found", objScheme.UsePointsLocal(szPath, "£", objCard, 1, dtBus, 10, 61, 6, 1, False, False).szError)
    End Sub

    <Fact>
    Public Sub StampsAreCountedFromQualifyingItemsAndFillCardsWithRewards()
        Dim szPath As String = TestDatabase.AppPath
        Dim objHeaders As New cLoyaltyStampCardHeader
        If objHeaders.FindCache(6601) Is Nothing Then
            InsertRow(New cLoyaltyStampCardHeader, "Offset", 6601, "Description", "Coffee 6", "TotalStamps", 5, "MinSpend", 2,
                      "RewardVaildDays", 30, "QualifyMethod", cLoyaltyStampCardHeaderRec.eNumQualifyMehod.ePerItem)
            InsertRow(New cLoyaltyStampCardQualifyItems, "Offset", 6601, "ItemType", cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePLU, "ItemOffset", 6201)
            InsertRow(New cLoyaltyStampCardRewards, "Offset", 6601, "StampPos", 5, "Adjustment", 6602)
            objHeaders.Cache()
            Dim objQualify As New cLoyaltyStampCardQualifyItems
            objQualify.Cache()
            Dim objRewards As New cLoyaltyStampCardRewards
            objRewards.Cache()
        End If
        objHeaders.ClearCache()
        Dim objCard As cLoyaltyStampCardHeaderRec = objHeaders.FindCache(6601)

        Dim objTrans As New cTransaction
        AddSaleLine(objTrans, 6201, 2, 5.0)
        AddSaleLine(objTrans, 6202, 1, 1.0)
        Dim dtBus As New Date(2024, 6, 5)
        Dim objResult As cLoyaltyStampCardHeaderRec.cCalcStampsResult = objCard.CalcStamps(dtBus, objTrans, 0, 4)
        Assert.False(objResult.m_bError, objResult.m_szError)
        Assert.Equal(2, objResult.m_iStampsGained)
        Assert.Equal(6D, objResult.m_dSubTotal)
        ' Four stamps held and two gained: the fifth fills the card, the sixth starts the next.
        Assert.Equal(1, objResult.m_iCardsFilled)
        Assert.Equal(1, objResult.m_iCurrentStampPos)
        Assert.Single(objResult.m_arrRewards)
        Assert.Equal(6602L, objResult.m_arrRewards(0).m_objReward.m_lAdjustmentNo)
        Assert.Equal(dtBus.AddDays(30), objResult.m_arrRewards(0).m_dtExpire)

        Dim objSmall As New cTransaction
        AddSaleLine(objSmall, 6201, 1, 1.5)
        Assert.Equal("SubTotal Need To Be > 2", objCard.CalcStamps(dtBus, objSmall, 0, 0).m_szError)
    End Sub

    <Fact>
    Public Sub MembershipSchemesAreFoundByOffsetAndSchemeCode()
        Dim szPath As String = TestDatabase.AppPath
        Dim objSchemes As New cMembershipSchemes
        If objSchemes.FindCache(6701) Is Nothing Then
            InsertRow(New cMembershipSchemesAdjustments, "Offset", 6701, "LineNum", 2, "AdjustMentNo", 6712)
            InsertRow(New cMembershipSchemesAdjustments, "Offset", 6701, "LineNum", 1, "AdjustMentNo", 6711)
            InsertRow(New cMembershipSchemes, "Offset", 6701, "Description", "Gold 6", "SchemeCode", "GOLD6")
        End If
        Dim objRec As cMembershipSchemes.cMembershipSchemesRec = objSchemes.FindCache(6701)
        Assert.Equal("Gold 6", objRec.m_szDescription)
        Assert.Equal(2, objRec.m_arrDetRecs.Count)
        Dim arrFound As ArrayList = objSchemes.FindBySchemeCode("gold6")
        Assert.Single(arrFound)
        Assert.Same(objRec, arrFound(0))
    End Sub

    <Fact>
    Public Sub ReceiptVoucherIssueMakesACodeAndCountsPrints()
        Dim szPath As String = TestDatabase.AppPath
        Dim objVouchers As New cReceiptVoucherHead
        objVouchers.Execute("Delete From ReceiptVoucherHead Where VoucherNo=6801", True)
        objVouchers.Execute("Delete From VRefCodes Where VoucherNo=6801", True)
        objVouchers.Execute("Delete From VoucherPrintCount Where VoucherNo=6801", True)
        InsertRow(New cReceiptVoucherHead, "VoucherNo", 6801, "Description", "Ten off 6", "Enabled", True, "LinkedAdjustment", 6811,
                  "ExpireType", cReceiptVoucherHeadRec.eExpireType.eDaysAfterIssue, "ExpireDays", 10, "TimesAllowed", 5,
                  "IssueType", cReceiptVoucherHeadRec.eVoucherIssueType.eAutoIssue, "VoucherMethod", cReceiptVoucherHeadRec.eVoucherMethod.eAllCustomers,
                  "VoucherType", cReceiptVoucherHeadRec.eVoucherType.eAdjustment, "OffsetValue", 10)
        InsertRow(New cVRefCodes, "Location", "L6", "Till", 61, "VRef", 57, "VoucherNo", 6801, "NextNo", 7, "UsedCount", 1, "IssuedCount", 0)

        Dim objResult As cOnIssueVoucherResult = objVouchers.OnIssueVoucher("ABC1020", 61, 6801, "L6", 0, 5, 6, 2024, 10, 0, 1)
        Assert.False(objResult.m_bError, objResult.m_szError)
        Assert.True(objResult.m_bGenerated)
        Assert.Equal("9291257008", objResult.m_szVoucherCode)
        Assert.Equal(6811L, objResult.m_lOffset)
        Assert.Equal(4L, objResult.m_lRemain)
        Assert.Equal(New Date(2024, 6, 15), New Date(objResult.m_iExpireYear, objResult.m_iExpireMonth, objResult.m_iExpireDay))
        Assert.Equal("9291257009", objVouchers.OnIssueVoucher("ABC1020", 61, 6801, "L6", 0, 5, 6, 2024, 10, 0, 1).m_szVoucherCode)
        Assert.Equal("No VREF From RenvaDex", objVouchers.OnIssueVoucher("ABC1020", 62, 6801, "L6", 0, 5, 6, 2024, 10, 0, 1).m_szError)
        ' No limit on redemptions: the voucher is still issued.
        Assert.True(objVouchers.Execute("Update ReceiptVoucherHead Set TimesAllowed=0 Where VoucherNo=6801", True))
        Assert.Equal("9291257010", objVouchers.OnIssueVoucher("ABC1020", 61, 6801, "L6", 0, 5, 6, 2024, 10, 0, 1).m_szVoucherCode)

        Assert.Equal(0L, cVoucherPrintCount.NextCount(6801, 0))
        Assert.Equal(1L, cVoucherPrintCount.NextCount(6801, 1))
        Assert.Equal(3L, cVoucherPrintCount.NextCount(6801, 2))
        Assert.Equal(3L, cVoucherPrintCount.NextCount(6801, 0))
    End Sub

    ''' <summary>
    ''' A PLU line as the sale keeps it: added to the open bill's items.
    ''' </summary>
    Private Shared Sub AddSaleLine(ByVal objTrans As cTransaction, ByVal lPlu As Long, ByVal iQty As Integer, ByVal dValue As Double)
        Dim objItem As New cTransItem
        objItem.LineType = cTransItem.eLineTypes.ePLU
        objItem.Offset = lPlu
        objItem.Quantity = iQty
        objItem.TotalValue = dValue
        objItem.AddToSubTotal = True
        objTrans.Transaction.Items.AddItem(objItem.Key, objItem)
    End Sub

End Class
