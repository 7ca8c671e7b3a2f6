' Describes one database field: a kind from the enum, a length, decimal places, a SqlDbType, an
' offset flag and two names. Seperator derives from the kind the delimiter to wrap a literal value
' in. RenvaDexFieldName falls back to FieldName when it is unset. The other properties store
' values without validation, and Type and SQLType are set independently and never kept in step.
Imports System.Data.SqlClient
Public Class cFieldInfo

    Public Enum enumdbFieldType
        DateTime
        NumericField
        StringField
        KeyField
        nVarCharField
        VarCharField
        BitField
        MoneyField
        SmallDateTime
        Float
        Int
        BIGINT
        DatabaseDefault
        ForeignKeyField
    End Enum

    Private m_FieldName As String
    ''' <summary>
    ''' Defaults to DateTime, the first enum member (value 0), until Type is set.
    ''' </summary>
    Private m_Type As enumdbFieldType
    Private m_lPlaces As Int32
    Private m_lLength As Int32
    Private m_bOffsetField As Boolean
    Private m_eSqlType As SqlDbType
    Private m_RenvaDexFieldName As String
    Public ReadOnly Property Seperator() As String
        Get
            ' Gives a quote for the three string kinds (nVarChar, String, VarChar) and # for
            ' DateTime. Every other kind, including SmallDateTime, Money and the key fields,
            ' yields an empty string.
            Select Case m_Type
                Case enumdbFieldType.nVarCharField
                    Seperator = "'"
                Case enumdbFieldType.StringField
                    Seperator = "'"
                Case enumdbFieldType.DateTime
                    Seperator = "#"
                Case enumdbFieldType.VarCharField
                    Seperator = "'"
                Case Else
                    Seperator = String.Empty
            End Select
        End Get
    End Property
    Public Property OffsetField() As Boolean
        Get
            Return (m_bOffsetField)
        End Get
        Set(ByVal Value As Boolean)
            m_bOffsetField = Value
        End Set
    End Property
    Public Property SQLType() As SqlDbType
        Get
            Return (m_eSqlType)
        End Get
        Set(ByVal Value As SqlDbType)
            m_eSqlType = Value
        End Set
    End Property
    Public Property FieldLength() As Int32
        Get
            Return (m_lLength)
        End Get
        Set(ByVal Value As Int32)
            m_lLength = Value
        End Set
    End Property

    Public Property FieldName() As String
        Get
            Return m_FieldName
        End Get
        Set(ByVal Value As String)
            m_FieldName = Value
        End Set
    End Property

    Public Property RenvaDexFieldName() As String
        Get
            ' Null and empty both count as unset, so assigning an empty string restores the
            ' fallback. For example, with FieldName set and this left empty, the getter returns
            ' the FieldName value.
            If Not String.IsNullOrEmpty(m_RenvaDexFieldName) Then
                Return m_RenvaDexFieldName
            Else
                Return m_FieldName
            End If
        End Get
        Set(ByVal Value As String)
            m_RenvaDexFieldName = Value
        End Set
    End Property
    Public Property Type() As enumdbFieldType
        Get
            Return m_Type
        End Get
        Set(ByVal Value As enumdbFieldType)
            m_Type = Value
        End Set
    End Property

    Public Property DecimalPlaces() As Int32
        Get
            Return m_lPlaces
        End Get
        Set(ByVal Value As Int32)
            m_lPlaces = Value
        End Set
    End Property
End Class
