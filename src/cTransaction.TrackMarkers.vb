' Builds the special lines a tracked transaction records besides ordinary sales: resume, pickup,
' split, split-balance, transfer and sale-rounding markers, plus DRS lines. Each builder fills a
' new cTransItem from the ECR, the clerk and the current transaction state. Most builders then
' hand the line to PushSales before storing it with AddItemToCollection, so broadcast and CCTV
' receive it before it joins the collection. The resume, split, split-balance and rounding
' builders first clear the journal, write any pending pickup marker while m_bWritePickupMarker is
' set, and refill the journal when m_bRefreshJournalOnNextKey is set, clearing each flag once it
' is handled. LongGUID turns the transaction GUID into a 64-bit number.
Option Explicit On

Partial Public Class cTransaction


    ''' <summary>
    ''' Adds a hidden, non-correctable resume marker with zero quantity whose value is the subtotal
    ''' at the moment of resuming. It returns Nothing when no clerk is given, but only after the
    ''' journal housekeeping below has already run.
    ''' </summary>
    Public Function AddResumeSaleMarker(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByRef objRearForm As CustomControl.frmRearScreen) As cTransItem

        Dim objTransItem As cTransItem

        ' Journal clearing comes first, ahead of the pending pickup marker and the journal refill.
        ClearJournalProc(objJournal, objRearForm)

        ' A pending pickup marker is written before the resume line so it precedes it in the
        ' collection. This seven-argument call resolves to the public overload, which stores the
        ' store pickup total. The flag is cleared so the marker is written only once.
        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "")
            m_bWritePickupMarker = False
        End If

        ' Refills the whole journal once when an earlier step asked for a refresh on the next key,
        ' then clears that request.
        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        If objClerk Is Nothing Then
            Return Nothing
        End If

        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eResumeSaleMarker
        objTransItem.Offset = 0
        objTransItem.SalesGroup = 0
        ' Records the subtotal at resume time as the marker's value; AddToSubTotal is set False
        ' for this line further down.
        objTransItem.TotalValue = RECalcSubtotal(Nothing, Nothing)
        objTransItem.AllowErrorCorrect = False
        objTransItem.MajorGroup = 0
        objTransItem.ClerkManagerOverride = lClerkManagerOverride

        ' The currency symbol is left unset when the global option hides symbols on items. Every
        ' builder here checks this except AddSaleRounding, which always takes the media's symbol.
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurencySymbol
        End If
        objTransItem.Description = "** Sale Resumed **"
        objTransItem.Quantity = 0
        objTransItem.StockQuantity = 0
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = 0
        objTransItem.HiddenOnJournal = True
        objTransItem.QuantityColoumHidden = True
        objTransItem.AddToSubTotal = False
        objTransItem.PriceLevel = PriceLevel
        ' Broadcast and CCTV get the line first, then it is stored. Unlike in AddDRSItem and
        ' AddSaleRounding, no journal or rear-display objects are passed.
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, False, Nothing, Nothing, Nothing)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Pickup marker whose value is a balance supplied by the caller rather than the subtotal;
    ''' AddTrackSplitMarker reaches it by passing a Decimal start balance. The same balance is used
    ''' as TotalValue and as the value given to AddItemToCollection, and no store-marker details are
    ''' copied.
    ''' </summary>
    Private Function AddTrackPickupMarker(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szLinkedTransGUID As String, ByVal dBalance As Decimal) As cTransItem

        Dim objTransItem As cTransItem
        Dim sztext As String
        Dim szDay As String
        Dim szMonth As String
        Dim szMin As String
        Dim szHour As String

        If objClerk Is Nothing Then
            Return Nothing
        End If

        ' Every pickup overload sets m_bWriteStoreMarker once a clerk is present; this file does
        ' not read it.
        Me.m_bWriteStoreMarker = True

        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eTrackPickupMarker
        objTransItem.Offset = m_lOffset
        ' SalesGroup carries the track type as an integer, Offset the track offset and MajorGroup
        ' the bill number of this transaction.
        objTransItem.SalesGroup = CInt(m_eTrackType)
        objTransItem.TotalValue = CDbl(dBalance)
        objTransItem.AllowErrorCorrect = False
        objTransItem.MajorGroup = m_lBillNo
        ' PrimaryGroup records the ECR of the last line in the transaction and stays unset when
        ' there is no last line.
        Dim objLastItem As cTransItem = LastTransLine
        If objLastItem IsNot Nothing Then
            objTransItem.PrimaryGroup = objLastItem.EcrSoldItem
        End If
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurencySymbol
        End If
        objTransItem.QuantityColoumHidden = True
        ' A link is stored only for a non-empty key. Callers pass an empty string rather than
        ' Nothing, since .Length is read directly.
        If szLinkedTransGUID.Length > 0 Then
            objTransItem.LinkedTransactionKey = szLinkedTransGUID
        End If

        ' The description is the clerk's description followed by local time as DD/MM HH:MM,
        ' zero-padded in 24-hour form; for example, 7 March at 9:05 gives "07/03 09:05". No year
        ' is included.
        sztext = ""
        Dim dtNow As DateTime = System.DateTime.Now
        szMin = dtNow.Minute.ToString.PadLeft(2, CChar("0"))
        szDay = dtNow.Day.ToString.PadLeft(2, CChar("0"))
        szMonth = dtNow.Month.ToString.PadLeft(2, CChar("0"))
        szHour = dtNow.Hour.ToString.PadLeft(2, CChar("0"))
        sztext = sztext & szDay & "/" & szMonth
        sztext = sztext & " " & szHour & ":" & szMin
        objTransItem.Description = objClerk.Description & " " & sztext
        objTransItem.Quantity = 0
        objTransItem.StockQuantity = 0
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = 0
        objTransItem.PriceLevel = PriceLevel
        ' A blue background with yellow text marks pickup lines; both colours are stored as ARGB
        ' integers.
        objTransItem.BackColour = System.Drawing.Color.Blue.ToArgb
        objTransItem.FontColour = System.Drawing.Color.Yellow.ToArgb

        objTransItem.HiddenOnJournal = True
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)
        ' The balance, not the zero quantity, is what AddItemToCollection receives as the line's
        ' value.
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, CDbl(dBalance), objTransItem, String.Empty, True, False, Nothing, Nothing, Nothing)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Pickup marker that links back to the most recent store marker and stores the store pickup
    ''' total. Every seven-argument pickup call in this file resolves to this overload.
    ''' </summary>
    Public Function AddTrackPickupMarker(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szLinkedTransGUID As String) As cTransItem

        Dim dBalance As Decimal
        Dim objTransItem As cTransItem
        Dim sztext As String
        Dim szDay As String
        Dim szMonth As String
        Dim szMin As String
        Dim szHour As String
        Dim objGroup As ArrayList
        Dim objStoreMarker As cTransItem = Nothing
        Dim objLastItem As cTransItem

        If objClerk Is Nothing Then
            Return Nothing
        End If

        Me.m_bWriteStoreMarker = True

        ' Takes the last entry among the uncorrected store markers, if there are any; with none,
        ' the PickupFrom fields below stay unset.
        objGroup = GetLineItemsNotCorrected(cTransItem.eLineTypes.eTrackStoreMarker)
        If objGroup.Count > 0 Then
            objStoreMarker = objGroup.Item(objGroup.Count - 1)
        End If

        ' Two values differ here: TotalValue gets the recalculated subtotal, while this store
        ' pickup total is what AddItemToCollection receives.
        dBalance = TrackStorePickupTotal

        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eTrackPickupMarker
        objTransItem.Offset = m_lOffset
        objTransItem.SalesGroup = CInt(m_eTrackType)
        objTransItem.TotalValue = RECalcSubtotal(Nothing, Nothing)
        objTransItem.AllowErrorCorrect = False
        objTransItem.MajorGroup = m_lBillNo
        objLastItem = LastTransLine
        If objLastItem IsNot Nothing Then
            objTransItem.PrimaryGroup = objLastItem.EcrSoldItem
        End If
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurencySymbol
        End If
        objTransItem.QuantityColoumHidden = True
        If szLinkedTransGUID.Length > 0 Then
            objTransItem.LinkedTransactionKey = szLinkedTransGUID
        End If

        sztext = ""
        Dim dtNow As DateTime = System.DateTime.Now
        szMin = dtNow.Minute.ToString.PadLeft(2, CChar("0"))
        szDay = dtNow.Day.ToString.PadLeft(2, CChar("0"))
        szMonth = dtNow.Month.ToString.PadLeft(2, CChar("0"))
        szHour = dtNow.Hour.ToString.PadLeft(2, CChar("0"))
        sztext = sztext & szDay & "/" & szMonth
        sztext = sztext & " " & szHour & ":" & szMin
        objTransItem.Description = objClerk.Description & " " & sztext
        objTransItem.Quantity = 0
        objTransItem.StockQuantity = 0
        ' Uses the clerk's ID directly, where the other builders go through GetClerkSoldItem.
        objTransItem.ClerkSoldItem = objClerk.ClerkID
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = 0
        objTransItem.PriceLevel = PriceLevel
        ' IntData1 keeps how the clerk signed on, narrowed with CShort, which throws
        ' OverflowException outside -32768 to 32767.
        objTransItem.IntData1 = CShort(objClerk.SignedOnUsing)
        objTransItem.BackColour = System.Drawing.Color.Blue.ToArgb
        objTransItem.FontColour = System.Drawing.Color.Yellow.ToArgb

        objTransItem.HiddenOnJournal = True
        ' Copies the ECR, business date, clerk and time from the store marker so the pickup can be
        ' traced back to where the transaction was stored.
        If objStoreMarker IsNot Nothing Then
            objTransItem.PickupFromECR = objStoreMarker.EcrSoldItem
            objTransItem.PickUpFromBusDate = objStoreMarker.BusDateSold
            objTransItem.PickUpFromClerk = objStoreMarker.ClerkSoldItem
            objTransItem.PickUpFromTime = objStoreMarker.TimeSold
        End If

        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, CDbl(dBalance), objTransItem, String.Empty, True, False, Nothing, Nothing, Nothing)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Pickup marker whose TotalValue is a sale total supplied by the caller as a Double, while
    ''' AddItemToCollection receives the store pickup total. A Double argument selects this overload
    ''' over the Decimal one.
    ''' </summary>
    Private Function AddTrackPickupMarker(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szLinkedTransGUID As String, ByVal dSaleTotal As Double) As cTransItem

        Dim dBalance As Decimal
        Dim objTransItem As cTransItem
        Dim sztext As String
        Dim szDay As String
        Dim szMonth As String
        Dim szMin As String
        Dim szHour As String

        If objClerk Is Nothing Then
            Return Nothing
        End If

        Me.m_bWriteStoreMarker = True

        dBalance = TrackStorePickupTotal
        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eTrackPickupMarker
        objTransItem.Offset = m_lOffset
        objTransItem.SalesGroup = CInt(m_eTrackType)
        objTransItem.TotalValue = dSaleTotal
        objTransItem.AllowErrorCorrect = False
        objTransItem.MajorGroup = m_lBillNo
        Dim objLastItem As cTransItem = LastTransLine
        If objLastItem IsNot Nothing Then
            objTransItem.PrimaryGroup = objLastItem.EcrSoldItem
        End If
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurencySymbol
        End If
        objTransItem.QuantityColoumHidden = True
        If szLinkedTransGUID.Length > 0 Then
            objTransItem.LinkedTransactionKey = szLinkedTransGUID
        End If

        sztext = ""
        Dim dtNow As DateTime = System.DateTime.Now
        szMin = dtNow.Minute.ToString.PadLeft(2, CChar("0"))
        szDay = dtNow.Day.ToString.PadLeft(2, CChar("0"))
        szMonth = dtNow.Month.ToString.PadLeft(2, CChar("0"))
        szHour = dtNow.Hour.ToString.PadLeft(2, CChar("0"))
        sztext = sztext & szDay & "/" & szMonth
        sztext = sztext & " " & szHour & ":" & szMin
        objTransItem.Description = objClerk.Description & " " & sztext
        objTransItem.Quantity = 0
        objTransItem.StockQuantity = 0
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = 0
        objTransItem.PriceLevel = PriceLevel
        objTransItem.BackColour = System.Drawing.Color.Blue.ToArgb
        objTransItem.FontColour = System.Drawing.Color.Yellow.ToArgb

        objTransItem.HiddenOnJournal = True
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, CDbl(dBalance), objTransItem, String.Empty, True, False, Nothing, Nothing, Nothing)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Adds a hidden marker naming the split-bill customer whose balance follows, numbered from
    ''' TransactionPos + 1, so position 0 reads "Split Bill Customer 1 Balance". ItemPrice holds the
    ''' movement passed in and TotalValue the recalculated subtotal.
    ''' </summary>
    Public Function AddTrackSplitBalanceMarker(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurencySymbol As String, ByVal dMovement As Double, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice) As cTransItem

        Dim objTransItem As cTransItem


        ClearJournalProc(objJournal, objRearForm)

        ' Same pending-pickup and refresh handling as in AddResumeSaleMarker; here it runs before
        ' any line is built.
        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "")
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If


        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eTrackSplitBalanceMarker
        objTransItem.Offset = 0
        objTransItem.SalesGroup = 0
        objTransItem.TotalValue = RECalcSubtotal(Nothing, Nothing)
        objTransItem.AllowErrorCorrect = False
        objTransItem.MajorGroup = 0
        objTransItem.ItemPrice = dMovement

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurencySymbol
        End If
        objTransItem.Description = "Split Bill Customer " & CStr(TransactionPos + 1) & " Balance"
        objTransItem.Quantity = 0
        objTransItem.StockQuantity = 0
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = 0
        objTransItem.HiddenOnJournal = True
        objTransItem.QuantityColoumHidden = True
        objTransItem.AddToSubTotal = False
        objTransItem.PriceLevel = PriceLevel
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, False, Nothing, Nothing, Nothing)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Adds a visible DRS line from a cTotals entry. Offset, value and quantity come from the
    ''' total, and the description and rate come from the cached DRS record when one exists. It
    ''' returns Nothing without a total, and it makes no PushSales call, unlike the markers.
    ''' </summary>
    Public Function AddDRSItem(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal objTotal As cTotals) As cTransItem

        If objTotal Is Nothing Then
            Return Nothing
        End If

        Dim objTransItem As cTransItem

        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eDrsItem
        objTransItem.Offset = objTotal.lOffset
        objTransItem.SalesGroup = 0
        objTransItem.TotalValue = objTotal.dValue
        objTransItem.AllowErrorCorrect = False
        objTransItem.MajorGroup = 0

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurencySymbol
        End If

        ' A new cDRSValues is created only to read its cache by offset. With no match, the line
        ' falls back to "DRS Item" plus the offset, such as "DRS Item 4", and ItemPrice stays
        ' unset.
        Dim objDRS As EposDatabase.cDRSValuesRec = New cDRSValues().FindCache(objTotal.lOffset)
        If objDRS IsNot Nothing Then
            objTransItem.Description = objDRS.Description
            objTransItem.ItemPrice = CDbl(objDRS.Rate)
        Else
            objTransItem.Description = "DRS Item " & objTotal.lOffset
        End If

        ' Quantity is CInt of the total's quantity, which rounds halves to even (2.5 gives 2, 3.5
        ' gives 4), while StockQuantity keeps the unrounded figure.
        objTransItem.Quantity = CInt(objTotal.dQty)
        objTransItem.StockQuantity = objTotal.dQty
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = 0
        objTransItem.HiddenOnJournal = False
        objTransItem.QuantityColoumHidden = False
        objTransItem.PriceLevel = PriceLevel
        objTransItem.AddToSubTotal = True
        objTransItem.CommitToSalesTotalsAtFinal = True

        ' Because the line commits to sales totals at finalise, AddItemToCollection receives
        ' False, the inverse of that flag, as its sixth argument. The journal and display objects
        ' are passed along with True.
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, Not objTransItem.CommitToSalesTotalsAtFinal, True, objJournal, objRearForm, objRearDisplay)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Adds a hidden marker recording a bill split: Offset holds the previous number of parts,
    ''' SalesGroup the new number, and TotalValue is SaleTotal(True, False) at the time of the
    ''' split.
    ''' </summary>
    Public Function AddTrackSplitMarker(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurencySymbol As String, ByVal iOldTransCount As Integer, ByVal iNewTransCount As Integer, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal dStartBalance As Decimal) As cTransItem

        Dim objTransItem As cTransItem


        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker = True Then
            ' Passing the Decimal start balance selects the private Decimal overload, so a pending
            ' pickup marker here records that balance instead of the store pickup total.
            AddTrackPickupMarker(objJournal, szCurencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "", dStartBalance)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If


        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eTrackSplitMarker
        objTransItem.Offset = iOldTransCount
        objTransItem.SalesGroup = iNewTransCount
        objTransItem.TotalValue = CDbl(SaleTotal(True, False))
        objTransItem.AllowErrorCorrect = False
        objTransItem.MajorGroup = 0
        objTransItem.ItemPrice = 0

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurencySymbol
        End If
        ' An old count of 0 gives the short form: 0 to 3 reads "Split Bill Into 3", while 2 to 3
        ' reads "Split Bill From 2 Into 3".
        If iOldTransCount = 0 Then
            objTransItem.Description = "Split Bill Into " & CStr(iNewTransCount)
        Else
            objTransItem.Description = "Split Bill From " & CStr(iOldTransCount) & " Into " & CStr(iNewTransCount)
        End If
        objTransItem.Quantity = 0
        objTransItem.StockQuantity = 0
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = 0
        objTransItem.HiddenOnJournal = True
        objTransItem.QuantityColoumHidden = True
        objTransItem.AddToSubTotal = False
        objTransItem.PriceLevel = PriceLevel
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, CDbl(objTransItem.TotalValueIgnoreComps), objTransItem, String.Empty, True, False, Nothing, Nothing, Nothing)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Adds a hidden marker describing a move from objOldTrans into this transaction, labelled
    ''' Recall when bRecall is True and Xfer otherwise. The line carries the old transaction's GUID,
    ''' bill number, track type and offset, and LinkedTransactionKey holds this transaction's GUID.
    ''' It returns Nothing when there is no clerk.
    ''' </summary>
    Private Function AddTrackTransferMarker(ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrSymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objOldTrans As cTransaction, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal bRecall As Boolean) As cTransItem

        Dim szDesc As String
        Dim szLastType As String
        Dim szNewType As String
        Dim szLastDesc As String
        Dim szNewDesc As String
        Dim objTransItem As cTransItem
        Dim szTrans As String

        If objClerk Is Nothing Then
            Return Nothing
        End If

        szDesc = String.Empty
        szNewDesc = String.Empty
        szLastDesc = String.Empty

        ' The destination text comes from this transaction's track type; a type other than clerk,
        ' tab or table leaves it empty.
        Select Case TrackType
            Case eTrackType.eClerk
                szNewDesc = cUsrTxt.Txt("To Clerk") & ":" & CStr(Offset)
            Case eTrackType.eTab
                szNewDesc = cUsrTxt.Txt("To Tab") & ":" & CStr(Offset)
            Case eTrackType.eTable
                szNewDesc = cUsrTxt.Txt("To Table") & ":" & CStr(Offset)
        End Select
        szLastType = "Xfer"
        If bRecall = True Then
            szLastType = "Recall"
        End If
        ' For the source text, the prefix and type are joined before translation, so the lookup
        ' key is, for example, "Xfer Table" or "Recall Tab", followed by ":" and the old offset.
        Select Case objOldTrans.TrackType
            Case eTrackType.eClerk
                szLastDesc = szLastType + " Clerk"
                szLastDesc = cUsrTxt.Txt(szLastDesc) & ":" & CStr(objOldTrans.Offset)
            Case eTrackType.eTab
                szLastDesc = szLastType + " Tab"
                szLastDesc = cUsrTxt.Txt(szLastDesc) & ":" & CStr(objOldTrans.Offset)
            Case eTrackType.eTable
                szLastDesc = szLastType + " Table"
                szLastDesc = cUsrTxt.Txt(szLastDesc) & ":" & CStr(objOldTrans.Offset)
        End Select

        ' Source text comes first, then destination: moving table 12 to tab 5 builds "Xfer
        ' Table:12 To Tab:5" before any translation of the words.
        szDesc = szLastDesc & " " & szNewDesc

        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        objTransItem.LineType = cTransItem.eLineTypes.eTrackTransferMarker
        objTransItem.Offset = m_lOffset
        objTransItem.SalesGroup = CInt(m_eTrackType)
        ' The value is taken from the old transaction's SaleTotal(False, False), not from this
        ' transaction.
        objTransItem.TotalValue = CDbl(objOldTrans.SaleTotal(False, False))
        objTransItem.AllowErrorCorrect = False
        objTransItem.MajorGroup = m_lBillNo
        objTransItem.Description = szDesc
        objTransItem.PriceLevel = PriceLevel
        objTransItem.Quantity = 0
        objTransItem.StockQuantity = 0
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objTransItem.CurrencySymbol = szCurrSymbol
        End If
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = 0
        objTransItem.HiddenOnJournal = True
        objTransItem.QuantityColoumHidden = True
        ' These four fields identify the source transaction, while Offset, SalesGroup and
        ' MajorGroup above describe this destination transaction.
        objTransItem.TransactionGUID = objOldTrans.TransactionGUID
        objTransItem.BillNo = objOldTrans.BillNo
        objTransItem.TrackType = objOldTrans.TrackType
        objTransItem.TrackOffset = objOldTrans.Offset
        objTransItem.LinkedTransactionKey = TransactionGUID


        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, False, Nothing, Nothing, Nothing)

        Return objTransItem
    End Function

    ''' <summary>
    ''' Reads the first eight bytes of Guid.ToByteArray as an Int64 in machine byte order. A missing
    ''' or malformed GUID string raises inside the Try and leaves the result 0.
    ''' </summary>
    Public ReadOnly Property LongGUID() As Long
        Get
            LongGUID = 0
            Try
                Dim uid As Guid = New Guid(TransactionGUID)
                Dim bytes As Byte() = uid.ToByteArray
                LongGUID = BitConverter.ToInt64(bytes, 0)
            Catch ex As Exception

            End Try
        End Get
    End Property


    ''' <summary>
    ''' Adds a sales-adjustment line for a rounding difference on a media, converted into the
    ''' media's currency when it is a foreign one. It returns Nothing without a media record, before
    ''' any journal housekeeping. It passes journal and display objects and finally calls SafeUpdate
    ''' on the journal if one is given.
    ''' </summary>
    Public Function AddSaleRounding(ByVal objJournal As CustomControl.CustomJournal, ByVal szMainCurrSymbol As String, ByVal objMediaRec As cMediaRec, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal dDifferenceVal As Double, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice) As cTransItem

        If objMediaRec Is Nothing Then
            Return Nothing
        End If

        Dim objTransItem As cTransItem

        ClearJournalProc(objJournal, objRearForm)

        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szMainCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "")
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        objTransItem = New cTransItem
        objTransItem.SetEcrDetails(objThisEcr)
        Dim lNegative As Integer = 1
        Dim dDecNeg As Double = 1
        ' For a refund-type sale, both quantities become -1 and the selected refund reason is
        ' recorded; the value itself keeps the sign of dDifferenceVal.
        If NegativeTypeSale = True Then
            lNegative = -1
            dDecNeg = -1

            objTransItem.RefundReason = RefundFlags.m_lSelectedReason
        End If

        Dim dRoundValue As Double = dDifferenceVal

        ' Foreign-currency media divide the difference by the exchange rate and round to 2 places;
        ' for example, 0.10 at rate 1.5 gives 0.0666…, stored as 0.07. A zero rate skips the
        ' conversion.
        If objMediaRec.OtherCurrency = True AndAlso objMediaRec.m_dExchRate <> 0 Then
            dRoundValue = dDifferenceVal / objMediaRec.m_dExchRate
            dRoundValue = Math.Round(dRoundValue, 2)
        End If


        objTransItem.LineType = cTransItem.eLineTypes.eSalesRoundingLine
        objTransItem.Offset = objMediaRec.m_lMediaNo
        objTransItem.TotalValue = dRoundValue
        objTransItem.Description = "Sales Adjustment"
        ' The media's symbol is used even when the option hides symbols on items. Only an empty
        ' symbol on a home-currency media falls back to the main symbol, and only in that case is
        ' the exchange rate copied.
        objTransItem.CurrencySymbol = objMediaRec.CurrencySymbol
        If objTransItem.CurrencySymbol.Length = 0 AndAlso objMediaRec.OtherCurrency = False Then
            objTransItem.CurrencySymbol = szMainCurrSymbol
            objTransItem.ExchRate = objMediaRec.m_dExchRate
        End If
        objTransItem.Quantity = lNegative
        ' MediaBaseValue and PluWeight keep the unconverted difference, while TotalValue holds the
        ' converted one.
        objTransItem.MediaBaseValue = dDifferenceVal
        objTransItem.PluWeight = dDifferenceVal
        objTransItem.RefundType = RefundFlags.RefundType
        objTransItem.StockQuantity = dDecNeg
        objTransItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objTransItem.LineSalesMode = GetLineSalesMode(objClerk)
        objTransItem.LineSalesType = GetLineSalesType
        objTransItem.CIDType = objMediaRec.m_iCidTotal
        objTransItem.AllowErrorCorrect = False
        objTransItem.QuantityColoumHidden = True
        objTransItem.PriceLevel = PriceLevel
        ' A positive seating area on the transaction takes precedence; otherwise the ECR's default
        ' area is used, so objThisEcr must not be Nothing here.
        If SeatingArea > 0 Then
            objTransItem.SeatingArea = SeatingArea
        Else
            objTransItem.SeatingArea = objThisEcr.DefaultSeatArea
        End If

        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0, False, WastageFlags.IsWastage)
        ' Unlike the hidden markers, this call passes True for the seventh argument together with
        ' the journal and display objects.
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        If objJournal IsNot Nothing Then objJournal.SafeUpdate()

        Return objTransItem
    End Function

End Class
