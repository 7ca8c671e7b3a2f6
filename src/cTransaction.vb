Option Strict On
Option Explicit On

Imports EposDatabase.cConfigData.cPrinterDefinitionRec
Imports Newtonsoft.Json
Imports CustomControls.CustomMsgBox
Imports System.Text

<Serializable()>
<JsonObject(MemberSerialization.Fields)>
Partial Public Class cTransaction

#Region "Class Private Variables"
    Private m_collTransactions As New cCollection

    Private m_eTrackType As eTrackType
    Private m_eTrackStatus As eTrackStatus

    Private m_lOffset As Long
    Private m_szDeliveryLocation As String
    Private m_bRecalledTransaction As Boolean

    Private m_bClearJournal As Boolean

    Private m_bPastKioskStart As Boolean

    Private m_bTrackInUse As Boolean

    <NonSerialized()> Private m_collLinkedTransactions As ArrayList


    Private m_lClerkIDCreated As Long
    Private m_iCreatedOnEcr As Integer
    Private m_bCreatedInLocalMode As Boolean
    Private m_bHasSubtotal As Boolean

    Private m_dtBillPrintTime As DateTime
    Private m_dtLastStoredTime As DateTime
    Private m_iLastEcrStored As Integer
    Private m_lLastStoredClerk As Long

    Private m_dtTimeCreated As DateTime

    Private m_lBillNo As Long
    Private m_lWebOrderNo As Long
    Private m_szWebOrderDisplayNo As String
    Private m_szWebOrderAddress1 As String
    Private m_szWebOrderAddress2 As String
    Private m_szWebOrderAddress3 As String
    Private m_szWebOrderAddress4 As String
    Private m_szWebOrderPostCode As String
    Private m_szWebOrderName As String
    Private m_iWebOrderNamePrintFlags As Integer
    Private m_szWebOrderPhone As String
    Private m_dtWebOrderCollectionTimeFrom As DateTime
    Private m_dtWebOrderCollectionTimeTo As DateTime

    Private m_arrWebOrderText As ArrayList

    Private m_lMediaSeqNo As Long

    Private m_iFishBowlCheckNo As Integer
    Private m_lKVDocSeqNo As Long


    Private m_iCurrentSeatNo As Integer


    Private m_bBasePriceLevelIsTimed As Boolean

    Private m_iSeatingArea As Integer


    Private m_objCurrentMod As cCurrentModifier

    Private m_szCurrentPreFix As String
    Private m_szCurrentSuffix As String

    Private m_bSuspendedSale As Boolean


    Private m_lLastAgeCheck As Long

    Private m_bTrainingTrack As Boolean

    Private m_iLocation As Integer

    Private m_bEngineerTrack As Boolean

    Private m_lTillCashedOffSale As Long
    Private m_lClerkCashedOffSale As Long
    Private m_lFirstClerkSoldItem As Long

    Private m_dtPrintOrderToKPDateTime As DateTime
    Private m_iOrderKPStatus As Integer


    Private m_dtDateCashedOffSale As DateTime
    Private m_dtBusinessDateCashedOffSale As DateTime


    Private m_lPluShiftBy As Long
    Private m_lPluShiftFunctionNo As Long
    Private m_bPluShiftStaysAfterItem As Boolean

    Private m_bPrintNoSaleReceipt As Boolean
    Private m_bPrintVoidTransactionReceipt As Boolean

    Private m_bNoServiceCharge As Boolean

    Private m_iCreatedOnMasterTerminal As Integer


    Private m_szTrackFileSent As String

    Private m_lClerkForNextPickup As Long

    Private m_lLockedToClerk As Long

    Private m_bWritePickupMarker As Boolean

    Private m_bWriteStoreMarker As Boolean
    Private m_bPrintExtraReceipt As Boolean

    Private m_szTrackNoDesc As String

    Private m_bHasJustSplit As Boolean

    Private m_bRefreshJournalOnNextKey As Boolean

    Private m_dtLastBillPrintTimeWarning As DateTime


    Private m_bIsBillLodged As Boolean

    Private m_lTrackStoreSequence As Integer

    Private m_eResStatus As eNumResStatus
    Private m_eResType As eNumResType
    Private m_eWebOrderType As eNumWebOrderType
    Private m_eNumTransactionSource As eNumTransactionSource

    Private m_eOrderType As eNumOrderType

    Private m_dMinCookingTimeMins As Double
    Private m_bConfirmOnPos As Boolean

    Private m_szResCheckID As String
    Private m_lOriginalTransID As Long

    Private m_szResBookingRef As String

    Private m_bAllergenShowWarnings As Boolean

    Private m_bWalkInDeclined As Boolean

#End Region

    Public Shared Function GetCourseStatusNo(ByVal iNo As Long) As eNumResStatus
        Dim eResStatus As eNumResStatus = eNumResStatus.eNoStatus
        Select Case iNo
            Case 1
                eResStatus = eNumResStatus.eCourse1
            Case 2
                eResStatus = eNumResStatus.eCourse2
            Case 3
                eResStatus = eNumResStatus.eCourse3
            Case 4
                eResStatus = eNumResStatus.eCourse4
            Case 5
                eResStatus = eNumResStatus.eCourse5
            Case 6
                eResStatus = eNumResStatus.eCourse6
            Case 7
                eResStatus = eNumResStatus.eCourse7
            Case 8
                eResStatus = eNumResStatus.eCourse8
            Case 9
                eResStatus = eNumResStatus.eCourse9
            Case 10
                eResStatus = eNumResStatus.eCourse10
            Case 11
                eResStatus = eNumResStatus.eCourse11
            Case 12
                eResStatus = eNumResStatus.eCourse12
            Case 13
                eResStatus = eNumResStatus.eCourse13
            Case 14
                eResStatus = eNumResStatus.eCourse14
            Case 15
                eResStatus = eNumResStatus.eCourse15
        End Select
        Return eResStatus
    End Function

    Public Function getKeyAbove(ByVal objItem As cTransItem, ByVal eType As cTransItem.eLineTypes) As String
        Dim objAbove As cTransItem = Nothing

        Dim bFound As Boolean

        For Each objData As cTransItem In TransItems.Items
            If objData.LineType = eType Then
                If objData.Key = objItem.Key Then
                    bFound = True
                    Exit For
                Else
                    objAbove = objData
                End If
            End If
        Next

        If Not objAbove Is Nothing Then
            Return objAbove.Key
        End If

        Return String.Empty

    End Function

    Public Function LastCondItemKey(ByVal objMainPlu As cTransItem) As String
        Dim szKey As String = String.Empty


        If Not objMainPlu Is Nothing Then


            For Each objData As cTransItem In TransItems.Items
                If objData.LineType = cTransItem.eLineTypes.ePLU Then
                    If Not objData.MainPlu Is Nothing Then

                        If (objData.MainPlu.Key = objMainPlu.Key) AndAlso objData.SoldAsCondiment AndAlso (objData.CondimentListPositionUsed = objMainPlu.NewCondiments.ListPos) Then
                            szKey = objData.Key
                        End If
                    End If
                End If
            Next
        End If

        Return szKey
    End Function

    Public Function LastCondiMentKey(ByVal objMainPlu As cTransItem) As String
        Dim szKey As String = String.Empty
        If Not objMainPlu Is Nothing Then

            szKey = objMainPlu.Key

            For Each objData As cTransItem In TransItems.Items
                If objData.LineType = cTransItem.eLineTypes.ePLU Then
                    If Not objData.MainPlu Is Nothing Then
                        If objData.MainPlu.Key = objMainPlu.Key Then
                            szKey = objData.Key
                        End If
                    End If

                End If
            Next
        End If

        Return szKey
    End Function

#Region "Public Properties"

    Public Property TrackFileSent() As String
        Get
            If m_szTrackFileSent Is Nothing Then
                Return String.Empty
            End If
            Return m_szTrackFileSent
        End Get
        Set(ByVal Value As String)
            m_szTrackFileSent = Value
        End Set
    End Property

    Public Property CreatedOnMasterTerminal() As Integer
        Get
            Return m_iCreatedOnMasterTerminal
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_iCreatedOnMasterTerminal Then
                m_iCreatedOnMasterTerminal = Value
            End If
        End Set
    End Property

    Public Property IsBillLodged() As Boolean
        Get
            Return m_bIsBillLodged
        End Get
        Set(ByVal bValue As Boolean)
            m_bIsBillLodged = bValue
        End Set
    End Property

    Public Sub ClearAllergens()
        If Not m_arrAllergen Is Nothing Then
            m_arrAllergen.Clear()
        End If
        AllergenShowWarnings = False

    End Sub

    Public Sub CopyInAllergens(ByVal arrAllergens As Hashtable)
        If Not arrAllergens Is Nothing AndAlso arrAllergens.Count > 0 Then


            For Each objEnt As DictionaryEntry In arrAllergens
                Dim objItem As cAllergenRec = DirectCast(objEnt.Value, cAllergenRec)
                SetAllergenState(objItem.m_lOffset, objItem.Desctiption, objItem.m_bApplysToAll, objItem.m_bSelected)
            Next
        End If
    End Sub

    Public Property WalkInDeclined() As Boolean
        Get

            Return m_bWalkInDeclined
        End Get
        Set(ByVal bValue As Boolean)
            m_bWalkInDeclined = bValue
        End Set
    End Property

    Public Property AllergenShowWarnings() As Boolean
        Get
            Return m_bAllergenShowWarnings
        End Get
        Set(ByVal bValue As Boolean)
            m_bAllergenShowWarnings = bValue
        End Set
    End Property

    Public Function SetAllergenState(ByVal lOffset As Long, ByVal szDesc As String, ByVal bApplysToAll As Boolean, ByVal bselected As Boolean) As cAllergenRec

        If m_arrAllergen Is Nothing Then
            m_arrAllergen = New cCollection()
        End If
        Dim objItem As cAllergenRec
        If m_arrAllergen.Contains(lOffset.ToString) Then
            objItem = DirectCast(m_arrAllergen.Item(lOffset.ToString), cAllergenRec)

        Else
            objItem = New cAllergenRec
            m_arrAllergen.AddItem(lOffset.ToString, objItem)
        End If
        objItem.m_lOffset = lOffset
        objItem.Desctiption = szDesc
        objItem.m_bSelected = True
        objItem.m_bApplysToAll = bApplysToAll
        objItem.m_bSelected = bselected
        Return objItem
    End Function

    Public Function GetAllergenState(ByVal lOffset As Long) As cAllergenRec


        If m_arrAllergen Is Nothing Then
            m_arrAllergen = New cCollection()
        End If
        Dim objItem As cAllergenRec
        If m_arrAllergen.Contains(lOffset.ToString) Then
            objItem = DirectCast(m_arrAllergen.Item(lOffset.ToString), cAllergenRec)

        Else
            objItem = New cAllergenRec

            objItem.m_lOffset = lOffset

            objItem.m_bSelected = False

        End If
        Return objItem
    End Function


    Public Property Allergens() As cCollection
        Get
            If m_arrAllergen Is Nothing Then
                m_arrAllergen = New cCollection()
            End If

            Return m_arrAllergen
        End Get
        Set(ByVal Value As cCollection)
            m_arrAllergen = Value

        End Set
    End Property


    Public ReadOnly Property TransactionSaleType() As cTransItem.eLineSaleType
        Get
            Dim eRet As cTransItem.eLineSaleType = cTransItem.eLineSaleType.eNormal
            If TransItems IsNot Nothing Then
                If Not TransItems.Items() Is Nothing Then
                    For Each objLine As cTransItem In TransItems.Items
                        If Not objLine Is Nothing Then
                            If objLine.ErrorCorrected = False Then

                                Select Case objLine.LineType
                                    Case cTransItem.eLineTypes.eNoSale
                                        eRet = cTransItem.eLineSaleType.eNoSale
                                    Case cTransItem.eLineTypes.eDepositReceived
                                        eRet = cTransItem.eLineSaleType.eDepositRecieved
                                    Case cTransItem.eLineTypes.eLedgerSettleMent
                                        eRet = cTransItem.eLineSaleType.eLedgerSettlement
                                    Case cTransItem.eLineTypes.eVoidTransaction
                                        eRet = cTransItem.eLineSaleType.eVoidTransaction
                                    Case cTransItem.eLineTypes.ePaidOut
                                        eRet = cTransItem.eLineSaleType.ePaidOut
                                    Case cTransItem.eLineTypes.ePaidIn
                                        eRet = cTransItem.eLineSaleType.ePaidIn

                                    Case cTransItem.eLineTypes.eClockOn
                                        eRet = cTransItem.eLineSaleType.eClockOn
                                    Case cTransItem.eLineTypes.eClockOff
                                        eRet = cTransItem.eLineSaleType.eClockOff
                                    Case cTransItem.eLineTypes.eMedia
                                        Select Case objLine.SalesGroup
                                            Case 8
                                                eRet = cTransItem.eLineSaleType.eWasteage

                                        End Select
                                End Select
                            End If
                        End If
                    Next
                End If
            End If

            Return eRet
        End Get
    End Property


    Public Property OriginalTransID() As Long
        Get
            Return m_lOriginalTransID
        End Get
        Set(ByVal Value As Long)
            m_lOriginalTransID = Value
        End Set
    End Property

    Public Property ResCheckID() As String
        Get
            If m_szResCheckID Is Nothing Then
                m_szResCheckID = String.Empty
            End If
            Return m_szResCheckID
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            m_szResCheckID = Value
        End Set
    End Property

    Public Property ResBookingRef() As String
        Get
            If m_szResBookingRef Is Nothing Then
                m_szResBookingRef = String.Empty
            End If
            Return m_szResBookingRef
        End Get
        Set(ByVal Value As String)
            m_szResBookingRef = Value
        End Set
    End Property

    Public Property ResStatus() As eNumResStatus
        Get
            Return m_eResStatus
        End Get
        Set(ByVal Value As eNumResStatus)
            m_eResStatus = Value
        End Set
    End Property

    Public Property WebOrderType() As eNumWebOrderType
        Get
            Return m_eWebOrderType
        End Get
        Set(ByVal Value As eNumWebOrderType)
            m_eWebOrderType = Value
        End Set
    End Property

    Public Property TransactionSource() As eNumTransactionSource
        Get
            Return m_eNumTransactionSource
        End Get
        Set(ByVal Value As eNumTransactionSource)
            m_eNumTransactionSource = Value
        End Set
    End Property

    Public Property OrderType() As eNumOrderType
        Get
            Return m_eOrderType
        End Get
        Set(ByVal Value As eNumOrderType)
            m_eOrderType = Value
        End Set
    End Property


    Public Property MinCookingTimeMins() As Double
        Get
            Return m_dMinCookingTimeMins
        End Get
        Set(ByVal Value As Double)
            m_dMinCookingTimeMins = Value
        End Set
    End Property


    Public Property ConfirmOnPos() As Boolean
        Get
            Return m_bConfirmOnPos
        End Get
        Set(ByVal Value As Boolean)
            m_bConfirmOnPos = Value
        End Set
    End Property
    Public Property ResType() As eNumResType
        Get
            Return m_eResType
        End Get
        Set(ByVal Value As eNumResType)
            m_eResType = Value
        End Set
    End Property

    Public Property TrackStoreSequence() As Integer
        Get
            Return m_lTrackStoreSequence
        End Get
        Set(ByVal Value As Integer)
            m_lTrackStoreSequence = Value
        End Set
    End Property

    Public ReadOnly Property OpenTransactionCount() As Integer
        Get
            If m_collTransactions Is Nothing Then
                Return 0
            End If
            Dim iCount As Integer = 0
            If (m_collTransactions IsNot Nothing) Then
                If m_collTransactions.Items IsNot Nothing Then
                    For Each objData As cTransactionItems In m_collTransactions.Items
                        If objData.CashedOff = False Then
                            iCount = iCount + 1
                        End If
                    Next
                End If
            End If

            Return iCount
        End Get
    End Property

    Public ReadOnly Property TransactionCount() As Integer
        Get
            If m_collTransactions Is Nothing Then
                Return 0
            End If
            Dim lCount As Integer
            If (m_collTransactions IsNot Nothing) Then
                If m_collTransactions.Items IsNot Nothing Then
                    For Each objData As cTransactionItems In m_collTransactions.Items

                        lCount = lCount + 1
                    Next
                End If
            End If

            Return lCount
        End Get
    End Property


    Public ReadOnly Property MaxTrackSpendLine() As cTransItem
        Get
            Try
                If Not TransItems Is Nothing AndAlso Not TransItems.Items Is Nothing Then
                    For Each objLine As cTransItem In TransItems.Items
                        If Not objLine Is Nothing Then
                            If Not objLine.ErrorCorrected Then
                                If objLine.LineType = cTransItem.eLineTypes.eTrackSpendLimit Then

                                    Return objLine
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IntervalFlags() As cIntervalFlags
        Get
            If m_objIntervalFlags Is Nothing Then
                m_objIntervalFlags = New cIntervalFlags()
            End If
            Return m_objIntervalFlags
        End Get
    End Property

    Public ReadOnly Property GetHighestPrinterGroup() As Integer
        Get
            Dim iHighestGroup As Integer = 0
            Try
                If Not TransItems Is Nothing AndAlso Not TransItems.Items Is Nothing Then
                    For Each objLine As cTransItem In TransItems.Items
                        If Not objLine Is Nothing Then
                            If Not objLine.ErrorCorrected Then
                                If objLine.LineType = cTransItem.eLineTypes.ePLU AndAlso objLine.PrinterGroup > iHighestGroup Then
                                    iHighestGroup = objLine.PrinterGroup
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
            Return iHighestGroup
        End Get
    End Property

    Public ReadOnly Property LinkedTransactions() As ArrayList
        Get
            If m_collLinkedTransactions Is Nothing Then
                m_collLinkedTransactions = New ArrayList
            End If
            Return m_collLinkedTransactions
        End Get
    End Property

    Public Sub AddLinkedTransactionGUID(ByVal szLinkedGUID As String)
        If m_collLinkedTransactions Is Nothing Then
            m_collLinkedTransactions = New ArrayList()
        End If

        Dim bFound As Boolean


        For Each szGuid As String In m_collLinkedTransactions
            If szGuid.ToUpper = szLinkedGUID.ToUpper Then
                bFound = True
                Exit For
            End If
        Next

        If bFound = False Then
            m_collLinkedTransactions.Add(szLinkedGUID)

        End If

    End Sub

    Public ReadOnly Property ExtraFooterDetails() As ArrayList
        Get
            If m_CollExtraFooterDetails Is Nothing Then
                m_CollExtraFooterDetails = New ArrayList
            End If
            Return m_CollExtraFooterDetails
        End Get
    End Property

    Public Sub AddExtraFooterDetails(ByVal szFooter As String, ByVal bBold As Boolean, ByVal bDblWidth As Boolean, ByVal bDblHeight As Boolean)
        If m_CollExtraFooterDetails Is Nothing Then
            m_CollExtraFooterDetails = New ArrayList()
        End If
        m_CollExtraFooterDetails.Add(szFooter + ChrW(3) + CStr(bBold) + ChrW(3) + CStr(bDblWidth) + ChrW(3) + CStr(bDblHeight))

    End Sub

    Public ReadOnly Property NegativeTypeSale() As Boolean
        Get
            If IsPaidOut Then
                If RefundFlags.IsRefund Then
                    Return False
                End If
                Return True
            End If

            If IsDRSNegatvieSale() Then
                If RefundFlags.IsRefund Then
                    Return False
                End If
                Return True
            End If

            If RefundFlags.IsRefund Then
                Return True
            End If
            Return False
        End Get

    End Property

    Public ReadOnly Property WastageFlags() As cWastageFlags
        Get
            If m_objWastageFlags Is Nothing Then
                m_objWastageFlags = New cWastageFlags()
            End If
            Return m_objWastageFlags
        End Get
    End Property

    Public ReadOnly Property RefundFlags() As cRefundFlags
        Get
            If m_objRefundFlags Is Nothing Then
                m_objRefundFlags = New cRefundFlags()
            End If
            Return m_objRefundFlags
        End Get
    End Property
    Public Property WritePickUpMarker() As Boolean
        Get
            Return m_bWritePickupMarker
        End Get
        Set(ByVal bValue As Boolean)
            m_bWritePickupMarker = bValue
        End Set
    End Property

    Public Property WriteStoreMarker() As Boolean
        Get
            Return m_bWriteStoreMarker
        End Get
        Set(ByVal bValue As Boolean)
            m_bWriteStoreMarker = bValue
        End Set
    End Property

    Public Property ClerkForNextPickup() As Long
        Get
            Return m_lClerkForNextPickup
        End Get
        Set(ByVal Value As Long)
            m_lClerkForNextPickup = Value
        End Set
    End Property

    Public Property LockedToClerk() As Long
        Get
            Return m_lLockedToClerk
        End Get
        Set(ByVal Value As Long)
            m_lLockedToClerk = Value
        End Set
    End Property

    Public ReadOnly Property Transactions() As cCollection
        Get
            Return m_collTransactions
        End Get
    End Property

    Public ReadOnly Property TotalTransactionCount() As Integer
        Get
            If m_collTransactions Is Nothing Then
                Return 0
            End If
            Return CInt(m_collTransactions.Count)
        End Get
    End Property
    Public Function ReceiptsNeeded(ByRef bExtra As Boolean) As Integer
        bExtra = False
        If RefundFlags.m_bExtraReceipt Then
            bExtra = True
        End If

        If WastageFlags.m_bExtraReceipt Then
            bExtra = True
        End If
        Dim lCount As Integer = 0
        If m_collTransactions.Contains(TransactionPos.ToString) Then


            Dim objTrans As cTransactionItems = DirectCast(m_collTransactions.Item(TransactionPos.ToString), cTransactionItems)
            For Each objItem As cTransItem In objTrans.Items.Items

                If Not objItem Is Nothing Then
                    If objItem.ErrorCorrected = False Then
                        If objItem.ReceiptCopies > lCount Then
                            lCount = objItem.ReceiptCopies
                        End If
                        If objItem.ExtraReceiptNeeded = True Then
                            bExtra = True
                        End If
                    End If
                End If

            Next

        End If
        Return lCount

    End Function


    Public Function GetRemovedItems(ByVal objOriginalTransaction As cTransaction) As cRemovedItemsResult()
        Dim arrRet() As cRemovedItemsResult = Nothing
        Dim iCount As Integer


        If Not objOriginalTransaction Is Nothing Then
            Dim arrTransactions As ArrayList = objOriginalTransaction.GetTransactions

            For Each objTrnOrig As cTransactionItems In arrTransactions
                Dim objTrnRes As New cRemovedItemsResult
                objTrnRes.m_objTrans = objTrnOrig
                For Each objItem As cTransItem In objTrnOrig.Items.Items

                    If Me.GetItemFromLineKey(objItem.LineKey, objTrnOrig.TransPos) Is Nothing Then
                        If objTrnRes.m_arrRemovedItems Is Nothing Then
                            iCount = 0
                        Else
                            iCount = objTrnRes.m_arrRemovedItems.Length
                        End If

                        ReDim Preserve objTrnRes.m_arrRemovedItems(iCount)
                        objTrnRes.m_arrRemovedItems(iCount) = DirectCast(objItem.Clone, cTransItem)
                    End If
                Next

                If Not objTrnRes.m_arrRemovedItems Is Nothing Then
                    If arrRet Is Nothing Then
                        iCount = 0
                    Else
                        iCount = arrRet.Length
                    End If
                    ReDim Preserve arrRet(iCount)
                    arrRet(iCount) = objTrnRes
                End If
            Next
        End If


        Return arrRet
    End Function
    Public Function GetCompulsoryPrintReceipt(ByVal bAlwaysPrintReceiptIfTable As Boolean, ByVal bAlwaysPrintReceiptIfTab As Boolean) As Boolean
        If m_bPrintCompulsoryReceipt Then Return True

        Dim bFound As Boolean
        Dim szKey As String
        Dim objTrans As cTransactionItems

        If bAlwaysPrintReceiptIfTable AndAlso TrackType = eTrackType.eTable Then
            bFound = True
        End If
        If bAlwaysPrintReceiptIfTab AndAlso TrackType = eTrackType.eTab Then
            bFound = True
        End If

        If bFound = False Then
            szKey = CStr(TransactionPos)

            If m_collTransactions.Contains(szKey) Then
                objTrans = DirectCast(m_collTransactions.Item(szKey), cTransactionItems)

                For Each objItem As cTransItem In objTrans.Items.Items


                    If Not objItem Is Nothing Then
                        If objItem.ErrorCorrected = False Then
                            Select Case objItem.LineType
                                Case cTransItem.eLineTypes.ePLU
                                    If bFound = True Then Exit For
                                    bFound = objItem.CompulsoryReceipt
                                Case cTransItem.eLineTypes.eMedia
                                    If bFound = False Then
                                        bFound = objItem.CompulsoryReceipt
                                    End If
                            End Select
                        End If
                    End If
                    If bFound = True Then Exit For
                Next

            End If
        End If
        Return bFound
    End Function

    Public Sub SetCompulsoryPrintReceipt(ByVal bPrintCompulsoryReceipt As Boolean)
        m_bPrintCompulsoryReceipt = bPrintCompulsoryReceipt
    End Sub


    Public ReadOnly Property Transaction() As cTransactionItems
        Get
            Dim szKey As String = CStr(TransactionPos)
            If m_collTransactions Is Nothing Then
                m_collTransactions = New cCollection()
            End If
            If m_collTransactions.Contains(szKey) Then
                Return DirectCast(m_collTransactions.Item(szKey), cTransactionItems)
            End If
            Dim objTrnItm As New cTransactionItems(TransactionPos)

            m_collTransactions.AddItem(szKey, objTrnItm)
            Return objTrnItm


        End Get
    End Property

    Public ReadOnly Property SentToKPs As String
        Get
            Dim sbSent As New StringBuilder("")
            Dim arrItm(16) As Boolean
            Dim iKp As Integer

            If Not m_collTransactions Is Nothing AndAlso Not m_collTransactions.Items Is Nothing Then

                For Each objTrans As cTransactionItems In m_collTransactions.Items
                    For Each objItem As cTransItem In objTrans.Items.Items

                        If Not objItem Is Nothing Then
                            If objItem.ErrorCorrected = False AndAlso objItem.LineType = cTransItem.eLineTypes.ePLU Then
                                For iKp = 1 To 16
                                    If objItem.NeedToSendToKP(iKp) AndAlso objItem.LastSentKPQty(iKp) <> 0 Then
                                        arrItm(iKp) = True
                                    End If
                                Next
                            End If
                        End If

                    Next
                Next

            End If

            For iKp = 1 To 16
                If arrItm(iKp) = True Then
                    sbSent.Append("1")
                Else
                    sbSent.Append("0")
                End If
                If iKp <> 16 Then
                    sbSent.Append(",")
                End If
            Next

            Return sbSent.ToString

        End Get

    End Property

#End Region

End Class
