' Stores per-line state for a sale line, such as loyalty and card results, external reply text,
' line keys that link lines to each other, and display flags, and renders the line as fixed-width
' journal text. Most members are simple get/set wrappers over backing fields. The string
' properties never hand back Nothing, because a null field is read as String.Empty. Journal is the
' only routine here with real logic. It uses LineType to decide which columns to show, writes an
' item row with optional extra rows, and may add a centred clerk and transaction summary.
' CentreText centres the marker rows and the summary rows.
Partial Public Class cTransItem

    ''' <summary>
    ''' When the backing field is Nothing, the getter writes String.Empty into it before returning.
    ''' After the first read the field itself is no longer null. CardNoUsed, OnLineCode,
    ''' LinkedItemKey, LinkedTransactionKey, PostedToRoom and CurrencySymbol behave the same way.
    ''' </summary>
    Public Property AltDescription3 As String
        Get
            If m_szAltDescription3 Is Nothing Then m_szAltDescription3 = String.Empty
            Return m_szAltDescription3
        End Get
        Set(value As String)
            m_szAltDescription3 = value
        End Set
    End Property

    Public Property PluWeight As Double
        Get
            Return m_dPluWeight
        End Get
        Set(value As Double)
            m_dPluWeight = value
        End Set
    End Property

    Public Property UpSoldFromPLU As Long
        Get
            Return m_lUpSoldFromPLU
        End Get
        Set(value As Long)
            m_lUpSoldFromPLU = value
        End Set
    End Property

    Public Property CondimentListPositionUsed As Integer
        Get
            Return m_iCondimentListPositionUsed
        End Get
        Set(value As Integer)
            m_iCondimentListPositionUsed = value
        End Set
    End Property

    Public Property OnePointWorth As Double
        Get
            Return m_dOnePointWorth
        End Get
        Set(value As Double)
            m_dOnePointWorth = value
        End Set
    End Property

    ''' <summary>
    ''' This getter returns String.Empty for a null field but leaves the field as Nothing. Code that
    ''' reads m_szGivexExpireDate directly can still see Nothing. The other getters built with a
    ''' local szString variable follow this same non-writing pattern.
    ''' </summary>
    Public Property GivexExpireDate As String
        Get
            Dim szString As String
            If m_szGivexExpireDate Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szGivexExpireDate
            End If
            Return szString
        End Get
        Set(value As String)
            m_szGivexExpireDate = value
        End Set
    End Property

    Public Property ApiStatus As eApiStatus
        Get
            Return m_eApiStatus
        End Get
        Set(value As eApiStatus)
            m_eApiStatus = value
        End Set
    End Property

    Public Property CardNoUsed As String
        Get
            If m_szCardNoUsed Is Nothing Then m_szCardNoUsed = String.Empty
            Return m_szCardNoUsed
        End Get
        Set(value As String)
            m_szCardNoUsed = value
        End Set
    End Property

    Public Property ComoSource As eComoIdentifier
        Get
            Return m_eComoSource
        End Get
        Set(value As eComoIdentifier)
            m_eComoSource = value
        End Set
    End Property

    ''' <summary>
    ''' Built from Offset and ModifierNo joined by a colon. For example, Offset 12 and ModifierNo 3
    ''' give "12:3". It is computed on every read and stored nowhere, so it changes as soon as
    ''' either property changes.
    ''' </summary>
    Public ReadOnly Property ItemModifierKey As String
        Get
            Return String.Format("{0}:{1}", Offset, ModifierNo)
        End Get
    End Property

    Public Property OffLineSchemeType As Boolean
        Get
            Return m_bOffLineSchemeType
        End Get
        Set(value As Boolean)
            m_bOffLineSchemeType = value
        End Set
    End Property

    Public Property OffLine As Boolean
        Get
            Return m_bOffLine
        End Get
        Set(value As Boolean)
            m_bOffLine = value
        End Set
    End Property

    Public Property SchemeNoUsed As Long
        Get
            Return m_lSchemeNoUsed
        End Get
        Set(value As Long)
            m_lSchemeNoUsed = value
        End Set
    End Property

    Public Property ParentLineKey As Long
        Get
            Return m_lParentLineKey
        End Get
        Set(value As Long)
            m_lParentLineKey = value
        End Set
    End Property

    Public Property LineKey As Long
        Get
            Return m_lLineKey
        End Get
        Set(value As Long)
            m_lLineKey = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is named m_lLinkedItemLineKey, not m_lLinkedLineKey, so search for that
    ''' name when tracing writes to this key.
    ''' </summary>
    Public Property LinkedLineKey As Long
        Get
            Return m_lLinkedItemLineKey
        End Get
        Set(value As Long)
            m_lLinkedItemLineKey = value
        End Set
    End Property

    Public Property OnLineCode As String
        Get
            If m_szOnLineCode Is Nothing Then m_szOnLineCode = String.Empty
            Return m_szOnLineCode
        End Get
        Set(value As String)
            m_szOnLineCode = value
        End Set
    End Property

    Public Property GivexReplyData As String
        Get
            Dim szString As String
            If m_szGivexReplyData Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szGivexReplyData
            End If
            Return szString
        End Get
        Set(value As String)
            m_szGivexReplyData = value
        End Set
    End Property

    Public Property CardTypeUsed As eCardType
        Get
            Return m_eCardTypeUsed
        End Get
        Set(value As eCardType)
            m_eCardTypeUsed = value
        End Set
    End Property

    Public Property EFTCardScheme As String
        Get
            Dim szString As String
            If m_szEFTCardScheme Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szEFTCardScheme
            End If
            Return szString
        End Get
        Set(value As String)
            m_szEFTCardScheme = value
        End Set
    End Property

    Public Property OpeningBalance As Double
        Get
            Return m_dOpeningBalance
        End Get
        Set(value As Double)
            m_dOpeningBalance = value
        End Set
    End Property

    ''' <summary>
    ''' This property and the other NeonPlaytech balance properties store whatever Double they are
    ''' given. They do not round, clamp or check the sign, so zero or negative balances pass through
    ''' unchanged.
    ''' </summary>
    Public Property NeonPlaytechCashBalance As Double
        Get
            Return m_dNeonPlaytechCashBalance
        End Get
        Set(value As Double)
            m_dNeonPlaytechCashBalance = value
        End Set
    End Property

    Public Property NeonPlaytechCompBalance As Double
        Get
            Return m_dNeonPlaytechCompBalance
        End Get
        Set(value As Double)
            m_dNeonPlaytechCompBalance = value
        End Set
    End Property

    Public Property NeonPlaytechFreeplayBalance As Double
        Get
            Return m_dNeonPlaytechFreeplayBalance
        End Get
        Set(value As Double)
            m_dNeonPlaytechFreeplayBalance = value
        End Set
    End Property

    Public Property NeonPlaytechHideBalance As Boolean
        Get
            Return m_bNeonPlaytechHideBalance
        End Get
        Set(value As Boolean)
            m_bNeonPlaytechHideBalance = value
        End Set
    End Property

    Public Property NeonPlaytechLoyaltyBalance As Double
        Get
            Return m_dNeonPlaytechLoyaltyBalance
        End Get
        Set(value As Double)
            m_dNeonPlaytechLoyaltyBalance = value
        End Set
    End Property

    Public Property NeonPlaytechLoyaltyAvailable As Double
        Get
            Return m_dNeonPlaytechLoyaltyAvailable
        End Get
        Set(value As Double)
            m_dNeonPlaytechLoyaltyAvailable = value
        End Set
    End Property

    Public Property MembershipType As String
        Get
            Dim szString As String
            If m_szMembershipType Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szMembershipType
            End If
            Return szString
        End Get
        Set(value As String)
            m_szMembershipType = value
        End Set
    End Property

    Public Property NeonPlaytechTierName As String
        Get
            Dim szString As String
            If m_szNeonPlaytechTierName Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szNeonPlaytechTierName
            End If
            Return szString
        End Get
        Set(value As String)
            m_szNeonPlaytechTierName = value
        End Set
    End Property

    Public Property ClerkManagerOverride As Long
        Get
            Return m_lClerkManagerOverride
        End Get
        Set(value As Long)
            m_lClerkManagerOverride = value
        End Set
    End Property

    Public Property FormatValueAsLong As Boolean
        Get
            Return m_bFormatValueAsLong
        End Get
        Set(value As Boolean)
            m_bFormatValueAsLong = value
        End Set
    End Property

    ''' <summary>
    ''' Journal reads this flag, and QuantityColoumHidden below, only when it builds the main item
    ''' row. When set, the value column or quantity column is blanked but still padded, so the row
    ''' keeps its full width.
    ''' </summary>
    Public Property ValueColoumHidden As Boolean
        Get
            Return m_bValueColoumHidden
        End Get
        Set(value As Boolean)
            m_bValueColoumHidden = value
        End Set
    End Property

    Public Property QuantityColoumHidden As Boolean
        Get
            Return m_bQuantityColoumHidden
        End Get
        Set(value As Boolean)
            m_bQuantityColoumHidden = value
        End Set
    End Property

    ''' <summary>
    ''' Lazily creates a cNewCondiment on the first read and returns that same instance afterwards.
    ''' Because the property is read-only, callers change the contents of that object rather than
    ''' replacing it.
    ''' </summary>
    Public ReadOnly Property NewCondiments As cNewCondiment
        Get
            If m_NewCondiments Is Nothing Then m_NewCondiments = New cNewCondiment
            Return m_NewCondiments
        End Get
    End Property

    Public Property NewMember As Boolean
        Get
            Return m_bNewMember
        End Get
        Set(value As Boolean)
            m_bNewMember = value
        End Set
    End Property

    Public Property CardBalance As Double
        Get
            Return m_dCardBalance
        End Get
        Set(value As Double)
            m_dCardBalance = value
        End Set
    End Property

    Public Property MultiUseDiscount As Boolean
        Get
            Return m_bMultiUseDiscount
        End Get
        Set(value As Boolean)
            m_bMultiUseDiscount = value
        End Set
    End Property

    ''' <summary>
    ''' Points used and gained are whole Integers, while the cash amounts below are Doubles.
    ''' Fractional points cannot be stored here.
    ''' </summary>
    Public Property CardPointsUsed As Integer
        Get
            Return m_iCardPointsUsed
        End Get
        Set(value As Integer)
            m_iCardPointsUsed = value
        End Set
    End Property

    Public Property CardPointsGained As Integer
        Get
            Return m_iCardPointsGained
        End Get
        Set(value As Integer)
            m_iCardPointsGained = value
        End Set
    End Property

    Public Property GivexAddPointsReplyString As String
        Get
            Dim szString As String
            If m_szGivexAddPointsReplyString Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szGivexAddPointsReplyString
            End If
            Return szString
        End Get
        Set(value As String)
            m_szGivexAddPointsReplyString = value
        End Set
    End Property

    Public Property CardCashGained As Double
        Get
            Return m_dCardCashGained
        End Get
        Set(value As Double)
            m_dCardCashGained = value
        End Set
    End Property

    Public Property CardCashUsed As Double
        Get
            Return m_dCardCashUsed
        End Get
        Set(value As Double)
            m_dCardCashUsed = value
        End Set
    End Property

    Public Property LinkedItemKey As String
        Get
            If m_szLinkItemKey Is Nothing Then m_szLinkItemKey = String.Empty
            Return m_szLinkItemKey
        End Get
        Set(value As String)
            m_szLinkItemKey = value
        End Set
    End Property

    Public Property LinkedTransactionKey As String
        Get
            If m_szLinkedTransactionKey Is Nothing Then m_szLinkedTransactionKey = String.Empty
            Return m_szLinkedTransactionKey
        End Get
        Set(value As String)
            m_szLinkedTransactionKey = value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes only when the value differs, which leaves the field in the same state a
    ''' plain assignment would.
    ''' </summary>
    Public Property AllowErrorCorrect As Boolean
        Get
            Return m_bAllowErrorCorrect
        End Get
        Set(value As Boolean)
            If m_bAllowErrorCorrect <> value Then
                m_bAllowErrorCorrect = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns one string per printed row. Each item row is 4 quantity characters, then iWidth-14
    ''' description characters, then 10 value characters. The first Select Case sets the text and
    ''' three flags from LineType. Non-condiment lines then add the item row, an optional
    ''' AltDescription row and any refund or correction marker. The summary block adds the clerk, an
    ''' identity line and the sale date and time. A final blank row marks the end of a sale.
    ''' </summary>
    Public Function Journal(iWidth As Integer _
                            , szLocation As String _
                            , objTrans As cTransaction) As System.Collections.ArrayList
        Dim oRet As System.Collections.ArrayList = New System.Collections.ArrayList
        Dim bShowSummary As Boolean = False

        Dim objClerk As cClerkRec

        Dim objClerkF As cClerk = New cClerk
        Dim szDesc As String = Description
        ' Two decimal places with at least one integer digit. For example, 3.5 gives "3.50" and
        ' -0.5 gives "-0.50".
        Dim szValue As String = Format(TotalValue, "#0.00")
        Dim bIsQtyCondiment As Boolean = False
        Dim szQty As String = Quantity
        Dim bIsEndOfSale As Boolean = False
        Dim szTextLine As String = ""
        ' The 4 and 10 are the quantity and value column widths. For iWidth 40 this gives 40-4-10
        ' = 26 description characters, so a full row is exactly 40 characters.
        Dim iMaxTextSize As Integer = iWidth - 4 - 10
        Dim lOutputNo As Long = 0

        ' For iWidth 14 or less the description falls back to 20 characters. Rows are then 34
        ' characters wide, more than iWidth.
        If iMaxTextSize < 1 Then
            iMaxTextSize = 20
        End If

        ' Only this Select Case changes the defaults. bIsQtyCondiment suppresses the item row and
        ' its markers, bShowSummary adds the clerk and transaction block, and bIsEndOfSale appends
        ' a blank separator. Cases with empty bodies keep the description, quantity and value
        ' exactly as initialised above.
        Select Case LineType

            Case eLineTypes.eAgeVerifyedLine
                szDesc = "Age " & Offset & " Verified"

            Case eLineTypes.eAgeNotVerifyedLine
                szDesc = "Age " & Offset & " NOT Verified"

            ' Line types that set bIsQtyCondiment produce no item row, no AltDescription row and
            ' no refund or correction marker. Unless they also set bShowSummary or bIsEndOfSale,
            ' they return an empty list.
            Case eLineTypes.eCondimentListMarker
                bIsQtyCondiment = True

            Case eLineTypes.eNoSale
                szValue = String.Empty

            Case eLineTypes.eSubTotalLine
                szQty = String.Empty

            ' Manual entries print only their description. Three Offset values, for shut down,
            ' clear all sales and clear all tracks, also print the summary block. Any other Offset
            ' prints just the one row.
            Case eLineTypes.eManualJournalEntry
                szQty = String.Empty
                szValue = String.Empty
                Select Case Offset
                    Case cTransaction.eManualJournalTypes.eShutDown
                        bShowSummary = True
                    Case cTransaction.eManualJournalTypes.eClearAllSales
                        bShowSummary = True
                    Case cTransaction.eManualJournalTypes.eClearAllTracks
                        bShowSummary = True
                End Select

            Case eLineTypes.eTaxSubLine
                szQty = String.Empty

            Case eLineTypes.eTaxValueLine
                szQty = String.Empty

            ' Builds the pickup text from SalesGroup. Group 2 gives a table, for example Offset 5
            ' and MajorGroup 2 give "Pickup Table 5 Bill 2". Group 3 gives "Pickup Bill 5". Any
            ' other group uses the clerk description plus an optional bill number, such as "Pickup
            ' Clerk 7 Bill 2" when no cached clerk exists.
            Case cTransItem.eLineTypes.eTrackPickupMarker
                szQty = String.Empty
                ' If FindCache finds no clerk, a temporary record with the description "Clerk n"
                ' is used, so the text still names the clerk number. This record is never saved.
                objClerk = objClerkF.FindCache(Me.ClerkSoldItem)
                If objClerk Is Nothing Then
                    objClerk = New cClerkRec
                    objClerk.Description = "Clerk " & Me.ClerkSoldItem
                End If
                szDesc = "Pickup "
                Select Case Me.SalesGroup
                    Case 2 ' tables
                        szDesc = szDesc & "Table " & Me.Offset
                        If Me.MajorGroup > 0 Then szDesc = szDesc & " Bill " & Me.MajorGroup
                    Case 3 ' bills
                        szDesc = szDesc & "Bill " & Me.Offset
                    Case Else
                        szDesc = szDesc & objClerk.Description
                        If Me.MajorGroup > 0 Then szDesc = szDesc & " Bill " & Me.MajorGroup
                End Select


            ' Builds the same text as the pickup case with the word "Stored". A store also ends
            ' the sale and prints the summary block, whereas a pickup prints only its row.
            Case cTransItem.eLineTypes.eTrackStoreMarker
                szQty = String.Empty
                objClerk = objClerkF.FindCache(Me.ClerkSoldItem)
                If objClerk Is Nothing Then
                    objClerk = New cClerkRec
                    objClerk.Description = "Clerk " & Me.ClerkSoldItem
                End If
                szDesc = "Stored "
                Select Case Me.SalesGroup

                    Case 2 ' tables
                        szDesc = szDesc & "Table " & Me.Offset
                        If Me.MajorGroup > 0 Then szDesc = szDesc & " Bill " & Me.MajorGroup

                    Case 3 ' bills
                        szDesc = szDesc & "Bill " & Me.Offset

                    Case Else
                        szDesc = szDesc & objClerk.Description
                        If Me.MajorGroup > 0 Then szDesc = szDesc & " Bill " & Me.MajorGroup
                End Select

                bIsEndOfSale = True
                bShowSummary = True

            Case cTransItem.eLineTypes.eFinalLine
                bIsEndOfSale = True
                bShowSummary = True
                bIsQtyCondiment = True
                ' Only this case assigns lOutputNo, taking it from Offset. Every other path that
                ' reaches the summary prints the transaction number as 000000.
                lOutputNo = Me.Offset

            ' Same flags as the final line, but lOutputNo is not set, so the split-bill summary
            ' shows transaction 000000.
            Case eLineTypes.eSplitBillFinalLine
                bIsEndOfSale = True
                bShowSummary = True
                bIsQtyCondiment = True

            Case cTransItem.eLineTypes.eLinkedTrackGUID
                bIsQtyCondiment = True

            Case cTransItem.eLineTypes.ePlusDiscount
                bIsQtyCondiment = True

            ' A suspended sale gets a blank separator but no summary block.
            Case cTransItem.eLineTypes.eSuspendSaleMarker
                bIsEndOfSale = True


            Case eLineTypes.eServiceChargeRemoved
                bIsQtyCondiment = True

            Case eLineTypes.eNoChangeGiven
                bIsQtyCondiment = True

            Case eLineTypes.ePlusTax
                bIsQtyCondiment = True

            Case eLineTypes.ePlusDiscountToTaxCode
                bIsQtyCondiment = True

            Case eLineTypes.eVoidTransaction
                bIsQtyCondiment = True

            Case eLineTypes.eErrorCorrectItem
                bIsQtyCondiment = True

            ' This case and the empty cases after it list line types that print with the default
            ' quantity, description and value. Types not listed at all behave the same way.
            Case eLineTypes.eChangeLine

            Case eLineTypes.eTempSubtotalLine

            Case eLineTypes.ePayment

            Case eLineTypes.eTip

            Case eLineTypes.eIntervalLine

            Case eLineTypes.eEFTGratuity

            Case eLineTypes.eEFTCashBack

            Case eLineTypes.eOnAccount

            Case eLineTypes.ePaidOut

            Case eLineTypes.eKioskData

            Case eLineTypes.eTrackSpendLimit

            Case eLineTypes.eChangePrintGroup

            Case eLineTypes.eCovers

            Case eLineTypes.eExternalLoyalty

            Case eLineTypes.eTrackTransferMarker

            Case eLineTypes.eResumeSaleMarker

            Case eLineTypes.eItemSplitFromBill

            Case eLineTypes.eCustomerValidation

        End Select

        ' Builds the visible row for every line type not flagged above. The hidden-column flags
        ' are applied after the Select Case, so they also blank values the Select Case left in
        ' place.
        If Not bIsQtyCondiment Then 'first line of the sort

            szTextLine = ""

            If Me.QuantityColoumHidden Then
                szQty = String.Empty
            End If

            If Me.ValueColoumHidden Then
                szValue = String.Empty
            End If

            ' A single leading space indents condiment lines under their parent item. The space
            ' counts toward the description width, so one more trailing character may be cut off.
            If Me.SoldAsCondiment Then
                szDesc = " " & szDesc
            End If


            ' Each column is cut to its width before padding. For example, a value of
            ' "12345678.90" (11 characters) becomes "12345678.9", so long amounts lose digits from
            ' the right.
            If szQty.Length > 4 Then
                szQty = Mid(szQty, 1, 4)
            End If
            If szDesc.Length > iMaxTextSize Then
                szDesc = Mid(szDesc, 1, iMaxTextSize)
            End If
            If szValue.Length > 10 Then
                szValue = Mid(szValue, 1, 10)
            End If

            ' Quantity is left-aligned, description left-aligned and value right-aligned. Because
            ' of the earlier truncation each piece is exactly its column width, so every row here
            ' is 14+iMaxTextSize characters long.
            szTextLine = szTextLine & szQty.PadRight(4, " ")
            szTextLine = szTextLine & szDesc.PadRight(iMaxTextSize, " ")
            szTextLine = szTextLine & szValue.PadLeft(10, " ")

            oRet.Add(szTextLine)

            ' The alternative description goes on its own row with blank quantity and value
            ' columns, truncated to the same description width.
            If Me.AltDescription.Length > 0 Then

                szQty = String.Empty
                szValue = String.Empty
                szDesc = Me.AltDescription
                If szDesc.Length > iMaxTextSize Then
                    szDesc = Mid(szDesc, 1, iMaxTextSize)
                End If

                szTextLine = ""
                szTextLine = szTextLine & szQty.PadRight(4, " ")
                szTextLine = szTextLine & szDesc.PadRight(iMaxTextSize, " ")
                szTextLine = szTextLine & szValue.PadLeft(10, " ")

                oRet.Add(szTextLine)


            End If

            ' Marker rows are centred across the full iWidth, not the description column.
            If Me.Refunded Then
                szTextLine = CentreText("^^ REFUND ^^", iWidth)

                oRet.Add(szTextLine.ToString)

            End If

            ' eNotCorrected and any value not listed add no row. Each of the other listed values
            ' adds exactly one centred marker.
            Select Case Me.CorrectedStatus

                Case eCorrectionType.eNotCorrected

                Case eCorrectionType.eClerkCorrected

                    szTextLine = CentreText("^^ CORRECTION ^^", iWidth)

                    oRet.Add(szTextLine.ToString)

                Case eCorrectionType.eClerkCorrectedAfterStore

                    szTextLine = CentreText("^^ CORRECTION AFTER STORE ^^", iWidth)

                    oRet.Add(szTextLine.ToString)

                Case eCorrectionType.eSystemCorrected

                    szTextLine = CentreText("^^ SYSTEM CORRECT ^^", iWidth)

                    oRet.Add(szTextLine.ToString)

                Case eCorrectionType.eTransactionVoid

                    szTextLine = CentreText("^^ TRANS VOID ^^", iWidth)

                    oRet.Add(szTextLine.ToString)

            End Select

        End If


        ' Runs for the manual journal types listed above, store markers, final lines and
        ' split-bill final lines. It can run even when the item row was suppressed.
        If bShowSummary Then

            Dim szClerkDesc As String = String.Empty

            ' The fallback record also sets ClerkID, so the identity line shows the real clerk
            ' number even when the clerk is not cached.
            objClerk = objClerkF.FindCache(ClerkSoldItem)
            If objClerk Is Nothing Then

                objClerk = New cClerkRec
                objClerk.ClerkID = ClerkSoldItem
                objClerk.Description = "Clerk " & ClerkSoldItem

            End If


            ' Engineer clerks are masked as "###". Other clerk IDs are zero-padded to three
            ' characters, for example 7 becomes "007". IDs of four or more digits are not cut.
            If objClerk.EngineerClerk Then
                szClerkDesc = "###"
            Else
                szClerkDesc = objClerk.ClerkID.ToString.PadLeft(3, "0")
            End If

            szTextLine = ""


            ' The clerk name is limited to the description width but centred across the full
            ' iWidth.
            szDesc = objClerk.Description
            If szDesc.Length > iMaxTextSize Then
                szDesc = Mid(szDesc, 1, iMaxTextSize)
            End If

            szTextLine = szTextLine & CentreText(szDesc, iWidth)

            oRet.Add(szTextLine.ToString)

            ' Zero-padded to six digits, for example Offset 123 on a final line gives "000123".
            ' Longer numbers are not cut here.
            Dim szTrans As String = lOutputNo.ToString.PadLeft(6, "0")

            szTextLine = ""
            ' For example, ECR 1, clerk 7, transaction 123 and location "Bar" give
            ' "#001-007-000123-Bar".
            szDesc = "#" & EcrSoldItem.ToString.PadLeft(3, "0") & "-" & szClerkDesc & "-" & szTrans & "-" & szLocation
            ' This row is centred within iMaxTextSize columns rather than iWidth. The row that
            ' follows centres the same text across the full width.
            szTextLine = szTextLine & CentreText(szDesc, iMaxTextSize)


            oRet.Add(szTextLine.ToString)

            ' new area added [3.0.30.107]
            szTextLine = ""
            szTextLine = szTextLine & CentreText(szDesc, iWidth)

            oRet.Add(szTextLine.ToString)

            szTextLine = ""
            ' The date and time are joined with a single space, in whatever string form DateSold
            ' and TimeSold convert to.
            szDesc = Me.DateSold & " " & Me.TimeSold
            szTextLine = szTextLine & CentreText(szDesc, iWidth)

            oRet.Add(szTextLine.ToString)

            ' Forces the blank separator after any summary block, even for manual journal entries
            ' that did not set bIsEndOfSale.
            bIsEndOfSale = True
        End If


        If bIsEndOfSale Then
            oRet.Add(String.Empty)
        End If


        Return oRet

    End Function

    ''' <summary>
    ''' Trims the text, left-pads it so its midpoint sits at the middle of iWidth, right-pads it to
    ''' iWidth, and cuts anything longer than iWidth. Journal relies on this for every marker and
    ''' summary row.
    ''' </summary>
    Private Function CentreText(ByVal szText As String, ByVal iWidth As Integer) As String
        Dim iLeft As Integer
        Dim szLine As String = String.Empty

        szText = Trim(szText)

        ' The / operator divides as floating point, and the result is rounded when stored in the
        ' Integer. For example, iWidth 40 and length 11 give 20-5.5 = 14.5, which becomes 14 under
        ' round-half-to-even. The result is 14 spaces, the text, then padding to 40.
        iLeft = ((iWidth / 2) - (szText.Length / 2))

        ' When the text is as wide as iWidth or wider, no padding is added. For example, iWidth 10
        ' and length 12 give 5-6 = -1, so the text is returned as-is and then cut to 10 characters
        ' below.
        If iLeft > 0 Then
            szLine = szLine.PadLeft(iLeft, " ")
            szLine = szLine & szText
            szLine = szLine.PadRight(iWidth, " ")
        Else
            szLine = szText
        End If

        ' Guarantees that the result is never longer than iWidth, whichever branch ran.
        If szLine.Length > iWidth Then szLine = Mid(szLine, 1, iWidth)

        Return szLine

    End Function

    Public Property PriceWasOverride() As Boolean
        Get
            Return m_bPriceWasOverride
        End Get
        Set(value As Boolean)
            m_bPriceWasOverride = value
        End Set
    End Property

    Public Property HasCondiments() As Boolean
        Get
            Return m_bThisItemHasCondiments
        End Get
        Set(ByVal value As Boolean)
            m_bThisItemHasCondiments = value
        End Set
    End Property

    ''' <summary>
    ''' Like GivexExpireDate, this getter reports String.Empty but leaves a null backing field
    ''' untouched.
    ''' </summary>
    Public Property TrackStoreGUID() As String
        Get
            Dim szString As String
            If m_szTrackStoreGUID Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szTrackStoreGUID
            End If
            Return szString
        End Get
        Set(value As String)
            m_szTrackStoreGUID = value
        End Set
    End Property

    Public Property AddToSubTotal As Boolean
        Get
            Return m_bAddToSubTotal
        End Get
        Set(value As Boolean)
            m_bAddToSubTotal = value
        End Set
    End Property

    Public Property ZeroTaxItem As Boolean
        Get
            Return m_bZeroTaxItem
        End Get
        Set(value As Boolean)
            m_bZeroTaxItem = value
        End Set
    End Property
    Public Property RoomPostedValue As Double
        Get
            Return m_dRoomPostedVal
        End Get
        Set(value As Double)
            m_dRoomPostedVal = value
        End Set
    End Property
    Public Property PostedToRoom As String
        Get
            If m_szPostedToRoom Is Nothing Then m_szPostedToRoom = String.Empty
            Return m_szPostedToRoom
        End Get
        Set(value As String)
            m_szPostedToRoom = value
        End Set
    End Property
    Public Property PendingCallBack As Integer
        Get
            Return m_iPendingCallBack
        End Get
        Set(value As Integer)
            m_iPendingCallBack = value
        End Set
    End Property
    Public Property IsServiceCharge() As Boolean
        Get
            Return m_bIsServiceCharge
        End Get
        Set(value As Boolean)
            m_bIsServiceCharge = value
        End Set
    End Property
    Public Property DontRecalcAdjustmentAtSubTotal() As Boolean
        Get
            Return m_bDontRecalcAdjustmentAtSubTotal
        End Get
        Set(value As Boolean)
            m_bDontRecalcAdjustmentAtSubTotal = value
        End Set
    End Property
    Public Property SubTotalAppliedAdjustment As Boolean
        Get
            Return m_bSubTotalAppliedAdjustment
        End Get
        Set(value As Boolean)
            m_bSubTotalAppliedAdjustment = value
        End Set
    End Property
    Public Property CoversAppliedAdjustment As Boolean
        Get
            Return m_bCoversAppliedAdjustment
        End Get
        Set(value As Boolean)
            m_bCoversAppliedAdjustment = value
        End Set
    End Property
    Public Property ExtraReceiptNeeded As Boolean
        Get
            Return m_bExtraReceiptNeeded
        End Get
        Set(value As Boolean)
            m_bExtraReceiptNeeded = value
        End Set
    End Property
    Public Property OrderID As String
        Get
            Dim szString As String
            If m_szOrderID Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szOrderID
            End If
            Return szString
        End Get
        Set(value As String)
            m_szOrderID = value
        End Set
    End Property

    Public Property BrandId As Long
        Get
            Return m_lBrandId
        End Get
        Set(value As Long)
            m_lBrandId = value
        End Set
    End Property
    Public Property PepperLocationID As String
        Get
            Dim szString As String
            If m_szPepperLocationID Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szPepperLocationID
            End If
            Return szString
        End Get
        Set(value As String)
            m_szPepperLocationID = value
        End Set
    End Property
    Public Property Photo As String
        Get
            Dim szString As String
            If m_szPhoto Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szPhoto
            End If
            Return szString
        End Get
        Set(value As String)
            m_szPhoto = value
        End Set
    End Property

    Public Property CheckedInName As String
        Get
            Dim szString As String
            If m_szCheckedInName Is Nothing Then
                szString = String.Empty
            Else
                szString = m_szCheckedInName
            End If
            Return szString
        End Get
        Set(value As String)
            m_szCheckedInName = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this property turns a null field into String.Empty permanently, using the same
    ''' pattern as AltDescription3.
    ''' </summary>
    Public Property CurrencySymbol() As String
        Get
            If m_szCurrencySymbol Is Nothing Then
                m_szCurrencySymbol = String.Empty
            End If
            Return m_szCurrencySymbol
        End Get
        Set(ByVal value As String)
            m_szCurrencySymbol = value
        End Set
    End Property

    Public Property SortOrder As eSortOrder
        Get
            Return m_eSortOrder
        End Get
        Set(value As eSortOrder)
            m_eSortOrder = value
        End Set
    End Property

    Public Property LastTopUpValue As Double
        Get
            Return m_dLastTopUpValue
        End Get
        Set(value As Double)
            m_dLastTopUpValue = value
        End Set
    End Property
    Public Property DRSValue As Integer
        Get
            Return m_iDRSValue
        End Get
        Set(value As Integer)
            m_iDRSValue = value
        End Set
    End Property
    ''' <summary>
    ''' Held as a Decimal, unlike the Double amounts elsewhere in this class, so rate arithmetic on
    ''' it avoids binary rounding.
    ''' </summary>
    Public Property DRSRate As Decimal
        Get
            Return m_dDRSRate
        End Get
        Set(value As Decimal)
            m_dDRSRate = value
        End Set
    End Property

    Public Property CreditType As eCreditType
        Get
            Return m_eCreditType
        End Get
        Set(value As eCreditType)
            m_eCreditType = value
        End Set
    End Property

    Public Property AdjustmentRewardType As enumAdjustmentRewardType
        Get
            Return m_eAdjustmentRewardType
        End Get
        Set(value As enumAdjustmentRewardType)
            m_eAdjustmentRewardType = value
        End Set
    End Property

    Public Property LineSalesType As eLineSaleType
        Get
            Return m_eLineSaleType
        End Get
        Set(value As eLineSaleType)
            m_eLineSaleType = value
        End Set
    End Property

    Public Property LineSalesMode As eLineSalesMode
        Get
            Return m_eLineSalesMode
        End Get
        Set(value As eLineSalesMode)
            m_eLineSalesMode = value
        End Set
    End Property

    Public Property SubTotalPerformed As Boolean
        Get
            Return m_bSubtotalPerformed
        End Get
        Set(value As Boolean)
            m_bSubtotalPerformed = value
        End Set
    End Property

    ''' <summary>
    ''' Formats an amount to two decimals with an optional currency prefix. A minus sign goes in
    ''' front of the symbol rather than between the symbol and the digits.
    ''' </summary>
    Private Function FormatVal(ByVal szCurrencySymbol As String _
                                , ByVal dValue As Double) As String
        Dim szFinalText As String

        ' Value with currency added
        If szCurrencySymbol Is Nothing Then szCurrencySymbol = String.Empty

        ' A Nothing symbol was already replaced with an empty string, so this concatenation cannot
        ' fail on the prefix. For example, 3.5 with "$" gives "$3.50".
        szFinalText = szCurrencySymbol & Format(dValue, "#0.00")

        ' The result is rebuilt only when a symbol is present and the value is negative. For
        ' example, -3.5 with "$" first gives "$-3.50", which is replaced by "-$3.50". With no
        ' symbol, Format's own "-3.50" is kept.
        If szCurrencySymbol.Length > 0 Then
            If dValue < 0 Then
                dValue *= -1
                szFinalText = "-" & szCurrencySymbol & Format(dValue, "#0.00")
            End If
        End If

        Return szFinalText

    End Function

End Class
