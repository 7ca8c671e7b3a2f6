' Holds the settings for taking a deposit: one flag for an extra signed receipt, and a preset
' value copied from the record's double value. Both are set up on the screen before the base setup
' runs.
Namespace FunctionFlags
Public Class cDepositTaken
    Inherits cBaseFunctionFlags
    Enum Flags
        PrintExtraReceiptWithSignature = 1
    End Enum

    ''' <summary>
    ''' Remains 0 when the constructor gets no record.
    ''' </summary>
    Public m_dPresetValue As Double = 0

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            m_dPresetValue = m_objRec.m_dDoubleVal1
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
        Flags1Enabled(True)
        DoubleValue1Enabled(2, "Preset Value:")
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
