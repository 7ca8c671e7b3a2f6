' Moves the rows of one table between the database and text send files, in both directions.
' DecodeRenvaDexLine takes one received line, finds the matching row by its offset fields and
' creates or updates that row. CreateProgramSQL writes the rows through WriteBytes as TABLE,
' TYPES, FIELDS, EXECUTE and END entries. CreateRenvaDexRecordString, CreateRenvaDexProgData and
' CreateBackOfficeProgData write the rows as lines whose fields are separated by Chr(31) or by a
' chosen separator. The export methods build their column lists from FieldInfo, leave out KeyField
' columns and use the OffsetField columns for filtering or ordering. Every method that reads rows
' opens a query on this same recordset and walks it with EOF and MoveNext, so one call must finish
' before another starts on the same instance.
Imports System.IO
Imports CustomControl

Partial Public Class cRecordset

    ''' <summary>
    ''' Applies one received line to the table as an insert or an update. arrFields gives the column
    ''' for each position in the line. Fields flagged OffsetField make up the key that selects the
    ''' row. The line is ignored unless it has exactly one value per entry in arrFields. If the key
    ''' matches more than one row, nothing is written.
    ''' </summary>
    Public Overridable Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        'Parse received string
        Dim lField As Integer
        Dim objField As cFieldInfo
        Dim szDelim As String = Chr(3)
        Dim szWhereClause As String
        Dim szDelim2 As String
        Dim szLine2 As String

        If szLine Is Nothing OrElse szLine.Length = 0 Then Exit Sub

        ' Splits on Chr(3). Adjacent delimiters give empty strings, so a line always yields at
        ' least one element and the count check below decides whether it is used.
        Dim szArr() As String = szLine.Split(szDelim)
        szWhereClause = String.Empty
        szLine2 = String.Empty
        ' The test is on the number of values. A line with a missing or extra value skips both the
        ' open and the close.
        If szArr.Length = arrFields.Count Then
            For lField = 0 To arrFields.Count - 1
                objField = CType(arrFields(lField), cFieldInfo)
                ' Only offset fields become key conditions. Several offset fields are joined with
                ' AND, in the order they appear in arrFields.
                If objField IsNot Nothing AndAlso objField.OffsetField = True Then
                    If szWhereClause.Length > 0 Then
                        szWhereClause = szWhereClause & " AND "
                    End If
                    szWhereClause = szWhereClause & objField.FieldName
                    szDelim2 = String.Empty
                    ' String and VarChar columns are always quoted, with any single quote inside
                    ' the value doubled. For example, O'Neil becomes 'O''Neil'.
                    If objField.Type = cFieldInfo.enumdbFieldType.StringField Then szDelim2 = "'"
                    If objField.Type = cFieldInfo.enumdbFieldType.VarCharField Then szDelim2 = "'"
                    szWhereClause = szWhereClause & "="
                    szWhereClause = szWhereClause & szDelim2
                    If szDelim2.Length > 0 Then
                        szWhereClause = szWhereClause & szArr(lField).Replace("'", "''")
                    ElseIf IsNumeric(szArr(lField)) Then
                        szWhereClause = szWhereClause & szArr(lField)
                    Else
                        szWhereClause = szWhereClause & "'" & szArr(lField).Replace("'", "''") & "'"
                    End If
                    szWhereClause = szWhereClause & szDelim2
                End If
            Next
            ' The program's own filter is ANDed after the key conditions. With no offset fields,
            ' it becomes the whole WHERE clause.
            If objProgram.szWhereClause.Length > 0 Then
                If szWhereClause.Length > 0 Then
                    szWhereClause = szWhereClause & " AND "
                End If
                szWhereClause = szWhereClause & objProgram.szWhereClause
            End If
            If szWhereClause.Length > 0 Then
                szWhereClause = " WHERE " & szWhereClause
            End If
            ' When the key matches no row (EOF), a new record is added. When it matches one row,
            ' that row is edited. With no WHERE clause at all, the whole table is selected, so
            ' this only works when the table holds at most one row.
            If Me.Open("Select * From " & TableName & szWhereClause, False) AndAlso RecordCount <= 1 Then
                'Create or Edit Record
                If EOF Then
                    AddNew()
                Else
                    Edit()
                End If
                'Write Record
                For lField = 0 To arrFields.Count - 1
                    ' In this loop every non-Nothing field is written, including offset fields.
                    ' The value comes from the same position in the line as the field's position
                    ' in arrFields.
                    objField = CType(arrFields(lField), cFieldInfo)
                    If objField IsNot Nothing Then
                        szLine2 = szArr(lField)
                        Select Case objField.Type
                            Case cFieldInfo.enumdbFieldType.DateTime
                                'Date is in DD/MM/YY HH:MM:SS format.
                                Dim szSplit() As String
                                Dim szDatePart As String
                                Dim szTimePart As String
                                Dim szDateBits() As String
                                Dim szTimeBits() As String
                                Dim iDyear As Integer
                                Dim iDMonth As Integer
                                Dim iDDay As Integer
                                Dim iTHour As Integer
                                Dim iTMinute As Integer
                                Dim iTSecond As Integer
                                Dim objDate As Date

                                ' The value must have exactly one space between the date and the
                                ' time. Any other layout leaves this column unchanged on the
                                ' record.
                                szSplit = szLine2.Split(" "c)
                                If szSplit.Length = 2 Then
                                    szDatePart = szSplit(0)
                                    szTimePart = szSplit(1)
                                    szDateBits = szDatePart.Split("/"c)
                                    szTimeBits = szTimePart.Split(":"c)
                                    ' A part that fails CInt skips the field and leaves it
                                    ' unset. A date or time without exactly three parts keeps
                                    ' the variable's earlier value. These
                                    ' locals have no initializer, so that value is 0 for the first
                                    ' DateTime field and the previous DateTime field's part for
                                    ' later ones in the same line. Example: "31/12/24 10:00" has
                                    ' two time parts, so for the first date field the time is
                                    ' 0:0:0.
                                    If szDateBits.Length = 3 Then
                                        Try
                                            iDDay = CInt(szDateBits(0))
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                        Try
                                            iDMonth = CInt(szDateBits(1))
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                        Try
                                            iDyear = CInt(szDateBits(2))
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                    End If
                                    If szTimeBits.Length = 3 Then
                                        Try
                                            iTHour = CInt(szTimeBits(0))
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                        Try
                                            iTMinute = CInt(szTimeBits(1))
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                        Try
                                            iTSecond = CInt(szTimeBits(2))
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                    End If
                                    ' MakeDate takes its arguments in the order day, month, year,
                                    ' hour, minute, second. For example, "05/03/24 14:30:00" gives
                                    ' (5, 3, 24, 14, 30, 0).
                                    objDate = cUtilities.MakeDate(iDDay, iDMonth, iDyear, iTHour, iTMinute, iTSecond)
                                    Fields(objField.FieldName, Nothing) = objDate
                                End If

                            Case cFieldInfo.enumdbFieldType.BitField
                                ' Only the exact text "1" is stored as True. "0", "true", an empty
                                ' value or anything else is stored as False.
                                If szArr(lField) = "1" Then
                                    Fields(objField.FieldName, Nothing) = True
                                Else
                                    Fields(objField.FieldName, Nothing) = False
                                End If
                            Case Else
                                ' All other column types receive the received text unchanged. Any
                                ' conversion is left to the recordset.
                                Fields(objField.FieldName, Nothing) = szLine2
                        End Select
                    End If
                Next
                ' Update commits the AddNew or Edit that was started above. It is reached only
                ' when Open succeeded and at most one row matched.
                Update()
            End If
            ' Close runs whether or not Open succeeded, but only for lines whose value count
            ' matched.
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Streams the rows of this table to objFs through WriteBytes. The output has a TABLE, TYPES,
    ''' FIELDS and EXECUTE=DELETE header, then each non-key value of each row, then an END entry.
    ''' The return is True when there is no table name or the export finished, and False when objFs
    ''' is Nothing or the query cannot be opened.
    ''' </summary>
    Public Overridable Function CreateProgramSQL(ByVal objFs As FileStream, ByVal lOffset As Long, ByVal objProg As cProgInfo) As Boolean
        'This writes the program file not using SQL insert statements but creates a real CR format file.
        Dim lField As Integer
        Dim objField As cFieldInfo
        Dim szSQLString As String
        Dim szWhereClause As String
        Dim szOrderClause As String
        Dim col As cCollection
        Dim szDelim As String
        Dim lOffsetFieldCount As Integer
        Dim szOffsetFieldName As String
        Dim szFields As String

        ' A recordset with no table has nothing to export, and this counts as success.
        If Me.TableName = String.Empty Then Return True

        If objFs Is Nothing Then Return False

        szSQLString = "Select "
        szWhereClause = String.Empty
        szOrderClause = String.Empty
        szFields = String.Empty
        szDelim = String.Empty

        lOffsetFieldCount = 0
        szOffsetFieldName = String.Empty
        szDelim = String.Empty

        ' Builds three lists at once from the non-key fields: the query's column list, the FIELDS
        ' names and the TYPES codes. All three are comma-joined and kept in the same order.
        col = Me.FieldInfo
        For lField = 0 To col.Count - 1
            objField = CType(col.Item(lField), cFieldInfo)
            If objField.Type <> cFieldInfo.enumdbFieldType.KeyField Then
                ' The comma goes before each field after the first, so a key field last leaves none
                ' behind.
                If szFields.Length > 0 Then
                    szSQLString = szSQLString & ","
                    szFields = szFields & ","
                    szDelim = szDelim & ","
                End If
                szSQLString = szSQLString & objField.FieldName
                szFields = szFields & objField.FieldName
                ' TYPES holds the SQLType of each field, written as text, at the same position as
                ' the field's name in FIELDS.
                szDelim = szDelim & CStr(objField.SQLType)
            End If
            If objField.OffsetField Then
                lOffsetFieldCount = lOffsetFieldCount + 1
                szOffsetFieldName = objField.FieldName
            End If
        Next
        szSQLString = szSQLString & " FROM " & Me.TableName
        ' The offset filter is used only when lOffset is positive and there is exactly one offset
        ' field. For example, with offset field ProgNo and lOffset 7, the query ends with WHERE
        ' ProgNo=7 ORDER BY ProgNo. Two or more offset fields drop both the filter and the
        ' ordering.
        If lOffset > 0 AndAlso lOffsetFieldCount = 1 Then
            szWhereClause = " WHERE " & szOffsetFieldName & "=" & CStr(lOffset)
            szOrderClause = " ORDER BY " & szOffsetFieldName
        End If
        ' The program filter is ANDed after the offset filter, or stands alone when there is no
        ' offset filter.
        If objProg IsNot Nothing AndAlso objProg.szWhereClause <> String.Empty Then
            If szWhereClause <> String.Empty Then
                szWhereClause = szWhereClause & " AND " & objProg.szWhereClause
            Else
                szWhereClause = " WHERE " & objProg.szWhereClause
            End If
        End If
        Dim blnFirst As Boolean = True

        If Me.Open(szSQLString & szWhereClause & szOrderClause, True) Then
            ' An empty result still writes the header, so the receiver runs the DELETE and clears
            ' the matching rows.
            If Me.EOF Then
                WriteBytes(0, "TABLE=" & Me.TableName, objFs)
                WriteBytes(0, "TYPES=" & szDelim, objFs)
                WriteBytes(0, "FIELDS=" & szFields, objFs)
                ' The DELETE uses the same WHERE clause as the export query. The receiver
                ' therefore removes exactly the range that the following rows replace.
                WriteBytes(0, "EXECUTE=DELETE FROM " & Me.TableName & szWhereClause, objFs)
                blnFirst = False
            Else
                Do While Not Me.EOF
                    If blnFirst Then
                        WriteBytes(0, "TABLE=" & Me.TableName, objFs)
                        WriteBytes(0, "TYPES=" & szDelim, objFs)
                        WriteBytes(0, "FIELDS=" & szFields, objFs)
                        WriteBytes(0, "EXECUTE=DELETE FROM " & Me.TableName & szWhereClause, objFs)
                        blnFirst = False
                    End If
                    szSQLString = String.Empty
                    For lField = 0 To col.Count - 1
                        objField = CType(col.Item(lField), cFieldInfo)
                        If objField.Type <> cFieldInfo.enumdbFieldType.KeyField Then
                            szSQLString = String.Empty
                            Dim szValue As String = String.Empty
                            Select Case objField.Type
                                Case cFieldInfo.enumdbFieldType.StringField
                                    szValue = Me.Fields(objField.FieldName, Nothing)
                                    ' The first argument is the field's position in FieldInfo, not
                                    ' its position among the exported columns. Key fields leave
                                    ' gaps in these numbers, and the header entries use 0.
                                    WriteBytes(lField, szValue, objFs)
                                Case cFieldInfo.enumdbFieldType.nVarCharField
                                    szValue = Me.Fields(objField.FieldName, Nothing)
                                    WriteBytes(lField, szValue, objFs)
                                Case cFieldInfo.enumdbFieldType.BitField
                                    ' Bit columns are passed to WriteBytes as a Boolean rather
                                    ' than as text.
                                    Dim bValue As Boolean = Me.Fields(objField.FieldName, Nothing)
                                    WriteBytes(lField, bValue, objFs)
                                Case cFieldInfo.enumdbFieldType.DateTime
                                    szValue = MakeSqlDate(Me.Fields(objField.FieldName, Nothing), False)
                                    WriteBytes(lField, szValue, objFs)
                                Case cFieldInfo.enumdbFieldType.SmallDateTime
                                    szValue = MakeSqlDate(Me.Fields(objField.FieldName, Nothing), False)
                                    WriteBytes(lField, szValue, objFs)
                                Case Else
                                    szValue = Me.Fields(objField.FieldName, Nothing)
                                    WriteBytes(lField, szValue, objFs)
                            End Select
                        End If
                    Next
                    MoveNext()
                Loop
            End If
            ' Both branches above clear blnFirst whenever Open succeeds, so END follows every
            ' header that was written.
            If Not blnFirst Then
                WriteBytes(0, "END=" & Me.TableName, objFs)
            End If
        Else
            ' When the query cannot be opened, nothing is written to objFs.
            Me.Close()
            Return False
        End If
        Me.Close()
        Return True

    End Function

    ''' <summary>
    ''' Writes an H header line and one D line per row to objFs, all fields joined with Chr(31).
    ''' Each D line carries the offset field's RenvaDex name and lOffset ahead of the row's values.
    ''' Only the offset filter is applied here; the program's filter is not.
    ''' </summary>
    Public Overridable Function CreateRenvaDexRecordString(ByVal objFs As StreamWriter, ByVal bWriteHeader As Boolean, ByVal lOffset As Long) As Boolean
        Dim i As Integer
        Dim bFirstRecord As Boolean = False
        Dim szFieldValue As String = String.Empty
        Dim szSQLString As String = "Select "
        Dim szWhereClause As String = String.Empty
        Dim szOrderClause As String = String.Empty
        Dim szInsertString As String = String.Empty
        Dim szOffsetFieldName As String = String.Empty
        Dim lOffsetFieldCount As Integer = 0
        Dim szOffsetRenvaDexField As String = String.Empty

        Dim objField As cFieldInfo
        Dim col As cCollection = Me.FieldInfo
        Dim szRenvaDexFieldValue As String = String.Empty
        Dim szFieldNames As String = String.Empty
        Dim bFirstPass As Boolean
        Dim sbLine As System.Text.StringBuilder

        For i = 0 To col.Count - 1
            objField = CType(col.Item(i), cFieldInfo)
            If objField.Type <> cFieldInfo.enumdbFieldType.KeyField Then
                szSQLString = szSQLString & objField.FieldName
                szInsertString = szInsertString & objField.FieldName
                ' The comma is skipped only after the last field in FieldInfo. A key field in last
                ' place therefore leaves a trailing comma, which is stripped after the loop.
                If i <> col.Count - 1 Then
                    szSQLString = szSQLString & ","
                    szInsertString = szInsertString & ","
                End If
                ' The header lists the RenvaDexFieldName of every non-key field, including empty
                ' ones. D lines skip fields with an empty RenvaDexFieldName, so header and data
                ' positions line up only when each non-key field has a RenvaDex name.
                If szFieldNames.Length > 0 Then szFieldNames = szFieldNames & Chr(31)
                szFieldNames = szFieldNames & objField.RenvaDexFieldName


            End If
            If objField.OffsetField Then
                lOffsetFieldCount = lOffsetFieldCount + 1
                szOffsetFieldName = objField.FieldName
                szOffsetRenvaDexField = objField.RenvaDexFieldName
                ' The ordering uses the first offset field, while the filter below uses the last
                ' one found. These coincide when there is exactly one offset field, which is the
                ' only case in which the filter is applied.
                If szOrderClause.Length = 0 Then
                    szOrderClause = " ORDER BY " & szOffsetFieldName
                End If
            End If
        Next

        If szInsertString.Length = 0 Then Return False
        ' Mid is 1-based. This removes the final character when it is a comma, for example turning
        ' "Select A,B," into "Select A,B".
        If szSQLString.Length > 0 AndAlso Mid(szSQLString, szSQLString.Length, 1) = "," Then
            szSQLString = Mid(szSQLString, 1, szSQLString.Length - 1)
        End If

        szSQLString = szSQLString & " FROM " & TableName
        ' With lOffset zero or negative, the offset RenvaDex name is blanked, so each D line
        ' starts with an empty name followed by that lOffset value.
        If lOffset > 0 Then
            If lOffsetFieldCount = 1 Then
                szWhereClause = " WHERE " & szOffsetFieldName & "=" & CStr(lOffset)
            End If
        Else
            szOffsetRenvaDexField = String.Empty
        End If
        bFirstPass = True

        sbLine = New System.Text.StringBuilder()
        If Open(szSQLString & szWhereClause & szOrderClause, True) Then
            If bWriteHeader Then
                'Write the header line.
                Dim szTableName As String = Me.RenvaDexSendTableName
                ' The comparison ignores case: "plus", "Plus" and "PLUS" are all sent as PLU.
                If szTableName.ToLower = "plus" Then
                    szTableName = "PLU"
                End If
                If szFieldNames.Length > 0 Then
                    cUtilities.WriteLine(objFs, "H" & Chr(31) & szTableName & Chr(31) & szFieldNames)
                End If
            End If
            Dim lPreviousOffsetFieldValue As Long = -1
            Dim lCurrentOffsetFieldValue As Long = -1

            Do While Not Me.EOF
                szFieldValue = String.Empty
                sbLine.Remove(0, sbLine.Length)
                bFirstPass = True
                For i = 0 To col.Count - 1
                    objField = CType(col.Items(i), cFieldInfo)

                    ' Fields without a RenvaDexFieldName are left out of D lines.
                    If objField.Type <> cFieldInfo.enumdbFieldType.KeyField AndAlso objField.RenvaDexFieldName.Length > 0 Then
                        Select Case objField.Type
                            Case cFieldInfo.enumdbFieldType.StringField
                                szRenvaDexFieldValue = Me.Fields(objField.FieldName, Nothing)
                            Case cFieldInfo.enumdbFieldType.nVarCharField
                                szRenvaDexFieldValue = CType(Me.Fields(objField.FieldName, Nothing), String)
                                ' Replacing CRLF with Chr(127) keeps a multi-line value on one
                                ' output line, so each record stays one line.
                                szRenvaDexFieldValue = szRenvaDexFieldValue.Replace(vbCrLf, Chr(127))
                            Case cFieldInfo.enumdbFieldType.BitField
                                Dim blnChk As Boolean = CType(Me.Fields(objField.FieldName, Nothing), Boolean)
                                If blnChk Then
                                    szRenvaDexFieldValue = "1"
                                Else
                                    szRenvaDexFieldValue = "0"
                                End If
                            Case cFieldInfo.enumdbFieldType.DateTime
                                szRenvaDexFieldValue = MakeSqlDate(CType(Me.Fields(objField.FieldName, Nothing), Date), False)
                            Case cFieldInfo.enumdbFieldType.SmallDateTime
                                szRenvaDexFieldValue = MakeSqlDate(CType(Me.Fields(objField.FieldName, Nothing), Date), False)
                            Case Else
                                szRenvaDexFieldValue = Me.Fields(objField.FieldName, Nothing)
                        End Select

                        ' The prefix goes in front of the first written value. For example, with
                        ' offset name ProgNo, lOffset 3 and values A and B, the line is D, ProgNo,
                        ' 3, A, B joined by Chr(31).
                        If bFirstPass Then
                            sbLine.Append("D")
                            sbLine.Append(Chr(31))
                            sbLine.Append(szOffsetRenvaDexField)
                            sbLine.Append(Chr(31))
                            sbLine.Append(lOffset)
                            sbLine.Append(Chr(31))
                            bFirstPass = False
                        Else
                            ' The separator goes before each value after the first, so a key
                            ' field last leaves none behind.
                            sbLine.Append(Chr(31))
                        End If
                        sbLine.Append(szRenvaDexFieldValue)
                    End If
                Next
                'Check for change in offset field.
                If szOffsetFieldName.Length > 0 Then
                    Try
                        lCurrentOffsetFieldValue = CLng(Me.Fields(szOffsetFieldName, Nothing))
                    Catch ex As Exception
                        lCurrentOffsetFieldValue = -1
                    End Try
                    lPreviousOffsetFieldValue = lCurrentOffsetFieldValue
                End If
                ' One line is written per row. A row whose non-key fields all lack a RenvaDex name
                ' yields an empty line.
                cUtilities.WriteLine(objFs, sbLine.ToString)
                MoveNext()
            Loop
        End If

        Close()
        Return bFirstRecord
    End Function

    ''' <summary>
    ''' Name under which the table is sent. It defaults to RenvaDexTableName and can be overridden
    ''' per table.
    ''' </summary>
    Public Overridable Function RenvaDexSendTableName() As String
        Return Me.RenvaDexTableName
    End Function

    ''' <summary>
    ''' Writes this table into one or more files named RenvaDexSendProg_&lt;TableName&gt;(n).txt
    ''' under szAppPath, with n counting from 0, and returns one cRenvaDexSendFileResult per file.
    ''' Returns an empty list when there are no non-key fields or the query fails to open. If a file
    ''' cannot be opened, only the files finished so far are returned.
    ''' </summary>
    Public Overridable Function CreateRenvaDexProgData(ByVal szAppPath As String, ByVal objProg As cProgInfo, ByVal lOffset As Long, ByVal iEcrNo As Integer) As ArrayList
        Dim objFs As StreamWriter = Nothing
        Dim arrFiles As New ArrayList
        Dim szFileName As String = String.Empty
        Dim objRec As cRenvaDexSendFileResult
        Dim i As Integer
        Dim szFieldValue As String = String.Empty
        Dim szSQLString As String = "Select "
        Dim szWhereClause As String = String.Empty
        Dim szOrderClause As String = String.Empty
        Dim szInsertString As String = String.Empty
        Dim szOffsetFieldName As String = String.Empty
        Dim lOffsetFieldCount As Integer = 0
        Dim szOffsetRenvaDexField As String = String.Empty

        Dim objField As cFieldInfo
        Dim col As cCollection = Me.FieldInfo
        Dim szRenvaDexFieldValue As String = String.Empty
        Dim szFieldNames As String = String.Empty
        Dim bFirstPass As Boolean
        Dim sbLine As System.Text.StringBuilder
        Dim bContinued As Boolean = False


        For i = 0 To col.Count - 1
            objField = CType(col.Item(i), cFieldInfo)
            If objField.Type <> cFieldInfo.enumdbFieldType.KeyField Then
                szSQLString = szSQLString & objField.FieldName
                szInsertString = szInsertString & objField.FieldName
                If i <> col.Count - 1 Then
                    szSQLString = szSQLString & ","
                    szInsertString = szInsertString & ","
                End If
                If szFieldNames.Length > 0 Then szFieldNames = szFieldNames & Chr(31)
                szFieldNames = szFieldNames & objField.RenvaDexFieldName

            End If
            If objField.OffsetField Then
                lOffsetFieldCount = lOffsetFieldCount + 1
                szOffsetFieldName = objField.FieldName
                szOffsetRenvaDexField = objField.RenvaDexFieldName
                If szOrderClause.Length = 0 Then
                    szOrderClause = " ORDER BY " & szOffsetFieldName
                End If
            End If
        Next

        ' With no non-key fields there is nothing to select, so no file is created.
        If szInsertString.Length = 0 Then Return arrFiles

        If szSQLString.Length > 0 AndAlso Mid(szSQLString, szSQLString.Length, 1) = "," Then
            szSQLString = Mid(szSQLString, 1, szSQLString.Length - 1)
        End If

        szSQLString = szSQLString & " FROM " & TableName
        ' This follows the same offset rules as CreateRenvaDexRecordString. A positive lOffset
        ' filters only when there is exactly one offset field; otherwise the offset name stored
        ' with each file is blank.
        If lOffset > 0 Then
            If lOffsetFieldCount = 1 Then
                szWhereClause = " WHERE " & szOffsetFieldName & "=" & CStr(lOffset)
            End If
        Else
            szOffsetRenvaDexField = String.Empty
        End If
        ' Unlike CreateRenvaDexRecordString, this method also applies the program's filter, ANDed
        ' after any offset filter.
        If objProg IsNot Nothing AndAlso objProg.szWhereClause <> String.Empty Then
            If szWhereClause <> String.Empty Then
                szWhereClause = szWhereClause & " AND " & objProg.szWhereClause
            Else
                szWhereClause = " WHERE " & objProg.szWhereClause
            End If
        End If

        bFirstPass = True

        sbLine = New System.Text.StringBuilder()
        If Open(szSQLString & szWhereClause & szOrderClause, True) Then
            ' The first file, index 0, is created only after the query opens. Any old file of that
            ' name is deleted first. szAppPath is joined to the file name directly, so it must
            ' already end with a path separator.
            If objFs Is Nothing Then
                szFileName = "RenvaDexSendProg_" & Me.TableName & "(" & arrFiles.Count & ").txt"
                cUtilities.DeleteFile(szAppPath & szFileName)
                objFs = cUtilities.OpenStreamWriter(szAppPath & szFileName, False, False)
                If objFs Is Nothing Then Return arrFiles
            End If
            If szFieldNames.Length > 0 Then
                ' Each file starts with a header line: the send table name, then the non-key
                ' RenvaDex field names, all joined by Chr(31).
                cUtilities.WriteLine(objFs, Me.RenvaDexSendTableName & Chr(31) & szFieldNames)
            End If
            Dim lLinesWritten As Long = 0
            Dim lPreviousOffsetFieldValue As Long = -1
            Dim lCurrentOffsetFieldValue As Long = -1
            Dim bCreateNewFile As Boolean = False
            Do While Not Me.EOF
                szFieldValue = String.Empty
                sbLine.Remove(0, sbLine.Length)
                bFirstPass = True
                For i = 0 To col.Count - 1
                    objField = CType(col.Items(i), cFieldInfo)

                    If objField.Type <> cFieldInfo.enumdbFieldType.KeyField AndAlso objField.RenvaDexFieldName.Length > 0 Then
                        Select Case objField.Type
                            Case cFieldInfo.enumdbFieldType.StringField
                                szRenvaDexFieldValue = Me.Fields(objField.FieldName, Nothing)
                            Case cFieldInfo.enumdbFieldType.nVarCharField
                                szRenvaDexFieldValue = CType(Me.Fields(objField.FieldName, Nothing), String)
                                szRenvaDexFieldValue = szRenvaDexFieldValue.Replace(vbCrLf, Chr(127))
                            Case cFieldInfo.enumdbFieldType.BitField
                                Dim blnChk As Boolean = CType(Me.Fields(objField.FieldName, Nothing), Boolean)
                                If blnChk Then
                                    szRenvaDexFieldValue = "1"
                                Else
                                    szRenvaDexFieldValue = "0"
                                End If
                            Case cFieldInfo.enumdbFieldType.DateTime
                                szRenvaDexFieldValue = MakeSqlDate(CType(Me.Fields(objField.FieldName, Nothing), Date), False)
                            Case cFieldInfo.enumdbFieldType.SmallDateTime
                                szRenvaDexFieldValue = MakeSqlDate(CType(Me.Fields(objField.FieldName, Nothing), Date), False)
                            Case Else
                                szRenvaDexFieldValue = Me.Fields(objField.FieldName, Nothing)
                        End Select

                        If bFirstPass Then
                            ' Data lines start with the send table name instead of a D marker. For
                            ' example, a PLUS table with values 12 and Cola gives PLU, 12, Cola
                            ' joined by Chr(31) when RenvaDexSendTableName is overridden to PLU.
                            sbLine.Append(Me.RenvaDexSendTableName()) 'Destination Tablename.
                            sbLine.Append(Chr(31))
                            bFirstPass = False
                        Else
                            ' The separator goes before each value after the first, so a key
                            ' field last leaves none behind.
                            sbLine.Append(Chr(31))
                        End If
                        sbLine.Append(szRenvaDexFieldValue)
                    End If
                Next

                'Check for change in offset field.
                bCreateNewFile = False
                ' A split point is any row whose offset value differs from the previous row's
                ' value or cannot be read as a Long. The previous value starts at -1, so the first
                ' row always counts as a change. Rows that share an offset value are never
                ' separated across files.
                If szOffsetFieldName.Length > 0 Then
                    Try
                        lCurrentOffsetFieldValue = CLng(Me.Fields(szOffsetFieldName, Nothing))
                    Catch ex As Exception
                        lCurrentOffsetFieldValue = -1
                        bCreateNewFile = True
                    End Try
                    If lCurrentOffsetFieldValue <> lPreviousOffsetFieldValue Then bCreateNewFile = True
                    lPreviousOffsetFieldValue = lCurrentOffsetFieldValue
                Else

                    'Offset Field Not Provided. Assume 1 Record Is All To Be Sent.
                    bCreateNewFile = True
                End If
                lLinesWritten = lLinesWritten + 1
                ' The counter is incremented before this test, and a split happens before the
                ' current row is written. With no offset field, every row is a split point, so
                ' rows 1 to 19 go to file 0 and row 20 starts file 1. Each later file then also
                ' holds 19 rows. With an offset field, a file grows past 19 rows until the offset
                ' value changes.
                If lLinesWritten >= 20 And bCreateNewFile Then
                    cUtilities.CloseStreamWriter(objFs)
                    objRec = New cRenvaDexSendFileResult
                    ' The finished file's entry records its full path. m_bIsContinue is False only
                    ' for the first file and True for every later one.
                    objRec.m_szFileName = szAppPath & szFileName
                    objRec.m_bIsContinue = bContinued
                    objRec.m_szOffsetField = szOffsetRenvaDexField
                    bContinued = True
                    arrFiles.Add(objRec)
                    'Need To create new file to hold data.
                    szFileName = "RenvaDexSendProg_" & Me.TableName & "(" & arrFiles.Count & ").txt"
                    cUtilities.DeleteFile(szAppPath & szFileName)
                    ' The next file is opened here only if objFs is Nothing after the close above.
                    If objFs Is Nothing Then
                        objFs = cUtilities.OpenStreamWriter(szAppPath & szFileName, False, False)
                        If objFs Is Nothing Then Return arrFiles
                    End If

                    If szFieldNames.Length > 0 Then
                        cUtilities.WriteLine(objFs, Me.RenvaDexSendTableName & Chr(31) & szFieldNames)
                    End If
                    lLinesWritten = 0L
                End If
                cUtilities.WriteLine(objFs, sbLine.ToString)
                MoveNext()
            Loop
        End If

        Me.Close()
        ' The last open file is always added, so a query with no rows still returns one file
        ' holding only the header line.
        If Not objFs Is Nothing Then
            cUtilities.CloseStreamWriter(objFs)
            objRec = New cRenvaDexSendFileResult
            objRec.m_szFileName = szAppPath & szFileName
            objRec.m_bIsContinue = bContinued
            objRec.m_szOffsetField = szOffsetRenvaDexField
            bContinued = True
            arrFiles.Add(objRec)
        End If
        Return arrFiles
    End Function

    ''' <summary>
    ''' Delegates to CreateBackOfficeProgData with both a header and the program number as the first
    ''' column of each line. Its Boolean result is not passed on.
    ''' </summary>
    Public Overridable Sub CreateRemoteCommsGetProgram(ByVal objFs As StreamWriter, ByVal objProg As cProgInfo, ByVal szParams As String, ByVal objThisEcr As cECRRec, szSep As String)

        Me.CreateBackOfficeProgData(objFs, objProg, True, True, objThisEcr, szSep)
    End Sub

    Public Overridable Sub ImportRemoteCommsSetProgram(szFileName As String, objProg As cProgInfo, ByVal szParams As String)
    End Sub

    ''' <summary>
    ''' Writes a header line and one line per row to objFs. Each line starts with either the program
    ''' number (header "0") or the table name, depending on bOutputProgNotTable. The return is False
    ''' only when objFs is Nothing; a query that fails to open still returns True with nothing
    ''' written.
    ''' </summary>
    Public Overridable Function CreateBackOfficeProgData(ByVal objFs As StreamWriter, ByVal objProg As cProgInfo, ByVal bWantHeader As Boolean, ByVal bOutputProgNotTable As Boolean, objThisEcr As cECRRec, ByVal szSep As String) As Boolean
        'Write prog data in text file for sending to back-office.
        Dim i As Integer
        Dim szFieldValue As String = String.Empty
        Dim szSQLString As String = "Select "
        Dim szWhereClause As String = String.Empty
        Dim szOrderClause As String = String.Empty
        Dim szInsertString As String = String.Empty
        Dim szOffsetFieldName As String = String.Empty
        Dim lOffsetFieldCount As Integer = 0

        Dim objField As cFieldInfo
        Dim col As cCollection = Me.FieldInfo
        Dim szRenvaDexFieldValue As String = String.Empty
        Dim bFirstPass As Boolean
        Dim sbLine As System.Text.StringBuilder
        Dim szFieldNames As String = String.Empty
        Dim szSeparator As String = ","
        Dim szLineSeparator As String = Chr(31)

        ' The caller owns objFs. This method only writes lines to it and never closes it.
        If objFs Is Nothing Then Return False
        ' Column names in the query are joined with ","; a non-empty szSep replaces the Chr(31)
        ' between line fields.
        If szSep.Length > 0 Then
            szLineSeparator = szSep
        End If
        For i = 0 To col.Count - 1
            objField = CType(col.Item(i), cFieldInfo)
            If objField.Type <> cFieldInfo.enumdbFieldType.KeyField Then
                szSQLString = szSQLString & objField.FieldName
                szInsertString = szInsertString & objField.FieldName
                ' These header names are the database column names, not the RenvaDex names that
                ' the other exporters use.
                szFieldNames = szFieldNames & objField.FieldName
                If i <> col.Count - 1 Then
                    szSQLString = szSQLString & szSeparator
                    szInsertString = szInsertString & szSeparator
                    szFieldNames = szFieldNames & szLineSeparator
                End If
            End If
            If objField.OffsetField Then
                lOffsetFieldCount = lOffsetFieldCount + 1
                szOffsetFieldName = objField.FieldName
            End If
        Next

        szSQLString = szSQLString & " FROM " & TableName
        ' No offset filter or ordering is applied here. Only the program's filter selects rows,
        ' and they come in the order the query returns them.
        If objProg IsNot Nothing AndAlso objProg.szWhereClause <> String.Empty Then
            If szWhereClause <> String.Empty Then
                szWhereClause = szWhereClause & " AND " & objProg.szWhereClause
            Else
                szWhereClause = " WHERE " & objProg.szWhereClause
            End If
        End If
        bFirstPass = True

        sbLine = New System.Text.StringBuilder()
        ' The header is written only after Open succeeds, so a failed query leaves objFs
        ' untouched.
        If Open(szSQLString & szWhereClause & szOrderClause, False) Then
            If bWantHeader Then
                sbLine.Remove(0, sbLine.Length)
                ' In program mode the header's first column is the literal "0". Data lines carry
                ' the program number in that position.
                If bOutputProgNotTable Then
                    sbLine.Append("0")
                Else
                    sbLine.Append(Me.TableName)
                End If
                sbLine.Append(szLineSeparator)
                sbLine.Append(szFieldNames)
                cUtilities.WriteLine(objFs, sbLine.ToString)
            End If
            Do While Not Me.EOF
                szFieldValue = String.Empty
                sbLine.Remove(0, sbLine.Length)
                bFirstPass = True
                For i = 0 To col.Count - 1
                    objField = CType(col.Items(i), cFieldInfo)

                    ' Every non-key field is written, whether or not it has a RenvaDexFieldName.
                    If objField.Type <> cFieldInfo.enumdbFieldType.KeyField Then
                        Select Case objField.Type
                            Case cFieldInfo.enumdbFieldType.StringField
                                szRenvaDexFieldValue = Me.Fields(objField.FieldName, Nothing)
                            Case cFieldInfo.enumdbFieldType.nVarCharField
                                szRenvaDexFieldValue = CType(Me.Fields(objField.FieldName, Nothing), String)
                                szRenvaDexFieldValue = szRenvaDexFieldValue.Replace(vbCrLf, Chr(127))
                            Case cFieldInfo.enumdbFieldType.BitField
                                Dim blnChk As Boolean = CType(Me.Fields(objField.FieldName, Nothing), Boolean)
                                If blnChk Then
                                    szRenvaDexFieldValue = "1"
                                Else
                                    szRenvaDexFieldValue = "0"
                                End If
                            Case cFieldInfo.enumdbFieldType.DateTime
                                szRenvaDexFieldValue = MakeSqlDate(CType(Me.Fields(objField.FieldName, Nothing), Date), False)
                            Case cFieldInfo.enumdbFieldType.SmallDateTime
                                szRenvaDexFieldValue = MakeSqlDate(CType(Me.Fields(objField.FieldName, Nothing), Date), False)
                            Case Else
                                szRenvaDexFieldValue = Me.Fields(objField.FieldName, Nothing)
                        End Select

                        If bFirstPass Then
                            If bOutputProgNotTable Then
                                ' ProgramNo is read on every row when bOutputProgNotTable is True,
                                ' so objProg must not be Nothing in that mode if any row is
                                ' returned.
                                sbLine.Append(CInt(objProg.ProgramNo))
                            Else
                                sbLine.Append(Me.TableName)
                            End If

                            sbLine.Append(szLineSeparator)
                            bFirstPass = False
                        End If
                        sbLine.Append(szRenvaDexFieldValue)
                        If i <> col.Count - 1 Then
                            sbLine.Append(szLineSeparator)
                        End If
                    End If
                Next
                ' A failed write drops only that row's line. The loop goes on to the next row.
                Try
                    cUtilities.WriteLine(objFs, sbLine.ToString)
                Catch ex As Exception

                End Try
                MoveNext()
            Loop
        End If

        Me.Close()
        Return True
    End Function

    ''' <summary>
    ''' Stores the path in the shared m_szAppPath field, so the value applies to all cRecordset
    ''' instances.
    ''' </summary>
    Public Shared Sub SetAppPath(ByVal szAppPath As String)
        m_szAppPath = szAppPath
    End Sub

End Class
