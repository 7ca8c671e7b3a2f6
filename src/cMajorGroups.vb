' Wraps the MajorGroups table as a cRecordset. The constructor registers the program, field and
' index descriptions in shared collections once, and the other methods query the table to fill
' reports, trees, list views and combos. A shared Hashtable keyed by the Integer MajorGroupNo
' caches cMajorGroupRec objects. Cache reloads it row by row through UpdateCache, RemoveCacheRec
' drops single entries, and FindCache and GetDescription read it, loading the whole table on first
' use. Most loaders open a query, walk the rows with MoveNext until EOF, then Close.
Imports System.Drawing
Imports CustomControl

Public Class cMajorGroups
  Inherits cRecordset

  Private Shared m_FieldInfo As cCollection
  Private Shared m_CollProgramInfo As cCollection
  Private Shared m_CollIndexes As cCollection

  ''' <summary>
  ''' Shared by all instances and stays Nothing until Cache or UpdateCache first runs; its values
  ''' are cMajorGroupRec objects keyed by Integer group number.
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

  Public Sub New()
    TableName = "MajorGroups"
    RenvaDexTableName = "MajorGroup"

    ' Each of these blocks runs only on the first construction, so later instances reuse the same
    ' shared program, field and index descriptions.
    If m_CollProgramInfo Is Nothing Then
      m_CollProgramInfo = New cCollection
      AddProg(cProgramItems.enumProgramOptions.eMajorGroups, "Major Groups", "frmMajorGroups", 0, True, False, True, True, False, True, True, False, "", True)
    End If

    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
      AddField("MajorGroupNo", , 0, 6, True, "MajorGroup")
      AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, , "Description")
      AddField("RoomChargeCode", , 0, 6, , "RoomChargeCode")
      AddField("Flags1", , 0, 6, , "Flags1")
      AddField("PrimaryGroupNo", , 0, 6, , "PrimaryGroup")

      AddField("PrinterFlags", cFieldInfo.enumdbFieldType.NumericField, 0, 6, , "PrinterFlags")
    End If

    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection
      Dim szIndexStr() As String = {"MajorGroupNo"}
      AddIndex(1, szIndexStr)
    End If
  End Sub

  ''' <summary>
  ''' Flag numbers 1 to 7 follow the order in which cMajorGroupRec.InitFromDatabase splits Flags1
  ''' into its Boolean fields.
  ''' </summary>
  Public Sub InitFlagDescriptions(ByVal objControl As CustomControl.FlagsControl)
    objControl.ClearFlagDescriptions()
    objControl.FlagText(1) = "Compulsory Covers"
    objControl.FlagText(2) = "No Loyalty Points"
    objControl.FlagText(3) = "Compulsory Table Number"
    objControl.FlagText(4) = "Compulsory Bill Number"
    objControl.FlagText(5) = "Compulsory Track Number"
    objControl.FlagText(6) = "Compulsory Pager Number"
    objControl.FlagText(7) = "Compulsory Mobile Number"
  End Sub

  ''' <summary>
  ''' Offsets below 1 give "No Major Group". Otherwise the cached record's Description is used, and
  ''' a number missing from the cache, say 9, gives "Major Group 9". The first call may load the
  ''' whole table into the cache.
  ''' </summary>
  Public Function GetDescription(ByVal lOffset As Long) As String
    If lOffset < 1 Then
      GetDescription = "No Major Group"
    Else
      Dim objGroup As cMajorGroupRec = FindCache(lOffset)
      If (objGroup IsNot Nothing) Then
        GetDescription = objGroup.Description
      Else
        GetDescription = "Major Group " & lOffset
      End If
    End If
  End Function

  Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
    If (Not objReportView Is Nothing) Then
      ' One record object is reused for every row; InitFromDatabase overwrites each of its fields
      ' before the row is printed.
      Dim MG As New cMajorGroupRec
      Dim DoLines(2) As Boolean
      Dim szLines() As String
      DoLines(0) = True : DoLines(1) = True : DoLines(2) = True

      ReDim szLines(0)

      'Title
      objReportView.ClearCols()
      objReportView.ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
      szLines(0) = TableName & " Program"
      objReportView.AddLine(szLines, , 12, FontStyle.Bold, , ReportViewLine.enumPrinterLineTypes.eTitle)
      objReportView.AddLine()

      'Headings
      objReportView.ClearCols()
      objReportView.ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
      objReportView.ColInfo(2, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
      objReportView.ColInfo(3, New ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))

      ReDim szLines(2)
      szLines(0) = "No." : szLines(1) = "Description" : szLines(2) = "Room Charge"
      objReportView.AddLine(szLines, , -1, FontStyle.Bold)
      objReportView.AddUnderLine(DoLines, , , , True)

      'Get Data
      If Open("Select * From " & TableName & " Order By MajorGroupNo", True) Then
        Do While EOF = False
          MG.InitFromDatabase(Me)
          'Data
          ReDim szLines(2)
          szLines(0) = MG.m_iMajorGroup
          szLines(1) = MG.Description
          szLines(2) = MG.m_lRoomChargeCode
          objReportView.AddLine(szLines, , -1)

          MoveNext()
        Loop
        objReportView.AddLine()
        objReportView.autoCalcWidths()
      End If
      ' Close runs even when the query failed to open, and the method returns True in every case.
      Close()
    End If
    Return True
  End Function

  Public Sub InitTree(ByVal objTreeControl As CustomControl.TriStateTreeViewEx, ByVal objParentNode As System.Windows.Forms.TreeNodeCollection, ByVal objCheckState As CustomControl.CheckBoxState)
    If Open("Select * From MajorGroups Order By MajorGroupNo", False) Then
      Do While EOF = False
        ' Each node is labelled "number: description", such as "4: Bar", and tagged with a tax
        ' group link record of major group type that carries the group number.
        objTreeControl.AddTreeNode(objParentNode, LongValue("MajorGroupNo") & ": " & StringValue("Description"), 0, objCheckState, New cTaxGroupLinks.cTaxGroupsLinksTreeRec(cTaxGroupLinks.cTaxGroupsLinksTreeRec.eTaxGroupLinkNodeType.eOffset, cTaxGroupLinks.eLinkType.eMajorGroup, -1, -1, -1, Fields("MajorGroupNo")))
        MoveNext()
      Loop
    End If
    Close()
  End Sub

  ''' <summary>
  ''' The filter from MakeFilter is appended straight after the table name. Rows with a group number
  ''' of 0 or less are skipped, and ItemData carries the number for selection.
  ''' </summary>
  Public Overloads Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, _
                                                 ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
    Dim objItem As RoundedListview.RoundedListViewItem

    objView.ClearItems()
    Dim szFltr As String = Me.MakeFilter(szFilterField, szFilter)
    Dim szKeyField As String = "MajorGroupNo"

    If Open("SELECT MajorGroupNo,Description FROM " & TableName & szFltr & " ORDER BY " & szKeyField, True) Then
      Do While EOF = False
        If LongValue(szKeyField) > 0 Then
          objItem = New RoundedListview.RoundedListViewItem
          objItem(1, 1) = LongValue(szKeyField)
          objItem(2, 1) = StringValue("Description")
          objItem.ItemData = LongValue(szKeyField)
          objView.AddItem(objItem)
        End If
        MoveNext()
      Loop
      Close()
    End If
  End Sub

  Public Sub InitListView(ByVal objView As RoundedListview, ByVal szNoneText As String, ByVal bIncludeBlankDescriptions As Boolean)
    Dim bInit As Boolean
    Dim objItem As RoundedListview.RoundedListViewItem
    objView.ClearCols()
    objView.AddCol(1, 1, 75, StringAlignment.Near, "Group")
    objView.AddCol(2, 1, 600, StringAlignment.Near, "Description")

    objView.ClearItems()

    ' The optional none row has ItemData 0, which no listed group can share because numbers of 0
    ' or less are skipped below.
    If szNoneText <> "" Then
      objItem = New RoundedListview.RoundedListViewItem
      objItem(1, 1) = ""
      objItem(2, 1) = szNoneText
      objItem.ItemData = 0
      objView.AddItem(objItem)
    End If

    If Open("SELECT MajorGroupNo,Description FROM " & TableName & " ORDER BY MajorGroupNo", True) Then
      Do While EOF = False
        If LongValue("MajorGroupNo") > 0 Then
          bInit = True
          'If we are not including blank descriptions then use this if statement
          If bIncludeBlankDescriptions = False And StringValue("Description") = String.Empty Then bInit = False
          If bInit Then
            objItem = New RoundedListview.RoundedListViewItem
            objItem(1, 1) = LongValue("MajorGroupNo")
            objItem(2, 1) = StringValue("Description")
            objItem.ItemData = LongValue("MajorGroupNo")
            objView.AddItem(objItem)
          End If
        End If
        MoveNext()
      Loop
    End If
    Close()
  End Sub

  ''' <summary>
  ''' Unlike the other overload, this adds no none row and keeps groups with blank descriptions; it
  ''' returns True whether or not the query opens.
  ''' </summary>
  Public Function InitListView(ByVal objView As ListBoxEx) As Boolean
    Dim objItem As ListBoxEx.ListBoxExItem
    objView.Items.Clear()

    If Open("SELECT MajorGroupNo,Description FROM " & TableName & " ORDER BY MajorGroupNo", False) Then
      Do While EOF = False
        If LongValue("MajorGroupNo") > 0 Then
          objItem = New ListBoxEx.ListBoxExItem
          objItem(1, 1) = LongValue("MajorGroupNo")
          objItem(2, 1) = Fields("Description")
          objItem.ItemData = LongValue("MajorGroupNo")
          objView.Items.Add(objItem)
        End If
        MoveNext()
      Loop
      Close()
    End If
    Return True
  End Function

  Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
    Dim objItem As ComboBoxExItem
    objCombo.Items.Clear()
    objCombo.AddCol(1, 25)
    objCombo.AddCol(2, 200)

    If szNoneText <> "" Then
      objItem = New ComboBoxExItem
      objItem(1) = 0
      objItem(2) = szNoneText
      objItem.ItemData = 0
      objCombo.Items.Add(objItem)
    End If

    ' There is no check on MajorGroupNo here, so a stored group 0 appears alongside the none entry
    ' and both carry ItemData 0.
    If Open("SELECT MajorGroupNo,Description FROM " & TableName & " ORDER BY MajorGroupNo", True) Then
      Do While EOF = False
        objItem = New ComboBoxExItem
        objItem(1) = Fields("MajorGroupNo")
        objItem(2) = Fields("Description")
        objItem.ItemData = Fields("MajorGroupNo")
        objCombo.Items.Add(objItem)
        MoveNext()
      Loop
    End If
    Close()
  End Sub

  ''' <summary>
  ''' The key must be numeric text, as produced by CacheKey, because entries are stored under
  ''' Integer keys. "12" removes group 12, and CInt throws on other text.
  ''' </summary>
  Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
    If szKey IsNot Nothing Then
      If szKey.Length > 0 Then
        If m_Cache IsNot Nothing Then
          Dim iKey As Integer = CInt(szKey)
          If m_Cache.Contains(iKey) Then
            m_Cache.Remove(iKey)
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns the current row's group number as text, the form RemoveCacheRec converts back to an
  ''' Integer key.
  ''' </summary>
  Public Overrides ReadOnly Property CacheKey() As String
    Get
      Return Fields("MajorGroupNo")
    End Get
  End Property

  ''' <summary>
  ''' Reads the current row. A new group number adds a fresh record, while a known one is refreshed
  ''' in place, so references already handed out by FindCache see the new values. Any exception
  ''' raised while loading is caught and ignored.
  ''' </summary>
  Public Overrides Sub UpdateCache()
    Dim iRoomNo As Integer = IntValue("MajorGroupNo")
    Dim objData As cMajorGroupRec

    If m_Cache Is Nothing Then
      m_Cache = New System.Collections.Hashtable
    End If
    If m_Cache IsNot Nothing Then
      Try
        If (m_Cache.ContainsKey(iRoomNo)) Then
          objData = CType(m_Cache(iRoomNo), cMajorGroupRec)
        Else
          objData = New cMajorGroupRec
          objData.InitFromDatabase(Me)
          m_Cache.Add(iRoomNo, objData)
          Return
        End If
        objData.InitFromDatabase(Me)
      Catch ex As Exception
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Clears an existing table rather than replacing it, then feeds every row to UpdateCache. If two
  ''' rows share a group number, the later row overwrites the earlier record's fields.
  ''' </summary>
  Public Overrides Sub Cache()
    If m_Cache Is Nothing Then
      m_Cache = New System.Collections.Hashtable
    Else
      m_Cache.Clear()
    End If
    If Open("Select * from " & TableName & " Order By MajorGroupNo", True) Then
      Do While EOF = False
        UpdateCache()
        MoveNext()
      Loop
    End If
    Close()
  End Sub

  ''' <summary>
  ''' Copies the cache into a SortedList ordered by group number. It returns Nothing, not an empty
  ''' list, when the cache is unloaded or empty, because the list is only created for the first
  ''' entry.
  ''' </summary>
  Public ReadOnly Property SortedCache() As System.Collections.SortedList
    Get
      Dim objList As System.Collections.SortedList = Nothing
      If m_Cache IsNot Nothing Then
        For Each obj As System.Collections.DictionaryEntry In m_Cache
          If objList Is Nothing Then
            objList = New System.Collections.SortedList
          End If
          objList.Add(obj.Key, obj.Value)
        Next
      End If
      Return objList
    End Get
  End Property

  ''' <summary>
  ''' Loads the whole table only when no cache exists yet. Later database changes are seen only
  ''' through UpdateCache, RemoveCacheRec or another Cache call, and unknown numbers return Nothing.
  ''' </summary>
  Public Function FindCache(ByVal iOffset As Integer) As cMajorGroupRec
    If m_Cache Is Nothing Then
      Cache()
    End If
    If m_Cache.ContainsKey(iOffset) Then
      Return CType(m_Cache(iOffset), cMajorGroupRec)
    Else
      Return Nothing
    End If
  End Function

End Class
