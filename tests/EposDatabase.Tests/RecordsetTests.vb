''' <summary>
''' The database layer's jobs (J1, J3 to J8, J10 to J13, J15) through cRecordset and simple table
''' classes on the shared compact store database. Keys and numbers 9000 to 9099 are this file's.
''' </summary>
Public Class RecordsetTests

    ''' <summary>
    ''' Adds one row to objTable through Open, AddNew, Fields and Update from name and value pairs,
    ''' and returns the ID the engine gave it.
    ''' </summary>
    Private Shared Function AddRow(ByVal objTable As cRecordset, ByVal ParamArray arrPairs() As Object) As Long
        Assert.True(objTable.Open("Select * From " & objTable.TableName & " Where ID=-1", False))
        objTable.AddNew()
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            objTable.Fields(CStr(arrPairs(i))) = arrPairs(i + 1)
        Next
        Assert.True(objTable.Update(), objTable.ErrorDescription)
        Dim lID As Long = objTable.ID
        objTable.Close()
        Return lID
    End Function

    Private Shared Function AddReason(ByVal objReasons As cReasonCodes, ByVal lReasonNo As Long, ByVal szDescription As String, Optional ByVal bDisabled As Boolean = False) As Long
        Return AddRow(objReasons, "ReasonType", cReasonCodes.eReasonCodes.eWastageReasons, "ReasonNo", lReasonNo, "Description", szDescription, "Disabled", bDisabled)
    End Function

    <Fact>
    Public Sub ConfigIsSavedWithEncryptedCredentialsAndLoadedBack()
        Dim szPath As String = TestDatabase.AppPath
        Try
            Assert.True(cRecordset.SaveConfig("127.0.0.1\SQLEXPRESS", False, "till", "pw9001", "sapw9001", False, "sa9001", "EPOS", True))
            Dim szText As String = File.ReadAllText(szPath & "dbconfig.txt")
            Assert.Contains("ENCRYPTED=1", szText)
            Assert.DoesNotContain("pw9001", szText)

            Assert.True(cRecordset.LoadConfig())
            Assert.Equal("127.0.0.1\SQLEXPRESS", cRecordset.ServerName)
            Assert.Equal("till", cRecordset.UserName)
            Assert.Equal("pw9001", cRecordset.Password)
            Assert.Equal("sa9001", cRecordset.SAUser)
            Assert.Equal("sapw9001", cRecordset.SAPassword)
            Assert.False(cRecordset.TrustedDatabase)
            ' The .sdf beside the config still selects the compact engine.
            Assert.Equal(cRecordset.eDatabase.eSqlCompact, cRecordset.DatabaseType)

            ' A plain file is read as it stands and written back encrypted.
            File.WriteAllLines(szPath & "dbconfig.txt", {"SERVER=127.0.0.1", "USER=plain9002", "PASS=pass9002"})
            Assert.True(cRecordset.LoadConfig())
            Assert.Equal("plain9002", cRecordset.UserName)
            szText = File.ReadAllText(szPath & "dbconfig.txt")
            Assert.Contains("ENCRYPTED=1", szText)
            Assert.DoesNotContain("pass9002", szText)
            Assert.True(cRecordset.LoadConfig())
            Assert.Equal("pass9002", cRecordset.Password)
        Finally
            cRecordset.DeleteConfig()
            cRecordset.DatabaseType = cRecordset.eDatabase.eSqlCompact
        End Try
        Assert.False(File.Exists(szPath & "dbconfig.txt"))
    End Sub

    <Fact>
    Public Sub CreateDatabaseKeepsAnExistingFile()
        Dim szPath As String = TestDatabase.AppPath
        Dim objGroups As New cMajorGroups
        objGroups.DeleteALL("MajorGroupNo BETWEEN 9000 AND 9099")
        AddRow(objGroups, "MajorGroupNo", 9060, "Description", "Kept")

        Dim objResult As cRecordset.cCreateDatabaseResult = objGroups.CreateDatabase(Nothing, "", "", "", "", True)
        Assert.False(objResult.m_bError)
        Assert.True(objResult.m_bDataBaseFileExists)
        Assert.False(objResult.m_bDatabaseCreated)
        Assert.Equal(1L, objGroups.GetRecordCount("MajorGroupNo=9060"))
        objGroups.DeleteALL("MajorGroupNo BETWEEN 9000 AND 9099")
    End Sub

    <Fact>
    Public Sub CreateTableBuildsTheClassColumnsAndIndexes()
        Dim szPath As String = TestDatabase.AppPath
        Dim objUnits As New cStockTakingUnits
        Assert.True(objUnits.DropTable())
        Assert.False(objUnits.TableExists())
        Assert.Equal(cRecordset.eCreateTableResult.eTableCreated, objUnits.CreateTable())
        Assert.Equal(cRecordset.eCreateTableResult.eTableAlreadyExists, objUnits.CreateTable())

        Assert.True(objUnits.Open("Select * From StockTakingUnits Where ID=-1", False))
        Dim colNames As New List(Of String)
        For Each objColumn As System.Data.DataColumn In objUnits.DataTable.Columns
            colNames.Add(objColumn.ColumnName)
        Next
        objUnits.Close()
        Dim colExpected As New List(Of String)
        For Each objField As cFieldInfo In objUnits.FieldInfo.Items
            colExpected.Add(objField.FieldName)
        Next
        Assert.Equal(colExpected, colNames)
        ' A money column is defined without a size, as the engines refuse one on MONEY.
        Assert.Equal("Total MONEY", objUnits.FormatCol(New cFieldInfo With {.FieldName = "Total", .Type = cFieldInfo.enumdbFieldType.MoneyField, .FieldLength = 10, .DecimalPlaces = 2}))

        ' The unique index on UnitName refuses a second unit of the same name.
        AddRow(objUnits, "UnitName", "Case9001", "UnitType", "V", "Factor", 12.5)
        Assert.True(objUnits.Open("Select * From StockTakingUnits Where ID=-1", False))
        objUnits.AddNew()
        objUnits.Fields("UnitName") = "Case9001"
        Assert.False(objUnits.Update())
        objUnits.Close()
        Assert.Equal(1L, objUnits.GetRecordCount())

        ' Without its indexes the table takes the second unit; CreateIndex puts them back.
        Assert.True(objUnits.DropIndex())
        AddRow(objUnits, "UnitName", "Case9001", "UnitType", "V", "Factor", 6)
        Assert.True(objUnits.DeleteALL("Factor = 6"))
        Assert.True(objUnits.CreateIndex())
        Assert.True(objUnits.Open("Select * From StockTakingUnits Where ID=-1", False))
        objUnits.AddNew()
        objUnits.Fields("UnitName") = "Case9001"
        Assert.False(objUnits.Update())
        ' Saved again under a free name, the refused row goes in.
        objUnits.Fields("UnitName") = "Case9002"
        Assert.True(objUnits.Update(), objUnits.ErrorDescription)
        Assert.Equal(2L, objUnits.GetRecordCount())
        objUnits.Close()
        objUnits.DeleteALL()
    End Sub

    <Fact>
    Public Sub CheckColumnsAddsMissingColumnsAndDropsOldOnes()
        Dim szPath As String = TestDatabase.AppPath
        Dim objBookings As New cTableBookings
        Assert.True(objBookings.DropTable())
        Assert.True(objBookings.Execute("CREATE TABLE TableBookings (ID BIGINT IDENTITY(1,1) PRIMARY KEY, BookingRef VARCHAR(10), OldColumn INT)"))
        Assert.True(objBookings.Execute("INSERT INTO TableBookings (BookingRef, OldColumn) VALUES ('B9001', 5)"))

        Assert.True(objBookings.CheckColumns(Nothing))

        ' A text column of another size than FieldInfo gives is altered, keeping its text.
        Assert.True(objBookings.Open("Select * From TableBookings", False))
        Assert.Equal("B9001", objBookings.StringValue("BookingRef"))
        Dim objColumns As System.Data.DataColumnCollection = objBookings.DataTable.Columns
        Assert.Equal(50, objColumns("BookingRef").MaxLength)
        For Each objField As cFieldInfo In objBookings.FieldInfo.Items
            Assert.True(objColumns.Contains(objField.FieldName), objField.FieldName)
        Next
        Assert.False(objColumns.Contains("OldColumn"))
        objBookings.Close()

        Assert.True(objBookings.DropTable())
        Assert.Equal(cRecordset.eCreateTableResult.eTableCreated, objBookings.CreateTable())
    End Sub

    <Fact>
    Public Sub DefaultRowsAreSeededOnlyIntoAnEmptyTable()
        Dim szPath As String = TestDatabase.AppPath
        Dim objTypes As New cCIDTypes
        Assert.True(objTypes.DeleteALL("CIDNo=2"))
        objTypes.InitStaticEntrys()
        Assert.Equal(0L, objTypes.GetRecordCount("CIDNo=2"))

        Assert.True(objTypes.DeleteALL())
        objTypes.InitStaticEntrys()
        Assert.Equal(2L, objTypes.GetRecordCount())
        Assert.True(objTypes.Find("CIDNo=2", True))
        Assert.Equal("CID 2", objTypes.StringValue("Description"))
        objTypes.Close()
    End Sub

    <Fact>
    Public Sub CleanUpRecordsRemovesDuplicateRowsKeepingTheFirst()
        Dim szPath As String = TestDatabase.AppPath
        Dim objBuffers As New cPluStockBuffer
        objBuffers.DeleteALL("PluNo BETWEEN 9000 AND 9099")
        AddRow(objBuffers, "PluNo", 9001, "StockBuffer", 5)
        AddRow(objBuffers, "PluNo", 9001, "StockBuffer", 7)
        AddRow(objBuffers, "PluNo", 9002, "StockBuffer", 3)

        objBuffers.CleanUpRecords(szPath)

        Assert.Equal(1L, objBuffers.GetRecordCount("PluNo=9001"))
        Assert.Equal(5.0, objBuffers.Sum("StockBuffer", "PluNo=9001"))
        Assert.Equal(1L, objBuffers.GetRecordCount("PluNo=9002"))
        objBuffers.DeleteALL("PluNo BETWEEN 9000 AND 9099")
    End Sub

    <Fact>
    Public Sub RowsAreReadTypedAndAggregated()
        Dim szPath As String = TestDatabase.AppPath
        Dim objWasted As New cPluStockQtyWasted
        Const szRange As String = "PluNo BETWEEN 9000 AND 9099"
        objWasted.DeleteALL(szRange)
        AddRow(objWasted, "DateTimeChanged", New DateTime(2024, 3, 5, 9, 30, 15), "PluNo", 9001, "Quantity", 1.25, "ReasonCode", 2, "Submitted", True)
        AddRow(objWasted, "DateTimeChanged", New DateTime(2024, 3, 6), "PluNo", 9001, "Quantity", 2.5, "ReasonCode", 3, "Submitted", False)
        AddRow(objWasted, "DateTimeChanged", New DateTime(2024, 3, 7), "PluNo", 9003, "Quantity", 4, "ReasonCode", 3, "Submitted", False)

        ' The read-only open reads through a data reader, the other through a data set.
        For Each bReadOnly As Boolean In {True, False}
            Assert.True(objWasted.Open("Select * From PluStockQtyWasted Where " & szRange & " Order By Quantity", bReadOnly))
            Assert.False(objWasted.EOF)
            Assert.Equal(9001L, objWasted.LongValue("PluNo"))
            Assert.Equal(1.25, objWasted.DoubleValue("Quantity"))
            Assert.Equal(2, objWasted.IntValue("ReasonCode"))
            Assert.Equal(New DateTime(2024, 3, 5, 9, 30, 15), objWasted.DateValue("DateTimeChanged"))
            Assert.True(objWasted.BoolValue("Submitted"))
            objWasted.MoveNext()
            Assert.Equal(2.5, objWasted.DoubleValue("Quantity"))
            Assert.False(objWasted.BoolValue("Submitted"))
            objWasted.MoveNext()
            Assert.Equal(9003L, objWasted.LongValue("PluNo"))
            objWasted.MoveNext()
            Assert.True(objWasted.EOF)
            objWasted.Close()
        Next

        ' The result set reads the FieldInfo columns in their order, from before the first row.
        Assert.True(objWasted.OpenResultSet(szRange, "Quantity"))
        Assert.True(objWasted.OpenResultSetRead())
        Assert.Equal(New DateTime(2024, 3, 5, 9, 30, 15), objWasted.OpenResultSetItemDate(1))
        Assert.Equal(9001L, objWasted.OpenResultSetItemLong(2))
        Assert.Equal(1.25D, objWasted.OpenResultSetItemDecimal(3))
        Assert.Equal(2, objWasted.OpenResultSetItemInt(4))
        Assert.True(objWasted.OpenResultSetItemBool(5))
        Assert.True(objWasted.OpenResultSetRead())
        Assert.True(objWasted.OpenResultSetRead())
        Assert.Equal(9003L, objWasted.OpenResultSetItemLong(2))
        Assert.False(objWasted.OpenResultSetRead())
        objWasted.Close()

        Assert.Equal(3L, objWasted.GetRecordCount(szRange))
        Assert.Equal(2L, objWasted.Count("PluNo", "PluNo=9001"))
        Assert.Equal(9003L, objWasted.MaxNo("PluNo", szRange))
        Assert.Equal(9001L, objWasted.MinNo("PluNo", szRange))
        Assert.Equal(7.75, objWasted.Sum("Quantity", szRange))
        Assert.Equal(9004L, objWasted.NextNo("PluNo", szRange))
        ' Dates in a where clause are written the way MakeSqlDate gives them.
        Assert.Equal(2L, objWasted.GetRecordCount(szRange & " AND DateTimeChanged >= " & cRecordset.MakeSqlDate(New DateTime(2024, 3, 6))))
        Assert.Equal(New DateTime(2024, 3, 7), objWasted.MaxTime("DateTimeChanged", szRange))
        objWasted.DeleteALL(szRange)
    End Sub

    <Fact>
    Public Sub AddedRowsAreReadBackEditedAndDeleted()
        Dim szPath As String = TestDatabase.AppPath
        Dim objReasons As New cReasonCodes
        objReasons.DeleteALL("ReasonNo BETWEEN 9000 AND 9009")

        Dim lFirst As Long = AddReason(objReasons, 9001, "Dropped")
        Dim lSecond As Long = AddReason(objReasons, 9002, "Spilt")
        Assert.True(lFirst > 0)
        Assert.Equal(lFirst + 1, lSecond)

        Assert.True(objReasons.Open("Select * From ReasonCodes Where ReasonNo BETWEEN 9000 AND 9009 Order By ReasonNo", True))
        Assert.Equal(lFirst, objReasons.LongValue("ID"))
        Assert.Equal(9001L, objReasons.LongValue("ReasonNo"))
        Assert.Equal("Dropped", objReasons.StringValue("Description"))
        objReasons.MoveNext()
        Assert.False(objReasons.EOF)
        Assert.Equal("Spilt", objReasons.StringValue("Description"))
        objReasons.MoveNext()
        Assert.True(objReasons.EOF)
        objReasons.Close()

        Assert.True(objReasons.Find(cReasonCodes.eReasonCodes.eWastageReasons, 9001, False))
        Assert.True(objReasons.Edit())
        objReasons.Fields("Description") = "Dropped on floor"
        Assert.True(objReasons.Update())
        objReasons.Close()
        Assert.True(objReasons.Find(cReasonCodes.eReasonCodes.eWastageReasons, 9002, False))
        Assert.True(objReasons.Delete())
        objReasons.Close()

        Assert.True(objReasons.Open("Select * From ReasonCodes Where ReasonNo BETWEEN 9000 AND 9009", True))
        Assert.Equal(lFirst, objReasons.ID)
        Assert.Equal("Dropped on floor", objReasons.StringValue("Description"))
        objReasons.MoveNext()
        Assert.True(objReasons.EOF)
        objReasons.Close()
        objReasons.DeleteALL("ReasonNo BETWEEN 9000 AND 9009")
    End Sub

    <Fact>
    Public Sub ExecuteAndDeleteAllTouchOnlyTheRowsNamed()
        Dim szPath As String = TestDatabase.AppPath
        Dim objBuffers As New cPluStockBuffer
        objBuffers.DeleteALL("PluNo BETWEEN 9000 AND 9099")
        AddRow(objBuffers, "PluNo", 9011, "StockBuffer", 1)
        AddRow(objBuffers, "PluNo", 9012, "StockBuffer", 1)

        Assert.True(objBuffers.Execute("UPDATE StockBuffers SET StockBuffer = 8 WHERE PluNo = 9012"))
        Assert.Equal(9.0, objBuffers.Sum("StockBuffer", "PluNo BETWEEN 9000 AND 9099"))
        Assert.True(objBuffers.DeleteALL("PluNo = 9011"))
        Assert.Equal(0L, objBuffers.GetRecordCount("PluNo = 9011"))
        Assert.Equal(1L, objBuffers.GetRecordCount("PluNo = 9012"))

        ' A failing statement returns False and keeps its error.
        Assert.False(objBuffers.Execute("UPDATE NoSuchTable9000 SET X = 1", False))
        Assert.NotEqual(0L, objBuffers.GetLastError().ErrorCode)
        Assert.NotEmpty(objBuffers.GetLastError().Description)
        objBuffers.DeleteALL("PluNo BETWEEN 9000 AND 9099")
    End Sub

    <Fact>
    Public Sub CacheFollowsUpdatesAndReloads()
        Dim szPath As String = TestDatabase.AppPath
        Dim objGroups As New cMajorGroups
        objGroups.DeleteALL("MajorGroupNo BETWEEN 9000 AND 9099")
        objGroups.Cache()
        Assert.Null(objGroups.FindCache(9001))

        AddRow(objGroups, "MajorGroupNo", 9001, "Description", "Drinks")
        Dim objRec As cMajorGroupRec = objGroups.FindCache(9001)
        Assert.Equal("Drinks", objRec.Description)

        Assert.True(objGroups.Open("Select * From MajorGroups Where MajorGroupNo=9001", False))
        Assert.True(objGroups.Edit())
        objGroups.Fields("Description") = "Soft Drinks"
        Assert.True(objGroups.Update())
        objGroups.Close()
        Assert.Same(objRec, objGroups.FindCache(9001))
        Assert.Equal("Soft Drinks", objRec.Description)

        ' A row written behind the cache's back shows once the table is cached again.
        Assert.True(objGroups.Execute("INSERT INTO MajorGroups (MajorGroupNo, Description) VALUES (9002, 'Food')"))
        Assert.Null(objGroups.FindCache(9002))
        objGroups.Cache()
        Assert.Equal("Food", objGroups.FindCache(9002).Description)
        objGroups.DeleteALL("MajorGroupNo BETWEEN 9000 AND 9099")
        objGroups.Cache()
    End Sub

    <Fact>
    Public Sub ProgramDumpIsReadBackIntoTheTable()
        Dim szPath As String = TestDatabase.AppPath
        Dim objReasons As New cReasonCodes
        Const szRange As String = "ReasonNo BETWEEN 9010 AND 9019"
        objReasons.DeleteALL(szRange)
        AddReason(objReasons, 9010, "Burnt")
        AddReason(objReasons, 9011, "Out of date", True)
        Dim objProg As New cRecordset.cProgInfo
        objProg.szWhereClause = szRange
        Dim szFile As String = szPath & "reasons9010.dat"
        Using objFs As FileStream = File.Create(szFile)
            Assert.True(objReasons.CreateProgramSQL(objFs, 0, objProg))
        End Using

        Assert.True(objReasons.Execute("UPDATE ReasonCodes SET Description = 'Changed' WHERE ReasonNo = 9010"))
        AddReason(objReasons, 9012, "Stray")

        Dim objResult As cRecordset.ReadDump_Result = objReasons.ReadDump(szFile, Nothing, Nothing, Nothing, True, Nothing, True)
        Assert.Equal(0L, objResult.lErrors)
        Assert.Equal({"ReasonCodes"}, objResult.arrClasses.ToArray())
        Assert.False(File.Exists(szFile))

        Assert.True(objReasons.Open("Select * From ReasonCodes Where " & szRange & " Order By ReasonNo", True))
        Assert.Equal(9010L, objReasons.LongValue("ReasonNo"))
        Assert.Equal("Burnt", objReasons.StringValue("Description"))
        Assert.False(objReasons.BoolValue("Disabled"))
        objReasons.MoveNext()
        Assert.Equal(9011L, objReasons.LongValue("ReasonNo"))
        Assert.Equal(CInt(cReasonCodes.eReasonCodes.eWastageReasons), objReasons.IntValue("ReasonType"))
        Assert.Equal("Out of date", objReasons.StringValue("Description"))
        Assert.True(objReasons.BoolValue("Disabled"))
        objReasons.MoveNext()
        Assert.True(objReasons.EOF)
        objReasons.Close()

        ' A dump cut short before its last record's terminator is reported, not read as whole.
        Using objFs As FileStream = File.Create(szFile)
            Assert.True(objReasons.CreateProgramSQL(objFs, 0, objProg))
            objFs.SetLength(objFs.Length - 1)
        End Using
        Assert.Equal(1L, objReasons.ReadDump(szFile, Nothing, Nothing, Nothing, True, Nothing, True).lErrors)
        objReasons.DeleteALL(szRange)
    End Sub

    <Fact>
    Public Sub TableIsExportedToCsvAndRedumpedWithItsRows()
        Dim szPath As String = TestDatabase.AppPath
        Dim objBookings As New cTableBookings
        objBookings.DeleteALL("BookingRef LIKE 'B90%'")
        AddRow(objBookings, "BookingRef", "B9001", "Tables", "4", "ArivalDateTime", New DateTime(2024, 3, 5, 19, 30, 0), "Description", "Smith", "Covers", 6)
        AddRow(objBookings, "BookingRef", "B9002", "Tables", "7", "ArivalDateTime", New DateTime(2024, 3, 6, 12, 0, 0), "Description", "Jones", "Covers", 2)
        Dim lRows As Long = objBookings.GetRecordCount()

        Dim szCsv As String = szPath & "bookings9001.csv"
        Assert.True(objBookings.ExportAndRedump(Nothing, True, szCsv))
        Dim arrLines() As String = File.ReadAllLines(szCsv)
        Assert.Equal("ID,BookingRef,Tables,ArivalDateTime,Description,Covers", arrLines(0))
        Assert.Equal(lRows + 1, arrLines.Length)
        Assert.Single(arrLines, Function(szLine) szLine.Contains(",B9001,4,") AndAlso szLine.Contains(",Smith,6,"))

        Assert.True(objBookings.ExportAndRedump(Nothing, False, ""))
        Assert.Equal(lRows, objBookings.GetRecordCount())
        Assert.True(objBookings.Open("Select * From TableBookings Where BookingRef = 'B9001'", True))
        Assert.Equal("4", objBookings.StringValue("Tables"))
        Assert.Equal(New DateTime(2024, 3, 5, 19, 30, 0), objBookings.DateValue("ArivalDateTime"))
        Assert.Equal("Smith", objBookings.StringValue("Description"))
        Assert.Equal(6, objBookings.IntValue("Covers"))
        objBookings.Close()
        objBookings.DeleteALL("BookingRef LIKE 'B90%'")
    End Sub

    <Fact>
    Public Sub RenvaDexProgramDataIsWrittenInFilesOfAboutTwentyRows()
        Dim szPath As String = TestDatabase.AppPath
        Dim objGroups As New cMajorGroups
        Const szRange As String = "MajorGroupNo BETWEEN 9000 AND 9099"
        objGroups.DeleteALL(szRange)
        For lGroup As Long = 9001 To 9021
            AddRow(objGroups, "MajorGroupNo", lGroup, "Description", "Group " & lGroup, "PrimaryGroupNo", 1)
        Next
        Dim objProg As New cRecordset.cProgInfo
        objProg.szWhereClause = szRange

        Dim arrFiles As ArrayList = objGroups.CreateRenvaDexProgData(szPath, objProg, 0, 1)

        Dim szSep As String = Chr(31)
        Dim szHeader As String = "MajorGroup" & szSep & String.Join(szSep, {"MajorGroup", "Description", "RoomChargeCode", "Flags1", "PrimaryGroup", "PrinterFlags"})
        Assert.Equal(2, arrFiles.Count)
        Dim colRows As New List(Of String)
        For Each objFile As cRecordset.cRenvaDexSendFileResult In arrFiles
            Dim arrLines() As String = File.ReadAllLines(objFile.m_szFileName)
            Assert.Equal(szHeader, arrLines(0))
            colRows.AddRange(arrLines.Skip(1))
        Next
        Assert.False(CType(arrFiles(0), cRecordset.cRenvaDexSendFileResult).m_bIsContinue)
        Assert.True(CType(arrFiles(1), cRecordset.cRenvaDexSendFileResult).m_bIsContinue)
        Assert.Equal(21, colRows.Count)
        Assert.Equal("MajorGroup" & szSep & "9001" & szSep & "Group 9001" & szSep, colRows(0).Substring(0, 27))
        Assert.StartsWith("MajorGroup" & szSep & "9021" & szSep, colRows(20))

        ' Remote comms: the header line first, and the given separator between each line's fields.
        Dim szComms As String = szPath & "groups9001.txt"
        Using objFs As New StreamWriter(szComms)
            objGroups.CreateRemoteCommsGetProgram(objFs, objProg, "", Nothing, "|")
        End Using
        Dim arrComms() As String = File.ReadAllLines(szComms)
        Assert.Equal(22, arrComms.Length)
        Assert.Equal("0|MajorGroupNo|Description|RoomChargeCode|Flags1|PrimaryGroupNo|PrinterFlags", arrComms(0))
        Assert.Equal("0|9001|Group 9001|0|0|1|0", arrComms(1))
        objGroups.DeleteALL(szRange)
    End Sub

    <Fact>
    Public Sub ReceivedRenvaDexLinesAddOrEditRowsByTheirOffset()
        Dim szPath As String = TestDatabase.AppPath
        Dim objGroups As New cMajorGroups
        objGroups.DeleteALL("MajorGroupNo BETWEEN 9000 AND 9099")
        Dim arrFields As New ArrayList From {objGroups.GetFieldInfo("MajorGroupNo"), objGroups.GetFieldInfo("Description"), objGroups.GetFieldInfo("PrimaryGroupNo")}
        Dim objProg As cRecordset.cProgInfo = objGroups.HasProgram(cProgramItems.enumProgramOptions.eMajorGroups)
        Assert.True(objGroups.RenvaDexGetDataPreFetch(objProg))

        Dim szSep As String = Chr(3)
        objGroups.DecodeRenvaDexLine(arrFields, objProg, "9050" & szSep & "Wines" & szSep & "2")
        objGroups.DecodeRenvaDexLine(arrFields, objProg, "9050" & szSep & "Red Wines" & szSep & "3")
        objGroups.DecodeRenvaDexLine(arrFields, objProg, "9051" & szSep & "Too few fields")

        Assert.Equal(1L, objGroups.GetRecordCount("MajorGroupNo BETWEEN 9000 AND 9099"))
        Assert.True(objGroups.Open("Select * From MajorGroups Where MajorGroupNo = 9050", True))
        Assert.Equal("Red Wines", objGroups.StringValue("Description"))
        Assert.Equal(3L, objGroups.LongValue("PrimaryGroupNo"))
        objGroups.Close()
        objGroups.DeleteALL("MajorGroupNo BETWEEN 9000 AND 9099")

        ' A date part that is not a number leaves the date field as it was.
        Dim objMedias As New cMedia
        Dim arrMediaFields As New ArrayList From {objMedias.GetFieldInfo("MediaNo"), objMedias.GetFieldInfo("ExchUpdateDate")}
        Dim objMediaProg As cRecordset.cProgInfo = objMedias.HasProgram(cProgramItems.enumProgramOptions.eMedias)
        objMedias.DecodeRenvaDexLine(arrMediaFields, objMediaProg, "9052" & szSep & "31/12/2024 10:00:00")
        objMedias.DecodeRenvaDexLine(arrMediaFields, objMediaProg, "9052" & szSep & "31/xx/2024 10:00:00")
        Assert.True(objMedias.Open("Select * From Medias Where MediaNo = 9052", True))
        Assert.Equal(New DateTime(2024, 12, 31, 10, 0, 0), objMedias.DateValue("ExchUpdateDate"))
        objMedias.Close()
        objMedias.DeleteALL("MediaNo = 9052")

        ' Reason codes clear the program's rows, and their cache, before the lines come in.
        Dim objReasons As New cReasonCodes
        AddReason(objReasons, 9020, "Old")
        Assert.NotNull(objReasons.FindCache(cReasonCodes.eReasonCodes.eWastageReasons, 9020))
        Dim objReasonProg As cRecordset.cProgInfo = objReasons.HasProgram(cProgramItems.enumProgramOptions.eWastageReasons)
        objReasonProg.szWhereClause &= " AND ReasonNo BETWEEN 9020 AND 9029"
        Assert.True(objReasons.RenvaDexGetDataPreFetch(objReasonProg))
        Assert.Equal(0L, objReasons.GetRecordCount("ReasonNo BETWEEN 9020 AND 9029"))
        Assert.Null(objReasons.FindCache(cReasonCodes.eReasonCodes.eWastageReasons, 9020))
    End Sub

    <Fact>
    Public Sub ClosedRecordsetAndDatabaseAreReopened()
        Dim szPath As String = TestDatabase.AppPath
        Dim objGroups As New cMajorGroups
        objGroups.DeleteALL("MajorGroupNo BETWEEN 9000 AND 9099")
        AddRow(objGroups, "MajorGroupNo", 9070, "Description", "Keep")
        Dim lOpen As Long = objGroups.OpenTables

        Assert.True(objGroups.Open("Select * From MajorGroups Where MajorGroupNo = 9070", False))
        Assert.Equal(lOpen + 1, objGroups.OpenTables)
        objGroups.Close()
        Assert.Equal(lOpen, objGroups.OpenTables)
        Assert.True(objGroups.EOF)
        ' A closed recordset has no current row to delete.
        Assert.False(objGroups.Delete())

        cRecordset.CloseDatabase(True, szPath)
        Assert.Null(objGroups.CompactConnection)
        Assert.True(objGroups.OpenConnection())
        objGroups.GetTablesList()
        Assert.True(objGroups.TableExists())
        Assert.Equal(1L, objGroups.GetRecordCount("MajorGroupNo = 9070"))
        objGroups.DeleteALL("MajorGroupNo BETWEEN 9000 AND 9099")
    End Sub

End Class
