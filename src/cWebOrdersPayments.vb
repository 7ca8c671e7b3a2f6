''' <summary>
''' Maps the WebOrdersPayments table, which holds payment rows tied to an order, onto cRecordset.
''' The first constructor call builds the shared field and index lists. The index spans Customer and
''' OrderNo, the pair used to find an order's payments. AddPayment appends one row, and
''' cWebOrdersHead reads these rows into cWebOrdersPaymentsRec entries.
''' </summary>
Public Class cWebOrdersPayments
	Inherits cRecordset

#Region "Statics"
	Private Shared m_FieldInfo As cCollection
	Private Shared m_CollProgramInfo As cCollection
	Private Shared m_CollIndexes As cCollection

	Private Shared m_Cache As Hashtable = Nothing

#End Region

#Region "Properties Overrides"

	Public Overrides ReadOnly Property IndexInfo() As cCollection
		Get
			Return m_CollIndexes
		End Get
	End Property

	Public Class cWebOrdersPaymentsRec
		Public m_lID As Long
		Public m_lCustomer As Long
		Public m_lOrderNo As Long
		Public m_lMediaNo As Long
		Public m_szCardNo As String
		Public m_dTakings As Double
		Public m_bCorrected As Boolean

		''' <summary>
		''' Fills every field except m_bCorrected, which keeps its default.
		''' </summary>
		Public Sub InitFromDataBase(ByVal rst As cRecordset)
			m_lID = rst.LongValue("ID")
			m_lCustomer = rst.LongValue("Customer")
			m_lOrderNo = rst.LongValue("OrderNo")
			m_lMediaNo = rst.LongValue("MediaNo")
			m_szCardNo = rst.StringValue("CardNo")
			m_dTakings = rst.DoubleValue("Takings")
		End Sub
	End Class

	Public Overrides ReadOnly Property ProgramInfo() As cCollection
		Get
			Return m_CollProgramInfo
		End Get
	End Property


	Public Overrides Sub UpdateCache()
	End Sub

	Public Overrides ReadOnly Property FieldInfo() As cCollection
		Get
			Return m_FieldInfo
		End Get
	End Property
#End Region 'Properties Overrides

	Public Sub New()
		TableName = "WebOrdersPayments"

		If m_FieldInfo Is Nothing Then
			m_FieldInfo = New cCollection()
			AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
			AddField("Customer", cFieldInfo.enumdbFieldType.NumericField, 0, 12)
			AddField("OrderNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12, True)
			AddField("MediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12)
			AddField("CardNo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 64)
			AddField("Takings", cFieldInfo.enumdbFieldType.NumericField, 2, 12)
		End If

		If m_CollIndexes Is Nothing Then
			m_CollIndexes = New cCollection()
			Dim sIndex(-1) As String
			ReDim sIndex(1)
			sIndex(0) = "Customer"
			sIndex(1) = "OrderNo"
			AddIndex(1, sIndex, False)
		End If

	End Sub

	''' <summary>
	''' Note the parameter order: order number comes before customer. The query on id=-1 is used to
	''' get a recordset that AddNew can append to. CardNo is stored blank, and the result of Update
	''' is not passed back to the caller.
	''' </summary>
	Public Sub AddPayment(ByVal lOrderNo As Long, ByVal lCustomer As Long, ByVal lMediaNo As Long, ByVal dTakings As Decimal)
		If Me.Open("Select * From WebOrdersPayments Where id=-1") = True Then
			Me.AddNew()
			Me.SetField("OrderNo", lOrderNo)
			Me.SetField("Customer", lCustomer)
			Me.SetField("MediaNo", lMediaNo)
			Me.SetField("CardNo", "")
			Me.SetField("Takings", dTakings)
			Me.Update()
		End If
		Me.Close()
	End Sub

End Class
