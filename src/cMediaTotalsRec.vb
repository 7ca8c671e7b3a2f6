''' <summary>
''' Holds one currency's media total: a value, a quantity, whether the currency is foreign, and its
''' exchange rate. ConvertToBase turns the value into base currency. The constructor fixes the
''' currency type and the foreign flag, which cannot change afterward. Value and Quantity start at
''' zero and are set by callers, and the rate can also be changed later.
''' </summary>
Public Class cMediaTotalsRec

    Public Sub New(ByVal szCurrencyType As String, _
                   ByVal bOtherCurrency As Boolean, _
                   ByVal dExchRate As Decimal)

        m_szCurrencyType = szCurrencyType
        m_bOtherCurrency = bOtherCurrency
        m_dExchRate = dExchRate

    End Sub

    Private m_dExchRate As Decimal = 0
    Private m_dValue As Decimal = 0
    Private m_szCurrencyType As String
    Private m_iQuantity As Integer = 0
    Private m_bOtherCurrency As Boolean

    Public ReadOnly Property CurrencyType() As String
        Get
            Return m_szCurrencyType
        End Get
    End Property

    Public ReadOnly Property OtherCurrency() As Boolean
        Get
            Return m_bOtherCurrency
        End Get
    End Property

    Public Property Value() As Decimal
        Get
            Return m_dValue
        End Get
        Set(ByVal value As Decimal)
            m_dValue = value
        End Set
    End Property

    Public Property Quantity() As Integer
        Get
            Return m_iQuantity
        End Get
        Set(ByVal value As Integer)
            m_iQuantity = value
        End Set
    End Property

    Public Property ExchRate() As Decimal
        Get
            Return m_dExchRate
        End Get
        Set(ByVal value As Decimal)
            m_dExchRate = value
        End Set
    End Property

    Public ReadOnly Property ConvertToBase() As Decimal
        Get
            ' A base-currency record returns Value unchanged. A foreign one multiplies by the
            ' rate, so Value 50 at rate 1.2 gives 60.
            ConvertToBase = Value
            If OtherCurrency = True Then
                If Me.ExchRate > 0 Then
                    ConvertToBase = m_dValue * m_dExchRate
                Else
                    ' A foreign total with a zero or negative rate counts as 0 in base currency.
                    ConvertToBase = 0
                End If
            End If
        End Get
    End Property

End Class
