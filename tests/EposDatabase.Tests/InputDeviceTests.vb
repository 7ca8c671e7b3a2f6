''' <summary>
''' Card swipes, keyboard wedges, scanners and serial readers: D11 to D15, D20 to D24.
''' </summary>
Public Class InputDeviceTests

    ''' <summary>
    ''' Saves one card rule through the table as the rule editor does (rule numbers 9101 up).
    ''' </summary>
    Private Shared Sub AddRule(ByVal lRuleNo As Long, ByVal eType As cMagCardConfig.eNumCardTypes, ByVal szContains As String, ByVal iStart As Integer, ByVal iEnd As Integer, ByVal iOffsetStart As Integer, ByVal iOffsetEnd As Integer)
        Dim objTable As New cMagCardConfig
        Assert.True(objTable.Open("Select * From MagCardConfig Where RuleNo=" & lRuleNo, False))
        If objTable.EOF Then objTable.AddNew() Else objTable.Edit()
        For Each szField As String In New String() {"TrackNo", "TrackForOffset", "ReaderType", "TrackForOffset2", "OffsetStartCheck2", "OffsetEndCheck2", "OffsetRangeFrom", "OffsetRangeTo", "TrackForVLAN", "VLANStartCheck", "VLANEndCheck", "FixedLengthOf", "NFCEncoding"}
            objTable.Fields(szField) = 0
        Next
        objTable.Fields("RuleNo") = lRuleNo
        objTable.Fields("Description") = "Rule " & lRuleNo
        objTable.Fields("RuleType") = CInt(eType)
        objTable.Fields("ContainsString") = szContains
        objTable.Fields("StartCheck") = iStart
        objTable.Fields("EndCheck") = iEnd
        objTable.Fields("OffsetStartCheck") = iOffsetStart
        objTable.Fields("OffsetEndCheck") = iOffsetEnd
        objTable.Fields("RuleDisabled") = False
        Assert.True(objTable.Update())
        objTable.Close()
    End Sub

    <Fact>
    Public Sub CardRulesClassifyASwipeAndAKeyedNumber()
        Dim szPath As String = TestDatabase.AppPath
        AddRule(9101, cMagCardConfig.eNumCardTypes.eClerkLogon, "777", 1, 3, 4, 8)
        AddRule(9102, cMagCardConfig.eNumCardTypes.eOpenTab, "TAB", 1, 3, 4, 6)
        Dim objConfig As New cMagCardConfig
        objConfig.Cache()
        Dim objEcr As New cECRRec
        Dim szT1 As String = Nothing, szT2 As String = "77712345=2512", szT3 As String = Nothing
        Dim objResult As cMagCardConfig.cGetCardTypeResult = objConfig.GetCardType(szPath, cKeyboardWedge.ReaderTypes.eMagCard, szT1, szT2, szT3, objEcr, cMagCardConfig.eNumCardTypes.eNone)
        Assert.Equal(cMagCardConfig.eNumCardTypes.eClerkLogon, objResult.m_eCardType)
        Assert.Equal(9101L, objResult.m_lRuleNo)
        Assert.Equal("12345", objConfig.OffsetString)
        Assert.Equal("", szT1)

        Dim objManual As cMagCardConfig.cCheckManualEntry = objConfig.CheckManualEntry("TAB042", cMagCardConfig.eNumCardTypes.eOpenTab, objEcr)
        Assert.False(objManual.m_bError)
        Assert.Equal("042", objManual.m_arrValidRules(0).m_szOffset)
        Assert.True(objConfig.CheckManualEntry("XYZ042", cMagCardConfig.eNumCardTypes.eOpenTab, objEcr).m_bError)
        Assert.Equal(1, cMagCardConfig.ActiveRuleCount(cMagCardConfig.eNumCardTypes.eOpenTab))
    End Sub

    <Fact>
    Public Sub WedgeTurnsKeystrokesIntoCardAndScanPackets()
        Dim objWedge As New cKeyboardWedge
        Dim arrPackets As New List(Of cKeyboardInput.PacketRecievedEventArgs)
        AddHandler objWedge.OnPacketRecieved, Sub(s, e) arrPackets.Add(e)
        objWedge.Open("wedge", TestDatabase.AppPath)
        objWedge.MSRCommsMode = cExternalDevicesRec.eCommsMode.eKeyboard
        objWedge.Scanner1CommsMode = cExternalDevicesRec.eCommsMode.eKeyboard
        objWedge.ProcessStream("%B1234^NAME^2512?;1234=2512?" & vbCrLf, True, False)
        objWedge.ProcessStream("5012345678900" & vbCr, True, False)
        Assert.Equal(2, arrPackets.Count)
        Assert.Equal(cKeyboardWedge.ReaderTypes.eMagCard, arrPackets(0).SwipeType)
        Assert.Equal("B1234^NAME^2512", arrPackets(0)(1))
        Assert.Equal("1234=2512", arrPackets(0)(2))
        Assert.Equal(cKeyboardWedge.ReaderTypes.eScanner, arrPackets(1).SwipeType)
        Assert.Equal("5012345678900", arrPackets(1)(1))

        ' Typed keys are decoded by the detect thread once they stop.
        For Each ch As Char In ";99887766=2512?" & vbCr
            objWedge.Data = New Windows.Forms.KeyPressEventArgs(ch)
        Next
        Dim dtEnd As DateTime = Now.AddSeconds(3)
        While arrPackets.Count < 3 AndAlso Now < dtEnd
            Threading.Thread.Sleep(50)
        End While
        objWedge.Close(False)
        Assert.Equal(3, arrPackets.Count)
        Assert.Equal("99887766=2512", arrPackets(2)(2))
    End Sub

    <Fact>
    Public Sub OpenRoutesHoneywellScansAndWedgeSwipesToTheOpenInstance()
        Dim szPath As String = TestDatabase.AppPath
        For Each objDevice As Object() In {New Object() {cExternalDevicesRec.eDeviceType.eScanner1, cExternalDevicesRec.eCommsMode.eHoneywellDriver}, New Object() {cExternalDevicesRec.eDeviceType.eMSR, cExternalDevicesRec.eCommsMode.eKeyboard}}
            Dim objRec As New cExternalDevicesRec
            objRec.m_eDeviceType = objDevice(0)
            objRec.m_eCommsMode = objDevice(1)
            Assert.True(objRec.UpdateDatabase())
        Next
        Dim objOpen As cKeyboardInput.cOpenPortsResult = cKeyboardInput.Open(szPath)
        Assert.Equal("", objOpen.m_szScanner1OpenError)
        Assert.True(cKeyboardInput.HasAnyDeviceComms())
        Dim objInstance As New cKeyboardInput.cKeyboardInstance
        Dim arrPackets As New List(Of cKeyboardInput.PacketRecievedEventArgs)
        AddHandler objInstance.OnPacketRecieved, Sub(s, e) arrPackets.Add(e)
        cKeyboardInput.OpenInstance(New cECRRec, Nothing, objInstance, False)
        Try
            Dim objScanner As HoneywellDriver.cHoneywellDriver = GetType(cKeyboardInput).GetProperty("m_objHoneyWellScanner1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
            Assert.True(objScanner.SimulateScan("5012345678900"))
            objInstance.ProcessStream(";4444333322221111=2512?" & vbCr, True, False)
        Finally
            cKeyboardInput.Close(True)
        End Try
        Assert.Equal(2, arrPackets.Count)
        Assert.Equal(cKeyboardWedge.ReaderTypes.eScanner, arrPackets(0).SwipeType)
        Assert.Equal("5012345678900", arrPackets(0)(1))
        Assert.Equal(cKeyboardWedge.ReaderTypes.eMagCard, arrPackets(1).SwipeType)
        Assert.Equal("4444333322221111", arrPackets(1).NoneTypeOffset)
    End Sub

End Class
