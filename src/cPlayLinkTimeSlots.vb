''' <summary>
''' Builds today's list of fixed-length time slots from the global PlayLink options and answers
''' lookups against it. The constructor splits the configured start-to-end range into slots numbered
''' from band 1, each ending one second before the next begins, coloured by cycling through the
''' bands marked in use. GetSlot maps an arrival time to a slot, GetSlots widens a start slot to
''' cover a duration, and GetBand finds a slot by number. cPlayLinkSlotTotal copies a slot's fields
''' and counts distinct bookings against it.
''' </summary>
Public Class cPlayLinkTimeSlots
    Private m_arrSlots As New ArrayList

    Public Class cPlayLinkSlot
        Public m_dtStartTime As DateTime
        Public m_dtEndTime As DateTime
        Public m_objColour As Color
        Public m_iBandNo As Integer

        ''' <summary>
        ''' Length in rounded whole minutes, so a slot that ends one second early still reads as its
        ''' full length: 09:00 to 09:14:59 is 14.98 minutes, which gives 15. An end before the start
        ''' gives 0.
        ''' </summary>
        Public ReadOnly Property Duration As Integer
            Get
                Dim iRet As Integer
                Dim objSpan As TimeSpan = m_dtEndTime - m_dtStartTime
                If objSpan.TotalMinutes < 0 Then
                    iRet = 0
                Else
                    iRet = CInt(Math.Round(objSpan.TotalMinutes, 0))
                End If
                Return iRet
            End Get
        End Property

        ''' <summary>
        ''' Returns False only for the all-zero default Color, which is what a slot keeps when no
        ''' band is in use.
        ''' </summary>
        Public ReadOnly Property VaildColour As Boolean
            Get
                If m_objColour.A = 0 AndAlso m_objColour.R = 0 AndAlso m_objColour.G = 0 AndAlso m_objColour.B = 0 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public ReadOnly Property FormattedStartTime As String
            Get
                Return m_dtStartTime.Hour.ToString.PadLeft(2, "0"c) + ":" + m_dtStartTime.Minute.ToString.PadLeft(2, "0"c)
            End Get
        End Property


    End Class

    Public Sub New()
        Dim iStartHour As Integer = cGlobalOptions.GetOption.PlayLinkStartHour
        Dim iEndHour As Integer = cGlobalOptions.GetOption.PlayLinkEndHour
        Dim iEndMin As Integer = cGlobalOptions.GetOption.PlayLinkEndMin
        Dim iSlotDuration As Integer = cGlobalOptions.GetOption.PlayLinkSlotDuration

        If iSlotDuration < 1 Then
            iSlotDuration = 15
        End If

        ' Equal start and end hours mean the whole day, ending at 23:59:59, though the configured
        ' start minute is still used.
        If iStartHour = iEndHour Then
            iStartHour = 0
            iEndHour = 23
            iEndMin = 59
        End If

        Dim dtNow As DateTime = DateTime.Now
        Dim dtStartSlot As DateTime = cUtilities.MakeDate(dtNow.Day, dtNow.Month, dtNow.Year, iStartHour, cGlobalOptions.GetOption.PlayLinkStartMin)
        Dim objSlot As cPlayLinkSlot
        Dim dtEndSlot As DateTime
        Dim dtEndOfDay As DateTime = cUtilities.MakeDate(dtNow.Day, dtNow.Month, dtNow.Year, iEndHour, iEndMin, 59)
        Dim iBandNo As Integer = 1
        Dim iColNo As Integer = 0
        Dim arrColours As New ArrayList

        ' Collects the colours of bands 1 to 10 that are in use, in band order; slots take them in
        ' turn and wrap round.
        For i As Integer = 1 To 10
            If cGlobalOptions.GetOption.PlayLinkBandInUse(i) = True Then
                arrColours.Add(cGlobalOptions.GetOption.PlayLinkBandColours(i))
            End If
        Next

        If iSlotDuration < 1 Then
            Exit Sub
        End If

        ' The end-of-day time carries 59 seconds, so a slot may start exactly on the end minute.
        ' With start 09:00, end 10:00 and 30 minutes, the slots are 09:00-09:29:59, 09:30-09:59:59
        ' and 10:00-10:29:59.
        Do While dtStartSlot <= dtEndOfDay
            dtEndSlot = dtStartSlot.AddMinutes(iSlotDuration)
            dtEndSlot = dtEndSlot.AddSeconds(-1)

            objSlot = New cPlayLinkSlot
            objSlot.m_iBandNo = iBandNo
            objSlot.m_dtStartTime = dtStartSlot
            objSlot.m_dtEndTime = dtEndSlot

            If arrColours.Count > 0 Then
                objSlot.m_objColour = arrColours(iColNo)
                iColNo += 1
                If iColNo > arrColours.Count - 1 Then iColNo = 0
            End If

            m_arrSlots.Add(objSlot)
            iBandNo += 1

            dtStartSlot = dtStartSlot.AddMinutes(iSlotDuration)
            ' Stops once the next start passes midnight, so every slot stays on today's date.
            If dtStartSlot.Day <> dtNow.Day Then
                Exit Do
            End If
        Loop
    End Sub

    Public Function GetBand(ByVal iBandNo As Integer) As cPlayLinkSlot
        Dim objSlot As cPlayLinkSlot
        For iLoop As Integer = 0 To m_arrSlots.Count - 1
            objSlot = DirectCast(m_arrSlots(iLoop), cPlayLinkSlot)
            If objSlot.m_iBandNo = iBandNo Then
                Return objSlot
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the internal list itself, not a copy.
    ''' </summary>
    Public Function Slots() As ArrayList
        Return m_arrSlots
    End Function

    Public Function GetSlots(ByVal objStartSlot As cPlayLinkSlot, ByVal iDurationMins As Integer) As ArrayList
        Dim arrRet As New ArrayList
        Dim objSlot As cPlayLinkSlot
        Dim objExitSlot As cPlayLinkSlot = Nothing
        ' The slot that starts exactly where the duration ends marks the boundary, and the slot
        ' before it is the last one covered.
        Dim dtTest As DateTime = objStartSlot.m_dtStartTime.AddMinutes(iDurationMins)

        For iLoop As Integer = 0 To m_arrSlots.Count - 1
            objSlot = DirectCast(m_arrSlots(iLoop), cPlayLinkSlot)

            If objSlot.m_dtStartTime = dtTest Then
                If iLoop > 0 Then
                    objExitSlot = DirectCast(m_arrSlots(iLoop - 1), cPlayLinkSlot)
                    Exit For
                Else
                    objExitSlot = Nothing
                    Exit For
                End If
            End If
        Next

        If Not objExitSlot Is Nothing Then
            For iLoop As Integer = 0 To m_arrSlots.Count - 1
                objSlot = DirectCast(m_arrSlots(iLoop), cPlayLinkSlot)
                ' Band numbers run contiguously from 1. With 15-minute slots, band 3 at 09:00 plus
                ' 45 minutes gives a test time of 09:45; band 6 starts there, so bands 3 to 5 are
                ' returned.
                If objSlot.m_iBandNo >= objStartSlot.m_iBandNo And objSlot.m_iBandNo <= objExitSlot.m_iBandNo Then
                    arrRet.Add(objSlot)
                End If
            Next
        Else
            ' If no slot starts exactly at the test time, or only the first slot does, just the
            ' start slot is returned.
            arrRet.Add(objStartSlot)
        End If

        Return arrRet
    End Function

    Public Function GetSlot(ByVal dtAriveDateTime As DateTime) As cPlayLinkSlot
        Dim objSlot As cPlayLinkSlot
        Dim objRet As cPlayLinkSlot = Nothing
        Dim iLoop As Integer = 0
        Dim dtArrive As DateTime

        Dim dtNow As DateTime = DateTime.Now
        ' Only the arrival's time of day is kept, moved onto today's date so it can be compared
        ' with the slots.
        dtArrive = cUtilities.MakeDate(dtNow.Day, dtNow.Month, dtNow.Year, dtAriveDateTime.Hour, dtAriveDateTime.Minute, _
                                    dtAriveDateTime.Second)

        For iLoop = 0 To m_arrSlots.Count - 1
            objSlot = DirectCast(m_arrSlots(iLoop), cPlayLinkSlot)
            If (dtArrive >= objSlot.m_dtStartTime And dtArrive <= objSlot.m_dtEndTime) Then
                objRet = objSlot
                Exit For
            End If
        Next

        If Not objRet Is Nothing Then
            Dim dtSlotDuration As TimeSpan = objRet.m_dtEndTime - objRet.m_dtStartTime

            Dim dblHalfDuration As Double = dtSlotDuration.TotalMinutes / 2
            Dim dblTimeLeft As TimeSpan = objRet.m_dtEndTime - dtArrive

            ' Less than half a slot left moves the arrival to the following slot. For
            ' 09:00-09:14:59, half is about 7.5 minutes, so 09:08 moves to the 09:15 slot while
            ' 09:05 stays. No containing slot gives Nothing.
            If (dblTimeLeft.TotalMinutes > 0) AndAlso (dblTimeLeft.TotalMinutes < dblHalfDuration) Then
                iLoop = iLoop + 1
                If iLoop < (m_arrSlots.Count - 1) Then
                    objRet = DirectCast(m_arrSlots(iLoop), cPlayLinkSlot)
                End If
            End If
        End If

        Return objRet
    End Function

    Public Class cPlayLinkSlotTotal
        Public m_dtStartTime As DateTime
        Public m_dtEndTime As DateTime
        Public m_objColour As Color
        Public m_iBandNo As Integer
        Public m_iAvail As Integer
        Public m_iUsed As Integer
        ''' <summary>
        ''' Keyed by booking reference, so a repeated booking is added only once and Bookings counts
        ''' distinct references.
        ''' </summary>
        Public m_arrBookings As New Hashtable
        Public m_iMaxBookings As Integer

        Public Sub Init(objSlot As cPlayLinkTimeSlots.cPlayLinkSlot)
            m_dtStartTime = objSlot.m_dtStartTime
            m_dtEndTime = objSlot.m_dtEndTime
            m_objColour = objSlot.m_objColour
            m_iBandNo = objSlot.m_iBandNo
        End Sub

        Public ReadOnly Property Bookings As Integer
            Get
                Return m_arrBookings.Count
            End Get
        End Property

        Public Sub AddBooking(ByVal lBookingRef As Long)
            If m_arrBookings.ContainsKey(lBookingRef) = False Then
                m_arrBookings.Add(lBookingRef, 1)
            End If
        End Sub
    End Class

End Class
