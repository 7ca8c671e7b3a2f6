' Registers program and field metadata for a recordset, turns dates and times into SQL literals,
' saves the current row buffer, and checks that the configured database can be reached. The shared
' m_eDatabase value picks the branch in most methods: SQL Compact, LocalDB, full SQL Server, or
' Access over ODBC. AddNew or Edit must run before Update. AddNew marks a new row with m_ID = -1
' and Edit begins editing the loaded row; Update then adds the row or ends the edit and pushes the
' DataSet through the matching adapter. VaildSqlConnection works out the database file and
' connection string, retries the open with a pause, and reports progress to a label.
Imports System.Data.Odbc
Imports System.IO

Partial Public Class cRecordset
    'properties need for the database

    Friend Sub AddProg(ByVal eProgramNo As cProgramItems.enumProgramOptions,
                       ByVal szDesc As String, Optional ByVal szSetupForm As String = "",
                       Optional ByVal lMaxEntrys As Long = 0, Optional ByVal bHasOffsets As Boolean = True,
                       Optional ByVal bFullScreen As Boolean = True, Optional ByVal bCanAddTo As Boolean = True,
                       Optional ByVal bCanSend As Boolean = True, Optional ByVal bLinkedItem As Boolean = True,
                       Optional ByVal bCanEdit As Boolean = True, Optional ByVal bCanSendToRenvaDex As Boolean = True,
                       Optional ByVal bIsImageProgram As Boolean = False, Optional ByVal szWhereClause As String = "",
                       Optional ByVal bCanDelete As Boolean = True, Optional ByVal szRenvaDexWhereClause As String = "")
        ' Builds one cProgInfo from the arguments and registers it under its program number, so
        ' each optional argument left out takes the default shown in the signature.
        Dim objProgInfo As cProgInfo = New cProgInfo
        If szWhereClause.Length > 0 Then
            If szRenvaDexWhereClause.Length > 0 Then
            End If
        End If

        objProgInfo.ProgramNo = eProgramNo
        objProgInfo.Description = szDesc
        objProgInfo.SetupForm = szSetupForm
        objProgInfo.MaxEntrys = lMaxEntrys
        objProgInfo.HasOffsets = bHasOffsets
        objProgInfo.FullScreenSetup = bFullScreen
        objProgInfo.CanAddTo = bCanAddTo
        objProgInfo.CanSend = bCanSend
        objProgInfo.LinkedItem = bLinkedItem
        objProgInfo.szWhereClause = szWhereClause
        objProgInfo.CanEdit = bCanEdit
        objProgInfo.CanSendToRenvaDex = bCanSendToRenvaDex
        objProgInfo.IsImageProgram = bIsImageProgram
        objProgInfo.CanDelete = bCanDelete
        objProgInfo.RenvaDexWhereClause = szRenvaDexWhereClause
        ' Only the first registration of a program number is kept; a later call with the same
        ' number returns without changing the stored settings.
        If ProgramInfo.Contains(objProgInfo.ProgramNo) = False Then
            ProgramInfo.AddItem(objProgInfo.ProgramNo, objProgInfo)
        End If

    End Sub
    ''' <summary>
    ''' For terminal config recordsets, replaces the caller's szLine (ByRef) with a value from the
    ''' ECR record when the field name matches, ignoring case. A null record, an empty string, or a
    ''' number of zero or below leaves szLine as passed in. Any other recordset type falls through
    ''' and changes nothing.
    ''' </summary>
    Private Sub CheckFieldReplace(ByVal objRecSet As cRecordset, ByVal objThisEcr As cECRRec, ByVal szField As String, ByRef szLine As String, ByVal szLastFieldVal As String)

        ' Select Case True runs the first Case whose TypeOf test holds, so each recordset type
        ' gets its own field list.
        Select Case True
            Case TypeOf objRecSet Is cTerminalConfig
                Select Case szField.ToUpper
                    Case "ECRNO"
                        If Not objThisEcr Is Nothing Then
                            If objThisEcr.EcrNo > 0 Then
                                ' The numeric ECR number is converted to its string form; a value
                                ' of 0 keeps the existing line text.
                                szLine = objThisEcr.EcrNo
                            End If
                        End If
                    Case "VLANNO"
                        If Not objThisEcr Is Nothing Then
                            If objThisEcr.VLan > 0 Then szLine = objThisEcr.VLan
                        End If

                    Case "ISMASTER"
                        ' Written whenever a record is present, so a Boolean always replaces the
                        ' line as its string form "True" or "False".
                        If Not objThisEcr Is Nothing Then szLine = objThisEcr.IsMaster
                    Case "ECRDESCRIPTION"
                        If Not objThisEcr Is Nothing Then
                            If objThisEcr.Description.Length > 0 Then szLine = objThisEcr.Description
                        End If
                    Case "BUSINESSDAY"
                        If Not objThisEcr Is Nothing Then
                            ' Month, day and year are joined with hyphens and no zero padding, so
                            ' month 7 and day 3 give "7-3-" followed by the year.
                            szLine = objThisEcr.BusinessDate.Month & "-" & objThisEcr.BusinessDate.Day & "-" & objThisEcr.BusinessDate.Year
                        End If
                    Case "NETWORKINTERFACE"
                        If Not objThisEcr Is Nothing Then
                            If objThisEcr.NetWorkInterface.Length > 0 Then
                                szLine = objThisEcr.NetWorkInterface
                            End If
                        End If

                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Creates a field description, maps its logical type onto an SqlDbType, and stores it under
    ''' the upper-cased field name, which makes the later lookups ignore case.
    ''' </summary>
    Friend Sub AddField(ByVal szField As String, Optional ByVal eType As cFieldInfo.enumdbFieldType = cFieldInfo.enumdbFieldType.NumericField,
                        Optional ByVal lPlaces As Long = 0, Optional ByVal lLength As Long = 0,
                        Optional ByVal bOffsetField As Boolean = False, Optional ByVal szRenvaDexFieldName As String = "")
        Dim objField As cFieldInfo
        If szRenvaDexFieldName.Length > 0 Then
            If FieldInfo IsNot Nothing Then
                For Each objField In FieldInfo.Items
                    If objField.RenvaDexFieldName.ToLower = szRenvaDexFieldName.ToLower Then
                        If objField.FieldName.ToLower = szField.ToLower Then
                        End If
                    End If
                Next
            End If
        End If
        objField = New cFieldInfo
        objField.FieldName = szField
        objField.RenvaDexFieldName = szRenvaDexFieldName
        objField.DecimalPlaces = lPlaces
        objField.FieldLength = lLength
        objField.Type = eType
        objField.OffsetField = bOffsetField
        ' A NumericField becomes Float when it has decimal places and Int otherwise, so lPlaces =
        ' 2 gives Float and lPlaces = 0 gives Int. Types not listed here leave SQLType unset.
        Select Case eType
            Case cFieldInfo.enumdbFieldType.BitField
                objField.SQLType = SqlDbType.Bit
            Case cFieldInfo.enumdbFieldType.DateTime
                objField.SQLType = SqlDbType.DateTime
            Case cFieldInfo.enumdbFieldType.Float
                objField.SQLType = SqlDbType.Float
            Case cFieldInfo.enumdbFieldType.KeyField
                objField.SQLType = SqlDbType.BigInt
            Case cFieldInfo.enumdbFieldType.MoneyField
                objField.SQLType = SqlDbType.Money
            Case cFieldInfo.enumdbFieldType.NumericField
                If lPlaces > 0 Then
                    objField.SQLType = SqlDbType.Float
                Else
                    objField.SQLType = SqlDbType.Int
                End If
            Case cFieldInfo.enumdbFieldType.nVarCharField
                objField.SQLType = SqlDbType.NChar
            Case cFieldInfo.enumdbFieldType.SmallDateTime
                objField.SQLType = SqlDbType.SmallDateTime
            Case cFieldInfo.enumdbFieldType.StringField
                objField.SQLType = SqlDbType.Char
            Case cFieldInfo.enumdbFieldType.VarCharField
                objField.SQLType = SqlDbType.VarChar
            Case cFieldInfo.enumdbFieldType.Int
                objField.SQLType = SqlDbType.Int
            Case cFieldInfo.enumdbFieldType.BIGINT
                objField.SQLType = SqlDbType.BigInt
        End Select
        ' The key is upper-cased to match the ToUpper lookups in GetFieldInfo and
        ' GetFieldInfoFromRenvaDex.
        FieldInfo.AddItem(szField.ToUpper, objField)
        FieldInfo.Count()

    End Sub
    ''' <summary>
    ''' Returns Nothing when no field collection exists or the name is not registered; the name is
    ''' upper-cased to match the keys written by AddField.
    ''' </summary>
    Public ReadOnly Property GetFieldInfo(ByVal szField As String) As cFieldInfo
        Get
            If FieldInfo IsNot Nothing Then
                If FieldInfo.Contains(szField.ToUpper) Then
                    Return CType(FieldInfo.Item(szField.ToUpper), cFieldInfo)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get

    End Property
    ''' <summary>
    ''' Looks up by the field name first and falls back to the RenvaDex name only when no field of
    ''' that name is registered.
    ''' </summary>
    Public ReadOnly Property GetFieldInfoFromRenvaDex(ByVal szField As String) As cFieldInfo
        Get
            ' When there is no field collection, returns Nothing without trying the RenvaDex
            ' lookup.
            If FieldInfo IsNot Nothing Then
                If FieldInfo.Contains(szField.ToUpper) Then
                    Return CType(FieldInfo.Item(szField.ToUpper), cFieldInfo)
                Else
                    ' Called through Me, so a subclass override of GetRenvaDexFieldInfo is the one
                    ' used.
                    Return Me.GetRenvaDexFieldInfo(szField)
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The match ignores case and returns the first field registered with that RenvaDex name.
    ''' </summary>
    Public Overridable ReadOnly Property GetRenvaDexFieldInfo(ByVal szRenvaDexField As String) As cFieldInfo
        Get
            ' A linear scan over every registered field, compared in lower case on both sides.
            Dim objFieldInfo As cFieldInfo
            If FieldInfo IsNot Nothing Then
                For Each objFieldInfo In FieldInfo.Items
                    If objFieldInfo.RenvaDexFieldName.ToLower = szRenvaDexField.ToLower Then
                        Return objFieldInfo
                    End If
                Next
            End If
            ' Reached when the collection is missing or no field carries that RenvaDex name.
            Return Nothing

        End Get
    End Property


    ''' <summary>
    ''' prepare the record for editing
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' can only edit currently viewed records , not new ones ;)
    ''' </remarks>
    Public Function Edit() As Boolean

        ' Set before the checks, so it stays True even when Edit returns False.
        m_bEditTakenPlace = True
        ' Refuses new rows (m_ID = -1) and a missing row buffer. The caller must use AddNew for
        ' new records.
        If m_ID <> -1 Then
            If Not (m_drow Is Nothing) Then
                ' BeginEdit holds the column changes as a proposed version until Update calls
                ' EndEdit.
                m_drow.BeginEdit()
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Starts a new record: creates a detached row with the table's schema and sets the -1 marker
    ''' that makes Update add it instead of ending an edit.
    ''' </summary>
    Public Sub AddNew()
        m_bDataHasChanged = True
        m_bEditTakenPlace = True
        ' With no table loaded, no row is created and m_drow keeps whatever it held before.
        If Not (m_dt Is Nothing) Then
            m_drow = m_dt.NewRow
        End If
        m_ID = -1

    End Sub
    ''' <summary>
    ''' Joins the unquoted date and time and wraps them in single quotes for every database kind,
    ''' Access included. For Access the date part uses slashes, e.g. 9:05:30 on month 7, day 3 gives
    ''' '7/3/&lt;year&gt; 09:05:30' with seconds included.
    ''' </summary>
    Public Shared Function MakeSqlDateTime(ByVal dtDate As Date, ByVal bIncludeSeconds As Boolean) As String
        Return "'" & MakeSqlDate(dtDate, False) & " " & MakeSqlTime(dtDate, False, bIncludeSeconds) & "'"
    End Function
    ''' <summary>
    ''' Builds hh:mm:ss in 24-hour form with two-digit parts, quoted with ' for the SQL Server kinds
    ''' and # for Access when asked. An m_eDatabase value outside the four cases returns an empty
    ''' string.
    ''' </summary>
    Public Shared Function MakeSqlTime(ByVal dtDate As Date, ByVal bWantQuoites As Boolean, ByVal bIncludeSeconds As Boolean) As String
        Dim szTime As String = String.Empty
        Dim szQuote As String = String.Empty
        Dim szHour As String
        Dim szMinute As String
        Dim szSecond As String

        ' The Integer parts convert to strings here so PadLeft can make them two digits: hour 9
        ' becomes "09" and minute 5 becomes "05".
        szHour = dtDate.Hour
        szMinute = dtDate.Minute
        szSecond = dtDate.Second
        szHour = szHour.PadLeft(2, "0")
        szMinute = szMinute.PadLeft(2, "0")
        szSecond = szSecond.PadLeft(2, "0")
        ' Seconds are zeroed rather than dropped, so the result keeps its hh:mm:ss shape, e.g.
        ' "09:05:00".
        If bIncludeSeconds = False Then
            szSecond = "00"
        End If
        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                If bWantQuoites = True Then szQuote = "'"
                szTime = szQuote & szHour & ":" & szMinute & ":" & szSecond & szQuote
            Case eDatabase.eLocalDB
                If bWantQuoites = True Then szQuote = "'"
                szTime = szQuote & szHour & ":" & szMinute & ":" & szSecond & szQuote
            Case eDatabase.eSQLServerFull
                If bWantQuoites = True Then szQuote = "'"
                szTime = szQuote & szHour & ":" & szMinute & ":" & szSecond & szQuote
            Case eDatabase.eAccess
                If bWantQuoites = True Then szQuote = "#"
                szTime = szQuote & szHour & ":" & szMinute & ":" & szSecond & szQuote
        End Select
        Return szTime
    End Function
    ''' <summary>
    ''' Builds month-day-year with no zero padding: hyphens and single quotes for the SQL Server
    ''' kinds, slashes and # for Access. Month 7 and day 3 give '7-3-&lt;year&gt;' or
    ''' #7/3/&lt;year&gt;#. Quotes are on by default.
    ''' </summary>
    Public Shared Function MakeSqlDate(ByVal dtDate As Date, Optional ByVal bWantQuoites As Boolean = True) As String
        Dim szDate As String = String.Empty
        Dim szQuote As String = String.Empty
        Dim szDay As String
        Dim szMonth As String
        Dim szYear As String
        szDay = dtDate.Day
        szMonth = dtDate.Month
        szYear = dtDate.Year
        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                If bWantQuoites = True Then szQuote = "'"
                szDate = szQuote & szMonth & "-" & szDay & "-" & szYear & szQuote
            Case eDatabase.eLocalDB
                If bWantQuoites = True Then szQuote = "'"
                szDate = szQuote & szMonth & "-" & szDay & "-" & szYear & szQuote
            Case eDatabase.eSQLServerFull
                If bWantQuoites = True Then szQuote = "'"
                szDate = szQuote & szMonth & "-" & szDay & "-" & szYear & szQuote
            Case eDatabase.eAccess
                If bWantQuoites = True Then szQuote = "#"
                szDate = szQuote & szMonth & "/" & szDay & "/" & szYear & szQuote
        End Select
        Return szDate
    End Function

    ''' <summary>
    ''' An empty hook in the base class. Update calls it after each successful save unless
    ''' IgnoreUpdateCache is set, and subclasses override it to refresh their cache.
    ''' </summary>
    Public Overridable Sub UpdateCache()
    End Sub

    ''need to override depending on what type of cache list or string value'
    Public Overridable Sub DeleteCacheRec()
    End Sub
    ''' <summary>
    ''' The base class has no cache and returns an empty key; subclasses with a cache override it.
    ''' </summary>
    Public Overridable ReadOnly Property CacheKey() As String
        Get
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' saves the current record buffer to the database, handles adds and updates
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Update() As Boolean
        ' The error state is cleared first, so after the call m_Error describes only this save.
        Dim bRetVal As Boolean = True
        m_Error.Description = String.Empty
        m_Error.ErrorCode = 0
        ' Saves that share m_UpdateLock run one at a time, so row commit, adapter update and ID
        ' read stay together.
        SyncLock m_UpdateLock
            Try
                ' An existing record commits the pending edit begun by Edit. A missing row fails
                ' the save before any adapter call.
                If m_ID <> -1 Then
                    If Not (m_drow Is Nothing) Then
                        m_drow.EndEdit()
                    Else
                        bRetVal = False
                        m_Error.Description = "ROW IS NULL"
                        m_Error.ErrorCode = 9988
                    End If
                Else
                    Try
                        ' The row is added to the table only while it is still Detached, so a
                        ' second Update after one AddNew does not add it twice. A null row or a
                        ' rejected row lands in the Catch. That path leaves ErrorCode at 0.
                        If m_drow.RowState = DataRowState.Detached Then m_dt.Rows.Add(m_drow)
                    Catch ex As Exception
                        m_Error.Description = ex.Message
                        bRetVal = False
                    End Try
                End If
                If bRetVal = True Then
                    ' LocalDB and full SQL Server share the same SqlClient adapter. Each branch
                    ' logs the exception with the table name and sets the error code and message
                    ' before reporting failure.
                    Select Case m_eDatabase
                        Case eDatabase.eSqlCompact
                            Try
                                bRetVal = True
                                m_ObjCompactDataAdaptor.Update(m_ds, m_szTableName)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                                m_Error.ErrorCode = 9999
                                m_Error.Description = ex.Message
                                bRetVal = False
                            End Try
                        Case eDatabase.eLocalDB
                            Try
                                bRetVal = True
                                m_ObjFullDataAdaptor.Update(m_ds, m_szTableName)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                                m_Error.ErrorCode = 9999
                                m_Error.Description = ex.Message
                                bRetVal = False
                            End Try
                        Case eDatabase.eSQLServerFull
                            Try
                                bRetVal = True
                                m_ObjFullDataAdaptor.Update(m_ds, m_szTableName)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                                m_Error.ErrorCode = 9999
                                m_Error.Description = ex.Message
                                bRetVal = False
                            End Try
                        Case eDatabase.eAccess
                            Try
                                bRetVal = True
                                m_ODBC_Da.Update(m_ds, m_szTableName)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                                m_Error.ErrorCode = 9999
                                m_Error.Description = ex.Message
                                bRetVal = False
                            End Try

                    End Select
                    If bRetVal = True Then
                        If m_ID = -1 Then
                            ' The new key is read only after a successful save, so a failed add
                            ' keeps m_ID at -1 and a retry saves the new row again rather than
                            ' editing it.
                            m_ID = GetID()
                        End If
                    End If
                    ' if we need to update the cache 
                    If IgnoreUpdateCache = False Then
                        ' The cache is refreshed only after a successful save, so it never shows a
                        ' row the database rejected.
                        If bRetVal = True Then
                            UpdateCache()
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Catches anything the inner handlers do not, such as EndEdit throwing. The
                ' message is recorded and ErrorCode keeps its earlier value.
                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                m_Error.Description = ex.Message
                bRetVal = False
            End Try
        End SyncLock
        Return bRetVal
    End Function

    ''' <summary>
    ''' AddNew sets this flag to True.
    ''' </summary>
    Public ReadOnly Property DataHasChanged() As Boolean
        Get
            Return m_bDataHasChanged
        End Get
    End Property

    ''' <summary>
    ''' The suffix added to the database name: for example, "Sales" with LocalDB becomes
    ''' "Sales_Localdata.mdf". An unknown database kind gives an empty suffix.
    ''' </summary>
    Private ReadOnly Property DataExtension() As String
        Get
            Dim szExtension As String = String.Empty
            Select Case m_eDatabase
                Case eDatabase.eSqlCompact
                    szExtension = ".sdf"
                Case eDatabase.eSQLServerFull
                    szExtension = "_data.mdf"
                Case eDatabase.eLocalDB
                    szExtension = "_Localdata.mdf"
                Case eDatabase.eAccess
                    szExtension = ".mdb"
            End Select
            Return szExtension
        End Get
    End Property
    ''' <summary>
    ''' The SQL kinds keep their files under MSSQL\DATA\ below the application path, and Access
    ''' keeps its file directly in that path. m_szAppPath is joined without a separator, so it must
    ''' end with one.
    ''' </summary>
    Private ReadOnly Property DatabaseFile(ByVal szDatabaseName As String) As String
        Get
            Dim szFile As String = String.Empty
            Select Case m_eDatabase
                Case eDatabase.eSqlCompact
                    szFile = m_szAppPath & "MSSQL\DATA\" & szDatabaseName & DataExtension
                Case eDatabase.eSQLServerFull
                    szFile = m_szAppPath & "MSSQL\DATA\" & szDatabaseName & DataExtension
                Case eDatabase.eLocalDB
                    szFile = m_szAppPath & "MSSQL\DATA\" & szDatabaseName & DataExtension
                Case eDatabase.eAccess
                    szFile = m_szAppPath & szDatabaseName & DataExtension
            End Select
            Return szFile
        End Get
    End Property


    Public Function DatabaseFileExists(ByVal szDatabaseName As String) As Boolean
        Dim bExists As Boolean = False
        ' An empty name falls back to the current DatabaseName property.
        If szDatabaseName.Length = 0 Then szDatabaseName = DatabaseName
        Dim szFile As String = Me.DatabaseFile(szDatabaseName)
        ' An unknown database kind gives an empty path, which returns False without touching the
        ' disk.
        If szFile.Length > 0 Then
            bExists = File.Exists(szFile)
        End If
        Return bExists

    End Function

    ''' <summary>
    ''' Parses the connection string and replaces any password entry with asterisks so it can go
    ''' into the log. Key lookup in DbConnectionStringBuilder ignores case. If parsing throws, an
    ''' empty string is returned instead of the raw text.
    ''' </summary>
    Private Shared Function MaskedConnectionString(ByVal szConnect As String) As String
        Try
            Dim objBuilder As New Common.DbConnectionStringBuilder()
            objBuilder.ConnectionString = szConnect
            For Each szKey As String In New String() {"Password", "Pwd", "Database Password", "ssce:database password"}
                If objBuilder.ContainsKey(szKey) Then objBuilder(szKey) = "*****"
            Next
            Return objBuilder.ConnectionString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Probes the database by opening and closing a connection, with retries, and returns whether
    ''' it opened plus the last error message. The label shows each attempt's result.
    ''' </summary>
    Public Function VaildSqlConnection(ByVal szAppPath As String, ByRef objLabel As Label, ByVal szDatabaseName As String) As cConnectionResult
        Dim objResult As cConnectionResult = New cConnectionResult
        objResult.m_szError = String.Empty
        objResult.m_bOK = False
        ' Clamped so that at least one attempt is always made.
        If m_iMaxRetrys < 1 Then m_iMaxRetrys = 1
        If szDatabaseName.Length = 0 Then szDatabaseName = DatabaseName

        Dim szConnect As String = ConnectionString(False)
        Select Case m_eDatabase
            Case eDatabase.eSqlCompact
                ' For SQL Compact, a missing database file counts as success at once. This return
                ' also skips the config file write at the end.
                If DatabaseFileExists(szDatabaseName) = False Then
                    objResult.m_bOK = True
                    Return objResult
                End If
                Dim objConnect As SqlServerCe.SqlCeConnection = New SqlServerCe.SqlCeConnection(szConnect)
                Dim iTries As Integer
                ' Each failed attempt logs the error, try count and connection state. Only the
                ' first failure logs the masked connection string. After each failure, including
                ' the last, the method sleeps one second. With m_iMaxRetrys = 3 and every open
                ' failing, that is three tries and about three seconds of waiting, ending with
                ' m_bOK False and the last exception's message.
                For iTries = 1 To m_iMaxRetrys
                    Try
                        objConnect.Open()
                    Catch ex As Exception
                        objResult.m_szError = ex.Message
                        If iTries = 1 Then
                            cLog.Log(szAppPath, cLog.eLogType.eRecordSet, "SqlCompact Valid Connection String: " & MaskedConnectionString(szConnect))
                        End If
                        cLog.Log(szAppPath, cLog.eLogType.eRecordSet, "SqlCompact Valid Connection Error: " & objResult.m_szError & " - Retry " & iTries & " Of " & m_iMaxRetrys & " State: " & objConnect.State.ToString)
                    End Try
                    ' Success is judged by the connection state, not by the absence of an
                    ' exception. The connection is closed at once because it is only a probe.
                    If objConnect.State = ConnectionState.Open Then
                        objResult.m_bOK = True
                        objResult.m_szError = String.Empty
                        objConnect.Close()
                    Else
                        objResult.m_bOK = False
                    End If

                    If objResult.m_bOK = True Then
                        UpdateControlText(objLabel, "SQL Connection OK")
                        Exit For
                    Else
                        UpdateControlText(objLabel, "Sql Connection Error - Retry " & iTries & " Of " & m_iMaxRetrys)
                        System.Threading.Thread.Sleep(1000)
                    End If
                Next
                ' Disposed after the loop, whether or not any attempt succeeded.
                objConnect.Dispose()
                objConnect = Nothing
            Case eDatabase.eLocalDB
                ' Same retry pattern as SQL Compact, with no file-existence check before
                ' connecting.
                Dim objConnect As Data.SqlClient.SqlConnection = New Data.SqlClient.SqlConnection(szConnect)
                Dim iTries As Integer
                For iTries = 1 To m_iMaxRetrys
                    Try
                        objConnect.Open()
                    Catch ex As Exception
                        objResult.m_szError = ex.Message
                        If iTries = 1 Then
                            cLog.Log(szAppPath, cLog.eLogType.eRecordSet, "LocalDB Valid Connection String: " & MaskedConnectionString(szConnect))
                        End If
                        cLog.Log(szAppPath, cLog.eLogType.eRecordSet, "LocalDB Valid Connection Error: " & objResult.m_szError & " - Retry " & iTries & " Of " & m_iMaxRetrys & " State: " & objConnect.State)
                    End Try
                    If objConnect.State = ConnectionState.Open Then
                        objResult.m_bOK = True
                        objResult.m_szError = String.Empty
                        objConnect.Close()
                    Else
                        objResult.m_bOK = False
                    End If

                    If objResult.m_bOK = True Then
                        UpdateControlText(objLabel, "SQL Connection OK")
                        Exit For
                    Else
                        UpdateControlText(objLabel, "Sql Connection Error - Retry " & iTries & " Of " & m_iMaxRetrys)
                        System.Threading.Thread.Sleep(1000)
                    End If
                Next
                objConnect.Dispose()
                objConnect = Nothing
            Case eDatabase.eSQLServerFull
                Dim objConnect As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection(szConnect)
                Dim iTries As Integer
                For iTries = 1 To m_iMaxRetrys
                    Try
                        objConnect.Open()
                    Catch ex As Exception
                        objResult.m_szError = ex.Message
                        If iTries = 1 Then
                            cLog.Log(szAppPath, cLog.eLogType.eRecordSet, "SqlFull Valid Connection String: " & MaskedConnectionString(szConnect))
                        End If
                        cLog.Log(szAppPath, cLog.eLogType.eRecordSet, "SqlFull Valid Connection Error: " & objResult.m_szError & " - Retry " & iTries & " Of " & m_iMaxRetrys & " State: " & objConnect.State)
                    End Try
                    If objConnect.State = ConnectionState.Open Then
                        objResult.m_bOK = True
                        objResult.m_szError = String.Empty
                        objConnect.Close()
                    Else
                        objResult.m_bOK = False
                    End If

                    If objResult.m_bOK = True Then
                        UpdateControlText(objLabel, "SQL Connection OK")
                        Exit For
                    Else
                        UpdateControlText(objLabel, "Sql Connection Error - Retry " & iTries & " Of " & m_iMaxRetrys)
                        System.Threading.Thread.Sleep(1000)
                    End If
                Next
                objConnect.Dispose()
                objConnect = Nothing
            Case eDatabase.eAccess
                ' The ODBC path makes a fixed ten attempts regardless of m_iMaxRetrys, writes
                ' nothing to the log, and uses its own label text.
                Dim objConnect As OdbcConnection = New OdbcConnection(szConnect)
                Dim iTries As Integer
                For iTries = 1 To 10
                    Try
                        objConnect.Open()
                    Catch ex As Exception
                        objResult.m_szError = ex.Message
                    End Try
                    If objConnect.State = ConnectionState.Open Then
                        objResult.m_szError = String.Empty
                        objResult.m_bOK = True
                        objConnect.Close()
                    Else
                        objResult.m_bOK = False
                    End If
                    If objResult.m_bOK = True Then
                        UpdateControlText(objLabel, "Database Connection OK")
                        Exit For
                    Else
                        UpdateControlText(objLabel, "Invalid Database Connection - Retry " & iTries)
                        System.Threading.Thread.Sleep(1000)
                    End If

                Next
                objConnect.Dispose()
                objConnect = Nothing
        End Select
        ' After a successful probe, the current server, login and database settings are saved
        ' through SaveConfig, but only when dbconfig.txt does not already exist, so an existing
        ' file is never overwritten. The file is looked up under m_szAppPath, not the szAppPath
        ' argument used for logging.
        If objResult.m_bOK = True Then
            If File.Exists(m_szAppPath & "dbconfig.txt") = False Then
                SaveConfig(m_szServerName, m_bTrustedDatabase, m_szUser, m_szPass, m_szSAPassword, m_bTrustedServer, m_szSAUser, DatabaseName, m_bShowDatabaseSelection)
            End If
        End If


        Return objResult
    End Function

    ''' <summary>
    ''' Makes up to five open attempts with a one-second pause after each failure. The connection is
    ''' returned whether or not it opened, so the caller must check State and is responsible for
    ''' closing and disposing it. bWantDatabase is passed to ConnectionString.
    ''' </summary>
    Private Function OpenFullSqlConnection(ByVal bWantDatabase As Boolean) As SqlClient.SqlConnection
        Dim objOpenConnect As SqlClient.SqlConnection
        objOpenConnect = New SqlClient.SqlConnection(ConnectionString(bWantDatabase))
        Dim iX As Integer
        For iX = 1 To 5
            Try
                objOpenConnect.Open()
            Catch ex As Exception
                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
            End Try
            If objOpenConnect.State = ConnectionState.Open Then
                Exit For
            Else
                System.Threading.Thread.Sleep(1000)
            End If
        Next
        Return objOpenConnect
    End Function
    ''' <summary>
    ''' Same five-attempt pattern for SQL Compact, but failures are swallowed without logging; the
    ''' caller must check State.
    ''' </summary>
    Private Function OpenCompactSqlConnection(ByVal bWantDatabase As Boolean) As SqlServerCe.SqlCeConnection
        Dim objOpenConnect As SqlServerCe.SqlCeConnection
        objOpenConnect = New SqlServerCe.SqlCeConnection(ConnectionString(bWantDatabase))
        Dim iX As Integer
        For iX = 1 To 5
            Try
                objOpenConnect.Open()
            Catch ex As Exception
            End Try
            If objOpenConnect.State = ConnectionState.Open Then
                Exit For
            Else
                System.Threading.Thread.Sleep(1000)
            End If
        Next
        Return objOpenConnect
    End Function
    ''' <summary>
    ''' Creates an engine for the database connection string only after SQLCEFilesExist passes. On
    ''' either failure it shows the message on the label, sets bError and returns Nothing. bError is
    ''' only ever set to True here, so the caller must start it at False.
    ''' </summary>
    Private Function NewCEEngine(ByRef objLabel As Label, ByRef bError As Boolean) As SqlServerCe.SqlCeEngine
        Dim objCEEngine As SqlServerCe.SqlCeEngine = Nothing
        Dim szError As String = String.Empty
        If SQLCEFilesExist(szError) = True Then
            Try
                objCEEngine = New SqlServerCe.SqlCeEngine(ConnectionString(True))
            Catch ex As Exception
                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
                objCEEngine = Nothing
                UpdateControlText(objLabel, "Error: " & ex.Message)
                bError = True
            End Try
        Else
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Table = " & TableName)
            UpdateControlText(objLabel, szError)
            bError = True
        End If
        Return objCEEngine
    End Function


End Class
