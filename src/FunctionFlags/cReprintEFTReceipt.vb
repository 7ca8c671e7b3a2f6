' Sets which copy of an EFT receipt a reprint key produces, either customer or merchant. This is
' done through one combo whose chosen number the constructor casts back to eEFTPrintType.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cReprintEFTReceipt
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' eReprintsCustomerReceipt is 0 and eReprintsMerchantReceipt is 1, matching the combo order.
  ''' </summary>
  Public Enum eEFTPrintType
        eReprintsCustomerReceipt
        eReprintsMerchantReceipt
  End Enum

  Public m_ePrintType As eEFTPrintType

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 800)

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Reprint Customer Receipt", eEFTPrintType.eReprintsCustomerReceipt))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Reprint Merchant Receipt", eEFTPrintType.eReprintsMerchantReceipt))
    Combo1Enabled("Type:")
    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' With no record m_ePrintType stays 0, which is the customer receipt.
            m_ePrintType = CType(m_objRec.m_lDropDownVal1, eEFTPrintType)
        End If

    End Sub
End Class
End Namespace
