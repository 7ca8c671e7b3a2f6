' Holds the settings for loyalty rewards. The record's drop-down number becomes
' m_eLoyaltyCardType, and the setup combo lists all six members, from eNONE up, with their enum
' values before the base setup runs.
Namespace FunctionFlags
Public Class cLoyaltyRewards
    Inherits cBaseFunctionFlags
    Enum Flags
        NONE = 1
    End Enum

    ''' <summary>
    ''' Numbered differently from cLoyalty.eLoyaltyType: here 0 means none and eRenvaDex is 1.
    ''' Values cannot be copied between the two enums.
    ''' </summary>
    Enum eLoyaltyType
        eNONE = 0
        eRenvaDex = 1
        eComo = 2
        e5Loyalty = 3
        ePepper = 4
        eEagleEye = 5
    End Enum

    ''' <summary>
    ''' Defaults to eNONE (0) when no record is present, because the constructor skips the cast.
    ''' </summary>
    Public m_eLoyaltyCardType As eLoyaltyType

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            ' CType keeps numbers above 5 as they are, even though no member matches them.
            m_eLoyaltyCardType = CType(m_objRec.m_lDropDownVal1, eLoyaltyType)
        End If
    End Sub

    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 500)
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("NONE", cLoyaltyRewards.eLoyaltyType.eNONE))
        ' The label shown for eRenvaDex differs from its member name; the item carries the value
        ' 1.
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Epos Manager", cLoyaltyRewards.eLoyaltyType.eRenvaDex))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Como", cLoyaltyRewards.eLoyaltyType.eComo))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("5 Loyalty", cLoyaltyRewards.eLoyaltyType.e5Loyalty))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Pepper", cLoyaltyRewards.eLoyaltyType.ePepper))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Eagle Eye", cLoyaltyRewards.eLoyaltyType.eEagleEye))
        Combo1Enabled("System:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
