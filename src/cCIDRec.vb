''' <summary>
''' Holds one CID row read from a cRecordset, with its number, description and currency symbol; the
''' getters never return Nothing, falling back to a generated label or an empty string.
''' </summary>
Public Class cCIDRec
    Public m_CIDNo As Integer

    Private m_szDescription As String
    Private m_szCurrencySymbol As String


    Public Sub InitFromDatabase(ByVal objRec As cRecordset)

        Me.m_CIDNo = objRec.IntValue("CIDNo")
        Me.m_szDescription = objRec.StringValue("Description")
        Me.m_szCurrencySymbol = objRec.StringValue("CurrencySymbol")
    End Sub

    Public Property Description() As String
        Get
            ' A Nothing or empty description falls back to CID followed by the number, so number 4
            ' gives CID 4.
            If Me.m_szDescription Is Nothing Then
                Return "CID " & Me.m_CIDNo
            ElseIf Me.m_szDescription.Length = 0 Then
                Return "CID " & Me.m_CIDNo
            Else
                Return Me.m_szDescription
            End If
        End Get
        Set(ByVal Value As String)
            Me.m_szDescription = Value
        End Set
    End Property

    Public Property CurrencySymbol() As String
        Get
            If Me.m_szCurrencySymbol Is Nothing Then
                Return String.Empty
            ElseIf Me.m_szCurrencySymbol.Length = 0 Then
                Return String.Empty
            Else
                Return Me.m_szCurrencySymbol
            End If
        End Get
        Set(ByVal Value As String)
            Me.m_szCurrencySymbol = Value
        End Set
    End Property

End Class
