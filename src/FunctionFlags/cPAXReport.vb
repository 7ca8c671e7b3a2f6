' Selects which report a PAX key runs, offering the local total and local detail reports from
' cOciusReport.eOciusReports. The constructor casts the saved drop-down number to that enum.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cPAXReport
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' Shares the enum of cOciusReport, so the stored number is read using that type's values.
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

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Local Total Report", cOciusReport.eOciusReports.eLocalTotalReport))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Local Detail Report", cOciusReport.eOciusReports.eLocalDetailReport))
    Combo1Enabled("Report:")
    MyBase.InitSetupScreen(objrec)
  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' The cast accepts any stored number, including ones that are not among the two listed
            ' reports.
            m_eReportType = CType(m_objRec.m_lDropDownVal1, cOciusReport.eOciusReports)
        End If

    End Sub
End Class
End Namespace
