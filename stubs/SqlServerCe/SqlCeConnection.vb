' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: the connection.
Namespace System.Data.SqlServerCe

    ''' <summary>
    ''' Connection to the .sdf file that the connection string names ("Data Source=...sdf"), opened
    ''' as a SQLite database.
    ''' </summary>
    Public Class SqlCeConnection
        Implements IDisposable

        Private m_szConnectionString As String = String.Empty
        Private m_objConnection As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal szConnectionString As String)
            ConnectionString = szConnectionString
        End Sub

        ''' <summary>
        ''' Can be set only while the connection is closed.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_szConnectionString
            End Get
            Set(ByVal value As String)
                If State <> ConnectionState.Closed Then Throw New InvalidOperationException("The ConnectionString property cannot be set while the connection is open.")
                m_szConnectionString = If(value, String.Empty)
            End Set
        End Property

        Public ReadOnly Property State() As ConnectionState
            Get
                If m_objConnection Is Nothing Then Return ConnectionState.Closed
                Return m_objConnection.State
            End Get
        End Property

        ''' <summary>
        ''' The open SQLite connection beneath; a closed connection throws, as Compact does when a
        ''' command runs on it.
        ''' </summary>
        Friend ReadOnly Property Inner() As SqliteConnection
            Get
                If State <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
                Return m_objConnection
            End Get
        End Property

        ''' <summary>
        ''' Opens the file; a missing file throws, and so does a damaged one, with the words "Run
        ''' the repair utility" that tell cRecordset to call SqlCeEngine.Repair.
        ''' </summary>
        Public Sub Open()
            If State <> ConnectionState.Closed Then Throw New InvalidOperationException("The connection is already open.")
            Dim szFile As String = DataSourceFile(m_szConnectionString)
            If Not File.Exists(szFile) Then Throw New InvalidOperationException("The database file cannot be found. Check the path to the database. [ Data Source = " & szFile & " ]")
            Dim objConnection As SqliteConnection = NewSqliteConnection(szFile)
            Try
                objConnection.Open()
                ' SQLite reads the file at the first statement, so a damaged file shows here.
                SqlCeSql.Scalar(objConnection, "SELECT COUNT(*) FROM sqlite_master")
                SqlCeSql.Scalar(objConnection, SqlCeSql.SchemaTablesView)
            Catch ex As SqliteException
                objConnection.Dispose()
                If ex.ErrorCode = SQLiteErrorCode.Corrupt OrElse ex.ErrorCode = SQLiteErrorCode.NotADatabase Then
                    Throw New InvalidOperationException("The database file may be corrupted. Run the repair utility to check the database file. [ Data Source = " & szFile & " ]", ex)
                End If
                Throw
            End Try
            m_objConnection = objConnection
        End Sub

        Public Sub Close()
            If m_objConnection IsNot Nothing Then
                m_objConnection.Dispose()
                m_objConnection = Nothing
            End If
        End Sub

        Public Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(String.Empty, Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>
        ''' The file that the "Data Source" key names, with the backslashes of a Windows path made
        ''' into this system's separator: "Data Source=/app/MSSQL\DATA\Epos.sdf" gives
        ''' "/app/MSSQL/DATA/Epos.sdf" on Linux.
        ''' </summary>
        Friend Shared Function DataSourceFile(ByVal szConnectionString As String) As String
            Dim objBuilder As New Common.DbConnectionStringBuilder()
            objBuilder.ConnectionString = szConnectionString
            Dim objFile As Object = Nothing
            If Not objBuilder.TryGetValue("Data Source", objFile) OrElse CStr(objFile).Length = 0 Then
                Throw New ArgumentException("The connection string names no Data Source.")
            End If
            Dim szFile As String = CStr(objFile)
            If Path.DirectorySeparatorChar <> "\"c Then szFile = szFile.Replace("\"c, Path.DirectorySeparatorChar)
            Return szFile
        End Function

        ''' <summary>
        ''' A closed SQLite connection to szFile. Unless bCreate is set, opening it fails when
        ''' szFile is missing, where SQLite would make an empty database.
        ''' </summary>
        Friend Shared Function NewSqliteConnection(ByVal szFile As String, Optional ByVal bCreate As Boolean = False) As SqliteConnection
            Dim objBuilder As New SqliteConnectionStringBuilder()
            objBuilder.DataSource = szFile
            objBuilder.FailIfMissing = Not bCreate
            Return New SqliteConnection(objBuilder.ConnectionString)
        End Function
    End Class

End Namespace
