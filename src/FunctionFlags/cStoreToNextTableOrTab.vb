' Holds the settings for storing to the next table or tab. The constructor casts the record's
' drop-down number to cTransaction.eTrackType, falling back to eNone if the cast throws, and
' eleven flags are read by enum number. InitSetupScreen offers three track types by literal number
' and labels every flag slot before the base setup.
Namespace FunctionFlags
Public Class cStoreToNextTableOrTab
    Inherits cBaseFunctionFlags
    Enum Flags
        PrintABill = 1
        PrintKPItemsToLocalReceipt = 2
        PrintBarCodeBillNo = 3
        PrintKPLocalWantCats = 4
        PrintKPLocalWantConsolidate = 5
        PrintABillOnlyIfKPItems = 6
        ClearTrackNumber = 7
        PrintBillNewItemsOnly = 8
        PromptForCustomerName = 9
        SendToKP = 10
        StoreSend = 11
    End Enum

    ''' <summary>
    ''' Without a record, the field keeps the enum's default of 0 rather than being set to eNone
    ''' explicitly.
    ''' </summary>
    Public m_eTrackType As cTransaction.eTrackType

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
        If (m_objRec IsNot Nothing) Then
            ' If the conversion throws, eNone is used instead, so construction still finishes.
            Try
                m_eTrackType = CType(m_objRec.m_lDropDownVal1, cTransaction.eTrackType)
            Catch ex As Exception
                m_eTrackType = cTransaction.eTrackType.eNone
            End Try
        End If
    End Sub

    ''' <summary>
    ''' For example, StoreSend reads m_arrFlag1(11).
    ''' </summary>
    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objCombo1.Items.Clear()
        m_objCombo1.AddCol(1, 500)
        ' These are literal numbers for cTransaction.eTrackType, not members: 0, 2 and 3, with 1
        ' not offered, so they must agree with that enum's values.
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("None", 0))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Table", 2))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Tab", 3))
        Combo1Enabled("Track Type:")

        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.PrintABill) = "Print A Bill"
        m_objFlagsControl.FlagText(Flags.PrintKPItemsToLocalReceipt) = "Print KP Items To Local Receipt"
        m_objFlagsControl.FlagText(Flags.PrintBarCodeBillNo) = "Print Barcode On Bill"
        m_objFlagsControl.FlagText(Flags.PrintKPLocalWantCats) = "Print KP Items To Local - By Group"
        m_objFlagsControl.FlagText(Flags.PrintKPLocalWantConsolidate) = "Print KP Items To Local - Consolidated"
        m_objFlagsControl.FlagText(Flags.PrintABillOnlyIfKPItems) = "Print A Bill - Only If KP Items"
        m_objFlagsControl.FlagText(Flags.ClearTrackNumber) = "Clear Track Number"
        m_objFlagsControl.FlagText(Flags.PrintBillNewItemsOnly) = "Print New Bill Items Only"
        m_objFlagsControl.FlagText(Flags.PromptForCustomerName) = "Prompt For Customer Name"
        m_objFlagsControl.FlagText(Flags.SendToKP) = "Send To KPs"
        m_objFlagsControl.FlagText(Flags.StoreSend) = "Store/Send"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
