' Builds hand-written JSON text for one consolidated sale line and appends it to a shared
' StringBuilder. The line's fields are followed by a tax array, an adjustment array and, when
' present, a nested array of condiment lines built the same way. Two scratch builders collect the
' tax and adjustment objects. They are cleared before each use and spliced into the output only
' after the matching array opener, so an empty collection still gives an empty array. OutputClerk
' adds clerk and terminal fields wherever a line or adjustment is written. OutPutRewardJson
' separately emits a rewards array for the same consolidated record.
Imports System.Text


Partial Public Class cTransaction

#Region "Routines"

    ''' <summary>
    ''' Appends exactly one JSON object, from "{" to "}", to szJSON. It adds no comma before or
    ''' after, so the caller must separate consecutive lines. szLF is appended after every field and
    ''' bracket, so passing an empty string yields compact output. When bAllDeleted is True, the
    ''' main line, every condiment and every adjustment are flagged deleted whatever their own
    ''' ErrorCorrected value is. iTransPos is passed unchanged to GetItemFromLineGuid for each
    ''' adjustment key.
    ''' </summary>
    Private Sub OutPutPLUPepperJSON(ByRef szJSON As StringBuilder,
                                    ByVal objPluConsolidatedRec As cPluConsolidator.cPluConsolidatedRec, _
                                    ByVal szLF As String, _
                                    ByVal arrAdjustmentKeys As Hashtable, _
                                    ByVal bAllDeleted As Boolean, _
                                    ByVal bOtherItem As Boolean, _
                                    ByVal iOrderType As Integer, _
                                    ByVal iTransPos As Integer)

        ' The lookup objects are created once per call and reused for the main line and all its
        ' condiments. The description lookups below go through their FindCache methods.
        Dim objSalesGroups As New cSalesGroups
        Dim objModifiers As New cModifiers
        Dim objModifiersRec As cModifiersRec
        Dim objSalesGroupRec As cSalesGroupRec
        ' These two builders are reused: first for the main line, then for each condiment in turn.
        ' Each is reset to length zero before being filled again.
        Dim szTaxJson As New StringBuilder("")
        Dim szAdjustmentJson As New StringBuilder("")
        Dim objAdjustmentTotal As cAdjustmentTotal
        Dim objTransItem As cTransItem
        Dim bHideOnReceipt As Boolean = False
        Dim szReceiptDescription As String

        ' The line is hidden only when both conditions hold. For example, a flagged item with
        ' TotalValue 0 gives hideonreceipt true, while the same item at 2.50 gives false. An
        ' unflagged item is never hidden.
        If objPluConsolidatedRec.TransItem.DontShowOnReceiptIfZeroValue Then
            If objPluConsolidatedRec.TransItem.TotalValue = 0 Then
                bHideOnReceipt = True
            End If
        End If
        'Start line
        szJSON.Append("{" & szLF)

        'line key as might be no other agreed
        szJSON.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) & szLF)
        szJSON.Append(cUtilities.AddJSONField("offset", objPluConsolidatedRec.TransItem.Offset) & szLF)
        szJSON.Append(cUtilities.AddJSONField("quantity", objPluConsolidatedRec.TransItem.Quantity) & szLF)
        szJSON.Append(cUtilities.AddJSONField("stockquantity", objPluConsolidatedRec.TransItem.StockQuantity) & szLF)
        szJSON.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, True) & szLF)
        ' An empty ReceiptDescription falls back to the plain Description, so the receipt field
        ' always carries text when Description does. Condiment lines below write their
        ' ReceiptDescription as stored, without this fallback.
        szReceiptDescription = objPluConsolidatedRec.TransItem.ReceiptDescription
        If szReceiptDescription.Length = 0 Then
            szReceiptDescription = objPluConsolidatedRec.TransItem.Description
        End If
        ' Modifier numbers below 1 are raised to 1. For example, a ModifierNo of 0 or -1 is
        ' written as 1, and modifier 1's description is then looked up. The clamped value is used
        ' both for "modifierno" and for the lookup at the FindCache call.
        Dim iModifierNo As Integer = objPluConsolidatedRec.TransItem.ModifierNo
        If iModifierNo < 1 Then
            iModifierNo = 1
        End If
        szJSON.Append(cUtilities.AddJSONField("senttokpkv", objPluConsolidatedRec.TransItem.SentToKPKV, False, True) & szLF)
        szJSON.Append(cUtilities.AddJSONField("itemheld", objPluConsolidatedRec.TransItem.ItemHeld, False, True) & szLF)
        szJSON.Append(cUtilities.AddJSONField("receiptdescription", szReceiptDescription, True, True) & szLF)
        szJSON.Append(cUtilities.AddJSONField("hideonreceipt", bHideOnReceipt, False, True) & szLF)
        szJSON.Append(cUtilities.AddJSONField("modifierno", iModifierNo) & szLF)
        szJSON.Append(cUtilities.AddJSONField("seatingarea", objPluConsolidatedRec.TransItem.SeatingArea) & szLF)
        ' Both "printgroupno" here and "reference" further down are optional. They are written
        ' only when they carry a value, so the receiver may find either key absent.
        If objPluConsolidatedRec.TransItem.PrinterGroup > 0 Then
            szJSON.Append(cUtilities.AddJSONField("printgroupno", objPluConsolidatedRec.TransItem.PrinterGroup) & szLF)
        End If
        ' A True bAllDeleted overrides the item's own ErrorCorrected flag. Otherwise the item's
        ' flag decides whether "deleted" is true.
        If bAllDeleted Then
            szJSON.Append(cUtilities.AddJSONField("deleted", bAllDeleted) & szLF)
        Else
            szJSON.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected) & szLF)
        End If
        ' The clerk and terminal fields sit in the middle of the object. Further fields always
        ' follow them, which OutputClerk relies on.
        OutputClerk(szJSON, objPluConsolidatedRec.TransItem, szLF)
        szJSON.Append(cUtilities.AddJSONField("isotheritem", bOtherItem, False, True) & szLF)
        ' "otheritemType" is added only for other items and carries the item's LineType. Ordinary
        ' sale lines have only "isotheritem": false.
        If bOtherItem Then
            szJSON.Append(cUtilities.AddJSONField("otheritemType", objPluConsolidatedRec.TransItem.LineType, False, True) & szLF)
        End If
        If objPluConsolidatedRec.TransItem.PepperReference.Length > 0 Then
            szJSON.Append(cUtilities.AddJSONField("reference", objPluConsolidatedRec.TransItem.PepperReference, True, True) & szLF)
        End If
        ' An unknown modifier number still produces a "modifierdescription" key, with an empty
        ' string. The sales group description below is handled the same way, so both keys are
        ' always present.
        objModifiersRec = objModifiers.FindCache(iModifierNo)
        If objModifiersRec IsNot Nothing Then
            szJSON.Append(cUtilities.AddJSONField("modifierdescription", objModifiersRec.Description, True, True) & szLF)
        Else
            szJSON.Append(cUtilities.AddJSONField("modifierdescription", "", True, True) & szLF)
        End If
        szJSON.Append(cUtilities.AddJSONField("salesgroupno", objPluConsolidatedRec.TransItem.SalesGroup) & szLF)
        objSalesGroupRec = objSalesGroups.FindCache(objPluConsolidatedRec.TransItem.SalesGroup)
        If objSalesGroupRec IsNot Nothing Then
            szJSON.Append(cUtilities.AddJSONField("salesgroupdescription", objSalesGroupRec.Description, True, True) & szLF)
        Else
            szJSON.Append(cUtilities.AddJSONField("salesgroupdescription", "", True, True) & szLF)
        End If
        szJSON.Append(cUtilities.AddJSONField("totalvalue", objPluConsolidatedRec.TransItem.TotalValue) & szLF)
        ' "pricelevel" is written with both flags False, the same pattern used for the closing
        ' field of every object here. The separator before "taxitems" is therefore appended by
        ' hand.
        szJSON.Append(cUtilities.AddJSONField("pricelevel", objPluConsolidatedRec.TransItem.PriceLevel, False, False) & szLF)

        'Taxes
        szTaxJson.Length = 0

        ' The tax array is built in szTaxJson first, so commas go only between written entries.
        ' Entries that are Nothing or have a zero m_dTaxRateUsed are skipped. For example, taxes
        ' at 20 and 0 produce one object with no leading comma.
        If objPluConsolidatedRec.TransItem.Taxes.Count() > 0 Then
            Dim objTaxRates As New cTaxRates
            Dim objTaxRateRec As cTaxRatesRec
            Dim objTaxRate As cTaxRatesRec
            For iPos As Integer = 0 To objPluConsolidatedRec.TransItem.Taxes.Count() - 1
                objTaxRate = objPluConsolidatedRec.TransItem.Taxes.Item(iPos)
                If objTaxRate IsNot Nothing AndAlso objTaxRate.m_dTaxRateUsed <> 0 Then
                    If szTaxJson.Length > 0 Then
                        szTaxJson.Append("," & szLF)
                    End If

                    szTaxJson.Append("{" & szLF)
                    szTaxJson.Append(cUtilities.AddJSONField("taxno", objTaxRate.m_lTaxNo, True, True) & szLF)
                    ' The tax description is optional. If the tax number is not found, the
                    ' "taxdescription" key is left out entirely, unlike the modifier and sales
                    ' group descriptions, which fall back to an empty string.
                    objTaxRateRec = objTaxRates.FindCache(objTaxRate.m_lTaxNo)
                    If objTaxRateRec IsNot Nothing Then
                        szTaxJson.Append(cUtilities.AddJSONField("taxdescription", objTaxRateRec.Description, True, True) & szLF)
                    End If
                    szTaxJson.Append(cUtilities.AddJSONField("taxrate", objTaxRate.m_dTaxRateUsed, False, True) & szLF)
                    szTaxJson.Append(cUtilities.AddJSONField("tax", objTaxRate.TotalTax, False, True) & szLF)
                    szTaxJson.Append(cUtilities.AddJSONField("totaladdon", objTaxRate.m_dTotalAddOnTax, False, True) & szLF)
                    szTaxJson.Append(cUtilities.AddJSONField("totalnonaddon", objTaxRate.m_dTotalNonAddOnTax, False, False) & szLF)
                    szTaxJson.Append("}" & szLF)
                End If
            Next
        End If

        ' The tax array is always emitted, even when empty. With no qualifying taxes the result is
        ' "taxitems" followed by "[" and "]" with nothing between them.
        szJSON.Append("," & szLF)
        szJSON.Append(cUtilities.AddJSONField("taxitems", "[", False, False) & szLF)
        szJSON.Append(szTaxJson.ToString())
        szJSON.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)

        'Adjustments
        szAdjustmentJson.Length = 0
        ' Each adjustment key is resolved to a transaction item through its szKey. A key that
        ' resolves to Nothing is dropped entirely, along with its separator, so a failed lookup
        ' never leaves a stray comma.
        If objPluConsolidatedRec.TransItem.AdjustMentKeys().Count() > 0 Then
            For iPos As Integer = 0 To objPluConsolidatedRec.TransItem.AdjustMentKeys().Count - 1
                objAdjustmentTotal = objPluConsolidatedRec.TransItem.AdjustMentKeys().Item(iPos)
                If objAdjustmentTotal IsNot Nothing Then
                    objTransItem = GetItemFromLineGuid(objAdjustmentTotal.szKey, iTransPos)
                    If objTransItem IsNot Nothing Then
                        If szAdjustmentJson.Length > 0 Then
                            szAdjustmentJson.Append("," & szLF)
                        End If

                        szAdjustmentJson.Append("{" & szLF)
                        ' The adjustment's own line key and number identify the entry.
                        ' "linkedlinekey" takes the line key of the item found through szKey.
                        szAdjustmentJson.Append(cUtilities.AddJSONField("linekey", objAdjustmentTotal.PepperLineKey, True, True) & szLF)
                        szAdjustmentJson.Append(cUtilities.AddJSONField("linkedlinekey", objTransItem.PepperLineKey, True, True) & szLF)
                        szAdjustmentJson.Append(cUtilities.AddJSONField("offset", objAdjustmentTotal.lAdjustMentNo) & szLF)
                        ' Adjustment entries always report quantity 1, whatever the line's
                        ' quantity. Their value comes only from dValue.
                        szAdjustmentJson.Append(cUtilities.AddJSONField("quantity", 1) & szLF)
                        If bAllDeleted Then
                            szAdjustmentJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted) & szLF)
                        Else
                            ' Outside the all-deleted case, the deleted flag and the clerk fields
                            ' both come from the item found through szKey, not from the adjustment
                            ' record itself.
                            szAdjustmentJson.Append(cUtilities.AddJSONField("deleted", objTransItem.ErrorCorrected) & szLF)
                        End If
                        OutputClerk(szAdjustmentJson, objTransItem, szLF)
                        szAdjustmentJson.Append(cUtilities.AddJSONField("totalvalue", objAdjustmentTotal.dValue, False, False) & szLF)
                        szAdjustmentJson.Append("}" & szLF)
                    End If
                End If
            Next
        End If

        'might be no table, empty array if no adjustments as the receiver does not like it missing
        szJSON.Append("," & szLF)
        ' The adjustment array is always written, even when empty, following the comment above.
        ' Its closing bracket is not followed by a comma, so each later section must add its own
        ' leading separator.
        szJSON.Append(cUtilities.AddJSONField("adjustmentitems", "[", False, False) & szLF)
        szJSON.Append(szAdjustmentJson.ToString())
        szJSON.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)

        'Condiments    
        If objPluConsolidatedRec.CondimentPlus IsNot Nothing Then

            ' The condiments key appears only when CondimentPlus is not Nothing. A non-null but
            ' empty collection still produces an empty "condiments" array.
            szJSON.Append("," & szLF)
            szJSON.Append(cUtilities.AddJSONField("condiments", "[", False, False) & szLF)
            'append this condiment
            Dim szPluJson As New StringBuilder("")
            ' Each condiment becomes a full object with the same field layout as the main line,
            ' minus "isotheritem". The objects are collected in szPluJson so commas fall only
            ' between them.
            For Each objPLU As cPluConsolidator.cPluRec In objPluConsolidatedRec.CondimentPlus

                If szPluJson.Length > 0 Then
                    szPluJson.Append("," & szLF)
                End If
                ' The hide flag must be reset for each condiment. Otherwise a hidden main line or
                ' an earlier hidden condiment would carry over to one that has a value.
                bHideOnReceipt = False
                If objPLU.TransactionItem.DontShowOnReceiptIfZeroValue Then
                    If objPLU.TransactionItem.TotalValue = 0 Then
                        bHideOnReceipt = True
                    End If
                End If

                szPluJson.Append("{" & szLF)
                'line key as might be no other
                szPluJson.Append(cUtilities.AddJSONField("linekey", objPLU.TransactionItem.PepperLineKey, True, True) & szLF)
                szPluJson.Append(cUtilities.AddJSONField("offset", objPLU.TransactionItem.Offset) & szLF)
                szPluJson.Append(cUtilities.AddJSONField("quantity", objPLU.TransactionItem.Quantity) & szLF)
                szPluJson.Append(cUtilities.AddJSONField("stockquantity", objPLU.TransactionItem.StockQuantity) & szLF)
                szPluJson.Append(cUtilities.AddJSONField("description", objPLU.TransactionItem.Description, True, True) & szLF)
                szPluJson.Append(cUtilities.AddJSONField("receiptdescription", objPLU.TransactionItem.ReceiptDescription, True, True) & szLF)
                szPluJson.Append(cUtilities.AddJSONField("hideonreceipt", bHideOnReceipt, False, True) & szLF)
                ' The condiment's ModifierNo is written and looked up as stored, without the clamp
                ' to 1 applied to the main line. So 0 is written as 0, and its description is
                ' empty unless the cache has entry 0.
                szPluJson.Append(cUtilities.AddJSONField("modifierno", objPLU.TransactionItem.ModifierNo) & szLF)
                szPluJson.Append(cUtilities.AddJSONField("seatingarea", objPLU.TransactionItem.SeatingArea) & szLF)
                If objPLU.TransactionItem.PrinterGroup > 0 Then
                    szPluJson.Append(cUtilities.AddJSONField("printgroupno", objPLU.TransactionItem.PrinterGroup) & szLF)
                End If
                If bAllDeleted Then
                    szPluJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted) & szLF)
                Else
                    szPluJson.Append(cUtilities.AddJSONField("deleted", objPLU.TransactionItem.ErrorCorrected) & szLF)
                End If
                OutputClerk(szPluJson, objPLU.TransactionItem, szLF)
                If objPLU.TransactionItem.PepperReference.Length > 0 Then
                    szPluJson.Append(cUtilities.AddJSONField("reference", objPLU.TransactionItem.PepperReference, True, True) & szLF)
                End If
                objModifiersRec = objModifiers.FindCache(objPLU.TransactionItem.ModifierNo)
                If objModifiersRec IsNot Nothing Then
                    szPluJson.Append(cUtilities.AddJSONField("modifierdescription", objModifiersRec.Description, True, True) & szLF)
                Else
                    szPluJson.Append(cUtilities.AddJSONField("modifierdescription", "", True, True) & szLF)
                End If
                szPluJson.Append(cUtilities.AddJSONField("salesgroupno", objPLU.TransactionItem.SalesGroup) & szLF)
                objSalesGroupRec = objSalesGroups.FindCache(objPLU.TransactionItem.SalesGroup)
                If objSalesGroupRec IsNot Nothing Then
                    szPluJson.Append(cUtilities.AddJSONField("salesgroupdescription", objSalesGroupRec.Description, True, True) & szLF)
                Else
                    szPluJson.Append(cUtilities.AddJSONField("salesgroupdescription", "", True, True) & szLF)
                End If
                szPluJson.Append(cUtilities.AddJSONField("totalvalue", objPLU.TransactionItem.TotalValue) & szLF)
                szPluJson.Append(cUtilities.AddJSONField("pricelevel", objPLU.TransactionItem.PriceLevel, False, False) & szLF)

                'Taxes
                szTaxJson.Length = 0
                ' The scratch builder still holds the main line's or the previous condiment's
                ' taxes until the reset just above. Skipping that reset would repeat those entries
                ' in this condiment's array.
                If objPLU.TransactionItem.Taxes.Count() > 0 Then
                    Dim objTaxRates As New cTaxRates
                    Dim objTaxRateRec As cTaxRatesRec
                    Dim objTaxRate As cTaxRatesRec
                    For iPos As Integer = 0 To objPLU.TransactionItem.Taxes.Count() - 1
                        objTaxRate = objPLU.TransactionItem.Taxes.Item(iPos)
                        If objTaxRate IsNot Nothing AndAlso objTaxRate.m_dTaxRateUsed <> 0 Then
                            If szTaxJson.Length > 0 Then
                                szTaxJson.Append("," & szLF)
                            End If

                            szTaxJson.Append("{" & szLF)
                            szTaxJson.Append(cUtilities.AddJSONField("taxno", objTaxRate.m_lTaxNo, True, True) & szLF)
                            objTaxRateRec = objTaxRates.FindCache(objTaxRate.m_lTaxNo)
                            If objTaxRateRec IsNot Nothing Then
                                szTaxJson.Append(cUtilities.AddJSONField("taxdescription", objTaxRateRec.Description, True, True) & szLF)
                            End If
                            szTaxJson.Append(cUtilities.AddJSONField("taxrate", objTaxRate.m_dTaxRateUsed, False, True) & szLF)
                            szTaxJson.Append(cUtilities.AddJSONField("tax", objTaxRate.TotalTax, False, True) & szLF)
                            szTaxJson.Append(cUtilities.AddJSONField("totaladdon", objTaxRate.m_dTotalAddOnTax, False, True) & szLF)
                            szTaxJson.Append(cUtilities.AddJSONField("totalnonaddon", objTaxRate.m_dTotalNonAddOnTax, False, False) & szLF)
                            szTaxJson.Append("}" & szLF)
                        End If
                    Next
                End If
                'always output tax even if empty
                szPluJson.Append("," & szLF)
                ' As for the main line, an empty tax array is still written, so every condiment
                ' object carries a "taxitems" key.
                szPluJson.Append(cUtilities.AddJSONField("taxitems", "[", False, False) & szLF)
                szPluJson.Append(szTaxJson.ToString())
                szPluJson.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)


                'Adjustments
                szAdjustmentJson.Length = 0
                ' Adjustments for a condiment follow the same rules as for the main line: szKey is
                ' resolved through GetItemFromLineGuid, unresolved keys are skipped, and quantity
                ' is always 1.
                If objPLU.TransactionItem.AdjustMentKeys().Count() > 0 Then
                    For iPos As Integer = 0 To objPLU.TransactionItem.AdjustMentKeys().Count - 1
                        objAdjustmentTotal = objPLU.TransactionItem.AdjustMentKeys().Item(iPos)
                        If objAdjustmentTotal IsNot Nothing Then
                            objTransItem = GetItemFromLineGuid(objAdjustmentTotal.szKey, iTransPos)
                            If objTransItem IsNot Nothing Then
                                If szAdjustmentJson.Length > 0 Then
                                    szAdjustmentJson.Append("," & szLF)
                                End If

                                szAdjustmentJson.Append("{" & szLF)
                                szAdjustmentJson.Append(cUtilities.AddJSONField("linekey", objAdjustmentTotal.PepperLineKey, True, True) & szLF)
                                szAdjustmentJson.Append(cUtilities.AddJSONField("linkedlinekey", objTransItem.PepperLineKey, True, True) & szLF)
                                szAdjustmentJson.Append(cUtilities.AddJSONField("offset", objAdjustmentTotal.lAdjustMentNo) & szLF)
                                szAdjustmentJson.Append(cUtilities.AddJSONField("quantity", 1) & szLF)
                                If bAllDeleted Then
                                    szAdjustmentJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted) & szLF)
                                Else

                                    szAdjustmentJson.Append(cUtilities.AddJSONField("deleted", objTransItem.ErrorCorrected) & szLF)
                                End If
                                OutputClerk(szAdjustmentJson, objTransItem, szLF)
                                szAdjustmentJson.Append(cUtilities.AddJSONField("totalvalue", objAdjustmentTotal.dValue, False, False) & szLF)
                                szAdjustmentJson.Append("}" & szLF)
                            End If
                        End If
                    Next
                End If

                ' The adjustment array closes the condiment object, so the "}" that follows needs
                ' no separator before it.
                szPluJson.Append("," & szLF)
                szPluJson.Append(cUtilities.AddJSONField("adjustmentitems", "[", False, False) & szLF)
                szPluJson.Append(szAdjustmentJson.ToString())
                szPluJson.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)
                'End this PLU
                szPluJson.Append("}" & szLF)
            Next
            ' All condiment objects are appended at once, between the "[" written earlier and this
            ' closing "]".
            szJSON.Append(szPluJson.ToString())
            szJSON.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)

        End If

        ' This brace closes the line object opened at the start. No comma follows it, which
        ' matches the note on the method that the caller separates lines.
        szJSON.Append("}" & szLF)


        '"taxitems": [
        '            {
        '                "taxno": 1,
        '                "taxdescription": "VAT at 20%",
        '                "taxrate": 20.000,
        '                "tax": 0.00,
        '                "totaladdon": 0.00,
        '                "totalnonaddon": 0.00
        '            }
        '        ],

        '"taxitems": [],
    End Sub

    ''' <summary>
    ''' Output the clerk details and the terminal details
    ''' </summary>
    Private Sub OutputClerk(ByRef szJson As StringBuilder, objTransItem As cTransItem, szLF As String)
        ' Nothing is written when the item is Nothing. Each clerk or terminal field is written
        ' only when its number is positive. For example, ClerkSoldItem 0 with EcrSoldItem 3 yields
        ' only "terminalid": 3.
        If Not objTransItem Is Nothing Then
            If objTransItem.ClerkSoldItem > 0 Then
                szJson.Append(cUtilities.AddJSONField("clerkid", objTransItem.ClerkSoldItem) & szLF)

                ' "clerkname" is added only when the clerk number is found through FindCache. A
                ' positive but unknown clerk number therefore gives "clerkid" with no name.
                Dim clerks As New cClerk
                Dim clerk = clerks.FindCache(objTransItem.ClerkSoldItem)
                If clerk IsNot Nothing Then
                    szJson.Append(cUtilities.AddJSONField("clerkname", clerk.Description, True, True) & szLF)
                End If
            End If
            If objTransItem.EcrSoldItem > 0 Then
                szJson.Append(cUtilities.AddJSONField("terminalid", objTransItem.EcrSoldItem) & szLF)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Appends a "rewards" array for the record's loyalty rewards. Like the line routine, it adds
    ''' no separator before the array, so the caller must place it correctly in the surrounding
    ''' JSON.
    ''' </summary>
    Private Sub OutPutRewardJson(objPluConsolidatedRec As cPluConsolidator.cPluConsolidatedRec, _
                                 ByVal szLF As String, ByRef szJSON As StringBuilder)

        Dim szRewardJSON As New StringBuilder("")

        ' A Nothing result from GetLoyaltyRewards is treated like an empty list. The array is
        ' still written, just with no entries.
        Dim rewards = objPluConsolidatedRec.TransItem.GetLoyaltyRewards()
        If rewards IsNot Nothing Then
            For Each reward In rewards
                ' The comma between reward objects is appended without szLF, so the next "{"
                ' starts on the same output line.
                If szRewardJSON.Length > 0 Then
                    szRewardJSON.Append(",")
                End If

                szRewardJSON.Append("{" & szLF)
                szRewardJSON.Append(cUtilities.AddJSONField("redemptionType", reward.RedemptionType, True, True) & szLF)
                ' "redemptionToken" takes its value from the reward's m_lAdjustMentNo. "autoapply"
                ' is the last field and uses the closing-field flag pattern.
                szRewardJSON.Append(cUtilities.AddJSONField("redemptionToken", reward.m_lAdjustMentNo, False, True) & szLF)
                szRewardJSON.Append(cUtilities.AddJSONField("title", reward.Description, True, True) & szLF)
                szRewardJSON.Append(cUtilities.AddJSONField("id", reward.ID, True, True) & szLF)
                szRewardJSON.Append(cUtilities.AddJSONField("type", reward.RewardType, True, True) & szLF)
                szRewardJSON.Append(cUtilities.AddJSONField("multi", reward.m_bMulti, False, True) & szLF)
                szRewardJSON.Append(cUtilities.AddJSONField("available", reward.m_lQtyAllowed, False, True) & szLF)
                szRewardJSON.Append(cUtilities.AddJSONField("cost", reward.m_lCost, False, True) & szLF)
                szRewardJSON.Append(cUtilities.AddJSONField("autoapply", reward.m_bAutoApply, False, False) & szLF)
                szRewardJSON.Append("}" & szLF)
            Next
        End If

        ' The array is opened and closed through the dedicated start and end helpers rather than
        ' AddJSONField. The rewards text gathered above goes in between.
        szJSON.Append(cUtilities.AddJSONStartArray("rewards") & szLF)
        szJSON.Append(szRewardJSON.ToString())
        szJSON.Append(cUtilities.AddJSONEndArray(False) & szLF)
    End Sub

#End Region

End Class
