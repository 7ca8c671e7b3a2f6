' Sets up cash lifts with the same drawer combo as the other drawer functions. It adds flags for
' clerk selection and for printing two confirmations. The constructor keeps the saved drawer
' choice in m_iOpensDrawer.
Namespace FunctionFlags
Public Class cCashLift
    Inherits cBaseFunctionFlags

    Enum Flags
        AllowClerkSelection = 1
        Print2Confirmations = 2
    End Enum

    Public m_iOpensDrawer As DrawerFlags
    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        cBaseFunctionFlags.InitDrawerCombo(Me.m_objCombo1)
        Me.Combo1Enabled("Opens Drawer:")

        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cCashLift.Flags.AllowClerkSelection) = "Allow Clerk Selection"
        Me.m_objFlagsControl.FlagText(cCashLift.Flags.Print2Confirmations) = "Print Two Confirmations"
        Me.Flags1Enabled(True)

        ' Base setup runs last, after the combo is filled and both flag labels are set.
        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            ' Only the drop-down value is read here; the flags come back through the indexer from
            ' the base array.
            Me.m_iOpensDrawer = Me.m_objRec.m_lDropDownVal1
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cCashLift.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
