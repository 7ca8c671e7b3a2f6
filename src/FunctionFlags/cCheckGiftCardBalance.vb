' Holds the settings for a gift card balance check. The constructor casts the record's drop-down
' number to eGiftCardSystem, and the default property reads flags by enum number. InitSetupScreen
' lists every eGiftCardSystem member in the combo, each carrying its enum value, then calls the
' base setup.
Namespace FunctionFlags
Public Class cCheckGiftCardBalance
    Inherits cBaseFunctionFlags
    Enum Flags
        NONE = 1
    End Enum

    ''' <summary>
    ''' The numbering skips 2, so a stored choice is the member number, not its position in the
    ''' list; for example, the third item, eToggle, carries 3.
    ''' </summary>
    Enum eGiftCardSystem
        eRenvaDex = 0
        eGivex = 1
        eToggle = 3
        eDidix = 4
        eComo = 5
        eEagleEye = 6
        eSodaVoucher = 7
        eViva = 8
        eGamma = 9
        eGuestVoucher = 10
    End Enum

    Public m_eGiftCardType As eGiftCardSystem

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            ' Without a record this stays 0 (eRenvaDex). CType keeps a stored number that matches
            ' no member.
            m_eGiftCardType = CType(m_objRec.m_lDropDownVal1, eGiftCardSystem)
        End If
    End Sub

    ''' <summary>
    ''' NONE = 1 is the only flag, so this reads m_arrFlag1(1).
    ''' </summary>
    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 500)
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("RenvaDex", cCheckGiftCardBalance.eGiftCardSystem.eRenvaDex))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Givex", cCheckGiftCardBalance.eGiftCardSystem.eGivex))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Toggle", cCheckGiftCardBalance.eGiftCardSystem.eToggle))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Didix", cCheckGiftCardBalance.eGiftCardSystem.eDidix))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Como", cCheckGiftCardBalance.eGiftCardSystem.eComo))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("EagleEye", cCheckGiftCardBalance.eGiftCardSystem.eEagleEye))
        ' The label text differs from the member name eSodaVoucher; the item carries the value 7.
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Soda", cCheckGiftCardBalance.eGiftCardSystem.eSodaVoucher))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Viva", cCheckGiftCardBalance.eGiftCardSystem.eViva))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Gamma", cCheckGiftCardBalance.eGiftCardSystem.eGamma))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("GuestVoucher", cCheckGiftCardBalance.eGiftCardSystem.eGuestVoucher))
        Combo1Enabled("System:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
