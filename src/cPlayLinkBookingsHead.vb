''' <summary>
''' Describes the booking-header table to the recordset base, works out which time slots of an area
''' can still take a booking on a given business date, and carries a plain record type that moves
''' one booking header between a database row and two delimited text formats. Column and index
''' metadata is built once by the first constructor call and kept in shared collections that every
''' instance returns through the overridden info properties. AvailableSlots runs on an instance
''' because it opens, walks and closes that instance's own recordset. Each writer and reader pair in
''' the record type must agree on field order, so changing one side of a pair means changing the
''' other.
''' </summary>
Public Class cPlayLinkBookingsHead
    Inherits cRecordset
    ''' <summary>
    ''' Shared by all instances and filled once in the constructor; the names added here are the
    ''' column names that every Fields and value lookup in this file relies on.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Holds the single BookingRef index built in the constructor.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Returns the shared index list, so every instance hands the base class the same object.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides Sub UpdateCache()
    End Sub

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Every instance sets its own table name, but the shared field and index lists are built only
    ''' while they are still Nothing, so the first instance does the work and later ones reuse it.
    ''' </summary>
    Public Sub New()
        Me.TableName = "PlayLinkBookingsHead"
        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            ' ID is the key column; InitFromDataBase reads it back but UpdateRecordSet never
            ' writes it.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("BookingRef", cFieldInfo.enumdbFieldType.NumericField, 0, 12, True, "")
            AddField("CustomerID", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("Title", cFieldInfo.enumdbFieldType.nVarCharField, 0, 10, False, "")
            AddField("Forename", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("Surname", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("Phone", cFieldInfo.enumdbFieldType.nVarCharField, 0, 16, False, "")
            AddField("Address1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "")
            AddField("Address2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "")
            AddField("Address3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "")
            AddField("Address4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "")
            AddField("Postcode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 15, False, "")
            AddField("Contact", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            ' ArriveTime carries the time of day that AvailableSlots uses to place a booking in a
            ' slot, while BusDate is the business date it uses to select bookings.
            AddField("ArriveTime", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, "")
            AddField("Duration", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("StartTimeBand", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("BusDate", cFieldInfo.enumdbFieldType.SmallDateTime, 0, 10, False, "")
            AddField("Status", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("BookingArea", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("ClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("TotalUnits", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("BookingMadeOn", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, "")
            AddField("DepositDue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("DepositPaid", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("TotalCost", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("LocalTrans", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
        End If
        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            ' Index 1 covers BookingRef alone, the column that NextBookingRef takes its maximum
            ' of.
            Dim szFields() As String = {"BookingRef"}
            Me.AddIndex(1, szFields, False)
        End If
    End Sub
    ''' <summary>
    ''' Returns the highest BookingRef plus one, read through a fresh instance so no caller's
    ''' recordset is moved; a maximum of 1041 gives 1042. A negative result from MaxNo is returned
    ''' unchanged rather than incremented, and CInt throws if the maximum exceeds the Integer range
    ''' even though the return type is Long.
    ''' </summary>
    Public Shared Function NextBookingRef() As Long
        Dim dbRec As New cPlayLinkBookingsHead

        Dim MaxID As Integer = CInt(dbRec.MaxNo("BookingRef", ""))
        If (MaxID >= 0) Then MaxID += 1
        NextBookingRef = MaxID
    End Function

    ''' <summary>
    ''' Returns the slots at which a new booking of the area's play length could start on
    ''' dtBookingDate without any covered band reaching the area's per-slot booking limit. It builds
    ''' a per-band tally, fills it from the day's bookings, then tests each candidate start against
    ''' it. A non-positive iArea returns an empty list without touching the database. The start test
    ''' looks only at the booking count per band, not at units or capacity.
    ''' </summary>
    Public Function AvailableSlots(ByVal dtBookingDate As Date, ByVal iArea As Integer, ByVal iQty As Integer) As ArrayList

        ' Keyed by band number; both passes look bands up here, so a band absent from it is
        ' ignored when counting and is never offered as a start.
        Dim hshAvail As New Hashtable

        Dim aryAvailSlots As New ArrayList

        Dim dbAreaRec As New cPlayLinkAreas
        Dim dbTimeSlots As New cPlayLinkTimeSlots
        Dim RecAreas As cPlayLinkAreas.cPlayLinkAreasRec

        Dim lStep As Integer

        If iArea > 0 Then

            ' The result is used without a Nothing check, so if FindCache gives Nothing the lines
            ' below throw.
            RecAreas = dbAreaRec.FindCache(iArea)

            ' One tally per configured slot, seeded with the area's limits; Hashtable.Add throws
            ' if two slots share a band number.
            For Each thisSlot As cPlayLinkTimeSlots.cPlayLinkSlot In dbTimeSlots.Slots
                Dim RecTotal As New cPlayLinkTimeSlots.cPlayLinkSlotTotal

                RecTotal.Init(thisSlot)
                RecTotal.m_iMaxBookings = RecAreas.MaxBookingsPerSlot
                RecTotal.m_iAvail = RecAreas.MaxCapacity

                hshAvail.Add(RecTotal.m_iBandNo, RecTotal)
            Next

            ' The span a new booking would occupy is the area's play duration, falling back to the
            ' global slot duration and then to 15 minutes whenever the value so far is below 1.
            ' For example, an area duration of 0 and a global option of 30 give 30.
            lStep = RecAreas.PlayDuration

            If lStep < 1 Then
                lStep = cGlobalOptions.GetOption.PlayLinkSlotDuration
            End If

            If lStep < 1 Then
                lStep = 15
            End If

            ' Selects every booking for this area whose BusDate equals the requested date,
            ' whatever its status; the area is an Integer, so the concatenation inserts a bare
            ' number.
            If Me.Open("Select * From PlayLinkBookingsHead Where BookingArea=" & iArea & " And BusDate=" & cRecordset.MakeSqlDate(dtBookingDate, True), False) Then

                While Not Me.EOF
                    Dim thisSlot As cPlayLinkTimeSlots.cPlayLinkSlot

                    ' A booking whose arrival time maps to no slot is skipped and so never reduces
                    ' availability.
                    thisSlot = dbTimeSlots.GetSlot(Me.DateValue("ArriveTime"))

                    If Not thisSlot Is Nothing Then

                        Dim lBookingStep As Integer = Me.IntValue("Duration")
                        Dim aryCurrentSlots As ArrayList

                        ' Each existing booking is charged to every band covered by its own stored
                        ' duration, not by the area's current one, so a 90-minute booking blocks
                        ' more bands than a 30-minute one starting at the same time.
                        aryCurrentSlots = dbTimeSlots.GetSlots(thisSlot, lBookingStep)

                        For Each masterSlot As cPlayLinkTimeSlots.cPlayLinkSlot In aryCurrentSlots

                            If hshAvail.ContainsKey(masterSlot.m_iBandNo) Then

                                Dim thisBooking As cPlayLinkTimeSlots.cPlayLinkSlotTotal

                                thisBooking = CType(hshAvail(masterSlot.m_iBandNo), cPlayLinkTimeSlots.cPlayLinkSlotTotal)
                                ' Units are summed per band and the booking reference is recorded;
                                ' the start test below reads the tally's Bookings value rather
                                ' than m_iUsed.
                                thisBooking.m_iUsed += Me.IntValue("TotalUnits")
                                thisBooking.AddBooking(Me.LongValue("BookingRef"))

                            End If
                        Next
                    End If

                    Me.MoveNext()
                End While

            End If

            ' Close runs whether or not Open succeeded, and the second pass needs only the tally.
            Me.Close()


            ' Tries each configured slot as a start time, in configured order, so the result keeps
            ' that order.
            For Each thisSlot As cPlayLinkTimeSlots.cPlayLinkSlot In dbTimeSlots.Slots

                If hshAvail.ContainsKey(thisSlot.m_iBandNo) Then

                    Dim bOK As Boolean = True

                    ' Covered bands use lStep, the span of the prospective booking, so a start is
                    ' refused if any band it would overlap is full, not only its first. With a
                    ' limit of 3, a start whose span covers bands holding 2 and 3 bookings is
                    ' rejected because of the second band.
                    Dim aryCurrentSlots As ArrayList = dbTimeSlots.GetSlots(thisSlot, lStep)

                    For Each masterSlot As cPlayLinkTimeSlots.cPlayLinkSlot In aryCurrentSlots

                        If hshAvail.ContainsKey(masterSlot.m_iBandNo) Then

                            Dim thisBooking As cPlayLinkTimeSlots.cPlayLinkSlotTotal

                            thisBooking = CType(hshAvail(masterSlot.m_iBandNo), cPlayLinkTimeSlots.cPlayLinkSlotTotal)

                            ' Uses >= so that reaching the limit, not only passing it, closes a
                            ' band; a limit of 0 closes every band checked.
                            If thisBooking.Bookings >= RecAreas.MaxBookingsPerSlot Then
                                bOK = False
                                Exit For
                            End If
                        End If
                    Next

                    ' A start whose span yields no bands, or only bands missing from the tally,
                    ' keeps bOK True and is offered.
                    If bOK Then
                        aryAvailSlots.Add(thisSlot)
                    End If

                End If
            Next

        End If

        Return aryAvailSlots


    End Function

    ''' <summary>
    ''' Bundles one booking's header, detail lines, area, slot and a flag so they can be passed as a
    ''' unit; only the header is created with the object, and the other references start as Nothing.
    ''' </summary>
    Public Class cPlayLinkBookingAvailabilityRec
        Public m_objHeader As New cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec
        Public m_arrDetails() As cPlayLinkBookingsDet.cPlayLinkBookingsDetRec
        Public m_objArea As cPlayLinkAreas.cPlayLinkAreasRec
        Public m_objSlot As cPlayLinkTimeSlots.cPlayLinkSlot
        Public m_bPullTransaction As Boolean

        ''' <summary>
        ''' Outstanding deposit rounded to 2 places with Math.Round's default to-even midpoint rule;
        ''' for example, due 20 and paid 7.5 gives 12.5, and an overpayment gives a negative value.
        ''' </summary>
        ReadOnly Property DepositToPay() As Double
            Get
                Return Math.Round(m_objHeader.m_dDepositDue - m_objHeader.m_dDepositPaid, 2)
            End Get

        End Property
    End Class

    ''' <summary>
    ''' In-memory copy of one header row. Some member names differ from their columns: m_szFirstName
    ''' is Forename, m_szLastName is Surname, m_szTelephone is Phone and m_iPlayDurationMin is
    ''' Duration. UpdateRecordSet and InitFromDataBase hold that mapping. The record also serves as
    ''' its own IComparer for sorting by arrival time.
    ''' </summary>
    Public Class cPlayLinkBookingsHeadRec
        Implements IComparer

        Public m_lID As Long
        Public m_lBookingRef As Long
        Public m_lCustomerID As Long
        Public m_szTitle As String
        Public m_szFirstName As String
        Public m_szLastName As String
        Public m_szContact As String
        Public m_szAddress1 As String
        Public m_szAddress2 As String
        Public m_szAddress3 As String
        Public m_szAddress4 As String
        Public m_szPostcode As String
        Public m_szTelephone As String

        Public m_dtArriveTime As Date
        Public m_iPlayDurationMin As Integer
        Public m_iStartTimeBand As Integer
        Public m_dtBusDate As Date
        Public m_eStatus As eStatus
        Public m_iBookingArea As Integer
        Public m_lClerkID As Long
        Public m_iTotalUnits As Integer

        Public m_dtBookingMadeOn As Date

        Public m_dDepositDue As Double
        Public m_dDepositPaid As Double
        Public m_dTotalCost As Double
        Public m_bLocalTrans As Boolean

        ''' <summary>
        ''' No persistence or text method here reads or writes this member, so it does not survive a
        ''' round trip through the database or either string format.
        ''' </summary>
        Public m_objOnEcr As cECRRec

        ''' <summary>
        ''' Copies every member except m_lID into its matching column and returns whatever Update
        ''' returns, so this never changes the key column.
        ''' </summary>
        Public Function UpdateRecordSet(ByVal dbRec As cPlayLinkBookingsHead) As Boolean

            dbRec.Fields("BookingRef") = Me.m_lBookingRef
            dbRec.Fields("CustomerID") = Me.m_lCustomerID
            dbRec.Fields("Title") = Me.m_szTitle
            dbRec.Fields("Forename") = Me.m_szFirstName
            dbRec.Fields("Surname") = Me.m_szLastName
            dbRec.Fields("Contact") = Me.m_szContact
            dbRec.Fields("Address1") = Me.m_szAddress1
            dbRec.Fields("Address2") = Me.m_szAddress2
            dbRec.Fields("Address3") = Me.m_szAddress3
            dbRec.Fields("Address4") = Me.m_szAddress4
            dbRec.Fields("Postcode") = Me.m_szPostcode
            dbRec.Fields("Phone") = Me.m_szTelephone

            dbRec.Fields("ArriveTime") = Me.m_dtArriveTime
            dbRec.Fields("Duration") = Me.m_iPlayDurationMin
            dbRec.Fields("StartTimeBand") = Me.m_iStartTimeBand
            dbRec.Fields("BusDate") = Me.m_dtBusDate
            dbRec.Fields("Status") = Me.m_eStatus
            dbRec.Fields("BookingArea") = Me.m_iBookingArea
            dbRec.Fields("ClerkID") = Me.m_lClerkID
            dbRec.Fields("TotalUnits") = Me.m_iTotalUnits
            dbRec.Fields("BookingMadeOn") = Me.m_dtBookingMadeOn

            dbRec.Fields("DepositDue") = Me.m_dDepositDue
            dbRec.Fields("DepositPaid") = Me.m_dDepositPaid
            dbRec.Fields("TotalCost") = Me.m_dTotalCost
            dbRec.Fields("LocalTrans") = Me.m_bLocalTrans

            Return dbRec.Update

        End Function

        ''' <summary>
        ''' Builds one line with the tag "H" in field 0, followed by the members in the same order
        ''' as SendString, each ended by Chr(31), and closed with a line feed. ArriveTime is sent as
        ''' day, month, year, hour, minute and second, while BusDate and BookingMadeOn send day,
        ''' month and year only, so their time of day is lost. Doubles are written with the current
        ''' culture's decimal separator, and CDbl reads them back the same way, so both ends need
        ''' the same culture.
        ''' </summary>
        Public Function TrackInfoReply() As String
            Dim szLine As String = String.Empty

            szLine &= "H" & Chr(31)

            szLine &= Me.m_lID & Chr(31)
            szLine &= Me.m_lBookingRef & Chr(31)
            szLine &= Me.m_lCustomerID & Chr(31)

            szLine &= Me.m_szTitle & Chr(31)
            szLine &= Me.m_szFirstName & Chr(31)
            szLine &= Me.m_szLastName & Chr(31)
            szLine &= Me.m_szContact & Chr(31)
            szLine &= Me.m_szAddress1 & Chr(31)
            szLine &= Me.m_szAddress2 & Chr(31)
            szLine &= Me.m_szAddress3 & Chr(31)
            szLine &= Me.m_szAddress4 & Chr(31)
            szLine &= Me.m_szPostcode & Chr(31)
            szLine &= Me.m_szTelephone & Chr(31)

            szLine &= Me.m_dtArriveTime.Day & Chr(31)
            szLine &= Me.m_dtArriveTime.Month & Chr(31)
            szLine &= Me.m_dtArriveTime.Year & Chr(31)

            szLine &= Me.m_dtArriveTime.Hour & Chr(31)
            szLine &= Me.m_dtArriveTime.Minute & Chr(31)
            szLine &= Me.m_dtArriveTime.Second & Chr(31)

            szLine &= Me.m_iPlayDurationMin & Chr(31)
            szLine &= Me.m_iStartTimeBand & Chr(31)

            szLine &= Me.m_dtBusDate.Day & Chr(31)
            szLine &= Me.m_dtBusDate.Month & Chr(31)
            szLine &= Me.m_dtBusDate.Year & Chr(31)

            szLine &= Me.m_eStatus & Chr(31)

            szLine &= Me.m_iBookingArea & Chr(31)
            szLine &= Me.m_lClerkID & Chr(31)
            szLine &= Me.m_iTotalUnits & Chr(31)

            szLine &= Me.m_dtBookingMadeOn.Day & Chr(31)
            szLine &= Me.m_dtBookingMadeOn.Month & Chr(31)
            szLine &= Me.m_dtBookingMadeOn.Year & Chr(31)

            szLine &= Me.m_dDepositDue & Chr(31)
            szLine &= Me.m_dDepositPaid & Chr(31)
            szLine &= Me.m_dTotalCost & Chr(31)
            szLine &= Me.m_bLocalTrans & Chr(31)


            If szLine.Length > 0 Then
                Return szLine & ControlChars.Lf
            Else
                Return String.Empty
            End If

        End Function

        ''' <summary>
        ''' Reverses TrackInfoReply; field 0 is the tag and is ignored, so each member sits one
        ''' position later than in DecodeSendString. Empty fields are skipped and leave their member
        ''' as it was. A field that fails conversion is swallowed, so partial input updates only the
        ''' members it carries, and nothing is reported back to the caller.
        ''' </summary>
        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim szFields() As String

            szFields = szData.Split(Chr(31))

            ' The date parts are shared by all three dates, and each date is built only when its
            ' last part (seconds or year) is read. An empty day, month or hour field therefore
            ' reuses the value from the earlier date; for example, an empty BusDate day takes
            ' ArriveTime's day.
            Dim iDay, iMonth, iYear, iHours, iMinutes, iSeconds As Integer
            Dim iErrors As Integer = 0

            For iItem As Integer = 0 To szFields.Length - 1
                szData = szFields(iItem)
                If Not szData Is Nothing AndAlso szData.Length > 0 Then
                    Try
                        Select Case iItem
                            Case 1
                                Me.m_lID = CLng(szData)
                            Case 2
                                Me.m_lBookingRef = CLng(szData)
                            Case 3
                                Me.m_lCustomerID = CLng(szData)
                            Case 4
                                Me.m_szTitle = szData
                            Case 5
                                Me.m_szFirstName = szData
                            Case 6
                                Me.m_szLastName = szData
                            Case 7
                                Me.m_szContact = szData
                            Case 8
                                Me.m_szAddress1 = szData
                            Case 9
                                Me.m_szAddress2 = szData
                            Case 10
                                Me.m_szAddress3 = szData
                            Case 11
                                Me.m_szAddress4 = szData
                            Case 12
                                Me.m_szPostcode = szData
                            Case 13
                                Me.m_szTelephone = szData
                            Case 14
                                iDay = CInt(szData)
                            Case 15
                                iMonth = CInt(szData)
                            Case 16
                                iYear = CInt(szData)
                            Case 17
                                iHours = CInt(szData)
                            Case 18
                                iMinutes = CInt(szData)
                            Case 19
                                iSeconds = CInt(szData)
                                ' If MakeDate throws, the error is counted and m_dtArriveTime
                                ' keeps its old value.
                                Me.m_dtArriveTime = cUtilities.MakeDate(iDay, iMonth, iYear, iHours, iMinutes, iSeconds)
                            Case 20
                                Me.m_iPlayDurationMin = CInt(szData)
                            Case 21
                                Me.m_iStartTimeBand = CInt(szData)
                            Case 22
                                iDay = CInt(szData)
                            Case 23
                                iMonth = CInt(szData)
                            Case 24
                                iYear = CInt(szData)
                                Me.m_dtBusDate = cUtilities.MakeDate(iDay, iMonth, iYear)
                            Case 25
                                Me.m_eStatus = CType(CInt(szData), eStatus)
                            Case 26
                                Me.m_iBookingArea = CInt(szData)
                            Case 27
                                Me.m_lClerkID = CLng(szData)
                            Case 28
                                Me.m_iTotalUnits = CInt(szData)
                            Case 29
                                iDay = CInt(szData)
                            Case 30
                                iMonth = CInt(szData)
                            Case 31
                                iYear = CInt(szData)
                                Me.m_dtBookingMadeOn = cUtilities.MakeDate(iDay, iMonth, iYear)
                            Case 32
                                Me.m_dDepositDue = CDbl(szData)
                            Case 33
                                Me.m_dDepositPaid = CDbl(szData)
                            Case 34
                                Me.m_dTotalCost = CDbl(szData)
                            Case 35
                                Me.m_bLocalTrans = CBool(szData)
                            Case 0

                        End Select
                    Catch ex As Exception
                        iErrors += 1
                    End Try
                End If

            Next
        End Sub

        ''' <summary>
        ''' Same member order as TrackInfoReply, but with Chr(3) after every field, no tag and no
        ''' line feed; DecodeSendString reads it back starting at index 0. The trailing separator
        ''' makes the split produce one extra empty element, which the decoder skips.
        ''' </summary>
        Public ReadOnly Property SendString() As String
            Get


                Dim szSendString As String = String.Empty

                szSendString &= Me.m_lID & Chr(3)
                szSendString &= Me.m_lBookingRef & Chr(3)
                szSendString &= Me.m_lCustomerID & Chr(3)
                szSendString &= Me.m_szTitle & Chr(3)
                szSendString &= Me.m_szFirstName & Chr(3)
                szSendString &= Me.m_szLastName & Chr(3)
                szSendString &= Me.m_szContact & Chr(3)
                szSendString &= Me.m_szAddress1 & Chr(3)
                szSendString &= Me.m_szAddress2 & Chr(3)
                szSendString &= Me.m_szAddress3 & Chr(3)
                szSendString &= Me.m_szAddress4 & Chr(3)
                szSendString &= Me.m_szPostcode & Chr(3)
                szSendString &= Me.m_szTelephone & Chr(3)

                szSendString &= Me.m_dtArriveTime.Day & Chr(3)
                szSendString &= Me.m_dtArriveTime.Month & Chr(3)
                szSendString &= Me.m_dtArriveTime.Year & Chr(3)
                szSendString &= Me.m_dtArriveTime.Hour & Chr(3)
                szSendString &= Me.m_dtArriveTime.Minute & Chr(3)
                szSendString &= Me.m_dtArriveTime.Second & Chr(3)


                szSendString &= Me.m_iPlayDurationMin & Chr(3)
                szSendString &= Me.m_iStartTimeBand & Chr(3)

                szSendString &= Me.m_dtBusDate.Day & Chr(3)
                szSendString &= Me.m_dtBusDate.Month & Chr(3)
                szSendString &= Me.m_dtBusDate.Year & Chr(3)

                szSendString &= Me.m_eStatus & Chr(3)

                szSendString &= Me.m_iBookingArea & Chr(3)
                szSendString &= Me.m_lClerkID & Chr(3)
                szSendString &= Me.m_iTotalUnits & Chr(3)

                szSendString &= Me.m_dtBookingMadeOn.Day & Chr(3)
                szSendString &= Me.m_dtBookingMadeOn.Month & Chr(3)
                szSendString &= Me.m_dtBookingMadeOn.Year & Chr(3)

                szSendString &= Me.m_dDepositDue & Chr(3)
                szSendString &= Me.m_dDepositPaid & Chr(3)
                szSendString &= Me.m_dTotalCost & Chr(3)
                szSendString &= Me.m_bLocalTrans & Chr(3)


                Return szSendString

            End Get
        End Property

        ''' <summary>
        ''' Parses SendString output back into this record and returns True only if no non-empty
        ''' field failed conversion. Failures do not stop the loop: text "abc" in field 0 makes CLng
        ''' throw, m_lID keeps its value, the remaining fields are still applied and the result is
        ''' False. Empty fields are not errors and leave their member unchanged.
        ''' </summary>
        Public Function DecodeSendString(ByVal szData As String) As Boolean

            Dim szFields() As String

            szFields = szData.Split(Chr(3))

            ' As in DecodeTrackInfoReply, the date parts are reused across ArriveTime, BusDate and
            ' BookingMadeOn, and each date is set only when its seconds or year field is read.
            Dim iDay, iMonth, iYear, iHours, iMinutes, iSeconds As Integer
            Dim iErrors As Integer = 0

            For iItem As Integer = 0 To szFields.Length - 1
                szData = szFields(iItem)
                If Not szData Is Nothing AndAlso szData.Length > 0 Then
                    Try
                        Select Case iItem
                            Case 0
                                Me.m_lID = CLng(szData)
                            Case 1
                                Me.m_lBookingRef = CLng(szData)
                            Case 2
                                Me.m_lCustomerID = CLng(szData)
                            Case 3
                                Me.m_szTitle = szData
                            Case 4
                                Me.m_szFirstName = szData
                            Case 5
                                Me.m_szLastName = szData
                            Case 6
                                Me.m_szContact = szData
                            Case 7
                                Me.m_szAddress1 = szData
                            Case 8
                                Me.m_szAddress2 = szData
                            Case 9
                                Me.m_szAddress3 = szData
                            Case 10
                                Me.m_szAddress4 = szData
                            Case 11
                                Me.m_szPostcode = szData
                            Case 12
                                Me.m_szTelephone = szData
                            Case 13
                                iDay = CInt(szData)
                            Case 14
                                iMonth = CInt(szData)
                            Case 15
                                iYear = CInt(szData)
                            Case 16
                                iHours = CInt(szData)
                            Case 17
                                iMinutes = CInt(szData)
                            Case 18
                                iSeconds = CInt(szData)
                                Me.m_dtArriveTime = cUtilities.MakeDate(iDay, iMonth, iYear, iHours, iMinutes, iSeconds)
                            Case 19
                                Me.m_iPlayDurationMin = CInt(szData)
                            Case 20
                                Me.m_iStartTimeBand = CInt(szData)
                            Case 21
                                iDay = CInt(szData)
                            Case 22
                                iMonth = CInt(szData)
                            Case 23
                                iYear = CInt(szData)
                                Me.m_dtBusDate = cUtilities.MakeDate(iDay, iMonth, iYear)
                            Case 24
                                Me.m_eStatus = CType(CInt(szData), eStatus)
                            Case 25
                                Me.m_iBookingArea = CInt(szData)
                            Case 26
                                Me.m_lClerkID = CLng(szData)
                            Case 27
                                Me.m_iTotalUnits = CInt(szData)
                            Case 28
                                iDay = CInt(szData)
                            Case 29
                                iMonth = CInt(szData)
                            Case 30
                                iYear = CInt(szData)
                                Me.m_dtBookingMadeOn = cUtilities.MakeDate(iDay, iMonth, iYear)
                            Case 31
                                Me.m_dDepositDue = CDbl(szData)
                            Case 32
                                Me.m_dDepositPaid = CDbl(szData)
                            Case 33
                                Me.m_dTotalCost = CDbl(szData)
                            Case 34
                                ' CBool accepts the True or False text that SendString writes;
                                ' numeric text also converts, with 0 meaning False.
                                Me.m_bLocalTrans = CBool(szData)

                        End Select
                    Catch ex As Exception
                        iErrors += 1
                    End Try
                End If

            Next

            If iErrors = 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Joins the non-empty title, first name and last name with single spaces, skipping parts
        ''' that are Nothing or empty; a title and last name alone give the two words with one
        ''' space, and all three empty give an empty string.
        ''' </summary>
        ReadOnly Property GuestName() As String
            Get
                Dim FullName As String = String.Empty

                If Not Me.m_szTitle Is Nothing AndAlso Me.m_szTitle.Length > 0 Then
                    If FullName.Length > 0 Then FullName &= " "
                    FullName &= Me.m_szTitle
                End If

                If Not Me.m_szFirstName Is Nothing AndAlso Me.m_szFirstName.Length > 0 Then
                    If FullName.Length > 0 Then FullName &= " "
                    FullName &= Me.m_szFirstName
                End If

                If Not Me.m_szLastName Is Nothing AndAlso Me.m_szLastName.Length > 0 Then
                    If FullName.Length > 0 Then FullName &= " "
                    FullName &= Me.m_szLastName
                End If

                Return FullName
            End Get
        End Property

        ReadOnly Property FormatAriveDate() As String
            Get
                ' Day and month are padded to two digits but the year is not; day 5 and month 3
                ' give "05/03/" followed by the year.
                Return Me.m_dtArriveTime.Day.ToString.PadLeft(2, "0"c) & "/" & Me.m_dtArriveTime.Month.ToString.PadLeft(2, "0"c) & "/" & Me.m_dtArriveTime.Year
            End Get
        End Property

        ReadOnly Property FormatAriveTime() As String
            Get
                ' 24-hour clock with both parts padded, so 9:05 becomes "09:05".
                Return Me.m_dtArriveTime.Hour.ToString.PadLeft(2, "0"c) & ":" & Me.m_dtArriveTime.Minute.ToString.PadLeft(2, "0"c)
            End Get
        End Property

        ReadOnly Property FormatDepartTime() As String
            Get
                ' Needs a positive duration and an arrival year after 1900, otherwise the result
                ' is an empty string. An arrival of 10:45 with 90 minutes gives "12:15"; only the
                ' time is shown, so 23:30 plus 60 gives "00:30" with no sign of the next day.
                If Me.m_iPlayDurationMin > 0 AndAlso Me.m_dtArriveTime.Year > 1900 Then
                    Dim dtDepartTime As Date = Me.m_dtArriveTime.AddMinutes(Me.m_iPlayDurationMin)
                    Return dtDepartTime.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDepartTime.Minute.ToString.PadLeft(2, "0"c)
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        ''' <summary>
        ''' Loads the current row of any recordset that has these column names; it is the reverse of
        ''' UpdateRecordSet but also reads the ID key.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal dbRec As cRecordset)
            Me.m_lID = dbRec.LongValue("ID")
            Me.m_lBookingRef = dbRec.LongValue("BookingRef")
            Me.m_lCustomerID = dbRec.LongValue("CustomerID")
            Me.m_szTitle = dbRec.StringValue("Title")
            Me.m_szFirstName = dbRec.StringValue("Forename")
            Me.m_szLastName = dbRec.StringValue("Surname")
            Me.m_szContact = dbRec.StringValue("Contact")
            Me.m_szAddress1 = dbRec.StringValue("Address1")
            Me.m_szAddress2 = dbRec.StringValue("Address2")
            Me.m_szAddress3 = dbRec.StringValue("Address3")
            Me.m_szAddress4 = dbRec.StringValue("Address4")
            Me.m_szPostcode = dbRec.StringValue("Postcode")
            Me.m_szTelephone = dbRec.StringValue("Phone")

            Me.m_dtArriveTime = dbRec.DateValue("ArriveTime")

            Me.m_iPlayDurationMin = dbRec.IntValue("Duration")
            Me.m_iStartTimeBand = dbRec.IntValue("StartTimeBand")

            Me.m_dtBusDate = dbRec.DateValue("BusDate")
            Me.m_eStatus = CType(dbRec.IntValue("Status"), eStatus)
            Me.m_iBookingArea = dbRec.IntValue("BookingArea")
            Me.m_lClerkID = dbRec.LongValue("ClerkID")

            Me.m_iTotalUnits = dbRec.IntValue("TotalUnits")

            Me.m_dtBookingMadeOn = dbRec.DateValue("BookingMadeOn")

            Me.m_dDepositDue = dbRec.DoubleValue("DepositDue")
            Me.m_dDepositPaid = dbRec.DoubleValue("DepositPaid")
            Me.m_dTotalCost = dbRec.DoubleValue("TotalCost")
            Me.m_bLocalTrans = dbRec.BoolValue("LocalTrans")

        End Sub

        ReadOnly Property AriveTimeString() As String
            Get
                ' Same hour and minute as FormatAriveTime but without the colon, so 9:05 becomes
                ' "0905".
                Return Me.m_dtArriveTime.Hour.ToString.PadLeft(2, "0"c) & Me.m_dtArriveTime.Minute.ToString.PadLeft(2, "0"c)
            End Get
        End Property

        ''' <summary>
        ''' Orders records by arrival ticks, earliest first, for use with ArrayList.Sort and similar
        ''' calls; Nothing or any other type in either argument raises ArgumentException. Equal
        ''' arrival times compare as 0, and since ArrayList.Sort is not stable, their order after
        ''' sorting is not fixed.
        ''' </summary>
        Public Overloads Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            If Not (TypeOf x Is cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec And TypeOf y Is cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec) Then
                Throw New ArgumentException("Objects to compare must be of type 'cWaitingListRec'")
            End If

            Dim itemX As cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec = CType(x, cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec)
            Dim itemY As cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec = CType(y, cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec)

            Return (itemX.m_dtArriveTime.Ticks.CompareTo(itemY.m_dtArriveTime.Ticks))
        End Function

    End Class

    ''' <summary>
    ''' The Status column and both text formats store the integer value, counted from 0 in
    ''' declaration order, so inserting or reordering members changes the meaning of existing rows
    ''' and messages.
    ''' </summary>
    Public Enum eStatus
        eUnknown
        ePreBooking
        eCheckedIn
        eCheckedOut
    End Enum


End Class
