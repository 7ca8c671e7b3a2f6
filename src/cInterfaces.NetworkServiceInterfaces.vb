' Defines setup records for several network-facing interfaces, each a nested class deriving from
' cBaseInterfaceRec that wraps a cInterfaces.cInterface record. Constructors register numbered
' field definitions with AddFieldDef, giving each a data type, caption, control type and, for
' combo and flag controls, a list of choices; most of them also set WantTestButton. Typed
' properties then read and write the same numbered slots through m_objRec.StringField, LongField
' and IntField, so a property's field number must match the number passed to AddFieldDef. With no
' record attached, getters return an empty string, zero or a fixed fallback and setters do
' nothing. Flag words are decoded through cRecordset.BitSelected, keyed by each class's flags
' enum.
Partial Public Class cInterfaces
    Inherits cRecordset

    Partial Public Class cTableResInterface
        Inherits cBaseInterfaceRec

        ' Base Type is cInterface, initialise as cTableRes
        Public Enum eTableResFlags
            ''' <summary>
            ''' Only the first member has an explicit value, so the members run 1 to 5 in
            ''' declaration order. The labels added to arrFlags in the constructor follow that same
            ''' order. Inserting or moving a member here renumbers every member after it.
            ''' </summary>
            eFilteredTableList = 1
            eDontAllowTransferIfBookingExists
            eAllowCancelFromReservations
            eIgnoreOpenStatus
            eDefaultWalkinCoversToMin
        End Enum

        ''' <summary>
        ''' Values 0 and 1 are the same numbers that the two entries of the loyalty combo list carry
        ''' as ItemData.
        ''' </summary>
        Public Enum enumLoyaltySystem
            eNone = 0
            eAtreemo = 1
        End Enum

        ''' <summary>
        ''' Values are explicit and not contiguous, because 2 is unused. The combo list built in the
        ''' constructor gives each entry its enum value as ItemData rather than its list position.
        ''' For example, the third entry sits at position 2 but carries 3.
        ''' </summary>
        Public Enum enumReservationInterface
            eNone = 0
            eQuadranet = 1
            eRestaurantDiary = 3
            eDesignMyNight = 4
            eMyCheck = 5
            eRCloud = 6
        End Enum

        ''' <summary>
        ''' Builds the choice lists for the combo and flag controls, then registers thirteen field
        ''' definitions on the wrapped record. Every combo list starts with a NONE entry carrying 0,
        ''' except the table-duration list, which starts at 15 minutes. The media, price-level and
        ''' adjustment lists are filled from each collection's SortedCache when the dialog object is
        ''' built, so they reflect the cache contents at that moment.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterfaces.cInterface)
            MyBase.New(objrec)
            ' Holds plain strings rather than ComboBoxExItem objects, with one label for each
            ' eTableResFlags member in the same order, for the flags control on field 8.
            Dim arrFlags As New ArrayList
            ' Reused for every list entry. A new instance is created before each entry because
            ' re-adding one object would put the same item in a list several times, with every
            ' copy showing the last text set.
            Dim sp As CustomControl.ComboBoxExItem
            Dim arrReservationInterface As New ArrayList
            Dim arrLoyaltyInterface As New ArrayList
            Dim arrMedia As New ArrayList

            arrFlags.Add("Filtered Table List")
            arrFlags.Add("Dont Allow Transfer If Booking Exists")
            arrFlags.Add("Allow Cancel From Booking List")
            arrFlags.Add("Ignore Open Status")
            arrFlags.Add("Default walk-in Covers to min")

            'Setup Deposit Media list
            sp = New CustomControl.ComboBoxExItem
            ' The indexer sets the entry's display text, and ItemData holds the number associated
            ' with it; NONE carries 0.
            sp(1) = "NONE"
            sp.ItemData = 0
            arrMedia.Add(sp)

            Dim objMedia As cMediaRec
            ' Entries are read in the SortedList's key order, so the deposit combo shows the media
            ' in that order after NONE.
            Dim slMedia As SortedList = New cMedia().SortedCache
            Dim arrPriceLevels As ArrayList
            Dim objPriceLevel As cPriceLevelsRec
            Dim slPriceLevels As SortedList
            Dim arrAdjustments As ArrayList
            Dim objAdjustment As cAdjustmentsItem
            Dim slAdjustments As SortedList
            Dim arrTableDuration As ArrayList

            ' When the cache is Nothing the loop is skipped, and NONE is the only deposit choice.
            If slMedia IsNot Nothing Then
                For Each deMedia As DictionaryEntry In slMedia
                    ' Each cached value must be a cMediaRec; a value of any other type makes CType
                    ' throw InvalidCastException and stops the constructor.
                    objMedia = CType(deMedia.Value, cMediaRec)
                    sp = New CustomControl.ComboBoxExItem
                    sp(1) = objMedia.Description
                    ' The entry carries the media number as ItemData, and the description is only
                    ' its display text.
                    sp.ItemData = objMedia.m_lMediaNo
                    arrMedia.Add(sp)
                Next
            End If

            'Setup Price Level list
            arrPriceLevels = New ArrayList
            sp = New CustomControl.ComboBoxExItem
            sp(1) = "NONE"
            sp.ItemData = 0
            arrPriceLevels.Add(sp)
            ' This list follows the same pattern as the media list: NONE first, then the cached
            ' price levels in key order, or NONE alone when the cache is Nothing.
            slPriceLevels = New cPricelevels().SortedCache
            If slPriceLevels IsNot Nothing Then
                For Each dePriceLevel As DictionaryEntry In slPriceLevels
                    objPriceLevel = CType(dePriceLevel.Value, cPriceLevelsRec)
                    sp = New CustomControl.ComboBoxExItem
                    sp(1) = objPriceLevel.Description
                    ' ItemData is the price level number, so a level numbered 1 carries 1, while
                    ' NONE carries 0.
                    sp.ItemData = objPriceLevel.m_PriceLevelNo
                    arrPriceLevels.Add(sp)
                Next
            End If

            'Setup Adjustments list
            arrAdjustments = New ArrayList
            sp = New CustomControl.ComboBoxExItem
            sp(1) = "NONE"
            sp.ItemData = 0
            arrAdjustments.Add(sp)
            ' The adjustments list follows the same NONE-first pattern, filled from the
            ' adjustments cache when that cache is not Nothing.
            slAdjustments = New cAdjustments().SortedCache
            If slAdjustments IsNot Nothing Then
                For Each deAdjustment As DictionaryEntry In slAdjustments
                    objAdjustment = CType(deAdjustment.Value, cAdjustmentsItem)
                    sp = New CustomControl.ComboBoxExItem
                    ' The display text comes from the item's default indexed property called with
                    ' False, while the adjustment number goes into ItemData.
                    sp(1) = objAdjustment(False)
                    sp.ItemData = objAdjustment.m_lAdjustMentNo
                    arrAdjustments.Add(sp)
                Next
            End If

            'Setup Table Duration list
            arrTableDuration = New ArrayList
            ' This is a fixed list with no NONE entry. Counting from 15 to 480 in steps of 15
            ' gives 32 choices, 15, 30, 45 and so on up to 480 minutes. Each entry carries its own
            ' minute count, so the entry shown as "90 Minutes" carries 90.
            For iMins As Integer = 15 To 480 Step 15
                sp = New CustomControl.ComboBoxExItem
                sp(1) = CStr(iMins) & " Minutes"
                sp.ItemData = iMins
                arrTableDuration.Add(sp)
            Next

            'Setup Reservation Interfaces list 
            sp = New CustomControl.ComboBoxExItem
            sp(1) = "NONE"
            ' Enum members are used as ItemData so the numbers stay tied to
            ' enumReservationInterface. The list positions run 0 to 5, while the values skip 2 and
            ' end at 6.
            sp.ItemData = enumReservationInterface.eNone
            arrReservationInterface.Add(sp)

            sp = New CustomControl.ComboBoxExItem
            sp(1) = "Quadranet"
            sp.ItemData = enumReservationInterface.eQuadranet
            arrReservationInterface.Add(sp)

            sp = New CustomControl.ComboBoxExItem
            sp(1) = "RestaurantDiary"
            sp.ItemData = enumReservationInterface.eRestaurantDiary
            arrReservationInterface.Add(sp)

            sp = New CustomControl.ComboBoxExItem
            sp(1) = "Design My Night"
            sp.ItemData = enumReservationInterface.eDesignMyNight
            arrReservationInterface.Add(sp)

            sp = New CustomControl.ComboBoxExItem
            sp(1) = "MyCheck"
            sp.ItemData = enumReservationInterface.eMyCheck
            arrReservationInterface.Add(sp)

            sp = New CustomControl.ComboBoxExItem
            sp(1) = "RCloud"
            sp.ItemData = enumReservationInterface.eRCloud
            arrReservationInterface.Add(sp)


            'Setup Loyalty Interfaces list 
            sp = New CustomControl.ComboBoxExItem
            sp(1) = "NONE"
            sp.ItemData = enumReservationInterface.eNone
            arrLoyaltyInterface.Add(sp)

            sp = New CustomControl.ComboBoxExItem
            sp(1) = "Atreemo"
            sp.ItemData = enumReservationInterface.eQuadranet
            arrLoyaltyInterface.Add(sp)

            ' The first argument is the field number. The other classes in this file read and
            ' write record slots through StringField and LongField using those same numbers. Field
            ' 1 takes the reservation interface list built above.
            AddFieldDef(1, eNumFieldType.eLong, "Interface", 220, 50, False, eNumControlType.eComboBox, arrReservationInterface, String.Empty)
            AddFieldDef(2, eNumFieldType.eText, "IPAddress/URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eLong, "Port", 120, 230, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(4, eNumFieldType.eText, "Location", 200, 300, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(5, eNumFieldType.eText, "APP ID", 500, 300, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(6, eNumFieldType.eLong, "Deposit Media", 300, 230, False, eNumControlType.eComboBox, arrMedia, String.Empty)
            AddFieldDef(7, eNumFieldType.eText, "Second Secret", 500, 300, True, eNumControlType.eInputBox, Nothing, String.Empty)
            ' Field 8 pairs the flags control with the five arrFlags labels, the same number of
            ' labels as eTableResFlags has members.
            AddFieldDef(8, eNumFieldType.eLong, "Flag", 600, 10, False, eNumControlType.eFlagsControl, arrFlags, String.Empty)
            AddFieldDef(9, eNumFieldType.eLong, "TimeOut", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(10, eNumFieldType.eLong, "Table Duration (Mins)", 120, 230, False, eNumControlType.eComboBox, arrTableDuration, String.Empty)
            ' Of the thirteen fields, only this one passes a non-empty last argument, "1". That is
            ' a price level number, not NONE's 0.
            AddFieldDef(11, eNumFieldType.eLong, "Default Price Level", 300, 230, False, eNumControlType.eComboBox, arrPriceLevels, "1")
            AddFieldDef(12, eNumFieldType.eLong, "Default Adjustment Number", 300, 230, False, eNumControlType.eComboBox, arrAdjustments, String.Empty)
            ' The loyalty field is the last of the thirteen and takes the two-entry list built
            ' above.
            AddFieldDef(13, eNumFieldType.eLong, "Reservation Loyalty System", 220, 50, False, eNumControlType.eComboBox, arrLoyaltyInterface, String.Empty)
            WantTestButton = True
        End Sub

    End Class

    Partial Public Class cNoIPInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' This override only calls the base setup and adds nothing of its own. The same holds in
        ''' every class in this file that overrides InitSetupScreen.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub
    End Class

    Public Class ceMailInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' eUseSSL is 1, the number Flag1 hands to BitSelected. The single "Use SSL" label in the
        ''' constructor stands for it.
        ''' </summary>
        Public Enum eEmailFlags
            eUseSSL = 1
        End Enum
        ''' <summary>
        ''' Reads and writes text field 1. With no record the getter returns an empty string and the
        ''' setter discards the value, so a caller cannot tell an unset server from a missing
        ''' record.
        ''' </summary>
        Public Property SMTPServer() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Text field 2 follows the same guard as SMTPServer.
        ''' </summary>
        Public Property UserName() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(2)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The password sits in text field 3 as a plain string field on the record, read and
        ''' written like the other text fields.
        ''' </summary>
        Public Property Password() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Text field 4 follows the same guard pattern.
        ''' </summary>
        Public Property FromAddress() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The port is stored as a Long in field 5 and narrowed with CInt, which throws
        ''' OverflowException if the stored value lies outside the Integer range. With no record the
        ''' getter returns 0.
        ''' </summary>
        Public Property Port() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return CInt(m_objRec.LongField(5))
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(5) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Exposes the whole flag word in field 6, the field edited by the flags control. Setting
        ''' it replaces every bit at once, so to change one flag a caller must read the word, alter
        ''' it and write it back.
        ''' </summary>
        Public Property Flags1 As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(6)
                Else
                    Return 0
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(6) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' This is a default property, so an instance can be indexed directly, as in
        ''' obj(eEmailFlags.eUseSSL). The answer comes from cRecordset.BitSelected applied to Flags1
        ''' and the member's number. With no record, Flags1 is 0.
        ''' </summary>
        Default Public ReadOnly Property Flag1(ByVal eFlag As eEmailFlags) As Boolean
            Get
                Return cRecordset.BitSelected(Flags1, CInt(eFlag))
            End Get
        End Property

        ''' <summary>
        ''' Registers six fields whose numbers match the properties above: text fields 1 to 4, the
        ''' port as a Long in field 5, and the flag word in field 6 with its one label.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterfaces.cInterface)
            MyBase.New(objrec)
            Dim arrList As New ArrayList

            arrList.Add("Use SSL")
            AddFieldDef(1, eNumFieldType.eText, "SMTP Server", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eText, "UserName", 500, 230, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eText, "Password", 500, 230, True, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(4, eNumFieldType.eText, "From Address", 500, 230, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(5, eNumFieldType.eLong, "Port", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(6, eNumFieldType.eLong, "Flag", 400, 10, False, eNumControlType.eFlagsControl, arrList, String.Empty)
            WantTestButton = True
        End Sub
    End Class

    Public Class cProxyInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Only the first member is explicit, so the values are 1, 2 and 3 in order. The three
        ''' labels in the constructor follow that same order.
        ''' </summary>
        Public Enum eProxyFlags
            ProxyUseDefaultCredentials = 1
            ProxyByPassOnLocal
            ProxyUseBasicAuth
        End Enum
        ''' <summary>
        ''' Each getter starts from String.Empty and replaces it only when a record is attached. The
        ''' result matches the e-mail class's guard: an empty string when there is no record.
        ''' </summary>
        Public Property Address() As String
            Get
                Dim strRet As String = String.Empty
                If m_objRec IsNot Nothing Then
                    strRet = m_objRec.StringField(1)
                End If
                Return strRet
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property UserName() As String
            Get
                Dim strRet As String = String.Empty
                If m_objRec IsNot Nothing Then
                    strRet = m_objRec.StringField(2)
                End If
                Return strRet
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(2) = value
                End If
            End Set
        End Property

        Public Property Password() As String
            Get
                Dim strRet As String = String.Empty
                If m_objRec IsNot Nothing Then
                    strRet = m_objRec.StringField(3)
                End If
                Return strRet
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The domain uses text field 4, next to the user name and password in fields 2 and 3.
        ''' </summary>
        Public Property Domain() As String
            Get
                Dim strRet As String = String.Empty
                If m_objRec IsNot Nothing Then
                    strRet = m_objRec.StringField(4)
                End If
                Return strRet
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 5 holds a Long and is narrowed with CInt, so a value outside the Integer range
        ''' throws OverflowException. With no record the getter returns 0.
        ''' </summary>
        Public Property Port() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return CInt(m_objRec.LongField(5))
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(5) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 6 holds the proxy flag word. Writing it replaces all three flags together.
        ''' </summary>
        Public Property Flags1 As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(6)
                Else
                    Return 0
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(6) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' This default property indexes the instance by eProxyFlags and checks the member's number
        ''' against Flags1 through BitSelected.
        ''' </summary>
        Default Public ReadOnly Property Flag1(ByVal eFlag As eProxyFlags) As Boolean
            Get
                Return cRecordset.BitSelected(Flags1, CInt(eFlag))
            End Get
        End Property

        ''' <summary>
        ''' Registers the same six-field layout as the e-mail class: text fields 1 to 4, a Long port
        ''' in field 5 and a flag word in field 6. It does not set WantTestButton.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterfaces.cInterface)
            MyBase.New(objrec)
            Dim arrList As New ArrayList

            arrList.Add("Use Default Credentials")
            arrList.Add("ByPass On Local")
            arrList.Add("Use BasicAuth")
            AddFieldDef(1, eNumFieldType.eText, "Address", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eText, "UserName", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eText, "Password", 500, 254, True, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(4, eNumFieldType.eText, "Domain", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(5, eNumFieldType.eLong, "Port", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(6, eNumFieldType.eLong, "Flag", 400, 10, False, eNumControlType.eFlagsControl, arrList, String.Empty)

        End Sub


    End Class

    Public Class cTimeServerInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' The fallback host is returned both when field 1 is empty and when no record is attached.
        ''' It is the same text that the constructor gives field 1 as its default.
        ''' </summary>
        Public Property URL() As String
            Get
                Dim strRet As String = String.Empty
                If m_objRec IsNot Nothing Then
                    strRet = m_objRec.StringField(1)
                End If
                If strRet.Length = 0 Then
                    Return "time.windows.com"
                Else
                    Return strRet
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the timeout getters in the classes below, this one applies no floor. It returns
        ''' the stored value narrowed with CInt, or 0 with no record.
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return CInt(m_objRec.LongField(2))
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        Public Sub New(ByVal objrec As cInterfaces.cInterface)
            MyBase.New(objrec)

            ' The default text for field 1 equals the URL getter's fallback, so a new record and
            ' an emptied one both resolve to the same host.
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "time.windows.com")
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            WantTestButton = True
        End Sub


    End Class

    Public Class cPaydiantQRScanInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Text field 1 holds the endpoint, guarded the same way as the other string properties.
        ''' </summary>
        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' StoreLocation uses text field 3, the field captioned "LocationId" in the constructor.
        ''' Field 2 is the timeout.
        ''' </summary>
        Public Property StoreLocation() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property MerchantID() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 5 is registered with True as its sixth argument, as are Password, Second Secret
        ''' and Integration Type in this file.
        ''' </summary>
        Public Property MerchantKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(5)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(5) = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' eCodeOnPOS is 0, so a field 6 holding 0 and a missing record both read as eCodeOnPOS.
        ''' </summary>
        Public Enum eIntegrationType
            eCodeOnPOS = 0
            eCodeOnPhone = 1
        End Enum

        Public Property IntegrationType() As eIntegrationType
            Get
                If m_objRec IsNot Nothing Then
                    ' The Long is narrowed with CInt and then cast to the enum. CType does not
                    ' check membership, so a stored 7 comes back as an eIntegrationType with the
                    ' value 7.
                    Return CType(CInt(m_objRec.LongField(6)), eIntegrationType)
                Else
                    Return eIntegrationType.eCodeOnPOS
                End If
            End Get
            Set(ByVal value As eIntegrationType)
                If m_objRec IsNot Nothing Then
                    ' The enum is written back as its number, 0 or 1, which is the same number the
                    ' combo entries carry as ItemData.
                    m_objRec.LongField(6) = CInt(value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads are raised to a floor of 30: a stored 10, a stored 0 or a missing record all read
        ''' as 30, while a stored 45 reads as 45. The setter writes the raw value, so a value below
        ''' 30 is saved as given and only lifted when read.
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                Dim iRet As Integer = 0
                If m_objRec IsNot Nothing Then
                    iRet = m_objRec.IntField(2)
                End If
                If iRet < 30 Then iRet = 30
                Return iRet
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds the integration-type combo list, each entry carrying its enum value, then
        ''' registers six fields. Field 2 is the timeout between the URL and the location, so field
        ''' numbers do not follow the order of the properties above.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterfaces.cInterface)
            MyBase.New(objrec)
            Dim spnl As CustomControl.ComboBoxExItem
            Dim arrList As New ArrayList

            spnl = New CustomControl.ComboBoxExItem
            spnl(1) = "CodeOnPOS"
            spnl.ItemData = eIntegrationType.eCodeOnPOS
            arrList.Add(spnl)

            spnl = New CustomControl.ComboBoxExItem
            spnl(1) = "CodeOnPhone"
            spnl.ItemData = eIntegrationType.eCodeOnPhone
            ' The second entry carries 1, matching eCodeOnPhone.
            arrList.Add(spnl)
            AddFieldDef(1, eNumFieldType.eText, "URL", 580, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eText, "LocationId", 580, 210, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(4, eNumFieldType.eText, "MerchantId", 380, 210, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(5, eNumFieldType.eText, "Merchant Key", 380, 210, True, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(6, eNumFieldType.eLong, "Integration Type", 380, 210, True, eNumControlType.eComboBox, arrList, String.Empty)
            WantTestButton = True
        End Sub

    End Class
    Public Class cTransactionXMLInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' The first endpoint occupies fields 1 to 4: URL, timeout, header name and header value.
        ''' </summary>
        Public Property URL_1() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The timeout for the first endpoint is floored at 30 on read. A stored 0 or a missing
        ''' record gives 30, and the setter stores any value unchanged.
        ''' </summary>
        Public Property TimeOut_1() As Integer
            Get
                Dim iRet As Integer = 0
                If m_objRec IsNot Nothing Then
                    iRet = m_objRec.IntField(2)
                End If
                If iRet < 30 Then iRet = 30
                Return iRet
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Text field 3 holds the header name, which is paired with HTTPValue_1 in field 4 for the
        ''' first endpoint.
        ''' </summary>
        Public Property HTTPHeader_1() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property HTTPValue_1() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' eNoErrorMessage is 1, the only flag, and the label "Dont Display Errors" in the
        ''' constructor stands for it.
        ''' </summary>
        Public Enum eNumFlags
            eNoErrorMessage = 1
        End Enum

        ''' <summary>
        ''' The flag word sits in field 5, between the two endpoint blocks. Endpoint 1 uses fields 1
        ''' to 4 and endpoint 2 uses fields 6 to 9, in the same order of URL, timeout, header and
        ''' value.
        ''' </summary>
        Public Property Flags1 As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(5)
                Else
                    Return 0
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(5) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The second endpoint starts at text field 6. Its four fields are offset by 5 from the
        ''' first endpoint's, so URL_1 is field 1 and URL_2 is field 6.
        ''' </summary>
        Public Property URL_2() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(6)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(6) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The timeout for the second endpoint is read from field 7 with the same floor of 30, so a
        ''' stored 12 reads as 30.
        ''' </summary>
        Public Property TimeOut_2() As Integer
            Get
                Dim iRet As Integer = 0
                If m_objRec IsNot Nothing Then
                    iRet = m_objRec.IntField(7)
                End If
                If iRet < 30 Then iRet = 30
                Return iRet
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(7) = value
                End If
            End Set
        End Property

        Public Property HTTPHeader_2() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(8)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(8) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Text field 9 holds the header value for the second endpoint.
        ''' </summary>
        Public Property HTTPValue_2() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(9)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(9) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' This default property indexes the instance by eNumFlags and decodes Flags1 through
        ''' BitSelected. With no record, Flags1 is 0.
        ''' </summary>
        Default Public ReadOnly Property GetFlag1(ByVal eFlag As eNumFlags) As Boolean
            Get
                Return cRecordset.BitSelected(Flags1, CInt(eFlag))
            End Get
        End Property

        ''' <summary>
        ''' Registers nine fields. The two endpoint blocks use identical captions ("Timeout", "HTTP
        ''' Header", "HTTP Value"), except "URL 1" and "URL 2", so only the field number tells the
        ''' two blocks apart on the record.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterfaces.cInterface)
            MyBase.New(objrec)
            Dim arrList As New ArrayList

            arrList.Add("Dont Display Errors")
            AddFieldDef(1, eNumFieldType.eText, "URL 1", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eText, "HTTP Header", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(4, eNumFieldType.eText, "HTTP Value", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            ' The flags control for field 5 gets the single label list, matching the one member of
            ' eNumFlags.
            AddFieldDef(5, eNumFieldType.eLong, "Flag", 400, 10, False, eNumControlType.eFlagsControl, arrList, String.Empty)
            AddFieldDef(6, eNumFieldType.eText, "URL 2", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(7, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(8, eNumFieldType.eText, "HTTP Header", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(9, eNumFieldType.eText, "HTTP Value", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)

            ' The test button is requested after all nine fields are registered.
            WantTestButton = True
        End Sub

    End Class
    ''' <summary>
    ''' Live store feed settings: URL in field 1, timeout in field 2 and location in field 3.
    ''' </summary>
    Public Class cLiveStoreInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The location is text field 3, while the timeout holds field 2 between it and the URL.
        ''' </summary>
        Public Property Location() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads are floored at 30 as in the other timeout getters, so a stored 0 or a missing
        ''' record reads as 30. The setter writes the value unchanged to Long field 2.
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                Dim iRet As Integer = 0
                If m_objRec IsNot Nothing Then
                    iRet = m_objRec.IntField(2)
                End If
                If iRet < 30 Then iRet = 30
                Return iRet
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Registers the three fields in number order, URL, timeout and location, and requests a
        ''' test button.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterfaces.cInterface)
            MyBase.New(objrec)

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eText, "Location", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            WantTestButton = True
        End Sub

    End Class

End Class
