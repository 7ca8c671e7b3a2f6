' Holds the settings for voiding a transaction, with two flags read by enum number: prompting for
' a reason and printing a void receipt. Setup labels both before the base setup runs.
Namespace FunctionFlags
Public Class cVoidTransaction
    Inherits cBaseFunctionFlags
    Enum Flags
        PromptForReason = 1
        PrintVoidTransactionReceipt = 2
    End Enum

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
    End Sub

    ''' <summary>
    ''' PrintVoidTransactionReceipt reads m_arrFlag1(2).
    ''' </summary>
    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.PromptForReason) = "Prompt For Reason"
        m_objFlagsControl.FlagText(Flags.PrintVoidTransactionReceipt) = "Print VOID TRANSACTION Receipt"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
