' Two setup records for external interfaces, each wrapping a numbered-field record (m_objRec) from
' the shared base class. Every typed property reads or writes one field by number, and the
' constructor registers the same numbers with AddFieldDef, giving each a caption, a size and a
' control type. The properties and the setup screen therefore share one field layout. In
' cOLDRoomsInterface, MakeScreen hides or shows the communication controls by those field numbers
' to match the chosen comms mode. When no record is attached, every getter returns zero, empty or
' a fixed default, and every setter does nothing.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Newtonsoft.Json
Imports System.Web
Imports EposDatabase.cInterfaces
Imports Newtonsoft.Json.Linq
Imports CustomControl

Partial Public Class cInterfaces
    Inherits cRecordset

    Partial Public Class cOLDRoomsInterface
        Inherits cInterfaces.cBaseInterfaceRec

        ''' <summary>
        ''' RoomsSystem stores these numbers as-is in field 1, so renumbering a member changes how
        ''' existing saved records are read. No member uses 8. The combo list built in the
        ''' constructor supplies each value through ItemData, so the gap has no effect on the list.
        ''' </summary>
        Public Enum enumRoomsSystem
            eNONE = 0
            eKinetics = 1
            eRezLynx = 2
            eManualPrinter = 3
            eLochsAndGlens = 4
            eRenvaDex = 5
            eMicros4700 = 6
            eHighLevelSoftware = 7
            eWelcomeSystems = 9
            eFidelio = 10
            eOpera = 11
            eMews = 12
        End Enum

        ''' <summary>
        ''' Stored in field 2 through CommsMode. MakeScreen uses this value to decide which address,
        ''' serial and port controls are visible.
        ''' </summary>
        Public Enum enumCommsMode
            eNONE = 0
            eWebservice = 1
            eSerial = 2
            eTCPIP = 3
        End Enum
        ''' <summary>
        ''' Selects how posted items are summarised. It is stored in field 12 through
        ''' PostingItemMethod, and ePLU is what that getter returns when no record is attached.
        ''' </summary>
        Public Enum eRoomsItemSummary
            ePLU = 0
            eSalesGroup = 1
            eMajorGroup = 2
            eAnalysisCode = 3
            ePrimaryGroup = 4
        End Enum

        ''' <summary>
        ''' Bit selectors for the Flags1 value in field 22, read by GetFlag1 and written by
        ''' SetFlag1. The captions list in the constructor names them in the same order, DTR and
        ''' then RTS.
        ''' </summary>
        Public Enum eFlags
            eDTR = 1
            eRTS = 2
        End Enum

        ''' <summary>
        ''' The numbers passed here are field numbers from the constructor's AddFieldDef calls,
        ''' covering fields 14 to 20 and 22. Field 21, the IP port, is left to MakeScreen because
        ''' only TCPIP shows it.
        ''' </summary>
        Private Sub SetComPortFields(ByVal bEnable As Boolean)
            SetControlVisible(14, bEnable)  'Com Port
            SetControlVisible(15, bEnable)  'Baud Rate
            SetControlVisible(16, bEnable)  'Data Bits
            SetControlVisible(17, bEnable)  'Parity
            SetControlVisible(18, bEnable)  'Stop Bits
            SetControlVisible(19, bEnable)  'Handshake
            SetControlVisible(20, bEnable)  'Connected To ECR
            SetControlVisible(22, bEnable)  'Flags
        End Sub

        ''' <summary>
        ''' Sets the visibility of the address field (3), the serial group and the IP port (21) for
        ''' one comms mode. For example, eTCPIP relabels field 3, hides the serial group and shows
        ''' field 21.
        ''' </summary>
        Private Sub MakeScreen(ByVal eMode As enumCommsMode)
            Select Case eMode
                Case enumCommsMode.eWebservice
                    ' Field 3 holds either a web address or an IP address depending on the mode.
                    ' Only the caption changes; both are stored through the URL property.
                    SetLabelText(3, "URL")
                    SetComPortFields(False)
                    SetControlVisible(21, False)  'IP Port
                Case enumCommsMode.eSerial
                    ' Serial connections take no address, so field 3 is hidden instead of
                    ' relabelled.
                    SetControlVisible(3, False)
                    SetComPortFields(True)
                    SetControlVisible(21, False)  'IP Port
                Case enumCommsMode.eTCPIP
                    SetLabelText(3, "IP Address")
                    SetComPortFields(False)
                    SetControlVisible(21, True)  'IP Port
                Case enumCommsMode.eNONE
                    SetControlVisible(3, False)
                    SetComPortFields(False)
                    SetControlVisible(21, False)  'IP Port
            End Select
            ' Runs after every branch, including a value that matches no Case, so repositioning
            ' always follows the final visibility changes.
            ReposControls()
        End Sub

        ''' <summary>
        ''' Same pattern as all properties below: the value maps to the record field with the same
        ''' number as in AddFieldDef. Without a record, reads give the default and writes are
        ''' ignored.
        ''' </summary>
        Public Shadows Property RoomsSystem() As enumRoomsSystem
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(1)
                Return 0
            End Get
            Set(ByVal value As enumRoomsSystem)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(1) = value
            End Set
        End Property

        Public Shadows Property CommsMode() As enumCommsMode
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(2)
                Return 0
            End Get
            Set(ByVal value As enumCommsMode)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 3. MakeScreen captions it "URL" in webservice mode and "IP Address" in TCPIP mode.
        ''' </summary>
        Public Shadows Property URL() As String
            Get
                Dim strRet As String = String.Empty
                If Not (m_objRec Is Nothing) Then
                    strRet = m_objRec.StringField(3)
                End If
                Return strRet
            End Get
            Set(ByVal value As String)
                If Not (m_objRec Is Nothing) Then m_objRec.StringField(3) = value
            End Set
        End Property

        ''' <summary>
        ''' Reads never return less than 30. A stored 0 or 10 reads as 30, while 45 reads as 45. The
        ''' setter stores the value unchanged, so the record can hold a value below 30 even though
        ''' every read reports 30.
        ''' </summary>
        Public Shadows Property TimeOut() As Integer
            Get
                Dim iRet As Integer = 0
                If Not (m_objRec Is Nothing) Then
                    iRet = m_objRec.intField(4)
                End If
                If iRet < 30 Then
                    iRet = 30
                End If
                Return iRet

            End Get
            Set(ByVal value As Integer)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 5, a free-text field registered with a limit of 300 in AddFieldDef.
        ''' </summary>
        Public Shadows Property UserName() As String
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.StringField(5)
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not (m_objRec Is Nothing) Then m_objRec.StringField(5) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 6, the only field registered with True in the sixth AddFieldDef argument.
        ''' </summary>
        Public Shadows Property Password() As String
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.StringField(6)
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not (m_objRec Is Nothing) Then m_objRec.StringField(6) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 7, chosen from the room-charge reason code list. The same list object also backs
        ''' field 25.
        ''' </summary>
        Public Shadows Property DefaultItemPostingCode() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(7)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(7) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 8, chosen from the media room-charge reason codes.
        ''' </summary>
        Public Shadows Property DefaultMediaPostingCode() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(8)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(8) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 9, chosen from its own list filled with room-charge codes.
        ''' </summary>
        Public Shadows Property TipsPostingCode() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(9)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(9) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 10, chosen from the printer list, which InitArray starts with a "No Printer"
        ''' entry.
        ''' </summary>
        Public Shadows Property RoomsPrinter() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(10)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(10) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 11. Its setup caption is "Default Serving Time", not a shift label.
        ''' </summary>
        Public Shadows Property DefaultShiftNo() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(11)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(11) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 12. The value is stored as a number and cast to eRoomsItemSummary on read, so any
        ''' stored number outside 0 to 4 comes back unchanged as an unnamed enum value.
        ''' </summary>
        Public Shadows Property PostingItemMethod() As eRoomsItemSummary
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(12)
                Return eRoomsItemSummary.ePLU
            End Get
            Set(ByVal value As eRoomsItemSummary)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(12) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 13, a text field registered with a limit of 254.
        ''' </summary>
        Public Shadows Property RoomNoMask() As String
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.StringField(13)
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not (m_objRec Is Nothing) Then m_objRec.StringField(13) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 14, which is hidden unless the comms mode is serial.
        ''' </summary>
        Public Shadows Property ComPort() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(14)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(14) = value
            End Set
        End Property

        Public Shadows Property BaudRate() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(15)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(15) = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike most numeric properties here, this one uses IntField for both reading and
        ''' writing.
        ''' </summary>
        Public Shadows Property DataBits() As Integer
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.IntField(16)
                Return 0
            End Get
            Set(ByVal value As Integer)
                If Not (m_objRec Is Nothing) Then m_objRec.IntField(16) = value
            End Set
        End Property

        ''' <summary>
        ''' Fields 17 to 19 reuse the serial enums from cExternalDevicesRec. Each falls back to that
        ''' enum's None member when no record is attached.
        ''' </summary>
        Public Shadows Property Parity() As cExternalDevicesRec.eParity
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(17)
                Return cExternalDevicesRec.eParity.None
            End Get
            Set(ByVal value As cExternalDevicesRec.eParity)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(17) = value
            End Set
        End Property

        Public Shadows Property StopBits() As cExternalDevicesRec.eStopBits
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(18)
                Return cExternalDevicesRec.eStopBits.None
            End Get
            Set(ByVal value As cExternalDevicesRec.eStopBits)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(18) = value
            End Set
        End Property

        Public Shadows Property HandShake() As cExternalDevicesRec.eHandShake
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(19)
                Return cExternalDevicesRec.eHandShake.None
            End Get
            Set(ByVal value As cExternalDevicesRec.eHandShake)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(19) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 20, also in the serial group that SetComPortFields shows or hides.
        ''' </summary>
        Public Shadows Property ConnectedToECR() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(20)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(20) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 21, shown only in TCPIP mode.
        ''' </summary>
        Public Shadows Property IPPort() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(21)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(21) = value
            End Set
        End Property

        ''' <summary>
        ''' The raw bit set in field 22. Read and change individual bits through GetFlag1 and
        ''' SetFlag1 so that the other bits are kept.
        ''' </summary>
        Public Shadows Property Flags1() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(22)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(22) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 23, captioned "Default Revenue Centre" in the setup screen. It is read with
        ''' IntField and written with LongField.
        ''' </summary>
        Public Shadows Property ProfitCentre() As Integer
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.IntField(23)
                Return 0
            End Get
            Set(ByVal value As Integer)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(23) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 24, read with IntField and written with LongField, the same as field 23.
        ''' </summary>
        Public Shadows Property DefaultGuestNo() As Integer
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.IntField(24)
                Return 0
            End Get
            Set(ByVal value As Integer)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(24) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 25. Its combo shares objItemCodeList with field 7, so both offer the same
        ''' room-charge codes.
        ''' </summary>
        Public Shadows Property ServiceChargePostingCode() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(25)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(25) = value
            End Set
        End Property

        ''' <summary>
        ''' Default indexer, so a record can be queried as obj(eFlags.eRTS). It tests one bit of
        ''' Flags1 through cRecordset.BitSelected.
        ''' </summary>
        Default Public ReadOnly Property GetFlag1(ByVal eFlag As eFlags) As Boolean
            Get
                Return cRecordset.BitSelected(Flags1, eFlag)
            End Get
        End Property

        ''' <summary>
        ''' Read-modify-write: it copies Flags1, changes the one bit and writes the whole value
        ''' back, so other flags are kept. With no record attached the read gives 0 and the write is
        ''' ignored.
        ''' </summary>
        Public Sub SetFlag1(ByVal eFlag As eFlags, ByVal bVal As Boolean)
            Dim lFlags As Long = Flags1
            cRecordset.SetBit(lFlags, eFlag, bVal)
            Flags1 = lFlags
        End Sub

        ''' <summary>
        ''' Builds the option lists for every combo field and then registers fields 1 to 25 in
        ''' field-number order. Each list must be complete before the AddFieldDef call that receives
        ''' it.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)
            ' Caption order must follow the eFlags bit order for the flags control of field 22.
            Dim FlagCaptions As New ArrayList
            FlagCaptions.Add("DTR Enabled")
            FlagCaptions.Add("RTS Enabled")

            Dim objPLUList As New ArrayList
            Dim objPMSSystemList As New ArrayList
            Dim objComTypeList As New ArrayList

            Dim objItem As ComboBoxExItem

            ' Item(1) is the text shown in the list, and ItemData carries the enum value that
            ' belongs to that choice.
            objItem = New ComboBoxExItem
            objItem.Item(1) = "None"
            objItem.ItemData = enumCommsMode.eNONE
            objComTypeList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "WebService"
            objItem.ItemData = enumCommsMode.eWebservice
            objComTypeList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Serial"
            objItem.ItemData = enumCommsMode.eSerial
            objComTypeList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "TCPIP"
            objItem.ItemData = enumCommsMode.eTCPIP
            objComTypeList.Add(objItem)

            ' Options for field 12, in the same order as the eRoomsItemSummary values.
            objItem = New ComboBoxExItem
            objItem.Item(1) = "PLU"
            objItem.ItemData = eRoomsItemSummary.ePLU
            objPLUList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Sales Group"
            objItem.ItemData = eRoomsItemSummary.eSalesGroup
            objPLUList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Major Group"
            objItem.ItemData = eRoomsItemSummary.eMajorGroup
            objPLUList.Add(objItem)


            objItem = New ComboBoxExItem
            objItem.Item(1) = "Analysis Code"
            objItem.ItemData = eRoomsItemSummary.eAnalysisCode
            objPLUList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Primary Group"
            objItem.ItemData = eRoomsItemSummary.ePrimaryGroup
            objPLUList.Add(objItem)

            ' Display order for field 1. Values come from ItemData, so the missing enum value 8
            ' leaves no empty entry.
            objItem = New ComboBoxExItem
            objItem.Item(1) = "NONE"
            objItem.ItemData = enumRoomsSystem.eNONE
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Kinetics"
            objItem.ItemData = enumRoomsSystem.eKinetics
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "RezLynx"
            objItem.ItemData = enumRoomsSystem.eRezLynx
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "ManualPrinter"
            objItem.ItemData = enumRoomsSystem.eManualPrinter
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "LochsAndGlens"
            objItem.ItemData = enumRoomsSystem.eLochsAndGlens
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "RenvaDex"
            objItem.ItemData = enumRoomsSystem.eRenvaDex
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Micros4700"
            objItem.ItemData = enumRoomsSystem.eMicros4700
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "HighLevelSoftware"
            objItem.ItemData = enumRoomsSystem.eHighLevelSoftware
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "WelcomeSystems"
            objItem.ItemData = enumRoomsSystem.eWelcomeSystems
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Fidelio"
            objItem.ItemData = enumRoomsSystem.eFidelio
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Opera"
            objItem.ItemData = enumRoomsSystem.eOpera
            objPMSSystemList.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "Mews"
            objItem.ItemData = enumRoomsSystem.eMews
            objPMSSystemList.Add(objItem)

            Dim objItemCodeList As New ArrayList
            Dim objMediaItemCodeList As New ArrayList
            Dim objServiceChargeList As New ArrayList
            Dim objPrinterList As New ArrayList

            ' The printer list for field 10 is filled by cPrinters.InitArray, with "No Printer" as
            ' the label for the no-selection entry.
            Dim objPrinters As New cPrinters
            objPrinters.InitArray(objPrinterList, "No Printer")

            Dim objPostingCodes As New cReasonCodes
            ' The room-charge codes are loaded twice into two separate lists. Field 9 gets
            ' objServiceChargeList, while objItemCodeList is shared by fields 7 and 25.
            objPostingCodes.InitArray(cReasonCodes.eReasonCodes.eRoomChargeCodes, objItemCodeList, "<<NONE>>")
            objPostingCodes.InitArray(cReasonCodes.eReasonCodes.eRoomChargeCodes, objServiceChargeList, "<<NONE>>")
            ' Field 8 draws from a different category of reason codes, the media room-charge
            ' codes.
            objPostingCodes.InitArray(cReasonCodes.eReasonCodes.eMediaRoomChargeCodes, objMediaItemCodeList, "<<NONE>>")

            ' These numbers are the field indices used by the properties above and the control
            ' numbers used in SetComPortFields and MakeScreen. Change them together.
            AddFieldDef(1, cBaseInterfaceRec.eNumFieldType.eLong, "Interface", 220, 50, False, cBaseInterfaceRec.eNumControlType.eComboBox, objPMSSystemList)
            AddFieldDef(2, cBaseInterfaceRec.eNumFieldType.eLong, "Comms Mode", 220, 50, False, cBaseInterfaceRec.eNumControlType.eComboBox, objComTypeList)
            AddFieldDef(3, cBaseInterfaceRec.eNumFieldType.eText, "URL", 500, 254, False, cBaseInterfaceRec.eNumControlType.eInputBox)
            AddFieldDef(4, cBaseInterfaceRec.eNumFieldType.eLong, "Timeout", 120, 230, False, cBaseInterfaceRec.eNumControlType.eInputBox)
            AddFieldDef(5, cBaseInterfaceRec.eNumFieldType.eText, "UserName", 500, 300, False, cBaseInterfaceRec.eNumControlType.eInputBox)
            AddFieldDef(6, cBaseInterfaceRec.eNumFieldType.eText, "Password", 500, 300, True, cBaseInterfaceRec.eNumControlType.eInputBox)
            AddFieldDef(7, cBaseInterfaceRec.eNumFieldType.eLong, "Default Item Posting Code", 300, 300, False, cBaseInterfaceRec.eNumControlType.eComboBox, objItemCodeList)
            AddFieldDef(8, cBaseInterfaceRec.eNumFieldType.eLong, "Default Media Posting Code", 300, 300, False, cBaseInterfaceRec.eNumControlType.eComboBox, objMediaItemCodeList)
            AddFieldDef(9, cBaseInterfaceRec.eNumFieldType.eLong, "Tips Posting Code", 300, 300, False, cBaseInterfaceRec.eNumControlType.eComboBox, objServiceChargeList)
            AddFieldDef(10, cBaseInterfaceRec.eNumFieldType.eLong, "Rooms Printer", 300, 300, False, cBaseInterfaceRec.eNumControlType.eComboBox, objPrinterList)
            AddFieldDef(11, cBaseInterfaceRec.eNumFieldType.eLong, "Default Serving Time", 120, 230, False, cBaseInterfaceRec.eNumControlType.eInputBox)
            AddFieldDef(12, cBaseInterfaceRec.eNumFieldType.eLong, "Posting Method", 200, 300, False, cBaseInterfaceRec.eNumControlType.eComboBox, objPLUList)
            AddFieldDef(13, cBaseInterfaceRec.eNumFieldType.eText, "Room Number Mask", 400, 254, False, cBaseInterfaceRec.eNumControlType.eInputBox)
            ' The serial option lists come from members outside this constructor and feed fields
            ' 14 to 20.
            AddFieldDef(14, cBaseInterfaceRec.eNumFieldType.eLong, "Com Port", 120, 230, False, cBaseInterfaceRec.eNumControlType.eComboBox, GetComPortArray)
            AddFieldDef(15, cBaseInterfaceRec.eNumFieldType.eLong, "Baud Rate", 120, 230, False, cBaseInterfaceRec.eNumControlType.eComboBox, BaudRateArray)
            AddFieldDef(16, cBaseInterfaceRec.eNumFieldType.eLong, "Data Bits", 120, 230, False, cBaseInterfaceRec.eNumControlType.eComboBox, DataBitsArray)
            AddFieldDef(17, cBaseInterfaceRec.eNumFieldType.eLong, "Parity", 120, 230, False, cBaseInterfaceRec.eNumControlType.eComboBox, ParityArray)
            AddFieldDef(18, cBaseInterfaceRec.eNumFieldType.eLong, "Stop Bits", 120, 230, False, cBaseInterfaceRec.eNumControlType.eComboBox, StopBitsArray)
            AddFieldDef(19, cBaseInterfaceRec.eNumFieldType.eLong, "Handshake", 120, 230, False, cBaseInterfaceRec.eNumControlType.eComboBox, HandshakeArray)
            AddFieldDef(20, cBaseInterfaceRec.eNumFieldType.eLong, "Connected To ECR", 120, 230, False, cBaseInterfaceRec.eNumControlType.eComboBox, EcrArray)
            AddFieldDef(21, cBaseInterfaceRec.eNumFieldType.eLong, "IP Port", 120, 230, False, cBaseInterfaceRec.eNumControlType.eInputBox)
            ' Field 22 uses a flags control, which is given the DTR and RTS captions instead of a
            ' combo list.
            AddFieldDef(22, cBaseInterfaceRec.eNumFieldType.eLong, "Flag", 400, 10, False, cBaseInterfaceRec.eNumControlType.eFlagsControl, FlagCaptions)
            AddFieldDef(23, cBaseInterfaceRec.eNumFieldType.eLong, "Default Revenue Centre", 120, 230, False, cBaseInterfaceRec.eNumControlType.eInputBox)
            AddFieldDef(24, cBaseInterfaceRec.eNumFieldType.eLong, "Default Guest No", 120, 230, False, cBaseInterfaceRec.eNumControlType.eInputBox)
            ' Registered last, but it reuses objItemCodeList, which was already given to field 7.
            AddFieldDef(25, cBaseInterfaceRec.eNumFieldType.eLong, "Service Charge Posting Code", 300, 300, False, cBaseInterfaceRec.eNumControlType.eComboBox, objItemCodeList)

            ' Asks the setup screen to show a test button for this interface.
            WantTestButton = True

        End Sub

    End Class

    Partial Public Class cTableResInterface
        Inherits cInterfaces.cBaseInterfaceRec

        ''' <summary>
        ''' Adds nothing to the base setup. It only passes the form to the base implementation.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Field 1 of this record. The URL getter reads it to choose a default address.
        ''' </summary>
        Public Shadows Property InterfaceType() As enumReservationInterface
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(1)
                Return enumReservationInterface.eNone
            End Get
            Set(ByVal value As enumReservationInterface)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 2. An empty stored value falls back to a fixed address for the eRestaurantDiary
        ''' and eMyCheck types, and stays empty for any other type. Because the fallback is only
        ''' applied on read, nothing is written back.
        ''' </summary>
        Public Shadows Property URL() As String
            Get
                Dim strRet As String = String.Empty
                If Not (m_objRec Is Nothing) Then
                    strRet = m_objRec.StringField(2)
                End If
                ' Only an exact empty string triggers the fallback. A stored value made of spaces
                ' is returned unchanged.
                If strRet.Length = 0 Then
                    Select Case InterfaceType
                        Case enumReservationInterface.eRestaurantDiary
                            strRet = "https://uk.resdiary.com"
                        Case enumReservationInterface.eMyCheck
                            strRet = "https://test.mycheckapp.com"
                    End Select
                End If
                Return strRet
            End Get
            Set(ByVal value As String)
                If Not (m_objRec Is Nothing) Then m_objRec.StringField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 3, stored as a long and narrowed to Integer on read.
        ''' </summary>
        Public Shadows Property Port() As Integer
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(3)
                Return 0
            End Get
            Set(ByVal value As Integer)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(3) = value
            End Set
        End Property


        ''' <summary>
        ''' Fields 4, 5 and 7 are plain text with no defaults beyond an empty string.
        ''' </summary>
        Public Shadows Property Location() As String
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.StringField(4)
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not (m_objRec Is Nothing) Then m_objRec.StringField(4) = value
            End Set
        End Property

        Public Shadows Property AppID() As String
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.StringField(5)
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not (m_objRec Is Nothing) Then m_objRec.StringField(5) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 6, a numeric media reference.
        ''' </summary>
        Public Shadows Property DepositMedia() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(6)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(6) = value
            End Set
        End Property

        Public Shadows Property SecondSecret() As String
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.StringField(7)
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If Not (m_objRec Is Nothing) Then m_objRec.StringField(7) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 8 holds the raw bits tested by the Flag1 indexer.
        ''' </summary>
        Public Shadows Property Flags1() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(8)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(8) = value
            End Set
        End Property

        ''' <summary>
        ''' Default indexer that tests one eTableResFlags bit of Flags1. It shadows the base member
        ''' of the same role.
        ''' </summary>
        Default Public Shadows ReadOnly Property Flag1(ByVal eFlag As eTableResFlags) As Boolean
            Get
                Return cRecordset.BitSelected(Flags1, eFlag)
            End Get
        End Property

        ''' <summary>
        ''' Field 9, with the same floor as the rooms timeout. A stored 5 reads as 30 and a stored
        ''' 40 reads as 40.
        ''' </summary>
        Public Shadows Property TimeOut() As Integer
            Get
                Dim iRet As Integer = 0
                If Not (m_objRec Is Nothing) Then
                    iRet = m_objRec.intField(9)
                End If
                If iRet < 30 Then
                    iRet = 30
                End If
                Return iRet

            End Get
            Set(ByVal value As Integer)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(9) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 10. Any value below 15 reads as 60 rather than being raised to 15. For example, 0
        ''' or 10 read as 60, while 15 or 90 read unchanged.
        ''' </summary>
        Public Shadows Property TableDuration() As Integer
            Get
                Dim iRet As Integer = 0
                If Not (m_objRec Is Nothing) Then
                    iRet = m_objRec.intField(10)
                End If
                If iRet < 15 Then
                    iRet = 60
                End If
                Return iRet

            End Get
            Set(ByVal value As Integer)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(10) = value
            End Set
        End Property

        ''' <summary>
        ''' Fields 11 and 12 are plain numeric defaults that return 0 when no record is attached.
        ''' </summary>
        Public Shadows Property DefaultPriceLevel() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(11)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(11) = value
            End Set
        End Property

        Public Shadows Property DefaultAdjustmentNo() As Long
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(12)
                Return 0L
            End Get
            Set(ByVal value As Long)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(12) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 13. It falls back to enumLoyaltySystem.eNone when no record is attached.
        ''' </summary>
        Public Shadows Property LoyaltySystem() As enumLoyaltySystem
            Get
                If Not (m_objRec Is Nothing) Then Return m_objRec.LongField(13)
                Return enumLoyaltySystem.eNone
            End Get
            Set(ByVal value As enumLoyaltySystem)
                If Not (m_objRec Is Nothing) Then m_objRec.LongField(13) = value
            End Set
        End Property

    End Class

End Class
