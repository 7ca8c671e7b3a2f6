Option Explicit On
Option Strict On



Public Class cTimeRestrictionsRec
    'Class simply holds the generic time restriction data

    Public m_ID As Long , _
        m_eRestrictionType As eNumRestrictionTypes, _
        m_TypeOffset As Long, _
        m_LineNum As Long

    'Cant put into the enum if it contains spaces......
    Public Enum eNumRestrictionTypes As Integer
        ''' <summary>
        ''' These numbers are stored in the RestrictionType column, so existing values must not
        ''' change.
        ''' </summary>
        eAdjustments = 1 'a.k.a Messages
        eUpSelling = 2
        ePromptGroups = 3
        eMacros = 4
        eMedias = 5
        eReceiptVoucherIssue = 6
        eLoyaltyBonusOffers = 7
        eRearImages = 8
        eMediaPromptGroups = 9
        eVoucherRedeemTimes = 10
    End Enum

    Private m_szDescription As String
    Public m_Mon As Boolean, _
        m_Tue As Boolean, _
        m_Wed As Boolean, _
        m_Thr As Boolean, _
        m_Fri As Boolean, _
        m_Sat As Boolean, _
        m_Sun As Boolean, _
        m_Enabled As Boolean

    'Expected Format (HH:MM maybe as HHMM)
    Public m_StartTime As String, _
        m_EndTime As String

    ''' <summary>
    ''' Returns True when a start time is missing, and also when the end time is missing, since
    ''' either case is read as no window for the day. Equal start and end times return False
    ''' before any weekday is checked.
    ''' </summary>
    Default Public ReadOnly Property TimeAndDateValid(ByVal dtTestDate As DateTime) As Boolean
        Get
            Dim iHour_Start As Integer, iHour_End As Integer, _
                iMin_Start As Integer, iMin_End As Integer
            If (GetHourMin(m_StartTime, iHour_Start, iMin_Start)) Then
                If (GetHourMin(m_EndTime, iHour_End, iMin_End)) Then
                    'See if times are the same, if so, this means the entire day
                    If (iHour_Start = 0 And iHour_Start = iHour_End And iMin_Start = iMin_End) Then
                        'This indicates no time restrictions
                        Return False
                    Else
                        ' Equal non-zero times, such as 09:30 and 09:30, also return False.
                        If (iHour_Start = iHour_End And iMin_Start = iMin_End) Then
                            'We have both valid times, if they are the 
                            'same then this indicates no time restrctions
                            Return False
                        Else
                            If (IsValidTime(iHour_Start, iMin_Start, iHour_End, iMin_End, dtTestDate)) Then
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                Else
                    'The 'from' time is set but the 'to' time is not
                    'so we will treat this as being OK for the whole day
                    Return True
                End If
            Else
                'Both times are not set
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Always yields a time. For example, "930" becomes "0930" and then "09:30", giving 9 and
    ''' 30. "12345" is cut to "12:34". "9:5" gives 9 and 5. Nothing gives "00:00". Non-numeric
    ''' parts read as 0 through Val, and the range is not checked here.
    ''' </summary>
    Private Function GetHourMin(ByVal szTime As String, ByRef iHour As Integer, _
                                ByRef iMin As Integer) As Boolean
        Dim szHour As String, szMin As String, iBreak As Integer
        If (szTime Is Nothing) Then szTime = String.Empty
        'See we have a semi colon, if not, insert it before the last 2 chars
        iBreak = szTime.IndexOf(":")
        If (iBreak = -1) Then
            'No colon, pad the thing with 0's
            'this assume HHMM
            If (szTime.Length < 4) Then szTime = szTime.PadLeft(4, "0"c)
            If (szTime.Length > 4) Then szTime = Mid(szTime, 1, 4)
            szTime = szTime.Insert(2, ":")
        End If
        ' This is the 1-based position just after the colon, which is what Mid expects.
        iBreak = szTime.IndexOf(":") + 1
        If (iBreak > 0) Then
            'We should now have a colon, if not something has gone wrong
            szHour = Mid(szTime, 1, iBreak - 1)
            If (szHour.Length < 2) Then szHour = szHour.PadLeft(2, "0"c)
            szMin = Mid(szTime, iBreak + 1, 2)
            If (szMin.Length < 2) Then szMin = szMin.PadLeft(2, "0"c)

            iHour = CInt(Val(szHour))
            iMin = CInt(Val(szMin))

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Drops the time of day and steps one day at a time until the weekday matches, which takes
    ''' at most six steps. The given date itself is returned when it already matches.
    ''' </summary>
    Private Function GetDateFromDay(ByVal dtDate As DateTime, _
                                    ByVal eDOW As System.DayOfWeek, _
                                    ByVal bBackwards As Boolean) As DateTime
        Dim dtReturn As DateTime
        'Simply finds the same time and date a number of days before or after the day of week given
        dtReturn = New DateTime(dtDate.Year, dtDate.Month, dtDate.Day)
        If (bBackwards = True) Then
            'Ensure we stop 
            While Not (dtReturn.DayOfWeek = eDOW)
                dtReturn = dtReturn.AddDays(-1)
            End While
        Else
            While Not (dtReturn.DayOfWeek = eDOW)
                dtReturn = dtReturn.AddDays(1)
            End While
        End If
        Return dtReturn
    End Function

    ''' <summary>
    ''' DayOfWeek counts from Sunday = 0. After the very first lookup, bBackwards stays True, so
    ''' every later lookup finds the latest matching weekday on or before dtNowDate.
    ''' </summary>
    Private Function IsValidTime(ByVal HH_From As Integer, ByVal MM_From As Integer, ByVal HH_To As Integer, ByVal MM_To As Integer, _
            ByVal dtNowDate As DateTime) As Boolean
        Dim iDayCount As Integer
        Dim dt_From As DateTime, dt_To As DateTime, iRow As Integer
        Dim bHasError As Boolean
        Dim bBackwards As Boolean = False
        'Check the current time compared to the restriction times
        'We will now compare both the the current day restriction
        'as well as previous days incase we have an overlap, we will 
        'only check the current day and the day before as we cannot be
        'more than 2 days in a row anyway as we are using high level 
        For iDayCount = 0 To 6
            'Check each day, we will wrap back to today
            For iRow = 1 To 2
                'Check each date
                dt_From = GetDateFromDay(dtNowDate, CType(iDayCount, DayOfWeek), bBackwards)
                'Check if the time restriction is on this day
                Dim bApply As Boolean = False
                bHasError = False
                Select Case dt_From.DayOfWeek
                    Case DayOfWeek.Monday : If (m_Mon = True) Then bApply = True
                    Case DayOfWeek.Tuesday : If (m_Tue = True) Then bApply = True
                    Case DayOfWeek.Wednesday : If (m_Wed = True) Then bApply = True
                    Case DayOfWeek.Thursday : If (m_Thr = True) Then bApply = True
                    Case DayOfWeek.Friday : If (m_Fri = True) Then bApply = True
                    Case DayOfWeek.Saturday : If (m_Sat = True) Then bApply = True
                    Case DayOfWeek.Sunday : If (m_Sun = True) Then bApply = True
                End Select
                If (bApply = True) Then
                    'See if the restriction crosses midnight and needs
                    'adding a day to the thing
                    If (HH_To < HH_From) Or (HH_To = HH_From And MM_To < MM_From) Then
                        dt_To = dt_From.AddDays(1)
                    Else
                        dt_To = dt_From
                    End If
                    Try
                        ' An hour above 23 or a minute above 59 throws here. That day is then
                        ' skipped rather than failing the whole check.
                        dt_From = New DateTime(dt_From.Year, dt_From.Month, dt_From.Day, HH_From, MM_From, 0)
                    Catch ex As Exception
                        'We will get here for example if we have enetered an invalid time
                        bHasError = True
                    End Try
                    Try
                        dt_To = New DateTime(dt_To.Year, dt_To.Month, dt_To.Day, HH_To, MM_To, 0)
                    Catch ex As Exception
                        bHasError = True
                    End Try
                    If (bHasError = False) Then
                        ' Both ends are inclusive. dtNowDate keeps its seconds, so 17:00:30
                        ' falls outside a window ending at 17:00.
                        If (dtNowDate >= dt_From And dtNowDate <= dt_To) Then
                            Return True
                        End If
                    End If
                End If
                'Once we have checked the current day, search backwards for overlaps
                bBackwards = True
            Next
        Next
        Return False
    End Function

    Public ReadOnly Property DaysText() As String
        Get
            Dim szDays As String = String.Empty, b As Boolean
            b = True
            If (m_Mon = True) Then szDays = szDays + "Mon," Else b = False
            If (m_Tue = True) Then szDays = szDays + "Tue," Else b = False
            If (m_Wed = True) Then szDays = szDays + "Wed," Else b = False
            If (m_Thr = True) Then szDays = szDays + "Thr," Else b = False
            If (m_Fri = True) Then szDays = szDays + "Fri," Else b = False
            If (m_Sat = True) Then szDays = szDays + "Sat," Else b = False
            If (m_Sun = True) Then szDays = szDays + "Sun" Else b = False
            ' All seven flags set replaces the list with "EveryDay". Mon, Tue and Sun alone
            ' give "Mon,Tue,Sun".
            If (b = True) Then szDays = "EveryDay"
            If (szDays.Length = 0) Then szDays = "Not On Any Day"
            ' The length is at least one here, thanks to the line above. This strips the comma
            ' left when Sunday is not set.
            If Mid(szDays, szDays.Length, 1) = "," Then szDays = Mid(szDays, 1, szDays.Length - 1)
            Return szDays
        End Get
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_ID = dbRec.LongValue("ID")
        ' The cast does not validate, so an unknown number is kept as it is.
        m_eRestrictionType = CType(dbRec.IntValue("RestrictionType"), eNumRestrictionTypes)
        m_TypeOffset = dbRec.LongValue("TypeOffset")
        m_LineNum = dbRec.LongValue("LineNum")
        ' This goes through the property so a null column still reads back as an empty string.
        Description = dbRec.StringValue("Description")
        m_Mon = dbRec.BoolValue("Mon")
        m_Tue = dbRec.BoolValue("Tue")
        m_Wed = dbRec.BoolValue("Wed")
        m_Thr = dbRec.BoolValue("Thr")
        m_Fri = dbRec.BoolValue("Fri")
        m_Sat = dbRec.BoolValue("Sat")
        m_Sun = dbRec.BoolValue("Sun")
        m_Enabled = dbRec.BoolValue("Enabled")
        m_StartTime = dbRec.StringValue("StartTime")
        m_EndTime = dbRec.StringValue("EndTime")
    End Sub

    Public Property Description() As String
        Get
            ' Callers never see Nothing, even before InitFromDatabase runs.
            If (m_szDescription Is Nothing) Then Return String.Empty
            Return m_szDescription
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property
End Class
