' Turns one raw journal record into formatted rows for a journal report. FormatJournalLine splits
' the record on Chr(31) and rebuilds its leading fields from the fixed-width printed text in field
' 2, so that cTransItem.DecodeJournalDataLine can read it. It then switches on the decoded line
' type. Each case either lays out its own rows through AddReportCol and AddReportLine, setting the
' columns before each row, or fills the quantity, description and value for a shared three-column
' sale row built after the switch. Flags set in the switch decide whether that shared row and its
' comp, refund and correction banners are added, whether a clerk, ID and date block follows, and
' whether a spacer row closes the output.
Imports System.Drawing
Imports CustomControl
Imports CustomControl.cFonts
Imports CustomControl.ReportView
Imports CustomControl.ReportViewLine
Imports EposDatabase.cReportTotalsRec
Imports EposDatabase.cTransItem
Imports EposDatabase.cTransaction
Imports EposDatabase.cUtilities

Partial Public Class cReportSummary

    ''' <summary>
    ''' Returns a cFormatJournalLineResult that the AddReportCol and AddReportLine calls fill. A
    ''' record with fewer than 90 Chr(31)-separated fields gets a result with nothing added.
    ''' iQtyWidth, iDescWidth and iValWidth size the three sale columns, and their sum sizes the
    ''' full-width single-column rows. objRec is read only for its ReportOffset, which labels reason
    ''' and comp banners when no description is found. objReportFont is ByRef and may be assigned
    ''' here, so a font created for report-data lines goes back to the caller.
    ''' </summary>
    Public Function FormatJournalLine(ByVal iQtyWidth As Int32, ByVal iDescWidth As Int32, ByVal szFontName As String, ByVal iFontSize As Int32, ByVal iValWidth As Int32, ByVal objRec As cReportTotalsRec, ByRef objReportFont As Font, ByVal szLine As String) As cFormatJournalLineResult

        ' Colour for sale rows and their banners. Color is a structure, so until the pickup case
        ' or the shared tail assigns it, it holds its default value. That is the same value
        ' CType(Nothing, Color) passes on the other rows, so those paths draw in the default
        ' colour.
        Dim col As Color
        Dim tmpqty As String = String.Empty
        Dim tmpdesc As String = String.Empty
        Dim tmpval As String = String.Empty
        Dim tmpstring As String = String.Empty
        '
        Dim bNextSpacer As Boolean
        Dim bAddSOD As Boolean
        Dim clerkrec As cClerkRec
        ' The location code is padded on the left with zeros to four characters for the ID strings
        ' built below, so "12" becomes "0012". PadLeft never shortens a string, so a longer code
        ' appears in full and widens the ID.
        Dim szLocCode As String = cGlobalOptions.GetOption.LocationCode.PadLeft(4, "0"c)


        Dim bPutInSpacer As Boolean
        Dim objReasonRec As cReasonCodesRec
        Dim ar() As String
        ' Both helpers are used only through FindCache lookups: clerk records by clerk number, and
        ' reason records by reason category and code.
        Dim objClerk As New cClerk
        Dim objReasonCodes As New cReasonCodes
        Dim objReportView As ReportView = Nothing
        ' build up width totals
        Dim iReportWidth As Int32 = CInt(iQtyWidth + iDescWidth + iValWidth)
        '
        Dim sa() As String = szLine.Split(Chr(31))
        ' The record has just been split on Chr(31), the unit-separator character. The column
        ' widths were added up above: for example, widths 6, 28 and 10 give 44, so a full-width
        ' row spans exactly the three sale columns. objReady starts empty and is the only thing
        ' returned, so every row this method produces goes through it.
        Dim objReady As New cFormatJournalLineResult
        ' The field-count guard covers the reads of fields 1 and 2 and the copy loop that follows.
        ' A shorter record skips all formatting and returns the empty result.
        If sa.Length >= 90 Then
            ' Field 2 is the printed line in fixed positions: quantity in characters 1 to 5,
            ' description in 6 to 45, and value from 46 onward. Field 1 carries the clerk number.
            Dim tmpline As String = cUtilities.StringtoString(sa(2))
            Dim tmpkeycode As String = Mid$(tmpline, 1, 3)
            Dim tmpaltclerk As String = Mid$(tmpline, 43)
            Dim clerknum As String = cUtilities.StringtoString(sa(1))
            ' check for fields x-s full yet
            If tmpline IsNot Nothing AndAlso tmpline.Length > 5 Then
                tmpdesc = Mid$(tmpline, 6)
                tmpval = Mid$(tmpline, 46)
                tmpqty = Mid$(tmpline, 1, 5)
                ' Mid$ from position 6 takes everything to the end, including the value text.
                ' Capping at 40 keeps just the description slot.
                If tmpdesc.Length >= 40 Then
                    tmpdesc = Mid$(tmpdesc, 1, 40)
                End If
            End If
            ' This trimming affects only the record rebuilt for decoding. The switch below slices
            ' field 2 again directly from sa, and the cells are trimmed when ar is filled.
            tmpdesc = Trim$(tmpdesc)
            tmpqty = Trim$(tmpqty)
            tmpval = Trim$(tmpval)
            clerknum = Trim$(clerknum)

            ' The rebuilt record replaces raw fields 0, 1 and 2 with five fields: "99", the clerk
            ' number, qty, description and value. Fields 3 onward are then copied unchanged. A
            ' 90-field record therefore becomes 92 fields (5 + 87), and the original field 0 is
            ' dropped.
            Dim szNewLine As String = String.Empty
            '
            szNewLine &= "99" & Chr(31)
            szNewLine &= clerknum & Chr(31)
            szNewLine &= tmpqty & Chr(31)
            szNewLine &= tmpdesc & Chr(31)
            szNewLine &= tmpval & Chr(31)

            ' Appends each remaining field with Chr(31) between fields but not after the last, so
            ' no empty trailing field is created.
            For ix As Int32 = 3 To sa.Length - 1
                szNewLine &= sa(ix)
                If ix <> sa.Length - 1 Then
                    szNewLine &= Chr(31)
                End If
            Next

            ' Every objTI property read below comes from decoding this rebuilt record, not from
            ' sa. This includes the line type, offset, clerk, flags and codes.
            Dim objTI As New cTransItem
            objTI.DecodeJournalDataLine(szNewLine)
            ' first clear
            tmpval = String.Empty
            ' The display fields and flags are cleared so each case starts from nothing. A case
            ' refills only what it shows, and anything left empty prints as a blank cell.
            ' bPutInSpacer = True means the case has already added its rows or wants none, so the
            ' shared row and its banners are skipped. bAddSOD asks for the clerk, ID and date
            ' block, and bNextSpacer asks for a closing spacer row.
            tmpqty = String.Empty
            tmpdesc = String.Empty
            bNextSpacer = False
            bPutInSpacer = False
            bAddSOD = False
            Select Case objTI.LineType
                Case cTransItem.eLineTypes.eAgeVerifyedLine
                    ' Age-check lines print the age held in objTI.Offset. For example, Offset 18
                    ' shows "Age 18 Verified" in the description cell of the shared row, with
                    ' quantity and value blank.
                    tmpdesc = "Age " & CStr(objTI.Offset) & " Verified"
                Case cTransItem.eLineTypes.eAgeNotVerifyedLine
                    tmpdesc = "Age " & CStr(objTI.Offset) & " NOT Verified"
                Case cTransItem.eLineTypes.eChangeLine
                    ' Change, media and subtotal lines take the description and value from their
                    ' fixed positions and leave quantity blank for the shared row.
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                Case cTransItem.eLineTypes.eMedia
                    tmpqty = String.Empty
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                Case cTransItem.eLineTypes.eNoSale
                    ' A no-sale line shows only the fixed text in the description cell of the
                    ' shared row.
                    tmpdesc = "NO SALE"
                Case cTransItem.eLineTypes.eSubTotalLine
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                Case cTransItem.eLineTypes.eItemSplitFromBill
                    ' Adds its own three-column sale row, then a full-width centred banner naming
                    ' the track it was split to. It sets bPutInSpacer so the shared row does not
                    ' repeat the item. The columns are set again before the banner because the
                    ' banner switches to a single column of iReportWidth.
                    tmpqty = Mid$(sa(2), 1, 5)
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                    ' add line
                    ReDim ar(2)
                    ar(0) = tmpqty.Trim
                    ar(1) = tmpdesc.Trim
                    ar(2) = tmpval.Trim
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plSale, True)
                    ' add line
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                    ReDim ar(0)
                    ar(0) = "^^ SPLIT TO " & cTransaction.TrackTypeDescription(objTI.TrackType, objTI.TrackOffset) & " ^^"
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eItemSplitIntoBill
                    ' Same layout as the split-to case, with the banner reading "SPLIT FROM" and
                    ' the source track.
                    tmpqty = Mid$(sa(2), 1, 5)
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                    ' add line
                    ReDim ar(2)
                    ar(0) = tmpqty.Trim
                    ar(1) = tmpdesc.Trim
                    ar(2) = tmpval.Trim
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plSale, True)
                    ' add line
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                    ReDim ar(0)
                    ar(0) = "^^ SPLIT FROM " & cTransaction.TrackTypeDescription(objTI.TrackType, objTI.TrackOffset) & " ^^"
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eManualJournalEntry
                    ' Manual entries carry only a description, and quantity and value are forced
                    ' empty. The kind of entry comes from objTI.Offset cast to
                    ' eManualJournalTypes, which is reachable unqualified through the imported
                    ' cTransaction class.
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpqty = String.Empty
                    tmpval = String.Empty
                    Select Case CType(objTI.Offset, cTransaction.eManualJournalTypes)
                        ' Shutdown uses the three-column layout with only the description filled.
                        ' It then asks for the clerk block and a spacer.
                        Case eManualJournalTypes.eShutDown
                            ' add line
                            ReDim ar(2)
                            ar(0) = tmpqty.Trim
                            ar(1) = tmpdesc.Trim
                            ar(2) = tmpval.Trim
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                            AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                            AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plSale, True)
                            bAddSOD = True
                            bNextSpacer = True
                            bPutInSpacer = True
                        Case eManualJournalTypes.eClearAllSales
                            ' Clear-all-sales prints its description centred across the full
                            ' width, then asks for the clerk block and a spacer.
                            ReDim ar(0)
                            ar(0) = tmpdesc.Trim
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                            bPutInSpacer = True
                            bAddSOD = True
                            bNextSpacer = True
                        Case eManualJournalTypes.eReportData
                            ' Report-data lines use the caller's font. A Courier New font at
                            ' iFontSize is created only when none was passed in. Because
                            ' objReportFont is ByRef, the new font returns to the caller, and its
                            ' size and style apply on later calls that pass it back. So iFontSize
                            ' affects report data only when the font is first created.
                            If objReportFont Is Nothing Then
                                ' must get new one
                                objReportFont = CustomControl.cFonts.GetFont("Courier New", CSng(iFontSize), FontStyle.Regular)
                            End If
                            bPutInSpacer = True
                            ReDim ar(0)
                            ' The description is not trimmed here, unlike the other rows, so
                            ' leading spaces in the report text reach the row. The row is
                            ' plTextOnly, and CInt rounds the font size, so 9.75 becomes 10.
                            ar(0) = tmpdesc
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Near, objReportFont.Size, objReportFont.Name))
                            AddReportLine(objReady, objReportView, ar, objReportFont.Name, CInt(objReportFont.Size), objReportFont.Style, CType(Nothing, Color), enumPrinterLineTypes.plTextOnly, True)
                        Case eManualJournalTypes.eClearAllTracks
                            ' Clear-all-tracks is laid out like clear-all-sales: centred full
                            ' width, then the clerk block and a spacer.
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                            ReDim ar(0)
                            ar(0) = tmpdesc.Trim
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                            bAddSOD = True
                            bNextSpacer = True
                            bPutInSpacer = True
                        Case eManualJournalTypes.eZReport
                            ' Z-report entries are left-aligned across the full width rather than
                            ' centred, then get the clerk block and a spacer.
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                            ReDim ar(0)
                            ar(0) = tmpdesc.Trim
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                            bAddSOD = True
                            bNextSpacer = True
                            bPutInSpacer = True
                        Case eManualJournalTypes.eSeatArea
                            ' Seat-area entries print centred with no clerk block and no spacer of
                            ' their own.
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                            ReDim ar(0)
                            ar(0) = tmpdesc.Trim
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                            bPutInSpacer = True
                        Case eManualJournalTypes.eClockOn
                            ' Clock-on and clock-off print centred and ask only for the clerk
                            ' block. The clerk block sets bNextSpacer itself, so a spacer still
                            ' follows.
                            bPutInSpacer = True
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                            ReDim ar(0)
                            ar(0) = tmpdesc.Trim
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                            bAddSOD = True
                        Case eManualJournalTypes.eClockOFF
                            bPutInSpacer = True
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                            ReDim ar(0)
                            ar(0) = tmpdesc.Trim
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                            bAddSOD = True
                        Case Else
                            bPutInSpacer = True       ' protect from blank lines near clock on/off
                            ' Any other manual type prints its description left-aligned across the
                            ' full width, without a clerk block.
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(1, CSng(iReportWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                            ReDim ar(0)
                            ar(0) = tmpdesc.Trim
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    End Select
                Case cTransItem.eLineTypes.eTaxSubLine
                    ' Tax sub-lines and tax value lines show the description and value through the
                    ' shared row, with quantity blank.
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                Case cTransItem.eLineTypes.eTaxValueLine
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                Case cTransItem.eLineTypes.eTrackTransferMarker
                    ' Track transfers show the description and value, and the quantity is
                    ' explicitly cleared.
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                    tmpqty = String.Empty
                Case cTransItem.eLineTypes.eTrackPickupMarker
                    ' Looks up the clerk name in the cache. A miss builds a new record whose
                    ' description is "Clerk " plus the number, for example "Clerk 7". It is used
                    ' only when the sales group falls to the clerk wording.
                    clerkrec = objClerk.FindCache(objTI.ClerkSoldItem)
                    If clerkrec Is Nothing Then
                        ' not found!
                        clerkrec = New cClerkRec
                        clerkrec.Description = "Clerk " & CStr(objTI.ClerkSoldItem)
                    End If
                    tmpdesc = "Pickup "
                    ' check salesgroup
                    Select Case objTI.SalesGroup
                        Case 2
                            tmpdesc &= "Table " & CStr(objTI.Offset)
                            If objTI.MajorGroup > 0 Then
                                tmpdesc &= " Bill " & CStr(objTI.MajorGroup)
                            End If
                        Case 3
                            tmpdesc &= "Bill " & CStr(objTI.Offset)
                        Case Else      ' clerk + other
                            tmpdesc &= clerkrec.Description
                            If objTI.MajorGroup > 0 Then
                                tmpdesc &= " Bill " & CStr(objTI.MajorGroup)
                            End If
                    End Select
                    tmpval = Mid$(sa(2), 46)
                    ' Two columns: the description spans the quantity and description widths, and
                    ' the value is right-aligned. The row is added here, so bPutInSpacer below
                    ' keeps the shared row out.
                    ReDim ar(1)
                    ar(0) = tmpdesc.Trim
                    ar(1) = tmpval.Trim
                    col = Nothing
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iDescWidth + iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    ' When the pickup came from another terminal, a second row shows that
                    ' terminal, the day and month, and the time. The date comes from StringToDate
                    ' on the business date, combined with the time through StringToTime. Day 5 of
                    ' month 3 prints "05/03". The row reuses the two-column layout above, with an
                    ' empty value cell.
                    If objTI.PickupFromECR > 0 Then
                        Dim dtcheck As Date = StringToTime(StringToDate(objTI.PickUpFromBusDate), objTI.PickUpFromTime)
                        ' print times/date
                        ReDim ar(2)
                        ar(0) = "From Terminal " & CStr(objTI.PickupFromECR) & " " & dtcheck.Day.ToString.PadLeft(2, "0"c) & "/" & dtcheck.Month.ToString.PadLeft(2, "0"c) & " " & FormatTime(dtcheck, True)
                        ar(1) = String.Empty
                        col = Nothing
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    End If
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eTrackStoreMarker
                    ' The store marker builds the same description with "Stored " but adds no rows
                    ' itself. The shared tail prints it with an empty quantity, and the flags then
                    ' add the clerk block and a spacer.
                    clerkrec = objClerk.FindCache(objTI.ClerkSoldItem)
                    If clerkrec Is Nothing Then
                        ' not found!
                        clerkrec = New cClerkRec
                        clerkrec.Description = "Clerk " & CStr(objTI.ClerkSoldItem)
                    End If
                    tmpdesc = "Stored "
                    ' check salesgroup
                    Select Case objTI.SalesGroup
                        Case 2
                            tmpdesc &= "Table " & CStr(objTI.Offset)
                            If objTI.MajorGroup > 0 Then
                                tmpdesc &= " Bill " & CStr(objTI.MajorGroup)
                            End If
                        Case 3
                            tmpdesc &= "Bill " & CStr(objTI.Offset)
                        Case Else      ' clerk + other
                            tmpdesc &= clerkrec.Description
                            If objTI.MajorGroup > 0 Then
                                tmpdesc &= " Bill " & CStr(objTI.MajorGroup)
                            End If
                    End Select
                    tmpval = Mid$(sa(2), 46)
                    bNextSpacer = True
                    bAddSOD = True
                Case cTransItem.eLineTypes.eFinalLine
                    ' look up clerk
                    ReDim ar(0)
                    ' The final line of a transaction looks up the clerk. On a miss, the new
                    ' record also gets the ClerkID, so the ID string below still shows the clerk
                    ' number.
                    clerkrec = objClerk.FindCache(objTI.ClerkSoldItem)
                    If clerkrec Is Nothing Then
                        ' not found!
                        clerkrec = New cClerkRec
                        clerkrec.ClerkID = objTI.ClerkSoldItem
                        clerkrec.Description = "Clerk " & CStr(objTI.ClerkSoldItem)
                    End If
                    Dim szClerkID As String
                    ' Engineer clerks show "###" in the ID instead of their number. Other clerks
                    ' show their number padded to three digits, for example 7 becomes "007".
                    If clerkrec.EngineerClerk Then
                        szClerkID = "###"
                    Else
                        szClerkID = clerkrec.ClerkID.ToString.PadLeft(3, "0"c)
                    End If
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                    ' The bold header block prints the transaction number only when TransPos is
                    ' positive. It then prints the clerk name, the ID string and the sale date and
                    ' time, each as its own centred full-width row.
                    If objTI.TransPos > 0 Then
                        ar(0) = "Transaction " & CStr(objTI.TransPos)
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    End If
                    ar(0) = clerkrec.Description
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    ' The ID is "#", the terminal padded to 3 digits, the clerk ID, Offset padded
                    ' to 6 digits and the location code, joined by "-". For example, terminal 2,
                    ' clerk 7, Offset 1234 and location "0012" give "#002-007-001234-0012".
                    ar(0) = "#" & objTI.EcrSoldItem.ToString.PadLeft(3, "0"c) & "-" & szClerkID & "-" & objTI.Offset.ToString.PadLeft(6, "0"c) & "-" & szLocCode
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    ar(0) = objTI.DateSold & " " & objTI.TimeSold
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    ' The shared row is skipped and a spacer closes the header block.
                    bNextSpacer = True
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eSplitBillFinalLine
                    ' look up clerk
                    ReDim ar(0)
                    ' The split-bill final line produces exactly the same header block as the
                    ' ordinary final line.
                    clerkrec = objClerk.FindCache(objTI.ClerkSoldItem)
                    If clerkrec Is Nothing Then
                        ' not found!
                        clerkrec = New cClerkRec
                        clerkrec.ClerkID = objTI.ClerkSoldItem
                        clerkrec.Description = "Clerk " & CStr(objTI.ClerkSoldItem)
                    End If
                    Dim szClerkID As String
                    If clerkrec.EngineerClerk Then
                        szClerkID = "###"
                    Else
                        szClerkID = clerkrec.ClerkID.ToString.PadLeft(3, "0"c)
                    End If
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                    If objTI.TransPos > 0 Then
                        ar(0) = "Transaction " & CStr(objTI.TransPos)
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    End If
                    ar(0) = clerkrec.Description
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    ar(0) = "#" & objTI.EcrSoldItem.ToString.PadLeft(3, "0"c) & "-" & szClerkID & "-" & objTI.Offset.ToString.PadLeft(6, "0"c) & "-" & szLocCode
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    ar(0) = objTI.DateSold & " " & objTI.TimeSold
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                    bNextSpacer = True
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eLoyaltyNewBalance
                    ' Loyalty balance and loyalty customer lines show only the description;
                    ' quantity and value stay blank.
                    tmpqty = String.Empty
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = String.Empty
                Case cTransItem.eLineTypes.eLoyaltyCustomer
                    tmpqty = String.Empty
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = String.Empty
                Case cTransItem.eLineTypes.eRoomSettleMentBalance
                    ' Room-settlement balances show the description and value, with quantity
                    ' blank.
                    tmpqty = String.Empty
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                Case cTransItem.eLineTypes.ePaidIn
                    ' A paid-in line adds its own rows, so the shared row is skipped. The quantity
                    ' is filled only when the item's quantity column is not hidden.
                    bPutInSpacer = True
                    If objTI.QuantityColoumHidden = False Then
                        tmpqty = Mid$(sa(2), 1, 5)
                    End If
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                    ReDim ar(2)
                    ar(0) = tmpqty.Trim
                    ar(1) = tmpdesc.Trim
                    ar(2) = tmpval.Trim
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    ' col has not been assigned on this path, so these rows carry the default
                    ' colour.
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    ' add in any reason code
                    If objTI.ReasonCode > 0 Then
                        ' paid in record
                        objReasonRec = objReasonCodes.FindCache(cReasonCodes.eReasonCodes.ePaidIn, objTI.ReasonCode)
                        ' The banner text is the cached description for the paid-in reason code. A
                        ' missing record or an empty description falls back to "PAID IN " plus
                        ' objRec.ReportOffset, for example "PAID IN 3". The text is shown centred
                        ' between carets as "^^ ... ^^".
                        If Not objReasonRec Is Nothing Then
                            tmpstring = objReasonRec.Description
                        Else
                            tmpstring = String.Empty
                        End If
                        If tmpstring.Length = 0 Then
                            tmpstring = "PAID IN " & CStr(objRec.ReportOffset)
                        End If
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                        ReDim ar(2)
                        ar(0) = String.Empty
                        ar(1) = "^^ " & tmpstring & " ^^"
                        ar(2) = String.Empty
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    End If
                    ' A non-empty AltDescription2 gets its own row. Its second column spans the
                    ' description and value widths, so long text is not cut at the description
                    ' width.
                    If objTI.AltDescription2.Length > 0 Then
                        ReDim ar(1)
                        ar(0) = String.Empty
                        ar(1) = objTI.AltDescription2
                        ' add line
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth + iValWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    End If
                Case cTransItem.eLineTypes.eCreditCardDetails
                    ' Credit-card details print like paid-in lines but have no reason banner. The
                    ' extra row comes from AltDescription rather than AltDescription2.
                    bPutInSpacer = True
                    If objTI.QuantityColoumHidden = False Then
                        tmpqty = Mid$(sa(2), 1, 5)
                    End If
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                    ReDim ar(2)
                    ar(0) = tmpqty.Trim
                    ar(1) = tmpdesc.Trim
                    ar(2) = tmpval.Trim
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    If objTI.AltDescription.Length > 0 Then
                        ReDim ar(1)
                        ar(0) = String.Empty
                        ar(1) = objTI.AltDescription
                        ' add line
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth + iValWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    End If
                Case cTransItem.eLineTypes.ePaidOut
                    ' Paid-out lines mirror paid-in lines, with the reason looked up in the
                    ' paid-out category and the fallback reading "PAID OUT n".
                    bPutInSpacer = True
                    If objTI.QuantityColoumHidden = False Then
                        tmpqty = Mid$(sa(2), 1, 5)
                    End If
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                    ReDim ar(2)
                    ar(0) = tmpqty.Trim
                    ar(1) = tmpdesc.Trim
                    ar(2) = tmpval.Trim
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    ' add in any reason code
                    If objTI.ReasonCode > 0 Then
                        ' paid out record
                        objReasonRec = objReasonCodes.FindCache(cReasonCodes.eReasonCodes.ePaidOut, objTI.ReasonCode)
                        If Not objReasonRec Is Nothing Then
                            tmpstring = objReasonRec.Description
                        Else
                            tmpstring = String.Empty
                        End If
                        If tmpstring.Length = 0 Then
                            tmpstring = "PAID OUT " & CStr(objRec.ReportOffset)
                        End If
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                        ReDim ar(2)
                        ar(0) = String.Empty
                        ar(1) = "^^ " & tmpstring & " ^^"
                        ar(2) = String.Empty
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    End If
                    If objTI.AltDescription2.Length > 0 Then
                        ReDim ar(1)
                        ar(0) = String.Empty
                        ar(1) = objTI.AltDescription2
                        ' add line
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth + iValWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    End If
                Case cTransItem.eLineTypes.eDRSPaidOut
                    ' DRS paid-out lines look the reason up in the same paid-out category. Only
                    ' the fallback text differs: "DRS PAID OUT n".
                    bPutInSpacer = True
                    If objTI.QuantityColoumHidden = False Then
                        tmpqty = Mid$(sa(2), 1, 5)
                    End If
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = Mid$(sa(2), 46)
                    ReDim ar(2)
                    ar(0) = tmpqty.Trim
                    ar(1) = tmpdesc.Trim
                    ar(2) = tmpval.Trim
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    ' add in any reason code
                    If objTI.ReasonCode > 0 Then
                        ' paid out record
                        objReasonRec = objReasonCodes.FindCache(cReasonCodes.eReasonCodes.ePaidOut, objTI.ReasonCode)
                        If Not objReasonRec Is Nothing Then
                            tmpstring = objReasonRec.Description
                        Else
                            tmpstring = String.Empty
                        End If
                        If tmpstring.Length = 0 Then
                            tmpstring = "DRS PAID OUT " & CStr(objRec.ReportOffset)
                        End If
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                        ReDim ar(2)
                        ar(0) = String.Empty
                        ar(1) = "^^ " & tmpstring & " ^^"
                        ar(2) = String.Empty
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    End If
                    If objTI.AltDescription2.Length > 0 Then
                        ReDim ar(1)
                        ar(0) = String.Empty
                        ar(1) = objTI.AltDescription2
                        ' add line
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth + iValWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    End If
                Case cTransItem.eLineTypes.eLinkedTrackGUID
                    ' These line types only set bPutInSpacer, so they add no rows at all and no
                    ' spacer.
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.ePlusDiscount
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.ePlusDiscountToTaxCode
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eServiceChargeRemoved
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eNoChangeGiven
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.ePlusTax
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eErrorCorrectItem
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eVoidTransaction
                    bPutInSpacer = True
                Case cTransItem.eLineTypes.eCovers
                    ' Covers and customer lines show only the description.
                    tmpqty = String.Empty
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = String.Empty
                Case cTransItem.eLineTypes.ePepperCustomer
                    tmpqty = String.Empty
                    tmpdesc = Mid$(sa(2), 6, 40)
                    tmpval = String.Empty
                ' Unknown lines and condiment markers fill nothing and leave bPutInSpacer False.
                ' The shared tail therefore still adds a sale row whose three cells are empty.
                Case cTransItem.eLineTypes.eUnknown
                    ' no op
                Case cTransItem.eLineTypes.eCondimentListMarker
                    ' no op
                Case Else
                    ' standard line
                    If objTI.HiddenOnJournal = False Then
                        ' A standard item line is shown only when it is not hidden on the journal.
                        ' The quantity is filled only when its column is not hidden; a hidden line
                        ' adds nothing.
                        If objTI.QuantityColoumHidden = False Then
                            tmpqty = Mid$(sa(2), 1, 5)
                        End If
                        tmpdesc = Mid$(sa(2), 6, 40)
                        tmpval = Mid$(sa(2), 46)
                    Else
                        'nothing added to stream as the line was hidden
                        bPutInSpacer = True
                    End If
            End Select
            ' bodge!
            ReDim ar(2)
            ' The cells come from whatever the switch left, trimmed. They are built even when the
            ' shared row is skipped.
            ar(0) = tmpqty.Trim
            ar(1) = tmpdesc.Trim
            ar(2) = tmpval.Trim
            ' The shared row is added only for cases that neither added their own rows nor
            ' suppressed output. Any correction status or refund type turns it red. The same col
            ' carries into the comp, refund and correction banners below, so those banners are red
            ' too whenever the row is.
            If bPutInSpacer = False Then
                ' OK, now check for drs
                col = Nothing
                If objTI.CorrectedStatus <> 0 Then
                    col = Color.Red
                End If
                If objTI.RefundType <> 0 Then
                    col = Color.Red
                End If
                AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                bPutInSpacer = False
                ' The EFT token goes in the middle cell of the current three-column layout, as a
                ' plNormal row in the default colour.
                If objTI.EFTToken.Length > 0 Then
                    ar(0) = String.Empty
                    ar(1) = objTI.EFTToken
                    ar(2) = String.Empty
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                End If
                ' A comp banner appears only for an uncorrected item that adds to the subtotal and
                ' has a positive CompCode. A found record gives "COMP " plus its description.
                ' "COMP " alone is not empty, so a found record with a blank description prints
                ' "^^ COMP  ^^". Only a missing record uses the "COMP n" offset fallback.
                If objTI.AddToSubTotal = True Then
                    If objTI.CorrectedStatus = 0 Then
                        If objTI.CompCode > 0 Then
                            objReasonRec = objReasonCodes.FindCache(cReasonCodes.eReasonCodes.eComp, objTI.CompCode)
                            If Not objReasonRec Is Nothing Then
                                tmpstring = "COMP " & objReasonRec.Description
                            Else
                                tmpstring = String.Empty
                            End If
                            If tmpstring.Length = 0 Then
                                tmpstring = "COMP " & CStr(objRec.ReportOffset)
                            End If
                            AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                            AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                            AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                            ReDim ar(2)
                            ar(0) = String.Empty
                            ar(1) = "^^ " & tmpstring & " ^^"
                            ar(2) = String.Empty
                            AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                        End If
                    End If
                End If
                ' A back-to-stock refund gets three carets on each side of the banner and a
                ' no-stock refund gets two, which tells the two kinds apart. Both banners are red,
                ' because a nonzero RefundType made col red above.
                If objTI.RefundType = cTransItem.eRefundType.eRefundBackToStock Then
                    ' add line
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    ReDim ar(2)
                    ar(0) = String.Empty
                    ar(1) = "^^^   REFUND   ^^^"
                    ar(2) = String.Empty
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                End If
                If objTI.RefundType = cTransItem.eRefundType.eRefundNoStock Then
                    ' add line
                    AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                    AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                    ReDim ar(2)
                    ar(0) = String.Empty
                    ar(1) = "^^   REFUND   ^^"
                    ar(2) = String.Empty
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                End If
                ' Each correction status adds its own centred banner. eNotCorrected adds nothing,
                ' and so does any value not listed here.
                Select Case objTI.CorrectedStatus
                    Case cTransItem.eCorrectionType.eNotCorrected
                        ' nowt
                    Case cTransItem.eCorrectionType.eClerkCorrected
                        ' add line
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                        ReDim ar(2)
                        ar(0) = String.Empty
                        ar(1) = "^^ CORRECTION ^^"
                        ar(2) = String.Empty
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    Case cTransItem.eCorrectionType.eClerkCorrectedAfterStore
                        ' add line
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                        ReDim ar(2)
                        ar(0) = String.Empty
                        ar(1) = "^^ CORRECTION AFTER STORE ^^"
                        ar(2) = String.Empty
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    Case cTransItem.eCorrectionType.eSystemCorrected
                        ' add line
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                        ReDim ar(2)
                        ar(0) = String.Empty
                        ar(1) = "^^ SYSTEM CORRECT ^^"
                        ar(2) = String.Empty
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                    Case cTransItem.eCorrectionType.eTransactionVoid
                        ' add line
                        AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iQtyWidth), StringAlignment.Near, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 2, New ReportViewCol(-1, CSng(iDescWidth), StringAlignment.Center, CSng(iFontSize), szFontName))
                        AddReportCol(objReady, objReportView, 3, New ReportViewCol(-1, CSng(iValWidth), StringAlignment.Far, CSng(iFontSize), szFontName))
                        ReDim ar(2)
                        ar(0) = String.Empty
                        ar(1) = "^^ TRANS VOID ^^"
                        ar(2) = String.Empty
                        AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Regular, col, enumPrinterLineTypes.plSale, True)
                End Select
            End If
            If bAddSOD = True Then
                ' This clerk block serves every case that set bAddSOD. It uses one centred
                ' full-width column and looks up the clerk with the same fallback as the final
                ' line. The clerk name is printed only when ClerkSoldItem is positive.
                AddReportCol(objReady, objReportView, 1, New ReportViewCol(-1, CSng(iReportWidth), StringAlignment.Center, CSng(iFontSize), szFontName))

                ReDim ar(0)
                clerkrec = objClerk.FindCache(objTI.ClerkSoldItem)
                If clerkrec Is Nothing Then
                    ' not found!
                    clerkrec = New cClerkRec
                    clerkrec.ClerkID = objTI.ClerkSoldItem
                    clerkrec.Description = "Clerk " & CStr(objTI.ClerkSoldItem)
                End If
                Dim szClerkID As String
                If clerkrec.EngineerClerk Then
                    szClerkID = "###"
                Else
                    szClerkID = clerkrec.ClerkID.ToString.PadLeft(3, "0"c)
                End If
                If objTI.ClerkSoldItem > 0 Then
                    ar(0) = clerkrec.Description
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                End If
                ' This ID puts "000000" in the transaction slot and appends IntData1. For example,
                ' terminal 3, clerk 12, location "0005" and IntData1 4 give
                ' "#003-012-000000-0005-4".
                ar(0) = "#" & objTI.EcrSoldItem.ToString.PadLeft(3, "0"c) & "-" & szClerkID & "-" & "000000" & "-" & szLocCode & "-" & CStr(objTI.IntData1)
                AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                ar(0) = objTI.DateSold & " " & objTI.TimeSold
                AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                ' The "Local Transaction" row is added only when LongData1 is positive.
                If objTI.LongData1 > 0 Then
                    ar(0) = "Local Transaction"
                    AddReportLine(objReady, objReportView, ar, szFontName, iFontSize, FontStyle.Bold, CType(Nothing, Color), enumPrinterLineTypes.plNormal, True)
                End If
                ' Clearing the request and setting bNextSpacer means every clerk block ends with a
                ' spacer row, even for clock-on and clock-off.
                bAddSOD = False
                bNextSpacer = True
            End If
            If bNextSpacer = True Then
                ' A spacer row has no cells (a Nothing array) and uses the plSpacer type. The flag
                ' is cleared after use.
                AddReportLine(objReady, objReportView, Nothing, szFontName, iFontSize, FontStyle.Regular, CType(Nothing, Color), enumPrinterLineTypes.plSpacer, True)
                bNextSpacer = False
            End If

        End If
        ' Returns the result holding every row added above. For a record that failed the
        ' field-count check, it holds nothing.
        Return objReady
    End Function
End Class
