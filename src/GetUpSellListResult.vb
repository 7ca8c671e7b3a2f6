''' <summary>
''' Plain data holder with public fields and no behavior; m_arrPlus starts as an empty ArrayList, so
''' callers can add to it straight away.
''' </summary>
Public Class GetUpSellListResult
    Public m_arrPlus As New ArrayList
    Public m_lRulesFound As Long
    Public m_lRuleNo As Long
    Public m_szRuleDesc As String
    Public m_iMaxToShow As Integer
    Public m_iItemFontSize As Integer
    Public m_iTitleFontSize As Integer
    Public m_iSecondsToShow As Integer
End Class
