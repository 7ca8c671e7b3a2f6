' Answers questions about the line items of the open transaction (Me.TransItems) or of every
' transaction held in m_collTransactions: counts, subtotals, the loyalty-qualifying balance, and
' lookups by line type, key, reference or TransPos. m_collTransactions holds cTransactionItems
' entries, each with a TransPos, a CashedOff flag and its own Items collection, and the TransPos
' overloads use it to reach lines of a transaction other than the current one. Most queries skip
' error-corrected lines, and each states its own exceptions. Single lookups return the first match
' or Nothing, list queries return an ArrayList that may be empty, and the cGotLineItemRec queries
' return Nothing when nothing matches. LoyaltyQualifyBalance can set NoLoyaltyPointsOnItem on
' media lines, which NoPointsMediaUsed reads afterwards, so the order of those calls changes what
' the property reports.
Option Strict Off
Option Explicit On

Imports EposDatabase.cDisplay
Imports EposDatabase.cInventory
Imports EposDatabase.cItem
Imports EposDatabase.cPlu
Imports EposDatabase.cMedia
Imports EposDatabase.cPluMod
Imports EposDatabase.cPrinterControl
Imports EposDatabase.cServerType
Imports EposDatabase.cItemStat
Imports EposDatabase.cPMCJournal
Imports EposDatabase.cPole
Imports EposDatabase.cServer
Imports EposDatabase.cWrittenOffServices
Imports EposDatabase.cDocket
Imports EposDatabase.cTerminal
Imports EposDatabase.cRoomCharges
Imports EposDatabase.cCurrencyRec
Imports EposDatabase.cTransactionItems
Imports EposDatabase.cMediaRec
Imports EposDatabase.cOPOSPoleDisplay
Imports EposDatabase.cTransData
Imports EposDatabase.cTransCrypt
Imports EposDatabase.cPayLink
Imports EposDatabase.cLoyaltyPointsResult


Imports EposDatabase.cTransItemDiscount
Imports EposDatabase.cTransItemSeating


Partial Public Class cTransaction

#Region "Functions/Routines"

    ''' <summary>
    ''' Counts media lines plus every other line with AddToSubTotal set, either across every
    ''' transaction in m_collTransactions (bAllTransactions True) or only in the current TransItems.
    ''' Null lines are skipped, but error-corrected lines are not filtered out here. For example,
    ''' two PLU lines that add to the subtotal, one info line that does not, and one media line give
    ''' a count of 3.
    ''' </summary>
    Public Function ItemsCount(ByVal bAllTransactions As Boolean) As Long
        Dim iItems As Long
        Dim objTransItem As cTransItem

        If bAllTransactions = True Then

            ' If the collection or its Items is Nothing, the all-transactions branch adds nothing
            ' and the method returns 0.
            If m_collTransactions Is Nothing = False Then

                If m_collTransactions.Items Is Nothing = False Then

                    For Each objTransaction As cTransactionItems In m_collTransactions.Items
                        For Each objTransItem In objTransaction.Items.Items
                            If objTransItem Is Nothing = False Then
                                ' Media lines are counted whatever their AddToSubTotal flag says;
                                ' other lines only count when they feed the subtotal.
                                If objTransItem.LineType = cTransItem.eLineTypes.eMedia Then
                                    iItems += 1
                                Else
                                    If objTransItem.AddToSubTotal = True Then
                                        iItems += 1
                                    End If
                                End If
                            End If
                        Next objTransItem
                    Next objTransaction

                End If

            End If
        Else
            ' Just this transaction
            For Each objTransItem In Me.TransItems.Items
                ' This branch applies the same counting rule as the all-transactions branch, but
                ' only to the current transaction.
                If objTransItem Is Nothing = False Then
                    If objTransItem.LineType = cTransItem.eLineTypes.eMedia Then
                        iItems += 1
                    Else
                        If objTransItem.AddToSubTotal = True Then
                            iItems += 1
                        End If
                    End If
                End If
            Next objTransItem
        End If

        Return iItems

    End Function

    ''' <summary>
    ''' True as soon as one live media line (not error-corrected, no credit type) carries
    ''' NoLoyaltyPointsOnItem. LoyaltyQualifyBalance(False) sets that flag on certain loyalty media,
    ''' so calling it first can turn this result from False to True.
    ''' </summary>
    Public ReadOnly Property NoPointsMediaUsed() As Boolean
        Get
            ' Any exception during the scan is swallowed, and the property then falls through to
            ' False.
            Try
                'PRJ-1983
                If Me.TransItems Is Nothing = False Then
                    If Me.TransItems.Items Is Nothing = False Then
                        For Each objLine As cTransItem In Me.TransItems.Items
                            If objLine Is Nothing = False Then
                                If objLine.ErrorCorrected = False AndAlso objLine.CreditType = cTransItem.eCreditType.eNONE AndAlso objLine.LineType = cTransItem.eLineTypes.eMedia Then
                                    If objLine.NoLoyaltyPointsOnItem = True Then Return True
                                End If
                            End If
                        Next

                    End If
                End If
            Catch ex As Exception

            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds a cLoyaltyPointsResult from the current lines, skipping error-corrected, recalled and
    ''' credit lines. It adds up the adjusted value, bonus points and quantity of PLU lines that
    ''' earn points. It also collects a no-points deduction from media paid with loyalty-type or
    ''' no-points tenders, which DRS item lines reduce. It then caps the deduction at the loyalty
    ''' total and returns the difference as m_dQualBalance.
    ''' </summary>
    Public Function LoyaltyQualifyBalance(ByVal bAddPointsOnRedeem As Boolean) As cLoyaltyPointsResult
        'NOTE - Any changes here should ALSO be made to TransPOS

        'Will determine what amounts are qualifying to loyalty points e.g. meals vs drinks, etc.
        Dim objResult As New cLoyaltyPointsResult
        ' Holds the bonus points of the line currently being read. It is negated for refunds so
        ' those points are taken back.
        Dim iItemPoints As Integer 'PRJ-1215


        'Loop through and sum anything which is not linked to a plu below - just the sales plu, etc.

        Try 'PRJ-1983
            If Me.TransItems Is Nothing = False Then
                If Me.TransItems.Items Is Nothing = False Then
                    For Each objLine As cTransItem In Me.TransItems.Items
                        If objLine Is Nothing = False Then
                            If objLine.ErrorCorrected = False AndAlso objLine.IsRecalled = False AndAlso objLine.CreditType = cTransItem.eCreditType.eNONE Then

                                iItemPoints = objLine.LoyaltyBonusPoints  'PRJ-1215
                                ' For example, a line with 5 bonus points contributes +5 on a sale
                                ' and -5 on a refund. Zero or negative bonus points are never
                                ' flipped.
                                If objLine.LoyaltyBonusPoints > 0 AndAlso Me.RefundFlags.IsRefund = True Then
                                    'PRJ-1215 - If Im a refund and I have item bonus points then take them away!!!
                                    iItemPoints *= -1
                                End If

                                Select Case objLine.LineType

                                    Case cTransItem.eLineTypes.ePLU

                                        ' A PLU line flagged NoLoyaltyPointsOnItem adds nothing to
                                        ' the total, the bonus points or the quantity.
                                        If objLine.NoLoyaltyPointsOnItem = False Then
                                            'PRJ-1983
                                            objResult.m_dLoyaltyTotal += objLine.AdjustedValue(True)
                                            objResult.m_iBonusPoints += iItemPoints 'PRJ-1215
                                            objResult.m_iItemQty += objLine.Quantity 'PRJ-1590
                                        End If

                                    ' A DRS item line lowers the no-points deduction by its
                                    ' TotalValue, which raises the final qualifying balance by the
                                    ' same amount.
                                    Case cTransItem.eLineTypes.eDrsItem
                                        objResult.m_dNoPointsMediaTotal -= objLine.TotalValue      'PRJ-2889 

                                    Case cTransItem.eLineTypes.eMedia
                                        ' On media lines SalesGroup holds the media type number,
                                        ' so it is cast to the media type enum here.
                                        Dim objType As cMediaRec.eNumMediaTypes = CType(objLine.SalesGroup, cMediaRec.eNumMediaTypes)

                                        ' When points are not awarded on redemption, three loyalty
                                        ' media types get NoLoyaltyPointsOnItem set on the line
                                        ' object itself. The flag stays on the line after this
                                        ' call returns and is picked up by the check below in the
                                        ' same pass.
                                        If bAddPointsOnRedeem = False Then
                                            If objType = cMediaRec.eNumMediaTypes.PELVIVIOLOYALTY Then
                                                objLine.NoLoyaltyPointsOnItem = True
                                            End If
                                            If objType = cMediaRec.eNumMediaTypes.GIVEXLOYALTY Then objLine.NoLoyaltyPointsOnItem = True
                                            'PRJ-1652
                                            If objType = cMediaRec.eNumMediaTypes.ATREEMOLOYALTY Then 'PRJ-1543 'PRJ-2159
                                                objLine.NoLoyaltyPointsOnItem = True 'Set here otherwise NoPoints stuff below will not trigger
                                                ' For this media type, the base value is also added
                                                ' to the burnt total, in addition to the no-points
                                                ' deduction below.
                                                objResult.m_dAtreemoLoyaltyBurntTotal += objLine.MediaBaseValue    'PRJ-2889
                                            End If
                                        End If

                                        ' Any flagged media line is deducted, whether it was
                                        ' flagged just above or earlier.
                                        If objLine.NoLoyaltyPointsOnItem = True Then
                                            'PRJ-1543
                                            objResult.m_dNoPointsMediaTotal += objLine.MediaBaseValue 'PRJ-1543
                                        End If

                                End Select

                            End If

                        End If

                    Next

                End If
            End If
        Catch ex As Exception

        End Try

        ' The comparison works on sign-flipped copies during a refund, when both totals are
        ' negative, so the cap compares sizes in the same direction.
        Dim dOne As Double = objResult.m_dNoPointsMediaTotal
        Dim dTwo As Double = objResult.m_dLoyaltyTotal
        If Me.RefundFlags.IsRefund = True Then
            dOne *= -1
            dTwo *= -1
        End If
        ' The deduction is capped at the loyalty total so the balance cannot go past zero. For
        ' example, a total of 20 with 25 of no-points media sets the deduction to 20 and gives a
        ' balance of 0. For a refund with -20 and -25, the copies are 25 > 20, so the deduction
        ' becomes -20 and the balance is again 0.
        If dOne > dTwo Then 'PRJ-1202
            objResult.m_dNoPointsMediaTotal = objResult.m_dLoyaltyTotal
        End If
        ' Worked refund example: a total of -30 and a deduction of -10 give -30 - (-10) = -20,
        ' which the next step turns into 20.
        objResult.m_dQualBalance = objResult.m_dLoyaltyTotal - objResult.m_dNoPointsMediaTotal  'PRJ-1543
        ' For refunds the balance is negated, so a refund of qualifying goods returns a positive
        ' qualifying balance.
        If Me.RefundFlags.IsRefund = True Then   'PRJ-1202 raise a negative on a negative if refund
            objResult.m_dQualBalance *= -1
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' Sums TotalValue of live AddToSubTotal lines and subtracts MediaBaseValue of live media
    ''' lines, passing each step through cUtilities.FormatDouble. The result is pushed to the
    ''' journal and the rear screen when they are supplied. For example, items of 10.00 and 2.50
    ''' plus a 5.00 tender give 7.50.
    ''' </summary>
    Public Function RECalcSubtotal(ByVal objJournal As CustomControl.CustomJournal, ByRef objRearForm As CustomControl.frmRearScreen) As Double
        Dim dSubTotal As Double

        ' An exception keeps whatever partial total had been built, and that figure is still
        ' displayed and returned.
        Try 
            If Me.TransItems Is Nothing = False Then
                If Me.TransItems.Items Is Nothing = False Then
                    For Each objLine As cTransItem In Me.TransItems.Items
                        If objLine Is Nothing = False Then
                            If objLine.ErrorCorrected = False Then
                                If objLine.AddToSubTotal = True Then
                                    dSubTotal = cUtilities.FormatDouble(dSubTotal + objLine.TotalValue)
                                End If
                                ' This check is separate from the one above, so a media line that
                                ' also adds to the subtotal is both added and subtracted.
                                If objLine.LineType = cTransItem.eLineTypes.eMedia Then
                                    dSubTotal = cUtilities.FormatDouble(dSubTotal - objLine.MediaBaseValue)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

        ' Both displays are optional; passing Nothing only computes and returns the figure.
        If objJournal Is Nothing = False Then
            objJournal.SubTotal = dSubTotal
        End If

        If objRearForm Is Nothing = False Then
            objRearForm.SetSubTotal(dSubTotal)
        End If

        Return dSubTotal
    End Function

    ''' <summary>
    ''' Subtotal for one seat: adds TotalValue of live lines with the matching SeatNo that
    ''' AddItemType accepts for eItemTypes. Unlike RECalcSubtotal it subtracts no media and updates
    ''' only the journal.
    ''' </summary>
    Public Function RECalcSubtotalForSeat(ByVal objJournal As CustomControl.CustomJournal, ByVal iSeatNo As Integer, ByVal eItemTypes As eJournalAddTypes) As Double
        Dim dSubTotal As Double

        Try
            If Me.TransItems Is Nothing = False Then
                If Me.TransItems.Items Is Nothing = False Then
                    For Each objLine As cTransItem In Me.TransItems.Items
                        If objLine Is Nothing = False Then
                            If (objLine.ErrorCorrected = False AndAlso objLine.SeatNo = iSeatNo AndAlso AddItemType(eItemTypes, objLine)) Then
                                dSubTotal = cUtilities.FormatDouble(dSubTotal + objLine.TotalValue)
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

        If objJournal Is Nothing = False Then
            objJournal.SubTotal = dSubTotal
        End If

        Return dSubTotal
    End Function


    ''' <summary>
    ''' Returns the EmailAddress of the first live line that has one, or an empty string when no
    ''' line does.
    ''' </summary>
    Public ReadOnly Property GetEmailAddress() As String
        Get
            Dim szAddress As String = String.Empty

            For Each objLine As cTransItem In Me.TransItems.Items
                If objLine.ErrorCorrected = False AndAlso objLine.EmailAddress.Length > 0 Then
                    szAddress = objLine.EmailAddress
                    Exit For
                End If
            Next

            Return szAddress
        End Get
    End Property

    ''' <summary>
    ''' True if any live line is a loyalty customer line.
    ''' </summary>
    Public ReadOnly Property HasLoyaltyCustomer() As Boolean
        Get
            For Each objLine As cTransItem In Me.TransItems.Items
                If objLine.ErrorCorrected = False Then
                    If objLine.LineType = cTransItem.eLineTypes.eLoyaltyCustomer Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Finds a live line of the given type. An empty szCardNo matches the first such line.
    ''' Otherwise CardNoUsed is compared without regard to case, so "ab12" matches "AB12".
    ''' </summary>
    Public Function GetLoyaltyCard(ByVal eLineType As cTransItem.eLineTypes, ByVal szCardNo As String) As cTransItem

        For Each objLine As cTransItem In Me.TransItems.Items
            If objLine.ErrorCorrected = False Then
                If objLine.LineType = eLineType Then
                    If szCardNo.Length > 0 Then
                        If objLine.CardNoUsed.ToUpper = szCardNo.ToUpper Then
                            Return objLine
                        End If
                    Else
                        Return objLine
                    End If
                End If
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' First live line of the given type in the current transaction, or Nothing.
    ''' </summary>
    Public Function GetLineItem(ByVal eLineType As cTransItem.eLineTypes) As cTransItem

        For Each objLine As cTransItem In Me.TransItems.Items
            If objLine Is Nothing = False Then
                If objLine.ErrorCorrected = False AndAlso objLine.LineType = eLineType Then
                    Return objLine
                End If
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Collects live lines from the transaction whose TransPos matches. eUnknown acts as a wildcard
    ''' that returns every live line, and an unmatched TransPos gives an empty list.
    ''' </summary>
    Public Function GetLineItemsNotCorrectedWithTransPOS(ByVal eLineType As cTransItem.eLineTypes, ByVal iTransPOS As Integer) As ArrayList

        Dim arrItems As New ArrayList

        If m_collTransactions Is Nothing = False Then
            If m_collTransactions.Items Is Nothing = False Then
                For Each objTransaction As cTransactionItems In m_collTransactions.Items
                    If objTransaction.TransPos = iTransPOS Then

                        For Each objLine As cTransItem In objTransaction.Items.Items
                            If objLine Is Nothing = False AndAlso objLine.ErrorCorrected = False Then
                                'Get all if lline has no type
                                If eLineType = cTransItem.eLineTypes.eUnknown Then
                                    arrItems.Add(objLine)
                                Else
                                    If objLine.LineType = eLineType Then
                                        arrItems.Add(objLine)
                                    End If
                                End If
                            End If
                        Next

                    End If
                Next
            End If
        End If

        Return arrItems

    End Function

    ''' <summary>
    ''' Same as the query above, except recalled lines are also left out.
    ''' </summary>
    Public Function GetLineItemsNoneRecalled(ByVal eLineType As cTransItem.eLineTypes, ByVal iTransPOS As Integer) As ArrayList

        Dim arrItems As New ArrayList

        If m_collTransactions Is Nothing = False Then
            If m_collTransactions.Items Is Nothing = False Then
                For Each objTransaction As cTransactionItems In m_collTransactions.Items
                    If objTransaction.TransPos = iTransPOS Then

                        For Each objLine As cTransItem In objTransaction.Items.Items
                            If objLine.ErrorCorrected = False AndAlso objLine.IsRecalled = False Then
                                'Get all if lline has no type
                                If eLineType = cTransItem.eLineTypes.eUnknown Then
                                    arrItems.Add(objLine)
                                Else
                                    If objLine.LineType = eLineType Then
                                        arrItems.Add(objLine)
                                    End If
                                End If
                            End If
                        Next

                    End If
                Next
            End If
        End If

        Return arrItems

    End Function

    ''' <summary>
    ''' Collects live lines of the given type from every transaction not yet cashed off, whatever
    ''' its TransPos. eUnknown is not treated as a wildcard here.
    ''' </summary>
    Public Function GetLineItemsNotCorrectedWithALLTransPOS(ByVal eLineType As cTransItem.eLineTypes) As ArrayList

        Dim arrItems As New ArrayList

        If m_collTransactions Is Nothing = False Then
            If m_collTransactions.Items Is Nothing = False Then
                For Each objTransaction As cTransactionItems In m_collTransactions.Items

                    If objTransaction.CashedOff = False Then

                        For Each objLine As cTransItem In objTransaction.Items.Items
                            If objLine.ErrorCorrected = False Then
                                If objLine.LineType = eLineType Then
                                    arrItems.Add(objLine)
                                End If
                            End If
                        Next

                    End If

                Next
            End If
        End If

        Return arrItems

    End Function

    ''' <summary>
    ''' First live line of the given type within the transaction whose TransPos matches, or Nothing.
    ''' </summary>
    Public Function GetLineItemWithTransPOS(ByVal eLineType As cTransItem.eLineTypes, ByVal iTransPOS As Integer) As cTransItem

        If m_collTransactions Is Nothing = False Then
            If m_collTransactions.Items Is Nothing = False Then
                For Each objTransaction As cTransactionItems In m_collTransactions.Items
                    If objTransaction.TransPos = iTransPOS Then

                        For Each objLine As cTransItem In objTransaction.Items.Items
                            If objLine Is Nothing = False Then
                                If objLine.ErrorCorrected = False AndAlso objLine.LineType = eLineType Then
                                    Return objLine
                                End If
                            End If
                        Next

                    End If
                Next
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Every live line of the given type within the matching transaction. eUnknown gets no wildcard
    ''' handling here.
    ''' </summary>
    Public Function GetLineItemsWithTransPOS(ByVal eLineType As cTransItem.eLineTypes, ByVal iTransPOS As Integer) As ArrayList

        Dim arrItems As New ArrayList

        If m_collTransactions Is Nothing = False Then
            If m_collTransactions.Items Is Nothing = False Then
                For Each objTransaction As cTransactionItems In m_collTransactions.Items
                    If objTransaction.TransPos = iTransPOS Then

                        For Each objLine As cTransItem In objTransaction.Items.Items
                            If objLine Is Nothing = False Then
                                If objLine.ErrorCorrected = False AndAlso objLine.LineType = eLineType Then
                                    arrItems.Add(objLine)
                                End If
                            End If
                        Next

                    End If
                Next
            End If
        End If

        Return arrItems

    End Function

    ''' <summary>
    ''' Scans the whole collection and keeps overwriting the match, so the result is the last live
    ''' line of that type in collection order, or Nothing.
    ''' </summary>
    Public Function GetLastLineItem(ByVal eLineType As cTransItem.eLineTypes) As cTransItem
        Dim objLine As cTransItem = Nothing

        For Each objTransItem As cTransItem In Me.TransItems.Items
            If objTransItem Is Nothing = False Then
                If objTransItem.ErrorCorrected = False AndAlso objTransItem.LineType = eLineType Then
                    objLine = objTransItem
                End If
            End If
        Next

        Return objLine
    End Function

    ''' <summary>
    ''' Matches TransactionRef exactly, including case, among live lines of the given type.
    ''' </summary>
    Public Function GetItemWithTransRef(ByVal eLineType As cTransItem.eLineTypes, ByVal szTransactionRef As String) As cTransItem

        For Each objLine As cTransItem In Me.TransItems.Items
            If objLine.ErrorCorrected = False AndAlso objLine.LineType = eLineType Then
                If objLine.TransactionRef = szTransactionRef Then
                    Return objLine
                End If
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Collects live lines whose MainPlu has the given LineKey, that is, the lines attached to that
    ''' main PLU. Lines with no MainPlu are skipped before LineKey is read.
    ''' </summary>
    Public Function GetCondimentsFromLineKey(ByVal lLineKey As Long) As ArrayList
        Dim arrCondiments As New ArrayList

        For Each objLine As cTransItem In Me.TransItems.Items
            If objLine.ErrorCorrected = False AndAlso objLine.MainPlu IsNot Nothing AndAlso objLine.MainPlu.LineKey = lLineKey Then
                arrCondiments.Add(objLine)
            End If
        Next

        Return arrCondiments
    End Function

    ''' <summary>
    ''' Matches on LineKey alone, so error-corrected lines can be returned.
    ''' </summary>
    Public Function GetItemFromLineKey(ByVal lLineKey As Long) As cTransItem

        For Each objLine As cTransItem In Me.TransItems.Items
            If objLine.LineKey = lLineKey Then
                Return objLine
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Overload limited to the transaction with the given TransPos; it also ignores ErrorCorrected.
    ''' </summary>
    Public Function GetItemFromLineKey(ByVal lLineKey As Long, ByVal iTransPOS As Integer) As cTransItem

        If m_collTransactions Is Nothing = False Then
            If m_collTransactions.Items Is Nothing = False Then
                For Each objTransaction As cTransactionItems In m_collTransactions.Items
                    If objTransaction.TransPos = iTransPOS Then

                        For Each objLine As cTransItem In objTransaction.Items.Items
                            If objLine Is Nothing = False Then
                                If objLine.LineKey = lLineKey Then
                                    Return objLine
                                End If
                            End If
                        Next

                    End If
                Next
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Set of every line's Key, error-corrected lines included, with each key stored as its own
    ''' value. The ContainsKey check stops Hashtable.Add from throwing on a duplicate key.
    ''' </summary>
    Public ReadOnly Property GetExistingKeys() As Hashtable
        Get
            Dim hashKeys As New Hashtable

            For Each objLine As cTransItem In Me.TransItems.Items
                If hashKeys.ContainsKey(objLine.Key) = False Then
                    hashKeys.Add(objLine.Key, objLine.Key)
                End If
            Next

            Return hashKeys
        End Get
    End Property

    ''' <summary>
    ''' The getter turns an unset value into an empty string, so callers never see Nothing. The
    ''' setter stores whatever it is given.
    ''' </summary>
    Public Property DeliveryLocation() As String
        Get
            If m_szDeliveryLocation Is Nothing Then
                Return String.Empty
            Else
                Return m_szDeliveryLocation
            End If
        End Get
        Set(ByVal value As String)
            m_szDeliveryLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the same kind of set as GetExistingKeys, but from PepperLineKey, and duplicates are
    ''' skipped the same way.
    ''' </summary>
    Public ReadOnly Property getExistingPepperKeys() As Hashtable
        Get
            Dim objExistingKeys As New Hashtable

            For Each objLine As cTransItem In Me.TransItems.Items
                If objExistingKeys.ContainsKey(objLine.PepperLineKey) = False Then
                    objExistingKeys.Add(objLine.PepperLineKey, objLine.PepperLineKey)
                End If
            Next

            Return objExistingKeys
        End Get
    End Property

    ''' <summary>
    ''' Finds a line in the given TransPos whose Key equals szGUID, ignoring ErrorCorrected. A
    ''' Nothing or empty GUID returns Nothing without scanning.
    ''' </summary>
    Public Function GetItemFromLineGuid(ByVal szGUID As String, ByVal iTransPos As Integer) As cTransItem

        If szGUID Is Nothing = False AndAlso szGUID.Length > 0 Then
            If m_collTransactions Is Nothing = False Then
                If m_collTransactions.Items Is Nothing = False Then
                    For Each objTransaction As cTransactionItems In m_collTransactions.Items
                        If objTransaction.TransPos = iTransPos Then

                            For Each objLine As cTransItem In objTransaction.Items.Items
                                If objLine Is Nothing = False Then
                                    If objLine.Key = szGUID Then
                                        Return objLine
                                    End If
                                End If
                            Next

                        End If
                    Next
                End If
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Matches PepperLineKey in the current transaction. A Nothing or empty key returns Nothing at
    ''' once, so empty keys on lines are never matched.
    ''' </summary>
    Public Function GetItemFromPepperLineKey(ByVal szPepperLineKey As String) As cTransItem

        If szPepperLineKey Is Nothing = False AndAlso szPepperLineKey.Length > 0 Then
            For Each objLine As cTransItem In Me.TransItems.Items
                If objLine.PepperLineKey = szPepperLineKey Then
                    Return objLine
                End If
            Next
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Matches OrderID in the current transaction, with the same guard against a Nothing or empty
    ''' argument.
    ''' </summary>
    Public Function GetItemFromOrderID(ByVal szOrderID As String) As cTransItem

        If szOrderID Is Nothing = False AndAlso szOrderID.Length > 0 Then
            For Each objLine As cTransItem In Me.TransItems.Items
                If objLine.OrderID = szOrderID Then
                    Return objLine
                End If
            Next
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Live lines that feed the subtotal, in collection order.
    ''' </summary>
    Public ReadOnly Property GetApplyToSubTotalLines() As ArrayList
        Get
            Dim arrLines As New ArrayList

            For Each objLine As cTransItem In Me.TransItems.Items
                If objLine Is Nothing = False AndAlso objLine.AddToSubTotal = True AndAlso objLine.ErrorCorrected = False Then
                    arrLines.Add(objLine)
                End If
            Next
            Return arrLines
        End Get
    End Property

    ''' <summary>
    ''' Pairs each live line of the given type with the TransPos of its uncashed transaction. The
    ''' array grows by one with ReDim Preserve for each match. It stays Nothing, rather than an
    ''' empty array, when nothing matches, so callers must check for Nothing before using Length.
    ''' </summary>
    Public Function GetLineItemsAllTrans(ByVal eLineType As cTransItem.eLineTypes) As cGotLineItemRec()
        Dim iPos As Integer
        Dim iTransPos As Integer
        Dim objLine As cTransItem
        Dim objGot() As cGotLineItemRec = Nothing

        If m_collTransactions Is Nothing = False Then
            If m_collTransactions.Items Is Nothing = False Then
                For Each objTransaction As cTransactionItems In m_collTransactions.Items
                    If objTransaction.CashedOff = False Then
                        iTransPos = objTransaction.TransPos
                        For Each objLine In objTransaction.Items.Items
                            If objLine Is Nothing = False Then
                                If objLine.ErrorCorrected = False AndAlso objLine.LineType = eLineType Then
                                    ' The first match sets iPos to 0 and creates a one-element
                                    ' array; the next match takes iPos from Length (1), and so on.
                                    If objGot Is Nothing = True Then
                                        iPos = 0
                                    Else
                                        iPos = objGot.Length
                                    End If
                                    ReDim Preserve objGot(iPos)
                                    objGot(iPos) = New cGotLineItemRec
                                    objGot(iPos).m_iTransPos = iTransPos
                                    objGot(iPos).m_objItem = objLine
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If

        Return objGot
    End Function

    ''' <summary>
    ''' Like GetLineItemsAllTrans, but Reference must also equal szRef, compared in lower case so
    ''' case does not matter. The result is Nothing when no line matches.
    ''' </summary>
    Public Function GetLineItemsWithRef(ByVal eLineType As cTransItem.eLineTypes, ByVal szRef As String) As cGotLineItemRec()
        Dim iPos As Integer
        Dim iTransPos As Integer
        Dim objLine As cTransItem
        Dim objGot() As cGotLineItemRec = Nothing

        If m_collTransactions Is Nothing = False Then
            If m_collTransactions.Items Is Nothing = False Then
                For Each objTransaction As cTransactionItems In m_collTransactions.Items
                    If objTransaction.CashedOff = False Then
                        iTransPos = objTransaction.TransPos
                        For Each objLine In objTransaction.Items.Items
                            If objLine Is Nothing = False Then
                                If objLine.ErrorCorrected = False AndAlso objLine.LineType = eLineType Then
                                    If objLine.Reference.ToLower = szRef.ToLower Then
                                        If objGot Is Nothing = True Then
                                            iPos = 0
                                        Else
                                            iPos = objGot.Length
                                        End If
                                        ReDim Preserve objGot(iPos)
                                        objGot(iPos) = New cGotLineItemRec
                                        objGot(iPos).m_iTransPos = iTransPos
                                        objGot(iPos).m_objItem = objLine
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If

        Return objGot
    End Function

    ''' <summary>
    ''' Live lines whose LinkedPluModGUID equals szModKey, keyed by LinkedPluModKey. When two lines
    ''' share a key, only the first one is kept.
    ''' </summary>
    Public Function GetPluModItems(ByVal szModKey As String) As Hashtable
        Dim hashModItem As New Hashtable

        For Each objLine As cTransItem In Me.TransItems.Items
            If objLine Is Nothing = False AndAlso objLine.ErrorCorrected = False Then
                If objLine.LinkedPluModGUID = szModKey Then

                    If hashModItem.ContainsKey(objLine.LinkedPluModKey) = False Then
                        hashModItem.Add(objLine.LinkedPluModKey, objLine)
                    End If
                End If
            End If
        Next

        Return hashModItem

    End Function

    ''' <summary>
    ''' First line whose PluModGUID equals szModKey. Error-corrected lines are not excluded.
    ''' </summary>
    Public Function GetMainPluModItem(ByVal szModKey As String) As cTransItem

        For Each objLine As cTransItem In Me.TransItems.Items
            If objLine Is Nothing = False Then
                If objLine.PluModGUID = szModKey Then
                    Return objLine
                End If
            End If
        Next

        Return Nothing

    End Function

#End Region

End Class
