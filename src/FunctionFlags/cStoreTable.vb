' Holds ten flags for storing a table, read by enum number through the default property, and
' labels each slot on the setup screen before the base setup. The constructor copies no record
' values itself.
Namespace FunctionFlags
Public Class cStoreTable
    Inherits cBaseFunctionFlags
    ''' <summary>
    ''' Slots 1 to 8 carry the same names as in cStoreToNextTableOrTab, but 9 and 10 mean different
    ''' things there, so the two flag sets match only up to slot 8.
    ''' </summary>
    Enum Flags
        PrintABill = 1
        PrintKPItemsToLocalReceipt = 2
        PrintBarCodeBillNo = 3
        PrintKPLocalWantCats = 4
        PrintKPLocalWantConsolidate = 5
        PrintABillOnlyIfKPItems = 6
        ClearTrackNumber = 7
        PrintBillNewItemsOnly = 8
        DontSendToKPs = 9
        ShowKPPreview = 10
    End Enum

    Public Sub New(objrec As cFunctionsRec)
        MyBase.New(objrec)
        'all base class
    End Sub

    Default Public ReadOnly Property GetFlag(eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(objrec As cFunctionsRec)
        m_objFlagsControl.ClearFlagDescriptions()
        m_objFlagsControl.FlagText(Flags.PrintABill) = "Print A Bill"
        ' This label names both the local receipt and KPs, unlike the shorter text for the same
        ' slot in cStoreToNextTableOrTab.
        m_objFlagsControl.FlagText(Flags.PrintKPItemsToLocalReceipt) = "Print KP Items To Local Receipt And KPs"
        m_objFlagsControl.FlagText(Flags.PrintBarCodeBillNo) = "Print Barcode On Bill"
        m_objFlagsControl.FlagText(Flags.PrintKPLocalWantCats) = "Print KP Items To Local - By Group"
        m_objFlagsControl.FlagText(Flags.PrintKPLocalWantConsolidate) = "Print KP Items To Local - Consolidated"
        m_objFlagsControl.FlagText(Flags.PrintABillOnlyIfKPItems) = "Print A Bill - Only If KP Items"
        m_objFlagsControl.FlagText(Flags.ClearTrackNumber) = "Clear Track Number"
        m_objFlagsControl.FlagText(Flags.PrintBillNewItemsOnly) = "Print New Bill Items Only"
        m_objFlagsControl.FlagText(Flags.DontSendToKPs) = "Dont Send To KPs"
        m_objFlagsControl.FlagText(Flags.ShowKPPreview) = "Show KP Preview"
        Flags1Enabled(True)
        MyBase.InitSetupScreen(objrec)
    End Sub

End Class
End Namespace
