''' <summary>
''' Holds one timed-event row loaded by InitFromDatabase and answers whether the event applies now.
''' TimeAndDateValid parses the StartTime and EndTime strings with GetHourMin, then has IsValidTime
''' test the current clock against that window on each weekday whose flag is set, using
''' GetDateFromDay to find the calendar dates. BusDateValid separately rejects the one business date
''' stored in DisableOnBusDay.
''' </summary>
Public Class cTimedEventRec
    Public m_EventNo As Long
    Public m_Description As String
    Public m_EventType As eEventTypes
    Public m_Offset1 As Long
    Public m_Offset2 As Long
    ''' <summary>
    ''' The seven day flags are the only input IsValidTime uses to choose which weekdays get a
    ''' window.
    ''' </summary>
    Public m_Mon As Boolean
    Public m_Tue As Boolean
    Public m_Wed As Boolean
    Public m_Thr As Boolean
    Public m_Fri As Boolean
    Public m_Sat As Boolean
    Public m_Sun As Boolean
    Public m_Enabled As Boolean
    Public m_StartTime As String     'Strings only to work with sql server not supporting time
    Public m_EndTime As String     'Strings only to work with sql server not supporting time
    Private m_dtDisableOnBusDay As Date


    ''' <summary>
    ''' Values are read straight from the numeric EventType column, so they must keep matching
    ''' stored data.
    ''' </summary>
    Enum eEventTypes
        Unknown = 0
        PriceLevelChange = 1
        ProhibitSellingItems = 2
        KeyboardLevelChange = 3
        DisableAgeChecking = 4
        NOTUSED_RoomsShiftAllowanceNo = 5
        AgeCheckOnTransactionCount = 6
        SuppressEFTCharitableDonation = 7
        SuppressEFTGratuity = 8
        SendEFTOffLineTransactions = 9
        PriceLevelShift = 10
        SendEFTInfo = 11
        RefusalResonOnTransactionCount = 12
        OnlySendPLUSWithCondimentsToKPKV = 13

    End Enum

    Public Property DisableOnBusDay() As Date
        Set(ByVal value As Date)
            m_dtDisableOnBusDay = value
        End Set
        Get
            ' Years below 1900, including an unset Date (year 1), are rewritten to 1/1/1900 on
            ' read, so callers can treat "year above 1900" as "a date was set".
            If m_dtDisableOnBusDay.Year < 1900 Then
                m_dtDisableOnBusDay = #1/1/1900#
            End If
            Return m_dtDisableOnBusDay
        End Get
    End Property
    ''' <summary>
    ''' Accepts "H:M", "HH:MM" or bare digits and returns the parts through iHour and iMin; a null
    ''' input is handled as an empty string.
    ''' </summary>
    Private Function GetHourMin(szTime As String, ByRef iHour As Integer, ByRef iMin As Integer) As Boolean
        If szTime Is Nothing Then szTime = String.Empty
        Dim lInStr As Integer = szTime.IndexOf(":")
        If lInStr = -1 Then
            'Try to correct the time 15 45 will become 15:45
            If szTime.Length < 4 Then
                ' Short digit strings are zero-padded on the left, so "930" becomes "0930" and
                ' then "09:30"; an empty string becomes "00:00".
                szTime = szTime.PadLeft(4, "0"c)
            End If
            If szTime.Length > 4 Then
                ' Longer digit strings keep only their first four characters, so "123456" is read
                ' as "12:34".
                szTime = Mid(szTime, 1, 4)
            End If
            szTime = szTime.Insert(2, ":")
        End If
        ' IndexOf is 0-based, while Mid is 1-based, so adding one gives the colon's position in
        ' Mid terms; for "9:5" that is 2, giving hour "9" and minutes "5", padded to 09 and 05.
        lInStr = szTime.IndexOf(":") + 1
        If lInStr > 0 Then
            Dim sHour As String = Mid(szTime, 1, lInStr - 1)
            If sHour.Length < 2 Then sHour = sHour.PadLeft(2, "0"c)
            Dim sMin As String = Mid(szTime, lInStr + 1, 2)
            If sMin.Length < 2 Then sMin = sMin.PadLeft(2, "0"c)
            ' Val yields 0 for text that is not numeric, so bad input becomes hour or minute 0
            ' rather than an error.
            iHour = CInt(Val(sHour))
            iMin = CInt(Val(sMin))
            GetHourMin = True
        Else

            GetHourMin = False
        End If
    End Function

    ''' <summary>
    ''' Walks one day at a time from dtDate, with the time dropped, until the weekday matches, going
    ''' back when bBackwards is set and forward otherwise; today is returned if it already matches.
    ''' </summary>
    Private Function GetDateFromDay(dtDate As Date, eDOW As DayOfWeek, bBackwards As Boolean) As DateTime
        Dim dtChecking As New DateTime(dtDate.Year, dtDate.Month, dtDate.Day)
        Do While bBackwards = True
            If dtChecking.DayOfWeek = eDOW Then
                Return dtChecking
            End If
            dtChecking = dtChecking.AddDays(-1)
        Loop
        Do While bBackwards = False
            If dtChecking.DayOfWeek = eDOW Then
                Return dtChecking
            End If
            dtChecking = dtChecking.AddDays(1)
        Loop
    End Function

    Private Function IsValidTime(HH_From As Integer, MM_From As Integer, HH_To As Integer, MM_To As Integer) As Boolean
        Dim dtFrom, dtTo As New DateTime
        Dim bBackwards As Boolean = False
        Dim dtD As New DateTime
        Dim bErr As Boolean
        ' DayOfWeek runs from Sunday (0) to Saturday (6), so the outer loop covers every weekday.
        For lCount As Integer = 0 To 6
            For lCount2 As Integer = 1 To 2
                dtD = GetDateFromDay(Date.Now, CType(lCount, DayOfWeek), bBackwards)

                Dim bDayToCheck As Boolean = False
                bErr = False
                Select Case dtD.DayOfWeek
                    Case DayOfWeek.Monday
                        If m_Mon Then
                            bDayToCheck = True
                        End If
                    Case DayOfWeek.Tuesday
                        If m_Tue Then
                            bDayToCheck = True
                        End If
                    Case DayOfWeek.Wednesday
                        If m_Wed Then
                            bDayToCheck = True
                        End If
                    Case DayOfWeek.Thursday
                        If m_Thr Then
                            bDayToCheck = True
                        End If
                    Case DayOfWeek.Friday
                        If m_Fri Then
                            bDayToCheck = True
                        End If
                    Case DayOfWeek.Saturday
                        If m_Sat Then
                            bDayToCheck = True
                        End If
                    Case DayOfWeek.Sunday
                        If m_Sun Then
                            bDayToCheck = True
                        End If
                End Select
                If bDayToCheck Then
                    'Figure out if next day of week is bail out day
                    If HH_To < HH_From Or (HH_To = HH_From And MM_To < MM_From) Then
                        ' An end earlier than the start is an overnight window ending the next
                        ' day: for 22:00 to 02:00 with Friday enabled, at Saturday 01:00 the
                        ' backward lookup finds Friday, giving Friday 22:00 to Saturday 02:00, so
                        ' the check returns True.
                        dtTo = dtD.AddDays(1)
                    Else
                        dtTo = dtD
                    End If
                    ' Hours or minutes out of range make the DateTime constructor throw; that
                    ' weekday is then skipped instead of failing the whole check.
                    Try
                        dtFrom = New DateTime(dtD.Year, dtD.Month, dtD.Day, HH_From, MM_From, 0)
                    Catch ex As Exception
                        bErr = True
                    End Try
                    Try
                        dtTo = New DateTime(dtTo.Year, dtTo.Month, dtTo.Day, HH_To, MM_To, 0)

                    Catch ex As Exception
                        bErr = True
                    End Try
                    If Not bErr Then
                        If Date.Now >= dtFrom And Date.Now <= dtTo Then Return True
                    End If
                End If
                ' Only the first lookup (Sunday) searches forward; once this is set, every later
                ' lookup finds the most recent matching day on or before today.
                bBackwards = True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' As the default property, it returns False only when a disable date is set and matches
    ''' dtBusDate by year, month and day; the time of day is ignored.
    ''' </summary>
    Default Public ReadOnly Property BusDateValid(dtBusDate As Date) As Boolean
        Get
            Dim bReturn As Boolean = True
            If DisableOnBusDay.Year > 1900 Then
                If DisableOnBusDay.Year = dtBusDate.Year Then
                    If DisableOnBusDay.Month = dtBusDate.Month Then
                        If DisableOnBusDay.Day = dtBusDate.Day Then
                            bReturn = False
                        End If
                    End If
                End If
            End If
            Return bReturn
        End Get
    End Property

    Public ReadOnly Property TimeAndDateValid() As Boolean
        Get
            Dim iHour As Integer, iMin As Integer
            Dim iHour2 As Integer, iMin2 As Integer


            'Something could be a transaction count event without ever having a start/end time
            If Not String.IsNullOrWhiteSpace(m_StartTime) AndAlso GetHourMin(m_StartTime, iHour, iMin) Then
                If GetHourMin(m_EndTime, iHour2, iMin2) Then
                    ' A matching start and end are read as the event being switched off, not as a
                    ' 24-hour window.
                    If iHour = 0 And iHour = iHour2 And iMin = iMin2 Then
                        'Begin = End, which means that the thing is disabled...
                        Return False
                    End If
                    If iHour = iHour2 And iMin = iMin2 Then Return False 'This is an anomaly so always default
                    If IsValidTime(iHour, iMin, iHour2, iMin2) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    'If the starttime has been specidied then
                    'the endtime must be specified
                    Return True
                End If
            Else
                'This is valid if nothing has been defined 
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Copies each column into its field by implicit conversion, so a column that is missing or of
    ''' the wrong type fails here.
    ''' </summary>
    Public Sub InitFromDatabase(dbRec As cRecordset)
        m_EventNo = dbRec.Fields("EventNo")
        m_Description = dbRec.Fields("Description")
        m_EventType = dbRec.Fields("EventType")
        m_Offset1 = dbRec.Fields("Offset1")
        m_Offset2 = dbRec.Fields("Offset2")
        m_Mon = dbRec.Fields("Mon")
        m_Tue = dbRec.Fields("Tue")
        m_Wed = dbRec.Fields("Wed")
        m_Thr = dbRec.Fields("Thr")
        m_Fri = dbRec.Fields("Fri")
        m_Sat = dbRec.Fields("Sat")
        m_Sun = dbRec.Fields("Sun")
        m_Enabled = dbRec.Fields("Enabled")
        m_StartTime = dbRec.Fields("StartTime")
        m_EndTime = dbRec.Fields("EndTime")
        ' This writes the backing field directly, so the 1900 rewrite only takes effect later,
        ' when DisableOnBusDay is read.
        m_dtDisableOnBusDay = dbRec.Fields("DisableOnBusDay")
    End Sub
End Class
