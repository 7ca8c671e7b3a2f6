' Builds SQL text, connection strings and maintenance batches for a recordset wrapper that can sit
' on a full SQL Server, LocalDB, SQL Server Compact or Access backend. Shared fields hold the
' settings every instance reads: the backend type, server name, trusted flags and both the
' database and SA credentials. ConnectionString reads these to build the provider string, and the
' maintenance helpers (index rebuild, backup, shrink, repair, script runs) build T-SQL batches
' that they hand to the Execute family. InitDistinctValues and ExportAndRedump follow the usual
' recordset cycle on the current instance: Open a query, read Fields while not EOF, MoveNext, then
' Close. For writes they use AddNew and Update in between.
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Data.Sql
Imports Access.Win32Zip
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.SqlServerCe

Partial Public Class cRecordset
    ''' <summary>
    ''' Shared by every instance of the class, so anything stored here applies process-wide, not per
    ''' recordset.
    ''' </summary>
    Private Shared m_UpdateLock As New Object
    Private Shared m_szDataBaseName As String = String.Empty
    ''' <summary>
    ''' Default server used by the full SQL Server branch of ConnectionString; the LocalDB branch
    ''' overwrites this shared value with its own default when it does not start with "(localdb)".
    ''' </summary>
    Private Shared m_szServerName As String = "(local)\SQLEXPRESS"
    Private Shared m_iMaxRetrys As Integer = 40
    ''' <summary>
    ''' Decides Trusted_Connection for the full SQL Server branch when a database is wanted;
    ''' m_bTrustedServer covers the server-only case and the LocalDB branch.
    ''' </summary>
    Private Shared m_bTrustedDatabase As Boolean = True
    Private Shared m_bShowDatabaseSelection As Boolean = False
    Private Shared m_bTrustedServer As Boolean = True
    Private Shared m_szEncKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
    ''' <summary>
    ''' Credentials used when ConnectionString is asked for a database connection; the SA pair below
    ''' is used when it is asked for a server-only connection.
    ''' </summary>
    Private Shared m_szUser As String = String.Empty
    Private Shared m_szSAUser As String = String.Empty
    Private Shared m_szSAPassword As String = String.Empty
    Private Shared m_szPass As String = String.Empty
    Private Shared m_bConfigLoaded As Boolean = False
    ''' <summary>
    ''' Read back through the instance property OpenTables, so every recordset reports the same
    ''' process-wide count.
    ''' </summary>
    Private Shared m_lOpenTableCount As Long = 0
    ''' <summary>
    ''' Selects the branch in ConnectionString and the log file name in ShrinkLog; eNONE makes
    ''' ConnectionString return an empty string.
    ''' </summary>
    Private Shared m_eDatabase As cRecordset.eDatabase = eDatabase.eNONE
    Private Shared m_objConfigLock As New Object
    Private Shared m_szAppPath As String = String.Empty
    ''' <summary>
    ''' Cache of table names; ExportAndRedump removes a name from it after dropping that table,
    ''' keeping the list in step with the database.
    ''' </summary>
    Private Shared m_arrExistingTables As ArrayList = Nothing
    Private Shared m_bFirstTime As Boolean = True
    ''' <summary>
    ''' One shared connection per backend type, while the command, adapter, reader and builder
    ''' fields below belong to each instance.
    ''' </summary>
    Private shared m_ObjFullConnection As sqlclient.SqlConnection = nothing
    Private shared m_ODBC_Connection As odbc.OdbcConnection = nothing
    Private shared m_ObjCompactConnection As System.Data.SqlServerCe.SqlCeConnection = nothing

    ''' <summary>
    ''' Per-instance cursor state: EOF and BOF flags, record count and position, used by the Open,
    ''' MoveNext and Close loop.
    ''' </summary>
    Private m_bEditTakenPlace As Boolean
    Private mEOF As Boolean
    Private mBOF As Boolean
    Private mRecordCount As Integer
    Private m_ObjFullCommand As SqlCommand
    Private m_ObjFullDataAdaptor As SqlDataAdapter
    Private m_ObjFullDataReader As SqlDataReader
    Private m_ObjFullCommandBuilder As SqlCommandBuilder
    Private m_ODBC_Cmd As OdbcCommand
    Private m_ODBC_Da As OdbcDataAdapter
    Private m_ODBC_Dr As OdbcDataReader
    Private m_ODBC_CommandBuilder As OdbcCommandBuilder
    Private m_ObjCompactCommand As SqlCeCommand
    Private m_ObjCompactDataAdaptor As SqlCeDataAdapter
    Private m_ObjCompactDataReader As SqlCeDataReader
    Private m_ObjCompactCommandBuilder As SqlCeCommandBuilder
    Private m_ObjCompactResultSet As SqlCeResultSet
    ''' <summary>
    ''' Current table, row and dataset of this recordset; Fields reads and writes go through these.
    ''' </summary>
    Private m_dt As DataTable
    Private m_drow As DataRow
    Private m_ds As DataSet
    Private m_ID As Long
    Private m_lRecPos As Integer
    Private m_FieldCount As Long

    ''' <summary>
    ''' Concatenates directly, so szAppPath must already end with a path separator or the file name
    ''' is glued onto the last folder name.
    ''' </summary>
    Public Shared Function LastVerisonFile(ByVal szAppPath As String) As String
        Return szAppPath & "LastDatabaseCheck.txt"
    End Function
    Public Shared Function BoolToInt(ByVal b As Boolean) As Integer
        If b Then Return 1
        Return 0
    End Function
    ''' <summary>
    ''' The test is a case-sensitive substring search over the whole statement, so a "WHERE"
    ''' anywhere, even inside a subquery or a quoted literal, makes the clause join with " AND ". A
    ''' lower-case "where" is not detected.
    ''' </summary>
    Public Shared Sub AddWhereClause(ByRef szSQL As String, ByVal szWhere As String)
        If szSQL.IndexOf("WHERE") = -1 Then
            szSQL &= " WHERE "
        Else
            szSQL &= " AND "
        End If
        szSQL &= szWhere
    End Sub
    ''' <summary>
    ''' Builds a standalone clause rather than a full statement: an empty szWhere becomes "WHERE "
    ''' with no leading space. szSep wraps the value, so field "ID", value "5" and an empty
    ''' separator give "WHERE ID= 5", and a second call adds " AND Code= 'X'" when the separator is
    ''' a single quote.
    ''' </summary>
    Public Shared Sub AddWhereClause(ByRef szWhere As String, ByVal szField As String, ByVal szVal As String, ByVal szSep As String)
        If szWhere.Length > 0 Then
            szWhere &= " AND "
        Else
            szWhere = "WHERE "
        End If
        szWhere &= szField & "= "
        szWhere &= szSep & szVal & szSep
    End Sub
    ''' <summary>
    ''' Fills eTextAlign from a string of digit characters stored in szField, one digit per column,
    ''' defaulting to "0000000000" when the field is empty.
    ''' </summary>
    Public Sub GetTextAlign(ByVal szField As String, ByRef eTextAlign() As Integer)
        Dim szTextAlign As String = String.Empty
        Dim i As Integer = 0

        szTextAlign = CType(Fields(szField, "0000000000"), String)
        ' Short strings are padded with '0' so every index the loop reads exists; for example an
        ' array of length 4 and a stored "12" becomes "1200".
        If szTextAlign.Length < eTextAlign.Length Then szTextAlign = szTextAlign.PadRight(eTextAlign.Length, "0"c)
        ' Mid is 1-based, so element i takes character i. Element 0 is never written, and with a
        ' length-4 array "1200" yields elements 1 to 3 as 1, 2 and 0.
        For i = 1 To eTextAlign.Length - 1
            Try
                ' Val returns 0 for a non-digit character, so bad characters become 0 even without
                ' the Catch.
                eTextAlign(i) = CType(Val(Mid(szTextAlign, i, 1)), Integer)
            Catch ex As Exception
                eTextAlign(i) = 0
            End Try
        Next
    End Sub
    Public Shared Property ShowDatabaseSelection() As Boolean
        Get
            Return m_bShowDatabaseSelection
        End Get
        Set(ByVal value As Boolean)
            m_bShowDatabaseSelection = value
        End Set
    End Property
    Public Property TableName() As String
        Get
            ' Callers can rely on a non-null string even before a table name has been set.
            If m_TableName Is Nothing Then
                Return String.Empty
            End If
            Return m_TableName
        End Get
        Set(ByVal value As String)
            m_TableName = value
        End Set
    End Property
    Public Shared ReadOnly Property SAPassword() As String
        Get
            Return m_szSAPassword
        End Get
    End Property
    Public Shared ReadOnly Property TrustedServer() As Boolean
        Get
            Return m_bTrustedServer
        End Get
    End Property
    Public Shared ReadOnly Property TrustedDatabase() As Boolean
        Get
            Return m_bTrustedDatabase
        End Get
    End Property

    Public Shared ReadOnly Property SAUser() As String
        Get
            Return m_szSAUser
        End Get
    End Property
    Public Shared ReadOnly Property UserName() As String
        Get
            Return m_szUser
        End Get
    End Property
    Public Shared ReadOnly Property Password() As String
        Get
            Return m_szPass
        End Get
    End Property
    ''' <summary>
    ''' Builds a BETWEEN clause that covers whole days, from midnight of dtFrom to 23:59:59 of dtTo.
    ''' Parts are written month-day-year without zero padding, so month 3 and day 5 give "3-5-"
    ''' followed by the year, and the server must read that order as month first. Any time of day in
    ''' the arguments is ignored.
    ''' </summary>
    Public Shared Function MakeSqlRange(ByVal dtFrom As Date, ByVal dtTo As Date) As String
        Dim szDayFrom As String = CType(dtFrom.Day, String)
        Dim szMonthFrom As String = CType(dtFrom.Month, String)
        Dim szYearFrom As String = CType(dtFrom.Year, String)

        Dim szDayTo As String = CType(dtTo.Day, String)
        Dim szMonthTo As String = CType(dtTo.Month, String)
        Dim szYearTo As String = CType(dtTo.Year, String)

        Dim szSQL As String = String.Empty
        szSQL = "Between "
        szSQL &= "'" & szMonthFrom & "-" & szDayFrom & "-" & szYearFrom & " 00:00:00'"
        szSQL &= " AND "
        szSQL &= "'" & szMonthTo & "-" & szDayTo & "-" & szYearTo & " 23:59:59'"
        Return szSQL
    End Function

    Public Property OnDemandCache() As Boolean
        Get
            Return m_bOnDemandCache
        End Get
        Set(ByVal value As Boolean)
            m_bOnDemandCache = value
        End Set
    End Property
    ''' <summary>
    ''' The setter only stores the flag; how it is used lies outside this file.
    ''' </summary>
    Public Property IgnoreCache() As Boolean
        Get
            Return m_bIgnoreCache
        End Get
        Set(ByVal value As Boolean)
            m_bIgnoreCache = value
        End Set
    End Property
    ''' <summary>
    ''' Shared, so changing it switches the backend for every recordset, including strings built
    ''' later by ConnectionString.
    ''' </summary>
    Public Shared Property DatabaseType() As cRecordset.eDatabase
        Get
            Return m_eDatabase
        End Get
        Set(ByVal value As cRecordset.eDatabase)
            m_eDatabase = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the separate RenvaDex name when one with length greater than zero is set, otherwise
    ''' falls back to TableName.
    ''' </summary>
    Public Property RenvaDexTableName() As String
        Get
            If m_szRenvaDexTableName.Length > 0 Then
                Return m_szRenvaDexTableName
            End If
            Return TableName
        End Get
        Set(ByVal value As String)
            m_szRenvaDexTableName = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike RenvaDexTableName, this has no fallback to TableName.
    ''' </summary>
    Public ReadOnly Property RenvaDexTableNameOnly() As String
        Get
            ' Nothing is mapped to an empty string; an empty value is returned as it stands.
            If m_szRenvaDexTableName Is Nothing Then
                Return String.Empty
            Else
                Return m_szRenvaDexTableName
            End If

        End Get
    End Property
    ''' <summary>
    ''' Fills objCombo with one item per distinct value of the filter's field in this recordset's
    ''' table. It uses this instance's own cursor, so an open query on it is replaced and the
    ''' recordset is left closed. The method returns True whenever it runs to the end, even when no
    ''' rows come back.
    ''' </summary>
    Public Function InitDistinctValues(ByRef objFilter As cFilterField,
                                        ByRef objCombo As CustomControl.ComboBoxEx) As Boolean
        Dim objItem As CustomControl.ComboBoxExItem
        Dim ItemMajorGroups As New cMajorGroups
        Dim objSalesGroupRec As cSalesGroupRec
        Dim objSalesGroup As New cSalesGroups
        Dim objMajorGroupRec As cMajorGroupRec
        Dim objPluRec As cPluRec
        Dim objPlu As New cPlu
        Dim objTaxCodeRec As New cTaxRatesRec
        Dim objTaxCodes As New cTaxRates
        Dim objPrintGroupRec As cPrintGroupRec
        Dim objPrintGroup As New cPrintGroup
        Dim objKeyGroupRec As cKeyboardGroupsRec
        Dim objKeyGroup As New cKeyboardGroups
        Dim objPromptGroupRec As cPrompGroupsHead.cPrompGroupsHeadRec
        Dim objPromptGroup As New cPrompGroupsHead
        Dim objSecurityRec As cClerkSecurityRec
        Dim objSecurity As New cClerkSecurity
        Dim objECR As New cIRCFile
        Dim objECRRec As cECRRec
        Dim objMedia As New cMedia
        Dim objMediaRec As cMediaRec
        Dim objLocations As New cLocations
        Dim objLocationsRec As cLocationsRec
        Dim lLong As Long
        Dim szData As String
        Dim bFirstItem As Boolean = True

        ' Cleared first, so the combo holds only this query's values and the first item added gets
        ' index 0.
        objCombo.Items.Clear()
        'Get all Data types
        Open("Select distinct " & objFilter.m_szFieldName & " as Expr1 " & "From " & TableName, True)

        While Not EOF
            objItem = New CustomControl.ComboBoxExItem
            szData = String.Empty
            lLong = 0
            ' For lookup types the raw ID is turned into a readable label through that entity's
            ' FindCache. When the ID is not found, a fallback such as "Sales Group 7" keeps it
            ' visible. The remaining types show the value as text.
            Select Case objFilter.m_eType
                Case cFilterField.eFilterType.eMajorGroup
                    lLong = CType(Fields("Expr1", Nothing), Long)
                    objMajorGroupRec = ItemMajorGroups.FindCache(lLong)
                    If objMajorGroupRec IsNot Nothing Then
                        szData = objMajorGroupRec.Description
                    Else
                        szData = "Major Group " & CType(lLong, String)
                    End If
                Case cFilterField.eFilterType.eSalesGroupNo
                    ' LongValue is used for some types and a direct CType of Fields for others.
                    ' Both turn the Expr1 value into a Long before the cache lookup.
                    lLong = LongValue("Expr1")

                    objSalesGroupRec = objSalesGroup.FindCache(lLong)
                    If objSalesGroupRec IsNot Nothing Then
                        szData = objSalesGroupRec.Description
                    Else
                        szData = "Sales Group " & CType(lLong, String)
                    End If
                Case cFilterField.eFilterType.eTaxCode
                    lLong = LongValue("Expr1")
                    objTaxCodeRec = objTaxCodes.FindCache(lLong)
                    If objTaxCodeRec IsNot Nothing Then
                        szData = objTaxCodeRec.Description
                    Else
                        szData = "Tax Code " & CType(lLong, String)
                    End If
                Case cFilterField.eFilterType.ePrinterGroup
                    lLong = CType(Fields("Expr1", Nothing), Long)
                    objPrintGroupRec = objPrintGroup.FindCache(lLong)
                    If objPrintGroupRec IsNot Nothing Then
                        szData = objPrintGroupRec.Description
                    Else
                        szData = "Printer Group " & CType(lLong, String)
                    End If
                Case cFilterField.eFilterType.eKeyboardGroup
                    lLong = CType(Fields("Expr1", Nothing), Long)
                    objKeyGroupRec = objKeyGroup.FindCache(lLong)
                    If objKeyGroupRec IsNot Nothing Then
                        szData = objKeyGroupRec.m_szDescription
                    Else
                        szData = "Keyboard Group " & CType(lLong, String)
                    End If
                Case cFilterField.eFilterType.ePromptGroup
                    lLong = CType(Fields("Expr1", Nothing), Long)
                    objPromptGroupRec = objPromptGroup.FindCache(lLong)
                    If objPromptGroupRec IsNot Nothing Then
                        szData = objPromptGroupRec.m_szDescription
                    Else
                        szData = "Prompt Group " & CType(lLong, String)
                    End If
                Case cFilterField.eFilterType.ePluNo
                    lLong = CType(Fields("Expr1", Nothing), Long)
                    objPluRec = objPlu.FindCache(lLong)
                    If objPluRec IsNot Nothing Then
                        szData = objPluRec.Description
                    Else
                        szData = "Plu " & CType(lLong, String)
                    End If
                Case cFilterField.eFilterType.eTerminals
                    lLong = LongValue("Expr1")
                    ' Terminals, media and locations treat zero or a negative ID as "none" and
                    ' skip the lookup. For example 0 shows "No Terminal", while 12 with no cache
                    ' entry shows "Terminal 12".
                    If lLong > 0 Then
                        ' The terminal cache takes an Integer key, so the Long is narrowed here; a
                        ' value above Integer range would throw.
                        objECRRec = objECR.FindCache(CType(lLong, Integer))
                        If objECRRec IsNot Nothing Then
                            szData = objECRRec.Description
                        Else
                            szData = "Terminal " & CType(lLong, String)
                        End If
                    Else
                        szData = "No Terminal"
                    End If
                Case cFilterField.eFilterType.eMedias
                    lLong = LongValue("Expr1")
                    If lLong > 0 Then
                        objMediaRec = objMedia.FindCache(lLong)
                        If objMediaRec IsNot Nothing Then
                            szData = objMediaRec.Description
                        Else
                            szData = "Media " & CType(lLong, String)
                        End If
                    Else
                        szData = "No Media"
                    End If
                Case cFilterField.eFilterType.eLocations
                    lLong = LongValue("Expr1")
                    If lLong > 0 Then
                        objLocationsRec = objLocations.FindCache(lLong)
                        If objLocationsRec IsNot Nothing Then
                            szData = objLocationsRec.m_szDescription
                        Else
                            szData = "Location " & CType(lLong, String)
                        End If
                    Else
                        szData = "No Location"
                    End If
                Case cFilterField.eFilterType.eClerkSecurity
                    lLong = CType(Fields("Expr1", Nothing), Long)
                    objSecurityRec = objSecurity.FindCache(lLong)
                    If objSecurityRec IsNot Nothing Then
                        szData = objSecurityRec.m_szDescription
                    Else
                        szData = "Level " & CType(lLong, String)
                    End If
                Case cFilterField.eFilterType.eBool
                    szData = CType(Fields("Expr1", Nothing), String)
                Case cFilterField.eFilterType.eNumeric
                    szData = CType(Fields("Expr1", Nothing), String)
                Case Else
                    szData = CType(Fields("Expr1", Nothing), String)
            End Select
            objItem.Item(1) = szData
            ' ItemData keeps the raw value so a selection can be turned back into a filter;
            ' booleans are stored as 1 or 0 instead of True and False.
            If objFilter.m_eType = cFilterField.eFilterType.eBool Then
                If Fields("Expr1", Nothing) = True Then
                    objItem.ItemData = 1
                Else
                    objItem.ItemData = 0
                End If
            Else
                objItem.ItemData = Fields("Expr1", Nothing)
            End If
            objCombo.Items.Add(objItem)
            ' Only the first row moves the selection, so the combo starts on the first item
            ' without firing a selection change for each row added.
            If bFirstItem Then
                objCombo.SelectedIndex = 0
                bFirstItem = False
            End If
            MoveNext()

        End While
        ' Closing here releases this recordset's cursor.
        Close()

        Return True
    End Function
    ''' <summary>
    ''' Rebuilds every index of every base table in the current database with fill factor 80, then
    ''' runs DBCC CHECKTABLE on each table, all in one server-side batch.
    ''' </summary>
    Public Function RebuildIndexes() As Boolean
        Dim szSQL As String = String.Empty
        szSQL = szSQL & "USE " & DatabaseName & vbCrLf
        szSQL = szSQL & "DECLARE @TargetDatabase AS VARCHAR(50)" & vbCrLf
        szSQL = szSQL & "DECLARE @FillFactor AS INT" & vbCrLf
        szSQL = szSQL & "DECLARE @TableName AS sysname" & vbCrLf
        szSQL = szSQL & "DECLARE @Command AS VARCHAR(200)" & vbCrLf
        szSQL = szSQL & "SET @FillFactor = 80" & vbCrLf
        ' The cursor walks INFORMATION_SCHEMA.TABLES, so views are left out and each table is
        ' handled in turn inside the batch.
        szSQL = szSQL & "DECLARE reb_cursor  CURSOR" & vbCrLf
        szSQL = szSQL & "FOR" & vbCrLf
        szSQL = szSQL & "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'" & vbCrLf
        szSQL = szSQL & "Open reb_cursor" & vbCrLf
        szSQL = szSQL & "FETCH NEXT FROM reb_cursor INTO @TableName" & vbCrLf
        ' A fetch status of -1 means the cursor has run out of rows and ends the loop; -2 means
        ' the fetched row no longer exists, and that row is skipped.
        szSQL = szSQL & "WHILE @@FETCH_STATUS <> -1" & vbCrLf
        szSQL = szSQL & "BEGIN" & vbCrLf
        szSQL = szSQL & "IF @@FETCH_STATUS <> -2" & vbCrLf
        szSQL = szSQL & "BEGIN" & vbCrLf
        szSQL = szSQL & "PRINT @TableName" & vbCrLf
        ' The table name is bracketed and the statement run with EXEC because ALTER INDEX cannot
        ' take a variable for the table name.
        szSQL = szSQL & "SET @Command = 'ALTER INDEX ALL ON [' + @TableName + '] REBUILD WITH (FILLFACTOR =' + CAST(@Fillfactor AS VARCHAR(10)) + ');'" & vbCrLf
        szSQL = szSQL & "EXEC (@Command);" & vbCrLf
        szSQL = szSQL & "SET @Command = 'DBCC CHECKTABLE ([' + @TableName + '])'" & vbCrLf
        szSQL = szSQL & "EXEC (@Command);" & vbCrLf
        szSQL = szSQL & "End" & vbCrLf
        szSQL = szSQL & "FETCH NEXT FROM reb_cursor INTO @TableName" & vbCrLf
        szSQL = szSQL & "End" & vbCrLf
        szSQL = szSQL & "Close reb_cursor" & vbCrLf
        szSQL = szSQL & "DEALLOCATE reb_cursor" & vbCrLf
        ' Rebuilding all indexes can run long, so this uses ExecuteWithTimeout with 500 rather
        ' than the default Execute.
        Return ExecuteWithTimeout(szSQL, 500)
    End Function
    ''' <summary>
    ''' Reads every row of the table into memory, optionally writes the rows to szFileName as
    ''' comma-separated lines with a header, and, unless bExportOnly, drops the table, recreates it
    ''' and inserts the rows again. objLabel shows progress at each stage.
    ''' </summary>
    Public Function ExportAndRedump(ByRef objLabel As System.Windows.Forms.Label, _
                                    ByVal bExportOnly As Boolean,
                                    ByVal szFileName As String) As Boolean
        Dim objFields As cCollection = FieldInfo
        Dim objField As cFieldInfo
        Dim szLine As String = String.Empty
        Dim arrLines As New ArrayList
        Dim bTableExists As Boolean = False
        Dim arrWork() As String
        Dim lErrorCount As Integer = 0
        Dim i As Integer
        Dim iRet As Integer = 0
        Dim objStream As StreamWriter
        Dim szHeader As String = String.Empty
        Dim szNewLine As String = String.Empty
        Dim szVal As String

        UpdateControlText(objLabel, "Opening Table " & TableName)

        ' Each field value is joined with the control character 0x1F, the unit separator, which is
        ' unlikely to appear in data. That lets rows be split again reliably later, and Bit fields
        ' are normalized to "1" or "0" for the reload.
        If Open("Select * From " & TableName, True) Then
            bTableExists = True
            UpdateControlText(objLabel, "Exporting Records")
            While Not EOF
                szLine = String.Empty
                For Each objField In objFields.Items
                    szVal = StringValue(objField.FieldName)
                    If objField.Type = cFieldInfo.enumdbFieldType.BitField Then
                        If BoolValue(objField.FieldName) Then
                            szVal = "1"
                        Else
                            szVal = "0"
                        End If
                    End If
                    ' Each value, including the last, is followed by the separator, so splitting a
                    ' line gives one extra empty element at the end.
                    szLine = szLine & szVal & Chr(&H1F) 'Unit Separator (US)
                Next
                arrLines.Add(szLine)
                MoveNext()
            End While
        Else
            UpdateControlText(objLabel, "Failed To Open Table " & TableName)
        End If
        ' Close runs whether or not Open succeeded, so the recordset is reset before the file and
        ' reload stages reopen it.
        Close()

        If bTableExists Then
            If arrLines.Count > 0 Then
                If szFileName.Length > 0 Then
                    objStream = cUtilities.OpenStreamWriter(szFileName, False, False, Encoding.Default) ' overwrite
                    If objStream IsNot Nothing Then
                        'Create the header
                        szHeader = String.Empty
                        ' The WHERE ID=-1 query is expected to return no rows and is used only to
                        ' load the column list in table order; this assumes the table has an ID
                        ' column.
                        If Open("Select * From " & TableName & " WHERE ID=-1", False) Then
                            For i = 0 To FieldInfo.Items.Count - 1
                                objField = FieldInfo.Item(i)
                                If szHeader.Length > 0 Then szHeader = szHeader & ","
                                szHeader = szHeader & objField.FieldName
                            Next
                        End If
                        Close()


                        objStream.WriteLine(szHeader)
                        For Each szLine In arrLines
                            If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
                                szNewLine = String.Empty
                                ' Rejoining the split values with commas carries the extra empty
                                ' last element over, so every written data line ends with a comma.
                                ' Values are written without quoting, so a comma inside a value
                                ' shifts the later columns.
                                arrWork = szLine.Split(CType(Chr(&H1F), Char))
                                For Each szVal In arrWork
                                    If szNewLine.Length > 0 Then szNewLine = szNewLine & ","
                                    szNewLine = szNewLine & szVal
                                Next
                                objStream.WriteLine(szNewLine)
                            End If
                        Next
                    End If
                    cUtilities.CloseStreamWriter(objStream)
                End If
                If Not bExportOnly Then
                    'Drop the table
                    UpdateControlText(objLabel, "Dropping Table " & TableName)
                    If Execute("DROP TABLE " & TableName, True) Then
                        ' The cached table list is updated so later code does not treat the
                        ' dropped table as existing.
                        If m_arrExistingTables.Contains(TableName) Then m_arrExistingTables.Remove(TableName)
                        'Recreate the table
                        UpdateControlText(objLabel, "Creating Table " & TableName)
                        ' CreateTable rebuilds the table from this class's field definitions. The
                        ' reload below matches saved values by position, so the field order must
                        ' be the same as when the rows were exported.
                        CreateTable()
                        'Redump the data
                        iRet = 1
                        For Each szLine In arrLines
                            UpdateControlText(objLabel, "Exporting Record " & CType(iRet, String))
                            arrWork = szLine.Split(CType(Chr(&H1F), Char))
                            ' Each saved row is reopened and added on its own, which keeps one
                            ' failed Update from stopping the rest.
                            If Open("Select * From " & TableName & " WHERE ID=-1", False) Then
                                AddNew()
                                For i = 0 To FieldInfo.Items.Count - 1
                                    objField = FieldInfo.Item(i)
                                    szVal = arrWork(i)
                                    ' Key fields are skipped so the recreated table assigns new
                                    ' key values rather than taking the exported ones.
                                    If objField.Type <> cFieldInfo.enumdbFieldType.KeyField Then
                                        If objField.Type = cFieldInfo.enumdbFieldType.BitField Then
                                            If szVal = "1" Then
                                                Fields(objField.FieldName, Nothing) = True
                                            Else
                                                Fields(objField.FieldName, Nothing) = False
                                            End If
                                        Else
                                            Fields(objField.FieldName, Nothing) = szVal
                                        End If
                                    End If
                                Next
                                ' The counter rises for each row whose Update returns True, and
                                ' the final check needs it to equal the number of exported lines.
                                If Update() Then
                                    lErrorCount += 1
                                End If
                            End If
                            Close()
                            iRet += 1
                        Next
                    Else
                        UpdateControlText(objLabel, "Failed To Drop Table " & TableName)
                    End If
                End If
            End If
        End If

        ' When reloading, success means every exported line was written back. Export-only succeeds
        ' when at least one row was read; it does not depend on whether the file was written.
        If Not bExportOnly Then
            If arrLines.Count <> lErrorCount Then
                UpdateControlText(objLabel, "Export Failed")
                Return False
            End If
            UpdateControlText(objLabel, "Export OK " & CStr(lErrorCount) & " Records")
            Return True
        Else
            If arrLines.Count > 0 Then
                Return True
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Backs up the whole database to szAppPath plus the database name with ".Bak", then moves the
    ''' file to szPath plus szFileName with ".Bak". Returns True only if the backup runs and, when
    ''' the paths differ, the move succeeds.
    ''' </summary>
    Public Function BackupDatabase(ByVal szAppPath As String,
                                    ByVal szPath As String,
                                   ByVal szFileName As String) As Boolean
        Dim szSQL As String = String.Empty
        Dim bRetVal As Boolean = False
        Dim szBaseFile As String = szAppPath & DatabaseName & ".Bak"
        Dim szNewFile As String = szPath & szFileName & ".Bak"


        cUtilities.CreateFolder(szPath)
        ' The old backup is deleted first and the batch uses WITH FORMAT, so the file always holds
        ' only this backup and never an appended backup set.
        cUtilities.DeleteFile(szBaseFile)
        szSQL = szSQL & "USE " & DatabaseName & vbCrLf
        szSQL = szSQL & "BACKUP DATABASE " & DatabaseName & vbCrLf
        ' Single quotes in the path and database name are doubled because they are placed inside
        ' T-SQL string literals.
        szSQL = szSQL & "TO DISK = '" & Replace(szBaseFile, "'", "''") & "'" & vbCrLf
        szSQL = szSQL & "WITH FORMAT," & vbCrLf
        szSQL = szSQL & "MEDIANAME = '" & Replace(DatabaseName, "'", "''") & "_SQLBackups'," & vbCrLf
        szSQL = szSQL & "NAME = 'Full Backup of " & Replace(DatabaseName, "'", "''") & "';" & vbCrLf

        If Execute(szSQL, True) Then
            ' The comparison ignores case because Windows paths do; when source and target match,
            ' the backup already sits in place and no move is needed.
            If szBaseFile.ToLower <> szNewFile.ToLower Then
                'We now have to move the file to the new location
                If File.Exists(szBaseFile) Then
                    Try
                        bRetVal = cUtilities.MoveFileEx(szBaseFile, szNewFile)
                    Catch ex As Exception
                        bRetVal = False
                    End Try
                End If
            Else
                bRetVal = True
            End If
        End If

        Return bRetVal
    End Function
    ''' <summary>
    ''' Runs a repair sequence for a database the server has marked suspect. It resets its status,
    ''' switches to EMERGENCY mode so it can be checked, runs a plain CHECKDB, then repairs with
    ''' possible data loss and reopens it to all users.
    ''' </summary>
    Public Function FixSuspect() As Boolean
        Dim szSql As String = String.Empty
        szSql = szSql & "EXEC sp_resetstatus """ & DatabaseName & """;" & vbCrLf
        szSql = szSql & "ALTER DATABASE " & DatabaseName & " SET EMERGENCY" & vbCrLf
        szSql = szSql & "DBCC checkdb(""" & DatabaseName & """)" & vbCrLf
        ' REPAIR_ALLOW_DATA_LOSS requires single-user mode. WITH ROLLBACK IMMEDIATE ends other
        ' sessions at once, rolling back their open work, rather than waiting for them.
        szSql = szSql & "ALTER DATABASE " & DatabaseName & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE" & vbCrLf
        szSql = szSql & "DBCC CheckDB (""" & DatabaseName & """, REPAIR_ALLOW_DATA_LOSS)" & vbCrLf
        szSql = szSql & "ALTER DATABASE " & DatabaseName & " SET MULTI_USER"
        ' The batch goes through ExecuteNoneDatabase rather than Execute, since this batch takes
        ' the database itself into EMERGENCY and single-user mode.
        Return ExecuteNoneDatabase(szSql, True)
    End Function
    ''' <summary>
    ''' The same single-user repair as FixSuspect, without resetting status or using EMERGENCY mode;
    ''' the database is set back to MULTI_USER at the end of the batch.
    ''' </summary>
    Public Function CheckDB() As Boolean
        Dim szSql As String = String.Empty
        szSql = szSql & "ALTER DATABASE " & DatabaseName & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE" & vbCrLf
        szSql = szSql & "DBCC CheckDB (""" & DatabaseName & """, REPAIR_ALLOW_DATA_LOSS)" & vbCrLf
        szSql = szSql & "ALTER DATABASE " & DatabaseName & " SET MULTI_USER"
        Return ExecuteNoneDatabase(szSql, True)
    End Function
    ''' <summary>
    ''' Lets the transaction log be truncated and then shrinks the log file to 2 MB. It first
    ''' records the current recovery model, switches to SIMPLE and issues a CHECKPOINT so inactive
    ''' log space is freed, then restores the recorded model.
    ''' </summary>
    Public Function ShrinkLog() As Boolean
        Dim szSQL As String = String.Empty
        szSQL = szSQL & "USE " & DatabaseName & vbCrLf
        szSQL = szSQL & "DECLARE @rm NVARCHAR(60)" & vbCrLf
        szSQL = szSQL & "SELECT @rm = recovery_model_desc FROM sys.databases WHERE database_id = DB_ID()" & vbCrLf
        szSQL = szSQL & "ALTER DATABASE " & DatabaseName & " SET RECOVERY SIMPLE" & vbCrLf
        szSQL = szSQL & "CHECKPOINT" & vbCrLf
        ' The model is restored through dynamic SQL because ALTER DATABASE cannot take a variable
        ' for the recovery model.
        szSQL = szSQL & "EXEC ('ALTER DATABASE " & Replace(DatabaseName, "'", "''") & " SET RECOVERY ' + @rm)"
        ' The result of this first batch is not checked; only the shrink's result is returned.
        Execute(szSQL, True)
        ' The logical log file name depends on the backend: LocalDB uses the database name with
        ' "_Locallog", the others "_log". A shrink fails if that name does not match the
        ' database's real log file.
        If m_eDatabase = eDatabase.eLocalDB Then
            szSQL = String.Empty
            szSQL = szSQL & "DBCC SHRINKFILE(" & DatabaseName & "_Locallog, 2)"
        Else
            szSQL = String.Empty
            szSQL = szSQL & "DBCC SHRINKFILE(" & DatabaseName & "_log, 2)"
        End If
        Return Execute(szSQL, True)
    End Function
    ''' <summary>
    ''' Shrinks every file of the current database, data and log alike, one DBCC SHRINKFILE per
    ''' file_id from sys.database_files. No target size is given, so each file shrinks as far as the
    ''' server allows.
    ''' </summary>
    Public Function ShrinkDatabase() As Boolean
        Dim szSQL As String = String.Empty
        szSQL = szSQL & "USE " & DatabaseName & vbCrLf
        szSQL = szSQL & "DECLARE @fileid as INT" & vbCrLf
        szSQL = szSQL & "DECLARE @Command AS VARCHAR(200)" & vbCrLf
        szSQL = szSQL & "DECLARE file_cursor  CURSOR" & vbCrLf
        szSQL = szSQL & "FOR" & vbCrLf
        szSQL = szSQL & "SELECT file_id FROM sys.database_files" & vbCrLf
        szSQL = szSQL & "Open file_cursor" & vbCrLf
        szSQL = szSQL & "FETCH NEXT FROM file_cursor INTO @fileid" & vbCrLf
        szSQL = szSQL & "WHILE @@FETCH_STATUS <> -1" & vbCrLf
        szSQL = szSQL & "BEGIN" & vbCrLf
        szSQL = szSQL & "IF @@FETCH_STATUS <> -2" & vbCrLf
        szSQL = szSQL & "BEGIN" & vbCrLf
        szSQL = szSQL & "PRINT @fileid" & vbCrLf
        szSQL = szSQL & "SET @Command = 'DBCC SHRINKFILE (' + CAST(@fileid AS VARCHAR(10)) + ')'" & vbCrLf
        szSQL = szSQL & "EXEC (@Command);" & vbCrLf
        szSQL = szSQL & "End" & vbCrLf
        szSQL = szSQL & "FETCH NEXT FROM file_cursor INTO @fileid" & vbCrLf
        szSQL = szSQL & "End" & vbCrLf
        szSQL = szSQL & "Close file_cursor" & vbCrLf
        szSQL = szSQL & "DEALLOCATE file_cursor" & vbCrLf
        Return ExecuteWithTimeout(szSQL, 500)

    End Function
    ''' <summary>
    ''' Runs a T-SQL script file batch by batch, splitting it at lines that are exactly "GO". The
    ''' match is case-sensitive and a line with spaces around GO is not a separator.
    ''' </summary>
    Public Sub Execute_SqlScript(ByVal fileName As String)
        Dim objReader As StreamReader = Nothing
        Try
            objReader = cUtilities.OpenFileStreamReader(fileName)
            Dim objScript As StringBuilder
            Dim line As String
            Do
                objScript = New StringBuilder()
                Do
                    line = objReader.ReadLine()
                    ' A batch runs only when a GO line ends it. Text after the last GO reaches end
                    ' of file, leaves the loop here and is never executed.
                    If line = "GO" Or line Is Nothing Then
                        Exit Do
                    End If
                    objScript.Append(vbCrLf & line)
                Loop
                If line Is Nothing Then
                    Exit Do
                End If
                ' Each batch is run separately with Execute, and its result is ignored, so a
                ' failed batch does not stop the ones after it.
                Execute(objScript.ToString, True)
            Loop While (line IsNot Nothing)
        Catch ex As Exception
            ' Any exception, from opening the file or from a batch, ends the whole script run and
            ' is only logged with the current table name.
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & TableName)
        End Try
        cUtilities.CloseStreamReader(objReader)
    End Sub

#Region "DatabaseHasBeenCreated"
    Private m_bDatabaseWasCreated As Boolean
    Public ReadOnly Property DataBaseWasCreated() As Boolean
        Get
            Return m_bDatabaseWasCreated
        End Get
    End Property
#End Region
    ''' <summary>
    ''' The public name and the field differ: setting IgnoreUpdateCache True sets
    ''' m_bDontUpdateCache.
    ''' </summary>
    Public Property IgnoreUpdateCache() As Boolean
        Get
            Return m_bDontUpdateCache
        End Get
        Set(ByVal value As Boolean)
            m_bDontUpdateCache = value
        End Set
    End Property
    Public Shared ReadOnly Property ServerName() As String
        Get
            Return m_szServerName
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared counter, so every instance reports the same process-wide value.
    ''' </summary>
    Public ReadOnly Property OpenTables() As Long
        Get
            Return m_lOpenTableCount
        End Get
    End Property

    ''' <summary>
    ''' The default indexed property returns the provider string for the current backend.
    ''' bWantDataBase chooses between a connection to this database, using the normal user
    ''' credentials, and a server-level connection, using the SA credentials. Backends not listed,
    ''' including eNONE, yield an empty string.
    ''' </summary>
    Default Public ReadOnly Property ConnectionString(ByVal bWantDataBase As Boolean) As String
        Get
            Dim szOut As String = String.Empty
            Dim szSecurity As String = "Yes"
            Select Case m_eDatabase
                Case eDatabase.eSqlCompact
                    ' Compact keeps the .sdf file under the application folder in MSSQL\DATA,
                    ' named after the database; server and credential settings are not used.
                    szOut = "Data Source=" & m_szAppPath & "MSSQL\DATA\" & DatabaseName & ".sdf"
                Case eDatabase.eLocalDB
                    szSecurity = "Yes"
                    If Not m_bTrustedServer Then szSecurity = "No"
                    ' Getting this string rewrites the shared server name when it is empty or not
                    ' a "(localdb)" instance, so later ServerName reads return
                    ' "(localdb)\MSSQLLocalDB".
                    If ServerName.Length = 0 Then m_szServerName = "(localdb)\MSSQLLocalDB"
                    If Not ServerName.ToLower.StartsWith("(localdb)") Then m_szServerName = "(localdb)\MSSQLLocalDB"
                    szOut = "Server=" & ServerName
                    If bWantDataBase Then szOut = szOut & ";Database=" & DatabaseName
                    szOut = szOut & ";Trusted_Connection=" & szSecurity
                    szOut = szOut & ";MultipleActiveResultSets=True"
                    If bWantDataBase Then
                        ' A password is added only when a user name is also present, and each
                        ' value goes through QuoteConnValue before being placed in the string.
                        If m_szUser.Length > 0 Then szOut = szOut & ";User=" & QuoteConnValue(m_szUser)
                    Else
                        If m_szSAUser.Length > 0 Then szOut = szOut & ";User=" & QuoteConnValue(m_szSAUser)
                    End If
                    If bWantDataBase Then
                        If m_szUser.Length > 0 AndAlso m_szPass.Length > 0 Then szOut = szOut & ";Pwd=" & QuoteConnValue(m_szPass)
                    Else
                        If m_szSAUser.Length > 0 AndAlso m_szSAPassword.Length > 0 Then szOut = szOut & ";Pwd=" & QuoteConnValue(m_szSAPassword)
                    End If
                    ' When connecting to the database with no user and no password, Integrated
                    ' Security is added so Windows authentication is used.
                    If bWantDataBase AndAlso String.IsNullOrEmpty(m_szUser) AndAlso String.IsNullOrEmpty(m_szPass) Then szOut = szOut & ";Integrated Security=True" 'Only ever any local database
                Case eDatabase.eSQLServerFull
                    szSecurity = "Yes"
                    If ServerName.Length = 0 Then m_szServerName = "(local)\SQLEXPRESS"
                    If bWantDataBase Then
                        ' The trust flag depends on the target: m_bTrustedDatabase for a database
                        ' connection, m_bTrustedServer for a server-only one.
                        If Not m_bTrustedDatabase Then szSecurity = "No"
                    Else
                        If Not m_bTrustedServer Then szSecurity = "No"
                    End If
                    szOut = "Server=" & ServerName
                    If bWantDataBase Then szOut = szOut & ";Database=" & DatabaseName
                    szOut = szOut & ";Trusted_Connection=" & szSecurity
                    ' With defaults and no user, a database connection reads
                    ' "Server=(local)\SQLEXPRESS;Database=" plus the database name, then
                    ' ";Trusted_Connection=Yes;MultipleActiveResultSets=True;TrustServerCertificate=True;;Integrated
                    ' Security=True". The doubled semicolon comes from the trailing one here.
                    szOut = szOut & ";MultipleActiveResultSets=True;TrustServerCertificate=True;"
                    If bWantDataBase Then
                        If m_szUser.Length > 0 Then szOut = szOut & ";User=" & QuoteConnValue(m_szUser)
                    Else
                        If m_szSAUser.Length > 0 Then szOut = szOut & ";User=" & QuoteConnValue(m_szSAUser)
                    End If
                    If bWantDataBase Then
                        If m_szUser.Length > 0 AndAlso m_szPass.Length > 0 Then szOut = szOut & ";Pwd=" & QuoteConnValue(m_szPass)
                    Else
                        If m_szSAUser.Length > 0 AndAlso m_szSAPassword.Length > 0 Then szOut = szOut & ";Pwd=" & QuoteConnValue(m_szSAPassword)
                    End If
                    If bWantDataBase AndAlso String.IsNullOrEmpty(m_szUser) AndAlso String.IsNullOrEmpty(m_szPass) Then szOut = szOut & ";Integrated Security=True" 'Only ever any local database
                Case eDatabase.eAccess
                    ' Access goes through the ODBC .mdb driver with a file named after the
                    ' database in the application folder, logging in as Admin with an empty
                    ' password.
                    szOut = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" & m_szAppPath & DatabaseName & ".mdb;Uid=Admin;Pwd=;"
            End Select
            Return szOut
        End Get
    End Property

#Region "Error Functions and data"
    Private m_Error As ERROR_STRUCT

#End Region

    Private m_CollFields As cCollection
    Private m_bDontUpdateCache As Boolean

End Class
