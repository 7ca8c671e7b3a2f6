Imports CustomControl

''' <summary>
''' Recordset for the TablePlanHead table, with one row per floor-plan level. Records are cached
''' in a shared Hashtable keyed by LevelNo.
''' </summary>
Public Class cTablePlanHead
  Inherits cRecordset

  Public Const TablePlanHeight As Integer = 500
  Public Const TablePlanWidth As Integer = 780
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
    Dim objRec As CustomControl.cTablePlanHeadRec
    ' The key is a boxed Long, so FindCache and RemoveCacheRec must look up with a Long.
    Dim lLevelNo As Long = LongValue("LevelNo")
    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    End If
    If Not m_Cache Is Nothing Then
      If m_Cache.ContainsKey(lLevelNo) Then
        objRec = CType(m_Cache.Item(lLevelNo), CustomControl.cTablePlanHeadRec)
      Else
        objRec = New CustomControl.cTablePlanHeadRec
        m_Cache.Add(lLevelNo, objRec)
      End If
      ' The cached object is refreshed in place, so references held elsewhere see the new
      ' values.
      Me.InitHeadRec(objRec)
    End If
  End Sub
  ' 6. If you use a cache with a key value OTHER than just offset then you must reimplement the RemoveCacheRec method to
  '    derive the key value and remove it from your cache object
  ' Method to remove the current record from the cache
  Public Overrides Sub RemoveCacheRec(szKey As String)
    Dim lLevelNo As Long
    If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not m_Cache Is Nothing Then
      ' CacheKey gives the level as text, for example "3", and this converts it back to 3 so it
      ' matches the Long key. A non-numeric key throws.
      lLevelNo = CLng(szKey)
      If m_Cache.Contains(lLevelNo) Then
        m_Cache.Remove(lLevelNo)
      End If
    End If
  End Sub
  ' 6. If you use a cache with a key value OTHER than just offset then you must reimplement the CacheKey  method to
  '    derive the key value
  ' Return a consistent cache key value
  Public Overrides ReadOnly Property CacheKey As String
    Get
      ' This must stay in the text form that RemoveCacheRec converts back with CLng.
      Return CStr(Fields("LevelNo"))
    End Get
  End Property
  Public Function FindCache(lOffset As Long) As cTablePlanHeadRec
    ' Ensure cache is initialised
    If m_Cache Is Nothing Then
      ' Cache always creates the Hashtable, so the lookup below cannot meet Nothing.
      Call Cache()
    End If
    If m_Cache.ContainsKey(lOffset) = True Then
      Return CType(m_Cache.Item(lOffset), CustomControl.cTablePlanHeadRec)
    End If
    Return Nothing
  End Function

  ' 5. reimplement the Cache method to load the cache collection
  Public Overrides Sub Cache()
    'Initialise the cache
    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    Else
      m_Cache.Clear()
    End If
    'Cache all database records
    If Open("Select * from " & TableName & " Order By LevelNo", True) Then
      Do While Not EOF
        Me.UpdateCache()
        Me.MoveNext()
      Loop
    End If
    Call Close()
  End Sub
  '5.1. Methods to populate any controls that reference recors
  'from this table
  ' Initialise the supplied headrec structure from the current
  ' database record
  Public Sub InitHeadRec(ByRef objHeadRec As CustomControl.cTablePlanHeadRec)
    ' ByRef lets a Nothing argument be replaced with a new record that the caller receives.
    If objHeadRec Is Nothing Then
      objHeadRec = New CustomControl.cTablePlanHeadRec
    End If
    With objHeadRec
      ' Initialise the new record attributes
      .m_Level = LongValue("LevelNo")
      .Description = StringValue("Description")
      .m_ScreenWidth = IntValue("ScreenWidth")
      .m_ScreenHeight = IntValue("ScreenHeight")
      .BackImage = StringValue("ImageFileName")
      .m_bIgnoreTableReservations = BoolValue("IgnoreTableReservations")
    End With
  End Sub

  Public Overrides Sub InitStaticEntrys()
    ' Levels below 1 are removed. Level 0 is reserved for the "none" entry in InitCombo.
    Me.DeleteALL("LevelNo < 1")
  End Sub
  Public Sub New()
    MyBase.New()
    '*** Defines the static collection object contents for this derived class once only ***
    ' 1. Create the program access info to define if the table can be viewed, added, edited, deleted by the user
    TableName = "TablePlanHead"
    If m_CollProgramInfo Is Nothing Then
      m_CollProgramInfo = New cCollection()
      ' Init Program Access Information Collection
      ' Add program details for PC viewing and editing (restricted to multiple PC's)
      ' When a user logs on the program access is checked and must have at least 1 double access right to allow access to table details
      ' Each program validation routine is only executed only once during application execution and compared to the datamask
      ' and to the client/ServerID this is design so if the data input mask is set to double access then you must be able to
      ' add and edit and delete this table from 2 different PC's
      AddProg(cProgramItems.enumProgramOptions.eTablePlan, "Table Plan", "frmTablePlanSetup",
              0, True, True, True, True, False, True, True, False, String.Empty, True, String.Empty)
    End If

    ' ** Define Database Field Structure **
    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection()
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty) ' <- Add the code readable index
      AddField("LevelNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "LevelNo")
      AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "Description")
      AddField("ScreenWidth", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ScreenWidth")
      AddField("ScreenHeight", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ScreenHeight")
      AddField("ImageFileName", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, "ImageFileName")
      AddField("IgnoreTableReservations", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IgnoreTableReservations")
    End If
    ' 3. Create a collection object of Index collections referencing
    '    Index Fields for each index field setup
    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection()
      Dim szFields As String()
      ReDim szFields(0)
      szFields(0) = "LevelNo"
      Call AddIndex(1, szFields, False)
    End If
  End Sub

  '5.1. Methods to populate any controls that reference recors
  'from this table
  Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, Optional szNoneText As String = "<<NONE>>")
    ' Column 1 holds the level number (width 55) and column 2 the description (width 120). Pass
    ' String.Empty as szNoneText to omit the "none" entry.
    Dim objAdd As ComboBoxExItem
    With objCombo
      .BeginUpdate()
      .Items.Clear()
      .AddCol(1, 55)
      .AddCol(2, 120)
      If Not szNoneText = String.Empty Then
        objAdd = New ComboBoxExItem
        ' ItemData 0 marks "none". Real levels listed below are always greater than 0, so 0
        ' never means a level.
        objAdd(1) = 0
        objAdd(2) = szNoneText
        objAdd.ToStringCol = 2
        objAdd.ItemData = 0
        objCombo.Items.Add(objAdd)
      End If
    End With
    If Me.Open("Select LevelNo,Description From " & TableName & " Order by LevelNo", True) Then
      Do While Not EOF
        ' Rows with LevelNo of 0 or below are skipped in every list, matching the deletions in
        ' InitStaticEntrys and CleanUpRecords.
        If Fields("LevelNo") > 0 Then
          objAdd = New ComboBoxExItem
          objAdd(1) = Fields("LevelNo")
          objAdd(2) = Fields("Description")
          objAdd.ToStringCol = 2
          objAdd.ItemData = Fields("LevelNo")
          objCombo.Items.Add(objAdd)
        End If
        Call MoveNext()
      Loop
    End If
    Call Close()
    ' EndUpdate pairs with BeginUpdate and runs even when Open fails, so the combo always
    ' resumes drawing.
    objCombo.EndUpdate()
  End Sub
  ' 6.1 Methods to populate any ProgramViews with the database records
  '    from this table
  '   Initialise the listview with records from the
  '   table plan levels
  Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As cProgramItems.enumProgramOptions, _
                                       szFilterField As String, szFilter As String, szAppPath As String)
    Dim objAdd As CustomControl.RoundedListview.RoundedListViewItem
    objView.ClearItems()
    ' The filter is placed directly after the table name, so it must be empty or carry its own
    ' leading space and WHERE.
    Dim szFilterStr As String = MakeFilter(szFilterField, szFilter)
    Dim szFieldOrder As String = "LevelNo"
    If Open("SELECT LevelNo,Description FROM " & TableName & szFilterStr & " ORDER BY " & szFieldOrder, True) = True Then
      Do While EOF = False
        If Fields(szFieldOrder) > 0 Then
          objAdd = New CustomControl.RoundedListview.RoundedListViewItem
          objAdd(1, 1) = Fields(szFieldOrder)
          objAdd(2, 1) = Fields("Description")
          objAdd.ItemData = Fields(szFieldOrder)
          objView.AddItem(objAdd)
        End If
        Call MoveNext()
      Loop
      ' Close is called here only when Open succeeded.
      Call Close()
    End If
  End Sub
  Public Sub InitListView(objView As CustomControl.ListBoxEx)
    Dim objAdd As CustomControl.ListBoxEx.ListBoxExItem
    objView.Items.Clear()
    If Open("SELECT LevelNo,Description FROM " & TableName & " ORDER BY LevelNo", False) = True Then
      Do While EOF = False
        If Fields("LevelNo") > 0 Then
          objAdd = New CustomControl.ListBoxEx.ListBoxExItem
          objAdd(1, 1) = Fields("LevelNo")
          objAdd(2, 1) = Fields("Description")
          objAdd.ItemData = Fields("LevelNo")
          objView.Items.Add(objAdd)
        End If
        Call MoveNext()
      Loop
      Call Close()
    End If
  End Sub
  Public Sub InitRoundedListView(objView As CustomControl.RoundedListview)
    Dim objAdd As CustomControl.RoundedListview.RoundedListViewItem
    objView.Items.Clear()
    If Open("SELECT LevelNo,Description FROM " & TableName & " ORDER BY LevelNo", False) = True Then
      Do While EOF = False
        If LongValue("LevelNo") > 0 Then
          objAdd = New CustomControl.RoundedListview.RoundedListViewItem
          objAdd(1, 1) = LongValue("LevelNo")
          objAdd(2, 1) = StringValue("Description")
          objAdd.ItemData = LongValue("LevelNo")
          objView.Items.Add(objAdd)
        End If
        Call MoveNext()
      Loop
      Call Close()
    End If
  End Sub
  Public Overrides Sub CleanUpRecords(szAppPath As String)
    ' Levels below 1 are removed first. The pass below then keeps the lowest ID for each
    ' LevelNo. For example, IDs 2 and 7 both with LevelNo 3 leave ID 2, and ID 7 is deleted.
    Me.DeleteALL("LevelNo < 1")
    ' Delete duplicate entrys
    Dim arrDeleteIDs As New ArrayList
    Dim lLevelNo As Long
    Dim objTests As New Hashtable
    If Open("Select * from " & TableName & " order by ID", True) Then
      Do While EOF = False
        lLevelNo = LongValue("LevelNo")
        If objTests.ContainsKey(lLevelNo) Then
          arrDeleteIDs.Add(LongValue("ID"))
        Else
          objTests.Add(lLevelNo, Nothing)
        End If
        Call MoveNext()
      Loop
    End If
    Call Close()
    If arrDeleteIDs.Count > 0 Then
      ' Delete entrys created during conversion
      For Each lID As Long In arrDeleteIDs
        ' Deletes run only after the reading recordset is closed.
        Call Me.DeleteALL("ID=" & lID)
      Next
      Call arrDeleteIDs.Clear()
    End If
  End Sub
End Class
