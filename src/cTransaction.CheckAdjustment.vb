' Evaluates configured adjustments (promotional discounts and rewards) against the open
' transaction and records the resulting adjustment lines. CheckAdjustment is the core. It runs
' restriction, requirement, sale-total and exclusivity checks, then passes repeatedly over the
' adjustment's cached watches. Each pass marks qualifying items under one session GUID and prices
' the discount either per watch or over all marked items together. After the loop it adds a single
' adjustment line for all rewarding passes. The AdjustmentTriggeredTimes overloads and
' PepperAdjustmentTriggeredTimes count earlier applications across every transaction collection in
' m_collTransactions. CheckSchemeAdjustments drives TriggerAdjustment for a loyalty scheme, either
' from the last card's reward list or from every adjustment in the scheme.
Option Strict Off
Option Explicit On

Imports System.IO.Path
Imports System.Web
Imports Newtonsoft

Imports ionic.zip

Imports System.Data.SqlClient
Imports CustomControl
Imports System.IO.Ports
Imports Ini
Imports WisePosSDK

Partial Public Class cTransaction
    '
#Region "ADJUSTMENTS"

    ''' <summary>
    ''' Returns a no-error result unless the sale total breaks the adjustment's MinSubTotal or
    ''' MaxSubTotal bound. A bound of 0 means that side is unchecked. The total is compared by
    ''' magnitude, so refunds are tested like sales. A total exactly equal to a bound passes because
    ''' both tests are strict. If both bounds would fail, the minimum is checked first and its
    ''' message is returned.
    ''' </summary>
    Private Function CheckAdjustmentSaleTotals(ByVal objAdjustment As cAdjustmentsItem, ByVal szCurrSymbol As String) As cAdjustmentResult
        ' The result starts as a clean no-error result with empty text, so callers may check
        ' ReturnCode alone.
        Dim objResult As New cAdjustmentResult
        Dim dSaleTotal As Decimal
        '
        dSaleTotal = SaleTotal(False, False)
        '
        objResult.ReturnCode = enumErrorStatus.eNoError
        objResult.ErrorText = String.Empty
        objResult.MsgBoxTitle = String.Empty
        '
        If dSaleTotal < 0 Then
            ' A negative total, e.g. -12.50 on a refund, becomes 12.50 so the same bounds apply to
            ' refunds.
            dSaleTotal = dSaleTotal * -1
        End If
        '
        If objAdjustment.MinSubTotal <> 0 Then
            ' Example: MinSubTotal 15 and a sale of 12.50 returns eError with the minimum
            ' formatted in szCurrSymbol; a sale of 15.00 passes.
            If dSaleTotal < objAdjustment.MinSubTotal Then
                '
                objResult.ReturnCode = enumErrorStatus.eError
                objResult.ErrorText = "Sub Total Must Be > Than " & FormatVal(szCurrSymbol, objAdjustment.MinSubTotal)
                ' The text from the adjustment's default member called with False forms the
                ' message box title, the same as every other error path in this file.
                objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                Return objResult
                '
            End If
        End If
        '
        If objAdjustment.MaxSubTotal <> 0 Then
            ' Example: MaxSubTotal 100 and a sale of 120 fails; the minimum test has already
            ' passed by this point.
            If dSaleTotal > objAdjustment.MaxSubTotal Then
                '
                objResult.ReturnCode = enumErrorStatus.eError
                objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                objResult.ErrorText = "Sub Total Must Be < Than " & FormatVal(szCurrSymbol, objAdjustment.MaxSubTotal)
                Return objResult
                '
            End If
        End If
        ' Reached only when neither bound rejected the total.
        Return objResult
    End Function
    ''' <summary>
    ''' Sums the Quantity of every adjustment line for this adjustment number across all transaction
    ''' collections, not only the current one. Lines flagged ErrorCorrected and Nothing entries are
    ''' skipped. The result is 0 when there are no collections. Example: two matching lines with
    ''' quantities 1 and 2 give 3.
    ''' </summary>
    Public Function AdjustmentTriggeredTimes(ByVal lAdjustmentNo As Long) As Long
        Dim objTranItems As cTransactionItems
        Dim lTotal As Long
        '
        lTotal = 0
        '
        If Not (m_collTransactions Is Nothing) Then
            If Not (m_collTransactions.Items Is Nothing) Then
                '
                For Each objTranItems In m_collTransactions.Items
                    ' Each collection's items are walked in full; nothing stops early, because
                    ' every matching line adds to the count.
                    For Each objTranItem As cTransItem In objTranItems.Items.Items
                        If Not (objTranItem Is Nothing) Then
                            If objTranItem.ErrorCorrected = False Then
                                If objTranItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                    ' On adjustment lines, Offset is compared with the adjustment
                                    ' number to tie a line to its adjustment.
                                    If objTranItem.Offset = lAdjustmentNo Then
                                        lTotal = lTotal + objTranItem.Quantity
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                '
            End If
        End If
        '
        AdjustmentTriggeredTimes = lTotal
    End Function
    ''' <summary>
    ''' Same count as the single-argument overload, restricted to lines whose VoucherCodeUsed equals
    ''' szVoucherCode. An empty code therefore counts only lines recorded with an empty voucher
    ''' code.
    ''' </summary>
    Public Function AdjustmentTriggeredTimes(ByVal lAdjustmentNo As Long, ByVal szVoucherCode As String) As Long
        Dim objTranItems As cTransactionItems
        Dim lTotal As Long
        '
        lTotal = 0
        '
        If Not (m_collTransactions Is Nothing) Then
            If Not (m_collTransactions.Items Is Nothing) Then
                '
                For Each objTranItems In m_collTransactions.Items
                    For Each objTranItem As cTransItem In objTranItems.Items.Items
                        If Not (objTranItem Is Nothing) Then
                            If objTranItem.ErrorCorrected = False Then
                                If objTranItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                    If objTranItem.Offset = lAdjustmentNo Then
                                        ' Plain string equality, so the voucher code must match
                                        ' exactly as stored on the line.
                                        If objTranItem.VoucherCodeUsed = szVoucherCode Then
                                            lTotal = lTotal + objTranItem.Quantity
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                '
            End If
        End If
        '
        AdjustmentTriggeredTimes = lTotal
    End Function
    ''' <summary>
    ''' Counts like the voucher overload, further restricted to the given voucher system. When
    ''' szUserID is non-empty, only lines with that UserID count. szUserID must not be Nothing,
    ''' because its Length is read for every candidate line.
    ''' </summary>
    Public Function AdjustmentTriggeredTimes(ByVal lAdjustmentNo As Long, ByVal szVoucherCode As String, ByVal eVoucherSystem As FunctionFlags.cRedeemWebVoucher.enumVoucherSystem, ByVal szUserID As String) As Long
        Dim objTranItems As cTransactionItems
        Dim lTotal As Long
        '
        lTotal = 0
        '
        If Not (m_collTransactions Is Nothing) Then
            If Not (m_collTransactions.Items Is Nothing) Then
                '
                For Each objTranItems In m_collTransactions.Items
                    For Each objTranItem As cTransItem In objTranItems.Items.Items
                        If Not (objTranItem Is Nothing) Then
                            If objTranItem.ErrorCorrected = False Then
                                If objTranItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                    If objTranItem.Offset = lAdjustmentNo Then
                                        If objTranItem.VoucherCodeUsed = szVoucherCode Then
                                            If objTranItem.VoucherSystem = eVoucherSystem Then
                                                ' bOK separates the optional user filter from the
                                                ' fixed filters above it.
                                                Dim bOK As Boolean
                                                bOK = False
                                                ' An empty user ID turns the user check off, so
                                                ' lines from any user count.
                                                If szUserID.Length > 0 Then
                                                    If objTranItem.UserID = szUserID Then
                                                        bOK = True
                                                    End If
                                                Else
                                                    'not checking by user
                                                    bOK = True
                                                End If
                                                '
                                                If bOK Then
                                                    ' Quantity, not 1, is added, so a line recording
                                                    ' several applications counts each of them.
                                                    lTotal = lTotal + objTranItem.Quantity
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                '
            End If
        End If
        '
        AdjustmentTriggeredTimes = lTotal
    End Function

#Region "Pepper"

    ''' <summary>
    ''' Adds up CardPointsUsed, not Quantity, on adjustment lines that carry this reward ID and user
    ''' ID. Offset is not checked, so matching depends on the reward ID alone. Example: two matching
    ''' lines using 50 and 25 points return 75. Lines flagged ErrorCorrected are left out.
    ''' </summary>
    Public Function PepperAdjustmentTriggeredTimes(ByVal szPepperRewardID As String, ByVal szUserID As String) As Integer
        Dim objTranItems As cTransactionItems
        Dim iTotal As Integer
        '
        iTotal = 0
        '
        If Not (m_collTransactions Is Nothing) Then
            If Not (m_collTransactions.Items Is Nothing) Then
                '
                For Each objTranItems In m_collTransactions.Items
                    For Each objTranItem As cTransItem In objTranItems.Items.Items
                        If Not (objTranItem Is Nothing) Then
                            If objTranItem.ErrorCorrected = False Then
                                If objTranItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                                    ' Both IDs must match exactly; an empty reward ID matches only
                                    ' lines stored with an empty reward ID.
                                    If objTranItem.PepperRewardID = szPepperRewardID Then
                                        If objTranItem.UserID = szUserID Then
                                            iTotal = iTotal + objTranItem.CardPointsUsed
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                '
            End If
        End If
        '
        PepperAdjustmentTriggeredTimes = iTotal
    End Function

#End Region

    ''' <summary>
    ''' Decides whether an adjustment can apply and, if so, adds it. First come restrictions, the
    ''' watch cache lookup and a repeat loop. Each pass re-checks requirements, marks items per
    ''' watch and prices the discount. Afterwards, if at least one pass rewarded (j &gt; 0), one
    ''' adjustment line is added for i passes with the summed discount and loyalty points.
    ''' dCurrentDiscountTotal and dMaxDiscountAllowed go to the discount routines, which receive the
    ''' running totals.
    ''' </summary>
    Public Function CheckAdjustment(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomJournal, ByVal szCurrSymbol As String, ByVal objAdjustment As cAdjustmentsItem, ByVal objClerk As cClerkRec, ByVal objEcr As cECRRec, ByVal bAutoTriggered As Boolean, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal bFromSubTotal As Boolean, ByVal bFromCoverEntry As Boolean, ByVal bIgnoreNotToBeUsedWithOtherAdjustments As Boolean, ByVal objCCTV As cCCTVDevice, ByVal szVoucherCode As String, ByVal iMaxTriggerTimes As Integer, ByVal eVoucherSystem As FunctionFlags.cRedeemWebVoucher.enumVoucherSystem, ByVal szLoyCardNo As String, ByVal lSchemeNo As Long, ByVal lClerkManagerOverride As Long, ByVal bUnattended As Boolean, ByVal bRedeemVoucherAtEnd As Boolean, ByVal eRewardType As cTransItem.enumAdjustmentRewardType, ByVal lEcrLocation As Long, ByVal lReasonCode As Long, ByVal iUsePoints As Integer, ByVal dMaxDiscountAllowed As Double, ByRef dCurrentDiscountTotal As Double, ByVal bTestItem As Boolean) As cAdjustmentResult
        Dim objResult As New cAdjustmentResult
        '
        If Not (objResult Is Nothing) Then
            Dim objAdjItemMarked As cMarkedRec
            Dim objWatch As cAdjustmentWatchesItem
            Dim i As Integer
            Dim j As Integer
            Dim iTimesFiredReward As Integer
            Dim dDiscTotal As Double
            Dim dLoyPts As Double
            Dim dThisDiscAmount As Double
            Dim dThisDiscLoyPts As Double
            Dim objSelectedItem As cTransItem
            Dim objBestWatch As cAdjustmentWatchesItem
            Dim objResultDisc As cAdjustmentItemResult
            Dim lStartAdjustedQty As Integer
            Dim bLoopAgain As Boolean
            Dim bFirstPass As Boolean
            Dim szMsgError As String
            Dim objAdjustmentWatchCache As cAdjustmentWatchCacheRec
            Dim objRestrictResult As cAdjustmentResult
            '
            objResult.SessionGUID = Guid.NewGuid.ToString
            '
            lStartAdjustedQty = 0
            ' Restriction failures return straight away with the restriction result, before the
            ' watch cache is read or any items are marked. lStartAdjustedQty starts at 0 and is
            ' later added to the pass count i when testing MaxAdjustmentQty.
            objRestrictResult = CheckAdjustmentRestrictions(objEcr, lEcrLocation, objAdjustment, lStartAdjustedQty, bUnattended)
            If objRestrictResult.ReturnCode = enumErrorStatus.eError Then
                CheckAdjustment = objRestrictResult
                Exit Function
                '
            End If
            '
            bLoopAgain = True
            szMsgError = String.Empty
            bFirstPass = True

            ' The watches for this adjustment number come from the shared cache. When none exist,
            ' the Else branch at the end reports "No Adjustment Watches Configured".
            objAdjustmentWatchCache = (New cAdjustmentWatches).FindCache(objAdjustment.m_lAdjustMentNo)
            '
            If Not (objAdjustmentWatchCache Is Nothing) Then
                '
                'check if we are triggering from a selected PLU (when triggering using RRP discount and different RRPs)
                Dim objPLUCache As cTransItem = Nothing
                ' A selected journal line is passed on to Requirementsmet and MarkItems only when
                ' it is a PLU line; any other selection leaves objPLUCache as Nothing.
                If Not (objJournal Is Nothing) Then
                    If Not (objJournal.SelectedItem Is Nothing) Then
                        objPLUCache = CType(TransItems.Item(objJournal.SelectedItem.VisibleKey), cTransItem)
                        If objPLUCache Is Nothing Then
                            'nothing selected (not possible?)
                        Else
                            If objPLUCache.LineType <> cTransItem.eLineTypes.ePLU Then
                                objPLUCache = Nothing
                            End If
                        End If
                    End If
                End If


                ' Each pass runs the checks below and then marks and prices items once per watch.
                ' The loop repeats only while a quantity-based watch sets bLoopAgain and neither
                ' trigger limit has been reached.
                Do
                    szMsgError = String.Empty
                    Dim bHasError As Boolean
                    bHasError = False
                    ' An empty collection from Requirementsmet means the requirements are not met.
                    ' Each failure message is added to ErrorText on a new line.
                    If Requirementsmet(objAdjustment, objPLUCache, szMsgError, False).Count = 0 Then
                        objResult.ReturnCode = enumErrorStatus.eError
                        objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                        If szMsgError.Length > 0 Then
                            objResult.ErrorText = objResult.ErrorText & vbNewLine & szMsgError
                        End If
                        bHasError = True
                    End If
                    If bHasError Then
                        ' On the first pass only, adjustments flagged
                        ' RemoveDifferentPriorityAdjustments get a second chance. The error state
                        ' is cleared and the requirements are checked again with the final
                        ' argument True. The error stands only if that check also fails.
                        If bFirstPass Then
                            If objAdjustment.RemoveDifferentPriorityAdjustments Then
                                bHasError = False
                                szMsgError = String.Empty
                                objResult.ReturnCode = enumErrorStatus.eNoError
                                objResult.ErrorText = String.Empty
                                objResult.MsgBoxTitle = String.Empty
                                'see if we have a match if we only cared about the priority number...
                                If Requirementsmet(objAdjustment, objPLUCache, szMsgError, True).Count = 0 Then
                                    objResult.ReturnCode = enumErrorStatus.eError
                                    objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                                    If szMsgError.Length > 0 Then
                                        objResult.ErrorText = objResult.ErrorText & vbNewLine & szMsgError
                                    End If
                                    bHasError = True
                                End If
                            End If
                        End If
                    End If
                    ' On the first pass this exit ends the call with the requirements error. On a
                    ' later pass it just ends the repeats: the completed passes are still applied
                    ' after the loop, and their success result replaces this error.
                    If bHasError Then
                        Exit Do
                    End If
                    '
                    If bFirstPass Then
                        'First check For Sale Total Restrictions (If any)
                        Dim objAdjustmentResult As cAdjustmentResult
                        ' The sale-total bounds are checked once, on the first pass, and a failure
                        ' returns before any items are marked.
                        objAdjustmentResult = CheckAdjustmentSaleTotals(objAdjustment, szCurrSymbol)
                        If objAdjustmentResult.ReturnCode = enumErrorStatus.eError Then
                            objResult.ReturnCode = objAdjustmentResult.ReturnCode
                            objResult.ErrorText = objAdjustmentResult.ErrorText
                            objResult.MsgBoxTitle = objAdjustmentResult.MsgBoxTitle
                            CheckAdjustment = objResult
                            Exit Function
                            '
                        End If
                    End If
                    ' Unlike the card and exclusivity checks, once-per-sale is tested on every
                    ' pass, and a failure returns immediately with nothing added.
                    If objAdjustment.m_bOnlyOncePerSale Then
                        If AdjustmentTriggered(objAdjustment.m_lAdjustMentNo, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit)) = True Then
                            objResult.ReturnCode = enumErrorStatus.eError
                            objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                            objResult.ErrorText = objAdjustment(False) & vbNewLine & "Only Allowed Once Per Sale"
                            CheckAdjustment = objResult
                            Exit Function
                            '
                        End If
                    End If

                    If bFirstPass Then
                        If objAdjustment.m_bOnlyOncePerCard Then
                            ' Once-per-card is tested only on the first pass. Like the
                            ' once-per-sale check, it takes the bill-split calculation option from
                            ' the global flags.
                            If AdjustmentTriggeredOnCard(objAdjustment.m_lAdjustMentNo, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit)) = True Then
                                objResult.ReturnCode = enumErrorStatus.eError
                                objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                                objResult.ErrorText = objAdjustment(False) & " Only Allowed Once Per Card"
                                CheckAdjustment = objResult
                                Exit Function
                                '
                            End If
                            '
                        End If
                    End If
                    'REMOVE LOWER PRIORITY ADJUSTMENTS WITH WATCH USED BY THIS ADJUSTMENT
                    If bFirstPass Then
                        ' Removing lower-priority, higher-priority or other-scheme adjustments
                        ' happens only on the first pass and never for test items. It runs before
                        ' the not-with-other-adjustments check below.
                        If bTestItem = False Then 'if its a test item, then dont bother adding them all
                            If objAdjustment.m_bRemoveLowerPriorityAdjustments Then
                                RemoveAdjustmentsLowerThan(szAppPath, eLog, objAdjustment.m_lPriority, szCurrSymbol, objJournal, objClerk, objEcr, objSalesBroadcast, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit), objRearForm, objRearDisplay, objCCTV, lClerkManagerOverride)
                            End If
                            'REMOVE HIGHER PRIORITY ADJUSTMENTS WITH WATCH USED BY THIS ADJUSTMENT
                            If objAdjustment.m_bRemoveHigherPriorityAdjustments Then
                                RemoveAdjustmentsHigherThan(szAppPath, eLog, objAdjustment.m_lPriority, szCurrSymbol, objJournal, objClerk, objEcr, objSalesBroadcast, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit), objRearForm, objRearDisplay, objCCTV, lClerkManagerOverride)
                            End If
                            If objAdjustment.m_bRemoveAdjustmentsinOtherSchemes Then
                                RemoveOtherSchemeAdjustments(szAppPath, eLog, objAdjustment.LoyaltyScheme, szCurrSymbol, objJournal, objClerk, objEcr, objSalesBroadcast, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit), objRearForm, objRearDisplay, objCCTV, lClerkManagerOverride)
                            End If
                        End If
                    End If
                    If bFirstPass Then
                        ' When the caller sets bIgnoreNotToBeUsedWithOtherAdjustments, both
                        ' exclusivity checks are skipped: the general one and the
                        ' unique-adjustment one.
                        If bIgnoreNotToBeUsedWithOtherAdjustments = False Then
                            If objAdjustment.m_bNotToBeUsedWithOtherAdjustments Then
                                ' An adjustment marked not-to-be-used-with-others fails if any
                                ' other adjustment is present. Otherwise it fails only when
                                ' another unique adjustment is present.
                                If OtherAdjustmentsUsed(objAdjustment.m_lAdjustMentNo, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit)) Then
                                    objResult.ReturnCode = enumErrorStatus.eError
                                    objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                                    objResult.ErrorText = objAdjustment(False) & " Not Allowed With Other Adjustments"
                                    CheckAdjustment = objResult
                                    Exit Function
                                    '
                                End If
                            Else
                                'For Unique Adjustemnt Not To Be Triggered With Other Unique Adjustments
                                If OtherUniqueAdjustmentsUsed(objAdjustment.m_lAdjustMentNo, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.AdjustmentsCalcOnIndividualBillSplit)) Then
                                    objResult.ReturnCode = enumErrorStatus.eError
                                    objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                                    objResult.ErrorText = objAdjustment(False) & " Not Allowed With Unique Adjustments"
                                    CheckAdjustment = objResult
                                    Exit Function
                                    '
                                End If
                            End If
                            '
                        End If
                    End If

                    ' bLoopAgain starts True, so the first pass always gets here. Later passes
                    ' continue only if the previous pass set it again. The checks above have
                    ' already run on this pass before it exits.
                    If Not bLoopAgain Then
                        Exit Do
                    End If
                    ' The flag is cleared before marking, so only a quantity-based watch (and not
                    ' an only-once-per-item adjustment) can request another pass.
                    bLoopAgain = False

                    'FIND BEST WATCHES FOR TRIGGERING
                    'CACHE IS ALREADY SORTED IN PRICE DATA - LOWEST FIRST, HIGHEST LAST
                    'THIS MEANS WE ALWAYS GET BEST REWARD FOR CUSTOMER
                    'BUT ALSO GET BEST RESTRICTIONS
                    'AS A CUSTOMER HAS TO BUY UP TO HIGHEST WATCH AMOUNT TO GET MAX REWARD
                    'THEY MAY TRIGGER ADJUSTMENTS MORE THAT ONCE FOR MULTIPLES
                    'THE LARGER QTY OF CHEAPER ITEMS WILL GET PICKED FIRST TO REWARD WITH
                    Dim markedRecResultWork As New cMarkedRec
                    Dim objAdjItemWork As New cAdjustmentWatchesItem
                    objAdjItemWork.m_RewardMethod = objAdjustment.m_RewardMethod
                    objAdjItemWork.m_RewardValue = objAdjustment.m_RewardValue
                    objAdjItemWork.m_RewardMinValue = objAdjustment.m_RewardMinValue
                    objAdjItemWork.m_RewardMaxValue = objAdjustment.m_RewardMaxValue
                    Dim objWatchCache As System.Collections.SortedList
                    If Not objAdjustmentWatchCache Is Nothing Then
                        objWatchCache = objAdjustmentWatchCache.SortedCache
                    Else
                        objWatchCache = Nothing
                    End If
                    ' The cache is sorted so that lower price data comes first. iWatchCount gives
                    ' MarkItems a 1-based position for each watch in that order.
                    If Not objWatchCache Is Nothing Then
                        Dim iWatchCount As Integer = 0
                        Dim objWatchEnum As IDictionaryEnumerator
                        objWatchEnum = objWatchCache.GetEnumerator
                        While objWatchEnum.MoveNext
                            Dim objItm As System.Collections.DictionaryEntry
                            objItm = objWatchEnum.Current
                            objWatch = CType(objItm.Value, cAdjustmentWatchesItem)
                            iWatchCount = iWatchCount + 1
                            If objWatch Is Nothing Then
                                'should never happen
                            Else
                                'Mark items
                                objAdjItemMarked = MarkItems(objAdjustment, objPLUCache, objWatch, objResult.SessionGUID, iWatchCount)
                                markedRecResultWork.m_dSubTotal += objAdjItemMarked.m_dSubTotal
                                markedRecResultWork.m_iActualQty += objAdjItemMarked.m_iActualQty
                                markedRecResultWork.m_iJournalCount += objAdjItemMarked.m_iJournalCount
                                ' m_bReturn is overwritten rather than combined, so the combined
                                ' record keeps the last watch's value.
                                markedRecResultWork.m_bReturn = objAdjItemMarked.m_bReturn

                                'add marked rec onto structure
                                For Each objTranItmAdd As cMarkedRec.cAddedItems In objAdjItemMarked.ItemsAdded.Items
                                    objSelectedItem = objTranItmAdd.m_objTranItem
                                    markedRecResultWork.AddTranItem(objTranItmAdd.m_XQty, objSelectedItem, objTranItmAdd.m_bLinkedCondiment, objTranItmAdd.m_bCheapestItem, objTranItmAdd.m_objWatch)
                                Next

                                Dim iTmpTot As Double
                                iTmpTot = objAdjItemMarked.m_dSubTotal
                                '
                                If objAdjustment.m_eDiscountUsing = cAdjustmentsItem.eDiscountUsingType.eRequirementLevel Then

                                    ' At requirement level each watch is finalised and discounted
                                    ' on its own. dDiscTotal and iTimesFiredReward are passed in
                                    ' so the discount routine can see the running totals.
                                    MarkItemsFinal(objAdjustment, objAdjItemMarked)
                                    objResultDisc = ApplyRequirementDiscount(objAdjustment, objAdjItemMarked, objResult.SessionGUID, objWatch, objEcr, dDiscTotal, szCurrSymbol, dMaxDiscountAllowed, dCurrentDiscountTotal, iTimesFiredReward, eRewardType, eVoucherSystem, bUnattended)
                                    '
                                    If Not objResultDisc.arrDiscAdded Is Nothing Then
                                        For Each objTranTot As cTransItem.cAddAdjustmentTotal In objResultDisc.arrDiscAdded
                                            objResult.DiscAdded.Add(objTranTot)
                                        Next
                                    End If


                                    ' A discount error ends the whole loop with eError and the
                                    ' routine's message. The later check of i then decides whether
                                    ' earlier completed passes are still applied.
                                    If objResultDisc.bError = True Then
                                        dThisDiscAmount = 0
                                        bLoopAgain = False
                                        objResult.ReturnCode = enumErrorStatus.eError
                                        objResult.ErrorText = objResultDisc.szError
                                        objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                                        Exit Do
                                    End If
                                    '
                                    If iTimesFiredReward > 0 Then
                                        'CHECK TO ENSURE THAT MORE THAN ZERO REWARD OCCURRED - MAY NOT BE (e.g. BUY 1 BOOK GET 10p OFF)
                                        j = j + 1
                                    End If
                                    ' At requirement level, j is raised only when the reward fired
                                    ' at least once, so a pass that gives no reward does not count
                                    ' towards iMaxTriggerTimes.
                                    dThisDiscAmount = objResultDisc.dValue
                                    '
                                    dDiscTotal = cUtilities.FormatDouble(dDiscTotal + dThisDiscAmount)
                                    dThisDiscLoyPts = CDbl(objResultDisc.dLoyaltyPoints)
                                    dLoyPts = cUtilities.FormatDouble(dLoyPts + dThisDiscLoyPts)
                                    '
                                End If
                                '
                                If objWatch.XItemsAdjustment Then
                                    'QTY BASED WATCH
                                    'LOOP ROUND TO EXPAND TO MAKE SURE WE PICK UP ON ALL MULTIPLES
                                    'and all options e.g. buy 3 "Book"'s
                                    'but we want to get all combinations of books e.g. Shakespear, Dickens and Shelly
                                    bLoopAgain = True
                                End If
                                ' Only-once-per-item overrides a quantity-based watch's request to
                                ' loop again.
                                If objAdjustment.m_bOnlyOncePerItem = True Then
                                    'ONLY ONE TIME ON EACH ITEM
                                    bLoopAgain = False
                                End If
                                '
                                If dThisDiscAmount <> 0 Then
                                    ' objBestWatch ends up as the last watch, in cache order,
                                    ' whose discount was non-zero; it is passed to AddAdjustment.
                                    objBestWatch = objWatch
                                End If
                                '
                            End If

                        End While
                    End If

                    ' At adjustment level a single discount is worked out over all items marked by
                    ' every watch in this pass, and only when some were marked.
                    If markedRecResultWork.ItemsAdded.Count > 0 Then
                        If objAdjustment.m_eDiscountUsing = cAdjustmentsItem.eDiscountUsingType.eAdjustmentLevel Then
                            MarkItemsFinal(objAdjustment, markedRecResultWork)
                            objResultDisc = ApplyAdjustmentDiscount(markedRecResultWork, objResult.SessionGUID, objAdjustment, objEcr, dDiscTotal, szCurrSymbol, bUnattended, dMaxDiscountAllowed, dCurrentDiscountTotal, iTimesFiredReward, eRewardType, eVoucherSystem)
                            '
                            If Not objResultDisc.arrDiscAdded Is Nothing Then
                                For Each objTranTot As cTransItem.cAddAdjustmentTotal In objResultDisc.arrDiscAdded
                                    objResult.DiscAdded.Add(objTranTot)
                                Next
                            End If

                            ' Handled the same way as a requirement-level discount error: eError
                            ' is set and the loop ends.
                            If objResultDisc.bError = True Then
                                dThisDiscAmount = 0
                                bLoopAgain = False
                                objResult.ReturnCode = enumErrorStatus.eError
                                objResult.ErrorText = objResultDisc.szError
                                objResult.MsgBoxTitle = objAdjustment(False) & " Error"
                                Exit Do
                            End If
                            ' Here j is raised for every priced pass, unlike the requirement-level
                            ' branch, which needs iTimesFiredReward > 0.
                            j = j + 1
                            dThisDiscAmount = objResultDisc.dValue
                            '
                            dDiscTotal = cUtilities.FormatDouble(dDiscTotal + dThisDiscAmount)
                            dThisDiscLoyPts = CDbl(objResultDisc.dLoyaltyPoints)
                            dLoyPts = cUtilities.FormatDouble(dLoyPts + dThisDiscLoyPts)
                            If dThisDiscAmount <> 0 Then
                                objBestWatch = objAdjItemWork
                            End If
                        End If
                    End If

                    ' i counts completed passes and becomes the quantity passed to AddAdjustment.
                    i = i + 1

                    bFirstPass = False
                    ' iMaxTriggerTimes of 0 or less means no limit (CheckSchemeAdjustments passes
                    ' -1). Example: a limit of 2 stops the loop after the second rewarding pass.
                    If iMaxTriggerTimes > 0 Then
                        If j >= iMaxTriggerTimes Then Exit Do
                    End If
                    '
                    If objAdjustment.MaxAdjustmentQty > 0 Then
                        ' Example: lStartAdjustedQty 1 and MaxAdjustmentQty 3 stops the loop once
                        ' i reaches 2.
                        If lStartAdjustedQty + i >= objAdjustment.MaxAdjustmentQty Then
                            Exit Do
                        End If
                    End If

                Loop
                '
                If i > 0 Then
                    'set off for the amount of times the adjustment is done.
                    If j > 0 Then
                        ' One line covers every pass: i applications with the combined discount
                        ' and loyalty points. Passes that gave no reward (j = 0) add no line but
                        ' still report success below.
                        Dim objTranItmNew As cTransItem
                        objTranItmNew = AddAdjustment(objJournal, szCurrSymbol, i, dDiscTotal, objResult.SessionGUID, objAdjustment, objClerk, objEcr, bAutoTriggered, objBestWatch, objRearForm, objRearDisplay, objSalesBroadcast, bFromSubTotal, lReasonCode, bFromCoverEntry, objCCTV, szVoucherCode, CDec(dLoyPts), eVoucherSystem, szLoyCardNo, lSchemeNo, lClerkManagerOverride, bRedeemVoucherAtEnd, eRewardType, lEcrLocation, iUsePoints, bTestItem, szAppPath, "CheckAdjustment")
                        objResult.TriggerTimes = i
                        objResult.AdjustmentGiven = dDiscTotal
                        objResult.AdjustmentLines.Add(objTranItmNew)
                        '
                    End If
                    ' Once at least one pass completed, any eError left by a later pass's
                    ' requirements check is replaced here. The adjustment's text then stands in
                    ' for the error text.
                    objResult.ReturnCode = enumErrorStatus.eNoError
                    objResult.ErrorText = objAdjustment(False)
                    '
                End If
                '
                objAdjustmentWatchCache.ResetOpenCalc()
                objAdjustment.m_bOpenDiscEntered = False
                objAdjustment.m_bOpenDiscValueEntered = 0
            Else
                ' Without cached watches no items can be matched, so the adjustment is rejected
                ' outright.
                objResult.ReturnCode = enumErrorStatus.eError
                objResult.ErrorText = "No Adjustment Watches Configured"
                objResult.MsgBoxTitle = objAdjustment(False) & " Error"
            End If
            '
        End If
        CheckAdjustment = objResult
        '
    End Function
    ''' <summary>
    ''' Removes one session GUID from the AdjustMentKeys of every item in TransItems. Only the
    ''' current item collection is walked, not every collection in m_collTransactions. Items without
    ''' that key are left unchanged.
    ''' </summary>
    Public Sub UNMarkAdjustmentItems(ByVal szAdjustGUID As String)
        Dim objTranItem As cTransItem
        '
        If Not (TransItems Is Nothing) Then
            If Not (TransItems.Items Is Nothing) Then
                '
                For Each objTranItem In TransItems.Items
                    If Not (objTranItem Is Nothing) Then
                        If objTranItem.AdjustMentKeys.Contains(szAdjustGUID) Then
                            objTranItem.AdjustMentKeys.Remove(szAdjustGUID)
                        End If
                    End If
                Next
                '
            End If
        End If
        '
    End Sub
    ''' <summary>
    ''' Triggers the adjustments for a loyalty scheme and sums their TriggerTimes. Errors from
    ''' individual triggers are not passed on, so the result stays eNoError. When lSchemeNo is 0 or
    ''' less nothing happens. If the last loyalty card has adjustment entries, only its reward
    ''' entries are triggered. Otherwise every adjustment whose LoyaltyScheme equals lSchemeNo is
    ''' tried.
    ''' </summary>
    Public Function CheckSchemeAdjustments(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal lSchemeNo As Long, ByVal szCurrSymbol As String, ByVal objJournal As CustomJournal, ByVal objClerk As cClerkRec, ByVal objEcr As cECRRec, ByRef objRearForm As frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal szCardNo As String, ByVal lClerkManagerOverride As Long, ByVal bUnattended As Boolean, ByVal lEcrLocation As Long) As cAdjustmentResult
        Dim objResult As New cAdjustmentResult
        Dim objTemp As cAdjustmentResult
        ' arrTriggered records every adjustment number already triggered, including ones reported
        ' in AdjustmentsTriggered, so no adjustment is triggered twice in this call.
        Dim arrTriggered As New ArrayList
        Dim lAdjustNo As Long
        Dim objAdjustments As New cAdjustments
        '
        objResult.ReturnCode = enumErrorStatus.eNoError
        objResult.ErrorText = String.Empty
        objResult.MsgBoxTitle = String.Empty
        Dim bLastCardFound As Boolean
        bLastCardFound = False
        '
        If lSchemeNo > 0 Then
            Dim objCardUsed As cTransactionItems.cLoyaltyInfo
            Dim objTempLoyInfo As cTransactionItems.cLoyaltyInfo.cCounterResult
            objCardUsed = Me.GetLastLoyaltyCard
            If Not objCardUsed Is Nothing Then
                If Not (objCardUsed.m_arrAdjustments Is Nothing) Then
                    ' The card path is taken only when the last card has a non-empty adjustment
                    ' list; an empty list falls back to the scheme scan.
                    If objCardUsed.m_arrAdjustments.Length > 0 Then bLastCardFound = True
                End If
            End If
            If bLastCardFound Then
                ' arrIgnore is used as the set of card adjustments that may be triggered, keyed by
                ' adjustment number so duplicates collapse.
                Dim arrIgnore As System.Collections.Hashtable
                arrIgnore = New Hashtable
                If Not (objCardUsed Is Nothing) Then
                    If Not (objCardUsed.m_arrAdjustments Is Nothing) Then
                        If objCardUsed.m_arrAdjustments.Length > 0 Then
                            For Each objTempLoyInfo In objCardUsed.m_arrAdjustments
                                Dim objTempAdjust As cAdjustmentsItem
                                objTempAdjust = objAdjustments.FindCache(objTempLoyInfo.m_lAdjustMentNo)
                                If Not (objTempAdjust Is Nothing) Then
                                    'FIND LAST CARD USER IDENTIFIED BY, ONLY DO OWN SCHEME ADJUSTMENTS FROM THAT CARD
                                    'DONT SEARCH, JUST DO REWARDS GIVEN ON FIRST SWIPE
                                    If objTempLoyInfo.m_eNumApplyTypes = cTransactionItems.cLoyaltyInfo.eApplyTypes.eRewards Then
                                        'SEE IF ONLY ALLOWED IF VALIDATED
                                        Dim bValidated As Boolean
                                        bValidated = True
                                        If objTempLoyInfo.m_bOnlyAllowedIfEmailValidated Then
                                            If objCardUsed.m_bEMailValidated = False Then bValidated = False
                                        End If
                                        If bValidated Then
                                            If arrIgnore.ContainsKey(objTempLoyInfo.m_lAdjustMentNo) = False Then arrIgnore.Add(objTempLoyInfo.m_lAdjustMentNo, objTempLoyInfo)
                                        End If
                                    End If
                                End If
                            Next
                            'See if any adjustments to do
                            If arrIgnore.Count > 0 Then
                                'LOOP ROUND AND TRIGGER ADJUSTMENTS NOT NEEDING POINTS FROM SCHEME
                                Dim arrSort As ArrayList
                                Dim bFound As Boolean
                                ' Candidates are walked in priority order, high to low, so
                                ' higher-priority adjustments trigger first and can affect later
                                ' ones.
                                arrSort = objAdjustments.SortedPriorityCache(cAdjustments.cAdjustmentSort.eSortOrder.eSortPriorityHighToLow)
                                If arrSort Is Nothing = False Then
                                    bFound = False
                                    Dim bOK As Boolean
                                    bOK = True
                                    For Each s_objAdjustment As cAdjustmentsItem In arrSort
                                        If Not (s_objAdjustment Is Nothing) Then

                                            If arrIgnore.ContainsKey(s_objAdjustment.m_lAdjustMentNo) Then
                                                bFound = True
                                            Else
                                                bFound = False
                                            End If

                                            If bFound Then
                                                'see if any adjustments found for this adjustment
                                                bOK = True
                                                ' Service-charge adjustments are skipped when the
                                                ' service charge has been removed.
                                                If s_objAdjustment.m_bServiceCharge Then
                                                    If ServiceChargeRemoved Then
                                                        bOK = False
                                                    End If
                                                End If

                                                If bOK Then
                                                    If arrTriggered.Contains(s_objAdjustment.m_lAdjustMentNo) = False Then
                                                        'check restrictions
                                                        objTemp = TriggerAdjustment(szAppPath, eLog, objJournal, szCurrSymbol, objClerk, objEcr, s_objAdjustment.m_lAdjustMentNo, objRearForm, objRearDisplay, objSalesBroadcast, True, False, False, objCCTV, String.Empty, -1, FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, szCardNo, lSchemeNo, lClerkManagerOverride, bUnattended, False, cTransItem.enumAdjustmentRewardType.eNone, lEcrLocation, 0, 0, 0, False)
                                                        objResult.TriggerTimes += objTemp.TriggerTimes
                                                        For Each lAdjustNo In objTemp.AdjustmentsTriggered
                                                            If arrTriggered.Contains(lAdjustNo) = False Then arrTriggered.Add(lAdjustNo)
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                'FIND BY SCHEME
                Dim objAdjustment As cAdjustmentsItem
                Dim objEnum As IDictionaryEnumerator
                Dim objCache As System.Collections.SortedList
                ' The fallback walks the whole sorted adjustment cache and triggers each
                ' adjustment in the scheme once, with logging set to eNONE and the automatic flag
                ' False.
                objCache = objAdjustments.SortedCache
                '
                If Not (objCache Is Nothing) Then
                    objEnum = objCache.GetEnumerator
                    While objEnum.MoveNext
                        Dim objEntry As DictionaryEntry
                        objEntry = objEnum.Current
                        objAdjustment = objEntry.Value
                        If Not (objAdjustment Is Nothing) Then
                            If objAdjustment.LoyaltyScheme = lSchemeNo Then
                                lAdjustNo = objAdjustment.m_lAdjustMentNo
                                If arrTriggered.Contains(lAdjustNo) = False Then
                                    objTemp = TriggerAdjustment(szAppPath, cLog.eLogType.eNONE, objJournal, szCurrSymbol, objClerk, objEcr, objAdjustment.m_lAdjustMentNo, objRearForm, objRearDisplay, objSalesBroadcast, False, False, False, objCCTV, String.Empty, -1, FunctionFlags.cRedeemWebVoucher.enumVoucherSystem.eNone, szCardNo, lSchemeNo, lClerkManagerOverride, bUnattended, False, cTransItem.enumAdjustmentRewardType.eNone, lEcrLocation, 0, 0, 0, False)
                                    objResult.TriggerTimes += objTemp.TriggerTimes
                                    For Each lAdjustNo In objTemp.AdjustmentsTriggered
                                        If arrTriggered.Contains(lAdjustNo) = False Then arrTriggered.Add(lAdjustNo)
                                    Next
                                End If
                            End If
                        End If
                        '
                    End While
                End If
            End If
        End If
        '
        Return objResult
    End Function
#End Region
    '

    Public ReadOnly Property NewSubTotalItemsAdded() As Boolean
        Get
            ' True as soon as any item in the current collection is flagged AddToSubTotal and has
            ' an empty TrackStoreGUID. It is False when there are no items.
            Dim objTranItem As cTransItem
            '
            If Not (TransItems Is Nothing) Then
                If Not (TransItems.Items Is Nothing) Then
                    '
                    For Each objTranItem In TransItems.Items
                        If Not (objTranItem Is Nothing) Then
                            If objTranItem.AddToSubTotal Then
                                ' An empty TrackStoreGUID is what makes a subtotal item count as
                                ' new here; items that have one are passed over.
                                If objTranItem.TrackStoreGUID.Length = 0 Then
                                    Return True
                                End If
                            End If
                        End If
                    Next
                    '
                End If
            End If
            Return False
        End Get
    End Property

End Class
