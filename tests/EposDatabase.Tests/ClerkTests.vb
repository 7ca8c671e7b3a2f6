''' <summary>
''' J20 and J21: clerks with their security levels, and clocking on and off. Clerk IDs 7000-7099.
''' </summary>
Public Class ClerkTests

    Friend Shared Sub AddClerk(ByVal lClerkID As Long, ByVal szName As String, ByVal lSignOnCode As Long, ByVal lLevel As Long)
        InsertRow(New cClerk, "ClerkID", lClerkID, "Description", szName, "SignOnCode", lSignOnCode, "SecurityLevel", lLevel, "TAJobCodes", "0307", "JobRate01", 9.5)
    End Sub

    <Fact>
    Public Sub ClerkIsSavedAndFoundWithItsSecurityLevel()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cClerkSecurity, "SecurityLevel", 70, "Description", "Supervisor",
               "Flags1", cRecordset.ConvertFlagToDecimal(True, False, False, False, False, True),
               "Flags4", cRecordset.ConvertFlagToDecimal(False, False, False, False, False, False, False, False, False, False, False, False, False, True))
        AddClerk(7001, "Ann", 7123, 70)

        Dim objRec As cClerkRec = New cClerk().FindCache(7001)
        Assert.Equal("Ann", objRec.Description)
        Assert.Equal(3, objRec.m_arrJobCodes(0))
        Assert.Equal(7, objRec.m_arrJobCodes(1))
        Dim objLevel As cClerkSecurityRec = New cClerkSecurity().GetClerkSecurity(objRec, Nothing)
        Assert.Equal("Supervisor", objLevel.m_szDescription)
        Assert.True(objLevel.m_bAllowedSalesMode)
        Assert.True(objLevel.m_bAllowedRefund)
        Assert.False(objLevel.m_bAllowedProgramMode)
        Assert.True(objLevel.m_bAllowRoomsCreditLimitOverride)
        ' A tablet till falls back to the main level when the hand-held level was never set.
        Dim objEcr As New cECRRec
        objEcr.EcrModel = cECRRec.eTillModels.eTabletPC
        Assert.Equal(70L, New cClerkSecurity().GetClerkSecurity(objRec, objEcr).m_lSecurityLevel)

        objRec.Description = "Anna"
        objRec.Update()
        Assert.Equal("Anna", New cClerk().FindCache(7001).Description)
        Assert.Equal(7001L, New cClerk().ClerkHasPin(0, 7123))
        Assert.Equal(-1L, New cClerk().ClerkHasPin(7001, 7123))
        ' The start-up test counts the seeded levels.
        Assert.True(New cClerkSecurity().DeleteALL("SecurityLevel=70"))
    End Sub

    <Fact>
    Public Sub ReservedClerksGetFixedSecurityAndUnknownLevelsNone()
        Dim szPath As String = TestDatabase.AppPath
        Dim objEngineer As New cClerkRec
        objEngineer.InitEngineerClerk()
        Dim objLevel As cClerkSecurityRec = New cClerkSecurity().GetClerkSecurity(objEngineer, Nothing)
        Assert.Equal("Engineer", objLevel.m_szDescription)
        Assert.True(objLevel.m_bAllowKioskManagement)
        Dim objKiosk As New cClerkRec
        objKiosk.InitKioskClerk()
        Assert.False(New cClerkSecurity().GetClerkSecurity(objKiosk, Nothing).m_bAllowKioskManagement)
        AddClerk(7002, "Bob", 0, 69)
        Assert.Null(New cClerkSecurity().GetClerkSecurity(New cClerk().FindCache(7002), Nothing))
        Assert.Null(New cClerk().FindCache(7099))
    End Sub

    <Fact>
    Public Sub ClockOnAndOffKeepsSessionsAndWritesTheBackOfficeFile()
        Dim szPath As String = TestDatabase.AppPath
        Dim dtOn As New DateTime(2024, 3, 4, 8, 30, 0)
        Dim objTA As New cTimeAttendance
        Dim objRec As cTimeAttendanceRec = objTA.LogonLogoff(7010, 10, 3, dtOn)
        Assert.Equal(cTimeAttendanceRec.eLogonLogOffType.eLogedOn, objRec.m_eCurrentType)
        Assert.True(objRec.m_bUpdated)
        objRec = New cTimeAttendance().LogonLogoff(7010, 10, 3, dtOn.AddHours(4))
        Assert.Equal(cTimeAttendanceRec.eLogonLogOffType.eLogedOff, objRec.m_eCurrentType)
        Assert.Equal(dtOn.AddHours(4), objRec.m_dtTimeOff)
        Assert.Equal(cTimeAttendanceRec.eLogonLogOffType.eLogedOff, New cTimeAttendance().TaStatus(7010, 0).m_eCurrentType)

        ' Session 2 is forgotten: the next swipe a day later closes it at TimeOn plus the tolerance
        ' and opens session 3.
        Call New cTimeAttendance().LogonLogoff(7010, 10, 4, dtOn.AddDays(1))
        objRec = New cTimeAttendance().LogonLogoff(7010, 10, 4, dtOn.AddDays(2))
        Assert.True(objRec.m_bWasNotClockedOFF)
        Assert.Equal(cTimeAttendanceRec.eLogonLogOffType.eLogedOn, objRec.m_eCurrentType)
        Assert.Equal(3L, New cTimeAttendance().LastSessionNo(7010))
        Assert.True(New cTimeAttendance().Find("ClerkID=7010 AND Session=2 AND NoClockOff=1", True))

        Dim objEcr As New cECRRec
        objEcr.EcrNo = 4
        objEcr.Description = "Bar"
        Dim objMem As New MemoryStream
        Dim objFs As New StreamWriter(objMem)
        Call New cTimeAttendance().CreateBackOfficeFile(objEcr, objFs)
        objFs.Flush()
        Dim szLines() As String = Text.Encoding.UTF8.GetString(objMem.ToArray()).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.StartsWith("0" & ChrW(31) & "4" & ChrW(31) & "Bar", szLines(0))
        Assert.Contains(String.Join(ChrW(31), {"26", "7010", "3", "240304", "0830", "240304", "1230", "1"}), szLines)
        Assert.Contains(String.Join(ChrW(31), {"26", "7010", "4", "240305", "0830", "240305", "1830", "2"}), szLines)

        Call New cTimeAttendance().ClearTAData()
        Assert.Equal(1L, New cTimeAttendance().Count("ID", "ClerkID=7010"))
    End Sub

End Class
