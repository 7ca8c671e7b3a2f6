''' <summary>
''' Holds one mapping row in memory, copied field by field from the recordset's current row by
''' InitFromDatabase; these objects are the values of the shared mapping cache and the rows placed
''' in the display tree.
''' </summary>
Public Class cRoomChargeCodeMappingsRec

    Public m_lSiteID As Long
    Public m_eCodeType As cRoomChargeCodeMappings.enumCodeType
    Public m_lPoSChargeCode As Long
    Public m_lSeatingArea As Long
    Public m_lShiftNumber As Long
    Private m_szMappedChargeCode As String

    Public Property MappedChargeCode As String
        Get
            ' Returning an empty string for Nothing lets callers test Length without a null check.
            If m_szMappedChargeCode Is Nothing Then
                Return ""
            Else
                Return m_szMappedChargeCode
            End If
        End Get
        Set(ByVal value As String)
            m_szMappedChargeCode = value
        End Set
    End Property


    Public Sub InitFromDatabase(ByVal dbRec As EposDatabase.cRecordset)
        m_lSiteID = dbRec.LongValue("SiteId")
        m_eCodeType = dbRec.LongValue("CodeType")
        m_lPoSChargeCode = dbRec.LongValue("PoSChargeCode")
        m_lSeatingArea = dbRec.LongValue("SeatingArea")
        m_lShiftNumber = dbRec.LongValue("ShiftNumber")
        m_szMappedChargeCode = dbRec.StringValue("MappedChargeCode")
    End Sub

End Class
