''' <summary>
''' J27 to J32: global options, flags and settings, the terminal's own record, the local credential
''' file, the registry values and the interface settings, stored and read back as a host does.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub GlobalOptionsSaveToTheOptionsRowAndItsDetailRows()
        Dim szPath As String = TestDatabase.AppPath
        Dim objOpt As cOptionsRec = cGlobalOptions.GetOption
        Dim arrOld() As Object = {objOpt.CompanyCode, objOpt.StorePostCode, objOpt.MaxBillNo}
        Try
            objOpt.CompanyCode = "C6001"
            objOpt.StorePostCode = "AB6 0CD"
            objOpt.MaxBillNo = 6099
            Assert.True(cGlobalOptions.SaveOptions())

            Dim objLoaded As New cOptionsRec
            Assert.True(objLoaded.Load())
            Assert.Equal("C6001", objLoaded.CompanyCode)
            Assert.Equal("AB6 0CD", objLoaded.StorePostCode)
            Assert.Equal(6099, objLoaded.MaxBillNo)
            Assert.Equal(1L, New cGlobalOptions().GetRecordCount())
        Finally
            objOpt.CompanyCode = CStr(arrOld(0))
            objOpt.StorePostCode = CStr(arrOld(1))
            objOpt.MaxBillNo = CInt(arrOld(2))
            cGlobalOptions.SaveOptions()
        End Try
    End Sub

    <Fact>
    Public Sub GlobalFlagsUpdateTheTableAndTheCache()
        Dim szPath As String = TestDatabase.AppPath
        Dim eFlag As cGlobalFlags.eFlagOptions = cGlobalFlags.eFlagOptions.UsePluIfBarcodeNotFound
        Dim bOld As Boolean = cGlobalFlags.GetOption(eFlag)
        Try
            Assert.True(cGlobalFlags.UpdateFlag(eFlag, Not bOld))
            Dim objFlags As New cGlobalFlags
            Dim objBit As cFlagBit = objFlags.GetFlag(eFlag)
            Assert.Equal(Not bOld, objBit.Value)
            Assert.Equal(Not bOld, objFlags.GetFlagFromDataBase(objBit.FlagNo, objBit.BitNo))
            Assert.True(objFlags.DoesFlagRecordExist(eFlag))

            Assert.True(objFlags.SetFlagBit(objBit.FlagNo, objBit.BitNo, bOld))
            cGlobalFlags.ReCache()
            Assert.Equal(bOld, cGlobalFlags.GetOption(eFlag))
        Finally
            cGlobalFlags.UpdateFlag(eFlag, bOld)
        End Try
    End Sub

    <Fact>
    Public Sub GlobalSettingsRewriteTheRowsOfTheirType()
        Dim szPath As String = TestDatabase.AppPath
        Dim objSettings As New cGlobalSettings
        Dim objRear As cGlobalSettings.cRearDisplaySettings = CType(objSettings.GetInterFace(cGlobalSettings.eGlobalSettingsType.eRearDisplay), cGlobalSettings.cRearDisplaySettings)
        objRear.RearMessage1 = "Welcome 6001"
        objRear.RearMessage2 = ""
        objRear.RearLCDItems = 6
        Assert.True(objRear.SaveRecord(Nothing))

        objSettings.Cache()
        Dim objSetting As cGlobalSettings.cGlobalSetting = objSettings.FindCache(cGlobalSettings.eGlobalSettingsType.eRearDisplay)
        Assert.Equal("Welcome 6001", objSetting(1))
        Assert.Equal(6, objSetting.IntField(6))
        ' An empty field is dropped from the table, not stored blank.
        Assert.False(objSettings.Find("RecordType=1 AND FieldNo=2", True))
        objSettings.Close()
    End Sub

    <Fact>
    Public Sub TerminalConfigSavesAndLoadsTheEcrRecord()
        Dim szPath As String = TestDatabase.AppPath
        Dim objConfig As New cTerminalConfig
        Dim objOld As cECRRec = Nothing
        If objConfig.Open("Select * From EcrConfig", True) AndAlso Not objConfig.EOF Then objConfig.LoadEcrRec(szPath, objOld)
        objConfig.Close()
        Try
            Dim objEcr As New cECRRec
            objEcr.EcrNo = 61
            objEcr.Description = "Till 6001"
            objEcr.ClerkTimeOut = 45
            objEcr.ReceiptHeaderText(2) = "Header 6001"
            objEcr(3) = True
            objEcr.EnabledKVs(2) = True
            Assert.True(objConfig.SaveEcrRec(objEcr))

            Dim objLoaded As cECRRec = Nothing
            Assert.True(objConfig.Open("Select * From EcrConfig", True))
            objConfig.LoadEcrRec(szPath, objLoaded)
            objConfig.Close()
            Assert.Equal(61, objLoaded.EcrNo)
            Assert.Equal("Till 6001", objLoaded.Description)
            Assert.Equal(45, objLoaded.ClerkTimeOut)
            Assert.Equal("Header 6001", objLoaded.ReceiptHeaderText(2))
            Assert.True(objLoaded(3))
            Assert.False(objLoaded(4))
            Assert.True(objLoaded.EnabledKVs(2))
            Assert.Equal(1L, objConfig.GetRecordCount())
        Finally
            If objOld Is Nothing Then objConfig.DeleteALL("") Else objConfig.SaveEcrRec(objOld)
        End Try
    End Sub

    <Fact>
    Public Sub LocalFileSettingsKeepTheCredentialsInConfigTxt()
        Dim szPath As String = TestDatabase.AppPath
        cLocalFileSettings.LoadSettings(szPath)
        cLocalFileSettings.UserName = "user6001"
        cLocalFileSettings.Password = "pw6001"
        Assert.True(cLocalFileSettings.SaveSettings())
        cLocalFileSettings.UserName = ""
        cLocalFileSettings.Password = ""
        cLocalFileSettings.LoadSettings(szPath)
        Assert.Equal("user6001", cLocalFileSettings.UserName)
        Assert.Equal("pw6001", cLocalFileSettings.Password)
        Assert.Equal({"USERNAME" & Chr(2) & "user6001", "PASSWORD" & Chr(2) & "pw6001"}, IO.File.ReadAllLines(szPath & "Config.txt"))
    End Sub

    <Fact>
    Public Sub RegistryValuesAreWrittenAndReadUnderLocalMachine()
        Dim szPath As String = TestDatabase.AppPath
        Dim szKey As String = "SOFTWARE\EposTest" & Guid.NewGuid().ToString("N")
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(szKey & "\Till1").Close()
        Try
            Dim objReg As New cRegestry
            objReg.SetLocalMachineStringVal(szKey, "Name", "Shop 6001")
            objReg.SetLocalMachineIntVal(szKey, "Port", 6001)
            Assert.Equal("Shop 6001", objReg.GetLocalMachineStringVal(szKey, "Name"))
            Assert.Equal(6001, objReg.GetLocalMachineIntVal(szKey, "Port"))
            Assert.Equal(0, objReg.GetLocalMachineIntVal(szKey, "Missing"))
            Assert.Equal(-1, objReg.GetLocalMachineIntVal(szKey & "\None", "Port"))
            ' Mono's registry keeps key names in lower case.
            Assert.Equal("till1", CStr(objReg.GetLocalMachineKeys(szKey)(0)).ToLower())
            ' A key that does not exist is not created by a write.
            objReg.SetLocalMachineStringVal(szKey & "\None", "Name", "x")
            Assert.Empty(objReg.GetLocalMachineKeys(szKey & "\None"))
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(szKey)
        End Try
    End Sub

    <Fact>
    Public Sub InterfaceSettingsAreStoredPerTypeAndField()
        Dim szPath As String = TestDatabase.AppPath
        Dim objInterfaces As New cInterfaces
        Dim objCheck As cInterfaces.cMyCheckInterface = CType(objInterfaces.GetInterFace(cInterfaces.eInterfaceType.eMyCheck), cInterfaces.cMyCheckInterface)
        objCheck.URL = "http://127.0.0.1:6001/"
        objCheck.TimeOut = 45
        objCheck.Location = "L6001"
        Assert.True(objCheck.SaveRecord(Nothing))

        objInterfaces.Cache()
        Dim objLoaded As cInterfaces.cMyCheckInterface = CType(objInterfaces.GetInterFace(cInterfaces.eInterfaceType.eMyCheck), cInterfaces.cMyCheckInterface)
        Assert.NotSame(objCheck, objLoaded)
        Assert.Equal("http://127.0.0.1:6001/", objLoaded.URL)
        Assert.Equal(45, objLoaded.TimeOut)
        Assert.Equal("L6001", objLoaded.Location)
        Assert.Equal(3L, objInterfaces.GetRecordCount("RecordType=1"))
    End Sub

End Class
