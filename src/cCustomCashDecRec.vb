''' <summary>
''' Holds one CustomCashDec row as public fields, filled by InitFromDatabase from the current row of
''' the cRecordset passed in. The cache refreshes the same object in place when the row is reloaded.
''' </summary>
Public Class cCustomCashDecRec
    Public m_lCustomCashNo As Long
    Public m_szDescription As String
    Public m_lMediaNo As Long
    Public m_dFactor As Double
    Public m_bEnterByValue As Boolean

    Public Sub New()
    End Sub

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lCustomCashNo = dbRec.Fields("CustomCashNo")
        m_szDescription = dbRec.StringValue("Description")
        m_lMediaNo = dbRec.Fields("MediaNo")
        m_dFactor = dbRec.Fields("Factor")
        m_bEnterByValue = dbRec.Fields("EnterByValue")
    End Sub
End Class
