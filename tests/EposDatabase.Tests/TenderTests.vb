''' <summary>
''' J22: tenders, card mappings and the EFT transaction records of a card payment. Media numbers
''' 7200-7299, EFT references eft-72xx.
''' </summary>
Public Class TenderTests

    <Fact>
    Public Sub ForeignTenderTakesItsRateAndCardSchemesSwapToTheirTender()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cMedia, "MediaNo", 7201, "Description", "Euro", "MediaType", cMediaRec.eNumMediaTypes.DIDIXGIFTCARD, "OtherCurrency", True)
        InsertRow(New cMedia, "MediaNo", 7202, "Description", "Amex", "MediaType", cMediaRec.eNumMediaTypes.EFT)
        Dim objMedias As New cMedia
        objMedias.Cache()
        Assert.Equal("Euro", objMedias.FindMediaType(cMediaRec.eNumMediaTypes.DIDIXGIFTCARD).Description)

        ' The rate is written on the row the recordset stands on, once.
        Assert.True(objMedias.Open("Select * From Medias Where MediaNo=7201", False))
        Assert.True(objMedias.UpdateCurrencyData(1.25, New DateTime(2024, 3, 4)))
        objMedias.Close()
        Assert.True(objMedias.Open("Select * From Medias Where MediaNo=7201", False))
        Assert.False(objMedias.UpdateCurrencyData(1.25, New DateTime(2024, 3, 5)))
        objMedias.Close()
        Dim objEuro As cMediaRec = objMedias.FindCache(7201)
        Assert.Equal(0.8, objEuro.MediaRate, 9)
        Dim dRounding As Double
        Assert.Equal(8.0, objEuro.TenderAmountExact(10, dRounding, False), 9)
        Assert.Equal(-8.0, objEuro.TenderAmountExact(10, dRounding, True), 9)
        Assert.Equal(9.0, objEuro.TenderAmountNext100(10.2D, False), 9)
        Assert.Equal(-9.0, objEuro.TenderAmountNext100(-10.2D, False), 9)
        Dim objView As New CustomControl.RoundedListview
        objMedias.InitProgramView(objView, cProgramItems.enumProgramOptions.eMedias, "MediaNo", "7201", szPath)
        Assert.Equal(1, objView.Items.Count)

        InsertRow(New cEFTCardMappings, "MappingNo", 7203, "MediaString", "AMEX", "MediaNo", 7202, "Flags1", cRecordset.ConvertFlagToDecimal(True))
        Dim objMappings As New cEFTCardMappings
        objMappings.Cache()
        Assert.Equal(7202L, objMappings.CheckSwapMedia(szPath, "Amex Corporate", cLog.eLogType.eBillManager).m_lSwapMedia)
        Assert.Equal(0L, objMappings.CheckSwapMedia(szPath, "Visa", cLog.eLogType.eBillManager).m_lSwapMedia)
        Assert.Equal("€", New cCurrency().GetSymbol("EUR"))
        Assert.Equal("Euro", New cCurrency().GetCurrencyObject("eur").Description)
    End Sub

    <Fact>
    Public Sub EftTransactionRecordsTrackWhatTheTerminalLeftToPay()
        Dim szPath As String = TestDatabase.AppPath
        Dim objHead As New cEFTTransactionsHead.cEFTTransactionHeadRec With {.m_szEFTRef = "eft-7201", .m_szPosReference = "pos-7201", .m_dValue = 25D,
            .m_eTenderType = cEFTTransactionsHead.cEFTTransactionHeadRec.eTenderTypes.eCard, .m_dtDateTimeSent = New DateTime(2024, 3, 4, 12, 0, 0)}
        Assert.True(objHead.Update(szPath))
        Assert.True(objHead.m_lID > 0)
        Assert.False(objHead.Update(szPath))

        Dim arrLines() As cEFTTransactionsDet.cEFTTransactionDetRec = {
            New cEFTTransactionsDet.cEFTTransactionDetRec With {.m_lHeaderID = objHead.m_lID, .m_iLineNum = 1, .m_szResponseCode = "A", .m_dTransactionValue = 20D, .m_dInitialValue = 20D, .m_dGratuity = 2.5D},
            New cEFTTransactionsDet.cEFTTransactionDetRec With {.m_lHeaderID = objHead.m_lID, .m_iLineNum = 2, .m_szResponseCode = "D", .m_dTransactionValue = 5D, .m_dInitialValue = 5D},
            New cEFTTransactionsDet.cEFTTransactionDetRec With {.m_lHeaderID = objHead.m_lID, .m_iLineNum = 3, .m_szResponseCode = "N", .m_dTransactionValue = 5D, .m_dInitialValue = 5D}}
        Assert.True(objHead.UpdateDetails(szPath, arrLines))
        ' The terminal comes back with more on line 1 than was sent.
        arrLines(0).m_dTransactionValue = 23D
        Assert.True(arrLines(0).AddDetRec(szPath, objHead.m_szEFTRef))
        Assert.True(objHead.UpdateTotalValue(30D, New cTransaction()))

        Dim objLoaded As New cEFTTransactionsHead.cEFTTransactionHeadRec With {.m_lID = objHead.m_lID}
        Assert.True(objLoaded.InitDetails())
        Assert.Equal(3, objLoaded.m_arrDetails.Length)
        Assert.Equal(3D, objLoaded.LeftToPay().m_dTransVal)
        Assert.Equal(2.5D, objLoaded.LeftToPay().m_dGratuityValue)
        Assert.Equal(30D, objLoaded.m_arrDetails(2).m_dTransactionValue)
        Assert.Equal(53D, objLoaded.EFTPaymentsTotalNotDeclined)
        Assert.True(objLoaded.AnyProcessingNeeded)
        Assert.True(objLoaded.m_arrDetails(0).MarkAsProcessed())

        Assert.True(objHead.MarkAsComplete())
        Dim objHeads As New cEFTTransactionsHead
        Assert.True(objHeads.Find("EFTReference='eft-7201' AND Complete=1", True))
        Assert.Equal(30D, objHeads.DecimalValue("ValueSent"))
        objHeads.Close()
        Assert.True(New cEFTTransactionsComplete().AddFinal("eft-7201", 33D))
        Assert.False(New cEFTTransactionsComplete().AddFinal("eft-7299", 1D))

        ' A till whose culture writes a decimal comma gives the unprocessed line the new total too.
        Dim objCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(objHead.UpdateTotalValue(30.5D, New cTransaction()))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = objCulture
        End Try
        objLoaded = New cEFTTransactionsHead.cEFTTransactionHeadRec With {.m_lID = objHead.m_lID}
        Assert.True(objLoaded.InitDetails())
        Assert.Equal(30.5D, objLoaded.m_arrDetails(2).m_dTransactionValue)
    End Sub

End Class
