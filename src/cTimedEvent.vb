' Maintains the TimedEvents table of timed event definitions and a shared in-memory cache of them,
' keyed by event number as a Long. The first instance built registers the field, program and index
' layout into shared collections that every later instance reuses. Incoming delimited lines are
' written one row each through DecodeRenvaDexLine, and RenvaDexGetDataPreFetch empties both the
' table and the cache. Cache and UpdateCache turn table rows into cTimedEventRec objects. The
' lookup methods load that cache on first use and filter it by event type, enabled state, time
' validity and per-location restriction records.
Imports System.Data.SqlServerCe
Public Class cTimedEvent
    Inherits cRecordset


    ''' <summary>
    ''' Only the first instance fills the shared layout collections; later instances just set the
    ''' table names and reuse them.
    ''' </summary>
    Public Sub New()
        TableName = "TimedEvents"
        MyBase.RenvaDexTableName = "TimedEventsTill"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            MyBase.AddProg(cProgramItems.enumProgramOptions.eTimedEvents, "Timed Events", "frmTimedEvents", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            MyBase.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            MyBase.AddField("EventNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "EventNo")
            MyBase.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            MyBase.AddField("EventType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "EventType")
            MyBase.AddField("Offset1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Offset1")
            MyBase.AddField("Offset2", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Offset2")
            MyBase.AddField("Mon", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Mon")
            MyBase.AddField("Tue", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Tue")
            MyBase.AddField("Wed", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Wed")
            MyBase.AddField("Thr", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Thr")
            MyBase.AddField("Fri", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Fri")
            MyBase.AddField("Sat", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Sat")
            MyBase.AddField("Sun", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Sun")
            MyBase.AddField("Enabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Enabled")
            MyBase.AddField("StartTime", cFieldInfo.enumdbFieldType.StringField, 0, 5, False, "StartTime")
            MyBase.AddField("EndTime", cFieldInfo.enumdbFieldType.StringField, 0, 5, False, "EndTime")
            MyBase.AddField("DisableOnBusDay", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 covers EventNo, the column that Save, the cache keys and every list fill use
            ' to identify an event.
            MyBase.AddIndex(1, New String() {"EventNo"}, False)
        End If
    End Sub

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    '-----------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    '-----------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Deletes every row of the table and, only when that delete succeeds, empties the shared
    ''' cache, so no lookup returns events from the removed rows; on failure the cache is left as it
    ''' was and False is returned.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        If MyBase.Execute("Delete From " & TableName, True) Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function

    '-----------------------------------------------------------------------------------------
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        Dim arrValues() As String
        Dim objField As cFieldInfo
        Dim l As Integer
        Dim szField As String
        Dim szTime As String
        Dim iHours As Integer
        Dim iMins As Integer
        Dim iSecs As Integer
        Dim iYear As Integer
        Dim iMonth As Integer
        Dim iDay As Integer
        Dim iTime() As String
        Dim iDate() As String
        If (Not (szLine Is Nothing)) Then
            If (szLine.Length > 0) Then
                arrValues = szLine.Split(ASCII.ETX)
                szField = String.Empty
                ' A value count that differs from the field count skips the line entirely: no row
                ' is written and the recordset is never opened.
                If (arrValues.Length = arrFields.Count) Then
                    ' Querying ID = -1 normally finds no row, so EOF is true and AddNew creates a
                    ' fresh row; only a row already stored with ID -1 would be edited instead.
                    If (Me.Open("Select * From " & Me.TableName & " WHERE ID = -1", False)) Then
                        ' With more than one matching row nothing is written, though Close below
                        ' still runs.
                        If (Me.RecordCount <= 1) Then
                            If (Me.EOF) Then
                                Me.AddNew()
                            Else
                                Me.Edit()
                            End If
                            For l = 0 To arrFields.Count - 1
                                objField = arrFields.Item(l)
                                If (Not (objField Is Nothing)) Then
                                    ' Position l in the split line pairs with the field at
                                    ' position l in arrFields; Nothing entries in arrFields leave
                                    ' their value unused.
                                    szField = arrValues.GetValue(l)
                                    Select Case objField.Type
                                        Case cFieldInfo.enumdbFieldType.DateTime
                                            ' A DateTime value must be a date and a time separated
                                            ' by one space, the date as year/month/day and the
                                            ' time as hours:minutes:seconds; a value without
                                            ' exactly one space leaves the column unassigned.
                                            iTime = szField.Split(" "c)
                                            If (iTime.Length = 2) Then
                                                szField = iTime(0)
                                                szTime = iTime(1)
                                                iDate = szField.Split("/")
                                                iTime = szTime.Split(":")
                                                If (iDate.Length = 3) Then
                                                    ' Each part converts in its own Try so one bad part
                                                    ' does not stop the others; a part that fails, or a
                                                    ' date or time without exactly three parts, keeps
                                                    ' the variable's earlier value in this call, which
                                                    ' starts at 0.
                                                    Try
                                                        iYear = iDate(0)
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iMonth = iDate(1)
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iDay = iDate(2)
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                                If (iTime.Length = 3) Then
                                                    Try
                                                        iHours = iTime(0)
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iMins = iTime(1)
                                                    Catch ex As Exception
                                                    End Try
                                                    Try
                                                        iSecs = iTime(2)
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                                Me.Fields(objField.FieldName) = cUtilities.MakeDate(iYear, iMonth, iDay, iHours, iMins, iSecs)
                                            End If
                                        Case cFieldInfo.enumdbFieldType.BitField
                                            ' Only the exact text "1" stores True; "0", "True",
                                            ' blanks and anything else store False.
                                            If (arrValues(l) = "1") Then
                                                Me.Fields(objField.FieldName) = True
                                            Else
                                                Me.Fields(objField.FieldName) = False
                                            End If
                                        Case Else
                                            ' Every other field type is assigned the raw text
                                            ' unchanged.
                                            Me.Fields(objField.FieldName) = szField
                                    End Select
                                End If
                            Next
                            Me.Update()
                        End If
                    End If
                    ' Close runs whenever the value count matched, including when Open failed.
                    Me.Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties the shared cache in place; the Hashtable itself remains, so later lookups see a
    ''' non-Nothing empty cache and do not reload it from the table until Cache or UpdateCache runs.
    ''' </summary>
    Public Sub ClearCache()
        If (m_Cache Is Nothing = False) Then
            m_Cache.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list as one 500-wide column; each entry shows a label and stores its
    ''' cTimedEventRec.eEventTypes value in ItemData, so callers must read the chosen type from
    ''' ItemData rather than from the list index. "None" maps to Unknown.
    ''' </summary>
    Public Sub InitEventTypeCombo(ByRef ComEventType As CustomControl.ComboBoxEx)
        Dim objComboEx As CustomControl.ComboBoxExItem

        ComEventType.Items.Clear()

        ComEventType.AddCol(1, 500) 'Event type

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "None"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.Unknown
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Change Price Level"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.PriceLevelChange
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Prohibit Selling Items"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.ProhibitSellingItems
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Keyboard Level Change"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.KeyboardLevelChange
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Disable Age Check"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.DisableAgeChecking
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Age Check On Transaction Count"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.AgeCheckOnTransactionCount
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Suppress EFT Charitable Donation"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.SuppressEFTCharitableDonation
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Suppress EFT Gratuity"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.SuppressEFTGratuity
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Send EFT OffLine Transactions"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.SendEFTOffLineTransactions
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Shift Price Level"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.PriceLevelShift
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Send EFT Info"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.SendEFTInfo
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Refusal Reason On Transaction Count"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.RefusalResonOnTransactionCount
        ComEventType.Items.Add(objComboEx)

        objComboEx = New CustomControl.ComboBoxExItem
        objComboEx.Item(1) = "Only Send PLUS With Condiments To KPKV"
        objComboEx.ItemData = cTimedEventRec.eEventTypes.OnlySendPLUSWithCondimentsToKPKV
        ComEventType.Items.Add(objComboEx)

    End Sub

    ''' <summary>
    ''' Returns one enabled event of the requested type that applies on dtBusDate, has
    ''' TimeAndDateValid true and has no restriction entry for iEcrLocation, or Nothing. When
    ''' several qualify, the one returned depends on Hashtable enumeration order, which is not
    ''' defined.
    ''' </summary>
    Default Public ReadOnly Property InEvent(ByVal eEventType As cTimedEventRec.eEventTypes, ByVal iEcrLocation As Integer, ByVal dtBusDate As Date) As cTimedEventRec
        Get
            Dim d As DictionaryEntry
            Dim objSrc As cTimedEventRec
            Dim objArray() As cTimedEventRec = Nothing
            Dim objRet As cTimedEventRec = Nothing
            Dim iCount As Integer = 0
            Dim objLocationsRestricted As New cLocationsRestrict
            Dim objLocationsRestrictedRec As cLocationsRestrictRec
            Dim objCacheClone As Hashtable = Nothing

            ' The cache is loaded from the table only when it has never been created; an emptied
            ' cache is not reloaded here.
            If (Me.m_Cache Is Nothing) Then Me.Cache()
            Try
                ' Looping over a shallow clone keeps the enumeration valid if the shared cache is
                ' added to or cleared meanwhile; if cloning throws, the property returns Nothing.
                objCacheClone = m_Cache.Clone
            Catch ex As Exception
                objCacheClone = Nothing
            End Try

            If objCacheClone Is Nothing = False Then
                For Each d In objCacheClone
                    objSrc = CType(d.Value, cTimedEventRec)
                    If (objSrc.m_EventType = eEventType And objSrc.m_Enabled) Then

                        ' The record's default property decides whether the event applies on
                        ' dtBusDate.
                        If (objSrc(dtBusDate)) Then
                            If objSrc.TimeAndDateValid Then ' Event  has a due time
                                ' Unlike GetEvents, this lookup runs for every location value,
                                ' including 0 or less; any restriction record found for this
                                ' location and event number excludes the event.
                                objLocationsRestrictedRec = objLocationsRestricted.FindCache(iEcrLocation, _
                                    cLocationsRestrict.eRestrictType.eNumTimedEvents, objSrc.m_EventNo)
                                If (objLocationsRestrictedRec Is Nothing) Then
                                    objRet = objSrc
                                    ' The jump leaves the loop at the first match but still passes
                                    ' through the clone cleanup below.
                                    GoTo tidyup
                                End If
                            End If
                        End If

                    End If
                Next


tidyup:
                ' Clearing the clone removes only its own entries; the shared cache and its
                ' records are unaffected.
                objCacheClone.Clear()
                objCacheClone = Nothing
            End If
            Return objRet
        End Get
    End Property

    ''' <summary>
    ''' Returns every cached event of the requested type that is not restricted at iEcrLocation,
    ''' ignoring the enabled flag, the business date and the time checks. The result is Nothing
    ''' rather than an empty array when nothing matches, and its order follows Hashtable
    ''' enumeration.
    ''' </summary>
    Public Function GetEvents(ByVal eEventType As cTimedEventRec.eEventTypes, ByVal iEcrLocation As Integer) As cTimedEventRec()
        Dim objArray() As cTimedEventRec = Nothing
        Dim objRet As cTimedEventRec = Nothing
        Dim iCount As Integer = 0
        Dim d As DictionaryEntry
        Dim objSrc As cTimedEventRec
        Dim objLocationsRestricted As New cLocationsRestrict
        Dim objLocationsRestrictedRec As cLocationsRestrictRec
        Dim objCacheClone As Hashtable = Nothing

        ' Because Cache always creates the Hashtable, the check on the next line only guards a
        ' cache that is still Nothing after loading.
        If (m_Cache Is Nothing) Then Me.Cache()
        If (Me.m_Cache Is Nothing = False) Then

            Try
                objCacheClone = Me.m_Cache.Clone
            Catch ex As Exception
                objCacheClone = Nothing
            End Try

            If (objCacheClone Is Nothing = False) Then
                For Each d In objCacheClone
                    objSrc = CType(d.Value, cTimedEventRec)

                    objLocationsRestrictedRec = Nothing
                    ' A location of 0 or less skips the restriction lookup, so every cached event
                    ' of the type is returned.
                    If iEcrLocation > 0 Then
                        objLocationsRestrictedRec = objLocationsRestricted.FindCache( _
                            iEcrLocation, cLocationsRestrict.eRestrictType.eNumTimedEvents, objSrc.m_EventNo)
                    End If
                    If (objLocationsRestrictedRec Is Nothing) AndAlso objSrc.m_EventType = eEventType Then
                        If (iCount = 0) Then
                            ' The array grows one slot per match while Preserve keeps earlier
                            ' entries; three matches resize it to lengths 1, 2 and 3.
                            ReDim objArray(iCount)
                        Else
                            ReDim Preserve objArray(iCount)
                        End If
                        objArray(iCount) = objSrc
                        iCount += 1
                    End If
                Next
            End If
        End If
        Return objArray
    End Function


    ''' <summary>
    ''' Applies InEvent's filters except the business-date check and collects every qualifying event
    ''' instead of stopping at the first; returns Nothing when none qualify.
    ''' </summary>
    Public Function InEvents(ByVal eEventType As cTimedEventRec.eEventTypes, ByVal iEcrLocation As Integer) As cTimedEventRec()
        Dim objSrc As cTimedEventRec
        Dim objArray() As cTimedEventRec = Nothing
        Dim objRet As cTimedEventRec = Nothing
        Dim iCount As Integer = 0
        Dim d As DictionaryEntry
        Dim objLocationsRestricted As New cLocationsRestrict
        Dim objLocationsRestrictedRec As cLocationsRestrictRec
        Dim objCacheClone As Hashtable = Nothing

        If (m_Cache Is Nothing) Then Me.Cache()
        If (Me.m_Cache Is Nothing = False) Then

            Try
                objCacheClone = Me.m_Cache.Clone
            Catch ex As Exception
                objCacheClone = Nothing
            End Try

            If objCacheClone Is Nothing = False Then
                For Each d In objCacheClone
                    objSrc = CType(d.Value, cTimedEventRec)
                    If (objSrc.m_EventType = eEventType And objSrc.m_Enabled) Then
                        If objSrc.TimeAndDateValid Then ' Event  has a due time
                            ' iEcrLocation is passed unchanged, so values of 0 or less are still
                            ' looked up here, unlike in GetEvents.
                            objLocationsRestrictedRec = objLocationsRestricted.FindCache(iEcrLocation, _
                                cLocationsRestrict.eRestrictType.eNumTimedEvents, objSrc.m_EventNo)
                            If (objLocationsRestrictedRec Is Nothing) Then
                                objRet = objSrc
                                If (iCount = 0) Then
                                    ReDim objArray(iCount)
                                Else
                                    ReDim Preserve objArray(iCount)
                                End If
                                objArray(iCount) = objRet
                                iCount += 1
                            End If
                        End If

                    End If
                Next
                objCacheClone.Clear()
                objCacheClone = Nothing
            End If
        End If
        Return objArray
    End Function

    ''' <summary>
    ''' Writes objRec to the row with the same event number, adding the row when none exists, and
    ''' returns the result of Update; a Nothing record or an event number of 0 or less writes
    ''' nothing and returns False.
    ''' </summary>
    Public Function Save(ByVal objRec As cTimedEventRec) As Boolean
        Dim bRet As Boolean = False
        If Not (objRec Is Nothing) Then
            If (objRec.m_EventNo > 0) Then
                ' Find positions the recordset on the existing row so Edit overwrites it; EventNo
                ' is assigned only for a new row because it is the lookup key and does not change.
                If Find("EventNo=" & CStr(objRec.m_EventNo), False) Then
                    Me.Edit()
                Else
                    Me.AddNew()
                    Me.Fields("EventNo") = objRec.m_EventNo
                End If
                Me.Fields("Description") = objRec.m_Description
                Me.Fields("EventType") = objRec.m_EventType
                Me.Fields("Offset1") = objRec.m_Offset1
                Me.Fields("Offset2") = objRec.m_Offset2
                Me.Fields("Mon") = objRec.m_Mon
                Me.Fields("Tue") = objRec.m_Tue
                Me.Fields("Wed") = objRec.m_Wed
                Me.Fields("Thr") = objRec.m_Thr
                Me.Fields("Fri") = objRec.m_Fri
                Me.Fields("Sat") = objRec.m_Sat
                Me.Fields("Sun") = objRec.m_Sun
                Me.Fields("Enabled") = objRec.m_Enabled
                Me.Fields("StartTime") = objRec.m_StartTime
                Me.Fields("EndTime") = objRec.m_EndTime
                ' A DisableOnBusDay in year 1, the value of an unset Date, is not written, so an
                ' existing row keeps its stored value and a new row leaves the column unassigned.
                If (objRec.DisableOnBusDay.Year > 1) Then
                    Me.Fields("DisableOnBusDay") = objRec.DisableOnBusDay
                End If
                bRet = Me.Update()
                ' Close runs even when Update returns False.
                Me.Close()
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Cache keys are boxed Long event numbers, so the text key is converted with CLng first; a
    ''' String key would never match. A Nothing or empty key is ignored, while non-numeric text
    ''' makes CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (szKey Is Nothing = False) Then
            If (szKey.Length > 0) Then
                If Not (m_Cache Is Nothing) Then
                    Dim lKey As Long = CLng(szKey)
                    If m_Cache.Contains(lKey) Then
                        m_Cache.Remove(lKey)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives the current row's event number, the same value UpdateCache reads as a Long to key the
    ''' cache.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("EventNo")
        End Get
    End Property

    ''' <summary>
    ''' Adds or refreshes the cache entry for the recordset's current row. An existing record object
    ''' is refreshed in place, so references already handed out see the new values; otherwise a new
    ''' record is created and stored under the event number.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objTimedEventRec As cTimedEventRec
        Dim lEventNo As Long

        ' Reading EventNo into a Long keeps the key type the same as in FindCache and
        ' RemoveCacheRec.
        lEventNo = Me.Fields("EventNo")

        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        End If
        If (m_Cache Is Nothing = False) Then
            If (m_Cache.ContainsKey(lEventNo)) Then
                objTimedEventRec = CType(m_Cache.Item(lEventNo), cTimedEventRec)
            Else
                objTimedEventRec = New cTimedEventRec
                m_Cache.Add(lEventNo, objTimedEventRec)
            End If
            objTimedEventRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from every row of the table; the Hashtable is cleared rather than
    ''' replaced, so the shared reference stays the same object.
    ''' </summary>
    Public Overrides Sub Cache()
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        ' If Find fails, the cache exists but stays empty, and the lookups will not retry the load
        ' because they test only for Nothing.
        If (Me.Find("", True)) Then
            While (Not (Me.EOF))
                Me.UpdateCache()
                Me.MoveNext()
            End While
        End If
        ' Close runs whether or not Find found rows.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Lists the event number and description of rows matching the filter from MakeFilter, in
    ''' event-number order, skipping rows whose EventNo is 0 or less; ItemData carries the event
    ''' number for the caller.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, _
        ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objRoundedListViewItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szOrderBy As String
        Dim szSql As String
        Dim szSortKeyField As String

        objView.ClearItems()
        szSql = Me.MakeFilter(szFilterField, szFilter)
        szSortKeyField = "EventNo"

        szOrderBy = " ORDER BY " & szSortKeyField
        If (Me.Open("SELECT EventNo,Description FROM " & Me.TableName & szSql & szOrderBy, True)) Then
            While (Me.EOF = False)
                If (Me.Fields(szSortKeyField) > 0) Then
                    objRoundedListViewItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objRoundedListViewItem.Item(1, 1) = Me.Fields(szSortKeyField)
                    objRoundedListViewItem.Item(2, 1) = Me.Fields("Description")
                    objRoundedListViewItem.ItemData = Me.Fields(szSortKeyField)
                    objView.AddItem(objRoundedListViewItem)
                End If
                Me.MoveNext()
            End While
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Fills a ListBoxEx the same way as InitProgramView but with no filter, listing each row with
    ''' a positive event number in ascending order.
    ''' </summary>
    Public Sub InitListView(ByVal objView As CustomControl.ListBoxEx)
        Dim objListBoxEx As CustomControl.ListBoxEx.ListBoxExItem
        objView.Items.Clear()
        If (Me.Open("SELECT EventNo,Description FROM " & Me.TableName & "" & " ORDER BY EventNo", False)) Then
            While (Me.EOF = False)
                If (Me.Fields("EventNo") > 0) Then
                    objListBoxEx = New CustomControl.ListBoxEx.ListBoxExItem
                    objListBoxEx.Item(1, 1) = Me.Fields("EventNo")
                    objListBoxEx.Item(2, 1) = Me.Fields("Description")
                    objListBoxEx.ItemData = Me.Fields("EventNo")
                    objView.Items.Add(objListBoxEx)
                End If
                Me.MoveNext()
            End While
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' lOffset is the event number; it must stay a Long because the cache keys are boxed Longs. The
    ''' cache is loaded on first use, and an unknown number returns Nothing.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cTimedEventRec
        Dim objRec As cTimedEventRec
        If (m_Cache Is Nothing) Then
            Cache()
        End If
        If (m_Cache.ContainsKey(lOffset)) Then
            objRec = m_Cache.Item(lOffset)
        Else
            objRec = Nothing
        End If
        Return objRec
    End Function

    ''' <summary>
    ''' Fills two columns, event number and description. A leading entry with 0 in both the number
    ''' column and ItemData is added only when szNoneText is not empty, and szNoneText must not be
    ''' Nothing because its Length is read. Unlike the list views, rows with EventNo 0 or less are
    ''' included.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim objComboEx As CustomControl.ComboBoxExItem

        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 300)

        If (szNoneText.Length > 0) Then
            objComboEx = New CustomControl.ComboBoxExItem
            objComboEx.Item(1) = 0
            objComboEx.Item(2) = szNoneText
            objComboEx.ItemData = 0
            objCombo.Items.Add(objComboEx)
        End If

        If (Me.Open("SELECT EventNo,Description FROM " & Me.TableName & "" & " ORDER BY EventNo", True)) Then
            While (Me.EOF = False)
                objComboEx = New CustomControl.ComboBoxExItem
                objComboEx.Item(1) = Me.Fields("EventNo")
                objComboEx.Item(2) = Me.Fields("Description")
                objComboEx.ItemData = Me.Fields("EventNo")
                objCombo.Items.Add(objComboEx)
                Me.MoveNext()
            End While
        End If
        ' Close runs whether or not Open succeeded.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Shared by all instances: maps a Long event number to its cTimedEventRec, and stays Nothing
    ''' until the first load.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    ''' <summary>
    ''' Layout collections built once by the first constructor and returned by FieldInfo,
    ''' ProgramInfo and IndexInfo.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
 
End Class
