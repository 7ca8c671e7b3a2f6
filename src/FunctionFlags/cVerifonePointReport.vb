' Picks a Verifone Point terminal operation for a key from a fixed combo. The constructor casts
' the saved drop-down number to eReport and stores it in m_eReportType.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cVerifonePointReport
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum


  ''' <summary>
  ''' eNONE takes 0 and the rest count up from eDaySummary = 1, giving eSetDateTime 2, eUpdate 3,
  ''' eStoredTransactions 4, eSetStoreAndForward 5 and eSCAVersion 6.
  ''' </summary>
  Public Enum eReport
    eNONE
    eDaySummary = 1
    eSetDateTime
    eUpdate
    eStoredTransactions
    eSetStoreAndForward
    eSCAVersion
  End Enum

  Public m_eReportType As eReport

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 700)

    ' The list offers 1, 2, 3, 4 and 6; eNONE and eSetStoreAndForward are not among the items.
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Day Summary", eReport.eDaySummary))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Set Date/Time", eReport.eSetDateTime))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Update", eReport.eUpdate))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Stored Transactions", eReport.eStoredTransactions))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("SCA Version", eReport.eSCAVersion))

    Combo1Enabled("Report:")
    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            m_eReportType = CType(m_objRec.m_lDropDownVal1, eReport)
        End If

    End Sub
End Class
End Namespace
