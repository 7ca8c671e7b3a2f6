''' <summary>
''' Recordset over the TimeAttendance table, one row per clerk session. A session counts as open
''' while its TimeOff year is 1900 or earlier, and every method here tests TimeOff that way.
''' </summary>
Public Class cTimeAttendance
    Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances and filled by the first constructor only, so every instance
    ''' reports the same field and index layout.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Writes a header line starting with 0, then one line per row starting with 26, fields
    ''' separated by ChrW(31). Write errors are swallowed, and the returned count includes only
    ''' rows whose line was written.
    ''' </summary>
    Public Function CreateBackOfficeFile(cThisEcr As cECRRec, objFs As System.IO.StreamWriter) As Long
        Dim sLine As New System.Text.StringBuilder
        Dim lCount As Long = 0
        Dim TARec As cTimeAttendanceRec
        Try
            ' Header fields are 0, till number, till description, today's date and the short
            ' time.
            Dim dtNow As DateTime = DateTime.Now
            objFs.WriteLine("0" & ChrW(31) & cThisEcr.EcrNo & ChrW(31) & cThisEcr.Description & ChrW(31) & cUtilities.FormatDateString(dtNow, False, "/") & ChrW(31) & dtNow.ToShortTimeString)
        Catch exc As Exception
        End Try

        TARec = New cTimeAttendanceRec
        If Find("", True) = True Then
            Do While EOF = False
                'read and write clerk recs
                TARec.InitFromDataBase(Me)
                ' One builder is reused for every row, so it must be emptied first or lines
                ' would run together.
                sLine.Remove(0, sLine.Length)
                'Export format: 26^ClerkID^JobCode^sDateOn^sTimeOn^sDateOff^sTimeOff^Session
                sLine.Append(26)
                sLine.Append(ChrW(31))
                sLine.Append(TARec.m_lClerkID)
                sLine.Append(ChrW(31))

                sLine.Append(TARec.m_lJobCode)
                sLine.Append(ChrW(31))

                sLine.Append(TARec.DateOnString)
                sLine.Append(ChrW(31))
                sLine.Append(TARec.TimeOnString)
                sLine.Append(ChrW(31))

                sLine.Append(TARec.DateOffString)
                sLine.Append(ChrW(31))
                sLine.Append(TARec.TimeOffString)
                sLine.Append(ChrW(31))

                sLine.Append(TARec.m_lSession)
                Try
                    objFs.WriteLine(sLine.ToString)
                    lCount += 1
                Catch exc As Exception
                End Try
                MoveNext()
            Loop
        End If
        ' Runs whether or not any row was found.
        Close()
        Return lCount
    End Function



    Public Overrides ReadOnly Property IndexInfo() As EposDatabase.cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As EposDatabase.cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As EposDatabase.cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Overrides Sub UpdateCache()
    End Sub

    Public Sub New()
        MyBase.New()
        TableName = "TimeAttendance"
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New EposDatabase.cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("ClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("TimeOn", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, String.Empty)
            AddField("TimeOff", cFieldInfo.enumdbFieldType.DateTime, 0, 40, False, String.Empty)
            AddField("Session", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("NoClockOff", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            AddField("JobCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
        End If

        ' The lookups below filter on ClerkID and Session, matching this index.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New EposDatabase.cCollection
            Dim KeyValues As String() = {"ClerkID", "Session"}
            AddIndex(1, KeyValues, False)
        End If

    End Sub

    ''' <summary>
    ''' Deletes every closed session (TimeOff year after 1900). Open sessions stay, so clerks
    ''' still clocked on are kept. IDs are gathered first and deleted only after Close, so the
    ''' scan never runs over rows being removed.
    ''' </summary>
    Public Sub ClearTAData()
        Dim TARec As New cTimeAttendanceRec
        Dim colIDs As New ArrayList

        If Me.Find("", False) Then
            Do While EOF = False
                TARec.InitFromDataBase(Me)
                If TARec.m_dtTimeOff.Year > 1900 Then
                    colIDs.Add(Fields("ID"))
                End If
                MoveNext()
            Loop
        End If
        Close()

        For lCount As Integer = 0 To colIDs.Count - 1
            DeleteALL("ID=" & colIDs(lCount))
        Next
        colIDs.Clear()
    End Sub

    ''' <summary>
    ''' Read-only status of the clerk's latest session; nothing is written. With a tolerance
    ''' above zero, a latest session whose TimeOn is more than that many hours back is reported
    ''' logged off with m_bWasNotClockedOFF set. For example, TimeOn 08:00, now 17:30 and
    ''' tolerance 8 gives 9.5 hours and sets the flag.
    ''' </summary>
    Public Function TaStatus(lClerkID As Long, dHoursTolerance As Double) As cTimeAttendanceRec
        Dim tRec As New cTimeAttendanceRec
        'Does clerk have an open login?
        Dim lSession As Long = LastSessionNo(lClerkID)
        ' Seconds are dropped so elapsed hours count whole minutes.
        Dim dtCur As DateTime = Date.Now
        Dim dtNow As New DateTime(dtCur.Year, dtCur.Month, dtCur.Day, dtCur.Hour, dtCur.Minute, 0)
        If Me.Find("ClerkID=" & lClerkID & " AND Session=" & lSession, False) Then
            tRec.InitFromDataBase(Me)
            If tRec.m_dtTimeOff.Year > 1900 Then
                'He is unlogged on, time to the next session
                tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOff
            Else
                'He is logged on.
                tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOn
            End If
            If dHoursTolerance > 0 Then
                If (dtNow - tRec.m_dtTimeOn).TotalHours > dHoursTolerance Then
                    'This clerk was forgotten and past the logoff time to consider....
                    'Add a signal in the return.
                    tRec.m_bWasNotClockedOFF = True
                    tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOff
                End If
            End If
            tRec.m_bFound = True
        Else
            tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOff
            tRec.m_lSession = 0
        End If
        Close()
        Return tRec
    End Function

    ''' <summary>
    ''' Toggles the clerk. A closed latest session leads to a new session Ses+1, and an open one
    ''' is closed at dtDate. If the open session is older than the tolerance, it is closed at
    ''' TimeOn plus the tolerance with NoClockOff set, and a new session starts at dtDate, so
    ''' the clerk stays logged on.
    ''' </summary>
    Public Function LogonLogoff(lClerkID As Long, dHoursTolerance As Double, lJobCode As Long, dtDate As Date) As cTimeAttendanceRec
        'Sigh, no one will tell me what this function will be used for, so I have to put in options to support
        'this function.....
        Dim tRec As New cTimeAttendanceRec
        'Does clerk have an open login?
        Dim Ses As Long = LastSessionNo(lClerkID)
        If Me.Find("ClerkID=" & lClerkID & " AND Session=" & Ses, False) Then
            tRec.InitFromDataBase(Me)
            If tRec.m_dtTimeOff.Year > 1900 Then
                'He is unlogged on, time to the next session
                Me.AddNew()
                Fields("Session") = Ses + 1
                Fields("ClerkID") = lClerkID
                Fields("TimeOn") = dtDate
                Fields("JobCode") = lJobCode
                tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOn
                tRec.InitFromDataBase(Me)
                tRec.m_bUpdated = Update()
                Close()
            Else
                'He is logged on.
                'Has clerk been logged on for the maximum hours?
                Dim dtOriginalTimeOff As DateTime = tRec.m_dtTimeOn
                If dHoursTolerance > 0 Then
                    ' For example, TimeOn 08:00, tolerance 10 and dtDate 09:00 the next day
                    ' gives 25 hours, so the old session closes at 18:00 and a new one opens
                    ' at 09:00.
                    If (dtDate - tRec.m_dtTimeOn).TotalHours > dHoursTolerance Then
                        'This clerk was forgotten and past the logoff time to consider....
                        'Add a signal in the return.
                        tRec.m_bWasNotClockedOFF = True
                        'Make sure we count the correct hours, if we auto log off then the time off should be
                        'the time on plus the hours tolerance.
                        dtOriginalTimeOff = dtOriginalTimeOff.AddHours(dHoursTolerance)
                        'We need to log him on again now because he will no longer be logged on...
                        Dim c As New cTimeAttendance
                        ' A second recordset inserts the new session because Me is still on
                        ' the old row, which is edited below.
                        If c.Open("Select * From " & TableName, False) Then
                            c.AddNew()
                            c.Fields("Session") = Ses + 1
                            c.Fields("ClerkID") = lClerkID
                            c.Fields("TimeOn") = dtDate
                            c.Fields("JobCode") = lJobCode
                            tRec.InitFromDataBase(c)
                            c.Update()
                        End If
                        c.Close()
                    End If
                End If
                ' On a normal log off the session ends at the time passed in.
                If tRec.m_bWasNotClockedOFF = False Then
                    dtOriginalTimeOff = dtDate
                End If
                Me.Edit()
                Me.Fields("NoClockOff") = tRec.m_bWasNotClockedOFF
                Me.Fields("TimeOff") = dtOriginalTimeOff
                'If clerk has NOT been logged on for the maximum, then he will be logged off
                'Otherwise he remains logged on...
                If tRec.m_bWasNotClockedOFF = False Then
                    tRec.InitFromDataBase(Me)
                    tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOff
                Else
                    tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOn
                End If
                tRec.m_bUpdated = Update()
                Close()
            End If
        Else
            ' The clerk has no rows yet, so the first session is numbered 1.
            Me.AddNew()
            Fields("Session") = 1
            Fields("ClerkID") = lClerkID
            Fields("TimeOn") = dtDate
            Fields("JobCode") = lJobCode
            tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOn
            tRec.InitFromDataBase(Me)
            tRec.m_bUpdated = Update()
            Close()
        End If
        Close()
        Return tRec
    End Function
    ''' <summary>
    ''' Closes the latest session at dtDate only if it is still open. Otherwise nothing is
    ''' written and a new, empty record is returned.
    ''' </summary>
    Public Function LogOff(lClerkID As Long, dHoursTolerance As Double, lJobCode As Long, dtDate As Date) As cTimeAttendanceRec
        'Sigh, no one will tell me what this function will be used for, so I have to put in options to support
        'this function.....
        Dim tRec As New cTimeAttendanceRec
        'Does clerk have an open login?
        Dim Ses As Long = LastSessionNo(lClerkID)
        If Me.Find("ClerkID=" & lClerkID & " AND Session=" & Ses, False) Then
            tRec.InitFromDataBase(Me)
            If tRec.m_dtTimeOff.Year <= 1900 Then
                'He is logged on.
                Me.Edit()
                Me.Fields("NoClockOff") = tRec.m_bWasNotClockedOFF
                Me.Fields("TimeOff") = dtDate
                tRec.InitFromDataBase(Me)
                tRec.m_bUpdated = Update()
                Close()
                tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOff
            End If
        End If
        Close()
        Return tRec
    End Function
    ''' <summary>
    ''' Always leaves the clerk with an open session. A session already open is closed at dtDate
    ''' with NoClockOff set before the new one starts, and m_bUpdated reports the close, not the
    ''' insert.
    ''' </summary>
    Public Function LogOn(lClerkID As Long, dHoursTolerance As Double, lJobCode As Long, dtDate As Date) As cTimeAttendanceRec
        Dim tRec As New cTimeAttendanceRec
        'Does clerk have an open login?
        Dim Ses As Long = LastSessionNo(lClerkID)
        If Me.Find("ClerkID=" & lClerkID & " AND Session=" & Ses, False) Then
            tRec.InitFromDataBase(Me)
            If tRec.m_dtTimeOff.Year > 1900 Then
                'He is unlogged on, time to the next session
                Me.AddNew()
                Fields("Session") = Ses + 1
                Fields("ClerkID") = lClerkID
                Fields("TimeOn") = dtDate
                Fields("JobCode") = lJobCode
                tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOn
                tRec.InitFromDataBase(Me)
                tRec.m_bUpdated = Update()
                Close()
            Else
                'He is logged on.
                'Clockoff him and then clock him on...
                Me.Edit()
                Me.Fields("NoClockOff") = True
                Me.Fields("TimeOff") = dtDate
                tRec.m_bUpdated = Update()
                Close()
                'Start a new session
                Dim c As New cTimeAttendance
                If c.Open("Select * From " & TableName, False) Then
                    c.AddNew()
                    c.Fields("Session") = Ses + 1
                    c.Fields("ClerkID") = lClerkID
                    c.Fields("TimeOn") = dtDate
                    c.Fields("JobCode") = lJobCode
                    tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOn
                    tRec.InitFromDataBase(c)
                    c.Update()
                End If
                c.Close()
            End If
        Else
            Me.AddNew()
            Fields("Session") = 1
            Fields("ClerkID") = lClerkID
            Fields("TimeOn") = dtDate
            Fields("JobCode") = lJobCode
            tRec.m_eCurrentType = cTimeAttendanceRec.eLogonLogOffType.eLogedOn
            tRec.InitFromDataBase(Me)
            tRec.m_bUpdated = Update()
            Close()
        End If
        Return tRec
    End Function
    ''' <summary>
    ''' Returns the highest Session for the clerk, or 1 when MaxNo returns 0. Callers then look
    ''' up session 1 and, finding no row, insert session 1 themselves.
    ''' </summary>
    Public Function LastSessionNo(lClerkID As Long) As Long
        Dim LastSes As Long = MaxNo("Session", "ClerkID=" & lClerkID)
        If LastSes = 0 Then LastSes = 1
        Return LastSes
    End Function
End Class
