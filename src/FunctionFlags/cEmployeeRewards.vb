' Lets an employee-rewards key choose how the employee is found, either by popup details or by
' employee code. The setup screen lists both options, and the constructor turns the saved
' drop-down value back into m_eSearchType.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cEmployeeRewards
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' ePopupDetails is 0 and eEmployeeCode is 1, in the same order as the combo items.
  ''' </summary>
  Public Enum eEmployeeSearchType
    ePopupDetails = 0
    eEmployeeCode
  End Enum

  Public m_eSearchType As eEmployeeSearchType

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 700)

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Popup Details", eEmployeeSearchType.ePopupDetails))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Employee Code", eEmployeeSearchType.eEmployeeCode))

    Combo1Enabled("Search Type:")

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' With no record the field keeps its default of 0, which is ePopupDetails.
            m_eSearchType = CType(m_objRec.m_lDropDownVal1, eEmployeeSearchType)
        End If

    End Sub
End Class
End Namespace
