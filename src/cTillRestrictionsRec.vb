''' <summary>
''' Holds one till restriction row (its ID, restriction type, type offset and terminal number),
''' which InitFromDatabase copies from the matching columns of a recordset's current row.
''' </summary>
Public Class cTillRestrictionsRec
    Public m_ID As Long
    Public Enum eNumRestrictionTypes
        eUnknown = 1
        eRearImages = 2
    End Enum
    Public m_eRestrictionType As eNumRestrictionTypes
    Public m_TypeOffset As Long
    Public m_iTerminalNo As Integer

    Public Sub New()

    End Sub
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_ID = dbRec.LongValue("ID")
        m_eRestrictionType = dbRec.IntValue("RestrictionType")
        m_TypeOffset = dbRec.LongValue("TypeOffset")
        m_iTerminalNo = dbRec.IntValue("TerminalNo")

    End Sub
End Class
