' Packs and unpacks the messages for three room requests: heartbeat, guest enquiry and room
' charge. Each has its own nested class that holds both the request fields coming from the POS and
' the reply fields going back. A request arrives as an ETX-separated string read by
' DecodePacketFromPosLink, and PosLinkSendString writes that same layout. RoomsDataString builds a
' framed SOH, STX, ETX packet with a checksum and a closing EOT for the interface.
' DecodeInterfaceResponse reads the interface's two-character message type and status into the
' error fields, and ResponseToPosLink and DecodeResponseToPosLink carry the result back as another
' ETX-separated string. Every layout is positional, so writer and reader must list sections in the
' same order.
Option Strict On
Option Explicit On

Public Class cPoslinkRoomsPacket

	''' <summary>
	''' ASCII control codes passed to Chr as frame markers and separators. ETX, EOT and ENQ also
	''' split the internal strings, so field text must not contain those characters or sections
	''' shift.
	''' </summary>
	Private Const SOH As Integer = 1
	Private Const STX As Integer = 2
	Private Const ETX As Integer = 3
	Private Const EOT As Integer = 4
	Private Const ENQ As Integer = 5
	Private Const ACK As Integer = 6
	Private Const CR As Integer = 13
	Private Const DC1 As Integer = 17
	Private Const NAK As Integer = 21
	Private Const FS As Integer = 124

	''' <summary>
	''' Link check. It carries the same request fields as the enquiry, but its interface packet
	''' sends no request data and its reply only reports link state.
	''' </summary>
	Public Class cHeartBeatEnq

		'--- from POS
		Public m_szRoomNo As String			'--- Room no.
		Public m_iEcrNo As Integer			'--- Ecr no.
		Public m_iPortNo As Integer			'--- Port no.
		Public m_bRetry As Boolean			'--- Retry required
		Public m_szSiteID As String			'--- Site id.
		Public m_szAreaID As String			'--- Area id.
		Public m_lClerkID As Long			'--- Clerk id.
		Public m_iTimeOutSeconds As Integer	'--- Timeout period in seconds.
		'--- to POS
		Public m_arrRoomInfo() As cRoomInfo	'--- Array of open checks for a specific room
		Public m_bError As Boolean			'--- False if ok, True if error.
		Public m_szError As String			'--- Error string if error


		Public Sub New()
		End Sub

		''' <summary>
		''' Layout is the letter G, the error flag as True/False, the error text, then the open
		''' checks, each ended by EOT, with an ETX after every section. Checks use EOT because the
		''' whole string is split on ETX. For example, two rooms give folio, ENQ, name, EOT twice
		''' inside section 3.
		''' </summary>
		Public ReadOnly Property ResponseToPosLink() As String
			Get
				Dim szOpenChecks As String
				Dim szData As String
				Dim objRoomInfo As cRoomInfo

				szOpenChecks = String.Empty
				If Not m_arrRoomInfo Is Nothing Then
					For Each objRoomInfo In m_arrRoomInfo
						szOpenChecks &= objRoomInfo.TcpSendString & Chr(EOT)
					Next
				End If

				szData = String.Empty & "G" & Chr(ETX)
				szData &= CStr(m_bError) & Chr(ETX)
				szData &= m_szError & Chr(ETX)
				szData &= szOpenChecks & Chr(ETX)
				Return (szData)
			End Get
		End Property


		''' <summary>
		''' Reads sections by position: 1 through CBool, 2 as error text and 3 as the checks.
		''' Section 0 and the empty piece after the trailing ETX are ignored. Section 1 must be text
		''' CBool accepts, such as the True/False that CStr writes. A Nothing input changes no
		''' field.
		''' </summary>
		Public Sub DecodeResponseToPosLink(ByVal szData As String)
			Dim arrSect() As String
			Dim szOpenChecks As String
			Dim iLoop As Integer
			Dim arrChecks() As String

			If (Not szData Is Nothing) Then
				arrSect = szData.Split(CChar(Chr(ETX)))
				szOpenChecks = String.Empty
				For iLoop = 0 To arrSect.Length - 1
					Select Case iLoop
						Case 0
							'--- nothing to do
						Case 1
							m_bError = CBool(arrSect(iLoop))
						Case 2
							m_szError = arrSect(iLoop)
						Case 3
							szOpenChecks = arrSect(iLoop)
					End Select
				Next


				'--- open checks are not separated by chr3
				arrChecks = szOpenChecks.Split(CChar(Chr(EOT)))

				' The trailing EOT after the last check leaves an empty final element, and an
				' empty section 3 splits into one empty element. The length test skips both, so no
				' blank cRoomInfo is added.
				For iLoop = 0 To arrChecks.Length - 1
					If (Not (arrChecks(iLoop) Is Nothing)) AndAlso (arrChecks(iLoop).Length > 0) Then
						Dim objRoomInfo As New cRoomInfo
						objRoomInfo.DecodeTcpSendString(arrChecks(iLoop))
						Dim iLen As Integer
						If m_arrRoomInfo Is Nothing Then
							iLen = 0
						Else
							iLen = m_arrRoomInfo.Length
						End If
						' ReDim Preserve grows the array by one and keeps earlier entries. For
						' example, with 2 rooms already held, iLen is 2, the array becomes indexes
						' 0 to 2, and the new room lands at index 2. Entries from a previous call
						' stay, so decoding twice into one object accumulates rooms.
						ReDim Preserve m_arrRoomInfo(iLen)
						m_arrRoomInfo(iLen) = objRoomInfo
					End If
				Next
			End If
		End Sub

		Public Sub DecodeInterfaceResponse(ByVal szData As String)
			Dim szDataBlock As String

			szDataBlock = cUtilities.GetDataBlock(szData, CStr(Chr(STX)), CStr(Chr(ETX)))
			' Type and status are read by offset and length straight from szData, not from the STX
			' to ETX block. Only type 09 is accepted, and only status 00 clears the error flag.
			Dim szStatus As String = cUtilities.GetString(szData, 4, 2)
			Dim szMsgType As String = cUtilities.GetString(szData, 2, 2)

			'--- check msg type
			If szMsgType = "09" Then
				'--- right message type returned

				Select Case szStatus
					Case "00"
						m_bError = False
						m_szError = "Link Alive"
					Case "01"
						m_bError = True
						m_szError = "Request room update"
					Case "02"
						m_bError = True
						m_szError = "Perform a catch-up posting sequence"
					Case "09"
						m_bError = True
						m_szError = "Go Off-line"

					Case Else
						m_bError = True
						m_szError = "Unknown Status " & szStatus
				End Select
			Else
				m_bError = True
				m_szError = "Invalid Msg Type " & szMsgType
			End If

		End Sub

		''' <summary>
		''' Request layout is G, then room, ECR, port, retry as True/False, site, area, clerk and
		''' timeout, with ETX between items and none at the end. DecodePacketFromPosLink therefore
		''' finds them at sections 1 to 8.
		''' </summary>
		Public Function PosLinkSendString() As String
			Dim szData As String = "G" & Chr(ETX) & _
						 (m_szRoomNo) & Chr(ETX) & _
						 CStr(m_iEcrNo) & Chr(ETX) & _
						 CStr(m_iPortNo) & Chr(ETX) & _
						 CStr(m_bRetry) & Chr(ETX) & _
						 m_szSiteID & Chr(ETX) & _
						 m_szAreaID & Chr(ETX) & _
						 CStr(m_lClerkID) & Chr(ETX) & _
						 CStr(m_iTimeOutSeconds)
			Return (szData)
		End Function

		Public Sub DecodePacketFromPosLink(ByVal szData As String)
			Dim arrSect() As String
			Dim iLoop As Integer

			' Empty or Nothing input changes nothing. CInt, CBool and CLng raise an exception on
			' an empty or non-numeric section, leaving earlier fields already set. Trailing
			' sections that are absent keep their old values.
			If (Not szData Is Nothing) AndAlso (szData.Length > 0) Then
				arrSect = szData.Split(CChar(Chr(ETX)))
				For iLoop = 0 To arrSect.Length - 1
					Select Case iLoop
						Case 0
						Case 1
							m_szRoomNo = arrSect(iLoop)
						Case 2
							m_iEcrNo = CInt(arrSect(iLoop))
						Case 3
							m_iPortNo = CInt(arrSect(iLoop))
						Case 4
							m_bRetry = CBool(arrSect(iLoop))
						Case 5
							m_szSiteID = arrSect(iLoop)
						Case 6
							m_szAreaID = arrSect(iLoop)
						Case 7
							m_lClerkID = CLng(arrSect(iLoop))
						Case 8
							m_iTimeOutSeconds = CInt(arrSect(iLoop))
					End Select
				Next
			End If
		End Sub

		Public Function RoomsDataString() As String
			' Nine two-space blocks make 18 blanks, the same width as the port (2), ECR (4) and ID
			' (12) header that the enquiry and charge packets write.
			Dim szData As String = Space(2) & Space(2) & Space(2) & Space(2) & Space(2) & Space(2) & Space(2) & Space(2) & Space(2)

			szData = Chr(SOH) & szData

			szData &= Chr(STX)

			' Error code 0 followed by message type 9 gives the body 09, which is the message type
			' DecodeInterfaceResponse expects back.
			Dim szErrorCode As String = "0"

			szData &= szErrorCode

			Dim szMsgType As String = "9"

			szData &= szMsgType

			szData &= Chr(ETX)

			' The checksum covers everything from SOH through ETX. It must be taken after the last
			' body character and before EOT is appended.
			Dim szCheckSum As String = cUtilities.CalcCheckSum(szData)
			szData &= szCheckSum
			szData &= Chr(EOT)

			Return (szData)
		End Function

		''' <summary>
		''' Holds one open check as folio ID and name. It is a separate type from
		''' cGuestEnquiry.cRoomInfo although the code matches, so instances cannot be stored in the
		''' other class's array.
		''' </summary>
		Public Class cRoomInfo

			Public m_szFolioID As String	'12 byte folio ID
			Public m_szName As String		'24 bytes of name

			Public Sub New()

			End Sub

			''' <summary>
			''' Splits on ENQ: section 0 becomes the folio ID and section 1 the name, and any
			''' further sections are dropped. For example, F1, ENQ, Smith gives folio F1 and name
			''' Smith. Without an ENQ the whole text is the folio, and the name keeps its previous
			''' value.
			''' </summary>
			Public Sub DecodeTcpSendString(ByVal szData As String)
				Dim arrSect() As String
				Dim iLoop As Integer

				If (Not szData Is Nothing) Then
					arrSect = szData.Split(CChar(Chr(ENQ)))
					For iLoop = 0 To arrSect.Length - 1
						Select Case iLoop
							Case 0
								m_szFolioID = arrSect(iLoop)
							Case 1
								m_szName = arrSect(iLoop)
						End Select
					Next
				End If
			End Sub

			Public ReadOnly Property TcpSendString() As String
				Get
					' Inverse of DecodeTcpSendString. A Nothing field concatenates as an empty
					' string, so an unset name still yields folio plus ENQ.
					Return (m_szFolioID & Chr(ENQ) & m_szName)
				End Get
			End Property
		End Class
	End Class

	''' <summary>
	''' Guest lookup by room number. A successful interface reply yields one folio entry, and a
	''' reply with the wrong message type sets the retry flag.
	''' </summary>
	Public Class cGuestEnquiry

		'--- from POS
		Public m_szRoomNo As String			'--- Room no.
		Public m_iEcrNo As Integer			'--- Ecr no.
		Public m_iPortNo As Integer			'--- Port no.
		Public m_bRetry As Boolean			'--- Retry required
		Public m_szSiteID As String			'--- Site id.
		Public m_szAreaID As String			'--- Area id.
		Public m_lClerkID As Long			'--- Clerk id.
		Public m_iTimeOutSeconds As Integer	'--- Timeout period in seconds.
		'--- to POS
		Public m_arrRoomInfo() As cRoomInfo	'--- Array of open checks for a specific room
		Public m_bError As Boolean			'--- False if ok, True if error.
		Public m_szError As String			'--- Error string if error


		Public Sub New()

		End Sub

		''' <summary>
		''' Same reply layout as the heartbeat, so the two decoders read each other's output section
		''' for section, though each builds its own cRoomInfo type.
		''' </summary>
		Public ReadOnly Property ResponseToPosLink() As String
			Get
				Dim szOpenChecks As String
				Dim szData As String
				Dim objRoomInfo As cRoomInfo

				szOpenChecks = String.Empty
				If (Not m_arrRoomInfo Is Nothing) Then
					For Each objRoomInfo In m_arrRoomInfo
						szOpenChecks &= objRoomInfo.TcpSendString & Chr(EOT)
					Next
				End If

				szData = String.Empty & "G" & Chr(ETX)
				szData &= CStr(m_bError) & Chr(ETX)
				szData &= m_szError & Chr(ETX)
				szData &= szOpenChecks & Chr(ETX)
				Return (szData)
			End Get
		End Property


		''' <summary>
		''' Works as the heartbeat version does. It appends decoded checks to any existing entries
		''' and skips empty EOT pieces.
		''' </summary>
		Public Sub DecodeResponseToPosLink(ByVal szData As String)
			Dim arrSect() As String
			Dim szOpenChecks As String
			Dim iLoop As Integer
			Dim arrChecks() As String

			If (Not szData Is Nothing) Then
				arrSect = szData.Split(CChar(Chr(ETX)))
				szOpenChecks = String.Empty
				For iLoop = 0 To arrSect.Length - 1
					Select Case iLoop
						Case 0
							'--- nothing to do
						Case 1
							m_bError = CBool(arrSect(iLoop))
						Case 2
							m_szError = arrSect(iLoop)
						Case 3
							szOpenChecks = arrSect(iLoop)
					End Select
				Next


				'--- open checks are not separated by chr3
				arrChecks = szOpenChecks.Split(CChar(Chr(EOT)))

				For iLoop = 0 To arrChecks.Length - 1
					If (Not (arrChecks(iLoop) Is Nothing)) AndAlso (arrChecks(iLoop).Length > 0) Then
						Dim objRoomInfo As New cRoomInfo
						objRoomInfo.DecodeTcpSendString(arrChecks(iLoop))
						Dim iLen As Integer
						If m_arrRoomInfo Is Nothing Then
							iLen = 0
						Else
							iLen = m_arrRoomInfo.Length
						End If
						ReDim Preserve m_arrRoomInfo(iLen)
						m_arrRoomInfo(iLen) = objRoomInfo
					End If
				Next
			End If
		End Sub

		Public Sub DecodeInterfaceResponse(ByVal szData As String)
			Dim szDataBlock As String

			' Retry is cleared first, so only a wrong message type in this reply sets it. A valid
			' reply carrying an error status leaves it False.
			m_bRetry = False

			szDataBlock = cUtilities.GetDataBlock(szData, CStr(Chr(STX)), CStr(Chr(ETX)))
			Dim szStatus As String = cUtilities.GetString(szData, 4, 2)
			' The folio ID is one character at offset 6 and the name the 23 characters from offset
			' 7, both taken by position from the raw reply.
			Dim szFolioId As String = cUtilities.GetString(szData, 6, 1)
			Dim szMsgType As String = cUtilities.GetString(szData, 2, 2)
			Dim szName As String = cUtilities.GetString(szData, 7, 23)

			'--- check msg type
			If szMsgType = "01" Then
				'--- right message type returned

				Select Case szStatus
					Case "01"
						m_bError = False
						m_szError = String.Empty
						' On success the list is replaced by exactly one entry. Error statuses
						' leave any earlier entries in place.
						ReDim m_arrRoomInfo(0)
						m_arrRoomInfo(0) = New cRoomInfo
						m_arrRoomInfo(0).m_szFolioID = szFolioId
						m_arrRoomInfo(0).m_szName = szName

					Case "02"
						m_bError = True
						m_szError = "Invalid Room Number"
					Case "03"
						m_bError = True
						m_szError = "Vacant Room"
					Case "04"
						m_bError = True
						m_szError = "Occupied but checked out"
					Case "05"
						m_bError = True
						m_szError = "No Credit"

					Case Else
						m_bError = True
						m_szError = "Unknown Status " & szStatus
				End Select
			Else
				m_bError = True
				m_szError = "Invalid Msg Type " & szMsgType
				m_bRetry = True
			End If

		End Sub

		Public Function PosLinkSendString() As String
			Dim szData As String = "G" & Chr(ETX) & _
						m_szRoomNo & Chr(ETX) & _
						CStr(m_iEcrNo) & Chr(ETX) & _
						CStr(m_iPortNo) & Chr(ETX) & _
						CStr(m_bRetry) & Chr(ETX) & _
						m_szSiteID & Chr(ETX) & _
						m_szAreaID & Chr(ETX) & _
						CStr(m_lClerkID) & Chr(ETX) & _
						CStr(m_iTimeOutSeconds)
			Return (szData)
		End Function

		Public Sub DecodePacketFromPosLink(ByVal szData As String)
			Dim arrSect() As String
			Dim iLoop As Integer

			' Sections go through the cUtilities converters rather than CInt and CBool. Nothing
			' sections are skipped, and absent trailing sections keep their old values.
			If (Not szData Is Nothing) AndAlso (szData.Length > 0) Then
				arrSect = szData.Split(CChar(Chr(ETX)))
				For iLoop = 0 To arrSect.Length - 1
					If Not arrSect(iLoop) Is Nothing Then
						Select Case iLoop
							Case 0
							Case 1
								m_szRoomNo = cUtilities.StringtoString(arrSect(iLoop))
							Case 2
								m_iEcrNo = cUtilities.StringToInt(arrSect(iLoop))
							Case 3
								m_iPortNo = cUtilities.StringToInt(arrSect(iLoop))
							Case 4
								m_bRetry = cUtilities.StringToBool(arrSect(iLoop))
							Case 5
								m_szSiteID = cUtilities.StringtoString(arrSect(iLoop))
							Case 6
								m_szAreaID = cUtilities.StringtoString(arrSect(iLoop))
							Case 7
								m_lClerkID = cUtilities.StringToLong(arrSect(iLoop))
							Case 8
								m_iTimeOutSeconds = cUtilities.StringToInt(arrSect(iLoop))
						End Select
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' Packet order is SOH, then a header of port (2, zero filled), ECR (4, zero filled) and
		''' ID# plus ECR (12, space filled). Then come STX, message type 1 in two characters, R when
		''' retrying or else a space, the room in 4, 12 blanks, 0001, ETX, the checksum and EOT.
		''' </summary>
		Public Function RoomsDataString() As String
			Dim szData As String = String.Empty

			szData = Chr(SOH)

			szData &= cUtilities.FormatString(CStr(m_iPortNo), 2, False, "0")
			szData &= cUtilities.FormatString(CStr(m_iEcrNo), 4, True, "0")
			szData &= cUtilities.FormatString("ID#" & CStr(m_iEcrNo), 12, True, " ")
			szData &= Chr(STX)

			szData &= cUtilities.FormatString("1", 2, False, " ")
			If m_bRetry Then
				szData &= "R"
			Else
				szData &= " "
			End If
			szData &= cUtilities.FormatString(m_szRoomNo, 4, True, " ")
			szData &= cUtilities.FormatString(" ", 12, True, " ")
			szData &= cUtilities.FormatString("0001", 4, True, " ")
			szData &= Chr(ETX)

			' Checksum over SOH through ETX, appended before EOT, matching the heartbeat packet.
			Dim szCheckSum As String = cUtilities.CalcCheckSum(szData)
			szData &= szCheckSum
			szData &= Chr(EOT)

			Return (szData)
		End Function

		Public Class cRoomInfo

			Public m_szFolioID As String	'12 byte folio ID
			Public m_szName As String		'24 bytes of name

			Public Sub New()

			End Sub

			Public Sub DecodeTcpSendString(ByVal szData As String)
				Dim arrSect() As String
				Dim iLoop As Integer

				If (Not szData Is Nothing) Then
					arrSect = szData.Split(CChar(Chr(ENQ)))
					For iLoop = 0 To arrSect.Length - 1
						Select Case iLoop
							Case 0
								m_szFolioID = arrSect(iLoop)
							Case 1
								m_szName = arrSect(iLoop)
						End Select
					Next
				End If
			End Sub

			Public ReadOnly Property TcpSendString() As String
				Get
					Return (m_szFolioID & Chr(ENQ) & m_szName)
				End Get
			End Property
		End Class
	End Class

	''' <summary>
	''' Room charge posting. AddItem builds the category totals, RoomsDataString sends them with tax
	''' and service charge, and a successful reply supplies the interface check number.
	''' </summary>
	Public Class cRoomCharge

		'--- from POS
		Public m_szRoomNo As String			'--- Room no.
		Public m_iEcrNo As Integer			'--- Ecr no.
		Public m_iPortNo As Integer			'--- Port no.
		Public m_bRetry As Boolean			'--- Retry required
		Public m_szSiteID As String			'--- Site id.
		Public m_szAreaID As String			'--- Area id.
		Public m_lClerkID As Long			'--- Clerk id.
		Public m_iTimeOutSeconds As Integer	'--- Timeout period in seconds.

		Public m_iCheckNo As Integer			'Poslink's own internal check no -- for error handling
		Public m_iTenderKey As Integer			'Which tender key this tender was assigned to in the P1_Tenders table.
		Public m_dMediaTotal As Double			'Amount of tender -- plus service charge if in plus service charge mode
		Public m_szExpDate As String			'Expiry date
		Public m_szFolioData As String			'Folio data
		'--- to POS
		Public m_bError As Boolean			'Did a error happen? (if true these following fields won't be filled in)
		Public m_szError As String			'Error string if error happened.
		Public m_szCheckNo As String			'Interface check no.
		Public m_lTransNo As Long				'result transaction no.
		Public m_dCalcServiceCharge As Double	'New calculated service charge based upon all categories.
		Public m_dDiscTotal As Double			'Amount of the discount.
		Public m_iGuestNumber As Integer		'The number of guests.
		Public m_dCatTotal1 As Double			'Total of the first category (the special category which changes often)
		Public m_dCatTotal2 As Double			'Total of the second category (the service charge category)
		Public m_dCatTotal3 As Double			'Total of the third category (the tips category)
		Public m_dCatTotal4 As Double			'Total of the fourth category (the calculated service charge) -- not used
		Public m_dTaxTotal As Double			'The tax total.

		''' <summary>
		''' Error text and check number start empty, so reads before any decode get empty strings
		''' rather than Nothing.
		''' </summary>
		Public Sub New()
			m_szError = String.Empty
			m_szCheckNo = String.Empty
		End Sub

		'--- Add an item for posting (category / section totals)
		Public Sub AddItem(ByVal iQty As Integer, _
						   ByVal iShiftNo As Integer, ByVal dSingleVal As Decimal, _
						   ByVal szDesc As String, ByVal szPostingCode As String)
			' Posting codes 1, 2 and 3 go to their own totals, and any other code, Nothing
			' included, falls into category 1. The value is converted to Double and multiplied by
			' quantity. For example, qty 2 at 4.50 with code 2 adds 9 to m_dCatTotal2. Totals only
			' accumulate, so a reused object keeps earlier items, and a negative quantity lowers a
			' total.
			Select Case szPostingCode
				Case "1"
					m_dCatTotal1 += CDbl(dSingleVal) * iQty

				Case "2"
					m_dCatTotal2 += CDbl(dSingleVal) * iQty

				Case "3"
					m_dCatTotal3 += CDbl(dSingleVal) * iQty

				Case Else
					m_dCatTotal1 += CDbl(dSingleVal) * iQty
			End Select
		End Sub

		Public Sub DecodeInterfaceResponse(ByVal szData As String)
			Dim szDataBlock As String

			szDataBlock = cUtilities.GetDataBlock(szData, CStr(Chr(STX)), CStr(Chr(ETX)))
			' Type 02 is the only accepted message type. On status 01 the six characters at offset
			' 6 become m_szCheckNo, and on any other outcome m_szCheckNo keeps its previous value.
			Dim szStatus As String = cUtilities.GetString(szData, 4, 2)
			Dim szCheckNo As String = cUtilities.GetString(szData, 6, 6)
			Dim szMsgType As String = cUtilities.GetString(szData, 2, 2)

			'--- check msg type
			If szMsgType = "02" Then
				'--- right message type returned

				Select Case szStatus
					Case "01"
						m_bError = False
						m_szError = String.Empty
						m_szCheckNo = szCheckNo

					Case "02"
						m_bError = True
						m_szError = "Invalid Room Number"
					Case "03"
						m_bError = True
						m_szError = "Vacant Room"
					Case "04"
						m_bError = True
						m_szError = "Occupied but checked out"
					Case "05"
						m_bError = True
						m_szError = "No Credit"

					Case Else
						m_bError = True
						m_szError = "Unknown Status " & szStatus
				End Select
			Else
				m_bError = True
				m_szError = "Invalid Msg Type " & szMsgType
			End If

		End Sub

		Public Function PosLinkSendString() As String
			' Charge request is C plus the same eight fields as the enquiry. Then come transaction
			' no., guests, three category totals, tax, service charge, check no., tender key,
			' media total, expiry, folio data and discount, each followed by ETX.
			' DecodePacketFromPosLink's indexes 9 to 21 follow this order, not the declaration
			' order.
			Dim szData As String = "C" & Chr(ETX) & _
									m_szRoomNo & Chr(ETX) & _
									CStr(m_iEcrNo) & Chr(ETX) & _
									CStr(m_iPortNo) & Chr(ETX) & _
									CStr(m_bRetry) & Chr(ETX) & _
									m_szSiteID & Chr(ETX) & _
									m_szAreaID & Chr(ETX) & _
									CStr(m_lClerkID) & Chr(ETX) & _
									CStr(m_iTimeOutSeconds) & Chr(ETX) & _
									CStr(m_lTransNo) & Chr(ETX) & _
									CStr(m_iGuestNumber) & Chr(ETX) & _
									CStr(m_dCatTotal1) & Chr(ETX) & _
									CStr(m_dCatTotal2) & Chr(ETX) & _
									CStr(m_dCatTotal3) & Chr(ETX) & _
									CStr(m_dTaxTotal) & Chr(ETX) & _
									CStr(m_dCalcServiceCharge) & Chr(ETX) & _
									CStr(m_iCheckNo) & Chr(ETX) & _
									CStr(m_iTenderKey) & Chr(ETX) & _
									CStr(m_dMediaTotal) & Chr(ETX) & _
									m_szExpDate & Chr(ETX) & _
									m_szFolioData & Chr(ETX) & _
									CStr(m_dDiscTotal) & Chr(ETX)
			Return (szData)
		End Function

		Public Sub DecodePacketFromPosLink(ByVal szData As String)
			Dim arrSect() As String
			Dim iLoop As Integer

			' The trailing ETX yields an empty section 22, which no case reads. Nothing sections
			' are skipped and missing ones keep old values.
			If (Not szData Is Nothing) AndAlso (szData.Length > 0) Then
				arrSect = szData.Split(CChar(Chr(ETX)))
				For iLoop = 0 To arrSect.Length - 1
					If Not arrSect(iLoop) Is Nothing Then
						Select Case iLoop
							Case 0
							Case 1
								m_szRoomNo = cUtilities.StringtoString(arrSect(iLoop))
							Case 2
								m_iEcrNo = cUtilities.StringToInt(arrSect(iLoop))
							Case 3
								m_iPortNo = cUtilities.StringToInt(arrSect(iLoop))
							Case 4
								m_bRetry = cUtilities.StringToBool(arrSect(iLoop))
							Case 5
								m_szSiteID = cUtilities.StringtoString(arrSect(iLoop))
							Case 6
								m_szAreaID = cUtilities.StringtoString(arrSect(iLoop))
							Case 7
								m_lClerkID = cUtilities.StringToLong(arrSect(iLoop))
							Case 8
								m_iTimeOutSeconds = cUtilities.StringToInt(arrSect(iLoop))
							Case 9
								m_lTransNo = cUtilities.StringToLong(arrSect(iLoop))
							Case 10
								m_iGuestNumber = cUtilities.StringToInt(arrSect(iLoop))
							Case 11
								m_dCatTotal1 = cUtilities.StringToDouble(arrSect(iLoop))
							Case 12
								m_dCatTotal2 = cUtilities.StringToDouble(arrSect(iLoop))
							Case 13
								m_dCatTotal3 = cUtilities.StringToDouble(arrSect(iLoop))
							Case 14
								m_dTaxTotal = cUtilities.StringToDouble(arrSect(iLoop))
							Case 15
								m_dCalcServiceCharge = cUtilities.StringToDouble(arrSect(iLoop))
							Case 16
								m_iCheckNo = cUtilities.StringToInt(arrSect(iLoop))
							Case 17
								m_iTenderKey = cUtilities.StringToInt(arrSect(iLoop))
							Case 18
								m_dMediaTotal = cUtilities.StringToDouble(arrSect(iLoop))
							Case 19
								m_szExpDate = cUtilities.StringtoString(arrSect(iLoop))
							Case 20
								m_szFolioData = cUtilities.StringtoString(arrSect(iLoop))
							Case 21
								m_dDiscTotal = cUtilities.StringToDouble(arrSect(iLoop))
						End Select
					End If
				Next
			End If
		End Sub

		Public Sub DecodeResponseToPosLink(ByVal szData As String)
			Dim arrSect() As String
			Dim iLoop As Integer

			If (Not szData Is Nothing) Then
				' Section 3 goes through CLng, so it must be numeric. ResponseToPosLink always
				' writes CStr of a Long there, while the check number is kept as text.
				arrSect = szData.Split(CChar(Chr(ETX)))
				For iLoop = 0 To arrSect.Length - 1
					Select Case iLoop
						Case 0
							'--- nothing to do
						Case 1
							m_bError = CBool(arrSect(iLoop))
						Case 2
							m_szError = arrSect(iLoop)
						Case 3
							m_lTransNo = CLng(arrSect(iLoop))
						Case 4
							m_szCheckNo = arrSect(iLoop)
					End Select
				Next
			End If
		End Sub

		Public ReadOnly Property ResponseToPosLink() As String
			Get
				Dim szData As String

				' Reply layout is C, error flag, error text, transaction no. and interface check
				' no., each ended by ETX, so DecodeResponseToPosLink finds them at sections 1 to
				' 4.
				szData = String.Empty & "C" & (Chr(ETX))
				szData &= CStr(m_bError) & Chr(ETX)
				szData &= m_szError & Chr(ETX)
				szData &= CStr(m_lTransNo) & Chr(ETX)
				szData &= m_szCheckNo & Chr(ETX)
				Return (szData)
			End Get
		End Property


		''' <summary>
		''' Uses the same 18-character header as the enquiry, then message type 02 and the retry
		''' marker. The transaction number appears twice as a six-digit post check number, once near
		''' the start and once at the end of the body.
		''' </summary>
		Public Function RoomsDataString() As String
			Dim szData As String = String.Empty

			szData &= Chr(SOH)

			szData &= cUtilities.FormatString(CStr(m_iPortNo), 2, False, "0")
			szData &= cUtilities.FormatString(CStr(m_iEcrNo), 4, True, "0")
			szData &= cUtilities.FormatString("ID#" & CStr(m_iEcrNo), 12, True, " ")
			szData &= Chr(STX)

			szData &= cUtilities.FormatString("02", 2, False, " ")
			If m_bRetry Then
				szData &= "R"
			Else
				szData &= " "
			End If

			szData &= cUtilities.FormatString("00", 2, True, " ")		'always "00" for request packets
			szData &= cUtilities.FormatString("1", 1, True, " ")		'always for requests
			szData &= cUtilities.FormatString(CStr(m_lTransNo), 6, False, "0") 'post check number goes here -- the transaction number from online inquiry response

			szData &= cUtilities.FormatString("001", 3, True, " ")		'always 001 for  request packets
			szData &= cUtilities.FormatString("016", 3, True, " ")		'always 016 for request packets

			szData &= cUtilities.FormatString(m_szRoomNo, 4, True, " ")

			szData &= cUtilities.FormatString(" ", 18, True, " ")       'unused data

			szData &= cUtilities.FormatString("0", 4, True, "0")        'unused data
			szData &= cUtilities.FormatString(CStr(m_iGuestNumber), 1, False, "0") 'guest number
			szData &= cUtilities.FormatString("0", 3, True, "0")        'unused data

			'category totals, service charge and tax, in major units
			szData &= cUtilities.FormatValAsString(m_dCatTotal1, 8, "0")   'category 1 totals
			szData &= cUtilities.FormatValAsString(m_dCatTotal2, 8, "0")   'category 2 totals
			szData &= cUtilities.FormatValAsString(m_dCatTotal3, 8, "0")   'category 3 totals
			szData &= cUtilities.FormatValAsString(m_dCalcServiceCharge, 8, "0") ' calculated service charge
			szData &= cUtilities.FormatValAsString(m_dTaxTotal, 8, "0")  'tax 1 total
			szData &= cUtilities.FormatString("0", 43, True, "0")       'bunch of unused fields

			szData &= cUtilities.FormatString("N", 1, True, "0")        'YES / NO / Ignore
			szData &= cUtilities.FormatString(" ", 1, True, " ")        'which folio?

			szData &= cUtilities.FormatString(CStr(m_lTransNo), 6, False, "0") 'post check number
			szData &= Chr(ETX)
			' Checksum over SOH through ETX, placed between ETX and EOT as in the other two
			' packets.
			Dim szCheckSum As String = cUtilities.CalcCheckSum(szData)
			szData &= szCheckSum
			szData &= Chr(EOT)

			Return (szData)
		End Function
	End Class
End Class
