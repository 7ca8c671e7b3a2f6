' Queues copies of transaction lines and later totals them for reporting, from a caller that may
' run the totalling inline or on a background thread. AddItem reads a cTransItem's properties into
' a new cProcessItem and appends it to m_arrItems, flagging no-sale lines. ProcessItems stores the
' caller's context (paths, dates, ECR, transaction, error object) in shared fields, builds a file
' GUID and then calls ProcessItemsThread, which reads those fields. GetOffset turns a queued item
' into a numeric slot for a given report type, using either an item field, a fixed number, or a
' time band from TimeZoneOffset. Items must be queued with AddItem before ProcessItems is called,
' and GetOffset relies on m_lRefundClerkManagerOverride having been set by ProcessItems.
Imports System.Threading

Partial Public Class cReportTotals
	Inherits cRecordset

	''' <summary>
	''' Takes a snapshot of the line: each property is read once here, so the queued entry holds the
	''' values as they were at this call. A Nothing item is ignored without error and nothing is
	''' queued or flagged.
	''' </summary>
	Public Sub AddItem(ByRef objItem As cTransItem, ByVal dtBusDate As Date, ByVal iTerminalNo As Integer, ByVal bRecalledTrans As Boolean)
		Dim objnewItem As cProcessItem

		If Not objItem Is Nothing Then

			'New item
			objnewItem = New cProcessItem()
			' The terminal number comes from the caller rather than from the item, so one
			' transaction's lines can be queued under a given terminal.
			objnewItem.m_iTerminalNo = iTerminalNo

			'Add properties to new item
			objnewItem.m_dQty = objItem.Quantity
			objnewItem.m_dStockQty = objItem.StockQuantity
			objnewItem.m_dValue = objItem.TotalValue
			objnewItem.m_dCompedValue = objItem.CompValue
			objnewItem.m_eLineType = objItem.LineType
			objnewItem.m_eAddSource = objItem.AddSource
			objnewItem.m_bHiddenOnJournal = objItem.HiddenOnJournal
			objnewItem.m_eLineSalesType = objItem.LineSalesType
			objnewItem.m_eLineSalesMode = objItem.LineSalesMode
			objnewItem.m_bStored = objItem.Stored
			objnewItem.m_dPluWeight = objItem.PluWeight
			objnewItem.m_lPriceLevel = objItem.PriceLevel
			objnewItem.m_iModifierNo = objItem.ModifierNo

			objnewItem.m_iCompCode = objItem.CompCode
			objnewItem.m_iCIDType = objItem.CIDType
			objnewItem.m_lOffset = objItem.Offset
			objnewItem.m_bAddsToSubTotal = objItem.AddToSubTotal
			objnewItem.m_lCorrectReason = objItem.ErrorCorrectReason
			objnewItem.m_lClerkManagerOverride = objItem.ClerkManagerOverride
			objnewItem.m_iSoldOnECR = objItem.EcrSoldItem

			objnewItem.m_lClerkSoldItem = objItem.ClerkSoldItem
			objnewItem.m_lClerkCorrectedItem = objItem.ClerkCorrectedItem
			objnewItem.m_lClerkCompedItem = objItem.ClerkCompedItem
			objnewItem.m_lAdjustmentNo = objItem.AdjustmentNo
			objnewItem.m_lMajorGroup = objItem.MajorGroup
			objnewItem.m_lSalesGroup = objItem.SalesGroup

			objnewItem.m_lPrimaryGroup = objItem.PrimaryGroup
			objnewItem.m_szTimeSold = objItem.TimeSold

			objnewItem.m_lRefundReason = objItem.RefundReason
			objnewItem.m_lReasonCode = objItem.ReasonCode
			objnewItem.m_lTaxNo = objItem.TaxNo
			objnewItem.m_lTaxGroupNo = objItem.TaxGroupNo
			objnewItem.m_lSeatingArea = objItem.SeatingArea
			objnewItem.m_lAdjustmentReason = objItem.AdjustmentReason
			objnewItem.m_lIntervalNo = objItem.IntervalNumber

			objnewItem.m_lPaidOutReason = objItem.PaidOutReason
			objnewItem.m_iHourSold = objItem.HourSold

			objnewItem.m_bServiceCharge = objItem.IsServiceCharge

			objnewItem.m_eCorrectionStatus = objItem.CorrectedStatus
			objnewItem.m_eRefundType = objItem.RefundType
			objnewItem.m_szAltDesc = objItem.AltDescription
			objnewItem.m_dTaxTotalAddOn = objItem.TaxTotalAddOn
			objnewItem.m_dTaxTotalNonAddOn = objItem.TaxTotalNonAddOn
			objnewItem.m_szStringData1 = objItem.StringData1
			objnewItem.m_szEFTCardScheme = objItem.EFTCardScheme
			objnewItem.m_dStockModifier = objItem.StockModifier
			' Recall status applies to the whole transaction, so it is passed in per call instead
			' of being read from the item.
			objnewItem.m_bRecalledTrans = bRecalledTrans

			' Marks the source line as already recorded, so the caller can tell which lines have
			' been queued.
			objItem.SalesRecorded = True

			m_arrItems.Add(objnewItem)
			' m_bIsNoSale is only ever set to True here; this method never clears it, so one
			' no-sale line flags the whole batch.
			If objItem.LineType = cTransItem.eLineTypes.eNoSale Then
				m_bIsNoSale = True
			End If
		End If
	End Sub

	''' <summary>
	''' Fills in the shared error object only when one was supplied, but always writes to the EPOS
	''' error log using m_szAppPath, which ProcessItems sets before anything here can fail.
	''' </summary>
	Private Sub ShowError(ByVal szTitle As String, ByVal szMsg As String)
		If Not m_objPosError Is Nothing Then
			m_objPosError.Title = szTitle
			m_objPosError.HasError = True
			m_objPosError.HaltApplication = True
			m_objPosError.ErrorMessage = szMsg
		End If
		cLog.Log(m_szAppPath, cLog.eLogType.eEposErrors, szTitle & " - " & szMsg)
	End Sub

	''' <summary>
	''' Returns False only when the background thread cannot be started; with work running on a
	''' thread, True means the thread started, not that totalling finished. With both queues empty
	''' it only records the per-call settings and returns True.
	''' </summary>
	Public Function ProcessItems(ByVal szAppPath As String, ByVal dtBusDate As Date, ByVal bSendTransactions As Boolean, ByVal objTransaction As cTransaction, ByVal objThisEcr As cECRRec, ByVal bAlertOnError As Boolean, ByVal iSendSalesToTerminal As Integer, ByVal lTransactionNo As Long, ByVal bSalesByTransaction As Boolean, ByVal bFinal As Boolean, ByRef objPosError As cPosError, ByVal iSessionNo As Integer, ByVal bOnThread As Boolean) As Boolean
		Dim bResult As Boolean = True

		m_iSendSalesToTerminal = iSendSalesToTerminal
		m_bSalesByTransaction = bSalesByTransaction
		m_bFinal = bFinal
		' Reset on every call so a refund override from an earlier transaction cannot leak into
		' the ClerkManagerRefundOverride slot chosen by GetOffset.
		m_lRefundClerkManagerOverride = 0
		m_objPosError = objPosError
		m_iSessionNo = iSessionNo

		If bFinal Then
			cLog.Log(szAppPath, cLog.eLogType.eCompleteTransaction, "In ProcessItems")
		End If

		' Both the new-item queue and m_arrAllItems count, so processing runs if either holds
		' entries.
		If m_arrItems.Count + m_arrAllItems.Count > 0 Then
			' Counted before the work starts; the count is undone below only if the thread fails
			' to start.
			m_lProcessCount += 1
			m_szAppPath = szAppPath
			m_dtBusDate = dtBusDate
			m_bSendTransactions = bSendTransactions
			m_objTransaction = objTransaction
			m_objThisEcr = objThisEcr
			m_bAlertOnError = bAlertOnError

			' Only a refund transaction supplies the manager override used for refund totals;
			' otherwise it stays 0.
			If objTransaction.RefundFlags.IsRefund Then
				m_lRefundClerkManagerOverride = objTransaction.RefundFlags.m_lClerkManagerOverride
			End If

			' Prefix is the business date as year, two-digit month and two-digit day, then the ECR
			' number padded to three digits, for example month 3 becomes "03" and ECR 7 becomes
			' "007". A dash and a fresh GUID follow, so each call gets a distinct name even for
			' the same date and terminal.
			m_szFileGUID = String.Empty
			m_szFileGUID &= dtBusDate.Year.ToString()
			m_szFileGUID &= dtBusDate.Month.ToString().PadLeft(2, "0"c)
			m_szFileGUID &= dtBusDate.Day.ToString().PadLeft(2, "0"c)
			m_szFileGUID &= m_objThisEcr.EcrNo.ToString().PadLeft(3, "0"c)
			m_szFileGUID = m_szFileGUID & "-" & System.Guid.NewGuid().ToString()

			' Covers are taken from the transaction once here so the totalling code reads a stored
			' value.
			m_iCovers = objTransaction.Covers(True)

			' A positive send-to-terminal number forces inline processing even when bOnThread is
			' True.
			If m_iSendSalesToTerminal > 0 Then
				ProcessItemsThread()
			ElseIf bOnThread Then
				' The thread reads the shared fields set above, so they must all be assigned
				' before Start.
				Dim objThread As New Thread(New ThreadStart(AddressOf ProcessItemsThread))
				objThread.Name = "ReportTotals ProcessItemsThread"
				objThread.Priority = ThreadPriority.BelowNormal
				Try
					objThread.Start()
				Catch ex As Exception
					bResult = False
					ShowError("Sales Error", "Report Thread Start Error: " & ex.Message)
					' Undoes the increment above because no processing run will happen.
					m_lProcessCount -= 1
				End Try
			Else
				ProcessItemsThread()
			End If
		End If

		If bFinal Then
			cLog.Log(szAppPath, cLog.eLogType.eCompleteTransaction, "Out ProcessItems")
		End If

		Return bResult
	End Function

	''' <summary>
	''' Maps a sold time to a 15-minute band number from TimeBands. The string is left-padded to
	''' four characters; hour is read from characters 1-2 and minute from characters 4-5, so "09:45"
	''' gives 9 and 45. Non-numeric text reads as 0 through Val. Returns 0 when no band matches.
	''' </summary>
	Private Function TimeZoneOffset(ByVal szTimeSold As String) As Integer
		If szTimeSold.Length < 4 Then
			szTimeSold = szTimeSold.PadLeft(4, "0"c)
		End If

		Dim iHour As Integer = CInt(Val(Mid(szTimeSold, 1, 2)))
		Dim iMinute As Integer = CInt(Val(Mid(szTimeSold, 4, 2)))
		' Seconds come from the current clock, so a time exactly on a band's end minute can fall
		' either side of that boundary only through the seconds part.
		Dim tsTime As New TimeSpan(iHour, iMinute, Now.Second)
		Dim iBand As Integer
		Dim iReturn As Integer
		Dim objBand As cTimeBand

		' The loop starts at index 1, so element 0 of TimeBands is never tested. A band matches
		' when the time is at or after its start and before its end.
		For iBand = 1 To TimeBands.TimeBands.Length - 1
			objBand = TimeBands.TimeBands(iBand)
			If tsTime >= objBand.m_tTimeFrom And tsTime < objBand.m_tTimeTo Then
				iReturn = objBand.m_i15MinBand
				Exit For
			End If
		Next

		Return iReturn
	End Function

	''' <summary>
	''' Item-based report types return the matching field of the queued item; the rest return a
	''' fixed number whatever the item holds. The same number can appear for different report types,
	''' for example 2 for Refunds, AgeVerificationFail and GrossTotal2. Any report type not listed
	''' returns 0.
	''' </summary>
	Private Function GetOffset(ByVal objProcessItem As cProcessItem, ByVal eReportType As eNumReportTypes, ByVal objReport As cReports) As Long
		Dim lOffset As Long = 0

		Select Case eReportType
			Case eNumReportTypes.ItemOffset
				lOffset = objProcessItem.m_lOffset
			Case eNumReportTypes.PriceLevel
				lOffset = objProcessItem.m_lPriceLevel
			Case eNumReportTypes.Modifier
				lOffset = objProcessItem.m_iModifierNo
			Case eNumReportTypes.CompReason
				lOffset = objProcessItem.m_iCompCode
			Case eNumReportTypes.None
				lOffset = 0
			Case eNumReportTypes.CID
				lOffset = objProcessItem.m_iCIDType
			Case eNumReportTypes.PLU
				lOffset = objProcessItem.m_lOffset
			Case eNumReportTypes.Medias
				lOffset = objProcessItem.m_lOffset
			Case eNumReportTypes.Clerk
				lOffset = objProcessItem.m_lClerkSoldItem
			Case eNumReportTypes.ClerkCorrected
				lOffset = objProcessItem.m_lClerkCorrectedItem
			Case eNumReportTypes.ClerkComped
				lOffset = objProcessItem.m_lClerkCompedItem
			Case eNumReportTypes.Adjustment
				lOffset = objProcessItem.m_lAdjustmentNo
			Case eNumReportTypes.MajorGroups
				lOffset = objProcessItem.m_lMajorGroup
			Case eNumReportTypes.SalesGroups
				lOffset = objProcessItem.m_lSalesGroup
			Case eNumReportTypes.Corrections
				lOffset = 1
			Case eNumReportTypes.VoidTransactions
				lOffset = 12
			Case eNumReportTypes.EFTCashBack
				lOffset = 14
			Case eNumReportTypes.EFTCharityDonation
				lOffset = 25
			Case eNumReportTypes.OnAccount
				lOffset = 15
			Case eNumReportTypes.PaidOut
				lOffset = 16
			Case eNumReportTypes.DRSPaidOut
				lOffset = 30
			Case eNumReportTypes.PaidIn
				lOffset = 18
			Case eNumReportTypes.RoomSettlements
				lOffset = 19
			Case eNumReportTypes.Complimentary
				lOffset = 20
			Case eNumReportTypes.SaleRoundingAdjustment
				lOffset = 22
			Case eNumReportTypes.Float
				lOffset = 17
			Case eNumReportTypes.EFTGratuity
				lOffset = 13
			Case eNumReportTypes.Refunds
				lOffset = 2
			Case eNumReportTypes.Voids
				lOffset = 11
			Case eNumReportTypes.NoSale
				lOffset = 3
			Case eNumReportTypes.Training
				lOffset = 4
			Case eNumReportTypes.CorrectionsAfterStore
				lOffset = 5
			Case eNumReportTypes.TransactionCount
				lOffset = 6
			Case eNumReportTypes.Tips
				lOffset = 7
			Case eNumReportTypes.RemovedServiceCharge
				lOffset = 8
			Case eNumReportTypes.Covers
				lOffset = 9
			Case eNumReportTypes.ServiceCharge
				lOffset = 10
			' Only this case does work beyond a field read, parsing the stored sold time into a
			' band.
			Case eNumReportTypes.TimeZoned
				lOffset = TimeZoneOffset(objProcessItem.m_szTimeSold)
			Case eNumReportTypes.AgeVerificationFail
				lOffset = 2
			Case eNumReportTypes.AgeVerificationPass
				lOffset = 1
			Case eNumReportTypes.Tax
				lOffset = objProcessItem.m_lOffset
			Case eNumReportTypes.GrossTotal1
				lOffset = 1
			Case eNumReportTypes.GrossTotal2
				lOffset = 2
			Case eNumReportTypes.Age
				lOffset = objProcessItem.m_lOffset
			Case eNumReportTypes.RefundReason
				lOffset = objProcessItem.m_lRefundReason
			Case eNumReportTypes.NoSaleReason
				lOffset = objProcessItem.m_lReasonCode
			Case eNumReportTypes.PluTaxNo
				lOffset = objProcessItem.m_lTaxNo
			' Gives 1 when the item carries any add-on tax, negative amounts included, and 0
			' otherwise.
			Case eNumReportTypes.IsTaxAddOn
				If objProcessItem.m_dTaxTotalAddOn <> 0 Then
					lOffset = 1
				Else
					lOffset = 0
				End If
			Case eNumReportTypes.SeatingArea
				lOffset = objProcessItem.m_lSeatingArea
			Case eNumReportTypes.AdjustMentReason
				lOffset = objProcessItem.m_lAdjustmentReason
			Case eNumReportTypes.InterValNumber
				lOffset = objProcessItem.m_lIntervalNo
			Case eNumReportTypes.PaidOutReasons
				lOffset = objProcessItem.m_lPaidOutReason
			' Paid-in reasons are read from the same m_lPaidOutReason field as paid-out reasons.
			Case eNumReportTypes.PaidInReasons
				lOffset = objProcessItem.m_lPaidOutReason
			Case eNumReportTypes.Hour
				lOffset = objProcessItem.m_iHourSold
			Case eNumReportTypes.PluTaxGroupNo
				lOffset = objProcessItem.m_lTaxGroupNo
			Case eNumReportTypes.PrimaryGroup
				lOffset = objProcessItem.m_lPrimaryGroup
			Case eNumReportTypes.CorrectionReasons
				lOffset = objProcessItem.m_lCorrectReason
			Case eNumReportTypes.VoidTransReasons
				lOffset = objProcessItem.m_lCorrectReason
			Case eNumReportTypes.Wastage
				lOffset = 21
			Case eNumReportTypes.ClerkManagerOverride
				lOffset = objProcessItem.m_lClerkManagerOverride
			' Taken from the transaction-level value set in ProcessItems, not from the item, so
			' every item in a refund gets the same slot.
			Case eNumReportTypes.ClerkManagerRefundOverride
				lOffset = m_lRefundClerkManagerOverride
			Case eNumReportTypes.DepositRecieved
				lOffset = 23
			Case eNumReportTypes.LedgerSettleMents
				lOffset = 24
			Case eNumReportTypes.WebOrderSettlements
				lOffset = 26
			Case eNumReportTypes.GiftCardSales
				lOffset = 27
			Case eNumReportTypes.ExtraChargeSales
				lOffset = 28
			Case eNumReportTypes.RecallTransaction
				lOffset = 29
			Case eNumReportTypes.DRsNo
				lOffset = objProcessItem.m_lOffset
		End Select

		Return lOffset
	End Function

End Class
