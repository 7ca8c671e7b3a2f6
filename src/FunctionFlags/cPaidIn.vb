' Holds the settings for a paid-in function: two flags and a maximum value copied from the
' record's double value. The setup screen labels both flags and enables a value box before the
' base setup.
Namespace FunctionFlags
Public Class cPaidIn
    Inherits cBaseFunctionFlags
    Enum Flags
        PrintExtraReceiptWithSignature = 1
        PromptForDetails = 2
    End Enum

    ''' <summary>
    ''' Stays 0 when there is no record to copy from.
    ''' </summary>
    Public m_dMaxValue As Double = 0

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            m_dMaxValue = m_objRec.m_dDoubleVal1
        End If
    End Sub

    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
        m_objFlagsControl.FlagText(Flags.PromptForDetails) = "Prompt For Details"
        Flags1Enabled(True)
        DoubleValue1Enabled(2, "Max Value:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
