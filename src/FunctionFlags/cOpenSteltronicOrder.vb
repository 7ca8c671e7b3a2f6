' Holds the settings for opening an order by one of three entry methods. InitSetupScreen lists
' them in combo 1 with the enum value as ItemData, and the constructor reads the saved
' DropDownVal1 back into m_eEntryType.
Namespace FunctionFlags
Public Class cOpenSteltronicOrder
    Inherits cBaseFunctionFlags

    ''' <summary>
    ''' eList is 0 and the later members follow implicitly as 1 and 2, matching the ItemData set on
    ''' the combo items.
    ''' </summary>
    Enum enumEntryType
        eList = 0
        eLaneNo
        eOrderRef
    End Enum

    Enum Flags
        NONE = 1
    End Enum

    Public m_eEntryType As enumEntryType


    Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Dim objCombo As CustomControl.ComboBoxExItem

        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 500)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.ItemData = enumEntryType.eList
        objCombo.Text(1) = "List"
        m_objCombo1.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.ItemData = enumEntryType.eLaneNo
        objCombo.Text(1) = "Lane No"
        m_objCombo1.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.ItemData = enumEntryType.eOrderRef
        objCombo.Text(1) = "Order Ref"
        m_objCombo1.Items.Add(objCombo)

        Combo1Enabled("Entry Type:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        ' With no record, m_eEntryType stays at 0, that is eList.
        If m_objRec Is Nothing = False Then
            m_eEntryType = m_objRec.m_lDropDownVal1
        End If
    End Sub

End Class
End Namespace
