''' <summary>
''' Stores links that give a seating area a tax group for a link type and offset, in the
''' TaxGroupLinks table, and keeps a process-wide cache of them keyed by link type and offset. The
''' first instance builds the schema, program and index descriptions into shared collections. An
''' import replaces the table: RenvaDexGetDataPreFetch empties it and drops the cache, then
''' DecodeRenvaDexLine adds one row per line. InitStaticEntrys adds a default system link for each
''' seating area, and CleanUpRecords deletes duplicate rows. FindCache rebuilds the cache on first
''' use after it has been cleared.
''' </summary>
Public Class cTaxGroupLinks
    Inherits cRecordset

#Region "Class linktype enumn"
    Public Enum eLinkType As Integer
        ' THE VALUES FOR THIS MUST NOT BE ALTERED
        ' THEY ARE USED TO IDENTIFY RECORDS
        ePlu = 1
        eSalesGroup = 2
        eMajorGroup = 3
        ''' <summary>
        ''' InitStaticEntrys searches for and writes LinkType=4 as a literal, so changing this value
        ''' would leave those default rows under a different type.
        ''' </summary>
        eSystem = 4
        ePluTaxCode = 5
        ePrimaryGroup = 6
    End Enum

#End Region

#Region "Class to hold records used in the tree"
    ''' <summary>
    ''' One node of a tree of links. The constructor sets the public fields once, and nothing here
    ''' checks that the node type agrees with which fields are filled.
    ''' </summary>
    Public Class cTaxGroupsLinksTreeRec
        Public Enum eTaxGroupLinkNodeType As Integer
            eType
            eOffset
            eDetail
        End Enum
        Public m_eNodeType As eTaxGroupLinkNodeType
        Public m_eLinkType As eLinkType
        Public m_lID As Long
        Public m_lSeatingArea As Long
        Public m_lTaxGroup As Long
        Public m_lItemOffset As Long

        Public ReadOnly Property IsValid() As Boolean
            Get
                ' A node is valid only when both the seating area and the tax group are positive,
                ' so seating area 2 with tax group 0 gives False.
                If (m_lSeatingArea > 0) And (m_lTaxGroup > 0) Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public Sub New(eNodeType As eTaxGroupLinkNodeType, eLink As eLinkType, lID As Long, lSeatingArea As Long, lTaxGroup As Long, lItemOffset As Long)
            m_eNodeType = eNodeType
            m_eLinkType = eLink
            m_lID = lID
            m_lSeatingArea = lSeatingArea
            m_lTaxGroup = lTaxGroup
            m_lItemOffset = lItemOffset
        End Sub

        ''' <summary>
        ''' Builds "seating area = tax group" from the description caches and falls back to fixed
        ''' text when a number is not found. With seating area 5 and tax group 3 both missing it
        ''' returns "Seating Area = Tax Group 3"; only the tax group fallback carries its number.
        ''' </summary>
        Public ReadOnly Property NodeText() As String
            Get
                Dim szReturnText As String = String.Empty
                Dim dbSeatingAreas As New cSeatingAreas
                Dim dbTaxGroupHeader As New cTaxGroupsHeader
                Dim dbSeatingAreaRec As cSeatingAreasRec
                Dim dbTaxGroupsHeaderRec As cTaxGroupsHeader.cTaxGroupsHeaderRec
                ' New instances are created on every call only to reach their FindCache lookups.
                dbSeatingAreaRec = dbSeatingAreas.FindCache(m_lSeatingArea)
                dbTaxGroupsHeaderRec = dbTaxGroupHeader.FindCache(m_lTaxGroup)
                If (Not (dbSeatingAreaRec Is Nothing)) Then
                    szReturnText = szReturnText & dbSeatingAreaRec.Description
                Else
                    szReturnText = szReturnText & "Seating Area"
                End If
                szReturnText = szReturnText & " = "
                If (Not (dbTaxGroupsHeaderRec Is Nothing)) Then
                    szReturnText = szReturnText & dbTaxGroupsHeaderRec.Description
                Else
                    szReturnText = szReturnText & "Tax Group " & m_lTaxGroup
                End If
                Return szReturnText

            End Get
        End Property
    End Class
#End Region

#Region "Class Instancing"
    ''' <summary>
    ''' All instances share these, and the first constructor call fills them. The properties below
    ''' return these same objects, so every instance sees a change made through them.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Sets the table name on every instance. The program, field and index descriptions are added
    ''' only while their shared collection is still Nothing, so later instances reuse them. Each
    ''' collection is assigned before its Add call runs.
    ''' </summary>
    Public Sub New()

        TableName = "TaxGroupLinks"

        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eTaxGroupLinks, "Tax Group Links", "frmTaxGroupLinks", 0, False, False, False, True, _
    False, True, True, False, String.Empty, False, String.Empty)
        End If

        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("LinkType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "LinkType")
            AddField("LinkTypeOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "LinkTypeOffset")
            AddField("SeatingArea", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "SeatingArea")
            AddField("TaxGroup", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TaxGroup")
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection

            Dim szIndex() As String = {"LinkType"}
            AddIndex(1, szIndex, False)
        End If

    End Sub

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

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

#End Region

#Region "Class Standard Functions"
    ''' <summary>
    ''' Runs before an import. It deletes every row and drops the shared cache, so the next
    ''' FindCache reloads from the imported rows and does not return links that no longer exist.
    ''' When the delete fails it returns False and leaves the cache as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        If (Execute("Delete From " & TableName, True)) Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes one imported line as a new row. The line is split on character 3 and must have
    ''' exactly as many parts as arrFields, matched by position; any other line is ignored. A date
    ''' part that fails to convert stays 0 and is still passed to MakeDate, while a date value
    ''' without exactly one space leaves the field unset.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        If (Not (szLine Is Nothing) AndAlso szLine.Length > 0) Then

            ' SPLIT THE LINE
            Dim szItems() As String = szLine.Split(Chr(3))
            Dim szFile As String = String.Empty

            If (szItems.Length = arrFields.Count) Then
                ' The query asks for ID -1, so the recordset normally comes back empty and AddNew
                ' is taken; Edit runs only if such a row exists.
                If (Open("Select * From " & TableName & " WHERE ID = -1", False)) Then
                    If (Me.RecordCount <= 1) Then

                        If (EOF) Then
                            AddNew()
                        Else
                            Edit()
                        End If

                        Dim lIdx As Integer
                        Dim cField As cFieldInfo
                        For lIdx = 0 To arrFields.Count - 1

                            cField = DirectCast(arrFields.Item(lIdx), cFieldInfo)
                            If (Not cField Is Nothing) Then
                                ' Parts are taken by position, so the order of arrFields must
                                ' match the order of the parts in the line.
                                Dim field As String = szItems.GetValue(lIdx)

                                ' HANDLE DATE FIELDS
                                Select Case cField.Type
                                    Case cFieldInfo.enumdbFieldType.DateTime
                                        Dim dateARR() As String = field.Split(Chr(32))
                                        If (dateARR.Length = 2) Then

                                            ' GET DATES
                                            Dim dARR() As String = dateARR(0).Split("/")
                                            Dim tARR() As String = dateARR(1).Split(":")

                                            Dim iYear As Integer = 0
                                            Dim iMonth As Integer = 0
                                            Dim iDay As Integer = 0
                                            If (dARR.Length = 3) Then
                                                Try
                                                    iYear = dARR(0)
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iMonth = dARR(1)
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iDay = dARR(2)
                                                Catch ex As Exception
                                                End Try
                                            End If

                                            ' GET TIMES
                                            Dim iHour As Integer = 0
                                            Dim iMinute As Integer = 0
                                            Dim iSecond As Integer = 0
                                            If (tARR.Length = 3) Then
                                                Try
                                                    iHour = tARR(0)
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iMinute = tARR(1)
                                                Catch ex As Exception
                                                End Try
                                                Try
                                                    iSecond = tARR(2)
                                                Catch ex As Exception
                                                End Try
                                            End If

                                            'UPDATE FIELD
                                            Dim dDate As Date = cUtilities.MakeDate(iYear, iMonth, iDay, iHour, iMinute, iSecond)
                                            Fields(cField.FieldName) = dDate
                                        End If

                                        ' BIT FIELDS
                                    Case cFieldInfo.enumdbFieldType.BitField
                                        ' Only the exact text "1" becomes True; "true", "-1" or an
                                        ' empty part all become False.
                                        If (szItems(lIdx) = "1") Then
                                            Fields(cField.FieldName) = True
                                        Else
                                            Fields(cField.FieldName) = False
                                        End If

                                    Case Else
                                        ' Other types are written as raw text, and any conversion
                                        ' is left to the Fields setter.
                                        Fields(cField.FieldName) = field
                                End Select
                            End If
                        Next

                        Update()

                    End If
                End If
                ' Close runs after every Open attempt, even when Open failed or the row count
                ' check stopped the write.
                Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only areas with AreaNo above 0 are handled, each checked for a LinkType 4, offset 0 row. New
    ''' defaults point at tax group 1, and existing matching rows are left untouched, so repeated
    ''' runs add nothing.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        'For each seating area add a record to tax group links
        'so there is a default for a area that has no link
        Dim dbSeatingAreas As New cSeatingAreas
        dbSeatingAreas.Find(String.Empty, True)
        While (Not (dbSeatingAreas.EOF))
            Dim lArea As Long = dbSeatingAreas.Fields("AreaNo")
            If (lArea > 0) Then
                ' Find opens this same recordset, and the Close below ends that search before the
                ' next area is checked, whether or not a row was added.
                If (Not (Find("LinkType=4 AND LinkTypeOffset=0 AND SeatingArea=" & lArea, False))) Then
                    'none found so add
                    AddNew()
                    Fields("LinkType") = 4
                    Fields("LinkTypeOffset") = 0
                    Fields("SeatingArea") = lArea
                    Fields("TaxGroup") = 1
                    Update()
                End If
                Close()
            End If
            dbSeatingAreas.MoveNext()
        End While
        dbSeatingAreas.Close()
    End Sub

    ''' <summary>
    ''' Keeps the first row read for each LinkType, LinkTypeOffset and SeatingArea combination and
    ''' deletes every later one by ID. If rows 7 and 12 are both "4:0:3" and row 7 is read first,
    ''' row 12 is deleted. The query has no ORDER BY, so the order the database returns decides
    ''' which row survives. The deletes run after Close, once reading is finished.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim szSQL As String = "Select * From " & TableName
        Dim arrLines As New ArrayList()
        Dim arrDups As New ArrayList
        If (Open(szSQL, True)) Then
            While Not (EOF)
                Dim szTemp As String = Fields("LinkType") & ":" & Fields("LinkTypeOffset") & ":" & Fields("SeatingArea")
                Dim lTemp As Long = Fields("ID")
                If (Not (arrLines.Contains(szTemp))) Then
                    arrLines.Add(szTemp)
                Else
                    arrDups.Add(lTemp)
                End If
                MoveNext()
            End While
        End If
        Close()
        If arrDups.Count > 0 Then
            For Each lTemp As Long In arrDups
                Execute("DELETE FROM " & TableName & " WHERE ID=" & lTemp, True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the shared cache from every row. An existing table is emptied and refilled instead
    ''' of replaced, so it stays the same object. Rows that share a LinkType and offset collapse
    ''' into one entry, as UpdateCache shows.
    ''' </summary>
    Public Overrides Sub Cache()
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        'open all the recordset
        If (Find(String.Empty, True)) Then

            While (Not (EOF))
                UpdateCache()
                MoveNext()
            End While
        End If

        Close()
    End Sub

#End Region

#Region "Class Cache Info"
    ''' <summary>
    ''' Maps "LinkType:LinkTypeOffset" text to cTaxGroupLinksRec. The cache counts as loaded
    ''' whenever this is not Nothing, so only ClearCache setting it to Nothing makes FindCache
    ''' reload.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Loads the cache on first use, then looks up by type and offset only. eSystem with offset 0
    ''' builds the key "4:0", because the enum concatenates as its number. Returns Nothing when no
    ''' row has that pair, and SeatingArea plays no part in the key.
    ''' </summary>
    Public Function FindCache(ByVal eLinkType As eLinkType, ByVal lOffset As Long) As cTaxGroupLinksRec
        If (m_Cache Is Nothing) Then Cache()

        'Look Up
        Dim szKey As String = eLinkType & ":" & lOffset
        If (m_Cache.ContainsKey(szKey)) Then
            Return m_Cache(szKey)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Removes one entry by its CacheKey text. An empty key or an unbuilt cache is ignored, so a
    ''' call before any lookup does nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (Not (szKey Is Nothing) AndAlso szKey.Length > 0) Then
            If (Not (m_Cache Is Nothing)) Then
                If (m_Cache.Contains(szKey)) Then
                    m_Cache.Remove(szKey)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same "LinkType:LinkTypeOffset" format as UpdateCache and FindCache, so a key taken
    ''' from the current row matches its cache entry.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("LinkType") & ":" & Fields("LinkTypeOffset")
        End Get
    End Property

    ''' <summary>
    ''' Setting the field to Nothing, and not just emptying it, makes the next FindCache call Cache
    ''' again.
    ''' </summary>
    Public Sub ClearCache()
        If (Not m_Cache Is Nothing) Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Adds or refreshes the entry for the current row. An existing entry is reloaded in place by
    ''' InitFromDatabase. So when two rows share a LinkType and offset but differ in SeatingArea,
    ''' the row read last sets the values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim dbCacheRec As cTaxGroupLinksRec

        Dim szKey As String = Me.Fields("LinkType") & ":" & Me.Fields("LinkTypeOffset")
        If (m_Cache Is Nothing) Then m_Cache = New Hashtable
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(szKey) Then
                dbCacheRec = m_Cache(szKey)
            Else
                dbCacheRec = New cTaxGroupLinksRec
                m_Cache.Add(szKey, dbCacheRec)
            End If
            dbCacheRec.InitFromDatabase(Me)
        End If
    End Sub

#End Region

End Class
