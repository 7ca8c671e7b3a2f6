' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: the command.
Namespace System.Data.SqlServerCe

    ''' <summary>Options for SqlCeCommand.ExecuteResultSet.</summary>
    <Flags()>
    Public Enum ResultSetOptions
        None = 0
        Updatable = 1
    End Enum

    ''' <summary>A command run on a SqlCeConnection.</summary>
    Public Class SqlCeCommand
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(ByVal szCommandText As String, Optional ByVal objConnection As SqlCeConnection = Nothing)
        End Sub

        Public Property CommandText() As String
        Public Property CommandType() As CommandType
        Public Property Connection() As SqlCeConnection

        Public ReadOnly Property Parameters() As SqlCeParameterCollection
            Get
                Return Nothing
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return 0
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Return Nothing
        End Function

        Public Function ExecuteScalar() As Object
            Return Nothing
        End Function

        Public Function ExecuteResultSet(ByVal eOptions As ResultSetOptions) As SqlCeResultSet
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The parameters of a SqlCeCommand.</summary>
    Public Class SqlCeParameterCollection
        Public Sub Clear()
        End Sub

        Public Sub AddWithValue(ByVal szName As String, ByVal objValue As Object)
        End Sub
    End Class

End Namespace
