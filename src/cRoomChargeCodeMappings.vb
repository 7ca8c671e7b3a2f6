''' <summary>
''' Stores, caches and resolves mappings from a PoS item or media charge code to a mapped charge
''' code for a room site, optionally narrowed by seating area and shift. All rows live in one shared
''' Hashtable keyed SiteId:CodeType:PoSChargeCode:SeatingArea:ShiftNumber. Cache loads it whole on
''' the first FindCache, and UpdateCache, DeleteItem and DeleteAllForSiteID keep it in step.
''' GetMapping resolves a code by trying keys from most to least specific. GetMappings reads one
''' site's rows into a code, seating area and shift tree for display, and Upgrade seeds site-level
''' mappings from reason codes when the table is new or empty.
''' </summary>
Public Class cRoomChargeCodeMappings
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Shared by all instances and Nothing until Cache or UpdateCache first runs; each value is a
    ''' cRoomChargeCodeMappingsRec keyed in the CacheKey format.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' These numbers are what the CodeType column stores and what appears in cache keys. They are
    ''' also cast by number to cRoomSiteChargeCodes.enumCodeType, so the two enums need matching
    ''' values.
    ''' </summary>
    Public Enum enumCodeType
        eItem = 0
        eMedia = 1
    End Enum

    Public Overrides ReadOnly Property IndexInfo As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Built from the current row, so it only means something while the recordset sits on a record.
    ''' For site 3, media type, PoS code 12, area 0 and shift 0 it gives 3:1:12:0:0, the same string
    ''' that FindCache and DeleteItem build from their arguments.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey As String
        Get
            Return CStr(LongValue("SiteId")) & ":" & CStr(LongValue("CodeType")) & ":" & CStr(LongValue("PoSChargeCode")) & ":" & CStr(LongValue("SeatingArea")) & ":" & CStr(LongValue("ShiftNumber"))
        End Get
    End Property

    ''' <summary>
    ''' An existing cache entry for the key is refreshed in place rather than replaced, so any
    ''' caller already holding that record object sees the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szKey As String = Me.CacheKey

        Dim objNewRec As cRoomChargeCodeMappingsRec

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If m_Cache.ContainsKey(szKey) Then
            objNewRec = CType(m_Cache.Item(szKey), cRoomChargeCodeMappingsRec)
        Else
            objNewRec = New cRoomChargeCodeMappingsRec
            m_Cache.Add(szKey, objNewRec)
        End If
        objNewRec.InitFromDatabase(Me)
    End Sub

    ''' <summary>
    ''' Empties the shared cache and reloads it from every row of the table, so a call on any
    ''' instance rebuilds it for all of them. If the Open fails, the cache is left empty but no
    ''' longer Nothing, so FindCache does not retry the load.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Me.Open("Select * from " & Me.TableName & " Order by SiteId", True) Then
            While Me.EOF = False
                UpdateCache()
                Me.MoveNext()
            End While
        End If

        Me.Close()
    End Sub

    Public Function DeleteAllForSiteID(ByVal lSiteID As Long) As Boolean

        ' Cache entries for the site are removed only after the database delete succeeds; a failed
        ' delete leaves the cache as it was.
        Dim bResult As Boolean = DeleteALL("SiteId=" & lSiteID)

        ' -------------------------------------------
        ' Clear down the cache
        ' -------------------------------------------
        If bResult Then
            If Not m_Cache Is Nothing Then
                ' Matching keys are gathered first and removed afterwards, because removing from a
                ' Hashtable while enumerating its Keys throws. The trailing colon in the prefix
                ' stops site 1 from matching site 12, whose keys begin 12:.
                Dim objDeleteKeys As New ArrayList
                For Each lKey As String In m_Cache.Keys
                    If lKey.StartsWith(CStr(lSiteID) & ":") Then
                        objDeleteKeys.Add(lKey)
                    End If
                Next

                For Each vKey As Object In objDeleteKeys
                    RemoveCacheRec(CStr(vKey))
                Next
            End If
        End If
        Return bResult
    End Function


    Public Overrides Sub RemoveCacheRec(szKey As String)
        If Not szKey Is Nothing Then
            If szKey.Length > 0 Then
                If Not m_Cache Is Nothing Then
                    If m_Cache.ContainsKey(szKey) Then
                        m_Cache.Remove(szKey)
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the trimmed mapped code only when three things hold: a row exists for this exact
    ''' five-part key, its mapped code is not empty, and cRoomSiteChargeCodes holds that code for
    ''' the same site and type. Otherwise it returns an empty string, so a mapping pointing at an
    ''' unknown site charge code counts as no mapping.
    ''' </summary>
    Private Shared Function GetChargeCode(lSiteId As Long, eCodeType As enumCodeType, lPosChargeCode As Long, lSeatingArea As Long, lShiftNo As Long) As String
        Dim objChargeCode As cRoomChargeCodeMappingsRec = (New cRoomChargeCodeMappings).FindCache(lSiteId, eCodeType, lPosChargeCode, lSeatingArea, lShiftNo)
        Dim szChargeCode As String

        If objChargeCode IsNot Nothing AndAlso objChargeCode.MappedChargeCode.Length > 0 AndAlso (New cRoomSiteChargeCodes).FindCache(lSiteId, CType(eCodeType, cRoomSiteChargeCodes.enumCodeType), objChargeCode.MappedChargeCode) IsNot Nothing Then
            szChargeCode = Trim(objChargeCode.MappedChargeCode)
        Else
            szChargeCode = ""
        End If

        Return szChargeCode

    End Function

    ''' <summary>
    ''' Stops at the first valid mapping, trying the code with area and shift, then with area only,
    ''' then alone, and then code 0 in the same three ways, code 0 acting as the site-wide default.
    ''' For site 2, item code 15, area 4 and shift 3, the keys are 2:0:15:4:3, 2:0:15:4:0,
    ''' 2:0:15:0:0, 2:0:0:4:3, 2:0:0:4:0 and 2:0:0:0:0. If none yields a code, the result is empty.
    ''' </summary>
    Public Shared Function GetMapping(lSiteId As Long, eCodeType As enumCodeType, lPosChargeCode As Long, lSeatingArea As Long, lShiftNo As Long) As String
        Dim szMapping As String = ""

        ' --------------------------------------------------
        ' first off look for the pos charge code itself
        ' --------------------------------------------------
        szMapping = GetChargeCode(lSiteId, eCodeType, lPosChargeCode, lSeatingArea, lShiftNo)

        If szMapping.Length = 0 Then
            szMapping = GetChargeCode(lSiteId, eCodeType, lPosChargeCode, lSeatingArea, 0)
            If szMapping.Length = 0 Then
                szMapping = GetChargeCode(lSiteId, eCodeType, lPosChargeCode, 0, 0)
                If szMapping.Length = 0 Then
                    For X As Integer = 1 To 3
                        Select Case X
                            Case 1
                                szMapping = GetChargeCode(lSiteId, eCodeType, 0, lSeatingArea, lShiftNo)
                            Case 2
                                szMapping = GetChargeCode(lSiteId, eCodeType, 0, lSeatingArea, 0)
                            Case 3
                                szMapping = GetChargeCode(lSiteId, eCodeType, 0, 0, 0)
                        End Select
                        If szMapping.Length > 0 Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        Return Trim(szMapping)
    End Function

    ''' <summary>
    ''' Seeding runs only against an empty table, so mappings already present after a restore are
    ''' kept.
    ''' </summary>
    Public Overrides Sub OnAfterRestore(szAppPath As String)
        ' -------------------------------------
        ' If our table has records then nowt to do
        ' -------------------------------------
        If Count("*") = 0 Then
            Upgrade()
        End If
    End Sub

    Public Sub Upgrade()
        ' ---------------------------------------------
        ' create a mapping but DON'T map to a blank value
        ' ---------------------------------------------

        Dim objReasonCodes As New cReasonCodes
        ' Each site number from the reason codes gets one row with area 0 and shift 0 for every
        ' enabled room charge code and every enabled media room charge code. The mapped value is
        ' the code's ItemData when set, otherwise the code number as text, so code 7 with no
        ' ItemData maps to "7". Nothing is written when no sites are defined.
        Dim arrOrigSites As SortedList = objReasonCodes.GetCacheArray(cReasonCodes.eReasonCodes.eRoomSiteIDS)
        If arrOrigSites IsNot Nothing AndAlso arrOrigSites.Count > 0 Then
            Dim arrCodes As SortedList = objReasonCodes.GetCacheArray(cReasonCodes.eReasonCodes.eRoomChargeCodes)
            Dim arrMediaCodes As SortedList = objReasonCodes.GetCacheArray(cReasonCodes.eReasonCodes.eMediaRoomChargeCodes)
            Dim objRec As cReasonCodesRec
            Dim objSite As cReasonCodesRec
            For Each objSite In arrOrigSites.Values
                If Not arrCodes Is Nothing Then
                    For Each objRec In arrCodes.Values
                        If Not objRec.m_bDisabled Then
                            If objRec.ItemData.Length > 0 Then
                                UpdateItem(objSite.m_lCodeNo, enumCodeType.eItem, objRec.m_lCodeNo, 0, 0, objRec.ItemData)
                            Else
                                UpdateItem(objSite.m_lCodeNo, enumCodeType.eItem, objRec.m_lCodeNo, 0, 0, CStr(objRec.m_lCodeNo))
                            End If
                        End If
                    Next
                End If
                If Not arrMediaCodes Is Nothing Then
                    For Each objRec In arrMediaCodes.Values
                        If Not objRec.m_bDisabled Then
                            If objRec.ItemData.Length > 0 Then
                                UpdateItem(objSite.m_lCodeNo, enumCodeType.eMedia, objRec.m_lCodeNo, 0, 0, objRec.ItemData)
                            Else
                                UpdateItem(objSite.m_lCodeNo, enumCodeType.eMedia, objRec.m_lCodeNo, 0, 0, CStr(objRec.m_lCodeNo))
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    Public Overrides Sub CleanUpRecords(szAppPath As String)
        If Count("*") = 0 Then
            Upgrade()
        End If
    End Sub

    Public Overrides Sub NewTableCreated()
        Upgrade()
    End Sub

    ''' <summary>
    ''' Top node of the display tree built by GetMappings, one per PoS charge code; m_objRec is the
    ''' first row read for that code.
    ''' </summary>
    Public Class cPosChargeCode
        Public m_lPosChargeCode As Long
        Public m_objRec As cRoomChargeCodeMappingsRec
        Public m_arrSeatingAreas As New SortedList(Of Long, cPosSeatingArea)

        ''' <summary>
        ''' Routes a row by seating area. A row with area 0 sets the mapping of the area-0 node,
        ''' which is the code's default. A row with a positive area is passed down to that area's
        ''' node to be placed by shift. Area nodes are created on first sight and take their site
        ''' and type from the row.
        ''' </summary>
        Public Sub AddItem(ByVal objRec As cRoomChargeCodeMappingsRec)
            Dim lSiteID As Long = objRec.m_lSiteID

            Dim objSeating As cPosSeatingArea
            If Not m_arrSeatingAreas.ContainsKey(objRec.m_lSeatingArea) Then
                objSeating = New cPosSeatingArea
                objSeating.m_lSiteID = objRec.m_lSiteID
                objSeating.m_eType = CType(objRec.m_eCodeType, cRoomSiteChargeCodes.enumCodeType)
                objSeating.m_lPosSeatingArea = objRec.m_lSeatingArea
                m_arrSeatingAreas.Add(objRec.m_lSeatingArea, objSeating)
            Else
                objSeating = m_arrSeatingAreas.Item(objRec.m_lSeatingArea)
            End If
            If objRec.m_lSeatingArea > 0 Then
                objSeating.AddItem(objRec)
            Else
                objSeating.m_szMapping = objRec.MappedChargeCode
            End If

        End Sub
    End Class

    Public Class cPosSeatingArea
        Public m_lPosSeatingArea As Long
        Public m_szMapping As String
        Public m_lSiteID As Long
        Public m_eType As cRoomSiteChargeCodes.enumCodeType
        Public m_arrShiftNumbers As New SortedList(Of Long, cPosShiftNumbers)

        ''' <summary>
        ''' The area-0 node shows "Default: " followed by the site charge code's description, or the
        ''' raw mapped code when that lookup fails. Any other node shows the seating area's
        ''' description, or "Seating Area 4" for area 4 when no seating area record is cached.
        ''' </summary>
        Public ReadOnly Property NodeDescription As String
            Get
                Dim szDescription As String = "Default"
                Dim szMapping As String = m_szMapping
                Dim objChargeCodes As New cRoomSiteChargeCodes
                Dim objChargeCode As cRoomSiteChargeCodesRec = objChargeCodes.FindCache(m_lSiteID, m_eType, m_szMapping)
                If Not objChargeCode Is Nothing Then
                    szMapping = objChargeCode.Description
                End If
                If m_lPosSeatingArea > 0 Then
                    Dim objAreas As New cSeatingAreas
                    Dim objArea As cSeatingAreasRec = objAreas.FindCache(m_lPosSeatingArea)
                    If objArea Is Nothing Then
                        szDescription = "Seating Area " & m_lPosSeatingArea
                    Else
                        szDescription = objArea.Description
                    End If
                Else
                    szDescription = "Default: " + szMapping
                End If
                Return szDescription
            End Get
        End Property

        ''' <summary>
        ''' Places a row under its shift node, creating the node on first sight; both branches leave
        ''' the node's m_szMapping equal to the row's mapped code, shift 0 being the area's default.
        ''' </summary>
        Public Sub AddItem(ByVal objRec As cRoomChargeCodeMappingsRec)
            Dim objShift As cPosShiftNumbers
            If Not m_arrShiftNumbers.ContainsKey(objRec.m_lShiftNumber) Then
                objShift = New cPosShiftNumbers
                objShift.m_lPosShiftNo = objRec.m_lShiftNumber
                objShift.m_lSiteID = objRec.m_lSiteID
                objShift.m_eType = CType(objRec.m_eCodeType, cRoomSiteChargeCodes.enumCodeType)
                m_arrShiftNumbers.Add(objRec.m_lShiftNumber, objShift)
            Else
                objShift = m_arrShiftNumbers.Item(objRec.m_lShiftNumber)
            End If
            If objRec.m_lShiftNumber > 0 Then
                objShift.AddItem(objRec)
            Else
                objShift.m_szMapping = objRec.MappedChargeCode
            End If
        End Sub
    End Class

    Public Class cPosShiftNumbers
        Public m_lPosShiftNo As Long
        Public m_lSiteID As Long
        Public m_eType As cRoomSiteChargeCodes.enumCodeType
        Public m_objRec As cRoomChargeCodeMappingsRec
        Public m_szMapping As String

        Public Sub AddItem(ByVal objRec As cRoomChargeCodeMappingsRec)
            m_szMapping = objRec.MappedChargeCode
        End Sub

        ''' <summary>
        ''' Shift 0 reads "Default: " plus the charge code description. A positive shift is prefixed
        ''' with the shift's description, or with "Shift No 2: " for shift 2 when it is not cached.
        ''' The raw mapped code stands in when the site charge code is not found.
        ''' </summary>
        Public ReadOnly Property NodeDescription As String
            Get
                Dim szReturn As String
                Dim szDescription As String = m_szMapping
                Dim objChargeCodes As New cRoomSiteChargeCodes
                Dim objChargeCode As cRoomSiteChargeCodesRec = objChargeCodes.FindCache(m_lSiteID, m_eType, m_szMapping)
                If Not objChargeCode Is Nothing Then
                    szDescription = objChargeCode.Description
                End If
                If m_lPosShiftNo > 0 Then
                    Dim objShiftNumbers As New cRoomShiftNumbers
                    Dim objShift As cRoomShiftNumbersRec = objShiftNumbers.FindCache(m_lSiteID, m_lPosShiftNo)
                    If objShift Is Nothing Then
                        szReturn = "Shift No " & m_lPosShiftNo & ": " & szDescription
                    Else
                        szReturn = objShift.Description & ": " + szDescription
                    End If
                Else
                    szReturn = "Default: " & szDescription
                End If
                Return szReturn
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Reads this site's rows of one code type straight from the table, not the cache, and groups
    ''' them by PoS code, then seating area, then shift. The sorted lists keep each level in
    ''' ascending numeric order. The list comes back empty when the query fails or finds nothing.
    ''' </summary>
    Public Function GetMappings(lSiteId As Long, eCodeType As enumCodeType) As SortedList(Of Long, cPosChargeCode)
        Dim arrCodes As New SortedList(Of Long, cPosChargeCode)
        If Me.Open("Select * From " & Me.TableName & " WHERE SiteId=" & lSiteId & " AND CodeType=" & CInt(eCodeType)) Then
            Do While Not Me.EOF
                Dim objRec As New cRoomChargeCodeMappingsRec
                objRec.InitFromDatabase(Me)
                Dim objCharge As cPosChargeCode
                If Not arrCodes.ContainsKey(objRec.m_lPoSChargeCode) Then
                    objCharge = New cPosChargeCode
                    objCharge.m_lPosChargeCode = objRec.m_lPoSChargeCode
                    objCharge.m_objRec = objRec
                    arrCodes.Add(objRec.m_lPoSChargeCode, objCharge)
                Else
                    objCharge = arrCodes.Item(objRec.m_lPoSChargeCode)
                End If
                objCharge.AddItem(objRec)
                Me.MoveNext()
            Loop
        End If
        Me.Close()
        Return arrCodes
    End Function

    ''' <summary>
    ''' Loads the whole table into the shared cache on first use, then answers from memory. Nothing
    ''' means no cached row has exactly this site, type, code, area and shift.
    ''' </summary>
    Public Function FindCache(lSiteId As Long, eCodeType As enumCodeType, lPoSChargeCode As Long, lSeatingArea As Long, lShiftNumber As Long) As cRoomChargeCodeMappingsRec
        If m_Cache Is Nothing Then
            Cache()
        End If
        Dim szKey As String = CStr(lSiteId) & ":" & CStr(CInt(eCodeType)) & ":" & CStr(lPoSChargeCode) & ":" & CStr(lSeatingArea) & ":" & CStr(lShiftNumber)
        If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(szKey) Then
            Return CType(m_Cache.Item(szKey), cRoomChargeCodeMappingsRec)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Upserts by the full five-part key: a missing row is added with its key fields, an existing
    ''' one is opened for edit, and only MappedChargeCode is written. An unchanged value skips the
    ''' write and returns True; False means the Open or the Update failed.
    ''' </summary>
    Public Function UpdateItem(lSiteID As Long, eCodeType As enumCodeType, lPoSChargeCode As Long, lSeatingArea As Long, lShiftNumber As Long, szMappedChargeCode As String) As Boolean
        Dim bResult As Boolean = False
        If Me.Open("Select * From " & Me.TableName & " Where SiteID=" & lSiteID & " AND CodeType=" & CInt(eCodeType) & " AND PoSChargeCode=" & lPoSChargeCode & " AND SeatingArea=" & lSeatingArea & " AND ShiftNumber=" & lShiftNumber) Then
            If Me.EOF Then
                Me.AddNew()
                Me.Fields("SiteID") = lSiteID
                Me.Fields("CodeType") = eCodeType
                Me.Fields("PoSChargeCode") = lPoSChargeCode
                Me.Fields("SeatingArea") = lSeatingArea
                Me.Fields("ShiftNumber") = lShiftNumber
            Else
                Me.Edit()
            End If
            Me.Fields("MappedChargeCode") = szMappedChargeCode
            If Me.DataHasChanged Then
                bResult = Me.Update()
            Else
                bResult = True
            End If
        End If
        Me.Close()
        Return bResult

    End Function

    ''' <summary>
    ''' Deletes rows matching the five-part key and, on success, drops the cache entry whose key is
    ''' built in the same format as CacheKey.
    ''' </summary>
    Public Function DeleteItem(lSiteID As Long, eCodeType As enumCodeType, lPoSChargeCode As Long, lSeatingArea As Long, lShiftNumber As Long) As Boolean
        Dim bResult As Boolean = False
        If Me.DeleteALL("SiteID=" & lSiteID & " AND CodeType=" & CInt(eCodeType) & " AND PoSChargeCode=" & lPoSChargeCode & " AND SeatingArea=" & lSeatingArea & " AND ShiftNumber=" & lShiftNumber) Then
            bResult = True
            ' ----------------------------------
            ' Remove from cache
            ' ----------------------------------
            Dim szKey As String = CStr(lSiteID) & ":" & CStr(CInt(eCodeType)) & ":" & CStr(lPoSChargeCode) & ":" & CStr(lSeatingArea) & ":" & CStr(lShiftNumber)
            If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(szKey) Then
                m_Cache.Remove(szKey)
            End If
        End If

        Me.Close()
        Return bResult
    End Function

    Public Sub New()
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eRoomSiteIDS, "Room SiteID Det")
        End If
        Me.TableName = "RoomChargeCodeMappings"
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("SiteId", cFieldInfo.enumdbFieldType.Int, 0, 6, True, "")
            AddField("CodeType", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("PoSChargeCode", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("SeatingArea", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("ShiftNumber", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("MappedChargeCode", cFieldInfo.enumdbFieldType.VarCharField, 0, 50, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            ' -------------------------------------------
            ' Setup sorted index on site id
            ' -------------------------------------------
            m_CollIndexes = New cCollection()
            Dim strFields(0) As String
            strFields(0) = "SiteId"
            AddIndex(1, strFields, False)
        End If
    End Sub

End Class
