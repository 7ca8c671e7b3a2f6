' Maps the PlayLinkAreas table. Each row holds an offset, a description, seating and capacity
' limits, a play duration, a booking window, a minimum booking quantity, a Flags1 word that gives
' whether bookings are allowed, and ten receipt text lines. The first constructor builds the
' field, program and index descriptions into shared collections, and every instance returns those
' same collections. Cache passes every row through UpdateCache into one shared Hashtable of
' cPlayLinkAreasRec keyed by Integer offset. FindCache and GetCache load it on first use, and
' RemoveCacheRec drops one entry. The list, program view and combo fillers each query offset and
' description ordered by offset, and skip rows whose offset is not positive.
Imports System.Windows.Forms
Imports System.Drawing
Imports CustomControl
Public Class cPlayLinkAreas : Inherits cRecordset

    ''' <summary>
    ''' Holds one area row apart from the recordset, so it can stay in the shared cache after the
    ''' recordset closes. Its fields are filled only by InitFromDataBase.
    ''' </summary>
    Public Class cPlayLinkAreasRec
        Public m_lID As Long
#Region "Fields"
        ''' <summary>
        ''' The offset, not m_lID, is the number the cache, the lists and the combo use to identify
        ''' an area.
        ''' </summary>
        Public m_iOffset As Integer
        Private m_szDescription As String
        Public m_iMaxSeatsPerTable As Integer
        Private m_iMaxTables As Integer
        Private m_iMaxCapacity As Integer
        Private m_iPlayDuration As Integer ' Mins
        Private m_iMaxBookingsPerSlot As Integer
        Private m_iFlags1 As Integer
        Private m_iBookingStartHour As Integer
        Private m_iBookingStartMin As Integer
        Private m_iBookingEndHour As Integer
        Private m_iBookingEndMin As Integer
        Private m_bAllowBookings As Boolean
        Private m_iMinBookingQty As Integer
        Private m_szReceiptText() As String

#End Region
#Region "Properties"
        ''' <summary>
        ''' Takes a 1-based line number, so ReceiptText(3) returns element 2, which was loaded from
        ''' column ReceiptText03. A number outside 1 to 10, or a line that was never loaded, gives
        ''' String.Empty rather than Nothing or an exception. Being the default property, it can be
        ''' read as rec(3).
        ''' </summary>
        Default Public ReadOnly Property ReceiptText(ByVal iLine As Integer) As String
            Get
                If iLine >= 1 And iLine <= 10 Then
                    If Not m_szReceiptText(iLine - 1) Is Nothing Then
                        ReceiptText = m_szReceiptText(iLine - 1)
                    Else
                        ReceiptText = String.Empty
                    End If
                Else
                    ReceiptText = String.Empty
                End If
            End Get
        End Property
        Public ReadOnly Property MinBookingQty() As Integer
            Get
                Return m_iMinBookingQty
            End Get
        End Property
        ''' <summary>
        ''' Nothing in this file sets this except the Flags1 decoding in InitFromDataBase, so it has
        ''' no setter.
        ''' </summary>
        Public ReadOnly Property AllowBookings() As Boolean
            Get
                Return m_bAllowBookings
            End Get
        End Property
        Public Property BookingStartHour() As Integer
            Get
                Return m_iBookingStartHour
            End Get
            Set(ByVal value As Integer)
                m_iBookingStartHour = value
            End Set
        End Property
        Public Property BookingStartMin() As Integer
            Get
                Return m_iBookingStartMin
            End Get
            Set(ByVal value As Integer)
                m_iBookingStartMin = value
            End Set
        End Property
        Public Property BookingEndHour() As Integer
            Get
                Return m_iBookingEndHour
            End Get
            Set(ByVal value As Integer)
                m_iBookingEndHour = value
            End Set
        End Property
        Public Property BookingEndMin() As Integer
            Get
                Return m_iBookingEndMin
            End Get
            Set(ByVal value As Integer)
                m_iBookingEndMin = value
            End Set
        End Property
        Public Property PlayDuration() As Integer
            Get
                Return m_iPlayDuration
            End Get
            Set(ByVal value As Integer)
                m_iPlayDuration = value
            End Set
        End Property
        Public Property MaxCapacity() As Integer
            Get
                Return m_iMaxCapacity
            End Get
            Set(ByVal value As Integer)
                m_iMaxCapacity = value
            End Set
        End Property
        Public Property MaxBookingsPerSlot() As Integer
            Get
                Return m_iMaxBookingsPerSlot
            End Get
            Set(ByVal value As Integer)
                m_iMaxBookingsPerSlot = value
            End Set
        End Property
        Public Property Description() As String
            Get
                ' A record that has never been loaded reads back an empty description rather than
                ' Nothing.
                If m_szDescription Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szDescription
                End If
            End Get
            Set(ByVal Value As String)
                m_szDescription = Value
            End Set
        End Property

#End Region
#Region "Methods"
        Public Sub New()
            ' Allocates the receipt array so ReceiptText can be indexed before InitFromDataBase
            ' runs. Lines that are not loaded read back as empty.
            ReDim m_szReceiptText(10)
        End Sub
        ''' <summary>
        ''' Copies the row the recordset is currently positioned on, reading each column by name, so
        ''' the caller must position dbRec on a row first. It overwrites every loaded field, which
        ''' lets UpdateCache refresh a cached object in place.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_iOffset = dbRec.IntValue("Offset")
            m_szDescription = dbRec.StringValue("Description")
            m_iMaxSeatsPerTable = dbRec.IntValue("MaxSeatsPerTable")
            m_iMaxTables = dbRec.IntValue("MaxTables")


            m_iPlayDuration = dbRec.IntValue("PlayDuration")
            m_iMaxCapacity = dbRec.IntValue("MaxCapacity")
            m_iMaxBookingsPerSlot = dbRec.IntValue("MaxBookingsPerSlot")
            m_iBookingStartHour = dbRec.IntValue("BookingStartHour")
            m_iBookingStartMin = dbRec.IntValue("BookingStartMin")
            m_iBookingEndHour = dbRec.IntValue("BookingEndHour")
            m_iBookingEndMin = dbRec.IntValue("BookingEndMin")
            m_iMinBookingQty = dbRec.IntValue("MinBookingQty")
            ' Flags1 is read as Long and handed to the shared ConvertDecimalToFlag together with
            ' m_bAllowBookings. m_bAllowBookings is assigned nowhere else, so AllowBookings
            ' depends on this call.
            Dim lFlags1 As Long = dbRec.LongValue("Flags1")
            ' Set Flags
            cRecordset.ConvertDecimalToFlag(lFlags1, m_bAllowBookings)

            m_szReceiptText(0) = dbRec.StringValue("ReceiptText01")
            m_szReceiptText(1) = dbRec.StringValue("ReceiptText02")
            m_szReceiptText(2) = dbRec.StringValue("ReceiptText03")
            m_szReceiptText(3) = dbRec.StringValue("ReceiptText04")
            m_szReceiptText(4) = dbRec.StringValue("ReceiptText05")
            m_szReceiptText(5) = dbRec.StringValue("ReceiptText06")
            m_szReceiptText(6) = dbRec.StringValue("ReceiptText07")
            m_szReceiptText(7) = dbRec.StringValue("ReceiptText08")
            m_szReceiptText(8) = dbRec.StringValue("ReceiptText09")
            m_szReceiptText(9) = dbRec.StringValue("ReceiptText10")
        End Sub
#End Region
    End Class

#Region "Fields"

    ''' <summary>
    ''' These are shared, so each block in New runs only while its collection is Nothing, and every
    ''' later instance reuses what the first one built.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared by all instances and maps an Integer offset to a cPlayLinkAreasRec. Nothing means not
    ''' yet loaded, which is what makes FindCache and GetCache start a full load.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
#End Region
#Region "Properties"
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

#End Region


#Region "Methods"

    Public Sub New()
        MyBase.New()
        TableName = "PlayLinkAreas"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            AddProg(cProgramItems.enumProgramOptions.ePlayLinkAreas, "PlayLink Areas", "frmPlayLinkAreas", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()

            ' The column names registered here are the same names that InitFromDataBase and the
            ' list fillers read by name.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "ID")
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "Offset")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("MaxSeatsPerTable", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxSeatsPerTable")
            AddField("MaxTables", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxTables")
            AddField("MaxCapacity", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxCapacity")

            AddField("PlayDuration", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PlayDuration")
            AddField("MaxBookingsPerSlot", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxBookingsPerSlot")
            AddField("BookingStartHour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BookingStartHour")
            AddField("BookingStartMin", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BookingStartMin")
            AddField("BookingEndHour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BookingEndHour")
            AddField("BookingEndMin", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BookingEndMin")
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flags1")
            AddField("MinBookingQty", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MinBookingQty")

            AddField("ReceiptText01", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText01")
            AddField("ReceiptText02", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText02")
            AddField("ReceiptText03", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText03")
            AddField("ReceiptText04", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText04")
            AddField("ReceiptText05", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText05")
            AddField("ReceiptText06", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText06")
            AddField("ReceiptText07", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText07")
            AddField("ReceiptText08", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText08")
            AddField("ReceiptText09", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText09")
            AddField("ReceiptText10", cFieldInfo.enumdbFieldType.nVarCharField, 0, 48, False, "ReceiptText10")


        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' A single-column index on Offset, the value that every lookup and list in this class
            ' is keyed on.
            Dim szarFields(0) As String
            szarFields(0) = "Offset"


            AddIndex(1, szarFields)
        End If
    End Sub
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        ' Deletes every row whose offset is zero or negative. UpdateCache and every list filler
        ' already ignore those rows.
        DeleteALL("Offset < 1")
    End Sub
    ''' <summary>
    ''' Converts the key to Integer before the lookup because the cache holds boxed Integer keys,
    ''' and a Hashtable will not match a boxed Long or a String with the same number. An empty key,
    ''' a Nothing key or a cache that has not been loaded does nothing. A non-numeric key makes CInt
    ''' throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim lOffset As Integer

        If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not m_Cache Is Nothing Then
            lOffset = CInt(szKey)
            If m_Cache.Contains(lOffset) Then
                m_Cache.Remove(lOffset)
            End If
        End If
    End Sub
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            ' Gives the current row's Offset as text, which is the form RemoveCacheRec converts
            ' back to an Integer key.
            Return Fields("Offset")
        End Get
    End Property
    ''' <summary>
    ''' Adds or refreshes the cache entry for the current row. For offset 5 with an existing entry,
    ''' that same object is reloaded in place, so references FindCache handed out earlier see the
    ''' new values. A new offset gets a fresh record, and rows with offset 0 or below are skipped.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim oRec As cPlayLinkAreasRec = Nothing
        Dim iOffset As Integer

        iOffset = IntValue("Offset")
        If iOffset > 0 Then
            If m_Cache Is Nothing Then
                m_Cache = New Hashtable
            End If
            If Not m_Cache Is Nothing Then
                If m_Cache.ContainsKey(iOffset) Then
                    oRec = m_Cache.Item(iOffset)
                Else
                    oRec = New cPlayLinkAreasRec
                    m_Cache.Add(iOffset, oRec)
                End If
                oRec.InitFromDataBase(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the cache on the first call, then returns a shallow copy of it. Callers can add or
    ''' remove keys without touching the shared cache, but the record objects inside are the same
    ''' instances.
    ''' </summary>
    Public Function GetCache() As Hashtable
        If m_Cache Is Nothing Then
            Cache()
        End If
        If Not m_Cache Is Nothing Then
            Return DirectCast(m_Cache.Clone(), Hashtable)
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Rebuilds the cache from every row in the table, clearing an existing Hashtable rather than
    ''' replacing it. Close runs whether or not Open succeeds. If Open fails, the cache is left
    ''' empty but not Nothing, so later FindCache calls do not try the load again.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * From " & Me.TableName, True) Then
            Do While Not Me.EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub
    ''' <summary>
    ''' Loads the cache on first use and returns the record for an offset, or Nothing when no row
    ''' has that offset. The key is an Integer, which matches how UpdateCache stores entries.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Integer) As cPlayLinkAreasRec
        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            Return CType(m_Cache(lOffset), cPlayLinkAreasRec)
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Fills the program list with the offset and description of each row. The filter text that
    ''' MakeFilter builds from the given field and value goes between the table name and ORDER BY.
    ''' ItemData holds the offset so a selection maps back to its row, and rows with a non-positive
    ''' offset are left out.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objItem As RoundedListview.RoundedListViewItem
        Dim szSql As String
        Dim szSortField As String
        Dim szFilterString As String

        objView.ClearItems()

        szFilterString = MakeFilter(szFilterField, szFilter)

        'Select
        szSortField = "Offset"
        szSql = "SELECT Offset,Description FROM " & Me.TableName & szFilterString & " ORDER BY " & szSortField
        If Me.Open(szSql, True) Then

            Do While Me.EOF = False
                If LongValue(szSortField) > 0 Then
                    objItem = New RoundedListview.RoundedListViewItem
                    objItem.SubItem(1, 1) = Fields(szSortField)
                    objItem.SubItem(2, 1) = Fields("Description")
                    objItem.ItemData = Fields(szSortField)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            Me.Close()
        End If
    End Sub


    ''' <summary>
    ''' Uses the same query and skip rule as the RoundedListview overload, but reads values through
    ''' LongValue and StringValue. It returns True whether or not the query opened.
    ''' </summary>
    Public Function InitListView(ByVal objView As ListBoxEx) As Boolean
        Dim objItem As listboxex.ListBoxExItem

        objView.Items.Clear()

        ' Select
        If Me.Open("SELECT Offset,Description FROM " & Me.TableName & " ORDER BY Offset", True) Then

            Do While Me.EOF = False
                If LongValue("Offset") > 0 Then
                    objItem = New listboxex.ListBoxExItem
                    objItem.SubItem(1, 1) = LongValue("Offset")
                    objItem.SubItem(2, 1) = StringValue("Description")
                    objItem.ItemData = LongValue("Offset")
                    objView.Items.Add(objItem)
                End If
                MoveNext()
            Loop
            Me.Close()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Works like the ListBoxEx overload, except that Close is called even when Open fails.
    ''' </summary>
    Public Function InitListView(ByVal objView As RoundedListview) As Boolean
        Dim objItem As RoundedListview.RoundedListViewItem
        Dim szSql As String

        szSql = "SELECT Offset,Description FROM " & Me.TableName

        szSql &= " ORDER BY Offset"

        ' Select
        If Me.Open(szSql, True) Then

            Do While Me.EOF = False
                If LongValue("Offset") > 0 Then
                    objItem = New RoundedListview.RoundedListViewItem
                    objItem.SubItem(1, 1) = LongValue("Offset")
                    objItem.SubItem(2, 1) = StringValue("Description")
                    objItem.ItemData = LongValue("Offset")
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop

        End If
        Me.Close()

        Return True
    End Function

    ''' <summary>
    ''' Sets up two columns, the first sized to fit the text "999", and fills the items between
    ''' BeginUpdate and EndUpdate so the combo redraws once.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        Dim objItem As ComboBoxExItem

        objCombo.AddCol(1, objCombo.GetCharWidth("999"))
        objCombo.AddCol(2, 400)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        ' Select
        If szNoneText.Length > 0 Then
            ' A non-empty szNoneText adds a leading item with offset 0, so a caller reading
            ' ItemData can treat 0 as no area chosen. An empty string adds no such item.
            objItem = New ComboBoxExItem
            objItem.SubItem(1) = 0
            objItem.SubItem(2) = szNoneText
            objItem.ItemData = 0
            objItem.ItemData2 = 0
            objCombo.Items.Add(objItem)
        End If

        If Me.Open("Select Offset,Description From " & Me.TableName & " ORDER BY Offset", True) Then

            Do While Me.EOF = False
                ' As in the other fillers, rows with offset 0 or below are not offered.
                If IntValue("Offset") > 0 Then

                    objItem = New ComboBoxExItem
                    objItem.SubItem(1) = IntValue("Offset")
                    objItem.SubItem(2) = Fields("Description")
                    objItem.ItemData = IntValue("Offset")
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Me.Close()

        objCombo.EndUpdate()
    End Sub

#End Region
End Class
