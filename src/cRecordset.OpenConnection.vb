' Opens the recordset's database connection, choosing from m_eDatabase among a SQL Server Compact
' connection, a SqlClient connection shared by LocalDB and full SQL Server, and an ODBC connection
' for Access. OpenConnection is the public entry point. It clears m_Error, runs the provider's
' init routine, calls a private retry loop, and then judges success by the connection's State
' rather than by the loop's return value. The retry loops share m_bFirstTime: while it is True
' they make 16 attempts, and the first successful open clears it so that later calls use the
' smaller count. Progress goes to an optional label through UpdateControlText, and errors go to
' cLog.
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Data.Odbc
Imports System.Threading

Partial Public Class cRecordset
#Region "Class Members"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Retries opening the provider's connection, sleeping one second after each failed attempt. It
    ''' returns True when the connection ends up Open, or when it was not Closed to begin with.
    ''' szErr carries back the message from the last attempt. A Nothing connection object, or an
    ''' unhandled m_eDatabase value, returns False without any attempt.
    ''' </summary>
    Private Function OpenConnectionMember(ByVal objLabel As System.Windows.Forms.Label, ByRef szErr As String, ByVal iMaxTry As Integer) As Boolean
        Dim iTry As Integer
        Dim bOK As Boolean = False

        ' A count of zero or less becomes 2. On the first call, any count is replaced by 16. For
        ' example, OpenConnection's 5 only takes effect after some call has succeeded.
        If iMaxTry < 1 Then iMaxTry = 2
        If szErr Is Nothing Then szErr = String.Empty
        If m_bFirstTime Then iMaxTry = 16

        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                If Not m_ObjCompactConnection Is Nothing Then
                    ' Only a Closed connection is reopened. Any other state, Broken included,
                    ' reaches the Else branch below and is reported as success without an attempt.
                    If m_ObjCompactConnection.State = ConnectionState.Closed Then
                        Try
                            ' The class's default property, called with True, supplies the
                            ' connection string. Any exception from the assignment is swallowed,
                            ' so a bad string only shows up later as the Open error.
                            m_ObjCompactConnection.ConnectionString = Me(True)
                        Catch ex As Exception
                        End Try
                        For iTry = 1 To iMaxTry
                            ' szErr is cleared on each pass so that the checks after the Try see
                            ' only this attempt's error.
                            szErr = String.Empty
                            Try
                                If m_ObjCompactConnection.State <> ConnectionState.Open Then
                                    m_ObjCompactConnection.Open()
                                End If
                            Catch ex As Exception
                                szErr = ex.Message
                                ' On the first attempt only, this message triggers a SqlCeEngine
                                ' repair that deletes corrupted rows. The same text is still in
                                ' szErr at the check below, which exits the loop. The repair
                                ' therefore runs once and no reopen follows within this call:
                                ' iTry=1, Open fails, repair, exit.
                                If szErr.ToLower.IndexOf("run the repair utility") > -1 AndAlso iTry = 1 Then
                                    UpdateControlText(objLabel, "Database Corrupt - Attempting Repair")
                                    Dim bEngineErr As Boolean
                                    Dim objEngine As SqlCeEngine = NewCEEngine(objLabel, bEngineErr)
                                    If Not objEngine Is Nothing Then
                                        Try
                                            objEngine.Repair(Nothing, RepairOption.DeleteCorruptedRows)
                                        Catch exRepair As Exception
                                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & exRepair.Message & " Table = " & TableName)
                                        End Try
                                        ' The engine is disposed even when Repair threw, because
                                        ' the repair exception is caught and only logged.
                                        objEngine.Dispose()
                                        objEngine = Nothing
                                    End If
                                End If
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "EPOS Database Connection Error " & szErr & " - Retry " & iTry & " Of " & iMaxTry)
                            End Try
                            ' When an attempt failed and DatabaseFileExists reports the file
                            ' missing, retrying cannot help, so the loop ends with bOK still
                            ' False.
                            If szErr.Length > 0 AndAlso Not DatabaseFileExists(DatabaseName) Then Exit For
                            If szErr.ToLower.IndexOf("run the repair utility") > -1 Then
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Open Conn Repair Error: " & szErr)
                                Exit For
                            End If
                            ' Unlike the "repair utility" case, this message triggers a repair on
                            ' every failing attempt and does not end the loop. The next pass then
                            ' tries Open again against the repaired file.
                            If szErr.ToLower.IndexOf("run compact / repair") > -1 Then
                                UpdateControlText(objLabel, "Database Corrupt - Attempting Repair")
                                Dim bCompactEngineErr As Boolean
                                Dim objCompactEngine As SqlCeEngine = NewCEEngine(objLabel, bCompactEngineErr)
                                If Not objCompactEngine Is Nothing Then
                                    Try
                                        objCompactEngine.Repair(Nothing, RepairOption.DeleteCorruptedRows)
                                    Catch exRepair As Exception
                                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & exRepair.Message & " Table = " & TableName)
                                    End Try
                                    objCompactEngine.Dispose()
                                    objCompactEngine = Nothing
                                End If
                            End If
                            ' Success is read from State rather than from szErr. A connection that
                            ' opens without an exception ends the loop with bOK True.
                            If m_ObjCompactConnection.State <> ConnectionState.Open Then
                                UpdateControlText(objLabel, "EPOS Database Connection Error - Retry " & iTry & " Of " & iMaxTry)
                                Thread.Sleep(1000)
                            Else
                                UpdateControlText(objLabel, "EPOS Database Connection OK")
                                bOK = True
                                Exit For
                            End If
                        Next
                    Else
                        bOK = True
                    End If
                End If

            ' LocalDB and full SQL Server share m_ObjFullConnection. This branch differs from the
            ' next one only in logging the missing-file exit and the final error.
            Case eDatabase.eLocalDB
                If Not m_ObjFullConnection Is Nothing Then
                    If m_ObjFullConnection.State = ConnectionState.Closed Then
                        Try
                            m_ObjFullConnection.ConnectionString = Me(True)
                        Catch ex As Exception
                        End Try
                        For iTry = 1 To iMaxTry
                            szErr = String.Empty
                            ' The delay is fixed at 1000 ms per failed attempt. A first call that
                            ' fails every time therefore waits about 16 × 1000 ms before
                            ' returning.
                            Dim iSleep As Integer = 1000
                            Try
                                If m_ObjFullConnection.State <> ConnectionState.Open Then
                                    m_ObjFullConnection.Open()
                                End If
                            Catch ex As Exception
                                szErr = ex.Message
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "EPOS Database Connection Error " & szErr & " - Retry " & iTry & " Of " & iMaxTry)
                            End Try
                            If szErr.Length > 0 AndAlso Not DatabaseFileExists(DatabaseName) Then
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "OpenConnectionMember DatabaseFileExists = FALSE So Exit Sub")
                                Exit For
                            End If
                            ' This branch does no repair. The "repair utility" message just stops
                            ' further attempts.
                            If szErr.ToLower.IndexOf("run the repair utility") > -1 Then
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Open Conn Repair Error: " & szErr)
                                Exit For
                            End If
                            If m_ObjFullConnection.State <> ConnectionState.Open Then
                                UpdateControlText(objLabel, "Database Connection Error: " & szErr & " " & iTry & " Of " & iMaxTry)
                                Thread.Sleep(iSleep)
                            Else
                                UpdateControlText(objLabel, "EPOS Database Connection OK")
                                bOK = True
                                Exit For
                            End If
                        Next
                        ' Logs the last attempt's error once after the loop, only when the
                        ' connection is still not Open.
                        If m_ObjFullConnection.State <> ConnectionState.Open AndAlso szErr.Length > 0 Then
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "OpenConnectionMember Error: " & szErr)
                        End If
                    Else
                        bOK = True
                    End If
                End If

            ' Same loop as LocalDB, but the missing-file exit and the final failure are not logged
            ' here.
            Case eDatabase.eSQLServerFull
                If Not m_ObjFullConnection Is Nothing Then
                    If m_ObjFullConnection.State = ConnectionState.Closed Then
                        Try
                            m_ObjFullConnection.ConnectionString = Me(True)
                        Catch ex As Exception
                        End Try
                        For iTry = 1 To iMaxTry
                            szErr = String.Empty
                            Dim iSleep As Integer = 1000
                            Try
                                If m_ObjFullConnection.State <> ConnectionState.Open Then
                                    m_ObjFullConnection.Open()
                                End If
                            Catch ex As Exception
                                szErr = ex.Message
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "EPOS Database Connection Error " & szErr & " - Retry " & iTry & " Of " & iMaxTry)
                            End Try
                            If szErr.Length > 0 AndAlso Not DatabaseFileExists(DatabaseName) Then Exit For
                            If szErr.ToLower.IndexOf("run the repair utility") > -1 Then
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Open Conn Repair Error: " & szErr)
                                Exit For
                            End If
                            If m_ObjFullConnection.State <> ConnectionState.Open Then
                                UpdateControlText(objLabel, "Database Connection Error: " & szErr & " " & iTry & " Of " & iMaxTry)
                                Thread.Sleep(iSleep)
                            Else
                                UpdateControlText(objLabel, "EPOS Database Connection OK")
                                bOK = True
                                Exit For
                            End If
                        Next
                    Else
                        bOK = True
                    End If
                End If
        End Select

        ' m_bFirstTime is cleared only on success, so every call keeps getting 16 attempts until
        ' one succeeds.
        If bOK Then
            m_bFirstTime = False
        Else
            ' Sleep(0) only yields the rest of the current time slice before the failure is
            ' logged.
            Thread.Sleep(0)
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Out OpenConnectionMember OK = " & bOK)
        End If
        Return bOK
    End Function 'OpenConnectionMember

    ''' <summary>
    ''' ODBC counterpart of OpenConnectionMember with no repair handling and no caller-chosen count.
    ''' It makes 2 attempts normally and 16 on the first call. It logs each failed attempt but not
    ''' the overall failure.
    ''' </summary>
    Private Function OpenODBCConnectionMember(ByVal objLabel As System.Windows.Forms.Label, ByRef szErr As String) As Boolean
        Dim bOK As Boolean = False
        Dim iMaxTry As Integer = 2
        Dim iTry As Integer

        If szErr Is Nothing Then szErr = String.Empty
        If m_bFirstTime Then iMaxTry = 16

        If Not m_ODBC_Connection Is Nothing Then
            ' As in the SQL loop, any state other than Closed is taken as success without an
            ' attempt.
            If m_ODBC_Connection.State = ConnectionState.Closed Then
                Try
                    m_ODBC_Connection.ConnectionString = Me(True)
                Catch ex As Exception
                End Try
                For iTry = 1 To iMaxTry
                    szErr = String.Empty
                    Try
                        If m_ODBC_Connection.State <> ConnectionState.Open Then
                            m_ODBC_Connection.Open()
                        End If
                    Catch ex As Exception
                        szErr = ex.Message
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "EPOS Database Connection Error " & szErr & " - Retry " & iTry & " Of " & iMaxTry)
                    End Try
                    If szErr.Length > 0 AndAlso Not DatabaseFileExists(DatabaseName) Then Exit For
                    If szErr.ToLower.IndexOf("run the repair utility") > -1 Then
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Open Conn Repair Error: " & szErr)
                        Exit For
                    End If
                    If m_ODBC_Connection.State <> ConnectionState.Open Then
                        UpdateControlText(objLabel, "EPOS Database Connection Error - Retry " & iTry & " Of " & iMaxTry)
                        Thread.Sleep(1000)
                    Else
                        UpdateControlText(objLabel, "EPOS Database Connection OK")
                        bOK = True
                        Exit For
                    End If
                Next
            Else
                bOK = True
            End If
        End If

        ' Clears the shared first-time flag, so a success here also shortens later SQL retries.
        If bOK Then m_bFirstTime = False
        Return bOK
    End Function 'OpenODBCConnectionMember

    ''' <summary>
    ''' Public entry point that returns True only when the provider's connection is Open afterwards.
    ''' On failure, m_Error.Description holds the reason. ErrorCode is reset to 0 on entry and is
    ''' not changed again in this method, so it stays 0 on failure too. The label parameter is
    ''' optional and may be Nothing.
    ''' </summary>
    Public Overridable Function OpenConnection(Optional ByRef objLabel As System.Windows.Forms.Label = Nothing) As Boolean
        Dim sMsg As String = String.Empty

        '040510 - (ErrorCode 0 is the successful result) 
        m_Error.Description = String.Empty
        m_Error.ErrorCode = 0
        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                ' m_Error.Description is passed to InitSqlConnectionMember. If that returns False,
                ' OpenConnection stops at once without trying to open.
                If InitSqlConnectionMember(m_Error.Description) = False Then Return False
                ' Compact asks for 3 attempts, while LocalDB and SQL Server ask for 5. All of
                ' these become 16 until the first success. The loop's Boolean result is ignored
                ' because State is checked directly below.
                OpenConnectionMember(objLabel, sMsg, 3)
                If Not m_ObjCompactConnection Is Nothing Then
                    If m_ObjCompactConnection.State <> ConnectionState.Open Then
                        ' The failure reason is the last attempt's message. It is empty when the
                        ' loop exited on a missing file without an error, or when the connection
                        ' was in a non-Closed state other than Open.
                        m_Error.Description = sMsg
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Out EPOS DB CONN Error: " & sMsg & " State: " & m_ObjCompactConnection.State.ToString)
                        Return False
                    End If
                    ' Repeats the flag clearing here because success is decided by State rather
                    ' than by the loop's result.
                    m_bFirstTime = False
                    m_Error.Description = String.Empty
                    m_Error.ErrorCode = 0
                    Return True
                Else
                    ' A Nothing connection after a successful init is reported with a fixed
                    ' message rather than sMsg.
                    m_Error.Description = "Cannot Create Connection Member"
                    Return False
                End If
            Case eDatabase.eLocalDB
                If InitSqlConnectionMember(m_Error.Description) = False Then Return False
                ' Shares m_ObjFullConnection with the SQL Server case, so the two providers open
                ' the same connection object.
                OpenConnectionMember(objLabel, sMsg, 5)
                If Not m_ObjFullConnection Is Nothing Then
                    If m_ObjFullConnection.State <> ConnectionState.Open Then
                        m_Error.Description = sMsg
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Out EPOS DB CONN Error: " & sMsg & " State: " & m_ObjFullConnection.State.ToString)
                        Return False
                    End If
                    m_bFirstTime = False
                    m_Error.Description = String.Empty
                    m_Error.ErrorCode = 0
                    Return True
                Else
                    m_Error.Description = "Cannot Create Connection Member"
                    Return False
                End If

            Case eDatabase.eSQLServerFull
                If InitSqlConnectionMember(m_Error.Description) = False Then Return False
                ' Same flow as LocalDB, including the 5-attempt request that becomes 16 until the
                ' first success.
                OpenConnectionMember(objLabel, sMsg, 5)
                If Not m_ObjFullConnection Is Nothing Then
                    If m_ObjFullConnection.State <> ConnectionState.Open Then
                        m_Error.Description = sMsg
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Out EPOS DB CONN Error: " & sMsg & " State: " & m_ObjFullConnection.State.ToString)
                        Return False
                    End If
                    m_bFirstTime = False
                    m_Error.Description = String.Empty
                    m_Error.ErrorCode = 0
                    Return True
                Else
                    m_Error.Description = "Cannot Create Connection Member"
                    Return False
                End If

            Case eDatabase.eAccess
                ' Unlike the SQL cases, an ODBC init failure gets a fixed message here rather than
                ' text from the init call.
                If (InitODBCConnectionMember() = False) Then
                    m_Error.Description = "Cannot Create Connection Member"
                    Return False
                End If
                OpenODBCConnectionMember(objLabel, sMsg)
                If Not m_ODBC_Connection Is Nothing Then
                    ' A failure in this case is not logged and leaves the reason only in
                    ' m_Error.Description.
                    If m_ODBC_Connection.State <> ConnectionState.Open Then
                        m_Error.Description = sMsg
                        Return False
                    Else
                        m_Error.Description = String.Empty
                        Return True
                    End If
                Else
                    m_Error.Description = "Cannot Create Connection Member"
                    Return False
                End If

            ' Text files need no connection, yet this case falls through to the final Return
            ' False.
            Case eDatabase.eTextFile
                Thread.Sleep(0)
        End Select

        ' Reached only for eTextFile and for any m_eDatabase value with no Case above.
        Return False
    End Function 'OpenConnection

    ''' <summary>
    ''' Read-only access to m_ID; nothing in these methods assigns it.
    ''' </summary>
    Public ReadOnly Property ID As Long
        Get
            Return m_ID
        End Get
    End Property
#End Region 'Methods
#Region "Class Members"
#End Region

End Class 'cRecordset
