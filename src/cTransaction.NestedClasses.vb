' Holds helper types nested in cTransaction: state holders for wastage and refund modes,
' serializable result carriers for adjustments and modifiers, basket totals and share records, and
' two records that pack themselves into control-character-delimited strings. cRefundFlags does the
' most work. SetRefundType switches refund mode on or off and clears per-refund state, and
' AddMedia builds a list of permitted refund medias. FindMediaRec, GetVoucherTotal, GetVouchers,
' GetMediaAllowedTotals and MediaOK all read that one list. Several property getters repair their
' backing field in place, turning nulls into empty strings and out-of-range numbers into defaults,
' so a read can change what a later field-based JSON serialization writes.
Imports System.Drawing

Partial Public Class cTransaction

#Region "Private Functions"

    Partial Public Class cWastageFlags
        ''' <summary>
        ''' Backing field for IsWastage. JournalText reads it directly, so setting either the field
        ''' or the property switches the journal banner.
        ''' </summary>
        Public m_bIsWastage As Boolean = False
        Public m_bExtraReceipt As Boolean = False
        Public m_lWastageNo As Long = 0
        Public m_szReasonDesc As String = String.Empty
        Public m_lPosReference As Long = 0

        ''' <summary>
        ''' Clears wastage mode, the selected reason, the extra-receipt flag, the comments prompt
        ''' and the request GUID. m_lWastageNo, m_szReasonDesc and m_lPosReference keep their values
        ''' across a Reset.
        ''' </summary>
        Public Sub Reset()
            IsWastage = False
            m_lSelectedReason = 0
            m_bExtraReceipt = False
            m_bPromptForComments = Nothing
            m_szRequestGuid = ""
        End Sub

        Public Property RequestGuid As String
            Get
                ' A Nothing backing value is reported as an empty string, so callers can test
                ' Length without a null check.
                Return If(m_szRequestGuid Is Nothing, String.Empty, m_szRequestGuid)
            End Get
            Set(value As String)
                m_szRequestGuid = value
            End Set
        End Property


        Public ReadOnly Property JournalText As String
            Get
                ' The banner is the wastage marker while wastage mode is on and an empty string
                ' otherwise.
                If m_bIsWastage Then
                    Return "** WASTAGE MODE **"
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public Property IsWastage() As Boolean
            Get
                Return m_bIsWastage
            End Get
            Set(ByVal value As Boolean)
                m_bIsWastage = value
            End Set
        End Property


    End Class
    ''' <summary>
    ''' One permitted refund media line, filled field by field in cRefundFlags.AddMedia. The JSON
    ''' attribute serializes fields rather than properties, so every field here travels with the
    ''' object.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> Public Class cRefundMediaRec
        Public m_lMediaNo As Long
        Public m_lLineNo As Long
        Public m_szDescription As String = String.Empty
        ''' <summary>
        ''' Value in transaction terms. m_dBaseValue is carried separately, and
        ''' GetMediaAllowedTotals sums both in parallel.
        ''' </summary>
        Public m_dValue As Double
        ''' <summary>
        ''' Only eMedia and eChangeLine records contribute to GetMediaAllowedTotals, and only eMedia
        ''' records count in MediaOK.
        ''' </summary>
        Public m_eLineType As cTransItem.eLineTypes
        Public m_dBaseValue As Double
        Public m_iVoucherSystem As Integer
        Public m_szVoucherCode As String = String.Empty
        Public m_szCardNoHash As String = String.Empty
        Public m_szReference As String = String.Empty
        Public m_szLinkedReference As String = String.Empty
        Public m_eMediaType As cMediaRec.eNumMediaTypes
    End Class
    ''' <summary>
    ''' Refund-mode state for the transaction. SetRefundType turns the mode on or off, AddMedia
    ''' restricts which medias a refund may go back to, and the query methods read that restriction.
    ''' Fields-based JSON serialization includes the private fields, such as the refund type and the
    ''' media list.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> Public Class cRefundFlags
        Public m_lSelectedReason As Long
        Private m_eRefundType As cTransItem.eRefundType
        Public m_bExtraReceipt As Boolean = False
        '/// <summary>
        '/// Only set with some Internal Products where the Manager logged on is overidden. This is stored in ClerkOverride
        '/// </summary>
        '/// <remarks></remarks>
        Public m_lClerkManagerOverride As Long
        ''' <summary>
        ''' Separates a refund made against an earlier transaction from an ad hoc one. IsAdHocRefund
        ''' is true only when refunding and this flag is False.
        ''' </summary>
        Public m_bRefundnByTransaction As Boolean ' used to know if we need an OriginalTransaction Stack
        Private m_szOriginalTransGuid As String = ""
        Public m_dtTimeSelected As Date
        ''' <summary>
        ''' List of cRefundMediaRec. The query methods treat Nothing or an empty list as no match,
        ''' while MediaOK treats it as no restriction and allows any media.
        ''' </summary>
        Private m_arrOnlyAllowMedias As ArrayList = New ArrayList

        Public Property OriginalTransGuid As String
            Get
                ' Nothing is returned as an empty string, matching the other GUID properties in
                ' this file.
                Return If(m_szOriginalTransGuid Is Nothing, String.Empty, m_szOriginalTransGuid)
            End Get
            Set(value As String)
                m_szOriginalTransGuid = value
            End Set
        End Property

        ''' <summary>
        ''' Switching back to eNotRefunded discards the per-refund state: allowed medias, extra
        ''' receipt, reason and the by-transaction flag. Any other type keeps that state and stamps
        ''' m_dtTimeSelected with the current local time. OriginalTransGuid and
        ''' m_lClerkManagerOverride are left as they are in both cases.
        ''' </summary>
        Public Sub SetRefundType(eType As cTransItem.eRefundType)
            m_eRefundType = eType

            If m_eRefundType = cTransItem.eRefundType.eNotRefunded Then
                ' The list is cleared rather than replaced, so a reference previously handed out
                ' by AllowedMedias sees the empty list too.
                If Not m_arrOnlyAllowMedias Is Nothing Then m_arrOnlyAllowMedias.Clear()
                m_bExtraReceipt = False
                m_lSelectedReason = 0
                m_bRefundnByTransaction = False
            Else
                m_dtTimeSelected = Date.Now
            End If

        End Sub

        Public Sub AddMedia(lMediaNo As Long, szDescription As String, iVoucherSystem As Integer, szVoucherCode As String, dValue As Double, dBaseValue As Double, lLineNo As Long, eLineType As cTransItem.eLineTypes, szCardNoHash As String, szReference As String, szLinkedReference As String, eMediaType As cMediaRec.eNumMediaTypes)
            ' Recreates the list if it is Nothing, so adding never fails on a missing list.
            If m_arrOnlyAllowMedias Is Nothing Then m_arrOnlyAllowMedias = New ArrayList

            Dim objRefundMedia As New cRefundMediaRec
            objRefundMedia.m_eMediaType = eMediaType
            objRefundMedia.m_lMediaNo = lMediaNo
            objRefundMedia.m_dBaseValue = dBaseValue
            objRefundMedia.m_dValue = dValue
            objRefundMedia.m_iVoucherSystem = iVoucherSystem
            objRefundMedia.m_lLineNo = lLineNo
            objRefundMedia.m_szDescription = szDescription
            objRefundMedia.m_szVoucherCode = szVoucherCode
            objRefundMedia.m_eLineType = eLineType
            objRefundMedia.m_szCardNoHash = szCardNoHash
            objRefundMedia.m_szReference = szReference
            objRefundMedia.m_szLinkedReference = szLinkedReference
            ' Records are appended with no duplicate check, so the same media added twice counts
            ' twice in GetMediaAllowedTotals.
            m_arrOnlyAllowMedias.Add(objRefundMedia)
        End Sub
        ''' <summary>
        ''' Returns the first record whose media type matches and whose value is exactly equal as a
        ''' Double, or Nothing. Values that differ only by rounding do not match; for example,
        ''' 0.1+0.2 is not equal to 0.3.
        ''' </summary>
        Public Function FindMediaRec(eMediaType As cMediaRec.eNumMediaTypes, dValue As Double) As cRefundMediaRec
            If m_arrOnlyAllowMedias Is Nothing Then Return Nothing
            For Each objRefundMedia As cRefundMediaRec In m_arrOnlyAllowMedias
                If objRefundMedia.m_eMediaType = eMediaType AndAlso objRefundMedia.m_dValue = dValue Then Return objRefundMedia
            Next
            Return Nothing
        End Function

        Public ReadOnly Property RefundType As cTransItem.eRefundType
            Get
                Return m_eRefundType
            End Get
        End Property
        Public ReadOnly Property JournalText As String
            Get
                ' Unknown refund types fall to the empty string, the same as eNotRefunded.
                Select Case m_eRefundType
                    Case cTransItem.eRefundType.eNotRefunded
                        Return String.Empty
                    Case cTransItem.eRefundType.eRefundBackToStock
                        Return "** REFUND STOCK MODE **"
                    Case cTransItem.eRefundType.eRefundNoStock
                        Return "** REFUND NOSTOCK MODE **"
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property
        '/// <summary>
        '/// Returns 1 if the refund is only allowing certain Medias
        '/// </summary>
        '/// <remarks></remarks>
        Public ReadOnly Property IsAdHocRefund As Boolean
            Get
                ' True only while a refund mode is active and the refund was not set up from an
                ' original transaction.
                Return IsRefund AndAlso Not m_bRefundnByTransaction
            End Get
        End Property
        Public ReadOnly Property IsRefund As Boolean
            Get
                ' CBool on the enum is True for any non-zero underlying value, so the result
                ' depends on the numeric values of the eRefundType members.
                Return CBool(m_eRefundType)
            End Get
        End Property

        '/// <summary>
        '/// Returns an array of cMediaRec that would allow the refund to only refund those medias. ie when refunding a PVV it should only be refunded onto that PVV
        '/// </summary>
        '/// <value></value>
        '/// <returns></returns>
        '/// <remarks></remarks>
        Public ReadOnly Property AllowedMedias As ArrayList
            Get
                ' Returns the internal list itself, not a copy, so a caller that adds or removes
                ' entries changes what the lookup methods see.
                Return m_arrOnlyAllowMedias
            End Get
        End Property

        '/// <summary>
        '/// Returns a VoucherTotal for the specified voucher. This gets the total for the specified Voucher Code against the vouchers in AllowedMedias. To get the true vouchervalue use the GetVoucherTotals
        '/// </summary>
        '/// <param name="iVoucherSystem"></param>
        '/// <param name="szVoucherCode"></param>
        '/// <returns></returns>
        '/// <remarks></remarks>
        Public Function GetVoucherTotal(ByVal iVoucherSystem As Integer, ByVal szVoucherCode As String) As cRefundMediaRec
            ' Returns the first record whose voucher system and code match, without adding up
            ' multiple matches. The VB = string operator treats Nothing and an empty string as
            ' equal.
            If Not m_arrOnlyAllowMedias Is Nothing AndAlso m_arrOnlyAllowMedias.Count > 0 Then
                For Each objMedia As cRefundMediaRec In m_arrOnlyAllowMedias
                    If objMedia.m_iVoucherSystem = iVoucherSystem AndAlso objMedia.m_szVoucherCode = szVoucherCode Then Return objMedia
                Next
            End If

            Return Nothing
        End Function

        Public Function GetVouchers(ByVal iVoucherSystem As Integer) As ArrayList
            Dim objRet As New ArrayList
            If Not m_arrOnlyAllowMedias Is Nothing AndAlso m_arrOnlyAllowMedias.Count > 0 Then
                For Each objMedia As cRefundMediaRec In m_arrOnlyAllowMedias
                    ' Keeps only records with a non-empty voucher code, so plain tenders in the
                    ' same voucher system are excluded. A new list is built on each call.
                    If objMedia.m_iVoucherSystem = iVoucherSystem AndAlso objMedia.m_szVoucherCode.Length > 0 Then objRet.Add(objMedia)
                Next
            End If
            Return objRet
        End Function
        ''' <summary>
        ''' Builds per-media totals from the allowed list in one pass, keyed by media number,
        ''' voucher system and voucher code. Media lines create or add to their key's total. A
        ''' change line is added to its key's total, or, when that key has no total yet, to the
        ''' first total in key order whose value exceeds the change value. The pass follows list
        ''' order, so a change line that comes before its media line can be attached elsewhere or
        ''' dropped.
        ''' </summary>
        Public Function GetMediaAllowedTotals() As SortedList(Of String, cMediaAllowedTotals)
            Dim objRet As New SortedList(Of String, cMediaAllowedTotals)

            If Not m_arrOnlyAllowMedias Is Nothing AndAlso m_arrOnlyAllowMedias.Count > 0 Then
                For Each objMedia As cRefundMediaRec In m_arrOnlyAllowMedias
                    ' For example, media 3 with voucher system 0 and an empty code gives the key
                    ' "3:0:". Two vouchers that differ only in code get separate totals.
                    Dim sKey As String = objMedia.m_lMediaNo & ":" & objMedia.m_iVoucherSystem & ":" & objMedia.m_szVoucherCode
                    Dim objTotals As cMediaAllowedTotals

                    ' Line types other than eMedia and eChangeLine fall through the Select without
                    ' affecting any total.
                    Select Case objMedia.m_eLineType
                        Case cTransItem.eLineTypes.eMedia
                            If objRet.ContainsKey(sKey) Then
                                objTotals = objRet(sKey)
                            Else
                                ' The first record for a key supplies the descriptive fields.
                                ' Later records with the same key only add to the values.
                                objTotals = New cMediaAllowedTotals With {
                                    .m_eMediaType = objMedia.m_eMediaType,
                                    .m_lMediaNo = objMedia.m_lMediaNo,
                                    .m_iVoucherSystem = objMedia.m_iVoucherSystem,
                                    .m_szVoucherCode = objMedia.m_szVoucherCode,
                                    .m_szCardNoHash = objMedia.m_szCardNoHash,
                                    .m_szDescription = objMedia.m_szDescription
                                }
                                objRet.Add(sKey, objTotals)
                            End If
                            ' Double values are added into Decimal totals, with an implicit
                            ' conversion on each addition.
                            objTotals.m_dValue += objMedia.m_dValue
                            objTotals.m_dBaseValue += objMedia.m_dBaseValue
                        ' For example, a media line of 20 under key "1:0:" followed by a change
                        ' line of -5 under the same key leaves that total at 15.
                        Case cTransItem.eLineTypes.eChangeLine
                            If objRet.ContainsKey(sKey) Then
                                objTotals = objRet(sKey)
                                objTotals.m_dValue += objMedia.m_dValue
                                objTotals.m_dBaseValue += objMedia.m_dBaseValue
                            Else
                                'Need to find which media the change may have been selected on
                                Dim objBestMedia As cMediaAllowedTotals = Nothing
                                ' SortedList values enumerate in key order, so the chosen total
                                ' depends on key sorting, not on the order lines were added. For
                                ' example, totals "1:0:"=20 and "4:0:"=10 with a change of -5
                                ' under "2:0:" picks "1:0:", giving 15.
                                For Each objTest As cMediaAllowedTotals In objRet.Values
                                    If objTest.m_dValue > objMedia.m_dValue Then
                                        objBestMedia = objTest
                                        Exit For
                                    End If
                                Next
                                ' If no total exceeds the change value, the change line is not
                                ' counted anywhere.
                                If Not objBestMedia Is Nothing Then
                                    objBestMedia.m_dValue += objMedia.m_dValue
                                    objBestMedia.m_dBaseValue += objMedia.m_dBaseValue
                                End If
                            End If
                    End Select
                Next
            End If

            Return objRet
        End Function
        ''' <summary>
        ''' Decides whether a tender may be used under the current refund restriction. With no list
        ''' or an empty list every media is allowed. Otherwise only eMedia records count: the media
        ''' passes if its number matches one of them, or if the cached records of both share the
        ''' same MediaType, so a different media of the same kind is accepted.
        ''' </summary>
        Public Function MediaOK(lMediaNo As Long) As Boolean
            Dim objMedia As New cMedia
            ' Looked up once. If this returns Nothing, only an exact media-number match can
            ' succeed.
            Dim objOriginalMedia As cMediaRec = objMedia.FindCache(lMediaNo)

            If Not m_arrOnlyAllowMedias Is Nothing Then
                If m_arrOnlyAllowMedias.Count > 0 Then
                    For Each objRefundMedia As cRefundMediaRec In m_arrOnlyAllowMedias
                        If objRefundMedia.m_eLineType = cTransItem.eLineTypes.eMedia Then
                            If objRefundMedia.m_lMediaNo = lMediaNo Then
                                Return True
                            Else
                                Dim objCheckMedia As cMediaRec = objMedia.FindCache(objRefundMedia.m_lMediaNo)
                                If Not objCheckMedia Is Nothing AndAlso Not objOriginalMedia Is Nothing AndAlso objCheckMedia.MediaType = objOriginalMedia.MediaType Then Return True
                            End If
                        End If
                    Next
                    ' Reached when a non-empty list had no qualifying eMedia record, including a
                    ' list that holds only change lines.
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        End Function
        ''' <summary>
        ''' Running total for one media key built by GetMediaAllowedTotals. m_dUsedInTrans and
        ''' m_szReference are not set there and keep their initial values.
        ''' </summary>
        Public Class cMediaAllowedTotals
            Public m_lMediaNo As Long
            Public m_dValue As Decimal
            Public m_dBaseValue As Decimal
            Public m_iVoucherSystem As Integer
            Public m_szVoucherCode As String = String.Empty
            Public m_szCardNoHash As String = String.Empty
            Public m_dUsedInTrans As Decimal = 0
            Public m_szDescription As String = String.Empty
            Public m_eMediaType As cMediaRec.eNumMediaTypes
            Public m_szReference As String = ""
            Public ReadOnly Property Available As Decimal
                Get
                    ' Sum of the allowed value and m_dUsedInTrans, so 20 and -5 give 15. No sign
                    ' is enforced here; the convention for recording usage is left to whoever
                    ' updates m_dUsedInTrans.
                    Return m_dValue + m_dUsedInTrans
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' Result carrier for a single adjustment item. The fields-based JSON attribute serializes
    ''' every field, including the discount list.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> Private Class cAdjustmentItemResult
        Public bError As Boolean
        Public szError As String
        Public dValue As Double
        Public dLoyaltyPoints As Decimal
        Public arrDiscAdded As New ArrayList
        Public szSessionGUID As String = String.Empty
    End Class

    ''' <summary>
    ''' State of the active price modifier. Its getters normalize the backing fields in place, and
    ''' because serialization uses fields, a value that has been read is stored in its corrected
    ''' form.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> Public Class cCurrentModifier
        Private m_iModifierNo As Integer 'first = 1, second = 2 etc
        Private m_szDescription As String = String.Empty
        Private m_dModFactor As Double
        Private m_szItemPrefix As String = String.Empty
        Private m_szItemSuffix As String = String.Empty
        Private m_bUserKeyPress As Boolean ' Need to know for stacks if this was the last modifier added

        Public Property Factor() As Double
            Get
                ' A negative factor is replaced by 1 and the correction is kept. Zero passes
                ' through unchanged, so -2 reads as 1 but 0 reads as 0.
                If m_dModFactor < 0 Then
                    m_dModFactor = 1
                End If
                Return m_dModFactor
            End Get
            Set(ByVal Value As Double)
                m_dModFactor = Value
            End Set
        End Property
        Public Property Description() As String
            Get
                If m_szDescription Is Nothing Then m_szDescription = String.Empty
                ' For levels above the first, an empty description is filled with a generated
                ' label, so ModifierNo 3 gives "Modifier 3". The label is written into the field,
                ' so later changes to ModifierNo do not update it unless the description is
                ' cleared again.
                If ModifierNo > 1 AndAlso m_szDescription.Length = 0 Then m_szDescription = "Modifier " & ModifierNo
                Return m_szDescription
            End Get
            Set(ByVal Value As String)
                m_szDescription = Value
            End Set
        End Property
        Public Property ItemPrefix() As String
            Get
                If m_szItemPrefix Is Nothing Then m_szItemPrefix = String.Empty
                Return m_szItemPrefix
            End Get
            Set(ByVal Value As String)
                m_szItemPrefix = Value
            End Set
        End Property
        Public Property ItemSuffix() As String
            Get
                If m_szItemSuffix Is Nothing Then m_szItemSuffix = String.Empty
                Return m_szItemSuffix
            End Get
            Set(ByVal Value As String)
                m_szItemSuffix = Value
            End Set
        End Property
        Public Property ModifierNo() As Integer
            Get
                ' Anything below 1, including the default 0, is treated and stored as level 1, so
                ' Description never generates a label for an unset modifier.
                If m_iModifierNo < 1 Then m_iModifierNo = 1 'default modifier level
                Return m_iModifierNo
            End Get
            Set(ByVal Value As Integer)
                m_iModifierNo = Value
            End Set
        End Property

        Public Property UserKeyPress() As Boolean
            Get
                Return m_bUserKeyPress
            End Get
            Set(ByVal value As Boolean)
                m_bUserKeyPress = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Outcome of applying adjustments: status, message text, the adjustment lines created, the
    ''' adjustment numbers triggered and the discounts added. The constructor sets a no-error
    ''' status, so a result reports success unless ReturnCode is changed.
    ''' </summary>
    <Serializable(), Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.Fields)> Public Class cAdjustmentResult
        Private m_eError As enumErrorStatus
        Private m_szText As String = String.Empty
        Private m_szMsgBoxTitle As String = String.Empty
        Private m_iTriggerTimes As Integer
        Private m_arrAdjustmentsTriggered As New ArrayList
        Private m_dAdjustmentGiven As Double
        Private m_arrAdjustmentLines As New ArrayList
        Private m_arrDiscAdded As New ArrayList
        Private m_szSessionGUID As String = String.Empty

        Public ReadOnly Property TotalAdjustment As Decimal
            Get
                ' Sums TotalValue over lines not marked ErrorCorrected; a Nothing list, possible
                ' through the AdjustmentLines setter, gives 0. For example, lines of -2 and -3
                ' plus a corrected -1 total -5.
                Dim dTotal As Decimal = 0
                If Not m_arrAdjustmentLines Is Nothing Then
                    For Each objItem As cTransItem In m_arrAdjustmentLines
                        If Not objItem.ErrorCorrected Then dTotal += objItem.TotalValue
                    Next
                End If
                Return dTotal
            End Get
        End Property
        Public Property SessionGUID As String
            Get
                Return If(m_szSessionGUID Is Nothing, String.Empty, m_szSessionGUID)
            End Get
            Set(value As String)
                m_szSessionGUID = value
            End Set
        End Property
        Public Property AdjustmentLines As ArrayList
            Get
                ' The list is exposed and replaced by reference. AddAdjustmentLine adds to
                ' whichever list is current, so it must not be set to Nothing before lines are
                ' added.
                Return m_arrAdjustmentLines
            End Get
            Set(value As ArrayList)
                m_arrAdjustmentLines = value
            End Set
        End Property
        Public Property DiscAdded As ArrayList
            Get
                Return m_arrDiscAdded
            End Get
            Set(value As ArrayList)
                m_arrDiscAdded = value
            End Set
        End Property
        Public Property ReturnCode As enumErrorStatus
            Get
                Return m_eError
            End Get
            Set(value As enumErrorStatus)
                m_eError = value
            End Set
        End Property
        Public Property MsgBoxTitle As String
            Get
                Return If(m_szMsgBoxTitle Is Nothing, String.Empty, m_szMsgBoxTitle)
            End Get
            Set(value As String)
                m_szMsgBoxTitle = value
            End Set
        End Property
        Public Property ErrorText As String
            Get
                Return If(m_szText Is Nothing, String.Empty, m_szText)
            End Get
            Set(value As String)
                m_szText = value
            End Set
        End Property
        Public Property AdjustmentGiven As Double
            Get
                Return m_dAdjustmentGiven
            End Get
            Set(value As Double)
                m_dAdjustmentGiven = value
            End Set
        End Property
        Public Property TriggerTimes As Integer
            Get
                Return m_iTriggerTimes
            End Get
            Set(value As Integer)
                m_iTriggerTimes = value
            End Set
        End Property
        Public Sub AddTriggeredAdjustment(lAdjustmentNo As Long)
            ' Keeps each adjustment number once. Contains compares the boxed Long values with
            ' Equals, so the same number added twice is stored once.
            If Not m_arrAdjustmentsTriggered.Contains(lAdjustmentNo) Then
                m_arrAdjustmentsTriggered.Add(lAdjustmentNo)
            End If
        End Sub
        Public Sub AddAdjustmentLine(objTransLine As cTransItem)
            m_arrAdjustmentLines.Add(objTransLine)
        End Sub
        Public ReadOnly Property AdjustmentsTriggered As ArrayList
            Get
                Return m_arrAdjustmentsTriggered
            End Get
        End Property
        ''' <summary>
        ''' Initializes through the properties. The array lists and the session GUID already have
        ''' field initializers.
        ''' </summary>
        Public Sub New()
            m_iTriggerTimes = 0
            ErrorText = String.Empty
            MsgBoxTitle = String.Empty
            ReturnCode = enumErrorStatus.eNoError
        End Sub
    End Class

    ''' <summary>
    ''' Pairs the item collection with an array of the items removed from it.
    ''' </summary>
    Public Class cRemovedItemsResult
        Public m_objTrans As cTransactionItems
        Public m_arrRemovedItems() As cTransItem
    End Class

    Public Class AddDiscountResult
        Public m_objDiscitem As cTransItem
        Public m_bError As Boolean
        Public m_szError As String = ""
    End Class

    Public Class cApplyDiscItem
        Public m_lLineKey As Long
        Public m_dItemDisc As Double
        Public m_dOriginalGross As Double
    End Class

    ''' <summary>
    ''' Collects, for one adjustment number, the adjustment transaction item and one
    ''' cAdjustmentTotal per contribution. m_objAdjustmentItem must be assigned before AddTotal is
    ''' called.
    ''' </summary>
    Private Class cNewAdjTotals
        Public m_lAdjustmentNo As Long
        Public m_objAdjustmentItem As cTransItem
        Public m_arrTotals As New ArrayList

        ''' <summary>
        ''' The Select has only Case Else, so every line type takes the same path. Each call adds
        ''' dNewValue to the adjustment item's TotalValue and raises its Quantity by exactly 1,
        ''' regardless of objTotal.iQty. It then records a copy of objTotal tied to the adjustment
        ''' item's Key, with a fresh GUID.
        ''' </summary>
        Public Sub AddTotal(ByVal objPLUItem As cTransItem, ByVal objTotal As cAdjustmentTotal, ByVal dNewValue As Double)
            With objPLUItem
                Select Case .LineType
                    Case Else
                        m_objAdjustmentItem.TotalValue += dNewValue
                        m_objAdjustmentItem.Quantity += 1
                        Dim objNewTotal As New cAdjustmentTotal
                        objNewTotal.lLineKey = objTotal.lLineKey
                        objNewTotal.bServiceCharge = objTotal.bServiceCharge
                        objNewTotal.lPluNo = objTotal.lPluNo
                        objNewTotal.szKey = m_objAdjustmentItem.Key
                        objNewTotal.PluDiscLineGUID = System.Guid.NewGuid.ToString
                        objNewTotal.bCorrected = objTotal.bCorrected
                        objNewTotal.bIgnoreTax = objTotal.bIgnoreTax
                        ' The += operators act on a new object, so dPoints and iQty end up as
                        ' plain copies of objTotal's values.
                        objNewTotal.dPoints += objTotal.dPoints
                        ' dValue comes from dNewValue, not from objTotal.dValue. An objTotal of 5
                        ' with dNewValue 4 stores 4 and adds 4 to the item.
                        objNewTotal.dValue += dNewValue
                        objNewTotal.dValueAtTimeOfAdjustment = objTotal.dValueAtTimeOfAdjustment
                        objNewTotal.iQty += objTotal.iQty
                        objNewTotal.iUseItemQty = objTotal.iUseItemQty
                        objNewTotal.lAdjustMentNo = objTotal.lAdjustMentNo
                        objNewTotal.lCanUpgradeTo = objTotal.lCanUpgradeTo
                        objNewTotal.lPriority = objTotal.lPriority
                        m_arrTotals.Add(objNewTotal)
                End Select
            End With

        End Sub

    End Class

    Public Class cGotLineItemRec
        Public m_iTransPos As Integer
        Public m_objItem As cTransItem
    End Class

#End Region

#Region "Public Functions Needing To Be Tidied"

    ''' <summary>
    ''' Employee spend limit rule with a string form. DataString writes twelve fields separated by
    ''' ChrW(31) and ends the record with ChrW(30), and DecodeDataString reads the same field order
    ''' back.
    ''' </summary>
    Public Class cEmployeeSpendLimit
        Public m_eValueType As Integer
        Public m_dValue As Double
        Public m_dLimit As Double
        Public m_dtStartDate As Date
        Public m_dtEndDate As Date
        Public m_eRuleType As Integer
        Public m_bReset As Boolean
        Public m_dAvailable As Double

        Public ReadOnly Property IsYearly() As Boolean
            Get
                ' TotalDays is a Double that includes time of day, so only spans of exactly 365 or
                ' 366 whole days count as yearly. A span of 364 days, or of 365 days and one hour,
                ' does not.
                Dim span As TimeSpan = m_dtEndDate - m_dtStartDate
                If span.TotalDays = 365 Then
                    Return True
                ElseIf span.TotalDays = 366 Then
                    Return True
                Else
                    Return False
                End If

            End Get
        End Property

        Public ReadOnly Property DataString As String
            Get
                ' Field order is value type, value, limit, start day, month, year, end day, month,
                ' year, rule type, reset flag and available. CStr formats numbers with the current
                ' culture, so the text depends on settings such as the decimal separator.
                Return CStr(m_eValueType) & ChrW(31) & _
                    CStr(m_dValue) & ChrW(31) & _
                    CStr(m_dLimit) & ChrW(31) & _
                    CStr(m_dtStartDate.Day) & ChrW(31) & _
                    CStr(m_dtStartDate.Month) & ChrW(31) & _
                    CStr(m_dtStartDate.Year) & ChrW(31) & _
                    CStr(m_dtEndDate.Day) & ChrW(31) & _
                    CStr(m_dtEndDate.Month) & ChrW(31) & _
                    CStr(m_dtEndDate.Year) & ChrW(31) & _
                    CStr(m_eRuleType) & ChrW(31) & _
                    CStr(m_bReset) & ChrW(31) & _
                    CStr(m_dAvailable) & ChrW(30)
            End Get
        End Property
        ''' <summary>
        ''' Fields are matched by position. A shorter string leaves the remaining scalar fields with
        ''' their previous values, and fields past the twelfth are ignored. Both dates are assembled
        ''' from day, month and year parts in cDateClass and reassigned through MakeDateOnly after
        ''' the loop, whatever the string held.
        ''' </summary>
        Public Sub DecodeDataString(ByVal szData As String)
            Dim str As String() = szData.Split(ChrW(31))
            Dim dtStartDate As New cDateClass
            Dim dtEndDate As New cDateClass
            For i As Integer = 0 To str.Length - 1
                Select Case i
                    Case 0
                        m_eValueType = cUtilities.StringToInt(str(i))
                    Case 1
                        m_dValue = cUtilities.StringToDouble(str(i))
                    Case 2
                        m_dLimit = cUtilities.StringToDouble(str(i))
                    Case 3
                        dtStartDate.Day = cUtilities.StringToInt(str(i))
                    Case 4
                        dtStartDate.Month = cUtilities.StringToInt(str(i))
                    Case 5
                        dtStartDate.Year = cUtilities.StringToInt(str(i))
                    Case 6
                        dtEndDate.Day = cUtilities.StringToInt(str(i))
                    Case 7
                        dtEndDate.Month = cUtilities.StringToInt(str(i))
                    Case 8
                        dtEndDate.Year = cUtilities.StringToInt(str(i))
                    Case 9
                        m_eRuleType = cUtilities.StringToInt(str(i))
                    Case 10
                        m_bReset = cUtilities.StringToBool(str(i))
                    Case 11
                        m_dAvailable = cUtilities.StringToDouble(str(i))
                End Select
            Next
            m_dtStartDate = dtStartDate.MakeDateOnly
            m_dtEndDate = dtEndDate.MakeDateOnly
        End Sub

    End Class

    ''' <summary>
    ''' Formatted print line holding text plus bold, double-width, double-height, justification and
    ''' red settings, written with ChrW(29) between fields and ChrW(30) at the end.
    ''' </summary>
    Public Class cPrintText
        Public m_szText As String
        Public m_bBold As Boolean
        Public m_bDBLWidth As Boolean
        Public m_bDBLHeight As Boolean
        Public m_eJustify As StringAlignment
        Public m_bRed As Boolean
        Public ReadOnly Property DataString As String
            Get
                ' The text must not contain ChrW(29). It is written first and unescaped, so
                ' decoding would shift every later field.
                Return m_szText & ChrW(29) & _
                    CStr(m_bBold) & ChrW(29) & _
                    CStr(m_bDBLWidth) & ChrW(29) & _
                    CStr(m_bDBLHeight) & ChrW(29) & _
                    CStr(CInt(m_eJustify)) & ChrW(29) & _
                    CStr(m_bRed) & ChrW(30)
            End Get
        End Property
        Public Sub DecodeDataString(ByVal szData As String)
            Dim str As String() = szData.Split(ChrW(29))
            For i As Integer = 0 To str.Length - 1
                Select Case i
                    Case 0
                        m_szText = str(i)
                    Case 1
                        m_bBold = cUtilities.StringToBool(str(i))
                    Case 2
                        m_bDBLWidth = cUtilities.StringToBool(str(i))
                    Case 3
                        m_bDBLHeight = cUtilities.StringToBool(str(i))
                    Case 4
                        ' Justification is stored as the integer value of StringAlignment and read
                        ' back from that integer.
                        m_eJustify = cUtilities.StringToInt(str(i))
                    Case 5
                        m_bRed = cUtilities.StringToBool(str(i))
                End Select
            Next

        End Sub
    End Class

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Metadata key and value pair. The constructor takes the description first and the value
    ''' second, the reverse of the field declaration order.
    ''' </summary>
    Private Class cUemlMetadataItemProperty
        Public m_szVal As String 'metadata key
        Public m_szDesc As String 'metadata value
        Public Sub New(szDesc As String, szVal As String)
            m_szDesc = szDesc
            m_szVal = szVal
        End Sub
    End Class

    Public Class cGetPepperOrderJsonResult
        Public m_iTransPos As Integer
        Public m_szibsOrderID As String = String.Empty
        Public m_szUserID As String = String.Empty
        Public m_bFound As Boolean
        Public m_objTrans As cTransaction
        Public m_eTrackType As eTrackType
        Public m_lTrackOffset As Long
        Public m_lBillNo As Long
        Public m_iPosLocation As Integer
        Public m_bCashedOff As Boolean
        Public m_bLocked As Boolean
        Public m_bIsTraining As Boolean
        Public m_bIsLocal As Boolean
    End Class

    Public Class cPepperDetails
        Public m_szPassCodes As String
        Public m_szPassPhrases As String
        Public m_szUserNames As String
        Public m_szUserIDs As String
        Public m_szOrderID As String
        Public m_szPhoto As String
    End Class

    Public Class cEndTransactionResult
        Public m_bError As Boolean
        Public m_szError As String
    End Class

    Private Class JournalLineItem
        Public m_objItem As cTransItem
        Public m_iLineNo As Integer
    End Class

#End Region

#Region " Public Functions"

    ''' <summary>
    ''' Basket total split into a main total and a separate Drs component, with TotalIncDrs adding
    ''' the two; 10.00 and 0.20 give 10.20. Each cItem splits its line value the same way.
    ''' </summary>
    Public Class cBasketTotalResult
        Public m_dTotal As Decimal
        Public m_dDrsTotal As Decimal
        Public ReadOnly Property TotalIncDrs As Decimal
            Get
                Return m_dTotal + m_dDrsTotal
            End Get
        End Property
        Public m_lNoItemsSold As Long
        Public m_arrItems() As cItem
        Public Class cItem
            Public m_objItem As cTransItem
            Public m_dValue As Decimal
            Public m_dDrsTotal As Decimal
            Public ReadOnly Property TotalIncDrs As Decimal
                Get
                    Return m_dValue + m_dDrsTotal
                End Get
            End Property
        End Class
    End Class

#End Region

    Private Class cGetBasketArrayResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_arrRet As ArrayList
    End Class

    Partial Public Class cShareItemResult
        ''' <summary>
        ''' Share records keyed by position. The non-generic SortedList keeps them in ascending
        ''' position, and Add throws ArgumentException on a repeated key, so each position can be
        ''' added only once, including the 0 used by AddMainPLU.
        ''' </summary>
        Public m_arrSharedItems As SortedList = New SortedList
        ''' <summary>
        ''' Works on the object returned by CreateCopy, so TotalValue and Key are set on that object
        ''' rather than on objPlu. Each share gets a new GUID key.
        ''' </summary>
        Public Sub AddPLU(objPlu As cTransItem, dVal As Decimal, iPos As Integer)
            Dim objRec As New cShareItem
            objRec.m_iPos = iPos
            objRec.m_objNewPLU = objPlu.CreateCopy
            objRec.m_objNewPLU.TotalValue = dVal
            objRec.m_objNewPLU.Key = System.Guid.NewGuid().ToString
            m_arrSharedItems.Add(iPos, objRec)
        End Sub
        ''' <summary>
        ''' Stores the passed item itself at position 0 and flags it as the source, so changes made
        ''' through this record reach the caller's object.
        ''' </summary>
        Public Sub AddMainPLU(objPLU As cTransItem)
            Dim objRec As New cShareItem
            objRec.m_iPos = 0
            objRec.m_objNewPLU = objPLU
            objRec.m_bSource = True
            m_arrSharedItems.Add(0, objRec)
        End Sub
    End Class

End Class
