Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Card swipes, keyboard wedges, scanners and serial readers: D11 to D15, D20, and the decoders of
''' the driver readers D21 to D23.
''' </summary>
Public Class InputDeviceTests

    ''' <summary>
    ''' Calls a decoder the class keeps to itself (its bytes would come from a port or a driver).
    ''' </summary>
    Private Shared Function CallHidden(ByVal objTarget As Object, ByVal szMethod As String, ByVal ParamArray arrArgs As Object()) As Object
        Return objTarget.GetType().GetMethod(szMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(objTarget, arrArgs)
    End Function


    ''' <summary>
    ''' Saves one card rule through the table as the rule editor does (rule numbers 9101 up).
    ''' </summary>
    Private Shared Sub AddRule(ByVal lRuleNo As Long, ByVal eType As cMagCardConfig.eNumCardTypes, ByVal szContains As String, ByVal iStart As Integer, ByVal iEnd As Integer, ByVal iOffsetStart As Integer, ByVal iOffsetEnd As Integer, Optional ByVal lRangeFrom As Long = 0, Optional ByVal lRangeTo As Long = 0)
        Dim objTable As New cMagCardConfig
        Assert.True(objTable.Open("Select * From MagCardConfig Where RuleNo=" & lRuleNo, False))
        If objTable.EOF Then objTable.AddNew() Else objTable.Edit()
        For Each szField As String In New String() {"TrackNo", "TrackForOffset", "ReaderType", "TrackForOffset2", "OffsetStartCheck2", "OffsetEndCheck2", "TrackForVLAN", "VLANStartCheck", "VLANEndCheck", "FixedLengthOf", "NFCEncoding"}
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
        objTable.Fields("OffsetRangeFrom") = lRangeFrom
        objTable.Fields("OffsetRangeTo") = lRangeTo
        Assert.True(objTable.Update())
        objTable.Close()
    End Sub

    <Fact>
    Public Sub CardRulesClassifyASwipeAndAKeyedNumber()
        Dim szPath As String = TestDatabase.AppPath
        AddRule(9101, cMagCardConfig.eNumCardTypes.eClerkLogon, "777", 1, 3, 4, 8)
        AddRule(9102, cMagCardConfig.eNumCardTypes.eOpenTab, "TAB", 1, 3, 4, 6)
        AddRule(9103, cMagCardConfig.eNumCardTypes.eSellPlu, "", 0, 0, 0, 0, 1000, 1999)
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

        ' A rule without a contains string takes any card whose offset is in its range.
        szT2 = "1500"
        Assert.Equal(9103L, objConfig.GetCardType(szPath, cKeyboardWedge.ReaderTypes.eScanner, szT1, szT2, szT3, objEcr, cMagCardConfig.eNumCardTypes.eNone).m_lRuleNo)
        szT2 = "2500"
        Assert.Equal(cMagCardConfig.eNumCardTypes.eNone, objConfig.GetCardType(szPath, cKeyboardWedge.ReaderTypes.eScanner, szT1, szT2, szT3, objEcr, cMagCardConfig.eNumCardTypes.eNone).m_eCardType)
        Assert.Equal("2500", objConfig.OffsetString)
        Assert.Equal(9103L, objConfig.GetRuleFromNumberRange(cMagCardConfig.eNumCardTypes.eSellPlu, "1999").m_lRuleNo)
        Assert.Null(objConfig.GetRuleFromNumberRange(cMagCardConfig.eNumCardTypes.eSellPlu, "2000"))

        ' A rule checking to the end of each track finds its string on a track longer than track 1.
        AddRule(9104, cMagCardConfig.eNumCardTypes.eOpenTable, "TBL", 0, 0, 0, 0)
        objConfig.Cache()
        szT1 = "AB"
        szT2 = "0042TBL"
        Assert.Equal(9104L, objConfig.GetCardType(szPath, cKeyboardWedge.ReaderTypes.eMagCard, szT1, szT2, szT3, objEcr, cMagCardConfig.eNumCardTypes.eNone).m_lRuleNo)
    End Sub

    <Fact>
    Public Sub WedgeTurnsKeystrokesIntoCardAndScanPackets()
        Dim objWedge As New cKeyboardWedge
        Dim arrPackets As New List(Of cKeyboardInput.PacketRecievedEventArgs)
        AddHandler objWedge.OnPacketRecieved, Sub(s, e) arrPackets.Add(e)
        objWedge.Open("wedge", IO.Path.GetTempPath())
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

        ' Dallas keys raise only with the Dallas reader on the keyboard; other keys are keys or
        ' unhandled data.
        Dim arrOther As New List(Of String)
        AddHandler objWedge.OnKeyPress, Sub(s, e) arrOther.Add("key " & e.GetChar)
        AddHandler objWedge.OnUnHandledData, Sub(s, e) arrOther.Add("data " & e.UnhandledData)
        objWedge.ProcessStream("a""0123456789?" & vbCr, True, False)
        Assert.Equal(3, arrPackets.Count)
        objWedge.DallasCommsMode = cExternalDevicesRec.eCommsMode.eKeyboard
        objWedge.ProcessStream("a""0123456789?" & vbCr, True, False)
        Assert.Equal(cKeyboardWedge.ReaderTypes.eDallasKeyOn, arrPackets(3).SwipeType)
        Assert.Equal("0123456789", arrPackets(3)(1))
        objWedge.ProcessStream("7", True, False)
        objWedge.ProcessStream("12#", True, False)
        objWedge.ProcessStream("ab'", True, False)
        Assert.Equal(New String() {"key 7", "data 12#", "data ab'"}, arrOther.ToArray())
    End Sub

    <Fact>
    Public Sub OpenRoutesScannerReadsAndWedgeSwipesToTheOpenInstance()
        Dim szPath As String = TestDatabase.AppPath
        For Each objDevice As Object() In {New Object() {cExternalDevicesRec.eDeviceType.eScanner1, cExternalDevicesRec.eCommsMode.eHoneywellDriver}, New Object() {cExternalDevicesRec.eDeviceType.eMSR, cExternalDevicesRec.eCommsMode.eKeyboard}, New Object() {cExternalDevicesRec.eDeviceType.eScanner2, cExternalDevicesRec.eCommsMode.eOPOS}}
            Dim objRec As New cExternalDevicesRec
            objRec.m_eDeviceType = objDevice(0)
            objRec.m_eCommsMode = objDevice(1)
            objRec.OPOSPort = "Dev2Scanner"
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
            objInstance.ProcessStream(";77712345=2512?" & vbCr, True, False)
            Assert.True(CType(Global.Opos.OposDevice.Find("Dev2Scanner"), Global.Opos.OposScanner).SimulateScan("96385074"))
            Dim dtEnd As DateTime = Now.AddSeconds(5)
            While arrPackets.Count < 3 AndAlso Now < dtEnd
                Threading.Thread.Sleep(20)
            End While
        Finally
            cKeyboardInput.Close(True)
        End Try
        Assert.Equal(3, arrPackets.Count)
        Assert.Equal("96385074", arrPackets(2)(1))
        Assert.Equal(cKeyboardWedge.ReaderTypes.eScanner, arrPackets(0).SwipeType)
        Assert.Equal("5012345678900", arrPackets(0)(1))
        Assert.Equal(cKeyboardWedge.ReaderTypes.eMagCard, arrPackets(1).SwipeType)
        Assert.Equal("77712345", arrPackets(1).NoneTypeOffset)

        ' The swipe is a clerk card: its rule cuts the clerk's swipe code from it.
        AddRule(9101, cMagCardConfig.eNumCardTypes.eClerkLogon, "777", 1, 3, 4, 8)
        Dim objClerks As New cClerk
        Assert.True(objClerks.Open("Select * From Clerks Where ClerkID=9101", False))
        If objClerks.EOF Then objClerks.AddNew() Else objClerks.Edit()
        objClerks.Fields("ClerkID") = 9101
        objClerks.Fields("Description") = "Dev2 Clerk"
        objClerks.Fields("SwipeCardCode") = "12345"
        Assert.True(objClerks.Update())
        objClerks.Close()
        Dim objClerk As cKeyboardInput.cGetClerkResult = objInstance.GetClerk(arrPackets(1).SwipeType, arrPackets(1)(1), arrPackets(1)(2), arrPackets(1)(3), New cECRRec)
        Assert.Equal("9101", objClerk.m_szReturnString)
        Assert.Equal("Card 4444 Not Found", objInstance.GetClerk(cKeyboardWedge.ReaderTypes.eMagCard, "", "4444", "", New cECRRec).m_szError)
    End Sub

    <Fact>
    Public Sub SerialPacketIsCutBetweenItsMarkers()
        Dim objPacket As New cSerialPortEx.cGetPacketResult
        objPacket.StartMarker = 2
        objPacket.EndMarker = 3
        objPacket.Encoder = cUtilities.EncodingFormat.eAscII
        objPacket.AddData(New Byte() {0, 2, Asc("W"), 4, Asc("1")}, 5)
        Assert.False(objPacket.PacketComplete)
        objPacket.AddData(New Byte() {Asc("2"), 3, 13}, 3)
        Assert.True(objPacket.PacketComplete)
        Assert.Equal("W" & ChrW(4) & "12", objPacket.Data)
        Assert.Equal("12", objPacket(2))
        Assert.Equal(12.0, objPacket.ReplyDouble(2))
        Assert.Equal("", objPacket(3))

        ' A stray end marker ahead of the start marker is passed over.
        objPacket = New cSerialPortEx.cGetPacketResult With {.StartMarker = 2, .EndMarker = 3, .Encoder = cUtilities.EncodingFormat.eAscII}
        objPacket.AddData(New Byte() {Asc("x"), 3, 2, Asc("B"), 3}, 5)
        Assert.True(objPacket.PacketComplete)
        Assert.Equal("B", objPacket.Data)
        objPacket = New cSerialPortEx.cGetPacketResult With {.StartMarker = 2, .EndMarker = 3, .Encoder = cUtilities.EncodingFormat.eAscII}
        objPacket.AddData(New Byte() {Asc("x"), 3}, 2)
        Assert.False(objPacket.PacketComplete)
        objPacket.AddData(New Byte() {2, Asc("B"), 3}, 3)
        Assert.True(objPacket.PacketComplete)
        Assert.Equal("B", objPacket.Data)

        ' With the default markers (no start, line feed end) a line is read from its first byte,
        ' and a bare line feed is an empty line.
        objPacket = New cSerialPortEx.cGetPacketResult With {.Encoder = cUtilities.EncodingFormat.eAscII}
        objPacket.AddData(New Byte() {Asc("A"), Asc("B"), 10}, 3)
        Assert.True(objPacket.PacketComplete)
        Assert.Equal("AB", objPacket.Data)
        objPacket = New cSerialPortEx.cGetPacketResult With {.Encoder = cUtilities.EncodingFormat.eAscII}
        objPacket.AddData(New Byte() {10}, 1)
        Assert.True(objPacket.PacketComplete)
        Assert.Equal("", objPacket.Data)

        ' A port that is not open reads nothing.
        Dim objPort As New cSerialPortEx("InputDeviceTests", IO.Path.GetTempPath())
        Assert.Equal(cSerialPortEx.eErrorCode.eDisconnected, objPort.GetPacket(1, 2, 3, cUtilities.EncodingFormat.eAscII).m_eErrorCode)
    End Sub

    <Fact>
    Public Sub SerialProximityReaderDecodesCardFrames()
        Dim objReader As New cSerialProximityReader(IO.Path.GetTempPath(), False)
        Dim arrJ2 As New List(Of Byte) From {1, &H73, &H30, &H31, &H41, &H30, 2, &H4D, &H30, &H30}
        arrJ2.AddRange(Text.Encoding.ASCII.GetBytes("1A2B"))
        arrJ2.Add(3)
        arrJ2.Add(CByte(cUtilities.CalcBCC(arrJ2.ToArray()) Or &H20))
        Dim objCard As New cProximityReaders.cGetCardDataResult
        objCard.m_arrBytes = arrJ2.ToArray()
        CallHidden(objReader, "DecodeData", objCard)
        Assert.False(objCard.m_bError)
        Assert.Equal("6699", objCard.AllTrackData)

        arrJ2(arrJ2.Count - 1) = arrJ2(arrJ2.Count - 1) Xor CByte(1)
        objCard = New cProximityReaders.cGetCardDataResult
        objCard.m_arrBytes = arrJ2.ToArray()
        CallHidden(objReader, "DecodeData", objCard)
        Assert.Equal("Invalid Checksum", objCard.m_szError)

        objCard = New cProximityReaders.cGetCardDataResult
        objCard.m_arrBytes = New Byte() {2, &H25, &H30, &H30, &H41, &H42, &H3F, 3, &H55}
        CallHidden(objReader, "DecodeData", objCard)
        Assert.Equal("171", objCard.AllTrackData)

        ' A standard reader's frame loses its lead byte and closing carriage return.
        objCard = New cProximityReaders.cGetCardDataResult
        objCard.m_arrBytes = Text.Encoding.ASCII.GetBytes("X1234" & vbCr)
        CallHidden(objReader, "DecodeData", objCard)
        Assert.Equal("1234", objCard.AllTrackData)
        objCard = New cProximityReaders.cGetCardDataResult
        objCard.m_arrBytes = Text.Encoding.ASCII.GetBytes("X1234" & vbCr)
        GetType(cSerialReader).GetMethod("DecodeData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {objCard})
        Assert.Equal("1234", objCard.AllTrackData)

        Assert.Equal("Port Not Open", objReader.GetCardData(False).m_szError)
        Dim objRec As New cExternalDevicesRec
        objRec.m_eCommsMode = cExternalDevicesRec.eCommsMode.eSerial
        objRec.m_iComPort = 250
        objRec.m_iBaudRate = 9600
        Assert.True(objReader.ConnectToReader(objRec).m_bError)
        objReader.CloseReader()
    End Sub

    ''' <summary>
    ''' Plays the PED's sale service on its two loopback ports: takes both connections, checks the
    ''' listen command, acknowledges it, then hands over to the test's part of the talk.
    ''' </summary>
    Private Shared Sub TalkToPed(ByVal objPed As cMagSwipeVerifonePort, ByVal fnTalk As Action(Of IO.StreamReader, NetworkStream, NetworkStream))
        Dim objSale As New TcpListener(IPAddress.Loopback, 25000)
        Dim objProgress As New TcpListener(IPAddress.Loopback, 25001)
        objSale.Start()
        objProgress.Start()
        Try
            objPed.OpenPort("Swipe", "Card", "", IO.Path.GetTempPath())
            Using objProgressClient As TcpClient = objProgress.AcceptTcpClient(), objSaleClient As TcpClient = objSale.AcceptTcpClient()
                objSaleClient.ReceiveTimeout = 5000
                Dim objReader As New IO.StreamReader(objSaleClient.GetStream())
                Assert.Equal("GDET,0,0,0", objReader.ReadLine())
                objSaleClient.GetStream().WriteByte(6)
                fnTalk(objReader, objSaleClient.GetStream(), objProgressClient.GetStream())
            End Using
        Finally
            objSale.Stop()
            objProgress.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub VerifonePedReadsACardOverItsLoopbackPorts()
        Dim objPed As New cMagSwipeVerifonePort
        Dim szCard As String = Nothing
        Dim arrMessages As New List(Of String)
        Dim objDone As New Threading.ManualResetEvent(False)
        AddHandler objPed.OnProgressMessageRecieved, Sub(s, e) arrMessages.Add(e.MessageString)
        AddHandler objPed.OnCardDataRecieved, Sub(s, e)
                                                  szCard = e.CardString
                                                  objDone.Set()
                                              End Sub
        TalkToPed(objPed, Sub(objReader, objSale, objProgress)
                              Dim arrProgress As Byte() = Text.Encoding.ASCII.GetBytes("GDET,A,1,INSERT CARD" & vbLf)
                              objProgress.Write(arrProgress, 0, arrProgress.Length)
                              Threading.Thread.Sleep(300)
                              Dim arrReply As Byte() = Text.Encoding.ASCII.GetBytes("0,4444333322221111,0,1" & vbCrLf)
                              objSale.Write(arrReply, 0, arrReply.Length)
                              Assert.True(objDone.WaitOne(10000))
                          End Sub)
        Assert.Equal("4444333322221111", szCard)
        Assert.Equal(New String() {"INSERT CARD"}, arrMessages.ToArray())
    End Sub

    <Fact>
    Public Sub VerifoneClosePortCancelsTheWaitOnThePed()
        Dim objPed As New cMagSwipeVerifonePort
        Dim bCard As Boolean = False
        AddHandler objPed.OnCardDataRecieved, Sub(s, e) bCard = True
        TalkToPed(objPed, Sub(objReader, objSale, objProgress)
                              Threading.Thread.Sleep(400)
                              objPed.ClosePort()
                              Assert.Equal("CONTTXN,54,,", objReader.ReadLine())
                          End Sub)
        Assert.False(bCard)
    End Sub

    <Fact>
    Public Sub DriverCardDecodersReadTheirTracks()
        ' Sharp UP-X500: status, length and data bytes a track, data offset by &H20 and &H30.
        Dim arrSharp(117) As Byte
        arrSharp(2) = 4
        For i As Integer = 0 To 3
            arrSharp(3 + i) = CByte(Asc("B123"(i)) - &H20)
        Next
        arrSharp(79) = CByte(cSharpX500MagReader.cTrackResult.cTrackData.eTrackStatus.eNoTrack)
        Dim objSharp As New cSharpX500MagReader.cTrackResult
        Assert.True(objSharp.Decode(arrSharp))
        Assert.Equal("B123", objSharp.m_arrTrackData(0).m_szData)
        Assert.Equal(cSharpX500MagReader.cTrackResult.cTrackData.eTrackStatus.eNoTrack, objSharp.m_arrTrackData(1).m_eStatus)

        ' Micros workstation: track 2 status at byte 81, its 4-bit data from byte 82; 255 skips a track.
        Dim arrMicros(228) As Byte
        arrMicros(2) = 255
        arrMicros(121) = 255
        For i As Integer = 0 To 4
            arrMicros(82 + i) = CByte({4, 4, 9, 1, 15}(i))
        Next
        Dim arrSectors As String() = New cMicrosComms().DecodeCardData(arrMicros)
        Assert.Equal("255", arrSectors(0))
        Assert.Equal("0", arrSectors(3))
        Assert.StartsWith("4491?", arrSectors(4))
        Assert.Equal("5", arrSectors(5))

        ' Zonal i700: the raw bits of track 2, five a character with odd parity, then the LRC.
        Dim objBits As New Text.StringBuilder
        Dim iLrc As Integer = 0
        For Each iValue As Integer In {11, 4, 4, 9, 1, 15, -1}
            If iValue < 0 Then iValue = iLrc Else iLrc = iLrc Xor iValue
            Dim iOnes As Integer = 0
            For iBit As Integer = 0 To 3
                objBits.Append((iValue >> iBit) And 1)
                iOnes += (iValue >> iBit) And 1
            Next
            objBits.Append(If(iOnes Mod 2 = 0, "1", "0"))
        Next
        Dim objDecoder As New cZonalMagReader.MsrDataDecoder
        Assert.Equal("4491", CallHidden(objDecoder, "DecodeTrack2", Text.Encoding.ASCII.GetBytes("000" & objBits.ToString)))
        objBits(7) = If(objBits(7) = "1"c, "0"c, "1"c)
        Assert.Equal("", CallHidden(objDecoder, "DecodeTrack2", Text.Encoding.ASCII.GetBytes(objBits.ToString)))
    End Sub

End Class
