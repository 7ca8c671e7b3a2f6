''' <summary>
''' One detail line of a custom batch report, loaded from the current row of a recordset.
''' </summary>
Public Class cBatchReportsDetRec
    Public m_lID As Long
    Public m_lReportNo As Long
    Public m_lReportSeq As Long
    Public m_szReportDesc As String
    Public m_eReportType As EposDatabase.cReportTotals.eNumReports
    Public m_lReportOffset As Long
    Public m_lReportSubOffset As Long
    Public m_lReportSubOffset2 As Long
    Public m_bShowTotal As Boolean
    Public m_bShowPercent As Boolean
    Public m_eCustomOperator As eCustomOperator
    Public m_lCustomTotalizer As Long
    Public m_bHideSection As Boolean
    Public m_bHideQty As Boolean
    Public m_bMultiSelectOffset1 As Boolean
    Public m_bMultiSelectOffset2 As Boolean
    Public m_bMultiSelectOffset3 As Boolean

    ''' <summary>
    ''' The constructor sets nothing, so until InitFromDatabase runs every number is 0,
    ''' m_szReportDesc is Nothing and every flag is False; TotalizerText then gives "None" because
    ''' the totalizer is 0.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only named columns of the row the recordset is on are read, so stepping through the rows and
    ''' making one instance per row is up to the caller.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lID = dbRec.Fields("ID")
        m_lReportNo = dbRec.Fields("ReportNo")
        m_lReportSeq = dbRec.Fields("ReportSeq")
        m_szReportDesc = dbRec.Fields("ReportDesc")
        m_eReportType = dbRec.Fields("ReportType")
        m_lReportOffset = dbRec.Fields("ReportOffset", -1)
        m_lReportSubOffset = dbRec.Fields("ReportSubOffset", -1)
        m_lReportSubOffset2 = dbRec.Fields("ReportSubOffset2", -1)
        m_bShowTotal = dbRec.Fields("ShowTotal", True)
        m_bShowPercent = dbRec.BoolValue("ShowPercent")
        ' These two columns drive TotalizerText; a stored CustomOperator outside 0 to 6 is still
        ' kept, since an enum field can hold any Integer, and it later shows as "None".
        m_eCustomOperator = dbRec.Fields("CustomOperator")
        m_lCustomTotalizer = dbRec.Fields("CustomTotalizer")
        m_bHideSection = dbRec.BoolValue("HideSection")
        m_bMultiSelectOffset1 = dbRec.BoolValue("MultiSelectOffset1")
        m_bMultiSelectOffset2 = dbRec.BoolValue("MultiSelectOffset2")
        m_bMultiSelectOffset3 = dbRec.BoolValue("MultiSelectOffset3")
        m_bHideQty = dbRec.BoolValue("HideQty")
    End Sub

    ''' <summary>
    ''' Shows "None" when the totalizer is 0 or below, or when the operator is eNone or unknown. For
    ''' example, eSUBTRACT_Val with totalizer 3 gives "Subtract Val From 3".
    ''' </summary>
    Public ReadOnly Property TotalizerText() As String
        Get
            Dim szRet As String = String.Empty
            ' The totalizer is checked before the operator, so a row with eADD_Val and totalizer 0
            ' still gives "None".
            If m_lCustomTotalizer > 0 Then
                Select Case m_eCustomOperator
                    Case eCustomOperator.eADD_QtyVal
                        ' The & operator turns the Long into its decimal text, so totalizer 12
                        ' gives "Add QtyVal To 12".
                        szRet = "Add QtyVal To " & m_lCustomTotalizer
                    Case eCustomOperator.eSUBTRACT_QtyVal
                        szRet = "Subtract QtyVal From " & m_lCustomTotalizer
                    Case eCustomOperator.eADD_Val
                        szRet = "Add Val To " & m_lCustomTotalizer
                    Case eCustomOperator.eSUBTRACT_Val
                        szRet = "Subtract Val From " & m_lCustomTotalizer
                    Case eCustomOperator.eADD_Qty
                        szRet = "Add Qty To " & m_lCustomTotalizer
                    Case eCustomOperator.eSUBTRACT_Qty
                        szRet = "Subtract Qty From " & m_lCustomTotalizer
                    Case Else
                        szRet = "None"
                End Select
            Else
                szRet = "None"
            End If
            Return szRet
        End Get
    End Property

    ''' <summary>
    ''' InitFromDatabase reads these values from the CustomOperator column, so existing numbers must
    ''' not change.
    ''' </summary>
    Public Enum eCustomOperator As Integer
        ''' <summary>
        ''' eNone is 0, which is also the value m_eCustomOperator holds on a new instance that has
        ''' not been loaded.
        ''' </summary>
        eNone = 0
        eADD_QtyVal = 1
        eSUBTRACT_QtyVal = 2
        eADD_Val = 3
        eSUBTRACT_Val = 4
        eADD_Qty = 5
        eSUBTRACT_Qty = 6
    End Enum
End Class
