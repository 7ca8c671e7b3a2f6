' Configures a wastage key. Four flags control prompting for a reason, printing an extra signed
' receipt, prompting for comments and hiding prices, and a combo chooses direct wastage or a
' wastage book. The constructor restores the chosen method from the saved drop-down value.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cWastage
  Inherits cBaseFunctionFlags

  ''' <summary>
  ''' Flags are numbered 1 to 4 in order, matching the labels set in InitSetupScreen.
  ''' </summary>
  Enum Flags
    PromptForReason = 1
    PrintExtraReceiptWithSignature
    PromptForComments
    DontPrintPricesOnReceipt
  End Enum

  ''' <summary>
  ''' eDirect is 0 and eWastageBook is 1, so with no record the method stays eDirect.
  ''' </summary>
  Public Enum eWastageMethod
    eDirect
    eWastageBook
  End Enum

  Public m_eWastageMethod As eWastageMethod

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.PromptForReason) = "Prompt For Reason"
    m_objFlagsControl.FlagText(Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
    m_objFlagsControl.FlagText(Flags.PromptForComments) = "Prompt For Comments"
    m_objFlagsControl.FlagText(Flags.DontPrintPricesOnReceipt) = "Dont Print Prices On Receipt"
    Flags1Enabled(True)

    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 500)

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Direct", eWastageMethod.eDirect))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("WastageBook", eWastageMethod.eWastageBook))
    Combo1Enabled("Wastage Method:")

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            m_eWastageMethod = CType(m_objRec.m_lDropDownVal1, eWastageMethod)
        End If

    End Sub
End Class
End Namespace
