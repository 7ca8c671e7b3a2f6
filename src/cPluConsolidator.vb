''' <summary>
''' Folds a stream of sold transaction lines into consolidated records, so that the same main item
''' sold with the same condiments becomes one record with summed quantity and values. Callers feed
''' lines through a ProcessItem overload. PLU lines wait in m_arrPluTestRecords until a
''' non-condiment line arrives; that line closes the previous main item and its trailing condiments
''' through CompletePLURecords, while other line types from the cTransItem overload are completed at
''' once by CompleteOtherRecords. Completion groups the buffer by printer group, builds a composite
''' key from the main item's key and its condiments' keys, then merges into or adds to
''' m_arrPluMainRecords. CompleteItemBasket must be called after the last line so the final buffered
''' item is counted before Items, SortedItems or OrderedItems are read.
''' </summary>
Public Class cPluConsolidator
    Implements IComparer

#Region "Private Member Vars"
    ''' <summary>
    ''' Holds the current main item and the condiments that follow it. Every ProcessItem overload
    ''' adds PLU lines here, and the list is emptied only at the end of CompletePLURecords.
    ''' </summary>
    Private m_arrPluTestRecords As New ArrayList
    ''' <summary>
    ''' Filled only by the cTransItem overload for non-PLU lines. Each such line is completed right
    ''' after it is added, so this list holds at most that one line when it is completed.
    ''' </summary>
    Private m_arrOtherTestRecords As New ArrayList
    ''' <summary>
    ''' Sequence number stamped on records built by the cTransItem overload. The other overloads use
    ''' a constructor that leaves LineNo at 0, so eLineSeq ordering only separates lines fed in as
    ''' cTransItem objects.
    ''' </summary>
    Private m_iLineNo As Integer = 0
    ''' <summary>
    ''' Read by Compare. The constructor does not set it, so it starts at ePLUNO, the enum's zero
    ''' value.
    ''' </summary>
    Private m_eSortOrder As eSortOrder
    ''' <summary>
    ''' When True, the ProcessItem overload without sale metadata merges an incoming line into a
    ''' buffered line with an equal ConsolidateCondimentKey before the buffer is completed.
    ''' </summary>
    Private m_bConsolidateCondiments As Boolean
    ''' <summary>
    ''' Passed to GetKey. When False every key is a fresh GUID, so no two lines ever share a
    ''' consolidated record.
    ''' </summary>
    Private m_bConsolidate As Boolean
    ''' <summary>
    ''' True splits the buffered lines by their own printer group before keying. False puts every
    ''' line into one group stored under key 0.
    ''' </summary>
    Private m_bUsePrintGroups As Boolean
    ''' <summary>
    ''' When a repeated combination merges, True also adds each condiment's quantity to the stored
    ''' condiment. False leaves stored condiment quantities as first seen, while their values are
    ''' still summed.
    ''' </summary>
    Private m_bCondimentsAddQty As Boolean
    ''' <summary>
    ''' Consolidated results keyed by the composite key string. This class only adds to it and never
    ''' clears it, so results build up across every completed basket for the life of the instance.
    ''' </summary>
    Private m_arrPluMainRecords As New cCollection
    ''' <summary>
    ''' Appends the description and alternate description to every key, so lines that differ only in
    ''' text stay apart.
    ''' </summary>
    Private m_bIncDescriptionInKey As Boolean = False
    ''' <summary>
    ''' Appends the seat number to every key, so the same item sold to different seats stays in
    ''' separate records.
    ''' </summary>
    Private m_bIncludeSeatNoForKey As Boolean = False
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Stores the six options only. SortedItems and OrderedItems call this constructor with the
    ''' current options to create a separate instance that serves purely as a comparer.
    ''' </summary>
    Public Sub New(ByVal bIncludeDescriptionForKey As Boolean, ByVal bIncludeSeatNoForKey As Boolean, ByVal bUsePrintGroups As Boolean, ByVal bCondimentsAddQty As Boolean, ByVal bConsolidateCondiments As Boolean, ByVal bConsolidate As Boolean)
        m_bIncDescriptionInKey = bIncludeDescriptionForKey
        m_bIncludeSeatNoForKey = bIncludeSeatNoForKey
        m_bUsePrintGroups = bUsePrintGroups
        m_bCondimentsAddQty = bCondimentsAddQty
        m_bConsolidateCondiments = bConsolidateCondiments
        m_bConsolidate = bConsolidate
    End Sub
#End Region

#Region "Public Classes"

    ''' <summary>
    ''' One consolidated result: the first main item seen for a composite key, the condiments stored
    ''' with it, and running totals summed over every later occurrence of the same combination.
    ''' </summary>
    Public Class cPluConsolidatedRec

#Region "Private Member Vars"
        ''' <summary>
        ''' Holds the main item as well as its condiments, because CompletePLURecords passes every
        ''' line of the group to AddItem. Readers therefore filter on IsMainPlu.
        ''' </summary>
        Private m_arrItems As New ArrayList
        ''' <summary>
        ''' Set from the main item when the record is created and increased by the main item's
        ''' quantity on each merge. Condiment quantities are kept on the condiment records, not
        ''' here.
        ''' </summary>
        Private m_lQty As Long = 0
        Private m_dValue As Double = 0.0R
        ''' <summary>
        ''' Accumulated from the main item's CompValue only, in the same way as the quantity.
        ''' </summary>
        Private m_dCompValue As Double = 0.0R
        Private m_dTotalValueExcludingComps As Double = 0.0R
        ''' <summary>
        ''' The first main item for this key. Later occurrences add their numbers to this record,
        ''' but the records themselves are not stored.
        ''' </summary>
        Private m_objMainPlu As cPluConsolidator.cPluRec
        ''' <summary>
        ''' The composite key under which this record is held in m_arrPluMainRecords: the main
        ''' item's key, then each condiment key, each one followed by a colon.
        ''' </summary>
        Private m_szKeyUsed As String
        ''' <summary>
        ''' Copied from the main item when the record is built. A merged record therefore keeps the
        ''' position of its first occurrence, which OrderedItems sorts on.
        ''' </summary>
        Private m_iLineNo As Integer = 0
        ''' <summary>
        ''' Copied once at creation and never summed. When consolidating, weight is part of the key,
        ''' so every line merged here has the same weight.
        ''' </summary>
        Private m_dPluWeight As Double = 0.0R
#End Region

#Region "Public Properties"

        Public ReadOnly Property KeyUsed() As String
            Get
                If m_szKeyUsed Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szKeyUsed
                End If
            End Get
        End Property

        Public ReadOnly Property LineNo() As Integer
            Get
                Return m_iLineNo
            End Get
        End Property

        ''' <summary>
        ''' Returns the object stored from the first main item's cloned transaction line. Merges add
        ''' quantity, TotalValueIgnoreComps and CompValue into it, so it carries running totals.
        ''' Records fed through the overloads that take plain values never get one, so this returns
        ''' Nothing for them.
        ''' </summary>
        Public ReadOnly Property TransItem() As cTransItem
            Get
                If Not m_objMainPlu Is Nothing Then
                    Return m_objMainPlu.TransactionItem
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property MainPlu() As cPluRec
            Get
                Return m_objMainPlu
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from a Long property yields 0, so a record without a main item sorts
        ''' as PLU number 0.
        ''' </summary>
        Public ReadOnly Property MainPluNo() As Long
            Get
                If Not m_objMainPlu Is Nothing Then
                    Return m_objMainPlu.PluNo
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Builds a new list on every read. Adding to or removing from the returned list does not
        ''' change the record, but the condiment objects in it are the stored ones.
        ''' </summary>
        Public ReadOnly Property CondimentPlus() As ArrayList
            Get
                Dim arrReturn As New ArrayList
                For Each objPluRec As cPluConsolidator.cPluRec In m_arrItems
                    If objPluRec.IsMainPlu = False Then
                        arrReturn.Add(objPluRec)
                    End If
                Next
                Return arrReturn
            End Get
        End Property

        ''' <summary>
        ''' Example: a burger with one cheese is completed twice with CondimentsAddQty True, so the
        ''' record quantity is 2 and the cheese quantity is 2, and this returns True. With
        ''' CondimentsAddQty False the cheese stays at 1 and this returns False. It also returns
        ''' True when there are no condiments.
        ''' </summary>
        Public ReadOnly Property CondQtyMatch() As Boolean
            Get
                For Each objPluRec As cPluConsolidator.cPluRec In m_arrItems
                    If objPluRec.IsMainPlu = False Then
                        If Me.Quantity <> objPluRec.Quantity Then
                            Return False
                        End If
                    End If
                Next
                Return True
            End Get
        End Property

        Public ReadOnly Property MainPluDescription() As String
            Get
                If Not m_objMainPlu Is Nothing Then
                    Return m_objMainPlu.Description
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Records built by the cTransItem overload, or by the overloads that pass 0 for interval,
        ''' report 0 here even when a main item exists.
        ''' </summary>
        Public ReadOnly Property MainInterValNo() As Long
            Get
                If Not m_objMainPlu Is Nothing Then
                    Return m_objMainPlu.InterValNo
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' Only the short ProcessItem overload passes a real sales group through, so other records
        ''' report 0.
        ''' </summary>
        Public ReadOnly Property MainSalesGroup() As Long
            Get
                If Not m_objMainPlu Is Nothing Then
                    Return m_objMainPlu.SalesGroup
                Else
                    Return 0
                End If
            End Get
        End Property

        Public Property Quantity() As Long
            Get
                Return m_lQty
            End Get
            Set(ByVal Value As Long)
                m_lQty = Value
            End Set
        End Property

        Public Property PluWeight() As Double
            Get
                Return m_dPluWeight
            End Get
            Set(ByVal Value As Double)
                m_dPluWeight = Value
            End Set
        End Property

        ''' <summary>
        ''' Sum of the main item's Value, which the cTransItem overload fills from the line's
        ''' TotalValue.
        ''' </summary>
        Public Property Value() As Double
            Get
                Return m_dValue
            End Get
            Set(ByVal Value As Double)
                m_dValue = Value
            End Set
        End Property

        Public Property CompValue() As Double
            Get
                Return m_dCompValue
            End Get
            Set(ByVal Value As Double)
                m_dCompValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Summed from the main item's TotalValueIgnoreComps. It is tracked separately from Value
        ''' and CompValue.
        ''' </summary>
        Public Property TotalValueExcludingComps() As Double
            Get
                Return m_dTotalValueExcludingComps
            End Get
            Set(ByVal Value As Double)
                m_dTotalValueExcludingComps = Value
            End Set
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Appends without any duplicate check. It is used only while a record is first being
        ''' built, once for each line of the group.
        ''' </summary>
        Public Sub AddItem(ByVal objPluRec As cPluRec)
            Me.m_arrItems.Add(objPluRec)
        End Sub

        ''' <summary>
        ''' Merges a condiment from a repeated combination into the stored condiment with the same
        ''' KeyUsed. CompletePLURecords sets KeyUsed on every line before calling this. Values are
        ''' always summed; quantity is summed only when bCondimentsAddQty is True. The three
        ''' key-option parameters are not read here.
        ''' </summary>
        Public Sub AddUpdateCondimentItem(ByVal objPluRec As cPluRec, ByVal m_bIncDescriptionInKey As Boolean, ByVal m_bIncludeSeatNoForKey As Boolean, ByVal m_bConsolidate As Boolean, ByVal bCondimentsAddQty As Boolean)
            Dim objTestPlu As cPluRec
            Dim szKey As String = objPluRec.KeyUsed
            For Each objTestPlu In Me.m_arrItems
                Dim szTestKey As String = objTestPlu.KeyUsed
                If szKey = szTestKey Then
                    ' With this off, a repeated combination leaves the stored condiment's quantity
                    ' at its first value.
                    If bCondimentsAddQty = True Then
                        objTestPlu.Quantity += objPluRec.Quantity
                        ' Only records from the cTransItem overload carry a transaction item, so
                        ' the running quantity is mirrored onto it only when one exists.
                        If objTestPlu.TransactionItem IsNot Nothing Then
                            objTestPlu.TransactionItem.Quantity += objPluRec.Quantity
                        End If
                    End If
                    ' Values are summed whatever the quantity setting, so a stored condiment
                    ' always holds the total value of every occurrence.
                    objTestPlu.Value += objPluRec.Value
                    objTestPlu.TotalValueIgnoreComps += objPluRec.TotalValueIgnoreComps
                    objTestPlu.CompValue += objPluRec.CompValue
                    If Not objTestPlu.TransactionItem Is Nothing Then
                        objTestPlu.TransactionItem.TotalValueIgnoreComps += objPluRec.TotalValueIgnoreComps
                        objTestPlu.TransactionItem.CompValue += objPluRec.CompValue
                    End If
                    ' Stops at the first match, so at most one stored condiment is updated. When a
                    ' combination holds two condiments with the same key, both incoming ones merge
                    ' into the first stored one.
                    Exit Sub
                End If
            Next
            ' Reached only when no stored item has the same KeyUsed. The condiment is then kept as
            ' a new entry of this record.
            Me.m_arrItems.Add(objPluRec)
        End Sub

        ''' <summary>
        ''' Reads objMainPlu.LineNo at once, so it needs a non-Nothing record. Callers pass either
        ''' the group's main item or a lone line.
        ''' </summary>
        Public Sub New(ByVal objMainPlu As cPluRec, ByVal szKey As String)
            MyBase.New()
            Me.m_szKeyUsed = szKey
            Me.m_objMainPlu = objMainPlu
            Me.m_iLineNo = objMainPlu.LineNo
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' One transaction line as the consolidator sees it. It carries the fields that make up the
    ''' merge keys and acts as a PLU-number comparer for sorting the lines of a group.
    ''' </summary>
    Public Class cPluRec
        Implements IComparer

#Region "Private Member Vars"
        ''' <summary>
        ''' Exposed as PluNo, and it is the field Compare orders by.
        ''' </summary>
        Private m_lOffset As Long
        Private m_iLineNo As Integer
        Private m_szDesc As String = String.Empty
        Private m_szAltDescription As String = String.Empty
        Private m_lModifierNo As Long
        ''' <summary>
        ''' Set only by the constructor the cTransItem overload uses. Because it is part of both
        ''' keys, manually weighed and scale-weighed sales of the same item stay apart.
        ''' </summary>
        Private m_bManualWeightEntry As Boolean
        ''' <summary>
        ''' Drives IsMainPlu, which decides whether a line keys as the head of a combination or as
        ''' one of its condiments.
        ''' </summary>
        Private m_bIsCondiment As Boolean
        Private m_bHasCondiments As Boolean
        ''' <summary>
        ''' Part of a condiment's GetKey, but replaced by 0 in a main item's GetKey and in every
        ''' ConsolidateCondimentKey.
        ''' </summary>
        Private m_lQty As Long
        Private m_dPluWeight As Double
        Private m_dValue As Double = 0.0R
        Private m_dTotalValueIgnoreComps As Double = 0.0R
        Private m_dCompValue As Double = 0.0R
        Private m_lSalesGroup As Long
        Private m_lInterValNo As Long

        Private m_eLineType As cTransItem.eLineTypes

        Private m_eRefundedType As cTransItem.eRefundType
        Private m_bCorrected As Boolean
        Private m_bComped As Boolean

        Private m_lPrintGroup As Long

        ''' <summary>
        ''' These display flags are not part of any key. Lines that differ only in them can merge,
        ''' and the record then keeps the first line's flags.
        ''' </summary>
        Private m_bDBLHeight As Boolean
        Private m_bDBLWidth As Boolean

        Private m_iSeatNo As Integer

        Private m_bBold As Boolean
        Private m_bRed As Boolean

        Private m_bOnlyShowQtyGreater1 As Boolean
        Private m_bOnlyShowCondQtyGreater1 As Boolean

        ''' <summary>
        ''' Sale metadata passed through by the overload that takes it. None of it is used in a key,
        ''' so merged lines keep the first line's values.
        ''' </summary>
        Private m_lSoldOnEcr As Long = 0
        Private m_szSoldClerkName As String = String.Empty
        Private m_bAddToStats As Boolean = False
        Private m_szTimeSold As String = String.Empty
        Private m_szDateSold As String = String.Empty

        Private m_lPriceLevel As Long = 0
        Private m_lSoldClerkID As Long = 0
        Private m_szTransItemGUID As String = String.Empty
        ''' <summary>
        ''' Written by CompletePLURecords or CompleteOtherRecords during completion, and read by
        ''' AddUpdateCondimentItem to match condiments.
        ''' </summary>
        Private m_szKeyUsed As String
        Private m_bAdHocCondiment As Boolean = False
        ''' <summary>
        ''' Assigned by the cTransItem overload from the result of the line's Clone. Merges add
        ''' running totals to the object held here.
        ''' </summary>
        Private m_objTransItem As cTransItem

#End Region

#Region "Public Properties"

        Public ReadOnly Property LineNo() As Integer
            Get
                Return m_iLineNo
            End Get
        End Property

        Public Property TransactionItem() As cTransItem
            Get
                Return Me.m_objTransItem
            End Get
            Set(ByVal Value As cTransItem)
                Me.m_objTransItem = Value
            End Set
        End Property

        Public ReadOnly Property PriceLevel() As Long
            Get
                Return m_lPriceLevel
            End Get
        End Property

        Public ReadOnly Property AdHocCondiment() As Boolean
            Get
                Return Me.m_bAdHocCondiment
            End Get
        End Property

        Public ReadOnly Property DateSold() As String
            Get
                Return Me.m_szDateSold
            End Get
        End Property

        Public ReadOnly Property TimeSold() As String
            Get
                Return Me.m_szTimeSold
            End Get
        End Property

        Public ReadOnly Property AddToStats() As Boolean
            Get
                Return Me.m_bAddToStats
            End Get
        End Property

        Public ReadOnly Property SoldClerkName() As String
            Get
                Return Me.m_szSoldClerkName
            End Get
        End Property

        Public ReadOnly Property SoldClerkID() As Long
            Get
                Return Me.m_lSoldClerkID
            End Get
        End Property

        Public ReadOnly Property SoldOnEcr() As Long
            Get
                Return Me.m_lSoldOnEcr
            End Get
        End Property

        Public ReadOnly Property OnlyShowCondQtyGreater1() As Boolean
            Get
                Return Me.m_bOnlyShowCondQtyGreater1
            End Get
        End Property

        Public ReadOnly Property OnlyShowQtyGreater1() As Boolean
            Get
                Return Me.m_bOnlyShowQtyGreater1
            End Get
        End Property

        Public ReadOnly Property Red() As Boolean
            Get
                Return Me.m_bRed
            End Get
        End Property

        Public ReadOnly Property Bold() As Boolean
            Get
                Return Me.m_bBold
            End Get
        End Property

        Public ReadOnly Property DoubleWidth() As Boolean
            Get
                Return Me.m_bDBLWidth
            End Get
        End Property

        Public ReadOnly Property SeatNo() As Integer
            Get
                Return Me.m_iSeatNo
            End Get
        End Property

        Public ReadOnly Property DoubleHeight() As Boolean
            Get
                Return Me.m_bDBLHeight
            End Get
        End Property

        Public ReadOnly Property ModifierNo() As Long
            Get
                Return Me.m_lModifierNo
            End Get
        End Property

        'A flag indicating that this item was sold as a condiment
        Public ReadOnly Property IsCondiment() As Boolean
            Get
                Return Me.m_bIsCondiment
            End Get
        End Property

        'A flag indicating that this item has condiments sold with it
        Public ReadOnly Property HasCondiments() As Boolean
            Get
                Return Me.m_bHasCondiments
            End Get
        End Property

        Public ReadOnly Property RefundType() As cTransItem.eRefundType
            Get
                Return Me.m_eRefundedType
            End Get
        End Property

        Public ReadOnly Property ErrorCorrected() As Boolean
            Get
                Return Me.m_bCorrected
            End Get
        End Property

        Public ReadOnly Property CompedItem() As Boolean
            Get
                Return Me.m_bComped
            End Get
        End Property

        Public ReadOnly Property PrinterGroup() As Long
            Get
                Return Me.m_lPrintGroup
            End Get
        End Property

        ''' <summary>
        ''' Prefixes the quantity only when it is above 1. For example, quantity 3 of "Cheese" gives
        ''' "3xCheese", while quantity 1 gives "Cheese".
        ''' </summary>
        Public ReadOnly Property CondimentDescription() As String
            Get
                Dim szDescription As String = String.Empty
                If Me.m_lQty > 1 Then
                    szDescription = CStr(Me.m_lQty) & "x"
                End If
                szDescription = szDescription & m_szDesc
                Return szDescription
            End Get
        End Property

        ''' <summary>
        ''' Trims on every read and turns Nothing into an empty string. This matters when the
        ''' description is appended to a key.
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                If Me.m_szDesc Is Nothing Then
                    Return String.Empty
                Else
                    Return Trim(m_szDesc)
                End If
            End Get
        End Property

        Public ReadOnly Property AltDescription() As String
            Get
                If Me.m_szAltDescription Is Nothing Then
                    Return String.Empty
                Else
                    Return Trim(m_szAltDescription)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the offset field, which both constructors fill from their lOffset argument.
        ''' </summary>
        Public ReadOnly Property PluNo() As Long
            Get
                Return Me.m_lOffset
            End Get
        End Property

        Public ReadOnly Property SalesGroup() As Long
            Get
                Return Me.m_lSalesGroup
            End Get
        End Property

        Public ReadOnly Property InterValNo() As Long
            Get
                Return Me.m_lInterValNo
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Used only to create a comparer for ArrayList.Sort in the completion methods. Every field
        ''' keeps its default value.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Used by the cTransItem overload. Sales group, interval, seat number and HasCondiments
        ''' are not set here, so they stay at 0 or False for these records.
        ''' </summary>
        Public Sub New(ByVal iLineNo As Integer, ByVal eLineType As cTransItem.eLineTypes, ByVal lOffset As Long, ByVal szDescription As String, ByVal bErrorCorrected As Boolean, ByVal lCompCode As Long, ByVal eRefundType As cTransItem.eRefundType, ByVal iModifierNo As Integer, ByVal szAltDescription As String, ByVal bManualWeightEntry As Boolean, ByVal dPluWeight As Double, ByVal bAdHocCondiment As Boolean, ByVal lQty As Long, ByVal dValue As Double, ByVal lPrintGroup As Long, ByVal bSoldAsCondiment As Boolean, ByVal dCompValue As Double, ByVal dTotalValueIgnoreComps As Double)
            MyBase.New()
            Me.m_eLineType = eLineType
            Me.m_iLineNo = iLineNo
            Me.m_lOffset = lOffset
            Me.m_lQty = lQty
            Me.m_szDesc = Trim(szDescription)
            Me.m_szAltDescription = Trim(szAltDescription)
            Me.m_lModifierNo = iModifierNo
            Me.m_bManualWeightEntry = bManualWeightEntry
            Me.m_bIsCondiment = bSoldAsCondiment
            Me.m_eRefundedType = eRefundType
            Me.m_bCorrected = bErrorCorrected
            ' Any positive comp code marks the line as comped: a code of 3 gives True, and a code
            ' of 0 or below gives False.
            If lCompCode > 0 Then
                Me.m_bComped = True
            Else
                Me.m_bComped = False
            End If
            Me.m_lPrintGroup = lPrintGroup
            Me.m_dValue = dValue
            Me.m_dCompValue = dCompValue
            Me.m_bAdHocCondiment = bAdHocCondiment
            Me.m_dPluWeight = dPluWeight
            Me.m_dTotalValueIgnoreComps = dTotalValueIgnoreComps

        End Sub

        ''' <summary>
        ''' Used by the overloads that take plain values. LineNo, line type, alternate description
        ''' and manual-weight flag are not set here, so they keep their defaults in every key built
        ''' from these records.
        ''' </summary>
        Public Sub New(ByVal lOffset As Long, ByVal lQty As Long, ByVal szDesc As String, ByVal lModifierNo As Long, ByVal bIsCondiment As Boolean, ByVal bHasCondiments As Boolean, ByVal lSalesGroup As Long, ByVal lInterValNo As Long, ByVal eRefundType As cTransItem.eRefundType, ByVal bCorrected As Boolean, ByVal bComped As Boolean, ByVal lPrintGroup As Long, ByVal dValue As Double, ByVal bDBLHeight As Boolean, ByVal bDBLWidth As Boolean, ByVal bBold As Boolean, ByVal bRed As Boolean, ByVal bOnlyShowQtyGreater1 As Boolean, ByVal bOnlyShowCondQtyGreater1 As Boolean, ByVal lSoldOnEcr As Long, ByVal szSoldClerkName As String, ByVal bAddToStats As Boolean, ByVal szDateSold As String, ByVal szTimeSold As String, ByVal lPriceLevel As Long, ByVal lSoldClerkID As Long, ByVal szTransItemGUID As String, ByVal dPluWeight As Double, ByVal iSeatNo As Integer, ByVal bAdHocCondiment As Boolean, ByVal dCompValue As Double, ByVal dTotalValueIgnoreComps As Double)
            MyBase.New()
            Me.m_lOffset = lOffset
            Me.m_lQty = lQty
            Me.m_szDesc = Trim(szDesc)
            Me.m_lModifierNo = lModifierNo
            Me.m_bIsCondiment = bIsCondiment
            Me.m_bHasCondiments = bHasCondiments
            Me.m_lSalesGroup = lSalesGroup
            Me.m_lInterValNo = lInterValNo
            Me.m_eRefundedType = eRefundType
            Me.m_bCorrected = bCorrected
            Me.m_bComped = bComped
            Me.m_lPrintGroup = lPrintGroup
            Me.m_dValue = dValue
            Me.m_dCompValue = dCompValue
            Me.m_bDBLHeight = bDBLHeight
            Me.m_bDBLWidth = bDBLWidth
            Me.m_bBold = bBold
            Me.m_bRed = bRed
            Me.m_iSeatNo = iSeatNo
            Me.m_bOnlyShowQtyGreater1 = bOnlyShowQtyGreater1
            Me.m_bOnlyShowCondQtyGreater1 = bOnlyShowCondQtyGreater1
            Me.m_lSoldOnEcr = lSoldOnEcr
            Me.m_szSoldClerkName = szSoldClerkName
            Me.m_bAddToStats = bAddToStats
            Me.m_szDateSold = szDateSold
            Me.m_szTimeSold = szTimeSold
            Me.m_lPriceLevel = lPriceLevel
            Me.m_bAdHocCondiment = bAdHocCondiment
            Me.m_lSoldClerkID = lSoldClerkID
            Me.m_szTransItemGUID = szTransItemGUID
            Me.m_dPluWeight = dPluWeight
            Me.m_dTotalValueIgnoreComps = dTotalValueIgnoreComps

        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Any refund type other than eNotRefunded counts as refunded, so different refund kinds
        ''' share one key slot.
        ''' </summary>
        Public ReadOnly Property Refunded() As Boolean
            Get
                If Me.m_eRefundedType = cTransItem.eRefundType.eNotRefunded Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Writes an empty string back into the field the first time it finds Nothing, so later
        ''' reads return the same instance.
        ''' </summary>
        Public ReadOnly Property TransItemKey() As String
            Get
                If m_szTransItemGUID Is Nothing Then
                    m_szTransItemGUID = String.Empty
                End If
                Return m_szTransItemGUID
            End Get
        End Property

        Public Property KeyUsed() As String
            Get
                If m_szKeyUsed Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szKeyUsed
                End If
            End Get
            Set(ByVal Value As String)
                Me.m_szKeyUsed = Value
            End Set
        End Property

        ''' <summary>
        ''' A line is a main item only by not being a condiment. A condiment that reaches completion
        ''' with no main item before it is therefore keyed and stored on its own.
        ''' </summary>
        Public ReadOnly Property IsMainPlu() As Boolean
            Get
                Return Not Me.m_bIsCondiment
            End Get
        End Property

        Public Property Quantity() As Long
            Get
                Return Me.m_lQty
            End Get
            Set(ByVal Value As Long)
                Me.m_lQty = Value
            End Set
        End Property

        Public Property PluWeight() As Double
            Get
                Return Me.m_dPluWeight
            End Get
            Set(ByVal Value As Double)
                Me.m_dPluWeight = Value
            End Set
        End Property

        Public Property Value() As Double
            Get
                Return Me.m_dValue
            End Get
            Set(ByVal Value As Double)
                Me.m_dValue = Value
            End Set
        End Property

        Public Property TotalValueIgnoreComps() As Double
            Get
                Return Me.m_dTotalValueIgnoreComps
            End Get
            Set(ByVal Value As Double)
                Me.m_dTotalValueIgnoreComps = Value
            End Set
        End Property

        Public Property CompValue() As Double
            Get
                Return Me.m_dCompValue
            End Get
            Set(ByVal Value As Double)
                Me.m_dCompValue = Value
            End Set
        End Property

#End Region

#Region "Get Key"

        ''' <summary>
        ''' Builds the merge key for one line: line type, interval, print group, refund, correction
        ''' and comp flags, PLU number, modifier, condiment flag, a quantity slot, weight and
        ''' manual-weight flag, joined by colons. For example, a main PLU sold once and again as
        ''' quantity 3 gives equal keys, because a main item's quantity slot is always 0. A
        ''' condiment sold as 1 and as 2 gives different keys. As the default property it can also
        ''' be read as rec(a, b, c).
        ''' </summary>
        Default Public ReadOnly Property GetKey(ByVal bIncDescription As Boolean, ByVal bIncludeSeatNumberForKey As Boolean, ByVal bConsolidate As Boolean) As String
            Get
                Dim szKey As String
                If bConsolidate Then

                    ' Always "0" in a main item's key, because IsMainPlu is the inverse of the
                    ' condiment flag. Only condiment keys carry "1".
                    Dim szIsCondiment As String = "0"
                    If Me.m_bIsCondiment = True Then
                        szIsCondiment = "1"
                    End If

                    If Me.IsMainPlu = True Then

                        ' The literal 0 in the quantity slot lets main items with different
                        ' quantities share a key, so their quantities add up.
                        szKey = CStr(Me.m_eLineType) + ":" + CStr(Me.m_lInterValNo) + ":" + CStr(Me.m_lPrintGroup) + ":" + CStr(Me.Refunded) + ":" + CStr(Me.m_bCorrected) + ":" + CStr(Me.m_bComped) + ":" + CStr(Me.m_lOffset) + ":" + CStr(Me.m_lModifierNo) + ":" + szIsCondiment + ":" + CStr(0) + ":" + CStr(Me.PluWeight) + ":" + CStr(Me.m_bManualWeightEntry)
                    Else
                        ' Condiments keep their real quantity in the key, so a main item with two
                        ' of a condiment forms a different combination from one with a single
                        ' condiment.
                        szKey = CStr(Me.m_eLineType) + ":" + CStr(Me.m_lInterValNo) + ":" + CStr(Me.m_lPrintGroup) + ":" + CStr(Me.Refunded) + ":" + CStr(Me.m_bCorrected) + ":" + CStr(Me.m_bComped) + ":" + CStr(Me.m_lOffset) + ":" + CStr(Me.m_lModifierNo) + ":" + szIsCondiment + ":" + CStr(Me.m_lQty) + ":" + CStr(Me.PluWeight) + ":" + CStr(Me.m_bManualWeightEntry)
                    End If

                    ' Both descriptions are appended after trimming, so only lines whose texts
                    ' also match can merge.
                    If bIncDescription = True Then
                        szKey = szKey + ":" + Me.Description
                        szKey = szKey + ":" + Me.AltDescription
                    End If
                    If bIncludeSeatNumberForKey = True Then
                        szKey = szKey + ":" + CStr(Me.SeatNo)
                    End If
                Else
                    ' A new GUID on every call, so two reads for the same record differ. This also
                    ' means repeated completions never find an existing key.
                    szKey = System.Guid.NewGuid.ToString
                End If
                Return szKey

            End Get
        End Property

        ''' <summary>
        ''' A looser key used to merge condiments while they are still buffered. Unlike GetKey it
        ''' leaves out the line type, always puts 0 in the quantity slot, adds an ad-hoc flag that
        ''' can be "1" only for condiments, and never falls back to a GUID. Cheese sold as 1 and
        ''' then as 2 therefore gives the same key.
        ''' </summary>
        Public ReadOnly Property ConsolidateCondimentKey(ByVal bIncDescription As Boolean, ByVal bIncludeSeatNoForKey As Boolean) As String
            Get
                Dim szKey As String
                Dim szIsCondiment As String = "0"
                Dim szIsAdHocCondiment As String = "0"
                If Me.m_bIsCondiment = True Then
                    szIsCondiment = "1"
                    If Me.AdHocCondiment = True Then
                        szIsAdHocCondiment = "1"
                    End If
                End If
                szKey = CStr(Me.m_lInterValNo) + ":" + CStr(Me.m_lPrintGroup) + ":" + CStr(Me.Refunded) + ":" + CStr(Me.m_bCorrected) + ":" + CStr(Me.m_bComped) + ":" + CStr(Me.m_lOffset) + ":" + CStr(Me.m_lModifierNo) + ":" + szIsCondiment + ":" + CStr(0) + ":" + CStr(Me.PluWeight) + ":" + szIsAdHocCondiment + ":" + CStr(Me.m_bManualWeightEntry)
                If bIncDescription = True Then
                    szKey = szKey + ":" + Me.Description
                    szKey = szKey + ":" + Me.AltDescription
                End If
                If bIncludeSeatNoForKey Then
                    szKey = szKey + ":" + CStr(Me.SeatNo)
                End If
                Return szKey
            End Get
        End Property
#End Region

#Region "Compare for Interface"

        ''' <summary>
        ''' Orders lines by PLU number only. Within a group, condiment keys are appended in this
        ''' order, so the same condiments entered in any order build the same composite key.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim cX As cPluRec
            Dim cY As cPluRec

            ' Make sure both are of the correct object type
            If Not (TypeOf x Is cPluRec And TypeOf y Is cPluRec) Then
                ' Raised when either argument is not a cPluRec.
                Throw New ArgumentException("Objects to compare must be of type 'System.IO.FileInfo'")
            End If

            ' Extract the plu records
            cX = CType(x, cPluRec)
            cY = CType(y, cPluRec)

            ' Sort by plu number
            Return (cX.PluNo.CompareTo(cY.PluNo))


        End Function

#End Region

    End Class

#End Region

#Region "Private Classes"
    ''' <summary>
    ''' Lines of one printer group collected during a single completion pass. The group number
    ''' itself is the SortedList key.
    ''' </summary>
    Private Class cGroupedItems
        Public m_lPrintGroup As Long
        Public m_arrItems As New ArrayList
    End Class

#End Region

#Region "IComparer Functions"
    ''' <summary>
    ''' Selects the field Compare orders consolidated records by. Zero, the default, means PLU
    ''' number.
    ''' </summary>
    Public Enum eSortOrder
        ePLUNO = 0
        eLineSeq = 1
    End Enum

    ''' <summary>
    ''' Compares two consolidated records by the current SortOrder. Any value other than the two
    ''' listed falls back to PLU number, and records without a main item compare as PLU 0.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Make sure both are of the correct object type
        If Not (TypeOf x Is cPluConsolidatedRec And TypeOf y Is cPluConsolidatedRec) Then
            Throw New ArgumentException("Objects to compare must be of type 'cPluConsolidatedRec'")
        End If
        Dim iResult As Integer
        ' Extract the consolidated records
        Dim x1 As cPluConsolidatedRec = CType(x, cPluConsolidatedRec)
        Dim y1 As cPluConsolidatedRec = CType(y, cPluConsolidatedRec)
        ' Sort based on sort mode

        Select Case Me.SortOrder
            Case eSortOrder.ePLUNO
                iResult = x1.MainPluNo.CompareTo(y1.MainPluNo)

            Case eSortOrder.eLineSeq
                iResult = x1.LineNo.CompareTo(y1.LineNo)

            Case Else
                iResult = x1.MainPluNo.CompareTo(y1.MainPluNo)
        End Select
        Return iResult

    End Function
#End Region

#Region "Class Properties"

    ''' <summary>
    ''' Set on the separate comparer instance by OrderedItems. SortedItems leaves that instance at
    ''' its default.
    ''' </summary>
    Public Property SortOrder() As eSortOrder
        Get
            Return m_eSortOrder
        End Get
        Set(ByVal Value As eSortOrder)
            Me.m_eSortOrder = Value
        End Set
    End Property

    'This processes an items basket by line type, not release type.

    Public Function ProcessItem(ByVal objItem As cTransItem) As cPluRec
        ' Stays Nothing and is returned as Nothing when objItem is Nothing. In that case nothing
        ' is buffered and the line number does not advance.
        Dim objPlu As cPluRec = Nothing
        If objItem Is Nothing = False Then
            Select Case objItem.LineType
                Case cTransItem.eLineTypes.ePLU
                    'If is next to a condiment it CANNOT be completed as it
                    'would not correctly calculate the combination parents condiments or
                    'modifiers.  A condiment will ALWAYS follow a plu and therefore block
                    'any condiment fragments to be processed.
                    If m_arrPluTestRecords.Count > 0 And objItem.SoldAsCondiment = False Then
                        'Complete the items sold previously before continuing                            
                        CompletePLURecords()
                    End If
                ' A non-PLU line does not flush the pending PLU buffer. It only completes any
                ' earlier other line, so a main item and its condiments stay open across other
                ' lines.
                Case Else
                    'Complete the previously sold other items
                    CompleteOtherRecords()
            End Select

            ' Stamps the current line number and converts the comp code and printer group to Long.
            ' The record keeps no sales group, interval or seat from objItem.
            objPlu = New cPluRec(m_iLineNo, objItem.LineType, objItem.Offset, objItem.Description, objItem.ErrorCorrected, CLng(objItem.CompCode), objItem.RefundType, objItem.ModifierNo, objItem.AltDescription, objItem.ManualWeightEntry, objItem.PluWeight, objItem.AdHocCondiment, CLng(objItem.Quantity), objItem.TotalValue, CLng(objItem.PrinterGroup), objItem.SoldAsCondiment, CDbl(objItem.CompValue), objItem.TotalValueIgnoreComps)
            ' The record keeps the result of Clone rather than objItem. Running totals added
            ' during merges go onto that object.
            objPlu.TransactionItem = CType(objItem.Clone, cTransItem)
            'Now add an item.
            m_iLineNo += 1
            Select Case objItem.LineType
                Case cTransItem.eLineTypes.ePLU
                    ' Stays buffered until a later non-condiment PLU or CompleteItemBasket
                    ' completes it.
                    m_arrPluTestRecords.Add(objPlu)
                Case Else
                    m_arrOtherTestRecords.Add(objPlu)
                    ' Completed immediately, so each other line forms a group of one and is merged
                    ' only with earlier lines that have an identical key.
                    CompleteOtherRecords()
            End Select
        End If

        ' The returned object is the same one placed in the buffer, so changing it before
        ' completion changes what is consolidated.
        Return objPlu

    End Function

    ''' <summary>
    ''' Buffers a line built from plain values, with sale metadata but no sales group or interval. A
    ''' non-condiment line first flushes whatever is buffered; condiments are appended without any
    ''' merging.
    ''' </summary>
    Public Sub ProcessItem(ByVal lOffset As Long, ByVal lQty As Long, ByVal szDesc As String, ByVal lModifierNo As Long, ByVal bIsCondiment As Boolean, ByVal bHasCondiments As Boolean, ByVal eRefundType As cTransItem.eRefundType, ByVal bCorrected As Boolean, ByVal bComped As Boolean, ByVal lPrintGroup As Long, ByVal dValue As Double, ByVal bDBLHeight As Boolean, ByVal bDBLWidth As Boolean, ByVal bBold As Boolean, ByVal bRed As Boolean, ByVal bOnlyShowQtyGreater1 As Boolean, ByVal bOnlyShowCondQtyGreater1 As Boolean, ByVal lSoldOnEcr As Long, ByVal szSoldClerkName As String, ByVal bAddToStats As Boolean, ByVal szDateSold As String, ByVal szTimeSold As String, ByVal lPriceLevel As Long, ByVal lSoldClerkID As Long, ByVal szTransItemGUID As String, ByVal dPluWeight As Double, ByVal iSeatNo As Integer, ByVal bAdHocCondiment As Boolean, ByVal dCompValue As Double, ByVal dTotalValueIgnoreComps As Double)
        'If is next to a condiment it CANNOT be completed as it
        'would not correctly calculate the combination parents condiments or
        'modifiers.  A condiment will ALWAYS follow a plu and therefore block
        'any condiment fragments to be processed.
        If m_arrPluTestRecords.Count > 0 And bIsCondiment = False Then
            ' Calls CompleteItemBasket rather than CompletePLURecords, so a pending other line is
            ' completed too, although this overload never adds one.
            CompleteItemBasket()
        End If

        ' Passes 0 for sales group and interval, so these records key with interval 0 and report
        ' sales group 0.
        Dim objPlu As New cPluRec(lOffset, lQty, szDesc, lModifierNo, bIsCondiment, bHasCondiments, 0, 0, eRefundType, bCorrected, bComped, lPrintGroup, dValue, bDBLHeight, bDBLWidth, bBold, bRed, bOnlyShowQtyGreater1, bOnlyShowCondQtyGreater1, lSoldOnEcr, szSoldClerkName, bAddToStats, szDateSold, szTimeSold, lPriceLevel, lSoldClerkID, szTransItemGUID, dPluWeight, iSeatNo, bAdHocCondiment, dCompValue, dTotalValueIgnoreComps)
        'Now add an item.
        m_arrPluTestRecords.Add(objPlu)

    End Sub

    ''' <summary>
    ''' Like the previous overload but without sale metadata, and with buffer-time merging. When
    ''' ConsolidateCondiments is on, an incoming line whose ConsolidateCondimentKey equals a
    ''' buffered line's key is added into that line instead of being appended.
    ''' </summary>
    Public Sub ProcessItem(ByVal lOffset As Long, ByVal lQty As Long, ByVal szDesc As String, ByVal lModifierNo As Long, ByVal bIsCondiment As Boolean, ByVal bHasCondiments As Boolean, ByVal eRefundType As cTransItem.eRefundType, ByVal bCorrected As Boolean, ByVal bComped As Boolean, ByVal lPrintGroup As Long, ByVal dValue As Double, ByVal bDBLHeight As Boolean, ByVal bDBLWidth As Boolean, ByVal bBold As Boolean, ByVal bRed As Boolean, ByVal bOnlyShowQtyGreater1 As Boolean, ByVal bOnlyShowCondQtyGreater1 As Boolean, ByVal dPluWeight As Double, ByVal iSeatNo As Integer, ByVal bAdHocCondiment As Boolean, ByVal dCompValue As Double, ByVal dTotalValueIgnoreComps As Double)
        Dim bAddItem As Boolean = False

        'If is next to a condiment it CANNOT be completed as it
        'would not correctly calculate the combination parents condiments or
        'modifiers.  A condiment will ALWAYS follow a plu and therefore block
        'any condiment fragments to be processed.
        If m_arrPluTestRecords.Count > 0 And bIsCondiment = False Then
            CompleteItemBasket()
        End If

        ' Sale metadata, clerk, price level and GUID are left empty or 0 for these records.
        Dim objPlu As New cPluRec(lOffset, lQty, szDesc, lModifierNo, bIsCondiment, bHasCondiments, 0, 0, eRefundType, bCorrected, bComped, lPrintGroup, dValue, bDBLHeight, bDBLWidth, bBold, bRed, bOnlyShowQtyGreater1, bOnlyShowCondQtyGreater1, 0, String.Empty, False, String.Empty, String.Empty, 0, 0, String.Empty, dPluWeight, iSeatNo, bAdHocCondiment, dCompValue, dTotalValueIgnoreComps)
        'Now add an item.
        If Me.ConsolidateCondiments = True Then

            ' Example: a burger is buffered, then Cheese qty 1, then Cheese qty 2. The second
            ' cheese has the same ConsolidateCondimentKey as the first, because quantity is not in
            ' that key, so the buffered cheese becomes qty 3 and a single condiment reaches the
            ' composite key.
            For Each objTestPlu As cPluConsolidator.cPluRec In m_arrPluTestRecords
                If objTestPlu.ConsolidateCondimentKey(Me.m_bIncDescriptionInKey, Me.m_bIncludeSeatNoForKey) = objPlu.ConsolidateCondimentKey(m_bIncDescriptionInKey, m_bIncludeSeatNoForKey) Then
                    ' All four totals of the buffered line grow, and the incoming record itself is
                    ' dropped afterwards.
                    objTestPlu.Quantity += objPlu.Quantity
                    objTestPlu.Value += objPlu.Value
                    objTestPlu.CompValue += objPlu.CompValue
                    objTestPlu.TotalValueIgnoreComps += objPlu.TotalValueIgnoreComps
                    ' Only records from the cTransItem overload carry a transaction item, so the
                    ' buffered line's totals are mirrored onto it only when it exists.
                    If Not objTestPlu.TransactionItem Is Nothing Then
                        objTestPlu.TransactionItem.Quantity += objPlu.Quantity
                        objTestPlu.TransactionItem.TotalValueIgnoreComps += objPlu.TotalValueIgnoreComps
                        objTestPlu.TransactionItem.CompValue += objPlu.CompValue
                    End If
                    ' The flag is True when the line was merged, which skips the append below.
                    bAddItem = True
                    Exit For
                End If
            Next
        Else
            ' With buffer merging off, condiments are always appended as separate entries; only a
            ' non-condiment line is checked against the buffer.
            If objPlu.IsCondiment = False Then
                For Each objTestPlu As cPluConsolidator.cPluRec In m_arrPluTestRecords
                    If objTestPlu.ConsolidateCondimentKey(Me.m_bIncDescriptionInKey, Me.m_bIncludeSeatNoForKey) = objPlu.ConsolidateCondimentKey(m_bIncDescriptionInKey, m_bIncludeSeatNoForKey) Then
                        objTestPlu.Quantity += objPlu.Quantity
                        objTestPlu.Value += objPlu.Value
                        objTestPlu.CompValue += objPlu.CompValue
                        objTestPlu.TotalValueIgnoreComps += objPlu.TotalValueIgnoreComps
                        If Not objTestPlu.TransactionItem Is Nothing Then
                            objTestPlu.TransactionItem.Quantity += objPlu.Quantity
                            objTestPlu.TransactionItem.TotalValueIgnoreComps += objPlu.TotalValueIgnoreComps
                            objTestPlu.TransactionItem.CompValue += objPlu.CompValue
                        End If
                        bAddItem = True
                        Exit For
                    End If
                Next
            End If
        End If
        ' The line is added only when no buffered line with an equal key absorbed it.
        If bAddItem = False Then
            m_arrPluTestRecords.Add(objPlu)
        End If
    End Sub

    ''' <summary>
    ''' Buffers a line carrying only identity, sales group, interval and seat. Everything else is
    ''' fixed: not refunded, not corrected, not comped, print group 0, and value, weight and comp
    ''' values of 0.
    ''' </summary>
    Public Sub ProcessItem(ByVal lOffset As Long, ByVal lQty As Long, ByVal szDesc As String, ByVal lModifierNo As Long, ByVal bIsCondiment As Boolean, ByVal bHasCondiments As Boolean, ByVal lSalesGroup As Long, ByVal lInterValNo As Long, ByVal iSeatNo As Integer, ByVal bAdHocCondiment As Boolean)
        'If is next to a condiment it CANNOT be completed as it
        'would not correctly calculate the combination parents condiments or
        'modifiers.  A condiment will ALWAYS follow a plu and therefore block
        'any condiment fragments to be processed.
        If m_arrPluTestRecords.Count > 0 And bIsCondiment = False Then
            CompleteItemBasket()
        End If

        ' Only this overload passes a real sales group and interval through to the record.
        Dim objPlu As New cPluRec(lOffset, lQty, szDesc, lModifierNo, bIsCondiment, bHasCondiments, lSalesGroup, lInterValNo, cTransItem.eRefundType.eNotRefunded, False, False, 0, 0, False, False, False, False, False, False, 0, String.Empty, False, String.Empty, String.Empty, 0, 0, String.Empty, 0.0R, iSeatNo, bAdHocCondiment, 0.0R, 0.0R)
        'Now add an item.
        m_arrPluTestRecords.Add(objPlu)
    End Sub

    ''' <summary>
    ''' Read when a repeated combination merges its condiments. Changing it between completions
    ''' changes how later merges treat condiment quantities.
    ''' </summary>
    Public Property CondimentsAddQty() As Boolean
        Get
            Return Me.m_bCondimentsAddQty
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bCondimentsAddQty = Value
        End Set
    End Property

    ''' <summary>
    ''' Read at each completion, so changing it between lines affects only groups completed
    ''' afterwards.
    ''' </summary>
    Public Property UsePrintGroups() As Boolean
        Get
            Return Me.m_bUsePrintGroups
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bUsePrintGroups = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed at construction, so GUID or real keys cannot be switched partway through a basket.
    ''' </summary>
    Public ReadOnly Property Consolidate() As Boolean
        Get
            Return Me.m_bConsolidate
        End Get
    End Property

    ''' <summary>
    ''' Read only by the overload that merges while lines are buffered.
    ''' </summary>
    Public Property ConsolidateCondiments() As Boolean
        Get
            Return Me.m_bConsolidateCondiments
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bConsolidateCondiments = Value
        End Set
    End Property

    ''' <summary>
    ''' Closes the buffered main item and its condiments. Lines are split by printer group, or kept
    ''' in one group; each group is sorted by PLU number and keyed. A group with a main item merges
    ''' into the record with the same composite key or starts a new one. A group without a main item
    ''' stores each line as its own record. The buffer is cleared at the end.
    ''' </summary>
    Private Sub CompletePLURecords()
        Dim objPlu As cPluRec
        Dim objMainPlu As cPluRec = Nothing
        Dim objGroupedItems As cGroupedItems
        ' A SortedList enumerates by key in ascending order, so groups are processed from the
        ' lowest printer group upward.
        Dim sPrinterGroup As New SortedList
        ' Never changes, so with print groups off every line falls into the single group under key
        ' 0.
        Dim iLastPrinterGroup As Long = 0

        ' With print groups on, a condiment in a different printer group from its main item lands
        ' in a group without a main item and is stored as a separate record.
        If UsePrintGroups = True Then
            For Each objPlu In m_arrPluTestRecords
                If objPlu Is Nothing = False Then
                    If sPrinterGroup.ContainsKey(objPlu.PrinterGroup) = False Then
                        objGroupedItems = New cGroupedItems
                        sPrinterGroup.Add(objPlu.PrinterGroup, objGroupedItems)
                    Else
                        objGroupedItems = CType(sPrinterGroup.Item(objPlu.PrinterGroup), cGroupedItems)
                    End If
                    objGroupedItems.m_arrItems.Add(objPlu)
                End If
            Next
        Else
            For Each objPlu In m_arrPluTestRecords
                If objPlu Is Nothing = False Then
                    If sPrinterGroup.ContainsKey(iLastPrinterGroup) = False Then
                        objGroupedItems = New cGroupedItems
                        sPrinterGroup.Add(iLastPrinterGroup, objGroupedItems)

                    Else
                        objGroupedItems = CType(sPrinterGroup.Item(iLastPrinterGroup), cGroupedItems)

                    End If
                    objGroupedItems.m_arrItems.Add(objPlu)
                End If
            Next
        End If
        Dim sEnum As IDictionaryEnumerator
        Dim objConsolidatedRec As cPluConsolidatedRec
        sEnum = sPrinterGroup.GetEnumerator
        While sEnum.MoveNext
            Dim de As DictionaryEntry
            de = sEnum.Current
            objGroupedItems = de.Value
            ' Skips empty groups. Groups are only created when a line is added, so each one
            ' visited holds at least one line.
            If objGroupedItems Is Nothing = False AndAlso objGroupedItems.m_arrItems Is Nothing = False AndAlso objGroupedItems.m_arrItems.Count > 0 Then

                Dim szKey As String = String.Empty
                Dim szPluKey As String = String.Empty
                Dim objLoopPlu As cPluRec = Nothing

                objMainPlu = Nothing

                'Process the plu and its condiments
                Dim arrClone As ArrayList = objGroupedItems.m_arrItems.Clone
                ' ArrayList.Clone is shallow, so the sorted copy holds the same record objects.
                ' KeyUsed written below is seen again when the original, entry-ordered list is
                ' walked for AddItem and AddUpdateCondimentItem.
                Dim objTestRecord As New cPluRec
                arrClone.Sort(objTestRecord)


                For Each objLoopPlu In arrClone
                    If objLoopPlu Is Nothing = False Then
                        ' Stores the key on the record so AddUpdateCondimentItem can match
                        ' condiments by KeyUsed later without rebuilding keys.
                        objLoopPlu.KeyUsed = objLoopPlu.GetKey(m_bIncDescriptionInKey, Me.m_bIncludeSeatNoForKey, Me.m_bConsolidate)
                        If objLoopPlu.IsMainPlu = True Then
                            objMainPlu = objLoopPlu
                            ' Main key first, followed by the condiment keys in PLU order, each
                            ' followed by a colon.
                            szKey += objLoopPlu.KeyUsed & ":"
                        Else
                            szPluKey += objLoopPlu.KeyUsed & ":"
                        End If
                    End If
                Next

                ' Example: a burger with onion then cheese, where cheese has the lower PLU number,
                ' gives burgerKey:cheeseKey:onionKey:. Entering cheese then onion gives the same
                ' string, so both merge.
                szKey += szPluKey

                If objMainPlu Is Nothing = False Then
                    ' The same main item with the same condiments has been completed before, so
                    ' its numbers are added to the existing record.
                    If m_arrPluMainRecords.Contains(szKey) Then
                        objConsolidatedRec = CType(m_arrPluMainRecords.Item(szKey), cPluConsolidatedRec)
                        ' Only the main item's figures go into the record totals. Condiment
                        ' figures go to the stored condiments below.
                        objConsolidatedRec.Quantity += objMainPlu.Quantity
                        objConsolidatedRec.Value += objMainPlu.Value
                        objConsolidatedRec.CompValue += objMainPlu.CompValue
                        objConsolidatedRec.TotalValueExcludingComps += objMainPlu.TotalValueIgnoreComps

                        If objConsolidatedRec.TransItem IsNot Nothing Then
                            objConsolidatedRec.TransItem.Quantity += objMainPlu.Quantity
                            objConsolidatedRec.TransItem.TotalValueIgnoreComps += objMainPlu.TotalValueIgnoreComps
                            objConsolidatedRec.TransItem.CompValue += objMainPlu.CompValue
                        End If

                        ' Walks the entry-ordered list, skipping the main item, and merges each
                        ' condiment into the stored condiment with the same KeyUsed.
                        For Each objLoopPlu In objGroupedItems.m_arrItems
                            If objLoopPlu Is Nothing = False Then
                                If objLoopPlu.IsMainPlu = False Then
                                    objConsolidatedRec.AddUpdateCondimentItem(objLoopPlu, m_bIncDescriptionInKey, m_bIncludeSeatNoForKey, m_bConsolidate, Me.CondimentsAddQty)
                                End If
                            End If
                        Next
                    Else
                        ' First occurrence of this combination. The main item's figures seed the
                        ' totals, and LineNo comes from the main item.
                        objConsolidatedRec = New cPluConsolidatedRec(objMainPlu, szKey)
                        objConsolidatedRec.Quantity = objMainPlu.Quantity
                        objConsolidatedRec.Value = objMainPlu.Value
                        objConsolidatedRec.CompValue = objMainPlu.CompValue
                        objConsolidatedRec.TotalValueExcludingComps = objMainPlu.TotalValueIgnoreComps
                        objConsolidatedRec.PluWeight = objMainPlu.PluWeight

                        ' Every line of the group is stored, main item included, in the order it
                        ' was entered.
                        For Each objLoopPlu In objGroupedItems.m_arrItems
                            If objLoopPlu Is Nothing = False Then
                                objConsolidatedRec.AddItem(objLoopPlu)
                            End If
                        Next
                        m_arrPluMainRecords.AddItem(szKey, objConsolidatedRec)
                    End If
                Else
                    ' Reached when condiments arrive with no main item before them, or when print
                    ' groups put them apart from their main item. Each line is then keyed and
                    ' consolidated on its own.
                    For Each objLoopPlu In objGroupedItems.m_arrItems
                        If objLoopPlu Is Nothing = False Then
                            ' GetKey is called again rather than reading KeyUsed. With Consolidate
                            ' off this produces a GUID different from the one stored on the
                            ' record.
                            szKey = objLoopPlu.GetKey(m_bIncDescriptionInKey, Me.m_bIncludeSeatNoForKey, Me.m_bConsolidate)
                            If m_arrPluMainRecords.Contains(szKey) Then
                                objConsolidatedRec = CType(m_arrPluMainRecords.Item(szKey), cPluConsolidatedRec)
                                objConsolidatedRec.Quantity += objLoopPlu.Quantity
                                objConsolidatedRec.Value += objLoopPlu.Value
                                objConsolidatedRec.CompValue += objLoopPlu.CompValue
                                objConsolidatedRec.TotalValueExcludingComps += objLoopPlu.TotalValueIgnoreComps
                                If objConsolidatedRec.TransItem IsNot Nothing Then
                                    objConsolidatedRec.TransItem.Quantity += objLoopPlu.Quantity
                                    objConsolidatedRec.TransItem.CompValue += objLoopPlu.CompValue
                                    objConsolidatedRec.TransItem.TotalValueIgnoreComps += objLoopPlu.TotalValueIgnoreComps
                                End If
                            Else
                                ' The lone line becomes the MainPlu of its own record even when it
                                ' is a condiment. Its m_arrItems stays empty, because AddItem is
                                ' not called.
                                objConsolidatedRec = New cPluConsolidatedRec(objLoopPlu, szKey)
                                objConsolidatedRec.Quantity = objLoopPlu.Quantity
                                objConsolidatedRec.Value = objLoopPlu.Value
                                objConsolidatedRec.CompValue = objLoopPlu.CompValue
                                objConsolidatedRec.TotalValueExcludingComps = objLoopPlu.TotalValueIgnoreComps
                                objConsolidatedRec.PluWeight = objLoopPlu.PluWeight
                                m_arrPluMainRecords.AddItem(szKey, objConsolidatedRec)
                            End If
                        End If
                    Next
                End If

            End If
        End While
        ' Cleared only after every group is processed, so the next PLU line starts a new
        ' combination.
        m_arrPluTestRecords.Clear()
    End Sub

    ''' <summary>
    ''' Applies the same grouping, keying and merging as CompletePLURecords to the non-PLU buffer,
    ''' and writes into the same m_arrPluMainRecords. When consolidating, the line type is part of
    ''' every key, so these lines do not merge with PLU lines that share a PLU number.
    ''' </summary>
    Private Sub CompleteOtherRecords()
        Dim objOther As cPluRec
        Dim objMainPlu As cPluRec = Nothing
        Dim objGroupedItems As cGroupedItems
        Dim sPrinterGroup As New SortedList
        Dim iLastPrinterGroup As Long = 0

        If UsePrintGroups = True Then
            For Each objOther In m_arrOtherTestRecords
                If objOther Is Nothing = False Then
                    If sPrinterGroup.ContainsKey(objOther.PrinterGroup) = False Then
                        objGroupedItems = New cGroupedItems
                        sPrinterGroup.Add(objOther.PrinterGroup, objGroupedItems)
                    Else
                        objGroupedItems = CType(sPrinterGroup.Item(objOther.PrinterGroup), cGroupedItems)
                    End If
                    objGroupedItems.m_arrItems.Add(objOther)
                End If
            Next
        Else
            For Each objOther In m_arrOtherTestRecords
                If objOther Is Nothing = False Then
                    If sPrinterGroup.ContainsKey(iLastPrinterGroup) = False Then
                        objGroupedItems = New cGroupedItems
                        sPrinterGroup.Add(iLastPrinterGroup, objGroupedItems)

                    Else
                        objGroupedItems = CType(sPrinterGroup.Item(iLastPrinterGroup), cGroupedItems)

                    End If
                    objGroupedItems.m_arrItems.Add(objOther)
                End If
            Next
        End If
        Dim sEnum As IDictionaryEnumerator
        Dim objConsolidatedRec As cPluConsolidatedRec
        sEnum = sPrinterGroup.GetEnumerator
        While sEnum.MoveNext

            Dim de As DictionaryEntry
            de = sEnum.Current

            objGroupedItems = de.Value
            If objGroupedItems Is Nothing = False AndAlso objGroupedItems.m_arrItems Is Nothing = False AndAlso objGroupedItems.m_arrItems.Count > 0 Then
                'Process the plu and its condiments
                Dim szKey As String = String.Empty
                Dim szOtherKey As String = String.Empty
                Dim objLoopOther As cPluRec = Nothing

                objMainPlu = Nothing


                ' Same shallow copy and PLU-number sort as for PLU groups, so keys written to the
                ' copy are visible through the original list.
                Dim arrClone As ArrayList = objGroupedItems.m_arrItems.Clone
                Dim objTestRecord As New cPluRec
                arrClone.Sort(objTestRecord)

                For Each objLoopOther In arrClone
                    If objLoopOther Is Nothing = False Then
                        objLoopOther.KeyUsed = objLoopOther.GetKey(m_bIncDescriptionInKey, m_bIncludeSeatNoForKey, Me.m_bConsolidate)
                        If objLoopOther.IsMainPlu = True Then
                            objMainPlu = objLoopOther
                            szKey += objLoopOther.KeyUsed & ":"
                        Else
                            szOtherKey += objLoopOther.KeyUsed & ":"
                        End If
                    End If
                Next

                szKey += szOtherKey

                If objMainPlu Is Nothing = False Then
                    If m_arrPluMainRecords.Contains(szKey) Then
                        objConsolidatedRec = CType(m_arrPluMainRecords.Item(szKey), cPluConsolidatedRec)
                        objConsolidatedRec.Quantity += objMainPlu.Quantity
                        objConsolidatedRec.Value += objMainPlu.Value
                        objConsolidatedRec.CompValue += objMainPlu.CompValue
                        objConsolidatedRec.TotalValueExcludingComps += objMainPlu.TotalValueIgnoreComps

                        If objConsolidatedRec.TransItem IsNot Nothing Then
                            objConsolidatedRec.TransItem.Quantity += objMainPlu.Quantity
                            objConsolidatedRec.TransItem.CompValue += objMainPlu.CompValue
                            objConsolidatedRec.TransItem.TotalValueIgnoreComps += objMainPlu.TotalValueIgnoreComps
                        End If

                        For Each objLoopOther In objGroupedItems.m_arrItems
                            If objLoopOther Is Nothing = False Then
                                If objLoopOther.IsMainPlu = False Then
                                    objConsolidatedRec.AddUpdateCondimentItem(objLoopOther, m_bIncDescriptionInKey, m_bIncludeSeatNoForKey, m_bConsolidate, Me.CondimentsAddQty)
                                End If
                            End If
                        Next

                    Else
                        objConsolidatedRec = New cPluConsolidatedRec(objMainPlu, szKey)
                        objConsolidatedRec.Quantity = objMainPlu.Quantity
                        objConsolidatedRec.Value = objMainPlu.Value
                        objConsolidatedRec.CompValue = objMainPlu.CompValue
                        objConsolidatedRec.TotalValueExcludingComps = objMainPlu.TotalValueIgnoreComps
                        objConsolidatedRec.PluWeight = objMainPlu.PluWeight

                        For Each objLoopOther In objGroupedItems.m_arrItems
                            If objLoopOther Is Nothing = False Then
                                objConsolidatedRec.AddItem(objLoopOther)
                            End If
                        Next
                        m_arrPluMainRecords.AddItem(szKey, objConsolidatedRec)
                    End If
                Else
                    For Each objLoopOther In objGroupedItems.m_arrItems
                        If objLoopOther Is Nothing = False Then
                            ' Rebuilds the key per line as in the PLU path. With Consolidate off
                            ' each call yields a new GUID, so every such line becomes its own
                            ' record.
                            szKey = objLoopOther.GetKey(m_bIncDescriptionInKey, Me.m_bIncludeSeatNoForKey, Me.m_bConsolidate)
                            If m_arrPluMainRecords.Contains(szKey) Then
                                objConsolidatedRec = CType(m_arrPluMainRecords.Item(szKey), cPluConsolidatedRec)
                                objConsolidatedRec.Quantity += objLoopOther.Quantity
                                objConsolidatedRec.Value += objLoopOther.Value
                                objConsolidatedRec.CompValue += objLoopOther.CompValue
                                objConsolidatedRec.TotalValueExcludingComps += objLoopOther.TotalValueIgnoreComps
                                If objConsolidatedRec.TransItem IsNot Nothing Then
                                    objConsolidatedRec.TransItem.Quantity += objLoopOther.Quantity
                                    objConsolidatedRec.TransItem.CompValue += objLoopOther.CompValue
                                    objConsolidatedRec.TransItem.TotalValueIgnoreComps += objLoopOther.TotalValueIgnoreComps
                                End If
                            Else
                                objConsolidatedRec = New cPluConsolidatedRec(objLoopOther, szKey)
                                objConsolidatedRec.Quantity = objLoopOther.Quantity
                                objConsolidatedRec.Value = objLoopOther.Value
                                objConsolidatedRec.CompValue = objLoopOther.CompValue
                                objConsolidatedRec.TotalValueExcludingComps = objLoopOther.TotalValueIgnoreComps
                                objConsolidatedRec.PluWeight = objLoopOther.PluWeight
                                m_arrPluMainRecords.AddItem(szKey, objConsolidatedRec)
                            End If
                        End If
                    Next
                End If

            End If
        End While
        ' Cleared after the pass, leaving the buffer empty for the next other line.
        m_arrOtherTestRecords.Clear()
    End Sub

    ''' <summary>
    ''' Public flush to call after the last line, so the final buffered main item and its condiments
    ''' reach the results. Buffers that are Nothing or empty are skipped, so extra calls do nothing.
    ''' </summary>
    Public Sub CompleteItemBasket()
        'Complete the PLUs
        If m_arrPluTestRecords Is Nothing = False AndAlso m_arrPluTestRecords.Count > 0 Then
            CompletePLURecords()
        End If
        'Complete the others
        If m_arrOtherTestRecords Is Nothing = False AndAlso m_arrOtherTestRecords.Count > 0 Then
            CompleteOtherRecords()
        End If
    End Sub

    ''' <summary>
    ''' Sorts by main PLU number using a separate comparer instance at its default SortOrder, so
    ''' this instance's SortOrder setting is not used here. The new ArrayList is replaced by the
    ''' list from Items before sorting.
    ''' </summary>
    Public ReadOnly Property SortedItems() As ArrayList
        Get
            Dim objCOnsolidatedComparer As New cPluConsolidator(m_bIncDescriptionInKey, m_bIncludeSeatNoForKey, m_bUsePrintGroups, Me.CondimentsAddQty, Me.ConsolidateCondiments, Me.Consolidate)
            Dim arrClone As New ArrayList
            arrClone = m_arrPluMainRecords.Items
            arrClone.Sort(objCOnsolidatedComparer)
            Return arrClone
        End Get
    End Property

    ''' <summary>
    ''' Returns the consolidated records as the collection gives them, without sorting.
    ''' </summary>
    Public ReadOnly Property Items() As ArrayList
        Get
            Return Me.m_arrPluMainRecords.Items
        End Get
    End Property

    ''' <summary>
    ''' Sorts by the LineNo of each record's first main item, which follows the order of first sale
    ''' only for lines fed in through the cTransItem overload.
    ''' </summary>
    Public ReadOnly Property OrderedItems() As ArrayList
        Get
            Dim objCOnsolidatedComparer As New cPluConsolidator(m_bIncDescriptionInKey, m_bIncludeSeatNoForKey, m_bUsePrintGroups, Me.CondimentsAddQty, Me.ConsolidateCondiments, Me.Consolidate)
            objCOnsolidatedComparer.SortOrder = cPluConsolidator.eSortOrder.eLineSeq
            Dim arrClone As New ArrayList
            arrClone = m_arrPluMainRecords.Items
            arrClone.Sort(objCOnsolidatedComparer)
            Return arrClone
        End Get
    End Property
#End Region

End Class
