' Builds, once per instance, the catalogue of report definitions that cReportTotals keeps in
' m_collReports, keyed by report number. InitReports creates one cReports object for each
' eNumReports value it covers. Each object gets a display title, two triples of
' eNumMainOffsetTypes and a set of flags. Many then receive one or more journal-line rules through
' AddLineType before being stored. Each rule pairs an eExamineJournalLines selector from
' cReportsDet with up to three eNumReportTypes keys and value and quantity options. The collection
' is created only when the field is Nothing, and nothing here clears or rebuilds it, so every
' later call leaves the first call's result in place.
Partial Public Class cReportTotals
    Inherits cRecordset

    ''' <summary>
    ''' Registers every report definition in a fixed sequence: construct, attach line rules, store
    ''' under ReportNo. It takes no arguments and returns nothing. Its only effect is on
    ''' m_collReports, and only when that field is Nothing on entry. Entries are added in the order
    ''' the blocks appear below, so a new report goes wherever its block is placed.
    ''' </summary>
    Private Sub InitReports()
        ' One variable serves every block. It is reassigned to a new cReports at the start of each
        ' block. So every AddLineType call applies to the report constructed most recently above
        ' it, and every AddItem stores that same object.
        Dim cReports As cReportTotals.cReports

        ' Lazy guard: once the field holds a collection, the whole body is skipped. A second call
        ' therefore neither duplicates entries nor picks up edits to these blocks for an instance
        ' that has already run it. All report definitions live inside this If, so changes belong
        ' here.
        If (Me.m_collReports Is Nothing) Then
            ' The field is set before any report is added. From this point on, the guard above
            ' sees a non-Nothing collection, whatever the remaining steps do.
            Me.m_collReports = New cCollection()

            ' Constructor arguments, in the order every block uses them: report number, display
            ' title, a Boolean that is True in every block here, a first triple of main offset
            ' types, a Boolean, a second triple, and three trailing Booleans. Here both triples
            ' are PLU, PriceLevel, None, and the trailing flags are True, True, False. That is the
            ' most common combination in this method.
            cReports = New cReports(eNumReports.PluBylevel, "Plu By Level", True, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.PriceLevel, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.PriceLevel, eNumMainOffsetTypes.None, True, True, False)
            ' AddLineType arguments, as used throughout: a journal-line selector, three
            ' eNumReportTypes keys, three Booleans, a value type, a Boolean, a quantity type, a
            ' Boolean and a final value type. This rule reads ePLU lines with keys PLU then
            ' PriceLevel, mirroring the first offset triple position by position. All other
            ' options take the settings most rules below also use.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.PLU, eNumReportTypes.PriceLevel, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' The key is read back from the object's ReportNo property rather than restated from
            ' the enum. So each block names its report number once, in the constructor call.
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Uses all three grouping positions (PLU, Modifiers, Clerk), identical in both
            ' triples.
            cReports = New cReports(eNumReports.PluByModifier, "Plu By Modifier", True, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Modifiers, eNumMainOffsetTypes.Clerk, False, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Modifiers, eNumMainOffsetTypes.Clerk, True, True, False)
            ' Keys follow the triple's order. The report-type member is the singular Modifier,
            ' while the offset member is Modifiers.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.PLU, eNumReportTypes.Modifier, eNumReportTypes.Clerk, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Grouped by SalesGroups, then PLU. No AddLineType call follows, so this definition
            ' carries no journal-line rule of its own. Several later blocks also go straight from
            ' the constructor to AddItem in this way.
            cReports = New cReports(eNumReports.PluByGroup, "Plu By Sales Group", True, _
                eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Primary group outer and PLU inner, in both triples.
            cReports = New cReports(eNumReports.PluByPrimaryGroup, "Plu By Primary Group", True, _
                eNumMainOffsetTypes.PrimaryGroups, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.PrimaryGroups, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            ' Keys are PrimaryGroup first and PLU second, the same outer and inner order as the
            ' offset triple. Swapping them here would make the rule's keys disagree with the
            ' triple.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.PrimaryGroup, eNumReportTypes.PLU, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Single-level grouping: only the first position of each triple is set, with
            ' PrimaryGroups. No line rule is attached.
            cReports = New cReports(eNumReports.PrimaryGroup, "Primary Groups", True, _
                eNumMainOffsetTypes.PrimaryGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.PrimaryGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' This and the next three After Discount definitions (major group, primary group, PLU)
            ' share one pattern. Each has a single grouping level, identical triples and no line
            ' rule. They differ only in report number, title and the offset member in the first
            ' position.
            cReports = New cReports(eNumReports.SalesGroupAfterDiscount, "Sales Group After Discount", True, _
                eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same single-level layout with MajorGroups.
            cReports = New cReports(eNumReports.MajorGroupAfterDiscount, "Major Group After Discount", True, _
                eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same single-level layout with PrimaryGroups, matching the Primary Groups report's
            ' triples under a different number and title.
            cReports = New cReports(eNumReports.PrimaryGroupAfterDiscount, "Primary Group After Discount", True, _
                eNumMainOffsetTypes.PrimaryGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.PrimaryGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' PLU-only triples, the same as those of ConsolidatedPlu and PluStock further down. Of
            ' those two, only ConsolidatedPlu adds a rule.
            cReports = New cReports(eNumReports.PluAfterDiscount, "PLU After Discount", True, _
                 eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' MajorGroups then Tax in both triples. The Net report that follows uses the same
            ' triples.
            cReports = New cReports(eNumReports.MajorGroupByTaxCodeGross, "Major Group By Tax Code Gross", True, _
                eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, True, True, False)
            ' Reads PLU tax-total lines, keyed PluTaxNo, PLU and IsTaxAddOn rather than a copy of
            ' the MajorGroups, Tax triple. The last argument is eModifierValue, the only place in
            ' this method where the final value type is not eNormalValue. The Plu Tax Totals rule
            ' further down is otherwise identical.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePluTaxTotalLines, eNumReportTypes.PluTaxNo, eNumReportTypes.PLU, eNumReportTypes.IsTaxAddOn, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eModifierValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same triples as the Gross report above but with no line rule. The two definitions
            ' differ only in number, title and the rule attached to Gross.
            cReports = New cReports(eNumReports.MajorGroupByTaxCodeNet, "Major Group By Tax Code Net", True, _
                eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' MajorGroups over PLU with no rule. PluByPrimaryGroup has the same two-level layout
            ' and does attach a PLU rule.
            cReports = New cReports(eNumReports.PluByMajorGroup, "Plu By Major Group", True, _
                eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' The two triples differ in order: the first lists PLU before Seatingarea, the second
            ' lists Seatingarea before PLU. The rule's keys, PLU then SeatingArea, follow the
            ' first triple.
            cReports = New cReports(eNumReports.PluBySeatingArea, "Plu By Seating Area", True, _
               eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Seatingarea, eNumMainOffsetTypes.None, False, _
               eNumMainOffsetTypes.Seatingarea, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            ' Reads plain PLU lines, with SeatingArea as the second key.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.PLU, eNumReportTypes.SeatingArea, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same swap as the PLU version: SalesGroups before Seatingarea in the first triple,
            ' the reverse in the second. No rule is attached.
            cReports = New cReports(eNumReports.SalesGroupBySeatingArea, "Sales Group By Seating Area", True, _
                eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.Seatingarea, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.Seatingarea, eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' MajorGroups version of the same swapped layout, also without a rule.
            cReports = New cReports(eNumReports.MajorGroupBySeatingArea, "Major Group By Seating Area", True, _
               eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.Seatingarea, eNumMainOffsetTypes.None, False, _
               eNumMainOffsetTypes.Seatingarea, eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Three-level grouping (PLU, Clerk, Hour), identical in both triples.
            cReports = New cReports(eNumReports.PluByClerkByHour, "Plu By Clerk And Hour", True, _
             eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Hour, False, _
             eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Hour, True, True, False)
            ' Reads ePLU lines with keys in the same three positions as the triple, including Hour
            ' in the third.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.PLU, eNumReportTypes.Clerk, eNumReportTypes.Hour, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same title pattern, triples and keys as the preceding report. The rule differs only
            ' in its selector, ePlusDiscountLines instead of ePLU. So the two reports share a
            ' layout but draw on different journal lines.
            cReports = New cReports(eNumReports.PluDiscountByClerkByHour, "Plu Discount By Clerk And Hour", True, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Hour, False, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Hour, True, True, False)
            ' Apart from the selector, every argument matches the rule of the report above.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePlusDiscountLines, eNumReportTypes.PLU, eNumReportTypes.Clerk, eNumReportTypes.Hour, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' The triples differ. The first is PLU, Adjustment, Tax; the second is Adjustment,
            ' Tax, None, which drops PLU and moves the other two left one place.
            cReports = New cReports(eNumReports.AdjustmentByTaxNo, "Adjustment By Tax No", True, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.Tax, False, _
            eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, True, True, False)
            ' Reads discount tax lines and keeps all three keys: PLU, Adjustment and PluTaxNo.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePlusDiscountTaxLines, eNumReportTypes.PLU, eNumReportTypes.Adjustment, eNumReportTypes.PluTaxNo, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Shares the PLU and PriceLevel triples of the first report but has no rule. Average
            ' Plu Weight Price and KV Stat Counter further down repeat that arrangement.
            cReports = New cReports(eNumReports.PluWeightByLevel, "Plu Weight By Level", True, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.PriceLevel, eNumMainOffsetTypes.None, False, _
             eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.PriceLevel, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' PLU-only grouping, with no rule.
            cReports = New cReports(eNumReports.PluStock, "Plu Stock", True, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Title says By Level. The triples match the other PriceLevel definitions, with no
            ' rule.
            cReports = New cReports(eNumReports.AveragePluWeightPrice, "Average Plu Weight Price By Level", True, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.PriceLevel, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.PriceLevel, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Single-level SalesGroups report.
            cReports = New cReports(eNumReports.SalesGroups, "Sales Groups", True, _
            eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Reads plain PLU lines and sets only the first key, SalesGroups, leaving the other
            ' two None.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.SalesGroups, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' MajorGroups counterpart of the sales group report, in the same shape.
            cReports = New cReports(eNumReports.MajorGroups, "Major Groups", True, _
             eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
             eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' As above, only the first key is set, here MajorGroups.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.MajorGroups, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Single-level Adjustment grouping.
            cReports = New cReports(eNumReports.Adjustments, "Adjustments", True, _
             eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
             eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Reads eAdjustMent lines rather than PLU lines. The same selector returns in
            ' Adjustments By Reason, Clerk Adjustments By Reason and Time Zone By Adjustment.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eAdjustMent, eNumReportTypes.Adjustment, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Adds AdjustmentReasons as a second grouping level.
            cReports = New cReports(eNumReports.AdjustmentsByReason, "Adjustments By Reason", True, _
            eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.AdjustmentReasons, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.AdjustmentReasons, eNumMainOffsetTypes.None, True, True, False)
            ' Second key is AdjustMentReason, matching the second offset position.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eAdjustMent, eNumReportTypes.Adjustment, eNumReportTypes.AdjustMentReason, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Paid-out reasons outer, Clerk inner.
            cReports = New cReports(eNumReports.PaidOutByReason, "Paid Out By Reason By Clerk", True, _
            eNumMainOffsetTypes.PaidOutReasons, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.PaidOutReasons, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, True, True, False)
            ' Reads ePaidOut lines. Function Counts also uses this selector, keyed PaidOut instead
            ' of by reason.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePaidOut, eNumReportTypes.PaidOutReasons, eNumReportTypes.Clerk, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Mirror of the paid-out report for paid-in reasons.
            cReports = New cReports(eNumReports.PaidInByReason, "Paid In By Reason By Clerk", True, _
            eNumMainOffsetTypes.PaidInReasons, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.PaidInReasons, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, True, True, False)
            ' Reads ePaidIn lines, with keys in the same reason-then-clerk order.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePaidIn, eNumReportTypes.PaidInReasons, eNumReportTypes.Clerk, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk outer and correction reason inner.
            cReports = New cReports(eNumReports.CorrectionByClerkByReason, "Correction By Clerk By Reason", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.CorrectionReasons, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.CorrectionReasons, eNumMainOffsetTypes.None, True, True, False)
            ' Uses eClerkCorrectLine, a different selector from the eCorrectedLines and
            ' eCorrectedStoredLines used by the function-count reports.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eClerkCorrectLine, eNumReportTypes.Clerk, eNumReportTypes.CorrectionReasons, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk outer and void-transaction reason inner.
            cReports = New cReports(eNumReports.VoidTransByClerkByReason, "Void Trans By Clerk By Reason", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.VoidTransReasons, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.VoidTransReasons, eNumMainOffsetTypes.None, True, True, False)
            ' Reads eVoidTransactionLines, the same selector the function-count reports key as
            ' VoidTransactions.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eVoidTransactionLines, eNumReportTypes.Clerk, eNumReportTypes.VoidTransReasons, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Three levels: Clerk, Adjustment, AdjustmentReasons.
            cReports = New cReports(eNumReports.ClerkAdjustmentsByReason, "Clerk Adjustments By Reason", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.AdjustmentReasons, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.AdjustmentReasons, True, True, False)
            ' Same eAdjustMent selector as the Adjustments reports, with all three keys set in the
            ' triple's order.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eAdjustMent, eNumReportTypes.Clerk, eNumReportTypes.Adjustment, eNumReportTypes.AdjustMentReason, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Two-level Clerk and Adjustment grouping with no rule, unlike the three-level report
            ' above.
            cReports = New cReports(eNumReports.ClerkByAdjustment, "Clerk Adjustments", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk outer and Medias inner. Two rules follow, one for media lines and one for
            ' change lines.
            cReports = New cReports(eNumReports.ClerkByMedia, "Clerk Medias", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, True, True, False)
            ' Reads media lines keyed Clerk, then Medias.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eMedia, eNumReportTypes.Clerk, eNumReportTypes.Medias, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Change lines use the same keys as media lines, but the three Booleans after the keys
            ' are True, True, True. That combination appears only on eChangeLines rules and on the
            ' final-line rule of Track Movements. Keep it when copying a change-line rule into
            ' another report.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eChangeLines, eNumReportTypes.Clerk, eNumReportTypes.Medias, eNumReportTypes.None, _
                True, True, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk over MajorGroups, with no rule.
            cReports = New cReports(eNumReports.ClerkByMajorGroup, "Clerk Major Groups", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk over SalesGroups, with no rule.
            cReports = New cReports(eNumReports.ClerkBySalesGroup, "Clerk Sales Groups", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same triples as Clerk Medias but with neither the media rule nor the change rule.
            cReports = New cReports(eNumReports.ClerkMediaReconciliation, "Clerk Media Reconciliation", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk outer and PLU inner.
            cReports = New cReports(eNumReports.ClerkByPLU, "Clerk Plus", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            ' Reads plain PLU lines keyed Clerk, then PLU.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.Clerk, eNumReportTypes.PLU, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' The grouping uses one offset member, AgeVerificationPassOrFail, with Age second. The
            ' rules below split pass and fail.
            cReports = New cReports(eNumReports.AgeVerification, "Age Verification", True, _
                eNumMainOffsetTypes.AgeVerificationPassOrFail, eNumMainOffsetTypes.Age, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.AgeVerificationPassOrFail, eNumMainOffsetTypes.Age, eNumMainOffsetTypes.None, True, True, False)
            ' Pass lines get the AgeVerificationPass key in the first position.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eAgeCheckLinesPass, eNumReportTypes.AgeVerificationPass, eNumReportTypes.Age, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Fail lines use their own selector and the AgeVerificationFail key, with the same Age
            ' second key.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eAgeCheckLinesFail, eNumReportTypes.AgeVerificationFail, eNumReportTypes.Age, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Groups by RoomChargeCode.
            cReports = New cReports(eNumReports.ItemsPostedToRoom, "Items Posted To Room", True, _
                eNumMainOffsetTypes.RoomChargeCode, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.RoomChargeCode, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' The rule keys eItemsPostedToRoom lines by ItemOffset, which is not one of the offset
            ' members above.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eItemsPostedToRoom, eNumReportTypes.ItemOffset, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk is placed in front of the age verification layout, using all three positions.
            cReports = New cReports(eNumReports.AgeVerificationByClerk, "Clerk Age Verification", True, _
               eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.AgeVerificationPassOrFail, eNumMainOffsetTypes.Age, False, _
               eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.AgeVerificationPassOrFail, eNumMainOffsetTypes.Age, True, True, False)
            ' Pass rule with Clerk first, then the pass key, then Age.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eAgeCheckLinesPass, eNumReportTypes.Clerk, eNumReportTypes.AgeVerificationPass, eNumReportTypes.Age, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Fail rule in the same shape as the pass rule above.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eAgeCheckLinesFail, eNumReportTypes.Clerk, eNumReportTypes.AgeVerificationFail, eNumReportTypes.Age, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Titled Plu. PLU-only grouping.
            cReports = New cReports(eNumReports.ConsolidatedPlu, "Plu", True, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Reads ePLU lines with the single key PLU.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.PLU, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Identical to the report above except for number, title and the last constructor
            ' flag, which is True here. Only this report and Media Stream set that flag.
            cReports = New cReports(eNumReports.PluStockStream, "Plu Stock Stream", True, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, True)
            ' Same rule as the one attached to the Plu report.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.PLU, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same triples and rules as Clerk Medias. It differs only in number, title and the
            ' last constructor flag, True here as in Plu Stock Stream.
            cReports = New cReports(eNumReports.MediaStream, "Media Stream", True, _
                eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, True, True, True)
            ' Media rule with Clerk, then Medias, as in Clerk Medias.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eMedia, eNumReportTypes.Clerk, eNumReportTypes.Medias, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Change-line rule with the True, True, True Booleans, matching the one in Clerk
            ' Medias.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eChangeLines, eNumReportTypes.Clerk, eNumReportTypes.Medias, eNumReportTypes.None, _
                True, True, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' PLU-only grouping over discount lines.
            cReports = New cReports(eNumReports.DiscountByPlu, "Plu Discount", True, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Reads ePlusDiscountLines keyed by PLU alone.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePlusDiscountLines, eNumReportTypes.PLU, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Three levels: Adjustment, PLU, Seatingarea.
            cReports = New cReports(eNumReports.AdjustmentsByPluDiscount, "Adjustments By Plu Discount", True, _
                eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Seatingarea, False, _
                eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Seatingarea, True, True, False)
            ' Reads PLU discount lines with keys in the same order as the triple.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePlusDiscountLines, eNumReportTypes.Adjustment, eNumReportTypes.PLU, eNumReportTypes.SeatingArea, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Offsets use the TimeZones member; the rule's matching key is TimeZoned. Both names
            ' stand for the first position.
            cReports = New cReports(eNumReports.TimeZoneByPluDisc, "Time Zone By Plu Discount", True, _
                eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Adjustment, False, _
                eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Adjustment, True, True, False)
            ' Discount lines keyed TimeZoned, PLU, Adjustment.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePlusDiscountLines, eNumReportTypes.TimeZoned, eNumReportTypes.PLU, eNumReportTypes.Adjustment, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Time zone over PLU, without the adjustment level.
            cReports = New cReports(eNumReports.TimeZoneByPlu, "Time Zone By Plu", True, _
                eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            ' Plain PLU lines keyed TimeZoned, then PLU.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.TimeZoned, eNumReportTypes.PLU, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Gathers many unrelated journal-line kinds under the single FunctionCounts offset.
            ' Each rule pairs one selector with its own first key and leaves the other two None.
            ' The two reports that follow repeat most of this list with clerk keys in front, so a
            ' counter added here appears there only if added to each.
            cReports = New cReports(eNumReports.FunctionCounts, "Function Counts", True, _
                eNumMainOffsetTypes.FunctionCounts, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.FunctionCounts, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Corrections is the only rule in this list with eQtyIsAlways1. The
            ' corrected-after-store rule further down uses eNormalQty, so the two correction
            ' counters take their quantity differently.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCorrectedLines, eNumReportTypes.Corrections, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eQtyIsAlways1, True, cReportsDet.eUseValueType.eNormalValue)
            ' Refunds, and voids just below, are the only rules in this list that set the Boolean
            ' before the quantity type to True.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRefundedLines, eNumReportTypes.Refunds, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eVoidedLines, eNumReportTypes.Voids, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Void transactions use the same selector as Void Trans By Clerk By Reason, keyed here
            ' as VoidTransactions.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eVoidTransactionLines, eNumReportTypes.VoidTransactions, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eNoSaleLines, eNumReportTypes.NoSale, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eTrainingTotalLines, eNumReportTypes.Training, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Corrections after store use a separate selector, eCorrectedStoredLines, from plain
            ' corrections.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCorrectedStoredLines, eNumReportTypes.CorrectionsAfterStore, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Final lines feed the TransactionCount key. This rule and the Covers rule are the two
            ' in this list that set the Boolean before the final value type to False.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFinalLines, eNumReportTypes.TransactionCount, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, False, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eTipLines, eNumReportTypes.Tips, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRemovedServiceCharge, eNumReportTypes.RemovedServiceCharge, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Covers sets that same Boolean to False, like the final-line rule above.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCovers, eNumReportTypes.Covers, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, False, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eServiceCharge, eNumReportTypes.ServiceCharge, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTGratuity, eNumReportTypes.EFTGratuity, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTCashBack, eNumReportTypes.EFTCashBack, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eOnAccount, eNumReportTypes.OnAccount, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePaidOut, eNumReportTypes.PaidOut, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePaidIn, eNumReportTypes.PaidIn, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFloat, eNumReportTypes.Float, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRoomSettlements, eNumReportTypes.RoomSettlements, eNumReportTypes.None, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Comped lines are the only rule in this list whose first value type is eCompedValue.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCompedLines, eNumReportTypes.Complimentary, eNumReportTypes.None, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eCompedValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eWastageTotalLines, eNumReportTypes.Wastage, eNumReportTypes.None, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eSalesAdjustedLines, eNumReportTypes.SaleRoundingAdjustment, eNumReportTypes.None, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eDepositRecievedLines, eNumReportTypes.DepositRecieved, eNumReportTypes.None, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eLedgerSettlementLines, eNumReportTypes.LedgerSettleMents, eNumReportTypes.None, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTCharityDonation, eNumReportTypes.EFTCharityDonation, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eWebOrderSettlements, eNumReportTypes.WebOrderSettlements, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePelviVioGiftCardSales, eNumReportTypes.GiftCardSales, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eExtraCharge, eNumReportTypes.ExtraChargeSales, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRecallTransaction, eNumReportTypes.RecallTransaction, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Last rule of the list. The report is stored only after all these rules have been
            ' attached.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.edrsPaidOut, eNumReportTypes.DRSPaidOut, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)

            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk outer, FunctionCounts inner. Its rules repeat the Function Counts list with a
            ' clerk key in the first position.
            cReports = New cReports(eNumReports.FunctionCountsByClerk, "Clerk Function Counts", True, _
               eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.FunctionCounts, eNumMainOffsetTypes.None, False, _
               eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.FunctionCounts, eNumMainOffsetTypes.None, True, True, False)
            ' Corrections use ClerkCorrected rather than Clerk as the first key, as does the
            ' corrected-after-store rule. Comped lines use ClerkComped. Every other rule here
            ' starts with Clerk.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCorrectedLines, eNumReportTypes.ClerkCorrected, eNumReportTypes.Corrections, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eQtyIsAlways1, True, cReportsDet.eUseValueType.eNormalValue)
            ' As in Function Counts, refunds and voids set the Boolean before the quantity type to
            ' True.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRefundedLines, eNumReportTypes.Clerk, eNumReportTypes.Refunds, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eVoidedLines, eNumReportTypes.Clerk, eNumReportTypes.Voids, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eVoidTransactionLines, eNumReportTypes.Clerk, eNumReportTypes.VoidTransactions, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eNoSaleLines, eNumReportTypes.Clerk, eNumReportTypes.NoSale, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eTrainingTotalLines, eNumReportTypes.Clerk, eNumReportTypes.Training, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCorrectedStoredLines, eNumReportTypes.ClerkCorrected, eNumReportTypes.CorrectionsAfterStore, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Final lines move TransactionCount to the second key, and keep the False before the
            ' final value type.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFinalLines, eNumReportTypes.Clerk, eNumReportTypes.TransactionCount, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, False, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eTipLines, eNumReportTypes.Clerk, eNumReportTypes.Tips, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRemovedServiceCharge, eNumReportTypes.Clerk, eNumReportTypes.RemovedServiceCharge, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Covers keeps the False setting from the Function Counts list.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCovers, eNumReportTypes.Clerk, eNumReportTypes.Covers, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, False, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eServiceCharge, eNumReportTypes.Clerk, eNumReportTypes.ServiceCharge, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTGratuity, eNumReportTypes.Clerk, eNumReportTypes.EFTGratuity, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTCashBack, eNumReportTypes.Clerk, eNumReportTypes.EFTCashBack, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eOnAccount, eNumReportTypes.Clerk, eNumReportTypes.OnAccount, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePaidOut, eNumReportTypes.Clerk, eNumReportTypes.PaidOut, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePaidIn, eNumReportTypes.Clerk, eNumReportTypes.PaidIn, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFloat, eNumReportTypes.Clerk, eNumReportTypes.Float, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRoomSettlements, eNumReportTypes.Clerk, eNumReportTypes.RoomSettlements, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Comped lines keep eCompedValue and take ClerkComped as the first key.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCompedLines, eNumReportTypes.ClerkComped, eNumReportTypes.Complimentary, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eCompedValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eWastageTotalLines, eNumReportTypes.Clerk, eNumReportTypes.Wastage, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eSalesAdjustedLines, eNumReportTypes.Clerk, eNumReportTypes.SaleRoundingAdjustment, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eDepositRecievedLines, eNumReportTypes.Clerk, eNumReportTypes.DepositRecieved, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eLedgerSettlementLines, eNumReportTypes.Clerk, eNumReportTypes.LedgerSettleMents, eNumReportTypes.None, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTCharityDonation, eNumReportTypes.Clerk, eNumReportTypes.EFTCharityDonation, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eWebOrderSettlements, eNumReportTypes.Clerk, eNumReportTypes.WebOrderSettlements, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePelviVioGiftCardSales, eNumReportTypes.Clerk, eNumReportTypes.GiftCardSales, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eExtraCharge, eNumReportTypes.Clerk, eNumReportTypes.ExtraChargeSales, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRecallTransaction, eNumReportTypes.Clerk, eNumReportTypes.RecallTransaction, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.edrsPaidOut, eNumReportTypes.Clerk, eNumReportTypes.DRSPaidOut, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Three levels: Clerk, ClerkManagerOverride, FunctionCounts. The list below omits the
            ' Training, TransactionCount, Covers, RoomSettlements and SaleRoundingAdjustment rules
            ' found in Clerk Function Counts.
            cReports = New cReports(eNumReports.AuthorisedFunctionCountsByClerk, "Authorised Function Counts", True, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.ClerkManagerOverride, eNumMainOffsetTypes.FunctionCounts, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.ClerkManagerOverride, eNumMainOffsetTypes.FunctionCounts, True, True, False)
            ' Corrected, voided and corrected-after-store rules set the first two Booleans True
            ' and the third False. This combination is found only in this report.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCorrectedLines, eNumReportTypes.ClerkCorrected, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.Corrections, _
                True, True, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eQtyIsAlways1, True, cReportsDet.eUseValueType.eNormalValue)
            ' Refunds use ClerkManagerRefundOverride as the middle key. Every other rule here uses
            ' ClerkManagerOverride.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRefundedLines, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerRefundOverride, eNumReportTypes.Refunds, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Voids combine the True, True, False Booleans with True before the quantity type.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eVoidedLines, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.Voids, _
                True, True, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eVoidTransactionLines, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.VoidTransactions, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eNoSaleLines, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.NoSale, _
                 False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Corrections after store use eNormalQty, unlike plain corrections two rules earlier,
            ' which use eQtyIsAlways1.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCorrectedStoredLines, eNumReportTypes.ClerkCorrected, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.CorrectionsAfterStore, _
                True, True, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eTipLines, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.Tips, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRemovedServiceCharge, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.RemovedServiceCharge, _
                 False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eServiceCharge, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.ServiceCharge, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTGratuity, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.EFTGratuity, _
                  False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTCashBack, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.EFTCashBack, _
                 False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eOnAccount, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.OnAccount, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePaidOut, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.PaidOut, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePaidIn, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.PaidIn, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFloat, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.Float, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Comped lines keep eCompedValue and the ClerkComped first key.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCompedLines, eNumReportTypes.ClerkComped, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.Complimentary, _
               False, False, False, cReportsDet.eUseValueType.eCompedValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eWastageTotalLines, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.Wastage, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eDepositRecievedLines, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.DepositRecieved, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eLedgerSettlementLines, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.LedgerSettleMents, _
               False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTCharityDonation, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.EFTCharityDonation, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eWebOrderSettlements, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.WebOrderSettlements, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePelviVioGiftCardSales, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.GiftCardSales, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eExtraCharge, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.ExtraChargeSales, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRecallTransaction, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.RecallTransaction, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.edrsPaidOut, eNumReportTypes.Clerk, eNumReportTypes.ClerkManagerOverride, eNumReportTypes.DRSPaidOut, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)

            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Offsets use TimeZones; the rule's key is TimeZoned.
            cReports = New cReports(eNumReports.TimeZoned, "Time Zone", True, _
               eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
               eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Plain PLU lines keyed by TimeZoned alone.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.TimeZoned, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Time zone over MajorGroups.
            cReports = New cReports(eNumReports.TimeZonedByMajorGroup, "Time Zone By Major Group", True, _
            eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.MajorGroups, eNumMainOffsetTypes.None, True, True, False)
            ' PLU lines keyed TimeZoned, then MajorGroups.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.TimeZoned, eNumReportTypes.MajorGroups, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Time zone over SalesGroups, with the same shape as the major group version.
            cReports = New cReports(eNumReports.TimeZonedBySalesGroup, "Time Zone By Sales Group", True, _
            eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.SalesGroups, eNumMainOffsetTypes.None, True, True, False)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.TimeZoned, eNumReportTypes.SalesGroups, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Time zone over Adjustment.
            cReports = New cReports(eNumReports.TimeZonedByAdjustment, "Time Zone By Adjustment", True, _
               eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.None, False, _
               eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.Adjustment, eNumMainOffsetTypes.None, True, True, False)
            ' Reads adjustment lines rather than PLU lines.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eAdjustMent, eNumReportTypes.TimeZoned, eNumReportTypes.Adjustment, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Time zone over Medias, with both a media rule and a change rule.
            cReports = New cReports(eNumReports.TimeZonedByMedia, "Time Zone By Media", True, _
            eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, True, True, False)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eMedia, eNumReportTypes.TimeZoned, eNumReportTypes.Medias, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Change lines again carry the True, True, True Booleans.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eChangeLines, eNumReportTypes.TimeZoned, eNumReportTypes.Medias, eNumReportTypes.None, _
                True, True, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Single-level time zone grouping over final lines.
            cReports = New cReports(eNumReports.ASPHByTimeZone, "ASPH By Time Zone", True, _
               eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
               eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Final lines keyed TimeZoned, with False before the final value type, like the
            ' TransactionCount rules.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFinalLines, eNumReportTypes.TimeZoned, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, False, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' The trailing constructor flags are True, False, False. Only No Sale Reasons shares
            ' that combination.
            cReports = New cReports(eNumReports.CustomerVerificationByTimeZone, "Customer Verification By Clerk And Time Zone", True, _
               eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.CustomerVerificationReason, False, _
               eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.CustomerVerificationReason, True, False, False)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCustomerVerificationReason, eNumReportTypes.Clerk, eNumReportTypes.TimeZoned, eNumReportTypes.MajorGroups, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, False, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Time zone grouping over final lines.
            cReports = New cReports(eNumReports.TaxTotalsByTimeZone, "Tax Totals By Time Zone", True, _
               eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
               eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' The first value type is eTaxTotalValue, the only use of it in this method. The rule
            ' otherwise matches the one in ASPH By Time Zone.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFinalLines, eNumReportTypes.TimeZoned, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eTaxTotalValue, False, cReportsDet.eUseQtyType.eNormalQty, False, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk outer and Tax inner.
            cReports = New cReports(eNumReports.TaxTotalsByClerk, "Tax Totals By Clerk", True, _
               eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, False, _
               eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, True, True, False)
            ' PLU tax-total lines keyed Clerk, PluTaxNo, IsTaxAddOn, with the third Boolean set
            ' True.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePluTaxTotalLines, eNumReportTypes.Clerk, eNumReportTypes.PluTaxNo, eNumReportTypes.IsTaxAddOn, _
                False, False, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Titled Medias. Single-level media grouping with media and change rules.
            cReports = New cReports(eNumReports.ConsolidatedMedia, "Medias", True, _
                eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Media lines keyed by Medias alone.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eMedia, eNumReportTypes.Medias, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Change rule with the True, True, True Booleans.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eChangeLines, eNumReportTypes.Medias, eNumReportTypes.None, eNumReportTypes.None, _
                True, True, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same media and change pair as the Medias report, grouped and keyed by CID instead.
            cReports = New cReports(eNumReports.CIDTotals, "CID Totals", True, _
                eNumMainOffsetTypes.CID, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.CID, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eMedia, eNumReportTypes.CID, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eChangeLines, eNumReportTypes.CID, eNumReportTypes.None, eNumReportTypes.None, _
                True, True, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' CID grouping over eNoChangeGivenLines only.
            cReports = New cReports(eNumReports.NoChangeGiven, "CID No Change Given", True, _
                eNumMainOffsetTypes.CID, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
                eNumMainOffsetTypes.CID, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eNoChangeGivenLines, eNumReportTypes.CID, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Medias outer and Clerk inner.
            cReports = New cReports(eNumReports.SaleRoundingAdjustment, "Sale Rounding Adjustment", True, _
            eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, True, True, False)
            ' Reads eSalesAdjustedLines, the selector Function Counts keys as
            ' SaleRoundingAdjustment.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eSalesAdjustedLines, eNumReportTypes.Medias, eNumReportTypes.Clerk, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Single-level Tax grouping.
            cReports = New cReports(eNumReports.TaxTotals, "Tax Totals", True, _
            eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Reads eTaxValueLines.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eTaxValueLines, eNumReportTypes.Tax, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same grouping as Tax Totals. The rule differs only in its selector, eTaxSubLines.
            cReports = New cReports(eNumReports.TaxSales, "Tax Sales", True, _
            eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eTaxSubLines, eNumReportTypes.Tax, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Tax outer and TaxType inner.
            cReports = New cReports(eNumReports.TaxTotalsByType, "Tax Totals By Type", True, _
            eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.TaxType, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.TaxType, eNumMainOffsetTypes.None, True, True, False)
            ' Reads the same eTaxValueLines selector as Tax Totals.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eTaxValueLines, eNumReportTypes.Tax, eNumReportTypes.CID, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Tax outer and PLU inner.
            cReports = New cReports(eNumReports.PluTaxSales, "Plu Tax Totals", True, _
            eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            ' Same selector and keys as the Major Group By Tax Code Gross rule, but ending in
            ' eNormalValue instead of eModifierValue.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePluTaxTotalLines, eNumReportTypes.PluTaxNo, eNumReportTypes.PLU, eNumReportTypes.IsTaxAddOn, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Adds Clerk as a third level to the Plu Tax Totals layout.
            cReports = New cReports(eNumReports.PluTaxSalesByClerk, "Plu Tax Totals By Clerk", True, _
           eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Clerk, False, _
           eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Clerk, True, True, False)
            ' Clerk takes the third key in place of IsTaxAddOn.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePluTaxTotalLines, eNumReportTypes.PluTaxNo, eNumReportTypes.PLU, eNumReportTypes.Clerk, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' TimeZones, PLU, Tax.
            cReports = New cReports(eNumReports.PluTaxTotalsByTimeZone, "Plu Tax Totals By TimeZone", True, _
            eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Tax, False, _
            eNumMainOffsetTypes.TimeZones, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Tax, True, True, False)
            ' Keys are TimeZoned, PLU, PluTaxNo, in the triple's order.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePluTaxTotalLines, eNumReportTypes.TimeZoned, eNumReportTypes.PLU, eNumReportTypes.PluTaxNo, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Seatingarea, Tax, PLU.
            cReports = New cReports(eNumReports.SeatAreaPluTaxSales, "Plu Tax Totals By Area", True, _
            eNumMainOffsetTypes.Seatingarea, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.PLU, False, _
            eNumMainOffsetTypes.Seatingarea, eNumMainOffsetTypes.Tax, eNumMainOffsetTypes.PLU, True, True, False)
            ' Keys follow that order: SeatingArea, PluTaxNo, PLU.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePluTaxTotalLines, eNumReportTypes.SeatingArea, eNumReportTypes.PluTaxNo, eNumReportTypes.PLU, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Journal and the four Labour definitions below set every offset to None and attach no
            ' rule. Their only distinguishing values are report number and title.
            cReports = New cReports(eNumReports.Journal, "Journal", True, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            cReports = New cReports(eNumReports.LabourCost, "Labour Costs", True, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            cReports = New cReports(eNumReports.LabourClerkSales, "Labour Clerk Sales", True, _
           eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
           eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            cReports = New cReports(eNumReports.LabourClerkTotalSales, "Labour Total Sales", True, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            cReports = New cReports(eNumReports.LabourClockedOn, "Labour Clocked On", True, _
           eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
           eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk-only grouping with no rule.
            cReports = New cReports(eNumReports.TableSummary, "Table Summary", True, _
             eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
             eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' The five custom totalizer definitions are the only ones that set the Boolean after
            ' the first triple to True. Every offset is None and no rule is attached.
            cReports = New cReports(eNumReports.CustomTotal1, "Custom Totalizer 1", True, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same arguments as Custom Totalizer 1 apart from number and title.
            cReports = New cReports(eNumReports.CustomTotal2, "Custom Totalizer 2", True, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, _
            eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            cReports = New cReports(eNumReports.CustomTotal3, "Custom Totalizer 3", True, _
         eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, _
         eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            cReports = New cReports(eNumReports.CustomTotal4, "Custom Totalizer 4", True, _
           eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, _
           eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            cReports = New cReports(eNumReports.CustomTotal5, "Custom Totalizer 5", True, _
         eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, _
         eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk grouping.
            cReports = New cReports(eNumReports.ClosedTablesReport, "Closed Tables Report", True, _
           eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
           eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' The rule reads final lines with every key None.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFinalLines, eNumReportTypes.None, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same Clerk-only triples as Closed Tables Report, without a rule.
            cReports = New cReports(eNumReports.OpenTracks, "Open Tracks", True, _
           eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
           eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Groups by EFTCardScheme.
            cReports = New cReports(eNumReports.EFTCardSchemeTotals, "EFT Card Scheme Totals", True, _
           eNumMainOffsetTypes.EFTCardScheme, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
           eNumMainOffsetTypes.EFTCardScheme, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Reads eEFTLines with every key None.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEFTLines, eNumReportTypes.None, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Every offset is None, yet two rules are attached.
            cReports = New cReports(eNumReports.TrackMovements, "Track Movements", True, _
          eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
          eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Effect subtotal lines with only the third Boolean True.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eEffectSubTotalLines, eNumReportTypes.None, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Final lines with all three Booleans True, the pattern otherwise seen only on
            ' change-line rules.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eFinalLines, eNumReportTypes.None, eNumReportTypes.None, eNumReportTypes.None, _
                True, True, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Every offset is None and no rule is attached.
            cReports = New cReports(eNumReports.TimeAttendance, "Time Attendance", True, _
          eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
          eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Groups by GrossTotalNo.
            cReports = New cReports(eNumReports.GrossTotals, "Gross Total", True, _
             eNumMainOffsetTypes.GrossTotalNo, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
             eNumMainOffsetTypes.GrossTotalNo, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' One selector, ePLU, is registered twice with only the first key changed. This rule
            ' is keyed GrossTotal1 and the next GrossTotal2, both with the third Boolean True.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.GrossTotal1, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePLU, eNumReportTypes.GrossTotal2, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, True, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' The first triple has three levels, ending in Clerk. The second stops at CompReasons
            ' and PLU with None in the third position.
            cReports = New cReports(eNumReports.Complimentary, "Complimentary", True, _
             eNumMainOffsetTypes.CompReasons, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.Clerk, False, _
             eNumMainOffsetTypes.CompReasons, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            ' Comped lines keyed CompReason, PLU, ClerkComped, with eCompedValue.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eCompedLines, eNumReportTypes.CompReason, eNumReportTypes.PLU, eNumReportTypes.ClerkComped, _
                False, False, False, cReportsDet.eUseValueType.eCompedValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Media-only grouping with no rule. Cash Lift below has identical arguments apart from
            ' number and title.
            cReports = New cReports(eNumReports.CashDecTotals, "Cash Declaration", True, _
           eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            cReports = New cReports(eNumReports.DrawerLiftTotals, "Cash Lift", True, _
           eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Clerk over Medias, with no rule.
            cReports = New cReports(eNumReports.DrawerLiftTotalsByClerk, "Cash Lift By Clerk", True, _
           eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.Medias, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Single-level refund reasons.
            cReports = New cReports(eNumReports.RefundReasons, "Refund Reasons", True, _
            eNumMainOffsetTypes.RefundReasons, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.RefundReasons, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Reads eRefundedWithReason lines and sets the Boolean before the quantity type to
            ' True, as the refund rules in the function-count reports do.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRefundedWithReason, eNumReportTypes.RefundReason, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' The triples are swapped: NoSaleReasons before Clerk in the first, Clerk before
            ' NoSaleReasons in the second. The trailing flags are True, False, False.
            cReports = New cReports(eNumReports.NoSaleReasons, "NoSale Reasons", True, _
            eNumMainOffsetTypes.NoSaleReasons, eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.Clerk, eNumMainOffsetTypes.NoSaleReasons, eNumMainOffsetTypes.None, True, False, False)
            ' Keys follow the first triple. The Boolean before the quantity type is True here,
            ' though the No Sale rules in the function-count reports set it False.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eNoSaleLines, eNumReportTypes.NoSaleReason, eNumReportTypes.Clerk, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Refund reasons over PLU.
            cReports = New cReports(eNumReports.RefundReasonsByPlu, "Refund Reasons By Plu", True, _
            eNumMainOffsetTypes.RefundReasons, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.RefundReasons, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            ' Uses eRefundedPLUWithReason, a different selector from the reason-only report above.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.eRefundedPLUWithReason, eNumReportTypes.RefundReason, eNumReportTypes.PLU, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, True, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' IntervalNumber outer and PLU inner.
            cReports = New cReports(eNumReports.IntervalDrinksConsolidated, "Interval Drinks Consolidated", True, _
            eNumMainOffsetTypes.IntervalNumber, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.IntervalNumber, eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.None, True, True, False)
            ' Reads ePlusWithInterVals lines keyed InterValNumber, then PLU.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.ePlusWithInterVals, eNumReportTypes.InterValNumber, eNumReportTypes.PLU, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Interval grouping alone, with no rule.
            cReports = New cReports(eNumReports.IntervalDrinks, "Interval Drinks", True, _
            eNumMainOffsetTypes.IntervalNumber, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.IntervalNumber, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Same triples as Plu By Level, with no rule.
            cReports = New cReports(eNumReports.KVStatCounters, "KV Stat Counter", True, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.PriceLevel, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.PLU, eNumMainOffsetTypes.PriceLevel, eNumMainOffsetTypes.None, True, True, False)
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

            ' Groups by DRsNo.
            cReports = New cReports(eNumReports.DRSTotals, "DRS Totals", True, _
            eNumMainOffsetTypes.DRsNo, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, False, _
            eNumMainOffsetTypes.DRsNo, eNumMainOffsetTypes.None, eNumMainOffsetTypes.None, True, True, False)
            ' Reads edrsLines, a separate selector from the edrsPaidOut used in the function-count
            ' reports.
            cReports.AddLineType(cReportsDet.eExamineJournalLines.edrsLines, eNumReportTypes.DRsNo, eNumReportTypes.None, eNumReportTypes.None, _
                False, False, False, cReportsDet.eUseValueType.eNormalValue, False, cReportsDet.eUseQtyType.eNormalQty, True, cReportsDet.eUseValueType.eNormalValue)
            ' Final entry. Any eNumReports value not registered above has no entry in the
            ' collection.
            Me.m_collReports.AddItem(cReports.ReportNo, cReports)

        End If

    End Sub

End Class
