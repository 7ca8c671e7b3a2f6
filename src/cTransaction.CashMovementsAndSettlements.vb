' Builds the non-merchandise lines of a transaction as cTransItem objects and adds them to this
' transaction. These lines cover cash paid out and paid in, per-unit DRS paid outs, ledger and
' room settlements, deposits, on-account lines, gift card sales and adjustment discounts or
' surcharges. Every builder except GenericAddItem follows the same steps: it calls
' ClearJournalProc, writes a pending pickup marker, and refills the journal when the class-level
' one-shot flags ask for it, clearing each flag after use. Each builder then fills a new item,
' adjusts signs when RefundFlags reports a refund, and sends the item through PushSales to the
' broadcast and CCTV objects. Only after that does it hand the item to AddItemToCollection, which
' reads the quantity, stock quantity and TotalValueIgnoreComps back from the finished item. The
' refund state, wastage state and, in most builders, the price level come from shared transaction
' state rather than from the arguments.
Imports Newtonsoft.Json

Partial Public Class cTransaction

#Region "Private Class Variables"


#End Region

#Region "Properties"

#End Region

#Region "Constructors"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Records cash taken out of the drawer as one line whose value is the negated amount, so a
    ''' paid out of 10.00 is stored as -10.00 with quantity 1 and AddToSubTotal set. The numeric
    ''' reason goes to PaidOutReason, the reason text to AltDescription, szDetails to
    ''' AltDescription2, and lMediaRestriction is carried on the item. The returned item is the same
    ''' instance that was pushed and added to the collection.
    ''' </summary>
    Public Function AddPaidOut(ByVal objJournal As CustomControl.CustomJournal,
                               ByVal szCurrSymbol As String,
                               ByVal dAmount As Double,
                               ByVal lReasonCode As Int64,
                               ByVal szPaidOutReason As String,
                               ByVal objClerk As cClerkRec,
                               ByVal objThisEcr As cECRRec,
                               ByRef objRearForm As CustomControl.frmRearScreen,
                               ByVal objRearDisplay As cRearDisplay,
                               ByVal objSalesBroadcast As cSalesBroadcast,
                               ByVal objCCTV As cCCTVDevice,
                               ByVal szDetails As String,
                               ByVal lClerkManagerOverride As Int64,
                               ByVal lMediaRestriction As Int64) As cTransItem

        ' Called before the marker, the refresh and the new line, so whatever ClearJournalProc
        ' does to the journal and rear form happens before anything new is written.
        ClearJournalProc(objJournal, objRearForm)

        ' One-shot flag: when it is set, a pickup marker is written ahead of this line with an
        ' empty final argument, and the flag is cleared so the next line does not write another
        ' marker.
        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        ' Second one-shot flag: the whole journal is refilled with eAll after any marker, then the
        ' flag is reset so later lines skip the refill until something sets it again.
        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        ' A paid out always starts as one unit; the amount is negated below so the stored value
        ' has the opposite sign to the amount entered.
        Dim iQty As Integer = 1
        Dim dStockQuantity As Double = 1
        Dim dTotalValue As Double = dAmount * -1
        Dim objTransItem As New cTransItem()

        ' Terminal details are stamped on the item first, before any of the line fields are
        ' assigned.
        objTransItem.SetEcrDetails(objThisEcr)

        ' For any refund type, quantity, stock quantity and value all flip together: a paid out of
        ' 10.00 becomes quantity -1, stock quantity -1 and value +10.00. The refund reason is
        ' copied here only for the two listed refund types.
        If RefundFlags.IsRefund Then

            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select

            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        ' The line type and the fixed description "Paid Out" identify the line, and the
        ' transaction's own PriceLevel is stamped on it.
        objTransItem.LineType = cTransItem.eLineTypes.ePaidOut
        objTransItem.Offset = 0
        objTransItem.TotalValue = dTotalValue
        objTransItem.Description = "Paid Out"
        objTransItem.ClerkManagerOverride = lClerkManagerOverride
        objTransItem.PriceLevel = PriceLevel

        ' When the global option to hide currency symbols is on, CurrencySymbol is not assigned at
        ' all and keeps whatever value a new cTransItem holds.
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If

        objTransItem.Quantity = iQty
        objTransItem.StockQuantity = dStockQuantity
        ' Clerk attribution and sales mode come from GetClerkSoldItem and GetLineSalesMode, both
        ' given objClerk, but the sales type is fixed to ePaidOut rather than taken from
        ' GetLineSalesType.
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesType = cTransItem.eLineSaleType.ePaidOut
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.ZeroTaxItem = False
        ' Refund type and reason are copied on every call, refund or not, so a non-refund line
        ' still records whatever RefundFlags currently holds.
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason
        ' The caller's numeric reason, its text and the free details are kept in three separate
        ' fields, so one can be read without parsing another.
        objTransItem.PaidOutReason = lReasonCode
        objTransItem.AltDescription = szPaidOutReason
        objTransItem.AltDescription2 = szDetails
        objTransItem.MediaRestriction = lMediaRestriction

        ' PushSales runs before AddItemToCollection, so the broadcast and CCTV objects receive the
        ' finished item before it joins the collection; the wastage state is read from the shared
        ' WastageFlags.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        ' Quantity, stock quantity and value are read back from the item, so they already carry
        ' any refund sign; the value passed is TotalValueIgnoreComps, not TotalValue.
        AddItemToCollection(objTransItem.Quantity,
                            objTransItem.StockQuantity ,
                            objTransItem.TotalValueIgnoreComps,
                            objTransItem,
                            String.Empty,
                            True,
                            True,
                            objJournal,
                            objRearForm,
                            objRearDisplay)

        Return objTransItem

    End Function

    ''' <summary>
    ''' Like AddPaidOut, but for a count of units. ItemPrice holds the negated unit amount, and
    ''' TotalValue multiplies it by the count as it was passed in. For example, dAmount 0.20 and
    ''' iQty 5 give ItemPrice -0.20, TotalValue -1.00 and Quantity 5. There is no reason code or
    ''' details text, and the sales type comes from GetLineSalesType.
    ''' </summary>
    Public Function AddDRSPaidOut(ByVal objJournal As CustomControl.CustomJournal,
                               ByVal szCurrSymbol As String,
                               ByVal dAmount As Double,
                               ByVal objClerk As cClerkRec,
                               ByVal objThisEcr As cECRRec,
                               ByRef objRearForm As CustomControl.frmRearScreen,
                               ByVal objRearDisplay As cRearDisplay,
                               ByVal objSalesBroadcast As cSalesBroadcast,
                               ByVal objCCTV As cCCTVDevice,
                               ByVal lClerkManagerOverride As Int64,
                               ByVal lMediaRestriction As Int64,
                               ByVal iQty As Integer) As cTransItem

        ClearJournalProc(objJournal, objRearForm)

        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        ' The count is copied into iQuantity before any refund handling; only iQty and
        ' dStockQuantity are flipped below, and iQuantity is what multiplies the unit value.
        Dim dStockQuantity As Double = iQty
        Dim iQuantity As Integer = iQty
        Dim dTotalValue As Double = dAmount * -1

        Dim objTransItem As New cTransItem()

        objTransItem.SetEcrDetails(objThisEcr)

        ' Refund branch: with dAmount 0.20 and iQty 5, this yields ItemPrice +0.20, TotalValue
        ' 0.20 × 5 = 1.00, Quantity -5 and StockQuantity -5, because iQuantity keeps its positive
        ' copy.
        If RefundFlags.IsRefund Then

            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select

            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        ' The line type is eDRSPaidOut with the fixed description "DRS Paid Out".
        objTransItem.LineType = cTransItem.eLineTypes.eDRSPaidOut
        objTransItem.Offset = 0
        ' ItemPrice is the signed unit amount, and TotalValue is that unit amount times the
        ' unflipped count.
        objTransItem.ItemPrice = dTotalValue
        objTransItem.TotalValue = dTotalValue * iQuantity
        objTransItem.Description = "DRS Paid Out"
        objTransItem.ClerkManagerOverride = lClerkManagerOverride
        objTransItem.PriceLevel = PriceLevel

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If

        ' Quantity takes the possibly flipped iQty, not iQuantity.
        objTransItem.Quantity = iQty
        objTransItem.StockQuantity = dStockQuantity
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        ' The sales type comes from GetLineSalesType, unlike AddPaidOut, which fixes it to
        ' ePaidOut.
        objTransItem.LineSalesType = GetLineSalesType()
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.ZeroTaxItem = False
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason
        objTransItem.MediaRestriction = lMediaRestriction

        ' Pushed and then collected in the same order as the other builders, using the values
        ' already stored on the item.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity,
                            objTransItem.StockQuantity,
                            objTransItem.TotalValueIgnoreComps,
                            objTransItem,
                            String.Empty,
                            True,
                            True,
                            objJournal,
                            objRearForm,
                            objRearDisplay)

        Return objTransItem

    End Function

    ''' <summary>
    ''' Adds a ledger settlement line for dAmount with quantity 1, keeping the amount's entered sign
    ''' unless refunding. The guest name, scheme number, card expiry date and a free string are
    ''' stored on the item. The sales type is fixed to eLedgerSettlement.
    ''' </summary>
    Public Function AddLedgerSettlement(ByVal objJournal As CustomControl.CustomJournal,
                                        ByVal szGuestName As String,
                                        ByVal lSchemeNoUsed As Int64,
                                        ByVal dtCardExpireDate As DateTime,
                                        ByVal szStringData1 As String,
                                        ByVal szCurrSymbol As String,
                                        ByVal dAmount As Double,
                                        ByVal objClerk As cClerkRec,
                                        ByVal objThisEcr As cECRRec,
                                        ByRef objRearForm As CustomControl.frmRearScreen,
                                        ByVal objRearDisplay As cRearDisplay,
                                        ByVal objSalesBroadcast As cSalesBroadcast,
                                        ByVal objCCTV As cCCTVDevice,
                                        ByVal lClerkManagerOverride As Int64) As cTransItem

        ' Same opening steps as the other builders: clear the journal, write a pending pickup
        ' marker once, and refill the journal once if flagged.
        ClearJournalProc(objJournal, objRearForm)

        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim iQty As Integer = 1
        Dim dStockQuantity As Double = 1
        ' Unlike paid outs, the amount is not negated, so settling 25.00 gives a +25.00 line;
        ' under refund it becomes -25.00 with quantity -1.
        Dim dTotalValue As Double = dAmount
        Dim objTransItem As New cTransItem()

        objTransItem.SetEcrDetails(objThisEcr)

        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select
            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        ' The line type is eLedgerSettleMent with the fixed description "Ledger Settlement";
        ' Offset is 0 as in the other fixed-type lines.
        objTransItem.LineType = cTransItem.eLineTypes.eLedgerSettleMent
        objTransItem.Offset = 0
        objTransItem.TotalValue = dTotalValue
        objTransItem.Description = "Ledger Settlement"
        objTransItem.ClerkManagerOverride = lClerkManagerOverride
        objTransItem.PriceLevel = PriceLevel

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If
        objTransItem.Quantity = iQty
        objTransItem.StockQuantity = dStockQuantity
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        ' Fixed sales type, not taken from GetLineSalesType.
        objTransItem.LineSalesType = cTransItem.eLineSaleType.eLedgerSettlement
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.ZeroTaxItem = False
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason
        ' The guest name is stored in RoomDescription; the scheme number, expiry date and
        ' szStringData1 are copied unchanged, with no validation of the date.
        objTransItem.RoomDescription = szGuestName
        objTransItem.SchemeNoUsed = lSchemeNoUsed
        objTransItem.CardExpireDate = dtCardExpireDate
        objTransItem.StringData1 = szStringData1

        ' The item is pushed before it is collected, as in the other builders.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity,
                             objTransItem.StockQuantity ,
                             objTransItem.TotalValueIgnoreComps,
                             objTransItem,
                             String.Empty,
                             True,
                             True,
                             objJournal,
                             objRearForm,
                             objRearDisplay)

        Return objTransItem

    End Function

    ''' <summary>
    ''' Adds a deposit line for dAmount with quantity 1, keeping the amount's entered sign unless
    ''' refunding. It stores the email address on the item and the customer data string in
    ''' StringData1. The sales type is fixed to eDepositRecieved.
    ''' </summary>
    Public Function AddDepositReceived(ByVal objJournal As CustomControl.CustomJournal,
                                       ByVal szCurrSymbol As String,
                                       ByVal dAmount As Double,
                                       ByVal objClerk As cClerkRec,
                                       ByVal objThisEcr As cECRRec,
                                       ByRef objRearForm As CustomControl.frmRearScreen,
                                       ByVal objRearDisplay As cRearDisplay,
                                       ByVal objSalesBroadcast As cSalesBroadcast,
                                       ByVal objCCTV As cCCTVDevice,
                                       ByVal lClerkManagerOverride As Int64,
                                       ByVal szCustomerData As String,
                                       ByVal szEmail As String) As cTransItem

        ' Same opening sequence: journal clear, then the one-shot marker, then the one-shot
        ' journal refill.
        ClearJournalProc(objJournal, objRearForm)

        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim iQty As Integer = 1
        Dim dStockQuantity As Double = 1
        ' The deposit value keeps the entered sign; a deposit of 50.00 is a +50.00 line.
        Dim dTotalValue As Double = dAmount
        Dim objTransItem As New cTransItem()

        objTransItem.SetEcrDetails(objThisEcr)

        ' Under refund, a deposit of 50.00 becomes quantity -1, stock quantity -1 and value
        ' -50.00.
        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select
            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        objTransItem.LineType = cTransItem.eLineTypes.eDepositReceived
        objTransItem.Offset = 0
        objTransItem.TotalValue = dTotalValue
        objTransItem.Description = "Deposit Received"
        objTransItem.ClerkManagerOverride = lClerkManagerOverride
        objTransItem.PriceLevel = PriceLevel
        ' The email address is copied exactly as passed, whether empty or not.
        objTransItem.EmailAddress = szEmail

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If

        objTransItem.Quantity = iQty
        objTransItem.StockQuantity = dStockQuantity
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesType = cTransItem.eLineSaleType.eDepositRecieved
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.ZeroTaxItem = False
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason
        ' Customer data is stored in StringData1 as given.
        objTransItem.StringData1 = szCustomerData

        ' Broadcast first, then the collection, as in every builder here.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity,
                            objTransItem.StockQuantity ,
                            objTransItem.TotalValueIgnoreComps,
                            objTransItem,
                            String.Empty,
                            True,
                            True,
                            objJournal,
                            objRearForm,
                            objRearDisplay)

        Return objTransItem

    End Function

    ''' <summary>
    ''' Adds a gift card sale line for dAmount with quantity 1, carrying the card number, reason
    ''' code, card type and the reply data string. The card number is written to both StringData1
    ''' and CardNoUsed, and lReasonCode to both ReasonCode and SchemeNoUsed, so readers of either
    ''' field see the same value.
    ''' </summary>
    Public Function AddGiftCardSale(ByVal objJournal As CustomControl.CustomJournal,
                                    ByVal szCurrSymbol As String,
                                    ByVal dAmount As Double,
                                    ByVal objClerk As cClerkRec,
                                    ByVal objThisEcr As cECRRec,
                                    ByRef objRearForm As CustomControl.frmRearScreen,
                                    ByVal objRearDisplay As cRearDisplay,
                                    ByVal objSalesBroadcast As cSalesBroadcast,
                                    ByVal objCCTV As cCCTVDevice,
                                    ByVal lClerkManagerOverride As Int64,
                                    ByVal szCardNo As String,
                                    ByVal lReasonCode As Int64,
                                    ByVal szGivexReplyData As String,
                                    ByVal CardTypeUsed As cTransItem.eCardType) As cTransItem

        ' Standard opening: clear the journal, then write the marker and refresh the journal only
        ' if their flags are set.
        ClearJournalProc(objJournal, objRearForm)

        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim iQty As Integer = 1
        Dim dStockQuantity As Double = 1
        ' The sale value keeps its entered sign; under refund, a 30.00 card sale becomes -30.00
        ' with quantity -1.
        Dim dTotalValue As Double = dAmount
        Dim objTransItem As New cTransItem()

        objTransItem.SetEcrDetails(objThisEcr)

        ' The refund flips quantity, stock quantity and value together, whatever the refund type.
        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select
            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        objTransItem.LineType = cTransItem.eLineTypes.ePelviVioGiftCardSale
        objTransItem.Offset = 0
        objTransItem.TotalValue = dTotalValue
        ' The fixed description "GiftCard Sale" is used whatever card type is passed.
        objTransItem.Description = "GiftCard Sale"
        objTransItem.ClerkManagerOverride = lClerkManagerOverride
        objTransItem.PriceLevel = PriceLevel

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If
        objTransItem.Quantity = iQty
        ' CardTypeUsed is copied from the caller's card type argument.
        objTransItem.CardTypeUsed = CardTypeUsed
        objTransItem.StockQuantity = dStockQuantity
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        ' The sales type comes from GetLineSalesType rather than a fixed gift-card value.
        objTransItem.LineSalesType = GetLineSalesType()
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.ZeroTaxItem = False
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason
        ' The same card number and the same reason code are each written to two fields.
        objTransItem.StringData1 = szCardNo
        objTransItem.CardNoUsed = szCardNo
        objTransItem.ReasonCode = lReasonCode
        objTransItem.SchemeNoUsed = lReasonCode
        ' The reply data string is stored unchanged on the item.
        objTransItem.GivexReplyData = szGivexReplyData

        ' Pushed and then collected with values read back from the item.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity, _
                             objTransItem.StockQuantity , _
                             objTransItem.TotalValueIgnoreComps, _
                             objTransItem, _
                             String.Empty, _
                             True, _
                             True, _
                             objJournal, _
                             objRearForm, _
                             objRearDisplay)

        Return objTransItem

    End Function


    ''' <summary>
    ''' Adds an adjustment (discount or surcharge) line keyed by the caller's GUID, then records it
    ''' again through AddPluDiscEntry. dDiscount is stored as the line value exactly as given, and
    ''' its sign only picks the default description. The line also carries voucher code and system,
    ''' reward type, reward id, source, reason number and the service-charge flag. The clerk is
    ''' recorded through objClerk.ClerkID directly instead of GetClerkSoldItem.
    ''' </summary>
    Private Function Add3rdPartyDiscount(ByVal objJournal As CustomControl.CustomJournal, _
                                         ByVal lAdjustmentNo As Int64, _
                                         ByVal szDesc As String, _
                                         ByVal szCurrSymbol As String, _
                                         ByVal dDiscount As Double, _
                                         ByVal objClerk As cClerkRec, _
                                         ByVal objThisEcr As cECRRec, _
                                         ByRef objRearForm As CustomControl.frmRearScreen, _
                                         ByVal objRearDisplay As cRearDisplay, _
                                         ByVal objSalesBroadcast As cSalesBroadcast, _
                                         ByVal objCCTV As cCCTVDevice, _
                                         ByVal szCode As String, _
                                         ByVal dUnitPrice As Decimal, _
                                         ByVal iQtyItems As Integer, _
                                         ByVal szAdjustGUID As String, _
                                         ByVal lEcrLocation As Int64, _
                                         ByVal eSource As cTransItem.eAddSource, _
                                         ByVal szPepperRewardID As String, _
                                         ByVal eVoucherSystem As FunctionFlags.cRedeemWebVoucher.enumVoucherSystem, _
                                         ByVal szVoucherCode As String, _
                                         ByVal eRewardType As cTransItem.enumAdjustmentRewardType, _
                                         ByVal bIsServiceCharge As Boolean, _
                                         ByVal szAppPath As String, _
                                         ByVal szCallingProc As String, _
                                         ByVal lReasonNo As Int64) As cTransItem


        ' The same journal clearing, marker and refresh steps run before the adjustment is built.
        ClearJournalProc(objJournal, objRearForm)

        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        ' The count starts from iQtyItems rather than 1; lCleark holds the clerk id used in two
        ' places below.
        Dim iQty As Integer = iQtyItems
        Dim dStockQuantity As Double = iQtyItems
        Dim objTransItem As New cTransItem()
        Dim lCleark As Int64 = 0

        ' A Nothing description is turned into an empty string first, so the Length check below
        ' cannot throw.
        If (szDesc Is Nothing) Then szDesc = String.Empty

        ' With no description, the sign of dDiscount picks the text: 1.50 gives "Surcharge", while
        ' -1.50 or 0 give "Discount".
        If (szDesc.Length = 0) Then
            If (dDiscount > 0) Then
                szDesc = "Surcharge"
            Else
                szDesc = "Discount"
            End If
        End If

        ' With no clerk, the id stays 0 and is used for ClerkSoldItem and for AddPluDiscEntry,
        ' while GetLineSalesMode is still handed objClerk itself, possibly Nothing.
        If objClerk IsNot Nothing Then
            lCleark = objClerk.ClerkID
        End If

        objTransItem.SetEcrDetails(objThisEcr)

        ' CInt narrows the Int64 location and raises OverflowException for values outside the
        ' Int32 range.
        objTransItem.EcrLocationSoldAt = CInt(lEcrLocation)

        ' Voucher code and voucher system are copied as passed, empty or not.
        objTransItem.VoucherCodeUsed = szVoucherCode
        objTransItem.VoucherSystem = eVoucherSystem

        ' On refund, the two listed types set the count to -1 outright instead of negating it, so
        ' iQtyItems 3 becomes -1, not -3. dDiscount keeps its sign, and other refund types leave
        ' the count as passed.
        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    iQty = -1
                    dStockQuantity = -1
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    iQty = -1
                    dStockQuantity = -1
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select
        End If

        objTransItem.AddSource = eSource
        objTransItem.LineType = cTransItem.eLineTypes.eAdjustment
        ' The adjustment number is stored as Offset and then copied into AdjustmentNo, and the
        ' Offset is what AddPluDiscEntry receives later.
        objTransItem.Offset = lAdjustmentNo
        objTransItem.AdjustmentNo = objTransItem.Offset
        objTransItem.AdjustmentReason = lReasonNo
        ' The value is dDiscount unchanged, so a refund here changes the quantity sign but not the
        ' value sign.
        objTransItem.TotalValue = dDiscount

        objTransItem.Description = szDesc
        objTransItem.PriceLevel = PriceLevel

        ' The caller's GUID becomes the item key and is passed again to AddPluDiscEntry, so the
        ' item and that entry share the same key; szCode goes to AltDescription2.
        objTransItem.Key = szAdjustGUID
        objTransItem.AltDescription2 = szCode
        objTransItem.PepperRewardID = szPepperRewardID

        ' DirectDiscount is set on this line, and ZeroTaxItem is not assigned here, unlike in the
        ' other builders.
        objTransItem.DirectDiscount = True

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If

        objTransItem.Quantity = iQty
        objTransItem.StockQuantity = dStockQuantity
        ' ClerkSoldItem takes the raw ClerkID, or 0 when no clerk is given.
        objTransItem.ClerkSoldItem = lCleark
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType()
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason

        ' The reward type and service-charge flag are set after the refund fields; the
        ' service-charge flag is also passed to AddPluDiscEntry.
        objTransItem.AdjustmentRewardType = eRewardType
        objTransItem.IsServiceCharge = bIsServiceCharge

        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        ' The item is added before AddPluDiscEntry runs, so the adjustment line exists in the
        ' collection when the entry is written.
        AddItemToCollection(objTransItem.Quantity, _
                             objTransItem.StockQuantity , _
                             objTransItem.TotalValueIgnoreComps, _
                             objTransItem, _
                             String.Empty, _
                             True, _
                             True, _
                             objJournal, _
                             objRearForm, _
                             objRearDisplay)

        ' Passes the stored Offset and TotalValue rather than the arguments, along with the
        ' selected refund reason, the service-charge flag, the clerk id, the application path and
        ' the caller's name.
        AddPluDiscEntry(objJournal, _
                       objTransItem.Offset, _
                       szAdjustGUID, _
                       RefundFlags.m_lSelectedReason, _
                       objTransItem.TotalValue, _
                       bIsServiceCharge, _
                       lCleark, _
                       objThisEcr, _
                       szAppPath, _
                       szCallingProc)

        Return objTransItem

    End Function

    ''' <summary>
    ''' Records cash put into the drawer, the counterpart of AddPaidOut. The amount keeps its
    ''' entered sign, so 20.00 gives a +20.00 line with quantity 1, and no media restriction is set.
    ''' The reason code is written to PaidOutReason, the same field paid outs use, with the reason
    ''' text in AltDescription and the details in AltDescription2.
    ''' </summary>
    Public Function AddPaidIn(ByVal objJournal As CustomControl.CustomJournal, _
                              ByVal szCurrSymbol As String, _
                              ByVal dAmount As Double, _
                              ByVal lReasonCode As Int64, _
                              ByVal szPaidInReason As String, _
                              ByVal objClerk As cClerkRec, _
                              ByVal objThisEcr As cECRRec, _
                              ByRef objRearForm As CustomControl.frmRearScreen, _
                              ByVal objRearDisplay As cRearDisplay, _
                              ByVal objSalesBroadcast As cSalesBroadcast, _
                              ByVal objCCTV As cCCTVDevice, _
                              ByVal szDetails As String, _
                              ByVal lClerkManagerOverride As Int64) As cTransItem

        ' Opening steps are identical to AddPaidOut: clear the journal, then the one-shot marker
        ' and refresh.
        ClearJournalProc(objJournal, objRearForm)

        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim iQty As Integer = 1
        Dim dStockQuantity As Double = 1
        ' No negation here: the paid-in value starts with the entered sign.
        Dim dTotalValue As Double = dAmount
        Dim objTransItem As New cTransItem()

        objTransItem.SetEcrDetails(objThisEcr)

        ' Under refund, a 20.00 paid in becomes quantity -1, stock quantity -1 and value -20.00.
        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select

            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        objTransItem.LineType = cTransItem.eLineTypes.ePaidIn
        objTransItem.Offset = 0
        objTransItem.TotalValue = dTotalValue
        objTransItem.Description = "Paid In"
        objTransItem.PriceLevel = PriceLevel

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If

        objTransItem.Quantity = iQty
        ' The manager override is set here after Quantity; the order of these assignments has no
        ' effect on one another.
        objTransItem.ClerkManagerOverride = lClerkManagerOverride
        objTransItem.StockQuantity = dStockQuantity
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        ' The sales type is fixed to ePaidIn.
        objTransItem.LineSalesType = cTransItem.eLineSaleType.ePaidIn
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.ZeroTaxItem = False
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason
        ' Paid-in reasons share the PaidOutReason field with paid-out reasons.
        objTransItem.PaidOutReason = lReasonCode
        objTransItem.AltDescription = szPaidInReason
        objTransItem.AltDescription2 = szDetails

        ' Pushed before collection, using the wastage state from WastageFlags.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity, _
                             objTransItem.StockQuantity , _
                             objTransItem.TotalValueIgnoreComps, _
                             objTransItem, _
                             String.Empty, _
                             True, _
                             True, _
                             objJournal, _
                             objRearForm, _
                             objRearDisplay)

        Return objTransItem

    End Function

    ''' <summary>
    ''' Adds a line settling a room account balance for dAmount, keeping the amount's entered sign
    ''' unless refunding. It records the room number, site id and site id offset, both booking
    ''' references, person id, event module id, area id, folio id and guest name. The opening
    ''' balance is stored in CardBalance.
    ''' </summary>
    Public Function AddRoomSettleMentBalance(ByVal objJournal As CustomControl.CustomJournal, _
                                             ByVal szCurrSymbol As String, _
                                             ByVal szRoomNo As String, _
                                             ByVal szRoomSiteID As String, _
                                             Byval szBookingRef As String, _
                                             Byval iPersonID As Integer, _
                                             ByVal iEventModuleID As Integer, _
                                             ByVal szAreaID As String, _
                                             ByVal szGuestName As String, _
                                             ByVal szFolioID As String, _
                                             ByVal dAmount As Double, _
                                             ByVal objClerk As cClerkRec, _
                                             ByVal objThisEcr As cECRRec, _
                                             ByRef objRearForm As CustomControl.frmRearScreen, _
                                             ByVal objRearDisplay As cRearDisplay, _
                                             ByVal objSalesBroadcast As cSalesBroadcast, _
                                             ByVal objCCTV As cCCTVDevice, _
                                             ByVal lBookingRef As Int64, _
                                             Byval dOpeningBalance As Double, _
                                             ByVal lRoomSiteIdOffset As Int64) As cTransItem

        ' The usual journal clear, pickup marker and one-shot refresh run first.
        ClearJournalProc(objJournal, objRearForm)

        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim iQty As Integer = 1
        Dim dStockQuantity As Double = 1
        ' The settlement value starts with the entered sign.
        Dim dTotalValue As Double = dAmount
        Dim objTransItem As New cTransItem()

        objTransItem.SetEcrDetails(objThisEcr)

        ' Under refund, quantity, stock quantity and value are negated; for example, 80.00 becomes
        ' -80.00 with quantity -1.
        If RefundFlags.IsRefund Then
            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select
            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        objTransItem.LineType = cTransItem.eLineTypes.eRoomSettleMentBalance
        objTransItem.Offset = 0
        ' The room site id string and its numeric offset are stored side by side on the item.
        objTransItem.RoomsSiteID = szRoomSiteID
        objTransItem.TotalValue = dTotalValue
        objTransItem.Description = "Room Account Balance"
        objTransItem.PriceLevel = PriceLevel
        objTransItem.RoomSiteIdOffset = lRoomSiteIdOffset

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If
        objTransItem.Quantity = iQty
        objTransItem.StockQuantity = dStockQuantity
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        ' The sales type comes from GetLineSalesType.
        objTransItem.LineSalesType = GetLineSalesType()
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.ZeroTaxItem = False
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason
        objTransItem.RoomNo = szRoomNo
        ' The guest name is written to both RoomDescription and AltDescription.
        objTransItem.RoomDescription = szGuestName
        ' The numeric booking reference is narrowed into SalesGroup with CInt, which raises
        ' OverflowException beyond the Int32 range; the text reference is stored separately in
        ' BookingRef.
        objTransItem.SalesGroup = CInt(lBookingRef)
        objTransItem.AltDescription = szGuestName
        ' CardBalance holds the opening balance that was passed in, not the amount being settled.
        objTransItem.CardBalance = dOpeningBalance
        objTransItem.BookingRef = szBookingRef
        objTransItem.RoomsPersonID = iPersonID
        objTransItem.RoomsEventModuleID = iEventModuleID
        objTransItem.RoomsAreaID = szAreaID
        objTransItem.RoomFolioID = szFolioID

        ' Broadcast, then collection, as in the other builders.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity, _
                             objTransItem.StockQuantity , _
                             objTransItem.TotalValueIgnoreComps, _
                             objTransItem, _
                             String.Empty, _
                             True, _
                             True, _
                             objJournal, _
                             objRearForm, _
                             objRearDisplay)

        Return objTransItem

    End Function

    ''' <summary>
    ''' Adds a plain on-account line for dAmount with quantity 1, keeping the amount's entered sign
    ''' unless refunding. Apart from the manager override, it carries no extra data, and the sales
    ''' type comes from GetLineSalesType.
    ''' </summary>
    Public Function AddOnAccount(ByVal objJournal As CustomControl.CustomJournal, _
                                 ByVal szCurrSymbol As String, _
                                 ByVal dAmount As Double, _
                                 ByVal objClerk As cClerkRec, _
                                 ByVal objThisEcr As cECRRec, _
                                 ByRef objRearForm As CustomControl.frmRearScreen, _
                                 ByVal objRearDisplay As cRearDisplay, _
                                 ByVal objSalesBroadcast As cSalesBroadcast, _
                                 ByVal objCCTV As cCCTVDevice, _
                                 ByVal lClerkManagerOverride As Int64) As cTransItem

        ' Same opening steps as every other builder except GenericAddItem.
        ClearJournalProc(objJournal, objRearForm)

        If (m_bWritePickupMarker) Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If (m_bRefreshJournalOnNextKey) Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        ' The item is created and stamped before the counts are declared; this order has no effect
        ' because the counts are only locals.
        Dim objTransItem As New cTransItem()

        objTransItem.SetEcrDetails(objThisEcr)

        Dim iQty As Integer = 1
        Dim dStockQuantity As Double = 1
        Dim dTotalValue As Double = dAmount

        ' Under refund, 15.00 on account becomes -15.00 with quantity -1 and stock quantity -1.
        If RefundFlags.IsRefund Then

            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select

            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        objTransItem.LineType = cTransItem.eLineTypes.eOnAccount
        objTransItem.Offset = 0
        objTransItem.TotalValue = dTotalValue
        objTransItem.ClerkManagerOverride = lClerkManagerOverride
        ' The fixed description is "On Account", with Offset 0.
        objTransItem.Description = "On Account"
        objTransItem.PriceLevel = PriceLevel

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If

        objTransItem.Quantity = iQty
        objTransItem.StockQuantity = dStockQuantity
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType()
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        objTransItem.AddToSubTotal = True
        objTransItem.ZeroTaxItem = False
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.RefundReason = RefundFlags.m_lSelectedReason

        ' Pushed, then added with values read back from the item.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity, _
                             objTransItem.StockQuantity , _
                             objTransItem.TotalValueIgnoreComps, _
                             objTransItem, _
                             String.Empty, _
                             True, _
                             True, _
                             objJournal, _
                             objRearForm, _
                             objRearDisplay)


        Return objTransItem

    End Function

    ''' <summary>
    ''' Adds a line of any caller-chosen type, offset, quantity, stock quantity, value, description,
    ''' price level and location, with two data strings. Unlike the other builders, it skips the
    ''' journal clearing, pickup marker and refresh steps, and sets AddToSubTotal to False. It also
    ''' hides the quantity column and sets RefundReason only inside the refund branch. PriceLevel is
    ''' taken from iPriceLevel rather than the transaction's own PriceLevel.
    ''' </summary>
    Public Function GenericAddItem(ByVal objJournal As CustomControl.CustomJournal, _
                                  ByVal objThisEcr As cECRRec, _
                                  ByVal szCurrSymbol As String, _
                                  ByVal objClerk As cClerkRec, _
                                  ByVal eLineType As cTransItem.eLineTypes, _
                                  ByVal lOffset As Int64, _
                                  ByVal iQty As Integer, _
                                  ByVal dStockQuantity As Double, _
                                  ByVal dTotalValue As Double, _
                                  ByVal dPrice As Double, _
                                  ByVal szDescription As String, _
                                  ByVal iSeatingArea As Integer,
                                  ByVal iPrintGroup As Integer, _
                                  ByVal iPriceLevel As Integer, _
                                  ByVal iModifier As Integer, _
                                  ByVal iEcrLocation As Integer, _
                                  ByVal lClerkManagerOverride As Int64, _
                                  ByVal eSource As cTransItem.eAddSource, _
                                  ByVal szData1 As String, _
                                  ByVal szData2 As String, _
                                  ByVal objSalesBroadcast As cSalesBroadcast, _
                                  ByVal objCCTV As cCCTVDevice, _
                                  ByVal objRearForm As CustomControl.frmRearScreen, _
                                  ByVal objRearDisplay As cRearDisplay) As cTransItem


        Dim objTransItem As New cTransItem()

        objTransItem.SetEcrDetails(objThisEcr)

        ' The location is stored as passed, with no narrowing needed since it is already an
        ' Integer.
        objTransItem.EcrLocationSoldAt = iEcrLocation

        ' The refund reason is copied only for the two listed refund types; there is no
        ' unconditional copy later in this method.
        If RefundFlags.IsRefund Then

            Select Case RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    objTransItem.RefundReason = RefundFlags.m_lSelectedReason
            End Select

            ' On refund, all three caller values are negated, so iQty 2, dStockQuantity 2 and
            ' dTotalValue 4.00 become -2, -2 and -4.00.
            iQty *= -1
            dStockQuantity *= -1
            dTotalValue *= -1
        End If

        ' AddSource, line type and offset come straight from the caller, so the caller decides
        ' what kind of line this is.
        objTransItem.AddSource = eSource
        objTransItem.LineType = eLineType
        objTransItem.Offset = lOffset
        objTransItem.TotalValue = dTotalValue
        objTransItem.Description = szDescription
        objTransItem.ClerkManagerOverride = lClerkManagerOverride
        objTransItem.PriceLevel = iPriceLevel
        objTransItem.Quantity = iQty
        objTransItem.StockQuantity = dStockQuantity
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType()
        objTransItem.CIDType = cTransItem.eCustomerIDType.cidNone
        ' The two caller strings go to StringData1 and StringData2 unchanged.
        objTransItem.StringData1 = szData1
        objTransItem.StringData2 = szData2
        ' This is the only builder here that sets AddToSubTotal to False.
        objTransItem.AddToSubTotal = False
        objTransItem.RefundType = RefundFlags.RefundType

        ' The currency symbol is still subject to the global hide option, and is set after the
        ' other fields.
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If

        ' The quantity column is marked hidden for this line only; the other builders leave this
        ' property unset.
        objTransItem.QuantityColoumHidden = True

        ' Pushed before collection, then added with the signed values stored on the item; the rear
        ' form is passed here ByVal, unlike the other builders.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)

        AddItemToCollection(objTransItem.Quantity, _
                             objTransItem.StockQuantity, _
                             objTransItem.TotalValueIgnoreComps, _
                             objTransItem, _
                             String.Empty, _
                             True, _
                             True, _
                             objJournal, _
                             objRearForm, _
                             objRearDisplay)

        Return objTransItem

    End Function

#End Region

End Class
