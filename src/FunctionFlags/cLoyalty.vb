' Holds the settings for a loyalty function. The constructor casts the record's drop-down number
' to eLoyaltyType, and the default property reads the two flags by enum number. InitSetupScreen
' labels the flags and lists the loyalty systems in the combo, each item carrying its enum value,
' before calling the base setup.
Namespace FunctionFlags
Public Class cLoyalty
    Inherits cBaseFunctionFlags
    Enum Flags
        CheckCheckDigit = 1
        AlphaEntry = 2
    End Enum

    ''' <summary>
    ''' These numbers are what records hold, so renumbering or reusing a member changes what
    ''' existing records select. cLoyaltyRewards and cCheckLoyaltyBalance use other numbers for
    ''' similar names.
    ''' </summary>
    Enum eLoyaltyType
        eRenvaDex = 0
        eGivex = 1
        e3rdParty = 2
        eComo = 3
        e5Loyalty = 4
        ePepper = 5
        ePepperQRCode = 6
        ''' <summary>
        ''' The combo lists every member except this one, so a record already holding 7 still
        ''' converts to it here, but setup offers no item with that value.
        ''' </summary>
        ePayPal_OLD = 7
        ePepperManualCheckin = 8
        eAtreemo = 9
        ePlaytechNeon = 10
        eEagleEyeStampCard = 11
        eEagleEyeReward = 12
    End Enum

    Public m_eLoyaltyCardType As eLoyaltyType

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            ' Without a record this stays at 0 (eRenvaDex). CType keeps a stored number that
            ' matches no member.
            m_eLoyaltyCardType = CType(m_objRec.m_lDropDownVal1, eLoyaltyType)
        End If
    End Sub

    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.CheckCheckDigit) = "Check Check Digit"
        m_objFlagsControl.FlagText(Flags.AlphaEntry) = "Alpha Entry"
        Flags1Enabled(True)

        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 500)
        ' Items carry enum members rather than list positions, so after the skipped 7 the eighth
        ' item carries 8.
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("RenvaDex", eLoyaltyType.eRenvaDex))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Givex", eLoyaltyType.eGivex))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("3rd Party", eLoyaltyType.e3rdParty))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Como", eLoyaltyType.eComo))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("5 Loyalty", eLoyaltyType.e5Loyalty))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Pepper", eLoyaltyType.ePepper))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Pepper QRCode", eLoyaltyType.ePepperQRCode))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Pepper Manual Checkin", eLoyaltyType.ePepperManualCheckin))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Atreemo", eLoyaltyType.eAtreemo))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("PlayTech Neon", eLoyaltyType.ePlaytechNeon))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("EagleEye Stamp Card", eLoyaltyType.eEagleEyeStampCard))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("EagleEye Reward", eLoyaltyType.eEagleEyeReward))

        Combo1Enabled("System:")
        MyBase.InitSetupScreen(objrec)
    End Sub


End Class
End Namespace
