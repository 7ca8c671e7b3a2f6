' One seating-area restriction row: its ID, whether it restricts adjustments or medias, which item
' offset and which seating area. InitFromDatabase fills these from the recordset's current row.
Option Strict On
Option Explicit On

Public Class cSeatingAreaRestrictionsRec
    Enum eNumRestrictionTypes
        eAdjustments = 1
        eMedias = 2
    End Enum

    Public m_ID As Long
    Public m_eRestrictionType As eNumRestrictionTypes
    Public m_lTypeOffset As Long
    Public m_iSeatingArea As Integer

    Public Sub New()

    End Sub

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_ID = dbRec.LongValue("ID")
        m_eRestrictionType = CType(dbRec.IntValue("RestrictionType"), eNumRestrictionTypes)
        m_lTypeOffset = dbRec.LongValue("TypeOffset")
        m_iSeatingArea = dbRec.IntValue("SeatingArea")
    End Sub
End Class
