' Holds the settings for a room balance check, which keep only one flag: whether payment is
' allowed from the dialog. The constructor copies no record values itself.
Namespace FunctionFlags
Public Class cCheckRoomBalance
    Inherits cBaseFunctionFlags
    Enum Flags
        AllowPaymentFromDialog = 1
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
        m_objFlagsControl.FlagText(Flags.AllowPaymentFromDialog) = "Allow Payment From Dialog"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
