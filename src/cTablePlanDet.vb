Imports CustomControl

''' <summary>
''' Recordset for the TablePlanDet table, with one row per table on a floor-plan level. Records
''' are cached in a shared Hashtable keyed by TableNo, and all instances share that cache.
''' </summary>
Public Class cTablePlanDet
  Inherits cRecordset

  '*** Static CollectionObjects common to all instances of this table ***
  '*** Forces ref counted objects associated with the collection items to be kept around ***
  ' 1. Define static collections to hold the object and index references
  Private Shared m_FieldInfo As cCollection
  Private Shared m_CollProgramInfo As cCollection
  Private Shared m_CollIndexes As cCollection
  ' 2. Define as Static the hash table to be used as cache of records
  Private Shared m_Cache As Hashtable = Nothing


  Shared Sub New()

  End Sub
  ' 3. reimplement the following methods to expose to the base class the static collection objects in this derived class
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
  ' 4. reimplement the UpdateCache method to wrap the Get and Set Fields methods into something more useable
  Public Overrides Sub UpdateCache()
    ' The cache key is TableNo alone. Rows with the same TableNo on different levels share one
    ' cache entry, and the row read last overwrites the earlier one.
    Dim lTableNo As Long
    ' The key is a boxed Long, so every lookup must pass a Long. An Integer with the same value
    ' will not match the key.
    lTableNo = LongValue("TableNo")
    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    End If
    If Not m_Cache Is Nothing Then
      Dim oRec As cTablePlanDetRec
      ' An existing record object is refreshed in place rather than replaced, so callers already
      ' holding it see the new values.
      If m_Cache.ContainsKey(lTableNo) Then
        oRec = m_Cache.Item(lTableNo)
      Else
        oRec = New cTablePlanDetRec()
        m_Cache.Add(lTableNo, oRec)
      End If
      oRec.InitFromDatabase(Me)
    End If
  End Sub
  ' 5. reimplement the Cache method to load the cache collection 
  Public Overrides Sub Cache()
    'Initialise the cache
    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    Else
      ' Clear drops entries for rows that no longer exist in the table, before the full reload.
      m_Cache.Clear()
    End If
    'Cache all database records
    If Open("Select * from " & TableName & " Order by TableNo", True) Then
      Do While Not EOF
        Me.UpdateCache()
        Me.MoveNext()
      Loop
    End If
    ' Close runs whether or not Open succeeded.
    Call Close()
  End Sub
  ''' <summary>
  ''' Linear, case-insensitive scan of the cache on ResTableRef. This does not load the cache, so
  ''' it returns Nothing before Cache or FindCache has run. It also returns Nothing for a null or
  ''' empty reference, and records with an empty ResTableRef never match.
  ''' </summary>
  Public Function FindWithTableRef(szTableRef As String) As cTablePlanDetRec
    Dim objRec As cTablePlanDetRec
    If szTableRef IsNot Nothing AndAlso szTableRef.Length > 0 AndAlso Not m_Cache Is Nothing Then
      Dim oEnum As IDictionaryEnumerator
      oEnum = m_Cache.GetEnumerator
      ' Hashtable order is not defined, so if two records share a reference, which one is
      ' returned is not defined.
      Do While oEnum.MoveNext
        Dim objEntry As DictionaryEntry = CType(oEnum.Current, DictionaryEntry)
        objRec = CType(objEntry.Value, cTablePlanDetRec)
        If objRec.ResTableRef.Length > 0 AndAlso objRec.ResTableRef.ToLower = szTableRef.ToLower Then
          Return objRec
        End If
      Loop
    End If
    Return Nothing
  End Function
  ' 6. Reimplment the FindCache method to return a record in the cache if it is available
  Public Function FindCache(lOffset As Long) As cTablePlanDetRec
    ' Ensure cache is initialised
    If m_Cache Is Nothing Then
      ' The cache is loaded on first lookup. lOffset is the TableNo key, not a row position.
      Call Cache()
    End If
    If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(lOffset) = True Then
      Return CType(m_Cache.Item(lOffset), cTablePlanDetRec)
    End If
    Return Nothing
  End Function
  ' 8. Reimplement the RenvaDex routines
  Public Overrides Function RenvaDexGetDataPreFetch(objProgInfo As cRecordset.cProgInfo) As Boolean
    ' Refresh all local data with data from this table
    If Execute("Delete From " & TableName, True) Then
      Return True
    Else
      Return False
    End If
  End Function
  Public Overrides Sub DecodeRenvaDexLine(arrFields As ArrayList, objProgram As cRecordset.cProgInfo, szLine As String)
    Dim nFieldIdx As Integer
    Dim objField As cFieldInfo
    Dim szValues As String()
    Dim nMax As Integer
    Dim szImport As String
    If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
      ' Fields are separated by Chr(3). A line whose field count differs from arrFields is
      ' ignored without any error.
      szValues = szLine.Split(Chr(3))
      If szValues.Length = arrFields.Count Then
        ' ID = -1 normally selects no row, so each line is added as a new record. Edit is used
        ' only if a row with ID -1 exists.
        If Open("Select * From " & TableName & " WHERE ID = -1", False) AndAlso RecordCount <= 1 Then
          If EOF = True Then
            AddNew()
          Else
            Edit()
          End If
          nMax = arrFields.Count - 1
          For nFieldIdx = 0 To nMax
            objField = CType(arrFields.Item(nFieldIdx), cFieldInfo)
            If Not objField Is Nothing Then
              ' Decode and set the string value read from the packet according to the database field type and set into the database
              szImport = szValues(nFieldIdx)
              Select Case objField.Type
                Case cFieldInfo.enumdbFieldType.DateTime
                  ' Expected form is DD/MM/YYYY HH:MM:SS, split on space, "/" and ":". A value
                  ' without exactly one space leaves the field unset.
                  Dim szDateTime As String() = szImport.Split(Chr(32))
                  If szDateTime.Length = 2 Then
                    Dim szDate As String = szDateTime(0)
                    Dim szTime As String = szDateTime(1)
                    Dim sDate As String() = szDate.Split(Chr(47))
                    Dim sTime As String() = szTime.Split(Chr(58))
                    Dim nDay As Integer ' 1 - 31
                    Dim nMonth As Integer ' 1 - 12
                    Dim nYear As Integer ' 1990 - 2099
                    Dim nHour As Integer ' 0-23
                    Dim nMin As Integer ' 0-59
                    Dim nSec As Integer ' 0-59
                    'DD/MM/YYYY HH:MM:SS
                    If sDate.Length = 3 Then
                      ' A part that fails to convert stays 0. A date or time without exactly
                      ' three parts leaves all of its parts at 0, and MakeDate still receives
                      ' them.
                      Try
                        nDay = CInt(sDate(0))
                      Catch ex As Exception

                      End Try
                      Try
                        nMonth = CInt(sDate(1))
                      Catch ex As Exception

                      End Try
                      Try
                        nYear = CInt(sDate(2))
                      Catch ex As Exception

                      End Try
                    End If
                    If sTime.Length = 3 Then
                      Try
                        nHour = CInt(sTime(0))
                      Catch ex As Exception

                      End Try
                      Try
                        nMin = CInt(sTime(1))
                      Catch ex As Exception

                      End Try
                      Try
                        nSec = CInt(sTime(2))
                      Catch ex As Exception

                      End Try
                    End If
                    Dim dtDate As DateTime = cUtilities.MakeDate(nDay, nMonth, nYear, nHour, nMin, nSec)
                    Fields(objField.FieldName) = dtDate
                  End If
                Case cFieldInfo.enumdbFieldType.BitField
                  ' Only the exact text "1" is True. "-1", "True" or an empty value all store
                  ' False.
                  If szValues(nFieldIdx) = "1" Then
                    Fields(objField.FieldName) = True
                  Else
                    Fields(objField.FieldName) = False
                  End If
                Case Else
                  ' All other types store the raw string and leave conversion to the field.
                  Fields(objField.FieldName) = szImport
              End Select
            End If
          Next
          Call Update()
        End If
        Call Close()
      End If
    End If
  End Sub
  ''' <summary>
  ''' The shared collections are built by the first instance only. TableName is set on every
  ''' instance.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    '*** Defines the static collection object contents for this derived class once only ***
    ' 1. Create the program access info to define if the table can be viewed, added, edited, deleted by the user
    If m_CollProgramInfo Is Nothing Then
      m_CollProgramInfo = New cCollection()
      ' Init Program Access Information Collection
      ' Add program details for PC viewing and editing (restricted to multiple PC's)
      ' When a user logs on the program access is checked and must have at least 1 double access right to allow access to table details
      ' Each program validation routine is only executed only once during application execution and compared to the datamask
      ' and to the client/ServerID this is design so if the data input mask is set to double access then you must be able to
      ' add and edit and delete this table from 2 different PC's
      AddProg(cProgramItems.enumProgramOptions.eTablePlan, "Table Plan Det",
              "", 0, True, True, True, True, True, True, True, False, String.Empty, True, String.Empty)
    End If
    ' 2. Initialise Database Object
    ' ** Define File Name **
    TableName = "TablePlanDet"

    ' ** Define Database Field Structure **
    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection()
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty) ' <- Add the code readable index 
      AddField("LevelNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "LevelNo")
      AddField("TableNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TableNo")
      AddField("xPos", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "xPos")
      AddField("yPos", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "yPos")
      AddField("Height", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Height")
      AddField("Width", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Width")
      AddField("TableType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TableType")
      AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
      AddField("SeatsAccross", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SeatsAccross")
      AddField("SeatsDown", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SeatsDown")
      AddField("AutoSizeTable", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "AutoSizeTable")
      AddField("TableJoinNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TableJoinNo")
      AddField("ResTableRef", cFieldInfo.enumdbFieldType.StringField, 0, 20, False, "ResTableRef")
      AddField("TableDisabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "TableDisabled")
    End If
    ' 3. Create a collection object of Index collections referencing
    '    Index Fields for each index field setup
    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection()
      Dim szFields As String()
      ReDim szFields(0)
      szFields(0) = "LevelNo"
      ' Neither index is unique, so duplicate LevelNo/TableNo pairs can be stored.
      ' CleanUpRecords removes them.
      Call AddIndex(1, szFields, False)
      ReDim szFields(1)
      szFields(0) = "TableNo"
      szFields(1) = "LevelNo"
      Call AddIndex(2, szFields, False)
    End If
  End Sub
  Public Overrides Sub CleanUpRecords(szAppPath As String)
    ' Rows with LevelNo below 1 are removed first, so they are never kept as the surviving copy
    ' of a duplicate.
    DeleteALL("LevelNo < 1")
    ' Delete duplicate entrys
    Dim arrDeleteIDs As New ArrayList
    Dim szKey As String
    Dim objTests As New Hashtable
    ' Reading in ID order keeps the lowest ID for each pair. For example, IDs 4 and 9 both on
    ' level 2, table 7 give key "2:7", and ID 9 is deleted.
    If Open("Select * from " & TableName & " order by ID", True) Then
      Do While EOF = False
        ' The ":" separator keeps pairs apart: level 1 table 23 gives "1:23", and level 12 table
        ' 3 gives "12:3".
        szKey = CStr(LongValue("LevelNo")) & ":" & CStr(LongValue("TableNo"))
        If objTests.ContainsKey(szKey) Then
          arrDeleteIDs.Add(LongValue("ID"))
        Else
          objTests.Add(szKey, Nothing)
        End If
        Call MoveNext()
      Loop
    End If
    Call Close()
    ' Deletes run only after the reading recordset is closed.
    If arrDeleteIDs.Count > 0 Then
      ' Delete entrys created during conversion
      For Each lID As Long In arrDeleteIDs
        Call Me.DeleteALL("ID=" & lID)
      Next
      Call arrDeleteIDs.Clear()
    End If
  End Sub
End Class
