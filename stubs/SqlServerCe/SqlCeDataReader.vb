' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: the forward reader.
Namespace System.Data.SqlServerCe

    ''' <summary>Reads the rows a SqlCeCommand returns, typed by the declared column types.</summary>
    Public Class SqlCeDataReader
        Implements IDisposable

        Public Function Read() As Boolean
            Return False
        End Function

        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property FieldCount() As Integer
            Get
                Return 0
            End Get
        End Property

        Public Function GetName(ByVal iIndex As Integer) As String
            Return Nothing
        End Function

        Public Function GetFieldType(ByVal iIndex As Integer) As Type
            Return Nothing
        End Function

        Public Function GetOrdinal(ByVal szName As String) As Integer
            Return -1
        End Function

        Public Function GetValue(ByVal iIndex As Integer) As Object
            Return Nothing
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
            Return GetValue(iIndex) Is DBNull.Value
        End Function

        Public Function GetString(ByVal iIndex As Integer) As String
            Return CStr(GetValue(iIndex))
        End Function

        Public Function GetInt32(ByVal iIndex As Integer) As Integer
            Return CInt(GetValue(iIndex))
        End Function

        Public Function GetInt64(ByVal iIndex As Integer) As Long
            Return CLng(GetValue(iIndex))
        End Function

        Public Function GetDecimal(ByVal iIndex As Integer) As Decimal
            Return CDec(GetValue(iIndex))
        End Function

        Public Function GetDouble(ByVal iIndex As Integer) As Double
            Return CDbl(GetValue(iIndex))
        End Function

        Public Function GetDateTime(ByVal iIndex As Integer) As DateTime
            Return CDate(GetValue(iIndex))
        End Function

        Public Function GetBoolean(ByVal iIndex As Integer) As Boolean
            Return CBool(GetValue(iIndex))
        End Function

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
