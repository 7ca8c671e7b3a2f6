' Reads and writes the current record's column values for SQL Server Compact, LocalDB, full SQL
' Server and Access (ODBC) back ends, and writes single field values as tagged binary records to a
' file stream. Reads prefer an attached data reader and fall back to the cached DataRow m_drow,
' then replace database nulls with a default chosen from the field's type name in m_CollFields.
' Writes only go to m_drow and are ignored while any data reader is attached, and the first write
' also decides the m_bDataHasChanged flag. The three WriteBytes overloads share one record layout:
' field number byte, 8-byte length, payload, then a closing byte of 2.
Imports System.IO
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Text
Imports System.Data.SqlServerCe
Partial Public Class cRecordset

    ''' <summary>
    ''' Gets a column value by name, or sets it on m_drow. For the three SQL back ends a non-Nothing
    ''' reader takes priority; if that reader is closed, m_drow is not consulted and the value stays
    ''' Nothing. A missing column in m_drow gives Nothing without logging, while reader failures are
    ''' logged. Nothing results then become objNullDefault.
    ''' </summary>
    Public Property [Fields](ByVal FieldName As String, Optional ByVal objNullDefault As Object = Nothing) As Object
        Get
            Dim objData As Object
            objData = Nothing

            'first try the capture reader
            Select Case m_eDatabase
                Case eDatabase.eSqlCompact
                    If m_ObjCompactDataReader Is Nothing = False Then
                        If m_ObjCompactDataReader.IsClosed = False Then
                            Try
                                objData = m_ObjCompactDataReader(FieldName)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
                            End Try
                        End If
                    Else
                        Try
                            If m_drow Is Nothing = False Then objData = m_drow(FieldName)
                        Catch ex As ArgumentException
                            'Column 'xxxxx' does not belong to to table
                            objData = Nothing
                        End Try
                    End If
                Case eDatabase.eLocalDB
                    If Me.m_ObjFullDataReader Is Nothing = False Then
                        If m_ObjFullDataReader.IsClosed = False Then
                            Try
                                objData = Me.m_ObjFullDataReader(FieldName)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, ex.Message)
                            End Try
                        End If
                    Else
                        Try
                            If Me.m_drow Is Nothing = False Then objData = Me.m_drow(FieldName)
                        Catch ex As ArgumentException
                            'Column 'xxxxx' does not belong to to table ""
                            objData = Nothing
                        End Try
                    End If
                Case eDatabase.eSQLServerFull
                    If Me.m_ObjFullDataReader Is Nothing = False Then
                        If m_ObjFullDataReader.IsClosed = False Then
                            Try
                                objData = Me.m_ObjFullDataReader(FieldName)
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, ex.Message)
                            End Try
                        End If
                    Else
                        Try
                            If Me.m_drow Is Nothing = False Then objData = Me.m_drow(FieldName)
                        Catch ex As ArgumentException
                            'Column 'xxxxx' does not belong to to table ""
                            objData = Nothing
                        End Try
                    End If
                ' Unlike the other back ends, the ODBC reader is read without an IsClosed check.
                Case eDatabase.eAccess
                    If Me.m_ODBC_Dr Is Nothing = False Then
                        Try
                            objData = Me.m_ODBC_Dr(FieldName)
                        Catch ex As Exception
                            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, ex.Message)
                        End Try
                    Else
                        Try
                            If Me.m_drow Is Nothing = False Then objData = Me.m_drow(FieldName)
                        Catch ex As ArgumentException
                            'Column 'xxxxx' does not belong to to table ""
                            objData = Nothing
                        End Try
                    End If
            End Select


            ' A database null with no caller default is replaced by a type-based default looked up
            ' in m_CollFields. With a caller default, that default is used instead.
            If IsDBNull(objData) = True Then
                If IsNothing(objNullDefault) = True Then
                    'get the default per field type
                    For Each fld As cActualFieldInfo In Me.m_CollFields.Items
                        ' Names are compared case-insensitively, and the type name is lowercased
                        ' so the Select can match both .NET names ("system.int32") and SQL names
                        ' ("nvarchar").
                        If fld.FieldName.ToUpper = FieldName.ToUpper Then
                            Dim szType As String = fld.FieldType.ToLower
                            ' Sized or qualified SQL types are collapsed to one case label. For
                            ' example "nchar(10)" becomes "nchar" and "numeric(18,2)" becomes
                            ' "numeric". "nvarchar" does not contain "nchar", so it keeps its own
                            ' case.
                            If szType.IndexOf("nchar") > -1 Then szType = "nchar"
                            If szType.IndexOf("numeric") > -1 Then szType = "numeric"
                            If szType.IndexOf("bigint") > -1 Then szType = "system.int64"

                            Select Case szType
                                Case "system.int64" 'bigint
                                    Return 0
                                Case "system.int32"
                                    Return 0
                                Case "int"
                                    Return 0
                                Case "system.string"
                                    Return String.Empty
                                Case "nvarchar"
                                    Return String.Empty
                                Case "char"
                                    Return String.Empty
                                Case "nchar"
                                    Return String.Empty
                                Case "varchar"
                                    Return String.Empty
                                Case "system.byte[]"
                                    Return Nothing
                                Case "system.boolean"
                                    Return False
                                Case "float"
                                    Return 0.0
                                Case "numeric"
                                    Return 0
                                Case "image"
                                    Return Nothing
                                Case "system.datetime"
                                    Return New Date(1900, 1, 1)
                                Case "smalldatetime"
                                    Return New Date(1900, 1, 1)
                                Case "datetime"
                                    Return New Date(1900, 1, 1)
                                Case "system.decimal"
                                    Return 0
                                Case "decimal"
                                    Return 0
                                Case "bit"
                                    Return False
                                Case "double"
                                    Return 0
                                Case "system.double"
                                    Return 0
                                ' An unrecognised type yields 0. Exit For leaves the loop, and the
                                ' value still passes through the trimming below.
                                Case Else
                                    objData = 0
                                    Exit For
                            End Select
                        End If
                    Next
                Else
                    objData = objNullDefault
                End If
            End If

            ' This covers a reader or row lookup that failed, or a null-row case, so the caller's
            ' default (possibly Nothing) is returned.
            If objData Is Nothing Then objData = objNullDefault
            ' Only trailing spaces are removed, so fixed-width char columns come back without
            ' padding.
            If TypeOf (objData) Is String Then objData = RTrim(CType(objData, String))

            Return objData
        End Get
        Set(ByVal Value As Object)

            'we cant do a write if we came from the compact data reader
            Dim bOK As Boolean = True
            ' With either reader attached, the assignment is silently skipped.
            If Me.m_ObjCompactDataReader Is Nothing = False Then bOK = False
            If Me.m_ObjFullDataReader Is Nothing = False Then bOK = False

            If bOK = True Then
                'read 1st to see if the data has changed
                If Me.m_bDataHasChanged = False Then
                    Dim dc As DataColumn = Nothing
                    If Me.m_drow Is Nothing = False Then
                        Try
                            ' The column lookup is used only to turn a null old value into "" for
                            ' String or False for Boolean columns before comparing.
                            dc = Me.m_drow.Table.Columns(FieldName)
                        Catch ex As Exception
                            dc = Nothing
                        End Try
                    End If

                    Try
                        ' Any failure here falls to the outer Catch at 213 and marks the record
                        ' changed. This includes an unknown column or m_drow being Nothing.
                        Dim objdata As Object = Me.m_drow.Item(FieldName)

                        If objdata Is System.DBNull.Value Then
                            If Not dc Is Nothing Then
                                If dc.DataType Is GetType(String) Then objdata = String.Empty
                                If dc.DataType Is GetType(Boolean) Then objdata = False
                            End If
                        End If

                        If TypeOf (objdata) Is String Then
                            ' The stored text is trimmed at both ends before comparing. Padding in
                            ' a char column therefore doesn't count as a change.
                            objdata = CStr(objdata).Trim
                        End If

                        ' Null against null is unchanged, and null against a value on either side
                        ' is a change. Otherwise both values are compared as strings.
                        If objdata Is System.DBNull.Value And Value Is System.DBNull.Value Then
                            Me.m_bDataHasChanged = False
                        Else
                            If objdata Is System.DBNull.Value Then
                                Me.m_bDataHasChanged = True
                            ElseIf Value Is System.DBNull.Value Then
                                Me.m_bDataHasChanged = True
                            Else
                                Dim szOldData As String = String.Empty
                                Dim szNewData As String = String.Empty
                                Try
                                    'comparing as a string is slower but safer lol
                                    szOldData = objdata
                                    szNewData = Value
                                    ' Decimal columns are compared after formatting both sides
                                    ' with cUtilities.FormatNumber at 2 places. Values that format
                                    ' the same are treated as unchanged.
                                    If TypeOf (objdata) Is Decimal Then
                                        szOldData = cUtilities.FormatNumber(CType(objdata, Double), 2)
                                        szNewData = cUtilities.FormatNumber(CType(Value, Double), 2)
                                    End If
                                    ' If a conversion to string or Double throws, the Catch treats
                                    ' it as a change rather than losing an edit.
                                    If szOldData <> szNewData Then Me.m_bDataHasChanged = True
                                Catch ex As Exception
                                    Me.m_bDataHasChanged = True
                                End Try
                            End If

                        End If
                    Catch ex As Exception
                        Me.m_bDataHasChanged = True
                    End Try

                End If

                Try
                    ' Nothing is stored as DBNull.
                    If Value Is Nothing Then
                        If Me.m_drow Is Nothing = False Then Me.m_drow.Item(FieldName) = DBNull.Value
                    Else
                        If Me.m_drow Is Nothing = False Then
                            Dim iMaxSize As Integer = 0
                            Try
                                ' The column's .NET type drives three adjustments: String columns
                                ' get a length cap, Decimal columns turn "" into "0", and DateTime
                                ' columns turn "" into DBNull. Any error is logged and the value
                                ' is still written below.
                                If Not Me.m_drow.Table.Columns(FieldName) Is Nothing Then

                                    If Me.m_drow.Table.Columns(FieldName).DataType.Name = "String" Then
                                        ' DataColumn.MaxLength is -1 when no limit is set, so the
                                        ' iMaxSize > 0 test below skips truncation for those
                                        ' columns.
                                        iMaxSize = Me.m_drow.Table.Columns(FieldName).MaxLength
                                    End If

                                    If Me.m_drow.Table.Columns(FieldName).DataType.Name = "Decimal" Then
                                        ' In VB a string Case compares Nothing as equal to "", so
                                        ' both labels catch an empty value.
                                        Select Case CType(Value, String)
                                            Case Nothing
                                                Value = "0"
                                            Case String.Empty
                                                Value = "0"
                                        End Select
                                    End If

                                    If Me.m_drow.Table.Columns(FieldName).DataType.Name = "DateTime" Then
                                        Select Case CType(Value, String)
                                            Case Nothing
                                                Value = DBNull.Value
                                            Case String.Empty
                                                Value = DBNull.Value
                                        End Select

                                    End If
                                End If

                                If iMaxSize > 0 Then
                                    Dim szValue As String = CType(Value, String)
                                    ' Overlong text is cut to the column size instead of failing
                                    ' on assignment. For example, with MaxLength 5, "abcdefg"
                                    ' becomes "abcde".
                                    If szValue.Length > iMaxSize Then
                                        szValue = Mid(szValue, 1, iMaxSize)
                                        Value = szValue
                                    End If
                                End If
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Table = " & Me.TableName & " Field = " & FieldName & " Ex: " & ex.Message)
                            End Try
                        End If
                        '*****************************
                        If Me.m_drow Is Nothing = False Then
                            If TypeOf Value Is Date Then
                                Try
                                    ' Dates with a year before 1700 are stored as DBNull. The
                                    ' getter's 1900-01-01 default is above this bound and is
                                    ' stored as is.
                                    If CDate(Value).Year < 1700 Then Value = DBNull.Value
                                Catch ex As Exception

                                End Try
                            End If
                            Try
                                ' A failure at this point, such as a type mismatch, is logged and
                                ' the row keeps its previous value.
                                Me.m_drow.Item(FieldName) = Value
                            Catch ex As Exception
                                cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, ex.Message & " Table = " & Me.TableName & " Field = " & FieldName)
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, ex.Message & " Table = " & Me.TableName & " Field = " & FieldName)
                End Try
            End If
        End Set
    End Property
    ''' <summary>
    ''' The base class returns Nothing. Callers such as OffsetField and HasRenvaDexFields must
    ''' handle that.
    ''' </summary>
    Public Overridable ReadOnly Property FieldInfo() As cCollection
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Like FieldInfo, the base returns Nothing, so any caller must check for Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property IndexInfo() As cCollection
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Like FieldInfo and IndexInfo, the base returns Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property ProgramInfo() As cCollection
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the single field flagged as OffsetField. If no field or more than one
    ''' field is flagged, it returns "". For example, two flagged fields give "".
    ''' </summary>
    Public ReadOnly Property OffsetField() As String
        Get
            Dim iCount As Integer = 0
            Dim szFieldName As String = String.Empty
            Dim coll As cCollection = Me.FieldInfo
            If coll Is Nothing = False Then
                For Each fld As cFieldInfo In coll.Items
                    If fld.OffsetField = True Then
                        iCount += +1
                        szFieldName = fld.FieldName
                    End If
                Next
                If iCount = 1 Then
                    Return szFieldName
                Else
                    Return String.Empty
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' RenvaDexFieldName must not be Nothing on any entry, since its Length is read directly.
    ''' </summary>
    Public ReadOnly Property HasRenvaDexFields() As Boolean
        Get
            Dim colFields As cCollection = Me.FieldInfo
            If colFields Is Nothing Then Return False

            For Each clsField As cFieldInfo In colFields.Items
                ' Any field with a non-empty RenvaDex name makes this True.
                If clsField.RenvaDexFieldName.Length > 0 Then Return True
            Next

            Return False
        End Get
    End Property


    ''' <summary>
    ''' Writes one record for a byte array: field number (1 byte), the Int64 length from
    ''' BitConverter in machine byte order (8 bytes), the raw bytes, then a closing byte of 2. A
    ''' 3-byte array gives 1+8+3+1 = 13 bytes. Each write step has its own Try, so later parts are
    ''' still attempted after a failure, and any failure returns False without logging.
    ''' </summary>
    Private Function WriteBytes(ByVal iFieldNo As Integer, ByVal arrBytes() As Byte, ByVal objfs As System.IO.FileStream) As Boolean
        Dim unicode As System.Text.Encoding
        unicode = New System.Text.UnicodeEncoding()
        ' arrBytes must not be Nothing. Unlike the string overload, there is no substitution here.
        Dim ilengthy As Long = arrBytes.Length

        'write the FIELD No
        Dim arrFieldNo(0) As Byte
        Dim bOK As Boolean = True

        ' iFieldNo must be 0–255. VB's checked narrowing to Byte raises OverflowException
        ' otherwise, and this happens outside any Try.
        arrFieldNo(0) = iFieldNo
        Try
            objfs.Write(arrFieldNo, 0, arrFieldNo.Length)
        Catch ex As Exception
            bOK = False
        End Try
        'WRITE 8 BYTE LENGTH OF DATA
        Dim length_Buff As Byte() = BitConverter.GetBytes(ilengthy)
        Dim length As Integer = length_Buff.Length
        Try
            objfs.Write(length_Buff, 0, length_Buff.Length)
            'write the data
            objfs.Write(arrBytes, 0, arrBytes.Length)
        Catch ex As Exception
            bOK = False
        End Try

        'write the FI
        Dim arrFI(0) As Byte
        arrFI(0) = 2
        Try
            objfs.Write(arrFI, 0, arrFI.Length)
        Catch ex As Exception
            bOK = False
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Same layout as the byte-array overload, with the payload as UTF-16 bytes from
    ''' UnicodeEncoding. "AB" gives a length of 4 and a 14-byte record. Nothing is written as an
    ''' empty string: length 0, 10 bytes in total. Failures are logged and give False.
    ''' </summary>
    Private Function WriteBytes(ByVal iFieldNo As Integer, ByVal szValue As String, ByVal objfs As System.IO.FileStream) As Boolean
        If szValue Is Nothing = True Then szValue = String.Empty
        Dim unicode As System.Text.Encoding
        unicode = New System.Text.UnicodeEncoding()
        Dim ibytes() As Byte = unicode.GetBytes(CStr(szValue))
        Dim bError As Boolean = False
        'write the FIELD No
        Dim arrFieldNo(0) As Byte
        ' The same 0–255 range applies to the field number as in the byte-array overload.
        arrFieldNo(0) = iFieldNo
        Try
            objfs.Write(arrFieldNo, 0, arrFieldNo.Length)
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
            bError = True
        End Try

        'WRITE 8 BYTE LENGTH OF DATA
        Dim length_Buff As Byte() = BitConverter.GetBytes(CLng(ibytes.Length))
        Dim length As Integer = length_Buff.Length
        Try
            objfs.Write(length_Buff, 0, length_Buff.Length)
            objfs.Write(ibytes, 0, ibytes.Length)
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
            bError = True
        End Try

        'write the FI
        Dim arrFI(0) As Byte
        arrFI(0) = 2
        Try
            objfs.Write(arrFI, 0, arrFI.Length)
        Catch ex As Exception
            cLog.Log(m_szAppPath, cLog.eLogType.eRecordSet, "Ex: " & ex.Message & " Table = " & Me.TableName)
            bError = True
        End Try

        Return bError = False

    End Function

    ''' <summary>
    ''' Writes a Boolean as a one-byte payload: 1 for True, 0 for False. The record is always
    ''' 1+8+1+1 = 11 bytes. Failures are not logged and give False.
    ''' </summary>
    Private Function WriteBytes(ByVal iFieldNo As Integer, ByVal bValue As Boolean, ByVal objfs As System.IO.FileStream) As Boolean
        Dim unicode As System.Text.Encoding
        unicode = New System.Text.UnicodeEncoding()
        Dim ibytes(0) As Byte
        Dim bOK As Boolean = True
        'write the FIELD No
        Dim arrFieldNo(0) As Byte
        arrFieldNo(0) = iFieldNo
        Try
            objfs.Write(arrFieldNo, 0, arrFieldNo.Length)
        Catch ex As Exception
            bOK = False
        End Try

        ' ibytes starts as 0, so only True needs setting.
        If bValue = True Then ibytes(0) = 1
        'WRITE 8 BYTE LENGTH OF DATA
        Dim length_Buff As Byte() = BitConverter.GetBytes(CLng(ibytes.Length))
        Dim length As Integer = length_Buff.Length
        Try
            objfs.Write(length_Buff, 0, length_Buff.Length)
            'write the Data
            objfs.Write(ibytes, 0, ibytes.Length)
        Catch ex As Exception
            bOK = False
        End Try
        'write the FI
        Dim arrFI(0) As Byte
        ' The closing byte of 2 matches the other overloads, so all three record kinds end the
        ' same way.
        arrFI(0) = 2
        Try
            objfs.Write(arrFI, 0, arrFI.Length)
        Catch ex As Exception
            bOK = False
        End Try
        Return bOK

    End Function


End Class
