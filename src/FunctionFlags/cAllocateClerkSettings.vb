' Configures clerk-settings allocation with an opens-drawer combo, filled by the base drawer
' helper, and a clerk-selection flag. The constructor copies the saved drop-down value into
' m_iOpensDrawer.
Namespace FunctionFlags
Public Class cAllocateClerkSettings
    Inherits cBaseFunctionFlags
    Enum Flags
        AllowClerkSelection = 1
    End Enum

    ''' <summary>
    ''' Stays at the enum's zero value when the constructor gets no record.
    ''' </summary>
    Public m_iOpensDrawer As DrawerFlags

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        ' Called through the base class name, so the same fill serves every drawer-based function
        ' here.
        cBaseFunctionFlags.InitDrawerCombo(Me.m_objCombo1)
        Me.Combo1Enabled("Opens Drawer:")

        Me.m_objFlagsControl.ClearFlagDescriptions()
        Me.m_objFlagsControl.FlagText(cAllocateClerkSettings.Flags.AllowClerkSelection) = "Allow Clerk Selection"
        Me.Flags1Enabled(True)

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            Me.m_iOpensDrawer = Me.m_objRec.m_lDropDownVal1
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cAllocateClerkSettings.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
