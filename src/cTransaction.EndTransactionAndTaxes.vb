' Handles the end of a sale for this partial class. CalcTaxes rebuilds the per-rate tax totals
' from the PLU lines and can write tax and subtotal lines to the journal. EndTransaction settles
' covers, adds the final line, stamps who, where and when the sale was cashed off, and writes a
' non-rooms marker file and a send-transaction file. CreateSendTransaction and CreateJournalData
' scan the lines at the current transaction position to total PLU, adjustment, tax and media
' values and count tax lines, then pass those totals to DoCreateSendTransactionProc to build the
' output lines. The CommitToSalesTotalsAtFinal flag on each line links InitRecalledTrans,
' EndSubTransaction and the commit in CalcTaxes.
Imports System.Text
Imports CustomControl
Partial Public Class cTransaction

	''' <summary>
	''' Clears the existing taxes, then fills m_collTaxTotals with every cached tax rate at zeroed
	''' totals. Each PLU line goes through DoTaxItemProc, which adds into those rates and collects
	''' tax line items in objLineTotals. The rates are then optionally rounded, and when
	''' bCommitToJournal is set the tax lines and tax items are written out.
	''' </summary>
	Public Sub CalcTaxes(ByRef objJournal As CustomJournal, ByVal bUseSimpleTaxSystem As Boolean, ByVal lDefaultArea As Long, _
	  ByVal eTaxCalcSystem As cOptionsRec.eTaxCalcSystem, ByVal bCalcOnAdjustedValue As Boolean, ByVal bCommitToJournal As Boolean, ByVal iDefaultTaxNo As Integer, _
	  ByVal bTaxRoundingOnEachPLU As Boolean, ByVal objThisEcr As cECRRec, ByVal szCurrencySymbolFormatted As String, _
	  ByVal objCurrentClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, _
	  ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szDefaultCountry As String)

		Dim objTransItem As cTransItem

		Dim objTaxRates As cTaxRates
		Dim objTaxRatesRec As cTaxRatesRec
		Dim objOneTax As DictionaryEntry
		Dim objLineTotals As ArrayList
		Dim objTotals As IDictionaryEnumerator

		' The offset of a tax shift line, if the transaction has one, is passed to every
		' DoTaxItemProc call; without one it stays 0.
		Dim objShiftItem As cTransItem = GetLineItem(cTransItem.eLineTypes.eTaxShiftLine)
		Dim iShiftAdjust As Integer = 0

		' A seating area below 1 counts as unset. The default area is then looked up in the cache:
		' with lDefaultArea 5 and a matching record, the record's AreaNo is used; with no match,
		' area 0 is used.
		Dim lThisAreaNo As Long = m_iSeatingArea

		If objShiftItem IsNot Nothing Then

			iShiftAdjust = objShiftItem.Offset

		End If

		'Use this to override the area no stored on trans when calcing the taxes.
		If lThisAreaNo < 1 Then

			Dim objSeating As New cSeatingAreas
			Dim objAreaRec As cSeatingAreasRec

			objAreaRec = objSeating.FindCache(lDefaultArea)

			If objAreaRec Is Nothing Then

				lThisAreaNo = 0

			Else

				lThisAreaNo = objAreaRec.AreaNo

			End If

		End If

		' first clear existing tax rates
		ClearTaxes()

		' Wastage returns here after ClearTaxes, so it ends with no tax totals and nothing written
		' to the journal.
		If WastageFlags.IsWastage = True Then Exit Sub

		' put all known tax rates in list, set up to accumulate with existing values
		objTaxRates = New cTaxRates

		' With no sorted cache, no rates are seeded and m_collTaxTotals stays empty, so the later
		' rounding and journal loops do nothing.
		If objTaxRates.SortedCache IsNot Nothing Then

			objTotals = objTaxRates.SortedCache.GetEnumerator

			While objTotals.MoveNext()

				objOneTax = objTotals.Current
				objTaxRatesRec = objOneTax.Value

				If (objTaxRatesRec IsNot Nothing) Then

					' The records enumerated from the cache are zeroed before use, so totals from
					' an earlier call do not carry into this one.
					objTaxRatesRec.ResetTotals()

					' Rates with tax number 0 or below are skipped. Kept rates are keyed by the
					' tax number as text.
					If objTaxRatesRec.m_lTaxNo > 0 Then
						m_collTaxTotals.AddItem(objTaxRatesRec.m_lTaxNo.ToString, objTaxRatesRec)
					End If
				End If

			End While

		End If

		objTaxRates.Close()
		objTaxRates = Nothing

		' all now set, can calc the tax now !
		objLineTotals = New ArrayList

		' Only PLU lines are taxed. Null entries and all other line types are skipped.
		For Each objTransItem In TransItems.Items

			If objTransItem IsNot Nothing Then

				If objTransItem.LineType = cTransItem.eLineTypes.ePLU Then

					DoTaxItemProc(objThisEcr, eTaxCalcSystem, objTransItem, bUseSimpleTaxSystem, lThisAreaNo, bCalcOnAdjustedValue, iDefaultTaxNo, bTaxRoundingOnEachPLU, iShiftAdjust, objLineTotals)

				End If

			End If

		Next

		' add in tax lines in here to sales journal
		If bCommitToJournal Then

			' The tax lines built by DoTaxItemProc are committed here. The flag argument is the
			' inverse of each line's CommitToSalesTotalsAtFinal.
			For Each objTransItem In objLineTotals

				If objTransItem IsNot Nothing Then

					AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, _
					  objTransItem, vbNullString, (Not objTransItem.CommitToSalesTotalsAtFinal), True, Nothing, Nothing, Nothing)
				End If
			Next

		End If

		' The collected tax lines are used only for the commit above, so the list is emptied once
		' that is done.
		objLineTotals.Clear()

		' When tax is not rounded per PLU, each rate's add-on and non-add-on totals are rounded
		' once here, after all lines have been added, using that rate's own rounding method.
		If bTaxRoundingOnEachPLU = False Then

			For Each objTaxRatesRec In m_collTaxTotals.Items
				objTaxRatesRec.m_dTotalAddOnTax = cTaxGroupsDetail.cTaxGroupsDetailRec.RoundTaxValue(objTaxRatesRec.m_dTotalAddOnTax, objTaxRatesRec.m_eRoundMethod)
				objTaxRatesRec.m_dTotalNonAddOnTax = cTaxGroupsDetail.cTaxGroupsDetailRec.RoundTaxValue(objTaxRatesRec.m_dTotalNonAddOnTax, objTaxRatesRec.m_eRoundMethod)

			Next

		End If

		If bCommitToJournal Then

			' Guards a one-time header: a receipt-text item and an optional subtotal line are
			' written before the first tax item. If GetTaxTotals has no items, nothing is written
			' at all.
			Dim bfirst As Boolean = True

			For Each objTaxRatesRec In GetTaxTotals.Items

				If bfirst = True Then

					' Each CalcTaxes call that writes tax lines gives its header item a new GUID.
					Dim szGUID As String = New String(System.Guid.NewGuid.ToString)

					' adding everything in here to new SorderNo for tax items etc.
					Dim objItem As New CustomJournal.CJournalItem(CustomJournal.CJournalItem.eJournalLineType.eJournalReceiptText, vbNullString, 10, _
					  -1, -1, vbNullString, CustomJournal.eLineTypes.eCashDrawerOpen, 0, False, vbNullString, False, 0, False, False, False, vbNullString, False, 0, False, Date.Now, False, vbNullString)

					' With a null journal the header item is skipped, but AddSubtotalLine and
					' AddTaxItem are still called with that null journal.
					If objJournal IsNot Nothing Then objJournal.AddItem(objItem, szGUID, 0, 0, False, False, True, False)

					' A "Sub Total" line goes ahead of the tax lines only in the eSubTotalThenTax
					' display mode; every other mode writes the tax items alone.
					Select Case cGlobalOptions.GetOption.JournalDisplay
						Case cOptionsRec.eJournalDisplay.eSubTotalThenTax
							AddSubtotalLine(objJournal, objCurrentClerk, objThisEcr, szCurrencySymbolFormatted, objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, szDefaultCountry, "Sub Total", 0)
						Case Else

					End Select

					bfirst = False

				End If

				AddTaxItem(objJournal, szCurrencySymbolFormatted, objTaxRatesRec, objCurrentClerk, objThisEcr, objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, cGlobalOptions.GetOption.JournalDisplay)

			Next

		End If

	End Sub

	''' <summary>
	''' True when the transaction is an engineer sale or flagged as wastage.
	''' </summary>
	Public ReadOnly Property IsEngineerOrWastage() As Boolean

		Get

			If EngineerTrack = True Then

				Return True

			ElseIf WastageFlags.IsWastage = True Then

				Return True

			Else

				Return False

			End If

		End Get

	End Property

	''' <summary>
	''' True for engineer, wastage, no-sale, paid-out, paid-in, deposit-taken or ledger-settlement
	''' transactions. EndTransaction uses it to stop the default of one cover.
	''' </summary>
	Public ReadOnly Property IsNoneSaleType() As Boolean

		Get

			If EngineerTrack = True Then

				Return True

			ElseIf WastageFlags.IsWastage = True Then

				Return True

			ElseIf IsNoSale = True Then

				Return True

			ElseIf IsPaidOut = True Then

				Return True

			ElseIf IsPaidIn = True Then

				Return True

			ElseIf IsDepositTaken = True Then

				Return True

			ElseIf IsLedgerSettlement = True Then

				Return True

			Else

				Return False

			End If

		End Get

	End Property

	''' <summary>
	''' The same test as IsNoneSaleType, except that an engineer transaction on its own returns
	''' False.
	''' </summary>
	Public ReadOnly Property IsNoneSaleTypeExEngineer() As Boolean

		Get

			If WastageFlags.IsWastage = True Then

				Return True

			ElseIf IsNoSale = True Then

				Return True

			ElseIf IsPaidOut = True Then

				Return True

			ElseIf IsPaidIn = True Then

				Return True

			ElseIf IsDepositTaken = True Then

				Return True

			ElseIf IsLedgerSettlement = True Then

				Return True

			Else

				Return False

			End If

		End Get

	End Property

	''' <summary>
	''' Clears CommitToSalesTotalsAtFinal on every line of a recalled transaction, so
	''' EndSubTransaction will not commit those lines a second time.
	''' </summary>
	Public Sub InitRecalledTrans()

		Dim objTransItem As cTransItem

		If TransItems Is Nothing = False Then

			If TransItems.Items Is Nothing = False Then

				For Each objTransItem In TransItems.Items
					If objTransItem IsNot Nothing Then objTransItem.CommitToSalesTotalsAtFinal = False
				Next

			End If

		End If

	End Sub

	''' <summary>
	''' Commits each line that still has CommitToSalesTotalsAtFinal set and is not error-corrected.
	''' The commit passes True and False for the two flag arguments, where CalcTaxes passes the
	''' line-dependent flag and True.
	''' </summary>
	Public Sub EndSubTransaction()

		' need to commit any values at the added 'source', such as sales, headers, opener etc.

		Dim objTransItem As cTransItem

		If TransItems Is Nothing = False Then

			' set commit to sales for all approprite lines ( including line opener)
			If TransItems.Items Is Nothing = False Then

				For Each objTransItem In TransItems.Items
					If objTransItem IsNot Nothing Then

						If objTransItem.ErrorCorrected = False Then

							' perform any actions for lines aded in previous transactions right before journal details
							If objTransItem.CommitToSalesTotalsAtFinal = True Then

								' need to commit any values at the added 'source', such as sales, headers, opener etc.
								AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, _
								  objTransItem, vbNullString, True, False, Nothing, Nothing, Nothing)

							End If

						End If

					End If
				Next

			End If

		End If

	End Sub

	''' <summary>
	''' Takes one of two paths. A split transaction only gets its final line, the pickup marker, the
	''' send file and the non-rooms file. A full transaction first settles covers and stamps the
	''' cash-off details. The result holds any error from writing the send file.
	''' </summary>
	Public Function EndTransaction(ByVal objJournal As CustomJournal, ByVal szCurrSymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, _
		  ByRef objRearForm As frmRearScreen, ByVal dtBusDate As Date, ByVal objRearDisplay As cRearDisplay, _
		  ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal bSendTransToRenvaDex As Boolean, ByVal szAppPath As String, _
		  ByVal bDefaultCoversTo1IfNotSpecified As Boolean, ByVal bSplitTrans As Boolean, ByVal lCurrentTransNo As Long, _
		  ByVal bSendTransactions As Boolean, ByVal lClerkManagerOverride As Long, ByVal bUnattended As Boolean, _
		  ByVal bRemoveCoversOnZeroValTrans As Boolean, ByVal bSalesByTransaction As Boolean, ByVal iSessionNo As Integer, ByVal eFromSource As cTransItem.eAddSource) As cEndTransactionResult

		Dim objFinalSendTrans As cEndTransactionResult = New cEndTransactionResult
		objFinalSendTrans.m_szError = vbNullString

		If bSplitTrans = True Then

			AddFinalLine(objJournal, szCurrSymbol, objClerk, objThisEcr, _
			  objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, bSplitTrans, lCurrentTransNo)

			m_bWritePickupMarker = True			'write sales pickup options

			If bSendTransactions = True Then
				' The split path passes the caller's bSalesByTransaction, while the full path
				' reads the global SalesByTransaction flag.
				objFinalSendTrans = CreateSendTransaction(szAppPath, objThisEcr, lCurrentTransNo, True, "TXT", cGlobalOptions.GetOption.LocationCode, bSalesByTransaction, True, iSessionNo, eFromSource)
			End If

			CreateNonRoomsFile(objThisEcr, szAppPath, lCurrentTransNo, iSessionNo, Transaction.TransPos)

		Else

			Dim objTotals As cGetTotalsResult
			Dim dBaseValue As Double
			Dim dTaxValueLine As Double

			objTotals = GetTotals(True)
			dBaseValue = objTotals.m_dPlusTax
			dTaxValueLine = objTotals.m_dTaxValueLine

			' A zero-value sale, such as one already paid from account credit, is sent to
			' AddCovers with 0 covers when this option is on.
			If bRemoveCoversOnZeroValTrans Then

				' Cater for trans with zero value as has already been fully paid by account credit

				If objTotals.m_dSaleTotal = 0 Then

					AddCovers(objJournal, 0, objClerk, objThisEcr, szCurrSymbol, objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, lClerkManagerOverride, objRearForm, bUnattended)

				End If

			End If

			' set covers if sales has none & auto value is on
			If objTotals.m_dSaleTotal <> 0 AndAlso Covers(True) < 1 Then

				Dim iFactorCovers As Integer

				' Covers from the factor are added only for a non-zero sale with no covers and a
				' non-zero factor result.
				iFactorCovers = CoversFromFactor(True)

				If iFactorCovers <> 0 Then

					AddCovers(objJournal, iFactorCovers, objClerk, objThisEcr, szCurrSymbol, objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, lClerkManagerOverride, objRearForm, bUnattended)

				End If

			End If

			' Last fallback for a non-zero sale that still has no covers: a sale of 10.00 with no
			' covers and a factor of 0 gets 1 cover, unless it is a non-sale type.
			If bDefaultCoversTo1IfNotSpecified AndAlso objTotals.m_dSaleTotal <> 0 AndAlso Covers(True) < 1 AndAlso IsNoneSaleType = False Then

				AddCovers(objJournal, 1, objClerk, objThisEcr, szCurrSymbol, objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, lClerkManagerOverride, objRearForm, bUnattended)

			End If

			AddFinalLine(objJournal, szCurrSymbol, objClerk, objThisEcr, _
			  objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, bSplitTrans, lCurrentTransNo)

			' The till, clerk (when known), clock time and business date are stamped after the
			' final line and before the output files are written.
			TillCashedOffSale = objThisEcr.EcrNo

			If objClerk IsNot Nothing Then

				ClerkCashedOffSale = objClerk.ClerkID

			End If

			DateCashedOffSale = Now
			BusinessDateCashedOffSale = dtBusDate

			' On this path the non-rooms file is written before the send file; the split path
			' writes the send file first.
			CreateNonRoomsFile(objThisEcr, szAppPath, lCurrentTransNo, iSessionNo, Transaction.TransPos)

			If bSendTransactions = True Then
				objFinalSendTrans = CreateSendTransaction(szAppPath, objThisEcr, lCurrentTransNo, False, "TXT", cGlobalOptions.GetOption.LocationCode, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SalesByTransaction), True, iSessionNo, eFromSource)
			End If

		End If

		Return objFinalSendTrans

	End Function

	''' <summary>
	''' Counts the non-error-corrected media lines at iTransPos whose sales group is not ROOMS. If
	''' there is at least one, it serialises to a uniquely named file under the NoneRoomsSales
	''' folder.
	''' </summary>
	Private Sub CreateNonRoomsFileProc(ByVal szAppPath As String, ByVal szExt As String, ByVal objThisEcr As cECRRec, ByVal iSessionNo As Integer, ByVal iTransPos As Integer)

		Dim bInTrans As Boolean
		Dim iMediaLinecount As Integer = 0
		Dim objTrans As cTransactionItems

		If m_collTransactions Is Nothing = False Then
			bInTrans = False
			For Each objTrans In m_collTransactions.Items
				If objTrans.TransPos = iTransPos Then
					bInTrans = True
				Else
					bInTrans = False
				End If
				If bInTrans Then
					For Each objTransItem As cTransItem In objTrans.Items.Items
						If objTransItem IsNot Nothing Then
							If objTransItem.ErrorCorrected = False Then
								If objTransItem.LineType = cTransItem.eLineTypes.eMedia Then
									Dim eGroup As cMediaRec.eNumMediaTypes
									Try
										' If the sales group cannot be converted to a media type,
										' the line is treated as CASH and so still counts.
										eGroup = objTransItem.SalesGroup
									Catch ex As Exception
										eGroup = cMediaRec.eNumMediaTypes.CASH
									End Try
									If eGroup <> cMediaRec.eNumMediaTypes.ROOMS Then
										iMediaLinecount += 1
									End If
								End If
							End If
						End If
					Next
				End If
			Next
		End If

		If iMediaLinecount > 0 Then
			Dim szFilename As String = String.Empty

			' The name is year(4), month(2), day(2), ECR(3), session(3) and position(3), then
			' "-GUID-HHmmss". ECR 7, session 2 and position 1 give "007002001". PadLeft never
			' truncates, so ECR 1234 keeps all four digits.
			szFilename &= objThisEcr.BusinessDate.Year.ToString.PadLeft(4, "0")
			szFilename &= objThisEcr.BusinessDate.Month.ToString.PadLeft(2, "0")
			szFilename &= objThisEcr.BusinessDate.Day.ToString.PadLeft(2, "0")
			szFilename &= objThisEcr.EcrNo.ToString.PadLeft(3, "0")
			szFilename &= iSessionNo.ToString.PadLeft(3, "0")
			szFilename &= iTransPos.ToString.PadLeft(3, "0")
			szFilename &= "-" & System.Guid.NewGuid.ToString
			Dim dtNow As Date = Date.Now
			szFilename &= "-" & dtNow.Hour.ToString.PadLeft(2, "0") & dtNow.Minute.ToString.PadLeft(2, "0") & dtNow.Second.ToString.PadLeft(2, "0")

			' The folder name is appended straight onto szAppPath, so szAppPath must already end
			' with a path separator.
			Dim szFullFilename As String = szAppPath & "NoneRoomsSales\" & szFilename & "." & szExt
			Serialize(szFullFilename, Nothing)

		End If
	End Sub


	Private Sub CreateNonRoomsFile(ByVal objThisEcr As cECRRec, ByVal szAppPath As String, ByVal lCurrentTransNo As Long, ByVal iSessionNo As Integer, ByVal iTransPos As Integer)
		' A file is written only for a new sale that is not engineer, training or wastage, and
		' only when a non-room sales site id above 0 is configured. That id's reason code must
		' exist and be enabled, and it must have a site record.
		If Me.RecalledTransaction = False AndAlso Me.EngineerTrack = False AndAlso Me.TrainingTrack = False AndAlso Me.WastageFlags.IsWastage = False _
			AndAlso cGlobalOptions.GetOption.m_lNonRoomSalesSiteId > 0 Then
			Dim objReasonCodes As New cReasonCodes
			Dim objReasonRec As cReasonCodesRec = objReasonCodes.FindCache(cReasonCodes.eReasonCodes.eRoomSiteIDS, cGlobalOptions.GetOption.m_lNonRoomSalesSiteId)
			If objReasonRec IsNot Nothing Then
				If objReasonRec.m_bDisabled = False Then
					Dim rsRoomSiteIds As New cRoomSiteIdsDetail
					Dim objSiteId As cRoomSiteIdsDetailRec = rsRoomSiteIds.FindCache(cGlobalOptions.GetOption.m_lNonRoomSalesSiteId)
					If objSiteId IsNot Nothing Then
						' Each rooms system has its own file extension. eNONE, and any system not
						' listed, writes nothing.
						Select Case objSiteId.RoomsSystem
							Case cRoomSiteIdsDetail.enumRoomsSystem.eNONE
							Case cRoomSiteIdsDetail.enumRoomsSystem.eOpera
								CreateNonRoomsFileProc(szAppPath, "trn", objThisEcr, iSessionNo, iTransPos)
							Case cRoomSiteIdsDetail.enumRoomsSystem.eMews
								CreateNonRoomsFileProc(szAppPath, "mew", objThisEcr, iSessionNo, iTransPos)
							Case cRoomSiteIdsDetail.enumRoomsSystem.eRezLynx
								CreateNonRoomsFileProc(szAppPath, "rez", objThisEcr, iSessionNo, iTransPos)
						End Select
					End If
				End If
			End If
		End If

	End Sub


	''' <summary>
	''' Builds one LF-terminated line for each non-error-corrected item. Every line carries the same
	''' sale total, and iItemCount numbers only the lines actually written, starting at 1.
	''' </summary>
	Public Function GetJournalDataLines(ByVal objThisEcr As cECRRec) As String
		Dim szJournalData As New StringBuilder("")

		Dim iTransPos As Integer = TransactionPos
		Dim dTotalValueToNextServer As Decimal = SaleTotal(False, True)
		Dim iItemCount As Integer = 1
		If TransItems Is Nothing = False AndAlso TransItems.Items Is Nothing = False Then
			For Each objTransItem As cTransItem In TransItems.Items
				If objTransItem IsNot Nothing AndAlso objTransItem.ErrorCorrected = False Then
					szJournalData.Append(objTransItem.CreateJournalDataLine(TransactionGUID, 0, BillNo, TrackType, Offset, dTotalValueToNextServer, TrainingTrack, _
					  objThisEcr.IPAddress, Me.RCount, iTransPos, WastageFlags.IsWastage, EngineerTrack, Transactions.Count, True, iItemCount) & vbLf)
					iItemCount += 1
				End If
			Next
		End If
		Return szJournalData.ToString
	End Function

	''' <summary>
	''' Runs the same totalling pass as CreateSendTransaction but returns the lines as one string,
	''' with szEndPktMarker after each line. The transaction number and non-rooms account are 0, and
	''' the split and final flags are False. Transactions are matched on Transaction.TransPos.
	''' </summary>
	Public Function CreateJournalData(ByVal szAppPath As String, ByVal objThisEcr As cECRRec, ByVal iTransPos As Integer, ByVal szEndPktMarker As String) As String
		Dim szJournalData As New StringBuilder("")

		If m_collTransactions Is Nothing = False AndAlso m_collTransactions.Items Is Nothing = False Then
			Dim bInTrans As Boolean
			Dim iTaxLineCount As Integer = 0

			Dim dTaxValue As Decimal = 0
			Dim dAdjustmentValue As Decimal = 0
			Dim dPLUValue As Decimal = 0
			Dim dMediaValue As Decimal = 0

			Dim eBillLineType As cTransItem.eLineSalesMode = cTransItem.eLineSalesMode.eNormal

			Dim iBillNo As Long
			Dim iCovers As Integer
			Dim dTotalValueToNextServer As Double
			Dim dCovers As Double
			If EngineerTrack Then
				eBillLineType = cTransItem.eLineSalesMode.eEngineer
			End If
			' If both flags are set, training wins because it is checked second.
			If TrainingTrack Then
				eBillLineType = cTransItem.eLineSalesMode.eTraining
			End If

			For Each objTrans As cTransactionItems In m_collTransactions.Items
				If objTrans.TransPos = Transaction.TransPos Then
					bInTrans = True
				Else
					bInTrans = False
				End If
				If bInTrans Then
					For Each objTransItem As cTransItem In objTrans.Items.Items
						If objTransItem IsNot Nothing Then
							If objTransItem.ErrorCorrected = False Then
								' Only lines that are not error-corrected are totalled. Change
								' lines subtract their media base value, so 20.00 paid with 5.00
								' change gives 15.00.
								Select Case objTransItem.LineType
									Case cTransItem.eLineTypes.eTaxValueLine
										dTaxValue += objTransItem.TotalValue
									Case cTransItem.eLineTypes.ePagerNumber
										iBillNo = objTransItem.Offset
									Case cTransItem.eLineTypes.eAdjustment
										dAdjustmentValue += objTransItem.TotalValue
									Case cTransItem.eLineTypes.ePLU
										dPLUValue += objTransItem.TotalValue
									Case cTransItem.eLineTypes.eMedia
										dMediaValue += objTransItem.MediaBaseValue
									Case cTransItem.eLineTypes.eChangeLine
										dMediaValue -= objTransItem.MediaBaseValue
								End Select
							End If
							' Every line except PlusTax counts once, including error-corrected
							' lines, plus one for each non-null tax it carries. A PLU with two
							' taxes adds 3.
							If objTransItem.LineType <> cTransItem.eLineTypes.ePlusTax Then
								iTaxLineCount += 1
								'if the item being tested HAS one or more taxes
								Dim objTaxRates As cCollection
								objTaxRates = objTransItem.Taxes
								If objTaxRates Is Nothing = False Then
									For Each objTaxRatesRec As cTaxRatesRec In objTaxRates.Items
										If objTaxRatesRec IsNot Nothing Then
											iTaxLineCount += 1
										End If
									Next
								End If
							End If
						End If
					Next
				End If
			Next

			For Each objTrans As cTransactionItems In m_collTransactions.Items
				If objTrans.TransPos = Transaction.TransPos Then
					bInTrans = True
				Else
					bInTrans = False
				End If
				If bInTrans Then
					Dim collData As ArrayList
					collData = DoCreateSendTransactionProc(objTrans.Items.Items, szAppPath, objThisEcr, 0, iCovers, iTaxLineCount, 0, Transaction.TransPos, False, dPLUValue, dAdjustmentValue, dTaxValue, dMediaValue, _
					  dTotalValueToNextServer, dCovers, cGlobalOptions.GetOption.LocationCode, eBillLineType, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.SalesByTransaction), False, iBillNo)
					If collData IsNot Nothing AndAlso collData.Count > 0 Then
						For Each szLine As String In collData
							szJournalData.Append(szLine & szEndPktMarker)
						Next
					End If
				End If
			Next

		End If

		Return szJournalData.ToString

	End Function


	''' <summary>
	''' Totals the lines at the current position in a first pass. A second pass builds output lines
	''' with DoCreateSendTransactionProc and writes them to a single sales file. Failing to open
	''' that file sets m_bError and m_szError on the returned result.
	''' </summary>
	Public Function CreateSendTransaction(ByVal szAppPath As String, ByVal objThisEcr As cECRRec, ByVal lCurrentTransNo As Long, ByVal bSplit As Boolean, ByVal szExt As String, ByVal szLocation As String, ByVal bSalesByTransaction As Boolean, ByVal bFinal As Boolean, ByVal iSessionNo As Integer, ByVal eFromSource As cTransItem.eAddSource) As cEndTransactionResult

		Dim objFinalSendTrans As cEndTransactionResult = New cEndTransactionResult
		objFinalSendTrans.m_szError = vbNullString

		If m_collTransactions Is Nothing = False AndAlso m_collTransactions.Items Is Nothing = False Then
			Dim bInTrans As Boolean
			Dim iTaxLineCount As Integer = 0

			Dim dTaxValue As Decimal = 0
			Dim dAdjustmentValue As Decimal = 0
			Dim dPLUValue As Decimal = 0
			Dim dMediaValue As Decimal = 0

			Dim eBillLineType As cTransItem.eLineSalesMode = cTransItem.eLineSalesMode.eNormal

			Dim iBillNo As Long
			Dim iCovers As Integer
			If EngineerTrack Then
				eBillLineType = cTransItem.eLineSalesMode.eEngineer
			End If
			If TrainingTrack Then
				eBillLineType = cTransItem.eLineSalesMode.eTraining
			End If

			For Each objTrans As cTransactionItems In m_collTransactions.Items
				If objTrans.TransPos = Transaction.TransPos Then
					bInTrans = True
				Else
					bInTrans = False
				End If
				If bInTrans Then
					For Each objTransItem As cTransItem In objTrans.Items.Items
						If objTransItem IsNot Nothing Then
							If objTransItem.ErrorCorrected = False Then
								Select Case objTransItem.LineType
									Case cTransItem.eLineTypes.eTaxValueLine
										dTaxValue += objTransItem.TotalValue
									Case cTransItem.eLineTypes.ePagerNumber
										iBillNo = objTransItem.Offset
									Case cTransItem.eLineTypes.eAdjustment
										dAdjustmentValue += objTransItem.TotalValue
									Case cTransItem.eLineTypes.ePLU
										dPLUValue += objTransItem.TotalValue
									Case cTransItem.eLineTypes.eMedia
										dMediaValue += objTransItem.MediaBaseValue
									Case cTransItem.eLineTypes.eChangeLine
										dMediaValue -= objTransItem.MediaBaseValue
								End Select
							End If
							If objTransItem.LineType <> cTransItem.eLineTypes.ePlusTax Then
								iTaxLineCount += 1
								'if the item being tested HAS one or more taxes
								Dim objTaxRates As cCollection
								objTaxRates = objTransItem.Taxes
								If objTaxRates Is Nothing = False Then
									For Each objTaxRatesRec As cTaxRatesRec In objTaxRates.Items
										If objTaxRatesRec IsNot Nothing Then
											iTaxLineCount += 1
										End If
									Next
								End If
							End If
						End If
					Next
				End If
			Next

			' The selected wastage reason number is passed on as the non-rooms account number.
			Dim lNonRoomsEftposAccNo As Long = WastageFlags.m_lSelectedReason

			Dim osWriter As cSalesFileWriter = Nothing
			Dim dCovers As Decimal = 0
			Dim dValue As Decimal = 0
			For Each objTrans As cTransactionItems In m_collTransactions.Items
				If objTrans.TransPos = Transaction.TransPos Then
					bInTrans = True
				Else
					bInTrans = False
				End If
				If bInTrans Then
					Dim collData As ArrayList
					' For a web order payment, only lines added by web payment and the final line
					' are sent. The totals from the first pass still cover every line at this
					' position.
					If eFromSource = cTransItem.eAddSource.eWebOrderPayment Then
						' strips out all other non web pay lines from transaction
						Dim objTransItems As New ArrayList
						For Each objTransItem As cTransItem In objTrans.Items.Items
							If objTransItem IsNot Nothing Then
								If objTransItem.AddSource = cTransItem.eAddSource.eWebOrderPayment Then
									objTransItems.Add(objTransItem)
								End If

								If objTransItem.LineType = cTransItem.eLineTypes.eFinalLine Then
									objTransItems.Add(objTransItem)
								End If
							End If
						Next

						collData = DoCreateSendTransactionProc(objTransItems, szAppPath, objThisEcr, lCurrentTransNo, iCovers, iTaxLineCount, lNonRoomsEftposAccNo, Transaction.TransPos, bSplit, dPLUValue, dAdjustmentValue, dTaxValue, dMediaValue, _
						  dValue, dCovers, szLocation, eBillLineType, bSalesByTransaction, bFinal, iBillNo)
					Else
						collData = DoCreateSendTransactionProc(objTrans.Items.Items, szAppPath, objThisEcr, lCurrentTransNo, iCovers, iTaxLineCount, lNonRoomsEftposAccNo, Transaction.TransPos, bSplit, dPLUValue, dAdjustmentValue, dTaxValue, dMediaValue, _
						  dValue, dCovers, szLocation, eBillLineType, bSalesByTransaction, bFinal, iBillNo)
					End If

					If collData IsNot Nothing AndAlso collData.Count > 0 AndAlso szAppPath IsNot Nothing Then

						' The file is opened only when the first non-empty batch arrives and
						' szAppPath is set. If opening fails, the error flag blocks writing for
						' that batch and every later one.
						If osWriter Is Nothing Then

							osWriter = New cSalesFileWriter(cSalesFileWriter.eNumType.eTransactionDataToSend, szAppPath, objThisEcr.BusinessDate, objThisEcr.EcrNo, iSessionNo, szExt)
							If osWriter.OpenFile() = False Then
								objFinalSendTrans.m_bError = True
								objFinalSendTrans.m_szError = osWriter.LastError
							End If

						End If

						If objFinalSendTrans.m_bError = False Then

							For Each szLine As String In collData
								osWriter.WriteLine(szLine)
							Next

						End If

					End If

				End If

			Next

			If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.UseTaxRoundingOnEachPLU) = False Then

				' This is done to ensure this is only rounded if the tax is being rounded and added on at the summary stage.
				dCovers = Math.Round(dCovers, 2)

			End If

			' The writer is closed only if a file was opened.
			If osWriter IsNot Nothing Then

				osWriter.CloseFile()
				osWriter = Nothing

			End If

		End If

		Return objFinalSendTrans

	End Function

End Class
