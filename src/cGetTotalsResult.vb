''' <summary>
''' Plain container for the totals worked out for a transaction. Money totals are Decimal, counts
''' and IDs are Long, and the Boolean flags record whether deposit, ledger settlement, paid-in or
''' paid-out lines are present. It carries no serialization attributes.
''' </summary>
Public Class cGetTotalsResult
    Public m_dTotalServiceCharge As Decimal
    Public m_dTotalCharityDonations As Decimal
    Public m_dTotalDiscountsExServiceCharge As Decimal
    Public m_dTotalAddOnTax As Decimal
    Public m_dTotalNonAddOnTax As Decimal
    Public m_dSaleTotal As Decimal
    Public m_lCovers As Long
    Public m_lPluCount As Long
    Public m_lPaidInOutReasonCode As Long
    Public m_eTransactionSalestype As cTransItem.eLineSaleType
    Public m_lMainMedia As Long
    Public m_lChangeMedia As Long
    Public m_dTotalTakings As Decimal
    Public m_dChange As Decimal
    Public m_lClerkIDOpened As Long
    Public m_lClerkIDClosed As Long
    Public m_iEcrOpened As Integer
    Public m_dAdjustmentTotal As Decimal
    Public m_dTotalToPay As Decimal
    Public m_dDrsPaidOut As Decimal
    Public m_dTotalToPayNoAdjustments As Decimal
    Public m_lSubTotalItemsCount As Long
    Public m_bHasDepositRecieved As Boolean
    Public m_dDepositRecievedValue As Decimal
    Public m_dDepositPostedValue As Decimal
    Public m_bHasLedgerSettlement As Boolean
    Public m_bHasPaidIn As Boolean
    Public m_bHasDRSPaidOut As Boolean
    Public m_bHasPaidOut As Boolean
    ''' <summary>
    ''' Initialised to an empty list, so it is not Nothing after construction. The ArrayList does
    ''' not enforce the element type.
    ''' </summary>
    Public m_arrRoomsUsed As ArrayList = New ArrayList
    ''' <summary>
    ''' Unlike most totals here, this field and the next are Double, so combining them with the
    ''' Decimal totals needs an explicit conversion.
    ''' </summary>
    Public m_dPlusTax As Double
    Public m_dTaxValueLine As Double

    ''' <summary>
    '''  this holds the old total cash back plus total cash back
    '''  found within addon totals
    ''' </summary>
    ''' <remarks></remarks>
    Public m_dTotalCashBack As Decimal
    Private m_szAllMediaString As String = ""
    ''' <summary>
    ''' The backing field starts as an empty string, and the getter also maps a later Nothing
    ''' assignment to empty.
    ''' </summary>
    Public Property AllMediaString As String
        Get
            If m_szAllMediaString Is Nothing Then
                Return String.Empty
            Else
                Return m_szAllMediaString
            End If
        End Get
        Set(value As String)
            m_szAllMediaString = value
        End Set
    End Property

    Public m_dTotalEFTGratuity As Decimal

    ''' <summary>
    ''' Pairs a room number with an extra-printer integer.
    ''' </summary>
    Public Class cRoomsUsed
        Public m_iRoomExtraPrinter As Integer
        Public m_szRoomNo As String
    End Class
End Class
