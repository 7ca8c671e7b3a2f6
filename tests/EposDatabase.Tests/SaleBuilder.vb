''' <summary>
''' The store data the sale tests ring up, kept in their own number range (5000-5999): a 20%
''' VAT rate (tax 51, included in prices) in tax group 51 for sales group 5001 and a 10% sales
''' tax (52, added on top) for sales group 5002; PLUs 5001 Burger 4.50, 5002 Cola 1.25, 5003
''' Fries 2.00 (with its adjustments) and 5004 Book 10.00; clerk 5001, cash media 51, voucher
''' media 5051 and terminal 51. RingPlu, PayCash and EndSale make the host's calls.
''' </summary>
Public Module SaleBuilder

    Public Const PLU_BURGER As Long = 5001
    Public Const PLU_COLA As Long = 5002
    Public Const PLU_FRIES As Long = 5003
    Public Const ADJ_FRIES As Integer = 5001
    Public Const ADJ_STAFF As Integer = 5002
    Public Const MEDIA_CASH As Integer = 51
    Public Const MEDIA_VOUCHER As Integer = 5051
    Public Const SALES_GROUP As Integer = 5001
    Public Const PLU_BOOK As Long = 5004
    Public Const ADDON_SALES_GROUP As Integer = 5002
    Public Const ADDON_TAX_NO As Integer = 52
    Public Const TAX_NO As Integer = 51
    Public Const CLERK_ID As Long = 5001

    Private m_bReady As Boolean = False

    ''' <summary>The app path, with the sale data added on first use.</summary>
    Public Function Setup() As String
        Dim szPath As String = TestDatabase.AppPath
        If Not m_bReady Then
            ' The host makes the folders for the sales writers' process markers and the stored
            ' tracks at start-up.
            IO.Directory.CreateDirectory(szPath & "ProcessMarkers")
            IO.Directory.CreateDirectory(szPath & "TrackMaster")
            StoreRows.InsertRow(New cTaxRates, "TaxNo", TAX_NO, "Description", "VAT 20", "TaxRate", 20)
            StoreRows.InsertRow(New cTaxGroupsDetail, "TaxGroupNo", TAX_NO, "TaxOrder", 1, "LineNum", 1, "TaxNo", TAX_NO, "AddOn", False)
            StoreRows.InsertRow(New cTaxGroupsHeader, "TaxGroupNo", TAX_NO, "Description", "Standard VAT")
            StoreRows.InsertRow(New cTaxGroupLinks, "LinkType", CInt(cTaxGroupLinks.eLinkType.eSalesGroup), "LinkTypeOffset", SALES_GROUP, "SeatingArea", 0, "TaxGroup", TAX_NO)
            StoreRows.InsertRow(New cSalesGroups, "SalesGroupNo", SALES_GROUP, "Description", "Sale Tests", "MajorGroupNo", 1)
            ' Sales group 5002 pays 10% tax on top (tax 52 in group 52, add-on), shown on the journal.
            StoreRows.InsertRow(New cTaxRates, "TaxNo", ADDON_TAX_NO, "Description", "Sales Tax 10", "TaxRate", 10, "Flags1", 1)
            StoreRows.InsertRow(New cTaxGroupsDetail, "TaxGroupNo", ADDON_TAX_NO, "TaxOrder", 1, "LineNum", 1, "TaxNo", ADDON_TAX_NO, "AddOn", True)
            StoreRows.InsertRow(New cTaxGroupsHeader, "TaxGroupNo", ADDON_TAX_NO, "Description", "Sales Tax")
            StoreRows.InsertRow(New cTaxGroupLinks, "LinkType", CInt(cTaxGroupLinks.eLinkType.eSalesGroup), "LinkTypeOffset", ADDON_SALES_GROUP, "SeatingArea", 0, "TaxGroup", ADDON_TAX_NO)
            StoreRows.InsertRow(New cSalesGroups, "SalesGroupNo", ADDON_SALES_GROUP, "Description", "Sale Tests Taxed", "MajorGroupNo", 1)
            AddPlu(PLU_BURGER, "Burger", 4.5)
            AddPlu(PLU_COLA, "Cola", 1.25)
            AddPlu(PLU_FRIES, "Fries", 2)
            AddPlu(PLU_BOOK, "Book", 10, ADDON_SALES_GROUP)
            ' Basket 5001 holds the fries; adjustment 5001 takes 0.50 off each order of fries by
            ' itself, adjustment 5002 is a discount the clerk keys.
            StoreRows.InsertRow(New cAdjustMentGroups, "AdjustMentNo", ADJ_FRIES, "Description", "Fries")
            StoreRows.InsertRow(New cAdjustMentGroupsDetail, "AdjustMentNo", ADJ_FRIES, "LineNum", 1, "LinkType", CInt(cAdjustMentGroupsDetailRec.enumLinkType.eLinkPLU), "LinkOffset", PLU_FRIES)
            StoreRows.InsertRow(New cAdjustmentWatches, "AdjustMentNo", ADJ_FRIES, "LineNum", 1, "AdjustMentGroupNo", ADJ_FRIES, "Description", "Fries", _
                   "RequireMentMethod", CInt(cAdjustmentWatchesItem.eNumReqMethod.eReqMethodOrderXItems), "RequireMentValue", 1, _
                   "RewardMethod", CInt(cAdjustmentWatchesItem.enumRewardMethod.eNumRewardAmountDiscount), "RewardValue", 0.5)
            StoreRows.InsertRow(New cAdjustments, "AdjustMentNo", ADJ_FRIES, "Description", "Fries Deal", "AutoApplyMethod", CInt(cAdjustmentsItem.eAutoApplyMethod.eAutoApply))
            StoreRows.InsertRow(New cAdjustments, "AdjustMentNo", ADJ_STAFF, "Description", "Staff Discount")
            StoreRows.InsertRow(New cMedia, "MediaNo", MEDIA_CASH, "Description", "Sale Cash", "MediaType", CInt(cMediaRec.eNumMediaTypes.CASH), "ChangeMediaNo", MEDIA_CASH)
            StoreRows.InsertRow(New cMedia, "MediaNo", MEDIA_VOUCHER, "Description", "Sale Voucher", "MediaType", CInt(cMediaRec.eNumMediaTypes.CASH), "ChangeMediaNo", MEDIA_CASH)
            StoreRows.InsertRow(New cClerk, "ClerkID", CLERK_ID, "Description", "Sale Clerk", "SignOnCode", CLERK_ID, "SecurityLevel", 1)
            m_bReady = True
        End If
        Return szPath
    End Function

    Private Sub AddPlu(ByVal lPluNo As Long, ByVal szDesc As String, ByVal dPrice As Double, Optional ByVal iSalesGroup As Integer = SALES_GROUP)
        StoreRows.InsertRow(New cPlu, "PluNo", lPluNo, "Description", szDesc, "SalesGroupNo", iSalesGroup, "TaxCode", TAX_NO)
        StoreRows.InsertRow(New cPluPrices, "PluNo", lPluNo, "PriceLevel", 1, "Mod01", dPrice)
    End Sub

    Public Function Clerk() As cClerkRec
        Return New cClerk().FindCache(CLERK_ID)
    End Function

    Public Function Ecr() As cECRRec
        Dim objEcr As New cECRRec
        objEcr.EcrNo = 51
        objEcr.Description = "Sale Till"
        objEcr.BusinessDate = Date.Today
        Return objEcr
    End Function

    ''' <summary>A clerk's sale on terminal 51, as the host opens one.</summary>
    Public Function NewSale() As cTransaction
        Return New cTransaction(cTransaction.eTrackType.eClerk, CLERK_ID, CLERK_ID, 51, False, 1, False, 0)
    End Function

    ''' <summary>
    ''' Rings iQty of a PLU at its level 1 price, as a PLU key does; the customer screen and status
    ''' bar are shown when given.
    ''' </summary>
    Public Function RingPlu(ByVal objTrans As cTransaction, ByVal objJournal As CustomControl.CustomJournal, _
                            ByVal lPluNo As Long, ByVal iQty As Integer, Optional ByVal objRear As CustomControl.frmRearScreen = Nothing, _
                            Optional ByVal objStatus As CustomControl.StatusBarControl = Nothing) As cTransItem
        Dim objPlu As cPluRec = New cPlu().FindCache(lPluNo)
        Dim dPrice As Double = New cPluPrices().FindCache(lPluNo, 1, False).Price(1)
        Return objTrans.AddPlu(TestDatabase.AppPath, objJournal, "£", iQty, dPrice, objPlu, dPrice * iQty, Clerk(), Ecr(), _
            String.Empty, Nothing, String.Empty, False, True, objRear, 1, Nothing, Nothing, 0, False, 0, 0, False, False, _
            String.Empty, 0, 0, 1, Nothing, String.Empty, False, objStatus, String.Empty, False, 1, 0, False, Date.MinValue, _
            String.Empty, String.Empty, 0, False, String.Empty, False, 1, cTransItem.eAddSource.ePosLink, 0, True, String.Empty, 0, _
            False, Date.MinValue, False, String.Empty, 1, 0, 0D)
    End Function

    ''' <summary>Tenders dValue of the cash media, or of lMediaNo when given, as the media key does.</summary>
    Public Function PayCash(ByVal objTrans As cTransaction, ByVal objJournal As CustomControl.CustomJournal, ByVal dValue As Double, Optional ByVal lMediaNo As Integer = MEDIA_CASH) As cTransItem
        Dim objCash As cMediaRec = New cMedia().FindCache(lMediaNo)
        Dim objRear As CustomControl.frmRearScreen = Nothing
        Return objTrans.AddMedia(objJournal, "£", objCash, dValue, Clerk(), Ecr(), objRear, Nothing, Nothing, 0, String.Empty, 0, Nothing, _
            Date.MinValue, String.Empty, 0, String.Empty, String.Empty, String.Empty, 0, 0, 0, 0, String.Empty, 1, False, 1, 0, _
            cTransItem.eAddSource.ePosLink, String.Empty, String.Empty, 0, String.Empty, 0, 0, cKeyboardWedge.ReaderTypes.eUnknown, _
            String.Empty, String.Empty, FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, String.Empty, String.Empty, String.Empty, _
            Date.MinValue, String.Empty, String.Empty, String.Empty, 0, String.Empty)
    End Function

    ''' <summary>
    ''' Ends the sale and writes it, as the host's total key does: taxes onto the bill, the final
    ''' line and send file (EndTransaction), then the report totals and journal (WritePendingSales).
    ''' Returns the transaction number.
    ''' </summary>
    Public Function EndSale(ByVal objTrans As cTransaction, ByVal objJournal As CustomControl.CustomJournal) As Long
        Dim szPath As String = TestDatabase.AppPath
        Dim objRear As CustomControl.frmRearScreen = Nothing
        Dim objClerk As cClerkRec = Clerk()
        objTrans.CalcTaxes(objJournal, False, 0, cOptionsRec.eTaxCalcSystem.eUseLastTerminalSeatArea, False, True, 0, False, _
                           Ecr(), "£", objClerk, objRear, Nothing, Nothing, Nothing, "GB")
        Dim lTransNo As Long = objTrans.GenerateTransactionNo()
        Dim objEnd As cTransaction.cEndTransactionResult = objTrans.EndTransaction(objJournal, "£", objClerk, Ecr(), objRear, Date.Today, Nothing, Nothing, Nothing, _
            False, szPath, False, False, lTransNo, True, 0, False, False, False, 0, cTransItem.eAddSource.ePosLink)
        Assert.False(objEnd.m_bError, objEnd.m_szError)
        Dim objError As New cPosError
        Dim objWrite As cTransaction.cWritePendingSalesResult = objTrans.WritePendingSales(szPath, Ecr(), Date.Today, True, False, 0, lTransNo, objClerk, _
            False, True, objError, String.Empty, 0, False, cLog.eLogType.eCompleteTransaction)
        Assert.False(objWrite.m_bSalesError OrElse objWrite.m_bJournalError, objError.ErrorMessage)
        Return lTransNo
    End Function

    ''' <summary>Level 1 quantity and value of one ReportTotals row of terminal 51 (zeros when none).</summary>
    Public Function ReportRow(ByVal eReport As cReportTotals.eNumReports, ByVal lOffset As Long, ByVal lSubOffset As Long) As Double()
        Dim objTotals As New cReportTotals
        Dim arrRet() As Double = {0, 0}
        If objTotals.Find("ReportType=" & CInt(eReport) & " AND ReportOffset=" & lOffset & " AND SubReportOffset=" & lSubOffset & " AND TerminalNo=51", True) AndAlso Not objTotals.EOF Then
            arrRet = {objTotals.DoubleValue("RepQuantityL1"), objTotals.DoubleValue("RepValueL1")}
        End If
        objTotals.Close()
        Return arrRet
    End Function

    ''' <summary>The lines of Journal/Journal.txt written for this sale.</summary>
    Public Function JournalLines(ByVal objTrans As cTransaction) As String()
        Dim szKey As String = ChrW(31) & objTrans.TransactionGUID & ChrW(31)
        Return IO.File.ReadAllLines(TestDatabase.AppPath & "Journal/Journal.txt").Where(Function(szLine) szLine.Contains(szKey)).ToArray()
    End Function

    ''' <summary>How far a ReportRow moved since dBefore: quantity and value (to the penny).</summary>
    Public Function RowChange(ByVal dBefore() As Double, ByVal eReport As cReportTotals.eNumReports, ByVal lOffset As Long, ByVal lSubOffset As Long) As Double()
        Dim dAfter() As Double = ReportRow(eReport, lOffset, lSubOffset)
        Return {dAfter(0) - dBefore(0), Math.Round(dAfter(1) - dBefore(1), 2)}
    End Function

End Module
