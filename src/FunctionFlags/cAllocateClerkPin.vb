' Sets up clerk PIN allocation with three flags and a numeric minimum-digits field, and only clerk
' selection is ticked by default. The constructor turns the record's first double value into
' m_iMinDigits. It falls back to 0 when there is no record or the conversion fails.
Namespace FunctionFlags
Public Class cAllocateClerkPin
    Inherits cBaseFunctionFlags

    Enum Flags
        AllowClerkSelection = 1
        AllowTerminalRestriction = 2
        PreventPinOverride = 3
    End Enum

    ''' <summary>
    ''' 0 when no record exists or the stored value could not be converted.
    ''' </summary>
    Public m_iMinDigits As Integer

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cAllocateClerkPin.Flags.AllowClerkSelection) = "Allow Clerk Selection"
        Me.m_objFlagsControl.FlagText(cAllocateClerkPin.Flags.AllowTerminalRestriction) = "Allow Terminal Restriction"
        Me.m_objFlagsControl.FlagText(cAllocateClerkPin.Flags.PreventPinOverride) = "Prevent Pin Override"

        Me.Flags1Enabled(True)

        Me.DoubleValue1Enabled(0, "Min Digits")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Overrides Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal2 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, ByRef FlagsControl1 As CustomControl.FlagsControl, ByRef txtDoubleVal2 As CustomControl.InputBox)
        '/* Default to true */
        FlagsControl1.FlagValue(cAllocateClerkPin.Flags.AllowClerkSelection) = True
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        Me.m_iMinDigits = 0

        If (Not Me.m_objRec Is Nothing) Then
            Try
                ' The implicit Double-to-Integer conversion rounds to the nearest whole number,
                ' with ties going to even, so 4.5 becomes 4 and 5.5 becomes 6. A value outside
                ' Integer range throws and lands in the catch.
                Me.m_iMinDigits = Me.m_objRec.m_dDoubleVal1
            Catch objException As Exception
                Me.m_iMinDigits = 0
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Indexes m_arrFlag1 by value, so PreventPinOverride reads slot 3.
    ''' </summary>
    Default ReadOnly Property GetFlag(ByVal eFlag As cAllocateClerkPin.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
