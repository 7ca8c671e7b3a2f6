' Lets a key run one of five SagePay terminal operations: Z-Report, X-Report, stored offline
' transactions, TMS call and close batch. The values come from cOciusReport.eOciusReports, and the
' constructor casts the saved drop-down number to that enum for m_eReportType.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cSagePayReport
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  Public m_eReportType As cOciusReport.eOciusReports

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  ''' <summary>
  ''' Only these five members of the shared enum are offered here, although the field can hold any
  ''' of its values.
  ''' </summary>
  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 700)

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Z-Report", cOciusReport.eOciusReports.eZReport))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("X-Report", cOciusReport.eOciusReports.eXReport))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Stored Offline Txn", cOciusReport.eOciusReports.eStoredOffLineTransactions))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("TMS Call", cOciusReport.eOciusReports.eTMSCall))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Close Batch", cOciusReport.eOciusReports.eCloseBatch))
    Combo1Enabled("Report:")
    MyBase.InitSetupScreen(objrec)
  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' With no record the field keeps the enum's zero value.
            m_eReportType = CType(m_objRec.m_lDropDownVal1, cOciusReport.eOciusReports)
        End If

    End Sub
End Class
End Namespace
