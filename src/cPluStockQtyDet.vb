' Maps PluStockQtyDet, where each row records QuantityMade for a PLU under a HeaderId. Summed per
' PLU, these rows give the opening balance used by MakeBalance and CalcArivedTotals, and a reset
' deletes them. Option Strict Off permits implicit narrowing conversions throughout the file.
Option Strict Off
Option Explicit On

''' <summary>
''' The field and index lists are shared across instances. Only UpdateCache is overridden here, so
''' DeleteCacheRec keeps the base class behaviour.
''' </summary>
Public Class cPluStockQtyDet
    Inherits cRecordset

#Region "Field Data"
    Private Shared m_FieldInfo As cCollection

#End Region

#Region "Indexes Info Data"
    Private Shared m_CollIndexes As cCollection

#End Region

#Region "Property Accessors"

#End Region

    Private Shared m_CollProgramInfo As cCollection

#Region "Cache"
    Private Shared m_Cache As Hashtable = Nothing
#End Region

#Region "Object Info Methods"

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

    ''' <summary>
    ''' Return field info
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()
        TableName = "PluStockQtyDet"

        ' Object collections
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
        End If

        ' Field Information
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("HeaderId", cFieldInfo.enumdbFieldType.BIGINT, 0, 10, False)
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False)
            AddField("QuantityMade", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()

            ' Two-element array: the index covers HeaderId followed by PluNo.
            Dim asFields(1) As String
            asFields(0) = "HeaderId"
            asFields(1) = "PluNo"
            AddIndex(1, asFields, False)
        End If
        
    End Sub

#End Region

End Class
