' Builds labelled, aggregated report rows for the report summary, where each row is identified by
' an offset of one main offset type. AddChildRec takes a totals record and either adds its
' quantity, value and weight to an existing child row with the same offset key or creates a new
' child row. When a new row is given its offset, the Offset setter calls GetDescription.
' GetDescription picks a lookup by the row's offset type and uses a generated label when the
' lookup gives no text. The type is passed to the constructor and must be in place before Offset
' is set, because the setter builds the description at once from that type.
Imports EposDatabase.cReportTotals
Imports EposDatabase.cReportTotals.eNumMainOffsetTypes
Partial Public Class cReportSummary


    Partial Private Class cOffsetSorter
        Enum eOffsetType
            eNOOffset
            eMainOffset
            eSubOffset1
            eSubOffset2
        End Enum

        Partial Public Class cOffsetSortedRec
            ''' <summary>
            ''' Starts at -1 so the first offset assigned (anything except -1) counts as a change
            ''' and triggers a description lookup; if -1 is assigned first, the description and bold
            ''' flag stay at their defaults.
            ''' </summary>
            Private m_lOffset As Long = -1
            ''' <summary>
            ''' Child rows keyed by the string form of their offset; AddChildRec uses the key to
            ''' merge repeated offsets into one row.
            ''' </summary>
            Private m_arrChildRecs As New cCollection
            ''' <summary>
            ''' Filled from GetDescription only when Offset changes, so it always matches the latest
            ''' distinct offset.
            ''' </summary>
            Private m_szDescription As String = String.Empty

            ''' <summary>
            ''' The offset type selects the branch in GetDescription, so it is stored here before
            ''' any Offset assignment can trigger a lookup.
            ''' </summary>
            Public Sub New(eOffsetType As eNumMainOffsetTypes)
                m_eOffsetType = eOffsetType
            End Sub

            ''' <summary>
            ''' Child rows added through AddChildRec, returned as the collection's Items list.
            ''' </summary>
            Public ReadOnly Property Records() As ArrayList
                Get
                    Return m_arrChildRecs.Items
                End Get

            End Property
            ''' <summary>
            ''' Setting Offset is what produces the description; the type passed to the constructor
            ''' decides how.
            ''' </summary>
            Public Property Offset() As Long
                Get
                    Return m_lOffset
                End Get
                Set(value As Long)
                    ' Skips the lookup when the same offset is assigned again; otherwise the text
                    ' and bold flag are both replaced from a single GetDescription call.
                    If m_lOffset <> value Then
                        m_lOffset = value
                        ' Set the description.
                        With GetDescription()
                            m_szDescription = .m_szDesc
                            m_bBold = .m_bBold
                        End With
                    End If
                End Set
            End Property
            ''' <summary>
            ''' True only when the row's type is ClerkManagerOverride; every other branch of
            ''' GetDescription leaves the flag False.
            ''' </summary>
            Public ReadOnly Property Bold() As Boolean
                Get
                    Return m_bBold
                End Get
            End Property
            ''' <summary>
            ''' Qty, Value and Weight hold the row's running totals: AddChildRec sets them from the
            ''' first totals record and adds each later record with the same offset.
            ''' </summary>
            Public Property Qty() As Double
                Get
                    Return m_RepQuantity
                End Get
                Set(value As Double)
                    m_RepQuantity = value
                End Set
            End Property
            Public Property Value() As Double
                Get
                    Return m_RepValue
                End Get
                Set(value As Double)
                    m_RepValue = value
                End Set
            End Property
            Public Property Weight() As Double
                Get
                    Return m_RepWeight
                End Get
                Set(value As Double)
                    m_RepWeight = value
                End Set
            End Property

            ''' <summary>
            ''' Lets GetDescription return the text and the bold flag together, so the Offset setter
            ''' can apply both from one lookup.
            ''' </summary>
            Private Class cGetDescriptionResult
                Public m_szDesc As String
                Public m_bBold As Boolean
            End Class

            ''' <summary>
            ''' Most branches follow one pattern: look the offset up with FindCache, use the cached
            ''' Description if an entry is found, and otherwise build "&lt;label&gt;
            ''' &lt;offset&gt;". For example, a Clerk offset of 42 with no cached clerk gives "Clerk
            ''' 42". For reason-code types, an offset below 1 then replaces whatever was found with
            ''' a fixed text. A branch that assigns nothing returns an empty string.
            ''' </summary>
            Private Function GetDescription() As cGetDescriptionResult
                Dim objRet As New cGetDescriptionResult

                Dim objCurrencySettings As cGlobalSettings.cCurrencySettings

                ' Clear
                objRet.m_szDesc = String.Empty

                ' Built on every call, although only the ClerkManagerOverride branch reads it, for
                ' the unauthorized text.
                objCurrencySettings = New cGlobalSettings().GetInterFace(cGlobalSettings.eGlobalSettingsType.eCurrency)

                Select Case m_eOffsetType
                    Case eNumMainOffsetTypes.Adjustment
                        ' Adjustments pass False to Description; the looked-up text or the
                        ' "Adjustment n" fallback then goes through RemoveFields.
                        With New cAdjustments().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description(False)
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Adjustment " & m_lOffset
                        End If
                        ' Runs after the fallback, so the generated "Adjustment n" label is passed
                        ' through RemoveFields as well.
                        objRet.m_szDesc = RemoveFields(objRet.m_szDesc)
                    Case eNumMainOffsetTypes.AdjustmentReasons
                        ' Reason-code lookups pass a category together with the offset, so the
                        ' same number can name different reasons in different categories.
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.eAdjustmentReasons,
                            m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Adjustment Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            ' This override runs last, so an offset of 0 or below always reads "No
                            ' Reason Specified", even if a cached reason exists for that number.
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.Age
                        ' Age rows show the raw offset number, for example "25".
                        objRet.m_szDesc = m_lOffset.ToString
                    Case eNumMainOffsetTypes.AgeVerificationPassOrFail
                        ' Only offsets 1 and 2 get labels; any other offset leaves the description
                        ' empty.
                        Select Case m_lOffset
                            Case 1
                                objRet.m_szDesc = "Verified"
                            Case 2
                                objRet.m_szDesc = "Not Verified"
                        End Select
                    Case eNumMainOffsetTypes.CID
                        With New cCIDTypes().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "CID " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.Clerk
                        With New cClerk().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Clerk " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.ClerkManagerOverride
                        ' Positive offsets are clerk numbers to look up; zero or a negative offset
                        ' shows the unauthorized text built from the base currency setting. In
                        ' both cases the text is indented by two spaces.
                        If m_lOffset > 0 Then
                            With New cClerk().FindCache(m_lOffset)
                                If (.IsNotNothing) Then
                                    objRet.m_szDesc = "  " & .Description
                                End If
                            End With
                            If objRet.m_szDesc.Length = 0 Then
                                objRet.m_szDesc = "  Clerk " & m_lOffset
                            End If
                        Else
                            objRet.m_szDesc = "  " & cUsrTxt.UnauthorizedString(objCurrencySettings.BaseCurrency)
                        End If
                        ' Set on both paths, so every manager-override row is drawn bold whether
                        ' or not a clerk was found.
                        objRet.m_bBold = True
                    Case eNumMainOffsetTypes.CompReasons
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.eComp, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Comp Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.FunctionCounts
                        ' NB. Offset is translated on add as part of report aggregation.
                        Dim eRepType As eFunctionCounts
                        ' The Long offset is converted straight to eFunctionCounts, so the offset
                        ' must already hold a function-count value and not a record number.
                        eRepType = m_lOffset
                        Select Case eRepType
                            Case eFunctionCounts.eCorrections
                                objRet.m_szDesc = "Corrections"
                            Case eFunctionCounts.eVoidTransactions
                                objRet.m_szDesc = "Void Transaction"
                            Case eFunctionCounts.eRefundBackToStock
                                objRet.m_szDesc = "Refund Back To Stock"
                            Case eFunctionCounts.eRefundNoStock
                                objRet.m_szDesc = "Refund"
                            Case eFunctionCounts.eNoSale
                                objRet.m_szDesc = "No Sale"
                            Case eFunctionCounts.eTrainingSales
                                objRet.m_szDesc = "Training Sales"
                            Case eFunctionCounts.eCorrectionsAfterStore
                                objRet.m_szDesc = "Corrections After Store"
                            Case eFunctionCounts.eTransCount
                                objRet.m_szDesc = "Transactions"
                            Case eFunctionCounts.eTips
                                objRet.m_szDesc = "Tips"
                            Case eFunctionCounts.eRemovedServiceCharge
                                objRet.m_szDesc = "Removed Serv Charge"
                            Case eFunctionCounts.eCovers
                                objRet.m_szDesc = "Covers"
                            Case eFunctionCounts.eServiceCharge
                                objRet.m_szDesc = "Service Charge"
                            Case eFunctionCounts.eEFTCashBack
                                objRet.m_szDesc = "EFT CashBack"
                            Case eFunctionCounts.eEFTCharityDonation
                                objRet.m_szDesc = "EFT Charity Donation"
                            Case eFunctionCounts.eEFTGratuity
                                objRet.m_szDesc = "EFT Gratuity"
                            Case eFunctionCounts.eOnAccount
                                objRet.m_szDesc = "On Account"
                            Case eFunctionCounts.ePaidOut
                                objRet.m_szDesc = "Paid Out"
                            Case eFunctionCounts.eDRSPaidOut
                                objRet.m_szDesc = "DRS Paid Out"
                            Case eFunctionCounts.ePaidIn
                                objRet.m_szDesc = "Paid In"
                            Case eFunctionCounts.eFloat
                                objRet.m_szDesc = "Float"
                            Case eFunctionCounts.eRoomSettleMents
                                objRet.m_szDesc = "Room Settlements"
                            Case eFunctionCounts.eComplimentary
                                objRet.m_szDesc = "Complimentary"
                            Case eFunctionCounts.eWastage
                                objRet.m_szDesc = "Wastage"
                            Case eFunctionCounts.eSalesRoundingAdjustment
                                objRet.m_szDesc = "Sales Rounding Adjustment"
                            Case eFunctionCounts.eWebOrdersSettled
                                objRet.m_szDesc = "Web Orders Settled"
                            Case eFunctionCounts.eGiftCardSales
                                objRet.m_szDesc = "Gift Card Sales"
                            Case eFunctionCounts.eExtraCharge
                                objRet.m_szDesc = "Extra Charge"
                            Case eFunctionCounts.eRecallTransaction
                                objRet.m_szDesc = "Recalled Transaction"
                            ' Values not listed above produce "Unknown Type " followed by the
                            ' value, so new function counts still get a visible label.
                            Case Else
                                objRet.m_szDesc = "Unknown Type " & eRepType
                        End Select
                    Case eNumMainOffsetTypes.GrossTotalNo
                        ' No space between the prefix and the number: offset 3 gives "GT3".
                        objRet.m_szDesc = "GT" & m_lOffset
                    Case eNumMainOffsetTypes.MajorGroups
                        ' Major groups, media, modifiers, PLUs and price levels all use the same
                        ' lookup-then-fallback pattern, with only the fallback label changing.
                        With New cMajorGroups().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Major Group " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.Medias
                        With New cMedia().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Media " & m_lOffset
                        End If

                    Case eNumMainOffsetTypes.Modifiers
                        With New cModifiers().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Modifier " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.PLU
                        With New cPlu().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "PLU " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.PriceLevel
                        With New cPricelevels().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Price Level " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.DRsNo
                        ' The Else branch sets an empty string explicitly; the result is the same
                        ' as the branches without it, because the text was already cleared at the
                        ' start.
                        With New cDRSValues().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            Else
                                objRet.m_szDesc = String.Empty
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "DRS No " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            ' The DRS branch uses the same below-1 override as the reason codes,
                            ' but with its own text, "No DRS Specified".
                            objRet.m_szDesc = "No DRS Specified"
                        End If
                    Case eNumMainOffsetTypes.NoSaleReasons
                        ' No-sale, refund, paid-out, correction and void-transaction reasons each
                        ' pass their own reason-code category; apart from that they share the
                        ' fallback and the below-1 override.
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.eNoSaleReasons, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            Else
                                objRet.m_szDesc = String.Empty
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "NoSale Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.RefundReasons
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.eRefundReasons, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            Else
                                objRet.m_szDesc = String.Empty
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Refund Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.PaidOutReasons
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.ePaidOut, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            Else
                                objRet.m_szDesc = String.Empty
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Paid Out Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.CorrectionReasons
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.eErrorCorrect, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            Else
                                objRet.m_szDesc = String.Empty
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Correction Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.VoidTransReasons
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.eVoidTransaction, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            Else
                                objRet.m_szDesc = String.Empty
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Void Trans Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.PaidInReasons
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.ePaidIn, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Paid In Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.RoomChargeCode
                        ' Room charge codes are stored as reason codes, and an offset below 1
                        ' reads "No Room Charge Code" instead of the usual reason text.
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.eRoomChargeCodes, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Charge Code " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Room Charge Code"
                        End If
                    Case eNumMainOffsetTypes.CustomerVerificationReason
                        ' Customer verification reasons are looked up in the refusal-reasons
                        ' category, and the fallback reads "Verification Reason n".
                        With New cReasonCodes().FindCache(cReasonCodes.eReasonCodes.eRefusalReasons, m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Verification Reason " & m_lOffset
                        End If
                        ' Modify
                        If (m_lOffset < 1) Then
                            objRet.m_szDesc = "No Reason Specified"
                        End If
                    Case eNumMainOffsetTypes.SalesGroups
                        With New cSalesGroups().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Sales Group " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.Seatingarea
                        With New cSeatingAreas().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Seating Area " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.Tax
                        With New cTaxRates().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Tax Code " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.TaxType
                        ' Only 1 and 2 are labelled; any other offset leaves the description
                        ' empty.
                        Select Case m_lOffset
                            Case 1
                                objRet.m_szDesc = "Add On Tax"
                            Case 2
                                objRet.m_szDesc = "None Add On Tax"
                        End Select
                    Case eNumMainOffsetTypes.TimeZones
                        Dim objTimeBand As cTimeBand = Nothing
                        ' The TimeBands lookup is wrapped in Try so that an offset it cannot
                        ' resolve leaves the description empty instead of raising an error during
                        ' aggregation.
                        Try
                            objTimeBand = TimeBands(m_lOffset)
                        Catch ex As Exception
                            objTimeBand = Nothing
                        End Try
                        If objTimeBand IsNot Nothing Then
                            ' The text is taken from the found band, indexed by
                            ' TimeBands.CurrentBanding; there is no generated fallback, so a
                            ' missing band gives an empty label.
                            objRet.m_szDesc = objTimeBand(TimeBands.CurrentBanding)
                        End If

                    Case eNumMainOffsetTypes.IntervalNumber
                        With New cIntervalAreas().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Interval Area " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.TaxGroup
                        With New cTaxGroupsHeader().FindCache(m_lOffset)
                            If (.IsNotNothing) Then
                                objRet.m_szDesc = .Description
                            End If
                        End With
                        If objRet.m_szDesc.Length = 0 Then
                            objRet.m_szDesc = "Tax Group " & m_lOffset
                        End If
                    Case eNumMainOffsetTypes.Hour
                        ' Both ends use the same hour: offset 9 gives "09:00 - 09:59". Offsets of
                        ' three or more digits are not cut down by PadLeft.
                        objRet.m_szDesc = m_lOffset.ToString.PadLeft(2, "0"c) & ":00 - " &
                                          m_lOffset.ToString.PadLeft(2, "0"c) & ":59"
                    Case eNumMainOffsetTypes.PrimaryGroups
                        With New cPrimaryGroups
                            ' Primary groups use the description returned by
                            ' cPrimaryGroups.GetDescription as it is, with no generated fallback
                            ' applied here.
                            objRet.m_szDesc = .GetDescription(m_lOffset)
                        End With
                    ' No lookup is done for None, so the description stays empty.
                    Case eNumMainOffsetTypes.None
                End Select

                Return objRet

            End Function

            ''' <summary>
            ''' Rows are merged by the offset the caller supplies, which need not be one of the
            ''' totals record's own offsets. Two records with offset 5 and quantities 2 and 3 give
            ''' one child with Qty 5. The child is returned so that the caller can add children to
            ''' it in turn.
            ''' </summary>
            Public Function AddChildRec(eOffsetType As eNumMainOffsetTypes,
                                        objTotalsRec As cReportTotalsRec,
                                        lOffsetToUse As Long
                                        ) As cOffsetSortedRec
                Dim objOffsetRec As cOffsetSortedRec
                Dim szKey As String

                ' Add it to our list, and return a pointer to it !.
                szKey = lOffsetToUse
                ' The implicit Long-to-String conversion gives keys such as "12", so each distinct
                ' offset maps to exactly one child.
                If m_arrChildRecs.Contains(szKey) Then
                    objOffsetRec = CType(m_arrChildRecs.Item(szKey), cOffsetSortedRec)
                    objOffsetRec.Qty += objTotalsRec.RepQuantity
                    objOffsetRec.Value += objTotalsRec.RepValue
                    objOffsetRec.Weight += objTotalsRec.RepWeight
                Else
                    ' The new child takes the type passed in, not this row's type, so each level
                    ' of the tree can describe a different kind of offset.
                    objOffsetRec = New cOffsetSortedRec(eOffsetType)
                    ' Assigned after construction, so the lookup runs with the child's type
                    ' already set; each new child does this lookup exactly once.
                    objOffsetRec.Offset = lOffsetToUse
                    objOffsetRec.Qty = objTotalsRec.RepQuantity
                    objOffsetRec.Value = objTotalsRec.RepValue
                    objOffsetRec.Weight = objTotalsRec.RepWeight
                    ' Stored under the same key the Contains check uses, so a later record with
                    ' this offset goes to the merge branch above.
                    m_arrChildRecs.AddItem(szKey, objOffsetRec)
                End If

                Return objOffsetRec
            End Function

        End Class

    End Class

#Region " Internal functions - must all go "

    Private Structure GetFunctionDescription_Result
        Public szText As String
        Public bReversePolarity As Boolean
        Public eReportoffset As cReportTotals.eFunctionCounts
    End Structure


#End Region

End Class
