' Moves through and deletes records for a recordset that can sit on SQL Server Compact, LocalDB,
' full SQL Server or Access, and declares the result holders and enums used around it. MoveNext is
' the cursor. When a live data reader exists it reads from that. Otherwise it steps through the
' cached DataTable m_dt and keeps m_lRecPos, m_drow, m_ID and mEOF in step. Delete relies on the
' m_ID that MoveNext leaves behind and removes exactly that row by ID. The constructor fills the
' application path and loads configuration only when they are not already set, so later instances
' reuse them.
Partial Public Class cRecordset

    Private m_szSelectString As String = String.Empty
    Private mFields As cCollection = New cCollection
    Private m_bOnDemandCache As Boolean = False
    Private m_bIgnoreCache As Boolean = False
    Private m_szTableName As String = String.Empty
    Private m_bDataHasChanged As Boolean = True
    Private m_bISOpen As Boolean = False
    Private m_DSN As String = String.Empty
    Private m_TableName As String = String.Empty
    Private m_szOrderBy As String = String.Empty
    Private m_szRenvaDexTableName As String = String.Empty

    ''' <summary>
    ''' Advances one record and reports whether a row is now current. m_lRecPos is raised before the
    ''' backend is checked, so it also counts up in reader mode. In reader mode the function still
    ''' returns True at the end of data, and only mEOF shows the end. In DataTable mode it returns
    ''' False past the last row. The eTextFile and eNONE types fall through the Select unchanged and
    ''' return True.
    ''' </summary>
    Public Function MoveNext() As Boolean
        m_lRecPos += 1
        Dim bRetVal As Boolean = True
        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                ' A live SqlCe reader takes priority over the DataTable. A read that throws is
                ' logged and treated as end of data rather than passed up.
                If m_ObjCompactDataReader IsNot Nothing Then
                    Try
                        mEOF = Not m_ObjCompactDataReader.Read()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        mEOF = True
                    End Try
                Else
                    ' With neither a reader nor a table there is nothing to step through, so this
                    ' reports EOF immediately.
                    If m_dt Is Nothing Then
                        mEOF = True
                        Return False
                    End If
                    ' Stepping past the end moves the position back so it stays on the last row.
                    ' For example, with 3 rows and m_lRecPos raised to 3, the test 3 > 2 succeeds
                    ' and the position returns to 2. m_ID becomes -1 so Delete refuses to act.
                    If m_lRecPos > m_dt.Rows.Count - 1 Then
                        bRetVal = False
                        m_ID = -1
                        mEOF = True
                        m_lRecPos -= 1
                    Else
                        m_drow = m_dt.Rows(m_lRecPos)
                        ' m_ID is only trusted when the first field is named ID, compared
                        ' case-insensitively. Otherwise -99 marks the row as having no usable key,
                        ' which Delete also rejects because it needs m_ID > 0.
                        If CType(m_CollFields.Item(0), cActualFieldInfo).FieldName.ToUpper = "ID" Then
                            m_ID = m_drow(0)
                        Else
                            m_ID = -99
                        End If
                        mEOF = False
                    End If
                End If
            ' LocalDB follows the same reader-or-table logic as the compact branch, using the
            ' SqlClient reader.
            Case eDatabase.eLocalDB
                If m_ObjFullDataReader IsNot Nothing Then
                    Try
                        mEOF = Not m_ObjFullDataReader.Read()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        mEOF = True
                    End Try
                Else
                    If m_dt Is Nothing Then
                        mEOF = True
                        Return False
                    End If
                    If m_lRecPos > m_dt.Rows.Count - 1 Then
                        bRetVal = False
                        m_ID = -1
                        mEOF = True
                        m_lRecPos -= 1
                    Else
                        m_drow = m_dt.Rows(m_lRecPos)
                        If CType(m_CollFields.Item(0), cActualFieldInfo).FieldName.ToUpper = "ID" Then
                            m_ID = m_drow(0)
                        Else
                            m_ID = -99
                        End If
                        mEOF = False
                    End If
                End If
            ' Full SQL Server shares the SqlClient reader with LocalDB and follows identical
            ' logic.
            Case eDatabase.eSQLServerFull
                If m_ObjFullDataReader IsNot Nothing Then
                    Try
                        mEOF = Not m_ObjFullDataReader.Read()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        mEOF = True
                    End Try
                Else
                    If m_dt Is Nothing Then
                        mEOF = True
                        Return False
                    End If
                    If m_lRecPos > m_dt.Rows.Count - 1 Then
                        bRetVal = False
                        m_ID = -1
                        mEOF = True
                        m_lRecPos -= 1
                    Else
                        m_drow = m_dt.Rows(m_lRecPos)
                        If CType(m_CollFields.Item(0), cActualFieldInfo).FieldName.ToUpper = "ID" Then
                            m_ID = m_drow(0)
                        Else
                            m_ID = -99
                        End If
                        mEOF = False
                    End If
                End If
            ' Access reads through the ODBC data reader, and otherwise falls back to the same
            ' DataTable stepping.
            Case eDatabase.eAccess
                If m_ODBC_Dr IsNot Nothing Then
                    Try
                        mEOF = Not m_ODBC_Dr.Read()
                    Catch ex As Exception
                        cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                        mEOF = True
                    End Try
                Else
                    If m_dt Is Nothing Then
                        mEOF = True
                        Return False
                    End If
                    If m_lRecPos > m_dt.Rows.Count - 1 Then
                        bRetVal = False
                        m_ID = -1
                        mEOF = True
                        m_lRecPos -= 1
                    Else
                        m_drow = m_dt.Rows(m_lRecPos)
                        If CType(m_CollFields.Item(0), cActualFieldInfo).FieldName.ToUpper = "ID" Then
                            m_ID = m_drow(0)
                        Else
                            m_ID = -99
                        End If
                        mEOF = False
                    End If
                End If
        End Select
        Return bRetVal
    End Function

    ''' <summary>
    ''' Returns the stored compact connection as it is, without opening one.
    ''' </summary>
    Public ReadOnly Property CompactConnection() As System.Data.SqlServerCe.SqlCeConnection
        Get
            Return m_ObjCompactConnection
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored SqlClient connection as it is, without opening one.
    ''' </summary>
    Public ReadOnly Property FullConnection() As System.Data.SqlClient.SqlConnection
        Get
            Return m_ObjFullConnection
        End Get
    End Property

    ''' <summary>
    ''' Deletes the current row by its ID and, on success, removes it from the cache. It returns
    ''' False when the connection cannot be opened, when m_ID is not positive (-1 after EOF, -99
    ''' with no ID column), or when the command fails. The connection is opened before m_ID is
    ''' checked.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim bRetVal As Boolean = True
        If Not OpenConnection(Nothing) Then
            Return False
        End If
        If m_ID > 0 Then
            ' The statement targets m_szTableName and the numeric m_ID. For example, an ID of 42
            ' gives "DELETE FROM <table> WHERE ID = 42".
            Dim szSQL As New String(CType("DELETE FROM " & m_szTableName & " WHERE ID = " & m_ID, Char()))
            Select Case m_eDatabase
                Case eDatabase.eSqlCompact
                    Dim objCECmd As System.Data.SqlServerCe.SqlCeCommand = m_ObjCompactConnection.CreateCommand()
                    objCECmd.CommandText = szSQL
                    If objCECmd IsNot Nothing Then
                        Try
                            objCECmd.ExecuteNonQuery()
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            bRetVal = False
                        End Try
                        ' The command is disposed whether or not ExecuteNonQuery threw, because
                        ' the exception is caught above.
                        DisposeCESQLCommand(objCECmd)
                    Else
                        bRetVal = False
                    End If
                Case eDatabase.eLocalDB
                    Dim objCmd As System.Data.SqlClient.SqlCommand = Nothing
                    ' A failure while constructing the command is swallowed and turned into a
                    ' False result instead of an exception.
                    Try
                        objCmd = New System.Data.SqlClient.SqlCommand(szSQL, m_ObjFullConnection)
                    Catch ex As Exception
                        objCmd = Nothing
                    End Try
                    If objCmd IsNot Nothing Then
                        Try
                            objCmd.ExecuteNonQuery()
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            bRetVal = False
                        End Try
                        DisposeSQLCommand(objCmd)
                    Else
                        bRetVal = False
                    End If
                Case eDatabase.eSQLServerFull
                    Dim objCmd As System.Data.SqlClient.SqlCommand = Nothing
                    Try
                        objCmd = New System.Data.SqlClient.SqlCommand(szSQL, m_ObjFullConnection)
                    Catch ex As Exception
                        objCmd = Nothing
                    End Try
                    If objCmd IsNot Nothing Then
                        Try
                            objCmd.ExecuteNonQuery()
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                            bRetVal = False
                        End Try
                        DisposeSQLCommand(objCmd)
                    Else
                        bRetVal = False
                    End If
                Case eDatabase.eAccess
                    ' Access goes through the shared Execute helper rather than building a command
                    ' here.
                    bRetVal = Execute(szSQL, True)
            End Select
        Else
            bRetVal = False
        End If
        ' The cache is only touched after a successful delete, so a failed delete leaves the
        ' cached row in place.
        If bRetVal Then
            DeleteCacheRec()
        End If
        Return bRetVal
    End Function

    ''' <summary>
    ''' The application path and configuration are initialised at most once, guarded by the empty
    ''' path and the m_bConfigLoaded flag.
    ''' </summary>
    Public Sub New()
        If m_szAppPath = String.Empty Then
            m_szAppPath = cUtilities.CurrentDirectory()
        End If
        If Not m_bConfigLoaded Then
            LoadConfig()
            m_bConfigLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Holds the outcome of a database-creation attempt, separating user errors from other errors
    ''' and recording whether the file already existed.
    ''' </summary>
    Public Class cCreateDatabaseResult
        Public m_bError As Boolean
        Public m_bUserError As Boolean
        Public m_szError As String
        Public m_bDatabaseCreated As Boolean
        Public m_bDataBaseFileExists As Boolean
    End Class

    ''' <summary>
    ''' Holds the success flag and error text of a connection attempt.
    ''' </summary>
    Public Class cConnectionResult
        Public m_bOK As Boolean
        Public m_szError As String
    End Class

    ''' <summary>
    ''' Pairs a database file name with the backend type it belongs to.
    ''' </summary>
    Public Class cDatabaseFile
        Public m_szFileName As String
        Public m_eType As cRecordset.eDatabase
    End Class

    ''' <summary>
    ''' Describes one program entry for this table, including the filter used when sending to or
    ''' fetching from RenvaDex.
    ''' </summary>
    Public Class cProgInfo
        Public ProgramNo As cProgramItems.enumProgramOptions
        Public Description As String
        Public CanAddTo As Boolean
        Public MaxEntrys As Long
        Public SetupForm As String
        Public FullScreenSetup As Boolean
        Public HasOffsets As Boolean
        Public CanSend As Boolean
        Public LinkedItem As Boolean
        Public szWhereClause As String
        Public CanEdit As Boolean
        Public CanSendToRenvaDex As Boolean
        Public IsImageProgram As Boolean
        Public CanDelete As Boolean
        Public RenvaDexWhereClause As String
    End Class

    ''' <summary>
    ''' Its string fields start as String.Empty rather than Nothing, so callers can read them before
    ''' they are assigned.
    ''' </summary>
    Public Class cRenvaDexSendFileResult
        Public m_szFileName As String = String.Empty
        Public m_bIsContinue As Boolean
        Public m_szOffsetField As String = String.Empty
    End Class

    ''' <summary>
    ''' Describes one index as a key number, its list of field names and a uniqueness flag.
    ''' </summary>
    Private Class cIndexRec
        Public m_lKey As Long
        Public m_arrFields As System.Array
        Public m_bUnique As Boolean
    End Class


    Public Structure ERROR_STRUCT
        Public ErrorCode As Long
        Public Description As String
    End Structure

    Public Structure ReadDump_Result
        Public arrClasses As System.Collections.ArrayList
        Public lErrors As Long
        Public szLastErr As String
    End Structure

    ''' <summary>
    ''' Reports how a table-creation request ended. The last value covers classes that have no table
    ''' to create.
    ''' </summary>
    Public Enum eCreateTableResult As Integer
        eTableAlreadyExists = 0
        eTableCreated = 1
        eErrorCreatingTable = 2
        eClassDoesNotSupportTables = 3
    End Enum

    ''' <summary>
    ''' Selects the backend. MoveNext and Delete handle only eSQLServerFull, eAccess, eSqlCompact
    ''' and eLocalDB.
    ''' </summary>
    Public Enum eDatabase As Integer
        eNONE = 0
        eSQLServerFull = 1
        eAccess = 2
        eTextFile = 3
        eSqlCompact = 4
        eLocalDB = 5
    End Enum

    ''' <summary>
    ''' Records how a SQL Server login is authenticated, with eUnknown for when the mode has not
    ''' been determined.
    ''' </summary>
    Public Enum eSQLAuthMode As Integer
        eUnknown = 0
        eWindowsAuthentication = 1
        eMixed = 2
    End Enum

End Class
