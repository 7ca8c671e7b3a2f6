' Configures the price-check function with two flags, captioned on the setup screen and read back
' by enum number through the default indexer; no combo or value fields are used.
Namespace FunctionFlags
    Public Class cPriceCheck
        Inherits cBaseFunctionFlags

        Public Enum Flags
            PriceCheckUntilToggleOff = 1
            PromptToSellItem = 2
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.PriceCheckUntilToggleOff) = "Price Check Until Toggle Off"
            m_objFlagsControl.FlagText(Flags.PromptToSellItem) = "Prompt To Sell Item"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            ' Nothing beyond the base constructor runs, since the function stores no combo or
            ' value fields.
            MyBase.New(objrec)

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                ' PriceCheckUntilToggleOff reads slot 1 and PromptToSellItem slot 2.
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class

End Namespace
