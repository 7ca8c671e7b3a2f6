' Maps the QuickServiceKeyboardDet table, one row per button position on a quick service keyboard,
' onto the cRecordset base, and keeps an in-memory copy of those buttons grouped by keyboard
' number. Field, index and program metadata live in shared collections that the first constructor
' builds and later instances reuse. A RenvaDex import calls RenvaDexGetDataPreFetch first, which
' empties the table and the cache. DecodeRenvaDexLine then runs once per line and inserts or
' updates the row matched by keyboard, page, row and column. Cache loads every keyboard at once
' unless OnDemandCache is set, in which case FindCache loads a single keyboard when it is first
' asked for.
Imports CustomControl

Public Class cQuickServiceKeyboardDet
    Inherits cRecordset


    ''' <summary>
    ''' Keyed by KeyboardNo, and each value holds that keyboard's button records. It is shared by
    ''' all instances, so clearing it from one instance affects every other. Cache, UpdateCache or
    ''' FindCache creates it the first time it is needed.
    ''' </summary>
    Private Shared m_Cache As Generic.Dictionary(Of Long, cKeyboardDetCache)
    ''' <summary>
    ''' These three collections start as Nothing and are filled only by the first constructor call.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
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
    ''' Returns True only when the delete succeeds; otherwise it falls through and returns the
    ''' default False. The cache is emptied so that records from the deleted rows are no longer
    ''' served.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean

        'Clear existing records
        If Execute("Delete From " & Me.TableName, True) Then
            ClearCache()
            Return True
        End If

    End Function

    ''' <summary>
    ''' The line is split on tabs and used only when it has exactly one part per entry in arrFields;
    ''' any other line is ignored. Columns named KeyboardNo, PageNo, KeyRow or KeyCol (any case)
    ''' build the match clause. For example, those four fields with
    ''' "3&lt;tab&gt;1&lt;tab&gt;2&lt;tab&gt;5" give " WHERE KeyboardNo=3 AND PageNo=1 AND KeyRow=2
    ''' AND KeyCol=5".
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        Dim objFld As cFieldInfo
        Dim szField As String = String.Empty
        Dim aWhereFlds As String = String.Empty
        Dim i As Integer, szData As String, bIsWhereFld As Boolean

        If Not (szLine Is Nothing OrElse _
                szLine.Length = 0) Then
            Dim arrBuffer() As String = szLine.Split(vbTab)
            If arrBuffer.Length = arrFields.Count Then
                For i = 0 To arrFields.Count - 1
                    objFld = CType(arrFields.Item(i), cFieldInfo)
                    If Not objFld Is Nothing Then
                        Select Case objFld.FieldName.ToLower
                            Case "keyboardno"
                                bIsWhereFld = True
                            Case "pageno"
                                bIsWhereFld = True
                            Case "keyrow"
                                bIsWhereFld = True
                            Case "keycol"
                                bIsWhereFld = True
                            Case Else
                                bIsWhereFld = False
                        End Select
                        If bIsWhereFld Then
                            If aWhereFlds.Length > 0 Then
                                aWhereFlds = aWhereFlds & " AND "
                            Else
                                aWhereFlds = aWhereFlds & " WHERE "
                            End If
                            ' Val reads only the leading numeric part, so "12abc" becomes 12 and
                            ' "" becomes 0. The invariant culture keeps "." as the decimal
                            ' separator whatever the machine's locale.
                            aWhereFlds = aWhereFlds & objFld.FieldName & "=" & Val(arrBuffer(i)).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                    End If
                Next

                ' If the line has none of the four key columns, nothing is written for it.
                If aWhereFlds.Length > 0 Then
                    If Open("Select * From " & Me.TableName & aWhereFlds, False) Then
                        ' A row is written only when zero or one existing row matches. At EOF
                        ' there is no match, so a new row is added; otherwise the single match is
                        ' edited. When the key matches several rows, the line is skipped.
                        If Me.RecordCount <= 1 Then
                            If Me.EOF Then
                                AddNew()
                            Else
                                Edit()
                            End If
                            For i = 0 To arrFields.Count - 1
                                objFld = CType(arrFields.Item(i), cFieldInfo)
                                If Not objFld Is Nothing Then
                                    'Add Record(s)
                                    szData = arrBuffer(i)

                                    Select Case objFld.Type
                                        Case cFieldInfo.enumdbFieldType.DateTime
                                            'Convert to date (for VB)
                                            Dim arrDateTime() As String = szData.Split(" ")
                                            If arrDateTime.Length = 2 Then
                                                Dim iD As Integer
                                                Dim iM As Integer
                                                Dim iY As Integer
                                                Dim ih As Integer
                                                Dim iMin As Integer
                                                Dim [iS] As Integer
                                                Dim datPart As String = arrDateTime(0)
                                                Dim timePart As String = arrDateTime(1)

                                                Dim arrDate() As String = datPart.Split("/")
                                                Dim arrtime() As String = timePart.Split(":")

                                                ' Each part that is missing or fails CInt stays at 0
                                                ' before it reaches MakeDate.
                                                If arrDate.Length = 3 Then
                                                    Try
                                                        iY = CInt(arrDate(0))
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iM = CInt(arrDate(1))
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iD = CInt(arrDate(2))
                                                    Catch ex As Exception
                                                    End Try
                                                End If

                                                If arrtime.Length = 3 Then
                                                    Try
                                                        ih = CInt(arrtime(0))
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iMin = CInt(arrtime(1))
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        [iS] = CInt(arrtime(2))
                                                    Catch ex As Exception
                                                    End Try
                                                End If

                                                Dim thisDate As Date = cUtilities.MakeDate(iY, iM, iD, ih, iMin, [iS])

                                                Me.Fields(objFld.FieldName) = thisDate

                                            End If

                                        Case cFieldInfo.enumdbFieldType.BitField
                                            ' Only the exact text "1" stores True; "true", "-1" or
                                            ' " 1" all store False.
                                            If arrBuffer(i) = "1" Then
                                                Me.Fields(objFld.FieldName) = True
                                            Else
                                                Me.Fields(objFld.FieldName) = False
                                            End If

                                        Case Else
                                            ' All other field types receive the raw text, and any
                                            ' conversion is left to the Fields setter.
                                            Me.Fields(objFld.FieldName) = szData
                                    End Select

                                End If

                            Next

                            Update()
                        End If
                    End If
                    ' Close runs whether or not Open succeeded.
                    Close()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The dictionary is emptied but kept, so m_Cache is no longer Nothing. Without OnDemandCache,
    ''' FindCache then returns Nothing for every keyboard until Cache runs again.
    ''' </summary>
    Public Sub ClearCache()
        If Not m_Cache Is Nothing Then
            m_Cache.Clear()
        End If
    End Sub


    Public Overrides Function RenvaDexSendTableName() As String
        Return "QuickServiceKeyboardDet"
    End Function

    Public Sub New()
        'always call base class constructor first
        MyBase.New()
        'this line should always be here
        Me.TableName = "QuickServiceKeyboardDet"

        ' TableName is the local table; RenvaDexTableName is the table name used on the import
        ' side.
        Me.RenvaDexTableName = "KeyboardDet"

        ' Each shared collection is built only if it is still Nothing, so later instances skip the
        ' AddProg, AddField and AddIndex calls.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eQuickServiceKeyboard, "Quick Service Keyboard Det", "", 0, True, True, True, True, True, True, True, False, String.Empty, True, "KeyboardType=4")
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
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

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            AddIndex(1, New String() {"KeyboardNo", "KeyRow", "KeyCol"}, False)
            AddIndex(2, New String() {"KeyboardNo"}, False)
            AddIndex(3, New String() {"KeyboardNo", "PageNo"}, False)
        End If

    End Sub

    ''' <summary>
    ''' Runs in two passes. First it deletes rows with KeyboardNo below 1. Then it scans all rows in
    ''' ID order, keeps the first row for each keyboard/page/row/column and queues the later ones
    ''' for deletion. For example, IDs 4 and 9 both at keyboard 2, page 1, row 1, column 3 leave 4
    ''' and delete 9.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim i As Integer

        DeleteALL("KeyboardNo < 1")

        'Attempt to fix a browsing product keyboard bug where
        'unwanted buttons are created on page 1
        '7157-2 removes any repeated buttons on the same keyboard et
        'and page.

        Dim objHash As New Hashtable 'key is KeyboardNo:PageNo:KeyRow:KeyCol
        Dim objList As New ArrayList
        Dim szKey As String
        If Open("Select * from " & Me.TableName & " order by ID", True) Then
            While Not EOF
                ' The numbers are joined with ":" so that, for example, keyboard 1 page 12 and
                ' keyboard 11 page 2 give different keys.
                szKey = CStr(Me.LongValue("KeyboardNo")) & ":" & CStr(Me.LongValue("PageNo")) & ":" & CStr(Me.LongValue("KeyRow")) & ":" & CStr(Me.LongValue("KeyCol"))
                If Not objHash.ContainsKey(szKey) Then
                    objHash.Add(szKey, Nothing)
                Else
                    objList.Add(Me.Fields("ID"))
                End If
                MoveNext()
            End While
        End If
        ' The deletes run only after Close, so the recordset used for the scan is not changed
        ' while it is being read.
        Close()

        For i = 0 To objList.Count - 1
            DeleteALL("ID=" & objList.Item(i))
        Next

    End Sub

    ''' <summary>
    ''' Always resets the dictionary first. With OnDemandCache set it stays empty, and FindCache
    ''' fills it one keyboard at a time.
    ''' </summary>
    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New Generic.Dictionary(Of Long, cKeyboardDetCache)
        Else
            m_Cache.Clear()
        End If


        If Not Me.OnDemandCache Then
            'For update a sub table when the master
            'table is refreshed from renvadex

            If cRecordset.DatabaseType = cRecordset.eDatabase.eSqlCompact Then
                ' On SQL Compact, rows are read straight from a result set, and item 1 of each row
                ' is taken as KeyboardNo. Other databases open a full recordset and add each row
                ' through UpdateCache. Both paths group the records under their keyboard's entry.
                Dim d1 As DateTime = DateTime.Now

                Dim lKeyboardNo As Int64
                Dim objKeyBoardDetCache As cKeyboardDetCache
                If Me.OpenResultSet(String.Empty, "KeyboardNo,PageNo") Then
                    Do While OpenResultSetRead()
                        lKeyboardNo = Convert.ToInt64(Me.OpenResultSetItemDecimal(1))
                        If m_Cache.ContainsKey(lKeyboardNo) Then
                            objKeyBoardDetCache = m_Cache.Item(lKeyboardNo)
                        Else
                            objKeyBoardDetCache = New cKeyboardDetCache
                            m_Cache.Add(lKeyboardNo, objKeyBoardDetCache)
                        End If
                        Dim objRec As New cKeyboardDetRec
                        objRec.InitFromSqlCeResultSet(lKeyboardNo, Me)
                        objKeyBoardDetCache.AddDet(objRec)
                    Loop
                End If
                Dim d90 As TimeSpan = DateTime.Now - d1

            ElseIf Me.Open("Select * from " & Me.TableName & " order by KeyboardNo,PageNo", True) Then
                While Not Me.EOF
                    Me.UpdateCache()
                    Me.MoveNext()
                End While

            End If
            ' Close runs after either branch, including when the database is not SQL Compact and
            ' Open fails.
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Gives the current row's keyboard number only, which is the granularity of the m_Cache keys.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("KeyboardNo")
        End Get
    End Property

    ''' <summary>
    ''' szKey must be "KeyboardNo,PageNo,Row,Col". For example, "2,1,3,4" removes page 1, row 3,
    ''' column 4 from keyboard 2. With any other number of parts, every value stays 0 and keyboard 0
    ''' is targeted. A non-numeric part makes CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim arrParts() As String = szKey.Split(",")
        Dim lKeyboardNo As Long = 0
        Dim lPageNo As Long = 0
        Dim lRow As Long = 0
        Dim lCol As Long = 0
        If arrParts.Length = 4 Then
            lKeyboardNo = CLng(arrParts(0))
            lPageNo = CLng(arrParts(1))
            lRow = CLng(arrParts(2))
            lCol = CLng(arrParts(3))

        End If
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lKeyboardNo) Then
                Dim objKeyBoard As cKeyboardDetCache = m_Cache.Item(lKeyboardNo)
                If Not objKeyBoard Is Nothing Then
                    objKeyBoard.RemoveDet(lPageNo, lRow, lCol)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds the current row to its keyboard's entry, creating the dictionary and the entry when
    ''' either is missing. Cache and FindCache call it while stepping through a recordset.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKeyboardNo As Long = Me.Fields("KeyboardNo")
        If m_Cache Is Nothing Then
            m_Cache = New Generic.Dictionary(Of Long, cKeyboardDetCache)
        End If
        If Not m_Cache Is Nothing Then
            Dim objKeyBoardDetCache As cKeyboardDetCache
            If m_Cache.ContainsKey(lKeyboardNo) Then
                objKeyBoardDetCache = m_Cache.Item(lKeyboardNo)
            Else
                objKeyBoardDetCache = New cKeyboardDetCache
                m_Cache.Add(lKeyboardNo, objKeyBoardDetCache)
            End If
            Dim oRec As New cKeyboardDetRec()
            oRec.InitFromDatabase(Me)
            objKeyBoardDetCache.AddDet(oRec)
        End If
    End Sub

    ''' <summary>
    ''' lOffset is a keyboard number. Without OnDemandCache, the first call loads everything through
    ''' Cache, and afterwards a keyboard that is not cached returns Nothing. With OnDemandCache, a
    ''' miss queries that keyboard's rows.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cKeyboardDetCache
        If m_Cache Is Nothing Then
            If Not OnDemandCache Then
                Cache()
            Else
                m_Cache = New Collections.Generic.Dictionary(Of Long, cKeyboardDetCache)
            End If
        End If

        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache.Item(lOffset)
        ElseIf Me.OnDemandCache Then
            ' This reuses and then closes the instance's own recordset, so any record the caller
            ' had open on this object is lost.
            If Open("Select * From " & Me.TableName & " Where KeyboardNo=" & lOffset, True) Then
                If Not Me.EOF Then
                    Do While Not Me.EOF
                        Me.UpdateCache()
                        Me.MoveNext()
                    Loop
                End If
            End If
            Me.Close()
            ' A keyboard with no rows still gets an empty entry, so later lookups for it do not
            ' query again; for example, keyboard 7 with no rows is stored as an empty
            ' cKeyboardDetCache under 7.
            If m_Cache.ContainsKey(lOffset) Then
                Return m_Cache.Item(lOffset)
            Else
                Dim oRec As New cKeyboardDetCache
                m_Cache.Add(lOffset, oRec)
                Return oRec
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The parameters come in column-then-row order, but they are passed to the keyboard cache in
    ''' row-then-column order. The result is Nothing when the keyboard or the position is not found.
    ''' </summary>
    Public Function FindCache(ByVal lKeyboardNo As Long, ByVal lPageNo As Long, ByVal lCol As Long, ByVal lRow As Long) As cKeyboardDetRec
        Dim objCache As cKeyboardDetCache
        Dim objRec As cKeyboardDetRec = Nothing
        objCache = Me.FindCache(lKeyboardNo)
        If Not objCache Is Nothing Then
            objRec = objCache.FindCache(lPageNo, lRow, lCol)
        End If
        Return objRec
    End Function


    ''' <summary>
    ''' Page, row or column values of 0 or less are left out of the query as wildcards, so Find(1,
    ''' 0, 0, 0, ...) matches any button on keyboard 1. The keyboard number is always included. On
    ''' success the recordset stays open on the first match, and the caller must close it.
    ''' </summary>
    Public Overloads Function Find(ByVal iKeybNo As Integer, ByVal iPageNo As Integer, ByVal iCol As Integer, ByVal iRow As Integer, ByVal bReadonly As Boolean) As Boolean
        Dim szSQL As String
        szSQL = "Select * From " & Me.TableName
        szSQL = szSQL & " Where KeyboardNo = " & iKeybNo

        If iPageNo > 0 Then
            szSQL = szSQL & " And PageNo = " & iPageNo
        End If

        If iRow > 0 Then
            szSQL = szSQL & " And KeyRow = " & iRow
        End If

        If iCol > 0 Then
            szSQL = szSQL & " And KeyCol = " & iCol
        End If


        If Me.Open(szSQL, bReadonly) Then
            Return Not Me.EOF
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Seeds the table only when it is empty. The row is written through a separate instance so
    ''' that this instance's recordset is untouched. The Find check stops a second button from being
    ''' added at keyboard 1, page 1, row 1, column 1.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        If Me.GetRecordCount("") = 0 Then
            Dim objMemo As New cQuickServiceKeyboardDet
            If (Not objMemo.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=1 AND KeyCol=1", False)) Then
                objMemo.AddNew()
                objMemo.Fields("KeyboardNo") = 1
                objMemo.Fields("PageNo") = 1
                objMemo.Fields("KeyRow") = 1
                objMemo.Fields("KeyCol") = 1
                objMemo.Fields("KeyText") = "Exit Mode"
                ' The button is a one-cell function key wired to the ExitCurrentMode function.
                objMemo.Fields("KeyType") = KeyboardControl.cButton.enumKeyTypes.FunctionKey
                objMemo.Fields("KeyOffset") = cFunctions.FunctionKey.ExitCurrentMode
                objMemo.Fields("KeysRight") = 1
                objMemo.Fields("KeysDown") = 1
                objMemo.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objMemo.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                ' ToArgb stores each colour as a signed 32-bit integer in a numeric field.
                objMemo.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objMemo.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objMemo.Update()
            End If
            objMemo.Close()

        End If
    End Sub

End Class
