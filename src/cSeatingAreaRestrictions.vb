' Manages the SeatingAreaRestrictions table, whose rows pair a restriction type and a type offset
' with a seating area in which that item is prohibited. Rows are cached in a shared Hashtable
' keyed "type:offset:area". Cache loads it on the first GetRestrictions or IsAllowed call,
' UpdateCache adds or refreshes one entry from the current row, and ClearCache, RemoveCache and
' RemoveCacheRec drop entries after deletes. InitListView and SaveListView drive an editor list of
' every seating area with a Prohibit toggle, saving by deleting and reinserting rows. The class
' also implements cRecordset's import, cleanup and cache hooks.
Imports System.Drawing
Imports CustomControl
Imports CustomControl.RoundedListview


Public Class cSeatingAreaRestrictions
	Inherits cRecordset

	''' <summary>
	''' Field, program and index definitions are shared by all instances and built once, by the
	''' first constructor call.
	''' </summary>
	Private Shared m_FieldInfo As cCollection
	Private Shared m_CollProgramInfo As cCollection
	Private Shared m_CollIndexes As cCollection
	Private m_bWantDescription As Boolean

	''' <summary>
	''' Shared by every instance and Nothing until first filled. Entries are
	''' cSeatingAreaRestrictionsRec objects keyed RestrictionType:TypeOffset:SeatingArea.
	''' </summary>
	Private Shared m_Cache As Hashtable = Nothing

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
	Public Property WantDescription() As Boolean
		Get
			Return m_bWantDescription
		End Get
		Set(ByVal Value As Boolean)
			m_bWantDescription = Value
		End Set
	End Property


	''' <summary>
	''' Deletes the rows matched by the program's where clause, then drops that program's
	''' restriction type from the cache so stale entries are not served. If the delete fails it
	''' returns False and leaves the cache untouched.
	''' </summary>
	Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
		Dim bOK As Boolean
		'
		If Me.Execute("Delete From " & Me.TableName & " WHERE " & objProgInfo.szWhereClause, True) Then
			' We have saved the records - Update caches
			Select Case objProgInfo.ProgramNo
				Case cProgramItems.enumProgramOptions.eMedias
					ClearCache(cSeatingAreaRestrictionsRec.eNumRestrictionTypes.eMedias)
				Case cProgramItems.enumProgramOptions.eAdjustMents
					ClearCache(cSeatingAreaRestrictionsRec.eNumRestrictionTypes.eAdjustments)
			End Select
			bOK = True
		Else
			bOK = False
		End If
		Return bOK
	End Function

	Public Function AddRestriction(ByVal eType As cSeatingAreaRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long, ByVal iSeatingArea As Integer) As Boolean
		Dim bSaved As Boolean

		' Inserts a row only when no identical type, offset and area row exists, so a repeat call
		' returns False instead of adding a duplicate. False is also returned when the query
		' cannot be opened.
		If Me.Open("Select * From " & Me.TableName & " WHERE RestrictionType = " & eType & " AND TypeOffset = " & lOffset & " AND SeatingArea = " & iSeatingArea, False) Then
			If Me.EOF Then
				AddNew()
				Me.Fields("RestrictionType") = eType
				Me.Fields("TypeOffset") = lOffset
				Me.Fields("SeatingArea") = iSeatingArea
				bSaved = Me.Update
			End If
		End If
		Close()
		Return bSaved
	End Function

	''' <summary>
	''' Returns the cached records for one type and offset across all seating areas, loading the
	''' cache on first use. An empty list means no area has a row.
	''' </summary>
	Public Function GetRestrictions(ByVal eType As cSeatingAreaRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long) As ArrayList
		Dim obj As cSeatingAreaRestrictionsRec = Nothing
		Dim arr As ArrayList = New ArrayList
		Dim de As DictionaryEntry

		If m_Cache Is Nothing Then
			Cache()
		End If
		If Not m_Cache Is Nothing Then
			For Each de In m_Cache
				obj = de.Value
				If Not obj Is Nothing Then
					If obj.m_eRestrictionType = eType And obj.m_lTypeOffset = lOffset Then
						arr.Add(obj)
					End If
				End If
			Next
		End If
		Return arr
	End Function


	''' <summary>
	''' Imports one line whose fields are separated by Chr(3), in the same order as arrFields. A
	''' line whose field count differs is ignored, and each accepted line becomes a new row.
	''' </summary>
	Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
		Dim s() As String
		Dim objFieldInfo As cFieldInfo
		Dim i As Integer
		Dim UBoundStock As Integer
		Dim szField As String
		Dim szDate As String
		Dim szTime As String
		Dim szDateFields() As String
		Dim szTimeFields() As String
		Dim iDay As Integer
		Dim iMonth As Integer
		Dim iYear As Integer
		Dim iHour As Integer
		Dim iMinute As Integer
		Dim iSecond As Integer
		Dim dtDate As DateTime

		If Not szLine Is Nothing AndAlso szLine.Length > 0 Then
			s = szLine.Split(Chr(3))
			szField = String.Empty
			If s.Length = arrFields.Count Then
				'
				If Me.Open("Select * From " & Me.TableName & " WHERE ID = -1", False) Then
					If Me.RecordCount <= 1 Then
						If Me.EOF Then
							Me.AddNew()
						Else
							Me.Edit()
						End If
						For i = 0 To arrFields.Count - 1
							objFieldInfo = arrFields(i)
							If Not objFieldInfo Is Nothing Then
								szField = s(i)
								Select Case objFieldInfo.Type
									Case cFieldInfo.enumdbFieldType.DateTime
										' Got date time field
										szDateFields = szField.Split(" "c)
										If Not szDateFields Is Nothing AndAlso szDateFields.Length = 2 Then
											szDate = szDateFields(0)
											szTime = szDateFields(1)
											szTimeFields = szTime.Split(":"c)
											szDateFields = szDate.Split("/"c)
											If Not szDateFields Is Nothing AndAlso szDateFields.Length = 3 Then
												' A part that fails to convert skips the field and
												' leaves it unset.
												Try
													iYear = CType(szDateFields(0), Integer)
												Catch excp As Exception
													Continue For
												End Try
												Try
													iMonth = CType(szDateFields(1), Integer)
												Catch excp As Exception
													Continue For
												End Try
												Try
													iDay = CType(szDateFields(2), Integer)
												Catch excp As Exception
													Continue For
												End Try
											End If
											If Not szTimeFields Is Nothing AndAlso szTimeFields.Length = 3 Then
												Try
													iHour = CType(szTimeFields(0), Integer)
												Catch excp As Exception
													Continue For
												End Try
												Try
													iMinute = CType(szTimeFields(1), Integer)
												Catch excp As Exception
													Continue For
												End Try
												Try
													iSecond = CType(szTimeFields(2), Integer)
												Catch excp As Exception
													Continue For
												End Try
											End If
											dtDate = cUtilities.MakeDate(iYear, iMonth, iDay, iHour, iMinute, iSecond)
											Me.Fields(objFieldInfo.FieldName) = dtDate
										End If
									Case cFieldInfo.enumdbFieldType.BitField
										' Only the text "1" counts as true; anything else,
										' including an empty field, is stored as False.
										If s(i) = "1" Then
											Me.Fields(objFieldInfo.FieldName) = True
										Else
											Me.Fields(objFieldInfo.FieldName) = False
										End If
									Case Else
										Me.Fields(objFieldInfo.FieldName) = szField
								End Select
							End If
						Next
						Me.Update()
					End If
				End If
				Me.Close()
			End If
		End If
	End Sub

	''' <summary>
	''' Removes every entry of one restriction type by key prefix. The colon after the type keeps
	''' type 1 from also matching keys of type 11. Keys are gathered first because a Hashtable
	''' cannot be changed while it is being enumerated.
	''' </summary>
	Public Sub ClearCache(ByVal eType As cSeatingAreaRestrictionsRec.eNumRestrictionTypes)
		Dim szKey As String
		Dim arr As ArrayList = New ArrayList

		Dim de As DictionaryEntry
		If Not m_Cache Is Nothing Then
			For Each de In m_Cache
				szKey = de.Key
				If Not szKey Is Nothing AndAlso szKey.StartsWith(eType & ":") Then
					arr.Add(szKey)
				End If
			Next
		End If
		For Each szKey In arr
			If m_Cache.ContainsKey(szKey) Then m_Cache.Remove(szKey)
		Next
	End Sub


	''' <summary>
	''' Every instance uses the same table. The shared definitions are built only while still
	''' Nothing, so only the first construction adds them.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Me.TableName = "SeatingAreaRestrictions"

		If m_CollProgramInfo Is Nothing Then
			m_CollProgramInfo = New cCollection
			' Each import program covers one restriction type, filtered by RestrictionType=1 for
			' adjustments and RestrictionType=2 for medias.
			Me.AddProg(cProgramItems.enumProgramOptions.eAdjustMents, "AdjustmentSeatRestrictions", String.Empty, 0, True, False, True, True, True, True, True, False, "RestrictionType=1", True, "RestrictionType=1")
			Me.AddProg(cProgramItems.enumProgramOptions.eMedias, "MediaSeatRestrictions", String.Empty, 0, True, False, True, True, True, True, True, False, "RestrictionType=2", True, "RestrictionType=2")
		End If

		If m_FieldInfo Is Nothing Then
			m_FieldInfo = New cCollection
			Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
			Me.AddField("RestrictionType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RestrictionType")
			Me.AddField("TypeOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "TypeOffset")
			Me.AddField("SeatingArea", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "SeatingArea")
		End If
		If m_CollIndexes Is Nothing Then
			m_CollIndexes = New cCollection
			Dim arr(1) As String
			arr(0) = "RestrictionType"
			arr(1) = "TypeOffset"
			' The index covers restriction type and offset, the pair that the deletes and the
			' editor query filter on.
			Me.AddIndex(1, arr, False)
		End If
	End Sub

	''' <summary>
	''' Removes rows with a restriction type below 1, then removes duplicate type, offset and area
	''' triples, keeping the row with the lowest ID.
	''' </summary>
	Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
		Dim idsToCheck As New Hashtable
		Dim delList As New ArrayList
		Dim szSortKey As String
		Dim objRec As cRecordset
		Dim i As Integer


		Me.DeleteALL("RestrictionType < 1")

		objRec = Me
		If objRec.Open("Select * from " & Me.TableName & " order by ID", True) Then
			While Not objRec.EOF
				szSortKey = objRec.LongValue("RestrictionType") & ":" & _
					objRec.LongValue("TypeOffset") & ":" & _
					objRec.LongValue("SeatingArea")

				' Rows arrive in ID order, so the first row seen for a triple is kept. For
				' example, IDs 5 and 9 both keyed 1:3:2 keep 5 and queue 9 for deletion.
				If Not idsToCheck.ContainsKey(szSortKey) Then
					idsToCheck.Add(szSortKey, Nothing)
				Else
					delList.Add(objRec.Fields("ID"))
				End If
				Me.MoveNext()

			End While
		End If
		Me.Close()

		' Deletes run after the scan is closed, so the recordset is not altered while it is being
		' walked.
		For i = 0 To delList.Count - 1
			Me.DeleteALL("ID=" & delList(i))
		Next

	End Sub

	Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
		Dim oHash As Hashtable
		oHash = m_Cache
		If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not oHash Is Nothing AndAlso oHash.Contains(szKey) Then
			oHash.Remove(szKey)
		End If
	End Sub


	''' <summary>
	''' Uses the same key format that UpdateCache builds, so RemoveCacheRec can locate the entry for
	''' the current row.
	''' </summary>
	Public Overrides ReadOnly Property CacheKey() As String
		Get
			Return Me.LongValue("RestrictionType") & ":" & _
					Me.LongValue("TypeOffset") & ":" & _
					Me.LongValue("SeatingArea")
		End Get
	End Property

	''' <summary>
	''' Drops cached entries for one type and offset across every seating area, matching a delete of
	''' those rows from the table.
	''' </summary>
	Private Sub RemoveCache(ByVal lTypeOffset As Long, ByVal eType As cSeatingAreaRestrictionsRec.eNumRestrictionTypes)
		Dim obj As cSeatingAreaRestrictionsRec
		Dim item As DictionaryEntry
		Dim szKey As String
		Dim arr As ArrayList

		If Not m_Cache Is Nothing Then
			arr = New ArrayList

			For Each item In m_Cache
				obj = item.Value
				If Not obj Is Nothing AndAlso (obj.m_eRestrictionType = eType And obj.m_lTypeOffset = lTypeOffset) Then
					' We need to remove this
					szKey = item.Key
					arr.Add(szKey)
				End If
			Next
			For Each szKey In arr
				m_Cache.Remove(szKey)
			Next
		End If

	End Sub
	''' <summary>
	''' Builds the key from the current row and refreshes the existing cached object in place when
	''' one is present. References already handed out by GetRestrictions then see the new values.
	''' </summary>
	Public Overrides Sub UpdateCache()
		Dim obj As cSeatingAreaRestrictionsRec
		Dim szKey As String

		szKey = Me.LongValue("RestrictionType") & ":" & _
				   Me.LongValue("TypeOffset") & ":" & _
				   Me.LongValue("SeatingArea")

		If m_Cache Is Nothing Then
			m_Cache = New Hashtable
		End If
		If Not m_Cache Is Nothing Then

			If m_Cache.ContainsKey(szKey) Then
				obj = m_Cache.Item(szKey)
			Else
				obj = New cSeatingAreaRestrictionsRec
				m_Cache.Add(szKey, obj)
			End If

			obj.InitFromDatabase(Me)
		End If
	End Sub

	''' <summary>
	''' Rebuilds the whole cache from the table. An existing Hashtable is cleared first, so entries
	''' for removed rows do not survive.
	''' </summary>
	Public Overrides Sub Cache()
		If m_Cache Is Nothing Then
			m_Cache = New Hashtable
		Else
			m_Cache.Clear()
		End If

		If Me.Open("Select * From " & Me.TableName, True) Then
			While Not Me.EOF
				Me.UpdateCache()
				Me.MoveNext()
			End While
		End If
		Me.Close()
	End Sub

	Public Class cIsAllowedResult
		Public m_bOK As Boolean
		Public m_szError As String
	End Class
	''' <summary>
	''' An offset of zero or less is always allowed. Otherwise a cached row for the same type,
	''' offset and area marks the item as prohibited. The message names the area by its description
	''' when cSeatingAreas has it cached, and by its number otherwise.
	''' </summary>
	Public Function IsAllowed(ByVal eType As cSeatingAreaRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long, ByVal lSeatingArea As Long) As cIsAllowedResult
		Dim obj As cSeatingAreaRestrictionsRec = Nothing
		Dim de As DictionaryEntry
		Dim ret As cIsAllowedResult

		ret = New cIsAllowedResult
		ret.m_szError = String.Empty
		ret.m_bOK = True

		If lOffset > 0 Then
			If m_Cache Is Nothing Then
				Cache()
			End If
			Dim oSTrans As cSeatingAreasRec
			Dim oSeatingAreas As cSeatingAreas = New cSeatingAreas

			If Not m_Cache Is Nothing Then
				For Each de In m_Cache
					obj = de.Value
					If Not obj Is Nothing Then
						If obj.m_eRestrictionType = eType And obj.m_lTypeOffset = lOffset And obj.m_iSeatingArea = lSeatingArea Then
							oSTrans = oSeatingAreas.FindCache(obj.m_iSeatingArea)
							ret.m_bOK = False
							If Not oSTrans Is Nothing Then
								ret.m_szError = "Not Allowed In Seating Area " & oSTrans.Description
							Else
								ret.m_szError = "Not Allowed In Seating Area " & obj.m_iSeatingArea
							End If
						End If
					End If
				Next
			End If

		End If

		IsAllowed = ret

	End Function

	''' <summary>
	''' Updates the text of the named sub-item, or appends a new named sub-item when that key is
	''' absent.
	''' </summary>
	Private Sub UpdateSubItem(ByVal cItem As System.Windows.Forms.ListViewItem, ByVal szKey As String, ByVal szText As String)
		If cItem.SubItems.ContainsKey(szKey) Then
			cItem.SubItems(szKey).Text = szText
		Else
			Dim subItem As New System.Windows.Forms.ListViewItem.ListViewSubItem
			subItem.Text = szText
			subItem.Name = szKey
			cItem.SubItems.Add(subItem)
		End If
	End Sub

	''' <summary>
	''' Acts on the first selected item only and does nothing when none is selected.
	''' </summary>
	Public Sub RemoveSelectedItem(ByVal objListView As System.Windows.Forms.ListView)
		Dim cItem As System.Windows.Forms.ListViewItem

		If objListView.SelectedItems.Count = 0 Then
			Exit Sub
		End If
		cItem = objListView.SelectedItems(0)
		If Not cItem Is Nothing Then
			RemoveItem(cItem, objListView)
		End If
	End Sub

	''' <summary>
	''' Removes the item from the list control only; the table and the cache are unchanged.
	''' </summary>
	Public Sub RemoveItem(ByVal cItem As System.Windows.Forms.ListViewItem, ByVal objListView As System.Windows.Forms.ListView)
		If Not cItem Is Nothing Then
			objListView.Items.Remove(cItem)
		End If
	End Sub

	Public Function DeleteRestriction(ByVal eType As cSeatingAreaRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long) As Boolean
		Dim bDeleted As Boolean = False

		' Cache entries are dropped only when the delete succeeds, which keeps the cache in step
		' with the table.
		If Me.Execute("Delete From " & Me.TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType, False) Then
			bDeleted = True
			RemoveCache(lOffset, eType)
		End If
		Return bDeleted
	End Function

	''' <summary>
	''' Saves by replacing: all rows for the type and offset are deleted, then one row is added for
	''' each item whose toggle is on. A failed insert sets the result to False but later items are
	''' still saved. A failed delete saves nothing.
	''' </summary>
	Public Function SaveListView(ByVal lOffset As Long, ByVal objListView As RoundedListview, ByVal eType As cSeatingAreaRestrictionsRec.eNumRestrictionTypes) As Boolean
		Dim bSaveOK As Boolean = True
		Dim i As Integer

		Dim obj As RoundedListview.RoundedListViewItem
		Dim objRestriction As cSeatingAreasRec

		If Me.Execute("Delete From " & Me.TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType, False) Then
			RemoveCache(lOffset, eType)
			For i = 0 To objListView.Items.Count - 1
				obj = objListView.Items(i)
				objRestriction = obj.ItemData
				If Not objRestriction Is Nothing And obj.ToggleState Then
					' We need to add this restriction
					Me.Open("Select * From " & Me.TableName & " Where ID=-1", False)
					AddNew()
					Me.Fields("RestrictionType") = eType
					Me.Fields("TypeOffset") = lOffset
					Me.Fields("SeatingArea") = objRestriction.AreaNo
					If Not Me.Update Then
						bSaveOK = False
					End If
					Me.Close()
				End If
			Next
		Else
			bSaveOK = False
		End If
		Return bSaveOK
	End Function

	''' <summary>
	''' Fills the editor with every seating area ordered by area number, turning the Prohibit toggle
	''' on for areas that already have a row for this type and offset. It reads the table directly
	''' rather than the cache.
	''' </summary>
	Public Sub InitListView(ByVal lOffset As Long, ByVal objListView As RoundedListview, ByVal eType As cSeatingAreaRestrictionsRec.eNumRestrictionTypes)
		Dim objSNRestrict As cSeatingAreaRestrictionsRec
		Dim objSeatingArea As cSeatingAreasRec
		Dim objSeatingAreas As cSeatingAreas
		Dim objSeatAreaItem As RoundedListview.RoundedListViewItem
		Dim arrRestricted As Hashtable

		objListView.ClearItems()
		objListView.AddCol(1, 1, 50, StringAlignment.Near, "No")
		objListView.AddCol(2, 1, 250, StringAlignment.Near, "Description")
		objListView.AddCol(3, 1, 100, StringAlignment.Near, "Prohibit")
		objListView.ItemPadding = 10
		objListView.MultiToggleMode = True
		objListView.SetToggleCol(3, "Prohibit", String.Empty)
		objListView.Items.Clear()

		arrRestricted = New Hashtable
		If Me.Open("Select * From " & Me.TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & eType, False) Then
			While Not Me.EOF
				objSNRestrict = New cSeatingAreaRestrictionsRec
				objSNRestrict.InitFromDatabase(Me)
				' Duplicate rows for the same area are collapsed, since only whether an area has a
				' row decides its toggle.
				If Not arrRestricted.ContainsKey(objSNRestrict.m_iSeatingArea) Then
					arrRestricted.Add(objSNRestrict.m_iSeatingArea, objSNRestrict)
				End If
				Me.MoveNext()
			End While
		End If
		Me.Close()

		objSeatingAreas = New cSeatingAreas
		If objSeatingAreas.Open("Select * From SeatingAreas Order By AreaNo", False) Then
			While Not objSeatingAreas.EOF
				objSeatingArea = New cSeatingAreasRec
				objSeatingArea.InitFromDatabase(objSeatingAreas)
				objSeatAreaItem = New RoundedListview.RoundedListViewItem
				objSeatAreaItem.Item(1, 1) = objSeatingArea.AreaNo
				objSeatAreaItem.Item(2, 1) = objSeatingArea.Description
				objSeatAreaItem.ItemData = objSeatingArea
				If arrRestricted.ContainsKey(objSeatingArea.AreaNo) Then
					objSeatAreaItem.ToggleState = True
				Else
					objSeatAreaItem.ToggleState = False
				End If
				objListView.AddItem(objSeatAreaItem)
				objSeatingAreas.MoveNext()
			End While
		End If
		objSeatingAreas.Close()
	End Sub
End Class
