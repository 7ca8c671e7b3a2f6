''' <summary>
''' Holds one PluInfo row's PLU number, notes and image name, copied from the current recordset row.
''' </summary>
Public Class cPluInfoRec

    Public m_lPluNo As Long
    Public m_szPluNotes As String = String.Empty
    Public m_szPluImage As String = String.Empty

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lPluNo = dbRec.Fields("PluNo")
        m_szPluNotes = dbRec.Fields("PluNotes")
        m_szPluImage = dbRec.Fields("PluImage")
    End Sub

End Class
