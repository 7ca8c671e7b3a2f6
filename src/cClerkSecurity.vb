' Maps the ClerkSecurity table onto the cRecordset base, fills combo, list and flag controls from
' it, and caches its rows for lookup. Each row holds a numeric security level, a description, four
' flag words, and keyboard, price and floor plan numbers. The constructor builds the shared field,
' program and index descriptions on first construction only, and the overridden FieldInfo,
' ProgramInfo and IndexInfo properties hand those shared collections back. A shared Hashtable
' keyed by Long security level holds one cClerkSecurityRec per row. Cache loads the whole table,
' UpdateCache refreshes one row and RemoveCacheRec drops one. FindCache, reached through
' GetClerkSecurity, loads the cache lazily and supplies built-in Engineer (-99) and Kiosk (-98)
' records when no row matches.
Imports System.Collections.Generic

Public Class cClerkSecurity
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance and filled only by the first constructor call, so every
    ''' cClerkSecurity reports the same field layout.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Program registration built once in New through AddProg and returned by ProgramInfo.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Index list built once in New, holding a single index on SecurityLevel, and returned by
    ''' IndexInfo.
    ''' </summary>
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
    ''' Fills a two-column combo with level number and description for every row in SecurityLevel
    ''' order, including level 0 and negative levels, which InitProgramView and InitListView skip.
    ''' ItemData holds the level so the caller can read the chosen level back. szNoneText must be a
    ''' string rather than Nothing because its Length is read; an empty string adds no placeholder.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        '--------------------------------------------------------------------------------
        ' Create list of fields in combo
        '--------------------------------------------------------------------------------
        Dim objitem As CustomControl.ComboBoxExItem

        ' Add columns
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 300)

        ' Add blank field
        If szNoneText.Length > 0 Then
            objitem = New CustomControl.ComboBoxExItem
            objitem(1) = 0
            objitem(2) = szNoneText
            objitem.ItemData = 0

            objCombo.Items.Add(objitem)
        End If

        ' TableName, set in New, keeps the query on this class's table.
        If Open("SELECT SecurityLevel,Description FROM " & TableName & " ORDER BY SecurityLevel", True) Then
            Do While Not EOF
                objitem = New CustomControl.ComboBoxExItem
                objitem(1) = Fields("SecurityLevel")
                objitem(2) = StringValue("Description")
                objitem.ItemData = Fields("SecurityLevel")

                objCombo.Items.Add(objitem)
                MoveNext()
            Loop
        End If

        ' Close is called whether or not Open succeeded.
        Close()
    End Sub

    ''' <summary>
    ''' Fills the program listview with level and description for each row that passes the filter
    ''' MakeFilter builds from szFilterField and szFilter. The filter text is appended directly
    ''' after the table name. lProgNo and szAppPath are not read here.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, _
                                         ByVal lProgNo As EposDatabase.cProgramItems.enumProgramOptions, _
                                         ByVal szFilterField As String, _
                                         ByVal szFilter As String, _
                                         ByVal szAppPath As String)

        '--------------------------------------------------------------------------------
        ' Initialise program listview
        '--------------------------------------------------------------------------------
        Dim objitem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szWhere As String = MakeFilter(szFilterField, szFilter)
        Dim szKeyField As String = "SecurityLevel"

        objView.ClearItems()

        If Open("SELECT SecurityLevel,Description FROM " & TableName & szWhere & " ORDER BY " & szKeyField, True) Then
            Do While Not EOF
                ' Rows with a SecurityLevel of 0 or below are read but not shown.
                If Fields(szKeyField) > 0 Then
                    objitem = New CustomControl.RoundedListview.RoundedListViewItem
                    objitem.Item(1, 1) = Fields(szKeyField)
                    objitem.Item(2, 1) = StringValue("Description")
                    objitem.ItemData = Fields(szKeyField)

                    objView.AddItem(objitem)
                End If

                MoveNext()
            Loop

            ' Close runs only when Open succeeded, unlike in InitCombo.
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Loads the list box with every level above 0, naming ClerkSecurity directly rather than
    ''' through TableName. It returns True whether or not Open succeeded or any row was added.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        '--------------------------------------------------------------------------------
        ' Add Records to view list
        '--------------------------------------------------------------------------------
        Dim objitem As CustomControl.ListBoxEx.ListBoxExItem

        objView.Items.Clear()

        If Open("SELECT SecurityLevel,Description FROM ClerkSecurity ORDER BY SecurityLevel", False) Then
            Do While Not EOF
                If Fields("SecurityLevel") > 0 Then
                    objitem = New CustomControl.ListBoxEx.ListBoxExItem
                    objitem.Item(1, 1) = Fields("SecurityLevel")
                    objitem.Item(2, 1) = StringValue("Description")
                    objitem.ItemData = Fields("SecurityLevel")

                    objView.Items.Add(objitem)
                End If

                MoveNext()
            Loop

            Close()
        End If

        Return True
    End Function


    ''' <summary>
    ''' Sets this instance's TableName, then builds each shared description only while it is still
    ''' Nothing. The AddProg, AddField and AddIndex calls therefore run on the first construction
    ''' only, and later instances reuse the same collections.
    ''' </summary>
    Public Sub New()

        TableName = "ClerkSecurity"

        '--------------------------------------------------------------------------------
        ' Initialise Program Info
        '--------------------------------------------------------------------------------
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            AddProg(cProgramItems.enumProgramOptions.eClerkSecurity, _
                    "Clerk Security", _
                    "frmClerkSecurity", _
                    CLng(99), _
                    True, _
                    False, _
                    True, _
                    True, _
                    False, _
                    True, _
                    True, _
                    False, _
                    String.Empty, _
                    True, _
                    String.Empty)
        End If

        '--------------------------------------------------------------------------------
        ' Intialise Field Info
        '--------------------------------------------------------------------------------
        If m_FieldInfo Is Nothing Then
            ' Fields are described in table order. Description is the only text field, sized 40,
            ' and the rest are numeric or the ID key field sized 6. SecurityLevel is the only one
            ' passed True in the fifth argument.
            m_FieldInfo = New cCollection

            ' ID
            AddField("ID", _
                     cFieldInfo.enumdbFieldType.KeyField, _
                     0, _
                     6, _
                     False, _
                     String.Empty)

            ' Security Level
            AddField("SecurityLevel", _
                     cFieldInfo.enumdbFieldType.NumericField, _
                     0, _
                     6, _
                     True, _
                     "SecurityLevel")

            ' Description
            AddField("Description", _
                     cFieldInfo.enumdbFieldType.nVarCharField, _
                     0, _
                     40, _
                     False, _
                     "Description")

            ' Flags1
            AddField("Flags1", _
                     cFieldInfo.enumdbFieldType.NumericField, _
                     0, _
                     6, _
                     False, _
                     "Flags1")

            ' Keyboard Level
            AddField("KeyboardLevel", _
                     cFieldInfo.enumdbFieldType.NumericField, _
                     0, _
                     6, _
                     False, _
                     "KeyboardLevel")

            ' Flags2
            AddField("Flags2", _
                     cFieldInfo.enumdbFieldType.NumericField, _
                     0, _
                     6, _
                     False, _
                     "Flags2")

            ' Price Level
            AddField("PriceLevel", _
                     cFieldInfo.enumdbFieldType.NumericField, _
                     0, _
                     6, _
                     False, _
                     "PriceLevel")

            ' Floor Plan
            AddField("FloorPlan", _
                     cFieldInfo.enumdbFieldType.NumericField, _
                     0, _
                     6, _
                     False, _
                     "FloorPlan")

            ' Flags3
            AddField("Flags3", _
                     cFieldInfo.enumdbFieldType.NumericField, _
                     0, _
                     6, _
                     False, _
                     "Flags3")

            ' Flags4
            AddField("Flags4", _
                     cFieldInfo.enumdbFieldType.NumericField, _
                     0, _
                     6, _
                     False, _
                     "Flags4")
        End If

        '--------------------------------------------------------------------------------
        ' Initialise Index info
        '--------------------------------------------------------------------------------
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' Starts as an empty array and is then redimensioned to one slot, so the index is
            ' built on SecurityLevel alone.
            Dim szFields(-1) As String

            ReDim szFields(0)

            ' Security Level
            szFields(0) = "SecurityLevel"
            ' Index 1 covers SecurityLevel, the column every query here orders by and the cache is
            ' keyed on.
            AddIndex(1, szFields, False)
        End If
    End Sub

    ''' <summary>
    ''' Clears the flag control, then labels positions of the named flag word. Flags1 to Flags3 get
    ''' labels 1 to 16, and Flags4 gets 1 to 15, leaving its position 16 unlabelled. Any other field
    ''' name leaves the control cleared with no labels.
    ''' </summary>
    Public Sub InitFlagDescriptions(ByVal szField As String, ByVal objControl As CustomControl.FlagsControl)
        '--------------------------------------------------------------------------------
        ' Initialise flag descriptions based on the field passed in
        '--------------------------------------------------------------------------------
        objControl.ClearFlagDescriptions()
        Select Case szField
            Case "Flags1"
                ' 1
                objControl.FlagText(1) = "Allowed Sales Mode"
                objControl.FlagText(2) = "Allowed Program Mode"

                ' 2
                objControl.FlagText(3) = "Allowed Reports Mode"
                objControl.FlagText(4) = "Allowed Exit Application"
                objControl.FlagText(5) = "Allowed Error Correct"
                objControl.FlagText(6) = "Allowed Refund"

                objControl.FlagText(7) = "Allow Error Correct All Items"
                objControl.FlagText(8) = "Allow Error Correct Stored Items"
                objControl.FlagText(9) = "Allow Zero Balance Transaction"
                objControl.FlagText(10) = "Menu SignOn Loads Sales Mode"

                objControl.FlagText(11) = "Allow Error Correct Service Charge"
                objControl.FlagText(12) = "Clerk Logon Loads Table Plan"
                objControl.FlagText(13) = "Lock Clerks To Tables"
                objControl.FlagText(14) = "Lock Clerks To Tabs"

                objControl.FlagText(15) = "Allow Error Correct After SubTotal"
                objControl.FlagText(16) = "Allow Max Qty/Covers Override"
            Case "Flags2"
                ' 1
                objControl.FlagText(1) = "Logoff Clerk After Sale"
                objControl.FlagText(2) = "Compulsory Table Covers"
                objControl.FlagText(3) = "Compulsory Tables"
                objControl.FlagText(4) = "Compulsory Tab Covers"

                ' 2
                objControl.FlagText(5) = "Compulsory Seating Area On Tables"
                objControl.FlagText(6) = "Transfer To Table or Tab Store Sends"
                objControl.FlagText(7) = "Compulsory Clerk Covers"
                objControl.FlagText(8) = "Compulsory Bill Numbers On Clerks"

                objControl.FlagText(9) = "Compulsory Bill Numbers On Tables"
                objControl.FlagText(10) = "Compulsory Bill Numbers On Tabs"
                objControl.FlagText(11) = "Compulsory Track Number On Clerks"
                objControl.FlagText(12) = "Compulsory Track Number On Tables"

                objControl.FlagText(13) = "Compulsory Track Number On Tabs"
                objControl.FlagText(14) = "Allowed To Open Any Table In Any Area"
                objControl.FlagText(15) = "Allowed To Select Local Mode"
                objControl.FlagText(16) = "Pin Entry Logon Disabled"
            Case "Flags3"
                ' 1
                objControl.FlagText(1) = "Compulsory Track Name On Clerks"
                objControl.FlagText(2) = "Compulsory Track Name On Tables"
                objControl.FlagText(3) = "Compulsory Track Name On Tabs"
                objControl.FlagText(4) = "Disable Table To Table Merge / Transfer"

                ' 2
                objControl.FlagText(5) = "Allow Increase Track Spend Limit"
                objControl.FlagText(6) = "Prohibit Other Levels Allocating Sign On"
                objControl.FlagText(7) = "Show ShutDown On Main Page"
                objControl.FlagText(8) = "ClockOn ClockOff Only"

                objControl.FlagText(9) = "Override ErrorCorrect Seconds Restriction"
                objControl.FlagText(10) = "Compulsory Seating Area On Clerks"
                objControl.FlagText(11) = "Compulsory Seating Area On Tabs"
                objControl.FlagText(12) = "Override MinMax Media Tender Value"

                objControl.FlagText(13) = "Allow Negative Sale"
                objControl.FlagText(14) = "Allow Kiosk Management"
                objControl.FlagText(15) = "Allow EFT Bill Release"
                objControl.FlagText(16) = "Ignore Terminal Restriction"
            Case "Flags4"
                ' 1
                objControl.FlagText(1) = "Allow Unlock Terminal"
                objControl.FlagText(2) = "Allow Reports With Open Tracks"
                objControl.FlagText(3) = "Compulsory PagerNo On Clerks"
                objControl.FlagText(4) = "Compulsory PagerNo On Tables"

                ' 2
                objControl.FlagText(5) = "Compulsory PagerNo On Tabs"
                objControl.FlagText(6) = "Allow ByPass Critical Error"
                objControl.FlagText(7) = "Compulsory MobileNo On Clerks"
                objControl.FlagText(8) = "Compulsory MobileNo On Tables"

                objControl.FlagText(9) = "Compulsory MobileNo On Tabs"
                objControl.FlagText(10) = "Store Send Does Not Logoff Clerk"
                objControl.FlagText(11) = "Allow Adjustment Override"
                objControl.FlagText(12) = "Authorise Breaks"

                objControl.FlagText(13) = "Override Employee Balance"
                objControl.FlagText(14) = "Override Rooms Credit Limit"
                objControl.FlagText(15) = "Override Deposit Day Restrictions"

        End Select

    End Sub

    ''' <summary>
    ''' Seeds a default level 1 row when this recordset reports no records, so an empty table gets
    ''' one usable level. The work is done through a separate cClerkSecurity instance, leaving this
    ''' instance's recordset as it was.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        '--------------------------------------------------------------------------------
        ' Initialise Static entries
        '--------------------------------------------------------------------------------
        Dim objCSec As cClerkSecurity

        If RecordCount = 0 Then
            ' Add static entrys for clerk security level 1
            objCSec = New cClerkSecurity

            ' Find stops a second level 1 row from being added. Only SecurityLevel, Description,
            ' Flags1, Flags2 and KeyboardLevel are set; the other fields keep whatever AddNew
            ' gives them.
            If Not objCSec.Find("SecurityLevel=1", False) Then
                objCSec.AddNew()
                objCSec.Fields("SecurityLevel") = 1
                objCSec.Fields("Description") = "Level 1"
                objCSec.Fields("Flags1") = 255
                objCSec.Fields("Flags2") = 255
                objCSec.Fields("KeyboardLevel") = 1
                objCSec.Update()
            End If

            ' Closed whether or not a row was added.
            objCSec.Close()
        End If

    End Sub

    '--------------------------------------------------------------------------------
    ' Support for caching security levels
    '-----------------------------------------------------
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Drops one level from the shared cache. szKey is the text form produced by CacheKey and is
    ''' converted to Long before lookup because entries are stored under boxed Long keys. A
    ''' Hashtable would not match the string "3" or an Integer 3 against a Long 3. A Nothing or
    ''' empty key, or a cache not yet built, does nothing, and a non-numeric key makes CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        '--------------------------------------------------------------------------------
        ' Remove this cached security level
        '-----------------------------------------------------
        If Not szKey Is Nothing Then
            If szKey.Length > 0 Then
                If Not m_Cache Is Nothing Then
                    Dim lSecurityLevel As Long = CLng(szKey)
                    If m_Cache.Contains(lSecurityLevel) Then
                        m_Cache.Remove(lSecurityLevel)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Text form of SecurityLevel, the value RemoveCacheRec converts back to Long.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        '--------------------------------------------------------------------------------
        ' Return unique cach key
        '-----------------------------------------------------
        Get
            Return Fields("SecurityLevel")
        End Get
    End Property

    ''' <summary>
    ''' Stores the row the recordset is positioned on under its Long SecurityLevel, creating the
    ''' cache if needed. An existing cClerkSecurityRec for that level is refreshed in place by
    ''' InitFromDatabase rather than replaced, so callers already holding it from FindCache see the
    ''' new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        '--------------------------------------------------------------------------------
        ' Update cache with current record
        '-----------------------------------------------------
        Dim objSec As cClerkSecurityRec
        Dim lSecurityLevel As Long = LongValue("SecurityLevel")


        ' Create cache if it does'nt exist
        If m_Cache Is Nothing Then m_Cache = New Hashtable

        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(lSecurityLevel) Then
                objSec = m_Cache.Item(lSecurityLevel)
            Else
                objSec = New cClerkSecurityRec
                m_Cache.Add(lSecurityLevel, objSec)
            End If
            objSec.InitFromDatabase(Me)

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from every ClerkSecurity row. An existing Hashtable is cleared, not
    ''' replaced, and then UpdateCache runs once per row while the recordset sits on it. If Open
    ''' fails, the cache is left empty but not Nothing, so FindCache will not try to load it again.
    ''' </summary>
    Public Overrides Sub Cache()
        '--------------------------------------------------------------------------------
        ' Initialise cache
        '-----------------------------------------------------
        Dim szSQL As String = "Select * from ClerkSecurity order by SecurityLevel"

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open(szSQL, True) Then
            Do While Not EOF
                UpdateCache()

                MoveNext()
            Loop
        End If
        ' Runs whether or not Open succeeded.
        Close()


    End Sub

    ''' <summary>
    ''' Resolves a clerk to a security record. The level comes from the clerk record for the given
    ''' ECR, and only -99, -98 and positive levels are looked up. A Nothing clerk, level 0 or any
    ''' other negative level returns Nothing, so callers must handle a missing record. For example,
    ''' a clerk at level 3 gets the cached level 3 record, or Nothing if no level 3 row was loaded.
    ''' </summary>
    Public Function GetClerkSecurity(ByVal objClerkRec As cClerkRec, _
                                        ByVal objEcrRec As cECRRec) As cClerkSecurityRec
        '--------------------------------------------------------------------------------
        ' Given a clerk return the appropriate security record
        '-----------------------------------------------------
        Dim lSecurityLevel As Long
        Dim objSec As cClerkSecurityRec = Nothing

        If Not objClerkRec Is Nothing Then
            lSecurityLevel = objClerkRec.SecurityLevel(objEcrRec)
            Select Case lSecurityLevel
                ' -99 and -98 need their own cases because Case Else passes only positive levels
                ' to FindCache.
                Case -99
                    Return FindCache(lSecurityLevel)

                Case -98
                    Return FindCache(lSecurityLevel)

                Case Else
                    If lSecurityLevel > 0 Then
                        Return FindCache(lSecurityLevel)
                    End If
            End Select
        End If

        Return objSec
    End Function

    ''' <summary>
    ''' Returns the cached record for a level, loading the cache on first use. A cached row wins
    ''' even for -99 or -98. Otherwise -99 yields a built-in Engineer record and -98 a built-in
    ''' Kiosk record, each built new on every call and never added to the cache, so changes made to
    ''' them are not kept. Any other unmatched level returns Nothing.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Int64) As cClerkSecurityRec
        '--------------------------------------------------------------------------------
        ' Search cache for security level
        '-----------------------------------------------------
        If m_Cache Is Nothing Then Cache()

        ' lOffset is Int64, the same type as the Long keys UpdateCache stores, so the boxed values
        ' compare equal.
        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache.Item(lOffset)
        End If

        If lOffset = -99 Then

            ' Always return the Engineer Security Level
            Dim objSecurity As New cClerkSecurityRec
            ' The Engineer record turns on every permission flag assigned below, sets keyboard,
            ' price and floor plan to 0, and stores -99 as its level.
            objSecurity.m_bAllowedErrorCorrect = True
            objSecurity.m_bAllowedErrorCorrectAllItems = True
            objSecurity.m_bAllowedProgramExit = True
            objSecurity.m_bAllowedProgramMode = True
            objSecurity.m_bAllowedRefund = True
            objSecurity.m_bAllowedReportMode = True
            objSecurity.m_bAllowedSalesMode = True
            objSecurity.m_bAllowErrorCorrectStoredItems = True
            objSecurity.m_bLogoffClerkAfterSale = True
            objSecurity.m_bAllowedToOpenAnyTableInAnyArea = True
            objSecurity.m_bAllowRoomsCreditLimitOverride = True
            objSecurity.m_bOverrideDepositDayRestrictions = True
            objSecurity.m_lFloorPlan = 0
            objSecurity.m_lKeyboardLevel = 0
            objSecurity.m_lPriceLevel = 0
            objSecurity.m_szDescription = "Engineer"
            objSecurity.m_lSecurityLevel = lOffset
            objSecurity.m_bAllowedToSelectLocalMode = True
            objSecurity.m_bAllowErrorCorrectAfterSubTotal = True
            objSecurity.m_bAllowErrorCorrectServiceCharge = True
            objSecurity.m_bAllowErrorCorrectStoredItems = True
            objSecurity.m_bAllowZeroBalanceSale = True
            objSecurity.m_bAllowMaxQtyCoversOverride = True
            objSecurity.m_bAllowincreaseTrackSpendLimit = True
            objSecurity.m_bShowShutDownOnMainPage = True
            objSecurity.m_bOverrideErrorCorrectSecondsRestriction = True
            objSecurity.m_bAllowKioskManagement = True
            objSecurity.m_bAllowEftBillRelease = True
            objSecurity.m_bIgnoreTerminalRestriction = True
            objSecurity.m_bAllowUnlockTerminal = True
            objSecurity.m_bAllowNegativeSale = True
            objSecurity.m_bAllowReportsWithOpenTracks = True

            Return objSecurity
        ElseIf lOffset = -98 Then
            ' Always return the Kiosk Security Level 
            Dim objSecurity As New cClerkSecurityRec
            ' Kiosk sets most of the Engineer permissions but turns kiosk management off. It
            ' leaves EFT bill release, negative sale, reports with open tracks, rooms credit limit
            ' override and deposit day override at the values a new cClerkSecurityRec starts with.
            objSecurity.m_bAllowedErrorCorrect = True
            objSecurity.m_bAllowedErrorCorrectAllItems = True
            objSecurity.m_bAllowedProgramExit = True
            objSecurity.m_bAllowedProgramMode = True
            objSecurity.m_bAllowedRefund = True
            objSecurity.m_bAllowedReportMode = True
            objSecurity.m_bAllowedSalesMode = True
            objSecurity.m_bAllowErrorCorrectStoredItems = True
            objSecurity.m_bLogoffClerkAfterSale = True
            objSecurity.m_bAllowedToOpenAnyTableInAnyArea = True
            objSecurity.m_lFloorPlan = 0
            objSecurity.m_lKeyboardLevel = 0
            objSecurity.m_lPriceLevel = 0
            objSecurity.m_szDescription = "Kiosk"
            objSecurity.m_lSecurityLevel = lOffset
            objSecurity.m_bAllowedToSelectLocalMode = True
            objSecurity.m_bAllowErrorCorrectAfterSubTotal = True
            objSecurity.m_bAllowErrorCorrectServiceCharge = True
            objSecurity.m_bAllowErrorCorrectStoredItems = True
            objSecurity.m_bAllowZeroBalanceSale = True
            objSecurity.m_bAllowMaxQtyCoversOverride = True
            objSecurity.m_bAllowincreaseTrackSpendLimit = True
            objSecurity.m_bShowShutDownOnMainPage = True
            objSecurity.m_bOverrideErrorCorrectSecondsRestriction = True
            objSecurity.m_bAllowKioskManagement = False
            objSecurity.m_bIgnoreTerminalRestriction = True
            objSecurity.m_bAllowUnlockTerminal = True
            Return objSecurity
        Else
            ' Reached for a level with no cached row and no built-in record.
            Return Nothing
        End If
    End Function
End Class
