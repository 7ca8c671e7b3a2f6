Imports EposDatabase.cFunctions
Imports EposDatabase.FunctionFlags

''' <summary>
''' Function key table. Static definitions of every key are built once per process by the first
''' instance and shared by all later ones. Each instance also works its own recordset on the
''' Functions table and shares one row cache.
''' </summary>
Public Class cFunctions : Inherits cRecordSet
    ''' <summary>
    ''' Shared column layout for the Functions table, returned by FieldInfo. It stays Nothing until
    ''' the first cFunctions is constructed. From then on every instance returns this same
    ''' collection, so a change made through one instance's FieldInfo is seen by all of them.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Shared program-entry list returned by ProgramInfo. The constructor creates it on first use
    ''' and adds one entry through AddProg. Later constructions find it is not Nothing and leave it
    ''' untouched.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Shared index list returned by IndexInfo. The constructor creates it once with a single entry
    ''' over FunctionNo, the same column the cache is keyed on.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection
#Region "Properties"
    ''' <summary>
    ''' Returns the shared collection itself, not a copy. A caller that adds to it changes the index
    ''' list of every instance in the process.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    ''' <summary>
    ''' Like IndexInfo, this hands back the shared collection. It can only be read through an
    ''' instance, and every instance has already run the constructor that fills it, so it is never
    ''' Nothing here.
    ''' </summary>
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    ''' <summary>
    ''' Gives the column list built by AddField in the constructor. The order of those AddField
    ''' calls is the order of entries in this collection.
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
#End Region
#Region "Functions"
    ' Set up the functions and the stuff about them now.
    Private Shared m_arrFunctions As cCollection = Nothing
    ''' <summary>
    ''' Cache of table rows keyed by FunctionNo as a boxed Long, with a cFunctionsRec as the value.
    ''' Keys must be Long to match: a boxed Integer 5 is not equal to a boxed Long 5, so it would
    ''' miss.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
    ''' <summary>
    ''' For page n the value is n + 3, so Page 1 is 4 and Page 20 is 23. The InitPageKeys lists use
    ''' these numbers and never offer eNone.
    ''' </summary>
    Public Enum ePageKeys
        ''' <summary>
        ''' Zero is the value any unset ePageKeys variable or field holds. None of the three
        ''' page-key list builders offers it, so a stored 0 matches no entry in those lists.
        ''' </summary>
        eNone = 0
        ''' <summary>
        ''' The three navigation keys take 1 to 3, which is why page numbers start at 4 and page n
        ''' sits at n + 3.
        ''' </summary>
        eNextPage = 1
        ePrevPage = 2
        eFirstPage = 3
        ''' <summary>
        ''' ePage01 is 4, and each later page adds one, so ePage10 is 13. The hand-typed Text values
        ''' in the ListView InitPageKeys must keep in step with these numbers.
        ''' </summary>
        ePage01 = 4
        ePage02 = 5
        ePage03 = 6
        ePage04 = 7
        ePage05 = 8
        ePage06 = 9
        ePage07 = 10
        ePage08 = 11
        ePage09 = 12
        ePage10 = 13
        ePage11 = 14
        ePage12 = 15
        ePage13 = 16
        ePage14 = 17
        ePage15 = 18
        ePage16 = 19
        ePage17 = 20
        ePage18 = 21
        ePage19 = 22
        ePage20 = 23
    End Enum
    ''' <summary>
    ''' No member has value 1. Members after PayMentScreen count on from 2, so TablePlan is 3,
    ''' Reports 4, Programming 7, KioskMode 9 and MainMenuScreen 10. Inserting a member shifts the
    ''' values of every implicit member after it.
    ''' </summary>
    Public Enum ScreenType
        ''' <summary>
        ''' Zero, so an unset ScreenType selects the main-screen flag in both InitListView versions.
        ''' </summary>
        MainScreen = 0
        ''' <summary>
        ''' Set to 2 explicitly. Every member after it takes its number by counting on from here.
        ''' </summary>
        PayMentScreen = 2
        TablePlan
        Reports
        CondimentScreen
        ''' <summary>
        ''' QuickService is 5 by implicit counting. Both InitListView versions filter it with the
        ''' main-screen flag rather than with a flag of its own.
        ''' </summary>
        QuickService
        Programming
        ''' <summary>
        ''' HandHeldMainScreen is 8. The ListBoxEx InitListView filters it by the main-screen flag,
        ''' but the ListView version has no case for it and lists every row that has a definition.
        ''' </summary>
        HandHeldMainScreen
        KioskMode
        ''' <summary>
        ''' MainMenuScreen is 10 and has no case in either InitListView, so both list every defined
        ''' row for it. The same Case Else catches a cast 1, a value no member holds.
        ''' </summary>
        MainMenuScreen
    End Enum

    ''' <summary>
    ''' Numbers here are written to FunctionNo and FunctionType and read back through casts, so an
    ''' existing member must keep its number. Numbers with no member (18, 20, 21, 23, 25 and others)
    ''' have no definition. For example, casting 18 gives a value whose ToString is "18", which
    ''' matches no key in m_arrFunctions, so lookups return Nothing and the lists skip that row.
    ''' </summary>
    Public Enum FunctionKey
        ''' <summary>
        ''' None has no AddFunction call, so GetFunction(FunctionKey.None) and a row with
        ''' FunctionType 0 find no definition. InitListView then skips such a row, and
        ''' MustBeSignedOn gives False for it.
        ''' </summary>
        None = 0
        ''' <summary>
        ''' ClerkLogon is the first definition added. It sits at index 0 of m_arrFunctions and is
        ''' the first row AddFunctionsAfterClear puts back.
        ''' </summary>
        ClerkLogon = 1
        ''' <summary>
        ''' Digit keys run two above their digit: key_0 is 2 and key_9 is 11, so the seeded row for
        ''' the digit 5 has FunctionNo 7.
        ''' </summary>
        key_0 = 2
        key_1 = 3
        key_2 = 4
        key_3 = 5
        key_4 = 6
        key_5 = 7
        key_6 = 8
        key_7 = 9
        key_8 = 10
        key_9 = 11
        Clear = 12
        ExitCurrentMode = 13
        OpenTable = 14
        StoreTableorTab = 15
        ErrorCorrect = 16
        ''' <summary>
        ''' Refund is 17 and the next member, Loyalty, is 19, so a FunctionType of 18 finds no
        ''' definition.
        ''' </summary>
        Refund = 17
        Loyalty = 19
        ''' <summary>
        ''' 20 and 21 have no member. A row carrying either is dropped by both InitListView
        ''' versions, because the type's name is just its digits.
        ''' </summary>
        EcrStatusView = 22
        PaymentScreen = 24
        TablePlanNextLevel = 26
        TablePlanPrevLevel = 27
        TablePlan = 28
        PrintBill = 29
        BillNumber = 30
        SeatView = 31
        CondListPrev = 32
        CondListNext = 33
        Covers = 34
        QuickKPSend = 35
        Comp = 36
        ''' <summary>
        ''' 38 has no member, between CondListOK 37 and SeatingArea 39.
        ''' </summary>
        CondListOK = 37
        SeatingArea = 39
        TransactionName = 40
        SplitBill = 41
        ''' <summary>
        ''' NoSale jumps to 50, leaving 42 to 49 without members.
        ''' </summary>
        NoSale = 50
        key_00 = 51
        SetMagCard_DallasKey = 52
        HomeKeyboard = 53
        ReceiptOnOff = 54
        SuspendSale = 55
        ResumeSale = 56
        EnableItem = 60
        DisableItem = 61
        SetPluStockQty = 62
        Keyboard_Back = 63
        DutchPrintBill = 64
        ReOrderItems = 65
        PriceOveride = 66
        SetExchangeRates = 67
        ''' <summary>
        ''' PresetTender is 76, so 68 to 75 carry no definition.
        ''' </summary>
        PresetTender = 76
        IntelligentMedia = 77
        PriceCheck = 78
        PluSearch = 79
        PrintReceipt = 80
        PluShift = 81
        LaunchApplication = 82
        PluInfo = 83
        TALogonLogoff = 84
        EnterCashDec = 85
        ViewReceipts = 86
        PriceLevelChange = 87
        ShutDownPC = 88
        ''' <summary>
        ''' 89 has no member, between ShutDownPC 88 and EnterCashLift 90.
        ''' </summary>
        EnterCashLift = 90
        PrintReport = 91
        Tips = 92
        NoServiceCharge = 93
        Web = 94
        BillRelease = 95
        OpenTab = 96
        CheckLoyaltyPoints = 97
        PrintReceiptWithTemplate = 98
        SendGraphicLogo = 99
        ClearAllSalesData = 100
        ClearAllTracks = 101
        DeleteAllPlus = 102
        ResetTrackLocks = 103
        EnterPaymentCode = 104
        BackupProgram = 105
        RestoreProgram = 106
        UpdateSoftware = 107
        InitIRC = 108
        MakeBackupAMaster = 109
        RecallTransaction = 110
        RedeemReceiptVoucher = 111
        MoveTable = 112
        AllocateBiometricDevice = 113
        CheckGiftCardBalance = 114
        VoidTransaction = 115
        SellOneOfEachPLU = 116
        SendAllSalesToRenvaDex = 117
        BusinessSheet = 118
        ViewTracks = 119
        QuickTicketPrint = 120
        TransferClerkLock = 121
        IntervalDrinks = 122
        TrackNumber = 123
        EditTablePlan = 124
        EditPlu = 125
        CommidaSendOffLineTxn = 126
        CommidaReport = 127
        CommidaStayOffline = 128
        CommidaUpdateApp = 129
        ChangePrintGroup = 130
        OnAccount = 131
        PaidOut = 132
        TablePlanLevel = 133
        WorldPayReport = 134
        WorldPayConfig = 135
        PluDisabledReport = 136
        PluStockQtyReport = 137
        PaperFeed = 138
        SendProgramToRenvaDex = 139
        ManualBarcodeEntry = 140
        LockTerminal = 141
        HoldTable = 142
        EndOfSession = 143
        PelviVioEndOfSession = 144
        PelviVioEndOfDay = 145
        TrackInfo = 146
        TableFoodWaitingTime = 147
        PrintProgram = 148
        ChangeQuickSerivceLayout = 149
        EFTBillLodging = 150
        PrintSpooler = 151
        TrackSpendLimit = 152
        CaptureCreditCardDetails = 153
        ReceiptHistory = 154
        GetRenvaDexTillUpdates = 155
        KVRedirect = 156
        KPRedirect = 157
        EnterFloatAmount = 158
        AddGiftCard = 159
        AddBarcode = 160
        ChangeDefaultKeyboard = 161
        EditTerminalConfig = 162
        AllocateClerkSettings = 163
        PrintStockCount = 164
        EnterWastage = 165
        BackupSQLDatabase = 166
        MinimizeApp = 167
        SetDateAndTime = 168
        EMailReport = 169
        PreBookedTransaction = 170
        ManualPLUEntry = 171
        LoyaltyCustomerSearch = 172
        UseVoucher = 173
        JoinTables = 174
        RestartPC = 175
        EditSeatingAreaPrinterRedirect = 176
        CustomerValidation = 177
        PaidIn = 178
        RedeemWebVoucher = 179
        StoreToNextTableOrTab = 180
        ''' <summary>
        ''' HoldResume is 182. 181 has no member, so a row typed 181 is treated as undefined
        ''' everywhere in this class.
        ''' </summary>
        HoldResume = 182
        CheckRoomBalance = 183
        EnableDisableTimedEvent = 184
        UpdateRearImages = 185
        ShowWebOrders = 186
        CheckStockBalance = 187
        ClerkMessages = 188
        ViewDeposits = 189
        CurrentPlayLinkGuests = 190
        ViewTimeAttendance = 191
        PlayLinkBookings = 192
        AllocateClerkPin = 193
        ResendFourthExport = 194
        EnterQty = 195
        AddCustomer = 196
        GetProgramFromRenvaDex = 197
        EftInfo = 198
        ViewTableBookings = 199
        HelpCall = 200
        ChangeLanguage = 201
        MoveClerkTrackToClerk = 202
        EndOfDay = 203
        JournalItemInfo = 204
        PrefixPLU = 205
        CustomerTransactions = 206
        ListPlayLinkCheckins = 207
        EnterLogicGroupLoyaltyID = 208
        RedeemLogicGroupVoucher = 209
        PrintVoucher = 210
        NutritionInfo = 211
        ViewLedgers = 212
        ''' <summary>
        ''' Out of numeric order: 262 sits between EFTLogoff 261 and OpenTrackWithPinCode 263, while
        ''' the members that follow carry on from ViewLedgers 212. Each value is explicit, so
        ''' declaration order does not change any number.
        ''' </summary>
        Brightness = 262
        RefundByTransaction = 213
        ChangeTrackOwner = 214
        TaxShift = 215
        AutoSetPrinterGroup = 216
        NextSeat = 217
        ViewTerminalRestrictions = 218
        DepositTaken = 219
        LedgerSettlement = 220
        ResBookingInfo = 221
        ''' <summary>
        ''' CheckCashLessBalance is 223, leaving 222 without a member.
        ''' </summary>
        CheckCashLessBalance = 223
        InstantKPMessage = 224
        LinkCheckedInCustomer = 225
        ShowLoyaltyRewards = 226
        CashBack = 227
        PaySenseReport = 228
        EmployeeRewards = 229
        EnterRoomNo = 230
        KVTicketInfo = 231
        PriorityOrder = 232
        AllocatePLUToKeyboard = 233
        PluOptions = 234
        PagerNumber = 235
        KVCourseAway = 236
        TABreakInBreakOut = 237
        SetTerminalKPEnabled = 238
        SetTerminalKVEnabled = 239
        StockTaking = 240
        AddLoyaltyPoints = 241
        RemoteAssistance = 242
        TrackPickupCard = 243
        ReservationWalkIn = 244
        ViewWastageRecord = 245
        PrintLabels = 246
        TableInfo = 247
        EnableDisableTable = 248
        TransferTable = 249
        CharityDonation = 250
        ExtraCharge = 251
        WaitingList = 252
        BuzzPager = 253
        MobileNumber = 254
        ViewKitchenOrders = 255
        EmployeeInfo = 256
        PresetTrackPickup = 257
        VerifonePointReport = 258
        ViewKioskOrders = 259
        ResetStockCountDown = 260
        ''' <summary>
        ''' EFTLogoff is declared here, but its definition is added much earlier in the constructor.
        ''' It therefore appears early in the function-type lists, which follow add order, not enum
        ''' order.
        ''' </summary>
        EFTLogoff = 261
        OpenTrackWithPinCode = 263
        TableReservationFunction = 264
        OpenSteltronicOrder = 265
        CustomerAllergens = 266
        ShowEmployeeRewards = 267
        StoreToFixedTableTab = 268
        PrintTransactionCode = 269
        VerifyCustomer = 270
        UpdateTableStatus = 271
        SagePayReport = 272
        eServiceReport = 273
        DeductEmployeeBalance = 274
        AccessTeamviewer = 275
        ExternalAPIFunction = 276
        PaxReport = 277
        ShowAdjustments = 278
        SuffixPLU = 279
        SeatingAreaDefaultKeyboard = 280
        ReprintEFTReceipt = 281
        AddMember = 282
        DRSPaidOut = 283
        ShowVariants = 284
        ''' <summary>
        ''' The highest number in use. It is also the last definition the constructor adds, so it
        ''' ends the InitFunctionTypesCombo and InitFunctionTypesListView lists.
        ''' </summary>
        ViewInStoreOrders = 285
    End Enum

    ''' <summary>
    ''' One static definition per function key: the screens where it is offered, whether it needs a
    ''' signed-on clerk or an open sale, and an optional flag class. Only the number and description
    ''' are ever written to the table.
    ''' </summary>
    Public Class cFunctionKeyTypes
        ''' <summary>
        ''' Upper bound 16 gives 17 elements, indices 0 to 16, all False at construction. Nothing in
        ''' this class sets them.
        ''' </summary>
        Public m_arrFlag(16) As Boolean
        ''' <summary>
        ''' Its name, through ToString, is the key in m_arrFunctions. Its number is written to both
        ''' FunctionNo and FunctionType when the table is seeded.
        ''' </summary>
        Public m_eFunction As FunctionKey
        ''' <summary>
        ''' Written to the Description column on seeding and shown in the type lists. An empty or
        ''' Nothing value keeps the entry out of seeding and out of both type lists.
        ''' </summary>
        Public m_szDescription As String
        ''' <summary>
        ''' Read by MustBeSignedOn once a row's FunctionType has picked this definition.
        ''' </summary>
        Public m_bMustBeSignedOn As Boolean
        ''' <summary>
        ''' Drives the MainScreen and QuickService cases of both InitListView versions. In the
        ''' ListBoxEx version it also drives HandHeldMainScreen and KioskMode.
        ''' </summary>
        Public m_bMainScreen As Boolean
        ''' <summary>
        ''' Each of the next four flags is read by exactly one InitListView case: PayMentScreen,
        ''' TablePlan, Reports and CondimentScreen, in that order.
        ''' </summary>
        Public m_bPaymentScreen As Boolean
        Public m_bTablePlan As Boolean
        Public m_bReportsScreen As Boolean
        Public m_bCondimentsScreen As Boolean
        ''' <summary>
        ''' Nothing when the optional constructor argument is left out. When supplied, the single
        ''' instance created in the constructor is kept here for the life of the process, and every
        ''' caller reaches that same object through this definition.
        ''' </summary>
        Public m_objFlagClass As cBaseFunctionFlags
        ''' <summary>
        ''' Read only by the Programming case of the two InitListView methods.
        ''' </summary>
        Public m_bProgramming As Boolean
        Public m_bNeedsCurrentTransaction As Boolean
        ''' <summary>
        ''' Returned by AllowedInWastageMode for a defined key. Keys without a definition are
        ''' treated as allowed there, whatever this field would say.
        ''' </summary>
        Public m_bAllowedInWastageMode As Boolean
        ''' <summary>
        ''' Of the definitions built in this class, only JoinTables passes True here.
        ''' </summary>
        Public m_bIsToggleKey As Boolean
        ''' <summary>
        ''' Every AddFunction call passes, in this order: function, description, signed on, main
        ''' screen, payment screen, table plan, reports, condiments, programming, needs transaction,
        ''' allowed in wastage mode, toggle key, then the optional flag class. The Booleans are all
        ''' the same type, so two swapped positions still compile and silently move a key to another
        ''' screen.
        ''' </summary>
        Public Sub New(ByVal eFunction As FunctionKey, ByVal szDesc As String, ByVal bSignedOn As Boolean, ByVal bMainScreen As Boolean, bPaymentScreen As Boolean, bTablePlan As Boolean, bReports As Boolean, bCondiment As Boolean, bProgramming As Boolean, bNeedsTransaction As Boolean, bAllowedInWastageMode As Boolean, bIsToggleKey As Boolean, Optional objFlagClass As cBaseFunctionFlags = Nothing)
            m_eFunction = eFunction
            m_szDescription = szDesc
            m_bMustBeSignedOn = bSignedOn
            m_bMainScreen = bMainScreen
            m_bPaymentScreen = bPaymentScreen
            m_bTablePlan = bTablePlan
            m_bReportsScreen = bReports
            m_bCondimentsScreen = bCondiment
            ' Stored as passed. A definition built without a flag class carries Nothing here, so
            ' code reading it has to test for Nothing first.
            m_objFlagClass = objFlagClass
            m_bProgramming = bProgramming
            m_bNeedsCurrentTransaction = bNeedsTransaction
            m_bAllowedInWastageMode = bAllowedInWastageMode
            ' The constructor checks nothing. Any FunctionKey value is accepted and stored,
            ' including a cast number with no member.
            m_bIsToggleKey = bIsToggleKey
        End Sub
        ''' <summary>
        ''' Leaves every flag False and the description Nothing. VB compares Nothing equal to "", so
        ''' such an entry is skipped by the seeding loops and by the function-type lists.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Reseeds after the table has been emptied, but only with the first 14 definitions in add
    ''' order (indices 0 to 13): Clerk Logon, keys 0 to 9, 00, Clear and Exit Mode. Reordering the
    ''' AddFunction calls in the constructor changes which keys come back. Does nothing when any row
    ''' exists.
    ''' </summary>
    Public Sub AddFunctionsAfterClear()
        ' An empty filter counts every row in the table.
        If GetRecordCount(String.Empty) = 0 Then
            ' Now loop through and add items...
            Dim objFunctions As New cFunctions
            ' Fourteen passes, one per definition. Each pass opens, inserts and closes on its own,
            ' so a failed Open loses only that key and the rest are still added.
            For lRecNo As Integer = 0 To 13
                ' Works by position, not by name. Index 0 is Clerk Logon and index 13 is Exit Mode
                ' only because of the constructor's add order, which always adds far more than
                ' fourteen entries.
                Dim objItem As cFunctionKeyTypes = m_arrFunctions.Item(lRecNo)
                If objItem.m_szDescription <> String.Empty Then
                    ' Selecting ID -1 is used only to get an empty recordset to AddNew into; the
                    ' ID key is not set here.
                    If objFunctions.Open("Select * From " & TableName & " Where ID = -1") Then
                        ' AddNew starts a blank row in the empty recordset. Only FunctionNo,
                        ' Description and FunctionType are set, so the other columns of a seeded
                        ' row are left for the database to fill.
                        objFunctions.AddNew()
                        ' Both columns get the enum value, so seeded rows have equal number and
                        ' type; Clear becomes row 12 of type 12.
                        objFunctions.Fields("FunctionNo") = objItem.m_eFunction
                        objFunctions.Fields("Description") = objItem.m_szDescription
                        objFunctions.Fields("FunctionType") = objItem.m_eFunction
                        ' Writes the row. For example, Exit Mode ends up as FunctionNo 13,
                        ' FunctionType 13, Description "Exit Mode".
                        objFunctions.Update()
                    End If
                    ' Closes even when Open failed, so each pass starts from a closed recordset.
                    objFunctions.Close()
                End If
            Next
        End If
        ' Closes this instance's recordset, which GetRecordCount may have opened.
        Me.Close()
    End Sub

    ''' <summary>
    ''' The first construction builds the definitions and the layout collections; later ones only
    ''' set TableName. The shared collections are tested for Nothing, not for their content.
    ''' </summary>
    Public Sub New()
        ' Everything in this block runs on the first construction only. The first AddFunction call
        ' creates m_arrFunctions, and by the end it holds every definition in the order of these
        ' calls. The type lists and AddFunctionsAfterClear both depend on that order.
        If m_arrFunctions Is Nothing Then ' need to add the functions...
            '/* Function Key Commands */
            AddFunction(New cFunctionKeyTypes(FunctionKey.ClerkLogon, "Clerk Logon", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_0, "0", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_1, "1", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_2, "2", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_3, "3", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_4, "4", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_5, "5", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_6, "6", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_7, "7", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_8, "8", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_9, "9", False, True, False, False, False, False, False, False, True, False))
            ' key_00 (51) is added straight after key_9, so it falls within the first 14 entries
            ' that are seeded after a clear, although its number is far from keys 0 to 9.
            AddFunction(New cFunctionKeyTypes(FunctionKey.key_00, "00", False, True, False, False, False, False, False, False, True, False))
            ' Same as the digit keys except the third Boolean, so Clear is also offered on the
            ' payment screen.
            AddFunction(New cFunctionKeyTypes(FunctionKey.Clear, "Clear", False, True, True, False, False, False, False, False, True, False))
            ' Offered on all six screen flags, including programming.
            AddFunction(New cFunctionKeyTypes(FunctionKey.ExitCurrentMode, "Exit Mode", False, True, True, True, True, True, True, False, True, False))
            ' Flag class instances are created once here with Nothing, and the definition holds
            ' them for the life of the process.
            AddFunction(New cFunctionKeyTypes(FunctionKey.OpenTable, "Open Table", True, True, False, True, False, False, False, True, False, False, New cOpenTable(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.StoreTableorTab, "Store Send", True, True, False, True, False, False, False, True, False, False, New cStoreTable(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ErrorCorrect, "Error Correct", True, True, True, False, False, False, False, True, True, False, New cErrorCorrect(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.Refund, "Refund", True, True, False, False, False, False, False, True, False, False, New cRefund(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.Loyalty, "Loyalty", True, True, True, False, False, False, False, True, False, False, New cLoyalty(Nothing)))
            ' Offered on the reports and programming screens as well as the main screen, with no
            ' sign-on required.
            AddFunction(New cFunctionKeyTypes(FunctionKey.EcrStatusView, "Ecr Status View", False, True, False, False, True, False, True, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PaymentScreen, "Payment Screen", True, True, False, False, False, False, False, True, True, False))
            ' Next and Previous Level are table-plan only. Their main-screen flag is False, so
            ' neither appears in the MainScreen or QuickService lists. Both are allowed in wastage
            ' mode.
            AddFunction(New cFunctionKeyTypes(FunctionKey.TablePlanNextLevel, "Next Level", False, False, False, True, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TablePlanPrevLevel, "Previous Level", False, False, False, True, False, False, False, False, True, False))
            ' Table Plan is on the main screen only. Its table-plan flag is False, so it is not
            ' listed on the table-plan screen itself.
            AddFunction(New cFunctionKeyTypes(FunctionKey.TablePlan, "Table Plan", True, True, False, False, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintBill, "Print Bill", True, True, True, True, False, False, False, True, False, False, New cPrintBill(Nothing)))
            ' PrintReceipt (80) is added before BillNumber (30). Its place in the definition lists
            ' comes from add order, not from its number.
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintReceipt, "Print Receipt", True, True, True, True, False, False, False, True, True, False, New cPrintReceipt(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.BillNumber, "Add New Bill", True, True, False, True, False, False, False, True, False, False, New cAddBill(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SeatView, "Seat View", True, True, False, False, False, False, False, True, False, False, New cSeatView(Nothing)))
            ' The three condiment-list keys are offered only on the condiment screen. They need
            ' sign-on and a transaction, and they are allowed in wastage mode.
            AddFunction(New cFunctionKeyTypes(FunctionKey.CondListPrev, "Prev Condiment", True, False, False, False, False, True, False, True, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CondListNext, "Next Condiment", True, False, False, False, False, True, False, True, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.Covers, "Enter Covers", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.QuickKPSend, "Send To KPs", True, True, False, False, False, False, False, True, False, False, New cSendToKPS(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.Comp, "Complimentary", True, True, True, False, False, False, False, True, False, False, New cComplimentary(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CondListOK, "Cond List OK", True, False, False, False, False, True, False, True, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SeatingArea, "Seating Area", True, True, False, False, False, False, False, True, False, False, New FunctionFlags.cSeatingAreas(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TransactionName, "Track Name", True, True, False, True, False, False, False, True, False, False, New cTransactionName(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SplitBill, "Split Bill", True, True, False, True, False, False, False, True, False, False, New cSplitBill(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.NoSale, "No Sale", True, True, False, False, False, False, False, True, False, False, New cNOSale(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SetMagCard_DallasKey, "Set Mag Card / Dallas Key", True, True, False, False, False, False, False, True, True, False, New cAllocateClerkDevice(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.HomeKeyboard, "Home Keyboard", True, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ReceiptOnOff, "Receipt On/Off", False, True, True, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SuspendSale, "Suspend Sale", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ResumeSale, "Resume Sale", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnableItem, "Enable Item", True, True, False, False, False, True, False, True, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.DisableItem, "Disable Item", True, True, False, False, False, True, False, True, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SetPluStockQty, "Set Plu Stock Qty", True, True, False, False, False, True, False, True, True, False, New cSetPLUStockQty(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.Keyboard_Back, "Keyboard Back", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.DutchPrintBill, "Dutch Print", True, True, False, True, False, False, False, True, False, False, New cDutchPrint(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ReOrderItems, "ReOrder", True, True, False, False, False, False, False, True, False, False, New cReOrder(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PriceOveride, "Price Override", True, True, False, False, False, False, False, True, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SetExchangeRates, "Exchange Rates", False, True, False, False, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PresetTender, "Preset Tender", True, True, True, False, False, False, False, True, True, False, New cPresetTender(Nothing)))
            ' Intelligent Media is left off the main screen but offered on the payment screen, so
            ' the MainScreen lists skip it.
            AddFunction(New cFunctionKeyTypes(FunctionKey.IntelligentMedia, "Intelligent Media", True, False, True, False, False, False, False, True, True, False, New cIntelligentMedia(Nothing)))
            ' Plu Search (79) is added before Price Check (78). The type lists show them in this
            ' order.
            AddFunction(New cFunctionKeyTypes(FunctionKey.PluSearch, "Plu Search", True, True, False, False, False, False, False, True, True, False, New cPluSearch(Nothing)))
            ' Price Check needs no sign-on and is allowed in wastage mode.
            AddFunction(New cFunctionKeyTypes(FunctionKey.PriceCheck, "Price Check", False, True, False, False, False, False, False, False, True, False, New cPriceCheck(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PluShift, "Plu Shift", True, True, False, False, False, False, False, True, True, False, New cPluShift(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.LaunchApplication, "Launch Application", False, True, False, False, False, False, True, False, False, False, New cLaunchApp(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PluInfo, "Plu Info", True, True, False, False, False, False, False, True, True, False, New FunctionFlags.cPLUInfo(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TALogonLogoff, "ClockOn / Off", False, True, False, False, False, False, False, False, False, False, New cTALogonLogoff(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnterCashDec, "Cash Declaration", False, True, False, False, True, False, False, False, False, False, New cCashDec(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewReceipts, "View Receipts", True, True, False, False, True, False, False, True, False, False, New cViewReceipts(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PriceLevelChange, "Price Level", True, True, False, False, False, False, False, True, True, False, New FunctionFlags.cPriceLevels(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ShutDownPC, "Shut Down", True, True, False, False, False, False, True, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnterCashLift, "Cash Lift", True, True, False, False, True, False, False, True, False, False, New cCashLift(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintReport, "Print Report", True, True, False, False, True, False, False, False, True, False, New cPrintReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.Tips, "Tips", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.NoServiceCharge, "No Service Charge", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.Web, "Internet", True, True, True, False, True, False, False, False, True, False, New cWebBrowser(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.OpenTab, "Open Tab", True, True, False, True, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CheckLoyaltyPoints, "Check Loyalty Points", True, True, True, False, False, False, False, True, False, False, New cCheckLoyaltyBalance(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintReceiptWithTemplate, "Print Receipt With Template", False, True, True, False, False, False, False, False, True, False, New cPrintReceiptWithTemplate(Nothing)))
            ' From here through Update Software, each key needs sign-on and is offered only on the
            ' programming screen. None needs a transaction, and all are allowed in wastage mode.
            AddFunction(New cFunctionKeyTypes(FunctionKey.SendGraphicLogo, "Resend Printer Logo", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ClearAllSalesData, "Clear All Sales Data", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ClearAllTracks, "Clear All Open Tracks", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.DeleteAllPlus, "Delete All Plus", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ResetTrackLocks, "Reset Track Locks", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnterPaymentCode, "Enter Payment Code", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.BackupProgram, "Backup Program", True, False, False, False, False, False, True, False, True, False, New cBackupProgram(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.RestoreProgram, "Restore Program", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.UpdateSoftware, "Update Software", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.InitIRC, "Initialise Network", True, True, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.MakeBackupAMaster, "Make Backup A Master", True, True, False, False, False, False, True, False, True, False, New cMakeBackupAMaster(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.RecallTransaction, "Recall Transaction", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.RedeemReceiptVoucher, "Redeem Receipt Voucher", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.MoveTable, "Move Table", True, False, False, True, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AllocateBiometricDevice, "Allocate BioMetric Device", True, True, False, False, False, False, True, False, True, False, New cAllocateBioMetricDevice(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CheckGiftCardBalance, "GiftCard Balance", True, True, True, False, False, False, False, True, False, False, New cCheckGiftCardBalance(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.VoidTransaction, "Void Transaction", True, True, False, False, False, False, False, True, False, False, New cVoidTransaction(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SendAllSalesToRenvaDex, "Resend RenvaDex Sales", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.BusinessSheet, "Business Sheet", False, True, False, False, True, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewTracks, "View Open Tracks", True, True, False, False, True, False, True, False, False, False, New cViewTracks(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.QuickTicketPrint, "Quick Ticket Print", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TransferClerkLock, "Xfer Clerk Lock", True, True, False, True, False, False, True, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.IntervalDrinks, "Interval Items", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TrackNumber, "Track Number", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EditTablePlan, "Edit Table Plan", True, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EditPlu, "Edit PLU", True, True, False, False, False, False, False, False, True, False, New cEditPluFlags(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CommidaSendOffLineTxn, "Send OffLine Transactions", True, True, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CommidaReport, "Ocius Report", True, True, False, False, True, False, False, False, True, False, New cOciusReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CommidaStayOffline, "Ocius OffLine", True, True, False, False, False, False, True, False, True, False, New cOciusOffLine(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CommidaUpdateApp, "Update Ocius", True, True, False, False, False, False, True, False, True, False))
            ' Added among these terminal-payment keys although its number, 261, comes much later
            ' in the enum.
            AddFunction(New cFunctionKeyTypes(FunctionKey.EFTLogoff, "EFT Logoff", True, True, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ChangePrintGroup, "Change Print Group", True, True, False, False, False, True, False, True, False, False, New cChangePrintGroup(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.OnAccount, "On Account", True, True, False, False, False, True, False, True, False, False, New cOnAccount(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PaidOut, "Paid Out", True, True, False, False, False, True, False, True, False, False, New cPaidOut(Nothing)))
            ' Table Plan Level needs no sign-on and is offered only on the table-plan screen.
            AddFunction(New cFunctionKeyTypes(FunctionKey.TablePlanLevel, "Table Plan Level", False, False, False, True, False, False, False, False, False, False, New cTablePlanLevel(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.WorldPayReport, "WorldPay Report", True, False, False, False, True, False, False, False, True, False, New cWorldPayReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.WorldPayConfig, "WorldPay Config", True, True, False, False, False, False, True, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PluDisabledReport, "PLU Disabled Report", True, False, False, False, True, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PluStockQtyReport, "PLU Stock Qty Report", True, False, False, False, True, False, False, False, True, False, New cPluStockQtyReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PaperFeed, "Paper Feed", False, True, True, False, True, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SendProgramToRenvaDex, "Send Program To RenvaDex", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ManualBarcodeEntry, "Barcode No. Entry", True, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.LockTerminal, "Lock Terminal", False, True, False, False, False, False, False, False, True, False, New cLockTerminal(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.HoldTable, "Hold Table", True, False, False, True, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EndOfSession, "End Of Session", True, False, False, False, True, False, True, False, False, False, New cRenvaDexEOS(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TrackInfo, "Track Info", True, True, False, True, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TableFoodWaitingTime, "Set Table Food Waiting Time", True, True, False, True, False, True, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintProgram, "Print Program", True, True, False, False, True, False, True, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ChangeQuickSerivceLayout, "Change Quick Service Keyboard", True, True, False, False, False, False, False, False, True, False, New cChangeQuickServiceKeyboards(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EFTBillLodging, "EFT Bill Lodging", True, True, True, False, False, False, False, False, False, False, New cEFTBillLodging(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintSpooler, "View Spooled Reports", True, False, False, False, True, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TrackSpendLimit, "Track Spend Limit", True, True, False, False, False, False, False, True, False, False, New cTrackSpendLimit(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CaptureCreditCardDetails, "Capture Credit Card", True, True, True, False, False, False, False, True, False, False, New cCaptureCreditCardDetails(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ReceiptHistory, "Receipt History", True, True, False, False, True, False, False, False, False, False, New FunctionFlags.cReceiptHistory(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.GetRenvaDexTillUpdates, "Get Till Updates", True, True, False, False, True, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.KVRedirect, "KV Redirect", True, True, False, False, False, False, True, False, True, False, New cKVRedirect(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.KPRedirect, "KP Redirect", True, True, False, False, False, False, True, False, True, False, New cKPRedirect(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnterFloatAmount, "Float", True, True, False, False, True, False, True, True, False, False, New cEnterFloat(Nothing)))

            AddFunction(New cFunctionKeyTypes(FunctionKey.AddGiftCard, "Add Gift Card", True, True, False, False, False, False, False, True, False, False, New cAddGiftCard(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AddBarcode, "Add Barcode", True, True, False, False, False, False, False, False, True, False, New cAddBarcode(Nothing)))

            AddFunction(New cFunctionKeyTypes(FunctionKey.ChangeDefaultKeyboard, "Change Default Keyboard", True, True, False, False, False, False, False, False, True, False, New cChangeDefaultKeyboard(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EditTerminalConfig, "Change Terminal Config", True, True, False, False, False, False, False, False, True, False, New cEditTerminalConfig(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AllocateClerkSettings, "Allocate Clerk Settings", True, True, False, False, False, False, False, True, True, False, New cAllocateClerkSettings(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintStockCount, "Print Stock Count", True, True, False, False, True, False, False, False, False, False, New cPrintStockCount(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnterWastage, "Enter Wastage", True, True, False, False, False, False, False, False, True, False, New cWastage(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.BackupSQLDatabase, "Backup SQL Database", True, True, False, False, False, False, True, False, False, False, New cBackupSQLDatabase(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.MinimizeApp, "Minimize Application", False, True, False, False, False, False, True, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SetDateAndTime, "Set Date And Time", True, True, False, False, True, False, True, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EMailReport, "EMail Report", True, True, False, False, True, False, False, False, True, False, New cEMailReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PreBookedTransaction, "Pre Booked Transaction", True, True, False, False, False, False, False, True, False, False, New cPreBookedTransaction(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ManualPLUEntry, "Plu No. Entry", True, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.LoyaltyCustomerSearch, "Loyalty Customer Search", True, True, True, False, False, False, False, True, False, False, New cLoyaltyCustomerSearch(Nothing)))
            ' Offered only on the table-plan screen and needs a current transaction. This is the
            ' toggle definition.
            AddFunction(New cFunctionKeyTypes(FunctionKey.JoinTables, "Join Tables", True, False, False, True, False, False, False, True, False, True))
            AddFunction(New cFunctionKeyTypes(FunctionKey.RestartPC, "Restart Terminal", True, True, False, False, False, False, True, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EditSeatingAreaPrinterRedirect, "Edit SeatingArea Printer Redirect", True, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CustomerValidation, "Customer Validation", True, True, True, False, False, False, False, True, False, False, New cCustomerValidation(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PaidIn, "Paid In", True, True, False, False, False, True, False, True, False, False, New cPaidIn(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.RedeemWebVoucher, "Redeem Web Voucher", True, True, True, False, False, False, False, True, False, False, New cRedeemWebVoucher(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.StoreToNextTableOrTab, "Store To Next Table Or Tab", True, True, False, True, False, False, False, True, False, False, New cStoreToNextTableOrTab(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.HoldResume, "KP/KV Hold/Resume", True, True, False, False, False, False, False, True, False, False, New cHoldResume(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CheckRoomBalance, "Room Balance", True, True, True, False, False, False, False, True, False, False, New cCheckRoomBalance(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnableDisableTimedEvent, "Enable/Disable Timed Event", True, True, False, False, False, False, True, True, False, False, New cEnableDisableTimedEvent(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.UpdateRearImages, "Update Rear Display Images", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ShowWebOrders, "Show Web Orders", True, True, False, False, True, False, False, False, True, False, New cShowWebOrders(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CheckStockBalance, "Check Stock Balance", True, True, False, False, True, False, False, False, True, False, New cCheckStockBalance(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ClerkMessages, "Clerk Messages", True, True, False, False, True, False, False, False, False, False))
            ' View Deposits is offered on the main, payment, table-plan and reports screens, but
            ' not on condiments or programming.
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewDeposits, "View Deposits", True, True, True, True, True, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CurrentPlayLinkGuests, "PlayLink Guests", False, True, True, True, True, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewTimeAttendance, "View TimeAttendance", True, True, False, False, True, False, True, False, False, False, New cViewTimeAttendance(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PlayLinkBookings, "PlayLink Bookings", True, True, True, True, True, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AllocateClerkPin, "Allocate Clerk Pin", True, True, False, False, False, False, False, True, True, False, New cAllocateClerkPin(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ResendFourthExport, "Resend Fourth Export", True, True, False, False, True, False, True, False, False, False))
            ' Enter Qty sets every screen flag except reports. It needs a transaction and is
            ' allowed in wastage mode.
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnterQty, "Enter Qty", True, True, True, True, False, True, True, True, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AddCustomer, "Add Customer", True, True, True, False, False, False, False, True, False, False, New cAddCustomer(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.GetProgramFromRenvaDex, "Get Program From RenvaDex", True, False, False, False, False, False, True, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EftInfo, "EFT Info", True, True, False, False, True, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewTableBookings, "View Table Bookings", True, True, False, True, True, False, False, False, False, False, New cViewTableBookings(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.HelpCall, "Help Call", False, True, True, True, True, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ChangeLanguage, "Change Language", False, True, False, False, False, False, False, False, False, False, New cChangeLanguage(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.MoveClerkTrackToClerk, "Move Clerk Track To Clerk", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EndOfDay, "End Of Day", True, True, False, False, True, False, False, True, False, False, New cRenvaDexEOD(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.JournalItemInfo, "Journal Item Info", True, True, True, False, False, True, False, True, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrefixPLU, "PreFix PLU", True, True, False, False, False, True, False, True, False, False, New cPreFixPLU(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CustomerTransactions, "Customer Transactions", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ListPlayLinkCheckins, "List PlayLink Checkins", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnterLogicGroupLoyaltyID, "Enter LogicGroup ID", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.RedeemLogicGroupVoucher, "Redeem LogicGroup Voucher", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintVoucher, "Print Voucher", True, True, True, False, False, False, False, True, False, False, New cPrintVoucher(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.NutritionInfo, "Nutrition Info", True, True, False, False, False, False, False, True, True, False, New cNutritionInfo(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewLedgers, "View Ledgers", True, True, True, True, True, False, False, False, False, False))
            ' Added right after View Ledgers, matching its place in the enum declaration rather
            ' than its number, 262.
            AddFunction(New cFunctionKeyTypes(FunctionKey.Brightness, "Brightness", False, True, False, False, False, False, True, False, True, False, New cBrightNess(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.RefundByTransaction, "Refund Transaction", True, True, False, False, False, False, False, True, False, False, New cRefundTransaction(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ChangeTrackOwner, "Change Track Owner", True, True, False, False, False, False, False, True, False, False, New cChangeTrackOwner(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TaxShift, "Tax Shift", True, True, True, False, False, False, False, True, False, False, New cTaxShift(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AutoSetPrinterGroup, "Auto Set Printer Group", True, True, False, False, False, False, False, True, False, False, New cAutoSetPrinterGroup(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.NextSeat, "Next Seat", True, True, False, False, False, False, False, True, False, False, New cNextSeat(Nothing)))
            ' No sign-on, main screen only, and no flag class.
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewTerminalRestrictions, "View Terminal Restrictions", False, True, False, False, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.DepositTaken, "Deposit Taken", True, True, False, False, False, True, False, True, False, False, New cDepositTaken(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.LedgerSettlement, "Ledger Settlement", True, True, False, False, False, True, False, True, False, False, New cLedgerSettlement(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ResBookingInfo, "Table Reservation Info", True, True, False, True, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CheckCashLessBalance, "CashLess Balance", True, True, True, False, False, False, False, True, False, False, New cCheckCashLessBalance(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.InstantKPMessage, "Instant KP Message", True, True, True, True, False, False, False, True, False, False, New cInstantKPMessage(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.LinkCheckedInCustomer, "Link Checked In Customer", True, True, True, False, False, False, False, True, False, False, New cLinkCheckedInCustomer(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ShowLoyaltyRewards, "Show Loyalty Rewards", True, True, True, False, False, False, False, True, False, False, New cLoyaltyRewards(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CashBack, "CashBack", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PaySenseReport, "PaySense Report", True, True, False, False, True, False, False, False, True, False, New cPaySenseReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EmployeeRewards, "Employee Rewards", True, True, True, False, False, False, False, True, False, False, New cEmployeeRewards(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnterRoomNo, "Enter Room No", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.KVTicketInfo, "KV Ticket Info", True, True, False, True, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PriorityOrder, "Priority Order", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AllocatePLUToKeyboard, "Allocate PLU To Keyboard", True, True, False, False, False, False, False, False, True, False, New cAllocatePLUToKeyboardFlags(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PluOptions, "Plu Options", True, True, False, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PagerNumber, "Pager Number", True, True, False, False, False, False, False, True, False, False, New cPagerNumber(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.KVCourseAway, "KV Course Away", True, True, False, True, False, False, False, True, False, False, New cKVCourseAway(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TABreakInBreakOut, "Break In / Out", False, True, False, False, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SetTerminalKPEnabled, "Set Terminal KP Enabled", True, True, False, False, False, False, True, False, False, False, New cSetTerminalKPEnabled(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SetTerminalKVEnabled, "Set Terminal KV Enabled", True, True, False, False, False, False, True, False, False, False, New cSetTerminalKVEnabled(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.StockTaking, "StockTaking", True, True, False, False, True, False, False, False, False, False, New cStockTaking(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AddLoyaltyPoints, "Add Loyalty Points", True, True, True, False, False, False, False, True, False, False, New cAddLoyaltyPoints(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.RemoteAssistance, "Remote Assistance", False, True, False, False, False, False, True, False, True, False, New cRemoteAssistance(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TrackPickupCard, "Allocate Track Pickup Card", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ReservationWalkIn, "Reservation WalkIn", True, True, False, True, True, False, False, False, False, False))
            ' Main screen only and not allowed in wastage mode, so AllowedInWastageMode gives
            ' False for a key of this type.
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewWastageRecord, "View Wastage Record", True, True, False, False, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintLabels, "Print Labels", False, True, False, False, False, False, False, False, False, False, New cPrintLabels(Nothing)))
            ' Table Info and Enable/Disable Table need no sign-on and are offered only on the
            ' table-plan screen.
            AddFunction(New cFunctionKeyTypes(FunctionKey.TableInfo, "Table Info", False, False, False, True, False, False, False, False, False, False, New cShowTableInfo(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EnableDisableTable, "Enable/Disable Table", False, False, False, True, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TransferTable, "Transfer Table", True, True, False, True, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CharityDonation, "Charity Donation", True, True, True, False, False, False, False, True, False, False, New cCharityDonation(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ExtraCharge, "Extra Charge", True, True, True, False, False, False, False, True, False, False, New cExtraCharge(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.WaitingList, "Waiting List", False, True, False, True, False, False, False, False, False, False, New FunctionFlags.cWaitingList(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.BuzzPager, "Buzz Pager", False, True, False, True, False, False, False, False, False, False, New cBuzzPager(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.MobileNumber, "Mobile Number", True, True, False, False, False, False, False, True, False, False, New cMobileNumber(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewKitchenOrders, "View Kitchen Orders", True, True, False, False, True, False, False, False, True, False, New cViewKitchenOrders(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.EmployeeInfo, "Employee Info", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PresetTrackPickup, "Preset Track Pickup", True, True, False, False, False, False, False, True, False, False, New cPresetTrackPickup(Nothing)))
            ' The flag class is on a continuation line, but it is still the thirteenth, optional
            ' argument.
            AddFunction(New cFunctionKeyTypes(FunctionKey.VerifonePointReport, "VerifonePoint Report", True, True, False, False, True, False, False, False, True, False,
                                              New cVerifonePointReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewKioskOrders, "Kiosk Orders", False, True, False, False, False, False, False, False, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ResetStockCountDown, "Reset Stock Countdown", True, True, False, False, False, False, True, False, False, False, New cResetStockCountDown(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.OpenTrackWithPinCode, "Open Track With Pin Code", True, True, False, False, False, False, False, False, False, False, New cOpenTrackWithPasscode(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.TableReservationFunction, "Table Reservation Function", True, True, False, False, False, False, False, False, False, False, New cTableReservationFunction(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.OpenSteltronicOrder, "Steltronic Order", True, True, False, False, False, False, False, False, False, False, New cOpenSteltronicOrder(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.CustomerAllergens, "Customer Allergens", True, True, False, False, False, False, False, True, False, False, New cCustomerAllergens(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ShowEmployeeRewards, "Show Employee Rewards", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.StoreToFixedTableTab, "Store To Fixed Table/Tab", True, True, True, False, False, False, False, True, False, False, New cStoreToFixedTableTab(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PrintTransactionCode, "Print Transaction Code", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.VerifyCustomer, "Verify Customer", True, True, True, False, False, False, False, True, False, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.UpdateTableStatus, "Update Table Status", True, True, False, True, False, False, False, True, False, False, New cUpdateTableStatus(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SagePayReport, "SagePay Report", True, False, False, False, True, False, False, False, True, False,
                                              New cSagePayReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.eServiceReport, "eService EFT Report", True, False, False, False, True, False, False, False, True, False,
                                             New ceServiceEFTReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.DeductEmployeeBalance, "Deduct Employee Balance", True, True, True, False, False, False, False, False, True, False, New cDeductEmployeeBalance(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AccessTeamviewer, "Access Teamviewer", False, True, False, False, False, False, False, False, True, False))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ExternalAPIFunction, "External API Function", True, True, False, False, False, False, False, False, False, False, New cExternalAPIFunction(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.PaxReport, "PAX Report", True, False, False, False, True, False, False, False, True, False, New cPAXReport(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ShowAdjustments, "Show Adjustments", True, True, True, False, False, False, False, True, False, False, New cShowAdjustments(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SuffixPLU, "Suffix PLU", True, True, False, False, False, True, False, True, False, False, New cSuffixPLU(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.SeatingAreaDefaultKeyboard, "Seating Area Default Keyboard", True, True, False, False, False, False, False, True, False, False, New cSeatingAreaDefaultKeyboard(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ReprintEFTReceipt, "Reprint EFT Receipt", True, True, True, False, True, False, False, False, False, False, New cReprintEFTReceipt(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.AddMember, "Add Member", True, True, True, False, False, False, False, True, False, False, New cAddMember(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.DRSPaidOut, "DRS Paid Out", True, True, False, False, False, True, False, True, False, False, New cDRSPaidOut(Nothing)))
            AddFunction(New cFunctionKeyTypes(FunctionKey.ShowVariants, "Show Variants", True, True, False, False, False, True, False, True, False, False))
            ' The last definition added, so it ends add order and every list built from
            ' m_arrFunctions.
            AddFunction(New cFunctionKeyTypes(FunctionKey.ViewInStoreOrders, "InStore Orders", False, True, False, False, False, False, False, False, False, False))
        End If
        ' Set on every instance, since the seeding, cache and list queries build their SQL from
        ' it.
        Me.TableName = "Functions"
        '/* Record layout stuff here */
        If m_CollProgramInfo Is Nothing Then '  Record stuff...
            m_CollProgramInfo = New cCollection
            ' Registers one program entry under enumProgramOptions.eFunctions with the form name
            ' frmFunctions. Each remaining argument takes its meaning from its position in
            ' AddProg.
            Me.AddProg(cProgramItems.enumProgramOptions.eFunctions, "Functions", "frmFunctions", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If
        ' Columns are added in table order. Only FunctionNo passes True as the fifth argument, and
        ' every column except ID repeats its own name as the last argument.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' FunctionNo is given 6 and Description 40 here; InitCombo sizes its columns from 6
            ' digits and 40 characters.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("FunctionNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "FunctionNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("FunctionType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "FunctionType")
            ' No column from DropDownValue1 on is set by either seeding loop, so a freshly seeded
            ' row leaves them to the database.
            AddField("DropDownValue1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DropDownValue1")
            AddField("Flag1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flag1")
            ' The two Double columns take 2 and 10, where the other numeric columns take 0 and 6.
            AddField("DoubleValue1", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "DoubleValue1")
            AddField("DropDownValue2", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DropDownValue2")
            AddField("StringValue1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 220, False, "StringValue1")
            AddField("StringValue2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 220, False, "StringValue2")
            AddField("DoubleValue2", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "DoubleValue2")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' The only index is on FunctionNo, which is also the cache key.
            Dim arrColl() As String = {"FunctionNo"}
            ' This is the only index definition. FindCache and the listing queries all key on, or
            ' order by, this same column.
            AddIndex(1, arrColl, False)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from the table in FunctionNo order. If Open fails, the cache is
    ''' left empty but not Nothing. FindCache only reloads on Nothing, so later lookups return
    ''' Nothing until Cache runs again.
    ''' </summary>
    Public Overrides Sub Cache()
        '/* clear out the cache */
        If m_Cache Is Nothing Then
            ' The Hashtable compares boxed keys with Equals, which is why every key added or
            ' looked up here is a Long.
            m_Cache = New Hashtable
        Else
            ' Clear keeps the same Hashtable instance, so any existing reference to it stays
            ' valid.
            m_Cache.Clear()
        End If
        ' Get the default one
        If Open("Select * From " & TableName & " Order by FunctionNo", True) Then
            ' Rows come back in FunctionNo order. If two rows shared a FunctionNo, UpdateCache
            ' would refresh the one cached object twice, and the later row's values would win.
            Do Until EOF
                ' UpdateCache reads the current row, so it has to run before MoveNext.
                UpdateCache()
                MoveNext()
            Loop
        End If
        ' Runs whether or not Open succeeded, so this instance's recordset is closed for the next
        ' query.
        Close()
    End Sub

    ''' <summary>
    ''' Linear scan that returns the first cached row of the type, or Nothing when none match.
    ''' Hashtable order is unspecified, so when several rows share a FunctionType, which one comes
    ''' back is not defined. Loads the cache on first use.
    ''' </summary>
    Public Function FindFunctionByType(ByVal eType As FunctionKey) As cFunctionsRec
        '/* Search the cache */
        If m_Cache Is Nothing Then Cache()
        ' Walks the shared Hashtable directly, so each call costs one pass over every cached row.
        Dim oEnumerator As IDictionaryEnumerator = m_Cache.GetEnumerator()
        Dim de As DictionaryEntry
        Dim objFunction As cFunctionsRec
        While (oEnumerator.MoveNext())
            de = oEnumerator.Current
            objFunction = de.Value
            ' Matches on FunctionType, not FunctionNo. In seeded rows the two are equal, so
            ' FindFunctionByType(FunctionKey.PaidOut) finds row 132.
            If objFunction.m_eFunctionType = eType Then
                ' Returns the cached object itself. UpdateCache later refreshes this same object,
                ' so a caller holding it sees the new values.
                Return objFunction
            End If
        End While
        '/* If we get here then it must not exist */
        Return Nothing
    End Function

    ''' <summary>
    ''' lOffset is a FunctionNo. The parameter is Long so the boxed key matches those stored by
    ''' UpdateCache; an Integer argument is widened to Long here before the lookup.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cFunctionsRec
        ' The first lookup in a process loads the whole table through Cache, using this instance's
        ' recordset.
        If m_Cache Is Nothing Then Cache()
        ' With only the seeded rows, FindCache(13) finds the Exit Mode row and FindCache(18) finds
        ' nothing.
        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache(lOffset)
        Else
            ' Nothing covers both an unknown number and a cache left empty by a failed load.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' szKey is the CacheKey string form of FunctionNo. CLng turns it back into a Long so it
    ''' matches the key type UpdateCache stores; a non-numeric string throws InvalidCastException. A
    ''' null or empty key, or a cache that does not exist yet, does nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(szKey As String)
        ' The three tests short-circuit in order. A Nothing key never reaches Length, and a cache
        ' that does not exist is never touched.
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            Dim lOffset As Long = CLng(szKey)
            ' Example: a key of "132" becomes 132 as a Long and removes the Paid Out row. A key
            ' whose number is not cached is ignored.
            If m_Cache.Contains(lOffset) Then
                m_Cache.Remove(lOffset)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returned as a string; RemoveCacheRec converts it back with CLng.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey As String
        Get
            ' Reads the current row, so the recordset must be positioned on the row whose key is
            ' wanted. For the seeded Paid Out row this gives "132".
            Return Me.Fields("FunctionNo")
        End Get
    End Property
    ''' <summary>
    ''' Caches the current row. An existing cFunctionsRec for the same FunctionNo is refreshed in
    ''' place rather than replaced, so references already handed out see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        ' The value is converted to Long before any lookup, whatever numeric type the field
        ' returns. A field value of 132 becomes key 132 of type Long.
        Dim lNo As Long = CLng(Me.Fields("FunctionNo"))
        ' Lets a single row be cached before Cache has ever run.
        If m_Cache Is Nothing Then m_Cache = New Hashtable
        Dim objFunction As cFunctionsRec
        If m_Cache IsNot Nothing Then
            ' Checked before adding, because Hashtable.Add throws on a key that is already
            ' present.
            If m_Cache.ContainsKey(lNo) Then
                objFunction = m_Cache.Item(lNo)
            Else
                ' The new record is stored before it is filled. InitFromDatabase below then fills
                ' the same object the cache already holds.
                objFunction = New cFunctionsRec
                m_Cache.Add(lNo, objFunction)
            End If
            ' Reads from this recordset's current row, so Me must be positioned on the row being
            ' cached.
            objFunction.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Seeds every definition with a non-empty description, but only when the table has no rows; a
    ''' partly filled table is never topped up. Each row gets FunctionNo = FunctionType = the enum
    ''' value, so PaidOut becomes row 132 of type 132.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        ' A single existing row is enough to stop the whole seeding.
        If Me.GetRecordCount() = 0 Then
            ' Now loop through and add items...
            Dim objFunctions As New cFunctions
            ' Walks every definition in add order, so seeded rows go in in the same order the
            ' constructor lists the keys, with one Open, AddNew, Update and Close each.
            For lRecNo As Integer = 0 To m_arrFunctions.Count - 1
                Dim objItem As cFunctionKeyTypes = m_arrFunctions.Item(lRecNo)
                If objItem.m_szDescription <> String.Empty Then
                    ' As in AddFunctionsAfterClear, selecting ID -1 gives an empty recordset to
                    ' add into. The separate objFunctions instance keeps Me's recordset out of the
                    ' inserts.
                    If objFunctions.Open("Select * From " & TableName & " Where ID = -1") Then
                        objFunctions.AddNew()
                        objFunctions.Fields("FunctionNo") = objItem.m_eFunction
                        objFunctions.Fields("Description") = objItem.m_szDescription
                        objFunctions.Fields("FunctionType") = objItem.m_eFunction
                        objFunctions.Update()
                    End If
                    objFunctions.Close()
                End If
            Next
        End If
        ' Leaves Me closed, so the caller can open its own query afterwards.
        Me.Close()
    End Sub

    ''' <summary>
    ''' m_arrFunctions is keyed by the member name (e.g. "PaidOut"), not by the number, and it keeps
    ''' add order. Every lookup in this class reaches it by calling ToString on a FunctionKey.
    ''' </summary>
    Private Sub AddFunction(ByVal objFunction As cFunctionKeyTypes)
        ' Creates the collection on first use. The first AddFunction call in the constructor is
        ' therefore what makes m_arrFunctions non-Nothing and stops later constructors from
        ' rebuilding it.
        If m_arrFunctions Is Nothing Then m_arrFunctions = New cCollection
        ' Keyed by enum name: FunctionKey.PaidOut gives "PaidOut". A value with no member would
        ' give its digits, such as "18", as its key.
        m_arrFunctions.AddItem(objFunction.m_eFunction.ToString, objFunction)
    End Sub

    ''' <summary>
    ''' Default property returning the static definition for a key. Gives Nothing for a value with
    ''' no definition, such as an unassigned number.
    ''' </summary>
    Default ReadOnly Property GetFunction(ByVal eFunction As FunctionKey) As cFunctionKeyTypes
        Get
            '/* Return the item */
            If m_arrFunctions.Contains(eFunction.ToString) Then
                ' Example: GetFunction(FunctionKey.Clear) returns the definition whose description
                ' is "Clear" and whose payment-screen flag is set.
                Return m_arrFunctions.Item(eFunction.ToString)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Two steps: lOffset is a FunctionNo looked up in the cache, and that row's FunctionType then
    ''' selects the static definition. Several rows may carry one FunctionType (GetFunctionsFromType
    ''' collects them), so a row's number need not equal its type. Returns Nothing if either step
    ''' fails.
    ''' </summary>
    ReadOnly Property GetFunctionFromOffset(lOffset As Long) As cFunctionKeyTypes
        Get
            ' Example: a row with FunctionNo 300 and FunctionType 132 gives the Paid Out
            ' definition for an offset of 300. An offset with no cached row gives Nothing.
            Dim objrec As cFunctionsRec = FindCache(lOffset)
            If objrec IsNot Nothing Then
                ' The type's name is the key, so a FunctionType with no enum member fails here
                ' even though the row itself was found.
                If m_arrFunctions.Contains(objrec.m_eFunctionType.ToString) Then
                    Return m_arrFunctions.Item(objrec.m_eFunctionType.ToString)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns every cached row of the type, or an empty list when none match. Unlike FindCache,
    ''' this does not load the cache, so it returns an empty list before Cache has run. Any
    ''' exception is swallowed and whatever was collected so far is returned.
    ''' </summary>
    Public Function GetFunctionsFromType(eType As FunctionKey) As ArrayList
        ' Created before the Try, so the caller always gets a list, never Nothing.
        Dim arrItems As New ArrayList
        Try
            ' Tests the field instead of calling Cache, which is why this returns an empty list
            ' before any load.
            If m_Cache IsNot Nothing Then
                Dim oEnumerator As IDictionaryEnumerator = m_Cache.GetEnumerator()
                Dim de As DictionaryEntry
                Dim objFunction As cFunctionsRec
                While (oEnumerator.MoveNext())
                    de = oEnumerator.Current
                    objFunction = de.Value
                    ' With only seeded rows, FunctionKey.Clear collects just row 12. Any further
                    ' rows programmed with the same type are collected too.
                    If objFunction.m_eFunctionType = eType Then
                        arrItems.Add(objFunction)
                    End If
                End While
            End If
        Catch ex As Exception

        End Try
        Return arrItems
    End Function
    ''' <summary>
    ''' lFunctionNo is a row number, resolved through its FunctionType. An unknown number or an
    ''' undefined type gives False, meaning no sign-on is required.
    ''' </summary>
    Public ReadOnly Property MustBeSignedOn(ByVal lFunctionNo As Long) As Boolean
        Get
            ' Example: with seeded rows, row 14 resolves to Open Table and gives True, while row
            ' 13 resolves to Exit Mode and gives False.
            Dim objrec As cFunctionsRec = FindCache(lFunctionNo)
            If objrec IsNot Nothing Then
                If m_arrFunctions.Contains(objrec.m_eFunctionType.ToString) Then
                    ' The collection item is cast to cFunctionKeyTypes so its sign-on flag can be
                    ' read.
                    Return CType(m_arrFunctions.Item(objrec.m_eFunctionType.ToString), cFunctionKeyTypes).m_bMustBeSignedOn
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True: a null key, a number not in the cache, and a type with no definition all
    ''' allow the key in wastage mode.
    ''' </summary>
    Public ReadOnly Property AllowedInWastageMode(ByVal objKey As CustomControl.KeyboardControl.cButton) As Boolean
        Get
            ' A Nothing key skips straight to the final True.
            If objKey IsNot Nothing Then
                ' For a function key, KeyOffset is the FunctionKey value itself. The cast does not
                ' check that the value is defined; an undefined value misses the name lookup and
                ' gives True.
                If objKey.KeyType = CustomControl.KeyboardControl.cButton.enumKeyTypes.eFunction Then
                    ' Example: a function key with KeyOffset 14 reads the Open Table definition
                    ' and gives False. One with KeyOffset 2 reads key_0 and gives True.
                    Dim eFunction As FunctionKey = objKey.KeyOffset
                    If m_arrFunctions.Contains(eFunction.ToString) Then
                        Return CType(m_arrFunctions.Item(eFunction.ToString), cFunctionKeyTypes).m_bAllowedInWastageMode
                    Else
                        Return True
                    End If
                Else
                    ' For every other key type, KeyOffset is taken as a FunctionNo and resolved
                    ' through the cache to its FunctionType.
                    Dim objFuncRec As cFunctionsRec = FindCache(objKey.KeyOffset)
                    ' When the number is not cached, this branch ends without returning, and
                    ' control reaches the True at the end.
                    If objFuncRec IsNot Nothing Then
                        Dim eFunction As FunctionKey = objFuncRec.m_eFunctionType
                        If m_arrFunctions.Contains(eFunction.ToString) Then
                            Return CType(m_arrFunctions.Item(eFunction.ToString), cFunctionKeyTypes).m_bAllowedInWastageMode
                        Else
                            Return True
                        End If
                    End If
                End If
            End If
            ' Reached for a Nothing key and for a FunctionNo that is not in the cache.
            Return True
        End Get
    End Property

#End Region

#Region "Function to populate a listview."
    ''' <summary>
    ''' Lists table rows (number and description) in FunctionNo order, with the clause from
    ''' MakeFilter added to the query. The view is cleared even if Open fails.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As EposDatabase.cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        ' Then clear out the current ones...
        objView.ClearItems()
        ' MakeFilter's text is joined straight after the table name with no separator, so when not
        ' empty it must start with its own space and clause keyword. An empty result lists every
        ' row.
        Dim szFilters As String = MakeFilter(szFilterField, szFilter)
        Dim szField As String = "FunctionNo"
        ' Only FunctionNo and Description are fetched, so those are the only columns the loop can
        ' read.
        If Open("SELECT FunctionNo,Description FROM " & TableName & szFilters & " ORDER BY " & szField, True) Then
            Do Until EOF
                ' Rows with FunctionNo 0 or below are left out.
                If Me.Fields(szField) > 0 Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    ' Column 1 and ItemData both get FunctionNo, so a selection hands back the row
                    ' number.
                    objItem(1, 1) = Me.Fields(szField)
                    ' StringValue supplies the text column, while Fields supplies the numbers.
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.Fields(szField)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            ' This Close is inside the If, so it runs only when Open succeeded.
            Close()
        End If
    End Sub
#End Region

#Region "Function to populate a combobox."
    ''' <summary>
    ''' Lists the static definitions, not table rows, in add order. ItemData is the FunctionKey
    ''' value and ItemData2 the definition itself. Entries with an empty description are skipped.
    ''' </summary>
    Public Sub InitFunctionTypesCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        ' BeginUpdate and EndUpdate bracket the refill, so the combo redraws once at the end.
        With objCombo
            .BeginUpdate()
            .Items.Clear()
            ' Column widths are fixed at 25 and 200 here, rather than worked out from sample
            ' characters as in InitCombo.
            .AddCol(1, 25)
            .AddCol(2, 200)
            ' The source is the shared definitions, so this list is the same whatever rows the
            ' table holds.
            For Each objKey As cFunctionKeyTypes In m_arrFunctions.Items
                If objKey IsNot Nothing Then
                    If objKey.m_szDescription <> "" Then
                        Dim objItem As New CustomControl.ComboBoxExItem
                        ' Column 1 is given the key's enum value: the Paid Out entry carries 132.
                        objItem(1) = objKey.m_eFunction
                        objItem(2) = objKey.m_szDescription
                        objItem.ItemData = objKey.m_eFunction
                        ' ItemData2 is the shared definition object. A caller that changes its
                        ' fields changes the definition for every instance in the process.
                        objItem.ItemData2 = objKey
                        .Items.Add(objItem)
                    End If
                End If
            Next
            .EndUpdate()
        End With
    End Sub
    ''' <summary>
    ''' Same source and order as InitFunctionTypesCombo, shown in a list view with number and
    ''' description columns.
    ''' </summary>
    Public Sub InitFunctionTypesListView(objList As CustomControl.RoundedListview)
        objList.ClearItems()
        ' A 45-wide number column and a 400-wide function column.
        objList.AddCol(1, 1, 45, StringAlignment.Near, "No")
        objList.AddCol(2, 1, 400, StringAlignment.Near, "Function")
        For Each objKey As cFunctionKeyTypes In m_arrFunctions.Items
            If objKey IsNot Nothing Then
                If objKey.m_szDescription <> "" Then
                    Dim objItem As New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = objKey.m_eFunction
                    objItem(2, 1) = objKey.m_szDescription
                    objItem.ItemData = objKey.m_eFunction
                    ' The same shared object reference as in the combo version.
                    objItem.ItemData2 = objKey
                    objList.AddItem(objItem)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Lists table rows with FunctionNo above 0 in number order. Close runs whether or not Open
    ''' succeeded.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        With objCombo
            .BeginUpdate()
            .Items.Clear()
            ' Column widths come from sample text: six nines and forty X characters.
            .AddColFromChars(1, "999999") : .AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")
            ' Populate the combobox.
            Dim szFields As String = "FunctionNo,Description"
            Dim szField As String = "FunctionNo"
            ' No filter here, unlike InitProgramView, so every row is read, in number order.
            If Open("SELECT " & szFields & " FROM " & TableName & " ORDER BY " & szField, True) Then
                Do Until EOF
                    ' Rows with FunctionNo 0 or below are not offered.
                    If Me.Fields(szField) > 0 Then
                        Dim objItem As New CustomControl.ComboBoxExItem
                        objItem(1) = Me.Fields(szField)
                        objItem(2) = Me.StringValue("Description")
                        objItem.ItemData = Me.Fields(szField)
                        .Items.Add(objItem)
                    End If
                    MoveNext()
                Loop
            End If
            ' Closes whether or not Open succeeded.
            Close()
            .EndUpdate()
        End With
    End Sub
#End Region

#Region "listview"
    ''' <summary>
    ''' Lists rows whose FunctionType has a definition, filtered by the flag for the given screen.
    ''' QuickService uses the main-screen flag. Screens with no case here (HandHeldMainScreen,
    ''' KioskMode, MainMenuScreen) get every row.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView, eScreenType As ScreenType)
        ' Clears before BeginUpdate, the reverse of the ListBoxEx version.
        objView.Items.Clear()
        ' OrderBy is set on this instance before Find, so rows come back in FunctionNo order.
        OrderBy = "FunctionNo"
        objView.BeginUpdate()
        Dim bItAdded As Boolean
        ' An empty criterion selects every row, so the screen check below is the only filtering.
        If Find("", True) Then
            Do Until EOF
                ' FunctionType, not FunctionNo, selects the definition; an undefined type's name
                ' is just its digits and finds nothing.
                Dim eFunction As FunctionKey = CType(Fields("FunctionType"), FunctionKey)
                ' The IsNot Nothing test below catches a type name that has no definition.
                Dim objFuncType As cFunctionKeyTypes = m_arrFunctions.Item(eFunction.ToString)
                If objFuncType IsNot Nothing Then
                    bItAdded = False
                    ' Example: on the TablePlan screen the Table Plan row is not listed, because
                    ' that definition sets the main-screen flag but not the table-plan one. On
                    ' Programming, the Exit Mode row is listed.
                    Select Case eScreenType
                        Case ScreenType.MainScreen
                            If objFuncType.m_bMainScreen Then bItAdded = True
                        Case ScreenType.Programming
                            If objFuncType.m_bProgramming Then bItAdded = True
                        Case ScreenType.QuickService
                            If objFuncType.m_bMainScreen Then bItAdded = True
                        Case ScreenType.PayMentScreen
                            If objFuncType.m_bPaymentScreen Then bItAdded = True
                        Case ScreenType.TablePlan
                            If objFuncType.m_bTablePlan Then bItAdded = True
                        Case ScreenType.CondimentScreen
                            If objFuncType.m_bCondimentsScreen Then bItAdded = True
                        Case ScreenType.Reports
                            If objFuncType.m_bReportsScreen Then bItAdded = True
                        ' Covers HandHeldMainScreen, KioskMode, MainMenuScreen and any value with
                        ' no member, such as a cast 1.
                        Case Else
                            bItAdded = True
                    End Select
                    If bItAdded Then
                        Dim objItem As New ListViewItem
                        ' Text and Tag carry FunctionNo, so callers receive the row number rather
                        ' than the type.
                        objItem.Text = Fields("FunctionNo")
                        objItem.SubItems.Add(StringValue("Description"))
                        ' Tag holds FunctionNo as returned by Fields, matching the Text column.
                        objItem.Tag = Fields("FunctionNo")
                        objView.Items.Add(objItem)
                    End If
                End If
                MoveNext()
            Loop
        End If
        ' Closes whether or not Find returned True.
        Close()
        ' Matches the BeginUpdate above and runs on both paths.
        objView.EndUpdate()
    End Sub
#End Region
#Region "listbox"
    ''' <summary>
    ''' Offers every page key except eNone. ItemData holds the enum value, 4 to 23 for Pages 1 to
    ''' 20.
    ''' </summary>
    Public Sub InitPageKeys(objView As CustomControl.ListBoxEx)
        objView.BeginUpdate()
        objView.Items.Clear()
        ' Each entry gets its own new item object before its values are set.
        Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
        ' Column 1 and ItemData are both given the enum value itself, 1 for Next Page.
        objItem(1, 1) = ePageKeys.eNextPage : objItem(2, 1) = "Next Page"
        objItem.ItemData = ePageKeys.eNextPage
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePrevPage : objItem(2, 1) = "Prev Page"
        objItem.ItemData = ePageKeys.ePrevPage
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.eFirstPage : objItem(2, 1) = "First Page"
        objItem.ItemData = ePageKeys.eFirstPage
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        ' Page 1 goes in with 4, because ePage01 is 4.
        objItem(1, 1) = ePageKeys.ePage01 : objItem(2, 1) = "Page 1"
        objItem.ItemData = ePageKeys.ePage01
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage02 : objItem(2, 1) = "Page 2"
        objItem.ItemData = ePageKeys.ePage02
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage03 : objItem(2, 1) = "Page 3"
        objItem.ItemData = ePageKeys.ePage03
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage04 : objItem(2, 1) = "Page 4"
        objItem.ItemData = ePageKeys.ePage04
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage05 : objItem(2, 1) = "Page 5"
        objItem.ItemData = ePageKeys.ePage05
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage06 : objItem(2, 1) = "Page 6"
        objItem.ItemData = ePageKeys.ePage06
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage07 : objItem(2, 1) = "Page 7"
        objItem.ItemData = ePageKeys.ePage07
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage08 : objItem(2, 1) = "Page 8"
        objItem.ItemData = ePageKeys.ePage08
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage09 : objItem(2, 1) = "Page 9"
        objItem.ItemData = ePageKeys.ePage09
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage10 : objItem(2, 1) = "Page 10"
        objItem.ItemData = ePageKeys.ePage10
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage11 : objItem(2, 1) = "Page 11"
        objItem.ItemData = ePageKeys.ePage11
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage12 : objItem(2, 1) = "Page 12"
        objItem.ItemData = ePageKeys.ePage12
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage13 : objItem(2, 1) = "Page 13"
        objItem.ItemData = ePageKeys.ePage13
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage14 : objItem(2, 1) = "Page 14"
        objItem.ItemData = ePageKeys.ePage14
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage15 : objItem(2, 1) = "Page 15"
        objItem.ItemData = ePageKeys.ePage15
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage16 : objItem(2, 1) = "Page 16"
        objItem.ItemData = ePageKeys.ePage16
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage17 : objItem(2, 1) = "Page 17"
        objItem.ItemData = ePageKeys.ePage17
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage18 : objItem(2, 1) = "Page 18"
        objItem.ItemData = ePageKeys.ePage18
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage19 : objItem(2, 1) = "Page 19"
        objItem.ItemData = ePageKeys.ePage19
        objView.Items.Add(objItem)
        objItem = New CustomControl.ListBoxEx.ListBoxExItem
        objItem(1, 1) = ePageKeys.ePage20 : objItem(2, 1) = "Page 20"
        objItem.ItemData = ePageKeys.ePage20
        ' Page 20 is the last entry, with value 23. No entry goes beyond ePage20.
        objView.Items.Add(objItem)
        ' The only EndUpdate, matching the BeginUpdate at the top.
        objView.EndUpdate()
    End Sub
#End Region
#Region "listview"
    ''' <summary>
    ''' Text holds each page key's numeric value as a string, so "4" is Page 1 and "23" is Page 20;
    ''' Tag holds the enum.
    ''' </summary>
    Public Sub InitPageKeys(objView As ListView)
        objView.BeginUpdate()
        objView.Items.Clear()
        Dim objItem As New ListViewItem
        ' Text is a typed literal while Tag is the enum. Renumbering ePageKeys would leave Text
        ' showing the old numbers while Tag follows the enum.
        objItem.Text = "1" : objItem.SubItems.Add("Next Page") : objItem.Tag = cFunctions.ePageKeys.eNextPage
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "2" : objItem.SubItems.Add("Prev Page") : objItem.Tag = cFunctions.ePageKeys.ePrevPage
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "3" : objItem.SubItems.Add("First Page") : objItem.Tag = cFunctions.ePageKeys.eFirstPage
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        ' "4" goes with Page 1, matching ePage01.
        objItem.Text = "4" : objItem.SubItems.Add("Page 1") : objItem.Tag = cFunctions.ePageKeys.ePage01
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "5" : objItem.SubItems.Add("Page 2") : objItem.Tag = cFunctions.ePageKeys.ePage02
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "6" : objItem.SubItems.Add("Page 3") : objItem.Tag = cFunctions.ePageKeys.ePage03
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "7" : objItem.SubItems.Add("Page 4") : objItem.Tag = cFunctions.ePageKeys.ePage04
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "8" : objItem.SubItems.Add("Page 5") : objItem.Tag = cFunctions.ePageKeys.ePage05
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "9" : objItem.SubItems.Add("Page 6") : objItem.Tag = cFunctions.ePageKeys.ePage06
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "10" : objItem.SubItems.Add("Page 7") : objItem.Tag = cFunctions.ePageKeys.ePage07
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "11" : objItem.SubItems.Add("Page 8") : objItem.Tag = cFunctions.ePageKeys.ePage08
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "12" : objItem.SubItems.Add("Page 9") : objItem.Tag = cFunctions.ePageKeys.ePage09
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "13" : objItem.SubItems.Add("Page 10") : objItem.Tag = cFunctions.ePageKeys.ePage10
        objView.Items.Add(objItem)
        objItem = New ListViewItem()
        objItem.Text = "14" : objItem.SubItems.Add("Page 11") : objItem.Tag = cFunctions.ePageKeys.ePage11
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "15" : objItem.SubItems.Add("Page 12") : objItem.Tag = cFunctions.ePageKeys.ePage12
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "16" : objItem.SubItems.Add("Page 13") : objItem.Tag = cFunctions.ePageKeys.ePage13
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "17" : objItem.SubItems.Add("Page 14") : objItem.Tag = cFunctions.ePageKeys.ePage14
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "18" : objItem.SubItems.Add("Page 15") : objItem.Tag = cFunctions.ePageKeys.ePage15
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "19" : objItem.SubItems.Add("Page 16") : objItem.Tag = cFunctions.ePageKeys.ePage16
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "20" : objItem.SubItems.Add("Page 17") : objItem.Tag = cFunctions.ePageKeys.ePage17
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "21" : objItem.SubItems.Add("Page 18") : objItem.Tag = cFunctions.ePageKeys.ePage18
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        objItem.Text = "22" : objItem.SubItems.Add("Page 19") : objItem.Tag = cFunctions.ePageKeys.ePage19
        objView.Items.Add(objItem)
        objItem = New ListViewItem
        ' "23" goes with Page 20, matching ePage20.
        objItem.Text = "23" : objItem.SubItems.Add("Page 20") : objItem.Tag = cFunctions.ePageKeys.ePage20
        objView.Items.Add(objItem)
        objView.EndUpdate()
    End Sub
#End Region
#Region "combobox functions."
    ''' <summary>
    ''' Same set of page keys, with the enum value passed as each item's value.
    ''' </summary>
    Public Sub InitPageKeysCombo(objCombo As CustomControl.ComboBoxEx)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        ' Example: the first item carries "Next Page" with value 1, and Page 20 carries 23. There
        ' is no number column here, unlike the two InitPageKeys versions.
        Dim objItem As New CustomControl.ComboBoxExItem("Next Page", ePageKeys.eNextPage)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Prev Page", ePageKeys.ePrevPage)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("First Page", ePageKeys.eFirstPage)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 1", ePageKeys.ePage01)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 2", ePageKeys.ePage02)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 3", ePageKeys.ePage03)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 4", ePageKeys.ePage04)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 5", ePageKeys.ePage05)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 6", ePageKeys.ePage06)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 7", ePageKeys.ePage07)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 8", ePageKeys.ePage08)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 9", ePageKeys.ePage09)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 10", ePageKeys.ePage10)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 11", ePageKeys.ePage11)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 12", ePageKeys.ePage12)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 13", ePageKeys.ePage13)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 14", ePageKeys.ePage14)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 15", ePageKeys.ePage15)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 16", ePageKeys.ePage16)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 17", ePageKeys.ePage17)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 18", ePageKeys.ePage18)
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem("Page 19", ePageKeys.ePage19)
        objCombo.Items.Add(objItem)
        ' The last of 23 entries.
        objItem = New CustomControl.ComboBoxExItem("Page 20", ePageKeys.ePage20)
        objCombo.Items.Add(objItem)
        objCombo.EndUpdate()
    End Sub
#End Region

#Region "ListView"
    ''' <summary>
    ''' A fixed set of condiment selections 1 to 9; Tag is the selection number.
    ''' </summary>
    Public Sub InitCondimentKeys(ByVal objView As ListView)
        objView.BeginUpdate()
        objView.Items.Clear()
        ' Nine entries. The loop counter is used as the text, as the label suffix and as the Tag.
        For lRecNo As Integer = 1 To 9
            Dim objItem As New ListViewItem
            ' The Integer is converted to its string form, so Text reads "1" to "9".
            objItem.Text = lRecNo
            objItem.SubItems.Add("Condiment Selection " & lRecNo)
            ' Tag holds a boxed Integer, not a string.
            objItem.Tag = lRecNo
            objView.Items.Add(objItem)
        Next
        objView.EndUpdate()
    End Sub
#End Region

#Region "listbox"
    ''' <summary>
    ''' Same selections 1 to 9, with ItemData holding the number.
    ''' </summary>
    Public Sub InitCondimentKeys(objView As CustomControl.ListBoxEx)
        objView.BeginUpdate()
        objView.Items.Clear()
        ' The same 1 to 9 range as the ListView version.
        For lRecNo As Integer = 1 To 9
            Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
            objItem(1, 1) = lRecNo
            objItem(2, 1) = "Condiment Selection " & lRecNo
            ' ItemData gets the Integer itself.
            objItem.ItemData = lRecNo
            objView.Items.Add(objItem)
        Next
        objView.EndUpdate()
    End Sub
#End Region

    ''' <summary>
    ''' ListBoxEx counterpart of InitListView. Here HandHeldMainScreen and KioskMode use the
    ''' main-screen flag, whereas the ListView version lists every row for them. MainMenuScreen
    ''' still gets every row.
    ''' </summary>
    Public Sub InitListView(objView As CustomControl.ListBoxEx, eScreenType As ScreenType)
        ' BeginUpdate comes before clearing here, unlike in the ListView version.
        objView.BeginUpdate()
        objView.Items.Clear()
        OrderBy = "FunctionNo"
        Dim bItAdded As Boolean
        If Find("", True) Then
            Do Until EOF
                ' As in the ListView version, FunctionType, not FunctionNo, picks the definition
                ' through its enum name.
                Dim eFunction As FunctionKey = CType(Fields("FunctionType"), FunctionKey)
                Dim objFuncType As cFunctionKeyTypes = m_arrFunctions.Item(eFunction.ToString)
                If objFuncType IsNot Nothing Then
                    bItAdded = False
                    Select Case eScreenType
                        Case ScreenType.MainScreen
                            If objFuncType.m_bMainScreen Then bItAdded = True
                        ' HandHeldMainScreen and KioskMode use the main-screen flag in this
                        ' version.
                        Case ScreenType.HandHeldMainScreen
                            If objFuncType.m_bMainScreen Then bItAdded = True
                        Case ScreenType.KioskMode
                            If objFuncType.m_bMainScreen Then bItAdded = True
                        Case ScreenType.Programming
                            If objFuncType.m_bProgramming Then bItAdded = True
                        Case ScreenType.QuickService
                            If objFuncType.m_bMainScreen Then bItAdded = True
                        Case ScreenType.PayMentScreen
                            If objFuncType.m_bPaymentScreen Then bItAdded = True
                        Case ScreenType.TablePlan
                            If objFuncType.m_bTablePlan Then bItAdded = True
                        Case ScreenType.CondimentScreen
                            If objFuncType.m_bCondimentsScreen Then bItAdded = True
                        Case ScreenType.Reports
                            If objFuncType.m_bReportsScreen Then bItAdded = True
                        ' Here only MainMenuScreen and values with no member reach this case.
                        Case Else
                            bItAdded = True
                    End Select
                    If bItAdded Then
                        Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
                        ' ItemData is the row's FunctionNo, not its FunctionType.
                        objItem(1, 1) = Fields("FunctionNo")
                        objItem(2, 1) = StringValue("Description")
                        ' A selection hands back the row number.
                        objItem.ItemData = Fields("FunctionNo")
                        objView.Items.Add(objItem)
                    End If
                End If
                MoveNext()
            Loop
        End If
        ' Closes whether or not Find succeeded.
        Close()
        objView.EndUpdate()
    End Sub

End Class
