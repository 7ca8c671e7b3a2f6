' Wraps an ODBC DataSet as a cursor-style recordset: Open fills a DataTable with schema over one
' shared static connection, the default Fields property reads and writes the current row, MoveNext
' advances it and EOF marks the end. Writes go Edit or AddNew, then field assignments, then
' Update, which truncates strings to column length, saves through a command builder and fetches a
' new row's identity via GetID. The constructor builds an Access or SQL Server connection string,
' yet all instances open and reuse the same connection. m_lID tracks row state: -1 for a new or
' absent row, -99 when no ID could be read or the set is closed.
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Public Class cPelviVioRecordSet
    Private m_szConnStr As String = String.Empty
    Private m_objCommandBuilder As OdbcCommandBuilder = Nothing
    Private m_objDataAdaptor As OdbcDataAdapter = Nothing
    Private m_objDataSet As DataSet = Nothing
    Private m_objDataTable As DataTable = Nothing
    Private m_objDataRow As DataRow = Nothing
    Private m_szOwnerName As String = String.Empty
    ''' <summary>
    ''' Starts True so a recordset that was never opened reports no rows.
    ''' </summary>
    Private m_EOF As Boolean = True
    ''' <summary>
    ''' Row state read by Edit, Update and MoveNext: -1 means the current row is new or there is
    ''' none, -99 means its ID column couldn't be read or the set was closed, and any other value is
    ''' the row's ID.
    ''' </summary>
    Private m_lID As Long = -1
    ''' <summary>
    ''' Zero-based index of the current row in m_objDataTable, -1 when the set is empty or closed.
    ''' </summary>
    Private m_lRecPos As Long = -1
    Private m_szLastError As String = String.Empty
    Private m_eDataBaseType As enumDbTypes = enumDbTypes.eACCESS
    ''' <summary>
    ''' Shared by every instance, so recordsets reuse a single ODBC connection, and the shared
    ''' CloseConnection closes it for all of them.
    ''' </summary>
    Private Shared m_connection As OdbcConnection = New OdbcConnection
    Private m_szDBLocation As String = String.Empty
    Private m_szDBUser As String = String.Empty
    Private m_szDBPass As String = String.Empty
    ''' <summary>
    ''' When set, Open drops and reopens the shared connection and Close drops it again;
    ''' NextControlRef's helper recordset passes False so the caller's connection stays open.
    ''' </summary>
    Private m_bCloseConnectionOnClose As Boolean = False
    Public Enum enumControlType
        eLedger = 1
    End Enum
    Public ReadOnly Property GetLastError() As String
        Get
            Return m_szLastError
        End Get
    End Property
    Public Enum enumDbTypes
        eACCESS = 1
        eSQLServer
    End Enum
    ''' <summary>
    ''' Prefixes the owner name only for SQL Server, e.g. owner "dbo" and "Control" give
    ''' "dbo.Control"; with Access or no owner the name is returned unchanged.
    ''' </summary>
    Private Function MakeTable(ByVal szTable As String) As String
        If m_eDataBaseType = enumDbTypes.eSQLServer Then
            If m_szOwnerName.Length > 0 Then
                MakeTable = m_szOwnerName & "." & szTable
            Else
                MakeTable = szTable
            End If
        Else
            MakeTable = szTable
        End If
    End Function
    ''' <summary>
    ''' Returns the largest value of szField, optionally filtered by a raw WHERE fragment. Returns 0
    ''' when the connection can't open, the query fails, or MAX yields NULL because no rows match.
    ''' </summary>
    Public Function MaxNo(ByVal szTable As String, ByVal szField As String, ByVal szWhereClause As String) As Long
        Dim lRetVal As Long = 0
        Dim objCommand As OdbcCommand
        Dim objReader As OdbcDataReader = Nothing
        Dim szSQL As String
        szSQL = "Select MAX(" & szField & ") From " & MakeTable(szTable)
        If szWhereClause <> "" Then
            szSQL = szSQL & " WHERE " & szWhereClause
        End If
        If OpenConnection(5) = False Then
            Return 0
        End If
        objCommand = New OdbcCommand(szSQL, m_connection)
        Try
            ' A failed query leaves the reader Nothing, which skips straight to disposing the
            ' command and returning 0.
            objReader = objCommand.ExecuteReader()
        Catch ex As Exception
            objReader = Nothing
        End Try
        If Not objReader Is Nothing Then
            If objReader.Read Then
                If objReader.GetValue(0) Is DBNull.Value Then
                    lRetVal = 0
                Else
                    ' CLng accepts any numeric MAX result, e.g. a Double 12.0 becomes 12.
                    lRetVal = CLng(objReader.GetValue(0))
                End If
            End If
            objReader.Close()
            objReader.Dispose()
            objReader = Nothing
        End If
        objCommand.Dispose()
        objCommand = Nothing
        Return lRetVal
    End Function
    ''' <summary>
    ''' Hands out sequence numbers from the Control row for the sequence type: reads NextNo, stores
    ''' NextNo + 1 and returns the old value, e.g. NextNo 7 returns 7 and leaves 8. With no row yet
    ''' it inserts one holding 2 and returns 1; if the query can't open, 1 is returned and nothing
    ''' is written.
    ''' </summary>
    Public Function NextControlRef(ByVal eControlType As enumControlType) As Long
        ' Passes False for close-on-close so closing this helper does not close the shared
        ' connection the caller may still be using.
        Dim objRs As New cPelviVioRecordSet(m_szDBLocation, m_szDBUser, m_szDBPass, m_szOwnerName, False)
        ' Copies this instance's connection string, which may have been set after construction,
        ' instead of the one rebuilt from the same location.
        objRs.ConnectionString = ConnectionString
        Dim szSeqType As String = String.Empty
        Dim lNextVal As Long = 1
        Select Case eControlType
            Case enumControlType.eLedger
                szSeqType = "Ledger"
        End Select
        If objRs.Open("Select * From Control Where SeqType='" & szSeqType & "'") Then
            If Not objRs.EOF Then
                ' Edit only begins editing when the row has an ID; Update below then saves the
                ' changed NextNo.
                objRs.Edit()
                lNextVal = objRs("NextNo")
            Else
                ' lNextVal stays at 1 on this path, so the new row starts with NextNo 2.
                objRs.AddNew()
                objRs("SeqType") = szSeqType
            End If
            objRs("NextNo") = lNextVal + 1
            objRs.Update()
        End If
        objRs.Close() : objRs = Nothing

        Return lNextVal
    End Function
    Public ReadOnly Property EOF() As Boolean
        Get
            Return m_EOF
        End Get
    End Property
    Public Property ConnectionString() As String
        Get
            Return m_szConnStr
        End Get
        Set(ByVal value As String)
            m_szConnStr = value
        End Set
    End Property
    ''' <summary>
    ''' Default property, so rs("Name") reads or writes the current row. Reading returns Nothing
    ''' when there is no current row or no such column; DBNull becomes a typed blank (empty string,
    ''' False, 12/30/1899, 0.0 for Double and Decimal, integer 0 for most others) and strings are
    ''' right-trimmed.
    ''' </summary>
    Default Public Property Fields(ByVal FieldName As String, Optional ByVal objNullDefault As Object = Nothing) As Object
        Get
            Dim objData As Object = Nothing
            If Not m_objDataRow Is Nothing Then
                Try
                    objData = m_objDataRow(FieldName)
                Catch ex As Exception
                    objData = Nothing
                End Try
            End If
            If Not objData Is Nothing Then
                If IsDBNull(objData) Then
                    Select Case Type.GetTypeCode(m_objDataTable.Columns(FieldName).DataType)
                        Case TypeCode.Byte
                        Case TypeCode.String
                            objData = String.Empty
                        Case TypeCode.Boolean
                            objData = False
                        Case TypeCode.DateTime
                            objData = #12/30/1899#
                        Case TypeCode.Double
                            objData = 0.0
                        Case TypeCode.Decimal
                            objData = 0.0
                        Case Else
                            objData = 0
                    End Select
                Else : If TypeOf (objData) Is String Then
                        ' Right-trimming removes padding from fixed-width character columns, e.g.
                        ' "Ledger    " reads as "Ledger".
                        objData = RTrim(objData)
                    End If
                End If
            End If
            Return objData
        End Get
        Set(ByVal value As Object)
            ' Assigning Nothing stores DBNull, so a column can be cleared to NULL.
            If value Is Nothing Then
                m_objDataRow(FieldName) = System.DBNull.Value
                Return
            End If
            Dim iLen As Integer = 0
            ' String columns with a positive MaxLength, known from FillSchema, are cut to fit,
            ' e.g. MaxLength 5 turns "Ledger" into "Ledge"; any error while checking is ignored
            ' and the value is still assigned.
            Try
                If m_objDataRow.Table.Columns(FieldName).DataType Is GetType(String) Then
                    iLen = m_objDataRow.Table.Columns(FieldName).MaxLength
                End If
                If iLen > 0 Then
                    Dim szData As String = CStr(value)
                    Dim iStrLen As Integer = szData.Length
                    If iStrLen > iLen Then
                        szData = Mid(szData, 1, iLen)
                        value = szData
                    End If
                End If
            Catch ex As Exception
                'Do nothing 
            End Try
            ' Throws when there is no current row, since m_objDataRow is only set by Open,
            ' MoveNext or AddNew.
            m_objDataRow(FieldName) = value
        End Set
    End Property
    ''' <summary>
    ''' Shared, so it closes the one connection all instances use; errors while closing are
    ''' swallowed.
    ''' </summary>
    Public Shared Sub CloseConnection()
        If Not m_connection Is Nothing Then
            If m_connection.State = ConnectionState.Open Then
                Try
                    m_connection.Close()
                Catch ex As Exception
                    'Do nothing 
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the shared connection unless it is already open, making up to iMaxTrys attempts
    ''' (values below 1 count as 1) with a 6-second connection timeout and 200 ms pauses between
    ''' attempts. An open connection is reused as is, even if another instance's string opened it.
    ''' Returns False without trying when no connection string was built, leaving the last open
    ''' error in m_szLastError.
    ''' </summary>
    Public Function OpenConnection(Optional ByVal iMaxTrys As Integer = 5) As Boolean
        Dim iC As Integer = 0
        If m_szConnStr.Length = 0 Then
            Return False
        End If
        If iMaxTrys < 1 Then
            iMaxTrys = 1
        End If

        If Not m_connection.State = ConnectionState.Open Then
            For iC = 1 To iMaxTrys
                Try
                    ' Each attempt first closes the connection, since its connection string can
                    ' only be changed while closed.
                    m_connection.Close()
                Catch ex As Exception
                    'Do nothing 
                End Try
                Try
                    m_connection.ConnectionString = m_szConnStr
                Catch ex As Exception
                    'Do nothing 
                End Try
                Try
                    m_connection.ConnectionTimeout = 6
                Catch ex As Exception
                    'Do nothing 
                End Try
                Try
                    m_connection.Open()
                Catch ex As Exception
                    m_szLastError = ex.Message
                End Try
                If m_connection.State = ConnectionState.Open Then
                    m_szLastError = String.Empty
                    Exit For
                End If
                ' No pause follows the last attempt, so 5 tries wait at most 800 ms in total on
                ' top of the time each Open takes.
                If Not iC = iMaxTrys Then
                    System.Threading.Thread.Sleep(200)
                End If
            Next
        End If
        If Not m_connection.State = ConnectionState.Open Then
            Return False
        End If
        m_szLastError = String.Empty
        Return True
    End Function
    ''' <summary>
    ''' Runs szSql and positions on the first row, returning False and closing the set on any error,
    ''' with the message in GetLastError. The schema is read before the data so string columns carry
    ''' the MaxLength that the truncation in Fields and Update relies on.
    ''' </summary>
    Public Function Open(ByVal szSql As String) As Boolean
        Dim bError As Boolean
        m_szLastError = String.Empty
        ' With close-on-close set, each Open starts from a fresh connection.
        If m_bCloseConnectionOnClose Then
            CloseConnection()
        End If
        If OpenConnection(5) = False Then
            Return False
        End If
        bError = False
        If Not m_objDataAdaptor Is Nothing Then
            m_objDataAdaptor.Dispose()
        End If
        If Not m_objCommandBuilder Is Nothing Then
            m_objCommandBuilder.Dispose()
        End If
        If Not m_objDataSet Is Nothing Then
        End If
        If Not m_objDataTable Is Nothing Then
        End If
        If m_szOwnerName.Length > 0 Then
            If m_eDataBaseType = enumDbTypes.eSQLServer Then
                Dim iPos As Integer = -1
                ' The owner goes after the first "from" found case-insensitively, assuming one
                ' space follows it: in "Select * From Control" with owner "dbo", "from" sits at
                ' index 9, the insert goes at 14, giving "Select * From dbo.Control".
                iPos = szSql.ToLower.IndexOf("from")
                If iPos > -1 Then
                    szSql = szSql.Insert(iPos + 5, m_szOwnerName & ".")
                End If
            End If
        End If

        m_objDataAdaptor = New OdbcDataAdapter(szSql, m_connection)
        ' The command builder supplies the insert, update and delete statements that
        ' m_objDataAdaptor.Update uses in Update.
        m_objCommandBuilder = New OdbcCommandBuilder(m_objDataAdaptor)
        m_objDataSet = New DataSet

        Try
            m_objDataAdaptor.FillSchema(m_objDataSet, SchemaType.Source)
        Catch ex As OdbcException
            bError = True
            m_szLastError = ex.Message
        End Try
        If Not bError Then
            ' Constraints are switched off so filling rows cannot fail on keys or nulls taken from
            ' the schema.
            m_objDataSet.EnforceConstraints = False

            Try
                m_objDataAdaptor.Fill(m_objDataSet)
            Catch ex As Exception
                m_szLastError = ex.Message
                bError = True
            End Try
        End If
        If Not bError Then
            m_objDataTable = m_objDataSet.Tables(0)

            If m_objDataTable.Rows.Count = 0 Then
                m_objDataRow = Nothing
                m_lID = -1
                m_EOF = True
                m_lRecPos = -1
            Else
                m_lRecPos = 0
                m_objDataRow = m_objDataTable.Rows(m_lRecPos)
                Try
                    ' A row without a readable ID column gets -99, which Update refuses with "ID
                    ' Error".
                    m_lID = m_objDataRow("ID")
                Catch ex As Exception
                    m_lID = -99
                End Try
                m_EOF = False
            End If
        End If

        ' Close clears everything, so a failed Open leaves EOF True and m_lID at -99.
        If bError Then Close()

        Open = Not bError
    End Function
    ''' <summary>
    ''' Returns False only when m_lID is -1, a new row or an empty set; otherwise begins an edit on
    ''' the current row.
    ''' </summary>
    Public Function Edit() As Boolean
        If Not m_lID = -1 Then
            m_objDataRow.BeginEdit()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Creates a detached row with the table's columns; it joins the table only when Update adds
    ''' it, and m_lID -1 marks it for insert.
    ''' </summary>
    Public Sub AddNew()
        If Not m_objDataTable Is Nothing Then
            m_objDataRow = m_objDataTable.NewRow()
        End If
        m_lID = -1
    End Sub
    ''' <summary>
    ''' Moving past the last row sets EOF and m_lID -1 but keeps m_lRecPos on the last index and
    ''' m_objDataRow on that row, so further calls stay at EOF.
    ''' </summary>
    Public Sub MoveNext()
        If Not m_objDataTable Is Nothing Then
            m_lRecPos += 1
            If m_lRecPos > (m_objDataTable.Rows.Count - 1) Then
                m_lID = -1
                m_EOF = True
                m_lRecPos -= 1
            Else
                m_objDataRow = m_objDataTable.Rows(m_lRecPos)

                Try
                    m_lID = m_objDataRow("ID")
                Catch ex As Exception
                    m_lID = -99
                End Try
                m_EOF = False
            End If
        Else
            m_EOF = True
        End If
    End Sub
    ''' <summary>
    ''' Releases the adapter, builder and data and sets m_lID to -99, so Update after Close fails
    ''' with "ID Error" until Open runs again.
    ''' </summary>
    Public Sub Close()
        If Not m_objDataAdaptor Is Nothing Then
            m_objDataAdaptor.Dispose()
            m_objDataAdaptor = Nothing
        End If
        If Not m_objCommandBuilder Is Nothing Then
            m_objCommandBuilder.Dispose()
            m_objCommandBuilder = Nothing
        End If
        If Not m_objDataSet Is Nothing Then
            m_objDataSet.Clear()
            m_objDataSet.Dispose()
            m_objDataSet = Nothing
        End If
        If Not m_objDataTable Is Nothing Then
            m_objDataTable.Clear()
            m_objDataTable.Dispose()
            m_objDataTable = Nothing
        End If
        If Not m_objDataRow Is Nothing Then
            m_objDataRow = Nothing
        End If
        m_lID = -99
        m_lRecPos = -1
        m_EOF = True
        If m_bCloseConnectionOnClose Then
            CloseConnection()
        End If
    End Sub
    ''' <summary>
    ''' Saves the current row: strings are first cut to their column MaxLength, then an existing row
    ''' ends its edit or a new row (m_lID -1) is added to the table, and the adapter writes all
    ''' pending changes. A new row's m_lID then becomes the identity from GetID. Returns False with
    ''' the message in GetLastError; m_lID -99 is refused before anything is sent.
    ''' </summary>
    Public Overridable Function Update() As Boolean
        Dim bError As Boolean = False
        m_szLastError = String.Empty

        'Truncate all fields to Length 
        Dim iLen As Integer = 0
        If Not (m_objDataRow Is Nothing) Then
            If Not (m_objDataRow.Table Is Nothing) Then
                If Not (m_objDataRow.Table.Columns Is Nothing) Then
                    Dim coldata As DataColumn
                    ' Each column is checked separately and an error skips only that column, e.g.
                    ' a 60-character value in a 50-character column is saved as its first 50
                    ' characters.
                    For Each coldata In m_objDataRow.Table.Columns
                        Try
                            If coldata.DataType Is GetType(String) Then
                                iLen = coldata.MaxLength
                            Else
                                iLen = 0
                            End If

                            If iLen > 0 Then
                                If Not m_objDataRow.Item(coldata.ColumnName) Is DBNull.Value Then
                                    Dim szData As String = m_objDataRow.Item(coldata.ColumnName)
                                    Dim iStrLen As Integer = szData.Length
                                    If iStrLen > iLen Then
                                        szData = Mid(szData, 1, iLen)
                                        m_objDataRow.Item(coldata.ColumnName) = szData
                                    End If
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If
            End If
        End If
        If m_lID = -99 Then
            bError = True
            m_szLastError = "ID Error"
        Else
            If Not m_lID = -1 Then
                m_objDataRow.EndEdit()
            Else
                Try
                    ' Only a missing table or row is caught here; other errors from Rows.Add
                    ' propagate to the caller.
                    m_objDataTable.Rows.Add(m_objDataRow)
                Catch ex As System.NullReferenceException
                    bError = True
                    m_szLastError = ex.Message
                End Try
            End If

            If bError = False Then
                Try
                    m_objDataAdaptor.Update(m_objDataSet)
                    If m_lID = -1 Then
                        ' Reads the identity straight after the insert on the same shared
                        ' connection, since @@IDENTITY reports the last value generated on that
                        ' connection.
                        m_lID = GetID()
                    End If
                Catch ex As Exception
                    bError = True
                    m_szLastError = ex.Message
                End Try
            End If
        End If

        Update = Not bError

    End Function
    ''' <summary>
    ''' Returns the last identity value generated on the shared connection, 0 when it is NULL, and
    ''' -1 when the connection can't open or the query fails.
    ''' </summary>
    Public Function GetID() As Long
        Dim objCommand As OdbcCommand
        Dim objReader As OdbcDataReader = Nothing
        Dim lRetVal As Long = -1
        If OpenConnection(5) = False Then
            Return lRetVal
        End If
        objCommand = New OdbcCommand("SELECT @@IDENTITY AS LastID", m_connection)
        Try
            objReader = objCommand.ExecuteReader()
        Catch ex As Exception
            objReader = Nothing
        End Try
        If Not objReader Is Nothing Then
            If objReader.Read Then
                If objReader.GetValue(0) Is DBNull.Value Then
                    lRetVal = 0
                Else
                    lRetVal = CLng(objReader.GetValue(0))
                End If
            End If
            objReader.Close()
            objReader.Dispose()
            objReader = Nothing
        End If
        objCommand.Dispose()
        objCommand = Nothing
        GetID = lRetVal
    End Function
    ''' <summary>
    ''' Builds the connection string: a location containing ".MDB" in any case selects the Access
    ''' driver with Dbq, anything else selects SQL Server and is appended as a raw connection-string
    ''' fragment, with ";" added if missing. User and password go in braces with "}" doubled, the
    ''' ODBC escape for braced values. An empty location leaves the string empty, so OpenConnection
    ''' returns False.
    ''' </summary>
    Public Sub New(ByVal szdbLocation As String, ByVal szDBUser As String, ByVal szDBPass As String, ByVal szOwnerName As String, ByVal bCloseConnectionOnClose As Boolean)
        Dim szConnStr As String = String.Empty
        m_szOwnerName = szOwnerName
        m_eDataBaseType = enumDbTypes.eACCESS
        m_szDBLocation = szdbLocation
        m_szDBUser = szDBUser
        m_szDBPass = szDBPass
        m_bCloseConnectionOnClose = bCloseConnectionOnClose
        If m_szDBLocation.ToUpper.IndexOf(".MDB") = -1 Then
            m_eDataBaseType = enumDbTypes.eSQLServer
        End If
        If m_szDBLocation.Length > 0 Then
            Select Case m_eDataBaseType
                Case enumDbTypes.eACCESS
                    szConnStr = szConnStr & "Driver={Microsoft Access Driver (*.mdb)};"
                    szConnStr = szConnStr & "Dbq=" & m_szDBLocation & ";"
                    If szDBUser.Length > 0 Then
                        szConnStr = szConnStr & "Uid={" & szDBUser.Replace("}", "}}") & "};"
                    End If
                    If szDBPass.Length > 0 Then
                        szConnStr = szConnStr & "Pwd={" & szDBPass.Replace("}", "}}") & "};"
                    End If
                Case enumDbTypes.eSQLServer
                    szConnStr = szConnStr & "Driver={SQL Native Client};"
                    szConnStr = szConnStr & m_szDBLocation
                    If Not Mid$(szConnStr, szConnStr.Length, 1) = ";" Then
                        szConnStr = szConnStr & ";"
                    End If
                    If szDBUser.Length > 0 Then
                        szConnStr = szConnStr & "Uid={" & szDBUser.Replace("}", "}}") & "};"
                    End If
                    If szDBPass.Length > 0 Then
                        szConnStr = szConnStr & "Pwd={" & szDBPass.Replace("}", "}}") & "};"
                    End If
            End Select
        End If
        m_szConnStr = szConnStr
    End Sub
End Class
