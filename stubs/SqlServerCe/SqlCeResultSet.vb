' Stands in for SQL Server Compact (System.Data.SqlServerCe) over SQLite: result sets and updatable records.
Namespace System.Data.SqlServerCe

    ''' <summary>
    ''' The rows of a table or query, read as a SqlCeDataReader. An updatable one (opened with
    ''' ResultSetOptions.Updatable) also takes new rows through CreateRecord and Insert.
    ''' </summary>
    Public Class SqlCeResultSet
        Inherits SqlCeDataReader

        Private ReadOnly m_szTable As String
        Private ReadOnly m_arrColumns() As String

        Friend Sub New(ByVal objCommand As SqliteCommand, ByVal bUpdatable As Boolean)
            MyBase.New(objCommand)
            If Not bUpdatable Then Exit Sub
            ' The table is the one the columns come from, as the reader's schema tells.
            Dim objSchema As DataTable = GetSchemaTable()
            ReDim m_arrColumns(objSchema.Rows.Count - 1)
            For i As Integer = 0 To m_arrColumns.Length - 1
                m_arrColumns(i) = CStr(objSchema.Rows(i)("BaseColumnName"))
                If m_szTable Is Nothing Then m_szTable = TryCast(objSchema.Rows(i)("BaseTableName"), String)
            Next
        End Sub

        ''' <summary>
        ''' An empty row with this result set's columns, to fill and hand to Insert.
        ''' </summary>
        Public Function CreateRecord() As SqlCeUpdatableRecord
            If String.IsNullOrEmpty(m_szTable) Then Throw New InvalidOperationException("The result set is not updatable.")
            Return New SqlCeUpdatableRecord(m_arrColumns.Length)
        End Function

        ''' <summary>
        ''' Adds objRecord as a new row. Columns it leaves unset take their default, so an identity
        ''' key left unset is numbered by the engine.
        ''' </summary>
        Public Sub Insert(ByVal objRecord As SqlCeUpdatableRecord)
            If String.IsNullOrEmpty(m_szTable) Then Throw New InvalidOperationException("The result set is not updatable.")
            Dim colNames As New List(Of String)
            Dim colParams As New List(Of String)
            Dim colValues As New List(Of Object)
            For i As Integer = 0 To m_arrColumns.Length - 1
                If objRecord.IsSet(i) Then
                    colNames.Add("[" & m_arrColumns(i) & "]")
                    colParams.Add("@p" & colValues.Count)
                    colValues.Add(objRecord(i))
                End If
            Next
            Dim szSQL As String = "INSERT INTO [" & m_szTable & "] DEFAULT VALUES"
            If colNames.Count > 0 Then
                szSQL = "INSERT INTO [" & m_szTable & "] (" & String.Join(",", colNames) & ") VALUES (" &
                    String.Join(",", colParams) & ")"
            End If
            Using objCmd As SqliteCommand = SqlCeSql.Command(Connection, szSQL, colValues.ToArray())
                objCmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' A row to be added through SqlCeResultSet.Insert. Ordinals count the result set's columns
    ''' from 0; a column that was never set is left out of the insert.
    ''' </summary>
    Public Class SqlCeUpdatableRecord

        Private ReadOnly m_arrValues() As Object
        Private ReadOnly m_arrSet() As Boolean

        Friend Sub New(ByVal iColumns As Integer)
            ReDim m_arrValues(iColumns - 1)
            ReDim m_arrSet(iColumns - 1)
        End Sub

        Friend Function IsSet(ByVal iIndex As Integer) As Boolean
            Return m_arrSet(iIndex)
        End Function

        Default Public Property Item(ByVal iIndex As Integer) As Object
            Get
                Return If(m_arrSet(iIndex), m_arrValues(iIndex), DBNull.Value)
            End Get
            Set(ByVal value As Object)
                m_arrValues(iIndex) = If(value, DBNull.Value)
                m_arrSet(iIndex) = True
            End Set
        End Property

        Public Sub SetValue(ByVal iIndex As Integer, ByVal objValue As Object)
            Me(iIndex) = objValue
        End Sub

        Public Sub SetBoolean(ByVal iIndex As Integer, ByVal bValue As Boolean)
            Me(iIndex) = bValue
        End Sub

        Public Sub SetDecimal(ByVal iIndex As Integer, ByVal nValue As Decimal)
            Me(iIndex) = nValue
        End Sub

        Public Sub SetString(ByVal iIndex As Integer, ByVal szValue As String)
            Me(iIndex) = szValue
        End Sub

        Public Sub SetDateTime(ByVal iIndex As Integer, ByVal dtValue As DateTime)
            Me(iIndex) = dtValue
        End Sub

        ''' <summary>
        ''' Writes iLength characters of arrBuffer, from iBufferOffset on, into the column's text at
        ''' lFieldOffset, keeping the text before it.
        ''' </summary>
        Public Sub SetChars(ByVal iIndex As Integer, ByVal lFieldOffset As Long, ByVal arrBuffer As Char(), ByVal iBufferOffset As Integer, ByVal iLength As Integer)
            Dim szOld As String = TryCast(m_arrValues(iIndex), String)
            If szOld Is Nothing OrElse Not m_arrSet(iIndex) Then szOld = String.Empty
            Me(iIndex) = szOld.PadRight(CInt(lFieldOffset)).Substring(0, CInt(lFieldOffset)) & New String(arrBuffer, iBufferOffset, iLength)
        End Sub
    End Class

End Namespace
