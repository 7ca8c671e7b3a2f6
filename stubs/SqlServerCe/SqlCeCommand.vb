' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: the command.
Namespace System.Data.SqlServerCe

    ''' <summary>Options for SqlCeCommand.ExecuteResultSet.</summary>
    <Flags()>
    Public Enum ResultSetOptions
        None = 0
        Updatable = 1
    End Enum

    ''' <summary>
    ''' A statement run on a SqlCeConnection. Its text goes through SqlCeSql.Rewrite on the way to
    ''' SQLite; with CommandType.TableDirect the text is a table name and the command reads that
    ''' whole table.
    ''' </summary>
    Public Class SqlCeCommand
        Implements IDisposable

        Private ReadOnly m_colParameters As New SqlCeParameterCollection()

        Public Sub New(ByVal szCommandText As String, Optional ByVal objConnection As SqlCeConnection = Nothing)
            CommandText = szCommandText
            Connection = objConnection
        End Sub

        Public Property CommandText() As String = String.Empty
        Public Property CommandType() As CommandType = CommandType.Text
        Public Property Connection() As SqlCeConnection

        Public ReadOnly Property Parameters() As SqlCeParameterCollection
            Get
                Return m_colParameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            If SqlCeSql.TryAlterColumn(OpenConnection(), CommandText) Then Return 0
            Using objCmd As SqliteCommand = NewCommand()
                Return objCmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Return New SqlCeDataReader(NewCommand())
        End Function

        ''' <summary>
        ''' The first value of the first row, or Nothing when no row comes back.
        ''' </summary>
        Public Function ExecuteScalar() As Object
            Using objCmd As SqliteCommand = NewCommand()
                Return objCmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' A reader that, with ResultSetOptions.Updatable, also inserts rows into the table read.
        ''' </summary>
        Public Function ExecuteResultSet(ByVal eOptions As ResultSetOptions) As SqlCeResultSet
            Return New SqlCeResultSet(NewCommand(), (eOptions And ResultSetOptions.Updatable) <> 0)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' The open SQLite connection of Connection.
        ''' </summary>
        Private Function OpenConnection() As SqliteConnection
            If Connection Is Nothing Then Throw New InvalidOperationException("The Connection property has not been set.")
            Return Connection.Inner
        End Function

        ''' <summary>
        ''' A SQLite command with this command's statement, rewritten for SQLite, and parameters.
        ''' </summary>
        Friend Function NewCommand() As SqliteCommand
            Dim szSQL As String = SqlCeSql.Rewrite(CommandText)
            If CommandType = CommandType.TableDirect Then szSQL = "SELECT * FROM [" & CommandText & "]"
            Dim objCmd As SqliteCommand = SqlCeSql.Command(OpenConnection(), szSQL)
            For Each objPair As KeyValuePair(Of String, Object) In m_colParameters.Items
                objCmd.Parameters.AddWithValue(objPair.Key, objPair.Value)
            Next
            Return objCmd
        End Function
    End Class

    ''' <summary>The parameters of a SqlCeCommand, by name ("@TableName") and value.</summary>
    Public Class SqlCeParameterCollection
        Friend ReadOnly Items As New List(Of KeyValuePair(Of String, Object))

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Sub AddWithValue(ByVal szName As String, ByVal objValue As Object)
            Items.Add(New KeyValuePair(Of String, Object)(szName, objValue))
        End Sub
    End Class

End Namespace
