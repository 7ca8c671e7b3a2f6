''' <summary>
''' Defines two table recordsets: a call log keyed by phone number, and the main-menu keyboard
''' button layout. Each class keeps its field list, index list and program info in shared
''' collections, which the first constructed instance fills and the overridden properties hand back.
''' A keyboard import runs in two steps. RenvaDexGetDataPreFetch first empties the table and the
''' cache. DecodeRenvaDexLine then splits each incoming line on Chr(3), matches the row on its
''' keyboard, page, row and column values, and inserts or edits it. A shared dictionary groups
''' button records by keyboard number; Cache or the first FindCache fills it, UpdateCache adds rows
''' to it and RemoveCacheRec removes them.
''' </summary>
Public Class cIncommingCalls
    Inherits cRecordset
    ''' <summary>
    ''' Shared by every instance: the first constructor fills these collections, and later instances
    ''' reuse the same objects through the overridden properties.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing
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
    ''' The table name is set on every instance, but each shared collection is built only while it
    ''' is still Nothing, so the AddField and AddIndex calls run only for the first instance.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        Me.TableName = "IncommingCalls"


        ' No AddProg call is made here, so program info stays an empty collection for this table.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If


        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PhoneNo", cFieldInfo.enumdbFieldType.VarCharField, 0, 35, True, "")
            AddField("CallDate", cFieldInfo.enumdbFieldType.DateTime, 0, 40, False, "")
            AddField("Customer", cFieldInfo.enumdbFieldType.NumericField, 0, 12, False, "")
            AddField("CustomerName", cFieldInfo.enumdbFieldType.VarCharField, 0, 70, True, "")
            AddField("PostCode", cFieldInfo.enumdbFieldType.VarCharField, 0, 10, True, "")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' A single index, number 1, on PhoneNo alone.
            Dim arrFld(0) As String

            arrFld(0) = "PhoneNo"
            Me.AddIndex(1, arrFld, False)
        End If
    End Sub
End Class

Public Class cMainMenuKeybDet
    Inherits cRecordset
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Button records grouped by the keyboard-number key, one cKeyboardDetCache per keyboard. It
    ''' stays Nothing until Cache, UpdateCache or the first FindCache creates it.
    ''' </summary>
    Private Shared m_Cache As Dictionary(Of Long, cKeyboardDetCache)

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
    ''' Runs before an import. It deletes every row and then clears the cache, so the incoming lines
    ''' rebuild the table from scratch. If the delete fails it returns False and the cache is left
    ''' as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        Dim bOK As Boolean
        If Me.Execute("Delete From " & TableName, True) Then
            ClearCache()
            bOK = True
        Else
            bOK = False
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Imports one line. Values are split on Chr(3) and paired with arrFields by position, and a
    ''' line whose value count differs from the field count is dropped.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)


        ' An empty line or Nothing returns at once and never opens the table.
        If szLine Is Nothing OrElse szLine.Length = 0 Then Exit Sub

        Dim arrParts() As String
        Dim objFld As cFieldInfo
        Dim szCriteria As String = String.Empty
        Dim i As Integer
        Dim szThis As String

        Dim szSessionID As String = String.Empty
        Dim bGotKeyFields As Boolean


        arrParts = szLine.Split(Chr(3))
        If arrParts.Length = arrFields.Count Then

            ' Builds the criteria from whichever of KeyboardNo, PageNo, KeyRow and KeyCol appear,
            ' in field order. For example, values 2, 1, 3, 4 give " WHERE KeyboardNo=2 AND
            ' PageNo=1 AND KeyRow=3 AND KeyCol=4".
            For I = 0 To arrFields.Count - 1

                objFld = arrFields(I)

                If Not objFld Is Nothing Then
                    ' The flag is reset for every field, so only these four names join the
                    ' criteria.
                    Select Case objFld.FieldName.ToLower
                        Case "keyboardno" : bGotKeyFields = True
                        Case "pageno" : bGotKeyFields = True
                        Case "keyrow" : bGotKeyFields = True
                        Case "keycol" : bGotKeyFields = True
                        Case Else
                            bGotKeyFields = False
                    End Select

                    If bGotKeyFields Then
                        ' A non-numeric key value drops the whole line before anything is opened,
                        ' because the value goes into the SQL text as a bare number.
                        If Not IsNumeric(arrParts(I)) Then Exit Sub
                        If szCriteria.Length > 0 Then
                            szCriteria = szCriteria & " AND "
                        Else
                            szCriteria = szCriteria & " WHERE "
                        End If
                        szCriteria = szCriteria & objFld.FieldName & "=" & arrParts(I)
                    End If
                End If
            Next

            ' A line with no key fields produces no criteria, so nothing is written.
            If szCriteria.Length > 0 Then

                If Me.Open("Select * From " & Me.TableName & szCriteria, False) Then
                    ' Writes only when at most one row matches: no match inserts a row, and one
                    ' match edits it. With two or more matches the table is left unchanged, but
                    ' Close still runs.
                    If Me.RecordCount <= 1 Then
                        If Me.EOF Then
                            Me.AddNew()
                        Else
                            Me.Edit()
                        End If
                        ' Every value in the line is written, key fields included, so a new row
                        ' gets the same keys that the criteria searched for.
                        For I = 0 To arrFields.Count - 1
                            objFld = arrFields(I)
                            If Not objFld Is Nothing Then

                                szThis = arrParts(I)
                                Select Case objFld.Type
                                    Case cFieldInfo.enumdbFieldType.DateTime

                                        Dim arrParts2() As String
                                        Dim szDate As String
                                        Dim szTime As String
                                        Dim arrDate() As String
                                        Dim arrTime() As String
                                        Dim iDay As Integer
                                        Dim iMonth As Integer
                                        Dim iYear As Integer
                                        Dim iHours As Integer
                                        Dim iMins As Integer
                                        Dim iSecs As Integer
                                        Dim dtDate As Date

                                        ' Expects the form "dd/mm/yyyy hh:mm:ss". If the text does
                                        ' not split into exactly two parts on a space, the field
                                        ' keeps its current value, as it does when a part fails
                                        ' conversion. A date or time piece that does not split
                                        ' into three parts is not read and goes into MakeDate as 0
                                        ' (or whatever it held).
                                        arrParts2 = szThis.Split(" ")
                                        If arrParts2.Length = 2 Then

                                            szDate = arrParts2(0)
                                            szTime = arrParts2(1)
                                            arrDate = szDate.Split("/")
                                            arrTime = szTime.Split(":")
                                            If arrDate.Length = 3 Then
                                                Try
                                                    iDay = (arrDate(0))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    iMonth = (arrDate(1))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    iYear = (arrDate(2))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            If arrTime.Length = 3 Then
                                                Try
                                                    iHours = (arrTime(0))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    iMins = (arrTime(1))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    iSecs = (arrTime(2))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            ' The parts go to MakeDate in day, month, year, hour,
                                            ' minute, second order, the order in which the text
                                            ' was split.
                                            dtDate = cUtilities.MakeDate(iDay, iMonth, iYear, iHours, iMins, iSecs)
                                            Me.Fields(objFld.FieldName, Nothing) = dtDate
                                        End If




                                    Case cFieldInfo.enumdbFieldType.BitField
                                        ' Only the exact text "1" stores True; anything else,
                                        ' including "true" or an empty value, stores False.
                                        If arrParts(I) = "1" Then
                                            Me.Fields(objFld.FieldName, Nothing) = True
                                        Else
                                            Me.Fields(objFld.FieldName, Nothing) = False
                                        End If

                                    Case Else
                                        ' Any other field type is assigned the raw text unchanged.
                                        Me.Fields(objFld.FieldName, Nothing) = szThis
                                End Select

                            End If
                        Next
                        ' The cache is not touched here, so after an import it stays as the
                        ' pre-fetch left it until Cache is called.
                        Me.Update()

                    End If
                End If
                Me.Close()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Empties the dictionary but keeps the instance. Because FindCache rebuilds only when the
    ''' dictionary is Nothing, call Cache to reload after this.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Sends under the local table name, while imports use RenvaDexTableName "KeyboardDet".
    ''' </summary>
    Public Overrides Function RenvaDexSendTableName() As String
        Return "MainMenuKeybDet"
    End Function

    Public Sub New()
        MyBase.new()
        Me.TableName = "MainMenuKeybDet"
        Me.RenvaDexTableName = "KeyboardDet"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            ' Registers one program entry. Its last argument filters on KeyboardType equal to the
            ' main-menu keyboard type, and the enum is concatenated as its number.
            AddProg(cProgramItems.enumProgramOptions.eMainMenuKeyboard, "Main Menu Keyboard", "frmMainMenuKeyboardSetup", 0, False, True, False, True, True, True, True, False, String.Empty, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eMainMenuKeyboard)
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

            ' Index 1 covers KeyboardNo, KeyRow and KeyCol. Index 2 covers KeyboardNo alone, and
            ' index 3 covers KeyboardNo and PageNo, the order in which Cache reads rows.
            Dim arrFld(2) As String
            arrFld(0) = "KeyboardNo"
            arrFld(1) = "KeyRow"
            arrFld(2) = "KeyCol"
            Me.AddIndex(1, arrFld, False)

            Dim arrFld2(0) As String
            arrFld2(0) = "KeyboardNo"
            Me.AddIndex(2, arrFld2, False)


            Dim arrFld3(1) As String
            arrFld3(0) = "KeyboardNo"
            arrFld3(1) = "PageNo"
            Me.AddIndex(3, arrFld3, False)

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache. An existing dictionary is emptied first, so keyboards whose rows
    ''' are gone from the table also disappear from memory.
    ''' </summary>
    Public Overrides Sub Cache()

        Dim dtPrior As Date
        Dim tDif As TimeSpan


        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of Long, cKeyboardDetCache)
        Else
            m_Cache.Clear()
        End If

        ' On SQL Compact, rows are read through OpenResultSet and built by InitFromSqlCeResultSet.
        ' Other databases open an ordered recordset and pass each row to UpdateCache.
        If cRecordset.DatabaseType = eDatabase.eSqlCompact Then

            dtPrior = Date.Now

            If Me.OpenResultSet(String.Empty, "KeyboardNo,PageNo") Then
                Dim lOffset As Long
                Dim iKeyboard As cKeyboardDetCache
                Dim objRec As cKeyboardDetRec
                Do While Me.OpenResultSetRead()
                    ' Column 1 of each row is used as the dictionary key, the same key FindCache
                    ' takes as the keyboard number. Rows sharing that value join one
                    ' cKeyboardDetCache.
                    lOffset = Me.OpenResultSetItemDecimal(1)

                    If m_Cache.ContainsKey(lOffset) Then
                        iKeyboard = m_Cache(lOffset)
                    Else
                        iKeyboard = New cKeyboardDetCache
                        m_Cache.Add(lOffset, iKeyboard)
                    End If
                    objRec = New cKeyboardDetRec
                    objRec.InitFromSqlCeResultSet(lOffset, Me)
                    iKeyboard.AddDet(objRec)
                Loop
            End If

            tDif = Date.Now - dtPrior
        Else
            If Me.Open("Select * from " & Me.TableName & " order by KeyboardNo,PageNo", True) Then
                Do Until Me.EOF
                    Me.UpdateCache()
                    Me.MoveNext()
                Loop
            End If
        End If

        ' Close runs on both paths, even when the open failed.
        Me.Close()

    End Sub

    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        ' Keeps only keyboard 1: every row with any other KeyboardNo is deleted, while the
        ' in-memory cache is left as it is.
        Me.Execute("DELETE FROM " & Me.TableName & " WHERE KEYBOARDNO <> 1", True)
    End Sub


    ''' <summary>
    ''' Cache entries are identified by keyboard number only, matching the dictionary key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("KeyboardNo", Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Expects "keyboard,page,row,col"; for example, "1,2,3,4" removes page 2, row 3, column 4 from
    ''' keyboard 1. Any other number of parts leaves all four values at 0, so keyboard 0 is looked
    ''' up. A part that is not a number throws on the implicit conversion to Long.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim arrParts() As String = szKey.Split(",")
        Dim lKeyBoardNo As Long = 0
        Dim lPageNo As Long = 0
        Dim lKeyRow As Long = 0
        Dim lKeyCol As Long = 0

        If arrParts.Length = 4 Then
            lKeyBoardNo = arrParts(0)
            lPageNo = arrParts(1)
            lKeyRow = arrParts(2)
            lKeyCol = arrParts(3)
        End If

        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lKeyBoardNo) Then
                Dim Keyb As cKeyboardDetCache

                Keyb = m_Cache(lKeyBoardNo)
                If Not Keyb Is Nothing Then
                    Keyb.RemoveDet(lPageNo, lKeyRow, lKeyCol)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the record at the current position to its keyboard's group, creating the dictionary and
    ''' the group when missing. Cache calls this for each row, and InitFromDatabase builds the
    ''' record from this recordset.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKeyBoardNo As Long
        Dim Keyb As cKeyboardDetCache
        Dim objDet As cKeyboardDetRec

        lKeyBoardNo = Me.Fields("KeyboardNo", Nothing)

        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of Long, cKeyboardDetCache)
        End If

        If Not m_Cache Is Nothing Then

            If m_Cache.ContainsKey(lKeyBoardNo) Then
                Keyb = m_Cache(lKeyBoardNo)
            Else
                Keyb = New cKeyboardDetCache
                m_Cache.Add(lKeyBoardNo, Keyb)
            End If

            objDet = New cKeyboardDetRec
            objDet.InitFromDatabase(Me)
            Keyb.AddDet(objDet)
        End If

    End Sub
    ''' <summary>
    ''' Returns one keyboard's group, first loading the whole cache if it has never been built.
    ''' Returns Nothing when no row had that key.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cKeyboardDetCache
        Dim objKeyb As cKeyboardDetCache
        If m_Cache Is Nothing Then
            Me.Cache()
        End If


        If m_Cache.ContainsKey(lOffset) Then
            objKeyb = m_Cache(lOffset)
        Else
            objKeyb = Nothing
        End If
        Return objKeyb
    End Function
    ''' <summary>
    ''' Looks up the keyboard group first, then the single button within it; returns Nothing if
    ''' either step fails. This method takes column before row, but it passes page, row, column to
    ''' the group's FindCache.
    ''' </summary>
    Public Function FindCache(ByVal lKeyboardNo As Long, ByVal lPageNo As Long, ByVal lCol As Long, ByVal lRow As Long) As cKeyboardDetRec
        Dim objDet As cKeyboardDetRec = Nothing
        Dim objKeyb As cKeyboardDetCache
        objKeyb = Me.FindCache(lKeyboardNo)
        If Not objKeyb Is Nothing Then
            objDet = objKeyb.FindCache(lPageNo, lRow, lCol)
        End If
        Return objDet
    End Function


    ''' <summary>
    ''' Only calls GetRecordCount with an empty argument; no rows are created here.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        Me.GetRecordCount("")


    End Sub
    ''' <summary>
    ''' A page, row or column of zero or less drops that condition, so Find(2, 0, 0, 0, True) opens
    ''' every row of keyboard 2. The recordset stays open on the first match for the caller to read
    ''' and close.
    ''' </summary>
    Public Function Find(ByVal iKeybNo As Integer, ByVal iPageNo As Integer, ByVal iCol As Integer, ByVal iRow As Integer, ByVal bReadOnly As Boolean) As Boolean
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

        If Me.Open(szSQL, bReadOnly) Then
            Return Not Me.EOF
        Else
            Return False
        End If

    End Function


End Class
