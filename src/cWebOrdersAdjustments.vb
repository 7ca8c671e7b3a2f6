''' <summary>
''' Maps the WebOrdersAdjustments table (seven columns keyed by ID, with a composite index on
''' Customer and OrderNo) and a nested record that copies one row into public fields. The column and
''' index lists are shared across instances and built on the first construction.
''' </summary>
Public Class cWebOrdersAdjustments : Inherits cRecordset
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
        TableName = "WebOrdersAdjustments"
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            Me.AddField("Customer", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            Me.AddField("OrderNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12, True, "")
            Me.AddField("AdjustmentNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            Me.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 64, False, "")
            Me.AddField("TotalValue", cFieldInfo.enumdbFieldType.NumericField, 2, 12, False, "")
            Me.AddField("Corrected", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
        End If
        ' Built once, like the field list; its single index covers Customer followed by OrderNo.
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
    ''' Holds one row's values in public fields, which in this class only InitFromDatabase sets.
    ''' </summary>
    Public Class cWebOrdersAdjustmentsRec
        Public m_lID As Long
        Public m_lCustomer As Long
        Public m_lOrderNo As Long
        Public m_lAdjustmentNo As Long
        Public m_szDescription As String
        Public m_dTotalValue As Double
        Public m_bCorrected As Boolean

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Accepts any cRecordset and reads by column name, so the recordset passed in must be
        ''' positioned on a row that has all seven of these columns; the cursor is not moved.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal rst As cRecordset)

            m_lID = rst.LongValue("ID")
            m_lCustomer = rst.LongValue("Customer")
            m_lOrderNo = rst.LongValue("OrderNo")
            m_lAdjustmentNo = rst.LongValue("AdjustmentNo")
            m_szDescription = rst.StringValue("Description")
            m_dTotalValue = rst.DoubleValue("TotalValue")
            m_bCorrected = rst.BoolValue("Corrected")
        End Sub


    End Class


End Class
