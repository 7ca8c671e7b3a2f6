''' <summary>
''' Table class for ReceiptHistory, one row per receipt kept for reprinting; cReceiptHistoryRec
''' (Receipt_Design.vb) reads a row. Not to be confused with FunctionFlags.cReceiptHistory, the
''' Receipt History function key.
''' </summary>
Public Class cReceiptHistory
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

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

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()
        TableName = "ReceiptHistory"

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' These column names must match cReceiptHistoryRec.InitFromDatabase.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("TransGUID", cFieldInfo.enumdbFieldType.StringField, 0, 40, False, String.Empty)
            AddField("TransPos", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("ClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("TrackType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("TrackOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("SaleTotal", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            AddField("SaleDate", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, String.Empty)
            AddField("TimeOfSale", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("TrackDesc", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, String.Empty)
            AddField("FileName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, String.Empty)
            AddField("EcrNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("MediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("Discount", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            AddField("AllMedia", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, String.Empty)
            AddField("PrintCount", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szFields(0) As String
            szFields(0) = "TransGUID"
            AddIndex(1, szFields, False)
        End If
    End Sub
End Class
