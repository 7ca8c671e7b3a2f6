' Sets up the loyalty customer search. It has one flag for a simple display list, ticked by
' default, and a system combo whose single entry is RenvaDex. The constructor reads the stored
' system choice into m_eLoyaltyCardType.
Namespace FunctionFlags
Public Class cLoyaltyCustomerSearch
    Inherits cBaseFunctionFlags

    Enum Flags
        SimpleDisplayList = 1
    End Enum

    ''' <summary>
    ''' eRenvaDex is the only member and takes the default value 0.
    ''' </summary>
    Enum eLoyaltyType
        eRenvaDex
    End Enum

    ''' <summary>
    ''' Only one system is offered, so this is eRenvaDex unless the record holds some other number.
    ''' </summary>
    Public m_eLoyaltyCardType As eLoyaltyType

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cLoyaltyCustomerSearch.Flags.SimpleDisplayList) = "Simple Display List"
        Me.Flags1Enabled(True)

        Me.m_objCombo1.Items.Clear()
        Me.m_objCombo1.AddCol(1, 500)
        ' The item's data is the enum value, so the combo and the field share one numbering.
        Me.m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("RenvaDex", eLoyaltyType.eRenvaDex))

        Me.Combo1Enabled("System:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    ''' <summary>
    ''' Only the flag control is touched; the other controls are left as they arrive.
    ''' </summary>
    Public Overrides Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, ByRef txtStringVal2 As CustomControl.InputBox, ByRef FlagsControl1 As CustomControl.FlagsControl, ByRef txtDoubleVal2 As CustomControl.InputBox)
        '/* Default to true */
        FlagsControl1.FlagValue(cLoyaltyCustomerSearch.Flags.SimpleDisplayList) = True
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not objrec Is Nothing) Then
            ' Reads the saved first drop-down value, where 0 is RenvaDex.
            Me.m_eLoyaltyCardType = Me.m_objRec.m_lDropDownVal1
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cLoyaltyCustomerSearch.Flags) As Boolean
        Get
            ' SimpleDisplayList reads slot 1 of m_arrFlag1.
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
