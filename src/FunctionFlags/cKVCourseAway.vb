' Configures a course-away function: the first combo lists print groups headed by a prompt entry,
' one flag is captioned, and the constructor keeps the saved group in m_lPrintGroup.
Namespace FunctionFlags

    Public Class cKVCourseAway
        Inherits cBaseFunctionFlags

        'Course Away Flags
        Public Enum Flags
            LogoffClerk = 1
        End Enum

        Public m_lPrintGroup As Integer
        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            Dim objPrintGroup As New cPrintGroup
            objPrintGroup.InitCombo(m_objCombo1, "<Prompt For Group>")

            Combo1Enabled("Print Group:")

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.LogoffClerk) = "Logoff Clerk"
            Flags1Enabled(True)

            ' The base setup is called last, after both the combo and the flag caption are in
            ' place.
            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                ' A missing record leaves the group at 0.
                m_lPrintGroup = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class


End Namespace
