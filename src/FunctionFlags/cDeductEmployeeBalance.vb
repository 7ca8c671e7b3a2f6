' Sets up a deduct-employee-balance key whose only option is a media choice. cMedia fills the
' combo, and the constructor reads the choice back into m_lMediaNo.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cDeductEmployeeBalance
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  Public m_lMediaNo As Long

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

    Dim objMedia As New cMedia
    ' The combo's items come from cMedia rather than from a fixed list, so m_lMediaNo holds
    ' whatever number that list supplies.
    objMedia.InitCombo(m_objCombo1, "")

    Combo1Enabled("Media:")

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            m_lMediaNo = m_objRec.m_lDropDownVal1
        End If

    End Sub
End Class
End Namespace
