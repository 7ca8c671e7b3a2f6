' Works out tax for a sale line's value and keeps the line's per-adjustment and per-media running
' totals, alongside plain sale, correction and pickup attributes. CalcTaxForValue either taxes at
' a single rate, taken from the item's tax code or a default, or walks the tax group links from
' the most specific level (PLU) down to system-wide, then sums the chosen taxes into one result.
' Adjustment totals live in m_CollAdjustMentKeys, keyed by the caller's key. The Add methods
' create or accumulate entries, RemoveAdjustment subtracts and drops emptied ones, and the count,
' consolidation and lookup members read only the uncorrected ones. AddAdjustMent,
' AddAdjustMentTotal, Add3rdPartyAdjustMent, RemoveAdjustment, UpdateAdjustMentTotal and AddMedia
' use their collection without creating it, so AdjustMentKeys/MediaKeys (or a lazy getter) must
' have run first.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System.Xml.XPath
Imports System.Collections
Imports System.Drawing.Imaging
Imports System.Web.HttpUtility
Imports System.Linq
Imports EposDatabase.C_EPOS
Partial Public Class cTransItem
    Implements ICloneable
    Implements IComparer


    ''' <summary>
    ''' Fills a cCalcTaxValueResult for dBaseValue. The simple system yields one tax entry;
    ''' otherwise a tax group's own collection or one default-rate entry is used. The closing loop
    ''' then sets m_dTotalTax and m_dTaxRateUsed from whichever collection was built. lSeatingArea
    ''' only matters on the group path; each rate calculation goes through
    ''' cTaxGroupsDetailRec.CalcTax with the rounding and shift arguments passed straight on.
    ''' </summary>
    Public Function CalcTaxForValue(ByVal dBaseValue As Double, ByVal bUseSimpleTaxSystem As Boolean, ByVal lSeatingArea As Long, ByVal bCalcOnAdjustedValue As Boolean, ByVal iDefaultTaxNo As Integer, ByVal bTaxRoundingOnEachPLU As Boolean, ByVal iTaxShiftNo As Integer) As cCalcTaxValueResult
        Dim objCalcTaxResult As New cCalcTaxValueResult
        If bUseSimpleTaxSystem = True Then
            'Use the Simple system
            Dim lTaxNo As Integer = TaxCode
            Dim objTaxRates As New cTaxRates
            ' A tax code below 1 on the item falls back to the default; if both are 0 or negative,
            ' no tax entry is added and the result's total stays 0.
            If lTaxNo < 1 Then lTaxNo = iDefaultTaxNo
            If lTaxNo > 0 Then
                'Get the tax rate
                Dim objTaxRatesRec As cTaxRatesRec = objTaxRates.FindCache(lTaxNo)
                If objTaxRatesRec IsNot Nothing Then
                    ' A detail record holding only the tax number is built so the rate, rounding
                    ' and shift logic in its CalcTax can be reused without a real tax group.
                    Dim objTaxDetailRec As New cTaxGroupsDetail.cTaxGroupsDetailRec
                    objTaxDetailRec.m_lTaxNo = lTaxNo
                    Dim objCalcTax As cTaxGroupsDetail.cTaxGroupsDetailRec.cCalcTaxResult = objTaxDetailRec.CalcTax(dBaseValue, bTaxRoundingOnEachPLU, iTaxShiftNo)
                    'Add the rate to the tax collection - this will be the tax level which we are going to be using as there is no group to take off for this item
                    Dim objTaxRec As New cTaxRatesRec
                    ' Entries are keyed by tax number, so the collection holds at most one entry
                    ' per tax; the base value is recorded both as the taxable subtotal and as the
                    ' base used, converted to Decimal.
                    objTaxRec.m_lTaxGroupUsed = 0 '0 Means no group
                    objTaxRec.Description = objTaxRatesRec.Description
                    objTaxRec.m_lTaxNo = objTaxRatesRec.m_lTaxNo
                    objTaxRec.m_dNonAddTaxableSubtotal = CDec(dBaseValue)
                    objTaxRec.m_dTotalNonAddOnTax = CDec(objCalcTax.m_dResult)
                    objTaxRec.m_dTaxRateUsed = CDec(objCalcTax.m_dTaxRateUsed)
                    objTaxRec.m_dBaseValueUsed = CDec(dBaseValue)
                    objTaxRec.m_eRoundMethod = objTaxRatesRec.m_eRoundMethod
                    objCalcTaxResult.m_objCollTaxes.AddItem(objTaxRec.m_lTaxNo.ToString, objTaxRec)
                End If
            End If

        Else
            'Here we use the individual Tax Groups and links to calc the tax
            Dim objTaxGrpLinks As New cTaxGroupLinks
            Dim objTaxGrpLinkRec As cTaxGroupLinksRec = Nothing
            Dim lSearch As cTaxGroupLinksRec.cTaxGroupLinksDetailRec = Nothing
            ' Search order, most specific first: the PLU itself, its sales group, its major group,
            ' its PLU tax code, then the single system-wide link (looked up with key 0).
            Dim enumPluLink() As cTaxGroupLinks.eLinkType = {cTaxGroupLinks.eLinkType.ePlu, _
                                                             cTaxGroupLinks.eLinkType.eSalesGroup, _
                                                             cTaxGroupLinks.eLinkType.eMajorGroup, _
                                                             cTaxGroupLinks.eLinkType.ePluTaxCode, _
                                                             cTaxGroupLinks.eLinkType.eSystem}
            'Find the links rec starting with PLU and working our way down
            For iPos As Integer = 0 To enumPluLink.Length - 1
                Dim eLinkType As cTaxGroupLinks.eLinkType = enumPluLink(iPos)
                objTaxGrpLinkRec = Nothing
                Select Case eLinkType
                    Case cTaxGroupLinks.eLinkType.ePlu
                        'On an event/parameter the plu is offset
                        objTaxGrpLinkRec = objTaxGrpLinks.FindCache(eLinkType, Offset)
                    Case cTaxGroupLinks.eLinkType.eSalesGroup
                        objTaxGrpLinkRec = objTaxGrpLinks.FindCache(eLinkType, SalesGroup)
                    Case cTaxGroupLinks.eLinkType.eMajorGroup
                        objTaxGrpLinkRec = objTaxGrpLinks.FindCache(eLinkType, MajorGroup)
                    Case cTaxGroupLinks.eLinkType.ePluTaxCode
                        objTaxGrpLinkRec = objTaxGrpLinks.FindCache(eLinkType, TaxCode)
                    Case cTaxGroupLinks.eLinkType.eSystem
                        objTaxGrpLinkRec = objTaxGrpLinks.FindCache(eLinkType, 0)
                End Select
                ' A link record that exists at a level but has no entry for this seating area does
                ' not end the search; the loop moves on to the next, less specific level. For
                ' example: there is no PLU link, the sales-group link lacks seating 3, and the
                ' major-group link has seating 3. The major group's tax group is then used.
                If objTaxGrpLinkRec IsNot Nothing Then
                    'See if has a link for this seating
                    lSearch = objTaxGrpLinkRec(lSeatingArea)
                    If lSearch IsNot Nothing Then
                        'Found one at the lowest level
                        Exit For
                    End If
                End If
            Next

            'See if have a tax group to use
            Dim objTaxGrpHdr As New cTaxGroupsHeader
            Dim objTaxGroupsHeaderRec As cTaxGroupsHeader.cTaxGroupsHeaderRec = Nothing
            Dim bCalcTaxGroup As Boolean = False
            ' If no level matched, or the matched tax group number is not in the header cache,
            ' bCalcTaxGroup stays False and the default-tax branch below runs instead.
            If lSearch IsNot Nothing Then
                objTaxGroupsHeaderRec = objTaxGrpHdr.FindCache(lSearch.m_lTaxGroup)
                If objTaxGroupsHeaderRec IsNot Nothing Then
                    bCalcTaxGroup = True
                End If
            End If
            If bCalcTaxGroup = True Then
                If objTaxGroupsHeaderRec IsNot Nothing Then
                    objCalcTaxResult.m_lTaxGroupUsed = objTaxGroupsHeaderRec.m_TaxGroupNo
                    ' The whole tax collection is replaced by the one the group header builds, and
                    ' the group number is recorded so callers can tell a group was applied.
                    objCalcTaxResult.m_objCollTaxes = objTaxGroupsHeaderRec.CalcTax(dBaseValue, bTaxRoundingOnEachPLU, iTaxShiftNo)
                End If
            Else
                'Use the Default Tax for the PLU - this should be the one assigned to the PLU as there is a PLU Master record for this
                If iDefaultTaxNo > 0 Then
                    Dim objTaxRates As New cTaxRates
                    Dim objTaxRatesRec As cTaxRatesRec = objTaxRates.FindCache(iDefaultTaxNo)
                    If objTaxRatesRec IsNot Nothing Then
                        Dim objTaxDetailRec As New cTaxGroupsDetail.cTaxGroupsDetailRec
                        objTaxDetailRec.m_lTaxNo = iDefaultTaxNo
                        Dim objCalcTax As cTaxGroupsDetail.cTaxGroupsDetailRec.cCalcTaxResult = objTaxDetailRec.CalcTax(dBaseValue, bTaxRoundingOnEachPLU, iTaxShiftNo)

                        'Add the rate to the tax collection
                        Dim objTaxRec As New cTaxRatesRec
                        objTaxRec.m_lTaxGroupUsed = 0 '0 Means no group
                        objTaxRec.m_lTaxNo = objTaxRatesRec.m_lTaxNo
                        objTaxRec.Description = objTaxRatesRec.Description
                        objTaxRec.m_dNonAddTaxableSubtotal = CDec(dBaseValue)
                        objTaxRec.m_dTotalNonAddOnTax = CDec(objCalcTax.m_dResult)
                        objTaxRec.m_dTaxRateUsed = CDec(objCalcTax.m_dTaxRateUsed)
                        objTaxRec.m_dBaseValueUsed = CDec(dBaseValue)
                        objTaxRec.m_eRoundMethod = objTaxRatesRec.m_eRoundMethod
                        objCalcTaxResult.m_objCollTaxes.AddItem(objTaxRec.m_lTaxNo.ToString, objTaxRec)
                    End If
                End If
            End If
        End If

        ' Sums every entry's tax into m_dTotalTax. m_dTaxRateUsed is overwritten by each entry
        ' with non-zero tax, so it ends as the rate of the last such entry in collection order,
        ' not a combined rate. For example, entries of 1.50 at 20 and 0 at 5 give a total of 1.50
        ' and a rate of 20.
        If objCalcTaxResult.m_objCollTaxes IsNot Nothing Then
            For Each objTax As cTaxRatesRec In objCalcTaxResult.m_objCollTaxes.Items
                objCalcTaxResult.m_dTotalTax += Convert.ToDouble(objTax.m_dTotalNonAddOnTax)
                If objTax.m_dTotalNonAddOnTax <> 0 Then
                    objCalcTaxResult.m_dTaxRateUsed = Convert.ToDouble(objTax.m_dTaxRateUsed)
                End If
            Next
        End If
        Return objCalcTaxResult
    End Function

    ''' <summary>
    ''' Text properties in this class return String.Empty rather than Nothing when unset, so callers
    ''' can Split or take Length without a null check.
    ''' </summary>
    Public Property DateSold() As String
        Get
            If m_DateSold Is Nothing Then
                Return String.Empty
            Else
                Return m_DateSold
            End If
        End Get
        Set(ByVal Value As String)
            m_DateSold = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses BusDateSold as month/day/year split on "/"; any other number of parts returns the
    ''' default DateTime value, not an error.
    ''' </summary>
    Public ReadOnly Property BusDate() As System.DateTime
        Get
            Dim dtBusDate As System.DateTime
            Dim Arr() As String = BusDateSold.Split("/"c)
            If Arr.Length = 3 Then
                Dim iMonth As Integer = cUtilities.StringToInt(Arr(0))
                Dim iDay As Integer = cUtilities.StringToInt(Arr(1))
                Dim iYear As Integer = cUtilities.StringToInt(Arr(2))

                dtBusDate = cUtilities.MakeDate(iMonth, iDay, iYear, 0, 0, 0)
            End If
            Return dtBusDate
        End Get
    End Property

    Public Property BusDateCorrected() As String
        Get
            If m_BusDateCorrected Is Nothing Then
                Return String.Empty
            Else
                Return m_BusDateCorrected
            End If
        End Get
        Set(ByVal Value As String)
            m_BusDateCorrected = Value
        End Set
    End Property

    Public Property PickUpFromBusDate() As String
        Get
            If m_szPickUpFromBusDate Is Nothing Then
                Return String.Empty
            Else
                Return m_szPickUpFromBusDate
            End If
        End Get
        Set(ByVal Value As String)
            m_szPickUpFromBusDate = Value
        End Set
    End Property

    ''' <summary>
    ''' BusDateSold is the text BusDate parses, so it must be stored with month first for BusDate to
    ''' come out right.
    ''' </summary>
    Public Property BusDateSold() As String
        Get
            If m_BusDateSold Is Nothing Then
                Return String.Empty
            Else
                Return m_BusDateSold
            End If
        End Get
        Set(ByVal Value As String)
            m_BusDateSold = Value
        End Set
    End Property

    ''' <summary>
    ''' Left-pads the time to four characters and reads the first two as the hour via Val, which
    ''' stops at the first non-digit. "930" becomes "0930" and gives 9; "14:05:00" gives 14; an
    ''' unset time becomes "0000" and gives 0.
    ''' </summary>
    Public ReadOnly Property HourSold() As Integer
        Get
            Dim Temp As String = TimeSold
            If Temp.Length < 4 Then
                Temp = Temp.PadLeft(4, "0"c)
            End If
            Return CInt(Val(Mid(Temp, 1, 2)))
        End Get
    End Property

    ''' <summary>
    ''' Builds a DateTime from TimeSold split on ":" (hour, minute, second) and DateSold split on
    ''' "/" (month, day, year). Parts that are missing or beyond the third are ignored, so a missing
    ''' part stays 0. "14:05" gives 14:05:00.
    ''' </summary>
    Public ReadOnly Property DateTimeSold() As DateTime
        Get
            Dim TimeSoldString As String = TimeSold
            If TimeSoldString.Length < 4 Then
                TimeSoldString.PadLeft(4, "0"c)
            End If


            Dim iHour As Integer
            Dim iMin As Integer
            Dim iSec As Integer
            Dim Arr() As String
            Dim iNum As Integer
            Dim iDay As Integer
            Dim iMonth As Integer
            Dim iYear As Integer

            'Time will be HH:MM:SS
            Arr = TimeSold.Split(":"c)
            ' A part that makes CInt throw, such as a number too large for Integer, is skipped by
            ' the empty Catch, leaving that field at 0 rather than failing the whole property.
            For iCount As Integer = 0 To Arr.Length - 1
                Try
                    iNum = CInt(Val(Arr(iCount)))
                    Select Case iCount
                        Case 0
                            iHour = iNum
                        Case 1
                            iMin = iNum
                        Case 2
                            iSec = iNum
                    End Select
                Catch ex As Exception
                End Try
            Next

            'Date will be DD/MM/YYYY or MM/DD/YYYY
            Arr = DateSold.Split("/"c)
            ' The first date part is always taken as the month, whichever order the comment above
            ' allows, so day-first text swaps day and month.
            For iCount As Integer = 0 To Arr.Length - 1
                Try
                    iNum = CInt(Val(Arr(iCount)))
                    Select Case iCount
                        Case 0
                            iMonth = iNum
                        Case 1
                            iDay = iNum
                        Case 2
                            iYear = iNum
                    End Select
                Catch ex As Exception
                End Try
            Next
            Return cUtilities.MakeDate(iMonth, iDay, iYear, iHour, iMin, iSec)
        End Get
    End Property

    Public Property TimeComped() As String
        Get
            If m_TimeComped Is Nothing Then
                Return String.Empty
            Else
                Return m_TimeComped
            End If
        End Get
        Set(ByVal Value As String)
            m_TimeComped = Value
        End Set
    End Property

    Public Property TimeCorrected() As String
        Get
            If m_TimeCorrected Is Nothing Then
                Return String.Empty
            Else
                Return m_TimeCorrected
            End If
        End Get
        Set(ByVal Value As String)
            m_TimeCorrected = Value
        End Set
    End Property

    Public Property PickUpFromTime() As String
        Get
            If m_szPickUpFromTime Is Nothing Then
                Return String.Empty
            Else
                Return m_szPickUpFromTime
            End If
        End Get
        Set(ByVal Value As String)
            m_szPickUpFromTime = Value
        End Set
    End Property
    Public Property TimeSold() As String
        Get
            If m_TimeSold Is Nothing Then
                Return String.Empty
            Else
                Return m_TimeSold
            End If
        End Get
        Set(ByVal Value As String)
            m_TimeSold = Value
        End Set
    End Property
    Public Property PriceLevel() As Long
        Get
            Return m_lPriceLevel
        End Get
        Set(ByVal Value As Long)
            m_lPriceLevel = Value
        End Set
    End Property
    Public Property SecurityOverrideClerkID() As Long
        Get
            Return m_lSecurityOverrideClerkID
        End Get
        Set(ByVal Value As Long)
            m_lSecurityOverrideClerkID = Value
        End Set
    End Property
    Public Property PickUpFromClerk() As Long
        Get
            Return m_lPickUpFromClerk
        End Get
        Set(ByVal Value As Long)
            m_lPickUpFromClerk = Value
        End Set
    End Property
    Public Property ClerkSoldItem() As Long
        Get
            Return m_lClerkIDSoldItem
        End Get
        Set(ByVal Value As Long)
            m_lClerkIDSoldItem = Value
        End Set
    End Property
    Public Property CorrectedInPayment() As Boolean
        Get
            Return m_bCorrectedInPayment
        End Get
        Set(ByVal Value As Boolean)
            m_bCorrectedInPayment = Value
        End Set
    End Property
    Public Property ClerkCorrectedItem() As Long
        Get
            Return m_lClerkCorrectedItem
        End Get
        Set(ByVal Value As Long)
            m_lClerkCorrectedItem = Value
        End Set
    End Property

    Public Property ClerkCompedItem() As Long
        Get
            Return m_lClerkCompedItem
        End Get
        Set(ByVal Value As Long)
            m_lClerkCompedItem = Value
        End Set
    End Property

    Public Property ClerkCompedOverrideItem() As Long
        Get
            Return m_lClerkCompedOverrideItem
        End Get
        Set(ByVal Value As Long)
            m_lClerkCompedOverrideItem = Value
        End Set
    End Property
    Public Property CookingTimeMins() As Double
        Get
            Return m_dCookingTimeMins
        End Get
        Set(ByVal Value As Double)
            m_dCookingTimeMins = Value
        End Set
    End Property
    Public Property EcrSoldItem() As Integer
        Get
            Return m_iSoldAtECR
        End Get
        Set(ByVal Value As Integer)
            m_iSoldAtECR = Value
        End Set
    End Property
    Public Property PickupFromECR() As Integer
        Get
            Return m_iPickupFromECR
        End Get
        Set(ByVal Value As Integer)
            m_iPickupFromECR = Value
        End Set
    End Property
    Public Property EcrCorrectedItem() As Integer
        Get
            Return m_iEcrCorrectedItem
        End Get
        Set(ByVal Value As Integer)
            m_iEcrCorrectedItem = Value
        End Set
    End Property
    Public Property CoversFactor() As Double
        Get
            Return m_dCoversFactor
        End Get
        Set(ByVal Value As Double)
            m_dCoversFactor = Value
        End Set
    End Property
    Public Property EcrLocationSoldAt() As Integer
        Get
            Return m_iEcrLocationSoldAt
        End Get
        Set(ByVal Value As Integer)
            m_iEcrLocationSoldAt = Value
        End Set
    End Property
    ''' <summary>
    ''' Counts uncorrected adjustment entries, not quantities, so two uncorrected entries give 2
    ''' whatever their quantities. Reading it creates an empty collection if none exists yet.
    ''' </summary>
    Public ReadOnly Property AdjustedTimes() As Integer
        Get

            'Need to check how many are uncorrected
            If m_CollAdjustMentKeys Is Nothing Then
                m_CollAdjustMentKeys = New cCollection
            End If
            Dim iPos As Integer = 0
            For Each TotalRec As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                If TotalRec.bCorrected = False Then
                    iPos += 1
                End If
            Next
            Return iPos
        End Get

    End Property
    ''' <summary>
    ''' Subtracts dDeduct from the value of the entry under szKey and logs the new value. The entry
    ''' is kept even when it reaches 0, and the result is not passed through FormatDouble. A missing
    ''' key is logged; a missing collection returns silently without logging.
    ''' </summary>
    Public Sub DeductAdjustmentPluTotal(ByVal szAppPath As String, ByVal eLog As cLog.eLogType, ByVal szKey As String, ByVal dDeduct As Double)
        If m_CollAdjustMentKeys Is Nothing = False Then
            Dim TotalRec As cAdjustmentTotal = CType(m_CollAdjustMentKeys(szKey), cAdjustmentTotal)
            If TotalRec Is Nothing = False Then
                TotalRec.dValue -= dDeduct
                cLog.Log(szAppPath, eLog, "In DeductAdjustmentPluTotal New Val: " & TotalRec.dValue & " Deduct: " & dDeduct & " Key: " & szKey)
            Else
                cLog.Log(szAppPath, eLog, "In DeductAdjustmentPluTotal No Total")
            End If
        End If
    End Sub
    ''' <summary>
    ''' True when the uncorrected entries' iUseItemQty sum reaches the line's quantity. Both sides
    ''' are negated for refunds, so refund quantities and use quantities, when negative, compare as
    ''' positive. For example, a non-refunded quantity of 3 with use quantities 1 and 1 gives 2
    ''' &gt;= 3, False. A refunded quantity of -2 with use quantities -1 and -1 gives 2 &gt;= 2,
    ''' True.
    ''' </summary>
    Public ReadOnly Property ItemHasBeenAdjusted() As Boolean
        Get
            If m_CollAdjustMentKeys Is Nothing Then
                m_CollAdjustMentKeys = New cCollection
            End If
            'Need to check how many are uncorrected
            Dim iUseItems As Integer = 0
            Dim iQty As Integer = Quantity
            If Refunded = True Then
                iQty *= -1
            End If
            'Need to update this as we might have been able to adjust the item on a SCOT/SOT/SOTW
            For Each TotalRec As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                If TotalRec.bCorrected = False Then
                    iUseItems += TotalRec.iUseItemQty
                End If
            Next
            'if the total uncorrected qty cannot equal the QTY on the item then
            'then this item cannot be adjusted as all the qty has been adjusted
            If Refunded = True Then
                iUseItems *= -1
            End If
            ' With no uncorrected entries the sum is 0, so a non-refunded line with quantity 0 or
            ' less already counts as fully adjusted.
            If iUseItems >= iQty Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns the live adjustment collection, creating it on first use; callers that change it
    ''' change this item's totals directly.
    ''' </summary>
    Public Function AdjustMentKeys() As cCollection
        If m_CollAdjustMentKeys Is Nothing Then
            m_CollAdjustMentKeys = New cCollection
        End If
        Return m_CollAdjustMentKeys
    End Function
    ''' <summary>
    ''' Returns the live media collection, creating it on first use; AddMedia relies on this having
    ''' run.
    ''' </summary>
    Public Function MediaKeys() As cCollection
        If m_CollMediaKeys Is Nothing Then
            m_CollMediaKeys = New cCollection
        End If
        Return m_CollMediaKeys
    End Function
    ''' <summary>
    ''' Used in create a raised total for each adjustment type using the adjustment no as the key
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ConsolidatedAdjustMentKeys() As SortedList
        ' Groups entries by adjustment number, service-charge flag, corrected flag and ignore-tax
        ' flag, building new records so the stored totals are untouched. The number is zero-padded
        ' to six digits so the SortedList's string order follows numeric order up to six digits.
        ' Adjustment 42, not a service charge, uncorrected, taxed gives
        ' "000042:False:False:False".
        Dim CollItems As New SortedList
        Dim TotalRecEx, TotalRec As cAdjustmentTotal
        Dim szKey As String
        If m_CollAdjustMentKeys Is Nothing = False Then
            For Each TotalRec In m_CollAdjustMentKeys.Items
                If TotalRec Is Nothing = False Then
                    szKey = TotalRec.lAdjustMentNo.ToString.PadLeft(6, "0"c) & ":" & TotalRec.bServiceCharge & ":" & TotalRec.bCorrected & ":" & TotalRec.bIgnoreTax
                    If CollItems.ContainsKey(szKey) Then
                        TotalRecEx = CType(CollItems.Item(szKey), cAdjustmentTotal)
                    Else
                        TotalRecEx = New cAdjustmentTotal
                        TotalRecEx.lAdjustMentNo = TotalRec.lAdjustMentNo
                        TotalRecEx.lPluNo = TotalRec.lPluNo
                        TotalRecEx.bServiceCharge = TotalRec.bServiceCharge
                        TotalRecEx.bCorrected = TotalRec.bCorrected
                        TotalRecEx.bIgnoreTax = TotalRec.bIgnoreTax
                        CollItems.Add(szKey, TotalRecEx)
                    End If
                    ' Only value, points and quantity are merged; other fields such as
                    ' iUseItemQty, dExtraCharge and dValueAtTimeOfAdjustment are left at their
                    ' defaults on the merged record.
                    TotalRecEx.dValue = cUtilities.FormatDouble(TotalRec.dValue + TotalRecEx.dValue)
                    TotalRecEx.dPoints = cUtilities.FormatDouble(TotalRec.dPoints + TotalRecEx.dPoints)
                    TotalRecEx.iQty += TotalRec.iQty
                End If
            Next
        End If
        Return CollItems
    End Function
    Public Function ConsolidatedAdjustMentKeys2() As SortedList
        Dim CollItems As New SortedList
        Dim TotalRecEx, TotalRec As cAdjustmentTotal
        Dim szKey As String
        If m_CollAdjustMentKeys Is Nothing = False Then
            For Each TotalRec In m_CollAdjustMentKeys.Items
                If TotalRec Is Nothing = False Then
                    ' Same grouping as ConsolidatedAdjustMentKeys, with each record's own szKey
                    ' appended. Entries are then merged only when that key also matches, and the
                    ' key is copied onto the merged record.
                    szKey = TotalRec.lAdjustMentNo.ToString.PadLeft(6, "0"c) & ":" & TotalRec.bServiceCharge & ":" & TotalRec.bCorrected & ":" & TotalRec.bIgnoreTax & ":" & TotalRec.szKey
                    If CollItems.ContainsKey(szKey) Then
                        TotalRecEx = CType(CollItems.Item(szKey), cAdjustmentTotal)
                    Else
                        TotalRecEx = New cAdjustmentTotal
                        TotalRecEx.lAdjustMentNo = TotalRec.lAdjustMentNo
                        TotalRecEx.lPluNo = TotalRec.lPluNo
                        TotalRecEx.bServiceCharge = TotalRec.bServiceCharge
                        TotalRecEx.bCorrected = TotalRec.bCorrected
                        TotalRecEx.bIgnoreTax = TotalRec.bIgnoreTax
                        TotalRecEx.szKey = TotalRec.szKey
                        CollItems.Add(szKey, TotalRecEx)
                    End If
                    TotalRecEx.dValue = cUtilities.FormatDouble(TotalRec.dValue + TotalRecEx.dValue)
                    TotalRecEx.dPoints = cUtilities.FormatDouble(TotalRec.dPoints + TotalRecEx.dPoints)
                    TotalRecEx.iQty += TotalRec.iQty
                End If
            Next
        End If
        Return CollItems
    End Function

    ''' <summary>
    ''' Same count as AdjustedTimes, but returns 0 without creating the collection when it does not
    ''' exist.
    ''' </summary>
    Public ReadOnly Property AdjustMentCount() As Integer
        Get
            Dim iPos As Integer = 0
            If m_CollAdjustMentKeys Is Nothing = False Then
                'Return just the NOT corrected ones
                For Each TotalRec As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                    If TotalRec.bCorrected = False Then
                        iPos += 1
                    End If
                Next
            End If
            Return iPos
        End Get
    End Property

    ''' <summary>
    ''' Scans for the first uncorrected entry whose own szKey field equals szKey. It compares the
    ''' record's field, not the collection key, and returns Nothing when there is no match or no
    ''' collection.
    ''' </summary>
    Public Function HasAdjustment(ByVal szKey As String) As cAdjustmentTotal
        If m_CollAdjustMentKeys Is Nothing = False Then
            For Each TotalRec As cAdjustmentTotal In m_CollAdjustMentKeys.Items
                If TotalRec.bCorrected = False Then
                    If TotalRec.szKey = szKey Then
                        Return TotalRec
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    Public Property CorrectedStatus() As eCorrectionType
        Get
            Return m_eErrorCorrectType
        End Get
        Set(ByVal Value As eCorrectionType)
            If m_eErrorCorrectType <> Value Then
                m_eErrorCorrectType = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Both refund kinds count as refunded; eNotRefunded and any other value give False.
    ''' ItemHasBeenAdjusted uses this to flip quantity signs.
    ''' </summary>
    Public ReadOnly Property Refunded() As Boolean
        Get
            Select Case m_eRefundType
                Case eRefundType.eNotRefunded
                    Return False
                Case eRefundType.eRefundBackToStock
                    Return True
                Case eRefundType.eRefundNoStock
                    Return True
            End Select
            Return False
        End Get
    End Property

    Public Property RefundType() As eRefundType
        Get
            Return m_eRefundType
        End Get
        Set(ByVal Value As eRefundType)
            m_eRefundType = Value
        End Set
    End Property
    ''' <summary>
    ''' Reverses an AddAdjustMent call made with the same cAddAdjustmentTotal. The entry is removed
    ''' once value, quantity and points are all 0; leftover iUseItemQty or extra charge does not
    ''' keep it. For example, value -1.00, quantity 1 and points 0, minus -1.00 and 1, leaves zeros
    ''' and the key is removed. An unknown key changes nothing.
    ''' </summary>
    Public Sub RemoveAdjustment(ByVal szKey As String, ByVal objAddTotal As cAddAdjustmentTotal)

        Dim eType As eLineTypes = LineType
        Dim eCorrectedStatus As eCorrectionType = CorrectedStatus
        If m_CollAdjustMentKeys.Contains(szKey) Then
            Dim TotalRec As cAdjustmentTotal = CType(m_CollAdjustMentKeys.Item(szKey), cAdjustmentTotal)
            TotalRec.iUseItemQty -= objAddTotal.m_iUseItemQty
            TotalRec.iQty -= objAddTotal.m_iQty
            TotalRec.dValue = FormatDouble(TotalRec.dValue - objAddTotal.m_dValue)
            TotalRec.dValueAtTimeOfAdjustment = FormatDouble(TotalRec.dValueAtTimeOfAdjustment - objAddTotal.m_dValueAtTimeOfAdjustment)
            TotalRec.dPoints -= objAddTotal.m_dPoints
            TotalRec.dExtraCharge = FormatDouble(TotalRec.dExtraCharge - objAddTotal.m_dExtraCharge)
            If TotalRec.dValue = 0 AndAlso TotalRec.iQty = 0 AndAlso TotalRec.dPoints = 0 Then
                m_CollAdjustMentKeys.Remove(szKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accumulates the value paid by one media line against this item. Non-media lines and Nothing
    ''' are ignored. The first call for a media line key records its voucher system and code; later
    ''' calls only add to the value.
    ''' </summary>
    Public Sub AddMedia(ByVal objMediaItem As cTransItem, ByVal dValue As Double)
        If objMediaItem Is Nothing = False Then
            If objMediaItem.LineType = eLineTypes.eMedia Then
                Dim TotalRec As cMediaTotal
                Dim eType As eLineTypes = LineType
                Dim eCorrectedStatus As eCorrectionType = CorrectedStatus
                Dim szKey As String = objMediaItem.Key
                If m_CollMediaKeys.Contains(szKey) Then
                    TotalRec = CType(m_CollMediaKeys.Item(szKey), cMediaTotal)
                Else
                    TotalRec = New cMediaTotal
                    TotalRec.m_szMediaLineKey = objMediaItem.Key
                    TotalRec.m_iVoucherSystem = objMediaItem.VoucherSystem
                    TotalRec.m_szVoucherCode = objMediaItem.VoucherCodeUsed
                    m_CollMediaKeys.AddItem(szKey, TotalRec)
                End If
                TotalRec.m_dValue += dValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds dValue to an existing entry's value only, returning False and changing nothing when the
    ''' key is absent; it never creates an entry.
    ''' </summary>
    Public Function UpdateAdjustMentTotal(ByVal szKey As String, ByVal dValue As Decimal) As Boolean
        If m_CollAdjustMentKeys.Contains(szKey) Then
            Dim TotalRec As cAdjustmentTotal = CType(m_CollAdjustMentKeys.Item(szKey), cAdjustmentTotal)
            TotalRec.dValue = FormatDouble(TotalRec.dValue + CDbl(dValue))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' On the first call for szKey, creates the entry, taking its descriptive fields from
    ''' objAdjustment and its reward fields from objAddTotal. Every call, including the first, then
    ''' adds objAddTotal's amounts. Later calls do not refresh the descriptive or reward fields.
    ''' </summary>
    Public Sub AddAdjustMent(ByVal objAdjustment As cAdjustmentsItem, ByVal szKey As String, ByVal objAddTotal As cAddAdjustmentTotal)
        Dim eType As eLineTypes = LineType
        Dim eCorrectedStatus As eCorrectionType = CorrectedStatus
        Dim TotalRec As cAdjustmentTotal
        If m_CollAdjustMentKeys.Contains(szKey) Then
            TotalRec = CType(m_CollAdjustMentKeys.Item(szKey), cAdjustmentTotal)
            If TotalRec.lPluNo <> Offset Then
                'This should never happen so take out
            End If
        Else
            TotalRec = New cAdjustmentTotal
            TotalRec.dValue = 0
            TotalRec.bServiceCharge = objAdjustment.m_bServiceCharge
            TotalRec.dExtraCharge = 0
            TotalRec.szKey = szKey
            TotalRec.lPluNo = Offset
            TotalRec.iQty = 0
            TotalRec.iUseItemQty = 0
            TotalRec.lAdjustMentNo = objAdjustment.m_lAdjustMentNo
            TotalRec.lPriority = objAdjustment.m_lPriority
            TotalRec.dValueAtTimeOfAdjustment = 0 'This value cannot be used to calc the point total though as we are working with the basevalue
            TotalRec.bIgnoreTax = objAdjustment.IgnoreInTaxCalculations
            TotalRec.dPoints = 0
            ' lLineKey is the first eight bytes of a new GUID read as Int64, giving each new entry
            ' its own identifier.
            TotalRec.lLineKey = BitConverter.ToInt64(System.Guid.NewGuid.ToByteArray, 0)
            TotalRec.eRewardMethod = objAddTotal.m_eRewardMethod
            TotalRec.eVoucherSystem = objAddTotal.m_eVoucherSystem
            TotalRec.eRewardType = objAddTotal.m_eRewardType
            TotalRec.dRewardValue = objAddTotal.m_dAdjustmentRewardValue
            m_CollAdjustMentKeys.AddItem(szKey, TotalRec)
        End If

        'Update the totals
        TotalRec.iUseItemQty += objAddTotal.m_iUseItemQty
        TotalRec.iQty += objAddTotal.m_iQty
        TotalRec.dValue = FormatDouble(TotalRec.dValue + objAddTotal.m_dValue)
        TotalRec.dValueAtTimeOfAdjustment = FormatDouble(TotalRec.dValueAtTimeOfAdjustment + objAddTotal.m_dValueAtTimeOfAdjustment)
        TotalRec.dPoints += objAddTotal.m_dPoints
        TotalRec.dExtraCharge = FormatDouble(TotalRec.dExtraCharge + objAddTotal.m_dExtraCharge)
    End Sub

    ''' <summary>
    ''' An existing key gets only dValue added, with no rounding. An absent key stores the passed
    ''' record itself, so later changes through either reference affect the same object.
    ''' </summary>
    Public Sub AddAdjustMentTotal(ByVal szKey As String, ByVal objAddTotal As cAdjustmentTotal)
        Dim eType As eLineTypes = LineType
        Dim eCorrectedStatus As eCorrectionType = CorrectedStatus
        If m_CollAdjustMentKeys.Contains(szKey) Then
            Dim TotalRec As cAdjustmentTotal = CType(m_CollAdjustMentKeys.Item(szKey), cAdjustmentTotal)
            Dim lPluNo As Long = TotalRec.lPluNo
            Dim thisOffset As Long = Offset
            TotalRec.dValue += objAddTotal.dValue
        Else
            m_CollAdjustMentKeys.AddItem(szKey, objAddTotal)
        End If
    End Sub
    ''' <summary>
    ''' objPluItem is read on the first line, so it must not be Nothing despite the checks further
    ''' down. Each call adds the item's current AdjustedValue(True) to dValueAtTimeOfAdjustment,
    ''' along with the given quantity, use quantity and value. New entries get priority 0 and no
    ''' reward fields.
    ''' </summary>
    Public Sub Add3rdPartyAdjustMent(ByVal szKey As String, ByVal iQty As Integer, ByVal dValue As Double, ByVal iUseItemQty As Integer, ByVal bIgnoreInTaxCalculations As Boolean, ByVal objPluItem As cTransItem, ByVal lAdjustmentNo As Long, ByVal lEcrLocation As Long, ByVal bIsServiceCharge As Boolean)
        Dim objAdjustTotal As cAdjustmentTotal
        Dim dAdjustedvalue As Double = CDbl(objPluItem.AdjustedValue(True))
        If m_CollAdjustMentKeys.Contains(szKey) Then
            objAdjustTotal = CType(m_CollAdjustMentKeys.Item(szKey), cAdjustmentTotal)
            If objPluItem Is Nothing = False Then
                If objAdjustTotal.lPluNo <> objPluItem.Offset Then
                    'This should never happen so take out
                End If
            End If
        Else
            objAdjustTotal = New cAdjustmentTotal
            objAdjustTotal.dValue = 0
            objAdjustTotal.szKey = szKey
            objAdjustTotal.iQty = 0
            objAdjustTotal.iUseItemQty = 0
            If objPluItem Is Nothing = False Then
                objAdjustTotal.lPluNo = objPluItem.Offset
            End If
            objAdjustTotal.lAdjustMentNo = lAdjustmentNo
            objAdjustTotal.lPriority = 0
            objAdjustTotal.dValueAtTimeOfAdjustment = 0 'This value cannot be used to calc the point total though as we are working with the basevalue
            objAdjustTotal.lLineKey = BitConverter.ToInt64(System.Guid.NewGuid.ToByteArray, 0)
            objAdjustTotal.bIgnoreTax = bIgnoreInTaxCalculations
            objAdjustTotal.lEcrLocation = lEcrLocation
            objAdjustTotal.bServiceCharge = bIsServiceCharge
            m_CollAdjustMentKeys.AddItem(szKey, objAdjustTotal)
        End If
        objAdjustTotal.iUseItemQty += iUseItemQty
        objAdjustTotal.iQty += iQty
        objAdjustTotal.dValue = FormatDouble(objAdjustTotal.dValue + dValue)
        objAdjustTotal.dValueAtTimeOfAdjustment = FormatDouble(objAdjustTotal.dValueAtTimeOfAdjustment + dAdjustedvalue)
    End Sub

    ''' <summary>
    ''' CalcTaxForValue uses this as the lookup key at the major-group level of the tax link search.
    ''' </summary>
    Public Property MajorGroup() As Integer
        Get
            Return m_lMajorGroup
        End Get
        Set(ByVal Value As Integer)
            m_lMajorGroup = Value
        End Set
    End Property
    Public Property DrawerFired() As Boolean
        Get
            Return m_bDrawerFired
        End Get
        Set(ByVal Value As Boolean)
            m_bDrawerFired = Value
        End Set
    End Property
    Public Property OpensDrawer() As Integer
        Get
            Return m_iOpensDrawer
        End Get
        Set(ByVal Value As Integer)
            m_iOpensDrawer = Value
        End Set
    End Property
    Public Property PrePay() As Boolean
        Get
            Return m_bPrePay
        End Get
        Set(ByVal Value As Boolean)
            m_bPrePay = Value
        End Set
    End Property
    ''' <summary>
    ''' Like the other text properties here, an unset value reads back as String.Empty.
    ''' </summary>
    Public Property FishBowlRedeptionID() As String
        Get
            If m_szFishBowlRedeptionID Is Nothing Then
                Return String.Empty
            Else
                Return m_szFishBowlRedeptionID
            End If
        End Get
        Set(ByVal Value As String)
            m_szFishBowlRedeptionID = Value
        End Set
    End Property
    Public Property FishBowlDiscountID() As Long
        Get
            Return m_lFishBowlDiscountID
        End Get
        Set(ByVal Value As Long)
            m_lFishBowlDiscountID = Value
        End Set
    End Property
    Public Property FishBowlPromoID() As Long
        Get
            Return m_lFishBowlPromoID
        End Get
        Set(ByVal Value As Long)
            m_lFishBowlPromoID = Value
        End Set
    End Property
    Public Property LongData1() As Long
        Get
            Return m_lLongData1
        End Get
        Set(ByVal Value As Long)
            m_lLongData1 = Value
        End Set
    End Property
    Public Property DecimalData1() As Decimal
        Get
            Return m_dDecimalData1
        End Get
        Set(ByVal Value As Decimal)
            m_dDecimalData1 = Value
        End Set
    End Property
    Public Property IntData1() As Integer
        Get
            Return m_iIntData1
        End Get
        Set(ByVal Value As Integer)
            m_iIntData1 = Value
        End Set
    End Property
    Public Property UserID() As String
        Get
            If m_szUserID Is Nothing Then
                Return String.Empty
            Else
                Return m_szUserID
            End If
        End Get
        Set(ByVal Value As String)
            m_szUserID = Value
        End Set
    End Property
    Public Property WalletId() As String
        Get
            If m_szWalletId Is Nothing Then
                Return String.Empty
            Else
                Return m_szWalletId
            End If
        End Get
        Set(ByVal Value As String)
            m_szWalletId = Value
        End Set
    End Property
    Public Property TabID() As String
        Get
            If m_szTabID Is Nothing Then
                Return String.Empty
            Else
                Return m_szTabID
            End If
        End Get
        Set(ByVal Value As String)
            m_szTabID = Value
        End Set
    End Property
    Public Property StringData1() As String
        Get
            If m_szStringData1 Is Nothing Then
                Return String.Empty
            Else
                Return m_szStringData1
            End If
        End Get
        Set(ByVal Value As String)
            m_szStringData1 = Value
        End Set
    End Property
    Public Property PrintText1() As String
        Get
            If m_szPrintText1 Is Nothing Then
                Return String.Empty
            Else
                Return m_szPrintText1
            End If
        End Get
        Set(ByVal Value As String)
            m_szPrintText1 = Value
        End Set
    End Property
    Public Property PrintText2() As String
        Get
            If m_szPrintText2 Is Nothing Then
                Return String.Empty
            Else
                Return m_szPrintText2
            End If
        End Get
        Set(ByVal Value As String)
            m_szPrintText2 = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored and returned as plain text; nothing in this class parses it.
    ''' </summary>
    Public Property EmployeeSpendLimits() As String
        Get
            If m_szEmployeeSpendLimits Is Nothing Then
                Return String.Empty
            Else
                Return m_szEmployeeSpendLimits
            End If
        End Get
        Set(ByVal Value As String)
            m_szEmployeeSpendLimits = Value
        End Set
    End Property
    Public Property DirectDiscount() As Boolean
        Get
            Return m_bDirectDiscount
        End Get
        Set(ByVal Value As Boolean)
            m_bDirectDiscount = Value
        End Set
    End Property

End Class
