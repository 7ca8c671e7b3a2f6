''' <summary>
''' Maps card-scheme names reported for an EFT payment to a configured media number.
''' cEFTCardMappingsRec holds one EFTCardMappings row and decides whether a card-type string matches
''' it. cEFTCardMappings defines the table and loads every row into a shared Hashtable keyed by
''' MappingNo as a Long. CheckSwapMedia scans a copy of that cache with Match to pick the media to
''' swap to. Cache, FindCache and GetCache load the table on first use, and rows are created or
''' refreshed through UpdateCache, which is also what Cache calls per row.
''' </summary>
Public Class cEFTCardMappingsRec
    ''' <summary>
    ''' Holds the row's MappingNo, which is also the row's key in the shared cache.
    ''' </summary>
    Dim m_iOffset As Integer
    Dim m_szMediaString As String
    Dim m_iMediaNo As Integer
    ''' <summary>
    ''' Raw Flags1 value; only the partial-match bit is decoded from it in InitFromDatabase.
    ''' </summary>
    Dim m_lFlags1 As Long
    Dim m_bPartialMatch As Boolean

    Public ReadOnly Property MediaNo As Integer
        Get
            ' A zero or negative media number is stored back as 0, so callers can treat 0 as "no
            ' media configured".
            If m_iMediaNo < 1 Then m_iMediaNo = 0
            Return m_iMediaNo
        End Get
    End Property

    ''' <summary>
    ''' Tries four comparisons, all case-insensitive: exact, then containment if PartialMatch is
    ''' set, then the same two with every space removed from the card type. For example, MediaString
    ''' "MasterCard" fails against "Master Card" but matches once the space is stripped, and with
    ''' PartialMatch set "visa" matches "VISA DEBIT" because IndexOf returns 0.
    ''' </summary>
    Public Function Match(szCardType As String) As Boolean
        ' A null or empty card type, or an empty MediaString, never matches.
        If szCardType IsNot Nothing AndAlso szCardType.Length > 0 AndAlso MediaString.Length > 0 Then
            If MediaString.ToLower = szCardType.ToLower Then Return True
            If PartialMatch AndAlso szCardType.ToLower.IndexOf(MediaString.ToLower) > -1 Then Return True

            ' Only the card type has its spaces removed; spaces inside MediaString are kept, so a
            ' MediaString containing a space cannot match the stripped form.
            Dim szTmp As String = String.Empty
            For Each ch As Char In szCardType
                If ch <> " " Then szTmp &= ch
            Next

            If MediaString.ToLower = szTmp.ToLower Then Return True

            If PartialMatch AndAlso szTmp.ToLower.IndexOf(MediaString.ToLower) > -1 Then Return True

        End If

        Return False
    End Function
    Public ReadOnly Property Offset As Integer
        Get
            ' A negative or zero MappingNo is normalised to 0 in the same way as MediaNo.
            If m_iOffset < 1 Then m_iOffset = 0
            Return m_iOffset
        End Get
    End Property

    Public ReadOnly Property MediaString As String
        Get
            ' Returns an empty string for null, so Match and the report code can call ToLower and
            ' Length without a null check.
            If m_szMediaString Is Nothing Then Return String.Empty
            Return m_szMediaString
        End Get
    End Property

    Public ReadOnly Property PartialMatch() As Boolean
        Get
            Return m_bPartialMatch
        End Get
    End Property

    ''' <summary>
    ''' Reads the current row of an open recordset, so the caller must have positioned it on a valid
    ''' record first.
    ''' </summary>
    Public Sub InitFromDatabase(dbRec As cRecordset)
        m_iOffset = CInt(dbRec.LongValue("MappingNo"))
        m_szMediaString = dbRec.StringValue("MediaString")
        m_iMediaNo = CInt(dbRec.LongValue("MediaNo"))
        m_lFlags1 = dbRec.LongValue("Flags1")
        ' Sets m_bPartialMatch from Flags1; this is the flag that InitFlags labels "Partial
        ' Match".
        cRecordset.ConvertDecimalToFlag(m_lFlags1, m_bPartialMatch)
    End Sub

End Class

    Public Class cEFTCardMappings
        Inherits cRecordset
        Rem =============================================
        Private Shared m_FieldInfo As cCollection
        ''' <summary>
        ''' These collections are Shared, so field, program and index definitions are built once by
        ''' the first constructor call and reused by every instance.
        ''' </summary>
        Private Shared m_CollProgramInfo As cCollection
        Private Shared m_CollIndexes As cCollection
        Rem ==============================================
        Overrides ReadOnly Property IndexInfo() As cCollection
            Get
                Return m_CollIndexes
            End Get
        End Property
        Overrides ReadOnly Property ProgramInfo() As cCollection
            Get
                Return m_CollProgramInfo
            End Get
        End Property

        Overrides ReadOnly Property FieldInfo() As cCollection
            Get
                Return m_FieldInfo
            End Get
        End Property

        ''' <summary>
        ''' Shared cache of cEFTCardMappingsRec keyed by MappingNo as a boxed Long; a boxed Integer
        ''' key would not be found, so every lookup converts to Long first.
        ''' </summary>
        Private Shared m_Cache As Hashtable = Nothing

        Public Sub New()
            Me.TableName = "EFTCardMappings"
            ' Each block runs only while its shared collection is still Nothing, so later
            ' instances just set TableName.
            If m_CollProgramInfo Is Nothing Then
                m_CollProgramInfo = New cCollection()
                Me.AddProg(cProgramItems.enumProgramOptions.eEFTCardMappings, "EFT Card Mappings", "frmEFTCardMappings", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
            End If
            If m_FieldInfo Is Nothing Then
                m_FieldInfo = New cCollection()

                Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
                Me.AddField("MappingNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "MappingNo")
                Me.AddField("MediaString", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, "MediaString")
                Me.AddField("MediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MediaNo")
                Me.AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags1")

            End If

            If m_CollIndexes Is Nothing Then
                m_CollIndexes = New cCollection()
                Dim szKeyFields() As String = {"MappingNo"}
                ' Index 1 on MappingNo is the order that PrintProgram reads through
                ' GetIndexFields(1).
                Me.AddIndex(1, szKeyFields, False)
            End If
        End Sub

        ''' <summary>
        ''' Returns a result whose m_lSwapMedia stays 0 unless a cached mapping matches the scheme
        ''' and its media number exists in the media cache. Each early exit is logged and returns
        ''' the result before the scheme is copied into it, or with only the scheme set.
        ''' </summary>
        Public Function CheckSwapMedia(szAppPath As String, szCardScheme As String, eLogID As cLog.eLogType) As CheckSwapMediaResult
            Dim Result As New CheckSwapMediaResult
            If szCardScheme Is Nothing Then
                cLog.Log(szAppPath, eLogID, "Check Swap Media CardType is NULL")
                Return Result
            End If
            If szCardScheme.Length < 1 Then
                cLog.Log(szAppPath, eLogID, "Check Swap Media No CardType")
                Return Result
            End If
            ' The card scheme is stored in m_szGuestName before the cache is checked, so every
            ' return after this point carries it.
            Result.m_szGuestName = szCardScheme
            ' GetCache returns a shallow clone, so enumerating it is not disturbed if the shared
            ' cache is rebuilt meanwhile, although the record objects themselves are shared.
            Dim myCache As Hashtable = GetCache()
            cLog.Log(szAppPath, eLogID, "Check Payment Type For Swap Media: " & szCardScheme)
            If myCache Is Nothing Then
                cLog.Log(szAppPath, eLogID, "No Swap Media Cache")
                Return Result
            End If

            If myCache.Count < 1 Then
                cLog.Log(szAppPath, eLogID, "No Swap Medias Configured")
                Return Result
            End If

            Dim objRec As cEFTCardMappingsRec
            Dim iMatchesFound As Integer = 0

            Dim objItem As DictionaryEntry
            Dim objMedia As New EposDatabase.cMedia


            Try

                ' Hashtable enumeration does not follow MappingNo order, so when several mappings
                ' match, which one supplies the final m_lSwapMedia is not fixed by MappingNo.
                For Each objItem In myCache
                    objRec = CType(objItem.Value, EposDatabase.cEFTCardMappingsRec)
                    If objRec IsNot Nothing Then
                        If objRec.MediaNo > 0 AndAlso objRec.Match(szCardScheme) Then
                            If objRec.MediaNo > 0 Then
                                cLog.Log(szAppPath, eLogID, "Swap Media Match For " & objRec.MediaString & " - Offset: " & objRec.Offset & " Media: " & objRec.MediaNo)

                                ' A mapping counts only if its media number is present in the
                                ' media cache; otherwise it is logged and skipped.
                                If objMedia.FindCache(objRec.MediaNo) Is Nothing Then
                                    cLog.Log(szAppPath, eLogID, "Swap Media " & objRec.MediaNo & "Not Found")
                                Else
                                    cLog.Log(szAppPath, eLogID, "Swap Media Got " & objRec.MediaNo & " Offset: " & objRec.Offset & " MediaString: " & objRec.MediaString)
                                    ' Each valid match overwrites the previous one, so only the
                                    ' last one enumerated is returned while iMatchesFound counts
                                    ' them all.
                                    Result.m_lSwapMedia = objRec.MediaNo
                                    iMatchesFound += 1
                                End If
                            Else
                                cLog.Log(szAppPath, eLogID, "Swap Media - No MediaNo Configured for " & objRec.MediaString & " Offset: " & objRec.Offset)
                            End If
                        End If

                    End If

                Next
            Catch ex As Exception
                ' An exception ends the scan but keeps whatever match was recorded before it, and
                ' the count below still reflects it.
                cLog.Log(szAppPath, eLogID, "SwapMedia EX: " & ex.Message)
            End Try

            If iMatchesFound = 0 Then
                cLog.Log(szAppPath, eLogID, "No Swap Media Match For " & szCardScheme)
            Else
                cLog.Log(szAppPath, eLogID, "SwapMedia Found " & iMatchesFound & " For " & szCardScheme)
            End If


            Return Result

        End Function

        ''' <summary>
        ''' The fields are public and start as an empty string and 0, the values callers see when
        ''' nothing matched.
        ''' </summary>
        Public Class CheckSwapMediaResult
            Public m_szGuestName As String = String.Empty
            Public m_lSwapMedia As Long = 0
        End Class

        ''' <summary>
        ''' Writes a bold title from the program description, a three-column header, then one line
        ''' per table row in index-1 order. It returns True in both exit paths, including when no
        ''' view is supplied.
        ''' </summary>
        Public Overrides Function PrintProgram(objReportView As CustomControl.ReportView, objProg As cRecordset.cProgInfo, objThisEcr As cECRRec) As Boolean
            If objReportView Is Nothing Then Return True
            Dim objRec As New cEFTCardMappingsRec
            Dim bCentreText(2) As Boolean
            Dim szCols(0) As String

            bCentreText(0) = True
            bCentreText(1) = True
            bCentreText(2) = True

            objReportView.ClearCols()
            ' Column layouts are rebuilt before each section: one column for the title, then three
            ' with the media number right-aligned.
            objReportView.ColInfo(1) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)
            szCols(0) = objProg.Description & " Program"

            objReportView.AddLine(szCols, String.Empty, 12, FontStyle.Bold, Drawing.Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eColsCelss)
            objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Drawing.Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes._emptylinecells)

            objReportView.ClearCols()
            objReportView.ColInfo(1) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)
            objReportView.ColInfo(2) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)
            objReportView.ColInfo(3) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName)

            ReDim szCols(2)
            szCols(0) = "No."
            szCols(1) = "MediaString"
            szCols(2) = "Media"
            objReportView.AddLine(szCols, String.Empty, -1, FontStyle.Bold, Drawing.Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes._emptylinecells)
            objReportView.AddUnderLine(bCentreText, String.Empty, CustomControl.ReportView.enumColTypes.eDefault, FontStyle.Bold, True)

            Dim szOrderFields() As String


            ' Orders by the first field of index 1, which is MappingNo as defined in the
            ' constructor.
            szOrderFields = GetIndexFields(1)

            If Me.Open("Select * From " & TableName & " Order By " & szOrderFields(0), True) Then
                While Me.EOF = False
                    ' The single objRec is reloaded for every row and its Offset and MediaString
                    ' getters apply the same normalisation used in matching.
                    objRec.InitFromDatabase(Me)
                    ReDim szCols(2)
                    szCols(0) = objRec.Offset
                    szCols(1) = objRec.MediaString
                    szCols(2) = objRec.MediaNo


                    objReportView.AddLine(szCols, String.Empty, -1, FontStyle.Regular, Drawing.Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes._emptylinecells)

                    MoveNext()
                End While
                objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Drawing.Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes._emptylinecells)

                objReportView.autoCalcWidths()
            End If
            Me.Close()
            Return True
        End Function

        ''' <summary>
        ''' Rebuilds the shared cache from the table in MappingNo order, delegating each row to
        ''' UpdateCache.
        ''' </summary>
        Public Overrides Sub Cache()
            If m_Cache Is Nothing Then
                m_Cache = New Hashtable
            Else
                ' Clearing the existing table keeps the same shared object; clones already handed
                ' out by GetCache are not affected.
                m_Cache.Clear()
            End If
            If Me.Open("Select * from " & Me.TableName & " order by MappingNo", True) Then
                While Me.EOF = False
                    Me.UpdateCache()
                    Me.MoveNext()
                End While
            End If
            Me.Close()
        End Sub

        ''' <summary>
        ''' Loads the cache on first use, then returns a shallow clone so callers can enumerate it
        ''' without holding the shared instance.
        ''' </summary>
        Public Function GetCache() As Hashtable
            If m_Cache Is Nothing Then Me.Cache()
            If m_Cache IsNot Nothing Then
                Return CType(m_Cache.Clone, Hashtable)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Looks up one mapping by MappingNo, loading the cache first if needed; returns Nothing
        ''' when the number is absent.
        ''' </summary>
        Public Function FindCache(lOffset As Long) As cEFTCardMappingsRec
            If m_Cache Is Nothing Then Cache()

            ' The parameter is already Long, matching the key type used by UpdateCache.
            If m_Cache.ContainsKey(lOffset) Then
                Return CType(m_Cache(lOffset), cEFTCardMappingsRec)

            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Only flags group 1 has a description; any other number leaves the control with its
        ''' descriptions cleared.
        ''' </summary>
        Public Sub InitFlags(iFlagsNo As Integer, objFlagControl As CustomControl.FlagsControl)
            objFlagControl.ClearFlagDescriptions()
            Select Case iFlagsNo
                Case 1
                    objFlagControl.FlagText(1) = "Partial Match"
            End Select
        End Sub

        Public Overrides Sub RemoveCacheRec(szKey As String)
            If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
                If m_Cache IsNot Nothing Then
                    ' The string key is converted to Long because the cache keys are boxed Longs;
                    ' a non-numeric key makes CLng throw.
                    Dim lKey As Long = CLng(szKey)
                    If m_Cache.Contains(lKey) Then m_Cache.Remove(lKey)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Supplies MappingNo as text, which RemoveCacheRec converts back to the Long key.
        ''' </summary>
        Public Overrides ReadOnly Property CacheKey() As String
            Get
                Return StringValue("MappingNo")
            End Get
        End Property

        ''' <summary>
        ''' Updates the existing cache entry in place when the MappingNo is already cached, so
        ''' references held elsewhere see the new values; otherwise adds a new record.
        ''' </summary>
        Public Overrides Sub UpdateCache()
            Dim lKey As Long = Me.LongValue("MappingNo")
            Dim objCacheRec As cEFTCardMappingsRec
            If m_Cache Is Nothing Then m_Cache = New Hashtable
            If m_Cache IsNot Nothing Then
                If m_Cache.ContainsKey(lKey) Then
                    objCacheRec = CType(m_Cache(lKey), cEFTCardMappingsRec)
                Else
                    objCacheRec = New EposDatabase.cEFTCardMappingsRec
                    m_Cache.Add(lKey, objCacheRec)
                End If
                objCacheRec.InitFromDatabase(Me)
            End If
        End Sub

        ''' <summary>
        ''' Fills a two-column combo with MappingNo and MediaString. An optional first item with
        ''' value 0 represents "none".
        ''' </summary>
        Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, Optional szNoneText As String = "")
            Dim objItem As CustomControl.ComboBoxExItem

            Dim szSQL As String

            objCombo.Items.Clear()
            ' Column widths are sized from sample text: six digits for the number and forty
            ' characters for the string.
            objCombo.AddColFromChars(1, "999999")
            objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")

            If szNoneText <> "" Then
                objItem = New CustomControl.ComboBoxExItem
                objItem(1) = 0
                objItem(2) = szNoneText
                objItem.ItemData = 0
                objCombo.Items.Add(objItem)
            End If

            szSQL = "SELECT MappingNo,MediaString" & " FROM " & TableName & " ORDER BY MappingNo"
            If Open(szSQL, True) Then
                While EOF = False
                    objItem = New CustomControl.ComboBoxExItem
                    objItem(1) = LongValue("MappingNo")
                    objItem(2) = StringValue("MediaString")
                    objItem.ItemData = LongValue("MappingNo")
                    objCombo.Items.Add(objItem)
                    MoveNext()
                End While
            End If
            Close()
        End Sub

        ''' <summary>
        ''' Lists MappingNo and MediaString for rows passing the filter built by MakeFilter,
        ''' skipping rows whose MappingNo is not positive.
        ''' </summary>
        Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As cProgramItems.enumProgramOptions, szFilterField As String, szFilter As String, szAppPath As String)
            objView.ClearItems()
            Dim szWhere As String
            Dim szFieldName As String
            Dim objItem As CustomControl.RoundedListview.RoundedListViewItem

            szWhere = MakeFilter(szFilterField, szFilter)
            szFieldName = "MappingNo"
            If Open("SELECT MappingNo,MediaString" & " FROM " & TableName & szWhere & " ORDER BY " & szFieldName, True) Then
                While EOF = False
                    If LongValue(szFieldName) > 0 Then
                        objItem = New CustomControl.RoundedListview.RoundedListViewItem
                        objItem(1, 1) = LongValue(szFieldName)
                        objItem(2, 1) = StringValue("MediaString")
                        objItem.ItemData = LongValue(szFieldName)
                        objView.AddItem(objItem)
                    End If
                    MoveNext()
                End While
                Close()
            End If
        End Sub

        ''' <summary>
        ''' BeginUpdate and EndUpdate suspend repainting while the whole list is refilled, one row
        ''' per mapping.
        ''' </summary>
        Public Sub InitListView(objView As System.Windows.Forms.ListView)
            Dim objItem As ListViewItem

            objView.BeginUpdate()
            objView.Items.Clear()

            OrderBy = "MappingNo"
            If Open("SELECT MappingNo,MediaString" & " FROM " & TableName & " ORDER BY MappingNo", True) Then
                While Me.EOF = False
                    objItem = New ListViewItem
                    objItem.Text = LongValue("MappingNo")
                    objItem.Tag = LongValue("MappingNo")
                    objItem.SubItems.Add(StringValue("MediaString"))
                    objView.Items.Add(objItem)
                    MoveNext()
                End While
                Close()
            End If

            objView.EndUpdate()

        End Sub

        ''' <summary>
        ''' Fills the ListBoxEx variant with positive MappingNo rows only and returns True whether
        ''' or not the query opened.
        ''' </summary>
        Public Function InitListView(objView As CustomControl.ListBoxEx) As Boolean
            Dim objItem As CustomControl.ListBoxEx.ListBoxExItem
            objView.Items.Clear()

            If Open("SELECT MappingNo,MediaString" & " FROM " & TableName & " ORDER BY MappingNo", False) Then
                While Me.EOF = False
                    If LongValue("MappingNo") > 0 Then
                        objItem = New CustomControl.ListBoxEx.ListBoxExItem
                        objItem(1, 1) = LongValue("MappingNo")
                        objItem(2, 1) = StringValue("MediaString")
                        objItem.ItemData = LongValue("MappingNo")
                        objView.Items.Add(objItem)
                    End If
                    MoveNext()
                End While
                Close()
            End If
            Return True
        End Function

    End Class
