''' <summary>
''' The two lines (or the raw bytes) of one rear customer display update.
''' </summary>
Public Class cRearDisplayLines
    Private m_szLine1 As String = String.Empty
    Private m_szLine2 As String = String.Empty
    Private m_arrBytes() As Byte = Nothing

    Public ReadOnly Property Line1() As String
        Get
            Return m_szLine1
        End Get
    End Property

    Public ReadOnly Property Line2() As String
        Get
            Return m_szLine2
        End Get
    End Property

    Public ReadOnly Property GetBytes() As Byte()
        Get
            Return m_arrBytes
        End Get
    End Property

    Public Sub AddBytes(ByVal arrBytes() As Byte)
        m_arrBytes = arrBytes
    End Sub

    Public Sub AddLine1WithValue(ByVal szText As String, ByVal szCurrencySymbol As String, ByVal dQuantity As Double, ByVal dValue As Decimal, ByVal bShowValue As Boolean, ByVal bFormatAsLong As Boolean)
    End Sub

    Public Sub AddLine2WithValue(ByVal szText As String, ByVal szCurrencySymbol As String, ByVal dQuantity As Double, ByVal dValue As Decimal, ByVal bShowValue As Boolean, ByVal bFormatAsLong As Boolean)
    End Sub
End Class
