' Holds the setup of the allocate-PLU-to-keyboard function: the first combo lists adjustment
' groups with a "<NONE>" entry, and the constructor copies the record's first drop-down value into
' m_lAdjustmentGroup.
Namespace FunctionFlags
    Public Class cAllocatePLUToKeyboardFlags
        Inherits cBaseFunctionFlags

        'Alloc Plu Flags
        Public Enum Flags
            NONE = 1
        End Enum

        Public m_lAdjustmentGroup As Long

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)
            'flags
            m_objFlagsControl.ClearFlagDescriptions()

            ' Flag captions are cleared and none are set, so the flag list carries no descriptions
            ' for this function.
            Dim objAdjustmentGroups As New cAdjustMentGroups
            objAdjustmentGroups.InitCombo(m_objCombo1, "<NONE>")

            Combo1Enabled("Adjustment Group:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                ' Only read when a record exists; otherwise the field stays 0.
                m_lAdjustmentGroup = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class


End Namespace
