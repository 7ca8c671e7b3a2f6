' Configures entering a float: only an opens-drawer combo is shown, and the constructor keeps the
' saved drawer choice.
Namespace FunctionFlags
Public Class cEnterFloat
    Inherits cBaseFunctionFlags

    Enum Flags
        NONE = 1
    End Enum

    Public m_iOpensDrawer As DrawerFlags

    ''' <summary>
    ''' No flag descriptions are set here, so the NONE flag has no label.
    ''' </summary>
    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        cBaseFunctionFlags.InitDrawerCombo(Me.m_objCombo1)
        Me.Combo1Enabled("Opens Drawer:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            Me.m_iOpensDrawer = Me.m_objRec.m_lDropDownVal1
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cEnterFloat.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
