' Selects a WorldPay terminal action for a key, covering Z and X reports and customer or merchant
' receipt reprints. It uses its own nested eOciusReports rather than the one in cOciusReport.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cWorldPayReport
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' The values fall in two ranges: eNONE 0, eZReport 1 and eXReport 2, then the reprints at 101
  ''' and 102.
  ''' </summary>
  Public Enum eOciusReports
    eNONE
    eZReport = 1
    eXReport
    eReprintsCustomerReceipt = 101
    eReprintsMerchantReceipt
  End Enum

  Public m_eReportType As eOciusReports

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 700)

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Z-Report", eOciusReports.eZReport))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("X-Report", eOciusReports.eXReport))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Reprint Customer Receipt", eOciusReports.eReprintsCustomerReceipt))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Reprint Merchant Receipt", eOciusReports.eReprintsMerchantReceipt))
    Combo1Enabled("Report:")
    MyBase.InitSetupScreen(objrec)
  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' A stored 101 becomes eReprintsCustomerReceipt. With no record the field stays eNONE,
            ' which the list does not offer.
            m_eReportType = CType(m_objRec.m_lDropDownVal1, eOciusReports)
        End If
    End Sub
End Class
End Namespace
