''' <summary>
''' Keeps payment keyboard buttons in the PaymentKeybDet table, built on cRecordset, with field,
''' program and index metadata held in shared collections that the first constructor fills. An
''' import runs RenvaDexGetDataPreFetch to empty the table and cache, then DecodeRenvaDexLine once
''' per ETX-separated line, inserting or updating the row matched by keyboard, page, row and column.
''' A shared dictionary keyed by keyboard number holds one cKeyboardDetCache group per keyboard:
''' Cache rebuilds it from the table, UpdateCache and RemoveCacheRec change one entry, and FindCache
''' builds it on first use. CleanUpRecords drops rows of other keyboards and duplicate positions,
''' and InitStaticEntrys seeds one Exit Mode button into an empty table.
''' </summary>
Public Class cPaymentKeybDet
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance and filled only while still Nothing, so the first constructor call
    ''' defines the fields for all later instances.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Group of detail records per keyboard number; stays Nothing until Cache or UpdateCache
    ''' creates it.
    ''' </summary>
    Private Shared m_Cache As Generic.Dictionary(Of Long, cKeyboardDetCache)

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
    ''' Deletes every row before an import and clears the cache so it cannot return removed buttons;
    ''' if the delete fails it returns False and the cache is left as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean

        Dim fOK As Boolean
        If Execute("Delete From " & TableName, True) Then
            ClearCache()
            fOK = True
        Else
            fOK = False
        End If
        Return fOK

    End Function


    ''' <summary>
    ''' Parts of the line are matched to arrFields by position, so a line whose part count differs
    ''' from the field count is ignored entirely.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)

        If Not (szLine Is Nothing) AndAlso szLine.Length > 0 Then
            Dim arrParams As String()
            Dim objFld As cFieldInfo
            Dim szKey, szField As String
            Dim fOK As Boolean
            Dim fKeyValid As Boolean = True
            Dim decKeyValue As Decimal

            arrParams = szLine.Split(ASCII.ETX)

            szKey = String.Empty
            szField = String.Empty

            If arrParams.Length = arrFields.Count Then

                'first extract the index details
                For iIndex As Integer = 0 To arrFields.Count - 1
                    objFld = CType(arrFields(iIndex), cFieldInfo)

                    If Not (objFld Is Nothing) Then

                        ' Only these four names form the match key, compared in lower case; all
                        ' other fields are skipped in this first pass.
                        Select Case objFld.FieldName.ToLower
                            Case "keyboardno"
                                fOK = True
                            Case "pageno"
                                fOK = True
                            Case "keyrow"
                                fOK = True
                            Case "keycol"
                                fOK = True
                            Case Else
                                fOK = False
                        End Select

                        If fOK Then
                            ' Only the parsed number, written back with invariant culture, goes
                            ' into the WHERE clause. Example: KeyboardNo "3" then PageNo "1" gives
                            ' " WHERE KeyboardNo=3 AND PageNo=1".
                            If Decimal.TryParse(arrParams(iIndex), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, decKeyValue) Then
                                If szKey.Length > 0 Then
                                    szKey += " AND "
                                Else
                                    szKey += " WHERE "
                                End If
                                szKey += objFld.FieldName & "=" & decKeyValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            Else
                                fKeyValid = False
                            End If
                        End If

                    End If
                Next

                ' One unparsable key part drops the whole key, so the line is ignored rather than
                ' matched on a partial key; a line with none of the four key fields is ignored
                ' too.
                If Not fKeyValid Then
                    szKey = String.Empty
                End If

                If szKey.Length > 0 Then
                    If Open("Select * From " & TableName & szKey, False) Then
                        Dim iDay, iMonth, iYear As Integer
                        Dim iHour, iMinute, iSecond As Integer
                        Dim dValue As Date

                        ' More than one match skips the line; no match adds a new record and
                        ' exactly one match edits it.
                        If RecordCount <= 1 Then

                            If EOF Then
                                AddNew()
                            Else
                                Edit()
                            End If

                            For iIndex As Integer = 0 To arrFields.Count - 1
                                objFld = CType(arrFields(iIndex), cFieldInfo)

                                If Not (objFld Is Nothing) Then
                                    ' Every field, the key fields included, is written from its
                                    ' raw part.
                                    szField = arrParams(iIndex)

                                    Select Case objFld.Type
                                        Case cFieldInfo.enumdbFieldType.DateTime
                                            Dim arrDateTime As String()
                                            Dim szDate, szTime As String

                                            ' A DateTime part must hold a date and a time
                                            ' separated by a single space; any other shape leaves
                                            ' the field unchanged.
                                            arrDateTime = szField.Split(" "c)
                                            If arrDateTime.Length = 2 Then

                                                szDate = arrDateTime(0)
                                                szTime = arrDateTime(1)

                                                Dim arrItems As String()
                                                Dim arrValues As String()

                                                ' Date pieces are read as day, month, year, and time
                                                ' pieces as hour, minute, second, separated by "/"
                                                ' and ":".
                                                arrItems = szDate.Split("/"c)
                                                arrValues = szTime.Split(":"c)

                                                ' A part that fails to convert skips the field and
                                                ' leaves it unchanged.
                                                If arrItems.Length = 3 Then
                                                    Try
                                                        iDay = arrItems(0)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                    Try
                                                        iMonth = arrItems(1)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                    Try
                                                        iYear = arrItems(2)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                End If

                                                If arrValues.Length = 3 Then
                                                    Try
                                                        iHour = arrValues(0)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                    Try
                                                        iMinute = arrValues(1)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                    Try
                                                        iSecond = arrValues(2)
                                                    Catch ex As Exception
                                                        Continue For
                                                    End Try
                                                End If

                                                ' Parts are passed day first, matching the order
                                                ' they were split from the text.
                                                dValue = cUtilities.MakeDate _
                                                (iDay, iMonth, iYear, iHour, iMinute, iSecond)

                                                Fields(objFld.FieldName) = dValue

                                            End If

                                        Case cFieldInfo.enumdbFieldType.BitField

                                            ' Only the exact text "1" stores True; "true", "0" or
                                            ' an empty part all store False.
                                            If arrParams(iIndex) = "1" Then
                                                Fields(objFld.FieldName) = True
                                            Else
                                                Fields(objFld.FieldName) = False
                                            End If

                                        Case Else
                                            ' Other types receive the raw text; any conversion to
                                            ' the column type is left to Fields.
                                            Fields(objFld.FieldName) = szField
                                    End Select

                                End If
                            Next

                            ' One Update commits both the AddNew and the Edit path.
                            Update()

                        End If

                    End If

                    ' Reached whenever the key was valid, including when Open failed or more than
                    ' one row matched.
                    Close()

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Empties the dictionary but keeps the object, so FindCache will not rebuild it by itself
    ''' afterwards; Cache must be called to reload.
    ''' </summary>
    Public Sub ClearCache()
        If Not m_Cache Is Nothing Then
            m_Cache.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Reported to RenvaDex as the table name, while the constructor sets RenvaDexTableName to
    ''' "KeyboardDet".
    ''' </summary>
    Public Overrides Function RenvaDexSendTableName() As String
        Return "PaymentKeybDet"
    End Function


    ''' <summary>
    ''' Each shared collection is built only when still Nothing, so later instances reuse the
    ''' metadata from the first one.
    ''' </summary>
    Public Sub New()
        'Call the base constructor to initialise the database connection
        MyBase.New()
        TableName = "PaymentKeybDet"
        RenvaDexTableName = "KeyboardDet"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg _
            (cProgramItems.enumProgramOptions.ePaymentKeyboard, _
             "Payment Keyboard Det", _
             "frmPaymentsKeyboardSetup", 0, False, True, False, True, True, True, True, False, String.Empty, False, "KeyboardType=5")
        End If

        If m_FieldInfo Is Nothing Then
            'First initialise the field details for the base class
            m_FieldInfo = New cCollection

            ' ID is the key field; KeyboardNo is the only field passed True as the fifth argument.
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
            Dim arrFields As String()

            m_CollIndexes = New cCollection

            ' Three indexes: button position within a keyboard, keyboard alone, and keyboard with
            ' page. Index 1 has no PageNo, unlike the import key.
            arrFields = New String() {"KeyboardNo", "KeyRow", "KeyCol"}
            AddIndex(1, arrFields, False)

            arrFields = New String() {"KeyboardNo"}
            AddIndex(2, arrFields, False)

            arrFields = New String() {"KeyboardNo", "PageNo"}
            AddIndex(3, arrFields, False)

        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the whole cache, grouping records by keyboard number in KeyboardNo, PageNo order.
    ''' SQL Server Compact reads through a result set; other databases open the table and call
    ''' UpdateCache for each row.
    ''' </summary>
    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New Generic.Dictionary(Of Long, cKeyboardDetCache)
        Else
            m_Cache.Clear()
        End If

        If DatabaseType = eDatabase.eSqlCompact Then

            Dim dStart, dEnd As Date
            Dim ts As TimeSpan

            Dim iKeybNo As Long
            Dim objDet As cKeyboardDetRec
            Dim objDetCache As cKeyboardDetCache

            dStart = Date.Now

            If OpenResultSet(String.Empty, "KeyboardNo,PageNo") Then
                While OpenResultSetRead()

                    ' Column 1 of the result set is read as the keyboard number and converted to
                    ' Int64 to match the dictionary key type.
                    iKeybNo = Convert.ToInt64(OpenResultSetItemDecimal(1))

                    If m_Cache.ContainsKey(iKeybNo) Then
                        objDetCache = CType(m_Cache.Item(iKeybNo), cKeyboardDetCache)
                    Else
                        objDetCache = New cKeyboardDetCache
                        m_Cache.Add(iKeybNo, objDetCache)
                    End If

                    objDet = New cKeyboardDetRec()
                    ' The record is given the keyboard number and this recordset so it can read
                    ' the current result row.
                    objDet.InitFromSqlCeResultSet(iKeybNo, Me)
                    objDetCache.AddDet(objDet)

                End While

            End If

            dEnd = Date.Now
            ts = dEnd - dStart

        Else
            If Open("Select * from PaymentKeybDet order by KeyboardNo,PageNo", True) Then

                While Not EOF
                    UpdateCache()
                    MoveNext()
                End While

            End If

        End If

        ' Closes on both paths, whether or not the open succeeded.
        Close()

    End Sub


    ''' <summary>
    ''' Holds only the keyboard number, so it names a cache group, not a single button.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CStr(Fields("KeyboardNo"))
        End Get
    End Property


    ''' <summary>
    ''' Expects "keyboard,page,col,row"; for example "2,1,3,4" removes page 1, column 3, row 4 of
    ''' keyboard 2. Any other part count leaves all four values zero, so keyboard 0 is searched, and
    ''' a non-numeric part makes CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim arrParts() As String
        Dim iKeybNo, iPageNo, iCol, iRow As Long

        arrParts = szKey.Split(","c)

        iKeybNo = 0
        iPageNo = 0
        iCol = 0
        iRow = 0

        If arrParts.Length = 4 Then
            iKeybNo = CLng(arrParts(0))
            iPageNo = CLng(arrParts(1))
            iCol = CLng(arrParts(2))
            iRow = CLng(arrParts(3))
        End If

        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(iKeybNo) Then
                Dim objDetCache As cKeyboardDetCache

                objDetCache = CType(m_Cache.Item(iKeybNo), cKeyboardDetCache)

                If Not objDetCache Is Nothing Then
                    ' RemoveDet takes page, column, row in that order.
                    objDetCache.RemoveDet(iPageNo, iCol, iRow)
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Adds the current row to its keyboard's group, creating the dictionary and the group when
    ''' missing. Whether an entry at the same position is replaced depends on AddDet.
    ''' </summary>
    Public Overrides Sub UpdateCache()

        Dim iKeybNo As Long
        Dim objDetCache As cKeyboardDetCache
        Dim objDet As cKeyboardDetRec

        iKeybNo = CLng(Fields("KeyboardNo"))

        If m_Cache Is Nothing Then
            m_Cache = New Generic.Dictionary(Of Long, cKeyboardDetCache)
        End If

        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(iKeybNo) Then
                objDetCache = CType(m_Cache.Item(iKeybNo), cKeyboardDetCache)
            Else
                objDetCache = New cKeyboardDetCache
                m_Cache.Add(iKeybNo, objDetCache)
            End If

            objDet = New cKeyboardDetRec()
            objDet.InitFromDatabase(Me)
            objDetCache.AddDet(objDet)
        End If

    End Sub

    ''' <summary>
    ''' lOffset is the keyboard number. The first call builds the cache; an unknown keyboard returns
    ''' Nothing.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cKeyboardDetCache

        If m_Cache Is Nothing Then
            Cache()
        End If

        If Not (m_Cache Is Nothing) Then

            If m_Cache.ContainsKey(lOffset) Then
                Return CType(m_Cache.Item(lOffset), cKeyboardDetCache)
            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Finds one button by first looking up its keyboard group, which also builds the cache when
    ''' needed; returns Nothing if the keyboard or the button is not found.
    ''' </summary>
    Public Function FindCache(ByVal lKeyboardNo As Long, ByVal lPageNo As Long, ByVal lCol As Long, ByVal lRow As Long) As cKeyboardDetRec

        Dim objDet As cKeyboardDetRec = Nothing
        Dim objDetCache As cKeyboardDetCache

        objDetCache = FindCache(lKeyboardNo)

        If Not (objDetCache Is Nothing) Then
            ' The group lookup takes row before column, so the order differs from this method's
            ' parameters.
            objDet = objDetCache.FindCache(lPageNo, lRow, lCol)
        End If

        Return objDet

    End Function

    ''' <summary>
    ''' Only KeyboardNo is required; page, row and column are added only when greater than zero, so
    ''' zero acts as a wildcard. Example: (2, 0, 3, 0) gives " Where KeyboardNo = 2 And KeyCol = 3".
    ''' On True the recordset stays open on the first match.
    ''' </summary>
    Public Overloads Function Find(ByVal iKeybNo As Integer, ByVal iPageNo As Integer, ByVal iCol As Integer, ByVal iRow As Integer, ByVal bReadOnly As Boolean) As Boolean
        Dim strSQL As String

        'First set up the SQL statement
        strSQL = "Select * From " & TableName

        strSQL &= " Where KeyboardNo = " & iKeybNo
        If iPageNo > 0 Then strSQL &= " And PageNo = " & iPageNo
        If iRow > 0 Then strSQL &= " And KeyRow = " & iRow
        If iCol > 0 Then strSQL &= " And KeyCol = " & iCol

        'Now open the recordset
        If Open(strSQL, bReadOnly) Then
            Return Not EOF
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes every row not on keyboard 1, then deletes rows repeating a keyboard, page, row and
    ''' column already seen, keeping the one with the lowest ID because rows are read in ID order.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)

        Dim arrDistKeys As Hashtable
        Dim arrDelKeys As ArrayList
        Dim szKey As String
        Dim iIndex As Integer

        Execute("DELETE FROM " & TableName & " WHERE KEYBOARDNO <> 1", True)

        arrDistKeys = New Hashtable
        arrDelKeys = New ArrayList

        If Open("Select * from " & TableName & " order by ID", True) Then
            While Not EOF

                ' For example keyboard 1, page 2, row 3, column 4 gives "1:2:3:4".
                szKey = Fields("KeyboardNo") & ":" & Fields("PageNo") & ":" & Fields("KeyRow") & ":" & Fields("KeyCol")

                If Not arrDistKeys.ContainsKey(szKey) Then
                    arrDistKeys.Add(szKey, Nothing)
                Else
                    arrDelKeys.Add(Fields("ID"))
                End If

                MoveNext()
            End While
        End If

        Close()

        ' Deletes run only after the read loop and Close, each as a separate DeleteALL with an
        ' "ID=" filter.
        For iIndex = 0 To arrDelKeys.Count - 1
            DeleteALL("ID=" & arrDelKeys(iIndex))
        Next
    End Sub

    ''' <summary>
    ''' Seeds a default only when the table has no rows, using a separate instance so this recordset
    ''' is not repositioned.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()

        If GetRecordCount("") = 0 Then
            Dim objPaymentKeyb As cPaymentKeybDet

            objPaymentKeyb = New cPaymentKeybDet

            If Not objPaymentKeyb.Find("PageNo=1 AND KeyboardNo=1 AND KeyRow=1 AND KeyCol=1", False) Then
                ' Places a one-by-one Exit Mode button at row 1, column 1 of page 1 on keyboard 1,
                ' using the default font and colours from the global options.
                objPaymentKeyb.AddNew()
                objPaymentKeyb.Fields("KeyboardNo") = 1
                objPaymentKeyb.Fields("PageNo") = 1
                objPaymentKeyb.Fields("KeyRow") = 1
                objPaymentKeyb.Fields("KeyCol") = 1
                objPaymentKeyb.Fields("KeyText") = "Exit Mode"
                objPaymentKeyb.Fields("KeyType") = CustomControl.KeyboardControl.cButton.enumKeyTypes.eFunction
                ' For a function key, KeyOffset holds the function to run rather than an offset.
                objPaymentKeyb.Fields("KeyOffset") = cFunctions.FunctionKey.ExitCurrentMode
                objPaymentKeyb.Fields("KeysRight") = 1
                objPaymentKeyb.Fields("KeysDown") = 1
                objPaymentKeyb.Fields("FontFamily") = cGlobalOptions.GetOption.DefaultFontName
                objPaymentKeyb.Fields("FontSize") = cGlobalOptions.GetOption.DefaultFontSize
                ' Colours are stored as ARGB integers.
                objPaymentKeyb.Fields("TextColour") = cGlobalOptions.GetOption.m_ButtonTextColour.ToArgb
                objPaymentKeyb.Fields("KeyColour") = cGlobalOptions.GetOption.m_ButtonColour.ToArgb
                objPaymentKeyb.Update()
            End If

            ' Closes whether or not a record was added.
            objPaymentKeyb.Close()
        End If

    End Sub

End Class
