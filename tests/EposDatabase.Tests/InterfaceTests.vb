''' <summary>
''' D5 to D10: the external-system interfaces. The list of kinds, their typed settings over the
''' Interfaces table (record types 13, 30 and 33), the setup form, the back-office import, the
''' EPoS-Manager service URLs and the room-posting packets. Every address is 127.0.0.1.
''' </summary>
Public Class InterfaceTests

    Private Const SOH As Char = ChrW(1), STX As Char = ChrW(2), ETX As Char = ChrW(3), EOT As Char = ChrW(4)

    ''' <summary>
    ''' Replaces the stored rows of one kind with arrRows (field number, value) through the
    ''' settings object's own Update, then reloads the shared cache from the table.
    ''' </summary>
    Private Shared Sub StoreRows(ByVal eType As cInterfaces.eInterfaceType, ByVal arrRows As Object(,))
        Dim objFace As cInterfaces.cInterface = New cInterfaces().FindCache(eType)
        objFace.DeleteCache()
        For iRow As Integer = 0 To arrRows.GetUpperBound(0)
            objFace.StringField(CInt(arrRows(iRow, 0))) = CStr(arrRows(iRow, 1))
        Next
        objFace.Update()
        Call New cInterfaces().Cache()
    End Sub

    ''' <summary>The pooled controls the interface setup form offers, each with its label.</summary>
    Private Shared Sub AddSetupControls(ByVal objForm As System.Windows.Forms.Form, ByVal objFace As cInterfaces.cBaseInterfaceRec)
        Dim arrControls As New List(Of System.Windows.Forms.Control)
        For i As Integer = 1 To 10
            arrControls.Add(New CustomControl.InputBox With {.Name = "txtStringVal" & i})
        Next
        For i As Integer = 1 To 16
            arrControls.Add(New CustomControl.ComboBoxEx With {.Name = "comCombo" & i})
        Next
        arrControls.Add(New CustomControl.FlagsControl With {.Name = "Flags1"})
        arrControls.Add(New CustomControl.fsButton With {.Name = "btnTest"})
        For Each objControl As System.Windows.Forms.Control In arrControls
            Dim lblLabel As New System.Windows.Forms.Label
            objForm.Controls.Add(lblLabel)
            objForm.Controls.Add(objControl)
            objFace.AddControl(lblLabel, objControl)
        Next
    End Sub

    <Fact>
    Public Sub InterfaceListOffersEachKindUnderItsName()
        Dim objView As New CustomControl.RoundedListview
        Dim objIfc As New cInterfaces
        objIfc.InitProgramView(objView, cProgramItems.enumProgramOptions.eInterfaces, "", "", TestDatabase.AppPath)
        objIfc.InitProgramView(objView, cProgramItems.enumProgramOptions.eInterfaces, "", "", TestDatabase.AppPath)
        Assert.Equal(53, objView.Items.Count)
        Dim arrTypes As New List(Of Integer)
        For Each objItem As CustomControl.RoundedListview.RoundedListViewItem In objView.Items
            arrTypes.Add(CInt(objItem.ItemData))
            Assert.Equal(cInterfaces.GetInterfaceDesc(CType(objItem.ItemData, cInterfaces.eInterfaceType)), objItem.Item(2))
            Assert.NotEqual("Unknown", objItem.Item(2))
        Next
        Assert.Equal(53, arrTypes.Distinct().Count())
        Assert.DoesNotContain(CInt(cInterfaces.eInterfaceType.eWebVouchers), arrTypes)
        Assert.DoesNotContain(CInt(cInterfaces.eInterfaceType.eoldRooms), arrTypes)
        Assert.Equal("Rooms", cInterfaces.GetInterfaceDesc(cInterfaces.eInterfaceType.eoldRooms))
        Assert.Equal("Unknown", cInterfaces.GetInterfaceDesc(CType(56, cInterfaces.eInterfaceType)))
    End Sub

    <Fact>
    Public Sub TypedSettingsAreReadFromTheStoredRows()
        Dim szPath As String = TestDatabase.AppPath
        StoreRows(cInterfaces.eInterfaceType.eEmail, {{1, "127.0.0.1"}, {2, "till"}, {3, "secret"}, {5, "2525"}, {6, "1"}})
        StoreRows(cInterfaces.eInterfaceType.eoldRooms, {{1, "9"}, {2, "3"}, {3, "127.0.0.1"}, {4, "10"}, {21, "6001"}, {22, "2"}})
        StoreRows(cInterfaces.eInterfaceType.eEPoSManager, {{1, "http://127.0.0.1:8085/"}, {2, "45"}, {3, "1"}})
        Dim objIfc As New cInterfaces

        Dim objMail = CType(objIfc.GetInterFace(cInterfaces.eInterfaceType.eEmail, szPath), cInterfaces.ceMailInterface)
        Assert.Equal("127.0.0.1", objMail.SMTPServer)
        Assert.Equal("secret", objMail.Password)
        Assert.Equal("", objMail.FromAddress)
        Assert.Equal(2525, objMail.Port)
        Assert.True(objMail(cInterfaces.ceMailInterface.eEmailFlags.eUseSSL))

        ' Combo choices are stored as numbers; a timeout under 30 reads as 30.
        Dim objRooms = CType(objIfc.GetInterFace(cInterfaces.eInterfaceType.eoldRooms), cInterfaces.cOLDRoomsInterface)
        Assert.Equal(cInterfaces.cOLDRoomsInterface.enumRoomsSystem.eWelcomeSystems, objRooms.RoomsSystem)
        Assert.Equal(cInterfaces.cOLDRoomsInterface.enumCommsMode.eTCPIP, objRooms.CommsMode)
        Assert.Equal("127.0.0.1", objRooms.URL)
        Assert.Equal(30, objRooms.TimeOut)
        Assert.Equal(6001L, objRooms.IPPort)
        Assert.True(objRooms.GetFlag1(cInterfaces.cOLDRoomsInterface.eFlags.eRTS))
        Assert.False(objRooms.GetFlag1(cInterfaces.cOLDRoomsInterface.eFlags.eDTR))

        Dim objMgr = CType(objIfc.GetInterFace(cInterfaces.eInterfaceType.eEPoSManager), cInterfaces.cPelviVioInterface)
        Assert.Equal(45, objMgr.TimeOut)
        Assert.True(objMgr.Flag1(cInterfaces.cPelviVioInterface.eNumFlags.eEnableWebSockets))
        Assert.Null(objIfc.GetInterFace(CType(0, cInterfaces.eInterfaceType)))
    End Sub

    <Fact>
    Public Sub SetupFormShowsLoadsAndSavesTheRoomsSettings()
        Dim szPath As String = TestDatabase.AppPath
        StoreRows(cInterfaces.eInterfaceType.eoldRooms, {{1, "1"}, {2, "3"}, {3, "127.0.0.1"}, {21, "6001"}})
        Dim objRooms = CType(New cInterfaces().GetInterFace(cInterfaces.eInterfaceType.eoldRooms, szPath), cInterfaces.cOLDRoomsInterface)
        Using objForm As New System.Windows.Forms.Form
            AddSetupControls(objForm, objRooms)
            objRooms.InitSetupScreen(objForm)
            Assert.True(objRooms.LoadRecord(objForm, cInterfaces.eInterfaceType.eoldRooms))

            ' TCP/IP: field 3 is the IP address and the IP port shows, the serial settings do not.
            Assert.Equal("IP Address:", objRooms.GetFieldDef(3).m_objControl.m_lblLabel.Text)
            Assert.Equal("127.0.0.1", objRooms.ControlText(3))
            Assert.True(objRooms.GetFieldDef(21).m_objControl.m_bVisibleState)
            Assert.False(objRooms.GetFieldDef(14).m_objControl.m_bVisibleState)
            Dim comMode = CType(objRooms.GetFieldDef(2).m_objControl.m_objControl, CustomControl.ComboBoxEx)
            Assert.Equal("TCPIP", comMode.Text)

            ' Serial shows the COM settings and hides the address and IP port.
            comMode.SelectedItemData = cInterfaces.cOLDRoomsInterface.enumCommsMode.eSerial
            objRooms.SelectionChangeCommitted(comMode, EventArgs.Empty, 2)
            Assert.True(objRooms.GetFieldDef(14).m_objControl.m_bVisibleState)
            Assert.False(objRooms.GetFieldDef(21).m_objControl.m_bVisibleState)
            Assert.False(objRooms.GetFieldDef(3).m_objControl.m_bVisibleState)

            ' A new rooms system fills only the empty sample fields.
            Dim comSystem = CType(objRooms.GetFieldDef(1).m_objControl.m_objControl, CustomControl.ComboBoxEx)
            comSystem.SelectedItemData = cInterfaces.cOLDRoomsInterface.enumRoomsSystem.eMews
            objRooms.SelectionChangeCommitted(comSystem, EventArgs.Empty, 1)
            Assert.Equal("127.0.0.1", objRooms.ControlText(3))
            Assert.Equal("YOUR_CLIENT_TOKEN", objRooms.ControlText(5))

            CType(objRooms.GetFieldDef(14).m_objControl.m_objControl, CustomControl.ComboBoxEx).SelectedItemData = 4
            CType(objRooms.GetFieldDef(22).m_objControl.m_objControl, CustomControl.FlagsControl).Flag = 1
            objRooms.ControlText(6) = ""
            Assert.True(objRooms.SaveRecord(objForm))
        End Using

        ' The rows now hold the form's values; an emptied text field has no row.
        Dim objIfc As New cInterfaces
        objIfc.Cache()
        Dim objFace As cInterfaces.cInterface = objIfc.FindCache(cInterfaces.eInterfaceType.eoldRooms)
        Assert.Equal("12", objFace.StringField(1))
        Assert.Equal("2", objFace.StringField(2))
        Assert.Equal("127.0.0.1", objFace.StringField(3))
        Assert.Equal("YOUR_CLIENT_TOKEN", objFace.StringField(5))
        Assert.Null(objFace(6))
        Assert.Equal("4", objFace.StringField(14))
        Assert.Equal("1", objFace.StringField(22))
        Assert.Equal("6001", objFace.StringField(21))
    End Sub

    <Fact>
    Public Sub BackOfficeLinesAddThenEditTheSettingRow()
        Dim szPath As String = TestDatabase.AppPath
        StoreRows(cInterfaces.eInterfaceType.eEPoSManager, New Object(-1, 1) {})
        Dim objIfc As New cInterfaces
        Dim arrFields As New ArrayList
        For Each objField As cFieldInfo In objIfc.FieldInfo.Items
            If objField.Type <> cFieldInfo.enumdbFieldType.KeyField Then arrFields.Add(objField)
        Next
        Dim objProg = CType(objIfc.ProgramInfo.Item(0), cRecordset.cProgInfo)
        Dim lRows As Long = objIfc.GetRecordCount()

        objIfc.DecodeRenvaDexLine(arrFields, objProg, "33" & ETX & "1" & ETX & "http://127.0.0.1:9/")
        objIfc.DecodeRenvaDexLine(arrFields, objProg, "33" & ETX & "1" & ETX & "http://127.0.0.1:8085/PelviVio")
        objIfc.DecodeRenvaDexLine(arrFields, objProg, "33" & ETX & "2")
        Assert.Equal(lRows + 1, objIfc.GetRecordCount())

        objIfc.Cache()
        Dim objMgr = CType(objIfc.GetInterFace(cInterfaces.eInterfaceType.eEPoSManager), cInterfaces.cPelviVioInterface)
        Assert.Equal("http://127.0.0.1:8085/PelviVio", objMgr.URL)
        Assert.Equal(10, objMgr.TimeOut)
    End Sub

    <Fact>
    Public Sub ServiceUrlsComeFromTheirOwnSettingOrTheManagerAddress()
        Dim objMgr As New cInterfaces.cPelviVioInterface(New cInterfaces.cInterface)
        objMgr.AccessEposOrdersUrl = "http://127.0.0.1:5001/orders"
        Assert.Equal("http://127.0.0.1:5001/orders/v1/basket", objMgr.MakeUrl(cInterfaces.cPelviVioInterface.UrlType.OrdersApi, "http", "v1/basket", "https://127.0.0.1:8443/PelviVio"))
        Assert.Equal("ws://127.0.0.1:5001/orders/", objMgr.MakeUrl(cInterfaces.cPelviVioInterface.UrlType.OrdersApi, "ws", "", ""))
        ' Unset: the manager address's scheme, host and own port, then the service name.
        Assert.Equal("wss://127.0.0.1:8443/Access.Epos.PosService/hub", objMgr.MakeUrl(cInterfaces.cPelviVioInterface.UrlType.PosLinkService, "wss", "hub", "https://127.0.0.1:8443/PelviVio/api"))
        Assert.Equal("https://127.0.0.1/RenvaDexApi/", objMgr.MakeUrl(cInterfaces.cPelviVioInterface.UrlType.RenvaDexApi, "", "", "https://127.0.0.1:443/x"))
        Assert.Equal("", objMgr.MakeUrl(cInterfaces.cPelviVioInterface.UrlType.EposManager, "", "status", ""))
        ' A configured address that is not absolute gives nothing, with no fallback.
        objMgr.URL = "PelviVio"
        Assert.Equal("", objMgr.MakeUrl(cInterfaces.cPelviVioInterface.UrlType.EposManager, "", "status", "https://127.0.0.1/"))
    End Sub

    <Fact>
    Public Sub HeartbeatTravelsToPosLinkAndTheRoomSystemAndBack()
        Dim objBeat As New cPoslinkRoomsPacket.cHeartBeatEnq With {.m_szRoomNo = "12", .m_iEcrNo = 3, .m_iPortNo = 1, .m_bRetry = True, .m_szSiteID = "S1", .m_lClerkID = 7, .m_iTimeOutSeconds = 20}
        Dim objGot As New cPoslinkRoomsPacket.cHeartBeatEnq
        objGot.DecodePacketFromPosLink(objBeat.PosLinkSendString())
        Assert.Equal("12", objGot.m_szRoomNo)
        Assert.Equal(3, objGot.m_iEcrNo)
        Assert.True(objGot.m_bRetry)
        Assert.Equal(7L, objGot.m_lClerkID)
        Assert.Equal(20, objGot.m_iTimeOutSeconds)

        Dim szFrame As String = objBeat.RoomsDataString()
        Dim szBody As String = SOH & Space(18) & STX & "09" & ETX
        Assert.Equal(szBody & cUtilities.CalcCheckSum(szBody) & EOT, szFrame)

        objGot.DecodeInterfaceResponse(STX & "0900" & ETX)
        Assert.False(objGot.m_bError)
        objGot.DecodeInterfaceResponse(STX & "0909" & ETX)
        Assert.Equal("Go Off-line", objGot.m_szError)
        objGot.DecodeInterfaceResponse(STX & "0100" & ETX)
        Assert.True(objGot.m_bError)
        Assert.Equal("Invalid Msg Type 01", objGot.m_szError)

        objBeat.m_arrRoomInfo = {New cPoslinkRoomsPacket.cHeartBeatEnq.cRoomInfo With {.m_szFolioID = "F1", .m_szName = "Smith"}}
        Dim objReply As New cPoslinkRoomsPacket.cHeartBeatEnq
        objReply.DecodeResponseToPosLink(objBeat.ResponseToPosLink)
        Assert.Single(objReply.m_arrRoomInfo)
        Assert.Equal("Smith", objReply.m_arrRoomInfo(0).m_szName)
    End Sub

    <Fact>
    Public Sub GuestEnquiryFrameAndRoomReply()
        Dim objEnq As New cPoslinkRoomsPacket.cGuestEnquiry With {.m_szRoomNo = "12", .m_iEcrNo = 3, .m_iPortNo = 1, .m_bRetry = True}
        Dim objGot As New cPoslinkRoomsPacket.cGuestEnquiry
        objGot.DecodePacketFromPosLink(objEnq.PosLinkSendString())
        Assert.Equal("12", objGot.m_szRoomNo)
        Assert.True(objGot.m_bRetry)

        Dim szFrame As String = objEnq.RoomsDataString()
        Assert.Equal(" 1R12  " & Space(12) & "0001", cUtilities.GetDataBlock(szFrame, STX, ETX))
        Assert.Contains("ID#3", szFrame)
        Assert.Equal(cUtilities.CalcCheckSum(szFrame.Substring(0, szFrame.Length - 5)) & EOT, szFrame.Substring(szFrame.Length - 5))

        objGot.DecodeInterfaceResponse(STX & "0101" & "F" & "SMITH J".PadRight(23) & ETX)
        Assert.False(objGot.m_bError)
        Assert.False(objGot.m_bRetry)
        Assert.Equal("F", objGot.m_arrRoomInfo(0).m_szFolioID)
        Assert.Equal("SMITH J", objGot.m_arrRoomInfo(0).m_szName.Trim())
        objGot.DecodeInterfaceResponse(STX & "0103" & ETX)
        Assert.Equal("Vacant Room", objGot.m_szError)
        objGot.DecodeInterfaceResponse(STX & "0201" & ETX)
        Assert.True(objGot.m_bRetry)
    End Sub

    <Fact>
    Public Sub RoomChargeFrameCarriesTheCategoryTotals()
        Dim objCharge As New cPoslinkRoomsPacket.cRoomCharge With {.m_szRoomNo = "12", .m_iEcrNo = 3, .m_iPortNo = 1, .m_lTransNo = 123, .m_iGuestNumber = 2, .m_dTaxTotal = 2.5}
        objCharge.AddItem(1, 0, 10D, "Dinner", "1")
        objCharge.AddItem(1, 0, 2.5D, "Wine", "9")
        objCharge.AddItem(1, 0, 1.25D, "Service", "2")
        Assert.Equal(12.5, objCharge.m_dCatTotal1)
        Dim objTwo As New cPoslinkRoomsPacket.cRoomCharge
        objTwo.AddItem(2, 0, 10D, "Dinner", "1")
        Assert.Equal(20.0, objTwo.m_dCatTotal1)

        Dim objGot As New cPoslinkRoomsPacket.cRoomCharge
        objGot.DecodePacketFromPosLink(objCharge.PosLinkSendString())
        Assert.Equal(123L, objGot.m_lTransNo)
        Assert.Equal(12.5, objGot.m_dCatTotal1)
        Assert.Equal(1.25, objGot.m_dCatTotal2)

        Dim szBody As String = cUtilities.GetDataBlock(objCharge.RoomsDataString(), STX, ETX)
        Assert.Equal(139, szBody.Length)
        Assert.Equal("02 001000123001016" & "12  ", szBody.Substring(0, 22))
        Assert.Equal("2000" & "00012.50" & "00001.25" & "00000.00" & "00000.00" & "00002.50", szBody.Substring(44, 44))
        Assert.Equal("N 000123", szBody.Substring(131))

        objGot.DecodeInterfaceResponse(STX & "0201" & "000456" & ETX)
        Assert.False(objGot.m_bError)
        Assert.Equal("000456", objGot.m_szCheckNo)
        objGot.m_lTransNo = 124
        Dim objReply As New cPoslinkRoomsPacket.cRoomCharge
        objReply.DecodeResponseToPosLink(objGot.ResponseToPosLink)
        Assert.Equal(124L, objReply.m_lTransNo)
        Assert.Equal("000456", objReply.m_szCheckNo)
        objGot.DecodeInterfaceResponse(STX & "0205" & ETX)
        Assert.Equal("No Credit", objGot.m_szError)
    End Sub

    <Fact>
    Public Sub RoomPostingPacketRoundTripsHeaderLinkAndItems()
        Dim objSite As New cRoomSiteIdsDetailRec With {.m_eInterface = cRoomSiteIdsDetail.enumRoomsSystem.eWelcomeSystems,
            .m_eCommsMode = cRoomSiteIdsDetail.enumCommsMode.eTCPIP, .m_szURL = " 127.0.0.1 ", .m_lIPPort = 6001, .m_lTimeout = 2, .m_szUserName = "till", .m_bRTSEnable = True}
        Dim objPost As New cPostToRoomData("12") With {.m_lTransNo = 123, .m_iGuestNumber = 2, .m_dMediaTotal = 16.5}
        objPost.Init(objSite)
        objPost.SiteID = "S1"
        ' Welcome Systems takes codes 1 to 3; consolidated lines add up under their code.
        objPost.AddItem(cTransItem.eLineTypes.ePLU, "2", "Dinner", 1, 10.0, 1.0, True, objSite, 0, 0, 0)
        objPost.AddItem(cTransItem.eLineTypes.ePLU, "7", "Wine", 1, 5.0, 0.5, True, objSite, 0, 0, 0)
        objPost.AddItem(cTransItem.eLineTypes.ePLU, "9", "Port", 1, 1.5, 0, True, objSite, 0, 0, 0)
        Assert.Equal(2, objPost.m_arrPostingItems.Length)
        Assert.Equal(6.5D, objPost("3"))

        Dim objGot As New cPostToRoomData("")
        objGot.DecodePacket(objPost.DataString)
        Assert.Equal("12", objGot.m_szRoomNo)
        Assert.Equal(123L, objGot.m_lTransNo)
        Assert.Equal(16.5, objGot.m_dMediaTotal)
        Assert.Equal("S1", objGot.SiteID)
        Assert.Equal(5, objGot.TimeOutSeconds)
        Assert.Equal(cRoomSiteIdsDetail.enumCommsMode.eTCPIP, objGot.CommsMode)
        Assert.Equal(cRoomSiteIdsDetail.enumRoomsSystem.eWelcomeSystems, objGot.RoomsSystem)
        Assert.Equal("127.0.0.1", objGot.IP)
        Assert.Equal(6001, objGot.IPPort)
        Assert.True(objGot.RTSEnable)
        Assert.Equal("till", objGot.UserName)
        Assert.Equal(2, objGot.m_arrPostingItems.Length)
        Assert.Equal(16.5D, objGot.TotalVal)
        Assert.Equal(0.5D, objGot.TaxTotal("3"))
        Assert.Equal("Wine", objGot.m_arrPostingItems(1).m_szDescription)
    End Sub

End Class
