' Holds the settings for adding a member. The constructor copies the record's drop-down number
' into m_eMemberType, and flags are read by enum number through the default property.
' InitSetupScreen labels two flag slots and lists two member types before the base setup runs.
Namespace FunctionFlags
Public Class cAddMember
    Inherits cBaseFunctionFlags
    Enum Flags
        CheckCheckDigit = 1
        AlphaEntry = 2
    End Enum

    Enum eMemberTypes
        eNone = 0
        eThankQ = 1
    End Enum

    Public m_eMemberType As eMemberTypes

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            m_eMemberType = CType(m_objRec.m_lDropDownVal1, eMemberTypes)
        End If
    End Sub

    ''' <summary>
    ''' Flags values are used directly as indexes, so for example AlphaEntry reads m_arrFlag1(2).
    ''' </summary>
    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.CheckCheckDigit) = "Check Check Digit"
        m_objFlagsControl.FlagText(Flags.AlphaEntry) = "Alpha Entry"
        Flags1Enabled(True)

        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 500)
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Not Set", eMemberTypes.eNone))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("ThankQ", eMemberTypes.eThankQ))
        Combo1Enabled("System:")
        ' Called last, after the flag texts and combo items are in place.
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
