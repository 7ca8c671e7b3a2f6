' Answers table-level questions about the recordset's database: how many rows match a filter, the
' minimum of a field, whether the bound table exists, and which user tables a database holds. Each
' public method builds one SQL statement and branches on m_eDatabase between SQL Server Compact,
' LocalDB, full SQL Server and an ODBC path for Access. The methods other than the named-database
' GetTablesList overload run only after OpenConnection succeeds and use the instance's connection
' fields; that overload opens and closes a connection of its own. Readers and commands are
' released through the small Dispose helpers, which swallow their own errors and clear the
' caller's reference. Parameterless GetTablesList fills the m_arrExistingTables cache that
' TableExists checks before querying.
Imports System.Data.SqlClient

Partial Public Class cRecordset

#Region " Class Variables "

#End Region

#Region " Get record count "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the number of records in a recordset.
    ''' </summary>
    ''' <param name="szWhereClause">The where clause to specify the records you want to count</param>
    ''' <returns>The number of records in the recordset</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetRecordCount(Optional ByVal szWhereClause As String = "") As Long

        ' -1 is the failure value: it survives when the query cannot run or no row is read, and is
        ' also returned when the connection cannot be opened, so callers can tell a failure apart
        ' from a real count of 0.
        Dim lngTotal As Long = -1
        Dim szSQL As New String("Select Count(*) From " & TableName)
        ' The clause is appended verbatim after WHERE; e.g. TableName "Orders" with "Status = 1"
        ' gives "Select Count(*) From Orders WHERE Status = 1". An empty clause counts every row.
        If szWhereClause.Length > 0 Then szSQL &= " WHERE " & szWhereClause

        ' Each branch below queries over the instance's connection fields; when OpenConnection
        ' returns False nothing runs and -1 is returned.
        If Me.OpenConnection Then

            Select Case m_eDatabase

                Case eDatabase.eSqlCompact
                    Dim objCmd As New SqlServerCe.SqlCeCommand(szSQL, m_ObjCompactConnection)
                    Dim objReader As SqlServerCe.SqlCeDataReader
                    ' Execution errors are logged with the table name and turn into a Nothing
                    ' reader, which skips the reading step but still lets the command be disposed.
                    Try
                        objReader = objCmd.ExecuteReader
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Dim bOK As Boolean
                        Try
                            bOK = objReader.Read
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                            ' Assigning 0 to the Boolean makes it False, so a failed Read leaves
                            ' lngTotal at -1.
                            bOK = 0
                        End Try
                        If bOK Then
                            ' A DBNull in the first column is mapped to 0 here rather than passed
                            ' to CLng, which would throw on it.
                            If objReader.GetValue(0) Is DBNull.Value Then
                                lngTotal = 0
                            Else
                                lngTotal = CLng(objReader.GetValue(0))
                            End If
                        End If
                        DisposeCEDataReader(objReader)
                    End If
                    DisposeCESQLCommand(objCmd)

                ' LocalDB and full SQL Server both take the single value from GetDatabaseValue; a
                ' Nothing result or a value CLng cannot convert leaves -1, and conversion errors
                ' are dropped without logging.
                Case eDatabase.eLocalDB
                    Dim objResult As Object = GetDatabaseValue(szSQL)
                    If Not objResult Is Nothing Then
                        Try
                            lngTotal = CLng(objResult)
                        Catch ex As Exception
                        End Try
                    End If

                Case eDatabase.eSQLServerFull
                    Dim objResult As Object = GetDatabaseValue(szSQL)
                    If Not objResult Is Nothing Then
                        Try
                            lngTotal = CLng(objResult)
                        Catch ex As Exception
                        End Try
                    End If

                ' The Access path mirrors the compact branch over the ODBC connection: same
                ' logging, same DBNull-to-0 rule and same -1 on failure.
                Case eDatabase.eAccess
                    Dim objCmd As New Odbc.OdbcCommand(szSQL, m_ODBC_Connection)
                    Dim objReader As System.Data.Odbc.OdbcDataReader
                    Try
                        objReader = objCmd.ExecuteReader
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Dim bOK As Boolean
                        Try
                            bOK = objReader.Read
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                            bOK = 0
                        End Try
                        If bOK Then
                            If objReader.GetValue(0) Is DBNull.Value Then
                                lngTotal = 0
                            Else
                                lngTotal = CLng(objReader.GetValue(0))
                            End If
                        End If
                        DisposeODBCDataReader(objReader)
                    End If
                    DisposeODBCSQLCommand(objCmd)

            End Select

            ' A database type not listed in the Select falls through with lngTotal still at -1.
            Return lngTotal

        Else

            Return -1

        End If

    End Function

    ''' <summary>
    ''' Each Dispose helper takes its argument ByRef so the caller's variable is set to Nothing
    ''' afterwards, and a Nothing argument is accepted, which the Access branch of TableExists
    ''' relies on. Close and Dispose sit in separate Try blocks so a failing Close still lets
    ''' Dispose run; all errors are swallowed.
    ''' </summary>
    Private Sub DisposeODBCDataReader(ByRef dr As System.Data.Odbc.OdbcDataReader)

        If Not dr Is Nothing Then
            Try
                dr.Close()
            Catch ex As Exception
            End Try
            Try
                dr.Dispose()
            Catch ex As Exception
            End Try
        End If
        dr = Nothing

    End Sub

    ''' <summary>
    ''' Releases a SqlClient command; errors from Dispose are ignored and the caller's variable is
    ''' cleared.
    ''' </summary>
    Private Sub DisposeSQLCommand(ByRef cmd As SqlCommand)

        If Not cmd Is Nothing Then
            Try
                cmd.Dispose()
            Catch ex As Exception
            End Try
        End If
        cmd = Nothing

    End Sub

    ''' <summary>
    ''' SqlClient counterpart of DisposeODBCDataReader: close, then dispose, each guarded, then
    ''' clear the reference.
    ''' </summary>
    Private Sub DisposeDataReader(ByRef dr As SqlDataReader)

        If Not dr Is Nothing Then
            Try
                dr.Close()
            Catch ex As Exception
            End Try
            Try
                dr.Dispose()
            Catch ex As Exception
            End Try
        End If
        dr = Nothing

    End Sub

    ''' <summary>
    ''' Compact-edition command release, following the same pattern as DisposeSQLCommand.
    ''' </summary>
    Private Sub DisposeCESQLCommand(ByRef cmd As System.Data.SqlServerCe.SqlCeCommand)

        If Not cmd Is Nothing Then
            Try
                cmd.Dispose()
            Catch ex As Exception
            End Try
        End If
        cmd = Nothing

    End Sub

    ''' <summary>
    ''' ODBC command release, following the same pattern as DisposeSQLCommand.
    ''' </summary>
    Private Sub DisposeODBCSQLCommand(ByRef cmd As System.Data.Odbc.OdbcCommand)

        If Not cmd Is Nothing Then
            Try
                cmd.Dispose()
            Catch ex As Exception
            End Try
        End If
        cmd = Nothing

    End Sub

    ''' <summary>
    ''' Compact-edition reader release: close, then dispose, each guarded, then clear the reference.
    ''' </summary>
    Private Sub DisposeCEDataReader(ByRef dr As System.Data.SqlServerCe.SqlCeDataReader)

        If Not dr Is Nothing Then
            Try
                dr.Close()
            Catch ex As Exception
            End Try
            Try
                dr.Dispose()
            Catch ex As Exception
            End Try
        End If
        dr = Nothing

    End Sub

#End Region

#Region " Does Table exist ? "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Acccessor to get a list of all the tables which exist in the instance database
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub GetTablesList()

        ' Works as a fill-once cache: a non-empty list returns at once, so the list is never
        ' refreshed here, and a list left partly filled by an interrupted read also counts as
        ' done. An empty list is refilled. Only the compact, LocalDB and full SQL Server cases
        ' fill it; for Access it stays as it was.
        If Not m_arrExistingTables Is Nothing AndAlso m_arrExistingTables.Count > 0 Then Exit Sub
        Dim szColumnName As String = String.Empty
        Dim szSQL As String = String.Empty
        Dim szErrDesc As String = String.Empty

        If Me.OpenConnection Then

            Select Case m_eDatabase

                Case eDatabase.eSqlCompact
                    szColumnName = "TABLE_NAME"
                    ' The compact edition lists table names through INFORMATION_SCHEMA.TABLES; the
                    ' filter keeps only rows whose TABLE_TYPE is 'TABLE'.
                    szSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='TABLE' "
                    Dim objCmd As SqlServerCe.SqlCeCommand = m_ObjCompactConnection.CreateCommand
                    objCmd.CommandText = szSQL
                    Dim objReader As SqlServerCe.SqlCeDataReader
                    Try
                        objReader = objCmd.ExecuteReader
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        ' The list is created only once a reader exists, so a failed execute
                        ' leaves m_arrExistingTables as Nothing and the next call tries again.
                        If m_arrExistingTables Is Nothing Then
                            m_arrExistingTables = New ArrayList
                        End If
                        Try
                            ' Names are added as the raw column values in their stored case;
                            ' TableExists later compares them to TableName with
                            ' ArrayList.Contains, which for strings is case-sensitive.
                            While objReader.Read
                                m_arrExistingTables.Add(objReader.Item(szColumnName))
                            End While
                        Catch ex As Exception
                            ' Was once seeing SQL CE 'exceptions' (see 'Exception thrown' on Google)
                        End Try
                        DisposeCEDataReader(objReader)
                    End If
                    DisposeCESQLCommand(objCmd)

                Case eDatabase.eLocalDB
                    szColumnName = "NAME"
                    ' In SQL Server the sysobjects catalog lists objects of every kind; xtype='U'
                    ' keeps user tables, and the NAME column holds each table name.
                    szSQL = "SELECT * FROM sysobjects where xtype='U'"
                    Dim objCmd As New SqlCommand(szSQL, m_ObjFullConnection)
                    Dim objReader As System.Data.SqlClient.SqlDataReader
                    Try
                        objReader = objCmd.ExecuteReader()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        If m_arrExistingTables Is Nothing Then
                            m_arrExistingTables = New ArrayList
                        End If
                        Try
                            While objReader.Read
                                m_arrExistingTables.Add(objReader.Item(szColumnName))
                            End While
                        Catch ex As Exception
                            ' The message is kept so that, once the reader and command are
                            ' released, a read failure mentioning a logical-page fetch can trigger
                            ' CheckDB.
                            szErrDesc = ex.Message
                            ' Was once seeing SQL CE 'exceptions' (see 'Exception thrown' on Google)
                        End Try
                        DisposeDataReader(objReader)
                    End If
                    DisposeSQLCommand(objCmd)
                    ' The check runs only after the reader and command have been released.
                    ' Lower-casing the message lets the phrase match whatever its case.
                    If szErrDesc.ToLower.IndexOf("attempt to fetch logical page") > -1 Then
                        CheckDB()
                    End If

                ' Full SQL Server uses the same sysobjects query and logical-page check as
                ' LocalDB, over the same m_ObjFullConnection.
                Case eDatabase.eSQLServerFull
                    szColumnName = "NAME"
                    szSQL = "SELECT * FROM sysobjects where xtype='U'"
                    Dim objCmd As New SqlCommand(szSQL, m_ObjFullConnection)
                    Dim objReader As System.Data.SqlClient.SqlDataReader
                    Try
                        objReader = objCmd.ExecuteReader()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        If m_arrExistingTables Is Nothing Then
                            m_arrExistingTables = New ArrayList
                        End If
                        Try
                            While objReader.Read
                                m_arrExistingTables.Add(objReader.Item(szColumnName))
                            End While
                        Catch ex As Exception
                            szErrDesc = ex.Message
                            ' Was once seeing SQL CE 'exceptions' (see 'Exception thrown' on Google)
                        End Try
                        DisposeDataReader(objReader)
                    End If
                    DisposeSQLCommand(objCmd)
                    If szErrDesc.ToLower.IndexOf("attempt to fetch logical page") > -1 Then
                        CheckDB()
                    End If

            End Select

        End If

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get list of all tables for a given database
    ''' </summary>
    ''' <param name="szDatabase">The name of the database</param>
    ''' <returns>A hashtable of all the table names</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetTablesList(ByVal szDatabase As String, Optional ByVal iConnectionTries As Integer = 1) As Hashtable

        Dim szColumnName As String = String.Empty
        Dim szSQL As String = String.Empty
        Dim szErrDesc As String = String.Empty
        ' Unlike the parameterless overload, this one leaves the instance cache alone and opens
        ' its own connection to szDatabase, closing it before returning. The result maps each
        ' lower-cased name to the name as stored, e.g. a table "Orders" becomes key "orders" with
        ' value "Orders". Access is not handled, so for it the Hashtable comes back empty.
        Dim objHash As New Hashtable
        Dim szTable As String

        Select Case m_eDatabase

            Case eDatabase.eSqlCompact
                Dim objDBConnection As New SqlServerCe.SqlCeConnection()
                Try
                    ' An error while building the connection string is swallowed; the steps that
                    ' follow run regardless.
                    objDBConnection.ConnectionString = ConnectionStringForDB(szDatabase)
                Catch ex As Exception
                End Try
                ' This branch passes 2 as the first argument where the SQL Server branches pass
                ' iConnectionTries, and it does not check the connection state before querying; an
                ' execute failure is logged and leaves the result empty.
                OpenCEConnection(2, objDBConnection)

                szColumnName = "TABLE_NAME"
                szSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='TABLE' "
                Dim objCmd As SqlServerCe.SqlCeCommand = objDBConnection.CreateCommand
                objCmd.CommandText = szSQL
                Dim objReader As SqlServerCe.SqlCeDataReader
                Try
                    objReader = objCmd.ExecuteReader
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                    objReader = Nothing
                End Try
                If Not objReader Is Nothing Then
                    Try
                        While objReader.Read
                            szTable = CStr(objReader.Item(szColumnName))
                            ' Empty names are skipped, and ContainsKey keeps Hashtable.Add from
                            ' throwing when two names differ only in case; the first one read
                            ' wins.
                            If Not szTable Is Nothing AndAlso szTable.Length > 0 Then
                                If Not objHash.ContainsKey(szTable.ToLower) Then
                                    objHash.Add(szTable.ToLower, szTable)
                                End If
                            End If
                        End While
                    Catch ex As Exception
                        ' Was once seeing SQL CE 'exceptions' (see 'Exception thrown' on Google)
                    End Try
                    DisposeCEDataReader(objReader)
                End If
                DisposeCESQLCommand(objCmd)

                ' The private connection is closed and disposed here whether or not the query
                ' succeeded.
                objDBConnection.Close()
                objDBConnection.Dispose()
                objDBConnection = Nothing

            Case eDatabase.eLocalDB
                Dim objDBConnection As New SqlConnection()
                Try
                    objDBConnection.ConnectionString = ConnectionStringForDB(szDatabase)
                Catch ex As Exception
                End Try
                OpenSQLConnection(iConnectionTries, objDBConnection)

                ' The query runs only if OpenSQLConnection left the connection open; otherwise the
                ' connection is still closed below and the empty Hashtable is returned.
                If objDBConnection.State = ConnectionState.Open Then

                    szColumnName = "NAME"
                    szSQL = "SELECT * FROM sysobjects where xtype='U'"
                    Dim objCmd As New SqlCommand(szSQL, objDBConnection)
                    Dim objReader As System.Data.SqlClient.SqlDataReader
                    Try
                        objReader = objCmd.ExecuteReader()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Try
                            While objReader.Read
                                szTable = CStr(objReader.Item(szColumnName))
                                If Not szTable Is Nothing AndAlso szTable.Length > 0 Then
                                    If Not objHash.ContainsKey(szTable.ToLower) Then
                                        objHash.Add(szTable.ToLower, szTable)
                                    End If
                                End If
                            End While
                        Catch ex As Exception
                            ' The message is captured but, unlike in the parameterless overload,
                            ' never checked afterwards; a read failure just ends the listing with
                            ' the names read so far.
                            szErrDesc = ex.Message
                            ' Was once seeing SQL CE 'exceptions' (see 'Exception thrown' on Google)
                        End Try
                        DisposeDataReader(objReader)
                    End If
                    DisposeSQLCommand(objCmd)
                End If

                objDBConnection.Close()
                objDBConnection.Dispose()
                objDBConnection = Nothing

            ' Same steps as the LocalDB branch, building the connection string for szDatabase the
            ' same way.
            Case eDatabase.eSQLServerFull
                Dim objDBConnection As New SqlConnection()
                Try
                    objDBConnection.ConnectionString = ConnectionStringForDB(szDatabase)
                Catch ex As Exception
                End Try
                OpenSQLConnection(iConnectionTries, objDBConnection)

                If objDBConnection.State = ConnectionState.Open Then

                    szColumnName = "NAME"
                    szSQL = "SELECT * FROM sysobjects where xtype='U'"
                    Dim objCmd As New SqlCommand(szSQL, objDBConnection)
                    Dim objReader As System.Data.SqlClient.SqlDataReader
                    Try
                        objReader = objCmd.ExecuteReader()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Try
                            While objReader.Read
                                szTable = CStr(objReader.Item(szColumnName))
                                If Not szTable Is Nothing AndAlso szTable.Length > 0 Then
                                    If Not objHash.ContainsKey(szTable.ToLower) Then
                                        objHash.Add(szTable.ToLower, szTable)
                                    End If
                                End If
                            End While
                        Catch ex As Exception
                            szErrDesc = ex.Message
                            ' Was once seeing SQL CE 'exceptions' (see 'Exception thrown' on Google)
                        End Try
                        DisposeDataReader(objReader)
                    End If
                    DisposeSQLCommand(objCmd)
                End If

                objDBConnection.Close()
                objDBConnection.Dispose()
                objDBConnection = Nothing

        End Select

        ' An empty Hashtable is returned both for a database with no user tables and for a
        ' connection or query that failed.
        Return objHash

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Check that the recordset contains the table name it is referencing
    ''' </summary>
    ''' <returns>Boolean flag</returns>
    ''' -----------------------------------------------------------------------------
    Public Function TableExists() As Boolean

        Dim bExists As Boolean = False
        Dim szColumnName As String = String.Empty
        Dim szSQL As String = String.Empty

        ' A cache hit returns True without a query; a miss does not settle the answer, since the
        ' cache may be empty, never refreshed or differ in case, so the database is asked
        ' directly.
        If Not m_arrExistingTables Is Nothing AndAlso m_arrExistingTables.Contains(Me.TableName) Then
            Return True
        End If

        If Me.OpenConnection Then

            Select Case m_eDatabase

                Case eDatabase.eSqlCompact
                    szSQL = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='TABLE' AND TABLE_NAME=@TableName"
                    Dim objCmd As SqlServerCe.SqlCeCommand = m_ObjCompactConnection.CreateCommand
                    objCmd.CommandText = szSQL
                    ' The name is sent as a parameter; If(..., String.Empty) makes sure a string
                    ' value is always supplied even when TableName is Nothing, in which case the
                    ' filter matches no table.
                    objCmd.Parameters.AddWithValue("@TableName", If(Me.TableName, String.Empty))
                    Dim objReader As SqlServerCe.SqlCeDataReader
                    Try
                        objReader = objCmd.ExecuteReader
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Try
                            ' Existence is simply whether the filtered query returns at least one
                            ' row; a read error counts as the table not existing.
                            bExists = objReader.Read()
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                            bExists = False
                        End Try
                        DisposeCEDataReader(objReader)
                    End If
                    DisposeCESQLCommand(objCmd)

                Case eDatabase.eLocalDB
                    ' Same name-plus-type filter as the compact query, run against sysobjects with
                    ' xtype='U'.
                    szSQL = "SELECT * FROM sysobjects where name=@TableName and xtype='U'"
                    Dim objCmd As New SqlCommand(szSQL, m_ObjFullConnection)
                    objCmd.Parameters.AddWithValue("@TableName", If(Me.TableName, String.Empty))
                    Dim objReader As System.Data.SqlClient.SqlDataReader
                    Try
                        objReader = objCmd.ExecuteReader()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Try
                            bExists = objReader.Read()
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                            bExists = False
                        End Try
                        DisposeDataReader(objReader)
                    End If
                    DisposeSQLCommand(objCmd)

                Case eDatabase.eSQLServerFull
                    szSQL = "SELECT * FROM sysobjects where name=@TableName and xtype='U'"
                    Dim objCmd As New SqlCommand(szSQL, m_ObjFullConnection)
                    objCmd.Parameters.AddWithValue("@TableName", If(Me.TableName, String.Empty))
                    Dim objReader As System.Data.SqlClient.SqlDataReader
                    Try
                        objReader = objCmd.ExecuteReader()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Try
                            bExists = objReader.Read()
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                            bExists = False
                        End Try
                        DisposeDataReader(objReader)
                    End If
                    DisposeSQLCommand(objCmd)

                Case eDatabase.eAccess
                    ' The table counts as present if this query executes at all. The WHERE 1 = 0
                    ' filter returns no rows, so no rows need to be read. The filter names no
                    ' column, so it works for any table.
                    szSQL = "SELECT * FROM " & Me.TableName & " WHERE 1 = 0"
                    Dim objCmd As New Odbc.OdbcCommand(szSQL, m_ODBC_Connection)
                    Dim objReader As System.Data.Odbc.OdbcDataReader
                    Try
                        objReader = objCmd.ExecuteReader()
                    Catch ex As Exception
                        objReader = Nothing
                    End Try
                    ' Execute errors are not logged in this branch; any failure, whatever its
                    ' cause, reads as the table being absent. The reader helper accepts Nothing,
                    ' so disposal runs either way.
                    If Not objReader Is Nothing Then
                        bExists = True
                    Else
                        bExists = False
                    End If
                    DisposeODBCDataReader(objReader)
                    DisposeODBCSQLCommand(objCmd)

            End Select

            Return bExists

        Else

            Return False

        End If

    End Function

#End Region

#Region " Minimum record ID "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the lowest ID from a recordset.
    ''' </summary>
    ''' <param name="szField">The field to return the lowest value from</param>
    ''' <param name="szWhereClause">The where clause to specify the records you want to count</param>
    ''' <returns>The minimum id from the recordset</returns>
    ''' -----------------------------------------------------------------------------
    Public Function MinNo(ByVal szField As String, ByVal szWhereClause As String) As Long

        ' Unlike GetRecordCount, the fallback here is 0: no matching rows (MIN gives NULL), a
        ' failed query, an unconvertible value and a real minimum of 0 all return 0.
        Dim lngTotal As Long = 0
        ' szField and the clause go into the SQL as written; e.g. MinNo("ID", "Year = 2") on table
        ' T gives "Select MIN(ID) From T WHERE Year = 2".
        Dim szSQL As String = "Select MIN(" & szField & ") " & "From " & TableName
        ' VB string comparison treats Nothing as equal to String.Empty, so a Nothing clause also
        ' adds no WHERE.
        If szWhereClause <> String.Empty Then szSQL &= " WHERE " & szWhereClause

        If Me.OpenConnection Then

            Select Case m_eDatabase

                Case eDatabase.eSqlCompact
                    Dim objCmd As New SqlServerCe.SqlCeCommand(szSQL, m_ObjCompactConnection)
                    Dim objReader As SqlServerCe.SqlCeDataReader
                    Try
                        objReader = objCmd.ExecuteReader
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Dim bOK As Boolean
                        Try
                            bOK = objReader.Read
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                            bOK = 0
                        End Try
                        If bOK Then
                            ' MIN over zero rows yields one row holding NULL, which is mapped to
                            ' 0.
                            If objReader.GetValue(0) Is DBNull.Value Then
                                lngTotal = 0
                            Else
                                lngTotal = CLng(objReader.GetValue(0))
                            End If
                        End If
                        DisposeCEDataReader(objReader)
                    End If
                    DisposeCESQLCommand(objCmd)

                ' Same GetDatabaseValue path as in GetRecordCount; a Nothing result or a failed
                ' conversion leaves 0.
                Case eDatabase.eLocalDB
                    Dim objResult As Object = GetDatabaseValue(szSQL)
                    If Not objResult Is Nothing Then
                        Try
                            lngTotal = CLng(objResult)
                        Catch ex As Exception
                        End Try
                    End If

                Case eDatabase.eSQLServerFull
                    Dim objResult As Object = GetDatabaseValue(szSQL)
                    If Not objResult Is Nothing Then
                        Try
                            lngTotal = CLng(objResult)
                        Catch ex As Exception
                        End Try
                    End If

                ' ODBC path with the same logging and DBNull-to-0 handling as the compact branch.
                Case eDatabase.eAccess
                    Dim objCmd As New Odbc.OdbcCommand(szSQL, m_ODBC_Connection)
                    Dim objReader As Odbc.OdbcDataReader
                    Try
                        objReader = objCmd.ExecuteReader
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                        objReader = Nothing
                    End Try
                    If Not objReader Is Nothing Then
                        Dim bOK As Boolean
                        Try
                            bOK = objReader.Read
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                            bOK = 0
                        End Try
                        If bOK Then
                            If objReader.GetValue(0) Is DBNull.Value Then
                                lngTotal = 0
                            Else
                                lngTotal = CLng(objReader.GetValue(0))
                            End If
                        End If
                        DisposeODBCDataReader(objReader)
                    End If
                    DisposeODBCSQLCommand(objCmd)

            End Select

            Return lngTotal

        Else

            ' Nothing converted to Long is 0, so an unopened connection also returns 0, the same
            ' as every other fallback in this method.
            Return Nothing

        End If

    End Function

#End Region

End Class
