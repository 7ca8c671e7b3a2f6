' Binds a function key to an external API call. The setup combo lists Not Set and two Pepper
' methods, and the constructor casts the saved drop-down number to eAPIMethod in m_eMethod.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cExternalAPIFunction
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' The numbers are explicit and match the combo order 0, 1, 2, so a stored 2 means
  ''' ePepper_SetOrderStatus.
  ''' </summary>
  Public Enum eAPIMethod
    eNONE = 0
    ePepper_SetBusyLevel = 1
    ePepper_SetOrderStatus = 2
  End Enum

    Public m_eMethod As eAPIMethod

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 900)

        CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Not Set", eAPIMethod.eNONE))
        CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Pepper - Set Busy Level", eAPIMethod.ePepper_SetBusyLevel))
        CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Pepper - Set Order Status", eAPIMethod.ePepper_SetOrderStatus))

        Combo1Enabled("Method:")

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' With no record m_eMethod stays eNONE (0), which is the same as choosing Not Set.
            m_eMethod = CType(m_objRec.m_lDropDownVal1, eAPIMethod)
        End If

    End Sub
End Class
End Namespace
