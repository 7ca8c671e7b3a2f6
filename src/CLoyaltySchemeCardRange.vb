''' <summary>
''' Maps loyalty card-number ranges (CardFrom to CardTo) to a scheme number in the
''' LoyaltySchemeCardRange table, built on the shared cRecordset base. The constructor registers the
''' table's program, field and index definitions once in shared collections, and the overriding
''' properties hand these back to the base class. Imported data arrives in two steps:
''' RenvaDexGetDataPreFetch empties the table, then DecodeRenvaDexLine writes one row per line.
''' GetSchemeFromCard resolves a card number to its range record and skips ranges whose scheme no
''' longer exists, while CleanUpRecords deletes ranges whose scheme is gone. No in-memory cache is
''' kept for this table, so the cache hooks are empty.
''' </summary>
Public Class cLoyaltySchemeCardRange
    Inherits cRecordset
#Region "Db Definition"
    ''' <summary>
    ''' Shared by all instances: the first constructor call fills these, and FieldInfo, ProgramInfo
    ''' and IndexInfo return them.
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
    ''' Clears the entire table before a load, so the decoded lines replace the existing ranges
    ''' instead of adding to them. The result reports whether the delete succeeded.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If Execute("Delete From " & Me.TableName, True) = True Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes one delimited line into a row. Fields are split on Chr(3) and matched to arrFields by
    ''' position, so a line whose field count differs from arrFields is ignored entirely. Empty or
    ''' Nothing lines are skipped.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        If szLine IsNot Nothing Then
            If szLine.Length > 0 Then
                Dim arrItems As String() = szLine.Split(Chr(3))
                Dim szValue As String = String.Empty
                If arrItems.Length = arrFields.Count Then
                    ' Selecting ID = -1 yields at most one row in the normal case. If no row comes
                    ' back a new row is added, otherwise that row is edited; a result with more
                    ' than one row means nothing is written.
                    If Me.Open("Select * From " & Me.TableName & " WHERE ID = -1", False) = True AndAlso Me.RecordCount <= 1 Then
                        If Me.EOF = True Then
                            Me.AddNew()
                        Else
                            Me.Edit()
                        End If
                        Dim cnt As Integer
                        For cnt = 0 To arrFields.Count - 1
                            Dim objField As cFieldInfo = CType(arrFields(cnt), cFieldInfo)
                            If objField Is Nothing = False Then
                                szValue = arrItems(cnt)
                                Select Case objField.Type
                                    Case cFieldInfo.enumdbFieldType.DateTime
                                        'In format dd/MM/yyyy HH:nn:ss
                                        Dim arrDatTim As String() = szValue.Split(Chr(Asc(" ")))
                                        ' A value without exactly one space between date and time
                                        ' leaves the field untouched. Any date or time part that
                                        ' is missing or fails CInt stays 0, because the empty
                                        ' Catch blocks swallow the error, and that 0 is passed on
                                        ' to MakeDate.
                                        If arrDatTim.Length = 2 Then
                                            Dim arrDate As String() = arrDatTim(0).Split(Chr(Asc("/")))
                                            Dim arrTime As String() = arrDatTim(1).Split(Chr(Asc(":")))
                                            Dim iTimeHour As Integer
                                            Dim iTimeMinutes As Integer
                                            Dim iTimeSeconds As Integer
                                            Dim iDay As Integer
                                            Dim iMonth As Integer
                                            Dim iYear As Integer
                                            If arrDate.Length = 3 Then
                                                Try
                                                    iDay = CInt(arrDate(0))
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iMonth = CInt(arrDate(1))
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iYear = CInt(arrDate(2))
                                                Catch ex As Exception
                                                End Try
                                            End If
                                            If arrTime.Length = 3 Then
                                                Try
                                                    iTimeHour = CInt(arrTime(0))
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iTimeMinutes = CInt(arrTime(1))
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iTimeSeconds = CInt(arrTime(2))
                                                Catch ex As Exception
                                                End Try
                                            End If
                                            Dim dtValue As Date = cUtilities.MakeDate(iDay, iMonth, iYear, iTimeHour, iTimeMinutes, iTimeSeconds)
                                            Me.Fields(objField.FieldName) = dtValue
                                        End If
                                    Case cFieldInfo.enumdbFieldType.BitField
                                        ' Only the exact text "1" sets the bit; "0", "true",
                                        ' blanks and anything else store False.
                                        If arrItems(cnt) = "1" Then
                                            Me.Fields(objField.FieldName) = True
                                        Else
                                            Me.Fields(objField.FieldName) = False
                                        End If
                                    Case Else
                                        ' Every other field type is assigned the raw text, which
                                        ' leaves any conversion to the recordset.
                                        Me.Fields(objField.FieldName) = szValue
                                End Select
                            End If
                        Next
                        ' Update commits the new or edited row. It runs only when Open succeeded
                        ' with at most one row.
                        Me.Update()
                    End If
                    ' Close runs whenever the field counts matched, even if Open failed.
                    Me.Close()
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Only the first instance builds the table definitions, guarded by the Nothing checks; later
    ''' instances reuse the shared collections.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        MyBase.TableName = "LoyaltySchemeCardRange"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            Me.AddProg(cProgramItems.enumProgramOptions.eLoyaltySchemes, "LoyaltySchemeCardRange", "", 0, True, True, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("SchemeNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "SchemeNo")
            Me.AddField("CardFrom", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "CardFrom")
            Me.AddField("CardTo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "CardTo")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 covers SchemeNo, the column InitListView filters on.
            Dim arrIndexFields() As String = New String() {"SchemeNo"}
            Me.AddIndex(1, arrIndexFields, False)
        End If
    End Sub

    ''' <summary>
    ''' Clears objView, then fills it with one row per range for the scheme, with CardFrom in column
    ''' 1 and CardTo in column 2. It returns True even when the query fails, and in that case the
    ''' view is left empty.
    ''' </summary>
    Public Function InitListView(ByVal lSchemeNo As Long, ByVal objView As CustomControl.ListBoxEx) As Boolean
        objView.Items.Clear()
        objView.AddCol(1, 1, 200, System.Drawing.StringAlignment.Near)
        objView.AddCol(2, 1, 200, System.Drawing.StringAlignment.Near)
        If Me.Open("Select * From LoyaltySchemeCardRange Where SchemeNo = " & lSchemeNo, True) = True Then
            Do Until Me.EOF
                Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem()
                objItem(1, 1) = Me.Fields("CardFrom")
                objItem(2, 1) = Me.Fields("CardTo")
                objView.Items.Add(objItem)

                Me.MoveNext()
            Loop

        End If
        Me.Close()

        Return True
    End Function

    ''' <summary>
    ''' No cache is kept for card ranges, so cache maintenance has nothing to do. CacheKey likewise
    ''' returns an empty string.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub

    Public Overrides Sub DeleteCacheRec()

    End Sub

    ''' <summary>
    ''' Returns the first range, in the order the query returns rows, that InRange accepts for the
    ''' card and whose scheme FindScheme still locates. It returns Nothing if no range qualifies or
    ''' the card number is not a positive whole number. For example, "00123" parses to 123 and is
    ''' searched, while "ABC" or "0" skips the search.
    ''' </summary>
    Public Function GetSchemeFromCard(ByVal szCardNo As String) As cLoyaltySchemeCardRangeRec
        Dim lCardNo As Long = 0
        ' One record object is reused for every row, so it holds the values of the last row read.
        ' It is only returned when bFound is set.
        Dim objFound As New cLoyaltySchemeCardRangeRec
        Dim bFound As Boolean = False

        Dim objScheme As New cLoyaltyScheme

        Try
            lCardNo = CLng(szCardNo)
        Catch ex As Exception
            lCardNo = 0
        End Try

        If lCardNo > 0 Then
            If Me.Open("Select * From " & TableName, True) = True Then
                Do Until Me.EOF
                    objFound.InitFromDatabase(Me)

                    If objFound.InRange(lCardNo) = True Then
                        'Does this scheme still exist
                        Dim bSchemeExists As Boolean = objScheme.FindScheme(objFound.m_lSchemeNo)
                        ' The scheme recordset is closed straight after each lookup so the next
                        ' match can reuse it.
                        objScheme.Close()
                        If bSchemeExists Then
                            bFound = True
                            ' Exit Do stops at the first valid match, so overlapping ranges
                            ' resolve to whichever matching row is read first.
                            Exit Do
                        End If
                        'if this scheme no longer exists - continue looking
                    End If

                    Me.MoveNext()

                Loop
            End If

            Me.Close()

        End If

        If bFound = True Then
            Return objFound
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Removes range rows whose SchemeNo no longer appears in LoyaltyScheme. Scheme numbers are
    ''' first gathered into a Hashtable used as a set, and the ContainsKey check skips duplicates.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim objScheme As New cLoyaltyScheme
        Dim arrSchemesOnFile As New Hashtable
        If objScheme.Open("Select * From LoyaltyScheme", True) = True Then
            Do Until objScheme.EOF
                If arrSchemesOnFile.ContainsKey(objScheme.LongValue("SchemeNo")) = False Then
                    arrSchemesOnFile.Add(objScheme.LongValue("SchemeNo"), objScheme.LongValue("SchemeNo"))
                End If
                objScheme.MoveNext()
            Loop
        End If
        objScheme.Close()

        'Ok so we have a table and possible schemes associated with each record, if the record does not 
        'exist then remove the record from this range table 
        Dim arrDeleteRecords As New System.Collections.ArrayList
        ' IDs are only collected during this scan. The deletes run after Close, so no row is
        ' removed from the table while the recordset is still reading it.
        If Me.Open("Select * From " & Me.TableName, True) = True Then
            Do Until Me.EOF = True
                If arrSchemesOnFile.ContainsKey(Me.LongValue("SchemeNo")) = False Then
                    arrDeleteRecords.Add(Me.LongValue("ID"))
                End If
                Me.MoveNext()
            Loop
        End If
        Me.Close()

        ' Each orphan row is deleted by its ID in a separate statement; a failed delete is neither
        ' retried nor reported.
        For Each lID As Long In arrDeleteRecords
            Me.Execute("Delete From " & Me.TableName & " WHERE ID = " & lID, True)
        Next
        arrDeleteRecords.Clear()
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return String.Empty
        End Get
    End Property

End Class
