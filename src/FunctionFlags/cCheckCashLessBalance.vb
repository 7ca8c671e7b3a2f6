' Holds the settings for a cashless balance check: the system is the record's drop-down number
' cast to cOptionsRec.eCashLessSystem, and the setup screen offers a single choice.
Namespace FunctionFlags
Public Class cCheckCashLessBalance
    Inherits cBaseFunctionFlags
    Enum Flags
        NONE = 1
    End Enum

    Public m_eCashLessType As cOptionsRec.eCashLessSystem

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            m_eCashLessType = CType(m_objRec.m_lDropDownVal1, cOptionsRec.eCashLessSystem)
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
        ' The only item offered carries the literal 0 rather than an enum member, so picking it
        ' corresponds to whichever eCashLessSystem member is numbered 0.
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("RenvaDex", 0))
        Combo1Enabled("System:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
