Imports System.Net

''' <summary>
''' The project's own helper classes through their callers: the file lists in date order, the
''' user texts after Change Language, the error post over cHttpReq and the split date parts.
''' </summary>
Public Class HelperClassTests

    <Fact>
    Public Sub ThemesAreListedLatestFirstAndListenerFilesOldestFirst()
        Dim szPath As String = Path.Combine(Path.GetTempPath(), "eposthemes-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(szPath & "Themes")
        Dim objThemes As New cThemes
        Assert.True(objThemes.Save(szPath, "T-OLD", "Old", True, ""))
        Assert.True(objThemes.Save(szPath, "T-NEW", "New", True, ""))
        Assert.True(objThemes.Save(szPath, "T-MID", "Mid", True, ""))
        File.SetLastWriteTime(szPath & "Themes/T-OLD.txt", Date.Now.AddHours(-2))
        File.SetLastWriteTime(szPath & "Themes/T-MID.txt", Date.Now.AddHours(-1))

        Dim objView As New CustomControl.RoundedListview
        objThemes.InitProgramView(objView, cProgramItems.enumProgramOptions.eThemes, "", "", szPath)
        Assert.Equal(New Object() {"T-NEW", "T-MID", "T-OLD"}, objView.Items.Select(Function(o) o.ItemData2).ToArray())
        Assert.Equal(New String() {"T-OLD.txt", "T-MID.txt", "T-NEW.txt"},
                     cUtilities.GetFiles(szPath & "Themes", "*.txt", clsCompareFileInfo.eSortOrder.eOldestFirst).Cast(Of String).Select(Function(s) Path.GetFileName(s)).ToArray())
        ' Given several masks, each mask's files come in turn, sorted among themselves.
        Assert.Equal(New String() {"T-NEW.txt", "T-OLD.txt", "T-MID.txt"},
                     cUtilities.GetFiles(szPath & "Themes", New ArrayList({"T-NEW.txt", "T-*D.txt"}), clsCompareFileInfo.eSortOrder.eOldestFirst).Cast(Of String).Select(Function(s) Path.GetFileName(s)).ToArray())
    End Sub

    <Fact>
    Public Sub ChangeLanguageKeySetsTheLanguageTheTextsAreGivenIn()
        Dim objRec As New cFunctionsRec
        objRec.m_eFunctionType = cFunctions.FunctionKey.ChangeLanguage
        objRec.m_lDropDownVal1 = cUsrTxt.eCountrys.eEnglish
        Dim objKey As New FunctionFlags.cChangeLanguage(objRec)
        Assert.Equal(cUsrTxt.eCountrys.eEnglish, cUsrTxt.Country)
        Assert.Equal("5 Days Left", cUsrTxt.Txt("#1 Days Left", 5))
        Assert.Equal("Table 12", cTransaction.TrackTypeDescription(cTransaction.eTrackType.eTable, 12))
        Assert.Equal("Unauthorized", cUsrTxt.UnauthorizedString("usd"))
        Assert.Equal("Unauthorised", cUsrTxt.UnauthorizedString("GBP"))
    End Sub

    <Fact>
    Public Sub HttpReqPostsTheErrorFormAndReadsTheReply()
        Dim objPort As New Sockets.TcpListener(IPAddress.Loopback, 0)
        objPort.Start()
        Dim szUrl As String = "http://127.0.0.1:" & CType(objPort.LocalEndpoint, IPEndPoint).Port & "/ErrorService/"
        objPort.Stop()
        Dim objServer As New HttpListener
        objServer.Prefixes.Add(szUrl)
        objServer.Start()
        Try
            Dim szBody As String = Nothing
            Dim szType As String = Nothing
            Dim szHeader As String = Nothing
            Dim iStatus As Integer = 200
            Dim objServe As Action = Sub()
                                         Dim objCtx As HttpListenerContext = objServer.GetContext()
                                         Using objReader As New StreamReader(objCtx.Request.InputStream, Text.Encoding.UTF8)
                                             szBody = objReader.ReadToEnd()
                                         End Using
                                         szType = objCtx.Request.ContentType
                                         szHeader = objCtx.Request.Headers("X-Till")
                                         objCtx.Response.StatusCode = iStatus
                                         Dim arrReply As Byte() = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><cSendErrorResult xmlns=""http://tempuri.org/""><m_bError>true</m_bError><m_szError>Bad Licence</m_szError><m_szTo>support@127.0.0.1</m_szTo></cSendErrorResult>")
                                         objCtx.Response.OutputStream.Write(arrReply, 0, arrReply.Length)
                                         objCtx.Response.Close()
                                     End Sub
            Dim szForm As String = "KEY:" & Guid.NewGuid.ToString & Chr(4) & "APP:PosLink" & Chr(4) & "SUBJECT:Till £ error" & Chr(4) & "TO:" & Chr(4)
            Dim objHeaders As New cErrorSending.cHeaderInfo
            objHeaders.AddHeader("X-Till", "3")

            Dim objTask As Threading.Tasks.Task = Threading.Tasks.Task.Run(objServe)
            Dim objHttp As New cHttpReq("", "")
            objHttp.TimeOutSeconds = 10
            Dim objResult As cHttpReq.cWebRequestResult = objHttp.DoPostRequest(szUrl & "RecieveError", objHeaders, szForm, String.Empty, String.Empty)
            Assert.True(objTask.Wait(10000))
            Assert.Equal(cHttpReq.cWebRequestResult.eNumErrorCodes.eNone, objResult.m_eErrorCode)
            Assert.Equal(szForm, szBody)
            Assert.Equal("application/x-www-form-urlencoded", szType)
            Assert.Equal("3", szHeader)
            ' The reply is read as SendError reads it.
            Assert.Equal("true", cUtilities.GetXMLValue(objResult.m_szData, "m_bError"))
            Assert.Equal("Bad Licence", cUtilities.GetXMLValue(objResult.m_szData, "m_szError"))
            Assert.Equal("support@127.0.0.1", cUtilities.GetXMLValue(objResult.m_szData, "m_szTo"))

            ' A refused post comes back as an error with its reason, not as a throw.
            iStatus = 500
            objTask = Threading.Tasks.Task.Run(objServe)
            objResult = objHttp.DoPostRequest(szUrl & "RecieveError", Nothing, szForm, String.Empty, String.Empty)
            Assert.True(objTask.Wait(10000))
            Assert.Equal(cHttpReq.cWebRequestResult.eNumErrorCodes.eError, objResult.m_eErrorCode)
            Assert.Contains("500", objResult.m_szError)
        Finally
            objServer.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EmployeeSpendLimitDatesComeBackFromTheirParts()
        Dim objLimit As New cTransaction.cEmployeeSpendLimit
        objLimit.m_dLimit = 50
        objLimit.m_dtStartDate = New Date(2024, 1, 1)
        objLimit.m_dtEndDate = New Date(2025, 1, 1)
        Dim objRead As New cTransaction.cEmployeeSpendLimit
        objRead.DecodeDataString(objLimit.DataString)
        Assert.Equal(New Date(2024, 1, 1), objRead.m_dtStartDate)
        Assert.Equal(New Date(2025, 1, 1), objRead.m_dtEndDate)
        Assert.True(objRead.IsYearly)
        ' Parts that make no date give the 1 January 1900 "no date".
        objRead.DecodeDataString("0" & ChrW(31) & "0" & ChrW(31) & "0" & ChrW(31) & "31" & ChrW(31) & "2" & ChrW(31) & "2024")
        Assert.Equal(New Date(1900, 1, 1), objRead.m_dtStartDate)
    End Sub

End Class
