' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: the engine that creates and repairs .sdf files.
Namespace System.Data.SqlServerCe

    ''' <summary>How SqlCeEngine.Repair treats damaged rows.</summary>
    Public Enum RepairOption
        DeleteCorruptedRows = 0
    End Enum

    ''' <summary>Creates and repairs the database file a connection string names.</summary>
    Public Class SqlCeEngine
        Implements IDisposable

        Private ReadOnly m_szConnectionString As String

        Public Sub New(ByVal szConnectionString As String)
            m_szConnectionString = szConnectionString
        End Sub

        ''' <summary>
        ''' Creates the empty database file; an existing file throws. Its folder must exist.
        ''' </summary>
        Public Sub CreateDatabase()
            Dim szFile As String = SqlCeConnection.DataSourceFile(m_szConnectionString)
            If File.Exists(szFile) Then Throw New InvalidOperationException("The database file already exists. [ Data Source = " & szFile & " ]")
            CreateFile(szFile).Dispose()
        End Sub

        ''' <summary>
        ''' Leaves a sound database in the file that szConnectionString names (Nothing: this
        ''' engine's). A sound file stays as it is. From a damaged one every table, index and
        ''' identity counter is carried into a new file with the rows that can still be read; the
        ''' others are left out (DeleteCorruptedRows). A file that is no database at all becomes an
        ''' empty one.
        ''' </summary>
        Public Sub Repair(ByVal szConnectionString As String, ByVal eOption As RepairOption)
            Dim szFile As String = SqlCeConnection.DataSourceFile(If(szConnectionString, m_szConnectionString))
            If Not File.Exists(szFile) Then Throw New InvalidOperationException("The database file cannot be found. Check the path to the database. [ Data Source = " & szFile & " ]")
            If IsSound(szFile) Then Exit Sub

            Dim szNewFile As String = szFile & ".repair"
            If File.Exists(szNewFile) Then File.Delete(szNewFile)
            Using objNew As SqliteConnection = CreateFile(szNewFile)
                ' The new file is a scratch copy until it is complete, so it is written without
                ' waiting for the disk.
                SqlCeSql.Scalar(objNew, "PRAGMA main.synchronous = OFF")
                SqlCeSql.Scalar(objNew, "PRAGMA main.journal_mode = MEMORY")
                Try
                    SqlCeSql.Scalar(objNew, "ATTACH DATABASE @p0 AS old", szFile)
                    CopyReadable(objNew)
                Catch ex As SqliteException
                    ' The file is no database: an empty one replaces it.
                End Try
            End Using
            File.Copy(szNewFile, szFile, True)
            File.Delete(szNewFile)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' Makes szFile a new, empty SQLite database and returns the open connection to it.
        ''' </summary>
        Private Shared Function CreateFile(ByVal szFile As String) As SqliteConnection
            Dim objConnection As SqliteConnection = SqlCeConnection.NewSqliteConnection(szFile, True)
            objConnection.Open()
            ' SQLite writes the file header only when something is written.
            SqlCeSql.Scalar(objConnection, "PRAGMA user_version = 1")
            Return objConnection
        End Function

        ''' <summary>
        ''' True when SQLite finds nothing wrong in szFile.
        ''' </summary>
        Private Shared Function IsSound(ByVal szFile As String) As Boolean
            Using objConnection As SqliteConnection = SqlCeConnection.NewSqliteConnection(szFile)
                Try
                    objConnection.Open()
                    Return CStr(SqlCeSql.Scalar(objConnection, "PRAGMA integrity_check")) = "ok"
                Catch ex As SqliteException
                    Return False
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Copies the tables with their readable rows, then the indexes and the identity counters,
        ''' from the attached database "old" into the main one of objNew. An index whose rows now
        ''' clash is left out.
        ''' </summary>
        Private Shared Sub CopyReadable(ByVal objNew As SqliteConnection)
            Dim colTables As New List(Of String())
            Try
                Using objCmd As SqliteCommand = SqlCeSql.Command(objNew, "SELECT type, name, sql FROM old.sqlite_master WHERE sql IS NOT NULL AND name NOT LIKE 'sqlite\_%' ESCAPE '\' ORDER BY type = 'index'")
                    Using objReader As SqliteDataReader = objCmd.ExecuteReader()
                        While objReader.Read()
                            colTables.Add(New String() {objReader.GetString(0), objReader.GetString(1), objReader.GetString(2)})
                        End While
                    End Using
                End Using
            Catch ex As SqliteException
                ' No schema can be read: the file is no database, and an empty one replaces it.
            End Try

            For Each arrItem As String() In colTables
                Try
                    SqlCeSql.Scalar(objNew, arrItem(2))
                Catch ex As SqliteException
                    Continue For
                End Try
                If arrItem(0) = "table" Then CopyRows(objNew, arrItem(1))
            Next
            Try
                SqlCeSql.Scalar(objNew, "UPDATE main.sqlite_sequence SET seq = max(seq, (SELECT o.seq FROM old.sqlite_sequence o WHERE o.name = main.sqlite_sequence.name)) WHERE name IN (SELECT name FROM old.sqlite_sequence)")
            Catch ex As SqliteException
                ' No table has an identity counter.
            End Try
        End Sub

        ''' <summary>
        ''' Copies the rows of szTable from "old" one by one, leaving out those that cannot be read.
        ''' When the scan of the table breaks off at a damaged page, every row number up to the
        ''' table's identity counter (or highest row number) is tried on its own, so the rows
        ''' behind the damage are kept too.
        ''' </summary>
        Private Shared Sub CopyRows(ByVal objNew As SqliteConnection, ByVal szTable As String)
            Dim colRowIDs As New HashSet(Of Long)
            Try
                colRowIDs.UnionWith(SqlCeSql.FirstColumn(objNew, "SELECT rowid FROM old.[" & szTable & "] NOT INDEXED").ConvertAll(AddressOf Convert.ToInt64))
            Catch ex As SqliteException
                Dim lLast As Long = 0
                For Each szSQL As String In New String() {"SELECT seq FROM old.sqlite_sequence WHERE name = @p0", "SELECT max(rowid) FROM old.[" & szTable & "]"}
                    Try
                        lLast = Math.Max(lLast, Convert.ToInt64(SqlCeSql.Scalar(objNew, szSQL, szTable)))
                    Catch exLast As Exception
                    End Try
                Next
                For lRowID As Long = 1 To lLast
                    colRowIDs.Add(lRowID)
                Next
            End Try
            ' Each row is its own statement, so a damaged one costs only itself.
            For Each lRowID As Long In colRowIDs
                Try
                    SqlCeSql.Scalar(objNew, "INSERT INTO main.[" & szTable & "] SELECT * FROM old.[" & szTable & "] WHERE rowid = @p0", lRowID)
                Catch ex As SqliteException
                End Try
            Next
        End Sub
    End Class

End Namespace
