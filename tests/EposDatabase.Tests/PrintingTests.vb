''' <summary>
''' Printing: printer setup and code pages (D32), printer control flags (D33), EFT receipts (D34),
''' receipt design and history (D35) and the print spooler purge (D36).
''' </summary>
Public Class PrintingTests

    <Fact>
    Public Sub PrinterSetupCombosAndCodePageBytes()
        Dim szPath As String = TestDatabase.AppPath
        Dim objPrinters As New cPrinters
        Assert.True(objPrinters.Open("Select * From PrinterNetwork Where PrinterNo=9201", False))
        If objPrinters.EOF Then objPrinters.AddNew() Else objPrinters.Edit()
        objPrinters.Fields("PrinterNo") = 9201
        objPrinters.Fields("Description") = "Dev2 Kitchen"
        Assert.True(objPrinters.Update())
        objPrinters.Close()

        Dim objCombo As New CustomControl.ComboBoxEx
        objPrinters.InitCombo(objCombo, "<NONE>")
        Dim arrData As Object() = objCombo.Items.Cast(Of CustomControl.ComboBoxExItem).Select(Function(o) o.ItemData).ToArray()
        Assert.Equal(0, CInt(arrData(0)))
        Assert.Contains(9201L, arrData.Select(Function(o) CLng(o)))
        Assert.Equal("Dev2 Kitchen", objPrinters.GetKPMappingDesc(9201))
        Assert.Equal("Local Receipt", objPrinters.GetKPMappingDesc(-1))
        cPrinters.InitCommsType(objCombo)
        Assert.Equal(cPrinters.eNumCommsType.eOPOS, CType(objCombo.Items(4), CustomControl.ComboBoxExItem).ItemData)
        objPrinters.InitCodePageCombo(objCombo)
        Assert.Equal("None", CType(objCombo.Items(0), CustomControl.ComboBoxExItem)(1))

        Assert.Equal(New Byte() {27, 116, 19}, cPrinters.GetCodePageRec(cPrinters.eCodePageOption.Euro).PrinterSendArray)
        Assert.Equal(New Byte() {27, 117, 9}, cPrinters.GetCodePageRec(cPrinters.eCodePageOption.RUSSIAN_866).PrinterSendArray)
        Assert.Equal(New Byte() {27, 29, 116, 1}, cPrinters.GetCodePageRec(cPrinters.eCodePageOption.USA).PrinterSendArray_Star)
        Assert.Null(cPrinters.GetCodePageRec(cPrinters.eCodePageOption.None).PrinterSendArray)
        Assert.Equal(New Byte() {27, 117, 7}, cPrinters.GetCodePageRec(cPrinters.eCodePageOption.BALTIC_775).PrinterSendArray)
    End Sub

    <Fact>
    Public Sub CustomEncodingMapsCharactersFromItsCodePageFile()
        Dim szPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "epostest-enc-" & Guid.NewGuid().ToString("N")) & "/"
        IO.Directory.CreateDirectory(szPath)
        IO.File.WriteAllText(szPath & "CodePage_864.txt", ChrW(&H628) & "168" & vbCrLf & "x" & vbCrLf & ChrW(&H628) & "200" & vbCrLf, Text.Encoding.Unicode)
        Dim objEncoding As New cPrinters.cCustomEncoding(szPath, 864)
        Assert.True(objEncoding.LoadEncoding())
        Assert.Equal(168, objEncoding.GetASCII(ChrW(&H628)))
        Assert.Equal(65, objEncoding.GetASCII("A"))
        Assert.False(New cPrinters.cCustomEncoding(szPath, 720).LoadEncoding())
    End Sub

    <Fact>
    Public Sub PrinterControlFlagsDecodeFromANumberOrAField()
        Dim objFlags As New cPrinterControlFlags
        objFlags.InitFlags(1 + 8 + 1024 + 8192)
        Assert.True(objFlags.DontShowOnReceiptIfZeroValue)
        Assert.True(objFlags.PrintDblWidth)
        Assert.True(objFlags.CompulsoryReceipt)
        Assert.True(objFlags.ConsolidateCondimentItemsOnReceipt)
        Assert.False(objFlags.PrintInRedOnKP)
        Assert.False(objFlags.PrintReceiptDescriptionUnderDescription)
        Assert.Equal(9225L, objFlags.Flag)

        Dim szPath As String = TestDatabase.AppPath
        Dim objPrinters As New cPrinters
        Assert.True(objPrinters.Open("Select * From PrinterNetwork Where PrinterNo=9202", False))
        If objPrinters.EOF Then objPrinters.AddNew() Else objPrinters.Edit()
        objPrinters.Fields("PrinterNo") = 9202
        objPrinters.Fields("PrinterFlags1") = 2 + 4096
        Assert.True(objPrinters.Update())
        objPrinters.Close()
        Assert.True(objPrinters.Open("Select * From PrinterNetwork Where PrinterNo=9202", True))
        objFlags.InitFlags(objPrinters, "PrinterFlags1")
        objPrinters.Close()
        Assert.True(objFlags.PrintInRedOnKP)
        Assert.True(objFlags.PrintReceiptDescriptionUnderDescription)
        Assert.False(objFlags.CompulsoryReceipt)
    End Sub

    <Fact>
    Public Sub EftReceiptIsReadFromTheTerminalsVoucher()
        Dim szPath As String = IO.Path.GetTempPath()
        Dim objReceipt As New cEFTReceipt
        objReceipt.DecodeXML("<Voucher><VoucherDetails><ReceiptType>MerchantSignature</ReceiptType><TxnType>Refund</TxnType>" &
                             "<Header>SHOP" & vbLf & " High St </Header><TID>22161234</TID><MID>9876</MID><PAN>************1234</PAN>" &
                             "<AuthCode>A1B2</AuthCode><CardScheme>VISA</CardScheme><Amount>12.50</Amount><Total>12.50</Total>" &
                             "<PinEntered>true</PinEntered><AID>A0000000031010</AID></VoucherDetails></Voucher>", cLog.eLogType.eEserviceEFT, szPath)
        Assert.Equal("22161234", objReceipt.TID)
        Assert.Equal("9876", objReceipt.MID)
        Assert.Equal("************1234", objReceipt.PAN)
        Assert.Equal("A1B2", objReceipt.m_szAuthCode)
        Assert.Equal(12.5, objReceipt.m_dTotal)
        Assert.True(objReceipt.m_bPinEntered)
        Assert.Equal(New Object() {"SHOP", "High St"}, objReceipt.HeaderLines.ToArray())
        Assert.Equal(cEFTReceipt.eReceiptType.eMerchant, objReceipt.ReceiptType)
        Assert.Equal(cEFTReceipt.eTransactionType.eRefund, objReceipt.TransactionType)
        Assert.True(objReceipt.SignatureRequired)

        ' Bad XML is logged and leaves what was read before.
        objReceipt.DecodeXML("<VoucherDetails><TID>1", cLog.eLogType.eEserviceEFT, szPath)
        Assert.Equal("22161234", objReceipt.TID)
    End Sub

    <Fact>
    Public Sub ReceiptDesignRecordsAndHistoryStrings()
        Dim szPath As String = TestDatabase.AppPath
        Dim objDet As New cReceiptDesignDet
        Assert.True(objDet.Execute("Delete From ReceiptDesignDet Where TemplateNo=9203"))
        For Each iZone As Integer In {2, 3}
            Assert.True(objDet.Open("Select * From ReceiptDesignDet Where ID=-1", False))
            objDet.AddNew()
            For Each szField As String In {"ObjectRow", "DoubleHeight", "DoubleWidth", "FontStyle", "Orintation"}
                objDet.Fields(szField) = 0
            Next
            objDet.Fields("TemplateNo") = 9203
            objDet.Fields("ObjectCol") = 1
            objDet.Fields("LineType") = CInt(CustomControl.ReceiptDesign.eLineType.Items)
            objDet.Fields("FieldType") = CInt(CustomControl.ReceiptDesign.eFieldType.ItemDesc)
            objDet.Fields("ObjectWidth") = 20
            objDet.Fields("ObjectText") = "Zone " & iZone
            objDet.Fields("Justification") = CInt(Drawing.StringAlignment.Far)
            objDet.Fields("Zone") = iZone
            Assert.True(objDet.Update())
            objDet.Close()
        Next
        Dim objRow As New cReceiptDesignRowRec(0)
        Assert.True(objDet.Open("Select * From ReceiptDesignDet Where TemplateNo=9203 Order By Zone", True))
        While Not objDet.EOF
            Dim objField As New cReceiptDesignRec
            objField.InitFromDatabase(objDet)
            objRow.AddCol(objField)
            objDet.MoveNext()
        End While
        objDet.Close()
        ' The first field of a column stays, and gives the row its zone.
        Assert.Equal(1, objRow.Details.Count)
        Assert.Equal(2, objRow.Zone)
        Dim objFirst As cReceiptDesignRec = CType(objRow.Details.Item("1"), cReceiptDesignRec)
        Assert.Equal("Zone 2", objFirst.m_szText)
        Assert.Equal(Drawing.StringAlignment.Far, objFirst.m_eJustification)
        Assert.Equal(CustomControl.ReceiptDesign.eFieldType.ItemDesc, objFirst.m_eFieldType)

        Dim objHistory As New cReceiptHistoryRec
        objHistory.m_szTransGUID = "GUID-1"
        objHistory.m_lTransPos = 77
        objHistory.m_lTrackType = cTransaction.eTrackType.eTable
        objHistory.m_lTrackOffset = 12
        objHistory.m_dSaleTotal = 23.45
        objHistory.m_dtSaleDate = New Date(2024, 3, 5)
        objHistory.m_lSaleTime = 905
        objHistory.m_szTrackDesc = "Window"
        objHistory.m_szAllMedia = "Cash"
        objHistory.m_iPrintCount = 2
        objHistory.m_lID = 4
        Dim objCopy As New cReceiptHistoryRec
        objCopy.DecodeString(objHistory.ReplyString())
        Assert.Equal(objHistory.ReplyString(), objCopy.ReplyString())
        Assert.Equal(New Date(2024, 3, 5), objCopy.m_dtSaleDate)
        Assert.Equal(23.45, objCopy.m_dSaleTotal)
        Assert.Equal("09:05", objCopy.FormattedTime)
        Assert.Equal(4L, objCopy.m_lID)
    End Sub

    <Fact>
    Public Sub ReceiptFieldsListTheDesignableFields()
        Dim objEcr As New cECRRec
        objEcr.Description = "Bar Till"
        Dim arrFields As ArrayList = New cReceiptFields(objEcr, New cOptionsRec).GetFields
        Assert.Equal(19, arrFields.Count)
        Dim objTerminal As cReceiptFieldsRec = CType(arrFields(1), cReceiptFieldsRec)
        Assert.Equal(CustomControl.ReceiptDesign.eFieldType.Terminal, objTerminal.m_eFieldType)
        Assert.Equal("Bar Till", objTerminal.m_szExampleText)
        Assert.Equal(2, arrFields.Cast(Of cReceiptFieldsRec).Count(Function(o) o.m_eFieldType = CustomControl.ReceiptDesign.eFieldType.UserText))
    End Sub

    <Fact>
    Public Sub SpoolerPurgesReportsOlderThanSixtyDays()
        Dim szPath As String = TestDatabase.AppPath
        IO.Directory.CreateDirectory(szPath & "SpooledFiles")
        Dim objSpooler As New cPrintSpooler
        Assert.True(objSpooler.Execute("Delete From PrintSpooler Where ReportFileName Like 'dev2%'"))
        For Each objFile As Object() In {New Object() {"dev2old", 90}, New Object() {"dev2new", 5}}
            Assert.True(objSpooler.Open("Select * From PrintSpooler Where ID=-1", False))
            objSpooler.AddNew()
            objSpooler.Fields("ReportFileName") = objFile(0)
            objSpooler.Fields("ReporType") = 1
            objSpooler.Fields("ReportTitle") = "Z Report"
            objSpooler.Fields("ReportDateTime") = Now.AddDays(-CInt(objFile(1)))
            objSpooler.Fields("SpooledByClerk") = 1
            Assert.True(objSpooler.Update())
            objSpooler.Close()
            IO.File.WriteAllText(szPath & "SpooledFiles/" & CStr(objFile(0)) & ".Bin", "report")
        Next
        objSpooler.DeleteOldFiles(szPath)
        Assert.False(IO.File.Exists(szPath & "SpooledFiles/dev2old.Bin"))
        Assert.True(IO.File.Exists(szPath & "SpooledFiles/dev2new.Bin"))
        Assert.Equal(0L, objSpooler.GetRecordCount("ReportFileName='dev2old'"))
        Assert.Equal(1L, objSpooler.GetRecordCount("ReportFileName='dev2new'"))
    End Sub

End Class
