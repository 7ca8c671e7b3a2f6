' Holds one voucher scheme's header settings, filled column by column from a cRecordset in
' InitFromDatabase. The properties tidy raw stored values: negative spend bounds read as zero, run
' dates lose their time of day, and a missing code reads as empty. Option Strict Off lets the
' loader assign LongValue results straight into Integer and enum fields by implicit narrowing.
Option Strict Off


<Serializable()> _
Public Class cReceiptVoucherHeadRec
    Public m_lVoucherNo As Integer
    Public m_szDescription As String = String.Empty
    Public m_eExpireType As eExpireType
    Public m_iValidDays As Integer
    Public m_dtExpireDate As Date
    Public m_lOffset As Long
    ''' <summary>
    ''' Kept private so callers only see it through SubTotalMin, which hides negative stored values.
    ''' </summary>
    Private m_dSubTotalMin As Double
    Public m_dtRunFromDate As Date
    Public m_dtRunToDate As Date
    Public m_szVoucherTypeCode As String = String.Empty '.sort order the list by this
    Public m_szLocationCode As String = String.Empty
    Public m_eVoucherType As eVoucherType
    Public m_bEnabled As Boolean
    Public m_lBasketGroup As Long
    Public m_iIssueQtyPerBasketUsed As Integer
    Public m_iMaxVouchersPerLocation As Integer
    Public m_dIssueMaxSpend As Double
    Public m_iIssueOnTransactionCount As Integer
    Public m_eVoucherMethod As eVoucherMethod
    Public m_dOffsetValue As Double
    Public m_eIssueType As eVoucherIssueType
    Public m_lRedemptionTimesAllowed As Long
    Public m_eTimesAllowedRule As eVoucherRedemptionAllowedType
    ''' <summary>
    ''' Read back only through VoucherCode, so callers never get Nothing.
    ''' </summary>
    Private m_szVoucherCode As String
    Public m_eBarCodeType As eBarCodeType

    ''' <summary>
    ''' A Nothing assigned here is stored as is but reads back as an empty string.
    ''' </summary>
    Public Property VoucherCode() As String
        Get
            If (m_szVoucherCode Is Nothing) Then Return String.Empty
            Return m_szVoucherCode
        End Get
        Set(ByVal value As String)
            m_szVoucherCode = value
        End Set
    End Property

    Public Enum eExpireType As Byte
        eDontExpire = 0
        eSetExpireDate = 1
        eDaysAfterIssue = 2
    End Enum

    Public Enum eBarCodeType As Byte
        eAutoGenerate = 0
        eFixed = 1
    End Enum

    Public Enum eVoucherMethod As Byte
        eUnknown = 0
        eAllCustomers = 1
        eLoyaltyCustomers = 2
    End Enum

    Public Enum eVoucherType As Byte 'matches the PromotionType data type
        eNone = 0
        eAdjustment = 1
        eMedia = 2
        ePLU = 3
    End Enum

    ''' <summary>
    ''' Unlike the other enums here, backed by Integer rather than Byte, so the IssueType column
    ''' value needs only to fit an Integer.
    ''' </summary>
    Public Enum eVoucherIssueType As Integer
        eFixed = 0
        eAutoIssue = 1
        eLoyalty = 2
    End Enum

    Public Enum eVoucherRedemptionAllowedType As Byte
        eEveryone = 0
        ePerCustomer = 1
    End Enum

    '.we look at the subtotal if the basket triggers a SubTotalMin and
    '.as the basket increases in value, a voucher will be issued of the offset value
    Public ReadOnly Property SubTotalMin() As Double
        Get
            ' A stored value of -5 reads as 0, while 25.5 reads unchanged, so zero here also
            ' stands for any negative entry.
            If (m_dSubTotalMin < 0) Then Return 0
            Return m_dSubTotalMin
        End Get
    End Property

    ''' <summary>
    ''' Same clamp as SubTotalMin but over the public m_dIssueMaxSpend field, so reading that field
    ''' directly can still yield a negative number.
    ''' </summary>
    Public ReadOnly Property SubTotalMax() As Double
        Get
            If (m_dIssueMaxSpend < 0) Then Return 0
            Return m_dIssueMaxSpend
        End Get
    End Property

    Public ReadOnly Property RunFrom() As Date
        Get
            ' Rebuilt from day, month and year with zero hours, minutes and seconds, so a stored
            ' 14:30 comes back as midnight of that day.
            Return cUtilities.MakeDate(m_dtRunFromDate.Day, m_dtRunFromDate.Month, m_dtRunFromDate.Year, 0, 0, 0)
        End Get
    End Property

    Public ReadOnly Property RunTo() As Date
        Get
            ' Also truncated to midnight, so RunTo marks the start of its last day rather than its
            ' end.
            Return cUtilities.MakeDate(m_dtRunToDate.Day, m_dtRunToDate.Month, m_dtRunToDate.Year, 0, 0, 0)
        End Get
    End Property

    ''' <summary>
    ''' Column names differ from field names in places: LinkedAdjustment fills m_lOffset, ExpireDays
    ''' fills m_iValidDays, IssueMaxSpend backs SubTotalMax and TimesAllowed fills
    ''' m_lRedemptionTimesAllowed. The Long results are narrowed into Integer and enum fields, so
    ''' stored values must fit those types.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lVoucherNo = dbRec.LongValue("VoucherNo")
        m_szDescription = dbRec.StringValue("Description")
        m_eExpireType = dbRec.LongValue("ExpireType")
        m_iValidDays = dbRec.LongValue("ExpireDays")
        m_dtExpireDate = dbRec.DateValue("ExpireDate")
        m_lOffset = dbRec.LongValue("LinkedAdjustment")
        m_dSubTotalMin = dbRec.DoubleValue("SubTotalMin")
        m_dtRunFromDate = dbRec.DateValue("RunFromDate")
        m_dtRunToDate = dbRec.DateValue("RunToDate")
        m_bEnabled = dbRec.BoolValue("Enabled")
        m_lBasketGroup = dbRec.LongValue("BasketGroup")
        m_iIssueQtyPerBasketUsed = dbRec.LongValue("IssueQtyPerBasketUsed")
        m_iMaxVouchersPerLocation = dbRec.LongValue("MaxVouchersPerLocation")
        m_dIssueMaxSpend = dbRec.DoubleValue("IssueMaxSpend")
        m_iIssueOnTransactionCount = dbRec.LongValue("IssueOnTransactionCount")
        m_eVoucherMethod = dbRec.LongValue("VoucherMethod")
        m_eVoucherType = dbRec.LongValue("VoucherType")
        m_dOffsetValue = dbRec.DoubleValue("OffsetValue")
        m_eIssueType = dbRec.LongValue("IssueType")
        m_lRedemptionTimesAllowed = dbRec.LongValue("TimesAllowed")
        m_eTimesAllowedRule = dbRec.LongValue("TimesAllowedRule")
        VoucherCode = dbRec.StringValue("VoucherCode")
        m_eBarCodeType = dbRec.LongValue("BarCodeType")
    End Sub

    ''' <summary>
    ''' Not set by InitFromDatabase, so each newly loaded record starts with this at zero.
    ''' </summary>
    Public m_iPrintCount As Integer

End Class
