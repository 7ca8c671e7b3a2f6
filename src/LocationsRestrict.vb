' Stores per-location restriction entries, each a location number, a restriction type and an
' offset, in the LocationsRestrict table. Rows arrive as delimited text lines: the table is
' emptied and the cache cleared before fetching, then DecodeRenvaDexLine writes each line as a
' row. Find opens the rows for one type, optionally limited to one location. A shared cache keyed
' by "location:type:offset" strings holds cLocationsRestrictRec copies, is built by Cache and is
' read through FindCache.
Imports CustomControl

''' <summary>
''' In-memory copy of one LocationsRestrict row, as held in the shared cache.
''' </summary>
Public Class cLocationsRestrictRec
    Public m_lLocationNo As Integer
    Public m_eRestrictType As cLocationsRestrict.eRestrictType
    Public m_lOffset As Long

    Public Sub New()
    End Sub

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lLocationNo = dbRec.Fields("LocationNo")
        ' The stored number is converted to eRestrictType; a number with no named member still
        ' converts, since VB enums accept any Integer.
        m_eRestrictType = dbRec.Fields("RestrictType")
        m_lOffset = dbRec.Fields("Offset")
    End Sub

End Class

Public Class cLocationsRestrict
    Inherits cRecordset

    ''' <summary>
    ''' The numeric values are what the RestrictType column and the cache keys hold.
    ''' </summary>
    Public Enum eRestrictType As Integer
        eNumNone = 0
        eNumAdjustments = 1
        eNumSeatingAreas = 2
        eNumPromptGroups = 3
        eNumTimedEvents = 4
        eNumClerks = 5
    End Enum

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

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

    ''' <summary>
    ''' Deletes every row and empties the cache so the fetch starts from nothing. If the delete
    ''' fails it returns False and leaves the cache as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        'Before we fetch data, clear the table first...
        If (Execute("Delete From " & TableName, True) = True) Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Turns one delimited line into one table row, placing values in the column order given by
    ''' arrFields.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        'To optimize RenvaDex analysis routines, implement this
        'data decode function to add each line found in the
        'RenvaDex archive straight to the database...
        Dim szFields() As String
        Dim lFieldId As Integer
        Dim objField As cFieldInfo
        Dim szFieldData As String
        Dim eType As cFieldInfo.enumdbFieldType
        Dim szSplitDateTime() As String
        Dim szSplitDate() As String
        Dim szSplitTime() As String
        Dim szDate As String
        Dim szTime As String
        Dim lHour As Integer
        Dim lMin As Integer
        Dim lSec As Integer
        Dim lYear As Integer
        Dim lMonth As Integer
        Dim lDay As Integer
        Dim dteDate As Date
        Dim szIgnoreList As String

        ' A Nothing or empty line is ignored.
        If ((szLine Is Nothing) = False) AndAlso (szLine.Length > 0) Then

            ' Values are separated by the character with code 3. The line is used only when the
            ' number of values equals the number of fields; for example, four defined fields need
            ' exactly three separators.
            szFields = szLine.Split(ChrW(3))

            szIgnoreList = String.Empty

            If (szFields.Length = arrFields.Count) Then
                ' Continues only when the query yields at most one row: with no row a new record
                ' is added, and with one row that row is edited.
                If (Open("Select * From " & TableName & " WHERE ID = -1", False) = True) AndAlso (RecordCount <= 1) Then

                    If (EOF = True) Then
                        AddNew()
                    Else
                        Edit()
                    End If

                    'For each field, decode the string...
                    For lFieldId = 0 To arrFields.Count - 1
                        objField = arrFields(lFieldId)
                        ' A Nothing entry in arrFields leaves its column unset.
                        If (objField Is Nothing) = False Then
                            szFieldData = szFields(lFieldId)
                            'Check field type...
                            eType = objField.Type
                            Select Case eType
                                Case cFieldInfo.enumdbFieldType.DateTime

                                    'Set the date and time...
                                    szSplitDateTime = szFieldData.Split(" "c)
                                    ' The value must be a date and a time separated by exactly one
                                    ' space; two spaces give three parts and the field is skipped.
                                    If (szSplitDateTime.Length <> 2) Then Continue For
                                    szDate = szSplitDateTime(0)
                                    szTime = szSplitDateTime(1)

                                    'Get the date and time info...
                                    szSplitDate = szDate.Split("/"c)
                                    szSplitTime = szTime.Split(":"c)

                                    ' Date parts are read as year/month/day and time parts as
                                    ' hours:minutes:seconds. A part that fails to parse skips
                                    ' the field. If a date or time lacks three parts, the value from the
                                    ' previous DateTime field on the same line is kept, or 0
                                    ' for the first one.
                                    If (szSplitDate.Length = 3) Then

                                        Try
                                            lYear = CInt(szSplitDate(0))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        Try
                                            lMonth = CInt(szSplitDate(1))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        Try
                                            lDay = CInt(szSplitDate(2))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                    End If

                                    If (szSplitTime.Length = 3) Then

                                        Try
                                            lHour = CInt(szSplitTime(0))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        Try
                                            lMin = CInt(szSplitTime(1))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        Try
                                            lSec = CInt(szSplitTime(2))
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                    End If

                                    dteDate = cUtilities.MakeDate(lYear, lMonth, lDay, lHour, lMin, lSec)

                                    Fields(objField.FieldName) = dteDate

                                Case cFieldInfo.enumdbFieldType.BitField
                                    ' Only the exact text "1" is stored as True; anything else,
                                    ' including "true" or "-1", is stored as False.
                                    If (szFields(lFieldId) = "1") Then
                                        Fields(objField.FieldName) = True
                                    Else
                                        Fields(objField.FieldName) = False
                                    End If

                                Case Else
                                    ' All other field types are assigned as raw text, and the
                                    ' conversion is left to the recordset.
                                    Fields(objField.FieldName) = szFieldData
                            End Select
                        End If
                    Next lFieldId

                    ' Commits the row once, after all fields are set.
                    Update()
                End If
                ' Runs whenever the value count matched, whether or not Open succeeded.
                Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Empties the shared cache without discarding it, so FindCache will not reload it by itself
    ''' afterwards.
    ''' </summary>
    Public Sub ClearCache()
        If (m_Cache Is Nothing) = False Then m_Cache.Clear()
    End Sub

    Public Sub New()
        MyBase.New()

        'Define the database table...
        TableName = "LocationsRestrict"
        RenvaDexTableName = "PosLocationsRestrict"

        'Define program items...
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            ' Registered under the same program option and form as cLocations.
            AddProg(cProgramItems.enumProgramOptions.eLocations, "LocationsRestrict", "frmLocations", 0, True, False, True, True, True, True, True, False, "", True, "")
        End If

        If (m_FieldInfo Is Nothing) Then

            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("LocationNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "LocationNo")
            AddField("RestrictType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RestrictType")
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Offset")
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            ' Indexed on LocationNo alone, so several rows may share a location, one for each type
            ' and offset.
            AddIndex(1, {"LocationNo"}, False)
        End If

    End Sub

    ''' <summary>
    ''' Opens the rows of one restriction type ordered by type and offset, leaving the recordset on
    ''' the first match for the caller to read, and returns True if any row matched. For example,
    ''' Find(2, eNumClerks) builds "Select * From LocationsRestrict WHERE LocationNo = 2 AND
    ''' RestrictType = 5 ORDER BY RestrictType,Offset". A location of 0 or less matches every
    ''' location.
    ''' </summary>
    Public Function Find(ByVal lLocation As Integer, ByVal eType As eRestrictType) As Boolean
        Dim szSql As String
        Dim szFilterStr As String

        szSql = String.Empty
        szFilterStr = String.Empty

        szSql = "Select * From " & Me.TableName

        If (lLocation > 0) Then
            ' The filter is still empty at this point, so WHERE is always added here.
            If (szFilterStr.Length = 0) Then szFilterStr = szFilterStr & " WHERE "
            szFilterStr = szFilterStr & "LocationNo = " & lLocation
        End If

        ' Joins the type condition with AND when the location condition exists, otherwise starts
        ' the WHERE clause with it.
        If (szFilterStr.Length = 0) Then szFilterStr = szFilterStr & " WHERE " Else szFilterStr = szFilterStr & " AND "
        szFilterStr = szFilterStr & "RestrictType = " & eType

        szSql = szSql & szFilterStr & " ORDER BY RestrictType,Offset"

        If (Open(szSql, False) = True) Then
            Return (EOF = False)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Maps keys of the form "location:type:offset" to records. It stays Nothing until Cache or
    ''' UpdateCache first runs.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' The key must be in the same text form that CacheKey produces; a blank key or an unbuilt
    ''' cache does nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (szKey Is Nothing) OrElse (szKey.Length = 0) OrElse (m_Cache Is Nothing) Then Exit Sub

        If (m_Cache.Contains(szKey)) Then
            m_Cache.Remove(szKey)
        End If

    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("LocationNo") & ":" & _
                Fields("RestrictType") & ":" & _
                Fields("Offset")
        End Get
    End Property

    ''' <summary>
    ''' Builds the same key text as CacheKey and adds or refreshes that entry in place. Rows with
    ''' the same location, type and offset share one entry, and the last row read wins.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szKey As String
        Dim objOptionRec As cLocationsRestrictRec

        szKey = Fields("LocationNo") & ":" & _
            Fields("RestrictType") & ":" & _
            Fields("Offset")

        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        End If

        If (m_Cache IsNot Nothing) Then
            If (m_Cache.ContainsKey(szKey)) Then
                objOptionRec = m_Cache(szKey)
            Else
                objOptionRec = New cLocationsRestrictRec
                m_Cache.Add(szKey, objOptionRec)
            End If
            objOptionRec.InitFromDatabase(Me)
        End If

    End Sub

    Public Overrides Sub Cache()

        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        ' Reloads every row after clearing, so the cache matches the table exactly.
        If (Open("Select * from " & TableName & " Order By LocationNo,RestrictType", True) = True) Then
            Do While (EOF = False)
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Loads the full cache on first use and returns Nothing on a miss.
    ''' </summary>
    Public Function FindCache(ByVal lLocation As Integer, ByVal eType As eRestrictType, ByVal lOffset As Long) As cLocationsRestrictRec
        Dim szKey As String

        If (m_Cache Is Nothing) Then Call Cache()

        ' For example, location 3, eNumClerks and offset 12 give "3:5:12", since VB concatenation
        ' writes the enum as its number. A hit requires that the text of the stored fields match
        ' this form.
        szKey = lLocation & ":" & eType & ":" & lOffset
        If (m_Cache.ContainsKey(szKey)) Then
            Return m_Cache(szKey)
        Else
            Return Nothing
        End If
    End Function

End Class
