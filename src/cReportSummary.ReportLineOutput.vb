' Sends one formatted report line to a ReportView control, a journal-line result, or both, writing
' it to whichever target is not Nothing.
Partial Public Class cReportSummary

#Region "Local Methods"
    Private Sub AddReportLine(ByRef objRet As cFormatJournalLineResult, ByRef objReportView As CustomControl.ReportView, ByVal arrText() As String, ByVal szFont As String, ByVal iFontSize As Integer, ByVal eStyle As FontStyle, ByVal FontColour As Color, ByVal ePrinterLineType As CustomControl.ReportViewLine.enumPrinterLineTypes, ByVal bIsJournalData As Boolean)
        ' Each target is checked on its own, so passing both writes the same line twice and
        ' passing neither does nothing.
        If objReportView IsNot Nothing Then
            objReportView.AddLine(arrText, szFont, iFontSize, eStyle, FontColour, ePrinterLineType, bIsJournalData)
        End If
        If objRet IsNot Nothing Then
            If arrText Is Nothing Then System.Threading.Thread.Sleep(0)
            objRet.AddLine(arrText, szFont, iFontSize, eStyle, FontColour, ePrinterLineType, bIsJournalData)
        End If
    End Sub
#End Region

End Class
