' Builds read-only views of a transaction's item lines. It finds lines across the per-position
' collections in m_collTransactions and merges lines by type and offset. It produces receipt lists
' through cPluConsolidator, with optional bill-date, zero-value and condiment handling, and it
' splits a bill by seat by sharing unseated lines and adjustment values among the seats in use. It
' also writes a line-item JSON fragment and totals media, card, discount and amount-to-pay figures
' from TransItems. Both receipt builders must call ProcessItem for every kept line, then
' CompleteItemBasket, and only then read OrderedItems.
Imports EposDatabase.cConstants
Imports Newtonsoft.Json

Partial Public Class cTransaction

#Region "Private Class Properties"

#End Region

#Region "Public Class Interface"

#Region "Public Class Properties"
#Region "Trans Position"
#End Region


#Region "Transaction Items"
    ''' <summary>
    ''' Searches every cTransactionItems in m_collTransactions, not only the current position, and
    ''' returns the first line held under the key. It returns Nothing when the collection or its
    ''' Items is missing or when no position holds the key.
    ''' </summary>
    Public Function FindItem(ByVal szTransItemKey As String) As cTransItem
        Dim objTI As cTransItem
        Dim objT As cTransactionItems

        If Not m_collTransactions Is Nothing Then
            If Not m_collTransactions.Items Is Nothing Then
                For Each objT In m_collTransactions.Items
                    If objT.Items.Contains(szTransItemKey) Then
                        objTI = objT.Items(szTransItemKey)

                        Return objTI
                    End If
                Next
            End If
        End If

        Return Nothing
    End Function
#End Region

#Region "Journal Items"
    ''' <summary>
    ''' Returns the live list rather than a copy, so changes made by callers act on this
    ''' transaction; ClearPendingSales empties this same list.
    ''' </summary>
    Public ReadOnly Property JournalItems() As ArrayList
        Get
            Return m_collJournalItems
        End Get
    End Property
#End Region

#End Region


    ''' <summary>
    ''' Empties the journal list when it exists, then clears CommitToSalesTotalsAtFinal on every
    ''' line in TransItems, whatever its error-corrected state.
    ''' </summary>
    Public Sub ClearPendingSales()
        If m_collJournalItems Is Nothing = False Then
            m_collJournalItems.Clear()
        End If

        For Each objTI As cTransItem In TransItems.Items
            If objTI.CommitToSalesTotalsAtFinal = True Then
                objTI.CommitToSalesTotalsAtFinal = False
            End If
        Next
    End Sub

#Region "GetZapperJSONItems"
    ''' <summary>
    ''' Writes a "LineItems" property and its array by hand, not a complete JSON object, because no
    ''' outer braces are added. It returns an empty string when no line is both not error-corrected
    ''' and added to the subtotal. Every value, numbers included, is written as a quoted string.
    ''' </summary>
    Public ReadOnly Property GetZapperJSONItems As String
        Get
            Dim szJSON As New Text.StringBuilder("")
            Dim sNewL As String = vbLf

            Dim iOrdinal As Integer = 1
            Dim objTI As cTransItem
            Dim arrItems As New ArrayList

            For Each objTI In TransItems.Items
                If objTI.ErrorCorrected = False AndAlso objTI.AddToSubTotal = True Then
                    arrItems.Add(objTI)
                End If
            Next

            If arrItems.Count > 0 Then
                szJSON.Append("""LineItems"":[" & sNewL)

                ' iOrdinal is reused here as a zero-based index, so its starting value of 1 has no
                ' effect. Ordinality is written as index + 1, so three lines get "1", "2" and "3".
                For iOrdinal = 0 To arrItems.Count - 1
                    objTI = arrItems(iOrdinal)

                    szJSON.Append("{" & sNewL)
                    szJSON.Append("""Name"":""" & objTI.Description & """," & sNewL)
                    szJSON.Append("""Quantity"":""" & objTI.Quantity & """," & sNewL)
                    szJSON.Append("""UnitPrice"":""" & objTI.ItemPrice & """," & sNewL)
                    szJSON.Append("""TotalPrice"":""" & objTI.TotalValue & """," & sNewL)
                    szJSON.Append("""Ordinality"":""" & iOrdinal + 1 & """" & sNewL)
                    szJSON.Append("}" & sNewL)

                    ' A comma follows every object except the last. With three lines, commas come
                    ' after the first and second objects only.
                    If iOrdinal <> arrItems.Count - 1 Then
                        szJSON.Append(",")
                    End If

                    szJSON.Append(sNewL)

                Next

                szJSON.Append("]" & sNewL)

            End If

            Return szJSON.ToString
        End Get
    End Property
#End Region

#End Region

#Region "Class Interface - Transaction and Items Functions"

    ''' <summary>
    ''' Works only on the collection for the current TransactionPos and creates and registers an
    ''' empty one when that position is missing, so calling this can add an entry to
    ''' m_collTransactions. Lines that are not error-corrected are merged under a "LineType:Offset"
    ''' key, with Quantity and TotalValue summed.
    ''' </summary>
    Public Function ConsolidatedItems() As cCollection
        Dim objnewList As New cCollection
        Dim objTList As cCollection
        Dim objTItem As cTransItem
        Dim objExistingItem As cTransItem
        Dim objTransItems As cTransactionItems

        ' szKey first holds the position key and is reused below for each line's merge key.
        Dim szKey As String = CStr(TransactionPos)

        If Not m_collTransactions Is Nothing Then
            If m_collTransactions.Contains(szKey) Then
                objTransItems = m_collTransactions.Item(szKey)
            Else
                objTransItems = New cTransactionItems(Me.TransactionPos)
                m_collTransactions.AddItem(szKey, objTransItems)
            End If

            objTList = objTransItems.Items
            If Not objTList Is Nothing Then
                For Each objTItem In objTList.Items
                    If objTItem.ErrorCorrected = False Then
                        szKey = objTItem.LineType & ":" & objTItem.Offset
                        If objnewList.Contains(szKey) Then
                            objExistingItem = objnewList.Item(szKey)
                            objExistingItem.Quantity = objExistingItem.Quantity + objTItem.Quantity
                            objExistingItem.TotalValue = objExistingItem.TotalValue + objTItem.TotalValue
                        Else
                            ' The first line for a key is cloned, so the sums added on later
                            ' matches change the copy and not the transaction's own line. Two
                            ' lines of the same type at offset 12, each quantity 1 and value 2.50,
                            ' give one entry with quantity 2 and value 5.00.
                            objExistingItem = objTItem.Clone
                        End If

                        objnewList(szKey) = objExistingItem
                    End If
                Next
            End If
        End If

        Return objnewList
    End Function

    ''' <summary>
    ''' Filters the lines of TransItems, passes the kept lines to the consolidator, then flattens
    ''' its ordered records into a SortedList. The keys are a running count from 0, so key order is
    ''' exactly the output order.
    ''' </summary>
    Public Function ConsolidatedItems(bWantConsolidated As Boolean, dtBillItemsDate As Date, bDontIncludeZeroValueItems As Boolean, bConsolidateCondiments As Boolean) As SortedList(Of Integer, cTransItem)

        Dim objPluCon As New cPluConsolidator(True, False, False, True, False, bWantConsolidated)
        Dim olistItems As New SortedList(Of Integer, cTransItem)
        Dim bHasCondiments As Boolean = False
        Dim bDate As Boolean = True

        If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then


            For Each objTItem As cTransItem In Me.TransItems.Items
                If objTItem IsNot Nothing Then
                    If objTItem.ErrorCorrected = False Then
                        ' The flag is set when the line has a CompCode above zero or when
                        ' condiment consolidation is off. Its only use below is to stop a
                        ' zero-value line from being hidden.
                        If objTItem.CompCode > 0 OrElse bConsolidateCondiments = False Then
                            bHasCondiments = True
                        Else
                            bHasCondiments = False
                        End If

                        bDate = True

                        ' The date filter runs only when the requested date's year is after 1900,
                        ' so passing a default Date turns it off. When it runs, it keeps only
                        ' lines whose LastBillPrintTime equals the requested date exactly.
                        If dtBillItemsDate.Year > 1900 Then
                            If objTItem.LastBillPrintTime <> dtBillItemsDate Then
                                bDate = False
                            End If
                        End If

                        If bDate = True Then

                            ' A zero-value line marked DontShowOnReceiptIfZeroValue is dropped
                            ' only when the flag above is False. That happens when CompCode is 0
                            ' and condiment consolidation is on.
                            If bDontIncludeZeroValueItems = True Then
                                'eg for display on JF
                                If objTItem.TotalValue = 0.0 Then
                                    If objTItem.DontShowOnReceiptIfZeroValue = True Then
                                        If bHasCondiments = False Then
                                            bDate = False
                                        End If
                                    End If
                                End If
                            End If

                        End If

                        If bDate = True Then
                            objPluCon.ProcessItem(objTItem)
                        End If
                    End If
                End If
            Next
        End If

        ' Must run after every ProcessItem call and before OrderedItems is read.
        objPluCon.CompleteItemBasket()

        Dim lst = objPluCon.OrderedItems

        If Not lst Is Nothing Then
            olistItems.Clear()
            Dim iCount As Integer = 0
            For Each objPlu As cPluConsolidator.cPluConsolidatedRec In lst
                olistItems.Add(iCount, objPlu.TransItem)
                iCount = iCount + 1

                Dim bConvertCondimentstoPlu As Boolean = False

                ' Condiment records are folded into their parent only when condiment consolidation
                ' is requested and the parent line allows it. Folding adds each condiment's
                ' TotalValueIgnoreComps, CompValue and PluWeight to the parent. Otherwise the
                ' condiments follow the parent under the next keys: a parent at 0 with two
                ' condiments uses keys 1 and 2, and the next parent gets 3.
                If bConsolidateCondiments = True Then
                    bConvertCondimentstoPlu = objPlu.TransItem.ConsolidateCondimentItemsOnReceipt
                End If

                If bConvertCondimentstoPlu = True Then
                    For Each objP As cPluConsolidator.cPluRec In objPlu.CondimentPlus
                        objPlu.TransItem.TotalValueIgnoreComps = objPlu.TransItem.TotalValueIgnoreComps + objP.TransactionItem.TotalValueIgnoreComps
                        objPlu.TransItem.CompValue += objP.TransactionItem.CompValue
                        objPlu.TransItem.PluWeight = objPlu.TransItem.PluWeight + objP.TransactionItem.PluWeight
                    Next
                Else
                    For Each objP As cPluConsolidator.cPluRec In objPlu.CondimentPlus
                        olistItems.Add(iCount, objP.TransactionItem)
                        iCount = iCount + 1
                    Next
                End If

            Next
        End If
       
        Return olistItems
    End Function

    ''' <summary>
    ''' For a PLU line, walks its adjustment keys that are not corrected and finds each adjustment
    ''' line through FindItem, which searches all positions. It adds this seat's part of the
    ''' adjustment value to one entry per adjustment in arrSeatItems.
    ''' </summary>
    Private Sub PortionDiscProc(ByVal objItem As cTransItem, ByRef arrSeatItems As ArrayList, ByVal iSeatNo As Integer, ByVal arrSeatsUsed As ArrayList)
        Dim objListAdj As cAdjustmentTotal
        Dim objSeatItem As cTransItem
        Dim objExisting As cTransItem

        If objItem.LineType = cTransItem.eLineTypes.ePLU Then
            For Each objListAdj In objItem.AdjustMentKeys.Items
                If objListAdj.bCorrected = False Then
                    objSeatItem = Me.FindItem(objListAdj.szKey)
                    If objSeatItem IsNot Nothing Then
                        objExisting = Nothing
                        For Each objTran As cTransItem In arrSeatItems
                            If objTran.Key = objSeatItem.Key Then
                                objExisting = objTran
                                Exit For
                            End If
                        Next

                        ' An adjustment not yet in the seat list is added as a clone with its
                        ' value set to zero. Shares from every line it applies to then build up
                        ' from zero rather than from the adjustment's full value.
                        If objExisting Is Nothing Then
                            'Must be a "No Seat"
                            objExisting = objSeatItem.Clone
                            objExisting.TotalValue = 0
                            arrSeatItems.Add(objExisting)
                        End If

                        Dim dTmp As Double

                        ' An adjustment belonging to this seat counts in full. Any other
                        ' adjustment, including one on seat 0, contributes only this seat's share
                        ' as worked out by MakeValue.
                        If objSeatItem.SeatNo = iSeatNo Then
                            dTmp = objListAdj.dValue
                        Else
                            'Remove  this items fair share from his discount
                            dTmp = MakeValue(objListAdj.dValue, arrSeatsUsed, iSeatNo)
                        End If

                        objExisting.TotalValue += dTmp
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Splits dTotal across the seats in arrSeatsUsed in list order. Each seat except the last gets
    ''' cUtilities.RoundDown(dTotal / count, 2), and the last seat gets what remains, so the shares
    ''' add back to dTotal. If RoundDown turns 10.00 / 3 into 3.33, the seats get 3.33, 3.33 and
    ''' 3.34. A zero total, a list of one seat or fewer, or a seat not in the list returns the whole
    ''' dTotal.
    ''' </summary>
    Private Function MakeValue(dTotal As Double, arrSeatsUsed As ArrayList, ByVal iSeatNo As Integer) As Decimal
        If dTotal = 0 Then Return dTotal

        Dim iTotal As Integer
        iTotal = arrSeatsUsed.Count

        If iTotal <= 1 Then Return dTotal

        Dim dMin As Decimal = cUtilities.RoundDown(dTotal / iTotal, 2)
        Dim dRunningTotal As Double

        Dim dN As Decimal
        dRunningTotal = dTotal

        For iSeat As Integer = 0 To arrSeatsUsed.Count - 1
            If iSeat = arrSeatsUsed.Count - 1 Then
                dN = dRunningTotal
            Else
                dN = dMin
            End If

            ' The list holds seat numbers as objects, and each is compared with the requested
            ' seat.
            If arrSeatsUsed(iSeat) = iSeatNo Then
                Return dN
            End If

            ' The remainder is tracked so the last seat absorbs any rounding difference.
            dRunningTotal = dRunningTotal - dN
        Next

        'default
        Return dTotal
    End Function

    ''' <summary>
    ''' Builds one seat's bill in three passes. The first collects the distinct seat numbers above 0
    ''' from live sale lines, in first-seen order; that order decides which seat takes the rounding
    ''' remainder in MakeValue. The second gathers this seat's own lines plus shares of seat 0 lines
    ''' and of adjustments. The third totals and filters them, then consolidates them as in the
    ''' other overload.
    ''' </summary>
    Public Function ConsolidatedItemsForSeat(bWantConsolidated As Boolean, dtBillItemsDate As Date, bDontIncludeZeroValueItems As Boolean, bConsolidateCondiments As Boolean, iSeatNo As Integer, ByRef dSaleTotal As Double, ByRef dTotalTakings As Double) As SortedList(Of Integer, cTransItem)

        Dim objPluCon As New cPluConsolidator(True, False, False, True, False, bWantConsolidated)
        Dim olistItems As New SortedList(Of Integer, cTransItem)
        Dim bHasCondiments As Boolean = False
        Dim bDate As Boolean = True

        Dim olistSeatsItems As New ArrayList
        Dim arrSeatsUsed As New ArrayList

        ' The ByRef totals are reset so they reflect only this call.
        dSaleTotal = 0
        dTotalTakings = 0

        If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then

            For Each objTItem As cTransItem In Me.TransItems.Items
                If objTItem IsNot Nothing Then
                    If objTItem.ErrorCorrected = False Then
                        If objTItem.AddToSubTotal = True Then
                            If objTItem.SeatNo > 0 AndAlso arrSeatsUsed.Contains(objTItem.SeatNo) = False Then
                                arrSeatsUsed.Add(objTItem.SeatNo)
                            End If
                        End If
                    End If
                End If
            Next

        End If

        For Each objTItem As cTransItem In Me.TransItems.Items
            If objTItem IsNot Nothing Then
                If objTItem.ErrorCorrected = False Then
                    ' Adjustment lines are not added directly; they reach the seat list only
                    ' through PortionDiscProc, as shares.
                    If objTItem.LineType <> cTransItem.eLineTypes.eAdjustment Then
                        If objTItem.SeatNo = iSeatNo Then
                            olistSeatsItems.Add(objTItem)
                            PortionDiscProc(objTItem, olistSeatsItems, iSeatNo, arrSeatsUsed)
                        End If
                        ' A seat 0 line is cloned, and its TotalValue and MediaBaseValue are
                        ' replaced by this seat's share. With two seats in use, a 7.00 unseated
                        ' line gives 3.50 to each seat.
                        If objTItem.SeatNo = 0 Then
                            Dim objNew As cTransItem = objTItem.Clone
                            Dim dTmp As Double = MakeValue(objTItem.TotalValue, arrSeatsUsed, iSeatNo)
                            objNew.TotalValue = dTmp
                            dTmp = MakeValue(objTItem.MediaBaseValue, arrSeatsUsed, iSeatNo)
                            objNew.MediaBaseValue = dTmp
                            olistSeatsItems.Add(objNew)
                            PortionDiscProc(objNew, olistSeatsItems, iSeatNo, arrSeatsUsed)
                        End If
                    End If
                End If
            End If
        Next

        ' Sale and takings totals are summed before the date and zero-value filters, so lines
        ' hidden by those filters still count. The takings total adds MediaBaseValue of media
        ' lines, and the sale total adds TotalValue of subtotal lines.
        For Each objTItem As cTransItem In olistSeatsItems
            If objTItem.ErrorCorrected = False Then
                If objTItem.LineType = cTransItem.eLineTypes.eMedia Then
                    dTotalTakings = dTotalTakings + objTItem.MediaBaseValue
                End If

                If objTItem.AddToSubTotal = True Then
                    dSaleTotal = dSaleTotal + objTItem.TotalValue
                End If

                ' Here the flag depends on CompCode alone. Unlike the other overload, turning off
                ' condiment consolidation does not set it.
                If objTItem.CompCode > 0 Then
                    bHasCondiments = True
                Else
                    bHasCondiments = False
                End If

                bDate = True

                If dtBillItemsDate.Year > 1900 Then
                    If objTItem.LastBillPrintTime <> dtBillItemsDate Then
                        bDate = False
                    End If
                End If

                If bDate = True Then

                    If bDontIncludeZeroValueItems = True Then
                        'eg for display on JF
                        If objTItem.TotalValue = 0.0 Then
                            If objTItem.DontShowOnReceiptIfZeroValue = True Then
                                If bHasCondiments = False Then
                                    bDate = False
                                End If
                            End If
                        End If
                    End If

                End If

                If bDate = True Then
                    objPluCon.ProcessItem(objTItem)
                End If
            End If
        Next

            ' As above, CompleteItemBasket must come after every ProcessItem call and before
            ' OrderedItems is read.
            objPluCon.CompleteItemBasket()

            Dim lst = objPluCon.OrderedItems

            If Not lst Is Nothing Then
                olistItems.Clear()
                Dim iCount As Integer = 0
                For Each objPlu As cPluConsolidator.cPluConsolidatedRec In lst
                    olistItems.Add(iCount, objPlu.TransItem)
                    iCount = iCount + 1
                    Dim bConvertCondimentstoPlu As Boolean = False

                    If bConsolidateCondiments = True Then
                        bConvertCondimentstoPlu = objPlu.TransItem.ConsolidateCondimentItemsOnReceipt
                    End If

                    If bConvertCondimentstoPlu = True Then
                        For Each objP As cPluConsolidator.cPluRec In objPlu.CondimentPlus
                            objPlu.TransItem.TotalValueIgnoreComps = objPlu.TransItem.TotalValueIgnoreComps + objP.TransactionItem.TotalValueIgnoreComps
                            objPlu.TransItem.CompValue += objP.TransactionItem.CompValue
                            objPlu.TransItem.PluWeight = objPlu.TransItem.PluWeight + objP.TransactionItem.PluWeight
                        Next
                    Else
                        For Each objP As cPluConsolidator.cPluRec In objPlu.CondimentPlus
                            olistItems.Add(iCount, objP.TransactionItem)
                            iCount = iCount + 1
                        Next
                    End If
                Next
            End If

            Return olistItems
    End Function


    ''' <summary>
    ''' Collects live media lines from TransItems. In consolidated mode, lines are merged under a
    ''' "LineType:Offset:ErrorCorrected" key with Quantity and TotalValue summed into a clone of the
    ''' first. Since only lines that are not corrected get here, the last part of the key is always
    ''' False. Otherwise each line is cloned under keys "0", "1" and so on, in list order.
    ''' </summary>
    Public Function Medias(ByVal bWantConsolidated As Boolean) As cCollection
        Dim objMList As New cCollection
        Dim objMItem As cTransItem
        Dim objTItem As cTransItem
        Dim szKey As String

        If bWantConsolidated = True Then
            For Each objTItem In Me.TransItems.Items
                If (Not objTItem Is Nothing AndAlso objTItem.LineType = cTransItem.eLineTypes.eMedia) AndAlso objTItem.ErrorCorrected = False Then
                    szKey = CStr(objTItem.LineType) & ":" & CStr(objTItem.Offset) & ":" & CStr(objTItem.ErrorCorrected)
                    If objMList.Contains(szKey) Then
                        objMItem = objMList.Item(szKey)

                        objMItem.Quantity = objMItem.Quantity + objTItem.Quantity
                        objMItem.TotalValue = objMItem.TotalValue + objTItem.TotalValue
                    Else
                        objMItem = New cTransItem
                        objMItem = objTItem.Clone

                        objMList.AddItem(szKey, objMItem)
                    End If
                End If
            Next
        Else
            Dim i As Integer = 0

            For Each objTItem In Me.TransItems.Items
                If (Not objTItem Is Nothing AndAlso objTItem.LineType = cTransItem.eLineTypes.eMedia) AndAlso objTItem.ErrorCorrected = False Then
                    szKey = CStr(i)
                    objMItem = New cTransItem
                    objMItem = objTItem.Clone
                    objMList.AddItem(szKey, objMItem)
                    i += 1
                End If
            Next

        End If

        Return objMList
    End Function

    Public Property LocalMode As Boolean
        Get
            Return m_bCreatedInLocalMode
        End Get
        Set(value As Boolean)
            m_bCreatedInLocalMode = value
        End Set
    End Property

    Public Property Offset As Long
        Get
            Return m_lOffset
        End Get
        Set(ByVal Value As Long)
            m_lOffset = Value
        End Set
    End Property

    Public Sub SetTransactionGUID(szNewGUID As String)
        m_szTrasnsactionGUID = szNewGUID
    End Sub

    ''' <summary>
    ''' Returns an empty string instead of Nothing when no GUID has been set through
    ''' SetTransactionGUID.
    ''' </summary>
    Public ReadOnly Property TransactionGUID() As String
        Get
            If m_szTrasnsactionGUID Is Nothing Then Return String.Empty

            Return m_szTrasnsactionGUID
        End Get
    End Property

    ''' <summary>
    ''' Like TransactionGUID, reads back an empty string when the value is unset or set to Nothing.
    ''' </summary>
    Public Property Recalled_TransactionGUID() As String
        Get
            If m_szRecalledTrasnsactionGUID Is Nothing Then Return String.Empty

            Return m_szRecalledTrasnsactionGUID
        End Get
        Set(ByVal Value As String)
            m_szRecalledTrasnsactionGUID = Value
        End Set
    End Property

    Public Property RecalledTransaction() As Boolean
        Get
            Return m_bRecalledTransaction
        End Get
        Set(ByVal Value As Boolean)
            m_bRecalledTransaction = Value
        End Set
    End Property

    ''' <summary>
    ''' The number is taken from cRCount.NextRCount on the first read while the stored value is
    ''' below 1 and is kept after that, so simply reading this property can use up a number.
    ''' </summary>
    Public ReadOnly Property RCount() As Long
        Get
            If m_lRCount < 1 Then
                m_lRCount = cRCount.NextRCount()
            End If

            Return m_lRCount
        End Get
    End Property

    Public Property TrackType() As eTrackType
        Get
            Return m_eTrackType
        End Get
        Set(ByVal Value As eTrackType)
            If Not (m_eTrackType = Value) Then
                m_eTrackType = Value
            End If
        End Set
    End Property

    Public Property TrackStatus() As eTrackStatus
        Get
            Return m_eTrackStatus
        End Get
        Set(ByVal Value As eTrackStatus)
            m_eTrackStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Iterates a shallow copy of the item list, so changes to the live list during the loop do not
    ''' affect it. Subtotal lines add their TotalValue and media lines that are not PrePay subtract
    ''' their MediaBaseValue, with each step passed through FormatDouble. Sales of 12.50 and 3.00
    ''' with a 10.00 non-prepay media give 5.50. An exception ends the loop quietly and returns the
    ''' total reached so far.
    ''' </summary>
    Public ReadOnly Property TotalToPayWithoutPrePay() As Double

        Get
            Dim dblBaseTotal As Double = 0.0

            Dim TransItems As ArrayList = CType(Me.TransItems.Items.Clone, ArrayList)

            Try

                For Each objTI As cTransItem In TransItems
                    If Not objTI Is Nothing Then
                        If objTI.ErrorCorrected = False Then
                            If objTI.AddToSubTotal = True Then
                                dblBaseTotal = cUtilities.FormatDouble(dblBaseTotal + objTI.TotalValue)
                            End If
                            If objTI.LineType = cTransItem.eLineTypes.eMedia Then
                                If objTI.PrePay = False Then
                                    dblBaseTotal = cUtilities.FormatDouble(dblBaseTotal - objTI.MediaBaseValue)
                                End If
                            End If
                        End If
                    End If
                Next

            Catch ex As Exception

            End Try

            Return dblBaseTotal
        End Get
    End Property

    ''' <summary>
    ''' Matches live media lines of the given card type. An empty card number matches any card, and
    ''' number comparison ignores case. Later matches overwrite earlier ones, so the last matching
    ''' line's balance is returned, or 0 when none match.
    ''' </summary>
    Public Function GetCardBalance(szGiftCardNo As String, eType As cTransItem.eCardType) As Double
        Dim dBalance As Double
        Dim bIsThisOne As Boolean

        dBalance = 0.0

        For Each objTI As cTransItem In Me.TransItems.Items
            If objTI IsNot Nothing AndAlso objTI.ErrorCorrected = False AndAlso objTI.LineType = EposDatabase.cTransItem.eLineTypes.eMedia AndAlso objTI.CardTypeUsed = eType Then
                bIsThisOne = True
                If szGiftCardNo.Length > 0 AndAlso objTI.CardNoUsed.ToLower <> szGiftCardNo.ToLower Then bIsThisOne = False
                If bIsThisOne = True Then
                    dBalance = objTI.CardBalance
                End If
            End If
        Next

        Return dBalance
    End Function

    ''' <summary>
    ''' Uses the same matching as GetCardBalance and returns the last match's expiry date, or the
    ''' default Date when none match.
    ''' </summary>
    Public Function GetCardExpireDate(szGiftCardNo As String, eType As cTransItem.eCardType) As Date
        Dim dtExpire As Date
        Dim bIsThisOne As Boolean

        For Each objTI As cTransItem In Me.TransItems.Items
            If objTI IsNot Nothing AndAlso objTI.ErrorCorrected = False AndAlso objTI.LineType = EposDatabase.cTransItem.eLineTypes.eMedia AndAlso objTI.CardTypeUsed = eType Then
                bIsThisOne = True
                If szGiftCardNo.Length > 0 AndAlso objTI.CardNoUsed.ToLower <> szGiftCardNo.ToLower Then bIsThisOne = False
                If bIsThisOne = True Then
                    dtExpire = objTI.CardExpireDate
                End If
            End If
        Next

        Return dtExpire

    End Function

    ''' <summary>
    ''' Returns the highest TransPos among the position collections, or 0 when there are none or
    ''' none is positive.
    ''' </summary>
    Public ReadOnly Property MaxTransPos As Integer
        Get
            Dim iMax As Integer = 0
            If Not m_collTransactions Is Nothing Then
                If Not m_collTransactions.Items Is Nothing Then
                    Dim objT As cTransactionItems
                    For Each objT In m_collTransactions.Items
                        If objT.TransPos > iMax Then
                            iMax = objT.TransPos
                        End If
                    Next
                End If
            End If

            Return iMax
        End Get
    End Property

    ''' <summary>
    ''' Minutes between creation and cash-off, rounded to two places, so 90 seconds gives 1.5. Any
    ''' exception gives 0.
    ''' </summary>
    Public ReadOnly Property SaleDurationMins As Double
        Get
            Dim dblDur As Double
            Try
                Dim tspDiff As TimeSpan = Me.DateCashedOffSale - Me.TimeCreated
                dblDur = tspDiff.TotalMinutes
            Catch ex As Exception
                dblDur = 0.0
            End Try
            Return Math.Round(dblDur, 2)
        End Get
    End Property

    ''' <summary>
    ''' Sums TotalValue of adjustment lines that are not error-corrected, with each sign taken as
    ''' stored on the lines.
    ''' </summary>
    Public ReadOnly Property TotalDiscount As Double
        Get
            Dim dblTotal As Double = 0.0

            For Each objTI As cTransItem In Me.TransItems.Items
                If Not objTI Is Nothing AndAlso objTI.ErrorCorrected = False Then
                    If objTI.LineType = cTransItem.eLineTypes.eAdjustment Then
                        dblTotal = dblTotal + objTI.TotalValue
                    End If
                End If
            Next

            Return dblTotal
        End Get
    End Property

#End Region
End Class
