Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Feeds out of the till: the CCTV overlay (D29), the sales broadcast (D30) and the log with its
''' relay (D43), each to a listener of the test's own on 127.0.0.1.
''' </summary>
Public Class DeviceFeedTests

    Private Shared Function SoldItem() As cTransItem
        Dim objItem As New cTransItem
        objItem.LineType = cTransItem.eLineTypes.ePLU
        objItem.Offset = 9301
        objItem.Description = "COLA"
        objItem.Quantity = 2
        objItem.TotalValue = 3.5
        Return objItem
    End Function

    Private Shared Function Receive(ByVal objUdp As UdpClient) As Byte()
        objUdp.Client.ReceiveTimeout = 5000
        Dim objFrom As New IPEndPoint(IPAddress.Any, 0)
        Return objUdp.Receive(objFrom)
    End Function

    <Fact>
    Public Sub CctvSendsEachSoldItemToItsSocketAndItsTextFile()
        Dim szPath As String = TestDatabase.AppPath
        Dim szLine As String = "2   COLA                            3.50"
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim objRec As New cExternalDevicesRec
        objRec.m_eCommsMode = cExternalDevicesRec.eCommsMode.eTCPIP
        objRec.IPAddress = "127.0.0.1"
        objRec.m_iIPPort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objRec.m_lLongData1 = 40
        Dim objCctv As New cCCTVDevice
        Try
            Assert.True(objCctv.Init(objRec, szPath, Nothing))
            Using objClient As TcpClient = objListener.AcceptTcpClient()
                objCctv.Process(SoldItem(), New cTransaction)
                objClient.ReceiveTimeout = 5000
                Assert.Equal(szLine, New IO.StreamReader(objClient.GetStream()).ReadLine())
            End Using
        Finally
            objCctv.Dispose()
            objListener.Stop()
        End Try

        objRec.m_eCommsMode = cExternalDevicesRec.eCommsMode.eTextFile
        Dim szFile As String = szPath & Now.ToString("yyyyMMdd") & "_CCTV.txt"
        IO.File.WriteAllText(szPath & "20000101_CCTV.txt", "old")
        IO.File.SetLastWriteTime(szPath & "20000101_CCTV.txt", Now.AddDays(-8))
        objCctv = New cCCTVDevice
        Assert.True(objCctv.Init(objRec, szPath, Nothing))
        Assert.False(IO.File.Exists(szPath & "20000101_CCTV.txt"))
        ' Closing another device leaves this one sending.
        Dim objOther As New cCCTVDevice
        objOther.Dispose()
        objCctv.Process(SoldItem(), New cTransaction)
        Dim dtEnd As DateTime = Now.AddSeconds(5)
        While Not IO.File.Exists(szFile) AndAlso Now < dtEnd
            Threading.Thread.Sleep(20)
        End While
        objCctv.Dispose()
        Assert.Contains(szLine, IO.File.ReadAllLines(szFile))
    End Sub

    <Fact>
    Public Sub SalesBroadcastFramesEachSoldLine()
        Dim objEcr As New cECRRec
        objEcr.EcrNo = 7
        objEcr.BroadcastAddress = "127.0.0.1"
        Using objUdp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 9333))
            Dim objBroadcast As New cSalesBroadcast(objEcr)
            Assert.True(objBroadcast.SendSales(Nothing, SoldItem(), True, 5, True, False))
            objBroadcast.CloseSocket()
            Dim arrPacket As Byte() = Receive(objUdp)
            Assert.Equal(0, arrPacket(0))
            Assert.Equal(7, arrPacket(1))
            Assert.Equal(CLng(arrPacket.Length), BitConverter.ToInt64(arrPacket, 3))
            Assert.Equal(255, arrPacket(arrPacket.Length - 1))
            Dim arrFields As String() = Text.Encoding.ASCII.GetString(arrPacket, 11, arrPacket.Length - 12).Split(ChrW(31))
            Assert.Equal(New String() {"007", "1", "9301", "5", "COLA"}, arrFields.Take(5).ToArray())
            Assert.Equal("1", arrFields(10))
            Assert.Equal(vbCrLf, arrFields.Last())
            Assert.False(objBroadcast.SendSales(Nothing, SoldItem(), False, 0, False, False))
        End Using
    End Sub

    <Fact>
    Public Sub LogWritesItsFileAndRelaysToTheLogMachine()
        Dim szPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "epostest-log-" & Guid.NewGuid().ToString("N")) & "/"
        IO.Directory.CreateDirectory(szPath & "LogFiles")
        Dim szOld As String = szPath & "LogFiles/20000101OPOS.Log"
        IO.File.WriteAllText(szOld, "old")
        IO.File.SetLastWriteTime(szOld, Now.AddDays(-41))
        Using objUdp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 6000))
            cLog.LogToIP = "127.0.0.1"
            Try
                cLog.LogWithoutLineFeeds(szPath, cLog.eLogType.eOPOS, "Drawer" & vbLf & "opened")
            Finally
                cLog.LogToIP = String.Empty
            End Try
            Assert.Equal("Drawer<cr>opened", Text.Encoding.ASCII.GetString(Receive(objUdp)))
        End Using
        Dim arrLines As String() = IO.File.ReadAllLines(szPath & "LogFiles/" & Now.ToString("yyyyMMdd") & "OPOS.Log")
        Assert.EndsWith("|** LOG FILE START **", arrLines(0))
        Assert.Equal(4, arrLines(1).Split("|"c).Length)
        Assert.EndsWith("|Drawer<cr>opened", arrLines(1))
        cLog.ClearOldLogFiles(szPath)
        Assert.False(IO.File.Exists(szOld))
        Assert.True(IO.File.Exists(szPath & "LogFiles/" & Now.ToString("yyyyMMdd") & "OPOS.Log"))
    End Sub

End Class
