''' <summary>
''' J25: time, date, till, seating-area and price-level restrictions, and timed events. Offsets
''' 79xx.
''' </summary>
Public Class RestrictionTests

    <Fact>
    Public Sub TimeAndDateRestrictionsAllowOnlyInsideTheirWindows()
        Dim szPath As String = TestDatabase.AppPath
        Dim eMacros As cTimeRestrictionsRec.eNumRestrictionTypes = cTimeRestrictionsRec.eNumRestrictionTypes.eMacros
        InsertRow(New cTimeRestrictions, "RestrictionType", eMacros, "TypeOffset", 7900, "LineNum", 1, "Mon", True, "Enabled", True, "StartTime", "17:00", "EndTime", "2300")
        ' Friday night runs past midnight into Saturday.
        InsertRow(New cTimeRestrictions, "RestrictionType", eMacros, "TypeOffset", 7900, "LineNum", 2, "Fri", True, "Enabled", True, "StartTime", "22:00", "EndTime", "02:00")
        InsertRow(New cTimeRestrictions, "RestrictionType", eMacros, "TypeOffset", 7901, "LineNum", 1, "Tue", True, "Enabled", False, "StartTime", "09:00", "EndTime", "10:00")
        ' Wednesday night ends the next morning in the hour it started.
        InsertRow(New cTimeRestrictions, "RestrictionType", eMacros, "TypeOffset", 7902, "LineNum", 1, "Wed", True, "Enabled", True, "StartTime", "22:30", "EndTime", "22:10")
        Dim eRedeem As cTimeRestrictionsRec.eNumRestrictionTypes = cTimeRestrictionsRec.eNumRestrictionTypes.eVoucherRedeemTimes
        InsertRow(New cTimeRestrictions, "RestrictionType", eRedeem, "TypeOffset", 7900, "LineNum", 1, "Mon", True, "Enabled", True, "StartTime", "17:00", "EndTime", "23:00")
        Dim objTimes As New cTimeRestrictions
        objTimes.Cache()
        Assert.True(objTimes.IsAllowed(eMacros, 7900, New DateTime(2024, 3, 4, 18, 0, 0)))
        Assert.False(objTimes.IsAllowed(eMacros, 7900, New DateTime(2024, 3, 4, 12, 0, 0)))
        Assert.True(objTimes.IsAllowed(eMacros, 7900, New DateTime(2024, 3, 9, 1, 30, 0)))
        Assert.False(objTimes.IsAllowed(eMacros, 7900, New DateTime(2024, 3, 9, 22, 30, 0)))
        Assert.True(objTimes.IsAllowed(eMacros, 7902, New DateTime(2024, 3, 6, 23, 0, 0)))
        ' Disabled rules and offsets without rules restrict nothing.
        Assert.True(objTimes.IsAllowed(eMacros, 7901, New DateTime(2024, 3, 4, 12, 0, 0)))
        Assert.True(objTimes.IsAllowed(eMacros, 7999, New DateTime(2024, 3, 4, 12, 0, 0)))
        Assert.Equal(2, objTimes.GetRestrictions(eMacros, 7900).Count)
        ' Fetching the voucher designs' issue times again leaves the redeem times in force.
        Assert.True(objTimes.RenvaDexGetDataPreFetch(objTimes.HasProgramIncLinked(cProgramItems.enumProgramOptions.eReceiptVoucherDesign)))
        Assert.False(objTimes.IsAllowed(eRedeem, 7900, New DateTime(2024, 3, 4, 12, 0, 0)))

        Dim eRear As cDateRestrictionsRec.eNumRestrictionTypes = cDateRestrictionsRec.eNumRestrictionTypes.eRearImages
        InsertRow(New cDateRestrictions, "RestrictionType", eRear, "TypeOffset", 7900, "LineNum", 1, "Enabled", True,
               "DateFrom", New DateTime(2024, 12, 1), "DateTo", New DateTime(2024, 12, 26))
        InsertRow(New cDateRestrictions, "RestrictionType", eRear, "TypeOffset", 7902, "LineNum", 1, "Enabled", True)
        Dim objDates As New cDateRestrictions
        objDates.Cache()
        Dim szValid As String = Nothing
        Assert.True(objDates.IsAllowed(eRear, 7900, New DateTime(2024, 12, 26, 20, 0, 0), szValid))
        Assert.False(objDates.IsAllowed(eRear, 7900, New DateTime(2024, 12, 27), szValid))
        Assert.Equal("01/12/2024 - 26/12/2024", szValid)
        Assert.True(objDates.IsAllowed(eRear, 7999, New DateTime(2024, 12, 27), szValid))
        ' An enabled line with neither date set restricts nothing.
        Assert.True(objDates.IsAllowed(eRear, 7902, New DateTime(2024, 12, 27), szValid))
    End Sub

    <Fact>
    Public Sub TillSeatingAreaAndPriceLevelRestrictionsNameWhereAnItemMayGo()
        Dim szPath As String = TestDatabase.AppPath
        Dim eRear As cTillRestrictionsRec.eNumRestrictionTypes = cTillRestrictionsRec.eNumRestrictionTypes.eRearImages
        InsertRow(New cTillRestrictions, "RestrictionType", eRear, "TypeOffset", 7900, "TerminalNo", 2)
        InsertRow(New cTillRestrictions, "RestrictionType", eRear, "TypeOffset", 7900, "TerminalNo", 5)
        Dim objTills As New cTillRestrictions
        objTills.Cache()
        Assert.True(objTills.IsAllowed(eRear, 7900, 5))
        Assert.False(objTills.IsAllowed(eRear, 7900, 3))
        Assert.True(objTills.IsAllowed(eRear, 7999, 3))

        Dim objAreas As New cSeatingAreaRestrictions
        Assert.True(objAreas.AddRestriction(cSeatingAreaRestrictionsRec.eNumRestrictionTypes.eMedias, 7900, 1))
        Assert.False(objAreas.AddRestriction(cSeatingAreaRestrictionsRec.eNumRestrictionTypes.eMedias, 7900, 1))
        objAreas.Cache()
        Dim objResult As cSeatingAreaRestrictions.cIsAllowedResult = objAreas.IsAllowed(cSeatingAreaRestrictionsRec.eNumRestrictionTypes.eMedias, 7900, 1)
        Assert.False(objResult.m_bOK)
        Assert.Equal("Not Allowed In Seating Area Seating Area 1", objResult.m_szError)
        Assert.True(objAreas.IsAllowed(cSeatingAreaRestrictionsRec.eNumRestrictionTypes.eMedias, 7900, 2).m_bOK)

        InsertRow(New cAdjustMentGroups, "AdjustMentNo", 7950, "Description", "No happy hour")
        InsertRow(New cAdjustMentGroupsDetail, "AdjustMentNo", 7950, "LineNum", 1, "LinkType", cAdjustMentGroupsDetailRec.enumLinkType.eLinkPLU, "LinkOffset", 0, "IsExclusion", False, "ModifierNo", 0)
        InsertRow(New cPriceLevelRestrictions, "RestrictionType", cPriceLevelRestrictionsRec.eNumRestrictionTypes.eAdjustmentGroups, "TypeOffset", 7950, "PriceLevel", 3)
        Call New cPriceLevelRestrictions().Cache()
        Dim objGroup As cAdjustMentGroupsRec = New cAdjustMentGroups().FindCache(7950)
        Assert.True(objGroup.BelongsToBasket(7951, 0, 0, 0, False, 1).m_bOK)
        Assert.False(objGroup.BelongsToBasket(7951, 0, 0, 0, False, 3).m_bOK)
    End Sub

    <Fact>
    Public Sub TimedEventsAreDueInTheirWindowAndKeptFromRestrictedLocations()
        Dim szPath As String = TestDatabase.AppPath
        Dim dtNow As DateTime = DateTime.Now
        Dim objEvent As New cTimedEventRec With {.m_EventNo = 7900, .m_Description = "Late prices", .m_Enabled = True, .m_Offset1 = 3,
            .m_EventType = cTimedEventRec.eEventTypes.SuppressEFTGratuity, .m_Mon = True, .m_Tue = True, .m_Wed = True, .m_Thr = True, .m_Fri = True, .m_Sat = True, .m_Sun = True,
            .m_StartTime = dtNow.AddHours(-1).ToString("HH:mm"), .m_EndTime = dtNow.AddHours(1).ToString("HH:mm")}
        Dim objEvents As New cTimedEvent
        Assert.True(objEvents.Save(objEvent))
        objEvent.m_EventNo = 7901
        objEvent.m_Mon = False : objEvent.m_Tue = False : objEvent.m_Wed = False : objEvent.m_Thr = False : objEvent.m_Fri = False : objEvent.m_Sat = False : objEvent.m_Sun = False
        Assert.True(objEvents.Save(objEvent))
        objEvent.m_EventNo = 7902
        objEvent.m_EventType = cTimedEventRec.eEventTypes.SuppressEFTCharitableDonation
        Assert.True(objEvents.Save(objEvent))
        ' A transaction-count event has no window and is always due.
        objEvent.m_EventNo = 7903
        objEvent.m_EventType = cTimedEventRec.eEventTypes.AgeCheckOnTransactionCount
        objEvent.m_StartTime = "" : objEvent.m_EndTime = ""
        Assert.True(objEvents.Save(objEvent))
        InsertRow(New cLocationsRestrict, "LocationNo", 79, "RestrictType", cLocationsRestrict.eRestrictType.eNumTimedEvents, "Offset", 7900)
        Call New cLocationsRestrict().Cache()
        objEvents.Cache()

        Assert.Equal("Late prices", objEvents.FindCache(7900).m_Description)
        Dim arrDue() As cTimedEventRec = objEvents.InEvents(cTimedEventRec.eEventTypes.SuppressEFTGratuity, 1)
        Assert.Equal({7900L}, arrDue.Select(Function(o) o.m_EventNo).ToArray())
        Assert.Null(objEvents.InEvents(cTimedEventRec.eEventTypes.SuppressEFTGratuity, 79))
        Assert.Equal({7903L}, objEvents.InEvents(cTimedEventRec.eEventTypes.AgeCheckOnTransactionCount, 1).Select(Function(o) o.m_EventNo).ToArray())
        Assert.Equal(7900L, objEvents(cTimedEventRec.eEventTypes.SuppressEFTGratuity, 1, dtNow).m_EventNo)
        ' Events of the type, whether due or not, less those kept from the location.
        Dim arrAll() As cTimedEventRec = objEvents.GetEvents(cTimedEventRec.eEventTypes.SuppressEFTGratuity, 0)
        Assert.Equal({7900L, 7901L}, arrAll.Select(Function(o) o.m_EventNo).OrderBy(Function(l) l).ToArray())
        Assert.Equal({7901L}, objEvents.GetEvents(cTimedEventRec.eEventTypes.SuppressEFTGratuity, 79).Select(Function(o) o.m_EventNo).ToArray())
    End Sub

End Class
