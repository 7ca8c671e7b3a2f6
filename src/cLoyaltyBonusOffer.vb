''' <summary>
''' Loyalty bonus offers. Only the reward record that a sale's new-balance lines are built from
''' (cTransaction.AddLoyaltyNewBalance) is held here.
''' </summary>
Public Class cLoyaltyBonusOffer

    ''' <summary>
    ''' One bonus reward given on a loyalty card: the offer it came from, its text, the bonus
    ''' points, and the cash value in the sale currency and in the base currency.
    ''' </summary>
    Public Class cLoyaltyBonusRewardRec
        Public m_lBonusOffset As Long
        Public m_szDescription As String = String.Empty
        Public m_lBonusPoints As Long
        Public m_dCashValue As Double
        Public m_dBaseCashValue As Double
    End Class

End Class
