''' <summary>
''' One rear customer display update: either raw bytes for the port (a clear or set-up sequence)
''' or two text lines, each cRearDisplay.DisplayCols characters wide.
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

    ''' <summary>
    ''' The raw bytes set by AddBytes; Nothing for a text update.
    ''' </summary>
    Public ReadOnly Property GetBytes() As Byte()
        Get
            Return m_arrBytes
        End Get
    End Property

    Public Sub AddBytes(ByVal arrBytes() As Byte)
        m_arrBytes = arrBytes
    End Sub

    Public Sub AddLine1WithValue(ByVal szText As String, ByVal szCurrencySymbol As String, ByVal dQuantity As Double, ByVal dValue As Decimal, ByVal bShowValue As Boolean, ByVal bFormatAsLong As Boolean)
        m_szLine1 = FormatLine(szText, szCurrencySymbol, dQuantity, dValue, bShowValue, bFormatAsLong)
    End Sub

    Public Sub AddLine2WithValue(ByVal szText As String, ByVal szCurrencySymbol As String, ByVal dQuantity As Double, ByVal dValue As Decimal, ByVal bShowValue As Boolean, ByVal bFormatAsLong As Boolean)
        m_szLine2 = FormatLine(szText, szCurrencySymbol, dQuantity, dValue, bShowValue, bFormatAsLong)
    End Sub

    ''' <summary>
    ''' The text on the left, prefixed by the quantity when it is neither 0 nor 1, and the value on
    ''' the right: currency symbol and two decimals, or a whole number when bFormatAsLong (points).
    ''' The text is cut so the value always fits; the line is padded to the display width.
    ''' Example (20 cols): "COLA", "£", 2, 3.5 gives "2 COLA         £3.50".
    ''' </summary>
    Private Shared Function FormatLine(ByVal szText As String, ByVal szCurrencySymbol As String, ByVal dQuantity As Double, ByVal dValue As Decimal, ByVal bShowValue As Boolean, ByVal bFormatAsLong As Boolean) As String
        Dim iCols As Integer = cRearDisplay.DisplayCols
        Dim szLeft As String = If(szText, String.Empty)
        Dim szRight As String = String.Empty

        If dQuantity <> 0 AndAlso dQuantity <> 1 Then
            szLeft = CStr(dQuantity) & " " & szLeft
        End If
        If bShowValue Then
            If bFormatAsLong Then
                szRight = If(szCurrencySymbol, String.Empty) & Decimal.Round(dValue, 0).ToString("0")
            Else
                szRight = If(szCurrencySymbol, String.Empty) & dValue.ToString("0.00")
            End If
        End If
        If szRight.Length >= iCols Then
            Return szRight.Substring(0, iCols)
        End If
        Dim iLeftCols As Integer = iCols - szRight.Length
        If szRight.Length > 0 Then
            iLeftCols -= 1
        End If
        If szLeft.Length > iLeftCols Then
            szLeft = szLeft.Substring(0, iLeftCols)
        End If
        Return szLeft.PadRight(iCols - szRight.Length) & szRight
    End Function
End Class
