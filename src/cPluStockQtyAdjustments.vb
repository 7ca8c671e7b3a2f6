''' <summary>
''' Maps the PluStockQtyAdjustments table. Each row holds an accumulated quantity adjustment for one
''' PLU at one exact timestamp, with a reason code and a submitted flag. The engine's adjustment
''' branch looks up a row by DateTimeChanged and PluNo, then adds to its Quantity or creates it
''' unsubmitted. MakeBalance sums Quantity per PLU into the balance, and a reset deletes the rows.
''' The field and index lists are shared and are filled once, by the first constructor call.
''' </summary>
Public Class cPluStockQtyAdjustments
    Inherits cRecordset
#Region "Field Data"
    Private Shared m_FieldInfo As cCollection

#End Region

#Region "Indexes Info Data"

#End Region

#Region "Property Accessors"

#End Region

#Region "Collection Info"
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
#End Region

#Region "Cache"
    Private Shared m_Cache As Hashtable = Nothing
#End Region

#Region "Collection access methods"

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

    ''' <summary>
    ''' Return field info
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()

        TableName = "PluStockQtyAdjustments"

        ' Object collections
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
        End If

        ' Field Information
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("DateTimeChanged", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False)
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False)
            AddField("Quantity", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)
            AddField("ReasonCode", cFieldInfo.enumdbFieldType.Int, 0, 10, False)
            AddField("Submitted", cFieldInfo.enumdbFieldType.BitField, 0, 1, False)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()

            ' asFields(1) declares a two-element array, so the index spans DateTimeChanged and
            ' then PluNo. This is the same pair the adjustment lookup filters on.
            Dim asFields(1) As String
            asFields(0) = "DateTimeChanged"
            asFields(1) = "PluNo"
            AddIndex(1, asFields, False)
        End If
        
    End Sub

#End Region

    ''' <summary>
    ''' The cache hooks are empty overrides, so this class keeps no in-memory copy of adjustment
    ''' rows.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        '' do nothing
    End Sub

    Public Overrides Sub DeleteCacheRec()
        '' do nothing
    End Sub
End Class
