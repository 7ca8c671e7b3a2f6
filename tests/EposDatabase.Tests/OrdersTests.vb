''' <summary>
''' J52 and J53: web orders, kiosk orders decoded from the kiosk's JSON, kiosk vouchers, in-store
''' orders and Steltronic orders. Keys of this file: customer 6901, orders 69xx, PLUs 6201-6203.
''' </summary>
Public Class OrdersTests

    Private Const KIOSK_ORDER As String =
        "{""DOTOrder"":{""Header"":{""version"":""2""},""Order"":{""Location"":1,""Status"":0,""Kiosk"":""K6"",""tableno"":12," &
        """RefInt"":""R6901"",""OrderID"":""6901"",""FunctionNumber"":3,""Day"":""240605"",""OrderTime"":""240605103754""," &
        """DisplayOrderID"":""A61"",""IsNewOrder"":true,""IsTenderOrder"":false,""IsExistingOrder"":false,""OrderAmount"":450," &
        """items"":[{""Qty"":1,""ID"":1026201,""UnitPrice"":250,""Price"":250," &
        """items"":[{""Qty"":1,""ID"":6202,""UnitPrice"":50,""Price"":50}],""Remarks"":[{""Qty"":1,""Message"":""NO ICE""}]}," &
        "{""Qty"":2,""ID"":6203,""UnitPrice"":100,""Price"":200,""PromoRef"":""P1""}]," &
        """Discounts"":{""Total"":50,""DiscountItem"":[{""DiscountID"":7,""Amount"":50}]}," &
        """Tender"":{""total"":450,""paid"":450,""TenderItems"":[{""MediaID"":3,""Amount"":450,""Reference"":""T1""}]}}}}"

    <Fact>
    Public Sub WebOrderIsReadWithItsRowsAndItsStatusUpdated()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cWebOrdersHead, "Customer", 6901, "OrderNo", 6911, "Name", "Ann", "TotalGross", 7.5, "OrderType", 2, "OrderStatus", 1)
        InsertRow(New cWebOrdersDetail, "Customer", 6901, "OrderNo", 6911, "PLU", 6202, "Description", "Cake", "Qty", 1, "Gross", 2.5, "LineNum", 2)
        InsertRow(New cWebOrdersDetail, "Customer", 6901, "OrderNo", 6911, "PLU", 6201, "Description", "Tea", "Qty", 2, "Gross", 5, "LineNum", 1)
        InsertRow(New cWebOrdersAdjustments, "Customer", 6901, "OrderNo", 6911, "AdjustmentNo", 4, "Description", "Promo", "TotalValue", -1)
        InsertRow(New cWebOrdersPayments, "Customer", 6901, "OrderNo", 6911, "MediaNo", 3, "CardNo", "****1234", "Takings", 6.5)
        InsertRow(New cWebOrdersReceiptText, "Customer", 6901, "OrderNo", 6911, "LineNum", 1, "ReceiptText", "Thank you")

        Dim objOrders As New cWebOrdersHead
        Dim objOrder As cWebOrdersHead.cWebOrderHeadRec = objOrders.GetOrder(6901, 6911)
        Assert.Equal("Ann", objOrder.m_szName)
        Assert.Equal("Collected", objOrder.StatusString1)
        Assert.Equal({6201L, 6202L}, objOrder.m_arrDetails.Select(Function(o) o.m_lPLU))
        Assert.Equal(-1.0, objOrder.m_arrAdjustments.Single().m_dTotalValue)
        Assert.Equal("****1234", objOrder.m_arrPayments.Single().m_szCardNo)
        Assert.Equal("Thank you", objOrder.m_arrReceiptText.Single().m_szReceiptText)
        Assert.Null(objOrder.m_arrKPText)

        Assert.True(objOrders.UpdateOrderStatus(6901, 6911, 4))
        Assert.True(objOrders.UpdateAcceptStatus(6901, 6911, cWebOrdersHead.eNumAcceptStatus.eAccepted))
        Assert.True(objOrders.NeedStockDeduction(6901, 6911))
        Assert.False(objOrders.NeedStockDeduction(6901, 6911))
        objOrder = objOrders.GetOrder(6901, 6911)
        Assert.Equal(4, objOrder.m_eOrderStatus)
        Assert.Equal(cWebOrdersHead.eNumAcceptStatus.eAccepted, objOrder.m_eAcceptStatus)
        Assert.True(objOrder.m_bStockDeducted)
        Assert.False(objOrders.UpdateOrderStatus(6901, 6999, 4))
        Assert.Null(objOrders.GetOrder(6901, 6999))
    End Sub

    <Fact>
    Public Sub KioskOrderJsonDecodesIntoTheOrderRecord()
        Dim szPath As String = TestDatabase.AppPath
        Dim objOrder As New cKioskOrders.cKioskOrdersRec
        objOrder.DecodeJson(szPath, KIOSK_ORDER)

        Assert.Equal("K6", objOrder.KioskID)
        Assert.Equal("R6901", objOrder.KioskOrderRef)
        Assert.Equal(cKioskOrders.cKioskOrdersRec.eKioskLocation.eTakeOut, objOrder.KioskLocation)
        Assert.Equal(12, objOrder.TableNo)
        Assert.Equal(cKioskOrders.cKioskOrdersRec.eFunctionIds.CompleteOrder, objOrder.m_eFunctionNumber)
        Assert.Equal(New Date(2024, 6, 5, 10, 37, 54), objOrder.m_dtOrderTime)
        Assert.True(objOrder.m_bIsNewOrder)
        Assert.Equal(2, objOrder.m_arrItems.Length)
        Dim objItem As cKioskOrders.cKioskOrdersRec.cKioskOrderItem = objOrder.m_arrItems(0)
        Assert.Equal(6201L, objItem.PosPLU)
        Assert.Equal(2L, objItem.PosModifier)
        Assert.Equal(2.5, objItem.m_dPrice)
        Assert.Equal(6202L, objItem.m_arrItems.Single().m_lID)
        Assert.Equal("NO ICE", objItem.m_arrRemarks.Single().m_szMessage)
        Assert.Equal("P1", objOrder.m_arrItems(1).m_szPromoRef)
        Assert.Equal(-0.5, objOrder.m_arrDiscounts.Single().m_dAmount)
        Assert.Equal(50L, objOrder.DiscountTotal)
        Assert.Equal(450L, objOrder.TenderTotal)
        Assert.Equal("T1", objOrder.m_arrTenderItems.Single().m_szRef)
        ' Items 5.00 less the 0.50 discount are paid by the 4.50 tender.
        Assert.True(objOrder.OrderPayMatch())
        Assert.Equal(-0.5, cKioskOrders.GetApplyItems("P1", objOrder, -0.5).Single().m_dItemDisc)
    End Sub

    <Fact>
    Public Sub KioskOrderIsValidatedStoredAndMovedThroughItsStatuses()
        Dim szPath As String = TestDatabase.AppPath
        EnsurePlu(6201)
        EnsurePlu(6203)
        Dim objOrder As New cKioskOrders.cKioskOrdersRec
        objOrder.DecodeJson(szPath, KIOSK_ORDER.Replace("R6901", "R6902"))
        Dim bError As Boolean = False
        Dim szError As String = String.Empty
        objOrder.Validate(bError, szError)
        Assert.False(bError, szError)
        Dim objBad As New cKioskOrders.cKioskOrdersRec
        objBad.DecodeJson(szPath, KIOSK_ORDER.Replace("6203", "6299"))
        objBad.Validate(bError, szError)
        Assert.Equal("PLU 6299 Does Not Exist", szError)

        Dim objTable As New cKioskOrders
        Assert.True(objTable.Open("Select * From KioskOrders Where ID=-1", False))
        objTable.AddNew()
        Assert.True(objOrder.UpdateRecordSet(objTable))
        objTable.Close()

        objOrder.m_eStatusCode = cKioskOrders.cKioskOrdersRec.eStatusCode.eOrderPaid
        Assert.False(cKioskOrders.SetOrderStatus(szPath, objOrder).m_bError)
        objOrder.BillNo = 6921
        Assert.True(objTable.UpdateBillNo(objOrder))
        Assert.Equal("Order Status Paid", objTable.CancelOrder(szPath, "R6902", "K6").m_szError)
        Assert.False(objTable.UpdateOrderStatus("R6902", "K6", cKioskOrders.cKioskOrdersRec.eStatusCode.eOrderStarted).m_bError)
        Dim objCancel As cKioskOrders.cSetOrderStatusResult = objTable.CancelOrder(szPath, "R6902", "K6")
        Assert.False(objCancel.m_bError, objCancel.m_szError)
        Assert.Equal(cKioskOrders.cKioskOrdersRec.eStatusCode.eOrderCanceled, objCancel.m_eStatus)
        Assert.Equal("Order Not Found", objTable.CancelOrder(szPath, "R6902", "K7").m_szError)

        Assert.True(objTable.Open("Select * From KioskOrders Where KioskOrderRef='R6902'", True))
        Dim objStored As New cKioskOrders.cKioskOrdersRec
        objStored.InitFromDataBase(objTable)
        objTable.Close()
        Assert.Equal(cKioskOrders.cKioskOrdersRec.eStatusCode.eOrderCanceled, objStored.m_eStatusCode)
        Assert.Equal(6921L, objStored.BillNo)
        Assert.Equal("A61", objStored.DisplayOrderNo)
    End Sub

    <Fact>
    Public Sub KioskVoucherJsonListsTheVouchersOfAnOrder()
        Dim objVouchers As New cKioskOrderVouchers.cKioskOrderVoucher
        objVouchers.DecodeOrderJSON("{""id"":""6901"",""deviceid"":""K6"",""voucheritems"":[" &
                                    "{""vouchercode"":""V61"",""vouchersystem"":1,""status"":1},{""vouchercode"":""V62"",""vouchersystem"":8,""status"":2}]}")
        Assert.Equal("6901", objVouchers.m_szOrderID)
        Assert.Equal("K6", objVouchers.m_szDeviceID)
        Assert.Equal({"V61", "V62"}, objVouchers.m_arrVouchers.Select(Function(o) o.m_szVoucherCode))
        Assert.Equal(FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eEagleEye, objVouchers.m_arrVouchers(1).m_eVoucherSystem)
        Assert.Equal(cKioskOrderVouchers.eStatusCode.eBurned, objVouchers.m_arrVouchers(1).m_eStatus)
    End Sub

    <Fact>
    Public Sub InStoreOrdersChangeStatusAndPaidOnesGoAtEndOfDay()
        Dim szPath As String = TestDatabase.AppPath
        Dim objTable As New cInstoreOrders
        For Each szId As String In {"IS6901", "IS6902"}
            Dim objNew As New cInstoreOrders.cInStoreOrdersRec
            objNew.m_szOrderId = szId
            objNew.TrackGUID = szId & "-guid"
            objNew.m_dtOrderTime = New Date(2024, 6, 5, 12, 0, 0)
            Assert.True(objTable.Open("Select * From InStoreOrders Where ID=-1", False))
            objTable.AddNew()
            Assert.True(objNew.UpdateRecordSet(objTable))
            objTable.Close()
            IO.Directory.CreateDirectory(szPath & "InStoreOrders")
            IO.File.WriteAllText(cInstoreOrders.GetFileName(szPath, objNew.TrackGUID), "")
        Next

        Dim objOrder As cInstoreOrders.cInStoreOrdersRec = objTable.GetOrder("IS6901", False)
        Assert.Equal("IS6901-guid", objOrder.TrackGUID)
        Assert.Null(objTable.GetOrder("IS6901", True))
        objOrder.m_eStatusCode = cInstoreOrders.cInStoreOrdersRec.eStatusCode.eOrderPaid
        Assert.False(cInstoreOrders.SetOrderStatus(szPath, objOrder).m_bError)
        Assert.Equal("Order Status Paid", objTable.CancelOrder(szPath, "IS6901").m_szError)
        objOrder.BillNo = 6931
        Assert.True(objOrder.Update())
        Assert.Equal(6931L, objTable.GetOrder("IS6901", False).BillNo)

        objTable.EndOfDay(szPath, New Date(2024, 6, 5))
        Assert.Empty(objTable.GetOrders("IS6901", False))
        Assert.False(IO.File.Exists(cInstoreOrders.GetFileName(szPath, "IS6901-guid")))
        Assert.Equal(cInstoreOrders.cInStoreOrdersRec.eStatusCode.eOrderStarted, objTable.GetOrder("IS6902", False).m_eStatusCode)
        Assert.True(IO.File.Exists(cInstoreOrders.GetFileName(szPath, "IS6902-guid")))
    End Sub

    <Fact>
    Public Sub SteltronicOrderIsDecodedAddedOnceAndFoundByLane()
        Dim szPath As String = TestDatabase.AppPath
        EnsurePlu(6201)
        Dim objOrder As New cSteltronicOrdersHead.cSteltronicOrdersHeadRec
        objOrder.DecodeJson("{""senderRef"":""ST6901"",""orderDate"":""24/6/5"",""orderHour"":""14:07:09""," &
                            """items"":[{""quantity"":2,""name"":""Bowling"",""amount"":12.5,""pluCode"":6201}],""lanenumbers"":[""63"",""64""]}")
        Assert.Equal(New Date(2024, 6, 5, 14, 7, 9), objOrder.m_dtOrderTime)
        Assert.Equal(6.25D, objOrder.m_arrItems(0).PluPrice)

        Dim objTable As New cSteltronicOrdersHead
        Assert.False(objTable.AddOrder(szPath, objOrder).m_bError)
        Dim objStored As cSteltronicOrdersHead.cSteltronicOrdersHeadRec = objTable.GetOrder("ST6901").m_objOrder
        Assert.Equal(3, objStored.m_arrItems.Length)
        Assert.Equal("63, 64", objStored.LaneNos)
        Assert.Equal("ST6901", New cSteltronicOrdersDet().GetLaneOrder(64).m_szOrderNo)

        Assert.False(objTable.SetStatus("ST6901", cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.eOrderImported).m_bError)
        Assert.Equal("Order ST6901 Already Added", objTable.AddOrder(szPath, objOrder).m_szError)
        Assert.Equal("Order Already Imported", New cSteltronicOrdersDet().GetLaneOrder(64).m_szError)
        Assert.Equal("Refresh", objTable.GetOrder("ST6901").m_objOrder.StatusString)

        objOrder.m_arrItems(0).m_lOffset = 6299
        objOrder.OrderRef = "ST6902"
        Assert.Equal("PLU Number 6299 Does Not Exist", objTable.AddOrder(szPath, objOrder).m_szError)
        Assert.Null(objTable.GetOrder("ST6902").m_objOrder)
    End Sub

    Private Shared Sub EnsurePlu(ByVal lPlu As Long)
        Dim objPlus As New cPlu
        If objPlus.FindCache(lPlu) Is Nothing Then InsertRow(objPlus, "PluNo", lPlu, "Description", "Item " & lPlu)
    End Sub

End Class
