' Holds the setup for allocating a clerk device. Its one clerk-selection flag is labelled in
' InitSetupScreen, ticked by SetDefaults and read back through the default indexer. The
' constructor only passes the record to the base.
Namespace FunctionFlags
Public Class cAllocateClerkDevice
    Inherits cBaseFunctionFlags

    Enum Flags
        AllowClerkSelection = 1
    End Enum

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cAllocateClerkDevice.Flags.AllowClerkSelection) = "Allow Clerk Selection"

        Me.Flags1Enabled(True)

        ' Runs after this class has set its flag label, so base setup starts from the configured
        ' control.
        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Overrides Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, ByRef txtStringVal2 As CustomControl.InputBox, ByRef FlagsControl1 As CustomControl.FlagsControl, ByRef txtDoubleVal2 As CustomControl.InputBox)
        '/* Default to true */
        FlagsControl1.FlagValue(cAllocateClerkDevice.Flags.AllowClerkSelection) = True
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cAllocateClerkDevice.Flags) As Boolean
        Get
            ' Flags.AllowClerkSelection reads slot 1 of m_arrFlag1.
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
