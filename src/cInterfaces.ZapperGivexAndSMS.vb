' Configuration records for several external service interfaces: a cloud login, a dynamic DNS
' updater, cZapperInterface payments, cGivexInterface gift and loyalty cards, and cSMSInterface
' text services. Each nested class inherits cBaseInterfaceRec and exposes typed properties that
' read and write numbered fields on the shared m_objRec record. When no record is attached, reads
' fall back to an empty string, zero or a "none" enum value, and writes are dropped. The
' constructors register a field definition for each slot through AddFieldDef, so a property's
' field number and its AddFieldDef number must always change together. Option lists carry the
' stored enum or key number as ItemData. cGivexInterface and cSMSInterface also expose shared
' helpers that fill an outside combo box with the same options.
Partial Public Class cInterfaces
    Inherits cRecordset
    'LogicGroup.co.za Cloud Interface
    Partial Public Class cLogicGroupInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Defers entirely to the base setup of the form passed in.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' True only when both URL (field 1) and Password (field 3) are non-empty; Scheme and
        ''' TimeOut play no part. With no record attached, both getters return an empty string, so
        ''' the result is False rather than an error.
        ''' </summary>
        Public ReadOnly Property HasCredentials As Boolean
            Get
                If Me.URL.Length > 0 AndAlso Me.Password.Length > 0 Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Field 1. Reads return an empty string and writes are silently dropped when m_objRec is
        ''' Nothing, the same guard every property in this document uses.
        ''' </summary>
        Public Property URL As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(1) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 2, read as an integer and floored at 30: a stored 0 (or no record) gives 30, a
        ''' stored 10 also gives 30, and 45 gives 45. The setter stores the value unchanged, so a
        ''' value below 30 reads back differently from what was written.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim iTemp As Integer = 0
                If m_objRec IsNot Nothing Then iTemp = m_objRec.IntField(2)
                If iTemp < 30 Then iTemp = 30
                Return iTemp
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 3, one of the two values HasCredentials tests.
        ''' </summary>
        Public Property Password As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(3) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 4; not consulted by HasCredentials.
        ''' </summary>
        Public Property Scheme As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(4) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(4) = value
            End Set
        End Property

    End Class

    'No-IP.com is an integrated DDNS class - allowing a WAN site to connect to a local IP address using a named URL

    Partial Public Class cNoIPInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' These numbers are stored in record field 1 through InterfaceType and used as ItemData in
        ''' the constructor's combo list, so renumbering a member changes how existing saved records
        ''' are read.
        ''' </summary>
        Public Enum eNoIPSystem
            eNONE = 0
            eNOIP = 1
            eDyn = 2
            eTunnelBroker = 3
        End Enum

        ''' <summary>
        ''' Without a record this reports eNONE. The stored long is converted straight to the enum,
        ''' so a number outside 0 to 3 comes back as an unnamed enum value instead of eNONE.
        ''' </summary>
        Public Property InterfaceType As eNoIPSystem
            Get
                If m_objRec Is Nothing Then Return eNoIPSystem.eNONE
                Return m_objRec.LongField(1)
            End Get
            Set(value As eNoIPSystem)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 2, registered on screen as "UserName".
        ''' </summary>
        Public Property UserName As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(2) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 3.
        ''' </summary>
        Public Property Password As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(3) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 4, the name registered with the DNS service.
        ''' </summary>
        Public Property Domain As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(4) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property


        ''' <summary>
        ''' Builds the option list for field 1 in enum order, pairing each display text with its
        ''' eNoIPSystem value as ItemData, then registers the four fields. The numbers passed to
        ''' AddFieldDef are the same ones the properties above read.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)
            Dim objInterfaceCombo As CustomControl.ComboBoxExItem
            Dim objInterfaces As New ArrayList

            ' The variable is reused, but a fresh ComboBoxExItem is created before each entry, so
            ' the list holds four distinct items rather than four references to one.
            objInterfaceCombo = New CustomControl.ComboBoxExItem
            objInterfaceCombo(eColIdx:=1) = "NONE"
            objInterfaceCombo.ItemData = eNoIPSystem.eNONE
            objInterfaces.Add(objInterfaceCombo)

            objInterfaceCombo = New CustomControl.ComboBoxExItem
            objInterfaceCombo(eColIdx:=1) = "noip.com"
            objInterfaceCombo.ItemData = eNoIPSystem.eNOIP
            objInterfaces.Add(objInterfaceCombo)

            objInterfaceCombo = New CustomControl.ComboBoxExItem
            objInterfaceCombo(eColIdx:=1) = "dyn.com"
            objInterfaceCombo.ItemData = eNoIPSystem.eDyn
            objInterfaces.Add(objInterfaceCombo)

            objInterfaceCombo = New CustomControl.ComboBoxExItem
            objInterfaceCombo(eColIdx:=1) = "tunnelbroker.net"
            objInterfaceCombo.ItemData = eNoIPSystem.eTunnelBroker
            objInterfaces.Add(objInterfaceCombo)
            ' Field 1 is declared as a long to hold the enum number carried in ItemData; the list
            ' passed in supplies the four choices.
            Me.AddFieldDef(1, cBaseInterfaceRec.eNumFieldType.eLong, "Interface", 220, 50, False, cBaseInterfaceRec.eNumControlType.eComboBox, objInterfaces, String.Empty)
            Me.AddFieldDef(2, cBaseInterfaceRec.eNumFieldType.eText, "UserName", 230, 120, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            ' In this class, only Password is registered with True as the sixth argument.
            Me.AddFieldDef(3, cBaseInterfaceRec.eNumFieldType.eText, "Password", 230, 120, True, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(4, cBaseInterfaceRec.eNumFieldType.eText, "Domain", 230, 120, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
        End Sub

    End Class

    ''' <summary>
    ''' Holds thirteen numbered settings. The constructor queries the media table to build one of
    ''' its lists, so creating an instance needs an open database.
    ''' </summary>
    Public Class cZapperInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Bit value tested against Flags1 through the ZapperFlag indexer; its single member pairs
        ''' with the single "Allow Split Bill" label the constructor passes for field 12.
        ''' </summary>
        Public Enum eNumZapperFlags
            eSplitBillEnabled = 1
        End Enum

        ''' <summary>
        ''' Stored as a long in field 11 and used as ItemData for the tip combo, so saved records
        ''' hold these numbers rather than the names or percentages.
        ''' </summary>
        Public Enum eZapperTipOption
            eDisabled = 0
            e0Perc = 1
            e10Perc = 2
            e125Perc = 3 'Should be 12.5% but the '.' is interpreted as Field splitter
            e15Perc = 4
            e20Perc = 5
            e30Perc = 6
        End Enum
        ''' <summary>
        ''' Defers entirely to the base setup of the form passed in.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Field 1.
        ''' </summary>
        Public Property URL As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(1) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 2, floored at 30 like the other TimeOut properties: a stored 15 reads as 30, a
        ''' stored 60 as 60.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim iTemp As Integer = 0
                If m_objRec IsNot Nothing Then iTemp = m_objRec.IntField(2)
                If iTemp < 30 Then iTemp = 30
                Return iTemp
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 13, with no lower bound unlike TimeOut, so an unset record reads as 0. It is the
        ''' last field registered in the constructor even though its property sits here.
        ''' </summary>
        Public Property QRCodeSize As Integer
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.IntField(13)
                Return 0
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.IntField(13) = value
            End Set
        End Property


        ''' <summary>
        ''' Field 3, labelled "MerchantID" on the setup screen; the property name is spelled
        ''' differently from that label.
        ''' </summary>
        Public Property MechantID As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(3) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 4.
        ''' </summary>
        Public Property SiteID As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(4) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 5.
        ''' </summary>
        Public Property Key As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(5) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(5) = value
            End Set
        End Property


        ''' <summary>
        ''' Field 6, the only field in this class registered with True as the sixth AddFieldDef
        ''' argument.
        ''' </summary>
        Public Property Secret As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(6) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(6) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 7.
        ''' </summary>
        Public Property RestaurantName As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(7) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(7) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 8, kept as free text rather than chosen from a list.
        ''' </summary>
        Public Property CurrencyCode As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(8) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(8) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 9 holds the image name picked from the list cImages.InitArray builds, stored as
        ''' text rather than an index.
        ''' </summary>
        Public Property ImageName As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(9) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(9) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 10 holds a MediaNo from the media table; 0 matches the "&lt;&lt;NONE&gt;&gt;"
        ''' entry added ahead of the table rows.
        ''' </summary>
        Public Property MediaNo As Long
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(10)
                Return 0
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(10) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 11; reads eDisabled (0) when no record is attached, which is also the ItemData of
        ''' the first tip option.
        ''' </summary>
        Public Property TipOption As eZapperTipOption
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(11)
                Return eZapperTipOption.eDisabled
            End Get
            Set(value As eZapperTipOption)
                If m_objRec IsNot Nothing Then m_objRec.LongField(11) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 12, a long that packs the option bits; edited through the flags control registered
        ''' in the constructor.
        ''' </summary>
        Public Property Flags1 As Long
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(12)
                Return 0
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(12) = value
            End Set
        End Property

        ''' <summary>
        ''' Default indexer, so an instance can be queried as
        ''' obj(eNumZapperFlags.eSplitBillEnabled); it passes the whole Flags1 value and the
        ''' requested flag to BitSelected and returns its answer.
        ''' </summary>
        Default Public ReadOnly Property ZapperFlag(eFlag As eNumZapperFlags) As Boolean
            Get
                Return BitSelected(Flags1, eFlag)
            End Get
        End Property

        ''' <summary>
        ''' szAppPath is used only to locate receipt images for the Image list. Builds the media,
        ''' tip, image and flag label lists, then registers fields 1 to 13 and turns on the test
        ''' button.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface, szAppPath As String)
            MyBase.New(objrec)
            Dim objTipOptions As New ArrayList
            Dim objMediaOptions As New ArrayList
            Dim objMedia As New cMedia
            Dim objOption As CustomControl.ComboBoxExItem

            Dim aImages As New ArrayList
            Dim aFlags As New ArrayList

            ' Only one flag label is offered, matching the single eNumZapperFlags member.
            aFlags.Add("Allow Split Bill")

            ' "<<NONE>>" with ItemData 0 goes first so an unset MediaNo of 0 has an entry to
            ' match. The query excludes MediaNo 0, so zero cannot appear twice.
            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "<<NONE>>"
            objOption.ItemData = 0
            objMediaOptions.Add(objOption)

            ' Rows are added in MediaNo order. If Open returns False, the loop is skipped and the
            ' list holds only the none entry, so the constructor still completes.
            If objMedia.Open("SELECT MediaNo,Description FROM " & objMedia.TableName & " Where MediaNo > 0 ORDER BY MediaNo", True) Then
                Do While objMedia.EOF = False
                    objOption = New CustomControl.ComboBoxExItem
                    objOption(eColIdx:=1) = objMedia.StringValue("Description")
                    objOption.ItemData = objMedia.LongValue("MediaNo")
                    objMediaOptions.Add(objOption)
                    objMedia.MoveNext()
                Loop
            End If
            ' Runs whether or not Open succeeded.
            objMedia.Close()

            ' Tip entries are added in enum order with ItemData set to each eZapperTipOption
            ' value, so field 11 stores the enum number and the display text never reaches the
            ' record.
            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "Disabled"
            objOption.ItemData = eZapperTipOption.eDisabled
            objTipOptions.Add(objOption)
            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "0%"
            objOption.ItemData = eZapperTipOption.e0Perc
            objTipOptions.Add(objOption)
            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "10%"
            objOption.ItemData = eZapperTipOption.e10Perc
            objTipOptions.Add(objOption)
            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "12.5%"
            objOption.ItemData = eZapperTipOption.e125Perc
            objTipOptions.Add(objOption)
            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "15%"
            objOption.ItemData = eZapperTipOption.e15Perc
            objTipOptions.Add(objOption)
            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "20%"
            objOption.ItemData = eZapperTipOption.e20Perc
            objTipOptions.Add(objOption)
            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "30%"
            objOption.ItemData = eZapperTipOption.e30Perc
            objTipOptions.Add(objOption)

            ' Fills aImages with the receipt image choices found under szAppPath; the list becomes
            ' the options for field 9.
            cImages.InitArray(aImages, szAppPath, cImages.eImageType.eReceiptImages)

            ' Field numbers here match the property accessors above, including QrCode Size at 13,
            ' whose property appears earlier in the class.
            Me.AddFieldDef(1, cBaseInterfaceRec.eNumFieldType.eText, "URL", 500, 254, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(2, cBaseInterfaceRec.eNumFieldType.eLong, "Timeout", 80, 10, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(3, cBaseInterfaceRec.eNumFieldType.eText, "MerchantID", 200, 150, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(4, cBaseInterfaceRec.eNumFieldType.eText, "SiteID", 200, 150, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(5, cBaseInterfaceRec.eNumFieldType.eText, "Key", 500, 150, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(6, cBaseInterfaceRec.eNumFieldType.eText, "Secret", 500, 150, True, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(7, cBaseInterfaceRec.eNumFieldType.eText, "Restaurant Name", 500, 150, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(8, cBaseInterfaceRec.eNumFieldType.eText, "CurrencyCode", 100, 100, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(9, cBaseInterfaceRec.eNumFieldType.eText, "Image", 200, 200, False, cBaseInterfaceRec.eNumControlType.eComboBox, aImages, String.Empty)
            ' Media and Tip are declared long to hold the ItemData numbers built above.
            Me.AddFieldDef(10, cBaseInterfaceRec.eNumFieldType.eLong, "Media", 200, 10, False, cBaseInterfaceRec.eNumControlType.eComboBox, objMediaOptions, String.Empty)
            Me.AddFieldDef(11, cBaseInterfaceRec.eNumFieldType.eLong, "Tip", 200, 10, False, cBaseInterfaceRec.eNumControlType.eComboBox, objTipOptions, String.Empty)
            ' Field 12 pairs the flags control with the label list; this is the editor for the
            ' Flags1 bits.
            Me.AddFieldDef(12, cBaseInterfaceRec.eNumFieldType.eLong, "Flag", 400, 10, False, cBaseInterfaceRec.eNumControlType.eFlagsControl, aFlags, String.Empty)
            Me.AddFieldDef(13, cBaseInterfaceRec.eNumFieldType.eLong, "QrCode Size", 80, 10, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            ' Turns on the setup screen's test button and captions it "Get Settings".
            Me.WantTestButton = True
            Me.TestButtonText = "Get Settings"
        End Sub

    End Class

    ''' <summary>
    ''' Holds two host and port pairs, credentials, a comms mode, two descriptions, a timeout and a
    ''' flag word in fields 1 to 11.
    ''' </summary>
    Public Class cGivexInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Stored in field 7 and used as ItemData both in the constructor list and in
        ''' InitGivexCommsCombo. eTCPSSL is 0 and is also what CommsMode reports with no record.
        ''' </summary>
        Public Enum enumGivexCommsMode
            eTCPSSL = 0
            eXMLRPC = 1
            eHTTP = 2


        End Enum
        ''' <summary>
        ''' Bit value tested against Flags1 by the Flag1 indexer; it pairs with the single "Alpha
        ''' Entry" label.
        ''' </summary>
        Public Enum eNumGivexFlags
            eGivexAlphaNumeric = 1
        End Enum

        ''' <summary>
        ''' Fills any combo box with the same three comms modes the constructor offers, for screens
        ''' outside this record's setup. Items are cleared before adding, so a repeat call leaves
        ''' three entries rather than six. This list and the constructor's are written separately,
        ''' so a new mode has to be added to both.
        ''' </summary>
        Public Shared Sub InitGivexCommsCombo(ByRef objCombo As CustomControl.ComboBoxEx)
            Dim objFuncCombo As CustomControl.ComboBoxExItem

            objCombo.AddCol(1, 500)
            objCombo.Items.Clear()


            objFuncCombo = New CustomControl.ComboBoxExItem
            objFuncCombo(eColIdx:=1) = "TCPSSL"
            objFuncCombo.ItemData = enumGivexCommsMode.eTCPSSL
            objCombo.Items.Add(objFuncCombo)
            objFuncCombo = New CustomControl.ComboBoxExItem
            objFuncCombo(eColIdx:=1) = "XMLRPC"
            objFuncCombo.ItemData = enumGivexCommsMode.eXMLRPC
            objCombo.Items.Add(objFuncCombo)

            objFuncCombo = New CustomControl.ComboBoxExItem
            objFuncCombo(eColIdx:=1) = "HTTP"
            objFuncCombo.ItemData = enumGivexCommsMode.eHTTP
            objCombo.Items.Add(objFuncCombo)
        End Sub


        ''' <summary>
        ''' Defers entirely to the base setup of the form passed in.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)


        End Sub


        ''' <summary>
        ''' Field 1, labelled "Host 1" on the setup screen.
        ''' </summary>
        Public Property URL1 As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(1) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 2, the port for host 1; 0 with no record.
        ''' </summary>
        Public Property Port1 As Long
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(2) Else Return 0
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 3, labelled "Host 2".
        ''' </summary>
        Public Property URL2 As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(3) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 4, the port for host 2; 0 with no record.
        ''' </summary>
        Public Property Port2 As Long
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(4) Else Return 0
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 5.
        ''' </summary>
        Public Property UserID As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(5) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(5) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 6, registered with True as the sixth AddFieldDef argument.
        ''' </summary>
        Public Property Password As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(6) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(6) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 7, labelled "Interface" on screen. The stored long is cast straight to the enum,
        ''' so an out-of-range number is returned as is rather than mapped to eTCPSSL.
        ''' </summary>
        Public Property CommsMode As enumGivexCommsMode
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(7)
                Return enumGivexCommsMode.eTCPSSL
            End Get
            Set(value As enumGivexCommsMode)
                If m_objRec IsNot Nothing Then m_objRec.LongField(7) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 8.
        ''' </summary>
        Public Property GiftCardDescription As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(8) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(8) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 9.
        ''' </summary>
        Public Property LoyaltyDescription As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(9) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(9) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 10 in this class, with the same floor of 30: a stored 20 reads as 30.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim iTemp As Integer = 0
                If m_objRec IsNot Nothing Then iTemp = m_objRec.IntField(10)
                If iTemp < 30 Then iTemp = 30
                Return iTemp
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(10) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 11, the word tested by the Flag1 indexer.
        ''' </summary>
        Public Property Flags1 As Long
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(11)
                Return 0
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(11) = value
            End Set
        End Property

        ''' <summary>
        ''' Default indexer: obj(eNumGivexFlags.eGivexAlphaNumeric) passes Flags1 and that flag to
        ''' BitSelected and returns its answer.
        ''' </summary>
        Default Public ReadOnly Property Flag1(eFlag As eNumGivexFlags) As Boolean
            Get
                Return BitSelected(Flags1, eFlag)
            End Get
        End Property

        ''' <summary>
        ''' Builds the flag label list and the comms mode list, then registers fields 1 to 11 in the
        ''' numbering the properties use. It does not turn on a test button, unlike
        ''' cZapperInterface.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)
            Dim objFuncCombo As CustomControl.ComboBoxExItem
            Dim objFlags1 As New ArrayList
            Dim objFunctions As New ArrayList

            ' Single label, matching the single eNumGivexFlags member.
            objFlags1.Add("Alpha Entry")

            ' Same entries and ItemData as InitGivexCommsCombo; keep both identical so a stored
            ' mode shows the same text on either combo.
            objFuncCombo = New CustomControl.ComboBoxExItem
            objFuncCombo(eColIdx:=1) = "TCPSSL"
            objFuncCombo.ItemData = enumGivexCommsMode.eTCPSSL
            objFunctions.Add(objFuncCombo)
            objFuncCombo = New CustomControl.ComboBoxExItem
            objFuncCombo(eColIdx:=1) = "XMLRPC"
            objFuncCombo.ItemData = enumGivexCommsMode.eXMLRPC
            objFunctions.Add(objFuncCombo)

            objFuncCombo = New CustomControl.ComboBoxExItem
            objFuncCombo(eColIdx:=1) = "HTTP"
            objFuncCombo.ItemData = enumGivexCommsMode.eHTTP
            objFunctions.Add(objFuncCombo)

            ' The Host labels map to the URL1 and URL2 properties.
            Me.AddFieldDef(1, cBaseInterfaceRec.eNumFieldType.eText, "Host 1", 500, 254, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(2, cBaseInterfaceRec.eNumFieldType.eLong, "Port 1", 130, 10, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(3, cBaseInterfaceRec.eNumFieldType.eText, "Host 2", 500, 254, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(4, cBaseInterfaceRec.eNumFieldType.eLong, "Port 2", 130, 10, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(5, cBaseInterfaceRec.eNumFieldType.eText, "UserID", 200, 180, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(6, cBaseInterfaceRec.eNumFieldType.eText, "Password", 200, 180, True, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            ' Field 7 is shown as "Interface" but is read and written through CommsMode.
            Me.AddFieldDef(7, cBaseInterfaceRec.eNumFieldType.eLong, "Interface", 200, 10, False, cBaseInterfaceRec.eNumControlType.eComboBox, objFunctions, String.Empty)
            Me.AddFieldDef(8, cBaseInterfaceRec.eNumFieldType.eText, "GiftCard Description", 200, 180, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(9, cBaseInterfaceRec.eNumFieldType.eText, "Loyalty Description", 200, 180, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(10, cBaseInterfaceRec.eNumFieldType.eLong, "TimeOut", 80, 10, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            ' Field 11 uses the flags control with the label list to edit the Flags1 bits.
            Me.AddFieldDef(11, cBaseInterfaceRec.eNumFieldType.eLong, "Flag", 400, 10, False, cBaseInterfaceRec.eNumControlType.eFlagsControl, objFlags1, String.Empty)

        End Sub
    End Class


    ''' <summary>
    ''' Stores a text service choice, URL, timeout, API key, API password and sender name in fields
    ''' 1 to 6. Both the setup field list and InitTextServiceCombo draw their entries from
    ''' GetComboItems.
    ''' </summary>
    Public Class cSMSInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Members take implicit values 0 to 3 in declaration order, and field 1 stores those
        ''' numbers, so inserting a member ahead of others would change how saved records read.
        ''' </summary>
        Public Enum eTextService
            eNone '0
            eTextLocal
            eComAPI
            eEposManager
        End Enum

        ''' <summary>
        ''' Adds a column, clears any existing items and copies in a fresh set from GetComboItems,
        ''' so the combo ends with exactly the four service entries even if it was filled before.
        ''' </summary>
        Public Shared Sub InitTextServiceCombo(ByRef objCombo As CustomControl.ComboBoxEx)
            Dim objFuncCombo As CustomControl.ComboBoxExItem

            objCombo.AddCol(1, 500)
            objCombo.Items.Clear()

            For Each objFuncCombo In GetComboItems()
                objCombo.Items.Add(objFuncCombo)
            Next

        End Sub

        ''' <summary>
        ''' Defers entirely to the base setup of the form passed in.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)


        End Sub

        ''' <summary>
        ''' Field 1; eNone (0) when no record is attached. The stored long is converted directly, so
        ''' an unknown number is not mapped back to eNone.
        ''' </summary>
        Public Property TextService As eTextService
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(1)
                Return eTextService.eNone
            End Get
            Set(value As eTextService)
                If m_objRec IsNot Nothing Then m_objRec.LongField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 2.
        ''' </summary>
        Public Property URL As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(2) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 3 in this class, floored at 30: a stored 5 reads as 30, a stored 60 as 60.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim iTemp As Integer = 0
                If m_objRec IsNot Nothing Then iTemp = m_objRec.IntField(3)
                If iTemp < 30 Then iTemp = 30
                Return iTemp
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(3) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 4, labelled "KEY" on the setup screen.
        ''' </summary>
        Public Property APIKey As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(4) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(4) = value
            End Set
        End Property


        ''' <summary>
        ''' Field 5. Unlike the password fields in cNoIPInterface and cGivexInterface, it is
        ''' registered with False as the sixth argument.
        ''' </summary>
        Public Property APIPassword As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(5) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(5) = value
            End Set
        End Property


        ''' <summary>
        ''' Field 6, labelled "Sender".
        ''' </summary>
        Public Property SenderName As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(6) Else Return String.Empty
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(6) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a new list on every call, so the setup field definition and each combo filled by
        ''' InitTextServiceCombo get separate item instances. Entries follow enum order, with
        ''' ItemData set to each eTextService value.
        ''' </summary>
        Private Shared Function GetComboItems() As ArrayList
            Dim objOption As CustomControl.ComboBoxExItem
            Dim objFunctions As New ArrayList

            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "None"
            objOption.ItemData = eTextService.eNone
            objFunctions.Add(objOption)

            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "TextLocal"
            objOption.ItemData = eTextService.eTextLocal
            objFunctions.Add(objOption)

            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "ComAPI"
            objOption.ItemData = eTextService.eComAPI
            objFunctions.Add(objOption)

            objOption = New CustomControl.ComboBoxExItem
            objOption(eColIdx:=1) = "ePos Manager"
            objOption.ItemData = eTextService.eEposManager
            objFunctions.Add(objOption)

            Return objFunctions
        End Function


        ''' <summary>
        ''' The service list comes from GetComboItems rather than being built inline, so the setup
        ''' screen and InitTextServiceCombo always offer the same entries.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)


            Dim objFunctions As ArrayList
            objFunctions = GetComboItems()
            ' Service is declared long to hold the eTextService number carried as ItemData.
            Me.AddFieldDef(1, cBaseInterfaceRec.eNumFieldType.eLong, "Service", 130, 10, False, cBaseInterfaceRec.eNumControlType.eComboBox, objFunctions, String.Empty)
            Me.AddFieldDef(2, cBaseInterfaceRec.eNumFieldType.eText, "URL", 500, 254, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(3, cBaseInterfaceRec.eNumFieldType.eLong, "TimeOut", 80, 10, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(4, cBaseInterfaceRec.eNumFieldType.eText, "KEY", 500, 254, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(5, cBaseInterfaceRec.eNumFieldType.eText, "Password", 500, 1000, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(6, cBaseInterfaceRec.eNumFieldType.eText, "Sender", 500, 254, False, cBaseInterfaceRec.eNumControlType.eInputBox, Nothing, String.Empty)

            ' Turns on the test button without setting a caption, unlike cZapperInterface, which
            ' also sets TestButtonText.
            Me.WantTestButton = True

        End Sub

    End Class

End Class
