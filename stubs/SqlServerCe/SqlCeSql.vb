' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: rewrites the statements
' that the compact branches of cRecordset send where SQLite reads them differently.
Namespace System.Data.SqlServerCe

    ''' <summary>
    ''' The SQL Server Compact forms that SQLite reads differently, turned into SQLite's: the identity
    ''' key column, SELECT TOP n, @@IDENTITY, INFORMATION_SCHEMA.TABLES, CLUSTERED indexes, DROP INDEX
    ''' ... ON, month-day-year date literals and case-insensitive text columns. ALTER COLUMN, which
    ''' SQLite lacks, rebuilds the table.
    ''' </summary>
    Friend Module SqlCeSql

        Private Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Private ReadOnly m_rxIdentityKey As New Regex("\b(?:BIG)?INT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s*PRIMARY\s+KEY(?:\s+(?:NON)?CLUSTERED)?", RX)
        Private ReadOnly m_rxTop As New Regex("^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s", RX)
        Private ReadOnly m_rxClustered As New Regex("\bCREATE\s+(UNIQUE\s+)?(?:NON)?CLUSTERED\s+INDEX\b", RX)
        Private ReadOnly m_rxDropIndexOn As New Regex("^\s*DROP\s+INDEX\s+(\S+)\s+ON\s+\S+\s*$", RX)
        Private ReadOnly m_rxDate As New Regex("'(\d{1,2})-(\d{1,2})-(\d{4})(?:\s+(\d{1,2}):(\d{2})(?::(\d{2}))?)?'")
        Private ReadOnly m_rxCreateTable As New Regex("^(\s*CREATE\s+TABLE\s+\S+\s*\()(.*)(\)\s*)$", RX)
        Private ReadOnly m_rxAddColumn As New Regex("^(\s*ALTER\s+TABLE\s+\S+\s+ADD\s+)(?!CONSTRAINT\b)(.*)$", RX)
        Private ReadOnly m_rxAlterColumn As New Regex("^\s*ALTER\s+TABLE\s+(\S+)\s+ALTER\s+COLUMN\s+(.+?)\s*$", RX)
        Private ReadOnly m_rxTextType As New Regex("^\s*\S+\s+(?:n?(?:var)?char|ntext)\b", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' The view that stands for INFORMATION_SCHEMA.TABLES on each connection: the user tables,
        ''' with TABLE_TYPE 'TABLE' and names compared without regard to case, as Compact does.
        ''' </summary>
        Friend Const SchemaTablesView As String = "CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_TABLES AS " &
            "SELECT name COLLATE NOCASE AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM main.sqlite_master " &
            "WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\'"

        ''' <summary>
        ''' Rewrites one statement for SQLite. Example: "SELECT TOP (1) D FROM T WHERE D > '3-5-2024'"
        ''' gives "SELECT D FROM T WHERE D > '2024-03-05 00:00:00' LIMIT 1".
        ''' </summary>
        Friend Function Rewrite(ByVal szSQL As String) As String
            If String.IsNullOrEmpty(szSQL) Then Return szSQL
            szSQL = Regex.Replace(szSQL, "\bINFORMATION_SCHEMA\.TABLES\b", "INFORMATION_SCHEMA_TABLES", RegexOptions.IgnoreCase)
            szSQL = Regex.Replace(szSQL, "@@IDENTITY\b", "last_insert_rowid()", RegexOptions.IgnoreCase)
            szSQL = m_rxDate.Replace(szSQL, AddressOf IsoDate)
            szSQL = m_rxIdentityKey.Replace(szSQL, "INTEGER PRIMARY KEY AUTOINCREMENT")
            szSQL = m_rxClustered.Replace(szSQL, "CREATE $1INDEX")
            szSQL = m_rxDropIndexOn.Replace(szSQL, "DROP INDEX $1")

            Dim objMatch As Match = m_rxTop.Match(szSQL)
            If objMatch.Success Then
                szSQL = objMatch.Groups(1).Value & szSQL.Substring(objMatch.Length).TrimEnd(" "c, ";"c, vbCr(0), vbLf(0)) & " LIMIT " & objMatch.Groups(2).Value
            End If

            objMatch = m_rxCreateTable.Match(szSQL)
            If objMatch.Success Then
                szSQL = objMatch.Groups(1).Value & String.Join(",", SplitColumns(objMatch.Groups(2).Value).ConvertAll(AddressOf NoCaseColumn)) & objMatch.Groups(3).Value
            Else
                objMatch = m_rxAddColumn.Match(szSQL)
                If objMatch.Success Then szSQL = objMatch.Groups(1).Value & NoCaseColumn(objMatch.Groups(2).Value)
            End If
            Return szSQL
        End Function

        ''' <summary>
        ''' A month-day-year literal such as '3-5-2024 9:05' as SQLite stores dates:
        ''' '2024-03-05 09:05:00'. Anything that is no date stays as it is.
        ''' </summary>
        Private Function IsoDate(ByVal objMatch As Match) As String
            Dim iPart(5) As Integer
            For i As Integer = 0 To 5
                If objMatch.Groups(i + 1).Success Then iPart(i) = CInt(objMatch.Groups(i + 1).Value)
            Next
            If iPart(2) < 1 OrElse iPart(0) < 1 OrElse iPart(0) > 12 OrElse iPart(1) < 1 OrElse iPart(1) > DateTime.DaysInMonth(iPart(2), iPart(0)) OrElse iPart(3) > 23 OrElse iPart(4) > 59 OrElse iPart(5) > 59 Then
                Return objMatch.Value
            End If
            Return "'" & New DateTime(iPart(2), iPart(0), iPart(1), iPart(3), iPart(4), iPart(5)).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' Compact compares text without regard to case, so a character column gets COLLATE
        ''' NOCASE: "Name nVARCHAR(50)" gives "Name nVARCHAR(50) COLLATE NOCASE".
        ''' </summary>
        Private Function NoCaseColumn(ByVal szColumn As String) As String
            If m_rxTextType.IsMatch(szColumn) AndAlso szColumn.IndexOf("COLLATE", StringComparison.OrdinalIgnoreCase) < 0 Then
                Return szColumn.TrimEnd() & " COLLATE NOCASE"
            End If
            Return szColumn
        End Function

        ''' <summary>
        ''' Splits a column list at the commas outside brackets: "A INT,B NUMERIC(10,2)" gives
        ''' "A INT" and "B NUMERIC(10,2)".
        ''' </summary>
        Private Function SplitColumns(ByVal szColumns As String) As List(Of String)
            Dim colResult As New List(Of String)
            Dim iDepth As Integer = 0
            Dim iStart As Integer = 0
            For i As Integer = 0 To szColumns.Length - 1
                Select Case szColumns.Chars(i)
                    Case "("c
                        iDepth += 1
                    Case ")"c
                        iDepth -= 1
                    Case ","c
                        If iDepth = 0 Then
                            colResult.Add(szColumns.Substring(iStart, i - iStart))
                            iStart = i + 1
                        End If
                End Select
            Next
            colResult.Add(szColumns.Substring(iStart))
            Return colResult
        End Function

        ''' <summary>
        ''' The first word of a column definition without its brackets or quotes: "[Name] nCHAR(8)"
        ''' gives "Name".
        ''' </summary>
        Private Function ColumnName(ByVal szColumn As String) As String
            Return szColumn.Trim().Split(" "c, vbTab(0), vbCr(0), vbLf(0))(0).Trim("["c, "]"c, """"c, "`"c)
        End Function

        ''' <summary>
        ''' Runs ALTER TABLE t ALTER COLUMN when the statement is one, and returns True then. SQLite
        ''' cannot change a column, so the table is built anew with the new column definition, its
        ''' rows copied (converted to the new type as far as SQLite can), its indexes made again and
        ''' its identity counter kept.
        ''' </summary>
        Friend Function TryAlterColumn(ByVal objConnection As SqliteConnection, ByVal szSQL As String) As Boolean
            Dim objMatch As Match = m_rxAlterColumn.Match(If(szSQL, String.Empty))
            If Not objMatch.Success Then Return False

            Dim szTable As String = objMatch.Groups(1).Value.Trim("["c, "]"c, """"c, "`"c)
            Dim szColumn As String = objMatch.Groups(2).Value
            Dim szCreate As String = TryCast(Scalar(objConnection, "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", szTable), String)
            If szCreate Is Nothing Then Throw New SqliteException("The specified table does not exist. [ " & szTable & " ]")

            Dim iOpen As Integer = szCreate.IndexOf("("c)
            Dim iClose As Integer = szCreate.LastIndexOf(")"c)
            Dim colColumns As List(Of String) = SplitColumns(szCreate.Substring(iOpen + 1, iClose - iOpen - 1))
            Dim iIndex As Integer = colColumns.FindIndex(Function(szDef) String.Equals(ColumnName(szDef), ColumnName(szColumn), StringComparison.OrdinalIgnoreCase))
            If iIndex < 0 Then Throw New SqliteException("The column name is not valid. [ Column name = " & ColumnName(szColumn) & " ]")
            colColumns(iIndex) = NoCaseColumn(szColumn)

            Dim colIndexes As List(Of Object) = FirstColumn(objConnection, "SELECT sql FROM sqlite_master WHERE type = 'index' AND sql IS NOT NULL AND tbl_name = @p0 COLLATE NOCASE", szTable)
            Dim objSeq As Object = Scalar(objConnection, "SELECT seq FROM sqlite_sequence WHERE name = @p0 COLLATE NOCASE", szTable)

            Dim szNew As String = "ce_alter_" & szTable
            Using objTrans As SqliteTransaction = objConnection.BeginTransaction()
                Scalar(objConnection, "CREATE TABLE [" & szNew & "] (" & String.Join(",", colColumns) & ")")
                Scalar(objConnection, "INSERT INTO [" & szNew & "] SELECT * FROM [" & szTable & "]")
                Scalar(objConnection, "DROP TABLE [" & szTable & "]")
                Scalar(objConnection, "ALTER TABLE [" & szNew & "] RENAME TO [" & szTable & "]")
                If objSeq IsNot Nothing Then Scalar(objConnection, "UPDATE sqlite_sequence SET seq = max(seq, @p0) WHERE name = @p1", objSeq, szTable)
                For Each szIndex As String In colIndexes
                    Scalar(objConnection, szIndex)
                Next
                objTrans.Commit()
            End Using
            Return True
        End Function

        ''' <summary>
        ''' A command on objConnection whose values are bound as @p0, @p1 ...
        ''' </summary>
        Friend Function Command(ByVal objConnection As SqliteConnection, ByVal szSQL As String, ByVal ParamArray arrValues() As Object) As SqliteCommand
            Dim objCmd As SqliteCommand = objConnection.CreateCommand()
            objCmd.CommandText = szSQL
            For i As Integer = 0 To arrValues.Length - 1
                objCmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            Return objCmd
        End Function

        ''' <summary>
        ''' The first value of every row that szSQL, with its values bound as @p0, @p1 ..., returns.
        ''' </summary>
        Friend Function FirstColumn(ByVal objConnection As SqliteConnection, ByVal szSQL As String, ByVal ParamArray arrValues() As Object) As List(Of Object)
            Dim colResult As New List(Of Object)
            Using objCmd As SqliteCommand = Command(objConnection, szSQL, arrValues)
                Using objReader As SqliteDataReader = objCmd.ExecuteReader()
                    While objReader.Read()
                        colResult.Add(objReader.GetValue(0))
                    End While
                End Using
            End Using
            Return colResult
        End Function

        ''' <summary>
        ''' Runs szSQL with its values bound as @p0, @p1 ... and returns the first value, or Nothing
        ''' when no row comes back.
        ''' </summary>
        Friend Function Scalar(ByVal objConnection As SqliteConnection, ByVal szSQL As String, ByVal ParamArray arrValues() As Object) As Object
            Using objCmd As SqliteCommand = Command(objConnection, szSQL, arrValues)
                Return objCmd.ExecuteScalar()
            End Using
        End Function

    End Module

End Namespace
