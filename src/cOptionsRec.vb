' Holds the site's terminal options in memory and moves them to and from two stores. One store is
' the single Options row (RowNo=1), reached through cGlobalOptions; the other is a set of
' cOptionsDet detail records, one per setting and keyed by record type. Load resets a set of
' fields to built-in defaults and walks every detail record, keeping the first per record type and
' deleting later duplicates and unrecognised types. It then reads the Options row with retries and
' fills in missing fonts and sizes. Save writes the detail records first, then edits or creates
' the Options row, retrying the update up to three times. Many getters clamp, default or normalise
' their field, and Save often writes through those getters, so the stored value can differ from
' what was assigned.
Imports CustomControl
Imports EposDatabase.FunctionFlags

''' <summary>
''' Other code reads the options through public fields and properties. A new instance holds only its
''' field initialisers, because the constructor does nothing; Load must run before the values
''' reflect the database.
''' </summary>
Public Class cOptionsRec
    Private Class cKVMappings
        Public m_lKVNo As Long
        Public m_lKVOverrideNo As Long
        Public m_bUseOverRide As Boolean
    End Class

    ''' <summary>
    ''' Save writes this value as its integer to the AllergenAndDietarySuitabilityMethod column, and
    ''' Load casts it back. The member numbers must stay fixed or stored rows will read as the wrong
    ''' method.
    ''' </summary>
    Public Enum eAllergenAndDietarySuitabilityMethod As Integer
        eDietaryRequirements = 0
        eStandardisedAllergenDietarySuitability = 1
    End Enum

    Public Enum eCashLessSystem As Integer
        eRenvaDex = 0
    End Enum

    ''' <summary>
    ''' This value is persisted as an integer in the eEmailReceiptType detail record and read back
    ''' with IntValue. Keep the numbers stable; a stored number with no member still casts into the
    ''' property without error.
    ''' </summary>
    Public Enum eEmailReceiptType As Integer
        eNONE = 0
        eEmailIfCustomer = 1
        eAlwaysPrompt = 2
    End Enum

    ''' <summary>
    ''' This value is persisted through the eEmbeddedBarCodeType detail record as its integer. The
    ''' member numbers form part of the stored data and must not be renumbered.
    ''' </summary>
    Public Enum eEmbeddedBarCodeType As Integer
        eNONE = 0
        ePrice = 1
        eWeight = 2
    End Enum

    ''' <summary>
    ''' This value is stored as an integer in the eFeedBackIDType detail record. Zero means none,
    ''' and that is also the value a fresh instance holds before Load finds a record.
    ''' </summary>
    Public Enum eFeedBackIDType As Integer
        eNone = 0
        eTransactionNo = 1
        eFeedBackNo = 2
        eFeedBackNoV1 = 3
    End Enum

    ''' <summary>
    ''' This value is saved as a number in the eJournalDisplay detail record, and Load reads it back
    ''' with LongValue. The field defaults to eStandard (0) when no record exists.
    ''' </summary>
    Public Enum eJournalDisplay As Integer
        eStandard = 0
        eSubTotalThenTax = 1
    End Enum

    ''' <summary>
    ''' Save writes this value as an integer to the ReceiptTaxFormat column, and Load reads it back
    ''' with IntValue. Existing members must keep their numbers.
    ''' </summary>
    Public Enum eNumReceiptTaxFormat As Integer
        eNormal = 0
        eRateNetVatTotal = 1
        eNormalNetVat = 2
        eConsolidatedNetVat = 3
    End Enum

    ''' <summary>
    ''' Each member is a flag position that WebOrderFlag passes to cRecordset.BitSelected against
    ''' the packed m_iWebOrderFlags1 integer. Changing a number moves which stored bit a flag reads,
    ''' so existing numbers must not change.
    ''' </summary>
    Public Enum eNumWebOrderFlags As Integer
        eSendCollectionsToKP = 1
        eSendDeliveriesToKP = 2
        ePrintReceiptforCurrentDay = 3
        eSendAtTableOrdersToKP = 4
        eAutoSetReadyForCollection = 5
        eSendOrdersToKPImmediately = 6
        eDeductPLUStock = 7
    End Enum

    Public Enum ePrintAlign As Integer
        eCenter = 0
        eLeft = 1
        eRight = 2
    End Enum

    ''' <summary>
    ''' This value is persisted as an integer in the ReceiptPrintSystem column. Zero, eNormal, is
    ''' what a missing or zero column gives.
    ''' </summary>
    Public Enum eReceiptPrintSystem As Integer
        eNormal = 0
        eMajorGroup = 1
        eSalesGroup = 2
        ePrimaryGroup = 3
    End Enum

    ''' <summary>
    ''' Save writes this value to the RoomsSystem column as its integer. The numbers are not
    ''' contiguous, since 8 has no member, so add new members with unused numbers rather than
    ''' renumbering.
    ''' </summary>
    Public Enum eRoomsSystem_OLD As Integer
        eNONE = 0
        eKinetics = 1
        eRezLynx = 2
        eManualPrinter = 3
        eLochsAndGlens = 4
        eRenvaDex = 5
        eExternalDevice = 6
        eHighLevelSoftware = 7
        eWelcomeSystems = 9
        eFidelio = 10
        eOpera = 11
    End Enum

    ''' <summary>
    ''' This value is stored in the TaxCalcSystem column. When the column is missing, Load falls
    ''' back to eUseLastTerminalSeatArea (0).
    ''' </summary>
    Public Enum eTaxCalcSystem As Integer
        eUseLastTerminalSeatArea = 0
        eUseSeatAreaSoldPLU = 1
    End Enum

    ''' <summary>
    ''' This value is persisted as an integer in the eWIFIManagementType detail record. Zero, eNone,
    ''' is the state until a record is loaded.
    ''' </summary>
    Public Enum eWIFIManagementSystem As Integer
        eNone = 0
        eAuto = 1
        eOnTrackingConnect = 2
    End Enum

    ''' <summary>
    ''' Save writes this value through the eWebOrdersPollType detail record, and Load reads it back
    ''' as a number with LongValue. Keep the member numbers fixed.
    ''' </summary>
    Public Enum eWebOrdersType As Integer
        eNone = 0
        eAllOrders = 1
        eWebDeliveries = 2
        eWebCollections = 3
    End Enum

    ''' <summary>
    ''' This value is saved as an integer in the Weight column. WeightString maps it to a unit
    ''' suffix and treats any unknown number as kg.
    ''' </summary>
    Public Enum eWeight As Integer
        eKG = 0
        eLB = 1
        eGramm = 2
    End Enum

    ''' <summary>
    ''' The string fields with an initialiser start empty, so Length checks in Load and in the
    ''' getters can run before Load. Fields without one, such as m_szStorePostCode, start as
    ''' Nothing, and their getters turn that into a default.
    ''' </summary>
    Private m_szCompanyCode As String = String.Empty
    Private m_szSystemDefaultFont As String = String.Empty
    Private m_szLocationCode As String = String.Empty
    Private m_szTALocationCode As String = String.Empty
    Private m_szPelviVioLocationCode As String = String.Empty
    Private m_szPelviVioDataBasePath As String = String.Empty
    ''' <summary>
    ''' This field defaults to eNone (0) until an eWebOrdersPollType detail record is loaded.
    ''' </summary>
    Private m_eWebOrdersPollType As eWebOrdersType
    Private m_eFeedBackIDType As eFeedBackIDType
    Private m_eWIFIManagementType As eWIFIManagementSystem
    Private m_iKeyGap As Integer
    ''' <summary>
    ''' Three slots exist, 0 to 2, but only 1 and 2 are saved and loaded as eCustomMasterError1 and
    ''' eCustomMasterError2. Load clears all three first, so slot 0 is always empty after Load.
    ''' </summary>
    Public m_szCustomerMasterError(2) As String
    Private m_eWeight As eWeight = eWeight.eKG
    Private m_iBarcodePriceAtPosition As Integer
    Private m_iPriceLevelToUseWhenZeroValue As Integer
    Private m_szYourServerIsTextLine1 As String
    Private m_szYourServerIsTextLine2 As String
    Private m_iKioskAdminKeyboard As Integer
    Private m_iKioskStartKeyboard As Integer
    Private m_iDontUseDepositsAfterXDaysOfPartyDate As Integer
    ''' <summary>
    ''' Six slots exist, 0 to 5. Slots 1 to 5 map to detail records eTotalizerText1 to
    ''' eTotalizerText5. Load clears every slot before reading, so a missing record leaves its slot
    ''' empty rather than Nothing.
    ''' </summary>
    Public m_szTotalizerText(5) As String
    Private m_iUnknownPrinterGroup As Integer
    Private m_iBiometricScore As Integer
    Private m_szStorePostCode As String
    Private m_szWebServiceUserName As String = String.Empty
    Private m_szWebServicePassword As String = String.Empty
    Private m_szWebOrdersServiceURL As String
    Private m_dMinCookingTimeMins As Double
    Private m_iDeliveriesWebOrdersPrinterNo As Integer
    Private m_iCollectionsWebOrdersPrinterNo As Integer
    Private m_iCollectionsWebOrdersKPNo As Integer
    Private m_iAtTableWebOrdersKPNo As Integer
    Private m_iDeliveriesWebOrdersKPNo As Integer
    Private m_iAtTableWebOrdersPrinterNo As Integer

    ''' <summary>
    ''' The colour fields are stored in the Options row as ARGB integers through ToArgb and rebuilt
    ''' by GetColour. Because they are public fields, callers can change them without going through
    ''' any check.
    ''' </summary>
    Public m_ButtonColour As Color
    Public m_ButtonTextColour As Color
    Public m_TextColour As Color        'Post LTP Version 380 - if a record exists in Options Det use it else use the button colour
    Private m_eDefaultTheme As fsButton.Themes
    Private m_eStatusBarTheme As fsButton.Themes
    ''' <summary>
    ''' Load clears this path at its start and sets it to the current directory only at its end. The
    ''' path is therefore empty while Load runs, and also if Load stops early.
    ''' </summary>
    Public m_szAppPath As String = String.Empty
    Private m_DefaultFontName As String = String.Empty
    ''' <summary>
    ''' A size of 0 makes the DefaultFontSize getter return 8 and store it. After Load, however, any
    ''' size below 1 has already been raised to 10.
    ''' </summary>
    Private m_DefaultFontSize As Single = 0
    Private m_DefaultFontStyle As System.Drawing.FontStyle = FontStyle.Regular
    Public m_JournalFontName As String = String.Empty
    Private m_iJournalFontSize As Single
    Private m_iKioskJournalFontSize As Single
    Public m_JournalFontStyle As System.Drawing.FontStyle = FontStyle.Regular
    Public m_BackGround1 As Color
    Public m_BackGround2 As Color
    Private m_iWebOrdersPollTerminal As Integer
    ''' <summary>
    ''' Load fills this field from the KXAreaID column, but Save never writes it back.
    ''' </summary>
    Public m_iKXAreaID_old As Integer

    Private m_szRoomNoMask As String 'Depricated by e911
    Private m_szWebVouchersURL As String
    Private m_iCashBackMediaNo As Integer
    Private m_szPlayLinkUnitDescription As String
    Public m_ReportFontName As String = String.Empty
    Public m_KeyPadTextFontName As String = String.Empty
    Private m_iKeyPadTextFontSize As Single = 0
    Public m_KeyPadTextFontStyle As System.Drawing.FontStyle = FontStyle.Bold
    Public m_HeaderBackGround1 As Color
    Public m_HeaderTextColour As Color
    Public m_ScreenBackgroundColour As Color
    Private m_HeaderFontName As String = String.Empty
    Private m_iHeaderFontSize As Single = 0
    Public m_HeaderFontStyle As FontStyle = FontStyle.Regular
    Private m_objJournalBackGroundColour As Color = Color.White
    Private m_objJournalFontColour As Color = Color.Black
    Private m_objJournalHilightColour As Color = Color.LightBlue
    Private m_objSentToKPColour As Color = Color.Blue
    ''' <summary>
    ''' This mode starts at eNONE and is saved and loaded as an integer through the eShowTableInfo
    ''' detail record.
    ''' </summary>
    Private m_eShowTableInfo As cShowTableInfo.eMode = cShowTableInfo.eMode.eNONE
    Private m_szLoyaltyWebServiceURL As String = String.Empty
    ''' <summary>
    ''' This field starts with a fixed service address. Load replaces it only when an
    ''' eRoomsWebServiceURL detail record exists, and it does not clear it first. Save writes the
    ''' raw field, so the first Save on a site with no record stores this starting value.
    ''' </summary>
    Private m_szRoomsWebServiceURL As String = "http://www.rooms.example/Service/RoomsPosting.asmx"
    Private m_szSalesPostingServiceURL As String = String.Empty
    Private m_szFileImportServiceURL As String = String.Empty
    Private m_szAdjustmentSavingText As String = String.Empty
    ''' <summary>
    ''' Each timeout starts at 60. Their getters apply a floor, and Save writes those getters, so a
    ''' low value is raised before it is stored.
    ''' </summary>
    Private m_iEposDataImport_Timeout As Integer = 60
    Private m_iFileImportService_Timeout As Integer = 60
    Private m_iLoyaltyWebService_Timeout As Integer = 60
    Private m_iWebOrdersAPIWebService_Timeout As Integer = 60
    Private m_iRoomsWebService_Timeout As Integer = 60
    ''' <summary>
    ''' The email receipt and barcode modes start at eNONE and are replaced only when their detail
    ''' records are found during Load.
    ''' </summary>
    Private m_eEmailReceiptType As eEmailReceiptType = eEmailReceiptType.eNONE
    Private m_eEmbeddedBarCodeType As eEmbeddedBarCodeType = eEmbeddedBarCodeType.eNONE
    Private m_bWebVouchersAtEndOfSale As Boolean = False

    ''' <summary>
    ''' A size of 0 makes the KioskOrderNoFontSize getter return 8 and keep it. Save writes through
    ''' that getter, so 8 is what gets stored.
    ''' </summary>
    Private m_iKioskOrderNoFontSize As Single = 0
    Private m_objKioskOrderFontColour As Color

    ''' <summary>
    ''' This is the floor applied by the loyalty, EPOS data import, file import and rooms timeout
    ''' getters. For example, a stored 5 reads as 10, and a stored 25 reads as 25. The web orders
    ''' API getter uses 60 as its floor instead.
    ''' </summary>
    Private Const MIN_WEBSERVICE_TIMEOUT As Integer = 10
    Private m_eRoomsSystem As eRoomsSystem_OLD
    Public m_eReceiptPrintSystem As eReceiptPrintSystem
    Public m_eReceiptTaxFormat As eNumReceiptTaxFormat
    Private m_szRoomsUserID As String = String.Empty
    Private m_szRoomsPassword As String = String.Empty
    Private m_iWebOrderReceiptCopies As Integer
    ''' <summary>
    ''' Only the MinimumErrorCorrectSeconds getter limits this value, turning a negative number into
    ''' 0.
    ''' </summary>
    Private m_iMinimumErrorCorrectSeconds As Integer = 0
    Public m_TableStatus1Colour As Color
    Public m_TableStatus2Colour As Color
    Public m_TableStatus3Colour As Color
    Public m_TableStatus4Colour As Color
    Public m_TableStatus5Colour As Color            'check-out Colour
    Public m_TableStatusFlashColour As Color
    Public m_TableStatusHoldColour As Color
    ''' <summary>
    ''' These inactivity values are reset to 30 and 5 at the start of Load, and the same numbers are
    ''' the column defaults when the row is read.
    ''' </summary>
    Public m_TableInactivityMain As Integer
    Public m_TableInactivityBill As Integer
    ''' <summary>
    ''' Load resets this to 99, and 99 is also its column default.
    ''' </summary>
    Public m_MaxMultiplyNo As Long
    Private m_lMaxTableNo As Long
    Private m_lMaxTabNo As Long
    Public m_lBatchReportToRunAtEOD As Long
    Public m_iDefaultTaxRate As Integer
    Public m_iStockQtyFlashMin As Integer
    Public m_eTaxCalcSystem As eTaxCalcSystem
    ''' <summary>
    ''' This value is saved and loaded through the eNonRoomSalesSiteId detail record, using the raw
    ''' field in both directions.
    ''' </summary>
    Public m_lNonRoomSalesSiteId As Long = 0

    Public m_eAllergenAndDietarySuitabilityMethod As eAllergenAndDietarySuitabilityMethod
    Public m_dRedeemToleranceForOffLineLoyalty As Double
    Public m_eDefaultCardType As cMagCardConfig.eNumCardTypes
    Private m_lDefaultRoomsPostingCode As Long

    Private m_lTipsRoomsPostingCode As Long
    Private m_lDefaultMediaRoomsPostingCode As Long
    Private m_szTrackNumberDescription As String = String.Empty

    ''' <summary>
    ''' The gap defaults to 2 and is read from the JournalItemGap column with 2 as fallback. Load
    ''' then raises any negative value to 0.
    ''' </summary>
    Public m_iJournalItemGap As Integer = 2
    ''' <summary>
    ''' The size defaults to 12 when read. After Load, any value below 1 becomes 12.
    ''' </summary>
    Private m_iSubTotalFontSize As Single = 0
    Public m_iMaxCovers As Integer = 0
    Private m_iPullProgramWhenOffLineDays As Integer = 0
    Private m_szGiftCardDescription As String = String.Empty
    Public m_szPelviVioDataBaseUser As String = String.Empty
    Public m_szPelviVioDataBasePass As String = String.Empty
    Public m_szPelviVioDataBaseOwner As String = String.Empty
    Public m_bSavingTextBold As Boolean
    Public m_bSavingTextDBLWidth As Boolean
    Public m_bSavingTextDBLHeight As Boolean

    ''' <summary>
    ''' A value of -1 means no shift has been set. Load reads the RoomsShiftNo column with -1 as its
    ''' fallback, and Save does not write it.
    ''' </summary>
    Private m_iRoomsShiftNo As Integer = -1
    ''' <summary>
    ''' Several yes/no web order options are packed into this one integer. It is stored as a single
    ''' eWebOrderFlags1 detail record, and WebOrderFlag reads one flag at a time, keyed by
    ''' eNumWebOrderFlags.
    ''' </summary>
    Private m_iWebOrderFlags1 As Integer = 0
    Private m_eJournalDisplay As eJournalDisplay = eJournalDisplay.eStandard
    ''' <summary>
    ''' The business day start hour and minute are clamped by their getters. Load resets the hour to
    ''' 5 and the minute to 0 before reading the row.
    ''' </summary>
    Private m_iBusDayStartHour As Integer
    Private m_iDelayEODUntilEOSHours As Integer
    Private m_iBusDayStartMin As Integer

    Private m_iRoomsPrinter As Integer
    Public m_eReportTimeZone As cReportTotals.cTimeBandArray.eBandIntervals = cReportTotals.cTimeBandArray.eBandIntervals.e15Mins

    Private m_iPlayLinkStartHour As Integer
    Private m_iPlayLinkStartMin As Integer
    Private m_iPlayLinkSlotDuration As Integer
    Private m_iPlayLinkEndHour As Integer
    Private m_iPlayLinkEndMin As Integer
    ''' <summary>
    ''' Each array has eleven slots, 0 to 10. Save and Load use only slots 1 to 10, one detail
    ''' record each, so slot 0 is never persisted.
    ''' </summary>
    Private m_arrPlayLinkBandColors(10) As Color
    Private m_arrPlayLinkBandInUse(10) As Boolean
    Private m_iPlayLinkMaxCapacity As Integer      'Max Capacity at each Time Band
    Private m_szFeedBackQRCode As String
    Private m_iPlayLinkDefaultArea As Integer
    Private m_iDialogTimeoutSeconds As Integer
    ''' <summary>
    ''' Only the MaxBillNo getter limits this value; anything below 1 reads as 0.
    ''' </summary>
    Private m_iMaxBillNo As Integer
    Private m_iMealDealModifier As Integer

    ''' <summary>
    ''' The constructor leaves every field at its initialiser. Load supplies the real values.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Save returns the result of the Options row update only. The UpdateDetRec calls that come
    ''' first report nothing back, so a True result says nothing about the detail records. Many
    ''' values pass through their property getters on the way out, so clamped or defaulted values
    ''' are what end up stored.
    ''' </summary>
    Public Function Save() As Boolean
        Dim bResult As Boolean
        ' A single cOptionsDet instance writes every per-setting detail record. Each UpdateDetRec
        ' call names the record type that Load's Select Case matches on when reading the value
        ' back.
        Dim objOptionsDet As New cOptionsDet
        Dim objOptions As cGlobalOptions
        Dim iLoop As Integer

        ' The three URLs here go through getters that return empty for values shorter than 7
        ' characters. A 5-character URL is therefore saved as an empty string. The rooms URL is
        ' written from its raw field and skips that rule.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eFileImportURL, FileImportServiceURL)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eRoomsWebServiceURL, m_szRoomsWebServiceURL)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eSalesPostingURL, SalesPostingServiceURL)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eLoyaltyWebServiceURL, LoyaltyWebServiceURL)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eAdjustmentSavingText, m_szAdjustmentSavingText)
        ' Only totaliser slots 1 to 5 are written, matching the slots Load fills.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eTotalizerText1, m_szTotalizerText(1))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eTotalizerText2, m_szTotalizerText(2))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eTotalizerText3, m_szTotalizerText(3))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eTotalizerText4, m_szTotalizerText(4))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eTotalizerText5, m_szTotalizerText(5))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eGiftCardDescription, m_szGiftCardDescription)
        ' The PelviVio user, password and owner are written from their raw fields. The owner field
        ' can still be Nothing here if it was assigned directly, because only its getter turns
        ' Nothing into empty.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePelviVioDataBaseUser, m_szPelviVioDataBaseUser)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePelviVioDataBasePass, m_szPelviVioDataBasePass)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWebServiceUserName, m_szWebServiceUserName)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWebServicePassword, m_szWebServicePassword)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePelviVioDataBaseOwner, m_szPelviVioDataBaseOwner)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eCustomMasterError1, m_szCustomerMasterError(1))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eCustomMasterError2, m_szCustomerMasterError(2))

        ' The enum and number values are passed as they are. Each has a matching Case in Load that
        ' reads it back with LongValue, IntValue or DoubleValue.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eJournalDisplay, JournalDisplay)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWebOrdersServiceURL, WebOrdersServiceURL)
        ' TALocationCode returns LocationCode when its own field is empty. With an empty field and
        ' LocationCode "ABC", "ABC" is stored, so a later change to LocationCode no longer flows
        ' through.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eTALocationCode, TALocationCode)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eMinCookingTimeMins, MinCookingTimeMins)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eDeliveriesWebOrdersPrinterNo, DeliveriesWebOrdersPrinterNo)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eCollectionsWebOrdersPrinterNo, CollectionsWebOrdersPrinterNo)
        ' These timeouts are written through getters with a floor. For example, a field holding 3
        ' is saved as 10.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eEposDataImportTimeout, EposDataImportTimeout)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eFileImportServiceTimeout, FileImportServiceTimeout)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eLoyaltyWebServiceTimeout, LoyaltyWebServiceTimeout)

        ' Band colours are saved as ARGB integers so that Load can rebuild them with
        ' Color.FromArgb.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors01, PlayLinkBandColours(1).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors02, PlayLinkBandColours(2).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors03, PlayLinkBandColours(3).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors04, PlayLinkBandColours(4).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors05, PlayLinkBandColours(5).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors06, PlayLinkBandColours(6).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors07, PlayLinkBandColours(7).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors08, PlayLinkBandColours(8).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors09, PlayLinkBandColours(9).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandColors10, PlayLinkBandColours(10).ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eShowTableInfo, ShowTableInfo)


        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkStartHour, PlayLinkStartHour)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkEndHour, PlayLinkEndHour)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkStartMin, PlayLinkStartMin)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkEndMin, PlayLinkEndMin)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkStartHour, PlayLinkStartHour)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkSlotDuration, PlayLinkSlotDuration)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkMaxCapacity, PlayLinkMaxCapacity)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkUnitDescription, PlayLinkUnitDescription)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eStatusBarTheme, StatusBarTheme)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eKioskOrderNoFontSize, KioskOrderNoFontSize)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eKioskOrderNoFontColour, KioskOrderFontColour.ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eFeedBackQRCode, FeedBackQRCode)
        ' The booleans are handed to UpdateDetRec as they are. Load treats a stored text equal to
        ' TRUE, in any case, as True and anything else as False.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse01, PlayLinkBandInUse(1))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse02, PlayLinkBandInUse(2))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse03, PlayLinkBandInUse(3))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse04, PlayLinkBandInUse(4))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse05, PlayLinkBandInUse(5))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse06, PlayLinkBandInUse(6))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse07, PlayLinkBandInUse(7))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse08, PlayLinkBandInUse(8))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse09, PlayLinkBandInUse(9))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkBandinUse10, PlayLinkBandInUse(10))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePlayLinkDefaultArea, PlayLinkDefaultArea)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePriceLevelToUseWhenZeroValue, PriceLevelToUseWhenZeroValue)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePostCode, StorePostCode)
        ' DialogTimeoutSeconds turns values below 1 into 60, so a field of 0 is saved as 60.
        ' MaxBillNo turns values below 1 into 0.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eDialogTimeout, DialogTimeoutSeconds)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eMaxBillNo, MaxBillNo)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWebOrdersAPIWebServiceTimeout, WebOrdersAPIWebServiceTimeout)

        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWebOrdersPollType, WebOrdersPollType)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eKioskStartKeyboard, KioskStartKeyboard)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWebOrderFlags1, WebOrderFlag1)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eYourServerIsTextLine1, YourServerIsTextLine1)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eYourServerIsTextLine2, If(m_szYourServerIsTextLine2, String.Empty))
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eBioMetricScore, BiometricScore)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eUnknownPrinterGroup, UnknownPrinterGroup)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eAtTableWebOrdersPrinterNo, AtTableWebOrdersPrinterNo)

        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eFeedBackIDType, FeedBackIDType)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWIFIManagementType, WIFIManagementType)
        ' The journal and sent-to-KP colours are stored as ARGB integers and read back in Load
        ' with ColourValue.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eJournalBackGroundColour, JournalBackGroundColour.ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eJournalFontColour, JournalTextColour.ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eJournalHilightColour, JournalHilightColour.ToArgb)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eSentToKPColour, SentToKPColour.ToArgb)

        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eEmailReceiptType, EmailReceiptType)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eEmbeddedBarCodeType, EmbeddedBarCodeType)

        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eDeliveriesWebOrdersKPNo, DeliveriesWebOrdersKPNo)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eCollectionsWebOrdersKPNo, CollectionsWebOrdersKPNo)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eAtTableWebOrdersKPNo, AtTableWebOrdersKPNo)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWebOrdersPollTerminal, WebOrdersPollTerminal)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eWebOrderReceiptCopies, WebOrderReceiptCopies)

        ' The getter turns a negative day count into 0 before it is stored.
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.ePullProgramWhenOffLineDays, PullProgramWhenOffLineDays)
        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eDontUseDepositsAfterXDaysOfPartyDate, DontUseDepositsAfterXDaysOfPartyDate)

        objOptionsDet.UpdateDetRec(cOptionsDet.eRecordType.eNonRoomSalesSiteId, m_lNonRoomSalesSiteId)

        ' The Options table holds one row, RowNo=1. An existing row is edited in place; otherwise
        ' a new row is added.
        objOptions = New cGlobalOptions
        If objOptions.Find("RowNo=1", False) Then
            objOptions.Edit()
        Else
            objOptions.AddNew()
        End If

        ' The company, location and PelviVio codes are written from their raw fields. The
        ' LocationCode fallback that the getters apply is never stored in these columns.
        objOptions.Fields("CompanyCode", Nothing) = m_szCompanyCode
        objOptions.Fields("LocationCode", Nothing) = m_szLocationCode
        objOptions.Fields("PelviVioLocationCode", Nothing) = m_szPelviVioLocationCode
        objOptions.Fields("PelviVioDataBasePath", Nothing) = m_szPelviVioDataBasePath
        ' This value goes through its getter, so a negative value is saved as 0.
        objOptions.Fields("MinErrorCorrectSeconds", Nothing) = MinimumErrorCorrectSeconds
        ' The three saving-text flags take the first three positions of a 16-flag set, and the
        ' other positions are False. ConvertDecimalToFlag in Load reads them back in the same
        ' order.
        objOptions.Fields("SavingTextReceiptFlag", Nothing) = cRecordset.ConvertFlagToDecimal(m_bSavingTextBold _
                                                        , m_bSavingTextDBLWidth _
                                                        , m_bSavingTextDBLHeight _
                                                        , False, False, False, False, False, False, False _
                                                        , False, False, False, False, False, False)
        ' Enums, font styles and sizes are assigned to the row as they are. Colours are assigned
        ' as ARGB integers, which GetColour decodes in Load.
        objOptions.Fields("Weight", Nothing) = m_eWeight
        objOptions.Fields("ButtonColour", Nothing) = m_ButtonColour.ToArgb
        objOptions.Fields("ButtonTextColour", Nothing) = m_ButtonTextColour.ToArgb
        objOptions.Fields("TextColour", Nothing) = m_TextColour.ToArgb
        objOptions.Fields("DefaultTheme", Nothing) = DefaultTheme
        objOptions.Fields("DefaultFontName", Nothing) = m_DefaultFontName
        objOptions.Fields("ReportFontName", Nothing) = m_ReportFontName
        objOptions.Fields("DefaultFontSize", Nothing) = m_DefaultFontSize
        objOptions.Fields("DefaultFontStyle", Nothing) = m_DefaultFontStyle

        objOptions.Fields("KeyPadTextFontName", Nothing) = m_KeyPadTextFontName
        objOptions.Fields("KeyPadTextFontSize", Nothing) = m_iKeyPadTextFontSize
        objOptions.Fields("KeyPadTextFontStyle", Nothing) = m_KeyPadTextFontStyle

        objOptions.Fields("JournalFontName", Nothing) = m_JournalFontName
        ' The journal font sizes are read through getters that replace values below 1 with 10 and
        ' store the 10. The row therefore never holds a size below 1.
        objOptions.Fields("JournalFontSize", Nothing) = JournalFontSize
        objOptions.Fields("KioskJournalFontSize", Nothing) = KioskJournalFontSize
        objOptions.Fields("JournalFontStyle", Nothing) = m_JournalFontStyle
        objOptions.Fields("BackGround1", Nothing) = m_BackGround1.ToArgb
        objOptions.Fields("BackGround2", Nothing) = m_BackGround2.ToArgb
        objOptions.Fields("HeaderBackGround1", Nothing) = m_HeaderBackGround1.ToArgb
        objOptions.Fields("HeaderTextColour", Nothing) = m_HeaderTextColour.ToArgb
        objOptions.Fields("ScreenBackGroundColour", Nothing) = m_ScreenBackgroundColour.ToArgb

        objOptions.Fields("HeaderFontName", Nothing) = m_HeaderFontName
        objOptions.Fields("HeaderFontSize", Nothing) = m_iHeaderFontSize
        objOptions.Fields("HeaderFontStyle", Nothing) = m_HeaderFontStyle
        ' KeyGap turns a negative field into 0, and keeps that 0, before it is written.
        objOptions.Fields("KeyGap", Nothing) = KeyGap
        objOptions.Fields("RoomsSystem", Nothing) = m_eRoomsSystem
        ' The rooms user and password are written from their raw fields. A field holding Nothing
        ' is passed to the row as Nothing, because the empty-string fallback lives only in their
        ' getters.
        objOptions.Fields("RoomsUser", Nothing) = m_szRoomsUserID
        objOptions.Fields("RoomsPass", Nothing) = m_szRoomsPassword
        objOptions.Fields("BarcodePriceAtPosition", Nothing) = BarcodePriceAtPosition
        objOptions.Fields("KioskAdminKeyboard", Nothing) = KioskAdminKeyboard
        objOptions.Fields("ReceiptPrintSystem", Nothing) = m_eReceiptPrintSystem
        objOptions.Fields("ReceiptTaxFormat", Nothing) = m_eReceiptTaxFormat

        objOptions.Fields("CashBackMediaNo", Nothing) = CashBackMediaNo

        objOptions.Fields("TableStatus1Colour", Nothing) = m_TableStatus1Colour.ToArgb
        objOptions.Fields("TableStatus2Colour", Nothing) = m_TableStatus2Colour.ToArgb
        objOptions.Fields("TableStatus3Colour", Nothing) = m_TableStatus3Colour.ToArgb
        objOptions.Fields("TableStatus4Colour", Nothing) = m_TableStatus4Colour.ToArgb
        objOptions.Fields("TableStatus5Colour", Nothing) = m_TableStatus5Colour.ToArgb
        objOptions.Fields("TableStatusFlashColour", Nothing) = m_TableStatusFlashColour.ToArgb
        objOptions.Fields("TableStatusHoldColour", Nothing) = m_TableStatusHoldColour.ToArgb
        objOptions.Fields("TableInactivityMain", Nothing) = m_TableInactivityMain
        objOptions.Fields("TableInactivityBill", Nothing) = m_TableInactivityBill

        objOptions.Fields("MaxMultiplyNo", Nothing) = m_MaxMultiplyNo
        ' The maximum table and tab numbers go through their properties, which do not change the
        ' value.
        objOptions.Fields("MaxTableNo", Nothing) = MaxTableNo
        objOptions.Fields("MaxTabNo", Nothing) = MaxTabNo
        objOptions.Fields("BatchReportToRunAtEOD", Nothing) = m_lBatchReportToRunAtEOD
        objOptions.Fields("DefaultTaxRate", Nothing) = m_iDefaultTaxRate

        objOptions.Fields("TaxCalcSystem", Nothing) = m_eTaxCalcSystem
        objOptions.Fields("AllergenAndDietarySuitabilityMethod", Nothing) = m_eAllergenAndDietarySuitabilityMethod
        objOptions.Fields("LoyaltyRedeemTollarance", Nothing) = m_dRedeemToleranceForOffLineLoyalty
        objOptions.Fields("StockQtyFlashMin", Nothing) = m_iStockQtyFlashMin
        objOptions.Fields("DefaultCardType", Nothing) = m_eDefaultCardType
        objOptions.Fields("DefaultRoomPostingCat", Nothing) = m_lDefaultRoomsPostingCode
        objOptions.Fields("DefaultMediaRoomsPostingCode", Nothing) = m_lDefaultMediaRoomsPostingCode
        ' TrackNumberDescription returns the translated text "Track Number" when its field is
        ' empty, so that text is what gets saved.
        objOptions.Fields("TrackNumberDescription", Nothing) = TrackNumberDescription
        objOptions.Fields("JournalItemGap", Nothing) = m_iJournalItemGap
        objOptions.Fields("SubTotalFontSize", Nothing) = m_iSubTotalFontSize
        objOptions.Fields("MaxCovers", Nothing) = m_iMaxCovers
        objOptions.Fields("ReportTimeZone", Nothing) = m_eReportTimeZone
        ' The business day getters clamp before saving. For example, hour 30 saves as 23, minute
        ' 75 as 59, and hour 0 with minute 0 saves the hour as 5. The EOD delay is limited to 0–5.
        objOptions.Fields("BusDayStartHour", Nothing) = BusDayStartHour
        objOptions.Fields("BusDayStartMin", Nothing) = BusDayStartMin
        objOptions.Fields("DelayEODUntilEOSHours", Nothing) = DelayEODUntilEOSHours
        objOptions.Fields("AllergenAndDietarySuitabilityMethod", Nothing) = m_eAllergenAndDietarySuitabilityMethod
        objOptions.Fields("MealDealModifier", Nothing) = m_iMealDealModifier

        ' The row update is tried up to three times, stopping at the first success. If all three
        ' fail, bResult stays False.
        For iLoop = 1 To 3
            bResult = objOptions.Update
            If bResult Then
                Exit For
            End If
        Next

        ' The row is closed whether or not the update succeeded.
        objOptions.Close()

        Return bResult
    End Function

    ''' <summary>
    ''' Load returns True only when the Options row could be opened. It stays True when that row is
    ''' missing and defaults are used. Problems reading the detail records do not change the result.
    ''' The method also deletes duplicate and unrecognised detail records from the database.
    ''' </summary>
    Public Function Load() As Boolean
        Dim bOK As Boolean

        Dim iLoop As Integer
        Dim objOptionsDet As cOptionsDet
        Dim eRecType As cOptionsDet.eRecordType

        Dim arrDeleteIDs As ArrayList
        Dim htFoundKeys As Hashtable         'Our collection to keep our keys...
        Dim lKey As Long
        Dim bDuplicateFound As Boolean
        Dim objOptions As cGlobalOptions
        Dim iTimes As Integer

        ' These assignments reset a subset of fields to built-in defaults before anything is read.
        ' Fields not listed here, such as the codes, keep whatever they held if Load is called
        ' again and the source record is missing.
        m_szAppPath = String.Empty
        DefaultTheme = fsButton.Themes.eWinCEOrange
        m_DefaultFontStyle = System.Drawing.FontStyle.Regular
        m_KeyPadTextFontStyle = System.Drawing.FontStyle.Regular
        m_JournalFontStyle = System.Drawing.FontStyle.Regular
        m_ButtonTextColour = Color.Black
        m_TextColour = Color.Black
        m_ButtonColour = Color.LightGray
        m_BackGround1 = Color.FromArgb(133, 171, 227)
        m_BackGround2 = Color.FromArgb(192, 217, 248)
        m_eWeight = eWeight.eKG
        m_HeaderBackGround1 = Color.FromArgb(172, 168, 153)
        m_HeaderTextColour = Color.Black
        m_ScreenBackgroundColour = Color.Gray
        KeyGap = 0
        m_HeaderFontStyle = FontStyle.Regular
        m_TableStatus1Colour = Color.White
        m_TableStatus2Colour = Color.Green
        m_TableStatus3Colour = Color.Blue
        m_TableStatus4Colour = Color.Red
        m_TableStatus5Colour = Color.Green
        m_TableInactivityMain = 30
        m_TableInactivityBill = 5
        m_MaxMultiplyNo = 99
        MaxTableNo = 0
        MaxTabNo = 0
        m_lBatchReportToRunAtEOD = 0
        m_iDefaultTaxRate = 0
        m_eTaxCalcSystem = eTaxCalcSystem.eUseLastTerminalSeatArea
        m_eAllergenAndDietarySuitabilityMethod = eAllergenAndDietarySuitabilityMethod.eDietaryRequirements
        m_TableStatusFlashColour = Color.Yellow
        m_TableStatusHoldColour = Color.Orange
        m_szWebServiceUserName = String.Empty
        m_szWebServicePassword = String.Empty
        ' This resets the business day start to 05:00 before the row is read.
        m_iBusDayStartHour = 5
        m_iBusDayStartMin = 0

        ' Every slot of both string arrays is cleared, including slot 0, so no slot is left as
        ' Nothing when its record is absent.
        For iLoop = 0 To m_szTotalizerText.Length - 1
            m_szTotalizerText(iLoop) = String.Empty
        Next

        For iLoop = 0 To m_szCustomerMasterError.Length - 1
            m_szCustomerMasterError(iLoop) = String.Empty
        Next

        'Post LTP Version 380
        objOptionsDet = New cOptionsDet()
        ' IDs to delete are collected first and removed only after the read loop has finished, so
        ' the open result set is not changed while it is being walked.
        arrDeleteIDs = New ArrayList()
        htFoundKeys = New Hashtable()        'Our hastable to track if we have a dup entry for anything in optiondet
        bOK = False
        ' Every row of the detail table is read. If the open fails, the loop and the deletes find
        ' nothing to do, and the reset defaults stay in place.
        bOK = objOptionsDet.Open(String.Format("Select * From {0}", objOptionsDet.TableName), True)
        If (bOK) Then
            While Not objOptionsDet.EOF
                ' Each detail record's ID is kept so it can be queued for deletion as a duplicate.
                lKey = objOptionsDet.LongValue("ID")          'double check if we have a dup setting - might happen if system is reset using LTP sendup mechanisim (will load records for terminal all over again.  
                eRecType = objOptionsDet.Fields("RecordType", Nothing)
                ' The hashtable maps each record type to the ID of its first record. A later
                ' record of the same type is queued for deletion. For example, with two records
                ' (IDs 4 and 9) of the same type, 4 is kept and 9 is deleted.
                bDuplicateFound = htFoundKeys.ContainsKey(eRecType)
                If Not bDuplicateFound Then
                    htFoundKeys.Add(eRecType, lKey)                 'see if record type exists - if not all as if we by-pass next case statement - and dup keys GRRRR
                Else
                    arrDeleteIDs.Add(lKey)       'dup entry so remove the latest record!!!
                End If

                ' Every setting is held in the StringValue column and converted by the accessor
                ' chosen for each case.
                Select Case eRecType
                    Case cOptionsDet.eRecordType.eLoyaltyWebServiceURL
                        LoyaltyWebServiceURL = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eWebServiceUserName
                        m_szWebServiceUserName = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eWebServicePassword
                        m_szWebServicePassword = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eFileImportURL
                        FileImportServiceURL = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eRoomsWebServiceURL
                        m_szRoomsWebServiceURL = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eSalesPostingURL
                        SalesPostingServiceURL = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.ePriceLevelToUseWhenZeroValue
                        ' Number settings use IntValue or LongValue on the text column. The result
                        ' is assigned through each property setter, and none of the setters clamp.
                        PriceLevelToUseWhenZeroValue = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.ePostCode
                        StorePostCode = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.eDialogTimeout
                        DialogTimeoutSeconds = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eMaxBillNo
                        MaxBillNo = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eTipsRoomsPostingCode
                        ' This reads the tips posting code through its property.
                        TipsRoomsPostingCode_OLD = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eCustomMasterError1
                        m_szCustomerMasterError(1) = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.eCustomMasterError2
                        m_szCustomerMasterError(2) = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.eDeliveriesWebOrdersKPNo
                        DeliveriesWebOrdersKPNo = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eCollectionsWebOrdersKPNo
                        CollectionsWebOrdersKPNo = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eAtTableWebOrdersKPNo
                        AtTableWebOrdersKPNo = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eWebOrdersPollTerminal
                        WebOrdersPollTerminal = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eWebOrderReceiptCopies
                        WebOrderReceiptCopies = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.ePullProgramWhenOffLineDays
                        PullProgramWhenOffLineDays = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eDontUseDepositsAfterXDaysOfPartyDate
                        DontUseDepositsAfterXDaysOfPartyDate = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eAtTableWebOrdersPrinterNo
                        AtTableWebOrdersPrinterNo = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eFeedBackIDType
                        FeedBackIDType = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eWIFIManagementType
                        WIFIManagementType = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eJournalBackGroundColour
                        ' Colour records are converted with ColourValue. The band colour cases
                        ' instead rebuild the colour from the ARGB integer with Color.FromArgb.
                        JournalBackGroundColour = objOptionsDet.ColourValue("StringValue")
                    Case cOptionsDet.eRecordType.eJournalFontColour
                        JournalTextColour = objOptionsDet.ColourValue("StringValue")
                    Case cOptionsDet.eRecordType.eJournalHilightColour
                        JournalHilightColour = objOptionsDet.ColourValue("StringValue")
                    Case cOptionsDet.eRecordType.eSentToKPColour
                        SentToKPColour = objOptionsDet.ColourValue("StringValue")
                    Case cOptionsDet.eRecordType.eEmailReceiptType
                        EmailReceiptType = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eEmbeddedBarCodeType
                        EmbeddedBarCodeType = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eAdjustmentSavingText
                        m_szAdjustmentSavingText = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eTotalizerText1
                        m_szTotalizerText(1) = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eTotalizerText2
                        m_szTotalizerText(2) = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eTotalizerText3
                        m_szTotalizerText(3) = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eTotalizerText4
                        m_szTotalizerText(4) = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eTotalizerText5
                        m_szTotalizerText(5) = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eGiftCardDescription
                        m_szGiftCardDescription = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.ePelviVioDataBaseUser
                        m_szPelviVioDataBaseUser = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.ePelviVioDataBasePass
                        m_szPelviVioDataBasePass = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.ePelviVioDataBaseOwner
                        m_szPelviVioDataBaseOwner = objOptionsDet.Fields("StringValue", Nothing)
                    Case cOptionsDet.eRecordType.eJournalDisplay
                        JournalDisplay = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eRoomNoMask
                        RoomNoMask_old = objOptionsDet.StringValue("StringValue")       'Depricated by e911
                    Case cOptionsDet.eRecordType.eWebOrdersServiceURL
                        WebOrdersServiceURL = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.eTALocationCode
                        TALocationCode = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.eBioMetricScore
                        BiometricScore = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eUnknownPrinterGroup
                        UnknownPrinterGroup = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eEposDataImportTimeout
                        EposDataImportTimeout = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eMinCookingTimeMins
                        MinCookingTimeMins = objOptionsDet.DoubleValue("StringValue")
                    Case cOptionsDet.eRecordType.eDeliveriesWebOrdersPrinterNo
                        DeliveriesWebOrdersPrinterNo = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eCollectionsWebOrdersPrinterNo
                        CollectionsWebOrdersPrinterNo = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eFileImportServiceTimeout
                        FileImportServiceTimeout = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eLoyaltyWebServiceTimeout
                        LoyaltyWebServiceTimeout = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eWebOrdersAPIWebServiceTimeout
                        WebOrdersAPIWebServiceTimeout = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eWebOrdersPollType
                        WebOrdersPollType = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eKioskStartKeyboard
                        KioskStartKeyboard = objOptionsDet.LongValue("StringValue")
                    Case cOptionsDet.eRecordType.eWebOrderFlags1
                        WebOrderFlag1 = objOptionsDet.LongValue("StringValue")

                    Case cOptionsDet.eRecordType.ePlayLinkBandColors01
                        ' This is the reverse of Save's ToArgb, so a band colour round-trips
                        ' exactly, alpha channel included.
                        PlayLinkBandColours(1) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors02
                        PlayLinkBandColours(2) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors03
                        PlayLinkBandColours(3) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors04
                        PlayLinkBandColours(4) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors05
                        PlayLinkBandColours(5) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors06
                        PlayLinkBandColours(6) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors07
                        PlayLinkBandColours(7) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors08
                        PlayLinkBandColours(8) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors09
                        PlayLinkBandColours(9) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))
                    Case cOptionsDet.eRecordType.ePlayLinkBandColors10
                        PlayLinkBandColours(10) = Color.FromArgb(objOptionsDet.IntValue("StringValue"))

                    Case cOptionsDet.eRecordType.eShowTableInfo
                        ShowTableInfo = objOptionsDet.IntValue("StringValue")

                    Case cOptionsDet.eRecordType.ePlayLinkStartHour
                        PlayLinkStartHour = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.ePlayLinkStartMin
                        PlayLinkStartMin = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.ePlayLinkEndHour
                        PlayLinkEndHour = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.ePlayLinkEndMin
                        PlayLinkEndMin = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.ePlayLinkSlotDuration
                        PlayLinkSlotDuration = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.ePlayLinkMaxCapacity
                        PlayLinkMaxCapacity = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.ePlayLinkUnitDescription
                        PlayLinkUnitDescription = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.eStatusBarTheme
                        StatusBarTheme = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eKioskOrderNoFontSize
                        KioskOrderNoFontSize = objOptionsDet.IntValue("StringValue")
                    Case cOptionsDet.eRecordType.eKioskOrderNoFontColour
                        KioskOrderFontColour = objOptionsDet.ColourValue("StringValue")
                    Case cOptionsDet.eRecordType.eFeedBackQRCode
                        FeedBackQRCode = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.ePlayLinkDefaultArea
                        PlayLinkDefaultArea = objOptionsDet.IntValue("StringValue")

                    ' The text is compared upper-cased with TRUE. Text such as "True" or "true"
                    ' sets the band in use, and any other text, including empty, clears it.
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse01
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(1) = True
                        Else
                            PlayLinkBandInUse(1) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse02
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(2) = True
                        Else
                            PlayLinkBandInUse(2) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse03
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(3) = True
                        Else
                            PlayLinkBandInUse(3) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse04
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(4) = True
                        Else
                            PlayLinkBandInUse(4) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse05
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(5) = True
                        Else
                            PlayLinkBandInUse(5) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse06
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(6) = True
                        Else
                            PlayLinkBandInUse(6) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse07
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(7) = True
                        Else
                            PlayLinkBandInUse(7) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse08
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(8) = True
                        Else
                            PlayLinkBandInUse(8) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse09
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(9) = True
                        Else
                            PlayLinkBandInUse(9) = False
                        End If
                    Case cOptionsDet.eRecordType.ePlayLinkBandinUse10
                        If objOptionsDet.StringValue("StringValue").ToUpper = "TRUE" Then
                            PlayLinkBandInUse(10) = True
                        Else
                            PlayLinkBandInUse(10) = False
                        End If

                    Case cOptionsDet.eRecordType.eYourServerIsTextLine1
                        YourServerIsTextLine1 = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.eYourServerIsTextLine2
                        ' The raw stored text goes into the setter. Only the getter adds the
                        ' trailing space, so the field never accumulates spaces.
                        YourServerIsTextLine2 = objOptionsDet.StringValue("StringValue")
                    Case cOptionsDet.eRecordType.eNonRoomSalesSiteId
                        m_lNonRoomSalesSiteId = objOptionsDet.LongValue("StringValue")
                    ' Empty Case branches match known record types that Load does not apply.
                    ' Listing them stops Case Else from deleting those records.
                    Case cOptionsDet.eRecordType.eScreenSaverText
                    Case cOptionsDet.eRecordType.eTerminalLockedRearMessage1
                    Case cOptionsDet.eRecordType.eTerminalLockedRearMessage2
                    Case cOptionsDet.eRecordType.eMailServer
                        'Ignored - its use to be in here BUT now in opitons general
                    Case cOptionsDet.eRecordType.eMailUserName
                    Case cOptionsDet.eRecordType.eMailPassword
                    Case cOptionsDet.eRecordType.eMailFromAddress
                    Case cOptionsDet.eRecordType.eGiftCardStubFooter1
                    Case cOptionsDet.eRecordType.eGiftCardStubFooter2
                    Case cOptionsDet.eRecordType.eGiftCardStubFooter3
                    Case cOptionsDet.eRecordType.eTransIDText
                    Case cOptionsDet.eRecordType.eBillFooterText
                    Case cOptionsDet.eRecordType.eResInterfaceIP       'Marked for deletion
                    Case cOptionsDet.eRecordType.eResInterfacePort      'Marked for deletion
                    Case cOptionsDet.eRecordType.eResLocation           'Marked for deletion
                    Case cOptionsDet.eRecordType.eProxyAddress
                    Case cOptionsDet.eRecordType.eProxyUserName
                    Case cOptionsDet.eRecordType.eProxyPassword
                    Case cOptionsDet.eRecordType.eProxyDomain
                    Case cOptionsDet.eRecordType.eProxyPort
                    Case cOptionsDet.eRecordType.eFooter2Line01Text
                    Case cOptionsDet.eRecordType.eFooter2Line02Text
                    Case cOptionsDet.eRecordType.eFooter2Line03Text
                    Case cOptionsDet.eRecordType.eFooter2Line04Text
                    Case cOptionsDet.eRecordType.eFooter2Line05Text
                    Case cOptionsDet.eRecordType.eFooter2Line06Text
                    Case cOptionsDet.eRecordType.eFooter2Line07Text
                    Case cOptionsDet.eRecordType.eFooter2Line08Text
                    Case cOptionsDet.eRecordType.eFooter2Line09Text
                    Case cOptionsDet.eRecordType.eFooter2Line10Text
                    Case cOptionsDet.eRecordType.eWebVouchersURL

                    Case cOptionsDet.eRecordType.eWebVouchersServiceTimeout
                    Case cOptionsDet.eRecordType.eRoomsWebServiceTimeout


                    Case cOptionsDet.eRecordType.eResKey        'Marked for deletion
                    Case cOptionsDet.eRecordType.eResSecret     'Marked for deletion
                    Case cOptionsDet.eRecordType.eResSecondSecret   'Marked for deletion

                    'Obsolute - setting are now kept in table gcTerminal (Stockground)
                    Case cOptionsDet.eRecordType.eGivExHost1
                    Case cOptionsDet.eRecordType.eGivExHost2
                    Case cOptionsDet.eRecordType.eGivExPort1
                    Case cOptionsDet.eRecordType.eGivExPort2
                    Case cOptionsDet.eRecordType.eGivExUserID
                    Case cOptionsDet.eRecordType.eGivExPassword

                    Case cOptionsDet.eRecordType.eGivExReadTimeOut
                    Case cOptionsDet.eRecordType.eGivexGiftCardDescription
                    Case cOptionsDet.eRecordType.eGivExFooter1
                    Case cOptionsDet.eRecordType.eGivExFooter2
                    Case cOptionsDet.eRecordType.eGivExFooter3
                    Case cOptionsDet.eRecordType.eGivExFooter4
                    Case cOptionsDet.eRecordType.eGivExFooter5
                    Case cOptionsDet.eRecordType.eGivexLoyaltyDescription

                    Case cOptionsDet.eRecordType.eNOTUSED_HTTPServerPort
                    Case cOptionsDet.eRecordType.eNOTUSED_PowerSaveFromHour
                    Case cOptionsDet.eRecordType.eNOTUSED_PowerSaveToHour

                    Case cOptionsDet.eRecordType.eNOIPUserName
                    Case cOptionsDet.eRecordType.eNOIPPassword
                    Case cOptionsDet.eRecordType.eNOIPDomain
                    Case cOptionsDet.eRecordType.eNOIPSystem

                    Case cOptionsDet.eRecordType.eLiveStoreURL
                    Case cOptionsDet.eRecordType.eLiveStoreTimeOut

                        'Refund Receipt
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter01
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter02
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter03
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter04

                    Case cOptionsDet.eRecordType.eRefundReceiptFooter05
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter06
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter07
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter08

                    Case cOptionsDet.eRecordType.eRefundReceiptFooter09
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter10
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter11
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter12

                    Case cOptionsDet.eRecordType.eRefundReceiptFooter13
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter14
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter15
                    Case cOptionsDet.eRecordType.eRefundReceiptFooter16

                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign01
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign02
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign03
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign04

                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign05
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign06
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign07
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign08

                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign09
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign10
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign11
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign12

                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign13
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign14
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign15
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterAlign16

                    Case cOptionsDet.eRecordType.eRefundReceiptFooterBoldFlag
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterDBLWidthFlag
                    Case cOptionsDet.eRecordType.eRefundReceiptFooterDBLHeightFlag

                        ' Time Server
                    Case cOptionsDet.eRecordType.eTimeServer
                        'Obsolute - see shutdown utility

                    Case cOptionsDet.eRecordType.eNOTUSED_ExteralTabPaymentSystem


                    Case cOptionsDet.eRecordType.eTransactionXMLURL
                    Case cOptionsDet.eRecordType.eTransactionXMLTimout

                        'Web vouchers
                    Case cOptionsDet.eRecordType.eWebVouchersAPIKey
                    Case cOptionsDet.eRecordType.eWebVouchersAtEndOfSale

                    ' A record type not listed above is queued for deletion. Adding a new setting
                    ' therefore needs a Case here, or Load will remove its record.
                    Case Else
                        arrDeleteIDs.Add(objOptionsDet.Fields("ID", Nothing))
                End Select

                ' The cursor must advance on every record, whichever branch ran, or the loop never
                ' reaches EOF.
                objOptionsDet.MoveNext()
            End While
        End If

        ' Each queued ID is deleted with its own statement. The IDs are numbers, so formatting
        ' them into the SQL adds no quoting.
        For Each lKey In arrDeleteIDs
            objOptionsDet.Execute(String.Format("DELETE From {0} Where ID={1}", objOptionsDet.TableName, lKey), True)
        Next

        objOptionsDet.Close()
        objOptionsDet = Nothing

        'Post LTP Version 380  Dealt with the optionsDet instance as it seems someone was playing around
        objOptions = New cGlobalOptions

        ' The Options row is opened up to five times, sleeping 400 ms after each failure. iTimes
        ' counts 1 to 5, and after the fifth failure it becomes 6 and the loop ends with bOK
        ' False, after about 2 seconds of sleeping in total.
        iTimes = 1

        Do     'Post LTP Version 423 - do a loop here until file opens
            bOK = objOptions.Open("Select * From Options Where RowNo=1", True)

            If bOK Then Exit Do

            'Open failed - give it time before trying again - and try again before get Font error
            System.Threading.Thread.Sleep(400)  'Slight delay

            ' After a failed open, the retries stop at once if the database file check reports no
            ' file, and Load continues with bOK False.
            If Not objOptions.DatabaseFileExists(String.Empty) Then
                bOK = False
                Exit Do
            End If
            iTimes += 1
        Loop While iTimes <= 5

        ' The system default font is fixed once and then used as the column default for every font
        ' name below. It must be set before the row is read.
        If (m_szSystemDefaultFont.Length = 0) Then
            m_szSystemDefaultFont = cFonts.DefaultFontName
        End If

        ' When the open fails, neither branch runs. The fields keep the reset values from the
        ' start of Load, and only the size and font fallbacks below are applied.
        If bOK Then
            ' An open result with no row gets a separate built-in palette and default font.
            ' Nothing is written until Save runs, and Save then adds the row.
            If objOptions.EOF Then
                m_DefaultFontName = cFonts.DefaultFontName
                m_DefaultFontSize = 14
                m_DefaultFontStyle = FontStyle.Regular
                DefaultTheme = fsButton.Themes.eDarkBlue
                m_ButtonColour = Color.FromArgb(-12566400)
                m_ButtonTextColour = Color.White
                m_TextColour = Color.White
                m_BackGround1 = Color.FromArgb(-2056192)
                m_BackGround2 = Color.FromArgb(-2039680)
                m_ScreenBackgroundColour = Color.DarkGray
                m_TableStatus1Colour = Color.White
                m_TableStatus2Colour = Color.Green
                m_TableStatus3Colour = Color.Blue
                m_TableStatus4Colour = Color.Red
                m_TableStatusFlashColour = Color.Yellow
                m_HeaderBackGround1 = Color.FromArgb(-12566400)
                m_HeaderTextColour = Color.White
            Else
                ' A row exists, so each setting is read from its column. Fields calls pass the
                ' value to use when the column gives none, and the typed accessors are used where
                ' no fallback is passed.
                m_szCompanyCode = objOptions.StringValue("CompanyCode")
                m_szLocationCode = objOptions.StringValue("LocationCode")
                m_szPelviVioLocationCode = objOptions.StringValue("PelviVioLocationCode")
                m_szPelviVioDataBasePath = objOptions.StringValue("PelviVioDatabasePath")
                'Post LTP Version 380
                RoomsExtraReceipt_old = objOptions.IntValue("RoomsPrinter")
                ' -1 is the fallback here, the same as the field's initial value, meaning no
                ' shift.
                RoomsShiftNo_OLD = objOptions.Fields("RoomsShiftNo", -1)
                MinimumErrorCorrectSeconds = objOptions.LongValue("MinErrorCorrectSeconds")
                ' The first three flag positions map to bold, double width and double height for
                ' the saving text, in the same order Save packs them.
                cRecordset.ConvertDecimalToFlag(objOptions.Fields("SavingTextReceiptFlag", Nothing) _
                                        , m_bSavingTextBold _
                                        , m_bSavingTextDBLWidth _
                                        , m_bSavingTextDBLHeight _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        , False _
                                        )

                m_eWeight = objOptions.Fields("Weight", Nothing)
                m_iKXAreaID_old = objOptions.Fields("KXAreaID", Nothing)              'Depricated by e911
                ' GetColour is passed the colour to use when the column gives none, and it turns a
                ' stored ARGB of 0 into opaque black.
                m_ButtonColour = GetColour(objOptions, "ButtonColour", Color.LightGray)
                m_BackGround1 = GetColour(objOptions, "Background1", Color.FromArgb(133, 171, 227))
                m_BackGround2 = GetColour(objOptions, "Background2", Color.FromArgb(192, 217, 248))
                m_BackGround1 = GetColour(objOptions, "Background1", Color.FromArgb(133, 171, 227))
                m_BackGround2 = GetColour(objOptions, "Background2", Color.FromArgb(192, 217, 248))
                m_HeaderBackGround1 = GetColour(objOptions, "HeaderBackground1", Color.Blue)
                m_HeaderTextColour = GetColour(objOptions, "HeaderTextColour", Color.Black)
                m_ScreenBackgroundColour = GetColour(objOptions, "ScreenBackgroundColour", Color.DarkGray)
                m_TableStatus1Colour = GetColour(objOptions, "TableStatus1Colour", Color.White)
                m_TableStatus2Colour = GetColour(objOptions, "TableStatus2Colour", Color.Green)
                m_TableStatus3Colour = GetColour(objOptions, "TableStatus3Colour", Color.Blue)
                m_TableStatus4Colour = GetColour(objOptions, "TableStatus4Colour", Color.Red)
                m_TableStatus5Colour = GetColour(objOptions, "TableStatus5Colour", Color.Green)
                m_TableStatusFlashColour = GetColour(objOptions, "TableStatusFlashColour", Color.Yellow)
                m_TableStatusHoldColour = GetColour(objOptions, "TableStatusHoldColour", Color.Yellow)
                ' The numeric defaults here repeat the reset values from the start of Load, so a
                ' missing column gives the same result as having no row.
                m_TableInactivityMain = objOptions.Fields("TableInactivityMain", 30)
                m_TableInactivityBill = objOptions.Fields("TableInactivityBill", 5)
                m_MaxMultiplyNo = objOptions.Fields("MaxMultiplyNo", 99)
                MaxTableNo = objOptions.Fields("MaxTableNo", Nothing)
                MaxTabNo = objOptions.Fields("MaxTabNo", Nothing)
                m_iDefaultTaxRate = objOptions.Fields("DefaultTaxRate", 0)
                m_lBatchReportToRunAtEOD = objOptions.Fields("BatchReportToRunAtEOD", 0)
                m_eTaxCalcSystem = objOptions.Fields("TaxCalcSystem", eTaxCalcSystem.eUseLastTerminalSeatArea)
                m_eAllergenAndDietarySuitabilityMethod = objOptions.Fields("AllergenAndDietarySuitabilityMethod", eAllergenAndDietarySuitabilityMethod.eDietaryRequirements)
                m_dRedeemToleranceForOffLineLoyalty = objOptions.Fields("LoyaltyRedeemTollarance", 0)
                ' When no card type is stored, eMagStripe is used as the default.
                m_eDefaultCardType = objOptions.Fields("DefaultCardType", cMagCardConfig.eNumCardTypes.eMagStripe)
                'Post LTP Version 380 - Introduce the Posting Code objects to accommodate the differences in posting codes between countries using the same source
                m_lDefaultRoomsPostingCode = objOptions.LongValue("DefaultRoomPostingCat")
                m_lDefaultMediaRoomsPostingCode = objOptions.LongValue("DefaultMediaRoomsPostingCode")
                m_iStockQtyFlashMin = objOptions.Fields("StockQtyFlashMin", 0)
                'Post LTP Version 380
                KeyGap = objOptions.IntValue("KeyGap")
                ' The font names fall back to the system default font worked out above.
                m_HeaderFontName = objOptions.Fields("HeaderFontName", m_szSystemDefaultFont)
                m_iHeaderFontSize = objOptions.Fields("HeaderFontSize", 10)
                m_HeaderFontStyle = objOptions.Fields("HeaderFontStyle", 0)
                m_ButtonTextColour = GetColour(objOptions, "ButtonTextColour", Color.Black)
                ' The fallback is the button text colour just read. These two lines must stay in
                ' this order, or the fallback would be the reset Black instead of the stored
                ' button text colour.
                m_TextColour = GetColour(objOptions, "TextColour", m_ButtonTextColour)      'Post LTP Version 380 - maropup to LTP - if we have a record use it else use the button colour
                ' The fallback 9 is cast to a fsButton.Themes value.
                DefaultTheme = objOptions.Fields("DefaultTheme", 9)
                m_DefaultFontName = objOptions.Fields("DefaultFontName", m_szSystemDefaultFont)
                m_ReportFontName = objOptions.Fields("ReportFontName", m_szSystemDefaultFont)
                m_DefaultFontSize = objOptions.Fields("DefaultFontSize", 10)
                m_DefaultFontStyle = objOptions.Fields("DefaultFontStyle", 0)
                m_KeyPadTextFontName = objOptions.Fields("KeyPadTextFontName", m_szSystemDefaultFont)        'Post LTP Version 380
                m_iKeyPadTextFontSize = objOptions.Fields("KeyPadTextFontSize", 14)                        'Post LTP Version 380
                ' A fallback of 1 is FontStyle.Bold, matching the field's initial style. When no
                ' row exists, the Regular style set at the start of Load stays.
                m_KeyPadTextFontStyle = objOptions.Fields("KeyPadTextFontStyle", 1)         'work on a guess for the fonts but post 380 set to point at a system font issue causeing crashes.
                m_JournalFontName = objOptions.Fields("JournalFontName", m_szSystemDefaultFont)            'Post LTP Version 380
                JournalFontSize = objOptions.Fields("JournalFontSize", 10)
                KioskJournalFontSize = objOptions.Fields("KioskJournalFontSize", 10)
                m_JournalFontStyle = objOptions.Fields("JournalFontStyle", 0)
                m_eRoomsSystem = objOptions.Fields("RoomsSystem", Nothing)
                m_szRoomsUserID = objOptions.StringValue("RoomsUser")
                m_szRoomsPassword = objOptions.StringValue("RoomsPass")
                'Post LTP Version 380
                BarcodePriceAtPosition = objOptions.IntValue("BarcodePriceAtPosition")
                KioskAdminKeyboard = objOptions.IntValue("KioskAdminKeyboard")

                m_eReceiptPrintSystem = objOptions.IntValue("ReceiptPrintSystem")
                m_eReceiptTaxFormat = objOptions.IntValue("ReceiptTaxFormat")
                CashBackMediaNo = objOptions.LongValue("CashBackMediaNo")
                ' This value is assigned through the property, but its setter only stores it. The
                ' translated fallback happens when the property is read.
                TrackNumberDescription = objOptions.Fields("TrackNumberDescription", "Track Number")    'Post LTP Version 380
                m_iJournalItemGap = objOptions.Fields("JournalItemGap", 2)  'Post LTP Version 380 - posted to LTP
                m_iSubTotalFontSize = objOptions.Fields("SubTotalFontSize", 12)  'Post LTP Version 380 - posted to LTP
                m_iMaxCovers = objOptions.Fields("MaxCovers", 99)  'Post LTP Version 380 - posted to LTP
                m_eReportTimeZone = objOptions.Fields("ReportTimeZone", cReportTotals.cTimeBandArray.eBandIntervals.e15Mins)  'Post LTP Version 380 - posted to LTP
                ' The hour and minute are assigned raw. The getters do the clamping and the
                ' midnight-to-05:00 adjustment when the values are read.
                BusDayStartHour = objOptions.LongValue("BusDayStartHour")  'Post LTP Version 380 - posted to LTP
                DelayEODUntilEOSHours = objOptions.LongValue("DelayEODUntilEOSHours")  'Post LTP Version 380 - posted to LTP
                BusDayStartMin = objOptions.LongValue("BusDayStartMin")  'Post LTP Version 380 - posted to LTP
                MealDealModifier = objOptions.LongValue("MealDealModifier")  'Post LTP Version 380 - posted to LTP
            End If
        End If

        ' The Options recordset is closed even when the open failed.
        objOptions.Close()

        ' These clamps run whichever path was taken. For example, a stored item gap of -3 becomes
        ' 0 and a subtotal font size of 0 becomes 12.
        If (m_iJournalItemGap < 0) Then m_iJournalItemGap = 0
        If (m_iSubTotalFontSize < 1) Then m_iSubTotalFontSize = 12
        If (m_iMaxCovers < 0) Then m_iMaxCovers = 0

        ' An empty stored font name, such as an empty column, is replaced with the system default
        ' font.
        If (m_JournalFontName.Length = 0) Then
            m_JournalFontName = m_szSystemDefaultFont
        End If

        If (m_KeyPadTextFontName.Length = 0) Then
            m_KeyPadTextFontName = m_szSystemDefaultFont
        End If

        If (m_ReportFontName.Length = 0) Then
            m_ReportFontName = m_szSystemDefaultFont
        End If
        If (m_DefaultFontName.Length = 0) Then
            m_DefaultFontName = m_szSystemDefaultFont
        End If
        If (m_HeaderFontName.Length = 0) Then
            m_HeaderFontName = m_szSystemDefaultFont
        End If
        ' These sizes are raised to 10, 14 and 10. A stored 0 keypad size therefore becomes 14,
        ' not the 8 that some getters use.
        If m_DefaultFontSize < 1 Then
            m_DefaultFontSize = 10
        End If
        If m_iKeyPadTextFontSize < 1 Then
            m_iKeyPadTextFontSize = 14
        End If
        If m_iHeaderFontSize < 1 Then
            m_iHeaderFontSize = 10
        End If

        ' The application path is set last, after the reads above.
        m_szAppPath = cUtilities.CurrentDirectory()
        ' True means only that the Options row was opened; it does not mean a row existed.
        Return bOK
    End Function

    ''' <summary>
    ''' GetColour reads an ARGB integer column, using the default colour's ARGB as the fallback.
    ''' Load calls it with cGlobalOptions, which this signature accepts as a cRecordset.
    ''' </summary>
    Private Function GetColour(ByVal recSet As cRecordset, ByVal szField As String, _
    ByVal objDefaultColor As Color) As Color
        Dim iColour As Integer

        iColour = recSet.Fields(szField, objDefaultColor.ToArgb)
        ' A stored 0 would be fully transparent. It is replaced with opaque black, so a zeroed
        ' column gives black, not the default colour.
        If iColour = 0 Then
            iColour = Color.Black.ToArgb
        End If
        Return Color.FromArgb(iColour)
    End Function

    ''' <summary>
    ''' Load reads the unknown printer group from the eUnknownPrinterGroup detail record, and Save
    ''' writes it there.
    ''' </summary>
    Public Property UnknownPrinterGroup() As Integer
        Get
            Return m_iUnknownPrinterGroup
        End Get
        Set(ByVal Value As Integer)
            m_iUnknownPrinterGroup = Value
        End Set
    End Property

    ''' <summary>
    ''' The keypad text font size is not checked here. Load raises values below 1 to 14.
    ''' </summary>
    Public Property KeyPadTextFontSize() As Single
        Get
            Return m_iKeyPadTextFontSize
        End Get
        Set(ByVal Value As Single)
            m_iKeyPadTextFontSize = Value
        End Set
    End Property

    Public Property SubTotalFontSize() As Single       'sub total font on the LHS list - velues are numbers printing out has no size property
        Get
            Return m_iSubTotalFontSize
        End Get
        Set(ByVal Value As Single)
            m_iSubTotalFontSize = Value
        End Set
    End Property

    Public Property HeaderFontSize() As Single     'font on the header section used for customer info - only used to jazz up font - font size cant be set on a printer
        Get
            Return m_iHeaderFontSize
        End Get
        Set(ByVal Value As Single)
            m_iHeaderFontSize = Value
        End Set
    End Property

    Public Property JournalBackGroundColour() As Color
        Get
            Return m_objJournalBackGroundColour
        End Get
        Set(ByVal Value As Color)
            m_objJournalBackGroundColour = Value
        End Set
    End Property

    Public Property JournalTextColour() As Color
        Get
            Return m_objJournalFontColour
        End Get
        Set(ByVal Value As Color)
            m_objJournalFontColour = Value
        End Set
    End Property

    Public Property JournalHilightColour() As Color
        Get
            Return m_objJournalHilightColour
        End Get
        Set(ByVal Value As Color)
            m_objJournalHilightColour = Value
        End Set
    End Property

    Public Property SentToKPColour() As Color
        Get
            Return m_objSentToKPColour
        End Get
        Set(ByVal Value As Color)
            m_objSentToKPColour = Value
        End Set
    End Property

    ''' <summary>
    ''' The maximum table and tab numbers start as 0 at the start of Load and are saved to the
    ''' MaxTableNo and MaxTabNo columns.
    ''' </summary>
    Public Property MaxTableNo() As Long
        Get
            Return m_lMaxTableNo
        End Get
        Set(ByVal Value As Long)
            m_lMaxTableNo = Value
        End Set
    End Property

    Public Property MaxTabNo() As Long
        Get
            Return m_lMaxTabNo
        End Get
        Set(ByVal Value As Long)
            m_lMaxTabNo = Value
        End Set
    End Property

    Public Property RoomsSystem_old() As eRoomsSystem_OLD
        Get
            Return m_eRoomsSystem
        End Get
        Set(ByVal Value As eRoomsSystem_OLD)
            m_eRoomsSystem = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter turns Nothing into empty, but Save writes the raw field to the RoomsUser column.
    ''' </summary>
    Public Property RooomsUserID_OLD() As String
        Get
            If m_szRoomsUserID Is Nothing Then
                Return String.Empty
            Else
                Return m_szRoomsUserID
            End If
        End Get
        Set(ByVal Value As String)
            m_szRoomsUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' The password behaves the same way; Save stores the raw field in the RoomsPass column.
    ''' </summary>
    Public Property RooomsPassword_OLD() As String
        Get
            If m_szRoomsPassword Is Nothing Then
                Return String.Empty
            Else
                Return m_szRoomsPassword
            End If
        End Get
        Set(ByVal Value As String)
            m_szRoomsPassword = Value
        End Set
    End Property

    Public Property EmbeddedBarCodeType() As eEmbeddedBarCodeType
        Get
            Return m_eEmbeddedBarCodeType
        End Get
        Set(ByVal Value As eEmbeddedBarCodeType)
            m_eEmbeddedBarCodeType = Value
        End Set
    End Property

    Public Property EmailReceiptType() As eEmailReceiptType
        Get
            Return m_eEmailReceiptType
        End Get
        Set(ByVal Value As eEmailReceiptType)
            m_eEmailReceiptType = Value
        End Set
    End Property

    Public Property FeedBackIDType() As eFeedBackIDType
        Get
            Return m_eFeedBackIDType
        End Get
        Set(ByVal Value As eFeedBackIDType)
            m_eFeedBackIDType = Value
        End Set
    End Property

    Public Property WIFIManagementType() As eWIFIManagementSystem
        Get
            Return m_eWIFIManagementType
        End Get
        Set(ByVal Value As eWIFIManagementSystem)
            m_eWIFIManagementType = Value
        End Set
    End Property

    Public Property BiometricScore() As Integer
        Get
            Return m_iBiometricScore
        End Get
        Set(ByVal Value As Integer)
            m_iBiometricScore = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing reads as empty, and Save writes through this getter, so an unset post code is stored
    ''' as an empty string.
    ''' </summary>
    Public Property StorePostCode() As String
        Get
            If m_szStorePostCode Is Nothing Then
                Return String.Empty
            Else
                Return m_szStorePostCode
            End If
        End Get
        Set(ByVal Value As String)
            m_szStorePostCode = Value
        End Set
    End Property

    ''' <summary>
    ''' This is backed by the DefaultRoomPostingCat column, read with LongValue in Load.
    ''' </summary>
    Public Property DefaultRoomsPostingCode_OLD() As Long
        Get
            Return m_lDefaultRoomsPostingCode
        End Get
        Set(ByVal Value As Long)
            m_lDefaultRoomsPostingCode = Value
        End Set
    End Property

    Public Property TipsRoomsPostingCode_OLD() As Long
        Get
            Return m_lTipsRoomsPostingCode
        End Get
        Set(ByVal Value As Long)
            m_lTipsRoomsPostingCode = Value
        End Set
    End Property

    Public Property DefaultMediaRoomsPostingCode_OLD() As Long
        Get
            Return m_lDefaultMediaRoomsPostingCode
        End Get
        Set(ByVal Value As Long)
            m_lDefaultMediaRoomsPostingCode = Value
        End Set
    End Property

    ''' <summary>
    ''' A size below 1 is replaced with 10, and the 10 is written back to the field. Reading this
    ''' property can therefore change what Save stores later.
    ''' </summary>
    Public Property JournalFontSize() As Single       'font size needs to be adjsuted as we change screens. For the time bing this control is not setting the font size
        Get
            If m_iJournalFontSize < 1 Then
                m_iJournalFontSize = 10
            End If
            Return m_iJournalFontSize
        End Get
        Set(ByVal Value As Single)
            m_iJournalFontSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Values below 1 become 8 and are kept in the field, so a fresh instance reports 8.
    ''' </summary>
    Public Property KioskOrderNoFontSize() As Single       'font size needs to be adjsuted as we change screens. For the time bing this control is not setting the font size
        Get
            If m_iKioskOrderNoFontSize < 1 Then
                m_iKioskOrderNoFontSize = 8
            End If
            Return m_iKioskOrderNoFontSize
        End Get
        Set(ByVal Value As Single)
            m_iKioskOrderNoFontSize = Value
        End Set
    End Property

    Public Property KioskOrderFontColour() As Color
        Get
            Return m_objKioskOrderFontColour
        End Get
        Set(ByVal Value As Color)
            m_objKioskOrderFontColour = Value
        End Set
    End Property

    ''' <summary>
    ''' This works the same way as JournalFontSize: below 1 becomes 10, and the 10 is written back
    ''' to the field.
    ''' </summary>
    Public Property KioskJournalFontSize() As Single
        Get
            If m_iKioskJournalFontSize < 1 Then
                m_iKioskJournalFontSize = 10
            End If
            Return m_iKioskJournalFontSize
        End Get
        Set(ByVal Value As Single)
            m_iKioskJournalFontSize = Value
        End Set
    End Property

    Public Property WebOrdersPollType() As eWebOrdersType
        Get
            Return m_eWebOrdersPollType
        End Get
        Set(ByVal Value As eWebOrdersType)
            m_eWebOrdersPollType = Value
        End Set
    End Property

    ''' <summary>
    ''' This is persisted through the eWebOrdersPollTerminal detail record, read back with IntValue.
    ''' </summary>
    Public Property WebOrdersPollTerminal() As Integer
        Get
            Return m_iWebOrdersPollTerminal
        End Get
        Set(ByVal Value As Integer)
            m_iWebOrdersPollTerminal = Value
        End Set
    End Property

    ''' <summary>
    ''' Values below 1 read as 60 without changing the field. Save writes through the getter, so a
    ''' field of 0 is stored as 60.
    ''' </summary>
    Public Property DialogTimeoutSeconds() As Integer
        Get
            If m_iDialogTimeoutSeconds < 1 Then
                Return 60
            Else

                Return m_iDialogTimeoutSeconds
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iDialogTimeoutSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Zero and negative values both read as 0, so a value of -4 is reported, and saved, as 0.
    ''' </summary>
    Public Property MaxBillNo() As Integer
        Get
            If (m_iMaxBillNo < 1) Then
                Return 0
            Else
                Return m_iMaxBillNo
            End If
        End Get
        Set(ByVal value As Integer)
            m_iMaxBillNo = value
        End Set
    End Property

    ''' <summary>
    ''' The PlayLink start and end times and the slot duration are stored without range checks, each
    ''' in its own detail record.
    ''' </summary>
    Public Property PlayLinkStartHour() As Integer
        Get
            Return m_iPlayLinkStartHour
        End Get
        Set(ByVal Value As Integer)
            m_iPlayLinkStartHour = Value
        End Set
    End Property

    Public Property PlayLinkStartMin() As Integer
        Get
            Return m_iPlayLinkStartMin
        End Get
        Set(ByVal Value As Integer)
            m_iPlayLinkStartMin = Value
        End Set
    End Property

    Public Property PlayLinkEndHour() As Integer
        Get
            Return m_iPlayLinkEndHour
        End Get
        Set(ByVal Value As Integer)
            m_iPlayLinkEndHour = Value
        End Set
    End Property

    Public Property PlayLinkEndMin() As Integer
        Get
            Return m_iPlayLinkEndMin
        End Get
        Set(ByVal Value As Integer)
            m_iPlayLinkEndMin = Value
        End Set
    End Property

    Public Property PlayLinkSlotDuration() As Integer
        Get
            Return m_iPlayLinkSlotDuration
        End Get
        Set(ByVal Value As Integer)
            m_iPlayLinkSlotDuration = Value
        End Set
    End Property

    ''' <summary>
    ''' This is saved to the CashBackMediaNo column and read back with LongValue.
    ''' </summary>
    Public Property CashBackMediaNo() As Integer
        Get
            Return m_iCashBackMediaNo
        End Get
        Set(ByVal Value As Integer)
            m_iCashBackMediaNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing and empty both read as "Guests". Save writes through this getter, so an unset
    ''' description is stored as "Guests".
    ''' </summary>
    Public Property PlayLinkUnitDescription() As String
        Get
            If m_szPlayLinkUnitDescription Is Nothing Then
                Return "Guests"
            ElseIf m_szPlayLinkUnitDescription.Length > 0 Then
                Return m_szPlayLinkUnitDescription
            Else
                Return "Guests"
            End If
        End Get
        Set(ByVal Value As String)
            m_szPlayLinkUnitDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' The existing field comment describes this as the limit for each time band. It is stored in
    ''' the ePlayLinkMaxCapacity detail record.
    ''' </summary>
    Public Property PlayLinkMaxCapacity() As Integer
        Get
            Return m_iPlayLinkMaxCapacity
        End Get
        Set(ByVal iValue As Integer)
            m_iPlayLinkMaxCapacity = iValue
        End Set
    End Property

    ''' <summary>
    ''' Nothing reads as empty, and that is how it is saved.
    ''' </summary>
    Public Property FeedBackQRCode() As String
        Get
            If m_szFeedBackQRCode Is Nothing Then
                Return String.Empty
            Else
                Return m_szFeedBackQRCode
            End If
        End Get
        Set(ByVal Value As String)
            m_szFeedBackQRCode = Value
        End Set
    End Property

    Public Property PlayLinkDefaultArea() As Integer
        Get
            Return m_iPlayLinkDefaultArea
        End Get
        Set(ByVal Value As Integer)
            m_iPlayLinkDefaultArea = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the class's default property, so an instance indexed with a number, for example with
    ''' 3, reads band colour 3. Positions outside 0–10 throw IndexOutOfRangeException.
    ''' </summary>
    Default Public Property PlayLinkBandColours(ByVal iPos As Integer) As Color
        Get
            Return m_arrPlayLinkBandColors(iPos)
        End Get
        Set(ByVal Value As Color)
            m_arrPlayLinkBandColors(iPos) = Value
        End Set
    End Property

    ''' <summary>
    ''' The in-use flags are indexed the same way as the colours. Only positions 1–10 are loaded and
    ''' saved.
    ''' </summary>
    Public Property PlayLinkBandInUse(ByVal iPos As Integer) As Boolean
        Get
            Return m_arrPlayLinkBandInUse(iPos)
        End Get
        Set(ByVal Value As Boolean)
            m_arrPlayLinkBandInUse(iPos) = Value
        End Set
    End Property

    ''' <summary>
    ''' Negative values read as 0. Save writes through this getter, so -5 is stored as 0.
    ''' </summary>
    Public Property MinimumErrorCorrectSeconds() As Integer
        Get
            If m_iMinimumErrorCorrectSeconds < 0 Then
                Return 0
            Else
                Return m_iMinimumErrorCorrectSeconds
            End If
        End Get
        Set(ByVal iValue As Integer)
            m_iMinimumErrorCorrectSeconds = iValue
        End Set
    End Property

    ''' <summary>
    ''' The flags are stored and loaded as a single integer. Use WebOrderFlag to test one flag.
    ''' </summary>
    Public Property WebOrderFlag1() As Integer
        Get
            Return m_iWebOrderFlags1
        End Get
        Set(ByVal iValue As Integer)
            m_iWebOrderFlags1 = iValue
        End Set
    End Property

    Public Property BarcodePriceAtPosition() As Integer
        Get
            Return m_iBarcodePriceAtPosition
        End Get
        Set(ByVal Value As Integer)
            m_iBarcodePriceAtPosition = Value
        End Set
    End Property

    ''' <summary>
    ''' Load reads this with IntValue from the ePriceLevelToUseWhenZeroValue detail record.
    ''' </summary>
    Public Property PriceLevelToUseWhenZeroValue() As Integer
        Get
            Return m_iPriceLevelToUseWhenZeroValue
        End Get
        Set(ByVal iValue As Integer)
            m_iPriceLevelToUseWhenZeroValue = iValue
        End Set
    End Property

    ''' <summary>
    ''' Nothing and empty both give "Your Server Is". Save writes this getter, so the default text
    ''' is stored once Save runs.
    ''' </summary>
    Public Property YourServerIsTextLine1() As String
        Get
            If m_szYourServerIsTextLine1 Is Nothing Then
                Return "Your Server Is"
            ElseIf m_szYourServerIsTextLine1.Length > 0 Then
                Return m_szYourServerIsTextLine1
            Else
                Return "Your Server Is"
            End If
        End Get
        Set(ByVal Value As String)
            m_szYourServerIsTextLine1 = Value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty line gets one trailing space; Nothing or empty gives empty. For example, "Today"
    ''' reads as "Today " so the next text can follow directly. Save stores the raw field, so the
    ''' space is never persisted.
    ''' </summary>
    Public Property YourServerIsTextLine2() As String
        Get
            If m_szYourServerIsTextLine2 Is Nothing Then
                Return String.Empty
            ElseIf m_szYourServerIsTextLine2.Length > 0 Then
                Return m_szYourServerIsTextLine2 & " "
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            m_szYourServerIsTextLine2 = Value
        End Set
    End Property

    Public Property KioskAdminKeyboard() As Integer
        Get
            Return m_iKioskAdminKeyboard
        End Get
        Set(ByVal Value As Integer)
            m_iKioskAdminKeyboard = Value
        End Set
    End Property

    Public Property KioskStartKeyboard() As Integer
        Get
            Return m_iKioskStartKeyboard
        End Get
        Set(ByVal Value As Integer)
            m_iKioskStartKeyboard = Value
        End Set
    End Property

    ''' <summary>
    ''' The flag is tested inside the packed integer through cRecordset.BitSelected. The flag number
    ''' is the eNumWebOrderFlags value, so eDeductPLUStock passes 7.
    ''' </summary>
    Public ReadOnly Property WebOrderFlag(ByVal eFlag As eNumWebOrderFlags) As Boolean
        Get
            Return cRecordset.BitSelected(m_iWebOrderFlags1, eFlag)
        End Get
    End Property

    ''' <summary>
    ''' Nothing reads as empty. Load still fills this from the eRoomNoMask detail record, but Save
    ''' does not write one.
    ''' </summary>
    Public Property RoomNoMask_old() As String          'Depricated by e911
        Get
            If m_szRoomNoMask Is Nothing Then
                Return String.Empty
            Else
                Return m_szRoomNoMask
            End If
        End Get
        Set(ByVal Value As String)
            m_szRoomNoMask = Value
        End Set
    End Property

    Public Property JournalDisplay() As eJournalDisplay
        Get
            Return m_eJournalDisplay
        End Get
        Set(ByVal Value As eJournalDisplay)
            m_eJournalDisplay = Value
        End Set
    End Property

    Public Property RoomsShiftNo_OLD() As Integer
        Get
            Return m_iRoomsShiftNo
        End Get
        Set(ByVal Value As Integer)
            m_iRoomsShiftNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Negative values read as 0, the same as the "no pull down" setting described in the existing
    ''' comment.
    ''' </summary>
    Public Property PullProgramWhenOffLineDays() As Integer     'Number of days bohind before a terminal wipes all and pulls program from live   0=No pull down
        Get
            If m_iPullProgramWhenOffLineDays > 0 Then
                Return m_iPullProgramWhenOffLineDays
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iPullProgramWhenOffLineDays = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or empty is replaced with "Gift Card" and written back to the field. Save writes the
    ''' raw field, so reading this property before Save causes "Gift Card" to be stored.
    ''' </summary>
    Public Property GiftCardDescription() As String
        Get
            If m_szGiftCardDescription Is Nothing Then m_szGiftCardDescription = String.Empty
            If m_szGiftCardDescription.Length = 0 Then m_szGiftCardDescription = "Gift Card"
            Return m_szGiftCardDescription
        End Get
        Set(ByVal Value As String)
            m_szGiftCardDescription = Value
        End Set
    End Property

    Public Property DefaultFontStyle() As System.Drawing.FontStyle
        Get
            Return m_DefaultFontStyle
        End Get
        Set(ByVal objValue As System.Drawing.FontStyle)
            m_DefaultFontStyle = objValue
        End Set
    End Property

    ''' <summary>
    ''' Below 1 becomes 8 and is kept in the field. Load has already raised a stored 0 to 10, so the
    ''' 8 appears only after a later assignment below 1.
    ''' </summary>
    Public Property DefaultFontSize() As Single       'font size needs to be adjsuted as we change screens. For the time bing this control is not setting the font size
        Get
            If m_DefaultFontSize < 1 Then
                m_DefaultFontSize = 8
            End If
            Return m_DefaultFontSize
        End Get
        Set(ByVal Value As Single)
            m_DefaultFontSize = Value
        End Set
    End Property

    ''' <summary>
    ''' The delay is kept within 0–5 hours and written back to the field, so 9 reads and saves as 5,
    ''' and -2 as 0.
    ''' </summary>
    Public Property DelayEODUntilEOSHours() As Integer
        Get
            If m_iDelayEODUntilEOSHours < 0 Then
                m_iDelayEODUntilEOSHours = 0
            End If
            If m_iDelayEODUntilEOSHours > 5 Then
                m_iDelayEODUntilEOSHours = 5
            End If
            Return m_iDelayEODUntilEOSHours
        End Get
        Set(ByVal Value As Integer)
            m_iDelayEODUntilEOSHours = Value
        End Set
    End Property

    ''' <summary>
    ''' The hour is clamped to 0–23 and written back. Hour 0 with a raw minute of 0 is treated as
    ''' unset and becomes 5, so 00:00 reads as 05:00, while 00:30 stays at hour 0.
    ''' </summary>
    Public Property BusDayStartHour() As Integer
        Get
            If m_iBusDayStartHour < 0 Then
                m_iBusDayStartHour = 0
            End If
            If m_iBusDayStartHour > 23 Then
                m_iBusDayStartHour = 23
            End If
            If m_iBusDayStartHour = 0 And m_iBusDayStartMin = 0 Then
                m_iBusDayStartHour = 5
            End If
            Return m_iBusDayStartHour    ' Setting for DefaultStart Time for bus day
        End Get
        Set(ByVal Value As Integer)
            m_iBusDayStartHour = Value
        End Set
    End Property

    ''' <summary>
    ''' This is backed by m_iRoomsPrinter and filled from the RoomsPrinter column during Load.
    ''' </summary>
    Public Property RoomsExtraReceipt_old() As Integer      'End of the road for property will be removed from next DB build Post LTP 380
        Get
            Return m_iRoomsPrinter
        End Get
        Set(ByVal iValue As Integer)
            m_iRoomsPrinter = iValue
        End Set
    End Property

    ''' <summary>
    ''' The minute is clamped to 0–59 and written back. BusDayStartHour reads the raw field, not
    ''' this getter, in its midnight check.
    ''' </summary>
    Public Property BusDayStartMin() As Integer
        Get
            If m_iBusDayStartMin < 0 Then
                m_iBusDayStartMin = 0
            End If
            If m_iBusDayStartMin > 59 Then
                m_iBusDayStartMin = 59
            End If
            Return m_iBusDayStartMin    ' Setting for DefaultStart Time for bus day
        End Get
        Set(ByVal Value As Integer)
            m_iBusDayStartMin = Value
        End Set
    End Property

    Public Property WebOrderReceiptCopies() As Integer
        Get
            Return m_iWebOrderReceiptCopies
        End Get
        Set(ByVal Value As Integer)
            m_iWebOrderReceiptCopies = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing reads as empty. Load and Save use the field directly, not this property.
    ''' </summary>
    Public Property AdjustmentSavingText() As String
        Get
            If m_szAdjustmentSavingText Is Nothing Then
                Return String.Empty
            Else
                Return m_szAdjustmentSavingText
            End If
        End Get
        Set(ByVal Value As String)
            m_szAdjustmentSavingText = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or empty gives the translated text for "Track Number", passed through cUsrTxt.Txt.
    ''' The field is not written, so each read translates again.
    ''' </summary>
    Public Property TrackNumberDescription() As String
        Get
            If m_szTrackNumberDescription Is Nothing Then
                Return cUsrTxt.Txt("Track Number")
            ElseIf m_szTrackNumberDescription.Length > 0 Then
                Return m_szTrackNumberDescription
            Else
                Return cUsrTxt.Txt("Track Number")
            End If
        End Get
        Set(ByVal Value As String)
            m_szTrackNumberDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' The floor is MIN_WEBSERVICE_TIMEOUT, so a field of 0 reads as 10. Load skips the
    ''' eRoomsWebServiceTimeout record, so the field keeps its initial 60.
    ''' </summary>
    Public Property RoomsWebServiceTimeout_old() As Integer
        Get
            If m_iRoomsWebService_Timeout < MIN_WEBSERVICE_TIMEOUT Then
                Return MIN_WEBSERVICE_TIMEOUT
            Else
                Return m_iRoomsWebService_Timeout
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iRoomsWebService_Timeout = Value
        End Set
    End Property

    Public Property ShowTableInfo() As cShowTableInfo.eMode
        Get
            Return m_eShowTableInfo
        End Get
        Set(ByVal value As cShowTableInfo.eMode)
            m_eShowTableInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Values below 10 read as 10. Because Save uses this getter, the raised value is what gets
    ''' persisted.
    ''' </summary>
    Public Property LoyaltyWebServiceTimeout() As Integer
        Get
            'Post LTP Version 380 - Ajust minimum times
            If m_iLoyaltyWebService_Timeout < MIN_WEBSERVICE_TIMEOUT Then
                Return MIN_WEBSERVICE_TIMEOUT
            Else
                Return m_iLoyaltyWebService_Timeout
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iLoyaltyWebService_Timeout = Value
        End Set
    End Property

    ''' <summary>
    ''' This getter uses 60 as its floor instead of the shared minimum, so a stored 30 reads and
    ''' saves as 60.
    ''' </summary>
    Public Property WebOrdersAPIWebServiceTimeout() As Integer
        Get
            'LTP Version 380 - Ajust minimum times
            If m_iWebOrdersAPIWebService_Timeout < 60 Then
                Return 60
            Else
                Return m_iWebOrdersAPIWebService_Timeout
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iWebOrdersAPIWebService_Timeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Values below MIN_WEBSERVICE_TIMEOUT read as 10, and that raised value is what Save writes to
    ''' eEposDataImportTimeout.
    ''' </summary>
    Public Property EposDataImportTimeout() As Integer
        Get
            'Post LTP Version 380 - Ajust minimum times
            If m_iEposDataImport_Timeout < MIN_WEBSERVICE_TIMEOUT Then
                Return MIN_WEBSERVICE_TIMEOUT
            Else
                Return m_iEposDataImport_Timeout
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iEposDataImport_Timeout = Value
        End Set
    End Property

    ''' <summary>
    ''' The same floor of 10 applies to the file import service timeout.
    ''' </summary>
    Public Property FileImportServiceTimeout() As Integer
        Get
            'Post LTP Version 380 - Ajust minimum times
            If m_iFileImportService_Timeout < MIN_WEBSERVICE_TIMEOUT Then
                Return MIN_WEBSERVICE_TIMEOUT
            Else
                Return m_iFileImportService_Timeout
            End If
        End Get
        Set(ByVal Value As Integer)
            m_iFileImportService_Timeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing reads as empty. Save and Load use the raw field for both the user name and the
    ''' password.
    ''' </summary>
    Public Property WebServiceUserName() As String
        Get
            If m_szWebServiceUserName Is Nothing Then
                Return String.Empty
            Else
                Return m_szWebServiceUserName
            End If
        End Get
        Set(ByVal Value As String)
            m_szWebServiceUserName = Value
        End Set
    End Property

    Public Property WebServicePassword() As String
        Get
            If m_szWebServicePassword Is Nothing Then
                Return String.Empty
            Else
                Return m_szWebServicePassword
            End If
        End Get
        Set(ByVal Value As String)
            m_szWebServicePassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing reads as empty, and Save writes through this getter.
    ''' </summary>
    Public Property WebOrdersServiceURL() As String
        Get
            If m_szWebOrdersServiceURL Is Nothing Then
                Return String.Empty
            Else
                Return m_szWebOrdersServiceURL
            End If
        End Get
        Set(ByVal Value As String)
            m_szWebOrdersServiceURL = Value
        End Set
    End Property

    ''' <summary>
    ''' The minimum cooking time is the only setting here read with DoubleValue, so fractional
    ''' minutes survive a round trip.
    ''' </summary>
    Public Property MinCookingTimeMins() As Double
        Get
            Return m_dMinCookingTimeMins
        End Get
        Set(value As Double)
            m_dMinCookingTimeMins = value
        End Set
    End Property

    ''' <summary>
    ''' The printer and KP numbers for deliveries, collections and at-table orders each have their
    ''' own detail record, with no range check.
    ''' </summary>
    Public Property DeliveriesWebOrdersPrinterNo() As Integer
        Get
            Return m_iDeliveriesWebOrdersPrinterNo
        End Get
        Set(ByVal Value As Integer)
            m_iDeliveriesWebOrdersPrinterNo = Value
        End Set
    End Property

    Public Property CollectionsWebOrdersPrinterNo() As Integer
        Get
            Return m_iCollectionsWebOrdersPrinterNo
        End Get
        Set(ByVal Value As Integer)
            m_iCollectionsWebOrdersPrinterNo = Value
        End Set
    End Property

    Public Property CollectionsWebOrdersKPNo() As Integer
        Get
            Return m_iCollectionsWebOrdersKPNo
        End Get
        Set(ByVal value As Integer)
            m_iCollectionsWebOrdersKPNo = value
        End Set
    End Property

    Public Property AtTableWebOrdersKPNo() As Integer
        Get
            Return m_iAtTableWebOrdersKPNo
        End Get
        Set(ByVal value As Integer)
            m_iAtTableWebOrdersKPNo = value
        End Set
    End Property

    Public Property DeliveriesWebOrdersKPNo() As Integer
        Get
            Return m_iDeliveriesWebOrdersKPNo
        End Get
        Set(ByVal value As Integer)
            m_iDeliveriesWebOrdersKPNo = value
        End Set
    End Property

    Public Property AtTableWebOrdersPrinterNo() As Integer
        Get
            Return m_iAtTableWebOrdersPrinterNo
        End Get
        Set(ByVal Value As Integer)
            m_iAtTableWebOrdersPrinterNo = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty name is replaced with cFonts.DefaultFontName and kept in the field. The getter
    ''' assumes the field is not Nothing, which the initialiser and Load's fallbacks provide.
    ''' </summary>
    Public Property DefaultFontName() As String       'font family is basically the type of font
        Get
            If m_DefaultFontName.Length = 0 Then
                m_DefaultFontName = cFonts.DefaultFontName()
            End If
            Return m_DefaultFontName
        End Get
        Set(ByVal Value As String)
            m_DefaultFontName = Value
        End Set
    End Property

    ''' <summary>
    ''' The header font name works the same way, filling an empty field from cFonts.DefaultFontName.
    ''' </summary>
    Public Property HeaderFontName() As String     'font used in the header
        Get
            If m_HeaderFontName.Length = 0 Then
                m_HeaderFontName = cFonts.DefaultFontName
            End If
            Return m_HeaderFontName
        End Get
        Set(ByVal Value As String)
            m_HeaderFontName = Value
        End Set
    End Property

    Public Property LoyaltyWebServiceURL() As String
        Get
            If m_szLoyaltyWebServiceURL Is Nothing Then
                m_szLoyaltyWebServiceURL = String.Empty
            End If
            If m_szLoyaltyWebServiceURL.Length < 7 Then
                Return String.Empty
            End If
            Return m_szLoyaltyWebServiceURL
        End Get
        Set(ByVal Value As String)
            m_szLoyaltyWebServiceURL = Value
        End Set
    End Property

    ''' <summary>
    ''' This follows the same 7-character rule as LoyaltyWebServiceURL, but Save and Load use the
    ''' raw field, so the rule applies only to callers of this property.
    ''' </summary>
    Public Property RoomsWebServiceURL_OLD() As String
        Get
            If m_szRoomsWebServiceURL Is Nothing Then
                m_szRoomsWebServiceURL = String.Empty
            End If
            If m_szRoomsWebServiceURL.Length < 7 Then
                Return String.Empty
            End If
            Return m_szRoomsWebServiceURL
        End Get
        Set(ByVal Value As String)
            m_szRoomsWebServiceURL = Value
        End Set
    End Property

    ''' <summary>
    ''' The same 7-character rule applies. Save writes this getter, so a short value is stored as
    ''' empty.
    ''' </summary>
    Public Property FileImportServiceURL() As String
        Get
            If m_szFileImportServiceURL Is Nothing Then
                m_szFileImportServiceURL = String.Empty
            End If
            If m_szFileImportServiceURL.Length < 7 Then
                Return String.Empty
            End If
            Return m_szFileImportServiceURL
        End Get
        Set(ByVal Value As String)
            m_szFileImportServiceURL = Value
        End Set
    End Property

    ''' <summary>
    ''' The same 7-character rule applies, and Save writes through this getter as well.
    ''' </summary>
    Public Property SalesPostingServiceURL() As String
        Get
            If m_szSalesPostingServiceURL Is Nothing Then
                m_szSalesPostingServiceURL = String.Empty
            End If
            If m_szSalesPostingServiceURL.Length < 7 Then
                Return String.Empty
            End If
            Return m_szSalesPostingServiceURL
        End Get
        Set(ByVal Value As String)
            m_szSalesPostingServiceURL = Value
        End Set
    End Property

    Public Property Weight() As eWeight
        Get
            Return m_eWeight
        End Get
        Set(ByVal Value As eWeight)
            m_eWeight = Value
        End Set
    End Property

    ''' <summary>
    ''' The unit text is lb, kg or g, and any number with no enum member falls back to kg.
    ''' </summary>
    Public ReadOnly Property WeightString() As String
        Get
            Select Case m_eWeight
                Case eWeight.eLB
                    Return "lb"
                Case eWeight.eKG
                    Return "kg"
                Case eWeight.eGramm
                    Return "g"
                Case Else
                    Return "kg"
            End Select
        End Get
    End Property

    Public Property MealDealModifier() As Integer
        Get
            Return m_iMealDealModifier
        End Get
        Set(value As Integer)
            m_iMealDealModifier = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is turned into empty and written back. Save still writes the raw field, which can
    ''' hold Nothing only if it was assigned that way directly.
    ''' </summary>
    Public Property CompanyCode() As String
        Get
            If m_szCompanyCode Is Nothing Then
                m_szCompanyCode = String.Empty
            End If
            Return m_szCompanyCode
        End Get
        Set(ByVal Value As String)
            m_szCompanyCode = Value
        End Set
    End Property

    Public Property LocationCode() As String
        Get
            If m_szLocationCode Is Nothing Then
                m_szLocationCode = String.Empty
            End If
            Return m_szLocationCode
        End Get
        Set(ByVal Value As String)
            m_szLocationCode = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty field reads as LocationCode. Because Save writes through this getter, saving turns
    ''' an empty TA code into a stored copy of the location code.
    ''' </summary>
    Public Property TALocationCode() As String
        Get
            If (m_szTALocationCode Is Nothing) Then
                m_szTALocationCode = String.Empty
            End If

            If (m_szTALocationCode.Length = 0) Then
                Return LocationCode
            Else
                Return m_szTALocationCode
            End If
        End Get
        Set(ByVal Value As String)
            m_szTALocationCode = Value
        End Set
    End Property

    ''' <summary>
    ''' A negative gap is raised to 0 and written back. Load sets it through this property, and Save
    ''' reads it back through the same property.
    ''' </summary>
    Public Property KeyGap() As Integer
        Get
            If (m_iKeyGap < 0) Then
                m_iKeyGap = 0
            End If
            Return m_iKeyGap
        End Get
        Set(ByVal Value As Integer)
            m_iKeyGap = Value
        End Set
    End Property


    ''' <summary>
    ''' An empty pelvivio code reads as LocationCode while LocationCode is non-empty. Otherwise
    ''' the empty field is returned.
    ''' </summary>
    Public Property PelviVioLocationCode() As String       'Depcrecated - started to appear with EODV4 datbases.... 
        Get
            ' Save writes the raw field, not this getter, so the LocationCode fallback is never
            ' stored.
            If m_szPelviVioLocationCode Is Nothing Then
                m_szPelviVioLocationCode = String.Empty
            End If
            If (m_szPelviVioLocationCode.Length = 0) Then
                If (LocationCode.Length > 0) Then
                    Return LocationCode
                End If
            End If
            Return m_szPelviVioLocationCode
        End Get
        Set(ByVal Value As String)
            m_szPelviVioLocationCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Load sets this to eWinCEOrange, then to eDarkBlue when there is no row, or to the
    ''' DefaultTheme column with 9 as the fallback.
    ''' </summary>
    Public Property DefaultTheme() As fsButton.Themes
        Get
            Return m_eDefaultTheme
        End Get
        Set(ByVal Value As fsButton.Themes)
            m_eDefaultTheme = Value
        End Set
    End Property

    ''' <summary>
    ''' The status bar theme is saved in a detail record, read back with IntValue and cast to the
    ''' theme enum.
    ''' </summary>
    Public Property StatusBarTheme() As fsButton.Themes
        Get
            Return m_eStatusBarTheme
        End Get
        Set(ByVal Value As fsButton.Themes)
            m_eStatusBarTheme = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing, or a path shorter than 3 characters, reads as empty. For example, "C:" (2) gives
    ''' empty, while "C:\" (3) is returned.
    ''' </summary>
    Public Property PelviVioDataBasePath() As String
        Get
            If m_szPelviVioDataBasePath Is Nothing Then
                Return String.Empty
            End If
            If m_szPelviVioDataBasePath.Length < 3 Then
                Return String.Empty
            End If
            Return m_szPelviVioDataBasePath
        End Get
        Set(ByVal Value As String)
            m_szPelviVioDataBasePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is turned into empty and written back. Save reads the raw field, so the conversion
    ''' takes effect only if this getter was read first.
    ''' </summary>
    Public Property PelviVioDataBaseOwner() As String
        Get
            If m_szPelviVioDataBaseOwner Is Nothing Then
                m_szPelviVioDataBaseOwner = String.Empty
            End If
            Return m_szPelviVioDataBaseOwner
        End Get
        Set(ByVal Value As String)
            m_szPelviVioDataBaseOwner = Value
        End Set
    End Property

    ''' <summary>
    ''' The deposit cut-off in days is read with IntValue from the
    ''' eDontUseDepositsAfterXDaysOfPartyDate detail record and saved without a range check.
    ''' </summary>
    Public Property DontUseDepositsAfterXDaysOfPartyDate() As Integer
        Get
            Return m_iDontUseDepositsAfterXDaysOfPartyDate
        End Get
        Set(ByVal Value As Integer)
            m_iDontUseDepositsAfterXDaysOfPartyDate = Value
        End Set
    End Property
End Class
