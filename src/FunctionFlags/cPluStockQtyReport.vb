' Adds a single Print Report flag to a PLU stock quantity report key. Setup only labels and
' enables that flag.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags

Namespace FunctionFlags
Public Class cPluStockQtyReport
  Inherits cBaseFunctionFlags

  Enum Flags
    ''' <summary>
    ''' GetFlag(PrintReport) reads m_arrFlag1(1).
    ''' </summary>
    PrintReport = 1
  End Enum

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property


  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.PrintReport) = "Print Report"
    Flags1Enabled(True)

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

    End Sub
End Class
End Namespace
