' Builds the non-sale lines of a transaction: footer text, tips, a spend-limit line and media
' (payment) lines. It also works out which cash drawers the media should open. Each add routine
' fills a new cTransItem with ECR, clerk, sales-mode and price-level details, then passes it to
' AddItemToCollection, which stores it and can also update the journal and rear screen. Before
' building a line, the tip, spend-limit and media routines clear the journal, write any pending
' pickup marker and apply any pending journal refresh, resetting m_bWritePickupMarker and
' m_bRefreshJournalOnNextKey so each happens once; they then call PushSales before the item is
' added. RefundFlags decides signs and refund reasons, and the drawer routines later read the
' OpensDrawer code that the media routine stores on each line.
Imports System.ComponentModel
Imports System.Text
Imports EposDatabase.FunctionFlags

Partial Public Class cTransaction

#Region "Private Members"

#End Region 'Private Members

#Region "Fixed Text Lines"

   ''' <summary>
   ''' Joins the DataString of every supplied print line into one footer line (PrintText1) and adds
   ''' it to the transaction. It returns Nothing, and adds nothing, when arrLines is Nothing or
   ''' empty. The line has zero quantity and value and is hidden on both journal and receipt, so it
   ''' only carries text. Nothing is passed for the journal and screens, so no display object is
   ''' handed to AddItemToCollection.
   ''' </summary>
   Public Function AddReceiptFooterText(ByVal objThisEcr As cECRRec, _
                                objClerk As cClerkRec, _
                                ByVal arrLines() As cPrintText) As cTransItem
      Dim sb As New StringBuilder("")
      Dim objItem As cTransItem = Nothing

      ' Both a Nothing array and a zero-length array skip the whole build, leaving objItem as
      ' Nothing for the caller.
      If (arrLines IsNot Nothing) AndAlso (arrLines.Length > 0) Then
         For Each x As cPrintText In arrLines
            ' Lines are appended with no separator, so any line breaks must already be inside each
            ' DataString; for example "ABC" and "DEF" become "ABCDEF".
            sb.Append(x.DataString)
         Next

         objItem = New cTransItem

         objItem.SetEcrDetails(objThisEcr)

         objItem.LineType = cTransItem.eLineTypes.eReceiptFooterTextInfo
         objItem.Offset = 0
         objItem.TotalValue = 0
         objItem.PrintText1 = sb.ToString()
         objItem.Quantity = 0
         objItem.StockQuantity = 0
         objItem.ItemPrice = 0
         objItem.SalesGroup = 0
         objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
         objItem.LineSalesMode = GetLineSalesMode(objClerk)
         objItem.LineSalesType = GetLineSalesType
         ' Not error-correctable, so the footer cannot be removed the way a sold item can.
         objItem.AllowErrorCorrect = False
         objItem.QuantityColoumHidden = True
         objItem.ValueColoumHidden = True
         objItem.HiddenOnJournal = True
         objItem.HiddenOnReceipt = True
         objItem.PriceLevel = PriceLevel

         ' The quantity, stock quantity and value passed are all zero.
         AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, Nothing, Nothing, Nothing)

      End If

      Return objItem
   End Function

   ''' <summary>
   ''' Uses the same concatenation as AddReceiptFooterText but with the KP footer line type.
   ''' Quantity is 1, and send flags are raised on every printer slot, so the text is queued for
   ''' both KP and KV output. It returns Nothing when arrLines is Nothing or empty.
   ''' </summary>
   Public Function AddKPFooterText(ByVal objThisEcr As cECRRec, _
                                   objClerk As cClerkRec, _
                                   ByVal arrLines() As cPrintText) As cTransItem
      Dim sb As New StringBuilder("")
      Dim objItem As cTransItem = Nothing
      Dim iPrinter As Integer

      If (arrLines IsNot Nothing) AndAlso (arrLines.Length > 0) Then
         For Each x As cPrintText In arrLines
            sb.Append(x.DataString)
         Next

         objItem = New cTransItem

         objItem.SetEcrDetails(objThisEcr)

         objItem.LineType = cTransItem.eLineTypes.eKPFooterTextInfo
         objItem.Offset = 0
         objItem.TotalValue = 0
         objItem.PrintText1 = sb.ToString()
         ' Quantity is 1 here, unlike the receipt footer's 0, because it is copied into KPSendQty
         ' and KVSendQty below as the amount to send.
         objItem.Quantity = 1
         objItem.StockQuantity = 0
         objItem.ItemPrice = 0
         objItem.SalesGroup = 0
         objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
         objItem.LineSalesMode = GetLineSalesMode(objClerk)
         objItem.LineSalesType = GetLineSalesType
         objItem.AllowErrorCorrect = False
         objItem.QuantityColoumHidden = True
         objItem.ValueColoumHidden = True
         objItem.HiddenOnJournal = True
         objItem.HiddenOnReceipt = True
         objItem.PriceLevel = PriceLevel

         objItem.KPSendQty = objItem.Quantity
         objItem.KVSendQty = objItem.Quantity

         ' Slots run from 1 to eMaxPrinters inclusive. Each slot has its last-sent counts zeroed
         ' and its need-to-send flags raised, so the line counts as unsent on every KP and KV
         ' slot.
         For iPrinter = 1 To eMaxPrinters
            objItem.LastSentKPQty(iPrinter) = 0
            objItem.NeedToSendToKP(iPrinter) = True
            objItem.LastSentKVQty(iPrinter) = 0
            objItem.NeedToSendToKV(iPrinter) = True
         Next iPrinter

         AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, String.Empty, True, True, Nothing, Nothing, Nothing)

      End If

      Return objItem
   End Function

#End Region 'Fixed Text Lines

#Region "Misc Functions"

   ''' <summary>
   ''' Adds a tip line for dTipAmount and returns the new item. The tip is linked to the media
   ''' number lFromMediaNo, stored in LongData1. In refund mode the quantity, stock quantity and
   ''' value are all negated. The tip counts toward the subtotal, and the journal and rear screen
   ''' are passed through so AddItemToCollection can update them.
   ''' </summary>
   Public Function AddTip(ByVal objJournal As CustomControl.CustomJournal, _
                          ByVal szCurrSymbol As String, _
                          ByVal dTipAmount As Double, _
                          ByVal objClerk As cClerkRec, _
                          ByVal objThisEcr As cECRRec, _
                          ByRef objRearForm As CustomControl.frmRearScreen, _
                          ByVal objRearDisplay As cRearDisplay, _
                          ByVal objSalesBroadcast As cSalesBroadcast, _
                          ByVal objCCTV As cCCTVDevice, _
                          ByVal lFromMediaNo As Long, _
                          ByVal lClerkManagerOverride As Long, _
                          ByVal lEcrLocation As Long, _
                          ByVal eSource As cTransItem.eAddSource) As cTransItem     ' Version 145
      Dim objNewTransItem As New cTransItem
      Dim iQty As Integer
      Dim iStockQty As Integer
      Dim dTipValue As Double

      ' Runs before any line is built. The same three-step preamble (clear, pickup marker, journal
      ' refresh) appears in AddTrackSpendLimit and AddMediaSubFunction.
      ClearJournalProc(objJournal, objRearForm)

      If (m_bWritePickupMarker = True) Then
         '
         'We have rung Sales that the date changed while this transaction is taking place, but it hasnt been closed,
         'We dont want to print the pickup marker yet as we need to close this transaction off, comp/exchanges could be added before the next
         'transaction is totaled or closed.
         'We need to print the pickup marker now however before we ring any sales for the next transaction, and before the Z read is printed
         '
         AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
         ' Cleared after writing so the marker is added only once, not again on the next tip or
         ' media.
         m_bWritePickupMarker = False
      End If

      If (m_bRefreshJournalOnNextKey = True) Then
         FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
         ' Cleared so the full journal refill happens once, on the first key after the flag was
         ' set.
         m_bRefreshJournalOnNextKey = False
      End If

      objNewTransItem.SetEcrDetails(objThisEcr)
      ' CInt narrows the Long location and throws an overflow for values outside the Integer
      ' range.
      objNewTransItem.EcrLocationSoldAt = CInt(lEcrLocation)
      iQty = 1
      iStockQty = 1
      ' Starts from a positive sale of one unit at the given amount; the refund block below may
      ' flip all three signs.
      dTipValue = dTipAmount

      ' Any refund negates the figures, but a refund reason is copied only for the no-stock and
      ' back-to-stock refund types. Other refund types keep RefundReason at its default.
      If (Me.RefundFlags.IsRefund = True) Then
         Select Case Me.RefundFlags.RefundType

            Case cTransItem.eRefundType.eRefundNoStock
               objNewTransItem.RefundReason = Me.RefundFlags.m_lSelectedReason

            Case cTransItem.eRefundType.eRefundBackToStock
               objNewTransItem.RefundReason = Me.RefundFlags.m_lSelectedReason

         End Select

         ' For example, a tip of 2.50 rung in refund mode is stored as quantity -1, stock quantity
         ' -1 and value -2.50.
         iQty = iQty * -1
         iStockQty = iStockQty * -1
         dTipValue = dTipValue * -1
      End If

      objNewTransItem.AddSource = eSource              ' Version 145
      objNewTransItem.LineType = cTransItem.eLineTypes.eTip
      objNewTransItem.Offset = 0
      objNewTransItem.TotalValue = dTipValue
      ' The description comes from the user text table under the key "TIP", so it follows whatever
      ' text is configured there.
      objNewTransItem.Description = cUsrTxt.Txt("TIP")
      objNewTransItem.ClerkManagerOverride = lClerkManagerOverride
      objNewTransItem.PriceLevel = PriceLevel
      objNewTransItem.Quantity = iQty
      objNewTransItem.StockQuantity = iStockQty
      objNewTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
      objNewTransItem.LineSalesMode = GetLineSalesMode(objClerk)
      objNewTransItem.LineSalesType = GetLineSalesType
      objNewTransItem.CIDType = 0
      objNewTransItem.LongData1 = lFromMediaNo
      ' True makes the tip part of the subtotal, in contrast to the spend-limit line, which sets
      ' this to False.
      objNewTransItem.AddToSubTotal = True
      objNewTransItem.ZeroTaxItem = False                         ' Version 131
      objNewTransItem.RefundType = Me.RefundFlags.RefundType      ' Version 158
      ' The symbol is stored only when the global option to hide symbols on items is off;
      ' otherwise CurrencySymbol keeps its default.
      If (cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False) Then      ' Version 158
         objNewTransItem.CurrencySymbol = szCurrSymbol
      End If
      objNewTransItem.QuantityColoumHidden = True

      ' The broadcast happens before the item is stored, carrying the already negated refund
      ' figures and the current wastage state.
      PushSales(objSalesBroadcast, objCCTV, objNewTransItem, 0, False, Me.WastageFlags.IsWastage)

      '****************************************
      ' Add the Tip to the collection can also update journal and rear screen.
      '****************************************
      AddItemToCollection(objNewTransItem.Quantity, _
                          objNewTransItem.StockQuantity, _
                          objNewTransItem.TotalValueIgnoreComps, _
                          objNewTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

      Return objNewTransItem
   End Function

   ''' <summary>
   ''' Sets the maximum spend for the transaction as a single spend-limit line. If MaxTrackSpendLine
   ''' returns an existing line, only its value is replaced, the journal total is refreshed and that
   ''' same item is returned. If there is no existing line and dTrackLimit is 0, nothing is added
   ''' and the function returns Nothing. Otherwise a new line that does not add to the subtotal is
   ''' built, broadcast and added.
   ''' </summary>
   Public Function AddTrackSpendLimit(ByVal objJournal As CustomControl.CustomJournal, _
                                       ByVal szCurrSymbol As String, _
                                       ByVal dTrackLimit As Double, _
                                       ByVal objClerk As cClerkRec, _
                                       ByVal objThisEcr As cECRRec, _
                                       ByRef objRearForm As CustomControl.frmRearScreen, _
                                       ByVal objRearDisplay As cRearDisplay, _
                                       ByVal objSalesBroadcast As cSalesBroadcast, _
                                       ByVal objCCTV As cCCTVDevice, _
                                       ByVal iWarnAtPercent As Integer, _
                                       ByVal lClerkManagerOverride As Long) As cTransItem
      Dim objNewTransItem As New cTransItem
      Dim iQty As Integer
      Dim iStockQty As Integer
      Dim objTrackLimitItem As cTransItem

      ClearJournalProc(objJournal, objRearForm)

      If (m_bWritePickupMarker = True) Then
         '
         'We have rung Sales that the date changed while this transaction is taking place, but it hasn't been closed,
         'We don't want to print the pickup marker yet as we need to close this transaction off, comp/exchanges could be added before the next
         'transaction is totaled or closed.
         'We need to print the pickup marker now however before we ring any sales for the next transaction, and before the Z read is printed
         '
         AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
         m_bWritePickupMarker = False
      End If

      If (m_bRefreshJournalOnNextKey = True) Then
         FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
         m_bRefreshJournalOnNextKey = False
      End If

      ' The warning percentage is clamped to 0–100 before use, so 150 becomes 100 and -5 becomes
      ' 0.
      If (iWarnAtPercent > 100) Then
         iWarnAtPercent = 100
      End If

      If (iWarnAtPercent < 0) Then
         iWarnAtPercent = 0
      End If

      ' An existing spend-limit line decides between the update path and the create path below.
      objTrackLimitItem = MaxTrackSpendLine

      If (objTrackLimitItem Is Nothing) Then
         ' A zero limit with no existing line leaves nothing to track, so Exit Function returns
         ' Nothing (the function's default) without touching the collection. The pickup marker and
         ' journal refresh above have already run by this point.
         If (dTrackLimit = 0) Then
            ' don't bother 
            Exit Function
         End If

         ' Replaces the item created at declaration, so the new line starts from a fresh
         ' cTransItem.
         objNewTransItem = New cTransItem
         objNewTransItem.SetEcrDetails(objThisEcr)
         objNewTransItem.LineType = cTransItem.eLineTypes.eTrackSpendLimit
         objNewTransItem.Offset = 0
         objNewTransItem.TotalValue = dTrackLimit
         objNewTransItem.Description = "Spend Limit Added"
         objNewTransItem.ClerkManagerOverride = lClerkManagerOverride
         objNewTransItem.PriceLevel = PriceLevel
         objNewTransItem.QuantityColoumHidden = True
         If (cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False) Then      ' Version 158
            objNewTransItem.CurrencySymbol = szCurrSymbol
         End If

         iQty = 1
         iStockQty = 1

         ' In refund mode, quantity and stock quantity end as -1 for every refund type, because
         ' the assignments after the Select apply to all of them. The limit value itself is not
         ' negated.
         If (Me.RefundFlags.IsRefund = True) Then
            Select Case Me.RefundFlags.RefundType

               Case cTransItem.eRefundType.eRefundNoStock
                  iQty = -1
                  iStockQty = -1
                  objNewTransItem.RefundReason = Me.RefundFlags.m_lSelectedReason

               Case cTransItem.eRefundType.eRefundBackToStock
                  iQty = -1
                  iStockQty = -1
                  objNewTransItem.RefundReason = Me.RefundFlags.m_lSelectedReason

            End Select

            iQty = -1
            iStockQty = -1
         End If

         objNewTransItem.Quantity = iQty
         objNewTransItem.StockQuantity = iStockQty
         objNewTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
         objNewTransItem.LineSalesMode = GetLineSalesMode(objClerk)
         objNewTransItem.LineSalesType = GetLineSalesType
         ' On this line SalesGroup holds the clamped warning percentage; for example, 80 for a
         ' warning at 80%.
         objNewTransItem.SalesGroup = iWarnAtPercent
         objNewTransItem.CIDType = 0
         objNewTransItem.RefundType = Me.RefundFlags.RefundType
         objNewTransItem.RefundReason = Me.RefundFlags.m_lSelectedReason
         ' False keeps the limit line out of the subtotal, and error correction is also barred for
         ' it.
         objNewTransItem.AddToSubTotal = False
         objNewTransItem.AllowErrorCorrect = False
         objNewTransItem.TotalValue = dTrackLimit

         ' Broadcast comes before storage, in the same order as AddTip.
         PushSales(objSalesBroadcast, objCCTV, objNewTransItem, 0, False, Me.WastageFlags.IsWastage)

         '****************************************
         ' Add the limit to the collection can also update journal and rear screen.
         '****************************************
         AddItemToCollection(objNewTransItem.Quantity, objNewTransItem.StockQuantity, objNewTransItem.TotalValueIgnoreComps, objNewTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
      Else
         ' On the update path only TotalValue changes; the warning percentage passed in is not
         ' applied to the existing line.
         objTrackLimitItem.TotalValue = dTrackLimit
         If (objJournal IsNot Nothing) Then
            ' Refreshes the journal cell for this item by its Key, but only when a journal is
            ' supplied.
            objJournal.UpDateTotalValue(objTrackLimitItem.Key, objTrackLimitItem.TotalValue)
         End If
         ' Returning the existing item means callers get a line object from both the create and
         ' the update path.
         objNewTransItem = objTrackLimitItem
      End If

      Return objNewTransItem
   End Function

#End Region 'Misc Functions

#Region "Public Procedures"


   ''' <summary>
   ''' Add a Type of Media to the journal.
   ''' Passed in is the Media Record for the Media Added together will the amount and the name
   ''' </summary>
   Public Function AddMedia(ByVal objJournal As CustomControl.CustomJournal, _
                            ByVal szCurrSymbol As String, _
                            ByVal objMediaRec As cMediaRec, _
                            ByVal dValue As Double, _
                            ByVal objClerk As cClerkRec, _
                            ByVal objThisEcr As cECRRec, _
                            ByRef objRearForm As CustomControl.frmRearScreen, _
                            ByVal objRearDisplay As cRearDisplay, _
                            ByVal objSalesBroadcast As cSalesBroadcast, _
                            ByVal lCIDToUse As Long, _
                            ByVal szCardNo As String, _
                            ByVal dCardBalance As Double, _
                            ByVal objCCTV As cCCTVDevice, _
                            ByVal dtCardExpire As Date, _
                            ByVal szGuestName As String, _
                            ByVal lMediaSeqNo As Long, _
                            ByVal szCardToken As String, _
                            ByVal szGivexReplyData As String, _
                            ByVal szStringData1 As String, _
                            ByVal iCardPointsUsed As Integer, _
                            ByVal dCardCashUsed As Double, _
                            ByVal lLoyaltyTransID As Long, _
                            ByVal lClerkManagerOverride As Long, _
                            ByVal szTransactionRef As String, _
                            ByVal iMediaQty As Integer, _
                            ByVal bWebSalesItem As Boolean, _
                            ByVal lEcrlocation As Long, _
                            ByVal iRoomExtraPrinter As Integer, _
                            ByVal eSource As cTransItem.eAddSource, _
                            ByVal szRef As String, _
                            ByVal szEmailAddress As String, _
                            ByVal lCustomerNo As Long, _
                            ByVal szCardNoHash As String, _
                            ByVal iEmployeePoints As Integer, _
                            ByVal lSchemeNoUsed As Long, _
                            ByVal eReaderType As cKeyboardWedge.ReaderTypes, _
                            ByVal szAuthCode As String, _
                            ByVal szBaseCurrencyType As String, _
                            ByVal eVoucherSystem As cRedeemWebVoucher.enumVoucherSystem, _
                            ByVal szVoucherCode As String, _
                            ByVal szLinkedReference As String, _
                            ByVal szMediaDescription As String, _
                            ByVal dtAuthDateTime As Date, _
                            ByVal szEFTCurrency As String, _
                            ByVal szCardIssueCode As String, _
                            ByVal szCardIssueCodeDesc As String, _
                            ByVal lRoomSiteIdOffset As Long, _
                            ByVal szPepperLocationId As String) As cTransItem

      ' Forwards every argument to AddMediaSubFunction, fixing bUpdateJournal to True so the line
      ' shows on the journal, and bIsCashBack to False so it is not marked as cash back.
      Return Me.AddMediaSubFunction(objJournal, szCurrSymbol, objMediaRec, dValue, objClerk, objThisEcr, objRearForm, objRearDisplay, objSalesBroadcast, lCIDToUse, szCardNo, dCardBalance, objCCTV, dtCardExpire, szGuestName, lMediaSeqNo, szCardToken, True, szGivexReplyData, szStringData1, iCardPointsUsed, dCardCashUsed, lLoyaltyTransID, lClerkManagerOverride, szTransactionRef, iMediaQty, bWebSalesItem, lEcrlocation, iRoomExtraPrinter, eSource, szRef, False, szEmailAddress, lCustomerNo, szCardNoHash, iEmployeePoints, lSchemeNoUsed, eReaderType, szAuthCode, szBaseCurrencyType, eVoucherSystem, szVoucherCode, szLinkedReference, szMediaDescription, dtAuthDateTime, szEFTCurrency, szCardIssueCode, szCardIssueCodeDesc, lRoomSiteIdOffset, szPepperLocationId)

   End Function

   ''' <summary>
   ''' Looks up the cTransactionItems record for the current TransactionPos, keyed by its decimal
   ''' string; position 3 uses the key "3". It returns Nothing when no record exists for that
   ''' position yet.
   ''' </summary>
   Public Function GetTransactionObject() As cTransactionItems
      Dim objTransactionRec As cTransactionItems
      Dim szTransPos As String

      '*************************************
      ' Get the current string position key
      '*************************************
      szTransPos = Me.TransactionPos.ToString

      '*************************************
      ' Check if this entry exists as it could be a new transaction
      '*************************************
      If (m_collTransactions.Contains(szTransPos) = True) Then
         ' Contains is checked first, so a missing key yields Nothing rather than a lookup on an
         ' absent key.
         objTransactionRec = CType(m_collTransactions.Item(szTransPos), cTransactionItems)
      Else
         objTransactionRec = Nothing
      End If

      Return objTransactionRec
   End Function

   ''' <summary>
   ''' Does the same lookup for an explicit position instead of the current one. For example,
   ''' iTransPos 5 uses the key "5", and an unknown position returns Nothing.
   ''' </summary>
   Public Function GetTransactionObject(ByVal iTransPos As Integer) As cTransactionItems
      Dim objTransactionRec As cTransactionItems
      Dim szTransPos As String

      '*************************************
      ' Get the current string position key
      '*************************************
      szTransPos = iTransPos.ToString

      '*************************************
      ' Check if this entry exists as it could be a new transaction
      '*************************************
      If (m_collTransactions.Contains(szTransPos) = True) Then
         objTransactionRec = CType(m_collTransactions.Item(szTransPos), cTransactionItems)
      Else
         objTransactionRec = Nothing
      End If

      Return objTransactionRec
   End Function

#End Region 'Public Procedures

#Region "Private Procedures"

   ''' <summary>
   ''' Builds one media line from objMediaRec and the payment details, then broadcasts it, adds it
   ''' to the collection and refreshes the journal. TotalValue keeps dValue as tendered, while
   ''' MediaBaseValue and PluWeight hold it converted to base currency for foreign-currency media.
   ''' szGuestName is reused per media type as the card scheme, guest text, auth text or
   ''' description. bUpdateJournal decides whether the line shows on the journal, and bIsCashBack
   ''' marks it as cash back.
   ''' </summary>
   Private Function AddMediaSubFunction(ByVal objJournal As CustomControl.CustomJournal, _
                                        ByVal szCurrSymbol As String, _
                                        ByVal objMediaRec As cMediaRec, _
                                        ByVal dValue As Double, _
                                        ByVal objClerk As cClerkRec, _
                                        ByVal objThisEcr As cECRRec, _
                                        ByRef objRearForm As CustomControl.frmRearScreen, _
                                        ByVal objRearDisplay As cRearDisplay, _
                                        ByVal objSalesBroadcast As cSalesBroadcast, _
                                        ByVal lCIDToUse As Long, _
                                        ByVal szCardNo As String, _
                                        ByVal dCardBalance As Double, _
                                        ByVal objCCTV As cCCTVDevice, _
                                        ByVal dtCardExpire As Date, _
                                        ByVal szGuestName As String, _
                                        ByVal lMediaSeqNo As Long, _
                                        ByVal szCardToken As String, _
                                        ByVal bUpdateJournal As Boolean, _
                                        ByVal szGivexReplyData As String, _
                                        ByVal szStringData1 As String, _
                                        ByVal iCardPointsUsed As Integer, _
                                        ByVal dCardCashUsed As Double, _
                                        ByVal lLoyaltyTransID As Long, _
                                        ByVal lClerkManagerOverride As Long, _
                                        ByVal szTransactionRef As String, _
                                        ByVal iMediaQty As Integer, _
                                        ByVal bWebSalesItem As Boolean, _
                                        ByVal lEcrlocation As Long, _
                                        ByVal iRoomExtraPrinter As Integer, _
                                        ByVal eSource As cTransItem.eAddSource, _
                                        ByVal szRef As String, _
                                        ByVal bIsCashBack As Boolean, _
                                        ByVal szEmailAddress As String, _
                                        ByVal lCustomerNo As Long, _
                                        ByVal szCardNoHash As String, _
                                        ByVal iEmployeePoints As Integer, _
                                        ByVal lSchemeNoUsed As Long, _
                                        ByVal eReaderType As cKeyboardWedge.ReaderTypes, _
                                        ByVal szAuthCode As String, _
                                        ByVal szBaseCurrencyType As String, _
                                        ByVal eVoucherSystem As cRedeemWebVoucher.enumVoucherSystem, _
                                        ByVal szVoucherCode As String, _
                                        ByVal szLinkedReference As String, _
                                        ByVal szMediaDescription As String, _
                                        ByVal dtAuthDateTime As Date, _
                                        ByVal szEFTCurrency As String, _
                                        ByVal szCardIssueCode As String, _
                                        ByVal szCardIssueCodeDesc As String, _
                                        ByVal lRoomSiteIdOffset As Long, _
                                        ByVal szPepperLocationId As String) As cTransItem
      Dim dMediaBaseValue As Double
      Dim objNewTransItem As cTransItem
      Dim iQty As Integer
      Dim dStockQty As Double
      Dim objTransactionRec As cTransactionItems
      Dim szDescription As String

      ClearJournalProc(objJournal, objRearForm)

      If (m_bWritePickupMarker = True) Then
         AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
         m_bWritePickupMarker = False
      End If

      If (m_bRefreshJournalOnNextKey = True) Then
         FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
         m_bRefreshJournalOnNextKey = False
      End If

      ' The base value equals the tendered value unless the media is in another currency.
      dMediaBaseValue = dValue
      objNewTransItem = New cTransItem

      If (objMediaRec.OtherCurrency = True) Then
         ' For example, 20.00 of foreign currency at rate 0.8567 gives 17.134, which is rounded to
         ' 17.13. The rate is stored on the line, while base-currency media store 0 as the rate.
         dMediaBaseValue = dValue * objMediaRec.m_dExchRate
         dMediaBaseValue = Math.Round(dMediaBaseValue, 2)
         objNewTransItem.ExchRate = objMediaRec.m_dExchRate
      Else
         objNewTransItem.ExchRate = 0
      End If

      ' A media quantity of 0 is treated as 1, so callers can pass 0 for a single tender.
      If (iMediaQty = 0) Then
         iMediaQty = 1
      End If

      iQty = iMediaQty
      ' Stock quantity is 1 here whatever iMediaQty is, and only the refund block below can make
      ' it -1.
      dStockQty = 1

      ' Card, voucher, authorisation and EFT fields are copied as given. The auth date and time
      ' are both formatted by cUtilities from the single dtAuthDateTime value.
      objNewTransItem.SetEcrDetails(objThisEcr)
      objNewTransItem.EcrLocationSoldAt = CInt(lEcrlocation)
      objNewTransItem.RoomsExtraPrinter = iRoomExtraPrinter
      objNewTransItem.CardNoHash = szCardNoHash
      objNewTransItem.EmployeePoints = iEmployeePoints
      objNewTransItem.ReaderType = eReaderType
      objNewTransItem.AuthCode = szAuthCode
      objNewTransItem.VoucherCodeUsed = szVoucherCode
      objNewTransItem.VoucherSystem = CInt(eVoucherSystem)
      objNewTransItem.LinkedReference = szLinkedReference
      objNewTransItem.PepperLocationID = szPepperLocationId
      objNewTransItem.AuthCode = szAuthCode
      objNewTransItem.AuthDate = cUtilities.FormatDate(dtAuthDateTime)
      objNewTransItem.AuthTime = cUtilities.FormatTimeString(dtAuthDateTime, True)
      objNewTransItem.EFTCurrency = szEFTCurrency
      objNewTransItem.CardIssueCode = szCardIssueCode
      objNewTransItem.CardIssueCodeDesc = szCardIssueCodeDesc

      ' The pay-at-table reference is copied from the current transaction record when one exists;
      ' with no record it stays at its default.
      objTransactionRec = GetTransactionObject()
      If (objTransactionRec IsNot Nothing) Then
         objNewTransItem.PayAtTableRef = objTransactionRec.PayAtTableRef
      End If

      ' For no-stock and back-to-stock refunds, quantity becomes -1 (dropping any iMediaQty) and
      ' stock quantity becomes -1. Other refund types keep the positive quantities. dValue is
      ' stored as given in all cases.
      If (Me.RefundFlags.IsRefund = True) Then
         Select Case Me.RefundFlags.RefundType

            Case cTransItem.eRefundType.eRefundNoStock
               iQty = -1
               dStockQty = -1
               objNewTransItem.RefundReason = Me.RefundFlags.m_lSelectedReason

            Case cTransItem.eRefundType.eRefundBackToStock
               iQty = -1
               dStockQty = -1
               objNewTransItem.RefundReason = Me.RefundFlags.m_lSelectedReason

         End Select
      End If

      szDescription = objMediaRec.Description

      objNewTransItem.AddSource = eSource
      objNewTransItem.Reference = szRef
      ' Captured before this media line is added, so it holds what TotalToPay reported just before
      ' the tender.
      objNewTransItem.SubTotalAtTime = CDbl(TotalToPay(False))
      objNewTransItem.LineType = cTransItem.eLineTypes.eMedia
      ' Offset holds the media number taken from the media record.
      objNewTransItem.Offset = objMediaRec.m_lMediaNo
      objNewTransItem.TotalValue = dValue
      objNewTransItem.Description = szDescription
      objNewTransItem.Quantity = iQty
      objNewTransItem.SchemeNoUsed = lSchemeNoUsed
      objNewTransItem.WebSalesItem = bWebSalesItem
      objNewTransItem.StockQuantity = dStockQty
      objNewTransItem.RefundType = Me.RefundFlags.RefundType
      objNewTransItem.ClerkManagerOverride = lClerkManagerOverride
      objNewTransItem.MediaBaseValue = dMediaBaseValue
      objNewTransItem.PluWeight = dMediaBaseValue
      objNewTransItem.EmailAddress = szEmailAddress
      objNewTransItem.LongData1 = lMediaSeqNo
      ' SalesGroup stores the media type as an integer, the same value the type Select below
      ' branches on.
      objNewTransItem.SalesGroup = CInt(objMediaRec.MediaType)
      objNewTransItem.ReceiptCopies = objMediaRec.ReceiptCopies
      objNewTransItem.CompulsoryReceipt = objMediaRec.m_bAutoReceipt
      objNewTransItem.NoLoyaltyPointsOnItem = objMediaRec.NoLoyaltyPoints
      ' Only the first flag position is set, from NoVatOnReceipt; every other position is passed
      ' as False.
      objNewTransItem.ItemFlag1 = cRecordset.ConvertFlagToDecimal(objMediaRec.NoVatOnReceipt, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False)
      objNewTransItem.GivexReplyData = szGivexReplyData
      objNewTransItem.StringData1 = szStringData1
      objNewTransItem.PrePay = objMediaRec.PrePayMedia

      ' A media that prohibits the cash drawer stores 0, which sets no drawer flag in either
      ' drawer routine. Otherwise the media's own drawer code is kept for OpensDrawer and
      ' OpensDrawerPrePay to map.
      If (objMediaRec.ProhibitCashDrawer = True) Then
         objNewTransItem.OpensDrawer = 0
      Else
         objNewTransItem.OpensDrawer = CInt(objMediaRec.m_eOpensDrawer)
      End If

      objNewTransItem.LoyaltyTransID = lLoyaltyTransID
      objNewTransItem.TransactionRef = szTransactionRef

      ' A non-empty caller description replaces the media record's description. The media-type
      ' cases below can still change it; for example, the rooms case appends the card number.
      If (szMediaDescription IsNot Nothing) AndAlso (szMediaDescription.Length > 0) Then
         objNewTransItem.Description = szMediaDescription
      End If

      objNewTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
      objNewTransItem.LineSalesMode = GetLineSalesMode(objClerk)
      objNewTransItem.LineSalesType = GetLineSalesType
      objNewTransItem.ExtraReceiptNeeded = objMediaRec.m_bPrintSigStrip
      objNewTransItem.QuantityColoumHidden = True
      objNewTransItem.PriceLevel = PriceLevel
      objNewTransItem.EFTToken = szCardToken

      ' Foreign-currency media store their own currency code; all other media store the base
      ' currency code passed in.
      If (objMediaRec.OtherCurrency = True) Then
         objNewTransItem.OtherCurrencyCode = objMediaRec.OtherCurrencyType
      Else
         objNewTransItem.OtherCurrencyCode = szBaseCurrencyType
      End If

      ' The expiry date is stored only when a card number was supplied, so card-less tenders keep
      ' the default date.
      If (szCardNo IsNot Nothing) AndAlso (szCardNo.Length > 0) Then
         objNewTransItem.CardExpireDate = dtCardExpire
      End If

      ' Any negative value, such as -1, means the media record's m_iCidTotal is used; 0 or more
      ' overrides it.
      If (lCIDToUse > -1) Then
         objNewTransItem.CIDType = CInt(lCIDToUse)
      Else
         objNewTransItem.CIDType = objMediaRec.m_iCidTotal
      End If

      ' A positive transaction seating area wins. Otherwise the terminal's default is used, and
      ' with no ECR record the field keeps its default.
      If (SeatingArea > 0) Then
         objNewTransItem.SeatingArea = SeatingArea
      ElseIf (objThisEcr IsNot Nothing) Then
         objNewTransItem.SeatingArea = objThisEcr.DefaultSeatArea
      End If

      ' The media's own symbol is used first. Only when that symbol is empty and the media is base
      ' currency does the caller's symbol fill in, so foreign media with no symbol stay blank.
      objNewTransItem.CurrencySymbol = objMediaRec.CurrencySymbol
      If (objNewTransItem.CurrencySymbol.Length = 0) AndAlso (objMediaRec.OtherCurrency = False) Then
         objNewTransItem.CurrencySymbol = szCurrSymbol
      End If

      objNewTransItem.CardNoUsed = szCardNo
      objNewTransItem.CustomerNo = lCustomerNo
      objNewTransItem.CardBalance = dCardBalance
      objNewTransItem.CardPointsUsed = iCardPointsUsed
      objNewTransItem.CardCashUsed = dCardCashUsed

      ' Sets the card type for each media type and reuses szCardNo, szGuestName or TransactionRef
      ' as display text. Types not listed here fall into Case Else.
      Select Case objMediaRec.MediaType

         Case cMediaRec.eNumMediaTypes.ATREEMOLOYALTY
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eAtreemoLoyalty

         ' For EFT media, the text passed in szGuestName is stored as the card scheme.
         Case cMediaRec.eNumMediaTypes.EFT
            objNewTransItem.EFTCardScheme = szGuestName

         Case cMediaRec.eNumMediaTypes.PELVIVIOGIFTCARD
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.ePelviVioGiftCard

         Case cMediaRec.eNumMediaTypes.VOUCHERSINGLEUSE
            objNewTransItem.RoomDescription = szCardNo
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eVoucher

         Case cMediaRec.eNumMediaTypes.VOUCHERMULTIUSE
            objNewTransItem.RoomDescription = szCardNo
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eVoucher

         Case cMediaRec.eNumMediaTypes.TOGGLEGIFTCARD
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eToggleGiftCard

         Case cMediaRec.eNumMediaTypes.DIDIXGIFTCARD
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eDidixGiftCard

         Case cMediaRec.eNumMediaTypes.PELVIVIOLOYALTY
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.ePelviVioLoyalty

         ' Reference text is added only when TransactionRef is non-empty; for example, "1234"
         ' gives "Auth: 1234".
         Case cMediaRec.eNumMediaTypes.MYCHECK
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eMyCheck
            If (objNewTransItem.TransactionRef.Length > 0) Then
               objNewTransItem.RoomDescription = "Auth: " & objNewTransItem.TransactionRef
            End If

         Case cMediaRec.eNumMediaTypes.GAMMAGIFTCARD
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eGammaGift
            If (objNewTransItem.TransactionRef.Length > 0) Then
               objNewTransItem.RoomDescription = "Ref: " & objNewTransItem.TransactionRef
            End If

         ' A non-empty szGuestName replaces the description entirely for this type.
         Case cMediaRec.eNumMediaTypes.ICOUPON
            If (szGuestName.Length > 0) Then
               objNewTransItem.Description = szGuestName
            End If

         ' Room details apply only when a room number is supplied in szCardNo; for example,
         ' description "Room" with card "101" becomes "Room 101". The posted room value is set
         ' even without a room number.
         Case cMediaRec.eNumMediaTypes.ROOMS
            If (szCardNo IsNot Nothing) AndAlso (szCardNo.Length > 0) Then
               objNewTransItem.CardTypeUsed = cTransItem.eCardType.eRooms
               objNewTransItem.Description = objNewTransItem.Description & " " & szCardNo
               objNewTransItem.RoomNo = szCardNo
               objNewTransItem.RoomDescription = szGuestName
               objNewTransItem.RoomSiteIdOffset = lRoomSiteIdOffset
            End If
            objNewTransItem.RoomPostedValue = dValue

         Case cMediaRec.eNumMediaTypes.LOYALTEK
            objNewTransItem.RoomDescription = "Auth: " & szGuestName
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eLoyalTek

         Case cMediaRec.eNumMediaTypes.LEDGER
            objNewTransItem.RoomDescription = szGuestName

         Case cMediaRec.eNumMediaTypes.DEPOSIT
            objNewTransItem.RoomDescription = szGuestName

         Case cMediaRec.eNumMediaTypes.PEPPERCHECKINPAYMENT
            objNewTransItem.RoomDescription = szGuestName
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.ePepperPayment

         Case cMediaRec.eNumMediaTypes.PEPPERQRPAYMENT
            objNewTransItem.RoomDescription = szGuestName
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.ePepperPayment

         Case cMediaRec.eNumMediaTypes.TESCOCLUBCARD
            objNewTransItem.RoomDescription = szGuestName
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eTescoClubCard

         Case cMediaRec.eNumMediaTypes.YOYO
            objNewTransItem.RoomDescription = szGuestName
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eYOYO

         Case cMediaRec.eNumMediaTypes.RENVADEXCASHLESS
            objNewTransItem.RoomDescription = szGuestName
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.ePosLinkCashless

         Case cMediaRec.eNumMediaTypes.GIVEXGIFTCARD
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eGivex

         Case cMediaRec.eNumMediaTypes.GIVEXLOYALTY
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eGivex

         Case cMediaRec.eNumMediaTypes.SODA
            objNewTransItem.RoomDescription = szGuestName
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eSoda

         Case cMediaRec.eNumMediaTypes.LOKE
            objNewTransItem.RoomDescription = szGuestName
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eLoke

         ' Wastage media set no card type or room text and skip the loyalty initialisation.
         Case cMediaRec.eNumMediaTypes.WASTAGE

         ' Every unlisted type gets no card type, takes any guest text as its room description,
         ' and has line loyalty set up by InitLineLoyalty.
         Case Else
            If (szGuestName IsNot Nothing) Then
               objNewTransItem.RoomDescription = szGuestName
            End If
            objNewTransItem.CardTypeUsed = cTransItem.eCardType.eNoCARD
            InitLineLoyalty(objNewTransItem)

      End Select

      ' Lines for third-party payments cannot be error-corrected once added.
      If (objMediaRec.ThirdPartyPayment = True) Then
         objNewTransItem.AllowErrorCorrect = False
      End If

      ' The line is hidden on the journal when bUpdateJournal is False; AddMedia always passes
      ' True.
      objNewTransItem.HiddenOnJournal = Not bUpdateJournal
      objNewTransItem.CashBackMedia = bIsCashBack

      ' Broadcast precedes storage, in the same order as AddTip and AddTrackSpendLimit.
      PushSales(objSalesBroadcast, objCCTV, objNewTransItem, 0, False, Me.WastageFlags.IsWastage)

      '****************************************
      ' Add the media to the collection can also update journal and rear screen.
      '****************************************
      AddItemToCollection(objNewTransItem.Quantity, objNewTransItem.StockQuantity, objNewTransItem.TotalValueIgnoreComps, objNewTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

      ' SafeUpdate runs after the add and is skipped when no journal is given.
      If (objJournal IsNot Nothing) Then
         objJournal.SafeUpdate()
      End If

      Return objNewTransItem
   End Function

#End Region 'Private Procedures

#Region "Cash Drawers"

   ''' <summary>
   ''' Sets drawer flags for pre-pay media lines in TransItems that are not error-corrected and not
   ''' yet written to the journal. Codes map as follows: 1 sets the first flag, 2 the second, 3
   ''' both, and 4 copies the clerk record's values at indexes 1 and 2; any other code changes
   ''' nothing. The ByRef flags are never reset here, so values set before the call carry through.
   ''' </summary>
   Public Sub OpensDrawerPrePay(ByRef bDrawer1 As Boolean, ByRef bDrawer2 As Boolean, ByVal objClerkRec As cClerkRec)

      If (TransItems IsNot Nothing) AndAlso (TransItems.Items() IsNot Nothing) Then
         For Each objItem As cTransItem In TransItems.Items()
            If (objItem IsNot Nothing) AndAlso (objItem.ErrorCorrected = False) AndAlso _
               (objItem.LineType = cTransItem.eLineTypes.eMedia) AndAlso _
               (objItem.JournalWritten = False) AndAlso (objItem.PrePay = True) Then

               ' Items are processed in order, so a later code-4 item can overwrite, and even
               ' clear, flags raised by an earlier item.
               Select Case objItem.OpensDrawer
                  Case 1
                     bDrawer1 = True
                  Case 2
                     bDrawer2 = True
                  Case 3
                     bDrawer1 = True
                     bDrawer2 = True
                  ' With no clerk record, code 4 leaves both flags as they were.
                  Case 4
                     If (objClerkRec IsNot Nothing) Then
                        bDrawer1 = objClerkRec(1)
                        bDrawer2 = objClerkRec(2)
                     End If
               End Select
            End If
         Next
      End If

   End Sub

   ''' <summary>
   ''' Walks every transaction record in m_collTransactions, not just the current one. For each line
   ''' that is not error-corrected, has not fired its drawer and has a drawer code above 0, it sets
   ''' the drawer flags using the same code mapping as OpensDrawerPrePay and collects the line. The
   ''' returned list holds those lines.
   ''' </summary>
   Public Function OpensDrawer(ByRef bDrawer1 As Boolean, ByRef bDrawer2 As Boolean, ByVal objClerkRec As cClerkRec) As ArrayList
      Dim arrItems As New ArrayList
      Dim objTransactionRec As cTransactionItems

      ' When the collection or its item list is Nothing, the loop is skipped and an empty list is
      ' returned.
      If (m_collTransactions IsNot Nothing) AndAlso (m_collTransactions.Items() IsNot Nothing) Then
         For Each objTransactionRec In m_collTransactions.Items()
            For Each objItem As cTransItem In objTransactionRec.Items.Items()
               If (objItem IsNot Nothing) AndAlso (objItem.ErrorCorrected = False) AndAlso _
                  (objItem.DrawerFired = False) AndAlso (objItem.OpensDrawer > 0) Then

                  Select Case objItem.OpensDrawer
                     Case 1
                        bDrawer1 = True
                     Case 2
                        bDrawer2 = True
                     Case 3
                        bDrawer1 = True
                        bDrawer2 = True
                     Case 4
                        If (objClerkRec IsNot Nothing) Then
                           bDrawer1 = objClerkRec(1)
                           bDrawer2 = objClerkRec(2)
                        End If
                  End Select

                  ' The item is collected for every code above 0, including codes above 4 that set
                  ' no flag.
                  arrItems.Add(objItem)
               End If
            Next
         Next
      End If

      ' The list is empty when no line needs a drawer.
      Return arrItems
   End Function

#End Region 'Cash Drawers

   ''' <summary>
   ''' Counts the digits after the decimal point of dVal as formatted with the invariant culture, so
   ''' the separator is always '.'. For example, 2.125 gives 3, and 3 gives 0 because no point is
   ''' printed.
   ''' </summary>
   Private Function DecimalPlaces(ByVal dVal As Double) As Integer
      ' The format drops trailing zeros, so 2.50 counts as 1.
      Dim arrParts() As String = dVal.ToString("#0.#######################################", System.Globalization.CultureInfo.InvariantCulture).Split("."c)

      ' Two parts means a point was present, and the length of the fractional part is the count.
      If (arrParts.Length = 2) AndAlso (arrParts(1) IsNot Nothing) Then
         Return arrParts(1).Length
      End If

      ' With no fractional part, as for whole numbers, the result is 0.
      Return 0
   End Function

End Class
