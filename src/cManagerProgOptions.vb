' Fills a list control with the numbered menu of manager programming options, so an operator can
' pick a maintenance or install task and the program can tell which one was chosen. There are two
' overloads with the same set of rows. One writes to the custom ListBoxEx control and the other to
' a standard WinForms ListView. Every row carries a display number, a caption and the matching
' eProgrammingOptions value, and the code that handles a selection reads that value back from
' ItemData or Tag. The display numbers in both overloads equal the enum's integer values, so the
' enum and both row lists must change together.
Imports CustomControl
''' <summary>
''' Keeps no fields, so each call rebuilds its target list from nothing and the class can be created
''' and discarded around a single call.
''' </summary>
Public Class cManagerProgOptions

    ''' <summary>
    ''' Identifies each programming option by value, and that value is stored on every list row.
    ''' Values count up by one from eNone = 0, except for the explicit jump at eUpdateSoftware.
    ''' Inserting a member in the middle shifts every later value and breaks the hard-coded row
    ''' numbers in both InitListView overloads, so new options belong at the end.
    ''' </summary>
    Public Enum eProgrammingOptions
        ''' <summary>
        ''' Value 0. Neither overload adds a row for it, so it is left free to mean that no option
        ''' is chosen.
        ''' </summary>
        eNone
        ''' <summary>
        ''' Value 1, which is the first row in both lists, shown as "1".
        ''' </summary>
        eClearAllSalesData
        eClearAllTracks
        eDeleteAllPlus
        eResetTrackLocks
        eEnterPaymentCode
        eBackupProgram
        eRestoreProgram
        ''' <summary>
        ''' Value 8, the last option before the gap in the numbering.
        ''' </summary>
        eSellOneOfEachPLU
        ''' <summary>
        ''' Set explicitly to 10, so no member has the value 9 and the lists go from row 8 straight
        ''' to row 10. Every member below takes the previous value plus one, ending at
        ''' eTriggerHeartBeat = 59.
        ''' </summary>
        eUpdateSoftware = 10
        eInitIRC
        eSwapToBackup
        eCleanUpDatabase
        eEditGT2Total
        eSetDateTime
        eInitDemoProgram
        eSendProgramToDeveloper
        eInsatllBiometrics
        eBackupSQLDatabase
        eDeleteAllFunctions
        eDeleteAllClerks
        eCheckDisk
        eDeleteCorruptTracks
        eMaxEposServer
        eInstallCashDrawer
        eDebugBioMetrics
        eAddFireWallRules
        eInstallPaySenseV2
        eInstallPaySenseV1
        eInstallPayManager
        eInstallWorldPayPayAtTable
        eInstallWorldPayPayRetail
        eClearStockCountDown
        eClearAllWebOrders
        eCheckWindowsUpdates
        eSQLConfig
        eInstallCodec
        eResyncBackUpTracks
        eDeleteAllKioskOrders
        eInstallOneWire
        eInstallTLS12Fix
        eSendFontsToPelviVio
        eCheckTLS
        eInstallSagePay
        eInstallTMTUSBDrivers
        eConnectionTester
        eDotNet40Install
        eInstallEFTConnectV3
        eRestartBioMetric
        eCleanUpTracking
        eAddDatabase
        eDeleteAllRoomChargeCodes
        eChangeEnviroment
        eBetaRelease
        eShowFiscalErrors
        eDeleteAllInStoreOrders
        eSetPlatform
        eSetManualEod
        ''' <summary>
        ''' Value 59, the last row in both lists. A new option added after it takes 60 and needs a
        ''' row with the number 60 in each overload.
        ''' </summary>
        eTriggerHeartBeat
    End Enum

    ''' <summary>
    ''' Rebuilds the custom ListBoxEx with one row per option except eNone, 58 rows in all, in
    ''' ascending enum order. Each row puts its number in cell (1,1) as an Integer and its caption
    ''' in cell (2,1), and it stores the enum value in ItemData. The function returns True
    ''' unconditionally, since nothing in it tests for or reports a failure. The ListView overload
    ''' with the same name is picked by the argument's type.
    ''' </summary>
    Public Function InitListView(objView As ListBoxEx) As Boolean

        ' Holds back redrawing while the 58 rows are added, so the control does not repaint once
        ' for each Add; EndUpdate at the end lets it draw again.
        objView.BeginUpdate()
        ' Empties the list first, so calling this again replaces the rows instead of adding a
        ' second copy of each one.
        objView.Items.Clear()

        ' The first row reuses the item made by this declaration. Each later row assigns a new
        ' instance, so no two rows share one item object.
        Dim lvItem As New CustomControl.ListBoxEx.ListBoxExItem

        ' The number shown here is the same integer as the enum value stored in ItemData below.
        ' For example, row 1 carries eClearAllSalesData, which is 1.
        lvItem(1, 1) = 1
        lvItem(2, 1) = "Clear All Sales Data"
        ' ItemData is what the selection handling should test. Captions and display numbers are
        ' only for the operator to read.
        lvItem.ItemData = eProgrammingOptions.eClearAllSalesData
        ' Rows appear in the order they are added, so this sequence sets the on-screen order,
        ' which is ascending by enum value.
        objView.Items.Add(lvItem)

        ' Creates a fresh item before filling it. If the previous instance were reused, its cells
        ' would be overwritten and the same object would be added twice.
        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 2
        lvItem(2, 1) = "Clear All Tracks"
        lvItem.ItemData = eProgrammingOptions.eClearAllTracks
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 3
        lvItem(2, 1) = "Delete All Plus"
        lvItem.ItemData = eProgrammingOptions.eDeleteAllPlus
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 4
        lvItem(2, 1) = "Reset Track Locks"
        lvItem.ItemData = eProgrammingOptions.eResetTrackLocks
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 5
        lvItem(2, 1) = "Enter Payment Code"
        lvItem.ItemData = eProgrammingOptions.eEnterPaymentCode
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 6
        lvItem(2, 1) = "Backup Program"
        lvItem.ItemData = eProgrammingOptions.eBackupProgram
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 7
        lvItem(2, 1) = "Restore Program"
        lvItem.ItemData = eProgrammingOptions.eRestoreProgram
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 8
        lvItem(2, 1) = "Sell One Of Each PLU"
        lvItem.ItemData = eProgrammingOptions.eSellOneOfEachPLU
        objView.Items.Add(lvItem)

        ' The number jumps from 8 to 10 here because eUpdateSoftware is set to 10 in the enum and
        ' no option has the value 9.
        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 10
        lvItem(2, 1) = "Update Software"
        lvItem.ItemData = eProgrammingOptions.eUpdateSoftware
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 11
        lvItem(2, 1) = "Initialize IRC"
        lvItem.ItemData = eProgrammingOptions.eInitIRC
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        ' The value 12 matches eSwapToBackup, although the caption says "Make Backup The Master".
        ' The row is tied to its option by ItemData, not by matching the text.
        lvItem(1, 1) = 12
        lvItem(2, 1) = "Make Backup The Master"
        lvItem.ItemData = eProgrammingOptions.eSwapToBackup
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 13
        lvItem(2, 1) = "CleanUp Database"
        lvItem.ItemData = eProgrammingOptions.eCleanUpDatabase
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 14
        lvItem(2, 1) = "Edit GT2 Total"
        lvItem.ItemData = eProgrammingOptions.eEditGT2Total
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 15
        lvItem(2, 1) = "Set Date Time"
        lvItem.ItemData = eProgrammingOptions.eSetDateTime
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 16
        lvItem(2, 1) = "Initialize Demo Program"
        lvItem.ItemData = eProgrammingOptions.eInitDemoProgram
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        ' Row 17 is eSendProgramToDeveloper, whose caption describes emailing the program.
        lvItem(1, 1) = 17
        lvItem(2, 1) = "Email Program To Development"
        lvItem.ItemData = eProgrammingOptions.eSendProgramToDeveloper
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 18
        lvItem(2, 1) = "Install BioMetrics"
        ' The enum member's spelling is used here exactly as it is declared.
        lvItem.ItemData = eProgrammingOptions.eInsatllBiometrics
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 19
        lvItem(2, 1) = "Backup SQL Database"
        lvItem.ItemData = eProgrammingOptions.eBackupSQLDatabase
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 20
        lvItem(2, 1) = "Delete All Functions"
        lvItem.ItemData = eProgrammingOptions.eDeleteAllFunctions
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 21
        lvItem(2, 1) = "Delete All Clerks"
        lvItem.ItemData = eProgrammingOptions.eDeleteAllClerks
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 22
        lvItem(2, 1) = "Run CheckDisk"
        lvItem.ItemData = eProgrammingOptions.eCheckDisk
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 23
        lvItem(2, 1) = "Delete Corrupt Tracks"
        lvItem.ItemData = eProgrammingOptions.eDeleteCorruptTracks
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 24
        lvItem(2, 1) = "Show EposServer"
        ' Row 24 holds eMaxEposServer, while its caption reads "Show EposServer".
        lvItem.ItemData = eProgrammingOptions.eMaxEposServer
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 25
        lvItem(2, 1) = "Install CashDrawer"
        lvItem.ItemData = eProgrammingOptions.eInstallCashDrawer
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 26
        lvItem(2, 1) = "Debug BioMetrics"
        lvItem.ItemData = eProgrammingOptions.eDebugBioMetrics
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 27
        lvItem(2, 1) = "Add Firewall rules"
        lvItem.ItemData = eProgrammingOptions.eAddFireWallRules
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 28
        lvItem(2, 1) = "Install PaySense V2"
        lvItem.ItemData = eProgrammingOptions.eInstallPaySenseV2
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 29
        lvItem(2, 1) = "Install PaySense V1"
        lvItem.ItemData = eProgrammingOptions.eInstallPaySenseV1
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 30
        lvItem(2, 1) = "Install PayManager"
        lvItem.ItemData = eProgrammingOptions.eInstallPayManager
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 31
        lvItem(2, 1) = "Install WorldPay PayAtTable"
        lvItem.ItemData = eProgrammingOptions.eInstallWorldPayPayAtTable
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 32
        lvItem(2, 1) = "Install WorldPay PayRetail"
        lvItem.ItemData = eProgrammingOptions.eInstallWorldPayPayRetail
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 33
        lvItem(2, 1) = "Clear Stock Count Down"
        lvItem.ItemData = eProgrammingOptions.eClearStockCountDown
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 34
        lvItem(2, 1) = "Clear All Web Orders"
        ' Row 34 is eClearAllWebOrders. The other overload gives this row slightly different
        ' caption text, so code must not match rows across the two controls by caption.
        lvItem.ItemData = eProgrammingOptions.eClearAllWebOrders
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 35
        lvItem(2, 1) = "Check Windows Updates"
        lvItem.ItemData = eProgrammingOptions.eCheckWindowsUpdates
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 36
        lvItem(2, 1) = "SQL Config"
        lvItem.ItemData = eProgrammingOptions.eSQLConfig
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 37
        lvItem(2, 1) = "Install Codec"
        lvItem.ItemData = eProgrammingOptions.eInstallCodec
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 38
        lvItem(2, 1) = "Resync Backup Tracks"
        lvItem.ItemData = eProgrammingOptions.eResyncBackUpTracks
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 39
        lvItem(2, 1) = "Delete All Kiosk Orders"
        lvItem.ItemData = eProgrammingOptions.eDeleteAllKioskOrders
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 40
        lvItem(2, 1) = "Install OneWire"
        lvItem.ItemData = eProgrammingOptions.eInstallOneWire
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 41
        lvItem(2, 1) = "Install TLS12 Fix"
        lvItem.ItemData = eProgrammingOptions.eInstallTLS12Fix
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 42
        lvItem(2, 1) = "Send Fonts To PelviVio"
        lvItem.ItemData = eProgrammingOptions.eSendFontsToPelviVio
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 43
        lvItem(2, 1) = "Check TLS"
        lvItem.ItemData = eProgrammingOptions.eCheckTLS
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 44
        lvItem(2, 1) = "Install SagePay"
        lvItem.ItemData = eProgrammingOptions.eInstallSagePay
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 45
        lvItem(2, 1) = "Install TMT USB Drivers"
        lvItem.ItemData = eProgrammingOptions.eInstallTMTUSBDrivers
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 46
        lvItem(2, 1) = "Connection Tester"
        lvItem.ItemData = eProgrammingOptions.eConnectionTester
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 47
        lvItem(2, 1) = "Install .Net 4.0"
        lvItem.ItemData = eProgrammingOptions.eDotNet40Install
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 48
        lvItem(2, 1) = "Install EFTConnectV3"
        lvItem.ItemData = eProgrammingOptions.eInstallEFTConnectV3
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 49
        lvItem(2, 1) = "Restart BioMetric"
        lvItem.ItemData = eProgrammingOptions.eRestartBioMetric
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 50
        lvItem(2, 1) = "Clean Up Tracking"
        lvItem.ItemData = eProgrammingOptions.eCleanUpTracking
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 51
        lvItem(2, 1) = "Add New Database"
        lvItem.ItemData = eProgrammingOptions.eAddDatabase
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 52
        lvItem(2, 1) = "Delete All Room Charge Codes"
        lvItem.ItemData = eProgrammingOptions.eDeleteAllRoomChargeCodes
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 53
        lvItem(2, 1) = "Change Enviroment"
        lvItem.ItemData = eProgrammingOptions.eChangeEnviroment
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 54
        lvItem(2, 1) = "Change Beta/Release Mode"
        ' Row 54 is eBetaRelease, captioned as switching between beta and release mode.
        lvItem.ItemData = eProgrammingOptions.eBetaRelease
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 55
        lvItem(2, 1) = "Show Fiscal Errors"
        lvItem.ItemData = eProgrammingOptions.eShowFiscalErrors
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 56
        lvItem(2, 1) = "Delete All InStore Orders"
        lvItem.ItemData = eProgrammingOptions.eDeleteAllInStoreOrders
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 57
        lvItem(2, 1) = "Set Platform"
        lvItem.ItemData = eProgrammingOptions.eSetPlatform
        objView.Items.Add(lvItem)

        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 58
        lvItem(2, 1) = "Set Manual Eod"
        lvItem.ItemData = eProgrammingOptions.eSetManualEod
        objView.Items.Add(lvItem)

        ' The last row is number 59, matching eTriggerHeartBeat, which is the highest enum value.
        lvItem = New CustomControl.ListBoxEx.ListBoxExItem
        lvItem(1, 1) = 59
        lvItem(2, 1) = "Trigger Heartbeat"
        lvItem.ItemData = eProgrammingOptions.eTriggerHeartBeat
        objView.Items.Add(lvItem)

        ' Must run after the last Add so that the control draws again and shows the new rows.
        objView.EndUpdate()

        ' Always True, so a caller that checks the result cannot tell anything about what happened
        ' from it.
        Return True

    End Function

    ''' <summary>
    ''' Fills a standard WinForms ListView with the same 58 options in the same order. Here the
    ''' number is the item's Text as a string, the caption is its first sub-item, and the enum value
    ''' is kept in Tag. The caller recovers the option by converting Tag back to
    ''' eProgrammingOptions. This overload returns nothing, unlike the ListBoxEx version.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView)

        ' Stops repainting while the rows are added and is paired with the EndUpdate call at the
        ' end of the method.
        objView.BeginUpdate()
        ' Clearing first makes repeated calls replace the menu rather than add to it.
        objView.Items.Clear()

        ' In WinForms, adding a ListViewItem that already belongs to a list raises an exception,
        ' so every row below builds a new item.
        Dim lvItem As New ListViewItem

        ' Text fills the first column. It is the enum's integer value written as a string, here
        ' "1" for eClearAllSalesData.
        lvItem.Text = "1"
        ' The caption goes in as sub-item 1, so it shows in the second column when the view is in
        ' Details mode with at least two columns.
        lvItem.SubItems.Add("Clear All Sales Data")
        ' Tag holds the boxed enum value. A handler converts it back with CType to find out which
        ' option the selected row stands for.
        lvItem.Tag = eProgrammingOptions.eClearAllSalesData
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "2"
        lvItem.SubItems.Add("Clear All Tracks")
        lvItem.Tag = eProgrammingOptions.eClearAllTracks
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "3"
        lvItem.SubItems.Add("Delete All Plus")
        lvItem.Tag = eProgrammingOptions.eDeleteAllPlus
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "4"
        lvItem.SubItems.Add("Reset Track Locks")
        lvItem.Tag = eProgrammingOptions.eResetTrackLocks
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "5"
        lvItem.SubItems.Add("Enter Payment Code")
        lvItem.Tag = eProgrammingOptions.eEnterPaymentCode
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "6"
        lvItem.SubItems.Add("Backup Program")
        lvItem.Tag = eProgrammingOptions.eBackupProgram
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "7"
        lvItem.SubItems.Add("Restore Program")
        lvItem.Tag = eProgrammingOptions.eRestoreProgram
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "8"
        lvItem.SubItems.Add("Sell One Of Each PLU")
        lvItem.Tag = eProgrammingOptions.eSellOneOfEachPLU
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        ' This list also skips "9" and goes on at "10", following the explicit value given to
        ' eUpdateSoftware.
        lvItem.Text = "10"
        lvItem.SubItems.Add("Update Software")
        lvItem.Tag = eProgrammingOptions.eUpdateSoftware
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "11"
        lvItem.SubItems.Add("Initialize IRC")
        lvItem.Tag = eProgrammingOptions.eInitIRC
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "12"
        lvItem.SubItems.Add("Make Backup The Master")
        ' As in the other overload, the caption "Make Backup The Master" maps to eSwapToBackup,
        ' whose value is 12.
        lvItem.Tag = eProgrammingOptions.eSwapToBackup
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "13"
        lvItem.SubItems.Add("CleanUp Database")
        lvItem.Tag = eProgrammingOptions.eCleanUpDatabase
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "14"
        lvItem.SubItems.Add("Edit GT2 Total")
        lvItem.Tag = eProgrammingOptions.eEditGT2Total
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "15"
        lvItem.SubItems.Add("Set Date Time")
        lvItem.Tag = eProgrammingOptions.eSetDateTime
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "16"
        lvItem.SubItems.Add("Initialize Demo Program")
        lvItem.Tag = eProgrammingOptions.eInitDemoProgram
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "17"
        lvItem.SubItems.Add("Email Program To Development")
        lvItem.Tag = eProgrammingOptions.eSendProgramToDeveloper
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "18"
        lvItem.SubItems.Add("Install BioMetrics")
        lvItem.Tag = eProgrammingOptions.eInsatllBiometrics
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "19"
        lvItem.SubItems.Add("Backup SQL Database")
        lvItem.Tag = eProgrammingOptions.eBackupSQLDatabase
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "20"
        lvItem.SubItems.Add("Delete All Functions")
        lvItem.Tag = eProgrammingOptions.eDeleteAllFunctions
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "21"
        lvItem.SubItems.Add("Delete All Clerks")
        lvItem.Tag = eProgrammingOptions.eDeleteAllClerks
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "22"
        lvItem.SubItems.Add("Run CheckDisk")
        lvItem.Tag = eProgrammingOptions.eCheckDisk
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "23"
        lvItem.SubItems.Add("Delete Corrupt Tracks")
        lvItem.Tag = eProgrammingOptions.eDeleteCorruptTracks
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "24"
        lvItem.SubItems.Add("Show EposServer")
        ' "Show EposServer" carries eMaxEposServer, whose value is 24.
        lvItem.Tag = eProgrammingOptions.eMaxEposServer
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "25"
        lvItem.SubItems.Add("Install CashDrawer")
        lvItem.Tag = eProgrammingOptions.eInstallCashDrawer
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "26"
        lvItem.SubItems.Add("Debug BioMetrics")
        lvItem.Tag = eProgrammingOptions.eDebugBioMetrics
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "27"
        lvItem.SubItems.Add("Add Firewall rules")
        lvItem.Tag = eProgrammingOptions.eAddFireWallRules
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "28"
        lvItem.SubItems.Add("Install PaySense V2")
        lvItem.Tag = eProgrammingOptions.eInstallPaySenseV2
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "29"
        lvItem.SubItems.Add("Install PaySense V1")
        lvItem.Tag = eProgrammingOptions.eInstallPaySenseV1
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "30"
        lvItem.SubItems.Add("Install PayManager")
        lvItem.Tag = eProgrammingOptions.eInstallPayManager
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "31"
        lvItem.SubItems.Add("Install WorldPay PayAtTable")
        lvItem.Tag = eProgrammingOptions.eInstallWorldPayPayAtTable
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "32"
        lvItem.SubItems.Add("Install WorldPay PayRetail")
        lvItem.Tag = eProgrammingOptions.eInstallWorldPayPayRetail
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "33"
        lvItem.SubItems.Add("Clear Stock Count Down")
        lvItem.Tag = eProgrammingOptions.eClearStockCountDown
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "34"
        ' This caption is worded differently from the ListBoxEx version of row 34. Only Tag links
        ' the row to eClearAllWebOrders.
        lvItem.SubItems.Add("Clear All Web Order")
        lvItem.Tag = eProgrammingOptions.eClearAllWebOrders
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "35"
        lvItem.SubItems.Add("Check Windows Updates")
        lvItem.Tag = eProgrammingOptions.eCheckWindowsUpdates
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "36"
        lvItem.SubItems.Add("SQL Config")
        lvItem.Tag = eProgrammingOptions.eSQLConfig
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "37"
        lvItem.SubItems.Add("Install Codec")
        lvItem.Tag = eProgrammingOptions.eInstallCodec
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "38"
        lvItem.SubItems.Add("Resync Backup Tracks")
        lvItem.Tag = eProgrammingOptions.eResyncBackUpTracks
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "39"
        lvItem.SubItems.Add("Delete All Kiosk Orders")
        lvItem.Tag = eProgrammingOptions.eDeleteAllKioskOrders
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "40"
        ' The caption spacing differs from the ListBoxEx row for eInstallOneWire, but the number
        ' and the enum value are the same.
        lvItem.SubItems.Add("Install One Wire")
        lvItem.Tag = eProgrammingOptions.eInstallOneWire
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "41"
        lvItem.SubItems.Add("Install TLS12 Fix")
        lvItem.Tag = eProgrammingOptions.eInstallTLS12Fix
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "42"
        lvItem.SubItems.Add("Send Fonts To PelviVio")
        lvItem.Tag = eProgrammingOptions.eSendFontsToPelviVio
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "43"
        lvItem.SubItems.Add("Check TLS")
        lvItem.Tag = eProgrammingOptions.eCheckTLS
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "44"
        lvItem.SubItems.Add("Install SagePay")
        lvItem.Tag = eProgrammingOptions.eInstallSagePay
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "45"
        lvItem.SubItems.Add("Install TMT USB Drivers")
        lvItem.Tag = eProgrammingOptions.eInstallTMTUSBDrivers
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "46"
        lvItem.SubItems.Add("Connection Tester")
        lvItem.Tag = eProgrammingOptions.eConnectionTester
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "47"
        lvItem.SubItems.Add("Install .Net 4.0")
        lvItem.Tag = eProgrammingOptions.eDotNet40Install
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "48"
        lvItem.SubItems.Add("Install EFTConnectV3")
        lvItem.Tag = eProgrammingOptions.eInstallEFTConnectV3
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "49"
        lvItem.SubItems.Add("Restart BioMetric")
        lvItem.Tag = eProgrammingOptions.eRestartBioMetric
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "50"
        lvItem.SubItems.Add("Clean Up Tracking")
        lvItem.Tag = eProgrammingOptions.eCleanUpTracking
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "51"
        lvItem.SubItems.Add("Add New Database")
        lvItem.Tag = eProgrammingOptions.eAddDatabase
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "52"
        lvItem.SubItems.Add("Delete All Room Charge Codes")
        lvItem.Tag = eProgrammingOptions.eDeleteAllRoomChargeCodes
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "53"
        lvItem.SubItems.Add("Change Enviroment")
        lvItem.Tag = eProgrammingOptions.eChangeEnviroment
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "54"
        lvItem.SubItems.Add("Change Beta/Release Mode")
        lvItem.Tag = eProgrammingOptions.eBetaRelease
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "55"
        lvItem.SubItems.Add("Show Fiscal Errors")
        lvItem.Tag = eProgrammingOptions.eShowFiscalErrors
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "56"
        lvItem.SubItems.Add("Delete All InStore Orders")
        lvItem.Tag = eProgrammingOptions.eDeleteAllInStoreOrders
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "57"
        ' The capitalization differs from the ListBoxEx caption for eSetPlatform, and the value 57
        ' is the same in both.
        lvItem.SubItems.Add("Set PlatForm")
        lvItem.Tag = eProgrammingOptions.eSetPlatform
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "58"
        lvItem.SubItems.Add("Set Manual Eod")
        lvItem.Tag = eProgrammingOptions.eSetManualEod
        objView.Items.Add(lvItem)

        lvItem = New ListViewItem
        lvItem.Text = "59"
        ' The final row, 59, carries eTriggerHeartBeat and ends the list, which matches the end of
        ' the enum.
        lvItem.SubItems.Add("Trigger HeartBeat")
        lvItem.Tag = eProgrammingOptions.eTriggerHeartBeat
        objView.Items.Add(lvItem)

        ' Turns redrawing back on so that the rebuilt list is painted with all of its rows.
        objView.EndUpdate()

    End Sub

End Class
