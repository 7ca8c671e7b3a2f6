''' <summary>
''' Holds one site charge code row in memory, copied from the recordset's current row by
''' InitFromDatabase. The mapping code looks these up by site, type and code, both to confirm that a
''' mapped code exists and to show its Description.
''' </summary>
Public Class cRoomSiteChargeCodesRec

    Public m_lSiteID As Long
    Public m_eCodeType As cRoomSiteChargeCodes.enumCodeType
    Private m_szRezChargeCode As String
    Private m_szDescription As String

    Public Property RezChargeCode As String
        Get
            Return m_szRezChargeCode
        End Get
        Set(ByVal value As String)
            m_szRezChargeCode = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return m_szDescription
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As EposDatabase.cRecordset)
        m_lSiteID = dbRec.LongValue("SiteId")
        m_eCodeType = dbRec.LongValue("CodeType")
        m_szRezChargeCode = dbRec.StringValue("RezChargeCode")
        m_szDescription = dbRec.StringValue("Description")
    End Sub

End Class
