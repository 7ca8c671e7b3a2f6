' Holds the settings of a function that adds loyalty points. The constructor copies the record's
' drop-down number into m_ePointsSystem, and the default property reads a flag slot.
' InitSetupScreen fills the setup combo with the selectable systems before handing over to the
' base setup.
Namespace FunctionFlags
Public Class cAddLoyaltyPoints
    Inherits cBaseFunctionFlags
    Enum Flags
        NONE = 1
    End Enum

    Enum enumPointsSystem
        eNone = 0
        ePepperCheckIn = 1
        ePelviVio = 2
        ePepperCode = 3
    End Enum

    ''' <summary>
    ''' Stays eNone (0) when no record is present, because the constructor then skips the copy.
    ''' </summary>
    Public m_ePointsSystem As enumPointsSystem

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            m_ePointsSystem = CType(m_objRec.m_lDropDownVal1, enumPointsSystem)
        End If
    End Sub

    ''' <summary>
    ''' The enum value is used directly as the index into m_arrFlag1, so NONE reads slot 1.
    ''' </summary>
    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 500)
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("None", cAddLoyaltyPoints.enumPointsSystem.eNone))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Pepper Checkin", cAddLoyaltyPoints.enumPointsSystem.ePepperCheckIn))
        ' The label shown for ePelviVio differs from its member name; the item carries the value
        ' 2.
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Epos Manager", cAddLoyaltyPoints.enumPointsSystem.ePelviVio))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Pepper Code", cAddLoyaltyPoints.enumPointsSystem.ePepperCode))
        Combo1Enabled("System:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
