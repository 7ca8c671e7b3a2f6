''' <summary>
''' Stores in-store orders as rows of the InStoreOrders table through the cRecordset base, and pairs
''' each row with a track file under the application path's InStoreOrders folder, named from the
''' row's TrackGUID. The constructor builds the shared field and index descriptions on first
''' construction, and every later instance reuses them. The lookup and update methods open a
''' recordset filtered by OrderId, read or edit the single row, and close before returning, so no
''' recordset stays open between calls. Status-changing methods report the outcome through
''' cSetOrderStatusResult. The nested cInStoreOrdersRec holds one order in memory, loads from a
''' positioned recordset, writes back by OrderId, builds display strings, and encodes to and decodes
''' from a Chr(31)-separated reply whose field positions must agree on both sides.
''' </summary>
Public Class cInstoreOrders
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance and filled by the first constructor call through AddField, so the
    ''' column list is fixed for the life of the process once any instance exists.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Shared index descriptions, filled on first construction with a single index over OrderId,
    ''' the column that every lookup in this class filters on.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection

    Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' Removes every Paid or Canceled order together with its track file. All matching rows are
    ''' copied into a list and the recordset is closed before any delete runs, so the deletes never
    ''' act on the table while it is still being read.
    ''' </summary>
    Public Sub EndOfDay(szAppPath As String, dtBusDate As DateTime)
        Dim colOrders As New ArrayList
        Dim objInStoreOrder As cInStoreOrdersRec

        ' The enum values are concatenated as numbers, so the filter reads StatusCode=3 Or
        ' StatusCode=6; changing those enum numbers would change which stored rows get purged.
        If Open("Select * From InStoreOrders Where StatusCode=" & cInStoreOrdersRec.eStatusCode.eOrderPaid & " Or StatusCode=" & cInStoreOrdersRec.eStatusCode.eOrderCanceled, False) Then
            While EOF = False
                objInStoreOrder = New cInStoreOrdersRec
                objInStoreOrder.InitFromDataBase(Me)
                colOrders.Add(objInStoreOrder)
                MoveNext()
            End While
        End If
        ' Close runs whether or not Open succeeded; when Open fails the list stays empty and
        ' nothing is deleted.
        Close()
        If colOrders.Count > 0 Then
            For Each objInStoreOrder In colOrders
                ' Deletes by the primary key ID loaded into the record, then removes the matching
                ' .bin track file built by GetFileName from the same record's TrackGUID.
                Execute("Delete From InStoreOrders Where ID=" & objInStoreOrder.m_lID, True)
                cUtilities.DeleteFile(GetFileName(szAppPath, objInStoreOrder.TrackGUID))
            Next
        End If
    End Sub


    ''' <summary>
    ''' TableName is set on every instance, but the field and index collections are shared and
    ''' filled only once. A column added or changed here therefore reaches every instance only if it
    ''' is present on the first construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        TableName = "InStoreOrders"
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' ID is declared as the key field; the record class reads it but UpdateRecordSet never
            ' writes it, so it is left to the database.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("OrderId", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40)
            AddField("BusinessDate", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False)
            AddField("OrderTime", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False)
            AddField("StatusCode", cFieldInfo.enumdbFieldType.Int, 0, 40, False)
            AddField("TrackGUID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40)
            AddField("CollectedTime", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False)
            AddField("BillNo", cFieldInfo.enumdbFieldType.BIGINT, 0, 12, False)
            AddField("CollectionTime", cFieldInfo.enumdbFieldType.DateTime, 0, 12, False)
            AddField("CookingTimeMins", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)
            AddField("OrderType", cFieldInfo.enumdbFieldType.Int, 0, 10, False)
            AddField("KPStatus", cFieldInfo.enumdbFieldType.Int, 0, 10, False)
            AddField("KPPrintTime", cFieldInfo.enumdbFieldType.DateTime, 0, 12, False)
            AddField("TrackType", cFieldInfo.enumdbFieldType.Int, 0, 10, False)
            AddField("TerminalNo", cFieldInfo.enumdbFieldType.Int, 0, 10, False)
            AddField("TrackOffset", cFieldInfo.enumdbFieldType.BIGINT, 0, 12, False)
            AddField("IntegratorId", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False)
            AddField("DisplayOrderID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False)
            AddField("Training", cFieldInfo.enumdbFieldType.BitField, 0, 40, False)
        End If

        ' Guarded separately from the field list, so the index description is also built once and
        ' then shared.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            AddIndex(1, {"OrderId"}, False)
        End If
    End Sub

    ''' <summary>
    ''' Resets the store completely: the table is dropped and recreated empty, and every file in the
    ''' InStoreOrders folder is removed. szAppPath is concatenated directly, so it must already end
    ''' with a path separator, as it must for GetFileName.
    ''' </summary>
    Public Shared Sub DeleteAllOrders(szAppPath As String)
        Dim objInstoreOrders As New cInstoreOrders
        objInstoreOrders.DropTable()
        objInstoreOrders.CreateTable()
        cUtilities.DeleteFilesFromFolder(szAppPath & "InStoreOrders", "*.*")
    End Sub

    ''' <summary>
    ''' Returns every row matching both the OrderId and the training flag, as a list that is empty
    ''' when nothing matches or Open fails. Single quotes are doubled before being embedded, so an
    ''' id of O'B becomes 'O''B' in the SQL text.
    ''' </summary>
    Public Function GetOrders(szOrderId As String, bIsTraining As Boolean) As List(Of cInStoreOrdersRec)
        Dim colOrders As New List(Of cInStoreOrdersRec)
        Dim objInStoreOrder As cInStoreOrdersRec

        ' The training flag is turned into a number by BoolToInt so that it can be compared with
        ' the Training bit column.
        If Open("Select * From InStoreOrders Where OrderId='" & Replace(szOrderId, "'", "''") & "' AND Training=" & cInstoreOrders.BoolToInt(bIsTraining), True) Then
            While EOF = False
                objInStoreOrder = New cInStoreOrdersRec
                objInStoreOrder.InitFromDataBase(Me)
                colOrders.Add(objInStoreOrder)
                MoveNext()
            End While
        End If
        Close()
        Return colOrders
    End Function

    ''' <summary>
    ''' Same filter as GetOrders, but only the first matching row is loaded; the caller gets Nothing
    ''' when there is no match or Open fails.
    ''' </summary>
    Public Function GetOrder(szOrderId As String, bIsTraining As Boolean) As cInStoreOrdersRec
        Dim objOrder As cInStoreOrdersRec = Nothing
        If Open("Select * From InStoreOrders Where OrderId='" & Replace(szOrderId, "'", "''") & "' AND Training=" & cInstoreOrders.BoolToInt(bIsTraining), True) Then
            If EOF = False Then
                objOrder = New cInStoreOrdersRec
                objOrder.InitFromDataBase(Me)
            End If
        End If
        Close()
        Return objOrder
    End Function

    ''' <summary>
    ''' Shared, so it opens its own cInstoreOrders instance. It matches on OrderId alone, ignoring
    ''' the training flag, and copies only the status from the passed record. Update is called only
    ''' when DataHasChanged, so writing the status a row already has counts as success without any
    ''' database write.
    ''' </summary>
    Public Shared Function SetOrderStatus(szAppPath As String, objInStoreOrder As cInStoreOrdersRec) As cSetOrderStatusResult
        Dim objResult As New cSetOrderStatusResult
        Dim ord As New cInstoreOrders

        If ord.Open("Select * From " & ord.TableName & " Where OrderId='" & Replace(objInStoreOrder.OrderId, "'", "''") & "'", False) Then
            If ord.EOF = False Then
                ord.Edit()
                ord.Fields("StatusCode") = objInStoreOrder.m_eStatusCode
                If ord.DataHasChanged AndAlso ord.Update() = False Then
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Update " & ord.TableName & " Error: " & ord.GetLastError.Description
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Order Not Found"
            End If
        Else
            objResult.m_bError = True
            objResult.m_szError = "Failed To Open " & ord.TableName & " Error: " & ord.GetLastError.Description
        End If

        ord.Close()
        Return objResult
    End Function

    ''' <summary>
    ''' Same pattern as SetOrderStatus, but it runs on this instance's recordset and copies only
    ''' KPPrintTime from the passed record.
    ''' </summary>
    Public Function SetKVSendTime(szAppPath As String, objInStoreOrder As cInStoreOrdersRec) As cSetOrderStatusResult
        Dim objResult As New cSetOrderStatusResult

        If Open("Select * From " & TableName & " Where OrderId='" & Replace(objInStoreOrder.OrderId, "'", "''") & "'", False) Then
            If EOF = False Then
                Edit()
                Fields("KPPrintTime") = objInStoreOrder.m_dtKPPrintTime
                If DataHasChanged AndAlso Update() = False Then
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Update " & TableName & " Error: " & GetLastError.Description
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Order Not Found"
            End If
        Else
            objResult.m_bError = True
            objResult.m_szError = "Failed To Open " & TableName & " Error: " & GetLastError.Description
        End If

        Close()
        Return objResult
    End Function

    ''' <summary>
    ''' Builds the track file path from the app path and GUID; for example, an app path of X:\App\
    ''' and a GUID of abc give X:\App\InStoreOrders\abc.bin.
    ''' </summary>
    Public Shared Function GetFileName(szAppPath As String, szTrackGUID As String) As String
        Return (szAppPath & "InStoreOrders\" & szTrackGUID & ".bin")
    End Function

    ''' <summary>
    ''' Only an order still in eOrderStarted can be canceled. Canceling stamps CollectedTime with
    ''' the current time, sets the status to Canceled and resets KPStatus to eNotSet. m_eStatus
    ''' first holds the stored status, so a caller sees the order's real state even when the cancel
    ''' is refused.
    ''' </summary>
    Public Function CancelOrder(szAppPath As String, szOrderId As String) As cSetOrderStatusResult
        Dim objResult As New cSetOrderStatusResult
        Dim szTrackFileName As String

        If Open("Select * From " & TableName & " Where OrderId='" & Replace(szOrderId, "'", "''") & "'", False) Then
            If EOF = False Then
                objResult.m_eStatus = IntValue("StatusCode")
                ' The track file is read, when it exists, before the status check, so the result
                ' carries the transaction whether or not the cancel goes ahead.
                szTrackFileName = GetFileName(szAppPath, StringValue("TrackGUID"))
                If cUtilities.FileExists(szTrackFileName) Then
                    objResult.m_objTransaction = cTransaction.Deserialize(szTrackFileName, False, objResult.m_szError)
                End If
                If IntValue("StatusCode") = cInStoreOrdersRec.eStatusCode.eOrderStarted Then
                    Edit()
                    ' CollectedTime doubles as the cancel time here; ShowOrder and Elapsed measure
                    ' from it once its year is set.
                    Fields("CollectedTime") = DateTime.Now
                    Fields("StatusCode") = cInStoreOrdersRec.eStatusCode.eOrderCanceled
                    Fields("KPStatus") = cInStoreOrdersRec.eKPSendStatus.eNotSet
                    If Update() Then
                        objResult.m_eStatus = cInStoreOrdersRec.eStatusCode.eOrderCanceled
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Cancel Order"
                    End If
                Else
                    objResult.m_bError = True
                    ' The message is built from GetStatusString, which has no text for Refresh or
                    ' Totalized, so for those states the message ends after "Order Status ".
                    objResult.m_szError = "Order Status " & cInStoreOrdersRec.GetStatusString(IntValue("StatusCode"))
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Order Not Found"
            End If
        Else
            objResult.m_bError = True
            objResult.m_szError = "Failed to open orders table " & GetLastError().Description
        End If
        Close()

        Return objResult
    End Function

    ''' <summary>
    ''' Writes the new status only when it differs from the stored one. Asking for the status the
    ''' row already has is reported as an error naming that current status, and no update is
    ''' attempted.
    ''' </summary>
    Function UpdateOrderStatus(szOrderId As String, eNewStatus As cInStoreOrdersRec.eStatusCode) As cSetOrderStatusResult
        Dim objResult As New cSetOrderStatusResult

        If Open("Select * From " & TableName & " Where OrderId='" & Replace(szOrderId, "'", "''") & "'", False) Then
            If EOF = False Then
                If IntValue("StatusCode") <> eNewStatus Then
                    Edit()
                    Fields("StatusCode") = eNewStatus
                    If Update() = False Then
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Cancel Order"
                    End If
                Else
                    objResult.m_bError = True
                    objResult.m_szError = "Order Status " & cInStoreOrdersRec.GetStatusString(IntValue("StatusCode"))
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Order Not Found"
            End If
        Else
            objResult.m_bError = True
            objResult.m_szError = "Failed to open orders table " & GetLastError().Description
        End If
        Close()

        Return objResult
    End Function

    ''' <summary>
    ''' Copies only BillNo from the record into the row matched by OrderId. It returns False when
    ''' Open fails or no row matches, and otherwise returns the result of Update.
    ''' </summary>
    Function UpdateBillNo(objInStoreOrder As cInStoreOrdersRec) As Boolean
        Dim bRet As Boolean = False

        If Open("Select * From " & TableName & " Where OrderId='" & Replace(objInStoreOrder.OrderId, "'", "''") & "'", False) Then
            If EOF = False Then
                Edit()
                Fields("BillNo") = objInStoreOrder.BillNo
                bRet = Update()
            End If
        End If
        Close()

        Return bRet
    End Function

    ''' <summary>
    ''' Same pattern as UpdateBillNo for KPStatus. It is the only writer of that column apart from
    ''' CancelOrder, because UpdateRecordSet leaves KPStatus untouched.
    ''' </summary>
    Function UpdateKPStatus(objInStoreOrder As cInStoreOrdersRec) As Boolean
        Dim bRet As Boolean = False

        If Open("Select * From " & TableName & " Where OrderId='" & Replace(objInStoreOrder.OrderId, "'", "''") & "'", False) Then
            If EOF = False Then
                Edit()
                Fields("KPStatus") = objInStoreOrder.m_eKPStatus
                bRet = Update()
            End If
        End If
        Close()

        Return bRet
    End Function

    ''' <summary>
    ''' Outcome of a status change. m_bError starts False and m_szError starts empty. Only
    ''' CancelOrder fills m_objTransaction and m_eStatus; elsewhere m_eStatus keeps its default of
    ''' 0, which reads as eOrderStarted.
    ''' </summary>
    Class cSetOrderStatusResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_objTransaction As cTransaction
        Public m_eStatus As cInStoreOrdersRec.eStatusCode
        Public Sub New()
            m_szError = String.Empty
            m_objTransaction = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' In-memory copy of one InStoreOrders row plus display helpers. As an IComparer it sorts
    ''' records by order time.
    ''' </summary>
    Public Class cInStoreOrdersRec
        Implements IComparer


        ''' <summary>
        ''' Filled from the ID column by InitFromDataBase and sent as field 1 of the track reply,
        ''' but never written back to the table.
        ''' </summary>
        Public m_lID As Long
        Private m_lBillNo As Long
        ''' <summary>
        ''' This field and the fields from m_szReason through m_szOrderPOSNumber, m_szStatusDetail,
        ''' the m_bIs flags, m_dOrderAmount, the totals and m_iOnEcr have no column. The database
        ''' and reply methods in this class neither read nor write them.
        ''' </summary>
        Private m_szVersion As String
        Public m_szReason As String = ""
        Public m_szTableServiceNumber As String = ""
        Public m_szELog As String = ""
        Public m_szReceipt As String = ""
        Public m_dtBusinessDate As Date
        Public m_dtEventTime As Date
        Public m_dtOrderTime As Date
        Public m_szOrderPOSNumber As String = ""
        Public m_eStatusCode As eStatusCode
        ''' <summary>
        ''' Target time for the kitchen send; KPRemainTime counts down to it while KPStatus is
        ''' pending.
        ''' </summary>
        Public m_dtKPPrintTime As DateTime
        ''' <summary>
        ''' Requested collection or delivery time; OrderType shows it only when its year is later
        ''' than 1900.
        ''' </summary>
        Public m_dtCollectionTime As DateTime
        Public m_dCookingTimeMins As Double
        Public m_eOrderType As cTransaction.eNumWebOrderType
        Public m_eKPStatus As eKPSendStatus
        Public m_eTrackType As cTransaction.eTrackType
        Public m_lTrackOffset As Long
        Public m_iTerminalNo As Integer
        Public m_szIntegratorId As String = ""
        Public m_szDisplayOrderID As String = ""
        Public m_szOrderId As String = ""
        Public m_bTraining As Boolean
        Public m_szStatusDetail As String
        Public m_szTrackGUID As String
        Public m_bIsNewOrder As Boolean
        Public m_bIsTenderOrder As Boolean
        Public m_bIsExistingOrder As Boolean
        Public m_dOrderAmount As Double
        ''' <summary>
        ''' Set when an order is canceled, and used by Elapsed and ShowOrder as the end point once
        ''' its year is set.
        ''' </summary>
        Public m_dtCollectedTime As DateTime
        Public m_lTotals_AmountPaid As Long
        Public m_lTotals_AmountDue As Long
        Public m_iOnEcr As Integer

        ''' <summary>
        ''' Stored as a plain integer in the KPStatus column and in field 27 of the track reply.
        ''' </summary>
        Enum eKPSendStatus
            eNotSet = 0
            eSent = 1
            ePending = 2
            eNothingToSend = 3
        End Enum

        ''' <summary>
        ''' The numbers are stored in StatusCode, used in the EndOfDay filter and sent in the reply,
        ''' so they must stay fixed even though they are not contiguous.
        ''' </summary>
        Enum eStatusCode
            eOrderStarted = 0
            eOrderRefresh = 1
            eOrderTotalized = 2
            eOrderPaid = 3
            eOrderCanceled = 6
            eOrderReady = 24
            eOrderCollected = 25
        End Enum

        ''' <summary>
        ''' Display label for the order type. A collection or delivery gets its time appended only
        ''' when m_dtCollectionTime has a year after 1900, which treats default or unset dates as
        ''' "no time".
        ''' </summary>
        ReadOnly Property OrderType As String
            Get
                Select Case m_eOrderType
                    Case cTransaction.eNumWebOrderType.eCollection
                        If m_dtCollectionTime.Year > 1900 Then
                            Return "Collection @ " & cUtilities.FormatTime(m_dtCollectionTime, False)
                        Else
                            Return "Collection"
                        End If
                    Case cTransaction.eNumWebOrderType.eDelivery
                        If m_dtCollectionTime.Year > 1900 Then
                            Return "Delivery @ " & cUtilities.FormatTime(m_dtCollectionTime, False)
                        Else
                            Return "Delivery"
                        End If

                    Case cTransaction.eNumWebOrderType.eInStoreAtTable
                        Return "In Store"
                    Case Else
                        Return "Transaction"
                End Select
            End Get
        End Property


        ''' <summary>
        ''' Shorter text set than StatusString: Refresh and Totalized, and any other unlisted value,
        ''' give an empty string.
        ''' </summary>
        Public Shared Function GetStatusString(eStatus As eStatusCode) As String
            Select Case eStatus
                Case eStatusCode.eOrderStarted : Return "Started"
                Case eStatusCode.eOrderPaid : Return "Paid"
                Case eStatusCode.eOrderReady : Return "Ready"
                Case eStatusCode.eOrderCollected : Return "Collected"
                Case eStatusCode.eOrderCanceled : Return "Canceled"
                Case Else : Return String.Empty
            End Select
        End Function

        Property TrackGUID As String
            Get
                Return m_szTrackGUID
            End Get

            Set(value As String)
                m_szTrackGUID = value
            End Set
        End Property

        Property OrderId As String
            Get
                Return m_szOrderId
            End Get
            Set(value As String)
                m_szOrderId = value
            End Set
        End Property

        ''' <summary>
        ''' Label for where the order is tracked. Delivery and collection orders prefer the
        ''' integrator's display id, with the type name as fallback. Any other type is labelled by
        ''' track type and offset: a clerk is looked up in the clerk cache, giving "Clerk 7" if
        ''' offset 7 is not found. Other track types give an empty string.
        ''' </summary>
        ReadOnly Property TrackDescription As String
            Get
                Select Case m_eOrderType
                    Case cTransaction.eNumWebOrderType.eDelivery
                        If m_szDisplayOrderID.Length > 0 Then
                            Return m_szDisplayOrderID
                        Else
                            Return "Delivery"
                        End If
                    Case cTransaction.eNumWebOrderType.eCollection
                        If m_szDisplayOrderID.Length > 0 Then
                            Return m_szDisplayOrderID
                        Else
                            Return "Collection"
                        End If
                    Case Else
                        Select Case m_eTrackType
                            Case cTransaction.eTrackType.eClerk
                                Dim objClerk As New cClerk
                                Dim objClerkRec As cClerkRec
                                objClerkRec = objClerk.FindCache(m_lTrackOffset)
                                If objClerkRec IsNot Nothing Then
                                    Return objClerkRec.Description
                                Else
                                    Return "Clerk " & m_lTrackOffset
                                End If

                            Case cTransaction.eTrackType.eTab
                                Return "Tab " & m_lTrackOffset
                            Case cTransaction.eTrackType.eTable
                                Return "Table " & m_lTrackOffset
                        End Select
                End Select
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Time since collection when CollectedTime is set, otherwise time since the order was
        ''' placed, shown as hh:mm. Only the Hours and Minutes parts of the TimeSpan are used, so
        ''' days drop out: 26 h 10 min shows as 02:10.
        ''' </summary>
        ReadOnly Property Elapsed As String
            Get
                Dim d As TimeSpan
                Dim szElapsed As String
                If m_dtCollectedTime.Year > 1900 Then
                    d = DateTime.Now - m_dtCollectedTime
                    szElapsed = d.Hours.ToString.PadLeft(2, "0") & ":" & d.Minutes.ToString.PadLeft(2, "0")
                Else
                    d = DateTime.Now - m_dtOrderTime
                    szElapsed = d.Hours.ToString.PadLeft(2, "0") & ":" & d.Minutes.ToString.PadLeft(2, "0")
                End If
                Return szElapsed
            End Get
        End Property

        Property BillNo As Long
            Get
                Return m_lBillNo
            End Get
            Set(value As Long)
                m_lBillNo = value
            End Set
        End Property

        ''' <summary>
        ''' Copies every persisted column except ID and KPStatus from this record into the current
        ''' row of rst, then returns the result of rst.Update.
        ''' </summary>
        Function UpdateRecordSet(rst As cInstoreOrders) As Boolean
            rst.Fields("BusinessDate") = m_dtBusinessDate
            rst.Fields("OrderTime") = m_dtOrderTime
            rst.Fields("TrackGUID") = m_szTrackGUID
            rst.Fields("CollectedTime") = m_dtCollectedTime
            rst.Fields("BillNo") = m_lBillNo
            rst.Fields("KPPrintTime") = m_dtKPPrintTime
            rst.Fields("CollectionTime") = m_dtCollectionTime
            rst.Fields("CookingTimeMins") = m_dCookingTimeMins
            rst.Fields("OrderType") = m_eOrderType
            rst.Fields("StatusCode") = m_eStatusCode
            rst.Fields("TrackType") = m_eTrackType
            rst.Fields("TerminalNo") = m_iTerminalNo
            rst.Fields("TrackOffset") = m_lTrackOffset
            rst.Fields("IntegratorId") = m_szIntegratorId
            rst.Fields("DisplayOrderID") = m_szDisplayOrderID
            rst.Fields("Training") = m_bTraining
            rst.Fields("OrderId") = m_szOrderId
            Return rst.Update()
        End Function


        ''' <summary>
        ''' Collected and canceled orders stay visible for three minutes after CollectedTime and are
        ''' hidden after that. For example, collected at 12:00 means shown at 12:02 and hidden at
        ''' 12:04. Any other status, or a CollectedTime whose year is not after 2000, is always
        ''' shown.
        ''' </summary>
        ReadOnly Property ShowOrder As Boolean
            Get
                If m_dtCollectedTime.Year > 2000 Then
                    Select Case m_eStatusCode
                        Case cInStoreOrdersRec.eStatusCode.eOrderCollected
                            If DateTime.Now > m_dtCollectedTime.AddMinutes(3) Then
                                Return False
                            Else
                                Return True
                            End If
                        Case cInStoreOrdersRec.eStatusCode.eOrderCanceled
                            If DateTime.Now > m_dtCollectedTime.AddMinutes(3) Then
                                Return False
                            Else
                                Return True
                            End If
                    End Select
                Else
                    Return True
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Same wording as the parameterless StatusString but for any status passed in. The Ready
        ''' text still depends on this record's own order type.
        ''' </summary>
        ReadOnly Property StatusString(eStatus As eStatusCode) As String
            Get
                Select Case eStatus
                    Case eStatusCode.eOrderStarted : Return "Started"
                    Case eStatusCode.eOrderRefresh : Return "Refresh"
                    Case eStatusCode.eOrderPaid : Return "Paid"
                    Case eStatusCode.eOrderTotalized : Return "Totalized"
                    Case eStatusCode.eOrderReady
                        Select Case m_eOrderType
                            Case cTransaction.eNumWebOrderType.eDelivery : Return "Ready For Delivery"
                            Case cTransaction.eNumWebOrderType.eInStoreAtTable : Return "Send To Table"
                            Case Else : Return "Ready To Collect"
                        End Select
                    Case eStatusCode.eOrderCollected : Return "Complete"
                    Case eStatusCode.eOrderCanceled : Return "Canceled"
                    Case Else : Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Full status text for this record. Ready is split by order type into delivery, table or
        ''' collection wording.
        ''' </summary>
        ReadOnly Property StatusString As String
            Get
                Select Case m_eStatusCode
                    Case eStatusCode.eOrderStarted : Return "Started"
                    Case eStatusCode.eOrderRefresh : Return "Refresh"
                    Case eStatusCode.eOrderPaid : Return "Paid"
                    Case eStatusCode.eOrderTotalized : Return "Totalized"
                    Case eStatusCode.eOrderReady
                        Select Case m_eOrderType
                            Case cTransaction.eNumWebOrderType.eDelivery : Return "Ready For Delivery"
                            Case cTransaction.eNumWebOrderType.eInStoreAtTable : Return "Send To Table"
                            Case Else : Return "Ready To Collect"
                        End Select
                    Case eStatusCode.eOrderCollected : Return "Complete"
                    Case eStatusCode.eOrderCanceled : Return "Canceled"
                    Case Else : Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Kitchen send column text. The initial "Sent" covers any value not listed. A pending
        ''' order with a print time set shows a countdown as long as that time is still ahead; for
        ''' example, print at 12:30 with now at 12:05:30 leaves 24:30, shown as 00:24. A pending
        ''' order whose print time has passed keeps "Pending".
        ''' </summary>
        ReadOnly Property KPRemainTime As String
            Get
                Dim szTimeRemain As String = "Sent"

                Select Case m_eKPStatus
                    Case eKPSendStatus.eNotSet
                        szTimeRemain = ""
                    Case eKPSendStatus.ePending
                        szTimeRemain = "Pending"
                    Case eKPSendStatus.eSent
                        szTimeRemain = "Sent"
                    Case eKPSendStatus.eNothingToSend
                        szTimeRemain = "00:00"
                End Select

                If m_eKPStatus = eKPSendStatus.ePending AndAlso m_dtKPPrintTime.Year > 1900 Then
                    Dim d As TimeSpan = m_dtKPPrintTime - DateTime.Now

                    If d.TotalSeconds > 0 Then
                        szTimeRemain = d.Hours.ToString.PadLeft(2, "0") & ":" & d.Minutes.ToString.PadLeft(2, "0")
                    End If
                End If

                Return szTimeRemain
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the row the recordset is currently on, including KPStatus. Advancing the recordset
        ''' with MoveNext is left to the caller, as the loops in GetOrders and EndOfDay do.
        ''' </summary>
        Sub InitFromDataBase(rst As cInstoreOrders)
            m_lID = rst.LongValue("ID")
            m_dtBusinessDate = rst.DateValue("BusinessDate")
            m_dtOrderTime = rst.DateValue("OrderTime")
            m_dtCollectedTime = rst.DateValue("CollectedTime")
            m_eStatusCode = rst.IntValue("StatusCode")
            m_szTrackGUID = rst.StringValue("TrackGUID")
            m_lBillNo = rst.LongValue("BillNo")
            m_dtKPPrintTime = rst.DateValue("KPPrintTime")
            m_dtCollectionTime = rst.DateValue("CollectionTime")
            m_dCookingTimeMins = rst.DoubleValue("CookingTimeMins")
            m_eOrderType = CType(rst.IntValue("OrderType"), cTransaction.eNumWebOrderType)
            m_eKPStatus = rst.IntValue("KPStatus")
            m_iTerminalNo = rst.IntValue("TerminalNo")
            m_eTrackType = rst.IntValue("TrackType")
            m_lTrackOffset = rst.LongValue("TrackOffset")
            m_szIntegratorId = rst.StringValue("IntegratorId")
            m_szDisplayOrderID = rst.StringValue("DisplayOrderID")
            m_bTraining = rst.BoolValue("Training")
            m_szOrderId = rst.StringValue("OrderId")
        End Sub

        ''' <summary>
        ''' Builds one line of 35 fields: the code H at position 0, then the values, each followed
        ''' by the Chr(31) separator, with a line feed at the end. The positions must match the Case
        ''' numbers in DecodeTrackInfoReply.
        ''' </summary>
        Function TrackInfoReply() As String 'A reply to a TRKI
            Dim szReply As String = String.Empty

            szReply = "H" & Chr(31)
            szReply = szReply & m_lID & Chr(31)
            ' Business, order and collected times go out as six separate parts (day, month, year,
            ' hour, minute, second). KPPrintTime and CollectionTime go out as raw ticks.
            szReply = szReply & m_dtBusinessDate.Day & Chr(31)
            szReply = szReply & m_dtBusinessDate.Month & Chr(31)
            szReply = szReply & m_dtBusinessDate.Year & Chr(31)
            szReply = szReply & m_dtBusinessDate.Hour & Chr(31)
            szReply = szReply & m_dtBusinessDate.Minute & Chr(31)
            szReply = szReply & m_dtBusinessDate.Second & Chr(31)
            szReply = szReply & m_dtOrderTime.Day & Chr(31)
            szReply = szReply & m_dtOrderTime.Month & Chr(31)
            szReply = szReply & m_dtOrderTime.Year & Chr(31)
            szReply = szReply & m_dtOrderTime.Hour & Chr(31)
            szReply = szReply & m_dtOrderTime.Minute & Chr(31)
            szReply = szReply & m_dtOrderTime.Second & Chr(31)
            szReply = szReply & m_eStatusCode & Chr(31)
            szReply = szReply & m_szTrackGUID & Chr(31)
            szReply = szReply & m_dtCollectedTime.Day & Chr(31)
            szReply = szReply & m_dtCollectedTime.Month & Chr(31)
            szReply = szReply & m_dtCollectedTime.Year & Chr(31)
            szReply = szReply & m_dtCollectedTime.Hour & Chr(31)
            szReply = szReply & m_dtCollectedTime.Minute & Chr(31)
            szReply = szReply & m_dtCollectedTime.Second & Chr(31)
            szReply = szReply & m_lBillNo & Chr(31)
            szReply = szReply & m_dtKPPrintTime.Ticks & Chr(31)
            szReply = szReply & m_dtCollectionTime.Ticks & Chr(31)
            szReply = szReply & m_dCookingTimeMins & Chr(31)
            szReply = szReply & m_eOrderType & Chr(31)
            szReply = szReply & m_eKPStatus & Chr(31)
            szReply = szReply & m_eTrackType & Chr(31)
            szReply = szReply & m_iTerminalNo & Chr(31)
            szReply = szReply & m_lTrackOffset & Chr(31)
            szReply = szReply & m_szIntegratorId & Chr(31)
            szReply = szReply & m_szDisplayOrderID & Chr(31)
            ' Concatenating a Boolean writes the text True or False, which the decoder reads back
            ' with StringToBool.
            szReply = szReply & m_bTraining & Chr(31)
            szReply = szReply & m_szOrderId & Chr(31)

            If szReply.Length > 0 Then
                Return szReply & vbLf
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Order time as four digits with no separator; for example, 9:05 gives 0905.
        ''' </summary>
        ReadOnly Property OrderTimeString As String
            Get
                Dim szTime As String
                szTime = m_dtOrderTime.Hour.ToString.PadLeft(2, "0")
                szTime = szTime & m_dtOrderTime.Minute.ToString.PadLeft(2, "0")

                Return szTime
            End Get
        End Property

        ''' <summary>
        ''' Finds this record's row again by OrderId in a fresh recordset and writes it through
        ''' UpdateRecordSet. It returns False when Open fails or no row matches.
        ''' </summary>
        Public Function Update() As Boolean
            Dim objInstoreOrders As New cInstoreOrders
            Dim bRet As Boolean

            If objInstoreOrders.Open("Select * From " & objInstoreOrders.TableName & " Where OrderId='" & Replace(OrderId, "'", "''") & "'", False) Then
                If objInstoreOrders.EOF = False Then
                    bRet = UpdateRecordSet(objInstoreOrders)
                End If
            End If
            objInstoreOrders.Close()

            Return bRet
        End Function

        ''' <summary>
        ''' Reverses TrackInfoReply by position. Empty pieces are skipped, so the matching fields
        ''' keep their current values. The piece after the final separator, which is the line feed
        ''' when the caller has not stripped it, matches no Case and is ignored.
        ''' </summary>
        Sub DecodeTrackInfoReply(szData As String)
            Dim sp() As String
            Dim iBusDateDD As Integer
            Dim iBusDateMM As Integer
            Dim iBusDateYYYY As Integer
            Dim iHrs As Integer
            Dim iMins As Integer
            Dim iSecs As Integer
            Dim iOrdDateDD As Integer
            Dim iOrdDateMM As Integer
            Dim iOrdDateYYYY As Integer
            Dim iOrdHrs As Integer
            Dim iOrdMins As Integer
            Dim iOrdSecs As Integer
            Dim iCollDateDD As Integer
            Dim iCollDateMM As Integer
            Dim iCollDateYYYY As Integer
            Dim iCollHrs As Integer
            Dim iCollMins As Integer
            Dim iCollSecs As Integer

            sp = Split(szData, Chr(31))
            For I As Integer = 0 To sp.Length - 1
                ' The length check also guards the date fields: each date is assembled only on its
                ' sixth part, so an empty seconds piece leaves that date unchanged even when its
                ' other five parts arrived.
                If sp(I) IsNot Nothing AndAlso sp(I).Length > 0 Then
                    Select Case I
                        Case 0 'Command Code
                        Case 1 : m_lID = cUtilities.StringToLong(sp(I))
                        Case 2 : iBusDateDD = cUtilities.StringToInt(sp(I))
                        Case 3 : iBusDateMM = cUtilities.StringToInt(sp(I))
                        Case 4 : iBusDateYYYY = cUtilities.StringToInt(sp(I))
                        Case 5 : iHrs = cUtilities.StringToInt(sp(I))
                        Case 6 : iMins = cUtilities.StringToInt(sp(I))
                        Case 7 : iSecs = cUtilities.StringToInt(sp(I))
                            ' The six parts gathered in cases 2 through 7 are combined here into
                            ' the business date.
                            m_dtBusinessDate = cUtilities.MakeDate(iBusDateDD, iBusDateMM, iBusDateYYYY, iHrs, iMins, iSecs)
                        Case 8 : iOrdDateDD = cUtilities.StringToInt(sp(I))
                        Case 9 : iOrdDateMM = cUtilities.StringToInt(sp(I))
                        Case 10 : iOrdDateYYYY = cUtilities.StringToInt(sp(I))
                        Case 11 : iOrdHrs = cUtilities.StringToInt(sp(I))
                        Case 12 : iOrdMins = cUtilities.StringToInt(sp(I))
                        Case 13 : iOrdSecs = cUtilities.StringToInt(sp(I))
                            m_dtOrderTime = cUtilities.MakeDate(iOrdDateDD, iOrdDateMM, iOrdDateYYYY, iOrdHrs, iOrdMins, iOrdSecs)
                        Case 14 : m_eStatusCode = cUtilities.StringToInt(sp(I))
                        Case 15 : m_szTrackGUID = cUtilities.StringtoString(sp(I))
                        Case 16 : iCollDateDD = cUtilities.StringToInt(sp(I))
                        Case 17 : iCollDateMM = cUtilities.StringToInt(sp(I))
                        Case 18 : iCollDateYYYY = cUtilities.StringToInt(sp(I))
                        Case 19 : iCollHrs = cUtilities.StringToInt(sp(I))
                        Case 20 : iCollMins = cUtilities.StringToInt(sp(I))
                        Case 21 : iCollSecs = cUtilities.StringToInt(sp(I))
                            m_dtCollectedTime = cUtilities.MakeDate(iCollDateDD, iCollDateMM, iCollDateYYYY, iCollHrs, iCollMins, iCollSecs)
                        Case 22 : m_lBillNo = cUtilities.StringToLong(sp(I))
                        ' Ticks were written for these two dates, so they are rebuilt from ticks
                        ' rather than from separate parts.
                        Case 23 : m_dtKPPrintTime = cUtilities.DateFromTicks(sp(I))
                        Case 24 : m_dtCollectionTime = cUtilities.DateFromTicks(sp(I))
                        Case 25 : m_dCookingTimeMins = cUtilities.StringToDouble(sp(I))
                        Case 26 : m_eOrderType = cUtilities.StringToInt(sp(I))
                        Case 27 : m_eKPStatus = cUtilities.StringToInt(sp(I))
                        Case 28 : m_eTrackType = cUtilities.StringToInt(sp(I))
                        Case 29 : m_iTerminalNo = cUtilities.StringToInt(sp(I))
                        Case 30 : m_lTrackOffset = cUtilities.StringToLong(sp(I))
                        Case 31 : m_szIntegratorId = cUtilities.StringtoString(sp(I))
                        Case 32 : m_szDisplayOrderID = cUtilities.StringtoString(sp(I))
                        Case 33 : m_bTraining = cUtilities.StringToBool(sp(I))
                        Case 34 : m_szOrderId = cUtilities.StringtoString(sp(I))
                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' Orders records by order time, earliest first, by comparing ticks. The casts throw an
        ''' InvalidCastException if either argument is not a cInStoreOrdersRec.
        ''' </summary>
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Dim o1 As cInStoreOrdersRec = CType(x, cInStoreOrdersRec)
            Dim o2 As cInStoreOrdersRec = CType(y, cInStoreOrdersRec)

            Return o1.m_dtOrderTime.Ticks.CompareTo(o2.m_dtOrderTime.Ticks)
        End Function

    End Class

End Class
