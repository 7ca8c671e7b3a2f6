' Configures the dutch-print function with a single flag, captioned "LogOff Clerk" for the setup
' screen; the constructor only passes the record to the base and the indexer reads the flag state.
Namespace FunctionFlags
    Public Class cDutchPrint
        Inherits cBaseFunctionFlags

        Public Enum Flags
            LoggOffClerk = 1
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.LoggOffClerk) = "LogOff Clerk"
            Flags1Enabled(True)


            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)
        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                ' Flags.LoggOffClerk is 1, so this reads slot 1.
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class

End Namespace
