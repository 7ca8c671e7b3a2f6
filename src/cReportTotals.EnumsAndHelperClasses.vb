' Holds the supporting types and numbering used by cReportTotals, a cRecordset. cProcessItem keeps
' one sold line's quantities, values, clerk, group and reason numbers in memory, and derives flags
' for corrected lines and for training or wastage lines. cLevelTotal loads one stored total row
' through InitFromDatabase, mapping the columns ending L1 to L4 onto the fields ending 1 to 4.
' cReturnedTotalsResult carries the same four-slot quantity, value, stock and weight figures back
' to a caller. The enums number function counts, offset types, report types, reports, commands and
' report levels; the report number comes from the ReportType column, so these values are part of
' the stored data.
Partial Public Class cReportTotals
    Inherits cRecordset

#Region "Inner Class cProcessItem"
    ''' <summary>
    ''' Summary of cProcessItem.
    ''' </summary>
    <Serializable()> _
    Private Class cProcessItem
        ''' <summary>
        ''' Private to cReportTotals and marked Serializable; every field is public and set
        ''' directly, with no checks, so any value range is the caller's responsibility.
        ''' </summary>
        Public m_dQty As Double
        Public m_dValue As Double
        ''' <summary>
        ''' The comped value is a Decimal while the other amounts are Double; adding it to them
        ''' yields a Double.
        ''' </summary>
        Public m_dCompedValue As Decimal
        Public m_bStored As Boolean
        Public m_dStockQty As Double
        Public m_iTerminalNo As Integer
        Public m_eAddSource As cTransItem.eAddSource
        Public m_bRecalledTrans As Boolean
        Public m_dPluWeight As Double
        Public m_eLineType As cTransItem.eLineTypes
        Public m_bHiddenOnJournal As Boolean
        Public m_eLineSalesType As cTransItem.eLineSaleType
        Public m_eLineSalesMode As cTransItem.eLineSalesMode
        Public m_lPriceLevel As Long
        Public m_iModifierNo As Integer
        Public m_iCompCode As Integer
        Public m_iCIDType As Integer
        Public m_lOffset As Long
        Public m_lClerkSoldItem As Long
        Public m_lClerkCorrectedItem As Long
        Public m_lClerkCompedItem As Long
        Public m_lAdjustmentNo As Long
        Public m_lMajorGroup As Long
        Public m_lSalesGroup As Long
        Public m_lPrimaryGroup As Long  ' Included Primary Group Numbers
        Public m_szTimeSold As String
        Public m_lRefundReason As Long
        Public m_lReasonCode As Long
        Public m_lTaxNo As Long
        Public m_lTaxGroupNo As Long
        Public m_lSeatingArea As Long
        Public m_lAdjustmentReason As Long
        Public m_lIntervalNo As Long
        Public m_lPaidOutReason As Long
        Public m_iHourSold As Integer
        Public m_bServiceCharge As Boolean
        Public m_eCorrectionStatus As cTransItem.eCorrectionType
        Public m_eRefundType As cTransItem.eRefundType
        Public m_szAltDesc As String
        Public m_dTaxTotalNonAddOn As Double
        Public m_dStockModifier As Double
        Public m_dTaxTotalAddOn As Double
        Public m_bAddsToSubTotal As Boolean
        Public m_lCorrectReason As Long             ' Store in memory as lost in Clear of transitem!!
        Public m_lClerkManagerOverride As Long
        Public m_iSoldOnECR As Integer ' PC-6341
        ''' <summary>
        ''' These two start as empty strings, unlike the other string fields, which start as
        ''' Nothing, so Length and similar members can be read without a Nothing check.
        ''' </summary>
        Public m_szStringData1 As String = String.Empty     ' Card Scheme -  PC-3494
        Public m_szEFTCardScheme As String = String.Empty   ' Card Scheme -  PC-3494

        ''' <summary>
        ''' True for the two clerk correction kinds, before or after store; any other correction
        ''' status gives False.
        ''' </summary>
        Public ReadOnly Property ClerkCorrected() As Boolean
            Get
                Select Case m_eCorrectionStatus
                    Case cTransItem.eCorrectionType.eClerkCorrected, cTransItem.eCorrectionType.eClerkCorrectedAfterStore
                        Return True

                    Case Else
                        Return False

                End Select
            End Get
        End Property

        ''' <summary>
        ''' True when the sales type marks wastage or the sales mode marks training; either alone is
        ''' enough. For example, a wastage line sold in training mode returns True from the first
        ''' test.
        ''' </summary>
        Public ReadOnly Property TrainingOrWastage() As Boolean
            Get
                ' We treat wastage and training the same.
                If m_eLineSalesType = cTransItem.eLineSaleType.eWasteage Then
                    Return True
                    ' Check if the line is a training sale.
                ElseIf m_eLineSalesMode = cTransItem.eLineSalesMode.eTraining Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Sleep(0) gives up the rest of the calling thread's time slice to any other ready thread.
        ''' No field is set, so numbers start at 0 and flags at False.
        ''' </summary>
        Public Sub New()
            System.Threading.Thread.Sleep(0)
        End Sub

    End Class
#End Region

#Region "cReturnedTotalsResult"
    ''' <summary>
    ''' Holds quantities, values, stock quantities and weights under the suffixes 1 to 4, the same
    ''' layout cLevelTotal uses, plus an error text.
    ''' </summary>
    Public Class cReturnedTotalsResult
        ' Used to pass back the totals to the caller (E.g. from GetResult).
        'Return values.
        Public m_dQty1 As Double
        Public m_dQty2 As Double
        Public m_dQty3 As Double
        Public m_dQty4 As Double

        Public m_dValue1 As Double
        Public m_dValue2 As Double
        Public m_dValue3 As Double
        Public m_dValue4 As Double

        Public m_dStockQty1 As Double
        Public m_dStockQty2 As Double
        Public m_dStockQty3 As Double
        Public m_dStockQty4 As Double

        Public m_dWeight1 As Double
        Public m_dWeight2 As Double
        Public m_dWeight3 As Double
        Public m_dWeight4 As Double

        Public m_szError As String

        Public Sub New()
            ' Starts empty rather than Nothing, so callers can read its Length directly.
            m_szError = String.Empty
        End Sub
    End Class
#End Region

#Region "cLevelTotal"
    ''' <summary>
    ''' One stored total: the report and offsets it belongs to, the terminal it came from, and four
    ''' figures for each measure.
    ''' </summary>
    Public Class cLevelTotal
        Public m_lID As Long        ' Report ID.
        Public m_eReportType As eNumReports     ' Type total.
        Public m_lReportOffset As Long          ' Within report offset
        Public m_lSubReportOffset As Long       ' L1 / L2 / L3  Offset.
        Public m_lSubReportOffset2 As Long ' L2/L3 offset combined.
        Public m_dVal1 As Double
        Public m_dVal2 As Double
        Public m_dVal3 As Double
        Public m_dVal4 As Double
        Public m_dQty1 As Double
        Public m_dQty2 As Double
        Public m_dQty3 As Double
        Public m_dQty4 As Double
        Public m_dStockQty1 As Double
        Public m_dStockQty2 As Double
        Public m_dStockQty3 As Double
        Public m_dStockQty4 As Double
        Public m_dWeight1 As Double
        Public m_dWeight2 As Double
        Public m_dWeight3 As Double
        Public m_dWeight4 As Double
        Public m_iTerminalNo As Integer         ' Terminal extracted from.

        ''' <summary>
        ''' Leaves every field at its default of 0, ready for InitFromDatabase to fill from a row.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reads the current row of dbRec by column name; suffix L1 to L4 maps to field suffix 1 to
        ''' 4, e.g. RepValueL3 goes to m_dVal3. The integer ReportType is assigned to the enum as
        ''' is, so a number with no eNumReports member is kept unchanged.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            ' Initialise from database record.
            m_eReportType = dbRec.IntValue("ReportType")
            m_lReportOffset = dbRec.LongValue("ReportOffset")
            m_lSubReportOffset = dbRec.LongValue("SubReportOffset")
            m_lSubReportOffset2 = dbRec.LongValue("SubReportOffset2")
            m_lID = dbRec.LongValue("ID")
            m_dQty1 = dbRec.DoubleValue("RepQuantityL1")
            m_dQty2 = dbRec.DoubleValue("RepQuantityL2")
            m_dQty3 = dbRec.DoubleValue("RepQuantityL3")
            m_dQty4 = dbRec.DoubleValue("RepQuantityL4")

            m_dStockQty1 = dbRec.DoubleValue("RepStockQuantityL1")
            m_dStockQty2 = dbRec.DoubleValue("RepStockQuantityL2")
            m_dStockQty3 = dbRec.DoubleValue("RepStockQuantityL3")
            m_dStockQty4 = dbRec.DoubleValue("RepStockQuantityL4")

            m_dVal1 = dbRec.DoubleValue("RepValueL1")
            m_dVal2 = dbRec.DoubleValue("RepValueL2")
            m_dVal3 = dbRec.DoubleValue("RepValueL3")
            m_dVal4 = dbRec.DoubleValue("RepValueL4")

            m_dWeight1 = dbRec.DoubleValue("RepWeightL1")
            m_dWeight2 = dbRec.DoubleValue("RepWeightL2")
            m_dWeight3 = dbRec.DoubleValue("RepWeightL3")
            m_dWeight4 = dbRec.DoubleValue("RepWeightL4")

            m_iTerminalNo = dbRec.IntValue("TerminalNo")

        End Sub

    End Class
#End Region

    ''' <summary>
    ''' Delegate type for a method that takes a form plus path, title and message strings; an
    ''' instance can be handed to the form's Invoke so the call runs on that form's own thread.
    ''' </summary>
    Private Delegate Sub DelegateSafeShowMessage(ByVal objForm As System.Windows.Forms.Form, ByVal szAppPath As String, ByVal szTitle As String, ByVal szMsg As String)

#Region "Enums"
    ''' <summary>
    ''' Some names also appear in eNumReportTypes with different numbers, e.g. PaidOut is 16 here
    ''' and 42 there. A value cast from one enum to the other therefore lands on a different member.
    ''' </summary>
    Public Enum eFunctionCounts As Integer
        eNone = 0
        eCorrections = 1
        eRefundBackToStock = 2
        eNoSale = 3
        eTrainingSales = 4
        eCorrectionsAfterStore = 5
        eTransCount = 6
        eTips = 7
        eRemovedServiceCharge = 8
        eCovers = 9
        eServiceCharge = 10
        eRefundNoStock = 11
        eVoidTransactions = 12
        eEFTGratuity = 13
        eEFTCashBack = 14
        eOnAccount = 15
        ePaidOut = 16
        eFloat = 17
        ePaidIn = 18
        eRoomSettleMents = 19
        eComplimentary = 20
        eWastage = 21
        eSalesRoundingAdjustment = 22
        eDepositReceived = 23
        eLedgerSettlement = 24
        eEFTCharityDonation = 25
        eWebOrdersSettled = 26
        eGiftCardSales = 27
        eExtraCharge = 28
        eRecallTransaction = 29
        eDRSPaidOut = 30
        eClock = 31
    End Enum

    ''' <summary>
    ''' Numbering matches eNumReportTypes for 0 to 5 and diverges from 6, where this enum has
    ''' PriceLevel and that one has Corrections.
    ''' </summary>
    Public Enum eNumMainOffsetTypes As Integer
        None = 0
        SalesGroups = 1
        MajorGroups = 2
        Clerk = 3
        PLU = 4
        Adjustment = 5
        PriceLevel = 6
        Medias = 7
        FunctionCounts = 8
        TimeZones = 9
        CID = 10
        Modifiers = 11
        AdjustmentReasons = 12
        AgeVerificationPassOrFail = 13
        Age = 14
        Tax = 15
        TaxType = 16
        Seatingarea = 17
        GrossTotalNo = 18
        CompReasons = 19
        RefundReasons = 20
        IntervalNumber = 21
        PaidOutReasons = 22
        Hour = 23
        TaxGroup = 24
        CustomerVerificationReason = 25
        PaidInReasons = 26
        PrimaryGroups = 27
        CorrectionReasons = 28
        VoidTransReasons = 29
        ClerkManagerOverride = 30
        EFTCardScheme = 31
        RoomChargeCode = 32
        NoSaleReasons = 33
        DRsNo = 34
    End Enum

    ''' <summary>
    ''' Shares several names with the two enums above but not their numbers; DRsNo, for instance, is
    ''' 34 in eNumMainOffsetTypes and 71 here.
    ''' </summary>
    Public Enum eNumReportTypes As Integer
        None = 0
        SalesGroups = 1
        MajorGroups = 2
        Clerk = 3
        PLU = 4
        Adjustment = 5
        Corrections = 6
        Refunds = 7
        PriceLevel = 8
        Medias = 9
        FunctionCount = 10
        TimeZoned = 11
        CID = 12
        NoSale = 13
        Training = 14
        AgeVerificationPass = 15
        AgeVerificationFail = 16
        CorrectionsAfterStore = 17
        Tax = 18
        GrossTotal1 = 19
        GrossTotal2 = 20
        CashDecTotals = 21
        GrossTotals = 22
        Age = 23
        CompReason = 24
        TransactionCount = 25
        DrawerLiftTotals = 26
        RefundReason = 27
        Tips = 28
        RemovedServiceCharge = 29
        Modifier = 30
        PluTaxNo = 31
        SeatingArea = 32
        Covers = 33
        ServiceCharge = 34
        Voids = 35
        VoidTransactions = 36
        NoChangeGiven = 37
        EFTGratuity = 38
        EFTCashBack = 39
        AdjustMentReason = 40
        OnAccount = 41
        PaidOut = 42
        InterValNumber = 43
        PaidOutReasons = 44
        Hour = 45
        Float = 46
        PluTaxGroupNo = 47
        PaidInReasons = 48
        PaidIn = 49
        PrimaryGroup = 50
        IsTaxAddOn = 51
        CorrectionReasons = 52
        VoidTransReasons = 53
        RoomSettlements = 54
        Complimentary = 55
        Wastage = 56
        SaleRoundingAdjustment = 57
        ClerkManagerOverride = 58
        ClerkManagerRefundOverride = 59
        DepositRecieved = 60
        LedgerSettleMents = 61
        EFTCharityDonation = 62
        WebOrderSettlements = 63
        GiftCardSales = 64
        ItemOffset = 65
        ClerkCorrected = 66
        NoSaleReason = 67
        ClerkComped = 68
        ExtraChargeSales = 69
        RecallTransaction = 70
        DRsNo = 71
        DRSPaidOut = 72
    End Enum

    ''' <summary>
    ''' Values jump from 69 to 76 and skip 79, so the numbers are not positions in a sequence.
    ''' ReportType values read from the database map onto these members directly, so existing
    ''' members must keep their numbers.
    ''' </summary>
    Public Enum eNumReports As Integer
        Unknown = 0
        PluBylevel = 1
        SalesGroups = 2
        MajorGroups = 3
        Adjustments = 4
        ClerkByMedia = 5
        ClerkByPLU = 6
        ConsolidatedPlu = 7
        FunctionCounts = 8
        FunctionCountsByClerk = 9
        TimeZoned = 10
        TimeZonedBySalesGroup = 11
        TimeZonedByMajorGroup = 12
        ConsolidatedMedia = 13
        CIDTotals = 14
        AgeVerification = 15
        PluBySeatingArea = 16
        TaxTotals = 17
        ASPHByTimeZone = 18
        GrossTotals = 19
        TaxTotalsByTimeZone = 20
        CashDecTotals = 21
        Complimentary = 22
        DrawerLiftTotals = 23
        RefundReasons = 24
        RefundReasonsByPlu = 25
        TimeAttendance = 26
        TaxSales = 27
        DiscountByPlu = 28
        PluByModifier = 29
        PluTaxSales = 30
        SeatAreaPluTaxSales = 31
        AgeVerificationByClerk = 32
        TaxTotalsByType = 33
        DrawerLiftTotalsByClerk = 34
        AdjustmentsByReason = 35
        ClerkAdjustmentsByReason = 36
        IntervalDrinksConsolidated = 37
        IntervalDrinks = 38
        KVStatCounters = 39
        PluByGroup = 40
        PaidOutByReason = 41
        AdjustmentsByPluDiscount = 42
        CustomerVerificationByTimeZone = 43
        PaidInByReason = 44
        TrackMovements = 45
        SalesGroupAfterDiscount = 46
        PluAfterDiscount = 47
        PluByPrimaryGroup = 48
        PrimaryGroup = 49
        CorrectionByClerkByReason = 50
        VoidTransByClerkByReason = 51
        PluStock = 52
        TaxTotalsByClerk = 53
        PluTaxTotalsByTimeZone = 54
        PluStockStream = 55
        PluDiscountByClerkByHour = 56
        SaleRoundingAdjustment = 57
        PluTaxSalesByClerk = 58
        AuthorisedFunctionCountsByClerk = 59
        TimeZoneByPluDisc = 60
        TimeZoneByPlu = 61
        MediaStream = 62
        AdjustmentByTaxNo = 63
        ItemsPostedToRoom = 64
        NoSaleReasons = 65
        MajorGroupAfterDiscount = 66
        PrimaryGroupAfterDiscount = 67
        MajorGroupByTaxCodeGross = 68
        MajorGroupByTaxCodeNet = 69
        EFTCardSchemeTotals = 76
        ClerkMediaReconciliation = 77
        TimeZonedByAdjustment = 78
        ClosedTablesReport = 80
        OpenTracks = 81
        NoChangeGiven = 82
        CustomCashDecTotals = 83
        LabourCost = 84
        LabourClerkSales = 85
        LabourClerkTotalSales = 86
        LabourClockedOn = 87
        TableSummary = 88
        PluByClerkByHour = 89
        ClerkByMajorGroup = 90
        ClerkByAdjustment = 91
        ClerkBySalesGroup = 92
        PluWeightByLevel = 93
        PluByMajorGroup = 94
        AveragePluWeightPrice = 95
        SalesGroupBySeatingArea = 96
        MajorGroupBySeatingArea = 97
        TimeZonedByMedia = 98
        Journal = 99
        DRSTotals = 100
        CustomTotal1 = 101
        CustomTotal2 = 102
        CustomTotal3 = 103
        CustomTotal4 = 104
        CustomTotal5 = 105
        RenvaDexCommand = 106
    End Enum

    ''' <summary>
    ''' Skips 9, going from FailedLiveStore at 8 to EFTCardSchemeTotals at 10.
    ''' </summary>
    Public Enum eNumRenvaDexCommands As Integer
        None = 0
        EndOfDay = 1
        ClearSalesData = 2
        ClosedTableReportData = 3
        TALogoff = 4
        TAOffLineLogon = 5
        TAOffLineLogoff = 6
        ClerkUpdateRec = 7
        FailedLiveStore = 8
        EFTCardSchemeTotals = 10
        TABreakInBreakOutOffLine = 11
    End Enum

    ''' <summary>
    ''' Starts at 1 with no zero member, so an unassigned eReportLevel variable holds 0, which
    ''' matches none of the three levels.
    ''' </summary>
    Public Enum eReportLevel As Integer
        eLevel1 = 1
        eLevel2 = 2
        eLevel3 = 3
    End Enum
#End Region

End Class
