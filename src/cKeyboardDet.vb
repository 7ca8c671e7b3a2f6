''' <summary>
''' Maps the KeyboardDet table, where each row is one key of a keyboard, located by keyboard number,
''' page, row and column. It also keeps an in-memory cache of those rows, grouped by keyboard number
''' and shared by every instance. The first instance built fills the shared field, program and index
''' descriptions. The cache is filled either all at once by Cache, or one keyboard at a time by
''' FindCache in on-demand mode; each row enters it through UpdateCache or the SQL Compact
''' result-set reader. InitEmulatedKey reads the cache to dress a panel button, while
''' DecodeRenvaDexLine, the Find overloads and CleanUpRecords work on the table directly.
''' </summary>
Public Class cKeyboardDet
    Inherits cRecordset

    ''' <summary>
    ''' Maps a keyboard number to that keyboard's cached key records, shared across all instances.
    ''' It stays Nothing until Cache, UpdateCache or FindCache creates it, which is why ClearCache
    ''' and RemoveCacheRec test for Nothing first.
    ''' </summary>
    Private Shared m_Cache As Generic.Dictionary(Of Long, cKeyboardDetCache)
    ''' <summary>
    ''' Built once by the first constructor call and returned by FieldInfo for every later instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Built once by the first constructor call; holds the single program entry added there.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Built once by the first constructor call; holds the three index definitions added there.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection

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

    ''' <summary>
    ''' Deletes every row of the table and then empties the shared cache, so no cached key outlives
    ''' its row. If the delete fails it returns False and the cache is left as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If Execute("Delete From " & TableName, True) Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes one delimited text line into the table as an insert or an update. The key columns
    ''' among arrFields form a WHERE clause that finds the existing row, and then every listed field
    ''' is assigned from the matching value by position.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        If Not (szLine Is Nothing) = True AndAlso szLine.Length > 0 Then
            ' Values are separated by the control character Chr(3); value i belongs to field i of
            ' arrFields.
            Dim arrValues() As String = szLine.Split(Chr(3))
            Dim objFieldInfo As cFieldInfo
            Dim szWhere As String = String.Empty
            Dim szValue As String = String.Empty
            Dim bBadKey As Boolean = False
            ' A line whose value count differs from the field count is ignored without error.
            If arrValues.Length = arrFields.Count Then
                Dim iFieldIndex As Integer

                For iFieldIndex = 0 To arrFields.Count - 1
                    objFieldInfo = arrFields(iFieldIndex)
                    If Not (objFieldInfo Is Nothing) Then
                        Dim bIsAKey As Boolean
                        ' Key columns are recognised case-insensitively, but the name is written
                        ' into the SQL exactly as arrFields spells it.
                        Select Case objFieldInfo.FieldName.ToLower
                            Case "keyboardno" : bIsAKey = True
                            Case "pageno" : bIsAKey = True
                            Case "keyrow" : bIsAKey = True
                            Case "keycol" : bIsAKey = True
                            Case Else
                                bIsAKey = False
                        End Select

                        If bIsAKey Then
                            Dim lKeyValue As Long
                            ' A key that is not a whole number marks the line as bad; the clause
                            ' is still built, but the row is then neither opened nor written.
                            If Long.TryParse(arrValues(iFieldIndex), lKeyValue) = False Then
                                bBadKey = True
                            End If

                            If szWhere.Length > 0 Then
                                szWhere &= " AND "
                            Else
                                szWhere &= " WHERE "
                            End If

                            ' Example: with KeyboardNo then PageNo as the keys and values 4 and 2,
                            ' szWhere becomes " WHERE KeyboardNo=4 AND PageNo=2".
                            szWhere &= objFieldInfo.FieldName & "=" & lKeyValue
                        End If
                    End If
                Next

                ' A line with no key columns touches nothing.
                If szWhere.Length > 0 Then
                    If bBadKey = False AndAlso Open("Select * From " & Me.TableName & szWhere) Then
                        ' The key must match zero or one row; if several rows share the key, the
                        ' line is dropped rather than updating one of them arbitrarily.
                        If RecordCount <= 1 Then
                            Dim dteNow As Date
                            Dim iDay As Integer
                            Dim iMonth As Integer
                            Dim iYear As Integer
                            Dim iHour As Integer
                            Dim iMinute As Integer
                            Dim iSecond As Integer

                            ' No match means the line becomes a new row; one match means that row
                            ' is edited in place.
                            If EOF Then
                                AddNew()
                            Else
                                Edit()
                            End If

                            For iFieldIndex = 0 To arrFields.Count - 1
                                objFieldInfo = arrFields(iFieldIndex)
                                If Not (objFieldInfo Is Nothing) Then
                                    szValue = arrValues(iFieldIndex)
                                    Select Case objFieldInfo.Type
                                        Case cFieldInfo.enumdbFieldType.DateTime
                                            ' A DateTime value must be exactly two space-separated
                                            ' parts, such as "25/12/2023 18:30:00"; any other
                                            ' shape leaves the field unassigned.
                                            Dim arrParts() As String = szValue.Split(" "c)
                                            If arrParts.Length = 2 Then
                                                Dim szDate As String = arrParts(0)
                                                Dim szTime As String = arrParts(1)
                                                Dim arrDateParts() As String = szDate.Split("/"c)
                                                Dim arrTimeParts() As String = szTime.Split(":"c)
                                                If arrDateParts.Length = 3 Then
                                                    Try
                                                        ' Date text is read as day/month/year
                                                        ' hour:minute:second. A part that fails to convert
                                                        ' skips the field and leaves it unset.
                                                        iDay = arrDateParts(0)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try

                                                    Try
                                                        iMonth = arrDateParts(1)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try

                                                    Try
                                                        iYear = arrDateParts(2)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                End If

                                                If arrTimeParts.Length = 3 Then
                                                    Try
                                                        iHour = arrTimeParts(0)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try

                                                    Try
                                                        iMinute = arrTimeParts(1)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try

                                                    Try
                                                        iSecond = arrTimeParts(2)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                End If
                                                ' The six parts read above are combined into one
                                                ' Date for the field.
                                                dteNow = cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)
                                                Fields(objFieldInfo.FieldName) = dteNow
                                            End If
                                        Case cFieldInfo.enumdbFieldType.BitField
                                            ' Only the exact text "1" sets the bit; "0", "true",
                                            ' an empty string or anything else stores False.
                                            If arrValues(iFieldIndex) = "1" Then
                                                Fields(objFieldInfo.FieldName) = True
                                            Else
                                                Fields(objFieldInfo.FieldName) = False
                                            End If
                                        Case Else
                                            ' Every other type stores the raw text and leaves any
                                            ' conversion to the recordset.
                                            Fields(objFieldInfo.FieldName) = szValue
                                    End Select
                                End If
                            Next

                            ' Update commits both the AddNew and the Edit paths.
                            Update()
                        End If
                    End If
                    ' Close runs whenever a WHERE clause was built, including when a bad key
                    ' skipped Open or Open failed.
                    Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties the shared dictionary, so it affects every instance, but keeps the dictionary
    ''' object. Because the dictionary is no longer Nothing afterwards, FindCache will not reload it
    ''' in preload mode.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache Is Nothing = False Then
            m_Cache.Clear()
        End If
    End Sub

    Public Sub New()
        ' Set on every instance, while the shared descriptions below are built only when still
        ' Nothing.
        Me.TableName = "KeyboardDet"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eMainKeyboard, "Main Keyboard Det", "frmMainKeyboardSetup", 0, True, True, True, True, True, True, True, False, String.Empty, True, "KeyboardType=1")
        End If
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
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 covers the full key position apart from the page.
            Dim arr1() As String = {"KeyboardNo", "KeyRow", "KeyCol"}
            AddIndex(1, arr1, False)


            Dim arr2() As String = {"KeyboardNo"}
            AddIndex(2, arr2, False)

            Dim arr3() As String = {"KeyboardNo", "PageNo"}
            AddIndex(3, arr3, False)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the shared cache: it creates or empties the dictionary, and when OnDemandCache is
    ''' off, loads every row of the table. With OnDemandCache on it leaves the dictionary empty, and
    ''' FindCache then fills it one keyboard at a time.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Generic.Dictionary(Of Long, cKeyboardDetCache)
        Else
            m_Cache.Clear()
        End If
        If Me.OnDemandCache = False Then
            ' SQL Compact reads rows through the lighter result-set reader; other databases walk a
            ' normal recordset and go through UpdateCache.
            If DatabaseType = eDatabase.eSqlCompact Then
                Dim dteStart As Date = Now
                ' Rows arrive ordered by keyboard and page, so each keyboard's records are added
                ' to its group in page order.
                If OpenResultSet(String.Empty, "KeyboardNo,PageNo") Then
                    Do While OpenResultSetRead()
                        ' Column 1 of the result set is read as the keyboard number that groups
                        ' the record.
                        Dim lKeyboardNo As Long = OpenResultSetItemDecimal(1)
                        Dim objKey As cKeyboardDetCache
                        If m_Cache.ContainsKey(lKeyboardNo) = True Then
                            objKey = m_Cache.Item(lKeyboardNo)
                        Else
                            objKey = New cKeyboardDetCache
                            m_Cache.Add(lKeyboardNo, objKey)
                        End If

                        Dim objCachetRec As New cKeyboardDetRec
                        objCachetRec.InitFromSqlCeResultSet(lKeyboardNo, Me)

                        objKey.AddDet(objCachetRec)
                    Loop
                End If
                Close()

                Dim dblTimeDiff As Double = (Now - dteStart).TotalSeconds

            Else
                ' Same ordering as the SQL Compact branch, so both paths build groups in page
                ' order.
                If Open("Select * from KeyboardDet order by KeyboardNo,PageNo", True) Then
                    Do While EOF = False
                        UpdateCache()
                        MoveNext()
                    Loop
                End If
                Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the keyboard number of the current row; page, row and column are not part of this key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("KeyboardNo")
        End Get
    End Property

    ''' <summary>
    ''' Removes one cached key using a comma-separated key "keyboard,page,col,row"; note that column
    ''' comes before row in the text. A key without exactly four parts leaves all values at 0 and so
    ''' looks up keyboard 0. Nothing happens if the cache or that keyboard group does not exist.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim arrParts() As String = szKey.Split(","c)
        Dim lKeyboardNo As Long = 0
        Dim lPageNo As Long = 0
        Dim lCol As Long = 0
        Dim lRow As Long = 0
        If arrParts.Length = 4 Then
            lKeyboardNo = arrParts(0)
            lPageNo = arrParts(1)
            lCol = arrParts(2)
            lRow = arrParts(3)
        End If

        If m_Cache Is Nothing = False Then
            If m_Cache.ContainsKey(lKeyboardNo) = True Then
                Dim objCache As cKeyboardDetCache = m_Cache.Item(lKeyboardNo)
                If objCache Is Nothing = False Then
                    ' The group takes row before column, so the two are swapped from the order in
                    ' the key text.
                    objCache.RemoveDet(lPageNo, lRow, lCol)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the recordset's current row to the cache under its keyboard number, creating the
    ''' dictionary and the keyboard's group when missing. The caller must have the recordset
    ''' positioned on a valid row.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKeyboardNo As Long = Fields("KeyboardNo")
        If m_Cache Is Nothing = True Then
            m_Cache = New Generic.Dictionary(Of Long, cKeyboardDetCache)
        End If

        If m_Cache Is Nothing = False Then
            Dim objKey As cKeyboardDetCache
            If m_Cache.ContainsKey(lKeyboardNo) = True Then
                objKey = m_Cache.Item(lKeyboardNo)
            Else
                objKey = New cKeyboardDetCache
                m_Cache.Add(lKeyboardNo, objKey)
            End If

            Dim objCachetRec As New cKeyboardDetRec
            objCachetRec.InitFromDatabase(Me)

            objKey.AddDet(objCachetRec)
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached key at a keyboard, page, column and row, or Nothing when either the
    ''' keyboard group or the key is absent. Looking up the group can load it from the table in
    ''' on-demand mode.
    ''' </summary>
    Public Function FindCache(ByVal lKeyboardNo As Long, ByVal lPageNo As Long, ByVal lCol As Long, ByVal lRow As Long) As cKeyboardDetRec
        Dim objCache As cKeyboardDetCache
        Dim objRec As cKeyboardDetRec = Nothing

        objCache = FindCache(lKeyboardNo)
        If objCache Is Nothing = False Then
            ' The group's lookup takes row before column, the reverse of this method's parameters.
            objRec = objCache.FindCache(lPageNo, lRow, lCol)
        End If
        Return objRec
    End Function

    ''' <summary>
    ''' Returns the cached group for keyboard number lOffset. On first use it either preloads the
    ''' whole table or, in on-demand mode, starts an empty dictionary. In preload mode an unknown
    ''' keyboard gives Nothing; in on-demand mode it is queried from the table.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cKeyboardDetCache
        If m_Cache Is Nothing = True Then
            If Me.OnDemandCache = False Then
                Cache()
            Else
                m_Cache = New Generic.Dictionary(Of Long, cKeyboardDetCache)
            End If
        End If

        Dim objKey As cKeyboardDetCache
        If m_Cache.ContainsKey(lOffset) = True Then
            objKey = m_Cache.Item(lOffset)
        Else
            If Me.OnDemandCache = True Then
                ' Loads only this keyboard's rows, adding each one to the cache through
                ' UpdateCache.
                If Open("Select * From " & Me.TableName & " Where KeyboardNo=" & lOffset, True) Then
                    If EOF = False Then
                        Do While EOF = False
                            UpdateCache()
                            MoveNext()
                        Loop
                    End If
                End If
                Close()
                If m_Cache.ContainsKey(lOffset) = True Then
                    objKey = m_Cache.Item(lOffset)
                Else
                    ' A keyboard with no rows is stored as an empty group, so later lookups find
                    ' it in the cache and skip the query.
                    Dim objNewKey As New cKeyboardDetCache
                    m_Cache.Add(lOffset, objNewKey)
                    objKey = objNewKey
                End If
            Else
                objKey = Nothing
            End If
        End If
        Return objKey
    End Function

    ''' <summary>
    ''' Opens the row with the given ID; True only when such a row exists, and the recordset is left
    ''' open on it.
    ''' </summary>
    Public Overloads Function Find(ByVal lID As Long) As Boolean
        If Open("SELECT * FROM " & TableName & " WHERE ID=" & lID) = True Then
            Return EOF = False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies a cached key's look, and outside design mode its behaviour, onto a panel button. The
    ''' button's current KeyOffset is used as the keyboard number, and eKeyboardType chooses which
    ''' detail table's cache is searched. Any other key type, or a Nothing button, is left
    ''' unchanged.
    ''' </summary>
    Public Sub InitEmulatedKey(ByVal szAppPath As String, ByRef ObjOriginalKey As CustomControl.KeyboardControl.cButton, ByVal iCol As Integer, ByVal iRow As Integer, ByVal iCurrentPage As Integer, ByVal bDesignMode As Boolean, ByVal eKeyboardType As cKeyboardHeadRec.eKeyBoardType)
        If (ObjOriginalKey Is Nothing = False) AndAlso ObjOriginalKey.KeyType = CustomControl.KeyboardControl.cButton.enumKeyTypes.eKeyboardPanel Then
            Dim objKeyRec As cKeyboardDetRec = Nothing
            ' A keyboard type not listed here leaves objKeyRec as Nothing, so the button is
            ' blanked below.
            Select Case eKeyboardType
                Case cKeyboardHeadRec.eKeyBoardType.eMainKeyboard
                    Dim dbKeyboard As New cKeyboardDet
                    objKeyRec = dbKeyboard.FindCache(ObjOriginalKey.KeyOffset, iCurrentPage, iCol, iRow)
                Case cKeyboardHeadRec.eKeyBoardType.eFunctionBar
                    Dim dbKeyboard As New cFunctionBarDet
                    objKeyRec = dbKeyboard.FindCache(ObjOriginalKey.KeyOffset, iCurrentPage, iCol, iRow)
                Case cKeyboardHeadRec.eKeyBoardType.ePaymentKeyboard
                    Dim dbKeyboard As New cPaymentKeybDet
                    objKeyRec = dbKeyboard.FindCache(ObjOriginalKey.KeyOffset, iCurrentPage, iCol, iRow)
                Case cKeyboardHeadRec.eKeyBoardType.eProgramKeyboard
                    Dim dbKeyboard As New cProgramKeybDet
                    objKeyRec = dbKeyboard.FindCache(ObjOriginalKey.KeyOffset, iCurrentPage, iCol, iRow)
                Case cKeyboardHeadRec.eKeyBoardType.eQuickServiceKeyboard
                    Dim dbKeyboard As New cQuickServiceKeyboardDet
                    objKeyRec = dbKeyboard.FindCache(ObjOriginalKey.KeyOffset, iCurrentPage, iCol, iRow)
                Case cKeyboardHeadRec.eKeyBoardType.eReportsKeyboard
                    Dim dbKeyboard As New cReportsKeybDet
                    objKeyRec = dbKeyboard.FindCache(ObjOriginalKey.KeyOffset, iCurrentPage, iCol, iRow)
            End Select

            If objKeyRec Is Nothing = False Then
                ' Colours are stored as ARGB integers and are converted back to Color.
                ObjOriginalKey.ButtonColour = System.Drawing.Color.FromArgb(objKeyRec.m_KeyColour)
                ObjOriginalKey.SetImageFileName(szAppPath, objKeyRec.m_szImageFileName)
                ObjOriginalKey.FontName = objKeyRec.m_FontFamily
                ObjOriginalKey.FontSize = objKeyRec.m_FontSize
                ObjOriginalKey.FontStyle = objKeyRec.m_FontStyle
                ObjOriginalKey.ImagePosition = objKeyRec.m_BtnImagePos
                ObjOriginalKey.KeyText = objKeyRec.KeyText
                ObjOriginalKey.TextColour = System.Drawing.Color.FromArgb(objKeyRec.m_TextColour)

                ' In design mode the button keeps its panel type and offset, so it can still be
                ' edited as a panel. At run time it takes on the emulated key's type, offset,
                ' group and security, and so acts as that key.
                If bDesignMode = False Then
                    ObjOriginalKey.ButtonGroup = objKeyRec.m_ButtonGroupNo
                    ObjOriginalKey.KeyType = objKeyRec.m_KeyType
                    ObjOriginalKey.KeyOffset = objKeyRec.m_KeyOffset
                    ObjOriginalKey.SecurityEnabled = objKeyRec.m_SecurityEnabled
                    ObjOriginalKey.SecurityGroupsFlag = objKeyRec.m_SecurityGroups
                End If
            Else
                ' A missing key leaves the button's other settings unchanged and only clears its
                ' text.
                ObjOriginalKey.KeyText = String.Empty
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the keys of one keyboard, filtered by page, row and column only when that argument is
    ''' above zero, and ordered by page, row and column. Note the parameter order is column then
    ''' row. Example: Find(3, 0, 0, 2, True) selects keyboard 3, row 2 across all pages and columns.
    ''' Returns True when at least one row matched.
    ''' </summary>
    Public Overloads Function Find(ByVal iKeybNo As Integer, ByVal iPageNo As Integer, ByVal iCol As Integer, ByVal iRow As Integer, ByVal bReadonly As Boolean) As Boolean
        Dim szSQL As String

        szSQL = "Select * From " & Me.TableName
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
        szSQL &= " ORDER BY PageNo, KeyRow, KeyCol"
        If Open(szSQL, bReadonly) = True Then
            Return EOF = False
        Else
            Return False
        End If
    End Function

    Public Overloads Function Find(ByVal iKeybNo As Integer, ByVal iPageNo As Integer, ByVal iCol As Integer, ByVal iRow As Integer, ByVal arrKeysType() As Integer, ByVal bReadonly As Boolean) As Boolean
        Dim szSQL As String

        szSQL = "Select * From " & Me.TableName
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

        ' An empty or Nothing key-type array applies no type filter; otherwise {2, 5} appends "
        ' AND KeyType In (2,5)".
        If arrKeysType Is Nothing = False AndAlso arrKeysType.Length > 0 Then
            Dim szList As String = ""
            For Each lKeyType As Integer In arrKeysType
                If szList.Length > 0 Then
                    szList &= ","
                End If
                szList &= lKeyType
            Next
            szSQL &= " AND KeyType In (" & szList & ")"
        End If

        szSQL &= " ORDER BY PageNo, KeyRow, KeyCol"
        If Open(szSQL, bReadonly) = True Then
            Return EOF = False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Seeds an empty table with a single "Exit Mode" menu key at keyboard 1, page 1, row 1, column
    ''' 1. Its font and colours come from the global options, so a new install shows at least one
    ''' usable key.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        MyBase.InitStaticEntrys()
        If Me.GetRecordCount() = 0 Then
            ' A separate instance does the insert, leaving this instance's own recordset
            ' untouched.
            Dim objKeyboard As New cKeyboardDet

            ' Checks for an existing key at that position before adding it, so a second call
            ' cannot duplicate it.
            If objKeyboard.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=1 AND KeyCol=1", False) = False Then
                objKeyboard.AddNew()
                objKeyboard.Fields("KeyboardNo") = 1
                objKeyboard.Fields("PageNo") = 1
                objKeyboard.Fields("KeyRow") = 1
                objKeyboard.Fields("KeyCol") = 1
                objKeyboard.Fields("KeyText") = "Exit Mode"
                objKeyboard.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.eMenu
                objKeyboard.Fields("KeyOffset") = 13
                objKeyboard.Fields("KeysRight") = 1
                objKeyboard.Fields("KeysDown") = 1
                objKeyboard.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objKeyboard.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                objKeyboard.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objKeyboard.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objKeyboard.Update()
            End If
            objKeyboard.Close()
        End If
    End Sub

    ''' <summary>
    ''' Removes rows with a keyboard number below 1, and then removes duplicate positions. For each
    ''' keyboard, page, row and column, only the row with the lowest ID survives.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        DeleteALL("KeyboardNo < 1")

        Dim hshLookup As New Hashtable
        Dim arrDeleteIDS As New ArrayList
        If Me.Open("Select * from " & Me.TableName & " order by ID", True) Then
            Do While EOF = False
                ' Example: IDs 4 and 9 both giving "1:1:1:1" keep 4, because rows are read in ID
                ' order, and list 9 for deletion.
                Dim szKey As String = Fields("KeyboardNo") & ":" & Fields("PageNo") & ":" & Fields("KeyRow") & ":" & Fields("KeyCol")
                If hshLookup.ContainsKey(szKey) = False Then
                    hshLookup.Add(szKey, Nothing)
                Else
                    arrDeleteIDS.Add(Fields("ID"))
                End If
                MoveNext()
            Loop
        End If
        Close()

        Dim iIndex As Integer
        ' The deletes run only after the scan's recordset is closed, each one as a separate
        ' ID-based delete.
        For iIndex = 0 To arrDeleteIDS.Count - 1
            DeleteALL("ID=" & arrDeleteIDS(iIndex))
        Next
    End Sub
End Class
