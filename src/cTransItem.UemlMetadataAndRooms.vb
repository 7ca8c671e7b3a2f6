' Turns one transaction line into a fragment of retail-transaction markup, and holds a set of
' plain per-line card, EFT, room and description properties. CreateUemlMetadata reads the line's
' own state (LineType, ErrorCorrected, Offset, DateTimeSold, Quantity, ItemPrice, AdjustedValue
' and the adjustment totals), plus a media cache lookup and the caller's condiment list. It
' appends tagged lines to a StringBuilder and returns the text for the caller to place inside a
' larger document. Most string properties turn an unset backing field into an empty string, so
' readers never see Nothing. A few of them also store that empty string back into the field.
Imports System.Text

Partial Public Class cTransItem
    Implements IComparer, ICloneable

    ''' <summary>
    ''' Builds the element for this line alone, choosing the shape from LineType. szPad is put in
    ''' front of every emitted line and szLF after it, so the caller controls indentation and line
    ''' endings. Only the ePLU branch uses dTaxVal and arrCondItems. The result is an empty string
    ''' for adjustment and tax lines, for error-corrected media and change lines, and for Case Else
    ''' lines whose AddToSubTotal is False.
    ''' </summary>
    Public Function CreateUemlMetadata(ByVal arrCondItems As ArrayList, ByVal szPad As String, ByVal szLF As String, ByVal dTaxVal As Double) As String
        Dim sb As StringBuilder = New StringBuilder("")
        ' LineType is read once into a local so that every Case compares against the same value.
        Dim enLineType As eLineTypes = LineType
        Select Case enLineType
            Case cTransItem.eLineTypes.eMedia

                ' A corrected media line emits nothing at all, so the method returns an empty
                ' string for it. Other line types below still emit their element with a WasRemoved
                ' flag.
                If Not ErrorCorrected Then
                    '  This means that the media is a 'live' one - i.e. I don't want to account for the 'correcting' of a media - 
                    '  the reversal of the original should be enough.
                    Dim oMedia As cMedia = New cMedia()
                    ' The media cache is looked up by this line's Offset. If no record is found,
                    ' the mapping stays eNone and falls back to cash just below.
                    Dim oMediaCache As cMediaRec = oMedia.FindCache(Me.Offset)
                    Dim iLiveStoreMedia As cMediaRec.eLiveStoreMedias = cMediaRec.eLiveStoreMedias.eNone
                    If oMediaCache IsNot Nothing Then
                        iLiveStoreMedia = oMediaCache.LiveStoreMediaMapping
                    End If
                    ' Cash is used both when the cache has no record and when the record maps to
                    ' eNone, so TenderType is never written as eNone.
                    If iLiveStoreMedia = cMediaRec.eLiveStoreMedias.eNone Then iLiveStoreMedia = cMediaRec.eLiveStoreMedias.eCash
                    sb.Append(szPad + "<rt:UemlRetailTender>" + szLF)
                    sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                    sb.Append(szPad + "<rt:TenderDirection>In</rt:TenderDirection>" + szLF)
                    ' Concatenating the enum with & writes its numeric value, not its member name.
                    sb.Append(szPad + "<rt:TenderType>" & iLiveStoreMedia & "</rt:TenderType>" + szLF)
                    ' The amount is written by the default string conversion of MediaBaseValue.
                    ' The change-line branch below sends the same value through FormatVal instead.
                    sb.Append(szPad + "<rt:Amount>" & MediaBaseValue & "</rt:Amount>" + szLF)
                    sb.Append(szPad + "</rt:UemlRetailTender>" + szLF)
                End If

            ' Built the same way as the media branch, with the same cache lookup and the same cash
            ' default. The differences are TenderDirection Out and a formatted amount.
            Case cTransItem.eLineTypes.eChangeLine

                If Not ErrorCorrected Then
                    '  This means that the media is a 'live' one - i.e. I don't want to account for the 'correcting' of a media - 
                    '  the reversal of the original should be enough.
                    Dim oMedia As cMedia = New cMedia()
                    Dim oMediaCache As cMediaRec = oMedia.FindCache(Me.Offset)
                    Dim iLiveStoreMedia As cMediaRec.eLiveStoreMedias = cMediaRec.eLiveStoreMedias.eNone
                    If oMediaCache IsNot Nothing Then
                        iLiveStoreMedia = oMediaCache.LiveStoreMediaMapping
                    End If
                    If iLiveStoreMedia = cMediaRec.eLiveStoreMedias.eNone Then iLiveStoreMedia = cMediaRec.eLiveStoreMedias.eCash
                    sb.Append(szPad + "<rt:UemlRetailTender>" + szLF)
                    sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                    sb.Append(szPad + "<rt:TenderDirection>Out</rt:TenderDirection>" + szLF)
                    sb.Append(szPad + "<rt:TenderType>" & iLiveStoreMedia & "</rt:TenderType>" + szLF)
                    sb.Append(szPad + "<rt:Amount>" & FormatVal(String.Empty, MediaBaseValue) & "</rt:Amount>" + szLF)
                    sb.Append(szPad + "</rt:UemlRetailTender>" + szLF)
                End If

            ' Every item branch from here on writes the same element shape: timestamp, Code, Name,
            ' Category, an optional WasRemoved, Qty, ListPrice and TotalPrice. Deposits, gift card
            ' sales, ledger and room settlements and PLUs use Category 1. The EFT lines, paid
            ' in/out, tip, on account and Case Else use Category 3.
            Case cTransItem.eLineTypes.eDepositReceived

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                ' The name comes from XMLFriendlyDescription and is put in without any further
                ' escaping here.
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>1</rt:Category>" + szLF)
                ' A corrected item is still emitted, marked removed, unlike corrected media and
                ' change lines. WasRemoved is left out entirely rather than written as false.
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                ' Quantity goes through the default string conversion, while both prices go
                ' through FormatVal.
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                ' AdjustedValue(True) is converted to Double before formatting, so TotalPrice is
                ' the adjusted figure while ListPrice is the raw ItemPrice.
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            ' Same element and Category 1 as the deposit branch. Only the line type that selects
            ' it differs.
            Case cTransItem.eLineTypes.ePelviVioGiftCardSale

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>1</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            ' EFT donation, cash back and gratuity lines share one shape with Category 3 and Code
            ' taken from Offset.
            Case cTransItem.eLineTypes.eEFTCharityDonation

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>3</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            Case cTransItem.eLineTypes.eEFTCashBack


                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>3</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)


            Case cTransItem.eLineTypes.eEFTGratuity

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>3</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            ' Ledger and room settlement lines use Category 1, like sale items, not the Category 3
            ' of the other money-movement lines.
            Case cTransItem.eLineTypes.eLedgerSettleMent

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>1</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            Case cTransItem.eLineTypes.eRoomSettleMentBalance

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>1</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            ' PLU lines add three things to the common shape: a Tax element from the caller, a
            ' discount list built from the consolidated adjustments, and one metadata element per
            ' matching condiment item.
            Case cTransItem.eLineTypes.ePLU

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>1</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                ' Tax sits between ListPrice and TotalPrice and is written unformatted from
                ' dTaxVal. The caller must therefore work out this line's tax before the call.
                sb.Append(szPad + "<rt:Tax>" & dTaxVal & "</rt:Tax>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                Dim iCnt As Integer = 0
                ' The consolidated adjustments are walked as a dictionary. Each value is cast to
                ' cAdjustmentTotal, so any other value type would fail the cast.
                Dim oDEn As IDictionaryEnumerator = ConsolidatedAdjustMentKeys().GetEnumerator
                Dim oDE As DictionaryEntry
                While oDEn.MoveNext
                    oDE = CType(oDEn.Current, DictionaryEntry)
                    Dim oET As cAdjustmentTotal = CType(oDE.Value, cAdjustmentTotal)
                    ' Corrected or zero-valued adjustments are skipped. iCnt opens the wrapper
                    ' element only at the first qualifying entry, and the wrapper is closed only
                    ' if one was opened, so no empty discounts element is written. For example,
                    ' entries of -0.50, 0 and a corrected -1.00 produce one wrapper holding a
                    ' single discount.
                    If Not oET.bCorrected AndAlso oET.dValue <> 0 Then
                        If iCnt = 0 Then
                            sb.Append(szPad + "<rt:UemlRetailDiscounts>" + szLF)
                        End If
                        sb.Append(szPad + "<rt:UemlRetailDiscount>" + szLF)
                        sb.Append(szPad + "<rt:DiscountCode>" & oET.lAdjustMentNo & "</rt:DiscountCode>" + szLF)
                        ' The stored sign is flipped, so an adjustment total of -0.50 is written
                        ' as a DiscountAmount of 0.50.
                        sb.Append(szPad + "<rt:DiscountAmount>" & FormatVal(String.Empty, oET.dValue * -1) & "</rt:DiscountAmount>" + szLF)
                        sb.Append(szPad + "</rt:UemlRetailDiscount>" + szLF)
                        iCnt += 1
                    End If
                End While
                ' Closes the wrapper only when at least one discount was written, matching the
                ' lazy open above.
                If iCnt > 0 Then
                    sb.Append(szPad + "</rt:UemlRetailDiscounts>" + szLF)
                End If
                ' iIdx numbers the matching condiment items from 1, in their order within
                ' arrCondItems. A Nothing list simply adds no metadata.
                Dim iIdx As Integer = 0
                If arrCondItems IsNot Nothing Then
                    For Each oTItem As cTransItem In arrCondItems
                        ' An item belongs to this PLU only if its MainPlu is set and has the same
                        ' LineKey. Items without a MainPlu are skipped, and the check on Nothing
                        ' comes first so LineKey is never read from a missing object.
                        If oTItem.MainPlu IsNot Nothing AndAlso oTItem.MainPlu.LineKey = LineKey Then
                            iIdx += 1
                            ' Chr(34) supplies the attribute quotes, and SecurityElement.Escape
                            ' turns quotes, ampersands and angle brackets in the description into
                            ' entities so the attribute stays well formed. For example, two
                            ' matches, Ketchup and Mayo, give Property "1" and "2". This element
                            ' has no rt: prefix, unlike the others.
                            sb.Append(szPad & "<UemlMetadataItem Property=" & Chr(34) & iIdx & Chr(34) & " Value=" & Chr(34) & System.Security.SecurityElement.Escape(oTItem.Description) & Chr(34) & "/>" + szLF)
                        End If
                    Next
                End If
                ' The item is closed after the discounts and metadata, so both sit inside it.
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            ' Paid-in and paid-out lines use the common shape with Category 3 and Code from
            ' Offset.
            Case cTransItem.eLineTypes.ePaidIn

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>3</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            Case cTransItem.eLineTypes.ePaidOut

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & Offset & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>3</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            ' The tip branch writes a constant Code of 1 instead of Offset. Everything else
            ' follows the common Category 3 shape.
            Case cTransItem.eLineTypes.eTip

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & 1 & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>3</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)

            ' On-account lines also write the constant Code 1 with Category 3.
            Case cTransItem.eLineTypes.eOnAccount

                sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                sb.Append(szPad + "<rt:Code>" & 1 & "</rt:Code>" + szLF)
                sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                sb.Append(szPad + "<rt:Category>3</rt:Category>" + szLF)
                If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)
            ' The empty Case is needed so that adjustment and tax lines emit nothing. Without it
            ' they would fall into Case Else and could be written as items.
            Case cTransItem.eLineTypes.eAdjustment, cTransItem.eLineTypes.eTaxValueLine
            Case Else
                ' Every other line type is written only when it counts toward the subtotal, using
                ' Offset as Code and Category 3. Otherwise the method returns an empty string.
                If AddToSubTotal Then
                    sb.Append(szPad + "<rt:UemlRetailItem>" + szLF)
                    sb.Append(szPad + "<rt:Timestamp>" + cUtilities.XMLTimeStamp(DateTimeSold, True) + "</rt:Timestamp>" + szLF)
                    sb.Append(szPad + "<rt:Code>" & Me.Offset & "</rt:Code>" + szLF)
                    sb.Append(szPad + "<rt:Name>" + XMLFriendlyDescription & "</rt:Name>" + szLF)
                    sb.Append(szPad + "<rt:Category>3</rt:Category>" + szLF)
                    If ErrorCorrected Then sb.Append(szPad + "<rt:WasRemoved>true</rt:WasRemoved>" + szLF)
                    sb.Append(szPad + "<rt:Qty>" & Quantity & "</rt:Qty>" + szLF)
                    sb.Append(szPad + "<rt:ListPrice>" & FormatVal(String.Empty, ItemPrice) & "</rt:ListPrice>" + szLF)
                    sb.Append(szPad + "<rt:TotalPrice>" & FormatVal(String.Empty, CType(AdjustedValue(True), Double)) & "</rt:TotalPrice>" + szLF)
                    sb.Append(szPad + "</rt:UemlRetailItem>" + szLF)
                End If
        End Select
        ' The result may be empty, so callers must accept a zero-length fragment.
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Created on first read, so callers always get a list they can add to directly. The same
    ''' instance is returned each time, so changes made through it stay with this item.
    ''' </summary>
    Public ReadOnly Property AssignedBaskets() As ArrayList
        Get
            If m_arrBelongsToBasket Is Nothing Then m_arrBelongsToBasket = New ArrayList
            Return m_arrBelongsToBasket
        End Get
    End Property
    ''' <summary>
    ''' Plain flag with a backing field. Nothing in this file reads it.
    ''' </summary>
    Public Property DoesNotEffectQty() As Boolean
        Get
            Return m_bDoesNotEffectQty
        End Get
        Set(ByVal value As Boolean)
            m_bDoesNotEffectQty = value
        End Set
    End Property
    ''' <summary>
    ''' A Date has no null state, so an unset expiry reads as the default Date value.
    ''' </summary>
    Public Property CardExpireDate() As Date
        Get
            Return m_dtCardExpireDate
        End Get
        Set(ByVal value As Date)
            m_dtCardExpireDate = value
        End Set
    End Property
    Public Property CardEnabled() As Boolean
        Get
            Return m_bCardEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bCardEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' Like CardExpireDate, an unset issue date reads as the default Date value.
    ''' </summary>
    Public Property CardIssuedDate() As Date
        Get
            Return m_dtCardIssuedDate
        End Get
        Set(ByVal value As Date)
            m_dtCardIssuedDate = value
        End Set
    End Property
    ''' <summary>
    ''' Stores whatever Long it is given, with no range check. TrackType beside it holds a value of
    ''' the cTransaction.eTrackType enum.
    ''' </summary>
    Public Property TrackOffset() As Long
        Get
            Return m_lTrackOffset
        End Get
        Set(ByVal value As Long)
            m_lTrackOffset = value
        End Set
    End Property

    Public Property TrackType() As cTransaction.eTrackType
        Get
            Return m_eTrackType
        End Get
        Set(ByVal value As cTransaction.eTrackType)
            m_eTrackType = value
        End Set
    End Property
    ''' <summary>
    ''' Stores whatever Long it is given. Nothing in this file reads or checks it.
    ''' </summary>
    Public Property BillNo() As Long
        Get
            Return m_lBillNo
        End Get
        Set(ByVal value As Long)
            m_lBillNo = value
        End Set
    End Property

    ''' <summary>
    ''' An unset GUID reads as an empty string without changing the field, so setting Nothing back
    ''' is allowed and still reads empty.
    ''' </summary>
    Public Property PluModGUID() As String
        Get
            If m_szPluModGuid Is Nothing Then Return String.Empty
            Return m_szPluModGuid
        End Get
        Set(ByVal value As String)
            m_szPluModGuid = value

        End Set
    End Property
    ''' <summary>
    ''' The linked key and linked GUID below use the same read-empty-on-Nothing rule as PluModGUID,
    ''' so callers can compare them without checking for Nothing.
    ''' </summary>
    Public Property LinkedPluModKey() As String
        Get
            If m_szLinkedPluModKey Is Nothing Then Return String.Empty
            Return m_szLinkedPluModKey
        End Get
        Set(ByVal value As String)
            m_szLinkedPluModKey = value

        End Set
    End Property

    Public Property LinkedPluModGUID() As String
        Get
            If m_szLinkedPluModGUID Is Nothing Then Return String.Empty
            Return m_szLinkedPluModGUID
        End Get
        Set(ByVal value As String)
            m_szLinkedPluModGUID = value

        End Set
    End Property

    ''' <summary>
    ''' Unlike PluModGUID, this getter writes the empty string back into the field, so after the
    ''' first read the field itself is no longer Nothing.
    ''' </summary>
    Public Property TransactionGUID() As String
        Get
            If m_szTransactionGUID Is Nothing Then m_szTransactionGUID = String.Empty
            Return m_szTransactionGUID
        End Get
        Set(ByVal value As String)
            m_szTransactionGUID = value
        End Set
    End Property
    ''' <summary>
    ''' Returns whatever was stored, or an empty string when unset. No hashing happens in this
    ''' property.
    ''' </summary>
    Public Property CardNoHash() As String
        Get
            If m_szCardNoHash Is Nothing Then
                Return String.Empty
            Else
                Return m_szCardNoHash
            End If
        End Get
        Set(value As String)
            m_szCardNoHash = value
        End Set
    End Property
    ''' <summary>
    ''' A plain Integer with no range check, like RoomsEventModuleID and RoomsPersonID below.
    ''' </summary>
    Public Property RoomsExtraPrinter() As Integer
        Get
            Return m_iRoomsExtraPrinter
        End Get
        Set(ByVal value As Integer)
            m_iRoomsExtraPrinter = value
        End Set
    End Property

    ''' <summary>
    ''' The room-related string properties that follow all read an unset field as an empty string
    ''' without storing it.
    ''' </summary>
    Public Property RoomDescription() As String
        Get
            If m_szRoomDesc Is Nothing Then
                Return String.Empty
            Else
                Return m_szRoomDesc
            End If
        End Get
        Set(ByVal value As String)
            m_szRoomDesc = value
        End Set
    End Property
    ''' <summary>
    ''' A Long that is kept separate from the string RoomsSiteID further down. This file does not
    ''' tie the two together.
    ''' </summary>
    Public Property RoomSiteIdOffset() As Long
        Get
            Return m_lRoomSiteIdOffset
        End Get
        Set(ByVal value As Long)
            m_lRoomSiteIdOffset = value
        End Set
    End Property
    Public Property BookingRef() As String
        Get
            If m_szBookingRef Is Nothing Then
                Return String.Empty
            Else
                Return m_szBookingRef
            End If
        End Get
        Set(ByVal value As String)
            m_szBookingRef = value
        End Set
    End Property
    Public Property RoomNo() As String
        Get
            If m_szRoomNo Is Nothing Then
                Return String.Empty
            Else
                Return m_szRoomNo
            End If
        End Get
        Set(ByVal value As String)
            m_szRoomNo = value
        End Set
    End Property
    Public Property RoomFolioID() As String
        Get
            If m_szRoomFolioID Is Nothing Then
                Return String.Empty
            Else
                Return m_szRoomFolioID
            End If
        End Get
        Set(ByVal value As String)
            m_szRoomFolioID = value
        End Set
    End Property
    Public Property RoomsAreaID() As String
        Get
            If m_szRoomsAreaID Is Nothing Then
                Return String.Empty
            Else
                Return m_szRoomsAreaID
            End If
        End Get
        Set(ByVal value As String)
            m_szRoomsAreaID = value
        End Set
    End Property
    Public Property RoomsEventModuleID() As Integer
        Get
            Return m_iRoomsEventModuleID
        End Get
        Set(ByVal value As Integer)
            m_iRoomsEventModuleID = value
        End Set
    End Property
    Public Property RoomsPersonID() As Integer
        Get
            Return m_iRoomsPersonID
        End Get
        Set(ByVal value As Integer)
            m_iRoomsPersonID = value
        End Set
    End Property
    Public Property RoomsSiteID() As String
        Get
            If m_szRoomsSiteID Is Nothing Then
                Return String.Empty
            Else
                Return m_szRoomsSiteID
            End If
        End Get
        Set(ByVal value As String)
            m_szRoomsSiteID = value
        End Set
    End Property
    ''' <summary>
    ''' The flags from here through SizeDescriptionOnJournal are plain backing-field properties.
    ''' None of them is read by the markup builder above.
    ''' </summary>
    Public Property ManualWeightEntry() As Boolean
        Get
            Return m_bManualWeightEntry
        End Get
        Set(ByVal value As Boolean)
            m_bManualWeightEntry = value
        End Set
    End Property
    Public Property PrintRececiptDescUnderDesc() As Boolean
        Get
            Return m_bPrintRececiptDescUnderDesc
        End Get
        Set(ByVal value As Boolean)
            m_bPrintRececiptDescUnderDesc = value
        End Set
    End Property
    Public Property SizeDescriptionOnJournal() As Boolean
        Get
            Return m_bSizeDescriptionOnJournal
        End Get
        Set(ByVal value As Boolean)
            m_bSizeDescriptionOnJournal = value
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string when unset. No format check is made on the value.
    ''' </summary>
    Public Property EmailAddress() As String
        Get
            If m_szEmailAddress Is Nothing Then
                Return String.Empty
            Else
                Return m_szEmailAddress
            End If
        End Get
        Set(ByVal value As String)
            m_szEmailAddress = value
        End Set
    End Property
    ''' <summary>
    ''' Like TransactionGUID, this getter stores the empty string on first read. AltDescription2
    ''' below does the same.
    ''' </summary>
    Public Property AltDescription() As String
        Get
            If m_szAltDescription Is Nothing Then m_szAltDescription = String.Empty
            Return m_szAltDescription
        End Get
        Set(ByVal value As String)
            m_szAltDescription = value
        End Set
    End Property
    Public Property AltDescription2() As String
        Get
            If m_szAltDescription2 Is Nothing Then m_szAltDescription2 = String.Empty
            Return m_szAltDescription2
        End Get
        Set(ByVal value As String)
            m_szAltDescription2 = value
        End Set
    End Property
    ''' <summary>
    ''' Plain flag. The employee card number that follows reads as an empty string when unset.
    ''' </summary>
    Public Property EmployeeMedia() As Boolean
        Get
            Return m_bEmployeeMedia
        End Get
        Set(ByVal value As Boolean)
            m_bEmployeeMedia = value
        End Set
    End Property
    Public Property EmployeeCardNoUsed() As String
        Get
            If m_szEmployeeCardNoUsed Is Nothing Then Return String.Empty
            Return m_szEmployeeCardNoUsed
        End Get
        Set(ByVal value As String)
            m_szEmployeeCardNoUsed = value
        End Set
    End Property
    ''' <summary>
    ''' The reference, authorisation, currency and card-issue strings from here to the end all use
    ''' the same rule: Nothing reads as an empty string and the field is left unchanged.
    ''' </summary>
    Public Property Reference() As String
        Get
            If m_szReference Is Nothing Then Return String.Empty
            Return m_szReference
        End Get
        Set(ByVal value As String)
            m_szReference = value
        End Set
    End Property
    ''' <summary>
    ''' The authorisation date and time are kept as the strings they were given. They are not parsed
    ''' into Date values, so any format check belongs to the caller.
    ''' </summary>
    Public Property AuthDate() As String
        Get
            If m_szAuthDate Is Nothing Then Return String.Empty
            Return m_szAuthDate
        End Get
        Set(ByVal value As String)
            m_szAuthDate = value
        End Set
    End Property
    Public Property AuthTime() As String
        Get
            If m_szAuthTime Is Nothing Then Return String.Empty
            Return m_szAuthTime
        End Get
        Set(ByVal value As String)
            m_szAuthTime = value
        End Set
    End Property
    Public Property EFTCurrency() As String
        Get
            If m_szEFTCurrency Is Nothing Then Return String.Empty
            Return m_szEFTCurrency
        End Get
        Set(ByVal value As String)
            m_szEFTCurrency = value
        End Set
    End Property
    Public Property CardIssueCode() As String
        Get
            If m_szCardIssueCode Is Nothing Then Return String.Empty
            Return m_szCardIssueCode
        End Get
        Set(ByVal value As String)
            m_szCardIssueCode = value
        End Set
    End Property
    Public Property CardIssueCodeDesc() As String
        Get
            If m_szCardIssueCodeDesc Is Nothing Then Return String.Empty
            Return m_szCardIssueCodeDesc
        End Get
        Set(ByVal value As String)
            m_szCardIssueCodeDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the value as given. Reading an unset linked reference returns an empty string.
    ''' </summary>
    Public Property LinkedReference() As String
        Get
            If m_szLinkedReference Is Nothing Then Return String.Empty
            Return m_szLinkedReference
        End Get
        Set(ByVal value As String)
            m_szLinkedReference = value

        End Set
    End Property
End Class
