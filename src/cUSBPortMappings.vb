' Maps numbered USB port slots to device strings stored in the USBPortMappings table.
' cUSBPortMappings is a cRecordset whose constructor sets up shared field, index and program
' metadata once per process. Cache loads every row into a shared Hashtable keyed by PortNo as a
' Long, and GetPort reads only from that table, never from the database. The UI helpers always
' offer ports 1 to 20 and overlay stored device strings.
Imports CustomControl

Public Class cUSBPortMappingsRec
	Public m_lPortNo As Long
	Private m_szUSBPort As String = String.Empty

	Public Sub New()
	End Sub

	Public ReadOnly Property USBPort As String
		Get
			' Normalises a Nothing value to an empty string, so callers never receive Nothing.
			If m_szUSBPort Is Nothing Then m_szUSBPort = String.Empty
			Return m_szUSBPort
		End Get
	End Property

	Public Sub InitFromDatabase(dbRec As cRecordset)
		m_lPortNo = dbRec.LongValue("PortNo")
		m_szUSBPort = dbRec.StringValue("USBPort")
	End Sub
End Class

Public Class cUSBPortMappings
	Inherits cRecordset

	Private Shared m_FieldInfo As cCollection
	Private Shared m_CollProgramInfo As cCollection
	Private Shared m_CollIndexes As cCollection
	Private Shared m_Cache As Hashtable = Nothing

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

	Public Overrides ReadOnly Property CacheKey As String
		Get
			Return CStr(Me.Fields("PortNo"))
		End Get
	End Property

	Public Overrides Sub RemoveCacheRec(szKey As String)
		If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
			' Val parses the key text, for example "7" becomes 7. CLng then makes it a Long,
			' because the cache keys are boxed Longs and a key of another type would not match.
			Dim lKey As Long = CLng(Val(szKey))
			If m_Cache.Contains(lKey) Then
				m_Cache.Remove(lKey)
			End If
		End If
	End Sub

	Public Overrides Sub UpdateCache()
		Dim lKey As Long = CLng(Me.Fields("PortNo"))
		Dim objRec As cUSBPortMappingsRec
		If m_Cache Is Nothing Then m_Cache = New Hashtable
		If m_Cache IsNot Nothing Then
			' An existing entry is refreshed in place, so records already handed out by GetPort
			' see the new values.
			If m_Cache.ContainsKey(lKey) Then
				objRec = CType(m_Cache(lKey), cUSBPortMappingsRec)
			Else
				objRec = New cUSBPortMappingsRec
				m_Cache.Add(lKey, objRec)
			End If
			objRec.InitFromDatabase(Me)
		End If
	End Sub

	Public Overrides Sub Cache()
		If m_Cache Is Nothing Then
			m_Cache = New Hashtable
		Else
			' Clearing before the reload drops entries for rows that no longer exist in the table.
			m_Cache.Clear()
		End If
		If Me.Open("Select * from " & Me.TableName & " Order By PortNo", True) Then
			Do While Me.EOF = False
				UpdateCache()
				Me.MoveNext()
			Loop
		End If
		Me.Close()
	End Sub

	Public Function GetDeviceString(iPortNo As Integer) As String
		Dim szDevice As String = String.Empty
		' Reads the database directly rather than the cache. The result stays empty when no row
		' matches or the open fails.
		If Me.Open("Select * from " & Me.TableName & " Where PortNo=" & CStr(iPortNo), True) Then
			If Me.EOF = False Then
				szDevice = Me.StringValue("USBPort")
			End If
		End If
		Me.Close()
		Return szDevice
	End Function

	Public Shared Function GetPort(lPortNo As Long) As cUSBPortMappingsRec
		Dim objRec As cUSBPortMappingsRec
		' Until Cache or UpdateCache has run, every port gets a fresh record with an empty
		' USBPort. A cached hit returns the shared instance itself.
		If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(lPortNo) Then
			objRec = CType(m_Cache(lPortNo), cUSBPortMappingsRec)
		Else
			objRec = New cUSBPortMappingsRec
			objRec.m_lPortNo = lPortNo
		End If
		Return objRec
	End Function

	Public Sub New()
		Me.TableName = "USBPortMappings"
		' Each shared metadata collection is built only by the first instance, and later instances
		' reuse it.
		If m_CollProgramInfo Is Nothing Then
			m_CollProgramInfo = New cCollection
			Me.AddProg(cProgramItems.enumProgramOptions.eUSBPortMappings, "USB Port Mappings", "frmUSBPortMappings", 0, True, False, False, False, False, True, False, False, String.Empty, False, String.Empty)
		End If
		If m_FieldInfo Is Nothing Then
			m_FieldInfo = New cCollection
			Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
			Me.AddField("PortNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
			Me.AddField("USBPort", cFieldInfo.enumdbFieldType.StringField, 0, 140, False, String.Empty)
		End If
		If m_CollIndexes Is Nothing Then
			Dim fields(0) As String
			m_CollIndexes = New cCollection
			fields(0) = "PortNo"
			Me.AddIndex(1, fields, False)
		End If
	End Sub

	Public Sub InitCombo(ByRef objCombo As ComboBoxEx)
		Dim objItem As ComboBoxExItem
		objCombo.BeginUpdate()
		objCombo.Items.Clear()
		objCombo.AddCol(1, 900)
		For iPortNo As Integer = 1 To 20
			objItem = New ComboBoxExItem
			' Labels are zero-padded, so port 3 shows as "USB03". ItemData keeps the plain number.
			objItem.Item(1) = "USB" & iPortNo.ToString.PadLeft(2, "0"c)
			objItem.ItemData = iPortNo
			objCombo.Items.Add(objItem)
		Next
		objCombo.EndUpdate()
	End Sub

	Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As cProgramItems.enumProgramOptions, szFilterField As String, szFilter As String, szAppPath As String)
		Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
		Dim collItems As New Microsoft.VisualBasic.Collection
		Dim iPortNo As Integer

		objView.ClearItems()
		' Placeholders are built for every port so that ports without a row still appear as
		' "Unassigned".
		For I As Integer = 1 To 20
			objItem = New CustomControl.RoundedListview.RoundedListViewItem
			objItem.Item(1, 1) = "USB" & I.ToString.PadLeft(2, "0"c)
			objItem.Item(2, 1) = "Unassigned"
			objItem.ItemData = I
			collItems.Add(objItem, CStr(I))
		Next
		If Me.Open("SELECT * FROM " & Me.TableName & " ORDER BY PortNo", True) Then
			Do While Me.EOF = False
				iPortNo = CInt(Me.Fields("PortNo"))
				' Rows with an empty USBPort, or with a PortNo outside 1 to 20, leave the
				' placeholder unchanged.
				If CStr(Me.Fields("USBPort")).Length > 0 Then
					If collItems.Contains(CStr(iPortNo)) Then
						' Passing an Integer indexes the Collection by position rather than by
						' key. This matches the port number only because items were added in order
						' 1 to 20.
						objItem = CType(collItems.Item(iPortNo), CustomControl.RoundedListview.RoundedListViewItem)
						objItem.Item(2, 1) = Me.Fields("USBPort")
					End If
				End If
				Me.MoveNext()
			Loop
			Me.Close()
		End If
		' Items are shown in port order whatever order the rows came back in.
		For Each objItem In collItems
			objView.AddItem(objItem)
		Next
	End Sub
End Class

''' <summary>
''' Holds a token string with its expiry time. Nothing in this class sets or checks either value.
''' </summary>
Public Class cToken
	Public m_szToken As String = String.Empty
	Public m_dtExpire As Date

	Public Sub New()

	End Sub
End Class
