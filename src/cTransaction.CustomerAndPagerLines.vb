' Builds information lines, such as customer identities, an employee allowance record, a table
' code, a mobile number or a pager number, and appends them to the current transaction. A caller
' can also supply a line already built. Each Add method follows the same order: it prepares the
' journal with ClearJournalProc, writes a pending pickup/delivery marker if m_bWritePickupMarker
' is set, and repaints the whole journal if m_bRefreshJournalOnNextKey is set. It then fills a new
' or supplied cTransItem and passes it to AddItemToCollection. Both flags are shared class state,
' and each is reset to False after use, so a marker or repaint happens once per request. The
' finished line is returned so the caller can keep working with it.
#Region "Imports"

Imports CustomControl
Imports EposDatabase.cTransactionItems
Imports Newtonsoft.Json

#End Region

Partial Public Class cTransaction

#Region "Variables"
#End Region

    ''' <summary>
    ''' Adds a loyalty customer line whose fields are all set by Update5LoyaltyCustomer, so the same
    ''' field mapping can be reapplied to a line that already exists. The minimum redemption arrives
    ''' as a Double and is narrowed with CInt before the call.
    ''' </summary>
    Public Function Add5LoyaltyCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szCardNo As String, ByVal szName As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal szOrderID As String, ByVal szUserID As String, ByVal eVerify As cTransItem.eVerifyResult, ByVal eVerifyMethod As cTransItem.eVerifyMethod, ByVal szCardHash As String, ByVal bNoCustomerInfoOnRearDisplay As Boolean, ByVal iLoyaltyPoints As Integer, ByVal dMinRedepmption As Double, ByVal dPointValue As Double) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            ' The marker goes in before the customer line is built, so it comes ahead of that line
            ' in the transaction.
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            ' Cleared straight away so the next Add call in this class does not write a second
            ' marker for the same request.
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            ' Repaints every journal entry (eAll) before the new line is added, so the journal is
            ' current when AddItemToCollection appends to it.
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        Dim newItem As New cTransItem()
        ' CInt rounds halves to the nearest even number, so a minimum redemption of 2.5 is stored
        ' as 2 and 3.5 as 4. A value beyond the Integer range throws an OverflowException.
        Update5LoyaltyCustomer(newItem, szCurrencySymbol, szCardNo, szName, objThisEcr, objClerk, lClerkManagerOverride, szOrderID, szUserID, eVerify, eVerifyMethod, szCardHash, iLoyaltyPoints, CInt(dMinRedepmption), dPointValue)

        'add to transaction and journal?
        If bNoCustomerInfoOnRearDisplay Then
            ' Passing Nothing for the rear form and display still adds the line to the transaction
            ' and journal but leaves it off the rear screen. Quantity, stock quantity and value
            ' are read from the item itself, so they are whatever the item holds after it was
            ' filled.
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, Nothing, Nothing)
            'do we write to the journal
        Else
            ' Same call with the rear form and display passed, so the customer details also reach
            ' the rear screen.
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If

        'and return the item
        Return newItem
    End Function

    ''' <summary>
    ''' Adds a membership customer line. Its fields are set inline, and the card serial number is
    ''' stored in the card-hash field.
    ''' </summary>
    Public Function AddThankQCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szCardNo As String, ByVal szName As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal bNoCustomerInfoOnRearDisplay As Boolean, ByVal szSerialNo As String, ByVal szMembershipType As String) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        Dim newItem As New cTransItem()
        ' Terminal details are stamped first, before the line-specific fields are set on top.
        newItem.SetEcrDetails(objThisEcr)
        newItem.LineType = cTransItem.eLineTypes.eThankQMember
        newItem.ClerkManagerOverride = lClerkManagerOverride
        newItem.Description = szName
        ' Notifications are always wanted for this line type. AddTableCode, by contrast, turns
        ' them on only when a name is given.
        newItem.WantNotifications = True
        newItem.PriceLevel = PriceLevel
        newItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        newItem.LineSalesMode = GetLineSalesMode(objClerk)
        newItem.LineSalesType = GetLineSalesType
        newItem.MembershipType = szMembershipType
        newItem.QuantityColoumHidden = True
        newItem.CardTypeUsed = cTransItem.eCardType.eThankQ

        newItem.CurrencySymbol = szCurrencySymbol
        newItem.ValueColoumHidden = False
        newItem.CardNoUsed = szCardNo
        newItem.CardNoHash = szSerialNo
        ' Only the last assignment counts, so this line ends with its value column hidden.
        newItem.ValueColoumHidden = True


        'add to transaction and journal?
        If bNoCustomerInfoOnRearDisplay Then
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, Nothing, Nothing)
            'do we write to the journal
        Else
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If

        Return newItem 'return the item

    End Function

    ''' <summary>
    ''' Adds an external loyalty customer line. The balances and identifiers go into shared general
    ''' fields: the cash balance into TotalValue, the points balance into OpeningBalance, the
    ''' location into the location-ID string, the external ID into UserID and the external source
    ''' into Reference. Code that reads the line back must use the same mapping.
    ''' </summary>
    Public Function AddAtreemoLoyaltyCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szCardNo As String, ByVal szName As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal bNoCustomerInfoOnRearDisplay As Boolean, ByVal lPointsBal As Long, ByVal dCashBal As Double, ByVal lCustomerID As Long, ByVal lLocationID As Long, ByVal lBrandId As Long, ByVal szCardNoHash As String, ByVal szExternalID As String, ByVal szExternalSource As String) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        Dim newItem As New cTransItem()
        newItem.SetEcrDetails(objThisEcr)
        newItem.LineType = cTransItem.eLineTypes.eAtreemoCustomer
        newItem.ClerkManagerOverride = lClerkManagerOverride
        newItem.Description = szName
        newItem.WantNotifications = True
        newItem.PriceLevel = PriceLevel
        newItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        newItem.LineSalesMode = GetLineSalesMode(objClerk)
        newItem.LineSalesType = GetLineSalesType
        newItem.QuantityColoumHidden = True
        newItem.CardTypeUsed = cTransItem.eCardType.eAtreemoLoyalty


        newItem.CurrencySymbol = szCurrencySymbol
        ' The value column is never hidden afterwards for this line type, so the cash balance held
        ' in TotalValue stays visible.
        newItem.ValueColoumHidden = False
        newItem.CardNoUsed = szCardNo
        ' TotalValue holds the cash balance here, not a sale amount. The value then goes to
        ' AddItemToCollection through TotalValueIgnoreComps.
        newItem.TotalValue = dCashBal
        newItem.CustomerNo = lCustomerID
        newItem.OpeningBalance = lPointsBal
        ' The numeric location is stored as text, so location 42 is stored as "42".
        newItem.PepperLocationID = CStr(lLocationID)
        newItem.BrandId = lBrandId
        newItem.CardNoHash = szCardNoHash
        newItem.UserID = szExternalID
        newItem.Reference = szExternalSource

        'add to transaction and journal?
        If bNoCustomerInfoOnRearDisplay Then
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, Nothing, Nothing)
            'do we write to the journal
        Else
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If

        Return newItem 'return the item

    End Function

    ''' <summary>
    ''' Adds a table-code line. The line type is fixed, but the description and notification flag
    ''' depend on whether a name is supplied. szName must not be Nothing, because its Length is
    ''' read.
    ''' </summary>
    Public Function AddTableCode(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szCardNo As String, ByVal szName As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal szOrderID As String, ByVal szUserID As String, ByVal eVerify As cTransItem.eVerifyResult, ByVal eVerifyMethod As cTransItem.eVerifyMethod, ByVal szCardHash As String, ByVal bNoCustomerInfoOnRearDisplay As Boolean) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        Dim newItem As New cTransItem()
        newItem.SetEcrDetails(objThisEcr)
        newItem.LineType = cTransItem.eLineTypes.eTableCode
        newItem.ClerkManagerOverride = lClerkManagerOverride
        newItem.Description = szName
        ' Notifications start off and are turned on only in the named branch below.
        newItem.WantNotifications = False
        ' With no name, the order ID labels the line: szName "" and szOrderID "A17" give the
        ' description "Code: A17" with notifications off. Any non-empty name keeps the name as the
        ' description, records it as the checked-in name and turns notifications on.
        If szName.Length = 0 Then
            newItem.Description = "Code: " & szOrderID
        Else
            newItem.CheckedInName = szName
            newItem.WantNotifications = True
        End If
        newItem.PriceLevel = PriceLevel
        newItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        newItem.LineSalesMode = GetLineSalesMode(objClerk)
        newItem.LineSalesType = GetLineSalesType
        newItem.QuantityColoumHidden = True
        ' The card type is eNoCARD even though a card number and hash are stored on the line.
        newItem.CardTypeUsed = cTransItem.eCardType.eNoCARD

        newItem.CurrencySymbol = szCurrencySymbol
        newItem.ValueColoumHidden = False
        newItem.CardNoUsed = szCardNo
        newItem.CardNoHash = szCardHash
        ' Ends hidden, because this assignment overrides the False set just above.
        newItem.ValueColoumHidden = True
        newItem.OrderID = szOrderID
        newItem.UserID = szUserID
        newItem.VerifyResult = eVerify
        newItem.VerifyMethod = eVerifyMethod

        'add to transaction and journal?
        If bNoCustomerInfoOnRearDisplay Then
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, Nothing, Nothing)
            'do we write to the journal
        Else
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If

        Return newItem 'return the item
    End Function

    ''' <summary>
    ''' Overwrites the loyalty fields on the given item, whether it is new or already in the
    ''' transaction. Nothing is added to the collection here; the caller decides that. The item is
    ''' passed ByRef, but the method only changes its properties and never replaces the reference.
    ''' </summary>
    Public Sub Update5LoyaltyCustomer(ByRef cItem As cTransItem, ByVal szCurrencySymbol As String, ByVal szCardNo As String, ByVal szName As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByVal lClerkManagerOverride As Long, ByVal szOrderID As String, ByVal szUserID As String, ByVal eVerify As cTransItem.eVerifyResult, ByVal eVerifyMethod As cTransItem.eVerifyMethod, ByVal szCardHash As String, ByVal iLoyaltyPoints As Integer, ByVal iMinRedepmption As Integer, ByVal dPointValue As Double)
        cItem.SetEcrDetails(objThisEcr)
        cItem.LineType = cTransItem.eLineTypes.e5LoyaltyCustomer
        cItem.ClerkManagerOverride = lClerkManagerOverride
        cItem.Description = szName
        ' Description falls back to "Code: " and the order ID when the name is empty. For example,
        ' name "" with order ID "B9" gives "Code: B9".
        If cItem.Description.Length = 0 Then
            cItem.Description = "Code: " & szOrderID
        End If
        ' Notifications are always on for this line type, whatever the name.
        cItem.WantNotifications = True
        cItem.PriceLevel = PriceLevel
        cItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        cItem.LineSalesMode = GetLineSalesMode(objClerk)
        cItem.LineSalesType = GetLineSalesType
        cItem.QuantityColoumHidden = True
        cItem.CardTypeUsed = cTransItem.eCardType.e5Loyalty

        cItem.CurrencySymbol = szCurrencySymbol
        cItem.ValueColoumHidden = False
        cItem.CardNoUsed = szCardNo
        cItem.CardNoHash = szCardHash
        ' The value column ends hidden, because this assignment comes after the False just above.
        cItem.ValueColoumHidden = True
        cItem.OrderID = szOrderID
        cItem.UserID = szUserID
        cItem.VerifyResult = eVerify
        cItem.VerifyMethod = eVerifyMethod

        'this is kind of lazy, I could write the code to use the decimal field bit to generate this string every time its needed, but I want as few changes as possible on the post branch
        cItem.OpeningBalance = iLoyaltyPoints   'reuse the opening balance field to avoid DB changes on post branch
        ' The minimum redemption and point value have their own fields, unlike the points total,
        ' which shares OpeningBalance.
        cItem.LoyaltyMinRedemption = iMinRedepmption
        cItem.LoyaltyPointValue = dPointValue
    End Sub

    ''' <summary>
    ''' Builds an employee allowance line by packing balances, limits, end dates, media restrictions
    ''' and print headings into general fields. When bAddToTransaction is False, the item is built
    ''' and returned but never added. The journal preparation, marker and refresh steps still run
    ''' before that check.
    ''' </summary>
    Public Function AddEmployee(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szEmployeeID As String, ByVal szName As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen _
                                , ByVal objRearDisplay As cRearDisplay, ByVal bHideBalance As Boolean, ByVal bDontAddIfAlreadyAllocated As Boolean, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal bPrintCustomerDetailsOnReceipt As Boolean, ByVal lSchemeNo As Long, ByVal bWantDirectionsOnReceipt As Boolean, ByVal bNameVisibleOnJournal As Boolean, ByVal lClerkManagerOverride As Long, ByVal bNoCustomerInfoOnRearDisplay As Boolean, ByVal szEmailAddress As String, ByVal dCash As Double _
                                , ByVal lPoints As Long, ByVal dCashMaxSpend As Double, ByVal lPointsMaxSpend As Long, ByVal szMediasRestrict As String, ByVal bMaxPointsEnforced As Boolean, ByVal bMaxCashEnforced As Boolean, ByVal dtPointsEndDate As DateTime, ByVal dtCashEndDate As DateTime, ByVal bAddToTransaction As Boolean, ByVal arrCashHeadings As cPrintText(), ByVal arrPointsHeadings As cPrintText(), ByVal arrSpendLimits As cEmployeeSpendLimit(), _
                                ByVal szPointsDesc As String, ByVal szValueDesc As String) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        Dim newItem As New cTransItem()
        newItem.SetEcrDetails(objThisEcr)
        newItem.LineType = cTransItem.eLineTypes.eEmployee
        newItem.ClerkManagerOverride = lClerkManagerOverride
        newItem.Description = szName
        newItem.CardNoUsed = szEmployeeID 'set the card no to the empoyee ID, becasuse it is shorter and we have to save media in canrderedItems cause treeview element limit to 60 chars
        newItem.PriceLevel = PriceLevel
        newItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        newItem.LineSalesMode = GetLineSalesMode(objClerk)
        newItem.LineSalesType = GetLineSalesType
        newItem.QuantityColoumHidden = True
        newItem.CardTypeUsed = cTransItem.eCardType.eNoCARD

        newItem.CurrencySymbol = szCurrencySymbol
        newItem.ValueColoumHidden = False
        ' Only the final True takes effect, so the value column ends hidden.
        newItem.ValueColoumHidden = True

        'reuse db fields for balances
        newItem.CardBalance = dCash
        newItem.OpeningBalance = lPoints
        newItem.TotalValue = dCashMaxSpend
        newItem.BonusPoints = lPointsMaxSpend
        newItem.SchemeNoUsed = lSchemeNo
        ' Sixteen flag positions are packed into one decimal. Only the first two are used, cash
        ' enforcement first and points enforcement second, so swapping the arguments would swap
        ' their meaning for any reader of ItemFlag1.
        newItem.ItemFlag1 = cRecordset.ConvertFlagToDecimal(bMaxCashEnforced, bMaxPointsEnforced, False, False, False, False, False, False, False, False, False, False, False, False, False, False)
        ' Both end dates share one string, points date first and cash date second, joined by a
        ' comma. A reader must split on the comma and keep that order. FormatDateString is given
        ' "/" as the separator, which keeps the comma free to divide the two dates.
        newItem.StringData1 = cUtilities.FormatDateString(dtPointsEndDate, False, "/") & "," & cUtilities.FormatDateString(dtCashEndDate, False, "/")
        newItem.StringData2 = szMediasRestrict
        newItem.PointsDescription = szPointsDesc
        newItem.ValueDescription = szValueDesc
        ' Each heading's DataString is appended with no separator, so splitting them back apart
        ' relies on the DataString format itself. A Nothing array is skipped and leaves the
        ' property untouched.
        If arrCashHeadings IsNot Nothing Then
            For Each objPrintText As cPrintText In arrCashHeadings
                newItem.PrintText1 &= objPrintText.DataString
            Next
        End If
        If arrPointsHeadings IsNot Nothing Then
            For Each objPrintText As cPrintText In arrPointsHeadings
                newItem.PrintText2 &= objPrintText.DataString
            Next
        End If
        ' Spend limits are joined the same way, by direct appending, into one EmployeeSpendLimits
        ' string.
        If arrSpendLimits IsNot Nothing Then
            For Each objSpendLimit As cEmployeeSpendLimit In arrSpendLimits
                newItem.EmployeeSpendLimits &= objSpendLimit.DataString
            Next
        End If

        ' The caller can set bAddToTransaction to False to get a fully populated item without
        ' putting it on the transaction or journal.
        If bAddToTransaction Then
            'add to transaction and journal?
            If bNoCustomerInfoOnRearDisplay Then
                AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, Nothing, Nothing)
                'do we write to the journal
            Else
                AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
            End If
        End If

        'and return the item
        Return newItem
    End Function

    ''' <summary>
    ''' Completes a line that the caller has already built and adds it. The caller's line type,
    ''' description and any other fields set beforehand stay in place, and only terminal, price,
    ''' clerk and display settings are stamped on. Unlike the other Add methods, the clerk is taken
    ''' directly from objClerk.ClerkID rather than through GetClerkSoldItem, so objClerk must not be
    ''' Nothing.
    ''' </summary>
    Public Function AddGeneric(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal objAdddItem As cTransItem) _
     As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        objAdddItem.PepperLineKey = objAdddItem.Key
        objAdddItem.SetEcrDetails(objThisEcr)
        objAdddItem.PriceLevel = PriceLevel
        objAdddItem.ClerkSoldItem = objClerk.ClerkID
        objAdddItem.LineSalesMode = GetLineSalesMode(objClerk)
        objAdddItem.LineSalesType = GetLineSalesType
        objAdddItem.QuantityColoumHidden = True


        objAdddItem.CurrencySymbol = szCurrencySymbol
        ' The value column is left visible, so any value the caller set will show.
        objAdddItem.ValueColoumHidden = False
        ' No rear-display opt-out exists here: the rear form and display are always passed
        ' through.
        AddItemToCollection(objAdddItem.Quantity, objAdddItem.StockQuantity, objAdddItem.TotalValueIgnoreComps, objAdddItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        'and return the item
        Return objAdddItem
    End Function


    ''' <summary>
    ''' Adds a casino-account customer line with its cash, comp, freeplay and loyalty balances,
    ''' tier, membership and photo data. The loyalty figures are also copied into OpeningBalance and
    ''' TotalValue, the shared fields that the other loyalty lines in this class use.
    ''' </summary>
    Public Function AddPlayTechNeonCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal eType As cMediaRec.eNumMediaTypes, ByVal szCustomerName As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal szPhotoBytes As String, ByVal bNoCustomerInfoOnRearDisplay As Boolean, ByVal szCardNo As String, ByVal dCashBalance As Double, ByVal dCompBalance As Double, ByVal dFreeplayBalance As Double, ByVal bHideBalance As Boolean, ByVal dLoyaltyBalance As Double, ByVal iLoyaltyAvailable As Integer, ByVal szMembershipType As String, ByVal iCustomerNo As Integer, ByVal szTierName As String) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        Dim newItem As New cTransItem()
        ' Quantity is set to 1 explicitly because it is the first argument passed to
        ' AddItemToCollection below.
        newItem.Quantity = 1
        newItem.PepperLineKey = newItem.Key                 'store the items unique key on the transaction so we can find the trans again after other lines deleted
        newItem.SetEcrDetails(objThisEcr)
        newItem.LineType = cTransItem.eLineTypes.ePlayTechNeon
        newItem.ClerkManagerOverride = lClerkManagerOverride
        newItem.Description = szCustomerName
        newItem.PriceLevel = PriceLevel
        ' SalesGroup carries the media type passed in as eType rather than a product group.
        newItem.SalesGroup = eType
        newItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        newItem.LineSalesMode = GetLineSalesMode(objClerk)
        newItem.LineSalesType = GetLineSalesType
        newItem.QuantityColoumHidden = True
        newItem.CurrencySymbol = szCurrencySymbol
        newItem.Photo = szPhotoBytes
        newItem.CardNoUsed = szCardNo
        newItem.NeonPlaytechCashBalance = dCashBalance
        newItem.NeonPlaytechCompBalance = dCompBalance
        newItem.NeonPlaytechFreeplayBalance = dFreeplayBalance
        newItem.NeonPlaytechHideBalance = bHideBalance
        newItem.NeonPlaytechLoyaltyBalance = dLoyaltyBalance
        newItem.NeonPlaytechLoyaltyAvailable = iLoyaltyAvailable
        newItem.MembershipType = szMembershipType
        newItem.CustomerNo = iCustomerNo
        newItem.NeonPlaytechTierName = szTierName
        newItem.ValueColoumHidden = True
        ' The available loyalty count is copied into OpeningBalance as well as its own property.
        ' For example, 250 available points are stored in both places.
        newItem.OpeningBalance = iLoyaltyAvailable
        ' The loyalty balance is copied into TotalValue, so the amount sent to AddItemToCollection
        ' comes from this balance rather than from a sale price.
        newItem.TotalValue = dLoyaltyBalance

        'add to transaction and journal?
        If bNoCustomerInfoOnRearDisplay Then
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, Nothing, Nothing)
            'do we write to the journal
        Else
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If

        Return newItem 'return the item
    End Function

    ''' <summary>
    ''' Adds a customer line for an app account with balance, points, tab, pass details, rewards and
    ''' photo. Only the user ID and tab ID are changed from Nothing to empty strings; every other
    ''' string is stored as given.
    ''' </summary>
    Public Function AddPepperCustomer(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal eType As cMediaRec.eNumMediaTypes, ByVal szUserID As String, ByVal szCustomerName As String, ByVal dBalance As Double, lPoints As Long, ByVal szTabID As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal arrRewards As cLoyaltyInfo.cCounterResult(), ByVal szPepperOrderID As String, ByVal bWantNotifications As Boolean, ByVal szPassCode As String, ByVal szPepperLocationID As String, ByVal szPassPhrase As String, szPhotoBytes As String, ByVal bNoCustomerInfoOnRearDisplay As Boolean) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'protect userid parameter
        If szUserID Is Nothing Then
            szUserID = String.Empty
        End If

        'protect tabid parameter
        If szTabID Is Nothing Then
            szTabID = String.Empty
        End If


        'create the item and add it
        Dim newItem As New cTransItem()
        ' Quantity is fixed at 1 before AddItemToCollection reads it.
        newItem.Quantity = 1
        newItem.PepperLineKey = newItem.Key                 'store the items unique key on the transaction so we can find the trans again after other lines deleted
        newItem.SetEcrDetails(objThisEcr)
        newItem.LineType = cTransItem.eLineTypes.ePepperCustomer
        newItem.ClerkManagerOverride = lClerkManagerOverride
        newItem.Description = szCustomerName
        newItem.PriceLevel = PriceLevel
        newItem.SalesGroup = eType
        newItem.UserID = szUserID
        newItem.TabID = szTabID
        newItem.PassCode = szPassCode
        newItem.PassPhrase = szPassPhrase
        newItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        newItem.LineSalesMode = GetLineSalesMode(objClerk)
        newItem.LineSalesType = GetLineSalesType
        newItem.QuantityColoumHidden = True
        newItem.WantNotifications = bWantNotifications
        ' The rewards array is passed straight to SetLoyaltyRewards, and how it is stored depends
        ' on that method.
        newItem.SetLoyaltyRewards(arrRewards)
        newItem.CurrencySymbol = szCurrencySymbol
        ' The account balance goes into TotalValue, and the value column is shown just below.
        newItem.TotalValue = dBalance
        newItem.ValueColoumHidden = False
        ' The points total goes into OpeningBalance, the same field the other loyalty lines use
        ' for points.
        newItem.OpeningBalance = lPoints
        newItem.OrderID = szPepperOrderID
        newItem.PepperLocationID = szPepperLocationID
        newItem.Photo = szPhotoBytes


        'add to transaction and journal?
        If bNoCustomerInfoOnRearDisplay Then
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, Nothing, Nothing)
            'do we write to the journal
        Else
            AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        End If

        Return newItem 'return the item
    End Function

    ''' <summary>
    ''' Adds a line whose description is the mobile number itself. The seating area and two
    ''' table/tab options go with it. This line always goes to the rear display.
    ''' </summary>
    Public Function AddMobileNumber(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal szMobileNumber As String, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen _
                                    , ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal lSeatingArea As Long, ByVal bAddOnStoreTable As Boolean, bAddOnStoreTab As Boolean) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        Dim newItem As New cTransItem()
        newItem.SetEcrDetails(objThisEcr)
        newItem.LineType = cTransItem.eLineTypes.eMobileNumber
        newItem.ClerkManagerOverride = lClerkManagerOverride
        newItem.Description = szMobileNumber
        newItem.PriceLevel = PriceLevel
        newItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        newItem.LineSalesMode = GetLineSalesMode(objClerk)
        newItem.LineSalesType = GetLineSalesType

        newItem.QuantityColoumHidden = True
        newItem.CurrencySymbol = szCurrencySymbol
        newItem.ValueColoumHidden = True
        newItem.QuantityColoumHidden = True
        newItem.SeatingArea = lSeatingArea
        ' The two options are stored as text: CStr(True) gives "True" and CStr(False) gives
        ' "False". Readers must turn them back into Booleans with the same spelling.
        newItem.StringData1 = CStr(bAddOnStoreTable)
        newItem.StringData2 = CStr(bAddOnStoreTab)

        ' The rear form and display are always passed, so this line is not hidden from the rear
        ' screen.
        AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        'and return the item
        Return newItem
    End Function

    ''' <summary>
    ''' Adds a pager line. The pager number is kept in Offset and used in the description, the pager
    ''' GUID in StringData1 and the seating area in its own field.
    ''' </summary>
    Public Function AddPagerNumber(ByVal objJournal As CustomJournal, ByVal szCurrencySymbol As String, ByVal lPagerNo As Long, ByVal objThisEcr As cECRRec, ByVal objClerk As cClerkRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByVal szPagerGUID As String, ByVal lSeatingArea As Long) As cTransItem
        'get journal ready
        ClearJournalProc(objJournal, objRearForm)

        'do we need to write the pickup/delivery marker
        If m_bWritePickupMarker Then
            AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        'do we need to refresh journal
        If m_bRefreshJournalOnNextKey Then
            FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        'create the item and add it
        Dim newItem As New cTransItem()
        newItem.SetEcrDetails(objThisEcr)
        newItem.LineType = cTransItem.eLineTypes.ePagerNumber
        newItem.ClerkManagerOverride = lClerkManagerOverride
        ' Offset holds the pager number, so any code that looks up the pager must read it from
        ' Offset.
        newItem.Offset = lPagerNo
        ' The description is built from the number, so pager 12 shows as "Pager 12".
        newItem.Description = "Pager " & CStr(lPagerNo)
        newItem.PriceLevel = PriceLevel
        newItem.ClerkSoldItem = GetClerkSoldItem(objClerk)
        newItem.LineSalesMode = GetLineSalesMode(objClerk)
        newItem.LineSalesType = GetLineSalesType

        newItem.QuantityColoumHidden = True
        newItem.CurrencySymbol = szCurrencySymbol
        newItem.ValueColoumHidden = True
        newItem.QuantityColoumHidden = True
        ' StringData1 holds the pager GUID on this line type, while other line types in this class
        ' use the same field for other data.
        newItem.StringData1 = szPagerGUID
        newItem.SeatingArea = lSeatingArea

        ' The rear form and display are always passed, so the pager line also reaches the rear
        ' screen.
        AddItemToCollection(newItem.Quantity, newItem.StockQuantity, newItem.TotalValueIgnoreComps, newItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)

        'and return the item
        Return newItem

    End Function

End Class
