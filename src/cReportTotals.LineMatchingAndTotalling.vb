' Turns individual journal lines into report totals. ProcessTheItem takes one processed line and
' walks every configured report and each of that report's detail rows. ProcessLine acts as the
' filter that decides whether the line counts for a given detail. Each accepted match is then
' handled in one of three ways: card-scheme totals, a closed-table record built from the current
' transaction, or figures added into a caller-owned Hashtable of totals records keyed by report,
' offsets and terminal. Shared state such as m_bSalesByTransaction, m_objTransaction, m_iCovers
' and m_bIsNoSale shapes the results. WaitForUnlock and ProcessCount both work from the shared
' m_lProcessCount counter.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.IO
Imports System.Threading
Imports System.Data.SqlServerCe

Partial Public Class cReportTotals
    Inherits cRecordset
    ''' <summary>
    ''' Returns True only when the line passes every gate in this order: the sales-by-transaction
    ''' pass check, the TimeZoned line-type override, the non-sale exclusion, the CID filter, and
    ''' finally the line-type match in the Select Case. A detail line type that has no Case here
    ''' never matches anything.
    ''' </summary>
    Private Function ProcessLine(objReport As cReports, objReportDet As cReportsDet, objItemStruct As cProcessItem, bFinalLine As Boolean) As Boolean

        ' Starts False and only a matching Case branch sets it, so a line that meets no branch's
        ' conditions gives False.
        Dim bTransLine As Boolean = False
        ' The line type is copied into a local so the TimeZoned option below can replace it
        ' without changing the detail object itself.
        Dim eLineType As cReportsDet.eExamineJournalLines = objReportDet.LineType
        Dim bServiceCharge As Boolean

        ' Setting the result to False first means every Exit Function below returns False.
        ProcessLine = False

        ' When sales are processed by transaction, each report is handled in only one of two
        ' passes. In the final-line pass (bFinalLine True), only reports that do not stream are
        ' handled. In the other pass, only reports that stream are handled. For example,
        ' StreamWhenSalesByTransaction True with bFinalLine True exits with False. When
        ' m_bSalesByTransaction is False, both kinds of call go through.
        If m_bSalesByTransaction Then
            If bFinalLine Then
                If objReport.StreamWhenSalesByTransaction Then
                    Exit Function
                End If
            Else
                If objReport.StreamWhenSalesByTransaction = False Then
                    Exit Function
                End If
            End If
        End If

        ' With this global option set, the TimeZoned report ignores the line type configured on
        ' its detail and matches final lines only, giving one match per transaction's final line.
        If objReport.ReportNo = eNumReports.TimeZoned Then
            If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.TimeZonedReportsByTransaction) Then
                eLineType = cReportTotals.cReportsDet.eExamineJournalLines.eFinalLines
            End If
        End If

        ' Unless the detail includes non-sale types, any line with a nonzero sales type or a mode
        ' other than normal is rejected before the line-type test. The training totals case below
        ' needs training mode, so it can only match on details where IncludeNonSaleTypes is True.
        If objReportDet.IncludeNonSaleTypes = False Then
            If objItemStruct.m_eLineSalesType <> 0 Then
                Exit Function
            End If
            If objItemStruct.m_eLineSalesMode <> cTransItem.eLineSalesMode.eNormal Then
                Exit Function
            End If
        End If

        ' The CID totals report ignores every line whose CID type is zero.
        If objReport.ReportNo = eNumReports.CIDTotals Then
            If objItemStruct.m_iCIDType = 0 Then
                Exit Function
            End If
        End If

        ' Each Case pairs a detail line type with a line type on the item. Most cases also require
        ' TrainingOrWastage to be False, which keeps training and wastage lines out of ordinary
        ' totals. A single item can satisfy several cases, for example as both a media line and a
        ' web order settlement.
        Select Case eLineType
            Case cReportsDet.eExamineJournalLines.eEFTLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eMedia Then
                    ' EFT lines are media lines whose sales group equals 2. Media lines in any
                    ' other group fall through without matching here, though they can still match
                    ' the eMedia case.
                    If CInt(objItemStruct.m_lSalesGroup) = 2 Then
                        If objItemStruct.TrainingOrWastage = False Then
                            bTransLine = True
                        End If
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.ePLUWeight
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePLU Then
                    ' Only weighed PLUs qualify. The test is for a nonzero weight, so negative
                    ' weights are included as well.
                    If objItemStruct.m_dPluWeight <> 0 Then
                        If objItemStruct.TrainingOrWastage = False Then
                            bTransLine = True
                        End If
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.ePLU
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePLU Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.ePlusDiscountLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePlusDiscount Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.ePluTaxTotalLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePlusTax Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eFinalLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eTipLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eTip Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eRemovedServiceCharge
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eServiceChargeRemoved Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eCovers
                ' Covers are counted once per transaction, on its final line. The quantity
                ' actually totalled comes from m_lMajorGroup in ProcessTheItem, not from the line
                ' quantity.
                Dim bCountCovers As Boolean = False
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                    bCountCovers = True
                End If
                If bCountCovers Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eServiceCharge
                ' A service charge is an adjustment line flagged as a service charge. The same
                ' line also satisfies the eAdjustMent case, so a report with details of both types
                ' sees it twice.
                bServiceCharge = False
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eAdjustment Then
                    If objItemStruct.m_bServiceCharge Then
                        bServiceCharge = True
                    End If
                End If
                If bServiceCharge Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eCompedLines
                ' Comped lines are chosen by a positive comp code alone, whatever their line type.
                If objItemStruct.m_iCompCode > 0 Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            ' No TrainingOrWastage test is made here because wastage is what this case collects.
            ' Requiring normal mode keeps wastage rung in training mode out of these totals.
            Case cReportsDet.eExamineJournalLines.eWastageTotalLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                    If objItemStruct.m_eLineSalesType = cTransItem.eLineSaleType.eWasteage Then
                        If objItemStruct.m_eLineSalesMode = cTransItem.eLineSalesMode.eNormal Then
                            bTransLine = True
                        End If
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eChangeLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eChangeLine Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eNoChangeGivenLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eNoChangeGiven Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eAdjustMent
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eAdjustment Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eCorrectedLines
                ' A clerk-corrected line counts only if it adds to the subtotal and is not hidden
                ' on the journal. Corrected lines that do not add to the subtotal never match.
                If objItemStruct.ClerkCorrected Then
                    If objItemStruct.m_bAddsToSubTotal Then
                        If objItemStruct.m_bHiddenOnJournal = False Then
                            If objItemStruct.TrainingOrWastage = False Then
                                bTransLine = True
                            End If
                        End If
                    Else
                        Thread.Sleep(0)
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eCorrectedStoredLines
                ' Works like the corrected-lines case, but limited to corrections made after the
                ' transaction was stored.
                If objItemStruct.m_eCorrectionStatus = cTransItem.eCorrectionType.eClerkCorrectedAfterStore Then
                    If objItemStruct.m_bAddsToSubTotal Then
                        If objItemStruct.m_bHiddenOnJournal = False Then
                            If objItemStruct.TrainingOrWastage = False Then
                                bTransLine = True
                            End If
                        End If
                    Else
                        Thread.Sleep(0)
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eTaxValueLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eTaxValueLine Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eTaxSubLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eTaxSubLine Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eRefundedLines
                ' Refunded lines here are final lines refunded back to stock. The eVoidedLines
                ' case takes refunds with no stock, and eRefundedWithReason takes any refund type.
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                    If objItemStruct.m_eRefundType = cTransItem.eRefundType.eRefundBackToStock Then
                        If objItemStruct.TrainingOrWastage = False Then
                            bTransLine = True
                        End If
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eCustomerVerificationReason
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eCustomerValidation Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eVoidedLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                    If objItemStruct.m_eRefundType = cTransItem.eRefundType.eRefundNoStock Then
                        If objItemStruct.TrainingOrWastage = False Then
                            bTransLine = True
                        End If
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eVoidTransactionLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eVoidTransaction Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eNoSaleLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eNoSale Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eTrainingTotalLines
                ' Training totals take normal-type final lines rung in training mode.
                ' TrainingOrWastage is not tested, because training lines are the target.
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                    If objItemStruct.m_eLineSalesType = cTransItem.eLineSaleType.eNormal Then
                        If objItemStruct.m_eLineSalesMode = cTransItem.eLineSalesMode.eTraining Then   'training mode not transactions carried out in training tbales
                            bTransLine = True
                        End If
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eMedia
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eMedia Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eAgeCheckLinesPass
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eAgeVerifyedLine Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eAgeCheckLinesFail
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eAgeNotVerifyedLine Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eRefundedWithReason
                ' Any refund type other than not-refunded qualifies. A refunded final line can
                ' therefore also be counted by eRefundedLines or eVoidedLines when a report has
                ' those details too.
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                    If objItemStruct.m_eRefundType <> cTransItem.eRefundType.eNotRefunded Then
                        If objItemStruct.TrainingOrWastage = False Then
                            bTransLine = True
                        End If
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eRefundedPLUWithReason
                ' This is the PLU-level counterpart of the case above, matching refunded PLU lines
                ' of any refund type.
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePLU Then
                    If objItemStruct.m_eRefundType <> cTransItem.eRefundType.eNotRefunded Then
                        If objItemStruct.TrainingOrWastage = False Then
                            bTransLine = True
                        End If
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eEFTCashBack
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eEFTCashBack Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eEFTCharityDonation
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eEFTCharityDonation Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eWebOrderSettlements
                ' Web order settlements are media lines whose add source is a web order payment.
                ' These lines also satisfy the eMedia case.
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eMedia Then
                    If objItemStruct.TrainingOrWastage = False Then
                        If objItemStruct.m_eAddSource = cTransItem.eAddSource.eWebOrderPayment Then
                            bTransLine = True
                        End If
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.ePelviVioGiftCardSales
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePelviVioGiftCardSale Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eExtraCharge
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eExtraCharge Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eRecallTransaction
                ' Matches only the final line of a recalled transaction, so each recalled
                ' transaction is counted once.
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                    If objItemStruct.TrainingOrWastage = False Then
                        If objItemStruct.m_bRecalledTrans Then
                            bTransLine = True
                        End If
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eOnAccount
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eOnAccount Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.ePaidOut
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePaidOut Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.edrsPaidOut
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eDRSPaidOut Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.ePaidIn
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePaidIn Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eRoomSettlements
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eRoomSettleMentBalance Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.ePlusWithInterVals
                ' Matches PLU lines carrying a positive interval number; a zero or negative
                ' interval number is excluded.
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePLU Then
                    If objItemStruct.TrainingOrWastage = False Then
                        If objItemStruct.m_lIntervalNo > 0 Then
                            bTransLine = True
                        End If
                    End If
                End If

            Case cReportsDet.eExamineJournalLines.eEFTGratuity
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eEFTGratuity Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eSalesAdjustedLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eSalesRoundingLine Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eDepositRecievedLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eDepositReceived Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eLedgerSettlementLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eLedgerSettleMent Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.ePlusDiscountTaxLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.ePlusDiscountToTaxCode Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eEffectSubTotalLines
                ' Any line that adds to the subtotal matches, whatever its line type.
                If objItemStruct.m_bAddsToSubTotal Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eClerkCorrectLine
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eErrorCorrectItem Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.eItemsPostedToRoom
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eRoomPostedItem Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
            Case cReportsDet.eExamineJournalLines.edrsLines
                If objItemStruct.m_eLineType = cTransItem.eLineTypes.eDrsItem Then
                    If objItemStruct.TrainingOrWastage = False Then
                        bTransLine = True
                    End If
                End If
        End Select

        ' The result reflects only the line-type match, since every earlier gate either exited
        ' with False or let processing continue.
        ProcessLine = bTransLine
    End Function
    ''' <summary>
    ''' Blocks the calling thread until the shared m_lProcessCount drops to zero or below.
    ''' Label.Update repaints the label at once, which matters while this loop keeps the thread
    ''' busy. The label may be Nothing, in which case the method just waits.
    ''' </summary>
    Public Shared Sub WaitForUnlock(lblStat As Windows.Forms.Label)
        ' Holds the last count shown on the label. It starts at 0, so a nonzero count is shown on
        ' the first pass of the loop.
        Dim lProcessCount As Long = 0

        ' Adds a fixed pause of about one second, 100 sleeps of 10 ms, before the count is first
        ' checked.
        For f As Integer = 1 To 100
            Thread.Sleep(10)
        Next

        ' The count is polled every 250 ms with no timeout, so the call returns only once the
        ' count reaches zero or below. The label is rewritten only when the count has changed
        ' since the last display.
        Do Until m_lProcessCount <= 0
            Thread.Sleep(250)
            If lProcessCount <> m_lProcessCount Then
                If lblStat IsNot Nothing Then
                    lblStat.Text = cUsrTxt.Txt("Waiting For Sales Data") & vbCrLf & "Waiting For " & m_lProcessCount & " Process"
                    lblStat.Update()
                End If
                lProcessCount = m_lProcessCount
            End If
        Loop

        ' The completion message is shown even when no waiting was needed.
        If lblStat IsNot Nothing Then
            lblStat.Text = cUsrTxt.Txt("Sales Data Completed")
            lblStat.Update()
        End If
    End Sub

    ''' <summary>
    ''' Takes one processed line through every report and each of its details. For every detail
    ''' ProcessLine accepts, the line becomes card-scheme totals, a closed-table record, or figures
    ''' added to arrDatabaseEntrys. Several details of the same report can accept one line, and each
    ''' acceptance adds again. Writer failures are counted in lErrorCount, and szError keeps only
    ''' the latest message.
    ''' </summary>
    Private Sub ProcessTheItem(objProcessItem As cProcessItem, ByRef arrDatabaseEntrys As Hashtable, ByRef lErrorCount As Long, ByRef objReportTotalsWriter As StreamWriter, ByRef szError As String, bFinalLine As Boolean)
        For Each objReport As cReports In ReportArray.Items
            For Each objReportDet As cReportsDet In objReport.Details.Items
                ' bFinalLine is passed straight through, so the streaming and final-line passes
                ' described in ProcessLine decide which reports this call can touch.
                If ProcessLine(objReport, objReportDet, objProcessItem, bFinalLine) Then
                    Select Case objReport.ReportNo
                        ' The card-scheme quantity goes through CInt, which rounds to the nearest
                        ' integer with halves going to even, so 2.5 becomes 2. The command is
                        ' created only when UpdateTotals returns True.
                        Case eNumReports.EFTCardSchemeTotals
                            Dim objEFTCardSchemeTotalsRec As New cEFTCardSchemeTotalsRec
                            Dim objEFTCardSchemeTotals As New cEFTCardSchemeTotals
                            objEFTCardSchemeTotalsRec.CardScheme = objProcessItem.m_szEFTCardScheme
                            objEFTCardSchemeTotalsRec.TotalCount = CInt(objProcessItem.m_dQty)
                            objEFTCardSchemeTotalsRec.TotalValue = objProcessItem.m_dValue
                            If objEFTCardSchemeTotals.UpdateTotals(objProcessItem.m_szEFTCardScheme, CInt(objProcessItem.m_dQty), objProcessItem.m_dValue) Then
                                CreateRenvaDexCommand(m_dtBusDate, m_szAppPath, m_objThisEcr.EcrNo, eNumRenvaDexCommands.EFTCardSchemeTotals, objEFTCardSchemeTotalsRec.BackOfficeReplyString, m_iSessionNo)
                            End If
                        Case eNumReports.ClosedTablesReport
                            ' Closed-table data comes from the whole current transaction, not from
                            ' the matched line. It is produced only for table-tracked
                            ' transactions.
                            If m_objTransaction.TrackType = cTransaction.eTrackType.eTable Then
                                Dim objReportdataString As cCashOffTablesRec = Nothing
                                ' A positive m_iSendSalesToTerminal sends the record as a text
                                ' line to objReportTotalsWriter instead of storing it. On this
                                ' path no CashOffTables row and no command is created, and nothing
                                ' is written when the writer is Nothing.
                                If m_iSendSalesToTerminal > 0 Then
                                    objReportdataString = New cCashOffTablesRec
                                    objReportdataString.TransGUID = m_objTransaction.TransactionGUID
                                    objReportdataString.TableNo = m_objTransaction.Offset
                                    objReportdataString.Covers = m_objTransaction.Covers(True)
                                    objReportdataString.TimeOn = m_objTransaction.TimeCreated
                                    objReportdataString.TimeOff = m_objTransaction.DateCashedOffSale
                                    objReportdataString.TotalSale = CDbl(m_objTransaction.SaleTotal(True, True))
                                    objReportdataString.TotalMins = m_objTransaction.SaleDurationMins
                                    objReportdataString.ClerkCreated = m_objTransaction.ClerkCreatedSale
                                    objReportdataString.ClerkCashedOff = m_objTransaction.ClerkCashedOffSale
                                    objReportdataString.EcrCashedOff = m_objTransaction.TillCashedOffSale
                                    objReportdataString.BillNo = m_objTransaction.BillNo
                                    objReportdataString.ItemCount = m_objTransaction.PluCount(True, False)
                                    objReportdataString.TrackDesc = m_objTransaction.TrackName
                                    objReportdataString.StoredCount = CInt(m_objTransaction.StoredCount(True, False))
                                    If objReportTotalsWriter IsNot Nothing Then
                                        Try
                                            objReportTotalsWriter.WriteLine(objReportdataString.ReportTotalsString)
                                        Catch ex As Exception
                                            ' A write failure is counted and its message kept, and
                                            ' processing of the remaining reports carries on.
                                            lErrorCount += 1
                                            szError = ex.Message
                                        End Try
                                    End If
                                Else
                                    Dim objCashOffTables As New cCashOffTables
                                    ' Single quotes in the GUID are doubled so the value fits
                                    ' inside the SQL string literal. A missing row is added with
                                    ' its TransGUID key, while an existing row is edited.
                                    ' Processing the same transaction again therefore overwrites
                                    ' its row rather than adding a second one.
                                    If objCashOffTables.Open("Select * From CashOffTables Where TransGUID='" & Replace(m_objTransaction.TransactionGUID, "'", "''") & "'", False) Then
                                        If objCashOffTables.EOF Then
                                            objCashOffTables.AddNew()
                                            objCashOffTables.Fields("TransGUID", Nothing) = m_objTransaction.TransactionGUID
                                        Else
                                            objCashOffTables.Edit()
                                        End If
                                        objCashOffTables.Fields("TableNo", Nothing) = m_objTransaction.Offset
                                        objCashOffTables.Fields("Covers", Nothing) = m_objTransaction.Covers(True)
                                        objCashOffTables.Fields("TimeOn", Nothing) = m_objTransaction.TimeCreated
                                        objCashOffTables.Fields("TimeOff", Nothing) = m_objTransaction.DateCashedOffSale
                                        objCashOffTables.Fields("TotalSale", Nothing) = m_objTransaction.SaleTotal(True, True)
                                        objCashOffTables.Fields("TotalMinutes", Nothing) = m_objTransaction.SaleDurationMins
                                        objCashOffTables.Fields("OpenedClerkID", Nothing) = m_objTransaction.ClerkCreatedSale
                                        objCashOffTables.Fields("FinalClerkID", Nothing) = m_objTransaction.ClerkCashedOffSale
                                        objCashOffTables.Fields("Ecr", Nothing) = m_objTransaction.TillCashedOffSale
                                        objCashOffTables.Fields("BillNo", Nothing) = m_objTransaction.BillNo
                                        objCashOffTables.Fields("ItemCount", Nothing) = m_objTransaction.PluCount(True, False)
                                        objCashOffTables.Fields("TrackDesc", Nothing) = m_objTransaction.TrackName
                                        objCashOffTables.Fields("StoredCount", Nothing) = m_objTransaction.StoredCount(True, False)
                                        objCashOffTables.Fields("ResType", Nothing) = m_objTransaction.ResType
                                        objCashOffTables.Fields("BookingRef", Nothing) = m_objTransaction.ResBookingRef
                                        ' The record is filled from the recordset before Update,
                                        ' so it carries the field values just assigned above.
                                        objReportdataString = New cCashOffTablesRec
                                        objReportdataString.InitFromDataBase(objCashOffTables)
                                        objCashOffTables.Update()
                                    End If
                                    ' Close runs whether or not Open succeeded. The record, and so
                                    ' the command, exists only when Open succeeded.
                                    objCashOffTables.Close()
                                    If objReportdataString IsNot Nothing Then
                                        CreateRenvaDexCommand(m_dtBusDate, m_szAppPath, m_objThisEcr.EcrNo, eNumRenvaDexCommands.ClosedTableReportData, objReportdataString.BackOfficeReplyString, m_iSessionNo)
                                    End If
                                End If
                            End If
                        Case Else
                            ' The general path works out three offsets, a quantity, a stock
                            ' quantity, a value and a modifier for the line. It then applies sign
                            ' changes and adds the result to the record for its key.
                            Dim eCurrentReportType As eNumReports
                            Dim lOffSet As Long
                            Dim lSubOffSet As Long
                            Dim lSubOffSet2 As Long
                            Dim dQty As Double = 0
                            Dim dStockQty As Double = 0
                            Dim dVal As Double = 0
                            Dim dModifier As Double = 0
                            Dim eQtyType As Integer
                            Dim eValType As Integer
                            Dim eModifierType As Integer
                            ' Each offset comes from GetOffset using one of the detail's offset
                            ' types. Together with the report number and the terminal, the offsets
                            ' pick the bucket the figures land in.
                            lOffSet = GetOffset(objProcessItem, objReportDet.OffsetType, objReport)
                            lSubOffSet = GetOffset(objProcessItem, objReportDet.SubOffsetType, objReport)
                            lSubOffSet2 = GetOffset(objProcessItem, objReportDet.SubOffsetType2, objReport)
                            dQty = 0
                            dStockQty = 0
                            dVal = 0
                            dModifier = 0
                            eCurrentReportType = objReport.ReportNo
                            eModifierType = objReportDet.WeightType
                            ' The modifier is the PLU weight or the stock modifier, depending on
                            ' the detail's weight type. Any other weight type leaves it at 0 until
                            ' the report-specific overrides below.
                            Select Case eModifierType
                                Case cReportTotals.cReportsDet.eUseValueType.eNormalValue
                                    dModifier = objProcessItem.m_dPluWeight
                                Case cReportTotals.cReportsDet.eUseValueType.eModifierValue
                                    dModifier = objProcessItem.m_dStockModifier
                            End Select
                            eValType = objReportDet.ValueType
                            ' A value type not listed here leaves dVal at 0, so such a detail adds
                            ' only quantities.
                            Select Case eValType
                                Case cReportTotals.cReportsDet.eUseValueType.eNormalValue
                                    dVal = objProcessItem.m_dValue
                                Case cReportTotals.cReportsDet.eUseValueType.eCompedValue
                                    dVal = objProcessItem.m_dCompedValue
                                Case cReportTotals.cReportsDet.eUseValueType.eTaxTotalValue
                                    dVal = objProcessItem.m_dTaxTotalNonAddOn
                                Case cReportTotals.cReportsDet.eUseValueType.eModifierValue
                                    dVal = objProcessItem.m_dStockModifier
                            End Select
                            ' IgnoreQty zeroes both quantities. eQtyIsAlways1 counts each matched
                            ' line as one, so a line of quantity 3 adds 1.
                            If objReportDet.IgnoreQty = False Then
                                dQty = objProcessItem.m_dQty
                                dStockQty = objProcessItem.m_dStockQty
                                eQtyType = objReportDet.QtyType
                                If eQtyType = cReportTotals.cReportsDet.eUseQtyType.eQtyIsAlways1 Then
                                    dQty = 1
                                    dStockQty = 1
                                End If
                            Else
                                dQty = 0
                                dStockQty = 0
                            End If
                            ' This runs after the quantity rules, so the stock quantity copies
                            ' whatever dQty became, including 1 or 0.
                            If objReportDet.StockQtyIsTillQty Then
                                dStockQty = dQty
                            End If
                            ' Covers details replace both quantities with m_lMajorGroup and the
                            ' value with the line value. This overrides IgnoreQty, the quantity
                            ' type and the value type set above.
                            If objReportDet.LineType = cReportTotals.cReportsDet.eExamineJournalLines.eCovers Then
                                dQty = objProcessItem.m_lMajorGroup
                                dStockQty = objProcessItem.m_lMajorGroup
                                dVal = objProcessItem.m_dValue
                            End If
                            ' Some reports replace figures. ASPHByTimeZone takes the
                            ' transaction-level m_iCovers as its modifier, and TaxTotalsByTimeZone
                            ' takes the add-on tax. TimeZoned counts each non-no-sale final line
                            ' as one transaction.
                            Select Case eCurrentReportType
                                Case eNumReports.ASPHByTimeZone
                                    dModifier = m_iCovers
                                Case eNumReports.TaxTotalsByTimeZone
                                    dModifier = objProcessItem.m_dTaxTotalAddOn
                                Case eNumReports.TimeZoned
                                    If objProcessItem.m_eLineType = cTransItem.eLineTypes.eFinalLine Then
                                        If m_bIsNoSale = False Then
                                            dQty = 1
                                            ' A refunded final line counts as -1 transaction, so a
                                            ' refund cancels a sale in the transaction count. A
                                            ' no-sale transaction counts 0.
                                            If objProcessItem.m_eRefundType <> 0 Then
                                                dQty *= -1
                                            End If
                                        Else
                                            dQty = 0
                                        End If
                                        dStockQty = dQty
                                    End If

                            End Select
                            ' The three sign flips apply one after another and multiply together.
                            ' For example, a corrected line worth 5 on a detail with
                            ' MakeValNegative goes to -5 and then back to 5.
                            If objProcessItem.m_eCorrectionStatus <> 0 Then
                                dQty *= -1
                                dStockQty *= -1
                                dVal *= -1
                                dModifier *= -1
                            End If
                            If objReportDet.MakeQtyNegative Then
                                dQty *= -1
                                dStockQty *= -1
                            End If
                            If objReportDet.MakeValNegative Then
                                dVal *= -1
                                dModifier *= -1
                            End If
                            Dim lTerminalNo As Long = objProcessItem.m_iTerminalNo
                            Dim szKey As String
                            ' The key joins report number, the three offsets and the terminal with
                            ' colons, for example 7:12:0:0:3. Lines sharing a key add into the
                            ' same record.
                            szKey = eCurrentReportType & ":" & lOffSet & ":" & lSubOffSet & ":" & lSubOffSet2 & ":" & objProcessItem.m_iTerminalNo
                            Dim objDatabaseEntry As cReportTotalsDatabaseRec
                            ' arrDatabaseEntrys belongs to the caller and lives across calls.
                            ' Records built up over many lines stay in the table until the caller
                            ' uses them.
                            If arrDatabaseEntrys.ContainsKey(szKey) Then
                                objDatabaseEntry = arrDatabaseEntrys(szKey)
                            Else
                                objDatabaseEntry = New cReportTotalsDatabaseRec(eCurrentReportType, lOffSet, lSubOffSet, lSubOffSet2, objProcessItem.m_iTerminalNo)
                                arrDatabaseEntrys.Add(szKey, objDatabaseEntry)
                            End If
                            ' This entry receives all four figures, after the sign changes,
                            ' through AddQtyValue.
                            objDatabaseEntry.AddQtyValue(dQty, dVal, dStockQty, dModifier)
                            lTerminalNo = objDatabaseEntry.TerminalNo
                    End Select
                End If
            Next
        Next
        Select Case objProcessItem.m_eLineType
            Case cTransItem.eLineTypes.eOldStyleVoidLastTransaction
        End Select
    End Sub
    ''' <summary>
    ''' Returns the same shared counter that WaitForUnlock polls, so callers can check for
    ''' outstanding processes without blocking.
    ''' </summary>
    Shared Function ProcessCount() As Long
        ProcessCount = m_lProcessCount
    End Function
End Class
