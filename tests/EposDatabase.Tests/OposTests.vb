''' <summary>
''' OPOS devices through cOpos and the stand-ins of stubs/Opos (D25), the PartnerTech drawer list
''' (D27) and the rear display shown on an OPOS line display (D28).
''' </summary>
Public Class OposTests

    Private Shared ReadOnly m_szPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "epostest-opos-" & Guid.NewGuid().ToString("N")) & "/"

    Shared Sub New()
        ' Mono's machine registry goes to a folder of the test's own when nothing has read it yet.
        IO.Directory.CreateDirectory(m_szPath & "registry")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", m_szPath & "registry")
    End Sub

    Private Shared Function Device(Of T As Global.Opos.OposDevice)(ByVal szName As String) As T
        Return CType(Global.Opos.OposDevice.Find(szName), T)
    End Function

    Private Shared Function WaitFor(ByVal fnDone As Func(Of Boolean)) As Boolean
        Dim dtEnd As DateTime = Now.AddSeconds(5)
        While fnDone() = False AndAlso Now < dtEnd
            Threading.Thread.Sleep(20)
        End While
        Return fnDone()
    End Function

    <Fact>
    Public Sub PrinterPrintsTextAndLogosOnTheReceiptStation()
        Dim objPrinter As New cOpos
        Assert.True(objPrinter.OpenPort(m_szPath, cOpos.cOposDevice.eOposDeviceType.ePOSPrinter, "ReceiptPrinter").m_bOK)
        Try
            Dim szLogo As String = m_szPath & "logo.bmp"
            Using objBitmap As New Drawing.Bitmap(8, 8)
                objBitmap.Save(szLogo)
            End Using
            Assert.True(objPrinter.PrintNormal(Text.Encoding.ASCII.GetBytes("TEA   1.20" & vbLf)).m_bOK)
            Assert.True(objPrinter.PrintNormal(Text.Encoding.ASCII.GetBytes("xxCAKE 2.50" & vbLf), 2, 10).m_bOK)
            Assert.True(objPrinter.SendLogo(szLogo, 1))
            Assert.True(objPrinter.PrintBitmap(szLogo))
            Assert.False(objPrinter.PrintBitmap(m_szPath & "missing.bmp"))
            Assert.True(objPrinter.SetCodePage(858))
            objPrinter.RecLineChars(48)

            Dim objDevice As Global.Opos.OposPOSPrinter = Device(Of Global.Opos.OposPOSPrinter)("ReceiptPrinter")
            Assert.Equal("TEA   1.20" & vbLf & "CAKE 2.50" & vbLf, objDevice.Printed)
            Assert.Equal(szLogo, objDevice.StoredBitmaps(1))
            Assert.Equal(New List(Of String) From {szLogo}, objDevice.PrintedBitmaps)
            Assert.Equal(858, objDevice.CharacterSet)
            Assert.Equal(48, objDevice.RecLineChars)

            ' A logical device is opened once; the printer is no drawer.
            Assert.Equal("Port Already Open", New cOpos().OpenPort(m_szPath, cOpos.cOposDevice.eOposDeviceType.ePOSPrinter, "receiptprinter").m_szError)
            Assert.False(objPrinter.OpenDrawer().m_bOK)
        Finally
            objPrinter.ClosePort()
        End Try
        Assert.Null(Global.Opos.OposDevice.Find("ReceiptPrinter"))
        Assert.False(objPrinter.ISOpen)
        Assert.Equal("No Device Name Specified", New cOpos().OpenPort(m_szPath, cOpos.cOposDevice.eOposDeviceType.ePOSPrinter, "").m_szError)
    End Sub

    <Fact>
    Public Sub DisplayDrawerScannerAndCardReaderWork()
        Dim objDisplay As New cOpos, objDrawer As New cOpos, objScanner As New cOpos, objMsr As New cOpos
        Try
            Assert.True(objDisplay.OpenPort(m_szPath, cOpos.cOposDevice.eOposDeviceType.eLineDisplay, "Display1").m_bOK)
            Assert.True(objDisplay.DisplayTextAt(1, 1, "TOTAL"))
            Assert.True(objDisplay.DisplayTextAt(2, 3, "9.99"))
            Dim objLines As Global.Opos.OposLineDisplay = Device(Of Global.Opos.OposLineDisplay)("Display1")
            Assert.Equal("TOTAL", objLines.Row(0))
            Assert.Equal("  9.99", objLines.Row(1))
            Assert.True(objDisplay.ClearDisplay())
            Assert.Equal("", objLines.Row(1))

            Assert.True(objDrawer.OpenPort(m_szPath, cOpos.cOposDevice.eOposDeviceType.eCashDrawer, "Drawer1").m_bOK)
            Assert.False(objDrawer.DrawerOpened().m_bDrawerOpened)
            Assert.True(objDrawer.OpenDrawer().m_bOK)
            Dim objState As cOpos.cOPOSDrawerResult = objDrawer.DrawerOpened()
            Assert.True(objState.m_bOK AndAlso objState.m_bDrawerOpened)
            Device(Of Global.Opos.OposCashDrawer)("Drawer1").CloseDrawer()
            Assert.False(objDrawer.DrawerOpened().m_bDrawerOpened)

            Assert.True(objScanner.OpenPort(m_szPath, cOpos.cOposDevice.eOposDeviceType.eScanner, "Scanner1").m_bOK)
            Assert.Equal("No Data", objScanner.GetScannerData().m_szError)
            Dim objScan As Global.Opos.OposScanner = Device(Of Global.Opos.OposScanner)("Scanner1")
            Assert.True(objScan.SimulateScan("5012345678900"))
            Assert.True(objScan.SimulateScan("5000000000001"))
            Dim objRead As cOpos.cOPOSScannerResult = objScanner.GetScannerData()
            Assert.True(objRead.m_bOK)
            Assert.Equal("5012345678900", objRead.m_szData)
            ' The read clears what else was queued.
            Assert.Equal(0, objScan.DataCount)

            Assert.True(objMsr.OpenPort(m_szPath, cOpos.cOposDevice.eOposDeviceType.eMSR, "Msr1").m_bOK)
            Assert.True(Device(Of Global.Opos.OposMSR)("Msr1").SimulateSwipe("B4444^CARD/TEST^2512", "4444=2512", ""))
            Dim objCard As cOpos.cOPOSMSRResult = objMsr.GetMSRData()
            Assert.True(objCard.m_bOK)
            Assert.Equal("4444=2512", objCard.m_szTrack2)
        Finally
            For Each objPort As cOpos In {objDisplay, objDrawer, objScanner, objMsr}
                If objPort.ISOpen Then objPort.ClosePort()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ComboListsTheOposDevicesOfTheRegistry()
        Dim szKey As String = "Software\WOW6432Node\OLEforRetail\ServiceOPOS\POSPrinter"
        Using objKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(szKey)
            objKey.SetValue("TM-T88", "Service")
            objKey.CreateSubKey("Unit2").SetValue("DeviceName", "Kitchen")
            objKey.CreateSubKey("unit3")
        End Using
        Try
            Dim objCombo As New CustomControl.ComboBoxEx
            cOpos.FillCombo(cOpos.cOposDevice.eOposDeviceType.ePOSPrinter, objCombo)
            objCombo.SelectedItemData = "Kitchen"
            cOpos.FillCombo(cOpos.cOposDevice.eOposDeviceType.ePOSPrinter, objCombo)
            ' Values come first; Mono's registry keeps subkey names in lower case, in no set order.
            Dim arrNames As String() = objCombo.Items.Cast(Of CustomControl.ComboBoxExItem).Select(Function(o) CStr(o.ItemData)).ToArray()
            Assert.Equal("TM-T88", arrNames(0))
            Assert.Equal(New String() {"Kitchen", "unit3"}, arrNames.Skip(1).OrderBy(Function(sz) sz).ToArray())
            Assert.Equal("Kitchen", objCombo.SelectedItemData)
            cOpos.FillCombo(cOpos.cOposDevice.eOposDeviceType.eCashDrawer, objCombo)
            Assert.Equal(0, objCombo.Items.Count)
            Assert.Equal(New String() {"Opos.POSPrinter"}, cOpos.GetCCODescriptions(cOpos.cOposDevice.eOposDeviceType.ePOSPrinter).ToArray())
            ' A key lock has no ProgID here; it is no cash drawer.
            Assert.Equal(0, cOpos.GetCCODescriptions(cOpos.cOposDevice.eOposDeviceType.eKeyLock).Count)
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(szKey)
        End Try
    End Sub

    <Fact>
    Public Sub PartnerTechDrawerListKeepsThePreviousChoice()
        Dim objCombo As New CustomControl.ComboBoxEx
        Dim objDrawers As New cPartnerTecCashDrawer
        objDrawers.FillCombo(objCombo)
        Assert.Equal(30, objCombo.Items.Count)
        objCombo.SelectedItemData = "PT6900_CashB"
        objDrawers.FillCombo(objCombo)
        Assert.Equal(30, objCombo.Items.Count)
        Assert.Equal("PT6900_CashB", objCombo.SelectedItemData)
    End Sub

    <Fact>
    Public Sub RearDisplayShowsItsEmulationOnAnOposLineDisplay()
        Dim objRec As New cExternalDevicesRec
        objRec.m_eDeviceType = cExternalDevicesRec.eDeviceType.eRearDisplay
        objRec.m_eCommsMode = cExternalDevicesRec.eCommsMode.eOPOS
        objRec.OPOSPort = "RearDisplay"
        objRec.m_lComboData1 = cRearDisplay.eNumEmulation.eCD5220
        Dim objRear As New cRearDisplay(m_szPath, Nothing)
        Assert.False(objRear.Init(m_szPath, objRec, False).m_bError)
        Try
            Dim objLines As New cRearDisplayLines
            objLines.AddLine1WithValue("COLA", "£", 2, 3.5D, True, False)
            objLines.AddLine2WithValue("TOTAL", "£", 1, 12D, True, False)
            objRear.AddDisplayLines(objLines)
            Dim objDisplay As Global.Opos.OposLineDisplay = Device(Of Global.Opos.OposLineDisplay)("RearDisplay")
            Assert.True(WaitFor(Function() objDisplay.Row(1).Length > 0))
            Assert.Equal(Chr(27) & "QA2 COLA         £3.50" & vbCr, objDisplay.Row(0))
            Assert.Equal(Chr(27) & "QBTOTAL         £12.00" & vbCr, objDisplay.Row(1))
            objRear.ClearRearDisplay()
            Assert.True(WaitFor(Function() objDisplay.Row(0).Length = 0))
        Finally
            objRear.ClosePort()
        End Try
        Assert.False(objRear.IsPortOpen)
        ' A USB port with no mapping opens nothing and says so.
        objRec.m_eCommsMode = cExternalDevicesRec.eCommsMode.eUSB
        Assert.True(objRear.Init(m_szPath, objRec, False).m_bError)
    End Sub

End Class
