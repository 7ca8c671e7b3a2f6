' Holds, inside the cInterfaces recordset class, one nested settings class for each external link,
' each built on cBaseInterfaceRec around a cInterface record. Each constructor passes that record
' to the base and then calls AddFieldDef once per numbered slot, giving the setup screen a label,
' a data type, two sizes, a control kind, an optional option list and a default. The typed
' properties read and write the same numbered slots on m_objRec through StringField, IntField or
' LongField, so each property's slot number must match the number its field was declared with.
' Every accessor copes with a missing record: getters fall back to an empty string, zero or a
' minimum, and setters do nothing. Every TimeOut getter here returns at least 30, whatever is
' stored.
Partial Public Class cInterfaces
	Inherits cRecordset

#Region "Interface Classes"

    Partial Public Class cLogicGroupInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Declares four slots but no typed properties over them, so the only link between a caller
        ''' and these values is the slot number used with the record.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence 
            '
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            ' Timeout is slot 2 here, as in most classes in this group; classes that put it
            ' elsewhere must keep their TimeOut property on their own number.
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            ' The True sixth argument appears in this group only on password and key fields; every
            ' other field passes False.
            AddFieldDef(3, eNumFieldType.eText, "Password", 220, 100, True, eNumControlType.eInputBox, Nothing, "")
            ' Slot 4 comes after the password, so adding a field in front of it would shift the
            ' physical slot under already saved values.
            AddFieldDef(4, eNumFieldType.eText, "Scheme", 220, 100, False, eNumControlType.eInputBox, Nothing, "")

        End Sub

    End Class

    ''' <summary>
    ''' Stores an address, a timeout, an API key, a user name and a password in slots 1 to 5, with a
    ''' built-in fallback address so the URL is never blank.
    ''' </summary>
    Public Class cThankQInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Only forwards to the base setup, so this screen is whatever the base builds from the
        ''' field definitions added in New.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Needs both URL and Password to be non-empty. Because URL falls back to a built-in
        ''' address when slot 1 is blank, the result in practice depends on Password alone: blank
        ''' slot 1 with Password "x" gives True, and any URL with an empty password gives False.
        ''' </summary>
        Public ReadOnly Property HasCredentials() As Boolean
            Get
                If URL.Length > 0 AndAlso Password.Length > 0 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public Property URL() As String
            Get
                Dim szValue As String = ""
                ' With no record the getter skips straight to the fallback below, so URL is still
                ' non-empty.
                If m_objRec IsNot Nothing Then
                    ' Trim makes a value of only spaces count as blank, which triggers the
                    ' fallback; the stored value itself is not rewritten.
                    szValue = Trim(m_objRec.StringField(1))
                End If
                If szValue.Length = 0 Then
                    ' Same address as the default given to AddFieldDef for slot 1 in New, so a
                    ' blank slot and a fresh setup screen point at the same endpoint.
                    szValue = "https://staging-api.crm-service.example/latest/api"
                End If
                Return szValue
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    ' Stored as given, untrimmed; trimming only happens when the getter reads it.
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                ' Slot 2 is declared eLong on the setup screen and is read here through IntField
                ' and narrowed with CInt.
                If m_objRec IsNot Nothing Then
                    lngValue = CInt(m_objRec.IntField(2))
                End If
                ' Anything under 30 becomes 30, including 0 from a missing record and negative
                ' values. With the screen default of 20, TimeOut reads 30; a saved 45 reads 45.
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    ' The setter does not apply the floor, so a saved 10 stays 10 in the record
                    ' and only the getter lifts it to 30.
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        Public Property APIKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' No trimming and no fallback, unlike URL, so spaces in the key are returned
                    ' exactly as stored.
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property UserName() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(4))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        Public Property Password() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Password is slot 5 in this class, whereas the previous class stores it in
                    ' slot 3; each class keeps its own layout.
                    Return CStr(m_objRec.StringField(5))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(5) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Layout: URL 1, Timeout 2, API Key 3, User Name 4, Password 5. The properties above use
        ''' the same numbers, so reordering these calls without changing them would mix up saved
        ''' values.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence 
            '
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "https://staging-api.crm-service.example/latest/api")
            ' The default of 20 is below the 30 floor in TimeOut, so the effective timeout stays
            ' 30 until something larger is saved.
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "20")
            AddFieldDef(3, eNumFieldType.eText, "API Key", 320, 200, True, eNumControlType.eInputBox, Nothing, "") 'inputbox
            AddFieldDef(4, eNumFieldType.eText, "User Name", 320, 200, False, eNumControlType.eInputBox, Nothing, "") 'inputbox
            AddFieldDef(5, eNumFieldType.eText, "Password", 220, 200, True, eNumControlType.eInputBox, Nothing, "") 'inputbox
            ' Sets the base class's WantTestButton flag after the fields are declared.
            MyBase.WantTestButton = True
        End Sub

    End Class
    ''' <summary>
    ''' Stores an address, credentials, a timeout and two numeric identifiers in slots 1 to 6, with
    ''' the timeout after the credentials rather than in slot 2.
    ''' </summary>
    Public Class cGammaInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Unlike the previous class, URL has no fallback here, so both a saved address and a saved
        ''' password are needed for True.
        ''' </summary>
        Public ReadOnly Property HasCredentials() As Boolean
            Get
                If URL.Length > 0 AndAlso Password.Length > 0 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public Property URL() As String
            Get
                Dim szValue As String = ""
                If m_objRec IsNot Nothing Then
                    ' Trims the stored address so that whitespace alone counts as no address.
                    szValue = Trim(m_objRec.StringField(1))
                End If
                If szValue.Length = 0 Then
                    ' Assigning String.Empty to an already empty string changes nothing, so the
                    ' getter's only effect is trimming.
                    szValue = String.Empty
                End If
                Return szValue
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property UserName() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' User name is slot 2 here, ahead of the password in slot 3, matching the
                    ' order declared in New.
                    Return CStr(m_objRec.StringField(2))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(2) = value
                End If
            End Set
        End Property

        Public Property Password() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                If m_objRec IsNot Nothing Then
                    ' Timeout sits in slot 4 in this class. The same floor applies: the screen
                    ' default of 20 reads back as 30.
                    lngValue = CInt(m_objRec.IntField(4))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(4) = value
                End If
            End Set
        End Property

        Public Property CustomerID() As Long
            Get
                If m_objRec IsNot Nothing Then
                    ' Returns 0 only when there is no record; otherwise it returns whatever
                    ' LongField gives for slot 5, which the setup screen fills with its own
                    ' default.
                    Return CLng(m_objRec.LongField(5))
                End If
                Return 0
            End Get
            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(5) = value
                End If
            End Set
        End Property

        Public Property GiftCardProductID() As Long
            Get
                If m_objRec IsNot Nothing Then
                    ' Slot 6 is labelled "Product ID" on the screen and has an empty default; the
                    ' getter returns 0 only when there is no record.
                    Return CLng(m_objRec.LongField(6))
                End If
                Return 0
            End Get
            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(6) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Layout: URL 1, User Name 2, Password 3, Timeout 4, Customer ID 5, Product ID 6. Each
        ''' property above uses the same number.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(2, eNumFieldType.eText, "User Name", 320, 200, False, eNumControlType.eInputBox, Nothing, "") 'inputbox
            AddFieldDef(3, eNumFieldType.eText, "Password", 220, 200, True, eNumControlType.eInputBox, Nothing, "") 'inputbox
            AddFieldDef(4, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "20")
            AddFieldDef(5, eNumFieldType.eLong, "Customer ID", 80, 10, False, eNumControlType.eInputBox, Nothing, "571")
            AddFieldDef(6, eNumFieldType.eLong, "Product ID", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            ' The base test-button flag is set here; the next class leaves it unset.
            MyBase.WantTestButton = True
        End Sub

    End Class


    ''' <summary>
    ''' Holds only an address and a port number in slots 1 and 2. It has no credential check and
    ''' does not set the test-button flag.
    ''' </summary>
    Public Class cAcrelecAriseInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Property URL() As String
            Get
                Dim szValue As String = ""
                If m_objRec IsNot Nothing Then
                    ' Trims the stored value; a blank result stays empty because the branch below
                    ' reassigns an empty string.
                    szValue = Trim(m_objRec.StringField(1))
                End If
                If szValue.Length = 0 Then
                    szValue = String.Empty
                End If
                Return szValue
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns 0 with no record and applies no range check, so a caller gets whatever whole
        ''' number was saved.
        ''' </summary>
        Public Property PortNo() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    ' Slot 2 is stored as a Long and narrowed with CInt, which raises an overflow
                    ' for values outside the Integer range.
                    Return CInt(m_objRec.LongField(2))
                End If
                Return 0
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The labels here end with colons, unlike the other screens in this group; the slot
        ''' numbers still start at 1.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence
            AddFieldDef(1, eNumFieldType.eText, "URL / IP Address:", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(2, eNumFieldType.eLong, "Port Number:", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
        End Sub

    End Class


    ''' <summary>
    ''' Has no address slot. It stores a timeout in slot 1, a site id in slot 2 and an environment
    ''' choice in slot 3 that is picked from a combo box of four entries.
    ''' </summary>
    Public Class cGuestPayInterface
        Inherits cBaseInterfaceRec
        ''' <summary>
        ''' These numbers are what slot 3 stores and what each combo entry carries in ItemData, so
        ''' changing a value changes how existing saved records are read.
        ''' </summary>
        Public Enum eEnviroment
            eProduction = 0
            eStaging = 1
            eProductionAdyen = 2
            eStagingAdyen = 3
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence
            Dim objEnviroment As New ArrayList
            ' Each entry gets a fresh ComboBoxExItem. Reusing one instance would add the same
            ' object to the list four times, and all four entries would show the last text and
            ' value.
            Dim objItem As New CustomControl.ComboBoxExItem

            ' Index 1 holds the display text, and ItemData holds the enum number saved when the
            ' entry is chosen.
            objItem(1) = "Production - GuestPay"
            objItem.ItemData = eEnviroment.eProduction
            objEnviroment.Add(objItem)

            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = "Staging - GuestPay"
            objItem.ItemData = eEnviroment.eStaging
            objEnviroment.Add(objItem)

            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = "Production - Adyen"
            objItem.ItemData = eEnviroment.eProductionAdyen
            objEnviroment.Add(objItem)

            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = "Staging - Adyen"
            objItem.ItemData = eEnviroment.eStagingAdyen
            objEnviroment.Add(objItem)

            ' Timeout is slot 1 here because this class has no URL slot; TimeOut below reads the
            ' same slot.
            AddFieldDef(1, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(2, eNumFieldType.eText, "SiteID", 200, 150, False, eNumControlType.eInputBox, Nothing, "")
            ' Passes the four-entry list as the option source for a combo box; the choice is
            ' declared as a Long in slot 3.
            AddFieldDef(3, eNumFieldType.eLong, "Environment", 220, 50, False, eNumControlType.eComboBox, objEnviroment, "")

            MyBase.WantTestButton = True

        End Sub

        ''' <summary>
        ''' get/set timeout
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                ' A missing record leaves 0, which the floor below turns into 30.
                Dim lngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    ' Reads slot 1, matching the Timeout field declared first in New.
                    lngValue = CInt(m_objRec.IntField(1))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If
                Return lngValue
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' get/set siteid
        ''' </summary>
        Public Property SiteID() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(2))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Get/ set environment
        ''' </summary>
        Public Property Enviroment() As eEnviroment
            Get
                If m_objRec IsNot Nothing Then
                    ' CType does not check the range, so a stored number outside 0 to 3 comes back
                    ' as an enum value with no matching name.
                    Return CType(m_objRec.IntField(3), eEnviroment)
                End If
                ' Zero is eProduction, so a missing record reads as the first combo entry.
                Return 0
            End Get
            Set(ByVal value As eEnviroment)
                If m_objRec IsNot Nothing Then
                    ' Writes the enum's underlying number into slot 3, the same number the
                    ' matching combo entry carries in ItemData.
                    m_objRec.IntField(3) = value
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Stores an address, a timeout, a site id and an API key in slots 1 to 4, and sets the
    ''' test-button flag.
    ''' </summary>
    Public Class cGuestVoucherInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' Field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(3, eNumFieldType.eText, "SiteID", 200, 150, False, eNumControlType.eInputBox, Nothing, "") 'inputbox
            AddFieldDef(4, eNumFieldType.eText, "API Key", 270, 120, True, eNumControlType.eInputBox, Nothing, "") 'inputbox

            MyBase.WantTestButton = True
        End Sub

        ''' <summary>
        ''' get/set URL
        ''' </summary>
        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Returns the stored address without trimming or any fallback.
                    Return CStr(m_objRec.StringField(1))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' get/set timeout
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                If m_objRec IsNot Nothing Then
                    ' Same floor as the other classes: a stored 0 or 20 reads as 30.
                    lngValue = CInt(m_objRec.IntField(2))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    ' This setter writes through IntField, which is also what the getter reads;
                    ' most classes in this group write their timeouts through LongField.
                    m_objRec.IntField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' get/set siteid
        ''' </summary>
        Public Property SiteID() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Site id is slot 3 here, whereas the previous class keeps its site id in slot
                    ' 2.
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property ApiKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Slot 4 is declared with the True sixth argument in New, the same flag used
                    ' on the other key and password fields.
                    Return CStr(m_objRec.StringField(4))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Stores an address, a timeout and a key in slots 1 to 3 and reports whether credentials are
    ''' present.
    ''' </summary>
    Public Class cComoInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public ReadOnly Property HasCredentials() As Boolean
            Get
                ' This class declares no Password property, so the check reads Password from
                ' cRecordset rather than from this record, and the key in slot 3 plays no part in
                ' the result.
                If URL.Length > 0 AndAlso cRecordset.Password.Length > 0 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Returns the stored address as is; an empty slot gives an empty string, which
                    ' makes HasCredentials False.
                    Return CStr(m_objRec.StringField(1))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                If m_objRec IsNot Nothing Then
                    ' With no record this stays 0, and the floor below raises it to 30.
                    lngValue = CInt(m_objRec.IntField(2))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        Public Property APIKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Slot 3 appears on the setup screen with the label "Key".
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            ' The timeout field has an empty default, so an unsaved timeout reads back as the
            ' floor value of 30.
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(3, eNumFieldType.eText, "Key", 220, 100, True, eNumControlType.eInputBox, Nothing, "")

            ' The test-button flag is set after all three fields are declared, as in the other
            ' classes.
            MyBase.WantTestButton = True
        End Sub

    End Class

    ''' <summary>
    ''' Stores an address, a timeout, an API key, a client id and a flag word in slots 1 to 5. The
    ''' flag word is edited with a flags control and read one option at a time through the default
    ''' property.
    ''' </summary>
    Public Class cYOYOInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' The values 1 and 2 are separate bits, so both options fit in the one Long in slot 5; a
        ''' Flags1 of 3 has both bits set.
        ''' </summary>
        Public Enum eNumYOYOFlags
            eOnlyAllowedInPaymentMode = 1
            eSendNonYoyoPayments = 2
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence
            Dim objYoyoFlags As New ArrayList

            ' The labels are added in the same order as the enum values, first 1 and then 2.
            objYoyoFlags.Add("Only Allowed In Payment Mode")
            objYoyoFlags.Add("Send Non YOYO Payments")

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(3, eNumFieldType.eText, "API Key", 270, 120, True, eNumControlType.eInputBox, Nothing, "") 'inputbox
            AddFieldDef(4, eNumFieldType.eText, "Client ID", 270, 120, False, eNumControlType.eInputBox, Nothing, "") 'inputbox
            ' Slot 5 uses a flags control fed with the label list above; the stored Long is what
            ' Flags1 returns.
            AddFieldDef(5, eNumFieldType.eLong, "Flag", 400, 10, False, eNumControlType.eFlagsControl, objYoyoFlags, "")

            MyBase.WantTestButton = True
        End Sub

        ''' <summary>
        ''' Read-only default property: passes Flags1 and the enum's bit value to
        ''' cRecordset.BitSelected. With no record Flags1 is 0, so no bit is set. To change flags,
        ''' write the whole word through Flags1.
        ''' </summary>
        Default Public ReadOnly Property YoYoFlag(ByVal eFlag As eNumYOYOFlags) As Boolean
            Get
                Return cRecordset.BitSelected(Flags1, eFlag)
            End Get
        End Property

        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(1))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                If m_objRec IsNot Nothing Then
                    ' Timeout is slot 2 here, with the same floor of 30.
                    lngValue = CInt(m_objRec.IntField(2))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        Public Property APIKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property ClientID() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Client id is slot 4 and has no trim or fallback.
                    Return CStr(m_objRec.StringField(4))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        Public Property Flags1() As Long
            Get
                If m_objRec IsNot Nothing Then
                    ' Returns 0 with no record, which leaves every option in the default property
                    ' unset.
                    Return CLng(m_objRec.LongField(5))
                End If
                Return 0
            End Get
            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then
                    ' Replaces the whole flag word; to change one option, read Flags1, combine its
                    ' bits, then write it back.
                    m_objRec.LongField(5) = value
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Stores an address, a timeout, a merchant id, a client id and a password in slots 1 to 5.
    ''' </summary>
    Public Class cSagePayInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Holds only eNONE with value 0.
        ''' </summary>
        Public Enum eNumFlags
            eNONE = 0
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Layout: URL 1, Timeout 2, MerchantID 3, ClientID 4, Password 5; the properties below use
        ''' the same numbers.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(3, eNumFieldType.eText, "MerchantID", 270, 120, False, eNumControlType.eInputBox, Nothing, "") 'inputbox
            AddFieldDef(4, eNumFieldType.eText, "ClientID", 270, 120, False, eNumControlType.eInputBox, Nothing, "") 'inputbox
            AddFieldDef(5, eNumFieldType.eText, "Password", 270, 120, True, eNumControlType.eInputBox, Nothing, "") 'inputbox

            MyBase.WantTestButton = True
        End Sub

        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Returns the stored address as is, with no trim or fallback.
                    Return CStr(m_objRec.StringField(1))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                If m_objRec IsNot Nothing Then
                    ' Same floor as elsewhere: any stored value under 30 reads as 30.
                    lngValue = CInt(m_objRec.IntField(2))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    ' Writes through LongField while the getter reads through IntField, as in most
                    ' classes here.
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        Public Property MerchantID() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Merchant id is text in slot 3; it is stored and returned as entered.
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property ClientID() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(4))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        Public Property Password() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Password is slot 5, declared with the True sixth argument that this group
                    ' uses on secret fields.
                    Return CStr(m_objRec.StringField(5))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(5) = value
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Stores an address, a timeout, two separate API keys and an installer id in slots 1 to 5.
    ''' </summary>
    Public Class cPaymentSenseCloud
        Inherits cBaseInterfaceRec

        Public Enum eNumFlags
            eNONE = 0
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            ' Timeout has an empty default, so an unsaved value reads as 30.
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(3, eNumFieldType.eText, "API Key", 270, 120, True, eNumControlType.eInputBox, Nothing, "") 'inputbox
            ' The installer id uses the same two sizes as the URL field rather than the smaller
            ' ones used for the keys.
            AddFieldDef(4, eNumFieldType.eText, "Installer Id", 500, 254, False, eNumControlType.eInputBox, Nothing, "") 'inputbox
            ' A second key slot, separate from the API key in slot 3; each is read through its own
            ' property.
            AddFieldDef(5, eNumFieldType.eText, "Dojo API Key", 270, 120, True, eNumControlType.eInputBox, Nothing, "") 'inputbox

            MyBase.WantTestButton = True
        End Sub

        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(1))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                If m_objRec IsNot Nothing Then
                    ' The usual floor of 30 applies to slot 2.
                    lngValue = CInt(m_objRec.IntField(2))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        Public Property APIKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Slot 3 holds the first key; the second key in slot 5 is read through
                    ' DoJoAPIKey.
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property InstallerId() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(4))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        Public Property DoJoAPIKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Reads slot 5 only, and returns an empty string when there is no record.
                    Return CStr(m_objRec.StringField(5))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(5) = value
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Stores an address, a timeout and an API key in slots 1 to 3, and sets the test-button flag.
    ''' </summary>
    Public Class cAdyen
        Inherits cBaseInterfaceRec

        Public Enum eNumFlags
            eNONE = 0
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            ' The key field's second size is 255 here, larger than the 120 used for key fields in
            ' several earlier classes.
            AddFieldDef(3, eNumFieldType.eText, "API Key", 270, 255, True, eNumControlType.eInputBox, Nothing, "") 'inputbox

            MyBase.WantTestButton = True
        End Sub

        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(1))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                If m_objRec IsNot Nothing Then
                    ' The usual floor: a stored 0 or 20 reads as 30.
                    lngValue = CInt(m_objRec.IntField(2))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    ' Writes the timeout through IntField, the same accessor the getter uses.
                    m_objRec.IntField(2) = value
                End If
            End Set
        End Property

        Public Property APIKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Returns the key exactly as stored in slot 3.
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Uses the same three-slot layout as the previous class: URL 1, Timeout 2, API Key 3, with
    ''' identical sizes and a test-button flag.
    ''' </summary>
    Public Class cOrderGenie
        Inherits cBaseInterfaceRec

        Public Enum eNumFlags
            eNONE = 0
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' field definitions for config screen Each field has the physical field number
            ' that its stored in in the database. Must be in sequence

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, "")
            ' Timeout has an empty default, so it reads as 30 until a value of at least 30 is
            ' saved.
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, "")
            AddFieldDef(3, eNumFieldType.eText, "API Key", 270, 255, True, eNumControlType.eInputBox, Nothing, "") 'inputbox

            MyBase.WantTestButton = True
        End Sub

        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return CStr(m_objRec.StringField(1))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim lngValue As Integer = 0

                If m_objRec IsNot Nothing Then
                    ' With no record the value stays 0 and becomes 30 through the floor below.
                    lngValue = CInt(m_objRec.IntField(2))
                End If
                If lngValue < 30 Then
                    lngValue = 30
                End If

                Return lngValue
            End Get
            Set(ByVal value As Integer)

                If m_objRec IsNot Nothing Then
                    ' Writes through IntField, matching the getter, as in the previous class.
                    m_objRec.IntField(2) = value
                End If
            End Set
        End Property

        Public Property APIKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    ' Slot 3 is the key field declared with the True sixth argument in New.
                    Return CStr(m_objRec.StringField(3))
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property


    End Class
#End Region

End Class
