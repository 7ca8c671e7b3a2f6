' Extends cTransaction with adjustment queries, adjustment-basket tagging, track clearing, journal
' rebuilding and checks for compulsory covers and bill numbers. The adjustment queries and
' NeedCovers can scan either every held transaction in m_collTransactions or only the active
' TransItems. AddToBasket, CompulsoryBills and the journal fills work on the active lines, though
' NeedCovers always scans every held transaction. Each journal fill follows one order: suspend
' updates, set m_bClearJournal True and call ClearJournalProc, add lines through AddToJournal, set
' m_bClearJournal False, call RECalcSubtotal, scroll, mirror to the rear screen, then resume
' updates. CurrentSeatNo and m_CollSeats decide which seat layout the fills produce.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Runtime
Imports Timeout
Imports CustomControl
Imports EposDatabase.cGlobals
Imports System.Reflection
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports EposDatabase.cNewServer

Partial Public Class cTransaction


    ''' <summary>
    ''' Returns True at the first adjustment line that is not error-corrected and whose Offset
    ''' equals lAdjustmentNo. When bCurrentTransactionOnly is False, it checks every line of every
    ''' transaction in m_collTransactions. Otherwise it checks only TransItems. Nothing items are
    ''' skipped, and a missing or empty collection gives False. Example: lines with Offset 5
    ''' (error-corrected) and Offset 7 give False for 5 and True for 7.
    ''' </summary>
    Public Function AdjustmentTriggered(ByVal lAdjustmentNo As Long, ByVal bCurrentTransactionOnly As Boolean) As Boolean

        If bCurrentTransactionOnly = False Then
            If Me.m_collTransactions Is Nothing = False AndAlso Me.m_collTransactions.Items Is Nothing = False Then
                For Each objTran As cTransactionItems In Me.m_collTransactions.Items
                    For Each objItem As cTransItem In objTran.Items.Items
                        If objItem Is Nothing = False Then
                            If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                ' A line flagged ErrorCorrected is passed over, so a corrected
                                ' adjustment no longer counts as triggered.
                                If objItem.ErrorCorrected = False Then
                                    If objItem.Offset = lAdjustmentNo Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Else
            ' The current-transaction branch applies the same three tests to TransItems alone.
            If Me.TransItems Is Nothing = False AndAlso Me.TransItems.Items Is Nothing = False Then
                For Each objItem As cTransItem In Me.TransItems.Items
                    If objItem Is Nothing = False Then
                        If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                            If objItem.ErrorCorrected = False Then
                                If objItem.Offset = lAdjustmentNo Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns True when a live adjustment with a different number carries
    ''' NotToBeUsedWithOtherAdjustments. The scope rules are the same as AdjustmentTriggered.
    ''' Example: a live adjustment 3 flagged exclusive gives True when asking about 4, and False
    ''' when asking about 3, because the adjustment's own number is excluded.
    ''' </summary>
    Public Function OtherUniqueAdjustmentsUsed(ByVal lAdjustmentNo As Long, ByVal bCurrentTransactionOnly As Boolean) As Boolean


        If bCurrentTransactionOnly = False Then
            If Me.m_collTransactions Is Nothing = False AndAlso Me.m_collTransactions.Items Is Nothing = False Then
                For Each objTran As cTransactionItems In Me.m_collTransactions.Items
                    For Each objItem As cTransItem In objTran.Items.Items
                        If objItem Is Nothing = False Then
                            If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                If objItem.ErrorCorrected = False Then
                                    ' Both conditions must hold, so an exclusive line with the
                                    ' same number, or a non-exclusive line with another number,
                                    ' does not count.
                                    If objItem.Offset <> lAdjustmentNo AndAlso objItem.NotToBeUsedWithOtherAdjustments = True Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Else
            If Me.TransItems Is Nothing = False AndAlso Me.TransItems.Items Is Nothing = False Then
                For Each objItem As cTransItem In Me.TransItems.Items
                    If objItem Is Nothing = False Then
                        If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                            If objItem.ErrorCorrected = False Then
                                If objItem.Offset <> lAdjustmentNo AndAlso objItem.NotToBeUsedWithOtherAdjustments = True Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Same scan as OtherUniqueAdjustmentsUsed without the exclusivity test: any live adjustment
    ''' whose Offset differs from lAdjustmentNo gives True. Example: with only adjustment 4 present,
    ''' asking about 4 gives False and asking about 6 gives True.
    ''' </summary>
    Public Function OtherAdjustmentsUsed(ByVal lAdjustmentNo As Long, ByVal bCurrentTransactionOnly As Boolean) As Boolean


        If bCurrentTransactionOnly = False Then
            If Me.m_collTransactions Is Nothing = False AndAlso Me.m_collTransactions.Items Is Nothing = False Then
                For Each objTran As cTransactionItems In Me.m_collTransactions.Items
                    For Each objItem As cTransItem In objTran.Items.Items
                        If objItem Is Nothing = False Then
                            If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                If objItem.ErrorCorrected = False Then
                                    If objItem.Offset <> lAdjustmentNo Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Else
            If Me.TransItems Is Nothing = False AndAlso Me.TransItems.Items Is Nothing = False Then
                For Each objItem As cTransItem In Me.TransItems.Items
                    If objItem Is Nothing = False Then
                        If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                            If objItem.ErrorCorrected = False Then
                                If objItem.Offset <> lAdjustmentNo Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Like AdjustmentTriggered, but a matching line must also have a non-empty CardNoUsed equal to
    ''' the last loyalty card's CardNo, and a SchemeNoUsed equal to that card's m_lSchemeNo.
    ''' Example: card "A1" in scheme 2 matches a line recorded with "A1" and 2, not one with "A1"
    ''' and 3.
    ''' </summary>
    Public Function AdjustmentTriggeredOnCard(ByVal lAdjustmentNo As Long, ByVal bCurrentTransactionOnly As Boolean) As Boolean


        Dim objLoyaltyCard As cTransactionItems.cLoyaltyInfo

        If bCurrentTransactionOnly = False Then
            If Me.m_collTransactions Is Nothing = False AndAlso Me.m_collTransactions.Items Is Nothing = False Then
                For Each objTran As cTransactionItems In Me.m_collTransactions.Items()

                    ' In the all-transactions branch, each transaction is compared against its own
                    ' last loyalty card, and a transaction with no card is skipped entirely.
                    objLoyaltyCard = objTran.GetLastLoyaltyCard
                    If objLoyaltyCard Is Nothing = False Then
                        For Each objItem As cTransItem In objTran.Items.Items
                            If objItem Is Nothing = False Then
                                If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                    If objItem.ErrorCorrected = False Then
                                        If objItem.Offset = lAdjustmentNo Then
                                            ' Adjustment lines with an empty CardNoUsed never
                                            ' match, so adjustments not tied to a card are ignored
                                            ' by this check.
                                            If objItem.CardNoUsed.Length > 0 Then

                                                If objItem.CardNoUsed = objLoyaltyCard.CardNo Then
                                                    If objItem.SchemeNoUsed = objLoyaltyCard.m_lSchemeNo Then
                                                        Return True
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Else
            If Me.TransItems Is Nothing = False AndAlso Me.TransItems.Items Is Nothing = False Then
                For Each objItem As cTransItem In Me.TransItems.Items
                    If objItem Is Nothing = False Then

                        ' In the current-only branch, the card comes from this transaction and is
                        ' fetched again for each non-Nothing line. When there is no card, no line
                        ' can match and the result is False.
                        objLoyaltyCard = Me.GetLastLoyaltyCard
                        If objLoyaltyCard Is Nothing = False Then
                            If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                If objItem.ErrorCorrected = False Then
                                    If objItem.Offset = lAdjustmentNo Then
                                        If objItem.CardNoUsed.Length > 0 Then

                                            If objItem.CardNoUsed = objLoyaltyCard.CardNo Then
                                                If objItem.SchemeNoUsed = objLoyaltyCard.m_lSchemeNo Then
                                                    Return True
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Only PLU lines are tagged. Each value in the adjustment-group cache is cast to
    ''' cAdjustMentGroupsRec and asked through BelongsToBasket whether the item qualifies, using its
    ''' offset, sales group, major group, modifier, condiment flag and price level. Non-PLU lines, a
    ''' Nothing item or a Nothing cache leave the item untouched.
    ''' </summary>
    Private Sub AddToBasket(ByRef objItem As cTransItem)

        Dim objAdjustMentGroups As cAdjustMentGroups
        Dim objGroup As cAdjustMentGroupsRec
        Dim objCache As Hashtable
        Dim objRecEnum As IDictionaryEnumerator
        Dim objRec As System.Collections.DictionaryEntry
        Dim objEvaluate As cAdjustMentGroupsRec.cIsItemInGroup

        If objItem Is Nothing = False Then
            If objItem.LineType = cTransItem.eLineTypes.ePLU Then

                objAdjustMentGroups = New cAdjustMentGroups
                ' The cache is fetched from a new cAdjustMentGroups on every call.
                objCache = objAdjustMentGroups.GetCache

                If objCache Is Nothing = False Then

                    objRecEnum = objCache.GetEnumerator()
                    Do While objRecEnum.MoveNext

                        If objRecEnum.Current Is Nothing Then
                            objRec = New System.Collections.DictionaryEntry
                        Else
                            objRec = CType(objRecEnum.Current, DictionaryEntry)
                        End If

                        ' Each Value in the hashtable is a cAdjustMentGroupsRec, and the key is
                        ' not used.
                        objGroup = CType(objRec.Value, cAdjustMentGroupsRec)

                        objEvaluate = objGroup.BelongsToBasket(objItem.Offset, objItem.SalesGroup, objItem.MajorGroup, objItem.ModifierNo, objItem.SoldAsCondiment, objItem.PriceLevel)
                        ' The loop does not stop after a match, so AssignBasket is called once for
                        ' every group whose rules accept the item.
                        If objEvaluate.m_bOK Then
                            objItem.AssignBasket(objGroup.AdjustmentGroupNo)
                        End If

                    Loop

                End If

            End If
        End If


    End Sub

    ''' <summary>
    ''' Raw Count of TransItems, with no filtering here by line type or correction state; 0 when
    ''' TransItems is Nothing.
    ''' </summary>
    Public ReadOnly Property TrackLines() As Long
        Get
            If Me.TransItems Is Nothing = False Then
                Return Me.TransItems.Count
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Resets the active track: its lines, loyalty cards, journal items, price levels (to -1),
    ''' age-check value, name, track number, seating area and every web-order field. It then clears
    ''' the journal display through ClearJournalProc. Other held transactions survive unless
    ''' bClearAllTransaction is True.
    ''' </summary>
    Public Sub ClearTrack(ByVal objJournal As CustomJournal, ByVal bClearAllTransaction As Boolean, ByRef objRearForm As frmRearScreen)

        Me.TransItems.Clear()
        Me.m_bClearJournal = True
        ClearAllLoyalty()
        Me.m_collJournalItems.Clear()
        Me.m_iBasePriceLevel = -1
        Me.m_iCurrentPriceLevel = -1
        Me.m_lLastAgeCheck = 0
        Me.TrackName = ""
        Me.m_lTrackNumber = 0
        Me.m_iSeatingArea = 0
        Me.WebOrderText = Nothing
        Me.WebOrderPhone = ""
        Me.WebOrderNo = 0
        Me.WebOrderDisplayNo = ""
        Me.WebOrderName = ""
        ' Date.MinValue marks both collection-time bounds as unset.
        Me.WebOrderCollectionTimeTo = Date.MinValue
        Me.WebOrderCollectionTimeFrom = Date.MinValue

        ' Only when clearing everything is m_collTransactions emptied and the current index
        ' returned to 0.
        If bClearAllTransaction = True Then
            Me.m_collTransactions.Clear()
            Me.m_iCurrentTransaction = 0
        End If

        ' m_bClearJournal is set again right before ClearJournalProc, so it is True at that call
        ' whatever the intervening calls did.
        Me.m_bClearJournal = True
        ClearJournalProc(objJournal, objRearForm)

    End Sub

    ''' <summary>
    ''' Rebuilds the journal for one seat. It adds a header holding the name of the seat at
    ''' CurrentSeatNo, then every non-Nothing line whose SeatNo equals iSeatNo. The journal's seat
    ''' is set to iSeatNo before the subtotal is recalculated and the rear screen is refreshed. The
    ''' header follows CurrentSeatNo while the line filter follows iSeatNo.
    ''' </summary>
    Public Sub FillJournalForSeat(ByVal objJournal As CustomJournal, _
                                  ByVal objThisEcr As cECRRec, _
                                  ByVal iSeatNo As Integer, _
                                  ByVal eItemTypes As eJournalAddTypes, _
                                  ByRef objRearForm As frmRearScreen)

        Dim bShowSeatDetails As Boolean = False

        ' bShowSeatDetails comes from the ECR float flag for this track type. Any other track type
        ' leaves it False, which gives Normal mode below.
        Select Case Me.TrackType
            Case eTrackType.eClerk
                bShowSeatDetails = objThisEcr.Flag1(cECRRec.eFlags1.eClerksFloat)
                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.ClerksFloatLocationOnly) Then
                End If

            Case eTrackType.eTable
                bShowSeatDetails = objThisEcr.Flag1(cECRRec.eFlags1.eTablesFloat)
                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.TablesFloatLocationOnly) Then
                End If
            Case eTrackType.eTab
                bShowSeatDetails = objThisEcr.Flag1(cECRRec.eFlags1.eTabsFloat)
                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.TabsFloatLocationOnly) Then
                End If
        End Select

        Dim objNewItem As cTransItem
        Dim objItem As cTransItem
        Dim objSeatInfo As cSeatInfo

        If objJournal Is Nothing = False Then
            ' Updates stay suspended through the whole rebuild and are resumed only after the rear
            ' screen has been filled.
            objJournal.SuspendUpdate = True

            objJournal.ShowTransactionSelector = False
            objJournal.TransactionName = ""
            Me.m_bClearJournal = True
            ClearJournalProc(objJournal, objRearForm)
            objJournal.Training = Me.TrainingTrack

            ' Engineer mode needs the float flag, LocalMode and EngineerTrack together. With the
            ' flag and LocalMode alone the mode is Local, and every other case is Normal.
            If bShowSeatDetails = True Then
                If Me.LocalMode = True Then
                    If Me.EngineerTrack = True Then
                        objJournal.Mode = CustomControl.CustomJournal.eJournalMode.eEngineerMode
                    Else
                        objJournal.Mode = CustomControl.CustomJournal.eJournalMode.eLocalMode
                    End If
                Else
                    objJournal.Mode = CustomControl.CustomJournal.eJournalMode.eNormal
                End If
            Else
                objJournal.Mode = CustomControl.CustomJournal.eJournalMode.eNormal
            End If


            ' m_CollSeats is created on demand so the Seat lookup below has a collection to work
            ' with.
            If Me.m_CollSeats Is Nothing Then
                Me.m_CollSeats = New cCollection
            End If

            ' Seat returns a seat record for the current seat number; SeatName is read without
            ' a null check.
            objSeatInfo = Me.Seat(Me.CurrentSeatNo)

            ' The header is a text-info line in the default 12-point font, with its value and
            ' quantity columns hidden.
            objNewItem = New cTransItem
            objNewItem.SetEcrDetails(objThisEcr)
            objNewItem.LineType = cTransItem.eLineTypes.eTextInfo
            objNewItem.Description = objSeatInfo.SeatName
            objNewItem.SeatNo = Me.CurrentSeatNo
            objNewItem.FontName = cFonts.DefaultFontName
            objNewItem.FontSize = 12
            objNewItem.ValueColoumHidden = True
            objNewItem.QuantityColoumHidden = True
            AddToJournal(objJournal, objNewItem, True, False, "", Nothing, Nothing, eItemTypes)

            If Me.TransItems Is Nothing = False AndAlso Me.TransItems.Items Is Nothing = False Then
                For Each objItem In Me.TransItems.Items
                    If objItem Is Nothing = False Then
                        If objItem.SeatNo = iSeatNo Then
                            AddToJournal(objJournal, objItem, True, False, "", Nothing, Nothing, eItemTypes)
                        End If
                    End If
                Next
            End If

            If objJournal Is Nothing = False Then
                objJournal.TransactionOffsetNo = Me.Offset
                objJournal.TransactionType = Me.TrackType

                objJournal.SeatNo = Nothing             '  Assigned by RECalcSubtotal anyway
                objJournal.BillNo = Me.BillNo
                objJournal.Covers = Me.Covers(True)

                ' Reassigned after the Nothing reset above, so the journal ends on the requested
                ' seat.
                objJournal.SeatNo = iSeatNo
            End If


            ' The flag goes back to False before RECalcSubtotal, having been True only for the
            ' ClearJournalProc call.
            Me.m_bClearJournal = False
            RECalcSubtotal(objJournal, objRearForm)

            ' ScrollToLast receives True unless the DontAutoSelectLastItemInJournal option is set.
            objJournal.ScrollToLast(cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontAutoSelectLastItemInJournal) = False)
            If objRearForm Is Nothing = False Then
                objRearForm.FillJournal(objJournal)
            End If

            objJournal.SuspendUpdate = False

        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the whole journal in one of three layouts. With seats active and CurrentSeatNo 0,
    ''' it shows each seat's header and lines, then a table header and the unseated lines. With
    ''' CurrentSeatNo above 0, it shows that seat's header and lines. Otherwise it lists every line
    ''' flat after resetting CurrentSeatNo to 0. After that it sets the bill, covers, table seat,
    ''' seating-area label and modifier message, recalculates the subtotal and mirrors to the rear
    ''' screen.
    ''' </summary>
    Public Sub FillJournal(ByVal objJournal As CustomControl.CustomJournal, _
                              ByVal bShowTransSelector As Boolean, _
                              ByVal objThisEcr As cECRRec, _
                              ByVal bDontDoSeatView As Boolean, _
                              ByVal eItemTypes As eJournalAddTypes, _
                              ByRef objRearForm As frmRearScreen)

        Dim bSeatsActive As Boolean
        Dim bShowSeatDetails As Boolean = False


        Select Case Me.TrackType
            Case eTrackType.eClerk
                bShowSeatDetails = objThisEcr.Flag1(cECRRec.eFlags1.eClerksFloat)
                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.ClerksFloatLocationOnly) Then
                End If

            Case eTrackType.eTable
                bShowSeatDetails = objThisEcr.Flag1(cECRRec.eFlags1.eTablesFloat)
                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.TablesFloatLocationOnly) Then
                End If
            Case eTrackType.eTab
                bShowSeatDetails = objThisEcr.Flag1(cECRRec.eFlags1.eTabsFloat)
                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.TabsFloatLocationOnly) Then
                End If
        End Select

        If objJournal Is Nothing = False Then
            objJournal.SuspendUpdate = True

            ' The transaction selector appears only when asked for and more than one transaction
            ' is held. The journal name then shows TrackName; otherwise it is blanked.
            If bShowTransSelector = True Then
                If Me.m_collTransactions.Count > 1 Then
                    objJournal.ShowTransactionSelector = True
                Else
                    objJournal.ShowTransactionSelector = False
                End If
                objJournal.TransactionName = Me.TrackName
            Else
                objJournal.ShowTransactionSelector = False
                objJournal.TransactionName = ""
            End If

            Me.m_bClearJournal = True
            ClearJournalProc(objJournal, objRearForm)
            objJournal.Training = Me.TrainingTrack

            If bShowSeatDetails = True Then
                If Me.LocalMode = True Then
                    If Me.EngineerTrack = True Then
                        objJournal.Mode = CustomControl.CustomJournal.eJournalMode.eEngineerMode
                    Else
                        objJournal.Mode = CustomControl.CustomJournal.eJournalMode.eLocalMode
                    End If
                Else
                    objJournal.Mode = CustomControl.CustomJournal.eJournalMode.eNormal
                End If
            Else
                objJournal.Mode = CustomControl.CustomJournal.eJournalMode.eNormal
            End If

            Dim objItem As cTransItem
            Dim bFirst As Boolean
            Dim objNewItem As cTransItem
            Dim objSeatInfo As cSeatInfo

            bFirst = True

            If Me.m_CollSeats Is Nothing Then
                Me.m_CollSeats = New cCollection
            End If

            ' Seats count as active if any line has SeatNo above 0 or CurrentSeatNo is above 0.
            ' The loop stops at the first seated line.
            For Each objItem In Me.TransItems.Items
                If objItem Is Nothing = False Then
                    If objItem.SeatNo > 0 Then
                        bSeatsActive = True
                        Exit For
                    End If
                End If
            Next

            If Me.CurrentSeatNo > 0 Then
                bSeatsActive = True
            End If

            ' bDontDoSeatView forces the flat layout, which also resets CurrentSeatNo to 0.
            If bDontDoSeatView = True Then
                If bSeatsActive = True Then
                    bSeatsActive = False
                End If
            End If

            ' With seats active, a negative CurrentSeatNo matches neither inner branch, so no
            ' lines are added to the journal.
            If bSeatsActive Then

                '
                '   Loop through and add the seat headers
                '
                If Me.CurrentSeatNo = 0 Then

                    '  Current Seat View: Run :SeatHeader(s) followed by any transactions with that Seat
                    For Each objSeatInfo In Me.m_CollSeats.Items
                        ' Seats numbered 0 or below are skipped. bFirst emits a seat header only
                        ' before that seat's first line, so a seat without lines gets no header.
                        ' Example: with seats 1 and 2 and lines only on seat 2, the journal shows
                        ' seat 2's header and lines, and nothing for seat 1.
                        If objSeatInfo.SeatNo > 0 Then
                            bFirst = True
                            For Each objItem In Me.TransItems.Items
                                If objItem Is Nothing = False Then
                                    If objItem.SeatNo = objSeatInfo.SeatNo Then

                                        If bFirst = True Then
                                            objNewItem = New cTransItem
                                            objNewItem.SetEcrDetails(objThisEcr)
                                            objNewItem.LineType = cTransItem.eLineTypes.eTextInfo
                                            objNewItem.Description = objSeatInfo.SeatName
                                            objNewItem.ValueColoumHidden = True
                                            objNewItem.QuantityColoumHidden = True
                                            ' In this branch CurrentSeatNo is 0, so each seat
                                            ' header carries SeatNo 0 rather than its seat's
                                            ' number.
                                            objNewItem.SeatNo = Me.CurrentSeatNo
                                            objNewItem.FontName = cFonts.DefaultFontName
                                            objNewItem.FontSize = 12
                                            AddToJournal(objJournal, objNewItem, True, False, "", Nothing, Nothing, eItemTypes)
                                            bFirst = False
                                        End If
                                        AddToJournal(objJournal, objItem, True, False, "", Nothing, Nothing, eItemTypes)

                                    End If
                                End If
                            Next
                        End If
                    Next
                    '  Run: Table Header(s) followed by any transactions with No Seat
                    objNewItem = New cTransItem
                    objNewItem.SetEcrDetails(objThisEcr)
                    objNewItem.LineType = cTransItem.eLineTypes.eTextInfo

                    ' The unseated section's header is always added, even when no line has SeatNo
                    ' 0. An empty TrackName falls back to the offset, for example "For Table: 12".
                    If Me.TrackName.Length = 0 Then
                        objNewItem.Description = "For Table: " & Me.Offset
                    Else
                        objNewItem.Description = Me.TrackName
                    End If

                    objNewItem.SeatNo = 0
                    objNewItem.FontName = cFonts.DefaultFontName
                    objNewItem.FontSize = 12
                    objNewItem.ValueColoumHidden = True
                    objNewItem.QuantityColoumHidden = True
                    AddToJournal(objJournal, objNewItem, True, False, "", Nothing, Nothing, eItemTypes)
                    For Each objItem In Me.TransItems.Items
                        If objItem Is Nothing = False Then
                            If objItem.SeatNo = 0 Then
                                AddToJournal(objJournal, objItem, True, False, "", Nothing, Nothing, eItemTypes)
                            End If
                        End If
                    Next

                End If

                '   Seat View not in Current Seat View arrangement
                If Me.CurrentSeatNo > 0 Then
                    ' Single-seat layout: the current seat's header, then only lines whose SeatNo
                    ' equals CurrentSeatNo.
                    objSeatInfo = Me.Seat(Me.CurrentSeatNo)
                    objNewItem = New cTransItem
                    objNewItem.SetEcrDetails(objThisEcr)
                    objNewItem.LineType = cTransItem.eLineTypes.eTextInfo
                    objNewItem.Description = objSeatInfo.SeatName
                    objNewItem.SeatNo = Me.CurrentSeatNo
                    objNewItem.FontName = cFonts.DefaultFontName
                    objNewItem.FontSize = 12
                    objNewItem.ValueColoumHidden = True
                    objNewItem.QuantityColoumHidden = True
                    AddToJournal(objJournal, objNewItem, True, False, "", Nothing, Nothing, eItemTypes)

                    '  Then add Transaction lines matching the current Seat
                    For Each objItem In Me.TransItems.Items
                        If objItem Is Nothing = False Then
                            If objItem.SeatNo = Me.CurrentSeatNo Then
                                AddToJournal(objJournal, objItem, True, False, "", Nothing, Nothing, eItemTypes)
                            End If
                        End If
                    Next


                End If

            Else
                '  Reset seat to 0 (Normal)
                Me.CurrentSeatNo = 0

                ' The flat layout adds every non-Nothing line in collection order, whatever its
                ' SeatNo.
                For Each objItem In Me.TransItems.Items
                    If objItem Is Nothing = False Then
                        AddToJournal(objJournal, objItem, True, False, "", Nothing, Nothing, eItemTypes)
                    End If
                Next

            End If


            If objJournal Is Nothing = False Then
                objJournal.TransactionOffsetNo = Me.Offset
                objJournal.TransactionType = Me.TrackType

                objJournal.SeatNo = Nothing             '  Assigned by RECalcSubtotal anyway
                objJournal.BillNo = Me.BillNo
                objJournal.Covers = Me.Covers(True)
            End If

            ' Only table tracks get a journal seat here: -1, 0 or the positive seat number is
            ' copied. Any other negative value, and every non-table track, keeps the Nothing set
            ' above until RECalcSubtotal.
            If Me.TrackType = eTrackType.eTable Then
                'select the appropriate seat
                If Me.m_iCurrentSeatNo = -1 Then
                    objJournal.SeatNo = -1
                End If
                If Me.m_iCurrentSeatNo = 0 Then
                    objJournal.SeatNo = 0
                End If
                If Me.m_iCurrentSeatNo > 0 Then
                    objJournal.SeatNo = m_iCurrentSeatNo
                End If
            End If

            ' The label is the cached area description, falling back to "Area: " and the number,
            ' for example "Area: 3". It is set only when SeatingArea is above 0.
            If Me.SeatingArea > 0 Then
                Dim objSeatingArea As New cSeatingAreas
                Dim objRec As cSeatingAreasRec = Nothing

                objRec = objSeatingArea.FindCache(Me.SeatingArea)
                If objRec Is Nothing = False Then
                    objJournal.SeatingArea = objRec.Description
                Else
                    objJournal.SeatingArea = "Area: " & Me.SeatingArea
                End If
            End If

            ' The modifier description is shown only when ModifierNo is above 1.
            If Me.CurrentModifier.ModifierNo > 1 Then
                objJournal.Message(False) = Me.CurrentModifier.Description
            End If

            Me.m_bClearJournal = False
            RECalcSubtotal(objJournal, objRearForm)

            objJournal.ScrollToLast(cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontAutoSelectLastItemInJournal) = False)
            If objRearForm Is Nothing = False Then
                objRearForm.FillJournal(objJournal)
            End If

            objJournal.SuspendUpdate = False
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when no covers are recorded (Covers(True) below 1), bCompulsory is True
    ''' and some source demands covers. The sources are checked in order: the seating area, the PLU
    ''' about to be added (its major group, sales group, then the PLU itself), then any live PLU
    ''' line in a held transaction that is not cashed off. The ECR flag eNoCompulsoryCovers turns
    ''' the whole check off. Example: two covers already entered gives False without any lookups.
    ''' </summary>
    Public Function NeedCovers(ByVal bCompulsory As Boolean, ByVal objPluToAdd As cPluRec, ByVal objEcrRec As cECRRec) As Boolean

        Dim objSales As New cSalesGroups
        Dim objMajor As New cMajorGroups
        Dim objSalesRec As cSalesGroupRec
        Dim objMajorRec As cMajorGroupRec

        If objEcrRec.Flag3(cECRRec.eFlags3.eNoCompulsoryCovers) = True Then
            Return False
        End If

        If Me.Covers(True) < 1 Then
            If bCompulsory = True Then

                Dim lSeatingArea As Long

                ' The track's own seating area takes priority. The ECR default is used only when
                ' the track has none, and a result of 0 skips the area check.
                If Me.SeatingArea > 0 Then
                    lSeatingArea = Me.SeatingArea
                Else
                    lSeatingArea = objEcrRec.DefaultSeatArea
                End If

                If lSeatingArea > 0 Then
                    Dim objSeatAreas As New cSeatingAreas
                    Dim objSeatingArea As cSeatingAreasRec = objSeatAreas.FindCache(lSeatingArea)
                    If objSeatingArea Is Nothing = False Then
                        If objSeatingArea.CompulsoryCovers = True Then
                            Return True
                        End If
                    End If
                End If


                '
                '   Check for the current plu
                '
                If objPluToAdd Is Nothing = False Then
                    ' The major group is reached through the sales group record, so if the sales
                    ' group is not cached the major-group check is skipped as well.
                    objSalesRec = objSales.FindCache(objPluToAdd.m_iSalesGroup)

                    If objSalesRec Is Nothing = False Then
                        objMajorRec = objMajor.FindCache(objSalesRec.m_iMajorGroup)

                        If objMajorRec Is Nothing = False Then
                            If objMajorRec.m_bCompulsoryCovers = True Then
                                Return True
                            End If
                        End If
                    End If


                    If objSalesRec Is Nothing = False Then
                        If objSalesRec.m_bCompulsoryCovers = True Then
                            Return True
                        End If
                    End If


                    If objPluToAdd.m_bCompulsoryCovers = True Then
                        Return True
                    End If
                End If

                '
                '   Look at existing items
                '
                If Me.m_collTransactions Is Nothing = False AndAlso Me.m_collTransactions.Items Is Nothing = False Then
                    ' Unlike CompulsoryBills, this scans every held transaction, skipping those
                    ' already cashed off.
                    For Each objTran As cTransactionItems In Me.m_collTransactions.Items
                        If objTran.CashedOff = False Then
                            For Each objItem As cTransItem In objTran.Items.Items
                                If objItem Is Nothing = False Then
                                    If objItem.ErrorCorrected = False Then
                                        If objItem.LineType = cTransItem.eLineTypes.ePLU Then
                                            If objItem.CompulsoryCovers = True Then
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

            End If
        End If


        Return False

    End Function


    ''' <summary>
    ''' Returns False early when the ECR disables compulsory bill numbers, no security record is
    ''' given, or a bill number is already set. It also returns False when the clerk's security does
    ''' not require bills for this track type. Otherwise it returns True if a live PLU line in the
    ''' active transaction, or the PLU about to be added, demands a bill through the PLU, its sales
    ''' group or its major group.
    ''' </summary>
    Public Function CompulsoryBills(ByVal objSecurity As cClerkSecurityRec, ByVal objCurrentPlu As cPluRec, ByVal objThisEcr As cECRRec) As Boolean
        'if the security level requires bills for the track type and a bill number is not set then force a message
        If objThisEcr.Flag3(cECRRec.eFlags3.eNoCompulsoryBillNumbers) = True Then
            Return False
        End If

        If objSecurity Is Nothing Then
            Return False
        End If

        ' A bill number above 0 already satisfies the requirement, so no item checks are made.
        If Me.m_lBillNo > 0 Then
            Return False
        End If

        Dim bCompulsoryBills As Boolean = False

        Select Case Me.TrackType
            Case eTrackType.eClerk
                bCompulsoryBills = objSecurity.m_bCompulsoryBillNo_OnClerks
            Case eTrackType.eTable
                bCompulsoryBills = objSecurity.m_bCompulsoryBillNo_OnTables
            Case eTrackType.eTab
                bCompulsoryBills = objSecurity.m_bCompulsoryBillNo_OnTabs
            ' Track types other than clerk, table and tab never require a bill number.
            Case Else
                bCompulsoryBills = False
        End Select

        If bCompulsoryBills = False Then
            Return False
        End If

        'Need to check the track item has it set
        Dim objSalesGroups As New cSalesGroups
        Dim objSalesGroup As cSalesGroupRec
        Dim objMajor As New cMajorGroups
        Dim objMajorGroup As cMajorGroupRec
        Dim objPluRec As cPluRec
        Dim objPlu As New cPlu

        ' Only the active TransItems are checked. For each live PLU line, the PLU, the line's
        ' stored SalesGroup and its stored MajorGroup are looked up in that order.
        If Me.TransItems Is Nothing = False AndAlso Me.TransItems.Items Is Nothing = False Then
            For Each objItem As cTransItem In Me.TransItems.Items
                If objItem Is Nothing = False Then
                    If objItem.ErrorCorrected = False Then
                        If objItem.LineType = cTransItem.eLineTypes.ePLU Then
                            objPluRec = objPlu.FindCache(objItem.Offset)
                            If objPluRec Is Nothing = False Then
                                If objPluRec.CompulsoryBills = True Then
                                    Return True
                                End If
                            End If
                            objSalesGroup = objSalesGroups.FindCache(objItem.SalesGroup)
                            If objSalesGroup Is Nothing = False Then
                                If objSalesGroup.CompulsoryBills = True Then
                                    Return True
                                End If
                            End If
                            objMajorGroup = objMajor.FindCache(objItem.MajorGroup)
                            If objMajorGroup Is Nothing = False Then
                                If objMajorGroup.CompulsoryBills = True Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        'not set for the items so we could be about to add a new plu

        If objCurrentPlu Is Nothing = False Then

            If objCurrentPlu.CompulsoryBills = True Then
                Return True
            End If

            ' For the new PLU, the major group is taken from its sales group record, so an
            ' uncached sales group also skips the major-group test.
            objSalesGroup = objSalesGroups.FindCache(objCurrentPlu.m_iSalesGroup)
            If objSalesGroup Is Nothing = False Then
                If objSalesGroup.CompulsoryBills = True Then
                    Return True
                End If
                objMajorGroup = objMajor.FindCache(objSalesGroup.m_iMajorGroup)
                If objMajorGroup Is Nothing = False Then
                    If objMajorGroup.CompulsoryBills = True Then
                        Return True
                    End If
                End If

            End If

        End If

        ' Reached when neither the existing lines nor the new PLU demand a bill number.
        Return False

    End Function

End Class
