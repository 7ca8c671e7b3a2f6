' Holds the setup records for several external integrations: loyalty, voucher, gaming, fiscal and
' PelviVio services. Each is a cBaseInterfaceRec subclass whose properties read and write numbered
' fields of one shared record, m_objRec. Each constructor registers, through AddFieldDef, the
' label, type, sizes and editor control for each field number, and the properties use those same
' numbers, so a field's index must agree between the constructor and its property. Every accessor
' tolerates a missing record: getters return an empty string, zero or a minimum timeout, and
' setters do nothing. PelviVio's MakeUrl is the one routine with real logic. It picks a stored
' base URL per service, falls back to deriving one from the Epos Manager URL, and can swap the
' scheme.
Imports EposDatabase.cInterfaces.cInterface
Imports System.Xml
Imports Newtonsoft.Json

Partial Public Class cInterfaces
    Inherits cRecordset

    Partial Public Class cEagleEyeInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' The only value, ePromptForPin = 1, matches the single "PIN Required" label the
        ''' constructor passes to the flags control on field 6; Flag1 tests Flags1 against it.
        ''' </summary>
        Public Enum eNumFlags
            ePromptForPin = 1
        End Enum

        ''' <summary>
        ''' Reads field 2 and never returns less than 10: a stored 0, a negative value or a missing
        ''' record all read back as 10, while a stored 45 reads as 45. The clamp is applied only on
        ''' read, so the setter stores whatever it is given, including values under 10.
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                Dim sngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    ' Read through IntField, while the setter writes through LongField on the same
                    ' field 2, which the constructor declares as eLong.
                    sngValue = m_objRec.IntField(2)
                End If

                If sngValue < 10 Then sngValue = 10
                Return sngValue
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 3. Like every string property here, it returns String.Empty when no record is
        ''' attached, and a write with no record is dropped without an error.
        ''' </summary>
        Public Property MerchantID() As String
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

        Public Property UserName() As String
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
        ''' Field 5, registered with False in the argument where the Toggle, Viva and PlaytechNeon
        ''' constructors pass True for their password fields.
        ''' </summary>
        Public Property Password() As String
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
        ''' The whole flag set lives in field 6 and is edited through the eFlagsControl registered
        ''' for that field. With no record it is 0, so Flag1 is then tested against 0.
        ''' </summary>
        Public Property Flags1() As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(6)
                Else
                    Return 0&
                End If
            End Get
            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(6) = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Tests a single eNumFlags value against Flags1, the field 6 value, through BitSelected.
        ''' </summary>
        Public ReadOnly Property Flag1(ByVal eFlag As eNumFlags) As Boolean
            Get
                Return BitSelected(Me.Flags1, eFlag)
            End Get
        End Property

        ''' <summary>
        ''' Fields 7 to 9 hold a second set of connection details, separate from the Direct XML API
        ''' details in fields 1 to 5. No code here links the two groups.
        ''' </summary>
        Public Property POSConnect_URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(7)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(7) = value
                End If
            End Set
        End Property

        Public Property POSConnect_ClientID() As String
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

        Public Property POSConnect_Secret() As String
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
        ''' Registers the field definitions in index order 1 to 9. Each AddFieldDef call pairs a
        ''' field number with its label, type, two size numbers, a boolean, an editor type, a choice
        ''' list and a default. That number must equal the index used by the matching property, or
        ''' the editor and the property would address different fields.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)
            Dim objFlags1 As New ArrayList
            objFlags1.Add("PIN Required")

            ' The Direct XML API group, fields 1 to 5, uses plain input boxes and no choice lists.
            MyBase.AddFieldDef(1, eNumFieldType.eText, "Direct XML API URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(2, eNumFieldType.eLong, "Direct XML API Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(3, eNumFieldType.eText, "Direct XML API MerchantID", 300, 100, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(4, eNumFieldType.eText, "Direct XML API UserName", 300, 100, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(5, eNumFieldType.eText, "Direct XML API Password", 300, 100, False, eNumControlType.eInputBox, Nothing, String.Empty)
            ' Field 6 is the only definition here with a choice list. objFlags1 supplies its
            ' single label, whose position corresponds to ePromptForPin.
            MyBase.AddFieldDef(6, eNumFieldType.eLong, "Flag", 400, 10, False, eNumControlType.eFlagsControl, objFlags1, String.Empty)

            MyBase.AddFieldDef(7, eNumFieldType.eText, "POS-Connect API URL", 300, 100, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(8, eNumFieldType.eText, "POS-Connect API ClientID", 300, 100, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(9, eNumFieldType.eText, "POS-Connect API Secret", 300, 100, False, eNumControlType.eInputBox, Nothing, String.Empty)

            ' The EagleEye, PelviVio, RippleEffect, web-voucher and PlaytechNeon constructors set
            ' this; the Toggle and Viva constructors do not.
            Me.WantTestButton = True    'Show the set button
        End Sub
    End Class

    ''' <summary>
    ''' Pelvivio settings: the Epos Manager URL, timeout, flags and the per-service base URLs,
    ''' with MakeUrl building service addresses from them.
    ''' </summary>
    Public Class cPelviVioInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' eEnableWebSockets = 1 matches the single "Enable WebSocket" label given to the field 3
        ''' flags control in the constructor.
        ''' </summary>
        Public Enum eNumFlags
            eEnableWebSockets = 1
        End Enum

        ''' <summary>
        ''' Adds nothing to the base setup screen; it only forwards the form. The other
        ''' InitSetupScreen overrides below do the same.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        'HQ Server Details
        Public Property URL() As String
            Get
                ' Field 1, the Epos Manager URL. It is also MakeUrl's configured base for
                ' UrlType.EposManager.
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same read-time clamp as cEagleEyeInterface: 0, negatives and a missing record read as
        ''' 10, and values are stored unclamped.
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                Dim sngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    sngValue = m_objRec.IntField(2)
                End If

                If sngValue < 10 Then sngValue = 10
                Return sngValue
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 3 here, not 6 as in cEagleEyeInterface; Flag1 reads its bits from this value.
        ''' </summary>
        Public Property Flags1() As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(3)
                Else
                    Return 0&
                End If
            End Get
            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(3) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 4. When it holds an absolute URL, MakeUrl uses it as-is for UrlType.OrdersApi
        ''' instead of deriving an address.
        ''' </summary>
        Public Property AccessEposOrdersUrl() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Chooses which stored base URL and service name MakeUrl uses. EposManager reads field 1,
        ''' PosLinkService field 5, OrdersApi field 4 and RenvaDexApi field 6. None has no base URL
        ''' and no service name.
        ''' </summary>
        Public Enum UrlType
            None = 0
            EposManager = 1
            PosLinkService = 2
            OrdersApi = 3
            RenvaDexApi = 4
        End Enum

        ''' <summary>
        ''' Builds an endpoint address for one PelviVio service. A configured base URL for the
        ''' service wins. Otherwise the base is derived from eposManagerUrl. When neither gives a
        ''' usable absolute URL the result is an empty string, so callers must test for "" rather
        ''' than expect an exception. endpoint must not be Nothing, because its Length is read; pass
        ''' "" to get the base URL alone.
        ''' </summary>
        Public Function MakeUrl(ByVal urlType As UrlType, protocol As String, endpoint As String, eposManagerUrl As String) As String

            ' Both stay empty for UrlType.None and for any value outside the Select cases. The
            ' fallback then yields only the Epos Manager root, with no service segment.
            Dim baseUrl As String = ""
            Dim serviceName As String = ""
            Dim ret As String
            ' Each case picks a configured base URL and a service segment. The segment is appended
            ' only when the base has to be derived from eposManagerUrl.
            Select Case urlType
                Case UrlType.EposManager
                    baseUrl = Me.URL
                    serviceName = "PelviVio"
                Case UrlType.OrdersApi
                    baseUrl = Me.AccessEposOrdersUrl
                    serviceName = "Access.Epos.Orders.Api"
                Case UrlType.PosLinkService
                    baseUrl = Me.AccessEposPosServiceUrl
                    serviceName = "Access.Epos.PosService"
                Case UrlType.RenvaDexApi
                    baseUrl = Me.AccessEposRenvaDexApiUrl
                    serviceName = "RenvaDexApi"
            End Select

            ret = ""
            ' A configured base URL is used as stored, path included. eposManagerUrl is consulted
            ' only when that field is empty.
            If String.IsNullOrEmpty(baseUrl) Then
                If Not String.IsNullOrEmpty(eposManagerUrl) Then

                    'Go from epos manager url
                    Dim uri As Uri = Nothing
                    Try
                        ' A relative or malformed string, such as "srv/path", makes the Uri
                        ' constructor throw. The catch turns that into Nothing, so the method
                        ' later returns "" instead of failing.
                        uri = New Uri(eposManagerUrl)
                    Catch ex As Exception
                        uri = Nothing
                    End Try
                    If uri IsNot Nothing AndAlso uri.Host IsNot Nothing AndAlso uri.Host.Length > 0 Then
                        baseUrl = uri.Scheme & "://" & uri.Host
                        If uri.IsDefaultPort = False Then
                            baseUrl += ":" & uri.Port
                        End If
                        ' The separator before serviceName. With UrlType.None, serviceName is "",
                        ' so only the separator is added.
                        cUtilities.AppendEnd(baseUrl, "/"c)
                        baseUrl += serviceName
                    End If
                End If
            Else
                ' The Uri is built only to validate. A configured base that is not an absolute URI
                ' is cleared, and eposManagerUrl is not tried afterwards, so the result is "" even
                ' when eposManagerUrl would have worked.
                Try
                    Dim uri As New Uri(baseUrl)
                Catch ex As Exception
                    baseUrl = String.Empty
                End Try
            End If
            ' Empty at this point means neither source gave a usable absolute URL, and ret keeps
            ' the "" set above.
            If baseUrl.Length > 0 Then
                If Not String.IsNullOrEmpty(protocol) Then
                    If Not protocol.StartsWith("http", StringComparison.InvariantCultureIgnoreCase) Then
                        ' Only an "http" or "https" scheme is replaced by protocol. The rest of the
                        ' address is kept exactly as it is.
                        Dim schemeEnd As Integer = baseUrl.IndexOf("://", StringComparison.Ordinal)
                        If schemeEnd > 0 AndAlso baseUrl.StartsWith("http", StringComparison.InvariantCultureIgnoreCase) Then baseUrl = protocol & baseUrl.Substring(schemeEnd)
                    End If
                End If
                ' Applied after the scheme swap, so the separator goes on the final base whether
                ' or not an endpoint follows.
                cUtilities.AppendEnd(baseUrl, "/"c)
                ' endpoint is joined as given, with no trimming or encoding; an empty endpoint
                ' returns the base alone.
                If endpoint.Length > 0 Then
                    ret = baseUrl & endpoint
                Else
                    ret = baseUrl
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Field 6, the configured base for UrlType.RenvaDexApi.
        ''' </summary>
        Public Property AccessEposRenvaDexApiUrl() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(6)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(6) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 5, the configured base for UrlType.PosLinkService.
        ''' </summary>
        Public Property AccessEposPosServiceUrl() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(5)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(5) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Tests a single eNumFlags value against Flags1, which is field 3 here, through
        ''' BitSelected.
        ''' </summary>
        Public ReadOnly Property Flag1(ByVal eFlag As eNumFlags) As Boolean
            Get
                Return BitSelected(Me.Flags1, eFlag)
            End Get
        End Property

        ''' <summary>
        ''' Registers fields 1 to 6 with the same indexes the properties use. Field 3 is the flags
        ''' control fed by objFlags1. Fields 4 to 6 are the per-service bases; when one is left
        ''' empty, MakeUrl derives that service's address from field 1's host.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            Dim objFlags1 As New ArrayList
            objFlags1.Add("Enable WebSocket")


            Me.AddFieldDef(1, eNumFieldType.eText, "Epos Manager URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(3, eNumFieldType.eLong, "Flag", 400, 10, False, eNumControlType.eFlagsControl, objFlags1, String.Empty)
            Me.AddFieldDef(4, eNumFieldType.eText, "Access.Epos.Orders URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(5, eNumFieldType.eText, "Access.Epos.PosService URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            Me.AddFieldDef(6, eNumFieldType.eText, "RenvaDexAPI URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)

            Me.WantTestButton = True    'Show the set button

        End Sub


    End Class

    ''' <summary>
    ''' Keeps two settings: a URL in field 1 and a timeout in field 2 that never reads below 30.
    ''' </summary>
    Public Class cRippleEffectInterface
        Inherits cBaseInterfaceRec

        Public Enum eNumFlags
            eNone = 1
        End Enum

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        'HQ Server Details
        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim sngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    sngValue = m_objRec.IntField(2)
                End If

                ' The minimum here is 30, not the 10 used by EagleEye, PelviVio and RetailForce. A
                ' 0 or a missing record reads as 30, and the setter stores values unclamped.
                If sngValue < 30 Then sngValue = 30
                Return sngValue
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only fields 1 and 2 are defined, both plain input boxes with no choice list.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)
            MyBase.AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            Me.WantTestButton = True    'Show the set button
        End Sub


    End Class

    ''' <summary>
    ''' Holds one voucher connection: URL, timeout, API user and key, plus a field 5 choice of which
    ''' voucher system those settings are for.
    ''' </summary>
    Public Class cWebVouchersInterface_OLD
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' These values are the ItemData of the constructor's combo box and are read back from
        ''' field 5. eNone is -1, so 0 means eRippleEffect and a stored 0 selects RippleEffect
        ''' rather than no system.
        ''' </summary>
        Public Enum enumVoucherSystem
            eNone = -1
            eRippleEffect = 0
            eWhiteOctober = 1
            eRenvaDex = 2
            ePassbook = 3
            eFlyPay = 4
            eAtreemo = 5
            e5Loyalty = 6
            eHuggg = 7

        End Enum

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub


        'HQ Server Details
        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim sngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    sngValue = m_objRec.IntField(2)
                End If

                ' Same 30 minimum as cRippleEffectInterface, applied only when reading.
                If sngValue < 30 Then sngValue = 30
                Return sngValue
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        Public Property APIUser() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property APIKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property


        ''' <summary>
        ''' CType converts the stored number without checking it against the enum, so an unlisted
        ''' value such as 12 comes back as an enum value with no name. With no record it returns
        ''' eNone.
        ''' </summary>
        Public Property WebVoucherSystem() As enumVoucherSystem
            Get
                If m_objRec IsNot Nothing Then
                    Return CType(m_objRec.LongField(5), enumVoucherSystem)
                Else
                    Return enumVoucherSystem.eNone
                End If
            End Get
            Set(value As enumVoucherSystem)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(5) = value
                End If
            End Set
        End Property

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            Dim objChoices As ArrayList
            Dim objItem As CustomControl.ComboBoxExItem

            ' Each ComboBoxExItem pairs the text in column 1 with the matching enumVoucherSystem
            ' value in ItemData. The order of Add calls is the order of the list.
            objChoices = New ArrayList
            ' Every choice gets a fresh item. Reusing one instance would leave all list entries
            ' pointing at the same object and showing the last text and value.
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "NONE"
            objItem.ItemData = enumVoucherSystem.eNone
            objChoices.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "RippleEffect"
            objItem.ItemData = enumVoucherSystem.eRippleEffect
            objChoices.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "White October"
            objItem.ItemData = enumVoucherSystem.eWhiteOctober
            objChoices.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "RenvaDex"
            objItem.ItemData = enumVoucherSystem.eRenvaDex
            objChoices.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "PassBook"
            objItem.ItemData = enumVoucherSystem.ePassbook
            objChoices.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "FlyPay"
            objItem.ItemData = enumVoucherSystem.eFlyPay
            objChoices.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "Atreemo"
            objItem.ItemData = enumVoucherSystem.eAtreemo
            objChoices.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "5 Loyalty"
            objItem.ItemData = enumVoucherSystem.e5Loyalty
            objChoices.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "Huggg"
            objItem.ItemData = enumVoucherSystem.eHuggg
            objChoices.Add(objItem)

            MyBase.AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(3, eNumFieldType.eText, "User", 420, 150, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(4, eNumFieldType.eText, "Key", 520, 250, False, eNumControlType.eInputBox, Nothing, String.Empty)
            ' Field 5 is the only combo box here. objChoices must be complete before this call,
            ' because it is handed over here.
            MyBase.AddFieldDef(5, eNumFieldType.eLong, "Interface", 220, 50, False, eNumControlType.eComboBox, objChoices, String.Empty)
            Me.WantTestButton = True    'Show the set button
        End Sub


    End Class

    ''' <summary>
    ''' Keeps a URL, a timeout, a user name, a password, a merchant reference and a numeric unit id,
    ''' in fields 1 to 6.
    ''' </summary>
    Public Class cToggleInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

#Region "Properties"

        ' URL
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
        End Property ' URL

        ' TimeOut
        Public Property TimeOut() As Integer
            Get
                Dim sngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    sngValue = m_objRec.IntField(2)
                End If

                ' Reads as at least 30; 0 or a missing record gives 30.
                If sngValue < 30 Then sngValue = 30
                Return sngValue
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property ' TimeOut

        ' UserName
        Public Property UserName() As String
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
        End Property ' UserName

        ' Password
        Public Property Password() As String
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
        End Property ' Password

        ' MerchantRef
        Public Property MerchantRef() As String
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
        End Property ' MerchantRef

        ' UnitID
        Public Property UnitID() As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(6)
                Else
                    ' Nothing returned from a Long property becomes 0, so a missing record reads
                    ' as unit 0.
                    Return Nothing
                End If
            End Get

            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(6) = value
                End If
            End Set
        End Property ' UnitID


#End Region

        ''' <summary>
        ''' Field 4, the password, is the only definition here given True in the sixth argument.
        ''' This constructor does not set WantTestButton.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)
            MyBase.AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(3, eNumFieldType.eText, "UserName", 220, 130, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(4, eNumFieldType.eText, "Password", 220, 130, True, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(5, eNumFieldType.eText, "Merchant Ref", 220, 130, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(6, eNumFieldType.eLong, "Unit ID", 120, 100, False, eNumControlType.eInputBox, Nothing, String.Empty)
        End Sub


    End Class

    ''' <summary>
    ''' Shares fields 1 to 4 with cToggleInterface (URL, timeout, user name, password) and keeps a
    ''' workstation code in field 5.
    ''' </summary>
    Public Class cVivaInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

#Region "Properties"

        ' URL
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
        End Property ' URL

        ' TimeOut
        Public Property TimeOut() As Integer
            Get
                Dim sngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    sngValue = m_objRec.IntField(2)
                End If

                ' Same read-time floor of 30 as the other vouchers and gaming interfaces here.
                If sngValue < 30 Then sngValue = 30
                Return sngValue
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property ' TimeOut

        ' UserName
        Public Property UserName() As String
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
        End Property ' UserName

        ' Password
        Public Property Password() As String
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
        End Property ' Password

        ' WorkstationCode
        Public Property WorkstationCode() As String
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
        End Property ' WorkstationCode


#End Region

        ''' <summary>
        ''' As in cToggleInterface, only the password definition passes True in the sixth argument,
        ''' and WantTestButton is left unchanged.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)
            MyBase.AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(3, eNumFieldType.eText, "UserName", 220, 130, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(4, eNumFieldType.eText, "Password", 220, 130, True, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(5, eNumFieldType.eText, "Workstation Code", 220, 130, False, eNumControlType.eInputBox, Nothing, String.Empty)
        End Sub


    End Class

    ''' <summary>
    ''' Keeps a URL, a timeout, credentials and two numeric codes, an item posting code and a casino
    ''' id, in fields 1 to 6.
    ''' </summary>
    Public Class cPlaytechNeonInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        'HQ Server Details
        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        Public Property TimeOut() As Integer
            Get
                Dim sngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    sngValue = m_objRec.IntField(2)
                End If

                ' Floor of 30, applied on read only.
                If sngValue < 30 Then sngValue = 30
                Return sngValue
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        Public Property UserName() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        Public Property Password() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 5, edited through an eEnquiry control. Nothing here becomes 0 when no record is
        ''' attached.
        ''' </summary>
        Public Property ItemPostingCode() As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(5)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(5) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field 6, with the same pattern as ItemPostingCode: 0 with no record.
        ''' </summary>
        Public Property CasinoID() As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(6)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then
                    m_objRec.LongField(6) = value
                End If
            End Set
        End Property

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)
            MyBase.AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(3, eNumFieldType.eText, "UserName", 220, 130, False, eNumControlType.eInputBox, Nothing, String.Empty)
            MyBase.AddFieldDef(4, eNumFieldType.eText, "Password", 220, 130, True, eNumControlType.eInputBox, Nothing, String.Empty)
            ' Both numeric codes use eEnquiry rather than a plain input box, unlike every other
            ' numeric field in this file.
            MyBase.AddFieldDef(5, eNumFieldType.eLong, "Item Posting Code", 270, 120, False, eNumControlType.eEnquiry, Nothing, String.Empty)
            MyBase.AddFieldDef(6, eNumFieldType.eLong, "Casino ID", 270, 120, False, eNumControlType.eEnquiry, Nothing, String.Empty)
            Me.WantTestButton = True    'Show the set button

        End Sub

    End Class

    ' Retail Force interface class
    Partial Public Class cRetailForceInterface
        Inherits cBaseInterfaceRec

#Region "Properties"

#Region "Interface Configuration"

        ' URL
        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property ' URL

        ' TimeOut
        Public Property TimeOut() As Integer
            Get
                Dim sngValue As Integer = 0
                If m_objRec IsNot Nothing Then
                    sngValue = m_objRec.IntField(2)
                End If
                ' The floor here is 10. Unlike the other classes, this setter writes through
                ' IntField, matching the getter.
                If sngValue < 10 Then sngValue = 10

                Return sngValue
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then
                    m_objRec.IntField(2) = value
                End If
            End Set
        End Property ' TimeOut

        ' ApiKey
        Public Property ApiKey() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property ' ApiKey

        ' ApiSecret
        Public Property ApiSecret() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then
                    m_objRec.StringField(4) = value
                End If
            End Set
        End Property ' ApiSecret

        ' InterfaceValid
        Public ReadOnly Property InterfaceValid() As Boolean
            Get
                ' All four values must be non-empty; only their length is checked, so a URL that
                ' is not absolute still passes. With no record, ApiKey returns String.Empty and
                ' AndAlso stops there, so the result is False without evaluating the rest.
                If (ApiKey.Length > 0) AndAlso (URL.Length > 0) AndAlso (ApiSecret.Length > 0) AndAlso (IdentificationText.Length > 0) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property ' InterfaceValid

#End Region ' Interface Configuration

#End Region

        ''' <summary>
        ''' Forwards the form to the base setup screen and adds nothing of its own.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub ' InitSetupScreen


    End Class ' cInterfaces.cRetailForceInterface

End Class
