' Configures the table-plan-level function with one combo of table plan levels headed by "<Prompt
' For Level>"; the constructor keeps the stored choice in m_lTablePlanLevel.
Namespace FunctionFlags
    Public Class cTablePlanLevel
        Inherits cBaseFunctionFlags

        'Table Plan Level Flags
        Public Enum Flags
            Flag1 = 1
        End Enum

        Public m_lTablePlanLevel As Integer

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            Dim objTablePlanHead As New cTablePlanHead
            ' No flag captions are set and Flags1Enabled is not called, so Flag1 gets no caption
            ' here.
            objTablePlanHead.InitCombo(m_objCombo1, "<Prompt For Level>")

            Combo1Enabled("Level:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                ' Left at 0 when no record exists.
                m_lTablePlanLevel = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class


End Namespace
