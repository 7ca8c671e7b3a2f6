' Describes the EFTDevices table of payment terminals to the recordset base class, and offers
' lookups and UI fillers over that table. Field, program and index metadata live in shared
' collections. The first constructor call fills them and every later instance reuses them. The
' second constructor builds on that and fills combo boxes and a flag control with fixed choices
' whose ItemData values are the numeric codes kept in the table. Each lookup opens a query on the
' instance itself, copies rows into cEFTDeviceRec objects or control items, then closes before
' returning, so one instance serves one query at a time. Schema hooks backfill newly added columns
' and migrate one configured device from the terminal configuration table when the table is first
' created.
Option Explicit On

Imports CustomControl
Public Class cEFTDevices
   Inherits cRecordset
   ''' <summary>
   ''' Shared by all instances and filled only by the first parameterless constructor call, so a
   ''' field added here changes the schema every instance reports through FieldInfo.
   ''' </summary>
   Private Shared m_FieldInfo As cCollection
   ''' <summary>
   ''' Shared program registration, built once in the constructor and returned by ProgramInfo.
   ''' </summary>
   Private Shared m_CollProgramInfo As cCollection
   ''' <summary>
   ''' Shared index list, built once in the constructor and returned by IndexInfo.
   ''' </summary>
   Private Shared m_CollIndexes As cCollection
   ''' <summary>
   ''' Numeric codes carried as ItemData by the terminal-type combo, which lists them in this same
   ''' order, 0 to 3.
   ''' </summary>
   Public Enum ePaySenseTerminalType
      Ingenico_TLV_16 = 0
      Ingenico_CA_005 = 1
      Ingenico_CA_005_RemoteSettle = 2
      Spire_EFT_16_1 = 3
   End Enum
   ''' <summary>
   ''' Logoff codes offered by the logoff combo in value order; 3 is the bitwise combination of 1
   ''' and 2.
   ''' </summary>
   Public Enum eLogoffType
      eNone = 0
      eLogoffBefore = 1
      eLogoffAfter = 2
      eLogoffBeforeAndAfter = 3
   End Enum
   ''' <summary>
   ''' Offered by the comms combo with None first, so a stored 0 selects the None entry.
   ''' </summary>
   Public Enum eCommsType
      eNone = 0
      eSerial = 1
      eTCPIP = 2
   End Enum
   ''' <summary>
   ''' FindDevices treats a stored 0 as a generic device that matches whichever mode is requested.
   ''' </summary>
   Public Enum eEftMode
      eNotSet = 0
      ePayAtCounter = 1
      ePayAtTable = 2
   End Enum
   ''' <summary>
   ''' Stored as a number in the EFTSystem column, so existing members must keep their numbers; 7
   ''' and 8 have no member.
   ''' </summary>
   Public Enum eEFTSystem
      eNONE = 0
      eSagem = 1
      eOciusForPCScreenLess = 2
      eOciusDirectLink = 3
      eWorldPay = 4
      eOciusDirectLinkRS232 = 5
      eSentinalScreenLess = 6
      ePaymentSenseV1 = 9
      eOciusPaymentApplication = 10
      eVerifonePoint = 11 ' Requires an RS232 link and a Device IP address but Client and POSWeb have to be on the same machine 
      ePaymentSenseConnect = 12
      eWorldPayHospitality = 13
      eSagePay = 14
      eService = 15
      eSagePayDirect = 16
      eOciusEngagePAT = 17
      ePAX = 18
      eAdyen = 19
      eGlobalPayPAC = 20
      eGuestPay = 21
      eDoJoAPI = 22
      eVerifonePsdk = 23
   End Enum

   ''' <summary>
   ''' Returns the shared index list built by the first constructor call.
   ''' </summary>
   Public Overrides ReadOnly Property IndexInfo() As cCollection
      Get
         Return m_CollIndexes
      End Get
   End Property

   Public Overrides ReadOnly Property ProgramInfo() As cCollection
      Get
         Return m_CollProgramInfo
      End Get
   End Property
   Public Overrides ReadOnly Property FieldInfo() As cCollection
      Get
         Return m_FieldInfo
      End Get
   End Property
   Public Overrides Sub UpdateCache()
      ' Stops This Files Programs And Fields From Being Added And Removed From The Control Panel Tree
   End Sub
   ''' <summary>
   ''' Clears every flag description first, then labels bits 1 to 15 only when lFlagNo is 1; any
   ''' other group number leaves the control with no descriptions at all.
   ''' </summary>
   Public Sub InitFlags(ByVal lFlagNo As Long, ByVal objFlagControl As CustomControl.FlagsControl)

      objFlagControl.ClearFlagDescriptions()
      Select Case lFlagNo
         Case 1
            objFlagControl.FlagText(1) = "Prompt For Gratuity On POS"
            objFlagControl.FlagText(2) = "Prompt For Gratuity On PED Option"
            objFlagControl.FlagText(3) = "Prompt For CashBack"
            objFlagControl.FlagText(4) = "Enable Keyed Transaction Prompt"
            objFlagControl.FlagText(5) = "Enable Pin ByPass Prompt"
            objFlagControl.FlagText(6) = "Disable New Transaction Option"
            objFlagControl.FlagText(7) = "Prompt For Customer Present"
            objFlagControl.FlagText(8) = "Send OffLine Transactions On Boot/EOD"
            objFlagControl.FlagText(9) = "Monitor PPP During Transaction"
            objFlagControl.FlagText(10) = "Show Status Messages"
            objFlagControl.FlagText(11) = "Confirm CashBack"
            objFlagControl.FlagText(12) = "Disable Confirmation"
            objFlagControl.FlagText(13) = "Disable Cancel Transaction"
            objFlagControl.FlagText(14) = "Prompt For EFT Customer Receipt"
            objFlagControl.FlagText(15) = "Prompt For EFT Merchant Receipt"
      End Select
   End Sub
   ''' <summary>
   ''' Sets the table name, then fills each shared collection only while it is still Nothing, so the
   ''' first instance builds the metadata and later instances skip straight past it.
   ''' </summary>
   Public Sub New()
      MyBase.New()
      TableName = "EFTDevices"
      If (m_CollProgramInfo Is Nothing) Then
         m_CollProgramInfo = New cCollection
         ' Registers the program entry that opens the device editing form; the argument order
         ' follows AddProg in the base class.
         AddProg(cProgramItems.enumProgramOptions.eEFTDevices, "EFT Devices", "frmEftDevices", 0, True, False, True, False, False, True, _
                 True, False, String.Empty, True, String.Empty)
      End If

      If (m_FieldInfo Is Nothing) Then
         m_FieldInfo = New cCollection
         ' OnNewFieldCreated tests for column names from this list by exact text, so renaming
         ' IntegrationVersion, UserID, UserPin or MgrPin here means renaming its branch there too.
         AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
         AddField("EFTNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
         AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, String.Empty)
         AddField("IPAddress", cFieldInfo.enumdbFieldType.StringField, 0, 60, False, String.Empty)
         ' The FindDevice and FindDevices queries compare this column with CInt of an eEFTSystem
         ' value, so it holds the enum's numeric code.
         AddField("EFTSystem", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("ComPort", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("BaudRate", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("DontShowInDeviceSelection", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
         AddField("IntegrationVersion", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
         AddField("RegisterAccountOnFile", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("UserID", cFieldInfo.enumdbFieldType.StringField, 0, 26, False, String.Empty)
         AddField("UserPin", cFieldInfo.enumdbFieldType.StringField, 0, 26, False, String.Empty)
         AddField("PrinterPickupFolder", cFieldInfo.enumdbFieldType.StringField, 0, 80, False, String.Empty)
         AddField("TerminalID", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, String.Empty)
         AddField("PaySenseTerminal", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("MgrPin", cFieldInfo.enumdbFieldType.StringField, 0, 26, False, String.Empty)
         AddField("LastLoggedInUser", cFieldInfo.enumdbFieldType.StringField, 0, 26, False, String.Empty)
         ' SetUserPass writes this column together with LastLoggedInUser.
         AddField("LastLoggedInPass", cFieldInfo.enumdbFieldType.StringField, 0, 26, False, String.Empty)
         AddField("CommsType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("PortNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("PaySenseFlags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty) ' Only 1 Flag At Moment Which Is For Link Or Real Transactions In Pay Sense Test Mode
         AddField("DeviceLocked", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
         AddField("EFTPrinting", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("WorldPayInstanceNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
         AddField("WorldPayType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
         AddField("DevType", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)
         AddField("HardWarePTID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)
         AddField("HardWareSerialNo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)
         AddField("HardwareSWVersion", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)
         AddField("SoftwarePTID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)
         AddField("SoftwareSWVersion", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)

         AddField("LogonStatus", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)  ' WideString
         AddField("ConnectionStatus", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)   ' WideString
         AddField("HardWareStatus", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)   ' Enum
         AddField("PEDStatus", cFieldInfo.enumdbFieldType.nVarCharField, 0, 70, False, String.Empty)   ' Enum
         AddField("LastCommsTime", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, String.Empty)

         AddField("LogoffType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty) '  Logoff before and/or after transaction
         ' The two-argument FindDevices compares this column with CInt of an eEftMode value, and 0
         ' counts as generic.
         AddField("EftMode", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
         AddField("LastConnectedIp", cFieldInfo.enumdbFieldType.nVarCharField, 0, 16, False, String.Empty)


      End If


      ' Indexes EFTNo, the number used by the lookup by device number, the lists and the combos.
      If (m_CollIndexes Is Nothing) Then
         m_CollIndexes = New cCollection
         Dim szIndexFields(0) As String
         szIndexFields(0) = "EFTNo"
         AddIndex(1, szIndexFields, False)
      End If
   End Sub

   ''' <summary>
   ''' Runs the parameterless constructor first so the shared metadata exists, then fills each
   ''' control it is passed; the controls are filled in place and never replaced, even though they
   ''' are passed ByRef.
   ''' </summary>
   Public Sub New(ByRef comLogoffMode As CustomControl.ComboBoxEx2, _
      ByRef comEFTSystem As CustomControl.ComboBoxEx2, ByRef comEFTPrinting As CustomControl.ComboBoxEx2, _
      ByRef comPaySenseTerminal As CustomControl.ComboBoxEx2, ByVal lFlagNo As Long, _
         ByVal objFlagControl As CustomControl.FlagsControl, ByRef comCommsType As CustomControl.ComboBoxEx2, _
         ByRef comEftMode As CustomControl.ComboBoxEx2)
      Me.New()
      InitEftMode(comEftMode)
      InitLogOffMode(comLogoffMode)
      InitEFTSystemCombo(comEFTSystem)
      InitEFTPrintingCombo(comEFTPrinting)
      InitPaySenseTerminalCombo(comPaySenseTerminal)
      InitFlags(lFlagNo, objFlagControl)
      InitCommsType(comCommsType)
   End Sub


   ''' <summary>
   ''' Called with the name of a column just added to the table. Each matching branch backfills
   ''' every existing row, because its UPDATE statement has no WHERE clause.
   ''' </summary>
   Public Overrides Sub OnNewFieldCreated(szFieldName As String)
      If szFieldName = "IntegrationVersion" Then
         ' Every row that exists when the column appears gets integration version 3.
         Execute("UPDATE EFTDevices Set IntegrationVersion=3", True)
      End If
      If szFieldName = "UserID" Then
         ' Copies the user ID from the first terminal configuration row; single quotes are
         ' doubled, so a value a'b becomes the SQL literal 'a''b'.
         Dim oConfig As New cTerminalConfig
         Dim szUserID As String = String.Empty

         If oConfig.Open("Select * From EcrConfig", False) AndAlso oConfig.EOF = False Then
            szUserID = oConfig.StringValue("OciusUserID")
         End If
         ' Runs whether or not Open succeeded, and before the update runs.
         oConfig.Close()
         ' An empty source value skips the update and leaves the new column as it was created.
         If szUserID.Length > 0 Then
            Execute("UPDATE EFTDevices Set UserID='" & Replace(szUserID, "'", "''") & "'", True)
         End If
      End If
      ' Same migration as the UserID branch, reading the configuration's PIN column instead.
      If szFieldName = "UserPin" Then
         Dim oConfig As New cTerminalConfig
         Dim szUserPin As String = String.Empty
         If oConfig.Open("Select * From EcrConfig", False) AndAlso oConfig.EOF = False Then
            szUserPin = oConfig.StringValue("OciusUserPin")
         End If
         oConfig.Close()
         If szUserPin.Length > 0 Then
            Execute("UPDATE EFTDevices Set UserPin='" & Replace(szUserPin, "'", "''") & "'", True)
         End If
      End If
      If szFieldName = "MgrPin" Then ' Added 12 July 2012 To Make Ocius Screenless Manager Functions Work 
         ' Every existing row receives the same fixed literal.
         Execute("UPDATE EFTDevices Set MgrPin='5555'", True)
      End If
   End Sub
   ''' <summary>
   ''' Lists devices in EFTNo order with number and description columns and skips rows whose EFTNo
   ''' is 0 or negative; ItemData keeps the EFTNo so a selected item maps back to its row.
   ''' </summary>
   Public Sub InitRoundedListView(ByVal objView As CustomControl.RoundedListview)
      Dim objItem As CustomControl.RoundedListview.RoundedListViewItem

      objView.Items.Clear()
      If Open("SELECT EFTNo,Description FROM " & TableName & " ORDER BY EFTNo", False) Then
         Do While Not EOF
            If LongValue("EFTNo") > 0 Then
               objItem = New CustomControl.RoundedListview.RoundedListViewItem
               objItem(1, 1) = LongValue("EFTNo")
               objItem(2, 1) = StringValue("Description")
               objItem.ItemData = LongValue("EFTNo")
               objView.Items.Add(objItem)
            End If
            MoveNext()
         Loop
      End If
      ' Runs even when Open failed, as in the other lookups here.
      Close()
   End Sub
   ''' <summary>
   ''' Adds one entry per eCommsType member in value order; the items are cleared first, so a
   ''' repeated call does not duplicate entries.
   ''' </summary>
   Private Sub InitCommsType(ByRef comCombo As CustomControl.ComboBoxEx2)
      Dim objItem As CustomControl.ComboBoxExItem

      comCombo.AddCol(1, 700)
      comCombo.Items.Clear()

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "None"
      objItem.ItemData = cEFTDevices.eCommsType.eNone
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Serial"
      objItem.ItemData = cEFTDevices.eCommsType.eSerial
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "TCP/IP"
      objItem.ItemData = cEFTDevices.eCommsType.eTCPIP
      comCombo.Items.Add(objItem)
   End Sub
   ''' <summary>
   ''' Adds the four logoff choices in value order, with the stored code in ItemData.
   ''' </summary>
   Private Sub InitLogOffMode(ByRef comCombo As CustomControl.ComboBoxEx2)
      Dim objItem As CustomControl.ComboBoxExItem

      comCombo.AddCol(1, 700)
      comCombo.Items.Clear()

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "No Logoff"
      objItem.ItemData = cEFTDevices.eLogoffType.eNone
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Before Transaction"
      objItem.ItemData = cEFTDevices.eLogoffType.eLogoffBefore
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "After Transaction"
      objItem.ItemData = cEFTDevices.eLogoffType.eLogoffAfter
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Before And After Transaction"
      objItem.ItemData = cEFTDevices.eLogoffType.eLogoffBeforeAndAfter
      comCombo.Items.Add(objItem)
   End Sub
   ''' <summary>
   ''' The order here is only the display order; ItemData carries the value that is stored.
   ''' </summary>
   Private Sub InitEftMode(ByRef comCombo As CustomControl.ComboBoxEx2)
      Dim objItem As CustomControl.ComboBoxExItem

      comCombo.AddCol(1, 700)
      comCombo.Items.Clear()

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Not Set"
      objItem.ItemData = cEFTDevices.eEftMode.eNotSet
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Pay At Counter"
      objItem.ItemData = cEFTDevices.eEftMode.ePayAtCounter
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Pay At Table"
      objItem.ItemData = cEFTDevices.eEftMode.ePayAtTable
      comCombo.Items.Add(objItem)
   End Sub

   ''' <summary>
   ''' Adds the four terminal-type choices in value order, with the enum code in ItemData.
   ''' </summary>
   Private Sub InitPaySenseTerminalCombo(ByRef comCombo As CustomControl.ComboBoxEx2)
      Dim objItem As CustomControl.ComboBoxExItem

      comCombo.AddCol(1, 700)
      comCombo.Items.Clear()

      objItem = New CustomControl.ComboBoxExItem()
      objItem(1) = "Ingenico TLV16"
      objItem.ItemData = cEFTDevices.ePaySenseTerminalType.Ingenico_TLV_16
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem()
      objItem(1) = "Ingenico CA005"
      objItem.ItemData = cEFTDevices.ePaySenseTerminalType.Ingenico_CA_005
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem()
      objItem(1) = "Ingenico CA005 RemoteSettle"
      objItem.ItemData = cEFTDevices.ePaySenseTerminalType.Ingenico_CA_005_RemoteSettle
      comCombo.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem()
      objItem(1) = "Spire EFT 161"
      objItem.ItemData = cEFTDevices.ePaySenseTerminalType.Spire_EFT_16_1
      comCombo.Items.Add(objItem)

   End Sub
   ''' <summary>
   ''' Records the last logged-in user and password for the device with the given EFTNo. A missing
   ''' row writes nothing. Update runs only when DataHasChanged reports a difference, so storing the
   ''' same pair again skips the write, and Close runs in every case.
   ''' </summary>
   Public Sub SetUserPass(ByVal iDeviceNo As Integer, ByVal szUser As String, ByVal szPass As String)
      If Open("Select * From EFTDevices Where EFTNo=" & iDeviceNo, False) Then
         If EOF = False Then
            Edit()
            Fields("LastLoggedInUser") = szUser
            Fields("LastLoggedInPass") = szPass
            If DataHasChanged Then
               Update()
            End If
         End If
      End If
      Close()
   End Sub
   ''' <summary>
   ''' Offers two printing targets, POS and PDQ, whose ItemData uses the printing enum declared on
   ''' cEFTDeviceRec.
   ''' </summary>
   Private Sub InitEFTPrintingCombo(ByRef comEFTSystem As CustomControl.ComboBoxEx2)
      Dim objItem As CustomControl.ComboBoxExItem

      comEFTSystem.AddCol(1, 700)
      comEFTSystem.Items.Clear()

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "POS"
      objItem.ItemData = cEFTDeviceRec.eEFTPrinting.ePOS
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "PDQ"
      objItem.ItemData = cEFTDeviceRec.eEFTPrinting.ePDQ
      comEFTSystem.Items.Add(objItem)
   End Sub

   ''' <summary>
   ''' Lists each of the 22 eEFTSystem members once, grouped by label rather than numeric order (5
   ''' before 4, 17 before 11); a new system needs both an enum member and an entry here before it
   ''' can be selected.
   ''' </summary>
   Private Sub InitEFTSystemCombo(ByRef comEFTSystem As CustomControl.ComboBoxEx2)
      Dim objItem As CustomControl.ComboBoxExItem

      comEFTSystem.AddCol(1, 700)
      comEFTSystem.Items.Clear()


      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "NONE"
      objItem.ItemData = cEFTDevices.eEFTSystem.eNONE
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Sagem"
      objItem.ItemData = cEFTDevices.eEFTSystem.eSagem
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Ocius ScreenLess"
      objItem.ItemData = cEFTDevices.eEFTSystem.eOciusForPCScreenLess
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Ocius Direct TCPIP"
      objItem.ItemData = cEFTDevices.eEFTSystem.eOciusDirectLink
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Ocius Direct RS232"
      objItem.ItemData = cEFTDevices.eEFTSystem.eOciusDirectLinkRS232
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "WorldPay"
      objItem.ItemData = cEFTDevices.eEFTSystem.eWorldPay
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Sentinel ScreenLess"
      objItem.ItemData = cEFTDevices.eEFTSystem.eSentinalScreenLess
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Payment Sense"
      objItem.ItemData = cEFTDevices.eEFTSystem.ePaymentSenseV1
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Verifone Engage"
      objItem.ItemData = cEFTDevices.eEFTSystem.eOciusPaymentApplication
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Verifone Engage PAT" ' Label Change 11 July 2017 From CloudPnt
      objItem.ItemData = cEFTDevices.eEFTSystem.eOciusEngagePAT
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Verifone Point"
      objItem.ItemData = cEFTDevices.eEFTSystem.eVerifonePoint
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Payment Sense Cloud"
      objItem.ItemData = cEFTDevices.eEFTSystem.ePaymentSenseConnect
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "WorldPay Hospitality"
      objItem.ItemData = cEFTDevices.eEFTSystem.eWorldPayHospitality
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "SagePay"
      objItem.ItemData = cEFTDevices.eEFTSystem.eSagePay
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "eService"
      objItem.ItemData = cEFTDevices.eEFTSystem.eService
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "SagePay Direct"
      objItem.ItemData = cEFTDevices.eEFTSystem.eSagePayDirect
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "PAX"
      objItem.ItemData = cEFTDevices.eEFTSystem.ePAX
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Adyen"
      objItem.ItemData = cEFTDevices.eEFTSystem.eAdyen
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "GlobalPay"
      objItem.ItemData = cEFTDevices.eEFTSystem.eGlobalPayPAC
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "GuestPay"
      objItem.ItemData = cEFTDevices.eEFTSystem.eGuestPay
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Dojo API"
      objItem.ItemData = cEFTDevices.eEFTSystem.eDoJoAPI
      comEFTSystem.Items.Add(objItem)

      objItem = New CustomControl.ComboBoxExItem
      objItem(1) = "Verifone PSDK"
      objItem.ItemData = cEFTDevices.eEFTSystem.eVerifonePsdk
      comEFTSystem.Items.Add(objItem)

   End Sub

   ''' <summary>
   ''' Returns the device whose EFTNo equals lDeviceNo, or Nothing when no row matches or Open
   ''' fails; an empty IP comes back as 127.0.0.1.
   ''' </summary>
   Public Function FindDevice(ByVal lDeviceNo As Long) As cEFTDeviceRec
      Dim oRec As cEFTDeviceRec = Nothing

      If Open("Select * From " & Me.TableName & " Where EftNo=" & lDeviceNo, True) Then
         If EOF = False Then
            oRec = New cEFTDeviceRec
            oRec.InitFromDatabase(Me)
            If oRec.IP.Length = 0 Then
               ' Named Pipe Sentinal Uses This
               oRec.IP = "127.0.0.1"
            End If
         End If
      End If
      Close()
      Return oRec
   End Function



   ''' <summary>
   ''' With eNONE the system is ignored and only IPAddress is compared; otherwise both must match,
   ''' so eType ePAX adds EftSystem =18 to the filter. Only the first row returned is used, and
   ''' unlike the lookup by number an empty IP is not swapped for loopback.
   ''' </summary>
   Public Function FindDevice(eType As eEFTSystem, szIP As String) As cEFTDeviceRec
      Dim oRec As cEFTDeviceRec = Nothing
      Dim szSql As String

      If (eType = eEFTSystem.eNONE) Then
         szSql = "Select * From " & Me.TableName & " Where IPAddress='" & Replace(szIP, "'", "''") & "'"
      Else
         szSql = "Select * From " & Me.TableName & " Where EftSystem =" & CInt(eType) & " AND IPAddress='" & Replace(szIP, "'", "''") & "'"
      End If
      If Open(szSql, True) Then
         If EOF = False Then
            oRec = New cEFTDeviceRec
            oRec.InitFromDatabase(Me)
         End If
      End If
      Close()
      Return oRec
   End Function
   ''' <summary>
   ''' Collects every device of one system and checks each loaded record's m_eEftSystem against
   ''' eType before adding it. Returns an empty list, never Nothing, when nothing matches or Open
   ''' fails.
   ''' </summary>
   Public Function FindDevices(eType As eEFTSystem) As ArrayList
      Dim oRec As cEFTDeviceRec = Nothing
      Dim oColl As New ArrayList()
      Dim szSql As String

      szSql = "Select * From " & Me.TableName & " Where EftSystem =" & CInt(eType)
      If Open(szSql, True) Then
         If EOF = False Then
            While (Me.EOF = False)
               oRec = New cEFTDeviceRec
               oRec.InitFromDatabase(Me)
               If (oRec.m_eEftSystem = eType) Then
                  oColl.Add(oRec)
               End If
               Me.MoveNext()
            End While
         End If
      End If
      Close()
      Return oColl
   End Function
   ''' <summary>
   ''' Works like the one-argument overload, but a mode other than eNotSet also keeps generic
   ''' devices: ePayAtTable (2) appends AND EftMode in (0, 2), so counter-only rows (1) are dropped.
   ''' Rows with a NULL EftMode fail the IN test and are dropped as well, while eNotSet adds no mode
   ''' filter at all.
   ''' </summary>
   Public Function FindDevices(eType As eEFTSystem, eftMode As eEftMode) As ArrayList
      Dim oRec As cEFTDeviceRec = Nothing
      Dim oColl As New ArrayList()
      Dim szSql As String

      szSql = "Select * From " & Me.TableName & " Where EftSystem =" & CInt(eType)
      If eftMode <> eEftMode.eNotSet Then
         ' Include the generic devices aswell
         szSql &= " AND EftMode in (0, " & CInt(eftMode) & ")"
      End If
      If Open(szSql, True) Then
         If EOF = False Then
            While (Me.EOF = False)
               oRec = New cEFTDeviceRec
               oRec.InitFromDatabase(Me)
               If (oRec.m_eEftSystem = eType) Then
                  oColl.Add(oRec)
               End If
               Me.MoveNext()
            End While
         End If
      End If
      Close()
      Return oColl
   End Function
   ''' <summary>
   ''' Searches the instance-number column instead of EFTNo; if several rows share a number the
   ''' first one returned wins, and Nothing comes back when none match.
   ''' </summary>
   Public Function FindDeviceInstance(ByVal linstanceNo As Long) As cEFTDeviceRec
      Dim oRec As cEFTDeviceRec = Nothing

      If Open("Select * From " & Me.TableName & " Where WorldPayInstanceNo=" & linstanceNo, True) Then
         If EOF = False Then
            oRec = New cEFTDeviceRec
            oRec.InitFromDatabase(Me)
         End If
      End If
      Close()
      Return oRec
   End Function
   ''' <summary>
   ''' Returns each distinct PrinterPickupFolder across all devices. One cEFTDeviceRec is reloaded
   ''' for every row because only its folder string is kept. Contains compares strings
   ''' case-sensitively, so folders that differ only in case appear twice, and an empty folder
   ''' appears once.
   ''' </summary>
   Public Function GetAllPrinterPickupFolders() As ArrayList
      Dim oColl As New ArrayList()

      Dim oRec As New cEFTDeviceRec
      If Open("Select * from " & TableName, True) Then
         Do While EOF = False
            oRec.InitFromDatabase(Me)
            If oColl.Contains(oRec.PrinterPickupFolder) = False Then
               oColl.Add(oRec.PrinterPickupFolder)
            End If
            MoveNext()
         Loop
      End If

      Close()
      Return oColl
   End Function
   ''' <summary>
   ''' With the flag True, rows marked DontShowInDeviceSelection = 1 are skipped, and the IS NULL
   ''' test keeps rows whose bit was never set, because NULL &lt;&gt; 1 is not true in SQL. With
   ''' False every row qualifies. The query has no ORDER BY, so the first device is whichever row
   ''' the database returns first, not necessarily the lowest EFTNo.
   ''' </summary>
   Public Function FindFirstDevice(bDontShowInDeviceSelection As Boolean) As cEFTDeviceRec
      Dim oRec As cEFTDeviceRec = Nothing

      If bDontShowInDeviceSelection = True Then
         If Open("Select * From " & Me.TableName & " Where DontShowInDeviceSelection<>1 or DontShowInDeviceSelection is NULL", True) Then
            If EOF = False Then
               oRec = New cEFTDeviceRec
               oRec.InitFromDatabase(Me)
               If oRec.IP.Length = 0 Then
                  ' Named Pipe Sentinal Uses This
                  oRec.IP = "127.0.0.1"
               End If
            End If
         End If
         Close()
      Else
         If Open("Select * From " & Me.TableName, True) Then
            If EOF = False Then
               oRec = New cEFTDeviceRec
               oRec.InitFromDatabase(Me)
               If oRec.IP.Length = 0 Then
                  ' Named Pipe Sentinal Uses This
                  oRec.IP = "127.0.0.1"
               End If


            End If
         End If
         Close()
      End If
      Return oRec
   End Function
   ''' <summary>
   ''' Loads every row into its own record, with the same empty-IP to loopback substitution as the
   ''' lookup by number.
   ''' </summary>
   Public Function GetAllDevices() As ArrayList
      Dim oRec As cEFTDeviceRec = Nothing
      Dim oColl As New ArrayList()

      If Open("Select * From " & Me.TableName, True) Then
         Do While EOF = False
            oRec = New cEFTDeviceRec
            oRec.InitFromDatabase(Me)
            If oRec.IP.Length = 0 Then
               ' Named Pipe Sentinal Uses This
               oRec.IP = "127.0.0.1"
            End If
            oColl.Add(oRec)
            MoveNext()
         Loop
      End If

      Close()
      Return oColl
   End Function
   ''' <summary>
   ''' Works like GetAllDevices but keeps only records whose SoftWareDevice is True; the loopback
   ''' substitution happens before that test.
   ''' </summary>
   Public Function GetAllSoftwareDevices() As ArrayList
      Dim oRec As cEFTDeviceRec = Nothing
      Dim oColl As New ArrayList()


      If Open("Select * From " & Me.TableName, True) Then
         Do While EOF = False
            oRec = New cEFTDeviceRec
            oRec.InitFromDatabase(Me)
            If oRec.IP.Length = 0 Then
               ' Named Pipe Sentinal Uses This
               oRec.IP = "127.0.0.1"
            End If
            If oRec.SoftWareDevice = True Then
               oColl.Add(oRec)
            End If
            MoveNext()
         Loop
      End If


      Close()
      Return oColl
   End Function
   ''' <summary>
   ''' Runs when the table is created and empties it first. If the first terminal configuration row
   ''' has a nonzero EFTSystem, that configuration's device settings become a single device numbered
   ''' 1, and the configuration's DefaultEFTDevice is pointed at it. With no configuration row, or
   ''' with EFTSystem 0, the table stays empty and the configuration is left untouched.
   ''' </summary>
   Public Overrides Sub NewTableCreated()
      DeleteALL(String.Empty)

      Dim oConfig As New cTerminalConfig

      If oConfig.Open("Select * From EcrConfig", False) AndAlso oConfig.EOF = False AndAlso oConfig.LongValue("EFTSystem") <> 0 Then
         ' The ID = -1 filter supplies a recordset to append to; AddNew needs no existing row.
         If (Open("Select * From " & Me.TableName & " Where ID = -1", False)) Then
            AddNew()
            Fields("EFTNo") = 1
            Fields("Description") = "EFT Device 1"
            Fields("IPAddress") = oConfig.Fields("OciusIPAddress")
            Fields("EFTSystem") = oConfig.Fields("EFTSystem")
            Fields("ComPort") = oConfig.Fields("EFTComPort")
            Fields("BaudRate") = oConfig.Fields("EFTBaudRate")
            Fields("Flags1") = oConfig.Fields("OciusFlags1")
            Update()
         End If
         Close()
         ' The configuration recordset is still on its first row, so Edit and Update change that
         ' row.
         oConfig.Edit()
         oConfig.Fields("DefaultEFTDevice") = 1
         oConfig.Update()
      End If
      oConfig.Close()
   End Sub
   ''' <summary>
   ''' Fills a standard ListView with EFTNo as the text and Tag and the description as a sub-item;
   ''' unlike the rounded list it keeps rows numbered 0 or below. BeginUpdate and EndUpdate wrap the
   ''' loop so the control redraws only once.
   ''' </summary>
   Public Sub InitListView(ByVal objView As ListView)
      Dim objItem As System.Windows.Forms.ListViewItem

      objView.BeginUpdate()
      objView.Items.Clear()
      OrderBy = "EFTNo"
      If Find("", True) Then
         Do While EOF = False

            objItem = New System.Windows.Forms.ListViewItem
            objItem.Text = CStr(Fields("EFTNo"))
            objItem.Tag = Fields("EFTNo")
            objItem.SubItems.Add(StringValue("Description"))
            objView.Items.Add(objItem)

            MoveNext()
         Loop
         ' Reached only when Find succeeded.
         Close()
      End If
      objView.EndUpdate()
   End Sub
   ''' <summary>
   ''' Adds an optional none entry with ItemData 0 ahead of the devices, which are listed by
   ''' description in EFTNo order with EFTNo as ItemData; an empty szNoneText leaves out the none
   ''' entry. A device numbered 0 would share ItemData 0 with that entry.
   ''' </summary>
   Public Sub InitCombo(ByRef objComboEx As CustomControl.ComboBoxEx, szNoneText As String)

      objComboEx.BeginUpdate()
      objComboEx.Items.Clear()
      objComboEx.AddCol(1, 500)

      Dim objItem As CustomControl.ComboBoxExItem

      If szNoneText.Length > 0 Then
         objItem = New CustomControl.ComboBoxExItem
         objItem(1) = szNoneText
         objItem.ItemData = 0
         objComboEx.Items.Add(objItem)
      End If

      If Open("Select EFTNO,Description From " & Me.TableName & " ORDER BY EFTNo", True) Then
         Do While EOF = False

            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = StringValue("Description")
            objItem.ItemData = Fields("EFTNO")
            objComboEx.Items.Add(objItem)

            MoveNext()
         Loop
         Close()
      End If
      objComboEx.EndUpdate()
   End Sub
   ''' <summary>
   ''' MakeFilter's result is pasted straight after the table name, so for the query to parse it has
   ''' to be empty or a complete clause starting with a space. szOrderBy is both the sort column and
   ''' the column read for the number, so changing it changes both; rows numbered 0 or below are
   ''' skipped.
   ''' </summary>
   Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, szFilter As String, ByVal szAppPath As String)
      objView.ClearItems()
      Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
      Dim szFilterText As String = MakeFilter(szFilterField, szFilter)
      Dim szOrderBy As String = "EFTNo"

      If Open("SELECT EFTNo,Description FROM " & Me.TableName & szFilterText & " ORDER BY " & szOrderBy, True) Then
         Do While EOF = False
            If LongValue(szOrderBy) > 0 Then
               objItem = New CustomControl.RoundedListview.RoundedListViewItem
               objItem(1, 1) = LongValue(szOrderBy)
               objItem(2, 1) = StringValue("Description")
               objItem.ItemData = LongValue(szOrderBy)
               objView.AddItem(objItem)
            End If
            MoveNext()
         Loop
         Close()
      End If

   End Sub
   ''' <summary>
   ''' Same query and EFTNo &gt; 0 filter as the rounded list fill, but for a ListBoxEx; it returns
   ''' True whether or not any rows were loaded.
   ''' </summary>
   Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
      Dim objItem As CustomControl.ListBoxEx.ListBoxExItem

      objView.Items.Clear()
      If Open("SELECT EFTNo,Description FROM " & Me.TableName & " ORDER BY EFTNo", False) Then
         Do While EOF = False
            If LongValue("EFTNo") > 0 Then
               objItem = New CustomControl.ListBoxEx.ListBoxExItem
               objItem(1, 1) = LongValue("EFTNo")
               objItem(2, 1) = StringValue("Description")
               objItem.ItemData = LongValue("EFTNo")
               objView.Items.Add(objItem)
            End If
            MoveNext()
         Loop
         Close()
      End If
      Return True
   End Function
End Class
