' Configures biometric-device allocation. InitSetupScreen offers a finger-count choice in combo 1
' and one clerk-selection flag, and SetDefaults ticks that flag. The constructor reads the saved
' finger count into m_iFingers.
Namespace FunctionFlags
Public Class cAllocateBioMetricDevice
    Inherits cBaseFunctionFlags

    Enum Flags
        AllowClerkSelection = 1
    End Enum

    ''' <summary>
    ''' 0 means the "All" choice; 1 to 10 match the finger-count items.
    ''' </summary>
    Public m_iFingers As Integer

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        '/* Finger Allocation */
        Me.m_objCombo1.Items.Clear()
        Me.m_objCombo1.AddCol(1, 500)

        ' "All" takes data 0 and is listed first, ahead of the ten counts.
        Me.m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("All", 0))

        ' Adds ten items; for example, i = 3 gives the text "3 Finger" with data 3.
        For i As Integer = 1 To 10
            Me.m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem(i & " Finger", i))
        Next

        Me.Combo1Enabled("Finger Allocation:")

        '/* Clerk Select */
        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cAllocateBioMetricDevice.Flags.AllowClerkSelection) = "Allow Clerk Selection"
        Me.Flags1Enabled(True)

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Overrides Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, ByRef txtStringVal2 As CustomControl.InputBox, ByRef FlagsControl1 As CustomControl.FlagsControl, ByRef txtDoubleVal2 As CustomControl.InputBox)
        '/* Default to true */
        FlagsControl1.FlagValue(cAllocateBioMetricDevice.Flags.AllowClerkSelection) = True
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        ' Set to 0 first so that a missing record leaves the "All" choice.
        Me.m_iFingers = 0

        If (Not Me.m_objRec Is Nothing) Then
            Me.m_iFingers = Me.m_objRec.m_lDropDownVal1
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cAllocateBioMetricDevice.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
