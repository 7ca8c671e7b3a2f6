' Configures printing a receipt through a template: the first combo lists receipt designs with a
' "No Template" entry, the second lists printers with a "<Default>" entry. The constructor copies
' the two stored drop-down values into m_lTemplate and m_lPrinter.
Namespace FunctionFlags
    Public Class cPrintReceiptWithTemplate
        Inherits cBaseFunctionFlags

        'Print Templated Receipt Flags
        Public Enum Flags
            None = 1
        End Enum

        Public m_lTemplate As Long
        Public m_lPrinter As Long

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            Dim objReceiptDesignHead As New cReceiptDesignHead
            Dim objPrinters As New cPrinters


            objReceiptDesignHead.InitCombo(m_objCombo1, "No Template")
            ' Printers here come from cPrinters.InitCombo, not from the hand-built list used by
            ' the plain receipt and bill functions.
            objPrinters.InitCombo(m_objCombo2, "<Default>")

            Combo1Enabled("Template:")

            Combo2Enabled("Printer:")


            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_lTemplate = m_objRec.m_lDropDownVal1
                m_lPrinter = m_objRec.m_lDropDownVal2
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class

End Namespace
