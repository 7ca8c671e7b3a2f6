Partial Public Class cRecordset

#Region "Open And Close"

    ''' <summary>
    ''' Read-only open used by Open(szSelectString, True): runs SelectString through a data reader
    ''' on the engine's shared connection and stands on the first row, so EOF is True at once for
    ''' an empty result. MoveNext, Fields and the typed values then read from that reader; Fields
    ''' cannot write. Any earlier reader or data set of this instance is released first.
    ''' </summary>
    Private Function OpenReader() As Boolean
        Dim bOpened As Boolean = False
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
                    If m_ObjCompactDataReader IsNot Nothing Then
                        bOpened = DescribeReader(m_ObjCompactDataReader.FieldCount, AddressOf m_ObjCompactDataReader.GetName, AddressOf m_ObjCompactDataReader.GetFieldType)
                    End If
                Case eDatabase.eLocalDB, eDatabase.eSQLServerFull
                    ' ExecuteReader keeps its own failure in m_Error and leaves the reader Nothing.
                    ExecuteReader()
                    If m_ObjFullDataReader IsNot Nothing Then
                        bOpened = DescribeReader(m_ObjFullDataReader.FieldCount, AddressOf m_ObjFullDataReader.GetName, AddressOf m_ObjFullDataReader.GetFieldType)
                    End If
                Case eDatabase.eAccess
                    m_ODBC_Cmd = New Odbc.OdbcCommand(SelectString, m_ODBC_Connection)
                    m_ODBC_Dr = m_ODBC_Cmd.ExecuteReader()
                    If m_ODBC_Dr IsNot Nothing Then
                        bOpened = DescribeReader(m_ODBC_Dr.FieldCount, AddressOf m_ODBC_Dr.GetName, AddressOf m_ODBC_Dr.GetFieldType)
                    End If
            End Select
        Catch ex As Exception
            SetExecuteError(ex, SelectString, True)
            bOpened = False
        End Try

        If Not bOpened Then
            Close()
            Return False
        End If

        ' MoveNext reads the first row from whichever reader is set. The ID is that row's first
        ' column, as Open takes it: -99 when it cannot be read as a number, -1 when there is no row.
        m_lRecPos = -1
        MoveNext()
        If mEOF Then
            m_ID = -1
        Else
            Try
                m_ID = Fields(CType(m_CollFields.Item(0), cActualFieldInfo).FieldName)
            Catch ex As Exception
                m_ID = -99
            End Try
        End If
        m_bISOpen = True
        m_lOpenTableCount += 1
        Return True
    End Function

    ''' <summary>
    ''' Describes a reader's columns in m_CollFields, the way Open does for a data set, from the
    ''' reader's column count, names and .NET types. Always True.
    ''' </summary>
    Private Function DescribeReader(ByVal iFieldCount As Integer, ByVal fnGetName As Func(Of Integer, String), ByVal fnGetFieldType As Func(Of Integer, Type)) As Boolean
        If m_CollFields Is Nothing Then
            m_CollFields = New cCollection()
        Else
            m_CollFields.Clear()
        End If
        m_FieldCount = 0
        For I As Integer = 0 To iFieldCount - 1
            Dim InfoObj As New cActualFieldInfo
            InfoObj.FieldName = fnGetName(I)
            InfoObj.DataType = fnGetFieldType(I)
            InfoObj.FieldType = InfoObj.DataType.FullName
            m_CollFields.AddItem(InfoObj.FieldName, InfoObj)
            m_FieldCount = m_FieldCount + 1
        Next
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
    ''' Disposes a SQL Server Compact adapter and its select command; Nothing is ignored. The
    ''' insert, update and delete commands come from its command builder, which disposes them.
    ''' </summary>
    Private Sub DisposeCompactDataAdaptor(ByVal da As SqlServerCe.SqlCeDataAdapter)
        If da Is Nothing Then Exit Sub
        DisposeItem(da.SelectCommand)
        DisposeItem(da)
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
        Return RunSQL(szSQL, False, bLogError, Nothing)
    End Function

    ''' <summary>
    ''' Runs szSQL on the engine's shared connection, opening it first, with ExecuteScalar when
    ''' bScalar is set (its value comes back in objResult) and ExecuteNonQuery otherwise. Returns
    ''' False when the connection will not open or the statement fails (see SetExecuteError).
    ''' </summary>
    Private Function RunSQL(ByVal szSQL As String, ByVal bScalar As Boolean, ByVal bLogError As Boolean, ByRef objResult As Object) As Boolean
        Dim objCmd As IDbCommand = Nothing
        Dim objCECmd As SqlServerCe.SqlCeCommand = Nothing
        m_Error.ErrorCode = 0
        m_Error.Description = String.Empty
        objResult = Nothing
        If Not OpenConnection(Nothing) Then
            Return False
        End If

        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                objCECmd = New SqlServerCe.SqlCeCommand(szSQL, m_ObjCompactConnection)
            Case eDatabase.eLocalDB, eDatabase.eSQLServerFull
                objCmd = New SqlClient.SqlCommand(szSQL, m_ObjFullConnection)
            Case eDatabase.eAccess
                objCmd = New Odbc.OdbcCommand(szSQL, m_ODBC_Connection)
            Case Else
                Return False
        End Select
        Return RunCommand(objCmd, objCECmd, bScalar, bLogError, objResult)
    End Function

    ''' <summary>
    ''' Runs and then disposes objCECmd when it is set, else objCmd, as RunSQL describes.
    ''' </summary>
    Private Function RunCommand(ByVal objCmd As IDbCommand, ByVal objCECmd As SqlServerCe.SqlCeCommand, ByVal bScalar As Boolean, ByVal bLogError As Boolean, ByRef objResult As Object) As Boolean
        Dim bRetVal As Boolean = True
        Dim szSQL As String = If(objCECmd IsNot Nothing, objCECmd.CommandText, objCmd.CommandText)
        Try
            If objCECmd IsNot Nothing Then
                If bScalar Then objResult = objCECmd.ExecuteScalar() Else objCECmd.ExecuteNonQuery()
            Else
                If bScalar Then objResult = objCmd.ExecuteScalar() Else objCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            SetExecuteError(ex, szSQL, bLogError)
            bRetVal = False
        End Try
        DisposeCESQLCommand(objCECmd)
        DisposeItem(objCmd)
        Return bRetVal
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
                Dim objConnection As SqlClient.SqlConnection = Nothing
                Dim bRetVal As Boolean = False
                m_Error.ErrorCode = 0
                m_Error.Description = String.Empty
                Try
                    objConnection = New SqlClient.SqlConnection(ConnectionString(False))
                    objConnection.Open()
                Catch ex As Exception
                    SetExecuteError(ex, szSQL, bLogError)
                End Try
                If objConnection IsNot Nothing AndAlso objConnection.State = ConnectionState.Open Then
                    Dim objCmd As New SqlClient.SqlCommand(szSQL, objConnection)
                    objCmd.CommandTimeout = iTimeout
                    bRetVal = RunCommand(objCmd, Nothing, False, bLogError, Nothing)
                End If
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
    ''' Keeps a failed statement's error in m_Error: the provider's error code (SqlException gives
    ''' -2146232060, which CreateIndex and DropIndex look for), else 999999. With bLogError it is
    ''' logged through HandleException.
    ''' </summary>
    Private Sub SetExecuteError(ByVal ex As Exception, ByVal szSQL As String, ByVal bLogError As Boolean)
        m_Error.ErrorCode = 999999
        If TypeOf ex Is Runtime.InteropServices.ExternalException Then m_Error.ErrorCode = CType(ex, Runtime.InteropServices.ExternalException).ErrorCode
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
        Dim objValue As Object = Nothing
        If Not RunSQL("SELECT @@IDENTITY", True, True, objValue) Then
            Return -1
        End If
        If objValue Is Nothing OrElse objValue Is DBNull.Value Then
            Return 0
        End If
        Return CLng(objValue)
    End Function

    ''' <summary>
    ''' Writes one field of the current row, the same as Fields(szField) = objValue.
    ''' </summary>
    Public Sub SetField(ByVal szField As String, ByVal objValue As Object)
        Fields(szField) = objValue
    End Sub

#End Region

End Class
