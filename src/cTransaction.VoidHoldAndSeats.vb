' Removes, voids and holds lines of a cTransaction, and keeps its seat list and business-date
' range. Most removal paths work the same way: they scan TransItems, copy the matching lines into
' a separate list, and only then pass each one to ErrorCorrect. Voids and corrections are recorded
' as new hidden lines that go through PushSales and AddItemToCollection. Seat data lives in
' m_CollSeats, keyed by the seat number written as a string, so Seat, AddSeatInfo, SeatExists and
' RemoveSeatIfEmpty must all build the same key. Journal-facing methods call ClearJournalProc
' first, so the journal is refreshed before they read or change it.
Option Strict Off
Option Explicit On

Imports Newtonsoft.Json
Imports System.Xml.Serialization

Partial Public Class cTransaction


    ''' <summary>
    ''' System-corrects every live line that belongs to one loyalty transaction. Does nothing when
    ''' lLoyaltyTransID is zero or negative, so a line with no loyalty link can never match.
    ''' </summary>
    Public Sub RemoveLogicGroupItems(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal lLoyaltyTransID As Long, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal lClerkManagerOverride As Long)

        If lLoyaltyTransID > 0 Then
            Dim collTransItemsToErrorCorrect As New ArrayList

            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then
                'Loop though and find the transitem keys we want to error correct...
                For Each objTransItem As cTransItem In TransItems.Items
                    ' The eLogicGroupLoyaltyCustomer line is excluded, so the customer line itself
                    ' stays in the transaction while the lines grouped under it are removed. Lines
                    ' already error corrected are skipped, so running this twice does not correct
                    ' anything a second time.
                    If objTransItem IsNot Nothing AndAlso _
                                    Not objTransItem.ErrorCorrected AndAlso _
                                    objTransItem.LoyaltyTransID = lLoyaltyTransID AndAlso _
                                    objTransItem.LineType <> cTransItem.eLineTypes.eLogicGroupLoyaltyCustomer Then

                        collTransItemsToErrorCorrect.Add(objTransItem)
                    End If
                Next objTransItem
            End If

            ' The scan has finished before any correction runs, so lines written during correction
            ' are neither enumerated over nor picked up as matches.
            For Each objTransItem As cTransItem In collTransItemsToErrorCorrect
                ErrorCorrect(szAppPath, eLog, objJournal, "", objTransItem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eSystemCorrected, objRearForm, objRearDisplay, objCCTV, False, 0, False, False, lClerkManagerOverride, True, False)
            Next
        End If

    End Sub

    ''' <summary>
    ''' System-corrects every live line whose reply-data field equals szKey exactly. A Nothing or
    ''' empty key returns without touching anything, so an empty key can never match lines that have
    ''' no reply data.
    ''' </summary>
    Public Sub RemoveComoItems(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szKey As String, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal lClerkManagerOverride As Long)

        'Will only reverse comp same key...
        If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
            Dim arrCCCompItemsToErrorCorrect As New ArrayList

            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then

                'Loop though and find the transitem keys we want to error correct...
                For Each objTransItem As cTransItem In TransItems.Items
                    If objTransItem IsNot Nothing AndAlso Not objTransItem.ErrorCorrected AndAlso objTransItem.GivexReplyData = szKey Then
                        arrCCCompItemsToErrorCorrect.Add(objTransItem)
                    End If
                Next objTransItem

            End If

            'Do the error correction away from the transitem collection too..  
            For Each objTransItem As cTransItem In arrCCCompItemsToErrorCorrect

                ' Uses the same eSystemCorrected call as RemoveLogicGroupItems, so the two removal
                ' paths record identical correction lines.
                ErrorCorrect(szAppPath, eLog, objJournal, "", objTransItem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eSystemCorrected, objRearForm, objRearDisplay, objCCTV, False, 0, False, False, lClerkManagerOverride, True, False)

            Next

        End If

        Return

    End Sub

    ''' <summary>
    ''' Like RemoveComoItems, but with no key filter: every uncorrected line whose AddSource equals
    ''' the tested enum value is system-corrected in one pass.
    ''' </summary>
    Public Sub RemoveAllComoItems(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal lClerkManagerOverride As Long)
        Dim arrCCCompItemsToErrorCorrect As New ArrayList

        If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then

            'Loop though and find the transitem keys we want to error correct...
            For Each objTransItem As cTransItem In Me.TransItems.Items
                If objTransItem IsNot Nothing AndAlso Not objTransItem.ErrorCorrected AndAlso objTransItem.AddSource = cTransItem.eAddSource.eComo Then
                    arrCCCompItemsToErrorCorrect.Add(objTransItem)
                End If
            Next objTransItem

        End If

        'Do the error correction away from the transitem collection too..  
        For Each objTransItem As cTransItem In arrCCCompItemsToErrorCorrect

            ErrorCorrect(szAppPath, eLog, objJournal, "", objTransItem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eSystemCorrected, objRearForm, objRearDisplay, objCCTV, False, 0, False, False, lClerkManagerOverride, True, False)

        Next

        Return

    End Sub

    ''' <summary>
    ''' Builds the ID from Offset and TransactionPos. Offset becomes part of the string through
    ''' implicit conversion, which Option Strict Off allows.
    ''' </summary>
    Public ReadOnly Property WorldPayID() As String
        Get
            Dim szWorldPayID As String = String.Empty

            Select Case TrackType
                Case cTransaction.eTrackType.eTable
                    ' For table tracking with Offset 12 and TransactionPos 5, the result is
                    ' "12005". When TransactionPos is 0 or below, only the offset is used, giving
                    ' "12". PadLeft only adds digits and never cuts, so a position of 1234 stays
                    ' four digits long.
                    If Me.TransactionPos > 0 Then
                        szWorldPayID = Me.Offset & Me.TransactionPos.ToString.PadLeft(3, "0")
                    Else
                        szWorldPayID = Me.Offset
                    End If
                Case Else
                    ' For other track types the code joins the offset, the numeric track type, the
                    ' raw position and then the zero-padded position. With Offset 12, track type 1
                    ' and position 5, that gives "12" & "1" & "5" & "005" = "1215005".
                    szWorldPayID = Me.Offset & CInt(Me.TrackType) & TransactionPos & Me.TransactionPos.ToString.PadLeft(3, "0")
            End Select

            Return szWorldPayID
        End Get
    End Property

    ''' <summary>
    ''' Returns a new ArrayList that holds the journal's items as they are after the refresh.
    ''' Because the list is separate, callers can loop over it while the journal changes.
    ''' </summary>
    Public Function GetJournalItems(ByVal objJournal As CustomControl.CustomJournal, ByVal objRearForm As CustomControl.frmRearScreen) As ArrayList
        Dim collJournalItems As New ArrayList

        ' Refresh
        ClearJournalProc(objJournal, objRearForm)
        ' A missing or empty journal gives an empty list, never Nothing. Null entries are left
        ' out, and the other items keep their journal order.
        If objJournal IsNot Nothing AndAlso objJournal.Items IsNot Nothing AndAlso objJournal.Items.Count > 0 Then
            For Each objJourItem As CustomControl.CustomJournal.CJournalItem In objJournal.Items
                If objJourItem IsNot Nothing Then
                    collJournalItems.Add(objJourItem)
                End If
            Next objJourItem
        End If

        Return collJournalItems
    End Function

    ''' <summary>
    ''' Voids the whole transaction. Every uncorrected line is corrected as a transaction void, and
    ''' one hidden void line then records the value removed. The returned list holds the lines that
    ''' were corrected. It is empty when there is no clerk or no live line.
    ''' </summary>
    Public Function VOIDTransaction(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal objJournal As CustomControl.CustomJournal, ByVal szCurrencysymbol As String, ByRef objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lReasonCode As Long, ByVal lClerkManagerOverride As Long) As ArrayList

        Dim collErrorCorrect As New ArrayList

        ' With no clerk nothing is voided, but PastKioskStart is still reset at the end.
        If objClerk IsNot Nothing Then
            ' Get the total before the void...
            Dim dTransTotal As Double = Me.TotalToPay()

            ' refresh
            ClearJournalProc(objJournal, objRearForm)

            ' A pending pickup marker or a pending journal refresh is done once here, and its flag
            ' is then cleared. This runs before the lines are scanned, so any line the marker adds
            ' is already in TransItems when the scan starts.
            If m_bWritePickupMarker Then
                AddTrackPickupMarker(objJournal, szCurrencysymbol, objClerk, objThisEcr, objSalesBroadcast, objCCTV, "")
                m_bWritePickupMarker = False
            End If

            If m_bRefreshJournalOnNextKey Then
                FillJournal(objJournal, True, objThisEcr, False, cTransaction.eJournalAddTypes.eAll, objRearForm)
                m_bRefreshJournalOnNextKey = False
            End If

            Dim dTransSubTotal As Double = 0.0#

            If TransItems IsNot Nothing AndAlso TransItems.Items IsNot Nothing Then

                'Loop though and find the transitem keys we want to error correct... no need to error correct voided items
                For Each objTransItem As cTransItem In TransItems.Items
                    ' Selection uses CorrectedStatus = eNotCorrected rather than the
                    ' ErrorCorrected flag the other removal methods test. Lines that already carry
                    ' any correction status are left out.
                    If objTransItem IsNot Nothing AndAlso objTransItem.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected Then
                        collErrorCorrect.Add(objTransItem)
                    End If
                Next objTransItem

            End If

            For Each objITem As cTransItem In collErrorCorrect
                ' Rear form, rear display and CCTV are passed as Nothing here, unlike the
                ' system-correction calls above, which pass the caller's objects.
                ErrorCorrect(szAppPath, eLog, objJournal, szCurrencysymbol, objITem, objClerk, objThisEcr, objSalesBroadcast, cTransItem.eCorrectionType.eTransactionVoid, Nothing, Nothing, Nothing, True, 0, False, False, 0, False, False)
            Next

            ' The void line is written only when at least one line was corrected, so voiding an
            ' empty transaction adds nothing.
            If collErrorCorrect.Count > 0 Then

                ' Void the totals, etc...
                Dim dValue As Double = Me.RECalcSubtotal(objJournal, objRearForm)

                ' The value removed is the total taken before the void minus what RECalcSubtotal
                ' returns afterwards. If TotalToPay gave 25.00 and the recalculation gives 0.00,
                ' dTransSubTotal is 25.00 and the void line carries -25.00.
                dTransSubTotal = dTransTotal - dValue

                'Void the transaction by the going through the collection of voids / transactions... 
                Dim objTrans As New cTransItem
                ' The void line is hidden on the journal and cannot itself be error corrected. It
                ' records the clerk, the manager override and the reason code for reporting.
                objTrans.LineType = cTransItem.eLineTypes.eVoidTransaction
                objTrans.Offset = 0
                objTrans.SalesGroup = 0
                objTrans.TotalValue = dTransSubTotal * -1
                objTrans.AllowErrorCorrect = False
                objTrans.MajorGroup = 0
                objTrans.HiddenOnJournal = True
                objTrans.PriceLevel = Me.PriceLevel

                objTrans.Quantity = 1
                objTrans.StockQuantity = 1

                objTrans.ClerkSoldItem = GetClerkSoldItem(objClerk)
                objTrans.LineSalesType = cTransItem.eLineSaleType.eVoidTransaction
                objTrans.LineSalesMode = GetLineSalesMode(objClerk)

                objTrans.SetEcrDetails(objThisEcr)
                objTrans.CIDType = 0

                objTrans.ClerkManagerOverride = lClerkManagerOverride
                objTrans.Description = "^^ VOIDED TRANSACTION ^^"
                objTrans.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected
                objTrans.ErrorCorrectReason = lReasonCode
                objTrans.ClerkCorrectedItem = objClerk.ClerkID

                ' The line goes to the sales broadcast, tagged with the transaction's wastage
                ' flag, before it is added to the collection using its value without comps.
                PushSales(objSalesBroadcast, objCCTV, objTrans, 1, False, Me.WastageFlags.IsWastage)
                AddItemToCollection(objTrans.Quantity, objTrans.StockQuantity, objTrans.TotalValueIgnoreComps, objTrans, "", True, True, Nothing, Nothing, Nothing)

                ClearJournalProc(objJournal, objRearForm)


            End If

        End If

        Me.PastKioskStart = False
        Return collErrorCorrect
    End Function

    ''' <summary>
    ''' True as soon as the first entry in m_collJournalItems is added to the subtotal or is error
    ''' corrected. False when the collection is Nothing or no entry meets either test.
    ''' </summary>
    Public ReadOnly Property TransactionChanged() As Boolean
        Get
            If m_collJournalItems IsNot Nothing Then
                For Each objItem As cTransItem In m_collJournalItems
                    If objItem.AddToSubTotal Then
                        Return True
                    End If
                    If objItem.ErrorCorrected Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Writes a hidden "Error Correct" line for dValue, broadcasts it and adds it to TransItems,
    ''' then returns the new line. AddToSubTotal is False, so seat totals, bill counts and
    ''' TransactionChanged-style checks that need AddToSubTotal ignore it.
    ''' </summary>
    Private Function AddClerkErrorCorrected(ByRef objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByRef objRearForm As CustomControl.frmRearScreen, ByVal objRearDisplay As cRearDisplay, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal lReasonCode As Long, ByVal eCorrectType As cTransItem.eCorrectionType, ByVal dValue As Double, ByVal bPrintExtraReceiptWithSignature As Boolean, ByVal bPrintErrorCorrectsAfterStore As Boolean, ByVal lClerkManagerOverride As Long) As cTransItem

        Dim objCorrect As New cTransItem

        objCorrect.SetEcrDetails(objThisEcr)

        objCorrect.LineType = cTransItem.eLineTypes.eErrorCorrectItem
        objCorrect.Offset = 0
        objCorrect.SalesGroup = 0
        objCorrect.TotalValue = dValue
        objCorrect.AllowErrorCorrect = False
        objCorrect.MajorGroup = 0
        objCorrect.HiddenOnJournal = True
        objCorrect.PriceLevel = Me.PriceLevel

        objCorrect.Quantity = 1
        objCorrect.StockQuantity = 1

        objCorrect.ClerkManagerOverride = lClerkManagerOverride
        ' Packs the two print options into ItemFlag1: the extra signed receipt is the first flag
        ' and printing corrections after store is the second. The other fourteen positions are
        ' always False.
        objCorrect.ItemFlag1 = cRecordset.ConvertFlagToDecimal(bPrintExtraReceiptWithSignature, bPrintErrorCorrectsAfterStore, False, False, False, False, False, False, False, False, False, False, False, False, False, False)

        ' Clerk-sold and corrected-by fields are filled only when a clerk is given. Otherwise they
        ' keep the defaults of a new cTransItem.
        If objClerk IsNot Nothing Then
            objCorrect.ClerkSoldItem = GetClerkSoldItem(objClerk)
            objCorrect.ClerkCorrectedItem = objClerk.ClerkID
        End If

        objCorrect.LineSalesMode = GetLineSalesMode(objClerk)
        objCorrect.LineSalesType = GetLineSalesType

        objCorrect.CIDType = 0

        objCorrect.Description = "Error Correct"
        objCorrect.CorrectedStatus = cTransItem.eCorrectionType.eNotCorrected

        objCorrect.AddToSubTotal = False
        objCorrect.HiddenOnJournal = True
        objCorrect.ErrorCorrectReason = lReasonCode

        PushSales(objSalesBroadcast, objCCTV, objCorrect, 1, False, Me.WastageFlags.IsWastage)

        Me.AddItemToCollection(objCorrect.Quantity, objCorrect.StockQuantity, _
                                objCorrect.TotalValueIgnoreComps, objCorrect, "", True, True, Nothing, Nothing, Nothing)

        Return objCorrect

    End Function


    ''' <summary>
    ''' Adds a hidden room-posted line with the given description, value and quantity, and returns
    ''' it. Unlike the void and error-correct lines, it is not passed to PushSales.
    ''' </summary>
    Public Function AddRoomPostedItem(ByRef objClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal iQty As Integer, ByVal lReasonCode As Long, ByVal szDesc As String, ByVal dValue As Double, ByVal lClerkManagerOverride As Long) As cTransItem

        Dim objCorrect As New cTransItem

        ' Create the transaction...

        objCorrect.SetEcrDetails(objThisEcr)

        objCorrect.LineType = cTransItem.eLineTypes.eRoomPostedItem
        ' The reason code is stored in Offset on this line type, not in ErrorCorrectReason.
        objCorrect.Offset = lReasonCode
        objCorrect.SalesGroup = 0
        objCorrect.TotalValue = dValue
        objCorrect.AllowErrorCorrect = False
        objCorrect.MajorGroup = 0
        objCorrect.HiddenOnJournal = True
        objCorrect.PriceLevel = Me.PriceLevel

        ' Quantity comes from the caller, while StockQuantity is always 1.
        objCorrect.Quantity = iQty
        objCorrect.StockQuantity = 1

        objCorrect.ClerkManagerOverride = lClerkManagerOverride

        objCorrect.ClerkSoldItem = GetClerkSoldItem(objClerk)
        objCorrect.LineSalesMode = GetLineSalesMode(objClerk)
        objCorrect.LineSalesType = GetLineSalesType

        objCorrect.CIDType = 0

        objCorrect.Description = szDesc

        objCorrect.AddToSubTotal = False
        objCorrect.HiddenOnJournal = True

        Me.AddItemToCollection(objCorrect.Quantity, objCorrect.StockQuantity, _
                                objCorrect.TotalValueIgnoreComps, objCorrect, "", True, True, Nothing, Nothing, Nothing)

        Return objCorrect

    End Function


    ''' <summary>
    ''' Sets or clears ItemHeld on PLU lines and copies the new state onto the matching journal
    ''' items. Returns how many lines were changed, which is 0 for an unknown eType.
    ''' </summary>
    Public Function HoldResumeOrder(ByVal objJournal As CustomControl.CustomJournal, ByVal iPrinterGroup As Integer, ByVal eType As FunctionFlags.cHoldResume.eHoldType, ByRef objRearForm As CustomControl.frmRearScreen) As Integer

        Dim arrItemsToHoldResume As New ArrayList
        Dim bHoldResume As Boolean = False
        Dim JournalItem As CustomControl.CustomJournal.CJournalItem

        'refresh
        ClearJournalProc(objJournal, objRearForm)

        Select Case eType
            ' Hold picks PLU lines that are not held yet and still need sending to KPKV, then
            ' marks them held.
            Case FunctionFlags.cHoldResume.eHoldType.eHold

                bHoldResume = False

                If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then

                    For Each objTransItem As cTransItem In Me.TransItems.Items
                        If objTransItem IsNot Nothing AndAlso _
                            objTransItem.ItemHeld = bHoldResume AndAlso _
                            objTransItem.LineType = cTransItem.eLineTypes.ePLU Then

                            ' An iPrinterGroup of -1 means all printer groups. Any other value
                            ' limits the change to lines in that group.
                            If iPrinterGroup = -1 Then
                                If objTransItem.NeedToSendToKPKV Then
                                    arrItemsToHoldResume.Add(objTransItem)
                                End If
                            ElseIf objTransItem.PrinterGroup = iPrinterGroup AndAlso objTransItem.NeedToSendToKPKV Then
                                arrItemsToHoldResume.Add(objTransItem)
                            End If

                        End If
                    Next

                End If

                ' The journal is invalidated once after all lines are updated, not once per line.
                If arrItemsToHoldResume.Count > 0 Then
                    For Each objTransItem As cTransItem In arrItemsToHoldResume
                        If objTransItem IsNot Nothing Then
                            objTransItem.ItemHeld = Not bHoldResume
                            If objJournal IsNot Nothing Then
                                ' Same objects, ok, I'm changing the variable instance, but the objects 
                                ' assigned to that variable remain the same
                                JournalItem = objJournal.GetItem(objTransItem.Key)
                                If JournalItem IsNot Nothing Then
                                    JournalItem.ItemHeld = objTransItem.ItemHeld
                                End If
                            End If
                        End If
                    Next

                    If objJournal IsNot Nothing Then
                        objJournal.SafeInvalidate(True)
                    End If
                End If

            ' Resume picks held PLU lines in the group and clears their hold. It does not check
            ' NeedToSendToKPKV, so lines are released whether or not they still need sending.
            Case FunctionFlags.cHoldResume.eHoldType.eResume

                bHoldResume = True

                If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then

                    For Each objTransItem As cTransItem In Me.TransItems.Items
                        If objTransItem IsNot Nothing AndAlso _
                            objTransItem.ItemHeld = bHoldResume AndAlso _
                            objTransItem.LineType = cTransItem.eLineTypes.ePLU Then

                            If iPrinterGroup = -1 Then
                                arrItemsToHoldResume.Add(objTransItem)
                            ElseIf objTransItem.PrinterGroup = iPrinterGroup Then
                                arrItemsToHoldResume.Add(objTransItem)
                            End If

                        End If
                    Next

                End If

                If arrItemsToHoldResume.Count > 0 Then
                    For Each objTransItem As cTransItem In arrItemsToHoldResume
                        If objTransItem IsNot Nothing Then
                            objTransItem.ItemHeld = Not bHoldResume
                            If objJournal IsNot Nothing Then
                                ' Same objects, ok, I'm changing the variable instance, but the objects 
                                ' assigned to that variable remain the same
                                JournalItem = objJournal.GetItem(objTransItem.Key)
                                If JournalItem IsNot Nothing Then
                                    JournalItem.ItemHeld = objTransItem.ItemHeld
                                End If
                            End If
                        End If
                    Next

                    If objJournal IsNot Nothing Then
                        objJournal.SafeInvalidate(True)
                    End If
                End If

            ' Auto mode picks PLU lines not yet sent to KPKV and flips each one's hold state. A
            ' held line is released and an unheld one is held, so mixed lines end up swapped.
            Case FunctionFlags.cHoldResume.eHoldType.eAutoHoldResume

                If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then

                    For Each objTransItem As cTransItem In Me.TransItems.Items
                        If objTransItem IsNot Nothing AndAlso _
                                        Not objTransItem.SentToKPKV AndAlso _
                                        objTransItem.LineType = cTransItem.eLineTypes.ePLU Then

                            If iPrinterGroup = -1 Then
                                arrItemsToHoldResume.Add(objTransItem)
                            ElseIf objTransItem.PrinterGroup = iPrinterGroup Then
                                arrItemsToHoldResume.Add(objTransItem)
                            End If

                        End If
                    Next

                End If

                If arrItemsToHoldResume.Count > 0 Then
                    For Each objTransItem As cTransItem In arrItemsToHoldResume
                        If objTransItem IsNot Nothing Then
                            objTransItem.ItemHeld = Not objTransItem.ItemHeld
                            If objJournal IsNot Nothing Then
                                ' Same objects, ok, I'm changing the variable instance, but the objects 
                                ' assigned to that variable remain the same
                                JournalItem = objJournal.GetItem(objTransItem.Key)
                                If JournalItem IsNot Nothing Then
                                    JournalItem.ItemHeld = objTransItem.ItemHeld
                                End If
                            End If
                        End If
                    Next

                    If objJournal IsNot Nothing Then
                        objJournal.SafeInvalidate(True)
                    End If
                End If

            ' eType is passed ByVal, so this assignment does not reach the caller. The list stays
            ' empty and the method returns 0.
            Case Else
                eType = FunctionFlags.cHoldResume.eHoldType.eNONE
        End Select

        Return arrItemsToHoldResume.Count

    End Function

    ''' <summary>
    ''' Adds up TotalValue for the live subtotal lines on one seat. Returns 0 when nothing matches.
    ''' Seat 0 adds up the lines that have no seat.
    ''' </summary>
    Public Function SeatItemValue(ByVal iSeatNo As Integer) As Decimal

        Dim dValue As Decimal

        If Me.TransItems IsNot Nothing AndAlso Me.TransItems.Items IsNot Nothing Then

            For Each objItem As cTransItem In Me.TransItems.Items
                If objItem IsNot Nothing AndAlso objItem.SeatNo = iSeatNo AndAlso objItem.AddToSubTotal AndAlso Not objItem.ErrorCorrected Then
                    dValue += objItem.TotalValue
                End If
            Next

        End If

        Return dValue

    End Function

    ''' <summary>
    ''' Adds a seat only if its number is not already a key. The stored seat is a new cSeatInfo
    ''' holding just the number and name, not the object passed in. An existing seat is left
    ''' unchanged, even if the name differs.
    ''' </summary>
    Public Sub AddSeatInfo(ByVal objSeatInfo As cSeatInfo)
        Dim sKey As String

        If objSeatInfo IsNot Nothing Then
            sKey = objSeatInfo.SeatNo
            If Not m_CollSeats.Contains(sKey) Then
                Dim objNewSeat As New cSeatInfo(objSeatInfo.SeatNo)
                objNewSeat.SeatName = objSeatInfo.SeatName
                m_CollSeats.AddItem(sKey, objNewSeat)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Reading a seat that does not exist creates and stores an empty one. After reading Seat(4),
    ''' SeatExists(4) returns True.
    ''' </summary>
    Default Public Property Seat(ByVal iSeatNo As Integer) As cSeatInfo
        Get
            Dim sKey As String

            sKey = iSeatNo

            If Not m_CollSeats.Contains(sKey) Then
                Dim objNewSeat As New cSeatInfo(iSeatNo)
                m_CollSeats.AddItem(sKey, objNewSeat)
            End If
            Seat = CType(m_CollSeats.Item(sKey), cSeatInfo)
        End Get
        Set(ByVal Value As cSeatInfo)
            Dim sKey As String

            ' The set key comes from Value.SeatNo, not from the index argument. Seat(3) = a seat
            ' with SeatNo 5 replaces entry "5" and leaves "3" as it was.
            sKey = Value.SeatNo
            If m_CollSeats.Contains(sKey) Then
                m_CollSeats.Remove(sKey)
            End If
            m_CollSeats.AddItem(sKey, Value)
        End Set
    End Property

    ''' <summary>
    ''' Turns the number into the same string key used by Seat and AddSeatInfo. A Nothing collection
    ''' gives False.
    ''' </summary>
    Public Function SeatExists(ByVal iSeatNo As Integer) As Boolean
        If m_CollSeats IsNot Nothing Then
            Return (m_CollSeats.Contains(iSeatNo.ToString()))
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' One more than the highest seat number held. Seats 1, 2 and 5 give 6, and an empty list gives
    ''' 1, so gaps are never reused.
    ''' </summary>
    Public ReadOnly Property NextFreeSeatNo() As Integer
        Get
            Dim objSeatInfo As cSeatInfo
            Dim iLargestSeatNo As Integer = 0

            If m_CollSeats IsNot Nothing Then
                If m_CollSeats.Items IsNot Nothing Then
                    If m_CollSeats.Items.Count > 0 Then
                        For Each objSeatInfo In m_CollSeats.Items
                            If objSeatInfo.SeatNo > iLargestSeatNo Then
                                iLargestSeatNo = objSeatInfo.SeatNo
                            End If
                        Next objSeatInfo

                    End If
                End If
            End If
            Return iLargestSeatNo + 1

        End Get
    End Property

    ''' <summary>
    ''' Removes the seat only when it has no live subtotal lines. Returns True when the seat was
    ''' removed or was never there, and False when lines still use it.
    ''' </summary>
    Public Function RemoveSeatIfEmpty(ByVal iSeatNo As Integer) As Boolean
        Dim szKey As String
        Dim objSeatInfo As cSeatInfo
        Dim bReturn As Boolean
        Dim iCount As Integer = 0
        szKey = iSeatNo

        If m_CollSeats.Contains(szKey) Then
            objSeatInfo = m_CollSeats.Item(szKey)
            ' Lines are matched on the stored seat's SeatNo, so they are counted the same way
            ' SeatItemValue counts them.
            For Each objItem As cTransItem In Me.TransItems.Items
                If objItem IsNot Nothing AndAlso _
                (Not objItem.ErrorCorrected) AndAlso _
                objItem.SeatNo = objSeatInfo.SeatNo AndAlso _
                objItem.AddToSubTotal = True Then
                    iCount += 1
                End If
            Next
            If iCount = 0 Then
                m_CollSeats.Remove(szKey)
                bReturn = True
            Else
                bReturn = False
            End If
        Else
            bReturn = True
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Counts how many distinct seat numbers above 0 carry at least one live subtotal line. Lines
    ''' on seat 1, seat 1 and seat 3, plus one with no seat, give 2.
    ''' </summary>
    Public Function BillsFromSeats() As Integer
        Dim objItem As cTransItem
        Dim hsSeats As New Hashtable
        Dim iCountOfSoloItems As Integer = 0

        For Each objItem In Me.TransItems.Items
            If objItem IsNot Nothing Then

                If Not objItem.ErrorCorrected Then
                    If objItem.AddToSubTotal Then

                        'AddToSubTotal means the transaction will print on the receipt... 
                        If objItem.SeatNo > 0 Then
                            ' The Hashtable is used only as a set of seat numbers, so each value
                            ' is stored as Nothing.
                            If Not hsSeats.ContainsKey(objItem.SeatNo) Then
                                hsSeats.Add(objItem.SeatNo, Nothing)
                            End If
                        Else
                            iCountOfSoloItems += 1
                        End If
                    End If
                End If

            End If
        Next

        Return hsSeats.Count
    End Function

    ''' <summary>
    ''' Returns the object held in m_CollSeats, not a copy built here.
    ''' </summary>
    Public Function GetSeats() As cCollection

        Return m_CollSeats

    End Function

    ''' <summary>
    ''' Looks a line up by its key in TransItems and returns Nothing when the key is absent.
    ''' </summary>
    Public Function Item(ByVal szTransItemKey As String) As cTransItem
        If Me.TransItems.Contains(szTransItemKey) Then
            Return CType(Me.TransItems.Item(szTransItemKey), cTransItem)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The earliest business date over every line in every grouped item list of m_collTransactions.
    ''' When no line qualifies, the result is the default Date value.
    ''' </summary>
    Public ReadOnly Property FirstBusinessDate() As Date
        Get

            Dim arrOrderedByDate As New SortedList
            Dim dLargestsDay As Date

            ' Take a look at the trans...
            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                ' A line counts when it is on the subtotal, or when it is visible, not a store or
                ' pickup marker, and not error corrected. Subtotal lines are taken even if error
                ' corrected. Only lines with a non-empty BusDateSold are used.
                For Each objTrans As cTransactionItems In m_collTransactions.Items
                    For Each objItem As cTransItem In objTrans.Items.Items
                        If objItem IsNot Nothing Then
                            If objItem.AddToSubTotal Then
                                If objItem.BusDateSold.Length > 0 Then
                                    If objItem.BusDate > dLargestsDay Then dLargestsDay = objItem.BusDate
                                    If Not arrOrderedByDate.ContainsKey(objItem.BusDate) Then
                                        arrOrderedByDate.Add(objItem.BusDate, objItem.BusDate)
                                    End If
                                End If
                            ElseIf Not objItem.HiddenOnJournal AndAlso objItem.LineType <> cTransItem.eLineTypes.eTrackStoreMarker AndAlso objItem.LineType <> cTransItem.eLineTypes.eTrackPickupMarker AndAlso Not objItem.ErrorCorrected Then
                                If objItem.BusDateSold.Length > 0 Then
                                    If objItem.BusDate > dLargestsDay Then dLargestsDay = objItem.BusDate
                                    If Not arrOrderedByDate.ContainsKey(objItem.BusDate) Then
                                        arrOrderedByDate.Add(objItem.BusDate, objItem.BusDate)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

            End If

            ' The result starts at the largest date seen and is lowered to each smaller distinct
            ' date. Dates 3rd, 1st and 2nd give the 1st.
            If arrOrderedByDate.Count > 0 Then

                FirstBusinessDate = dLargestsDay

                For Each objDE As DictionaryEntry In arrOrderedByDate
                    If objDE.Value < FirstBusinessDate Then
                        FirstBusinessDate = objDE.Value
                    End If
                Next
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same line filter as FirstBusinessDate, but it returns the latest business date. When no line
    ''' qualifies, the result is the default Date value.
    ''' </summary>
    Public ReadOnly Property LastBusinessDate() As Date
        Get

            Dim arrOrderedByDate As New SortedList
            Dim dLargestsDay As Date

            ' Take a look at the trans...
            If m_collTransactions IsNot Nothing AndAlso m_collTransactions.Items IsNot Nothing Then
                For Each objTrans As cTransactionItems In m_collTransactions.Items
                    For Each objItem As cTransItem In objTrans.Items.Items
                        If objItem IsNot Nothing Then
                            If objItem.AddToSubTotal Then
                                If objItem.BusDateSold.Length > 0 Then
                                    If objItem.BusDate > dLargestsDay Then dLargestsDay = objItem.BusDate
                                    If Not arrOrderedByDate.ContainsKey(objItem.BusDate) Then
                                        arrOrderedByDate.Add(objItem.BusDate, objItem.BusDate)
                                    End If
                                End If
                            ElseIf Not objItem.HiddenOnJournal AndAlso objItem.LineType <> cTransItem.eLineTypes.eTrackStoreMarker AndAlso objItem.LineType <> cTransItem.eLineTypes.eTrackPickupMarker AndAlso Not objItem.ErrorCorrected Then
                                If objItem.BusDateSold.Length > 0 Then
                                    If objItem.BusDate > dLargestsDay Then dLargestsDay = objItem.BusDate
                                    If Not arrOrderedByDate.ContainsKey(objItem.BusDate) Then
                                        arrOrderedByDate.Add(objItem.BusDate, objItem.BusDate)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

            End If

            ' The result is seeded with the largest date found during the scan, so the loop below
            ' can only confirm it. Dates 3rd, 1st and 2nd give the 3rd.
            If arrOrderedByDate.Count > 0 Then

                LastBusinessDate = dLargestsDay

                For Each objDE As DictionaryEntry In arrOrderedByDate
                    If objDE.Value > LastBusinessDate Then
                        LastBusinessDate = objDE.Value
                    End If
                Next
            End If
        End Get
    End Property

   
End Class
