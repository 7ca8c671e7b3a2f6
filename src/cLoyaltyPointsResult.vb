''' <summary>
''' Holds loyalty point totals and balances.
''' </summary>
Public Class cLoyaltyPointsResult
    Public m_dLoyaltyTotal As Decimal
    Public m_iBonusPoints As Integer
    Public m_dNoPointsMediaTotal As Decimal
    Public m_dAtreemoLoyaltyBurntTotal As Decimal
    Public m_dQualBalance As Decimal
    Public m_iItemQty As Integer
    ''' <summary>
    ''' True only when the qualifying balance or bonus points are nonzero. A nonzero loyalty total
    ''' or item quantity alone gives False.
    ''' </summary>
    ReadOnly Property HasMovement As Boolean
        Get
            If m_dQualBalance <> 0 Then
                Return True
            ElseIf m_iBonusPoints <> 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

End Class
