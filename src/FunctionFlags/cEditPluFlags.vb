' Configures the edit-PLU function through seven flags and no combos or value fields. Each enum
' member's number is both the caption slot given to FlagText and the array slot read by the
' indexer, so the setup screen and runtime reads line up only while those numbers match.
Namespace FunctionFlags


    Public Class cEditPluFlags
        Inherits cBaseFunctionFlags

        'Edit PLU Flags
        Public Enum Flags
            ShowPrices = 1
            ShowCondiments = 2
            ShowPluStock = 3
            DisableEditDescription = 4
            DisableEditKPDescription = 5
            ShowEditKeyboardDescription = 6
            ''' <summary>
            ''' A new flag needs the next number, 8, plus a matching FlagText line in
            ''' InitSetupScreen.
            ''' </summary>
            AllowEditOfAnyPLU = 7
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)
            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.ShowPrices) = "Show Prices"
            m_objFlagsControl.FlagText(Flags.ShowCondiments) = "Show Condiments"
            m_objFlagsControl.FlagText(Flags.ShowPluStock) = "Show Plu Stock"
            m_objFlagsControl.FlagText(Flags.DisableEditDescription) = "Disable Edit Description"
            m_objFlagsControl.FlagText(Flags.DisableEditKPDescription) = "Disable Edit KP Description"
            m_objFlagsControl.FlagText(Flags.ShowEditKeyboardDescription) = "Show Edit Keyboard Description"
            m_objFlagsControl.FlagText(Flags.AllowEditOfAnyPLU) = "Allow Edit Of Any PLU"
            Flags1Enabled(True)


            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                ' Because this is the default property, callers write flags(Flags.ShowPrices) and
                ' get slot 1; AllowEditOfAnyPLU reads slot 7.
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class

End Namespace
