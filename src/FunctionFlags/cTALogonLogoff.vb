' Sets how a time-and-attendance key behaves. The combo chooses auto logon/logoff, logon only or
' logoff only, and the constructor loads that choice plus an hours tolerance from the saved
' record.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cTALogonLogoff
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' Starts at 0 and changes only when a record is present.
  ''' </summary>
  Public m_dHoursTolerance As Double = 0
  Public m_iType As Integer

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 500)

    ' The choices are numbered 1 to 3, so an m_iType of 0 means no record supplied a choice.
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Auto Logon/Logoff Key", 1))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("LogOn Key", 2))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("LogOff Key", 3))
    Combo1Enabled("Method:")

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            m_dHoursTolerance = m_objRec.m_dDoubleVal1
            m_iType = CType(m_objRec.m_lDropDownVal1, Integer)
        End If

    End Sub
End Class
End Namespace
