' Configures the view-receipts function with a clerk-filter combo of two fixed choices; the
' constructor copies the saved choice into m_lClerk.
Namespace FunctionFlags
    Public Class cViewReceipts
        Inherits cBaseFunctionFlags


        Public Enum Flags
            Flag1 = 1
        End Enum

        ''' <summary>
        ''' 0 is the All Clerks choice and 1 Current Clerk, matching the combo item data; a missing
        ''' record leaves 0.
        ''' </summary>
        Public m_lClerk As Long

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)


            'Clerk Filter
            m_objCombo1.Items.Clear()
            ' A single column 500 wide holds the choice text.
            m_objCombo1.AddCol(1, 500)
            Dim objItem As CustomControl.ComboBoxExItem

            objItem = New CustomControl.ComboBoxExItem("All Clerks", 0)
            m_objCombo1.Items.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem("Current Clerk", 1)
            m_objCombo1.Items.Add(objItem)


            ' Labelled only after both choices exist.
            Combo1Enabled("Clerk Filter:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_lClerk = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class

End Namespace
