' Builds the fixed set of daily time bands and the report definitions used by the totals reports.
' cTimeBand holds one quarter-hour slot, together with the offsets and labels of the 30- and
' 60-minute slots that contain it. cTimeBandArray fills an array with these bands when it is
' constructed, looks bands up by offset under the current banding, and loads combos and list views
' from them. Its FixOffsets rewrites one offset level of the rows for a report through
' GetBandOffset, then merges the rows whose Key values match. cReports holds a report's number,
' flags, three offset types, three ordering types and the line-type detail rules added through
' AddLineType.
Partial Public Class cReportTotals
    Inherits cRecordset

    ''' <summary>
    ''' One quarter-hour slot of the day that also carries the offsets and "HH:MM" labels of the 30-
    ''' and 60-minute slots it falls in, so a single object can answer for any of the three band
    ''' widths.
    ''' </summary>
    <Serializable()> Public Class cTimeBand

        ''' <summary>
        ''' Built only from the 15-minute labels, for example "08:15 - 08:30"; the default
        ''' TimeString property is the way to get the 30- or 60-minute label for the same band.
        ''' </summary>
        Public ReadOnly Property TimeBandString() As String
            Get
                Return TimeFrom & " - " & TimeTo
            End Get

        End Property
        ''' <summary>
        ''' One-based band offsets of this slot at each width; for the slot starting at 08:15 they
        ''' are 34, 17 and 9 as set in the cTimeBandArray constructor.
        ''' </summary>
        Public m_i15MinBand, m_i30MinBand, m_i60MinBand As Integer
        ''' <summary>
        ''' Parsed from the 15-minute labels by the full constructor; the parameterless constructor
        ''' leaves both spans at zero.
        ''' </summary>
        Public m_tTimeFrom As TimeSpan
        Public m_tTimeTo As TimeSpan
        ''' <summary>
        ''' "HH:MM" label pairs for each width; only the 15-minute pair feeds TimeFrom, TimeTo and
        ''' the two TimeSpan fields.
        ''' </summary>
        Private m_sz15MinTimeFrom As String
        Private m_sz15MinTimeTo As String

        Private m_sz30MinTimeFrom As String
        Private m_sz30MinTimeTo As String

        Private m_sz60MinTimeFrom As String
        Private m_sz60MinTimeTo As String


        ''' <summary>
        ''' Leaves every field at its default, so TimeFrom and TimeTo return Nothing, the offsets
        ''' are zero and both spans are zero.
        ''' </summary>
        Public Sub New()

        End Sub
        Public ReadOnly Property TimeFrom() As String
            Get
                Return m_sz15MinTimeFrom
            End Get
        End Property
        Public ReadOnly Property TimeTo() As String
            Get
                Return m_sz15MinTimeTo
            End Get
        End Property
        ''' <summary>
        ''' Default property that picks the label pair for the requested width, so band 34 with
        ''' e60Mins gives "08:00 - 09:00". Any value outside the three enum members returns an empty
        ''' string rather than throwing.
        ''' </summary>
        Default Public ReadOnly Property TimeString(ByVal eBandTime As cReportTotals.cTimeBandArray.eBandIntervals) As String
            Get
                Select Case eBandTime
                    Case cTimeBandArray.eBandIntervals.e15Mins : Return m_sz15MinTimeFrom & " - " & m_sz15MinTimeTo
                    Case cTimeBandArray.eBandIntervals.e30Mins : Return m_sz30MinTimeFrom & " - " & m_sz30MinTimeTo
                    Case cTimeBandArray.eBandIntervals.e60Mins : Return m_sz60MinTimeFrom & " - " & m_sz60MinTimeTo
                    Case Else
                        Return String.Empty
                End Select

            End Get

        End Property
        ''' <summary>
        ''' Arguments come in width order, 15, 30, then 60 minutes, each as an offset followed by
        ''' the from and to labels; the 15-minute from and to labels are also parsed into TimeSpans.
        ''' </summary>
        Public Sub New(ByVal i15MinOffset As Integer, ByVal TimeFrom As String, ByVal TimeTo As String,
                       ByVal i30MinOffset As Integer, ByVal sz30MinTimeFrom As String, ByVal sz30MinTimeTo As String,
                       ByVal i60MinOffset As Integer, ByVal sz60MinTimeFrom As String, ByVal sz60MinTimeTo As String)
            m_sz15MinTimeFrom = TimeFrom
            m_sz15MinTimeTo = TimeTo
            m_i15MinBand = i15MinOffset
            m_i30MinBand = i30MinOffset
            m_i60MinBand = i60MinOffset

            m_sz30MinTimeFrom = sz30MinTimeFrom
            m_sz30MinTimeTo = sz30MinTimeTo

            m_sz60MinTimeFrom = sz60MinTimeFrom
            m_sz60MinTimeTo = sz60MinTimeTo


            ' Parsing goes by position: characters 1-2 are the hour and 4-5 the minutes, so
            ' "08:15" gives 8 and 15. A label not in that exact layout gives wrong values, and Val
            ' turns non-numeric text into 0 rather than raising an error.
            Dim iHour As Integer = CInt(Val(Mid$(m_sz15MinTimeFrom, 1, 2)))
            Dim iMins As Integer = CInt(Val(Mid$(m_sz15MinTimeFrom, 4, 2)))
            m_tTimeFrom = New TimeSpan(iHour, iMins, 0)
            ' The last band's "24:00" gives hour 24, which TimeSpan accepts as one whole day, so
            ' that end time still sorts after 23:45 instead of wrapping to zero.
            iHour = CInt(Val(Mid$(m_sz15MinTimeTo, 1, 2)))
            iMins = CInt(Val(Mid$(m_sz15MinTimeTo, 4, 2)))
            m_tTimeTo = New TimeSpan(iHour, iMins, 0)

        End Sub

    End Class
    ''' <summary>
    ''' Definition of one report: its number, description, batch and quantity/value display flags,
    ''' three offset types, three separate ordering types and a collection of line-type detail
    ''' rules.
    ''' </summary>
    <Serializable()> Public Class cReports
        ''' <summary>
        ''' The ReportOffset of a GrossTotals row: the GT number that row totals.
        ''' </summary>
        Public Enum eGrossTotalReports As Integer
            GT1 = 1
            GT2CollInOutUnit = 2
        End Enum

        Public ReadOnly Property ReportNo() As cReportTotals.eNumReports
            Get
                Return m_eReportNo
            End Get
        End Property
        Private m_eReportNo As eNumReports
        Private m_Description As String
        Private m_ReportDet As cCollection = New cCollection()
        Private m_bAllowInBatchReports As Boolean
        ''' <summary>
        ''' Three elements each, at indexes 0 to 2, for offset levels 1 to 3; the indexed properties
        ''' take the one-based level and subtract one.
        ''' </summary>
        Private m_eOffsetType(2) As eNumMainOffsetTypes
        Private m_eReportOrder(2) As eNumMainOffsetTypes
        Private m_bCustomTotalizer As Boolean
        ''' <summary>
        ''' Both display flags start as True, but the full constructor always overwrites them, so
        ''' only the parameterless constructor keeps these defaults.
        ''' </summary>
        Private m_bShowQtyOnReport As Boolean = True
        Private m_bShowValOnReport As Boolean = True
        ''' <summary>
        ''' Set only by the full constructor and exposed through StreamWhenSalesByTransaction;
        ''' nothing in this class reads it.
        ''' </summary>
        Private m_bStreamWhenSalesByTransaction As Boolean

        Public ReadOnly Property StreamWhenSalesByTransaction() As Boolean
            Get
                Return m_bStreamWhenSalesByTransaction
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return m_Description
            End Get
        End Property
        Public ReadOnly Property AllowedInBatchReports() As Boolean
            Get
                Return m_bAllowInBatchReports
            End Get
        End Property

        Public ReadOnly Property ShowQtyInReports() As Boolean
            Get
                Return m_bShowQtyOnReport
            End Get
        End Property

        Public ReadOnly Property ShowValInReports() As Boolean
            Get
                Return m_bShowValOnReport
            End Get
        End Property

        Public ReadOnly Property CustomTotalizer() As Boolean
            Get
                Return m_bCustomTotalizer
            End Get
        End Property

        ''' <summary>
        ''' Default indexed property mapping level 1 to element 0; any level outside 1 to 3 raises
        ''' IndexOutOfRangeException. OffsetType1 to OffsetType3 read the same elements by fixed
        ''' index.
        ''' </summary>
        Default Public ReadOnly Property OffsetType(ByVal iOffsetNo As Integer) As cReportTotals.eNumMainOffsetTypes
            Get
                Return m_eOffsetType(iOffsetNo - 1)
            End Get
        End Property
        ''' <summary>
        ''' Uses the same one-based mapping as OffsetType, but over the order array, which the
        ''' constructor fills from its own three arguments, so order and offset type can differ per
        ''' level.
        ''' </summary>
        Public ReadOnly Property ReportOrder(ByVal iOffsetNo As Integer) As eNumMainOffsetTypes
            Get
                Return m_eReportOrder(iOffsetNo - 1)
            End Get
        End Property
        ''' <summary>
        ''' Wraps all the arguments, in the same order, into a new cReportsDet and appends it to
        ''' Details, passing Nothing as the key. No check is made here for a detail that matches one
        ''' already added.
        ''' </summary>
        Public Sub AddLineType(ByVal AppliesToLine As cReportsDet.eExamineJournalLines,
                               ByVal RepOffsetType As eNumReportTypes,
                               ByVal SubOffsetType As eNumReportTypes,
                               ByVal SubOffsetType2 As eNumReportTypes,
                               ByVal bMakeQtyNegative As Boolean,
                               ByVal bMakeValNegative As Boolean,
                               ByVal bIgnoreQty As Boolean,
                               ByVal eValueType As cReportsDet.eUseValueType,
                               ByVal bStockQtyIsTillQty As Boolean,
                               ByVal eQtyType As cReportsDet.eUseQtyType,
                               ByVal bIncludeNonSaleTypes As Boolean,
                               ByVal eWeightType As cReportsDet.eUseValueType)
            Dim ReportDet As New cReportsDet(AppliesToLine, RepOffsetType, SubOffsetType, SubOffsetType2, bMakeQtyNegative, bMakeValNegative, bIgnoreQty, eValueType, bStockQtyIsTillQty, eQtyType, bIncludeNonSaleTypes, eWeightType)
            m_ReportDet.AddItem(Nothing, ReportDet)
        End Sub
        ''' <summary>
        ''' Returns the field itself, not a copy, so anything a caller adds to or removes from the
        ''' collection changes this report's details.
        ''' </summary>
        Public ReadOnly Property Details() As cCollection
            Get
                Return m_ReportDet
            End Get
        End Property
        ''' <summary>
        ''' The three offset types are followed by bCustomTotalizer and only then by the three
        ''' report orders, so the positional arguments must be passed in that order.
        ''' </summary>
        Public Sub New(ByVal eReportNo As eNumReports, ByVal szDesc As String, ByVal bAllowInBatchReports As Boolean, ByVal eOffsetType1 As cReportTotals.eNumMainOffsetTypes,
                       ByVal eOffsetType2 As cReportTotals.eNumMainOffsetTypes, ByVal eOffsetType3 As cReportTotals.eNumMainOffsetTypes, ByVal bCustomTotalizer As Boolean,
                       ByVal eReportOrder1 As cReportTotals.eNumMainOffsetTypes, ByVal eReportOrder2 As cReportTotals.eNumMainOffsetTypes,
                       ByVal eReportOrder3 As cReportTotals.eNumMainOffsetTypes, ByVal bShowQtyOnReport As Boolean,
                       ByVal bShowValOnReport As Boolean, ByVal bStreamWhenSalesByTransaction As Boolean)
            m_eReportNo = eReportNo
            m_bStreamWhenSalesByTransaction = bStreamWhenSalesByTransaction
            m_Description = szDesc
            m_bAllowInBatchReports = bAllowInBatchReports
            m_eOffsetType(0) = eOffsetType1
            m_eOffsetType(1) = eOffsetType2
            m_eOffsetType(2) = eOffsetType3
            m_eReportOrder(0) = eReportOrder1
            m_eReportOrder(1) = eReportOrder2
            m_eReportOrder(2) = eReportOrder3
            m_bCustomTotalizer = bCustomTotalizer
            m_bShowQtyOnReport = bShowQtyOnReport
            m_bShowValOnReport = bShowValOnReport


        End Sub
        Public ReadOnly Property OffsetType1() As cReportTotals.eNumMainOffsetTypes
            Get
                Return m_eOffsetType(0)
            End Get
        End Property
        Public ReadOnly Property OffsetType2() As cReportTotals.eNumMainOffsetTypes
            Get
                Return m_eOffsetType(1)
            End Get
        End Property
        Public ReadOnly Property OffsetType3() As cReportTotals.eNumMainOffsetTypes
            Get
                Return m_eOffsetType(2)
            End Get
        End Property

        ''' <summary>
        ''' Leaves both type arrays filled with the enum's zero value, the description Nothing,
        ''' Details empty and both display flags True.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class

    Partial Public Class cTimeBandArray
        ''' <summary>
        ''' Works in two passes over ArrLines. The first rewrites, in place, one offset level of
        ''' every non-null row whose ReportType matches eReportType. The second rebuilds the whole
        ''' list into a new SortedList keyed by each row's Key. Rows whose Key values are equal are
        ''' folded into one fresh record through AddTotals. Rows of other report types are carried
        ''' over as well. The input's own dictionary keys are not reused, and the records inside
        ''' ArrLines are left with their changed offsets.
        ''' </summary>
        Public Function FixOffsets(ByVal iOffsetNo As Integer, ByVal ArrLines As SortedList, ByVal eReportType As eNumReports) As SortedList

            For Each de As DictionaryEntry In ArrLines
                Dim rec As cReportTotalsRec = de.Value
                If rec Is Nothing Then Continue For
                If rec.ReportType <> eReportType Then Continue For
                ' Level 1 is ReportOffset, 2 is SubReportOffset and 3 is SubReportOffset2; any
                ' other iOffsetNo changes nothing, and the second pass then only merges rows that
                ' already share a Key.
                Select Case iOffsetNo
                    Case 1 : rec.ReportOffset = GetBandOffset(rec.ReportOffset)
                    Case 2 : rec.SubReportOffset = GetBandOffset(rec.SubReportOffset)
                    Case 3 : rec.SubReportOffset2 = GetBandOffset(rec.SubReportOffset2)
                End Select

            Next

            ' Rekeying happens after all offsets are rewritten, so rows that now share a Key land
            ' in the same entry whatever their order in ArrLines.
            Dim NewList As New SortedList
            For Each de As DictionaryEntry In ArrLines
                Dim RecTotals As cReportTotalsRec = de.Value
                If RecTotals Is Nothing Then Continue For
                Dim szKey As String = RecTotals.Key
                Dim RecTotalsNew As cReportTotalsRec
                ' A new empty record is made for the first row with each Key and every row,
                ' including that first one, is added into it through AddTotals, so the input
                ' records are never placed in the result themselves.
                If Not NewList.Contains(szKey) Then
                    RecTotalsNew = New cReportTotalsRec
                    NewList.Add(szKey, RecTotalsNew)
                Else
                    RecTotalsNew = NewList.Item(szKey)
                End If
                RecTotalsNew.AddTotals(RecTotals)
            Next

            Return NewList
        End Function

        ''' <summary>
        ''' Returns the backing array itself; as the constructor fills it, element 0 is Nothing and
        ''' the bands occupy 1 to 96, so callers must skip the empty slot.
        ''' </summary>
        Public ReadOnly Property TimeBands() As cReportTotals.cTimeBand()
            Get
                Return m_arr15MinBands
            End Get
        End Property
        ''' <summary>
        ''' Adds the three width choices in the order 15, 30, 60, each with its eBandIntervals value
        ''' as ItemData and its label set through index 1 of the item; the selected ItemData is what
        ''' GetBand and TimeString compare against.
        ''' </summary>
        Public Sub InitTimeZonesCombo(ByRef objCombo As CustomControl.ComboBoxEx)
            Dim objComboItem As New CustomControl.ComboBoxExItem()
            objComboItem(1) = "15 Mins"
            objComboItem.ItemData = eBandIntervals.e15Mins
            objCombo.Items.Add(objComboItem)

            objComboItem = New CustomControl.ComboBoxExItem()
            objComboItem(1) = "30 Mins"
            objComboItem.ItemData = eBandIntervals.e30Mins
            objCombo.Items.Add(objComboItem)

            objComboItem = New CustomControl.ComboBoxExItem()
            objComboItem(1) = "60 Mins"
            objComboItem.ItemData = eBandIntervals.e60Mins
            objCombo.Items.Add(objComboItem)

        End Sub
        ''' <summary>
        ''' Adds one item per non-null slot of the 15-minute array, 96 items after the constructor's
        ''' fill. ItemData is the band's 15-minute offset, and the label is built the same way as
        ''' TimeBandString.
        ''' </summary>
        Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx)
            For Each objBand As cReportTotals.cTimeBand In m_arr15MinBands
                If objBand Is Nothing Then Continue For
                Dim objComboItem As New CustomControl.ComboBoxExItem()
                objComboItem(1) = objBand.TimeFrom & " - " & objBand.TimeTo
                objComboItem.ItemData = objBand.m_i15MinBand
                objCombo.Items.Add(objComboItem)
            Next
        End Sub

        ''' <summary>
        ''' Same walk as InitCombo, but it puts the 15-minute offset and the "from - to" label into
        ''' each list view item through indexes (1,1) and (2,1).
        ''' </summary>
        Public Sub InitListView(ByVal objRoundedListView As CustomControl.RoundedListview)
            For Each objBand As cReportTotals.cTimeBand In m_arr15MinBands
                If objBand Is Nothing Then Continue For
                Dim objRoundedListViewItem As New CustomControl.RoundedListview.RoundedListViewItem()
                objRoundedListViewItem(1, 1) = objBand.m_i15MinBand
                objRoundedListViewItem(2, 1) = objBand.TimeFrom & " - " & objBand.TimeTo
                objRoundedListView.AddItem(objRoundedListViewItem)
            Next
        End Sub
        ''' <summary>
        ''' Fills the array only when it is Nothing, so an array that is already set is left as it
        ''' is. ReDim to 96 gives elements 0 to 96; slot 0 stays Nothing, which lets GetBand index
        ''' by the one-based offset directly.
        ''' </summary>
        Public Sub New()
            If m_arr15MinBands Is Nothing Then
                ' For slot n the 30-minute offset is (n+1)\2 and the 60-minute offset is (n+3)\4.
                ' For example, slot 35 (08:30 - 08:45) carries 18 (08:30 - 09:00) and 9 (08:00 -
                ' 09:00).
                ReDim m_arr15MinBands(96)
                m_arr15MinBands(1) = New cReportTotals.cTimeBand(1, "00:00", "00:15", 1, "00:00", "00:30", 1, "00:00", "01:00")
                m_arr15MinBands(2) = New cReportTotals.cTimeBand(2, "00:15", "00:30", 1, "00:00", "00:30", 1, "00:00", "01:00")
                m_arr15MinBands(3) = New cReportTotals.cTimeBand(3, "00:30", "00:45", 2, "00:30", "01:00", 1, "00:00", "01:00")
                m_arr15MinBands(4) = New cReportTotals.cTimeBand(4, "00:45", "01:00", 2, "00:30", "01:00", 1, "00:00", "01:00")
                m_arr15MinBands(5) = New cReportTotals.cTimeBand(5, "01:00", "01:15", 3, "01:00", "01:30", 2, "01:00", "02:00")
                m_arr15MinBands(6) = New cReportTotals.cTimeBand(6, "01:15", "01:30", 3, "01:00", "01:30", 2, "01:00", "02:00")
                m_arr15MinBands(7) = New cReportTotals.cTimeBand(7, "01:30", "01:45", 4, "01:30", "02:00", 2, "01:00", "02:00")
                m_arr15MinBands(8) = New cReportTotals.cTimeBand(8, "01:45", "02:00", 4, "01:30", "02:00", 2, "01:00", "02:00")
                m_arr15MinBands(9) = New cReportTotals.cTimeBand(9, "02:00", "02:15", 5, "02:00", "02:30", 3, "02:00", "03:00")
                m_arr15MinBands(10) = New cReportTotals.cTimeBand(10, "02:15", "02:30", 5, "02:00", "02:30", 3, "02:00", "03:00")
                m_arr15MinBands(11) = New cReportTotals.cTimeBand(11, "02:30", "02:45", 6, "02:30", "03:00", 3, "02:00", "03:00")
                m_arr15MinBands(12) = New cReportTotals.cTimeBand(12, "02:45", "03:00", 6, "02:30", "03:00", 3, "02:00", "03:00")
                m_arr15MinBands(13) = New cReportTotals.cTimeBand(13, "03:00", "03:15", 7, "03:00", "03:30", 4, "03:00", "04:00")
                m_arr15MinBands(14) = New cReportTotals.cTimeBand(14, "03:15", "03:30", 7, "03:00", "03:30", 4, "03:00", "04:00")
                m_arr15MinBands(15) = New cReportTotals.cTimeBand(15, "03:30", "03:45", 8, "03:30", "04:00", 4, "03:00", "04:00")
                m_arr15MinBands(16) = New cReportTotals.cTimeBand(16, "03:45", "04:00", 8, "03:30", "04:00", 4, "03:00", "04:00")
                m_arr15MinBands(17) = New cReportTotals.cTimeBand(17, "04:00", "04:15", 9, "04:00", "04:30", 5, "04:00", "05:00")
                m_arr15MinBands(18) = New cReportTotals.cTimeBand(18, "04:15", "04:30", 9, "04:00", "04:30", 5, "04:00", "05:00")
                m_arr15MinBands(19) = New cReportTotals.cTimeBand(19, "04:30", "04:45", 10, "04:30", "05:00", 5, "04:00", "05:00")
                m_arr15MinBands(20) = New cReportTotals.cTimeBand(20, "04:45", "05:00", 10, "04:30", "05:00", 5, "04:00", "05:00")
                m_arr15MinBands(21) = New cReportTotals.cTimeBand(21, "05:00", "05:15", 11, "05:00", "05:30", 6, "05:00", "06:00")
                m_arr15MinBands(22) = New cReportTotals.cTimeBand(22, "05:15", "05:30", 11, "05:00", "05:30", 6, "05:00", "06:00")
                m_arr15MinBands(23) = New cReportTotals.cTimeBand(23, "05:30", "05:45", 12, "05:30", "06:00", 6, "05:00", "06:00")
                m_arr15MinBands(24) = New cReportTotals.cTimeBand(24, "05:45", "06:00", 12, "05:30", "06:00", 6, "05:00", "06:00")
                m_arr15MinBands(25) = New cReportTotals.cTimeBand(25, "06:00", "06:15", 13, "06:00", "06:30", 7, "06:00", "07:00")
                m_arr15MinBands(26) = New cReportTotals.cTimeBand(26, "06:15", "06:30", 13, "06:00", "06:30", 7, "06:00", "07:00")
                m_arr15MinBands(27) = New cReportTotals.cTimeBand(27, "06:30", "06:45", 14, "06:30", "07:00", 7, "06:00", "07:00")
                m_arr15MinBands(28) = New cReportTotals.cTimeBand(28, "06:45", "07:00", 14, "06:30", "07:00", 7, "06:00", "07:00")
                m_arr15MinBands(29) = New cReportTotals.cTimeBand(29, "07:00", "07:15", 15, "07:00", "07:30", 8, "07:00", "08:00")
                m_arr15MinBands(30) = New cReportTotals.cTimeBand(30, "07:15", "07:30", 15, "07:00", "07:30", 8, "07:00", "08:00")
                m_arr15MinBands(31) = New cReportTotals.cTimeBand(31, "07:30", "07:45", 16, "07:30", "08:00", 8, "07:00", "08:00")
                m_arr15MinBands(32) = New cReportTotals.cTimeBand(32, "07:45", "08:00", 16, "07:30", "08:00", 8, "07:00", "08:00")
                m_arr15MinBands(33) = New cReportTotals.cTimeBand(33, "08:00", "08:15", 17, "08:00", "08:30", 9, "08:00", "09:00")
                m_arr15MinBands(34) = New cReportTotals.cTimeBand(34, "08:15", "08:30", 17, "08:00", "08:30", 9, "08:00", "09:00")
                m_arr15MinBands(35) = New cReportTotals.cTimeBand(35, "08:30", "08:45", 18, "08:30", "09:00", 9, "08:00", "09:00")
                m_arr15MinBands(36) = New cReportTotals.cTimeBand(36, "08:45", "09:00", 18, "08:30", "09:00", 9, "08:00", "09:00")
                m_arr15MinBands(37) = New cReportTotals.cTimeBand(37, "09:00", "09:15", 19, "09:00", "09:30", 10, "09:00", "10:00")
                m_arr15MinBands(38) = New cReportTotals.cTimeBand(38, "09:15", "09:30", 19, "09:00", "09:30", 10, "09:00", "10:00")
                m_arr15MinBands(39) = New cReportTotals.cTimeBand(39, "09:30", "09:45", 20, "09:30", "10:00", 10, "09:00", "10:00")
                m_arr15MinBands(40) = New cReportTotals.cTimeBand(40, "09:45", "10:00", 20, "09:30", "10:00", 10, "09:00", "10:00")
                m_arr15MinBands(41) = New cReportTotals.cTimeBand(41, "10:00", "10:15", 21, "10:00", "10:30", 11, "10:00", "11:00")
                m_arr15MinBands(42) = New cReportTotals.cTimeBand(42, "10:15", "10:30", 21, "10:00", "10:30", 11, "10:00", "11:00")
                m_arr15MinBands(43) = New cReportTotals.cTimeBand(43, "10:30", "10:45", 22, "10:30", "11:00", 11, "10:00", "11:00")
                m_arr15MinBands(44) = New cReportTotals.cTimeBand(44, "10:45", "11:00", 22, "10:30", "11:00", 11, "10:00", "11:00")
                m_arr15MinBands(45) = New cReportTotals.cTimeBand(45, "11:00", "11:15", 23, "11:00", "11:30", 12, "11:00", "12:00")
                m_arr15MinBands(46) = New cReportTotals.cTimeBand(46, "11:15", "11:30", 23, "11:00", "11:30", 12, "11:00", "12:00")
                m_arr15MinBands(47) = New cReportTotals.cTimeBand(47, "11:30", "11:45", 24, "11:30", "12:00", 12, "11:00", "12:00")
                m_arr15MinBands(48) = New cReportTotals.cTimeBand(48, "11:45", "12:00", 24, "11:30", "12:00", 12, "11:00", "12:00")
                m_arr15MinBands(49) = New cReportTotals.cTimeBand(49, "12:00", "12:15", 25, "12:00", "12:30", 13, "12:00", "13:00")
                m_arr15MinBands(50) = New cReportTotals.cTimeBand(50, "12:15", "12:30", 25, "12:00", "12:30", 13, "12:00", "13:00")
                m_arr15MinBands(51) = New cReportTotals.cTimeBand(51, "12:30", "12:45", 26, "12:30", "13:00", 13, "12:00", "13:00")
                m_arr15MinBands(52) = New cReportTotals.cTimeBand(52, "12:45", "13:00", 26, "12:30", "13:00", 13, "12:00", "13:00")
                m_arr15MinBands(53) = New cReportTotals.cTimeBand(53, "13:00", "13:15", 27, "13:00", "13:30", 14, "13:00", "14:00")
                m_arr15MinBands(54) = New cReportTotals.cTimeBand(54, "13:15", "13:30", 27, "13:00", "13:30", 14, "13:00", "14:00")
                m_arr15MinBands(55) = New cReportTotals.cTimeBand(55, "13:30", "13:45", 28, "13:30", "14:00", 14, "13:00", "14:00")
                m_arr15MinBands(56) = New cReportTotals.cTimeBand(56, "13:45", "14:00", 28, "13:30", "14:00", 14, "13:00", "14:00")
                m_arr15MinBands(57) = New cReportTotals.cTimeBand(57, "14:00", "14:15", 29, "14:00", "14:30", 15, "14:00", "15:00")
                m_arr15MinBands(58) = New cReportTotals.cTimeBand(58, "14:15", "14:30", 29, "14:00", "14:30", 15, "14:00", "15:00")
                m_arr15MinBands(59) = New cReportTotals.cTimeBand(59, "14:30", "14:45", 30, "14:30", "15:00", 15, "14:00", "15:00")
                m_arr15MinBands(60) = New cReportTotals.cTimeBand(60, "14:45", "15:00", 30, "14:30", "15:00", 15, "14:00", "15:00")
                m_arr15MinBands(61) = New cReportTotals.cTimeBand(61, "15:00", "15:15", 31, "15:00", "15:30", 16, "15:00", "16:00")
                m_arr15MinBands(62) = New cReportTotals.cTimeBand(62, "15:15", "15:30", 31, "15:00", "15:30", 16, "15:00", "16:00")
                m_arr15MinBands(63) = New cReportTotals.cTimeBand(63, "15:30", "15:45", 32, "15:30", "16:00", 16, "15:00", "16:00")
                m_arr15MinBands(64) = New cReportTotals.cTimeBand(64, "15:45", "16:00", 32, "15:30", "16:00", 16, "15:00", "16:00")
                m_arr15MinBands(65) = New cReportTotals.cTimeBand(65, "16:00", "16:15", 33, "16:00", "16:30", 17, "16:00", "17:00")
                m_arr15MinBands(66) = New cReportTotals.cTimeBand(66, "16:15", "16:30", 33, "16:00", "16:30", 17, "16:00", "17:00")
                m_arr15MinBands(67) = New cReportTotals.cTimeBand(67, "16:30", "16:45", 34, "16:30", "17:00", 17, "16:00", "17:00")
                m_arr15MinBands(68) = New cReportTotals.cTimeBand(68, "16:45", "17:00", 34, "16:30", "17:00", 17, "16:00", "17:00")
                m_arr15MinBands(69) = New cReportTotals.cTimeBand(69, "17:00", "17:15", 35, "17:00", "17:30", 18, "17:00", "18:00")
                m_arr15MinBands(70) = New cReportTotals.cTimeBand(70, "17:15", "17:30", 35, "17:00", "17:30", 18, "17:00", "18:00")
                m_arr15MinBands(71) = New cReportTotals.cTimeBand(71, "17:30", "17:45", 36, "17:30", "18:00", 18, "17:00", "18:00")
                m_arr15MinBands(72) = New cReportTotals.cTimeBand(72, "17:45", "18:00", 36, "17:30", "18:00", 18, "17:00", "18:00")
                m_arr15MinBands(73) = New cReportTotals.cTimeBand(73, "18:00", "18:15", 37, "18:00", "18:30", 19, "18:00", "19:00")
                m_arr15MinBands(74) = New cReportTotals.cTimeBand(74, "18:15", "18:30", 37, "18:00", "18:30", 19, "18:00", "19:00")
                m_arr15MinBands(75) = New cReportTotals.cTimeBand(75, "18:30", "18:45", 38, "18:30", "19:00", 19, "18:00", "19:00")
                m_arr15MinBands(76) = New cReportTotals.cTimeBand(76, "18:45", "19:00", 38, "18:30", "19:00", 19, "18:00", "19:00")
                m_arr15MinBands(77) = New cReportTotals.cTimeBand(77, "19:00", "19:15", 39, "19:00", "19:30", 20, "19:00", "20:00")
                m_arr15MinBands(78) = New cReportTotals.cTimeBand(78, "19:15", "19:30", 39, "19:00", "19:30", 20, "19:00", "20:00")
                m_arr15MinBands(79) = New cReportTotals.cTimeBand(79, "19:30", "19:45", 40, "19:30", "20:00", 20, "19:00", "20:00")
                m_arr15MinBands(80) = New cReportTotals.cTimeBand(80, "19:45", "20:00", 40, "19:30", "20:00", 20, "19:00", "20:00")
                m_arr15MinBands(81) = New cReportTotals.cTimeBand(81, "20:00", "20:15", 41, "20:00", "20:30", 21, "20:00", "21:00")
                m_arr15MinBands(82) = New cReportTotals.cTimeBand(82, "20:15", "20:30", 41, "20:00", "20:30", 21, "20:00", "21:00")
                m_arr15MinBands(83) = New cReportTotals.cTimeBand(83, "20:30", "20:45", 42, "20:30", "21:00", 21, "20:00", "21:00")
                m_arr15MinBands(84) = New cReportTotals.cTimeBand(84, "20:45", "21:00", 42, "20:30", "21:00", 21, "20:00", "21:00")
                m_arr15MinBands(85) = New cReportTotals.cTimeBand(85, "21:00", "21:15", 43, "21:00", "21:30", 22, "21:00", "22:00")
                m_arr15MinBands(86) = New cReportTotals.cTimeBand(86, "21:15", "21:30", 43, "21:00", "21:30", 22, "21:00", "22:00")
                m_arr15MinBands(87) = New cReportTotals.cTimeBand(87, "21:30", "21:45", 44, "21:30", "22:00", 22, "21:00", "22:00")
                m_arr15MinBands(88) = New cReportTotals.cTimeBand(88, "21:45", "22:00", 44, "21:30", "22:00", 22, "21:00", "22:00")
                m_arr15MinBands(89) = New cReportTotals.cTimeBand(89, "22:00", "22:15", 45, "22:00", "22:30", 23, "22:00", "23:00")
                m_arr15MinBands(90) = New cReportTotals.cTimeBand(90, "22:15", "22:30", 45, "22:00", "22:30", 23, "22:00", "23:00")
                m_arr15MinBands(91) = New cReportTotals.cTimeBand(91, "22:30", "22:45", 46, "22:30", "23:00", 23, "22:00", "23:00")
                m_arr15MinBands(92) = New cReportTotals.cTimeBand(92, "22:45", "23:00", 46, "22:30", "23:00", 23, "22:00", "23:00")
                m_arr15MinBands(93) = New cReportTotals.cTimeBand(93, "23:00", "23:15", 47, "23:00", "23:30", 24, "23:00", "24:00")
                m_arr15MinBands(94) = New cReportTotals.cTimeBand(94, "23:15", "23:30", 47, "23:00", "23:30", 24, "23:00", "24:00")
                m_arr15MinBands(95) = New cReportTotals.cTimeBand(95, "23:30", "23:45", 48, "23:30", "24:00", 24, "23:00", "24:00")
                ' The last quarter, half and hour all end at "24:00" rather than "00:00", which
                ' keeps the parsed end time after the start time.
                m_arr15MinBands(96) = New cReportTotals.cTimeBand(96, "23:45", "24:00", 48, "23:30", "24:00", 24, "23:00", "24:00")

            End If
        End Sub
        ''' <summary>
        ''' Under 15-minute banding it indexes the array directly, so offset 0 returns the empty
        ''' slot's Nothing and offsets below 0 or above 96 raise an error. Under 30 or 60 minutes it
        ''' scans and returns the first, earliest quarter-hour whose offset at that width matches.
        ''' For example, 60-minute offset 9 returns slot 33 (08:00 - 08:15), whose
        ''' TimeString(e60Mins) is "08:00 - 09:00". No match, or any other banding value, returns
        ''' Nothing.
        ''' </summary>
        Default Public ReadOnly Property GetBand(ByVal lOffset As Long) As cReportTotals.cTimeBand
            Get
                Select Case m_eCurrentBanding
                    Case eBandIntervals.e15Mins : Return m_arr15MinBands(lOffset)
                    Case eBandIntervals.e30Mins
                        For Each objBand As cReportTotals.cTimeBand In m_arr15MinBands
                            If objBand Is Nothing Then Continue For
                            If objBand.m_i30MinBand = lOffset Then Return objBand
                        Next
                    Case eBandIntervals.e60Mins
                        For Each objBand As cReportTotals.cTimeBand In m_arr15MinBands
                            If objBand Is Nothing Then Continue For
                            If objBand.m_i60MinBand = lOffset Then Return objBand
                        Next
                End Select
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' These values are stored as ItemData by InitTimeZonesCombo and compared in GetBand and
        ''' cTimeBand.TimeString.
        ''' </summary>
        Public Enum eBandIntervals As Integer
            e15Mins = 0
            e30Mins = 1
            e60Mins = 2
        End Enum
    End Class
End Class
