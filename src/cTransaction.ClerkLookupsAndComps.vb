' Provides clerk lookups, card masking, comp handling, revert-back of seating area and price
' level, kitchen routing copying and reservation status for a transaction. The clerk properties
' scan the transaction's item lines and resolve clerk IDs through the clerk cache, falling back to
' the clerk who created the sale. ClearJournalForSale and CompTransItem share the same journal
' preamble: clear transient markers, write the pick-up marker once, then refill the journal once.
' Those two one-shot flags are reset after use, so only the first call after they are raised does
' that work. Comping and uncomping an item is bracketed by SystemErrorCorrectItem calls with True
' before the change and False after it.
Option Explicit On
Option Strict On

Imports EposDatabase.cTransaction
Imports System.Text
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports System.Drawing.Imaging
Imports Newtonsoft.Json.Bson
Imports CustomControl


Partial Public Class cTransaction


    Public ReadOnly Property LastActiveClerk() As cClerkRec
        Get
            Dim objClerkRec As cClerkRec = Nothing
            Dim iIndex As Integer
            Dim objClerk As New cClerk

            'Work back from the most recent item to find who sold it
            For iIndex = TransItems.Items().Count - 1 To 0 Step -1
                Dim objItem As cTransItem = CType(TransItems.Items()(iIndex), cTransItem)
                If objItem IsNot Nothing AndAlso objItem.ClerkSoldItem > 0 AndAlso objItem.ClerkSoldItem < 999999997 Then
                    objClerkRec = objClerk.FindCache(objItem.ClerkSoldItem)
                    If objClerkRec IsNot Nothing Then
                        Return objClerkRec
                    End If
                    objClerkRec = New cClerkRec
                    objClerkRec.ClerkID = objItem.ClerkSoldItem
                    objClerkRec.Description = "Clerk " & objItem.ClerkSoldItem
                    Return objClerkRec
                End If
            Next iIndex

            ' Reached only when no line qualified, so objClerkRec is still Nothing here; the
            ' creating clerk is used, and the result stays Nothing if that ID is zero or not
            ' cached.
            If objClerkRec Is Nothing AndAlso ClerkCreatedSale > 0 Then
                objClerkRec = objClerk.FindCache(ClerkCreatedSale)
            End If

            Return objClerkRec
        End Get
    End Property


    ''' <summary>
    ''' Picks the clerk who rang up the most counted lines, where a line counts if it adds to the
    ''' subtotal or is a media line. For example, clerk 5 on three lines and clerk 7 on two gives
    ''' clerk 5.
    ''' </summary>
    Public ReadOnly Property MostUsedClerk() As cClerkRec
        Get
            Dim objClerkRec As cClerkRec = Nothing
            Dim objClerk As New cClerk
            Dim objItem As cTransItem
            ' Keyed by clerk ID; each cTotals holds the clerk ID in lOffset and the line count in
            ' dQty.
            Dim objTable As New Hashtable
            Dim objTotals As cTotals
            Dim dMaxQty As Double
            Dim lMaxClerk As Long
            Dim bInclude As Boolean

            'Count the items each clerk has rung up
            For Each objItem In TransItems.Items()
                If objItem IsNot Nothing AndAlso objItem.ClerkSoldItem > 0 AndAlso objItem.ClerkSoldItem < 999999997 Then
                    bInclude = False
                    If objItem.AddToSubTotal Then
                        bInclude = True
                    End If
                    If objItem.LineType = cTransItem.eLineTypes.eMedia Then
                        bInclude = True
                    End If
                    If bInclude Then
                        If objTable.ContainsKey(objItem.ClerkSoldItem) Then
                            objTotals = CType(objTable(objItem.ClerkSoldItem), cTotals)
                        Else
                            objTotals = New cTotals
                            objTotals.lOffset = objItem.ClerkSoldItem
                            objTable.Add(objItem.ClerkSoldItem, objTotals)
                        End If
                        objTotals.dQty += 1
                    End If
                End If
            Next objItem

            dMaxQty = 0
            lMaxClerk = 0
            For Each objEntry As DictionaryEntry In objTable
                objTotals = CType(objEntry.Value, cTotals)
                ' Strict greater-than means that in a tie the first clerk reached in the
                ' Hashtable's enumeration wins, and that order is not defined by insertion.
                If objTotals.dQty > dMaxQty Then
                    lMaxClerk = objTotals.lOffset
                    dMaxQty = objTotals.dQty
                End If
            Next objEntry

            If lMaxClerk > 0 Then
                objClerkRec = objClerk.FindCache(lMaxClerk)
            End If

            ' Also covers a winning clerk ID that is missing from the cache, not just an empty
            ' table.
            If objClerkRec Is Nothing AndAlso ClerkCreatedSale > 0 Then
                objClerkRec = objClerk.FindCache(ClerkCreatedSale)
            End If

            Return objClerkRec
        End Get
    End Property


    ''' <summary>
    ''' Runs the journal preamble before a new entry is shown. The pick-up marker is written before
    ''' the journal refill, and each flag is cleared after its step so the work happens once per
    ''' raise.
    ''' </summary>
    Public Sub ClearJournalForSale(ByVal objJournal As CustomJournal, _
                                   ByVal szCurrSymbol As String, _
                                   ByVal objClerk As cClerkRec, _
                                   ByVal objThisEcr As cECRRec, _
                                   ByVal objCCTV As cCCTVDevice, _
                                   ByVal objSalesBroadcast As cSalesBroadcast, _
                                   ByRef objRearForm As CustomControl.frmRearScreen)

        Call ClearJournalProc(objJournal, objRearForm)

        'The first thing we now need to do is to add the pick-up marker

        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            Call FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
            m_bRefreshJournalOnNextKey = False
        End If

    End Sub


    ''' <summary>
    ''' Masks characters 7 to 11 and the last character, keeping the rest. For example
    ''' "1234567890123456" becomes "123456*****2345*". Input of ten characters or fewer, or Nothing,
    ''' is returned without masking.
    ''' </summary>
    Public Shared Function MaskCard(ByVal szCardNo As String) As String
        Dim oSB As New StringBuilder(szCardNo)
        Dim [cChar] As Char
        If szCardNo Is Nothing Then Return oSB.ToString
        Dim iCount As Integer

        If szCardNo.Length <= 10 Then Return oSB.ToString()


        ' The builder was seeded with the input for the early returns and is emptied here before
        ' the masked copy is built character by character.
        oSB.Length = 0
        For iCount = 1 To szCardNo.Length
            [cChar] = CChar(Mid$(szCardNo, iCount, 1))
            ' Positions are 1-based because Mid$ is used.
            If iCount >= 7 AndAlso iCount <= 11 Then
                [cChar] = "*"c
            End If
            If iCount = szCardNo.Length Then
                [cChar] = "*"c
            End If
            oSB.Append([cChar].ToString())
        Next
        Return oSB.ToString
    End Function

    ''' <summary>
    ''' Undoes a temporary seating area or price level once the trigger for it has passed. With no
    ''' main PLU, both are checked and a flagged seating area is restored from the cached record at
    ''' BackToOffset, followed by the price level. With a main PLU, only the price level is
    ''' restored, and only when its revert record is marked for the condiment screen.
    ''' </summary>
    Public Sub CheckRevertBack(ByRef objStatusBarBottom As CustomControl.StatusBarControl, _
                               ByRef objJournal As CustomControl.CustomJournal, _
                               ByVal objMainPlu As cTransItem, _
                               ByVal szCurrSymbol As String, _
                               ByVal objClerk As EposDatabase.cClerkRec, _
                               ByVal objThisEcr As EposDatabase.cECRRec, _
                               ByVal objSalesBroadcast As cSalesBroadcast, _
                               ByVal objCCTV As EposDatabase.cCCTVDevice, _
                               ByRef objRearForm As CustomControl.frmRearScreen, _
                               ByRef iCurrentPriceLevel As Integer)

        If objMainPlu Is Nothing Then
            If Not m_objRevertBackSeatingArea Is Nothing Then
                If m_objRevertBackSeatingArea.RevertBack = True Then
                    Dim objSeatingAreas As New cSeatingAreas
                    Dim objRec As cSeatingAreasRec
                    objRec = objSeatingAreas.FindCache(m_objRevertBackSeatingArea.BackToOffset)
                    Call ChangeSeatingArea(objJournal, objRec, szCurrSymbol, objClerk, objThisEcr, objSalesBroadcast, _
                            objCCTV, False, objRearForm, True)
                End If
            End If
            If Not m_objRevertBackPriceLevel Is Nothing Then
                If m_objRevertBackPriceLevel.RevertBack = True Then
                    Call SetPriceLevel(objStatusBarBottom, False, CInt(m_objRevertBackPriceLevel.BackToOffset), _
                          Me.BasePriceLevelIsTimed, objThisEcr, True)
                    ' The caller's price level is passed ByRef and is updated from the field
                    ' SetPriceLevel has just set, keeping the two in step.
                    iCurrentPriceLevel = m_iCurrentPriceLevel

                End If
            End If

        Else
            If Not m_objRevertBackPriceLevel Is Nothing Then
                If m_objRevertBackPriceLevel.RevertBack = True Then
                    If m_objRevertBackPriceLevel.OnCondimentScreen = True Then
                        Call SetPriceLevel(objStatusBarBottom, False, CInt(m_objRevertBackPriceLevel.BackToOffset), _
                            Me.BasePriceLevelIsTimed, objThisEcr, True)
                        iCurrentPriceLevel = m_iCurrentPriceLevel
                    End If
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Sets the kitchen printer (KP) and kitchen video (KV) routing for a new item from the last
    ''' PLU sold. It returns False and leaves objItem unchanged when there is no last PLU; otherwise
    ''' it returns True. Slots 1 to 16 are filled and every sent-quantity counter is reset to zero.
    ''' </summary>
    Public Function SetKPKVProperties(ByVal objLastPluSold As cTransItem, _
                                      ByRef objItem As cTransItem) As Boolean

        SetKPKVProperties = False
        If Not objLastPluSold Is Nothing Then
            ' While an interval with KP redirect is active, routing comes from the interval flags
            ' instead of being copied from the previous PLU.
            If (Me.IntervalFlags.KPRedirect = True) AndAlso (Me.IntervalFlags.Interval > 0) Then

                For iIndex As Integer = 1 To 16
                    objItem.LastSentKPQty(iIndex) = 0
                    objItem.NeedToSendToKP(iIndex) = Me.IntervalFlags.SendToKP(iIndex)
                Next iIndex

            Else

                For iIndex As Integer = 1 To 16
                    objItem.LastSentKPQty(iIndex) = 0
                    objItem.NeedToSendToKP(iIndex) = objLastPluSold.NeedToSendToKP(iIndex)
                Next iIndex

            End If

            ' KV routing is decided separately from KP, so one can follow the interval while the
            ' other copies the last PLU.
            If (Me.IntervalFlags.KVRedirect = True) AndAlso (Me.IntervalFlags.Interval > 0) Then
                For iIndex As Integer = 1 To 16
                    objItem.LastSentKVQty(iIndex) = 0
                    objItem.NeedToSendToKV(iIndex) = Me.IntervalFlags.SendToKV(iIndex)
                Next iIndex
            Else

                For iIndex As Integer = 1 To 16
                    objItem.LastSentKVQty(iIndex) = 0
                    objItem.NeedToSendToKV(iIndex) = objLastPluSold.NeedToSendToKV(iIndex)
                Next iIndex
            End If
            SetKPKVProperties = True
        End If
    End Function


    ''' <summary>
    ''' Comps an item with iCompCode or removes an existing comp. A code below 1 means the item's
    ''' current code, so the codes match and only the uncomp branch can run. Passing 0 therefore
    ''' clears a comp, and does nothing to an uncomped item beyond the journal preamble.
    ''' </summary>
    Public Sub CompTransItem(ByVal szAppPath As String, _
                             ByVal eLog As cLog.eLogType, _
                             ByRef objJournal As CustomControl.CustomJournal, _
                                   ByVal szCurrencySymbolFormatted As String, _
                                   ByVal objTransItem As cTransItem, _
                                   ByVal iCompCode As Integer, _
                                   ByVal objSelected As CustomControl.CustomJournal.CJournalItem, _
                                   ByVal szDetails As String, _
                                   ByVal dValToComp As Decimal, _
                                   ByRef objCurrentClerk As cClerkRec, _
                                   ByVal objThisECR As EposDatabase.cECRRec, _
                                   ByRef objRearform As CustomControl.frmRearScreen, _
                                   ByVal objSalesBroadcast As cSalesBroadcast, _
                                   ByVal objCCTVDevice As cCCTVDevice, _
                                   ByVal objRearDisplay As cRearDisplay, _
                                   ByVal lSecurityClerkOverride As Long)

        'Remove any transient markers

        Call ClearJournalProc(objJournal, objRearform)

        'The first thing we now need to do is to add the pick-up marker

        If m_bWritePickupMarker = True Then
            AddTrackPickupMarker(objJournal, szCurrencySymbolFormatted, objCurrentClerk, objThisECR, objSalesBroadcast, objCCTVDevice, String.Empty)
            m_bWritePickupMarker = False
        End If

        If m_bRefreshJournalOnNextKey = True Then
            Call FillJournal(objJournal, True, objThisECR, False, eJournalAddTypes.eAll, objRearform)
            m_bRefreshJournalOnNextKey = False
        End If

        If iCompCode < 1 Then iCompCode = objTransItem.CompCode
        ' A new code differs from the current one, so any added lines tied to this PLU are
        ' corrected first. They are corrected as system corrections, so their stock is reallocated
        ' before the parent changes.
        If objTransItem.CompCode <> iCompCode Then
            'Re-allocate stock when condiment comped
            Dim iCount2 As Integer = 0
            Dim szArrayS2(0) As String
            Dim objArrayC2(0) As cTransItem

            'Populate the structure with added items
            Call AdjustmentListForPlus(objTransItem, szArrayS2, objArrayC2, iCount2)

            If iCount2 > 0 Then

                'Now Cycle thru the adjustments for the PLUS
                For iCount As Integer = 0 To objArrayC2.Length - 1
                    ' Loops over the full array length as returned by AdjustmentListForPlus, and
                    ' only when it reported at least one adjustment.
                    Call ErrorCorrect(szAppPath, _
                                      eLog, _
                                      objJournal, _
                                      szCurrencySymbolFormatted, _
                                      objArrayC2(iCount), _
                                      objCurrentClerk, _
                                      objThisECR, _
                                      objSalesBroadcast, _
                                      cTransItem.eCorrectionType.eSystemCorrected, _
                                      objRearform, _
                                      objRearDisplay, _
                                      objCCTVDevice, _
                                      False, _
                                      0, _
                                      False, _
                                      False, _
                                      lSecurityClerkOverride, _
                                      True, _
                                      False)
                Next iCount
            End If

            Dim cVal As Decimal

            If objTransItem.CompCode < 1 Then
                cVal = CDec(objTransItem.TotalValueIgnoreComps * -1)
            End If

            ' The item is passed to SystemErrorCorrectItem with True before SetAsComp and with
            ' False after it, so each step sees the item's state before and after the comp.
            Call SystemErrorCorrectItem(objCurrentClerk, objTransItem, True, _
                                        objSalesBroadcast, objCCTVDevice, objThisECR, objJournal)


            Call objTransItem.SetAsComp(iCompCode, dValToComp, szDetails, objCurrentClerk, lSecurityClerkOverride)

            ' The selected journal row holds its own comp code, which is kept in step with the
            ' item so the display matches.
            objSelected.ComplimentaryCode = iCompCode

            Call SystemErrorCorrectItem(objCurrentClerk, objTransItem, False, _
                                        objSalesBroadcast, objCCTVDevice, objThisECR, objJournal)
        Else
            ' Codes are equal here; a non-zero code means the same comp was chosen again, which
            ' removes it using the same True, change, False order with code 0 and empty details.
            If objTransItem.CompCode <> 0 Then


                'Uncomp if we have to
                Dim cVal As Decimal
                cVal = CDec(objTransItem.TotalValueIgnoreComps)

                Call SystemErrorCorrectItem(objCurrentClerk, objTransItem, True, _
                                            objSalesBroadcast, objCCTVDevice, objThisECR, objJournal)
                Call objTransItem.SetAsComp(0, CDec(0), String.Empty, objCurrentClerk, lSecurityClerkOverride)
                objSelected.ComplimentaryCode = 0

                Call SystemErrorCorrectItem(objCurrentClerk, objTransItem, False, _
                                            objSalesBroadcast, objCCTVDevice, objThisECR, objJournal)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Starts from the stored ResStatus and raises it to the highest reservation status set on the
    ''' print group of any live, uncorrected PLU line. Lines with no printer group, or a group
    ''' missing from the cache, are ignored.
    ''' </summary>
    Public ReadOnly Property TableReservationStatus() As cTransaction.eNumResStatus

        Get
            Dim objPrintGroup As New cPrintGroup
            Dim objPrtGrpRec As EposDatabase.cPrintGroupRec

            Dim eTempStatus As cTransaction.eNumResStatus
            eTempStatus = ResStatus

            'Loop thru the Plus and check if any have an overriding status
            For Each objItem As cTransItem In Me.Transaction.Items.Items()
                If objItem.ErrorCorrected = False AndAlso objItem.LineType = cTransItem.eLineTypes.ePLU Then
                    If objItem.PrinterGroup > 0 Then
                        objPrtGrpRec = objPrintGroup.FindCache(objItem.PrinterGroup)
                        If objPrtGrpRec Is Nothing = False Then
                            If objPrtGrpRec.ResStatusCode > eTempStatus Then
                                eTempStatus = objPrtGrpRec.ResStatusCode
                            End If
                        End If
                    End If
                End If
            Next objItem

            ' A bill print time later than the year 1900 counts as a printed bill, raising any
            ' lower status to eBillPrinted.
            If eTempStatus < eNumResStatus.eBillPrinted Then
                If BillPrintTime.Year > 1900 Then
                    eTempStatus = eNumResStatus.eBillPrinted
                End If
            End If

            ' Below hold mode, any PLU counted by PluCount sets the status to eOpen, replacing
            ' whatever value was reached above.
            If eTempStatus < eNumResStatus.eHoldMode Then
                If PluCount(True, True) > 0 Then eTempStatus = eNumResStatus.eOpen
            End If

            Return eTempStatus


        End Get


    End Property

End Class
