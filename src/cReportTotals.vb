' Maps the ReportTotals table through the cRecordset base and turns its rows into delimited text
' lines and combo box entries. The first instance built fills shared field and index collections,
' which every later instance and the schema properties reuse. Each export method first positions
' the recordset with Open or FindSales, walks it to EOF writing one line per kept row, and then
' calls Close, so one instance should run only one export at a time. The report combo fillers read
' the shared report collection, which ReportArray refreshes through InitReports on each access,
' while the function-count combo uses a fixed list.
Imports Microsoft.Win32
Imports System.IO
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports Newtonsoft.Json

<Serializable()> Partial Public Class cReportTotals
    Inherits cRecordset
    ''' <summary>
    ''' Shared by all instances: created and filled only by the first constructor call, then handed
    ''' to the base class through FieldInfo.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Shared index definitions, built once in New and exposed through IndexInfo.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection
    Private m_szAppPath As String = String.Empty
    Private m_iSessionNo As Integer = 0
    Private m_dtBusDate As Date
    Private m_bSendTransactions As Boolean
    Private m_objTransaction As cTransaction = Nothing
    <NonSerialized()> Private m_objThisEcr As cECRRec
    Private m_bAlertOnError As Boolean = False
    Private m_lRefundClerkManagerOverride As Long
    ''' <summary>
    ''' One time band set per process, created by whichever of New or TimeBands reaches it first,
    ''' and excluded from serialization.
    ''' </summary>
    <NonSerialized()> Private Shared m_objTimeBands As cTimeBandArray = Nothing
    Private Shared m_objUpdateLock As New Object
    Private Shared m_DBUpdateLock As New Object
    Private Shared m_MarkerUpdateLock As New Object
    <NonSerialized()> Private m_objPosError As cPosError = Nothing
    Private m_arrItems As ArrayList = New ArrayList
    Private m_arrAllItems As ArrayList = New ArrayList
    Private m_szFileGUID As String = String.Empty
    Private m_iSendSalesToTerminal As Integer = 0
    Private m_iCovers As Integer
    Private m_bSalesByTransaction As Boolean = False
    Private m_bFinal As Boolean
    Private m_bIsNoSale As Boolean
    ''' <summary>
    ''' Shared report list that ReportArray returns after InitReports has run; excluded from
    ''' serialization.
    ''' </summary>
    <NonSerialized()> Private Shared m_collReports As cCollection = Nothing
    Private Shared m_lProcessCount As Long
    Private Shared m_iProcessThreadCount As Integer

    ''' <summary>
    ''' Dumps every ReportTotals row to szAppPath &amp; szFile, so szAppPath needs its own trailing
    ''' separator. Returns True when the writer opened, whatever the row count, and False when
    ''' either the query or the file could not be opened.
    ''' </summary>
    Function BuildReportTextFile(ByVal szAppPath As String, ByVal szFile As String) As Boolean
        Dim szReportLine As String

        Dim objFs As StreamWriter = Nothing
        Dim bReturn As Boolean = False

        If Open("Select * From ReportTotals", True) Then
            If objFs Is Nothing Then
                objFs = cUtilities.OpenStreamWriter(szAppPath & szFile, False, False)
            End If

            ' The cursor is walked to EOF even without a writer, so the recordset ends in the same
            ' state either way.
            Do Until EOF
                If Not objFs Is Nothing Then
                    szReportLine = String.Empty
                    ' Every field, the last one included, is followed by the delimiter; with D as
                    ' the delimiter a row reads like 1D5D0D2D3D12.5D3D, with seven values and a
                    ' trailing D.
                    szReportLine &= IntValue("ReportType") & cUtilities.CH_RECORDSET_FIELD
                    szReportLine &= LongValue("ReportOffset") & cUtilities.CH_RECORDSET_FIELD
                    szReportLine &= LongValue("SubReportOffset") & cUtilities.CH_RECORDSET_FIELD
                    szReportLine &= IntValue("TerminalNo") & cUtilities.CH_RECORDSET_FIELD
                    szReportLine &= DoubleValue("RepQuantityL1") & cUtilities.CH_RECORDSET_FIELD
                    szReportLine &= DoubleValue("RepValueL1") & cUtilities.CH_RECORDSET_FIELD
                    szReportLine &= DoubleValue("RepStockQuantityL1") & cUtilities.CH_RECORDSET_FIELD
                    ' A failed write loses only that line, and the loop goes on with the next row.
                    Try
                        objFs.WriteLine(szReportLine)
                    Catch ex As Exception
                    End Try
                End If

                MoveNext()
            Loop
        End If

        ' Runs whether or not Open succeeded.
        Close()

        ' The result only tells whether a writer existed; it says nothing about how many lines
        ' were written.
        If Not objFs Is Nothing Then
            bReturn = True
            cUtilities.CloseStreamWriter(objFs)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Lazily creates the shared time band set, so callers get it even before any instance has been
    ''' constructed.
    ''' </summary>
    Shared ReadOnly Property TimeBands() As cTimeBandArray
        Get
            If m_objTimeBands Is Nothing Then
                m_objTimeBands = New cTimeBandArray
            End If

            Return m_objTimeBands
        End Get
    End Property

    ''' <summary>
    ''' Writes to a stream the caller opened and still owns. Only the recordset is closed here,
    ''' never objFs. Returns the number of detail lines written, not counting the header.
    ''' </summary>
    Function CreateBackOfficeFile(ByVal cThisEcr As cECRRec, ByVal objFs As StreamWriter, ByVal eReport As eNumReports, ByVal bOutPutOffset3 As Boolean) As Long
        ' One builder is cleared and reused for every row instead of building a new string per
        ' row.
        Dim oSB As New System.Text.StringBuilder
        Dim lCount As Long = 0

        Try
            ' A single Now value feeds both the date and the time columns, so they cannot straddle
            ' midnight. A failed header write is swallowed and is not counted.
            Dim dtNow As Date = Date.Now
            objFs.WriteLine("0" & cUtilities.CH_RECORDSET_FIELD & cThisEcr.EcrNo & cUtilities.CH_RECORDSET_FIELD & cThisEcr.Description & cUtilities.CH_RECORDSET_FIELD _
                            & cUtilities.FormatDateString(dtNow, False, "/") & cUtilities.CH_RECORDSET_FIELD & dtNow.ToShortTimeString)
        Catch ex As Exception

        End Try

        ' If FindSales finds nothing, only the header is written and 0 is returned.
        If FindSales(eReport, -1, -1, -1) Then
            Do Until EOF
                oSB.Remove(0, oSB.Length)
                ' A row is kept when its stock quantity or its value is non-zero, and
                ' RepQuantityL1 plays no part. For example, stock quantity 0 with value 2.5 is
                ' written, while 0 and 0 is skipped.
                If DoubleValue("RepStockQuantityL1") <> 0 Or DoubleValue("RepValueL1") <> 0 Then
                    oSB.Append(IntValue("ReportType"))
                    oSB.Append(cUtilities.CH_RECORDSET_FIELD)

                    oSB.Append(LongValue("ReportOffset"))
                    oSB.Append(cUtilities.CH_RECORDSET_FIELD)

                    oSB.Append(LongValue("SubReportOffset"))
                    oSB.Append(cUtilities.CH_RECORDSET_FIELD)

                    ' With bOutPutOffset3 the line gains SubReportOffset2 and has six fields
                    ' instead of five, so the reader must be told which layout to expect.
                    If bOutPutOffset3 Then
                        oSB.Append(LongValue("SubReportOffset2"))
                        oSB.Append(cUtilities.CH_RECORDSET_FIELD)
                    End If

                    oSB.Append(DoubleValue("RepStockQuantityL1"))
                    oSB.Append(cUtilities.CH_RECORDSET_FIELD)

                    ' Unlike BuildReportTextFile, the last field gets no trailing delimiter.
                    oSB.Append(DoubleValue("RepValueL1"))

                    Try
                        objFs.WriteLine(oSB.ToString)
                        ' Counted only after WriteLine returns, so rows lost to write errors are
                        ' not in the total.
                        lCount += 1
                    Catch ex As Exception
                    End Try

                End If

                MoveNext()
            Loop
        End If

        Close()

        Return lCount
    End Function

    ''' <summary>
    ''' Collapses the PluBylevel rows into one line per PLU. Rows are grouped by ReportOffset, and
    ''' each row's SubReportOffset level, stock quantity and value are passed to that PLU's
    ''' cPluLevelTotalsRec. Every group is then written as a fixed-width line of 20 quantity/value
    ''' pairs. Like CreateBackOfficeFile, it writes a header first, closes only the recordset, and
    ''' returns the number of detail lines written.
    ''' </summary>
    Function CreateBackOfficeFilePluByLevel(ByVal cThisEcr As cECRRec, ByVal objFs As StreamWriter) As Long
        Dim oSB As New System.Text.StringBuilder
        Dim lCount As Long = 0
        Dim collTotals As New Collection
        Dim szPluNo As String
        Dim lPluNo As Long
        Dim oPluTotal As cPluLevelTotalsRec
        Dim i As Integer
        ' Levels written per PLU, so each line always has 2 + 2 × 20 = 42 fields, whichever levels
        ' the rows used.
        Dim iMaxLevels As Integer = 20

        Try
            Dim dtNow As Date = Date.Now
            objFs.WriteLine("0" & cUtilities.CH_RECORDSET_FIELD & cThisEcr.EcrNo & cUtilities.CH_RECORDSET_FIELD & cThisEcr.Description & cUtilities.CH_RECORDSET_FIELD _
                            & cUtilities.FormatDateString(dtNow, False, "/") & cUtilities.CH_RECORDSET_FIELD & dtNow.ToShortTimeString)
        Catch ex As Exception

        End Try

        If FindSales(eNumReports.PluBylevel, -1, -1, -1) Then
            Do Until EOF
                ' Same filter as CreateBackOfficeFile: rows with zero stock quantity and zero
                ' value are left out before grouping.
                If DoubleValue("RepStockQuantityL1") <> 0 Or DoubleValue("RepValueL1") <> 0 Then
                    ' The Long offset becomes a string key, since Collection keys are strings; PLU
                    ' 42 is stored under "42".
                    szPluNo = LongValue("ReportOffset")
                    ' The first kept row for a PLU creates its record, and later rows for the same
                    ' PLU find that record by key and are passed to it.
                    If collTotals.Contains(szPluNo) Then
                        oPluTotal = collTotals(szPluNo)
                    Else
                        oPluTotal = New cPluLevelTotalsRec
                        oPluTotal.PluNo = LongValue("ReportOffset")
                        collTotals.Add(oPluTotal, szPluNo)
                    End If

                    ' SubReportOffset is the level index that AddQtyValue receives, paired with
                    ' the row's stock quantity and value.
                    oPluTotal.AddQtyValue(LongValue("SubReportOffset"), DoubleValue("RepStockQuantityL1"), DoubleValue("RepValueL1"))


                End If

                MoveNext()
            Loop
        End If

        Close()

        ' Set once and not changed in the loop, so every line's first column is 1.
        lPluNo = 1
        ' Lines come out in the order in which each PLU was first met in the recordset, since
        ' Collection keeps insertion order.
        For Each oPluTotal In collTotals
            oSB.Remove(0, oSB.Length)
            oSB.Append(lPluNo)
            oSB.Append(cUtilities.CH_RECORDSET_FIELD)

            oSB.Append(oPluTotal.PluNo)
            oSB.Append(cUtilities.CH_RECORDSET_FIELD)

            ' For each level, the default indexer supplies the quantity and Value supplies the
            ' value, written as a pair.
            For i = 1 To iMaxLevels
                oSB.Append(oPluTotal(i))
                oSB.Append(cUtilities.CH_RECORDSET_FIELD)

                oSB.Append(oPluTotal.Value(i))

                ' The delimiter goes only between fields, so the line ends with level 20's value
                ' and no trailing delimiter.
                If i <> iMaxLevels Then
                    oSB.Append(cUtilities.CH_RECORDSET_FIELD)
                End If
            Next

            Try
                objFs.WriteLine(oSB.ToString)
                lCount += 1
            Catch ex As Exception
            End Try
        Next

        ' Releases the grouped records once they have been written.
        collTotals.Clear()
        collTotals = Nothing

        Return lCount
    End Function

    ''' <summary>
    ''' These three overrides give the base recordset the shared schema collections; IndexInfo and
    ''' FieldInfo are filled in New.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' InitReports runs on every read, before the shared collection is returned.
    ''' </summary>
    ReadOnly Property ReportArray() As cCollection
        Get
            Call InitReports()
            Return m_collReports
        End Get
    End Property

    ''' <summary>
    ''' Lists only reports flagged as custom totalizers, plus an optional leading entry carrying
    ''' szNoneText when that text is non-empty. ItemData holds the report object, and ItemData2
    ''' holds its custom slot number.
    ''' </summary>
    Sub InitCustomReportTypesCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim objItem As CustomControl.ComboBoxExItem
        Dim i As Integer
        Dim objReport As cReports

        objCombo.Items.Clear()

        objCombo.AddCol(1, 600)

        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = szNoneText
            objItem.ItemData = Nothing
            objItem.ItemData2 = 0

            objCombo.Items.Add(objItem)
        End If

        ' The upper bound is evaluated once when the loop starts, but each ReportArray read inside
        ' the loop still calls InitReports.
        For i = 0 To Me.ReportArray.Count - 1

            objReport = ReportArray.Item(i)

            If objReport.CustomTotalizer Then
                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = objReport.Description
                objItem.ItemData = objReport

                ' Maps CustomTotal1 to CustomTotal5 onto ItemData2 values 1 to 5, so a caller can
                ' use the slot number directly. Any other custom report gets 0, the same as the
                ' none entry.
                Select Case objReport.ReportNo
                    Case eNumReports.CustomTotal1
                        objItem.ItemData2 = 1
                    Case eNumReports.CustomTotal2
                        objItem.ItemData2 = 2
                    Case eNumReports.CustomTotal3
                        objItem.ItemData2 = 3
                    Case eNumReports.CustomTotal4
                        objItem.ItemData2 = 4
                    Case eNumReports.CustomTotal5
                        objItem.ItemData2 = 5
                    Case Else
                        objItem.ItemData2 = 0

                End Select

                objCombo.Items.Add(objItem)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Default property. Reports are keyed by their enum value as a string, so a report whose enum
    ''' value is 12 is found under "12". Returns Nothing when no such key exists, so callers must
    ''' test the result.
    ''' </summary>
    Default ReadOnly Property GetReport(ByVal eReport As eNumReports) As cReports
        Get
            Dim szindex As String = Val(eReport)
            If ReportArray.Contains(szindex) Then
                Return ReportArray.Item(szindex)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Lists reports whose AllowedInBatchReports is True, storing the report in ItemData and its
    ''' ReportNo in ItemData2. The optional none entry carries Nothing and 0.
    ''' </summary>
    Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, Optional ByVal bShowNone As Boolean = False, Optional ByVal szNoneText As String = "<<NONE>>")
        Dim objItem As CustomControl.ComboBoxExItem
        Dim i As Integer
        Dim objReport As cReports

        objCombo.Items.Clear()

        objCombo.AddCol(1, 400)

        If bShowNone Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = szNoneText
            objItem.ItemData = Nothing
            objItem.ItemData2 = 0

            objCombo.Items.Add(objItem)
        End If

        For i = 0 To ReportArray.Count - 1
            objReport = ReportArray.Item(i)
            If objReport.AllowedInBatchReports() Then
                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = objReport.Description
                objItem.ItemData = objReport
                objItem.ItemData2 = objReport.ReportNo

                objCombo.Items.Add(objItem)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Removes the first {{...}} block, braces included. Example: in "Sales {{x}} Total" the start
    ''' is 6 and the end is 9, so 3 + 2 = 5 characters are removed and "Sales  Total" remains.
    ''' </summary>
    Shared Function RemoveFields(ByVal szDesc As String) As String
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim iLen As Integer

        iStartPos = szDesc.IndexOf(Chr(123) & Chr(123))
        iEndPos = szDesc.IndexOf(Chr(125) & Chr(125))

        iLen = iEndPos - iStartPos

        ' Only the first {{ and the first }} are looked at. When either is missing, or when }}
        ' comes first so iLen is not above zero, the text comes back unchanged.
        If iStartPos <> -1 And iEndPos <> -1 Then
            If iLen > 0 Then
                iLen += 2 'For the end }}
                szDesc = szDesc.Remove(iStartPos, iLen)
            End If
        End If

        Return szDesc
    End Function

    ''' <summary>
    ''' Every instance points at ReportTotals. The shared schema is built only by the first
    ''' instance, and later instances reuse it.
    ''' </summary>
    Sub New()
        TableName = "ReportTotals"

        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("ReportType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            AddField("ReportOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            AddField("SubReportOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            AddField("SubReportOffset2", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            AddField("RepQuantityL1", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepStockQuantityL1", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepValueL1", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepQuantityL2", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepStockQuantityL2", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepValueL2", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepQuantityL3", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepStockQuantityL3", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepValueL3", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("TerminalNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("RepQuantityL4", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepStockQuantityL4", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepValueL4", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepWeightL1", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepWeightL2", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepWeightL3", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)
            AddField("RepWeightL4", cFieldInfo.enumdbFieldType.Float, 4, 20, False, String.Empty)

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' Index 1 covers the full row key of report type, terminal and the three offsets;
            ' index 2 covers only report type and offset.
            AddIndex(1, {"ReportType", "TerminalNo", "ReportOffset", "SubReportOffset", "SubReportOffset2"}, False)
            AddIndex(2, {"ReportType", "ReportOffset"}, False)

        End If

        If m_objTimeBands Is Nothing Then
            m_objTimeBands = New cTimeBandArray
        End If
    End Sub

    ''' <summary>
    ''' Refills the combo with a fixed list in display order. ItemData holds -1 for all functions,
    ''' -2 for prompting, or an eFunctionCounts value, and ItemData2 is not set. The method is
    ''' Shared, so it needs no instance.
    ''' </summary>
    Shared Sub InitFunctionCountsCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        Dim objItem As CustomControl.ComboBoxExItem

        objCombo.Items.Clear()
        ' Re-enables the combo every time it is filled.
        objCombo.Enabled = True

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "All Functions"
        objItem.ItemData = -1
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Prompt For Function"
        objItem.ItemData = -2 'used for temp function selection from control panel d/b maint and other report functions.
        objCombo.Items.Add(objItem)


        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Corrections"
        objItem.ItemData = eFunctionCounts.eCorrections
        objCombo.Items.Add(objItem)


        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Void Transaction"
        objItem.ItemData = eFunctionCounts.eVoidTransactions
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Refund Back To Stock"
        objItem.ItemData = eFunctionCounts.eRefundBackToStock
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Refund"
        objItem.ItemData = eFunctionCounts.eRefundNoStock
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "No Sale"
        objItem.ItemData = eFunctionCounts.eNoSale
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Training"
        objItem.ItemData = eFunctionCounts.eTrainingSales
        objCombo.Items.Add(objItem)


        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Correction After Store"
        objItem.ItemData = eFunctionCounts.eCorrectionsAfterStore
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Transactions"
        objItem.ItemData = cReportTotals.eFunctionCounts.eTransCount
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Tips"
        objItem.ItemData = cReportTotals.eFunctionCounts.eTips
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Removed Serv Charge"
        objItem.ItemData = eFunctionCounts.eRemovedServiceCharge
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Covers"
        objItem.ItemData = eFunctionCounts.eCovers
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Service Charge"
        objItem.ItemData = cReportTotals.eFunctionCounts.eServiceCharge
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "EFT Gratuity"
        objItem.ItemData = cReportTotals.eFunctionCounts.eEFTGratuity
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "EFT Cash Back"
        objItem.ItemData = cReportTotals.eFunctionCounts.eEFTCashBack
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "EFT Charity Donation"
        objItem.ItemData = cReportTotals.eFunctionCounts.eEFTCharityDonation
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "On Account"
        objItem.ItemData = cReportTotals.eFunctionCounts.eOnAccount
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Paid Out"
        objItem.ItemData = cReportTotals.eFunctionCounts.ePaidOut
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Float"
        objItem.ItemData = eFunctionCounts.eFloat
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Paid In"
        objItem.ItemData = cReportTotals.eFunctionCounts.ePaidIn
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Room SettleMents"
        objItem.ItemData = cReportTotals.eFunctionCounts.eRoomSettleMents
        objCombo.Items.Add(objItem)


        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Complimentary"
        objItem.ItemData = eFunctionCounts.eComplimentary
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Wastage"
        objItem.ItemData = eFunctionCounts.eWastage
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Sales Rounding Adjustment"
        objItem.ItemData = eFunctionCounts.eSalesRoundingAdjustment
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Deposit Received"
        objItem.ItemData = cReportTotals.eFunctionCounts.eDepositReceived
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Ledger Settlement"
        objItem.ItemData = cReportTotals.eFunctionCounts.eLedgerSettlement
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Web Orders Settled"
        objItem.ItemData = cReportTotals.eFunctionCounts.eWebOrdersSettled
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Gift Card Sales"
        objItem.ItemData = cReportTotals.eFunctionCounts.eGiftCardSales
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Extra Charge"
        objItem.ItemData = cReportTotals.eFunctionCounts.eExtraCharge
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "Recall Transaction"
        objItem.ItemData = cReportTotals.eFunctionCounts.eRecallTransaction
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.Item(1) = "DRS Paid Out"
        objItem.ItemData = cReportTotals.eFunctionCounts.eDRSPaidOut
        objCombo.Items.Add(objItem)
    End Sub
End Class
