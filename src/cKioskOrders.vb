''' <summary>
''' Maps the KioskOrders table to a recordset and holds the in-memory form of a kiosk order that
''' passes between kiosk JSON, the database row and a separator-delimited line. Incoming JSON is
''' turned into a cKioskOrdersRec by DecodeJson, which fills nested item, tender, discount, service
''' charge and voucher lists. The record can be checked with Validate and OrderPayMatch and written
''' to a row with UpdateRecordSet. Later, InitFromDataBase or DecodeTrackInfoReply loads it back.
''' The recordset methods each open the single row matching a KioskOrderRef and KioskID pair, change
''' one or a few columns, close the recordset and report the outcome in a result object or Boolean.
''' Amounts arrive and leave as integer cents but are held in between as Double currency units.
''' Replies are built by JsonResponse in one of two layouts chosen by Version.
''' </summary>
Public Class cKioskOrders
    Inherits cRecordset
    ''' <summary>
    ''' Shared across every instance, so the column list is built by the first constructor call and
    ''' reused afterwards; FieldInfo hands the same collection to the base recordset.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Declared with CheckVoucherEventArgs, which carries the terminal, clerk, kiosk order and
    ''' transaction that a voucher check needs together.
    ''' </summary>
    Public Event onCheckVoucher(ByVal sender As Object, ByVal e As CheckVoucherEventArgs)

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo As cCollection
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
        TableName = "KioskOrders"
        ' The schema collections are Shared and filled only while still Nothing, so later
        ' instances skip this block and use the definitions from the first construction; only
        ' TableName is set per instance. The KeyField ID column is added first.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)

            AddField("KioskOrderRef", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, String.Empty)
            AddField("KioskID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 10, False, String.Empty)
            AddField("BusinessDate", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, String.Empty)
            AddField("OrderTime", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, String.Empty)
            AddField("StatusCode", cFieldInfo.enumdbFieldType.Int, 0, 40, False, String.Empty)
            AddField("TrackGUID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, String.Empty)
            AddField("CollectedTime", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, String.Empty)
            AddField("TableNo", cFieldInfo.enumdbFieldType.Int, 0, 12, False, String.Empty)
            AddField("BillNo", cFieldInfo.enumdbFieldType.BIGINT, 0, 12, False, String.Empty)
            AddField("CollectionTime", cFieldInfo.enumdbFieldType.DateTime, 0, 12, False, String.Empty)
            AddField("CookingTimeMins", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            AddField("OrderType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
            AddField("KPStatus", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
            AddField("KPPrintTime", cFieldInfo.enumdbFieldType.DateTime, 0, 12, False, String.Empty)
            AddField("TrackType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
            AddField("TerminalNo", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
            AddField("TrackOffset", cFieldInfo.enumdbFieldType.BIGINT, 0, 12, False, String.Empty)
            AddField("IntegratorId", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, String.Empty)
            AddField("DisplayOrderID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, String.Empty)
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' The index covers the KioskID and KioskOrderRef pair, which is exactly the pair every
            ' lookup method in this class filters on.
            Dim arrFields() As String = {"KioskID", "KioskOrderRef"}

            AddIndex(1, arrFields, False)
        End If


    End Sub

    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal, e.g. AB'1
    ''' becomes AB''1. A Nothing value becomes an empty string, so the WHERE clause then compares
    ''' against '' and matches only rows whose column is empty.
    ''' </summary>
    Private Shared Function SqlText(ByVal szValue As String) As String
        If szValue Is Nothing Then Return String.Empty
        Return szValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Shared, so it builds and closes its own cKioskOrders instead of using a caller's instance.
    ''' It copies m_eStatusCode from the passed record into the matching row. m_bError stays False
    ''' both when the row was written and when the status was already the same; otherwise m_szError
    ''' says whether the open, the lookup or the update failed.
    ''' </summary>
    Public Shared Function SetOrderStatus(ByVal szAppPath As String, ByVal objKioskOrder As cKioskOrdersRec) As cSetOrderStatusResult
        Dim objResults As New cSetOrderStatusResult
        Dim rst As New cKioskOrders
        If rst.Open("Select * From " & rst.TableName & " Where KioskOrderRef='" & SqlText(objKioskOrder.KioskOrderRef) & "' AND KioskID='" & SqlText(objKioskOrder.KioskID) & "'", False) Then
            If rst.EOF = False Then
                rst.Edit()
                rst.Fields("StatusCode") = objKioskOrder.m_eStatusCode
                ' Update runs only when the assigned value differs from what was read, so
                ' re-sending the current status is reported as success without a write.
                If rst.DataHasChanged Then
                    If rst.Update() = False Then
                        objResults.m_bError = True
                        objResults.m_szError = "Failed To Update " & rst.TableName & " Error: " & rst.GetLastError.Description
                    End If
                End If
            Else
                objResults.m_bError = True
                objResults.m_szError = "Order Not Found"
            End If
        Else
            objResults.m_bError = True
            objResults.m_szError = "Failed To Open " & rst.TableName & " Error: " & rst.GetLastError.Description
        End If
        ' Close runs on every path, including a failed open, so the recordset never stays open
        ' after the call returns.
        rst.Close()
        Return objResults
    End Function
    ''' <summary>
    ''' Follows the same find, edit, update and close sequence as SetOrderStatus but works on Me and
    ''' writes KPPrintTime. Because it opens and then closes this instance, any row the caller had
    ''' loaded into it beforehand is no longer current afterwards.
    ''' </summary>
    Public Function SetKVSendTime(ByVal szAppPath As String, ByVal objKioskOrder As cKioskOrdersRec) As cSetOrderStatusResult
        Dim objResults As New cSetOrderStatusResult

        If Me.Open("Select * From " & Me.TableName & " Where KioskOrderRef='" & SqlText(objKioskOrder.KioskOrderRef) & "' AND KioskID='" & SqlText(objKioskOrder.KioskID) & "'", False) Then
            If Me.EOF = False Then
                Me.Edit()
                Me.Fields("KPPrintTime") = objKioskOrder.m_dtKPPrintTime
                If Me.DataHasChanged Then
                    If Me.Update() = False Then
                        objResults.m_bError = True
                        objResults.m_szError = "Failed To Update " & Me.TableName & " Error: " & Me.GetLastError.Description
                    End If
                End If
            Else
                objResults.m_bError = True
                objResults.m_szError = "Order Not Found"
            End If
        Else
            objResults.m_bError = True
            objResults.m_szError = "Failed To Open " & Me.TableName & " Error: " & Me.GetLastError.Description
        End If
        Me.Close()
        Return objResults
    End Function


    ''' <summary>
    ''' Cancels an order only while it is still at the started status. The returned object always
    ''' carries the status read from the row, and the transaction from the order's track file when
    ''' that file exists. This holds even when cancellation is refused, so a caller can still show
    ''' the order. On success m_eStatus is switched to the canceled code.
    ''' </summary>
    Public Function CancelOrder(ByVal szAppPath As String, _
                                ByVal szOrderRef As String, _
                                ByVal szDeviceID As String) As cSetOrderStatusResult
        Dim objResults As New cSetOrderStatusResult
        ' The lookup key is the order reference plus the device ID, which is stored in the KioskID
        ' column.
        If Me.Open("Select * From " & Me.TableName & " Where KioskOrderRef='" & SqlText(szOrderRef) & "' AND KioskID='" & SqlText(szDeviceID) & "'", False) Then
            If Me.EOF = False Then
                objResults.m_eStatus = Me.IntValue("StatusCode")
                ' The file name is concatenated directly, so szAppPath must already end with a
                ' path separator. For example, C:\App\ and a TrackGUID of abc give
                ' C:\App\KioskOrders\abc.bin.
                Dim szTrackFile As String = szAppPath & "KioskOrders\" & Me.StringValue("TrackGUID") & ".bin"
                If cUtilities.FileExists(szTrackFile) Then
                    ' Any error text from Deserialize lands in m_szError without setting m_bError,
                    ' and a later failure message in this method replaces it.
                    objResults.m_objTransaction = cTransaction.Deserialize(szTrackFile, False, objResults.m_szError)
                End If
                ' Every other status is refused with the status text from GetStatusString. For
                ' example, a paid order yields m_bError True and "Order Status Paid", and the row
                ' is left untouched.
                If Me.IntValue("StatusCode") = cKioskOrdersRec.eStatusCode.eOrderStarted Then
                    Me.Edit()
                    ' CollectedTime is stamped with the cancel moment because ShowOrder uses that
                    ' time to hide canceled orders three minutes later. KPStatus is reset to
                    ' eNotSet in the same update.
                    Me.Fields("CollectedTime") = DateTime.Now
                    Me.Fields("StatusCode") = cKioskOrdersRec.eStatusCode.eOrderCanceled
                    Me.Fields("KPStatus") = cKioskOrdersRec.eKPSendStatus.eNotSet
                    If Me.Update() = True Then
                        objResults.m_eStatus = cKioskOrdersRec.eStatusCode.eOrderCanceled
                    Else
                        objResults.m_bError = True
                        objResults.m_szError = "Failed To Cancel Order"
                    End If
                Else
                    objResults.m_bError = True
                    objResults.m_szError = "Order Status " & cKioskOrdersRec.GetStatusString(Me.IntValue("StatusCode"))
                End If
            Else
                objResults.m_bError = True
                objResults.m_szError = "Order Not Found"
            End If
        Else
            objResults.m_bError = True
            objResults.m_szError = "Failed to open orders table " & Me.GetLastError.Description
        End If
        Me.Close()
        Return objResults
    End Function
    ''' <summary>
    ''' Sets StatusCode to eNewStatus on the matching row. Asking for the status the row already has
    ''' is treated as an error and reports the current status, e.g. setting Paid on a paid order
    ''' gives "Order Status Paid". A failed Update reports the same text CancelOrder uses.
    ''' </summary>
    Public Function UpdateOrderStatus(ByVal szOrderRef As String, _
                                      ByVal szKioskID As String, _
                                      ByVal eNewStatus As cKioskOrdersRec.eStatusCode) As cSetOrderStatusResult
        Dim objResults As New cSetOrderStatusResult
        If Me.Open("Select * From " & Me.TableName & " Where KioskOrderRef='" & SqlText(szOrderRef) & "' AND KioskID='" & SqlText(szKioskID) & "'", False) Then
            If Me.EOF = False Then
                If Me.IntValue("StatusCode") <> eNewStatus Then
                    Me.Edit()
                    Me.Fields("StatusCode") = eNewStatus
                    If Me.Update() = False Then
                        objResults.m_bError = True
                        objResults.m_szError = "Failed To Cancel Order"
                    End If
                Else
                    objResults.m_bError = True
                    objResults.m_szError = "Order Status " & cKioskOrdersRec.GetStatusString(Me.IntValue("StatusCode"))
                End If
            Else
                objResults.m_bError = True
                objResults.m_szError = "Order Not Found"
            End If
        Else
            objResults.m_bError = True
            objResults.m_szError = "Failed to open orders table " & Me.GetLastError.Description
        End If
        Me.Close()
        Return objResults
    End Function

    ''' <summary>
    ''' Returns False alike for a failed open, a missing row or a failed update, with no further
    ''' detail, so callers cannot tell these cases apart. The value is written without a
    ''' DataHasChanged check, so Update runs even when BillNo is unchanged.
    ''' </summary>
    Public Function UpdateBillNo(ByVal objKioskOrder As cKioskOrdersRec) As Boolean
        Dim bResults As Boolean = False
        If Me.Open("Select * From " & Me.TableName & " Where KioskOrderRef='" & SqlText(objKioskOrder.KioskOrderRef) & "' AND KioskID='" & SqlText(objKioskOrder.KioskID) & "'", False) Then
            If Me.EOF = False Then
                Me.Edit()
                Me.Fields("BillNo") = objKioskOrder.BillNo
                bResults = Me.Update()
            End If
        End If
        Me.Close()
        Return bResults
    End Function
    ''' <summary>
    ''' Same lookup and Boolean outcome as UpdateBillNo, writing only the KPStatus column from
    ''' m_eKPStatus.
    ''' </summary>
    Public Function UpdateKPStatus(ByVal objKioskOrder As cKioskOrdersRec) As Boolean
        Dim bResults As Boolean = False
        If Me.Open("Select * From " & Me.TableName & " Where KioskOrderRef='" & SqlText(objKioskOrder.KioskOrderRef) & "' AND KioskID='" & SqlText(objKioskOrder.KioskID) & "'", False) Then
            If Me.EOF = False Then
                Me.Edit()
                Me.Fields("KPStatus") = objKioskOrder.m_eKPStatus
                bResults = Me.Update()
            End If
        End If
        Me.Close()
        Return bResults
    End Function
    ''' <summary>
    ''' Vouchers come in with a Precalc before the vouchers are actually processed. This function
    ''' builds the ApplyItems for a given discount so the voucher can be confirmed.
    ''' </summary>
    Public Shared Function GetApplyItems(szDiscountID As String, objKioskOrder As cKioskOrdersRec, dTotalDiscount As Double) As cTransaction.cApplyDiscItem()
        Dim arrResults() As cTransaction.cApplyDiscItem = Nothing
        ' A Nothing or empty discount ID skips all work and returns Nothing, as does an order with
        ' no item carrying that promo reference.
        If szDiscountID IsNot Nothing AndAlso szDiscountID.Length > 0 Then
            Dim dTotalItemAmounts As Double = 0.0
            If objKioskOrder.m_arrItems IsNot Nothing Then
                ' Only top-level items and their direct sub-items are scanned; deeper nesting is
                ' not visited. An item matches when its m_szPromoRef equals the discount ID, and
                ' each match adds its m_dPrice to the gross total used for the spread.
                For Each objItem As cKioskOrdersRec.cKioskOrderItem In objKioskOrder.m_arrItems
                    Dim iLastItem As Integer
                    If objItem.m_szPromoRef = szDiscountID Then
                        If arrResults Is Nothing Then
                            iLastItem = 0
                        Else
                            iLastItem = arrResults.Length
                        End If
                        ' The array grows by one slot per match, so entries follow scan order: a
                        ' top-level item first, then its matching sub-items. The last entry is
                        ' therefore the last match in that order.
                        ReDim Preserve arrResults(iLastItem)
                        arrResults(iLastItem) = New cTransaction.cApplyDiscItem
                        arrResults(iLastItem).m_lLineKey = objItem.m_lTransLineKey
                        arrResults(iLastItem).m_dItemDisc = 0
                        arrResults(iLastItem).m_dOriginalGross = objItem.m_dPrice
                        dTotalItemAmounts = dTotalItemAmounts + objItem.m_dPrice
                    End If
                    If objItem.m_arrItems IsNot Nothing Then
                        For Each objSubitem As cKioskOrdersRec.cKioskOrderItem In objItem.m_arrItems
                            If objSubitem.m_szPromoRef = szDiscountID Then
                                If arrResults Is Nothing Then
                                    iLastItem = 0
                                Else
                                    iLastItem = arrResults.Length
                                End If
                                ReDim Preserve arrResults(iLastItem)
                                arrResults(iLastItem) = New cTransaction.cApplyDiscItem
                                arrResults(iLastItem).m_lLineKey = objSubitem.m_lTransLineKey
                                arrResults(iLastItem).m_dItemDisc = 0
                                arrResults(iLastItem).m_dOriginalGross = objSubitem.m_dPrice
                                dTotalItemAmounts = dTotalItemAmounts + objSubitem.m_dPrice
                            End If
                        Next
                    End If
                Next
            End If
            If arrResults IsNot Nothing Then
                Dim dPerc As Double
                ' The total is negated so the amount to spread becomes positive. For example, a
                ' dTotalDiscount of -3.00 gives 3.00, and dRemain below starts at the same 3.00.
                Dim dAllocateDiscountDec As Decimal = dTotalDiscount * -1
                Dim dAllocateDiscount As Double = dTotalDiscount

                ' dPerc is the discount per unit of gross price. For 3.00 spread over items of
                ' 10.00 and 5.00 it is 3.00 / 15.00 = 0.2. A zero gross total sets it to 1, so
                ' each entry's share would equal its full price before clamping.
                If dTotalItemAmounts <> 0 Then
                    dPerc = Decimal.ToDouble(dAllocateDiscountDec) / dTotalItemAmounts
                Else
                    dPerc = 1
                End If

                Dim dRemain As Decimal
                dRemain = dAllocateDiscount * -1

                Dim objApplyDiscItem As cTransaction.cApplyDiscItem
                Dim dItemDisc As Double
                For iSubItem = 0 To arrResults.Length - 1
                    objApplyDiscItem = arrResults(iSubItem)
                    ' The last entry takes whatever is left instead of a computed share, so
                    ' rounding differences end there and the shares add up exactly to the total.
                    ' With the numbers above, the 10.00 item gets 2.00 and the 5.00 item gets the
                    ' remaining 1.00.
                    If iSubItem = arrResults.Length - 1 Then
                        dItemDisc = dRemain
                    Else
                        dItemDisc = objApplyDiscItem.m_dOriginalGross * dPerc
                        dItemDisc = cUtilities.RoundUp(dItemDisc, 2)
                    End If
                    ' Clamping stops rounding up from handing out more than remains, so no single
                    ' share can exceed the undistributed amount.
                    If dItemDisc > dRemain Then
                        dItemDisc = dRemain
                    End If
                    ' Shares are stored negative, matching how discounts are held elsewhere in
                    ' this file, e.g. 2.00 is stored as -2.00.
                    objApplyDiscItem.m_dItemDisc = dItemDisc * -1
                    dRemain = dRemain - dItemDisc
                    ' Once nothing remains, the loop stops early and any later entries keep the
                    ' m_dItemDisc of 0 they were created with.
                    If dRemain = 0 Then
                        Exit For
                    End If
                Next
            End If
        End If
        Return arrResults
    End Function

    ''' <summary>
    ''' One kiosk order held in memory together with its item, tender, tip, discount, service
    ''' charge, tax and voucher lists. Each list is Nothing until its first element is added. It
    ''' also serves as an IComparer so order lists can be sorted by order time.
    ''' </summary>
    Public Class cKioskOrdersRec
        Implements IComparer


        Public m_lID As Long
        Private m_szKioskID As String
        Private m_iTableNo As Integer
        Private m_lBillNo As Long
        Private m_szVersion As String
        ''' <summary>
        ''' Chooses the reply layout in JsonResponse. It is set only through the Version property,
        ''' since DecodeJson stores the header version text in m_szVersion instead.
        ''' </summary>
        Private m_eVersion As cInterfaces.cAcrelecKioskInterface.eVersion
        Private m_eKioskLocation As eKioskLocation
        Private m_szKioskOrderRef As String

        ''' <summary>
        ''' The value "-1" switches JsonResponse to its short reply form, which carries only the
        ''' identifying fields and the reason.
        ''' </summary>
        Public m_szOrderID As String
        Public m_szReason As String = ""
        Public m_szTableServiceNumber As String = ""
        Public m_szELog As String = ""
        Public m_szReceipt As String = ""
        Public m_eFunctionNumber As eFunctionIds
        Public m_dtBusinessDate As DateTime
        Public m_dtEventTime As DateTime
        Public m_dtOrderTime As DateTime
        Public m_eStatusCode As cKioskOrders.cKioskOrdersRec.eStatusCode
        Public m_szOrderPOSNumber As String = ""
        Public m_dtKPPrintTime As DateTime
        Public m_dtCollectionTime As DateTime
        Public m_dCookingTimeMins As Double
        Public m_eOrderType As cTransaction.eNumWebOrderType
        Public m_eKPStatus As eKPSendStatus
        Public m_eTrackType As cTransaction.eTrackType
        Public m_lTrackOffset As Long
        Public m_iTerminalNo As Integer
        Public m_szIntegratorId As String = ""
        Public m_szDisplayOrderID As String = ""
        Public m_szStatusDetail As String
        Public m_szTrackGUID As String
        ''' <summary>
        ''' Held as arrays that stay Nothing when empty rather than zero-length, so every reader
        ''' checks for Nothing before looping.
        ''' </summary>
        Public m_arrItems() As cKioskOrderItem
        Public m_arrTaxItems() As cKioskTaxItem
        Public m_arrTenderItems() As cKioskOrderTenderItem
        Public m_arrTipsItems() As cKioskOrderTenderItem

        ''' <summary>
        ''' After DiscountItem.Decode the amounts in this list are negative, and the totals and
        ''' replies negate them back to positive cents.
        ''' </summary>
        Public m_arrDiscounts() As cKioskOrderDiscountItem
        Public m_arrServiceChargeItems() As cKioskOrderTenderItem
        Public m_arrVoucherItems() As cKioskOrderVoucherItem

        ''' <summary>
        ''' Filled by DecodeJson from cent values divided by 100. m_dDiscountTotal is also negated
        ''' there, so Validate can compare it with the summed discount items.
        ''' </summary>
        Private m_dServiceCharge As Double
        Private m_dTenderTotal As Double
        Private m_dTenderPaid As Double
        Private m_dDiscountTotal As Double
        Public m_dtCollectedTime As DateTime
        Public m_bIsNewOrder As Boolean
        Public m_bIsTenderOrder As Boolean
        Public m_bIsExistingOrder As Boolean
        Public m_dOrderAmount As Double

        ''' <summary>
        ''' Written into the Totals section of the reply exactly as stored, with no scaling, unlike
        ''' the list amounts that are multiplied by 100.
        ''' </summary>
        Public m_lTotals_AmountPaid As Long
        Public m_lTotals_AmountDue As Long

        Public m_iOnEcr As Integer

        Public Enum eKioskLocation
            eEatIn = 0
            eTakeOut = 1
        End Enum
        Public Enum eKPSendStatus
            eNotSet = 0
            eSent = 1
            ePending = 2
            eNothingToSend = 3
        End Enum
        Public ReadOnly Property IsOpen() As Boolean
            Get
                If m_eStatusCode = eStatusCode.eOrderStarted Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' Rebuilds the discount and service charge lists from the transaction's uncorrected
        ''' adjustment lines, discarding whatever those lists held before. Passing Nothing just
        ''' empties both lists.
        ''' </summary>
        Public Sub ClearAdjustments(objTrans As cTransaction)
            If m_arrDiscounts IsNot Nothing Then
                m_arrDiscounts = Nothing
            End If
            If m_arrServiceChargeItems IsNot Nothing Then
                m_arrServiceChargeItems = Nothing
            End If
            If objTrans IsNot Nothing Then
                ' Service charge lines become service charge entries carrying the line offset as
                ' media ID; every other adjustment becomes a discount entry named after the line
                ' description.
                Dim arrAdjustments As ArrayList = objTrans.GetLineItemsNotCorrected(cTransItem.eLineTypes.eAdjustment)
                If arrAdjustments.Count > 0 Then
                    For Each objLine As cTransItem In arrAdjustments
                        If objLine.IsServiceCharge Then
                            Dim objServiceCharge As New cKioskOrderTenderItem
                            objServiceCharge.m_bIsServiceCharge = True
                            ' TotalValue is copied as it is, with no sign change or cent scaling,
                            ' unlike DiscountItem.Decode, which negates incoming amounts.
                            objServiceCharge.m_dAmount = objLine.TotalValue
                            objServiceCharge.m_lMediaID = objLine.Offset
                            objServiceCharge.m_szRef = ""
                            AddServiceChargeItem(objServiceCharge)
                        Else
                            Dim objDiscount As New cKioskOrderDiscountItem
                            objDiscount.m_dAmount = objLine.TotalValue
                            objDiscount.m_lDiscountID = objLine.Offset
                            objDiscount.m_szRef = ""
                            objDiscount.m_szDiscountName = objLine.Description
                            AddDiscountItem(objDiscount)
                        End If
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Converts the negative discount amounts into a positive cent total. For example, entries
        ''' of -1.50 and -0.25 give 150 + 25 = 175. CLng rounds the running sum to a whole number at
        ''' each step.
        ''' </summary>
        Public ReadOnly Property DiscountTotal As Long
            Get
                Dim lTotal As Long = 0
                If m_arrDiscounts IsNot Nothing Then
                    For Each objDisc As cKioskOrdersRec.cKioskOrderDiscountItem In m_arrDiscounts
                        lTotal = CLng(lTotal + objDisc.m_dAmount * -1 * 100)
                    Next
                End If
                Return lTotal
            End Get
        End Property
        ''' <summary>
        ''' Sums service charge amounts into cents without any sign change, e.g. a single 2.50
        ''' charge gives 250.
        ''' </summary>
        Public ReadOnly Property ServiceChargeTotal As Long
            Get
                Dim lTotal As Long = 0
                If m_arrServiceChargeItems IsNot Nothing Then
                    For Each objCharge As cKioskOrdersRec.cKioskOrderTenderItem In m_arrServiceChargeItems
                        lTotal = CLng(lTotal + objCharge.m_dAmount * 100)
                    Next
                End If
                Return lTotal
            End Get
        End Property
        Public ReadOnly Property TenderTotal As Long
            Get
                Dim lTotal As Long = 0
                If m_arrTenderItems IsNot Nothing Then
                    For Each objTender As cKioskOrdersRec.cKioskOrderTenderItem In m_arrTenderItems
                        lTotal = CLng(lTotal + objTender.m_dAmount * 100)
                    Next
                End If
                Return lTotal
            End Get
        End Property
        Public ReadOnly Property PaidTotal As Long
            Get
                Dim lTotal As Long = 0
                If m_arrTenderItems IsNot Nothing Then
                    For Each objTender As cKioskOrdersRec.cKioskOrderTenderItem In m_arrTenderItems
                        lTotal = CLng(lTotal + objTender.m_dAmount * 100)
                    Next
                End If
                Return lTotal
            End Get
        End Property
        ''' <summary>
        ''' Tax amounts are already integers as received, so they are added without scaling.
        ''' </summary>
        Public ReadOnly Property TotalTax As Long
            Get
                Dim lTotal As Long = 0
                If m_arrTaxItems IsNot Nothing Then
                    For Each objTax As cKioskOrdersRec.cKioskTaxItem In m_arrTaxItems
                        lTotal = lTotal + objTax.m_iTaxAmount
                    Next
                End If
                Return lTotal
            End Get
        End Property

        ''' <summary>
        ''' Sets bError and szError when the discount item amounts do not add up to the discount
        ''' total, or when an item's POS PLU is not in the PLU cache. Orders with no items are not
        ''' checked at all.
        ''' </summary>
        Public Sub Validate(ByRef bError As Boolean, ByRef szError As String)
            If m_arrItems IsNot Nothing Then
                Dim rst As New cPlu

                Dim dItemDiscountTotal As Decimal = 0
                If m_arrDiscounts IsNot Nothing Then
                    For Each objDiscount As cKioskOrdersRec.cKioskOrderDiscountItem In m_arrDiscounts
                        dItemDiscountTotal = dItemDiscountTotal + objDiscount.m_dAmount
                    Next
                End If
                ' Both sides carry the same negative sign after decoding. For example, a header
                ' total of 1800 and one item of 1800 both become -18.00 and pass; any cent of
                ' difference fails.
                If dItemDiscountTotal <> m_dDiscountTotal Then
                    bError = True
                    szError = "Discounts.Total " & m_dDiscountTotal & " <> Discounts.DiscountItem " & dItemDiscountTotal
                End If
                ' A True value passed in, or one set by the discount check, skips the PLU check,
                ' so callers start with bError False.
                If bError = False Then
                    For Each objItem As cKioskOrdersRec.cKioskOrderItem In m_arrItems
                        ' Only top-level items are looked up, using PosPLU rather than the raw ID,
                        ' and the method returns at the first PLU missing from the cache.
                        If rst.FindCache(objItem.PosPLU) Is Nothing Then
                            bError = True
                            szError = "PLU " & objItem.PosPLU & " Does Not Exist"
                            Exit Sub
                        End If
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Returns True only when item and sub-item prices plus tips, service charges and the
        ''' discount item amounts (held negative), minus tender amounts, come to exactly zero. The sums are
        ''' Decimal with no tolerance, so a one-cent difference gives False.
        ''' </summary>
        Public Function OrderPayMatch() As Boolean
            Dim dOrderTotal As Decimal, dDiscountTotal As Decimal, dTenderItemTotal As Decimal, dTipsItemTotal As Decimal
            Dim dItemDiscountTotal As Decimal = 0, dServiceCharge As Decimal = 0

            If m_arrTenderItems IsNot Nothing Then
                For Each objTender As cKioskOrdersRec.cKioskOrderTenderItem In m_arrTenderItems
                    dTenderItemTotal = dTenderItemTotal + objTender.m_dAmount
                Next
            End If
            If m_arrDiscounts IsNot Nothing Then
                For Each objDiscount As cKioskOrdersRec.cKioskOrderDiscountItem In m_arrDiscounts
                    dItemDiscountTotal = dItemDiscountTotal + objDiscount.m_dAmount
                Next
            End If
            If m_arrItems IsNot Nothing Then
                For Each objItem As cKioskOrdersRec.cKioskOrderItem In m_arrItems
                    dOrderTotal = dOrderTotal + objItem.m_dPrice
                    If objItem.m_arrItems IsNot Nothing Then
                        For Each objSubItem As cKioskOrdersRec.cKioskOrderItem In objItem.m_arrItems
                            dOrderTotal = dOrderTotal + objSubItem.m_dPrice
                        Next
                    End If
                Next
            End If
            If m_arrTipsItems IsNot Nothing Then
                For Each objTip As cKioskOrdersRec.cKioskOrderTenderItem In m_arrTipsItems
                    dTipsItemTotal = dTipsItemTotal + objTip.m_dAmount
                Next
            End If
            If m_arrServiceChargeItems IsNot Nothing Then
                For Each objTip As cKioskOrdersRec.cKioskOrderTenderItem In m_arrServiceChargeItems
                    dServiceCharge = dServiceCharge + objTip.m_dAmount
                Next
            End If

            ' Tax items, voucher items and item remarks take no part in this balance, so a
            ' mismatch only in those lists still gives True.
            Dim dDiff As Decimal = dOrderTotal + dDiscountTotal + dTipsItemTotal + dServiceCharge + dItemDiscountTotal - dTenderItemTotal
            If dDiff <> 0 Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Enum eStatusCode
            eOrderStarted = 0
            eOrderRefresh = 1
            eOrderTotalized = 2
            eOrderPaid = 3
            ''4 does not exist (ord status F9=4) orders with this status should be allowed.
            '5 = Variety, not an order, does not have status.
            eOrderCanceled = 6
            eOrderReadyToCollect = 24
            eOrderCollected = 25
        End Enum
        Public Enum eFunctionIds
            CompleteOrder = 3
            OpenOrder = 4
            Tender = 5
            CancelVoid = 6
            PreCalculate = 33
        End Enum
        Public Property KioskLocation As eKioskLocation
            Get
                Return m_eKioskLocation
            End Get
            Set(eKioskLocation As eKioskLocation)
                m_eKioskLocation = eKioskLocation
            End Set
        End Property

        Public Property TableNo As Integer
            Get
                Return m_iTableNo
            End Get
            Set(value As Integer)
                m_iTableNo = value
            End Set
        End Property
        ''' <summary>
        ''' Returns an empty string when no display ID has been set, since DecodeJson and
        ''' InitFromDataBase can leave the field as Nothing.
        ''' </summary>
        Public Property DisplayOrderNo() As String
            Get
                If m_szDisplayOrderID Is Nothing Then Return ""
                Return m_szDisplayOrderID
            End Get
            Set(value As String)
                m_szDisplayOrderID = value
            End Set
        End Property
        Public Property BillNo As Long
            Get
                Return m_lBillNo
            End Get
            Set(value As Long)
                m_lBillNo = value
            End Set
        End Property
        ''' <summary>
        ''' Each Add method grows its array by exactly one slot with ReDim Preserve and stores the
        ''' object at the end, keeping insertion order; a Nothing array becomes a one-element array.
        ''' Objects are stored as given, with no check for Nothing or duplicates.
        ''' </summary>
        Public Sub AddTaxItem(ByVal objItem As cKioskTaxItem)
            Dim iLast As Integer
            If m_arrTaxItems Is Nothing Then iLast = 0 Else iLast = m_arrTaxItems.Length
            ReDim Preserve m_arrTaxItems(iLast)
            m_arrTaxItems(iLast) = objItem
        End Sub
        Public Sub AddTipsItem(ByVal objItem As cKioskOrderTenderItem)
            Dim iLast As Integer
            If m_arrTipsItems Is Nothing Then iLast = 0 Else iLast = m_arrTipsItems.Length
            ReDim Preserve m_arrTipsItems(iLast)
            m_arrTipsItems(iLast) = objItem
        End Sub
        Public Sub AddVoucherItem(ByVal objItem As cKioskOrderVoucherItem)
            Dim iLast As Integer
            If m_arrVoucherItems Is Nothing Then iLast = 0 Else iLast = m_arrVoucherItems.Length
            ReDim Preserve m_arrVoucherItems(iLast)
            m_arrVoucherItems(iLast) = objItem

        End Sub
        ''' <summary>
        ''' Forces the service charge flag on every entry added here, so a tender item passed in
        ''' ends up marked as a service charge.
        ''' </summary>
        Public Sub AddServiceChargeItem(ByVal objItem As cKioskOrderTenderItem)
            Dim iLast As Integer
            If m_arrServiceChargeItems Is Nothing Then iLast = 0 Else iLast = m_arrServiceChargeItems.Length
            objItem.m_bIsServiceCharge = True
            ReDim Preserve m_arrServiceChargeItems(iLast)
            m_arrServiceChargeItems(iLast) = objItem
        End Sub
        Public Sub AddDiscountItem(ByVal objItem As cKioskOrderDiscountItem)
            Dim iLast As Integer
            If m_arrDiscounts Is Nothing Then iLast = 0 Else iLast = m_arrDiscounts.Length
            ReDim Preserve m_arrDiscounts(iLast)
            m_arrDiscounts(iLast) = objItem

        End Sub
        Public Sub AddTenderItem(ByVal objItem As cKioskOrderTenderItem)
            Dim iLast As Integer
            If m_arrTenderItems Is Nothing Then iLast = 0 Else iLast = m_arrTenderItems.Length
            ReDim Preserve m_arrTenderItems(iLast)
            m_arrTenderItems(iLast) = objItem

        End Sub
        Public Sub AddItem(ByVal objItem As cKioskOrderItem)
            Dim iLast As Integer
            If m_arrItems Is Nothing Then iLast = 0 Else iLast = m_arrItems.Length
            ReDim Preserve m_arrItems(iLast)
            m_arrItems(iLast) = objItem

        End Sub
        ''' <summary>
        ''' Builds the reply by string concatenation. The V2 layout nests everything under DOTOrder
        ''' and Order and includes the item, discount, service charge and tender lists; any other
        ''' version gives a flat Order object with only identifiers, reason, receipt and totals. The
        ''' fourth argument to AddJSONField is True for fields that are followed by another and
        ''' False for the last one, which is why later sections prepend ", ".
        ''' </summary>
        Public ReadOnly Property JsonResponse() As String
            Get
                Dim szResults As String = ""
                If m_eVersion = cInterfaces.cAcrelecKioskInterface.eVersion.eV2 Then
                    szResults = szResults & "{"
                    szResults = szResults & cUtilities.AddJSONStartObject("DOTOrder") & vbLf
                    szResults = szResults & cUtilities.AddJSONStartObject("Order") & vbLf
                    ' Short form for a refused or rejected order: only OrderID, RefInt, EventTime
                    ' and Reason are returned.
                    If m_szOrderID = "-1" Then
                        szResults = szResults & cUtilities.AddJSONField("OrderID", m_szOrderID, True, True)
                        szResults = szResults & cUtilities.AddJSONField("RefInt", m_szKioskOrderRef, True, True)
                        szResults = szResults & cUtilities.AddJSONField("EventTime", cUtilities.ShortDateString(m_dtEventTime, True), True, True)
                        szResults = szResults & cUtilities.AddJSONField("Reason", m_szReason, True, False)
                    Else
                        ' Enum values such as FunctionNumber, Location and Status are written as
                        ' their numeric codes.
                        szResults = szResults & cUtilities.AddJSONField("FunctionNumber", m_eFunctionNumber, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Location", m_eKioskLocation, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Status", m_eStatusCode, True, True)
                        szResults = szResults & cUtilities.AddJSONField("StatusDetail", m_szStatusDetail, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Kiosk", m_szKioskID, True, True)
                        szResults = szResults & cUtilities.AddJSONField("RefInt", m_szKioskOrderRef, True, True)
                        szResults = szResults & cUtilities.AddJSONField("OrderID", m_szOrderID, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Day", cUtilities.ShortDateString(m_dtBusinessDate, False), True, True)
                        szResults = szResults & cUtilities.AddJSONField("OrderTime", cUtilities.ShortDateString(m_dtOrderTime, True), True, True)
                        szResults = szResults & cUtilities.AddJSONField("OrderPOSNumber", m_szOrderPOSNumber, True, True)
                        szResults = szResults & cUtilities.AddJSONField("EventTime", cUtilities.ShortDateString(m_dtEventTime, True), True, True)
                        szResults = szResults & cUtilities.AddJSONField("Elog", m_szELog, True, True)
                        szResults = szResults & cUtilities.AddJSONField("TableServiceNumber", m_szTableServiceNumber, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Reason", m_szReason, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Receipt", m_szReceipt, True, False)
                        Dim szItems As String = ""
                        If m_arrItems IsNot Nothing Then
                            For Each objItem As cKioskOrderItem In m_arrItems
                                If szItems.Length > 0 Then szItems = szItems & ","
                                szItems = szItems & objItem.JsonResponse
                            Next
                        End If
                        If szItems.Length > 0 Then
                            ' The Items array is written only when at least one item exists, and
                            ' is joined with ", " because Receipt above is written as the final
                            ' field.
                            szResults = szResults & ", ""Items"": [" & szItems & "]"
                        End If
                        szItems = ""
                        If m_arrDiscounts IsNot Nothing Then
                            For Each objItem As cKioskOrderDiscountItem In m_arrDiscounts
                                If szItems.Length > 0 Then szItems = szItems & ","
                                szItems = szItems & objItem.JsonResponse
                            Next
                        End If
                        If szItems.Length > 0 Then
                            ' The Total field comes from DiscountTotal, so discounts go out as
                            ' positive cents, e.g. one -18.00 item gives 1800.
                            szResults = szResults & ", ""Discounts"": {"
                            szResults = szResults & cUtilities.AddJSONField("Total", DiscountTotal, True, True)
                            szResults = szResults & """DiscountItem"": [" & szItems & "]"
                            szResults = szResults & "}"
                        End If
                        szItems = ""
                        If m_arrServiceChargeItems IsNot Nothing Then
                            For Each objItem As cKioskOrderTenderItem In m_arrServiceChargeItems
                                If szItems.Length > 0 Then szItems = szItems & ","
                                szItems = szItems & objItem.JsonResponse
                            Next
                        End If
                        If szItems.Length > 0 Then
                            szResults = szResults & ", ""ServiceCharge"": {"
                            szResults = szResults & cUtilities.AddJSONField("Total", ServiceChargeTotal, True, True)
                            szResults = szResults & """ServiceItem"": [" & szItems & "]"
                            szResults = szResults & "}"
                        End If
                        szItems = ""
                        If m_arrTenderItems IsNot Nothing Then
                            For Each objItem As cKioskOrderTenderItem In m_arrTenderItems
                                If szItems.Length > 0 Then szItems = szItems & ","
                                szItems = szItems & objItem.JsonResponse
                            Next
                        End If
                        If szItems.Length > 0 Then
                            szResults = szResults & ", ""Tender"": {"
                            ' Total and Paid are both computed by summing the same tender list
                            ' into cents.
                            szResults = szResults & cUtilities.AddJSONField("Total", TenderTotal, True, True)
                            szResults = szResults & cUtilities.AddJSONField("Paid", PaidTotal, True, True)
                            szResults = szResults & """TenderItems"": [" & szItems & "]"
                            szResults = szResults & "}"
                        End If

                        szItems = ""
                        ' Tax entries are collected first but written only inside the Totals
                        ' object below, after AmountDue.
                        If m_arrTaxItems IsNot Nothing Then
                            If m_arrTaxItems IsNot Nothing Then
                                For Each objItem As cKioskOrdersRec.cKioskTaxItem In m_arrTaxItems
                                    If szItems.Length > 0 Then szItems = szItems & ","
                                    szItems = szItems & objItem.JsonResponse
                                Next
                            End If
                        End If
                        ' Totals is written even when no tax items exist, so the reply always
                        ' carries AmountPaid and AmountDue.
                        szResults = szResults & ", ""Totals"": {"
                        szResults = szResults & cUtilities.AddJSONField("AmountPaid", m_lTotals_AmountPaid, True, True)
                        szResults = szResults & cUtilities.AddJSONField("AmountDue", m_lTotals_AmountDue, True, False)
                        If szItems.Length > 0 Then
                            szResults = szResults & ", ""TaxItems"": {"
                            szResults = szResults & cUtilities.AddJSONField("Amount", TotalTax, False, True)
                            szResults = szResults & """TaxItem"": [" & szItems & "]"
                            szResults = szResults & "}"
                        End If
                        szResults = szResults & "}"
                    End If

                    ' These three braces close Order, DOTOrder and the outer object opened at the
                    ' start of the V2 branch, in that order.
                    szResults = szResults & "}" & vbLf
                    szResults = szResults & "}" & vbLf
                    szResults = szResults & "}" & vbLf
                Else
                    ' {  "Order": {    "OrderID": "-1",    "Kiosk": "62",    "RefInt": "Ref123",    "Reason": "FunctionNumber 04
                    ' OpenOrder to check the status.  New Order accepted and ready
                    If m_szOrderID = "-1" Then
                        szResults = szResults & "{"
                        szResults = szResults & cUtilities.AddJSONField("Order", "{", False, False)
                        szResults = szResults & cUtilities.AddJSONField("OrderID", m_szOrderID, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Kiosk", m_szKioskID, True, True)
                        szResults = szResults & cUtilities.AddJSONField("RefInt", m_szKioskOrderRef, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Reason", m_szReason, True, False)
                        szResults = szResults & "}" ' End of Order
                        szResults = szResults & "}"
                    Else
                        szResults = szResults & "{"
                        szResults = szResults & cUtilities.AddJSONField("Order", "{", False, False)
                        szResults = szResults & cUtilities.AddJSONField("OrderID", m_szOrderID, True, True)
                        szResults = szResults & cUtilities.AddJSONField("OrderPOSNumber", m_szOrderPOSNumber, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Kiosk", m_szKioskID, True, True)
                        szResults = szResults & cUtilities.AddJSONField("RefInt", m_szKioskOrderRef, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Reason", m_szReason, True, True)
                        szResults = szResults & cUtilities.AddJSONField("Receipt", m_szReceipt, True, True)
                        ' Totals is opened by writing "{" as the value of the Totals field, and is
                        ' closed further down after the optional tax block.
                        szResults = szResults & cUtilities.AddJSONField("Totals", "{", False, False)
                        szResults = szResults & cUtilities.AddJSONField("AmountPaid", m_lTotals_AmountPaid, False, True)
                        szResults = szResults & cUtilities.AddJSONField("AmountDue", m_lTotals_AmountDue, False, False)
                        ' Tax entries here are written inline as TaxID, TaxAmount and TaxRate,
                        ' which differ from the ID, Amount and TaxRate names that
                        ' cKioskTaxItem.JsonResponse produces for V2.
                        If m_arrTaxItems IsNot Nothing AndAlso m_arrTaxItems.Length > 0 Then
                            szResults = szResults & ","
                            szResults = szResults & cUtilities.AddJSONField("TaxItems", "{", False, False)

                            szResults = szResults & cUtilities.AddJSONField("Amount", TotalTax, False, True)
                            szResults = szResults & cUtilities.AddJSONField("TaxItem", "[", False, False)
                            Dim szTaxItems As String = String.Empty
                            For Each objItem As cKioskTaxItem In m_arrTaxItems
                                If szTaxItems.Length > 0 Then szTaxItems = szTaxItems & ","
                                szTaxItems = szTaxItems & "{"
                                szTaxItems = szTaxItems & cUtilities.AddJSONField("TaxID", objItem.m_lTaxID, False, True)
                                szTaxItems = szTaxItems & cUtilities.AddJSONField("TaxAmount", objItem.m_iTaxAmount, False, True)
                                szTaxItems = szTaxItems & cUtilities.AddJSONField("TaxRate", objItem.m_iTaxRate, False, False)
                                szTaxItems = szTaxItems & "}"
                            Next
                            szResults = szResults & szTaxItems
                            szResults = szResults & "]"
                            szResults = szResults & "}" ' close TaxItem
                        End If
                        ' Closes Totals, then Order, then the outer object, in the same order they
                        ' were opened.
                        szResults = szResults & "}"    ' close Totals
                        szResults = szResults & "}" ' close Order
                        szResults = szResults & "}"
                    End If

                End If
                Return szResults
            End Get

        End Property
        ''' <summary>
        ''' Reads either a yyMMdd or a yyMMddHHmmss digit string. Any other length leaves every part
        ''' at 0, and the invalid year 0 then yields DateTime.MinValue through the caught exception.
        ''' A Nothing argument throws at the Length check, and non-digit text makes CInt throw
        ''' before the Try is reached.
        ''' </summary>
        Public Function decodeDate(ByVal szDate As String) As DateTime
            Dim dtResults As DateTime
            Dim iDay, iMonth, iYear, iHour, iMin, iSec As Integer
            If szDate.Length = 6 Then
                iYear = CInt(Mid(szDate, 1, 2))
                iMonth = CInt(Mid(szDate, 3, 2))
                iDay = CInt(Mid(szDate, 5, 2))
                ' A two-digit year is always below 2000, so 2000 is always added; a 6-character
                ' string gives midnight on that day.
                If iYear < 2000 Then iYear = iYear + 2000
            ElseIf szDate.Length = 12 Then
                ' 150203103754
                iYear = CInt(Mid(szDate, 1, 2))
                iMonth = CInt(Mid(szDate, 3, 2))
                iDay = CInt(Mid(szDate, 5, 2))
                iHour = CInt(Mid(szDate, 7, 2))
                iMin = CInt(Mid(szDate, 9, 2))
                iSec = CInt(Mid(szDate, 11, 2))
                If iYear < 2000 Then iYear = iYear + 2000
            End If
            ' Impossible values, such as month 13 or day 32, are swallowed here and return
            ' DateTime.MinValue. Other properties detect that value by testing Year > 1900.
            Try
                dtResults = New DateTime(iYear, iMonth, iDay, iHour, iMin, iSec)
            Catch ex As Exception
            End Try
            Return dtResults
        End Function
        Public Property Version As cInterfaces.cAcrelecKioskInterface.eVersion
            Get
                Return m_eVersion
            End Get
            Set(eVersion As cInterfaces.cAcrelecKioskInterface.eVersion)
                m_eVersion = eVersion
            End Set
        End Property
        ''' <summary>
        ''' Fills this record from kiosk JSON. Lists are appended through the Add methods and not
        ''' cleared first, so decoding into the same instance twice duplicates every item, tender,
        ''' voucher, service charge and discount.
        ''' </summary>
        Public Sub DecodeJson(ByVal szAppPath As String, ByVal szJson As String)
            ' The raw JSON is logged before any parsing, so it is recorded even when decoding is
            ' skipped or throws.
            cLog.Log(szAppPath, cLog.eLogType.eAcrelic, szJson)

            Dim objReader As New cSimpleJSONRead(szJson)


            ' Nothing is decoded unless the order location is present, and in that case every
            ' field of the record stays as it was.
            If objReader.ISNull("DOTOrder.order.location") = False Then
                m_szVersion = objReader.Value("DOTOrder.Header.version")
                m_eKioskLocation = objReader.GetInteger("DOTOrder.order.location")
                m_eStatusCode = objReader.GetInteger("DOTOrder.order.status")
                m_szStatusDetail = objReader.Value("DOTOrder.order.statusdetail")
                m_szKioskID = objReader.Value("DOTOrder.order.Kiosk")
                m_iTableNo = objReader.GetInteger("DOTOrder.order.tableno")
                m_szKioskOrderRef = objReader.Value("DOTOrder.order.RefInt")
                m_szTableServiceNumber = objReader.Value("DOTOrder.order.TableServiceNumber")
                m_szELog = objReader.Value("DOTOrder.order.ELog")
                m_szOrderPOSNumber = objReader.Value("DOTOrder.order.OrderPOSNumber")
                m_szOrderID = objReader.Value("DOTOrder.order.OrderID")
                m_eFunctionNumber = objReader.GetInteger("DOTOrder.order.FunctionNumber")
                m_dtBusinessDate = decodeDate(objReader.Value("DOTOrder.order.Day"))
                m_dtOrderTime = decodeDate(objReader.Value("DOTOrder.order.OrderTime"))
                m_dtEventTime = decodeDate(objReader.Value("DOTOrder.order.EventTime"))
                m_szDisplayOrderID = objReader.Value("DOTOrder.order.DisplayOrderID")
                m_dtCollectionTime = cUtilities.DecodeDateString(objReader.Value("DOTOrder.order.OrderCollectionTime"))
                ' Money arrives as integer cents and is stored in currency units, e.g. a Tender
                ' total of 1250 becomes 12.50.
                m_dServiceCharge = objReader.GetDouble("DOTOrder.Order.ServiceCharge.total") / 100
                m_dTenderTotal = objReader.GetDouble("DOTOrder.Order.Tender.total") / 100
                m_dTenderPaid = objReader.GetDouble("DOTOrder.Order.Tender.paid") / 100
                m_dDiscountTotal = objReader.GetDouble("DOTOrder.Order.Discounts.Total") / 100

                ' These flags are assigned from the raw string value, so VB's string-to-Boolean
                ' conversion decides their value.
                m_bIsNewOrder = objReader.Value("DOTOrder.Order.IsNewOrder")
                m_bIsTenderOrder = objReader.Value("DOTOrder.Order.IsTenderOrder")
                m_bIsExistingOrder = objReader.Value("DOTOrder.Order.IsExistingOrder")

                m_dOrderAmount = objReader.GetDouble("DOTOrder.Order.OrderAmount") / 100

                ' The total is negated so that it carries the same sign that DiscountItem.Decode
                ' gives each discount entry, which Validate relies on when comparing the two.
                If m_dDiscountTotal <> 0 Then
                    m_dDiscountTotal = m_dDiscountTotal * -1  ' its negative 1800 for 18.00
                End If
                ' An m_iMaxArray of -1 means the array is empty. Each element is decoded by index
                ' into a new object and appended, and nested sub-items and remarks are handled
                ' recursively by cKioskOrderItem.Decode.
                Dim objItems As cSimpleJSONRead.cFieldRec = objReader.GetValue("DOTOrder.Order.items")
                If objItems IsNot Nothing AndAlso objItems.m_iMaxArray > -1 Then
                    Dim objColItems As cKioskOrdersRec.cKioskOrderItem
                    For iItem = 0 To objItems.m_iMaxArray
                        objColItems = New cKioskOrderItem
                        objColItems.Decode(objItems.m_szField, objReader, iItem)
                        Me.AddItem(objColItems)
                    Next
                End If
                objItems = objReader.GetValue("DOTOrder.Order.Tender.TenderItems")
                If objItems IsNot Nothing AndAlso objItems.m_iMaxArray > -1 Then
                    Dim objColItems As cKioskOrderTenderItem
                    For iItem = 0 To objItems.m_iMaxArray
                        objColItems = New cKioskOrderTenderItem
                        objColItems.Decode(objItems.m_szField, objReader, iItem)
                        Me.AddTenderItem(objColItems)
                    Next
                End If

                objItems = objReader.GetValue("DOTOrder.Order.Vouchers")  ' Only available after a Pre Calc
                If objItems IsNot Nothing AndAlso objItems.m_iMaxArray > -1 Then
                    Dim objColItems As cKioskOrderVoucherItem
                    For iItem = 0 To objItems.m_iMaxArray
                        objColItems = New cKioskOrderVoucherItem
                        objColItems.Decode(objItems.m_szField, objReader, iItem)
                        Me.AddVoucherItem(objColItems)
                    Next
                End If

                objItems = objReader.GetValue("DOTOrder.Order.ServiceCharge.ServiceItem")
                If objItems IsNot Nothing AndAlso objItems.m_iMaxArray > -1 Then
                    Dim objColItems As cKioskOrderTenderItem
                    For iItem = 0 To objItems.m_iMaxArray
                        objColItems = New cKioskOrderTenderItem
                        objColItems.Decode(objItems.m_szField, objReader, iItem)
                        Me.AddServiceChargeItem(objColItems)
                    Next
                End If
                objItems = objReader.GetValue("DOTOrder.Order.Discounts.DiscountItem")
                If objItems IsNot Nothing AndAlso objItems.m_iMaxArray > -1 Then
                    Dim objColItems As cKioskOrderDiscountItem
                    For iItem = 0 To objItems.m_iMaxArray
                        objColItems = New cKioskOrderDiscountItem
                        objColItems.Decode(objItems.m_szField, objReader, iItem)
                        Me.AddDiscountItem(objColItems)
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Gives the kitchen print state as text; a pending order with a future print time instead
        ''' shows the time left as hh:mm. A status value outside the four enum members keeps the
        ''' initial "Sent".
        ''' </summary>
        Public ReadOnly Property KPRemainTime() As String
            Get
                Dim szResults As String = "Sent"
                Select Case Me.m_eKPStatus
                    Case eKPSendStatus.eNotSet
                        szResults = ""
                    Case eKPSendStatus.ePending
                        szResults = "Pending"
                    Case eKPSendStatus.eSent
                        szResults = "Sent"
                    Case eKPSendStatus.eNothingToSend
                        szResults = "Nothing To Send"
                End Select
                ' A print time with Year 1900 or earlier counts as unset, and a time already
                ' passed leaves the text as "Pending".
                If m_eKPStatus = eKPSendStatus.ePending Then
                    If m_dtKPPrintTime.Year > 1900 Then
                        ' For example, a print time 90 minutes ahead gives "01:30". TimeSpan.Hours
                        ' excludes whole days, so a gap of 25 hours shows "01:00".
                        Dim tElapse As TimeSpan = m_dtKPPrintTime - DateTime.Now
                        If tElapse.TotalSeconds > 0 Then
                            szResults = tElapse.Hours.ToString.PadLeft(2, "0"c) & ":" & tElapse.Minutes.ToString.PadLeft(2, "0"c)
                        End If
                    End If
                End If
                Return szResults
            End Get
        End Property
        ''' <summary>
        ''' The ready-to-collect wording depends on the order type: delivery orders and in-store
        ''' table orders each get their own text. Codes outside the enum give an empty string.
        ''' </summary>
        Public ReadOnly Property StatusString() As String
            Get
                Select Case Me.m_eStatusCode
                    Case eStatusCode.eOrderStarted
                        ' Acrelec returns status 7 instead of 6 for cancel
                        Return "Started"
                    Case eStatusCode.eOrderRefresh
                        Return "Refresh"
                    Case eStatusCode.eOrderPaid
                        Return "Paid"
                    Case eStatusCode.eOrderTotalized
                        Return "Totalized"
                    Case eStatusCode.eOrderReadyToCollect
                        Select Case m_eOrderType
                            Case cTransaction.eNumWebOrderType.eDelivery
                                Return "Ready For Delivery"
                            Case cTransaction.eNumWebOrderType.eInStoreAtTable
                                Return "Send To Table"
                            Case Else
                                Return "Ready To Collect"
                        End Select
                    Case eStatusCode.eOrderCollected
                        Return "Complete"
                    Case eStatusCode.eOrderCanceled
                        Return "Canceled"
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Formats the given status but still takes the ready-to-collect wording from this record's
        ''' own order type.
        ''' </summary>
        Public ReadOnly Property StatusString(ByVal eStatus As eStatusCode) As String
            Get
                Select Case eStatus
                    Case eStatusCode.eOrderStarted
                        ' Acrelec returns status 7 instead of 6 for cancel
                        Return "Started"
                    Case eStatusCode.eOrderRefresh
                        Return "Refresh"
                    Case eStatusCode.eOrderPaid
                        Return "Paid"
                    Case eStatusCode.eOrderTotalized
                        Return "Totalized"
                    Case eStatusCode.eOrderReadyToCollect
                        Select Case m_eOrderType
                            Case cTransaction.eNumWebOrderType.eDelivery
                                Return "Ready For Delivery"
                            Case cTransaction.eNumWebOrderType.eInStoreAtTable
                                Return "Send To Table"
                            Case Else
                                Return "Ready To Collect"
                        End Select
                    Case eStatusCode.eOrderCollected
                        Return "Complete"
                    Case eStatusCode.eOrderCanceled
                        Return "Canceled"
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Shared form used by the recordset methods' error messages. It has no order-type wording,
        ''' and returns "Collected" where the instance properties return "Complete".
        ''' </summary>
        Public Shared Function GetStatusString(ByVal eStatus As eStatusCode) As String
            Select Case eStatus
                Case eStatusCode.eOrderStarted
                    ' Acrelec returns status 7 instead of 6 for cancel
                    Return "Started"
                Case eStatusCode.eOrderRefresh
                    Return "Refresh"
                Case eStatusCode.eOrderPaid
                    Return "Paid"
                Case eStatusCode.eOrderTotalized
                    Return "Totalized"
                Case eStatusCode.eOrderReadyToCollect
                    Return "Ready To Collect"
                Case eStatusCode.eOrderCollected
                    Return "Collected"
                Case eStatusCode.eOrderCanceled
                    Return "Canceled"
                Case Else
                    Return String.Empty
            End Select
        End Function
        ''' <summary>
        ''' Joins the getters, which turn Nothing into an empty string, e.g. reference A1 and kiosk
        ''' 7 give "A1:7".
        ''' </summary>
        Public ReadOnly Property KioskOrderRefAndKioskID() As String
            Get
                Return KioskOrderRef & ":" & KioskID
            End Get
        End Property
        ''' <summary>
        ''' Collection and delivery orders take precedence and add their time when one is set; other
        ''' orders are labeled by table number when it is above zero, and otherwise by order
        ''' reference.
        ''' </summary>
        Public ReadOnly Property OrderType() As String
            Get
                If m_eOrderType = cTransaction.eNumWebOrderType.eCollection Then
                    If m_dtCollectionTime.Year > 1900 Then
                        Return "Collection @ " & cUtilities.FormatDateTime(m_dtCollectionTime)
                    Else
                        Return "Collection"
                    End If
                ElseIf m_eOrderType = cTransaction.eNumWebOrderType.eDelivery Then
                    If m_dtCollectionTime.Year > 1900 Then
                        Return "Delivery @ " & cUtilities.FormatDateTime(m_dtCollectionTime)
                    Else
                        Return "Delivery"
                    End If
                ElseIf Me.TableNo > 0 Then
                    Return "Table " & Me.TableNo
                Else
                    Return "Order " & Me.KioskOrderRef
                End If
            End Get
        End Property
        Public Property KioskOrderRef As String
            Get
                If m_szKioskOrderRef Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szKioskOrderRef
                End If
            End Get
            Set(value As String)
                m_szKioskOrderRef = value
            End Set
        End Property

        Public Property KioskID As String
            Get
                If m_szKioskID Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szKioskID
                End If
            End Get
            Set(value As String)
                m_szKioskID = value
            End Set
        End Property

        ''' <summary>
        ''' Measures from the collected time once it is set, and from the order time otherwise. Only
        ''' the Hours and Minutes parts are shown, so 26 hours 10 minutes appears as "02:10".
        ''' </summary>
        Public ReadOnly Property Elapsed() As String
            Get
                Dim szResults As String, tElapse As TimeSpan
                If m_dtCollectedTime.Year > 1900 Then
                    tElapse = DateTime.Now - m_dtCollectedTime
                    szResults = tElapse.Hours.ToString.PadLeft(2, "0"c) & ":" & tElapse.Minutes.ToString.PadLeft(2, "0"c)
                Else
                    tElapse = DateTime.Now - m_dtOrderTime
                    szResults = tElapse.Hours.ToString.PadLeft(2, "0"c) & ":" & tElapse.Minutes.ToString.PadLeft(2, "0"c)
                End If
                Return szResults
            End Get
        End Property


        ''' <summary>
        ''' Copies the record into the recordset's current field buffer and calls Update. It does
        ''' not call Edit itself, so the caller must put the recordset into edit or add mode first.
        ''' ID and KPStatus are not written here; KPStatus is changed through UpdateKPStatus.
        ''' </summary>
        Public Function UpdateRecordSet(ByVal rst As cKioskOrders) As Boolean
            rst.Fields("KioskOrderRef") = m_szKioskOrderRef
            rst.Fields("KioskID") = m_szKioskID
            rst.Fields("BusinessDate") = m_dtBusinessDate
            rst.Fields("OrderTime") = m_dtOrderTime
            rst.Fields("StatusCode") = m_eStatusCode
            rst.Fields("TrackGUID") = m_szTrackGUID
            rst.Fields("CollectedTime") = m_dtCollectedTime
            rst.Fields("TableNo") = m_iTableNo
            rst.Fields("BillNo") = m_lBillNo
            rst.Fields("KPPrintTime") = m_dtKPPrintTime
            rst.Fields("CollectionTime") = m_dtCollectionTime
            rst.Fields("CookingTimeMins") = m_dCookingTimeMins
            rst.Fields("OrderType") = m_eOrderType

            rst.Fields("TrackType") = m_eTrackType
            rst.Fields("TerminalNo") = m_iTerminalNo
            rst.Fields("TrackOffset") = m_lTrackOffset
            rst.Fields("IntegratorId") = m_szIntegratorId
            rst.Fields("DisplayOrderID") = m_szDisplayOrderID
            Return rst.Update
        End Function
        ''' <summary>
        ''' Canceled and collected orders stay visible until three minutes after CollectedTime, e.g.
        ''' one collected at 12:00 is hidden from just after 12:03. Every other status, and any
        ''' order with no collected time after the year 2000, stays visible.
        ''' </summary>
        Public ReadOnly Property ShowOrder() As Boolean
            Get
                If m_dtCollectedTime.Year > 2000 Then
                    Select Case m_eStatusCode
                        Case eStatusCode.eOrderCanceled
                            Dim dtClose As DateTime = m_dtCollectedTime.AddMinutes(3)
                            If DateTime.Now > dtClose Then
                                Return False
                            Else
                                Return True
                            End If
                        Case eStatusCode.eOrderCollected
                            Dim dtClose As DateTime = m_dtCollectedTime.AddMinutes(3)
                            If DateTime.Now > dtClose Then
                                Return False
                            Else
                                Return True
                            End If
                        Case Else
                            Return True
                    End Select
                Else
                    Return True
                End If
            End Get
        End Property
        ''' <summary>
        ''' Reads the recordset's current row and covers every column UpdateRecordSet writes, plus
        ''' ID and KPStatus. The caller must have opened and positioned the recordset on a row
        ''' first.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal rst As cKioskOrders)
            m_lID = rst.LongValue("ID")
            m_szKioskOrderRef = rst.StringValue("KioskOrderRef")
            m_szKioskID = rst.StringValue("KioskID")
            m_dtBusinessDate = rst.DateValue("BusinessDate")
            m_dtOrderTime = rst.DateValue("OrderTime")
            m_dtCollectedTime = rst.DateValue("CollectedTime")
            m_eStatusCode = rst.IntValue("StatusCode")
            m_szTrackGUID = rst.StringValue("TrackGUID")
            m_iTableNo = rst.IntValue("TableNo")
            m_lBillNo = rst.LongValue("BillNo")
            m_dtKPPrintTime = rst.DateValue("KPPrintTime")
            m_dtCollectionTime = rst.DateValue("CollectionTime")
            m_dCookingTimeMins = rst.DoubleValue("CookingTimeMins")
            m_eOrderType = rst.IntValue("OrderType")
            m_eKPStatus = rst.IntValue("KPStatus")
            m_iTerminalNo = rst.IntValue("TerminalNo")
            m_eTrackType = rst.IntValue("TrackType")
            m_lTrackOffset = rst.LongValue("TrackOffset")
            m_szIntegratorId = rst.StringValue("IntegratorId")
            m_szDisplayOrderID = rst.StringValue("DisplayOrderID")
        End Sub
        ''' <summary>
        ''' Writes one line of fields separated by ChrW(31), each followed by that separator and the
        ''' whole line ending in vbLf. The field positions must match the indexes that
        ''' DecodeTrackInfoReply reads. Position 0 is the marker H, 1 to 3 are ID, reference and
        ''' kiosk, then come three date groups of six parts (day, month, year, hour, minute, second)
        ''' at 4, 10 and 18, with the status and GUID between them.
        ''' </summary>
        Public Function TrackInfoReply() As String
            Dim szResults As String = String.Empty
            Dim szItem As String = String.Empty
            szItem = szItem & "H" & ChrW(31)
            szItem = szItem & m_lID & ChrW(31)
            szItem = szItem & m_szKioskOrderRef & ChrW(31)
            szItem = szItem & m_szKioskID & ChrW(31)
            szItem = szItem & m_dtBusinessDate.Day & ChrW(31)
            szItem = szItem & m_dtBusinessDate.Month & ChrW(31)
            szItem = szItem & m_dtBusinessDate.Year & ChrW(31)
            szItem = szItem & m_dtBusinessDate.Hour & ChrW(31)
            szItem = szItem & m_dtBusinessDate.Minute & ChrW(31)
            szItem = szItem & m_dtBusinessDate.Second & ChrW(31)
            szItem = szItem & m_dtOrderTime.Day & ChrW(31)
            szItem = szItem & m_dtOrderTime.Month & ChrW(31)
            szItem = szItem & m_dtOrderTime.Year & ChrW(31)
            szItem = szItem & m_dtOrderTime.Hour & ChrW(31)
            szItem = szItem & m_dtOrderTime.Minute & ChrW(31)
            szItem = szItem & m_dtOrderTime.Second & ChrW(31)
            szItem = szItem & m_eStatusCode & ChrW(31)
            szItem = szItem & m_szTrackGUID & ChrW(31)
            szItem = szItem & m_dtCollectedTime.Day & ChrW(31)
            szItem = szItem & m_dtCollectedTime.Month & ChrW(31)
            szItem = szItem & m_dtCollectedTime.Year & ChrW(31)
            szItem = szItem & m_dtCollectedTime.Hour & ChrW(31)
            szItem = szItem & m_dtCollectedTime.Minute & ChrW(31)
            szItem = szItem & m_dtCollectedTime.Second & ChrW(31)
            szItem = szItem & m_iTableNo & ChrW(31)
            szItem = szItem & m_lBillNo & ChrW(31)
            ' These two dates are sent as tick counts rather than split into six parts, and
            ' DecodeTrackInfoReply rebuilds them with DateFromTicks.
            szItem = szItem & m_dtKPPrintTime.Ticks & ChrW(31)
            szItem = szItem & m_dtCollectionTime.Ticks & ChrW(31)
            szItem = szItem & m_dCookingTimeMins & ChrW(31)
            szItem = szItem & m_eOrderType & ChrW(31)
            szItem = szItem & m_eKPStatus & ChrW(31)
            szItem = szItem & m_eTrackType & ChrW(31)
            szItem = szItem & m_iTerminalNo & ChrW(31)
            szItem = szItem & m_lTrackOffset & ChrW(31)
            szItem = szItem & m_szIntegratorId & ChrW(31)
            szItem = szItem & m_szDisplayOrderID & ChrW(31)

            If szItem.Length > 0 Then
                szResults = szItem & vbLf
            End If
            Return szResults
        End Function
        Public ReadOnly Property OrderTimeString() As String
            Get
                Return m_dtOrderTime.Hour.ToString.PadLeft(2, "0"c) & m_dtOrderTime.Minute.ToString.PadLeft(2, "0"c)
            End Get
        End Property
        ''' <summary>
        ''' Reverses TrackInfoReply by field position. Fields past index 35, including the trailing
        ''' vbLf piece after the final separator, are ignored.
        ''' </summary>
        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim szItems() As String = Split(szData, ChrW(31))
            Dim iDay As Integer, iMonth As Integer, iYear As Integer, iHour As Integer
            Dim iMin As Integer, iSec As Integer

            Dim iDay2 As Integer, iMonth2 As Integer, iYear2 As Integer, iHour2 As Integer
            Dim iMin2 As Integer, iSec2 As Integer

            Dim iDay3 As Integer, iMonth3 As Integer, iYear3 As Integer, iHour3 As Integer
            Dim iMin3 As Integer, iSec3 As Integer

            For iloop = 0 To szItems.Length - 1
                ' An empty field is skipped, so the matching member keeps its previous value
                ' instead of being cleared.
                If szItems(iloop) IsNot Nothing AndAlso szItems(iloop).Length > 0 Then
                    Select Case iloop
                        Case 0
                        Case 1
                            m_lID = cUtilities.StringToLong(szItems(iloop))
                        Case 2
                            m_szKioskOrderRef = cUtilities.StringtoString(szItems(iloop))
                        Case 3
                            m_szKioskID = cUtilities.StringtoString(szItems(iloop))
                        Case 4
                            iDay = cUtilities.StringToInt(szItems(iloop))
                        Case 5
                            iMonth = cUtilities.StringToInt(szItems(iloop))
                        Case 6
                            iYear = cUtilities.StringToInt(szItems(iloop))
                        Case 7
                            iHour = cUtilities.StringToInt(szItems(iloop))
                        Case 8
                            iMin = cUtilities.StringToInt(szItems(iloop))
                        Case 9
                            iSec = cUtilities.StringToInt(szItems(iloop))
                            ' A date is assembled only when its seconds field is reached and
                            ' non-empty, using the five parts read just before it.
                            m_dtBusinessDate = cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMin, iSec)

                        Case 10
                            iDay2 = cUtilities.StringToInt(szItems(iloop))
                        Case 11
                            iMonth2 = cUtilities.StringToInt(szItems(iloop))
                        Case 12
                            iYear2 = cUtilities.StringToInt(szItems(iloop))
                        Case 13
                            iHour2 = cUtilities.StringToInt(szItems(iloop))
                        Case 14
                            iMin2 = cUtilities.StringToInt(szItems(iloop))
                        Case 15
                            iSec2 = cUtilities.StringToInt(szItems(iloop))
                            m_dtOrderTime = cUtilities.MakeDate(iDay2, iMonth2, iYear2, iHour2, iMin2, iSec2)

                        Case 16
                            m_eStatusCode = cUtilities.StringToInt(szItems(iloop))
                        Case 17
                            m_szTrackGUID = cUtilities.StringtoString(szItems(iloop))

                        Case 18
                            iDay3 = cUtilities.StringToInt(szItems(iloop))
                        Case 19
                            iMonth3 = cUtilities.StringToInt(szItems(iloop))
                        Case 20
                            iYear3 = cUtilities.StringToInt(szItems(iloop))
                        Case 21
                            iHour3 = cUtilities.StringToInt(szItems(iloop))
                        Case 22
                            iMin3 = cUtilities.StringToInt(szItems(iloop))
                        Case 23
                            iSec3 = cUtilities.StringToInt(szItems(iloop))
                            m_dtCollectedTime = cUtilities.MakeDate(iDay3, iMonth3, iYear3, iHour3, iMin3, iSec3)

                        Case 24
                            m_iTableNo = cUtilities.StringToInt(szItems(iloop))
                        Case 25
                            m_lBillNo = cUtilities.StringToLong(szItems(iloop))
                        Case 26
                            m_dtKPPrintTime = cUtilities.DateFromTicks(szItems(iloop))
                        Case 27
                            m_dtCollectionTime = cUtilities.DateFromTicks(szItems(iloop))
                        Case 28
                            m_dCookingTimeMins = cUtilities.StringToDouble(szItems(iloop))
                        Case 29
                            m_eOrderType = cUtilities.StringToInt(szItems(iloop))
                        Case 30
                            m_eKPStatus = cUtilities.StringToInt(szItems(iloop))
                        Case 31
                            m_eTrackType = cUtilities.StringToInt(szItems(iloop))
                        Case 32
                            m_iTerminalNo = cUtilities.StringToInt(szItems(iloop))
                        Case 33
                            m_lTrackOffset = cUtilities.StringToLong(szItems(iloop))
                        Case 34
                            m_szIntegratorId = cUtilities.StringtoString(szItems(iloop))
                        Case 35
                            m_szDisplayOrderID = cUtilities.StringtoString(szItems(iloop))
                    End Select
                End If
            Next

        End Sub

        ''' <summary>
        ''' Orders by order time, earliest first, with equal times comparing as 0. Both arguments
        ''' must be cKioskOrdersRec, or the CType casts throw.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim objX As cKioskOrdersRec = CType(x, cKioskOrdersRec)
            Dim objY As cKioskOrdersRec = CType(y, cKioskOrdersRec)
            Dim lTicksX As Long = objX.m_dtOrderTime.Ticks
            Dim lTicksY As Long = objY.m_dtOrderTime.Ticks
            Return lTicksX.CompareTo(lTicksY)
        End Function

        ''' <summary>
        ''' One order line with optional nested sub-items and remarks. Prices are held in currency
        ''' units, and a remark is an item of the same type flagged by AddRemark.
        ''' </summary>
        Public Class cKioskOrderItem

            Public m_szMessage As String = ""
            Public m_bIsRemark As Boolean
            Public m_iQty As Integer
            Public m_lID As Long
            Public m_dUnitPrice As Double
            Public m_dPrice As Double
            Public m_dPromoPrice As Double
            Public m_dItemPrice As Decimal
            Public m_bIsMenu As Boolean
            Public m_bVisible As Boolean
            Public m_szPromoRef As String
            Public m_lPromoRef As Long
            Public m_iModifier As Integer
            Public m_lTransLineKey As Long

            Public m_arrItems() As cKioskOrderItem
            Public m_arrRemarks() As cKioskOrderItem

            ''' <summary>
            ''' A remark writes Qty and then Message and ID only when set, joined with ", ". A
            ''' normal item writes Qty, ID, prices in cents and PromoPrice with PromoRef only when a
            ''' promo price exists. Sub-items and remarks are appended recursively as arrays.
            ''' </summary>
            Public ReadOnly Property JsonResponse() As String
                Get
                    Dim szResults As String = ""
                    szResults = szResults & "{"
                    ' "Items": [    {      "Qty": 1,      "ID": 121,      "UnitPrice": 195,      "Price": 195     }]
                    ' Remark    Remark: [{      "Qty": 1,      "ID": 122,      "Message": "HALF COOKED"     }]

                    If m_bIsRemark Then
                        Dim szSubItem As String = ""
                        szSubItem = szSubItem & cUtilities.AddJSONField("Qty", m_iQty, True, False)
                        If m_szMessage.Length > 0 Then
                            If szSubItem.Length > 0 Then
                                szSubItem = szSubItem & ", "
                            End If
                            szSubItem = szSubItem & cUtilities.AddJSONField("Message", m_szMessage, True, False)
                        End If
                        If m_lID > 0 Then
                            If szSubItem.Length > 0 Then
                                szSubItem = szSubItem & ", "
                            End If
                            szSubItem = szSubItem & cUtilities.AddJSONField("ID", m_lID, True, False)
                        End If
                        szResults = szResults & szSubItem
                    Else
                        szResults = szResults & cUtilities.AddJSONField("Qty", m_iQty, True, True)
                        szResults = szResults & cUtilities.AddJSONField("ID", m_lID, True, True)
                        ' Prices go back to cents, e.g. 1.95 becomes 195.
                        szResults = szResults & cUtilities.AddJSONField("UnitPrice", m_dUnitPrice * 100, True, True)
                        If m_dPromoPrice <> 0 Then
                            szResults = szResults & cUtilities.AddJSONField("PromoPrice", m_dPromoPrice * 100, True, True)
                            szResults = szResults & cUtilities.AddJSONField("PromoRef", If(m_szPromoRef, ""), True, True)
                        End If
                        szResults = szResults & cUtilities.AddJSONField("Price", m_dPrice * 100, True, False)
                    End If
                    ' Each nested array is added only when it has elements, and its ", " prefix
                    ' follows the last field written above, which is written as the final one.
                    Dim szSubItems As String = ""
                    If m_arrItems IsNot Nothing AndAlso m_arrItems.Length > 0 Then
                        For Each objItem As cKioskOrderItem In m_arrItems
                            If szSubItems.Length > 0 Then
                                szSubItems = szSubItems & ","
                            End If
                            szSubItems = szSubItems & objItem.JsonResponse
                        Next
                        szSubItems = ", ""Items"": [" & szSubItems & "]"
                    End If
                    If szSubItems.Length > 0 Then
                        szResults = szResults & szSubItems
                    End If
                    szSubItems = ""
                    If m_arrRemarks IsNot Nothing AndAlso m_arrRemarks.Length > 0 Then
                        For Each objItem As cKioskOrderItem In m_arrRemarks
                            If szSubItems.Length > 0 Then
                                szSubItems = szSubItems & ","
                            End If
                            szSubItems = szSubItems & objItem.JsonResponse
                        Next
                        szSubItems = ", ""Remarks"": [" & szSubItems & "]"
                    End If
                    If szSubItems.Length > 0 Then
                        szResults = szResults & szSubItems
                    End If
                    szResults = szResults & "}"
                    Return szResults
                End Get
            End Property

            ''' <summary>
            ''' An ID whose text starts with 1 and has at least four digits carries a two-digit
            ''' modifier in positions 2 and 3, and the PLU is taken from the fourth digit on. For
            ''' example, 103255 gives PLU 255. Shorter IDs, and IDs not starting with 1, are used
            ''' whole, e.g. 255 stays 255.
            ''' </summary>
            Public ReadOnly Property PosPLU As Long
                Get
                    ' If ID starts with a 1 then the next two digits are modifier not plu
                    Dim lResults As Long = 0
                    Dim szID As String = m_lID

                    If szID.StartsWith("1") Then
                        If szID.Length >= 4 Then
                            lResults = cUtilities.StringToLong(Mid(szID, 4))
                        Else
                            lResults = m_lID
                        End If
                    Else
                        lResults = m_lID
                    End If
                    Return lResults
                End Get
            End Property

            ''' <summary>
            ''' Reads digits 2 and 3 of such an ID, e.g. 103255 gives 3. The result never drops
            ''' below 1, so 100255, whose digits read 00, also gives 1, as does every ID without the
            ''' prefix.
            ''' </summary>
            Public ReadOnly Property PosModifier As Long
                Get
                    ' If ID starts with a 1 then the next two digits are modifier not plu
                    ' Modifier is 00 or 01 set to 01
                    Dim lResults As Long = 0
                    Dim szID As String = m_lID
                    If szID.StartsWith("1") Then
                        If szID.Length >= 4 Then
                            lResults = cUtilities.StringToInt(Mid(szID, 2, 2))
                        Else
                            lResults = 1
                        End If
                    Else
                        lResults = 1
                    End If
                    If lResults < 1 Then
                        lResults = 1
                    End If
                    Return lResults
                End Get
            End Property

            Public Sub AddItem(ByVal objItem As cKioskOrderItem)
                Dim iLast As Integer
                If m_arrItems Is Nothing Then iLast = 0 Else iLast = m_arrItems.Length
                ReDim Preserve m_arrItems(iLast)
                m_arrItems(iLast) = objItem
            End Sub

            ''' <summary>
            ''' Flags the object as a remark, so its JsonResponse uses the remark form with Qty,
            ''' Message and ID.
            ''' </summary>
            Public Sub AddRemark(ByVal objItem As cKioskOrderItem)
                objItem.m_bIsRemark = True
                Dim iLast As Integer
                If m_arrRemarks Is Nothing Then iLast = 0 Else iLast = m_arrRemarks.Length
                ReDim Preserve m_arrRemarks(iLast)
                m_arrRemarks(iLast) = objItem
            End Sub

            ''' <summary>
            ''' Reads element x of the array at szRoot, dividing every price field by 100. It
            ''' recurses into items and Remarks, passing each nested array's own path as the new
            ''' root. It does not set m_lTransLineKey, m_lPromoRef or m_iModifier.
            ''' </summary>
            Public Sub Decode(ByVal szRoot As String, ByVal objReader As cSimpleJSONRead, x As Integer)
                Me.m_iQty = objReader.GetInteger(szRoot, x, "Qty")
                Me.m_lID = objReader.GetLong(szRoot, x, "ID")
                Me.m_szMessage = objReader.Value(szRoot, x, "Message")

                Me.m_dUnitPrice = objReader.GetDouble(szRoot, x, "UnitPrice") / 100
                Me.m_dPrice = objReader.GetDouble(szRoot, x, "Price") / 100
                Me.m_dPromoPrice = objReader.GetDouble(szRoot, x, "PromoPrice") / 100
                Me.m_szPromoRef = objReader.Value(szRoot, x, "PromoRef")
                Me.m_bVisible = objReader.GetBool(szRoot, x, "Visible")
                Me.m_bIsMenu = objReader.GetBool(szRoot, x, "IsMenu")
                Me.m_dItemPrice = objReader.GetDouble(szRoot, x, "ItemPrice") / 100

                Dim objItems As cSimpleJSONRead.cFieldRec = objReader.GetValue(szRoot, x, "items")
                If objItems IsNot Nothing AndAlso objItems.m_iMaxArray > -1 Then
                    Dim objSub As cKioskOrderItem
                    For iItem = 0 To objItems.m_iMaxArray
                        objSub = New cKioskOrderItem
                        objSub.Decode(objItems.m_szField, objReader, iItem)
                        Me.AddItem(objSub)
                    Next
                End If
                objItems = objReader.GetValue(szRoot, x, "Remarks")
                If objItems IsNot Nothing AndAlso objItems.m_iMaxArray > -1 Then
                    Dim objSub As cKioskOrderItem
                    For iItem = 0 To objItems.m_iMaxArray
                        objSub = New cKioskOrderItem
                        objSub.Decode(objItems.m_szField, objReader, iItem)
                        Me.AddRemark(objSub)
                    Next
                End If
            End Sub
        End Class
        ''' <summary>
        ''' A voucher reported by the kiosk, holding its code, type, check status and value in
        ''' currency units.
        ''' </summary>
        Public Class cKioskOrderVoucherItem
            Public m_szVoucherCode As String
            Public m_szVoucherType As String
            Public m_eStatus As eVoucherStatus
            Public m_szError As String = String.Empty
            Public m_dValue As Double
            Public Enum eVoucherStatus
                eNotChecked = 0
                eValid = 1
                eInvalid = 2
            End Enum
            Public Sub Decode(ByVal szRoot As String, ByVal objReader As cSimpleJSONRead, x As Integer)
                m_szVoucherCode = objReader.Value(szRoot, x, "VoucherCode")
                m_szVoucherType = objReader.Value(szRoot, x, "VoucherType")
                m_eStatus = objReader.GetInteger(szRoot, x, "Status")
                ' The amount arrives in cents, e.g. 500 becomes 5.00.
                m_dValue = objReader.GetDouble(szRoot, x, "Amount") / 100
            End Sub

        End Class

        ''' <summary>
        ''' Tax line with amount and rate kept as the integers received, not divided by 100.
        ''' </summary>
        Public Class cKioskTaxItem
            Public m_lTaxID As Long
            Public m_iTaxAmount As Integer
            Public m_iTaxRate As Integer
            Public ReadOnly Property JsonResponse() As String
                Get
                    Dim szResults As String = ""
                    szResults = szResults & "{"
                    ' The V2 field names are ID, Amount and TaxRate. TaxRate is joined with an
                    ' explicit ", " because Amount is written as the final field.
                    szResults = szResults & cUtilities.AddJSONField("ID", m_lTaxID, True, True)
                    szResults = szResults & cUtilities.AddJSONField("Amount", m_iTaxAmount, True, False)
                    szResults = szResults & ", " & cUtilities.AddJSONField("TaxRate", m_iTaxRate, True, False)
                    szResults = szResults & "}"
                    Return szResults
                End Get
            End Property
            Public Sub Decode(ByVal szRoot As String, ByVal objReader As cSimpleJSONRead, x As Integer)
                m_lTaxID = objReader.GetLong(szRoot, x, "TaxID")
                m_iTaxAmount = objReader.GetInteger(szRoot, x, "TaxAmount")
                m_iTaxRate = objReader.GetInteger(szRoot, x, "TaxRate")
            End Sub
        End Class

        ''' <summary>
        ''' A payment line, also used for tips and service charges; m_bIsServiceCharge is set by
        ''' AddServiceChargeItem and ClearAdjustments.
        ''' </summary>
        Public Class cKioskOrderTenderItem
            Public m_lMediaID As Long
            Public m_dAmount As Double
            Public m_szRef As String
            Public m_bIsServiceCharge As Boolean

            Public ReadOnly Property JsonResponse() As String
                Get
                    ' The Double-to-Long assignment rounds to the nearest whole cent, e.g. 12.5
                    ' becomes 1250.
                    Dim lAmount As Long = m_dAmount * 100
                    Dim szResults As String = ""
                    szResults = szResults & "{"
                    szResults = szResults & cUtilities.AddJSONField("MediaID", m_lMediaID, True, True)
                    szResults = szResults & cUtilities.AddJSONField("Amount", lAmount, True, False)
                    ' Reference is written only when m_szRef is non-empty. m_szRef has no default
                    ' value, so it must be assigned before this property is read.
                    If m_szRef.Length > 0 Then
                        szResults = szResults & ", " & cUtilities.AddJSONField("Reference", m_szRef, True, False)
                    End If

                    szResults = szResults & "}"
                    Return szResults
                End Get
            End Property
            Public Sub Decode(ByVal szRoot As String, ByVal objReader As cSimpleJSONRead, x As Integer)
                m_lMediaID = objReader.GetLong(szRoot, x, "MediaID")
                m_dAmount = objReader.GetDouble(szRoot, x, "Amount") / 100
                m_szRef = objReader.Value(szRoot, x, "Reference")
            End Sub
        End Class
        ''' <summary>
        ''' A discount line whose m_dAmount is negative after Decode. DiscountTotal and JsonResponse
        ''' turn it back into positive cents.
        ''' </summary>
        Public Class cKioskOrderDiscountItem
            Public m_lDiscountID As Long
            Public m_dAmount As Double
            Public m_dOriginalAmount As Double
            Public m_szRef As String = ""
            Public m_szDiscountName As String = ""

            Public ReadOnly Property JsonResponse() As String
                Get
                    ' Math.Round gives whole cents even when the product lands just below an
                    ' integer, e.g. 0.29 * 100 evaluates to 28.999999999999996. The -1 turns the
                    ' stored negative amount back into positive cents, so -0.29 becomes 29.
                    Dim lAmount As Long = Math.Round(m_dAmount * -1 * 100)
                    Dim lOriginalAmount As Long = Math.Round(m_dOriginalAmount * 100)
                    Dim szResults As String = ""
                    szResults = szResults & "{"
                    szResults = szResults & cUtilities.AddJSONField("DiscountID", m_lDiscountID, True, True)
                    ''8.95 * -1 * 100 = and error in calc m_dAmount*-1*100 (-814)
                    If lOriginalAmount <> 0 Then szResults = szResults & cUtilities.AddJSONField("OriginalAmount", lOriginalAmount, True, True)
                    szResults = szResults & cUtilities.AddJSONField("Amount", lAmount, True, False)
                    If m_szRef.Length > 0 Then
                        szResults = szResults & ", " & cUtilities.AddJSONField("Reference", m_szRef, True, False)
                    End If
                    If m_szDiscountName.Length > 0 Then
                        szResults = szResults & ", " & cUtilities.AddJSONField("DiscountName", m_szDiscountName, True, False)
                    End If
                    szResults = szResults & "}"
                    Return szResults
                End Get
            End Property
            Public Sub Decode(ByVal szRoot As String, ByVal objReader As cSimpleJSONRead, x As Integer)
                m_lDiscountID = objReader.GetLong(szRoot, x, "DiscountID")
                ' The amount is read in cents and divided by 100, then negated at the end of this
                ' method. For example, an Amount of 8 becomes 0.08 and then -0.08, the sign that
                ' Validate, OrderPayMatch and DiscountTotal expect.
                m_dAmount = objReader.GetDouble(szRoot, x, "Amount") / 100
                m_szRef = objReader.Value(szRoot, x, "Reference")
                m_szDiscountName = objReader.Value(szRoot, x, "DiscountName")
                ''8.95 * -1 * 100 = and error in calc m_dAmount*-1*100 (-814)
                m_dOriginalAmount = objReader.GetDouble(szRoot, x, "OriginalAmount") / 100

                ' disc amounts come in +'ve (0.08) but need to pass as a minus. items in cancel screen as minus
                m_dAmount = m_dAmount * -1
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Plain result holder: an error flag and message, plus the transaction, media and line, track
    ''' file, order ID, seating area and bill number produced by an allocation.
    ''' </summary>
    Public Class cAllocateOrderResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_objTransaction As cTransaction
        Public m_objMediaRec As cMediaRec
        Public m_objMediaLineItem As cTransItem
        Public m_szTrackFile As String = String.Empty
        Public m_lOrderID As Long
        Public m_iSeatingArea As Integer

        Public m_lBillNo As Long
    End Class
    ''' <summary>
    ''' Event payload grouping the terminal, the kiosk clerk and the decoded kiosk order, set once
    ''' in the constructor.
    ''' </summary>
    Public Class onNewEventArgs
        Inherits System.EventArgs
        Public m_objThisEcr As cECRRec
        Public m_objKioskClerk As cClerkRec
        Public m_objKioskOrder As cKioskOrders.cKioskOrdersRec

        Public Sub New(objThisEcr As cECRRec, objKioskClerk As cClerkRec, objKioskOrder As cKioskOrders.cKioskOrdersRec)
            m_objThisEcr = objThisEcr
            m_objKioskClerk = objKioskClerk
            m_objKioskOrder = objKioskOrder
        End Sub
    End Class
    ''' <summary>
    ''' Payload for onCheckVoucher; it adds the transaction to the same terminal, clerk and order
    ''' triple used by onNewEventArgs.
    ''' </summary>
    Public Class CheckVoucherEventArgs
        Inherits System.EventArgs
        Public m_objThisEcr As cECRRec
        Public m_objKioskClerk As cClerkRec
        Public m_objKioskOrder As cKioskOrders.cKioskOrdersRec
        Public m_objTrans As cTransaction
        Public Sub New(objThisEcr As cECRRec, objKioskClerk As cClerkRec, objKioskOrder As cKioskOrders.cKioskOrdersRec, objTrans As cTransaction)
            m_objThisEcr = objThisEcr
            m_objKioskClerk = objKioskClerk
            m_objKioskOrder = objKioskOrder
            m_objTrans = objTrans
        End Sub
    End Class
    ''' <summary>
    ''' Outcome of the recordset methods: m_bError False means success. m_objTransaction and
    ''' m_eStatus are filled only by CancelOrder, and m_szError is empty unless something failed.
    ''' </summary>
    Public Class cSetOrderStatusResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_objTransaction As cTransaction = Nothing
        Public m_eStatus As cKioskOrdersRec.eStatusCode
    End Class

End Class
