' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: data adapter and command builder.
Namespace System.Data.SqlServerCe

    ''' <summary>Fills a DataSet from a SELECT and writes its changes back.</summary>
    Public Class SqlCeDataAdapter
        Implements IDisposable

        Public Sub New(ByVal szSelect As String, ByVal objConnection As SqlCeConnection)
        End Sub

        Public Property SelectCommand() As SqlCeCommand

        Public Function Fill(ByVal ds As DataSet, ByVal szTable As String) As Integer
            Return 0
        End Function

        Public Function FillSchema(ByVal ds As DataSet, ByVal eType As SchemaType, ByVal szTable As String) As DataTable()
            Return Nothing
        End Function

        Public Function Update(ByVal ds As DataSet, ByVal szTable As String) As Integer
            Return 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Makes the INSERT, UPDATE and DELETE commands of a SqlCeDataAdapter.</summary>
    Public Class SqlCeCommandBuilder
        Implements IDisposable

        Public Sub New(ByVal objAdapter As SqlCeDataAdapter)
            DataAdapter = objAdapter
        End Sub

        Public Property DataAdapter() As SqlCeDataAdapter

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
