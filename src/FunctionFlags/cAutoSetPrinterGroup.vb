' Configures the auto-set-printer-group function: the first combo is filled from the print groups
' with two leading choices, and the saved first drop-down value becomes m_lPrinterGroup.
Namespace FunctionFlags

    Public Class cAutoSetPrinterGroup
        Inherits cBaseFunctionFlags

        'Auto Set Printer Group Flags
        Public Enum Flags
            NONE = 1
        End Enum

        Public m_lPrinterGroup As Long = 0

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            Dim objPrintGroup As New cPrintGroup
            ' Unlike the single-placeholder InitCombo used by other functions, InitCombo2 takes
            ' two leading entries, here an automatic next group and a prompt.
            objPrintGroup.InitCombo2(m_objCombo1, "<Auto Next Group>", "<Prompt For Group>")

            Combo1Enabled("Print Group:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_lPrinterGroup = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class
End Namespace
