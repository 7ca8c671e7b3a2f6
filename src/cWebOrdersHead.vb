''' <summary>
''' Maps the WebOrdersHeader table onto the cRecordset base and runs keyed operations on one order,
''' found by its Customer and OrderNo. The first constructor call builds the shared field and index
''' lists, and the overridden properties then hand them to the base class. Each status updater
''' follows the same steps: open the matching row, Edit, SetField, Update, then Close, and some of
''' them retry once. GetOrder loads the row into the nested cWebOrderHeadRec. Its InitFromDatabase
''' also pulls the detail, adjustment, payment, receipt text and KP text rows that share the same
''' Customer and OrderNo. The enums define the integer codes stored in the status columns.
''' </summary>
Public Class cWebOrdersHead
	Inherits cRecordset

#Region "Statics"
	''' <summary>
	''' Column definitions shared by every instance. The first constructor call fills them, and
	''' FieldInfo returns them.
	''' </summary>
	Private Shared m_FieldInfo As cCollection
	Private Shared m_CollProgramInfo As cCollection
	''' <summary>
	''' Index list shared by every instance, built once in the constructor and returned through
	''' IndexInfo.
	''' </summary>
	Private Shared m_CollIndexes As cCollection

	Private Shared m_Cache As Hashtable = Nothing

	Public Enum eNumAcceptStatus
		eNone = 0
		eNotified = 1
		eRejected = 2
		eAccepted = 3
	End Enum

	''' <summary>
	''' eNone and eNotified both display as New, so a notified order still reads as new. A value
	''' outside the enum falls through to an empty string.
	''' </summary>
	Public Shared Function FormatAcceptType(ByVal eAcceptType As cWebOrdersHead.eNumAcceptStatus) As String
		Select Case eAcceptType
			Case eNumAcceptStatus.eNone
				Return "New"
			Case eNumAcceptStatus.eAccepted
				Return "Accepted"
			Case eNumAcceptStatus.eRejected
				Return "Rejected"
			Case eNumAcceptStatus.eNotified
				Return "New"
		End Select


		Return ""
	End Function

#End Region


#Region "Properties Overrides"

	''' <summary>
	''' Codes read from the CanceledStatus column.
	''' </summary>
	Public Enum eNumCanceledStatus
		eNone = 0
		eCanceledByAPI = 1
	End Enum

	''' <summary>
	''' Codes stored as plain integers in both AtreemoSendStatus and RoomsSendStatus, and written by
	''' the two matching Update methods below.
	''' </summary>
	Public Enum eAPIStatus
		eNotSent = 0
		eSent = 1
		eCanceled = 2
	End Enum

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
	''' Does nothing for this table.
	''' </summary>
	Public Overrides Sub UpdateCache()
	End Sub

	Public Overrides ReadOnly Property FieldInfo() As cCollection
		Get
			Return m_FieldInfo
		End Get
	End Property
#End Region 'Properties Overrides

#Region "Methods"

	Public Sub New()
		' Each instance sets its table name, while the field and index lists below are built only
		' once and shared.
		TableName = "WebOrdersHeader"

		' Dynamically create collections
		If m_FieldInfo Is Nothing Then
			' Only the first construction reaches this block. Later instances find the shared list
			' already filled and skip it.
			m_FieldInfo = New cCollection()

			' Create fields
			AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
			AddField("Customer", cFieldInfo.enumdbFieldType.NumericField, 0, 12)
			AddField("OrderNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12, True)
			AddField("Name", cFieldInfo.enumdbFieldType.nVarCharField, 0, 100)
			AddField("Phone", cFieldInfo.enumdbFieldType.nVarCharField, 0, 16)
			AddField("Address1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60)
			AddField("Address2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60)
			AddField("Address3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60)
			AddField("Address4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60)
			AddField("Postcode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60)
			AddField("Email", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60)
			AddField("DeliveryDate", cFieldInfo.enumdbFieldType.DateTime, 0, 60)
			AddField("DeliveryTimeFrom", cFieldInfo.enumdbFieldType.NumericField, 0, 60)
			AddField("DeliveryTimeTo", cFieldInfo.enumdbFieldType.NumericField, 0, 60)
			AddField("ProductionStage", cFieldInfo.enumdbFieldType.NumericField, 0, 60)
			AddField("TotalGross", cFieldInfo.enumdbFieldType.NumericField, 2, 12)
			AddField("TotalDisc", cFieldInfo.enumdbFieldType.NumericField, 2, 12)
			AddField("TotalVat", cFieldInfo.enumdbFieldType.NumericField, 2, 12)
			AddField("TotalNet", cFieldInfo.enumdbFieldType.NumericField, 2, 12)
			AddField("PaidBy", cFieldInfo.enumdbFieldType.NumericField, 0, 12)
			AddField("StartCookTime", cFieldInfo.enumdbFieldType.DateTime, 0, 12)
			AddField("OrderStatus", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("OrderType", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("CompanyName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 35)
			AddField("DeliveryInstructions", cFieldInfo.enumdbFieldType.nVarCharField, 0, 1000)
			AddField("DistanceFromLocation", cFieldInfo.enumdbFieldType.NumericField, 2, 10)
			AddField("PrintOrderStatus", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("IsTraining", cFieldInfo.enumdbFieldType.BitField, 0, 1)
			AddField("TableNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("Covers", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("Tips", cFieldInfo.enumdbFieldType.NumericField, 2, 12)
			AddField("AcceptStatus", cFieldInfo.enumdbFieldType.NumericField, 0, 10)

			AddField("ConfirmOnPos", cFieldInfo.enumdbFieldType.BitField, 0, 1)
			AddField("MinCookingTimeMins", cFieldInfo.enumdbFieldType.NumericField, 2, 12)


			AddField("WebOrderNamePrintFlags", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("TillNoForSales", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("SeatingArea", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("PriceLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("PagerNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("YourRef", cFieldInfo.enumdbFieldType.VarCharField, 0, 60)
			AddField("CanceledStatus", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("DisplayOrderNo", cFieldInfo.enumdbFieldType.VarCharField, 0, 50)
			AddField("FeedBackID", cFieldInfo.enumdbFieldType.VarCharField, 0, 50)
			AddField("StockDeducted", cFieldInfo.enumdbFieldType.BitField, 0, 1)
			' Holds an eAPIStatus code (0 to 2) written by UpdateAtreemoStatus.
			AddField("AtreemoSendStatus", cFieldInfo.enumdbFieldType.Int, 0, 1)
			AddField("CurrentTransNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10)
			AddField("TransactionGuid", cFieldInfo.enumdbFieldType.VarCharField, 0, 50)
			AddField("ConfirmAt", cFieldInfo.enumdbFieldType.DateTime, 0, 15)

			AddField("AsapOrder", cFieldInfo.enumdbFieldType.BitField, 0, 1)
			AddField("TabletLess", cFieldInfo.enumdbFieldType.BitField, 0, 1)

			AddField("RoomsSendStatus", cFieldInfo.enumdbFieldType.Int, 0, 1)


		End If

		If m_CollIndexes Is Nothing Then
			m_CollIndexes = New cCollection()
			Dim sIndex(-1) As String
			' A one-element array, so this index covers OrderNo alone. The payments index, by
			' contrast, spans Customer and OrderNo.
			ReDim sIndex(0)
			sIndex(0) = "OrderNo"
			AddIndex(1, sIndex, False)
		End If
	End Sub

	' Makes sure we update the StockDeducted flag
	Public Function NeedStockDeduction(ByVal lCustomerID As Long, ByVal lOrderNo As Long) As Boolean
		' Returns True only for the call that turns StockDeducted from False to True and saves it,
		' so a caller can deduct stock once per order. On a row with the flag clear, the first
		' call returns True and a repeat returns False. bUpdate ends the retry loop. It stays
		' False only when Open or Update fails, which gives one more attempt.
		Dim bOK As Boolean = False
		Dim bUpdate As Boolean = False

		For iTry As Integer = 1 To 2
			If Me.Open("Select * From WebOrdersHeader Where Customer=" & CStr(lCustomerID) & " AND OrderNo=" & CStr(lOrderNo)) Then
				If EOF = False Then
					If BoolValue("StockDeducted") = False Then
						Me.Edit()
						SetField("StockDeducted", True)
						bUpdate = Me.Update
						If bUpdate = True Then
							bOK = True
						End If
					Else
						' Already deducted: stop retrying, but the result stays False.
						bUpdate = True
					End If
				Else
					' No matching order: there is nothing to retry, and the result stays False.
					bUpdate = True
				End If
			End If
			' Closed on every pass, including when Open failed, so the next attempt starts fresh.
			Close()
			If bUpdate Then Exit For
		Next

		Return bOK
	End Function

	''' <summary>
	''' Writes the status code, plus the transaction number and GUID when they are supplied. An
	''' lTransNo of zero or below, or an empty szTransGuid, leaves that column unchanged.
	''' szTransGuid must not be Nothing because its Length is read. A missing row counts as success
	''' and ends the loop. A failed Open or Update is tried once more, and False comes back if both
	''' attempts fail.
	''' </summary>
	Public Function UpdateAtreemoStatus(ByVal lCustomerID As Long, ByVal lOrderNo As Long,
										ByVal eStatus As eAPIStatus, ByVal lTransNo As Long,
										ByVal szTransGuid As String) As Boolean
		Dim bOK As Boolean = False


		For iTry As Integer = 1 To 2
			If Me.Open("Select * From WebOrdersHeader Where Customer=" & CStr(lCustomerID) & " AND OrderNo=" & CStr(lOrderNo)) Then
				If EOF = False Then
					Me.Edit()
					SetField("AtreemoSendStatus", CInt(eStatus))
					If lTransNo > 0 Then
						SetField("CurrentTransNo", lTransNo)
					End If
					If szTransGuid.Length > 0 Then
						SetField("TransactionGuid", szTransGuid)
					End If
					bOK = Me.Update
				Else
					bOK = True
				End If
			End If
			Close()
			If bOK Then Exit For
		Next

		Return bOK
	End Function


	''' <summary>
	''' Same flow as UpdateAtreemoStatus, but for the RoomsSendStatus column. Both methods write the
	''' shared CurrentTransNo and TransactionGuid columns, so the values left there come from
	''' whichever method ran last.
	''' </summary>
	Public Function UpdateRoomsSendStatus(ByVal lCustomerID As Long, ByVal lOrderNo As Long, ByVal eStatus As eAPIStatus, ByVal lTransNo As Long, ByVal szTransGuid As String) As Boolean
		Dim bOK As Boolean = False

		For iTry As Integer = 1 To 2
			If Me.Open("Select * From WebOrdersHeader Where Customer=" & CStr(lCustomerID) & " AND OrderNo=" & CStr(lOrderNo)) Then
				If EOF = False Then
					Me.Edit()
					SetField("RoomsSendStatus", CInt(eStatus))
					If lTransNo > 0 Then
						SetField("CurrentTransNo", lTransNo)
					End If
					If szTransGuid.Length > 0 Then
						SetField("TransactionGuid", szTransGuid)
					End If
					bOK = Me.Update
				Else
					bOK = True
				End If
			End If
			Close()
			If bOK Then Exit For
		Next

		Return bOK
	End Function

	''' <summary>
	''' In-memory copy of one order and its child rows, filled by InitFromDatabase.
	''' </summary>
	Public Class cWebOrderHeadRec
		Public m_lID As Long
		Public m_lCustomer As Long
		Public m_lOrderNo As Long
		Public m_szName As String
		Public m_szPhone As String
		Public m_szAddress1 As String
		Public m_szAddress2 As String
		Public m_szAddress3 As String
		Public m_szAddress4 As String
		Public m_szPostcode As String
		Public m_szEmail As String
		Public m_dtDeliveryDate As Date
		Public m_lDeliveryTimeFrom As Long
		Public m_lDeliveryTimeTo As Long
		Public m_eProductionStage As Integer
		Public m_dTotalGross As Double
		Public m_dTotalDisc As Double
		Public m_dTotalVat As Double
		Public m_dTotalNet As Double
		Public m_ePaidBy As Integer
		Public m_dtStartCookTime As Date
		Public m_eOrderStatus As Integer

		Public m_eOrderType As eOrderType

		Public m_szCompanyName As String
		Public m_szDeliveryInstructions As String
		Public m_dDistanceFromLocation As Double
		Public m_ePrintOrderStatus As Integer
		Public m_bIsTraining As Boolean
		Public m_lTableNo As Long
		Public m_lCovers As Long
		Public m_dTips As Double
		Public m_eAcceptStatus As eNumAcceptStatus
		Public m_bConfirmOnPos As Boolean
		Public m_dMinCookingTimeMins As Double
		Public m_iWebOrderNamePrintFlags As Integer
		Public m_iPagerNo As Integer
		''' <summary>
		''' The five child arrays stay Nothing when the order has no rows of that kind, so check for
		''' Nothing before reading Length.
		''' </summary>
		Public m_arrDetails() As cWebOrdersDetail.cWebOrderDetailRec
		Public m_arrAdjustments() As cWebOrdersAdjustments.cWebOrdersAdjustmentsRec
		Public m_arrPayments() As cWebOrdersPayments.cWebOrdersPaymentsRec
		Public m_arrReceiptText() As cWebOrdersReceiptText.cWebOrdersReceiptTextRec
		Public m_arrKPText() As cWebOrdersKPText.cWebOrdersKPTextRec
		Public m_iTillNoForSales As Integer
		Public m_iSeatingArea As Integer
		Public m_iPriceLevel As Integer
		Public m_szRef As String
		Public m_eCanceledStatus As eNumCanceledStatus
		Public m_szDisplayOrderNo As String
		''' <summary>
		''' InitFromDatabase does not read this flag; it keeps whatever value was set on the object.
		''' </summary>
		Public m_bResendToPOS As Boolean
		Public m_szFeedBackID As String
		Public m_bStockDeducted As Boolean

		''' <summary>
		''' These defaults give a record that was never loaded not-sent statuses and an empty GUID.
		''' </summary>
		Public m_eAtreemoSendStatus As eAPIStatus = eAPIStatus.eNotSent
		Public m_eRoomsSendStatus As eAPIStatus = eAPIStatus.eNotSent

		Public m_lCurrentTransNo As Long
		Public m_szTransactionGuid As String = ""
		Public m_dtConfirmAt As Date
		Public m_bAsapOrder As Boolean = False
		Public m_bTabletLess As Boolean = False

		''' <summary>
		''' Maps the order type to a label. eNone, or any value not listed, gives an empty string.
		''' </summary>
		Public ReadOnly Property StatusString1() As String
			Get
				Dim sData As String = String.Empty


				Select Case Me.m_eOrderType
					Case eOrderType.eCollection
						sData = "Collected"
					Case eOrderType.eDelivery
						sData = "Delivered"
					Case eOrderType.eInStoreAtTable
						sData = "At Table"
					Case eOrderType.eKiosk
						sData = "Kiosk"
				End Select

				Return sData
			End Get
		End Property

		''' <summary>
		''' Ignores a value of zero or below. A positive value is stored on the object. When m_lID
		''' is also positive, the value is written straight to the row with an UPDATE by ID, which
		''' leaves the other columns alone.
		''' </summary>
		Public Sub UpdateCurrentTransNo(ByVal lTransNo As Long)
			If lTransNo > 0 Then
				m_lCurrentTransNo = lTransNo

				If m_lID > 0 Then
					' A new cWebOrdersHead is used only to reach Execute; no row is opened on it.
					Dim recWebO As New cWebOrdersHead
					recWebO.Execute("UPDATE WebOrdersHeader SET CurrentTransNo = " & CStr(m_lCurrentTransNo) & " WHERE ID = " & CStr(m_lID), True)
				End If
			End If
		End Sub

		Public Enum eOrderType
			eNone = 0
			eDelivery = 1
			eCollection = 2
			eInStoreAtTable = 3
			eKiosk = 4
		End Enum

		''' <summary>
		''' Copies the current row of rst without moving it, so the caller must position the row
		''' beforehand and close rst afterwards. It then queries the child tables by this order's
		''' Customer and OrderNo. Child rows are appended to any existing arrays, so call it once
		''' per new instance or the children appear twice.
		''' </summary>
		Public Sub InitFromDatabase(ByVal rst As cRecordset)
			m_lID = rst.LongValue("ID")
			m_lCustomer = rst.LongValue("Customer")
			m_lOrderNo = rst.LongValue("OrderNo")
			m_szName = rst.StringValue("Name")
			m_szPhone = rst.StringValue("Phone")
			m_szAddress1 = rst.StringValue("Address1")
			m_szAddress2 = rst.StringValue("Address2")
			m_szAddress3 = rst.StringValue("Address3")
			m_szAddress4 = rst.StringValue("Address4")
			m_szPostcode = rst.StringValue("Postcode")
			m_szEmail = rst.StringValue("Email")
			m_dtDeliveryDate = rst.DateValue("DeliveryDate")
			m_lDeliveryTimeFrom = rst.LongValue("DeliveryTimeFrom")
			m_lDeliveryTimeTo = rst.LongValue("DeliveryTimeTo")
			m_eProductionStage = rst.IntValue("ProductionStage")
			m_dTotalGross = rst.DoubleValue("TotalGross")
			m_dTotalDisc = rst.DoubleValue("TotalDisc")
			m_dTotalVat = rst.DoubleValue("TotalVat")
			m_dTotalNet = rst.DoubleValue("TotalNet")
			m_ePaidBy = rst.IntValue("PaidBy")
			m_dtStartCookTime = rst.DateValue("StartCookTime")
			m_eOrderStatus = rst.IntValue("OrderStatus")
			' Stored integers are cast straight to the enum; an unlisted code is kept as is, not
			' rejected.
			m_eOrderType = CType(rst.IntValue("OrderType"), eOrderType)
			m_szCompanyName = rst.StringValue("CompanyName")
			m_szDeliveryInstructions = rst.StringValue("DeliveryInstructions")
			m_dDistanceFromLocation = rst.DoubleValue("DistanceFromLocation")
			m_ePrintOrderStatus = rst.IntValue("PrintOrderStatus")
			m_bIsTraining = rst.BoolValue("IsTraining")
			m_lTableNo = rst.LongValue("TableNo")
			m_lCovers = rst.LongValue("Covers")
			m_dTips = rst.DoubleValue("Tips")
			m_eAcceptStatus = CType(rst.IntValue("AcceptStatus"), eNumAcceptStatus)

			m_bConfirmOnPos = rst.BoolValue("ConfirmOnPos")
			m_dMinCookingTimeMins = rst.DoubleValue("MinCookingTimeMins")

			m_iWebOrderNamePrintFlags = rst.IntValue("WebOrderNamePrintFlags")
			m_iPagerNo = rst.IntValue("PagerNo")
			m_iTillNoForSales = rst.IntValue("TillNoForSales")
			m_iSeatingArea = rst.IntValue("SeatingArea")
			m_iPriceLevel = rst.IntValue("PriceLevel")
			m_szRef = rst.StringValue("YourRef")
			m_eCanceledStatus = CType(rst.IntValue("CanceledStatus"), eNumCanceledStatus)
			m_szDisplayOrderNo = rst.StringValue("DisplayOrderNo")
			m_szFeedBackID = rst.StringValue("FeedBackID")
			m_bStockDeducted = rst.BoolValue("StockDeducted")

			m_eAtreemoSendStatus = CType(rst.IntValue("AtreemoSendStatus"), eAPIStatus)
			m_eRoomsSendStatus = CType(rst.IntValue("RoomsSendStatus"), eAPIStatus)
			m_lCurrentTransNo = rst.LongValue("CurrentTransNo")
			m_szTransactionGuid = rst.StringValue("TransactionGuid")

			m_dtConfirmAt = rst.DateValue("ConfirmAt")
			m_bAsapOrder = rst.BoolValue("AsapOrder")
			m_bTabletLess = rst.BoolValue("TabletLess")

			'Read in the detail
			Dim rstDetail As cWebOrdersDetail = New cWebOrdersDetail
			Dim iSize As Integer
			' Only detail lines are sorted, by LineNum. The other child queries take whatever
			' order the database returns.
			If rstDetail.Open("Select * From WebOrdersDetail Where Customer=" & CStr(Me.m_lCustomer) & " AND OrderNo=" & CStr(Me.m_lOrderNo) & " Order By LineNum") = True Then
				Do While rstDetail.EOF = False
					If m_arrDetails Is Nothing Then
						iSize = 0
					Else
						iSize = m_arrDetails.Length
					End If

					' Grows the array by one slot per row. On the first row the array is Nothing,
					' so iSize is 0 and a one-element array is made. On the second row Length is
					' 1, so ReDim Preserve extends to index 1 and keeps the first entry.
					ReDim Preserve Me.m_arrDetails(iSize)
					Me.m_arrDetails(iSize) = New cWebOrdersDetail.cWebOrderDetailRec
					Me.m_arrDetails(iSize).InitFromDatabase(rstDetail)

					rstDetail.MoveNext()
				Loop
			End If


			' Closed even when Open failed.
			rstDetail.Close()

			Dim rstAdjustments As cWebOrdersAdjustments = New cWebOrdersAdjustments
			If rstAdjustments.Open("Select * From WebOrdersAdjustments Where Customer=" & CStr(Me.m_lCustomer) & " AND OrderNo=" & CStr(Me.m_lOrderNo)) = True Then
				If rstAdjustments.EOF = False Then
					Do While rstAdjustments.EOF = False
						If m_arrAdjustments Is Nothing Then
							iSize = 0
						Else
							iSize = m_arrAdjustments.Length
						End If
						ReDim Preserve Me.m_arrAdjustments(iSize)
						Me.m_arrAdjustments(iSize) = New cWebOrdersAdjustments.cWebOrdersAdjustmentsRec
						' Only the adjustment number, description and total value are copied for
						' each adjustment.
						Me.m_arrAdjustments(iSize).m_lAdjustmentNo = rstAdjustments.LongValue("AdjustmentNo")
						Me.m_arrAdjustments(iSize).m_szDescription = rstAdjustments.StringValue("Description")
						Me.m_arrAdjustments(iSize).m_dTotalValue = rstAdjustments.DoubleValue("TotalValue")

						rstAdjustments.MoveNext()
					Loop
				End If
			End If

			rstAdjustments.Close()

			Dim rstPayments As cWebOrdersPayments = New cWebOrdersPayments
			If rstPayments.Open("Select * From WebOrdersPayments Where Customer=" & CStr(Me.m_lCustomer) & " AND OrderNo=" & CStr(Me.m_lOrderNo)) = True Then
				Do While rstPayments.EOF = False
					If m_arrPayments Is Nothing Then
						iSize = 0
					Else
						iSize = m_arrPayments.Length
					End If

					ReDim Preserve Me.m_arrPayments(iSize)
					Me.m_arrPayments(iSize) = New cWebOrdersPayments.cWebOrdersPaymentsRec
					' These fields are set directly rather than through
					' cWebOrdersPaymentsRec.InitFromDataBase, so ID, Customer and OrderNo on each
					' payment keep their defaults.
					Me.m_arrPayments(iSize).m_lMediaNo = rstPayments.LongValue("MediaNo")
					Me.m_arrPayments(iSize).m_szCardNo = rstPayments.StringValue("CardNo")
					Me.m_arrPayments(iSize).m_dTakings = rstPayments.DoubleValue("Takings")
					rstPayments.MoveNext()
				Loop
			End If

			rstPayments.Close()

			Dim rstReceipt As cWebOrdersReceiptText = New cWebOrdersReceiptText
			If rstReceipt.Open("Select * From WebOrdersReceiptText Where Customer=" & CStr(Me.m_lCustomer) & " AND OrderNo=" & CStr(Me.m_lOrderNo)) = True Then
				Do While rstReceipt.EOF = False
					If m_arrReceiptText Is Nothing Then
						iSize = 0
					Else
						iSize = m_arrReceiptText.Length
					End If

					ReDim Preserve Me.m_arrReceiptText(iSize)
					Me.m_arrReceiptText(iSize) = New cWebOrdersReceiptText.cWebOrdersReceiptTextRec
					Me.m_arrReceiptText(iSize).m_lLineNo = rstReceipt.LongValue("LineNum")
					Me.m_arrReceiptText(iSize).m_szReceiptText = rstReceipt.StringValue("ReceiptText")
					Me.m_arrReceiptText(iSize).m_lFlags1 = rstReceipt.LongValue("Flags1")

					rstReceipt.MoveNext()
				Loop
			End If

			rstReceipt.Close()

			Dim rstKPText As cWebOrdersKPText = New cWebOrdersKPText
			If rstKPText.Open("Select * From WebOrdersKPText Where Customer=" & CStr(Me.m_lCustomer) & " AND OrderNo=" & CStr(Me.m_lOrderNo)) = True Then
				Do While rstKPText.EOF = False
					If m_arrKPText Is Nothing Then
						iSize = 0
					Else
						iSize = m_arrKPText.Length
					End If

					ReDim Preserve Me.m_arrKPText(iSize)
					Me.m_arrKPText(iSize) = New cWebOrdersKPText.cWebOrdersKPTextRec
					Me.m_arrKPText(iSize).m_lLineNo = rstKPText.LongValue("LineNum")
					' KP text rows are read with the same columns as receipt text: LineNum,
					' ReceiptText and Flags1.
					Me.m_arrKPText(iSize).m_szReceiptText = rstKPText.StringValue("ReceiptText")
					Me.m_arrKPText(iSize).m_lFlags1 = rstKPText.LongValue("Flags1")

					rstKPText.MoveNext()
				Loop
			End If

			rstKPText.Close()
		End Sub


	End Class

	''' <summary>
	''' Returns Nothing when Open fails or no row matches. InitFromDatabase must run while this
	''' recordset is still open on the row, so Close comes after it.
	''' </summary>
	Public Function GetOrder(ByVal lCustomerID As Long, ByVal lOrderNo As Long) As cWebOrderHeadRec
		Dim rec As cWebOrderHeadRec = Nothing

		If Me.Open("Select * From WebOrdersHeader Where Customer=" & CStr(lCustomerID) & " AND OrderNo=" & CStr(lOrderNo), True) = True Then
			If Me.EOF = False Then
				rec = New cWebOrderHeadRec
				rec.InitFromDatabase(Me)

			End If
		End If
		Me.Close()

		Return rec
	End Function

	''' <summary>
	''' No retry here. Returns False by default when Open fails or no row matches; otherwise returns
	''' the result of Update.
	''' </summary>
	Public Function UpdateAcceptStatus(ByVal lCustomerNo As Long, ByVal lOrderNo As Long, ByVal eStatus As eNumAcceptStatus) As Boolean
		If Me.Open("Select * From WebOrdersHeader Where Customer = " & lCustomerNo & " AND OrderNo = " & lOrderNo) = True Then
			If Me.EOF = False Then
				Me.Edit()
				Me.SetField("AcceptStatus", eStatus)

				UpdateAcceptStatus = Me.Update
			End If
		End If
		Me.Close()
	End Function

	''' <summary>
	''' Same pattern as UpdateAcceptStatus, for the OrderStatus column. The status is a plain
	''' Integer with no enum check.
	''' </summary>
	Public Function UpdateOrderStatus(ByVal lCustomerNo As Long, ByVal lOrderNo As Long, ByVal eOrderStatus As Integer) As Boolean
		If Me.Open("Select * From WebOrdersHeader Where Customer = " & lCustomerNo & " AND OrderNo = " & lOrderNo) = True Then
			If Me.EOF = False Then
				Me.Edit()
				Me.SetField("OrderStatus", CInt(eOrderStatus))

				UpdateOrderStatus = Me.Update
			End If
		End If
		Me.Close()
	End Function

#End Region 'Methods

End Class
