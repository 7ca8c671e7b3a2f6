' Selects line items from the transaction's TransItems collection and adds customer lines of
' several kinds (room, loyalty and card-scheme customers) to a sale. Each selector walks
' TransItems in order, skips Nothing entries and returns a new ArrayList. The selectors differ in
' whether they filter by line type, offset, pay-at-table reference, card or error-corrected state.
' Each Add method first calls ClearJournalProc, then writes the pending pickup marker and refills
' the journal when the shared m_bWritePickupMarker and m_bRefreshJournalOnNextKey flags are set,
' resetting each flag so the step runs once. It then builds a new cTransItem for the customer and
' hands it to AddItemToCollection, which receives the journal and, unless suppressed, the rear
' screen.
Imports CommonLibrary
Imports System.Data.SqlServerCe
Imports System.Drawing.Printing
Imports CustomControl
Imports System.ComponentModel
Imports Newtonsoft.Json

Partial Public Class cTransaction

    ''' <summary>
    ''' Returns lines of the given type whose PayAtTableRef equals szPayAtTableRef exactly.
    ''' Error-corrected lines are not excluded here, so a caller that wants only live lines must
    ''' filter them itself. When nothing matches, the result is an empty list rather than Nothing.
    ''' </summary>
    Public Function GetLineItemsUsingPayAtTableRef(ByVal eLineType As cTransItem.eLineTypes, ByVal szPayAtTableRef As String) As ArrayList
        Dim collLineItems As New ArrayList

        For Each oItem As cTransItem In TransItems.Items

            ' Nothing entries in TransItems are skipped here, and every other selector below does
            ' the same.
            If Not oItem Is Nothing Then

                If oItem.LineType = eLineType Then
                    If oItem.PayAtTableRef = szPayAtTableRef Then
                        collLineItems.Add(oItem)
                    End If
                End If
            End If

        Next

        Return collLineItems

    End Function


    ''' <summary>
    ''' Searches the uncorrected ePepperCustomer lines and returns the first one, in TransItems
    ''' order, whose UserID equals szUserID and, when szOrderID is non-empty, whose OrderID equals
    ''' szOrderID. The scan stops at the first hit, so of two matching lines the earlier one is
    ''' returned. Nothing is returned when no line matches.
    ''' </summary>
    Public Function GerPepperCustomer(ByVal szOrderID As String, ByVal szUserID As String) As cTransItem

        'get the last customer.  For a consignment have to also match on order ID
        Dim collPepperCustomer As ArrayList = GetLineItemsNotCorrected(cTransItem.eLineTypes.ePepperCustomer)
        If (collPepperCustomer IsNot Nothing) Then
            For Each cCustomer As cTransItem In collPepperCustomer
                Dim bOK As Boolean = False
                ' An empty order ID acts as a wildcard. With szOrderID "", a line for order "A1"
                ' passes this test and is then judged on UserID alone.
                If (szOrderID.Length > 0) Then
                    If (cCustomer.OrderID = szOrderID) Then
                        bOK = True
                    End If
                Else
                    bOK = True
                End If
                If (bOK) Then
                    If (cCustomer.UserID = szUserID) Then
                        Return cCustomer
                    End If
                End If
            Next
        End If
        Return Nothing

    End Function


    ''' <summary>
    ''' Passing eUnknown returns every uncorrected line, whatever its type.
    ''' </summary>
    Public Function GetLineItemsNotCorrected(ByVal eLineType As cTransItem.eLineTypes) As ArrayList

        Dim collLineItems As New ArrayList

        Dim oItem As cTransItem
        For Each oItem In TransItems.Items

            If Not oItem Is Nothing Then

                ' Error-corrected lines are dropped before the type test, so even eUnknown never
                ' returns them.
                If Not oItem.ErrorCorrected() Then

                    If (eLineType <> cTransItem.eLineTypes.eUnknown) Then
                        If oItem.LineType = eLineType Then
                            collLineItems.Add(oItem)
                        End If
                    Else
                        collLineItems.Add(oItem)
                    End If
                End If
            End If

        Next

        Return collLineItems

    End Function


    ''' <summary>
    ''' Filters the same way as the one-argument overload, but eUnknown is not a wildcard here: only
    ''' lines whose type equals eLineType pass. A loffset of 0 or below switches the offset filter
    ''' off. For example, loffset 0 returns every uncorrected line of the type, while loffset 17
    ''' returns only those whose Offset is 17.
    ''' </summary>
    Public Function GetLineItemsNotCorrected(ByVal eLineType As cTransItem.eLineTypes, ByVal loffset As Long) As ArrayList

        Dim collLineItems As New ArrayList

        Dim oItem As cTransItem
        For Each oItem In TransItems.Items

            If Not oItem Is Nothing Then

                If Not oItem.ErrorCorrected() Then
                    If (oItem.LineType = eLineType) Then
                        Dim bOK As Boolean = False
                        If (loffset > 0) Then
                            If oItem.Offset = loffset Then
                                bOK = True
                            End If
                        Else
                            bOK = True
                        End If

                        If bOK Then
                            collLineItems.Add(oItem)
                        End If
                    End If
                End If
            End If

        Next

        Return collLineItems

    End Function

    ''' <summary>
    ''' Returns every non-Nothing, uncorrected line of any type, the same set the one-argument
    ''' overload gives for eUnknown.
    ''' </summary>
    Public Function GetLineItemsNotCorrected() As ArrayList

        Dim collLineItems As New ArrayList

        Dim oItem As cTransItem
        For Each oItem In TransItems.Items

            If Not oItem Is Nothing Then

                If Not oItem.ErrorCorrected() Then

                    collLineItems.Add(oItem)

                End If
            End If

        Next

        Return collLineItems

    End Function

    ''' <summary>
    ''' Both PLU lines and pelvivio gift card sale lines count. Card number and card type must
    ''' both match, and corrected lines are left out. A line has one type, so it is never added
    ''' twice.
    ''' </summary>
    Public Function GetGiftCardsLines(ByVal sCardNumber As String, ByVal eGiftCardType As cTransItem.eCardType) As ArrayList

        Dim collLineItems As New ArrayList

        Dim oItem As cTransItem
        For Each oItem In TransItems.Items
            If Not oItem Is Nothing Then
                If Not oItem.ErrorCorrected() Then
                    If (oItem.LineType = cTransItem.eLineTypes.ePLU) Then
                        If (oItem.CardNoUsed = sCardNumber) Then
                            If oItem.CardTypeUsed = eGiftCardType Then
                                collLineItems.Add(oItem)
                            End If
                        End If
                    End If
                    If (oItem.LineType = cTransItem.eLineTypes.ePelviVioGiftCardSale) Then
                        If (oItem.CardNoUsed = sCardNumber) Then
                            If oItem.CardTypeUsed = eGiftCardType Then
                                collLineItems.Add(oItem)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return collLineItems

    End Function

    ''' <summary>
    ''' Returns every line of the given type, error-corrected ones included, unlike
    ''' GetLineItemsNotCorrected.
    ''' </summary>
    Public Function GetLineItems(ByVal eLineType As cTransItem.eLineTypes) As ArrayList

        Dim collLineItems As New ArrayList

        Dim oItem As cTransItem
        For Each oItem In TransItems.Items

            If Not oItem Is Nothing Then

                If oItem.LineType = eLineType Then

                    collLineItems.Add(oItem)

                End If
            End If

        Next

        Return collLineItems

    End Function

    ''' <summary>
    ''' Unlike the one-argument overload, this one drops error-corrected lines, and the offset must
    ''' match exactly. lOffset 0 selects only lines whose Offset is 0, whereas the
    ''' GetLineItemsNotCorrected overload treats 0 as any offset.
    ''' </summary>
    Public Function GetLineItems(ByVal eLineType As cTransItem.eLineTypes, ByVal lOffset As Long) As ArrayList

        Dim collLineItems As New ArrayList

        Dim oItem As cTransItem
        For Each oItem In TransItems.Items

            If Not oItem Is Nothing Then

                If oItem.LineType = eLineType Then

                    If oItem.Offset = lOffset Then

                        If Not oItem.ErrorCorrected() Then

                            collLineItems.Add(oItem)

                        End If
                    End If
                End If
            End If

        Next

        Return collLineItems

    End Function

    ''' <summary>
    ''' Builds an eRoomCustomer line that carries the room number, booking, folio, site, person,
    ''' area and event-module identifiers, the credit limit and the hotel, reservation and profile
    ''' IDs. It pushes the line to the sales broadcast and CCTV, then adds it with the journal, rear
    ''' form and rear display. The returned item is the same object that was added to the
    ''' transaction.
    ''' </summary>
    Public Function AddRoomCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szRoomNo As String, _
                                    ByVal szSiteID As String, ByVal iPersonID As Integer, ByVal iEventModuleID As Integer, ByVal szAreaID As String, _
                                    ByVal szGuestName As String, ByVal szFolioID As String, ByVal szBookingRef As String, ByVal dOpeningBalance As Double, _
                                    ByVal objThisEcr As cECRRec, ByRef objClerk As cClerkRec, _
                                    ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal iRoomsPrinter As Integer, _
                                    ByVal dCreditLimit As Double, ByVal lHotelID As Long, ByVal lReservationID As Long, ByVal iProfileID As Integer, ByVal szInquiryInformation As String, _
                                    ByVal iRequestType As Integer, ByVal szSurName As String, ByVal lRoomSiteIdOFfset As Long) As cTransItem


        ' Must run before the new line is added. If the journal is due to be cleared, the clear
        ' and the order header lines go in first, so the customer line lands below them rather
        ' than being wiped by a later clear.
        ClearJournalProc(objJournal, objRearForm)

        ' The pickup marker is written once. Resetting the flag stops the next added line from
        ' writing it again.
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        ' Refills the journal from the transaction before the new line is appended, so the line
        ' joins an up-to-date list. The flag is cleared so only the first key after it was set
        ' triggers the refill.
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eRoomCustomer
        ' Room-customer lines added here always carry Offset 0, so an offset lookup for them has
        ' to use 0.
        objItem.Offset = 0  ' TBA - not being recalled from db yet.
        objItem.RoomNo = szRoomNo
        objItem.BookingRef = szBookingRef
        objItem.RoomsSiteID = szSiteID
        objItem.RoomsPersonID = iPersonID
        objItem.RoomsEventModuleID = iEventModuleID
        objItem.RoomsAreaID = szAreaID
        objItem.RoomDescription = szGuestName
        objItem.RoomFolioID = szFolioID
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.OpeningBalance = dOpeningBalance
        ' The value and quantity columns are hidden, and ItemPrice is 0, so the line carries no
        ' sale price of its own.
        objItem.ValueColoumHidden = True
        objItem.Description = szGuestName
        objItem.PriceLevel = Me.PriceLevel()
        objItem.Quantity = 1
        objItem.StockQuantity = 1
        objItem.ItemPrice = 0
        objItem.RoomsExtraPrinter = iRoomsPrinter
        objItem.RoomSiteIdOffset = lRoomSiteIdOFfset
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.QuantityColoumHidden = True
        objItem.CreditLimit = dCreditLimit
        objItem.HotelID = lHotelID
        objItem.ReservationID = lReservationID
        objItem.ProfileID = iProfileID
        ' Generic slots hold room data: StringData1 holds the inquiry information, StringData2 the
        ' surname and IntData1 the request type. Code that reads the line back must use the same
        ' slots.
        objItem.StringData1 = szInquiryInformation
        objItem.StringData2 = szSurName
        objItem.IntData1 = iRequestType
        ' A transaction SeatingArea above 0 wins; otherwise the terminal's DefaultSeatArea is
        ' used. For example, SeatingArea 0 with DefaultSeatArea 3 gives 3.
        If SeatingArea > 0 Then
            objItem.SeatingArea = SeatingArea
        Else
            objItem.SeatingArea = objThisEcr.DefaultSeatArea
        End If

        ' The line is pushed to the sales broadcast and CCTV feeds before it joins the collection.
        PushSales(objSalesBroadcast, objCCTV, objItem, 1, False, WastageFlags.IsWastage)
        AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps(), objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        Return objItem

    End Function

    ''' <summary>
    ''' Copies the loyalty details into the transaction and builds an eLoyaltyCustomer line whose
    ''' value column shows cash or points, depending on the scheme. The line is added unless the
    ''' same card is already on the transaction. The card details are then stamped onto journal
    ''' items that have no card yet. The built line is returned even when it was not added.
    ''' </summary>
    Public Function AddPelviVioLoyaltyCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, _
                                                ByVal objLoyDetails As cTransactionItems.cLoyaltyInfo, ByVal objThisEcr As cECRRec, ByRef objClerk As cClerkRec, _
                                                ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal bHideBalance As Boolean, _
                                                ByVal bDontAddIfAlreadyAllocated As Boolean, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal bManualCardEntry As Boolean, _
                                                ByVal szGivexReplyData As String, ByVal bPrintCustomerDetailsOnReceipt As Boolean, ByVal objCustomer As cCustomerInfo, ByVal bWantDirectionsOnReceipt As Boolean, _
                                                ByVal bNameVisibleOnJournal As Boolean, ByVal lClerkManagerOverride As Long, ByVal bNoCustomerInfoOnRearDisplay As Boolean, ByVal szEmailAddress As String) As cTransItem

        ' A CustomerAddedTime in year 1900 or earlier counts as never set, for example a default
        ' DateTime of year 1, and is replaced with the current time.
        If Not objLoyDetails Is Nothing Then
            If Not objLoyDetails.CustomerAddedTime.Year > 1900 Then
                objLoyDetails.CustomerAddedTime = DateTime.Now
            End If
        End If

        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim bAddCustomer As Boolean = True
        Dim bAlreadyAllocated As Boolean = False

        ' With bDontAddIfAlreadyAllocated there are two outcomes. If GetLastLoyaltyCard returns a
        ' card with a non-empty number, CopyInLoyaltyInfo is skipped, but the line is still built
        ' and added. Otherwise the uncorrected eLoyaltyCustomer lines are searched for the same
        ' card number, and a hit means the info is copied but no second line is added.
        If bDontAddIfAlreadyAllocated Then

            'use the most recent card used
            Dim objLast As cTransactionItems.cLoyaltyInfo = GetLastLoyaltyCard()
            If Not objLast Is Nothing Then
                If objLast.CardNo.Length > 0 Then
                    bAddCustomer = False
                End If
            End If
            If bAddCustomer Then

                For Each objItem1 As cTransItem In Me.TransItems.Items

                    If Not objItem1.ErrorCorrected() Then

                        If objItem1.LineType = cTransItem.eLineTypes.eLoyaltyCustomer Then

                            ' Only the card number is compared, and corrected lines are ignored,
                            ' so a voided line for the same card does not block a new one.
                            If objItem1.CardNoUsed = objLoyDetails.CardNo Then

                                bAlreadyAllocated = True
                                Exit For
                            End If
                        End If
                    End If

                Next

            End If
        End If

        If bAddCustomer Then

            If Not objLoyDetails Is Nothing Then
                ' A clerk ID below 1 counts as none recorded, and the current clerk's ID is filled
                ' in before the info is copied.
                If (objLoyDetails.m_lClerkID < 1 AndAlso objClerk IsNot Nothing) Then
                    objLoyDetails.m_lClerkID = objClerk.ClerkID
                End If
            End If
            ' Runs only while bAddCustomer is still True. The transaction's own loyalty details
            ' then come from objLoyDetails.
            Me.CopyInLoyaltyInfo(objLoyDetails)

        End If

        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eLoyaltyCustomer
        ' Offset and CustomerNo both take the customer number, so GetLineItems(eLoyaltyCustomer,
        ' customerNo) can find this line.
        objItem.Offset = objLoyDetails.m_lCustomerNo
        objItem.CustomerNo = objLoyDetails.m_lCustomerNo
        objItem.GivexReplyData = szGivexReplyData
        objItem.ClerkManagerOverride = lClerkManagerOverride

        objItem.EmailAddress = szEmailAddress


        If Not (objCustomer Is Nothing) Then
            objItem.StringData1 = objCustomer.StringData

            ' MajorGroup and PrimaryGroup are set to 1 as markers for printing customer details
            ' and directions on the receipt. They are left at their defaults otherwise.
            If bPrintCustomerDetailsOnReceipt Then
                objItem.MajorGroup = 1
            End If

            If bWantDirectionsOnReceipt Then
                objItem.PrimaryGroup = 1
            End If

        End If


        ' The three cash-style schemes show CashAvailable as a money value, with the currency
        ' symbol unless the global DontShowCurrencySymbolOnItems option is set. eUnknown forces
        ' the balance to be hidden. Any other scheme shows PointsAvailable with FormatValueAsLong
        ' set.
        Select Case objLoyDetails.m_eLoyaltySchemeType
            Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eCashLess
                objItem.TotalValue = objLoyDetails.CashAvailable
                objItem.FormatValueAsLong = False

                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
                    objItem.CurrencySymbol = szCurrencySymbol
                End If

            Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eCashLessAdjusmentsAtZeroBalance
                objItem.TotalValue = objLoyDetails.CashAvailable
                objItem.FormatValueAsLong = False

                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
                    objItem.CurrencySymbol = szCurrencySymbol
                End If

            Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eSpendReachesXGetXPoints
                objItem.TotalValue = objLoyDetails.CashAvailable
                objItem.FormatValueAsLong = False

                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
                    objItem.CurrencySymbol = szCurrencySymbol
                End If

            Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eUnknown
                bHideBalance = True
            Case Else
                objItem.TotalValue = objLoyDetails.PointsAvailable
                'This can be formatted as long, as all pelvivio points are whole numbers.
                objItem.FormatValueAsLong = True
        End Select

        ' An offline card whose value came out as 0 hides the balance. An offline card with a
        ' non-zero value still shows it.
        If objLoyDetails.m_bOffLine Then
            If objItem.TotalValue = 0 Then
                bHideBalance = True
            End If
        End If

        ' bHideBalance here combines the caller's flag with the eUnknown and offline-zero cases.
        ' The empty-card-number check below can still hide the column afterwards.
        objItem.ValueColoumHidden = bHideBalance


        objItem.Description = objLoyDetails.Name
        objItem.PriceLevel = Me.PriceLevel()
        objItem.Quantity = 1
        objItem.StockQuantity = 1
        objItem.ItemPrice = 0
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.CardTypeUsed = cTransItem.eCardType.ePelviVioLoyalty
        objItem.CardNoUsed = objLoyDetails.CardNo
        objItem.SchemeNoUsed = objLoyDetails.m_lSchemeNo
        objItem.OffLineSchemeType = objLoyDetails.m_bOffLineSchemeType
        objItem.OffLine = objLoyDetails.m_bOffLine
        objItem.CardBalance = objLoyDetails.m_dOpeningCash
        objItem.QuantityColoumHidden = True

        ' When the name is not meant to be visible, the whole line is hidden on the journal, not
        ' just its value.
        If bNameVisibleOnJournal = False Then
            objItem.HiddenOnJournal = True
        End If

        ' Adjustments in the array, or an adjustment number above 0, flag the transaction to
        ' recalculate sub-adjustments. Nothing in this method clears that flag.
        If objLoyDetails.m_arrAdjustments IsNot Nothing Then
            If objLoyDetails.m_arrAdjustments.Length > 0 Then
                Transaction.NeedSubAdjustmentRecalc = True
            End If
        End If

        If objLoyDetails.m_lAdjustmentNo > 0 Then
            Transaction.NeedSubAdjustmentRecalc = True
        End If

        ' An empty card number hides the value column whatever the scheme handling set above.
        If (objLoyDetails.CardNo.Length = 0) Then
            objItem.ValueColoumHidden = True
        End If

        objItem.ManualCardEntry = bManualCardEntry
        ' SalesGroup mirrors ManualCardEntry as 1 for manual entry and 0 otherwise.
        If bManualCardEntry Then
            objItem.SalesGroup = 1
        Else
            objItem.SalesGroup = 0
        End If

        If SeatingArea > 0 Then
            objItem.SeatingArea = SeatingArea
        Else
            objItem.SeatingArea = objThisEcr.DefaultSeatArea
        End If

        ' When the card was already on the transaction, the line is neither pushed nor added, but
        ' it is still returned to the caller.
        If Not bAlreadyAllocated Then
            PushSales(objSalesBroadcast, objCCTV, objItem, 1, False, WastageFlags.IsWastage)

            ' With bNoCustomerInfoOnRearDisplay, the rear form is passed as Nothing. In both
            ' branches the rear display argument is Nothing.
            If bNoCustomerInfoOnRearDisplay Then
                AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps(), objItem, String.Empty, True, True, objJournal, Nothing, Nothing)
            Else
                AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps(), objItem, String.Empty, True, True, objJournal, objRearForm, Nothing)
            End If
        End If


        '-- we need to update the items in the journals information as it may    
        '-- contain scheme details
        For Each objItem1 As cTransItem In Me.m_collJournalItems
            ' Only journal items with no card number are filled in, so an item already tied to a
            ' card keeps its own details. This runs even when the customer line itself was not
            ' added.
            If objItem1.CardNoUsed.Length = 0 Then
                objItem1.CardNoUsed = objLoyDetails.CardNo
                objItem1.SchemeNoUsed = objLoyDetails.m_lSchemeNo
                objItem1.CustomerNo = objLoyDetails.m_lCustomerNo
                objItem1.OffLine = objLoyDetails.m_bOffLine
                objItem1.OffLineSchemeType = objLoyDetails.m_bOffLineSchemeType
            End If
        Next

        Return objItem

    End Function

    ''' <summary>
    ''' Does nothing unless m_bClearJournal is set. It clears the rear screen's journal and the main
    ''' journal, then rebuilds header text lines in a fixed order: priority banner, order number and
    ''' collection time, web order name and phone, track name, and track number. Each header is an
    ''' eTextInfo line with seat 0, hidden columns and the default font at size 12. These lines are
    ''' given to AddToJournal, not AddItemToCollection.
    ''' </summary>
    Private Sub ClearJournalProc(ByVal objJournal As CustomControl.CustomJournal, ByVal objRearScreen As CustomControl.frmRearScreen)

        If m_bClearJournal Then

            If Not objRearScreen Is Nothing Then
                objRearScreen.ClearJournal()
            End If

            ' Header lines are written only when a journal is supplied, but the flag is still
            ' reset at the end. A call with objJournal Nothing therefore uses up the clear without
            ' writing any headers.
            If Not objJournal Is Nothing Then

                objJournal.ClearItems()

                If Me.PriorityOrder = True Then

                    Dim objItem As New cTransItem

                    objItem.LineType = cTransItem.eLineTypes.eTextInfo
                    objItem.Description = "Priority Order"
                    objItem.ValueColoumHidden = True
                    objItem.QuantityColoumHidden = True
                    objItem.SeatNo = 0
                    objItem.FontName = cFonts.DefaultFontName
                    objItem.FontSize = 12
                    ' The priority banner is yellow, and every other header line below is light
                    ' green.
                    objItem.BackColour = Color.Yellow.ToArgb

                    Call AddToJournal(objJournal, objItem, True, False, String.Empty, Nothing, Nothing, eJournalAddTypes.eAll)

                End If

                Dim szOrderDetails As String = String.Empty

                ' The pieces are joined with " - ". WebOrderNo 42 plus a collection time gives
                ' "Order: 42 - " followed by the formatted time. A time alone gives just the time,
                ' and with neither no line is written.
                If Me.WebOrderNo > 0 Then
                    szOrderDetails += "Order: " & Me.WebOrderNo
                End If

                ' A collection time in year 1900 or earlier counts as unset.
                If Me.WebOrderCollectionTimeFrom.Year > 1900 Then
                    If szOrderDetails.Length > 0 Then
                        szOrderDetails += " - "
                    End If

                    szOrderDetails += cUtilities.FormatTimeString(Me.WebOrderCollectionTimeFrom, False)
                End If

                If szOrderDetails.Length > 0 Then
                    Dim objItem As New cTransItem

                    objItem.LineType = cTransItem.eLineTypes.eTextInfo
                    objItem.Description = szOrderDetails
                    objItem.ValueColoumHidden = True
                    objItem.QuantityColoumHidden = True
                    objItem.SeatNo = 0
                    objItem.FontName = cFonts.DefaultFontName
                    objItem.FontSize = 12
                    objItem.BackColour = Color.LightGreen.ToArgb

                    Call AddToJournal(objJournal, objItem, True, False, String.Empty, Nothing, Nothing, eJournalAddTypes.eAll)

                End If

                szOrderDetails = String.Empty

                ' Name and phone are joined by one space, and either one alone is used as it is.
                If Me.WebOrderName.Length > 0 Then
                    szOrderDetails = Me.WebOrderName
                End If

                If Me.WebOrderPhone.Length > 0 Then
                    If szOrderDetails.Length > 0 Then
                        szOrderDetails += " "
                    End If
                    szOrderDetails += Me.WebOrderPhone
                End If

                If szOrderDetails.Length > 0 Then
                    Dim objItem As New cTransItem

                    objItem.LineType = cTransItem.eLineTypes.eTextInfo
                    objItem.Description = szOrderDetails
                    objItem.ValueColoumHidden = True
                    objItem.QuantityColoumHidden = True
                    objItem.SeatNo = 0
                    objItem.FontName = cFonts.DefaultFontName
                    objItem.FontSize = 12
                    objItem.BackColour = Color.LightGreen.ToArgb

                    Call AddToJournal(objJournal, objItem, True, False, String.Empty, Nothing, Nothing, eJournalAddTypes.eAll)

                End If

                If TrackName.Length > 0 Then
                    Dim objItem As New cTransItem

                    objItem.LineType = cTransItem.eLineTypes.eTextInfo
                    objItem.Description = (TrackName)
                    objItem.ValueColoumHidden = True
                    objItem.QuantityColoumHidden = True
                    objItem.SeatNo = 0
                    objItem.FontName = cFonts.DefaultFontName
                    objItem.FontSize = 12
                    objItem.BackColour = Color.LightGreen.ToArgb

                    Call AddToJournal(objJournal, objItem, True, False, String.Empty, Nothing, Nothing, eJournalAddTypes.eAll)

                End If
                If TrackNumber > 0 Then
                    Dim objItem As New cTransItem

                    objItem.LineType = cTransItem.eLineTypes.eTextInfo
                    ' TrackNoDesc "Table" with TrackNumber 7 gives "Table 7". With no description
                    ' the line is just "7".
                    If (TrackNoDesc.Length > 0) Then
                        objItem.Description = TrackNoDesc & " " & TrackNumber.ToString()
                    Else
                        objItem.Description = TrackNumber.ToString()
                    End If
                    objItem.ValueColoumHidden = True
                    objItem.QuantityColoumHidden = True
                    objItem.SeatNo = 0
                    objItem.FontName = cFonts.DefaultFontName
                    objItem.FontSize = 12
                    objItem.BackColour = Color.LightGreen.ToArgb

                    Call AddToJournal(objJournal, objItem, True, False, String.Empty, Nothing, Nothing, eJournalAddTypes.eAll)

                End If

            End If

            ' Reset only after the headers are written, so the clear happens once until the flag
            ' is set again.
            m_bClearJournal = False

        End If

    End Sub


    ''' <summary>
    ''' Builds an eGivexCustomer line with the card number as its description, the opening balance
    ''' kept in points and the shown value converted to money. Unlike the room and loyalty lines, it
    ''' is not sent through PushSales. Quantity and StockQuantity are not set here, so
    ''' AddItemToCollection receives whatever cTransItem holds by default.
    ''' </summary>
    Public Function AddGivexCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szGivexCardNo As String, _
                                    ByVal lGivexPromoCode As Long, ByVal szGivexExpireDate As String, ByVal dGivexOnePointWorth As Double, _
                                    ByVal dOpeningPoints As Double, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, _
                                    ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal bHideBalance As Boolean, _
                                    ByVal bDontAddIfAlreadyAllocated As Boolean, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal bManualCardEntry As Boolean, _
                                    ByVal szGivexReplyData As String, ByVal bPrintCustomerDetailsOnReceipt As Boolean, ByVal objCustomer As cCustomerInfo, ByVal bWantDirectionsOnReceipt As Boolean, _
                                    ByVal bNameVisibleOnJournal As Boolean, ByVal lClerkManagerOverride As Long, ByVal bNoCustomerInfoOnRearDisplay As Boolean, ByVal szEmailAddress As String) As cTransItem

        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If


        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eGivexCustomer
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.Description = szGivexCardNo
        objItem.PriceLevel = Me.PriceLevel()
        objItem.GivexReplyData = szGivexReplyData
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.QuantityColoumHidden = True
        objItem.ManualCardEntry = bManualCardEntry
        objItem.CardTypeUsed = cTransItem.eCardType.eGivex
        objItem.CurrencySymbol = szCurrencySymbol
        ' Points are multiplied by the worth of one point and rounded to two decimal places. For
        ' example, 250 points at 0.01 give 2.50.
        objItem.TotalValue = System.Math.Round(dOpeningPoints * dGivexOnePointWorth, 2)
        objItem.ValueColoumHidden = False
        objItem.CardNoUsed = szGivexCardNo
        ' ReasonCode carries the promo code, and OpeningBalance keeps the raw point count rather
        ' than the money value.
        objItem.ReasonCode = lGivexPromoCode
        objItem.GivexExpireDate = szGivexExpireDate
        objItem.OnePointWorth = dGivexOnePointWorth
        objItem.OpeningBalance = dOpeningPoints

        ' With bNoCustomerInfoOnRearDisplay, both rear arguments are Nothing; otherwise the rear
        ' form and rear display are both passed.
        If bNoCustomerInfoOnRearDisplay Then
            AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps(), objItem, String.Empty, True, True, objJournal, Nothing, Nothing)
        Else
            AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps(), objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If


        Return objItem

    End Function

    ''' <summary>
    ''' Builds an eComoCustomer line. The name is the description, the opening points go into both
    ''' TotalValue and OpeningBalance, and the cash balance goes into CardBalance. Voucher codes go
    ''' into StringData1, and the member source and new-member flag are recorded. The line is not
    ''' sent through PushSales.
    ''' </summary>
    Public Function AddComoCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szCardNo As String, _
                                    ByVal eComoMemberSource As cTransItem.eComoIdentifier, ByVal szName As String, ByVal dOpeningPoints As Double, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, _
                                    ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal bHideBalance As Boolean, _
                                    ByVal bDontAddIfAlreadyAllocated As Boolean, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal bManualCardEntry As Boolean, _
                                    ByVal bPrintCustomerDetailsOnReceipt As Boolean, ByVal objCustomer As cCustomerInfo, ByVal bWantDirectionsOnReceipt As Boolean, _
                                    ByVal bNameVisibleOnJournal As Boolean, ByVal lClerkManagerOverride As Long, ByVal bNoCustomerInfoOnRearDisplay As Boolean, ByVal szEmailAddress As String, _
                                    ByVal szVoucherCodes As String, ByVal dCashBalance As Double, ByVal bNewMember As Boolean) As cTransItem

        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If


        Dim objItem As New cTransItem
        objItem.SetEcrDetails(objThisEcr)
        objItem.LineType = cTransItem.eLineTypes.eComoCustomer
        objItem.ClerkManagerOverride = lClerkManagerOverride
        objItem.Description = szName
        objItem.PriceLevel = Me.PriceLevel()
        objItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objItem.LineSalesMode = GetLineSalesMode(objClerk)
        objItem.LineSalesType = GetLineSalesType
        objItem.QuantityColoumHidden = True
        objItem.ManualCardEntry = bManualCardEntry
        objItem.CardTypeUsed = cTransItem.eCardType.eComo
        objItem.CurrencySymbol = szCurrencySymbol
        objItem.TotalValue = dOpeningPoints
        objItem.ValueColoumHidden = False
        objItem.CardNoUsed = szCardNo
        objItem.ComoSource = eComoMemberSource
        objItem.OpeningBalance = dOpeningPoints
        objItem.StringData1 = szVoucherCodes
        objItem.ValueColoumHidden = True
        objItem.CardBalance = dCashBalance
        objItem.NewMember = bNewMember

        ' A customer with an empty name gets a line that stays in the transaction but is hidden on
        ' the journal.
        If (szName.Length = 0) Then
            objItem.HiddenOnJournal = True
        End If

        ' The rear-display choice follows the same rule as the other card-scheme methods: both
        ' rear arguments are Nothing when customer info is kept off the rear display.
        If bNoCustomerInfoOnRearDisplay Then
            AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps(), objItem, String.Empty, True, True, objJournal, Nothing, Nothing)
        Else
            AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps(), objItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If

        Return objItem

    End Function

End Class
