' Adds the non-sale lines a transaction carries next to its PLU sales and answers questions about
' its item list. The lines cover print-group changes, saved or pre-authorised card details,
' bookings, age checks, tab cards and split-bill transfers. It also holds the current modifier,
' prefix and suffix, which it mirrors in the journal's message area. Most entry builders set up a
' cTransItem marker line that is hidden from receipts and excluded from the subtotal, then hand it
' to AddItemToCollection. Several first run a shared prologue: ClearJournalProc, then the pending
' pickup marker, then a pending journal refresh, with each flag cleared once used. The query
' members walk TransItems from newest to oldest and skip error-corrected lines.
Partial Public Class cTransaction









#Region "Modifiers"

    ''' <summary>
    ''' Stores the suffix in m_szCurrentSuffix and shows it as the journal message. A Nothing
    ''' journal is allowed and only updates the stored state. ResetSuffix undoes this.
    ''' </summary>
    Public Sub SetSuffix(ByVal objJournal As CustomControl.CustomJournal, ByVal szSuffix As String)
        m_szCurrentSuffix = szSuffix
        If objJournal IsNot Nothing Then
            objJournal.Message(False) = szSuffix
        End If
    End Sub


    ''' <summary>
    ''' Copies each field of the record into CurrentModifier one by one rather than keeping the
    ''' record itself. UserKeyPress records whether the operator picked the modifier, and
    ''' ResetModifier reads that to decide whether the journal message still needs clearing.
    ''' </summary>
    Public Sub SetModifier(ByVal objJournal As CustomControl.CustomJournal, ByVal objModRec As cModifiersRec, ByVal bUserKeyPress As Boolean)

        CurrentModifier.ModifierNo = objModRec.ModifierNo
        CurrentModifier.Factor = objModRec.Factor
        CurrentModifier.ItemPrefix = objModRec.ItemPrefix
        CurrentModifier.ItemSuffix = objModRec.ItemSuffix
        CurrentModifier.Description = objModRec.Description
        CurrentModifier.UserKeyPress = bUserKeyPress

        If objJournal IsNot Nothing Then
            objJournal.Message(False) = objModRec.Description
        End If

    End Sub

    ''' <summary>
    ''' Restores the default modifier and reports whether a real modifier was dropped. Example: with
    ''' modifier 3 active it resets to number 1, factor 1, empty texts, clears the message and
    ''' returns True. With modifier 1 chosen by key press it only clears the flag and message and
    ''' returns False. With modifier 1 and no key press it does nothing and returns False.
    ''' </summary>
    Public Function ResetModifier(ByVal objjournal As CustomControl.CustomJournal) As Boolean
        Dim bHasChanged As Boolean = False


        ' Modifier number 1 with factor 1 is treated as the neutral state, so any other number
        ' counts as a change.
        If CurrentModifier.ModifierNo <> 1 Then
            bHasChanged = True
            CurrentModifier.UserKeyPress = False
            CurrentModifier.ModifierNo = 1
            CurrentModifier.Factor = 1
            CurrentModifier.ItemPrefix = String.Empty
            CurrentModifier.ItemSuffix = String.Empty
            CurrentModifier.Description = String.Empty
            If objjournal IsNot Nothing Then
                objjournal.Message(False) = String.Empty
            End If

        ElseIf CurrentModifier.UserKeyPress = True Then
            CurrentModifier.UserKeyPress = False
            If objjournal IsNot Nothing Then
                objjournal.Message(False) = String.Empty
            End If

        End If

        Return bHasChanged
    End Function
    ''' <summary>
    ''' Reads the CurrentPreFix property but clears the m_szCurrentPreFix field. When no prefix is
    ''' set the journal message is left untouched, so a modifier description shown there survives.
    ''' </summary>
    Public Sub ResetPrefix(ByVal objjournal As CustomControl.CustomJournal)


        If CurrentPreFix.Length > 0 Then
            m_szCurrentPreFix = String.Empty

            If objjournal IsNot Nothing Then
                objjournal.Message(False) = String.Empty
            End If

        End If


    End Sub

    ''' <summary>
    ''' Same pattern as ResetPrefix: the journal message is only blanked when a suffix was actually
    ''' stored.
    ''' </summary>
    Public Sub ResetSuffix(ByVal objjournal As CustomControl.CustomJournal)


        If CurrentSuffix.Length > 0 Then
            m_szCurrentSuffix = String.Empty

            If objjournal IsNot Nothing Then
                objjournal.Message(False) = String.Empty
            End If

        End If

    End Sub

#End Region


    Public Property ClearJournal() As Boolean
        Get
            Return m_bClearJournal
        End Get
        Set(value As Boolean)
            m_bClearJournal = value
        End Set
    End Property


    ''' <summary>
    ''' True only when both the track type and the offset match. For example, the same offset under
    ''' a different track type gives False.
    ''' </summary>
    Public Function IsTrack(ByVal eType As cTransaction.eTrackType, ByVal lOffset As Long) As Boolean
        If Me.TrackType = eType AndAlso Me.Offset = lOffset Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Adds a zero-value marker recording that objMainItem was switched to print group lPrintGroup.
    ''' It returns Nothing and adds nothing when objMainItem is Nothing, the group is not in the
    ''' cache, or the group has no journal text. The marker copies the main item's clerk, sales
    ''' type, sales mode and LineKey so it stays grouped with that item.
    ''' </summary>
    Public Function AddChangePrintGroupEntry(ByVal objJournal As CustomControl.CustomJournal, _
                                             ByVal lPrintGroup As Long, ByVal objMainItem As cTransItem, _
                                             ByVal objThisEcr As cECRRec, ByVal lClerkManagerOverride As Long) As cTransItem

        ' The function name doubles as the return variable. Presetting it to Nothing makes every
        ' path that skips the build return Nothing.
        AddChangePrintGroupEntry = Nothing


        ' This cPrintGroup instance is only used for its cache lookup.
        Dim objGroup As New cPrintGroup
        Dim objGroupRec As cPrintGroupRec

        If objMainItem IsNot Nothing Then
            objGroupRec = objGroup.FindCache(lPrintGroup)

            ' A group without journal text produces no marker, so there is nothing to show for it.
            If objGroupRec IsNot Nothing AndAlso objGroupRec.JournalText.Length > 0 Then
                AddChangePrintGroupEntry = New cTransItem
                AddChangePrintGroupEntry.SetEcrDetails(objThisEcr)
                AddChangePrintGroupEntry.AddToSubTotal = False

                AddChangePrintGroupEntry.LineType = EposDatabase.cTransItem.eLineTypes.eChangePrintGroup
                AddChangePrintGroupEntry.Description = objGroupRec.JournalText
                ' For this line type, Offset carries the print group number rather than a product
                ' offset.
                AddChangePrintGroupEntry.Offset = lPrintGroup
                ' Linking by key ties the marker to its main item.
                AddChangePrintGroupEntry.LinkedItemKey = objMainItem.Key
                AddChangePrintGroupEntry.TotalValue = 0
                'Dont show on receipts
                AddChangePrintGroupEntry.QuantityColoumHidden = True
                AddChangePrintGroupEntry.ValueColoumHidden = True
                AddChangePrintGroupEntry.ClerkManagerOverride = lClerkManagerOverride

                AddChangePrintGroupEntry.ClerkSoldItem = objMainItem.ClerkSoldItem
                AddChangePrintGroupEntry.LineSalesType = objMainItem.LineSalesType
                AddChangePrintGroupEntry.LineSalesMode = objMainItem.LineSalesMode
                AddChangePrintGroupEntry.LineKey = objMainItem.LineKey

                ' Unlike the other builders here, this passes the main item's key as the linking
                ' key. Quantity and stock quantity are passed as a fixed 1.
                AddItemToCollection(1, 1, AddChangePrintGroupEntry.TotalValueIgnoreComps, AddChangePrintGroupEntry, objMainItem.Key, True, True, objJournal, Nothing, Nothing)

            End If
        End If

    End Function

    ''' <summary>
    ''' Counts live PLU lines that have no print group (PrinterGroup 0). This is the same test
    ''' AddAutoSetPrintGroupEntry uses, so a nonzero count means that method would stamp items and
    ''' add a marker. Unlike SeatItemCount, this does not check TransItems for Nothing.
    ''' </summary>
    Public ReadOnly Property ItemCountWithNoPrintGroup() As Integer
        Get
            Dim objItem As cTransItem
            Dim iCount As Integer = 0
            For Each objItem In TransItems.Items
                If Not objItem Is Nothing Then
                    If objItem.ErrorCorrected = False Then
                        If objItem.LineType = cTransItem.eLineTypes.ePLU Then
                            If objItem.PrinterGroup = 0 Then
                                iCount += 1
                            End If
                        End If
                    End If
                End If
            Next
            Return iCount
        End Get
    End Property


    ''' <summary>
    ''' Counts every live line on the seat, whatever its line type. Marker lines therefore count too
    ''' if their SeatNo matches, which includes the split-bill copies made in RecordSimpleSplitBill,
    ''' since they copy SeatNo.
    ''' </summary>
    Public Function SeatItemCount(ByVal iSeatNo As Integer) As Integer
        Dim objItem As cTransItem
        Dim iCount As Integer = 0
        If Not TransItems Is Nothing Then
            If Not TransItems.Items Is Nothing Then
                For Each objItem In TransItems.Items
                    If Not objItem Is Nothing Then
                        If objItem.ErrorCorrected = False Then
                            If objItem.SeatNo = iSeatNo Then
                                iCount += 1
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return iCount
    End Function


    ''' <summary>
    ''' Works in two phases. First it writes the group's number into every live PLU line still at
    ''' PrinterGroup 0, changing those items in place. Then, only if at least one was stamped, it
    ''' adds a single marker. Example: three PLUs, two with group 0, gives two stamped items, lCount
    ''' 2 and one marker. It returns Nothing when objGroupRec is Nothing or nothing was unassigned.
    ''' </summary>
    Public Function AddAutoSetPrintGroupEntry(ByVal objJournal As CustomControl.CustomJournal, ByVal objGroupRec As cPrintGroupRec, _
                                              ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal lClerkManagerOverride As Long) As cTransItem


        AddAutoSetPrintGroupEntry = Nothing
        If objGroupRec IsNot Nothing Then
            Dim objItem As cTransItem
            Dim lCount As Integer = 0
            If Not TransItems Is Nothing Then
                If Not TransItems.Items Is Nothing Then
                    For Each objItem In TransItems.Items
                        If Not objItem Is Nothing Then
                            If objItem.ErrorCorrected = False Then
                                If objItem.LineType = cTransItem.eLineTypes.ePLU Then
                                    If objItem.PrinterGroup = 0 Then
                                        'matches
                                        objItem.PrinterGroup = objGroupRec.m_lPrintGroupNo
                                        lCount += 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            If lCount > 0 Then
                AddAutoSetPrintGroupEntry = New cTransItem
                AddAutoSetPrintGroupEntry.SetEcrDetails(objThisEcr)
                AddAutoSetPrintGroupEntry.AddToSubTotal = False

                AddAutoSetPrintGroupEntry.LineType = EposDatabase.cTransItem.eLineTypes.eChangePrintGroup
                AddAutoSetPrintGroupEntry.Description = objGroupRec.JournalText
                AddAutoSetPrintGroupEntry.Offset = objGroupRec.m_lPrintGroupNo
                ' Unlike AddChangePrintGroupEntry, this marker is flagged as a price override. It
                ' takes its clerk and sales type and mode from the transaction instead of from a
                ' main item.
                AddAutoSetPrintGroupEntry.PriceWasOverride = True
                AddAutoSetPrintGroupEntry.TotalValue = 0
                AddAutoSetPrintGroupEntry.ClerkManagerOverride = lClerkManagerOverride

                'Dont show on receipts
                AddAutoSetPrintGroupEntry.QuantityColoumHidden = True
                AddAutoSetPrintGroupEntry.ValueColoumHidden = True
                If objClerk IsNot Nothing Then
                    AddAutoSetPrintGroupEntry.ClerkSoldItem = objClerk.ClerkID
                End If
                AddAutoSetPrintGroupEntry.LineSalesType = Me.GetLineSalesType
                AddAutoSetPrintGroupEntry.LineSalesMode = GetLineSalesMode(objClerk)

                ' Quantity and StockQuantity are not set in this method, so the values passed are
                ' the ones the new cTransItem starts with. The empty key means the marker links to
                ' no particular item.
                AddItemToCollection(AddAutoSetPrintGroupEntry.Quantity, AddAutoSetPrintGroupEntry.StockQuantity, AddAutoSetPrintGroupEntry.TotalValueIgnoreComps, AddAutoSetPrintGroupEntry, "", True, True, objJournal, Nothing, Nothing)

            End If

        End If
    End Function

    ''' <summary>
    ''' Collects live card-detail lines. A positive iDeviceType keeps only lines whose MajorGroup
    ''' equals it, which AddCreditCardDetails fills with the EFT system. Zero or a negative value
    ''' returns them all. The result is an empty list rather than Nothing when none match.
    ''' </summary>
    Public Function GetCreditCardDetails(ByVal iDeviceType As Integer) As ArrayList
        Dim objItem As cTransItem
        Dim objArrayList As New ArrayList
        If Not TransItems Is Nothing Then
            If Not TransItems.Items Is Nothing Then
                For Each objItem In TransItems.Items
                    If Not objItem Is Nothing Then
                        If objItem.ErrorCorrected = False Then
                            If objItem.LineType = cTransItem.eLineTypes.eCreditCardDetails Then
                                If iDeviceType > 0 Then
                                    If objItem.MajorGroup = iDeviceType Then
                                        objArrayList.Add(objItem)
                                    End If
                                Else
                                    objArrayList.Add(objItem)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Return objArrayList
    End Function

    ''' <summary>
    ''' Follows the shared prologue, then adds a hidden line carrying the customer number in Offset
    ''' and the caller's raw data in StringData1. The line has quantity 1 and stays out of the
    ''' subtotal.
    ''' </summary>
    Public Function AddPlayLinkBooking(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String,
                                       ByVal objClerk As cClerkRec, ByVal lCustomerNo As Long,
                                       ByVal szData As String, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast,
                                       ByVal objCCTV As cCCTVDevice, ByVal lBookingRef As Long, ByVal lClerkManagerOverride As Long,
                                       ByRef objRearForm As CustomControl.frmRearScreen) As cTransItem

        ClearJournalProc(objJournal, objRearForm)

        ' The pending pickup marker is written before the new line so it comes first in the item
        ' list. Clearing the flag stops later entries from writing it again.
        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        ' The full journal redraw is deferred to the next entry. Resetting the flag keeps it to
        ' one redraw.
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        AddPlayLinkBooking = New cTransItem
        AddPlayLinkBooking.SetEcrDetails(objThisEcr)
        AddPlayLinkBooking.AddToSubTotal = False
        AddPlayLinkBooking.ClerkManagerOverride = lClerkManagerOverride

        'Dont show on receipts
        AddPlayLinkBooking.LineType = cTransItem.eLineTypes.ePlayLinkBooking
        ' For this line type Offset holds the customer number.
        AddPlayLinkBooking.Offset = lCustomerNo
        AddPlayLinkBooking.HiddenOnJournal = True
        AddPlayLinkBooking.Description = "PlayLinkBooking"
        AddPlayLinkBooking.ValueColoumHidden = True
        AddPlayLinkBooking.MajorGroup = 0

        AddPlayLinkBooking.QuantityColoumHidden = True
        If objClerk IsNot Nothing Then
            AddPlayLinkBooking.ClerkSoldItem = objClerk.ClerkID
        End If

        AddPlayLinkBooking.LineSalesType = GetLineSalesType
        AddPlayLinkBooking.LineSalesMode = GetLineSalesMode(objClerk)


        AddPlayLinkBooking.Quantity = 1
        AddPlayLinkBooking.StockQuantity = 1
        AddPlayLinkBooking.CurrencySymbol = szCurrSymbol
        AddPlayLinkBooking.StringData1 = szData

        AddItemToCollection(AddPlayLinkBooking.Quantity, AddPlayLinkBooking.StockQuantity, AddPlayLinkBooking.TotalValueIgnoreComps, AddPlayLinkBooking, "", True, True, objJournal, Nothing, Nothing)

    End Function


    ''' <summary>
    ''' Records card data as either a pre-authorisation or a saved card, depending on dAuthVal.
    ''' Example: 50 gives Offset 1, "Pre-Auth", TotalValue 50 with the value shown. 0 gives Offset
    ''' 2, "Card Details Saved" with the value hidden. The card fields are packed into a
    ''' cCreditCardDetails and stored as its encoded string.
    ''' </summary>
    Public Function AddCreditCardDetails(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String,
                                         ByVal objClerk As cClerkRec, ByVal szCardNo As String,
                                         ByVal szCardHolderName As String, ByVal szStartDate As String, ByVal szEndDate As String,
                                         ByVal szCV2 As String, ByVal iIssueNo As Integer, ByVal szToken As String, ByVal dAuthVal As Double,
                                         ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice,
                                         ByVal lClerkManagerOverride As Long, ByRef objRearForm As CustomControl.frmRearScreen,
                                         ByVal bAllowErrorCorrect As Boolean, ByVal eftType As cEFTDevices.eEFTSystem, ByVal dPreAuthIncrement As Decimal) As cTransItem

        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        AddCreditCardDetails = New cTransItem
        AddCreditCardDetails.SetEcrDetails(objThisEcr)
        AddCreditCardDetails.AddToSubTotal = False

        'Dont show on receipts
        AddCreditCardDetails.LineType = cTransItem.eLineTypes.eCreditCardDetails
        AddCreditCardDetails.ClerkManagerOverride = lClerkManagerOverride
        ' Any nonzero amount, including a negative one, takes the pre-auth branch.
        If dAuthVal <> 0 Then
            AddCreditCardDetails.Offset = 1
            AddCreditCardDetails.Description = "Pre-Auth"
            AddCreditCardDetails.TotalValue = dAuthVal
            AddCreditCardDetails.ValueColoumHidden = False
            AddCreditCardDetails.PreAuthIncrement = dPreAuthIncrement
        Else
            AddCreditCardDetails.Offset = 2
            AddCreditCardDetails.Description = "Card Details Saved"
            AddCreditCardDetails.ValueColoumHidden = True
        End If
        ' szToken must not be Nothing here, because its Length is read. An empty token leaves
        ' AltDescription unset.
        If szToken.Length > 0 Then
            AddCreditCardDetails.AltDescription = szToken
        End If
        ' The EFT system is kept in MajorGroup, which is the field GetCreditCardDetails filters
        ' on.
        AddCreditCardDetails.MajorGroup = eftType

        AddCreditCardDetails.QuantityColoumHidden = True
        AddCreditCardDetails.EFTToken = szToken
        If objClerk IsNot Nothing Then
            AddCreditCardDetails.ClerkSoldItem = objClerk.ClerkID
        End If

        AddCreditCardDetails.LineSalesType = GetLineSalesType
        AddCreditCardDetails.LineSalesMode = GetLineSalesMode(objClerk)


        AddCreditCardDetails.Quantity = 1
        AddCreditCardDetails.StockQuantity = 1
        AddCreditCardDetails.CurrencySymbol = szCurrSymbol

        Dim objCC As New cCreditCardDetails
        objCC.CardNumber = szCardNo
        objCC.AuthVal = dAuthVal
        objCC.CardHolderName = szCardHolderName
        ' The szCV2 argument is not kept; the encoded record always gets an empty CV2.
        objCC.CV2 = String.Empty
        objCC.StartDate = szStartDate
        objCC.CardExpiryDate = szEndDate
        objCC.Token = szToken
        objCC.EftType = eftType
        ' The caller's error-correct permission is applied only to tokenised entries. Without a
        ' token the line keeps cTransItem's own setting.
        If AddCreditCardDetails.EFTToken.Length > 0 Then
            AddCreditCardDetails.AllowErrorCorrect = bAllowErrorCorrect
        End If

        ' StringData1 holds the whole card record in encoded form, so anything that reads the card
        ' back depends on cCreditCardDetails decoding the same layout.
        AddCreditCardDetails.StringData1 = objCC.EncodedString

        AddItemToCollection(AddCreditCardDetails.Quantity, AddCreditCardDetails.StockQuantity, AddCreditCardDetails.TotalValueIgnoreComps, AddCreditCardDetails, "", True, True, objJournal, Nothing, Nothing)


    End Function

    ''' <summary>
    ''' Adds a hidden age-check record: the age goes in Offset and the reason code in MajorGroup. It
    ''' skips the journal prologue and passes no journal to AddItemToCollection, so nothing is drawn
    ''' and no pickup marker is written.
    ''' </summary>
    Public Function AddCustomerValidation(ByVal objJournal As CustomControl.CustomJournal, ByVal objThisEcr As cECRRec,
                                          ByVal iReasonCode As Integer, ByVal iAge As Integer, ByVal objClerk As cClerkRec,
                                          ByVal lClerkManagerOverride As Long) As cTransItem

        AddCustomerValidation = New cTransItem
        AddCustomerValidation.SetEcrDetails(objThisEcr)
        AddCustomerValidation.AddToSubTotal = False

        'Dont show on receipts
        AddCustomerValidation.LineType = cTransItem.eLineTypes.eCustomerValidation
        AddCustomerValidation.Description = String.Empty
        AddCustomerValidation.Offset = iAge
        AddCustomerValidation.MajorGroup = iReasonCode
        AddCustomerValidation.HiddenOnJournal = True

        AddCustomerValidation.QuantityColoumHidden = True
        AddCustomerValidation.ValueColoumHidden = True
        AddCustomerValidation.AddToSubTotal = False
        If objClerk IsNot Nothing Then
            AddCustomerValidation.ClerkSoldItem = objClerk.ClerkID
        End If


        AddCustomerValidation.LineSalesType = GetLineSalesType
        AddCustomerValidation.LineSalesMode = GetLineSalesMode(objClerk)


        AddCustomerValidation.Quantity = 1
        AddCustomerValidation.ClerkManagerOverride = lClerkManagerOverride
        AddCustomerValidation.StockQuantity = 1

        AddItemToCollection(AddCustomerValidation.Quantity, AddCustomerValidation.StockQuantity, AddCustomerValidation.TotalValueIgnoreComps, AddCustomerValidation, "", True, True, Nothing, Nothing, Nothing)

    End Function

    ''' <summary>
    ''' Adds a hidden booking record: the booking reference goes in Description, the party size in
    ''' MajorGroup, plus the seating area and price level. Like AddCustomerValidation, it runs no
    ''' prologue and passes no journal.
    ''' </summary>
    Public Function AddPreSalesBooking(ByVal szBookingRef As String, ByVal objThisEcr As cECRRec,
                                       ByVal iNoInParty As Integer, ByVal iPriceLevel As Integer,
                                       ByVal iSeatingArea As Integer, ByVal objClerk As cClerkRec,
                                       ByVal lClerkManagerOverride As Long) As cTransItem

        AddPreSalesBooking = New cTransItem
        AddPreSalesBooking.SetEcrDetails(objThisEcr)
        AddPreSalesBooking.AddToSubTotal = False

        'Dont show on receipts
        AddPreSalesBooking.LineType = cTransItem.eLineTypes.ePreSalesBooking
        AddPreSalesBooking.Description = szBookingRef
        AddPreSalesBooking.Offset = 0
        AddPreSalesBooking.MajorGroup = iNoInParty
        AddPreSalesBooking.SeatingArea = iSeatingArea
        AddPreSalesBooking.PriceLevel = iPriceLevel
        AddPreSalesBooking.HiddenOnJournal = True
        AddPreSalesBooking.ClerkManagerOverride = lClerkManagerOverride

        AddPreSalesBooking.QuantityColoumHidden = True
        AddPreSalesBooking.ValueColoumHidden = True
        If objClerk IsNot Nothing Then
            AddPreSalesBooking.ClerkSoldItem = objClerk.ClerkID
        End If

        AddPreSalesBooking.LineSalesType = GetLineSalesType
        AddPreSalesBooking.LineSalesMode = GetLineSalesMode(objClerk)


        AddPreSalesBooking.Quantity = 1
        AddPreSalesBooking.StockQuantity = 1

        AddItemToCollection(AddPreSalesBooking.Quantity, AddPreSalesBooking.StockQuantity, AddPreSalesBooking.TotalValueIgnoreComps, AddPreSalesBooking, "", True, True, Nothing, Nothing, Nothing)

    End Function

    ''' <summary>
    ''' Adds a zero-value tab-card line, shown on the journal but hidden on receipts, with the card
    ''' number in AltDescription. It broadcasts the line through PushSales and then adds it with the
    ''' rear form and rear display, so the customer screen updates as well. objCurrentClerk must not
    ''' be Nothing, because its ClerkID is read without a check.
    ''' </summary>
    Public Function AddTrackPickupCard(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String,
                                       ByVal szCardNo As String, ByRef objCurrentClerk As cClerkRec,
                                       ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen,
                                       ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast,
                                       ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long) As cTransItem

        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objCurrentClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim iQty As Integer = 1
        Dim dStockQty As Double = 1
        AddTrackPickupCard = New cTransItem
        AddTrackPickupCard.SetEcrDetails(objThisEcr)
        ' In refund mode the quantity always becomes -1, but stock quantity only turns to -1 for
        ' the two listed refund types. Example: eRefundNoStock gives -1/-1, another refund type
        ' gives -1/1, and no refund gives 1/1.
        If Me.RefundFlags.IsRefund Then
            Select Case Me.RefundFlags.RefundType
                Case cTransItem.eRefundType.eRefundNoStock
                    iQty = -1
                    dStockQty = -1
                    AddTrackPickupCard.RefundReason = Me.RefundFlags.m_lSelectedReason
                Case cTransItem.eRefundType.eRefundBackToStock
                    iQty = -1
                    dStockQty = -1
                    AddTrackPickupCard.RefundReason = Me.RefundFlags.m_lSelectedReason
            End Select
            ' Overrides the Select, so every refund type gets a negative quantity.
            iQty = -1
        End If
        AddTrackPickupCard.LineType = cTransItem.eLineTypes.eTrackPickupCard
        AddTrackPickupCard.Offset = 0
        AddTrackPickupCard.HiddenOnReceipt = True
        AddTrackPickupCard.TotalValue = 0
        AddTrackPickupCard.Description = "Tab Card"
        AddTrackPickupCard.ClerkManagerOverride = lClerkManagerOverride
        AddTrackPickupCard.PriceLevel = Me.PriceLevel
        ' The currency symbol is left unset when the global option hides symbols on items.
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            AddTrackPickupCard.CurrencySymbol = szCurrSymbol
        End If
        AddTrackPickupCard.Quantity = iQty
        AddTrackPickupCard.StockQuantity = dStockQty
        AddTrackPickupCard.ClerkSoldItem = objCurrentClerk.ClerkID
        AddTrackPickupCard.LineSalesType = GetLineSalesType
        AddTrackPickupCard.LineSalesMode = GetLineSalesMode(objCurrentClerk)
        AddTrackPickupCard.CIDType = 0
        AddTrackPickupCard.AddToSubTotal = False
        AddTrackPickupCard.RefundType = Me.RefundFlags.RefundType
        ' Assigned unconditionally from RefundFlags, so the reason set inside the Select is
        ' repeated here for every case.
        AddTrackPickupCard.RefundReason = Me.RefundFlags.m_lSelectedReason
        AddTrackPickupCard.PaidOutReason = 0
        AddTrackPickupCard.AltDescription = szCardNo

        'not entered as zero price
        PushSales(objSalesBroadcast, objCCTV, AddTrackPickupCard, 0, False, Me.WastageFlags.IsWastage)


        AddItemToCollection(AddTrackPickupCard.Quantity, AddTrackPickupCard.StockQuantity, AddTrackPickupCard.TotalValueIgnoreComps, AddTrackPickupCard, "", True, True, objJournal, objRearForm, objRearDisplay)


    End Function

   
    ''' <summary>
    ''' Adds no item despite its name. It only stores the new track name and redraws the journal
    ''' with add type 0 and no rear form. A Nothing or unchanged name returns early, so no redraw
    ''' happens.
    ''' </summary>
    Public Sub AddTrackName(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String,
                            ByVal szTrackName As String, ByRef objCurrentClerk As cClerkRec,
                            ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen,
                            ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast,
                            ByVal objCCTV As cCCTVDevice)

        If szTrackName Is Nothing OrElse szTrackName = Me.TrackName Then
            Exit Sub
        End If


        Me.TrackName = szTrackName


        FillJournal(objJournal, True, objThisEcr, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' Like AddTrackName, this adds no item. It compares against the TrackNumber property but
    ''' writes the m_lTrackNumber field and the description, then redraws. When the number is
    ''' unchanged the method exits, so a new description alone is ignored.
    ''' </summary>
    Public Sub AddTrackNumber(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String,
                            ByVal lTrackNumber As Long, ByRef objCurrentClerk As cClerkRec,
                            ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen,
                            ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast,
                            ByVal objCCTV As cCCTVDevice, ByVal szTrackNoDesc As String)

        If lTrackNumber = Me.TrackNumber Then
            Exit Sub
        End If


        m_lTrackNumber = lTrackNumber
        m_szTrackNoDesc = szTrackNoDesc

        FillJournal(objJournal, True, objThisEcr, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' Never returns Nothing; an unset description reads as an empty string.
    ''' </summary>
    Public ReadOnly Property TrackNoDesc() As String
        Get
            If m_szTrackNoDesc Is Nothing Then
                Return String.Empty
            End If
            Return m_szTrackNoDesc
        End Get
    End Property

    ''' <summary>
    ''' Walks back from the newest line to the latest live PLU whose EcrSoldItem lies from 1 to 94,
    ''' and returns 0 when none does. Lines outside that range are passed over rather than stopping
    ''' the search.
    ''' </summary>
    Public ReadOnly Property LastTerminalUsed() As Integer
        Get
            Dim i As Integer
            Dim objNotes As cTransItem
            For i = TransItems.Count - 1 To 0 Step -1
                objNotes = TransItems.Item(i)
                If objNotes.LineType = cTransItem.eLineTypes.ePLU AndAlso objNotes.ErrorCorrected = False Then
                    If objNotes.EcrSoldItem > 0 AndAlso objNotes.EcrSoldItem < 95 Then
                        Return objNotes.EcrSoldItem
                    End If
                End If
            Next
            Return 0
        End Get
    End Property


    ''' <summary>
    ''' Walks PLU lines from newest to oldest. With an empty szSearchFromKey it starts at the end.
    ''' Otherwise it skips PLUs until the one whose Key matches, and that item is itself eligible.
    ''' Condiments are skipped unless bIncCondiments is set, and the first live item found is
    ''' returned. Example: PLUs A, B, C with key "B" skip C, then return B, or A if B is
    ''' error-corrected. szSearchFromKey must not be Nothing.
    ''' </summary>
    Public Function LastPluSold(ByVal bIncCondiments As Boolean, ByVal szSearchFromKey As String) As cTransItem

        LastPluSold = Nothing
        Dim i As Integer
        'Find last none error corrected item
        Dim bIncludeItem As Boolean
        Dim objTransItem As cTransItem
        ' The initial True is always overwritten by the If below.
        Dim bFoundStartKey As Boolean = True
        If szSearchFromKey.Length > 0 Then
            bFoundStartKey = False
        Else
            bFoundStartKey = True
        End If

        For i = TransItems.Count - 1 To 0 Step -1
            objTransItem = TransItems.Item(i)
            If objTransItem.LineType = cTransItem.eLineTypes.ePLU Then
                'seek back untill found search start key
                If bFoundStartKey = False Then
                    If szSearchFromKey = objTransItem.Key Then
                        bFoundStartKey = True
                    End If
                End If
                If bFoundStartKey = True Then
                    bIncludeItem = True
                    If bIncCondiments = False Then
                        If objTransItem.SoldAsCondiment = True Then
                            bIncludeItem = False
                        End If
                    End If
                    If bIncludeItem = True Then
                        If objTransItem.ErrorCorrected = False Then
                            Return objTransItem
                        End If
                    End If
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns the newest line that is not error-corrected, whatever its type, so hidden markers
    ''' and card lines qualify. It returns Nothing for an empty or fully corrected list.
    ''' </summary>
    Public ReadOnly Property LastTransLine() As cTransItem
        Get

            Dim i As Integer
            Dim objTransItem As cTransItem
            Dim objReturnItem As cTransItem = Nothing

            'find last none error corrected item
            For i = TransItems.Count - 1 To 0 Step -1
                objTransItem = TransItems.Item(i)
                If Not objTransItem Is Nothing Then
                    If objTransItem.ErrorCorrected = False Then
                        objReturnItem = objTransItem
                        Exit For
                    End If
                End If
            Next

            Return objReturnItem

        End Get
    End Property

    Public Property HasJustSplit() As Boolean
        Get
            Return m_bHasJustSplit
        End Get
        Set(ByVal value As Boolean)
            m_bHasJustSplit = value
        End Set
    End Property

    ''' <summary>
    ''' Records items moved between two bills. Any item in objCompareTrans2 whose key is missing
    ''' from objCompareTrans1 counts as moved. For each one, a hidden eItemSplitFromBill copy
    ''' pointing at objCompareTrans1's track and GUID goes into Me. Then each of those copies is
    ''' mirrored as an eItemSplitIntoBill line in objCompareTrans2 pointing back at Me. A store
    ''' marker closes the section when anything moved.
    ''' </summary>
    Public Sub RecordSimpleSplitBill(ByVal objThisEcr As cECRRec, ByVal objCompareTrans1 As cTransaction,
                                     ByVal objCompareTrans2 As cTransaction, ByVal objClerk As cClerkRec,
                                     ByVal objOriginalTableTrans As cTransaction, ByVal dStartBalance As Decimal,
                                     ByVal szCurrencySymbolFormatted As String)

        Dim objItem2 As cTransItem
        Dim bPickupOn As Boolean = True
        Dim objItem1 As cTransItem
        Dim objNewTransItem As cTransItem
        Dim iCountMovedItems As Integer = 0

        Dim objMovedItems As New ArrayList
        For Each objItem2 In objCompareTrans2.TransItems.Items

            ' A Nothing result means the key is not in the first snapshot, which is what marks the
            ' item as moved.
            objItem1 = objCompareTrans1.Item(objItem2.Key)

            If objItem1 Is Nothing Then

                ' bPickupOn limits the pickup marker attempt to just before the first moved item.
                ' The marker is only written if WritePickUpMarker is set, and it carries
                ' dStartBalance.
                If bPickupOn Then
                    'New section - here
                    If Me.WritePickUpMarker Then
                        AddTrackPickupMarker(Nothing, objItem2.CurrencySymbol, objClerk, objThisEcr, Nothing, Nothing, String.Empty, dStartBalance)
                        Me.WritePickUpMarker = False
                    End If
                    bPickupOn = False
                End If
                iCountMovedItems += 1

                objNewTransItem = New cTransItem
                objNewTransItem.SetEcrDetails(objThisEcr)

                objNewTransItem.LineType = cTransItem.eLineTypes.eItemSplitFromBill
                objNewTransItem.CurrencySymbol = objItem2.CurrencySymbol
                objNewTransItem.Offset = objItem2.Offset
                objNewTransItem.TotalValue = objItem2.TotalValue
                objNewTransItem.Description = objItem2.Description
                objNewTransItem.PriceLevel = objItem2.PriceLevel
                objNewTransItem.Quantity = objItem2.Quantity
                objNewTransItem.StockQuantity = objItem2.StockQuantity
                objNewTransItem.ClerkSoldItem = objItem2.ClerkSoldItem
                objNewTransItem.LineSalesType = objItem2.LineSalesType
                objNewTransItem.LineSalesMode = objItem2.LineSalesMode
                objNewTransItem.SeatNo = objItem2.SeatNo
                objNewTransItem.AddToSubTotal = False
                objNewTransItem.RefundType = objItem2.RefundType
                objNewTransItem.AdjustmentReason = objItem2.AdjustmentReason
                objNewTransItem.AdjustmentNo = objItem2.AdjustmentNo
                objNewTransItem.SalesGroup = objItem2.SalesGroup
                objNewTransItem.MajorGroup = objItem2.MajorGroup
                objNewTransItem.PrimaryGroup = objItem2.PrimaryGroup
                objNewTransItem.ModifierNo = objItem2.ModifierNo
                objNewTransItem.ItemPrice = objItem2.ItemPrice
                objNewTransItem.SeatingArea = objItem2.SeatingArea
                objNewTransItem.SoldAsCondiment = objItem2.SoldAsCondiment
                objNewTransItem.HasCondiments = objItem2.HasCondiments
                ' The track fields and the linked GUID name the other bill, so each copy records
                ' where the item went.
                objNewTransItem.TrackOffset = objCompareTrans1.Offset
                objNewTransItem.TrackType = objCompareTrans1.TrackType
                objNewTransItem.LineKey = objItem2.LineKey
                objNewTransItem.HiddenOnJournal = True

                objNewTransItem.LinkedTransactionKey = objCompareTrans1.TransactionGUID
                AddItemToCollection(objNewTransItem.Quantity, objNewTransItem.StockQuantity, objNewTransItem.TotalValueIgnoreComps, objNewTransItem, "", True, False, Nothing, Nothing, Nothing)

                ' The copies are kept so the second loop builds its mirror lines from them rather
                ' than from the source items.
                objMovedItems.Add(objNewTransItem)

            End If

        Next


        If objMovedItems.Count > 0 Then
            bPickupOn = True

        End If
        ' Values come from the FromBill copies just added to Me, so both bills record identical
        ' amounts and quantities.
        For Each objItem1 In objMovedItems


            objNewTransItem = New cTransItem
            objNewTransItem.SetEcrDetails(objThisEcr)

            objNewTransItem.LineType = cTransItem.eLineTypes.eItemSplitIntoBill
            objNewTransItem.CurrencySymbol = objItem1.CurrencySymbol
            objNewTransItem.Offset = objItem1.Offset
            objNewTransItem.TotalValue = objItem1.TotalValue
            objNewTransItem.Description = objItem1.Description
            objNewTransItem.PriceLevel = objItem1.PriceLevel
            objNewTransItem.Quantity = objItem1.Quantity
            objNewTransItem.StockQuantity = objItem1.StockQuantity
            objNewTransItem.ClerkSoldItem = objItem1.ClerkSoldItem
            objNewTransItem.LineSalesType = objItem1.LineSalesType
            objNewTransItem.LineSalesMode = objItem1.LineSalesMode
            objNewTransItem.EcrSoldItem = objItem1.EcrSoldItem
            objNewTransItem.SeatNo = objItem1.SeatNo
            objNewTransItem.AddToSubTotal = False
            objNewTransItem.RefundType = objItem1.RefundType
            objNewTransItem.AdjustmentReason = objItem1.AdjustmentReason
            objNewTransItem.AdjustmentNo = objItem1.AdjustmentNo
            objNewTransItem.SalesGroup = objItem1.SalesGroup
            objNewTransItem.MajorGroup = objItem1.MajorGroup
            objNewTransItem.PrimaryGroup = objItem1.PrimaryGroup
            objNewTransItem.ModifierNo = objItem1.ModifierNo
            objNewTransItem.ItemPrice = objItem1.ItemPrice
            objNewTransItem.SeatingArea = objItem1.SeatingArea
            objNewTransItem.SoldAsCondiment = objItem1.SoldAsCondiment
            objNewTransItem.HasCondiments = objItem1.HasCondiments
            ' This side points back at Me, the reverse of the first loop.
            objNewTransItem.TrackOffset = Me.Offset
            objNewTransItem.TrackType = Me.TrackType
            objNewTransItem.LineKey = objItem1.LineKey
            objNewTransItem.HiddenOnJournal = True

            objNewTransItem.LinkedTransactionKey = Me.TransactionGUID
            ' Added to objCompareTrans2, not to Me.
            objCompareTrans2.AddItemToCollection(objNewTransItem.Quantity, objNewTransItem.StockQuantity, objNewTransItem.TotalValueIgnoreComps, objNewTransItem, "", True, False, Nothing, Nothing, Nothing)

        Next

        ' The store marker is added whenever items moved, even if the pickup marker was not
        ' written because WritePickUpMarker was already off.
        If iCountMovedItems > 0 Then
            'add end of pickup marker
            AddTrackStoreMarker(Nothing, szCurrencySymbolFormatted, objClerk, objThisEcr, Nothing, Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Takes the location from the newest live line that counts toward the subtotal and has a
    ''' location above 0, so marker lines with AddToSubTotal False are never picked. It falls back
    ''' to the terminal's EcrLocation, and returns 0 when both are missing. Example: last sale at
    ''' location 3 gives 3; no sales gives objThisEcr.EcrLocation.
    ''' </summary>
    Public Function GetLastEcrLocationUsed(ByVal objThisEcr As cECRRec) As Long

        Dim objTransItem As cTransItem
        Dim lEcrLocation As Long = 0
        If TransItems Is Nothing = False Then
            If TransItems.Items Is Nothing = False Then
                For i = TransItems.Items.Count - 1 To 0 Step -1
                    objTransItem = TransItems.Items.Item(i)
                    If objTransItem Is Nothing = False Then
                        If objTransItem.EcrLocationSoldAt > 0 AndAlso objTransItem.ErrorCorrected = False Then
                            If objTransItem.AddToSubTotal = True Then
                                lEcrLocation = objTransItem.EcrLocationSoldAt
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        End If

        If lEcrLocation < 1 Then
            If objThisEcr Is Nothing = False Then
                lEcrLocation = objThisEcr.EcrLocation
            End If
        End If

        Return lEcrLocation
    End Function

    ''' <summary>
    ''' Same search as GetLastEcrLocationUsed, but on SeatingArea, with the terminal's
    ''' DefaultSeatArea as the fallback. The variable lEcrLocation holds the seating area here.
    ''' </summary>
    Public Function GetLastSeatingAreaUsed(ByVal objThisEcr As cECRRec) As Long
        Dim objTransItem As cTransItem
        Dim lEcrLocation As Long = 0
        If TransItems Is Nothing = False Then
            If TransItems.Items Is Nothing = False Then

                For i = TransItems.Items.Count - 1 To 0 Step -1
                    objTransItem = TransItems.Items.Item(i)
                    If objTransItem Is Nothing = False Then
                        If objTransItem.SeatingArea > 0 AndAlso objTransItem.ErrorCorrected = False Then
                            If objTransItem.AddToSubTotal = True Then
                                lEcrLocation = objTransItem.SeatingArea
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        End If

        If lEcrLocation < 1 Then
            If objThisEcr Is Nothing = False Then
                lEcrLocation = objThisEcr.DefaultSeatArea
            End If
        End If

        Return lEcrLocation
    End Function

    ''' <summary>
    ''' Returns the sale time of the newest live line of any type, subtotal or not, whose year is
    ''' after 2000. This passes over an unset Date, whose year is 1. When no line qualifies it
    ''' returns the current time, captured on entry.
    ''' </summary>
    Public Function LastDateTimeSold() As Date


        Dim objTransItem As cTransItem
        Dim dLastDateSold As Date
        dLastDateSold = Date.Now

        If TransItems Is Nothing = False Then
            If TransItems.Items Is Nothing = False Then
                For i = TransItems.Items.Count - 1 To 0 Step -1
                    objTransItem = TransItems.Items.Item(i)
                    If objTransItem Is Nothing = False Then
                        If objTransItem.DateTimeSold.Year > 2000 AndAlso objTransItem.ErrorCorrected = False Then
                            dLastDateSold = objTransItem.DateTimeSold
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        LastDateTimeSold = dLastDateSold

    End Function

End Class
