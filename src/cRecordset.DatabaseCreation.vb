' Creates or prepares the application database for one of three engines, chosen by m_eDatabase,
' and reports the outcome in a cCreateDatabaseResult; it also reads the server's login
' authentication mode. For SQL Server Compact, it creates the file through a SqlCeEngine if the
' file is missing, opens and closes it once, and repairs the file when that open reports
' corruption. For LocalDB and full SQL Server, it connects with a built connection string, checks
' that the data folder is writable, drops any database of the same name, and issues CREATE
' DATABASE with files under the application's MSSQL\DATA folder. It then sets simple recovery and
' adds a fixed login and database user with db_owner rights. Errors are written both to the shared
' m_Error member and to the result, and progress text goes to the supplied label.
Imports System.IO
Imports System.Data.SqlServerCe
Imports System.Data
Imports System.Data.SqlClient
Imports EposDatabase.cRecordset.cFieldValue
Imports Newtonsoft.Json
Imports System.Web

Partial Public Class cRecordset

#Region "Standard Records"

    ''' <summary>
    ''' Returns a result whose flags say whether the database file already existed, whether a new
    ''' database was created, and whether an error occurred; objLabel receives progress and error
    ''' text throughout. The caller must set m_eDatabase first, because it alone picks the branch.
    ''' For any value other than the three handled here, only the shared setup before the Select
    ''' runs.
    ''' </summary>
    Public Function CreateDatabase(ByRef objLabel As Label, ByVal szDatabaseName As String, ByVal szServer As String, ByVal szSAUser As String, ByVal szSAPass As String, ByVal bTrustedServer As Boolean) As cCreateDatabaseResult
        Dim szSQLCommand As String
        Dim i_Restore As SqlConnection
        Dim szConnection As String
        Dim objResult As cCreateDatabaseResult

        ' Each empty argument falls back to the matching member property, so passing empty strings
        ' for all four uses the configured name, server and credentials.
        If szDatabaseName.Length = 0 Then szDatabaseName = DatabaseName
        If szServer.Length = 0 Then szServer = ServerName
        If szSAUser.Length = 0 Then szSAUser = SAUser
        If szSAPass.Length = 0 Then szSAPass = SAPassword

        ' szSqlName goes inside square-bracket identifiers, so "]" is doubled; szSqlLiteral and
        ' szSqlPath go inside single-quoted strings, so "'" is doubled. For example, a name of
        ' O'Neil]1 becomes [O'Neil]]1] as an identifier and 'O''Neil]1' as a literal.
        Dim szSqlName As String = Replace(szDatabaseName, "]", "]]")
        Dim szSqlLiteral As String = Replace(szDatabaseName, "'", "''")
        Dim szSqlPath As String = Replace(m_szAppPath, "'", "''")

        ' Built once here, but used only by the LocalDB and full SQL Server branches.
        szConnection = ConstructConnStr(szServer, szSAUser, szSAPass, bTrustedServer, False, szDatabaseName)

        objResult = New cCreateDatabaseResult
        objResult.m_szError = String.Empty
        ' Shared error state is cleared so that later tests of m_Error.ErrorCode and
        ' m_Error.Description reflect only this call.
        m_Error.Description = String.Empty
        m_Error.ErrorCode = 0
        ' CREATE DATABASE below places its files in MSSQL\DATA under the application path, so the
        ' folder must exist first; m_szAppPath is concatenated directly and is expected to end
        ' with a path separator.
        cUtilities.CreateFolder(m_szAppPath & "MSSQL")
        cUtilities.CreateFolder(m_szAppPath & "MSSQL\DATA")

        ' This first check decides whether creation is attempted at all; the LocalDB branch can
        ' later turn it True from the server's own file list.
        objResult.m_bDataBaseFileExists = DatabaseFileExists(szDatabaseName)
        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                Dim szError As String = String.Empty
                Dim engine As SqlCeEngine
                ' An existing Compact file is never recreated, and m_bDatabaseWasCreated is then
                ' left False.
                If objResult.m_bDataBaseFileExists = False Then
                    UpdateControlText(objLabel, "Creating New Database")
                    ' When NewCEEngine returns Nothing, no file is created, but the trial open
                    ' below still runs unless an error was flagged.
                    engine = NewCEEngine(objLabel, objResult.m_bError)
                    If engine IsNot Nothing Then
                        Try
                            engine.CreateDatabase()
                            m_bDatabaseWasCreated = True
                            objResult.m_bDatabaseCreated = True
                            UpdateControlText(objLabel, "Database Created")
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message() & " Table = " & Me.TableName)
                            m_bDatabaseWasCreated = False
                            m_Error.ErrorCode = 999999
                            m_Error.Description = ex.Message
                            objResult.m_bError = True
                            objResult.m_szError = m_Error.Description
                        End Try
                        ' Disposal sits after the Try, so the engine is released whether
                        ' CreateDatabase succeeded or threw.
                        engine.Dispose()
                        engine = Nothing
                    End If

                Else
                    m_bDatabaseWasCreated = False
                End If
                ' CloseDatabase is called before the trial open and again right after it,
                ' bracketing the only connection this branch opens.
                CloseDatabase(True, m_szAppPath)
                ' NEED TO OPEN SO WE CAN GET A VERSION NUMBER
                If objResult.m_bError = False Then
                    ' szError is filled only by these two calls. If initialisation fails, or an
                    ' earlier error was flagged, szError stays empty and the repair check below
                    ' cannot trigger.
                    If InitSqlConnectionMember(szError) = True Then
                        OpenConnectionMember(objLabel, szError, 3)
                        CloseDatabase(True, m_szAppPath)
                    End If
                End If

                ' Corruption is recognised from the text of the open error, matched
                ' case-insensitively, so any message containing "Run the repair utility" starts a
                ' repair.
                If szError.Length > 0 AndAlso szError.ToLower.IndexOf("run the repair utility") > -1 Then
                    UpdateControlText(objLabel, "Database Corrupt - Attempting Repair")
                    engine = NewCEEngine(objLabel, objResult.m_bError)
                    If engine IsNot Nothing Then
                        Try
                            ' DeleteCorruptedRows discards unreadable rows instead of failing the
                            ' repair; a repair exception is recorded in both m_Error and the
                            ' result.
                            engine.Repair(Nothing, RepairOption.DeleteCorruptedRows)
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message() & " Table = " & Me.TableName)
                            m_Error.ErrorCode = 999999
                            m_Error.Description = ex.Message
                            objResult.m_bError = True
                            objResult.m_szError = m_Error.Description
                        End Try
                        engine.Dispose()
                        engine = Nothing
                    End If
                End If

            Case eDatabase.eLocalDB
                ' With name Shop and app path C:\App\, this creates data file
                ' C:\App\MSSQL\DATA\Shop followed by DataExtension, and log file
                ' C:\App\MSSQL\DATA\Shop_Locallog.ldf. The logical names are Shop_Localdata and
                ' Shop_Locallog, the data file starts at 10 MB, and both files grow by 10%. The
                ' logical data name must match szLogicalName below for the existence check to find
                ' it.
                szSQLCommand = "CREATE DATABASE [" & szSqlName & "] ON (NAME = '" & szSqlLiteral & "_Localdata',FILENAME = '" & szSqlPath & "MSSQL\DATA\" & szSqlLiteral & DataExtension & "',SIZE = 10,FILEGROWTH = 10%) LOG ON (NAME = '" & szSqlLiteral & "_Locallog',FILENAME = '" & szSqlPath & "MSSQL\DATA\" & szSqlLiteral & "_Locallog.ldf' ,FILEGROWTH = 10%)"

                i_Restore = Nothing
                ' A malformed connection string makes the SqlConnection constructor throw; that is
                ' caught and later reported as Error #4.
                Try
                    i_Restore = New SqlConnection(szConnection)
                Catch ex As Exception
                    i_Restore = Nothing
                End Try
                If (i_Restore IsNot Nothing) Then
                    ' Open failures are only logged here; the State test below turns them into
                    ' Error #3.
                    Try
                        i_Restore.Open()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "CreateDatabase Open Error: " & ex.Message)
                    End Try
                    If (i_Restore.State = ConnectionState.Open) Then
                        ' The result of DatabaseFileExists can be overridden here by what the
                        ' server itself reports.
                        If objResult.m_bDataBaseFileExists = False Then
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "CreateDatabase Get Temp")
                            Dim temp As New cRecordset
                            Dim szPhysicalName As String = String.Empty
                            Dim szLogicalName As String = szDatabaseName & "_Localdata"
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "CreateDatabase Temp Open Start")
                            ' The temp recordset opens with its own connection. It scans every row
                            ' of sys.database_files for a data file (type_desc ROWS) whose logical
                            ' name equals the database name plus _Localdata, compared
                            ' case-insensitively, and keeps the physical path of the last match.
                            If temp.Open("Select * From sys.database_files", False) Then
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "CreateDatabase Temp Open")
                                Do While Not temp.EOF
                                    If temp.StringValue("type_desc") = "ROWS" AndAlso temp.StringValue("name").ToLower = szLogicalName.ToLower Then
                                        szPhysicalName = temp.StringValue("physical_name")
                                    End If
                                    temp.MoveNext()
                                Loop
                            Else
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "CreateDatabase Temp Open Failed")
                            End If
                            temp.Close()
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "CreateDatabase End Get Temp")
                            ' The database counts as existing only if the server lists the file
                            ' and that file is also present on disk. A catalog entry that points
                            ' at a deleted file therefore still leads to re-creation.
                            If szPhysicalName.Length > 0 AndAlso cUtilities.FileExists(szPhysicalName) Then
                                objResult.m_bDataBaseFileExists = True
                            End If

                            If objResult.m_bDataBaseFileExists = False Then
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Creating New Database")
                                UpdateControlText(objLabel, "Creating New Database")
                                Dim temp_file As String
                                ' Writing and then deleting a throwaway file probes whether the
                                ' process can write to the data folder before the server is asked
                                ' to create files there. If the probe fails, the error is set and
                                ' no SQL runs.
                                temp_file = m_szAppPath & "MSSQL\DATA\Temp.txt"
                                cUtilities.DeleteFile(temp_file)
                                Dim file As Global.System.IO.StreamWriter
                                file = cUtilities.OpenStreamWriter(temp_file, True, False)
                                If file IsNot Nothing Then
                                    cUtilities.WriteLine(file, Date.Now.ToShortDateString)
                                    m_Error.ErrorCode = 0
                                    cUtilities.CloseStreamWriter(file)
                                    cUtilities.DeleteFile(temp_file)
                                Else
                                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Failed To Create Temp File: " & temp_file)
                                    m_Error.ErrorCode = 999999
                                    m_Error.Description = "Access To Folder: " & m_szAppPath & "MSSQL\DATA\" & " Denied"
                                End If
                                ' ErrorCode is still 0 only when the write probe succeeded.
                                If m_Error.ErrorCode = 0 Then
                                    m_Error.ErrorCode = 0
                                    m_Error.Description = String.Empty
                                    Dim createNewDatabaseCommand As New SqlCommand
                                    createNewDatabaseCommand.CommandTimeout = 30
                                    createNewDatabaseCommand.CommandType = CommandType.Text
                                    ' Any database of the same name is dropped first so that
                                    ' CREATE DATABASE does not collide with a stale catalog entry;
                                    ' the drop times out after 30 seconds.
                                    createNewDatabaseCommand.CommandText = "DROP DATABASE [" & szSqlName & "]"
                                    createNewDatabaseCommand.Connection = i_Restore

                                    Dim bOK_drop As Boolean
                                    bOK_drop = True
                                    Try

                                        createNewDatabaseCommand.ExecuteNonQuery()
                                    Catch Ex1 As InvalidOperationException
                                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex1.Message() & " Table = " & Me.TableName)
                                        m_Error.ErrorCode = 999999
                                        m_Error.Description = Ex1.Message
                                    Catch Ex As SqlException
                                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex.Message() & " Table = " & Me.TableName)
                                        If Ex.Message.ToLower.Contains("currently in use") = True Then
                                            UpdateControlText(objLabel, Ex.Message)
                                            bOK_drop = False
                                        Else
                                            m_Error.ErrorCode = Ex.ErrorCode
                                            m_Error.Description = Ex.Message
                                        End If
                                    Catch Ex2 As Exception
                                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex2.Message() & " Table = " & Me.TableName)
                                        m_Error.ErrorCode = 999999
                                        m_Error.Description = Ex2.Message
                                    End Try
                                    ' Only an in-use database stops creation. Any other drop
                                    ' failure, such as the database not existing, is recorded in
                                    ' m_Error, but Description is reset before CREATE runs, so it
                                    ' does not count against success below.
                                    If bOK_drop = True Then
                                        ' The same command object is reused for CREATE DATABASE
                                        ' with a 10-second timeout.
                                        createNewDatabaseCommand.CommandTimeout = 10
                                        createNewDatabaseCommand.CommandType = CommandType.Text
                                        createNewDatabaseCommand.Connection = i_Restore
                                        createNewDatabaseCommand.CommandText = szSQLCommand
                                        Try
                                            ' Description is cleared immediately before execution,
                                            ' because the test after the Try treats an empty
                                            ' Description as success.
                                            m_Error.Description = String.Empty
                                            createNewDatabaseCommand.ExecuteNonQuery()
                                        Catch Ex1 As InvalidOperationException
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex1.Message() & " Table = " & Me.TableName)
                                            m_Error.ErrorCode = 999999
                                            m_Error.Description = Ex1.Message
                                            objResult.m_szError = m_Error.Description
                                        Catch Ex As SqlException
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex.Message() & " Table = " & Me.TableName)
                                            m_Error.ErrorCode = Ex.ErrorCode
                                            m_Error.Description = Ex.Message
                                            objResult.m_szError = m_Error.Description
                                        Catch Ex2 As Exception
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex2.Message() & " Table = " & Me.TableName)
                                            m_Error.ErrorCode = 999999
                                            m_Error.Description = Ex2.Message
                                            objResult.m_szError = m_Error.Description
                                        End Try
                                        ' Success sets m_bDatabaseCreated. The follow-up
                                        ' statements go through ExecuteNoneDatabase, and their
                                        ' outcomes are not checked, so they cannot change the
                                        ' result.
                                        If m_Error.Description.Length = 0 Then
                                            objResult.m_bDatabaseCreated = True
                                            Dim szSQL As String = String.Empty

                                            szSQL = String.Empty
                                            szSQL = "ALTER DATABASE [" & szSqlName & "] SET RECOVERY SIMPLE"
                                            ExecuteNoneDatabase(szSQL, True)

                                            szSQL = String.Empty
                                            ' Creates a fixed server login with password expiry
                                            ' and policy checks off and the new database as its
                                            ' default. The next three statements map it to a
                                            ' database user, give it ownership of the db_owner
                                            ' schema, and add it to the db_owner role.
                                            szSQL = "CREATE LOGIN PosLink WITH PASSWORD = '<POSLINK_PASSWORD>' ,DEFAULT_DATABASE = [" & szSqlName & "] ,CHECK_EXPIRATION = OFF ,CHECK_POLICY = OFF"
                                            ExecuteNoneDatabase(szSQL, True)

                                            szSQL = String.Empty
                                            ' Each of these batches starts with USE, so the
                                            ' statement runs inside the new database rather than
                                            ' the connection's current one.
                                            szSQL &= "USE [" & szSqlName & "]" & vbCrLf
                                            szSQL &= "CREATE USER [PosLink] FOR LOGIN [PosLink]"
                                            ExecuteNoneDatabase(szSQL, True)

                                            szSQL = String.Empty
                                            szSQL &= "USE [" & szSqlName & "]" & vbCrLf
                                            szSQL &= "ALTER AUTHORIZATION ON SCHEMA::[db_owner] TO [PosLink]"
                                            ExecuteNoneDatabase(szSQL, True)

                                            szSQL = String.Empty
                                            szSQL &= "USE [" & szSqlName & "]" & vbCrLf
                                            szSQL &= "EXEC sp_addrolemember N'db_owner', N'PosLink'"
                                            ExecuteNoneDatabase(szSQL, True)
                                        Else
                                            ' A failed CREATE does not set m_bError; the failure
                                            ' shows through m_szError and an unset
                                            ' m_bDatabaseCreated. A permission-denied message also
                                            ' runs SetPermissions and sets m_bUserError.
                                            UpdateControlText(objLabel, "Error #1: " & m_Error.Description)
                                            If m_Error.Description.ToLower.IndexOf("permission denied in database") > -1 Then
                                                SetPermissions()
                                                objResult.m_bUserError = True
                                            End If
                                        End If
                                    Else
                                        ' Reached only when the drop found the database in use.
                                        ' That case records nothing, so Description is empty here
                                        ' and the label keeps the drop message.
                                        If m_Error.Description.Length > 0 Then
                                            UpdateControlText(objLabel, "Error #2: " & m_Error.Description)
                                        End If
                                    End If
                                    ' The command is disposed whether the drop and create
                                    ' succeeded or not.
                                    DisposeSQLCommand(createNewDatabaseCommand)
                                End If
                            End If
                        End If
                        ' Every path on which the connection opened passes through this Close;
                        ' disposal follows after the branch.
                        i_Restore.Close()

                    Else
                        ' Error #3 means the SqlConnection was built but Open did not succeed.
                        m_Error.Description = "Cannot Open Connection To Sql"
                        m_Error.ErrorCode = -999
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "CreateDatabase Error: " & m_Error.Description)
                        UpdateControlText(objLabel, "Error #3: " & m_Error.Description)
                        objResult.m_bError = True
                        objResult.m_szError = m_Error.Description
                    End If
                Else
                    ' Error #4 means no SqlConnection could be built from the connection string.
                    m_Error.Description = "Cannot Open Connection To Sql"
                    objResult.m_szError = m_Error.Description
                    m_Error.ErrorCode = -999
                    UpdateControlText(objLabel, "Error #4: " & m_Error.Description)
                    objResult.m_bError = True
                End If
                ' Dispose runs both for a connection that opened and for one whose open failed.
                If (i_Restore IsNot Nothing) Then
                    i_Restore.Dispose()
                    i_Restore = Nothing
                End If
                ' This specific error code is treated as no error: m_bError is forced to False and
                ' the result is returned at once. Other codes fall through to the common Return
                ' with m_bError as already set.
                If m_Error.ErrorCode = -2146232060 Then
                    objResult.m_bError = False
                    Return objResult
                End If

            Case eDatabase.eSQLServerFull
                ' Same layout as the LocalDB branch, except that a database named Shop gets
                ' logical names Shop_data and Shop_log and log file Shop_log.ldf. There is no
                ' query of sys.database_files here, so only DatabaseFileExists decides whether to
                ' create.
                szSQLCommand = "CREATE DATABASE [" & szSqlName & "] ON (NAME = '" & szSqlLiteral & "_data',FILENAME = '" & szSqlPath & "MSSQL\DATA\" & szSqlLiteral & DataExtension & "',SIZE = 10,FILEGROWTH = 10%) LOG ON (NAME = '" & szSqlLiteral & "_log',FILENAME = '" & szSqlPath & "MSSQL\DATA\" & szSqlLiteral & "_log.ldf' ,FILEGROWTH = 10%)"

                i_Restore = Nothing
                Try
                    i_Restore = New SqlConnection(szConnection)
                Catch ex As Exception
                    i_Restore = Nothing
                End Try
                If (i_Restore IsNot Nothing) Then
                    Try
                        ' An open failure is swallowed without logging and surfaces only as Error
                        ' #3 through the State test below.
                        i_Restore.Open()
                    Catch ex As Exception
                    End Try
                    If (i_Restore.State = ConnectionState.Open) Then
                        If objResult.m_bDataBaseFileExists = False Then
                            UpdateControlText(objLabel, "Creating New Database")
                            Dim temp_file As String
                            ' The same write probe as the LocalDB branch guards the drop and
                            ' create below.
                            temp_file = m_szAppPath & "MSSQL\DATA\Temp.txt"
                            cUtilities.DeleteFile(temp_file)
                            Dim file As Global.System.IO.StreamWriter
                            file = cUtilities.OpenStreamWriter(temp_file, True, False)
                            If file IsNot Nothing Then
                                cUtilities.WriteLine(file, Date.Now.ToShortDateString)
                                m_Error.ErrorCode = 0
                                cUtilities.CloseStreamWriter(file)
                                cUtilities.DeleteFile(temp_file)
                            Else
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Failed To Create Temp File: " & temp_file)
                                m_Error.ErrorCode = 999999
                                m_Error.Description = "Access To Folder: " & m_szAppPath & "MSSQL\DATA\" & " Denied"
                            End If
                            If m_Error.ErrorCode = 0 Then
                                m_Error.ErrorCode = 0
                                m_Error.Description = String.Empty
                                Dim createNewDatabaseCommand As New SqlCommand
                                createNewDatabaseCommand.CommandTimeout = 30
                                createNewDatabaseCommand.CommandType = CommandType.Text
                                createNewDatabaseCommand.CommandText = "DROP DATABASE [" & szSqlName & "]"
                                createNewDatabaseCommand.Connection = i_Restore

                                Dim bOK_drop As Boolean
                                bOK_drop = True
                                Try

                                    createNewDatabaseCommand.ExecuteNonQuery()
                                Catch Ex1 As InvalidOperationException
                                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex1.Message() & " Table = " & Me.TableName)
                                    m_Error.ErrorCode = 999999
                                    m_Error.Description = Ex1.Message
                                Catch Ex As SqlException
                                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex.Message() & " Table = " & Me.TableName)
                                    If Ex.Message.ToLower.Contains("currently in use") = True Then
                                        UpdateControlText(objLabel, Ex.Message)
                                        bOK_drop = False
                                    Else
                                        m_Error.ErrorCode = Ex.ErrorCode
                                        m_Error.Description = Ex.Message
                                    End If
                                Catch Ex2 As Exception
                                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex2.Message() & " Table = " & Me.TableName)
                                    m_Error.ErrorCode = 999999
                                    m_Error.Description = Ex2.Message
                                End Try
                                If bOK_drop = True Then
                                    createNewDatabaseCommand.CommandTimeout = 10
                                    createNewDatabaseCommand.CommandType = CommandType.Text
                                    createNewDatabaseCommand.Connection = i_Restore
                                    createNewDatabaseCommand.CommandText = szSQLCommand
                                    Try
                                        m_Error.Description = String.Empty
                                        createNewDatabaseCommand.ExecuteNonQuery()
                                    Catch Ex1 As InvalidOperationException
                                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex1.Message() & " Table = " & Me.TableName)
                                        m_Error.ErrorCode = 999999
                                        m_Error.Description = Ex1.Message
                                        objResult.m_szError = m_Error.Description
                                    Catch Ex As SqlException
                                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex.Message() & " Table = " & Me.TableName)
                                        m_Error.ErrorCode = Ex.ErrorCode
                                        m_Error.Description = Ex.Message
                                        objResult.m_szError = m_Error.Description
                                    Catch Ex2 As Exception
                                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex2.Message() & " Table = " & Me.TableName)
                                        m_Error.ErrorCode = 999999
                                        m_Error.Description = Ex2.Message
                                        objResult.m_szError = m_Error.Description
                                    End Try
                                    If m_Error.Description.Length = 0 Then
                                        objResult.m_bDatabaseCreated = True

                                        ' Unlike the LocalDB branch, recovery mode and the login
                                        ' are set on the same open connection, and failures are
                                        ' only logged, never recorded in m_Error or the result.
                                        createNewDatabaseCommand.CommandText = "ALTER DATABASE [" & szSqlName & "] SET RECOVERY SIMPLE"
                                        Dim szSQL As String
                                        Try
                                            m_Error.Description = String.Empty
                                            createNewDatabaseCommand.ExecuteNonQuery()
                                        Catch Ex1 As InvalidOperationException
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex1.Message() & " Table = " & Me.TableName)
                                        Catch Ex As SqlException
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex.Message() & " Table = " & Me.TableName)
                                        Catch Ex2 As Exception
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex2.Message() & " Table = " & Me.TableName)
                                        End Try

                                        ' If the login already exists, SQL Server rejects this
                                        ' statement; the failure is logged and the user and role
                                        ' steps still run.
                                        createNewDatabaseCommand.CommandText = "CREATE LOGIN PosLink WITH PASSWORD = '<POSLINK_PASSWORD>' ,DEFAULT_DATABASE = [" & szSqlName & "] ,CHECK_EXPIRATION = OFF ,CHECK_POLICY = OFF"
                                        Try
                                            m_Error.Description = String.Empty
                                            createNewDatabaseCommand.ExecuteNonQuery()
                                        Catch Ex1 As InvalidOperationException
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex1.Message() & " Table = " & Me.TableName)
                                        Catch Ex As SqlException
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex.Message() & " Table = " & Me.TableName)
                                        Catch Ex2 As Exception
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & Ex2.Message() & " Table = " & Me.TableName)
                                        End Try

                                        ' The remaining user and role steps match the LocalDB
                                        ' branch and go through ExecuteNoneDatabase, whose results
                                        ' are not checked.
                                        szSQL = String.Empty
                                        szSQL = String.Empty
                                        szSQL &= "USE [" & szSqlName & "]" & vbCrLf
                                        szSQL &= "CREATE USER [PosLink] FOR LOGIN [PosLink]"
                                        ExecuteNoneDatabase(szSQL, True)

                                        szSQL = String.Empty
                                        szSQL &= "USE [" & szSqlName & "]" & vbCrLf
                                        szSQL &= "ALTER AUTHORIZATION ON SCHEMA::[db_owner] TO [PosLink]"
                                        ExecuteNoneDatabase(szSQL, True)

                                        szSQL = String.Empty
                                        szSQL &= "USE [" & szSqlName & "]" & vbCrLf
                                        szSQL &= "EXEC sp_addrolemember N'db_owner', N'PosLink'"
                                        ExecuteNoneDatabase(szSQL, True)
                                    Else
                                        ' As in the LocalDB branch, a CREATE failure leaves
                                        ' m_bError unset and is reported through m_szError, with
                                        ' m_bUserError set on a permission-denied message.
                                        UpdateControlText(objLabel, "Error #1: " & m_Error.Description)
                                        If m_Error.Description.ToLower.IndexOf("permission denied in database") > -1 Then
                                            SetPermissions()
                                            objResult.m_bUserError = True
                                        End If
                                    End If
                                Else
                                    If m_Error.Description.Length > 0 Then
                                        UpdateControlText(objLabel, "Error #2: " & m_Error.Description)
                                    End If
                                End If
                                DisposeSQLCommand(createNewDatabaseCommand)
                            End If
                        End If
                        i_Restore.Close()

                    Else
                        m_Error.Description = "Cannot Open Connection To Sql"
                        m_Error.ErrorCode = -999
                        UpdateControlText(objLabel, "Error #3: " & m_Error.Description)
                        objResult.m_bError = True
                        objResult.m_szError = m_Error.Description
                    End If
                Else
                    m_Error.Description = "Cannot Open Connection To Sql"
                    objResult.m_szError = m_Error.Description
                    m_Error.ErrorCode = -999
                    UpdateControlText(objLabel, "Error #4: " & m_Error.Description)
                    objResult.m_bError = True
                End If
                If (i_Restore IsNot Nothing) Then
                    i_Restore.Dispose()
                    i_Restore = Nothing
                End If
                ' Same treatment of this error code as in the LocalDB branch.
                If m_Error.ErrorCode = -2146232060 Then
                    objResult.m_bError = False
                    Return objResult
                End If

        End Select
        ' For Compact, m_bError can be set by creation or repair; for the server branches, it is
        ' set only when no connection could be made.
        Return objResult
    End Function


    ''' <summary>
    ''' Asks the server for its login mode through xp_loginconfig and maps the config_value column.
    ''' "mixed" in any letter case gives eMixed, any other non-empty value gives
    ''' eWindowsAuthentication, and Nothing or an empty string leaves eUnknown. The value is
    ''' returned through the function-name variable.
    ''' </summary>
    Public Function AuthMode(szServer As String, szSAUser As String, szSAPassword As String, bTrustedServer As Boolean, szDatabase As String) As eSQLAuthMode
        Dim szQuery As String = String.Empty
        Dim szAuthMode As String = String.Empty

        AuthMode = eSQLAuthMode.eUnknown
        szQuery &= "EXEC master.sys.xp_loginconfig 'login mode'"
        szAuthMode = ReadNoneDatabase(szServer, szSAUser, szSAPassword, bTrustedServer, szQuery, "config_value")
        ' Close runs after the query whatever the query returned, before the value is inspected.
        Close()
        If szAuthMode IsNot Nothing Then
            If szAuthMode.Length > 0 Then
                Select Case szAuthMode.ToLower
                    Case "mixed"
                        AuthMode = eSQLAuthMode.eMixed
                    Case Else
                        AuthMode = eSQLAuthMode.eWindowsAuthentication
                End Select
            End If
        End If

    End Function

#End Region

End Class
