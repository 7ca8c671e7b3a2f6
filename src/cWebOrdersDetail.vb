''' <summary>
''' Maps the WebOrdersDetail table, whose seventeen columns are keyed by ID and grouped by Customer
''' and OrderNo, and a nested record that copies one row into public fields. The shared field and
''' index lists are built only on the first construction and reused by later instances. The only
''' index covers Customer then OrderNo, the same pair that cWebOrdersAdjustments indexes.
''' </summary>
Public Class cWebOrdersDetail : Inherits cRecordset
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing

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

    Public Overrides Sub UpdateCache()

    End Sub

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()
        TableName = "WebOrdersDetail"
        ' All seventeen columns are registered once; a column added here also needs a matching
        ' member and a matching read in cWebOrderDetailRec.InitFromDatabase.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            Me.AddField("Customer", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            Me.AddField("OrderNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12, True, "")
            Me.AddField("PLU", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            Me.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            Me.AddField("InitQty", cFieldInfo.enumdbFieldType.NumericField, 2, 12, False, "")
            Me.AddField("Qty", cFieldInfo.enumdbFieldType.NumericField, 2, 12, False, "")
            Me.AddField("Gross", cFieldInfo.enumdbFieldType.NumericField, 2, 12, False, "")
            Me.AddField("Net", cFieldInfo.enumdbFieldType.NumericField, 2, 12, False, "")
            Me.AddField("Vat", cFieldInfo.enumdbFieldType.NumericField, 2, 12, False, "")
            Me.AddField("VatRate", cFieldInfo.enumdbFieldType.NumericField, 2, 12, False, "")
            Me.AddField("TaxNo", cFieldInfo.enumdbFieldType.NumericField, 0, 15, False, "")
            Me.AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            Me.AddField("LinkedLineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            Me.AddField("Discount", cFieldInfo.enumdbFieldType.NumericField, 2, 12, False, "")
            Me.AddField("ModifierNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            Me.AddField("Corrected", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
        End If
        ' Guarded separately from the field list, so each shared list is built on its own the
        ' first time it is found to be Nothing.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrFields() As String
            ReDim arrFields(1)
            arrFields(0) = "Customer"
            arrFields(1) = "OrderNo"
            Me.AddIndex(1, arrFields, False)
        End If
    End Sub

    ''' <summary>
    ''' Holds one row. ModifierNo is read into an Integer with IntValue, while the other
    ''' whole-number columns go into Long members through LongValue.
    ''' </summary>
    Public Class cWebOrderDetailRec
        Public m_lID As Long
        Public m_lCustomer As Long
        Public m_lOrderNo As Long
        Public m_lPLU As Long
        Public m_szDescription As String
        Public m_dInitQty As Double
        Public m_dQty As Double
        Public m_dGross As Double
        Public m_dNet As Double
        Public m_dVat As Double
        Public m_dVatRate As Double
        Public m_lTaxNo As Long
        Public m_lLineNum As Long
        Public m_lLinkedLineNum As Long
        Public m_dDiscount As Double
        Public m_iModifierNo As Integer
        Public m_bCorrected As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the current row by column name from any cRecordset, so the caller must open it and
        ''' position it on a row with these seventeen columns first. Values are copied as stored;
        ''' LinkedLineNum, for example, is not looked up.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal rst As cRecordset)
            m_lID = rst.LongValue("ID")
            m_lCustomer = rst.LongValue("Customer")
            m_lOrderNo = rst.LongValue("OrderNo")
            m_lPLU = rst.LongValue("PLU")
            m_szDescription = rst.StringValue("Description")
            m_dInitQty = rst.DoubleValue("InitQty")
            m_dQty = rst.DoubleValue("Qty")
            m_dGross = rst.DoubleValue("Gross")
            m_dNet = rst.DoubleValue("Net")
            m_dVat = rst.DoubleValue("Vat")
            m_dVatRate = rst.DoubleValue("VatRate")
            m_lTaxNo = rst.LongValue("TaxNo")
            m_lLineNum = rst.LongValue("LineNum")
            m_lLinkedLineNum = rst.LongValue("LinkedLineNum")
            m_dDiscount = rst.DoubleValue("Discount")
            m_iModifierNo = rst.IntValue("ModifierNo")
            m_bCorrected = rst.BoolValue("Corrected")
        End Sub
    End Class
End Class
