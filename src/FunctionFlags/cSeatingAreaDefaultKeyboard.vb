' Configures the seating-area default keyboard function: the first combo offers the main keyboard
' and ten numbered keyboards, and the constructor stores the chosen position in
' m_iDefaultKeyboardPos.
Namespace FunctionFlags


    Public Class cSeatingAreaDefaultKeyboard
        Inherits cBaseFunctionFlags

        'Seating Area Default Keyboard Flags
        Public Enum Flags
            None = 1
        End Enum

        Public m_iDefaultKeyboardPos As Integer

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)

            ' The combo is labelled before its items are added here, the reverse of most functions
            ' in this group.
            Combo1Enabled("Default Keyboard:")

            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Default Main Keyboard", 0))
            ' Adds values 1 to 10, so position 3 is shown as "Default Keyboard 3"; with the main
            ' keyboard at 0 the list has eleven items.
            For i As Integer = 1 To 10
                m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Default Keyboard " & i, i))
            Next i


            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_iDefaultKeyboardPos = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property


    End Class


End Namespace
