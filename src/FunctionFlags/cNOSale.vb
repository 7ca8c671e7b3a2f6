' Holds the settings for the NOSALE function key: which drawer it opens, chosen in combo 1 and
' kept in DropDownVal1, plus two flags for printing a receipt and asking for a reason.
Namespace FunctionFlags
Public Class cNOSale
    Inherits cBaseFunctionFlags


    Public Enum Flags
        PrintReceipt = 1
        PromptForReason = 2
    End Enum


    Public m_iOpensDrawer As DrawerFlags


    Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property


    Public Overrides Sub SetDefaults(ByRef comDropDown1 As CustomControl.ComboBoxEx, ByRef comDropDown2 As CustomControl.ComboBoxEx, ByRef txtDoubleVal1 As CustomControl.InputBox, ByRef txtStringVal1 As CustomControl.InputBox, ByRef txtStringVal2 As CustomControl.InputBox, ByRef FlagsControl1 As CustomControl.FlagsControl, ByRef txtDoubleVal2 As CustomControl.InputBox)
        ' Only the first drop-down is touched. It preselects the drawer entry whose ItemData is 1
        ' and leaves the other passed controls unchanged.
        comDropDown1.SelectedItemData = 1
    End Sub


    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        ' InitDrawerCombo builds the drawer items before the combo is enabled and labelled.
        InitDrawerCombo(m_objCombo1)
        Combo1Enabled("Opens Drawer:")

        'flag options
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.PrintReceipt) = "Print NOSALE Receipt"
        m_objFlagsControl.FlagText(Flags.PromptForReason) = "Prompt For Reason"
        Flags1Enabled(True)

        MyBase.InitSetupScreen(objrec)
    End Sub


    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        ' Without a record, m_iOpensDrawer keeps its default value.
        If m_objRec Is Nothing = False Then
            m_iOpensDrawer = m_objRec.m_lDropDownVal1
        End If
    End Sub


End Class
End Namespace
