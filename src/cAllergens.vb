Imports System.Collections.Generic
Imports System.Drawing
Imports CustomControl
Imports System.Windows.Forms

''' <summary>
''' Recordset over the Allergens table. Offset is the allergen number used as the key by the cache,
''' the screen controls and LinkedAllergen.
''' </summary>
Public Class cAllergens
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance. The cache is keyed by Offset as Long.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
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
        MyBase.New()

        TableName = "Allergens"
        ' Only the first instance fills these shared collections; later instances reuse them.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eAllergens, "Allergens", "frmAllergens", 0, True, False, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "")
            AddField("LinkedAllergen", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 512, False, "")
            AddField("Shortname", cFieldInfo.enumdbFieldType.nVarCharField, 0, 512, False, "")
            AddField("ThumbURL", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, "")
            AddField("IconURL", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, "")
            AddField("Tooltip", cFieldInfo.enumdbFieldType.nVarCharField, 0, 255, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            AddIndex(1, New String() {"Offset"}, False)
        End If
    End Sub

    ''' <summary>
    ''' Prints Offset and Description for every row in Offset order. Returns True even when
    ''' objReportView is Nothing.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As ReportView, ByVal objProg As cRecordset.cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        If objReportView Is Nothing = False Then
            Dim AllergenRec As New cAllergenRec(0, 0, "", "")
            Dim bShowUnderLine(2) As Boolean
            Dim arrHeaderLine() As String
            Dim arrLine() As String

            bShowUnderLine(0) = True
            bShowUnderLine(1) = True
            bShowUnderLine(2) = True

            ReDim arrHeaderLine(0)

            objReportView.ClearCols()
            objReportView.ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))

            arrHeaderLine(0) = Me.TableName + " Program"
            objReportView.AddLine(arrHeaderLine, String.Empty, 12, FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.eedtField, False)
            objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.Blank, False)

            objReportView.ClearCols()
            objReportView.ColInfo(1, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))
            objReportView.ColInfo(2, New ReportViewCol(-1, 0, StringAlignment.Near, 8, cGlobalOptions.GetOption.m_ReportFontName))

            ' ReDim (2) gives three slots; the third header slot stays Nothing.
            ReDim arrHeaderLine(2)
            arrHeaderLine(0) = "No."
            arrHeaderLine(1) = "Description"
            objReportView.AddLine(arrHeaderLine, String.Empty, -1, FontStyle.Bold, Nothing, ReportViewLine.enumPrinterLineTypes.Blank, False)
            objReportView.AddUnderLine(bShowUnderLine, String.Empty, 0, FontStyle.Bold, True)

            If Open("Select * From " + Me.TableName + " Order By Offset", True) Then
                Do While EOF = False
                    ' One record object serves every row; InitFromDatabase overwrites all of its
                    ' fields each time.
                    AllergenRec.InitFromDatabase(Me)

                    ReDim arrLine(2)
                    arrLine(0) = CStr(AllergenRec.m_lOffset)
                    arrLine(1) = AllergenRec.Description

                    objReportView.AddLine(arrLine, String.Empty, -1, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.Blank, False)
                    MoveNext()
                Loop
                objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Nothing, ReportViewLine.enumPrinterLineTypes.Blank, False)
                objReportView.autoCalcWidths()

            End If
            Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a "Contains Allergens ?" row, then one hidden combo and label per allergen: parents
    ''' in Offset order, each followed by its children. It clears the page and arrAllergenControls
    ''' but not arrCombos, so the caller must empty arrCombos first or old combos stay in it.
    ''' </summary>
    Public Sub ConstructPage(ByVal page As Control, ByVal iStartX As Integer, ByVal iStartY As Integer, ByRef comMainCombo As CustomControl.ComboBoxEx, ByRef arrCombos As ArrayList, ByRef arrAllergenControls As ArrayList)
        Dim lstParent As New SortedList
        Dim lstChildren As New SortedList
        Dim AllergenRec As New cAllergenRec(0, 0, "", "")

        page.Controls.Clear()
        arrAllergenControls.Clear()

        Dim iPosY As Integer = iStartY
        Dim iHeight As Integer = 25
        Dim iWidth As Integer = 140

        Dim comTextLabel As New CustomControl.LabelEx
        comTextLabel.Text = "Contains Allergens ?"
        comTextLabel.TextAlign = CustomControl.LabelEx.eContentAlignment.eMiddleLeft
        comTextLabel.Location = New Point(iStartX, iPosY)
        comTextLabel.Height = iHeight
        comTextLabel.ForeColor = Color.Black
        comTextLabel.BackColor = Color.Transparent
        comTextLabel.Width = iWidth
        page.Controls.Add(comTextLabel)

        Dim comAllergen As New CustomControl.ComboBoxEx
        comAllergen.Items.Clear()
        ' ItemData 0, 1 and 2 stand for Not Specified, Yes and No. This order differs from the
        ' per-allergen combos, where index 0 is No.
        comAllergen.Items.Add(New CustomControl.ComboBoxExItem("Not Specified", 0))
        comAllergen.Items.Add(New CustomControl.ComboBoxExItem("Yes", 1))
        comAllergen.Items.Add(New CustomControl.ComboBoxExItem("No", 2))
        comAllergen.Location = New Point(iStartX + iWidth, iPosY)
        comAllergen.Height = iHeight
        comAllergen.Width = iWidth
        comAllergen.Name = "comAllergen_" + CStr(0)
        comAllergen.Visible = True
        comAllergen.SelectedIndex = 0

        page.Controls.Add(comAllergen)
        comMainCombo = comAllergen

        iPosY += iHeight + 2

        If Open("Select * From " + Me.TableName + " Order By Offset", True) Then
            Do While EOF = False
                Dim Allergen As New cAllergenRec(0, 0, "", "")

                Allergen.InitFromDatabase(Me)
                ' LinkedAllergen above zero marks a child whose parent is the entry with that
                ' Offset. Zero or less makes it a top-level entry.
                If Allergen.m_lLinkedAllergen > 0 Then
                    ' Keyed by Offset, so entries come out in ascending Offset and a repeated
                    ' Offset keeps only its first row.
                    If lstChildren.ContainsKey(Allergen.m_lOffset) = False Then
                        lstChildren.Add(Allergen.m_lOffset, Allergen)
                    End If
                Else
                    If lstParent.ContainsKey(Allergen.m_lOffset) = False Then
                        lstParent.Add(Allergen.m_lOffset, Allergen)
                    End If
                End If
                MoveNext()
            Loop
        End If
        Close()

        If lstParent.Count > 0 Then
            ' ChildrenEnum walks the parents and ParentEnum walks the children. Every parent
            ' rescans the whole child list.
            Dim ChildrenEnum As IDictionaryEnumerator = lstParent.GetEnumerator()
            Dim ParentEntry As DictionaryEntry = Nothing
            Dim ChildEntry As DictionaryEntry = Nothing

            Do While ChildrenEnum.MoveNext
                ParentEntry = CType(ChildrenEnum.Current(), DictionaryEntry)

                AllergenRec = ParentEntry.Value

                OutPutControl(page, iStartX, iHeight, iWidth, AllergenRec, iPosY, arrCombos, arrAllergenControls)

                Dim ParentEnum As IDictionaryEnumerator = lstChildren.GetEnumerator()
                Dim ChildAllergen As cAllergenRec = Nothing
                Do While ParentEnum.MoveNext
                    ChildEntry = CType(ParentEnum.Current(), DictionaryEntry)
                    ChildAllergen = ChildEntry.Value
                    ' Only direct children of a top-level entry are shown. A child whose
                    ' LinkedAllergen matches no parent Offset, or names another child, gets no
                    ' control.
                    If ChildAllergen.m_lLinkedAllergen = AllergenRec.m_lOffset Then
                        ' Children are indented by iWidth - 30, i.e. 110 px with the width of 140.
                        OutPutControl(page, iStartX + (iWidth - 30), iHeight, iWidth, ChildAllergen, iPosY, arrCombos, arrAllergenControls)
                    End If
                Loop
            Loop
        End If
    End Sub

    Private Sub OutPutControl(ByVal page As Control, ByVal iStartX As Integer, ByVal iHeight As Integer, ByVal iWidth As Integer, ByVal objRec As cAllergenRec, ByRef y As Integer, ByRef arrCombos As ArrayList, ByRef arrAllergenControls As ArrayList)
        Dim comAllergen As New CustomControl.ComboBoxEx

        comAllergen.Items.Clear()

        ' Choices are No, Yes and May Contain at indexes 0 to 2, with the text itself as ItemData.
        ' Index 0 (No) is the default.
        Dim YesNoMayContain As New CustomControl.ComboBoxExItem()
        YesNoMayContain(1) = "No"
        YesNoMayContain.ItemData = "No"
        comAllergen.Items.Add(YesNoMayContain)

        YesNoMayContain = New CustomControl.ComboBoxExItem
        YesNoMayContain(1) = "Yes"
        YesNoMayContain.ItemData = "Yes"
        comAllergen.Items.Add(YesNoMayContain)

        YesNoMayContain = New CustomControl.ComboBoxExItem
        YesNoMayContain(1) = "May Contain"
        YesNoMayContain.ItemData = "May Contain"
        comAllergen.Items.Add(YesNoMayContain)

        comAllergen.Location = New Point(iStartX, y)
        comAllergen.Height = iHeight
        comAllergen.Width = iWidth

        ' Combo and label start hidden; whoever shows the page has to make them visible.
        comAllergen.Visible = False
        ' The name carries Offset and parent, e.g. Wheat gives "comAllergen_3_2" and Celery
        ' "comAllergen_1_0". The main combo is "comAllergen_0".
        comAllergen.Name = "comAllergen_" + CStr(objRec.m_lOffset) + "_" + CStr(objRec.m_lLinkedAllergen)
        comAllergen.SelectedIndex = 0

        page.Controls.Add(comAllergen)

        arrCombos.Add(comAllergen)
        ' arrAllergenControls receives this combo and then its label, so it holds combo/label
        ' pairs in display order, while arrCombos holds only the combos.
        arrAllergenControls.Add(comAllergen)

        Dim comTextLabel As New CustomControl.LabelEx
        comTextLabel.Text = objRec.Description
        comTextLabel.TextAlign = CustomControl.LabelEx.eContentAlignment.eMiddleLeft
        comTextLabel.Location = New Point(iStartX + iWidth, y)
        comTextLabel.Height = iHeight
        comTextLabel.ForeColor = Color.Black
        comTextLabel.BackColor = Color.Transparent
        comTextLabel.Width = iWidth
        comTextLabel.Visible = False
        page.Controls.Add(comTextLabel)
        arrAllergenControls.Add(comTextLabel)
        ' Each row moves the shared y down by iHeight + 2, i.e. 27 px. Starting at 10, the main
        ' combo sits at 10, the first allergen at 37 and the next at 64.
        y += iHeight + 2
    End Sub

    Public Overrides Sub InitStaticEntrys()
        ' Seeds only an empty table. Once any row exists, entries missing from this list are never
        ' added here. The per-entry Find below also skips Offsets already present.
        If GetRecordCount("") = 0 Then
            Dim arrAllergens As New ArrayList

            ' Children point at their parent's Offset: 3 to 6 under Cereals with Gluten (2), and
            ' 15 to 22 under Tree Nuts (14). Top-level entries use 0.
            arrAllergens.Add(New cAllergenRec(1, 0, "Celery", "Cel"))
            arrAllergens.Add(New cAllergenRec(2, 0, "Cereals with Gluten", "Glu"))
            arrAllergens.Add(New cAllergenRec(3, 2, "Wheat", "Whe"))
            arrAllergens.Add(New cAllergenRec(4, 2, "Rye", "Rye"))
            arrAllergens.Add(New cAllergenRec(5, 2, "Barley", "Bar"))
            arrAllergens.Add(New cAllergenRec(6, 2, "Oats", "Oat"))
            arrAllergens.Add(New cAllergenRec(7, 0, "Crustaceans", "Cru"))
            arrAllergens.Add(New cAllergenRec(8, 0, "Eggs", "Egg"))
            arrAllergens.Add(New cAllergenRec(9, 0, "Fish", "Fis"))
            arrAllergens.Add(New cAllergenRec(10, 0, "Lupin", "Lup"))
            arrAllergens.Add(New cAllergenRec(11, 0, "Milk", "Mlk"))
            arrAllergens.Add(New cAllergenRec(12, 0, "Molluscs", "Mol"))
            arrAllergens.Add(New cAllergenRec(13, 0, "Mustard", "Mus"))
            arrAllergens.Add(New cAllergenRec(14, 0, "Tree Nuts", "Tre"))
            arrAllergens.Add(New cAllergenRec(15, 14, "Almonds", "Alm"))
            arrAllergens.Add(New cAllergenRec(16, 14, "Brazil Nuts", "Brz"))
            arrAllergens.Add(New cAllergenRec(17, 14, "Cashews", "Cas"))
            arrAllergens.Add(New cAllergenRec(18, 14, "Hazelnuts", "Haz"))
            arrAllergens.Add(New cAllergenRec(19, 14, "Macadamia", "Mac"))
            arrAllergens.Add(New cAllergenRec(20, 14, "Pecan", "Pec"))
            arrAllergens.Add(New cAllergenRec(21, 14, "Pistachio", "Pis"))
            arrAllergens.Add(New cAllergenRec(22, 14, "Walnuts", "Wal"))
            arrAllergens.Add(New cAllergenRec(23, 0, "Peanuts", "Pea"))
            arrAllergens.Add(New cAllergenRec(24, 0, "Sesame Seeds", "Ses"))
            arrAllergens.Add(New cAllergenRec(25, 0, "Soya Beans", "Soy"))
            arrAllergens.Add(New cAllergenRec(26, 0, "Sulphur Dioxide", "Sul"))

            '-------------------------------------------
            '-- Now add the records that are missing --
            '-------------------------------------------
            Dim Allergens As New cAllergens()

            For Each objRec As cAllergenRec In arrAllergens
                If Allergens.Find("Offset=" + CStr(objRec.m_lOffset), False) = False Then
                    Allergens.AddNew()

                    Allergens.Fields("Offset") = objRec.m_lOffset
                    Allergens.Fields("LinkedAllergen") = objRec.m_lLinkedAllergen
                    Allergens.Fields("Description") = objRec.Description
                    Allergens.Fields("ShortName") = objRec.ShortName
                    ' Seed records carry no URLs or tooltip; these properties turn the unset
                    ' values into String.Empty rather than Nothing.
                    Allergens.Fields("ThumbURL") = objRec.ThumbURL
                    Allergens.Fields("IconURL") = objRec.IconURL
                    Allergens.Fields("Tooltip") = objRec.Tooltip

                    Allergens.Update()
                End If
                ' Closes after every entry, whether it was added or not, before the next Find.
                Allergens.Close()
            Next
        End If
    End Sub

    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szFilterList As String
        Dim szSortList As String

        objView.ClearItems()

        szFilterList = MakeFilter(szFilterField, szFilter)

        szSortList = "Offset"

        If Open("SELECT Offset,Description FROM " + Me.TableName + szFilterList + " ORDER BY " + szSortList, True) Then
            Do While EOF = False
                ' Rows with Offset 0 or less are left out of the list.
                If Me.LongValue("Offset") > 0 Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = Me.LongValue("Offset")
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue("Offset")
                    objView.AddItem(objItem)
                End If
                MoveNext()
            Loop
            Close()
        Else
            ' No records found 
        End If

    End Sub

    ''' <summary>
    ''' Same rows as InitProgramView, into a ListBoxEx. Always returns True.
    ''' </summary>
    Public Function InitListView(ByVal objView As ListBoxEx) As Boolean
        objView.Items.Clear()

        If Open("SELECT " + "Offset,Description FROM " + Me.TableName + " ORDER BY Offset", False) Then
            Do While EOF = False

                If Me.LongValue("Offset") > 0 Then   ' Dont add zero offset records
                    Dim objNewItem As New CustomControl.ListBoxEx.ListBoxExItem()

                    objNewItem(1, 1) = Me.LongValue("Offset")
                    objNewItem(2, 1) = Me.StringValue("Description")
                    objNewItem.ItemData = Me.LongValue("Offset")

                    objView.Items.Add(objNewItem)
                End If

                MoveNext()
            Loop
            Close()
        Else
            ' No records found
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fills a parent picker with every row except lExcludeOffset, so an entry cannot be offered as
    ''' its own parent. The none entry has ItemData 0, the value LinkedAllergen uses for a top-level
    ''' entry; an empty szNoneText adds no none entry. Unlike the list views, rows with Offset 0 are
    ''' included.
    ''' </summary>
    Public Sub InitLinkedAllergens(ByVal lExcludeOffset As Long, ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)

        Dim objItem As ComboBoxExItem

        If szNoneText <> "" Then
            objItem = New ComboBoxExItem()
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If Open("SELECT " + "Offset,Description FROM " + Me.TableName + " ORDER BY Offset", True) Then
            Do While EOF = False
                If lExcludeOffset <> LongValue("Offset") Then
                    objItem = New ComboBoxExItem()
                    objItem(1) = LongValue("Offset")
                    objItem(2) = StringValue("Description")
                    objItem.ItemData = LongValue("Offset")
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Same as InitLinkedAllergens but with no row excluded.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 200)

        Dim objItem As ComboBoxExItem

        If szNoneText <> "" Then
            objItem = New ComboBoxExItem()
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If Open("SELECT " + "Offset,Description FROM " + Me.TableName + " ORDER BY Offset", True) Then
            Do While EOF = False
                objItem = New ComboBoxExItem()
                objItem(1) = LongValue("Offset")
                objItem(2) = StringValue("Description")
                objItem.ItemData = LongValue("Offset")
                objCombo.Items.Add(objItem)
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Cache keys are boxed Long, so the string key is converted with CLng to match. A non-numeric
    ''' key throws InvalidCastException.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey Is Nothing = False AndAlso szKey.Length > 0 AndAlso m_Cache Is Nothing = False Then
            Dim lKey As Long = CLng(szKey)
            If m_Cache.Contains(lKey) = True Then
                m_Cache.Remove(lKey)
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            ' Offset as text, the form RemoveCacheRec converts back to Long.
            Return LongValue("Offset").ToString()
        End Get
    End Property

    ''' <summary>
    ''' Caches the current row. An existing cAllergenRec is refreshed in place rather than replaced,
    ''' so references already handed out by FindCache see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim Allergen As cAllergenRec

        Dim lAllergen As Long = LongValue("Offset")

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        If m_Cache Is Nothing = False Then
            If m_Cache.ContainsKey(lAllergen) = True Then
                Allergen = m_Cache.Item(lAllergen)
            Else
                Allergen = New cAllergenRec(0, 0, "", "")
                m_Cache.Add(lAllergen, Allergen)
            End If

            Allergen.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds from scratch. If Open fails, the cache stays empty but not Nothing, so FindCache
    ''' will not try loading again and returns Nothing for every Offset.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * from " + Me.TableName + " Order By Offset", True) Then
            Do While EOF = False
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Copy of the cache ordered by Offset. It is Nothing when the cache was never built or holds
    ''' no rows, so callers must check for Nothing.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim lstReturn As SortedList = Nothing

            If m_Cache Is Nothing = False Then
                For Each HashEntry As DictionaryEntry In m_Cache
                    If lstReturn Is Nothing Then
                        lstReturn = New SortedList
                    End If
                    lstReturn.Add(HashEntry.Key, HashEntry.Value)
                Next
            End If
            Return lstReturn
        End Get
    End Property

    'Searchs for a single record in the cache
    Public Function FindCache(ByVal lOffset As Long) As cAllergenRec
        ' Loads the whole table on first use.
        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache.Item(lOffset)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' In-memory copy of one Allergens row. The string properties never return Nothing; fields the
    ''' constructor does not set read as String.Empty.
    ''' </summary>
    Public Class cAllergenRec
        Public m_lOffset As Long
        Public m_lLinkedAllergen As Long
        Private m_szDescription As String
        Private m_szShortName As String
        Private m_szThumbURL As String
        Private m_szIconURL As String
        Private m_szTooltip As String

        Public Sub New(ByVal lOffset As Long, ByVal lLinkedAllergen As Long, ByVal szDesc As String, ByVal szShortName As String)
            m_lOffset = lOffset
            m_lLinkedAllergen = lLinkedAllergen
            m_szDescription = szDesc
            m_szShortName = szShortName
        End Sub

        Public ReadOnly Property Tooltip() As String
            Get
                If m_szTooltip Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szTooltip
                End If
            End Get
        End Property

        Public ReadOnly Property IconURL() As String
            Get
                If m_szIconURL Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szIconURL
                End If
            End Get
        End Property

        Public ReadOnly Property ThumbURL() As String
            Get
                If m_szThumbURL Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szThumbURL
                End If
            End Get
        End Property

        Public ReadOnly Property ShortName() As String
            Get
                If m_szShortName Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szShortName
                End If
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                If m_szDescription Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szDescription
                End If
            End Get
        End Property

        ''' <summary>
        ''' Overwrites every field, Offset included, from the current row of dbRec.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lOffset = dbRec.LongValue("Offset")
            m_lLinkedAllergen = dbRec.LongValue("LinkedAllergen")
            m_szDescription = dbRec.StringValue("Description")
            m_szShortName = dbRec.StringValue("Shortname")
            m_szThumbURL = dbRec.StringValue("ThumbURL")
            m_szIconURL = dbRec.StringValue("IconURL")
            m_szTooltip = dbRec.StringValue("Tooltip")

        End Sub
    End Class
End Class
