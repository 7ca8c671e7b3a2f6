' Describes the setup options of an add-bill function: one flag, captioned for the setup screen,
' whose stored state is read back through the default indexer.
Namespace FunctionFlags
    Public Class cAddBill
        Inherits cBaseFunctionFlags


        Public Enum Flags
            PromptForTrackName = 1
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.PromptForTrackName) = "Prompt For Track Name"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                ' The enum value is used directly as the array index, so PromptForTrackName reads
                ' slot 1.
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class

End Namespace
