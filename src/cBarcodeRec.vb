''' <summary>
''' One row of the Barcodes table: a barcode and the PLU it sells.
''' </summary>
Public Class cBarcodeRec
    Public m_lPluNo As Long
    Public m_szBarCode As String = String.Empty

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lPluNo = dbRec.LongValue("PluNo")
        m_szBarCode = dbRec.StringValue("BarCode")
    End Sub
End Class
