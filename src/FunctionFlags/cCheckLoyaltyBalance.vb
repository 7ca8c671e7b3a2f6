' Holds the settings for a loyalty balance check. The record's drop-down number becomes
' m_eLoyaltyType, and two flags are labelled for the setup screen. The combo lists all five
' eLoyaltyType members with their enum values before the base setup runs.
Namespace FunctionFlags
Public Class cCheckLoyaltyBalance
    Inherits cBaseFunctionFlags
    Enum Flags
        CheckCheckDigit = 1
        AlphaEntry = 2
    End Enum

    ''' <summary>
    ''' No member is numbered 2. These values are separate from cLoyalty.eLoyaltyType, where the
    ''' same names carry other numbers: eAtreemo is 3 here and 9 there.
    ''' </summary>
    Enum eLoyaltyType
        eRenvaDex = 0
        eGivex = 1
        eAtreemo = 3
        ePlaytechNeon = 4
        e5Loyalty = 5
    End Enum

    Public m_eLoyaltyType As eLoyaltyType

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            ' Stays at 0 (eRenvaDex) when there is no record. CType keeps a number that matches no
            ' member.
            m_eLoyaltyType = CType(m_objRec.m_lDropDownVal1, eLoyaltyType)
        End If
    End Sub

    ''' <summary>
    ''' The index is the flag's enum number, so CheckCheckDigit reads slot 1 and AlphaEntry reads
    ''' slot 2.
    ''' </summary>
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
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("RenvaDex", cCheckLoyaltyBalance.eLoyaltyType.eRenvaDex))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Givex", cCheckLoyaltyBalance.eLoyaltyType.eGivex))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Atreemo", cCheckLoyaltyBalance.eLoyaltyType.eAtreemo))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Playtech Neon", cCheckLoyaltyBalance.eLoyaltyType.ePlaytechNeon))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("5 Loyalty", cCheckLoyaltyBalance.eLoyaltyType.e5Loyalty))
        Combo1Enabled("System:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
