' Holds the settings for a time-and-attendance view key with two flags and no drop-downs.
' InitSetupScreen labels both flags, enables the flag list and runs the base setup.
Namespace FunctionFlags
Public Class cViewTimeAttendance
    Inherits cBaseFunctionFlags


    Enum Flags
        AllowOpen = 1
        PrintConfirmation = 2
    End Enum


    Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        'flag options
        m_objFlagsControl.ClearFlagDescriptions()
        ' The AllowOpen flag is shown to the user as Allow ClockOff.
        m_objFlagsControl.FlagText(Flags.AllowOpen) = "Allow ClockOff"
        m_objFlagsControl.FlagText(Flags.PrintConfirmation) = "Print Confirmation"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub


    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

    End Sub


End Class
End Namespace
