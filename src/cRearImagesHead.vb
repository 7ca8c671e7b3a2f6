' Maps the RearImagesHead table onto the cRecordset base, describing its program entry, five
' fields and one index on Offset in shared collections that the first constructed instance fills.
' Several methods use the same query pattern: open the rows ordered by Offset, skip any row whose
' Offset is not above zero, and add Offset and Description to a list or combo with Offset as the
' item data. A shared Hashtable keyed by Offset as Long holds one cRearImagesHeadRec per row.
' Cache rebuilds it, UpdateCache adds or refreshes the current row, and FindCache, GetCache and
' SortedCache load it on first use. Option Strict Off lets several lines convert field values
' implicitly.
Option Strict Off
Option Explicit On

Imports CustomControl
Imports System.ComponentModel

Public Class cRearImagesHead
	Inherits cRecordset


    ''' <summary>
    ''' These are shared by every instance, so the field, program and index descriptions are built
    ''' once and the cache is common to all callers.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keys are boxed Long offsets and values are cRearImagesHeadRec objects; the table stays
    ''' Nothing until Cache or UpdateCache first runs.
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

	Public Sub New()

		TableName = "RearImagesHead"
        RenvaDexTableName = "RearImagesHead"

        ' Each block runs only while its shared collection is still Nothing, so later instances
        ' reuse what the first one built.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eRearImages, _
                        "Rear Images", _
                        "frmRearImages", _
                        0, True, True, True, True, False, True, True, False, "", True, "")

        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, , 6)
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, , 6, True)
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, , 40)
            AddField("Enabled", cFieldInfo.enumdbFieldType.BitField, , 1)
            AddField("ShowType", cFieldInfo.enumdbFieldType.Int, , 1)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' A single index over Offset, the column that every query here sorts by and that the
            ' cache is keyed on.
            Dim szaFields() As String = {"Offset"}
            AddIndex(1, szaFields, False)
        End If

    End Sub

    ''' <summary>
    ''' Fills a rounded list view with Offset and Description for the rows that pass the filter; the
    ''' MakeFilter text goes between the table name and ORDER BY, so it must fit that position in
    ''' the SQL.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As cProgramItems.enumProgramOptions, szFilterField As String, szFilter As String, szAppPath As String)
        Dim ThisItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szFilterStr As String = MakeFilter(szFilterField, szFilter)

        Dim szOrderField As String
        szOrderField = "Offset"

        objView.ClearItems()
        If Me.Open("SELECT Offset,Description FROM " & Me.TableName & szFilterStr & " ORDER BY " & szOrderField) Then
            Do Until Me.EOF
                ' This is a late-bound comparison under Option Strict Off; rows with Offset 0 or
                ' below are left out, so offsets 0, 1 and 2 list only 1 and 2.
                If Me.Fields(szOrderField) > 0 Then
                    ThisItem = New CustomControl.RoundedListview.RoundedListViewItem()
                    ThisItem.SubItems(1, 1) = Me.LongValue(szOrderField)
                    ThisItem.SubItems(2, 1) = Me.StringValue("Description")
                    ThisItem.ItemData = Me.LongValue(szOrderField)
                    objView.AddItem(ThisItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the query opened; Close is reached only in that branch.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        Dim ThisItem As ListBoxEx.ListBoxExItem
        objView.Items.Clear()
        If Me.Open("SELECT Offset,Description FROM " & Me.TableName & " ORDER BY Offset") Then
            Do Until Me.EOF
                If Me.LongValue("Offset") > 0 Then
                    ThisItem = New CustomControl.ListBoxEx.ListBoxExItem
                    ThisItem.SubItems(1, 1) = Me.LongValue("Offset")
                    ThisItem.SubItems(2, 1) = Me.StringValue("Description")
                    ThisItem.ItemData = Me.LongValue("Offset")
                    objView.Items.Add(ThisItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
            Return True
        End If
        Return False

    End Function

	''' <summary>
	''' BeginUpdate and EndUpdate bracket the loop so the control repaints once at the end; here
	''' Close runs even when Open failed.
	''' </summary>
	Public Sub InitListView(ByVal objView As ListView)
        Dim objItem As ListViewItem

        objView.Items.Clear()
        objView.BeginUpdate()
        If Me.Open("SELECT Offset,Description FROM " & Me.TableName & " ORDER BY Offset") Then
            Do Until Me.EOF
                If Me.LongValue("Offset") > 0 Then
                    objItem = New ListViewItem
                    ' The Long offset is converted to text implicitly, while Tag keeps the numeric
                    ' value.
                    objItem.Text = Me.LongValue("Offset")
                    objItem.Tag = Me.LongValue("Offset")
                    objItem.SubItems.Add(Me.StringValue("Description"))
                    objView.Items.Add(objItem)
                End If
                Me.MoveNext()
            Loop
        End If
        Me.Close()
        objView.EndUpdate()

	End Sub

    ''' <summary>
    ''' Shared and needs no table access; each ItemData is the eNumShowType value stored in the
    ''' ShowType column, so a selection maps straight onto m_eShowType.
    ''' </summary>
    Public Shared Sub InitShowTypeCombo(ByRef objCombo As CustomControl.ComboBoxEx)

        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 600)

		Dim objItem As ComboBoxExItem
		objItem = New ComboBoxExItem
        objItem.SubItems(1) = "Always"
        objItem.ItemData = cRearImagesHead.cRearImagesHeadRec.eNumShowType.eAlways
		objCombo.Items.Add(objItem)
		objItem = New ComboBoxExItem
        objItem.SubItems(1) = "Logged On"
        objItem.ItemData = cRearImagesHead.cRearImagesHeadRec.eNumShowType.eLoggedOn
		objCombo.Items.Add(objItem)
		objItem = New ComboBoxExItem
        objItem.SubItems(1) = "Logged Off"
        objItem.ItemData = cRearImagesHead.cRearImagesHeadRec.eNumShowType.eLoggedOff
		objCombo.Items.Add(objItem)

        objCombo.EndUpdate()
	End Sub

	Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()

        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)

        Dim objItem As CustomControl.ComboBoxExItem


        ' An empty szNoneText leaves out the none row; its ItemData of 0 cannot clash with table
        ' rows, because only offsets above zero are added below.
        If szNoneText <> "" Then
            objItem = New ComboBoxExItem
            objItem.SubItems(1) = 0
            objItem.SubItems(2) = szNoneText
            objItem.ItemData = 0
            objItem.ItemData2 = 0
            objCombo.Items.Add(objItem)
        End If

        If Me.Open("SELECT Offset,Description FROM " & Me.TableName & " ORDER BY Offset") Then
            Do Until Me.EOF
                If Me.LongValue("Offset") > 0 Then
                    objItem = New ComboBoxExItem
                    objItem.SubItems(1) = Me.LongValue("Offset")
                    objItem.SubItems(2) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue("Offset")
                    objCombo.Items.Add(objItem)
                End If
                Me.MoveNext()
            Loop
        End If
        Me.Close()
        objCombo.EndUpdate()
	End Sub

    ''' <summary>
    ''' Empties the existing table rather than replacing it, then walks every row so that
    ''' UpdateCache copies each current row into the cache.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If

        If Me.Open("Select * from " & Me.TableName & " Order By Offset") Then
            Do While Not Me.EOF
                UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    Public ReadOnly Property GetCache() As Hashtable
        Get
            If m_Cache Is Nothing Then
                Call Cache()
            End If

            If Not m_Cache Is Nothing Then
                ' Returns a shallow copy: callers can add or remove entries without touching the
                ' shared table, but the record objects themselves are shared.
                Return m_Cache.Clone
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim de As DictionaryEntry
            Dim sl As SortedList = Nothing
            Dim ht As Hashtable = Me.GetCache
            If Not ht Is Nothing Then
                For Each de In ht
                    ' The list is created only at the first entry, so an empty cache also yields
                    ' Nothing; the keys sort as Long offsets.
                    If sl Is Nothing Then sl = New SortedList
                    sl.Add(de.Key, de.Value)
                Next
            End If
            Return sl
        End Get
    End Property

    Public Function FindCache(ByVal lOffset As Long) As cRearImagesHead.cRearImagesHeadRec
        If m_Cache Is Nothing Then
            Cache()
        End If

        ' Keys were stored as Long, so a lookup by the Long parameter matches; an offset that is
        ' not present returns Nothing.
        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache.Item(lOffset)
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not m_Cache Is Nothing Then
            Dim lOffset As Long
            ' The key is the string form of Offset produced by CacheKey; CLng throws on text that
            ' is not a number.
            lOffset = CLng(szKey)
            If m_Cache.Contains(lOffset) Then
                m_Cache.Remove(lOffset)
            End If
        End If
    End Sub

	''' <summary>
	''' Plain record of one row, filled by InitFromDatabase and held in the shared cache.
	''' </summary>
	Public Class cRearImagesHeadRec
        Public m_lID As Long
		Public m_lOffset As Long
        Public m_szDescription As String
        Public m_bEnabled As Boolean
        Public m_eShowType As cRearImagesHeadRec.eNumShowType

        Enum eNumShowType
            eAlways = 0
            eLoggedOn = 1
            eLoggedOff = 2
        End Enum

		Public Sub InitFromDatabase(ByVal rst As cRecordset)
            m_lID = rst.LongValue("ID")
			m_lOffset = rst.LongValue("Offset")
            m_szDescription = rst.StringValue("Description")
            m_bEnabled = rst.BoolValue("Enabled")
            ' Option Strict Off lets the integer convert to eNumShowType without a cast.
            m_eShowType = rst.IntValue("ShowType")
		End Sub
    End Class

    ''' <summary>
    ''' Converted to String here; RemoveCacheRec turns it back into the Long used as the Hashtable
    ''' key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("Offset")
        End Get
    End Property

    Public Overrides Sub UpdateCache()
        Dim lOffset As Long
        Dim rRec As cRearImagesHeadRec

        lOffset = Me.LongValue("Offset")
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        End If

        If Not m_Cache Is Nothing Then
            ' An existing record is refreshed in place, so objects already returned by FindCache
            ' see the new values; a duplicate Offset overwrites the earlier row's data.
            If m_Cache.ContainsKey(lOffset) Then
                rRec = m_Cache.Item(lOffset)
            Else
                rRec = New cRearImagesHeadRec
                m_Cache.Add(lOffset, rRec)
            End If
            rRec.InitFromDatabase(Me)
        End If
    End Sub
End Class
