' Holds the settings for a paid-out function, combining a media restriction, two flags and a
' maximum value. The constructor copies the record's double and drop-down values into fields.
' InitSetupScreen fills the media combo, labels the flags and enables the value box before the
' base setup.
Namespace FunctionFlags
Public Class cPaidOut
    Inherits cBaseFunctionFlags
    Enum Flags
        PrintExtraReceiptWithSignature = 1
        PromptForDetails = 2
    End Enum

    Public m_dMaxValue As Double = 0
    ''' <summary>
    ''' Holds the raw drop-down number without casting it, and is 0 when no record is present.
    ''' </summary>
    Public m_lMediaRestriction As Long = 0

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            m_dMaxValue = m_objRec.m_dDoubleVal1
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

        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
        m_objFlagsControl.FlagText(Flags.PromptForDetails) = "Prompt For Details"
        Flags1Enabled(True)
        DoubleValue1Enabled(2, "Max Value:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
