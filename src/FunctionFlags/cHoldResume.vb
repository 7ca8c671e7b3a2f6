' Sets up order hold and resume. Combo 1 picks a print group category, and combo 2 picks hold,
' resume or automatic hold/resume. The constructor reads both picks from the record.
Namespace FunctionFlags
Public Class cHoldResume
    Inherits cBaseFunctionFlags

    Public Enum Flags
        None = 1
    End Enum

    ''' <summary>
    ''' eNONE (0) is not offered in the type combo, so m_iType holds it only when the record stores
    ''' 0 or there is no record.
    ''' </summary>
    Public Enum eHoldType
        eNONE = 0
        eHold = 1
        eResume = 2
        eAutoHoldResume = 3
    End Enum

    Public m_iPrinterGroup As Int32
    Public m_iType As eHoldType

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()

        Dim objPrintGroup As New cPrintGroup
        ' The print group object is needed only to fill the combo and is closed right after.
        objPrintGroup.InitCombo(Me.m_objCombo1, "None", "All Items")
        objPrintGroup.Close()

        Me.m_objCombo2.Items.Clear()
        Me.m_objCombo2.AddCol(1, 425)

        Dim objItem As New CustomControl.ComboBoxExItem

        objItem.Text(1) = "Hold Order"
        objItem.ItemData = eHoldType.eHold
        Me.m_objCombo2.Items.Add(objItem)

        ' Each choice needs its own item object, so the variable is pointed at a new one before
        ' the next Add.
        objItem = New CustomControl.ComboBoxExItem

        objItem.Text(1) = "Resume Order"
        objItem.ItemData = eHoldType.eResume
        Me.m_objCombo2.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem

        objItem.Text(1) = "Auto Hold/Resume"
        objItem.ItemData = eHoldType.eAutoHoldResume
        Me.m_objCombo2.Items.Add(objItem)

        Me.Combo1Enabled("Category:")
        Me.Combo2Enabled("Type:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            Me.m_iPrinterGroup = Me.m_objRec.m_lDropDownVal1
            ' Converted implicitly to eHoldType; for example, a stored 3 becomes eAutoHoldResume.
            Me.m_iType = Me.m_objRec.m_lDropDownVal2
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cHoldResume.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
