' Defines record classes for the prompt group detail and head tables, plus small holder classes
' for the values of one row. Each recordset class creates its shared program info, field list and
' PromptGroupNo index only when its first instance is constructed; every later instance returns
' the same shared collections through its overridden properties. Detail rows arrive by import:
' RenvaDexGetDataPreFetch empties the table, then DecodeRenvaDexLine is called once per text line
' and writes one row. Head rows are read through a shared in-memory cache keyed by group number
' text; FindCache fills it on first use. The remaining methods fill combo boxes, list views and
' flag labels from the head table.
Imports System.Windows.Forms

Public Class cPrompGroupsDetail
    Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances, so the Nothing checks in the constructor let the registration calls
    ''' run for the first instance only.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Sub New()
        ' TableName is set first because the SQL built in this class appends it.
        TableName = "PromptGroupsDetail"

        ' On the first construction the collection is Nothing, so it is created and the program
        ' entry is registered. Later instances skip this block and share the same collection.
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection()
            Me.AddProg(cProgramItems.enumProgramOptions.ePromptGroups, "Plu Prompt Groups Det", "frmPromptGroups",
                    0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If (m_FieldInfo Is Nothing) Then

            m_FieldInfo = New cCollection()
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PromptGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "PromptGroupNo")
            AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LineNum")
            AddField("ButtonText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "ButtonText")
            AddField("ButtonType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ButtonType")
            AddField("ButtonOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ButtonOffset")

        End If

        If (m_CollIndexes Is Nothing) Then

            m_CollIndexes = New cCollection()

            ' Dim s(0) makes a one-element array (upper bound 0), holding the single column used
            ' by index 1.
            Dim s(0) As String

            s(0) = "PromptGroupNo"
            Me.AddIndex(1, s, False)

        End If
    End Sub

    Public Overrides ReadOnly Property FieldInfo As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Overrides ReadOnly Property IndexInfo As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    ''' <summary>
    ''' Item order here differs from enum order: the fourth item, Change Modifier, carries
    ''' eChangeModifier (4), and Dont Sell Plu (3) comes sixth. Callers must therefore read the
    ''' chosen item's value, not its position.
    ''' </summary>
    Public Sub InitPromptTypesCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        ' Clearing first keeps repeat calls from adding the nine entries twice. AddCol then sets
        ' up a single 400-wide column.
        objCombo.Items.Clear()

        objCombo.AddCol(1, 400)

        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Close Dialog", cPrompGroupsDetail.ePromptType.eCloseDialog))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Sell Plu", cPrompGroupsDetail.ePromptType.eSellPlu))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Replace Plu", cPrompGroupsDetail.ePromptType.eReplaceWithPlu))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Change Modifier", cPrompGroupsDetail.ePromptType.eChangeModifier))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Change Price Level", cPrompGroupsDetail.ePromptType.eChangePriceLevel))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Dont Sell Plu", cPrompGroupsDetail.ePromptType.eAbortPluSale))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Show Keyboard", cPrompGroupsDetail.ePromptType.eShowKeyboard))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Show QuickService Keyboard", cPrompGroupsDetail.ePromptType.eShowQuickServiceKeyboard))
        objCombo.Items.Add(New CustomControl.ComboBoxExItem("Replace PLU With Shift", cPrompGroupsDetail.ePromptType.eReplaceWithPLUShift))
    End Sub

    Public Overrides ReadOnly Property ProgramInfo As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    ''' <summary>
    ''' Members take the implicit values 0 to 8 in declaration order. initFromDatabase converts the
    ''' stored ButtonType number straight to this enum, so reordering or inserting members would
    ''' change how saved rows are read.
    ''' </summary>
    Public Enum ePromptType
        eCloseDialog
        eSellPlu
        eReplaceWithPlu
        eAbortPluSale
        eChangeModifier
        eChangePriceLevel
        eShowKeyboard
        eShowQuickServiceKeyboard
        eReplaceWithPLUShift
    End Enum

    ''' <summary>
    ''' Plain copy of one detail row's button settings, taken from whichever record the given detail
    ''' recordset is positioned on.
    ''' </summary>
    Public Class cPrompGroupsDetailRec

        Public m_ePromptType As cPrompGroupsDetail.ePromptType
        Public m_lOffset As Long
        Public m_szButtonText As String = String.Empty

        Public Sub initFromDatabase(objRec As cPrompGroupsDetail)
            ' The number is converted to the enum without a range check. A stored 9 is kept as 9,
            ' and PromptTypeDesc then returns an empty string for it.
            m_ePromptType = CInt(objRec.Fields("ButtonType"))
            m_lOffset = CLng(objRec.Fields("ButtonOffset"))
            m_szButtonText = CStr(objRec.Fields("ButtonText"))
        End Sub

        ''' <summary>
        ''' Maps each prompt type to its display label. Case Else returns an empty string for any
        ''' number outside 0 to 8.
        ''' </summary>
        Public ReadOnly Property PromptTypeDesc As String
            Get
                Select Case m_ePromptType
                    Case cPrompGroupsDetail.ePromptType.eChangeModifier
                        Return "Change Modifier"
                    Case cPrompGroupsDetail.ePromptType.eChangePriceLevel
                        Return "Change Price Level"
                    Case cPrompGroupsDetail.ePromptType.eCloseDialog
                        Return "Close Dialog"
                    Case cPrompGroupsDetail.ePromptType.eReplaceWithPlu
                        Return "Replace Plu"
                    Case cPrompGroupsDetail.ePromptType.eReplaceWithPLUShift
                        Return "Replace Plu With Shift"
                    Case cPrompGroupsDetail.ePromptType.eSellPlu
                        Return "Sell Plu"
                    Case cPrompGroupsDetail.ePromptType.eAbortPluSale
                        Return "Dont Sell Plu"
                    Case cPrompGroupsDetail.ePromptType.eShowKeyboard
                        Return "Show Keyboard"
                    Case cPrompGroupsDetail.ePromptType.eShowQuickServiceKeyboard
                        Return "Show QuickService Keyboard"
                    Case Else
                        Return String.Empty
                End Select
            End Get

        End Property

    End Class

    ''' <summary>
    ''' Left empty, so detail rows are never kept in memory, unlike head rows, which go into
    ''' cPrompGroupsHead's shared cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        '' Do not cache this
    End Sub

    ''' <summary>
    ''' Runs before any import line is decoded and deletes every row of the table. It returns the
    ''' Execute result, so a failed delete gives False.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(objProgInfo As cProgInfo) As Boolean
        If (Execute("Delete From " & TableName, True)) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Parts split on character 3 are matched to arrFields by position. A line with six parts
    ''' against six field entries is written; a line with five parts is dropped without an error.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(arrFields As System.Collections.ArrayList, objProgram As cRecordset.cProgInfo, szLine As String)
        'Process Each Line
        If (szLine Is Nothing OrElse szLine.Length <= 0) Then Return

        Dim arr As String()

        'Split Into Its Component Parts
        arr = szLine.Split(Chr(3))

        Dim fld As cFieldInfo

        Dim szID As String = String.Empty
        Dim i As Integer

        ' A part count that differs from the field count skips the whole line, including the Close
        ' below.
        If (arr.Length = arrFields.Count) Then
            ' The query looks for ID -1. With no match, EOF is true and a new row is added; with
            ' one match, that row is edited. More than one match skips the write, but Close still
            ' runs.
            If (Open("Select * From " & TableName & " WHERE ID = -1", False) AndAlso RecordCount <= 1) Then
                Dim szValue As String
                If (EOF) Then
                    AddNew()
                Else
                    Edit()
                End If

                For i = 0 To arrFields.Count - 1

                    fld = arrFields(i)
                    ' A Nothing entry in arrFields makes that position of the line be ignored.
                    If (fld Is Nothing) Then Continue For

                    szValue = arr(i)
                    Select Case fld.Type
                        ' Expects a day-first date and a time separated by one space, such as
                        ' "d/m/yyyy h:n:s". Anything other than exactly two parts skips only this
                        ' field; the rest of the row is still written and updated.
                        Case cFieldInfo.enumdbFieldType.DateTime
                            '
                            'Handle Real Date/Time
                            '
                            Dim s() As String = szValue.Split(Chr(32))

                            Dim sdate As String
                            Dim stime As String
                            If (s.Length <> 2) Then Continue For
                            sdate = s(0)
                            stime = s(1)

                            Dim d() As String
                            Dim t() As String
                            d = sdate.Split("/")
                            t = stime.Split(":")

                            Dim hh As Integer, nn As Integer, ss As Integer
                            Dim dd As Integer, mm As Integer, yyyy As Integer
                            ' Each part parses on its own. A part that is not a number stays 0
                            ' because its Catch is empty, and a part count other than three leaves
                            ' all three values at 0.
                            If (d.Length = 3) Then
                                Try
                                    dd = CInt(d(0))
                                Catch ex As Exception

                                End Try
                                Try
                                    mm = CInt(d(1))
                                Catch ex As Exception

                                End Try
                                Try
                                    yyyy = CInt(d(2))
                                Catch ex As Exception

                                End Try
                            End If

                            If (t.Length = 3) Then
                                Try
                                    hh = CInt(t(0))
                                Catch ex As Exception

                                End Try
                                Try
                                    nn = CInt(t(1))
                                Catch ex As Exception

                                End Try
                                Try
                                    ss = CInt(t(2))
                                Catch ex As Exception

                                End Try
                            End If

                            Dim dt As Date
                            ' Whatever MakeDate returns for these six integers is stored as is; no
                            ' further check is made here.
                            dt = cUtilities.MakeDate(dd, mm, yyyy, hh, nn, ss)

                            Me.Fields(fld.FieldName) = dt
                        Case cFieldInfo.enumdbFieldType.BitField
                            ' Only the exact text "1" gives True. "True", "-1" or an empty part
                            ' all store False.
                            If (arr(i) = "1") Then
                                Me.Fields(fld.FieldName) = True
                            Else
                                Me.Fields(fld.FieldName) = False
                            End If
                        Case Else
                            ' Other field types receive the raw text, leaving any conversion to
                            ' the Fields assignment.
                            Me.Fields(fld.FieldName) = szValue
                    End Select
                Next

                ' Update runs only when Open succeeded and returned at most one row.
                Update()

            End If

            Close()
        End If

    End Sub

End Class
''' <summary>
''' Recordset for prompt group header rows. It adds a shared cache of cPrompGroupsHeadRec objects
''' keyed by group number text, plus combo, list and flag label helpers.
''' </summary>
Public Class cPrompGroupsHead
    Inherits cRecordset

    ''' <summary>
    ''' Shared like the detail class's collections and kept separate from them, since each class
    ''' declares its own shared fields.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property FieldInfo As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property IndexInfo As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Sub New()
        TableName = "PromptGroupsHead"

        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection()
            Me.AddProg(cProgramItems.enumProgramOptions.ePromptGroups, "Plu Prompt Groups", "frmPromptGroups",
                        0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)

        End If

        If (m_FieldInfo Is Nothing) Then

            m_FieldInfo = New cCollection()

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PromptGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "PromptGroupNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("DialogPrompt", cFieldInfo.enumdbFieldType.nVarCharField, 0, 240, False, "DialogPrompt")
            ' Flags1 packs the two booleans that cPrompGroupsHeadRec decodes and that
            ' InitFlagDescriptions labels 1 and 2.
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Flags1")

        End If

        If (m_CollIndexes Is Nothing) Then

            m_CollIndexes = New cCollection()

            Dim s(0) As String

            s(0) = "PromptGroupNo"
            Me.AddIndex(1, s, False)

        End If
    End Sub

    Public Class cPrompGroupsHeadRec

        Public m_lPromptGroupNo As Long
        Public m_szDescription As String = String.Empty
        Public m_bNotForModifiedPlus As Boolean
        Public m_szPrompt As String = String.Empty
        Public m_bOnlyIfLoyaltyCardUsed As Boolean


        ''' <summary>
        ''' Accepts the base recordset type, so any recordset positioned on a head row works. Field
        ''' values convert implicitly to the member types.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lPromptGroupNo = dbRec.Fields("PromptGroupNo")
            m_szDescription = dbRec.Fields("Description")
            m_szPrompt = dbRec.Fields("DialogPrompt")
            Dim Flags1 As Long
            Flags1 = dbRec.Fields("Flags1")
            ' The booleans are passed in the same order as flag labels 1 and 2 in
            ' InitFlagDescriptions: not for modified PLUs first, then only if a loyalty card is
            ' used.
            cRecordset.ConvertDecimalToFlag(Flags1,
                                       m_bNotForModifiedPlus, m_bOnlyIfLoyaltyCardUsed)
        End Sub

    End Class

    ''' <summary>
    ''' Ignores an empty key, a cache not yet built or a key that is absent, so it can be called
    ''' before any caching has happened.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing AndAlso m_Cache.Contains(szKey) Then
            m_Cache.Remove(szKey)
        End If
    End Sub
    ''' <summary>
    ''' Stays Nothing until Cache or UpdateCache first runs. Its keys are the group number as text,
    ''' such as "12".
    ''' </summary>
    Private Shared m_Cache As cCollection = Nothing

    Public Overrides ReadOnly Property CacheKey As String
        Get
            ' Gives the same text key that UpdateCache uses; the number converts to String
            ' implicitly, so 7 becomes "7".
            Return Me.Fields("PromptGroupNo")
        End Get
    End Property

    ''' <summary>
    ''' Reads the group number of the current row and reuses an existing node for that key, so the
    ''' entry is refreshed in place. Two calls on rows with PromptGroupNo 3 leave one entry holding
    ''' the later values, and anyone holding that node sees them.
    ''' </summary>
    Public Overrides Sub UpdateCache()

        Dim lOffset As String
        lOffset = Me.Fields("PromptGroupNo")

        If m_Cache Is Nothing Then
            m_Cache = New cCollection
        End If
        If Not (m_Cache Is Nothing) Then
            Dim Node As cPrompGroupsHeadRec
            If (m_Cache.Contains(lOffset) = True) Then
                Node = m_Cache.Item(lOffset)
            Else
                Node = New cPrompGroupsHeadRec
                m_Cache.AddItem(lOffset, Node)
            End If

            Node.InitFromDatabase(Me)

        End If

    End Sub

    ''' <summary>
    ''' Throws away the old collection and reloads every row in group number order through
    ''' UpdateCache. If Open fails, the cache is left empty but not Nothing, so FindCache will not
    ''' try again.
    ''' </summary>
    Public Overrides Sub Cache()

        If Not (m_Cache Is Nothing) Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If
        m_Cache = New cCollection

        If Me.Open("Select * from " & TableName & " order by PromptGroupNo", True) Then
            Do While Not Me.EOF
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds the cache on first use; that load opens and closes this same recordset. The number is
    ''' converted to the text key, so 12 looks up "12". An unknown group returns Nothing.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cPrompGroupsHeadRec
        If (m_Cache Is Nothing) Then
            Cache()
        End If
        Dim szKey As String
        szKey = lOffset
        If (m_Cache.Contains(szKey) = True) Then
            FindCache = m_Cache.Item(szKey)
        Else
            FindCache = Nothing
        End If


    End Function
    ''' <summary>
    ''' When Find reports no match, a generated label is returned instead, such as "Prompt Group 4"
    ''' for 4.
    ''' </summary>
    Public Function GetDescription(lOffset As Long) As String
        If (Me.Find("PromptGroupNo = " & lOffset, False)) Then
            Return Me.Fields("Description")
        Else
            Return "Prompt Group " & lOffset
        End If
    End Function

    ''' <summary>
    ''' An optional first row has code 0 and the given text, followed by every group in number order
    ''' with the group number as item data. BeginUpdate and EndUpdate bracket the filling, and Close
    ''' runs even if Open failed.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, Optional ByVal szNoneText As String = "")
        objCombo.BeginUpdate()
        objCombo.Items.Clear()

        objCombo.AddCol(1, 26)
        objCombo.AddCol(2, 120)

        Dim objCItem As CustomControl.ComboBoxExItem

        If (szNoneText <> String.Empty) Then
            objCItem = New CustomControl.ComboBoxExItem
            objCItem(1) = 0
            objCItem(2) = szNoneText
            objCItem.ItemData = 0
            objCombo.Items.Add(objCItem)
        End If

        Dim szSQL As String
        szSQL = "SELECT PromptGroupNo,Description " & _
                    "FROM " & Me.TableName & " " & _
                    "ORDER BY PromptGroupNo"
        If Me.Open(szSQL, True) Then
            Do While Me.EOF = False

                objCItem = New CustomControl.ComboBoxExItem
                objCItem(1) = Me.Fields("PromptGroupNo")
                objCItem(2) = Me.Fields("Description")
                objCItem.ItemData = Me.Fields("PromptGroupNo")
                objCombo.Items.Add(objCItem)
                Me.MoveNext()
            Loop
        End If
        Me.Close()
        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Lists the same groups as InitCombo but with no optional row, different column widths and no
    ''' BeginUpdate; Close runs only after a successful Open.
    ''' </summary>
    Public Sub FillCombo(ByRef cCombo As CustomControl.ComboBoxEx)
        cCombo.Items.Clear()

        cCombo.AddCol(1, 20)
        cCombo.AddCol(2, 150)

        Dim objListItem As CustomControl.ComboBoxExItem
        Dim objRs As cRecordset = Me
        With objRs
            Dim szSQL As String
            szSQL = "SELECT PromptGroupNo,Description " & _
                        "FROM " & .TableName & " " & _
                        "ORDER BY PromptGroupNo"
            If (.Open(szSQL, True) = True) Then
                Do While .EOF = False

                    objListItem = New CustomControl.ComboBoxExItem
                    objListItem(1) = .Fields("PromptGroupNo")
                    objListItem(2) = .Fields("Description")
                    objListItem.ItemData = .Fields("PromptGroupNo")
                    cCombo.Items.Add(objListItem)

                    .MoveNext()
                Loop

                .Close()

            End If
        End With
    End Sub

    ''' <summary>
    ''' Only groups numbered above 0 are listed, and the table name is written out in the SQL rather
    ''' than taken from TableName. It returns True even when Open fails.
    ''' </summary>
    Public Function InitListView(ByRef objView As CustomControl.ListBoxEx) As Boolean

        objView.Items.Clear()

        Dim objListItem As CustomControl.ListBoxEx.ListBoxExItem
        Dim objRs As cRecordset
        objRs = Me
        With objRs
            Dim szSQL As String
            szSQL = "SELECT PromptGroupNo,Description " & _
                        "FROM PromptGroupsHead " & _
                        "ORDER BY PromptGroupNo"
            If (.Open(szSQL, False) = True) Then
                Do While .EOF = False
                    If .Fields("PromptGroupNo") > 0 Then


                        objListItem = New CustomControl.ListBoxEx.ListBoxExItem
                        objListItem(1, 1) = .Fields("PromptGroupNo")
                        objListItem(2, 1) = .Fields("Description")
                        objListItem.ItemData = .Fields("PromptGroupNo")
                        objView.Items.Add(objListItem)
                    End If
                    .MoveNext()
                Loop

                .Close()

            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' The text from MakeFilter is placed between the table name and ORDER BY. As in InitListView,
    ''' rows whose group number is 0 or less are left out.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, lProgNo As cProgramItems.enumProgramOptions, szFilterField As String, szFilter As String, szAppPath As String)
        objView.ClearItems()
        Dim objListItem As CustomControl.RoundedListview.RoundedListViewItem

        Dim szIDField As String

        Dim szFilterStr As String
        szFilterStr = Me.MakeFilter(szFilterField, szFilter)
        szIDField = "PromptGroupNo"

        Dim szSQL As String
        szSQL = "SELECT PromptGroupNo,Description " & _
                    "FROM " & Me.TableName & szFilterStr & " " & _
                    "ORDER BY " & szIDField
        If (Me.Open(szSQL, True) = True) Then
            Do While Me.EOF = False
                If (Me.Fields(szIDField) > 0) Then
                    objListItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objListItem(1, 1) = Me.Fields(szIDField)
                    objListItem(2, 1) = Me.Fields("Description")
                    objListItem.ItemData = Me.Fields(szIDField)
                    objView.AddItem(objListItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If

    End Sub
    ''' <summary>
    ''' Only "Flags1" gets labels. Any other field name leaves the control with its descriptions
    ''' cleared.
    ''' </summary>
    Public Sub InitFlagDescriptions(ByVal szField As String, ByRef objControl As CustomControl.FlagsControl)

        objControl.ClearFlagDescriptions()
        Select Case szField
            Case "Flags1"
                objControl.FlagText(1) = "Not For Modified PLUs"
                objControl.FlagText(2) = "Only If Loyalty Card Used"
        End Select
    End Sub

End Class
