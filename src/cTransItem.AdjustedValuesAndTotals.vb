' Holds the per-line state of a cTransItem and works out the figures that depend on its adjustment
' and media links. AddAdjustmentLink merges incoming adjustment totals into m_CollAdjustMentKeys,
' one entry per szKey. AdjustedQty, AdjustedValue, Discount, ServiceCharge, AdjustedValueForTax
' and GetAdjustedValue then add up the entries not flagged bCorrected, on top of the base quantity
' or value. GetRoomPostTotals packages those results for posting. AdjustedValue(Boolean) and the
' Clear methods check m_CollAdjustMentKeys for Nothing, but the other readers iterate it directly,
' so it must exist before they are called.
Imports EposDatabase.FunctionFlags.cRedeemWebVoucher

Partial Public Class cTransItem
    Implements ICloneable, System.Collections.IComparer

    ''' <summary>
    ''' Like the other string properties here, the getter turns a Nothing backing field into
    ''' String.Empty, so callers can test Length without a null check; the setter stores whatever it
    ''' is given, including Nothing.
    ''' </summary>
    Public Property PepperRewardID As String
        Get
            If m_szPepperRewardID Is Nothing Then Return String.Empty
            Return m_szPepperRewardID
        End Get
        Set(value As String)
            m_szPepperRewardID = value
        End Set
    End Property

    Public Property EmployeeRewardID As String
        Get
            If m_szEmployeeRewardID Is Nothing Then Return String.Empty
            Return m_szEmployeeRewardID
        End Get
        Set(value As String)
            m_szEmployeeRewardID = value
        End Set
    End Property

    Public Property StringData2 As String
        Get
            If m_szStringData2 Is Nothing Then Return String.Empty
            Return m_szStringData2
        End Get
        Set(value As String)
            m_szStringData2 = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the string properties, this getter has no fallback and returns Nothing when no
    ''' document reference has been set.
    ''' </summary>
    Public Property FiscalDocRef As cDocumentReference
        Get
            Return m_objFiscalDocRef
        End Get
        Set(value As cDocumentReference)
            m_objFiscalDocRef = value
        End Set
    End Property

    Public Property PointsDescription As String
        Get
            If m_szPointsDescrition Is Nothing Then Return String.Empty
            Return m_szPointsDescrition
        End Get
        Set(ByVal Value As String)
            m_szPointsDescrition = Value
        End Set
    End Property

    Public Property ValueDescription As String
        Get
            If m_szValueDescription Is Nothing Then Return String.Empty
            Return m_szValueDescription
        End Get
        Set(ByVal Value As String)
            m_szValueDescription = Value
        End Set
    End Property

    Public Property WebSalesItem As Boolean
        Get
            Return m_bWebSalesItem
        End Get
        Set(value As Boolean)
            m_bWebSalesItem = value
        End Set
    End Property

    Public Property OutStandingAmount As Double
        Get
            Return m_dOutStandingAmount
        End Get
        Set(value As Double)
            m_dOutStandingAmount = value
        End Set
    End Property

    Public Property TransactionRef As String
        Get
            If m_szTransactionRef Is Nothing Then Return String.Empty
            Return m_szTransactionRef
        End Get
        Set(value As String)
            m_szTransactionRef = value
        End Set
    End Property

    Public Property OtherCurrencyCode As String
        Get
            If m_szOtherCurrencyCode Is Nothing Then Return String.Empty
            Return m_szOtherCurrencyCode
        End Get
        Set(ByVal Value As String)
            m_szOtherCurrencyCode = Value
        End Set
    End Property

    Public Property EFTToken As String
        Get
            If m_szEFTToken Is Nothing Then Return String.Empty
            Return m_szEFTToken
        End Get
        Set(value As String)
            m_szEFTToken = value
        End Set
    End Property

    Public Property LoyaltyBonusPoints As Integer
        Get
            Return m_iLoyaltyBonusPoints
        End Get
        Set(value As Integer)
            m_iLoyaltyBonusPoints = value
        End Set
    End Property

    Public Property LoyaltyMinRedemption As Integer
        Get
            Return m_iLoyaltyMinRedemption
        End Get
        Set(value As Integer)
            m_iLoyaltyMinRedemption = value
        End Set
    End Property

    Public Property LoyaltyPointValue As Double
        Get
            Return m_dLoyaltyPointValue
        End Get
        Set(value As Double)
            m_dLoyaltyPointValue = value
        End Set
    End Property

    Public Property PrimaryGroup As Integer
        Get
            Return m_iPrimaryGroup
        End Get
        Set(value As Integer)
            m_iPrimaryGroup = value
        End Set
    End Property

    Public Property QSRCourseNo As Integer
        Get
            Return m_iQSRCourseNo
        End Get
        Set(value As Integer)
            m_iQSRCourseNo = value
        End Set
    End Property

    Public Property KVDocSeqNo As Long
        Get
            Return m_lKVDocSeqNo
        End Get
        Set(value As Long)
            m_lKVDocSeqNo = value
        End Set
    End Property

    Public Property KVDocID As Long
        Get
            Return m_lKVDocID
        End Get
        Set(value As Long)
            m_lKVDocID = value
        End Set
    End Property

    Public Property QSRCheckNo As Integer
        Get
            Return m_iQSRCheckNo
        End Get
        Set(value As Integer)
            m_iQSRCheckNo = value
        End Set
    End Property

    Public Property TaxTotalAddOn As Double
        Get
            Return m_dTaxTotalAddOn
        End Get
        Set(value As Double)
            m_dTaxTotalAddOn = value
        End Set
    End Property

    Public Property TaxTotalNonAddOn As Double
        Get
            Return m_dTaxTotalNonAddOn
        End Get
        Set(value As Double)
            m_dTaxTotalNonAddOn = value
        End Set
    End Property

    Public Property MediaRestriction As Long
        Get
            Return m_lMediaRestriction
        End Get
        Set(value As Long)
            m_lMediaRestriction = value
        End Set
    End Property

    ''' <summary>
    ''' The property name and its backing field differ, but both refer to the same single value.
    ''' </summary>
    Public Property CIDType As Integer
        Get
            Return m_iCIDNumber
        End Get
        Set(value As Integer)
            m_iCIDNumber = value
        End Set
    End Property

    Public Property ReceiptCopies As Integer
        Get
            Return m_iReceiptCopies
        End Get
        Set(value As Integer)
            m_iReceiptCopies = value
        End Set
    End Property

    Public Property ChangeValue As Double

        Get
            Return m_dChangeValue
        End Get
        Set(value As Double)
            m_dChangeValue = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is read and written as an Integer through this property.
    ''' </summary>
    Public Property SalesGroup As Integer
        Get
            Return m_lSalesGroup
        End Get
        Set(value As Integer)
            m_lSalesGroup = value
        End Set
    End Property

    Public Property PassCode As String
        Get
            If m_szPassCode Is Nothing Then Return String.Empty
            Return m_szPassCode
        End Get
        Set(value As String)
            m_szPassCode = value
        End Set
    End Property

    Public Property PassPhrase As String
        Get
            If m_szPassPhrase Is Nothing Then Return String.Empty
            Return m_szPassPhrase
        End Get
        Set(value As String)
            m_szPassPhrase = value
        End Set
    End Property

    Public Property ManualCardEntry As Boolean
        Get
            Return m_bManualCardEntry
        End Get
        Set(value As Boolean)
            m_bManualCardEntry = value
        End Set
    End Property

    Public Property PlayLinkGroup As Integer
        Get
            Return m_iPlayLinkGroup
        End Get
        Set(value As Integer)
            m_iPlayLinkGroup = value
        End Set
    End Property

    Public Property PlayLinkBookingRef As Long
        Get
            Return m_lPlayLinkBookingRef
        End Get
        Set(value As Long)
            ' Assigning only on change gives the same stored value as a plain assignment.
            If m_lPlayLinkBookingRef <> value Then
                m_lPlayLinkBookingRef = value
            End If
        End Set
    End Property

    Public Property KroyPrinted As Boolean
        Get
            Return m_bKroyPrinted
        End Get
        Set(value As Boolean)
            m_bKroyPrinted = value
        End Set
    End Property

    Public Property Offset() As Long
        Get
            Return m_lOffset
        End Get
        Set(ByVal Value As Long)
            m_lOffset = Value
        End Set
    End Property

    Public Property CustomerNo As Long
        Get
            Return m_lCustomerNo
        End Get
        Set(value As Long)
            m_lCustomerNo = value
        End Set
    End Property

    Public Property QSRItemType As Integer
        Get
            Return m_iQSRItemType
        End Get
        Set(value As Integer)
            m_iQSRItemType = value
        End Set
    End Property

    ''' <summary>
    ''' Empties the adjustment collection but keeps the object, so AddAdjustmentLink and the readers
    ''' below keep working afterwards; when the collection is Nothing, the call does nothing.
    ''' </summary>
    Public Sub ClearAdjustmentLinks()

        If Not m_CollAdjustMentKeys Is Nothing Then
            m_CollAdjustMentKeys.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Clears the media links that MediaPortionValue sums; when the collection is Nothing, the call
    ''' does nothing.
    ''' </summary>
    Public Sub ClearMediaLinks()
        If Not m_CollMediaKeys Is Nothing Then
            m_CollMediaKeys.Clear()
        End If
    End Sub


    ''' <summary>
    ''' Merges objTotal into the stored entry that has the same szKey, creating that entry the first
    ''' time the key is seen, and returns the stored entry rather than objTotal. Example: two calls
    ''' with key "A" and dValue -1.10 then -0.20 leave one entry holding -1.3.
    ''' </summary>
    Public Function AddAdjustmentLink(ByVal objTotal As cAdjustmentTotal, ByVal objPluItem As cTransItem, ByVal objTrans As cTransaction) As cAdjustmentTotal

        If objTotal.PluDiscLineGUID.Length > 0 Then
        Else
            If Me.LineType <> eLineTypes.eTranDiscount Then
            End If
        End If


        Dim objRVal As cAdjustmentTotal

        ' For an existing key, the identifying fields (PLU number, priority, flags, line key,
        ' GUID) stay as first recorded, and only the amounts below accumulate.
        If Me.m_CollAdjustMentKeys.Contains(objTotal.szKey) Then
            objRVal = DirectCast(m_CollAdjustMentKeys.Item(objTotal.szKey), cAdjustmentTotal)
            '-----------------------------------------------------
            If (objPluItem IsNot Nothing) AndAlso (objRVal.lPluNo <> objPluItem.Offset) Then
                'Should never happen !
            End If
        Else
            ' A fresh entry copies objTotal's identifying fields instead of storing objTotal
            ' itself, so the caller's object stays separate from what this item holds. When
            ' objPluItem is given, its Offset replaces objTotal.lPluNo.
            objRVal = New cAdjustmentTotal
            objRVal.szKey = objTotal.szKey
            objRVal.lPluNo = objTotal.lPluNo
            If (objPluItem IsNot Nothing) Then
                Dim lOrig As Long = objPluItem.Offset
                Dim lNew As Long = objRVal.lPluNo
                objRVal.lPluNo = objPluItem.Offset
            End If
            objRVal.bServiceCharge = objTotal.bServiceCharge
            objRVal.lAdjustMentNo = objTotal.lAdjustMentNo
            objRVal.lPriority = objTotal.lPriority
            objRVal.bIgnoreTax = objTotal.bIgnoreTax
            objRVal.lLineKey = objTotal.lLineKey
            objRVal.PluDiscLineGUID = objTotal.PluDiscLineGUID
            m_CollAdjustMentKeys.AddItem(objTotal.szKey, objRVal)
        End If

        '----------------------------------------------------------------'

        objRVal.iUseItemQty += objTotal.iUseItemQty

        ' Quantities and points are added raw, while each money field is passed through
        ' FormatDouble after every addition, so rounding noise does not build up across many
        ' merges.
        objRVal.iQty += objTotal.iQty
        objRVal.dValue = FormatDouble(objRVal.dValue + objTotal.dValue)
        objRVal.dExtraCharge = FormatDouble(objRVal.dExtraCharge + objTotal.dExtraCharge)
        objRVal.dValueAtTimeOfAdjustment = FormatDouble(objRVal.dValueAtTimeOfAdjustment + objTotal.dValueAtTimeOfAdjustment)
        objRVal.dPoints += objTotal.dPoints

        Return objRVal


    End Function

    ''' <summary>
    ''' Net quantity is the base quantity, made negative for a refund, plus the quantities of all
    ''' uncorrected adjustments. Example: m_iQty 3, refunded, one uncorrected adjustment of -1 and
    ''' one corrected one of -2 gives -3 + -1 = -4.
    ''' </summary>
    Public Function AdjustedQty() As Integer

        Dim iAdjustMentQty As Integer = 0
        Dim iBaseQty As Integer = m_iQty
        For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
            If objTotal.bCorrected = False Then
                iAdjustMentQty += objTotal.iQty
            End If
        Next
        If Refunded = True Then iBaseQty *= -1
        Return iBaseQty + iAdjustMentQty

    End Function

    ''' <summary>
    ''' Same as AdjustedQty, but adjustments can be filtered by priority. Example: with iPriority 5
    ''' and only bIgnoreLower set, priorities 5 and 7 count and 3 does not. With both flags set,
    ''' only entries of priority exactly 5 count.
    ''' </summary>
    Public Function AdjustedQtyWithPriorty(ByVal iPriority As Integer, ByVal bIgnoreLower As Boolean, ByVal bIgnoreHigher As Boolean) As Integer

        Dim iAdjustMentQty As Integer = 0
        Dim iBaseQty As Integer = m_iQty
        Dim bIncAdjust As Boolean

        For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
            If objTotal.bCorrected = False Then

                bIncAdjust = True
                If bIgnoreLower = True Then
                    If objTotal.lPriority < iPriority Then bIncAdjust = False
                End If
                If bIgnoreHigher = True Then
                    If objTotal.lPriority > iPriority Then bIncAdjust = False
                End If
                If bIncAdjust = True Then
                    iAdjustMentQty += objTotal.iQty
                End If
            End If
        Next
        If Refunded = True Then iBaseQty *= -1
        Return iBaseQty + iAdjustMentQty

    End Function


    ''' <summary>
    ''' A temporary quantity that is only stored here; nothing in this partial class reads it.
    ''' </summary>
    Public Property QtyToAdjust() As Integer
        Get
            Return m_iTempAdjustQty
        End Get
        Set(ByVal Value As Integer)
            m_iTempAdjustQty = Value
        End Set
    End Property


    ''' <summary>
    ''' Adds up the values of the media links whose media line objTrans.FindItem can still find and
    ''' that is not error corrected. Links whose line has gone are skipped silently, and each
    ''' addition is rounded through FormatDouble.
    ''' </summary>
    Public Function MediaPortionValue(ByVal objTrans As cTransaction) As Decimal

        Dim dTotal As Double = 0.0
        If Not m_CollMediaKeys Is Nothing Then
            For Each objM As cMediaTotal In m_CollMediaKeys.Items
                Dim objMediaItem As cTransItem = objTrans.FindItem(objM.m_szMediaLineKey)
                If Not objMediaItem Is Nothing Then
                    If Not objMediaItem.ErrorCorrected Then
                        dTotal = FormatDouble(dTotal + objM.m_dValue)
                    Else
                        'Error corrected
                    End If
                End If
            Next
        End If
        Return dTotal
    End Function

    ''' <summary>
    ''' Result of GetAdjustedValue. m_dDiscount plus m_dServiceCharge equals the total of all
    ''' uncorrected adjustment values folded into m_dAdjustedTotal.
    ''' </summary>
    Public Class cGetAdjustedValueResult
        Public m_dAdjustedTotal As Decimal
        Public m_dDiscount As Decimal
        Public m_dServiceCharge As Decimal
    End Class

    ''' <summary>
    ''' Sorts each uncorrected adjustment into either the service-charge or the discount bucket,
    ''' then adds all of them to the base value. Example: m_dValue 10, comp value 2 with CompCode 1,
    ''' a discount of -1 and a service charge of 0.5. With bIncComps True the total is 8 - 0.5 =
    ''' 7.5, with False it is 9.5; either way the discount is -1 and the service charge 0.5.
    ''' </summary>
    Public Function GetAdjustedValue(ByVal bIncComps As Boolean) As cGetAdjustedValueResult

        Dim objRval As New cGetAdjustedValueResult

        Dim dTotal As Double = 0.0
        For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
            If objTotal.bCorrected = False Then
                dTotal = FormatDouble(dTotal + objTotal.dValue)
                If objTotal.bServiceCharge = True Then
                    objRval.m_dServiceCharge = FormatDouble(objRval.m_dServiceCharge + objTotal.dValue)
                Else
                    objRval.m_dDiscount = FormatDouble(objRval.m_dDiscount + objTotal.dValue)
                End If
            End If
        Next
        ' TotalValue takes off the comp value only when CompCode is positive, while m_dValue is
        ' the raw line value; FormatDecimal then trims the trailing digits.
        If bIncComps = True Then
            objRval.m_dAdjustedTotal = FormatDecimal(Me.TotalValue + dTotal)
        Else
            objRval.m_dAdjustedTotal = FormatDecimal(Me.m_dValue + dTotal)
        End If

        Return objRval


    End Function

    ''' <summary>
    ''' Sums only the uncorrected adjustments flagged as service charge, so the value matches
    ''' GetAdjustedValue's m_dServiceCharge.
    ''' </summary>
    ReadOnly Property ServiceCharge() As Decimal
        Get
            Dim dTotal As Double = 0.0
            For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                If objTotal.bCorrected = False Then
                    If objTotal.bServiceCharge = True Then
                        dTotal = FormatDouble(dTotal + objTotal.dValue)
                    End If
                End If
            Next
            Return dTotal
        End Get
    End Property

    ''' <summary>
    ''' With bIncServiceCharge True, every uncorrected adjustment is counted, service charges
    ''' included. With False, service-charge entries are left out, matching GetAdjustedValue's
    ''' m_dDiscount.
    ''' </summary>
    Public Function Discount(ByVal bIncServiceCharge As Boolean) As Decimal
        Dim dTotal As Double = 0.0
        For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
            If objTotal.bCorrected = False Then
                Dim bDisc As Boolean = True
                If (bIncServiceCharge = False) AndAlso (objTotal.bServiceCharge = True) Then
                    bDisc = False
                End If
                If bDisc = True Then
                    dTotal = FormatDouble(dTotal + objTotal.dValue)
                End If
            End If
        Next
        Return dTotal
    End Function

    ''' <summary>
    ''' Filters only on voucher system, so a matching service-charge entry is counted here too.
    ''' </summary>
    Public Function Discount(ByVal eVoucherSystem As enumVoucherSystem) As Decimal
        Dim dTotal As Double = 0.0
        For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
            If objTotal.bCorrected = False Then
                If objTotal.eVoucherSystem = eVoucherSystem Then
                    dTotal = FormatDouble(dTotal + objTotal.dValue)
                End If
            End If
        Next
        Return dTotal
    End Function

    ''' <summary>
    ''' The copy comes entirely from cUtilities.SerializeCopy filling objRval, which starts as
    ''' Nothing.
    ''' </summary>
    Public Function CreateCopy() As cTransItem
        Dim objRval As cTransItem = Nothing
        cUtilities.SerializeCopy(Me, objRval)
        Return objRval
    End Function

    ''' <summary>
    ''' Returns 0, not the base value, when the adjustment collection is Nothing. Unlike
    ''' GetAdjustedValue, the final sum is not passed through FormatDecimal.
    ''' </summary>
    Public Function AdjustedValue(ByVal bIncComps As Boolean) As Decimal
        Dim dTotal As Double = 0.0
        Dim dVal As Decimal = 0
        If Not m_CollAdjustMentKeys Is Nothing Then
            For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                If objTotal.bCorrected = False Then
                    dTotal = FormatDouble(dTotal + objTotal.dValue)
                Else
                    'Corrected
                End If
            Next
            If bIncComps = True Then
                dVal = TotalValue + dTotal
            Else
                dVal = m_dValue + dTotal
            End If
        End If
        Return dVal
    End Function

    ''' <summary>
    ''' A positive lExculdeAdjustment counts only the entries whose lAdjustMentNo equals it, while 0
    ''' or less counts them all. Example: base 10, entry 4 worth -1 and entry 6 worth -2; passing 4
    ''' gives 9, passing 0 gives 7.
    ''' </summary>
    Public Function AdjustedValue(ByVal lExculdeAdjustment As Long, ByVal bIncComps As Boolean) As Decimal
        Dim dTotal As Double = 0.0
        Dim bAddTotal As Boolean
        For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
            If objTotal.bCorrected = False Then
                bAddTotal = True
                If lExculdeAdjustment > 0 Then
                    If lExculdeAdjustment <> objTotal.lAdjustMentNo Then bAddTotal = False
                End If
                If bAddTotal = True Then
                    dTotal = FormatDouble(dTotal + objTotal.dValue)
                End If
            Else
                'Corrected
            End If
        Next
        Dim dVal As Decimal
        If bIncComps = True Then
            dVal = TotalValue + dTotal
        Else
            dVal = m_dValue + dTotal
        End If
        Return dVal

    End Function

    ''' <summary>
    ''' Leaves out the adjustments flagged bIgnoreTax and always starts from TotalValue, so any comp
    ''' value has already been taken off.
    ''' </summary>
    ReadOnly Property AdjustedValueForTax() As Decimal
        Get
            Dim dTotal As Double = 0.0
            For Each objTotal As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                If objTotal.bCorrected = False Then
                    If objTotal.bIgnoreTax = False Then
                        dTotal = FormatDouble(dTotal + objTotal.dValue)
                    End If
                End If
            Next
            Return TotalValue + dTotal
        End Get
    End Property

    ''' <summary>
    ''' Rounds away binary noise from repeated additions, as cUtilities.FormatDouble does.
    ''' </summary>
    Private Function FormatDouble(ByVal dVal As Double) As Double
        Return cUtilities.FormatDouble(dVal)
    End Function

    ''' <summary>
    ''' Writes the value with up to 15 decimal places and no trailing zeros, then parses it back, so
    ''' 7.50 comes back as 7.5. Both ToString and CDec use the current culture, so the round trip
    ''' matches. If parsing fails, the input is returned unchanged.
    ''' </summary>
    Private Function FormatDecimal(ByVal dVal As Decimal) As Decimal

        Dim dRval As Decimal = 0.0

        Dim szVal As String = dVal.ToString("#0.###############")
        Try
            dRval = CDec(szVal)
        Catch ex As Exception
            dRval = dVal
        End Try
        Return dRval

    End Function

    ''' <summary>
    ''' For a corrected line with an ECR record, stamps the correction details. The business date
    ''' uses unpadded day and month (day 5, month 3 give "5/3/" then the year), while the time stamp
    ''' pads to two digits ("05/03/"). A line that is not corrected has every correction field
    ''' cleared whatever objThisEcr is. A corrected line with Nothing is left untouched.
    ''' </summary>
    Public Sub SetCorrectedDetails(ByVal objThisEcr As cECRRec)

        If Me.CorrectedStatus <> cTransItem.eCorrectionType.eNotCorrected Then
            If Not objThisEcr Is Nothing Then
                Dim lEcrNo As Integer = objThisEcr.EcrNo
                Me.BusDateCorrected = objThisEcr.BusinessDate.Day & "/" & objThisEcr.BusinessDate.Month & "/" & objThisEcr.BusinessDate.Year
                Me.EcrCorrectedItem = objThisEcr.EcrNo
                Dim dtNow As Date = Date.Now
                Me.TimeCorrected = dtNow.Day.ToString.PadLeft(2, "0"c) & "/" & dtNow.Month.ToString.PadLeft(2, "0"c) & "/" & dtNow.Year & " " & dtNow.Hour.ToString.PadLeft(2, "0"c) & ":" & dtNow.Minute.ToString.PadLeft(2, "0"c) & ":" & dtNow.Second.ToString.PadLeft(2, "0"c)
            End If
        Else
            Me.ErrorCorrectReason = 0
            Me.ClerkCorrectedItem = 0
            Me.BusDateCorrected = String.Empty
            Me.EcrCorrectedItem = 0
            Me.TimeCorrected = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Sale-side counterpart of SetCorrectedDetails, using the same unpadded date layout. With
    ''' Nothing, the existing sale details stay as they are.
    ''' </summary>
    Public Sub SetEcrDetails(ByVal objThisEcr As cECRRec)

        If Not objThisEcr Is Nothing Then
            Dim lEcrNo As Integer = objThisEcr.EcrNo
            Me.EcrLocationSoldAt = objThisEcr.EcrLocation
            Me.EcrSoldItem = objThisEcr.EcrNo
            Me.BusDateSold = objThisEcr.BusinessDate.Day & "/" & objThisEcr.BusinessDate.Month & "/" & objThisEcr.BusinessDate.Year
        End If

    End Sub

    Public Property PreSalesDetID As Long
        Get
            Return m_lPreSalesDetID
        End Get

        Set(value As Long)
            m_lPreSalesDetID = value
        End Set
    End Property

    Public Property AddSource As eAddSource
        Get
            Return m_eAddSource
        End Get
        Set(value As eAddSource)
            m_eAddSource = value
        End Set
    End Property

    Public Property VerifyResult As eVerifyResult
        Get
            Return m_eVerifyResult
        End Get
        Set(value As eVerifyResult)
            m_eVerifyResult = value
        End Set
    End Property

    Public Property VerifyMethod As eVerifyMethod
        Get
            Return m_eVerifyMethod
        End Get
        Set(value As eVerifyMethod)
            m_eVerifyMethod = value
        End Set
    End Property

    Public Property LineType() As eLineTypes
        Get
            Return m_eType
        End Get
        Set(ByVal Value As eLineTypes)
            m_eType = Value
        End Set
    End Property

    Public Property SubTotalAtTime As Double
        Get
            Return m_dSubTotalAtTime
        End Get
        Set(value As Double)
            m_dSubTotalAtTime = value
        End Set
    End Property


    Public Property CompulsoryCovers As Boolean
        Get
            Return m_bCompulsoryCovers
        End Get
        Set(value As Boolean)
            m_bCompulsoryCovers = value
        End Set
    End Property

    Public Property NoLoyaltyPointsOnItem As Boolean
        Get
            Return m_bNoLoyaltyPointsOnItem
        End Get
        Set(value As Boolean)
            m_bNoLoyaltyPointsOnItem = value
        End Set
    End Property

    Public Property CommitToSalesTotalsAtFinal As Boolean
        Get
            Return m_bCommitToSalesTotalsAtFinal
        End Get
        Set(value As Boolean)
            m_bCommitToSalesTotalsAtFinal = value
        End Set
    End Property

    ReadOnly Property XMLFriendlyDescription() As String
        Get
            ' Reading this property cleans a copy of m_szDescription. Description keeps the
            ' original text.
            If m_szDescription Is Nothing Then m_szDescription = String.Empty
            Dim szDesc As String = m_szDescription
            If szDesc.Length > 0 Then
                ' The ampersand must be replaced first, because code 38 falls in the first range
                ' removed below and would otherwise just vanish. Example: "Fish & Chips!" becomes
                ' "Fish  And  Chips".
                szDesc = szDesc.Replace("&", " And ")
                ' These four ranges cover the ASCII punctuation and symbol characters, so letters,
                ' digits and spaces survive.
                For i As Integer = 33 To 47
                    szDesc = szDesc.Replace(CStr(Chr(i)), "")
                Next
                For i As Integer = 58 To 64
                    szDesc = szDesc.Replace(CStr(Chr(i)), "")
                Next
                For i As Integer = 91 To 96
                    szDesc = szDesc.Replace(CStr(Chr(i)), "")
                Next
                For i As Integer = 123 To 127
                    szDesc = szDesc.Replace(CStr(Chr(i)), "")
                Next
            End If
            Return szDesc
        End Get
    End Property

    ''' <summary>
    ''' Builds the room-post figures for this line. The tax totals and offset are set in every case.
    ''' Which value is posted depends on bPostNonRooms and the line type.
    ''' </summary>
    Public Function GetRoomPostTotals(ByVal bPostNonRooms As Boolean) As cRoomPostTotals

        Dim objRVal As New cRoomPostTotals
        objRVal.eLineType = LineType
        Dim result As cTransItem.cGetAdjustedValueResult = Nothing

        result = Me.GetAdjustedValue(True)
        objRVal.dNonAddOnTaxTotal = Me.TotalTax_NonAddOn
        objRVal.dAddOnTaxTotal = Me.TotalTax_AddOn
        objRVal.lOffset = Me.Offset
        If bPostNonRooms = True Then
            Select Case LineType
                ' Media-like lines post only what is not yet room-posted. Example: MediaBaseValue
                ' 50 with RoomPostedValue 20 posts 30; once all 50 is posted the result is 0 and
                ' bAddLine is turned off.
                Case cTransItem.eLineTypes.eMedia
                    objRVal.bAddLine = True
                    objRVal.dPostVal = Me.MediaBaseValue - Me.RoomPostedValue
                    objRVal.dAdjustedVal = Me.MediaBaseValue - Me.RoomPostedValue
                    objRVal.bIsMediaType = True
                    If objRVal.dPostVal = Decimal.Zero Then
                        objRVal.bAddLine = False
                    End If
                ' No-change-given, change and sales-rounding lines are reported as eMedia with
                ' IsChange set, so the caller treats them as media that represents change.
                Case cTransItem.eLineTypes.eNoChangeGiven
                    objRVal.bAddLine = True
                    objRVal.dPostVal = Me.MediaBaseValue - Me.RoomPostedValue
                    objRVal.dAdjustedVal = Me.MediaBaseValue - Me.RoomPostedValue
                    objRVal.bIsMediaType = True
                    objRVal.IsChange = True
                    objRVal.eLineType = eLineTypes.eMedia
                    If objRVal.dPostVal = Decimal.Zero Then
                        objRVal.bAddLine = False
                    End If
                Case cTransItem.eLineTypes.eChangeLine
                    objRVal.bAddLine = True
                    objRVal.dPostVal = Me.MediaBaseValue - Me.RoomPostedValue
                    objRVal.dAdjustedVal = Me.MediaBaseValue - Me.RoomPostedValue
                    objRVal.bIsMediaType = True
                    objRVal.IsChange = True
                    objRVal.eLineType = eLineTypes.eMedia
                    If objRVal.dPostVal = Decimal.Zero Then
                        objRVal.bAddLine = False
                    End If
                Case cTransItem.eLineTypes.eSalesRoundingLine
                    objRVal.bAddLine = True
                    objRVal.dPostVal = Me.MediaBaseValue - Me.RoomPostedValue
                    objRVal.dAdjustedVal = Me.MediaBaseValue - Me.RoomPostedValue
                    objRVal.bIsMediaType = True
                    objRVal.eLineType = eLineTypes.eMedia
                    objRVal.IsChange = True
                    If objRVal.dPostVal = Decimal.Zero Then
                        objRVal.bAddLine = False
                    End If
                ' Every other line type, and every line when bPostNonRooms is False, posts
                ' TotalValue and takes the discount and service breakdown from
                ' GetAdjustedValue(True); bAddLine follows AddToSubTotal.
                Case Else
                    objRVal.bAddLine = Me.AddToSubTotal
                    objRVal.dPostVal = Me.TotalValue
                    objRVal.dAdjustedVal = result.m_dAdjustedTotal
                    objRVal.dDiscountTotal = result.m_dDiscount
                    objRVal.dServiceTotal = result.m_dServiceCharge
            End Select
        Else
            objRVal.bAddLine = Me.AddToSubTotal
            objRVal.dPostVal = Me.TotalValue
            objRVal.dAdjustedVal = result.m_dAdjustedTotal
            objRVal.dDiscountTotal = result.m_dDiscount
            objRVal.dServiceTotal = result.m_dServiceCharge
        End If

        Return objRVal

    End Function

    Public Property Description As String
        Get
            If m_szDescription Is Nothing Then m_szDescription = String.Empty
            Return m_szDescription
        End Get
        Set(value As String)
            m_szDescription = value
        End Set
    End Property

    ''' <summary>
    ''' The "PLU n" placeholder is compared without regard to case against this line's Offset and,
    ''' once matched, is cleared permanently in the field. Example: Offset 123 and text "plu 123"
    ''' make the field empty.
    ''' </summary>
    Public Property SecondaryDesc As String
        Get
            If m_szSecondaryDesc Is Nothing Then
                Return String.Empty
            Else
                If m_szSecondaryDesc.ToUpper = "PLU " & m_lOffset.ToString Then
                    m_szSecondaryDesc = String.Empty
                End If
                Return m_szSecondaryDesc
            End If
        End Get
        Set(value As String)
            m_szSecondaryDesc = value
        End Set
    End Property


    ''' <summary>
    ''' Same placeholder rule as SecondaryDesc: a "PLU n" value matching Offset is cleared for good
    ''' on the first read.
    ''' </summary>
    Public Property ReceiptDescription As String
        Get
            If m_szReceiptDescription Is Nothing Then
                Return String.Empty
            Else
                If m_szReceiptDescription.ToUpper = "PLU " & m_lOffset.ToString Then
                    m_szReceiptDescription = String.Empty
                End If
                Return m_szReceiptDescription
            End If
        End Get
        Set(value As String)
            m_szReceiptDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the raw m_szDescription field when the kitchen text is Nothing or empty. That
    ''' fallback can itself be Nothing, because it bypasses the Description getter.
    ''' </summary>
    Public Property KPDescription() As String
        Get
            If m_szKPDescription Is Nothing Then
                Return m_szDescription
            Else
                If m_szKPDescription.Length < 1 Then
                    Return m_szDescription
                Else
                    Return m_szKPDescription
                End If
            End If
        End Get
        Set(ByVal Value As String)
            m_szKPDescription = Value
        End Set
    End Property

    Public Property ItemPrice As Double
        Get
            Return m_dItemPrice
        End Get
        Set(value As Double)
            m_dItemPrice = value
        End Set
    End Property


    ''' <summary>
    ''' Takes both quantities down with no lower limit, so they can go negative.
    ''' </summary>
    Public Sub ReduceQty(ByVal lQty As Integer, ByVal dStockQty As Double)
        m_iQty -= lQty
        m_dStockQty -= dStockQty
    End Sub

    Public Property PrintGroupModified As Boolean
        Get
            Return m_bPrintGroupModified
        End Get
        Set(value As Boolean)
            m_bPrintGroupModified = value
        End Set
    End Property

    ''' <summary>
    ''' Compares the signed current quantity, negated when error corrected, with the last quantity
    ''' sent. Example: Quantity 2 with 2 last sent gives False. Once error corrected, -2 against 2
    ''' gives True. Corrected with 0 last sent returns False early.
    ''' </summary>
    ReadOnly Property NeedKitchenBrainsSend As Boolean
        Get
            If Me.ErrorCorrected = True Then
                If Me.LastSentKitchenBrainQty = 0 Then
                    'Item had been previously error corrected and not printed on anything 
                    'report so do not update it.
                    Return False
                End If
            End If
            Dim iQty As Integer = Me.Quantity
            If Me.ErrorCorrected = True Then iQty *= -1
            If iQty <> Me.LastSentKitchenBrainQty Then
                Return True
            End If
            Return False

        End Get
    End Property

    Public Property LastSentKitchenBrainQty As Integer
        Get
            Return m_iLastSentKitchenBrainQty
        End Get
        Set(value As Integer)
            m_iLastSentKitchenBrainQty = value
        End Set
    End Property

    Public Property Quantity As Integer
        Get
            Return m_iQty
        End Get
        Set(value As Integer)
            m_iQty = value
        End Set
    End Property

    Public Property ValueSentToYOYO As Double
        Get
            Return m_dValueSentToYOYO
        End Get
        Set(value As Double)
            m_dValueSentToYOYO = value
        End Set
    End Property

    ''' <summary>
    ''' Per-unit stock quantity. Example: StockQuantity 3.0 and Quantity 2 give 1.5. When Quantity
    ''' is 0, the whole StockQuantity is returned instead of dividing.
    ''' </summary>
    Public ReadOnly Property StockQtyForOne As Double
        Get
            Dim dRval As Double = StockQuantity
            Try
                If Quantity <> 0 Then dRval = StockQuantity / Quantity
            Catch ex As Exception
            End Try
            Return dRval
        End Get
    End Property


    Public Property TaxNo As Long
        Get
            Return m_lTaxNo
        End Get
        Set(value As Long)
            m_lTaxNo = value
        End Set
    End Property

    Property TransPos() As Integer
        Get
            Return m_iTransPos
        End Get
        Set(ByVal Value As Integer)
            m_iTransPos = Value
        End Set
    End Property

    Public Property TaxGroupNo As Long
        Get
            Return m_lTaxGroupNo
        End Get
        Set(value As Long)
            m_lTaxGroupNo = value
        End Set
    End Property


    Public Property Updated As Boolean
        Get
            Return m_bUpdated
        End Get
        Set(value As Boolean)
            m_bUpdated = value
        End Set
    End Property

    Public Property SeatingArea() As Long
        Get
            Return m_lSeatingArea
        End Get
        Set(ByVal Value As Long)
            m_lSeatingArea = Value
        End Set
    End Property

    Public Property WantNotifications As Boolean
        Get
            Return m_bWantNotifications
        End Get
        Set(value As Boolean)
            m_bWantNotifications = value
        End Set
    End Property

    Public Property StockQuantity As Double
        Get
            Return m_dStockQty
        End Get
        Set(value As Double)
            m_dStockQty = value
        End Set
    End Property

    Public Property IgnoreQtyForReports As Boolean
        Get
            Return m_bIgnoreQtyForReports
        End Get
        Set(value As Boolean)
            m_bIgnoreQtyForReports = value
        End Set
    End Property

    ''' <summary>
    ''' The &amp; operator turns the LineType enum into its underlying number, so the key is that
    ''' number, a colon and the offset. Equal offsets on different line types therefore get
    ''' different keys.
    ''' </summary>
    ReadOnly Property OffsetKey As String
        Get
            Return Me.LineType & ":" & Me.Offset

        End Get
    End Property

    Public Property AdHocCondiment As Boolean
        Get
            Return m_bAdHocCondiment
        End Get
        Set(value As Boolean)
            m_bAdHocCondiment = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes the quantity, stock, value and comp fields and the condiment deduction, but leaves
    ''' the adjustment and media links alone. Clearing CompCode also makes TotalValue equal m_dValue
    ''' again.
    ''' </summary>
    Sub ResetTotals()
        m_iQty = 0
        m_dStockQty = 0
        m_dValue = 0
        m_dSetMenuDeductionValueForCondiment = 0
        m_dCompValue = 0
        m_lCompCode = 0
    End Sub

    ''' <summary>
    ''' Clears only the condiment deduction and keeps the other totals.
    ''' </summary>
    Sub ResetMenuDeductions()
        m_dSetMenuDeductionValueForCondiment = 0
    End Sub

    Public Property SetMenuAdjustments As Decimal
        Get
            Return m_dSetMenuAdjustments
        End Get
        Set(value As Decimal)
            m_dSetMenuAdjustments = value
        End Set
    End Property

    Public Property PreAuthIncrement As Decimal
        Get
            Return m_dPreAuthIncrement
        End Get
        Set(value As Decimal)
            m_dPreAuthIncrement = value
        End Set
    End Property

    ''' <summary>
    ''' The getter takes off m_dCompValue only when CompCode is positive, while the setter writes
    ''' m_dValue alone. A value read back can therefore differ from the one set: setting 10 with
    ''' comp value 2 and CompCode 3 reads back 8.
    ''' </summary>
    Public Property TotalValue As Double
        Get
            Dim dRVal As Decimal = m_dValue
            If CompCode > 0 Then
                dRVal = m_dValue - m_dCompValue
            End If
            Return dRVal
        End Get
        Set(ByVal Value As Double)
            m_dValue = Value
        End Set
    End Property

End Class
