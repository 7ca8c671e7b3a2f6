' Maps the LoyaltyScheme table onto the cRecordset base, fills UI lists from it, and settles
' off-line loyalty redemptions. The constructor builds the shared column, program and index
' descriptions on first use, and the overridden FieldInfo, ProgramInfo and IndexInfo properties
' return them to every instance. UsePointsLocal works out the card's scheme, going through
' cLoyaltyCard when the transaction details lack one. It opens that scheme row with FindScheme,
' turns the requested cash into whole points, and appends a USE line to a loyalty sales file.
' CalcPoints is a shared helper that turns a spend into points. The flag order in
' cLoyaltySchemeRec.InitFromDataBase must stay in step with the labels set by InitFlags.
Imports CustomControl
Imports CustomControl.RoundedListview
Public Class cLoyaltyScheme
    Inherits cRecordset
    ''' <summary>
    ''' Result of UsePointsLocal. When bError is True, szError carries the message. On success both
    ''' gained values are zero and the used values hold the redemption.
    ''' </summary>
    Public Structure RedeemStruct
        Public bError As Boolean
        Public szError As String
        Public lPointsGained As Long
        Public lPointsUsed As Long
        Public dCashGained As Double
        Public dCashUsed As Double
    End Structure
    ''' <summary>
    ''' Shared across all instances. The constructor creates each collection only while it is still
    ''' Nothing, so the registration calls after each creation run once per process.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Public Overrides ReadOnly Property IndexInfo As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    Public Overrides ReadOnly Property FieldInfo As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
    ''' <summary>
    ''' Nothing is cached for this table, so calling this has no effect.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub
    ''' <summary>
    ''' In-memory copy of one LoyaltyScheme row, filled by InitFromDataBase. The trailing notes give
    ''' each column's size and decimal places as declared in the constructor.
    ''' </summary>
    Public Class cLoyaltySchemeRec
        Public m_lSchemeNo As Long
        Public m_szDescription As String            '30
        Public m_dMinSpend As Double              '20 2
        Public m_dAmountSpent As Double           '20 2
        Public m_dAwardPoints As Double           '20 2
        Public m_lMemDuration As Long         '20
        Public m_szMemDurationType As String        '1
        Public m_dMemDurationFee As Double        '20 2
        ''' <summary>
        ''' Cash value of one point. UsePointsLocal divides the redeemed cash by it and multiplies
        ''' the rounded points back by it.
        ''' </summary>
        Public m_dRedValue As Double              '20 2
        Public m_bGainPoints As Boolean         'bit
        Public m_szMessage1 As String       '30
        Public m_szMessage2 As String       '30
        Public m_szMessage3 As String       '30
        Public m_szMessage4 As String       '30
        Public m_szMessage5 As String       '30
        Public m_lSchemeRule1 As Long         '20
        Public m_dPointsRule1 As Double           '20 2
        Public m_lSchemeChange1 As String     '20
        Public m_lSchemeRule2 As String         '20
        Public m_dPointsRule2 As Double         '20 2
        Public m_lSchemeChange2 As String      '20
        Public m_dMaxPoints As Double             '20 2
        Public m_dDiscPerc As Double              '20 2
        Public m_dDiscAmt As Double               '20 2
        Public m_lPriceLevel As Long          '20
        Public m_dItem1DiscPerc As Double         '20 2
        Public m_dItem2DiscPerc As Double         '20 2
        Public m_dItem3DiscPerc As Double         '20 2
        Public m_dItem4DiscPerc As Double         '20 2
        Public m_dItem5DiscPerc As Double         '20 2
        Public m_dCashDailyAllowance As Double    '20 2
        Public m_dCashDailyTolerance As Double    '20 2
        Public m_dMaxDailySpend As Double     '20 2
        Public m_dRedPercOnSale As Double     '20 2
        Public m_lAdjustmentNo As Long        '10
        Public m_dMaxCreditLimit As Double        '20 2
        Public m_bCustomerValidationRequired As Boolean    'bit
        Public m_bAddPointsOnRedeem As Boolean  'bit
        Public m_eLoyaltySchemeType As cTransactionItems.cLoyaltyInfo.eNumSchemeType        ' 10
        Public m_lFlags1 As Long                    '10
        Public m_eCashPeriod As Long                    '10
        Public m_lRedeemBasketNo As Long                    '10
        Public m_szSchemeNotUsedMessage1 As String       '30
        Public m_szSchemeNotUsedMessage2 As String       '30
        Public m_szSchemeNotUsedMessage3 As String       '30
        Public m_szSchemeNotUsedMessage4 As String       '30
        Public m_szSchemeNotUsedMessage5 As String       '30
        Public m_iMaxPointsPerTrans As Integer                   '20 2
        Public m_dMaxRedeemPerTrans As Double                   '20 2
        Public m_lPeriodAllowanceFromTime As Long                    '10
        Public m_lPeriodAllowanceToTime As Long                    '10
        Public m_lPeriodAllowancePlu As Long                    '10
        Public m_szSignupMessage1 As String
        Public m_szSignupMessage2 As String
        Public m_szSignupMessage3 As String
        Public m_szSignupMessage4 As String
        Public m_szSignupMessage5 As String
        ''' <summary>
        ''' These seven Booleans have no column of their own; InitFromDataBase derives them from
        ''' m_lFlags1.
        ''' </summary>
        Public m_bPointsCalcOnFraction As Boolean
        Public m_bAddCardIfNotFound As Boolean
        Public m_bSchemeDisabled As Boolean
        Public m_bRedemptionOnlyIfSignedUp As Boolean
        Public m_bShowSchemeNotUsedMessage As Boolean
        Public m_bOnlySchemeAdjustmentsAllowed As Boolean
        Public m_bNoActivationCodePrinted As Boolean
        Public m_lRewardGroup As Long

        ''' <summary>
        ''' Reads every column by name from the row rst is on. rst must therefore be positioned on a
        ''' row whose SELECT includes all these columns; the two-column queries used by InitCombo
        ''' and InitProgramView are not enough.
        ''' </summary>
        Public Sub InitFromDataBase(rst As cRecordset)
            m_lSchemeNo = rst.LongValue("SchemeNo")
            m_szDescription = rst.StringValue("Description")
            m_dMinSpend = rst.DoubleValue("MinSpend")
            m_dAmountSpent = rst.DoubleValue("AmountSpent")
            m_dAwardPoints = rst.DoubleValue("Points")
            m_lMemDuration = rst.LongValue("MemDuration")
            m_szMemDurationType = rst.StringValue("MemDurationType")
            m_dMemDurationFee = rst.DoubleValue("MemDurationFee")
            m_dRedValue = rst.DoubleValue("RedValue")
            m_bGainPoints = rst.BoolValue("GainPoints")
            m_szMessage1 = rst.StringValue("Message1")
            m_szMessage2 = rst.StringValue("Message2")
            m_szMessage3 = rst.StringValue("Message3")
            m_szMessage4 = rst.StringValue("Message4")
            m_szMessage5 = rst.StringValue("Message5")
            m_lSchemeRule1 = rst.LongValue("SchemeRule1")
            m_dPointsRule1 = rst.DoubleValue("PointsRule1")
            m_lSchemeChange1 = rst.LongValue("SchemeChange1")
            m_lSchemeRule2 = rst.LongValue("SchemeRule2")
            m_dPointsRule2 = rst.DoubleValue("PointsRule2")
            m_lSchemeChange2 = rst.LongValue("SchemeChange2")
            m_dMaxPoints = rst.DoubleValue("MaxPoints")
            m_dDiscPerc = rst.DoubleValue("DiscPerc")
            m_dDiscAmt = rst.DoubleValue("DiscAmt")
            m_lPriceLevel = rst.LongValue("PriceLevel")
            m_dItem1DiscPerc = rst.DoubleValue("Item1DiscPerc")
            m_dItem2DiscPerc = rst.DoubleValue("Item2DiscPerc")
            m_dItem3DiscPerc = rst.DoubleValue("Item3DiscPerc")
            m_dItem4DiscPerc = rst.DoubleValue("Item4DiscPerc")
            m_dItem5DiscPerc = rst.DoubleValue("Item5DiscPerc")
            m_dCashDailyAllowance = rst.DoubleValue("CashDailyAllowance")
            m_dCashDailyTolerance = rst.DoubleValue("CashDailyTolerance")
            m_dMaxDailySpend = rst.DoubleValue("MaxDailySpend")
            m_dRedPercOnSale = rst.DoubleValue("RedPercOnSale")
            m_lAdjustmentNo = rst.LongValue("AdjustmentNo")
            m_dMaxCreditLimit = rst.DoubleValue("MaxCreditLimit")
            m_bCustomerValidationRequired = rst.BoolValue("CustomerValidationRequired")
            m_bAddPointsOnRedeem = rst.BoolValue("AddPointsOnRedeem")
            ' The stored number is cast straight to the enum. CType to an enum does not check the
            ' value, so a number with no matching member is kept as it is.
            m_eLoyaltySchemeType = CType(rst.LongValue("LoyaltySchemeType"), cTransactionItems.cLoyaltyInfo.eNumSchemeType)
            m_lFlags1 = rst.LongValue("Flags1")
            m_eCashPeriod = rst.LongValue("CashPeriod")
            m_lRedeemBasketNo = rst.LongValue("RedeemBasketNo")
            m_szSchemeNotUsedMessage1 = rst.StringValue("SchemeNotUsedMessage1")
            m_szSchemeNotUsedMessage2 = rst.StringValue("SchemeNotUsedMessage2")
            m_szSchemeNotUsedMessage3 = rst.StringValue("SchemeNotUsedMessage3")
            m_szSchemeNotUsedMessage4 = rst.StringValue("SchemeNotUsedMessage4")
            m_szSchemeNotUsedMessage5 = rst.StringValue("SchemeNotUsedMessage5")
            m_iMaxPointsPerTrans = rst.IntValue("MaxPointsPerTrans")
            m_dMaxRedeemPerTrans = rst.DoubleValue("MaxRedeemPerTrans")
            m_lPeriodAllowanceFromTime = rst.LongValue("PeriodAllowanceFromTime")
            m_lPeriodAllowanceToTime = rst.LongValue("PeriodAllowanceToTime")
            m_lPeriodAllowancePlu = rst.LongValue("PeriodAllowancePlu")
            m_szSignupMessage1 = rst.StringValue("SignupMessage1")
            m_szSignupMessage2 = rst.StringValue("SignupMessage2")
            m_szSignupMessage3 = rst.StringValue("SignupMessage3")
            m_szSignupMessage4 = rst.StringValue("SignupMessage4")
            m_szSignupMessage5 = rst.StringValue("SignupMessage5")
            m_lRewardGroup = rst.LongValue("RewardGroup")

            ' Unpacks Flags1 into the Booleans in argument order. That order matches the labels
            ' InitFlags sets for positions 1 to 7, so moving an argument means moving its label
            ' too. The trailing False literals fill positions that no field uses. This must run
            ' after Flags1 is read above.
            cRecordset.ConvertDecimalToFlag(m_lFlags1, m_bAddCardIfNotFound, m_bSchemeDisabled, m_bRedemptionOnlyIfSignedUp, m_bShowSchemeNotUsedMessage, m_bOnlySchemeAdjustmentsAllowed, m_bNoActivationCodePrinted, m_bPointsCalcOnFraction, False, False, False, False, False, False, False, False, False)
        End Sub

    End Class
    ''' <summary>
    ''' Sets TableName on every instance. The program, column and index metadata is registered only
    ''' on the first construction, because the collections are shared. Each guard creates its
    ''' collection before filling it, so the fill calls must stay inside the guard.
    ''' </summary>
    Sub New()
        TableName = "LoyaltyScheme"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eLoyaltySchemes, "Loyalty Schemes", "frmLoyaltySchemes", 0, True, False, True, True, False, True, False, False, "", True, "")
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' These column names must match those read in cLoyaltySchemeRec.InitFromDataBase. The
            ' two numbers before the Boolean mirror the size notes on the record fields; MinSpend,
            ' for example, passes 2 and 20 against its '20 2' note. ID is the only key field, and
            ' SchemeNo is the only entry whose fifth argument is True.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("SchemeNo", cFieldInfo.enumdbFieldType.NumericField, 0, 18, True, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("MinSpend", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("AmountSpent", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("Points", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("MemDuration", cFieldInfo.enumdbFieldType.NumericField, 0, 20, False, "")
            AddField("MemDurationType", cFieldInfo.enumdbFieldType.StringField, 0, 1, False, "")
            AddField("MemDurationFee", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("RedValue", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("GainPoints", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("Message1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("Message2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("Message3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("Message4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("Message5", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SchemeRule1", cFieldInfo.enumdbFieldType.NumericField, 0, 20, False, "")
            AddField("PointsRule1", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("SchemeChange1", cFieldInfo.enumdbFieldType.NumericField, 0, 20, False, "")
            AddField("SchemeRule2", cFieldInfo.enumdbFieldType.NumericField, 0, 20, False, "")
            AddField("PointsRule2", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("SchemeChange2", cFieldInfo.enumdbFieldType.NumericField, 0, 20, False, "")
            AddField("MaxPoints", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("DiscPerc", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("DiscAmt", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("PriceLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 20, False, "")
            AddField("Item1DiscPerc", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("Item2DiscPerc", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("Item3DiscPerc", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("Item4DiscPerc", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("Item5DiscPerc", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("CashDailyAllowance", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("CashDailyTolerance", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("MaxDailySpend", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("RedPercOnSale", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("AdjustmentNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("MaxCreditLimit", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("CustomerValidationRequired", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("AddPointsOnRedeem", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("LoyaltySchemeType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("CashPeriod", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("RedeemBasketNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("SchemeNotUsedMessage1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SchemeNotUsedMessage2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SchemeNotUsedMessage3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SchemeNotUsedMessage4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SchemeNotUsedMessage5", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("MaxPointsPerTrans", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("MaxRedeemPerTrans", cFieldInfo.enumdbFieldType.NumericField, 2, 20, False, "")
            AddField("PeriodAllowanceFromTime", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("PeriodAllowanceToTime", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("PeriodAllowancePlu", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("SignupMessage1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SignupMessage2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SignupMessage3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SignupMessage4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("SignupMessage5", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            ' RewardGroup is the only column declared with the Int type rather than NumericField.
            AddField("RewardGroup", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' Index 1 covers SchemeNo alone, the column FindScheme searches on.
            Dim szFields(0 To 0) As String

            szFields(0) = "SchemeNo"
            AddIndex(1, szFields, False)
        End If
    End Sub
    ''' <summary>
    ''' Positions this recordset on the row whose SchemeNo equals lSchemeNo and returns whether one
    ''' was found. The number is joined straight into the criteria text, so 12 gives "SchemeNo=12".
    ''' Callers then read columns from this object and must call Close.
    ''' </summary>
    Public Function FindScheme(lSchemeNo As Long) As Boolean
        Return Find("SchemeNo=" & lSchemeNo, True)
    End Function
    ''' <summary>
    ''' Labels flag positions 1 to 7 in the same order that ConvertDecimalToFlag unpacks Flags1, so
    ''' the check boxes edit the bits the record reads. Earlier descriptions are cleared first so
    ''' none of them remain.
    ''' </summary>
    Public Sub InitFlags(objFlags As FlagsControl)
        objFlags.ClearFlagDescriptions()
        objFlags.FlagText(1) = "Add Card If Not Found"
        objFlags.FlagText(2) = "Scheme Disabled"
        objFlags.FlagText(3) = "Redemption Only If Signed Up"
        objFlags.FlagText(4) = "Show Scheme Not Used Message"
        objFlags.FlagText(5) = "Only Scheme Adjustments Allowed"
        objFlags.FlagText(6) = "No Activation Code Printed"
        objFlags.FlagText(7) = "Points Calc On Fraction"
    End Sub
    ''' <summary>
    ''' Fills a one-column list with the five scheme types, clearing it first so repeated calls do
    ''' not duplicate entries. ItemData carries the enum value stored in LoyaltySchemeType, and
    ''' "None" stands for eUnknown.
    ''' </summary>
    Public Sub InitSchemeTypeCombo(ByRef objCombo As ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 700)
        Dim objItem As New ComboBoxExItem

        objItem.Item(1) = "None"
        objItem.ItemData = cTransactionItems.cLoyaltyInfo.eNumSchemeType.eUnknown
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem.Item(1) = "Points"
        objItem.ItemData = cTransactionItems.cLoyaltyInfo.eNumSchemeType.ePoints
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem.Item(1) = "CashLess"
        objItem.ItemData = cTransactionItems.cLoyaltyInfo.eNumSchemeType.eCashLess
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem.Item(1) = "Spend Reaches £X Award X Points"
        objItem.ItemData = cTransactionItems.cLoyaltyInfo.eNumSchemeType.eSpendReachesXGetXPoints
        objCombo.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem.Item(1) = "CashLess Adjustments At Zero Balance"
        objItem.ItemData = cTransactionItems.cLoyaltyInfo.eNumSchemeType.eCashLessAdjusmentsAtZeroBalance
        objCombo.Items.Add(objItem)

    End Sub
    ''' <summary>
    ''' Fills a two-column list with every scheme's number and description, ordered by SchemeNo,
    ''' with ItemData holding the scheme number. A non-empty szNoneText adds a first row numbered 0
    ''' so that 0 can mean no scheme. szNoneText must not be Nothing, because its Length is read.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, szNoneText As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 300)
        Dim objItem As ComboBoxExItem

        If szNoneText.Length > 0 Then
            objItem = New ComboBoxExItem
            objItem.Item(1) = 0
            objItem.Item(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If
        ' The query runs through this object itself, so any row it was on is lost. The Close below
        ' runs whether or not Open succeeded.
        If Open("SELECT SchemeNo,Description FROM " & TableName & " ORDER BY SchemeNo", True) Then
            While Not EOF
                objItem = New ComboBoxExItem
                objItem.Item(1) = Fields("SchemeNo", Nothing)
                objItem.Item(2) = Fields("Description", Nothing)
                objItem.ItemData = Fields("SchemeNo", Nothing)


                objCombo.Items.Add(objItem)

                MoveNext()
            End While
        End If
        Close()

    End Sub
    ''' <summary>
    ''' Lists schemes sorted by SchemeNo and restricted by the text MakeFilter builds, which is
    ''' placed right after the table name. Rows with a SchemeNo of 0 or less are skipped. Close is
    ''' called only when Open succeeded.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As cProgramItems.enumProgramOptions, szFilterField As String, szFilter As String, szAppPath As String)
        Dim objItem As RoundedListViewItem
        Dim szFilterValue As String
        Dim szSortField As String

        objView.ClearItems()
        szFilterValue = MakeFilter(szFilterField, szFilter)
        szSortField = "SchemeNo"
        If Open("SELECT SchemeNo,Description FROM " & TableName & szFilterValue & " ORDER BY " & szSortField, True) Then
            While Not EOF
                If Fields(szSortField, Nothing) > 0 Then
                    objItem = New RoundedListViewItem
                    objItem.Item(1, 1) = Fields(szSortField, Nothing)
                    objItem.Item(2, 1) = Fields("Description", Nothing)
                    objItem.ItemData = Fields(szSortField, Nothing)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            End While
            Close()
        End If

    End Sub
    ''' <summary>
    ''' Settles an off-line redemption of dCashTotalRedeemed against the card's local scheme. The
    ''' checks run in this order: missing details, off-line limit, scheme number, scheme row. The
    ''' first one that fails returns with bError set. On success the cash becomes whole points, a
    ''' USE record is written, and the points and the possibly rounded-up cash are returned as used.
    ''' </summary>
    Public Function UsePointsLocal(szAppPath As String, szCurrSymbol As String, objLoyDetails As cTransactionItems.cLoyaltyInfo, dCashTotalRedeemed As Double,
                                   dtBusDate As Date, dMaxOffLineRedeem As Double, iTerminalNo As Integer, lLineKey As Long,
                                   iSessionNo As Integer, bUnattended As Boolean, bErrorCorrect As Boolean) As RedeemStruct
        Dim ReturnValue As RedeemStruct = New RedeemStruct()
        Dim lRedeemPoints As Long
        Dim lSchemeNo As Long
        Dim objSalesOutFile As cSalesFileWriter

        If objLoyDetails Is Nothing Then
            ReturnValue.bError = True
            ReturnValue.szError = "No Card Details"
            Return ReturnValue
        End If
        ' The off-line ceiling applies only to attended calls that are not error corrections and
        ' only when the limit is positive. With a limit of 20.00, a request of 25.00 fails. A
        ' limit of 0 turns the check off.
        If bErrorCorrect = False AndAlso dMaxOffLineRedeem > 0 AndAlso dCashTotalRedeemed > dMaxOffLineRedeem AndAlso bUnattended = False Then
            ReturnValue.bError = True
            ReturnValue.szError = "You Can Only Redeem Upto " & szCurrSymbol & Format(dMaxOffLineRedeem, "#0.00") & vbCrLf & "Using OffLine Loyalty"
            Return ReturnValue
        End If
        ' The card lookup runs only when the details carry no scheme number. If no card is found,
        ' the error is set here but returned below, after the card recordset has been closed.
        Dim objLoyaltyCard As cLoyaltyCard
        objLoyaltyCard = New cLoyaltyCard
        lSchemeNo = objLoyDetails.m_lSchemeNo
        If lSchemeNo < 1 Then
            If objLoyaltyCard.FindCard(objLoyDetails.CardNo) Then
                lSchemeNo = objLoyaltyCard.Fields("SchemeNo", Nothing)
            Else
                ReturnValue.bError = True
                ReturnValue.szError = "Card " & objLoyDetails.CardNo & " Not Found"
            End If
            objLoyaltyCard.Close()
            objLoyaltyCard = Nothing
        End If
        If ReturnValue.bError Then
            Return ReturnValue
        End If
        ' Catches a card that exists but whose own SchemeNo is 0 or negative.
        If lSchemeNo < 1 Then
            ReturnValue.bError = True
            ReturnValue.szError = "Local Scheme Not Linked" & vbCrLf & "To Card " & objLoyDetails.CardNo
            Return ReturnValue
        End If
        ' FindScheme leaves this object on the scheme row, so DoubleValue, LongValue and Fields
        ' below read that scheme's settings. Every path after this point calls Close.
        If FindScheme(lSchemeNo) Then
            ' With a RedValue of 0 or less no points are computed and lRedeemPoints stays 0. No
            ' USE record is then written, and the cash is returned unchanged as used.
            If DoubleValue("RedValue") > 0.0 Then
                Dim lRed As Integer
                Dim szBreakdown As String
                Dim szVals() As String

                ' Rounds cash divided by RedValue up to whole points using text. The
                ' invariant-culture string, which always uses "." as its separator, is split at
                ' the point, and any fraction adds one. For example, 2.50 / 1.00 gives "2.5", so 3
                ' points; 3.00 / 1.00 gives "3", one part, so 3 points.
                szBreakdown = (dCashTotalRedeemed / DoubleValue("RedValue")).ToString(System.Globalization.CultureInfo.InvariantCulture)
                szVals = szBreakdown.Split("."c)
                If szVals.Length = 2 Then
                    If szVals(1) <> "0" Then
                        lRed = cUtilities.StringToInt(szVals(0))
                        lRed += 1
                    Else
                        lRed = cUtilities.StringToInt(szVals(0))
                    End If
                Else
                    lRed = cUtilities.StringToInt(szVals(0))
                End If
                lRedeemPoints = lRed
            End If
            ' For the two points-based types the cash is recalculated from the rounded points.
            ' Asking for 2.50 at 1.00 per point therefore records and returns 3.00. Other types,
            ' including eCashLess, which has no case here, keep the requested cash.
            Select Case CType(LongValue("LoyaltySchemeType"), cTransactionItems.cLoyaltyInfo.eNumSchemeType)
                Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.ePoints
                    dCashTotalRedeemed = lRedeemPoints * Fields("RedValue", Nothing)
                Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eSpendReachesXGetXPoints
                    dCashTotalRedeemed = lRedeemPoints * Fields("RedValue", Nothing)
                Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eUnknown
                Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eCashLessAdjusmentsAtZeroBalance
            End Select
            ' A USE record is written only when both cash and points are non-zero. If OpenFile
            ' fails, nothing is written and an error is returned.
            If dCashTotalRedeemed <> 0 AndAlso lRedeemPoints <> 0 Then
                objSalesOutFile = New cSalesFileWriter(cSalesFileWriter.eNumType.eLoyaltyDataToSend, szAppPath, dtBusDate, iTerminalNo, iSessionNo, "USE")
                If objSalesOutFile.OpenFile Then
                    Dim szLine As String
                    szLine = ""
                    ' Each field is followed by ChrW(31), the ASCII unit separator, so the line
                    ' also ends with one. The fields in order are the tag, card, cash, points,
                    ' day, month, year, customer, scheme, off-line flag, line key, the hour and
                    ' minute the customer was added, and the ignore-daily-credit value.
                    szLine &= "USE" & ChrW(31)
                    szLine &= objLoyDetails.CardNo & ChrW(31)
                    szLine &= dCashTotalRedeemed & ChrW(31)
                    szLine &= lRedeemPoints & ChrW(31)
                    szLine &= dtBusDate.Day & ChrW(31)
                    szLine &= dtBusDate.Month & ChrW(31)
                    szLine &= dtBusDate.Year & ChrW(31)
                    szLine &= objLoyDetails.m_lCustomerNo & ChrW(31)
                    ' Writes the scheme number held in objLoyDetails. That number stays 0 or less
                    ' when the scheme was found through the card above.
                    szLine &= objLoyDetails.m_lSchemeNo & ChrW(31)
                    szLine &= objLoyDetails.m_bOffLine & ChrW(31)
                    szLine &= lLineKey & ChrW(31)
                    szLine &= objLoyDetails.CustomerAddedTime.Hour & ChrW(31)
                    szLine &= objLoyDetails.CustomerAddedTime.Minute & ChrW(31)
                    szLine &= objLoyDetails.IgnoreDailyCreditValue & ChrW(31)
                    objSalesOutFile.WriteLine(szLine)
                    objSalesOutFile.CloseFile()
                Else
                    ReturnValue.bError = True
                    ReturnValue.szError = "Unable To Record OffLine Redemption"
                    ' Releases the scheme row before this early return, as the Close at the end
                    ' does on the other paths.
                    Close()
                    Return ReturnValue
                End If
            End If

            ' Redemption awards nothing here, so both gained values are zero. dCashUsed is the
            ' possibly recalculated amount.
            ReturnValue.dCashGained = 0
            ReturnValue.dCashUsed = dCashTotalRedeemed
            ReturnValue.lPointsGained = 0
            ReturnValue.lPointsUsed = lRedeemPoints
            ReturnValue.bError = False
            ReturnValue.szError = ""
        Else
            ' The scheme number came from the details or the card but has no row in this table.
            ReturnValue.bError = True
            ReturnValue.szError = "Local Scheme " & lSchemeNo & " Not Found"
        End If
        Close()
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Converts spend dVal into points for a rule of dAwardPoints per dForEvery, capped at
    ''' iMaxPointsPerTrans when that cap is positive. A dForEvery or dAwardPoints of zero or less
    ''' gives 0. It uses no record, so it needs no instance.
    ''' </summary>
    Public Shared Function CalcPoints(dVal As Double, dForEvery As Double, dAwardPoints As Double, iMaxPointsPerTrans As Integer, bPointsCalcOnFraction As Boolean) As Long
        Dim dNewVal As Double
        Dim dPoints As Double
        Dim bNegative As Boolean

        dNewVal = dVal
        dPoints = 0
        bNegative = False

        If dForEvery <= 0.0 Then
            Return 0
        End If
        If dAwardPoints <= 0.0 Then
            Return 0
        End If

        ' Fraction mode scales the value by the points-per-unit rate and rounds once. 7.50 spent
        ' at 2 points per 5.00 gives a rate of 0.4, then 3.0, so 3 points. A negative dVal is
        ' passed to RoundDown with its sign.
        If bPointsCalcOnFraction Then
            Dim dNumRequired As Double

            dNumRequired = 0
            If dForEvery > 0 Then
                dNumRequired = dAwardPoints / dForEvery
                dPoints = cUtilities.RoundDown(dNewVal * dNumRequired, 0)
            End If
        Else
            ' Whole-block mode counts only complete multiples of dForEvery. It works on the
            ' absolute value and restores the sign afterwards, so a refund mirrors a sale. At 2
            ' points per 5.00, 7.50 holds one full block (1.5 rounded down to 1), giving 2 points,
            ' or -2 for a refund of -7.50.
            If dNewVal < 0.0 Then
                dNewVal *= -1
                bNegative = True
            End If
            If dNewVal > 0.0 AndAlso dForEvery <> 0 Then
                Dim dIntoValue As Double

                dIntoValue = dNewVal / dForEvery
                dIntoValue = cUtilities.RoundDown(dIntoValue, 0)
                If dIntoValue >= 0.0 Then
                    ' dAwardPoints may be fractional, so this product can be too. 3 blocks at 1.5
                    ' gives 4.5, which the final rounding turns into 4.
                    dPoints = dIntoValue * dAwardPoints
                End If
            End If
            If bNegative = True Then
                dPoints *= -1
            End If
        End If
        ' The cap applies to positive totals only. With a cap of 50, a result of 80 returns 50;
        ' negative totals are never limited.
        If iMaxPointsPerTrans > 0 Then
            If dPoints > iMaxPointsPerTrans Then
                dPoints = iMaxPointsPerTrans
            End If
        End If
        ' Rounds down to whole points before CLng. On its own, CLng would use banker's rounding
        ' and turn 5.5 into 6.
        Return CLng(cUtilities.RoundDown(dPoints, 0))
    End Function
End Class
