Imports System.Data.Common
Imports System.Drawing
Imports System.Windows.Forms
Imports CustomControl

Public Class cAdjustments
    Inherits cRecordset

#Region "cAdjustmentsItem - Sort Routine"

    Public Class cAdjustmentSort
        Implements IComparer

        Public Enum eSortOrder
            eNone = 0
            eSortPriorityLowToHigh
            eSortPriorityHighToLow
        End Enum

        Private m_eSortOrder As eSortOrder

        Public Property SortOrder() As eSortOrder
            Get
                Return m_eSortOrder
            End Get
            Set(ByVal Value As eSortOrder)
                m_eSortOrder = Value
            End Set
        End Property

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Both arguments must be cAdjustmentsItem; anything else, including Nothing,
            ' throws.
            If Not (TypeOf x Is cAdjustmentsItem And TypeOf y Is cAdjustmentsItem) Then
                Throw New ArgumentException("Objects to compare must be of type 'cAdjustmentsItem'")
            End If

            Dim retval As Integer
            Dim cX As cAdjustmentsItem = CType(x, cAdjustmentsItem)
            Dim cY As cAdjustmentsItem = CType(y, cAdjustmentsItem)

            ' Anything other than high-to-low sorts low to high, including eNone.
            Select Case m_eSortOrder
                Case eSortOrder.eSortPriorityLowToHigh
                    retval = cX.m_lPriority.CompareTo(cY.m_lPriority)
                Case eSortOrder.eSortPriorityHighToLow
                    retval = cY.m_lPriority.CompareTo(cX.m_lPriority)
                Case Else
                    retval = cX.m_lPriority.CompareTo(cY.m_lPriority)
            End Select

            Return retval
        End Function
    End Class

#End Region

    'member variables to hold the field collection
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Shared by every instance and keyed by AdjustMentNo as Long. Cache fills it, and
    ''' UpdateCache and RemoveCacheRec keep it current record by record.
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

    Public Sub New()
        MyBase.TableName = "Adjustments"

        ' The shared program, field and index collections are built by the first instance
        ' only; later instances reuse them and only set TableName.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            AddProg(cProgramItems.enumProgramOptions.eAdjustMents, "Adjustments", "frmadjustments", 0, _
            True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)

        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("AdjustMentNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "AdjustMentNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("AutoApplyMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "AutoApplyMethod")
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags1")
            AddField("LoyaltyScheme", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LoyaltyScheme")
            AddField("DiscountUsing", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DiscountUsing")

            AddField("RewardMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RewardMethod")
            AddField("RewardValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RewardValue")

            AddField("RewardMinValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RewardMinValue")
            AddField("RewardMaxValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RewardMaxValue")
            AddField("Priority", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Priority")

            AddField("UseDates", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "UseDates")
            AddField("StartDate", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, "StartDate")

            AddField("EndDate", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, "EndDate")

            AddField("PrintFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "PrintFlag")
            AddField("RoomChargeCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoomChargeCode")
            AddField("LinkedAdjustment", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LinkedAdjustment")
            AddField("ApplysToTrack", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ApplysToTrack")

            AddField("MinCovers", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MinCovers")
            AddField("ReasonCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReasonCode")
            AddField("ValidationCode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "ValidationCode")

            AddField("ReceiptDescription", cFieldInfo.enumdbFieldType.nVarCharField, 0, 42, False, "ReceiptDescription")

            AddField("Flags3", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags3")

            AddField("MinSubTotal", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "MinSubTotal")
            AddField("MaxSubTotal", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "MaxSubTotal")
            AddField("MaxCovers", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxCovers")

            AddField("RoundMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoundMethod")

            AddField("AppliesToSeatingArea", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "AppliesToSeatingArea")
            AddField("MaxAdjustmentQty", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxAdjustmentQty")
            AddField("Disabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Disabled")
        End If


        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 on AdjustMentNo is the one PrintProgram reads through GetIndexFields(1)
            ' to order the report.
            Dim Idx() As String = {"AdjustMentNo"}
            AddIndex(1, Idx, False)
        End If


    End Sub

    Public Overrides Function PrintProgram(ByVal objReportView As ReportView, ByVal objProg As cRecordset.cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        Dim Cols(2) As String
        With objReportView
            If Not objReportView Is Nothing Then

                Dim objItem As New cAdjustmentsItem

                ' One underline switch per report column, all three on.
                Dim f(2) As Boolean
                f(0) = True
                f(1) = True
                f(2) = True

                Dim ItArray(0) As String

                objReportView.ClearCols()

                ' The title goes through a single column; the columns are then cleared and
                ' rebuilt as three for the rule lines.
                objReportView.ColInfo(1) = New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)

                ItArray(0) = TableName & " Program"
                .AddLine(ItArray, String.Empty, 12, FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.eLineEdsBoth Or ReportViewLine.enumPrinterLineTypes.eLineCenter, False)
                .AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.eLineEdsBoth Or ReportViewLine.enumPrinterLineTypes.eLineNoFormfeed, False)

                ' Init Columns
                objReportView.ClearCols()
                objReportView.ColInfo(1) = New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)
                objReportView.ColInfo(2) = New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)
                objReportView.ColInfo(3) = New ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName)


                ' Column Headings
                Cols(0) = "No."
                Cols(1) = "Description"
                Cols(2) = "Method"
                .AddLine(Cols, String.Empty, -1, FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.eLineEdsBoth Or _
                        ReportViewLine.enumPrinterLineTypes.eLineNoFormfeed, False)
                .AddUnderLine(f, String.Empty, 0, FontStyle.Bold, True)

                Dim szIndexFields() As String

                szIndexFields = GetIndexFields(1)
                If Open("Select * From " & TableName & " Order By " & szIndexFields(0), True) = True Then
                    Do Until EOF
                        objItem.InitFromDatabase(Me)
                        ' A fresh array per row, so a line that keeps the array it was given
                        ' is not overwritten by the next row.
                        ReDim Cols(2)
                        Cols(0) = objItem.m_lAdjustMentNo
                        Cols(1) = objItem.Description(False)
                        ' The Method column shows the value held in m_ApplyMethod.
                        Cols(2) = objItem.m_ApplyMethod

                        .AddLine(Cols, String.Empty, -1, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.eLineEdsBoth Or _
                                              ReportViewLine.enumPrinterLineTypes.eLineNoFormfeed, False)
                        MoveNext()
                    Loop
                    .AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.eLineEdsBoth Or ReportViewLine.enumPrinterLineTypes.eLineNoFormfeed, False)
                    objReportView.autoCalcWidths()
                End If

                ' Runs even when Open fails, so the recordset is always closed before
                ' returning.
                Close()
            End If
        End With
        ' Returns True even when there is no report view or the table could not be opened.
        Return True
    End Function

    Public Sub InitFlagDescriptions(ByVal szField As String, ByVal objControl As FlagsControl)
        ' Clearing first leaves the control with no labels for any field name not listed here.
        objControl.ClearFlagDescriptions()
        Select Case szField
            ' Each label is tied to its index, so keep existing numbers when adding labels or
            ' saved rules will show under the wrong text.
            Case "Flags1"
                objControl.FlagText(1) = "Only Allowed Once Per Sale"
                objControl.FlagText(2) = "Service Charge Adjustment"
                objControl.FlagText(3) = "Print Extra Receipt With Signature"
                objControl.FlagText(4) = "Include Discount % In Description"
                objControl.FlagText(5) = "Discount Most Expensive Items First"
                objControl.FlagText(6) = "Prompt For Reason"
                objControl.FlagText(7) = "Not To Be Used With Other Adjustments"
                objControl.FlagText(8) = "Only Allowed Once Per Card"
                objControl.FlagText(9) = "Removes Lower Priority Adjustments"
                objControl.FlagText(10) = "Dont Show Qty < 2"
                objControl.FlagText(11) = "Removes Higher Priority Adjustments"
                objControl.FlagText(12) = "Removes Adjustments In Other Schemes"
                objControl.FlagText(13) = "Once Per Item (None Loop)"
                objControl.FlagText(14) = "Only Allowed If Loyalty Card Used"
                objControl.FlagText(15) = "Reward Value = Basket SubTotal If > Basket Subtotal"
                objControl.FlagText(16) = "Only Discount Non Discounted Items"
            Case "Flags3"
                objControl.FlagText(1) = "Ignore In Tax Calculations"
                objControl.FlagText(2) = "Dont Discount Zero Value Items"
                objControl.FlagText(3) = "Dont Include Other Discount Values"
                objControl.FlagText(4) = "Link Condiments To Main Plu Items"
                objControl.FlagText(5) = "Ignore Condiments In Basket"
                objControl.FlagText(6) = "Check Subtotal Min/Max After Adjustment"
                objControl.FlagText(7) = "Check Item Sold Time For Restriction"
                objControl.FlagText(8) = "Dont Remove SubTotal Adjustments"
                objControl.FlagText(9) = "Reason Code Compulsory"
                objControl.FlagText(10) = "Dont Recalculate At SubTotal"
            Case "PrintFlag"

                objControl.FlagText(1) = "Print Bold"
                objControl.FlagText(2) = "Print DBL Height"
        End Select
    End Sub

    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        Dim objItem As ComboBoxExItem
        objCombo.Items.Clear()
        ' Sizes the columns to 6 digits and 40 characters, the widths given to AdjustMentNo
        ' and Description in the field list.
        objCombo.AddColFromChars(1, "999999")
        objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")

        ' An empty szNoneText adds no entry; otherwise the entry carries 0 in both the number
        ' column and ItemData.
        If szNoneText.Length > 0 Then
            objItem = New ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If Open("SELECT AdjustMentNo,Description FROM " & TableName & " ORDER BY AdjustMentNo", True) = True Then
            Do Until EOF
                objItem = New ComboBoxExItem
                objItem(1) = Fields("AdjustMentNo")
                objItem(2) = StringValue("Description")
                objItem.ItemData = Fields("AdjustMentNo")
                objCombo.Items.Add(objItem)
                MoveNext()
            Loop
        End If
        ' Closed whether or not the open succeeded.
        Close()
    End Sub

    ''' <summary>
    ''' Same body as the ComboBoxEx overload; a change to one has to be made to both.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx2, ByVal szNoneText As String)
        Dim objItem As ComboBoxExItem
        objCombo.Items.Clear()
        objCombo.AddColFromChars(1, "999999")
        objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")

        If szNoneText.Length > 0 Then
            objItem = New ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If Open("SELECT AdjustMentNo,Description FROM " & TableName & " ORDER BY AdjustMentNo", True) = True Then
            Do Until EOF
                objItem = New ComboBoxExItem
                objItem(1) = Fields("AdjustMentNo")
                objItem(2) = StringValue("Description")
                objItem.ItemData = Fields("AdjustMentNo")
                objCombo.Items.Add(objItem)
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    Public Sub InitListView(ByVal objView As ListView)
        Dim objItem As ListViewItem
        ' BeginUpdate holds off redrawing until EndUpdate while the list is rebuilt.
        objView.BeginUpdate()
        objView.Items.Clear()
        OrderBy = "AdjustMentNo"
        ' This list includes rules numbered 0 or below, unlike InitProgramView and the
        ' ListBoxEx version.
        If Open("SELECT AdjustMentNo,Description FROM " & TableName & " ORDER BY AdjustMentNo", True) = True Then
            Do Until EOF
                objItem = New ListViewItem
                objItem.Text = LongValue("AdjustMentNo")
                objItem.Tag = LongValue("AdjustMentNo")
                objItem.SubItems.Add(StringValue("Description"))
                objView.Items.Add(objItem)
                MoveNext()
            Loop
            Close()
        End If
        objView.EndUpdate()
    End Sub

    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objItem As RoundedListview.RoundedListViewItem
        objView.ClearItems()
        Dim szFilterCmd As String = MakeFilter(szFilterField, szFilter)

        Dim szIndexFields() As String = {"AdjustMentNo"}
        Dim szOrderBy As String = szIndexFields(0)

        ' szFilterCmd is placed between the table name and ORDER BY, so the text from
        ' MakeFilter has to fit there.
        If Open("SELECT AdjustMentNo,Description FROM " & TableName & szFilterCmd & " ORDER BY " & szOrderBy, True) = True Then
            Do Until EOF
                ' Rows numbered 0 or below are left out of the view.
                If Fields(szOrderBy) > 0 Then
                    objItem = New RoundedListview.RoundedListViewItem
                    objItem(1, 1) = Fields(szOrderBy)
                    objItem(2, 1) = StringValue("Description")
                    objItem.ItemData = Fields(szOrderBy)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub

    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        objView.Items.Clear()
        If Open("SELECT AdjustMentNo,Description FROM " & TableName & " ORDER BY AdjustMentNo", True) = True Then
            Do Until EOF
                ' Rows numbered 0 or below are left out of the list.
                If LongValue("AdjustMentNo") > 0 Then
                    Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = LongValue("AdjustMentNo")
                    objItem(2, 1) = StringValue("Description")
                    objItem.ItemData = Fields("AdjustMentNo")
                    objView.Items.Add(objItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
        ' Returns True whether or not the table could be opened.
        Return True

    End Function

    Public Sub InitApplyCombo(ByRef comApplyMethod As ComboBoxEx)
        Dim objItem As ComboBoxExItem
        comApplyMethod.Items.Clear()
        comApplyMethod.AddCol(1, 200)

        objItem = New ComboBoxExItem
        objItem(1) = "Dont Auto Apply"
        ' ItemData carries the eAutoApplyMethod value, so a selected entry maps straight to
        ' AutoApplyMethod; the list order is display order only.
        objItem.ItemData = cAdjustmentsItem.eAutoApplyMethod.eAutoApplyNone
        comApplyMethod.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "Auto Apply On Item"
        objItem.ItemData = cAdjustmentsItem.eAutoApplyMethod.eAutoApply
        comApplyMethod.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "Auto Apply At Subtotal/PrintBill"
        objItem.ItemData = cAdjustmentsItem.eAutoApplyMethod.eApplyAtSubtotal
        comApplyMethod.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "Auto Apply On Covers Entry"
        objItem.ItemData = cAdjustmentsItem.eAutoApplyMethod.eApplyAtCoversEntry
        comApplyMethod.Items.Add(objItem)
    End Sub

    Public Sub InitRoundMethodCombo(ByRef comApplyMethod As ComboBoxEx)
        Dim objItem As ComboBoxExItem
        comApplyMethod.Items.Clear()
        comApplyMethod.AddCol(1, 200)

        objItem = New ComboBoxExItem
        objItem(1) = "Round Down"
        ' ItemData carries the eRoundMethod value, so a selected entry maps straight to
        ' RoundMethod.
        objItem.ItemData = cAdjustmentsItem.eRoundMethod.eRoundDown
        comApplyMethod.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "Round Up"
        objItem.ItemData = cAdjustmentsItem.eRoundMethod.eRoundup
        comApplyMethod.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "Round 54"
        objItem.ItemData = cAdjustmentsItem.eRoundMethod.eRound54
        comApplyMethod.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "Round 10 or 5"
        objItem.ItemData = cAdjustmentsItem.eRoundMethod.eRound10or5
        comApplyMethod.Items.Add(objItem)
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            ' The number is returned as text and RemoveCacheRec converts it back to Long, so
            ' the two must stay in step.
            Return Fields("AdjustMentNo")
        End Get
    End Property

    Public ReadOnly Property CacheCount() As Integer
        Get
            ' Errors while loading are swallowed and reported as a count of 0, the same as an
            ' empty table.
            Try
                If m_Cache Is Nothing Then
                    Cache()
                End If
                If Not m_Cache Is Nothing Then
                    Return m_Cache.Count
                End If
            Catch e As Exception
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim SL As SortedList = Nothing
            Dim i As Hashtable = GetCache()
            If Not i Is Nothing Then
                Dim objEnum As IDictionaryEnumerator = i.GetEnumerator
                Do While objEnum.MoveNext
                    Dim objPair As DictionaryEntry = objEnum.Current
                    ' The list is created on the first entry, so an empty cache returns
                    ' Nothing rather than an empty list and callers must check for Nothing.
                    If SL Is Nothing Then
                        SL = New SortedList
                    End If
                    ' Keys are Long, so the SortedList orders numerically by adjustment
                    ' number, e.g. 2 before 10.
                    SL.Add(objPair.Key, objPair.Value)
                Loop
            End If
            Return (SL)
        End Get
    End Property

    Public ReadOnly Property SortedPriorityCache(ByVal eOrder As cAdjustmentSort.eSortOrder) As ArrayList
        Get
            Dim AL As ArrayList = Nothing
            Dim i As Hashtable = GetCache()
            If Not i Is Nothing Then
                Dim objEnum As IDictionaryEnumerator = i.GetEnumerator
                Do While objEnum.MoveNext
                    Dim objPair As DictionaryEntry = objEnum.Current
                    ' As in SortedCache, this returns Nothing, not an empty list, when no
                    ' rules are cached.
                    If AL Is Nothing Then
                        AL = New ArrayList
                    End If
                    AL.Add(objPair.Value)
                Loop
            End If
            ' eNone keeps hash-table order. ArrayList.Sort is not stable, so rules with equal
            ' priority come out in no fixed order.
            If eOrder <> cAdjustmentSort.eSortOrder.eNone Then
                If Not AL Is Nothing Then
                    Dim o As New cAdjustmentSort
                    o.SortOrder = eOrder
                    AL.Sort(o)
                End If
            End If
            Return (AL)
        End Get
    End Property

    Public Function GetCache() As Hashtable
        If m_Cache Is Nothing Then
            Cache()
        End If
        If Not m_Cache Is Nothing Then
            ' The clone is shallow. Callers can add to or remove from the returned table
            ' without touching the cache, but the cAdjustmentsItem objects are the cached
            ' ones, so changing them changes the cache.
            Return (m_Cache.Clone)
        End If
        Return Nothing
    End Function

    Public Overrides Sub UpdateCache()
        Dim lID As Long
        Dim objItem As cAdjustmentsItem

        ' Works on the record the cursor is on, so the caller must position it first.
        lID = LongValue("AdjustMentNo")
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If Not m_Cache Is Nothing Then
            ' Keys are boxed Long values. A boxed Integer with the same number is a different
            ' Hashtable key, so every lookup, add and remove must pass a Long or it will miss.
            If m_Cache.ContainsKey(lID) = True Then
                ' An existing item is refreshed in place rather than replaced. Anyone holding
                ' this object, including shallow copies from GetCache, sees the new values.
                objItem = m_Cache(lID)
            Else
                objItem = New cAdjustmentsItem
                m_Cache.Add(lID, objItem)
            End If
            objItem.InitFromDatabase(Me)
        End If
    End Sub

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim lID As Long
        ' A Nothing or empty key is ignored, and so is any call made before the cache exists.
        If (Not (szKey) Is Nothing) AndAlso szKey.Length > 0 Then
            If (Not (m_Cache) Is Nothing) Then
                ' The key arrives as the text from CacheKey and is turned back into a Long to
                ' match the keys stored by UpdateCache and Cache.
                lID = cUtilities.StringToLong(szKey)
                If m_Cache.ContainsKey(lID) Then
                    m_Cache.Remove(lID)
                End If
            End If
        End If
    End Sub

    Public Function CompareIntegerKeys(ByVal a As KeyValuePair(Of Integer, cAdjustmentsItem), ByVal b As KeyValuePair(Of Integer, cAdjustmentsItem)) As Integer
        ' The sign of the difference gives the order, e.g. keys 3 and 7 give -4, so 3 sorts
        ' first.
        Return (a.Key - b.Key)
    End Function

    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            ' Clearing keeps the same table object; callers of GetCache hold clones and are
            ' not affected by the reload.
            m_Cache.Clear()
        End If

        If cRecordset.DatabaseType = cRecordset.eDatabase.eSqlCompact Then
            If OpenResultSet(String.Empty, "AdjustMentNo") = True Then
                Do While OpenResultSetRead() = True
                    ' The first column is read as a decimal and narrowed to Long, e.g. 12.0
                    ' becomes 12.
                    Dim lID As Long = CLng(OpenResultSetItemDecimal(1))
                    ' Rows with AdjustMentNo of zero or less are not cached on this path.
                    If lID > 0 Then
                        Dim adjustment As cAdjustmentsItem
                        If m_Cache.ContainsKey(lID) Then
                            adjustment = m_Cache(lID)
                        Else
                            adjustment = New cAdjustmentsItem
                            m_Cache.Add(lID, adjustment)
                        End If
                        adjustment.InitFromSqlCeResultSet(lID, Me)
                    End If
                Loop
            End If
        Else
            If (Open("Select * from " & TableName & " Order By AdjustMentNo", True)) Then
                Do Until EOF
                    ' UpdateCache reads the current record, so the cursor must be on the row
                    ' before the call and moved only after it.
                    UpdateCache()
                    MoveNext()
                Loop
            End If
        End If
        ' Runs after either branch, so the recordset is closed whether or not the open
        ' succeeded.
        Close()
    End Sub

    Public Function FindCache(ByVal lOffset As Long) As cAdjustmentsItem
        If m_Cache Is Nothing Then
            Cache()
        End If
        ' Cache always leaves m_Cache set, so no Nothing check is needed here. A number not in
        ' the cache returns Nothing, and lOffset is matched against AdjustMentNo, not a
        ' position.
        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache(lOffset)
        End If
        Return Nothing
    End Function

    Public Function FindCacheByDescription(ByVal szDesc As String) As cAdjustmentsItem
        If m_Cache Is Nothing Then
            Cache()
        End If
        If Not m_Cache Is Nothing Then
            ' Any exception, including one from a Nothing szDesc, is swallowed and the method
            ' returns Nothing.
            Try
                Dim enumColl As IDictionaryEnumerator
                enumColl = m_Cache.GetEnumerator
                Do While enumColl.MoveNext
                    Dim dePair As DictionaryEntry = enumColl.Current
                    Dim objAdj As cAdjustmentsItem = CType(dePair.Value, cAdjustmentsItem)
                    ' Case is ignored through ToLower, and the first match in hash order wins,
                    ' so two rules with the same description may return either one.
                    If objAdj.Description(False).ToLower = szDesc.ToLower Then
                        Return objAdj
                    ElseIf objAdj.Description(True).ToLower = szDesc.ToLower Then
                        Return objAdj
                    End If
                Loop
            Catch e As Exception
            End Try
        End If
        Return Nothing
    End Function
End Class
