' Appends loyalty, stamp-card and card-balance statement lines and no-sale lines to the current
' transaction, writes per-interval drinks report files, and exposes lazily created condiment and
' modifier objects plus prefix and suffix text. Every Add method runs the same sequence first:
' ClearJournalProc, then a pending pickup marker when m_bWritePickupMarker is set, then a full
' journal refill when m_bRefreshJournalOnNextKey is set. Each flag is cleared straight after its
' step, so the step runs once per request. Each line is then built as a cTransItem, passed to
' PushSales for the sales broadcast and CCTV objects, and handed to AddItemToCollection together
' with the journal. The loyalty and card lines take their card details either from
' GetLastLoyaltyCard or from a supplied card line, and they are flagged as not error-correctable
' and kept out of the subtotal.
Option Explicit On

Imports CustomControl
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class cTransaction

#Region "Attributes"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Adds two stamp lines for the most recent loyalty card: the opening stamp count, then the
    ''' stamps earned in this transaction. It returns the earned line, or Nothing when there is no
    ''' loyalty card, in which case nothing is added.
    ''' </summary>
    Public Function AddLoyaltyStampsGained(ByVal objJournal As CustomJournal, _
                                            ByVal szCurrencySymbol As String, _
                                            ByVal objClerk As cClerkRec, _
                                            ByVal objThisEcr As cECRRec, _
                                            ByRef objRearForm As frmRearScreen, _
                                            ByVal objRearDisplay As cRearDisplay, _
                                            ByVal bHideOnJournal As Boolean, _
                                            ByVal objSalesBroadcast As cSalesBroadcast, _
                                            ByVal objCCTV As cCCTVDevice, _
                                            ByVal iStampsGained As Integer, _
                                            ByVal objStampRec As cTransactionItems.cLoyaltyInfo.cStampRec) As cTransItem
        ' Same preamble as every Add method here: the journal is cleared, then the one-shot pickup
        ' marker and refresh steps run, and only after that is the new line appended.
        Call ClearJournalProc(objJournal, objRearForm)
        ' The marker is written before the stamp lines and the flag is reset at once, so a second
        ' Add call in the same key press does not write another marker.
        If (m_bWritePickupMarker = True) Then
            Call AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        ' The full refill uses eAll, and the flag is cleared so the refill happens only on the
        ' first line added after it was requested.
        If (m_bRefreshJournalOnNextKey = True) Then
            Call FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If
        Dim objTransItem As cTransItem = Nothing
        Dim objCard As cTransactionItems.cLoyaltyInfo
        ' Stamps are always credited to the last loyalty card in the transaction. A Nothing result
        ' skips both lines, so the caller gets Nothing back.
        objCard = GetLastLoyaltyCard()
        If (objCard IsNot Nothing) Then
            objTransItem = New cTransItem
            ' Offset carries the stamp record's offset, which ties both lines to the same stamp
            ' card.
            objTransItem.Offset = objStampRec.m_lOffset
            objTransItem.LineType = cTransItem.eLineTypes.eLoyaltyStampsOpening
            objTransItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
            objTransItem.SetEcrDetails(objThisEcr)
            ' Pluralises on the opening count. With a StampDesc of "Stamp", a count of 3 gives
            ' "Stamps Opening", while a count of 1 or 0 gives "Stamp Opening".
            If (objStampRec.m_lOpeningStampCount > 1) Then
                objTransItem.Description = objStampRec.StampDesc & "s Opening"
            Else
                objTransItem.Description = objStampRec.StampDesc & " Opening"
            End If
            ' The opening count is written to Quantity, OpeningBalance and StockQuantity, so
            ' whichever field a later reader uses sees the same figure.
            objTransItem.Quantity = objStampRec.m_lOpeningStampCount
            objTransItem.OpeningBalance = objStampRec.m_lOpeningStampCount
            objTransItem.StockQuantity = objStampRec.m_lOpeningStampCount
            objTransItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
            objTransItem.LineSalesType = Me.GetLineSalesType
            ' Statement lines cannot be error-corrected and do not add to the subtotal, so they
            ' show card state without changing what is owed.
            objTransItem.AllowErrorCorrect = False
            objTransItem.AddToSubTotal = False
            objTransItem.PriceLevel = Me.PriceLevel
            objTransItem.CardNoUsed = objCard.CardNo
            objTransItem.SchemeNoUsed = objCard.m_lSchemeNo
            objTransItem.CustomerNo = objCard.m_lCustomerNo
            objTransItem.OffLine = objCard.m_bOffLine
            objTransItem.OffLineSchemeType = objCard.m_bOffLineSchemeType
            objTransItem.MajorGroup = objCard.m_eLoyaltySchemeType
            ' LongData1 repeats the customer number that is already in CustomerNo.
            objTransItem.LongData1 = objCard.m_lCustomerNo
            ' Only the quantity (the stamp count) is shown; the value column is hidden.
            objTransItem.ValueColoumHidden = True
            ' A transaction seating area of zero or less falls back to the till's DefaultSeatArea.
            If (Me.SeatingArea > 0) Then
                objTransItem.SeatingArea = Me.SeatingArea
            Else
                objTransItem.SeatingArea = objThisEcr.DefaultSeatArea
            End If
            objTransItem.HiddenOnJournal = bHideOnJournal
            ' The line goes to PushSales with a count of 1, then to AddItemToCollection using its
            ' own quantity, stock quantity and TotalValueIgnoreComps.
            Call PushSales(objSalesBroadcast, objCCTV, objTransItem, 1, False, Me.WastageFlags.IsWastage)
            Call AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, Nothing, Nothing)

            ' The same variable is reused for the earned line, which is why the function returns
            ' the earned line and not the opening one.
            objTransItem = New cTransItem
            objTransItem.Offset = objStampRec.m_lOffset
            objTransItem.LineType = cTransItem.eLineTypes.eLoyaltyStampsGained
            objTransItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
            objTransItem.SetEcrDetails(objThisEcr)
            ' Pluralises on the stamps gained: 2 gives "Stamps Earned", 1 gives "Stamp Earned".
            If (iStampsGained > 1) Then
                objTransItem.Description = objStampRec.StampDesc & "s Earned"
            Else
                objTransItem.Description = objStampRec.StampDesc & " Earned"
            End If
            objTransItem.Quantity = iStampsGained
            ' The earned line also carries the opening count in OpeningBalance, so this one line
            ' holds both the before and the change figures.
            objTransItem.OpeningBalance = objStampRec.m_lOpeningStampCount
            objTransItem.StockQuantity = iStampsGained
            objTransItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
            objTransItem.LineSalesType = Me.GetLineSalesType
            objTransItem.AllowErrorCorrect = False
            objTransItem.AddToSubTotal = False
            objTransItem.PriceLevel = Me.PriceLevel
            objTransItem.CardNoUsed = objCard.CardNo
            objTransItem.SchemeNoUsed = objCard.m_lSchemeNo
            objTransItem.CustomerNo = objCard.m_lCustomerNo
            objTransItem.OffLine = objCard.m_bOffLine
            objTransItem.OffLineSchemeType = objCard.m_bOffLineSchemeType
            objTransItem.MajorGroup = objCard.m_eLoyaltySchemeType
            objTransItem.LongData1 = objCard.m_lCustomerNo
            objTransItem.ValueColoumHidden = True
            If (Me.SeatingArea > 0) Then
                objTransItem.SeatingArea = Me.SeatingArea
            Else
                objTransItem.SeatingArea = objThisEcr.DefaultSeatArea
            End If
            objTransItem.HiddenOnJournal = bHideOnJournal
            Call PushSales(objSalesBroadcast, objCCTV, objTransItem, 1, False, Me.WastageFlags.IsWastage)
            Call AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, Nothing, Nothing)

        End If
        Return objTransItem
    End Function

    ''' <summary>
    ''' Adds one line recording stamps redeemed against the last loyalty card. The stamp details
    ''' come from a card header record, and the line also stores the database ID and adjustment
    ''' number. It returns the line, or Nothing when there is no loyalty card.
    ''' </summary>
    Public Function AddLoyaltyStampsUsed(ByVal objJournal As CustomJournal, _
                                         ByVal szCurrencySymbol As String, _
                                         ByVal objClerk As cClerkRec, _
                                         ByVal objThisEcr As cECRRec, _
                                         ByRef objRearForm As frmRearScreen, _
                                         ByVal objRearDisplay As cRearDisplay, _
                                         ByVal bHideOnJournal As Boolean, _
                                         ByVal objSalesBroadcast As cSalesBroadcast, _
                                         ByVal objCCTV As cCCTVDevice, _
                                         ByVal iStampsUsed As Integer, _
                                         ByVal objStampRec As cLoyaltyStampCardHeaderRec, _
                                         ByVal lDatabaseID As Long, _
                                         ByVal lAdjustmentNo As Long) As cTransItem
        ' Same clear, pickup-marker and refresh preamble as the other Add methods, so the used
        ' line lands after any pending marker.
        Call ClearJournalProc(objJournal, objRearForm)
        If (m_bWritePickupMarker = True) Then
            Call AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If (m_bRefreshJournalOnNextKey = True) Then
            Call FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If
        Dim objTransItem As cTransItem = Nothing
        Dim objCard As cTransactionItems.cLoyaltyInfo
        objCard = GetLastLoyaltyCard()
        If (objCard IsNot Nothing) Then
            objTransItem = New cTransItem
            objTransItem.Offset = objStampRec.m_lOffset
            objTransItem.LineType = cTransItem.eLineTypes.eLoyaltyStampsUsed
            objTransItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
            objTransItem.SetEcrDetails(objThisEcr)
            ' Pluralises on the number used. With StampDescription "Stamp", 5 gives "Stamps Used"
            ' and 1 gives "Stamp Used".
            If (iStampsUsed > 1) Then
                objTransItem.Description = objStampRec.StampDescription & "s Used"
            Else
                objTransItem.Description = objStampRec.StampDescription & " Used"
            End If
            ' Unlike the earned line, no OpeningBalance is set here; only the number used is
            ' recorded as quantity and stock quantity.
            objTransItem.Quantity = iStampsUsed
            objTransItem.StockQuantity = iStampsUsed
            objTransItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
            objTransItem.LineSalesType = Me.GetLineSalesType
            objTransItem.AllowErrorCorrect = False
            objTransItem.AddToSubTotal = False
            objTransItem.PriceLevel = Me.PriceLevel
            objTransItem.CardNoUsed = objCard.CardNo
            objTransItem.SchemeNoUsed = objCard.m_lSchemeNo
            objTransItem.CustomerNo = objCard.m_lCustomerNo
            objTransItem.OffLine = objCard.m_bOffLine
            objTransItem.OffLineSchemeType = objCard.m_bOffLineSchemeType
            objTransItem.MajorGroup = objCard.m_eLoyaltySchemeType
            objTransItem.LongData1 = objCard.m_lCustomerNo
            objTransItem.ValueColoumHidden = True
            ' StringData1 and AdjustmentNo carry the supplied database ID and adjustment number,
            ' which the gained method does not record.
            objTransItem.StringData1 = lDatabaseID
            objTransItem.AdjustmentNo = lAdjustmentNo
            ' Same seating-area fallback to the till default when the transaction has none.
            If (Me.SeatingArea > 0) Then
                objTransItem.SeatingArea = Me.SeatingArea
            Else
                objTransItem.SeatingArea = objThisEcr.DefaultSeatArea
            End If
            objTransItem.HiddenOnJournal = bHideOnJournal
            ' The line is broadcast with a count of 1 and then added to the collection and
            ' journal.
            Call PushSales(objSalesBroadcast, objCCTV, objTransItem, 1, False, Me.WastageFlags.IsWastage)
            Call AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, Nothing, Nothing)
        End If
        Return objTransItem
    End Function

    ''' <summary>
    ''' Adds the loyalty statement for the last loyalty card in four passes: opening, used, awarded
    ''' and new balance. An optional "Reward Points Used" line is inserted after pass 2, and bonus
    ''' reward lines after pass 3. It returns the line object built on the last pass, or Nothing
    ''' when there is no card.
    ''' </summary>
    Public Function AddLoyaltyNewBalance(ByVal objJournal As CustomJournal, _
                                            ByVal szCurrencySymbol As String, _
                                            ByVal objClerk As cClerkRec, _
                                            ByVal objThisEcr As cECRRec, _
                                            ByRef objRearForm As frmRearScreen, _
                                            ByVal objRearDisplay As cRearDisplay, _
                                            ByVal bHideOnJournal As Boolean, _
                                            ByVal objSalesBroadcast As cSalesBroadcast, _
                                            ByVal objCCTV As cCCTVDevice, _
                                            ByVal szGivexReplyData As String, _
                                            ByVal arrBonusRet() As cLoyaltyBonusOffer.cLoyaltyBonusRewardRec) As cTransItem
        Call ClearJournalProc(objJournal, objRearForm)
        If (m_bWritePickupMarker = True) Then
            Call AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If (m_bRefreshJournalOnNextKey = True) Then
            Call FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If
        Dim objCard As cTransactionItems.cLoyaltyInfo
        objCard = GetLastLoyaltyCard()
        Dim objTransItem As cTransItem = Nothing
        If (objCard IsNot Nothing) Then
            ' bUsedPoints becomes True when any used, reward-used or awarded points figure, or any
            ' used or awarded cash figure, is non-zero. When all five are zero, every statement
            ' line is hidden on the journal.
            Dim bUsedPoints As Boolean = False
            If (objCard.m_lUsedPoints <> 0) Then bUsedPoints = True
            If (objCard.m_lRewardUsedPoints <> 0) Then bUsedPoints = True
            If (objCard.m_lAwardedPoints <> 0) Then bUsedPoints = True
            If (objCard.m_dUsedCash <> 0) Then bUsedPoints = True
            If (objCard.m_dAwardedCash <> 0) Then bUsedPoints = True
            Dim iCount As Integer
            Dim szLineDesc As String = String.Empty
            Dim dValue As Double = 0
            ' The pass number sets the order and also becomes SalesGroup, giving 1 opening, 2
            ' used, 3 awarded and 4 new balance. The reward line uses 5.
            For iCount = 1 To 4
                ' These are reset on every pass, so only an awarded line carries non-zero
                ' CardPointsGained and CardCashGained; every other line records zero.
                Dim dAwardedCash As Double = 0
                Dim lAwardedPoints As Long = 0
                ' An empty description at the end of a pass means no line is added for that pass.
                ' dValue is not reset, but every branch that sets a description also sets dValue.
                szLineDesc = String.Empty
                objTransItem = New cTransItem
                objTransItem.SetEcrDetails(objThisEcr)
                objTransItem.LineType = cTransItem.eLineTypes.eLoyaltyNewBalance
                If (objCard IsNot Nothing) Then
                    objTransItem.Offset = objCard.m_lCustomerNo
                End If
                ' Balance lines show only a value; the quantity column is hidden.
                objTransItem.QuantityColoumHidden = True
                ' The three cash-based scheme types show money values with a currency symbol and
                ' FormatValueAsLong off. All other scheme types are treated as points, shown as
                ' whole numbers with no symbol.
                Select Case objCard.m_eLoyaltySchemeType
                    Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eCashLessAdjusmentsAtZeroBalance
                        objTransItem.FormatValueAsLong = False
                        ' The currency symbol is added unless the global
                        ' DontShowCurrencySymbolOnItems option is set.
                        If (cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False) Then
                            objTransItem.CurrencySymbol = szCurrencySymbol
                        End If
                        ' For cash schemes, the opening, used and new balance lines are always
                        ' produced, even at zero, while the awarded line appears only when
                        ' m_dAwardedCash is non-zero. With 10.00 opening, 4.00 used and nothing
                        ' awarded, three lines result. The new balance comes from CashAvailable
                        ' and is not computed here.
                        Select Case iCount
                            Case 1
                                szLineDesc = "Opening Balance"
                                dValue = objCard.OpeningCashBalance
                            Case 2
                                szLineDesc = "Amount Used"
                                dValue = objCard.m_dUsedCash
                            Case 3
                                If (objCard.m_dAwardedCash <> 0) Then
                                    szLineDesc = "Amount Awarded"
                                    dValue = objCard.m_dAwardedCash
                                    dAwardedCash = objCard.m_dAwardedCash
                                    lAwardedPoints = objCard.m_lAwardedPoints
                                End If
                            Case 4
                                szLineDesc = "New Balance"
                                dValue = objCard.CashAvailable
                        End Select
                    ' eCashLess cards produce the same four lines, with the same labels, as the
                    ' scheme type above.
                    Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eCashLess
                        objTransItem.FormatValueAsLong = False
                        If (cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False) Then
                            objTransItem.CurrencySymbol = szCurrencySymbol
                        End If
                        Select Case iCount
                            Case 1
                                szLineDesc = "Opening Balance"
                                dValue = objCard.OpeningCashBalance
                            Case 2
                                szLineDesc = "Amount Used"
                                dValue = objCard.m_dUsedCash
                            Case 3
                                If (objCard.m_dAwardedCash <> 0) Then
                                    szLineDesc = "Amount Awarded"
                                    dValue = objCard.m_dAwardedCash
                                    dAwardedCash = objCard.m_dAwardedCash
                                    lAwardedPoints = objCard.m_lAwardedPoints
                                End If
                            Case 4
                                szLineDesc = "New Balance"
                                dValue = objCard.CashAvailable
                        End Select

                    ' This scheme reads the same cash fields but labels them "Reward Used" and
                    ' "Reward Gained". The awarded line is still shown only when m_dAwardedCash is
                    ' non-zero.
                    Case cTransactionItems.cLoyaltyInfo.eNumSchemeType.eSpendReachesXGetXPoints
                        objTransItem.FormatValueAsLong = False
                        If (cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False) Then
                            objTransItem.CurrencySymbol = szCurrencySymbol
                        End If
                        Select Case iCount
                            Case 1
                                szLineDesc = "Opening Balance"
                                dValue = objCard.OpeningCashBalance
                            Case 2
                                szLineDesc = "Reward Used"
                                dValue = objCard.m_dUsedCash
                            Case 3
                                If (objCard.m_dAwardedCash <> 0) Then
                                    szLineDesc = "Reward Gained"
                                    dValue = objCard.m_dAwardedCash
                                    dAwardedCash = objCard.m_dAwardedCash
                                    lAwardedPoints = objCard.m_lAwardedPoints
                                End If
                            Case 4
                                szLineDesc = "New Balance"
                                dValue = objCard.CashAvailable
                        End Select
                    ' For points schemes, the used and awarded lines appear only when non-zero.
                    ' Offline cards also lose the opening line at zero and always lose the new
                    ' balance line.
                    Case Else
                        objTransItem.FormatValueAsLong = True
                        objTransItem.CurrencySymbol = String.Empty
                        Select Case iCount
                            Case 1  'opening
                                ' An offline card with zero opening points gets no opening line.
                                ' An offline card with a non-zero opening balance still shows it.
                                If (objCard.m_bOffLine = True) AndAlso (objCard.OpeningPoints = 0) Then
                                    szLineDesc = String.Empty
                                Else
                                    szLineDesc = "Opening Balance"
                                    dValue = objCard.OpeningPoints
                                End If
                            Case 2  'used
                                If (objCard.m_lUsedPoints = 0) Then
                                Else
                                    szLineDesc = "Points Used"
                                    dValue = objCard.m_lUsedPoints
                                End If
                            Case 3  'gained
                                If (objCard.m_lAwardedPoints = 0) Then
                                Else
                                    szLineDesc = "Points Awarded"
                                    dValue = objCard.m_lAwardedPoints
                                    dAwardedCash = objCard.m_dAwardedCash
                                    lAwardedPoints = objCard.m_lAwardedPoints
                                End If
                            Case 4  'new
                                ' An offline card never gets a New Balance line here, so
                                ' PointsAvailable is only shown for online cards.
                                If (objCard.m_bOffLine = True) Then
                                    szLineDesc = String.Empty
                                Else
                                    szLineDesc = "New Balance"
                                    dValue = objCard.PointsAvailable
                                End If
                        End Select
                End Select
                ' Only passes with a description become lines. Each line gets quantity 1 and takes
                ' its value from dValue.
                If (szLineDesc.Length > 0) Then
                    objTransItem.Description = szLineDesc
                    objTransItem.Quantity = 1
                    objTransItem.StockQuantity = 1
                    objTransItem.TotalValue = dValue
                    objTransItem.SalesGroup = iCount
                    objTransItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
                    objTransItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
                    objTransItem.LineSalesType = Me.GetLineSalesType
                    objTransItem.AllowErrorCorrect = False
                    ' Visibility starts from bUsedPoints. The bHideOnJournal check further down
                    ' can hide the line, but it can never make it visible again.
                    objTransItem.HiddenOnJournal = Not (bUsedPoints)
                    objTransItem.AddToSubTotal = False
                    objTransItem.PriceLevel = Me.PriceLevel
                    objTransItem.CardNoUsed = objCard.CardNo
                    objTransItem.SchemeNoUsed = objCard.m_lSchemeNo
                    objTransItem.CustomerNo = objCard.m_lCustomerNo
                    objTransItem.OffLine = objCard.m_bOffLine
                    objTransItem.OffLineSchemeType = objCard.m_bOffLineSchemeType
                    objTransItem.CardPointsGained = lAwardedPoints
                    objTransItem.CardCashGained = dAwardedCash
                    ' szGivexReplyData is copied onto every statement line as it stands.
                    objTransItem.GivexReplyData = szGivexReplyData
                    objTransItem.MajorGroup = objCard.m_eLoyaltySchemeType
                    objTransItem.LongData1 = objCard.m_lCustomerNo
                    If (Me.SeatingArea > 0) Then
                        objTransItem.SeatingArea = Me.SeatingArea
                    Else
                        objTransItem.SeatingArea = objThisEcr.DefaultSeatArea
                    End If
                    If (bHideOnJournal = True) Then
                        objTransItem.HiddenOnJournal = True
                    End If
                    Call PushSales(objSalesBroadcast, objCCTV, objTransItem, 1, False, Me.WastageFlags.IsWastage)
                    Call AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, Nothing, Nothing)
                End If
                ' Runs after pass 2 whether or not a used line was added. With 10 opening points,
                ' 3 used and 2 reward points used, the lines read Opening 10, Points Used 3,
                ' Reward Points Used 2, and so on. The reward line is always points-formatted.
                If (iCount = 2) AndAlso (objCard IsNot Nothing) AndAlso (objCard.m_lRewardUsedPoints <> 0) Then
                    Dim objRewardItem As New cTransItem
                    objRewardItem.FormatValueAsLong = True
                    objRewardItem.CurrencySymbol = String.Empty
                    objRewardItem.SetEcrDetails(objThisEcr)
                    objRewardItem.LineType = cTransItem.eLineTypes.eLoyaltyNewBalance
                    objRewardItem.Offset = objCard.m_lCustomerNo
                    objRewardItem.QuantityColoumHidden = True
                    objRewardItem.Description = "Reward Points Used"
                    objRewardItem.Quantity = 1
                    objRewardItem.StockQuantity = 1
                    objRewardItem.TotalValue = objCard.m_lRewardUsedPoints
                    ' SalesGroup 5 marks this line apart from the four statement passes.
                    objRewardItem.SalesGroup = 5
                    ' Unlike the other lines, the selling clerk here is set straight from
                    ' objClerk.ClerkID, not from GetClerkSoldItem.
                    objRewardItem.ClerkSoldItem = objClerk.ClerkID
                    objRewardItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
                    objRewardItem.LineSalesType = Me.GetLineSalesType
                    objRewardItem.AllowErrorCorrect = False
                    objRewardItem.HiddenOnJournal = Not (bUsedPoints)
                    objRewardItem.AddToSubTotal = False
                    objRewardItem.PriceLevel = Me.PriceLevel
                    objRewardItem.CardNoUsed = objCard.CardNo
                    objRewardItem.SchemeNoUsed = objCard.m_lSchemeNo
                    objRewardItem.CustomerNo = objCard.m_lCustomerNo
                    objRewardItem.OffLine = objCard.m_bOffLine
                    objRewardItem.OffLineSchemeType = objCard.m_bOffLineSchemeType
                    objRewardItem.GivexReplyData = szGivexReplyData
                    objRewardItem.MajorGroup = objCard.m_eLoyaltySchemeType
                    objRewardItem.LongData1 = objCard.m_lCustomerNo
                    If (Me.SeatingArea > 0) Then
                        objRewardItem.SeatingArea = Me.SeatingArea
                    Else
                        objRewardItem.SeatingArea = objThisEcr.DefaultSeatArea
                    End If
                    ' This line's final journal visibility follows bHideOnJournal alone, replacing
                    ' the bUsedPoints-based value set above.
                    objRewardItem.HiddenOnJournal = bHideOnJournal
                    Call PushSales(objSalesBroadcast, objCCTV, objRewardItem, 1, False, Me.WastageFlags.IsWastage)
                    Call AddItemToCollection(objRewardItem.Quantity, objRewardItem.StockQuantity, objRewardItem.TotalValueIgnoreComps, objRewardItem, String.Empty, True, True, objJournal, Nothing, Nothing)
                End If
                ' After the awarded pass, each non-Nothing bonus reward record is added through
                ' AddLoyaltyBonusItem, so bonus lines sit between the awarded and new balance
                ' lines. Their hide flag comes from the global NoLoyaltyStatementOnJournal option,
                ' not from bHideOnJournal.
                If (iCount = 3) AndAlso (arrBonusRet IsNot Nothing) Then
                    For Each objReward As cLoyaltyBonusOffer.cLoyaltyBonusRewardRec In arrBonusRet
                        If (objReward IsNot Nothing) Then
                            Call Me.AddLoyaltyBonusItem(objJournal, szCurrencySymbol, objClerk, objThisEcr, objRearForm, objRearDisplay, _
                                                cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.NoLoyaltyStatementOnJournal), _
                                                objSalesBroadcast, objCCTV, objReward.m_lBonusOffset, _
                                                objReward.m_szDescription, _
                                                objReward.m_lBonusPoints, objReward.m_dCashValue, objReward.m_dBaseCashValue)
                        End If
                    Next
                End If
            Next
        End If
        Return objTransItem
    End Function

    ''' <summary>
    ''' Builds a points statement from an existing card line, objGivexCard, in four passes: opening,
    ''' points used, points awarded and new balance. Zero opening, used or awarded figures are
    ''' skipped. The new balance is always shown, so the returned fourth-pass line is always added.
    ''' </summary>
    Public Function AddGivexNewBalance(ByVal objJournal As CustomJournal, _
                                            ByVal szCurrencySymbol As String, _
                                            ByVal objClerk As cClerkRec, _
                                            ByVal objThisEcr As cECRRec, _
                                            ByRef objRearForm As frmRearScreen, _
                                            ByVal objRearDisplay As cRearDisplay, _
                                            ByVal bHideOnJournal As Boolean, _
                                            ByVal objSalesBroadcast As cSalesBroadcast, _
                                            ByVal objCCTV As cCCTVDevice, _
                                            ByVal szGivexReplyData As String, _
                                            ByVal objGivexCard As cTransItem) As cTransItem
        ' Same clear, pickup-marker and refresh preamble as the other Add methods.
        Call ClearJournalProc(objJournal, objRearForm)
        If (m_bWritePickupMarker = True) Then
            Call AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If (m_bRefreshJournalOnNextKey = True) Then
            Call FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        Dim objTransItem As cTransItem = Nothing
        Dim iCount As Integer
        Dim szLineDesc As String = String.Empty
        Dim dValue As Double = 0
        For iCount = 1 To 4
            ' Reset on each pass, so only the awarded line carries CardPointsGained and
            ' CardCashGained.
            Dim dAwardedCash As Double = 0
            Dim lAwardedPoints As Long = 0
            szLineDesc = String.Empty
            objTransItem = New cTransItem
            objTransItem.SetEcrDetails(objThisEcr)
            objTransItem.LineType = cTransItem.eLineTypes.eGivexNewBalance
            objTransItem.QuantityColoumHidden = True
            ' Every line here is formatted as a whole number with no currency symbol, whatever the
            ' scheme.
            objTransItem.FormatValueAsLong = True
            objTransItem.CurrencySymbol = String.Empty
            Select Case iCount
                Case 1
                    ' A zero opening balance produces no opening line, though it still counts as
                    ' zero in the new balance sum.
                    If (objGivexCard.OpeningBalance = 0) Then
                        szLineDesc = String.Empty
                    Else
                        szLineDesc = "Opening Balance"
                        dValue = objGivexCard.OpeningBalance
                    End If
                Case 2
                    If (objGivexCard.CardPointsUsed = 0) Then
                    Else
                        szLineDesc = "Points Used"
                        dValue = objGivexCard.CardPointsUsed
                    End If
                Case 3
                    If (objGivexCard.CardPointsGained = 0) Then
                    Else
                        szLineDesc = "Points Awarded"
                        dValue = objGivexCard.CardPointsGained
                        dAwardedCash = objGivexCard.CardCashGained
                        lAwardedPoints = objGivexCard.CardPointsGained
                    End If
                Case 4
                    szLineDesc = "New Balance"
                    ' The new balance is computed, not read from the card. Opening 100, gained 25
                    ' and used 40 gives 100 + 25 - 40 = 85.
                    dValue = objGivexCard.OpeningBalance + objGivexCard.CardPointsGained - objGivexCard.CardPointsUsed
            End Select
            If (szLineDesc.Length > 0) Then
                objTransItem.Description = szLineDesc
                objTransItem.Quantity = 1
                objTransItem.StockQuantity = 1
                objTransItem.TotalValue = dValue
                objTransItem.SalesGroup = iCount
                objTransItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
                objTransItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
                objTransItem.LineSalesType = Me.GetLineSalesType
                objTransItem.AllowErrorCorrect = False
                ' These lines start visible regardless of card activity. Only bHideOnJournal can
                ' hide them.
                objTransItem.HiddenOnJournal = False
                objTransItem.AddToSubTotal = False
                objTransItem.PriceLevel = Me.PriceLevel
                ' The card number is copied from the supplied line. MajorGroup is fixed at 0
                ' because no loyalty scheme type is involved.
                objTransItem.CardNoUsed = objGivexCard.CardNoUsed
                objTransItem.CardPointsGained = lAwardedPoints
                objTransItem.CardCashGained = dAwardedCash
                objTransItem.GivexReplyData = szGivexReplyData
                objTransItem.MajorGroup = 0

                If (Me.SeatingArea > 0) Then
                    objTransItem.SeatingArea = Me.SeatingArea
                Else
                    objTransItem.SeatingArea = objThisEcr.DefaultSeatArea
                End If
                If (bHideOnJournal = True) Then
                    objTransItem.HiddenOnJournal = True
                End If
                Call PushSales(objSalesBroadcast, objCCTV, objTransItem, 1, False, Me.WastageFlags.IsWastage)
                Call AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, String.Empty, True, True, objJournal, Nothing, Nothing)
            End If
        Next
        Return objTransItem
    End Function

    ''' <summary>
    ''' Created on first read and reused afterwards, so callers never receive Nothing.
    ''' </summary>
    Public ReadOnly Property ActiveCondiment() As cActiveCondiment
        Get
            If (m_objActiveCondiment Is Nothing) Then
                m_objActiveCondiment = New cActiveCondiment
            End If
            Return m_objActiveCondiment
        End Get
    End Property


    ''' <summary>
    ''' Writes every uncorrected PLU line to one report file per interval, named
    ''' IntervalDrinks_&lt;interval&gt;.rpt under szAppPath. It returns True when the work is
    ''' skipped or completes. It returns False only when a file cannot be opened, and files for
    ''' earlier intervals stay written.
    ''' </summary>
    Public Function RecordIntervalDrinksTotals(ByVal objClerk As EposDatabase.cClerkRec, _
                                               ByVal szAppPath As String) As Boolean

        'writes all drinks that have been made this interval to a file
        Dim objFile As StreamWriter = Nothing
        Dim szFilename As String = szAppPath & "IntervalDrinks.rpt"
        Dim objStr As New System.Text.StringBuilder("")

        ' Engineer tracks, wastage transactions and training or engineer clerks write nothing but
        ' still report success. A Nothing clerk is not a reason to skip.
        If (EngineerTrack = True) Then
            Return True
        End If

        If (Me.WastageFlags.IsWastage = True) Then
            Return True
        End If

        If (objClerk IsNot Nothing) Then
            If (objClerk.TrainingClerk = True) Then
                Return True
            End If
            If (objClerk.EngineerClerk = True) Then
                Return True
            End If
        End If

        If (m_collTransactions IsNot Nothing) Then
            If (m_collTransactions.Items() IsNot Nothing) Then

                'build list of Intervals used
                Dim collInt As New ArrayList
                Dim lThisInterval As Long = 0
                Dim iIndex As Integer
                ' The first pass collects the distinct interval numbers, so each interval's file
                ' is handled in one later pass.
                For Each objTransItems As EposDatabase.cTransactionItems In m_collTransactions.Items()
                    For Each objTransItem As EposDatabase.cTransItem In objTransItems.Items.Items()
                        If (objTransItem IsNot Nothing) Then
                            ' Lines with an interval of zero or less are never collected, so they
                            ' are never written to any file.
                            If (objTransItem.IntervalNumber > 0) Then
                                ' Contains keeps each interval in the list only once.
                                If (collInt.Contains(objTransItem.IntervalNumber) = False) Then
                                    collInt.Add(objTransItem.IntervalNumber)
                                End If
                            End If
                        End If
                    Next
                Next

                If (collInt.Count > 0) Then
                    For iIndex = 0 To collInt.Count - 1

                        lThisInterval = collInt(iIndex)

                        'map interval number to filename
                        szFilename = szAppPath & "IntervalDrinks_" & lThisInterval & ".rpt"

                        'loop through and add all PLUs of this interval
                        For Each objTransItems As EposDatabase.cTransactionItems In m_collTransactions.Items()
                            For Each objTransItem As EposDatabase.cTransItem In objTransItems.Items.Items()
                                If (objTransItem IsNot Nothing) Then
                                    ' Only lines that are still live (not error-corrected) and of
                                    ' type ePLU are written, and only under their own interval.
                                    If (objTransItem.ErrorCorrected = False) Then
                                        If (objTransItem.LineType = EposDatabase.cTransItem.eLineTypes.ePLU) Then
                                            If (objTransItem.IntervalNumber = lThisInterval) Then
                                                ' The file is opened only when the first matching
                                                ' line is found, so an interval whose lines are all
                                                ' error-corrected or not PLU gets no file.
                                                If (objFile Is Nothing) Then
                                                    objFile = cUtilities.OpenStreamWriter(szFilename, True, False)
                                                    ' A failed open stops the whole method with False,
                                                    ' and later intervals are not written.
                                                    If (objFile Is Nothing) Then
                                                        Return False
                                                    End If
                                                End If
                                                ' The builder is emptied for each record. Every
                                                ' field is followed by character code 31, including
                                                ' the last one.
                                                objStr.Length = 0
                                                ' An example record: offset 1205, modifier 0, a
                                                ' MainPlu present, quantity 2, "Lager", sales group
                                                ' 3 and no condiments. With ~ standing for character
                                                ' 31, this is written as 1205~0~1~2~Lager~3~0~.
                                                objStr.Append(objTransItem.Offset & Chr(31))
                                                objStr.Append(objTransItem.ModifierNo & Chr(31))
                                                If (objTransItem.MainPlu Is Nothing) Then
                                                    'modifier
                                                    objStr.Append("0" & Chr(31))
                                                Else
                                                    ' A 1 marks a line that has a MainPlu.
                                                    objStr.Append("1" & Chr(31))
                                                End If
                                                objStr.Append(objTransItem.Quantity & Chr(31))
                                                objStr.Append(objTransItem.Description & Chr(31))
                                                objStr.Append(objTransItem.SalesGroup & Chr(31))
                                                ' The last field is 1 when the line has condiments
                                                ' and 0 when it has none.
                                                If (objTransItem.HasCondiments = True) Then
                                                    objStr.Append("1" & Chr(31))
                                                Else
                                                    objStr.Append("0" & Chr(31))
                                                End If
                                                ' Write errors are swallowed, so a failed write
                                                ' loses only that record and the method can still
                                                ' return True.
                                                Try
                                                    objFile.WriteLine(objStr)
                                                Catch ex As Exception
                                                End Try
                                            End If    'Interval
                                        End If   'PLU
                                    End If 'Error Corrected
                                End If  'TI isn t nothing
                            Next
                        Next
                        ' Runs once for each interval, after all lines for that interval have been
                        ' scanned.
                        Call cUtilities.CloseStreamWriter(objFile)
                    Next
                End If

            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Created on first read and reused afterwards, so callers never receive Nothing.
    ''' </summary>
    Public ReadOnly Property CurrentModifier() As cCurrentModifier
        Get
            If (m_objCurrentMod Is Nothing) Then
                m_objCurrentMod = New cCurrentModifier
            End If
            Return m_objCurrentMod
        End Get
    End Property

    ''' <summary>
    ''' A prefix that was never set comes back as an empty string, so callers can test Length
    ''' without a Nothing check.
    ''' </summary>
    Public ReadOnly Property CurrentPreFix() As String
        Get
            If (m_szCurrentPreFix Is Nothing) Then
                Return String.Empty
            Else
                Return m_szCurrentPreFix
            End If
        End Get
    End Property

    ''' <summary>
    ''' A suffix that was never set comes back as an empty string, so callers can test Length
    ''' without a Nothing check.
    ''' </summary>
    Public ReadOnly Property CurrentSuffix() As String
        Get
            If (m_szCurrentSuffix Is Nothing) Then
                Return String.Empty
            Else
                Return m_szCurrentSuffix
            End If
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Stores the prefix returned by CurrentPreFix and, when a journal is given, also shows it as
    ''' the journal message. Passing Nothing for the journal only stores it.
    ''' </summary>
    Public Sub SetPreFix(ByVal objJournal As CustomJournal, ByVal szPrefix As String)
        m_szCurrentPreFix = szPrefix
        If (objJournal Is Nothing = False) Then
            objJournal.Message(False) = szPrefix
        End If
    End Sub

    ''' <summary>
    ''' Adds a zero-value "NO SALE" line that records the drawer-open setting, the manager override
    ''' clerk and the reason code. The line is returned.
    ''' </summary>
    Public Function AddNoSale(ByVal objJournal As CustomJournal, _
                              ByVal szCurrencySymbol As String, _
                              ByVal objClerk As cClerkRec, _
                              ByVal objThisEcr As cECRRec, _
                              ByRef objRearForm As frmRearScreen, _
                              ByVal objRearDisplay As cRearDisplay, _
                              ByVal objSalesBroadcast As cSalesBroadcast, _
                              ByVal objCCTV As cCCTVDevice, _
                              ByVal iOpensDrawer As Integer, _
                              ByVal lClerkManagerOverride As Long, _
                              ByVal lReasonCode As Long) As cTransItem
        ' Same clear, pickup-marker and refresh preamble as the loyalty lines, so a pending marker
        ' lands before the no-sale line.
        Call ClearJournalProc(objJournal, objRearForm)
        If (m_bWritePickupMarker = True) Then
            Call AddTrackPickupMarker(objJournal, szCurrencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If
        If (m_bRefreshJournalOnNextKey = True) Then
            Call FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If
        Dim objNewTransItem As New cTransItem
        objNewTransItem.SetEcrDetails(objThisEcr)
        objNewTransItem.LineType = cTransItem.eLineTypes.eNoSale
        objNewTransItem.Offset = 0
        objNewTransItem.TotalValue = 0
        objNewTransItem.Description = "NO SALE"
        objNewTransItem.Quantity = 1
        objNewTransItem.StockQuantity = 1
        objNewTransItem.ReasonCode = lReasonCode
        objNewTransItem.ItemPrice = 0
        objNewTransItem.ClerkManagerOverride = lClerkManagerOverride
        objNewTransItem.PriceLevel = Me.PriceLevel
        objNewTransItem.SalesGroup = 0
        ' Unlike the loyalty lines, this records the current seat number and sets no seating area.
        objNewTransItem.SeatNo = Me.CurrentSeatNo
        objNewTransItem.PrinterGroup = 0
        objNewTransItem.OpensDrawer = iOpensDrawer
        objNewTransItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)

        objNewTransItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
        ' The sales type is fixed to eNoSale instead of using GetLineSalesType, and both the
        ' quantity and value columns are hidden.
        objNewTransItem.LineSalesType = cTransItem.eLineSaleType.eNoSale
        objNewTransItem.AllowErrorCorrect = False
        objNewTransItem.QuantityColoumHidden = True
        objNewTransItem.ValueColoumHidden = True
        ' Broadcast with a count of 0, where the loyalty lines use 1. Unlike them, it is added
        ' with the rear form and rear display, so those receive the line too.
        Call PushSales(objSalesBroadcast, objCCTV, objNewTransItem, 0, False, Me.WastageFlags.IsWastage)
        Call AddItemToCollection(objNewTransItem.Quantity, objNewTransItem.StockQuantity, objNewTransItem.TotalValueIgnoreComps, objNewTransItem, String.Empty, True, True, objJournal, objRearForm, objRearDisplay)
        Return objNewTransItem
    End Function

    ''' <summary>
    ''' Formats minutes as text. Under 60 gives "45 Mins", and any value below 60, including
    ''' negatives, takes that path. Exactly 60 gives "1 Hour". Anything above 60 gives unrounded
    ''' fractional hours, so 90 gives "1.5 Hours" and 100 gives a long recurring decimal.
    ''' </summary>
    Public Function HoursMinsDesc(ByVal iMins As Integer) As String
        Dim dHours As Double
        Dim szText As String

        If (iMins < 60) Then
            Return iMins & " Mins"
        End If
        ' The division gives a Double, so a result such as 75 minutes becomes 1.25. The digits
        ' follow the current culture's number format when joined to the text.
        dHours = iMins / 60
        If (dHours <= 1) Then
            szText = dHours & " Hour"
        Else
            szText = dHours & " Hours"
        End If
        Return szText
    End Function

#End Region

End Class
