' Configures the print-bill function: two flags and a two-column printer combo built here from the
' printers table. The combo starts with fixed entries for prompting and for the local receipt,
' followed by each printer in PrinterNo order, and the constructor keeps the saved choice in
' m_lPrinter.
Namespace FunctionFlags

    Public Class cPrintBill
        Inherits cBaseFunctionFlags

        Public Enum Flags
            LoggOffClerk = 1
            PrintNewItemsOnly = 2
        End Enum

        ''' <summary>
        ''' Values offered by the combo: -1 for Prompt, 0 for Local Receipt, otherwise a printer
        ''' number such as 3.
        ''' </summary>
        Public m_lPrinter As Integer

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.LoggOffClerk) = "LogOff Clerk"
            m_objFlagsControl.FlagText(Flags.PrintNewItemsOnly) = "Print New Bill Items Only"
            Flags1Enabled(True)


            Dim objPrinters As New EposDatabase.cPrinters

            ' Item additions are wrapped in BeginUpdate and EndUpdate so the list is filled as one
            ' batch.
            m_objCombo1.BeginUpdate()
            m_objCombo1.Items.Clear()
            ' Column 1, 25 wide, shows the printer number; column 2, 400 wide, its description.
            m_objCombo1.AddCol(1, 25)
            m_objCombo1.AddCol(2, 400)

            Dim objItem As New CustomControl.ComboBoxExItem

            objItem.Item(1) = ""
            objItem.Item(2) = "Prompt"
            objItem.ItemData = -1
            m_objCombo1.Items.Add(objItem)


            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = ""
            objItem.Item(2) = "Local Receipt"
            objItem.ItemData = 0
            m_objCombo1.Items.Add(objItem)


            ' If the query cannot be opened the combo holds just the two fixed entries; Close
            ' still runs either way.
            If objPrinters.Open("SELECT PrinterNo,Description FROM " & objPrinters.TableName & " ORDER BY PrinterNo", True) = True Then
                While objPrinters.EOF = False

                    objItem = New CustomControl.ComboBoxExItem
                    objItem.Item(1) = objPrinters.LongValue("PrinterNo")
                    objItem.Item(2) = objPrinters.StringValue("Description")
                    objItem.ItemData = objPrinters.LongValue("PrinterNo")
                    m_objCombo1.Items.Add(objItem)

                    objPrinters.MoveNext()
                End While
            End If
            objPrinters.Close()

            m_objCombo1.EndUpdate()


            Combo1Enabled("Printer:")
            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_lPrinter = m_objRec.m_lDropDownVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class

End Namespace
