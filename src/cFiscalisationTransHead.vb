''' <summary>
''' Describes the FiscalisationTransHead table to the EposDatabase recordset base class by giving
''' its table name, fourteen column definitions and a single-column index. The column and index
''' collections are Shared, so only the first instance constructed fills them, and all instances
''' return the same collections through FieldInfo and IndexInfo.
''' </summary>
Public Class cFiscalisationTransHead
    Inherits EposDatabase.cRecordset

    ''' <summary>
    ''' Shared by all instances and Nothing until the first constructor call fills it, as are the
    ''' two collections below.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection = Nothing
    Private Shared m_CollProgramInfo As cCollection = Nothing
    Private Shared m_CollIndexes As cCollection = Nothing

    Public Overrides ReadOnly Property IndexInfo() As EposDatabase.cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As EposDatabase.cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As EposDatabase.cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        ' Set on every instance, while the Shared collections are built only on the first.
        TableName = "FiscalisationTransHead"

        'Build field information
        If (m_FieldInfo Is Nothing) Then
            ' Created before the AddField calls, so later constructions skip this block and no
            ' column is added twice.
            m_FieldInfo = New cCollection
            'Add fields to this collection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            ' DocumentGuid is the only column here passed True as the fifth argument, and it is
            ' the column the index is built on.
            AddField("DocumentGuid", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, True, "")
            AddField("DocumentId", cFieldInfo.enumdbFieldType.nVarCharField, 0, 20, False, "")
            AddField("DocumentNumber", cFieldInfo.enumdbFieldType.nVarCharField, 0, 20, False, "")
            AddField("CreateDate", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, "")
            AddField("BookDate", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, "")
            AddField("DocumentType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("UserId", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("FiscalDocumentStartTime", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("FiscalDocumentRevision", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("FiscalDocumentNumber", cFieldInfo.enumdbFieldType.nVarCharField, 0, 20, False, "")
            AddField("RequestCompletionTime", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, "")
            ' Bit columns pass 1 as the fourth argument, where the other columns pass 6, 10, 20 or
            ' 50.
            AddField("IsTraining", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("CancellationDocument", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
        End If

        'Build index collection info
        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection

            ' A bound of 0 gives a one-element array, so the index covers DocumentGuid alone.
            Dim strFields(0) As String
            strFields(0) = "DocumentGuid"
            AddIndex(1, strFields, False)
        End If
    End Sub

    ''' <summary>
    ''' The empty body means calling this on this table has no effect.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub
End Class
