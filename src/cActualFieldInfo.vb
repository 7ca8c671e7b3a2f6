' Holds four independent descriptions of one field: its name, a type given as text, a size and a
' .NET Type. Each property only reads or writes its own backing field, with no checks or
' conversion.
Imports System.Data.SqlClient

Public Class cActualFieldInfo
    Private m_szFieldName As String
    Private m_szFieldType As String
    Private m_iFieldSize As Integer
    Private m_objDataType As Type

    ''' <summary>
    ''' DataType and FieldType are stored separately, so nothing keeps the Type object consistent
    ''' with the type text.
    ''' </summary>
    Public Property DataType As Type
        Get
            Return m_objDataType
        End Get
        Set(ByVal Value As Type)
            m_objDataType = Value
        End Set
    End Property

    Public Property FieldSize As Integer
        Get
            Return m_iFieldSize
        End Get
        Set(ByVal Value As Integer)
            m_iFieldSize = Value
        End Set
    End Property

    Public Property FieldName As String
        Get
            Return m_szFieldName
        End Get
        Set(ByVal Value As String)
            m_szFieldName = Value
        End Set
    End Property

    Public Property FieldType As String
        Get
            Return m_szFieldType
        End Get
        Set(ByVal Value As String)
            m_szFieldType = Value
        End Set
    End Property
End Class
