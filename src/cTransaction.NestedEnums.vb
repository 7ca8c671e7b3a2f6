' Declares the enums and small result classes nested in the partial cTransaction class.
' Newtonsoft.Json is imported for the JsonObject attribute on enumErrorStatus. The only method
' with behavior is cShareItem.AddAdjustment, which copies a source adjustment once per offset. It
' then hangs a fresh adjustment total off m_objNewPLU under that copy's key.
Imports Newtonsoft.Json

Partial Public Class cTransaction

    ''' <summary>
    ''' Kitchen printer slots run from 1 to this number.
    ''' </summary>
    Private Const eMaxPrinters As Integer = 16

    ''' <summary>
    ''' Stored in OrderKPStatus; 0 is what a track with no timed order holds.
    ''' </summary>
    Public Enum eOrderKPStatus
        none = 0
        waiting = 1
        printed = 2
    End Enum

    Public Enum eTrackStatus
        eOK = 0
        eWasMasterNowLocal = 1
    End Enum

    Public Enum eNumTransactionSource
        ePosLink = 0
        eWebOrdersApi = 1
    End Enum

    ''' <summary>
    ''' Values are implicit, counting up from 0: eCourse1 is 2, eCourse15 is 16, eBillPrinted 17,
    ''' ePaid 18 and eHoldMode 22, so inserting or reordering members shifts every number after that
    ''' point.
    ''' </summary>
    Public Enum eNumResStatus
        eNoStatus
        eOpen
        eCourse1
        eCourse2
        eCourse3
        eCourse4
        eCourse5
        eCourse6
        eCourse7
        eCourse8
        eCourse9
        eCourse10
        eCourse11
        eCourse12
        eCourse13
        eCourse14
        eCourse15
        eBillPrinted
        ePaid
        eCleaning
        eCleaned
        eClosed
        eHoldMode
    End Enum

    Public Enum eNumResType
        eNone = 0
        eCheckedIn = 1
        eWalkIn = 2
        eNoShow = 3
        eArrived = 4
        eLocalNonRes = 5
    End Enum

    Public Enum eTrackType
        eNone = 0
        eClerk = 1
        eTable = 2
        eTab = 3
    End Enum

    Public Enum eNumWebOrderType
        eNone = 0
        eDelivery = 1
        eCollection = 2
        eInStoreAtTable = 3
        eKiosk = 4
        ecWebOrderInvalid = 5
    End Enum

    Public Enum eNumOrderType
        ePosTransaction = 0
        eKiosk = 1
        eInstore = 2
    End Enum

    ''' <summary>
    ''' Apart from eUnknown (0), each value is a single distinct power of two (2, 4, 128 … 8388608),
    ''' so values can be combined with Or without overlap; for example, eSale Or eRefund gives 768.
    ''' </summary>
    Private Enum eUemlEventTypes
        eUnknown = 0
        eUserLogin = 2
        eUserLogoff = 4
        eFileChanged = 128
        eSale = 256
        eRefund = 512
        eDisbursement = 2048
        eTillSettlement = 4096
        eTenderControl = 8192
        eManualDeposit = 131072
        eStatusUpdate = 262144
        eActionAuthorized = 1048576
        eCashDrawerClosed = 2097152
        eCashDrawerOpen = 4194304
        eErrorCorrection = 8388608
    End Enum

    <JsonObject(MemberSerialization.Fields)> _
    <Serializable()> _
    Public Enum enumErrorStatus
        eNoError = 0
        eError = 1
    End Enum

    Public Class cGetFiscalItemsResult
        Public m_arrPlusProcessed As New ArrayList 'The Tran Items that were written
        Public m_arrItemsWritten As New ArrayList 'The Total Regs that were written
        Public m_objTransaction As cTransaction 'The Copy of the Trans that was created
    End Class

    Public Class cWritePendingSalesResult

        Public m_bJournalError As Boolean

        ''' <summary>
        ''' True when either the journal or the sales flag is set; both False gives False.
        ''' </summary>
        Public ReadOnly Property AnyError() As Boolean
            Get
                If m_bJournalError = True Then Return True
                If m_bSalesError = True Then Return True

                Return False
            End Get
        End Property

        Public m_bSalesError As Boolean

        Public m_arrItemsProcessed As New ArrayList
        Public m_arrPlusProcessed As New ArrayList

    End Class

    Public Enum ePriceChangeMethod

        eSingleItemOnly = 0
        ePerTransaction = 1
        eAlways = 2

    End Enum

    Public Enum eJournalAddTypes
        eAll = 0
        eSaleItemsOnly = 1
        eSaleItemsAndMedias = 2
        ePLUSOnly = 3
    End Enum

    ''' <summary>
    ''' Numbers are explicit and skip 7 to 9 and 11; each member is tied to its number, so changing
    ''' a value changes which member an existing number refers to.
    ''' </summary>
    Public Enum eManualJournalTypes
        eNone = 0
        eStartup = 1
        eShutDown = 2
        eModeChange = 3
        eXFerTable = 4
        eZReport = 5
        eClearAllSales = 6
        eSeatArea = 10
        eClearAllTracks = 12
        eMakeBackupMaster = 13
        eResetTrackLocks = 14
        eLocalTrackPickup = 15
        eLocalTrackStore = 16
        eTrackingMasterBackOnLine = 17
        eVersionString = 18
        eEFTError = 19
        eReportData = 20
        eTrackSpendLimit = 21
        eEndOfDayRan = 22
        eEFTBillLodge = 23
        eEndOfSessionRan = 24
        eCleanUpDatabase = 25
        eSalesWriteError = 26
        eRecallTransaction = 27
        eRemoveTrackError = 28
        eTimeAdjust = 29
        eDiskErrorDetected = 30
        eFunctionKey = 31
        eDrawerAlarm = 32
        eDrawerAlarmTimeOut = 33
        eClockOn = 34
        eClockOFF = 35
        eEFTInfo = 36
        eRoomsError = 37
        eClerkSetOnlyAllowedOnECR = 38
        eClerkSetOnlyAllowedOnPosLocation = 39
        eBreakIn = 40
        eBreakOut = 41
        eDrawerAlarmCanceled = 42
        eConfigChange = 43
        eClerkSecurityOverride = 44
        eZReportFooter = 45
    End Enum

    Partial Public Class cShareItemResult

        ''' <summary>
        ''' m_arrAdjustments maps the source adjustment's Offset to the single copy made for this
        ''' share item.
        ''' </summary>
        Public Class cShareItem

            Public m_iPos As Integer
            Public m_objNewPLU As cTransItem
            Public m_bSource As Boolean

            Public m_arrAdjustments As New Hashtable

            ''' <summary>
            ''' The first call for a given Offset copies the adjustment, clears its links, gives it
            ''' a new GUID key and caches it. Later calls with the same Offset reuse that copy, so
            ''' all their totals land under one key on m_objNewPLU, which must already be set.
            ''' </summary>
            Public Sub AddAdjustment(ByVal objTotal As cAdjustmentTotal, ByVal dValToUse As Decimal, ByVal objAdjustment As cTransItem)

                Dim objAdjustToAdd As cTransItem

                If Me.m_arrAdjustments.ContainsKey(objAdjustment.Offset) Then

                    objAdjustToAdd = Me.m_arrAdjustments(objAdjustment.Offset)

                Else

                    objAdjustToAdd = objAdjustment.CreateCopy
                    ' *** Clear any links !! ***
                    objAdjustToAdd.ClearAdjustmentLinks()
                    ' A fresh key keeps the copy distinct from the source adjustment; the total
                    ' added below is filed under this key.
                    objAdjustToAdd.Key = System.Guid.NewGuid.ToString()

                    Me.m_arrAdjustments.Add(objAdjustment.Offset, objAdjustToAdd)

                End If

                Dim objAdjTotal As New cAdjustmentTotal
                ' Takes the first 8 bytes of a new GUID as an Int64, giving a random line key that
                ' may be negative.
                objAdjTotal.lLineKey = System.BitConverter.ToInt64(Guid.NewGuid().ToByteArray(), 0)
                objAdjTotal.bServiceCharge = objTotal.bServiceCharge
                objAdjTotal.lPluNo = objTotal.lPluNo
                ' *** Not really sure it should be a GUID but hay-ho! ***
                objAdjTotal.szKey = Guid.NewGuid().ToString()
                ' szKey and PluDiscLineGUID are both new GUIDs and are not copied from objTotal.
                objAdjTotal.PluDiscLineGUID = Guid.NewGuid().ToString()

                objAdjTotal.bCorrected = objTotal.bCorrected
                objAdjTotal.bIgnoreTax = objTotal.bIgnoreTax

                ' objAdjTotal is new, so these += lines act as plain assignments: dPoints copies
                ' objTotal's points, dValue becomes dValToUse (for example, passing 1.50 gives
                ' 1.50 whatever objTotal.dValue was), and iQty ends at 1.
                objAdjTotal.dPoints += objTotal.dPoints
                objAdjTotal.dValue += dValToUse
                objAdjTotal.dValueAtTimeOfAdjustment = objTotal.dValueAtTimeOfAdjustment
                objAdjTotal.iQty += 1                           ' *** We only add one adjustment ***
                objAdjTotal.iUseItemQty = objTotal.iUseItemQty  ' *** We SHOULD have discounts that allow > 1 here but we don't !! ***
                objAdjTotal.lAdjustMentNo = objTotal.lAdjustMentNo
                objAdjTotal.lCanUpgradeTo = objTotal.lCanUpgradeTo
                objAdjTotal.lPriority = objTotal.lPriority

                Me.m_objNewPLU.AddAdjustMentTotal(objAdjustToAdd.Key, objAdjTotal)

            End Sub

        End Class

    End Class

End Class
