' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: the connection.
Namespace System.Data.SqlServerCe

    ''' <summary>Connection to a .sdf file, opened as a SQLite database.</summary>
    Public Class SqlCeConnection
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(ByVal szConnectionString As String)
        End Sub

        Public Property ConnectionString() As String

        Public ReadOnly Property State() As ConnectionState
            Get
                Return ConnectionState.Closed
            End Get
        End Property

        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Function CreateCommand() As SqlCeCommand
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
