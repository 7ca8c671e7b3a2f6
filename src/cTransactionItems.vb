''' <summary>
''' Holds the line items of one transaction, along with the loyalty cards, payment terminal
''' references, pay-at-table figures and fiscal and kitchen identifiers attached to it, and derives
''' sub-total, payment, service-charge and loyalty balances from them. The totals walk the item
''' collection on every read and skip error-corrected lines. Each loyalty card used in the basket
''' gets one cLoyaltyInfo, found or created by card number without regard to case. Its nested
''' cStampRec, cCounterResult and cPointsRewardRec records describe stamp schemes, adjustments and
''' rewards, and cStampRec.CalcStamps turns a transaction into a stamp count. Every class here is
''' marked Serializable and tells Json.NET to serialize fields rather than properties, so the
''' private fields are what persist and the property getters that substitute empty strings play no
''' part in serialization.
''' </summary>
<Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> _
Public Class cTransactionItems

  ''' <summary>
  ''' Loyalty state of one card within a basket: the opening balances read for the card, what this
  ''' basket awards and uses, the scheme limits and flags, and the adjustment, reward and stamp
  ''' records that apply. Cash schemes count money in the cash fields. Every other scheme type
  ''' counts points and converts them to money through m_dPointValue.
  ''' </summary>
  <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> _
  Public Class cLoyaltyInfo
    'a collection of these represents loyalty schemes for a basket

    Public m_eLoyaltySchemeType As eNumSchemeType

    Public m_dMinSpend As Double

    Public m_lCustomerNo As Int64
    ''' <summary>
    ''' Backing field for CardNo, the key that GetLoyaltyInfo, ClearLoyalty and the outer
    ''' CopyInLoyaltyInfo match on after lowering case. It starts as an empty string rather than
    ''' Nothing.
    ''' </summary>
    Private m_szCardNo As String = String.Empty

    Private m_szTitle As String
    Private m_szFirstName As String
    Private m_szLastName As String
    Private m_szDietReqData As String
    Public m_lClerkID As Int64

    ''' <summary>
    ''' Points side of the balance: PointsAvailable adds awarded and bonus points to the opening
    ''' points, then subtracts used and reward-used points.
    ''' </summary>
    Public m_lAwardedPoints As Int64
    Public m_lBonusPoints As Int64
    ''' <summary>
    ''' Cash side of the balance for cash schemes: CashAvailable is opening cash plus awarded cash
    ''' minus used cash, plus the daily credit when a daily limit is set.
    ''' </summary>
    Public m_dAwardedCash As Double
    Public m_lUsedPoints As Int64
    Public m_lRewardUsedPoints As Int64
    Public m_dUsedCash As Double

    Private m_lOpeningPoints As Int64
    Public m_dOpeningCash As Double

    ''' <summary>
    ''' Declared with upper bound 4, so it holds five strings. The constructor sets each one to
    ''' empty, and CopyInLoyaltyInfo copies it element by element using the source's length.
    ''' </summary>
    Public m_szMessage(4) As String
    ''' <summary>
    ''' Only tested for being non-zero, in HasEnoughBalance, where a non-zero tolerance lets the
    ''' daily debit value extend the available cash.
    ''' </summary>
    Public m_dCashDailyTolerance As Double
    Private m_dCashDailyLimit As Double
    ''' <summary>
    ''' Read through DailyCreditValue, which returns 0 outside the InTime window. CopyInLoyaltyInfo
    ''' reads this field directly, so the copy is not zeroed by the source's window.
    ''' </summary>
    Private m_dDailyCreditValue As Double
    Public m_dDailyDebitValue As Double

    ''' <summary>
    ''' Spend recorded today before this basket; TodaysTotalSpend and BalanceRemainingToday add this
    ''' basket's m_dUsedCash on top of it.
    ''' </summary>
    Public m_dTodaysTotalSpend As Double
    Public m_dMaxDailySpend As Double
    Public m_dpercOfSaleAllowedToRedeem As Double
    Public m_lAdjustmentNo As Int64
    Public m_lSchemeNo As Int64
    Public m_bOffLine As Boolean
    Public m_bOffLineSchemeType As Boolean

    Private m_szActivationCode As String
    ''' <summary>
    ''' Five elements like m_szMessage, but the constructor does not fill it, so its entries stay
    ''' Nothing until they are set or copied in.
    ''' </summary>
    Public m_szSignUpMessage(4) As String

    Public m_dPointValue As Double
    Public m_bAddPointsOnRedeem As Boolean

    ''' <summary>
    ''' Adjustments, loyalty rewards and stamp rewards share the cCounterResult shape. A Nothing
    ''' array means there are none, and Clear sets all three back to Nothing.
    ''' </summary>
    Public m_arrAdjustments() As cCounterResult
    Public m_arrLoyaltyRewards() As cCounterResult
    Public m_arrStampRewards() As cCounterResult
    Public m_dMaxCreditLimit As Decimal
    ''' <summary>
    ''' Packed option flags. The read-only properties from AddCardIfNotFound to NoActivationDetails
    ''' each unpack this value with cRecordset.ConvertDecimalToFlag and read one of the sixteen
    ''' outputs by position.
    ''' </summary>
    Public m_lFlags1 As Int64
    Public m_dSpendToDateReset As Decimal
    Public m_lRedeemBasketNo As Int64
    Private m_dMaxPointsPerTrans As Double
    Private m_dMaxRedeemPerTrans As Double

    Private m_szPhoneNo As String
    Private m_dtSignUpDate As DateTime
    ''' <summary>
    ''' Reset period for the cash allowance; within this class only CashPeriodString reads it.
    ''' </summary>
    Private m_eCashPeriod As eNumCashDailyAllowanceResetPeriod
    ''' <summary>
    ''' Start of the daily credit window, held as an HHMM number (930 means 09:30). When both window
    ''' times are below 1 there is no window; see InTime.
    ''' </summary>
    Private m_iPeriodAllowanceFromTime As Int32
    Private m_iPeriodAllowanceToTime As Int32
    Private m_lPeriodAllowancePlu As Int64
    ''' <summary>
    ''' Moment the window test is made against. InTime and IgnoreDailyCreditValue replace a value
    ''' whose year is below 1900, such as an unset DateTime, with the current time.
    ''' </summary>
    Private m_dtCustomerAddedTime As DateTime
    Public m_dAmountSpent As Double

    Public m_arrStampRecs() As cStampRec
    Public m_arrPointsRewardRecs() As cPointsRewardRec

    Public m_bEMailValidated As Boolean
    Public Enum eApplyTypes
      eNone = 0
      eApplyAtSubTotal = 1
      ePromptAtSubTotal = 2
      eAutoApply = 3
      eRewards = 4
    End Enum
    Public Enum eDateTypes
      eAlwaysAllowed = 0
      eDaily = 1
      eWeekly = 2
      eMonthly = 3
      eYearly = 4
      ePeriod = 5
      eDaysFromSignup = 6
      eWeeksFromSignup = 7
      eMonthsFromSignup = 8
      eYearsFromSignup = 9
      eDateRange = 10
      eDaysPriorExpiry = 11
      eWeeksPriorExpiry = 12
      eMonthsPriorExpiry = 13
      eYearsPriorExpiry = 14
    End Enum
    Public Enum eNumSchemeType
      eUnknown = 0
      ePoints = 1
      eCashLess = 2
      eSpendReachesXGetXPoints = 3
      eCashLessAdjusmentsAtZeroBalance = 4
    End Enum
    ''' <summary>
    ''' Stored values follow declaration order, so eDaily is 0. CashPeriodString maps each member to
    ''' its English word.
    ''' </summary>
    Public Enum eNumCashDailyAllowanceResetPeriod
      eDaily
      eWeekly
      eMonthly
      eYearly
    End Enum

    ''' <summary>
    ''' Fills m_szMessage with empty strings so that reading any of the five entries gives text.
    ''' Other string fields start as Nothing, and their properties substitute an empty string on
    ''' read.
    ''' </summary>
    Public Sub New()
      Dim X As Integer
      For X = 0 To m_szMessage.Length - 1
        m_szMessage(X) = String.Empty
      Next
    End Sub

    Public Property OpeningPoints() As Int64
      Get
        Return m_lOpeningPoints
      End Get

      Set(ByVal value As Int64)
        m_lOpeningPoints = value
      End Set

    End Property

    ''' <summary>
    ''' Appends by growing the array one slot with ReDim Preserve, which copies the existing
    ''' elements on every call; a Nothing array becomes a one-element array. The array keeps the
    ''' order of the calls, and duplicates or Nothing are stored as given.
    ''' </summary>
    Public Sub AddReward(ByVal objRewardRec As cPointsRewardRec)
      Dim iCurrentSize As Integer

      If m_arrPointsRewardRecs Is Nothing Then
        iCurrentSize = 0
      Else
        iCurrentSize = m_arrPointsRewardRecs.Length
      End If
      ReDim Preserve m_arrPointsRewardRecs(iCurrentSize)

      m_arrPointsRewardRecs(iCurrentSize) = objRewardRec

    End Sub

    ''' <summary>
    ''' Same one-slot growth as AddReward. CopyInLoyaltyInfo uses it, so stamp records copied in
    ''' land after any this object already holds.
    ''' </summary>
    Public Sub AddStamp(ByVal objStampRec As cStampRec)
      Dim iCurrentSize As Integer

      If m_arrStampRecs Is Nothing Then
        iCurrentSize = 0
      Else
        iCurrentSize = m_arrStampRecs.Length
      End If
      ReDim Preserve m_arrStampRecs(iCurrentSize)

      m_arrStampRecs(iCurrentSize) = objStampRec

    End Sub

    ''' <summary>
    ''' Nothing is reported as an empty string so callers can take Length without a check; the
    ''' setter stores Nothing as given. The other string properties in this class follow the same
    ''' pattern.
    ''' </summary>
    Public Property PhoneNo() As String
      Get
        If m_szPhoneNo Is Nothing Then
          Return String.Empty
        Else
          Return m_szPhoneNo
        End If
      End Get

      Set(ByVal value As String)
        m_szPhoneNo = value
      End Set

    End Property
    ''' <summary>
    ''' Checked branch by branch, this is the negation of InTime. It is False when no window is set,
    ''' True when CustomerAddedTime falls outside the window and False inside it, windows past
    ''' midnight included. Like InTime, reading it can overwrite CustomerAddedTime.
    ''' </summary>
    Public ReadOnly Property IgnoreDailyCreditValue() As Boolean
      Get
        If Me.CustomerAddedTime.Year < 1900 Then
          Me.CustomerAddedTime = DateTime.Now()
        End If
        Dim dtStart As DateTime
        Dim dtEnd As DateTime
        Dim sttime As String = Me.PeriodAllowanceFromTime.ToString.PadLeft(4, "0"c)
        Dim EndTime As String = Me.PeriodAllowanceToTime.ToString.PadLeft(4, "0"c)
        Dim szHH As String
        Dim szMM As String
        Dim hh As Integer
        Dim MM As Integer

        ' No window is configured, so the daily credit is never ignored.
        If Me.PeriodAllowanceFromTime < 1 AndAlso Me.PeriodAllowanceToTime < 1 Then
          Return False
        End If
        ' The time was padded to four digits and is split into hour and minute, so 930 gives hour
        ' 9 and minute 30. A part that fails to convert counts as 0.
        szHH = Mid$(sttime, 1, 2)
        szMM = Mid$(sttime, 3, 2)

        Try
          hh = CInt(szHH)
        Catch ex As Exception
          hh = 0
        End Try

        Try
          MM = CInt(szMM)
        Catch ex As Exception
          MM = 0
        End Try
        ' Both window ends are placed on the calendar day of CustomerAddedTime, so only its time
        ' of day decides the result.
        dtStart = cUtilities.MakeDate(Me.CustomerAddedTime.Day, Me.CustomerAddedTime.Month, Me.CustomerAddedTime.Year, hh, MM, 0)

        szHH = Mid$(EndTime, 1, 2)
        szMM = Mid$(EndTime, 3, 2)
        Try
          hh = CInt(szHH)
        Catch ex As Exception
          hh = 0
        End Try

        Try
          MM = CInt(szMM)
        Catch ex As Exception
          MM = 0
        End Try
        dtEnd = cUtilities.MakeDate(Me.CustomerAddedTime.Day, Me.CustomerAddedTime.Month, Me.CustomerAddedTime.Year, hh, MM, 0)

        ' End before start, for example 2200 to 0200, means the window wraps midnight. A time
        ' after 22:00 or before 02:00 on that day counts as inside, so the credit is not ignored.
        If dtEnd < dtStart Then
          Return Not (Me.CustomerAddedTime > dtStart OrElse Me.CustomerAddedTime < dtEnd)
        End If
        ' Both bounds are exclusive: a time exactly at the start or end is outside the window, so
        ' the credit is ignored.
        If Me.CustomerAddedTime > dtStart AndAlso Me.CustomerAddedTime < dtEnd Then
          Return False
        Else
          Return True
        End If

      End Get
    End Property
    ''' <summary>
    ''' A positive limit is what makes CashAvailable and OpeningCashBalance add DailyCreditValue;
    ''' the size of the limit is not used in this class.
    ''' </summary>
    Public Property CashDailyLimit() As Double
      Get
        Return m_dCashDailyLimit
      End Get

      Set(ByVal value As Double)
        m_dCashDailyLimit = value
      End Set

    End Property
    ''' <summary>
    ''' The getter returns the stored credit only while InTime is True and 0 otherwise, so
    ''' CashAvailable and OpeningCashBalance drop the credit outside the window. The setter always
    ''' stores the value. Reading the getter can set CustomerAddedTime through InTime.
    ''' </summary>
    Public Property DailyCreditValue() As Double
      Get
        If InTime() = True Then
          Return m_dDailyCreditValue
        Else
          Return 0
        End If
      End Get

      Set(ByVal value As Double)
        m_dDailyCreditValue = value
      End Set

    End Property


    Public Property CustomerAddedTime() As DateTime
      Get
        Return m_dtCustomerAddedTime
      End Get

      Set(ByVal value As DateTime)
        m_dtCustomerAddedTime = value
      End Set

    End Property

    Public Property PeriodAllowanceFromTime() As Int64
      Get
        Return m_iPeriodAllowanceFromTime
      End Get

      Set(ByVal value As Int64)
        m_iPeriodAllowanceFromTime = value
      End Set

    End Property
    Public Property PeriodAllowanceToTime() As Int64
      Get
        Return m_iPeriodAllowanceToTime
      End Get

      Set(ByVal value As Int64)
        m_iPeriodAllowanceToTime = value
      End Set

    End Property
    Public Property PeriodAllowancePlu() As Int64
      Get
        Return m_lPeriodAllowancePlu
      End Get

      Set(ByVal value As Int64)
        m_lPeriodAllowancePlu = value
      End Set

    End Property


    Public Property ActivationCode() As String
      Get
        If m_szActivationCode Is Nothing Then
          Return String.Empty
        Else
          Return m_szActivationCode
        End If
      End Get

      Set(ByVal value As String)
        m_szActivationCode = value
      End Set

    End Property
    ''' <summary>
    ''' Joins Title, FirstName and LastName with single spaces and skips any that are empty, so with
    ''' no title the result is first name, one space, last name. When all three are empty the card
    ''' number is used, and the result is empty only if that is empty too.
    ''' </summary>
    Public ReadOnly Property Name() As String
      Get
        Dim szName As String = String.Empty

        If Me.Title.Length > 0 Then
          If szName.Length > 0 Then szName = szName & " "
          szName = szName & Me.Title
        End If
        If Me.FirstName.Length > 0 Then
          If szName.Length > 0 Then szName = szName & " "
          szName = szName & Me.FirstName
        End If
        If Me.LastName.Length > 0 Then
          If szName.Length > 0 Then szName = szName & " "
          szName = szName & Me.LastName
        End If
        If szName.Length = 0 AndAlso Me.CardNo.Length > 0 Then
          szName = Me.CardNo
        End If
        Return szName
      End Get

    End Property

    Public Property CashPeriod() As eNumCashDailyAllowanceResetPeriod
      Get
        Return m_eCashPeriod
      End Get

      Set(ByVal value As eNumCashDailyAllowanceResetPeriod)
        m_eCashPeriod = value
      End Set

    End Property
    ''' <summary>
    ''' Case Else catches an integer held in CashPeriod that is none of the four members, and yields
    ''' an empty string.
    ''' </summary>
    Public ReadOnly Property CashPeriodString() As String
      Get
        Select Case Me.CashPeriod
          Case eNumCashDailyAllowanceResetPeriod.eDaily
            Return "Daily"
          Case eNumCashDailyAllowanceResetPeriod.eMonthly
            Return "Monthly"
          Case eNumCashDailyAllowanceResetPeriod.eWeekly
            Return "Weekly"
          Case eNumCashDailyAllowanceResetPeriod.eYearly
            Return "Yearly"
          Case Else
            Return String.Empty
        End Select
      End Get

    End Property

    Public Property MaxRedeemPerTrans() As Double
      Get
        Return m_dMaxRedeemPerTrans
      End Get

      Set(ByVal value As Double)
        m_dMaxRedeemPerTrans = value
      End Set

    End Property
    Public Property MaxPointsPerTrans() As Double
      Get
        Return m_dMaxPointsPerTrans
      End Get

      Set(ByVal value As Double)
        m_dMaxPointsPerTrans = value
      End Set

    End Property


    ''' <summary>
    ''' Resets identity, balances, flags, window times and the record arrays so the object can be
    ''' reused. Fields not touched here keep their previous values, such as m_dCashDailyLimit,
    ''' m_dPointValue, m_lSchemeNo, m_bOffLine, the message arrays and the daily spend figures.
    ''' </summary>
    Public Sub Clear()
      m_lFlags1 = 0
      m_eLoyaltySchemeType = eNumSchemeType.eUnknown
      m_dMinSpend = 0
      m_lCustomerNo = 0
      m_szCardNo = String.Empty
      m_szTitle = String.Empty
      m_szFirstName = String.Empty
      m_szLastName = String.Empty
      m_szDietReqData = String.Empty
      m_dOpeningCash = 0
      m_dUsedCash = 0
      m_dAwardedCash = 0
      m_lOpeningPoints = 0
      m_lUsedPoints = 0
      m_lRewardUsedPoints = 0
      m_lAwardedPoints = 0
      m_lBonusPoints = 0
      m_lClerkID = 0
      m_dSpendToDateReset = 0
      m_lRedeemBasketNo = 0

      m_iPeriodAllowanceFromTime = 0
      m_iPeriodAllowanceToTime = 0
      m_lPeriodAllowancePlu = 0
      m_szPhoneNo = String.Empty
      m_arrAdjustments = Nothing
      m_arrLoyaltyRewards = Nothing
      m_arrStampRewards = Nothing
      m_arrStampRecs = Nothing
      m_arrPointsRewardRecs = Nothing
    End Sub
    ''' <summary>
    ''' Linear search of m_arrAdjustments by adjustment number. Nothing slots are skipped, and a
    ''' Nothing array returns False.
    ''' </summary>
    Public Function HasAdjustment(ByVal lAdjNo As Int64) As Boolean
      Dim X As Integer

      If m_arrAdjustments IsNot Nothing Then
        For X = 0 To m_arrAdjustments.Length - 1
          If m_arrAdjustments(X) IsNot Nothing Then
            If m_arrAdjustments(X).m_lAdjustMentNo = lAdjNo Then
              Return True
            End If
          End If
        Next
      End If
      Return False
    End Function


    ''' <summary>
    ''' Copies the scalar fields of objFromInfo into this instance. It builds new cCounterResult and
    ''' cPointsRewardRec objects for the adjustment, stamp reward, points reward and loyalty reward
    ''' arrays, so later changes to those records on one side do not reach the other. Stamp records
    ''' differ: the same cStampRec references are appended through AddStamp. A Nothing source leaves
    ''' this object untouched.
    ''' </summary>
    Public Sub CopyInLoyaltyInfo(ByVal objFromInfo As cLoyaltyInfo)
      'Copy in the members from objFrom info
      Dim X As Integer


      If objFromInfo IsNot Nothing Then
        Me.m_dMinSpend = objFromInfo.m_dMinSpend
        Me.m_lCustomerNo = objFromInfo.m_lCustomerNo
        Me.m_szCardNo = objFromInfo.m_szCardNo
        Me.m_szTitle = objFromInfo.m_szTitle
        Me.m_szFirstName = objFromInfo.m_szFirstName
        Me.m_szLastName = objFromInfo.m_szLastName
        Me.m_szDietReqData = objFromInfo.m_szDietReqData
        Me.m_eLoyaltySchemeType = objFromInfo.m_eLoyaltySchemeType
        Me.m_lClerkID = objFromInfo.m_lClerkID
        Me.m_lAwardedPoints = objFromInfo.m_lAwardedPoints
        Me.m_lBonusPoints = objFromInfo.m_lBonusPoints
        Me.m_dAwardedCash = objFromInfo.m_dAwardedCash
        Me.m_lUsedPoints = objFromInfo.m_lUsedPoints
        Me.m_lRewardUsedPoints = objFromInfo.m_lRewardUsedPoints
        Me.m_dUsedCash = objFromInfo.m_dUsedCash
        Me.m_lOpeningPoints = objFromInfo.m_lOpeningPoints
        Me.m_dOpeningCash = objFromInfo.m_dOpeningCash
        Me.m_lFlags1 = objFromInfo.m_lFlags1
        Me.m_dSpendToDateReset = objFromInfo.m_dSpendToDateReset
        Me.m_lRedeemBasketNo = objFromInfo.m_lRedeemBasketNo
        Me.m_szPhoneNo = objFromInfo.PhoneNo

        ' The loop bound comes from the source. Both arrays are declared with five elements, so
        ' the indexes line up.
        For X = 0 To objFromInfo.m_szMessage.Length - 1
          Me.m_szMessage(X) = objFromInfo.m_szMessage(X)
        Next
        Me.m_dCashDailyTolerance = objFromInfo.m_dCashDailyTolerance
        Me.m_dCashDailyLimit = objFromInfo.m_dCashDailyLimit
        ' Goes through the property setter, which always stores. Reading the source through its
        ' property instead would give 0 outside the source's InTime window.
        Me.DailyCreditValue = objFromInfo.m_dDailyCreditValue
        Me.m_dDailyDebitValue = objFromInfo.m_dDailyDebitValue

        Me.m_dTodaysTotalSpend = objFromInfo.m_dTodaysTotalSpend
        Me.m_dMaxDailySpend = objFromInfo.m_dMaxDailySpend
        Me.m_dpercOfSaleAllowedToRedeem = objFromInfo.m_dpercOfSaleAllowedToRedeem
        Me.m_lAdjustmentNo = objFromInfo.m_lAdjustmentNo
        Me.m_lSchemeNo = objFromInfo.m_lSchemeNo
        Me.m_bOffLine = objFromInfo.m_bOffLine
        Me.m_bOffLineSchemeType = objFromInfo.m_bOffLineSchemeType
        Me.m_szActivationCode = objFromInfo.m_szActivationCode
        Me.m_dtSignUpDate = objFromInfo.m_dtSignUpDate

        Me.CashPeriod = objFromInfo.CashPeriod
        Me.m_iPeriodAllowanceFromTime = objFromInfo.m_iPeriodAllowanceFromTime
        Me.m_iPeriodAllowanceToTime = objFromInfo.m_iPeriodAllowanceToTime
        Me.m_lPeriodAllowancePlu = objFromInfo.m_lPeriodAllowancePlu
        Me.CustomerAddedTime = objFromInfo.CustomerAddedTime
        Me.MaxRedeemPerTrans = objFromInfo.MaxRedeemPerTrans
        Me.MaxPointsPerTrans = objFromInfo.MaxPointsPerTrans
        For X = 0 To objFromInfo.m_szSignUpMessage.Length - 1
          Me.m_szSignUpMessage(X) = objFromInfo.m_szSignUpMessage(X)
        Next

        ' Stamp records are appended, not replaced, so any existing m_arrStampRecs entries of this
        ' object stay in front.
        If objFromInfo.m_arrStampRecs IsNot Nothing AndAlso objFromInfo.m_arrStampRecs.Length > 0 Then
          For Each objStampRec As cStampRec In objFromInfo.m_arrStampRecs
            Me.AddStamp(objStampRec)
          Next
        End If
        Me.m_dPointValue = objFromInfo.m_dPointValue
        Me.m_dAmountSpent = objFromInfo.m_dAmountSpent
        Me.m_bAddPointsOnRedeem = objFromInfo.m_bAddPointsOnRedeem
        Me.m_bEMailValidated = objFromInfo.m_bEMailValidated


        ' ReDim without Preserve gives a fresh array of Nothing slots sized to the source, so each
        ' slot gets a new cCounterResult, which the field copy below then fills. When the source
        ' has no adjustments, this object's array is left as it was.
        If objFromInfo.m_arrAdjustments IsNot Nothing Then
          ReDim Me.m_arrAdjustments(objFromInfo.m_arrAdjustments.Length - 1)
          For X = 0 To objFromInfo.m_arrAdjustments.Length - 1
            If Me.m_arrAdjustments(X) Is Nothing Then
              Me.m_arrAdjustments(X) = New cTransactionItems.cLoyaltyInfo.cCounterResult
            End If
            Me.m_arrAdjustments(X).m_bSelected = objFromInfo.m_arrAdjustments(X).m_bSelected
            Me.m_arrAdjustments(X).m_dtDateFrom = objFromInfo.m_arrAdjustments(X).m_dtDateFrom
            Me.m_arrAdjustments(X).m_dtDateTo = objFromInfo.m_arrAdjustments(X).m_dtDateTo
            Me.m_arrAdjustments(X).m_eNumApplyTypes = objFromInfo.m_arrAdjustments(X).m_eNumApplyTypes
            Me.m_arrAdjustments(X).m_eNumDateTypes = objFromInfo.m_arrAdjustments(X).m_eNumDateTypes
            Me.m_arrAdjustments(X).m_lAdjustMentNo = objFromInfo.m_arrAdjustments(X).m_lAdjustMentNo
            Me.m_arrAdjustments(X).m_lQtyAllowed = objFromInfo.m_arrAdjustments(X).m_lQtyAllowed
            Me.m_arrAdjustments(X).m_lQtyUsed = objFromInfo.m_arrAdjustments(X).m_lQtyUsed
            Me.m_arrAdjustments(X).m_lLongData = objFromInfo.m_arrAdjustments(X).m_lLongData
            Me.m_arrAdjustments(X).m_lStampOffset = objFromInfo.m_arrAdjustments(X).m_lStampOffset

            Me.m_arrAdjustments(X).m_bOnlyAllowedIfEmailValidated = objFromInfo.m_arrAdjustments(X).m_bOnlyAllowedIfEmailValidated
            Me.m_arrAdjustments(X).m_bMulti = objFromInfo.m_arrAdjustments(X).m_bMulti
            Me.m_arrAdjustments(X).m_dValueAllowed = objFromInfo.m_arrAdjustments(X).m_dValueAllowed
            Me.m_arrAdjustments(X).m_dValueUsed = objFromInfo.m_arrAdjustments(X).m_dValueUsed
            Me.m_arrAdjustments(X).m_lCost = objFromInfo.m_arrAdjustments(X).m_lCost
            Me.m_arrAdjustments(X).m_bAutoApply = objFromInfo.m_arrAdjustments(X).m_bAutoApply
            Me.m_arrAdjustments(X).Description = objFromInfo.m_arrAdjustments(X).Description
            Me.m_arrAdjustments(X).ID = objFromInfo.m_arrAdjustments(X).ID
            Me.m_arrAdjustments(X).RewardType = objFromInfo.m_arrAdjustments(X).RewardType
            Me.m_arrAdjustments(X).RedemptionType = objFromInfo.m_arrAdjustments(X).RedemptionType
          Next

        End If
        Dim lTmpCurrentSize As Integer = 0

        lTmpCurrentSize = 0
        ' Unlike the adjustments, each of the three reward arrays is reset before copying, so a
        ' source holding Nothing leaves Nothing here.
        Me.m_arrStampRewards = Nothing

        If objFromInfo.m_arrStampRewards IsNot Nothing Then
          For X = 0 To objFromInfo.m_arrStampRewards.Length - 1
            If (Me.m_arrStampRewards Is Nothing) Then
              lTmpCurrentSize = 0
            Else
              lTmpCurrentSize = Me.m_arrStampRewards.Length
            End If
            ' Grows by one slot per source element, so after the loop the copy has the source's
            ' length and order.
            ReDim Preserve Me.m_arrStampRewards(lTmpCurrentSize)

            Me.m_arrStampRewards(lTmpCurrentSize) = New cCounterResult() With {
              .m_bSelected = objFromInfo.m_arrStampRewards(X).m_bSelected,
              .m_dtDateFrom = objFromInfo.m_arrStampRewards(X).m_dtDateFrom,
              .m_dtDateTo = objFromInfo.m_arrStampRewards(X).m_dtDateTo,
              .m_eNumApplyTypes = objFromInfo.m_arrStampRewards(X).m_eNumApplyTypes,
              .m_eNumDateTypes = objFromInfo.m_arrStampRewards(X).m_eNumDateTypes,
              .m_lAdjustMentNo = objFromInfo.m_arrStampRewards(X).m_lAdjustMentNo,
              .m_lQtyAllowed = objFromInfo.m_arrStampRewards(X).m_lQtyAllowed,
              .m_lQtyUsed = objFromInfo.m_arrStampRewards(X).m_lQtyUsed,
              .m_lLongData = objFromInfo.m_arrStampRewards(X).m_lLongData,
              .m_lStampOffset = objFromInfo.m_arrStampRewards(X).m_lStampOffset,
              .m_bOnlyAllowedIfEmailValidated = objFromInfo.m_arrStampRewards(X).m_bOnlyAllowedIfEmailValidated,
              .m_bMulti = objFromInfo.m_arrStampRewards(X).m_bMulti,
              .m_dValueAllowed = objFromInfo.m_arrStampRewards(X).m_dValueAllowed,
              .m_dValueUsed = objFromInfo.m_arrStampRewards(X).m_dValueUsed,
              .m_lCost = objFromInfo.m_arrStampRewards(X).m_lCost,
              .m_bAutoApply = objFromInfo.m_arrStampRewards(X).m_bAutoApply,
              .Description = objFromInfo.m_arrStampRewards(X).Description,
              .ID = objFromInfo.m_arrStampRewards(X).ID,
              .RewardType = objFromInfo.m_arrStampRewards(X).RewardType,
              .RedemptionType = objFromInfo.m_arrStampRewards(X).RedemptionType
            }
          Next
        End If

        lTmpCurrentSize = 0
        Me.m_arrPointsRewardRecs = Nothing


        If objFromInfo.m_arrPointsRewardRecs IsNot Nothing Then
          For X = 0 To objFromInfo.m_arrPointsRewardRecs.Length - 1
            If (Me.m_arrPointsRewardRecs Is Nothing) Then
              lTmpCurrentSize = 0
            Else
              lTmpCurrentSize = Me.m_arrPointsRewardRecs.Length
            End If
            ReDim Preserve Me.m_arrPointsRewardRecs(lTmpCurrentSize)

            Me.m_arrPointsRewardRecs(lTmpCurrentSize) = New cPointsRewardRec() With {
              .m_bUseDates = objFromInfo.m_arrPointsRewardRecs(X).m_bUseDates,
              .m_dtFromDate = objFromInfo.m_arrPointsRewardRecs(X).m_dtFromDate,
              .m_dtToDate = objFromInfo.m_arrPointsRewardRecs(X).m_dtToDate,
              .m_iPoints = objFromInfo.m_arrPointsRewardRecs(X).m_iPoints,
              .m_lAdjustmentNo = objFromInfo.m_arrPointsRewardRecs(X).m_lAdjustmentNo,
              .m_lRewardNo = objFromInfo.m_arrPointsRewardRecs(X).m_lRewardNo,
              .m_szDetails = objFromInfo.m_arrPointsRewardRecs(X).m_szDetails,
              .m_szTitle = objFromInfo.m_arrPointsRewardRecs(X).m_szTitle
            }

          Next
        End If


        lTmpCurrentSize = 0
        Me.m_arrLoyaltyRewards = Nothing
        If objFromInfo.m_arrLoyaltyRewards IsNot Nothing Then
          For X = 0 To objFromInfo.m_arrLoyaltyRewards.Length - 1

            If (Me.m_arrLoyaltyRewards Is Nothing) Then
              lTmpCurrentSize = 0
            Else
              lTmpCurrentSize = Me.m_arrLoyaltyRewards.Length
            End If
            ReDim Preserve Me.m_arrLoyaltyRewards(lTmpCurrentSize)


            Me.m_arrLoyaltyRewards(lTmpCurrentSize) = New cCounterResult()

            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_bSelected = objFromInfo.m_arrLoyaltyRewards(X).m_bSelected
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_dtDateFrom = objFromInfo.m_arrLoyaltyRewards(X).m_dtDateFrom
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_dtDateTo = objFromInfo.m_arrLoyaltyRewards(X).m_dtDateTo
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_eNumApplyTypes = objFromInfo.m_arrLoyaltyRewards(X).m_eNumApplyTypes
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_eNumDateTypes = objFromInfo.m_arrLoyaltyRewards(X).m_eNumDateTypes
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_lAdjustMentNo = objFromInfo.m_arrLoyaltyRewards(X).m_lAdjustMentNo
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_lQtyAllowed = objFromInfo.m_arrLoyaltyRewards(X).m_lQtyAllowed
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_lQtyUsed = objFromInfo.m_arrLoyaltyRewards(X).m_lQtyUsed
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_lLongData = objFromInfo.m_arrLoyaltyRewards(X).m_lLongData
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_lStampOffset = objFromInfo.m_arrLoyaltyRewards(X).m_lStampOffset
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_bOnlyAllowedIfEmailValidated = objFromInfo.m_arrLoyaltyRewards(X).m_bOnlyAllowedIfEmailValidated
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_bMulti = objFromInfo.m_arrLoyaltyRewards(X).m_bMulti
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_dValueAllowed = objFromInfo.m_arrLoyaltyRewards(X).m_dValueAllowed
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_dValueUsed = objFromInfo.m_arrLoyaltyRewards(X).m_dValueUsed
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_lCost = objFromInfo.m_arrLoyaltyRewards(X).m_lCost
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).m_bAutoApply = objFromInfo.m_arrLoyaltyRewards(X).m_bAutoApply
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).Description = objFromInfo.m_arrLoyaltyRewards(X).Description
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).ID = objFromInfo.m_arrLoyaltyRewards(X).ID
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).RewardType = objFromInfo.m_arrLoyaltyRewards(X).RewardType
            Me.m_arrLoyaltyRewards(lTmpCurrentSize).RedemptionType = objFromInfo.m_arrLoyaltyRewards(X).RedemptionType
          Next
        End If

        Me.m_dMaxCreditLimit = objFromInfo.m_dMaxCreditLimit
      End If
    End Sub
    Public Property CardNo() As String
      Get
        If m_szCardNo Is Nothing Then
          Return String.Empty
        Else
          Return m_szCardNo
        End If
      End Get

      Set(ByVal value As String)
        m_szCardNo = value
      End Set
    End Property

    Public Property SignUpDate() As DateTime
      Get
        Return m_dtSignUpDate
      End Get

      Set(ByVal value As DateTime)
        m_dtSignUpDate = value
      End Set
    End Property
    ''' <summary>
    ''' Reads the first of the sixteen flags unpacked from m_lFlags1; every other output goes into a
    ''' throwaway variable.
    ''' </summary>
    Public ReadOnly Property AddCardIfNotFound() As Boolean
      Get
        Dim bAddCardIfNotFound As Boolean = False
        Dim bDummyResult As Boolean = False
        cRecordset.ConvertDecimalToFlag(m_lFlags1, bAddCardIfNotFound, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult)

        Return bAddCardIfNotFound
      End Get
    End Property
    ''' <summary>
    ''' Reads the second of the sixteen flags unpacked from m_lFlags1.
    ''' </summary>
    Public ReadOnly Property SchemeDisabled() As Boolean
      Get
        Dim bSchemeDisabled As Boolean = False
        Dim bDummyResult As Boolean = False
        cRecordset.ConvertDecimalToFlag(m_lFlags1, bDummyResult, bSchemeDisabled, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult)

        Return bSchemeDisabled
      End Get
    End Property
    ''' <summary>
    ''' Reads the third of the sixteen flags unpacked from m_lFlags1.
    ''' </summary>
    Public ReadOnly Property OnlyRedeemIfSignedUp() As Boolean
      Get
        Dim bOnlyRedeemIfSignedUp As Boolean = False
        Dim bDummyResult As Boolean = False
        cRecordset.ConvertDecimalToFlag(m_lFlags1, bDummyResult, bDummyResult, bOnlyRedeemIfSignedUp, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult)

        Return bOnlyRedeemIfSignedUp
      End Get
    End Property
    ''' <summary>
    ''' Reads the fourth of the sixteen flags unpacked from m_lFlags1.
    ''' </summary>
    Public ReadOnly Property ShowSchemeNotUsedMessage() As Boolean
      Get
        Dim bShowSchemeNotUsedMessage As Boolean = False
        Dim bDummyResult As Boolean = False
        cRecordset.ConvertDecimalToFlag(m_lFlags1, bDummyResult, bDummyResult, bDummyResult, bShowSchemeNotUsedMessage, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult)

        Return bShowSchemeNotUsedMessage
      End Get
    End Property
    ''' <summary>
    ''' Reads the fifth of the sixteen flags unpacked from m_lFlags1.
    ''' </summary>
    Public ReadOnly Property OnlySchemeAdjustmentsAllowed() As Boolean
      Get
        Dim bOnlySchemeAdjustmentsAllowed As Boolean = False
        Dim bDummyResult As Boolean = False
        cRecordset.ConvertDecimalToFlag(m_lFlags1, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bOnlySchemeAdjustmentsAllowed, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult)

        Return bOnlySchemeAdjustmentsAllowed
      End Get
    End Property


    ''' <summary>
    ''' Reads the sixth of the sixteen flags unpacked from m_lFlags1.
    ''' </summary>
    Public ReadOnly Property NoActivationDetails() As Boolean
      Get
        Dim bNoActivationDetails As Boolean = False
        Dim bDummyResult As Boolean = False
        cRecordset.ConvertDecimalToFlag(m_lFlags1, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bNoActivationDetails, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult, bDummyResult)

        Return bNoActivationDetails
      End Get
    End Property
    Public Property Title() As String
      Get
        If m_szTitle Is Nothing Then
          Return String.Empty
        Else
          Return m_szTitle
        End If
      End Get
      Set(ByVal value As String)
        m_szTitle = value
      End Set
    End Property
    Public Property FirstName() As String
      Get
        If m_szFirstName Is Nothing Then
          Return String.Empty
        Else
          Return m_szFirstName
        End If
      End Get
      Set(ByVal value As String)
        m_szFirstName = value
      End Set
    End Property
    Public Property LastName() As String
      Get
        If m_szLastName Is Nothing Then
          Return String.Empty
        Else
          Return m_szLastName
        End If
      End Get
      Set(ByVal value As String)
        m_szLastName = value
      End Set
    End Property
    Public Property DietReqData() As String
      Get
        If m_szDietReqData Is Nothing Then
          Return String.Empty
        Else
          Return m_szDietReqData
        End If
      End Get
      Set(ByVal value As String)
        m_szDietReqData = value
      End Set
    End Property
    ''' <summary>
    ''' Adds cash used in this basket to the spend already recorded today, so 12.00 earlier plus
    ''' 5.00 now gives 17.00. The Double sum is converted to Decimal on return.
    ''' </summary>
    Public ReadOnly Property TodaysTotalSpend() As Decimal
      Get
        Return m_dUsedCash + m_dTodaysTotalSpend
      End Get
    End Property
    ''' <summary>
    ''' Returns 0 when no daily maximum is set. Otherwise it is the maximum minus today's earlier
    ''' spend minus this basket's used cash, so 20.00 - 12.00 - 5.00 gives 3.00. The result goes
    ''' negative once spending passes the maximum.
    ''' </summary>
    Public ReadOnly Property BalanceRemainingToday() As Decimal
      Get
        Dim dTmpTodaysRemainingBalance As Decimal
        dTmpTodaysRemainingBalance = 0
        If m_dMaxDailySpend > 0 Then
          dTmpTodaysRemainingBalance = m_dMaxDailySpend - m_dTodaysTotalSpend
          dTmpTodaysRemainingBalance -= m_dUsedCash
        End If
        Return dTmpTodaysRemainingBalance
      End Get
    End Property
    ''' <summary>
    ''' Money value before this basket, rounded to two places. For the two cash types it is opening
    ''' cash, plus the daily credit when a daily limit is set (that credit is 0 outside the InTime
    ''' window). For points schemes it is opening points times point value, so 250 points at 0.02
    ''' gives 5.00.
    ''' </summary>
    Public ReadOnly Property OpeningCashBalance() As Double
      Get
        Select Case Me.m_eLoyaltySchemeType
          Case eNumSchemeType.eCashLess
            If m_dCashDailyLimit > 0 Then
              Return Math.Round(Me.DailyCreditValue + m_dOpeningCash, 2)
            Else
              Return Math.Round(m_dOpeningCash, 2)
            End If
          Case eNumSchemeType.eCashLessAdjusmentsAtZeroBalance
            If m_dCashDailyLimit > 0 Then
              Return Math.Round(Me.DailyCreditValue + m_dOpeningCash, 2)
            Else
              Return Math.Round(m_dOpeningCash, 2)
            End If
          Case Else
            Return Math.Round(m_lOpeningPoints * m_dPointValue, 2)
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Rounds a positive fractional value up to the next whole number by cutting the text at the
    ''' decimal point and adding 1. For example, 2.5 formats as "2.5", the text up to the point is
    ''' "2.", which parses as 2, and the result is 3. Whole values have no point in their text and
    ''' come back unchanged. The invariant culture keeps the separator a full stop. Any exception
    ''' leaves the input value as the result.
    ''' </summary>
    Private Function roundUp(ByVal dblValue As Double) As Double
      ' Converts any decimal places into whole numbers

      ' String the decimal places and convert back into a double to one whole number

      Dim dblRtnValue As Double = dblValue
      Try
        Dim szTmpVal As String
        Dim lPos As Long

        szTmpVal = dblValue.ToString("#0.#######################################", System.Globalization.CultureInfo.InvariantCulture)
        lPos = InStr(1, szTmpVal, ".", vbTextCompare)
        If lPos > 0 Then
          dblRtnValue = Double.Parse(Mid$(szTmpVal, 1, lPos), System.Globalization.CultureInfo.InvariantCulture) + 1
        Else
          dblRtnValue = dblValue
        End If
      Catch ex As Exception

      End Try

      ' Add 1 to the whole number and return to the caller
      Return dblRtnValue
    End Function
    ''' <summary>
    ''' Decides whether the card can cover dCashVal, and an offline card always passes. Cash schemes
    ''' compare against CashAvailable first. Failing that, with a non-zero tolerance, they try the
    ''' daily debit value plus any positive available cash, so 3.00 available and a 5.00 debit value
    ''' cover 7.50. Points schemes convert the amount to whole points, rounded up, and compare with
    ''' PointsAvailable.
    ''' </summary>
    Public Function HasEnoughBalance(ByVal dCashVal As Double) As Boolean
      Dim dTmpValue As Double

      Dim bResult As Boolean = False
      If Me.m_bOffLine = False Then
        Select Case Me.m_eLoyaltySchemeType
          Case eNumSchemeType.eCashLess
            If Me.CashAvailable >= dCashVal Then
              bResult = True
            Else
              If Me.m_dCashDailyTolerance <> 0.0 Then
                dTmpValue = Me.m_dDailyDebitValue
                ' Negative available cash is not allowed to reduce the debit allowance.
                If Me.CashAvailable > 0 Then
                  dTmpValue += Me.CashAvailable
                End If
                dTmpValue = Math.Round(dTmpValue, 2)
                If dTmpValue >= dCashVal Then
                  bResult = True
                End If
              End If

            End If

          Case eNumSchemeType.eCashLessAdjusmentsAtZeroBalance
            If Me.CashAvailable >= dCashVal Then
              bResult = True
            Else
              If Me.m_dCashDailyTolerance <> 0.0 Then
                dTmpValue = Me.m_dDailyDebitValue
                If Me.CashAvailable > 0 Then
                  dTmpValue += Me.CashAvailable
                End If
                dTmpValue = Math.Round(dTmpValue, 2)
                If dTmpValue >= dCashVal Then
                  bResult = True
                End If
              End If

            End If
          Case Else
            Dim lPoints As Long
            lPoints = 0
            ' With no point value the points needed stay at 0, so any card with PointsAvailable of
            ' 0 or more passes. With a point value, 1.25 at 0.50 a point is 2.5, which rounds up
            ' to 3 points.
            If Me.m_dPointValue > 0 Then
              Dim dValue As Double
              dValue = dCashVal / Me.m_dPointValue
              lPoints = roundUp(dValue)
            End If

            If Me.PointsAvailable >= lPoints Then
              bResult = True
            End If
        End Select
      Else
        bResult = True
      End If
      Return bResult
    End Function
    ''' <summary>
    ''' True when CustomerAddedTime falls strictly between the from and to times on that same day,
    ''' or, when the to-time is earlier than the from-time, after the from-time or before the to-time.
    ''' Always True when no window is set. Reading this property can write CustomerAddedTime.
    ''' </summary>
    Public ReadOnly Property InTime() As Boolean
      Get
        ' Stores the current time when the stored time is unset (year below 1900), so later reads
        ' test against that stored moment rather than a new one.
        If Me.CustomerAddedTime.Year < 1900 Then
          Me.CustomerAddedTime = DateTime.Now()
        End If
        Dim dtStart As DateTime
        Dim dtEnd As DateTime
        ' HHMM integers are padded to four digits, so 930 becomes "0930", giving hour 9 and minute
        ' 30.
        Dim sttime As String = Me.PeriodAllowanceFromTime.ToString.PadLeft(4, "0"c)
        Dim EndTime As String = Me.PeriodAllowanceToTime.ToString.PadLeft(4, "0"c)
        Dim szHH As String
        Dim szMM As String
        Dim hh As Integer
        Dim MM As Integer

        If Me.PeriodAllowanceFromTime < 1 AndAlso Me.PeriodAllowanceToTime < 1 Then
          Return True
        End If
        szHH = Mid$(sttime, 1, 2)
        szMM = Mid$(sttime, 3, 2)

        Try
          hh = CInt(szHH)
        Catch ex As Exception
          hh = 0
        End Try

        Try
          MM = CInt(szMM)
        Catch ex As Exception
          MM = 0
        End Try
        ' Start and end are built on the date of CustomerAddedTime, so the window repeats each day
        ' and only the time of day matters.
        dtStart = cUtilities.MakeDate(Me.CustomerAddedTime.Day, Me.CustomerAddedTime.Month, Me.CustomerAddedTime.Year, hh, MM, 0)

        szHH = Mid$(EndTime, 1, 2)
        szMM = Mid$(EndTime, 3, 2)
        Try
          hh = CInt(szHH)
        Catch ex As Exception
          hh = 0
        End Try

        Try
          MM = CInt(szMM)
        Catch ex As Exception
          MM = 0
        End Try
        dtEnd = cUtilities.MakeDate(Me.CustomerAddedTime.Day, Me.CustomerAddedTime.Month, Me.CustomerAddedTime.Year, hh, MM, 0)

        ' A to-time earlier than the from-time means the window runs past midnight.
        If dtEnd < dtStart Then
          Return Me.CustomerAddedTime > dtStart OrElse Me.CustomerAddedTime < dtEnd
        End If
        ' Both ends are exclusive: with a window from 0900 to 1700, a time of exactly 09:00 counts
        ' as outside.
        If Me.CustomerAddedTime > dtStart AndAlso Me.CustomerAddedTime < dtEnd Then
          Return True
        Else
          Return False
        End If

      End Get
    End Property
    ''' <summary>
    ''' Money the card can spend now, rounded to two places. For cash schemes it is opening cash
    ''' plus awarded cash minus used cash, plus DailyCreditValue when a daily limit is set, so 10.00
    ''' + 2.00 - 4.00 + 5.00 credit gives 13.00. For points schemes it is opening, awarded and bonus
    ''' points less used points, times point value. Reward-used points are not deducted here,
    ''' although PointsAvailable deducts them.
    ''' </summary>
    Public ReadOnly Property CashAvailable() As Double
      Get
        Select Case m_eLoyaltySchemeType
          Case eNumSchemeType.eCashLess
            If m_dCashDailyLimit > 0 Then
              Return Math.Round(Me.DailyCreditValue + m_dOpeningCash + m_dAwardedCash - m_dUsedCash, 2)
            Else
              Return Math.Round(m_dOpeningCash + m_dAwardedCash - m_dUsedCash, 2)
            End If
          Case eNumSchemeType.eCashLessAdjusmentsAtZeroBalance
            If m_dCashDailyLimit > 0 Then
              Return Math.Round(Me.DailyCreditValue + m_dOpeningCash + m_dAwardedCash - m_dUsedCash, 2)
            Else
              Return Math.Round(m_dOpeningCash + m_dAwardedCash - m_dUsedCash, 2)
            End If
          Case Else
            Dim dInitialVal As Double
            Dim dAwardedVal As Double
            Dim UsedValue As Double
            dInitialVal = m_lOpeningPoints * m_dPointValue
            dAwardedVal = (m_lAwardedPoints + m_lBonusPoints) * Me.m_dPointValue
            UsedValue = m_lUsedPoints * m_dPointValue
            Return Math.Round(dInitialVal + dAwardedVal - UsedValue, 2)
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Value awarded by this basket: awarded cash for cash schemes, or awarded points times point
    ''' value for points schemes. Bonus points are not included.
    ''' </summary>
    Public ReadOnly Property CashGained() As Double
      Get
        Select Case m_eLoyaltySchemeType
          Case eNumSchemeType.eCashLess
            Return Math.Round(m_dAwardedCash, 2)
          Case eNumSchemeType.eCashLessAdjusmentsAtZeroBalance
            Return Math.Round(m_dAwardedCash, 2)
          Case Else
            Return Math.Round(m_lAwardedPoints * m_dPointValue, 2)
        End Select
      End Get
    End Property
    ''' <summary>
    ''' Integer arithmetic returned as Double: 100 opening + 20 awarded + 5 bonus - 30 used - 10
    ''' reward-used gives 85. HasEnoughBalance compares it with the points a payment needs.
    ''' </summary>
    Public ReadOnly Property PointsAvailable() As Double
      Get
        Return m_lOpeningPoints + m_lAwardedPoints + m_lBonusPoints - m_lUsedPoints - m_lRewardUsedPoints
      End Get
    End Property

    ''' <summary>
    ''' Plain data for one points reward; CopyInLoyaltyInfo copies every field into a new instance.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> _
    Public Class cPointsRewardRec
      Public m_lRewardNo As Int64
      Public m_dtFromDate As DateTime
      Public m_dtToDate As DateTime
      Public m_bUseDates As Boolean
      Public m_iPoints As Integer
      Public m_szTitle As String
      Public m_szDetails As String
      Public m_lAdjustmentNo As Int64
    End Class

    ''' <summary>
    ''' One rule saying which items earn stamps; cStampRec stores it in m_arrQualifyItems under the
    ''' key "type:offset".
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> _
    Public Class cStampQualifyItems
      Public m_eItemType As Integer 'sales Group/primary group/major group/size/ square size
      Public m_lItemOffset As Int64
    End Class

    ''' <summary>
    ''' One stamp scheme: how many stamps complete it, when it is active, its caps per visit and per
    ''' period, and the items that qualify.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> _
    Public Class cStampRec
      Public m_lOffset As Int64
      Public m_lPeriodStampCount As Int64

      Public m_eMaxRewardMethod As Integer 'none/day /week /month/

      Public m_iMaxRewardStartOffset As Integer


      Public m_lOpeningStampCount As Int64
      Public m_szDescription As String

      Public m_iTotalStamps As Integer
      Public m_szStampDescription As String

      Public m_dMinSpend As Double
      Public m_iFlags1 As Integer

      ''' <summary>
      ''' Active window for earning stamps. A date with year 1900 or earlier means no limit on that
      ''' side.
      ''' </summary>
      Public m_dtRewardActiveFrom As DateTime
      Public m_dtRewardActiveTo As DateTime

      Public m_iRewardVaildDays As Integer

      Public m_eQualifyMethod As Integer

      ''' <summary>
      ''' In CalcStamps, m_iMaxStampsPerQty caps the stamps already earned (iStampsToday) plus this
      ''' visit's stamps, and m_iMaxStampsPerVisit caps this visit alone. A value of 0 turns either
      ''' cap off.
      ''' </summary>
      Public m_iMaxStampsPerQty As Integer
      Public m_iMaxStampsPerVisit As Integer

      ''' <summary>
      ''' Keyed by "type:offset" strings so that ItemQualifies can test membership directly. The
      ''' constructor creates it, so it is not Nothing after construction.
      ''' </summary>
      Public m_arrQualifyItems As cCollection


      Public Sub New()
        m_arrQualifyItems = New cCollection

      End Sub

      ''' <summary>
      ''' Maps m_eMaxRewardMethod values 1 to 4 to Day, Week, Month and Year, which appear in the
      ''' per-period cap message of CalcStamps. 0 and any other value give an empty string.
      ''' </summary>
      Public ReadOnly Property PeriodDesc() As String
        Get
          Select Case Me.m_eMaxRewardMethod
            Case 1
              Return "Day"
            Case 2
              Return "Week"
            Case 3
              Return "Month"
            Case 4
              Return "Year"
            Case Else
              Return String.Empty
          End Select
        End Get
      End Property

      Public ReadOnly Property Description() As String
        Get
          If m_szDescription Is Nothing Then
            Return String.Empty
          Else
            Return m_szDescription
          End If
        End Get

      End Property

      Public ReadOnly Property StampDescription() As String
        Get
          If m_szStampDescription Is Nothing Then
            Return String.Empty
          Else
            Return m_szStampDescription
          End If
        End Get

      End Property
      ''' <summary>
      ''' Returns the first non-empty of StampDescription and Description. When both are empty it
      ''' falls back to "Stamp " plus the offset, for example "Stamp 3".
      ''' </summary>
      Public ReadOnly Property StampDesc() As String
        Get
          If Me.StampDescription.Length > 0 Then
            Return Me.StampDescription
          ElseIf Me.Description.Length > 0 Then
            Return Me.Description
          Else
            Return "Stamp " & Me.m_lOffset
          End If
        End Get

      End Property

      ''' <summary>
      ''' Returns the stamps one line earns: its Quantity if it is a PLU line matching a qualify
      ''' rule, and 0 otherwise. Rules are checked in the order item offset (type 1), sales group
      ''' (2), major group (3) and primary group (4). The first match stops the search, so an item
      ''' matching several rules still counts once.
      ''' </summary>
      Public Function ItemQualifies(ByVal objItem As cTransItem) As Integer
        Dim iCount As Integer = 0
        If objItem IsNot Nothing AndAlso objItem.LineType = cTransItem.eLineTypes.ePLU Then
          Dim szKey As String
          ' Key built the same way as in AddQualifyItem, so type 1 with offset 42 gives "1:42".
          szKey = 1 & ":" & objItem.Offset
          If Me.m_arrQualifyItems.Contains(szKey) = True Then
            iCount += objItem.Quantity
          Else
            szKey = 2 & ":" & objItem.SalesGroup
            If Me.m_arrQualifyItems.Contains(szKey) = True Then
              iCount += objItem.Quantity
            Else
              szKey = 3 & ":" & objItem.MajorGroup
              If Me.m_arrQualifyItems.Contains(szKey) = True Then
                iCount += objItem.Quantity
              Else
                szKey = 4 & ":" & objItem.PrimaryGroup
                If Me.m_arrQualifyItems.Contains(szKey) = True Then
                  iCount += objItem.Quantity
                End If
              End If
            End If
          End If
        End If
        Return iCount
      End Function
      ''' <summary>
      ''' Creates a rule and stores it under "type:offset". ItemQualifies only looks up types 1 to
      ''' 4, so a rule of any other type is stored but never matches.
      ''' </summary>
      Public Function AddQualifyItem(ByVal iItemType As Integer, ByVal lItemOffset As Int64) As cStampQualifyItems
        Dim objQualifyItem As New cStampQualifyItems
        objQualifyItem.m_eItemType = iItemType
        objQualifyItem.m_lItemOffset = lItemOffset
        Dim szKey As String
        szKey = objQualifyItem.m_eItemType & ":" & objQualifyItem.m_lItemOffset
        Me.m_arrQualifyItems.AddItem(szKey, objQualifyItem)
        Return objQualifyItem

      End Function

      ''' <summary>
      ''' Puts the stamps this transaction earns for the scheme in iStampsGained and reports the
      ''' first failure in bError and szError. Checks run in order: transaction present, stamps
      ''' configured, active-from and active-to dates, qualify rules present, then the per-visit
      ''' cap, minimum spend and per-period cap. All three ByRef outputs are reset at entry, and
      ''' each later check only runs while no error is set.
      ''' </summary>
      Public Sub CalcStamps(ByVal dtBusDate As DateTime, ByVal objTrans As cTransaction, ByVal iStampsToday As Integer, ByVal iOpeningStampCount As Integer, ByRef bError As Boolean, ByRef szError As String, ByRef iStampsGained As Integer)
        Dim dSubTotal As Double

        dSubTotal = 0
        bError = False
        szError = String.Empty
        iStampsGained = 0

        If objTrans IsNot Nothing Then
          If Me.m_iTotalStamps > 0 Then
            ' The date limits apply only when their year is after 1900, so an unset DateTime
            ' leaves that side open.
            If bError = False AndAlso m_dtRewardActiveFrom.Year > 1900 AndAlso dtBusDate < m_dtRewardActiveFrom Then
              bError = True
              szError = "Reward Active From: " & cUtilities.FormatDateString(m_dtRewardActiveFrom, True, "/")
            End If
            If bError = False AndAlso m_dtRewardActiveTo.Year > 1900 AndAlso dtBusDate > m_dtRewardActiveTo Then
              bError = True
              szError = "Reward Active To: " & cUtilities.FormatDateString(m_dtRewardActiveTo, True, "/")
            End If

            If bError = False Then
              If m_arrQualifyItems.Count() > 0 Then
                Dim iStampsEarned As Integer
                Dim objItem As cTransItem
                ' Walks the consolidated items rather than the raw lines. The spend tested against
                ' m_dMinSpend counts only lines marked AddToSubTotal, while stamps come from every
                ' qualifying PLU line.
                For Each objItem In objTrans.ConsolidatedItems().Items
                  If objItem.AddToSubTotal Then
                    dSubTotal += objItem.TotalValue
                  End If

                  iStampsEarned = Me.ItemQualifies(objItem)
                  iStampsGained += iStampsEarned
                Next
                ' Per-visit cap: with a cap of 4, seven qualifying items give 4 stamps.
                If Me.m_iMaxStampsPerVisit > 0 AndAlso iStampsGained > Me.m_iMaxStampsPerVisit Then
                  iStampsGained = Me.m_iMaxStampsPerVisit
                End If


                ' Spend below the minimum sets the error but leaves iStampsGained at its counted
                ' value, so callers must check bError before using the count.
                If Me.m_dMinSpend > 0 AndAlso dSubTotal < Me.m_dMinSpend Then
                  bError = True
                  szError = "SubTotal Need To Be > " & Me.m_dMinSpend
                End If

                If bError = False Then
                  ' Per-period cap against stamps already earned. With a cap of 5, 3 stamps today
                  ' and 4 gained, the total of 7 exceeds 5, so 2 are granted. With 5 already today
                  ' the remainder is 0, nothing is granted, and the message reads for example
                  ' "Only Allowed 5 Per Day".
                  If Me.m_iMaxStampsPerQty > 0 AndAlso (iStampsToday + iStampsGained) > Me.m_iMaxStampsPerQty Then
                    Dim iRemaining As Integer
                    iRemaining = Me.m_iMaxStampsPerQty - iStampsToday
                    If iRemaining > 0 Then
                      iStampsGained = iRemaining
                    Else
                      iStampsGained = 0
                      bError = True
                      szError = "Only Allowed " & Me.m_iMaxStampsPerQty & " Per " & Me.PeriodDesc
                    End If
                  End If
                End If

              Else
                bError = True
                szError = "No Qualifying Records"
              End If
            End If

          Else
            bError = True
            szError = "No Stamps Configured"
          End If
        Else
          bError = True
          szError = cUsrTxt.NoTransaction
        End If

      End Sub


    End Class

    ''' <summary>
    ''' One adjustment or reward entry with its allowance, usage and validity. Its string properties
    ''' return empty for Nothing, and CopyInLoyaltyInfo copies every member into new instances.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> _
    Public Class cCounterResult
      Public m_lAdjustMentNo As Int64
      Public m_lQtyAllowed As Integer
      Public m_dValueAllowed As Double
      Public m_lCost As Integer
      Public m_lQtyUsed As Integer
      Public m_dValueUsed As Double
      Public m_dtDateFrom As DateTime
      Public m_dtDateTo As DateTime
      Public m_eNumDateTypes As eDateTypes
      Public m_eNumApplyTypes As eApplyTypes
      Public m_bSelected As Boolean
      Public m_lLongData As Int64
      Public m_lStampOffset As Int64


      Public m_bOnlyAllowedIfEmailValidated As Boolean
      Public m_bMulti As Boolean
      Public m_bAutoApply As Boolean
      Private m_szDescription As String
      Private m_szID As String
      Private m_szRedemptionType As String
      Private m_szRewardType As String

      Public Property Description() As String
        Get
          If m_szDescription Is Nothing Then
            Return String.Empty
          Else
            Return m_szDescription
          End If
        End Get

        Set(ByVal value As String)
          m_szDescription = value
        End Set

      End Property
      Public Property RedemptionType() As String
        Get
          If m_szRedemptionType Is Nothing Then
            Return String.Empty
          Else
            Return m_szRedemptionType
          End If
        End Get

        Set(ByVal value As String)
          m_szRedemptionType = value
        End Set

      End Property
      Public Property ID() As String
        Get
          If m_szID Is Nothing Then
            Return String.Empty
          Else
            Return m_szID
          End If
        End Get

        Set(ByVal value As String)
          m_szID = value
        End Set

      End Property
      Public Property RewardType() As String
        Get
          If m_szRewardType Is Nothing Then
            Return String.Empty
          Else
            Return m_szRewardType
          End If
        End Get

        Set(ByVal value As String)
          m_szRewardType = value
        End Set

      End Property

    End Class
  End Class

  ''' <summary>
  ''' Line items of the transaction. SubTotal, TotalPayments, TransactionTotal and ServiceCharge
  ''' iterate it on every read, so their values reflect the current lines.
  ''' </summary>
  Private m_collItems As New cCollection  'of transItems 
  Private m_szTrackName As String = String.Empty

  Private m_bCashedOff As Boolean
  Private m_bPriorityOrder As Boolean
  Private m_szBasketref As String
  Private m_szPayAtTableRef As String
  ''' <summary>
  ''' Payment terminal references. AddPOSEFTReference and GetPOSRefs recreate the list if it is
  ''' Nothing.
  ''' </summary>
  Private m_arrPOSRefs As New ArrayList
  Private m_dPayAtTableValue As Double
  Private m_dPayAtTableLastOutStandingAmount As Double
  Private m_dtPayAtTableSendDate As DateTime
  Private m_dPayAtTableLastSentValue As Double
  ''' <summary>
  ''' Set only by the constructor that takes a position; the parameterless constructor leaves it at
  ''' 0.
  ''' </summary>
  Private m_iTransPos As Integer
  Private m_lMediaSeqNo As Int64
  Private m_szCustomerFeedBackID As String
  Private m_bNeedsSubAdjustmentRecalc As Boolean
  Private m_dtLastBillPrintTime As DateTime
  'all items that make up the loyalty cards used in this transaction
  'this array contains one card for each and every card used in the transaction.
  'there can be more that one card used in a basket
  Private m_arrLoyaltyDetails() As cLoyaltyInfo
  Private m_szFiscalQrCodeDataString As String = ""
  Private m_szFiscalPrintMessage As String = ""
  Private m_szKitchenBrainEventID As String = ""
  Private m_szKitchenBrainDeviceID As String = ""
  ''' <summary>
  ''' Drops every card; the next GetLoyaltyInfo call with creation starts a new array.
  ''' </summary>
  Public Sub ClearAllLoyalty()
    m_arrLoyaltyDetails = Nothing
  End Sub
  ''' <summary>
  ''' Removes every card whose number equals szCardNo, ignoring case, and keeps the others in their
  ''' order. The array is rebuilt only when something matched, and removing the last remaining card
  ''' leaves it Nothing rather than empty.
  ''' </summary>
  Public Sub ClearLoyalty(ByVal szCardNo As String)
    Dim objLoyaltyinfo As cLoyaltyInfo
    Dim X As Integer
    Dim lIndex As Integer
    Dim arrTmpLoyaltyDetails As ArrayList
    If m_arrLoyaltyDetails Is Nothing Then
    Else
      lIndex = -1
      arrTmpLoyaltyDetails = New ArrayList()
      For X = 0 To m_arrLoyaltyDetails.Length - 1
        objLoyaltyinfo = m_arrLoyaltyDetails(X)
        If objLoyaltyinfo.CardNo.ToLower = szCardNo.ToLower() Then
          lIndex = X
        Else
          arrTmpLoyaltyDetails.Add(objLoyaltyinfo)
        End If
      Next
      If lIndex <> -1 Then
        m_arrLoyaltyDetails = Nothing
        Dim iPos As Integer = 0
        For Each objLoyaltyinfo In arrTmpLoyaltyDetails

          ReDim Preserve m_arrLoyaltyDetails(iPos)
          m_arrLoyaltyDetails(iPos) = objLoyaltyinfo
          iPos += 1
        Next
      End If
    End If
  End Sub
  ''' <summary>
  ''' Returns the array itself, not a copy, so changes to its elements affect this transaction. It
  ''' is Nothing when no card has been added.
  ''' </summary>
  Public Function GetLoyaltyInfoArray() As cLoyaltyInfo()
    Return m_arrLoyaltyDetails
  End Function
  ''' <summary>
  ''' Finds the card by number, ignoring case, and returns the first match. When none matches and
  ''' bCreateIfNotExist is True, it appends a new cLoyaltyInfo carrying that card number and returns
  ''' it; otherwise it returns Nothing.
  ''' </summary>
  Public Function GetLoyaltyInfo(ByVal szCardNo As String, ByVal bCreateIfNotExist As Boolean) As cLoyaltyInfo
    Dim objLoyaltyinfo As cLoyaltyInfo
    Dim lIndex As Integer
    If m_arrLoyaltyDetails IsNot Nothing Then
      'find the matching card
      For Each objLoyaltyinfo In m_arrLoyaltyDetails
        If objLoyaltyinfo.CardNo.ToLower = szCardNo.ToLower Then
          Return objLoyaltyinfo
        End If
      Next
    End If
    If bCreateIfNotExist Then
      'need to create a new loyaltyInfo class
      If m_arrLoyaltyDetails Is Nothing Then
        lIndex = 0
      Else
        lIndex = m_arrLoyaltyDetails.Length
      End If

      ReDim Preserve m_arrLoyaltyDetails(lIndex)

      m_arrLoyaltyDetails(lIndex) = New cLoyaltyInfo
      m_arrLoyaltyDetails(lIndex).CardNo = szCardNo
      Return m_arrLoyaltyDetails(lIndex)
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Cards are only ever appended, and ClearLoyalty keeps their order, so the last element is the
  ''' card added most recently.
  ''' </summary>
  Public Function GetLastLoyaltyCard() As cLoyaltyInfo
    'returns the last card used in the transaction
    If m_arrLoyaltyDetails IsNot Nothing AndAlso m_arrLoyaltyDetails.Length > 0 Then
      Dim X As Integer
      X = m_arrLoyaltyDetails.Length - 1
      Return m_arrLoyaltyDetails(X)
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' When no held card has the same number, ignoring case, objFromInfo itself is appended, so later
  ''' changes to that object show up in this transaction. When a matching card is already held
  ''' nothing happens, and the existing entry keeps its own values.
  ''' </summary>
  Public Sub CopyInLoyaltyInfo(ByVal objFromInfo As cLoyaltyInfo)
    Dim objLoyaltyinfo As cLoyaltyInfo
    Dim X As Integer
    Dim bFound As Boolean

    'Gets a loyaltyinfo object for the given card
    'add it to thecollection of loyaltyinfo if not 
    'already there

    bFound = False
    If m_arrLoyaltyDetails IsNot Nothing Then
      'find the matching card
      For Each objLoyaltyinfo In m_arrLoyaltyDetails
        If objLoyaltyinfo.CardNo.ToLower = objFromInfo.CardNo.ToLower() Then
          bFound = True
          Exit For
        End If
      Next
    End If
    If bFound = False Then
      'need to create a new loyaltyInfo class
      If m_arrLoyaltyDetails Is Nothing Then
        X = 0
      Else
        X = m_arrLoyaltyDetails.Length
      End If

      ReDim Preserve m_arrLoyaltyDetails(X)

      'just assign the objects reference 
      'the pass by val copy all memoey references
      'so we will just get a reference to an 
      'already created object from the class
      m_arrLoyaltyDetails(X) = objFromInfo
    End If
  End Sub
  Public Property FiscalPrintMessage() As String
    Get
      If m_szFiscalPrintMessage Is Nothing Then
        Return ""
      Else
        Return m_szFiscalPrintMessage
      End If
    End Get

    Set(ByVal sValue As String)
      m_szFiscalPrintMessage = sValue
    End Set

  End Property
  Public Property FiscalQrCodeDataString() As String
    Get
      If m_szFiscalQrCodeDataString Is Nothing Then
        Return ""
      Else
        Return m_szFiscalQrCodeDataString
      End If
    End Get

    Set(ByVal sValue As String)
      m_szFiscalQrCodeDataString = sValue
    End Set

  End Property
  Public Property KitchenBrainEventID() As String
    Get
      If m_szKitchenBrainEventID Is Nothing Then
        Return String.Empty
      Else
        Return m_szKitchenBrainEventID
      End If
    End Get

    Set(ByVal szValue As String)
      m_szKitchenBrainEventID = szValue
    End Set

  End Property
  Public Property KitchenBrainDeviceID() As String
    Get
      If m_szKitchenBrainDeviceID Is Nothing Then
        Return String.Empty
      Else
        Return m_szKitchenBrainDeviceID
      End If
    End Get

    Set(ByVal szValue As String)
      m_szKitchenBrainDeviceID = szValue
    End Set

  End Property

  Public Property LastBillPrintTime() As DateTime
    Get
      Return m_dtLastBillPrintTime
    End Get

    Set(ByVal dtValue As DateTime)
      m_dtLastBillPrintTime = dtValue
    End Set

  End Property
  ''' <summary>
  ''' The setter assigns only when the value changes and has no other effect.
  ''' </summary>
  Public Property NeedSubAdjustmentRecalc() As Boolean
    Get
      Return m_bNeedsSubAdjustmentRecalc
    End Get

    Set(ByVal bValue As Boolean)
      If m_bNeedsSubAdjustmentRecalc <> bValue Then
        m_bNeedsSubAdjustmentRecalc = bValue
      End If
    End Set

  End Property
  Public ReadOnly Property TransPos() As Integer
    Get
      Return m_iTransPos
    End Get

  End Property
  Public Property CustomerFeedBackID() As String
    Get
      If m_szCustomerFeedBackID Is Nothing Then
        Return String.Empty
      Else
        Return m_szCustomerFeedBackID
      End If
    End Get

    Set(ByVal szValue As String)
      m_szCustomerFeedBackID = szValue
    End Set

  End Property
  Public Property CashedOff() As Boolean
    Get
      Return m_bCashedOff
    End Get

    Set(ByVal bValue As Boolean)
      m_bCashedOff = bValue
    End Set
  End Property
  Public Property PriorityOrder() As Boolean
    Get
      Return m_bPriorityOrder
    End Get

    Set(ByVal bValue As Boolean)
      m_bPriorityOrder = bValue
    End Set
  End Property
  Public Property Basketref() As String
    Get
      If m_szBasketref Is Nothing Then
        Return String.Empty
      Else
        Return m_szBasketref
      End If
    End Get

    Set(ByVal szValue As String)
      m_szBasketref = szValue
    End Set
  End Property
  ''' <summary>
  ''' Duplicates are allowed; each call adds another entry.
  ''' </summary>
  Public Sub AddPOSEFTReference(ByVal szPosRef As String)
    If Me.m_arrPOSRefs Is Nothing Then
      m_arrPOSRefs = New ArrayList
    End If
    Me.m_arrPOSRefs.Add(szPosRef)

  End Sub
  ''' <summary>
  ''' ArrayList.Remove takes out only the first equal entry, so a reference added twice needs two
  ''' calls.
  ''' </summary>
  Public Sub RemovePosRef(ByVal szRef As String)
    If Me.m_arrPOSRefs IsNot Nothing Then
      If Me.m_arrPOSRefs.Contains(szRef) Then
        Me.m_arrPOSRefs.Remove(szRef)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Returns the list itself, so a caller's changes alter this transaction's references.
  ''' </summary>
  Public Function GetPOSRefs() As ArrayList
    If Me.m_arrPOSRefs Is Nothing Then
      m_arrPOSRefs = New ArrayList
    End If
    Return Me.m_arrPOSRefs
  End Function
  Public Property PayAtTableRef() As String
    Get
      If m_szPayAtTableRef Is Nothing Then
        Return String.Empty
      Else
        Return m_szPayAtTableRef
      End If
    End Get

    Set(ByVal szValue As String)
      m_szPayAtTableRef = szValue
    End Set
  End Property
  Public Property PayAtTableLastOutStandingAmount() As Double
    Get
      Return m_dPayAtTableLastOutStandingAmount
    End Get

    Set(ByVal value As Double)
      m_dPayAtTableLastOutStandingAmount = value
    End Set
  End Property
  Public Property PayAtTableSendDate() As DateTime
    Get
      Return m_dtPayAtTableSendDate
    End Get

    Set(ByVal value As DateTime)
      m_dtPayAtTableSendDate = value
    End Set
  End Property
  Public Property PayAtTableLastSentValue() As Double
    Get
      Return m_dPayAtTableLastSentValue
    End Get

    Set(ByVal value As Double)
      m_dPayAtTableLastSentValue = value
    End Set
  End Property
  Public Property MediaSeqNo() As Int64
    Get
      Return m_lMediaSeqNo
    End Get

    Set(ByVal value As Int64)
      m_lMediaSeqNo = value
    End Set
  End Property
  Public Property PayAtTableValue() As Double
    Get
      Return m_dPayAtTableValue
    End Get

    Set(ByVal value As Double)
      m_dPayAtTableValue = value
    End Set
  End Property


  Public ReadOnly Property Items() As cCollection
    Get
      Return m_collItems
    End Get
  End Property
  ''' <summary>
  ''' Amount still owed: the value of all live lines marked AddToSubTotal minus the base value of
  ''' live media lines, ignoring error-corrected lines. Items of 10.00 and 5.00 with a 12.00 payment
  ''' give 3.00.
  ''' </summary>
  Public ReadOnly Property SubTotal() As Decimal
    Get
      Dim objItem As cTransItem
      Dim dTmpSubTotal As Decimal = 0
      For Each objItem In Me.Items.Items
        If objItem.ErrorCorrected = False Then
          If objItem.AddToSubTotal Then
            dTmpSubTotal += objItem.TotalValue
          End If
          If objItem.LineType = cTransItem.eLineTypes.eMedia Then
            dTmpSubTotal -= objItem.MediaBaseValue
          End If
        End If
      Next
      Return dTmpSubTotal
    End Get
  End Property
  ''' <summary>
  ''' Tendered amount net of change: live media lines add their TotalValue and live change lines
  ''' subtract theirs, so 20.00 tendered with 5.00 change gives 15.00.
  ''' </summary>
  Public ReadOnly Property TotalPayments() As Decimal
    Get
      Dim objItem As cTransItem

      Dim dTmptotalPayment As Decimal

      dTmptotalPayment = 0
      For Each objItem In Me.Items.Items
        If objItem.ErrorCorrected = False Then
          If objItem.LineType = cTransItem.eLineTypes.eMedia Then
            dTmptotalPayment += objItem.TotalValue
          End If
          If objItem.LineType = cTransItem.eLineTypes.eChangeLine Then
            dTmptotalPayment -= objItem.TotalValue
          End If
        End If
      Next
      Return dTmptotalPayment
    End Get
  End Property
  ''' <summary>
  ''' The same sum as the first part of SubTotal, with no deduction for payments.
  ''' </summary>
  Public ReadOnly Property TransactionTotal() As Decimal
    Get
      Dim objItem As cTransItem

      Dim dTmpTransactionTotal As Decimal

      dTmpTransactionTotal = 0
      For Each objItem In Me.Items.Items
        If objItem.ErrorCorrected = False AndAlso objItem.AddToSubTotal Then
          dTmpTransactionTotal += objItem.TotalValue
        End If
      Next
      Return dTmpTransactionTotal
    End Get
  End Property
  ''' <summary>
  ''' Sum of live adjustment lines marked IsServiceCharge.
  ''' </summary>
  Public ReadOnly Property ServiceCharge() As Decimal
    Get
      Dim objItem As cTransItem
      Dim dTmptotalPayment As Decimal
      dTmptotalPayment = 0
      For Each objItem In Me.Items.Items
        If objItem.ErrorCorrected = False Then
          If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
            If objItem.IsServiceCharge Then
              dTmptotalPayment += objItem.TotalValue
            End If
          End If
        End If
      Next
      Return dTmptotalPayment
    End Get
  End Property
  ''' <summary>
  ''' The getter writes an empty string back when the field is Nothing, and the setter turns Nothing
  ''' into an empty string, so the property never yields Nothing.
  ''' </summary>
  Public Property TrackName() As String
    Get
      If m_szTrackName Is Nothing Then
        m_szTrackName = String.Empty
      End If
      Return m_szTrackName
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        value = String.Empty
      End If
      m_szTrackName = value
    End Set
  End Property
  ''' <summary>
  ''' Records the transaction's position, which is exposed read-only through TransPos.
  ''' </summary>
  Public Sub New(ByVal iTransPos As Integer)
    m_iTransPos = iTransPos
  End Sub
  Public Sub New()
  End Sub

End Class
