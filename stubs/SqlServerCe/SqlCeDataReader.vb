' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: the forward reader.
Namespace System.Data.SqlServerCe

    ''' <summary>
    ''' Reads the rows a SqlCeCommand returns. Values come typed by the column's declared type:
    ''' BIT as Boolean, DATETIME as DateTime, BIGINT as Int64, INT as Int32, FLOAT as Double, REAL as
    ''' Single, NUMERIC, DECIMAL and MONEY as Decimal, the character types as String, IMAGE and
    ''' VARBINARY as Byte(). The typed getters convert what they find.
    ''' </summary>
    Public Class SqlCeDataReader
        Implements IDisposable

        Private ReadOnly m_objCommand As SqliteCommand
        Private ReadOnly m_objReader As SqliteDataReader

        Friend Sub New(ByVal objCommand As SqliteCommand)
            m_objCommand = objCommand
            Try
                m_objReader = objCommand.ExecuteReader()
            Catch
                objCommand.Dispose()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The SQLite connection the rows come from.
        ''' </summary>
        Friend ReadOnly Property Connection() As SqliteConnection
            Get
                Return m_objCommand.Connection
            End Get
        End Property

        Friend Function GetSchemaTable() As DataTable
            Return m_objReader.GetSchemaTable()
        End Function

        Public Function Read() As Boolean
            Return m_objReader.Read()
        End Function

        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return m_objReader.IsClosed
            End Get
        End Property

        Public ReadOnly Property FieldCount() As Integer
            Get
                Return m_objReader.FieldCount
            End Get
        End Property

        Public Function GetName(ByVal iIndex As Integer) As String
            Return m_objReader.GetName(iIndex)
        End Function

        Public Function GetFieldType(ByVal iIndex As Integer) As Type
            Return m_objReader.GetFieldType(iIndex)
        End Function

        ''' <summary>
        ''' The column's position; the name is matched without regard to case.
        ''' </summary>
        Friend Function GetOrdinal(ByVal szName As String) As Integer
            Return m_objReader.GetOrdinal(szName)
        End Function

        Public Function GetValue(ByVal iIndex As Integer) As Object
            Return m_objReader.GetValue(iIndex)
        End Function

        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As Object
            Get
                Return GetValue(iIndex)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal szName As String) As Object
            Get
                Return GetValue(GetOrdinal(szName))
            End Get
        End Property

        Public Function IsDBNull(ByVal iIndex As Integer) As Boolean
            Return m_objReader.IsDBNull(iIndex)
        End Function

        Public Function GetString(ByVal iIndex As Integer) As String
            Return Convert.ToString(GetValue(iIndex), CultureInfo.InvariantCulture)
        End Function

        Public Function GetInt32(ByVal iIndex As Integer) As Integer
            Return Convert.ToInt32(GetValue(iIndex), CultureInfo.InvariantCulture)
        End Function

        Public Function GetInt64(ByVal iIndex As Integer) As Long
            Return Convert.ToInt64(GetValue(iIndex), CultureInfo.InvariantCulture)
        End Function

        Public Function GetDecimal(ByVal iIndex As Integer) As Decimal
            Return Convert.ToDecimal(GetValue(iIndex), CultureInfo.InvariantCulture)
        End Function

        Public Function GetDateTime(ByVal iIndex As Integer) As DateTime
            Return Convert.ToDateTime(GetValue(iIndex), CultureInfo.InvariantCulture)
        End Function

        Public Function GetBoolean(ByVal iIndex As Integer) As Boolean
            Return Convert.ToBoolean(GetValue(iIndex), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Ends the reading and frees its statement, so the table can be changed again.
        ''' </summary>
        Public Sub Close()
            m_objReader.Close()
            m_objCommand.Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
