' Describes a table of dietary requirement entries whose user-facing number and cache key is
' Offset. Field, program and index descriptions are held in shared collections that the first
' instance builds and every later instance reuses. When the table is empty it is seeded with
' fourteen allergen names. Rows are read in Offset order to fill a printed report, a list view, a
' list box and a combo box. A shared Hashtable keyed by Long offset holds record objects;
' FindCache loads the whole table into it on first use, and UpdateCache and RemoveCacheRec keep
' single entries current.
Option Strict Off
Option Explicit On

Imports CustomControl
Public Class cDietaryRequirements
    Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances and handed out by FieldInfo; it stays Nothing until the first
    ''' constructor call fills it.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection = Nothing
    Private Shared m_CollIndexes As cCollection = Nothing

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
    ''' Each shared collection is created and filled only while it is Nothing, so only the first
    ''' instance in the process pays for setup and later instances see the same collections.
    ''' </summary>
    Sub New()
        MyBase.New()

        TableName = "DietaryRequirements"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            AddProg(cProgramItems.enumProgramOptions.eDietaryRequirements, "Dietary Requirements", "frmDietaryRequirements", 0, True, False, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            ' Offset, not ID, is the number shown to users, sorted on and used as the cache key
            ' throughout this class.
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("ImageFileName", cFieldInfo.enumdbFieldType.VarCharField, 0, 255, False, "")
            AddField("InUse", cFieldInfo.enumdbFieldType.BitField, 0, 6, False, "")
            AddField("AppliesToAll", cFieldInfo.enumdbFieldType.BitField, 0, 6, False, "") ' No longer used, left just so I don't break anything or to save me having to check everyone's database
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' The single index is on Offset, the column every query below orders by.
            AddIndex(1, New String() {"Offset"}, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns True without printing when objReportView is Nothing. Otherwise it writes a bold
    ''' title, a blank line, a two-column header with an underline, one line per row in Offset
    ''' order, then a blank line and autoCalcWidths. It always returns True.
    ''' </summary>
    Public Overloads Overrides Function PrintProgram(ByVal objReportView As ReportView, ByVal objProg As cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        If objReportView Is Nothing Then Return True

        Dim dbRec As cDietaryRequirementsRec
        Dim aryLineInfo() As String
        ' All three grid flags are set on and passed to AddUnderLine under the header.
        Dim blnGrid(2) As Boolean

        blnGrid(0) = True
        blnGrid(1) = True
        blnGrid(2) = True

        dbRec = New cDietaryRequirementsRec

        ReDim aryLineInfo(0)

        With objReportView

            .ClearCols()

            ' The title line uses a single column, so a one-element array is enough.
            .ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))


            aryLineInfo(0) = Me.TableName & " Program"

            .AddLine(aryLineInfo, "", 12, FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.ImmediatePrintLine, False)

            .AddLine(Nothing, "", 8, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.CRLF, False)

            .ClearCols()

            .ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            .ColInfo(2, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))

            ReDim aryLineInfo(2)

            aryLineInfo(0) = "No."
            aryLineInfo(1) = "Description"

            .AddLine(aryLineInfo, "", -1, FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.CRLF, False)

            .AddUnderLine(blnGrid, "", 0, FontStyle.Bold, True)

            If Open("Select * From " & Me.TableName & " Order By Offset", True) Then

                Do While (EOF = False)

                    dbRec.InitFromDatabase(Me)

                    ' Each row gets a fresh array, so the array passed to AddLine for the previous
                    ' row is not reused.
                    ReDim aryLineInfo(2)

                    ' m_lOffset goes into a String element, which Option Strict Off allows through
                    ' implicit conversion.
                    aryLineInfo(0) = dbRec.m_lOffset

                    aryLineInfo(1) = dbRec.Description


                    .AddLine(aryLineInfo, "", -1, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.CRLF, False)

                    MoveNext()
                Loop
                .AddLine(Nothing, "", 8, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.CRLF, False)

                .autoCalcWidths()

            End If
            ' Close runs whether or not Open succeeded.
            Close()
        End With
        Return True
    End Function


    ''' <summary>
    ''' Seeds only when GetRecordCount("") reports no rows, and writes through a second instance,
    ''' dbRec, rather than Me. Entry lCnt gets Offset lCnt + 1, so index 0 becomes Offset 1 "Cereals
    ''' Containing Gluten" and index 13 becomes Offset 14 "Molluscs". An Offset that Find already
    ''' locates is skipped. dbRec is closed after every entry, whether or not it was added.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        Dim dbRec As cDietaryRequirements
        Dim aryEntry As System.Collections.ArrayList
        Dim lCnt As Long

        If Me.GetRecordCount("") = 0 Then

            dbRec = New cDietaryRequirements

            aryEntry = New System.Collections.ArrayList

            aryEntry.Add("Cereals Containing Gluten")
            aryEntry.Add("Eggs")
            aryEntry.Add("Fish")
            aryEntry.Add("Peanuts")
            aryEntry.Add("Nuts")
            aryEntry.Add("Soybeans")
            aryEntry.Add("Milk")
            aryEntry.Add("Celery")
            aryEntry.Add("Mustard")
            aryEntry.Add("Sesame")
            aryEntry.Add("Lupin")
            aryEntry.Add("Sulphur Dioxide")
            aryEntry.Add("Crustaceans")
            aryEntry.Add("Molluscs")

            For lCnt = 0 To aryEntry.Count - 1
                If dbRec.Find("Offset=" & CStr(lCnt + 1), False) = False Then
                    dbRec.AddNew()

                    dbRec.Fields("Offset") = lCnt + 1
                    dbRec.Fields("Description") = aryEntry(lCnt)
                    ' Only Offset, Description and InUse are set; ImageFileName and AppliesToAll
                    ' are left at whatever AddNew gives them.
                    dbRec.Fields("InUse") = True

                    dbRec.Update()
                End If
                dbRec.Close()
            Next

        End If
    End Sub

    ''' <summary>
    ''' The criteria from MakeFilter sit between the table name and ORDER BY. Rows with Offset 0 or
    ''' less are skipped. ItemData carries the Offset, so a chosen item maps back to its row.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objItem As RoundedListview.RoundedListViewItem
        Dim szFilterCriteria As String

        objView.ClearItems()

        szFilterCriteria = MakeFilter(szFilterField, szFilter)

        Dim szSortBy As String

        szSortBy = "Offset"

        If Open("SELECT Offset,Description FROM " & Me.TableName & szFilterCriteria & " ORDER BY " & szSortBy, True) Then

            Do While (EOF = False)

                If LongValue(szSortBy) > 0 Then
                    objItem = New RoundedListview.RoundedListViewItem

                    objItem.Text(1, 1) = LongValue(szSortBy)
                    objItem.Text(2, 1) = StringValue("Description")

                    objItem.ItemData = LongValue(szSortBy)

                    objView.AddItem(objItem)
                End If


                MoveNext()
            Loop
            Close()
        End If

    End Sub

    ''' <summary>
    ''' Works like InitProgramView but takes no filter, fills a ListBoxEx, opens with False instead
    ''' of True and always returns True.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
        Dim objItem As ListBoxEx.ListBoxExItem

        objView.Items.Clear()

        If Me.Open("SELECT Offset,Description FROM " & Me.TableName & " ORDER BY Offset", False) Then

            Do While (EOF = False)

                If LongValue("Offset") > 0 Then
                    objItem = New CustomControl.ListBoxEx.ListBoxExItem

                    objItem.Text(1, 1) = LongValue("Offset")
                    objItem.Text(2, 1) = StringValue("Description")

                    objItem.ItemData = LongValue("Offset")


                    objView.Items.Add(objItem)
                End If


                MoveNext()
            Loop
            Close()
        End If

        Return True
    End Function

    ''' <summary>
    ''' When szNoneText is not empty, a "none" entry with ItemData 0 is added first. Unlike the two
    ''' list fillers, every row is added, including offsets of 0 or less.
    ''' </summary>
    Public Overloads Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim objItem As ComboBoxExItem

        objCombo.Items.Clear()

        ' This stops the text being shifted
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)


        ' The none entry is filled through Value, while table rows below use SubItem.
        If szNoneText <> "" Then
            objItem = New ComboBoxExItem

            objItem.Value(1) = 0
            objItem.Value(2) = szNoneText

            objItem.ItemData = 0


            objCombo.Items.Add(objItem)
        End If

        If Me.Open("SELECT Offset,Description FROM " & Me.TableName & " ORDER BY Offset", True) Then

            Do While (EOF = False)

                objItem = New ComboBoxExItem

                objItem.SubItem(1) = LongValue("Offset")
                objItem.SubItem(2) = StringValue("Description")

                objItem.ItemData = LongValue("Offset")


                objCombo.Items.Add(objItem)

                MoveNext()
            Loop
        End If

        ' Close runs even when Open fails.
        Close()

    End Sub

    ''' <summary>
    ''' Shared by all instances. Keys are boxed Long offsets and values are cDietaryRequirementsRec
    ''' objects. It is created on demand by UpdateCache or Cache.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
    ''' <summary>
    ''' Keys arrive as the text produced by CacheKey and are turned back into Long, for example "7"
    ''' becomes 7L. The key must be Long, because Hashtable matching uses Equals and a boxed Integer
    ''' 7 would not match a Long key. An empty key, a null key or a cache that does not exist yet is
    ''' ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            Dim lKey As Long

            lKey = CLng(szKey)

            If m_Cache.Contains(lKey) Then
                m_Cache.Remove(lKey)
            End If

        End If

    End Sub
    ''' <summary>
    ''' The current row's Offset as text, which is the form RemoveCacheRec parses back.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.LongValue("Offset").ToString
        End Get
    End Property
    ''' <summary>
    ''' Reads the row the recordset is currently on, so it must be called while positioned on a row.
    ''' If the offset is already cached, the existing object is refreshed in place and holders of it
    ''' see the new values; otherwise a new object is added.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim oCache As cDietaryRequirementsRec = Nothing
        Dim lOffset As Long

        lOffset = Me.LongValue("Offset")

        If m_Cache Is Nothing Then m_Cache = New Hashtable

        If (m_Cache IsNot Nothing) Then
            If m_Cache.ContainsKey(lOffset) Then
                oCache = DirectCast(m_Cache.Item(lOffset), cDietaryRequirementsRec)
            Else
                oCache = New cDietaryRequirementsRec
                m_Cache.Add(lOffset, oCache)
            End If

            oCache.InitFromDatabase(Me)

        End If
    End Sub

    ''' <summary>
    ''' Empties the cache, or creates it, and then reloads every row in Offset order. Close runs
    ''' even when Open fails.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If


        If Me.Open("Select * from " & Me.TableName & " Order By Offset", True) Then
            While (Me.EOF = False)
                UpdateCache()
                Me.MoveNext()
            End While
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Copies the cache into a SortedList ordered by Long offset. It returns Nothing when the cache
    ''' is Nothing or empty, because the list is only created on the first entry. It never loads the
    ''' cache itself.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim objSort As SortedList = Nothing

            If m_Cache IsNot Nothing Then
                Dim enumListEnum As IDictionaryEnumerator = m_Cache.GetEnumerator
                Dim objEntry As DictionaryEntry

                Do While enumListEnum.MoveNext
                    objEntry = CType(enumListEnum.Current, DictionaryEntry)

                    If objSort Is Nothing Then
                        objSort = New SortedList()
                    End If

                    objSort.Add(objEntry.Key, objEntry.Value)
                Loop
            End If

            Return objSort
        End Get
    End Property
    ''' <summary>
    ''' The whole table is loaded only when no cache exists yet. After that, rows added elsewhere
    ''' are missing until Cache or UpdateCache runs. An unknown offset returns Nothing. After
    ''' seeding with no later edits, FindCache(3) returns the "Peanuts" record.
    ''' </summary>
    Public Overloads Function FindCache(ByVal lOffset As Long) As cDietaryRequirementsRec

        If m_Cache Is Nothing Then Me.Cache()


        If m_Cache.ContainsKey(lOffset) Then
            FindCache = CType(m_Cache.Item(lOffset), cDietaryRequirementsRec)
        Else
            FindCache = Nothing
        End If

    End Function

End Class
