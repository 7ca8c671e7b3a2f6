' Maps the IRC table, which holds one row per terminal keyed by EcrNo, onto the cRecordset base.
' The first instance built fills three shared collections: the column list, the program entry and
' an EcrNo index. A shared Hashtable keyed by Integer EcrNo holds one cECRRec per terminal. Cache
' fills it by reading every row through Find and UpdateCache, and the lookup methods call Cache on
' first use. The write methods (SaveEcrRec, UpdateFromEcrRec, SetOnline, TakeOffLine, the delete
' methods) work on database rows, and only the delete methods also change the cache. The rest fill
' list views and combo boxes with EcrNo and Description pairs.
Option Explicit On

Imports CustomControl
Public Class cIRCFile
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance and filled only by the first constructor call; FieldInfo returns
    ''' this same collection from any instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Shared program registration, built once in the constructor and returned by ProgramInfo.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Shared index list, built once in the constructor and returned by IndexInfo.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection

#Region "Cache"
    'This hastable is used for caching the ircs and their related info
    'e.g. if locationnames are shown in a view for each ecr in the view 
    'the dbase will not be used to retieve the the locationname every time
    'the view is refreshed.
    Private Shared m_Cache As Hashtable = Nothing
#End Region

#Region "Synclocks"
    ''' <summary>
    ''' Shared lock object, so it serialises callers across all instances and threads; only
    ''' DecodePacket and ClearAllMasters take it.
    ''' </summary>
    Private Shared m_UpdLock As New Object
#End Region

#Region "Properties"

#Region "index info"
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
#End Region

#Region "program info"
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
#End Region

#Region "field info"
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
#End Region
#End Region

#Region "New"
    ' Constructor
    Public Sub New()
        ' Set before anything else because every SQL string built from TableName in this class
        ' depends on it.
        TableName = "IRC"

        ' The Nothing check means only the first instance registers the program entry; later
        ' instances reuse the shared collection.
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eTerminalNetwork, "Terminal Network", _
                    "frmIRC", 0, True, False, True, False, False, True, False, False, String.Empty, True, String.Empty)

        End If

        ' The column names added here are the names the other methods pass to Fields, StringValue,
        ' LongValue and IntValue; ID is the only KeyField column.
        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("EcrNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "TillNum")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("IPAddress", cFieldInfo.enumdbFieldType.StringField, 0, 15, False, "IPAddress")
            AddField("EcrOnline", cFieldInfo.enumdbFieldType.BitField, 0, 1, False)
            AddField("HostName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False)
            AddField("IsMaster", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IsMaster")
            AddField("Location", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "POSLocationNo")
            AddField("IsHandHeld", cFieldInfo.enumdbFieldType.BitField, 0, 1, False)
            AddField("VLanNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "VLanNo")
            AddField("LicenceNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LicenceNo")
            AddField("LastTrackStoredTime", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False)
            AddField("PosLinkVersion", cFieldInfo.enumdbFieldType.StringField, 0, 20, False, "CurrentVersion")
            AddField("Platform", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False)
            AddField("DeviceType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False)
            AddField("ReceiptPrinter", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False)
            AddField("PosMode", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False)
            AddField("DefaultKeyboardLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultKeyboardLevel")
            AddField("DefaultPriceLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultPriceLevel")
        AddField("SoftwareFrameWork", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
        End If

        ' A single index on EcrNo, the column that Find, FindCache2, SetOnline, SetFrameWork and
        ' the delete methods all filter on.
        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            Dim arrIndexFields() As String = {"EcrNo"}
            AddIndex(1, arrIndexFields, False)
        End If

    End Sub


#End Region

    ''' <summary>
    ''' Removes rows whose terminal number is zero or negative; UpdateCache and the list fillers
    ''' already skip such rows, so none of them are in the cache.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        DeleteALL("EcrNo < 1")
    End Sub

#Region "DeleteTerminal"
    ''' <summary>
    ''' Deletes with a direct DELETE statement; the cache entry is dropped only if Execute reports
    ''' success, so a failed delete leaves the cached terminal in place.
    ''' </summary>
    Public Function DeleteTerminal(ByVal iTerminalNO As Integer) As Boolean
        DeleteTerminal = Execute("DELETE FROM " & TableName & " WHERE EcrNo = " & iTerminalNO, True)
        If DeleteTerminal Then
            RemoveCacheRec(iTerminalNO)
        End If
    End Function

    ''' <summary>
    ''' Cache keys are boxed Integers, so the text key is turned back into an Integer with CInt
    ''' before the lookup; a string key would never match. Text that is not a number makes CInt
    ''' throw. An empty or Nothing key, or a cache not yet built, does nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 _
            AndAlso m_Cache IsNot Nothing Then
            Dim lKey As Integer
            lKey = CInt(szKey)
            If m_Cache.Contains(lKey) Then
                m_Cache.Remove(lKey)
            End If

        End If
    End Sub
#End Region

#Region "CacheKey"
    ''' <summary>
    ''' Returns the same EcrNo that UpdateCache uses as the Hashtable key for this row.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("EcrNo")
        End Get
    End Property
#End Region

#Region "removeterminal"
    ''' <summary>
    ''' Does the same job as DeleteTerminal but through DeleteALL with a WHERE condition; it returns
    ''' True and drops the cache entry only when DeleteALL succeeds.
    ''' </summary>
    Public Function RemoveTerminal(ByVal iEcrNo As Integer) As Boolean
        Dim _RemoveTill As Boolean = False

        If DeleteALL("EcrNo = " & iEcrNo) Then
            RemoveCacheRec(CStr(iEcrNo))
            _RemoveTill = True
        End If

        Return _RemoveTill
    End Function
#End Region

#Region "Updatecache"
    ''' <summary>
    ''' Adds or refreshes the cache entry for the current row. Rows with EcrNo of zero or less are
    ''' never cached. An existing entry is refreshed in place, so any caller still holding that
    ''' cECRRec from FindCache or GetCache sees the new values. A new entry is added to the table
    ''' first and then filled from this row by InitFromIRCDatabase.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objEcrRec As cECRRec = Nothing

        Dim iEcrNo As Integer = IntValue("EcrNo")
        If iEcrNo > 0 Then
            ' Creating the table here lets UpdateCache work even when Cache has not yet run.
            If m_Cache Is Nothing Then
                m_Cache = New Hashtable
            End If

            If m_Cache IsNot Nothing Then
                If m_Cache.ContainsKey(iEcrNo) Then
                    objEcrRec = CType(m_Cache.Item(iEcrNo), cECRRec)
                Else
                    objEcrRec = New cECRRec
                    m_Cache.Add(iEcrNo, objEcrRec)
                End If

                objEcrRec.InitFromIRCDatabase(Me)
            End If
        End If
    End Sub
#End Region

#Region "getcache"
    ''' <summary>
    ''' Returns a copy of the table made with Hashtable.Clone, which is shallow, so the cECRRec
    ''' values are the same objects the cache holds. With the flag set, only online records are
    ''' kept, and only the first one met for each IP address. Hashtable order is not defined, so
    ''' EcrNo does not decide which of two terminals sharing an IP is kept.
    ''' </summary>
    Public Function GetCache(ByVal bCheckForIPDuplicates As Boolean) As Hashtable
        If m_Cache Is Nothing Then
            ' Cache always leaves m_Cache created, so after this call the copy below is made even
            ' if the table is empty.
            Cache()
        End If

        Dim arr As Hashtable = Nothing
        If m_Cache IsNot Nothing Then
            arr = CType(m_Cache.Clone, Hashtable)

            ' we have had tillinfo records in the past from tills which have different ecrno's
            ' but which share the same IP address.  This is a "corrupt" "rogue" data scenario, but it
            ' may happen occasionally.  We need to make sure that if there is online activity, and we
            ' come across duplicating "rogue" data, that we make sure we are talking to the newest
            ' online till when sorting out the ecrno. Otherwise, we can end up with a message being
            ' delivered to a till which is offline, or een worse, send a file, whose handle we get 
            ' from an online till, to an offline till number which may not exist in anybodies FILLIST file.
            ' In this situation, the file handle will be "corrupted", and nobodies FILLIST file will locate
            ' it. We will have to call FIXFD corruptor with the IP address of the offending terminal and 
            ' delete the addfile queue items. If the rogue ips are not removed from the ircfiles then this 
            ' situation will happen every time the condition is subsequently met.

            If bCheckForIPDuplicates Then
                Dim objIPs As New ArrayList
                Dim arrNew As New Hashtable
                Dim de As DictionaryEntry
                Dim objRec As cECRRec
                Dim objEnum As IDictionaryEnumerator = CType(m_Cache.GetEnumerator(), IDictionaryEnumerator)
                While objEnum.MoveNext()
                    de = CType(objEnum.Current, DictionaryEntry)
                    objRec = CType(de.Value, cECRRec)
                    If objRec.OnLine Then
                        ' phew passed that test !
                        If Not objIPs.Contains(objRec.IPAddress) Then
                            ' not seen this IP yet so far. Add into final hashtable 
                            arrNew.Add(de.Key, de.Value)
                            objIPs.Add(objRec.IPAddress)
                        End If

                    End If
                End While
                ' If no record was online, arrNew is empty and the unfiltered copy, offline
                ' records included, is returned instead of an empty table.
                If arrNew.Count > 0 Then
                    arr = arrNew
                End If

            End If    ' checkipduplicates

        End If

        Return arr
    End Function
#End Region


#Region "getallircs"
    Public Function GetAllIRCCache(ByVal bCheckForIPDuplicates As Boolean) As Hashtable
        If m_Cache Is Nothing Then
            Cache()
        End If

        Dim arr As Hashtable = Nothing
        If m_Cache IsNot Nothing Then
            arr = CType(m_Cache.Clone, Hashtable)

            If bCheckForIPDuplicates Then
                Dim objIPs As New ArrayList
                Dim arrNew As New Hashtable
                Dim de As DictionaryEntry
                Dim objRec As cECRRec
                Dim objEnum As IDictionaryEnumerator = CType(m_Cache.GetEnumerator(), IDictionaryEnumerator)
                While objEnum.MoveNext()
                    de = CType(objEnum.Current, DictionaryEntry)
                    objRec = CType(de.Value, cECRRec)

                    If Not objIPs.Contains(objRec.IPAddress) Then
                        ' not seen this IP yet so far. Add into final hashtable 
                        arrNew.Add(de.Key, de.Value)
                        objIPs.Add(objRec.IPAddress)
                    End If
                End While
                If arrNew.Count > 0 Then
                    arr = arrNew
                End If

            End If    ' checkipduplicates

        End If

        Return arr
    End Function
    ''' <summary>
    ''' Always filters by IP and returns a SortedList keyed by the Integer EcrNo, so entries come
    ''' out in ascending terminal number. Which terminal wins for a shared IP still follows
    ''' Hashtable enumeration order, not EcrNo. The result is never Nothing; an empty cache gives an
    ''' empty list.
    ''' </summary>
    Public Function GetAllIRCCacheSorted() As SortedList
        If m_Cache Is Nothing Then
            Cache()
        End If

        Dim objIPs As New ArrayList
        Dim arr As Hashtable
        Dim arrNew As New SortedList
        Dim de As DictionaryEntry
        Dim objRec As cECRRec
        If m_Cache IsNot Nothing Then
            arr = CType(m_Cache.Clone, Hashtable)

            Dim objEnum As IDictionaryEnumerator = CType(m_Cache.GetEnumerator(), IDictionaryEnumerator)
            While objEnum.MoveNext()
                de = CType(objEnum.Current, DictionaryEntry)
                objRec = CType(de.Value, cECRRec)

                If Not objIPs.Contains(objRec.IPAddress) Then
                    ' not seen this IP yet so far. Add into list
                    If Not arrNew.ContainsKey(de.Key) Then
                        arrNew.Add(de.Key, de.Value)
                    End If
                    objIPs.Add(objRec.IPAddress)
                End If
            End While

        End If

        Return arrNew
    End Function
#End Region

#Region "Cache"
    ''' <summary>
    ''' Rebuilds the shared cache from the database. An existing table is cleared rather than
    ''' replaced, so the m_Cache reference stays the same.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        ' An EcrNo of -1 makes Find select every row read-only, in EcrNo order; each row passes
        ' through UpdateCache, which skips terminal numbers below 1.
        If Find(-1, True) Then
            Do While Not EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        ' Runs on this instance's own recordset and closes it, so no row is current on this object
        ' after Cache returns.
        Close()

    End Sub

#End Region

#Region "FindCache"
    ''' <summary>
    ''' Looks only in the cache, keyed by EcrNo as an Integer; a terminal added to the table after
    ''' the cache was filled returns Nothing here, while FindCache2 would go to the database for it.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Integer) As cECRRec
        If m_Cache Is Nothing Then
            Cache()
        End If

        Dim objEcr As cECRRec
        If m_Cache.ContainsKey(lOffset) Then
            objEcr = CType(m_Cache.Item(lOffset), cECRRec)
        Else
            objEcr = Nothing
        End If

        Return objEcr
    End Function
    ''' <summary>
    ''' The early exit means the database write only happens when the in-memory record goes from
    ''' offline to online. The flag is set in memory first, then the row is updated through a
    ''' separate cIRCFile, so this instance's recordset is not touched. If no row exists, the
    ''' in-memory record still ends up online.
    ''' </summary>
    Public Sub SetOnline(ByRef objEcrRec As cECRRec)
        If objEcrRec Is Nothing OrElse objEcrRec.OnLine = True Then ' already set online do nothing
            Exit Sub
        End If

        objEcrRec.OnLine = True

        Dim objRec As New cIRCFile
        ' The second argument to Open is the read-only flag, as Find shows, so False opens the row
        ' for editing.
        If objRec.Open("Select * From IRC Where EcrNo = " & objEcrRec.EcrNo, False) Then
            If Not objRec.EOF Then
                objRec.Edit()
                objRec.Fields("EcrOnline") = objEcrRec.OnLine
                objRec.Update()
            End If
        End If
        ' Close runs whether or not Open succeeded.
        objRec.Close()
        ' if we set the framework to "gradual" sometimes the DB update is so slow that it doesn't update the SoftwareFramework
        ' so just in case it doesn't load before closing the ircfile connection here, we must call setFramework again refreshing it from the database.
        If objEcrRec.SoftwareFrameWork = cECRRec.SoftwareFrameWorkTypes.eGradual Then SetFrameWork(objEcrRec)
    End Sub
    ''' <summary>
    ''' Copies objEcrRec.SoftwareFrameWork into the row's SoftwareFrameWork column through its own
    ''' cIRCFile; nothing is read back into objEcrRec. A missing row means nothing is written.
    ''' </summary>
    Public Sub SetFrameWork(ByRef objEcrRec As cECRRec)
        If objEcrRec Is Nothing Then
            Exit Sub
        End If


        Dim objRec As New cIRCFile
        If objRec.Open("Select * From IRC Where EcrNo = " & objEcrRec.EcrNo, False) Then
            If Not objRec.EOF Then
                objRec.Edit()
                objRec.Fields("SoftwareFrameWork") = objEcrRec.SoftwareFrameWork
                objRec.Update()
            End If
        End If
        objRec.Close()

    End Sub

#End Region

#Region "findcache2"
    ''' <summary>
    ''' On a cache miss, the single row is read read-only through a fresh cIRCFile, and its
    ''' UpdateCache adds it to the shared cache, since m_Cache is Shared across instances. The key
    ''' is then checked again. A terminal missing from the table, or numbered below 1, gives Nothing
    ''' and is looked up in the database again on every call.
    ''' </summary>
    Public Function FindCache2(ByVal iTerminalNo As Integer) As cECRRec
        If m_Cache Is Nothing Then
            Cache()
        End If

        Dim objEcr As cECRRec

        If Not m_Cache.ContainsKey(iTerminalNo) Then
            Dim objLookup As New cIRCFile
            If objLookup.Open("Select * From IRC Where EcrNo = " & iTerminalNo, True) Then
                If Not objLookup.EOF Then
                    objLookup.UpdateCache()
                End If
            End If
            objLookup.Close()
        End If

        If m_Cache.ContainsKey(iTerminalNo) Then
            objEcr = CType(m_Cache.Item(iTerminalNo), cECRRec)
        Else
            objEcr = Nothing
        End If

        Return objEcr
    End Function
#End Region

#Region "find"
    ''' <summary>
    ''' Example: Find(5, False) opens "Select * From IRC WHERE EcrNo=5 ORDER BY EcrNo" for editing.
    ''' Find(-1, True) opens every row read-only. The Open result is ignored, and the return value
    ''' is True only when at least one row is current.
    ''' </summary>
    Public Function Find(ByVal lEcrNo As Integer, _
                         ByVal bReadOnly As Boolean) As Boolean

        Dim szSql As String = "Select * From IRC"
        Dim bFirst As Boolean = True

        If lEcrNo > 0 Then
            If bFirst Then
                szSql &= " WHERE "
                bFirst = False
            End If
            szSql &= "EcrNo=" & lEcrNo
        End If

        Me.Open(szSql & " ORDER BY EcrNo", bReadOnly)

        Return Not EOF
    End Function
#End Region

#Region "FindTerminal"
    'this function is used during tapeload when we need to find an ECR record
    'do not perform if the ecrno is that of the current terminal. In this case
    'simply return that terminal record .
    Public Shared Function FindTerminal(ByVal iEcrNo As Integer, _
                                        ByVal objThisEcr As cECRRec) As cECRRec
        ' Shared, and it never touches the cache: it returns a fresh cECRRec built from the row.
        ' When the number is this terminal's own, the passed record is marked online and returned
        ' without a query. It returns Nothing for numbers below 1 or a missing row.
        If iEcrNo < 1 Then
            Return Nothing
        End If

        If objThisEcr IsNot Nothing Then
            If iEcrNo = objThisEcr.EcrNo Then
                objThisEcr.OnLine = True
                Return objThisEcr
            End If
        End If

        Dim objEcrRec As cECRRec = Nothing
        Dim objLookup As New cIRCFile

        If objLookup.Open("Select * From IRC Where EcrNo = " & iEcrNo, True) Then
            If Not objLookup.EOF Then
                ' objEcrRec is still Nothing here, so InitEcrRec, taking it ByRef, creates the
                ' record it fills.
                objLookup.InitEcrRec(objEcrRec)
            End If
        End If
        objLookup.Close()
        Return objEcrRec
    End Function

    ''' <summary>
    ''' A location of -1 means "this terminal's location" when objThisEcr is given; without
    ''' objThisEcr it stays -1 and no location filter is applied. Example: lEcrNo=0, lLocation=-1,
    ''' this terminal at location 2 gives "WHERE Location=2". lEcrNo=4 with location 2 gives "WHERE
    ''' EcrNo=4 AND Location=2".
    ''' </summary>
    Public Function FindWithLocation(ByVal lEcrNo As Integer, _
                                    ByVal lLocation As Long, _
                                    ByVal bReadOnly As Boolean, _
                                    ByVal objThisEcr As cECRRec) As Boolean

        If Not objThisEcr Is Nothing Then
            If lLocation = -1 Then lLocation = objThisEcr.EcrLocation
        End If

        Dim szSql As String = "Select * From IRC"
        Dim bFirst As Boolean = True

        If lEcrNo > 0 Then
            If bFirst Then
                szSql &= " WHERE "
                bFirst = False
            End If
            szSql &= "EcrNo=" & lEcrNo
        End If

        If lLocation > 0 Then
            If bFirst Then
                szSql &= " WHERE "
                bFirst = False
            Else
                szSql &= " AND "
            End If
            szSql &= "Location=" & lLocation
        End If

        Me.Open(szSql & " ORDER BY EcrNo", bReadOnly)

        Return Not EOF
    End Function
#End Region

#Region "findonlineecrs"
    ''' <summary>
    ''' The online filter is always present, so the EcrNo condition is joined with AND; zero or less
    ''' lists every online terminal.
    ''' </summary>
    Public Function FindOnlineEcrs(ByVal lEcrNo As Integer, _
                                         ByVal bReadOnly As Boolean) As Boolean
        Dim szSql As String = "Select * From IRC WHERE EcrOnline=1"
        If lEcrNo > 0 Then
            szSql &= " AND EcrNo=" & lEcrNo
        End If

        Me.Open(szSql & " ORDER BY EcrNo", bReadOnly)

        Return Not EOF
    End Function
#End Region

#Region "FindOnlineEcrsByLocation"
    ''' <summary>
    ''' Unlike FindWithLocation, location 0 is used as a filter here; only -1 or below means every
    ''' location.
    ''' </summary>
    Public Function FindOnlineEcrsByLocation(ByVal bReadOnly As Boolean, _
                                 ByVal lLocation As Long) As Boolean

        Dim szSql As String = "Select * From IRC WHERE EcrOnline=1"
        If lLocation > -1 Then
            szSql &= " AND Location=" & lLocation
        End If

        Me.Open(szSql & " ORDER BY EcrNo", bReadOnly)

        Return Not EOF
    End Function
#End Region

#Region "TakeOffLine"
    ''' <summary>
    ''' Shared. The in-memory flag is cleared before the UPDATE, so the record stays offline in
    ''' memory even when Execute fails; the cache is not refreshed. Returns False for a Nothing
    ''' record.
    ''' </summary>
    Public Shared Function TakeOffLine(ByRef objEcrRec As cECRRec) As Boolean
        If objEcrRec IsNot Nothing Then
            objEcrRec.OnLine = False
            Dim objCmd As New cIRCFile
            TakeOffLine = objCmd.Execute("UPDATE " & objCmd.TableName & " Set EcrOnLine=0 Where EcrNo=" & objEcrRec.EcrNo, True)
        Else
            TakeOffLine = False
        End If
    End Function

#End Region

#Region "updatefromycrrec"
    ''' <summary>
    ''' Writes to whatever row this instance is positioned on, so the caller must first open the
    ''' target row for editing, for example with Find(EcrNo, False). At EOF a new row is inserted
    ''' instead. Returns False for Nothing, otherwise the Update result; the cache is not changed.
    ''' </summary>
    Public Function UpdateFromEcrRec(ByRef objEcrRec As cECRRec) As Boolean
        UpdateFromEcrRec = False
        If objEcrRec Is Nothing Then
            Exit Function
        End If

        If Not EOF Then
            Edit()
        Else
            AddNew()
        End If

        Fields("EcrNo") = objEcrRec.EcrNo
        Fields("Description") = objEcrRec.Description
        Fields("IPAddress") = objEcrRec.IPAddress
        Fields("EcrOnLine") = objEcrRec.OnLine
        Fields("HostName") = objEcrRec.HostName
        Fields("IsMaster") = objEcrRec.IsMaster

        Fields("Location") = objEcrRec.EcrLocation
        Fields("PlatForm") = objEcrRec.Platform
        Fields("DeviceType") = objEcrRec.DeviceType
        Fields("LicenceNo") = objEcrRec.LicenceNo
        Fields("VLanNo") = objEcrRec.VLan
        Fields("LastTrackStoredTime") = objEcrRec.LastTableStoredTime
        Fields("PosLinkVersion") = objEcrRec.PosLinkVersion

        Fields("ReceiptPrinter") = objEcrRec.ReceiptPrinter
        Fields("PosMode") = objEcrRec.PosMode

        Fields("DefaultKeyboardLevel") = objEcrRec.DefaultKeyboardLevel
        Fields("DefaultPriceLevel") = objEcrRec.DefaultPriceLevel
        Fields("SoftwareFrameWork") = objEcrRec.SoftwareFrameWork

        Return Update()
    End Function
#End Region

#Region "InitEcrRec"
    ''' <summary>
    ''' Fills the record from the current row only when a row is current. Because the parameter is
    ''' ByRef, a Nothing argument comes back as a new cECRRec; at EOF the argument is left
    ''' untouched, so Nothing stays Nothing.
    ''' </summary>
    Public Sub InitEcrRec(ByRef objEcrRec As cECRRec)
        If Not EOF Then
            If objEcrRec Is Nothing Then
                objEcrRec = New cECRRec
            End If
            objEcrRec.EcrNo = Fields("EcrNo")
            objEcrRec.Description = StringValue("Description")
            objEcrRec.IPAddress = Fields("IPAddress")
            objEcrRec.OnLine = Fields("EcrOnLine")
            objEcrRec.HostName = Fields("HostName")
            objEcrRec.IsMaster = Fields("IsMaster")

            objEcrRec.EcrLocation = Fields("Location")

            objEcrRec.Platform = Fields("Platform")
            objEcrRec.DeviceType = Fields("DeviceType")
            objEcrRec.LicenceNo = LongValue("LicenceNo")
            objEcrRec.VLan = LongValue("VLanNo")
            objEcrRec.LastTableStoredTime = DateValue("LastTrackStoredTime")
            objEcrRec.PosLinkVersion = StringValue("PosLinkVersion")

            objEcrRec.ReceiptPrinter = LongValue("ReceiptPrinter")
            objEcrRec.PosMode = LongValue("PosMode")

            objEcrRec.DefaultKeyboardLevel = LongValue("DefaultKeyboardLevel")
            objEcrRec.DefaultPriceLevel = LongValue("DefaultPriceLevel")
            objEcrRec.SoftwareFrameWork = IntValue("SoftwareFrameWork")

        End If
    End Sub
#End Region

#Region "INITPROGRAMVIEW"
    ''' <summary>
    ''' The MakeFilter result sits between the table name and ORDER BY, so it has to be either empty
    ''' or a complete clause at that point. Rows with EcrNo of zero or less are skipped. Each item
    ''' carries EcrNo as ItemData, so a selection maps back to a terminal number.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, _
                                         ByVal lProgNo As cProgramItems.enumProgramOptions, _
                                         ByVal szFilterField As String, _
                                         ByVal szFilter As String, _
                                         ByVal szAppPath As String)
        objView.ClearItems()
        Dim szFilterSql As String = MakeFilter(szFilterField, szFilter)


        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szOrderBy As String = "EcrNo"

        Dim szSql As String = "SELECT EcrNo,Description FROM " & TableName & szFilterSql & " ORDER BY " & szOrderBy
        If Open(szSql, True) Then
            Do While Not EOF
                If Fields(szOrderBy) > 0 Then


                    objItem = New CustomControl.RoundedListview.RoundedListViewItem

                    objItem.Item(1, 1) = Fields(szOrderBy)
                    objItem.Item(2, 1) = StringValue("Description")

                    objItem.ItemData = Fields(szOrderBy)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub
#End Region

#Region "InitListView"
    ''' <summary>
    ''' Clears the view and lists every terminal numbered above zero, except the one equal to
    ''' bExcludeEcr (a terminal number, despite its prefix). Passing 0 excludes nothing extra. It
    ''' always returns True, even when Open fails.
    ''' </summary>
    Public Function InitListView(ByVal objView As ListBoxEx, _
                                 ByVal bExcludeEcr As Long) As Boolean

        objView.Items.Clear()
        Dim objItem As ListBoxEx.ListBoxExItem

        If Open("SELECT EcrNo,Description FROM IRC ORDER BY EcrNo", True) Then
            Do While Not EOF
                If Fields("EcrNo") > 0 Then
                    If bExcludeEcr <> Fields("EcrNo") Then
                        objItem = New ListBoxEx.ListBoxExItem

                        objItem.Item(1, 1) = Fields("EcrNo")
                        objItem.Item(2, 1) = StringValue("Description")

                        objItem.ItemData = Fields("EcrNo")
                        objView.Items.Add(objItem)
                    End If
                End If
                MoveNext()
            Loop
            Close()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Does not clear the view before adding, so rows are appended to whatever items it already
    ''' holds. The optional online-only filter is the only WHERE clause. Close runs even when Open
    ''' fails, and the result is always True.
    ''' </summary>
    Public Function InitListView(ByVal objView As RoundedListview, _
                                 ByVal bExcludeEcr As Long, _
                                 ByVal bOnlineTillsOnly As Boolean) As Boolean
        Dim szSQL As String = "SELECT EcrNo,Description FROM IRC"
        If bOnlineTillsOnly Then
            szSQL &= " WHERE EcrOnline=1"
        End If
        szSQL &= " ORDER BY EcrNo"

        Dim objItem As RoundedListview.RoundedListViewItem

        If Open(szSQL, True) Then
            Do While Not EOF
                If Fields("EcrNo") > 0 Then
                    If bExcludeEcr <> Fields("EcrNo") Then
                        objItem = New RoundedListview.RoundedListViewItem
                        objItem.Item(1, 1) = Fields("EcrNo")
                        objItem.Item(2, 1) = StringValue("Description")
                        objItem.ItemData = Fields("EcrNo")
                        objView.AddItem(objItem)
                    End If
                End If
                MoveNext()
            Loop
        End If
        Close()

        Return True
    End Function

#End Region

#Region "SaveEcrRec"
    ''' <summary>
    ''' Inserts or updates the row for objRec.EcrNo, trying up to five times. Each attempt finds the
    ''' row again, fills every column, writes only when DataHasChanged, and closes. A failed attempt
    ''' sleeps 300 ms, so five failures take about 1.5 seconds. EcrNo of zero or less writes nothing
    ''' and returns False. The cache is not updated.
    ''' </summary>
    Public Function SaveEcrRec(ByVal objRec As cECRRec, _
                               ByVal bSetOnline As Boolean) As Boolean
        Dim bSavedRec As Boolean = False

        If objRec Is Nothing Then
            Return False
        End If

        If objRec.EcrNo > 0 Then

            Dim iAttempt As Integer = 1
            Do
                If Find(objRec.EcrNo, False) Then
                    Edit()
                Else
                    AddNew()
                    ' EcrNo is set right after AddNew and set again below; both branches reach the
                    ' same column assignments.
                    Fields("EcrNo") = objRec.EcrNo
                End If

                ' Setting the flag before the copy makes the EcrOnline column receive True.
                If bSetOnline Then
                    objRec.OnLine = True
                End If

                ' we dont update ecrname here
                Fields("EcrNo") = objRec.EcrNo
                Fields("Description") = objRec.Description
                Fields("IPAddress") = objRec.IPAddress
                Fields("HostName") = objRec.HostName
                Fields("EcrOnline") = objRec.OnLine
                Fields("IsMaster") = objRec.IsMaster

                Fields("Location") = objRec.EcrLocation
                Fields("PlatForm") = objRec.Platform
                Fields("DeviceType") = objRec.DeviceType
                Fields("VLanNo") = objRec.VLan
                Fields("LicenceNo") = objRec.LicenceNo
                Fields("LastTrackStoredTime") = objRec.LastTableStoredTime
                Fields("PosLinkVersion") = objRec.PosLinkVersion

                Fields("ReceiptPrinter") = objRec.ReceiptPrinter
                Fields("PosMode") = objRec.PosMode

                Fields("DefaultKeyboardLevel") = objRec.DefaultKeyboardLevel
                Fields("DefaultPriceLevel") = objRec.DefaultPriceLevel
                Fields("SoftwareFrameWork") = objRec.SoftwareFrameWork

                ' An unchanged row counts as saved without calling Update, which ends the retry
                ' loop at once.
                If DataHasChanged Then
                    bSavedRec = Update()
                Else
                    bSavedRec = True
                End If

                ' Closed on every attempt, so this instance has no open recordset when the method
                ' returns.
                Close()
                If bSavedRec Then
                    Exit Do
                Else
                    System.Threading.Thread.Sleep(300)
                End If

                iAttempt += 1
            Loop While iAttempt <= 5


        End If

        Return bSavedRec
    End Function

#End Region

#Region "DecodePacket"
    ''' <summary>
    ''' Decodes a received packet into a new cECRRec and saves it marked online. The shared lock
    ''' saves packets one at a time across threads, so a save stuck in its retries holds up other
    ''' packets for up to about 1.5 seconds. Any exception from decoding or saving gives False. The
    ''' cache is not refreshed here.
    ''' </summary>
    Public Function DecodePacket(ByVal arrdata() As String) As Boolean
        Dim bAns As Boolean = False

        SyncLock m_UpdLock

            Try

                Dim objRec As New cECRRec
                objRec.DecodePacket(arrdata)
                bAns = SaveEcrRec(objRec, True)
            Catch ex As Exception
                ' do nothing here
            End Try

        End SyncLock

        Return bAns
    End Function
#End Region

#Region "ClearAllMasters"
    ''' <summary>
    ''' One UPDATE clears IsMaster on every row, under the same lock as DecodePacket. Cached cECRRec
    ''' objects keep their IsMaster values until the cache is rebuilt.
    ''' </summary>
    Public Function ClearAllMasters() As Boolean
        Dim bAns As Boolean = False

        SyncLock m_UpdLock

            Try

                bAns = Execute("UPDATE " & TableName & " SET IsMaster=0", True)
            Catch ex As Exception
                ' do nothing here
            End Try

        End SyncLock

        Return bAns

    End Function
#End Region

#Region "InitCombo"
    ''' <summary>
    ''' Column 1 is sized to fit the text "999", and column 2 is 400 wide. szNoneText must not be
    ''' Nothing, because its Length is read. When it is non-empty, a first entry with ItemData 0
    ''' stands for no terminal. lDontShowEcr hides one terminal from the query rows, but the
    ''' EnsureEcrIsThere terminal is still appended at the end, outside EcrNo order, if it is not
    ''' already listed and its number is above 0.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx2, _
                         ByVal szNoneText As String, _
                         ByVal lDontShowEcr As Long, _
                         ByVal EnsureEcrIsThere As cECRRec)

        objCombo.AddCol(1, CInt(objCombo.GetCharWidth("999", -1, System.Drawing.FontStyle.Regular)))
        objCombo.AddCol(2, 400)

        objCombo.BeginUpdate()

        objCombo.Items.Clear()

        Dim objItem As CustomControl.ComboBoxExItem
        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objItem.ItemData2 = 0
            objCombo.Items.Add(objItem)
        End If
        If Me.Open("Select EcrNo,Description From " & TableName & " ORDER BY EcrNo", True) Then
            Do While Not EOF
                If Fields("EcrNo") > 0 AndAlso lDontShowEcr <> Fields("EcrNo") Then
                    objItem = New CustomControl.ComboBoxExItem
                    objItem(1) = Fields("EcrNo")
                    objItem(2) = StringValue("Description")
                    objItem.ItemData = Fields("EcrNo")
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Me.Close()
        If EnsureEcrIsThere IsNot Nothing Then
            Dim iIndex As Integer
            Dim bFound As Boolean = False
            For iIndex = 0 To objCombo.Items.Count - 1
                ' Matching is by ItemData, so an EnsureEcrIsThere numbered 0 matches the "none"
                ' entry and is never appended.
                If CType(objCombo.Items(iIndex), CustomControl.ComboBoxExItem).ItemData = EnsureEcrIsThere.EcrNo Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound AndAlso EnsureEcrIsThere.EcrNo > 0 Then
                'Add this one
                objItem = New CustomControl.ComboBoxExItem
                objItem(1) = EnsureEcrIsThere.EcrNo
                objItem(2) = EnsureEcrIsThere.Description
                objItem.ItemData = EnsureEcrIsThere.EcrNo
                objCombo.Items.Add(objItem)
            End If
        End If

        objCombo.EndUpdate()

    End Sub
    ''' <summary>
    ''' Same logic as the ComboBoxEx2 overload, for the ComboBoxEx type; a change to one should be
    ''' copied to the other.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, _
                     ByVal szNoneText As String, _
                     ByVal lDontShowEcr As Long, _
                     ByVal EnsureEcrIsThere As cECRRec)

        objCombo.AddCol(1, CInt(objCombo.GetCharWidth("999", -1, System.Drawing.FontStyle.Regular)))
        objCombo.AddCol(2, 400)

        objCombo.BeginUpdate()

        objCombo.Items.Clear()

        Dim objItem As CustomControl.ComboBoxExItem
        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objItem.ItemData2 = 0
            objCombo.Items.Add(objItem)
        End If
        If Me.Open("Select EcrNo,Description From " & TableName & " ORDER BY EcrNo", True) Then
            Do While Not EOF
                If Fields("EcrNo") > 0 AndAlso lDontShowEcr <> Fields("EcrNo") Then
                    objItem = New CustomControl.ComboBoxExItem
                    objItem(1) = Fields("EcrNo")
                    objItem(2) = StringValue("Description")
                    objItem.ItemData = Fields("EcrNo")
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Me.Close()
        If EnsureEcrIsThere IsNot Nothing Then
            Dim iIndex As Integer
            Dim bFound As Boolean = False
            For iIndex = 0 To objCombo.Items.Count - 1
                If CType(objCombo.Items(iIndex), CustomControl.ComboBoxExItem).ItemData = EnsureEcrIsThere.EcrNo Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound AndAlso EnsureEcrIsThere.EcrNo > 0 Then
                'Add this one
                objItem = New CustomControl.ComboBoxExItem
                objItem(1) = EnsureEcrIsThere.EcrNo
                objItem(2) = EnsureEcrIsThere.Description
                objItem.ItemData = EnsureEcrIsThere.EcrNo
                objCombo.Items.Add(objItem)
            End If
        End If

        objCombo.EndUpdate()

    End Sub

    ''' <summary>
    ''' Lists every terminal numbered above zero, with no "none" entry and no exclusion, using a
    ''' wider description column. The entry for objThisEcr gets " (This Terminal)" appended to its
    ''' description.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, _
                         ByVal objThisEcr As cECRRec)
        objCombo.AddCol(1, CInt(objCombo.GetCharWidth("999", -1, System.Drawing.FontStyle.Regular)))
        objCombo.AddCol(2, 800)

        objCombo.BeginUpdate()

        objCombo.Items.Clear()

        Dim objItem As CustomControl.ComboBoxExItem
        Dim szName As String = String.Empty
        If Me.Open("Select EcrNo,Description From " & TableName & " ORDER BY EcrNo", True) Then
            Do While Not EOF
                If Fields("EcrNo") > 0 Then
                    szName = StringValue("Description")
                    If objThisEcr IsNot Nothing AndAlso objThisEcr.EcrNo = Fields("EcrNo") Then
                        szName &= " (This Terminal)"
                    End If
                    objItem = New CustomControl.ComboBoxExItem
                    objItem(1) = Fields("EcrNo")
                    objItem(2) = szName
                    objItem.ItemData = Fields("EcrNo")
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Me.Close()
        objCombo.EndUpdate()
    End Sub
#End Region

End Class
