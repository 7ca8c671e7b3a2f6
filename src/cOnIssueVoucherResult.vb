''' <summary>
''' Carries the outcome of issuing a voucher: an error flag and message, the voucher code, an expiry
''' split into day, month and year, the offset type and value, the scheme's issue settings, counts
''' and detail records.
''' </summary>
Public Class cOnIssueVoucherResult
    Public m_bError As Boolean
    Public m_szError As String
    Public m_szVoucherCode As String
    Public m_iExpireDay As Integer
    Public m_iExpireMonth As Integer
    Public m_iExpireYear As Integer
    Public m_eOffsetType As cReceiptVoucherHeadRec.eVoucherType
    Public m_lOffset As Long
    Public m_dVal As Decimal
    Public m_bGenerated As Boolean
    Public m_eIssueType As cReceiptVoucherHeadRec.eVoucherIssueType
    Public m_eVoucherMethod As cReceiptVoucherHeadRec.eVoucherMethod
    Public m_eVoucherExpireType As cReceiptVoucherHeadRec.eExpireType
    Public m_lIssueOnTransCount As Long
    Public m_lRemain As Long
    Public m_lIssuedCount As Long
    Public m_arrDetails() As cReceiptVoucherDetailRec
End Class
