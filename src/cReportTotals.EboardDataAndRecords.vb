Option Strict Off
Option Explicit On

Imports System.Windows.Forms

Partial Public Class cReportTotals
    Inherits cRecordset

#Region "Complete Report Data from Eboard"

    ' There is a subtle difference between an instantaneous report and a periodic one. 
    ' In eboard, when an Instantaneous report is updated,
    ' The highest data level relates to a higher factor, and the lower data level to the user rep.
    ' instantaneous levels of 1 = lowest, 2 = second lowest, 3+ - future Hourly, daily, weekly, monthly options.
    ' In periodic reports, the reverse is true, with the highest factor being the user rep.
    ' In this routine we convert both of these to factor levels, so that level 3 is always the highest factor
    Public Function CompleteReportData(ByVal szAppPath As String, ByVal iEcrNo As Integer, ByVal arrData() As String) As Boolean
        Dim arr() As String
        Dim cFExtra As New cReportSummary
        Dim Rep As cReportTotals.cReports = Nothing
        Dim i As Integer
        Dim iRepNo As Integer
        Dim lReportNo As Integer
        Dim bReset As Boolean
        Dim bPeriodicReport As Boolean
        Dim iRepLevel As Integer
        Dim iCount As Integer
        Dim szRepOffset As String = String.Empty
        Dim szSubRepOffset As String = String.Empty
        Dim szSubRepOffset2 As String = String.Empty
        Dim bError As Boolean = False
        ' The count is only raised inside the lock, so a non-zero value means another call holds
        ' it and this one will wait; this is logged, not refused. m_szAppPath here still holds the
        ' path from this instance's previous call.
        If m_iProcessThreadCount > 0 Then cLog.Log(Me.m_szAppPath, cLog.eLogType.eEposErrors, "Warning #2 In Process For Sales Already")
        ' The lock object is Shared, so calls on every instance are serialised, not only calls on
        ' this one.
        SyncLock m_DBUpdateLock
            Try
                m_iProcessThreadCount += 1

                m_szAppPath = szAppPath

                ' reports are only sent when actually changed. Therefore, if a report is reset, and
                ' nothing else happens to cause it to change, it will never be re-set. We therefore need
                ' to make sure we reset all relevant periodic reports when a relevant shiftchange/daychange
                ' occurs. So first, cycle through the message, clearing down any reports that have been re-set.

                If Not arrData Is Nothing Then
                    For i = 0 To arrData.Length - 1
                        ' Fields within an entry are separated by Chr(2): 0 report number, 1
                        ' lReportNo, 2 reset flag, 3 level, 4 count, 5 to 7 comma lists of offset,
                        ' sub-offset and sub-offset 2, and 8 the periodic flag.
                        arr = Split(arrData(i), Chr(2))
                        ' Entries with an empty first field are skipped.
                        If arr(0) <> "" Then
                            ' Entries with fewer than 9 fields are skipped without setting an
                            ' error.
                            If arr.Length >= 9 Then
                                ' Data Message...
                                Try
                                    ' With Option Strict Off the string converts implicitly; text
                                    ' that is not a number falls to 0 through the Catch, and the
                                    ' fields below follow the same pattern.
                                    iRepNo = arr(0)
                                Catch ex As Exception
                                    iRepNo = 0
                                End Try
                                Try
                                    lReportNo = arr(1)
                                Catch ex As Exception
                                    lReportNo = 0
                                End Try
                                Try
                                    bReset = CBool(arr(2))
                                Catch ex As Exception
                                    bReset = False
                                End Try
                                Try
                                    iRepLevel = arr(3)
                                Catch ex As Exception
                                    iRepLevel = 0
                                End Try
                                Try
                                    iCount = arr(4)
                                Catch ex As Exception
                                    iCount = 0
                                End Try
                                Try
                                    szRepOffset = arr(5)
                                Catch ex As Exception
                                    szRepOffset = "-1"
                                End Try
                                Try
                                    szSubRepOffset = arr(6)
                                Catch ex As Exception
                                    szSubRepOffset = "-1"
                                End Try
                                Try 'sub report 2
                                    szSubRepOffset2 = arr(7)
                                Catch ex As Exception
                                    szSubRepOffset2 = "-1"
                                End Try
                                ' The periodic flag is only read from entries with at least 10
                                ' fields. A shorter entry leaves bPeriodicReport as an earlier
                                ' entry set it, or False if none did.
                                If arr.Length >= 10 Then
                                    Try
                                        bPeriodicReport = CBool(arr(8)) ' Can no longer use this to reset change-based reports elsewhere
                                    Catch ex As Exception
                                        bPeriodicReport = False
                                    End Try
                                End If
                                ' The level is clamped so later code only sees 1, 2 or 3; for
                                ' example, 0 becomes 1 and 5 becomes 3.
                                If iRepLevel < 1 Then iRepLevel = 1
                                If iRepLevel > 3 Then iRepLevel = 3
                                ' Offsets arrive as comma lists, but only element 0 of each list
                                ' is used below.
                                Dim arrRepOffset() As String = szRepOffset.Split(CChar(","))
                                Dim arrSubRepOffset() As String = szSubRepOffset.Split(CChar(","))
                                Dim arrSubRepOffset2() As String = szSubRepOffset2.Split(CChar(","))

                                If bReset Then

                                    ' The report is looked up by its number used as a string key.
                                    If Me.ReportArray.Contains(iRepNo) Then Rep = Me.ReportArray.Item(iRepNo.ToString) Else Rep = Nothing

                                    If Not Rep Is Nothing Then ' This will also get fixed because of above report ordering.
                                        Select Case Rep.ReportNo
                                            ' A Journal reset clears nothing here.
                                            Case eNumReports.Journal

                                            Case eNumReports.TableSummary
                                                ' Stored tables are only deleted at level 1, the
                                                ' lowest level after the conversion above; higher
                                                ' levels leave them in place. Both table reports
                                                ' clear the same cCashOffTables store.
                                                If iRepLevel = 1 Then
                                                    Dim cTable As New cCashOffTables
                                                    bError = Not cTable.DeleteALL("")
                                                End If

                                            Case eNumReports.ClosedTablesReport
                                                If iRepLevel = 1 Then
                                                    Dim cTable As New cCashOffTables
                                                    bError = Not cTable.DeleteALL("")
                                                End If

                                            Case eNumReports.EFTCardSchemeTotals
                                                If iRepLevel = 1 Then
                                                    Dim cTable As New cEFTCardSchemeTotals
                                                    bError = Not cTable.DeleteALL("")
                                                End If

                                                ' this is for system resets, although will result in rej for data store, since summaries are deleted...
                                            Case eNumReports.TimeAttendance
                                                If iRepLevel = 1 Then
                                                    Dim cTime As New cTimeAttendance
                                                    Dim cTimeR As New cTimeAttendanceRec
                                                    Dim arrIDX As New ArrayList
                                                    ' IDs are collected first and deleted only after
                                                    ' Close, so no row is removed while the recordset is
                                                    ' being walked.
                                                    cTime.Find("") ' find all
                                                    Do While cTime.EOF = False
                                                        cTimeR.InitFromDataBase(cTime)
                                                        ' delete any completed staffbase records. (old days)
                                                        If cTimeR.m_dtTimeOff.Year > 1900 Then
                                                            arrIDX.Add(cTime.LongValue("ID"))
                                                        Else
                                                            ' only include those with < 24 hours since start
                                                            If cTimeR.ClockedOnHours > 24 Then arrIDX.Add(cTime.LongValue("ID"))
                                                        End If
                                                        cTime.MoveNext()
                                                    Loop
                                                    cTime.Close()
                                                    Dim j As Integer
                                                    For j = 0 To arrIDX.Count - 1
                                                        cTime.DeleteALL("ID=" & arrIDX(j))
                                                    Next
                                                End If
                                                ' grosstotals can no longer be reset. Run as daychange offset=-1
                                            Case eNumReports.GrossTotals
                                                ' The offsets in the message are ignored for this
                                                ' report: ReportOffset 1 is always passed, with both
                                                ' sub-offsets -1.
                                                bError = Not ClearSales(Rep.ReportNo, 1, -1, -1, iRepLevel)

                                            Case eNumReports.ClerkByAdjustment
                                                ' A ClerkByAdjustment reset clears the stored
                                                ' ClerkAdjustmentsByReason totals, with the second
                                                ' sub-offset fixed at -1.
                                                bError = Not ClearSales(eNumReports.ClerkAdjustmentsByReason, arrRepOffset(0), arrSubRepOffset(0), -1, iRepLevel)

                                            Case Else
                                                ' report itsell, rep level
                                                ' sub1 level
                                                ' subreport2 level
                                                bError = Not ClearSales(Rep.ReportNo, arrRepOffset(0), arrSubRepOffset(0), arrSubRepOffset2(0), iRepLevel)

                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' Reset all the relevant periodic reports
                ' So if we get a shift-change, we won't have sent the Summary of JtoT.
                If Not bError Then
                    ' bPeriodicReport and iRepLevel here hold the values parsed from the last data
                    ' entry, not from every entry. So the periodic reset runs at most once, at
                    ' that entry's level.
                    If bPeriodicReport Then bError = Not ResetSales(szAppPath, iRepLevel, False, cLog.eLogType.eEposErrors)

                    ' update totals for ECR updates
                    If Not New cBatchReportCounters().UpdateCounters(iEcrNo, iRepLevel, bReset) Then bError = True

                End If

            Catch ex As Exception
                ' well, that sucks
                bError = True
            End Try
            ' Decremented after the Try so the count drops even when an exception was swallowed
            ' inside it.
            m_iProcessThreadCount -= 1
        End SyncLock

        ' Returns False when a clear, the periodic reset or the counter update reported
        ' failure, or when an exception was caught above.
        CompleteReportData = Not bError

    End Function


#End Region

    ''' <summary>
    ''' Holds a quantity and a value per level for one PLU, with level n kept at index n - 1.
    ''' </summary>
    Private Class cPluLevelTotalsRec
        Private m_arrQtys() As Double
        Private m_arrValues() As Double
        Private m_lPluNo As Long  ' really we just need this if it's displayed

        ''' <summary>
        ''' Starts with one slot each, enough for level 1.
        ''' </summary>
        Public Sub New()
            ReDim m_arrQtys(0)
            ReDim m_arrValues(0)
        End Sub
        Public Property PluNo() As Long
            Get
                PluNo = m_lPluNo
            End Get
            Set(ByVal Value As Long)
                m_lPluNo = Value
            End Set
        End Property

        ''' <summary>
        ''' Levels are 1-based; a level above the stored length reads as 0 rather than throwing.
        ''' </summary>
        Default Public ReadOnly Property Quantity(ByVal lLevel As Integer) As Double
            Get
                If lLevel <= m_arrQtys.Length Then
                    Quantity = m_arrQtys(lLevel - 1)
                Else
                    Quantity = 0
                End If
            End Get
        End Property

        Public ReadOnly Property Value(ByVal lLevel As Integer) As Double
            Get
                If lLevel <= m_arrValues.Length Then
                    Value = m_arrValues(lLevel - 1)
                Else
                    Value = 0
                End If
            End Get
        End Property
        Public Sub AddQtyValue(ByVal lLevel As Integer, ByVal dQty As Double, ByVal dVal As Double)
            ' Levels of 0 or below are ignored.
            If lLevel > 0 Then
                ' ReDim sets the upper bound to lLevel, so the array ends one slot longer than
                ' needed. For example, adding at level 3 to a one-slot array gives 4 slots, and
                ' level 3 uses index 2.
                If m_arrQtys.Length < lLevel Then ReDim Preserve m_arrQtys(lLevel)
                If m_arrValues.Length < lLevel Then ReDim Preserve m_arrValues(lLevel)
                m_arrQtys(lLevel - 1) += dQty
                m_arrValues(lLevel - 1) += dVal
            End If
        End Sub

    End Class


    ''' <summary>
    ''' Describes how one journal line type feeds a report: which offset types select the main and
    ''' sub offsets, whether quantity or value is negated, and how value, weight and quantity are
    ''' taken.
    ''' </summary>
    <Serializable()> Public Class cReportsDet
        Enum eExamineJournalLines
            eNone = 0
            ePLU = 1
            eAdjustMent = 3
            eMedia = 4
            eCorrectedLines = 5
            eRefundedLines = 6
            eNoSaleLines = 7
            eTrainingTotalLines = 8
            eAgeCheckLinesPass = 9
            eAgeCheckLinesFail = 10
            eCorrectedStoredLines = 11
            eTaxValueLines = 12
            eChangeLines = 13
            eCompedLines = 14
            eFinalLines = 15
            eRefundedWithReason = 16
            eTipLines = 17
            eRemovedServiceCharge = 18
            eTaxSubLines = 19
            ePlusDiscountLines = 20
            ePluTaxTotalLines = 21
            eCovers = 22
            eServiceCharge = 23
            eVoidedLines = 24
            eVoidTransactionLines = 25
            eNoChangeGivenLines = 26
            eRefundedPLUWithReason = 27
            eEFTCashBack = 28
            eEFTGratuity = 29
            eOnAccount = 30
            ePaidOut = 31
            ePlusWithInterVals = 32
            eFloat = 33
            ePLUWeight = 34
            eCustomerVerificationReason = 35
            ePaidIn = 36
            eEffectSubTotalLines = 37
            eClerkCorrectLine = 38
            eRoomSettlements = 39
            eWastageTotalLines = 40
            eSalesAdjustedLines = 41
            eDepositRecievedLines = 42
            eLedgerSettlementLines = 43
            eEFTCharityDonation = 44
            eWebOrderSettlements = 45 ' no longer used  5.2.0.13
            eEFTLines = 46
            ePelviVioGiftCardSales = 47
            ePlusDiscountTaxLines = 48
            eItemsPostedToRoom = 49
            eExtraCharge = 50
            eRecallTransaction = 51
            edrsLines = 52
            edrsPaidOut = 53
        End Enum

        Enum eUseValueType
            eNormalValue = 0
            eCompedValue = 2
            eTaxTotalValue = 3
            eModifierValue = 4
        End Enum
        Enum eUseQtyType
            eNormalQty = 0
            eQtyIsAlways1 = 1
            eQtyIsAlways1PerPass = 2
        End Enum

        ' Really this should just be a index to an array of types in  point offset where we specify
        ' the line type, and the CategoryItemType, or PluNo, depending on the line Type.
        ' each one of these points to a NOFFSETTYPE object which allows us to know which offset to use in the report.
        ' add a further layer of complexity for the system for subtotal reports.

        ' This element, for reports where shift is applicable, determines which shift offset to use.
        ' this should be of NOffsetType, denoting Downloaded, Current, etc.
        Private m_SubReportOffsetType As eNumReportTypes
        ' This is especially an issue for reports like the discount tab report.
        ' This allows us to specify the Clerk Number.
        Private m_SubReportOffsetType2 As eNumReportTypes
        Private m_ReportOffsetType As eNumReportTypes ' reportoffsettype

        Private m_LineType As eExamineJournalLines
        Private m_bMakeQtyNegative As Boolean = False
        Private m_eValueType As eUseValueType = eUseValueType.eNormalValue
        Private m_eWeightType As eUseValueType = eUseValueType.eNormalValue
        Private m_eQtyType As eUseQtyType = eUseQtyType.eNormalQty
        Private m_bMakeValNegative As Boolean = False
        Private m_bIgnoreQty As Boolean = False
        Private m_bStockQtyIsTillQty As Boolean = False ' normally, stock qty is this unless we are dealing with media lines
        Private m_bIncludeNonSaleTypes As Boolean = True ' if false do not put eventids in report dets file

        Public ReadOnly Property IncludeNonSaleTypes() As Boolean
            Get
                IncludeNonSaleTypes = m_bIncludeNonSaleTypes
            End Get
        End Property
        Public ReadOnly Property LineType() As eExamineJournalLines
            Get
                LineType = m_LineType
            End Get
        End Property
        Public ReadOnly Property MakeQtyNegative() As Boolean
            Get
                MakeQtyNegative = m_bMakeQtyNegative
            End Get
        End Property
        Public ReadOnly Property ValueType() As eUseValueType
            Get
                ValueType = m_eValueType
            End Get
        End Property
        Public ReadOnly Property WeightType() As eUseValueType
            Get
                WeightType = m_eWeightType
            End Get
        End Property
        Public ReadOnly Property QtyType() As eUseQtyType
            Get
                QtyType = m_eQtyType
            End Get
        End Property
        Public ReadOnly Property MakeValNegative() As Boolean
            Get
                MakeValNegative = m_bMakeValNegative
            End Get
        End Property
        Public ReadOnly Property OffsetType() As eNumReportTypes
            Get
                OffsetType = m_ReportOffsetType
            End Get
        End Property
        Public ReadOnly Property SubOffsetType() As eNumReportTypes
            Get
                SubOffsetType = m_SubReportOffsetType
            End Get
        End Property
        Public ReadOnly Property SubOffsetType2() As eNumReportTypes
            Get
                SubOffsetType2 = m_SubReportOffsetType2
            End Get
        End Property
        Public ReadOnly Property IgnoreQty() As Boolean
            Get
                IgnoreQty = m_bIgnoreQty
            End Get
        End Property
        Public ReadOnly Property StockQtyIsTillQty() As Boolean
            Get
                StockQtyIsTillQty = m_bStockQtyIsTillQty
            End Get
        End Property

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Arguments are not in field order: the weight type comes last, after the include-non-sale
        ''' flag.
        ''' </summary>
        Public Sub New(ByVal AppliesToLine As eExamineJournalLines, ByVal MainOffset As eNumReportTypes, ByVal SubOffset As eNumReportTypes, ByVal SubOffset2 As eNumReportTypes, ByVal bMakeQtyNegative As Boolean, ByVal bMakeValueNegative As Boolean, ByVal bIgnoreQty As Boolean, ByVal eValueType As eUseValueType, ByVal bStockQtyIsTillQty As Boolean, ByVal eQtyType As eUseQtyType, ByVal bIncludeNonSaleTypes As Boolean, ByVal eWeightType As eUseValueType)
            m_LineType = AppliesToLine
            m_ReportOffsetType = MainOffset
            m_SubReportOffsetType = SubOffset
            m_SubReportOffsetType2 = SubOffset2
            m_bMakeQtyNegative = bMakeQtyNegative
            m_bMakeValNegative = bMakeValueNegative
            m_bIgnoreQty = bIgnoreQty
            m_eValueType = eValueType
            m_eWeightType = eWeightType
            m_eQtyType = eQtyType
            m_bStockQtyIsTillQty = bStockQtyIsTillQty
            m_bIncludeNonSaleTypes = bIncludeNonSaleTypes
        End Sub

    End Class


    ' deals with 1 part of a report.
    <Serializable()> Public Class cReportTotalsDatabaseRec
        ' this will only be used for report dets...
        Private m_eReportType As eNumReports  ' an internal identifier as to the type of report that we are dealing with

        Private m_lReportOffset As Long
        Private m_lSubReportOffset As Long
        Private m_lSubReportOffset2 As Long
        Private m_dRepQuantity As Double
        Private m_dRepStockQuantity As Double
        Private m_dRepValue As Double
        Private m_dRepWeight As Double ' debatable? Woludl be nice to get the average weight of success over number of vdus. Too early to say.
        Private m_lTerminalNo As Integer

        Public Property ReportType() As eNumReports
            Get
                ReportType = m_eReportType
            End Get
            Set(ByVal Value As eNumReports)
                m_eReportType = Value
            End Set
        End Property

        Public Property ReportOffset() As Long
            Get
                ReportOffset = m_lReportOffset
            End Get
            Set(ByVal Value As Long)
                m_lReportOffset = Value
            End Set
        End Property
        Public Property SubReportOffset() As Long
            Get
                SubReportOffset = m_lSubReportOffset
            End Get
            Set(ByVal Value As Long)
                m_lSubReportOffset = Value
            End Set
        End Property
        Public Property SubReportOffset2() As Long
            Get
                SubReportOffset2 = m_lSubReportOffset2
            End Get
            Set(ByVal Value As Long)
                m_lSubReportOffset2 = Value
            End Set
        End Property

        Public Property Quantity() As Double
            Get
                Quantity = m_dRepQuantity
            End Get
            Set(ByVal Value As Double)
                m_dRepQuantity = Value
            End Set
        End Property
        Public Property Value() As Double
            Get
                Value = m_dRepValue
            End Get
            Set(ByVal Value As Double)
                m_dRepValue = Value
            End Set
        End Property

        Public Property TerminalNo() As Integer
            Get
                TerminalNo = m_lTerminalNo
            End Get
            Set(ByVal Value As Integer)
                m_lTerminalNo = Value
            End Set
        End Property
        Public Property Weight() As Double
            Get
                Weight = m_dRepWeight
            End Get
            Set(ByVal Value As Double)
                m_dRepWeight = Value
            End Set
        End Property
        Public Property StockQuantity() As Double
            Get
                StockQuantity = m_dRepStockQuantity
            End Get
            Set(ByVal Value As Double)
                m_dRepStockQuantity = Value
            End Set
        End Property
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Only the level-1 columns are read. TerminalNo falls back to 0 when the recordset has no
        ''' such column.
        ''' </summary>
        Public Sub initFromDataBase(ByVal dbRec As cReportTotals)
            m_eReportType = CType(dbRec.IntValue("ReportType"), eNumReports)
            m_lReportOffset = dbRec.LongValue("ReportOffset")
            m_lSubReportOffset = dbRec.LongValue("SubReportOffset")
            m_lSubReportOffset2 = dbRec.LongValue("SubReportOffset2")
            m_dRepQuantity = dbRec.DoubleValue("RepQuantityL1")
            m_dRepStockQuantity = dbRec.DoubleValue("RepStockQuantityL1")
            m_dRepValue = dbRec.DoubleValue("RepValueL1")
            m_dRepWeight = dbRec.DoubleValue("RepWeightL1")
            If dbRec.HasField("TerminalNo") Then
                m_lTerminalNo = dbRec.IntValue("TerminalNo")
            Else
                m_lTerminalNo = 0 ' until we have DDE Reporting, it should be 0.
            End If

        End Sub

        ''' <summary>
        ''' Same as above, except the terminal number comes from the caller rather than the
        ''' recordset.
        ''' </summary>
        Public Sub initFromDataBase(ByVal dbRec As cReportTotals, ByVal iTerminalNo As Integer)
            m_eReportType = CType(dbRec.IntValue("ReportType"), eNumReports)
            m_lReportOffset = dbRec.LongValue("ReportOffset")
            m_lSubReportOffset = dbRec.LongValue("SubReportOffset")
            m_lSubReportOffset2 = dbRec.LongValue("SubReportOffset2")
            m_dRepQuantity = dbRec.DoubleValue("RepQuantityL1")
            m_dRepStockQuantity = dbRec.DoubleValue("RepStockQuantityL1")
            m_dRepValue = dbRec.DoubleValue("RepValueL1")
            m_dRepWeight = dbRec.DoubleValue("RepWeightL1")

            m_lTerminalNo = iTerminalNo
        End Sub
        ' not really used as may not yet contain terminal number.
        Public ReadOnly Property ReportTotalsString() As String
            Get
                ' Nine fields, each followed by Chr(31), in the order InitFromReportTotalsString
                ' reads them; value is rounded to 6 places and weight to 4. For example, type 5,
                ' offsets 2, 0, 0, terminal 1, quantity 3 and value 4.5 give
                ' "5|2|0|0|1|3|4.5|0|0|", with Chr(31) in place of each |. Numbers are written in
                ' the current culture.
                ReportTotalsString = String.Empty & m_eReportType & Chr(31) & _
                        m_lReportOffset & Chr(31) & _
                        m_lSubReportOffset & Chr(31) & _
                        m_lSubReportOffset2 & Chr(31) & _
                        m_lTerminalNo & Chr(31) & _
                        m_dRepQuantity & Chr(31) & Math.Round(m_dRepValue, 6) & Chr(31) & m_dRepStockQuantity & Chr(31) & Math.Round(m_dRepWeight, 4) & Chr(31)
            End Get
        End Property
        Public Sub InitFromReportTotalsString(ByVal arrbits() As String)
            Dim i As Integer
            Dim szField As String

            m_eReportType = eNumReports.Unknown
            m_lReportOffset = 0
            m_lSubReportOffset = 0
            m_lTerminalNo = 0
            m_dRepQuantity = 0
            m_dRepValue = 0
            m_dRepStockQuantity = 0
            m_dRepWeight = 0

            ' Indices follow ReportTotalsString. The trailing separator yields an empty last
            ' element, which is skipped, and empty fields keep the defaults set above.
            For i = 0 To arrbits.Length - 1

                Try
                    szField = arrbits(i)
                Catch ex As Exception
                    szField = String.Empty
                End Try
                If szField Is Nothing Then szField = String.Empty

                If szField.Length > 0 Then
                    Select Case i
                        ' Only the indexing sits inside the Try above, so a non-empty field that
                        ' is not a number throws from its conversion out of this method.
                        Case 0 : m_eReportType = CType(szField, Integer)

                        Case 1 : m_lReportOffset = CLng(szField)

                        Case 2 : m_lSubReportOffset = CLng(szField)

                        Case 3 : m_lSubReportOffset2 = CLng(szField)

                        Case 4 : m_lTerminalNo = CInt(szField)

                        Case 5 : m_dRepQuantity = CDbl(szField)

                        Case 6 : m_dRepValue = CDbl(szField)

                        Case 7 : m_dRepStockQuantity = CDbl(szField)

                        Case 8 : m_dRepWeight = CDbl(szField)

                    End Select
                End If

            Next
        End Sub
        ''' <summary>
        ''' Any offset argument below 0 is a wildcard: that comparison is skipped, so it still
        ''' matches. Only non-negative arguments must equal the stored offset. For example, (3, -1,
        ''' -1) matches every record whose ReportOffset is 3, whatever its sub-offsets.
        ''' </summary>
        Public Function OffsetMatch(ByVal lReportOffset As Long, ByVal lSubReportOffset1 As Long, ByVal lSubReportOffset2 As Long) As Boolean
            OffsetMatch = True

            ' this can be -1, meaning not used, and results in no match.
            If lReportOffset > -1 Then
                If lReportOffset <> m_lReportOffset Then
                    OffsetMatch = False
                    Exit Function
                End If
            End If

            If lSubReportOffset1 > -1 Then
                If lSubReportOffset1 <> m_lSubReportOffset Then
                    OffsetMatch = False
                    Exit Function
                End If
            End If

            If lSubReportOffset2 > -1 Then
                If lSubReportOffset2 <> m_lSubReportOffset2 Then
                    OffsetMatch = False
                    Exit Function
                End If
            End If

        End Function

        ' We sue this when creating offline ECR files.
        Public Sub DecodeRenvaDexFileString(ByVal szLine As String)
            Dim szField As String

            ' because many of these are negative values, seperating with , causes a discrepancy
            If szLine Is Nothing Then Exit Sub
            ' Unlike InitFromReportTotalsString, fields are not cleared first, so any field
            ' missing from the line keeps its earlier value. A Nothing line leaves the record
            ' unchanged.
            Dim arrbits() As String = szLine.Split(CChar(Chr(31)))

            For i As Integer = 0 To arrbits.Length - 1

                Try
                    szField = arrbits(i)
                Catch ex As Exception
                    szField = String.Empty
                End Try
                If szField Is Nothing Then szField = String.Empty

                If szField.Length > 0 Then
                    ' Same layout as RenvaDexFileString, which has no terminal number. So quantity
                    ' is index 4 here but index 5 in the totals string.
                    Select Case i
                        Case 0 : m_eReportType = CType(szField, Integer)

                        Case 1 : m_lReportOffset = CLng(szField)

                        Case 2 : m_lSubReportOffset = CLng(szField)

                        Case 3 : m_lSubReportOffset2 = CLng(szField)

                        Case 4 : m_dRepQuantity = CDbl(szField)

                        Case 5 : m_dRepValue = CDbl(szField)

                        Case 6 : m_dRepStockQuantity = CDbl(szField)

                        Case 7 : m_dRepWeight = CDbl(szField)

                    End Select
                End If

            Next
        End Sub

        ''' <summary>
        ''' Eight fields: the totals string without TerminalNo, read back by
        ''' DecodeRenvaDexFileString.
        ''' </summary>
        Public ReadOnly Property RenvaDexFileString() As String
            Get
                RenvaDexFileString = String.Empty & m_eReportType & Chr(31) & _
                                        m_lReportOffset & Chr(31) & _
                                        m_lSubReportOffset & Chr(31) & _
                                        m_lSubReportOffset2 & Chr(31) & _
                                        m_dRepQuantity & Chr(31) & _
                                        Math.Round(m_dRepValue, 6) & Chr(31) & _
                                        m_dRepStockQuantity & Chr(31) & _
                                        Math.Round(m_dRepWeight, 4) & Chr(31)
            End Get
        End Property
        ''' <summary>
        ''' False only when value, quantity, stock quantity and weight are all exactly 0.
        ''' </summary>
        Public ReadOnly Property AnyTotals() As Boolean
            Get
                If m_dRepValue <> 0 Then
                    AnyTotals = True
                ElseIf m_dRepQuantity <> 0 Then
                    AnyTotals = True
                ElseIf m_dRepStockQuantity <> 0 Then
                    AnyTotals = True
                ElseIf m_dRepWeight <> 0 Then
                    AnyTotals = True
                Else
                    AnyTotals = False
                End If
            End Get
        End Property
        Public Sub AddQtyValue(ByVal dQty As Double, ByVal dValue As Double, ByVal dStockQty As Double, ByVal dWeight As Double)
            m_dRepValue += dValue
            m_dRepQuantity += dQty
            m_dRepStockQuantity += dStockQty
            m_dRepWeight += dWeight
            ' Value and weight are rounded after every add so floating error does not build up
            ' over many lines; for example, 0.1 + 0.2 is stored as 0.3. Quantities are not
            ' rounded.
            m_dRepValue = Math.Round(m_dRepValue, 6)
            m_dRepWeight = Math.Round(m_dRepWeight, 4)
        End Sub

        Public Sub New(ByVal eReportType As eNumReports, ByVal lOffset As Long, ByVal lSubOffset As Long, ByVal lSubOffset2 As Long, ByVal lTerminalNo As Long)
            m_eReportType = eReportType
            m_lReportOffset = lOffset
            m_lSubReportOffset = lSubOffset
            m_lSubReportOffset2 = lSubOffset2
            ' CInt throws OverflowException for terminal numbers outside the Integer range.
            m_lTerminalNo = CInt(lTerminalNo)
        End Sub
    End Class

    <Serializable()> Partial Public Class cTimeBandArray
        Private m_arr15MinBands() As cTimeBand
        Private m_eCurrentBanding As eBandIntervals        ' turned off due to Auto Generate time bands.

        Public Property CurrentBanding() As eBandIntervals
            Get
                CurrentBanding = m_eCurrentBanding
            End Get
            Set(ByVal Value As eBandIntervals)
                m_eCurrentBanding = Value
            End Set
        End Property

        ''' <summary>
        ''' Finds the band whose 15-minute offset equals the argument and returns its 15, 30 or 60
        ''' minute equivalent for the current banding. The first match wins, and Nothing entries are
        ''' skipped.
        ''' </summary>
        Public Function GetBandOffset(ByVal l15MinOffset As Long) As Long
            ' so here we align the 15 min offset with the offset in the appropriate time list
            ' pick the l15 min offset up from our time bands array, and we can then display the
            ' equivalent in the 15, 30, or 60 min times
            For Each Band As cTimeBand In m_arr15MinBands
                If Band Is Nothing = False Then
                    If Band.m_i15MinBand = l15MinOffset Then
                        Select Case m_eCurrentBanding
                            Case eBandIntervals.e15Mins
                                GetBandOffset = Band.m_i15MinBand
                                Exit Function
                            Case eBandIntervals.e30Mins
                                GetBandOffset = Band.m_i30MinBand
                                Exit Function
                            Case eBandIntervals.e60Mins
                                GetBandOffset = Band.m_i60MinBand
                                Exit Function
                            Case Else
                                Exit For
                        End Select
                    End If
                End If
            Next
            ' Returned when no band matches or the banding is none of the three intervals.
            GetBandOffset = 1
        End Function
    End Class

End Class
