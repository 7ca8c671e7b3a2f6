''' <summary>
''' Stores the buttons of on-screen keyboards in the ProgramKeybDet table. Each row places one
''' button at a keyboard, page, row and column, and gives its text, colours, font, type and offset.
''' The first instance built fills the shared field, index and program collections, and every later
''' instance reuses them. Imported lines are matched by their numeric key columns and then inserted
''' or edited, while a shared dictionary keyed by keyboard number caches the rows for lookup.
''' InitStaticEntrys seeds keyboard 1, page 1 with a default set of programming buttons when the
''' table is empty.
''' </summary>
Public Class cProgramKeybDet
    Inherits cRecordset

    ''' <summary>
    ''' Column definitions shared by every instance; New fills them only while this is still
    ''' Nothing, and FieldInfo hands out this same collection.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Program registration list, holding the single entry added in New; shared like the field
    ''' list.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Index definitions built once in New (three composite or single-column indexes) and returned
    ''' through IndexInfo.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection

    ' 1.    keyboardno,
    ' 2.    keyrow,
    ' 3.    keycol,
    ' 4.    keytext,
    ' 5.    keycolour,
    ' 6.    keytype,
    ' 7.    keyoffset,
    ' 8.    keysright,
    ' 9.    keysdown,
    ' 10.   fontfamily,
    ' 11.   fontsize,
    ' 12.   fontbold,
    ' 13.   textcolour,
    ' 14.   pageno,
    ' 15.   btnimagepos,
    ' 16.   securitygroups,
    ' 17.   securityenabled,
    ' 18.   image filename
    ' 19.   button group no
    ' 20.   use item description
    ' 21    text alignment
    ' 22    modifier
    ' 23.   prompted modifier group

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            ' Any caller already holds an instance, so New has run and this shared collection has
            ' been created by the time it is returned.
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

    ''' <summary>
    ''' Empties the whole table before an import is decoded line by line. The cache is cleared only
    ''' when the delete succeeds; on failure it returns False and leaves both the rows and the cache
    ''' as they were.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If Execute("Delete From " & TableName, True) Then
            ' Cached records would otherwise still describe rows that no longer exist in the
            ' table.
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Writes one imported line into the table. The values in the line are matched to arrFields by
    ''' position. The keyboard, page, row and column values locate an existing row, which is edited,
    ''' or a new row is added when none matches.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
            ' Chr(3) is the field separator, so values may contain commas or spaces without
            ' splitting early.
            Dim arr() As String = szLine.Split(Chr(3))
            Dim objFld As cFieldInfo
            Dim szSelect As String = String.Empty
            Dim szTestPage As String = String.Empty

            ' A line whose value count differs from the field list is dropped without error, since
            ' values could not be paired with fields by position.
            If arr.Length = arrFields.Count Then
                Dim iLoop As Integer
                Dim szValue As String
                Dim bFldOK As Boolean

                For iLoop = 0 To arrFields.Count - 1
                    objFld = arrFields(iLoop)
                    If objFld IsNot Nothing Then
                        bFldOK = False
                        ' Only these four columns form the lookup key. Lower-casing makes the
                        ' match independent of how the field name is cased in the field list.
                        Select Case objFld.FieldName.ToLower
                            Case "keyboardno"
                                bFldOK = True
                            Case "pageno"
                                bFldOK = True
                            Case "keyrow"
                                bFldOK = True
                            Case "keycol"
                                bFldOK = True
                        End Select
                        If bFldOK Then
                            ' A non-numeric key value abandons the whole line: szSelect is emptied
                            ' so nothing is written. This keeps the unquoted WHERE clause to plain
                            ' numbers.
                            If Not IsNumeric(arr(iLoop)) Then
                                szSelect = String.Empty
                                Exit For
                            End If
                            ' The first key column opens the clause and later ones are joined with
                            ' AND, in field-list order. For example, fields KeyboardNo, KeyRow,
                            ' KeyCol and PageNo with values 2, 3, 4 and 1 give " WHERE
                            ' KeyboardNo=2 AND KeyRow=3 AND KeyCol=4 AND PageNo=1".
                            If szSelect.Length > 0 Then
                                szSelect &= " AND "
                            Else
                                szSelect &= " WHERE "
                            End If
                            szSelect &= objFld.FieldName & "=" & arr(iLoop)

                        End If
                    End If
                Next
                ' When no key column appeared in the field list, or a key value failed the numeric
                ' test, nothing is opened or written.
                If szSelect.Length > 0 Then
                    If Open("Select * From " & TableName & szSelect, False) Then
                        ' More than one matching row means the key is not unique, and the line is
                        ' skipped. No match adds a new row, and exactly one match edits that row
                        ' in place.
                        If RecordCount <= 1 Then
                            If EOF Then
                                AddNew()
                            Else
                                Edit()
                            End If
                            ' This second pass writes every field in the list, key columns
                            ' included, so a new row receives its keyboard, page, row and column
                            ' from the line itself.
                            For iLoop = 0 To arrFields.Count - 1
                                objFld = arrFields(iLoop)
                                If objFld IsNot Nothing Then
                                    szValue = arr(iLoop)
                                    ' Conversion depends on the declared field type: dates are
                                    ' parsed by hand, bit fields become Booleans, and all other
                                    ' values are passed through as text.
                                    Select Case objFld.Type
                                        Case cFieldInfo.enumdbFieldType.DateTime
                                            ' Dates are expected as "month/day/year
                                            ' hour:minute:second", with a single space between the
                                            ' date and the time. Any other number of spaces leaves
                                            ' the field untouched.
                                            Dim arrDateTime As String() = szValue.Split(Chr(32))
                                            If arrDateTime.Length = 2 Then
                                                Dim szDate As String = arrDateTime(0)
                                                Dim szTime As String = arrDateTime(1)

                                                Dim arrD As String() = szDate.Split(Chr(47))
                                                Dim arrT As String() = szTime.Split(Chr(58))
                                                Dim dtDate As Date
                                                Dim iHour As Integer
                                                Dim iMinute As Integer
                                                Dim iSecond As Integer
                                                Dim iDay As Integer
                                                Dim iMonth As Integer
                                                Dim iYear As Integer
                                                ' A part that is missing or fails CInt stays 0, so a
                                                ' bad date still reaches MakeDate instead of
                                                ' throwing here.
                                                If arrD.Length = 3 Then
                                                    Try
                                                        iMonth = CInt(arrD(0))
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iDay = CInt(arrD(1))
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iYear = CInt(arrD(2))
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                                ' A time without exactly three colon-separated parts
                                                ' leaves hour, minute and second at 0.
                                                If arrT.Length = 3 Then
                                                    Try
                                                        iHour = CInt(arrT(0))
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iMinute = CInt(arrT(1))
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iSecond = CInt(arrT(2))
                                                    Catch ex As Exception
                                                    End Try

                                                End If
                                                ' MakeDate is given month, day and year in that
                                                ' order, matching the month-first layout split
                                                ' above.
                                                dtDate = cUtilities.MakeDate(iMonth, iDay, iYear, iHour, iMinute, iSecond)
                                                Fields(objFld.FieldName) = dtDate
                                            End If
                                        Case cFieldInfo.enumdbFieldType.BitField
                                            ' Only the exact text "1" counts as true; "0", "True",
                                            ' blanks and anything else store False.
                                            If arr(iLoop) = "1" Then
                                                Fields(objFld.FieldName) = True
                                            Else
                                                Fields(objFld.FieldName) = False
                                            End If
                                        Case Else
                                            ' The raw text is assigned; any conversion to the
                                            ' column's numeric type is left to Fields.
                                            Fields(objFld.FieldName) = szValue
                                    End Select
                                End If
                            Next
                            ' Commits the AddNew or Edit begun above.
                            Update()
                        End If
                    End If
                    ' Close runs whenever a lookup was attempted, including when Open failed or
                    ' the line was skipped as a duplicate.
                    Close()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Empties the shared dictionary but keeps the object. m_Cache is therefore no longer Nothing,
    ''' and FindCache will not reload it on its own: lookups return Nothing until Cache or
    ''' UpdateCache refill it.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
        End If
    End Sub
    ''' <summary>
    ''' The name sent for this table matches the local TableName, while New sets RenvaDexTableName
    ''' to "KeyboardDet".
    ''' </summary>
    Public Overrides Function RenvaDexSendTableName() As String
        Return "ProgramKeybDet"
    End Function
    Public Sub New()
        MyBase.New()
        ' The local table is named ProgramKeybDet, and the name used for import data is
        ' KeyboardDet.
        TableName = "ProgramKeybDet"
        RenvaDexTableName = "KeyboardDet"
        ' Each shared collection is built only while it is still Nothing, so only the first
        ' instance registers the program, fields and indexes.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            ' Registers the keyboard setup program, filtered with "KeyboardType=" followed by the
            ' program-keyboard enum value.
            AddProg(cProgramItems.enumProgramOptions.eProgramKeyboard, "Program Keyboard", "frmProgramKeyboardSetup", 0, False, True, False, True, True, True, True, False, String.Empty, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eProgramKeyboard)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' ID is the key field; the AddField calls after it follow the numbered column list at
            ' the top of the class.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("KeyboardNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "KeyboardNo")          'Txt,1
            AddField("KeyRow", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyRow")                'Txt,2
            AddField("KeyCol", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyCol")                'Txt,3
            AddField("KeyText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "KeyText")            'Txt,4
            AddField("KeyColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyColour")          'Txt,5
            AddField("KeyType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyType")              'Txt,6
            AddField("KeyOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyOffset")          'Txt,7
            AddField("KeysRight", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeysRight")          'Txt,8
            AddField("KeysDown", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeysDown")            'Txt,9
            AddField("FontFamily", cFieldInfo.enumdbFieldType.nVarCharField, 0, 35, False, "FontFamily")       'Txt,10
            AddField("FontSize", cFieldInfo.enumdbFieldType.NumericField, 2, 6, False, "FontSize")             'Txt,11
            AddField("FontBold", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "FontBold")             'Txt,12
            AddField("TextColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TextColour")           'Txt,13
            AddField("PageNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PageNo")                 'Txt,14

            AddField("BtnImagePos", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BtnImagePos")       'Txt,15
            AddField("SecurityGroups", cFieldInfo.enumdbFieldType.StringField, 0, 100, False, "SecurityGroups")
            AddField("SecurityEnabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "SecurityEnabled")
            AddField("ImageFileName", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, "ImageFileName")
            AddField("ButtonGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ButtonGroupNo")
            AddField("UseItemDescription", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "UseItemDescription")
            AddField("TextAlignment", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TextAlignment")
            AddField("Modifier", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Modifier")
            AddField("PromptGroup", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PromptGroup")


        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' Index 1 covers KeyboardNo, KeyRow and KeyCol, without PageNo. Index 2 covers
            ' KeyboardNo alone, and index 3 covers KeyboardNo with PageNo.
            Dim arr(2) As String
            arr(0) = "KeyboardNo"
            arr(1) = "KeyRow"
            arr(2) = "KeyCol"
            AddIndex(1, arr, False)

            Dim arr1(0) As String
            arr1(0) = "KeyboardNo"
            AddIndex(2, arr1, False)

            Dim arr2(1) As String
            arr2(0) = "KeyboardNo"
            arr2(1) = "PageNo"
            AddIndex(3, arr2, False)

        End If
    End Sub
    ''' <summary>
    ''' Shared cache keyed by keyboard number. Each value holds the detail records of one keyboard.
    ''' It is created by Cache or UpdateCache, and FindCache triggers Cache when it is Nothing.
    ''' </summary>
    Private Shared m_Cache As Dictionary(Of Long, cKeyboardDetCache)
    ''' <summary>
    ''' Rebuilds the cache from the whole table. Rows are read in KeyboardNo, PageNo order, and each
    ''' is added to the cache entry for its keyboard, creating that entry on first sight.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of Long, cKeyboardDetCache)
        Else
            m_Cache.Clear()
        End If
        ' SQL Compact is read through a forward-only result set, and other databases through the
        ' ordinary Open/MoveNext cursor, but both paths group rows by keyboard in the same way.
        If cRecordset.DatabaseType = eDatabase.eSqlCompact Then
            Dim dtTime As DateTime = DateTime.Now
            If Me.OpenResultSet(String.Empty, "KeyboardNo,PageNo") Then
                While Me.OpenResultSetRead
                    ' Column 1 of the result set is read as the keyboard number; it arrives as a
                    ' Decimal and is converted to Long to match the dictionary key.
                    Dim lKeyb As Long = Convert.ToInt64(OpenResultSetItemDecimal(1))
                    Dim objCache As cKeyboardDetCache

                    If m_Cache.ContainsKey(lKeyb) Then
                        objCache = m_Cache(lKeyb)
                    Else
                        objCache = New cKeyboardDetCache
                        m_Cache.Add(lKeyb, objCache)
                    End If
                    Dim objDetRec As New cKeyboardDetRec
                    ' The record is built straight from the result set row, with the keyboard
                    ' number passed in since it was already read.
                    objDetRec.InitFromSqlCeResultSet(lKeyb, Me)
                    objCache.AddDet(objDetRec)

                End While
            End If
            Dim dtDiff As TimeSpan = Date.Now - dtTime
        Else
            ' Each row is cached by UpdateCache, which reads KeyboardNo and the other values from
            ' the record at the current position.
            If Me.Open("Select * from " & Me.TableName & " order by KeyboardNo,PageNo", True) Then
                While Not Me.EOF
                    UpdateCache()
                    Me.MoveNext()
                End While
            End If
        End If
        ' Closes whichever record set was opened, on both paths.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Removes the rows of every keyboard except keyboard 1, so only the one seeded by
    ''' InitStaticEntrys survives.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Execute("DELETE FROM " & TableName & " WHERE KEYBOARDNO <> 1", True)

    End Sub
    ''' <summary>
    ''' The cache is grouped by keyboard, so the keyboard number of the current row is the key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("KeyboardNo")
        End Get
    End Property
    ''' <summary>
    ''' szKey must be "keyboard,page,row,col"; for example, "2,1,3,4" removes page 1, row 3, column
    ''' 4 from keyboard 2. Any other number of parts leaves all four at 0, and a part that is not
    ''' numeric fails the implicit conversion to Long.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim arr() As String = szKey.Split(Chr(44))
        Dim lKeyBno As Long = 0
        Dim lPageNo As Long = 0
        Dim lKeyRow As Long = 0
        Dim lKeyCol As Long = 0
        If arr.Length = 4 Then
            lKeyBno = arr(0)
            lPageNo = arr(1)
            lKeyRow = arr(2)
            lKeyCol = arr(3)
        End If
        ' Nothing happens when the cache has not been built or holds no entry for that keyboard.
        If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(lKeyBno) Then
            Dim objCache As cKeyboardDetCache = m_Cache.Item(lKeyBno)
            If objCache IsNot Nothing Then
                ' RemoveDet takes page, row, column in that order.
                objCache.RemoveDet(lPageNo, lKeyRow, lKeyCol)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Adds the row at the current record position to the cache, creating the dictionary and the
    ''' keyboard's entry as needed. The caller must be positioned on a valid row because the values
    ''' are read from Fields.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKeyBno As Long = Me.Fields("KeyboardNo")
        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of Long, cKeyboardDetCache)
        End If
        If m_Cache IsNot Nothing Then
            Dim objCache As cKeyboardDetCache
            If m_Cache.ContainsKey(lKeyBno) Then
                objCache = m_Cache.Item(lKeyBno)
            Else
                objCache = New cKeyboardDetCache
                m_Cache.Add(lKeyBno, objCache)
            End If
            Dim objDetRec As New cKeyboardDetRec
            ' InitFromDatabase reads the rest of the record from this recordset's current row.
            objDetRec.InitFromDatabase(Me)
            objCache.AddDet(objDetRec)
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached details of one keyboard, loading the whole table into the cache on the
    ''' first call. It returns Nothing when that keyboard has no rows, or after ClearCache until a
    ''' reload.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cKeyboardDetCache
        Dim objCache As cKeyboardDetCache
        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            objCache = m_Cache.Item(lOffset)
        Else
            objCache = Nothing
        End If
        Return objCache
    End Function
    ''' <summary>
    ''' The parameters arrive as column, then row, but the inner lookup takes page, row, column, so
    ''' the two are swapped on the way through. It returns Nothing when either the keyboard or the
    ''' button is not cached.
    ''' </summary>
    Public Function FindCache(ByVal lKeyboardNo As Long, ByVal lPageNo As Long, ByVal lCol As Long, ByVal lRow As Long) As cKeyboardDetRec
        Dim objCache As cKeyboardDetCache
        Dim objRec As cKeyboardDetRec = Nothing

        objCache = FindCache(lKeyboardNo)
        If objCache IsNot Nothing Then
            objRec = objCache.FindCache(lPageNo, lRow, lCol)
        End If

        Return objRec
    End Function

    ''' <summary>
    ''' Seeds the default programming buttons on keyboard 1, page 1, and does so only when the table
    ''' has no rows at all. Each button takes the next free grid slot, with slot checks and inserts
    ''' going through a separate instance.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        Dim lCount As Long = GetRecordCount("")
        If lCount = 0& Then
            Dim objProgKeyDet As New cProgramKeybDet
            ' Insertion cursor for the button grid. Each added button moves one column right, and
            ' after column 6 it wraps to column 1 of the next row. So Exit Mode lands at row 1,
            ' column 1, Payment Code at row 1, column 6, and Restore Program at row 2, column 1.
            Dim lCol As Integer = 1
            Dim lRow As Integer = 1
            ' If the slot is already taken, the button is skipped and the cursor does not move, so
            ' the next button tries the same slot.
            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Exit Mode"
                ' KeyType selects the kind of button and KeyOffset chooses the action within that
                ' kind; here it is the exit-current-mode function.
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.ExitMode
                objProgKeyDet.Fields("KeyOffset") = cFunctions.FunctionKey.ExitCurrentMode
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                ' Colours are stored as ARGB integers taken from the global button options.
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            ' The record set is closed after each button so the next Find starts fresh.
            objProgKeyDet.Close()

            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                ' Programming, Send Data and Get Data buttons carry KeyOffset 0; their KeyType
                ' alone decides what they do.
                objProgKeyDet.Fields("KeyText") = "Programming"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.Prog_Options
                objProgKeyDet.Fields("KeyOffset") = 0
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()


            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Send Data"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.SendPrefData
                objProgKeyDet.Fields("KeyOffset") = 0
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()

            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Get Data"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.getPrefData
                objProgKeyDet.Fields("KeyOffset") = 0
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()

            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Update PosLink"
                ' Manager option buttons share one KeyType and are told apart by the
                ' programming-option value in KeyOffset.
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.Manager_Options
                objProgKeyDet.Fields("KeyOffset") = cManagerProgOptions.eProgrammingOptions.eUpdateSoftware
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()

            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Payment Code"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.Manager_Options
                objProgKeyDet.Fields("KeyOffset") = cManagerProgOptions.eProgrammingOptions.eEnterPaymentCode
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()

            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Restore Program"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.Manager_Options
                objProgKeyDet.Fields("KeyOffset") = cManagerProgOptions.eProgrammingOptions.eRestoreProgram
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()

            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Init IRC"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.Manager_Options
                objProgKeyDet.Fields("KeyOffset") = cManagerProgOptions.eProgrammingOptions.eInitIRC
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()

            ' Function-backed buttons are added only when FindFunctionByType returns a record, and
            ' their text and offset come from that record. When one is missing, every later button
            ' shifts back by one slot.
            Dim objFunctions As New cFunctions
            Dim objFunc As cFunctionsRec

            ' Close is called inside this block, so when the function is not found no extra Close
            ' runs.
            objFunc = objFunctions.FindFunctionByType(cFunctions.FunctionKey.GetProgramFromRenvaDex)
            If objFunc IsNot Nothing Then
                If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                    objProgKeyDet.AddNew()
                    objProgKeyDet.Fields("KeyboardNo") = 1
                    objProgKeyDet.Fields("PageNo") = 1
                    objProgKeyDet.Fields("KeyRow") = lRow
                    objProgKeyDet.Fields("KeyCol") = lCol
                    objProgKeyDet.Fields("KeyText") = objFunc.m_szDescription
                    objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.PosFunctions
                    objProgKeyDet.Fields("KeyOffset") = objFunc.m_lFunctionNo
                    objProgKeyDet.Fields("KeysRight") = 1
                    objProgKeyDet.Fields("KeysDown") = 1
                    objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                    objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                    objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                    objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                    objProgKeyDet.Update()
                    lCol += 1
                    If lCol > 6 Then
                        lCol = 1
                        lRow += 1
                    End If
                End If
                objProgKeyDet.Close()
            End If
            objFunc = objFunctions.FindFunctionByType(cFunctions.FunctionKey.GetRenvaDexTillUpdates)
            If objFunc IsNot Nothing Then
                If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                    objProgKeyDet.AddNew()
                    objProgKeyDet.Fields("KeyboardNo") = 1
                    objProgKeyDet.Fields("PageNo") = 1
                    objProgKeyDet.Fields("KeyRow") = lRow
                    objProgKeyDet.Fields("KeyCol") = lCol
                    objProgKeyDet.Fields("KeyText") = objFunc.m_szDescription
                    objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.PosFunctions
                    objProgKeyDet.Fields("KeyOffset") = objFunc.m_lFunctionNo
                    objProgKeyDet.Fields("KeysRight") = 1
                    objProgKeyDet.Fields("KeysDown") = 1
                    objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                    objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                    objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                    objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                    objProgKeyDet.Update()
                    lCol += 1
                    If lCol > 6 Then
                        lCol = 1
                        lRow += 1
                    End If
                End If
                objProgKeyDet.Close()
            End If


            ' This button's slot depends on the optional buttons before it. After Init IRC the
            ' cursor stands at row 2, column 3, so with both functions found it lands at row 2,
            ' column 5, and with neither at row 2, column 3.
            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Initialize Demo Program"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.Manager_Options
                objProgKeyDet.Fields("KeyOffset") = cManagerProgOptions.eProgrammingOptions.eInitDemoProgram
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()

            ' A third optional function button; as above, its absence moves the remaining buttons
            ' back one slot.
            objFunc = objFunctions.FindFunctionByType(cFunctions.FunctionKey.MinimizeApp)
            If objFunc IsNot Nothing Then
                If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                    objProgKeyDet.AddNew()
                    objProgKeyDet.Fields("KeyboardNo") = 1
                    objProgKeyDet.Fields("PageNo") = 1
                    objProgKeyDet.Fields("KeyRow") = lRow
                    objProgKeyDet.Fields("KeyCol") = lCol
                    objProgKeyDet.Fields("KeyText") = objFunc.m_szDescription
                    objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.PosFunctions
                    objProgKeyDet.Fields("KeyOffset") = objFunc.m_lFunctionNo
                    objProgKeyDet.Fields("KeysRight") = 1
                    objProgKeyDet.Fields("KeysDown") = 1
                    objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                    objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                    objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                    objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                    objProgKeyDet.Update()
                    lCol += 1
                    If lCol > 6 Then
                        lCol = 1
                        lRow += 1
                    End If
                End If
                objProgKeyDet.Close()
            End If

            ' Sits in the slot after whichever buttons were actually added.
            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Add Firewall Rules"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.Manager_Options
                objProgKeyDet.Fields("KeyOffset") = cManagerProgOptions.eProgrammingOptions.eAddFireWallRules
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()
            ' The last seeded button. The cursor is advanced once more, though nothing else is
            ' placed after it.
            If Not objProgKeyDet.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=" & lRow & " AND KeyCol=" & lCol, False) Then
                objProgKeyDet.AddNew()
                objProgKeyDet.Fields("KeyboardNo") = 1
                objProgKeyDet.Fields("PageNo") = 1
                objProgKeyDet.Fields("KeyRow") = lRow
                objProgKeyDet.Fields("KeyCol") = lCol
                objProgKeyDet.Fields("KeyText") = "Install Cash Drawer"
                objProgKeyDet.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.Manager_Options
                objProgKeyDet.Fields("KeyOffset") = cManagerProgOptions.eProgrammingOptions.eInstallCashDrawer
                objProgKeyDet.Fields("KeysRight") = 1
                objProgKeyDet.Fields("KeysDown") = 1
                objProgKeyDet.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objProgKeyDet.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objProgKeyDet.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objProgKeyDet.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objProgKeyDet.Update()
                lCol += 1
                If lCol > 6 Then
                    lCol = 1
                    lRow += 1
                End If
            End If
            objProgKeyDet.Close()
        End If
    End Sub

    ''' <summary>
    ''' Opens the rows of one keyboard, narrowing them by page, row and column only when each is
    ''' greater than 0, so 0 acts as "any". For example, Find(1, 0, 0, 0, True) runs "Select * From
    ''' ProgramKeybDet Where KeyboardNo = 1". It returns True when at least one row matched, leaving
    ''' the recordset open on the first match for the caller to read or edit.
    ''' </summary>
    Public Overloads Function Find(ByVal iKeybNo As Integer, ByVal iPageNo As Integer, ByVal iCol As Integer, ByVal iRow As Integer, ByVal bReadOnly As Boolean) As Boolean
        Dim szSql As String = "Select * From " & TableName
        szSql &= " Where KeyboardNo = " & iKeybNo
        If iPageNo > 0 Then
            szSql &= " And PageNo = " & iPageNo
        End If
        If iRow > 0 Then
            szSql &= " And KeyRow = " & iRow
        End If
        If iCol > 0 Then
            szSql &= " And KeyCol = " & iCol
        End If
        ' bReadOnly is passed to Open; a caller that means to Edit the found row must pass False.
        If Me.Open(szSql, bReadOnly) Then
            Return Not Me.EOF
        Else
            Return False
        End If
    End Function

End Class
