' Stores per-site room charge codes and room shift windows in two tables, each behind a recordset
' class that keeps a shared Hashtable of record objects keyed by a colon-joined string beginning
' with the site id. Cache() reads every row ordered by SiteId and calls UpdateCache once per row,
' and FindCache runs that load the first time it is used. DeleteAllForSiteID removes the site's
' rows and then drops the cache keys starting with that id. When the charge-code table is empty,
' Upgrade fills it from the reason-code caches. GetShiftNo tests a time against the cached shift
' records for one site.
Imports System.Data.SqlServerCe
Public Class cRoomSiteChargeCodes
    Inherits cRecordset

    Public Enum enumCodeType
        eItem
        eMedia
    End Enum

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Shared by every instance of the class and keyed "SiteId:CodeType:RezChargeCode". It stays
    ''' Nothing until Cache, UpdateCache or FindCache first creates it.
    ''' </summary>
    Private Shared m_Cache As System.Collections.Hashtable = Nothing
    ' SiteId, CodeType, RezChargeCode
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Overrides ReadOnly Property CacheKey As String
        Get
            ' Builds the key from the current row. For example SiteId 3, CodeType 1 (eMedia) and
            ' code "TV" give "3:1:TV". The leading "SiteId:" part is the prefix that
            ' DeleteAllForSiteID matches, and FindCache builds its lookup key in the same order.
            Return CDbl(Me.LongValue("SiteId")).ToString & ":" & CDbl(Me.LongValue("CodeType")).ToString & ":" & Me.StringValue("RezChargeCode")
        End Get
    End Property

    ''' <summary>
    ''' Reads the row the recordset is positioned on, so it only works inside a loop over an open
    ''' result. An existing entry is refreshed in place rather than replaced, so callers already
    ''' holding that record object see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim oRec As cRoomSiteChargeCodesRec, szKey As String
        szKey = Me.CacheKey
        If m_Cache Is Nothing Then m_Cache = New System.Collections.Hashtable
        If m_Cache.ContainsKey(szKey) = True Then
            oRec = m_Cache.Item(szKey)
        Else
            oRec = New cRoomSiteChargeCodesRec
            m_Cache.Add(szKey, oRec)
        End If
        oRec.InitFromDatabase(Me)

    End Sub

    ''' <summary>
    ''' Empties the cache before reloading, so rows deleted from the table do not linger. Close runs
    ''' even when Open fails, leaving the cache empty but not Nothing.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If
        If Me.Open("Select * from " & Me.TableName & " Order by SiteId", True) = True Then
            Do While EOF = False
                UpdateCache()
                MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    Public Overrides Sub NewTableCreated()
        ' Write code here to modify default values once the program table is created

        Upgrade()
    End Sub
    ''' <summary>
    ''' Seeding runs only when the table has no rows at all, so codes that were edited or removed
    ''' are not recreated.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        ' Called before a database is compressed to enable you to
        ' removed orphaned records

        If Me.Count("*") = 0 Then
            Upgrade()
        End If
    End Sub
    ''' <summary>
    ''' Uses the same empty-table guard as CleanUpRecords, so a restored database that already has
    ''' codes is left as it is.
    ''' </summary>
    Public Overrides Sub OnAfterRestore(ByVal szAppPath As String)
        ' Called after a database is restored to enable you to
        ' update any custom data

        If Me.Count("*") = 0 Then
            Upgrade()
        End If
    End Sub

    ''' <summary>
    ''' Seeds one row per site for each enabled reason code with a non-empty description, first from
    ''' the room charge codes (eItem) and then from the media charge codes (eMedia). ItemData
    ''' becomes the charge code when it is set, otherwise the reason code's number is converted to
    ''' text. Each write goes through UpdateItem, which updates an existing row, so a code listed
    ''' twice ends up as a single row that carries the last description.
    ''' </summary>
    Public Sub Upgrade()
        Dim oUpgradeRec As cReasonCodes, oDatabaseRooms As System.Collections.SortedList, oItems As System.Collections.SortedList, oMedia As System.Collections.SortedList, oDBRoomRec As cReasonCodesRec, oSites As SortedList, oSiteRec As cReasonCodesRec

        If Me.Count("*") = 0 Then
            oUpgradeRec = New cReasonCodes
            oSites = oUpgradeRec.GetCacheArray(cReasonCodes.eReasonCodes.eRoomSiteIDS)
            ' With no sites nothing is written, even when charge codes exist.
            If oSites IsNot Nothing AndAlso oSites.Count > 0 Then
                oDatabaseRooms = oUpgradeRec.GetCacheArray(cReasonCodes.eReasonCodes.eRoomChargeCodes)
                oMedia = oUpgradeRec.GetCacheArray(cReasonCodes.eReasonCodes.eMediaRoomChargeCodes)
                For Each oSiteRec In oSites.Values
                    If oDatabaseRooms IsNot Nothing Then
                        For Each oDBRoomRec In oDatabaseRooms.Values
                            If oDBRoomRec.m_bDisabled = False AndAlso oDBRoomRec.Description.Length > 0 Then
                                If oDBRoomRec.ItemData.Length > 0 Then
                                    UpdateItem(oSiteRec.m_lCodeNo, cRoomSiteChargeCodes.enumCodeType.eItem, oDBRoomRec.ItemData, oDBRoomRec.Description)
                                Else
                                    UpdateItem(oSiteRec.m_lCodeNo, cRoomSiteChargeCodes.enumCodeType.eItem, oDBRoomRec.m_lCodeNo, oDBRoomRec.Description)
                                End If
                            End If
                        Next
                    End If
                    If oMedia IsNot Nothing Then
                        For Each oDBRoomRec In oMedia.Values
                            If oDBRoomRec.m_bDisabled = False AndAlso oDBRoomRec.Description.Length > 0 Then
                                If oDBRoomRec.ItemData.Length > 0 Then
                                    UpdateItem(oSiteRec.m_lCodeNo, cRoomSiteChargeCodes.enumCodeType.eMedia, oDBRoomRec.ItemData, oDBRoomRec.Description)
                                Else
                                    UpdateItem(oSiteRec.m_lCodeNo, cRoomSiteChargeCodes.enumCodeType.eMedia, oDBRoomRec.m_lCodeNo, oDBRoomRec.Description)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only touches the cache after the database delete reports success. The matching keys are
    ''' gathered first and removed afterwards because a Hashtable cannot be changed while its keys
    ''' are being enumerated. The trailing colon in the prefix keeps site 1 from matching keys of
    ''' site 12.
    ''' </summary>
    Public Function DeleteAllForSiteID(ByVal lSiteID As Long) As Boolean
        Dim bReturn As Boolean, aKeys As ArrayList, szKey As String
        bReturn = Me.DeleteALL("SiteId=" & lSiteID)

        If bReturn = True AndAlso m_Cache IsNot Nothing Then
            aKeys = New ArrayList
            For Each szKey In m_Cache.Keys
                If szKey.StartsWith(lSiteID & ":") Then aKeys.Add(szKey)
            Next

            For Each szKey In aKeys
                RemoveCacheRec(szKey)
            Next
        End If

        DeleteAllForSiteID = bReturn
    End Function

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(szKey) = True Then m_Cache.Remove(szKey)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when no cached record has this site, type and code. The first call loads the
    ''' whole table into the cache.
    ''' </summary>
    Public Function FindCache(ByVal lSiteId As Long, ByVal eType As enumCodeType, ByVal szCode As String) As cRoomSiteChargeCodesRec
        Dim oDBRec As cRoomSiteChargeCodesRec, szKey As String
        If m_Cache Is Nothing Then Cache()
        szKey = lSiteId & ":" & eType & ":" & szCode
        If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(szKey) = True Then
            oDBRec = m_Cache.Item(szKey)
        Else
            oDBRec = Nothing
        End If
        FindCache = oDBRec
    End Function

    ''' <summary>
    ''' Reads the table directly rather than the cache. It returns Nothing rather than an empty list
    ''' when the site has no codes of this type, so callers must check for Nothing.
    ''' </summary>
    Public Function GetCodes(ByVal lSiteId As Long, ByVal eType As enumCodeType) As List(Of cRoomSiteChargeCodesRec)
        Dim oRecs As List(Of cRoomSiteChargeCodesRec)
        oRecs = Nothing
        If Me.Open("Select * From " & Me.TableName & " Where SiteID=" & lSiteId & " AND CodeType=" & eType, False) = True Then
            If EOF = False Then
                oRecs = New List(Of cRoomSiteChargeCodesRec)
                Do While EOF = False
                    Dim oRec As New cRoomSiteChargeCodesRec
                    oRec.InitFromDatabase(Me)
                    oRecs.Add(oRec)
                    MoveNext()
                Loop
            End If
        End If
        Me.Close()
        Return oRecs
    End Function

    ''' <summary>
    ''' Writes a row in place: it inserts when no row matches site, type and code, otherwise it
    ''' edits the match. The key columns are written only on insert, while Description is written in
    ''' both cases. Single quotes in the code are doubled so the SQL literal stays intact.
    ''' </summary>
    Public Sub UpdateCode(ByVal lSiteID As Long, ByVal eType As enumCodeType, ByVal szRezCode As String, ByVal szDesc As String)
        If Me.Open("Select * From " & Me.TableName & " Where SiteID=" & lSiteID & " AND CodeType=" & eType & " AND RezChargeCode='" & Replace(szRezCode, "'", "''") & "'", False) = True Then
            If EOF = True Then
                Me.AddNew()
                Me.Fields("SiteID") = lSiteID
                Me.Fields("CodeType") = eType
                Me.Fields("RezChargeCode") = szRezCode

            Else
                Me.Edit()
            End If
            Me.Fields("Description") = szDesc
            Me.Update()

        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Behaves the same as UpdateCode and is the path Upgrade uses to seed rows.
    ''' </summary>
    Public Sub UpdateItem(ByVal lSiteID As Long, ByVal eCodeType As enumCodeType, ByVal szRezChargeCode As String, ByVal szDescription As String)
        If Me.Open("Select * From " & Me.TableName & " Where SiteID=" & lSiteID & " AND CodeType=" & eCodeType & " AND RezChargeCode='" & Replace(szRezChargeCode, "'", "''") & "'", False) = True Then
            If EOF = True Then
                Me.AddNew()
                Me.Fields("SiteID") = lSiteID
                Me.Fields("CodeType") = eCodeType
                Me.Fields("RezChargeCode") = szRezChargeCode
            Else
                Me.Edit()
            End If
            Me.Fields("Description") = szDescription
            Me.Update()
        End If
        Me.Close()


    End Sub


    ''' <summary>
    ''' The program, field and index collections are shared, so they are built only by the first
    ''' instance. Later instances only set their own table name.
    ''' </summary>
    Public Sub New()
        ' Setup program information, then fields
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            ' Setup the parent program and this program.
            AddProg(cProgramItems.enumProgramOptions.eRoomSiteIDS, "Room SiteID Det", "", 0, True, True, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If


        Me.TableName() = "RoomSiteChargeCodes"

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("SiteId", cFieldInfo.enumdbFieldType.Int, 0, 6, True, "")
            AddField("CodeType", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("RezChargeCode", cFieldInfo.enumdbFieldType.VarCharField, 0, 50, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.VarCharField, 0, 50, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim avIndex(1) As String
            avIndex(0) = "SiteId"
            avIndex(1) = "CodeType"
            ' Index 1 covers SiteId and CodeType together, which matches the Where clause used by
            ' GetCodes.
            Me.AddIndex(1, avIndex, False)
        End If

    End Sub
End Class
''' <summary>
''' Holds one shift row. The StartTime and EndTime setters normalise their values to "HH:MM", but
''' InitFromDatabase writes the backing fields directly, so a time loaded from the table keeps its
''' stored form.
''' </summary>
Public Class cRoomShiftNumbersRec
    Public m_lSiteID As Long, m_iShiftNumber As Integer
    Private m_szDescription As String
    Public Property Description() As String
        Get
            Return m_szDescription
        End Get
        Set(ByVal Value As String)
            m_szDescription = Value
        End Set
    End Property
    Private m_szStartTime As String
    Public Property StartTime() As String
        Get
            Return m_szStartTime
        End Get
        Set(ByVal Value As String)
            m_szStartTime = FixTime(Value)
        End Set
    End Property
    Private m_szEndTime As String
    Public Property EndTime() As String
        Get
            Return m_szEndTime
        End Get
        Set(ByVal Value As String)
            m_szEndTime = FixTime(Value)
        End Set
    End Property

    ''' <summary>
    ''' Splits a time into hour and minute. Text without a colon is padded or cut to four digits
    ''' before the colon is inserted: "930" becomes "09:30", giving 9 and 30. With a colon, each
    ''' part is left-padded to two digits: "7:5" gives 7 and 5. Nothing or an empty string becomes
    ''' "00:00", and Val turns non-numeric parts into 0.
    ''' </summary>
    Private Function GetHourMin(ByVal szTime As String, ByRef iHour As Integer, ByRef iMin As Integer) As Boolean
        Dim iPos As Integer
        If szTime Is Nothing Then szTime = String.Empty
        iPos = szTime.IndexOf(":")
        If iPos = -1 Then
            If szTime.Length < 4 Then szTime = szTime.PadLeft(4, "0")
            If szTime.Length > 4 Then szTime = Mid(szTime, 1, 4)
            szTime = szTime.Insert(2, ":")
        End If
        iPos = szTime.IndexOf(":") + 1
        If iPos > 0 Then
            Dim szHour As String, szMin As String
            szHour = Mid(szTime, 1, iPos - 1)
            If szHour.Length < 2 Then szHour = szHour.PadLeft(2, "0")

            szMin = Mid(szTime, iPos + 1, 2)
            If szMin.Length < 2 Then szMin = szMin.PadLeft(2, "0")

            iHour = Val(szHour)
            iMin = Val(szMin)

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Drops the time of day, then walks one day at a time backwards or forwards until the weekday
    ''' matches. The start date is returned when it already falls on that weekday, so at most six
    ''' steps are taken.
    ''' </summary>
    Private Function GetDateFromDay(ByVal dtDate As Date, ByVal eDOW As DayOfWeek, ByVal bBackwards As Boolean) As Date
        Dim dt As Date
        dt = cUtilities.MakeDate(dtDate.Day, dtDate.Month, dtDate.Year)
        If bBackwards = True Then
            Do
                If dt.DayOfWeek = eDOW Then Return dt
                dt = dt.AddDays(-1)
            Loop
        Else
            Do
                If dt.DayOfWeek = eDOW Then Return dt
                dt = dt.AddDays(1)
            Loop
        End If
    End Function

    ''' <summary>
    ''' Joins two-digit parts into a number, so 9 and 5 become "0905", which is 905. This makes
    ''' numeric order match clock order.
    ''' </summary>
    Private Function MakeLongTime(ByVal iHour As Integer, ByVal iMin As Integer) As Long
        Return cUtilities.StringToLong(iHour.ToString.PadLeft(2, "0") & iMin.ToString.PadLeft(2, "0"))
    End Function
    ''' <summary>
    ''' Adds seconds to the number: 22, 0 and 0 give 220000.
    ''' </summary>
    Private Function MakeLongTime(ByVal iHour As Integer, ByVal iMin As Integer, ByVal iSec As Integer) As Long
        Return cUtilities.StringToLong(iHour.ToString.PadLeft(2, "0") & iMin.ToString.PadLeft(2, "0") & iSec.ToString.PadLeft(2, "0"))
    End Function

    ''' <summary>
    ''' A half-open range: the start is included and the end is excluded.
    ''' </summary>
    Private Class CheckTimes
        Public m_lFrom As Long, m_lTo As Long
        Public Sub New(ByVal lFrom As Long, ByVal lTo As Long)
            m_lFrom = lFrom
            m_lTo = lTo
        End Sub
        Public Function inTime(ByVal lCurrentTime As Long) As Boolean
            If lCurrentTime >= m_lFrom And lCurrentTime < m_lTo Then Return True
            Return False
        End Function
    End Class

    ''' <summary>
    ''' The current time always has zero seconds, while each end bound uses second 59, so the whole
    ''' end minute counts. A shift from 08:00 to 16:00 becomes 80000 to 160059, which means 16:00
    ''' itself (160000) is still inside.
    ''' </summary>
    Private Function IsValidTime(ByVal HH_From As Integer, ByVal MM_From As Integer, ByVal HH_To As Integer, ByVal MM_To As Integer, ByVal dtNow As Date) As Boolean
        Dim aCheck As ArrayList, lCurrentTime As Long, oECheck As CheckTimes
        aCheck = New ArrayList
        lCurrentTime = MakeLongTime(dtNow.Hour, dtNow.Minute, 0)

        ' An end time before the start time means the shift runs past midnight, so it is split
        ' into two ranges. For 22:00 to 06:00 the ranges are 220000 to 235959 and 0 to 60059, and
        ' 23:59 (235900) falls in the first.
        If HH_To < HH_From OrElse (HH_To = HH_From AndAlso MM_To < MM_From) Then
            Dim lFromToMidnight As Long, lFromMidnightTo As Long

            lFromToMidnight = MakeLongTime(HH_From, MM_From, 0)
            lFromMidnightTo = MakeLongTime(HH_To, MM_To, 59)

            aCheck.Add(New CheckTimes(lFromToMidnight, 235959))
            aCheck.Add(New CheckTimes(0, lFromMidnightTo))
        Else
            Dim lTimeTo As Long, lTimeFrom As Long
            lTimeTo = MakeLongTime(HH_To, MM_To, 59)
            lTimeFrom = MakeLongTime(HH_From, MM_From, 0)
            aCheck.Add(New CheckTimes(lTimeFrom, lTimeTo))


        End If
        For Each oECheck In aCheck
            If oECheck.inTime(lCurrentTime) = True Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns False when start and end are equal, since no window can be formed. Returns True when
    ''' either time cannot be parsed. Otherwise the answer comes from IsValidTime, which handles
    ''' shifts that run past midnight.
    ''' </summary>
    Public Function InTime(ByVal dtNow As Date) As Boolean
        Dim iToHH As Integer, iToMM As Integer, iFromHH As Integer, iFromMM As Integer
        If GetHourMin(Me.StartTime, iFromHH, iFromMM) = True Then
            If GetHourMin(Me.EndTime, iToHH, iToMM) = True Then
                If iFromHH = 0 And iFromHH = iToHH And iFromMM = iToMM Then
                    Return False
                Else
                    If iFromHH = iToHH And iFromMM = iToMM Then
                        Return False
                    Else
                        If Me.IsValidTime(iFromHH, iFromMM, iToHH, iToMM, dtNow) = True Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only colon-free text is changed: "830" becomes "08:30" and "123456" is cut to "12:34". Text
    ''' that already has a colon is returned unchanged.
    ''' </summary>
    Private Function FixTime(ByVal szTime As String) As String
        If szTime.IndexOf(":") = -1 Then
            If szTime.Length < 4 Then szTime = szTime.PadLeft(4, "0")
            If szTime.Length > 4 Then szTime = Mid(szTime, 1, 4)
            Return szTime.Insert(2, ":")
        Else
            Return szTime
        End If
    End Function
    ''' <summary>
    ''' Copies the current row. The times go straight into the fields without FixTime, so GetHourMin
    ''' has to handle both "HH:MM" and bare digits.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lSiteID = dbRec.LongValue("SiteId")
        m_iShiftNumber = dbRec.IntValue("ShiftNumber")
        m_szDescription = dbRec.StringValue("Description")
        m_szStartTime = dbRec.StringValue("StartTime")
        m_szEndTime = dbRec.StringValue("EndTime")
    End Sub
End Class
Public Class cRoomShiftNumbers
    Inherits cRecordset
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared by every instance and keyed "SiteId:ShiftNumber".
    ''' </summary>
    Private Shared m_Cache As System.Collections.Hashtable = Nothing

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Overrides ReadOnly Property CacheKey As String
        Get
            ' SiteId 4 with shift 2 gives "4:2", the same form FindCache builds.
            Return Me.LongValue("SiteId").ToString & ":" & Me.LongValue("ShiftNumber").ToString
        End Get
    End Property

    ''' <summary>
    ''' Like the charge-code version, this refreshes an existing record in place and depends on the
    ''' current row position.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim oRec As cRoomShiftNumbersRec, szKey As String
        szKey = Me.CacheKey
        If m_Cache Is Nothing Then m_Cache = New System.Collections.Hashtable
        If m_Cache.ContainsKey(szKey) = True Then
            oRec = m_Cache.Item(szKey)
        Else
            oRec = New cRoomShiftNumbersRec
            m_Cache.Add(szKey, oRec)
        End If
        oRec.InitFromDatabase(Me)
    End Sub

    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If
        If Me.Open("Select * from " & Me.TableName & " Order by SiteId", True) = True Then
            Do While EOF = False
                UpdateCache()
                MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads only the cache and never loads it, so it returns 0 until Cache or FindCache has run.
    ''' Shifts are sorted by number, and the first duplicate of a number is kept. The
    ''' lowest-numbered matching shift wins when windows overlap: with shift 1 from 06:00 to 14:00
    ''' and shift 2 from 14:00 to 22:00, at 14:00 shift 1's range of 60000 to 140059 contains
    ''' 140000, so the result is 1. 0 also means no shift matched.
    ''' </summary>
    Public Shared Function GetShiftNo(ByVal lSiteId As Long, ByVal dtDateTime As DateTime) As Integer
        If m_Cache IsNot Nothing Then
            Dim oSites As New SortedDictionary(Of Integer, cRoomShiftNumbersRec), oSiteRec As cRoomShiftNumbersRec, oItem As cRoomShiftNumbersRec
            For Each oItem In m_Cache.Values
                If oItem.m_lSiteID = lSiteId AndAlso oSites.ContainsKey(oItem.m_iShiftNumber) = False Then oSites.Add(oItem.m_iShiftNumber, oItem)
            Next

            For Each oSiteRec In oSites.Values
                If oSiteRec.InTime(dtDateTime) = True Then Return oSiteRec.m_iShiftNumber
            Next
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Follows the same order as the charge-code version: the database delete runs first, then the
    ''' keys starting with "SiteId:" are gathered and removed.
    ''' </summary>
    Public Function DeleteAllForSiteID(ByVal lSiteID As Long) As Boolean
        Dim bReturn As Boolean, aKeys As ArrayList, szKey As String
        bReturn = Me.DeleteALL("SiteId=" & lSiteID)

        If bReturn = True AndAlso m_Cache IsNot Nothing Then
            aKeys = New ArrayList
            For Each szKey In m_Cache.Keys
                If szKey.StartsWith(lSiteID & ":") Then aKeys.Add(szKey)
            Next

            For Each szKey In aKeys
                RemoveCacheRec(szKey)
            Next
        End If

        DeleteAllForSiteID = bReturn
    End Function

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(szKey) = True Then m_Cache.Remove(szKey)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the site has no shift with that number. The first call loads the whole
    ''' table.
    ''' </summary>
    Public Function FindCache(ByVal lSiteId As Long, ByVal lShiftNo As Long) As cRoomShiftNumbersRec
        Dim oDBRec As cRoomShiftNumbersRec, szKey As String
        If m_Cache Is Nothing Then Cache()
        szKey = lSiteId & ":" & lShiftNo
        If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(szKey) = True Then
            oDBRec = m_Cache.Item(szKey)
        Else
            oDBRec = Nothing
        End If
        FindCache = oDBRec
    End Function

    ''' <summary>
    ''' Inserts or edits the row for this site and shift number. The times are stored as given and
    ''' are not normalised, which the five-character StartTime and EndTime columns must hold.
    ''' </summary>
    Public Sub UpdateShift(ByVal lSiteID As Long, ByVal lShiftNo As Long, ByVal szDesc As String, ByVal szStartTime As String, ByVal szEndTime As String)
        If Me.Open("Select * From " & Me.TableName & " Where SiteID=" & lSiteID & " AND ShiftNumber=" & lShiftNo, False) = True Then
            If EOF = True Then
                Me.AddNew()
                Me.Fields("SiteID") = lSiteID
                Me.Fields("ShiftNumber") = lShiftNo
            Else
                Me.Edit()
            End If
            Me.Fields("Description") = szDesc
            Me.Fields("StartTime") = szStartTime
            Me.Fields("EndTime") = szEndTime
            Me.Update()

        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Registers the same program option as the charge-code class, eRoomSiteIDS. The shared
    ''' metadata is built once, by the first instance.
    ''' </summary>
    Public Sub New()
        ' Setup program information, then fields
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            ' Setup the parent program and this program.
            AddProg(cProgramItems.enumProgramOptions.eRoomSiteIDS, "Room SiteID Det", "", 0, True, True, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If


        Me.TableName() = "RoomShiftNumbers"

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("SiteId", cFieldInfo.enumdbFieldType.Int, 0, 6, True, "")
            AddField("ShiftNumber", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.VarCharField, 0, 40, False, "")
            AddField("StartTime", cFieldInfo.enumdbFieldType.StringField, 0, 5, False, "")
            AddField("EndTime", cFieldInfo.enumdbFieldType.StringField, 0, 5, False, "")
        End If


        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim avIndex(0) As String
            avIndex(0) = "SiteId"
            ' This index is on SiteId alone, unlike the two-column index of the charge-code table.
            Me.AddIndex(1, avIndex, False)
        End If
    End Sub
End Class
