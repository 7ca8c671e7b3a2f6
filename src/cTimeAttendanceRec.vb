' Holds one clerk's clock-on and clock-off record with its breaks, formats its times for display,
' prices the shift from the clerk's job rate, and converts it to and from two delimited text
' formats and a database row. The times are plain Date fields, and an off time in year 1900 or
' earlier means the clerk has not clocked off yet; most properties that read the off time test for
' this first. ReplyString pairs with DecodeReplyString (comma-separated), and
' BackOfficeReplyString pairs with DecodeBackOfficeReplyString (ChrW(31)-separated with a leading
' 26 field), so the field order in each pair must change together. Breaks are appended through
' AddBreak into a growing array of nested break records that format their own times.
Option Strict On
Option Explicit On

Public Class cTimeAttendanceRec
    ''' <summary>
    ''' Both reply strings send this status as the integers 0, 1 and 2, and the decoders cast the
    ''' number straight back with CType, so reordering the members changes what a received value
    ''' means.
    ''' </summary>
    Enum eLogonLogOffType
        eNONE
        eLogedOn
        eLogedOff
    End Enum

    Public m_lClerkID As Long
    Public m_dtTimeOn As Date
    ''' <summary>
    ''' At its default (year 1), or any year up to 1900, this marks a shift not yet clocked off;
    ''' ClockedOnHours then measures up to the current time, and the display properties return empty
    ''' text or a placeholder.
    ''' </summary>
    Public m_dtTimeOff As Date
    Public m_lSession As Long
    Public m_bUpdated As Boolean
    Public m_eCurrentType As eLogonLogOffType
    Public m_bWasNotClockedOFF As Boolean
    Public m_bFound As Boolean
    ''' <summary>
    ''' Set only by DecodeReplyString when the clerk ID field cannot be converted; nothing in this
    ''' class clears it again.
    ''' </summary>
    Public m_bCommsError As Boolean
    Public m_lJobCode As Integer
    Public m_szEmployeeCode As String = String.Empty
    Public m_szEmployeeName As String = String.Empty
    Public m_lDataBaseID As Long
    ''' <summary>
    ''' Filled only from the database row; neither reply string carries it.
    ''' </summary>
    Public m_bNoClockOff As Boolean

    Public m_iOnEcr As Integer

    ''' <summary>
    ''' One break within the shift. As in the outer record, an off time in year 1900 or earlier
    ''' means the break is still open.
    ''' </summary>
    Public Class cTABreakRec
        Public m_dtBreakOn As Date
        Public m_dtBreakOff As Date

        ''' <summary>
        ''' Gives HH:MM and appends :SS only when the seconds are not zero, so 10:05:00 shows
        ''' "10:05" and 10:05:07 shows "10:05:07". No date part is included.
        ''' </summary>
        Public ReadOnly Property FormattedClockOn() As String
            Get
                Dim szRet As String

                szRet = String.Empty
                szRet = szRet & m_dtBreakOn.Hour.ToString.PadLeft(2, "0"c)
                szRet = szRet & ":"
                szRet = szRet & m_dtBreakOn.Minute.ToString.PadLeft(2, "0"c)
                Dim szSecs As String
                szSecs = m_dtBreakOn.Second.ToString.PadLeft(2, "0"c)
                If (szSecs = "00") Then
                    szSecs = String.Empty
                Else
                    szSecs = ":" & szSecs
                End If
                szRet = szRet & szSecs
                Return szRet
            End Get
        End Property

        Public ReadOnly Property FormattedHoursMins() As String
            Get
                Dim szHoursWorked As String = ""
                ' An open break returns an empty string rather than a running duration.
                If (m_dtBreakOff.Year > 1900) Then
                    Dim oSpan As TimeSpan = (m_dtBreakOff - m_dtBreakOn)
                    szHoursWorked = DoubleToTime(oSpan.TotalHours)
                End If
                Return szHoursWorked
            End Get
        End Property

        ''' <summary>
        ''' Reads the digits after the point as hundredths of an hour and turns them into minutes.
        ''' For example, 1.5 becomes "1.5", the fraction pads to 50, and 50/100*60 gives "1h 30m". A
        ''' value of 3 becomes "3." and gives "3h 00m". ToString uses the invariant culture, so the
        ''' decimal separator is always '.'.
        ''' </summary>
        Private Function DoubleToTime(ByVal dHours As Double) As String
            Dim szRet As String
            Dim szHours As String
            Dim iDecimal As Integer
            Dim iWholeNumber As Integer

            dHours = Math.Round(dHours, 2)
            szRet = dHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
            iDecimal = szRet.IndexOf(".")
            If (iDecimal = -1) Then
                szRet = szRet & "."
                iDecimal = szRet.IndexOf(".")
            End If
            szHours = szRet.Substring(0, iDecimal)
            iWholeNumber = CInt(Val(szRet.Substring(iDecimal + 1).PadRight(2, "0"c)))
            iWholeNumber = CInt((iWholeNumber / 100.0) * 60.0)
            szRet = szHours & "h "
            szRet = szRet & iWholeNumber.ToString.PadLeft(2, "0"c)
            szRet = szRet & "m"
            Return szRet
        End Function

        Public ReadOnly Property FormattedClockOff() As String
            Get
                Dim szRet As String

                szRet = ""
                ' An open break shows the dotted placeholder in place of a time.
                If (m_dtBreakOff.Year > 1900) Then
                    szRet = szRet & m_dtBreakOff.Hour.ToString.PadLeft(2, "0"c)
                    szRet = szRet & ":"
                    szRet = szRet & m_dtBreakOff.Minute.ToString.PadLeft(2, "0"c)
                    Dim szSecs As String
                    szSecs = m_dtBreakOff.Second.ToString.PadLeft(2, "0"c)
                    If (szSecs = "00") Then
                        szSecs = String.Empty
                    Else
                        szSecs = ":" & szSecs
                    End If
                    szRet = szRet & szSecs
                Else
                    szRet = "..:..:.."
                End If
                Return szRet
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Nothing until the first AddBreak call, and then one element longer after each call.
    ''' </summary>
    Public m_arrBreaks() As cTABreakRec

    Public Sub AddBreak(ByVal iStartDay As Integer, ByVal iStartMonth As Integer, ByVal iStartYear As Integer,
                        ByVal iStartHour As Integer, ByVal iStartMin As Integer, ByVal iStartSec As Integer,
                        ByVal iEndDay As Integer, ByVal iEndMonth As Integer, ByVal iEndYear As Integer,
                        ByVal iEndHour As Integer, ByVal iEndMin As Integer, ByVal iEndSec As Integer)
        Dim dtOn As Date
        Dim dtOff As Date
        Dim iIndex As Integer

        ' If the components do not form a valid date, the exception is swallowed and dtOn keeps
        ' its default year-1 value, but the break is still added.
        Try
            dtOn = New Date(iStartYear, iStartMonth, iStartDay, iStartHour, iStartMin, iStartSec)
        Catch ex As Exception

        End Try
        ' An invalid end leaves dtOff at year 1, so the break reads as open: FormattedClockOff
        ' shows the placeholder and FormattedHoursMins is empty.
        Try
            dtOff = New Date(iEndYear, iEndMonth, iEndDay, iEndHour, iEndMin, iEndSec)
        Catch ex As Exception

        End Try

        If (m_arrBreaks Is Nothing) Then
            iIndex = 0
        Else
            iIndex = m_arrBreaks.Length
        End If
        ' ReDim takes the new upper bound, so using the old length as that bound adds exactly one
        ' slot. A length of 2 becomes 3, and the new record goes into the last slot.
        ReDim Preserve m_arrBreaks(iIndex)
        m_arrBreaks(iIndex) = New cTABreakRec
        m_arrBreaks(iIndex).m_dtBreakOn = dtOn
        m_arrBreaks(iIndex).m_dtBreakOff = dtOff
    End Sub

#Region "Calculated properties"
    ''' <summary>
    ''' Multiplies ClockedOnHours by the rate for this record's job code, found in the clerk record
    ''' returned by cClerk.FindCache. For an open shift the hours run up to the current time, so the
    ''' cost keeps growing until clock-off.
    ''' </summary>
    Public ReadOnly Property CalcCost() As Double
        Get
            Dim dHours As Double = ClockedOnHours
            Dim oClk As New cClerk
            Dim oClkRec As cClerkRec
            Dim dCost As Double = 0.0
            Dim iJobCodeIndex As Integer

            ' Get rate for job
            If ((dHours > 0) AndAlso (m_lJobCode > 0) AndAlso (m_lClerkID > 0)) Then
                oClkRec = oClk.FindCache(m_lClerkID)
                If (Not (oClkRec Is Nothing)) Then
                    ' Each matching code overwrites dCost, so the last match wins. The rate for
                    ' the code at position i is read from m_arrJobRates at position i + 1. When no
                    ' code matches, the cost stays 0.
                    For iJobCodeIndex = 0 To (oClkRec.m_arrJobCodes.Length - 1)
                        If (oClkRec.m_arrJobCodes(iJobCodeIndex) = m_lJobCode) Then
                            dCost = oClkRec.m_arrJobRates(iJobCodeIndex + 1)
                        End If
                    Next
                End If
            End If
            ' For example, 2.5 hours at a rate of 12 gives 30.
            Return (dHours * dCost)
        End Get
    End Property

    ''' <summary>
    ''' Builds 20 fields separated by ChrW(31): the constant 26, then the same 19 fields as
    ''' ReplyString, in the same order.
    ''' </summary>
    Public Function BackOfficeReplyString() As String
        Dim szRet As String
        Dim iLogedOnStatus As Integer

        iLogedOnStatus = CInt(m_eCurrentType)

        ' DecodeBackOfficeReplyString skips index 0, so this leading field is what shifts every
        ' other field one place to the right compared with ReplyString.
        szRet = CStr(26) & ChrW(31)
        szRet = szRet & m_lClerkID & ChrW(31)
        szRet = szRet & m_dtTimeOn.Day & ChrW(31)
        szRet = szRet & m_dtTimeOn.Month & ChrW(31)
        szRet = szRet & m_dtTimeOn.Year & ChrW(31)
        szRet = szRet & m_dtTimeOn.Hour & ChrW(31)
        szRet = szRet & m_dtTimeOn.Minute & ChrW(31)
        szRet = szRet & m_dtTimeOn.Second & ChrW(31)
        szRet = szRet & m_dtTimeOff.Day & ChrW(31)
        szRet = szRet & m_dtTimeOff.Month & ChrW(31)
        szRet = szRet & m_dtTimeOff.Year & ChrW(31)
        szRet = szRet & m_dtTimeOff.Hour & ChrW(31)
        szRet = szRet & m_dtTimeOff.Minute & ChrW(31)
        szRet = szRet & m_dtTimeOff.Second & ChrW(31)
        szRet = szRet & m_lSession & ChrW(31)
        ' Booleans are written as "True" or "False", which CBool reads back in the decoders.
        szRet = szRet & m_bUpdated & ChrW(31)
        szRet = szRet & iLogedOnStatus & ChrW(31)
        szRet = szRet & m_bWasNotClockedOFF & ChrW(31)
        szRet = szRet & m_lJobCode & ChrW(31)
        szRet = szRet & m_lDataBaseID

        Return szRet
    End Function

    ''' <summary>
    ''' Writes 19 comma-separated fields. Each date is written as day, month, year, hour, minute,
    ''' second, and the status goes out as its integer value. Employee code, name, break data and
    ''' m_bNoClockOff are not included.
    ''' </summary>
    Public Function ReplyString() As String
        Dim szRet As String = ""
        Dim iLogedOnStatus As Integer

        iLogedOnStatus = CInt(m_eCurrentType)

        szRet = szRet & m_lClerkID & ","
        szRet = szRet & m_dtTimeOn.Day & ","
        szRet = szRet & m_dtTimeOn.Month & ","
        szRet = szRet & m_dtTimeOn.Year & ","
        szRet = szRet & m_dtTimeOn.Hour & ","
        szRet = szRet & m_dtTimeOn.Minute & ","
        szRet = szRet & m_dtTimeOn.Second & ","
        szRet = szRet & m_dtTimeOff.Day & ","
        szRet = szRet & m_dtTimeOff.Month & ","
        szRet = szRet & m_dtTimeOff.Year & ","
        szRet = szRet & m_dtTimeOff.Hour & ","
        szRet = szRet & m_dtTimeOff.Minute & ","
        szRet = szRet & m_dtTimeOff.Second & ","
        szRet = szRet & m_lSession & ","
        szRet = szRet & m_bUpdated & ","
        szRet = szRet & iLogedOnStatus & ","
        szRet = szRet & m_bWasNotClockedOFF & ","
        szRet = szRet & m_lJobCode & ","
        szRet = szRet & m_lDataBaseID

        Return szRet
    End Function

    ''' <summary>
    ''' Uses the current time as the end of an open shift. For example, clocked on at 08:00 with no
    ''' clock-off and read at 10:30, it returns 2.5.
    ''' </summary>
    Public ReadOnly Property ClockedOnHours() As Double
        Get
            Dim dtOff As Date = m_dtTimeOff
            If (dtOff.Year <= 1900) Then
                dtOff = Date.Now
            End If
            Return (dtOff - m_dtTimeOn).TotalHours
        End Get
    End Property

    Public ReadOnly Property TimeOnString() As String
        Get
            Dim szRet As String

            ' Four digits with no separator: 9:05 gives "0905".
            szRet = String.Empty & m_dtTimeOn.Hour.ToString.PadLeft(2, "0"c)
            szRet = szRet & m_dtTimeOn.Minute.ToString.PadLeft(2, "0"c)

            Return szRet
        End Get
    End Property

    Public ReadOnly Property DateOnString() As String
        Get
            Dim szRet As String
            Dim iYear As Integer

            szRet = String.Empty
            iYear = m_dtTimeOn.Year
            ' Years after 2000 lose their century, so the result is YYMMDD. Years 2000 and earlier
            ' keep all four digits, which makes the string two characters longer.
            If (iYear > 2000) Then iYear = iYear - 2000
            szRet = szRet & iYear.ToString.PadLeft(2, "0"c)
            szRet = szRet & m_dtTimeOn.Month.ToString.PadLeft(2, "0"c)
            szRet = szRet & m_dtTimeOn.Day.ToString.PadLeft(2, "0"c)

            Return szRet
        End Get
    End Property

    Public ReadOnly Property TimeOffString() As String
        Get
            Dim szRet As String

            szRet = String.Empty
            ' Returns an empty string while the shift is still open.
            If (m_dtTimeOff.Year > 1900) Then
                szRet = szRet & m_dtTimeOff.Hour.ToString.PadLeft(2, "0"c)
                szRet = szRet & m_dtTimeOff.Minute.ToString.PadLeft(2, "0"c)
            End If

            Return szRet
        End Get
    End Property

    Public ReadOnly Property DateOffString() As String
        Get
            Dim szRet As String
            Dim iYear As Integer

            szRet = String.Empty
            If (m_dtTimeOff.Year > 1900) Then
                iYear = m_dtTimeOff.Year
                If (iYear > 2000) Then iYear = iYear - 2000
                szRet = szRet & iYear.ToString.PadLeft(2, "0"c)
                szRet = szRet & m_dtTimeOff.Month.ToString.PadLeft(2, "0"c)
                szRet = szRet & m_dtTimeOff.Day.ToString.PadLeft(2, "0"c)
            End If

            Return szRet
        End Get
    End Property

    ''' <summary>
    ''' For example, a shift from 08:00 to 16:45 gives 8.75 hours, and DoubleToTime turns that into
    ''' "8h 45m". An open shift returns an empty string.
    ''' </summary>
    Public ReadOnly Property FormattedHoursMins() As String
        Get
            Dim szHoursWorked As String = ""
            If (m_dtTimeOff.Year > 1900) Then
                Dim oSpan As TimeSpan = (m_dtTimeOff - m_dtTimeOn)
                szHoursWorked = DoubleToTime(oSpan.TotalHours)
            End If
            Return szHoursWorked
        End Get
    End Property

    ''' <summary>
    ''' Same algorithm as the break's version. Rounding to two places first means 20 minutes
    ''' (0.333... hours) becomes 0.33, and 33/100*60 = 19.8, which CInt rounds to "0h 20m". A single
    ''' fraction digit is padded, so 2.1 reads as 10 hundredths and gives "2h 06m".
    ''' </summary>
    Private Function DoubleToTime(ByVal dHours As Double) As String
        Dim szRet As String
        Dim szHours As String
        Dim iDecimal As Integer
        Dim iWholeNumber As Integer

        dHours = Math.Round(dHours, 2)
        szRet = dHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
        iDecimal = szRet.IndexOf(".")
        If (iDecimal = -1) Then
            szRet = szRet & "."
            iDecimal = szRet.IndexOf(".")
        End If
        szHours = szRet.Substring(0, iDecimal)
        iWholeNumber = CInt(Val(szRet.Substring(iDecimal + 1).PadRight(2, "0"c)))
        iWholeNumber = CInt((iWholeNumber / 100.0) * 60.0)
        szRet = szHours & "h "
        szRet = szRet & iWholeNumber.ToString.PadLeft(2, "0"c)
        szRet = szRet & "m"
        Return szRet
    End Function

    ''' <summary>
    ''' Returns 0 for an open shift, so callers cannot tell it apart from a zero-length shift.
    ''' </summary>
    Public ReadOnly Property TotalMins() As Double
        Get
            Dim dRet As Double = 0

            If (m_dtTimeOff.Year > 1900) Then
                dRet = (m_dtTimeOff - m_dtTimeOn).TotalMinutes
            End If
            Return dRet
        End Get
    End Property

    ' Removes the seconds part
    Public ReadOnly Property TimeOn_NoSeconds() As Date
        Get
            ' Starts from the raw value so that it is returned unchanged if the rebuild throws.
            ' Rebuilding from the components also drops milliseconds.
            Dim dtRet As Date = m_dtTimeOn

            Try
                dtRet = New Date(m_dtTimeOn.Year, m_dtTimeOn.Month, m_dtTimeOn.Day, m_dtTimeOn.Hour, m_dtTimeOn.Minute, 0)
            Catch ex As Exception

            End Try
            Return dtRet
        End Get
    End Property

    ''' <summary>
    ''' Has no open-shift check: an unset off time comes back as year 1 at midnight.
    ''' </summary>
    Public ReadOnly Property TimeOff_NoSeconds() As Date
        Get
            Dim dtRet As Date = m_dtTimeOff

            Try
                dtRet = New Date(m_dtTimeOff.Year, m_dtTimeOff.Month, m_dtTimeOff.Day, m_dtTimeOff.Hour, m_dtTimeOff.Minute, 0)
            Catch ex As Exception

            End Try
            Return dtRet
        End Get
    End Property

    ''' <summary>
    ''' Works on the truncated times, so the span is a whole number of minutes. From 08:15:40 to
    ''' 16:47:10 the span is 08:15 to 16:47, which gives "8 Hours 32 Mins". Each unit is singular at
    ''' 1 and left out at 0, so a span of one day and two hours gives "1 Day 2 Hours".
    ''' </summary>
    Public ReadOnly Property FormattedHoursMinsWorked() As String
        Get
            Dim szHoursWorked As String = String.Empty
            If (m_dtTimeOff.Year > 1900) Then
                Dim oSpan As TimeSpan = (TimeOff_NoSeconds - TimeOn_NoSeconds)
                If (oSpan.Days > 0) Then
                    If (szHoursWorked.Length > 0) Then szHoursWorked = szHoursWorked & " "
                    szHoursWorked = szHoursWorked & oSpan.Days & " Day"
                    If (oSpan.Days > 1) Then szHoursWorked = szHoursWorked & "s"
                End If
                If (oSpan.Hours > 0) Then
                    If (szHoursWorked.Length > 0) Then szHoursWorked = szHoursWorked & " "
                    szHoursWorked = szHoursWorked & oSpan.Hours & " Hour"
                    If (oSpan.Hours > 1) Then szHoursWorked = szHoursWorked & "s"
                End If
                If (oSpan.Minutes > 0) Then
                    If (szHoursWorked.Length > 0) Then szHoursWorked = szHoursWorked & " "
                    szHoursWorked = szHoursWorked & oSpan.Minutes & " Min"
                    If (oSpan.Minutes > 1) Then szHoursWorked = szHoursWorked & "s"
                End If
                If (oSpan.Seconds > 0) Then
                    If (szHoursWorked.Length > 0) Then szHoursWorked = szHoursWorked & " "
                    szHoursWorked = szHoursWorked & oSpan.Seconds & " Sec"
                    If (oSpan.Seconds > 1) Then szHoursWorked = szHoursWorked & "s"
                End If
                ' A span of zero, or a negative span where the off time is before the on time,
                ' adds no parts, so this fallback text is returned.
                If (szHoursWorked.Length = 0) Then
                    szHoursWorked = "0 Hours 0 Mins"
                End If
            End If
            Return szHoursWorked
        End Get
    End Property

    ''' <summary>
    ''' Gives DD-MM HH:MM, with :SS added only when the seconds are not zero. The year is not shown.
    ''' </summary>
    Public ReadOnly Property FormattedClockOn() As String
        Get
            Dim szRet As String

            szRet = String.Empty
            szRet = szRet & m_dtTimeOn.Day.ToString.PadLeft(2, "0"c)
            szRet = szRet & "-"
            szRet = szRet & m_dtTimeOn.Month.ToString.PadLeft(2, "0"c)
            szRet = szRet & " "
            szRet = szRet & m_dtTimeOn.Hour.ToString.PadLeft(2, "0"c)
            szRet = szRet & ":"
            szRet = szRet & m_dtTimeOn.Minute.ToString.PadLeft(2, "0"c)
            Dim szSecs As String
            szSecs = m_dtTimeOn.Second.ToString.PadLeft(2, "0"c)
            If (szSecs = "00") Then
                szSecs = String.Empty
            Else
                szSecs = ":" & szSecs
            End If
            szRet = szRet & szSecs
            Return szRet
        End Get
    End Property

    Public ReadOnly Property FormattedClockOff() As String
        Get
            Dim szRet As String

            szRet = ""
            If (m_dtTimeOff.Year > 1900) Then

                ' Format day
                szRet = szRet & m_dtTimeOff.Day.ToString.PadLeft(2, "0"c)
                szRet = szRet & "-"

                ' Format month
                szRet = szRet & m_dtTimeOff.Month.ToString.PadLeft(2, "0"c)

                ' Add spacer
                szRet = szRet & " "

                ' Format Time
                szRet = szRet & m_dtTimeOff.Hour.ToString.PadLeft(2, "0"c)
                szRet = szRet & ":"
                szRet = szRet & m_dtTimeOff.Minute.ToString.PadLeft(2, "0"c)
                Dim szSecs As String
                szSecs = m_dtTimeOff.Second.ToString.PadLeft(2, "0"c)
                If (szSecs = "00") Then
                    szSecs = String.Empty
                Else
                    szSecs = ":" & szSecs
                End If
                szRet = szRet & szSecs
            Else
                ' An open shift shows this text instead of a time.
                szRet = "NO CLOCKOFF"
            End If
            Return szRet
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Reverses ReplyString: index 0 is the clerk ID, 1–6 and 7–12 are the day, month, year, hour,
    ''' minute and second of the on and off times, then session, updated, status, not-clocked-off
    ''' and job code, with an optional database ID at 18.
    ''' </summary>
    Public Sub DecodeReplyString(ByVal szData As String)
        Dim arrParts() As String
        Dim dtDate As Date
        Dim bErr As Boolean = False

        arrParts = szData.Split(CChar(","))

        ' Only the clerk ID is guarded. If it fails to convert, the clerk ID is zeroed,
        ' m_bCommsError is set and every other field keeps its earlier value.
        Try
            m_lClerkID = CLng(arrParts(0))
        Catch ex As Exception
            m_lClerkID = 0
            m_bCommsError = True
            bErr = True
        End Try

        If (Not bErr) Then
            ' Conversion errors, and strings with fewer than 18 parts, raise exceptions to the
            ' caller here. An open shift still round-trips: its off time was written as
            ' 1,1,1,0,0,0, which rebuilds the same year-1 date, so the year-1900 test still treats
            ' it as open.
            dtDate = New Date(CInt(arrParts(3)), CInt(arrParts(2)), CInt(arrParts(1)), CInt(arrParts(4)), CInt(arrParts(5)), CInt(arrParts(6)))
            m_dtTimeOn = dtDate
            dtDate = New Date(CInt(arrParts(9)), CInt(arrParts(8)), CInt(arrParts(7)), CInt(arrParts(10)), CInt(arrParts(11)), CInt(arrParts(12)))
            m_dtTimeOff = dtDate
            m_lSession = CLng(arrParts(13))
            m_bUpdated = CBool(arrParts(14))
            m_eCurrentType = CType(CInt(arrParts(15)), eLogonLogOffType)        ' eLogonLogOffType
            m_bWasNotClockedOFF = CBool(arrParts(16))
            m_lJobCode = CInt(arrParts(17))
            ' Older 18-field strings are accepted, and in that case m_lDataBaseID keeps its
            ' earlier value.
            If (arrParts.Length > 18) Then
                m_lDataBaseID = CLng(arrParts(18))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reverses BackOfficeReplyString. Index 0 (the 26 field) is ignored and fields 1–19 map in the
    ''' same order as in DecodeReplyString. All 20 parts are required, and any conversion error
    ''' raises an exception to the caller.
    ''' </summary>
    Public Sub DecodeBackOfficeReplyString(ByVal szData As String)
        Dim arrParts() As String
        Dim dtDate As Date

        arrParts = szData.Split(ChrW(31))
        m_lClerkID = CLng(arrParts(1))
        dtDate = New Date(CInt(arrParts(4)), CInt(arrParts(3)), CInt(arrParts(2)), CInt(arrParts(5)), CInt(arrParts(6)), CInt(arrParts(7)))
        m_dtTimeOn = dtDate
        dtDate = New Date(CInt(arrParts(10)), CInt(arrParts(9)), CInt(arrParts(8)), CInt(arrParts(11)), CInt(arrParts(12)), CInt(arrParts(13)))
        m_dtTimeOff = dtDate
        m_lSession = CLng(arrParts(14))
        m_bUpdated = CBool(arrParts(15))
        m_eCurrentType = CType(CInt(arrParts(16)), eLogonLogOffType)        ' eLogonLogOffType
        m_bWasNotClockedOFF = CBool(arrParts(17))
        m_lJobCode = CInt(arrParts(18))
        m_lDataBaseID = CLng(arrParts(19))
    End Sub

    ''' <summary>
    ''' Loads only the stored columns. The status, updated, not-clocked-off and break fields keep
    ''' their current values, and m_bNoClockOff, which neither reply string carries, can only be set
    ''' here.
    ''' </summary>
    Public Sub InitFromDataBase(ByVal objRec As cRecordset)
        m_lClerkID = objRec.LongValue("ClerkID")
        m_dtTimeOn = objRec.DateValue("TimeOn")
        m_dtTimeOff = objRec.DateValue("TimeOff")
        m_lSession = objRec.LongValue("Session")
        m_lJobCode = CInt(objRec.LongValue("JobCode"))
        m_lDataBaseID = objRec.LongValue("ID")
        m_bNoClockOff = objRec.BoolValue("NoClockOff")
    End Sub

End Class
