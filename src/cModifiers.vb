' Wraps the Modifiers table on top of cRecordset. The constructor builds the field, program and
' index metadata once and stores it in shared collections, so every instance reports the same
' objects. A shared Hashtable keyed by ModifierNo holds cModifiersRec objects: Cache and
' UpdateCache fill it, and FindCache, GetCache and SortedCache read it. The other methods each
' open a query, walk the rows with EOF and MoveNext, then Close. They use this to seed a default
' row, print a report, or fill combo boxes and list views.
Option Explicit On

Public Class cModifiers
    Inherits cRecordset

    ''' <summary>
    ''' Shared metadata, built by the first instance's constructor and returned unchanged by the
    ''' overridden properties on every instance.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Integer ModifierNo mapped to cModifiersRec. It stays Nothing until Cache or UpdateCache
    ''' first runs.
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

    ''' <summary>
    ''' Each shared collection is created just before its Add calls, so later instances see a
    ''' non-Nothing collection and skip that block.
    ''' </summary>
    Public Sub New()
        TableName = "Modifiers"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eModifiers, "Modifiers", "frmModifers", 18, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("ModifierNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "ModifierNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("Factor", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "Factor")
            AddField("ItemPrefix", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "ItemPrefix")
            AddField("ItemSuffix", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "ItemSuffix")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 holds just ModifierNo. PrintProgram reads it back through GetIndexFields(1)
            ' to choose its sort column.
            AddIndex(1, New String() {"ModifierNo"}, False)
        End If
    End Sub

    ''' <summary>
    ''' Loads the cache on first use and returns a shallow Hashtable clone. Callers can add or
    ''' remove keys without touching the shared table, but the cModifiersRec values are the same
    ''' objects held in the cache.
    ''' </summary>
    Public Function GetCache() As Hashtable
        If m_Cache Is Nothing Then
            Cache()
        End If
        If Not m_Cache Is Nothing Then
            Return DirectCast(m_Cache.Clone, Hashtable)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Copies the cloned cache into a SortedList, so entries come out in ascending Integer
    ''' ModifierNo order. The list is only created when the first entry arrives, so an empty cache
    ''' yields Nothing rather than an empty list.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim objHashtable As Hashtable
            Dim oEntry As DictionaryEntry
            Dim lResult As SortedList = Nothing

            objHashtable = GetCache()
            If Not objHashtable Is Nothing Then
                For Each oEntry In objHashtable
                    If lResult Is Nothing Then
                        lResult = New SortedList
                    End If
                    lResult.Add(oEntry.Key, oEntry.Value)
                Next
            End If
            Return lResult
        End Get
    End Property

    ''' <summary>
    ''' Seeds ModifierNo 1 "Normal" with Factor 1, but only when the table has no rows. It works
    ''' through a separate cModifiers instance, and the Find check stops a second ModifierNo 1 being
    ''' added.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        Dim objRec As cModifiers = Nothing

        If GetRecordCount() = 0 Then
            objRec = New cModifiers
            If Not objRec.Find("ModifierNo=1", False) Then
                objRec.AddNew()
                objRec.Fields("ModifierNo") = 1
                objRec.Fields("Description") = "Normal"
                objRec.Fields("Factor") = 1
                objRec.Update()
            End If
            objRec.Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds a bold 12-point title, a dashed line, then a three-column header with Factor
    ''' right-aligned through StringAlignment.Far. After that comes one line per record, followed by
    ''' a closing dashed line. One cModifiersRec is refilled for each row instead of creating a new
    ''' one. The function returns True even when objReportView is Nothing or the query fails.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cRecordset.cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        Dim objEcrRec As cModifiersRec = New cModifiersRec
        Dim Cols As Boolean() = {True, True, True}
        Dim tabStops() As String
        Dim Fields() As String

        If Not objReportView Is Nothing Then
            ReDim tabStops(0)
            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            tabStops(0) = objProg.Description & " Program"
            objReportView.AddLine(tabStops, String.Empty, 12, FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.AutoColumnWidths, False)
            objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.SingleDashes, False)

            objReportView.ClearCols()
            objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(3, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, 8, cGlobalOptions.GetOption.m_ReportFontName))
            ReDim tabStops(2)
            tabStops(0) = "No."
            tabStops(1) = "Description"
            tabStops(2) = "Factor"
            objReportView.AddLine(tabStops, String.Empty, -1, FontStyle.Bold, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.SingleDashes, False)
            objReportView.AddUnderLine(Cols, String.Empty, 0, FontStyle.Bold, True)

            Fields = GetIndexFields(1)
            ' Fields(0) is "ModifierNo" from index 1, so rows print in modifier-number order.
            If Open("Select * From " & Me.TableName & " Order By " & Fields(0), True) Then
                Do While Not EOF()
                    objEcrRec.InitFromDatabase(Me)
                    ReDim tabStops(2)
                    tabStops(0) = CStr(objEcrRec.ModifierNo)
                    tabStops(1) = objEcrRec.Description
                    tabStops(2) = CStr(objEcrRec.Factor)
                    objReportView.AddLine(tabStops, String.Empty, -1, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.SingleDashes, False)
                    MoveNext()
                Loop
                objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, CustomControl.ReportViewLine.enumPrinterLineTypes.SingleDashes, False)
                objReportView.autoCalcWidths()
            End If
            ' Runs whether or not Open succeeded.
            Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the shared cache from every row. An existing table is cleared rather than replaced,
    ''' so the same Hashtable object stays in use. UpdateCache keys each row by its ModifierNo.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * from Modifiers order by ModifierNo", True) Then
            Do While Not EOF()
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Returns the cached object itself, not a copy, so changes to it are visible through the
    ''' cache. A missing ModifierNo gives Nothing. The cache is loaded first if it has never been
    ''' built.
    ''' </summary>
    Public Function FindCache(ByVal iOffset As Integer) As cModifiersRec
        If m_Cache Is Nothing Then Cache()
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(iOffset) Then
                Return DirectCast(m_Cache.Item(iOffset), cModifiersRec)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The key arrives as a string, such as the CacheKey value "5". It is converted to Integer
    ''' because the Hashtable is keyed by boxed Integers, and the string "5" would never match the
    ''' Integer 5. A Nothing or empty key, or an unloaded cache, leaves the cache unchanged.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim iKey As Integer

        If Not szKey Is Nothing Then
            If szKey.Length > 0 Then
                If Not m_Cache Is Nothing Then
                    iKey = cUtilities.StringToInt(szKey)
                    If m_Cache.Contains(iKey) Then
                        m_Cache.Remove(iKey)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives the current row's ModifierNo in the form RemoveCacheRec expects before converting it
    ''' back to an Integer key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("ModifierNo")
        End Get
    End Property

    ''' <summary>
    ''' Caches the current row. If its ModifierNo is already present, the existing cModifiersRec is
    ''' refilled in place, so objects handed out by FindCache see the new values. Otherwise a new
    ''' entry is added. Creating the table here leaves it non-Nothing, so FindCache and GetCache
    ''' will then not call Cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim iKey As Integer

        iKey = Me.IntValue("ModifierNo")
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        Dim objRec As cModifiersRec
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(iKey) Then
                objRec = DirectCast(m_Cache.Item(iKey), cModifiersRec)
            Else
                objRec = New cModifiersRec
                m_Cache.Add(iKey, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Column widths come from sample text: six digits for the number, and 40 characters to match
    ''' the 40-length Description field. If szNoneText is given, an entry with number and ItemData 0
    ''' goes first. Each other item's ItemData is its ModifierNo.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, Optional ByVal szNoneText As String = "")
        Dim objNewItem As CustomControl.ComboBoxExItem

        objCombo.Items.Clear()
        Call objCombo.AddColFromChars(1, "999999")
        Call objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")

        If szNoneText <> "" Then
            objNewItem = New CustomControl.ComboBoxExItem
            objNewItem.Item(1) = 0
            objNewItem.Item(2) = szNoneText
            objNewItem.ItemData = 0
            objCombo.Items.Add(objNewItem)
        End If

        If Open("SELECT ModifierNo,Description FROM " & Me.TableName & " ORDER BY ModifierNo", True) Then
            Do While Not EOF()
                objNewItem = New CustomControl.ComboBoxExItem
                objNewItem.Item(1) = Me.IntValue("ModifierNo")
                objNewItem.Item(2) = Me.StringValue("Description")
                objNewItem.ItemData = Me.IntValue("ModifierNo")
                objCombo.Items.Add(objNewItem)
                MoveNext()
            Loop
        End If
        ' Close runs even when Open fails.
        Close()
    End Sub

    ''' <summary>
    ''' The MakeFilter result is placed directly between the table name and ORDER BY, so it must be
    ''' either empty or a complete clause with its leading space. Rows with ModifierNo 0 or below
    ''' are left out. Close is only called after a successful Open.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objNewItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szKey As String
        Dim szWHERE As String

        objView.ClearItems()

        szWHERE = MakeFilter(szFilterField, szFilter)

        szKey = "ModifierNo"
        If Open("SELECT ModifierNo,Description FROM " & Me.TableName & szWHERE & " ORDER BY " & szKey, True) Then
            Do While Not EOF()
                If IntValue(szKey) > 0 Then
                    objNewItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objNewItem.iItem(1) = IntValue(szKey)
                    objNewItem.iItem(2) = StringValue("Description")
                    objNewItem.ItemData = IntValue(szKey)
                    objView.AddItem(objNewItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other fillers, this one adds every row, including ModifierNo 0 or below.
    ''' BeginUpdate and EndUpdate wrap the refill so the control redraws once, and EndUpdate runs
    ''' even if Open fails.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView)
        Dim objNewItem As ListViewItem

        objView.BeginUpdate()
        objView.Items.Clear()
        Me.OrderBy = "ModifierNo"
        If Open("SELECT " & "ModifierNo,Description" & " FROM " & Me.TableName & " ORDER BY ModifierNo", True) Then
            Do While Not EOF()
                objNewItem = New ListViewItem
                ' The Integer is implicitly converted to text here, while Tag keeps the Integer
                ' for lookups.
                objNewItem.Text = Me.IntValue("ModifierNo")
                objNewItem.Tag = Me.IntValue("ModifierNo")
                objNewItem.SubItems.Add(Me.StringValue("Description"))
                objView.Items.Add(objNewItem)
                MoveNext()
            Loop
            Close()
        End If
        objView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Fills a ListBoxEx with number and description, skipping ModifierNo 0 or below. The function
    ''' always returns True, whether or not the query opened.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        Dim objNewItem As CustomControl.ListBoxEx.ListBoxExItem

        objView.Items.Clear()
        If Open("SELECT ModifierNo,Description FROM " & Me.TableName & " ORDER BY ModifierNo", False) Then
            Do While Not EOF()
                If Me.IntValue("ModifierNo") > 0 Then
                    objNewItem = New CustomControl.ListBoxEx.ListBoxExItem
                    objNewItem.Item(1) = Me.IntValue("ModifierNo")
                    objNewItem.Item(2) = Me.StringValue("Description")
                    objNewItem.ItemData = Me.IntValue("ModifierNo")
                    objView.Items.Add(objNewItem)
                End If
                MoveNext()
            Loop
            Close()
        End If
        Return True
    End Function

End Class
