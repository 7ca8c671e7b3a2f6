' Holds the settings for a paid-out function. The constructor copies the record's double value and
' drop-down number into m_dValue and m_lMediaRestriction, and the setup screen gets a media combo
' and a value box.
Namespace FunctionFlags
Public Class cDRSPaidOut
    Inherits cBaseFunctionFlags
    Enum Flags
        NONE = 1
    End Enum

    Public m_dValue As Double = 0
    ''' <summary>
    ''' Left at 0 when no record is present.
    ''' </summary>
    Public m_lMediaRestriction As Long = 0

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            m_dValue = m_objRec.m_dDoubleVal1
            m_lMediaRestriction = m_objRec.m_lDropDownVal1
        End If
    End Sub

    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        Dim objData As New cMedia
        objData.InitCombo(m_objCombo1, "No Restriction")
        Combo1Enabled("Media Restriction:")
        DoubleValue1Enabled(2, "Value:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
