' Gives a PLU info key two flags: one prints the receipt header and footer, the other disables the
' print option. The setup screen labels them, and the constructor loads no extra state.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cPLUInfo
  Inherits cBaseFunctionFlags

  ''' <summary>
  ''' These are read through GetFlag as m_arrFlag1(1) and m_arrFlag1(2).
  ''' </summary>
  Enum Flags
    PrintHeaderAndFooter = 1
    DisablePrintOption
  End Enum

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.PrintHeaderAndFooter) = "Print Receipt Header/Footer"
    m_objFlagsControl.FlagText(Flags.DisablePrintOption) = "Disable Print Option"
    Flags1Enabled(True)

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)
    End Sub
End Class
End Namespace
