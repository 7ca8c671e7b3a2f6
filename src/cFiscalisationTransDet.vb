''' <summary>
''' Describes the FiscalisationTransDet table to the EposDatabase recordset base class by giving its
''' table name, sixteen column definitions and one index. The column and index collections are
''' Shared, so only the first instance constructed fills them, and every instance returns the same
''' collections through FieldInfo and IndexInfo. HeaderID is a BIGINT column and appears alongside
''' ID in the index.
''' </summary>
Public Class cFiscalisationTransDet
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

        ' Set on every instance, unlike the Shared collections, which are built only once.
        TableName = "FiscalisationTransDet"

        'Build field information
        If (m_FieldInfo Is Nothing) Then
            ' Assigned before the AddField calls, so the Is Nothing test fails for every later
            ' instance and the columns are added only once.
            m_FieldInfo = New cCollection
            'Add fields to this collection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            ' HeaderID is the only column here passed True as the fifth argument, and it is also
            ' part of the index below.
            AddField("HeaderID", cFieldInfo.enumdbFieldType.BIGINT, 0, 10, True, String.Empty)
            AddField("ReferenceType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("PosLineType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("ItemCaption", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
            ' Numeric columns pass 2 as the third argument, where every other column passes 0.
            AddField("Quantity", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("ItemId", cFieldInfo.enumdbFieldType.nVarCharField, 0, 15, False, "")
            AddField("BaseNetValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("BaseGrossValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("BaseTaxValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("BusinessTransactionType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("VatIdentification", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("VatPercent", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("NetValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("GrossValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("TaxValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
        End If

        'Build index collection info
        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection

            ' A Visual Basic bound of 1 gives two elements, indexes 0 and 1, which hold the two
            ' column names of the index.
            Dim strFields(1) As String
            strFields(0) = "ID"
            strFields(1) = "HeaderID"
            AddIndex(1, strFields, False)
        End If
    End Sub

    ''' <summary>
    ''' The empty body means calling this on this table has no effect.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub
End Class
