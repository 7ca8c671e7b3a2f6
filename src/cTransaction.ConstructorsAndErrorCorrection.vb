' Holds a transaction's identity and creation data, formats its back-office reply and track file
' path, serializes it, and corrects or reprices its lines. ErrorCorrect is the main correction
' path: it marks the chosen line and every dependent line (linked, condiment and modifier lines)
' through SetCorrectionState, records each with PushSales and AddItemToCollection, then removes
' queued lines and recalculates the subtotal. ReduceItemValue, ErrorCorrect and
' SystemErrorCorrectItem share m_collJournalItems, pairing a line with the first unwritten journal
' entry that has the same Key. ShiftLevelProc reprices a line in place, or falls back to
' SystemErrorCorrectItem plus a fresh line when in-place editing is not possible.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms

Partial Public Class cTransaction

#Region "Variables"
    Private m_iCurrentTransaction As Integer = 0
    ''' <summary>
    ''' Journal entries for the transaction; the correction methods here look up the first entry
    ''' with a matching Key that is not JournalWritten, and replace or remove entries by index or
    ''' reference.
    ''' </summary>
    Private m_collJournalItems As New ArrayList

    Private m_szTrasnsactionGUID As String = String.Empty
    Private m_szRecalledTrasnsactionGUID As String = String.Empty
    Private m_lRCount As Long = 0
    Private m_lTransNo As Long = 0
    ''' <summary>
    ''' Filled by SetDateTimeCreated as text, alongside m_szTimeCreated, and sent in
    ''' BackOfficeReplyString.
    ''' </summary>
    Private m_szDateCreated As String = String.Empty
    Private m_szTimeCreated As String = String.Empty

    Private m_CollSeats As New cCollection
    'Price Levels
    Private m_iBasePriceLevel As Integer = -1
    Private m_bPriceLevelSetByUser As Boolean = False
    Private m_lBaseMainKeyboard As Long = 0
    Private m_lBaseQuickServiceKeyboard As Long = 0

    Private m_iCurrentPriceLevel As Integer = -1

    Private m_objRevertBackSeatingArea As New cRevertBack
    Private m_objRevertBackPriceLevel As New cRevertBack
    Private m_collTaxTotals As New cCollection
    Private m_bPrintReceipt As Boolean = True

    Private m_szIntegratorId As String = ""
    Private m_lTrackNumber As Long = 0

    Private m_objRefundFlags As New cRefundFlags
    Private m_objIntervalFlags As New cIntervalFlags

    Private m_objActiveCondiment As New cActiveCondiment

    Private m_CollExtraFooterDetails As New ArrayList
    Private m_iEFTLockECR As Integer = 0

    Private m_bPrintCompulsoryReceipt As Boolean = False

    Private m_objWastageFlags As New cWastageFlags

    Private m_arrAllergen As New cCollection

    Private _WritePendingSalesLock As Object = New Object()

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Sleep(0) only gives up the rest of the current thread's time slice; it sets no state.
        System.Threading.Thread.Sleep(0)
    End Sub
    ''' <summary>
    ''' Each instance built here gets a new GUID, so TrackFileName yields a distinct file for each
    ''' transaction.
    ''' </summary>
    Public Sub New(ByVal eTrackType As eTrackType, ByVal lOffset As Long, ByVal lClerkId As Long, ByVal iEcrNo As Integer, ByVal bTraining As Boolean, ByVal iLocation As Integer, ByVal bEngineerTrack As Boolean, ByVal iSeatingArea As Integer)
        m_eTrackType = eTrackType
        m_bTrainingTrack = bTraining
        m_szTrasnsactionGUID = Guid.NewGuid.ToString()
        m_lOffset = lOffset
        m_bClearJournal = True
        m_lBillNo = 0
        m_iLocation = iLocation
        m_dtTimeCreated = DateTime.Now()
        m_bEngineerTrack = bEngineerTrack
        m_lClerkIDCreated = lClerkId
        m_iCreatedOnEcr = iEcrNo
        m_iSeatingArea = iSeatingArea
        ' Both the DateTime field and the text fields come from separate DateTime.Now calls, so
        ' they can differ by a tick.
        SetDateTimeCreated(DateTime.Now)
    End Sub
    Public Sub SetDateTimeCreated(ByVal dtDateTime As DateTime)
        ' Day and month are padded to two digits and the year is written unpadded, giving
        ' day/month/year text.
        m_szDateCreated = dtDateTime.Day.ToString.PadLeft(2, "0"c) & "/" & dtDateTime.Month.ToString.PadLeft(2, "0"c) & "/" & dtDateTime.Year
        ' Each part is padded to two digits, so 9 hours 5 minutes 7 seconds becomes "09:05:07".
        m_szTimeCreated = dtDateTime.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDateTime.Minute.ToString.PadLeft(2, "0"c) & ":" & dtDateTime.Second.ToString.PadLeft(2, "0"c)
    End Sub
    Public Property RefreshJournalOnNextKey() As Boolean
        Get
            RefreshJournalOnNextKey = m_bRefreshJournalOnNextKey
        End Get
        Set(ByVal Value As Boolean)
            m_bRefreshJournalOnNextKey = Value
        End Set
    End Property

    Public Function BackOfficeReplyString(ByVal iEcrNo As Integer) As String
        ' Builds one record whose fields are each followed by ChrW(31), except the last
        ' (LockedToClerk); the leading number and the literal "1", "0" and empty fields are fixed
        ' values, so the field order must match whatever reads this reply.
        Dim szReplyString As String = 81 & ChrW(31)
        szReplyString = szReplyString & "1" & ChrW(31)
        szReplyString = szReplyString & m_eTrackType & ChrW(31)  'track type
        szReplyString = szReplyString & m_lOffset & ChrW(31)
        szReplyString = szReplyString & m_szTrasnsactionGUID & ChrW(31)
        szReplyString = szReplyString & iEcrNo & ChrW(31)
        szReplyString = szReplyString & m_szTimeCreated & ChrW(31)
        szReplyString = szReplyString & m_dtLastStoredTime.ToShortTimeString & ChrW(31)
        szReplyString = szReplyString & m_dtBillPrintTime.ToShortTimeString & ChrW(31)
        ' Booleans such as m_bSuspendedSale are appended through string concatenation, so they
        ' appear as "True" or "False".
        szReplyString = szReplyString & SaleTotal(True, False) & ChrW(31)
        szReplyString = szReplyString & Covers(True) & ChrW(31)
        szReplyString = szReplyString & m_lBillNo & ChrW(31)
        szReplyString = szReplyString & "0" & ChrW(31)
        szReplyString = szReplyString & m_bSuspendedSale & ChrW(31)
        szReplyString = szReplyString & m_bTrainingTrack & ChrW(31)
        szReplyString = szReplyString & m_lLastStoredClerk & ChrW(31)
        szReplyString = szReplyString & PluCount(True, True) & ChrW(31)
        szReplyString = szReplyString & TrackName & ChrW(31) 'track name
        szReplyString = szReplyString & String.Empty & ChrW(31)
        szReplyString = szReplyString & ClerkForNextPickup & ChrW(31)
        szReplyString = szReplyString & LockedToClerk

        BackOfficeReplyString = szReplyString
    End Function
    ''' <summary>
    ''' szAppPath is joined directly to the folder name, so it must end in a path separator;
    ''' LocalMode selects the Tracks folder, otherwise TrackMaster, and the file is named by the
    ''' transaction GUID.
    ''' </summary>
    Public Function TrackFileName(ByVal szAppPath As String) As String
        If LocalMode Then
            TrackFileName = szAppPath & "Tracks\" & TransactionGUID & ".Bin"
        Else
            TrackFileName = szAppPath & "TrackMaster\" & TransactionGUID & ".Bin"
        End If
    End Function
    ''' <summary>
    ''' trx starts as Nothing and is returned as cUtilities.SerializeCopy leaves it.
    ''' </summary>
    Public Function CreateCopy() As cTransaction
        Dim trx As cTransaction = Nothing
        cUtilities.SerializeCopy(Me, trx)
        Return trx
    End Function
    ''' <summary>
    ''' Returns the length reported by cUtilities.Serialize, or -1 when the file stream cannot be
    ''' created; the stream is closed after serializing.
    ''' </summary>
    Public Function Serialize(ByVal szFileName As String, ByRef szErr As String) As Long
        Dim serialRes As cUtilities.SerializeResult
        Dim lFileLen As Long = -1
        Dim fs As System.IO.FileStream = cUtilities.CreateFileStream(szFileName)

        If fs IsNot Nothing Then
            serialRes = cUtilities.Serialize(Me, fs)
            szErr = serialRes.m_szError
            lFileLen = serialRes.m_lFileLen
            cUtilities.CloseFileStream(fs)
        Else
            ' The failure message is written only when the caller passed a non-Nothing szErr.
            If szErr IsNot Nothing Then
                szErr = "Failed To Create File: " & szFileName
            End If
            Return -1
        End If

        Return lFileLen
    End Function

    ''' <summary>
    ''' szError changes only when serialization reports an error; otherwise the caller's value is
    ''' left as it was.
    ''' </summary>
    Public Function Serialize(ByRef s As System.IO.MemoryStream, ByRef szError As String) As Long
        Dim serialRes As cUtilities.SerializeResult
        serialRes = cUtilities.Serialize(Me, s)
        If serialRes.m_bError Then
            szError = serialRes.m_szError
        End If
        Return serialRes.m_lFileLen
    End Function

#End Region


#Region "Error Correcting"

    ''' <summary>
    ''' Lowers a line's value by dVal and keeps the journal in step, either by lowering the matching
    ''' journal entry or by adding a system-corrected line worth dVal.
    ''' </summary>
    Public Sub ReduceItemValue(ByVal objItem As cTransItem, ByVal dVal As Decimal)
        Dim objJournalLineToUpdate As cTransItem = Nothing
        Dim objJournalLineToFind As cTransItem = Nothing

        If Not objItem.JournalWritten Then
            ' The loop stops at the first unwritten entry with the same Key; that entry is used
            ' only if its total still equals the item's, otherwise no match is taken.
            For Each objJournalLineToFind In m_collJournalItems
                If objJournalLineToFind.Key = objItem.Key AndAlso Not objJournalLineToFind.JournalWritten Then
                    If objJournalLineToFind.TotalValue = objItem.TotalValue Then
                        objJournalLineToUpdate = objJournalLineToFind
                    End If
                    Exit For
                End If
            Next
        End If

        ' Example: a line worth 10 reduced by 3 becomes 7; a matched journal entry worth 10 also
        ' becomes 7.
        objItem.TotalValue = objItem.TotalValue - dVal

        If objJournalLineToUpdate IsNot Nothing Then
            objJournalLineToUpdate.TotalValue = objJournalLineToUpdate.TotalValue - dVal
        Else
            ' if here there is no journal merge. Just add the item that is meant to be journal merged to the journal
            objJournalLineToUpdate = CType(objItem.Clone, cTransItem)
            objJournalLineToUpdate.TotalValue = dVal
            objJournalLineToUpdate.CorrectedStatus = cTransItem.eCorrectionType.eSystemCorrected
            AddItemToCollection(0, 0, objJournalLineToUpdate.TotalValueIgnoreComps, objJournalLineToUpdate, "", Not objJournalLineToUpdate.CommitToSalesTotalsAtFinal, False, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Corrects lines tied to objItem in either direction: lines whose LinkedItemKey is objItem's
    ''' Key, and the line whose Key is objItem's LinkedItemKey; lines already error corrected are
    ''' skipped.
    ''' </summary>
    Private Sub CorrectLinkedItems(ByRef objJournal As CustomControl.CustomJournal,
                                   ByRef objItem As cTransItem,
                                   ByVal eType As cTransItem.eCorrectionType,
                                   ByVal lReasonCode As Long,
                                   ByRef objCurrentClerk As cClerkRec,
                                   ByVal objThisEcr As cECRRec,
                                   ByVal objCCTV As cCCTVDevice,
                                   ByRef objSalesBroadcast As cSalesBroadcast,
                                   ByRef objRearForm As CustomControl.frmRearScreen,
                                   ByRef arrItemsToRemove As ArrayList,
                                   ByRef arrCorrectedItems As ArrayList,
                                   ByRef arrRemovedSubItems As ArrayList,
                                   ByVal bCorrectedInPayment As Boolean)

        For Each objItemToError As cTransItem In Me.TransItems.Items
            Dim bDoIt As Boolean = False

            ' The Length checks stop empty keys from matching each other.
            If objItemToError.LinkedItemKey.Length > 0 AndAlso objItemToError.LinkedItemKey = objItem.Key Then
                bDoIt = True
            End If

            If objItem.LinkedItemKey.Length > 0 AndAlso objItemToError.Key = objItem.LinkedItemKey Then
                bDoIt = True
            End If

            If bDoIt AndAlso Not objItemToError.ErrorCorrected Then
                SetCorrectionState(objItemToError, eType, lReasonCode, objCurrentClerk, objThisEcr, bCorrectedInPayment, objJournal)
                arrCorrectedItems.Add(objItemToError)
                ' Lines put in arrRemovedSubItems later have their modifier lines corrected by
                ' ErrorCorrect through CorrectMods.
                arrRemovedSubItems.Add(objItemToError)

                ' A clerk correction marks the line on the journal; any other correction type
                ' queues the line for removal by the caller.
                If ClerkCorrection(eType) Then 'clerk correction
                    SetErrorCorrect(objJournal, objItemToError, objRearForm, True)
                Else
                    arrItemsToRemove.Add(objItemToError)
                End If

                PushSales(objSalesBroadcast, objCCTV, objItemToError, 0L, False, WastageFlags.IsWastage)
                ' Every corrected linked line is also recorded through PushSales and
                ' AddItemToCollection with its own quantity, stock quantity and value.
                AddItemToCollection(objItemToError.Quantity, objItemToError.StockQuantity, objItemToError.TotalValueIgnoreComps, objItemToError, "", True, False, Nothing, Nothing, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Corrects one line and its dependents and returns every line whose state was set; the list is
    ''' empty when objItem is Nothing or already error corrected.
    ''' </summary>
    Public Function ErrorCorrect(ByVal szApppath As String,
                                 ByVal eLog As cLog.eLogType,
                                 ByVal objJournal As CustomControl.CustomJournal,
                                 ByVal szCurencySymbol As String,
                                 ByVal objItem As cTransItem,
                                 ByRef objCurrentClerk As cClerkRec,
                                 ByVal objThisEcr As cECRRec,
                                 ByVal objSalesBroadcast As cSalesBroadcast,
                                 ByVal eType As cTransItem.eCorrectionType,
                                 ByRef objRearForm As CustomControl.frmRearScreen,
                                 ByVal objRearDisplay As cRearDisplay,
                                 ByVal objCCTV As cCCTVDevice,
                                 ByVal bUpdateRearDisplay As Boolean,
                                 ByVal lReasonCode As Long,
                                 ByVal bPrintExtraReceiptWithSignature As Boolean,
                                 ByVal bPrintErrorCorrectsAfterStore As Boolean,
                                 ByVal lClerkManagerOverride As Long,
                                 ByVal bCorrectCondiments As Boolean,
                                 ByVal bCorrectedInPayment As Boolean _
                                 ) As ArrayList

        Dim arrItemsToRemove As New ArrayList
        Dim arrCorrectedItems As New ArrayList
        Dim arrRemovedSubItems As New ArrayList

        Dim objMatchItem As cTransItem = Nothing

        If objItem IsNot Nothing Then
            'prevent error correcting an already error corrected line
            If Not objItem.ErrorCorrected Then
                ' A clerk correction on a line that has already been stored is recorded as a
                ' correction after store.
                If eType = cTransItem.eCorrectionType.eClerkCorrected Then
                    If objItem.Stored Then
                        eType = cTransItem.eCorrectionType.eClerkCorrectedAfterStore
                    End If
                End If

                ClearJournalProc(objJournal, objRearForm)

                ' The pickup marker is written at most once, since the flag is cleared straight
                ' after.
                If m_bWritePickupMarker Then
                    AddTrackPickupMarker(objJournal, szCurencySymbol, objCurrentClerk, objThisEcr, objSalesBroadcast, objCCTV, String.Empty)
                    m_bWritePickupMarker = False
                End If

                ' A pending journal refresh is done before any correction so the journal reflects
                ' all lines first.
                If m_bRefreshJournalOnNextKey Then
                    FillJournal(objJournal, True, objThisEcr, False, eJournalAddTypes.eAll, objRearForm)
                    m_bRefreshJournalOnNextKey = False
                End If

                ' Remove Loyalty if line has loyalty item
                If objItem.LineType = cTransItem.eLineTypes.eLoyaltyCustomer Then ClearLoyalty(objItem.CardNoUsed)

                ' Correcting an EFT cash back line also corrects the lines linked to it.
                If objItem.LineType = cTransItem.eLineTypes.eEFTCashBack Then
                    CorrectLinkedItems(objJournal, objItem, eType, lReasonCode, objCurrentClerk, objThisEcr, objCCTV, objSalesBroadcast, objRearForm, arrItemsToRemove, arrCorrectedItems, arrRemovedSubItems, False)
                End If

                If objItem.LineType = cTransItem.eLineTypes.eAdjustment Then
                    CorrectPlusDiscount(szApppath, eLog, objJournal, objCurrentClerk, objItem, objSalesBroadcast, eType, objCCTV, lReasonCode, lClerkManagerOverride, objThisEcr)
                End If

                If objItem.LineType = cTransItem.eLineTypes.eChangePrintGroup Then
                    If objItem.PriceWasOverride Then
                        For Each objTransItem As cTransItem In Me.TransItems.Items
                            ' When a print group change with an overridden price is corrected,
                            ' uncorrected lines still in that group (matched by the change line's
                            ' Offset) go back to group 0.
                            If objTransItem.ErrorCorrected = False AndAlso objTransItem.PrinterGroup = objItem.Offset Then
                                objTransItem.PrinterGroup = 0
                            End If
                        Next
                    End If
                End If
                'add to the clerk screen
                If ClerkCorrection(eType) AndAlso objItem.AddToSubTotal Then
                    AddClerkErrorCorrected(objCurrentClerk, objThisEcr, objRearForm, objRearDisplay, objSalesBroadcast, objCCTV, lReasonCode, eType, objItem.TotalValue, bPrintExtraReceiptWithSignature, bPrintErrorCorrectsAfterStore, lClerkManagerOverride)
                End If

                Dim bSystemError As Boolean = False

                ' Only eSystemCorrected takes the system path; eTransactionVoid and all other
                ' types are treated as normal corrections.
                Select Case eType
                    Case cTransItem.eCorrectionType.eSystemCorrected
                        bSystemError = True
                    Case cTransItem.eCorrectionType.eTransactionVoid
                        bSystemError = False
                    Case Else
                        bSystemError = False
                End Select

                ' A condiment correction with a nonzero value is handled as a normal, printed
                ' correction even when the type is system corrected.
                If bCorrectCondiments AndAlso objItem.TotalValue <> 0 Then
                    'we are correcting a condiment on its own- treat as normal correct
                    bSystemError = False
                End If

                If bSystemError Then
                    If Not objItem.JournalWritten Then
                        ' Same matching as ReduceItemValue: the first unwritten entry with the
                        ' same Key, used only if its total equals the line's.
                        For Each objFoundItem As cTransItem In m_collJournalItems
                            If objFoundItem.Key = objItem.Key AndAlso Not objFoundItem.JournalWritten Then
                                If objFoundItem.TotalValue = objItem.TotalValue Then
                                    objMatchItem = objFoundItem
                                End If
                                Exit For
                            End If
                        Next
                    End If

                    ' When the line has an unwritten journal twin, the line and the twin are
                    ' simply removed and the method returns at once, skipping condiments,
                    ' modifiers and the subtotal and rear display updates.
                    If objMatchItem IsNot Nothing Then
                        SetCorrectionState(objItem, eType, lReasonCode, objCurrentClerk, objThisEcr, bCorrectedInPayment, objJournal)

                        PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
                        RemoveItem(objJournal, objItem, True, objRearForm)

                        If m_collJournalItems.Contains(objMatchItem) Then
                            m_collJournalItems.Remove(objMatchItem)
                        End If

                        arrCorrectedItems.Add(objItem)

                        Return arrCorrectedItems
                    End If
                End If

                SetCorrectionState(objItem, eType, lReasonCode, objCurrentClerk, objThisEcr, bCorrectedInPayment, objJournal)

                arrCorrectedItems.Add(objItem)

                ' The override and reason are stored on the line after SetCorrectionState so the
                ' values passed in here are the ones kept.
                objItem.ClerkManagerOverride = lClerkManagerOverride
                objItem.ErrorCorrectReason = lReasonCode

                ' System corrections are not printed; the line is queued for removal instead.
                If Not bSystemError Then ' do not print a system correct
                    SetErrorCorrect(objJournal, objItem, objRearForm, True)
                Else
                    arrItemsToRemove.Add(objItem)
                End If

                If bCorrectCondiments Then
                    ' Only a main line (one with no MainPlu) pulls in its condiments: each
                    ' uncorrected line whose MainPlu has this line's Key is corrected in the same
                    ' way as a linked line.
                    If objItem.MainPlu Is Nothing Then
                        For Each objItemToError As cTransItem In Me.TransItems.Items
                            If objItemToError.ErrorCorrected = False AndAlso objItemToError.MainPlu IsNot Nothing AndAlso objItem.Key = objItemToError.MainPlu.Key Then
                                SetCorrectionState(objItemToError, eType, lReasonCode, objCurrentClerk, objThisEcr, bCorrectedInPayment, objJournal)

                                arrCorrectedItems.Add(objItemToError)
                                arrRemovedSubItems.Add(objItemToError)

                                If ClerkCorrection(eType) Then 'clerk correction
                                    SetErrorCorrect(objJournal, objItemToError, objRearForm, True)
                                Else
                                    arrItemsToRemove.Add(objItemToError)
                                End If

                                PushSales(objSalesBroadcast, objCCTV, objItemToError, 0L, False, WastageFlags.IsWastage)
                                AddItemToCollection(objItemToError.Quantity, objItemToError.StockQuantity, objItemToError.TotalValueIgnoreComps, objItemToError, "", True, False, Nothing, Nothing, Nothing)
                            End If
                        Next
                    End If

                    CorrectLinkedItems(objJournal, objItem, eType, lReasonCode, objCurrentClerk, objThisEcr, objCCTV, objSalesBroadcast, objRearForm, arrItemsToRemove, arrCorrectedItems, arrRemovedSubItems, False)
                End If

                ' Modifier lines are corrected for each dependent line first and then for the main
                ' line.
                If arrRemovedSubItems IsNot Nothing AndAlso arrRemovedSubItems.Count > 0 Then
                    For Each objRemovedItem As cTransItem In arrRemovedSubItems
                        CorrectMods(objJournal,
                                    objCurrentClerk,
                                    objRearForm,
                                    objRemovedItem,
                                    eType,
                                    lReasonCode,
                                    objSalesBroadcast,
                                    objCCTV,
                                    arrItemsToRemove,
                                    objThisEcr,
                                    False)
                    Next
                End If

                CorrectMods(objJournal,
                            objCurrentClerk,
                            objRearForm,
                            objItem,
                            eType,
                            lReasonCode,
                            objSalesBroadcast,
                            objCCTV,
                            arrItemsToRemove,
                            objThisEcr,
                            False)

                ' A sub-split line is recorded with quantity 0 but keeps its stock quantity and
                ' value, so the split is not counted as a further item.
                Dim iQty As Integer = objItem.Quantity
                Dim dStockQty As Double = objItem.StockQuantity

                If objItem.ItemSplitType = cTransItem.eItemSplitType.eSubSplitItem Then
                    iQty = 0
                End If

                PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
                AddItemToCollection(iQty, dStockQty, objItem.TotalValueIgnoreComps, objItem, "", True, False, Nothing, Nothing, Nothing)

                ' Queued lines are removed only after all corrections are recorded, so every
                ' removal happens after the loops over TransItems.Items have finished.
                For Each objAdjustmentToRemove As cTransItem In arrItemsToRemove
                    RemoveItem(objJournal, objAdjustmentToRemove, True, objRearForm)
                Next

                ' The subtotal is recalculated once, after all lines and removals are done.
                RECalcSubtotal(objJournal, objRearForm)

                If Not bSystemError Then
                    If bUpdateRearDisplay AndAlso objItem.AddToSubTotal Then
                        ' The customer displays show the new total only for non-system
                        ' corrections, when asked to and when the line adds to the subtotal; each
                        ' display is updated only if present.
                        Dim dSubTotalCost As Decimal = SaleTotal(False, True)
                        If objRearDisplay IsNot Nothing Then
                            Dim objLines As New cRearDisplayLines
                            objLines.AddLine1WithValue(String.Empty, String.Empty, 0, 0, False, False)
                            objLines.AddLine2WithValue("TOTAL:", szCurencySymbol, 1, dSubTotalCost, True, False)

                            objRearDisplay.AddDisplayLines(objLines)
                        End If
                        If objRearForm IsNot Nothing Then
                            objRearForm.AddLine1WithValue(String.Empty, String.Empty, 0, 0, False, CustomControl.frmRearScreen.eLineType.eNormalLine)
                            objRearForm.AddLine2WithValue("TOTAL:", szCurencySymbol, 1, dSubTotalCost, True, CustomControl.frmRearScreen.eLineType.eNormalLine)
                        End If
                    End If
                End If

            End If
        End If

        Return arrCorrectedItems
    End Function

    ''' <summary>
    ''' Applies the correction type, reason and ECR details to a line; the clerk ID and in-payment
    ''' flag are set only when a clerk is given and the type is not eNotCorrected.
    ''' </summary>
    Private Sub SetCorrectionState(ByRef objItem As cTransItem, ByVal eType As cTransItem.eCorrectionType, ByVal lReasonCode As Long, ByRef objCurrentClerk As cClerkRec, ByVal objThisEcr As cECRRec, ByVal bCorrectedInPayment As Boolean, ByVal objJournal As CustomControl.CustomJournal)
        objItem.CorrectedStatus = eType
        objItem.ErrorCorrectReason = lReasonCode
        objItem.SetCorrectedDetails(objThisEcr)
        If objCurrentClerk IsNot Nothing AndAlso eType <> cTransItem.eCorrectionType.eNotCorrected Then
            objItem.ClerkCorrectedItem = objCurrentClerk.ClerkID
            objItem.CorrectedInPayment = bCorrectedInPayment
            ' A condiment carrying a set-menu deduction passes that amount to ChangeTotalValue on
            ' its main line, so the main line's value is changed along with the condiment's
            ' correction.
            If objItem.SetMenuDeductionValueForCondiment <> Decimal.Zero Then
                If objItem.MainPlu IsNot Nothing Then
                    ChangeTotalValue(objItem.MainPlu, objItem.SetMenuDeductionValueForCondiment, objJournal, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Corrects every uncorrected line whose LinkedPluModGUID equals objItem's PluModGUID; an item
    ''' with an empty PluModGUID has no modifier lines and nothing is done.
    ''' </summary>
    Private Sub CorrectMods(ByVal objJournal As CustomControl.CustomJournal,
                            ByRef objCurrentClerk As cClerkRec,
                            ByRef objRearForm As CustomControl.frmRearScreen,
                            ByRef objItem As cTransItem,
                            ByVal eType As cTransItem.eCorrectionType,
                            ByVal lReasonCode As Long,
                            ByVal objSalesBroadcast As cSalesBroadcast,
                            ByVal objCCTV As cCCTVDevice,
                            ByRef arrItemsToRemove As ArrayList,
                            ByVal objThisEcr As cECRRec,
                            ByVal bCorrectedInPayment As Boolean)

        If objItem.PluModGUID.Length > 0 Then
            For Each objModifierLineToBeCorrected As cTransItem In Me.TransItems.Items
                If Not objModifierLineToBeCorrected.ErrorCorrected AndAlso objItem.PluModGUID = objModifierLineToBeCorrected.LinkedPluModGUID Then
                    SetCorrectionState(objModifierLineToBeCorrected, eType, lReasonCode, objCurrentClerk, objThisEcr, bCorrectedInPayment, objJournal)
                    ' As with linked lines, a clerk correction marks the modifier on the journal,
                    ' and any other type queues it in arrItemsToRemove for the caller to remove.
                    If ClerkCorrection(eType) Then ' clerk correction
                        SetErrorCorrect(objJournal, objModifierLineToBeCorrected, objRearForm, True)
                    Else
                        arrItemsToRemove.Add(objModifierLineToBeCorrected)
                    End If
                    PushSales(objSalesBroadcast, objCCTV, objModifierLineToBeCorrected, 0L, False, WastageFlags.IsWastage)
                    AddItemToCollection(objModifierLineToBeCorrected.Quantity, objModifierLineToBeCorrected.StockQuantity, objModifierLineToBeCorrected.TotalValueIgnoreComps, objModifierLineToBeCorrected, "", True, False, Nothing, Nothing, Nothing)
                End If
            Next
        End If

    End Sub

#End Region


#Region "ShiftLevelProc for normal linked plus discount or linked plus tax "

    ''' <summary>
    ''' Reprices a line for a new price level, editing it in place when its journal entry can still
    ''' be changed, and otherwise system-correcting it and adding the repriced line again.
    ''' </summary>
    Public Sub ShiftLevelProc(ByVal objThisEcr As cECRRec, ByVal objJournal As CustomControl.CustomJournal, ByVal iPriceLevel As Integer, ByVal objCurrentClerk As cClerkRec, ByVal objPluRec As cPluRec, ByRef objItem As cTransItem, ByVal dUseNewPrice As Decimal, ByRef arrRemoveAdjustmentLines As ArrayList)
        ' A line already written to the journal cannot be edited in place, and neither can one
        ' with no journal entry found by GetJournalItem.
        Dim bReject As Boolean = objItem.JournalWritten
        Dim objJournalItem As cTransItem = Nothing

        Dim dNewLinePrice As Decimal = dUseNewPrice

        If Not bReject Then
            ' find corresponding item in journal
            objJournalItem = GetJournalItem(objItem.Key)
            If objJournalItem Is Nothing Then bReject = True
        End If


        ' Negative-value PLUs get a negative price, so a price of 2.50 becomes -2.50.
        If objPluRec.m_bPluIsNegativeValue AndAlso dNewLinePrice > 0 Then dNewLinePrice = -dNewLinePrice

        ' When the price changes on a line that has adjustments, the linked adjustments are added
        ' to arrRemoveAdjustmentLines, once each, for the caller to remove.
        If dNewLinePrice <> objItem.ItemPrice AndAlso objItem.AdjustedTimes <> 0 Then ' the price changes on a line with adjustments - remove any plus discount attached to it

            Dim iArrIndex As Integer = 0
            Dim arrItems(0) As String
            Dim arrAdjustments(0) As cTransItem
            ' AdjustmentListForPlus fills the arrays and sets iArrIndex; zero means no linked
            ' adjustments were found.
            AdjustmentListForPlus(objItem, arrItems, arrAdjustments, iArrIndex)

            If iArrIndex > 0 Then ' there are adjustments linked to this line

                For Each objAdjustmentToRemove As cTransItem In arrAdjustments ' loop though list of linked items and add to the remove list
                    If Not arrRemoveAdjustmentLines.Contains(objAdjustmentToRemove) Then
                        arrRemoveAdjustmentLines.Add(objAdjustmentToRemove)
                    End If
                Next
            End If

        End If

        If bReject Then
            ' The old line is system corrected without a sales broadcast or CCTV device, then the
            ' line is repriced and added again with the new level and price.
            SystemErrorCorrectItem(objCurrentClerk, objItem, True, Nothing, Nothing, objThisEcr, objJournal)

            objItem.PriceLevel = iPriceLevel
            objItem.ItemPrice = dNewLinePrice
            ' Example: price 2.50 and quantity 3 give a total of 7.50; for a negative-value PLU
            ' the total is -7.50.
            objItem.TotalValue = objItem.ItemPrice * objItem.Quantity

            AddItemToCollection(objItem.Quantity, objItem.StockQuantity, objItem.TotalValueIgnoreComps, objItem, "", True, False, Nothing, Nothing, Nothing)
        Else
            objItem.PriceLevel = iPriceLevel
            objItem.ItemPrice = dNewLinePrice
            objItem.TotalValue = objItem.ItemPrice * objItem.Quantity
            ' The journal entry gets the same level, price and total so both copies stay in step.
            If objJournalItem IsNot Nothing Then
                objJournalItem.PriceLevel = objItem.PriceLevel
                objJournalItem.ItemPrice = objItem.ItemPrice
                objJournalItem.TotalValue = objItem.TotalValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets a line to system corrected, or to not corrected when bCorrect is False, and records it
    ''' either by replacing its unwritten journal entry or by adding a new line.
    ''' </summary>
    Public Sub SystemErrorCorrectItem(ByRef objCurrentClerk As cClerkRec, ByVal objItem As cTransItem, ByVal bCorrect As Boolean, ByVal objSalesBroadcast As cSalesBroadcast, ByVal objCCTV As cCCTVDevice, ByVal objThisEcr As cECRRec, ByVal objJournal As CustomControl.CustomJournal)
        Dim objJournalItem As cTransItem = Nothing
        Dim eType As cTransItem.eCorrectionType = cTransItem.eCorrectionType.eSystemCorrected
        Dim iLineNotStored As Integer
        If Not objItem.JournalWritten Then
            ' find corresponding item in journal
            For Each OneItem As cTransItem In m_collJournalItems
                ' Only the first unwritten entry with the same Key is used; unlike ErrorCorrect,
                ' the totals are not compared.
                If OneItem.Key = objItem.Key AndAlso Not OneItem.JournalWritten Then
                    objJournalItem = OneItem
                    Exit For
                End If
            Next
            If objJournalItem IsNot Nothing Then
                iLineNotStored = m_collJournalItems.IndexOf(objJournalItem)
                'update the item in the collection
                If iLineNotStored > -1 Then

                    If Not bCorrect Then
                        eType = cTransItem.eCorrectionType.eNotCorrected
                    End If

                    ' Sales are pushed only when the status actually changes, so repeating the
                    ' call with the same bCorrect does not push twice.
                    If objItem.CorrectedStatus <> eType Then
                        SetCorrectionState(objItem, eType, 0, objCurrentClerk, objThisEcr, False, objJournal)
                        PushSales(objSalesBroadcast, objCCTV, objItem, 0L, False, WastageFlags.IsWastage)
                    End If

                    ' The entry is replaced with a clone of the updated line, and the method ends
                    ' without adding a new line.
                    m_collJournalItems(iLineNotStored) = objItem.Clone
                    Exit Sub
                End If
            End If

        End If


        'if were here, no stored journal item to update
        Dim objTransItem As New cTransItem
        ' With no entry to replace, the state is set on a clone and the clone is added, leaving
        ' objItem's own status unchanged on this path.
        objTransItem = objItem.Clone
        If bCorrect Then
            SetCorrectionState(objTransItem, cTransItem.eCorrectionType.eSystemCorrected, 0, objCurrentClerk, objThisEcr, False, objJournal)
        Else
            SetCorrectionState(objTransItem, cTransItem.eCorrectionType.eNotCorrected, 0, objCurrentClerk, objThisEcr, False, objJournal)
        End If
        PushSales(objSalesBroadcast, objCCTV, objTransItem, 0L, False, WastageFlags.IsWastage)
        AddItemToCollection(objTransItem.Quantity, objTransItem.StockQuantity, objTransItem.TotalValueIgnoreComps, objTransItem, "", True, False, Nothing, Nothing, Nothing)

    End Sub

#End Region


End Class
