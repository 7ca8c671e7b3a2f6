''' <summary>
''' D52 to D62 where they run here: ZIP archives, JSON and XML text, hashes and encodings, check
''' digits, dates and timers, Mono's registry, the terminal's network identity and the font and
''' image pick lists.
''' </summary>
Public Class UtilityTests

    Public Sub New()
        SecTemp.UseTempRegistry()
    End Sub

    Private Shared Function Entries(ByVal ParamArray arrPairs() As String) As ArrayList
        Dim arrFiles As New ArrayList
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            arrFiles.Add(New cZIPUtilitiy.cZipAddEntry(arrPairs(i), arrPairs(i + 1)))
        Next
        Return arrFiles
    End Function

    <Fact>
    Public Sub PasswordZipExtractsWithItsPasswordOnly()
        Dim szDir As String = SecTemp.NewFolder()
        IO.File.WriteAllText(szDir & "a.txt", "first file")
        IO.File.WriteAllText(szDir & "b.txt", "second file")
        Dim objZip As New cZIPUtilitiy()
        Assert.True(objZip.CreateZIP(szDir & "x.zip", "s3cret", Entries(szDir & "a.txt", "a.txt", szDir & "b.txt", "sub/b.txt")))
        Assert.False(objZip.CreateZIP(szDir & "y.zip", "", Entries(szDir & "missing.txt", "m.txt")))
        ' A listed file that can't be read fails the archive as well, after one that could be.
        Using objLock As New IO.FileStream(szDir & "b.txt", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            Assert.False(objZip.CreateZIP(szDir & "y.zip", "", Entries(szDir & "a.txt", "a.txt", szDir & "b.txt", "b.txt")))
        End Using
        Assert.False(IO.File.Exists(szDir & "y.zip"))

        objZip.Password = "s3cret"
        Dim objRes As cZIPUtilitiy.cExtractArchiveResult = objZip.ExtractArchive(szDir & "x.zip", szDir & "out")
        Assert.False(objRes.m_bError, objRes.m_szError)
        Assert.Equal(2, objRes.m_arrFiles.Count)
        Assert.Equal("first file", IO.File.ReadAllText(szDir & "out/a.txt"))
        Assert.Equal("second file", IO.File.ReadAllText(szDir & "out/sub/b.txt"))

        objZip.Password = "wrong"
        objRes = objZip.ExtractArchive(szDir & "x.zip", szDir & "out2")
        Assert.True(objRes.m_bError)
        Assert.Empty(objRes.m_arrFiles)

        ' An entry that climbs out of the folder is refused and nothing lands beside it.
        Assert.True(objZip.CreateZIP(szDir & "slip.zip", "", Entries(szDir & "a.txt", "../evil.txt")))
        objZip.Password = ""
        objRes = objZip.ExtractArchive(szDir & "slip.zip", szDir & "out3")
        Assert.True(objRes.m_bError)
        Assert.StartsWith("Invalid Entry Name", objRes.m_szError)
        Assert.False(IO.File.Exists(szDir & "evil.txt"))

        ' An archive cut short in its second entry's header is an error, not the end of the archive.
        Dim arrZip As Byte() = IO.File.ReadAllBytes(szDir & "x.zip")
        Array.Resize(arrZip, Text.Encoding.GetEncoding(28591).GetString(arrZip).IndexOf("PK" & ChrW(3) & ChrW(4), 4) + 10)
        IO.File.WriteAllBytes(szDir & "bad.zip", arrZip)
        objZip.Password = "s3cret"
        objRes = objZip.ExtractArchive(szDir & "bad.zip", szDir & "out4")
        Assert.True(objRes.m_bError)
        Assert.Single(objRes.m_arrFiles)
        ' One cut short at the end of its first entry's data is an error too.
        arrZip = IO.File.ReadAllBytes(szDir & "x.zip")
        Array.Resize(arrZip, Text.Encoding.GetEncoding(28591).GetString(arrZip).IndexOf("PK" & ChrW(7) & ChrW(8)) + 8)
        IO.File.WriteAllBytes(szDir & "bad.zip", arrZip)
        Assert.True(objZip.ExtractArchive(szDir & "bad.zip", szDir & "out5").m_bError)
    End Sub

    <Fact>
    Public Sub ByteArraysCompressAndRestore()
        Dim arrData As Byte() = Text.Encoding.UTF8.GetBytes(New String("x"c, 500) & "end")
        Dim objZipped As cUtilities.cCompressByteArrayResult = cUtilities.CompressByteArray(arrData)
        Assert.Equal(1, objZipped.m_iCompressType)
        Assert.True(objZipped.m_arrRet.Length < arrData.Length)
        Dim objBack As cUtilities.cDecompressBytesResult = cUtilities.DecompressBytes(objZipped.m_arrRet)
        Assert.True(objBack.m_bCompressed)
        Assert.Equal(arrData, objBack.m_arrRet)
        Assert.Equal(arrData, cUtilities.Decompress(cUtilities.Compress(arrData)))

        objBack = cUtilities.DecompressBytes(Text.Encoding.UTF8.GetBytes("not a zip archive"))
        Assert.False(objBack.m_bCompressed)
        Assert.Null(objBack.m_arrRet)
    End Sub

    <Fact>
    Public Sub JsonDecoderReadsNestedObjectsNumbersAndDates()
        Dim objDec As New cJSONDecoderEx("{""order"":{""id"":""5"",""customer"":{""id"":""9"",""name"":""Ann, B""}},""total"":3.5,""at"":""2024-03-05 10:07:02"",""note"":null}")
        Assert.True(objDec.Decode())
        Assert.Equal("5", objDec.GetString("id", "order"))
        Assert.Equal(9L, objDec.GetLong("id", "order.customer"))
        Assert.Equal("Ann, B", objDec.GetString("name"))
        Assert.Equal(3.5, objDec.GetDouble("total"))
        Assert.Equal(New Date(2024, 3, 5, 10, 7, 2), objDec.GetDate("at"))
        Assert.Equal("", objDec.GetString("note"))

        objDec = New cJSONDecoderEx("{""a"":[{""id"":""1""},{""id"":""2""},{""id"":""3""}],""o"":{""tags"":[1,2],""id"":""7""},""ok"": true,""at"": ""\/Date(0-0100)\/""}")
        Assert.True(objDec.Decode())
        Assert.Equal("3", objDec.GetString("id", "a.3"))
        Assert.Equal("7", objDec.GetString("id", "o"))
        Assert.True(objDec.GetBoolean("ok"))
        Assert.Equal(New Date(1969, 12, 31, 23, 0, 0), objDec.GetDate("at"))
    End Sub

    <Fact>
    Public Sub TextBuildersEscapeJsonAndFrameFormAndXml()
        Dim szJson As String = cUtilities.AddJSONStartObject("") &
            cUtilities.AddJSONField("name", "Tea ""Pot""" & vbCrLf & "\", True) &
            cUtilities.AddJSONField("qty", "2") &
            cUtilities.AddJSONArray("tags", """a"",""b""") & "," &
            cUtilities.AddJSONField("paid", "True", False, False) & cUtilities.AddJSONEndObject(False)
        Assert.Equal("{""name"": ""Tea \""Pot\""\r\n\\"",""qty"": 2,""tags"": [""a"",""b""],""paid"": true}", szJson)

        Assert.Equal("--B" & vbLf & "Content-Disposition: form-data; name=""f""" & vbLf & vbLf & "v" & vbLf & "--B--" & vbLf,
                     cUtilities.AddFormField("B", "f", "v") & cUtilities.AddFormField("B", "", ""))
        Dim objEl As Xml.XmlElement = cUtilities.CreateXMLElement("<Sale No=""7""><Total>1.50</Total></Sale>")
        Assert.Equal("7", objEl.GetAttribute("No"))
        Assert.Equal("1.50", objEl("Total").InnerText)
        ' An error page cut short before its closing tags is left as it came.
        Dim szErr As String = "<html><body><p xmlns="""">Not found"
        cUtilities.DecodeXMLError(szErr)
        Assert.Equal("<html><body><p xmlns="""">Not found", szErr)
        ' With no body, the text of the element is kept, also when the page starts with it.
        szErr = "<p xmlns="""">Not found</p>"
        cUtilities.DecodeXMLError(szErr)
        Assert.Equal("Not found", szErr)
    End Sub

    <Fact>
    Public Sub EncodingsAndHashesMatchTheirStandards()
        Assert.Equal("a%20b%2F%E9~-_.", cUtilities.UrlEncode("a b/é~-_."))
        Assert.Equal("Pz8-w6k", cUtilities.Base64UrlEncode("??>é"))
        Assert.Equal("Café", cUtilities.FromBase64String(cUtilities.ToBase64String("Café")))

        Dim arrTen As Byte() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10}
        Assert.Equal("AEBAGBAFAYDQQCIK", cUtilities.ToBase32String(arrTen))
        Assert.Equal(arrTen, cUtilities.FromBase32String("AEBAGBAFAYDQQCIK"))
        Assert.Equal("MZXW6YTBOI======", cUtilities.ToBase32String(Text.Encoding.ASCII.GetBytes("foobar")))
        Assert.Equal("foobar", Text.Encoding.ASCII.GetString(cUtilities.FromBase32String("MZXW6YTBOI======")))

        Assert.Equal("97yD9DBThCSxMpjmqm-xQ-9NWaFJRhdZl0edvC0aPNg", cUtilities.HMACSHA256("The quick brown fox jumps over the lazy dog", "key"))
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", cUtilities.CreateSHA1Hash("ab", "c"))
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", cUtilities.CreateSHA256Hash("abc"))
        Assert.StartsWith("DDAF35A193617ABA", cUtilities.GenerateHash(" abc "))
    End Sub

    <Fact>
    Public Sub CheckDigitsAndShortCodesMatchTheirStandards()
        Assert.Equal(2, cUtilities.Mod10CheckDigit("03600029145"))
        Assert.Equal(3, cUtilities.calcModulus10("7992739871"))
        Assert.True(cUtilities.IsValidGtin("4006381333931"))
        Assert.True(cUtilities.IsValidGtin("036000291452"))
        Assert.False(cUtilities.IsValidGtin("4006381333932"))
        Assert.False(cUtilities.IsValidGtin("40063813339A1"))
        Assert.Equal("1Z", cUtilities.Base36Encode(71))
        Assert.Equal("BA", cUtilities.Base34Encode(34))

        Dim arrFrame As Byte() = {&H2, &H31, &H32, &H3}
        Dim iBcc As Integer = cUtilities.CalcBCC(arrFrame)
        Assert.Equal(iBcc, cUtilities.CalcBCC(Text.Encoding.ASCII.GetString(arrFrame), cUtilities.EncodingFormat.eAscII))
        Assert.True(cUtilities.CheckSumOK({&H2, &H31, &H32, &H3, CByte(iBcc)}))
        Assert.False(cUtilities.CheckSumOK({&H2, &H31, &H33, &H3, CByte(iBcc)}))
    End Sub

    <Fact>
    Public Sub TaxWordsAndMaskedCards()
        Assert.Equal(10.0, cUtilities.CalcTax(50, 20))
        Assert.Equal(0.0, cUtilities.CalcTax(50, 0))
        Assert.Equal(20D, cUtilities.CalcTaxOnGross(120D, 20))
        Assert.Equal("one thousand two hundred and thirty-four", cUtilities.GetNumberWords(1234))
        Assert.Equal("negative fifteen", cUtilities.GetNumberWords(-15))
        Assert.Equal("123456*****2345*", cUtilities.MaskCard("1234567890123456"))
        Assert.Equal("1234567890", cUtilities.MaskCard("1234567890"))
        Assert.Equal("XXXXXXXXXXXX3456", cUtilities.MaskCardShowLast4("1234567890123456"))
    End Sub

    <Fact>
    Public Sub DatesParseFormatAndRollAtTheBusinessHour()
        Dim dtDay As New Date(2024, 3, 5)
        Assert.Equal(dtDay, cUtilities.StringToDate("05/03/2024"))
        Assert.Equal(dtDay, cUtilities.StringToDate("05-03-2024"))
        Assert.Equal(dtDay, cUtilities.StringToDate_USFormatString("03/05/2024"))
        Assert.Equal(dtDay, cUtilities.StringToDateYYMMDD("2024-03-05T10:07:02"))
        Assert.Equal(Date.MinValue, cUtilities.StringToDate("31/02/2024"))
        Assert.Equal(New Date(2024, 3, 5, 15, 15, 0), cUtilities.StringToTime(dtDay, "3:15PM"))
        Assert.Equal(New Date(2024, 3, 5, 0, 5, 0), cUtilities.StringToTime(dtDay, "12:05am"))
        Assert.Equal(New Date(2024, 3, 5, 10, 7, 2), cUtilities.MakeDate(5, 3, 2024, 10, 7, 2))
        Assert.Equal(New Date(1900, 1, 1), cUtilities.MakeDate(0, 0, 0))
        Assert.Equal("05-03-2024 09:07", cUtilities.FormatDateTime(5, 3, 2024, 9, 7, 0))

        Assert.Equal(New Date(2024, 3, 9), cUtilities.GetBusinessDate(New Date(2024, 3, 10, 2, 0, 0), 4))
        Assert.Equal(New Date(2024, 3, 9), cUtilities.GetBusinessDate(New Date(2024, 3, 10, 3, 59, 59), 4))
        Assert.Equal(New Date(2024, 3, 10), cUtilities.GetBusinessDate(New Date(2024, 3, 10, 4, 0, 0), 4))
        Assert.Equal(New Date(2024, 3, 11), cUtilities.GetBusinessDate(New Date(2024, 3, 10, 20, 0, 0), 18))

        Dim dtNow As Date = Date.Now
        Assert.Equal(TimeZoneInfo.Local.GetUtcOffset(dtNow), cTimeZoneInfo.GetUtcOffset(dtNow))
    End Sub

    <Fact>
    Public Sub TimersFallDueWhenTheirTimeIsUp()
        Dim objTimer As New cTimer(60)
        Dim objWait As New cWaitTimer(60)
        Assert.False(objTimer.TimerNowDue)
        Assert.False(objWait.TimerNowDue)
        Assert.Equal(1, objWait.TimeOutMinutes)
        objTimer.TimeOutSeconds = 0
        objWait.TimeOutMinutes = 0
        Assert.True(objTimer.TimerNowDue)
        Assert.True(objWait.TimerNowDue)
    End Sub

    <Fact>
    Public Sub RegistryValuesWriteAndReadOnMono()
        Dim szKey As String = "Software\EposSecTest" & Guid.NewGuid().ToString("N")
        Dim objReg As New cRegestry()
        Try
            Assert.True(cUtilities.SetRegValue("HKEY_LOCAL_MACHINE\" & szKey, "Name", "Till 1"))
            Assert.True(cUtilities.SetRegValue("HKEY_LOCAL_MACHINE\" & szKey & "\sub", "Count", 5))
            Assert.Equal("Till 1", objReg.GetLocalMachineStringVal(szKey, "Name"))
            Assert.Equal(5, objReg.GetLocalMachineIntVal(szKey & "\sub", "Count"))
            Assert.Equal({"sub"}, objReg.GetLocalMachineKeys(szKey).ToArray())
            Assert.Equal({"sub"}, cUtilities.GetRegKeys(szKey).ToArray())

            objReg.SetLocalMachineStringVal(szKey, "Name", "Till 2")
            objReg.SetLocalMachineIntVal(szKey & "\sub", "Count", 7)
            Assert.Equal("Till 2", cUtilities.GetRegValueString("HKEY_LOCAL_MACHINE\" & szKey, "Name"))
            Assert.Equal(7, objReg.GetLocalMachineIntVal(szKey & "\sub", "Count"))

            ' Missing keys read as empty or -1, and the setters do not create them.
            objReg.SetLocalMachineStringVal(szKey & "\None", "Name", "x")
            Assert.Equal("", objReg.GetLocalMachineStringVal(szKey & "\None", "Name"))
            Assert.Equal(-1, objReg.GetLocalMachineIntVal(szKey & "\None", "Count"))
            Assert.Equal("", cUtilities.GetRegValueString("HKEY_LOCAL_MACHINE\" & szKey & "\None", "Name"))
            Assert.Empty(objReg.GetLocalMachineKeys(szKey & "\None"))
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(szKey, False)
        End Try
    End Sub

    <Fact>
    Public Sub TerminalAddressIsPickedByRangeOrNetworkCard()
        Dim szApp As String = SecTemp.NewFolder()
        Dim objEcr As New cECRRec With {.LocalRange = "127.0.0", .NetWorkInterface = "Any Available Interface"}
        Dim objInfo As AdapterInfo.IPInfo.cIPINFO_STRUCT = AdapterInfo.IPInfo.GetThisIPInfo(szApp, objEcr, True, True, cLog.eLogType.eNONE)
        Assert.Equal({"127.0.0.1", "255.0.0.0", "127.255.255.255"}, {objInfo.IPAddress, objInfo.SubNetMask, objInfo.BroadCastAddress})

        objEcr = New cECRRec With {.IPAddress = "127.0.0.1", .NetWorkInterface = "Any Available Interface"}
        Assert.Equal("127.0.0.1", AdapterInfo.IPInfo.GetThisIPInfo(szApp, objEcr, False, False, cLog.eLogType.eNONE).IPAddress)

        objEcr = New cECRRec With {.NetWorkInterface = "no such network card"}
        objInfo = AdapterInfo.IPInfo.GetThisIPInfo(szApp, objEcr, False, True, cLog.eLogType.eNONE)
        Assert.True(objInfo.m_bNoIpAddressesDetected)
        Assert.Equal("", objInfo.IPAddress)
    End Sub

    <Fact>
    Public Sub FontAndImagePickListsFillTheirCombos()
        Dim szApp As String = SecTemp.NewFolder()
        Dim objFonts As New cFontFamily(szApp)
        Dim objFontCombo As New CustomControl.FontCombo.FontComboBox()
        objFonts.InitCombo(objFontCombo)
        Dim arrNames As List(Of String) = objFontCombo.Items.Cast(Of String)().ToList()
        Assert.Contains("Arial", arrNames)
        Assert.Equal(0, objFontCombo.SelectedIndex)
        For Each szInstalled As String In objFonts.GetInstalledFonts().Keys
            Assert.Contains(szInstalled, arrNames)
        Next
        Assert.Equal(arrNames.Distinct().Count(), arrNames.Count)

        Dim szFolder As String = cImages.GetImagePath(szApp, cImages.eImageType.eKeyboard)
        Assert.Equal(szApp & "Images\Keyboard\", szFolder)
        IO.Directory.CreateDirectory(szFolder)
        For Each szFile As String In {"a.png", "B.JPG", "c.mp4", "d.txt"}
            IO.File.WriteAllText(szFolder & szFile, "")
        Next
        Dim objCombo As New CustomControl.ComboBoxEx()
        cImages.InitCombo(objCombo, szApp, cImages.eImageType.eKeyboard)
        Dim arrShown As List(Of String) = objCombo.Items.Cast(Of CustomControl.ComboBoxExItem)().Select(Function(o) CStr(o.ItemData)).ToList()
        Assert.Equal({"", "B.JPG", "a.png", "c.mp4"}, arrShown.OrderBy(Function(s) s, StringComparer.Ordinal))
        Dim arrImages As New ArrayList
        cImages.InitArray(arrImages, szApp, cImages.eImageType.eKeyboard)
        Assert.Equal({"<NO IMAGE>", "B.JPG", "a.png"}, arrImages.Cast(Of CustomControl.ComboBoxExItem)().Select(Function(o) CStr(o(1))).OrderBy(Function(s) s, StringComparer.Ordinal))
    End Sub

End Class
