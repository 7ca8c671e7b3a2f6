Imports System.Drawing
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports System.Web

Partial Public Class cTransaction

#Region "Public Functions/Methods"

#Region "Public Variables"

#End Region

    Public ReadOnly Property SentToKVs() As String
        Get
            Dim szSents As New System.Text.StringBuilder("")
            Dim iKV(16) As Boolean

            If Not m_collTransactions Is Nothing Then
                If Not m_collTransactions.Items Is Nothing Then
                    For Each objTransactionItems As cTransactionItems In m_collTransactions.Items
                        For Each objTransItem As cTransItem In objTransactionItems.Items.Items
                            If Not objTransItem Is Nothing Then
                                If Not objTransItem.ErrorCorrected Then
                                    If objTransItem.LineType = cTransItem.eLineTypes.ePLU Then
                                        For iIndex As Integer = 1 To iKV.Length - 1
                                            If objTransItem.NeedToSendToKV(iIndex) = True Then
                                                If objTransItem.LastSentKVQty(iIndex) <> 0 Then
                                                    iKV(iIndex) = True
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If

            For iIndex As Integer = 1 To iKV.Length - 1
                If iKV(iIndex) = True Then
                    szSents.Append("1")
                Else
                    szSents.Append("0")
                End If

                If iIndex <> iKV.Length - 1 Then
                    szSents.Append(",")
                End If
            Next

            Return szSents.ToString
        End Get
    End Property

#Region "Navigating Tabs"
    Public ReadOnly Property IsNoSale() As Boolean
        Get
            Dim szPos As String

            szPos = CStr(TransactionPos)

            If m_collTransactions.Contains(szPos) = True Then
                Dim objTransactions As cTransactionItems

                objTransactions = m_collTransactions.Item(szPos)

                For Each objTransItem As cTransItem In objTransactions.Items.Items
                    If Not objTransItem Is Nothing Then
                        If objTransItem.LineType = cTransItem.eLineTypes.eNoSale Then
                            Return True
                        End If
                    End If
                Next
            End If

            Return False
        End Get
    End Property
    Public Property PrintReceipt() As Boolean
        Get
            Return m_bPrintReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bPrintReceipt = Value
        End Set
    End Property

    Public Property PrintNOSaleReceipt() As Boolean
        Get
            Return m_bPrintNoSaleReceipt
        End Get
        Set(ByVal value As Boolean)
            m_bPrintNoSaleReceipt = value
        End Set
    End Property

    Public Property PrintVoidTransactionReceipt() As Boolean
        Get
            Return m_bPrintVoidTransactionReceipt
        End Get
        Set(ByVal value As Boolean)
            m_bPrintVoidTransactionReceipt = value
        End Set
    End Property

    Public Property PrintExtraReceipt() As Boolean
        Get
            Return m_bPrintExtraReceipt
        End Get
        Set(ByVal value As Boolean)
            m_bPrintExtraReceipt = value
        End Set
    End Property

    Public ReadOnly Property LoyaltyCardNo() As String
        Get
            Dim objLoyaltyCard As cTransactionItems.cLoyaltyInfo
            Dim szCardNo As String

            objLoyaltyCard = GetLastLoyaltyCard()

            If Not objLoyaltyCard Is Nothing Then
                szCardNo = objLoyaltyCard.CardNo
            Else
                szCardNo = [String].Empty
            End If

            Return szCardNo
        End Get

    End Property

    Public Property ServiceChargeRemoved() As Boolean
        Get
            Return m_bNoServiceCharge
        End Get
        Set(ByVal value As Boolean)
            m_bNoServiceCharge = value
        End Set
    End Property

    Public Property PriorityOrder() As Boolean
        Get
            Dim bPriorityOrder As Boolean = False
            Dim szPos As String

            szPos = [String].Empty

            szPos = CStr(TransactionPos)

            If m_collTransactions.Contains(szPos) = True Then
                bPriorityOrder = DirectCast(m_collTransactions.Item(szPos), cTransactionItems).PriorityOrder
            Else
                bPriorityOrder = False
            End If

            Return bPriorityOrder

        End Get
        Set(ByVal Value As Boolean)
            Dim szPos As String

            szPos = [String].Empty

            szPos = CStr(TransactionPos)

            If m_collTransactions.Contains(szPos) = True Then
                DirectCast(m_collTransactions.Item(szPos), cTransactionItems).PriorityOrder = Value
            End If
        End Set
    End Property

    Public Property SaleCashedOff() As Boolean
        Get
            Dim bCashedOff As Boolean = False
            Dim szPos As String

            szPos = [String].Empty

            szPos = CStr(TransactionPos)

            If m_collTransactions.Contains(szPos) = True Then
                bCashedOff = DirectCast(m_collTransactions.Item(szPos), cTransactionItems).CashedOff
            Else
                bCashedOff = False
            End If

            Return bCashedOff

        End Get
        Set(ByVal Value As Boolean)
            Dim szPos As String

            szPos = [String].Empty

            szPos = CStr(TransactionPos)

            If m_collTransactions.Contains(szPos) = True Then
                DirectCast(m_collTransactions.Item(szPos), cTransactionItems).CashedOff = Value
            End If
        End Set
    End Property

    Public Property KitchenBrainDeviceId() As String
        Get
            Dim objTransactions As cTransactionItems = Me.GetTransactionObject()

            If Not objTransactions Is Nothing Then
                Return objTransactions.KitchenBrainDeviceID
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            Dim objTransactions As cTransactionItems = Me.GetTransactionObject()

            If Not objTransactions Is Nothing Then
                objTransactions.KitchenBrainDeviceID = value
            End If
        End Set
    End Property

    Public Property KitchenBrainEventId() As String
        Get
            Dim objTransactions As cTransactionItems = Me.GetTransactionObject()

            If Not objTransactions Is Nothing Then
                Return objTransactions.KitchenBrainEventID
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            Dim objTransactions As cTransactionItems = Me.GetTransactionObject()

            If Not objTransactions Is Nothing Then
                objTransactions.KitchenBrainEventID = value
            End If
        End Set
    End Property

    Public Property CustomerFeedBackID() As String
        Get
            Dim szPos As String
            Dim szCustomerFeedBackID As String

            szPos = [String].Empty
            szCustomerFeedBackID = [String].Empty

            szPos = CStr(TransactionPos)

            If m_collTransactions.Contains(szPos) = True Then
                szCustomerFeedBackID = DirectCast(m_collTransactions.Item(szPos), cTransactionItems).CustomerFeedBackID
            Else
                szCustomerFeedBackID = [String].Empty
            End If

            Return szCustomerFeedBackID

        End Get
        Set(ByVal Value As String)
            Dim szPos As String
            Dim objTransactions As cTransactionItems

            szPos = [String].Empty

            szPos = CStr(TransactionPos)

            If m_collTransactions.Contains(szPos) = True Then
                objTransactions = DirectCast(m_collTransactions.Item(szPos), cTransactionItems)
            Else
                objTransactions = New cTransactionItems(Me.TransactionPos)
                m_collTransactions.AddItem(szPos, objTransactions)
            End If

            objTransactions.CustomerFeedBackID = Value

        End Set
    End Property

    Public ReadOnly Property DoneSubTotal() As Boolean
        Get

            Dim szPos As String = [String].Empty
            Dim objTransactions As cTransactionItems
            Dim bDoneSubTotal As Boolean = False

            szPos = CStr(TransactionPos)

            If m_collTransactions.Contains(szPos) = True Then
                objTransactions = DirectCast(m_collTransactions.Item(szPos), cTransactionItems)
                If Not objTransactions Is Nothing Then
                    For Each ithisTransItem As cTransItem In objTransactions.Items.Items
                        If Not ithisTransItem Is Nothing Then
                            If ithisTransItem.ErrorCorrected = False Then
                                If ithisTransItem.LineType = cTransItem.eLineTypes.eSubTotalLine Then
                                    bDoneSubTotal = True
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            Return bDoneSubTotal
        End Get
    End Property

    ''' <summary>
    ''' Move to the first open check
    ''' </summary>
    Public Sub MoveFirstTransaction()
        Dim iCheckNumber As Integer
        Dim iLowestCheckNo As Integer
        Dim bCheckExists As Boolean
        Dim szPos As String

        If Not (m_collTransactions Is Nothing) Then
            If Not (m_collTransactions.Items Is Nothing) Then

                'set current check to lowest check
                szPos = [String].Empty
                iLowestCheckNo = Integer.MaxValue

                For iIndex As Integer = 0 To m_collTransactions.Count() - 1
                    If (CType(m_collTransactions.Item(iIndex), cTransactionItems).CashedOff = False) Then
                        iCheckNumber = Val(m_collTransactions.GetKey(iIndex))
                        If (iCheckNumber < iLowestCheckNo) Then
                            iLowestCheckNo = iCheckNumber
                        End If
                        bCheckExists = True
                    End If
                Next

                'we have a new transaction
                If (bCheckExists = True) Then
                    szPos = CStr(iLowestCheckNo)
                    If (m_collTransactions.Contains(szPos) = True) Then
                        If DirectCast(m_collTransactions.Item(szPos), cTransactionItems).CashedOff = False Then
                            Me.TransactionPos = iLowestCheckNo
                        End If
                    End If
                End If

            End If

        End If

    End Sub

    Public Sub MoveNextTransaction()

        Dim bCheckExists As Boolean
        Dim szPos As String
        Dim iLoop As Integer
        Dim iCheckNumber As Integer
        Dim iLowestCheckNo As Integer
        Dim iHighestCheckNo As Integer
        Dim iCheckNo As Integer
        Dim bFound As Boolean

        If (m_collTransactions Is Nothing = False) Then

            If (m_collTransactions.Items Is Nothing = False) Then

                szPos = [String].Empty

                'Move to the next check
                iLoop = 0
                iLowestCheckNo = Integer.MaxValue

                For iIndex As Integer = 0 To m_collTransactions.Count() - 1
                    If (CType(m_collTransactions.Item(iIndex), cTransactionItems).CashedOff = False) Then

                        'if the val of the object is higher than the highest sofar, save it.
                        iCheckNumber = Val(m_collTransactions.GetKey(iIndex))
                        If (iCheckNumber > iHighestCheckNo) Then
                            iHighestCheckNo = iCheckNumber
                        End If
                        'If the val of the object is the lowest sofar, save it.
                        If (iCheckNumber < iLowestCheckNo) Then
                            iLowestCheckNo = iCheckNumber
                        End If

                        bCheckExists = True
                    End If

                Next

                'we have a new transaction
                If (bCheckExists = True) Then

                    Dim iMaxLoop As Integer = iHighestCheckNo - Math.Min(Me.TransactionPos, iLowestCheckNo) + 1
                    While (Not bFound)
                        'Incrementing only by 1
                        Me.TransactionPos = Me.TransactionPos + 1
                        If (Me.TransactionPos > iHighestCheckNo) Then
                            Me.TransactionPos = iLowestCheckNo
                        End If

                        szPos = CStr(Me.TransactionPos)
                        If (m_collTransactions.Contains(szPos) = True) Then
                            If (DirectCast(m_collTransactions.Item(szPos), cTransactionItems).CashedOff = False) Then
                                Exit While
                            End If
                        End If

                        iLoop = iLoop + 1
                        If (iLoop > iMaxLoop) Then
                            Exit While
                        End If
                    End While
                End If
            End If
        End If
    End Sub

    Public Sub MoveBackTransaction()

        Dim bFound As Boolean
        Dim szPos As String
        Dim iLoop As Integer
        Dim iCheckNo As Integer
        Dim iHighestCheckNo As Integer
        Dim bCheckExists As Boolean

        If Not (m_collTransactions Is Nothing) Then
            If Not (m_collTransactions.Items Is Nothing) Then

                szPos = [String].Empty
                iLoop = 0
                'Move to the next check
                'find the highest check number
                For iIndex As Integer = 0 To m_collTransactions.Count() - 1
                    If (CType(m_collTransactions.Item(iIndex), cTransactionItems).CashedOff = False) Then

                        iCheckNo = Val(m_collTransactions.GetKey(iIndex))
                        If (iCheckNo > iHighestCheckNo) Then
                            iHighestCheckNo = iCheckNo
                        End If
                        bCheckExists = True
                    End If
                Next

                'we have a new transaction
                If (bCheckExists = True) Then

                    Dim iMaxLoop As Integer = Math.Max(Me.TransactionPos, iHighestCheckNo) + 1
                    While (Not (bFound))

                        Me.TransactionPos = Me.TransactionPos - 1
                        If (Me.TransactionPos < 0) Then
                            Me.TransactionPos = iHighestCheckNo
                        End If
                        szPos = CStr(Me.TransactionPos)
                        If (m_collTransactions.Contains(szPos) = True) Then
                            If (DirectCast(m_collTransactions.Item(szPos), cTransactionItems).CashedOff = False) Then
                                Exit While
                            End If
                        End If

                        iLoop = iLoop + 1
                        If (iLoop > iMaxLoop) Then
                            Exit While
                        End If
                    End While
                End If

            End If
        End If

    End Sub

    Public Overloads Property TransactionPos() As Integer
        Get
            Return m_iCurrentTransaction
        End Get
        Set(
ByVal value As Integer)
            m_iCurrentTransaction = value
        End Set
    End Property
#End Region

    Public Overloads Function PortionDiscount(ByVal dTotalDiscount As Decimal, ByVal arrApplyItems As ArrayList) As ArrayList
        Dim dItemDisc As Double
        Dim dTotalItemsValue As Decimal = 0.0
        Dim objTransItem As cTransItem
        Dim arrPortionDiscount As New ArrayList
        Dim dRemainingDiscount As Decimal
        Dim dItemPortionTotal As Double
        Dim dPortionPc As Decimal = 0.00
        Dim arrAdjustTotals As New ArrayList
        Dim dTotalDiscValue As Double
        Dim objAddAdjustmentTotal As cTransItem.cAddAdjustmentTotal
        Dim objLoop As Object

        'From Item list get all that can be peritate'd
        If (Not arrApplyItems Is Nothing) Then
            For Each objLoop In arrApplyItems
                objTransItem = objLoop

                Dim dAdj As Decimal = objTransItem.AdjustedValue(True)
                If (dAdj <> 0) Then
                    arrAdjustTotals.Add(objTransItem)
                End If
            Next
        End If

        If (Not arrAdjustTotals Is Nothing) Then
            For iCount As Integer = 0 To arrAdjustTotals.Count - 1
                objTransItem = arrAdjustTotals(iCount)
                dTotalItemsValue += objTransItem.AdjustedValue(True)
            Next
        End If

        If (Me.RefundFlags.IsRefund = True) Then
            dTotalItemsValue = dTotalItemsValue * System.Decimal.MinusOne
        End If

        'between 0 and 1 - the value of goods as percentage of value of the discount
        dTotalDiscValue = dTotalDiscount
        If (dTotalDiscValue < 0) Then
            dTotalDiscValue = dTotalDiscValue * -1.0
        End If

        If (dTotalItemsValue <> 0) Then
            dPortionPc = dTotalDiscValue / dTotalItemsValue
        End If

        If (dTotalDiscount < 0) Then
            dRemainingDiscount = dTotalDiscount * System.Decimal.MinusOne
            For iCount As Integer = 0 To arrAdjustTotals.Count - 1
                objTransItem = arrAdjustTotals(iCount)
                If (dRemainingDiscount <= 0) Then Exit For
                Dim dAdj As Decimal = objTransItem.AdjustedValue(True)

                If (dAdj <> 0) Then
                    If (iCount = arrAdjustTotals.Count - 1) Then
                        dItemDisc = dRemainingDiscount
                    Else
                        dItemDisc = dAdj * dPortionPc
                    End If

                    dItemDisc = RoundDown(dItemDisc, 2)

                    If (dItemDisc <> 0) Then
                        Dim dItemDiscAmount As Double = dItemDisc * -1.0

                        objAddAdjustmentTotal = New cTransItem.cAddAdjustmentTotal
                        objAddAdjustmentTotal.m_dValue = dItemDiscAmount
                        objAddAdjustmentTotal.m_objTransItem = objTransItem
                        arrPortionDiscount.Add(objAddAdjustmentTotal)
                        dRemainingDiscount = cUtilities.FormatDouble(dRemainingDiscount - dItemDisc)
                    End If
                End If
            Next
        Else
            dRemainingDiscount = dTotalDiscount
            For iCount As Integer = 0 To arrAdjustTotals.Count - 1
                objTransItem = arrAdjustTotals(iCount)
                If (dRemainingDiscount <= 0) Then Exit For
                Dim dAdj As Decimal = objTransItem.AdjustedValue(True)
                If (dAdj <> 0) Then
                    If (iCount = arrAdjustTotals.Count - 1) Then
                        dItemDisc = dRemainingDiscount
                    Else
                        dItemDisc = dAdj * dPortionPc
                    End If

                    dItemDisc = RoundDown(dItemDisc, 2)

                    If (dItemDisc <> 0) Then
                        dItemPortionTotal = dItemDisc

                        objAddAdjustmentTotal = New cTransItem.cAddAdjustmentTotal
                        objAddAdjustmentTotal.m_dValue = dItemPortionTotal
                        objAddAdjustmentTotal.m_objTransItem = objTransItem
                        arrPortionDiscount.Add(objAddAdjustmentTotal)
                        dRemainingDiscount = cUtilities.FormatDouble(dRemainingDiscount - dItemDisc)
                    End If
                End If
            Next
            If (dRemainingDiscount <> 0) Then
            End If
        End If

        Return (arrPortionDiscount)

    End Function

    Private Function GetAdjustableItems() As List(Of cTransItem)
        Dim list As New List(Of cTransItem)
        For Each o In TransItems.Items()
            If Not o.ErrorCorrected AndAlso o.LineType = cTransItem.eLineTypes.ePLU AndAlso o.CreditType = cTransItem.eCreditType.eNONE AndAlso o.AdjustedValue(True) <> 0 Then
                list.Add(o)
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Get a list of applicable items
    ''' </summary>
    ''' <param name="dTotalItemsValue">the value of all the applicable items</param>
    ''' <returns>an arraylist of items</returns>
    Public Function GetApplyItems(ByVal objAdjustment As cAdjustmentsItem, ByRef dTotalItemsValue As Decimal) As ArrayList
        Dim arrApplyItems As ArrayList = Nothing
        dTotalItemsValue = New Decimal
        If Not objAdjustment Is Nothing Then
            'Get a list of items that could be adjusted
            Dim listAdjustableItems As List(Of cTransItem) = Me.GetAdjustableItems()
            If listAdjustableItems.Count > 0 Then

                Dim adjustmentWatches As New cAdjustmentWatches

                Dim cacheRecord As cAdjustmentWatchCacheRec = adjustmentWatches.FindCache(objAdjustment.m_lAdjustMentNo)
                If Not cacheRecord Is Nothing Then
                    Dim sortedCache As SortedList = cacheRecord.SortedCache
                    If Not sortedCache Is Nothing Then
                        If sortedCache.Count > 0 Then
                            If arrApplyItems Is Nothing Then
                                arrApplyItems = New ArrayList
                            End If
                            For Each objTransItem As cTransItem In listAdjustableItems
                                Dim bIsWithinAdjustmentBasket As Boolean = False
                                For Each objWatchItem As cAdjustmentWatchesItem In sortedCache.Values
                                    If Not objWatchItem Is Nothing Then
                                        If objWatchItem.m_AdjustMentGroupNumber > 0 Then
                                            If objTransItem.UsesBasket(objWatchItem.m_AdjustMentGroupNumber) = True Then
                                                bIsWithinAdjustmentBasket = True
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                                If bIsWithinAdjustmentBasket Then
                                    arrApplyItems.Add(objTransItem)
                                    dTotalItemsValue += objTransItem.AdjustedValue(True)
                                End If
                            Next
                        End If
                    End If
                End If

            End If
        End If

        Return arrApplyItems

    End Function

    Public Function AddDiscount(ByVal objJournal As CustomControl.CustomJournal, _
                              ByRef objCurrentClerk As cClerkRec, _
                              ByVal lAdjustmentNo As Long, _
                              ByVal szDescription As String, _
                              ByVal dTotalDiscount As Double, _
                              ByVal objThisECR As cECRRec, _
                              ByRef objRearForm As CustomControl.frmRearScreen, _
                              ByVal objRearDisplay As cRearDisplay, _
                              ByVal objCCTVDevice As cCCTVDevice, _
                              ByVal objSalesBroadcast As cSalesBroadcast, _
                              ByVal arrApplyItems As ArrayList, _
                              ByVal lEcrLocation As Long, _
                              ByVal eSource As cTransItem.eAddSource, _
                              ByVal szCurrencySymbolFormatted As String, _
                              ByVal szPepperRewardID As String, _
                              ByVal eVoucherSystem As EposDatabase.FunctionFlags.cRedeemWebVoucher.enumVoucherSystem, _
                              ByVal szVoucherCode As String, _
                              ByVal eRewardType As cTransItem.enumAdjustmentRewardType, _
                              ByVal bIsServiceCharge As Boolean,
                              ByVal szAppPath As String, _
                              ByVal szCallingProc As String) As AddDiscountResult

        Dim objAddDiscountResult As New AddDiscountResult

        If lAdjustmentNo < 1 Then
            objAddDiscountResult.m_bError = True
            objAddDiscountResult.m_szError = "No Adjustment Number"
        Else
            If dTotalDiscount <> 0 Then
                'list of items that could be adjusted
                Dim szBatchLink As String

                szBatchLink = Guid.NewGuid().ToString()

                Dim objAdj As New cAdjustments
                Dim objAdjItem As cAdjustmentsItem = objAdj.FindCache(lAdjustmentNo)
                If objAdjItem Is Nothing Then
                    objAdjItem = New cAdjustmentsItem
                    objAdjItem.m_lAdjustMentNo = lAdjustmentNo
                    objAdjItem.Description(False) = szDescription
                End If

                If (arrApplyItems Is Nothing) Then
                    arrApplyItems = New ArrayList
                End If

                'No cusotm items, nothing selected?
                If (arrApplyItems.Count = 0) Then
                    For Each o As cTransItem In Me.Transaction.Items.Items
                        If o.ErrorCorrected = False AndAlso o.LineType = cTransItem.eLineTypes.ePLU AndAlso o.CreditType = cTransItem.eCreditType.eNONE AndAlso o.AdjustedValue(True) <> 0 Then
                            arrApplyItems.Add(o)
                        End If
                    Next
                End If

                'add the discount to each item....
                If arrApplyItems.Count > 0 Then

                    Dim dItemDisc As Decimal
                    Dim dItemPortionTotal As Decimal
                    Dim dRemainingDiscount As Decimal
                    Dim dTotalItemsValue As Decimal = New Decimal
                    Dim dPortionPc As Decimal = New Decimal
                    Dim objTransItem As cTransItem

                    For iCount As Integer = 0 To arrApplyItems.Count - 1
                        objTransItem = arrApplyItems(iCount)
                        dTotalItemsValue += objTransItem.AdjustedValue(True)
                    Next

                    If Me.RefundFlags.IsRefund = True Then
                        dTotalItemsValue = dTotalItemsValue * System.Decimal.MinusOne
                    End If

                    'value of discount unit as percentage of total values of the discount
                    Dim dTotalDiscValue As Double = dTotalDiscount
                    If (dTotalDiscValue < 0) Then
                        dTotalDiscValue = dTotalDiscValue * -1.0
                    End If

                    If dTotalItemsValue <> 0 Then
                        dPortionPc = dTotalDiscValue / dTotalItemsValue
                    End If

                    'Lets Start so the application of these Values
                    ' And therefore, the discounts.
                    If dTotalDiscount < 0 Then
                        dRemainingDiscount = New Decimal(dTotalDiscount * -1.0)
                        For iCount As Integer = 0 To arrApplyItems.Count - 1
                            objTransItem = arrApplyItems(iCount)

                            If dRemainingDiscount <= 0 Then Exit For

                            Dim dAdj As Double = objTransItem.AdjustedValue(True)
                            If iCount = arrApplyItems.Count - 1 Then
                                dItemDisc = dRemainingDiscount
                            Else
                                dItemDisc = New Decimal(dAdj * dPortionPc)
                            End If

                            dItemDisc = New Decimal(RoundDown(dItemDisc, 2))

                            If dItemDisc <> 0 Then
                                Dim dAdjustment As New Decimal(dItemDisc * -1.0)

                                objTransItem.Add3rdPartyAdjustMent(szBatchLink, 1, dAdjustment, 0, objAdjItem.IgnoreInTaxCalculations, objTransItem, lAdjustmentNo, lEcrLocation, bIsServiceCharge)
                                dRemainingDiscount = dRemainingDiscount - dItemDisc
                            End If
                        Next
                    Else
                        dRemainingDiscount = New Decimal(dTotalDiscount)
                        For iCount As Integer = 0 To arrApplyItems.Count - 1
                            objTransItem = arrApplyItems(iCount)

                            If dRemainingDiscount <= 0 Then Exit For

                            Dim dAdj As Double = objTransItem.AdjustedValue(True)
                            If iCount = arrApplyItems.Count - 1 Then
                                dItemDisc = dRemainingDiscount
                            Else
                                dItemDisc = New Decimal(dAdj * dPortionPc)
                            End If

                            dItemDisc = New Decimal(RoundDown(dItemDisc, 2))

                            If dItemDisc <> 0 Then
                                dItemPortionTotal = dItemDisc

                                objTransItem.Add3rdPartyAdjustMent(szBatchLink, 1, dItemPortionTotal, 0, objAdjItem.IgnoreInTaxCalculations, objTransItem, lAdjustmentNo, lEcrLocation, bIsServiceCharge)
                                dRemainingDiscount = dRemainingDiscount - dItemDisc
                            End If
                        Next

                        If (dRemainingDiscount <> 0) Then
                        End If
                    End If

                    objAddDiscountResult.m_objDiscitem = Add3rdPartyDiscount(objJournal, lAdjustmentNo, szDescription, szCurrencySymbolFormatted, dTotalDiscount, objCurrentClerk, objThisECR, _
                                                               objRearForm, objRearDisplay, objSalesBroadcast, objCCTVDevice, CStr(lAdjustmentNo), New Decimal(dTotalDiscount), 1, szBatchLink, lEcrLocation, eSource, szPepperRewardID, eVoucherSystem, szVoucherCode, eRewardType, bIsServiceCharge, szAppPath, szCallingProc, objAdjItem.m_lReasonCode)

                    If dRemainingDiscount <> 0 Then
                    End If
                Else
                    objAddDiscountResult.m_bError = True
                    objAddDiscountResult.m_szError = "No Adjustment Items To Apply"
                End If
            Else
                objAddDiscountResult.m_bError = True
                objAddDiscountResult.m_szError = "No Adjustment Value To Apply"
            End If

        End If

        Return objAddDiscountResult
    End Function

    Public Function AddDiscount2(ByRef objJournal As CustomControl.CustomJournal, _
                                 ByRef objCurrentClerk As cClerkRec, _
                                 ByVal lAdjustmentNo As Long, _
                                 ByVal szDescription As String, _
                                 ByVal dTotalDiscount As Double, _
                                 ByVal objThisECR As cECRRec, _
                                 ByRef objRearForm As CustomControl.frmRearScreen, _
                                 ByVal objRearDisplay As cRearDisplay, _
                                 ByVal objCCTVDevice As cCCTVDevice, _
                                 ByVal objSalesBroadcast As cSalesBroadcast, _
                                 ByVal arrApplyItems() As EposDatabase.cTransaction.cApplyDiscItem, _
                                 ByVal lEcrLocation As Long, _
                                 ByVal eSource As cTransItem.eAddSource, _
                                 ByVal szCurrencySymbolFormatted As String, _
                                 ByVal szPepperRewardID As String, _
                                 ByVal eVoucherSystem As EposDatabase.FunctionFlags.cRedeemWebVoucher.enumVoucherSystem, _
                                 ByVal szVoucherCode As String, _
                                 ByVal eRewardType As cTransItem.enumAdjustmentRewardType, _
                                 ByVal bIsServiceCharge As Boolean,
                                 ByVal szAppPath As String, _
                                 ByVal szCallingProc As String) As cTransItem

        Dim objNewDiscTransItem As cTransItem = Nothing

        If (dTotalDiscount <> 0) Then

            Dim bIgnoreInTaxCalculations As Boolean = False
            Dim lAdjustmentReasonCode As Long = 0

            Dim dRemainingDiscount As Decimal = New Decimal
            Dim dItemDisc As Decimal
            Dim dItemPortionTotal As Decimal
            Dim szBatchLink As String = System.Guid.NewGuid.ToString()
            Dim objAdj As New cAdjustments
            If lAdjustmentNo > 0 Then 'when it is 0 it was a tax item only adjustment....
                Dim objAdjustment As cAdjustmentsItem = objAdj.FindCache(lAdjustmentNo)
                If Not objAdjustment Is Nothing Then
                    bIgnoreInTaxCalculations = objAdjustment.IgnoreInTaxCalculations
                    lAdjustmentReasonCode = objAdjustment.m_lReasonCode
                End If
            End If
            dRemainingDiscount = New Decimal(dTotalDiscount)
            'list of items that could be adjusted

            If (arrApplyItems Is Nothing) Then

                Dim arrItemsToApply As New ArrayList
                Dim dRunningTotal As Double = 0
                For Each o As cTransItem In Me.TransItems.Items
                    If o.ErrorCorrected = False AndAlso o.LineType = cTransItem.eLineTypes.ePLU AndAlso o.CreditType = cTransItem.eCreditType.eNONE AndAlso o.AdjustedValue(True) <> 0 Then
                        arrItemsToApply.Add(o)
                        dRunningTotal += o.AdjustedValue(True)
                    End If
                Next

                'add the discount to each item....
                If arrItemsToApply.Count > 0 Then

                    Dim dPortionPc As Double

                    Dim dTotalDisc As New Decimal(dTotalDiscount * (-1))

                    If dRunningTotal <> 0 Then
                        dPortionPc = dTotalDisc / dRunningTotal
                    Else
                        dPortionPc = 1
                    End If

                    Dim objApplyDisc As cApplyDiscItem
                    Dim dRemainingDisc As Decimal = (dRemainingDiscount * Decimal.MinusOne)

                    For iCount As Integer = 0 To arrItemsToApply.Count - 1
                        'get next item...
                        Dim objTransItem As cTransItem = arrItemsToApply(iCount)

                        'calc discount...
                        If iCount = arrItemsToApply.Count - 1 Then
                            dItemPortionTotal = dRemainingDisc
                        Else
                            dItemPortionTotal = New Decimal(objTransItem.AdjustedValue(True) * dPortionPc)
                            dItemPortionTotal = New Decimal(RoundUp(dItemPortionTotal, 2))
                        End If

                        If (Math.Abs(dItemPortionTotal) > Math.Abs(dRemainingDisc)) Then
                            dItemPortionTotal = dRemainingDisc
                        End If

                        objApplyDisc = New cApplyDiscItem
                        objApplyDisc.m_dItemDisc = (dItemPortionTotal * (-1))
                        objApplyDisc.m_lLineKey = objTransItem.LineKey

                        If arrApplyItems Is Nothing Then
                            ReDim arrApplyItems(0)
                            arrApplyItems(0) = objApplyDisc
                        Else
                            ReDim Preserve arrApplyItems(arrApplyItems.Length)
                            arrApplyItems(arrApplyItems.Length - 1) = objApplyDisc
                        End If

                        dRemainingDisc = dRemainingDisc - dItemPortionTotal

                        If (dRemainingDisc = 0) Then
                            Exit For
                        End If
                    Next
                End If
            End If

            If (Not arrApplyItems Is Nothing) Then
                For iCount As Integer = 0 To arrApplyItems.Length - 1
                    Dim objApplyItem As cApplyDiscItem = arrApplyItems(iCount)
                    dItemPortionTotal = New Decimal(objApplyItem.m_dItemDisc)
                    Dim objItem As cTransItem = GetItemFromLineKey(objApplyItem.m_lLineKey)

                    If (Not objItem Is Nothing) Then
                        objItem.Add3rdPartyAdjustMent(szBatchLink, 1, dItemPortionTotal, 0, bIgnoreInTaxCalculations, objItem, lAdjustmentNo, lEcrLocation, bIsServiceCharge)
                        dRemainingDiscount = dRemainingDiscount - dItemPortionTotal
                    End If
                Next
            End If

            If (Math.Round(dRemainingDiscount, 4) <> 0) Then
                dItemPortionTotal = dRemainingDiscount
                If (Not arrApplyItems Is Nothing) Then
                    For iCount As Integer = 0 To arrApplyItems.Length - 1
                        Dim objApplyItem As cApplyDiscItem = arrApplyItems(iCount)
                        Dim objItem As cTransItem = GetItemFromLineKey(objApplyItem.m_lLineKey)

                        If (Not objItem Is Nothing) Then
                            objItem.Add3rdPartyAdjustMent(szBatchLink, 1, dItemPortionTotal, 0, bIgnoreInTaxCalculations, objItem, lAdjustmentNo, lEcrLocation, bIsServiceCharge)
                            dRemainingDiscount = dRemainingDiscount - dItemPortionTotal
                            Exit For
                        End If
                    Next
                End If
            End If

            If (dRemainingDiscount <> 0) Then
            End If

            If (Not arrApplyItems Is Nothing) Then
                If (arrApplyItems.Length > 0) Then
                    objNewDiscTransItem = Add3rdPartyDiscount(objJournal, lAdjustmentNo, szDescription, szCurrencySymbolFormatted, dTotalDiscount, objCurrentClerk, objThisECR, _
                                                           objRearForm, objRearDisplay, objSalesBroadcast, objCCTVDevice, CStr(lAdjustmentNo), New Decimal(dTotalDiscount), 1, szBatchLink, lEcrLocation, eSource, szPepperRewardID, eVoucherSystem, szVoucherCode, eRewardType, bIsServiceCharge, szAppPath, szCallingProc, lAdjustmentReasonCode)
                End If
            End If
        End If

        Return objNewDiscTransItem

    End Function


#End Region

End Class
