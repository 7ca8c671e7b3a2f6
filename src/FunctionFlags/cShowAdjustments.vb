' Gives a show-adjustments key one flag that hides auto-apply adjustments. Setup labels and
' enables the flag, and the constructor has nothing else to load.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags

Namespace FunctionFlags
Public Class cShowAdjustments
  Inherits cBaseFunctionFlags

  Enum Flags
    ''' <summary>
    ''' GetFlag reads this flag as m_arrFlag1(1).
    ''' </summary>
    DontShowAutoApplyAdjustments = 1

  End Enum

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.DontShowAutoApplyAdjustments) = "Dont Show Auto Apply Adjustments"
    Flags1Enabled(True)
    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

    End Sub
End Class
End Namespace
