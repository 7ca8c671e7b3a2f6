' Holds the settings for a table reservation key. It offers Keyboard or PreBooking in combo 1 and,
' when a record is given, reads the saved DropDownVal1 back into m_eFunctionType.
Namespace FunctionFlags
Public Class cTableReservationFunction
    Inherits cBaseFunctionFlags


    ''' <summary>
    ''' eKeyboard is 0 and ePreBooking is implicitly 1; these are the ItemData values of the two
    ''' combo entries.
    ''' </summary>
    Enum enumFunctionType
        eKeyboard = 0
        ePreBooking
    End Enum

    Enum Flags
        NONE = 1
    End Enum

    Public m_eFunctionType As enumFunctionType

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
        objCombo.ItemData = enumFunctionType.eKeyboard
        objCombo.Text(1) = "Keyboard"
        m_objCombo1.Items.Add(objCombo)

        objCombo = New CustomControl.ComboBoxExItem
        objCombo.ItemData = enumFunctionType.ePreBooking
        objCombo.Text(1) = "PreBooking"
        m_objCombo1.Items.Add(objCombo)

        Combo1Enabled("Function Type:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        ' A missing record leaves m_eFunctionType at 0, so it reads as eKeyboard.
        If m_objRec Is Nothing = False Then
            m_eFunctionType = m_objRec.m_lDropDownVal1
        End If
    End Sub

End Class
End Namespace
