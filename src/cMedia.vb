Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Recordset over the Medias table of tenders. Field layout, program entry, index and the
''' MediaNo-keyed record cache are shared by all instances, so every cMedia object sees the same
''' cache.
''' </summary>
Public Class cMedia
    Inherits cRecordset
    ''' <summary>
    ''' Shared across all instances and filled once by the first constructor. The overriding
    ''' properties below return these same collections.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Each of the three shared lists has its own Nothing test in New, so each one is built at most
    ''' once, on the first construction that finds it empty.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Every instance returns the same shared collection, which holds the single MediaNo index that
    ''' New adds.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared list holding the one program entry that New adds through AddProg.
    ''' </summary>
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared field list. Its order is the order of the AddField calls in New, starting
    ''' with ID.
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Writes only when the stored ExchRate differs exactly from dRate, so supplying the same
    ''' rate again leaves ExchUpdateDate unchanged. Returns False both when nothing changed and
    ''' when Update fails.
    ''' </summary>
    Public Function UpdateCurrencyData(ByVal dRate As Double, ByVal dtDate As Date) As Boolean
        ' Starts False so that an unchanged rate reports no write.
        Dim bUpdate As Boolean = False
        ' The test is exact Double equality. A stored 1.25 against a supplied 1.25 skips the
        ' write, but any difference at all, however small, triggers Edit and Update.
        If DoubleValue("ExchRate") <> dRate Then
            ' Edit must come before the field assignments so that Update writes them. Both fields
            ' are set inside one Edit and Update pair, so the date and the rate are saved
            ' together.
            Me.Edit()
            Me.Fields("ExchUpdateDate") = dtDate
            Me.Fields("ExchRate") = dRate
            ' The result of Update is returned as it is. A failed save and an unchanged rate both
            ' give False.
            bUpdate = Me.Update
        End If
        Return bUpdate
    End Function

    ''' <summary>
    ''' Every instance points at the Medias table. The field, program and index lists are shared
    ''' and built only by the first constructor call in the process.
    ''' </summary>
    Public Sub New()
        ' Set on every instance, not only the first, because PrintProgram, Cache and the list
        ' loaders build their SQL from TableName.
        TableName = "Medias"
        ' The program entry is registered only while the shared list is still empty, so a second
        ' instance does not add a duplicate.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            ' The flag arguments are passed positionally. Their order has to match AddProg's
            ' parameter list exactly.
            AddProg(cProgramItems.enumProgramOptions.eMedias, "Medias", "frmMedias", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If
        ' Each AddField call appends one field definition, so the order here is the field list
        ' order. ID is the only KeyField. MediaNo is the only field passed True as the fifth
        ' argument, and ID is the only one whose last argument is empty.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("MediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "MediaNo")        'The database number
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("OpensDrawerNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "OpensDrawerNo")
            AddField("EnforceAmountTendered", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "EnforceAmountTendered")
            AddField("InhibitPartialTender", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "InhibitPartialTender")
            AddField("InhibitOverTendering", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "InhibitOverTendering")
            AddField("CIDTotal", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CIDTotal")
            AddField("AutoReceiptPrint", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "AutoReceiptPrint")
            AddField("PrintExtraWithSigStrip", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "PrintExtraWithSigStrip")
            ' The cached record's MediaType is compared with eNumMediaTypes values by CashMedia
            ' and FindMediaType.
            AddField("MediaType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MediaType")
            AddField("OtherCurrency", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "OtherCurrency")
            AddField("OtherCurrencyType", cFieldInfo.enumdbFieldType.StringField, 0, 5, False, "OtherCurrencyType")
            ' This is the column UpdateCurrencyData reads through DoubleValue before deciding
            ' whether to write. It is the only field given 6 and 14 as its size arguments.
            AddField("ExchRate", cFieldInfo.enumdbFieldType.NumericField, 6, 14, False, "ExchRate")
            AddField("CurrencySymbol", cFieldInfo.enumdbFieldType.nVarCharField, 0, 5, False, "CurrencySymbol")
            ' Set only by UpdateCurrencyData, and only when the rate actually changes.
            AddField("ExchUpdateDate", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, "ExchUpdateDate")
            AddField("ChangeMediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ChangeMediaNo")
            AddField("PrintOnBills", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "PrintOnBills")
            AddField("DontShowInCashDec", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "DontShowInCashDec")
            AddField("NoChangeGiven", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "NoChangeGiven")
            AddField("AllowZeroBalanceSale", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "AllowZeroBalanceSale")
            ' CashLiftCheckRequired tests the cached record's m_dDrawerLiftValue for a value above
            ' zero.
            AddField("DrawerLiftValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "DrawerLiftValue")
            AddField("EnforceCashDec", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "EnforceCashDec")
            AddField("PrePayMedia", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "PrePayMedia")
            AddField("OverTenderToTips", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "OverTenderToTips")
            AddField("ReceiptCopies", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReceiptCopies")
            AddField("MinTenderValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "MinTenderValue")
            AddField("Flags2", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Flags2")
            AddField("MaxTenderValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "MaxTenderValue")
            AddField("RoomChargeCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoomChargeCode")
            AddField("MediaRounding", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MediaRounding")
            AddField("LiveStoreMediaMapping", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LiveStoreMediaMapping")
            AddField("QtyFactor", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "QtyFactor")
            AddField("RefundType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RefundType")
            AddField("PromptGroup", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "PromptGroup")
            AddField("PromptTrackType", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "PromptTrackType")
            AddField("OverTenderingType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "OverTenderingType")
            AddField("MandatoryAdjustment", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MandatoryAdjustment")
        End If
        ' Single index on MediaNo, the same number used as the cache key and the report order.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()
            ' VB sizes an array by its upper bound, so arrFields(0) holds exactly one element, the
            ' single index column.
            Dim arrFields(0) As String
            arrFields(0) = "MediaNo"
            ' Registers index 1 over MediaNo alone.
            AddIndex(1, arrFields, False)
        End If
    End Sub


    ''' <summary>
    ''' Clears the items first, so calling this again rebuilds the list instead of appending to it.
    ''' One column is added, then two choices, each carrying its eNumMediaRounding value in
    ''' ItemData.
    ''' </summary>
    Public Sub InitMediaRoundingCombo(ByRef comMediaRounding As CustomControl.ComboBoxEx2)
        Dim pItem As CustomControl.ComboBoxExItem
        comMediaRounding.Items.Clear()
        comMediaRounding.AddCol(1, 500)


        ' NONE is added first, so it is the first entry in the list.
        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaRounding.NONE
        pItem(1) = "None"
        comMediaRounding.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaRounding.e10or05Rounding
        pItem(1) = "10 / 5 Rounding"
        comMediaRounding.Items.Add(pItem)

    End Sub

    ''' <summary>
    ''' Three choices, each carrying an enumOvertendering value in ItemData. Change is first and
    ''' Prompt Change Or Tips is last. The items are cleared first.
    ''' </summary>
    Public Sub InitOverTenderingCombo(ByRef comMediaType As CustomControl.ComboBoxEx2)
        Dim pItem As CustomControl.ComboBoxExItem
        comMediaType.Items.Clear()
        comMediaType.AddCol(1, 500)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.enumOvertendering.eChange
        pItem(1) = "Change"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.enumOvertendering.eTips
        pItem(1) = "Tips"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.enumOvertendering.ePromptChangeOrTips
        pItem(1) = "Prompt Change Or Tips"
        comMediaType.Items.Add(pItem)
    End Sub

    ''' <summary>
    ''' Three choices, each carrying an enumRefundUsage value in ItemData. Sale And Refund is listed
    ''' first.
    ''' </summary>
    Public Sub InitSaleTypesCombo(ByRef comMediaType As CustomControl.ComboBoxEx2)
        Dim pItem As CustomControl.ComboBoxExItem
        comMediaType.Items.Clear()
        comMediaType.AddCol(1, 500)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.enumRefundUsage.eSaleAndRefund
        pItem(1) = "Sale And Refund"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.enumRefundUsage.eSaleOnly
        pItem(1) = "Sale Only"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.enumRefundUsage.eRefundOnly
        pItem(1) = "Refund Only"
        comMediaType.Items.Add(pItem)
    End Sub

    ''' <summary>
    ''' ItemData carries the enum value, the text is what the user sees, and the order here is
    ''' the list order. The ComboBoxEx overload below keeps its own copy of this list. That copy
    ''' ends at APIORDER, without the last two entries here, so a new type has to be added to
    ''' each list where it should appear.
    ''' </summary>
    Public Sub InitMediaTypesCombo(ByRef comMediaType As CustomControl.ComboBoxEx2)
        ' A single item variable is reused. Each New gives a fresh object before it is filled and
        ' added, so no two entries share an item.
        Dim pItem As CustomControl.ComboBoxExItem
        comMediaType.Items.Clear()
        comMediaType.AddCol(1, 500)

        ' The first sixteen entries use literal captions, typed here.
        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.CASH
        pItem(1) = "Cash"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.CHEQUE
        pItem(1) = "Cheque"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.EFT
        pItem(1) = "EFT"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PELVIVIOLOYALTY
        pItem(1) = "PelviVio Loyalty"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.ROOMS
        pItem(1) = "Room"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PELVIVIOGIFTCARD
        pItem(1) = "PelviVio Gift Card"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.DEPOSIT
        pItem(1) = "Deposit"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.LEDGER
        pItem(1) = "Ledger"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.WASTAGE
        pItem(1) = "Wastage"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.LOYALTEK
        pItem(1) = "Loyaltek"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PLAYLINKUSEDEPOSIT
        pItem(1) = "PlayLink Deposit"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.GIVEXGIFTCARD
        pItem(1) = "Givex GiftCard"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.GIVEXLOYALTY
        pItem(1) = "Givex Loyalty"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.RENVADEXCASHLESS
        pItem(1) = "Renvadex Cashless"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.YOYO
        pItem(1) = "YOYO"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.TOGGLEGIFTCARD
        pItem(1) = "Toggle Gift Card"
        comMediaType.Items.Add(pItem)

        ' From here on, the caption comes from cMediaRec.TypeString, so any change to that text
        ' shows up in this list without an edit here.
        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.VOUCHERMULTIUSE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.VOUCHERMULTIUSE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.VOUCHERSINGLEUSE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.VOUCHERSINGLEUSE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.DIDIXGIFTCARD
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.DIDIXGIFTCARD)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PEPPERCHECKINPAYMENT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.PEPPERCHECKINPAYMENT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PEPPERMANUALCHECKIN
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.PEPPERMANUALCHECKIN)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PEPPERQRPAYMENT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.PEPPERQRPAYMENT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.MYCHECK
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.MYCHECK)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PAYDIANTQRCODE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.PAYDIANTQRCODE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.ZAPPERQRCODE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.ZAPPERQRCODE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.TESCOCLUBCARD
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.TESCOCLUBCARD)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.COMOLOYALTY
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.COMOLOYALTY)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.COMOGIFTCARD
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.COMOGIFTCARD)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.FIVELOYALTYPAYMENT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.FIVELOYALTYPAYMENT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.FIVELOYALTYREDEEMPOINTS
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.FIVELOYALTYREDEEMPOINTS)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.EMPLOYEEPOINTS
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.EMPLOYEEPOINTS)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.EMPLOYEECASH
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.EMPLOYEECASH)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.EAGLEEYEGIFT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.EAGLEEYEGIFT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.NONINTEGRATEDEFT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.NONINTEGRATEDEFT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.SODA
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.SODA)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.ICOUPON
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.ICOUPON)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.LOKE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.LOKE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.ATREEMOLOYALTY
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.ATREEMOLOYALTY)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.VIVA
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.VIVA)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.NEONCOMP
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.NEONCOMP)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.NEONMANAGERSCOMP
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.NEONMANAGERSCOMP)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.NEONLOYALTY
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.NEONLOYALTY)
        comMediaType.Items.Add(pItem)


        ' APIORDER is the last entry that both InitMediaTypesCombo overloads share.
        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.APIORDER
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.APIORDER)
        comMediaType.Items.Add(pItem)

        ' This entry and the next one appear only in this overload's list.
        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.GAMMAGIFTCARD
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.GAMMAGIFTCARD)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.GUESTVOUCHER
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.GUESTVOUCHER)
        comMediaType.Items.Add(pItem)

    End Sub

    ''' <summary>
    ''' Same items and order as the ComboBoxEx2 overload, up to APIORDER.
    ''' </summary>
    Public Sub InitMediaTypesCombo(ByRef comMediaType As CustomControl.ComboBoxEx)
        ' ComboBoxEx takes the same ComboBoxExItem type as ComboBoxEx2, so the items are built the
        ' same way.
        Dim pItem As CustomControl.ComboBoxExItem
        comMediaType.Items.Clear()
        comMediaType.AddCol(1, 500)

        ' The literal captions here must match the ComboBoxEx2 overload by hand. The TypeString
        ' entries further down stay in step with it automatically.
        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.CASH
        pItem(1) = "Cash"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.CHEQUE
        pItem(1) = "Cheque"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.EFT
        pItem(1) = "EFT"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PELVIVIOLOYALTY
        pItem(1) = "PelviVio Loyalty"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.ROOMS
        pItem(1) = "Room"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PELVIVIOGIFTCARD
        pItem(1) = "PelviVio Gift Card"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.DEPOSIT
        pItem(1) = "Deposit"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.LEDGER
        pItem(1) = "Ledger"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.WASTAGE
        pItem(1) = "Wastage"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.LOYALTEK
        pItem(1) = "Loyaltek"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PLAYLINKUSEDEPOSIT
        pItem(1) = "PlayLink Deposit"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.GIVEXGIFTCARD
        pItem(1) = "Givex GiftCard"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.GIVEXLOYALTY
        pItem(1) = "Givex Loyalty"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.RENVADEXCASHLESS
        pItem(1) = "Renvadex Cashless"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.YOYO
        pItem(1) = "YOYO"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.TOGGLEGIFTCARD
        pItem(1) = "Toggle Gift Card"
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.VOUCHERMULTIUSE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.VOUCHERMULTIUSE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.VOUCHERSINGLEUSE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.VOUCHERSINGLEUSE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.DIDIXGIFTCARD
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.DIDIXGIFTCARD)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PEPPERCHECKINPAYMENT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.PEPPERCHECKINPAYMENT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PEPPERMANUALCHECKIN
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.PEPPERMANUALCHECKIN)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PEPPERQRPAYMENT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.PEPPERQRPAYMENT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.MYCHECK
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.MYCHECK)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.PAYDIANTQRCODE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.PAYDIANTQRCODE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.ZAPPERQRCODE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.ZAPPERQRCODE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.TESCOCLUBCARD
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.TESCOCLUBCARD)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.COMOLOYALTY
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.COMOLOYALTY)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.COMOGIFTCARD
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.COMOGIFTCARD)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.FIVELOYALTYPAYMENT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.FIVELOYALTYPAYMENT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.FIVELOYALTYREDEEMPOINTS
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.FIVELOYALTYREDEEMPOINTS)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.EMPLOYEEPOINTS
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.EMPLOYEEPOINTS)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.EMPLOYEECASH
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.EMPLOYEECASH)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.EAGLEEYEGIFT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.EAGLEEYEGIFT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.NONINTEGRATEDEFT
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.NONINTEGRATEDEFT)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.SODA
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.SODA)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.ICOUPON
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.ICOUPON)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.LOKE
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.LOKE)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.ATREEMOLOYALTY
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.ATREEMOLOYALTY)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.VIVA
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.VIVA)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.NEONCOMP
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.NEONCOMP)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.NEONMANAGERSCOMP
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.NEONMANAGERSCOMP)
        comMediaType.Items.Add(pItem)

        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.NEONLOYALTY
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.NEONLOYALTY)
        comMediaType.Items.Add(pItem)


        ' This is the final entry for the ComboBoxEx control, so any type added after APIORDER in
        ' the other overload is not offered here.
        pItem = New CustomControl.ComboBoxExItem
        pItem.ItemData = cMediaRec.eNumMediaTypes.APIORDER
        pItem(1) = cMediaRec.TypeString(cMediaRec.eNumMediaTypes.APIORDER)
        comMediaType.Items.Add(pItem)
    End Sub

    ''' <summary>
    ''' Only flag set 2 has descriptions. For any other number, the control is left with its
    ''' descriptions cleared.
    ''' </summary>
    Public Sub InitFlagDescriptions(ByVal iFlagNo As Byte, ByVal objControl As CustomControl.FlagsControl)
        ' Clearing first means a control that was showing set 2 loses those labels when it is
        ' reused for any other number.
        objControl.ClearFlagDescriptions()
        Select Case iFlagNo
            Case 2
                ' Labels run from 1 to 13 with no gaps. Any flag position above 13 keeps the
                ' cleared state.
                objControl.FlagText(1) = "No Loyalty Points"
                objControl.FlagText(2) = "No VAT Number On Receipt"
                ' Position 3 still gets a label, which keeps positions 4 to 13 aligned with their
                ' bits.
                objControl.FlagText(3) = "NOT USED"
                objControl.FlagText(4) = "No Eft Device Selection"
                objControl.FlagText(5) = "No Move On Split Bill"
                objControl.FlagText(6) = "Web Ordering Payment Media"
                objControl.FlagText(7) = "Not Allowed With Deposit Received"
                objControl.FlagText(8) = "Not Allowed With Ledger Settlement"
                objControl.FlagText(9) = "Dont Show In Cash Lift"
                objControl.FlagText(10) = "Auto Populate Cash Declaration"
                objControl.FlagText(11) = "Zero Balance Only"
                objControl.FlagText(12) = "Prohibit Cash Drawer"
                objControl.FlagText(13) = "Remove ALL adjustments prior to settlement"
        End Select


    End Sub

    ''' <summary>
    ''' Returns True without output when there is no view. Also returns True when the table
    ''' cannot be opened, in which case only the headings are printed.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        Dim szLines() As String
        ' Checked before anything else, so a missing view never opens the table.
        If objReportView Is Nothing Then Return True
        ' One record object is reused, and InitFromDatabase refills it for each row.
        Dim objRec As cMediaRec = New cMediaRec

        ' One underline flag for each of the three report columns.
        Dim bLines(2) As Boolean
        ' All three flags are True, so AddUnderLine underlines every heading column.
        bLines(0) = True
        bLines(1) = True
        bLines(2) = True

        ' One element holds the title row, which uses a single column.
        ReDim szLines(0)
        objReportView.ClearCols()
        ' The title uses one left-aligned column, in the report font taken from the global
        ' options.
        objReportView.ColInfo(1) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)

        ' With TableName set to "Medias", the title reads "Medias Program".
        szLines(0) = TableName & " Program"
        ' The title is printed at size 12 in bold. The two line-type values are added together to
        ' give this line both behaviours.
        objReportView.AddLine(szLines, , 12, FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterNewLine + CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterFlushColumns)
        ' A blank size-8 line with ePrinterEndTable closes the title block before the columns are
        ' redefined.
        objReportView.AddLine(, , 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterEndTable + CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterFlushColumns)

        ' The column set is rebuilt for the three-column body. Number and description are
        ' left-aligned, and the type column is right-aligned.
        objReportView.ClearCols()
        objReportView.ColInfo(1) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)
        objReportView.ColInfo(2) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName)
        objReportView.ColInfo(3) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName)

        ' ReDim resizes the array to three elements for the heading row. The title text is
        ' discarded.
        ReDim szLines(2)
        szLines(0) = "No."
        szLines(1) = "Description"
        szLines(2) = "Type"
        ' Headings are bold. AddUnderLine then draws the rule under each heading.
        objReportView.AddLine(szLines, , , FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterEndTable + CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterFlushColumns)
        objReportView.AddUnderLine(bLines, , , FontStyle.Bold)

        ' Unlike the list and combo loaders, this query has no MediaNo > 0 condition, so rows
        ' numbered 0 or below are printed too, in ascending order.
        If Open("Select * From " & TableName & " Order By MediaNo", True) Then
            While Not EOF
                ' Copies the current row into the reused record before its values are read.
                objRec.InitFromDatabase(Me)
                ' A new array for each row means no added line shares its array with the next one,
                ' whatever AddLine does with it.
                ReDim szLines(2)
                ' m_lMediaNo is converted to text by the assignment. For example, 7 becomes "7".
                szLines(0) = objRec.m_lMediaNo
                szLines(1) = objRec.Description
                ' MediaType goes into the line as its numeric value, not as a type name.
                szLines(2) = objRec.MediaType
                ' Font size and style are left out here, so only the headings are bold.
                objReportView.AddLine(szLines, , , , , CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterEndTable + CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterFlushColumns)
                ' MoveNext comes last in the loop body. Without it, EOF never turns True and the
                ' loop repeats the same row.
                MoveNext()
            End While
            ' A closing blank line ends the body table.
            objReportView.AddLine(, , 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterEndTable + CustomControl.ReportViewLine.enumPrinterLineTypes.ePrinterFlushColumns)
            ' Runs only after the last row has been added.
            objReportView.autoCalcWidths()
        End If
        ' Runs whether or not Open succeeded.
        Close()
        ' The result does not depend on whether any rows were found.
        Return True
    End Function


    ''' <summary>
    ''' Shared by all cMedia instances, keyed by MediaNo as Long, with one cMediaRec per row.
    ''' Stays Nothing until the first load.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Rebuilds the shared cache from every row, including any with MediaNo 0 or below that the
    ''' list and combo loaders skip. The table is cleared rather than replaced. If Open fails,
    ''' the cache stays empty instead of Nothing, so the lazy loads elsewhere do not retry.
    ''' </summary>
    Public Overrides Sub Cache()
        ' The first call creates the table. Later calls empty the same table object.
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable()
        Else
            ' After Clear, UpdateCache finds no existing keys and creates new records. Any record
            ' a caller got before this reload keeps its old values and is no longer in the cache.
            m_Cache.Clear()
        End If
        ' Ascending MediaNo order only sets the order of insertion. The Hashtable does not keep
        ' it, which is why SortedCache exists.
        If Open("Select * from " & TableName & " Order By MediaNo", True) Then
            While Not EOF
                ' Adds the current row through the same path used for single-record updates, so
                ' the key is the MediaNo converted to Long.
                UpdateCache()
                MoveNext()
            End While
        End If
        ' Close runs even when Open fails.
        Close()
    End Sub

    ''' <summary>
    ''' True as soon as any cached tender has a DrawerLiftValue above zero. An empty cache gives
    ''' False. Reading GetCache also triggers the first load.
    ''' </summary>
    Public ReadOnly Property CashLiftCheckRequired() As Boolean
        Get

            ' Works on a copy from GetCache, so a Cache or UpdateCache call during the loop does
            ' not disturb the enumeration.
            Dim cache As Hashtable = Me.GetCache
            If Not cache Is Nothing Then
                Dim item As Object
                Dim kv As DictionaryEntry
                ' The Hashtable order is unspecified. That does not matter here, because any
                ' single match decides the result.
                Dim e As IDictionaryEnumerator = cache.GetEnumerator
                Dim i As cMediaRec
                While (e.MoveNext)
                    item = e.Current
                    ' Each Current value is a boxed DictionaryEntry. The assignment unboxes it so
                    ' that Value can be read.
                    kv = item
                    i = kv.Value
                    If Not i Is Nothing Then
                        ' Zero and negative values are ignored. For example, with lift values of
                        ' 0, 0 and 50 the result is True, and with 0, 0 and 0 it is False.
                        If i.m_dDrawerLiftValue > 0 Then
                            Return True
                        End If
                    End If
                End While
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Prefers the lowest-numbered CASH-type tender described as "cash" in any case. Another
    ''' CASH-type tender is used only when no such record exists, and then the lowest-numbered
    ''' one wins. Returns Nothing when the cache is empty or has no CASH type.
    ''' </summary>
    Public ReadOnly Property CashMedia() As cMediaRec
        Get
            Dim media As cMediaRec
            Dim kv As DictionaryEntry
            ' SortedCache returns the tenders in ascending MediaNo. Both passes below rely on that
            ' order to pick the lowest number.
            Dim sortedCacheList As SortedList = Me.SortedCache
            If Not sortedCacheList Is Nothing Then
                ' First pass: both the CASH type and the description have to match.
                For Each kv In sortedCacheList
                    media = kv.Value
                    If Not media Is Nothing Then
                        If media.MediaType = cMediaRec.eNumMediaTypes.CASH Then
                            ' ToLower makes "Cash" and "CASH" match. " cash" with a space, or
                            ' "Cash Sales", does not.
                            If media.Description.ToLower = "cash" Then
                                Return media
                            End If
                        End If
                    End If
                Next
                ' Second pass: runs only when the first pass found nothing. Example: tender 3 is
                ' "Notes" of type CASH and tender 5 is "Cash" of type CASH. The first pass returns
                ' 5. If tender 5 were renamed, the second pass would return 3.
                For Each kv In sortedCacheList
                    media = kv.Value
                    If Not media Is Nothing Then
                        If media.MediaType = cMediaRec.eNumMediaTypes.CASH Then
                            Return media
                        End If
                    End If
                Next
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Loads the cache if needed and returns the lowest-numbered tender of the given type, or
    ''' Nothing when there is none.
    ''' </summary>
    Public Function FindMediaType(ByVal eMediaType As cMediaRec.eNumMediaTypes) As cMediaRec
        ' The variables key and kv are both DictionaryEntry and play the same role in the two
        ' loops.
        Dim m As cMediaRec
        Dim key As DictionaryEntry
        Dim kv As DictionaryEntry

        ' An explicit first load. SortedCache would also load through GetCache, but this makes the
        ' load happen before the Nothing test below.
        If m_Cache Is Nothing Then
            Me.Cache()
        End If

        If Not m_Cache Is Nothing Then
            Dim e As IDictionaryEnumerator
            ' Ascending order means the first match found is the lowest MediaNo.
            Dim sortedCacheList As SortedList = Me.SortedCache
            If Not sortedCacheList Is Nothing Then
                ' For CASH, a tender whose description is "CASH" in any case is returned
                ' before its MediaType is looked at. The type search below runs only when no
                ' description matches. CashMedia prefers the same name but also requires the
                ' CASH type.
                If eMediaType = cMediaRec.eNumMediaTypes.CASH Then

                    ' A fresh enumerator is taken for each pass, because a used enumerator cannot
                    ' be rewound.
                    e = sortedCacheList.GetEnumerator
                    While (e.MoveNext)
                        kv = e.Current
                        m = kv.Value
                        If Not m Is Nothing Then
                            ' Example: tender 2 is described "cash" but its type is EFT.
                            ' FindMediaType(CASH) returns tender 2, while CashMedia skips it
                            ' because the type does not match.
                            If m.Description.ToUpper = "CASH" Then
                                Return m
                            End If
                        End If
                    End While
                End If
                ' General pass, also used for CASH when no description matched. Example: types EFT
                ' on 4 and 9 give tender 4.
                e = sortedCacheList.GetEnumerator
                While (e.MoveNext)
                    key = e.Current
                    m = key.Value
                    If Not m Is Nothing Then
                        ' Compares the record's MediaType with the requested enum value, so the
                        ' first equal value in MediaNo order wins.
                        If m.MediaType = eMediaType Then
                            Return m
                        End If
                    End If
                End While
            End If
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a shallow copy of the table, so it can be enumerated while Cache or UpdateCache
    ''' change the shared one. The cMediaRec objects are the same instances, so changing a
    ''' returned record changes the cached one. Loads the cache on first use.
    ''' </summary>
    Public ReadOnly Property GetCache() As Hashtable
        Get
            ' A failed Open still leaves an empty table after Cache, so the Else branch is reached
            ' only if Cache did not run to completion.
            If m_Cache Is Nothing Then
                Cache()
            End If
            If Not m_Cache Is Nothing Then
                ' Hashtable.Clone returns Object, and it is converted to Hashtable on return. The
                ' copy shares the same key and record objects.
                Return m_Cache.Clone
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Cache keys are boxed Long values of MediaNo. Because the parameter is Long, an Integer
    ''' argument is widened before the lookup, while a boxed Integer used directly on m_Cache
    ''' would never match a Long key. Loads the cache on first use and returns Nothing when the
    ''' number is not cached.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cMediaRec
        ' Loads the cache on first use, so a lookup before any load reads the whole table once.
        If m_Cache Is Nothing Then
            Cache()
        End If
        ' Example: FindCache(5) looks up the boxed Long 5, which is the form UpdateCache stores,
        ' so it finds the entry for MediaNo 5.
        If m_Cache.ContainsKey(lOffset) Then
            ' The stored value comes back as Object and is converted to cMediaRec on return.
            Return m_Cache.Item(lOffset)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty or Nothing key is ignored. The string is converted to Long to match the keys
    ''' written by UpdateCache, and a non-numeric key raises InvalidCastException.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(szKey As String)
        ' Each guard returns silently. A Nothing key, an empty key or a cache never loaded all
        ' leave things unchanged.
        If Not szKey Is Nothing Then
            If szKey.Length > 0 Then
                ' Removal never triggers a load. An unloaded cache is left as Nothing.
                If Not m_Cache Is Nothing Then
                    Dim lKey As Long
                    ' The implicit conversion turns "12" into 12, giving the same boxed Long form
                    ' that UpdateCache uses as the key.
                    lKey = szKey
                    ' Removing a missing key is skipped, so removing the same number twice is
                    ' harmless.
                    If m_Cache.Contains(lKey) Then
                        m_Cache.Remove(lKey)
                    End If
                End If
            End If
        End If
    End Sub

#Region "Update new rec to cache"
    ''' <summary>
    ''' Must stay the MediaNo text, because RemoveCacheRec converts this value back into the
    ''' Long cache key.
    ''' </summary>
    Public ReadOnly Overrides Property CacheKey() As String
        Get
            ' The field value is converted to String on return. For example, MediaNo 12 gives
            ' "12".
            Return Me.Fields("MediaNo")
        End Get
    End Property

    ''' <summary>
    ''' Adds or refreshes the cache entry for the current row. An existing record is reloaded in
    ''' place rather than replaced, so references handed out earlier, including through GetCache
    ''' copies, see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKey As Long
        ' The field is converted to Long here, and that boxed Long becomes the key. Any later
        ' lookup must use a Long to match it.
        lKey = Me.Fields("MediaNo")
        Dim objRec As cMediaRec
        ' Creating the table here lets UpdateCache run before any full load. After that, m_Cache
        ' is no longer Nothing, so FindCache, GetCache and FindMediaType skip the full Cache load
        ' and see only the rows added this way until Cache is called.
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If Not m_Cache Is Nothing Then

            ' For a known number, the existing record object is refilled in place.
            If m_Cache.ContainsKey(lKey) Then
                objRec = m_Cache.Item(lKey)
            Else
                objRec = New cMediaRec()
                ' A new number gets a fresh record, stored under its key before InitFromDatabase
                ' fills it.
                m_Cache.Add(lKey, objRec)
            End If
            ' Reads the current row of this recordset, so the caller must be positioned on the row
            ' to cache.
            objRec.InitFromDatabase(Me)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The view is cleared even if Open then fails. Columns are addressed as (column, 1). Column 1
    ''' holds MediaNo and column 2 holds Description.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, szFilterField As String, szFilter As String, szAppPath As String)
        Dim m_Item As CustomControl.RoundedListview.RoundedListViewItem
        objView.ClearItems()
        ' A non-empty filter is joined with " AND", so MakeFilter's text has to carry its own
        ' Where. An empty filter gets " Where" here. With no filter the SQL is "SELECT
        ' MediaNo,Description FROM Medias Where MediaNo > 0 ORDER BY MediaNo".
        Dim szFilterString As String = MakeFilter(szFilterField, szFilter)
        Dim szOrderBy As String = "MediaNo"
        If Me.Open("SELECT MediaNo,Description FROM " & Me.TableName & szFilterString & If(szFilterString.Length > 0, " AND", " Where") & " MediaNo > 0 ORDER BY " & szOrderBy, True) Then
            While Not EOF
                ' Repeats the query's MediaNo > 0 test row by row. szOrderBy is reused as the
                ' column name.
                If Me.Fields(szOrderBy) > 0 Then
                    m_Item = New CustomControl.RoundedListview.RoundedListViewItem
                    m_Item(1, 1) = Me.Fields(szOrderBy)
                    m_Item(2, 1) = Me.Fields("Description")
                    ' ItemData holds the MediaNo, so a selected item maps back to the tender
                    ' number.
                    m_Item.ItemData = Me.Fields(szOrderBy)
                    objView.AddItem(m_Item)
                End If
                Me.MoveNext()
            End While
            ' Close is inside the If, so it runs only after a successful Open.
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Each row's Text and Tag both hold MediaNo. Description becomes the first sub-item.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView)
        Dim objNewItem As ListViewItem

        ' BeginUpdate and EndUpdate stop the view redrawing for each added row. EndUpdate runs
        ' even when Open fails. Tag holds MediaNo for later lookups.
        objView.BeginUpdate()
        objView.Items.Clear()
        ' Sets the inherited OrderBy to MediaNo. The query below also states its own ORDER BY.
        OrderBy = "MediaNo"

        If Me.Open("SELECT MediaNo,Description FROM " & TableName & " Where MediaNo > 0 ORDER BY MediaNo", True) Then
            While Not EOF
                objNewItem = New ListViewItem
                objNewItem.Text = Fields("MediaNo")
                objNewItem.Tag = Fields("MediaNo")
                ' ToString is applied before the value is added as a sub-item.
                objNewItem.SubItems.Add(Fields("Description").ToString)
                objView.Items.Add(objNewItem)
                MoveNext()
            End While
            Close()
        End If
        objView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Always returns True, even when the table cannot be opened and the list stays empty.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        ' The list is cleared even if Open fails.
        Dim objItem As CustomControl.ListBoxEx.ListBoxExItem

        objView.Items.Clear()
        ' This is the only loader here that passes False as Open's second argument. The others
        ' pass True.
        If Me.Open("SELECT MediaNo,Description FROM " & Me.TableName & " Where MediaNo > 0 ORDER BY MediaNo", False) Then
            While Not EOF
                ' Repeats the query's MediaNo > 0 test for each row before an item is built.
                If Fields("MediaNo") > 0 Then
                    objItem = New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = Fields("MediaNo")
                    objItem(2, 1) = Fields("Description")
                    ' ItemData holds the MediaNo, the same value shown in column 1.
                    objItem.ItemData = Fields("MediaNo")
                    objView.Items.Add(objItem)
                End If
                MoveNext()
            End While
            Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' BeginUpdate and EndUpdate wrap the whole rebuild. EndUpdate is reached even when Open fails.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, Optional ByVal szNoneText As String = "")
        Dim objItem As CustomControl.ComboBoxExItem

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        ' Column widths come from sample text. Six digits and forty characters match the
        ' lengths given to MediaNo and Description in the field list.
        objCombo.AddColFromChars(1, "999999")
        objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")

        ' The optional none entry uses 0, which the query below excludes, so it cannot clash
        ' with a real tender.
        If szNoneText <> "" Then
            ' The none entry is placed before any tender, so it is always first when present.
            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If


        ' Same query as the list loaders: positive numbers only, in ascending order.
        If Me.Open("SELECT MediaNo,Description FROM " & Me.TableName & " Where MediaNo > 0 ORDER BY MediaNo", True) Then
            While Not EOF
                objItem = New CustomControl.ComboBoxExItem
                objItem(1) = Fields("MediaNo")
                objItem(2) = Fields("Description")
                ' ItemData is the MediaNo, which callers can pass to FindCache.
                objItem.ItemData = Fields("MediaNo")
                objCombo.Items.Add(objItem)
                MoveNext()
            End While
        End If
        ' Close sits outside the If, so it runs whether or not Open succeeded.
        Close()
        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Copies the cache into a SortedList so callers walk tenders in ascending MediaNo. The
    ''' keys are Long, so the order is numeric: 2 comes before 10, not after it as text would
    ''' sort. Returns Nothing, not an empty list, when the cache holds no entries, which is why
    ''' every caller tests for Nothing.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            ' Built from a GetCache copy, so the list can be read while the shared table changes.
            Dim kv As DictionaryEntry
            Dim slRtn As SortedList = Nothing
            Dim cache As Hashtable = Me.GetCache
            If Not cache Is Nothing Then
                Dim item As Object
                Dim e As IDictionaryEnumerator = cache.GetEnumerator
                While (e.MoveNext)
                    item = e.Current
                    kv = item
                    ' The list is created on the first entry only, which makes an empty cache come
                    ' back as Nothing.
                    If slRtn Is Nothing Then
                        slRtn = New SortedList()
                    End If
                    ' All keys are Long and unique in the Hashtable, so SortedList.Add meets no
                    ' duplicates and compares the keys numerically.
                    slRtn.Add(kv.Key, kv.Value)
                End While
            End If
            Return slRtn
        End Get
    End Property

    ''' <summary>
    ''' Builds items from the cache, not the table, and appends to objCombo without clearing it.
    ''' The database-backed overloads filter on MediaNo &gt; 0, but this one does not. Any
    ''' cached row numbered 0 or below therefore appears next to the optional none entry, which
    ''' also uses 0.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ArrayList, Optional ByVal szNoneText As String = "")
        ' The ArrayList may already hold items. This method only appends.
        Dim m As cMediaRec
        Dim objItem As CustomControl.ComboBoxExItem

        If szNoneText <> "" Then
            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Add(objItem)
        End If

        ' SortedCache loads the cache on first use and gives ascending MediaNo, so the appended
        ' items are in number order.
        Dim slist As SortedList = Me.SortedCache
        If Not slist Is Nothing Then
            Dim kv As DictionaryEntry
            Dim e As IDictionaryEnumerator = slist.GetEnumerator
            While (e.MoveNext)
                kv = e.Current
                m = kv.Value
                objItem = New CustomControl.ComboBoxExItem
                ' Caption and ItemData both take the record's m_lMediaNo, matching the
                ' table-backed overloads.
                objItem(1) = m.m_lMediaNo
                objItem(2) = m.Description
                objItem.ItemData = m.m_lMediaNo
                objCombo.Add(objItem)
            End While
        End If

    End Sub
    ''' <summary>
    ''' ItemData holds the eLiveStoreMedias value. None is added first so it heads the list.
    ''' </summary>
    Public Sub InitLiveStoreMediaCombo(ByRef objCombo As CustomControl.ComboBoxEx2)
        ' One text column is sized from forty sample characters. The list is fixed and does not
        ' read the table or the cache.
        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddColFromChars(1, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "None"
        ' eNone comes first, so the default first entry means no mapping.
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eNone
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Visa"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eVisa
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "American Express"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eAmex
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Mastercard"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eMasterCard
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Other Payment Card"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eOtherPaymentCard
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Bank Transfer"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eBankTransfer
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Luncheon Voucher"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eLuncheonVoucher
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Gift Voucher"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eGiftVoucher
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Other Voucher"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eOtherVoucher
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Cash"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eCash
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Cheque"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eCheque
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Foreign Currency"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eForeignCurrency
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Promotion"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.ePromotion
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Discount"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eDiscount
        objCombo.Items.Add(objItem)
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Unpaid"
        objItem.ItemData = cMediaRec.eLiveStoreMedias.eUnpaid
        objCombo.Items.Add(objItem)
        ' Ends the update opened at the start, after all fifteen entries have been added.
        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Same rules as the ComboBoxEx overload: an optional none entry with 0, then tenders with
    ''' MediaNo above zero read from the table, not the cache.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx2, Optional ByVal szNoneText As String = "")
        ' Shares its query and none-entry handling with the ComboBoxEx overload, so a change to
        ' one should be made in both.
        Dim objItem As CustomControl.ComboBoxExItem

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddColFromChars(1, "999999")
        objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")

        If szNoneText <> "" Then
            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        ' Only positive numbers are listed, so the none entry's 0 never matches a listed tender.
        If Me.Open("SELECT MediaNo,Description FROM " & Me.TableName & " Where MediaNo > 0 ORDER BY MediaNo", True) Then
            While Not EOF
                objItem = New CustomControl.ComboBoxExItem
                objItem(1) = Fields("MediaNo")
                objItem(2) = Fields("Description")
                objItem.ItemData = Fields("MediaNo")
                objCombo.Items.Add(objItem)
                MoveNext()
            End While
        End If
        ' Close runs even if Open failed, and EndUpdate then ends the update started above.
        Close()
        objCombo.EndUpdate()
    End Sub


End Class
