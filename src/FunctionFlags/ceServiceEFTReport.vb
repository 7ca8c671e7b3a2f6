' Chooses which eService EFT report or terminal call a key runs: reconciliation, TMS call,
' connection test, transaction report, or plain or DCC transaction analysis. The items carry
' values of cOciusReport.eOciusReports, and the constructor casts the saved drop-down number back
' to that enum for m_eReportType.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class ceServiceEFTReport
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' Uses the same enum type as cPAXReport and cSagePayReport, so one stored number means the same
  ''' member in each.
  ''' </summary>
  Public m_eReportType As cOciusReport.eOciusReports

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 700)

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Reconciliation", cOciusReport.eOciusReports.eReconciliation))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("TMS Call", cOciusReport.eOciusReports.eTMSCall))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Connection Test", cOciusReport.eOciusReports.eConnectionTest))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Transaction Report", cOciusReport.eOciusReports.eTransReport))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Transaction Analysis", cOciusReport.eOciusReports.eTransactionAnalysis))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Transaction DCC Analysis", cOciusReport.eOciusReports.eTransactionDCCAnalysis))
    Combo1Enabled("Report:")
    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)


        If Not m_objRec Is Nothing Then
            ' The cast is unchecked, so a number outside the six listed members still lands in the
            ' field.
            m_eReportType = CType(m_objRec.m_lDropDownVal1, cOciusReport.eOciusReports)
        End If

    End Sub
End Class
End Namespace
