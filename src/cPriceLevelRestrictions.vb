''' <summary>
''' Stores rows of the PriceLevelRestrictions table, each linking a restriction type and a type
''' offset to a price level, and keeps one shared hashtable of them keyed "type:offset:pricelevel".
''' Cache fills that hashtable from the whole table through UpdateCache, and IsRestricted answers
''' only from the hashtable, so a row counts as a restriction only once it is cached. LoadList and
''' LoadListReverse fill a toggle list view and tick the entries that have rows. SaveList and
''' SaveListReverse delete the matching rows, drop the matching cache keys and insert one row per
''' toggled item. Imports empty the table and cache in the pre-fetch, then pass each line to
''' DecodeRenvaDexLine.
''' </summary>
Public Class cPriceLevelRestrictions : Inherits cRecordset
    ' Holds a list of restrictions to do with price levels.
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared cache whose values are cPriceLevelRestrictionsRec objects. It stays Nothing until
    ''' Cache or UpdateCache creates it, so every reader checks for Nothing first.
    ''' </summary>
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
    ''' Runs before an import: every row is deleted and the cache emptied. If the delete fails,
    ''' False is returned and the cache is left as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        If Execute("Delete From " & TableName, True) = True Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Fields in the line are separated by Chr(3). A line whose item count differs from
    ''' arrFields.Count is skipped, and item i is written to field i.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        If Not szLine Is Nothing AndAlso szLine.Length > 0 Then
            Dim arrItems() As String = szLine.Split(Chr(3))
            Dim szOK As String = String.Empty
            If arrItems.Length = arrFields.Count Then
                ' ID -1 is queried to get an empty recordset that a new row can be added to.
                If Open("Select * From " & TableName & " WHERE ID = -1", False) Then
                    ' When more than one row comes back, nothing is written for this line.
                    If RecordCount > 1 Then
                        ' Universal amount of records.
                    Else
                        ' EOF means no row matched, so a new row is added; otherwise the matched
                        ' row is edited in place.
                        If EOF = True Then
                            AddNew()
                        Else
                            Edit()
                        End If
                        ' We can add
                        For iLoop As Integer = 0 To arrFields.Count - 1
                            Dim objField As cFieldInfo = arrFields(iLoop)
                            If Not objField Is Nothing Then
                                Dim szField As String = arrItems(iLoop)
                                Select Case objField.Type
                                    Case cFieldInfo.enumdbFieldType.DateTime
                                        ' Expected layout is "year/month/day hour:minute:second".
                                        ' Without exactly one space the field is left unset.
                                        Dim arrDateTime() As String = szField.Split(" ")
                                        If arrDateTime.Length = 2 Then
                                            Dim szDate As String = arrDateTime(0)
                                            Dim szTime As String = arrDateTime(1)

                                            Dim arrDated() As String = szDate.Split("/")
                                            Dim arrTimed() As String = szTime.Split(":")

                                            Dim iHour As Integer
                                            Dim iMinute As Integer
                                            Dim iSecond As Integer

                                            Dim iDay As Integer
                                            Dim iMonth As Integer
                                            Dim iYear As Integer

                                            ' Each part that fails CInt stays 0, and a date or
                                            ' time without exactly three parts leaves all three of
                                            ' its numbers at 0.
                                            If arrDated.Length = 3 Then
                                                Try
                                                    iYear = CInt(arrDated(0))
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iMonth = CInt(arrDated(1))
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    iDay = CInt(arrDated(2))
                                                Catch ex As Exception
                                                End Try
                                            End If
                                            If arrTimed.Length = 3 Then
                                                Try
                                                    iHour = CInt(arrTimed(0))
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    iMinute = CInt(arrTimed(1))
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iSecond = CInt(arrTimed(2))
                                                Catch ex As Exception
                                                End Try
                                            End If
                                            Dim dtNew As Date = cUtilities.MakeDate(iYear, iMonth, iDay, iHour, iMinute, iSecond)
                                            Fields(objField.FieldName) = dtNew
                                        End If
                                    Case cFieldInfo.enumdbFieldType.BitField
                                        ' Only the exact text "1" stores True; any other text,
                                        ' such as "true" or "Y", stores False.
                                        If arrItems(iLoop) = "1" Then
                                            Fields(objField.FieldName) = True
                                        Else
                                            Fields(objField.FieldName) = False
                                        End If
                                    Case Else
                                        ' All other field types are stored as the raw text.
                                        Fields(objField.FieldName) = szField
                                End Select
                            End If
                        Next
                        Update()
                    End If
                End If
                ' Close runs even when Open failed, as long as the item count matched.
                Close()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Empties the cache for all instances, not just this one; does nothing if the cache was never
    ''' built.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache Is Nothing = False Then
            m_Cache.Clear()
        End If
    End Sub
    ''' <summary>
    ''' TableName is set on every instance, while the shared collections are built only when still
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        TableName = "PriceLevelRestrictions"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            ' The filter string evaluates to "RestrictionType=1".
            AddProg(cProgramItems.enumProgramOptions.eAdjustMentGroups, "AdjustmentGroupsPriceLevelRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & 1, True, "RestrictionType=" & 1)
        End If


        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("RestrictionType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "RestrictionType")
            AddField("TypeOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "TypeOffset")
            AddField("PriceLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "PriceLevel")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 covers the same two columns that the Find overload filters on.
            Dim szIndexField() As String = {"RestrictionType", "TypeOffset"}
            AddIndex(1, szIndexField, False)
        End If
    End Sub
    ''' <summary>
    ''' A Nothing or empty key, or one not in the cache, is ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not m_Cache Is Nothing AndAlso m_Cache.Contains(szKey) = True Then
            m_Cache.Remove(szKey)
        End If
    End Sub
    ''' <summary>
    ''' Items hold every price level ordered by PriceLevelNo, with ItemData set to the price level
    ''' number so restriction rows can be matched to items.
    ''' </summary>
    Public Sub LoadList(ByVal eType As cPriceLevelRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long, ByVal objListView As CustomControl.RoundedListview)
        ' Load the list with all the entries for the restriction type we passed eg AdjustmeantGroups or Sections
        ' We then cycle throught the restriction type list and check if we have a restriction.
        objListView.ClearItems()
        objListView.AddCol(1, 1, 50, StringAlignment.Near, "No")
        objListView.AddCol(2, 1, 250, StringAlignment.Near, "Description")
        objListView.AddCol(3, 1, 100, StringAlignment.Near, "Prohibit")

        objListView.ItemPadding = 10
        objListView.MultiToggleMode = True
        objListView.SetToggleCol(3, "Prohibit", String.Empty)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        With New cPricelevels
            .OrderBy = "PriceLevelNo"
            .Find("", True)
            While .EOF = False
                objItem = New CustomControl.RoundedListview.RoundedListViewItem
                objItem(1, 1) = .LongValue("PriceLevelNo")
                objItem(2, 1) = .StringValue("Description")
                objItem.ItemData = .LongValue("PriceLevelNo")
                objListView.AddItem(objItem)
                .MoveNext()
            End While
            .Close()
        End With
        ' With lOffset of 0 or less, Find drops the offset filter, so a price level restricted
        ' under any offset of this type gets ticked.
        If Find(lOffset, eType) = True Then
            While EOF = False
                For Each objItem In objListView.GetItems
                    ' Every row is compared against every item, so the cost grows with rows times
                    ' items.
                    If objItem.ItemData = LongValue("PriceLevel") Then
                        objItem.ToggleState = True
                    End If
                Next
                MoveNext()
            End While
        End If
        Close()
    End Sub
    ''' <summary>
    ''' Lists the offsets for one price level and ticks those with a row. Only eAdjustmentGroups
    ''' adds items, so other types leave the list empty, although their rows are still read.
    ''' </summary>
    Public Sub LoadListReverse(ByVal eType As cPriceLevelRestrictionsRec.eNumRestrictionTypes, ByVal lPriceLevel As Long, ByVal objListView As CustomControl.RoundedListview)
        ' Load the list with all the entries for the restriction type we passed eg AdjustmeantGroups or Sections
        ' We then cycle throught the restriction type list and check if we have a restriction.
        objListView.ClearItems()
        objListView.AddCol(1, 1, 50, StringAlignment.Near, "No")
        objListView.AddCol(2, 1, 250, StringAlignment.Near, "Description")
        objListView.AddCol(3, 1, 100, StringAlignment.Near, "Prohibit")

        objListView.ItemPadding = 10
        objListView.MultiToggleMode = True
        objListView.SetToggleCol(3, "Prohibit", String.Empty)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Select Case eType
            Case cPriceLevelRestrictionsRec.eNumRestrictionTypes.eAdjustmentGroups
                With New cAdjustMentGroups
                    .OrderBy = "AdjustMentNo"
                    .Find("", True)
                    While .EOF = False
                        objItem = New CustomControl.RoundedListview.RoundedListViewItem
                        objItem(1, 1) = .LongValue("AdjustMentNo")
                        objItem(2, 1) = .StringValue("Description")
                        ' ItemData holds the adjustment number so it can be matched to TypeOffset
                        ' below.
                        objItem.ItemData = .LongValue("AdjustMentNo")
                        objListView.AddItem(objItem)
                        .MoveNext()
                    End While
                    .Close()
                End With
        End Select

        ' The rows are read with a direct query rather than the Find overload, filtering on
        ' PriceLevel instead of TypeOffset.
        If Open("Select * From PriceLevelRestrictions Where RestrictionType=" & eType & " And PriceLevel=" & lPriceLevel, False) = True Then
            While EOF = False
                For Each objItem In objListView.GetItems
                    If objItem.ItemData = LongValue("TypeOffset") Then
                        objItem.ToggleState = True
                    End If
                Next
                MoveNext()
            End While
        End If
        Close()
    End Sub
    ''' <summary>
    ''' The answer comes only from the shared cache, with no database read, and is False when the
    ''' cache was never built. For a type with value 1, offset 5 and price level 3, the key checked
    ''' is "1:5:3".
    ''' </summary>
    Public Shared Function IsRestricted(ByVal eType As cPriceLevelRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long, ByVal lPriceLevel As Long) As Boolean
        Dim szKey As String = eType & ":" & lOffset & ":" & lPriceLevel
        If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(szKey) Then
            Return True
        End If
        Return False
    End Function
    Public Function SaveList(ByVal eType As cPriceLevelRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long, ByVal objListView As CustomControl.RoundedListview) As Boolean
        ' Every row for this type and offset is removed first, whatever DeleteALL reports, so the
        ' toggled items become the whole set.
        DeleteALL("RestrictionType=" & eType & " AND TypeOffset=" & lOffset)
        ' Save the states.
        Dim bSave As Boolean = False

        ' To maintain the cache we will need to loop through any cached items and delete them.
        Dim de As DictionaryEntry
        Dim szKey As String
        Dim arrKeys As New ArrayList
        ' The trailing colon keeps offset 5 from matching offset 50: prefix "1:5:" matches "1:5:3"
        ' but not "1:50:3".
        Dim szKeyStart As String = eType & ":" & lOffset & ":"
        If Not m_Cache Is Nothing Then
            ' Keys are collected first and removed afterwards because a Hashtable cannot be
            ' changed while it is being enumerated.
            For Each de In m_Cache
                szKey = de.Key
                If Mid(szKey, 1, szKeyStart.Length) = szKeyStart Then
                    arrKeys.Add(szKey)
                End If
            Next
        End If
        For Each szKey In arrKeys
            m_Cache.Remove(szKey)
        Next


        ' This method adds no cache entries for the rows it inserts.
        If Open("Select * From " & TableName & " Where ID=-1", False) = True Then
            Dim li As CustomControl.RoundedListview.RoundedListViewItem
            For Each li In objListView.GetSelectedToggledItems
                AddNew()
                Fields("PriceLevel") = li.ItemData
                Fields("RestrictionType") = eType
                Fields("TypeOffset") = lOffset
                ' bSave reflects only the last Update, and stays False when no item is toggled.
                bSave = Update()
            Next
        End If
        Close()
        Return bSave
    End Function
    ''' <summary>
    ''' Cache entries are matched on the type and price level stored in each cached record, not on
    ''' the key text. They are removed only when DeleteALL reports success.
    ''' </summary>
    Public Function DeleteForPriceLevel(ByVal eType As cPriceLevelRestrictionsRec.eNumRestrictionTypes, ByVal lPriceLevel As Long) As Boolean
        Dim bDeleted As Boolean = False
        bDeleted = DeleteALL("RestrictionType=" & eType & " AND PriceLevel=" & lPriceLevel)

        If bDeleted = True Then
            ' To maintain the cache we will need to loop through any cached items and delete them.
            Dim de As DictionaryEntry
            Dim szKey As String
            Dim arrKeys As New ArrayList
            Dim objRec As cPriceLevelRestrictionsRec
            If Not m_Cache Is Nothing Then
                For Each de In m_Cache
                    szKey = de.Key
                    objRec = de.Value
                    If objRec.m_eRestrictionType = eType AndAlso objRec.m_lPriceLevel = lPriceLevel Then
                        arrKeys.Add(szKey)
                    End If
                Next
            End If
            For Each szKey In arrKeys
                m_Cache.Remove(szKey)
            Next
        End If
        Return bDeleted
    End Function

    ''' <summary>
    ''' When DeleteForPriceLevel returns False, nothing is inserted and False is returned.
    ''' Otherwise, as in SaveList, the result reflects the last Update.
    ''' </summary>
    Public Function SaveListReverse(ByVal eType As cPriceLevelRestrictionsRec.eNumRestrictionTypes, ByVal lPriceLevel As Long, ByVal objListView As CustomControl.RoundedListview) As Boolean
        Dim bSave As Boolean = False
        bSave = DeleteForPriceLevel(eType, lPriceLevel)
        If bSave = True Then
            If Open("Select * From " & TableName & " Where ID=-1", False) = True Then
                Dim li As CustomControl.RoundedListview.RoundedListViewItem
                For Each li In objListView.GetSelectedToggledItems
                    AddNew()
                    Fields("PriceLevel") = lPriceLevel
                    Fields("RestrictionType") = eType
                    Fields("TypeOffset") = li.ItemData
                    bSave = Update()
                Next
            End If
            Close()
        End If
        Return bSave
    End Function
    ''' <summary>
    ''' Offset 0 or less returns every row of the type. Type 1 with offset 5 gives
    ''' "RestrictionType=1 AND TypeOffset=5".
    ''' </summary>
    Public Overloads Function Find(ByVal lOffset As Long, ByVal eType As cPriceLevelRestrictionsRec.eNumRestrictionTypes) As Boolean
        Dim szFilter As String = "RestrictionType=" & eType
        If lOffset > 0 Then
            szFilter &= " AND TypeOffset=" & lOffset
        End If
        Return Find(szFilter, False)
    End Function
    ''' <summary>
    ''' Same "type:offset:pricelevel" layout as the keys used by UpdateCache and IsRestricted.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("RestrictionType") & ":" & Fields("TypeOffset") & ":" & Fields("PriceLevel")
        End Get
    End Property

    ''' <summary>
    ''' The key is built from the current row, and the hashtable is created on first use. An
    ''' existing entry is reused and refreshed from the row, so rows sharing one triple end up as a
    ''' single entry.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objCacheItem As cPriceLevelRestrictionsRec
        Dim szKey As String = LongValue("RestrictionType") & ":" & LongValue("TypeOffset") & ":" & LongValue("PriceLevel")
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(szKey) = True Then
                objCacheItem = m_Cache.Item(szKey)
            Else
                objCacheItem = New cPriceLevelRestrictionsRec
                m_Cache.Add(szKey, objCacheItem)
            End If
            objCacheItem.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the cache from scratch with one UpdateCache call per table row. If Open fails, the
    ''' cache is left empty but not Nothing.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * from " & TableName, True) = True Then
            While EOF = False
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub
End Class
