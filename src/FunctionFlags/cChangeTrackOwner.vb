' Describes the change-track-owner function, which has three check flags (Clerks, Tables, Tabs)
' and no combos. The setup screen labels the flags, and the default property reads their stored
' states by enum value.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags
    Public Class cChangeTrackOwner
        Inherits cBaseFunctionFlags

        Public Enum Flags
            Clerks = 1
            Tables = 2
            Tabs = 3
        End Enum


        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

            ' Labels are reset before the three used slots, 1 to 3, are named.
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.Clerks) = "Clerks"
            m_objFlagsControl.FlagText(Flags.Tables) = "Tables"
            m_objFlagsControl.FlagText(Flags.Tabs) = "Tabs"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)
        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)


        End Sub
    End Class
End Namespace
