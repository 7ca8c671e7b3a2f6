' Moves sold lines from another transaction or list into this one, and optionally splits their
' linked adjustments (discounts or surcharges) so that only the transferred share travels with
' each line. Each transferred element is processed in turn. Its linked adjustments are portioned
' against the source line, the line is added to this transaction's collection and destination
' journal, and the portioned adjustments are then rebuilt as new adjustment lines that point at
' it. The rest covers transaction state: price levels, keyboards, cashed-off details,
' training/engineer modes and track names. It also moves lines between seating areas, totals a
' PLU's quantity, removes service charges and reads the paid-in/out reason.
Imports System
Imports System.Drawing.Printing
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Collections
Imports CustomControl
Imports System.Math
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class cTransaction

#Region "Private Class Variables"

#End Region

#Region "Public Class Methods "

    ''' <summary>
    ''' Portions adjustments whose lines live in this transaction, because FindItem and
    ''' ReduceItemValue are called on Me. Each element of arrTransItems may be a cTransferItems
    ''' wrapper, which supplies both the new and the original line, or a bare cTransItem. Adjustment
    ''' shares are grouped in hNewAdjs by adjustment-line key, and the group is emptied after every
    ''' element, so grouping never spans two transferred lines. szCurrencySymbol, objCCTV,
    ''' objSalesBroadcast and objRearDisplay are accepted but not read here.
    ''' </summary>
    Public Sub AddTransferedArray(szAppPath As String, eLog As cLog.eLogType, objJournalSourceWindow As CustomJournal, objJournalDestWindow As CustomJournal, szCurrencySymbol As String, ByRef objCurrentClerk As cClerkRec, _
        objEcrRec As cECRRec, objCCTV As cCCTVDevice, objSalesBroadcast As cSalesBroadcast, arrTransItems As ArrayList, ByRef objRearForm As frmRearScreen, _
        objRearDisplay As cRearDisplay, bAddsToBacket As Boolean, bPortionAdjustments As Boolean)

        If arrTransItems Is Nothing = False Then
            ' Reused across iterations; it always holds the group for the adjustment key being
            ' processed at that moment.
            Dim objNewAdj As cTransaction.cNewAdjTotals
            ' Maps an adjustment line's key to a cNewAdjTotals that collects this transferred
            ' line's share of that adjustment.
            Dim hNewAdjs As Hashtable = New Hashtable
            For i = 0 To arrTransItems.Count - 1
                cLog.Log(szAppPath, eLog, "In AddTransferedArray Item: " & i)

                Dim objTransferItems As cTransferItems
                ' A wrapper carries the new line plus the original line it was split from, and the
                ' original is needed to pro-rate by quantity.
                If TypeOf (arrTransItems(i)) Is cTransferItems Then
                    objTransferItems = arrTransItems(i)
                Else
                    objTransferItems = Nothing
                End If

                Dim objNewItem As cTransItem
                If TypeOf (arrTransItems(i)) Is cTransItem Then
                    objNewItem = arrTransItems(i)
                Else
                    objNewItem = Nothing
                End If

                ' When a wrapper is present, its new line replaces anything read directly from the
                ' array element.
                If Not objTransferItems Is Nothing Then objNewItem = objTransferItems.m_objNewItem

                Dim iLineType As cTransItem.eLineTypes
                If objNewItem Is Nothing = False Then iLineType = objNewItem.LineType


                '----------------------------------------------------
                ' Are we disgarding any adjustments
                '---------------------------------------------------
                If bPortionAdjustments = True Then
                    ' Keys whose share came out at zero are only removed after the loop, so the
                    ' collection being enumerated is not changed mid-loop.
                    Dim arrDeleteManuals As ArrayList = New ArrayList

                    For Each objCurrentAdj As cAdjustmentTotal In objNewItem.AdjustMentKeys.Items

                        ' Adjustments already error-corrected are skipped and left linked as they
                        ' are.
                        If objCurrentAdj.bCorrected = False Then

                            Dim objAdjustedItem As cTransItem = FindItem(objCurrentAdj.szKey)
                            If objAdjustedItem Is Nothing = False Then
                                ' Starts with the full adjustment value, which is used unchanged
                                ' when the quantity did not change in the transfer.
                                Dim newDelta As Double = objCurrentAdj.dValue


                                '----------------------------------------------------
                                ' Get a sam item and see what qty it was
                                ' taken on so we can calculate the Discount Portion
                                '----------------------------------------------------
                                Dim bwasAdjusted As Boolean = False
                                If Not objTransferItems Is Nothing Then
                                    If Not objTransferItems.m_objOriginalItem Is Nothing Then
                                        ' Pro-rates by quantity when only part of the original
                                        ' line moves. Example: dValue 5.00 taken on an original
                                        ' quantity of 3, with 1 transferred, gives 5.00 / 3 * 1 =
                                        ' 1.6667, which rounds to 1.67.
                                        If objTransferItems.m_objNewItem.Quantity <> objTransferItems.m_objOriginalItem.Quantity Then
                                            newDelta = (objCurrentAdj.dValue / objTransferItems.m_objOriginalItem.Quantity) * objTransferItems.m_objNewItem.Quantity
                                            newDelta = Math.Round(newDelta, 2)
                                            bwasAdjusted = True
                                        End If
                                    End If
                                End If

                                ' A zero share means nothing of this adjustment moves; it falls to
                                ' the else branch and is unlinked from the new line.
                                If newDelta <> 0 Then
                                    ' Rounds again because the unscaled path has not yet been
                                    ' rounded to 2 places.
                                    newDelta = Math.Round(newDelta, 2)
                                    ' Takes the share off the existing adjustment line in this
                                    ' transaction, so the source keeps only what remains.
                                    ReduceItemValue(objAdjustedItem, newDelta)

                                    ' Several transferred shares of the same adjustment line
                                    ' accumulate into a single new adjustment.
                                    If hNewAdjs.ContainsKey(objCurrentAdj.szKey) Then
                                        '-------
                                        ' This ITEM already has an
                                        ' adjustment so add this
                                        ' Small adjustment to it
                                        '-------
                                        objNewAdj = hNewAdjs(objCurrentAdj.szKey)
                                    Else
                                        '-------
                                        ' First time for this item
                                        '-------
                                        objNewAdj = New cTransaction.cNewAdjTotals
                                        objNewAdj.m_lAdjustmentNo = objCurrentAdj.lAdjustMentNo
                                        ' The new adjustment line is a clone of the source
                                        ' adjustment, zeroed so AddTotal can build its value up.
                                        ' It gets a fresh GUID key so it cannot collide with the
                                        ' source line's key.
                                        objNewAdj.m_objAdjustmentItem = objAdjustedItem.Clone
                                        objNewAdj.m_objAdjustmentItem.TotalValue = 0
                                        objNewAdj.m_objAdjustmentItem.Quantity = 0
                                        objNewAdj.m_objAdjustmentItem.StockQuantity = 0
                                        ' Zero quantity plus IgnoreQtyForReports keeps the rebuilt
                                        ' adjustment from counting as extra units in reports.
                                        objNewAdj.m_objAdjustmentItem.IgnoreQtyForReports = True
                                        objNewAdj.m_objAdjustmentItem.Key = System.Guid.NewGuid.ToString
                                        hNewAdjs.Add(objCurrentAdj.szKey, objNewAdj)
                                    End If

                                    objNewAdj.AddTotal(objNewItem, objCurrentAdj, newDelta)

                                    ' Only the pro-rated path deducts from the original line's
                                    ' adjustment total, so the part left behind no longer claims
                                    ' the moved share.
                                    If bwasAdjusted = True Then
                                        objTransferItems.m_objOriginalItem.DeductAdjustmentPluTotal(szAppPath, eLog, objAdjustedItem.Key, newDelta)
                                    End If

                                    If objJournalSourceWindow Is Nothing = False Then
                                        ' Refreshes the source journal so it shows the reduced
                                        ' adjustment value.
                                        objJournalSourceWindow.UpDateTotalValue(objAdjustedItem.Key, objAdjustedItem.TotalValue)
                                    End If
                                Else
                                    cLog.Log(szAppPath, eLog, "In AddTransferedArray Item: " & i & " NewVal = 0")
                                    arrDeleteManuals.Add(objCurrentAdj.szKey)
                                End If

                                ' An adjustment line reduced to zero (compared at 4 decimal
                                ' places) is removed entirely, unless the line itself carries an
                                ' adjustment.
                                If Math.Round(objAdjustedItem.TotalValue, 4) = 0 Then
                                    If objAdjustedItem.ItemHasBeenAdjusted = False Then
                                        RemoveItemFromAnyTransction(objJournalSourceWindow, objAdjustedItem, objRearForm)
                                    End If
                                End If

                            Else
                                cLog.Log(szAppPath, eLog, "In AddTransferedArray Item: " & i & " Adj Not Found: " & objCurrentAdj.szKey)
                            End If
                        End If
                    Next

                    If arrDeleteManuals.Count > 0 Then
                        For Each szManual As String In arrDeleteManuals
                            objNewItem.AdjustMentKeys.Remove(szManual)
                        Next
                    End If
                End If


                ' Only PLU lines go into the basket. The store-marker flag is raised so a marker
                ' is written later.
                If bAddsToBacket = True AndAlso objNewItem.LineType = cTransItem.eLineTypes.ePLU Then
                    AddToBasket(objNewItem)
                    m_bWriteStoreMarker = True
                End If

                ' The line is added before its adjustments, because AddAdj2 below attaches each
                ' rebuilt adjustment to it.
                AddItemToCollection(objNewItem.Quantity, objNewItem.StockQuantity, objNewItem.TotalValueIgnoreComps, objNewItem, String.Empty, False, True, objJournalDestWindow, Nothing, Nothing)

                ' Old links are cleared first so the line points only at the rebuilt adjustments
                ' and not at the source ones.
                If hNewAdjs.Count > 0 Then
                    '-------
                    ' Now add the pure manual adjustmetns
                    '-------
                    objNewItem.ClearAdjustmentLinks()
                    For Each entry As DictionaryEntry In hNewAdjs
                        Dim objNewManualAdj As cTransaction.cNewAdjTotals
                        objNewManualAdj = entry.Value
                        Dim arrManualsForThisItem As ArrayList = New ArrayList

                        ' Null entries in the collected totals are filtered out, and AddAdj2 is
                        ' only called when at least one real total remains.
                        For Each objManual As cAdjustmentTotal In objNewManualAdj.m_arrTotals
                            If objManual Is Nothing = False Then
                                arrManualsForThisItem.Add(objManual)
                            End If
                        Next

                        If arrManualsForThisItem.Count > 0 Then
                            AddAdj2(szAppPath, objJournalDestWindow, objNewManualAdj.m_objAdjustmentItem, arrManualsForThisItem, objNewItem, False, objCurrentClerk, objEcrRec)
                        End If
                    Next
                End If
                ' Reset per element so the next transferred line starts with no groups.
                hNewAdjs.Clear()

            Next
        End If

    End Sub

    ''' <summary>
    ''' Same transfer as the overload above, but the adjusted lines are looked up in objSourceTrans,
    ''' and shares are grouped by adjustment number rather than by adjustment-line key. It keeps two
    ''' maps with the same keys: hNewAdjs holds a zeroed clone of the adjustment line, and hNewMans
    ''' holds a new cAdjustmentTotal that points at that clone. After the line is added, each pair
    ''' is attached through AddAdjustment. Unlike the first overload, a zero share leaves the
    ''' adjustment link in place.
    ''' </summary>
    Public Sub AddTransferedArray(szAppPath As String, eLog As cLog.eLogType, objJournalSourceWindow As CustomJournal, objJournalDestWindow As CustomJournal, szCurrencySymbol As String, objClerkRec As cClerkRec, _
     objEcrRec As cECRRec, objCCTV As cCCTVDevice, objSalesBroadcast As cSalesBroadcast, arrTransItems As ArrayList, ByRef objRearForm As frmRearScreen, _
     objRearDisplay As cRearDisplay, bAddsToBacket As Boolean, bPortionAdjustments As Boolean, objSourceTrans As cTransaction)
        '----------------------------------------------------------------------------------------------
        ' This done from the ChangeTotaller procedure where customer in bar is without food, checks out his
        ' bill and orders food, the new off or adults or off is transfered so kids are charged.
        ' If there are adults on the tan and some food is transerred and the customers wants to remove the total
        '----------------------------------------------------------------------------------------------

        If arrTransItems Is Nothing = False Then
            ' Filled from hNewMans while the rebuilt adjustments are attached at the end of each
            ' element.
            Dim objNewAdj As cAdjustmentTotal
            Dim objNewItem As cTransItem
            ' Maps an adjustment number to the cloned adjustment line that accumulates the
            ' transferred value.
            Dim hNewAdjs As Hashtable = New Hashtable
            ' Maps the same adjustment number to the cAdjustmentTotal that links the new line to
            ' that clone.
            Dim hNewMans As Hashtable = New Hashtable
            For i = 0 To arrTransItems.Count - 1

                Dim objTransferItems As cTransferItems
                If TypeOf (arrTransItems(i)) Is cTransferItems Then
                    objTransferItems = arrTransItems(i)
                Else
                    objTransferItems = Nothing
                End If

                Dim objTheTransItem As cTransItem
                If TypeOf (arrTransItems(i)) Is cTransItem Then
                    objTheTransItem = arrTransItems(i)
                Else
                    objTheTransItem = Nothing
                End If

                ' When a wrapper is present, its new line is the one transferred.
                If Not objTransferItems Is Nothing Then objTheTransItem = objTransferItems.m_objNewItem

                '----------------------------------------------------
                ' Are we discarding any adjustments
                '---------------------------------------------------
                If bPortionAdjustments = True Then

                    For Each objCurrentAdj As cAdjustmentTotal In objTheTransItem.AdjustMentKeys.Items

                        If objCurrentAdj.bCorrected = False Then

                            ' The adjustment line is searched for in the source transaction, not
                            ' in this one.
                            Dim objAdjustedItem As cTransItem = objSourceTrans.FindItem(objCurrentAdj.szKey)
                            If objAdjustedItem Is Nothing = False Then
                                Dim newDelta As Double = objCurrentAdj.dValue
                                Dim bwasAdjusted As Boolean = False
                                '----------------------------------------------------
                                ' Get a sam item and see what qty it was
                                ' taken on so we can calculate the Discount Portion
                                '----------------------------------------------------
                                If Not objTransferItems Is Nothing Then
                                    If Not objTransferItems.m_objOriginalItem Is Nothing Then
                                        If objTransferItems.m_objNewItem.Quantity <> objTransferItems.m_objOriginalItem.Quantity Then
                                            ' Quantity pro-rating works as in the first overload.
                                            ' Example: 4.00 on an original quantity of 2, with 1
                                            ' transferred, gives 2.00.
                                            newDelta = (objCurrentAdj.dValue / objTransferItems.m_objOriginalItem.Quantity) * objTransferItems.m_objNewItem.Quantity
                                            newDelta = Math.Round(newDelta, 2)
                                            bwasAdjusted = True
                                        End If
                                    End If
                                End If
                                If newDelta <> 0 Then

                                    ' Reduces the source adjustment line's value directly and
                                    ' keeps it at 4 decimal places.
                                    objAdjustedItem.TotalValue = objAdjustedItem.TotalValue - newDelta
                                    objAdjustedItem.TotalValue = Math.Round(objAdjustedItem.TotalValue, 4)

                                    Dim objNewManualItem As cTransItem = Nothing
                                    ' Two shares with the same adjustment number share one clone.
                                    ' Example: shares of 1.50 and 0.50 give a clone with
                                    ' TotalValue 2.00 and Quantity 2.
                                    If hNewAdjs.ContainsKey(objCurrentAdj.lAdjustMentNo) Then
                                        '-------
                                        ' This Adjustment already has an
                                        ' adjustment so add this
                                        ' Small adjustment to it
                                        '-------
                                        objNewManualItem = hNewAdjs(objCurrentAdj.lAdjustMentNo)
                                    Else
                                        '-------
                                        ' First time for this item
                                        '-------
                                        objNewManualItem = objAdjustedItem.Clone
                                        objNewManualItem.TotalValue = 0
                                        objNewManualItem.Quantity = 0
                                        ' A fresh GUID key keeps the clone distinct from the
                                        ' source adjustment line it was copied from.
                                        objNewManualItem.Key = System.Guid.NewGuid.ToString
                                        hNewAdjs.Add(objCurrentAdj.lAdjustMentNo, objNewManualItem)
                                    End If

                                    Dim objNewManualAdj As cAdjustmentTotal = Nothing
                                    If hNewMans.ContainsKey(objCurrentAdj.lAdjustMentNo) Then
                                        '-------
                                        ' This Adjustment already has an
                                        ' adjustment so add this
                                        ' Small adjustment to it
                                        '-------
                                        objNewManualAdj = hNewMans(objCurrentAdj.lAdjustMentNo)
                                    Else
                                        '-------
                                        ' First time for this item
                                        '-------
                                        objNewManualAdj = New cAdjustmentTotal
                                        ' The new link points at the clone's key, so AddAdjustment
                                        ' ties the transferred line to the clone.
                                        objNewManualAdj.szKey = objNewManualItem.Key
                                        objNewManualAdj.lPluNo = objCurrentAdj.lPluNo
                                        objNewManualAdj.bServiceCharge = objNewManualItem.IsServiceCharge
                                        hNewMans.Add(objCurrentAdj.lAdjustMentNo, objNewManualAdj)
                                    End If

                                    ' The clone's quantity counts the contributing shares, not
                                    ' items sold.
                                    objNewManualItem.TotalValue += newDelta
                                    objNewManualItem.Quantity += 1

                                    ' Points, value and quantity accumulate across shares. The
                                    ' remaining fields are copied, so the last share processed
                                    ' decides them.
                                    objNewManualAdj.bCorrected = objCurrentAdj.bCorrected
                                    objNewManualAdj.bIgnoreTax = objCurrentAdj.bIgnoreTax
                                    objNewManualAdj.dPoints += objCurrentAdj.dPoints
                                    objNewManualAdj.dValue += newDelta
                                    objNewManualAdj.dValueAtTimeOfAdjustment = objCurrentAdj.dValueAtTimeOfAdjustment
                                    objNewManualAdj.iQty += objCurrentAdj.iQty
                                    objNewManualAdj.iUseItemQty = objCurrentAdj.iUseItemQty
                                    objNewManualAdj.lAdjustMentNo = objCurrentAdj.lAdjustMentNo
                                    objNewManualAdj.lCanUpgradeTo = objCurrentAdj.lCanUpgradeTo
                                    objNewManualAdj.lPriority = objCurrentAdj.lPriority


                                    If bwasAdjusted = True Then
                                        objTransferItems.m_objOriginalItem.DeductAdjustmentPluTotal(szAppPath, eLog, objAdjustedItem.Key, newDelta)
                                    End If

                                    ' Refreshes the source journal with the reduced adjustment
                                    ' value.
                                    If objJournalSourceWindow Is Nothing = False Then
                                        objJournalSourceWindow.UpDateTotalValue(objAdjustedItem.Key, objAdjustedItem.TotalValue)
                                    End If

                                End If

                                ' A zero-valued adjustment line that is not itself adjusted is
                                ' removed from the source transaction, and the removal is also run
                                ' on this one.
                                If Math.Round(objAdjustedItem.TotalValue, 4) = 0 Then
                                    If objAdjustedItem.ItemHasBeenAdjusted = False Then
                                        If objSourceTrans Is Nothing = False Then
                                            objSourceTrans.RemoveItemFromAnyTransction(objJournalSourceWindow, objAdjustedItem, objRearForm)
                                        End If
                                        RemoveItemFromAnyTransction(objJournalSourceWindow, objAdjustedItem, objRearForm)
                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

                ' Only PLU lines go into the basket, and doing so raises the store-marker flag.
                If bAddsToBacket = True AndAlso objTheTransItem.LineType = cTransItem.eLineTypes.ePLU Then
                    AddToBasket(objTheTransItem)
                    m_bWriteStoreMarker = True
                End If

                ' The line must be in the collection before AddAdjustment links adjustments to it.
                AddItemToCollection(objTheTransItem.Quantity, objTheTransItem.StockQuantity, objTheTransItem.TotalValueIgnoreComps, objTheTransItem, String.Empty, False, True, objJournalDestWindow, Nothing, Nothing)

                If hNewAdjs.Count > 0 Then
                    '-------
                    ' Now add the pure manual adjustmetns
                    '-------
                    objTheTransItem.ClearAdjustmentLinks()
                    For Each hAdj As DictionaryEntry In hNewAdjs
                        objNewItem = hAdj.Value
                        If hNewMans.ContainsKey(hAdj.Key) Then
                            objNewAdj = hNewMans(hAdj.Key)
                            If objNewAdj Is Nothing = False Then
                                ' Each rebuilt adjustment is attached using the clerk and reward
                                ' type carried on its cloned adjustment line.
                                AddAdjustment(objNewItem, objTheTransItem, objNewAdj, objJournalDestWindow, False, objNewItem.ClerkSoldItem, objRearForm, objNewItem.AdjustmentRewardType, objEcrRec)
                            End If
                        End If
                    Next
                End If

                ' Both maps are reset per element, so each transferred line gets its own
                ' adjustment clones.
                hNewAdjs.Clear()
                hNewMans.Clear()

            Next

        End If

    End Sub

#End Region

#Region " Properties (local class only) "

    Public Property PriceLevelSetByUser() As Boolean
        Get
            PriceLevelSetByUser = m_bPriceLevelSetByUser
        End Get
        Set(ByVal Value As Boolean)
            m_bPriceLevelSetByUser = Value
        End Set
    End Property

    Public Property BaseQuickServiceKeyboard() As Long
        Get
            BaseQuickServiceKeyboard = m_lBaseQuickServiceKeyboard
        End Get
        Set(ByVal Value As Long)
            m_lBaseQuickServiceKeyboard = Value
        End Set
    End Property

    Public Property BaseMainKeyboard() As Long
        Get
            BaseMainKeyboard = m_lBaseMainKeyboard
        End Get
        Set(ByVal Value As Long)
            m_lBaseMainKeyboard = Value
        End Set
    End Property
    ''' <summary>
    ''' Assigns only when the value changes.
    ''' </summary>
    Public Property BasePriceLevel() As Integer
        Get
            BasePriceLevel = m_iBasePriceLevel
        End Get
        Set(ByVal Value As Integer)
            ' An equal value leaves the field as it was, which ends in the same state as assigning
            ' it.
            If m_iBasePriceLevel <> Value Then
                m_iBasePriceLevel = Value

            End If
        End Set
    End Property

    Public Property BasePriceLevelIsTimed() As Boolean
        Get
            BasePriceLevelIsTimed = m_bBasePriceLevelIsTimed
        End Get
        Set(ByVal Value As Boolean)
            m_bBasePriceLevelIsTimed = Value

        End Set
    End Property

    Public Property TillCashedOffSale() As Long
        Get
            TillCashedOffSale = m_lTillCashedOffSale
        End Get
        Set(ByVal Value As Long)
            m_lTillCashedOffSale = Value
        End Set
    End Property

    Public Property PluShift() As Long
        Get
            PluShift = m_lPluShiftBy
        End Get
        Set(ByVal Value As Long)
            m_lPluShiftBy = Value
        End Set
    End Property
    Public Property PluShiftFunctionNo() As Long
        Get
            PluShiftFunctionNo = m_lPluShiftFunctionNo
        End Get
        Set(ByVal Value As Long)
            m_lPluShiftFunctionNo = Value
        End Set
    End Property

    Public Property PluShiftStaysAfterItem() As Boolean
        Get
            PluShiftStaysAfterItem = m_bPluShiftStaysAfterItem
        End Get
        Set(ByVal Value As Boolean)
            m_bPluShiftStaysAfterItem = Value
        End Set
    End Property

    Public Property ClerkCashedOffSale() As Long
        Get
            ClerkCashedOffSale = m_lClerkCashedOffSale
        End Get
        Set(ByVal Value As Long)
            ' Assignment is skipped when the value is unchanged.
            If Value <> m_lClerkCashedOffSale Then
                m_lClerkCashedOffSale = Value
            End If
        End Set
    End Property

    Public Property FirstClerkSoldItem() As Long
        Get
            FirstClerkSoldItem = m_lFirstClerkSoldItem
        End Get
        Set(ByVal Value As Long)
            ' Assignment is skipped when the value is unchanged.
            If Value <> m_lFirstClerkSoldItem Then
                m_lFirstClerkSoldItem = Value
            End If
        End Set
    End Property

    Public Property OrderKPStatus() As Integer
        Get
            OrderKPStatus = m_iOrderKPStatus
        End Get
        Set(ByVal Value As Integer)
            m_iOrderKPStatus = Value
        End Set
    End Property

    Public Property PrintOrderToKPDateTime() As DateTime
        Get
            PrintOrderToKPDateTime = m_dtPrintOrderToKPDateTime
        End Get
        Set(ByVal Value As DateTime)
            ' Assignment is skipped when the value is unchanged.
            If Value <> m_dtPrintOrderToKPDateTime Then
                m_dtPrintOrderToKPDateTime = Value
            End If
        End Set
    End Property

    Public Property DateCashedOffSale() As DateTime
        Get
            DateCashedOffSale = m_dtDateCashedOffSale
        End Get
        Set(ByVal Value As DateTime)
            m_dtDateCashedOffSale = Value
        End Set
    End Property

    Public Property BusinessDateCashedOffSale() As DateTime
        Get
            BusinessDateCashedOffSale = m_dtBusinessDateCashedOffSale
        End Get
        Set(ByVal Value As DateTime)
            m_dtBusinessDateCashedOffSale = Value
        End Set
    End Property

    Public Property Location() As Integer
        Get
            Location = m_iLocation
        End Get
        Set(ByVal Value As Integer)
            m_iLocation = Value
        End Set
    End Property

    Public Property LastAgeCheck() As Long
        Get
            LastAgeCheck = m_lLastAgeCheck
        End Get
        Set(ByVal Value As Long)
            m_lLastAgeCheck = Value
        End Set
    End Property

    Public ReadOnly Property EngineerTrack() As Boolean
        Get
            EngineerTrack = m_bEngineerTrack
        End Get
    End Property

    ''' <summary>
    ''' Returns False for engineer or training tracks and for paid-out transactions. Refunds also
    ''' return False, but only when bCheckRefunds is set. Any other transaction returns True.
    ''' </summary>
    Public Function ValidEFTTrack(bCheckRefunds As Boolean) As Boolean

        If EngineerTrack = True Then
            Return False
        End If

        If TrainingTrack = True Then
            Return False
        End If

        If bCheckRefunds = True Then
            If RefundFlags.IsRefund = True Then
                Return False
            End If
        End If

        If IsPaidOut = True Then
            Return False
        End If

        Return True
    End Function

    Public Property TrainingTrack() As Boolean
        Get
            TrainingTrack = m_bTrainingTrack
        End Get
        Set(ByVal Value As Boolean)
            m_bTrainingTrack = Value
        End Set
    End Property

    Public Property SuspendedSale() As Boolean
        Get
            SuspendedSale = m_bSuspendedSale
        End Get
        Set(ByVal Value As Boolean)
            m_bSuspendedSale = Value
        End Set
    End Property

    ''' <summary>
    ''' Training is checked first, so a transaction flagged as both training and engineer reports
    ''' eTraining.
    ''' </summary>
    Public ReadOnly Property TransactionMode() As cTransItem.eLineSalesMode
        Get
            If TrainingTrack = True Then
                Return cTransItem.eLineSalesMode.eTraining
            ElseIf EngineerTrack = True Then
                Return cTransItem.eLineSalesMode.eEngineer
            Else
                Return cTransItem.eLineSalesMode.eNormal
            End If
        End Get
    End Property

    ''' <summary>
    ''' The track name is stored on the cTransactionItems entry keyed by the current TransactionPos
    ''' as a string. Both the getter and the setter create the collection and that entry if missing,
    ''' so reading the name can add an entry. The getter returns an empty string rather than
    ''' Nothing.
    ''' </summary>
    Public Property TrackName() As String
        Get
            Dim szEntry As String = CStr(TransactionPos)

            If m_collTransactions Is Nothing = True Then
                m_collTransactions = New cCollection
            End If

            Dim objTIs As cTransactionItems
            If m_collTransactions.Contains(szEntry) Then
                objTIs = m_collTransactions.Item(szEntry)
            Else
                objTIs = New cTransactionItems(TransactionPos)
                m_collTransactions.AddItem(szEntry, objTIs)
            End If

            If objTIs.TrackName Is Nothing = True Then
                Return String.Empty
            Else
                Return objTIs.TrackName
            End If
        End Get
        Set(ByVal Value As String)

            Dim szEntry As String = CStr(TransactionPos)

            If m_collTransactions Is Nothing = True Then
                m_collTransactions = New cCollection
            End If

            Dim objTIs As cTransactionItems
            If m_collTransactions.Contains(szEntry) Then
                objTIs = m_collTransactions.Item(szEntry)
            Else
                objTIs = New cTransactionItems(TransactionPos)
                m_collTransactions.AddItem(szEntry, objTIs)
            End If

            objTIs.TrackName = Value

        End Set
    End Property
#End Region


    ''' <summary>
    ''' Moves the transaction to the area in objSeatingareaRec; a Nothing record means area 0.
    ''' Journal preparation, moving existing lines and the journal header all run only when the area
    ''' actually changes. The revert-back state is reset on every call. When bOnceOnly is set, the
    ''' area in force before the change is recorded so it can be returned to later. The journal's
    ''' area label is updated on every call.
    ''' </summary>
    Public Sub ChangeSeatingArea(objJournal As CustomControl.CustomJournal, objSeatingareaRec As cSeatingAreasRec, szCurrencySymbol As String, _
          ByRef objCurrentClerk As cClerkRec, objThisEcr As cECRRec, objSalesBroadcast As cSalesBroadcast, objCCTV As cCCTVDevice, _
          bOnceOnly As Boolean, ByRef objRearForm As frmRearScreen, bFromRevertBack As Boolean)

        If m_objRevertBackSeatingArea Is Nothing = True Then
            m_objRevertBackSeatingArea = New cRevertBack
        End If
        ' Reset before anything else, so a previous once-only change is forgotten unless this call
        ' records a new one.
        m_objRevertBackSeatingArea.Reset()

        Dim iSeatArea As Integer = 0

        If objSeatingareaRec Is Nothing = False Then
            iSeatArea = objSeatingareaRec.AreaNo
        End If

        If iSeatArea <> m_iSeatingArea Then

            ' The journal is brought up to date before any lines are error-corrected or re-added
            ' below.
            ClearJournalProc(objJournal, objRearForm)

            If m_bWritePickupMarker = True Then
                AddTrackPickupMarker(objJournal, szCurrencySymbol, objCurrentClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
                m_bWritePickupMarker = False
            End If

            If m_bRefreshJournalOnNextKey = True Then
                FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
                m_bRefreshJournalOnNextKey = False
            End If

            '---------------------------------------------------
            ' Change these items to the new seat area
            '---------------------------------------------------
            Dim bAdjustPreviousAreas As Boolean = False
            ' When reverting back, bAdjustPreviousAreas stays False, so existing lines are never
            ' moved on a revert.
            If bFromRevertBack = False Then
                If Not objSeatingareaRec Is Nothing Then
                    bAdjustPreviousAreas = objSeatingareaRec.AdjustPreviousAreas
                End If
            Else
                ' Only yields the rest of the thread's time slice.
                Thread.Sleep(0)
            End If


            If bOnceOnly = True Then
                '---------------------------------------------------------
                ' bOnceOnly is THE LOCATION KEY has been pressed.
                '---------------------------------------------------------
                Dim iTempSeat As Integer = m_iSeatingArea
                ' An area below 1 means none is set yet, so the terminal's default area is
                ' recorded as the one to revert to.
                If iTempSeat < 1 Then
                    iTempSeat = objThisEcr.DefaultSeatArea
                End If

                m_objRevertBackSeatingArea.BackToOffset = iTempSeat
            ElseIf bAdjustPreviousAreas = True Then
                Dim objJournalItem As cTransItem = Nothing
                Dim bJournalwritten As Boolean

                If Me.TransItems Is Nothing = False Then
                    If Me.TransItems.Items Is Nothing = False Then
                        For Each objTItem As cTransItem In Me.TransItems.Items
                            If Not objTItem Is Nothing Then
                                ' Corrected lines and lines already in the target area are left
                                ' alone.
                                If objTItem.ErrorCorrected Then Continue For
                                If objTItem.SeatingArea = iSeatArea Then Continue For

                                '-----------------------------------------------
                                ' Has it been written to the journal before
                                '----------------------------------------------
                                bJournalwritten = objTItem.JournalWritten
                                If bJournalwritten = False Then
                                    ' A line not yet written that has no pending journal entry is
                                    ' treated as written, so it takes the error-correct path.
                                    objJournalItem = GetJournalItem(objTItem.Key)
                                    If objJournalItem Is Nothing Then
                                        bJournalwritten = True
                                    End If
                                End If

                                ' A line already shown on the journal cannot simply be edited. It
                                ' is system error-corrected and then re-added with the new area so
                                ' the change appears as new lines.
                                If bJournalwritten = True Then
                                    '-----------------------------------------------
                                    ' Yes so ERROR the current item and re-add it in
                                    ' with the new seat changes
                                    '-----------------------------------------------
                                    SystemErrorCorrectItem(objCurrentClerk, objTItem, True, Nothing, Nothing, objThisEcr, objJournal)
                                    objTItem.SeatingArea = iSeatArea
                                    AddItemToCollection(objTItem.Quantity, objTItem.StockQuantity, objTItem.TotalValueIgnoreComps, objTItem, String.Empty, True, False, Nothing, Nothing, Nothing)
                                Else
                                    '----------------------------------------------
                                    ' NO so Change the pending list to the new seat area
                                    '----------------------------------------------
                                    objTItem.SeatingArea = iSeatArea
                                    ' For a pending line, the area is changed on both the line and
                                    ' its pending journal entry, so no correction is needed.
                                    If objJournalItem Is Nothing = False Then
                                        objJournalItem.SeatingArea = iSeatArea
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

            End If

            ' The stored area changes here. The header is only written when a record exists, so
            ' moving to area 0 adds no header.
            If m_iSeatingArea <> iSeatArea Then
                m_iSeatingArea = iSeatArea

                '---------------------------------------------
                ' Add journal Header message
                '--------------------------------------------
                If objSeatingareaRec Is Nothing = False Then
                    AddJournalEntry(objSeatingareaRec.Description, eManualJournalTypes.eSeatArea, objThisEcr, objCurrentClerk, 0, 0)
                End If
            End If

        End If

        If objJournal Is Nothing = False Then
            If objSeatingareaRec Is Nothing = False Then
                objJournal.SeatingArea = objSeatingareaRec.Description
            Else
                objJournal.SeatingArea = String.Empty
            End If
        End If


    End Sub

    Public ReadOnly Property SeatingArea() As Integer
        Get
            Return m_iSeatingArea
        End Get
    End Property

    ''' <summary>
    ''' Created on first read, so callers never get Nothing.
    ''' </summary>
    Public ReadOnly Property RevertBackSeatingArea() As cRevertBack
        Get
            If m_objRevertBackSeatingArea Is Nothing = True Then
                m_objRevertBackSeatingArea = New cRevertBack
            End If
            Return m_objRevertBackSeatingArea
        End Get
    End Property

    ''' <summary>
    ''' Totals Quantity over non-corrected PLU lines whose Offset equals lPluNo, and returns 0 when
    ''' there are none.
    ''' </summary>
    Public Function GetPluQty(lPluNo As Long) As Long
        Dim lTemp As Long = 0

        If Me.TransItems Is Nothing = False Then
            If Me.TransItems.Items Is Nothing = False Then
                For Each objTransItem As cTransItem In Me.TransItems.Items
                    If Not objTransItem Is Nothing Then
                        If objTransItem.LineType = cTransItem.eLineTypes.ePLU Then
                            If objTransItem.ErrorCorrected = False Then
                                If objTransItem.Offset = lPluNo Then
                                    lTemp += objTransItem.Quantity
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return lTemp
    End Function

    ''' <summary>
    ''' Error-corrects every live service-charge adjustment line and returns True if any was found.
    ''' With bLogRemoval set, a clone of each line is added as eServiceChargeRemoved and excluded
    ''' from the subtotal, and ServiceChargeRemoved is set, so the removal is recorded. Journal
    ''' preparation only runs when at least one charge exists.
    ''' </summary>
    Public Function RemoveServiceCharge(szAppPath As String, eLog As cLog.eLogType, objJournal As CustomControl.CustomJournal, szCurencySymbol As String, ByRef objClerk As cClerkRec, objThisEcr As cECRRec, objSalesBroadcast As cSalesBroadcast, _
    ByRef objRearForm As frmRearScreen, objRearDisplay As cRearDisplay, objCCTV As cCCTVDevice, bLogRemoval As Boolean, lClerkManagerOverride As Long) As Boolean

        ' Lines are gathered first, so ErrorCorrect and AddItemToCollection run only after the
        ' scan of TransItems has finished.
        Dim arrServiceCharges As ArrayList = New ArrayList

        If Me.TransItems Is Nothing = False Then
            If Me.TransItems.Items Is Nothing = False Then
                For Each objTransItem As cTransItem In Me.TransItems.Items
                    If Not objTransItem Is Nothing Then
                        If objTransItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                            If objTransItem.ErrorCorrected = False Then
                                If objTransItem.IsServiceCharge = True Then
                                    arrServiceCharges.Add(objTransItem)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Dim bRemoved As Boolean = False
        If arrServiceCharges.Count > 0 Then
            bRemoved = True
            '-----------------------------------------------
            ' Clear the journals if necessary
            '-----------------------------------------------
            ClearJournalProc(objJournal, objRearForm)

            If m_bWritePickupMarker = True Then
                AddTrackPickupMarker(objJournal, szCurencySymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
                m_bWritePickupMarker = False
            End If

            If m_bRefreshJournalOnNextKey = True Then
                FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
                m_bRefreshJournalOnNextKey = False
            End If
        End If


        For Each objITem As cTransItem In arrServiceCharges
            If Not objITem Is Nothing Then
                ' Each charge is corrected through ErrorCorrect, using this file's szAppPath,
                ' eLog, clerk and manager-override values.
                ErrorCorrect(szAppPath, eLog, objJournal, szCurencySymbol, objITem, objClerk, objThisEcr, objSalesBroadcast, 2, Nothing, Nothing, objCCTV, True, 0, False, False, lClerkManagerOverride, True, False)
                If bLogRemoval = True Then
                    Dim objNewItem As cTransItem = New cTransItem
                    objNewItem = objITem.Clone
                    objNewItem.LineType = cTransItem.eLineTypes.eServiceChargeRemoved
                    objNewItem.AddToSubTotal = False
                    AddItemToCollection(objNewItem.Quantity, objNewItem.StockQuantity, objNewItem.TotalValueIgnoreComps, objNewItem, String.Empty, True, False, Nothing, Nothing, Nothing)
                    ServiceChargeRemoved = True
                End If
            End If
        Next

        Return bRemoved
    End Function

    ''' <summary>
    ''' Returns the reason on the first non-corrected paid-in or paid-out line, in collection order,
    ''' or 0 when there is none.
    ''' </summary>
    Public ReadOnly Property PaidInOutReasonCode() As Integer
        Get
            If Me.TransItems Is Nothing = False Then
                If Me.TransItems.Items Is Nothing = False Then
                    For Each objITem As cTransItem In Me.TransItems.Items
                        If Not objITem Is Nothing Then
                            If objITem.ErrorCorrected = False Then
                                If objITem.LineType = cTransItem.eLineTypes.ePaidIn Then
                                    Return objITem.PaidOutReason
                                ElseIf objITem.LineType = cTransItem.eLineTypes.ePaidOut Then
                                    Return objITem.PaidOutReason
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns the price level in force now, held separately from BasePriceLevel.
    ''' </summary>
    Public ReadOnly Property PriceLevel() As Integer
        Get
            Return m_iCurrentPriceLevel
        End Get
    End Property


End Class
