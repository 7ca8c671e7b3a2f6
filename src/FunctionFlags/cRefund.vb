' Holds the settings for refunds. The record's drop-down number is cast to eRefundMethod, and
' three flag slots are labelled. The combo offers the three refund methods with their enum values
' before the base setup runs.
Namespace FunctionFlags
Public Class cRefund
    Inherits cBaseFunctionFlags


    ''' <summary>
    ''' Slot 1 still gets a label in setup, so PromptForReason and PrintExtraReceiptWithSignature
    ''' keep slots 2 and 3 and read those stored flags.
    ''' </summary>
    Enum Flags
        NOTUSED = 1
        PromptForReason = 2
        PrintExtraReceiptWithSignature = 3
    End Enum

    Enum eRefundMethod
        eAddBackToStock = 0
        eVOID = 1
        ePrompt = 2
    End Enum

    ''' <summary>
    ''' Is 0 (eAddBackToStock) when no record is present.
    ''' </summary>
    Public m_eRefundMethod As eRefundMethod

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If m_objRec IsNot Nothing Then
            ' CType keeps numbers outside 0 to 2 unchanged, even though no member matches them.
            m_eRefundMethod = CType(m_objRec.m_lDropDownVal1, eRefundMethod)
        End If
    End Sub

    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 700)
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Add Back To Stock", cRefund.eRefundMethod.eAddBackToStock))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Void", cRefund.eRefundMethod.eVOID))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Prompt", cRefund.eRefundMethod.ePrompt))
        Combo1Enabled("Refund Method:")

        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.NOTUSED) = "NOT USED"
        m_objFlagsControl.FlagText(Flags.PromptForReason) = "Prompt For Reason"
        m_objFlagsControl.FlagText(Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub


End Class
End Namespace
