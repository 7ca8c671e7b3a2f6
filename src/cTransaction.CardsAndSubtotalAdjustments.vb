' Adds loyalty card, customer and voucher lines to the current transaction and recalculates
' adjustments applied at subtotal. Each Add function runs the same preamble: it clears the
' journal, writes any pending pickup marker, and rebuilds the journal if one is pending. It then
' fills a new cTransItem with hidden quantity and value columns and hands it to
' AddItemToCollection. CalcSubtotalAdjustments is gated by Transaction.NeedSubAdjustmentRecalc. It
' corrects existing subtotal adjustment lines, collects the adjustments allowed by the last
' loyalty card, and lets ApplySubTotalAdjustments trigger them in priority order. The removal
' functions set that flag so the next calculation starts again from subtotal. Per-transaction
' loyalty data lives in m_collTransactions, keyed by TransactionPos as a string.
Imports EposDatabase.ClassReadWrite
Imports EposDatabase.ZipLib
Imports Newtonsoft.Json


Partial Public Class cTransaction

#Region "Logic Group centric functions"
    ''' <summary>
    ''' Builds a voucher line that carries no value of its own: TotalValue, ItemPrice and
    ''' StockQuantity are all zero and Quantity is 1. The voucher number is recorded in both
    ''' VoucherCodeUsed and AltDescription, and the created item is returned so the caller can refer
    ''' to it.
    ''' </summary>
    Public Function AddLogicGroupVoucher(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String, ByVal szVoucherNo As String, ByVal szDesc As String, ByVal szCardNo As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szGetMemberClassData As String, ByVal lClerkManagerOverride As Long) As cTransItem
        ' The journal is cleared before anything is written, so the marker and any refill below
        ' land in a fresh journal view.
        ClearJournalProc(objJournal, objRearForm)

        ' The flag is cleared straight after the marker is written, so only the first line added
        ' after the flag is set gets a pickup marker.
        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        ' A pending refresh rebuilds the whole journal (eAll) once, then the flag is dropped so
        ' later key presses do not rebuild it again.
        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objTransItem As New cTransItem

        objTransItem.VoucherCodeUsed = szVoucherNo
        objTransItem.CurrencySymbol = szCurrencySymbol
        objTransItem.SetEcrDetails(objThisEcr)

        ' Carries the manager override id onto the line so it stays with the voucher record.
        objTransItem.ClerkManagerOverride = lClerkManagerOverride

        objTransItem.LineType = cTransItem.eLineTypes.eLogicGroupVoucher
        objTransItem.Offset = 0
        ' AltDescription repeats the voucher number, while Description holds the caller's text.
        objTransItem.AltDescription = szVoucherNo
        objTransItem.TotalValue = 0
        objTransItem.FormatValueAsLong = False
        objTransItem.Description = szDesc
        objTransItem.PriceLevel = PriceLevel
        objTransItem.Quantity = 1
        objTransItem.RoomPostedValue = 0
        objTransItem.StockQuantity = 0
        objTransItem.ItemPrice = 0
        objTransItem.SalesGroup = 0
        objTransItem.DecimalData1 = 0
        ' Clerk, sales mode and sales type are taken from the same helpers the other Add functions
        ' use, so these lines report like any other sale line.
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CardNoUsed = szCardNo
        objTransItem.CardBalance = 0
        objTransItem.CardPointsUsed = 0
        ' With both columns hidden, the journal shows only the description for this line.
        objTransItem.QuantityColoumHidden = True
        objTransItem.ValueColoumHidden = True
        objTransItem.PluWeight = 0
        objTransItem.StockModifier = 0
        objTransItem.TaxTotalNonAddOn = 0
        objTransItem.TaxTotalAddOn = 0
        objTransItem.LastTopUpValue = 0
        objTransItem.LongData1 = 0
        ' Member class data is passed through untouched in StringData1; the customer line below
        ' stores the same kind of value in VoucherCodeUsed instead.
        objTransItem.StringData1 = szGetMemberClassData

        ' The quantity, stock quantity and value arguments are read back from the item just built,
        ' so they match its fields: quantity 1 and zero stock quantity.
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Builds the loyalty customer line and reuses general fields as storage. TotalValue holds
    ''' loyalty cash available, StockQuantity holds dFactor, DecimalData1 holds the prepay balance,
    ''' CardPointsUsed holds the points balance, LongData1 holds lTransNo and VoucherCodeUsed holds
    ''' the member class data. Code that reads this line back must use the same mapping.
    ''' </summary>
    Public Function AddLogicGroupCustomer(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String, ByVal szCardNo As String, ByVal szCustomerName As String, ByVal dLoyCashAvail As Decimal, ByVal iPointsBal As Integer, ByVal dFactor As Decimal, ByVal dPrePayBalanace As Decimal, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szGetMemberClassData As String, ByVal lTransNo As Long, ByVal bNoCustomerInfoOnRearDisplay As Boolean) As cTransItem
        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objTransItem As New cTransItem

        ' Unlike the voucher line, member class data goes into VoucherCodeUsed here and
        ' StringData1 is left unset.
        objTransItem.VoucherCodeUsed = szGetMemberClassData
        objTransItem.CurrencySymbol = szCurrencySymbol
        objTransItem.SetEcrDetails(objThisEcr)

        objTransItem.LineType = cTransItem.eLineTypes.eLogicGroupLoyaltyCustomer
        objTransItem.Offset = 0
        ' TotalValue is loaded with the cash available, so the line carries that amount into
        ' AddItemToCollection through TotalValueIgnoreComps.
        objTransItem.TotalValue = dLoyCashAvail
        objTransItem.FormatValueAsLong = False
        objTransItem.Description = szCustomerName
        objTransItem.PriceLevel = PriceLevel
        objTransItem.Quantity = 1
        objTransItem.RoomPostedValue = 0
        ' Because StockQuantity is passed to AddItemToCollection as the stock quantity argument,
        ' dFactor reaches it in that position.
        objTransItem.StockQuantity = dFactor
        objTransItem.ItemPrice = 0
        objTransItem.SalesGroup = 0
        objTransItem.DecimalData1 = dPrePayBalanace

        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType

        ' The card type is fixed to eLogicGroupCustomer, unlike AddLoyaltyCard where the caller
        ' chooses it.
        objTransItem.CardTypeUsed = cTransItem.eCardType.eLogicGroupCustomer
        objTransItem.CardNoUsed = szCardNo
        objTransItem.CardBalance = 0
        objTransItem.CardPointsUsed = iPointsBal

        objTransItem.QuantityColoumHidden = True
        objTransItem.ValueColoumHidden = True
        objTransItem.PluWeight = 0
        objTransItem.StockModifier = 0
        objTransItem.TaxTotalNonAddOn = 0
        objTransItem.TaxTotalAddOn = 0
        objTransItem.LastTopUpValue = 0
        ' The transaction number is kept on the line in LongData1.
        objTransItem.LongData1 = lTransNo

        ' When this is True, Nothing is passed for the rear form and rear display. The customer's
        ' name and balances then appear only on the operator journal, not on the customer-facing
        ' screens.
        If bNoCustomerInfoOnRearDisplay = True Then
            'No rear screen or rear display passed so the customer details are not shown to the customer
            AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, Nothing, Nothing)
        Else
            AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If


        Return objTransItem
    End Function

    ''' <summary>
    ''' Adds a loyalty card line whose line type and card type are chosen by the caller. The balance
    ''' is stored as both TotalValue and CardBalance. The line is pushed to the sales broadcast and
    ''' CCTV before it is added to the transaction.
    ''' </summary>
    Public Function AddLoyaltyCard(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String, ByVal eLineType As cTransItem.eLineTypes, ByVal eCardType As cTransItem.eCardType, ByVal szCardNo As String, ByVal dBalance As Double, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal szCardDesc As String, ByVal bManualCardEntry As Boolean) As cTransItem
        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objTransItem As New cTransItem

        ' szCardDesc must not be Nothing, since its Length is read directly. With no description,
        ' the card number becomes the visible Description; otherwise the description is shown and
        ' the number moves to AltDescription. For example, desc "" and card "1234" gives
        ' Description "1234" and AltDescription "".
        If szCardDesc.Length = 0 Then
            objTransItem.Description = szCardNo
            objTransItem.AltDescription = String.Empty
        Else
            objTransItem.Description = szCardDesc
            objTransItem.AltDescription = szCardNo
        End If

        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = eLineType
        objTransItem.Offset = 0

        objTransItem.ClerkManagerOverride = lClerkManagerOverride

        ' The card balance doubles as the line value, so the same number appears in TotalValue and
        ' CardBalance.
        objTransItem.TotalValue = dBalance
        objTransItem.FormatValueAsLong = True
        objTransItem.PriceLevel = PriceLevel
        objTransItem.Quantity = 1
        objTransItem.StockQuantity = 0
        objTransItem.ItemPrice = 0

        objTransItem.SalesGroup = 0
        ' Records whether the card number was keyed in by hand rather than read from the card.
        objTransItem.ManualCardEntry = bManualCardEntry

        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType

        objTransItem.CardTypeUsed = eCardType
        objTransItem.CardNoUsed = szCardNo
        objTransItem.CardBalance = dBalance

        objTransItem.QuantityColoumHidden = True
        objTransItem.ValueColoumHidden = True
        ' PushSales runs before AddItemToCollection, with quantity 1 and the current
        ' WastageFlags.IsWastage state, so broadcast and CCTV see the line before the journal
        ' does.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 1, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Same steps as AddLoyaltyCard, but the line type and card type are fixed to eExternalLoyalty.
    ''' A change to the shared steps usually belongs in both functions.
    ''' </summary>
    Public Function AddExternalLoyaltyCard(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String, ByVal szCardNo As String, ByVal dBalance As Double, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal szCardDesc As String, ByVal bManualCardEntry As Boolean) As cTransItem
        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objTransItem As New cTransItem

        ' Same description rule as AddLoyaltyCard: szCardDesc must not be Nothing, and an empty
        ' description puts the card number in Description.
        If szCardDesc.Length = 0 Then
            objTransItem.Description = szCardNo
            objTransItem.AltDescription = String.Empty
        Else
            objTransItem.Description = szCardDesc
            objTransItem.AltDescription = szCardNo
        End If

        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eExternalLoyalty
        objTransItem.Offset = 0

        objTransItem.ClerkManagerOverride = lClerkManagerOverride

        objTransItem.TotalValue = dBalance
        objTransItem.FormatValueAsLong = True
        objTransItem.PriceLevel = PriceLevel
        objTransItem.Quantity = 1
        objTransItem.StockQuantity = 0
        objTransItem.ItemPrice = 0

        objTransItem.SalesGroup = 0
        objTransItem.ManualCardEntry = bManualCardEntry

        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType

        objTransItem.CardTypeUsed = cTransItem.eCardType.eExternalLoyalty
        objTransItem.CardNoUsed = szCardNo
        objTransItem.CardBalance = dBalance

        objTransItem.QuantityColoumHidden = True
        objTransItem.ValueColoumHidden = True
        ' As in AddLoyaltyCard, the sale is broadcast before the line enters the collection.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 1, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Looks up the current transaction's items by TransactionPos and asks them for their last
    ''' loyalty card. It returns Nothing when the collection, its items or the entry are missing,
    ''' and unlike CopyInLoyaltyInfo it never creates an entry.
    ''' </summary>
    Public Function GetLastLoyaltyCard() As cTransactionItems.cLoyaltyInfo
        ' The key is TransactionPos as a string; CopyInLoyaltyInfo must build the same key or the
        ' lookup will miss.
        Dim szTrans As String = TransactionPos.ToString
        Dim objLoyInfo As cTransactionItems.cLoyaltyInfo = Nothing
        Dim objTransactionItems As cTransactionItems

        ' Each level is checked for Nothing, so a transaction with no recorded items yields
        ' Nothing rather than an error.
        If m_collTransactions IsNot Nothing Then
            If m_collTransactions.Items IsNot Nothing Then
                If m_collTransactions.Contains(szTrans) = True Then
                    'Find the existing record
                    objTransactionItems = CType(m_collTransactions.Item(szTrans), cTransactionItems)
                    If objTransactionItems IsNot Nothing Then
                        objLoyInfo = objTransactionItems.GetLastLoyaltyCard
                    End If
                End If
            End If

        End If

        Return objLoyInfo
    End Function

    ''' <summary>
    ''' Copies loyalty info into the current transaction's items. The collection and the
    ''' per-transaction entry are created on demand, so this works even before any line has been
    ''' added.
    ''' </summary>
    Public Sub CopyInLoyaltyInfo(ByVal objFromRec As cTransactionItems.cLoyaltyInfo)
        ' TransactionPos is converted to the string key implicitly here, matching the ToString key
        ' used in GetLastLoyaltyCard.
        Dim szTrans As String = TransactionPos
        Dim objTransactionItems As cTransactionItems

        If m_collTransactions Is Nothing Then
            m_collTransactions = New cCollection
        End If

        If m_collTransactions.Contains(szTrans) = True Then
            'Find the existing record
            objTransactionItems = CType(m_collTransactions.Item(szTrans), cTransactionItems)
        Else
            'Need to add a new Transaction Items indexed against the transaction no
            objTransactionItems = New cTransactionItems(TransactionPos)
            ' The new entry is registered under the transaction key before the copy, so a later
            ' GetLastLoyaltyCard finds it.
            m_collTransactions.AddItem(szTrans, objTransactionItems)
        End If

        objTransactionItems.CopyInLoyaltyInfo(objFromRec)
    End Sub

    ''' <summary>
    ''' Stores the fiscal QR data and print message on the current transaction object; if
    ''' GetTransactionObject returns Nothing, the values are dropped without error.
    ''' </summary>
    Public Sub SetFiscalData(ByVal szFiscalQrCodeDataString As String, ByVal szFiscalPrintMessage As String)
        Dim objTransactionItems As cTransactionItems = GetTransactionObject()

        If objTransactionItems IsNot Nothing Then
            objTransactionItems.FiscalPrintMessage = szFiscalPrintMessage
            objTransactionItems.FiscalQrCodeDataString = szFiscalQrCodeDataString
        End If
    End Sub

#End Region

#Region "Read Only functions"
    ' Does this transaction have any sub total adjustments applied
    Public ReadOnly Property HasSubTotalAdjustments() As Boolean
        Get
            ' Returns True at the first live adjustment line flagged as applied at subtotal.
            ' Error-corrected lines are skipped, so adjustments already reversed do not count.
            For Each objTransItem As cTransItem In TransItems.Items
                If Not objTransItem Is Nothing Then
                    If objTransItem.ErrorCorrected = False Then
                        If objTransItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                            If objTransItem.SubTotalAppliedAdjustment = True Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Counts how many times an adjustment is in use by summing Quantity, not the number of lines,
    ''' over live adjustment lines whose Offset equals lAdjustmentNo. For example, two lines with
    ''' quantities 1 and 2 give 3.
    ''' </summary>
    Public Function AdjustmentUsed(ByVal lAdjustmentNo As Long) As Integer
        Dim iCount As Integer = 0

        For Each objTransItem As cTransItem In TransItems.Items
            If Not objTransItem Is Nothing Then
                If objTransItem.ErrorCorrected = False Then
                    If objTransItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                        If objTransItem.Offset = lAdjustmentNo Then
                            iCount += objTransItem.Quantity
                        End If
                    End If
                End If
            End If
        Next

        Return iCount
    End Function

    ' Has any adjustments been applied against a media type requiring no adjustments
    Public ReadOnly Property NoAdjustmentsForMedia() As Boolean
        Get
            ' For each media line that is not error corrected, the line's Offset is used as the
            ' media number in the cMedia cache. A record with RemoveAllAdjustments set makes the
            ' whole property True; media not found in the cache are ignored.
            Dim objMedia As New cMedia
            Dim objMediaRec As cMediaRec

            Dim arrMedia As ArrayList = GetLineItemsNotCorrected(cTransItem.eLineTypes.eMedia)

            For Each objTransItem As cTransItem In arrMedia
                objMediaRec = objMedia.FindCache(objTransItem.Offset)
                If Not objMediaRec Is Nothing Then
                    If objMediaRec.RemoveAllAdjustments = True Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Get
    End Property
#End Region

    ' Recalc based on new adjustment starting point
    Public Function CalcSubtotalAdjustments(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal objClerk As cClerkRec, ByVal objEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal bUnattended As Boolean, ByVal bIgnoreCorrectedAtPayment As Boolean, ByVal bDontCalcServiceCharge As Boolean) As Boolean
        ' bReturn becomes True if existing subtotal adjustment lines were corrected or if
        ' ApplySubTotalAdjustments triggered at least one adjustment that produced lines.
        Dim bReturn As Boolean = False

        ' Tendered media that forbid adjustments stop the calculation at once. The result is
        ' False, and the existing lines and the recalc flag are left as they are.
        If NoAdjustmentsForMedia = True Then
            Return bReturn
        End If

        ' Do we have any items that we can calc adjustment for at payments?
        If RefundFlags.m_bRefundnByTransaction = False Then
            ' This point is reached only when the sale is not a refund by transaction; such a
            ' refund returns False without changing anything. When no recalc is pending the
            ' function also returns False, so repeated subtotal presses do no work.
            If Transaction.NeedSubAdjustmentRecalc = True Then
                'First remove any adustment lines
                If RemoveSubTotalAdjustmentLines(szAppPath, eLog, objJournal, szCurrSymbol, objClerk, objEcr, objSalesBroadcast, objRearForm, objRearDisplay, objCCTV, False, lClerkManagerOverride) = True Then
                    ' RemoveSubTotalAdjustmentLines sets the recalc flag True again, which is why
                    ' the flag is cleared at the end of this block.
                    bReturn = True
                End If
            Else
                Return bReturn
            End If

            ' Now get all the adjustments criteria so we can use it
            Dim objAdjustments As New cAdjustments
            ' Adjustments allowed by the loyalty card, keyed by adjustment number boxed as Object;
            ' for a given number, the first counter result that qualifies is kept.
            Dim hashSubApplyRecs As New Hashtable
            Dim bPromptAtSubtotal As Boolean
            ' Uses the last loyalty card on the current transaction; with no card, only the
            ' adjustments' own apply method decides what is applied.
            Dim objLoyaltyInfo As cTransactionItems.cLoyaltyInfo = GetLastLoyaltyCard()
            Dim collAdjustments As ArrayList

            If Not objLoyaltyInfo Is Nothing Then
                Dim bProcess As Boolean = True

                ' Not wanting to process this record for cashless points if we only process it when a balance of zero is 
                If objLoyaltyInfo.m_eLoyaltySchemeType = cTransactionItems.cLoyaltyInfo.eNumSchemeType.eCashLessAdjusmentsAtZeroBalance Then
                    ' For the cashless-at-zero-balance scheme, any positive cash available skips
                    ' all of the card's adjustments. For example, CashAvailable 0.50 sets bProcess
                    ' to False.
                    If objLoyaltyInfo.CashAvailable > 0 Then
                        bProcess = False
                    End If
                End If

                If bProcess = True Then
                    ' Add this list to the main list
                    Dim objCounterResult As cTransactionItems.cLoyaltyInfo.cCounterResult
                    If objLoyaltyInfo.m_arrAdjustments IsNot Nothing Then
                        For Each objCounterResult In objLoyaltyInfo.m_arrAdjustments
                            ' Each counter result is resolved against the adjustment cache;
                            ' numbers not in the cache are skipped entirely.
                            Dim objAdjustment As EposDatabase.cAdjustmentsItem = objAdjustments.FindCache(objCounterResult.m_lAdjustMentNo)

                            If Not objAdjustment Is Nothing Then
                                ' bProcess is reset here for every counter result. Service charge
                                ' adjustments are excluded when the service charge has been
                                ' removed or when the caller asked not to calculate it.
                                If objAdjustment.m_bServiceCharge = True AndAlso ServiceChargeRemoved = True Then
                                    bProcess = False
                                Else
                                    bProcess = True
                                End If
                                If objAdjustment.m_bServiceCharge = True Then
                                    If bDontCalcServiceCharge = True Then
                                        bProcess = False
                                    End If
                                End If

                                ' Not adding an adjustment item if only allowed when email address is validated for the account and it has not been validated 
                                If objCounterResult.m_bOnlyAllowedIfEmailValidated = True AndAlso objLoyaltyInfo.m_bEMailValidated = False Then
                                    ' Adjustments restricted to accounts with a validated email
                                    ' are dropped when the card's email is not validated.
                                    bProcess = False
                                End If
                                If bProcess = True Then
                                    ' Locate all adjustments that we wish to process on payment 
                                    bPromptAtSubtotal = False
                                    ' Both eApplyAtSubTotal and ePromptAtSubTotal leave bProcess
                                    ' True, so prompted adjustments are also collected; any other
                                    ' apply type drops the adjustment.
                                    Select Case objCounterResult.m_eNumApplyTypes
                                        Case cTransactionItems.cLoyaltyInfo.eApplyTypes.eApplyAtSubTotal
                                            bProcess = True
                                        Case cTransactionItems.cLoyaltyInfo.eApplyTypes.ePromptAtSubTotal
                                            bPromptAtSubtotal = True
                                        Case Else
                                            bProcess = False
                                    End Select
                                End If
                                If bProcess = True Then
                                    ' A positive QtyAllowed is a limit: the adjustment is
                                    ' collected only while QtyUsed is below it, so allowed 2 with
                                    ' used 2 is skipped. QtyAllowed of 0 or less means no limit.
                                    If objCounterResult.m_lQtyAllowed > 0 Then
                                        If objCounterResult.m_lQtyUsed < objCounterResult.m_lQtyAllowed Then
                                            If hashSubApplyRecs.ContainsKey(CType(objCounterResult.m_lAdjustMentNo, Object)) = False Then
                                                hashSubApplyRecs.Add(CType(objCounterResult.m_lAdjustMentNo, Object), objCounterResult)
                                            End If
                                        End If
                                    Else
                                        If hashSubApplyRecs.ContainsKey(CType(objCounterResult.m_lAdjustMentNo, Object)) = False Then
                                            hashSubApplyRecs.Add(CType(objCounterResult.m_lAdjustMentNo, Object), objCounterResult)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' All cached adjustments are taken, ordered from highest to lowest priority, so
            ' higher-priority adjustments are triggered first.
            collAdjustments = objAdjustments.SortedPriorityCache(cAdjustments.cAdjustmentSort.eSortOrder.eSortPriorityHighToLow)

            ' The location used for the adjustments may differ from this ECR's own location; when
            ' it does, the location used is logged.
            Dim lEcrLocation As Long = GetLastEcrLocationUsed(objEcr)
            If Not objEcr Is Nothing AndAlso objEcr.EcrLocation <> lEcrLocation Then
                cLog.Log(szAppPath, eLog, "Using Location " & lEcrLocation & " For Subtotal Adjustments")
            End If

            ' bReturn is passed ByRef, so a successful trigger inside ApplySubTotalAdjustments can
            ' turn it True even if nothing was removed.
            ApplySubTotalAdjustments(collAdjustments, objLoyaltyInfo, hashSubApplyRecs, bReturn, szAppPath, eLog, objJournal, szCurrSymbol, objClerk, objEcr, objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, lClerkManagerOverride, bUnattended, lEcrLocation, bIgnoreCorrectedAtPayment, bDontCalcServiceCharge)

            ' Clearing the flag makes the next call return early until a removal or other change
            ' sets it again.
            Transaction.NeedSubAdjustmentRecalc = False
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Walks the priority-ordered adjustments and triggers each one that qualifies, together with
    ''' its linked adjustments. It skips service charges excluded by the flags, adjustments marked
    ''' not to recalc that already have lines, and adjustments previously corrected at payment.
    ''' bAnyAdjustments is set True when a trigger produces lines, and is also returned.
    ''' </summary>
    Private Function ApplySubTotalAdjustments(ByVal collAdjustments As ArrayList, ByVal objLoyaltyInfo As cTransactionItems.cLoyaltyInfo, ByVal arrSubApplyRecs As Hashtable, ByRef bAnyAdjustments As Boolean, ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal objClerk As cClerkRec, ByVal objEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal bUnattended As Boolean, ByVal lEcrLocation As Long, ByVal bIgnoreCorrectedAtPayment As Boolean, ByVal bIgnoreSeriveCharge As Boolean) As Boolean

        ' With no adjustment list nothing is triggered, and bAnyAdjustments comes back unchanged.
        If collAdjustments IsNot Nothing Then
            Dim bApplyAdjustment As Boolean
            Dim hashAdjustments As New Hashtable
            Dim bIgnoreAdjustment As Boolean
            Dim hashCorrectedAtPayment As New Hashtable

            ' This function is at the top of the tree of transaction level adjustments
            ' It will work through all subtotal adjustments checking whether allowed for this transaction

            ' Obtain a list of all the adjustments that have been auto applied, but have then been reversed out
            If bIgnoreCorrectedAtPayment = True Then
                ' Adjustment lines that were error corrected during payment are recorded by their
                ' Offset as a string. This stops adjustments the operator removed at payment from
                ' being applied again.
                For Each objTransItem As cTransItem In TransItems.Items
                    If Not objTransItem Is Nothing Then
                        If objTransItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                            If objTransItem.ErrorCorrected = True Then
                                ' Has this been corrected at payment
                                If objTransItem.CorrectedInPayment = True Then
                                    ' Not duplicating an entry for this adjustment
                                    If hashCorrectedAtPayment.ContainsKey(objTransItem.Offset.ToString()) = False Then
                                        hashCorrectedAtPayment.Add(objTransItem.Offset.ToString(), objTransItem.Offset)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If


            ' Work through all of our subtotal adjustments
            For Each objAdjustment As cAdjustmentsItem In collAdjustments
                If Not objAdjustment Is Nothing Then
                    ' An adjustment qualifies if its auto-apply method is subtotal, if it matches
                    ' the loyalty card's own adjustment number while a card number is present, or
                    ' if it was collected from the card's counters.
                    If objAdjustment.m_ApplyMethod = cAdjustmentsItem.eAutoApplyMethod.eApplyAtSubtotal Then
                        bApplyAdjustment = True
                    Else
                        bApplyAdjustment = False
                    End If

                    If Not objLoyaltyInfo Is Nothing Then
                        If objLoyaltyInfo.CardNo.Length > 0 Then
                            If objLoyaltyInfo.m_lAdjustmentNo = objAdjustment.m_lAdjustMentNo Then
                                bApplyAdjustment = True
                            End If
                        End If
                    End If

                    If arrSubApplyRecs.ContainsKey(objAdjustment.m_lAdjustMentNo) = True Then
                        bApplyAdjustment = True
                    End If

                    If bApplyAdjustment = True Then
                        ' Get all those adjustments we need to apply (includes linked Adjustments)
                        Dim collLinked As ArrayList = GetAdjustmentsAndLinked(objAdjustment)

                        ' GetAdjustmentsAndLinked returns the adjustment with its linked ones.
                        ' hashAdjustments makes sure each adjustment number is triggered at most
                        ' once per call, even when several parents link to it.
                        For Each objAdjust As cAdjustmentsItem In collLinked
                            ' Not wanting to repeat the process
                            If hashAdjustments.ContainsKey(objAdjust.m_lAdjustMentNo) = False Then
                                ' Add this as a processed adjust
                                hashAdjustments.Add(objAdjust.m_lAdjustMentNo, Nothing)

                                ' Despite its name, bIgnoreAdjustment True means the adjustment
                                ' will be triggered. Each check here sets it False to skip: a
                                ' removed service charge, or a service charge when the caller
                                ' asked to ignore service charges.
                                If objAdjust.m_bServiceCharge = True AndAlso ServiceChargeRemoved = True Then
                                    bIgnoreAdjustment = False
                                Else
                                    bIgnoreAdjustment = True
                                End If
                                If objAdjust.m_bServiceCharge = True Then
                                    If bIgnoreSeriveCharge = True Then
                                        bIgnoreAdjustment = False
                                    End If
                                End If

                                ' Already applied and not to be recalculated at subtotal
                                If objAdjust.m_bDontRecalcAtSubTotal = True AndAlso GetLineItems(cTransItem.eLineTypes.eAdjustment, objAdjust.m_lAdjustMentNo).Count > 0 Then
                                    bIgnoreAdjustment = False
                                End If

                                ' This has formerly been corrected at payment stage
                                If hashCorrectedAtPayment.ContainsKey(objAdjust.m_lAdjustMentNo.ToString()) = True Then
                                    ' The string form of the number matches the key format used
                                    ' when hashCorrectedAtPayment was filled.
                                    bIgnoreAdjustment = False
                                End If

                                If bIgnoreAdjustment = True Then
                                    ' The resolved location is passed as lEcrLocation, so the
                                    ' trigger works against the same location that was logged
                                    ' earlier.
                                    Dim objAdjustmentResult As cAdjustmentResult = TriggerAdjustment(szAppPath, eLog, objJournal, szCurrSymbol, objClerk, objEcr, objAdjust.m_lAdjustMentNo, objRearForm, objRearDisplay, objSalesBroadcast, True, False, False, objCCTV, String.Empty, -1, EposDatabase.FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, String.Empty, 0, lClerkManagerOverride, bUnattended, False, cTransItem.enumAdjustmentRewardType.eNone, lEcrLocation, 0, 0, 0, False)

                                    ' Only a trigger with no error that produced at least one
                                    ' adjustment line counts as applying something.
                                    If objAdjustmentResult.ReturnCode = enumErrorStatus.eNoError AndAlso objAdjustmentResult.AdjustmentLines IsNot Nothing AndAlso objAdjustmentResult.AdjustmentLines.Count > 0 Then
                                        bAnyAdjustments = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        End If

        Return bAnyAdjustments
    End Function

    ' Remove ANY adjustments
    Public Function RemoveSubTotalAdjustmentLines(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objCCTV As cCCTVDevice, ByVal bServiceChargeONLY As Boolean, ByVal lClerkManagerOverride As Long) As Boolean
        ' Corrects live adjustment lines that were applied at subtotal, or only service charge
        ' lines when bServiceChargeONLY is True. Lines marked not to recalc at subtotal are kept.
        Dim arrCorrections As New ArrayList
        Dim bDoneSomethingValid As Boolean = False
        Dim bRemove As Boolean

        ' Need to start at subtotal so we recalc all adjustments
        Transaction.NeedSubAdjustmentRecalc = True


        ' Now correct any adjustments that have formerly been applied at subtotal
        bRemove = False
        ' The recalc flag was set True above even if nothing ends up removed, so the next
        ' CalcSubtotalAdjustments always rebuilds.
        For Each objTransItem As cTransItem In TransItems.Items
            If Not objTransItem Is Nothing Then
                If objTransItem.ErrorCorrected = False Then
                    If objTransItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                        If objTransItem.SubTotalAppliedAdjustment = True Then
                            bRemove = False
                            ' In service-charge-only mode, only service charge lines are marked
                            ' for removal; otherwise every subtotal-applied line is.
                            If bServiceChargeONLY = True Then
                                If objTransItem.IsServiceCharge = True Then
                                    bRemove = True
                                End If
                            Else
                                bRemove = True
                            End If

                            ' This check comes after the choice above, so a line marked not to
                            ' recalc survives in both modes.
                            If objTransItem.DontRecalcAdjustmentAtSubTotal = True Then
                                bRemove = False
                            ElseIf bRemove = True Then
                                ' Now need to delete this adjustment
                                arrCorrections.Add(objTransItem)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Lines are gathered first and corrected here, so ErrorCorrect runs only after enumeration
        ' of TransItems.Items has finished.
        For Each objTransItem As cTransItem In arrCorrections
            bDoneSomethingValid = True
            ' Each line is corrected as a normal adjustment with Nothing passed in place of the
            ' rear form and display.
            ErrorCorrect(szAppPath, eLog, objJournal, szCurrencySymbol, objTransItem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eNormalAdjustment, Nothing, Nothing, objCCTV, True, 0, False, False, lClerkManagerOverride, True, False)
        Next

        ' True only if at least one line was corrected.
        Return bDoneSomethingValid
    End Function

    ''' <summary>
    ''' Corrects every live adjustment line, not just those applied at subtotal, except adjustment
    ''' numbers listed in szKeep. szKeep is comma-separated and must not be Nothing, since its
    ''' Length is read directly.
    ''' </summary>
    Public Function RemoveAllAdjustments(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objCCTV As cCCTVDevice, ByVal szKeep As String, ByVal lClerkManagerOverride As Long) As Boolean
        Dim arrCorrections As New ArrayList
        Dim bDoneSomethingValid As Boolean = False
        Dim hashKeep As New Hashtable
        Dim lTemp As Long
        Dim szArr() As String

        If szKeep.Length > 0 Then
            ' For example, "3,x,,5" keeps 3 and 5. "x" fails conversion and becomes 0, the empty
            ' entry is skipped, and values of 0 or less are ignored.
            szArr = szKeep.Split(","c)

            For Each szKeepNo As String In szArr
                If Not szKeepNo Is Nothing Then
                    If szKeepNo.Length > 0 Then
                        Try
                            lTemp = CType(szKeepNo, Long)
                        Catch ex As Exception
                            lTemp = 0
                        End Try

                        If lTemp > 0 Then
                            If hashKeep.ContainsKey(lTemp) = False Then
                                hashKeep.Add(lTemp, Nothing)
                            End If
                        End If
                    End If
                End If
            Next
        End If


        ' Need to start at subtotal so we recalc all adjustments
        Transaction.NeedSubAdjustmentRecalc = True


        ' Now correct any adjustments that have formerly been applied at subtotal
        For Each objTransItem As cTransItem In TransItems.Items
            If Not objTransItem Is Nothing Then
                ' A line's Offset is its adjustment number, which is what the keep set is matched
                ' against.
                If objTransItem.ErrorCorrected = False AndAlso objTransItem.LineType = cTransItem.eLineTypes.eAdjustment AndAlso hashKeep.ContainsKey(objTransItem.Offset) = False Then
                    arrCorrections.Add(objTransItem)
                End If
            End If
        Next

        ' As in RemoveSubTotalAdjustmentLines, the lines are corrected only after the scan of the
        ' items has finished.
        For Each objTransItem As cTransItem In arrCorrections
            bDoneSomethingValid = True
            ErrorCorrect(szAppPath, eLog, objJournal, szCurrencySymbol, objTransItem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eNormalAdjustment, Nothing, Nothing, objCCTV, True, 0, False, False, lClerkManagerOverride, True, False)
        Next

        Return bDoneSomethingValid
    End Function

    ''' <summary>
    ''' Corrects only live adjustment lines flagged as covers-applied. Unlike the other removal
    ''' functions, it does not set NeedSubAdjustmentRecalc.
    ''' </summary>
    Public Function RemoveCoversAdjustmentLines(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long) As Boolean
        Dim arrCorrections As New ArrayList
        Dim bDoneSomethingValid As Boolean = False

        ' Now correct any adjustments that have formerly been applied at subtotal
        For Each objTransItem As cTransItem In TransItems.Items
            If Not objTransItem Is Nothing Then
                If objTransItem.ErrorCorrected = False Then
                    If objTransItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                        If objTransItem.CoversAppliedAdjustment = True Then
                            arrCorrections.Add(objTransItem)
                        End If
                    End If
                End If
            End If
        Next

        ' Correction is again done after the scan, with the same arguments as the other removal
        ' functions.
        For Each objTransItem As cTransItem In arrCorrections
            bDoneSomethingValid = True
            ErrorCorrect(szAppPath, eLog, objJournal, szCurrencySymbol, objTransItem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eNormalAdjustment, Nothing, Nothing, objCCTV, True, 0, False, False, lClerkManagerOverride, True, False)
        Next

        Return bDoneSomethingValid
    End Function

End Class
