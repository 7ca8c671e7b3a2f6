''' <summary>
''' Holds one PLU record's settings in memory, filled either by column position from a result set
''' (InitFromSqlCeResultSet) or by column name from a cRecordset (InitFromDatabase); both loaders
''' unpack packed integer columns into many Boolean members through cRecordset.ConvertDecimalToFlag.
''' Trigger lists and per-unit SendToKP/SendToKV choices live in sparse dictionaries whose setters
''' keep only non-zero or True values, so absent keys read back as 0 or False. Several getters
''' normalise their backing fields when read, and the priority-printer getters depend on the current
''' SendToKP/SendToKV state. PrinterControlFlags and the condiment-list properties build new lookup
''' objects and query their caches on every read rather than storing the results.
''' </summary>
Public Class cPluRec
    ''' <summary>
    ''' Chooses which level PrinterControlFlags reads its flags from; each group level falls back to
    ''' the level below it when its record is not found, ending at this PLU's own flags.
    ''' </summary>
    Public Enum eUsePrinterControlFlags
        eUSEPLU
        eUSESALESGROUP
        eUSEMAJORGROUP
        eUSEPRIMARYGROUP
    End Enum

    Public m_lPluNo As Long
    Private m_szDescription As String = String.Empty

    Public m_dValue As Double
    Public m_iSalesGroup As Integer
    Private m_iQSRItemType As Integer
    ''' <summary>
    ''' Key is the trigger-list position (0 to 9 as loaded), value is the list number; the
    ''' TriggerList setter keeps only non-zero values here, so a missing key means "no list at that
    ''' position".
    ''' </summary>
    Private m_arrTriggerLists As New Dictionary(Of Byte, Integer)
    ''' <summary>
    ''' Key is the KP unit number (1 to 16 as loaded); entries are only added with True and removed
    ''' when set False, so every stored value is True and a missing key reads as False.
    ''' </summary>
    Private m_arrSendToKP As New Dictionary(Of Byte, Boolean)
    ''' <summary>
    ''' Same rules as m_arrSendToKP, keyed by KV unit number.
    ''' </summary>
    Private m_arrSendToKV As New Dictionary(Of Byte, Boolean)
    Public m_bAllowZeroPriceSale As Boolean
    Public m_bAllowPriceOveride As Boolean
    Public m_iPrinterGroup As Integer

    Private m_szModifier1Prefix As String
    ''' <summary>
    ''' Created with the object so PrinterControlFlags can always return it as the last fallback;
    ''' the loaders fill it through InitFlags.
    ''' </summary>
    Private m_objPrinterControlFlags As New cPrinterControlFlags()
    Public m_bManualMessage As Boolean
    Public m_bUseLastPluPrintGroupAndKP As Boolean
    Public m_bDisabled As Boolean
    Public m_lAgeLimit As Integer
    Public m_bIsWeightPlu As Boolean
    Public m_iMaxQtyPerSale As Integer
    Public m_lRoomChargeCode As Long
    Public m_lKeyboardGroup As Long
    Public m_lPromptGroup As Long
    Public m_bDontShowOnRearDispIfZero As Boolean
    Public m_bPluDoesNotEffectQty As Boolean
    Public m_bCompulsoryCovers As Boolean
    Public m_bPluIsNegativeValue As Boolean
    Public m_bStockCountDownUseStockQty As Boolean
    Public m_bAutoShowNotes As Boolean
    Public m_iTicketsToPrint As Integer

    Public m_eCreditPluType As cTransItem.eCreditType
    Public m_bAllowPluEditFromFunction As Boolean
    Public m_bAddToKVStats As Boolean

    ''' <summary>
    ''' Stored from an integer column with no range check, so a value outside the enum reaches the
    ''' Case Else branch of PrinterControlFlags.
    ''' </summary>
    Public m_eUsePrinterControlFlags As eUsePrinterControlFlags
    Public m_szAltKPDescription As String = String.Empty
    Private m_szAltReceiptDescription As String 'So dealer can use different names on Till and Customer Receipt
    Public m_lPluOptionsList As Long
    Public m_lMinMultiPly As Long
    Public m_lMaxMultiPly As Long
    Public m_bItemInsertedUnderSelected As Boolean
    Public m_lNonLoopCondimentAfterXItems As Long
    Public m_bNoLoyaltyPointsOnItem As Boolean
    Public m_bNoModifiersAllowed As Boolean
    ''' <summary>
    ''' Kept in 0 to 16 by the property setter; the getter also reports 0 unless SendToKP is True
    ''' for this unit.
    ''' </summary>
    Private m_iKPPriorityPrinter As Integer = 0
    ''' <summary>
    ''' Same range and SendToKV check as m_iKPPriorityPrinter.
    ''' </summary>
    Private m_iKVPriorityPrinter As Integer = 0
    Private m_bIfCondimentUseMainPLUQty As Boolean
    Public m_bDontShowInPluSearch As Boolean
    ''' <summary>
    ''' Read through ReportQtyFactor, which raises any value below 1 to 1.
    ''' </summary>
    Private m_iReportQtyFactor As Integer
    Private m_bChainSellLists As Boolean = False
    Private m_dMinOpenValue As Double = 0.0
    Private m_dMaxOpenValue As Double = 0.0
    Private m_bTreatAsCondiment As Boolean = False
    Private m_lBonusPoints As Integer = 0
    Private m_lTaxCode As Integer = 0
    Private m_bCompulsoryBills As Boolean = False
    Private m_bCompulsoryTables As Boolean = False
    Private m_dChargeMinutes As Decimal = 0
    Private m_iPlayLinkGroup As Integer = 0
    Private m_dCookingTimeMins As Double = 0.0
    Private m_bPluPriceIsMaxCondimentPrice As Boolean 'bit (1) not null, -- If set then Main Item Price becomes the max price of its condiments
    Private m_bIsMessagePLU As Boolean 'bit (1) not null, -- Is this a message PLU not a real PLU
    Private m_bHideOnOrderGenie As Boolean 'bit(1) not null,	
    Private m_szSecondaryReceiptDesc As String
    Private m_dCoversFactor As Double
    Private m_iEmployeePoints As Integer
    Private m_szModifier1Suffix As String
    Private m_bIsMealDeal As Boolean
    Private m_iShelfLife As Integer
    Private m_iDRSValue As Integer

    ''' <summary>
    ''' Has no setter; only the two loaders assign the backing field.
    ''' </summary>
    Public ReadOnly Property QSRItemType As Integer
        Get
            Return m_iQSRItemType
        End Get
    End Property

    Public Property EmployeePoints As Integer
        Get
            Return m_iEmployeePoints
        End Get
        Set(ByVal value As Integer)
            m_iEmployeePoints = value
        End Set
    End Property

    Public Property CoversFactor As Double
        Get
            Return m_dCoversFactor
        End Get
        Set(ByVal value As Double)
            m_dCoversFactor = value
        End Set
    End Property

    Public Property SecondaryReceiptDesc As String
        Get
            ' Returns an empty string rather than Nothing when no secondary description was
            ' loaded, without changing the stored field.
            If m_szSecondaryReceiptDesc Is Nothing Then
                Return String.Empty
            Else
                Return m_szSecondaryReceiptDesc
            End If
        End Get
        Set(ByVal value As String)
            m_szSecondaryReceiptDesc = value
        End Set
    End Property

    Public Property CookingTimeMins As Double
        Get
            Return m_dCookingTimeMins
        End Get
        Set(ByVal value As Double)
            m_dCookingTimeMins = value
        End Set
    End Property

    Public Property IsMessagePLU As Boolean
        Get
            Return m_bIsMessagePLU
        End Get
        Set(ByVal value As Boolean)
            m_bIsMessagePLU = value
        End Set
    End Property

    Public Property HideOnOrderGenie As Boolean
        Get
            Return m_bHideOnOrderGenie
        End Get
        Set(ByVal value As Boolean)
            m_bHideOnOrderGenie = value
        End Set
    End Property

    Public Property PluPriceIsMaxCondimentPrice As Boolean
        Get
            Return m_bPluPriceIsMaxCondimentPrice
        End Get
        Set(ByVal value As Boolean)
            m_bPluPriceIsMaxCondimentPrice = value
        End Set
    End Property

    Public Property PlayLinkGroup As Integer
        Get
            Return m_iPlayLinkGroup
        End Get
        Set(ByVal value As Integer)
            m_iPlayLinkGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Declared Default, so rec(3) on an instance means rec.TriggerList(3); positions are Byte keys
    ''' into m_arrTriggerLists.
    ''' </summary>
    Public Default Property TriggerList(ByVal iListPos As Byte) As Integer
        Get
            ' A position with no entry reads as 0, which is the same value that removes an entry
            ' in the setter.
            If m_arrTriggerLists.ContainsKey(iListPos) Then
                Return m_arrTriggerLists.Item(iListPos)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            ' Keeps the dictionary sparse: writing 12 to an empty position adds it, writing 15
            ' over 12 replaces it, writing 0 removes it, and writing 0 to an empty position does
            ' nothing; negative numbers are stored like any other non-zero value.
            If m_arrTriggerLists.ContainsKey(iListPos) Then
                If value <> m_arrTriggerLists.Item(iListPos) Then
                    If value <> 0 Then
                        m_arrTriggerLists.Item(iListPos) = value
                    Else
                        m_arrTriggerLists.Remove(iListPos)
                    End If
                End If
            Else
                If value <> 0 Then
                    m_arrTriggerLists.Add(iListPos, value)
                End If
            End If
        End Set
    End Property


    Public Property ChargeMinutes As Decimal
        Get
            Return m_dChargeMinutes
        End Get
        Set(ByVal value As Decimal)
            m_dChargeMinutes = value
        End Set
    End Property

    ''' <summary>
    ''' Per-unit flag indexed by KP unit number; reading a unit never set returns False.
    ''' </summary>
    Public Property SendToKP(ByVal iKpNo As Byte) As Boolean
        Get
            If m_arrSendToKP.ContainsKey(iKpNo) Then
                Return m_arrSendToKP.Item(iKpNo)
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Setting True adds or keeps the key and setting False removes it, so the dictionary
            ' only ever holds True values and repeated writes of the same value change nothing.
            If m_arrSendToKP.ContainsKey(iKpNo) Then
                If value <> m_arrSendToKP.Item(iKpNo) Then
                    If value = True Then
                        m_arrSendToKP.Item(iKpNo) = value
                    Else
                        m_arrSendToKP.Remove(iKpNo)
                    End If
                End If
            Else
                If value = True Then
                    m_arrSendToKP.Add(iKpNo, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors SendToKP for KV units, with the same add-on-True and remove-on-False rules.
    ''' </summary>
    Public Property SendToKV(ByVal iKvNo As Byte) As Boolean
        Get
            If m_arrSendToKV.ContainsKey(iKvNo) Then
                Return m_arrSendToKV.Item(iKvNo)
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If m_arrSendToKV.ContainsKey(iKvNo) Then
                If value <> m_arrSendToKV.Item(iKvNo) Then
                    If value = True Then
                        m_arrSendToKV.Item(iKvNo) = value
                    Else
                        m_arrSendToKV.Remove(iKvNo)
                    End If
                End If
            Else
                If value = True Then
                    m_arrSendToKV.Add(iKvNo, value)
                End If
            End If
        End Set
    End Property

    Public Property TaxCode As Integer
        Get
            ' A negative stored code is overwritten with 0 on read, so the getter changes the
            ' field as a side effect; the setter itself accepts negatives.
            If m_lTaxCode < 0 Then
                m_lTaxCode = 0
            End If

            Return m_lTaxCode
        End Get

        Set(ByVal value As Integer)
            m_lTaxCode = value
        End Set
    End Property

    Public Property BonusPoints As Integer
        Get
            ' Same read-time clamp as TaxCode: a negative stored value becomes 0 and stays 0.
            If m_lBonusPoints < 0 Then
                m_lBonusPoints = 0
            End If

            Return m_lBonusPoints
        End Get

        Set(ByVal value As Integer)
            m_lBonusPoints = value
        End Set
    End Property

    Public Property TreatAsCondiment As Boolean
        Get
            Return m_bTreatAsCondiment
        End Get

        Set(ByVal value As Boolean)
            m_bTreatAsCondiment = value
        End Set
    End Property

    Public Property CompulsoryBills As Boolean
        Get
            Return m_bCompulsoryBills
        End Get

        Set(ByVal value As Boolean)
            m_bCompulsoryBills = value
        End Set
    End Property

    Public Property CompulsoryTables As Boolean
        Get
            Return m_bCompulsoryTables
        End Get

        Set(ByVal value As Boolean)
            m_bCompulsoryTables = value
        End Set
    End Property

    Public Property MaxOpenValue As Double
        Get
            Return m_dMaxOpenValue
        End Get

        Set(ByVal value As Double)
            m_dMaxOpenValue = value
        End Set
    End Property

    Public Property MinOpenValue As Double
        Get
            Return m_dMinOpenValue
        End Get

        Set(ByVal value As Double)
            m_dMinOpenValue = value
        End Set
    End Property

    ''' <summary>
    ''' Has no setter; only the Flag2 unpacking in the loaders assigns m_bChainSellLists.
    ''' </summary>
    Public ReadOnly Property ChainSellLists As Boolean
        Get
            Return m_bChainSellLists
        End Get
    End Property

    Public Property ReportQtyFactor As Integer
        Get
            ' Any factor below 1, such as 0 or -3, is stored back as 1, so callers that multiply
            ' or divide by it never see zero or a negative value.
            If m_iReportQtyFactor < 1 Then m_iReportQtyFactor = 1
            Return m_iReportQtyFactor
        End Get
        Set(ByVal value As Integer)
            m_iReportQtyFactor = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the field as loaded from the Flag2 bits; there is no setter.
    ''' </summary>
    Public ReadOnly Property CondimentUseMainPLUQty As Boolean
        Get
            If m_bIfCondimentUseMainPLUQty Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property KPPriorityPrinter As Integer
        Get
            ' Out-of-range values are written back as 0 before use, so 0 means "no priority
            ' printer".
            If m_iKPPriorityPrinter > 16 Then m_iKPPriorityPrinter = 0
            If m_iKPPriorityPrinter < 0 Then m_iKPPriorityPrinter = 0

            ' A priority unit counts only while this PLU is also sent to that KP: stored 5 with
            ' SendToKP(5) False returns 0, and with SendToKP(5) True returns 5; later SendToKP
            ' changes alter the result without touching the field.
            If m_iKPPriorityPrinter > 0 Then
                ' The value is already between 1 and 16 here, so it fits in a Byte for the
                ' SendToKP key.
                If Me.SendToKP(CByte(m_iKPPriorityPrinter)) = True Then
                    Return m_iKPPriorityPrinter
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            ' The setter maps anything above 16 or below 0 to 0, so loading 20 stores 0 rather
            ' than raising an error.
            If value > 16 Then value = 0
            If value < 0 Then value = 0
            m_iKPPriorityPrinter = value
        End Set
    End Property

    ''' <summary>
    ''' Same clamping and gating as KPPriorityPrinter, but checked against SendToKV.
    ''' </summary>
    Public Property KVPriorityPrinter As Integer
        Get
            If m_iKVPriorityPrinter > 16 Then m_iKVPriorityPrinter = 0
            If m_iKVPriorityPrinter < 0 Then m_iKVPriorityPrinter = 0

            If m_iKVPriorityPrinter > 0 Then
                If Me.SendToKV(CByte(m_iKVPriorityPrinter)) = True Then
                    Return m_iKVPriorityPrinter
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If value > 16 Then value = 0
            If value < 0 Then value = 0
            m_iKVPriorityPrinter = value
        End Set
    End Property

    Public ReadOnly Property HasCondimentLists As Boolean
        Get
            ' A new cKeyboardHead is created on each read and its cache queried, so the answer
            ' reflects whatever that cache holds at call time.
            Dim objKeyHead As New cKeyboardHead
            Dim rec As cKeyboardHeadRec

            'First check that the keyboards exist
            For Each keyval As KeyValuePair(Of Byte, Integer) In m_arrTriggerLists
                ' Positions holding a negative list number are skipped; only positive numbers are
                ' looked up.
                If keyval.Value > 0 Then
                    ' Returns True on the first trigger list that resolves to a main-keyboard
                    ' record, so a list number with no matching keyboard does not count.
                    rec = objKeyHead.FindCache(cKeyboardHeadRec.eKeyBoardType.eMainKeyboard, keyval.Value)
                    If Not rec Is Nothing Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh list on each read containing one record per positive trigger list number that
    ''' FindCache resolves; unresolved numbers are dropped, and an empty list comes back when none
    ''' resolve.
    ''' </summary>
    Public ReadOnly Property CondimentLists As List(Of cKeyboardHeadRec)
        Get
            Dim objKeyHead As New cKeyboardHead
            Dim rec As cKeyboardHeadRec
            Dim res As New List(Of cKeyboardHeadRec)

            ' Records are added in dictionary enumeration order, not sorted by position, and a
            ' list number held at two positions is looked up and added once for each.
            For Each keyval As KeyValuePair(Of Byte, Integer) In m_arrTriggerLists
                If keyval.Value > 0 Then
                    rec = objKeyHead.FindCache(cKeyboardHeadRec.eKeyBoardType.eMainKeyboard, keyval.Value)
                    If Not rec Is Nothing Then
                        res.Add(rec)
                    End If
                End If
            Next

            Return res
        End Get
    End Property

    Public ReadOnly Property KPDescription As String
        Get
            ' Falls back to the raw m_szDescription field, not the Description property, so an
            ' unnamed PLU yields Nothing or an empty string here rather than "PLU n".
            If m_szAltKPDescription Is Nothing Then
                Return m_szDescription
            ElseIf m_szAltKPDescription.Length() < 1 Then
                Return m_szDescription
            End If

            Return m_szAltKPDescription
        End Get
    End Property

    Public ReadOnly Property ReceiptDescription As String
        Get
            ' Uses the same fallback as KPDescription: Nothing or an empty alternative receipt
            ' description means the main description field is returned.
            If m_szAltReceiptDescription Is Nothing Then
                Return m_szDescription
            ElseIf m_szAltReceiptDescription.Length() < 1 Then
                Return m_szDescription
            End If

            Return m_szAltReceiptDescription
        End Get
    End Property

    Public ReadOnly Property PrinterControlFlags As cPrinterControlFlags
        Get
            ' Each group level is looked up afresh through its cache on every read; nothing is
            ' stored on this object.
            Select Case m_eUsePrinterControlFlags
                Case eUsePrinterControlFlags.eUSEPLU
                    Return m_objPrinterControlFlags

                ' Sales-group level: uses the sales group's flags when m_iSalesGroup resolves,
                ' otherwise this PLU's own flags.
                Case eUsePrinterControlFlags.eUSESALESGROUP
                    Dim objSalesGroup As New cSalesGroups
                    Dim objSalesGroupRec As cSalesGroupRec

                    objSalesGroupRec = objSalesGroup.FindCache(m_iSalesGroup)

                    If (objSalesGroupRec IsNot Nothing) Then
                        Return objSalesGroupRec.PrinterControlFlags
                    Else
                        Return m_objPrinterControlFlags
                    End If

                ' Major-group level walks PLU to sales group to major group, using the deepest
                ' record found: no sales group gives the PLU's flags, a sales group without a
                ' major group gives the sales group's flags.
                Case eUsePrinterControlFlags.eUSEMAJORGROUP
                    Dim objSalesGroup As New cSalesGroups
                    Dim objSalesGroupRec As cSalesGroupRec
                    Dim objMajorGroups As New cMajorGroups
                    Dim objMajorGroupRec As cMajorGroupRec

                    objSalesGroupRec = objSalesGroup.FindCache(m_iSalesGroup)

                    If (objSalesGroupRec IsNot Nothing) Then
                        objMajorGroupRec = objMajorGroups.FindCache(objSalesGroupRec.m_iMajorGroup)

                        If (objMajorGroupRec IsNot Nothing) Then
                            Return objMajorGroupRec.PrinterControlFlags
                        Else
                            Return objSalesGroupRec.PrinterControlFlags
                        End If
                    End If

                    ' Reached only when the sales group lookup returned Nothing.
                    Return m_objPrinterControlFlags

                ' Primary-group level extends the same chain one step further, falling back one
                ' level at each missing record.
                Case eUsePrinterControlFlags.eUSEPRIMARYGROUP
                    Dim objSalesGroup As New cSalesGroups
                    Dim objSalesGroupRec As cSalesGroupRec
                    Dim objMajorGroups As New cMajorGroups
                    Dim objMajorGroupRec As cMajorGroupRec
                    Dim objPrimaryGroups As New cPrimaryGroups
                    Dim objPrimaryGroupsRec As cPrimaryGroupsRec

                    objSalesGroupRec = objSalesGroup.FindCache(m_iSalesGroup)

                    If (objSalesGroupRec IsNot Nothing) Then
                        objMajorGroupRec = objMajorGroups.FindCache(objSalesGroupRec.m_iMajorGroup)

                        If (objMajorGroupRec IsNot Nothing) Then
                            ' The primary group number comes from the major group record, so a
                            ' missing major group stops the walk at the sales group.
                            objPrimaryGroupsRec = objPrimaryGroups.FindCache(objMajorGroupRec.m_lPrimaryGroup)

                            If (objPrimaryGroupsRec IsNot Nothing) Then
                                Return objPrimaryGroupsRec.PrinterControlFlags
                            Else
                                Return objMajorGroupRec.PrinterControlFlags
                            End If
                        Else
                            Return objSalesGroupRec.PrinterControlFlags
                        End If
                    End If

                    Return m_objPrinterControlFlags

                ' Catches any integer cast into the enum that matches no named member, for example
                ' 7, and returns this PLU's own flags.
                Case Else
                    Return m_objPrinterControlFlags
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Loads every member by fixed column ordinal, so the result set's column order must match
    ''' these positions exactly; lPluNo supplies the PLU number instead of a column.
    ''' </summary>
    Public Sub InitFromSqlCeResultSet(ByRef lPluNo As Long, ByRef objRec As cRecordset)
        Dim lTemp As Long
        Dim bSendToKPVal1 As Boolean
        Dim bSendToKPVal2 As Boolean
        Dim bSendToKPVal3 As Boolean
        Dim bSendToKPVal4 As Boolean
        Dim bSendToKPVal5 As Boolean
        Dim bSendToKPVal6 As Boolean
        Dim bSendToKPVal7 As Boolean
        Dim bSendToKPVal8 As Boolean
        Dim bSendToKPVal9 As Boolean
        Dim bSendToKPVal10 As Boolean
        Dim bSendToKPVal11 As Boolean
        Dim bSendToKPVal12 As Boolean
        Dim bSendToKPVal13 As Boolean
        Dim bSendToKPVal14 As Boolean
        Dim bSendToKPVal15 As Boolean
        Dim bSendToKPVal16 As Boolean

        Dim bSendToKVVal1 As Boolean
        Dim bSendToKVVal2 As Boolean
        Dim bSendToKVVal3 As Boolean
        Dim bSendToKVVal4 As Boolean
        Dim bSendToKVVal5 As Boolean
        Dim bSendToKVVal6 As Boolean
        Dim bSendToKVVal7 As Boolean
        Dim bSendToKVVal8 As Boolean
        Dim bSendToKVVal9 As Boolean
        Dim bSendToKVVal10 As Boolean
        Dim bSendToKVVal11 As Boolean
        Dim bSendToKVVal12 As Boolean
        Dim bSendToKVVal13 As Boolean
        Dim bSendToKVVal14 As Boolean
        Dim bSendToKVVal15 As Boolean
        Dim bSendToKVVal16 As Boolean

        m_lPluNo = lPluNo
        m_szDescription = objRec.OpenResultSetItemString(2)
        ' Convert.ToInt32 on a Decimal rounds a fractional value to the nearest even integer (2.5
        ' gives 2, 3.5 gives 4) and throws OverflowException outside the Int32 range; the same
        ' applies to every numeric read below.
        m_iSalesGroup = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(3))
        m_iPrinterGroup = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(4))
        ' Writes go through the TriggerList setter, so a zero column removes any entry already at
        ' that position instead of storing 0, which also lets a reused object be reloaded cleanly.
        TriggerList(0) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(5))
        TriggerList(1) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(6))
        TriggerList(2) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(7))
        TriggerList(3) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(8))
        TriggerList(4) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(9))
        TriggerList(5) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(10))
        TriggerList(6) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(11))
        TriggerList(7) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(12))
        TriggerList(8) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(13))
        TriggerList(9) = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(14))

        ' Column 15 holds the KP unit choices packed into one integer.
        lTemp = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(15))
        ' The locals are seeded from the current per-unit state before the unpacking call and
        ' written back after it.
        bSendToKPVal1 = SendToKP(1)
        bSendToKPVal2 = SendToKP(2)
        bSendToKPVal3 = SendToKP(3)
        bSendToKPVal4 = SendToKP(4)
        bSendToKPVal5 = SendToKP(5)
        bSendToKPVal6 = SendToKP(6)
        bSendToKPVal7 = SendToKP(7)
        bSendToKPVal8 = SendToKP(8)
        bSendToKPVal9 = SendToKP(9)
        bSendToKPVal10 = SendToKP(10)
        bSendToKPVal11 = SendToKP(11)
        bSendToKPVal12 = SendToKP(12)
        bSendToKPVal13 = SendToKP(13)
        bSendToKPVal14 = SendToKP(14)
        bSendToKPVal15 = SendToKP(15)
        bSendToKPVal16 = SendToKP(16)
        cRecordset.ConvertDecimalToFlag(lTemp, bSendToKPVal1, bSendToKPVal2, bSendToKPVal3, bSendToKPVal4, _
            bSendToKPVal5, bSendToKPVal6, bSendToKPVal7, bSendToKPVal8, bSendToKPVal9, bSendToKPVal10, _
            bSendToKPVal11, bSendToKPVal12, bSendToKPVal13, bSendToKPVal14, bSendToKPVal15, bSendToKPVal16)
        ' Writing back through SendToKP adds a key for each True local and removes the key for
        ' each False one, keeping the dictionary's only-True rule.
        SendToKP(16) = bSendToKPVal16
        SendToKP(15) = bSendToKPVal15
        SendToKP(14) = bSendToKPVal14
        SendToKP(13) = bSendToKPVal13
        SendToKP(12) = bSendToKPVal12
        SendToKP(11) = bSendToKPVal11
        SendToKP(10) = bSendToKPVal10
        SendToKP(9) = bSendToKPVal9
        SendToKP(8) = bSendToKPVal8
        SendToKP(7) = bSendToKPVal7
        SendToKP(6) = bSendToKPVal6
        SendToKP(5) = bSendToKPVal5
        SendToKP(4) = bSendToKPVal4
        SendToKP(3) = bSendToKPVal3
        SendToKP(2) = bSendToKPVal2
        SendToKP(1) = bSendToKPVal1

        lTemp = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(16))
        ' Argument order maps bit positions of the packed value to fields; it must match the Flag1
        ' unpacking in InitFromDatabase so both loaders give the same result.
        cRecordset.ConvertDecimalToFlag(lTemp, m_bAllowZeroPriceSale, m_bAllowPriceOveride, m_bManualMessage, _
            m_bUseLastPluPrintGroupAndKP, m_bIsWeightPlu, m_bAllowPluEditFromFunction, m_bPluDoesNotEffectQty, _
            m_bDontShowOnRearDispIfZero, m_bCompulsoryCovers, m_bPluIsNegativeValue, m_bStockCountDownUseStockQty, _
            m_bAddToKVStats, m_bAutoShowNotes, m_bItemInsertedUnderSelected, m_bNoLoyaltyPointsOnItem, _
            m_bNoModifiersAllowed)

        ' The printer control flags are unpacked into the PLU's own flags object; whether they are
        ' used depends on m_eUsePrinterControlFlags.
        m_objPrinterControlFlags.InitFlags(System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(17)))
        m_bDisabled = CBool(objRec.OpenResultSetItemBool(18))
        m_lAgeLimit = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(19))
        m_iMaxQtyPerSale = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(20))

        ' Column 21 packs the KV unit choices and is unpacked through the same seed, unpack and
        ' write-back sequence as the KP column.
        lTemp = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(21))
        bSendToKVVal1 = SendToKV(1)
        bSendToKVVal2 = SendToKV(2)
        bSendToKVVal3 = SendToKV(3)
        bSendToKVVal4 = SendToKV(4)
        bSendToKVVal5 = SendToKV(5)
        bSendToKVVal6 = SendToKV(6)
        bSendToKVVal7 = SendToKV(7)
        bSendToKVVal8 = SendToKV(8)
        bSendToKVVal9 = SendToKV(9)
        bSendToKVVal10 = SendToKV(10)
        bSendToKVVal11 = SendToKV(11)
        bSendToKVVal12 = SendToKV(12)
        bSendToKVVal13 = SendToKV(13)
        bSendToKVVal14 = SendToKV(14)
        bSendToKVVal15 = SendToKV(15)
        bSendToKVVal16 = SendToKV(16)
        cRecordset.ConvertDecimalToFlag(lTemp, bSendToKVVal1, bSendToKVVal2, bSendToKVVal3, bSendToKVVal4, _
                bSendToKVVal5, bSendToKVVal6, bSendToKVVal7, bSendToKVVal8, bSendToKVVal9, bSendToKVVal10, _
                bSendToKVVal11, bSendToKVVal12, bSendToKVVal13, bSendToKVVal14, bSendToKVVal15, bSendToKVVal16)
        SendToKV(16) = bSendToKVVal16
        SendToKV(15) = bSendToKVVal15
        SendToKV(14) = bSendToKVVal14
        SendToKV(13) = bSendToKVVal13
        SendToKV(12) = bSendToKVVal12
        SendToKV(11) = bSendToKVVal11
        SendToKV(10) = bSendToKVVal10
        SendToKV(9) = bSendToKVVal9
        SendToKV(8) = bSendToKVVal8
        SendToKV(7) = bSendToKVVal7
        SendToKV(6) = bSendToKVVal6
        SendToKV(5) = bSendToKVVal5
        SendToKV(4) = bSendToKVVal4
        SendToKV(3) = bSendToKVVal3
        SendToKV(2) = bSendToKVVal2
        SendToKV(1) = bSendToKVVal1



        m_lKeyboardGroup = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(22))
        m_lRoomChargeCode = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(23))
        m_lPromptGroup = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(24))
        ' The ordinals jump from 24 to 28 here; columns 25 to 27 are not read by this method.
        m_iTicketsToPrint = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(28)) 'New 26-03-01
        ' CType to an enum does not check range, so any integer is accepted and stored.
        m_eCreditPluType = CType(System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(29)), cTransItem.eCreditType) 'New 17-04-01
        m_eUsePrinterControlFlags = CType(System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(30)), eUsePrinterControlFlags) 'New 02-05-01
        m_szAltKPDescription = objRec.OpenResultSetItemString(31) 'New 03-05-01
        m_lMinMultiPly = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(32)) 'New 05-09-01
        m_lMaxMultiPly = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(33)) 'New 05-09-01
        m_lNonLoopCondimentAfterXItems = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(34)) 'New 05-09-01
        ' Goes through the KPPriorityPrinter setter, so a column value outside 0 to 16 is stored
        ' as 0.
        KPPriorityPrinter = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(35)) 'New 14-11-01

        lTemp = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(36)) '17-12-01
        ' Column 36 packs the second set of flags; the order must match the Flag2 unpacking in
        ' InitFromDatabase, and the last three targets are properties rather than fields.
        cRecordset.ConvertDecimalToFlag(lTemp, m_bIfCondimentUseMainPLUQty, m_bDontShowInPluSearch, _
                                        m_bChainSellLists, m_bTreatAsCondiment, m_bCompulsoryBills, _
                                        m_bCompulsoryTables, PluPriceIsMaxCondimentPrice, IsMessagePLU, _
                                        HideOnOrderGenie)

        ' Stored through the property setter unchanged; the raise to at least 1 happens only when
        ' ReportQtyFactor is read.
        ReportQtyFactor = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(37)) '20-02-02
        Me.MinOpenValue = System.Convert.ToDouble(objRec.OpenResultSetItemDecimal(38)) '18-11-02
        Me.MaxOpenValue = System.Convert.ToDouble(objRec.OpenResultSetItemDecimal(39)) '18-11-02
        ' Negative bonus points and tax codes are stored as loaded and only replaced with 0 when
        ' their getters are first read.
        Me.BonusPoints = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(40)) '31-10-01
        Me.TaxCode = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(41)) '31-10-01
        Me.ChargeMinutes = CDec(objRec.OpenResultSetItemDecimal(42)) '05-07-06
        Me.PlayLinkGroup = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(43)) '18-11-02
        Me.CookingTimeMins = System.Convert.ToDouble(objRec.OpenResultSetItemDecimal(44)) '05-11-09
        m_szAltReceiptDescription = objRec.OpenResultSetItemString(45) 'New 01-08-2012
        m_lPluOptionsList = System.Convert.ToInt64(objRec.OpenResultSetItemDecimal(46)) 'New 25-09-2012
        ' The only assignment of the read-only QSRItemType value in this loader.
        m_iQSRItemType = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(47))
        ' Uses the KVPriorityPrinter setter, so out-of-range values become 0 as for the KP
        ' priority.
        KVPriorityPrinter = System.Convert.ToInt32(objRec.OpenResultSetItemDecimal(48)) 'New 09-07-2013

        m_szSecondaryReceiptDesc = objRec.OpenResultSetItemString(49)
        m_dCoversFactor = System.Convert.ToDouble(objRec.OpenResultSetItemDecimal(50))
        ' These last columns are read with integer, string and Boolean readers rather than through
        ' Decimal conversion.
        m_iEmployeePoints = objRec.OpenResultSetItemInt(51)
        m_szModifier1Prefix = objRec.OpenResultSetItemString(52)
        m_szModifier1Suffix = objRec.OpenResultSetItemString(53)
        m_bIsMealDeal = (objRec.OpenResultSetItemBool(54))
        m_iShelfLife = objRec.OpenResultSetItemInt(55)
        m_iDRSValue = objRec.OpenResultSetItemInt(56)
    End Sub

    ' returns the last (highest pos) list used
    Public ReadOnly Property MaxlistPos() As Byte
        Get
            ' Starts at 0, so an empty dictionary and one holding only position 0 both return 0.
            Dim res As Byte = 0

            ' Keys exist only for non-zero lists, so with lists at positions 2 and 7 the result is
            ' 7 regardless of enumeration order.
            For Each pair As KeyValuePair(Of Byte, Integer) In m_arrTriggerLists
                If pair.Key > res Then
                    res = pair.Key
                End If
            Next

            Return res
        End Get
    End Property

    ''' <summary>
    ''' Loads the same members as InitFromSqlCeResultSet but by column name, and in a slightly
    ''' different order; a member added to one loader needs the matching line in the other.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Dim lTemp As Long
        Dim bSendToKPVal1 As Boolean
        Dim bSendToKPVal2 As Boolean
        Dim bSendToKPVal3 As Boolean
        Dim bSendToKPVal4 As Boolean
        Dim bSendToKPVal5 As Boolean
        Dim bSendToKPVal6 As Boolean
        Dim bSendToKPVal7 As Boolean
        Dim bSendToKPVal8 As Boolean
        Dim bSendToKPVal9 As Boolean
        Dim bSendToKPVal10 As Boolean
        Dim bSendToKPVal11 As Boolean
        Dim bSendToKPVal12 As Boolean
        Dim bSendToKPVal13 As Boolean
        Dim bSendToKPVal14 As Boolean
        Dim bSendToKPVal15 As Boolean
        Dim bSendToKPVal16 As Boolean

        Dim bSendToKVVal1 As Boolean
        Dim bSendToKVVal2 As Boolean
        Dim bSendToKVVal3 As Boolean
        Dim bSendToKVVal4 As Boolean
        Dim bSendToKVVal5 As Boolean
        Dim bSendToKVVal6 As Boolean
        Dim bSendToKVVal7 As Boolean
        Dim bSendToKVVal8 As Boolean
        Dim bSendToKVVal9 As Boolean
        Dim bSendToKVVal10 As Boolean
        Dim bSendToKVVal11 As Boolean
        Dim bSendToKVVal12 As Boolean
        Dim bSendToKVVal13 As Boolean
        Dim bSendToKVVal14 As Boolean
        Dim bSendToKVVal15 As Boolean
        Dim bSendToKVVal16 As Boolean

        m_lPluNo = dbRec.LongValue("PluNo")
        m_szDescription = dbRec.StringValue("Description")
        m_iSalesGroup = dbRec.IntValue("SalesGroupNo")
        m_iPrinterGroup = dbRec.IntValue("PrintGroupNo")
        ' Column names TriggerList01 to TriggerList10 map to positions 0 to 9, and the setter
        ' drops zeros just as in the ordinal loader.
        TriggerList(0) = dbRec.IntValue("TriggerList01")
        TriggerList(1) = dbRec.IntValue("TriggerList02")
        TriggerList(2) = dbRec.IntValue("TriggerList03")
        TriggerList(3) = dbRec.IntValue("TriggerList04")
        TriggerList(4) = dbRec.IntValue("TriggerList05")
        TriggerList(5) = dbRec.IntValue("TriggerList06")
        TriggerList(6) = dbRec.IntValue("TriggerList07")
        TriggerList(7) = dbRec.IntValue("TriggerList08")
        TriggerList(8) = dbRec.IntValue("TriggerList09")
        TriggerList(9) = dbRec.IntValue("TriggerList10")

        ' KPFlag and KVFlag go through the same seed, unpack and write-back pattern so the
        ' per-unit dictionaries keep only True entries.
        lTemp = dbRec.LongValue("KPFlag")
        bSendToKPVal1 = SendToKP(1)
        bSendToKPVal2 = SendToKP(2)
        bSendToKPVal3 = SendToKP(3)
        bSendToKPVal4 = SendToKP(4)
        bSendToKPVal5 = SendToKP(5)
        bSendToKPVal6 = SendToKP(6)
        bSendToKPVal7 = SendToKP(7)
        bSendToKPVal8 = SendToKP(8)
        bSendToKPVal9 = SendToKP(9)
        bSendToKPVal10 = SendToKP(10)
        bSendToKPVal11 = SendToKP(11)
        bSendToKPVal12 = SendToKP(12)
        bSendToKPVal13 = SendToKP(13)
        bSendToKPVal14 = SendToKP(14)
        bSendToKPVal15 = SendToKP(15)
        bSendToKPVal16 = SendToKP(16)
        cRecordset.ConvertDecimalToFlag(lTemp, bSendToKPVal1, bSendToKPVal2, bSendToKPVal3, bSendToKPVal4, _
            bSendToKPVal5, bSendToKPVal6, bSendToKPVal7, bSendToKPVal8, bSendToKPVal9, bSendToKPVal10, _
            bSendToKPVal11, bSendToKPVal12, bSendToKPVal13, bSendToKPVal14, bSendToKPVal15, bSendToKPVal16)
        SendToKP(16) = bSendToKPVal16
        SendToKP(15) = bSendToKPVal15
        SendToKP(14) = bSendToKPVal14
        SendToKP(13) = bSendToKPVal13
        SendToKP(12) = bSendToKPVal12
        SendToKP(11) = bSendToKPVal11
        SendToKP(10) = bSendToKPVal10
        SendToKP(9) = bSendToKPVal9
        SendToKP(8) = bSendToKPVal8
        SendToKP(7) = bSendToKPVal7
        SendToKP(6) = bSendToKPVal6
        SendToKP(5) = bSendToKPVal5
        SendToKP(4) = bSendToKPVal4
        SendToKP(3) = bSendToKPVal3
        SendToKP(2) = bSendToKPVal2
        SendToKP(1) = bSendToKPVal1

        lTemp = dbRec.LongValue("KVFlag")
        bSendToKVVal1 = SendToKV(1)
        bSendToKVVal2 = SendToKV(2)
        bSendToKVVal3 = SendToKV(3)
        bSendToKVVal4 = SendToKV(4)
        bSendToKVVal5 = SendToKV(5)
        bSendToKVVal6 = SendToKV(6)
        bSendToKVVal7 = SendToKV(7)
        bSendToKVVal8 = SendToKV(8)
        bSendToKVVal9 = SendToKV(9)
        bSendToKVVal10 = SendToKV(10)
        bSendToKVVal11 = SendToKV(11)
        bSendToKVVal12 = SendToKV(12)
        bSendToKVVal13 = SendToKV(13)
        bSendToKVVal14 = SendToKV(14)
        bSendToKVVal15 = SendToKV(15)
        bSendToKVVal16 = SendToKV(16)
        cRecordset.ConvertDecimalToFlag(lTemp, bSendToKVVal1, bSendToKVVal2, bSendToKVVal3, bSendToKVVal4, _
                bSendToKVVal5, bSendToKVVal6, bSendToKVVal7, bSendToKVVal8, bSendToKVVal9, bSendToKVVal10, _
                bSendToKVVal11, bSendToKVVal12, bSendToKVVal13, bSendToKVVal14, bSendToKVVal15, bSendToKVVal16)
        SendToKV(16) = bSendToKVVal16
        SendToKV(15) = bSendToKVVal15
        SendToKV(14) = bSendToKVVal14
        SendToKV(13) = bSendToKVVal13
        SendToKV(12) = bSendToKVVal12
        SendToKV(11) = bSendToKVVal11
        SendToKV(10) = bSendToKVVal10
        SendToKV(9) = bSendToKVVal9
        SendToKV(8) = bSendToKVVal8
        SendToKV(7) = bSendToKVVal7
        SendToKV(6) = bSendToKVVal6
        SendToKV(5) = bSendToKVVal5
        SendToKV(4) = bSendToKVVal4
        SendToKV(3) = bSendToKVVal3
        SendToKV(2) = bSendToKVVal2
        SendToKV(1) = bSendToKVVal1

        ' Flag1 and Flag2 are unpacked in the same argument order as columns 16 and 36 of the
        ' ordinal loader.
        lTemp = dbRec.LongValue("Flag1")
        cRecordset.ConvertDecimalToFlag(lTemp, m_bAllowZeroPriceSale, m_bAllowPriceOveride, m_bManualMessage, _
            m_bUseLastPluPrintGroupAndKP, m_bIsWeightPlu, m_bAllowPluEditFromFunction, m_bPluDoesNotEffectQty, _
            m_bDontShowOnRearDispIfZero, m_bCompulsoryCovers, m_bPluIsNegativeValue, m_bStockCountDownUseStockQty, _
            m_bAddToKVStats, m_bAutoShowNotes, m_bItemInsertedUnderSelected, m_bNoLoyaltyPointsOnItem, _
            m_bNoModifiersAllowed)

        lTemp = dbRec.LongValue("Flag2") '17-12-01
        cRecordset.ConvertDecimalToFlag(lTemp, m_bIfCondimentUseMainPLUQty, m_bDontShowInPluSearch, _
                                        m_bChainSellLists, m_bTreatAsCondiment, m_bCompulsoryBills, _
                                        m_bCompulsoryTables, PluPriceIsMaxCondimentPrice, IsMessagePLU, _
                                        HideOnOrderGenie)

        ' This overload of InitFlags takes the recordset and column name rather than a converted
        ' number.
        m_objPrinterControlFlags.InitFlags(dbRec, "PrinterFlags")
        m_bDisabled = dbRec.BoolValue("PluDisabled")
        m_lAgeLimit = dbRec.IntValue("AgeLimit")
        m_iMaxQtyPerSale = dbRec.IntValue("MaxQtyPerSale")
        m_lRoomChargeCode = dbRec.LongValue("RoomChargeCode")
        m_lKeyboardGroup = dbRec.LongValue("KeybGroup")
        m_lPromptGroup = dbRec.LongValue("PromptGroup")
        m_iTicketsToPrint = dbRec.IntValue("TicketsToPrint") '26-03-01
        ' CInt throws OverflowException when the long value does not fit in Int32; the enum itself
        ' is not range-checked.
        m_eCreditPluType = CType(CInt(dbRec.LongValue("CreditPluType")), cTransItem.eCreditType) '17-04-01
        m_szAltKPDescription = dbRec.StringValue("AltKPDescription") '03-05-01
        m_eUsePrinterControlFlags = CType(CInt(dbRec.LongValue("UsePrinterControlFlags")), eUsePrinterControlFlags) '02-05-01
        m_lMinMultiPly = dbRec.LongValue("MinMultiPly") '05-09-01
        m_lMaxMultiPly = dbRec.LongValue("MaxMultiPly") '05-09-01
        m_lNonLoopCondimentAfterXItems = dbRec.LongValue("NonLoopCondimentAfterXItems") '05-09-01
        ' The KP priority comes from the PriorityPrinter column and is range-limited by the
        ' property setter.
        KPPriorityPrinter = dbRec.IntValue("PriorityPrinter")  '14-11-01
        ReportQtyFactor = dbRec.IntValue("ReportQtyFactor")
        Me.MinOpenValue = dbRec.DoubleValue("MinOpenValue")
        Me.MaxOpenValue = dbRec.DoubleValue("MaxOpenValue")
        Me.BonusPoints = dbRec.IntValue("BonusPoints")
        Me.TaxCode = dbRec.IntValue("TaxCode")
        ' ChargeTime is read as a Double and converted with CDec, so its precision is limited to
        ' what the Double held.
        Me.ChargeMinutes = CDec(dbRec.DoubleValue("ChargeTime"))
        Me.PlayLinkGroup = dbRec.IntValue("PlayLinkGroup") '01-02-02
        Me.CookingTimeMins = dbRec.DoubleValue("CookingTimeMins") '05-11-09
        m_szAltReceiptDescription = dbRec.StringValue("AltReceiptDescription") 'New 01-08-2012
        m_lPluOptionsList = dbRec.LongValue("PluOptionsList") 'New 25-09-2012
        m_iQSRItemType = dbRec.IntValue("QSRItemType") 'New 25-09-2012
        ' Range-limited through KVPriorityPrinter like the ordinal loader's column 48.
        KVPriorityPrinter = dbRec.IntValue("KVPriorityPrinter")  'New 09-07-2013
        m_szSecondaryReceiptDesc = dbRec.StringValue("SecondaryReceiptDesc")
        m_dCoversFactor = dbRec.DoubleValue("CoversFactor")
        m_iEmployeePoints = dbRec.IntValue("EmployeePoints")
        m_szModifier1Prefix = dbRec.StringValue("Modifier1Prefix")
        m_szModifier1Suffix = dbRec.StringValue("Modifier1Suffix")
        m_bIsMealDeal = dbRec.BoolValue("IsMealDeal")
        m_iShelfLife = dbRec.IntValue("ShelfLife")
        m_iDRSValue = dbRec.IntValue("DRSValue")
    End Sub

    Public ReadOnly Property DescriptionWithNumber() As String
        Get
            ' Uses the raw field, and VB's & treats Nothing as an empty string, so PLU 1234 with
            ' no description gives "1234 - " rather than the "PLU 1234" fallback of Description.
            Return m_lPluNo & " - " & m_szDescription
        End Get
    End Property

    Public Property Description() As String
        Get
            ' Replaces Nothing with an empty string in the field itself, so this getter has a side
            ' effect.
            If (m_szDescription Is Nothing) Then
                m_szDescription = String.Empty
            End If
            ' An empty description is shown as the word PLU plus the number, so PLU 1234 reads
            ' "PLU 1234"; the stored field stays empty.
            If m_szDescription.Length = 0 Then
                Return "PLU " & m_lPluNo
            Else
                Return m_szDescription
            End If
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property

    Public Property Modifier1Prefix As String
        Get
            ' Returns an empty string for Nothing without changing the stored field.
            If m_szModifier1Prefix Is Nothing Then
                Return String.Empty
            End If

            Return m_szModifier1Prefix
        End Get

        Set(ByVal value As String)
            m_szModifier1Prefix = value
        End Set
    End Property

    Public Property ShelfLife As Integer
        Get
            Return m_iShelfLife
        End Get

        Set(ByVal value As Integer)
            m_iShelfLife = value
        End Set
    End Property

    Public Property DRSValue As Integer
        Get
            Return m_iDRSValue
        End Get

        Set(ByVal value As Integer)
            m_iDRSValue = value
        End Set
    End Property

    Public Property IsMealDeal As Boolean
        Get
            Return m_bIsMealDeal
        End Get
        Set(ByVal value As Boolean)
            m_bIsMealDeal = value
        End Set
    End Property

    Public Property Modifier1Suffix As String
        Get
            ' Same Nothing-to-empty rule as Modifier1Prefix.
            If m_szModifier1Suffix Is Nothing Then
                Return String.Empty
            End If

            Return m_szModifier1Suffix
        End Get

        Set(ByVal value As String)
            m_szModifier1Suffix = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every member at its declared default; the dictionaries and flags object are already
    ''' created by their field initialisers, so the indexers work at once.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets only the number and description; every other member keeps its declared default until a
    ''' loader runs.
    ''' </summary>
    Public Sub New(ByVal lPluNo As Long, ByVal szDesc As String)
        m_lPluNo = lPluNo
        m_szDescription = szDesc
    End Sub

End Class
