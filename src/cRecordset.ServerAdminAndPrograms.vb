' Handles server administration and program-list lookups for cRecordset. On the server side, it
' finds the application's databases, disconnects every session on a database, switches a database
' to single-user mode, and creates SQL and Windows logins as database owners. CreateUser needs a
' set order: it closes this object's connection, calls DisconnectAllUsers, and then sends its
' batches on a fresh connection, ending with MULTI_USER. The program methods read the ProgramInfo
' collection to filter cProgInfo entries into lists. The Init*ConnectionMember functions create
' the connection field that matches m_eDatabase, retrying with short pauses.
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.IO.File
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.IO

Partial Public Class cRecordset

    ''' <summary>
    ''' Runs sp_who on this object's open connection and collects the spid of each session whose
    ''' dbname matches szDatabaseName. It then closes that connection and sends "kill &lt;spid&gt;"
    ''' for each one through ExecuteNoneDatabase. Nothing runs if OpenConnection fails, and the list
    ''' of sessions to kill depends on which branch matches m_eDatabase.
    ''' </summary>
    Public Sub DisconnectAllUsers(ByVal szDatabaseName As String)
        Dim SQL_Command As SqlCommand
        Dim SQL_Reader As SqlDataReader
        Dim szDB As String
        Dim ev As Label
        Dim szSPID As String
        Dim szSQL As String
        Dim CE_Command As SqlCeCommand
        Dim CE_Reader As SqlCeDataReader
        ' Spids are collected first and killed later, so no kill is sent while a reader still
        ' holds the connection open.
        Dim aToKill As New ArrayList
        szSQL = "sp_who"
        szSPID = String.Empty
        With Me
            If .OpenConnection(ev) Then
                Select Case m_eDatabase
                    Case eDatabase.eSqlCompact
                        CE_Command = m_ObjCompactConnection.CreateCommand
                        CE_Command.CommandText = szSQL
                        Try
                            CE_Reader = CE_Command.ExecuteReader
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            CE_Reader = Nothing
                        End Try

                        If Not CE_Reader Is Nothing Then
                            Try
                                While CE_Reader.Read = True
                                    Try
                                        ' A DBNull dbname, or an error reading that column,
                                        ' becomes an empty name, so that row is skipped instead of
                                        ' ending the read loop.
                                        If CE_Reader("dbname") IsNot DBNull.Value Then
                                            szDB = CE_Reader("dbname")
                                        Else
                                            szDB = String.Empty
                                        End If
                                    Catch exp As Exception
                                        szDB = String.Empty
                                    End Try
                                    ' Both sides are lowered, so the match ignores case; for
                                    ' example, "Sales" in sp_who matches an argument of "SALES".
                                    If szDB.ToLower = szDatabaseName.ToLower Then
                                        ' The spid is stored as the reader returns it; the kill
                                        ' loop converts it to Long.
                                        aToKill.Add(CE_Reader("spid"))
                                    End If
                                End While
                            Catch exp As Exception

                            End Try
                            ' The reader is disposed before its command, because the reader was
                            ' produced by that command.
                            DisposeCEDataReader(CE_Reader)
                        End If
                        DisposeCESQLCommand(CE_Command)

                        CE_Command = m_ObjCompactConnection.CreateCommand
                        CE_Command.CommandText = szSQL
                        Try
                            CE_Reader = CE_Command.ExecuteReader
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            CE_Reader = Nothing
                        End Try

                        If Not CE_Reader Is Nothing Then
                            Try
                                While CE_Reader.Read = True
                                    Try
                                        If CE_Reader("dbname") IsNot DBNull.Value Then
                                            szDB = CE_Reader("dbname")
                                        Else
                                            szDB = String.Empty
                                        End If
                                    Catch exp As Exception
                                        szDB = String.Empty
                                    End Try
                                    If szDB.ToLower = szDatabaseName.ToLower Then
                                        aToKill.Add(CE_Reader("spid"))
                                    End If
                                End While
                            Catch exp As Exception

                            End Try
                            DisposeCEDataReader(CE_Reader)
                        End If
                        DisposeCESQLCommand(CE_Command)
                    Case eDatabase.eLocalDB
                        ' LocalDB and a full server both use m_ObjFullConnection and handle sp_who
                        ' in the same way.
                        SQL_Command = New SqlClient.SqlCommand(szSQL, m_ObjFullConnection)
                        Try
                            SQL_Reader = SQL_Command.ExecuteReader
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            SQL_Reader = Nothing

                        End Try
                        If SQL_Reader IsNot Nothing Then
                            Try
                                While SQL_Reader.Read = True
                                    Try
                                        If SQL_Reader("dbname") IsNot DBNull.Value Then
                                            szDB = SQL_Reader("dbname")
                                        Else
                                            szDB = String.Empty
                                        End If
                                    Catch exp As Exception
                                        szDB = String.Empty
                                    End Try
                                    If szDB.ToLower = szDatabaseName.ToLower Then
                                        aToKill.Add(SQL_Reader("spid"))
                                    End If
                                End While
                            Catch ex As Exception
                                Dim szErr As String = ex.Message
                            End Try
                            DisposeDataReader(SQL_Reader)
                        End If
                        DisposeSQLCommand(SQL_Command)
                    Case eDatabase.eSQLServerFull
                        SQL_Command = New SqlClient.SqlCommand(szSQL, m_ObjFullConnection)
                        Try
                            SQL_Reader = SQL_Command.ExecuteReader
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            SQL_Reader = Nothing

                        End Try
                        If SQL_Reader IsNot Nothing Then
                            Try
                                While SQL_Reader.Read = True
                                    Try
                                        If SQL_Reader("dbname") IsNot DBNull.Value Then
                                            szDB = SQL_Reader("dbname")
                                        Else
                                            szDB = String.Empty
                                        End If
                                    Catch exp As Exception
                                        szDB = String.Empty
                                    End Try
                                    If szDB.ToLower = szDatabaseName.ToLower Then
                                        aToKill.Add(SQL_Reader("spid"))
                                    End If
                                End While
                            Catch ex As Exception
                                Dim szErr As String = ex.Message
                            End Try
                            DisposeDataReader(SQL_Reader)
                        End If
                        DisposeSQLCommand(SQL_Command)
                End Select
                ' The connection used for reading is closed before any kill is sent, so no reader
                ' or command from the passes above is still attached to it.
                CloseDatabase(True, m_szAppPath)
                ' The For Each converts each stored spid to Long, so a value that cannot convert
                ' throws here; for example, spid 57 produces the text "kill 57".
                For Each lId As Long In aToKill
                    ExecuteNoneDatabase("kill " & lId, False)
                Next

            End If

        End With
    End Sub


    ''' <summary>
    ''' Tries to open objConnection up to iMaxTry times and discards any exceptions; callers check
    ''' State afterwards to learn the result. There is a one-second wait between attempts but none
    ''' after the last, so iMaxTry = 3 against a server that is down gives three attempts and about
    ''' two seconds of waiting. With iMaxTry below 1 the loop does not run.
    ''' </summary>
    Private Sub OpenSQLConnection(ByVal iMaxTry As Integer, ByRef objConnection As SqlConnection)
        For i As Integer = 1 To iMaxTry
            Dim iTimeToWait As Integer = 1000
            Try
                If objConnection.State <> ConnectionState.Open Then
                    objConnection.Open()
                End If
            Catch ex As Exception

            End Try
            If objConnection.State = ConnectionState.Open Then
                Exit For
            Else
                'sleep
                If i <> iMaxTry Then
                    Threading.Thread.Sleep(iTimeToWait)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same retry loop for a compact connection, except that the one-second wait also follows the
    ''' final failed attempt, so iMaxTry = 3 gives three attempts and three waits.
    ''' </summary>
    Private Sub OpenCEConnection(ByVal iMaxTry As Integer, ByRef objConnection As SqlCeConnection)
        For i As Integer = 1 To iMaxTry
            Dim iTimeToWait As Integer = 1000

            Try
                If objConnection.State <> ConnectionState.Open Then
                    objConnection.Open()
                End If
            Catch ex As Exception

            End Try
            If objConnection.State = ConnectionState.Open Then
                Exit For
            Else
                'sleep
                Threading.Thread.Sleep(iTimeToWait)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Lists the user databases on the server that contain the application's tables. It opens a
    ''' separate connection from ConnectionString(False) with a single attempt, reads sys.databases,
    ''' and keeps each name whose table list has a "tableplanhead" key. It returns an empty list
    ''' when the connection does not open or the query fails.
    ''' </summary>
    Public Function ListDatabases() As ArrayList
        Dim SQL_Connection As New SqlConnection, SQL_Command As SqlCommand, SQL_Reader As SqlDataReader
        Dim szName As String, arrTables As Hashtable
        Dim bRead As Boolean = True

        Dim arrDatabases As New ArrayList

        ' If the connection string cannot be set, the open attempt below fails and the function
        ' returns the empty list.
        Try
            SQL_Connection.ConnectionString = ConnectionString(False)
        Catch ex As Exception
            Dim sz As String = ex.Message
        End Try
        OpenSQLConnection(1, SQL_Connection)
        If SQL_Connection.State <> ConnectionState.Open Then
            Return arrDatabases
        End If
        Dim strSQL As String = "SELECT name, database_id, create_date FROM sys.databases"
        SQL_Command = New SqlCommand(strSQL, SQL_Connection)
        SQL_Reader = Nothing
        Try
            SQL_Reader = SQL_Command.ExecuteReader
        Catch ex As Exception

        End Try
        If Not SQL_Reader Is Nothing Then

            ' Read's result is tested before any column is touched, so the final False from Read
            ' ends the loop without reading "name".
            While bRead

                bRead = SQL_Reader.Read

                If bRead Then

                    szName = SQL_Reader("name")
                    If Not szName Is Nothing AndAlso szName.Length > 0 Then
                        ' The empty Case branches skip the four system databases.
                        Select Case szName.ToLower
                            Case "master"
                            Case "tempdb"
                            Case "model"
                            Case "msdb"
                            Case Else
                                ' GetTablesList is called once for each remaining database. The
                                ' Hashtable lookup below is case-sensitive by default, so the key
                                ' must be stored exactly as "tableplanhead".
                                arrTables = GetTablesList(szName)
                                If arrTables.Count > 0 Then
                                    If arrTables.ContainsKey("tableplanhead") Then
                                        arrDatabases.Add(szName)
                                    End If
                                End If
                        End Select
                    End If

                End If

            End While

            SQL_Reader.Close()
            SQL_Reader = Nothing

        End If
        SQL_Command.Dispose()
        SQL_Command = Nothing

        CloseSQLConnection(SQL_Connection)

        Return arrDatabases

    End Function

    ''' <summary>
    ''' Doubles every ']' so a name can sit inside [ ] delimiters, and turns Nothing into an empty
    ''' string; for example, "a]b" becomes "a]]b", which is used as [a]]b].
    ''' </summary>
    Private Shared Function SqlBracket(ByVal szName As String) As String
        Return If(szName, String.Empty).Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' literal; for example, "O'Neil"
    ''' becomes "O''Neil".
    ''' </summary>
    Private Shared Function SqlQuote(ByVal szValue As String) As String
        Return If(szValue, String.Empty).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Gives the database to a new owner. It first drops all sessions on szDatabaseName, then
    ''' connects with the supplied admin credentials through ConstructConnStr. It sets the database
    ''' to single-user mode and simple recovery, optionally adds szUserName as a SQL login that owns
    ''' the database, optionally adds WindowsUser as a sysadmin and db_owner, and finally returns
    ''' the database to multi-user mode. Every batch goes through ExecuteCmd, which logs failures
    ''' and does not throw, so a failed step (such as a login that already exists) does not stop the
    ''' steps after it.
    ''' </summary>
    Public Sub CreateUser(ByVal szServer As String, ByVal szSAUser As String, ByVal szsaPassword As String,
                          ByVal bTrustedServer As Boolean, ByVal szUserName As String, ByVal szPassword As String,
                          ByVal szDatabaseName As String)
        Dim szConnectionString As String, SQL_Cmd As SqlCommand, SQL_Con As SqlConnection, szsql As String

        CloseDatabase(True, m_szAppPath)

        ' DisconnectAllUsers opens this object's connection itself and closes it again before the
        ' kills.
        DisconnectAllUsers(szDatabaseName)

        szConnectionString = ConstructConnStr(szServer, szSAUser, szsaPassword, bTrustedServer, False, szDatabaseName)

        SQL_Cmd = New SqlCommand

        Try
            SQL_Con = New SqlConnection(szConnectionString)
        Catch ex As Exception
            SQL_Con = Nothing
        End Try
        If Not SQL_Con Is Nothing Then
            Try
                SQL_Con.Open()
            Catch ex As Exception

            End Try
            ' One command object is reused for every batch with new CommandText, so this 30-second
            ' timeout applies to each step.
            SQL_Cmd.CommandTimeout = 30
            SQL_Cmd.CommandType = CommandType.Text
            SQL_Cmd.Connection = SQL_Con

            szsql = String.Empty
            ' WITH ROLLBACK IMMEDIATE rolls back other sessions' open work and disconnects them,
            ' leaving this connection as the database's only user for the remaining steps.
            szsql &= "USE master" & vbCrLf
            szsql &= "ALTER DATABASE [" & SqlBracket(szDatabaseName) & "]" & vbCrLf
            szsql &= "SET SINGLE_USER" & vbCrLf
            szsql &= "WITH ROLLBACK IMMEDIATE" & vbCrLf
            ExecuteCmd(SQL_Cmd, szsql)

            szsql = String.Empty
            szsql &= "ALTER DATABASE [" & SqlBracket(szDatabaseName) & "] SET RECOVERY SIMPLE"
            ExecuteCmd(SQL_Cmd, szsql)

            ' The SQL login is created with the target as its default database and with the
            ' password expiration and policy checks turned off.
            If szUserName.Length > 0 Then
                szsql = String.Empty

                'sql User
                szsql &= "USE master" & vbCrLf
                szsql &= "CREATE LOGIN [" & SqlBracket(szUserName) & "] WITH PASSWORD = '" & SqlQuote(szPassword) & "' ,DEFAULT_DATABASE = [" & SqlBracket(szDatabaseName) & "] ,CHECK_EXPIRATION = OFF ,CHECK_POLICY = OFF" & vbCrLf
                ExecuteCmd(SQL_Cmd, szsql)

                szsql = String.Empty

                ' The connection keeps the database context set by each USE between batches, so
                ' every batch names its own database and does not rely on the previous one.
                szsql &= "USE [" & SqlBracket(szDatabaseName) & "]" & vbCrLf
                szsql &= "CREATE USER [" & SqlBracket(szUserName) & "] FOR LOGIN [" & SqlBracket(szUserName) & "]"
                ExecuteCmd(SQL_Cmd, szsql)

                szsql = String.Empty
                szsql &= "USE [" & SqlBracket(szDatabaseName) & "]" & vbCrLf
                ' The user is made owner of the db_owner schema, then added to the db_owner role.
                ' sp_addrolemember takes the name as an N'...' string literal, so SqlQuote is used
                ' here rather than SqlBracket.
                szsql &= "ALTER AUTHORIZATION ON SCHEMA::[db_owner] TO [" & SqlBracket(szUserName) & "]"
                ExecuteCmd(SQL_Cmd, szsql)

                szsql = String.Empty
                szsql &= "USE [" & SqlBracket(szDatabaseName) & "]" & vbCrLf
                szsql &= "EXEC sp_addrolemember N'db_owner', N'" & SqlQuote(szUserName) & "'"
                ExecuteCmd(SQL_Cmd, szsql)

            End If
            ' The Windows steps run only when WindowsUser is not empty. They grant that account a
            ' server login, the sysadmin server role, and a database user in the db_owner role.
            If WindowsUser.Length > 0 Then
                szsql = String.Empty
                'windows User
                szsql &= "USE master" & vbCrLf
                szsql = "CREATE LOGIN [" & SqlBracket(WindowsUser) & "] FROM WINDOWS" & vbCrLf
                ExecuteCmd(SQL_Cmd, szsql)

                szsql = String.Empty
                szsql = "EXEC SP_GRANTLOGIN '" & SqlQuote(WindowsUser) & "'"
                ExecuteCmd(SQL_Cmd, szsql)

                szsql = String.Empty
                szsql = "SP_ADDSRVROLEMEMBER '" & SqlQuote(WindowsUser) & "' , 'sysadmin'"
                ExecuteCmd(SQL_Cmd, szsql)

                szsql = String.Empty
                szsql &= "USE [" & SqlBracket(szDatabaseName) & "]" & vbCrLf
                szsql &= "CREATE USER [" & SqlBracket(WindowsUser) & "] FOR LOGIN [" & SqlBracket(WindowsUser) & "]" & vbCrLf
                szsql &= "USE [" & SqlBracket(szDatabaseName) & "]" & vbCrLf
                szsql &= "ALTER ROLE [db_owner] ADD MEMBER [" & SqlBracket(WindowsUser) & "]"
                ExecuteCmd(SQL_Cmd, szsql)
            End If
            ' This batch comes last and runs even when earlier steps failed, because ExecuteCmd
            ' never throws; keeping it last is what takes the database out of the single-user
            ' state set above.
            szsql = String.Empty
            szsql &= "USE master" & vbCrLf
            szsql &= "ALTER DATABASE [" & SqlBracket(szDatabaseName) & "]" & vbCrLf
            szsql &= "SET MULTI_USER" & vbCrLf
            ExecuteCmd(SQL_Cmd, szsql)

            DisposeSQLCommand(SQL_Cmd)
        End If
        CloseSQLConnection(SQL_Con)

    End Sub

    ''' <summary>
    ''' Opens this object's connection and sends the single-user batch over the connection that
    ''' matches m_eDatabase. It returns True only when ExecuteNonQuery completes. On an exception it
    ''' stores the message in m_Error with code -9999999 and returns False. It also returns False
    ''' when OpenConnection fails or m_eDatabase matches no branch.
    ''' </summary>
    Public Function SetSingleUser(ByVal szDatabaseName As String) As Boolean
        Dim bDone As Boolean = False, CE_Cmd As SqlCeCommand, SQL_Cmd As SqlClient.SqlCommand, szSQL As String
        With Me

            Dim ev As Label = Nothing
            If Not .OpenConnection(ev) Then
                Return False
            End If

            szSQL = String.Empty
            szSQL &= "USE master" & vbCrLf
            szSQL &= "ALTER DATABASE [" & SqlBracket(szDatabaseName) & "]" & vbCrLf
            szSQL &= "SET SINGLE_USER" & vbCrLf
            szSQL &= "WITH ROLLBACK IMMEDIATE" & vbCrLf

            Select Case m_eDatabase
                Case eDatabase.eSqlCompact
                    CE_Cmd = New SqlCeCommand(szSQL)
                    Try
                        ' bDone is set before the call and reset in the Catch, so the result is
                        ' simply whether ExecuteNonQuery threw.
                        bDone = True
                        CE_Cmd.Connection = m_ObjCompactConnection
                        CE_Cmd.ExecuteNonQuery()
                        bDone = True
                    Catch ex As Exception
                        m_Error.ErrorCode = -9999999
                        m_Error.Description = ex.Message
                        bDone = False
                    End Try
                    CE_Cmd.Dispose()
                    CE_Cmd = Nothing
                Case eDatabase.eLocalDB
                    SQL_Cmd = New SqlClient.SqlCommand(szSQL)
                    Try
                        bDone = True
                        SQL_Cmd.Connection = m_ObjFullConnection
                        SQL_Cmd.ExecuteNonQuery()
                        bDone = True
                    Catch ex As Exception
                        m_Error.ErrorCode = -9999999
                        m_Error.Description = ex.Message
                        bDone = False
                    End Try
                    SQL_Cmd.Dispose()
                    SQL_Cmd = Nothing
                Case eDatabase.eSQLServerFull
                    SQL_Cmd = New SqlClient.SqlCommand(szSQL)
                    Try
                        bDone = True
                        SQL_Cmd.Connection = m_ObjFullConnection
                        SQL_Cmd.ExecuteNonQuery()
                        bDone = True
                    Catch ex As Exception
                        m_Error.ErrorCode = -9999999
                        m_Error.Description = ex.Message
                        bDone = False
                    End Try
                    SQL_Cmd.Dispose()
                    SQL_Cmd = Nothing

            End Select
            Return bDone
        End With
    End Function

    ''' <summary>
    ''' Runs one batch on objCmd after clearing m_Error.Description. Every exception type is logged
    ''' with TableName and swallowed, so callers such as CreateUser go on to their next step
    ''' whatever the result.
    ''' </summary>
    Private Sub ExecuteCmd(ByRef objCmd As SqlCommand, ByVal szSQL As String)
        objCmd.CommandText = szSQL
        Try
            m_Error.Description = String.Empty
            objCmd.ExecuteNonQuery()
        Catch x As InvalidOperationException
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & x.Message & " Table = " & TableName)
        Catch x As SqlException
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & x.Message & " Table = " & TableName)
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
        End Try
    End Sub

    ''' <summary>
    ''' The base version does nothing; a class that overrides it supplies how objView is filled.
    ''' </summary>
    Public Overridable Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, _
                                    ByVal lProgNo As cProgramItems.enumProgramOptions, _
                                    ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

    End Sub
    ''' <summary>
    ''' Copies every item of ProgramInfo into a new ArrayList, and returns an empty list when
    ''' ProgramInfo is Nothing; For Each casts each item to cProgInfo.
    ''' </summary>
    Public Function GetPrograms() As ArrayList
        Dim objInfo As cProgInfo, objCollection As cCollection
        objCollection = ProgramInfo
        Dim arrResult As New ArrayList
        If Not objCollection Is Nothing Then
            For Each objInfo In objCollection.Items
                arrResult.Add(objInfo)
            Next
        End If

        Return arrResult
    End Function
    ''' <summary>
    ''' Returns the first non-linked entry whose ProgramNo equals eProgNo, or Nothing. An eProgNo of
    ''' 0 or less never matches.
    ''' </summary>
    Public Function HasProgram(ByVal eProgNo As cProgramItems.enumProgramOptions) As cProgInfo
        Dim objInfo As cProgInfo, objCollection As cCollection

        objCollection = ProgramInfo

        If objCollection Is Nothing Then
            Return Nothing
        Else
            For Each objInfo In objCollection.Items
                If objInfo.LinkedItem = False Then
                    If eProgNo > 0 AndAlso objInfo.ProgramNo = eProgNo Then
                        Return objInfo
                    End If
                End If
            Next
            Return Nothing 'if not have been found
        End If

    End Function
    ''' <summary>
    ''' Same search as HasProgram, but linked entries also count, so a linked entry that appears
    ''' earlier in the collection is returned in place of a later non-linked one.
    ''' </summary>
    Public Function HasProgramIncLinked(ByVal eProgNo As cProgramItems.enumProgramOptions) As cProgInfo
        Dim objInfo As cProgInfo, objCollection As cCollection

        objCollection = ProgramInfo

        If objCollection Is Nothing Then
            Return Nothing
        Else
            For Each objInfo In objCollection.Items
                If eProgNo > 0 AndAlso objInfo.ProgramNo = eProgNo Then
                    Return objInfo
                End If
            Next
            Return Nothing 'if not have been found
        End If

    End Function

    ''' <summary>
    ''' Adds one list-view row, keyed by ProgramNo, for each non-linked program that passes three
    ''' filters. A send list keeps only entries where CanSend is true; a non-send list keeps only
    ''' entries with a SetupForm; and when lProgToAdd &gt; 0, only that program number is kept. For
    ''' example, bSendList False with lProgToAdd 12 adds program 12 only if it has a SetupForm.
    ''' </summary>
    Public Sub AddProgItem(ByRef arrSortedList As SortedList, ByVal bSendList As Boolean, ByVal lProgToAdd As Long)
        Dim objInfo As cProgInfo, objCollection As cCollection

        objCollection = ProgramInfo

        If Not objCollection Is Nothing Then
            For Each objInfo In objCollection.Items
                If objInfo.LinkedItem = False Then
                    Dim bAdd As Boolean = True
                    If bSendList Then
                        bAdd = objInfo.CanSend
                    End If
                    If lProgToAdd > 0 AndAlso objInfo.ProgramNo <> lProgToAdd Then
                        bAdd = False
                    End If
                    If bSendList = False And objInfo.SetupForm = String.Empty Then
                        bAdd = False
                    End If
                    If bAdd Then
                        Dim objItem As New CustomControl.RoundedListview.RoundedListViewItem

                        objItem.ItemText(1, 1) = objInfo.ProgramNo
                        objItem.ItemText(2, 1) = objInfo.Description

                        objItem.ItemData = objInfo   'will hold all the details required for this program selection
                        ' SortedList.Add throws ArgumentException when the key is already present,
                        ' for example two non-linked entries with the same ProgramNo, or a key
                        ' added to arrSortedList by an earlier call.
                        arrSortedList.Add(objInfo.ProgramNo, objItem)
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same filters as AddProgItem, except that a send list checks CanSendToRenvaDex instead of
    ''' CanSend.
    ''' </summary>
    Public Sub RenvaDexAddProgItem(ByRef arrSortedList As SortedList, ByVal bSendList As Boolean, ByVal lProgToAdd As Long)
        Dim objInfo As cProgInfo, objCollection As cCollection

        objCollection = ProgramInfo

        If Not objCollection Is Nothing Then
            For Each objInfo In objCollection.Items
                If objInfo.LinkedItem = False Then
                    Dim bAdd As Boolean = True
                    If bSendList Then
                        bAdd = objInfo.CanSendToRenvaDex
                    End If
                    If lProgToAdd > 0 AndAlso objInfo.ProgramNo <> lProgToAdd Then
                        bAdd = False
                    End If
                    If bSendList = False And objInfo.SetupForm = String.Empty Then
                        bAdd = False
                    End If
                    If bAdd Then
                        Dim objItem As New CustomControl.RoundedListview.RoundedListViewItem

                        objItem.ItemText(1, 1) = objInfo.ProgramNo
                        objItem.ItemText(2, 1) = objInfo.Description

                        ' The row carries the whole cProgInfo, so a selection can be traced back
                        ' to its program entry.
                        objItem.ItemData = objInfo   'will hold all the details required for this program selection
                        arrSortedList.Add(objInfo.ProgramNo, objItem)
                    End If
                End If
            Next
        End If
    End Sub

    Public Sub ResetFirstTime()
        m_bFirstTime = True
    End Sub


    Private Function SQLCEFilesExist(ByVal szErr As String) As Boolean
        Dim arrFiles As ArrayList, szFile As String

        SQLCEFilesExist = True
        szErr = String.Empty

        arrFiles = New ArrayList

        For Each szFile In arrFiles
            If Not cUtilities.FileExists(m_szAppPath & szFile) Then
                szErr = "File Not Found: " & szFile
                Return False
            End If
        Next

    End Function

    ''' <summary>
    ''' Makes sure the connection field for the current m_eDatabase exists, creating an empty one if
    ''' needed. It makes up to 5 attempts, 300 ms apart, and stops early with "No Database File"
    ''' when DatabaseFileExists(DatabaseName) is false. It returns True with szErr cleared whenever
    ''' the field is set, so a field that already exists passes on the first check. A database type
    ''' with no branch returns False and leaves szErr empty.
    ''' </summary>
    Private Function InitSqlConnectionMember(ByRef szErr As String) As Boolean
        Dim i As Integer, iMaxTry As Integer 'This should be higher if we are sharing from a cloud type device
        iMaxTry = 5
        szErr = String.Empty
        Select Case m_eDatabase
            Case eDatabase.eSqlCompact

                ' Connection creation for the compact engine runs only when SQLCEFilesExist
                ' returns True.
                If SQLCEFilesExist(szErr) Then
                    For i = 1 To iMaxTry
                        If m_ObjCompactConnection Is Nothing Then
                            Try
                                m_ObjCompactConnection = New SqlCeConnection
                            Catch ex As Exception
                                szErr = ex.Message
                            End Try
                        End If
                        If Not m_ObjCompactConnection Is Nothing Then
                            Exit For
                        Else
                            Threading.Thread.Sleep(300)
                            If Not DatabaseFileExists(DatabaseName) Then
                                szErr = "No Database File"
                                Exit For
                            End If
                        End If
                    Next
                End If

                If Not m_ObjCompactConnection Is Nothing Then
                    szErr = String.Empty
                    Return True
                Else
                    ' A more specific message set during the attempts is kept; the generic text is
                    ' used only when none was recorded.
                    If szErr.Length = 0 Then
                        szErr = "Cannot Create Connection Member"
                    End If
                    Return False
                End If
            Case eDatabase.eLocalDB

                For i = 1 To iMaxTry
                    If m_ObjFullConnection Is Nothing Then
                        Try
                            m_ObjFullConnection = New SqlConnection
                        Catch ex As Exception
                            ' Only the exception from the final attempt is kept in szErr.
                            If i = iMaxTry Then szErr = ex.Message
                        End Try
                    End If
                    If Not m_ObjFullConnection Is Nothing Then
                        Exit For
                    Else
                        Threading.Thread.Sleep(300)
                        If Not DatabaseFileExists(DatabaseName) Then
                            szErr = "No Database File"
                            Exit For
                        End If
                    End If
                Next

                If Not m_ObjFullConnection Is Nothing Then
                    szErr = String.Empty
                    Return True
                Else
                    If szErr.Length = 0 Then
                        szErr = "Cannot Create Connection Member"
                    End If
                    Return False
                End If

            Case eDatabase.eSQLServerFull
                For i = 1 To iMaxTry
                    If m_ObjFullConnection Is Nothing Then
                        Try
                            m_ObjFullConnection = New SqlConnection
                        Catch ex As Exception
                            If i = iMaxTry Then szErr = ex.Message
                        End Try
                    End If
                    If Not m_ObjFullConnection Is Nothing Then
                        Exit For
                    Else
                        Threading.Thread.Sleep(300)
                        If Not DatabaseFileExists(DatabaseName) Then
                            szErr = "No Database File"
                            Exit For
                        End If
                    End If
                Next

                If Not m_ObjFullConnection Is Nothing Then
                    szErr = String.Empty
                    Return True
                Else
                    If szErr.Length = 0 Then
                        szErr = "Cannot Create Connection Member"
                    End If
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Ensures m_ODBC_Connection exists, making up to 10 attempts 300 ms apart and discarding any
    ''' exceptions. It returns True as soon as the field is set, including when it already existed
    ''' before the call.
    ''' </summary>
    Private Function InitODBCConnectionMember() As Boolean
        Dim bOK As Boolean = False
        For i = 1 To 10

            If m_ODBC_Connection Is Nothing Then
                Try
                    m_ODBC_Connection = New Odbc.OdbcConnection
                Catch ex As Exception

                End Try
            End If
            If Not m_ODBC_Connection Is Nothing Then
                bOK = True
                Exit For
            Else
                Threading.Thread.Sleep(300)
            End If
        Next
        Return bOK
    End Function

End Class
