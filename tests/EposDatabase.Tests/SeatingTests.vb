''' <summary>
''' J24: seating areas, table plans, the waiting list, reservations and table bookings. Area and
''' level 79, tables 79xx.
''' </summary>
Public Class SeatingTests

    <Fact>
    Public Sub SeatingAreasAndTablePlansAreFoundByNumberAndTableReference()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cSeatingAreas, "AreaNo", 79, "Description", "Terrace", "PriceLevelNo", 2, "Flags1", cRecordset.ConvertFlagToDecimal(False, True, True))
        Dim objAreas As New cSeatingAreas
        objAreas.Cache()
        Assert.Equal("Seating Area 1", objAreas.FindCache(1).Description)
        Dim objTerrace As cSeatingAreasRec = objAreas.FindCache(79)
        Assert.Equal(2, objTerrace.PriceLevel)
        Assert.True(objTerrace.PromptForName)
        Assert.True(objTerrace.PromptForPhone)
        Assert.False(objTerrace.PromptForLoyaltyCard)
        InsertRow(New cSeatingAreaDefaultKeyboards, "AreaNo", 79, "LineNum", 2, "KeyboardNo", 7900)
        Assert.Equal(7900L, New cSeatingAreaDefaultKeyboards().FindCache(79, 2).m_lKeyboardNo)

        InsertRow(New cTablePlanHead, "LevelNo", 79, "Description", "Upstairs", "ScreenWidth", 1024, "ScreenHeight", 768, "IgnoreTableReservations", True)
        InsertRow(New cTablePlanDet, "LevelNo", 79, "TableNo", 7901, "ResTableRef", "T-A", "TableType", 0, "SeatsAccross", 4)
        InsertRow(New cTablePlanDet, "LevelNo", 79, "TableNo", 7902, "Description", "Window")
        Dim objHeads As New cTablePlanHead
        objHeads.Cache()
        Assert.Equal("Upstairs", objHeads.FindCache(79).Description)
        Assert.True(objHeads.FindCache(79).m_bIgnoreTableReservations)
        Dim objTables As New cTablePlanDet
        objTables.Cache()
        Assert.Equal(7901L, objTables.FindWithTableRef("t-a").m_TableNo)
        Assert.Equal(4, objTables.FindWithTableRef("t-a").TotalSeats)
        ' A table without a reference is found by its number.
        Assert.Equal("Window", objTables.FindWithTableRef("7902").Description)
        Assert.Null(objTables.FindWithTableRef("T-Z"))
    End Sub

    <Fact>
    Public Sub WaitingListEntriesAreKeptByGuidAndTravelAsReplies()
        Dim szPath As String = TestDatabase.AppPath
        Dim objEntry As New cWaitingList.cWaitingListRec("w-7901")
        objEntry.m_dtArivalTime = New DateTime(2024, 3, 4, 19, 5, 0)
        objEntry.m_szCustomerName = "Jones"
        objEntry.m_iCovers = 4
        objEntry.m_iAreaNo = 79
        Assert.True(objEntry.SaveWithGUID())
        objEntry.m_iCovers = 5
        Assert.True(objEntry.SaveWithGUID())
        Assert.False(objEntry.SaveWithGUIDIfNotExist())
        Dim objList As New cWaitingList
        Assert.Equal(1L, objList.Count("ID", "GUID='w-7901'"))
        Assert.True(objList.Find("GUID='w-7901'", True))
        Dim objLoaded As New cWaitingList.cWaitingListRec
        objLoaded.InitFromDataBase(objList)
        objList.Close()
        Assert.Equal(5, objLoaded.m_iCovers)
        Assert.Equal("1905", objLoaded.AriveTimeString)

        Dim objCopy As New cWaitingList.cWaitingListRec
        objCopy.DecodeTrackInfoReply(objLoaded.TrackInfoReply())
        Assert.Equal("w-7901", objCopy.m_szGUID)
        Assert.Equal("Jones", objCopy.m_szCustomerName)
        Assert.Equal(objLoaded.m_dtArivalTime, objCopy.m_dtArivalTime)
        Assert.Equal(objLoaded.m_lID, objCopy.m_lID)
    End Sub

    <Fact>
    Public Sub ReservationsAreFoundByTableAndBookingsPurgedByDate()
        Dim szPath As String = TestDatabase.AppPath
        InsertRow(New cReservation, "TableNo", 7901, "CustomerName", "Smith", "Status", cReservationRec.eStatus.eHolding, "Covers", 6)
        InsertRow(New cReservation, "TableNo", 7902, "CustomerName", "Brown", "Status", cReservationRec.eStatus.eNone, "Covers", 2)
        Dim objReservations As New cReservation
        Assert.True(objReservations.FindReservation(7901, cReservationRec.eStatus.eHolding, True))
        Dim objHolding As New cReservationRec
        objHolding.InitFromDatabase(objReservations)
        objReservations.Close()
        Assert.False(objReservations.FindReservation(7902, cReservationRec.eStatus.eHolding, True))
        objReservations.Close()
        Dim objCopy As New cReservationRec
        objCopy.DecodeString(objHolding.ReplyString())
        Assert.Equal("Smith", objCopy.m_szCustomerName)
        Assert.Equal(6L, objCopy.m_lCovers)
        Assert.True(objReservations.FindByID(objCopy.m_lDataBaseID, True))
        Assert.Equal(7901L, objReservations.LongValue("TableNo"))
        objReservations.Close()

        InsertRow(New cTableBookings, "BookingRef", "b-7901", "Tables", "7901", "ArivalDateTime", New DateTime(2020, 5, 1, 20, 0, 0), "Covers", 2)
        InsertRow(New cTableBookings, "BookingRef", "b-7902", "Tables", "7902", "ArivalDateTime", New DateTime(2099, 5, 1, 20, 0, 0), "Covers", 2)
        Dim objBookings As New cTableBookings
        objBookings.Purge(New DateTime(2021, 1, 1))
        Assert.False(objBookings.Find("BookingRef='b-7901'", True))
        objBookings.Close()
        Assert.True(objBookings.Find("BookingRef='b-7902'", True))
        objBookings.Close()
    End Sub

End Class
