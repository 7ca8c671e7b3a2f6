' Configures the reorder function: a major-group combo headed by "<ALL>", a primary-group combo
' headed by "<BY MAJOR GROUP>", and four flags. The constructor loads the two stored drop-down
' values into m_iMajorGroup and m_iPrimaryGroup, and the indexer exposes the flags.
Namespace FunctionFlags
    Public Class cReOrder
        Inherits cBaseFunctionFlags

        'Reorder Flags
        Public Enum Flags
            SelectItems = 1
            AutoReorder = 2
            LastItemOnly = 3
            WholeOrder = 4
        End Enum

        Public m_iMajorGroup As Integer
        ''' <summary>
        ''' Filled from the second drop-down value, which the primary-group combo supplies.
        ''' </summary>
        Public m_iPrimaryGroup As Integer
        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            Dim objMajorGroup As New cMajorGroups
            Dim objPrimaryGroup As New cPrimaryGroups
            objPrimaryGroup.InitCombo(m_objCombo2, "<BY MAJOR GROUP>")
            objMajorGroup.InitCombo(m_objCombo1, "<ALL>")

            Combo1Enabled("Major Group:")
            Combo2Enabled("Primary Group:")

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.SelectItems) = "Select Items"
            m_objFlagsControl.FlagText(Flags.AutoReorder) = "Auto Reorder"
            m_objFlagsControl.FlagText(Flags.LastItemOnly) = "Last Item Only"
            m_objFlagsControl.FlagText(Flags.WholeOrder) = "Use Whole Order"

            Flags1Enabled(True)


            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_iMajorGroup = m_objRec.m_lDropDownVal1
                ' Both stay 0 when no record is given.
                m_iPrimaryGroup = m_objRec.m_lDropDownVal2
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                ' Flags map to slots 1 to 4, so WholeOrder, captioned "Use Whole Order", reads
                ' slot 4.
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class

End Namespace
