' Defines the WebOrdersReceiptText table, which holds lines of text attached to a web order and
' identified by Customer and OrderNo. Each line carries a line number, up to 100 characters of
' text and a flags value. The constructor builds the shared field and index definitions once, and
' cWebOrdersReceiptTextRec copies one row out of a recordset. UpdateCache does nothing, so no
' cache is kept.
Imports CustomControl.RoundedListview

Public Class cWebOrdersReceiptText
    Inherits cRecordset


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
        TableName = "WebOrdersReceiptText"

        ' The Is Nothing check limits this to the first instance; every later instance reuses the
        ' same shared definitions.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")

            AddField("Customer", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            AddField("OrderNo", cFieldInfo.enumdbFieldType.NumericField, 0, 12, True, "")

            AddField("LineNum", cFieldInfo.enumdbFieldType.Int, 0, 12, False, "")

            AddField("ReceiptText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 100, False, "")

            AddField("Flags1", cFieldInfo.enumdbFieldType.Int, 0, 12, False, "")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Non-unique index over Customer then OrderNo, allowing several lines per order.
            AddIndex(1, New String() {"Customer", "OrderNo"}, False)
        End If
    End Sub

    ''' <summary>
    ''' Public fields mirror the columns of one row.
    ''' </summary>
    Public Class cWebOrdersReceiptTextRec
        Public m_lID As Long
        Public m_lCustomer As Long
        Public m_lOrderNo As Long
        Public m_lLineNo As Long
        Public m_szReceiptText As String
        Public m_lFlags1 As Long
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Reads the recordset's current row. LineNum is stored in m_lLineNo, and the Int columns
        ''' are widened to Long through LongValue.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal rst As cRecordset)
            m_lID = rst.LongValue("ID")
            m_lCustomer = rst.LongValue("Customer")
            m_lOrderNo = rst.LongValue("OrderNo")
            m_lLineNo = rst.LongValue("LineNum")
            m_szReceiptText = rst.StringValue("ReceiptText")
            m_lFlags1 = rst.LongValue("Flags1")
        End Sub
    End Class
End Class
