' Data access for the DietarySuitability table on top of cRecordset. The constructor describes the
' table once. Every read query sorts by Offset and is used to print a report, seed eight default
' rows into an empty table, and fill a filtered list view, a list box and a combo box. A shared
' Hashtable of cDietarySuitabilityRec, keyed by the Long Offset, is rebuilt by Cache, which calls
' UpdateCache for each row. RemoveCacheRec trims it by the string from CacheKey, and FindCache
' builds it on first use.
Imports System.Drawing
Imports CustomControl
Imports System.Collections
'Rules
'Primary Key is ALWAYS TableName + ID (ITEMID for example). Key fields are set up through tables data access object when fields are added where
'FieldType=cFieldInfo.enumdbFieldType.KeyField

'========================================================
' cDietarySuitability
'========================================================
''' <summary>
''' Data access object for the DietarySuitability table. The rest of the class keys records by
''' Offset, not by ID. Field, program and index info are shared across instances and built only by
''' the first constructor call.
''' </summary>
Public Class cDietarySuitability
    Inherits cRecordset
    ''' <summary>
    ''' Being Shared, these collections and m_Cache below are built once and then seen by every
    ''' instance. Each has its own Nothing check in New, so each is built independently of the
    ''' others.
    ''' </summary>
    Shared m_FieldInfo As cCollection
    Shared m_CollProgramInfo As cCollection
    Shared m_CollIndexes As cCollection
    'Fields for this tables DAO
    Shared m_Cache As System.Collections.Hashtable = Nothing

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
        MyBase.New()
        '***************************************************************************
        'Mandatory. Please enter the real table name for this DAO instance here
        'Also assign the table name here if the above was not possible
        '***************************************************************************
        TableName = "DietarySuitability"

        'Program options
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            ' The enumProgramOptions value ties this table to its entry in the program list, with
            ' "frmDietarySuitability" given as the form name.
            AddProg(cProgramItems.enumProgramOptions.eDietarySuitability, "Dietary Suitability", "frmDietarySuitability", 0, True, False, True, True, False, True, False, False, "", True, "")

        End If

        'Field info for this DAO is on added here
        If m_FieldInfo Is Nothing Then
            'Mandatory
            m_FieldInfo = New cCollection
            '                       Name            Type                            Len Padlen Padding AllowNull
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            ' Offset is what every query here sorts by, what the list items carry as ItemData, and
            ' what the cache is keyed on.
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 512, False, "")
            AddField("Shortname", cFieldInfo.enumdbFieldType.nVarCharField, 0, 512, False, "")
            AddField("ThumbURL", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, "")
            AddField("IconURL", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, "")
            AddField("Tooltip", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, "")
        End If

        'Index info for this DAO added on here
        If m_CollIndexes Is Nothing Then
            ' The last argument is the Unique column of the header above. False means the index
            ' itself does not stop two rows from sharing an Offset, which is why InitStaticEntrys
            ' checks with Find before adding.
            m_CollIndexes = New cCollection
            '                       Name   Fields      Unique
            AddIndex(1, New String() {"Offset"}, False)
        End If

    End Sub
    ''' <summary>
    ''' Builds a one-column heading that prints only on the first page, a blank spacer, then a bold
    ''' No./Description header with an underline. It then adds one row per record in Offset order.
    ''' It returns True in every case, including a missing view or a failed Open.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As ReportView, ByVal objProg As cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        If objReportView Is Nothing Then Return True

        Dim szLine() As String
        ' One record object is reused for every row. InitFromDatabase overwrites its values from
        ' the recordset's current row before each line is built.
        Dim objRec As New cDietarySuitabilityRec(0, "")
        ' Passed to AddUnderLine, one flag per slot of the three-element szLine arrays used for
        ' the header and data rows.
        Dim bLine(2) As Boolean
        bLine(0) = True
        bLine(1) = True
        bLine(2) = True

        szLine = New String(0) {}

        objReportView.ClearCols()
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))        'Heading
        szLine(0) = TableName & " Program"
        objReportView.AddLine(szLine, "", 12, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.ePrintedOnFirstPage, False)
        objReportView.AddLine(Nothing, "", 8, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eAlwaysPrinted, False)

        objReportView.ClearCols()
        objReportView.ColInfo(1, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        objReportView.ColInfo(2, New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
        szLine = New String(2) {}
        szLine(0) = "No."
        szLine(1) = "Description"
        objReportView.AddLine(szLine, "", -1, FontStyle.Bold, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eAlwaysPrinted, False)
        objReportView.AddUnderLine(bLine, "", 0, FontStyle.Bold, True)
        If Me.Open("Select * From " & TableName & " Order By Offset", True) = True Then
            Do While EOF = False

                objRec.InitFromDatabase(Me)
                szLine = New String(2) {}
                szLine(0) = objRec.m_lOffset.ToString
                szLine(1) = objRec.Description
                objReportView.AddLine(szLine, "", -1, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eAlwaysPrinted, False)
                Me.MoveNext()
            Loop

            objReportView.AddLine(Nothing, "", 8, FontStyle.Regular, Color.Empty, CustomControl.ReportViewLine.enumPrinterLineTypes.eAlwaysPrinted, False)
            'Auto calculate cols settings
            objReportView.autoCalcWidths()
        End If
        Me.Close()
        Return True
    End Function

    ''' <summary>
    ''' Seeds the eight default entries, but only when the table has no rows at all, so a table with
    ''' even one row is left untouched.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()

        Dim list As ArrayList
        Dim objMain As cDietarySuitability

        '************************************************************************
        'Initialise any bits of static data here that
        'may not be found in the parameter files
        'For example, default account settings
        '************************************************************************
        If GetRecordCount("") = 0 Then
            list = New ArrayList()
            list.Add(New cDietarySuitabilityRec(1, "Suitable for Vegetarians"))
            list.Add(New cDietarySuitabilityRec(2, "Suitable for Vegans"))
            list.Add(New cDietarySuitabilityRec(3, "Suitable for Lactose Intolerance"))
            list.Add(New cDietarySuitabilityRec(4, "Suitable for Dairy Intolerance"))
            list.Add(New cDietarySuitabilityRec(5, "Suitable for Gluten Intolerance"))
            list.Add(New cDietarySuitabilityRec(6, "Suitable for Halal (Islam)"))
            list.Add(New cDietarySuitabilityRec(7, "Suitable for Kosher (Judaism)"))
            list.Add(New cDietarySuitabilityRec(8, "Suitable for Hinduism"))

            ' A separate instance does the Find, AddNew and Update work, so Me is never opened
            ' here.
            objMain = New cDietarySuitability

            For Each objRec As cDietarySuitabilityRec In list
                ' For the third entry the filter is "Offset=3". An existing row with that Offset
                ' is skipped rather than duplicated.
                If objMain.Find("Offset=" & CStr(objRec.m_lOffset), False) = False Then
                    objMain.AddNew()
                    objMain.Fields("Offset") = objRec.m_lOffset
                    objMain.Fields("Description") = objRec.Description
                    objMain.Update()
                End If
                ' Closing after each entry means every Find starts on a freshly opened query.
                objMain.Close()
            Next

        End If
    End Sub
    'Init program view
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        ' MakeFilter's result is placed straight after the table name, before ORDER BY. Rows whose
        ' Offset is zero or negative are skipped. Each item shows Offset and Description, and its
        ' ItemData holds the Offset so a selection maps back to the row. Close is only called when
        ' Open succeeded.
        objView.ClearItems()

        Dim szUniqueKey As String
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szFilterBy As String

        szFilterBy = MakeFilter(szFilterField, szFilter)
        szUniqueKey = "Offset"

        'Add 1 record
        If Me.Open("SELECT Offset,Description FROM " & TableName & szFilterBy & " ORDER BY " & szUniqueKey, True) = True Then
            Do While EOF = False
                If Me.LongValue(szUniqueKey) > 0 Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = Me.LongValue(szUniqueKey)
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue(szUniqueKey)
                    objView.AddItem(objItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If

    End Sub
    ''' <summary>
    ''' Same listing as InitProgramView but with no filter, passing False as Open's second argument,
    ''' and filling a ListBoxEx. It returns True whether or not the query opened.
    ''' </summary>
    Public Function InitListView(ByVal objView As ListBoxEx) As Boolean

        objView.Items.Clear()

        'Add all records
        If Me.Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", False) = True Then
            Do While EOF = False
                If Me.LongValue("Offset") > 0 Then
                    Dim objItem As New ListBoxEx.ListBoxExItem
                    objItem(1, 1) = Me.LongValue("Offset")
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue("Offset")
                    objView.Items.Add(objItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sets up two columns, 25 and 200 wide. When szNoneText is not empty, a first item with value
    ''' and ItemData 0 represents "no choice". Unlike the list views, every row is added, including
    ''' Offsets of zero or below.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)

        ' With an empty szNoneText no placeholder is added, so the first item is the lowest
        ' Offset.
        If szNoneText <> "" Then
            Dim objNewItem As New CustomControl.ComboBoxExItem
            objNewItem(1) = 0
            objNewItem(2) = szNoneText
            objNewItem.ItemData = 0
            objCombo.Items.Add(objNewItem)
        End If

        If Me.Open("SELECT Offset,Description FROM " & TableName & " ORDER BY Offset", True) = True Then
            Do While EOF = False
                Dim objNewItem As New CustomControl.ComboBoxExItem
                objNewItem(1) = Me.LongValue("Offset")
                objNewItem(2) = Me.StringValue("Description")
                objNewItem.ItemData = Me.LongValue("Offset")
                objCombo.Items.Add(objNewItem)
                Me.MoveNext()
            Loop
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Null or empty keys and a cache that was never built are ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey Is Nothing OrElse szKey.Length = 0 Then Exit Sub
        If m_Cache Is Nothing Then Exit Sub

        ' The Hashtable keys are boxed Longs, so the string must become a Long to match. For
        ' example, "5" becomes 5L and finds the entry stored by UpdateCache. A non-numeric string
        ' makes CLng throw.
        Dim lKey As Long = CLng(szKey)

        If m_Cache.Contains(lKey) Then
            m_Cache.Remove(lKey)
        End If

    End Sub

    ''' <summary>
    ''' Gives the current row's Offset as text, the same form RemoveCacheRec converts back to a
    ''' Long.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.LongValue("Offset").ToString
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the cache entry for the current row. An existing record object for that Offset is
    ''' updated in place, so any caller already holding it sees the new values. Otherwise a new
    ''' record is created and added.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKey As Long = Me.LongValue("Offset")
        Dim objNewRec As cDietarySuitabilityRec

        If m_Cache Is Nothing Then m_Cache = New System.Collections.Hashtable

        ' Always true at this point, since the line above creates the table when it is missing.
        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lKey) Then
                objNewRec = CType(m_Cache(lKey), cDietarySuitabilityRec)
            Else
                objNewRec = New cDietarySuitabilityRec(0, "")
                m_Cache.Add(lKey, objNewRec)
            End If
            objNewRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Empties or creates the cache, then reloads it from every row, so entries for deleted rows
    ''' disappear and none are kept from before.
    ''' </summary>
    Public Overrides Sub Cache()
        'Clear cache
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If

        If Me.Open("Select * from " & TableName & " Order By Offset", True) = True Then
            Do While EOF = False
                UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns a copy of the cache ordered by ascending Offset. The list is only created on the
    ''' first entry, so an empty or unbuilt cache gives Nothing, not an empty list. Keys come from a
    ''' Hashtable, so Add never meets a duplicate.
    ''' </summary>
    Public ReadOnly Property SortedCache() As System.Collections.SortedList
        Get
            'Get any Cache records that match
            Dim objSortedList As System.Collections.SortedList = Nothing
            Dim objEntry As DictionaryEntry
            If m_Cache IsNot Nothing Then

                'Loop through the cache and add each item into the sorted listlike entity
                For Each objEntry In m_Cache
                    If objSortedList Is Nothing Then objSortedList = New SortedList
                    objSortedList.Add(objEntry.Key, objEntry.Value)
                Next
            End If
            Return objSortedList
        End Get
    End Property

    ''' <summary>
    ''' Only the first call loads the cache. After that, rows added to the table are not seen until
    ''' Cache or UpdateCache runs for them. An Offset with no entry returns Nothing.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cDietarySuitabilityRec

        If m_Cache Is Nothing Then Cache()

        If m_Cache.ContainsKey(lOffset) Then
            Return CType(m_Cache(lOffset), cDietarySuitabilityRec)
        Else
            Return Nothing
        End If


    End Function

End Class
