' Builds the system-generated lines of a transaction: deposit return scheme (DRS) charges, charity
' donation round-ups, covers-entry and linked adjustments, and the track store, track pickup and
' suspend-sale markers. The marker methods share three one-shot flags on the transaction:
' m_bWritePickupMarker, m_bWriteStoreMarker and m_bRefreshJournalOnNextKey. Each flag is cleared
' when it is acted on, so the order in which SetItemsAsSubTotaled, AddSuspendSaleMarker and
' AddTrackStoreMarker run decides which markers get written. DRS lines are rebuilt from grouped
' totals rather than patched, and donation lines are error-corrected and re-entered with their new
' value. CalcOnCoversAdjustments calls TriggerAdjustment, which follows linked adjustment chains
' and merges the per-adjustment results from CheckAdjustment into one cAdjustmentResult.
Imports CustomControl
Imports EposDatabase.FunctionFlags
Imports EposDatabase.Converters
Imports Newtonsoft.Json
Imports System.Web
Imports System.Xml.Serialization


Partial Public Class cTransaction

#Region " Declares "

#Region " Declared Variables "

#End Region


#End Region


    ''' <summary>
    ''' Recalculates the DRS charge lines from the live PLU lines: it groups them by DRSValue,
    ''' removes every existing DRS line, then adds one DRS line per group through AddDRSItem. It
    ''' returns True only when at least one DRS line was added. Wastage transactions, an unknown
    ''' seating area, and areas flagged IgnoreFromDepositReturnScheme return False and leave any
    ''' existing DRS lines untouched.
    ''' </summary>
    Public Function CalcDRSCharges(ByVal objJournal As CustomJournal, _
                                    ByVal objSalesBroadcast As cSalesBroadcast, _
                                    ByVal objCCTVDevice As cCCTVDevice, _
                                    ByRef objCurrentClerk As cClerkRec, _
                                    ByVal objThisEcr As cECRRec, _
                                    ByVal objRearDisplay As cRearDisplay, _
                                    ByRef objRearForm As frmRearScreen, _
                                    ByVal szCurencySymbol As String) As Boolean
        Dim bReturn As Boolean = False
        If WastageFlags.IsWastage = False Then
            Dim xDRSTotals As cTotals
            Dim colDRS As New SortedList
            ' The terminal's default seating area is used unless the transaction has its own area
            ' set above zero.
            Dim lSeatingAreaUsed As Integer = objThisEcr.DefaultSeatArea
            Dim objSeatingAreas As New cSeatingAreas
            If Me.SeatingArea > 0 Then
                lSeatingAreaUsed = Me.SeatingArea
            End If
            ' If the area record is not in the cache, nothing is removed or added and the result
            ' is False.
            Dim xSeatingAreaRec As cSeatingAreasRec = objSeatingAreas.FindCache(lSeatingAreaUsed)
            If xSeatingAreaRec IsNot Nothing Then
                If xSeatingAreaRec.IgnoreFromDepositReturnScheme = False Then
                    If Me.TransItems IsNot Nothing Then
                        If Me.TransItems.Items IsNot Nothing Then
                            For Each xTransItem As cTransItem In Me.TransItems.Items
                                If xTransItem IsNot Nothing Then
                                    ' Error-corrected lines are skipped, so a voided bottle no
                                    ' longer carries a deposit.
                                    If xTransItem.ErrorCorrected = False Then
                                        If xTransItem.LineType = cTransItem.eLineTypes.ePLU Then
                                            If xTransItem.DRSValue > 0 Then
                                                ' DRSValue is the grouping key and also becomes the
                                                ' group's lOffset. Lines sharing it are summed into
                                                ' one cTotals. Example: two lines with DRSValue 5,
                                                ' quantities 2 and 3 and DRSRate 0.20 give one group
                                                ' with dQty 5 and dValue 0.20*2 + 0.20*3 = 1.00.
                                                If colDRS.ContainsKey(xTransItem.DRSValue) Then
                                                    xDRSTotals = colDRS(xTransItem.DRSValue)
                                                Else
                                                    xDRSTotals = New cTotals
                                                    xDRSTotals.lOffset = xTransItem.DRSValue
                                                    colDRS.Add(xTransItem.DRSValue, xDRSTotals)
                                                End If
                                                xDRSTotals.dQty += xTransItem.Quantity
                                                xDRSTotals.dValue += (xTransItem.DRSRate * xTransItem.Quantity)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Old DRS lines are removed even when no PLU line qualifies now, so a sale
                    ' whose deposit items were all corrected ends with no DRS lines. Removal comes
                    ' before adding so the new lines are not counted twice.
                    RemoveDRSITems(objJournal)
                    ' SortedList enumerates in ascending key order, so the DRS lines are added
                    ' sorted by DRSValue.
                    If colDRS.Count > 0 Then
                        Dim nEnumerator As IDictionaryEnumerator = colDRS.GetEnumerator
                        While nEnumerator.MoveNext
                            Dim nItem As DictionaryEntry = nEnumerator.Current
                            xDRSTotals = CType(nItem.Value, EposDatabase.cTotals)
                            Call AddDRSItem(objJournal, szCurencySymbol, objCurrentClerk, objThisEcr, objRearForm, objRearDisplay, objSalesBroadcast, objCCTVDevice, xDRSTotals)
                            bReturn = True
                        End While
                    End If
                End If
            End If
        End If
        Return bReturn
    End Function


    ''' <summary>
    ''' Removes every eDrsItem line, including error-corrected ones. The lines are gathered into a
    ''' separate list first because RemoveItem changes TransItems.Items, and removing from that
    ''' collection inside its own For Each would disturb the enumeration.
    ''' </summary>
    Public Sub RemoveDRSITems(ByVal objJournal As CustomJournal)
        Dim arDRSItems As New ArrayList()
        If Me.TransItems Is Nothing = False Then
            If Me.TransItems.Items Is Nothing = False Then
                For Each xTransItem As cTransItem In Me.TransItems.Items
                    If xTransItem Is Nothing = False Then
                        If xTransItem.LineType = cTransItem.eLineTypes.eDrsItem Then
                            arDRSItems.Add(xTransItem)
                        End If
                    End If
                Next
            End If
        End If

        For Each xItem As cTransItem In arDRSItems
            RemoveItem(objJournal, xItem, True, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the value of each live charity donation line whose IntData1 holds a rounding
    ''' method above zero. If the new value differs from the line's current TotalValue, the line is
    ''' error-corrected, given the new value, re-entered and updated on the journal.
    ''' </summary>
    Public Sub CalcCharityDonations(ByVal objJournal As CustomJournal, _
                                    ByVal objSalesBroadcast As cSalesBroadcast, _
                                    ByVal objCCTVDevice As cCCTVDevice, _
                                    ByRef objCurrentClerk As cClerkRec, _
                                    ByVal objThisEcr As cECRRec)


        ' Candidates are collected first, because the correction calls below change the item
        ' collection being scanned.
        Dim arrCharityDonations As New ArrayList()
        If Me.TransItems Is Nothing = False Then
            If Me.TransItems.Items Is Nothing = False Then
                For Each xTransItem As cTransItem In Me.TransItems.Items
                    If xTransItem Is Nothing = False Then
                        If xTransItem.ErrorCorrected = False Then
                            If xTransItem.LineType = cTransItem.eLineTypes.eEFTCharityDonation Then
                                If xTransItem.IntData1 > 0 Then
                                    arrCharityDonations.Add(xTransItem)
                                End If
                            End If
                        End If

                    End If
                Next
            End If
        End If

        If arrCharityDonations.Count > 0 Then
            For Each xTransItem As cTransItem In arrCharityDonations
                ' IntData1 on a donation line carries the cCharityDonation.eRoundMethod chosen for
                ' it.
                Dim eRoundMethod As EposDatabase.FunctionFlags.cCharityDonation.eRoundMethod

                eRoundMethod = CType(xTransItem.IntData1, EposDatabase.FunctionFlags.cCharityDonation.eRoundMethod)
                ' dValueToUse starts at zero and only the eNextPound branch sets it. Any other
                ' method, or a total that is already zero or negative, sets the donation to 0.
                Dim dValueToUse As Decimal

                If eRoundMethod = FunctionFlags.cCharityDonation.eRoundMethod.eNextPound Then
                    ' GetTotals is called inside the loop, so with several donation lines each one
                    ' sees the total after earlier donations have been updated.
                    Dim objTotals As cGetTotalsResult = Me.GetTotals(False)
                    ' The donation's own value is taken off the amount to pay so the round-up is
                    ' measured against the rest of the sale. Example: 12.30 to pay including a
                    ' 0.50 donation gives dTotals 11.80. If RoundUp(11.80, 0) gives 12, the
                    ' donation becomes 12 - 11.80 = 0.20.
                    Dim dTotals As Decimal = Math.Round(CType(objTotals.m_dTotalToPay, Decimal) - xTransItem.TotalValue, 2)
                    If dTotals > 0 Then
                        dValueToUse = Math.Round(cUtilities.RoundUp(dTotals, 0) - dTotals, 2)
                    End If

                End If


                ' An unchanged value writes nothing, which avoids a correct/re-add pair on every
                ' recalculation.
                If dValueToUse <> xTransItem.TotalValue Then
                    ' The first call sees the line with its old TotalValue and the second with the
                    ' new one. Swapping the order or setting the value earlier would hand both
                    ' calls the same amount.
                    SystemErrorCorrectItem(objCurrentClerk, xTransItem, True, objSalesBroadcast, objCCTVDevice, objThisEcr, objJournal)
                    xTransItem.TotalValue = dValueToUse
                    SystemErrorCorrectItem(objCurrentClerk, xTransItem, False, objSalesBroadcast, objCCTVDevice, objThisEcr, objJournal)
                    If objJournal Is Nothing = False Then
                        objJournal.UpDateTotalValue(xTransItem.Key, xTransItem.TotalValue)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Prepares the transaction for subtotal. It clears the journal, writes any pending pickup
    ''' marker once, refreshes the journal if a refresh is pending, and then flags every line with
    ''' SubTotalPerformed.
    ''' </summary>
    Public Sub SetItemsAsSubTotaled(ByVal objJournal As CustomJournal, ByVal szCurencySymbol As String, ByVal clerkRec As cClerkRec, ByVal objEcr As cECRRec, objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, ByRef objRearForm As frmRearScreen)

        ClearJournalProc(objJournal, objRearForm)

        ' The pickup flag is cleared straight after the marker is written, so a second subtotal
        ' does not add a second pickup marker.
        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurencySymbol, clerkRec, objEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        If Me.TransItems Is Nothing = False Then
            If Me.TransItems.Items Is Nothing = False Then
                For Each xTransItem As cTransItem In Me.TransItems.Items
                    If xTransItem Is Nothing = False Then
                        xTransItem.SubTotalPerformed = True
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Re-applies every adjustment whose apply method is eApplyAtCoversEntry. Lines left from an
    ''' earlier covers entry are removed first, so changing the covers does not stack adjustments.
    ''' It returns True if at least one adjustment came back eNoError; failures of the others are
    ''' not reported.
    ''' </summary>
    Public Function CalcOnCoversAdjustments(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, _
                                          ByVal objJournal As CustomJournal, _
                                          ByVal szCurrSymbol As String, _
                                          ByVal objClerk As cClerkRec, _
                                          ByVal objEcr As cECRRec, _
                                          ByRef objRearForm As frmRearScreen, _
                                          ByVal objRearDisplay As cRearDisplay, _
                                          ByVal objSalesBroadcast As cSalesBroadcast, _
                                          ByVal objCCTV As cCCTVDevice, _
                                          ByVal lClerkManagerOverride As Long, _
                                          ByVal bUnattended As Boolean, _
                                          ByVal lEcrLocation As Long) As Boolean
        Dim objAdjustment As cAdjustmentsItem = Nothing
        Dim bProcessAdjustment As Boolean
        Dim bMediaAllowed As Boolean
        Dim bReturn As Boolean = False
        Dim objAdjustments As New cAdjustments
        RemoveCoversAdjustmentLines(szAppPath, eLog, objJournal, szCurrSymbol, objClerk, objEcr, objSalesBroadcast, objRearForm, objRearDisplay, objCCTV, lClerkManagerOverride)
        ' The cache is a Hashtable, whose enumeration order is not defined, so the order in which
        ' covers adjustments are applied is not fixed.
        Dim nCache As Hashtable = objAdjustments.GetCache
        If nCache Is Nothing = False Then
            Dim nEnumerator As IDictionaryEnumerator = nCache.GetEnumerator
            While nEnumerator.MoveNext
                Dim nItem As DictionaryEntry = nEnumerator.Current
                objAdjustment = CType(nItem.Value, EposDatabase.cAdjustmentsItem)
                If Not objAdjustment Is Nothing Then
                    bProcessAdjustment = False
                    If objAdjustment.m_ApplyMethod = cAdjustmentsItem.eAutoApplyMethod.eApplyAtCoversEntry Then
                        bProcessAdjustment = True
                    End If
                    If bProcessAdjustment = True Then
                        '   Check Media Allowed.
                        bMediaAllowed = True
                        ' A service-charge adjustment is skipped once the service charge has been
                        ' removed from this transaction, so re-entering covers does not bring it
                        ' back.
                        If objAdjustment.m_bServiceCharge = True Then
                            If Me.ServiceChargeRemoved = True Then
                                bMediaAllowed = False
                            End If
                        End If
                        If bMediaAllowed = True Then
                            ' Called as a covers entry (bFromCoverEntry True), not from subtotal
                            ' and not auto-triggered. The -1 trigger limit, no voucher system, no
                            ' loyalty card, scheme, reason, points or discount cap, and bTestItem
                            ' False make this a plain, permanent application.
                            Dim objAdjustmentResult As cAdjustmentResult = TriggerAdjustment(szAppPath, eLog, objJournal, szCurrSymbol, objClerk, objEcr, objAdjustment.m_lAdjustMentNo, _
                                               objRearForm, objRearDisplay, objSalesBroadcast, False, True, False, objCCTV, String.Empty, -1, FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, _
                                               String.Empty, 0, lClerkManagerOverride, bUnattended, False, _
                                               cTransItem.enumAdjustmentRewardType.eNone, lEcrLocation, 0, 0, 0, False)
                            If objAdjustmentResult.ReturnCode = cTransaction.enumErrorStatus.eNoError Then
                                bReturn = True
                            End If
                        End If
                    End If
                End If
            End While
        End If
        Return bReturn
    End Function


    ''' <summary>
    ''' Applies adjustment lAdjustmentNo through CheckAdjustment and returns the outcome. It returns
    ''' an error result if the number is not cached or NoAdjustmentsForMedia is set. When the
    ''' adjustment links to others and the call is not from subtotal, the whole chain is applied.
    ''' When bTestItem is True, the lines and discounts produced are taken back off, so the caller
    ''' gets the result without keeping its effects.
    ''' </summary>
    Public Function TriggerAdjustment(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomJournal, _
                                    ByVal szCurrSymbol As String, _
                                    ByVal objClerk As cClerkRec, _
                                    ByVal objEcr As cECRRec, _
                                    ByVal lAdjustmentNo As Long, _
                                    ByRef objRearForm As frmRearScreen, _
                                    ByVal objRearDisplay As cRearDisplay, _
                                    ByVal objSalesBroadcast As cSalesBroadcast, _
                                    ByVal bFromSubTotal As Boolean, _
                                    ByVal bFromCoverEntry As Boolean, _
                                    ByVal bAutoTriggered As Boolean, _
                                    ByVal objCCTV As cCCTVDevice, _
                                    ByVal szVoucherCode As String, _
                                    ByVal iMaxTriggerTimes As Integer, _
                                    ByVal eVoucherSystem As FunctionFlags.cRedeemWebVoucher.enumVoucherSystem, _
                                    ByVal szLoyCardNo As String, _
                                    ByVal lSchemeNo As Long, _
                                    ByVal lClerkManagerOverride As Long, _
                                    ByVal bUnattended As Boolean, _
                                    ByVal bRedeemVoucherAtEnd As Boolean, _
                                    ByVal eRewardType As cTransItem.enumAdjustmentRewardType, _
                                   ByVal lEcrLocation As Long, _
                                   ByVal lReasonCode As Long, _
                                   ByVal iUsePoints As Integer, _
                                     ByVal dMaxDiscountAllowed As Double, _
                                       ByVal bTestItem As Boolean) As cAdjustmentResult


        ' objReturn starts as a success and is only turned into an error by the checks below or by
        ' CheckAdjustment's result.
        Dim objReturn As New cAdjustmentResult
        Dim bAlreadyTriggeredAdjustment As Boolean = False

        Dim objAdjustments As New cAdjustments
        Dim dMaxDiscountAllowedUsed As Double = 0
        Dim arrAdjustmentReturns As New ArrayList

        objReturn.ReturnCode = enumErrorStatus.eNoError
        objReturn.ErrorText = String.Empty
        objReturn.MsgBoxTitle = String.Empty

        Dim objAdjustment As cAdjustmentsItem = objAdjustments.FindCache(lAdjustmentNo)

        If objAdjustment Is Nothing Then
            objReturn.ReturnCode = enumErrorStatus.eError
            objReturn.ErrorText = "Adjustment " & CType(lAdjustmentNo, String) & " Not Found"
            objReturn.MsgBoxTitle = "Adjustment Error"
        Else
            If objReturn.ReturnCode = enumErrorStatus.eNoError Then
                ' The media restriction returns at once with ErrorText set and MsgBoxTitle left
                ' empty.
                If NoAdjustmentsForMedia = True Then
                    objReturn.ReturnCode = enumErrorStatus.eError
                    objReturn.ErrorText = "Not Allowed Due To Media Resttriction Flag Remove All Adjustments"
                    Return objReturn
                End If
            End If
            ' The cache size bounds the chain walk below. The counter drops once per hop and the
            ' walk stops when it falls below -5, so a chain that links back on itself ends after
            ' at most CacheCount + 6 hops.
            Dim iAdjCacheCount As Integer = objAdjustments.CacheCount
            ' Links are followed only outside subtotal, so from subtotal just the single
            ' adjustment is checked.
            If objAdjustment.m_lLinkedAdjustment > 0 AndAlso bFromSubTotal = False Then
                Dim arrLinkedAdjustments As New ArrayList
                Do While True
                    ' The Contains check keeps each adjustment once, so a chain such as 3 -> 7 ->
                    ' 3 applies 3 and 7 a single time each.
                    If arrLinkedAdjustments.Contains(objAdjustment) = False Then
                        arrLinkedAdjustments.Add(objAdjustment)
                    End If
                    If objAdjustment.m_lLinkedAdjustment < 1 Then
                        Exit Do
                    End If
                    ' A link to a number missing from the cache ends the chain at the last
                    ' adjustment found.
                    objAdjustment = objAdjustments.FindCache(objAdjustment.m_lLinkedAdjustment)
                    If objAdjustment Is Nothing = True Then
                        Exit Do
                    End If
                    iAdjCacheCount -= 1
                    If iAdjCacheCount < -5 Then
                        Exit Do
                    End If
                Loop

                Dim objAllAdjustmentsReturn As New cAdjustmentResult
                Dim iSuccessfulAdjustments As Integer = 0
                For Each xAdjustmentLink As cAdjustmentsItem In arrLinkedAdjustments
                    ' Each linked adjustment is checked in chain order with the same caller
                    ' arguments and the same dMaxDiscountAllowedUsed variable.
                    objReturn = CheckAdjustment(szAppPath, eLog, objJournal, szCurrSymbol, xAdjustmentLink, objClerk, objEcr, bAutoTriggered, objRearForm, objRearDisplay, _
                                           objSalesBroadcast, bFromSubTotal, bFromCoverEntry, bAlreadyTriggeredAdjustment, objCCTV, szVoucherCode, _
                                           iMaxTriggerTimes, eVoucherSystem, szLoyCardNo, lSchemeNo, lClerkManagerOverride, bUnattended, bRedeemVoucherAtEnd, eRewardType, _
                                            lEcrLocation, lReasonCode, iUsePoints, dMaxDiscountAllowed, dMaxDiscountAllowedUsed, bTestItem)
                    arrAdjustmentReturns.Add(objReturn)

                    ' Only the first error is kept in the combined result. Later errors are not
                    ' reported.
                    If objReturn.ReturnCode = enumErrorStatus.eError Then
                        If objAllAdjustmentsReturn.ReturnCode = enumErrorStatus.eNoError Then
                            objAllAdjustmentsReturn.ReturnCode = objReturn.ReturnCode
                            objAllAdjustmentsReturn.ErrorText = objReturn.ErrorText
                            objAllAdjustmentsReturn.MsgBoxTitle = objReturn.MsgBoxTitle
                        End If
                    Else
                        '   Continue on executing other adjustments if one fails
                        iSuccessfulAdjustments += 1
                    End If

                    If objReturn.AdjustmentsTriggered Is Nothing = False Then
                        For Each xNo As Long In objReturn.AdjustmentsTriggered
                            objAllAdjustmentsReturn.AddTriggeredAdjustment(xNo)
                        Next
                    End If

                    If objReturn.AdjustmentLines Is Nothing = False Then
                        If objReturn.AdjustmentLines.Count > 0 Then
                            For Each xTransItem As cTransItem In objReturn.AdjustmentLines
                                objAllAdjustmentsReturn.AddAdjustmentLine(xTransItem)
                            Next
                        End If
                    End If


                    ' After the first link, CheckAdjustment is told an adjustment has already been
                    ' triggered in this call.
                    bAlreadyTriggeredAdjustment = True


                Next
                ' The chain counts as a success if any link succeeded. Example: chain 3 -> 7 where
                ' 3 fails and 7 succeeds returns eNoError with no error text. Only when every link
                ' fails is the first error returned.
                If iSuccessfulAdjustments > 0 Then
                    objReturn.ReturnCode = enumErrorStatus.eNoError
                    objReturn.ErrorText = String.Empty
                    objReturn.MsgBoxTitle = String.Empty
                Else
                    objReturn.ReturnCode = objAllAdjustmentsReturn.ReturnCode
                    objReturn.ErrorText = objAllAdjustmentsReturn.ErrorText
                    objReturn.MsgBoxTitle = objAllAdjustmentsReturn.MsgBoxTitle
                End If

                ' objReturn is the last link's result, so its triggered numbers and lines are
                ' replaced by the merged lists from all links.
                If objReturn.AdjustmentsTriggered Is Nothing = False Then
                    objReturn.AdjustmentsTriggered.Clear()
                End If
                For Each xNo As Long In objAllAdjustmentsReturn.AdjustmentsTriggered
                    objReturn.AddTriggeredAdjustment(xNo)
                Next

                If objReturn.AdjustmentLines Is Nothing = False Then
                    objReturn.AdjustmentLines.Clear()
                End If

                If objAllAdjustmentsReturn.AdjustmentLines Is Nothing = False Then
                    For Each xTransItem As cTransItem In objAllAdjustmentsReturn.AdjustmentLines
                        objReturn.AddAdjustmentLine(xTransItem)
                    Next
                End If

            Else
                objReturn = CheckAdjustment(szAppPath, eLog, objJournal, szCurrSymbol, objAdjustment, objClerk, objEcr, bAutoTriggered, objRearForm, objRearDisplay, _
                                       objSalesBroadcast, bFromSubTotal, bFromCoverEntry, bAlreadyTriggeredAdjustment, objCCTV, szVoucherCode, _
                                       iMaxTriggerTimes, eVoucherSystem, szLoyCardNo, lSchemeNo, lClerkManagerOverride, bUnattended, bRedeemVoucherAtEnd, eRewardType, _
                                        lEcrLocation, lReasonCode, iUsePoints, dMaxDiscountAllowed, dMaxDiscountAllowedUsed, bTestItem)
                arrAdjustmentReturns.Add(objReturn)

                ' In the single-adjustment case its own number is recorded as triggered, alongside
                ' whatever CheckAdjustment recorded.
                objReturn.AddTriggeredAdjustment(objAdjustment.m_lAdjustMentNo)
            End If
            ' Test mode takes back each result's effects. Lines flagged AdjustmentTestItem are
            ' removed from TransItems by key, and every discount recorded in DiscAdded is removed
            ' from its line using that result's SessionGUID.
            If bTestItem = True Then
                For Each xResults As cAdjustmentResult In arrAdjustmentReturns
                    If xResults.AdjustmentLines Is Nothing = False Then
                        ' Keys are gathered first so TransItems is not changed while
                        ' AdjustmentLines is being walked.
                        Dim arrKeys As New ArrayList
                        For Each xAdjustmentTransItem As cTransItem In xResults.AdjustmentLines
                            If xAdjustmentTransItem.AdjustmentTestItem = True Then
                                arrKeys.Add(xAdjustmentTransItem.Key)
                            End If
                        Next
                        If arrKeys.Count > 0 Then
                            For Each xKey As String In arrKeys
                                Me.TransItems.Remove(xKey)
                            Next
                        End If
                    End If
                    If xResults.DiscAdded Is Nothing = False Then
                        For Each xAdjustTotal As cTransItem.cAddAdjustmentTotal In xResults.DiscAdded
                            If xAdjustTotal.m_objTransItem Is Nothing = False Then
                                xAdjustTotal.m_objTransItem.RemoveAdjustment(xResults.SessionGUID, xAdjustTotal)
                            End If
                        Next
                    End If
                Next
            End If
        End If


        Return objReturn

    End Function

    ''' <summary>
    ''' True when any line in any transaction held in m_collTransactions is a track store marker,
    ''' not only lines of this transaction.
    ''' </summary>
    Public ReadOnly Property HasTrackBeenStored() As Boolean
        Get
            If m_collTransactions Is Nothing = False Then
                If m_collTransactions.Items Is Nothing = False Then
                    For Each objTrans As cTransactionItems In m_collTransactions.Items

                        If objTrans Is Nothing = False Then
                            For Each xTransItem As cTransItem In objTrans.Items.Items
                                If xTransItem Is Nothing = False Then
                                    If xTransItem.LineType = cTransItem.eLineTypes.eTrackStoreMarker Then
                                        Return True
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
            Return False
        End Get

    End Property

    ''' <summary>
    ''' Writes a track store marker line only when m_bWriteStoreMarker is armed, and returns the new
    ''' line or Nothing. When there is no clerk the flag stays armed for a later call. An empty
    ''' track, or a pickup marker still pending, clears the flag without writing.
    ''' </summary>
    Public Function AddTrackStoreMarker(ByVal objJournal As CustomJournal, _
                                  ByVal szCurrSymbol As String, _
                                  ByVal objClerk As cClerkRec, _
                                  ByVal objThisEcr As cECRRec, objSalesBroadcast As cSalesBroadcast, _
                                  objCCTV As cCCTVDevice, _
                                  ByRef objRearForm As frmRearScreen) As cTransItem

        If m_bWriteStoreMarker = False Then
            Return Nothing
        End If
        ' The journal is cleared and refreshed before the early checks below, so this happens even
        ' when no marker is written.
        ClearJournalProc(objJournal, objRearForm)


        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        If objClerk Is Nothing Then
            Return Nothing
        End If
        ' A track with no lines and no journal items has nothing to store, so the request is
        ' dropped.
        If Me.TrackLines = 0 AndAlso Me.m_collJournalItems.Count = 0 Then
            Me.m_bWriteStoreMarker = False
            Return Nothing
        End If

        ' A pending pickup with no store in between cancels both markers, so an opened-then-stored
        ' track writes neither.
        If Me.m_bWritePickupMarker = True Then
            Me.m_bWritePickupMarker = False
            Me.m_bWriteStoreMarker = False
            Return Nothing
        End If

        Dim bNewLine As Boolean = False
        ' bNewLine is True only when a last line exists and is not already a store marker. With no
        ' lines at all it stays False.
        Dim xLastLine As cTransItem = Me.LastTransLine
        If xLastLine IsNot Nothing Then
            If xLastLine.LineType <> cTransItem.eLineTypes.eTrackStoreMarker Then
                bNewLine = True
            End If
        End If

        ' The pickup total is read before the marker is added, so the new line does not affect the
        ' value passed to AddItemToCollection.
        Dim lPickupTotal As Decimal = Me.TrackStorePickupTotal


        Dim objNewItem As New cTransItem

        objNewItem.SetEcrDetails(objThisEcr)


        objNewItem.LineType = cTransItem.eLineTypes.eTrackStoreMarker
        objNewItem.Offset = Me.m_lOffset
        ' SalesGroup carries the track type and MajorGroup the bill number on marker lines.
        objNewItem.SalesGroup = CType(Me.m_eTrackType, Integer)
        objNewItem.TotalValue = Me.RECalcSubtotal(Nothing, Nothing)
        objNewItem.AllowErrorCorrect = False
        objNewItem.MajorGroup = CType(Me.m_lBillNo, Integer)

        Dim szDate As String = String.Empty
        Dim dtNow As Date = Date.Now
        ' The description ends in a zero-padded "DD/MM HH:MM" stamp, so 9:07 is written as
        ' "09:07".
        Dim szMin As String = dtNow.Minute.ToString.PadLeft(2, "0")
        Dim szDay As String = dtNow.Day.ToString.PadLeft(2, "0")
        Dim szMonth As String = dtNow.Month.ToString.PadLeft(2, "0")
        Dim szHour As String = dtNow.Hour.ToString.PadLeft(2, "0")


        szDate &= szDay & "/" & szMonth
        szDate &= " " & szHour & ":" & szMin

        objNewItem.Description = objClerk.Description & " " & szDate
        objNewItem.StockQuantity = 0
        objNewItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
        objNewItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
        objNewItem.LineSalesType = Me.GetLineSalesType()
        objNewItem.CIDType = 0
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objNewItem.CurrencySymbol = szCurrSymbol
        End If

        objNewItem.QuantityColoumHidden = True

        objNewItem.PriceLevel = Me.PriceLevel

        ' Quantity holds the store sequence number before it is incremented, so markers are
        ' numbered in the order they are written.
        objNewItem.Quantity = Me.TrackStoreSequence

        objNewItem.BackColour = Color.Blue.ToArgb
        objNewItem.FontColour = Color.Yellow.ToArgb

        ' LongData1 is 1 for a marker written in local mode, and IntData1 records
        ' CreatedOnMasterTerminal.
        If Me.LocalMode = True Then
            objNewItem.LongData1 = 1
        End If
        objNewItem.IntData1 = Me.CreatedOnMasterTerminal

        Me.TrackStoreSequence += 1

        ' The line is pushed to the sales broadcast and CCTV before it enters the item collection,
        ' matching the other marker methods.
        Me.PushSales(objSalesBroadcast, objCCTV, objNewItem, 0, False, Me.WastageFlags.IsWastage)

        Me.AddItemToCollection(objNewItem.Quantity, objNewItem.StockQuantity, lPickupTotal, objNewItem, String.Empty, True, bNewLine, Nothing, Nothing, Nothing)

        ' The flag is cleared only after a successful write, so each arming writes one store
        ' marker at most.
        Me.m_bWriteStoreMarker = False

        Return objNewItem

    End Function

    ''' <summary>
    ''' Builds a pickup marker that describes objTrans (its offset, track type, bill, GUID, subtotal
    ''' and price level) but adds it to this transaction's collection. It arms objTrans to write a
    ''' store marker. Without a transaction or a clerk it returns Nothing and changes nothing.
    ''' </summary>
    Private Function AddTrackPickupMarkerFromTrans(ByVal objTrans As cTransaction, ByVal objJournal As CustomJournal, ByVal szCurencySymbol As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice) As cTransItem
        Dim objNewItem As cTransItem = Nothing
        If objTrans Is Nothing = False Then
            If objClerk Is Nothing = False Then
                ' Arming the store flag on objTrans means its next AddTrackStoreMarker call writes
                ' a store marker.
                objTrans.WriteStoreMarker = True
                Dim lPickupTotal As Decimal = objTrans.TrackStorePickupTotal

                objNewItem = New cTransItem

                objNewItem.SetEcrDetails(objThisEcr)

                objNewItem.LineType = cTransItem.eLineTypes.eTrackPickupMarker
                objNewItem.Offset = objTrans.Offset
                objNewItem.SalesGroup = CType(objTrans.m_eTrackType, Integer)
                objNewItem.TotalValue = objTrans.RECalcSubtotal(Nothing, Nothing)
                objNewItem.AllowErrorCorrect = False
                objNewItem.MajorGroup = CType(objTrans.m_lBillNo, Integer)

                Dim xLastLine As cTransItem = objTrans.LastTransLine
                If xLastLine Is Nothing = False Then
                    ' PrimaryGroup records which terminal sold the track's last line. It is left
                    ' unset when the track has no lines.
                    objNewItem.PrimaryGroup = xLastLine.EcrSoldItem
                End If

                If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
                    objNewItem.CurrencySymbol = szCurencySymbol
                End If

                objNewItem.TransactionGUID = objTrans.TransactionGUID

                objNewItem.BillNo = objTrans.BillNo
                objNewItem.TrackOffset = objTrans.Offset
                objNewItem.TrackType = objTrans.TrackType

                Dim szDate As String = String.Empty
                Dim dtNow As Date = Date.Now
                Dim szMin As String = dtNow.Minute.ToString.PadLeft(2, "0")
                Dim szDay As String = dtNow.Day.ToString.PadLeft(2, "0")
                Dim szMonth As String = dtNow.Month.ToString.PadLeft(2, "0")
                Dim szHour As String = dtNow.Hour.ToString.PadLeft(2, "0")


                szDate &= szDay & "/" & szMonth
                szDate &= " " & szHour & ":" & szMin

                objNewItem.Description = objClerk.Description & " " & szDate
                ' Quantity 0, HiddenOnJournal and AddToSubTotal False keep the pickup marker out
                ' of the visible journal and out of the totals.
                objNewItem.Quantity = 0
                objNewItem.StockQuantity = 0
                ' The clerk, sales mode and sales type come from this transaction's helpers, while
                ' the other fields come from objTrans.
                objNewItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
                objNewItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
                objNewItem.LineSalesType = Me.GetLineSalesType()
                objNewItem.CIDType = 0
                objNewItem.PriceLevel = objTrans.PriceLevel

                objNewItem.BackColour = Color.Blue.ToArgb
                objNewItem.FontColour = Color.Yellow.ToArgb

                objNewItem.HiddenOnJournal = True
                objNewItem.AddToSubTotal = False

                objNewItem.QuantityColoumHidden = True


                Me.PushSales(objSalesBroadcast, objCCTV, objNewItem, 0, False, Me.WastageFlags.IsWastage)

                Me.AddItemToCollection(objNewItem.Quantity, objNewItem.StockQuantity, lPickupTotal, objNewItem, String.Empty, True, False, Nothing, Nothing, Nothing)

            End If
        End If
        Return objNewItem
    End Function

    ''' <summary>
    ''' Marks the sale as suspended by adding a hidden, zero-quantity line that is kept out of the
    ''' subtotal and carries the subtotal value and the manager override. It also arms the store
    ''' marker flag for the next AddTrackStoreMarker call.
    ''' </summary>
    Public Function AddSuspendSaleMarker(ByVal objJournal As CustomJournal, ByVal szCurencySymbol As String, ByVal objClerk As cClerkRec, _
                                      ByVal objThisEcr As cECRRec, _
                                      ByVal objSalesBroadcast As cSalesBroadcast, _
                                      ByVal objCCTV As cCCTVDevice, ByVal lClerkManagerOverride As Long, ByRef objRearForm As frmRearScreen) As cTransItem

        ClearJournalProc(objJournal, objRearForm)


        ' A pending pickup marker is written before the suspend marker so the pickup appears first
        ' in the item order.
        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

        ' This check comes after the journal clear, pickup and refresh, so those still happen when
        ' there is no clerk.
        If objClerk Is Nothing Then
            Return Nothing
        End If
        Dim objNewItem As New cTransItem

        objNewItem.SetEcrDetails(objThisEcr)

        objNewItem.LineType = cTransItem.eLineTypes.eSuspendSaleMarker
        objNewItem.Offset = 0
        objNewItem.SalesGroup = 0
        objNewItem.TotalValue = Me.RECalcSubtotal(Nothing, Nothing)
        objNewItem.AllowErrorCorrect = False
        objNewItem.MajorGroup = CType(0, Integer)
        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.DontShowCurrencySymbolOnItems) = False Then
            objNewItem.CurrencySymbol = szCurencySymbol
        End If

        objNewItem.Description = "** Sale Suspended **"
        objNewItem.Quantity = 0
        objNewItem.StockQuantity = 0
        objNewItem.ClerkSoldItem = Me.GetClerkSoldItem(objClerk)
        objNewItem.LineSalesMode = Me.GetLineSalesMode(objClerk)
        objNewItem.LineSalesType = Me.GetLineSalesType()
        objNewItem.CIDType = 0
        objNewItem.ClerkManagerOverride = lClerkManagerOverride

        objNewItem.HiddenOnJournal = True
        objNewItem.QuantityColoumHidden = True
        objNewItem.AddToSubTotal = False
        objNewItem.PriceLevel = Me.PriceLevel

        ' SuspendedSale is set before PushSales, so the broadcast sees the transaction already
        ' flagged as suspended.
        Me.SuspendedSale = True

        Me.PushSales(objSalesBroadcast, objCCTV, objNewItem, 0, False, Me.WastageFlags.IsWastage)

        ' The value passed is TotalValueIgnoreComps of the new line, where the store and pickup
        ' markers pass the track pickup total.
        Me.AddItemToCollection(objNewItem.Quantity, objNewItem.StockQuantity, objNewItem.TotalValueIgnoreComps, objNewItem, String.Empty, True, False, Nothing, Nothing, Nothing)

        ' The store flag is armed here rather than cleared, so a store marker can follow the
        ' suspend.
        Me.m_bWriteStoreMarker = True

        Return objNewItem

    End Function

End Class
