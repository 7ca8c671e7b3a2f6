' Configures an instant KP message. Sixteen flags, labelled KP 1 to KP 16, mark where it is sent.
' Combo 1 picks a message from the KP reason codes or free text, and combo 2 chooses between the
' terminal's printer configuration and an override. The constructor reads both combo choices from
' the record, and the indexer reads each target flag back.
Namespace FunctionFlags
Public Class cInstantKPMessage
    Inherits cBaseFunctionFlags

    ''' <summary>
    ''' Member n is the flag for KP n, from 1 to 16, and also the slot read from m_arrFlag1.
    ''' </summary>
    Enum Flags
        SendToKP01 = 1
        SendToKP02 = 2
        SendToKP03 = 3
        SendToKP04 = 4
        SendToKP05 = 5
        SendToKP06 = 6
        SendToKP07 = 7
        SendToKP08 = 8
        SendToKP09 = 9
        SendToKP10 = 10
        SendToKP11 = 11
        SendToKP12 = 12
        SendToKP13 = 13
        SendToKP14 = 14
        SendToKP15 = 15
        SendToKP16 = 16
    End Enum

    ''' <summary>
    ''' Taken from the first drop-down value; the codes it can hold come from what cReasonCodes puts
    ''' in combo 1.
    ''' </summary>
    Public m_iKPMessageNo As Integer
    ''' <summary>
    ''' 0 to use the terminal configuration and 1 to override it, matching combo 2's item data.
    ''' </summary>
    Public m_iOverridePrinterEnablement As Integer


    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objFlagsControl.ClearFlagDescriptions()

        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP01) = "Sent To KP 1"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP02) = "Sent To KP 2"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP03) = "Sent To KP 3"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP04) = "Sent To KP 4"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP05) = "Sent To KP 5"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP06) = "Sent To KP 6"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP07) = "Sent To KP 7"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP08) = "Sent To KP 8"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP09) = "Sent To KP 9"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP10) = "Sent To KP 10"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP11) = "Sent To KP 11"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP12) = "Sent To KP 12"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP13) = "Sent To KP 13"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP14) = "Sent To KP 14"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP15) = "Sent To KP 15"
        Me.m_objFlagsControl.FlagText(cInstantKPMessage.Flags.SendToKP16) = "Sent To KP 16"

        Me.Flags1Enabled(True)

        ' Both combos are emptied before refilling; combo 1 is refilled by the reason-code helper
        ' and combo 2 below, after its column is added.
        Me.m_objCombo1.Items.Clear()
        Me.m_objCombo2.Items.Clear()

        ' The reason-code object is created only for this call and is not kept.
        Call New cReasonCodes().InitCombo(cReasonCodes.eReasonCodes.eKPMessages, Me.m_objCombo1, "<Free Text>")

        Me.m_objCombo2.AddCol(1, 900)
        Me.m_objCombo2.Items.Add(New CustomControl.ComboBoxExItem("Use Terminal Configuration", 0))
        ' Item data 1 is the override choice, the counterpart of value 1 in
        ' m_iOverridePrinterEnablement.
        Me.m_objCombo2.Items.Add(New CustomControl.ComboBoxExItem("Override Terminal Configuration", 1))

        Me.Combo1Enabled("Message:")
        Me.Combo2Enabled("Printer Enablement:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            Me.m_iKPMessageNo = Me.m_objRec.m_lDropDownVal1
            Me.m_iOverridePrinterEnablement = Me.m_objRec.m_lDropDownVal2
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cInstantKPMessage.Flags) As Boolean
        Get
            ' For example, obj(Flags.SendToKP12) returns m_arrFlag1(12).
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
