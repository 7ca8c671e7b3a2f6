' Maps the KeyboardHead table, where each row is one keyboard level identified by the pair
' KeyboardNo and KeyboardType, and keeps a shared Hashtable cache of cKeyboardHeadRec objects
' keyed as "KeyboardNo:KeyboardType". The constructor fills shared program, field and index
' descriptions once per process, and later instances reuse them through the overridden properties.
' Cache rebuilds the whole cache by walking every row through UpdateCache. FindCache and
' LevelExists build the cache on first use. RenvaDexGetDataPreFetch, ClearCache and RemoveCacheRec
' drop entries so the cache does not return rows that have been deleted. The remaining methods
' fill combo boxes and list views from rows with a positive KeyboardNo.
Imports System.Windows.Forms
Imports CustomControl

Public Class cKeyboardHead
    Inherits cRecordset

    ''' <summary>
    ''' These three collections are Shared, so every instance exposes the same descriptions, and
    ''' they are built only by the first constructor that finds them Nothing.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Cache of cKeyboardHeadRec objects keyed "KeyboardNo:KeyboardType", for example "3:1" for
    ''' keyboard 3 of type 1. It stays Nothing until Cache or UpdateCache creates it, so each reader
    ''' checks for Nothing first.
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
    ''' Deletes the rows selected by the program's where clause, then evicts cached entries of the
    ''' matching keyboard type. If the delete fails, it returns False before the cache is touched,
    ''' and the cache keeps its current entries.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If Me.Execute("Delete From " & Me.TableName & " WHERE " & objProgInfo.szWhereClause, True) = False Then Return False
        ' Maps the program number to its keyboard type, so that only that type's "n:type" keys are
        ' removed and the other types stay cached.
        Select Case objProgInfo.ProgramNo
            Case cProgramItems.enumProgramOptions.eFunctionBar
                Me.ClearCache(cKeyboardHeadRec.eKeyBoardType.eFunctionBar)
            Case cProgramItems.enumProgramOptions.eMainKeyboard
                Me.ClearCache(cKeyboardHeadRec.eKeyBoardType.eMainKeyboard)
            Case cProgramItems.enumProgramOptions.eProgramKeyboard
                Me.ClearCache(cKeyboardHeadRec.eKeyBoardType.eProgramKeyboard)
            Case cProgramItems.enumProgramOptions.eReportsKeyboard
                Me.ClearCache(cKeyboardHeadRec.eKeyBoardType.eReportsKeyboard)
            Case cProgramItems.enumProgramOptions.eQuickServiceKeyboard
                Me.ClearCache(cKeyboardHeadRec.eKeyBoardType.eQuickServiceKeyboard)
            Case cProgramItems.enumProgramOptions.ePaymentKeyboard
                Me.ClearCache(cKeyboardHeadRec.eKeyBoardType.ePaymentKeyboard)
            Case cProgramItems.enumProgramOptions.eMainMenuKeyboard
                Me.ClearCache(cKeyboardHeadRec.eKeyBoardType.eMainMenuKeyboard)
            Case cProgramItems.enumProgramOptions.eHandHeldKeyboard
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Empties the cache but keeps the Hashtable object. FindCache therefore does not reload it
    ''' later, because m_Cache is not Nothing, and lookups miss until Cache or UpdateCache refills
    ''' it.
    ''' </summary>
    Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
        End If
    End Sub

    ''' <summary>
    ''' TableName is set on every instance. The shared descriptions are filled only when still
    ''' Nothing, so the work happens once no matter how many instances are created.
    ''' </summary>
    Sub New()
        MyBase.TableName = "KeyboardHead"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            ' Each program's where clause is "KeyboardType=" plus the type value.
            ' RenvaDexGetDataPreFetch uses that clause for its delete, and InitProgramView uses it
            ' for its filter.
            MyBase.AddProg(cProgramItems.enumProgramOptions.eMainKeyboard, "Main Keyboard", "frmMainKeyboardSetup", 0, True, True, True, True, False, True, True, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eMainKeyboard, True, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eMainKeyboard)
            MyBase.AddProg(cProgramItems.enumProgramOptions.eQuickServiceKeyboard, "QuickService Keyboard", "frmQuickServiceKeyboardSetup", 0, True, True, True, True, False, True, True, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eQuickServiceKeyboard, True, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eQuickServiceKeyboard)
            MyBase.AddProg(cProgramItems.enumProgramOptions.eFunctionBar, "Function Bar", "frmFunctionBarSetup", 0, True, True, False, True, False, True, True, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eFunctionBar, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eFunctionBar)
            MyBase.AddProg(cProgramItems.enumProgramOptions.eReportsKeyboard, "Reports Keyboard", "frmReportKeyboardSetup", 0, False, True, False, True, False, True, True, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eReportsKeyboard, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eReportsKeyboard)
            MyBase.AddProg(cProgramItems.enumProgramOptions.ePaymentKeyboard, "Payments Keyboard", "frmPaymentsKeyboardSetup", 0, False, True, False, True, False, True, True, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.ePaymentKeyboard, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.ePaymentKeyboard)
            MyBase.AddProg(cProgramItems.enumProgramOptions.eProgramKeyboard, "Program Keyboard", "frmProgramKeyboardSetup", 0, False, True, False, True, False, True, True, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eProgramKeyboard, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eProgramKeyboard)
            MyBase.AddProg(cProgramItems.enumProgramOptions.eMainMenuKeyboard, "Main Menu Keyboard", "frmMainMenuKeyboardSetup", 0, True, True, True, True, False, True, True, False, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eMainMenuKeyboard, True, "KeyboardType=" & cKeyboardHeadRec.eKeyBoardType.eMainMenuKeyboard)

        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' The trailing numbers give each field's position in the order it is added, so a new
            ' field belongs at the end to keep the existing positions.
            MyBase.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)                       '0
            MyBase.AddField("KeyboardNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "KeyboardNo")            '1
            MyBase.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "Description")       '2
            MyBase.AddField("Theme", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Theme")                     '3
            MyBase.AddField("UntilClear", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "UntilClear")               '4
            MyBase.AddField("MinItems", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MinItems")               '5
            MyBase.AddField("MaxItems", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxItems")               '6
            MyBase.AddField("NextKeyboard", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "NextKeyboard")       '7
            MyBase.AddField("KeyboardType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyboardType")       '8
            MyBase.AddField("ClearOnMaxItems", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ClearOnMaxItems")     '9
            MyBase.AddField("BackImage", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, "BackImage")             '10
            MyBase.AddField("KioskText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 160, False, "KioskText")          '11
            MyBase.AddField("FullWidth", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "FullWidth")                 '12
            MyBase.AddField("PriceLevel", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "PriceLevel")                    '13
            MyBase.AddField("ImageScale", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "ImageScale")                    '14
            MyBase.AddField("ScreenMode", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "ScreenMode")                    '15
            MyBase.AddField("ExcludeFromMenuExport", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ExcludeFromMenuExport")
        End If

        ' The single index covers KeyboardNo and KeyboardType, the same pair used for the cache
        ' key and for the duplicate check in CleanUpRecords.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' arrCols(1) declares upper bound 1, which gives exactly the two index columns.
            Dim arrCols(1) As String
            arrCols(0) = "KeyboardNo"
            arrCols(1) = "KeyboardType"
            AddIndex(1, arrCols, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the query yields at least one row, leaving the recordset on the first row
    ''' in KeyboardNo, KeyboardType order. A zero or negative keyboard number and a type of 0 each
    ''' drop their condition, so Find(0, 0, True) selects the whole table.
    ''' </summary>
    Function Find(ByVal iKeybNo As Integer, ByVal eKeybType As cKeyboardHeadRec.eKeyBoardType, ByVal bReadonly As Boolean) As Boolean
        Dim szSQL As String = "Select * From " & TableName
        Dim szWhere As String = ""
        If iKeybNo > 0 Then AddWhereClause(szWhere, "KeyboardNo", iKeybNo, "")
        If eKeybType <> 0 Then AddWhereClause(szWhere, "KeyboardType", eKeybType, "")
        szSQL &= " " & szWhere
        szSQL &= " ORDER BY KeyboardNo, KeyboardType"
        ' If Open fails, the result is False, the same as when no rows match.
        If Me.Open(szSQL, bReadonly) Then
            Return (Not EOF)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes rows with KeyboardNo below 1, then keeps one row per KeyboardNo:KeyboardType pair.
    ''' Rows are read in ascending ID order, so the lowest ID survives: for IDs 3 and 7 both holding
    ''' "2:1", ID 7 is deleted.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Me.DeleteALL("KeyboardNo < 1")
        Dim collDeleteList As New ArrayList
        Dim szFields As String
        Dim hshData As New Hashtable
        ' Opened read-only for the scan. The IDs are collected first, and the recordset is closed
        ' before any delete runs, so the open cursor is never changed while it is being iterated.
        If Me.Open("Select * from " & Me.TableName & " order by ID", True) Then
            Do While Not Me.EOF
                szFields = Me.IntValue("KeyboardNo") & ":" & Me.IntValue("KeyboardType")
                ' The Hashtable is used only as a set of pairs already seen, so its values are
                ' Nothing.
                If hshData.ContainsKey(szFields) Then
                    collDeleteList.Add(Me.LongValue("ID"))
                Else
                    hshData.Add(szFields, Nothing)
                End If
                Me.MoveNext()
            Loop
        End If
        Me.Close()
        If collDeleteList.Count > 0 Then
            For Each lID As Long In collDeleteList
                Me.DeleteALL("ID=" & lID)
            Next
            collDeleteList.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Seeds the table only when it holds no rows at all: for each type 1 to 6 it adds keyboard 1
    ''' described as "Level 1" with NextKeyboard 0. A table with any existing row is left untouched.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        If MyBase.GetRecordCount("") <> 0 Then Exit Sub
        ' A separate instance is used so that Me's own recordset is not moved by the seeding
        ' queries.
        Dim dbKeyboardTemp As New cKeyboardHead
        Dim lLoop As Integer
        For lLoop = 1 To 6
            ' Opened writable (False) because AddNew and Update are called on it. The EOF check
            ' means an existing level 1 of that type is not added twice.
            If dbKeyboardTemp.Open("Select * From " & TableName & " Where KeyboardNo=1 AND KeyboardType=" & lLoop, False) Then
                If dbKeyboardTemp.EOF Then
                    dbKeyboardTemp.AddNew()
                    dbKeyboardTemp.Fields("KeyboardNo") = 1
                    dbKeyboardTemp.Fields("Description") = "Level 1"
                    dbKeyboardTemp.Fields("NextKeyboard") = 0
                    dbKeyboardTemp.Fields("KeyboardType") = lLoop
                    dbKeyboardTemp.Update()
                End If
            End If
            dbKeyboardTemp.Close()
        Next
    End Sub

    ''' <summary>
    ''' Silently ignores an empty or Nothing key and a cache that has not been built yet, so callers
    ''' need no checks of their own.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey Is Nothing OrElse szKey.Length = 0 Then Exit Sub
        If m_Cache Is Nothing Then Exit Sub
        If m_Cache.Contains(szKey) Then m_Cache.Remove(szKey)
    End Sub

    ''' <summary>
    ''' Builds the same "KeyboardNo:KeyboardType" form used by UpdateCache, so
    ''' RemoveCacheRec(CacheKey) removes the entry for the current row.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("KeyboardNo") & ":" & Me.Fields("KeyboardType")
        End Get
    End Property

    ''' <summary>
    ''' Removes every key ending in ":" plus the type. With type 1, "12:1" matches but "3:11" does
    ''' not, because the colon is part of the suffix.
    ''' </summary>
    Sub ClearCache(ByVal eKeyBoardType As cKeyboardHeadRec.eKeyBoardType)
        Dim szKey As String
        Dim collRemoveList As New ArrayList
        If m_Cache IsNot Nothing Then
            ' Matching keys are gathered into a list first, because removing from a Hashtable
            ' while its enumerator is running invalidates the enumerator.
            Dim deTest As System.Collections.IDictionaryEnumerator = m_Cache.GetEnumerator()
            Dim deEntry As DictionaryEntry
            Do While deTest.MoveNext
                deEntry = deTest.Current
                szKey = deEntry.Key
                If szKey IsNot Nothing AndAlso szKey.EndsWith(":" & eKeyBoardType) Then
                    collRemoveList.Add(szKey)
                End If
            Loop
        End If
        ' When m_Cache is Nothing the list is empty, so this loop does not read m_Cache.
        For Each szKey In collRemoveList
            If m_Cache.ContainsKey(szKey) Then
                m_Cache.Remove(szKey)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds or refreshes the cache entry for the recordset's current row. An existing
    ''' cKeyboardHeadRec is reloaded in place, so references already handed out by FindCache see the
    ''' new values instead of being replaced.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim dbCache As cKeyboardHeadRec
        Dim szKey As String = Me.LongValue("KeyboardNo") & ":" & Me.LongValue("KeyboardType")
        If m_Cache Is Nothing Then m_Cache = New Hashtable
        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(szKey) Then
                dbCache = CType(m_Cache.Item(szKey), cKeyboardHeadRec)
            Else
                dbCache = New cKeyboardHeadRec
                m_Cache.Add(szKey, dbCache)
            End If
            dbCache.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the whole table into the cache, creating the Hashtable on first use and clearing it
    ''' otherwise. If Open fails, the cache is left empty but not Nothing, so FindCache will not
    ''' retry the load.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Me.Open("Select * from KeyboardHead Order by KeyboardNo,KeyboardType", True) Then
            Do While Not Me.EOF
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Looks up keyboard level lOffset of the given type, loading the cache on first call. Returns
    ''' Nothing when the level is not cached, so callers must handle Nothing.
    ''' </summary>
    Function FindCache(ByVal eKeyBoardType As cKeyboardHeadRec.eKeyBoardType, ByVal lOffset As Integer) As cKeyboardHeadRec
        If m_Cache Is Nothing Then
            Me.Cache()
        End If
        If m_Cache IsNot Nothing Then
            ' The enum is copied to an Integer before concatenation, so the key is built from the
            ' numeric type value in the same "n:type" form as UpdateCache.
            Dim iType As Integer = eKeyBoardType
            Dim szKeyboardKey As String = lOffset & ":" & iType
            If m_Cache.ContainsKey(szKeyboardKey) Then
                Return CType(m_Cache.Item(szKeyboardKey), cKeyboardHeadRec)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup as FindCache but reports only whether the "lOffset:type" key is present; it also
    ''' builds the cache on first call.
    ''' </summary>
    Function LevelExists(ByVal eKeyBoardType As cKeyboardHeadRec.eKeyBoardType, ByVal lOffset As Integer) As Boolean
        If m_Cache Is Nothing Then
            Me.Cache()
        End If
        If m_Cache IsNot Nothing Then
            Dim szKeyboardKey As String = lOffset & ":" & eKeyBoardType
            If m_Cache.ContainsKey(szKeyboardKey) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the combo with a number column and a description column, showing the description as
    ''' the item text. ItemData carries the keyboard number for each item.
    ''' </summary>
    Public Sub InitCombo(ByVal eKeyBoardType As cKeyboardHeadRec.eKeyBoardType, ByRef objCombo As ComboBoxEx, Optional ByVal szNoneText As String = "")
        Dim objItem As ComboBoxExItem
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        ' Column 1 is set up from a six-character sample and column 2 from a forty-character
        ' sample.
        objCombo.AddColFromChars(1, "999999")
        objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")
        ' The optional "none" entry goes first, with number and ItemData 0, which never clashes
        ' with a real level because only KeyboardNo values above 0 are listed.
        If szNoneText <> String.Empty Then
            objItem = New ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objItem.ToStringCol = 2
            objCombo.Items.Add(objItem)
        End If
        ' The recordset is closed after the loop whether or not Open succeeded. EndUpdate then
        ' pairs with the BeginUpdate at the top of the method.
        If Me.Open("SELECT KeyboardNo,Description FROM KEYBOARDHEAD WHERE KEYBOARDTYPE=" & eKeyBoardType & " ORDER BY KEYBOARDNO", True) Then
            Do While Not Me.EOF
                If Me.LongValue("KeyboardNo") > 0 Then
                    objItem = New ComboBoxExItem
                    objItem(1) = Me.IntValue("KeyboardNo")
                    objItem(2) = Me.StringValue("Description")
                    objItem.ToStringCol = 2
                    objItem.ItemData = Me.IntValue("KeyboardNo")
                    objCombo.Items.Add(objItem)
                End If
                Me.MoveNext()
            Loop
        End If
        Me.Close()
        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Four program numbers get fixed entries and return before any database query. Every other
    ''' program lists its keyboard levels, filtered by MakeFilter's clause combined with the
    ''' program's own where clause.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As EposDatabase.cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objValue As CustomControl.RoundedListview.RoundedListViewItem
        objView.ClearItems()
        Dim szWhere As String = Me.MakeFilter(szFilterField, szFilter)
        Dim szIDField As String = "KeyboardNo"
        ' The function bar view lists bar kinds taken from cFunctionBarDet.eFunctionBarTypes
        ' instead of keyboard rows, with each kind's value stored in ItemData.
        If lProgNo = cProgramItems.enumProgramOptions.eFunctionBar Then
            objValue = New CustomControl.RoundedListview.RoundedListViewItem
            objValue(1, 1) = ""
            objValue(2, 1) = "Main Bar"
            objValue.ItemData = cFunctionBarDet.eFunctionBarTypes.eMainKeyboard
            objView.AddItem(objValue)

            objValue = New CustomControl.RoundedListview.RoundedListViewItem
            objValue(1, 1) = ""
            objValue(2, 1) = "Table Plan"
            objValue.ItemData = cFunctionBarDet.eFunctionBarTypes.eTablePlan
            objView.AddItem(objValue)

            objValue = New CustomControl.RoundedListview.RoundedListViewItem
            objValue(1, 1) = ""
            objValue(2, 1) = "Condiment Lists"
            objValue.ItemData = cFunctionBarDet.eFunctionBarTypes.eCondimentLists
            objView.AddItem(objValue)

            objValue = New CustomControl.RoundedListview.RoundedListViewItem
            objValue(1, 1) = ""
            objValue(2, 1) = "HandHeld"
            objValue.ItemData = cFunctionBarDet.eFunctionBarTypes.eHandHeldMainKeyboard
            objView.AddItem(objValue)

            objValue = New CustomControl.RoundedListview.RoundedListViewItem
            objValue(1, 1) = ""
            objValue(2, 1) = "Kiosk"
            objValue.ItemData = cFunctionBarDet.eFunctionBarTypes.eKioskMode
            objView.AddItem(objValue)

            Exit Sub
        ElseIf lProgNo = cProgramItems.enumProgramOptions.ePaymentKeyboard Then
            ' The payment, program and reports views each show one fixed entry with ItemData 1.
            objValue = New CustomControl.RoundedListview.RoundedListViewItem
            objValue(1, 1) = ""
            objValue(2, 1) = "Payment Keyboard"
            objValue.ItemData = 1
            objView.AddItem(objValue)
            Exit Sub
        ElseIf lProgNo = cProgramItems.enumProgramOptions.eProgramKeyboard Then
            objValue = New CustomControl.RoundedListview.RoundedListViewItem
            objValue(1, 1) = ""
            objValue(2, 1) = "Program Keyboard"
            objValue.ItemData = 1
            objView.AddItem(objValue)
            Exit Sub
        ElseIf lProgNo = cProgramItems.enumProgramOptions.eReportsKeyboard Then
            objValue = New CustomControl.RoundedListview.RoundedListViewItem
            objValue(1, 1) = ""
            objValue(2, 1) = "Reports Keyboard"
            objValue.ItemData = 1
            objView.AddItem(objValue)
            Exit Sub
        End If
        ' The program's clause is joined with " WHERE " when the filter is empty, or " AND "
        ' otherwise. For example, with no filter, the main keyboard program yields " WHERE
        ' KeyboardType=" followed by that type's number.
        For Each objProg As EposDatabase.cRecordset.cProgInfo In m_CollProgramInfo.Items()
            If objProg.ProgramNo = lProgNo Then
                If szWhere.Length = 0 Then
                    szWhere &= " WHERE "
                Else
                    szWhere &= " AND "
                End If
                szWhere &= objProg.szWhereClause
            End If
        Next
        If Me.Open("SELECT KeyboardNo,Description FROM " & Me.TableName & szWhere & " ORDER BY " & szIDField, True) Then
            Do While Not Me.EOF
                ' Rows with KeyboardNo 0 or below are skipped here, as in the other list fillers.
                If Me.LongValue(szIDField) > 0 Then
                    objValue = New CustomControl.RoundedListview.RoundedListViewItem
                    objValue(1, 1) = Me.LongValue(szIDField)
                    objValue(2, 1) = Me.StringValue("Description")
                    objValue.ItemData = Me.LongValue(szIDField)
                    objView.AddItem(objValue)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Fills a ListBoxEx with each positive KeyboardNo and its description. It returns True even
    ''' when Open fails and the list is left empty.
    ''' </summary>
    Public Function InitListView(ByVal eKeyBoardType As cKeyboardHeadRec.eKeyBoardType, ByVal objView As CustomControl.ListBoxEx) As Boolean
        objView.BeginUpdate()
        objView.Items.Clear()

        If Me.Open("SELECT KeyboardNo,Description FROM KeyboardHead Where KeyboardType = " & eKeyBoardType & " ORDER BY KeyboardNo", True) Then
            Do While Not Me.EOF
                If Me.IntValue("KeyboardNo") > 0 Then
                    Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = Me.IntValue("KeyboardNo")
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.IntValue("KeyboardNo")
                    objView.Items.Add(objItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
        objView.EndUpdate()
        Return True
    End Function

    ''' <summary>
    ''' ListView version of the same list. The number goes in the first column and in Tag, and the
    ''' description goes in the subitem.
    ''' </summary>
    Public Sub InitListView(ByVal eKeyBoardType As cKeyboardHeadRec.eKeyBoardType, ByVal objView As System.Windows.Forms.ListView)
        objView.BeginUpdate()
        objView.Items.Clear()
        If Me.Open("Select * from KeyboardHead Where KeyboardType = " & eKeyBoardType & " ORDER BY KeyboardNo", True) Then
            Do While Not Me.EOF
                If Me.IntValue("KeyboardNo") > 0 Then
                    Dim szDesc As String = Me.StringValue("Description")
                    ' A blank description is shown as "Keyboard Level n", so keyboard 4 with no
                    ' text appears as "Keyboard Level 4".
                    If szDesc.Length = 0 Then szDesc = "Keyboard Level " & CStr(Me.IntValue("KeyboardNo"))
                    Dim objListItem As New System.Windows.Forms.ListViewItem
                    objListItem.Text = CStr(Me.IntValue("KeyboardNo"))
                    objListItem.SubItems.Add(szDesc)
                    objListItem.Tag = Me.IntValue("KeyboardNo")
                    objView.Items.Add(objListItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
        objView.EndUpdate()
    End Sub


End Class
