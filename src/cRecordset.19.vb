Partial Public Class cRecordset

#Region "Open And Close"

    ''' <summary>
    ''' Read-only open used by Open(szSelectString, True): runs SelectString through a data reader
    ''' on the engine's shared connection and stands on the first row, so EOF is True at once for
    ''' an empty result. MoveNext, Fields and the typed values then read from that reader; Fields
    ''' cannot write. Any earlier reader or data set of this instance is released first.
    ''' </summary>
    Private Function OpenReader() As Boolean
        Close()
        m_Error.Description = String.Empty
        GetTableName()
        If Not OpenConnection() Then
            Return False
        End If

        Try
            Select Case m_eDatabase
                Case eDatabase.eSqlCompact
                    m_ObjCompactCommand = New SqlServerCe.SqlCeCommand(SelectString, m_ObjCompactConnection)
                    m_ObjCompactDataReader = m_ObjCompactCommand.ExecuteReader()
                    If StartReader(m_ObjCompactDataReader) Then Return True
                Case eDatabase.eLocalDB, eDatabase.eSQLServerFull
                    ' ExecuteReader keeps its own failure in m_Error and leaves the reader Nothing.
                    ExecuteReader()
                    If StartReader(m_ObjFullDataReader) Then Return True
                Case eDatabase.eAccess
                    m_ODBC_Cmd = New Odbc.OdbcCommand(SelectString, m_ODBC_Connection)
                    m_ODBC_Dr = m_ODBC_Cmd.ExecuteReader()
                    If StartReader(m_ODBC_Dr) Then Return True
            End Select
        Catch ex As Exception
            SetExecuteError(ex, SelectString, True)
        End Try

        Close()
        Return False
    End Function

    ''' <summary>
    ''' Describes the reader's columns in m_CollFields, the way Open does for a data set, and reads
    ''' the first row. The ID of that row is taken from the first column (-99 when it is not a
    ''' number, -1 when there is no row). Returns False for a reader that is Nothing.
    ''' </summary>
    Private Function StartReader(ByVal objReader As IDataReader) As Boolean
        If objReader Is Nothing Then Return False

        If m_CollFields Is Nothing Then
            m_CollFields = New cCollection()
        Else
            m_CollFields.Clear()
        End If
        m_FieldCount = 0
        For I As Integer = 0 To objReader.FieldCount - 1
            Dim InfoObj As New cActualFieldInfo
            InfoObj.FieldName = objReader.GetName(I)
            InfoObj.DataType = objReader.GetFieldType(I)
            InfoObj.FieldType = InfoObj.DataType.FullName
            m_CollFields.AddItem(InfoObj.FieldName, InfoObj)
            m_FieldCount = m_FieldCount + 1
        Next

        mEOF = Not objReader.Read()
        If mEOF Then
            m_ID = -1
            m_lRecPos = -1
        Else
            m_lRecPos = 0
            Try
                m_ID = objReader.GetValue(0)
            Catch ex As Exception
                m_ID = -99
            End Try
        End If
        m_bISOpen = True
        m_lOpenTableCount += 1
        Return True
    End Function

    ''' <summary>
    ''' Releases what the last Open left behind: the readers, the result set, the commands, the
    ''' data adapters with their command builders and the data set with its table and row. The
    ''' shared connection stays open. Afterwards EOF is True and ID is -99, so Delete and Update
    ''' refuse to run until the next Open. Safe to call when nothing is open.
    ''' </summary>
    Public Sub Close()
        DisposeCEDataReader(m_ObjCompactDataReader)
        DisposeCEDataReader(m_ObjCompactResultSet)
        DisposeDataReader(m_ObjFullDataReader)
        DisposeODBCDataReader(m_ODBC_Dr)

        DisposeCESQLCommand(m_ObjCompactCommand)
        DisposeSQLCommand(m_ObjFullCommand)
        DisposeODBCSQLCommand(m_ODBC_Cmd)

        ' Adapters go before their command builders, as Open releases them.
        DisposeCompactDataAdaptor(m_ObjCompactDataAdaptor)
        m_ObjCompactDataAdaptor = Nothing
        DisposeFullDataAdaptor(m_ObjFullDataAdaptor)
        m_ObjFullDataAdaptor = Nothing
        DisposeDataAdaptor(m_ODBC_Da)
        m_ODBC_Da = Nothing
        DisposeItem(m_ObjCompactCommandBuilder)
        m_ObjCompactCommandBuilder = Nothing
        DisposeItem(m_ObjFullCommandBuilder)
        m_ObjFullCommandBuilder = Nothing
        DisposeItem(m_ODBC_CommandBuilder)
        m_ODBC_CommandBuilder = Nothing

        DisposeItem(m_ds)
        m_ds = Nothing
        m_dt = Nothing
        m_drow = Nothing

        m_ID = -99
        m_lRecPos = -1
        mEOF = True
        If m_bISOpen Then
            m_bISOpen = False
            m_lOpenTableCount -= 1
        End If
    End Sub

    ''' <summary>
    ''' Sets m_szTableName, the name Open gives the DataSet table and Delete deletes from, to the
    ''' table after the first FROM of SelectString that is outside brackets and quotes. For example
    ''' "Select * From Plu Where PluNo=1" gives "Plu". Without such a FROM it stays TableName.
    ''' </summary>
    Private Sub GetTableName()
        Dim szSQL As String = SelectString
        Dim iDepth As Integer = 0
        Dim bQuote As Boolean = False

        m_szTableName = TableName
        For I As Integer = 0 To szSQL.Length - 5
            Select Case szSQL.Chars(I)
                Case "'"c
                    bQuote = Not bQuote
                Case "("c
                    If Not bQuote Then iDepth += 1
                Case ")"c
                    If Not bQuote Then iDepth -= 1
                Case Else
                    If Not bQuote AndAlso iDepth = 0 AndAlso String.Compare(szSQL, I, "FROM", 0, 4, True) = 0 AndAlso
                       (I = 0 OrElse Char.IsWhiteSpace(szSQL.Chars(I - 1))) AndAlso Char.IsWhiteSpace(szSQL.Chars(I + 4)) Then
                        Dim arrWords() As String = szSQL.Substring(I + 4).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, ","c, ";"c, ")"c}, StringSplitOptions.RemoveEmptyEntries)
                        If arrWords.Length > 0 AndAlso Not arrWords(0).StartsWith("(") Then
                            m_szTableName = arrWords(0)
                        End If
                        Exit For
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Disposes a SqlClient adapter and its commands; Nothing is ignored.
    ''' </summary>
    Private Sub DisposeFullDataAdaptor(ByVal da As SqlClient.SqlDataAdapter)
        DisposeDataAdaptor(da)
    End Sub

    ''' <summary>
    ''' Disposes a SQL Server Compact adapter and its commands; Nothing is ignored.
    ''' </summary>
    Private Sub DisposeCompactDataAdaptor(ByVal da As SqlServerCe.SqlCeDataAdapter)
        DisposeDataAdaptor(da)
    End Sub

    ''' <summary>
    ''' Disposes the adapter's select, insert, update and delete commands, then the adapter,
    ''' ignoring errors. The connection the commands use stays open.
    ''' </summary>
    Private Sub DisposeDataAdaptor(ByVal da As IDbDataAdapter)
        If da Is Nothing Then Exit Sub
        For Each objCmd As IDbCommand In New IDbCommand() {da.SelectCommand, da.InsertCommand, da.UpdateCommand, da.DeleteCommand}
            DisposeItem(objCmd)
        Next
        DisposeItem(CType(da, IDisposable))
    End Sub

    ''' <summary>
    ''' Disposes one object, ignoring Nothing and errors.
    ''' </summary>
    Private Sub DisposeItem(ByVal obj As IDisposable)
        If obj Is Nothing Then Exit Sub
        Try
            obj.Dispose()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Execute"

    ''' <summary>
    ''' Runs a statement that returns no rows, such as "Delete From Plu Where PluNo=5", on the
    ''' engine's shared connection. Returns False when the connection will not open or the
    ''' statement fails; the failure is kept in m_Error (the provider's error code, else 999999)
    ''' and, with bLogError, written to the RecordSet log with the statement.
    ''' </summary>
    Public Function Execute(ByVal szSQL As String, Optional ByVal bLogError As Boolean = True) As Boolean
        m_Error.ErrorCode = 0
        m_Error.Description = String.Empty
        If Not OpenConnection(Nothing) Then
            Return False
        End If

        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                Return ExecuteCommand(New SqlServerCe.SqlCeCommand(szSQL, m_ObjCompactConnection), bLogError)
            Case eDatabase.eLocalDB, eDatabase.eSQLServerFull
                Return ExecuteCommand(New SqlClient.SqlCommand(szSQL, m_ObjFullConnection), bLogError)
            Case eDatabase.eAccess
                Return ExecuteCommand(New Odbc.OdbcCommand(szSQL, m_ODBC_Connection), bLogError)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Runs a statement at server level. On SQL Server and LocalDB it gets a connection of its own
    ''' from ConnectionString(False), with the SA account and no Database key, so statements such as
    ''' ALTER DATABASE, DBCC or KILL run apart from the store database's shared connection; the
    ''' statement may take iTimeout seconds. Compact and Access have no server, so there it runs
    ''' through Execute on the shared connection.
    ''' </summary>
    Public Function ExecuteNoneDatabase(ByVal szSQL As String, Optional ByVal bLogError As Boolean = True, Optional ByVal iTimeout As Integer = 30) As Boolean
        Select Case m_eDatabase
            Case eDatabase.eLocalDB, eDatabase.eSQLServerFull
                m_Error.ErrorCode = 0
                m_Error.Description = String.Empty
                Dim objConnection As SqlClient.SqlConnection = Nothing
                Try
                    objConnection = New SqlClient.SqlConnection(ConnectionString(False))
                    objConnection.Open()
                Catch ex As Exception
                    SetExecuteError(ex, szSQL, bLogError)
                    CloseSQLConnection(objConnection)
                    Return False
                End Try
                Dim objCmd As New SqlClient.SqlCommand(szSQL, objConnection)
                objCmd.CommandTimeout = iTimeout
                Dim bRetVal As Boolean = ExecuteCommand(objCmd, bLogError)
                CloseSQLConnection(objConnection)
                Return bRetVal
        End Select
        Return Execute(szSQL, bLogError)
    End Function

    ''' <summary>
    ''' ExecuteNoneDatabase for long statements, such as rebuilding every index; iTimeout is in
    ''' seconds.
    ''' </summary>
    Public Function ExecuteWithTimeout(ByVal szSQL As String, ByVal iTimeout As Integer) As Boolean
        Return ExecuteNoneDatabase(szSQL, True, iTimeout)
    End Function

    ''' <summary>
    ''' Runs the command and disposes it; a failure goes to SetExecuteError.
    ''' </summary>
    Private Function ExecuteCommand(ByVal objCmd As IDbCommand, ByVal bLogError As Boolean) As Boolean
        Dim bRetVal As Boolean = True
        Try
            objCmd.ExecuteNonQuery()
        Catch ex As Exception
            SetExecuteError(ex, objCmd.CommandText, bLogError)
            bRetVal = False
        End Try
        DisposeItem(objCmd)
        Return bRetVal
    End Function

    ''' <summary>
    ''' Keeps a failed statement's error in m_Error: the provider's error code (SqlException gives
    ''' -2146232060, which CreateIndex and DropIndex look for), else 999999. With bLogError it is
    ''' logged through HandleException.
    ''' </summary>
    Private Sub SetExecuteError(ByVal ex As Exception, ByVal szSQL As String, ByVal bLogError As Boolean)
        m_Error.ErrorCode = 999999
        If TypeOf ex Is Common.DbException Then m_Error.ErrorCode = CType(ex, Common.DbException).ErrorCode
        m_Error.Description = ex.Message
        If bLogError Then HandleException(ex, szSQL, False)
    End Sub

    ''' <summary>
    ''' Writes a failed statement and its error to the RecordSet log. With bThrow the exception is
    ''' then passed on to the caller.
    ''' </summary>
    Private Sub HandleException(ByVal ex As Exception, ByVal szSQL As String, ByVal bThrow As Boolean)
        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName & " SQL = " & szSQL)
        If bThrow Then Throw ex
    End Sub

    ''' <summary>
    ''' Deletes the rows that match szWhereClause, given without WHERE (for example "ID=5"), or every
    ''' row of the table when it is empty. Returns the result of Execute; the cache is left to the
    ''' caller.
    ''' </summary>
    Public Function DeleteALL(Optional ByVal szWhereClause As String = "") As Boolean
        Dim szSQL As String = "DELETE FROM " & TableName
        If szWhereClause <> String.Empty Then szSQL &= " WHERE " & szWhereClause
        Return Execute(szSQL, True)
    End Function

#End Region

#Region "Record"

    ''' <summary>
    ''' The identity the engine gave the row this connection added last, read with SELECT
    ''' @@IDENTITY on the shared connection, so Update reads it straight after its insert. Returns
    ''' 0 when no identity has been made and -1 when the connection or the query fails.
    ''' </summary>
    Public Function GetID() As Long
        Dim objCmd As IDbCommand = Nothing
        Dim objReader As IDataReader = Nothing
        Dim lRetVal As Long = -1
        If Not OpenConnection(Nothing) Then
            Return lRetVal
        End If

        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                objCmd = New SqlServerCe.SqlCeCommand("SELECT @@IDENTITY", m_ObjCompactConnection)
            Case eDatabase.eLocalDB, eDatabase.eSQLServerFull
                objCmd = New SqlClient.SqlCommand("SELECT @@IDENTITY", m_ObjFullConnection)
            Case eDatabase.eAccess
                objCmd = New Odbc.OdbcCommand("SELECT @@IDENTITY", m_ODBC_Connection)
        End Select
        If objCmd Is Nothing Then Return lRetVal

        Try
            objReader = objCmd.ExecuteReader()
            If objReader.Read() Then
                If objReader.GetValue(0) Is DBNull.Value Then
                    lRetVal = 0
                Else
                    lRetVal = CLng(objReader.GetValue(0))
                End If
            End If
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
            lRetVal = -1
        End Try
        If objReader IsNot Nothing Then
            Try
                objReader.Close()
            Catch ex As Exception
            End Try
        End If
        DisposeItem(objReader)
        DisposeItem(objCmd)
        Return lRetVal
    End Function

    ''' <summary>
    ''' Writes one field of the current row, the same as Fields(szField) = objValue.
    ''' </summary>
    Public Sub SetField(ByVal szField As String, ByVal objValue As Object)
        Fields(szField) = objValue
    End Sub

#End Region

End Class
