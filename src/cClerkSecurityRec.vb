''' <summary>
''' One ClerkSecurity row. The flags are the bits of Flags1 to Flags4, numbered 1 to 16 as
''' cClerkSecurity.InitFlagDescriptions captions them; bits this class has no member for are
''' skipped.
''' </summary>
Public Class cClerkSecurityRec
    Public m_lSecurityLevel As Long
    Public m_szDescription As String = String.Empty
    Public m_lKeyboardLevel As Long
    Public m_lPriceLevel As Long
    Public m_lFloorPlan As Long

    'Flags1
    Public m_bAllowedSalesMode As Boolean
    Public m_bAllowedProgramMode As Boolean
    Public m_bAllowedReportMode As Boolean
    Public m_bAllowedProgramExit As Boolean
    Public m_bAllowedErrorCorrect As Boolean
    Public m_bAllowedRefund As Boolean
    Public m_bAllowedErrorCorrectAllItems As Boolean
    Public m_bAllowErrorCorrectStoredItems As Boolean
    Public m_bAllowZeroBalanceSale As Boolean
    Public m_bAllowErrorCorrectServiceCharge As Boolean
    Public m_bAllowErrorCorrectAfterSubTotal As Boolean
    Public m_bAllowMaxQtyCoversOverride As Boolean

    'Flags2
    Public m_bLogoffClerkAfterSale As Boolean
    Public m_bCompulsoryTables As Boolean
    Public m_bCompulsoryBillNo_OnClerks As Boolean
    Public m_bCompulsoryBillNo_OnTables As Boolean
    Public m_bCompulsoryBillNo_OnTabs As Boolean
    Public m_bCompulsoryTrackNumber_OnClerks As Boolean
    Public m_bCompulsoryTrackNumber_OnTables As Boolean
    Public m_bCompulsoryTrackNumber_OnTabs As Boolean
    Public m_bAllowedToOpenAnyTableInAnyArea As Boolean
    Public m_bAllowedToSelectLocalMode As Boolean

    'Flags3
    Public m_bAllowincreaseTrackSpendLimit As Boolean
    Public m_bShowShutDownOnMainPage As Boolean
    Public m_bOverrideErrorCorrectSecondsRestriction As Boolean
    Public m_bAllowNegativeSale As Boolean
    Public m_bAllowKioskManagement As Boolean
    Public m_bAllowEftBillRelease As Boolean
    Public m_bIgnoreTerminalRestriction As Boolean

    'Flags4
    Public m_bAllowUnlockTerminal As Boolean
    Public m_bAllowReportsWithOpenTracks As Boolean
    Public m_bCompulsoryPagerNo_OnClerks As Boolean
    Public m_bCompulsoryPagerNo_OnTables As Boolean
    Public m_bCompulsoryPagerNo_OnTabs As Boolean
    Public m_bCompulsoryMobileNo_OnClerks As Boolean
    Public m_bCompulsoryMobileNo_OnTables As Boolean
    Public m_bCompulsoryMobileNo_OnTabs As Boolean
    Public m_bAllowRoomsCreditLimitOverride As Boolean
    Public m_bOverrideDepositDayRestrictions As Boolean

    ''' <summary>
    ''' dbRec must be positioned on a ClerkSecurity row.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lSecurityLevel = dbRec.LongValue("SecurityLevel")
        m_szDescription = dbRec.StringValue("Description")
        m_lKeyboardLevel = dbRec.LongValue("KeyboardLevel")
        m_lPriceLevel = dbRec.LongValue("PriceLevel")
        m_lFloorPlan = dbRec.LongValue("FloorPlan")

        cRecordset.ConvertDecimalToFlag(dbRec.LongValue("Flags1"), m_bAllowedSalesMode, m_bAllowedProgramMode, m_bAllowedReportMode, m_bAllowedProgramExit, _
                                        m_bAllowedErrorCorrect, m_bAllowedRefund, m_bAllowedErrorCorrectAllItems, m_bAllowErrorCorrectStoredItems, _
                                        m_bAllowZeroBalanceSale, Nothing, m_bAllowErrorCorrectServiceCharge, Nothing, _
                                        Nothing, Nothing, m_bAllowErrorCorrectAfterSubTotal, m_bAllowMaxQtyCoversOverride)
        cRecordset.ConvertDecimalToFlag(dbRec.LongValue("Flags2"), m_bLogoffClerkAfterSale, Nothing, m_bCompulsoryTables, Nothing, _
                                        Nothing, Nothing, Nothing, m_bCompulsoryBillNo_OnClerks, _
                                        m_bCompulsoryBillNo_OnTables, m_bCompulsoryBillNo_OnTabs, m_bCompulsoryTrackNumber_OnClerks, m_bCompulsoryTrackNumber_OnTables, _
                                        m_bCompulsoryTrackNumber_OnTabs, m_bAllowedToOpenAnyTableInAnyArea, m_bAllowedToSelectLocalMode, Nothing)
        cRecordset.ConvertDecimalToFlag(dbRec.LongValue("Flags3"), Nothing, Nothing, Nothing, Nothing, _
                                        m_bAllowincreaseTrackSpendLimit, Nothing, m_bShowShutDownOnMainPage, Nothing, _
                                        m_bOverrideErrorCorrectSecondsRestriction, Nothing, Nothing, Nothing, _
                                        m_bAllowNegativeSale, m_bAllowKioskManagement, m_bAllowEftBillRelease, m_bIgnoreTerminalRestriction)
        cRecordset.ConvertDecimalToFlag(dbRec.LongValue("Flags4"), m_bAllowUnlockTerminal, m_bAllowReportsWithOpenTracks, m_bCompulsoryPagerNo_OnClerks, m_bCompulsoryPagerNo_OnTables, _
                                        m_bCompulsoryPagerNo_OnTabs, Nothing, m_bCompulsoryMobileNo_OnClerks, m_bCompulsoryMobileNo_OnTables, _
                                        m_bCompulsoryMobileNo_OnTabs, Nothing, Nothing, Nothing, _
                                        Nothing, m_bAllowRoomsCreditLimitOverride, m_bOverrideDepositDayRestrictions, Nothing)
    End Sub
End Class
