' Holds the settings for a ledger settlement, with one flag for an extra receipt with signature.
' The constructor copies no record values.
Namespace FunctionFlags
Public Class cLedgerSettlement
    Inherits cBaseFunctionFlags
    Enum Flags
        PrintExtraReceiptWithSignature = 1
    End Enum

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
        End If
    End Sub

    ''' <summary>
    ''' PrintExtraReceiptWithSignature reads slot 1 of m_arrFlag1.
    ''' </summary>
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
