' Configures the tax shift function. It has two flags, one for prompting for a tax ID and one for
' printing a duplicate receipt, and a shift-number combo filled by cTaxRates. The constructor
' stores the chosen shift in m_iTaxShiftNo.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags
    Public Class cTaxShift
        Inherits cBaseFunctionFlags

        Public m_iTaxShiftNo As Integer

        Public Enum Flags
            PromptForTaxID = 1
            PrintDuplicateReceipt = 2
        End Enum


        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.PromptForTaxID) = "Prompt For TaxID"
            m_objFlagsControl.FlagText(Flags.PrintDuplicateReceipt) = "Print Duplicate Receipt"
            Flags1Enabled(True)

            ' The label is set before cTaxRates fills the combo, and both happen before the base
            ' setup.
            Combo1Enabled("Shift No:")

            Dim objTaxRates As New cTaxRates
            objTaxRates.InitTaxShiftCombo(m_objCombo1)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If Me.m_objRec Is Nothing = False Then
                ' The value is assigned into an Integer. Without a record, the shift number stays
                ' 0.
                Me.m_iTaxShiftNo = Me.m_objRec.m_lDropDownVal1
            End If

        End Sub
    End Class
End Namespace
