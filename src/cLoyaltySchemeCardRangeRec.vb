''' <summary>
''' One row of the LoyaltySchemeCardRange table: the card numbers CardFrom to CardTo belong to
''' scheme SchemeNo.
''' </summary>
Public Class cLoyaltySchemeCardRangeRec
    Public m_lSchemeNo As Long
    Public m_lCardFrom As Long
    Public m_lCardTo As Long

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lSchemeNo = dbRec.LongValue("SchemeNo")
        m_lCardFrom = dbRec.LongValue("CardFrom")
        m_lCardTo = dbRec.LongValue("CardTo")
    End Sub

    ''' <summary>
    ''' Both ends are included: the range 100 to 199 holds 100 and 199.
    ''' </summary>
    Public Function InRange(ByVal lCardNo As Long) As Boolean
        Return lCardNo >= m_lCardFrom AndAlso lCardNo <= m_lCardTo
    End Function
End Class
