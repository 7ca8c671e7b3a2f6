' Converts one sold transaction line to and from a flat journal record whose fields are separated
' by Chr(31), and sorts lines by price. CreateJournalDataLine writes the item's properties plus
' context passed in by the caller, in a fixed field order. DecodeJournalDataLine splits such a
' record and assigns each field back by its position. The two methods therefore share one
' positional layout, and adding, removing or reordering a field in one must be matched in the
' other. Compare orders items by ItemPrice according to m_eSortOrder, and Taxes picks one of two
' tax collections according to UseRecallValues.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Newtonsoft.Json

Partial Public Class cTransItem
    Implements ICloneable
    Implements IComparer

    ''' <summary>
    ''' Fills the current instance in place from one journal record and returns a cDecodeRes holding
    ''' the values that are not item properties: the adjusted value, the transaction number and the
    ''' media date. A field that is missing or fails to convert leaves its property as it was. The
    ''' bit flags are only ever set to True, never back to False, so an instance that is reused
    ''' keeps any True flags from earlier data.
    ''' </summary>
    Public Function DecodeJournalDataLine(ByVal szLine As String) As cDecodeRes


        Dim oRes As cDecodeRes

        oRes = New cDecodeRes

        ' A Nothing or empty line skips all parsing, and the method returns a fresh cDecodeRes,
        ' with only the DateSold check below still run.
        If Not szLine Is Nothing Then

            If szLine.Length > 0 Then

                Dim szVals() As String
                ' Positions are counted after splitting on Chr(31), so any value that itself
                ' contains Chr(31) would shift every later index by one and misassign all the
                ' remaining fields.
                szVals = szLine.Split(Chr(31))

                Dim iCount As Integer

                ' Starts at -1 so that the first increment gives index 0, which is the leading
                ' constant written by CreateJournalDataLine.
                iCount = -1

                Dim oDocRef As cDocumentReference
                ' Collects the fiscal document fields at positions 137 to 145; it is only attached
                ' to the item by the check at the end of each pass.
                oDocRef = New cDocumentReference


                For Each szItem As String In szVals

                    Try

                        ' The counter is incremented before any conversion that might throw, so a
                        ' bad field is skipped without shifting the indices of the fields after
                        ' it.
                        iCount += 1


                        ' Each index matches the append order in CreateJournalDataLine when that
                        ' method ran with bFinalTransactionData set. In that mode quantity,
                        ' description and value sit at positions 2, 3 and 4. Indices with empty
                        ' cases are fields the writer emits but the reader ignores.
                        Select Case iCount

                            Case 0
                                'String constant.
                            Case 1
                                'Transaction guid. Need to lookup in transaction table.
                            Case 2
                                'item sold qty
                                Me.Quantity = CInt(szItem)
                            ' Index 26 also holds Quantity, and because it is read later it
                            ' overrides the value read at index 2.
                            Case 3
                                'Description of item
                                Me.Description = szItem
                            Case 4
                                'value of item sold - should always be zero.
                            Case 5
                                'item type (prod/info etc)
                                Me.LineType = szItem
                            Case 6
                                'offset of data from start of file.
                                Me.Offset = CLng(szItem)
                            Case 7
                                'Refund type if refunded.
                                Me.RefundType = szItem
                            Case 8
                                'Refund reason number
                                Me.RefundReason = CLng(szItem)
                            Case 9
                                'Corrected status.
                                Me.CorrectedStatus = szItem
                            Case 10
                                'Major group no sold from 
                                Me.MajorGroup = CInt(szItem)
                            Case 11
                                'Sales department no sold from.
                                Me.SalesGroup = szItem
                            Case 12
                                'Printer group number.
                                Me.PrinterGroup = szItem
                            Case 13
                                'Cid type
                                Me.CIDType = CInt(szItem)
                            Case 14
                                'clerk sold item 
                                Me.ClerkSoldItem = CLng(szItem)
                            Case 15
                                'Modifier no.
                                Me.ModifierNo = szItem
                            Case 16
                                'seat number the item was assigned to.
                                Me.SeatNo = CInt(szItem)
                            Case 17
                                'ECR unit this item sold on.
                                Me.EcrSoldItem = CInt(szItem)
                            Case 18
                                'comp code.
                            Case 19
                                'Price level fed to PLU
                                Me.PriceLevel = CLng(szItem)
                            Case 20
                                'posted to
                                Me.PostedToRoom = szItem
                            Case 21
                                'Date sold at
                                Me.DateSold = szItem
                            Case 22
                                'Time sold at
                                Me.TimeSold = szItem
                            Case 23
                                Me.ItemPrice = CDbl(szItem)
                            Case 24
                                Me.StockModifier = CDbl(szItem)
                            Case 25
                                Me.StockQuantity = CDbl(szItem)
                            Case 26
                                Me.Quantity = CInt(szItem)
                            Case 27
                                'Item value x qty
                                Me.TotalValue = CDbl(szItem)
                            ' The writer puts AdjustedValue(False) here; the value goes into the
                            ' result object rather than onto the item.
                            Case 28
                                oRes.m_dAdjustedValue = cUtilities.StringToDouble(szItem)
                            Case 29
                                'Card balance used
                                Me.CardBalance = CDbl(szItem)
                            Case 30
                                'card used
                                Me.CardNoUsed = szItem
                            Case 31
                                'Card type used
                                Me.CardTypeUsed = CInt(szItem)
                            Case 32
                                'seating area 
                                Me.SeatingArea = CLng(szItem)
                            Case 33
                                'Key board number item sold from.
                            Case 34
                                'Tax no.
                                Me.TaxNo = CLng(szItem)

                            ' Positions 36 to 38, which follow, hold the track type, the track
                            ' offset and the transaction subtotal passed to CreateJournalDataLine,
                            ' and none of them is restored.
                            Case 35
                                'Credit type.
                                Me.CreditType = CInt(szItem)
                                'is entered via keypad - deposit values etc.
                            Case 36
                                'no longer used.
                            Case 37
                                'item paid for using card.
                            Case 38
                                'Set menu original price
                            Case 39
                                'Weather or not the line was sold as a condiment
                                If szItem = "1" Then
                                    ' Positions 39 to 43, 56, 57, 60, 61 and 63 are written
                                    ' through ConvertToStringBit, so only the exact text "1" sets
                                    ' a flag.
                                    Me.SoldAsCondiment = True
                                Else
                                    'Leave as false.
                                End If
                            Case 40
                                'Add to sub total flag.
                                If szItem = "1" Then
                                    Me.AddToSubTotal = True
                                Else
                                    'leave as false.
                                End If
                            Case 41
                                'Was the line added as a result of an automatic promotion
                                If szItem = "1" Then
                                    Me.AutoAddedLine = True
                                Else
                                    'leave as false.
                                End If
                            Case 42
                                'Is the line a service charge ?
                                If szItem = "1" Then
                                    Me.IsServiceCharge = True
                                Else
                                    'the item is not a service charge.
                                End If
                            Case 43
                                'The item is hidden on the journal.
                                If szItem = "1" Then
                                    Me.HiddenOnJournal = True
                                Else
                                    'do nothing
                                End If
                            ' Positions 44 and 45 carry the training flag and the caller's IP
                            ' string, and the decoder does not read them.
                            Case 44
                                'line sold to account.
                            Case 45
                                'Sold to account no.

                            Case 46
                                'Alt print description.
                                Me.AltDescription = szItem
                            Case 47
                                'pluweight
                                Me.PluWeight = CDbl(szItem)
                            Case 48
                                'parent transaction key.
                                Me.LinkedTransactionKey = szItem
                            ' Position 49 holds lRCount from the writer and is skipped.
                            Case 49
                                'transaction pos
                            Case 50
                                'Trans no for till roll, not actually used in process of retrieving item.
                                oRes.m_lTransNo = CLng(szItem)
                            ' The transaction number is returned in the result rather than stored
                            ' on the item.
                            Case 51
                                'bill no.
                                Me.BillNo = CLng(szItem)
                            Case 52
                                'room description for adjustments to rooms.
                                Me.RoomDescription = szItem
                            Case 53
                                'adjustment reason
                                Me.AdjustmentReason = CLng(szItem)
                            Case 54
                                'paid out reason
                                Me.PaidOutReason = CLng(szItem)
                            Case 55
                                'room number or adjustment number
                                Me.AdjustmentNo = CLng(szItem)
                            Case 56
                                'Covers or sub total covers value entered.
                                If szItem = "1" Then
                                    Me.CoversAppliedAdjustment = True
                                Else
                                    'do nothing.
                                End If
                            Case 57
                                'Item processes conidments 
                                If szItem = "1" Then
                                    Me.HasCondiments = True
                                Else
                                    'does not have condiments.
                                End If
                            Case 58
                                'Table number 
                                Me.IntervalNumber = CLng(szItem)
                            Case 59
                                'Check number
                                Me.IntervalBillNumber = CLng(szItem)
                            Case 60
                                'Manual message entered.
                                If szItem = "1" Then
                                    Me.ManualMessage = True
                                Else
                                    'not manual.
                                End If
                            Case 61
                                'manually enetered weight for a plu.
                                If szItem = "1" Then
                                    Me.ManualWeightEntry = True
                                Else
                                    'not manual.
                                End If
                            Case 62
                                'scheme no used 
                                Me.SchemeNoUsed = CLng(szItem)
                            Case 63
                                'sub total adjustment without quantity value.
                                If szItem = "1" Then
                                    Me.SubTotalAppliedAdjustment = True
                                Else
                                    'adjustment for covers.
                                End If
                            ' Positions 64 to 71 hold TotalValueIgnoreComps, UpSoldFromPLU,
                            ' Stored, TaxGroupNo, the two tax totals, lTransPos and the writer's
                            ' thread ID, and all of them are skipped on read.
                            Case 64
                                'Total ignoring compliments
                            Case 65
                                'Total qty ignoring compliments. (+/- normal or wastage)
                            Case 66
                                'Up sold from plu no.

                            Case 67
                                'stored to file (steel safe)
                                'not being used

                            Case 68
                                'tax group assigned to PLU.
                            Case 69
                                'Tax total.
                            Case 70
                                'Media item.
                            Case 71
                                'initial media type.
                            Case 72
                                'line key.
                                Me.LineKey = CLng(szItem)
                            Case 73
                                'trans pos.
                                Me.TransPos = CInt(szItem)
                            ' Positions 74 and 75 hold the wastage and engineer flags, position 77
                            ' holds the customer count and position 78 holds QuantityColoumHidden;
                            ' only position 76 (PrimaryGroup) is restored from this group.
                            Case 74
                                'NO LONGER USED
                            Case 75
                                'No longer used.                                    
                            Case 76
                                'no longer used.
                                Me.PrimaryGroup = CInt(szItem)
                            Case 77
                                'NO LONGER USED
                            Case 78
                                'NO LONGER USED.
                            Case 79
                                'linked line key to tie condiments to and header plus card line. The parent line key 
                                Me.LinkedLineKey = CLng(szItem)
                            Case 80
                                'type of line sold
                                Me.LineSalesType = CInt(szItem)
                            Case 81
                                Me.AltDescription2 = szItem
                            Case 82
                                Me.LongData1 = CLng(szItem)
                            Case 83
                                Me.LineSalesMode = CInt(szItem)
                            Case 84
                                Me.IntData1 = CInt(szItem)
                            Case 85
                                Me.DecimalData1 = CDec(szItem)
                            Case 86
                                Me.EFTToken = szItem

                            ' Position 87 carries BusDateSold and position 88 carries the caller's
                            ' line number; neither is read back. The media date comes from
                            ' DateSold at index 21.
                            Case 87

                            Case 88

                            Case 89
                                Me.CompValue = CDec(cUtilities.StringToDouble(szItem))
                            Case 90
                                Me.MediaBaseValue = cUtilities.StringToDouble(szItem)
                            Case 91
                                Me.CardPointsUsed = cUtilities.StringToInt(szItem)
                            Case 92
                                Me.OtherCurrencyCode = szItem
                            Case 93
                                Me.ErrorCorrectReason = cUtilities.StringToLong(szItem)
                            Case 94
                                Me.ClerkManagerOverride = cUtilities.StringToLong(szItem)
                            Case 95
                                Me.ReasonCode = CLng(szItem)
                            Case 96
                                Me.Reference = szItem
                            Case 97
                                ' The writer encodes ManualCardEntry as "1" or "0", and the
                                ' decoder reads it through cUtilities.StringToBool rather than
                                ' comparing with "1".
                                Me.ManualCardEntry = cUtilities.StringToBool(szItem)
                            Case 98
                                Me.RoomPostedValue = cUtilities.StringToDouble(szItem)
                            Case 99
                                Me.ClerkCorrectedItem = cUtilities.StringToLong(szItem)
                            Case 100
                                Me.ParentLineKey = cUtilities.StringToLong(szItem)

                            Case 101
                                Me.BusDateCorrected = szItem
                            Case 102
                                Me.EcrCorrectedItem = cUtilities.StringToInt(szItem)
                            Case 103
                                Me.TimeCorrected = szItem
                            Case 104
                                Me.TransactionRef = szItem
                            Case 105
                                Me.ItemFlag1 = cUtilities.StringToLong(szItem)
                            Case 106
                                Me.CoversFactor = cUtilities.StringToDouble(szItem)
                            Case 107
                                Me.TimeComped = szItem
                            Case 108
                                Me.ClerkCompedItem = cUtilities.StringToLong(szItem)
                            Case 109
                                Me.CardNoHash = szItem
                            Case 110
                                Me.EmployeePoints = cUtilities.StringToInt(szItem)
                            Case 111
                                Me.VoucherCodeUsed = cUtilities.StringtoString(szItem)
                            Case 112
                                Me.VoucherSystem = cUtilities.StringToInt(szItem)
                            Case 113
                                ' The writer appends AdHocCondiment with plain string
                                ' concatenation instead of ConvertToStringBit, and the decoder
                                ' reads it back through cUtilities.StringToBool.
                                Me.AdHocCondiment = cUtilities.StringToBool(szItem)

                            Case 114
                                Me.AddSource = CType(cUtilities.StringToInt(szItem), eAddSource)
                            Case 115
                                Me.PickupFromECR = cUtilities.StringToInt(szItem)
                            Case 116
                                Me.PickUpFromBusDate = szItem
                            Case 117
                                Me.PickUpFromClerk = cUtilities.StringToLong(szItem)
                            Case 118
                                Me.PickUpFromTime = szItem
                            ' Position 119 receives EmployeePointsUsed from the writer and is not
                            ' restored.
                            Case 119

                            Case 120
                                Me.OrderID = szItem
                            Case 121
                                Me.UserID = szItem
                            Case 122
                                Me.LinkedItemKey = szItem
                            Case 123
                                Me.SoldFrom_KeyboardPageNo = cUtilities.StringToInt(szItem)
                            Case 124
                                Me.LinkedReference = szItem
                            Case 125
                                Me.OpeningBalance = cUtilities.StringToDouble(szItem)
                            Case 126
                                Me.TabID = cUtilities.StringtoString(szItem)
                            Case 127
                                Me.CustomerNo = cUtilities.StringToLong(szItem)
                            Case 128
                                Me.SetMenuDeductionValueForCondiment = CDec(cUtilities.StringToDouble(szItem))
                            Case 129
                                Me.SetMenuAdjustments = CDec(cUtilities.StringToDouble(szItem))
                            Case 130
                                Me.AuthCode = cUtilities.StringtoString(szItem)
                            Case 131
                                Me.AuthDate = cUtilities.StringtoString(szItem)
                            Case 132
                                Me.AuthTime = cUtilities.StringtoString(szItem)
                            Case 133
                                Me.CardIssueCodeDesc = cUtilities.StringtoString(szItem)
                            Case 134
                                Me.EFTCurrency = cUtilities.StringtoString(szItem)
                            Case 135
                                Me.DRSValue = cUtilities.StringToInt(szItem)
                            Case 136
                                Me.DRSRate = cUtilities.StringToDecimal(szItem)
                            Case 137
                                ' The writer puts "-1" here for an item without a fiscal
                                ' reference, so this value decides whether FiscalDocRef is
                                ' assigned.
                                oDocRef.PositionNumber = cUtilities.StringToInt(szItem)
                            Case 138
                                oDocRef.StoreNumber = cUtilities.StringtoString(szItem)

                            Case 139
                                oDocRef.TerminalNumber = cUtilities.StringtoString(szItem)

                            Case 140
                                oDocRef.DocumentType = cUtilities.StringToInt(szItem)

                            Case 141
                                oDocRef.DocumentNumber = cUtilities.StringtoString(szItem)

                            Case 142
                                oDocRef.FiscalDocumentNumber = cUtilities.StringtoString(szItem)
                            Case 143
                                oDocRef.DocumentGuid = cUtilities.StringtoString(szItem)
                            Case 144
                                oDocRef.DocumentId = cUtilities.StringtoString(szItem)
                            Case 145
                                ' The writer stores the book date as UTC ticks, so rebuilding it
                                ' with DateTimeKind.Utc keeps the same instant on the round trip.
                                oDocRef.DocumentBookDate = New DateTime(cUtilities.StringToLong(szItem), DateTimeKind.Utc)

                        End Select

                    Catch ex As Exception

                    End Try

                    ' Runs after every field, not once after the loop, so FiscalDocRef points at
                    ' the same oDocRef object as soon as a position number above -1 has been read.
                    ' The later fiscal fields then update that same object.
                    If oDocRef.PositionNumber > -1 Then
                        Me.FiscalDocRef = oDocRef
                    End If

                Next

            End If

        End If

        ' Uses whatever DateSold the item holds afterwards, whether it was decoded just now or was
        ' already set.
        If Me.DateSold.Length > 0 Then
            oRes.m_dtMediaDate = Me.DateTimeSold
        End If

        Return oRes

    End Function


    ''' <summary>
    ''' Builds one journal record for this item. The leading constant and the transaction GUID come
    ''' first, then the quantity, description and value block, and then a long Chr(31)-separated
    ''' list of item properties mixed with caller-supplied context. The context includes track type
    ''' and offset, subtotal, training, IP, counters, transaction position, wastage, engineer and
    ''' line number. Field positions must stay aligned with DecodeJournalDataLine and with any other
    ''' reader of the file.
    ''' </summary>
    Public Function CreateJournalDataLine(ByVal szTransGUID As String, ByVal lTransNo As Long, ByVal lBillNo As Long, ByVal eTrackType As cTransaction.eTrackType, ByVal lTrackOffset As Long, ByVal dTransSubTotal As Double, ByVal bTraining As Boolean, ByVal szThisIP As String, ByVal lRCount As Long, ByVal lTransPos As Long, ByVal bWastage As Boolean, bEngineer As Boolean, ByVal iTransCustomerCount As Integer, ByVal bFinalTransactionData As Boolean, ByVal iLineNo As Integer) As String

        'Note: data must match that in the File_Journal class which reads the journal file.

        Dim ret As New System.Text.StringBuilder
        Dim szText As String = String.Empty

        ' The managed thread ID of the calling thread is written at position 71.
        Dim iThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId


        ' Position 0 is this constant; the decoder does not check it.
        ret.Append(99 & Chr(31))

        'flag to indictae to device that data now formatted on back office,
        ret.Append(szTransGUID & Chr(31))

        'The calling routine adds these on, only line that requires anything to be added is the description as it has a constant length.
        If bFinalTransactionData Then
            ' In final mode quantity, description and value each get their own field, which gives
            ' the positions 2, 3 and 4 that DecodeJournalDataLine expects.
            ret.Append(m_iQty.ToString & Chr(31))
            ret.Append(m_szDescription & Chr(31))
            ret.Append(m_dValue.ToString)
        Else
            ' Otherwise the three form one fixed-width field with no separators: quantity
            ' left-aligned in 5 characters, description in 40, and the formatted value
            ' right-aligned in 12. For example, a quantity of 2 with "Cola" becomes "2" plus 4
            ' spaces, then "Cola" plus 36 spaces, then the value padded on the left to 12
            ' characters.
            ret.Append(m_iQty.ToString.PadRight(5, " "))
            If Not m_szDescription Is Nothing Then
                ' Line breaks are removed from the stored description itself, not just from the
                ' output, so the item keeps the stripped text after this call.
                m_szDescription = m_szDescription.Replace(vbLf, "")
                m_szDescription = m_szDescription.Replace(vbCr, "")
                If m_szDescription.Length > 40 Then
                    ' Mid$ is 1-based, so this keeps the first 40 characters; a shorter
                    ' description is padded so the value block always starts at the same column.
                    szText = Mid$(m_szDescription, 1, 40)
                Else
                    szText = (m_szDescription.PadRight(40, " "))
                End If
            Else
                ' A missing description still takes up 40 spaces so the fixed-width layout holds.
                szText = szText.PadRight(40, " ")
            End If
            ret.Append(szText)
            ' The value is formatted with the item's currency symbol by FormatVal, and PadLeft
            ' only widens the text, so a result longer than 12 characters is written in full.
            szText = FormatVal(m_szCurrencySymbol, m_dValue)
            ret.Append(szText.PadLeft(12, " "))

        End If

        ' A negative clerk number is written as 0; for example, -1 is stored as "0".
        Dim lClerkSoldItem As Long = Me.ClerkSoldItem

        If lClerkSoldItem < 0 Then
            lClerkSoldItem = 0
        End If

        Dim szDateTimeSold As String
        If Me.BusDateSold.Length = 0 Then
            szDateTimeSold = ""
        End If

        ' Every following field is written as a separator followed by the value, so the position
        ' count continues from the description block.
        ret.Append(Chr(31) & Me.LineType)
        ret.Append(Chr(31) & Me.Offset)
        ret.Append(Chr(31) & Me.RefundType)
        ret.Append(Chr(31) & Me.RefundReason)
        ret.Append(Chr(31) & Me.CorrectedStatus)
        ret.Append(Chr(31) & Me.MajorGroup)
        ret.Append(Chr(31) & Me.SalesGroup)
        ret.Append(Chr(31) & Me.PrinterGroup)
        ret.Append(Chr(31) & Me.CIDType)
        ret.Append(Chr(31) & lClerkSoldItem)
        ret.Append(Chr(31) & Me.ModifierNo)
        ret.Append(Chr(31) & Me.SeatNo)
        ret.Append(Chr(31) & Me.EcrSoldItem)
        ret.Append(Chr(31) & Me.CompCode)
        ret.Append(Chr(31) & Me.PriceLevel)
        ret.Append(Chr(31) & Me.PostedToRoom)
        ret.Append(Chr(31) & Me.DateSold)
        ret.Append(Chr(31) & Me.TimeSold)
        'This value is referred to as unit price as it is the price of the item pos reduced by the modifier specified by the till procedures.

        ret.Append(Chr(31) & Me.ItemPrice)
        ret.Append(Chr(31) & Me.StockModifier)
        ret.Append(Chr(31) & Me.StockQuantity)
        ret.Append(Chr(31) & Me.Quantity)
        ret.Append(Chr(31) & Me.TotalValue)
        ' The adjusted value is computed by AdjustedValue(False) at write time and is returned by
        ' the decoder through cDecodeRes rather than set on the item.
        ret.Append(Chr(31) & Me.AdjustedValue(False))
        ret.Append(Chr(31) & Me.CardBalance)
        ret.Append(Chr(31) & Me.CardNoUsed)
        ret.Append(Chr(31) & Me.CardTypeUsed)
        ret.Append(Chr(31) & Me.SeatingArea)

        ret.Append(Chr(31) & Me.SoldFrom_KeyboardNo)
        ret.Append(Chr(31) & Me.TaxNo)
        ret.Append(Chr(31) & Me.CreditType)
        ' Track type, track offset and subtotal are caller context at positions 36 to 38; the
        ' decoder skips them.
        ret.Append(Chr(31) & eTrackType)
        ret.Append(Chr(31) & lTrackOffset)

        ret.Append(Chr(31) & dTransSubTotal)
        ' Boolean flags are written as "1" or "0" so the reader can test for "1".
        ret.Append(Chr(31) & ConvertToStringBit(Me.SoldAsCondiment))
        ret.Append(Chr(31) & ConvertToStringBit(Me.AddToSubTotal))
        ret.Append(Chr(31) & ConvertToStringBit(Me.AutoAddedLine))
        ret.Append(Chr(31) & ConvertToStringBit(Me.IsServiceCharge))
        ret.Append(Chr(31) & ConvertToStringBit(Me.HiddenOnJournal))
        ret.Append(Chr(31) & ConvertToStringBit(bTraining))
        ret.Append(Chr(31) & szThisIP)
        ret.Append(Chr(31) & Me.AltDescription)

        ret.Append(Chr(31) & Me.PluWeight)
        ret.Append(Chr(31) & Me.LinkedTransactionKey)

        ret.Append(Chr(31) & lRCount)
        ret.Append(Chr(31) & lTransNo)
        ret.Append(Chr(31) & lBillNo)

        ret.Append(Chr(31) & Me.RoomDescription)

        ret.Append(Chr(31) & Me.AdjustmentReason)
        ret.Append(Chr(31) & Me.PaidOutReason)
        ret.Append(Chr(31) & Me.AdjustmentNo)

        ret.Append(Chr(31) & ConvertToStringBit(Me.CoversAppliedAdjustment))
        ret.Append(Chr(31) & ConvertToStringBit(Me.HasCondiments))

        ret.Append(Chr(31) & IntervalNumber)
        ret.Append(Chr(31) & IntervalBillNumber)

        ret.Append(Chr(31) & ConvertToStringBit(Me.ManualMessage))
        ret.Append(Chr(31) & ConvertToStringBit(Me.ManualWeightEntry))

        ret.Append(Chr(31) & Me.SchemeNoUsed)
        ret.Append(Chr(31) & ConvertToStringBit(Me.SubTotalAppliedAdjustment))

        ret.Append(Chr(31) & Me.TotalValueIgnoreComps)
        ret.Append(Chr(31) & Me.UpSoldFromPLU)

        ret.Append(Chr(31) & ConvertToStringBit(Me.Stored))

        ret.Append(Chr(31) & Me.TaxGroupNo)


        ret.Append(Chr(31) & Me.TaxTotalNonAddOn)
        ret.Append(Chr(31) & Me.TaxTotalAddOn)

        ret.Append(Chr(31) & lTransPos)
        ' The thread ID occupies position 71, directly after lTransPos.
        ret.Append(Chr(31) & iThreadID)
        ret.Append(Chr(31) & Me.LineKey)
        ret.Append(Chr(31) & Me.TransPos)
        ret.Append(Chr(31) & ConvertToStringBit(bWastage))
        ret.Append(Chr(31) & ConvertToStringBit(bEngineer))
        ret.Append(Chr(31) & Me.PrimaryGroup)
        ret.Append(Chr(31) & iTransCustomerCount)
        ret.Append(Chr(31) & ConvertToStringBit(Me.QuantityColoumHidden))
        ret.Append(Chr(31) & Me.LinkedLineKey)
        ret.Append(Chr(31) & Me.LineSalesType)

        ret.Append(Chr(31) & Me.AltDescription2)
        ret.Append(Chr(31) & Me.LongData1)
        ret.Append(Chr(31) & Me.LineSalesMode)
        ret.Append(Chr(31) & Me.IntData1)
        ret.Append(Chr(31) & Me.DecimalData1)
        ret.Append(Chr(31) & Me.EFTToken)

        ' The business date is written here at position 87, separate from DateSold at position 21.
        ret.Append(Chr(31) & Me.BusDateSold)

        ret.Append(Chr(31) & iLineNo)


        ret.Append(Chr(31) & Me.CompValue)
        ret.Append(Chr(31) & Me.MediaBaseValue)
        ret.Append(Chr(31) & Me.CardPointsUsed)
        ret.Append(Chr(31) & Me.OtherCurrencyCode)
        ret.Append(Chr(31) & Me.ErrorCorrectReason)
        ret.Append(Chr(31) & Me.ClerkManagerOverride)
        ret.Append(Chr(31) & Me.ReasonCode)
        ret.Append(Chr(31) & Me.Reference)
        ret.Append(Chr(31) & ConvertToStringBit(Me.ManualCardEntry))

        ret.Append(Chr(31) & Me.RoomPostedValue)
        ret.Append(Chr(31) & Me.ClerkCorrectedItem)
        ret.Append(Chr(31) & Me.ParentLineKey)
        ret.Append(Chr(31) & Me.BusDateCorrected)
        ret.Append(Chr(31) & Me.EcrCorrectedItem)
        ret.Append(Chr(31) & Me.TimeCorrected)
        ret.Append(Chr(31) & Me.TransactionRef)
        ret.Append(Chr(31) & Me.ItemFlag1)
        ret.Append(Chr(31) & Me.CoversFactor)
        ret.Append(Chr(31) & Me.TimeComped)
        ret.Append(Chr(31) & Me.ClerkCompedItem)
        ret.Append(Chr(31) & Me.CardNoHash)
        ret.Append(Chr(31) & Me.EmployeePoints)
        ret.Append(Chr(31) & Me.VoucherCodeUsed)
        ret.Append(Chr(31) & Me.VoucherSystem)
        ret.Append(Chr(31) & Me.AdHocCondiment)

        ' AddSource is read back by converting its text to an integer and casting it to
        ' eAddSource.
        ret.Append(Chr(31) & Me.AddSource)


        ret.Append(Chr(31) & Me.PickupFromECR)
        ret.Append(Chr(31) & Me.PickUpFromBusDate)
        ret.Append(Chr(31) & Me.PickUpFromClerk)
        ret.Append(Chr(31) & Me.PickUpFromTime)

        ret.Append(Chr(31) & Me.EmployeePointsUsed)
        ret.Append(Chr(31) & Me.OrderID)
        ret.Append(Chr(31) & Me.UserID)

        ret.Append(Chr(31) & Me.LinkedItemKey)

        ret.Append(Chr(31) & Me.SoldFrom_KeyboardPageNo)
        ret.Append(Chr(31) & Me.LinkedReference)

        ret.Append(Chr(31) & Me.OpeningBalance)
        ret.Append(Chr(31) & Me.TabID)

        ret.Append(Chr(31) & Me.CustomerNo)

        ret.Append(Chr(31) & Me.SetMenuDeductionValueForCondiment)
        ret.Append(Chr(31) & Me.SetMenuAdjustments)


        ret.Append(Chr(31) & Me.AuthCode)
        ret.Append(Chr(31) & Me.AuthDate)
        ret.Append(Chr(31) & Me.AuthTime)
        ret.Append(Chr(31) & Me.CardIssueCodeDesc)
        ret.Append(Chr(31) & Me.EFTCurrency)
        ret.Append(Chr(31) & Me.DRSValue)            'end points 
        ret.Append(Chr(31) & Me.DRSRate)            'end points


        ' Without a fiscal reference nine placeholder fields are still written, so the record
        ' keeps the same field count. PositionNumber is "-1" so the decoder leaves FiscalDocRef
        ' unassigned, and DocumentType and the book-date ticks are "0".
        If Me.FiscalDocRef Is Nothing Then
            ret.Append(Chr(31) & "-1")
            ret.Append(Chr(31) & "")
            ret.Append(Chr(31) & "")
            ret.Append(Chr(31) & "0")
            ret.Append(Chr(31) & "")
            ret.Append(Chr(31) & "")
            ret.Append(Chr(31) & "")
            ret.Append(Chr(31) & "")
            ret.Append(Chr(31) & "0")
        Else
            ret.Append(Chr(31) & Me.FiscalDocRef.PositionNumber)
            ret.Append(Chr(31) & Me.FiscalDocRef.StoreNumber)
            ret.Append(Chr(31) & Me.FiscalDocRef.TerminalNumber)
            ret.Append(Chr(31) & Me.FiscalDocRef.DocumentType)
            ret.Append(Chr(31) & Me.FiscalDocRef.DocumentNumber)
            ret.Append(Chr(31) & Me.FiscalDocRef.FiscalDocumentNumber)
            ret.Append(Chr(31) & Me.FiscalDocRef.DocumentGuid)
            ret.Append(Chr(31) & Me.FiscalDocRef.DocumentId)
            ' The date is converted to UTC before taking its ticks, which the decoder rebuilds
            ' with DateTimeKind.Utc.
            ret.Append(Chr(31) & Me.FiscalDocRef.DocumentBookDate.ToUniversalTime.Ticks)
        End If

        Return ret.ToString
    End Function

    ''' <summary>
    ''' Turns a Boolean into "1" or "0", which is the text the decoder compares against for most
    ''' flag fields.
    ''' </summary>
    Private Function ConvertToStringBit(ByVal bVal As Boolean) As String
        Dim szRes As String = "0"
        If bVal Then
            szRes = "1"
        End If
        Return szRes
    End Function

    ''' <summary>
    ''' Sorting is decided by this instance's m_eSortOrder, not by the items being compared.
    ''' Ascending and any unrecognised order compare ItemPrice normally, while high-to-low swaps the
    ''' operands. For example, with prices 2.5 and 4.0, high-to-low returns a positive result, so
    ''' the 4.0 item is placed first.
    ''' </summary>
    Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        ' Both arguments must be cTransItem instances; anything else, Nothing included, raises
        ' ArgumentException.
        If Not (TypeOf x Is cTransItem AndAlso TypeOf y Is cTransItem) Then
            Throw New ArgumentException("Objects to compare must be of type 'cTransItem'")
        Else

            Dim oItem1, oItem2 As cTransItem

            oItem1 = CType(x, cTransItem)
            oItem2 = CType(y, cTransItem)

            Select Case m_eSortOrder

                Case eSortOrder.eSortPriceLowToHigh

                    Return oItem1.ItemPrice.CompareTo(oItem2.ItemPrice)

                Case eSortOrder.eSortPriceHighToLow

                    Return oItem2.ItemPrice.CompareTo(oItem1.ItemPrice)


                Case Else

                    Return oItem1.ItemPrice.CompareTo(oItem2.ItemPrice)

            End Select

        End If

    End Function


    ''' <summary>
    ''' Selects which tax collection the Taxes property returns.
    ''' </summary>
    Public Property UseRecallValues As Boolean
        Get
            Return b_useRecalValues
        End Get
        Set(value As Boolean)
            b_useRecalValues = value
        End Set
    End Property

    ''' <summary>
    ''' Returns m_CollTaxRatesBeforeRecall when UseRecallValues is set, and m_CollTaxRates
    ''' otherwise.
    ''' </summary>
    Public ReadOnly Property Taxes As cCollection
        Get
            'Serializer not preserving types.
            If b_useRecalValues Then
                Return m_CollTaxRatesBeforeRecall
            Else
                Return m_CollTaxRates
            End If
        End Get
    End Property

End Class
