' Configures a refund key. A combo selects how the original transaction is searched for, and two
' flags control an extra signed receipt and limiting results to this location. The constructor
' restores the search type from the saved drop-down value.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cRefundTransaction
  Inherits cBaseFunctionFlags

  ''' <summary>
  ''' Implicit numbering runs eNONE 0, eReceiptRef 1, eMyCheck_OLD 2, ePepperCustomer 3 and
  ''' ePepperOrderNo 4.
  ''' </summary>
  Public Enum eTransSearchType
    eNONE = 0
    eReceiptRef
    eMyCheck_OLD
    ePepperCustomer
    ePepperOrderNo
  End Enum

  Enum Flags
    PrintExtraReceiptWithSignature = 1
    ThisLocationOnly
  End Enum

  Public m_eSearchMethod As eTransSearchType

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 700)

    ' The combo offers the values 0, 1, 3 and 4, and eNONE is labelled List.
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("List", eTransSearchType.eNONE))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Receipt Ref", eTransSearchType.eReceiptRef))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Pepper Customer", eTransSearchType.ePepperCustomer))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Pepper OrderNo", eTransSearchType.ePepperOrderNo))

    Combo1Enabled("Search Type:")

    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
    m_objFlagsControl.FlagText(Flags.ThisLocationOnly) = "Transactions For This Location Only"

    Flags1Enabled(True)

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' A stored 3 reads back as ePepperCustomer. With no record the field stays eNONE.
            m_eSearchMethod = CType(m_objRec.m_lDropDownVal1, eTransSearchType)
        End If

    End Sub
End Class
End Namespace
