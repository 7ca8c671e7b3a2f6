''' <summary>
''' Holds one rule detail row. InitFromDatabase reads each field as a Long and converts category and
''' type to the enums, accepting any stored number. MakeKey joins category number, type number and
''' offset with colons: eShowItems, ePLU with offset 42 gives "1:2:42".
''' </summary>
Public Class cUpSellRulesDetRec

    Public m_lDatabaseID As Long
    Public m_lRuleNo As Long
    Public m_eRuleCat As eRuleCat
    Public m_eRuleType As eRuleType
    Public m_lRuleOffset As Long

    ' *** Used to store the rules in memory ***
    Public Enum eRuleCat
        eApplyiesTo = 0
        eShowItems = 1
    End Enum

    Public Enum eRuleType
        eSalesGroup = 1
        ePLU = 2
    End Enum

    Public Sub New()

    End Sub

    Public Sub InitFromDatabase(ByVal objRec As cUpSellRulesDet)

        m_lDatabaseID = objRec.LongValue("ID")
        m_lRuleNo = objRec.LongValue("RuleNo")
        m_eRuleCat = objRec.LongValue("RuleCat")
        m_eRuleType = objRec.LongValue("RuleType")
        m_lRuleOffset = objRec.LongValue("RuleOffset")

    End Sub

    Public ReadOnly Property MakeKey() As String
        Get
            Return CInt(m_eRuleCat) & ":" & CInt(m_eRuleType) & ":" & m_lRuleOffset
        End Get
    End Property

End Class
