' Configures the buzz-pager function: the first combo lists pagers headed by a "Prompt" entry, and
' the constructor loads the stored choice into m_lPager.
Namespace FunctionFlags


    Public Class cBuzzPager
        Inherits cBaseFunctionFlags

        'Buzz Pager Flags
        Public Enum Flags
            NONE = 1
        End Enum

        Public m_lPager As Long

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            Dim objPagers As New cPagers
            objPagers.InitCombo(m_objCombo1, "Prompt")

            Combo1Enabled("Pager:")

            ' The base setup runs only after the combo is filled and labelled.
            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                ' Without a record the pager stays 0.
                m_lPager = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class

End Namespace
