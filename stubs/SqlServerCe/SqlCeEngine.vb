' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: the engine that creates and repairs .sdf files.
Namespace System.Data.SqlServerCe

    ''' <summary>How SqlCeEngine.Repair treats damaged rows.</summary>
    Public Enum RepairOption
        DeleteCorruptedRows = 0
        RecoverCorruptedRows = 1
    End Enum

    ''' <summary>Creates and repairs the database a connection string names.</summary>
    Public Class SqlCeEngine
        Implements IDisposable

        Public Sub New(ByVal szConnectionString As String)
        End Sub

        Public Sub CreateDatabase()
        End Sub

        Public Sub Repair(ByVal szConnectionString As String, ByVal eOption As RepairOption)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
