' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: data adapter and command builder.
Namespace System.Data.SqlServerCe

    ''' <summary>
    ''' Fills a DataSet from a SELECT, with its schema (column types and sizes, primary key,
    ''' auto-increment identity), and writes the added, changed and deleted rows back through the
    ''' commands of a SqlCeCommandBuilder. After a row is added its identity column holds the number
    ''' the engine gave it.
    ''' </summary>
    Public Class SqlCeDataAdapter
        Implements IDisposable

        Private m_objAdapter As SqliteDataAdapter
        Private m_objBuilder As SqliteCommandBuilder
        Friend m_bBuildCommands As Boolean

        Public Sub New(ByVal szSelect As String, ByVal objConnection As SqlCeConnection)
            SelectCommand = New SqlCeCommand(szSelect, objConnection)
        End Sub

        Public Property SelectCommand() As SqlCeCommand

        Public Function Fill(ByVal ds As DataSet, ByVal szTable As String) As Integer
            Return Adapter().Fill(ds, szTable)
        End Function

        Public Function FillSchema(ByVal ds As DataSet, ByVal eType As SchemaType, ByVal szTable As String) As DataTable()
            Return Adapter().FillSchema(ds, eType, szTable)
        End Function

        Public Function Update(ByVal ds As DataSet, ByVal szTable As String) As Integer
            Return Adapter().Update(ds, szTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_objBuilder IsNot Nothing Then m_objBuilder.Dispose()
            If m_objAdapter IsNot Nothing Then m_objAdapter.Dispose()
            m_objBuilder = Nothing
            m_objAdapter = Nothing
        End Sub

        ''' <summary>
        ''' The SQLite adapter over SelectCommand, made at first use on the connection as it then
        ''' is. Once a SqlCeCommandBuilder is attached it also makes the INSERT, UPDATE and DELETE
        ''' commands; these find a row by its key alone.
        ''' </summary>
        Private Function Adapter() As SqliteDataAdapter
            If m_objAdapter Is Nothing Then
                m_objAdapter = New SqliteDataAdapter(SelectCommand.NewCommand())
                AddHandler m_objAdapter.RowUpdated, AddressOf OnRowUpdated
            End If
            If m_bBuildCommands AndAlso m_objBuilder Is Nothing Then
                m_objBuilder = New SqliteCommandBuilder(m_objAdapter)
                m_objBuilder.ConflictOption = ConflictOption.OverwriteChanges
            End If
            Return m_objAdapter
        End Function

        ''' <summary>
        ''' After a row is inserted its auto-increment column takes the identity the engine gave it.
        ''' </summary>
        Private Sub OnRowUpdated(ByVal sender As Object, ByVal e As Common.RowUpdatedEventArgs)
            If e.Status <> UpdateStatus.Continue OrElse e.StatementType <> StatementType.Insert Then Exit Sub
            For Each objColumn As DataColumn In e.Row.Table.Columns
                If objColumn.AutoIncrement Then
                    Dim bReadOnly As Boolean = objColumn.ReadOnly
                    objColumn.ReadOnly = False
                    e.Row(objColumn) = SqlCeSql.Scalar(m_objAdapter.SelectCommand.Connection, "SELECT last_insert_rowid()")
                    objColumn.ReadOnly = bReadOnly
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Makes the INSERT, UPDATE and DELETE commands of the SqlCeDataAdapter it is given.
    ''' </summary>
    Public Class SqlCeCommandBuilder
        Implements IDisposable

        Private m_objAdapter As SqlCeDataAdapter

        Public Sub New(ByVal objAdapter As SqlCeDataAdapter)
            m_objAdapter = objAdapter
            objAdapter.m_bBuildCommands = True
        End Sub

        Public ReadOnly Property DataAdapter() As SqlCeDataAdapter
            Get
                Return m_objAdapter
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_objAdapter IsNot Nothing Then m_objAdapter.m_bBuildCommands = False
            m_objAdapter = Nothing
        End Sub
    End Class

End Namespace
