''' <summary>
''' Decodes one packed number into receipt and kitchen-printer options. Flag keeps the raw
''' number so it can be stored back unchanged.
''' </summary>
Public Class cPrinterControlFlags

    ''' <summary>
    ''' The option fields are written only by the two InitFlags overloads and read only through the
    ''' matching read-only properties, so callers see the result of the last decode. Before any
    ''' InitFlags call they hold the Boolean default of False.
    ''' </summary>
    Private m_bDontShowOnReceiptIfZeroValue As Boolean
    Private m_bPrintInRedOnKP As Boolean
    Private m_bPrintDblHeight As Boolean
    Private m_bPrintDblWidth As Boolean

    Private m_bPrintInRedOnKP_WhenCondiment As Boolean
    Private m_bPrintDblHeight_WhenCondiment As Boolean
    Private m_bPrintDblWidth_WhenCondiment As Boolean
    Private m_bIfCondimentUseOwnKP As Boolean
    ''' <summary>
    ''' Each overload stores the raw number here before decoding, so Flag returns exactly what was
    ''' read or passed in. It is not rebuilt from the option fields.
    ''' </summary>
    Private m_lFlag As Long
    Private m_bPrintInBoldOnKP_WhenCondiment As Boolean
    Private m_bPrintInBoldOnKP As Boolean
    Private m_bCompulsoryReceipt As Boolean
    Private m_bExtraReceiptWithSignature As Boolean
    Private m_bConsolidateCondimentItemsOnReceipt As Boolean
    ''' <summary>
    ''' The explicit False equals the Boolean default, so this field starts out like its neighbours.
    ''' </summary>
    Private m_bPrintReceiptDescriptionUnderDescription As Boolean = False

    ''' <summary>
    ''' This option goes in the thirteenth argument slot of the decode call, just before
    ''' ConsolidateCondimentItemsOnReceipt.
    ''' </summary>
    Public ReadOnly Property PrintReceiptDescriptionUnderDescription As Boolean
        Get
            Return m_bPrintReceiptDescriptionUnderDescription
        End Get
    End Property

    ''' <summary>
    ''' Return this value when saving the options back. Any bits beyond the fourteen option
    ''' positions stay in it unchanged.
    ''' </summary>
    Public ReadOnly Property Flag As Long
        Get
            Return m_lFlag
        End Get
    End Property

    Public ReadOnly Property IfCondimentUseOwnKP() As Boolean
        Get
            Return m_bIfCondimentUseOwnKP
        End Get
    End Property

    Public ReadOnly Property CompulsoryReceipt() As Boolean
        Get
            Return m_bCompulsoryReceipt
        End Get
    End Property

    Public ReadOnly Property ExtraReceiptWithSignature() As Boolean
        Get
            Return m_bExtraReceiptWithSignature
        End Get
    End Property

    Public ReadOnly Property ConsolidateCondimentItemsOnReceipt() As Boolean
        Get
            Return m_bConsolidateCondimentItemsOnReceipt
        End Get
    End Property

    ''' <summary>
    ''' This option goes in the tenth argument slot, right after PrintInBoldOnKP, though its field
    ''' is declared first.
    ''' </summary>
    Public ReadOnly Property PrintInBoldOnKPWhenCondiment() As Boolean
        Get
            Return m_bPrintInBoldOnKP_WhenCondiment
        End Get
    End Property

    Public ReadOnly Property PrintInRedOnKPWhenCondiment() As Boolean
        Get
            Return m_bPrintInRedOnKP_WhenCondiment
        End Get
    End Property

    Public ReadOnly Property PrintDblWidthWhenCondiment() As Boolean
        Get
            Return m_bPrintDblWidth_WhenCondiment
        End Get
    End Property

    Public ReadOnly Property PrintDblHeightWhenCondiment() As Boolean
        Get
            Return m_bPrintDblHeight_WhenCondiment
        End Get
    End Property

    ''' <summary>
    ''' The plain and the when-condiment styling options are separate fields filled from separate
    ''' argument slots. A caller has to pick the right property for the item kind.
    ''' </summary>
    Public ReadOnly Property PrintDblHeight() As Boolean
        Get
            Return m_bPrintDblHeight
        End Get
    End Property

    Public ReadOnly Property PrintDblWidth() As Boolean
        Get
            Return m_bPrintDblWidth
        End Get
    End Property

    Public ReadOnly Property DontShowOnReceiptIfZeroValue() As Boolean
        Get
            Return m_bDontShowOnReceiptIfZeroValue
        End Get
    End Property

    Public ReadOnly Property PrintInRedOnKP() As Boolean
        Get
            Return m_bPrintInRedOnKP
        End Get
    End Property

    Public ReadOnly Property PrintInBoldOnKP() As Boolean
        Get
            Return m_bPrintInBoldOnKP
        End Get
    End Property

    ''' <summary>
    ''' The recordset supplies the number, and the caller names the column in szField. This lets the
    ''' same class decode any column that uses this packing.
    ''' </summary>
    Public Sub InitFlags(ByVal objRecSet As cRecordset, ByVal szField As String)
        ' The value is read as Long through cRecordset.LongValue before decoding, so Flag matches
        ' the stored column.
        m_lFlag = objRecSet.LongValue(szField)

        ' The argument order decides which bit feeds which option. Bold comes before
        ' bold-when-condiment, and UnderDescription comes before Consolidate, unlike the field
        ' order. Both InitFlags overloads must pass the arguments in the same order.
        cRecordset.ConvertDecimalToFlag(m_lFlag, m_bDontShowOnReceiptIfZeroValue, m_bPrintInRedOnKP, m_bPrintDblHeight, m_bPrintDblWidth,
                                               m_bPrintInRedOnKP_WhenCondiment, m_bPrintDblHeight_WhenCondiment, m_bPrintDblWidth_WhenCondiment, m_bIfCondimentUseOwnKP,
                                               m_bPrintInBoldOnKP, m_bPrintInBoldOnKP_WhenCondiment, m_bCompulsoryReceipt, m_bExtraReceiptWithSignature,
                                               m_bPrintReceiptDescriptionUnderDescription, m_bConsolidateCondimentItemsOnReceipt)
    End Sub

    ''' <summary>
    ''' Same decoding as the recordset overload, for a number already in hand. The argument list
    ''' must stay identical to the other overload.
    ''' </summary>
    Public Sub InitFlags(lValue As Long)
        ' The value is stored as given, so Flag round-trips even when the caller built the number
        ' by hand.
        m_lFlag = lValue

        ' This list of fourteen option fields must match the other overload slot for slot. A
        ' swapped pair would silently move two options onto each other's bits, and reading from a
        ' recordset or from a number would then disagree.
        cRecordset.ConvertDecimalToFlag(m_lFlag, m_bDontShowOnReceiptIfZeroValue, m_bPrintInRedOnKP, m_bPrintDblHeight, m_bPrintDblWidth,
                        m_bPrintInRedOnKP_WhenCondiment, m_bPrintDblHeight_WhenCondiment, m_bPrintDblWidth_WhenCondiment, m_bIfCondimentUseOwnKP,
                        m_bPrintInBoldOnKP, m_bPrintInBoldOnKP_WhenCondiment, m_bCompulsoryReceipt, m_bExtraReceiptWithSignature,
                        m_bPrintReceiptDescriptionUnderDescription, m_bConsolidateCondimentItemsOnReceipt)
    End Sub

End Class
