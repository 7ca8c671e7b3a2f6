' Holds the settings for an on-account function, with a single flag for printing an extra receipt
' with signature. The setup screen labels that flag and enables the flag control before the base
' setup.
Namespace FunctionFlags
Public Class cOnAccount
    Inherits cBaseFunctionFlags
    Enum Flags
        PrintExtraReceiptWithSignature = 1
    End Enum

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
    End Sub

    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
