''' <summary>
''' Room-system settings for one site. Text properties never return Nothing and are trimmed.
''' Every value comes from InitFromDatabase.
''' </summary>
Public Class cRoomSiteIdsDetailRec
    Public Enum eGuestlineHeaderFormat
        ePostingCodePosNumber = 0
        ePostingCodePosDescBillNo = 1
    End Enum

#Region "Fields"
    Public m_lSiteID As Long
    Public m_eInterface As cRoomSiteIdsDetail.enumRoomsSystem
    Public m_eCommsMode As cRoomSiteIdsDetail.enumCommsMode
    Public m_eGuestlineHeaderFormat As cRoomSiteIdsDetailRec.eGuestlineHeaderFormat
    Public m_szURL As String
    Public m_lTimeout As Long
    Public m_szUserName As String
    Public m_szPassword As String
    Public m_lTipsPostingCode As Long
    Public m_iRoomsPrinter As Integer
    Public m_iDefaultServingTime As Integer
    Public m_ePostingMethod As cRoomSiteIdsDetail.eRoomsItemSummary
    Public m_szRoomNumberMask As String
    Public m_lComPort As Long
    Public m_lBaudRate As Long
    Public m_lDataBits As Long
    Public m_lParity As Long
    Public m_lStopBits As Long
    Public m_lHandshake As Long
    Public m_iConnectedToEcr As Integer
    Public m_lIPPort As Long
    Public m_bDTREnable As Boolean
    Public m_bRTSEnable As Boolean
    Public m_lDefaultRevenueCentre As Long
    Public m_lDefaultGuestNo As Long
    Public m_lServiceChargePostingCode As Long

#End Region


#Region "Properties relating to database fields"

#Region "Flags1"
    ''' <summary>
    ''' These values are indexes into m_arrFlag1, not bit values. eNone is index 0, which
    ''' InitFromDatabase never sets, so it always reads False.
    ''' </summary>
    Public Enum eNumFlags1
        eNone = 0
        eDontPostZeroValueItems = 1
        eAlphaRoomNumbers = 2
        eShowGuestListForRoomSelection = 3
        ePostRoomDataGrouped = 4
        eConfirmRoomWithSignature = 5
        ePostItemValuesAfterDiscount = 6
    End Enum
#End Region

    ''' <summary>
    ''' Declared with upper bound 16, so it holds 17 slots, 0 to 16. Slots 1 to 16 come from
    ''' Flags1.
    ''' </summary>
    Public m_arrFlag1(16) As Boolean
#End Region


#Region "Properties"

    ''' <summary>
    ''' Returns the DefaultServingTime column.
    ''' </summary>
    Public ReadOnly Property DefaultShiftNo() As Integer
        Get
            Return Me.m_iDefaultServingTime
        End Get
    End Property

    Public ReadOnly Property TipsPostingCode() As Long
        Get
            Return Me.m_lTipsPostingCode
        End Get
    End Property

    Public ReadOnly Property ServiceChargePostingCode() As Long
        Get
            Return Me.m_lServiceChargePostingCode
        End Get
    End Property

    Public ReadOnly Property RoomsPrinter() As Integer
        Get
            Return Me.m_iRoomsPrinter
        End Get
    End Property

    Public ReadOnly Property PostingItemMethod() As cRoomSiteIdsDetail.eRoomsItemSummary
        Get
            Return Me.m_ePostingMethod
        End Get
    End Property

    Public ReadOnly Property DefaultGuestNo() As Long
        Get
            Return Me.m_lDefaultGuestNo
        End Get
    End Property

    Public ReadOnly Property ConnectedToEcr() As Integer
        Get
            Return Me.m_iConnectedToEcr
        End Get
    End Property

    Public ReadOnly Property CommsMode() As cRoomSiteIdsDetail.enumCommsMode
        Get
            Return Me.m_eCommsMode
        End Get
    End Property

    Public ReadOnly Property GuestlineHeaderFormat() As eGuestlineHeaderFormat
        Get
            Return Me.m_eGuestlineHeaderFormat
        End Get
    End Property

    Public ReadOnly Property HandShake() As Long
        Get
            Return Me.m_lHandshake
        End Get
    End Property


    Public ReadOnly Property Parity() As Long
        Get
            Return Me.m_lParity
        End Get
    End Property

    Public ReadOnly Property StopBits() As Long
        Get
            Return Me.m_lStopBits
        End Get
    End Property

    Public ReadOnly Property DataBits() As Long
        Get
            Return Me.m_lDataBits
        End Get
    End Property

    Public ReadOnly Property BaudRate() As Long
        Get
            Return Me.m_lBaudRate
        End Get
    End Property

    Public ReadOnly Property ComPort() As Long
        Get
            Return Me.m_lComPort
        End Get
    End Property

    Public ReadOnly Property IPPort() As Long
        Get
            Return Me.m_lIPPort
        End Get
    End Property

    ''' <summary>
    ''' Returns String.Empty when unset. Otherwise the value is trimmed, as are the other text
    ''' properties below.
    ''' </summary>
    Public ReadOnly Property URL() As String
        Get
            If Me.m_szURL Is Nothing Then
                Return String.Empty
            Else
                Return Trim(Me.m_szURL)
            End If
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            If Me.m_szUserName Is Nothing Then
                Return String.Empty
            Else
                Return Trim(Me.m_szUserName)
            End If
        End Get
    End Property

    Public ReadOnly Property Password() As String
        Get
            If Me.m_szPassword Is Nothing Then
                Return String.Empty
            Else
                Return Trim(Me.m_szPassword)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the DefaultRevenueCentre column.
    ''' </summary>
    Public ReadOnly Property ProfitCentre() As Long
        Get
            Return Me.m_lDefaultRevenueCentre
        End Get
    End Property


    ''' <summary>
    ''' Any stored value below 5 returns 5, so 0 or -1 gives 5. The Long is narrowed to Integer,
    ''' so a value above Integer.MaxValue raises an overflow.
    ''' </summary>
    Public ReadOnly Property TimeOut() As Integer
        Get
            If Me.m_lTimeout < 5 Then
                Return 5
            Else
                Return Me.m_lTimeout
            End If
        End Get
    End Property

    Public ReadOnly Property RoomNoMask() As String
        Get
            If Me.m_szRoomNumberMask Is Nothing Then
                Return String.Empty
            Else
                Return Trim(Me.m_szRoomNumberMask)
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Only these five systems report True. Every other value, including unknown ones, returns
    ''' False.
    ''' </summary>
    Public ReadOnly Property SupportsRoomsList() As Boolean
        Get
            Select Case Me.RoomsSystem
                Case cRoomSiteIdsDetail.enumRoomsSystem.eRenvaDex, cRoomSiteIdsDetail.enumRoomsSystem.eHighLevelSoftware,
                    cRoomSiteIdsDetail.enumRoomsSystem.eWelcomeSystems, cRoomSiteIdsDetail.enumRoomsSystem.eRezLynx,
                    cRoomSiteIdsDetail.enumRoomsSystem.eMews
                    Return True
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property RoomsSystem() As cRoomSiteIdsDetail.enumRoomsSystem
        Get
            Return Me.m_eInterface
        End Get
    End Property

    ''' <summary>
    ''' Indexes outside 0 to 16 throw IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property GetFlag1(ByVal eFlag As eNumFlags1) As Boolean
        Get
            Return (m_arrFlag1(eFlag))
        End Get
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Me.m_lSiteID = dbRec.LongValue("SiteId")
        ' Cast without a range check. A stored number with no matching enum member keeps its
        ' raw value.
        Me.m_eInterface = CType(dbRec.LongValue("Interface"), cRoomSiteIdsDetail.enumRoomsSystem)
        Me.m_eCommsMode = CType(dbRec.LongValue("CommsMode"), cRoomSiteIdsDetail.enumCommsMode)
        Me.m_szURL = dbRec.StringValue("URL")
        Me.m_lTimeout = dbRec.LongValue("Timeout")
        Me.m_szUserName = dbRec.StringValue("UserName")
        Me.m_szPassword = dbRec.StringValue("Password")
        Me.m_lTipsPostingCode = dbRec.LongValue("TipsPostingCode")
        Me.m_iRoomsPrinter = dbRec.IntValue("RoomsPrinter")
        Me.m_iDefaultServingTime = dbRec.IntValue("DefaultServingTime")
        Me.m_ePostingMethod = CType(dbRec.IntValue("PostingMethod"), cRoomSiteIdsDetail.eRoomsItemSummary)
        Me.m_szRoomNumberMask = dbRec.StringValue("RoomNumberMask")
        Me.m_lComPort = dbRec.LongValue("ComPort")
        Me.m_lBaudRate = dbRec.LongValue("BaudRate")
        Me.m_lDataBits = dbRec.LongValue("DataBits")
        Me.m_lParity = dbRec.LongValue("Parity")
        Me.m_lStopBits = dbRec.LongValue("StopBits")
        Me.m_lHandshake = dbRec.LongValue("Handshake")
        Me.m_iConnectedToEcr = dbRec.IntValue("ConnectedToECR")
        Me.m_lIPPort = dbRec.LongValue("IPPort")
        Me.m_bDTREnable = dbRec.BoolValue("DTREnable")
        Me.m_bRTSEnable = dbRec.BoolValue("RTSEnable")
        Me.m_lDefaultRevenueCentre = dbRec.LongValue("DefaultRevenueCentre")
        Me.m_lDefaultGuestNo = dbRec.LongValue("DefaultGuestNo")
        Me.m_lServiceChargePostingCode = dbRec.LongValue("ServiceChargePostingCode")

        ' Slots 1 to 16 are passed in ascending order, matching the enum values. A new flag
        ' needs the next unused slot in both the enum and this call.
        cRecordset.ConvertDecimalToFlag(dbRec.IntValue("Flags1"),
            m_arrFlag1(eNumFlags1.eDontPostZeroValueItems),
            m_arrFlag1(eNumFlags1.eAlphaRoomNumbers),
            m_arrFlag1(eNumFlags1.eShowGuestListForRoomSelection),
            m_arrFlag1(eNumFlags1.ePostRoomDataGrouped),
            m_arrFlag1(eNumFlags1.eConfirmRoomWithSignature),
            m_arrFlag1(eNumFlags1.ePostItemValuesAfterDiscount),
            m_arrFlag1(7),
            m_arrFlag1(8),
            m_arrFlag1(9),
            m_arrFlag1(10),
            m_arrFlag1(11),
            m_arrFlag1(12),
            m_arrFlag1(13),
            m_arrFlag1(14),
            m_arrFlag1(15),
            m_arrFlag1(16))

        ' Assigned from an Integer without a range check, so unknown stored values are kept as
        ' they are.
        Me.m_eGuestlineHeaderFormat = dbRec.IntValue("GuestlineHeaderFormat")
    End Sub
End Class
