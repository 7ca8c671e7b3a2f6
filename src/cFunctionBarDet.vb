''' <summary>
''' Maps the FunctionBarDet table, where each row is one button on a function bar. A button is
''' identified by its bar type (stored in KeyboardNo), page, row and column. The class also keeps a
''' shared in-memory copy of those buttons, grouped by bar type. The constructor fills shared field,
''' index and program descriptions once, and the overriding properties hand these to the cRecordset
''' base. Imports arrive one delimited line at a time: RenvaDexGetDataPreFetch first empties the
''' table and the cache, then DecodeRenvaDexLine inserts or updates one row per line, and lookups go
''' through FindCache, which builds the cache on first use via Cache and UpdateCache, while
''' RemoveCacheRec drops single entries. InitStaticEntrys seeds an Exit Mode button for four bar
''' types into an empty table, and InitStandardBar builds an unsaved default bar in memory.
''' </summary>
Public Class cFunctionBarDet
    Inherits cRecordset
    ''' <summary>
    ''' Column descriptions shared by every instance; built once by the first constructor and
    ''' returned by FieldInfo.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Buttons held in memory per bar type. Stays Nothing until Cache or UpdateCache runs;
    ''' ClearCache empties it without setting it back to Nothing.
    ''' </summary>
    Private Shared m_Cache As Dictionary(Of eFunctionBarTypes, cKeyboardDetCache)
    ''' <summary>
    ''' Program description shared by all instances and returned by ProgramInfo.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Index descriptions shared by all instances and returned by IndexInfo.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Sets the table names, and on the first instance only fills the three shared description
    ''' collections; later instances find them already set and skip that work.
    ''' </summary>
    Sub New()
        MyBase.New()
        TableName = "FunctionBarDet"

        ' Imports are read from the feed's KeyboardDet table, while sends go out as FunctionBarDet
        ' (see RenvaDexSendTableName).
        RenvaDexTableName = "KeyboardDet"

        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eFunctionBar, "Function Bar Det", "frmfunctionbarsetup", 0, True, True, False, True, True, True, True, False, String.Empty, False, "KeyboardType=3")
        End If


        ' Every column except ID repeats its own name as the last argument, and KeyboardNo is the
        ' only column whose fifth argument is True.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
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
        ' Three indexes are described: 1 covers KeyboardNo, KeyRow and KeyCol; 2 covers KeyboardNo
        ' alone; 3 covers KeyboardNo and PageNo, the pair InitPageList filters and selects on.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim IndexComponents(2) As String

            IndexComponents(0) = "KeyboardNo"
            IndexComponents(1) = "KeyRow"
            IndexComponents(2) = "KeyCol"
            AddIndex(1, IndexComponents, False)

            Dim indexKeyboardNo(0) As String
            indexKeyboardNo(0) = "KeyboardNo"
            AddIndex(2, indexKeyboardNo, False)

            Dim indexKeyboardNoPageNo(1) As String
            indexKeyboardNoPageNo(0) = "KeyboardNo"
            indexKeyboardNoPageNo(1) = "PageNo"
            AddIndex(3, indexKeyboardNoPageNo, False)
        End If


    End Sub
    ''' <summary>
    ''' Each value is what the KeyboardNo column holds for that bar, so table plan rows have
    ''' KeyboardNo = 2; the same value is the key of the shared cache.
    ''' </summary>
    Public Enum eFunctionBarTypes
        eNONE = 0
        eMainKeyboard = 1
        eTablePlan = 2
        eCondimentLists = 3
        eHandHeldMainKeyboard = 4
        eKioskMode = 5
    End Enum
    ''' <summary>
    ''' Runs before an import and deletes every row, so the incoming lines rebuild the table from
    ''' scratch. The cache is emptied only when the delete succeeds, so removed buttons are not
    ''' served from memory afterwards; a failed delete leaves table and cache untouched and returns
    ''' False.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If (Me.Execute("Delete From " & Me.TableName, True)) Then
            Me.ClearCache()
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The query filters on KeyboardNo, so the list shows the distinct pages of the given bar type
    ''' only.
    ''' </summary>
    Public Sub InitPageList(ByRef objView As CustomControl.RoundedListview, eType As eFunctionBarTypes, ByVal szAppPath As String)
        Dim szSql As String = "Select Distinct PageNo From " & Me.TableName & " Where KeyboardNo = " & CInt(eType)

        ' Each distinct page becomes one list item. Column 1 holds the number, column 2 a label
        ' such as "Page 3", and ItemData carries the number again for reading back the selection.
        ' If Open fails, nothing is added.
        If Me.Open(szSql, False) Then
            Do While Me.EOF <> True
                Dim objItem As New CustomControl.RoundedListview.RoundedListViewItem

                objItem(1, 1) = Me.LongValue("PageNo")
                objItem(2, 1) = "Page " & Me.LongValue("PageNo")
                objItem.ItemData = Me.LongValue("PageNo")

                objView.AddItem(objItem)

                Me.MoveNext()
            Loop
        End If
        ' Close runs whether or not Open succeeded.
        Me.Close()
    End Sub
    ''' <summary>
    ''' Applies one import line to the table. The line is split on Chr(3) and must have exactly as
    ''' many parts as arrFields has descriptions, with part i belonging to description i; otherwise
    ''' it is ignored. The values of KeyboardNo, PageNo, KeyRow and KeyCol pick the row that is
    ''' written.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        ' The date and time numbers are declared outside the field loop, so within one call they
        ' keep their values from one date field to the next.
        Dim iDateDay As Integer
        Dim iDateMonth As Integer
        Dim iDateYear As Integer

        Dim iTimeHour As Integer
        Dim iTimeMin As Integer
        Dim iTimeSec As Integer

        If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
            Dim Delimeters() As Char = {Chr(3)}
            Dim Parts() As String
            Parts = szLine.Split(Delimeters)
            Dim objFieldInfo As cFieldInfo
            Dim szWhere As String = String.Empty
            Dim szFieldName As String = String.Empty
            If Parts.Length = arrFields.Count Then
                For iLoop As Integer = 0 To arrFields.Count - 1
                    objFieldInfo = (CType(arrFields.Item(iLoop), cFieldInfo))
                    If objFieldInfo IsNot Nothing Then
                        Dim bOk As Boolean
                        ' Field names are compared in lower case, so the match ignores the case
                        ' used in arrFields.
                        Select Case objFieldInfo.FieldName.ToLower
                            Case "keyboardno", "pageno", "keyrow", "keycol"
                                bOk = True
                            Case Else
                                bOk = False
                        End Select
                        If bOk Then
                            If szWhere.Length > 0 Then
                                szWhere = szWhere & " AND "
                            Else
                                szWhere = szWhere & " WHERE "
                            End If
                            ' Val reads the leading number and CLng rounds it, so "12abc" gives 12
                            ' and a non-numeric part gives 0. With parts 1, 2, 3, 4 for the four
                            ' key fields in that arrFields order, the clause becomes " WHERE
                            ' KeyboardNo=1 AND PageNo=2 AND KeyRow=3 AND KeyCol=4".
                            szWhere = szWhere & objFieldInfo.FieldName & "=" & CLng(Val(Parts(iLoop)))
                        End If
                    End If
                Next

                ' A line whose descriptions include none of the four key fields produces no clause
                ' and writes nothing.
                If szWhere.Length > 0 Then
                    If Me.Open("Select * From " & Me.TableName & szWhere, False) Then
                        ' Zero matches adds a new row and one match edits it; when two or more
                        ' rows share the key, this line writes nothing.
                        If Me.RecordCount <= 1 Then
                            If Me.EOF Then
                                Me.AddNew()
                            Else
                                Me.Edit()
                            End If
                            For iLoop As Integer = 0 To arrFields.Count - 1
                                objFieldInfo = (CType(arrFields.Item(iLoop), cFieldInfo))
                                If objFieldInfo IsNot Nothing Then
                                    szFieldName = objFieldInfo.FieldName
                                    Dim szFieldValue As String = Parts(iLoop)
                                    Select Case objFieldInfo.Type
                                        ' Date values must be a date part and a time part
                                        ' separated by exactly one space; the date splits on "/"
                                        ' as day, month, year and the time on ":" as hour, minute,
                                        ' second. A value without exactly one space is not
                                        ' written.
                                        Case cFieldInfo.enumdbFieldType.DateTime
                                            Dim datetimeParts() As String
                                            datetimeParts = szFieldValue.Split(" "c)
                                            If datetimeParts.Length = 2 Then
                                                Dim datepart As String = datetimeParts(0)
                                                Dim timepart As String = datetimeParts(1)

                                                Dim dateparts() As String
                                                Dim timeparts() As String

                                                dateparts = datepart.Split("/"c)
                                                timeparts = timepart.Split(":"c)
                                                ' When the date or time part does not split into
                                                ' three pieces, its numbers are not read and keep
                                                ' their earlier values from this call, zero at
                                                ' first.
                                                If dateparts.Length = 3 Then
                                                    Try
                                                        iDateDay = CInt(dateparts(0))
                                                    Catch ex As Exception
                                                        ' Continue For moves on to the next field, so a date
                                                        ' with any non-numeric component is left unwritten
                                                        ' while the rest of the line is still applied.
                                                        Continue For
                                                    End Try
                                                    Try
                                                        iDateMonth = CInt(dateparts(1))
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                    Try
                                                        iDateYear = CInt(dateparts(2))
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try

                                                End If
                                                If timeparts.Length = 3 Then

                                                    Try
                                                        iTimeHour = CInt(timeparts(0))
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                    Try
                                                        iTimeMin = CInt(timeparts(1))
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                    Try
                                                        iTimeSec = CInt(timeparts(2))
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                End If
                                                Dim dteValue As Date = cUtilities.MakeDate(iDateDay, iDateMonth, iDateYear, iTimeHour, iTimeMin, iTimeSec)
                                                Me.Fields(objFieldInfo.FieldName) = dteValue
                                            End If
                                        Case cFieldInfo.enumdbFieldType.BitField
                                            ' Only the exact text "1" counts as True; "true", "-1"
                                            ' or an empty part all store False.
                                            If Parts(iLoop) = "1" Then
                                                Me.Fields(objFieldInfo.FieldName) = True
                                            Else
                                                Me.Fields(objFieldInfo.FieldName) = False
                                            End If
                                        Case Else
                                            ' All other types receive the raw text of the part
                                            ' unchanged.
                                            Me.Fields(objFieldInfo.FieldName) = szFieldValue


                                    End Select

                                End If
                            Next
                            ' Update writes the added or edited row; the shared cache is not
                            ' touched here.
                            Me.Update()

                        End If
                    End If
                    ' Close runs even when Open fails.
                    Me.Close()
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' An instance exists only after the constructor has run, so these shared collections are
    ''' already filled when any of the three properties is read.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
    Public Overrides Function RenvaDexSendTableName() As String
        Return "FunctionBarDet"
    End Function
    ''' <summary>
    ''' Opens the rows of one bar and returns True when at least one matches, leaving the recordset
    ''' open on them. PageNo, KeyRow and KeyCol are filtered only when greater than zero, so
    ''' Find(eMainKeyboard, 0, 0, 0, True) matches every button of bar 1. The column argument comes
    ''' before the row.
    ''' </summary>
    Public Overloads Function Find(ByVal eBarType As eFunctionBarTypes, ByVal iPageNo As Integer, iCol As Integer, iRow As Integer, ByVal bReadOnly As Boolean) As Boolean
        Dim szSql As String
        szSql = "Select * From " & TableName
        szSql = szSql & " Where KeyboardNo = " & eBarType
        If (iPageNo > 0) Then
            szSql = szSql & " And PageNo = " & iPageNo
        End If
        If iRow > 0 Then
            szSql = szSql & " And KeyRow = " & iRow
        End If
        If iCol > 0 Then
            szSql = szSql & " And KeyCol = " & iCol
        End If

        If (Me.Open(szSql, bReadOnly)) Then
            Return Not (Me.EOF)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Empties the shared cache but keeps the dictionary, so FindCache will not rebuild it on its
    ''' own. FindCache then returns Nothing for every bar until Cache or UpdateCache refills it.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the whole shared cache from the table, grouped by KeyboardNo. An existing
    ''' dictionary is cleared first so rows that are gone do not survive a rebuild.
    ''' </summary>
    Public Overrides Sub Cache()
        If (m_Cache Is Nothing) Then
            m_Cache = New Dictionary(Of eFunctionBarTypes, cKeyboardDetCache)
        Else
            m_Cache.Clear()
        End If
        ' SQL Compact databases are read through a result set ordered by KeyboardNo then PageNo.
        ' Other databases step through an ordered recordset and hand each row to UpdateCache.
        If cRecordset.DatabaseType = eDatabase.eSqlCompact Then
            Dim Start As DateTime = DateTime.Now
            If Me.OpenResultSet(String.Empty, "KeyboardNo,PageNo") Then
                Dim objFunctionBarDet As cKeyboardDetRec
                Do While Me.OpenResultSetRead
                    ' Column 1 of the result set is read as KeyboardNo, and the decimal is
                    ' converted to the bar-type key.
                    Dim keyboardNo As eFunctionBarTypes = CInt(Me.OpenResultSetItemDecimal(1))
                    Dim objCache As cKeyboardDetCache
                    ' A bucket is created the first time a bar type is seen; later rows of that
                    ' bar are added to the same bucket.
                    If m_Cache.ContainsKey(keyboardNo) Then
                        objCache = m_Cache.Item(keyboardNo)
                    Else
                        objCache = New cKeyboardDetCache
                        m_Cache.Add(keyboardNo, objCache)
                    End If

                    objFunctionBarDet = New cKeyboardDetRec
                    objFunctionBarDet.InitFromSqlCeResultSet(keyboardNo, Me)
                    objCache.AddDet(objFunctionBarDet)


                Loop
            End If
            Dim SqlCeTime As TimeSpan = DateTime.Now - Start

        ElseIf (Me.Open("Select * from FunctionBarDet order by KeyboardNo,PageNo", True)) Then
            Do While Me.EOF = False
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If

        ' Close runs on both paths, and also when the open fails.
        Me.Close()

    End Sub
    ''' <summary>
    ''' Key of the current row in the shared cache: the bar type as text, such as "2" for a table
    ''' plan button.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey As String
        Get
            Return CStr(Me.Fields("KeyboardNo"))
        End Get
    End Property
    ''' <summary>
    ''' Removes one button from the cache. szKey must give bar type, page, row and column separated
    ''' by commas, so "1,2,3,4" removes page 2, row 3, column 4 of bar 1. With any other number of
    ''' parts all four values stay 0, so only an eNONE bucket is searched; a non-numeric part makes
    ''' the conversion throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim Delimeters() As Char = {","c}
        Dim Parts() As String
        Dim eKeyboardNo As eFunctionBarTypes
        Dim lPageNo As Long = 0
        Dim lKeyRow As Long = 0
        Dim lKeyCol As Long = 0
        Parts = szKey.Split(Delimeters)
        If Parts.Length = 4 Then
            eKeyboardNo = CInt(Parts(0))
            lPageNo = CLng(Parts(1))
            lKeyRow = CLng(Parts(2))
            lKeyCol = CLng(Parts(3))

        End If
        ' Nothing happens when the cache was never built or holds no bucket for that bar. The
        ' bucket's RemoveDet takes page, row and column in that order.
        If m_Cache IsNot Nothing Then
            If (m_Cache.ContainsKey(eKeyboardNo)) Then
                Dim objCache As cKeyboardDetCache
                objCache = m_Cache.Item(eKeyboardNo)
                If (objCache IsNot Nothing) Then
                    objCache.RemoveDet(lPageNo, lKeyRow, lKeyCol)
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Adds the current row of this recordset to the cache, creating the dictionary and the bar's
    ''' bucket when missing. A row must be positioned before the call; Cache calls it once per row
    ''' while stepping through the table.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim eKeyboardNo As eFunctionBarTypes = CInt(Me.Fields("KeyboardNo"))
        If (m_Cache Is Nothing) Then
            m_Cache = New Dictionary(Of eFunctionBarTypes, cKeyboardDetCache)
        End If
        If m_Cache IsNot Nothing Then
            Dim objCache As cKeyboardDetCache
            If (m_Cache.ContainsKey(eKeyboardNo)) Then
                objCache = m_Cache.Item(eKeyboardNo)
            Else
                objCache = New cKeyboardDetCache
                m_Cache.Add(eKeyboardNo, objCache)
            End If
            Dim objFunctionBarDet As New cKeyboardDetRec
            objFunctionBarDet.InitFromDatabase(Me)
            objCache.AddDet(objFunctionBarDet)
        End If

    End Sub
    ''' <summary>
    ''' Builds a default bar in memory without touching the table or the shared cache; the caller
    ''' owns the returned cache. Nine function keys with offsets 1 to 9 are followed by an Exit key,
    ''' all on page 1 in column 1 with the global default font and colours and the given font size.
    ''' </summary>
    Public Function InitStandardBar(ByVal eBarType As eFunctionBarTypes, iDefaultFontSize As Single) As cKeyboardDetCache
        Dim objCache As New cKeyboardDetCache
        Dim objDet As cKeyboardDetRec
        Dim iCol As Integer
        Dim iOffset As Integer
        ' The counter named iCol feeds KeyRow, so offset 1 sits at row 1, offset 9 at row 9 and
        ' the Exit key at row 10.
        iCol = 1
        For iOffset = 1 To 9
            objDet = New cKeyboardDetRec
            objDet.m_KeyType = CustomControl.KeyboardControl.cButton.enumKeyTypes.FunctionKey
            objDet.m_KeyRow = iCol
            objDet.m_FontFamily = cGlobalOptions.GetOption.DefaultFontName
            objDet.m_FontSize = iDefaultFontSize
            objDet.m_FontStyle = cGlobalOptions.GetOption.DefaultFontStyle
            objDet.m_KeyboardNo = eBarType
            objDet.m_KeyCol = 1
            objDet.m_KeyColour = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
            objDet.m_KeyOffset = iOffset
            ' Every button here gets KeysDown 1 and KeysRight 2, unlike the seeded rows in
            ' InitStaticEntrys, which use 1 and 1.
            objDet.m_KeysDown = 1
            objDet.m_KeysRight = 2
            objDet.KeyText = String.Empty
            objDet.m_PageNo = 1
            objDet.m_SecurityEnabled = False
            objDet.m_SecurityGroups = String.Empty
            objDet.m_szImageFileName = String.Empty
            objDet.m_TextColour = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb

            objCache.AddDet(objDet)
            iCol = iCol + 1
        Next
        'Add an exit function to Exit This mode
        objDet = New cKeyboardDetRec
        ' The last button is a mode key bound to ExitCurrentMode, the same action InitStaticEntrys
        ' seeds into the table.
        objDet.m_KeyType = CustomControl.KeyboardControl.cButton.enumKeyTypes.ModeKey
        objDet.m_KeyRow = iCol
        objDet.m_FontFamily = cGlobalOptions.GetOption.DefaultFontName
        objDet.m_FontSize = iDefaultFontSize
        objDet.m_FontStyle = cGlobalOptions.GetOption.DefaultFontStyle
        objDet.m_KeyboardNo = eBarType
        objDet.m_KeyCol = 1
        objDet.m_KeyColour = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
        objDet.m_KeyOffset = cFunctions.FunctionKey.ExitCurrentMode
        objDet.m_KeysDown = 1
        objDet.m_KeysRight = 2
        objDet.KeyText = "Exit"
        objDet.m_PageNo = 1
        objDet.m_SecurityEnabled = False
        objDet.m_SecurityGroups = String.Empty
        objDet.m_szImageFileName = String.Empty
        objDet.m_TextColour = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb

        objCache.AddDet(objDet)
        iCol = iCol + 1
        Return objCache

    End Function
    ''' <summary>
    ''' Returns the cached buttons of one bar type, building the whole cache from the table on the
    ''' first call. Returns Nothing for a bar with no rows, and for every bar after ClearCache until
    ''' the cache is refilled.
    ''' </summary>
    Public Function FindCache(eOffset As eFunctionBarTypes) As cKeyboardDetCache
        If (m_Cache Is Nothing) Then
            Me.Cache()
        End If
        If (m_Cache.ContainsKey(eOffset)) Then
            Return m_Cache.Item(eOffset)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Looks up one button through its bar's bucket and returns Nothing when the bar or the
    ''' position is absent. The bucket's FindCache takes the row before the column, so lRow and lCol
    ''' are passed in that order.
    ''' </summary>
    Public Function FindCache(eOffset As eFunctionBarTypes, lPageNo As Long, lCol As Long, lRow As Long) As cKeyboardDetRec
        Dim objDet As cKeyboardDetRec = Nothing
        Dim objCache As cKeyboardDetCache
        objCache = Me.FindCache(eOffset)
        If objCache IsNot Nothing Then
            objDet = objCache.FindCache(lPageNo, lRow, lCol)
        End If
        Return objDet
    End Function
    ''' <summary>
    ''' Seeds default rows only when the table has no rows at all. For bar types 1 to 4 (main
    ''' keyboard, table plan, condiment lists and hand-held) it adds an Exit Mode key at page 1, row
    ''' 1, column 1; kiosk mode gets none. These rows take the global default font size.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        If Me.GetRecordCount("") = 0 Then
            ' The inserts go through a separate instance, so this instance's own recordset is not
            ' opened or moved.
            Dim objFunctionBarDet As New cFunctionBarDet
            ' Each bar is checked with its own Find, so a row already at that position is kept.
            ' The Close after each block lets the next Find reopen the recordset.
            If Not objFunctionBarDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=1 AND KeyCol=1", False) Then
                objFunctionBarDet.AddNew()
                objFunctionBarDet.Fields("KeyboardNo") = 1
                objFunctionBarDet.Fields("PageNo") = 1
                objFunctionBarDet.Fields("KeyRow") = 1
                objFunctionBarDet.Fields("KeyCol") = 1
                objFunctionBarDet.Fields("KeyText") = "Exit Mode"
                objFunctionBarDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.ModeKey
                objFunctionBarDet.Fields("KeyOffset") = cFunctions.FunctionKey.ExitCurrentMode
                objFunctionBarDet.Fields("KeysRight") = 1
                objFunctionBarDet.Fields("KeysDown") = 1
                objFunctionBarDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objFunctionBarDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objFunctionBarDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objFunctionBarDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objFunctionBarDet.Update()
            End If
            objFunctionBarDet.Close()

            If Not objFunctionBarDet.Find("PageNo=1 AND KeyboardNo=2 AND KeyRow=1 AND KeyCol=1", False) Then
                objFunctionBarDet.AddNew()
                objFunctionBarDet.Fields("KeyboardNo") = 2
                objFunctionBarDet.Fields("PageNo") = 1
                objFunctionBarDet.Fields("KeyRow") = 1
                objFunctionBarDet.Fields("KeyCol") = 1
                objFunctionBarDet.Fields("KeyText") = "Exit Mode"
                objFunctionBarDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.ModeKey
                objFunctionBarDet.Fields("KeyOffset") = cFunctions.FunctionKey.ExitCurrentMode
                objFunctionBarDet.Fields("KeysRight") = 1
                objFunctionBarDet.Fields("KeysDown") = 1
                objFunctionBarDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objFunctionBarDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objFunctionBarDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objFunctionBarDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objFunctionBarDet.Update()
            End If
            objFunctionBarDet.Close()

            If Not objFunctionBarDet.Find("PageNo=1 AND KeyboardNo=3 AND KeyRow=1 AND KeyCol=1", False) Then
                objFunctionBarDet.AddNew()
                objFunctionBarDet.Fields("KeyboardNo") = 3
                objFunctionBarDet.Fields("PageNo") = 1
                objFunctionBarDet.Fields("KeyRow") = 1
                objFunctionBarDet.Fields("KeyCol") = 1
                objFunctionBarDet.Fields("KeyText") = "Exit Mode"
                objFunctionBarDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.ModeKey
                objFunctionBarDet.Fields("KeyOffset") = cFunctions.FunctionKey.ExitCurrentMode
                objFunctionBarDet.Fields("KeysRight") = 1
                objFunctionBarDet.Fields("KeysDown") = 1
                objFunctionBarDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objFunctionBarDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objFunctionBarDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objFunctionBarDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objFunctionBarDet.Update()
            End If
            objFunctionBarDet.Close()

            If Not objFunctionBarDet.Find("PageNo=1 AND KeyboardNo=4 AND KeyRow=1 AND KeyCol=1", False) Then
                objFunctionBarDet.AddNew()
                objFunctionBarDet.Fields("KeyboardNo") = 4
                objFunctionBarDet.Fields("PageNo") = 1
                objFunctionBarDet.Fields("KeyRow") = 1
                objFunctionBarDet.Fields("KeyCol") = 1
                objFunctionBarDet.Fields("KeyText") = "Exit Mode"
                objFunctionBarDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.ModeKey
                objFunctionBarDet.Fields("KeyOffset") = cFunctions.FunctionKey.ExitCurrentMode
                objFunctionBarDet.Fields("KeysRight") = 1
                objFunctionBarDet.Fields("KeysDown") = 1
                objFunctionBarDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objFunctionBarDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objFunctionBarDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objFunctionBarDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objFunctionBarDet.Update()
            End If
            objFunctionBarDet.Close()


        End If


    End Sub

End Class
