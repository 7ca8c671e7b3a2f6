' Holds the settings of one payment media, filled from a database row by InitFromDatabase, and
' answers tendering questions from those settings. Most properties simply expose fields, but a few
' apply fallbacks or clamps when read. The amount members share one path: a base-currency value is
' divided by the exchange rate when the media is a foreign currency. TenderAmountExact then
' applies the media rounding through HandleRounding, while the TenderAmountNext members raise the
' value a cent at a time to a round figure. ExchangeSendString turns the exchange-rate data into a
' separated string, and Clone gives an independent copy of the record.
Imports Utilities

''' <summary>
''' Nearly all behaviour depends on fields set by InitFromDatabase. A record that has not been
''' initialised has default values: no exchange rate, CASH media type and no rounding.
''' </summary>
Public Class cMediaRec
    Implements ICloneable

    ''' <summary>
    ''' Media number from the database. Description falls back to it, and it is the first field of
    ''' ExchangeSendString.
    ''' </summary>
    Public m_lMediaNo As Long
    Private m_szDescription As String
    ''' <summary>
    ''' Compared by equality in FiresDrawer, so only the values Drawer1, Drawer2 and BothDrawers
    ''' make the media fire a drawer.
    ''' </summary>
    Public m_eOpensDrawer As EposDatabase.FunctionFlags.cBaseFunctionFlags.DrawerFlags
    Public m_bEnforceAmountTendered As Boolean
    Public m_bInhibitPartialTender As Boolean
    Public m_bInhibitOverTender As Boolean
    Public m_iCidTotal As Integer

    Public m_bAutoReceipt As Boolean
    Public m_bPrintSigStrip As Boolean

    ''' <summary>
    ''' Loaded from the integer RefundType column by position, so the order of these members must
    ''' match the stored numbers.
    ''' </summary>
    Enum enumRefundUsage
        eSaleAndRefund
        eSaleOnly
        eRefundOnly
    End Enum
    Private m_eRefundType As enumRefundUsage

    ''' <summary>
    ''' Loaded from the integer OverTenderingType column by position; reordering the members would
    ''' change how stored rows are read.
    ''' </summary>
    Enum enumOvertendering
        eChange
        eTips
        ePromptChangeOrTips
    End Enum
    Private m_eOvertenderingType As enumOvertendering

    ''' <summary>
    ''' Values are cast straight from the integer MediaType column, so existing members must keep
    ''' their numbers. New members must be added with explicit values that are not already used.
    ''' </summary>
    Enum eNumMediaTypes
        CASH
        CHEQUE
        EFT
        PELVIVIOLOYALTY
        ROOMS
        PELVIVIOGIFTCARD
        DEPOSIT
        LEDGER
        WASTAGE
        ''' <summary>
        ''' Explicit value: numbers 9 to 11 are skipped, and the members that follow count up from
        ''' 12.
        ''' </summary>
        LOYALTEK = 12
        PAYPAL_OLD
        PLAYLINKUSEDEPOSIT
        GIVEXGIFTCARD
        GIVEXLOYALTY
        PAYPALPAYCODE_OLD
        RENVADEXCASHLESS
        YOYO
        TOGGLEGIFTCARD
        VOUCHERSINGLEUSE
        VOUCHERMULTIUSE
        DIDIXGIFTCARD
        ''' <summary>
        ''' Explicit value: after DIDIXGIFTCARD (23), the number 24 is skipped.
        ''' </summary>
        PEPPERCHECKINPAYMENT = 25
        MYCHECK
        PAYDIANTQRCODE
        ZAPPERQRCODE
        PEPPERQRPAYMENT
        TESCOCLUBCARD
        COMOLOYALTY
        COMOGIFTCARD
        FIVELOYALTYPAYMENT
        EMPLOYEEPOINTS
        EMPLOYEECASH
        EAGLEEYEGIFT
        PEPPERMANUALCHECKIN
        NONINTEGRATEDEFT
        SODA
        ICOUPON
        LOKE
        ATREEMOLOYALTY
        VIVA
        PLAYTECHNEON
        FIVELOYALTYREDEEMPOINTS
        NEONCOMP
        NEONMANAGERSCOMP
        NEONLOYALTY
        APIORDER
        GAMMAGIFTCARD
        GUESTVOUCHER
    End Enum
    Private m_lMediaType As eNumMediaTypes

    ''' <summary>
    ''' Maps a media type to its display text. The Case Else branch returns an empty string for
    ''' PAYPAL_OLD, PAYPALPAYCODE_OLD, PLAYTECHNEON and any integer that is not a member, so callers
    ''' must allow for an empty result.
    ''' </summary>
    Public Shared Function TypeString(eMediaType As eNumMediaTypes) As String
        Select Case eMediaType
            Case eNumMediaTypes.CASH
                Return "Cash"
            Case eNumMediaTypes.CHEQUE
                Return "Cheque"
            Case eNumMediaTypes.EFT
                Return "EFT"
            Case eNumMediaTypes.PELVIVIOLOYALTY
                Return "PelviVio Loyalty"
            Case eNumMediaTypes.ROOMS
                Return "Rooms"
            Case eNumMediaTypes.PELVIVIOGIFTCARD
                Return "GiftCard"
            Case eNumMediaTypes.DEPOSIT
                Return "Deposit"
            Case eNumMediaTypes.LEDGER
                Return "Ledger"
            Case eNumMediaTypes.WASTAGE
                Return "Wastage"
            Case eNumMediaTypes.LOYALTEK
                Return "Loyaltek"
            Case eNumMediaTypes.PEPPERCHECKINPAYMENT
                Return "Pepper Checkin Payment"
            Case eNumMediaTypes.PEPPERMANUALCHECKIN
                Return "Pepper Manual Checkin"
            Case eNumMediaTypes.PEPPERQRPAYMENT
                Return "Pepper Code Payment"
            Case eNumMediaTypes.FIVELOYALTYPAYMENT
                Return "5Loyalty Code Payment"
            Case eNumMediaTypes.FIVELOYALTYREDEEMPOINTS
                Return "5Loyalty Points Redemption"
            Case eNumMediaTypes.EMPLOYEEPOINTS
                Return "Employee Points"
            Case eNumMediaTypes.EMPLOYEECASH
                Return "Employee Cash"
            Case eNumMediaTypes.EAGLEEYEGIFT
                Return "EagleEye Gift"
            Case eNumMediaTypes.MYCHECK
                Return "My Check"
            Case eNumMediaTypes.PAYDIANTQRCODE
                Return "Paydiant QR Code"
            Case eNumMediaTypes.ZAPPERQRCODE
                Return "Zapper QR Code"
            Case eNumMediaTypes.PLAYLINKUSEDEPOSIT
                Return "PayLink Deposit Redemption"
            Case eNumMediaTypes.GIVEXGIFTCARD
                Return "Givex GiftCard Redemption"
            Case eNumMediaTypes.GIVEXLOYALTY
                Return "Cash"
            Case eNumMediaTypes.RENVADEXCASHLESS
                Return "RenvaDex Cashless"
            Case eNumMediaTypes.YOYO
                Return "Yoyo"
            Case eNumMediaTypes.TOGGLEGIFTCARD
                Return "Toggle Gift Card"
            Case eNumMediaTypes.VOUCHERSINGLEUSE
                Return "Voucher Single Use"
            Case eNumMediaTypes.VOUCHERMULTIUSE
                Return "Voucher Multi Use"
            Case eNumMediaTypes.DIDIXGIFTCARD
                Return "Didix Gift Card"
            Case eNumMediaTypes.TESCOCLUBCARD
                Return "Tesco Clubcard"
            Case eNumMediaTypes.COMOLOYALTY
                Return "Como Loyalty"
            Case eNumMediaTypes.COMOGIFTCARD
                Return "Como GiftCard"
            Case eNumMediaTypes.NONINTEGRATEDEFT
                Return "Non Integrated EFT"
            Case eNumMediaTypes.SODA
                Return "Soda Voucher"
            Case eNumMediaTypes.ICOUPON
                Return "iCoupon"
            Case eNumMediaTypes.LOKE
                Return "Loke"
            Case eNumMediaTypes.ATREEMOLOYALTY
                Return "Atreemo Loyalty"
            Case eNumMediaTypes.VIVA
                Return "Viva"
            Case eNumMediaTypes.NEONCOMP
                Return "Neon Comp"
            Case eNumMediaTypes.NEONMANAGERSCOMP
                Return "Neon Managers Comp"
            Case eNumMediaTypes.NEONLOYALTY
                Return "Neon Loyalty"
            Case eNumMediaTypes.APIORDER
                Return "API Order"
            Case eNumMediaTypes.GAMMAGIFTCARD
                Return "Gamma Gift Card"
            Case eNumMediaTypes.GUESTVOUCHER
                Return "Guest Voucher"
            ' Reached by any type without its own Case, including values cast from unknown
            ' database integers.
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' NONE leaves amounts untouched in HandleRounding. e10or05Rounding passes them to
    ''' cUtilities.RoundTo10Or5.
    ''' </summary>
    Enum eNumMediaRounding
        NONE
        e10or05Rounding
    End Enum
    Private m_eMediaRounding As eNumMediaRounding



    ''' <summary>
    ''' Read from the LiveStoreMediaMapping column by position, so the order of the members is tied
    ''' to the stored numbers.
    ''' </summary>
    Enum eLiveStoreMedias
        eNone
        eVisa
        eAmex
        eMasterCard
        eOtherPaymentCard
        eBankTransfer
        eLuncheonVoucher
        eGiftVoucher
        eOtherVoucher
        eCash
        eCheque
        eForeignCurrency
        ePromotion
        eDiscount
        eUnpaid
    End Enum
    Private m_eLiveStoreMediaMapping As eLiveStoreMedias

    ''' <summary>
    ''' Loaded from the QtyFactor column and only exposed through MediaQtyFactor; nothing in this
    ''' class uses it in a calculation.
    ''' </summary>
    Private m_dMediaQtyFactor As Double
    Private m_bWebOrderMedia As Boolean

    Private m_bOtherCurrency As Boolean
    Private m_szOtherCurrencyType As String
    ''' <summary>
    ''' The amount members divide a base value by this rate. For example, with a rate of 1.25, a
    ''' base value of 10 becomes 8 in this media. A rate of zero or below makes those members return
    ''' 0.
    ''' </summary>
    Public m_dExchRate As Double
    ''' <summary>
    ''' Starts as an empty string, so CurrencySymbol has a value before InitFromDatabase runs.
    ''' </summary>
    Private m_szCurrencySymbol As String = String.Empty
    Public m_dtExchUpdateDate As DateTime
    ''' <summary>
    ''' Media number of the change media, read from ChangeMediaNo.
    ''' </summary>
    Public m_lChangeMedia As Long
    Public m_bPrintOnBill As Boolean
    Public m_bDontShowInCashDec As Boolean
    Private m_bDontShowInCashLift As Boolean
    Public m_bNoChangeGiven As Boolean
    Public m_bAllowZeroBalanceSale As Boolean
    Public m_bZeroBalanceOnly As Boolean
    Public m_dDrawerLiftValue As Double

    Public m_lPromptGroup As Long
    Private m_bNoLoyaltyPoints As Boolean
    Private m_bNoVatOnReceipt As Boolean

    Public m_dtLastCashLiftWaring As DateTime

    Public m_bEnforceCashDec As Boolean

    Private m_bPrePayMedia As Boolean
    Private m_iReceiptCopies As Integer
    Private m_dMinTenderValue As Decimal
    Private m_lFlags2 As Long
    Private m_dMaxTenderValue As Decimal
    Private m_lRoomChargeCode As Long
    Private m_iPromptForConfirmTrackType As Integer
    Private m_bNoEftDeviceSelection As Boolean
    Private m_bNoMoveOnSplitBill As Boolean
    Private m_bNotAllowedWithDepositReceived As Boolean
    Private m_bNotAllowedWithLedgerSettlements As Boolean
    Private m_lMandatoryAdjustment As Long
    Private m_bAutoPopulateCashDeclaration As Boolean
    Private m_bProhibitCashDrawer As Boolean
    Private m_bRemoveAllAdjustments As Boolean

    ''' <summary>
    ''' Inverse of the exchange rate, rounded to six decimal places. For example, a rate of 3 gives
    ''' 0.333333. A rate of zero or below returns 0 rather than dividing by zero.
    ''' </summary>
    Public ReadOnly Property MediaRate() As Double
        Get
            Dim dMediaRate As Double = 0
            If m_dExchRate > 0 Then
                dMediaRate = Math.Round(1 / m_dExchRate, 6)
            End If
            Return dMediaRate
        End Get
    End Property


    Public Property MediaType() As eNumMediaTypes
        Get
            Return m_lMediaType
        End Get
        Set(value As eNumMediaTypes)
            m_lMediaType = value
        End Set
    End Property

    Public ReadOnly Property AutoPopulateCashDeclaration() As Boolean
        Get
            Return m_bAutoPopulateCashDeclaration
        End Get
    End Property
    Public ReadOnly Property DontShowInCashLift() As Boolean
        Get
            Return m_bDontShowInCashLift
        End Get
    End Property
    Public ReadOnly Property NotAllowedWithLedgerSettlements() As Boolean
        Get
            Return m_bNotAllowedWithLedgerSettlements
        End Get
    End Property
    Public ReadOnly Property NotAllowedWithDepositReceived() As Boolean
        Get
            Return m_bNotAllowedWithDepositReceived
        End Get
    End Property
    Public ReadOnly Property RefundUsage() As enumRefundUsage
        Get
            Return m_eRefundType
        End Get
    End Property
    Public ReadOnly Property MandatoryAdjustment() As Long
        Get
            Return m_lMandatoryAdjustment
        End Get
    End Property


    Public ReadOnly Property OverTenderingType() As enumOvertendering
        Get
            Return m_eOvertenderingType
        End Get
    End Property


    Public ReadOnly Property WebOrderMedia() As Boolean
        Get
            Return m_bWebOrderMedia
        End Get
    End Property

    Public ReadOnly Property MediaQtyFactor() As Double
        Get
            Return m_dMediaQtyFactor
        End Get
    End Property

    Public ReadOnly Property LiveStoreMediaMapping() As eLiveStoreMedias
        Get
            Return m_eLiveStoreMediaMapping
        End Get
    End Property




    ''' <summary>
    ''' Default property, so it can be read with index syntax on the record, passing the base
    ''' currency code. It yields ten values, each followed by ChrW(31), the unit separator, so the
    ''' string ends with a separator. The date parts are written as plain numbers without padding.
    ''' For example, the 5th of March gives "5" then "3".
    ''' </summary>
    Default Public ReadOnly Property ExchangeSendString(ByVal szBaseCurrency As String) As String
        Get
            Dim szSend As String

            szSend = String.Empty

            ' Numbers are converted to text by implicit string concatenation, so the exchange rate
            ' is written in whatever form that conversion gives.
            szSend &= m_lMediaNo & ChrW(31)
            szSend &= m_dExchRate & ChrW(31)
            szSend &= m_dtExchUpdateDate.Day & ChrW(31)
            szSend &= m_dtExchUpdateDate.Month & ChrW(31)
            szSend &= m_dtExchUpdateDate.Year & ChrW(31)
            szSend &= m_dtExchUpdateDate.Hour & ChrW(31)
            szSend &= m_dtExchUpdateDate.Minute & ChrW(31)
            szSend &= m_dtExchUpdateDate.Second & ChrW(31)
            ' Goes through OtherCurrencyType, so a media that is not a foreign currency sends an
            ' empty field here, not its stored type.
            szSend &= OtherCurrencyType & ChrW(31)

            szSend &= szBaseCurrency & ChrW(31)

            Return szSend
        End Get
    End Property


    ''' <summary>
    ''' Returns the stored currency type only when OtherCurrency is set. Otherwise it returns an
    ''' empty string, and a Nothing value is also turned into an empty string.
    ''' </summary>
    Public ReadOnly Property OtherCurrencyType() As String
        Get
            If m_bOtherCurrency = True Then
                If m_szOtherCurrencyType Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szOtherCurrencyType
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Drawer 1 or 2 matches only its own flag. Whatever number is asked for, a media set to
    ''' BothDrawers returns True, even for numbers other than 1 and 2.
    ''' </summary>
    Public ReadOnly Property FiresDrawer(ByVal iDrawerNo As Integer) As Boolean
        Get
            Dim boRet As Boolean
            boRet = False

            Select Case iDrawerNo
                Case 1
                    If m_eOpensDrawer = FunctionFlags.cBaseFunctionFlags.DrawerFlags.Drawer1 Then
                        boRet = True
                    End If

                Case 2
                    If m_eOpensDrawer = FunctionFlags.cBaseFunctionFlags.DrawerFlags.Drawer2 Then
                        boRet = True
                    End If
            End Select

            ' Runs for every drawer number, including those the Select does not handle.
            If boRet = False Then
                If m_eOpensDrawer = FunctionFlags.cBaseFunctionFlags.DrawerFlags.BothDrawers Then
                    boRet = True
                End If
            End If

            Return boRet
        End Get
    End Property

    Public Property OtherCurrency() As Boolean
        Get
            Return m_bOtherCurrency
        End Get
        Set(value As Boolean)
            m_bOtherCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' True when the media is a foreign currency or has a rounding mode, because in both cases the
    ''' tendered amount can differ from the base amount.
    ''' </summary>
    Public ReadOnly Property OutputOtherCurrencyLine() As Boolean
        Get
            If OtherCurrency = True Then
                Return True
            ElseIf MediaRounding <> eNumMediaRounding.NONE Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Property MediaRounding() As eNumMediaRounding
        Get
            Return m_eMediaRounding
        End Get
        Set(value As eNumMediaRounding)
            m_eMediaRounding = value
        End Set
    End Property


    ''' <summary>
    ''' An unset or empty description reads back as "Media " followed by the number, for example
    ''' "Media 7". The setter stores the value as given.
    ''' </summary>
    Public Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                Return "Media " & m_lMediaNo
            ElseIf m_szDescription.Length = 0 Then
                Return "Media " & m_lMediaNo
            End If

            Return m_szDescription
        End Get
        Set(value As String)
            m_szDescription = value
        End Set
    End Property
    Public ReadOnly Property RoomChargeCode() As Long
        Get
            Return m_lRoomChargeCode
        End Get
    End Property
    Public ReadOnly Property NoLoyaltyPoints() As Boolean
        Get
            Return m_bNoLoyaltyPoints
        End Get
    End Property

    Public ReadOnly Property NoVatOnReceipt() As Boolean
        Get
            Return m_bNoVatOnReceipt
        End Get
    End Property

    Public ReadOnly Property PromptForConfirmTrackType() As Integer
        Get
            Return m_iPromptForConfirmTrackType
        End Get
    End Property

    Public ReadOnly Property NoEftDeviceSelection() As Boolean
        Get
            Return m_bNoEftDeviceSelection
        End Get
    End Property
    Public ReadOnly Property NoMoveOnSplitBill() As Boolean
        Get
            Return m_bNoMoveOnSplitBill
        End Get
    End Property

    ''' <summary>
    ''' A negative stored value is written back as 0 on the first read, so the getter changes the
    ''' field.
    ''' </summary>
    Public ReadOnly Property MaxTenderValue() As Decimal
        Get
            If m_dMaxTenderValue < 0 Then m_dMaxTenderValue = 0
            Return m_dMaxTenderValue
        End Get
    End Property

    ''' <summary>
    ''' Like MaxTenderValue, a negative stored minimum is set to 0 in the field and then returned.
    ''' </summary>
    Public ReadOnly Property MinTenderValue() As Decimal
        Get
            If m_dMinTenderValue < 0 Then m_dMinTenderValue = 0
            Return m_dMinTenderValue
        End Get
    End Property


    ''' <summary>
    ''' Nothing is replaced by an empty string in the field. Underscores become spaces only in the
    ''' value returned, so "US_$" reads as "US $" while the field keeps the underscore.
    ''' </summary>
    Public Property CurrencySymbol() As String
        Get
            If m_szCurrencySymbol Is Nothing Then
                m_szCurrencySymbol = String.Empty
            End If
            Return m_szCurrencySymbol.Replace("_", " ")
        End Get
        Set(value As String)
            m_szCurrencySymbol = value
        End Set
    End Property

    Public Property ReceiptCopies() As Integer
        Get
            Return m_iReceiptCopies
        End Get
        Set(value As Integer)
            m_iReceiptCopies = value
        End Set
    End Property

    ''' <summary>
    ''' A WASTAGE media always reads as not prepay, whatever is stored; the setter still stores the
    ''' value.
    ''' </summary>
    Public Property PrePayMedia() As Boolean
        Get
            If m_lMediaType = eNumMediaTypes.WASTAGE Then
                Return False
            Else
                Return m_bPrePayMedia
            End If
        End Get
        Set(value As Boolean)
            m_bPrePayMedia = value
        End Set
    End Property


    ''' <summary>
    ''' Converts the base value, rounds it, then sets the sign for refunds. For example, with a rate
    ''' of 1.25 and no rounding, 10 gives 8, and a refund gives -8. The rounding difference is
    ''' returned through dMediaAdjustmentForRounding, always in media units and before the refund
    ''' sign is applied.
    ''' </summary>
    Public Function TenderAmountExact(ByVal dBaseValue As Double, ByRef dMediaAdjustmentForRounding As Double,
        ByVal bIsRefund As Boolean) As Double
        Dim dReturn As Double
        Dim dMediaRate As Double

        dReturn = dBaseValue

        ' The rate is not rounded here, unlike MediaRate, so the division keeps full Double
        ' precision.
        If OtherCurrency = True Then
            If (m_dExchRate > 0) Then
                dMediaRate = 1 / m_dExchRate
                dReturn = dBaseValue * dMediaRate
            Else
                ' With no usable rate, the tender comes out as zero instead of failing on a
                ' division.
                dReturn = 0
            End If
        End If

        ' The value passes through Decimal so that HandleRounding works in Decimal. Converting
        ' back to Double can bring back small binary fractions.
        dReturn = System.Convert.ToDouble(HandleRounding(New Decimal(dReturn), dMediaAdjustmentForRounding, bIsRefund))

        ' The refund sign is applied after rounding, so HandleRounding always sees the unsigned
        ' amount plus the bRefund flag.
        If bIsRefund = True Then
            dReturn *= -1
        End If

        Return dReturn
    End Function

    ''' <summary>
    ''' True for the listed integrated payment types. DEPOSIT, LEDGER and every type not listed give
    ''' False.
    ''' </summary>
    Public ReadOnly Property ThirdPartyPayment() As Boolean
        Get
            Select Case m_lMediaType
                Case eNumMediaTypes.EFT
                    Return True
                Case eNumMediaTypes.ROOMS
                    Return True
                Case eNumMediaTypes.PLAYLINKUSEDEPOSIT
                    Return True
                Case eNumMediaTypes.PEPPERCHECKINPAYMENT
                    Return True
                Case eNumMediaTypes.PEPPERMANUALCHECKIN
                    Return True
                Case eNumMediaTypes.PEPPERQRPAYMENT
                    Return True
                Case eNumMediaTypes.MYCHECK
                    Return True
                Case eNumMediaTypes.PAYDIANTQRCODE
                    Return True
                Case eNumMediaTypes.ZAPPERQRCODE
                    Return True
                Case eNumMediaTypes.RENVADEXCASHLESS
                    Return True
                Case eNumMediaTypes.PELVIVIOGIFTCARD
                    Return True
                Case eNumMediaTypes.GIVEXGIFTCARD
                    Return True
                Case eNumMediaTypes.GIVEXLOYALTY
                    Return True
                Case eNumMediaTypes.DEPOSIT
                    Return False
                Case eNumMediaTypes.LEDGER
                    Return False
                Case Else
                    Return False
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Strips the sign and converts to media currency. It then adds one cent per pass until the
    ''' value's text has no decimal point or its decimals read "0". The original sign is put back,
    ''' and the result is negated again for a refund.
    ''' </summary>
    Public ReadOnly Property TenderAmountNext100(ByVal dBaseValue As Decimal, ByVal bIsRefund As Boolean) As Double
        Get
            Dim dTotal As Decimal
            Dim boNegative As Boolean
            Dim szBalance As String
            Dim iCount As Integer
            Dim aszNumbers() As String
            Dim dMediaRate As Double

            dTotal = dBaseValue
            boNegative = False

            ' The cent steps only run upward on a positive value, so the sign is removed here and
            ' restored at the end.
            If dTotal < 0 Then
                boNegative = True
                dTotal *= -1
            End If

            ' Uses the OtherCurrency property; the other Next members read m_bOtherCurrency
            ' directly, which holds the same value.
            If OtherCurrency = True Then
                If (m_dExchRate > 0) Then
                    dMediaRate = 1 / m_dExchRate
                    dTotal = CDec(dTotal * dMediaRate)
                Else
                    dTotal = 0
                End If
            End If

            iCount = 0

            ' There are at most 102 passes, so no more than 1.02 can be added before the loop
            ' stops. It also stops at once if the text has no "." separator.
            Do
                szBalance = dTotal.ToString

                aszNumbers = Split(szBalance, ".")
                If aszNumbers.Length = 2 Then
                    If aszNumbers(1) = "0" Then
                        Exit Do
                    End If

                    dTotal += 0.01
                    dTotal = Math.Round(dTotal, 2)
                End If

                ' A whole number has no fractional part after the split, which ends the loop
                ' without another step.
                If aszNumbers.Length < 2 Then Exit Do
                iCount += 1
            Loop Until iCount > 101

            If boNegative = True Then
                dTotal *= -1
            End If

            If bIsRefund = True Then
                dTotal *= -1
            End If

            Return System.Convert.ToDouble(dTotal)
        End Get
    End Property

    ''' <summary>
    ''' Raises the value a cent at a time until it divides exactly by 5. For example, 12.37 climbs
    ''' 263 cents to 15, within the cap of 502 passes. The sign of the input is restored at the end;
    ''' the bIsRefund argument is not used in the calculation.
    ''' </summary>
    Public ReadOnly Property TenderAmountNext500(ByVal dBaseValue As Decimal, ByVal bIsRefund As Boolean) As Double
        Get
            Dim dTotal As Decimal
            Dim boNegative As Boolean
            Dim szBalance As String
            Dim iCount As Integer
            Dim aszNumbers() As String
            Dim dMediaRate As Double

            dTotal = dBaseValue
            boNegative = False

            If dTotal < 0 Then
                boNegative = True
                dTotal *= -1
            End If

            If m_bOtherCurrency = True Then
                If (m_dExchRate > 0) Then
                    dMediaRate = 1 / m_dExchRate
                    dTotal = CDec(dTotal * dMediaRate)
                Else
                    dTotal = 0
                End If
            End If

            iCount = 0

            Do
                ' Dividing by 5 and formatting with eight decimals turns the test into a check on
                ' text. The value is a multiple of 5 exactly when every decimal digit is zero.
                szBalance = Format(System.Convert.ToDouble(dTotal / 5), "#0.00000000")

                aszNumbers = Split(szBalance, ".")
                If aszNumbers.Length = 2 Then
                    ' Removing the zeros leaves an empty string only when the quotient has no
                    ' fractional digits, which is the exit condition.
                    aszNumbers(1) = aszNumbers(1).Replace("0", "")
                    If aszNumbers(1).Length = 0 Then Exit Do
                    dTotal += 0.01
                    dTotal = Math.Round(dTotal, 2)
                End If

                If aszNumbers.Length < 2 Then Exit Do
                iCount += 1
            Loop Until iCount > 501

            If boNegative = True Then
                dTotal *= -1
            End If

            Return System.Convert.ToDouble(dTotal)
        End Get
    End Property

    ''' <summary>
    ''' Applies the media's rounding mode and reports the change through
    ''' dMediaAdjustmentForRounding, as result minus input. For example, if rounding turns 8.03 into
    ''' 8.05, the adjustment is 0.02. With NONE, or an unknown mode, the value is unchanged and the
    ''' adjustment is 0.
    ''' </summary>
    Public Function HandleRounding(ByVal dValue As Decimal, ByRef dMediaAdjustmentForRounding As Double, ByVal bRefund As Boolean) As Decimal
        Dim dReturn As Decimal

        dReturn = 0

        Select Case MediaRounding
            Case eNumMediaRounding.NONE
                dReturn = dValue
            Case eNumMediaRounding.e10or05Rounding
                dReturn = CDec(cUtilities.RoundTo10Or5(dValue, bRefund))
            Case Else
                dReturn = dValue
        End Select

        ' The adjustment is always set, even when no rounding happens, so callers never see a
        ' stale value from an earlier call.
        dMediaAdjustmentForRounding = System.Convert.ToDouble(dReturn - dValue)

        Return dReturn
    End Function


    ''' <summary>
    ''' Like TenderAmountNext500 but divides by 10, so the value climbs to the next multiple of 10.
    ''' For example, 12.37 rises 763 cents to 20, within the cap of 1002 passes.
    ''' </summary>
    Public ReadOnly Property TenderAmountNext1000(ByVal dBaseValue As Decimal, ByVal bIsRefund As Boolean) As Double
        Get
            Dim dTotal As Decimal
            Dim boNegative As Boolean
            Dim szBalance As String
            Dim iCount As Integer
            Dim aszNumbers() As String
            Dim dMediaRate As Double

            dTotal = dBaseValue
            boNegative = False

            If dTotal < 0 Then
                boNegative = True
                dTotal *= -1
            End If

            If m_bOtherCurrency = True Then
                If (m_dExchRate > 0) Then
                    dMediaRate = 1 / m_dExchRate
                    dTotal = CDec(dTotal * dMediaRate)
                Else
                    dTotal = 0
                End If
            End If

            iCount = 0

            Do
                ' Same text test as TenderAmountNext500, with 10 as the divisor.
                szBalance = Format(System.Convert.ToDouble(dTotal / 10), "#0.00000000")

                aszNumbers = Split(szBalance, ".")
                If aszNumbers.Length = 2 Then
                    aszNumbers(1) = aszNumbers(1).Replace("0", "")
                    If aszNumbers(1).Length = 0 Then Exit Do
                    dTotal += 0.01
                    dTotal = Math.Round(dTotal, 2)
                End If

                If aszNumbers.Length < 2 Then Exit Do
                iCount += 1
            Loop Until iCount > 1001

            If boNegative = True Then
                dTotal *= -1
            End If

            Return System.Convert.ToDouble(dTotal)
        End Get
    End Property


    ''' <summary>
    ''' Adds one cent per pass and stops once the text shows fewer than two decimals, or reads
    ''' exactly "0.10". There are at most 12 passes, so no more than 0.12 is added. For example,
    ''' 3.47 steps through 3.48 and 3.49 to 3.50.
    ''' </summary>
    Public ReadOnly Property TenderAmountNext10(ByVal dBaseValue As Decimal, ByVal bIsRefund As Boolean) As Double
        Get
            Dim dTotal As Decimal
            Dim boNegative As Boolean
            Dim szBalance As String
            Dim iCount As Integer
            Dim aszNumbers() As String
            Dim dMediaRate As Double

            dTotal = dBaseValue
            boNegative = False

            If dTotal < 0 Then
                boNegative = True
                dTotal *= -1
            End If

            If m_bOtherCurrency = True Then
                If (m_dExchRate > 0) Then
                    dMediaRate = 1 / m_dExchRate
                    dTotal = CDec(dTotal * dMediaRate)
                Else
                    dTotal = 0
                End If
            End If

            iCount = 0

            Do
                szBalance = dTotal.ToString

                aszNumbers = Split(szBalance, ".")
                If aszNumbers.Length = 2 Then
                    ' Catches the case where the value's text is "0.10" with both digits, which
                    ' would otherwise fail the length test below and keep stepping.
                    If ((CDbl(aszNumbers(0)) = 0) And (CDbl(aszNumbers(1)) = 10)) Then
                        Exit Do
                    End If

                    ' One decimal digit or fewer means the value is already at a tenth, which ends
                    ' the search.
                    If aszNumbers(1).Length < 2 Then Exit Do

                    dTotal += 0.01
                    dTotal = Math.Round(dTotal, 2)
                End If

                If aszNumbers.Length < 2 Then Exit Do
                iCount += 1
            Loop Until iCount > 11

            If boNegative = True Then
                dTotal *= -1
            End If

            Return System.Convert.ToDouble(dTotal)
        End Get
    End Property

    Public Property ProhibitCashDrawer() As Boolean
        Get
            Return m_bProhibitCashDrawer
        End Get
        Set(value As Boolean)
            m_bProhibitCashDrawer = value
        End Set
    End Property

    Public Property RemoveAllAdjustments() As Boolean
        Get
            Return m_bRemoveAllAdjustments
        End Get
        Set(value As Boolean)
            m_bRemoveAllAdjustments = value
        End Set
    End Property


    ''' <summary>
    ''' Must run before the amount and flag members give meaningful answers. Most columns use the
    ''' recordset's typed accessors, while several are read from Fields and converted with CType. A
    ''' null or missing value in those CType columns surfaces as a conversion error here.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lMediaNo = dbRec.LongValue("MediaNo")
        m_szDescription = dbRec.StringValue("Description")
        m_eOpensDrawer = CType(dbRec.IntValue("OpensDrawerNo"), FunctionFlags.cBaseFunctionFlags.DrawerFlags)
        m_bEnforceAmountTendered = dbRec.BoolValue("EnforceAmountTendered")
        m_bInhibitPartialTender = dbRec.BoolValue("InhibitPartialTender")
        m_bInhibitOverTender = dbRec.BoolValue("InhibitOverTendering")
        m_iCidTotal = dbRec.IntValue("CIDTotal")
        ' These Fields reads convert the raw column value directly rather than going through the
        ' typed accessors used above.
        m_bAutoReceipt = CType(dbRec.Fields("AutoReceiptPrint"), Boolean)
        m_bPrintSigStrip = CType(dbRec.Fields("PrintExtraWithSigStrip"), Boolean)
        m_lMediaType = CType(CType(dbRec.Fields("MediaType"), Integer), eNumMediaTypes)
        m_bOtherCurrency = CType(dbRec.Fields("OtherCurrency"), Boolean)
        m_szOtherCurrencyType = dbRec.StringValue("OtherCurrencyType")

        m_dExchRate = dbRec.DoubleValue("ExchRate")
        m_szCurrencySymbol = dbRec.StringValue("CurrencySymbol")
        m_dtExchUpdateDate = dbRec.DateValue("ExchUpdateDate")
        m_lChangeMedia = CType(dbRec.Fields("ChangeMediaNo"), Long)
        m_bPrintOnBill = CType(dbRec.Fields("PrintOnBills"), Boolean)
        m_bDontShowInCashDec = CType(dbRec.Fields("DontShowInCashDec"), Boolean)
        m_bNoChangeGiven = CType(dbRec.Fields("NoChangeGiven"), Boolean)
        m_bAllowZeroBalanceSale = CType(dbRec.Fields("AllowZeroBalanceSale"), Boolean)
        m_dDrawerLiftValue = CType(dbRec.Fields("DrawerLiftValue"), Double)

        m_bEnforceCashDec = CType(dbRec.Fields("EnforceCashDec"), Boolean)
        m_bPrePayMedia = dbRec.BoolValue("PrePayMedia")
        ' Assigned through the ReceiptCopies property rather than the field; the setter stores the
        ' value unchanged.
        ReceiptCopies = dbRec.IntValue("ReceiptCopies")
        m_dMinTenderValue = CDec(dbRec.DoubleValue("MinTenderValue"))
        m_lFlags2 = dbRec.LongValue("Flags2")

        m_dMaxTenderValue = CDec(dbRec.DoubleValue("MaxTenderValue"))
        m_lRoomChargeCode = dbRec.LongValue("RoomChargeCode")

        ' The stored integer is cast without a check. An unknown value is kept as it is, and
        ' HandleRounding then treats it as no rounding.
        m_eMediaRounding = CType(dbRec.LongValue("MediaRounding"), eNumMediaRounding)
        m_eLiveStoreMediaMapping = CType(dbRec.LongValue("LiveStoreMediaMapping"), eLiveStoreMedias)
        m_dMediaQtyFactor = dbRec.DoubleValue("QtyFactor")

        m_eRefundType = CType(dbRec.IntValue("RefundType"), enumRefundUsage)
        m_eOvertenderingType = CType(dbRec.IntValue("OverTenderingType"), enumOvertendering)

        m_lMandatoryAdjustment = dbRec.LongValue("MandatoryAdjustment")
        m_lPromptGroup = dbRec.IntValue("PromptGroup")
        m_iPromptForConfirmTrackType = dbRec.IntValue("PromptTrackType")

        ' The Flags2 value is unpacked into several Boolean fields in one call. The arguments are
        ' matched by position, so moving one makes a different field receive that output; the
        ' literal False arguments fill positions that no field keeps.
        cRecordset.ConvertDecimalToFlag(m_lFlags2, m_bNoLoyaltyPoints, m_bNoVatOnReceipt, False, m_bNoEftDeviceSelection, m_bNoMoveOnSplitBill,
            m_bWebOrderMedia, m_bNotAllowedWithDepositReceived, m_bNotAllowedWithLedgerSettlements,
             m_bDontShowInCashLift, m_bAutoPopulateCashDeclaration, m_bZeroBalanceOnly, m_bProhibitCashDrawer,
            m_bRemoveAllAdjustments, False, False, False)
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies every field. All of them are value types or strings, so changing the
    ''' copy's settings never affects the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return CType(Me.MemberwiseClone, cMediaRec)
    End Function
End Class
