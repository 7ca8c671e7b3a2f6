''' <summary>
''' Defines the table of report keyboard buttons, one row per key identified by keyboard, page, row
''' and column, on top of cRecordset. The first instance builds the shared field, program and index
''' definitions, and every later instance reuses them. Rows arrive from RenvaDex as Chr(3)-separated
''' lines: the table is emptied first, then each line is inserted or updated by its key columns. A
''' shared cache maps each keyboard number to a cKeyboardDetCache of its buttons. Cache rebuilds it,
''' UpdateCache and RemoveCacheRec maintain it row by row, and FindCache builds it on first use.
''' InitStaticEntrys seeds an "Exit Mode" button when the table is empty.
''' </summary>
Public Class cReportsKeybDet
    Inherits cRecordset


    ''' <summary>
    ''' These three collections are Shared, so every instance of the class sees the definitions the
    ''' first constructor built. The overriding properties below return them directly.
    ''' </summary>
    Private Shared m_FieldInfo As EposDatabase.cCollection
    Private Shared m_CollProgramInfo As EposDatabase.cCollection
    Private Shared m_CollIndexes As EposDatabase.cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As EposDatabase.cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As EposDatabase.cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Empties the local table before a RenvaDex fetch so that the incoming lines fully replace its
    ''' contents. The cache is cleared only when the delete succeeds; otherwise this returns False
    ''' and leaves the cache as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As EposDatabase.cRecordset.cProgInfo) As Boolean
        If Execute("Delete From " & TableName, True) Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Applies one RenvaDex line to the table. It inserts a new row when no row matches the key
    ''' columns, updates the row when exactly one matches, and leaves the table alone when several
    ''' match. Lines that are Nothing or empty, or whose number of Chr(3)-separated values differs
    ''' from the number of fields, are ignored.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        If szLine IsNot Nothing Then
            If szLine.Length > 0 Then
                Dim arrSplit() As String = szLine.Split(Chr(3))
                Dim objField As cFieldInfo
                Dim szWhereClause, szData As String
                szWhereClause = String.Empty
                ' Values are matched to fields by position, so the counts must agree exactly.
                If arrSplit.Length = arrFields.Count Then
                    Dim i As Integer
                    For i = 0 To arrFields.Count - 1
                        objField = arrFields(i)
                        If objField IsNot Nothing Then
                            Dim bProcessed As Boolean
                            ' Only KeyboardNo, PageNo, KeyRow and KeyCol form the lookup key, in
                            ' the order they appear in arrFields. For example, those fields with
                            ' values 2, 1, 1 and 3 give " WHERE KeyboardNo=2 AND PageNo=1 AND
                            ' KeyRow=1 AND KeyCol=3".
                            Select Case objField.FieldName.ToLower
                                Case "keyboardno"
                                    bProcessed = True
                                Case "pageno"
                                    bProcessed = True
                                Case "keyrow"
                                    bProcessed = True
                                Case "keycol"
                                    bProcessed = True
                                Case Else
                                    bProcessed = False
                            End Select
                            If bProcessed Then
                                If szWhereClause.Length > 0 Then
                                    szWhereClause &= " AND "
                                Else
                                    szWhereClause &= " WHERE "
                                End If
                                Dim lKeyValue As Long
                                ' A key value that is not a whole number is filtered as 0, because
                                ' TryParse leaves lKeyValue at 0 on failure.
                                Long.TryParse(arrSplit(i), lKeyValue)
                                szWhereClause &= objField.FieldName & "=" & lKeyValue
                            End If
                        End If
                    Next

                    ' Without any key field in the line, no row can be located, so nothing is
                    ' written.
                    If szWhereClause.Length > 0 Then
                        If Open("Select * From " & TableName & szWhereClause, False) Then
                            ' Zero matches means EOF and a new row; one match means edit in place.
                            ' More than one match skips the write, but the recordset is still
                            ' closed.
                            If RecordCount <= 1 Then
                                If EOF Then
                                    AddNew()
                                Else
                                    Edit()
                                End If
                                For i = 0 To arrFields.Count - 1
                                    objField = arrFields(i)
                                    If objField IsNot Nothing Then
                                        szData = arrSplit(i)
                                        Select Case objField.Type
                                            Case cFieldInfo.enumdbFieldType.DateTime
                                                ' Dates are expected as "day/month/year
                                                ' hour:minute:second" with exactly one space. A
                                                ' value without that single space leaves the field
                                                ' unset.
                                                Dim arrDateTime() As String = szData.Split(" ")
                                                If arrDateTime.Length = 2 Then
                                                    Dim szDate, szTime As String
                                                    szDate = arrDateTime(0)
                                                    szTime = arrDateTime(1)
                                                    Dim arrDate() As String = szDate.Split("/")
                                                    Dim arrTime() As String = szTime.Split(":")
                                                    Dim iYear, iMonth, iDay As Integer
                                                    Dim iHour, iMinute, iSecond As Integer
                                                    ' Each part is converted separately inside its own
                                                    ' Try. A part that cannot convert, or a date or time
                                                    ' without exactly three parts, stays 0 and is still
                                                    ' passed to MakeDate.
                                                    If arrDate.Length = 3 Then
                                                        Try
                                                            iDay = arrDate(0)
                                                        Catch ex As Exception

                                                        End Try
                                                        Try
                                                            iMonth = arrDate(1)
                                                        Catch ex As Exception

                                                        End Try
                                                        Try
                                                            iYear = arrDate(2)
                                                        Catch ex As Exception

                                                        End Try
                                                    End If
                                                    If arrTime.Length = 3 Then
                                                        Try
                                                            iHour = arrTime(0)
                                                        Catch ex As Exception

                                                        End Try
                                                        Try
                                                            iMinute = arrTime(1)
                                                        Catch ex As Exception

                                                        End Try
                                                        Try
                                                            iSecond = arrTime(2)
                                                        Catch ex As Exception

                                                        End Try
                                                    End If
                                                    Dim dt As Date
                                                    dt = cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)
                                                    Fields(objField.FieldName) = dt
                                                End If
                                            Case cFieldInfo.enumdbFieldType.BitField
                                                ' Only the text "1" counts as True; any other value,
                                                ' including "true", stores False.
                                                If arrSplit(i) = "1" Then
                                                    Fields(objField.FieldName) = True
                                                Else
                                                    Fields(objField.FieldName) = False
                                                End If
                                            Case Else
                                                ' All other field types are stored as the raw text
                                                ' from the line.
                                                Fields(objField.FieldName) = szData
                                        End Select
                                    End If
                                Next
                                Update()
                            End If
                            Close()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared map from keyboard number to that keyboard's cached buttons. It stays Nothing until
    ''' Cache or UpdateCache creates it.
    ''' </summary>
    Private Shared m_Cache As System.Collections.Generic.Dictionary(Of Long, cKeyboardDetCache)

    ''' <summary>
    ''' Empties the shared map but keeps the instance. Because FindCache only rebuilds when the map
    ''' is Nothing, lookups after this return Nothing until Cache or UpdateCache refills it.
    ''' </summary>
    Public Sub ClearCache()
        If Not m_Cache Is Nothing Then
            m_Cache.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The name sent to RenvaDex is the local table name, while fetching uses RenvaDexTableName,
    ''' set in the constructor.
    ''' </summary>
    Public Overrides Function RenvaDexSendTableName() As String
        Return "ReportsKeybDet"
    End Function

    Public Sub New()
        ' The local table and the RenvaDex feed use different names for the same data.
        TableName = "ReportsKeybDet"
        RenvaDexTableName = "KeyboardDet"

        ' Program, field and index definitions are built only when the shared collections are
        ' still Nothing, which happens on the first construction.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eReportsKeyboard, "Reports Keyboard Det", "frmReportKeyboardSetup", 0, False, True, False, True, True, True, True, False, String.Empty, False, "KeyboardType=2")
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            ' Cache reads result-set column 1 as the keyboard number, so ID must stay first and
            ' KeyboardNo second in this list.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("KeyboardNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "KeyboardNo")
            AddField("KeyRow", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyRow")
            AddField("KeyCol", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyCol")
            AddField("KeyText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "KeyText")
            AddField("KeyColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyColour")
            AddField("KeyType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyType")
            AddField("KeyOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyOffset")
            AddField("KeysRight", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeysRight")
            AddField("KeysDown", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeysDown")
            AddField("FontFamily", cFieldInfo.enumdbFieldType.nVarCharField, 0, 35, False, "FontFamily")
            AddField("FontSize", cFieldInfo.enumdbFieldType.NumericField, 2, 6, False, "FontSize")
            AddField("FontBold", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "FontBold")
            AddField("TextColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TextColour")
            AddField("PageNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PageNo")
            AddField("BtnImagePos", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BtnImagePos")
            AddField("SecurityGroups", cFieldInfo.enumdbFieldType.StringField, 0, 100, False, "SecurityGroups")
            AddField("SecurityEnabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "SecurityEnabled")
            AddField("ImageFileName", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, "ImageFileName")
            AddField("ButtonGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ButtonGroupNo")
            AddField("UseItemDescription", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "UseItemDescription")
            AddField("TextAlignment", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TextAlignment")

            AddField("Modifier", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Modifier")
            AddField("PromptGroup", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PromptGroup")
        End If

        ' Each ReDim without Preserve creates a fresh array, so the array handed to an earlier
        ' AddIndex call is not overwritten when the next index is filled.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrFields() As String

            ReDim arrFields(2)
            arrFields(0) = "KeyboardNo"
            arrFields(1) = "KeyRow"
            arrFields(2) = "KeyCol"
            AddIndex(1, arrFields, False)
            ReDim arrFields(0)
            arrFields(0) = "KeyboardNo"
            AddIndex(2, arrFields, False)
            ReDim arrFields(1)
            arrFields(0) = "KeyboardNo"
            arrFields(1) = "PageNo"
            AddIndex(3, arrFields, False)
        End If
    End Sub

    ''' <summary>
    ''' Opens the keys of one keyboard, narrowed by page, row and column only when each is above 0,
    ''' so 0 means "any". Note that the column parameter comes before the row. The function returns
    ''' True when at least one row matched. After a successful Open the recordset stays open even
    ''' when nothing matched.
    ''' </summary>
    Public Overloads Function Find(ByVal iKeybNo As Integer, ByVal iPageNo As Integer, ByVal iCol As Integer, ByVal iRow As Integer, ByVal bReadonly As Boolean) As Boolean
        Dim szSQL As String
        szSQL = "Select * From " & TableName
        szSQL &= " Where KeyboardNo = " & iKeybNo
        If iPageNo > 0 Then
            szSQL &= " And PageNo = " & iPageNo
        End If
        If iRow > 0 Then
            szSQL &= " And KeyRow = " & iRow
        End If
        If iCol > 0 Then
            szSQL &= " And KeyCol = " & iCol
        End If
        If Open(szSQL, bReadonly) Then
            Return Not EOF
        End If
        Return False
    End Function


    ''' <summary>
    ''' Rebuilds the whole shared cache from the table ordered by keyboard and page. On SQL Server
    ''' Compact it reads a forward result set and builds each record from it directly. Other
    ''' backends walk a read-only recordset and reuse UpdateCache for each row. The recordset is
    ''' closed at the end whether or not opening succeeded.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Generic.Dictionary(Of Long, cKeyboardDetCache)
        Else
            m_Cache.Clear()
        End If
        If DatabaseType = eDatabase.eSqlCompact Then
            Dim dtStart As Date
            dtStart = Date.Now
            Dim bOK As Boolean
            bOK = OpenResultSet(String.Empty, "KeyboardNo,PageNo")
            If bOK Then
                While OpenResultSetRead()
                    Dim lKeybNo As Long
                    Dim objCache As cKeyboardDetCache
                    ' Column 1 of the result set is KeyboardNo because of the field order defined
                    ' in the constructor.
                    lKeybNo = OpenResultSetItemDecimal(1)
                    If m_Cache.ContainsKey(lKeybNo) Then
                        objCache = m_Cache(lKeybNo)
                    Else
                        objCache = New cKeyboardDetCache
                        m_Cache.Add(lKeybNo, objCache)
                    End If
                    Dim objDet As cKeyboardDetRec
                    objDet = New cKeyboardDetRec
                    objDet.InitFromSqlCeResultSet(lKeybNo, Me)
                    objCache.AddDet(objDet)
                End While
            End If
            Dim ts As TimeSpan
            ts = Date.Now - dtStart
        Else
            Dim bOK As Boolean
            ' UpdateCache reads the current row's fields, so it must be called before MoveNext
            ' moves off that row.
            bOK = Open("Select * from " & TableName & " order by KeyboardNo,PageNo", True)
            If bOK Then
                While EOF = False
                    UpdateCache()
                    MoveNext()
                End While
            End If
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Keyed by keyboard number only, which is also the key of the shared cache map.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("KeyboardNo")
        End Get
    End Property

    ''' <summary>
    ''' Expects a key of the form "keyboard,page,column,row"; for example "1,2,3,4" removes page 2,
    ''' column 3, row 4 from keyboard 1. A key with any other number of parts leaves all four values
    ''' at 0, so the lookup targets keyboard 0.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim arrKeyParts() As String
        arrKeyParts = szKey.Split(",")
        Dim lKeybNo, lKeybPage, lCol, lRow As Long
        lKeybNo = 0
        lKeybPage = 0
        lCol = 0
        lRow = 0
        If arrKeyParts.Length = 4 Then
            lKeybNo = arrKeyParts(0)
            lKeybPage = arrKeyParts(1)
            lCol = arrKeyParts(2)
            lRow = arrKeyParts(3)
        End If
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lKeybNo) Then
                Dim objCache As cKeyboardDetCache
                objCache = m_Cache(lKeybNo)
                If Not objCache Is Nothing Then
                    objCache.RemoveDet(lKeybPage, lCol, lRow)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the current row as a new record in its keyboard's group, creating the map and the group
    ''' when they do not exist yet. It does not look for an existing record for the same key before
    ''' adding.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKeybNo As Long
        Dim objCache As cKeyboardDetCache
        lKeybNo = Fields("KeyboardNo")
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Generic.Dictionary(Of Long, cKeyboardDetCache)
        End If
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lKeybNo) Then
                objCache = m_Cache(lKeybNo)
            Else
                objCache = New cKeyboardDetCache
                m_Cache.Add(lKeybNo, objCache)
            End If
            Dim objDet As cKeyboardDetRec
            objDet = New cKeyboardDetRec
            objDet.InitFromDatabase(Me)
            objCache.AddDet(objDet)
        End If
    End Sub

    ''' <summary>
    ''' Removes every key except those belonging to keyboard 1. The cache is not cleared here.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Execute("DELETE FROM " & TableName & " WHERE KEYBOARDNO <> 1", True)
    End Sub

    ''' <summary>
    ''' Looks up one keyboard's group by keyboard number, building the whole cache on first use. It
    ''' returns Nothing when the keyboard has no rows or the cache was only cleared.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cKeyboardDetCache
        If m_Cache Is Nothing Then
            Cache()
        End If
        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache(lOffset)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a single key through its keyboard's group. The group lookup takes page, row, column in
    ''' that order, which differs from this method's column-before-row parameters.
    ''' </summary>
    Public Function FindCache(ByVal lKeyboardNo As Long, ByVal lPageNo As Long, ByVal lCol As Long, ByVal lRow As Long) As cKeyboardDetRec
        Dim objCache As cKeyboardDetCache
        Dim objRetVal As cKeyboardDetRec = Nothing
        objCache = FindCache(lKeyboardNo)
        If Not objCache Is Nothing Then
            objRetVal = objCache.FindCache(lPageNo, lRow, lCol)
        End If
        Return objRetVal
    End Function

    ''' <summary>
    ''' Seeds one default "Exit Mode" key at keyboard 1, page 1, row 1, column 1, but only when the
    ''' table has no rows. A separate instance does the work so this recordset's own position and
    ''' state are left untouched. The Find check avoids adding the key twice.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        If GetRecordCount("") = 0 Then
            Dim objReportKeyboardDefaultHome As cReportsKeybDet
            objReportKeyboardDefaultHome = New cReportsKeybDet
            Const PAGE_1 = 1
            If Not objReportKeyboardDefaultHome.Find("PageNo=" & PAGE_1 & " AND KeyboardNo=1 AND KeyRow=1 AND KeyCol=1", False) Then
                objReportKeyboardDefaultHome.AddNew()
                objReportKeyboardDefaultHome.Fields("KeyboardNo") = 1
                objReportKeyboardDefaultHome.Fields("PageNo") = 1
                objReportKeyboardDefaultHome.Fields("KeyRow") = 1
                objReportKeyboardDefaultHome.Fields("KeyCol") = 1
                objReportKeyboardDefaultHome.Fields("KeyText") = "Exit Mode"
                objReportKeyboardDefaultHome.Fields("KeyType") = CType(13, CustomControl.KeyboardControl.cButton.enumKeyTypes)
                objReportKeyboardDefaultHome.Fields("KeyOffset") = cFunctions.FunctionKey.ExitCurrentMode
                objReportKeyboardDefaultHome.Fields("KeysRight") = 1
                objReportKeyboardDefaultHome.Fields("KeysDown") = 1
                objReportKeyboardDefaultHome.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objReportKeyboardDefaultHome.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                ' Colours are stored as ARGB integers taken from the global button options,
                ' together with the default font name and size.
                objReportKeyboardDefaultHome.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objReportKeyboardDefaultHome.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objReportKeyboardDefaultHome.Update()
            End If
            objReportKeyboardDefaultHome.Close()
        End If
    End Sub

End Class
