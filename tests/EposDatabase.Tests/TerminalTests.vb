''' <summary>
''' J26: the terminal network (IRC), the last master and the transaction number. Terminal 79.
''' </summary>
Public Class TerminalTests

    <Fact>
    Public Sub TerminalPacketsKeepTheTerminalNetworkAndItsOnlineState()
        Dim szPath As String = TestDatabase.AppPath
        Dim objIrc As New cIRCFile
        ' EcrNo, description, IP, host, master, location, hand-held, VLan, licence, last store time.
        Assert.True(objIrc.DecodePacket({"79", "Till 79", "127.0.0.1", "till79", "1", "3", "0", "2", "7900", "4", "3", "2024", "12", "30", "0"}))
        Dim objTill As cECRRec = objIrc.FindCache2(79)
        Assert.Equal("Till 79", objTill.Description)
        Assert.Equal(3, objTill.EcrLocation)
        Assert.True(objTill.IsMaster)
        Assert.True(objTill.OnLine)
        Assert.True(objIrc.FindOnlineEcrs(79, True))
        objIrc.Close()
        ' A terminal another till wrote is not in this till's cache until looked up.
        InsertRow(New cIRCFile With {.IgnoreUpdateCache = True}, "EcrNo", 78, "Description", "Till 78")
        Assert.Null(objIrc.FindCache(78))
        Assert.Equal("Till 78", objIrc.FindCache2(78).Description)
        Assert.True(objIrc.RemoveTerminal(78))

        Assert.True(cIRCFile.TakeOffLine(objTill))
        Assert.False(objIrc.FindOnlineEcrs(79, True))
        objIrc.Close()
        objIrc.SetOnline(objTill)
        Assert.True(objIrc.FindOnlineEcrs(79, True))
        objIrc.Close()
        Assert.True(objIrc.ClearAllMasters())
        Dim objFound As cECRRec = cIRCFile.FindTerminal(79, Nothing)
        Assert.False(objFound.IsMaster)
        Assert.Equal(New DateTime(2024, 3, 4, 12, 30, 0), objFound.LastTableStoredTime)

        objFound.Description = "Bar till"
        Assert.True(objIrc.SaveEcrRec(objFound, False))
        objIrc.Cache()
        Assert.Equal("Bar till", objIrc.FindCache(79).Description)
        Assert.True(objIrc.DeleteTerminal(79))
        Assert.Null(objIrc.FindCache(79))
        Assert.Null(cIRCFile.FindTerminal(79, Nothing))
    End Sub

    <Fact>
    Public Sub LastMasterIsRememberedAndTransactionNumbersCount()
        Dim szPath As String = TestDatabase.AppPath
        Dim objMaster As New cECRRec
        objMaster.EcrNo = 79
        objMaster.Description = "Office"
        objMaster.IPAddress = "127.0.0.1"
        objMaster.EcrLocation = 2
        Assert.True(cLastMaster.UpdateLastMaster(objMaster))
        objMaster.Description = "Back office"
        Assert.True(cLastMaster.UpdateLastMaster(objMaster))
        Dim objLast As cECRRec = Nothing
        Assert.True(cLastMaster.InitLastMaster(objLast))
        Assert.Equal(79, objLast.EcrNo)
        Assert.Equal("Back office", objLast.Description)
        Assert.Equal(2, objLast.EcrLocation)
        Assert.True(cLastMaster.RemoveLastMaster(79))
        Assert.False(cLastMaster.InitLastMaster(objLast))
        Assert.Equal(0, objLast.EcrNo)

        Dim lFirst As Long = cTransNo.NextTransNo()
        Assert.True(lFirst > 0)
        Assert.Equal(lFirst + 1, cTransNo.NextTransNo())
        cTransNo.ResetTransNo()
        Assert.Equal(1L, cTransNo.NextTransNo())
    End Sub

End Class
