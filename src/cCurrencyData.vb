''' <summary>
''' Holds one exchange rate between a base and a target currency code, along with Min, Max, a trade
''' date and a GotData flag set by whoever fills it. Codes passed to the constructor are stored
''' exactly as given. Only the BaseCode and TargetCode setters trim and upper-case them with the
''' invariant culture, so " gbp " set through BaseCode becomes "GBP".
''' </summary>
Public Class cCurrencyData

    Private _baseCode As String
    Private _targetCode As String
    Private _tradeDate As DateTime
    Private _rate As Double
    Private _min As Double
    Private _max As Double
    Private _GotData As Boolean
    Public Property GotData() As Boolean
        Get
            Return _GotData
        End Get
        Set(ByVal value As Boolean)
            _GotData = value
        End Set
    End Property
    ''' <summary>
    ''' Starts with TradeDate set to the local current time, all numbers at 0 and GotData False,
    ''' until a caller fills them in.
    ''' </summary>
    Public Sub New(ByVal baseCode As String, ByVal targetCode As String)
        _baseCode = baseCode
        _targetCode = targetCode
        _tradeDate = DateTime.Now
        _rate = 0
        _min = 0
        _max = 0
        _GotData = False
    End Sub

    Public Property TradeDate() As DateTime
        Get
            Return _tradeDate
        End Get
        Set(ByVal value As DateTime)
            _tradeDate = value
        End Set
    End Property

    Public Property Rate() As Double
        Get
            Return _rate
        End Get
        Set(ByVal value As Double)
            _rate = value
        End Set
    End Property

    Public Property Min() As Double
        Get
            Return _min
        End Get
        Set(ByVal value As Double)
            _min = value
        End Set
    End Property

    Public Property Max() As Double
        Get
            Return _max
        End Get
        Set(ByVal value As Double)
            _max = value
        End Set
    End Property

    Public Property BaseCode() As String
        Get
            Return _baseCode
        End Get
        Set(ByVal value As String)
            ' Trim is called on value, so assigning Nothing throws a NullReferenceException
            ' instead of clearing the code.
            _baseCode = value.Trim().ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

    Public Property TargetCode() As String
        Get
            Return _targetCode
        End Get
        Set(ByVal value As String)
            _targetCode = value.Trim().ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property
End Class
