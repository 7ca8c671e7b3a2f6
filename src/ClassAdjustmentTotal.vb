' Defines two Json-serializable records: a per-media total and a per-adjustment total. Because
' MemberSerialization.Fields is used, Json.NET writes every field, including the private backing
' fields for PluDiscLineGUID and PepperLineKey, and not the properties. cAdjustmentTotal starts at
' zero values with an empty key and tax list. ErrorCorrect zeroes its amounts and flags it as
' corrected, and PepperLineKey creates its own GUID on first read.
Imports GlobalTranslations.Translator
Imports Newtonsoft.Json
<Serializable()> <JsonObjectAttribute(MemberSerialization.Fields)>
Public Class cMediaTotal
    Public m_szMediaLineKey As String
    ''' <summary>
    ''' Non Zero if the correspomnding media has a value OtherInfoId
    ''' </summary>
    ''' <remarks></remarks>
    Public m_iVoucherSystem As Integer
    Public m_szVoucherCode As String
    Public m_dValue As Double

End Class
<Serializable()> <JsonObjectAttribute(MemberSerialization.Fields)>
Public Class cAdjustmentTotal
    Public iQty As Integer
    Public dValue As Double
    Public dValueAtTimeOfAdjustment As Double
    Public lAdjustMentNo As Long
    Public lPriority As Long
    Public lCanUpgradeTo As Long
    Public szKey As String
    Public lPluNo As Long
    Public bIgnoreTax As Boolean
    Public lEcrLocation As Long
    Public iUseItemQty As Integer
    Public bCorrected As Boolean
    Public dPoints As Double
    Public lLineKey As Long

    ''' <summary>
    ''' TFS45965
    ''' </summary>
    ''' <remarks></remarks>
    Public eRewardMethod As cAdjustmentWatchesItem.enumRewardMethod

    Public eRewardType As cTransItem.enumAdjustmentRewardType
    Public eVoucherSystem As FunctionFlags.cRedeemWebVoucher.enumVoucherSystem
    Public dRewardValue As Double

    'these are parts of the key used for added PLU and Discs items to the add on section when a adjustment is used.
    'they are set against the adjustment item to link them
    Private szPluDiscLineGUID As String


    Private m_szPepperLineKey As String
    ''' <summary>
    ''' On read, a Nothing or empty backing value is replaced by a new GUID string and stored, so
    ''' repeated reads return the same key. Assigning an empty string makes the next read produce a
    ''' fresh GUID.
    ''' </summary>
    Public Property PepperLineKey As String
        Get
            If m_szPepperLineKey Is Nothing Then
                m_szPepperLineKey = System.Guid.NewGuid.ToString
            ElseIf m_szPepperLineKey.Length = 0 Then
                m_szPepperLineKey = System.Guid.NewGuid.ToString
            End If
            Return m_szPepperLineKey
        End Get
        Set(ByVal value As String)
            m_szPepperLineKey = value
        End Set
    End Property
    Public dExtraCharge As Double
    Public bServiceCharge As Boolean

    Public arrTaxNos As ArrayList
    ''' <summary>
    ''' Zeroes quantity, values, points, priority and upgrade target, clears bIgnoreTax and sets
    ''' bCorrected. szKey, lAdjustMentNo, lPluNo, arrTaxNos, dExtraCharge and the reward fields keep
    ''' their values.
    ''' </summary>
    Public Sub ErrorCorrect()
        iQty = 0
        dValue = 0
        dValueAtTimeOfAdjustment = 0
        lCanUpgradeTo = 0
        lPriority = 0
        bIgnoreTax = False
        bCorrected = True
        iUseItemQty = 0
        dPoints = 0.0
    End Sub
    Public Sub New()
        'default constructor needed by control array
        szKey = String.Empty
        ' Created here so callers can add tax numbers without a null check. ErrorCorrect does not
        ' reset it.
        arrTaxNos = New ArrayList
        iQty = 0
        dValue = 0.0
        dValueAtTimeOfAdjustment = 0
        lAdjustMentNo = 0
        lCanUpgradeTo = 0
        lPriority = 0
        bIgnoreTax = False
        bCorrected = False
        iUseItemQty = 0
        dPoints = 0
        bServiceCharge = False
    End Sub
    ''' <summary>
    ''' Returns an empty string rather than Nothing when unset. Unlike PepperLineKey, it never
    ''' generates a value.
    ''' </summary>
    Public Property PluDiscLineGUID() As String
        Get
            If szPluDiscLineGUID Is Nothing Then
                Return String.Empty
            Else
                Return szPluDiscLineGUID
            End If
        End Get
        Set(ByVal value As String)
            szPluDiscLineGUID = value
        End Set
    End Property

End Class
