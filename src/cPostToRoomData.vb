''' <summary>
''' Holds one room-posting request and converts it to and from a single delimited text packet. The
''' request has three parts: header values about the check and guest, connection settings for the
''' rooms interface, and a list of posting lines. A sender fills the public fields, calls Init to
''' copy connection settings from a site record, and adds lines with AddItem. DataString then writes
''' an H header record, an E settings record and one D record per line. DecodePacket reads such text
''' back into an instance by column position, so the field order in DataString and DecodePacket must
''' be kept identical. The total properties sum the posting lines, either all of them or only those
''' with one posting code.
''' </summary>
Public Class cPostToRoomData
    Public m_iGuestNumber As Integer
    Public m_lRoomPostingSequence As Long
    Public m_szRoomNo As String = String.Empty
    Public m_szExpDate As String = String.Empty
    Public m_lClerkID As Long
    Public m_iProfitCenter As Integer
    Public m_lSeatingArea As Long
    Public m_iMealTime As Integer
    Public m_lCheckNo As Long
    Public m_lTransNo As Long
    Public m_iEcrNo As Integer
    Public m_iGuestsOnCheck As Integer
    Public m_lMediaNo As Long
    Public m_dDiscTotal As Double
    Public m_dTipTotal As Double
    Public m_szFolioData As String = String.Empty
    Public m_dManualServiceChange As Double
    Public m_dCalcServiceCharge As Double
    Public m_dPrevPayTotal As Double
    ''' <summary>
    ''' Nothing until the first line is added, and every reader checks for that before looping.
    ''' AddItem and DecodePacket grow it by one slot per new line with ReDim Preserve.
    ''' </summary>
    Public m_arrPostingItems() As cPostRoomDataItem
    Public m_dMediaTotal As Double
    Public m_iPosLocation As Integer
    Public m_bPostItemValuesAfterDiscount As Boolean

    Public m_bNonRoomSale As Boolean
    Public m_dtBusinessDate As Date
    Public m_szInquiryInformation As String = String.Empty
    Public m_iRequestType As Integer
    Public m_iMaximumReturnedMatches As Integer
    Public m_iServingTime As Integer
    Public m_szSurname As String = String.Empty
    Public m_lHotelID As Long
    Public m_lReservationID As Long
    Public m_iProfileID As Integer
    Public m_bCreditLimitOverride As Boolean
    Public m_iPosTimeout As Integer


    ''' <summary>
    ''' One posting line. When AddItem consolidates, it adds amounts into an existing instance, so
    ''' the numeric fields are running sums rather than single values.
    ''' </summary>
    Public Class cPostRoomDataItem
        Public m_eLineType As cTransItem.eLineTypes
        Public m_szPostingCode As String
        Public m_szDescription As String
        Public m_iQuantity As Integer
        Public m_dPostingValue As Double
        Public m_dTax As Double
        Public m_dAddOnTax As Double
        Public m_dDiscount As Double
        Public m_dService As Double
    End Class

    ''' <summary>
    ''' These two are set only through the SiteID and AreaID properties or by DecodePacket; Init
    ''' leaves them unchanged.
    ''' </summary>
    Private m_szSiteID As String = String.Empty
    Private m_szAreaID As String = String.Empty
    Private m_szUserName As String = String.Empty
    Private m_szPassword As String = String.Empty

    ''' <summary>
    ''' Stays at 20 until Init or a decoded header replaces it. It travels as header column 18, not
    ''' in the E record.
    ''' </summary>
    Private m_iTimeoutSeconds As Integer = 20
    Private m_iConnectTimeOutSeconds As Integer = 5
    Private m_bDTREnable As Boolean
    Private m_bRTSEnable As Boolean

    ''' <summary>
    ''' Stored as the cInterfaces enum but exposed by CommsMode as the cRoomSiteIdsDetail enum; both
    ''' directions convert by the underlying number.
    ''' </summary>
    Private m_eCommsMode As cInterfaces.cOLDRoomsInterface.enumCommsMode
    Private m_eHandshake As cExternalDevicesRec.eHandShake
    Private m_eParity As cExternalDevicesRec.eParity
    Private m_eStopBits As cExternalDevicesRec.eStopBits
    Private m_iDataBits As Integer
    Private m_iBaudRate As Integer
    Private m_iComPort As Integer
    Private m_iIPPort As Integer
    Private m_szIPAddress As String = String.Empty
    Private m_eRoomsSystem As cRoomSiteIdsDetail.enumRoomsSystem

    ''' <summary>
    ''' Copies connection settings from a site record. Site ID, area ID, header values and posting
    ''' lines are left as they were, so those must be set separately. Enum-typed settings are cast
    ''' by their numeric values into this class's enum types.
    ''' </summary>
    Public Sub Init(ByVal objRoomsInterface As cRoomSiteIdsDetailRec)
        Me.m_iConnectTimeOutSeconds = 5
        With objRoomsInterface
            Me.m_iTimeoutSeconds = .TimeOut
            Me.m_bDTREnable = .m_bDTREnable
            Me.m_bRTSEnable = .m_bRTSEnable
            Me.m_eRoomsSystem = .RoomsSystem
            Me.m_eCommsMode = CType(.CommsMode, cInterfaces.cOLDRoomsInterface.enumCommsMode)
            Me.m_eHandshake = CType(.HandShake, cExternalDevicesRec.eHandShake)
            Me.m_eParity = CType(.Parity, cExternalDevicesRec.eParity)
            Me.m_eStopBits = CType(.StopBits, cExternalDevicesRec.eStopBits)
            Me.m_iDataBits = CInt(.DataBits)
            Me.m_iBaudRate = CInt(.BaudRate)
            Me.m_iComPort = CInt(.ComPort)
            Me.m_iIPPort = CInt(.IPPort)
            Me.m_szIPAddress = .URL
            Me.m_szUserName = .UserName
            Me.m_szPassword = .Password
        End With
    End Sub

    Public Property UserName() As String
        Get
            ' Returns an empty string in place of Nothing, so DataString always writes a field
            ' here. Password, SiteID, AreaID and IP follow the same pattern, while their setters
            ' accept Nothing.
            If m_szUserName Is Nothing Then Return String.Empty Else Return m_szUserName
        End Get
        Set(ByVal value As String)
            m_szUserName = value
        End Set
    End Property

    Public Property Password() As String
        Get
            If m_szPassword Is Nothing Then Return String.Empty Else Return m_szPassword
        End Get
        Set(ByVal value As String)
            m_szPassword = value
        End Set
    End Property

    Public Property SiteID() As String
        Get
            If m_szSiteID Is Nothing Then Return String.Empty Else Return m_szSiteID
        End Get
        Set(ByVal value As String)
            m_szSiteID = value
        End Set
    End Property

    Public Property AreaID() As String
        Get
            If m_szAreaID Is Nothing Then Return String.Empty Else Return m_szAreaID
        End Get
        Set(ByVal value As String)
            m_szAreaID = value
        End Set
    End Property

    Public Property DTREnable() As Boolean
        Get
            Return m_bDTREnable
        End Get
        Set(ByVal value As Boolean)
            m_bDTREnable = value
        End Set
    End Property

    Public Property RTSEnable() As Boolean
        Get
            Return m_bRTSEnable
        End Get
        Set(ByVal value As Boolean)
            m_bRTSEnable = value
        End Set
    End Property

    Public Property CommsMode() As cRoomSiteIdsDetail.enumCommsMode
        Get
            ' Converts by numeric value between the two enum types. A number that has no name in
            ' the target enum passes through unchanged.
            Return CType(Me.m_eCommsMode, cRoomSiteIdsDetail.enumCommsMode)
        End Get
        Set(ByVal value As cRoomSiteIdsDetail.enumCommsMode)
            Me.m_eCommsMode = CType(value, cInterfaces.cOLDRoomsInterface.enumCommsMode)
        End Set
    End Property

    Public Property HandShake() As cExternalDevicesRec.eHandShake
        Get
            Return Me.m_eHandshake
        End Get
        Set(ByVal value As cExternalDevicesRec.eHandShake)
            Me.m_eHandshake = value
        End Set
    End Property

    Public Property Parity() As cExternalDevicesRec.eParity
        Get
            Return Me.m_eParity
        End Get
        Set(ByVal value As cExternalDevicesRec.eParity)
            Me.m_eParity = value
        End Set
    End Property

    Public Property StopBits() As cExternalDevicesRec.eStopBits
        Get
            Return Me.m_eStopBits
        End Get
        Set(ByVal value As cExternalDevicesRec.eStopBits)
            Me.m_eStopBits = value
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            Return Me.m_iDataBits
        End Get
        Set(ByVal value As Integer)
            Me.m_iDataBits = value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return Me.m_iBaudRate
        End Get
        Set(ByVal value As Integer)
            Me.m_iBaudRate = value
        End Set
    End Property

    Public Property TimeOutSeconds() As Integer
        Get
            Return Me.m_iTimeoutSeconds
        End Get
        Set(ByVal value As Integer)
            Me.m_iTimeoutSeconds = value
        End Set
    End Property

    Public Property ComPort() As Integer
        Get
            Return Me.m_iComPort
        End Get
        Set(ByVal value As Integer)
            Me.m_iComPort = value
        End Set
    End Property

    Public Property IPPort() As Integer
        Get
            Return Me.m_iIPPort
        End Get
        Set(ByVal value As Integer)
            Me.m_iIPPort = value
        End Set
    End Property

    Public Property IP() As String
        Get
            If m_szIPAddress Is Nothing Then Return String.Empty Else Return Me.m_szIPAddress
        End Get
        Set(ByVal value As String)
            Me.m_szIPAddress = value
        End Set
    End Property


    Public Property RoomsSystem() As cRoomSiteIdsDetail.enumRoomsSystem
        Get
            Return m_eRoomsSystem
        End Get
        Set(ByVal value As cRoomSiteIdsDetail.enumRoomsSystem)
            m_eRoomsSystem = value
        End Set
    End Property


    Public Property PosTimeout() As Integer
        Get
            Return m_iPosTimeout
        End Get
        Set(ByVal value As Integer)
            m_iPosTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Sums m_dPostingValue over every non-null line, whatever its posting code. Each Double is
    ''' added into a Decimal, and with no lines the result is 0. For example, lines valued 10.5 and
    ''' 4.25 give 14.75.
    ''' </summary>
    Public ReadOnly Property TotalVal() As Decimal
        Get
            Dim dReturn As Decimal
            If Me.m_arrPostingItems IsNot Nothing Then
                For iLoop = 0 To Me.m_arrPostingItems.Length - 1
                    If Me.m_arrPostingItems(iLoop) IsNot Nothing Then
                        dReturn += Convert.ToDouble(Me.m_arrPostingItems(iLoop).m_dPostingValue)
                    End If
                Next
            End If
            Return dReturn
        End Get
    End Property

    ''' <summary>
    ''' Default property, so obj("2") returns the summed posting value of the lines whose code text
    ''' equals "2" exactly. AddItem stores codes as plain integer text, so a query such as "02"
    ''' matches none of its lines and returns 0. Decoded packets or unconsolidated calls can hold
    ''' several lines with one code, and all of them are added.
    ''' </summary>
    Default Public ReadOnly Property CatTotal(ByVal szPostingCode As String) As Decimal
        Get
            Dim dReturn As Decimal
            If Me.m_arrPostingItems IsNot Nothing Then
                For iLoop = 0 To Me.m_arrPostingItems.Length - 1
                    If Me.m_arrPostingItems(iLoop) IsNot Nothing Then
                        If m_arrPostingItems(iLoop).m_szPostingCode = szPostingCode Then
                            dReturn += Convert.ToDouble(Me.m_arrPostingItems(iLoop).m_dPostingValue)
                        End If
                    End If
                Next
            End If
            Return dReturn
        End Get
    End Property


    ''' <summary>
    ''' Same scan as CatTotal but summing discounts. ServiceTotal, TaxTotal and AddOnTaxTotal below
    ''' differ only in the field they add.
    ''' </summary>
    Public ReadOnly Property DiscTotal(ByVal szPostingCode As String) As Decimal
        Get
            Dim dReturn As Decimal
            If Me.m_arrPostingItems IsNot Nothing Then
                For iLoop = 0 To Me.m_arrPostingItems.Length - 1
                    If Me.m_arrPostingItems(iLoop) IsNot Nothing Then
                        If m_arrPostingItems(iLoop).m_szPostingCode = szPostingCode Then
                            dReturn += Convert.ToDouble(Me.m_arrPostingItems(iLoop).m_dDiscount)
                        End If
                    End If
                Next
            End If
            Return dReturn
        End Get
    End Property


    Public ReadOnly Property ServiceTotal(ByVal szPostingCode As String) As Decimal
        Get
            Dim dReturn As Decimal
            If Me.m_arrPostingItems IsNot Nothing Then
                For iLoop = 0 To Me.m_arrPostingItems.Length - 1
                    If Me.m_arrPostingItems(iLoop) IsNot Nothing Then
                        If m_arrPostingItems(iLoop).m_szPostingCode = szPostingCode Then
                            dReturn += Convert.ToDouble(Me.m_arrPostingItems(iLoop).m_dService)
                        End If
                    End If
                Next
            End If
            Return dReturn
        End Get
    End Property

    Public ReadOnly Property TaxTotal(ByVal szPostingCode As String) As Decimal
        Get
            Dim dReturn As Decimal
            If Me.m_arrPostingItems IsNot Nothing Then
                For iLoop = 0 To Me.m_arrPostingItems.Length - 1
                    If Me.m_arrPostingItems(iLoop) IsNot Nothing Then
                        If m_arrPostingItems(iLoop).m_szPostingCode = szPostingCode Then
                            dReturn += Convert.ToDouble(Me.m_arrPostingItems(iLoop).m_dTax)
                        End If
                    End If
                Next
            End If
            Return dReturn
        End Get
    End Property

    Public ReadOnly Property AddOnTaxTotal(ByVal szPostingCode As String) As Decimal
        Get
            Dim dReturn As Decimal
            If Me.m_arrPostingItems IsNot Nothing Then
                For iLoop = 0 To Me.m_arrPostingItems.Length - 1
                    If Me.m_arrPostingItems(iLoop) IsNot Nothing Then
                        If m_arrPostingItems(iLoop).m_szPostingCode = szPostingCode Then
                            dReturn += Convert.ToDouble(Me.m_arrPostingItems(iLoop).m_dAddOnTax)
                        End If
                    End If
                Next
            End If
            Return dReturn
        End Get
    End Property


    ''' <summary>
    ''' Adds a posting line, or merges one into an existing line, and returns the line that received
    ''' the amounts. The posting code is parsed to an integer and clamped to the range from 1 to a
    ''' cap that depends on the rooms system. The stored code is therefore always the text of a
    ''' number in that range.
    ''' </summary>
    Public Function AddItem(ByVal eLineType As cTransItem.eLineTypes, ByVal szPostingCode As String, ByVal szDescription As String, ByVal iQuantity As Integer, _
                            ByVal dPostingValue As Double, ByVal dTax As Double, ByVal bConsolidate As Boolean, ByVal objRoomsInterface As cRoomSiteIdsDetailRec, _
                            ByVal dDiscount As Double, ByVal dAddOnTax As Double, ByVal dService As Double) As cPostRoomDataItem
        Dim iItemIndex As Integer = 0
        Dim iMatchingRoomPostingItem As Integer = -1
        ' The cap is 4 unless the Select below picks a lower cap (3) or a higher cap (16) for two
        ' specific rooms systems.
        Dim iMaxPostingCode As Integer = 4
        Dim iPostingCode As Integer

        Select Case objRoomsInterface.RoomsSystem
            Case cRoomSiteIdsDetail.enumRoomsSystem.eWelcomeSystems
                iMaxPostingCode = 3
            Case cRoomSiteIdsDetail.enumRoomsSystem.eOpera
                iMaxPostingCode = 16
            Case Else
                iMaxPostingCode = 4
        End Select

        ' Worked example: with a cap of 16, "20" becomes 16 and "0" or a negative value becomes 1.
        ' With a cap of 3, "5" becomes 3.
        iPostingCode = cUtilities.StringToInt(szPostingCode)
        If iPostingCode > iMaxPostingCode Then
            iPostingCode = iMaxPostingCode
        End If
        If iPostingCode < 1 Then
            iPostingCode = 1
        End If

        ' Consolidation finds the first line whose code text equals the clamped code, including
        ' lines added earlier without consolidation. Decoded lines match only if their stored text
        ' is identical; for example, "02" does not match 2.
        If bConsolidate = True Then
            If m_arrPostingItems IsNot Nothing Then
                For iLoop = 0 To m_arrPostingItems.Length - 1
                    If m_arrPostingItems(iLoop) IsNot Nothing Then
                        If m_arrPostingItems(iLoop).m_szPostingCode = iPostingCode.ToString() Then
                            iMatchingRoomPostingItem = iLoop
                            Exit For
                        End If
                    End If
                Next
            End If
        End If


        ' With no match, or when not consolidating, the array grows by one and earlier indexes
        ' stay valid. Line type and description are set only on this path, so a merged line keeps
        ' those of the call that created it.
        If iMatchingRoomPostingItem = -1 Then
            If m_arrPostingItems Is Nothing Then
                ReDim m_arrPostingItems(iItemIndex)
            Else
                iItemIndex = m_arrPostingItems.Length
                ReDim Preserve m_arrPostingItems(iItemIndex)
            End If
            m_arrPostingItems(iItemIndex) = New cPostRoomDataItem
            m_arrPostingItems(iItemIndex).m_eLineType = eLineType
            m_arrPostingItems(iItemIndex).m_szPostingCode = iPostingCode.ToString()
            m_arrPostingItems(iItemIndex).m_szDescription = szDescription
        Else
            iItemIndex = iMatchingRoomPostingItem
        End If
        ' A new line starts at zero, so these additions both initialise and accumulate. Example:
        ' two consolidated calls for code 2, with values 5 and 3 and quantities 1 and 2, leave one
        ' line with value 8 and quantity 3.
        m_arrPostingItems(iItemIndex).m_iQuantity += iQuantity
        m_arrPostingItems(iItemIndex).m_dPostingValue += dPostingValue
        m_arrPostingItems(iItemIndex).m_dTax += dTax
        m_arrPostingItems(iItemIndex).m_dAddOnTax += dAddOnTax
        m_arrPostingItems(iItemIndex).m_dDiscount += dDiscount
        m_arrPostingItems(iItemIndex).m_dService += dService

        ' Returns the stored element itself, so changes the caller makes to it appear in later
        ' totals and in DataString.
        Return m_arrPostingItems(iItemIndex)
    End Function

    ''' <summary>
    ''' Builds the packet. Character 2 separates fields within a record, and character 31 ends each
    ''' record. The H record has 36 columns (the letter, then 35 values), E has 15, and each D has
    ''' 10; DecodePacket reads them by these positions. Text values are written as they are, so they
    ''' must not contain character 2 or 31, or the columns DecodePacket sees will shift.
    ''' </summary>
    Public ReadOnly Property DataString() As String
        Get
            Dim szReturn As String = String.Empty
            szReturn &= "H" & Chr(2)
            szReturn &= Me.m_szRoomNo & Chr(2)
            szReturn &= m_iGuestNumber & Chr(2)
            szReturn &= Me.SiteID & Chr(2)
            szReturn &= Me.AreaID & Chr(2)
            szReturn &= m_lClerkID & Chr(2)
            szReturn &= m_iProfitCenter & Chr(2)
            szReturn &= m_iMealTime & Chr(2)
            szReturn &= m_lCheckNo & Chr(2)
            szReturn &= m_lTransNo & Chr(2)
            szReturn &= m_iGuestsOnCheck & Chr(2)
            szReturn &= m_lMediaNo & Chr(2)
            szReturn &= m_dDiscTotal & Chr(2)
            szReturn &= m_dManualServiceChange & Chr(2)
            szReturn &= m_dCalcServiceCharge & Chr(2)
            szReturn &= m_dPrevPayTotal & Chr(2)
            szReturn &= Me.m_szFolioData & Chr(2)
            szReturn &= m_dMediaTotal & Chr(2)
            ' The timeout goes in the header rather than in E; DecodePacket restores it from
            ' column 18.
            szReturn &= Me.m_iTimeoutSeconds & Chr(2)
            szReturn &= m_szSurname & Chr(2)
            szReturn &= m_lHotelID & Chr(2)
            szReturn &= m_lReservationID & Chr(2)
            szReturn &= m_iProfileID & Chr(2)
            ' Booleans become "True" or "False" through string concatenation, and DecodePacket
            ' turns them back with StringToBool.
            szReturn &= m_bCreditLimitOverride & Chr(2)
            szReturn &= m_szInquiryInformation & Chr(2)
            szReturn &= m_iRequestType & Chr(2)
            szReturn &= m_iMaximumReturnedMatches & Chr(2)
            szReturn &= m_lSeatingArea & Chr(2)
            szReturn &= m_dTipTotal & Chr(2)
            szReturn &= m_iEcrNo & Chr(2)
            szReturn &= m_lRoomPostingSequence & Chr(2)
            szReturn &= m_iServingTime & Chr(2)
            szReturn &= Me.m_iPosLocation & Chr(2)
            szReturn &= m_bNonRoomSale & Chr(2)
            szReturn &= Me.m_bPostItemValuesAfterDiscount & Chr(2)
            ' The last header field ends with character 31 instead of 2, which closes the H
            ' record.
            szReturn &= m_iPosTimeout & Chr(31)

            szReturn &= "E" & Chr(2)
            szReturn &= Me.DTREnable & Chr(2)
            szReturn &= Me.RTSEnable & Chr(2)
            ' Enums are written as their integer values and cast back from integers on decode.
            szReturn &= CInt(Me.CommsMode) & Chr(2)
            szReturn &= CInt(Me.HandShake) & Chr(2)
            szReturn &= CInt(Me.Parity) & Chr(2)
            szReturn &= CInt(Me.StopBits) & Chr(2)
            szReturn &= Me.BaudRate & Chr(2)
            szReturn &= CInt(Me.RoomsSystem) & Chr(2)

            szReturn &= Me.ComPort & Chr(2)
            szReturn &= Me.DataBits & Chr(2)
            szReturn &= Me.IPPort & Chr(2)
            ' These go through their properties, so a Nothing value is written as an empty field.
            szReturn &= Me.IP & Chr(2)
            szReturn &= Me.UserName & Chr(2)
            szReturn &= Me.Password & Chr(31)

            ' Writes one D record per line in array order. Unlike the total properties, this loop
            ' does not skip Nothing elements; AddItem and DecodePacket fill every slot they add.
            If m_arrPostingItems IsNot Nothing Then
                For Each oPostRoomLine As cPostRoomDataItem In m_arrPostingItems
                    szReturn &= "D" & Chr(2)
                    szReturn &= oPostRoomLine.m_szPostingCode & Chr(2)
                    szReturn &= oPostRoomLine.m_szDescription & Chr(2)
                    szReturn &= oPostRoomLine.m_iQuantity & Chr(2)
                    szReturn &= oPostRoomLine.m_dPostingValue & Chr(2)
                    szReturn &= oPostRoomLine.m_dTax & Chr(2)
                    szReturn &= CInt(oPostRoomLine.m_eLineType) & Chr(2)
                    szReturn &= oPostRoomLine.m_dDiscount & Chr(2)
                    szReturn &= oPostRoomLine.m_dService & Chr(2)
                    szReturn &= oPostRoomLine.m_dAddOnTax & Chr(31)
                Next
            End If
            Return szReturn
        End Get
    End Property


    ''' <summary>
    ''' Splits the text into records on character 31 and each record into columns on character 2,
    ''' then stores each column by its position. Records shorter than two characters are skipped,
    ''' such as the empty piece after the final separator. Records with any other leading letter are
    ''' ignored. H and E values overwrite current fields, but each D record is appended, so decoding
    ''' into an instance that already has lines adds to them.
    ''' </summary>
    Public Sub DecodePacket(ByVal szData As String)
        Dim szType As String
        Dim szColumns() As String
        Dim szColumn As String

        For Each szLine As String In szData.Split(New Char() {Chr(31)})
            If szLine IsNot Nothing AndAlso szLine.Length > 1 Then
                ' The record type is the first character. Column 0 holds that letter and is
                ' matched by the empty Case 0, so nothing is stored from it.
                szType = Mid(szLine, 1, 1)
                Select Case szType
                    Case "H"
                        szColumns = szLine.Split(New Char() {Chr(2)})
                        ' If columns are missing at the end, their fields keep their current
                        ' values. Columns beyond the last Case fall through the Select and are
                        ' ignored.
                        For iColoumn = 0 To szColumns.Length - 1
                            szColumn = szColumns(iColoumn)
                            Select Case iColoumn
                                Case 0
                                Case 1
                                    Me.m_szRoomNo = szColumn
                                Case 2
                                    ' Unlike the other numeric columns, this one uses CInt, so an
                                    ' empty or non-numeric value raises a conversion error.
                                    Me.m_iGuestNumber = CInt(szColumn)
                                Case 3
                                    Me.m_szSiteID = szColumn
                                Case 4
                                    Me.m_szAreaID = szColumn
                                Case 5
                                    Me.m_lClerkID = cUtilities.StringToLong(szColumn)
                                Case 6
                                    Me.m_iProfitCenter = cUtilities.StringToInt(szColumn)
                                Case 7
                                    Me.m_iMealTime = cUtilities.StringToInt(szColumn)
                                Case 8
                                    Me.m_lCheckNo = cUtilities.StringToLong(szColumn)
                                Case 9
                                    Me.m_lTransNo = cUtilities.StringToLong(szColumn)
                                Case 10
                                    Me.m_iGuestsOnCheck = cUtilities.StringToInt(szColumn)
                                Case 11
                                    Me.m_lMediaNo = cUtilities.StringToLong(szColumn)
                                Case 12
                                    Me.m_dDiscTotal = cUtilities.StringToDouble(szColumn)
                                Case 13
                                    Me.m_dManualServiceChange = cUtilities.StringToDouble(szColumn)
                                Case 14
                                    Me.m_dCalcServiceCharge = cUtilities.StringToDouble(szColumn)
                                Case 15
                                    Me.m_dPrevPayTotal = cUtilities.StringToDouble(szColumn)
                                Case 16
                                    Me.m_szFolioData = cUtilities.StringtoString(szColumn)
                                Case 17
                                    Me.m_dMediaTotal = cUtilities.StringToDouble(szColumn)
                                Case 18
                                    ' Restores the timeout written as header column 18; the other
                                    ' connection settings come from the E record.
                                    Me.m_iTimeoutSeconds = cUtilities.StringToInt(szColumn)
                                Case 19
                                    Me.m_szSurname = cUtilities.StringtoString(szColumn)
                                Case 20
                                    Me.m_lHotelID = cUtilities.StringToLong(szColumn)
                                Case 21
                                    Me.m_lReservationID = cUtilities.StringToLong(szColumn)
                                Case 22
                                    Me.m_iProfileID = cUtilities.StringToInt(szColumn)
                                Case 23
                                    Me.m_bCreditLimitOverride = cUtilities.StringToBool(szColumn)
                                Case 24
                                    Me.m_szInquiryInformation = cUtilities.StringtoString(szColumn)
                                Case 25
                                    Me.m_iRequestType = cUtilities.StringToInt(szColumn)
                                Case 26
                                    Me.m_iMaximumReturnedMatches = cUtilities.StringToInt(szColumn)
                                Case 27
                                    Me.m_lSeatingArea = cUtilities.StringToLong(szColumn)
                                Case 28
                                    Me.m_dTipTotal = cUtilities.StringToDouble(szColumn)
                                Case 29
                                    Me.m_iEcrNo = cUtilities.StringToInt(szColumn)
                                Case 30
                                    Me.m_lRoomPostingSequence = cUtilities.StringToLong(szColumn)
                                Case 31
                                    Me.m_iServingTime = cUtilities.StringToInt(szColumn)
                                Case 32
                                    Me.m_iPosLocation = cUtilities.StringToInt(szColumn)
                                Case 33
                                    Me.m_bNonRoomSale = cUtilities.StringToBool(szColumn)
                                Case 34
                                    Me.m_bPostItemValuesAfterDiscount = cUtilities.StringToBool(szColumn)
                                Case 35
                                    Me.m_iPosTimeout = cUtilities.StringToInt(szColumn)
                            End Select
                        Next
                    Case "E"
                        szColumns = szLine.Split(New Char() {Chr(2)})
                        For iColoumn = 0 To szColumns.Length - 1
                            szColumn = szColumns(iColoumn)
                            Select Case iColoumn
                                Case 0
                                Case 1
                                    Me.m_bDTREnable = cUtilities.StringToBool(szColumn)
                                Case 2
                                    Me.m_bRTSEnable = cUtilities.StringToBool(szColumn)
                                Case 3
                                    ' The integer is cast back to the stored enum type, mirroring
                                    ' CInt(Me.CommsMode) in DataString.
                                    Me.m_eCommsMode = CType(cUtilities.StringToInt(szColumn), cInterfaces.cOLDRoomsInterface.enumCommsMode)
                                Case 4
                                    Me.m_eHandshake = CType(cUtilities.StringToInt(szColumn), cExternalDevicesRec.eHandShake)
                                Case 5
                                    Me.m_eParity = CType(cUtilities.StringToInt(szColumn), cExternalDevicesRec.eParity)
                                Case 6
                                    Me.m_eStopBits = CType(cUtilities.StringToInt(szColumn), cExternalDevicesRec.eStopBits)
                                Case 7
                                    Me.m_iBaudRate = cUtilities.StringToInt(szColumn)
                                Case 8
                                    Me.m_eRoomsSystem = CType(cUtilities.StringToInt(szColumn), cRoomSiteIdsDetail.enumRoomsSystem)
                                Case 9
                                    Me.m_iComPort = cUtilities.StringToInt(szColumn)
                                Case 10
                                    Me.m_iDataBits = cUtilities.StringToInt(szColumn)
                                Case 11
                                    Me.m_iIPPort = cUtilities.StringToInt(szColumn)
                                Case 12
                                    ' IP, user name and password are stored as the raw column
                                    ' text, with no utility conversion.
                                    Me.m_szIPAddress = szColumn
                                Case 13
                                    Me.m_szUserName = szColumn
                                Case 14
                                    Me.m_szPassword = szColumn
                            End Select
                        Next
                    Case "D"
                        Dim oRoomPostingItem As New cPostRoomDataItem
                        szColumns = szLine.Split(New Char() {Chr(2)})
                        For iColoumn = 0 To szColumns.Length - 1
                            szColumn = szColumns(iColoumn)
                            Select Case iColoumn
                                Case 0
                                Case 1
                                    oRoomPostingItem.m_szPostingCode = szColumn
                                Case 2
                                    oRoomPostingItem.m_szDescription = szColumn
                                Case 3
                                    oRoomPostingItem.m_iQuantity = cUtilities.StringToInt(szColumn)
                                Case 4
                                    oRoomPostingItem.m_dPostingValue = cUtilities.StringToDouble(szColumn)
                                Case 5
                                    oRoomPostingItem.m_dTax = cUtilities.StringToDouble(szColumn)
                                Case 6
                                    ' Line type uses CInt, so an empty or non-numeric column
                                    ' throws here.
                                    oRoomPostingItem.m_eLineType = CType(CInt(szColumn), cTransItem.eLineTypes)
                                Case 7
                                    oRoomPostingItem.m_dDiscount = cUtilities.StringToDouble(szColumn)
                                Case 8
                                    oRoomPostingItem.m_dService = cUtilities.StringToDouble(szColumn)
                                Case 9
                                    oRoomPostingItem.m_dAddOnTax = cUtilities.StringToDouble(szColumn)
                            End Select
                        Next
                        ' Appends the parsed line by growing the array by one, as AddItem does for
                        ' a new line. No merging by posting code happens here.
                        Dim iItemIndex = 0
                        If m_arrPostingItems Is Nothing Then
                            ReDim m_arrPostingItems(iItemIndex)
                        Else
                            iItemIndex = m_arrPostingItems.Length
                            ReDim Preserve m_arrPostingItems(iItemIndex)
                        End If
                        m_arrPostingItems(iItemIndex) = oRoomPostingItem
                End Select
            End If
        Next
    End Sub


    ''' <summary>
    ''' Sets only the room number. Everything else keeps its declared default, such as the 20-second
    ''' timeout, until Init, direct field assignment or DecodePacket changes it. A decoded H record
    ''' replaces the room number from column 1.
    ''' </summary>
    Public Sub New(ByVal szRoomNo As String)
        MyBase.New()
        Me.m_szRoomNo = szRoomNo
    End Sub


End Class
