''' <summary>
''' J23: the printer network, kitchen printer mappings, print groups and receipt design records.
''' Printer, KP slot and group numbers 79xx.
''' </summary>
Public Class PrinterTests

    <Fact>
    Public Sub KitchenPrinterSlotsMapToPrintersAndFollowARedirectFile()
        Dim szPath As String = TestDatabase.AppPath
        ' Bit 9 of PrinterFlags1 is "cut after each item", which the back office sets.
        InsertRow(New cPrinters, "PrinterNo", 7901, "Description", "Grill", "IPAddress", "127.0.0.1",
               "PrinterFlags1", cRecordset.ConvertFlagToDecimal(False, True, False, False, False, False, False, False, True))
        InsertRow(New cPrinters, "PrinterNo", 7902, "Description", "Bar")
        Dim objPrinters As New cPrinters
        objPrinters.Cache()
        Dim objGrill As cPrintersRec = objPrinters.FindCache(7901)
        Assert.True(objGrill.m_bAutoBackupRedirect)
        Assert.True(objGrill.CutAfterEachItem)
        objGrill.Description = "Hot grill"
        Assert.True(objGrill.Save())
        objPrinters.Cache()
        Assert.Equal("Hot grill", objPrinters.GetKPMappingDesc(7901))
        Assert.True(objPrinters.FindCache(7901).CutAfterEachItem)
        Assert.Equal("<NOT MAPPED>", objPrinters.GetKPMappingDesc(7999))
        Assert.Equal("Local Receipt", objPrinters.GetKPMappingDesc(-1))

        Dim objSlot As New cKPKVOptions.cKPKVOptionsRec With {.m_eRecType = cKPKVOptions.ePrinterRecType.eKP, .m_iOffset = 79, .m_iMapping = 7901,
                                                             .m_iFlags1 = 1 << (cKPKVOptions.cKPKVOptionsRec.eFlags1.eConsolidated - 1)}
        Assert.True(objSlot.Update())
        Dim objOptions As New cKPKVOptions
        objOptions.Cache()
        Assert.Equal("Hot grill", objOptions.GetKPDescription(79))
        Assert.Equal("KP78 Not Mapped", objOptions.GetKPDescription(78))
        Assert.True(objOptions.FindCache(cKPKVOptions.ePrinterRecType.eKP, 79)(cKPKVOptions.cKPKVOptionsRec.eFlags1.eConsolidated))
        Assert.False(objOptions.FindCache(cKPKVOptions.ePrinterRecType.eKP, 79)(cKPKVOptions.cKPKVOptionsRec.eFlags1.eGroupedByCategory))

        ' A redirect file sends slot 79 to the bar until it is deleted.
        File.WriteAllLines(szPath & "KPRedirect.txt", {"79,7902", "bad line"})
        cKPKVOptions.ReadRedirectors(szPath, cKPKVOptions.ePrinterRecType.eKP)
        Assert.True(cKPKVOptions.RedirectActive(cKPKVOptions.ePrinterRecType.eKP))
        Assert.Equal("Bar", objOptions.GetKPDescription(79))
        Assert.Equal(7901, objOptions(cKPKVOptions.ePrinterRecType.eKP, 79))
        cKPKVOptions.DeleteRedirector(szPath, cKPKVOptions.ePrinterRecType.eKP)
        Assert.False(File.Exists(szPath & "KPRedirect.txt"))
        Assert.Equal(7901, objOptions.Mapping(cKPKVOptions.ePrinterRecType.eKP, 79))
    End Sub

    <Fact>
    Public Sub PrintGroupsRouteToKitchenPrintersAndSortByPrintOrder()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cPrintGroup, "PrintGroupNo", 7980, "Description", "Mains", "KPFlag", cRecordset.ConvertFlagToDecimal(False, True), "PrintOrder", 2)
        InsertRow(New cPrintGroup, "PrintGroupNo", 7990, "Description", "Starters", "JournalText", "STARTERS", "PrintOrder", 1)
        Dim objGroups As New cPrintGroup
        objGroups.Cache()
        Dim objMains As cPrintGroupRec = objGroups.FindCache(7980)
        Assert.True(objMains.SendToKP(2))
        Assert.False(objMains.SendToKP(1))
        Assert.Equal("Mains", objMains.JournalText)
        Assert.Equal("STARTERS", objGroups.FindCache(7990).JournalText)
        Assert.Equal(7990L, objGroups.FindNextHighestGroup(7980).m_lPrintGroupNo)
        Dim arrOrder As ArrayList = objGroups.PrintOrderCache
        Assert.True(arrOrder.IndexOf(objGroups.FindCache(7990)) < arrOrder.IndexOf(objMains))
    End Sub

    <Fact>
    Public Sub ReceiptDesignRowsCollectTheirFieldsByColumn()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cReceiptDesignHead, "TemplateNo", 79, "Description", "Narrow", "Zone1Row", 1, "Zone2Row", 4, "Zone6Row", 9, "Zone1Height", 3, "Zone6Height", 2, "TotalCols", 32)
        For Each arrField() As Object In {New Object() {1, 1, "Date", 1}, New Object() {1, 20, "Time", 2}, New Object() {1, 1, "Again", 1}}
            InsertRow(New cReceiptDesignDet, "TemplateNo", 79, "ObjectRow", arrField(0), "ObjectCol", arrField(1), "ObjectText", arrField(2), "Zone", arrField(3), "DoubleWidth", 1)
        Next
        Dim objHeads As New cReceiptDesignHead
        Assert.True(objHeads.Find(79))
        Dim objHead As New cReceiptDesignHeadRec
        objHead.InitFromDatabase(objHeads)
        objHeads.Close()
        Assert.Equal(4, objHead.m_arrZoneRows(1))
        Assert.Equal(9, objHead.m_arrZoneRows(5))
        Assert.Equal(2, objHead.m_arrZoneHeights(5))
        Assert.Equal(32, objHead.m_lCols)

        Dim objRow As New cReceiptDesignRowRec(1)
        Dim objDets As New cReceiptDesignDet
        Assert.True(objDets.Open("Select * From ReceiptDesignDet Where TemplateNo=79 Order By ID", True))
        Do While Not objDets.EOF
            Dim objField As New cReceiptDesignRec
            objField.InitFromDatabase(objDets)
            objRow.AddCol(objField)
            objDets.MoveNext()
        Loop
        objDets.Close()
        Assert.Equal(2, objRow.Details.Count)
        Assert.Equal("Date", CType(objRow.Details.Item("1"), cReceiptDesignRec).m_szText)
        Assert.True(CType(objRow.Details.Item("20"), cReceiptDesignRec).m_bDblWidth)
        Assert.Equal(1, objRow.Zone)
    End Sub

    <Fact>
    Public Sub CustomPrinterEncodingMapsCharactersFromItsCodePageFile()
        Dim szPath As String = TestDatabase.AppPath
        File.WriteAllLines(szPath & "CodePage_7901.txt", {"é130", "€213", "x"}, Text.Encoding.Unicode)
        Dim objEncoding As New cPrinters.cCustomEncoding(szPath, 7901)
        Assert.True(objEncoding.LoadEncoding())
        Assert.Equal(130, objEncoding.GetASCII("é"))
        Assert.Equal(213, objEncoding.GetASCII("€"))
        Assert.Equal(65, objEncoding.GetASCII("A"))
        Assert.False(New cPrinters.cCustomEncoding(szPath, 7999).LoadEncoding())
    End Sub

End Class
