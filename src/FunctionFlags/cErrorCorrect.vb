' Holds three flags for error correction, read by enum number through the default property.
' InitSetupScreen labels each flag slot before the base setup.
Namespace FunctionFlags
Public Class cErrorCorrect
    Inherits cBaseFunctionFlags
    Enum Flags
        PromptForReason = 1
        PrintExtraReceiptWithSignature = 2
        PrintErrorCorrectsAfterStore = 3
    End Enum

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
    End Sub

    ''' <summary>
    ''' For example, PrintErrorCorrectsAfterStore reads m_arrFlag1(3); renumbering a member changes
    ''' which stored flag it reads.
    ''' </summary>
    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.PromptForReason) = "Prompt For Reason"
        m_objFlagsControl.FlagText(Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
        m_objFlagsControl.FlagText(Flags.PrintErrorCorrectsAfterStore) = "Print Error Corrects After Store"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub


End Class
End Namespace
