''' <summary>
''' Carries point totals, a points factor, new points and prepay balances, and an adjustments list
''' that the constructor creates empty.
''' </summary>
Public Class cGetCylanixTotalsResult

    Public m_lOpeningPoints As Int64
    Public m_lPointsUsed As Int64
    Public m_lPointsGained As Int64
    Public m_dPointsFactor As Double
    Public m_lNewPointsBalance As Int64
    Public m_dPrePayBalance As Decimal
    Public m_arrAdjustments As ArrayList

    Public Sub New()
        m_arrAdjustments = New ArrayList
    End Sub

End Class
