''' <summary>
''' Describes one currency: its code, numeric code, description and optional symbol. All of these
''' are set only through the constructor and exposed as read-only properties.
''' </summary>
Public Class cCurrencylist
    Private m_szCode As String
    Private m_szDesc As String
    Private m_szSymbol As String
    Private m_szNumericCode As String
    Public ReadOnly Property NumericCode As String
        Get
            Return m_szNumericCode
        End Get
    End Property
    Public ReadOnly Property Code As String
        Get
            Return m_szCode
        End Get
    End Property

    Public ReadOnly Property Symbol As String
        Get
            Return m_szSymbol
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return m_szDesc
        End Get
    End Property

    ' Note, symbol is optional.
    Public Sub New(ByVal szCode As String, ByVal szNumericCode As String, ByVal szDesc As String, Optional ByVal szSymbol As String = "")
        ' The arguments come in the order code, numeric code, description, symbol, which differs
        ' from the order the fields are declared in; an omitted symbol is stored as an empty
        ' string.
        m_szCode = szCode
        m_szDesc = szDesc
        m_szSymbol = szSymbol
        m_szNumericCode = szNumericCode
    End Sub

End Class
