''' <summary>
''' Holds one price-level restriction row. InitFromDatabase copies the RestrictionType, TypeOffset
''' and PriceLevel columns from the current recordset row, casting the first to
''' eNumRestrictionTypes.
''' </summary>
Public Class cPriceLevelRestrictionsRec
    Public Enum eNumRestrictionTypes
        eAdjustmentGroups = 1
    End Enum

    Public m_eRestrictionType As eNumRestrictionTypes
    Public m_lTypeOffset As Long
    Public m_lPriceLevel As Long

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Me.m_eRestrictionType = CType(dbRec.LongValue("RestrictionType"), eNumRestrictionTypes)
        Me.m_lTypeOffset = dbRec.LongValue("TypeOffset")
        Me.m_lPriceLevel = dbRec.LongValue("PriceLevel")
    End Sub


End Class
