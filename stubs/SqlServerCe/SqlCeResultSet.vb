' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: result sets and updatable records.
Namespace System.Data.SqlServerCe

    ''' <summary>Rows of a table or query that can also take new rows.</summary>
    Public Class SqlCeResultSet
        Inherits SqlCeDataReader

        Public Function CreateRecord() As SqlCeUpdatableRecord
            Return Nothing
        End Function

        Public Sub Insert(ByVal objRecord As SqlCeUpdatableRecord)
        End Sub
    End Class

    ''' <summary>A row to be inserted through SqlCeResultSet.Insert.</summary>
    Public Class SqlCeUpdatableRecord

        Default Public Property Item(ByVal iIndex As Integer) As Object
            Get
                Return Nothing
            End Get
            Set(ByVal value As Object)
            End Set
        End Property

        Public Sub SetValue(ByVal iIndex As Integer, ByVal objValue As Object)
        End Sub

        Public Sub SetBoolean(ByVal iIndex As Integer, ByVal bValue As Boolean)
        End Sub

        Public Sub SetDecimal(ByVal iIndex As Integer, ByVal nValue As Decimal)
        End Sub

        Public Sub SetString(ByVal iIndex As Integer, ByVal szValue As String)
        End Sub

        Public Sub SetDateTime(ByVal iIndex As Integer, ByVal dtValue As DateTime)
        End Sub

        Public Sub SetChars(ByVal iIndex As Integer, ByVal lFieldOffset As Long, ByVal arrBuffer As Char(), ByVal iBufferOffset As Integer, ByVal iLength As Integer)
        End Sub
    End Class

End Namespace
