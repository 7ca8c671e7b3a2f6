''' <summary>
''' Maps the PluPrices table, where each row holds a PLU number, a price level and 18 Mod plus 18
''' CondMod numeric price columns, and keeps a shared dictionary of cPluPricesRec objects keyed as
''' "PluNo,PriceLevel". The first constructor call builds the field, program and index descriptions,
''' which all instances then share. An import calls RenvaDexGetDataPreFetch first, which empties the
''' table and drops the cache, and then calls DecodeRenvaDexLine once per incoming line, each call
''' adding a row. Lookups go through FindCache. It either loads the whole table up front through
''' Cache or, when OnDemandCache is set, queries single rows and caches them as they are found.
''' </summary>
Public Class cPluPrices
    Inherits cRecordset

    ''' <summary>
    ''' Shared across all instances, so one dictionary serves every cPluPrices object. CacheKey,
    ''' UpdateCache, GetCacheRec and FindCache each build its keys and must produce the same text
    ''' for the same row. Nothing means the cache is not yet built or was dropped by ClearCache.
    ''' </summary>
    Private Shared m_Cache As Dictionary(Of String, cPluPricesRec)
    ''' <summary>
    ''' These descriptions are shared, filled once by the constructor and returned by the overriding
    ''' properties below, so every instance reports the same field, program and index lists.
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
    ''' Runs before an import. It removes every row from the table and drops the cache only when
    ''' that delete succeeds, so no stale records survive. It returns whether the delete succeeded.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If Execute("Delete From " & TableName, True) = True Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Turns one Chr(3)-separated line into a new table row. arrFields gives, by position, the
    ''' field each part goes to. The part count must equal arrFields.Count exactly, or the line is
    ''' ignored and no row is written. Null or empty lines are ignored too.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        Const FIELD_SEP = Chr(3)


        If szLine IsNot Nothing Then
            If szLine.Length > 0 Then

                Dim arrStrings() As String = szLine.Split(FIELD_SEP)
                Dim szErrorText As String = String.Empty

                If arrStrings.Length = arrFields.Count Then

                    ' ID = -1 is expected to match no row, giving an empty recordset at EOF. The
                    ' branch below then takes AddNew, so each decoded line inserts a fresh row
                    ' rather than editing one.
                    If Open("Select * From " & Me.TableName & " WHERE ID = -1", False) = True AndAlso Me.RecordCount <= 1 Then

                        If EOF = True Then
                            AddNew()
                        Else
                            Edit()
                        End If

                        ' A Nothing entry in arrFields leaves its column untouched, so the
                        ' matching part of the line is skipped.
                        For i As Integer = 0 To arrFields.Count - 1

                            Dim objField As cFieldInfo = CType(arrFields(i), cFieldInfo)

                            If objField IsNot Nothing Then
                                Dim szValue As String = arrStrings(i)

                                Select Case objField.Type

                                    ' Expects "first/second/third h:m:s" with exactly one space,
                                    ' and reads the date parts as year, month and day in that
                                    ' order. A value that does not split into exactly two
                                    ' space-separated parts skips this field entirely.
                                    Case cFieldInfo.enumdbFieldType.DateTime

                                        Dim arrDateTime() As String = szValue.Split(" ")
                                        If arrDateTime.Length <> 2 Then Continue For

                                        Dim szDate As String = arrDateTime(0)
                                        Dim szTime As String = arrDateTime(1)


                                        Dim arrDate() As String = szDate.Split("/")
                                        Dim arrTime() As String = szTime.Split(":")


                                        Dim iYear As Integer
                                        Dim iMonth As Integer
                                        Dim iDay As Integer
                                        Dim iHour As Integer
                                        Dim iMinute As Integer
                                        Dim iSeconds As Integer

                                        ' Each part is converted on its own. A part that fails
                                        ' CInt, or a date or time that does not have exactly three
                                        ' pieces, leaves that component at 0, and MakeDate still
                                        ' runs with it.
                                        If arrDate.Length = 3 Then
                                            Try
                                                iYear = CInt(arrDate(0))
                                            Catch ex As Exception

                                            End Try

                                            Try
                                                iMonth = CInt(arrDate(1))
                                            Catch ex As Exception

                                            End Try

                                            Try
                                                iDay = CInt(arrDate(2))
                                            Catch ex As Exception

                                            End Try


                                        End If


                                        If arrTime.Length = 3 Then
                                            Try
                                                iHour = CInt(arrTime(0))
                                            Catch ex As Exception

                                            End Try

                                            Try
                                                iMinute = CInt(arrTime(1))
                                            Catch ex As Exception

                                            End Try

                                            Try
                                                iSeconds = CInt(arrTime(2))
                                            Catch ex As Exception

                                            End Try
                                        End If

                                        Dim dt As Date = cUtilities.MakeDate(iYear, iMonth, iDay, iHour, iMinute, iSeconds)
                                        Fields(objField.FieldName) = dt

                                    ' Only the exact text "1" sets True. Any other text, such as
                                    ' "0", "true" or an empty part, stores False.
                                    Case cFieldInfo.enumdbFieldType.BitField


                                        If arrStrings(i) = "1" Then
                                            Fields(objField.FieldName) = True
                                        Else
                                            Fields(objField.FieldName) = False
                                        End If
                                    ' All other types, including the numeric price columns, are
                                    ' assigned as raw text and left to the field assignment to
                                    ' convert.
                                    Case Else

                                        Fields(objField.FieldName) = szValue

                                End Select


                            End If

                        Next

                        Update()

                    End If

                    ' Close runs whenever the part count matched, even if Open failed, so the
                    ' recordset is released before the next line is decoded.
                    Close()


                End If

            End If
        End If
    End Sub

    ' Construction / Desstruction
    Public Sub New()
        ' TableName is set per instance, but the shared collections below are created only while
        ' still Nothing, so only the first constructor call registers the program info, fields and
        ' indexes.
        TableName = "PluPrices"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePlus, "Plu Prices", "frmPlus", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If


        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "PLU")
            AddField("PriceLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PriceLevel")

            ' AllPricesZero and CleanUpRecords build the names Mod01 to Mod18 and CondMod01 to
            ' CondMod18 with two-digit padding, so they depend on these names. The last argument
            ' does not match the column name from Mod10 on. Mod10 to Mod18 pair with Mod19 to
            ' Mod27, CondMod01 to CondMod09 pair with Mod10 to Mod18, and CondMod10 to CondMod18
            ' pair with Mod28 to Mod36. These pairings move with their columns.
            AddField("Mod01", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod01")
            AddField("Mod02", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod02")
            AddField("Mod03", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod03")
            AddField("Mod04", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod04")
            AddField("Mod05", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod05")
            AddField("Mod06", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod06")
            AddField("Mod07", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod07")
            AddField("Mod08", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod08")
            AddField("Mod09", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod09")
            AddField("Mod10", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod19")
            AddField("Mod11", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod20")
            AddField("Mod12", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod21")
            AddField("Mod13", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod22")
            AddField("Mod14", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod23")
            AddField("Mod15", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod24")
            AddField("Mod16", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod25")
            AddField("Mod17", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod26")
            AddField("Mod18", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod27")

            AddField("CondMod01", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod10")
            AddField("CondMod02", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod11")
            AddField("CondMod03", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod12")
            AddField("CondMod04", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod13")
            AddField("CondMod05", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod14")
            AddField("CondMod06", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod15")
            AddField("CondMod07", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod16")
            AddField("CondMod08", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod17")
            AddField("CondMod09", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod18")
            AddField("CondMod10", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod28")
            AddField("CondMod11", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod29")
            AddField("CondMod12", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod30")
            AddField("CondMod13", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod31")
            AddField("CondMod14", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod32")
            AddField("CondMod15", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod33")
            AddField("CondMod16", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod34")
            AddField("CondMod17", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod35")
            AddField("CondMod18", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Mod36")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()
            ' Index 2 matches the PluNo and PriceLevel pair that the cache key and the FindCache
            ' query are built from.
            AddIndex(1, {"PluNo"}, False)
            AddIndex(2, {"PluNo", "PriceLevel"}, False)

        End If


    End Sub

    ' Properties
    Private Const MAX_MODIFIER As Short = 18

    ''' <summary>
    ''' Reads the current row. It returns False at the first non-zero Mod or CondMod column and
    ''' returns True only when all 36 are zero. For example, with i = 3 it checks Mod03 and then
    ''' CondMod03.
    ''' </summary>
    Public ReadOnly Property AllPricesZero() As Boolean
        Get

            For i As Integer = 1 To MAX_MODIFIER
                If Me.DoubleValue("Mod" & i.ToString.PadLeft(2, "0"c)) <> 0 Then Return False
                If Me.DoubleValue("CondMod" & i.ToString.PadLeft(2, "0"c)) <> 0 Then Return False
            Next

            Return True


        End Get
    End Property

    ' Methods
    Public Overrides Sub Cache()
        ' Rebuilds the shared cache from scratch, emptying an existing dictionary in place. Under
        ' OnDemandCache the dictionary is left empty and FindCache fills it one row at a time.
        Dim arrAllPriceToDelete As ArrayList

        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of String, cPluPricesRec)
        Else
            m_Cache.Clear()
        End If


        If OnDemandCache = False Then
            arrAllPriceToDelete = New ArrayList()

            If Me.Open("Select * from PluPrices", True) = True Then
                Do While Not EOF()

                    ' A row whose PLU number or price level is zero or below is not cached. Its ID
                    ' is queued for deletion instead.
                    If Me.LongValue("PluNo") > 0 And Me.IntValue("PriceLevel") > 0 Then
                        Me.UpdateCache()
                    Else
                        arrAllPriceToDelete.Add(Me.LongValue("ID"))
                    End If

                    MoveNext()
                Loop
            End If

            Me.Close()

            ' The queued deletes run only after Close, so the table is not changed while the
            ' recordset is still being walked.
            If arrAllPriceToDelete.Count > 0 Then
                For Each lId As Long In arrAllPriceToDelete
                    Me.Execute("DELETE FROM " & Me.TableName & " WHERE ID=" & lId, True)
                Next

            End If

            arrAllPriceToDelete.Clear()
            arrAllPriceToDelete = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Deletes every row whose 36 price columns are all zero. The WHERE clause joins one "(Column =
    ''' 0)" test per column with AND. The first loop appends AND after every Mod test, which links
    ''' Mod18 to CondMod01, and the second loop omits it after CondMod18. The result reads "...
    ''' (Mod18 = 0) AND (CondMod01 = 0) AND ... (CondMod18 = 0)".
    ''' </summary>
    Public Overrides Sub CleanUpRecords(szAppPath As String)

        Dim szSql As String = "Select * From " & TableName & " WHERE "
        Dim i As Integer
        Dim arrToDelete As New ArrayList

        For i = 1 To MAX_MODIFIER
            szSql &= "(Mod" & i.ToString.PadLeft(2, "0"c) & " = 0)"
            szSql &= " AND "
        Next

        For i = 1 To MAX_MODIFIER
            szSql &= "(CondMod" & i.ToString.PadLeft(2, "0"c) & " = 0)"

            If i <> MAX_MODIFIER Then
                szSql &= " AND "
            End If

        Next

        ' IDs are collected first and deleted only after Close, the same collect-then-delete order
        ' that Cache uses.
        If Open(szSql, True) Then
            Do While Not EOF()

                arrToDelete.Add(Me.LongValue("ID"))

                MoveNext()
            Loop
        End If

        Me.Close()

        For Each lId As Long In arrToDelete
            Execute("DELETE FROM " & TableName & " WHERE ID=" & lId, True)
        Next


        arrToDelete.Clear()
        arrToDelete = Nothing
    End Sub

    ''' <summary>
    ''' Sets the dictionary to Nothing rather than only emptying it. The next FindCache then sees no
    ''' cache and, without OnDemandCache, reloads the whole table.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Removes one entry by its "PluNo,PriceLevel" key. An empty key, a missing cache or an absent
    ''' key does nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey Is Nothing OrElse szKey.Length = 0 Then Exit Sub
        If m_Cache Is Nothing Then Exit Sub
        If m_Cache.ContainsKey(szKey) Then m_Cache.Remove(szKey)
    End Sub

    ''' <summary>
    ''' For example, PluNo 1234 at PriceLevel 2 gives "1234,2". This text must match the keys built
    ''' in UpdateCache, GetCacheRec and FindCache.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("PluNo").ToString & "," & IntValue("PriceLevel").ToString
        End Get
    End Property

    ''' <summary>
    ''' Inserts or refreshes the cache entry for the current row, and creates the dictionary if
    ''' ClearCache dropped it. An existing cPluPricesRec is reloaded in place rather than replaced,
    ''' so callers already holding that object see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objCache As cPluPricesRec
        Dim o As New Text.StringBuilder
        o.Append(LongValue("PluNo"))
        o.Append(",")
        o.Append(IntValue("PriceLevel"))

        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of String, cPluPricesRec)
        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(o.ToString) Then
                objCache = m_Cache.Item(o.ToString)
            Else
                objCache = New cPluPricesRec
                m_Cache.Add(o.ToString, objCache)
            End If
            objCache.InitFromDatabase(Me)
        End If

    End Sub

    ''' <summary>
    ''' Returns the cached record for the key if present. Otherwise it builds a record from the
    ''' current row of the open recordset and caches it, which relies on the caller having
    ''' positioned the recordset on the matching row. It returns Nothing when the key is absent and
    ''' the recordset is at EOF.
    ''' </summary>
    Private Function GetCacheRec(ByVal lPluNo As Long, ByVal iPriceLevel As Integer) As cPluPricesRec
        GetCacheRec = Nothing

        Dim o As New Text.StringBuilder
        o.Append(lPluNo)
        o.Append(",")
        o.Append(iPriceLevel)

        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of String, cPluPricesRec)
        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(o.ToString) Then
                Return m_Cache.Item(o.ToString)
            ElseIf Not (Me.EOF) Then
                GetCacheRec = New cPluPricesRec
                GetCacheRec.InitFromDatabase(Me)
                m_Cache.Add(o.ToString, GetCacheRec)
            End If
        End If

    End Function

    ''' <summary>
    ''' Looks up one PLU and price level. When no cache exists yet, it first builds one: a full load
    ''' through Cache, or an empty dictionary under OnDemandCache.
    ''' </summary>
    Public Function FindCache(ByVal lPluNo As Long, ByVal iPriceLevel As Integer, ByVal bCreateNew As Boolean) As cPluPricesRec
        Dim objRet As cPluPricesRec
        Dim objRec As cPluPricesRec

        ' Only negative levels are replaced, so FindCache(1234, -1, ...) looks up "1234,1", while
        ' a level of 0 stays 0.
        If iPriceLevel < 0 Then
            iPriceLevel = 1
        End If

        Dim szKey As String = CStr(lPluNo) & "," & CStr(iPriceLevel)

        If m_Cache Is Nothing Then
            If (Me.OnDemandCache = False) Then
                Cache()
            Else
                m_Cache = New Dictionary(Of String, cPluPricesRec)
            End If
        End If

        ' ok, check the cache!
        If m_Cache.ContainsKey(szKey) = True Then
            objRet = m_Cache.Item(szKey)
        Else

            ' Not in the cache - If the cache is for on demand, lets go see if is in the database but not loaded
            If OnDemandCache = True Then
                ' Only in on-demand mode is a miss checked against the database. A full-load cache
                ' is not queried again on a miss. A row found here is added to the cache by
                ' GetCacheRec before it is returned.
                If Open("Select * From " & TableName & " Where PluNo=" & lPluNo & " AND PriceLevel=" & iPriceLevel, True) Then
                    objRec = GetCacheRec(lPluNo, iPriceLevel)
                End If
                Close()
                If (objRec Is Nothing = False) Then
                    Return objRec
                End If
            End If

            ' Something is requesting a record we don't have. If wanted, create it! (So it can be created later in the pipeline)
            If bCreateNew = True Then
                ' The placeholder carries only the PLU number and price level and is stored in the
                ' cache, so later calls with the same key return this same object. Nothing is
                ' written to the table here.
                objRec = New cPluPricesRec
                objRec.m_lPluNo = lPluNo
                objRec.m_iPriceLevel = iPriceLevel
                m_Cache.Add(szKey, objRec)
                objRet = objRec
            Else
                objRet = Nothing
            End If
        End If
        Return objRet
    End Function


End Class
