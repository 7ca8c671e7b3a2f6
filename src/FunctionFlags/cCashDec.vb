' Sets up cash declaration with an opens-drawer combo filled by the base helper. It also shows two
' flags, labelled for open tracks and for an extra receipt with signature. The constructor reads
' the saved drawer value.
Namespace FunctionFlags
Public Class cCashDec
    Inherits cBaseFunctionFlags

    Enum Flags
        NotAllowedIfOpenTracks = 1
        PrintExtraReceiptWithSignature = 2
    End Enum

    Public m_iOpensDrawer As DrawerFlags

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        cBaseFunctionFlags.InitDrawerCombo(Me.m_objCombo1)
        Me.Combo1Enabled("Opens Drawer:")

        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cCashDec.Flags.NotAllowedIfOpenTracks) = "Not Allowed If Open Tracks"
        Me.m_objFlagsControl.FlagText(cCashDec.Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
        Me.Flags1Enabled(True)

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            ' The drop-down value is converted implicitly to DrawerFlags; without a record the
            ' field keeps its zero value.
            Me.m_iOpensDrawer = Me.m_objRec.m_lDropDownVal1
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cCashDec.Flags) As Boolean
        Get
            ' PrintExtraReceiptWithSignature reads slot 2 of m_arrFlag1.
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
