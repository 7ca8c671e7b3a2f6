''' <summary>
''' vRefCodes table: V Ref number blocks held per Location and Till. NextNo, UsedCount and
''' IssuedCount track how far the current block has been used.
''' </summary>
Public Class cVRefCodes
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return (m_CollIndexes)
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return (m_CollProgramInfo)
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return (m_FieldInfo)
        End Get
    End Property

    Public Sub New()
        TableName = "vRefCodes"

        ' The field list is shared by all instances and built by the first constructor call only.
        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)       'ID
            AddField("Location", cFieldInfo.enumdbFieldType.StringField, 0, 6, True, "")         'Location ID.
            AddField("Till", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")          'Till No.
            AddField("VRef", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")          'V Ref No
            AddField("VoucherNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")     'Voucher Number
            AddField("NextNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")        'The next number to be issued
            AddField("UsedCount", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")     'Number of numbers that have been issued by this till from the block being currently used.
            AddField("IssuedCount", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")     'Number of numbers allocated in the current block to this terminal.
        End If

        ' Built once and shared, like the field list. Only Location is indexed, so a lookup by
        ' Till or VoucherNo alone gets no help from this index.
        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection

            Dim szFields() As String = {"Location"}
            AddIndex(1, szFields, False)
        End If
    End Sub


End Class
