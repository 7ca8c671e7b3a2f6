' Reads and lists media prompt group headers, each a numbered group with a description, a dialog
' prompt and a Flags1 bit field. As with the detail table, its layout, program entry and index sit
' in shared collections built on first construction. A shared cache maps the group number as text
' to a cMediaPrompGroupsHeadRec: Cache reloads it from the whole table, UpdateCache adds or
' refreshes the entry for the current row, RemoveCacheRec drops one entry, and FindCache loads the
' cache on first use before looking a number up. The other methods read the table ordered by
' PromptGroupNo to fill combos and list views.
Imports CustomControl
Public Class cMediaPrompGroupsHead
   Inherits cRecordset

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

#Region "Table Creation"

   Private Shared m_FieldInfo As cCollection
   Private Shared m_CollProgramInfo As cCollection
   Private Shared m_CollIndexes As cCollection

   ''' <summary>
   ''' The shared collections are filled only while they are Nothing, so only the first instance in
   ''' the process runs these calls.
   ''' </summary>
   Public Sub New()
      TableName = "MediaPromptGroupsHead"

      If m_CollProgramInfo Is Nothing Then
         m_CollProgramInfo = New cCollection
         AddProg(cProgramItems.enumProgramOptions.eMediaPromptGroups, "Media Prompt Groups", "frmMediaPromptGroups", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
      End If


      If m_FieldInfo Is Nothing Then
         m_FieldInfo = New cCollection

         AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
         AddField("PromptGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "PromptGroupNo")
         AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
         AddField("DialogPrompt", cFieldInfo.enumdbFieldType.nVarCharField, 0, 240, False, "DialogPrompt")
         AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Flags1")
      End If

      If m_CollIndexes Is Nothing Then
         m_CollIndexes = New cCollection
         Dim arrstrKeyfields() As String = {"PromptGroupNo"}
         AddIndex(1, arrstrKeyfields, False)
      End If
   End Sub
#End Region

   ''' <summary>
   ''' The control is cleared first and only Flags1 gets text, for flag 1, so any other field name
   ''' leaves the control with no descriptions.
   ''' </summary>
   Public Sub InitFlagDescriptions(ByVal szField As String, ByRef objControl As FlagsControl)
      objControl.ClearFlagDescriptions()
      Select Case szField
         Case "Flags1"
            objControl.FlagText(1) = "Only If Loyalty Card Not Used"
      End Select
   End Sub

#Region "Cache"
   ''' <summary>
   ''' Shared by all instances, keyed by PromptGroupNo as text, and Nothing until Cache or
   ''' UpdateCache first creates it.
   ''' </summary>
   Private Shared m_Cache As cCollection = Nothing

   Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
      ' A null or empty key, a cache that was never loaded, or a key that is not present all leave
      ' the cache unchanged.
      If szKey Is Nothing = False AndAlso szKey.Length > 0 Then
         If m_Cache Is Nothing = False Then
            If m_Cache.Contains(szKey) = True Then
               m_Cache.Remove(szKey)
               Exit Sub
            End If
         End If
      End If

   End Sub

   ''' <summary>
   ''' Built from the same column UpdateCache uses, so it names this row's cache entry, for example
   ''' when passed to RemoveCacheRec.
   ''' </summary>
   Public Overrides ReadOnly Property CacheKey() As String
      Get
         Return Fields("PromptGroupNo")
      End Get
   End Property

   Public Overrides Sub UpdateCache()
      Dim szKey As String
      Dim objCacheRec As cMediaPrompGroupsHeadRec

      ' The recordset must be positioned on a row; group number 12 gives key "12", the same text
      ' FindCache builds from its argument.
      szKey = Fields("PromptGroupNo")
      If m_Cache Is Nothing Then
         m_Cache = New cCollection
      End If

      If m_Cache Is Nothing = False Then
         ' An existing entry is refreshed in place, so objects already returned by FindCache see
         ' the new values.
         If m_Cache.Contains(szKey) = True Then
            objCacheRec = CType(m_Cache.Item(szKey), cMediaPrompGroupsHeadRec)
         Else
            objCacheRec = New cMediaPrompGroupsHeadRec
            m_Cache.AddItem(szKey, objCacheRec)
         End If
         objCacheRec.InitFromDatabase(Me)
      End If

   End Sub


   Public Overrides Sub Cache()
      ' Caches an entire recordset
      If m_Cache Is Nothing = False Then
         ' The old cache is thrown away so that rows deleted from the table do not remain in it.
         m_Cache.Clear()
         m_Cache = Nothing
      End If
      m_Cache = New cCollection

      ' If Open fails, the cache stays empty but not Nothing, so FindCache will not try to load it
      ' again and every lookup returns Nothing.
      If Open("Select * from " & Me.TableName & " order by PromptGroupNo", True) = True Then
         ' Load each record and save the key points
         While Me.EOF = False
            UpdateCache()
            MoveNext()
         End While
      End If
      ' Close runs even when Open failed.
      Close()
   End Sub

   Public Function FindCache(ByVal lOffset As Long) As cMediaPrompGroupsHeadRec
      ' The first lookup loads the whole table into the cache.
      If m_Cache Is Nothing = True Then
         Cache()
      End If
      Dim szKey As String
      Dim objCacheRec As cMediaPrompGroupsHeadRec

      ' Converts the number to the same text form UpdateCache uses, e.g. 12 becomes "12"; a number
      ' with no cached row gives Nothing.
      szKey = CStr(lOffset)
      If m_Cache.Contains(szKey) = True Then
         objCacheRec = CType(m_Cache.Item(szKey), cMediaPrompGroupsHeadRec)
         Return objCacheRec
      End If
      Return Nothing
   End Function
#End Region


   Public Function GetDescription(ByVal lOffset As Long) As String
      ' When Find locates no row with this number, a fallback such as "Prompt Group 12" is
      ' returned instead of an empty description.
      If Me.Find("PromptGroupNo = " & CStr(lOffset), False) Then
         Return Fields("Description")
      Else
         Return "Prompt Group " & CStr(lOffset)
      End If
   End Function

   ''' <summary>
   ''' Copy of one header row, filled by UpdateCache and handed out by FindCache.
   ''' </summary>
   Public Class cMediaPrompGroupsHeadRec
      Public m_lPromptGroupNo As Long
      Public m_szDescription As String = String.Empty
      Public m_bNotForModifiedPlus As Boolean
      Public m_szPrompt As String = String.Empty
      Public m_bOnlyIfLoyaltyCardNotUsed As Boolean

      Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
         m_lPromptGroupNo = dbRec.Fields("PromptGroupNo")
         m_szDescription = dbRec.Fields("Description")
         m_szPrompt = dbRec.Fields("DialogPrompt")

         Dim lFlags As Long = dbRec.Fields("Flags1")

         ' bOnlyIfLoyaltyCardNotUsed = 0x1,
         cRecordset.ConvertDecimalToFlag(lFlags, m_bOnlyIfLoyaltyCardNotUsed)
      End Sub
   End Class

   
   ''' <summary>
   ''' When szNoneText is given, an entry with number 0 and item data 0 goes first, followed by
   ''' every row in PromptGroupNo order with the number in column 1 and the description in column 2.
   ''' </summary>
   Public Sub InitCombo(ByRef objCombo As ComboBoxEx, Optional ByVal szNoneText As String = "")
      objCombo.BeginUpdate()
      objCombo.Items.Clear()

      objCombo.AddCol(1, 26)
      objCombo.AddCol(2, 120)
      Dim item As ComboBoxExItem
      If szNoneText <> String.Empty Then
         item = New ComboBoxExItem
         item(1) = 0
         item(2) = szNoneText
         item.ItemData = 0
         objCombo.Items.Add(item)
      End If

      If Open("SELECT PromptGroupNo,Description FROM " & Me.TableName & " ORDER BY PromptGroupNo", True) = True Then
         While Me.EOF = False
            item = New ComboBoxExItem
            item(1) = LongValue("PromptGroupNo")
            item(2) = StringValue("Description")
            item.ItemData = LongValue("PromptGroupNo")
            objCombo.Items.Add(item)
            Me.MoveNext()
         End While
      End If
      ' Close and EndUpdate run even when Open fails, which leaves the combo holding at most the
      ' none entry.
      Close()
      objCombo.EndUpdate()
   End Sub

   ''' <summary>
   ''' Same fill as the ComboBoxEx overload, for ComboBoxEx2; a change to one needs the same change
   ''' in the other to keep both combos alike.
   ''' </summary>
   Public Sub InitCombo(ByRef objCombo As ComboBoxEx2, Optional ByVal szNoneText As String = "")
      objCombo.BeginUpdate()
      objCombo.Items.Clear()

      objCombo.AddCol(1, 26)
      objCombo.AddCol(2, 120)
      Dim item As ComboBoxExItem
      If szNoneText <> String.Empty Then
         item = New ComboBoxExItem
         item(1) = 0
         item(2) = szNoneText
         item.ItemData = 0
         objCombo.Items.Add(item)
      End If

      If Open("SELECT PromptGroupNo,Description FROM " & Me.TableName & " ORDER BY PromptGroupNo", True) = True Then
         While Me.EOF = False
            item = New ComboBoxExItem
            item(1) = LongValue("PromptGroupNo")
            item(2) = StringValue("Description")
            item.ItemData = LongValue("PromptGroupNo")
            objCombo.Items.Add(item)
            Me.MoveNext()
         End While
      End If
      Close()
      objCombo.EndUpdate()
   End Sub

   ''' <summary>
   ''' Unlike InitCombo, this adds no none entry, uses wider columns, does no BeginUpdate or
   ''' EndUpdate, and calls Close only when Open succeeded.
   ''' </summary>
   Public Sub FillCombo(ByRef cCombo As ComboBoxEx)
      cCombo.Items.Clear()
      cCombo.AddCol(1, 20)
      cCombo.AddCol(2, 150)

      If Open("SELECT PromptGroupNo,Description FROM " & Me.TableName & " ORDER BY PromptGroupNo", True) = True Then
         While Me.EOF = False
            Dim item As ComboBoxExItem = New ComboBoxExItem
            item(1) = LongValue("PromptGroupNo")
            item(2) = StringValue("Description")
            item.ItemData = LongValue("PromptGroupNo")
            cCombo.Items.Add(item)
            Me.MoveNext()
         End While
         Close()
      End If
   End Sub

   Public Function InitListView(ByRef objView As ListBoxEx) As Boolean
      objView.Items.Clear()

      ' Rows with PromptGroupNo of 0 or below are left out, and the result is True even when Open
      ' fails.
      If Open("SELECT PromptGroupNo,Description FROM " & TableName & " ORDER BY PromptGroupNo", False) Then
         While EOF = False
            If LongValue("PromptGroupNo") > 0 Then
               Dim item As New ListBoxEx.ListBoxExItem
               item(1, 1) = LongValue("PromptGroupNo")
               item(2, 1) = StringValue("Description")
               item.ItemData = LongValue("PromptGroupNo")
               objView.Items.Add(item)
            End If
            MoveNext()
         End While
         Close()
      End If
      Return True
   End Function

   Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
      Dim item As RoundedListview.RoundedListViewItem
      Dim szFilt As String
      Dim szOrderBy As String
      objView.ClearItems()
      ' The text MakeFilter returns is placed directly between the table name and ORDER BY in the
      ' query.
      szFilt = MakeFilter(szFilterField, szFilter)
      szOrderBy = "PromptGroupNo"
      If Open("SELECT PromptGroupNo,Description FROM " & TableName & szFilt & " ORDER BY " & szOrderBy, True) = True Then
         While EOF = False
            ' As in InitListView, group numbers of 0 or below are not listed.
            If LongValue(szOrderBy) > 0 Then
               item = New RoundedListview.RoundedListViewItem
               item(1, 1) = LongValue(szOrderBy)
               item(2, 1) = StringValue("Description")
               item.ItemData = LongValue(szOrderBy)
               objView.AddItem(item)
            End If
            MoveNext()
         End While
         Close()
      End If
   End Sub


End Class
