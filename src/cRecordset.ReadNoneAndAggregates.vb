' Reads one scalar value from whichever backend m_eDatabase selects: either a named column from
' the first row of an arbitrary query, or MAX, COUNT or SUM over a column of the recordset's
' table. Each public method branches on m_eDatabase. SQL Compact and Access run against the
' class-held m_ObjCompactConnection and m_ODBC_Connection. For LocalDB and full SQL Server, the
' aggregates go through GetDatabaseValue on m_ObjFullConnection, while ReadNoneDatabase builds,
' opens and closes its own SqlConnection. The aggregates need OpenConnection to succeed first and
' return 0 otherwise. Exceptions from ExecuteReader and Read are logged with TableName rather than
' raised, and each reader is disposed before its command.
Imports Microsoft.VisualBasic
Imports System
Imports System.CodeDom
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Windows.Forms
Imports EposDatabase.cRecordset
Imports CustomControl

Partial Public Class cRecordset

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Closes, then disposes, the connection, each in its own Try so a failing Close still lets
    ''' Dispose run. Because objCnn is ByRef, setting it to Nothing also clears the caller's
    ''' variable. A Nothing argument does nothing.
    ''' </summary>
    Private Sub CloseSQLConnection(ByRef objCnn As SqlConnection)
        ' Purpose:      Close and release a SQL Server connection.
        ' Arguments:    objCnn - SqlConnection

        Dim Ex As Exception

        If objCnn IsNot Nothing Then

            Try
                objCnn.Close()
            Catch Ex
            End Try

            Try
                objCnn.Dispose()
            Catch Ex
            End Try

            Try
                objCnn = Nothing
            Catch Ex
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Runs szSQL and returns column szField of the first row only, as a string; later rows are
    ''' ignored. Example: a query yielding Name values "A" then "B" returns "A". Returns
    ''' String.Empty if the query or read fails, there are no rows, the value is DBNull, or the
    ''' column lookup or CStr throws. szServer, szSAUser, szSAPassword and bTrustedServer are used
    ''' only by the LocalDB and full SQL Server branches. The Compact and Access branches use member
    ''' connections and do not open them here.
    ''' </summary>
    Public Function ReadNoneDatabase(ByVal szServer As String, ByVal szSAUser As String, _
                                     ByVal szSAPassword As String, ByVal bTrustedServer As Boolean, _
                                     ByVal szSQL As String, ByVal szField As String) As String

        Dim szReadValue As String = String.Empty
        Dim szConnStr As String

        ' An m_eDatabase value matching no Case skips everything and returns String.Empty.
        Select Case m_eDatabase

            Case eDatabase.eSqlCompact

                Dim ObjCompactSqlCommand As SqlCeCommand
                Dim ObjCompactSqlDataReader As SqlCeDataReader

                ' The command borrows the class-owned compact connection. It is neither opened nor
                ' closed here, so it stays usable by later calls. If it is closed, ExecuteReader
                ' throws, the error is logged and the result is empty.
                ObjCompactSqlCommand = New SqlCeCommand(szSQL, m_ObjCompactConnection)
                Try
                    ObjCompactSqlDataReader = ObjCompactSqlCommand.ExecuteReader()
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    ' Nothing marks the failure, so the read and reader disposal are skipped and
                    ' only the command is disposed.
                    ObjCompactSqlDataReader = Nothing
                End Try

                If ObjCompactSqlDataReader IsNot Nothing Then

                    Dim bRead As Boolean
                    Try
                        ' Read moves to the first row; False means the result set was empty, and
                        ' szReadValue keeps String.Empty.
                        bRead = ObjCompactSqlDataReader.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        bRead = False
                    End Try

                    If bRead = True Then
                        Try
                            ' Lookup by name throws if szField is not a column of the result, and
                            ' the empty Catch then leaves String.Empty. DBNull is checked first
                            ' because CStr on DBNull would throw. A numeric 12 comes back as "12".
                            If ObjCompactSqlDataReader(szField) Is DBNull.Value Then
                                szReadValue = String.Empty
                            Else
                                szReadValue = CStr(ObjCompactSqlDataReader(szField))
                            End If
                        Catch
                        End Try
                    End If

                    ' The reader is released before its command, and before any connection close
                    ' further down.
                    DisposeCEDataReader(ObjCompactSqlDataReader)

                End If

                DisposeCESQLCommand(ObjCompactSqlCommand)

            Case eDatabase.eLocalDB

                ' Builds a connection string from the caller's server and credentials plus the
                ' class's DatabaseName. This branch therefore works on its own connection and
                ' leaves m_ObjFullConnection untouched.
                szConnStr = ConstructConnStr(szServer, szSAUser, szSAPassword, bTrustedServer, False, DatabaseName)

                Dim ObjSqlConn As SqlConnection

                Try
                    ' If constructing the connection throws, Nothing skips the whole branch and
                    ' the function returns String.Empty.
                    ObjSqlConn = New SqlConnection(szConnStr)
                Catch ex As Exception
                    ObjSqlConn = Nothing
                End Try

                If ObjSqlConn IsNot Nothing Then

                    Dim ObjSqlCommand As SqlCommand
                    Dim ObjSqlDataReader As SqlDataReader

                    ObjSqlCommand = New SqlCommand(szSQL, ObjSqlConn)

                    Try
                        ' A failed Open is swallowed here. ExecuteReader below then throws on the
                        ' closed connection, and that exception is what gets logged.
                        ObjSqlConn.Open()
                    Catch
                    End Try

                    Try
                        ObjSqlDataReader = ObjSqlCommand.ExecuteReader()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        ' With no reader, the Read block is skipped, but the command and per-call
                        ' connection are still released below.
                        ObjSqlDataReader = Nothing
                    End Try

                    If ObjSqlDataReader IsNot Nothing Then

                        Dim bRead As Boolean
                        Try
                            bRead = ObjSqlDataReader.Read
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            bRead = False
                        End Try

                        If bRead = True Then
                            Try
                                If ObjSqlDataReader(szField) Is DBNull.Value Then
                                    szReadValue = String.Empty
                                Else
                                    ' Same null and conversion handling as the compact branch:
                                    ' DBNull gives String.Empty, and an unknown field leaves the
                                    ' default.
                                    szReadValue = CStr(ObjSqlDataReader(szField))
                                End If
                            Catch
                            End Try
                        End If

                        DisposeDataReader(ObjSqlDataReader)

                    End If

                    ' Cleanup order is reader, then command, then connection. The connection was
                    ' created for this call only, so it is fully released each time.
                    DisposeSQLCommand(ObjSqlCommand)
                    CloseSQLConnection(ObjSqlConn)

                End If

            Case eDatabase.eSQLServerFull

                ' Follows the same steps as the LocalDB branch, with its own per-call connection
                ' built from the arguments.
                szConnStr = ConstructConnStr(szServer, szSAUser, szSAPassword, bTrustedServer, False, DatabaseName)

                Dim ObjSqlConn As SqlConnection

                Try
                    ObjSqlConn = New SqlConnection(szConnStr)
                Catch ex As Exception
                    ObjSqlConn = Nothing
                End Try

                If ObjSqlConn IsNot Nothing Then

                    Dim ObjSqlCommand As SqlCommand
                    Dim ObjSqlDataReader As SqlDataReader

                    ObjSqlCommand = New SqlCommand(szSQL, ObjSqlConn)

                    Try
                        ObjSqlConn.Open()
                    Catch
                    End Try

                    Try
                        ObjSqlDataReader = ObjSqlCommand.ExecuteReader()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        ObjSqlDataReader = Nothing
                    End Try

                    If ObjSqlDataReader IsNot Nothing Then

                        Dim bRead As Boolean
                        Try
                            bRead = ObjSqlDataReader.Read
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            bRead = False
                        End Try

                        If bRead = True Then
                            Try
                                If ObjSqlDataReader(szField) Is DBNull.Value Then
                                    szReadValue = String.Empty
                                Else
                                    szReadValue = CStr(ObjSqlDataReader(szField))
                                End If
                            Catch
                            End Try
                        End If

                        DisposeDataReader(ObjSqlDataReader)

                    End If

                    DisposeSQLCommand(ObjSqlCommand)
                    CloseSQLConnection(ObjSqlConn)

                End If

            Case eDatabase.eAccess

                Dim ObjOdbcSqlCommand As OdbcCommand
                Dim ObjOdbcSqlDataReader As OdbcDataReader

                ' The Access path mirrors the compact one, using the class-held m_ODBC_Connection,
                ' which is neither opened nor closed here.
                ObjOdbcSqlCommand = New OdbcCommand(szSQL, m_ODBC_Connection)
                Try
                    ObjOdbcSqlDataReader = ObjOdbcSqlCommand.ExecuteReader()
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    ObjOdbcSqlDataReader = Nothing
                End Try

                If ObjOdbcSqlDataReader IsNot Nothing Then

                    Dim bRead As Boolean
                    Try
                        bRead = ObjOdbcSqlDataReader.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        bRead = False
                    End Try

                    If bRead = True Then
                        Try
                            If ObjOdbcSqlDataReader(szField) Is DBNull.Value Then
                                szReadValue = String.Empty
                            Else
                                szReadValue = CStr(ObjOdbcSqlDataReader(szField))
                            End If
                        Catch
                        End Try
                    End If

                    ' The ODBC reader is released before its command; the shared ODBC connection
                    ' stays open for other calls.
                    DisposeODBCDataReader(ObjOdbcSqlDataReader)

                End If

                DisposeODBCSQLCommand(ObjOdbcSqlCommand)

        End Select


        ' Return the result of the function.
        ReadNoneDatabase = szReadValue

    End Function

#Region "AGGREGATION"

    ''' <summary>
    ''' Builds "Select MAX(field) From table", plus an optional WHERE, by concatenation, so szField
    ''' and szWhereClause go in as raw SQL text. Example: szField "ID", clause "Qty &gt; 5",
    ''' TableName "Stock" gives "Select MAX(ID) From Stock WHERE Qty &gt; 5". Returns 0 if
    ''' OpenConnection fails, the query fails, or MAX is NULL because no rows match.
    ''' </summary>
    Public Function MaxNo(ByVal szField As String, Optional ByVal szWhereClause As String = "") As Long

        ' Purpose:      Return the maximum value for a field in a table. 
        '               Check to see if a WHERE clause has been specified.
        ' Arguments:    szField            - String, name of field.
        '               szWhereClause   - SQL WHERE clause for retrieval.
        ' Dependencies: OpenConnection, DisposeDataReader, DisposeSQLCommand, CloseSQLConnection

        Dim lMaxNo As Long = 0
        Dim szSQL As String = "Select MAX(" & szField & ") From " & TableName

        ' The default empty clause covers the whole table. Because the WHERE keyword is added
        ' here, a clause written as "WHERE X = 1" would produce "WHERE WHERE X = 1".
        If szWhereClause <> String.Empty Then
            szSQL += " WHERE " & szWhereClause
        End If

        ' The query runs only after OpenConnection reports success; otherwise 0 is returned
        ' without touching any connection.
        If Not OpenConnection(Nothing) Then
            ' Return the result of the function.
            MaxNo = 0
            Exit Function
        End If

        ' An m_eDatabase value matching no Case leaves lMaxNo at 0.
        Select Case m_eDatabase

            Case eDatabase.eSqlCompact

                Dim ObjCompactSqlCommand As SqlCeCommand
                Dim ObjCompactSqlDataReader As SqlCeDataReader

                ObjCompactSqlCommand = New SqlCeCommand(szSQL, m_ObjCompactConnection)
                Try
                    ObjCompactSqlDataReader = ObjCompactSqlCommand.ExecuteReader()
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    ObjCompactSqlDataReader = Nothing
                End Try

                If ObjCompactSqlDataReader IsNot Nothing Then

                    Dim bRead As Boolean
                    Try
                        bRead = ObjCompactSqlDataReader.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        bRead = False
                    End Try

                    If bRead = True Then
                        ' MAX over zero matching rows still yields one row holding NULL, so Read
                        ' succeeds and the DBNull test maps it to 0. This CLng has no Try around
                        ' it, unlike the LocalDB and SQL Server branches, so a value it cannot
                        ' convert raises to the caller. CLng rounds fractions to the nearest whole
                        ' number, so 7.6 becomes 8.
                        If ObjCompactSqlDataReader.GetValue(0) Is DBNull.Value Then
                            lMaxNo = 0
                        Else
                            lMaxNo = CLng(ObjCompactSqlDataReader.GetValue(0))
                        End If
                    End If

                    DisposeCEDataReader(ObjCompactSqlDataReader)

                End If

                DisposeCESQLCommand(ObjCompactSqlCommand)

            Case eDatabase.eLocalDB

                Dim objct As Object

                ' GetDatabaseValue runs on m_ObjFullConnection and returns Nothing for a failed
                ' query, no row or NULL, so lMaxNo stays 0 in those cases.
                objct = GetDatabaseValue(szSQL)

                If objct IsNot Nothing Then
                    Try
                        ' Conversion failures are discarded here, so a non-numeric maximum gives 0
                        ' instead of an exception.
                        lMaxNo = CLng(objct)
                    Catch ex As Exception
                    End Try
                End If


            Case eDatabase.eSQLServerFull

                Dim objct As Object

                ' This branch follows the same path as LocalDB, since GetDatabaseValue serves
                ' both.
                objct = GetDatabaseValue(szSQL)

                If objct IsNot Nothing Then
                    Try
                        lMaxNo = CLng(objct)
                    Catch ex As Exception
                    End Try
                End If

            Case eDatabase.eAccess

                Dim ObjOdbcSqlCommand As OdbcCommand
                Dim ObjOdbcSqlDataReader As OdbcDataReader

                ' The ODBC path uses the shared m_ODBC_Connection and applies the same DBNull-to-0
                ' rule as the compact branch.
                ObjOdbcSqlCommand = New OdbcCommand(szSQL, m_ODBC_Connection)
                Try
                    ObjOdbcSqlDataReader = ObjOdbcSqlCommand.ExecuteReader()
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    ObjOdbcSqlDataReader = Nothing
                End Try

                If ObjOdbcSqlDataReader IsNot Nothing Then

                    Dim bRead As Boolean
                    Try
                        bRead = ObjOdbcSqlDataReader.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        bRead = False
                    End Try

                    If bRead = True Then
                        If ObjOdbcSqlDataReader.GetValue(0) Is DBNull.Value Then
                            lMaxNo = 0
                        Else
                            ' As in the compact branch, this CLng is not wrapped, so an
                            ' unconvertible value propagates.
                            lMaxNo = CLng(ObjOdbcSqlDataReader.GetValue(0))
                        End If
                    End If

                    DisposeODBCDataReader(ObjOdbcSqlDataReader)

                End If

                DisposeODBCSQLCommand(ObjOdbcSqlCommand)

        End Select

        ' Return the result of the function.
        MaxNo = lMaxNo

    End Function

    ''' <summary>
    ''' Same flow as MaxNo, but with COUNT. COUNT(field) counts only rows where that field is not
    ''' NULL. Example: three rows, one with a NULL Price, give COUNT(Price) = 2. Passing "*" as
    ''' szField counts all rows. COUNT of zero rows is 0 rather than NULL, so that case also returns
    ''' 0.
    ''' </summary>
    Public Function Count(ByVal szField As String, Optional ByVal szWhereClause As String = "") As Long

        ' Purpose:      Count for a field in a table. 
        '               Check to see if a WHERE clause has been specified.
        ' Arguments:    szField            - String, name of field.
        '               szWhereClause   - SQL WHERE clause for retrieval.
        ' Dependencies: OpenConnection, DisposeDataReader, DisposeSQLCommand, CloseSQLConnection

        Dim lCount As Long = 0
        Dim szSQL As String = "Select COUNT(" & szField & ") From " & TableName

        ' The clause must omit the WHERE keyword, which is prepended here.
        If szWhereClause <> String.Empty Then
            szSQL += " WHERE " & szWhereClause
        End If

        ' If the connection cannot be opened, 0 is returned without running the query, which is
        ' indistinguishable from a true count of zero.
        If Not OpenConnection(Nothing) Then
            ' Return the result of the function.
            Count = 0
            Exit Function
        End If

        Select Case m_eDatabase

            Case eDatabase.eSqlCompact

                Dim ObjCompactSqlCommand As SqlCeCommand
                Dim ObjCompactSqlDataReader As SqlCeDataReader

                ObjCompactSqlCommand = New SqlCeCommand(szSQL, m_ObjCompactConnection)
                Try
                    ObjCompactSqlDataReader = ObjCompactSqlCommand.ExecuteReader()
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    ObjCompactSqlDataReader = Nothing
                End Try

                If ObjCompactSqlDataReader IsNot Nothing Then

                    Dim bRead As Boolean
                    Try
                        bRead = ObjCompactSqlDataReader.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        bRead = False
                    End Try

                    If bRead = True Then
                        ' The DBNull guard keeps this branch in step with the others, though COUNT
                        ' itself returns a number even for an empty table.
                        If ObjCompactSqlDataReader.GetValue(0) Is DBNull.Value Then
                            lCount = 0
                        Else
                            lCount = CLng(ObjCompactSqlDataReader.GetValue(0))
                        End If
                    End If

                    DisposeCEDataReader(ObjCompactSqlDataReader)

                End If

                DisposeCESQLCommand(ObjCompactSqlCommand)

            Case eDatabase.eLocalDB

                Dim objct As Object

                ' A failed query or a missing row leaves lCount at 0 through the Nothing result.
                objct = GetDatabaseValue(szSQL)

                If objct IsNot Nothing Then
                    Try
                        ' Any conversion exception is swallowed and lCount stays 0.
                        lCount = CLng(objct)
                    Catch ex As Exception
                    End Try
                End If


            Case eDatabase.eSQLServerFull

                Dim objct As Object

                ' This is the same shared-connection path as LocalDB.
                objct = GetDatabaseValue(szSQL)

                If objct IsNot Nothing Then
                    Try
                        lCount = CLng(objct)
                    Catch ex As Exception
                    End Try
                End If


            Case eDatabase.eAccess

                Dim ObjOdbcSqlCommand As OdbcCommand
                Dim ObjOdbcSqlDataReader As OdbcDataReader

                ObjOdbcSqlCommand = New OdbcCommand(szSQL, m_ODBC_Connection)
                Try
                    ObjOdbcSqlDataReader = ObjOdbcSqlCommand.ExecuteReader()
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    ObjOdbcSqlDataReader = Nothing
                End Try

                If ObjOdbcSqlDataReader IsNot Nothing Then

                    Dim bRead As Boolean
                    Try
                        bRead = ObjOdbcSqlDataReader.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        bRead = False
                    End Try

                    If bRead = True Then
                        ' The Access branch applies the same first-column read and DBNull-to-0
                        ' mapping as the compact branch.
                        If ObjOdbcSqlDataReader.GetValue(0) Is DBNull.Value Then
                            lCount = 0
                        Else
                            lCount = CLng(ObjOdbcSqlDataReader.GetValue(0))
                        End If
                    End If

                    DisposeODBCDataReader(ObjOdbcSqlDataReader)

                End If

                DisposeODBCSQLCommand(ObjOdbcSqlCommand)

        End Select

        ' Return the result of the function.
        Count = lCount

    End Function

    'Aggregation function.
    'e.g. SELECT MAX(LENGTH) From BEAM WHERE LENGTH > 5
    'e.g. SELECT MAX(LENGTH) From BEAM
    Private Function GetDatabaseValue(ByVal szSQL As String) As Object

        ' Runs szSQL on the class's m_ObjFullConnection and returns column 0 of the first row as
        ' an Object. It returns Nothing if ExecuteReader or Read throws, if there are no rows, or
        ' if the value is DBNull. The connection is neither opened nor closed here, so MaxNo,
        ' Count and Sum_Long call OpenConnection before reaching it. Other columns and rows are
        ' ignored.
        Dim ObjSqlCommand As SqlCommand
        Dim sqlDataReader As SqlDataReader

        Dim objValue As Object = Nothing

        ' The command binds to the long-lived full connection rather than a per-call one like
        ' those in ReadNoneDatabase.
        ObjSqlCommand = New SqlCommand(szSQL, m_ObjFullConnection)

        Try
            sqlDataReader = ObjSqlCommand.ExecuteReader()
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
            ' With no reader, objValue stays Nothing and only the command is disposed.
            sqlDataReader = Nothing
        End Try

        If sqlDataReader IsNot Nothing Then

            Dim bRead As Boolean = False
            Try
                bRead = sqlDataReader.Read()
            Catch ex As Exception
                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                bRead = False
            End Try

            If bRead = True Then
                ' Filtering out DBNull lets callers test only for Nothing before converting.
                If sqlDataReader.GetValue(0) IsNot DBNull.Value Then
                    objValue = sqlDataReader.GetValue(0)
                End If
            End If

            ' The reader is released before the command, and the shared connection is left open.
            DisposeDataReader(sqlDataReader)

        End If

        DisposeSQLCommand(ObjSqlCommand)

        'Return the result of the function.
        Return objValue

    End Function

    'e.g. SELECT SUM(LENGTH) From BEAM WHERE LENGTH > 5
    'e.g. SELECT SUM(LENGTH) From BEAM
    Public Function Sum_Long(ByVal szField As String, ByVal szWhereClause As String) As Long

        ' Same flow as MaxNo, but with SUM, and szWhereClause has no default; pass String.Empty to
        ' sum the whole table. SUM ignores NULLs, so values 2, 3 and NULL give 5. If no rows
        ' match, or all values are NULL, the SUM is NULL and the result is 0. CLng rounds
        ' fractions to the nearest whole number, with halves going to the even one, so 10.5
        ' becomes 10 and 11.5 becomes 12.
        Dim lSum As Long = 0
        Dim szSQL As String = "Select SUM(" & szField & ") From " & TableName

        ' The WHERE keyword is added here, so the clause must be just the condition.
        If szWhereClause <> String.Empty Then
            szSQL += " WHERE " & szWhereClause
        End If

        ' If OpenConnection reports failure, 0 is returned without querying.
        If Not OpenConnection(Nothing) Then
            ' Return the result of the function.
            Sum_Long = 0
            Exit Function
        End If

        Select Case m_eDatabase

            Case eDatabase.eSqlCompact

                Dim ObjCompactSqlCommand As SqlCeCommand
                Dim ObjCompactSqlDataReader As SqlCeDataReader

                ObjCompactSqlCommand = New SqlCeCommand(szSQL, m_ObjCompactConnection)
                Try
                    ObjCompactSqlDataReader = ObjCompactSqlCommand.ExecuteReader()
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    ObjCompactSqlDataReader = Nothing
                End Try

                If ObjCompactSqlDataReader IsNot Nothing Then

                    Dim bRead As Boolean
                    Try
                        bRead = ObjCompactSqlDataReader.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        bRead = False
                    End Try

                    If bRead = True Then
                        ' The NULL from an empty SUM becomes 0. This CLng is unguarded, so a sum
                        ' too large for Long or a non-numeric value raises to the caller.
                        If ObjCompactSqlDataReader.GetValue(0) Is DBNull.Value Then
                            lSum = 0
                        Else
                            lSum = CLng(ObjCompactSqlDataReader.GetValue(0))
                        End If
                    End If

                    DisposeCEDataReader(ObjCompactSqlDataReader)

                End If

                DisposeCESQLCommand(ObjCompactSqlCommand)

            Case eDatabase.eLocalDB

                Dim objct As Object

                ' The shared full connection is used via GetDatabaseValue; Nothing means failure,
                ' no row or NULL.
                objct = GetDatabaseValue(szSQL)

                If objct IsNot Nothing Then
                    Try
                        ' Every failure path here sets 0 explicitly, which gives the same result
                        ' as the initial value.
                        lSum = CLng(objct)
                    Catch ex As Exception
                        lSum = 0
                    End Try
                Else
                    lSum = 0
                End If

            Case eDatabase.eSQLServerFull

                Dim objct As Object

                ' The same handling as the LocalDB branch applies.
                objct = GetDatabaseValue(szSQL)

                If objct IsNot Nothing Then
                    Try
                        lSum = CLng(objct)
                    Catch ex As Exception
                        lSum = 0
                    End Try
                Else
                    lSum = 0
                End If

            Case eDatabase.eAccess

                Dim ObjOdbcSqlCommand As OdbcCommand
                Dim ObjOdbcSqlDataReader As OdbcDataReader

                ' The ODBC path applies the same DBNull-to-0 rule on the class-held connection.
                ObjOdbcSqlCommand = New OdbcCommand(szSQL, m_ODBC_Connection)
                Try
                    ObjOdbcSqlDataReader = ObjOdbcSqlCommand.ExecuteReader()
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                    ObjOdbcSqlDataReader = Nothing
                End Try

                If ObjOdbcSqlDataReader IsNot Nothing Then

                    Dim bRead As Boolean
                    Try
                        bRead = ObjOdbcSqlDataReader.Read
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        bRead = False
                    End Try

                    If bRead = True Then
                        If ObjOdbcSqlDataReader.GetValue(0) Is DBNull.Value Then
                            lSum = 0
                        Else
                            ' As in the compact branch, this CLng has no Try, so an overflow or
                            ' unconvertible sum propagates.
                            lSum = CLng(ObjOdbcSqlDataReader.GetValue(0))
                        End If
                    End If

                    DisposeODBCDataReader(ObjOdbcSqlDataReader)

                End If

                ' The command is disposed after the reader; m_ODBC_Connection stays open for later
                ' calls.
                DisposeODBCSQLCommand(ObjOdbcSqlCommand)

        End Select

        ' Return the result of the function.
        Sum_Long = lSum

    End Function

#End Region

End Class
