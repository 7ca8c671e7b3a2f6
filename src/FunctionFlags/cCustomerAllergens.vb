' Holds the settings for a function key with one Boolean option, Show Warnings. The default
' GetFlag property reads that option from m_arrFlag1 by enum value, and InitSetupScreen labels the
' flag and turns on the flag list before running the base setup.
Namespace FunctionFlags
Public Class cCustomerAllergens
    Inherits cBaseFunctionFlags


    Enum Flags
        ShowWarnings = 1
    End Enum


    Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        'flag options
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.ShowWarnings) = "Show Warnings"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        Dim objtrack As cFunctionsRec

        objtrack = m_objRec
    End Sub
End Class
End Namespace
