' Serialises one consolidated transaction line into the text of a single JSON object by branching
' on the line's type. Each branch writes its own fixed set of fields taken from the line's
' TransItem. Every object built directly here carries a line key and a deleted flag, and every
' branch except the two footer-text branches and the PLU path calls OutputClerk partway through.
' Two branches, one customer type and the reward card, also pass the builder to OutPutRewardJson
' before closing. PLU lines, and unlisted types that add to the subtotal, are handed to the shared
' PLU writer, which appends into the same builder. A change line with a zero total, and an
' unlisted type whose AddToSubTotal is False, produce no text at all.
Partial Public Class cTransaction

    ''' <summary>
    ''' Returns the JSON text for one consolidated line, or an empty string when no branch writes
    ''' anything. szLF is appended after each brace and each field. arrAdjustmentKeys, iOrderType
    ''' and iTransPos are only passed through to the PLU writer. bAllDeleted forces every "deleted"
    ''' field written here to true.
    ''' </summary>
    Private Function CreateOrderItemJSON(ByVal objPluConsolidatedRec As cPluConsolidator.cPluConsolidatedRec, ByVal szLF As String, ByVal arrAdjustmentKeys As Hashtable, ByVal bAllDeleted As Boolean, ByVal iOrderType As Integer, ByVal iTransPos As Integer) As String

        ' Every branch appends into this one builder, so the result is exactly what the chosen
        ' branch wrote; a branch that appends nothing leaves it empty.
        Dim sbJson As New System.Text.StringBuilder("")
        ' Read once so the Select dispatches on a single value; every field below is then read
        ' from the same record's TransItem.
        Dim eLineType As cTransItem.eLineTypes = objPluConsolidatedRec.TransItem.LineType
        Select Case eLineType

            Case cTransItem.eLineTypes.eDrsItem 'drs item for X months

                ' Each branch opens its own object, and the brace and every field are followed by
                ' szLF, so passing an empty szLF gives compact output on one line.
                sbJson.Append("{" + szLF)

                ' Across all branches, the first Boolean passed to AddJSONField is True for text
                ' values and False for numbers and Booleans. The last Boolean is False only on the
                ' final field before the closing brace, or before the textlines array, and True on
                ' every earlier field. When adding a field after the current last one, move that
                ' False to the new field.
                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("offset", objPluConsolidatedRec.TransItem.Offset, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("totalvalue", objPluConsolidatedRec.TransItem.TotalValue, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("quantity", objPluConsolidatedRec.TransItem.Quantity, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("rate", objPluConsolidatedRec.TransItem.ItemPrice, False, True) + szLF)
                'OLD IDIOTIC CODE DOESNT LIKE EMPTY STRINGS FOR CLERK ID REMOVE IT
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)

                ' Deleted is bAllDeleted when that is True, and otherwise the line's own
                ' ErrorCorrected, so it behaves as bAllDeleted OrElse ErrorCorrected. For example,
                ' bAllDeleted False with ErrorCorrected True writes true, and bAllDeleted True
                ' with ErrorCorrected False also writes true. Every branch repeats this choice.
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, False) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, False) + szLF)
                End If

                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eAgeNotVerifyedLine

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                ' Both age-check branches write Offset under the key "age" rather than "offset",
                ' and they differ only in the checkType value below.
                sbJson.Append(cUtilities.AddJSONField("age", objPluConsolidatedRec.TransItem.Offset, False, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                End If
                ' checkType tells the two age branches apart: "2" here for the not-verified line
                ' and "1" in the verified branch. It is passed with the text flag False, like the
                ' numeric fields.
                sbJson.Append(cUtilities.AddJSONField("checkType", "2", False, True) + szLF)

                ' In every branch, OutputClerk is never the last output before the closing brace:
                ' it always has a field with the comma flag True before it and another field after
                ' it.
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)

                ' This three-argument overload takes a Date, and its Boolean is the comma flag. It
                ' is False here because dateTime closes the object, while authdatetime in the
                ' media branch passes True.
                sbJson.Append(cUtilities.AddJSONField("dateTime", objPluConsolidatedRec.TransItem.DateTimeSold, False) + szLF)

                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eAgeVerifyedLine

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("age", objPluConsolidatedRec.TransItem.Offset, False, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)

                End If
                ' Same field set and order as the not-verified branch above, with checkType "1".
                sbJson.Append(cUtilities.AddJSONField("checkType", "1", False, True) + szLF)

                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)

                sbJson.Append(cUtilities.AddJSONField("dateTime", objPluConsolidatedRec.TransItem.DateTimeSold, False) + szLF)

                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eTableCode

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                ' Table-code lines send OrderID as text and write Description under "name", which
                ' is the closing field.
                sbJson.Append(cUtilities.AddJSONField("orderid", objPluConsolidatedRec.TransItem.OrderID, True, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)

                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                sbJson.Append(cUtilities.AddJSONField("name", objPluConsolidatedRec.TransItem.Description, True, False) + szLF)


                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eKPFooterTextInfo 'KP footer text (from older version of database)
                sbJson.Append("{" + szLF)
                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                ' Both sent flags are inverted: NeedKVSend True writes senttokv false, and
                ' NeedKPSend maps onto senttokp the same way.
                sbJson.Append(cUtilities.AddJSONField("senttokv", (Not objPluConsolidatedRec.TransItem.NeedKVSend), False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("senttokp", (Not objPluConsolidatedRec.TransItem.NeedKPSend), False, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, False) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, False) + szLF)
                End If
                ' Decoded print-text objects are collected separately, so the "textlines" key is
                ' written only when at least one object was produced.
                Dim sbTextLines As New System.Text.StringBuilder("")
                If objPluConsolidatedRec.TransItem.PrintText1.Length > 0 Then
                    ' PrintText1 holds several encoded entries joined by ChrW(30), the ASCII
                    ' record-separator character. For example, "A", RS, RS, "B" splits into three
                    ' elements; the empty middle one is skipped below, which yields two objects.
                    Dim arrLines As String() = objPluConsolidatedRec.TransItem.PrintText1.Split(ChrW(30))
                    For Each szLine As String In arrLines
                        If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
                            Dim objText As New cTransaction.cPrintText()
                            ' Each segment is decoded by cPrintText.DecodeDataString, and only the
                            ' decoded members are written, so every value in the text object comes
                            ' from that decoder.
                            objText.DecodeDataString(szLine)
                            ' A comma goes before every text object except the first, so the array
                            ' never starts or ends with a separator.
                            If sbTextLines.Length > 0 Then sbTextLines.Append(",")
                            sbTextLines.Append("{" + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("text", objText.m_szText, True, True) + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("bold", objText.m_bBold, False, True) + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("dblwidth", objText.m_bDBLWidth, False, True) + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("dblheight", objText.m_bDBLHeight, False, True) + szLF)
                            ' The justification enum is cast to Integer so its numeric value is
                            ' written. justify is the last field of each text object, hence the
                            ' False comma flag.
                            sbTextLines.Append(cUtilities.AddJSONField("justify", CType(objText.m_eJustify, Integer), False, False) + szLF)
                            sbTextLines.Append("}" + szLF)
                        End If
                    Next
                End If
                ' If PrintText1 is empty or contains only empty segments, the key is left out
                ' entirely rather than sent as an empty array.
                If sbTextLines.Length > 0 Then
                    ' deleted was written with its comma flag False, so the separator before
                    ' textlines is prepended here by hand. AddJSONField gets "[" unquoted to open
                    ' the array, and the matching "]" is appended after the objects.
                    sbJson.Append("," + cUtilities.AddJSONField("textlines", "[", False, False) + szLF)
                    sbJson.Append(sbTextLines.ToString())
                    sbJson.Append("]" + szLF)
                End If
                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eReceiptFooterTextInfo 'Receipt footer text (from older version of database)
                sbJson.Append("{" + szLF)
                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, False) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, False) + szLF)
                End If
                Dim sbTextLines As New System.Text.StringBuilder("")
                ' Receipt footer text uses the same decoding and array layout as the branch above,
                ' but without the two sent flags and with deleted straight after the line key.
                If objPluConsolidatedRec.TransItem.PrintText1.Length > 0 Then
                    Dim arrLines As String() = objPluConsolidatedRec.TransItem.PrintText1.Split(ChrW(30))
                    For Each szLine As String In arrLines
                        If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
                            Dim objText As New cTransaction.cPrintText()
                            objText.DecodeDataString(szLine)
                            If sbTextLines.Length > 0 Then sbTextLines.Append(",")
                            sbTextLines.Append("{" + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("text", objText.m_szText, True, True) + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("bold", objText.m_bBold, False, True) + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("dblwidth", objText.m_bDBLWidth, False, True) + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("dblheight", objText.m_bDBLHeight, False, True) + szLF)
                            sbTextLines.Append(cUtilities.AddJSONField("justify", CType(objText.m_eJustify, Integer), False, False) + szLF)
                            sbTextLines.Append("}" + szLF)
                        End If
                    Next
                End If
                If sbTextLines.Length > 0 Then
                    sbJson.Append("," + cUtilities.AddJSONField("textlines", "[", False, False) + szLF)
                    sbJson.Append(sbTextLines.ToString())
                    sbJson.Append("]" + szLF)
                End If
                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eLoyaltyCustomer

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                ' The card number is written as text. The loyalty, reward-card and stamp-card
                ' branches all close on description.
                sbJson.Append(cUtilities.AddJSONField("cardno", objPluConsolidatedRec.TransItem.CardNoUsed, True, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, False) + szLF)
                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.e5LoyaltyCustomer

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("cardno", objPluConsolidatedRec.TransItem.CardNoUsed, True, True) + szLF)
                ' Same as the loyalty-customer branch above, with orderid and userid added as text
                ' fields.
                sbJson.Append(cUtilities.AddJSONField("orderid", objPluConsolidatedRec.TransItem.OrderID, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("userid", objPluConsolidatedRec.TransItem.UserID, True, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, False) + szLF)

                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.ePepperCustomer

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("orderid", objPluConsolidatedRec.TransItem.OrderID, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("userid", objPluConsolidatedRec.TransItem.UserID, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("locationid", objPluConsolidatedRec.TransItem.PepperLocationID, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("pincode", objPluConsolidatedRec.TransItem.PassCode, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("passphrase", objPluConsolidatedRec.TransItem.PassPhrase, True, True) + szLF)
                ' OpeningBalance is converted through cUtilities.DoubleToLong so points are
                ' written as a Long, whereas balance below sends TotalValue unconverted.
                sbJson.Append(cUtilities.AddJSONField("points", cUtilities.DoubleToLong(objPluConsolidatedRec.TransItem.OpeningBalance), False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("balance", objPluConsolidatedRec.TransItem.TotalValue, False, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)

                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                ' fullname keeps the comma flag True, unlike the closing field of other branches,
                ' and the same builder is then passed to OutPutRewardJson before the brace is
                ' appended.
                sbJson.Append(cUtilities.AddJSONField("fullname", objPluConsolidatedRec.TransItem.Description, True, True) + szLF)

                Call OutPutRewardJson(objPluConsolidatedRec, szLF, sbJson)

                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eAtreemoCustomer

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("cardno", objPluConsolidatedRec.TransItem.CardNoUsed, True, True) + szLF)
                ' customerid writes CustomerNo unquoted, and pointsbalance sends OpeningBalance
                ' without the Long conversion used in the customer branch above.
                sbJson.Append(cUtilities.AddJSONField("customerid", objPluConsolidatedRec.TransItem.CustomerNo, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("pointsbalance", objPluConsolidatedRec.TransItem.OpeningBalance, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("cashbalance", objPluConsolidatedRec.TransItem.TotalValue, False, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, False) + szLF)
                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eEagleEyeRewardCard

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("cardno", objPluConsolidatedRec.TransItem.CardNoUsed, True, True) + szLF)
                ' Both card branches read CardBalance, not TotalValue, for the balance field.
                sbJson.Append(cUtilities.AddJSONField("balance", objPluConsolidatedRec.TransItem.CardBalance, False, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)

                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, True) + szLF)

                ' The reward card shares OutPutRewardJson with the customer branch, so description
                ' keeps the comma flag True. The stamp card below instead closes on description
                ' with no reward output.
                Call OutPutRewardJson(objPluConsolidatedRec, szLF, sbJson)

                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eEagleEyeStampCard

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("cardno", objPluConsolidatedRec.TransItem.CardNoUsed, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("balance", objPluConsolidatedRec.TransItem.CardBalance, False, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)

                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, False) + szLF)
                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.ePLU

                ' PLU lines are written entirely by the shared PLU writer into the same builder.
                ' Its sixth argument is False here and True on the Case Else path; all other
                ' arguments are identical.
                Call OutPutPLUPepperJSON(sbJson, objPluConsolidatedRec, szLF, arrAdjustmentKeys, bAllDeleted, False, iOrderType, iTransPos)

            Case cTransItem.eLineTypes.eMedia 'media line

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("offset", objPluConsolidatedRec.TransItem.Offset, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("quantity", objPluConsolidatedRec.TransItem.Quantity, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("totalvalue", objPluConsolidatedRec.TransItem.TotalValue, False, True) + szLF)

                'Add EFT data if needed
                Dim dtAuthDateTime As Date = Nothing
                ' Auth date and time arrive as strings. The combined value starts as the Date
                ' default (year 1) and is replaced only when the parsed date's year is greater
                ' than 1900.
                Dim dtAuthDate As Date = cUtilities.StringToDate(objPluConsolidatedRec.TransItem.AuthDate)
                If dtAuthDate.Year > 1900 Then dtAuthDateTime = cUtilities.StringToTime(dtAuthDate, objPluConsolidatedRec.TransItem.AuthTime)

                sbJson.Append(cUtilities.AddJSONField("authcode", objPluConsolidatedRec.TransItem.AuthCode, True, True) + szLF)
                ' authdatetime is written only when both the parsed date and the combined
                ' date-time fall after 1900. For example, if StringToDate yields year 1900 or
                ' earlier, dtAuthDateTime stays at year 1 and the key is omitted. The other EFT
                ' fields are always written.
                If dtAuthDateTime.Year > 1900 Then
                    sbJson.Append(cUtilities.AddJSONField("authdatetime", dtAuthDateTime, True) + szLF)
                End If
                sbJson.Append(cUtilities.AddJSONField("cardscheme", objPluConsolidatedRec.TransItem.EFTCardScheme, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("cardno", objPluConsolidatedRec.TransItem.CardNoUsed, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("cardissuecode", objPluConsolidatedRec.TransItem.CardIssueCode, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("transactionref", objPluConsolidatedRec.TransItem.TransactionRef, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("posreference", objPluConsolidatedRec.TransItem.Reference, True, True) + szLF)


                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                ' Media and change lines write the same payment fields. ischange is the only fixed
                ' value that differs: unquoted false here, true on change lines.
                sbJson.Append(cUtilities.AddJSONField("ischange", "false", False, True) + szLF)
                ' reference is added only when the reference string is non-empty. The tip,
                ' gratuity and change branches use the same test, whereas the adjustment branch
                ' writes it even when empty.
                If objPluConsolidatedRec.TransItem.PepperReference.Length > 0 Then
                    'Pepper only expects section 1 of references.
                    sbJson.Append(cUtilities.AddJSONField("reference", objPluConsolidatedRec.TransItem.PepperReference, True, True) + szLF) 'Reference
                End If

                ' SalesGroup is read as a media-type enum and written as its integer under
                ' paymenttype; the change branch does the same.
                Dim eMediaType As cMediaRec.eNumMediaTypes = objPluConsolidatedRec.TransItem.SalesGroup
                Dim szCurrencyCode As String = objPluConsolidatedRec.TransItem.OtherCurrencyCode
                sbJson.Append(cUtilities.AddJSONField("paymenttype", CInt(eMediaType), False, True) + szLF)
                ' This branch omits cardpointsused when it is zero, whereas the adjustment branch
                ' always writes it.
                If objPluConsolidatedRec.TransItem.CardPointsUsed <> 0 Then 'Add points used if there are any
                    sbJson.Append(cUtilities.AddJSONField("cardpointsused", objPluConsolidatedRec.TransItem.CardPointsUsed, False, True) + szLF)
                End If
                ' currencycode closes the object and writes OtherCurrencyCode as text, whatever
                ' its content.
                sbJson.Append(cUtilities.AddJSONField("currencycode", szCurrencyCode, True, False) + szLF)
                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eTip 'Tip

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                ' Tip and EFT gratuity lines write the same fields in the same order and close on
                ' totalvalue; neither writes an offset.
                sbJson.Append(cUtilities.AddJSONField("quantity", objPluConsolidatedRec.TransItem.Quantity, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                If objPluConsolidatedRec.TransItem.PepperReference.Length > 0 Then
                    'Pepper only expects section 1 of references.
                    sbJson.Append(cUtilities.AddJSONField("reference", objPluConsolidatedRec.TransItem.PepperReference, True, True) + szLF) 'Reference
                End If
                sbJson.Append(cUtilities.AddJSONField("totalvalue", objPluConsolidatedRec.TransItem.TotalValue, False, False) + szLF)

                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eEFTGratuity

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("quantity", objPluConsolidatedRec.TransItem.Quantity, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                End If
                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                If objPluConsolidatedRec.TransItem.PepperReference.Length > 0 Then
                    'Pepper only expects section 1 of references.
                    sbJson.Append(cUtilities.AddJSONField("reference", objPluConsolidatedRec.TransItem.PepperReference, True, True) + szLF) 'Reference
                End If
                ' totalvalue closes the object, so the optional reference before it keeps the
                ' comma flag True.
                sbJson.Append(cUtilities.AddJSONField("totalvalue", objPluConsolidatedRec.TransItem.TotalValue, False, False) + szLF)
                sbJson.Append("}" + szLF)

            Case cTransItem.eLineTypes.eChangeLine

                ' A change line with a zero total produces no object, so the function returns an
                ' empty string for it.
                If objPluConsolidatedRec.TransItem.TotalValue <> 0.0 Then
                    sbJson.Append("{" + szLF)

                    sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                    sbJson.Append(cUtilities.AddJSONField("offset", objPluConsolidatedRec.TransItem.Offset, False, True) + szLF)
                    sbJson.Append(cUtilities.AddJSONField("quantity", objPluConsolidatedRec.TransItem.Quantity, False, True) + szLF)
                    sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, True) + szLF)
                    sbJson.Append(cUtilities.AddJSONField("totalvalue", objPluConsolidatedRec.TransItem.TotalValue, False, True) + szLF)
                    If bAllDeleted Then
                        sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                    Else
                        sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                    End If
                    Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)
                    If objPluConsolidatedRec.TransItem.PepperReference.Length > 0 Then
                        'Pepper only expects section 1 of references.
                        sbJson.Append(cUtilities.AddJSONField("reference", objPluConsolidatedRec.TransItem.PepperReference, True, True) + szLF) 'Reference
                    End If
                    ' Fixed unquoted true marks this as change, distinguishing it from the media
                    ' branch's false.
                    sbJson.Append(cUtilities.AddJSONField("ischange", "true", False, True) + szLF)

                    Dim eMediaType As cMediaRec.eNumMediaTypes = objPluConsolidatedRec.TransItem.SalesGroup
                    Dim szCurrencyCode As String = objPluConsolidatedRec.TransItem.OtherCurrencyCode
                    sbJson.Append(cUtilities.AddJSONField("paymenttype", CInt(eMediaType), False, True) + szLF)
                    sbJson.Append(cUtilities.AddJSONField("currencycode", szCurrencyCode, True, False) + szLF)
                    ' This closing brace is appended without szLF, unlike the closing brace of
                    ' every other branch.
                    sbJson.Append("}")
                End If

            Case cTransItem.eLineTypes.eAdjustment

                sbJson.Append("{" + szLF)

                sbJson.Append(cUtilities.AddJSONField("linekey", objPluConsolidatedRec.TransItem.PepperLineKey, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("offset", objPluConsolidatedRec.TransItem.Offset, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("quantity", objPluConsolidatedRec.TransItem.Quantity, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("description", objPluConsolidatedRec.TransItem.Description, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("totalvalue", objPluConsolidatedRec.TransItem.TotalValue, False, True) + szLF)
                ' Three flags are written unquoted, taken from IsServiceCharge,
                ' SubTotalAppliedAdjustment and DirectDiscount.
                sbJson.Append(cUtilities.AddJSONField("isservicecharge", objPluConsolidatedRec.TransItem.IsServiceCharge, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("subtotaladjustment", objPluConsolidatedRec.TransItem.SubTotalAppliedAdjustment, False, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("directdiscount", objPluConsolidatedRec.TransItem.DirectDiscount, False, True) + szLF)
                If bAllDeleted Then
                    sbJson.Append(cUtilities.AddJSONField("deleted", bAllDeleted, False, True) + szLF)
                Else
                    sbJson.Append(cUtilities.AddJSONField("deleted", objPluConsolidatedRec.TransItem.ErrorCorrected, False, True) + szLF)
                End If

                Call OutputClerk(sbJson, objPluConsolidatedRec.TransItem, szLF)

                'This is always 1 (ePepperVoucehr) for a Pepper voucher
                sbJson.Append(cUtilities.AddJSONField("vouchertype", objPluConsolidatedRec.TransItem.VoucherSystem, False, True) + szLF)

                ' The voucher code, user ID, reference and award ID are all written as text.
                ' Unlike the payment branches, reference is sent here even when empty.
                sbJson.Append(cUtilities.AddJSONField("vouchercode", objPluConsolidatedRec.TransItem.VoucherCodeUsed, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("userid", objPluConsolidatedRec.TransItem.UserID, True, True) + szLF)
                sbJson.Append(cUtilities.AddJSONField("reference", objPluConsolidatedRec.TransItem.PepperReference, True, True) + szLF)
                ' cardpointsused is always written here, including zero.
                sbJson.Append(cUtilities.AddJSONField("cardpointsused", objPluConsolidatedRec.TransItem.CardPointsUsed, False, True) + szLF)
                ' awardId closes the object and takes the reward ID property.
                sbJson.Append(cUtilities.AddJSONField("awardId", objPluConsolidatedRec.TransItem.PepperRewardID, True, False) + szLF)
                sbJson.Append("}" + szLF)

            Case Else

                'Check if line is refund or sale and then fill all except quantity
                If objPluConsolidatedRec.TransItem.AddToSubTotal Then
                    ' Any type without its own case goes to the PLU writer with the sixth argument
                    ' True, but only when AddToSubTotal is set. Otherwise nothing is appended and
                    ' an empty string is returned.
                    Call OutPutPLUPepperJSON(sbJson, objPluConsolidatedRec, szLF, arrAdjustmentKeys, bAllDeleted, True, iOrderType, iTransPos)
                End If
        End Select

        ' The result holds at most one top-level object followed by szLF, with no separator before
        ' it.
        Return sbJson.ToString

    End Function

End Class
