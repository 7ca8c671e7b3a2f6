' Configures a gift-card function key. The setup screen offers a value field, an Add To SubTotal
' flag and a system combo, and the constructor unpacks the saved record into m_dValue and
' m_eGiftCardType. InitSetupScreen builds all of these controls before handing over to the base
' class.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cAddGiftCard
  Inherits cBaseFunctionFlags

  ''' <summary>
  ''' Values follow declaration order, so eRenvaDex is 0, eComo is 1 and eToggle is 2.
  ''' </summary>
  Public Enum eGiftCardType
    eRenvaDex
    eComo
    eToggle
  End Enum

  Enum Flags
    AddToSubTotal = 1
  End Enum

  ''' <summary>
  ''' Indexes m_arrFlag1 directly by the flag's number, so AddToSubTotal reads element 1.
  ''' </summary>
  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public m_dValue As Double
  Public m_eGiftCardType As eGiftCardType

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

    DoubleValue1Enabled(2, "Value:")

    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.AddToSubTotal) = "Add To SubTotal"
    Flags1Enabled(True)

    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 500)

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("RenvaDex", eGiftCardType.eRenvaDex))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Como", eGiftCardType.eComo))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Toggle", eGiftCardType.eToggle))
    Combo1Enabled("System:")

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            m_dValue = m_objRec.m_dDoubleVal1
            ' A stored drop-down value of 2 casts to eToggle. The cast does not check that the
            ' number is one of the three members.
            m_eGiftCardType = CType(m_objRec.m_lDropDownVal1, eGiftCardType)
        End If

    End Sub
End Class
End Namespace
