' Holds the settings for a function key that pairs a media with a rounding type. InitSetupScreen
' fills combo 1 through cMedia, fills combo 2 with five rounding choices, labels the one flag,
' then runs the base setup. The constructor reads the two saved drop-down values back into
' m_lMediaNo and m_eType.
Namespace FunctionFlags
Public Class cIntelligentMedia
    Inherits cBaseFunctionFlags

    Enum Flags
        AutoPrefixCurrencySymbol = 1
    End Enum

    ''' <summary>
    ''' These values are stored as the ItemData of each combo 2 item. Numbering starts at 1, so a
    ''' zero left in the record matches no member.
    ''' </summary>
    Enum eIntelligentTypes
        eExactAmount = 1
        eNext10p = 2
        eNext100p = 3
        eNext500p = 4
        eNext1000p = 5
    End Enum


    Public m_lMediaNo As Long
    Public m_eType As eIntelligentTypes


    Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Dim objCombo As CustomControl.ComboBoxExItem

        Dim objMedia As New cMedia

        objMedia.InitCombo(m_objCombo1, "")

        m_objCombo2.Items.Clear()
        ' There is one display column, index 1, width 500, and each item's caption is written to
        ' Text(1).
        m_objCombo2.AddCol(1, 500)

        'flag options
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.AutoPrefixCurrencySymbol) = "Auto Prefix Currency Symbol"
        Flags1Enabled(True)


        Combo1Enabled("Intelligent Media:")
        Combo2Enabled("Intelligent Type:")

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.Text(1) = "Exact Amount"
        objCombo.ItemData = eIntelligentTypes.eExactAmount
        m_objCombo2.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.Text(1) = "Nearest 0.10"
        objCombo.ItemData = eIntelligentTypes.eNext10p
        m_objCombo2.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.Text(1) = "Nearest 1.00"
        objCombo.ItemData = eIntelligentTypes.eNext100p
        m_objCombo2.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.Text(1) = "Nearest 5.00"
        objCombo.ItemData = eIntelligentTypes.eNext500p
        m_objCombo2.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.Text(1) = "Nearest 10.00"
        objCombo.ItemData = eIntelligentTypes.eNext1000p
        m_objCombo2.Items.Add(objCombo)

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        ' With no record both fields keep their zero defaults, so m_eType is 0, which is not one
        ' of the listed types.
        If m_objRec Is Nothing = False Then
            m_lMediaNo = m_objRec.m_lDropDownVal1
            m_eType = m_objRec.m_lDropDownVal2
        End If
    End Sub


End Class
End Namespace
