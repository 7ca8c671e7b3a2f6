''' <summary>
''' Holds one seating area's settings as read from a database row: area number, description, price
''' level, reservation code, printer and keyboard numbers, and a set of boolean options.
''' InitFromDatabase fills every field from the current cRecordset row and unpacks the two packed
''' flag columns into the individual booleans. The properties then expose those values. Setters
''' change only this in-memory object, since no member here writes anything back. Options without a
''' setter can only come from the row.
''' </summary>
Public Class cSeatingAreasRec

	''' <summary>
	''' Stored as a number in TransPrintMode. By declaration order eDontPrint is 0, ePrintOnStore 1
	''' and ePrintOnFinalize 2, so reordering these members changes what stored values mean.
	''' </summary>
	Public Enum eTransactionReceiptPrint
		eDontPrint
		ePrintOnStore
		ePrintOnFinalize
	End Enum

	' Fields:
	Dim m_lAreaNo As Integer
	Dim m_szDescription As String
	Dim m_iPriceLevel As Integer
	Dim m_bAdjustPreviousPrices As Boolean
	Dim m_szResCode As String
	''' <summary>
	''' Packed flag values kept as read. No property exposes them, only the booleans unpacked from
	''' them in InitFromDatabase.
	''' </summary>
	Dim m_lFlags1 As Long
	Dim m_lFlags2 As Long
	Dim m_bPromptForLoyaltyCard As Boolean
	Dim m_bIgnoreFromDepositReturnScheme As Boolean
	Dim m_bAdjustPreviousAreas As Boolean
	Dim m_bPromptForName As Boolean
	Dim m_bPromptForPhone As Boolean
	Dim m_bPrintRed As Boolean
	Dim m_bPrintDblHeight As Boolean
	Dim m_bPromptForCollectionTime As Boolean
	Dim m_bDontSendToKPSOnStoreSend As Boolean
	Dim m_bAllocateOrderNumber As Boolean
	Dim m_bSendToTab As Boolean
	Dim m_eTransPrintMode As eTransactionReceiptPrint
	Dim m_lTransPrinterNo As Long
	Dim m_lQuickServiceKeyboardNo As Long
	Dim m_lMainKeyboardNo As Long
	Dim m_bProhibitTrackTransfer As Boolean
	Dim m_bIgnoreResTableLink As Boolean
	Dim m_bCompulsoryTables As Boolean
	Dim m_bCompulsoryCovers As Boolean
	Dim m_bDontPrintOnReceipt As Boolean
	Dim m_bDontPrintOnKP As Boolean

	Public ReadOnly Property DontPrintOnReceipt() As Boolean
		Get
			Return m_bDontPrintOnReceipt
		End Get
	End Property
	Public ReadOnly Property DontPrintOnKP() As Boolean
		Get
			Return m_bDontPrintOnKP
		End Get
	End Property
	Public ReadOnly Property CompulsoryTables() As Boolean
		Get
			Return m_bCompulsoryTables
		End Get
	End Property
	Public ReadOnly Property CompulsoryCovers() As Boolean
		Get
			Return m_bCompulsoryCovers
		End Get
	End Property

	''' <summary>
	''' Returns the raw stored description, which can be Nothing or empty, unlike Description, which
	''' falls back to a generated name.
	''' </summary>
	Public Overrides Function ToString() As String
		Return m_szDescription
	End Function

	Public ReadOnly Property IgnoreResTableLink() As Boolean
		Get
			Return m_bIgnoreResTableLink
		End Get
	End Property

	Public ReadOnly Property MainKeyboardNo() As Long
		Get
			Return m_lMainKeyboardNo
		End Get
	End Property

	Public ReadOnly Property QuickServiceKeyboardNo() As Long
		Get
			Return m_lQuickServiceKeyboardNo
		End Get
	End Property

	Public ReadOnly Property TransPrinterNo() As Long
		Get
			Return m_lTransPrinterNo
		End Get
	End Property

	Public ReadOnly Property TransPrintMode() As eTransactionReceiptPrint
		Get
			Return m_eTransPrintMode
		End Get
	End Property

	Public Property PromptForLoyaltyCard() As Boolean
		Get
			Return m_bPromptForLoyaltyCard
		End Get
		Set(ByVal Value As Boolean)
			m_bPromptForLoyaltyCard = Value
		End Set
	End Property

	Public Property IgnoreFromDepositReturnScheme() As Boolean
		Get
			Return m_bIgnoreFromDepositReturnScheme
		End Get
		Set(ByVal Value As Boolean)
			m_bIgnoreFromDepositReturnScheme = Value
		End Set
	End Property

	Public Property AdjustPreviousAreas() As Boolean
		Get
			Return m_bAdjustPreviousAreas
		End Get
		Set(ByVal Value As Boolean)
			m_bAdjustPreviousAreas = Value
		End Set
	End Property

	Public Property PrintRed() As Boolean
		Get
			Return m_bPrintRed
		End Get
		Set(ByVal Value As Boolean)
			m_bPrintRed = Value
		End Set
	End Property

	Public Property PrintDBLHeight() As Boolean
		Get
			Return m_bPrintDblHeight
		End Get
		Set(ByVal Value As Boolean)
			m_bPrintDblHeight = Value
		End Set
	End Property

	Public Property PromptForName() As Boolean
		Get
			Return m_bPromptForName
		End Get
		Set(ByVal Value As Boolean)
			m_bPromptForName = Value
		End Set
	End Property

	Public Property PromptForPhone() As Boolean
		Get
			Return m_bPromptForPhone
		End Get
		Set(ByVal Value As Boolean)
			m_bPromptForPhone = Value
		End Set
	End Property

	Public Property AllocateOrderNumber() As Boolean
		Get
			Return m_bAllocateOrderNumber
		End Get
		Set(ByVal Value As Boolean)
			m_bAllocateOrderNumber = Value
		End Set
	End Property


	Public Property PromptForCollectionTime() As Boolean
		Get
			Return m_bPromptForCollectionTime
		End Get
		Set(ByVal Value As Boolean)
			m_bPromptForCollectionTime = Value
		End Set
	End Property

	Public Property SendToTab() As Boolean
		Get
			Return m_bSendToTab
		End Get
		Set(ByVal Value As Boolean)
			m_bSendToTab = Value
		End Set
	End Property

	Public Property ProhibitTrackTransfer() As Boolean
		Get
			Return m_bProhibitTrackTransfer
		End Get
		Set(ByVal Value As Boolean)
			m_bProhibitTrackTransfer = Value
		End Set
	End Property

	Public Property DontSendToKPSOnStoreSend() As Boolean
		Get
			Return m_bDontSendToKPSOnStoreSend
		End Get
		Set(ByVal Value As Boolean)
			m_bDontSendToKPSOnStoreSend = Value
		End Set
	End Property

	Public Property AreaNo() As Integer
		Get
			Return m_lAreaNo
		End Get
		Set(ByVal Value As Integer)
			m_lAreaNo = Value
		End Set
	End Property

	''' <summary>
	''' Never returns Nothing: a missing code reads as an empty string, so callers can compare or
	''' concatenate without a null check.
	''' </summary>
	Public ReadOnly Property ResCode() As String
		Get
			If m_szResCode Is Nothing Then
				ResCode = String.Empty
			Else
				ResCode = m_szResCode
			End If
		End Get
	End Property


	Public Property Description() As String
		Get
			' Normalises a missing description to empty in the field itself, so later reads of the
			' field, including ToString, see empty rather than Nothing.
			If m_szDescription Is Nothing Then m_szDescription = String.Empty
			' A blank description is replaced by a name built from the area number, so area 4 with
			' no description reads as "Seating Area 4". The field itself stays empty.
			If m_szDescription.Length = 0 Then
				Description = "Seating Area " & m_lAreaNo
			Else
				Description = m_szDescription
			End If
		End Get
		Set(ByVal Value As String)
			m_szDescription = Value
		End Set
	End Property

	Public Property PriceLevel() As Integer
		Get
			PriceLevel = m_iPriceLevel
		End Get
		Set(ByVal Value As Integer)
			m_iPriceLevel = Value
		End Set
	End Property

	Public Property AdjustPreviousPrices() As Boolean
		Get
			AdjustPreviousPrices = m_bAdjustPreviousPrices
		End Get
		Set(ByVal Value As Boolean)
			m_bAdjustPreviousPrices = Value
		End Set
	End Property

	''' <summary>
	''' Reads the row at the recordset's current position into this object, overwriting every field.
	''' The row must hold all the named columns, and the recordset is not moved.
	''' </summary>
	Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
		m_lAreaNo = dbRec.IntValue("AreaNo")
		m_szDescription = dbRec.StringValue("Description")
		m_iPriceLevel = dbRec.IntValue("PriceLevelNo")
		m_bAdjustPreviousPrices = dbRec.BoolValue("AdjustPreviousPrices")
		m_szResCode = dbRec.StringValue("ResCode")
		m_lFlags1 = dbRec.LongValue("Flags1")
		m_lFlags2 = dbRec.LongValue("Flags2")
		' Unpacks Flags1 into sixteen booleans passed by reference. Each boolean's place in the
		' argument list ties it to a part of the stored value, so reordering the list would change
		' which option each stored setting turns on.
		cRecordset.ConvertDecimalToFlag(m_lFlags1, m_bPromptForLoyaltyCard, m_bPromptForName, m_bPromptForPhone, m_bPromptForCollectionTime, _
			m_bDontSendToKPSOnStoreSend, m_bAllocateOrderNumber, m_bSendToTab, m_bProhibitTrackTransfer, m_bIgnoreResTableLink, m_bAdjustPreviousAreas, m_bPrintRed, _
			m_bPrintDblHeight, m_bCompulsoryTables, m_bCompulsoryCovers, m_bDontPrintOnReceipt, m_bDontPrintOnKP)
		' Flags2 carries only the deposit return scheme option here.
		cRecordset.ConvertDecimalToFlag(m_lFlags2, m_bIgnoreFromDepositReturnScheme)

		m_lTransPrinterNo = dbRec.LongValue("TransPrinterNo")
		' The stored number is assigned straight into the enum with no range check, so a value
		' outside 0 to 2 is kept as it is.
		m_eTransPrintMode = dbRec.LongValue("TransPrintMode")
		m_lMainKeyboardNo = dbRec.LongValue("MainKeyboardNo")
		m_lQuickServiceKeyboardNo = dbRec.LongValue("QuickServiceKeyboardNo")

	End Sub

End Class
