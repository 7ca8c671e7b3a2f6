''' <summary>
''' Describes the StockTakingCountValues table to the cRecordset base. Each row holds a location,
''' category, product number and line number, with count, size and unit columns for both SK and RU,
''' plus SubCat and ItemType. The first instance builds the Shared field list and an index on
''' Location then Category, and later instances reuse them through the overridden properties.
''' </summary>
Public Class cStockTakingCountValues
    Inherits cRecordset

    Public Sub New()
        TableName = "StockTakingCountValues"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If

        ' AddField runs only while the Shared collection is first being built, so a column added
        ' here applies to every instance.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 6, False, "")
            AddField("Category", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("ProductNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("LineNum", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("SKCount", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
            AddField("SKSize", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
            AddField("SKUnit", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("RUCount", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
            AddField("RUSize", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
            AddField("RUUnit", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("SubCat", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("ItemType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 is composite, ordered Location first and Category second.
            Dim szParts() As String = {"Location", "Category"}
            AddIndex(1, szParts)
        End If

    End Sub

    Private Shared m_FieldInfo As cCollection ' Collection of field definitions.
    Private Shared m_CollProgramInfo As cCollection ' Collection of program info
    Private Shared m_CollIndexes As cCollection

    Private Shared m_Cache As Hashtable = Nothing

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides Sub UpdateCache()
        'No caching of data .. need to make it up to date
    End Sub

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
End Class
