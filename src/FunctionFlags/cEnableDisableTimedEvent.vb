' Sets up enabling or disabling a timed event for the day. Combo 1 lists events, and combo 2
' offers enable (0) or disable (1). The constructor reads both choices from the record's two
' drop-down values.
Namespace FunctionFlags
Public Class cEnableDisableTimedEvent
    Inherits cBaseFunctionFlags

    Enum Flags
        None = 1
    End Enum

    Public m_lEventNo As Int64
    Public m_iType As Integer

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        '/* Clear Flags for this screen */
        Me.m_objFlagsControl.ClearFlagDescriptions()

        '/* Event */
        Dim objTimedEvent As New cTimedEvent
        objTimedEvent.InitCombo(Me.m_objCombo1, "None")
        ' The helper object is needed only to fill the combo and is closed straight after.
        objTimedEvent.Close()

        '/* Type Enable/Disable */
        Me.m_objCombo2.Items.Clear()
        Me.m_objCombo2.AddCol(1, 625)

        Dim objComboItem As New CustomControl.ComboBoxExItem

        objComboItem.ItemData = 0
        objComboItem.Text(1) = "Enable Event For Day"
        Me.m_objCombo2.Items.Add(objComboItem)

        ' A fresh item is required, because adding the same instance again would put one object in
        ' the list twice.
        objComboItem = New CustomControl.ComboBoxExItem

        objComboItem.ItemData = 1
        objComboItem.Text(1) = "Disable Event For Day"
        Me.m_objCombo2.Items.Add(objComboItem)

        Me.Combo1Enabled("Event:")
        Me.Combo2Enabled("Type:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            Me.m_lEventNo = Me.m_objRec.m_lDropDownVal1
            ' 0 means enable for the day and 1 means disable, matching the items above.
            Me.m_iType = Me.m_objRec.m_lDropDownVal2
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cEnableDisableTimedEvent.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
