' Stores day-of-week and time-of-day restriction rows in the TimeRestrictions table, each tied to
' a restriction type and to the offset of the item it restricts, and answers whether an item may
' be used at a given moment. Rows come from delimited import lines, after the program's existing
' rows are purged first, or from a ListView editor that loads one item's rows and later rewrites
' them as a whole. A Hashtable shared by all instances holds one cTimeRestrictionsRec per row
' under the key "type:offset:line". IsAllowed and GetRestrictions load that cache on first use,
' and the delete, save and import paths drop the entries they affect. Schema, program and index
' metadata are also shared, and the first constructor builds them once.
Option Explicit On

Imports System.Windows.Forms

Public Class cTimeRestrictions
	Inherits cRecordset

    ''' <summary>
    ''' The three metadata collections are shared and filled only by the first constructor, so every
    ''' instance returns the same objects from FieldInfo, ProgramInfo and IndexInfo.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Private m_bWantDescription As Boolean

    ''' <summary>
    ''' Shared by every instance, so a Cache or ClearCache call from one instance changes what all
    ''' others see. Keys are "RestrictionType:TypeOffset:LineNum" built from the row fields and
    ''' values are cTimeRestrictionsRec. It stays Nothing until Cache or UpdateCache first runs.
    ''' </summary>
    Private Shared m_Cache As Collections.Hashtable = Nothing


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
    ''' When True, InitListView adds a leading Description column and InitItem shifts the days,
    ''' times and enabled values one sub-item to the right; set it before both so the headers and
    ''' sub-items line up.
    ''' </summary>
    Public Property WantDescription() As Boolean
        Get
            Return m_bWantDescription
        End Get
        Set(ByVal bWantDescription As Boolean)
            m_bWantDescription = bWantDescription
        End Set
    End Property

    ''' <summary>
    ''' Runs before an import. It deletes the rows matching the program's where clause and, only if
    ''' that delete succeeds, drops the cached entries for the restriction type that program covers;
    ''' the delete result is returned.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        Dim bResult As Boolean

        'Purge existing exception records, so the file will only contain data for the fep for which it is processing
        If Execute("Delete From " & Me.TableName & " WHERE " & objProgInfo.szWhereClause, True) Then

            ' A program not listed here still has its rows deleted, but its cache entries stay.
            Select Case objProgInfo.ProgramNo
                Case cProgramItems.enumProgramOptions.eAdjustMents
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eAdjustments)
                Case cProgramItems.enumProgramOptions.eUpSelling
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eUpSelling)

                Case cProgramItems.enumProgramOptions.ePromptGroups
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.ePromptGroups)

                Case cProgramItems.enumProgramOptions.eMacros
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eMacros)

                Case cProgramItems.enumProgramOptions.eMedias
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eMedias)

                ' This program clears two restriction types, the voucher-issue rules and the
                ' voucher-redeem rules. The voucher-redeem rules still in the table are then read
                ' back into a loaded cache.
                Case cProgramItems.enumProgramOptions.eReceiptVoucherDesign
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eReceiptVoucherIssue)
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eVoucherRedeemTimes)
                    ' Reloading is skipped when no cache has been built yet; the first IsAllowed
                    ' or GetRestrictions call will then load the whole table anyway.
                    If Not m_Cache Is Nothing Then
                        If Open("Select * From " & TableName & " WHERE RestrictionType=" & CStr(cTimeRestrictionsRec.eNumRestrictionTypes.eVoucherRedeemTimes), True) Then
                            While Not EOF
                                UpdateCache()
                                MoveNext()
                            End While
                        End If
                        ' Close runs whether or not Open succeeded.
                        Me.Close()
                    End If

                Case cProgramItems.enumProgramOptions.eLoyaltyBonusOffer
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eLoyaltyBonusOffers)

                Case cProgramItems.enumProgramOptions.eRearImages
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eRearImages)

                Case cProgramItems.enumProgramOptions.eMediaPromptGroups
                    ClearCache(cTimeRestrictionsRec.eNumRestrictionTypes.eMediaPromptGroups)

            End Select

            bResult = True
        Else
            bResult = False
        End If

        Return bResult
    End Function


    ' ============================================================================================
    ' Purpose:  This maybe overridden in derived recordsets.  It contains a recordset specific
    '           decode routine for lines from Renvadex files.
    '
    ' Comments: An arrFields array containing flds for a particular recordset is supplied.  The
    '           routine iterates thru the flds reading corresponding data from szLine and adding
    '           data to the recordset.
    '           The line has been removed from the input file prior to calling this routine.
    ' ============================================================================================
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        Dim arrLineParts() As String
        Dim objField As cFieldInfo
        Dim i As Integer
        Dim szValue As String
        Dim iNumFields As Integer
        Dim eFldType As cFieldInfo.enumdbFieldType
        Dim arrParts() As String
        Dim szTime, szTemp As String
        Dim iStartHour, iStartMin, iStartSecs As Integer

        Dim iStartDay As Integer
        Dim iStartMon As Integer
        Dim iStartYear As Integer
        Dim dtNewDate As DateTime

        If Not szLine Is Nothing AndAlso szLine.Length > 0 Then

            ' Parts are split on the Chr(3) control character and matched to arrFields by
            ' position, so part i fills field i.
            arrLineParts = szLine.Split(Chr(3))
            szTemp = String.Empty

            'Should be equal and if not, ignore the line.
            If arrLineParts.Length = arrFields.Count Then

                ' The ID = -1 query normally returns no rows, so EOF is True and AddNew starts a
                ' new row; a failed Open or a RecordCount above one leaves the line unwritten.
                If Me.Open("Select * From " & TableName & " WHERE ID = -1", False) AndAlso RecordCount <= 1 Then
                    If Me.EOF Then
                        Me.AddNew()
                    Else
                        Me.Edit()
                    End If

                    iNumFields = arrFields.Count - 1

                    For i = 0 To iNumFields
                        objField = CType(arrFields(i), cFieldInfo)

                        ' A Nothing entry in arrFields skips its part, leaving that column at its
                        ' new-row default.
                        If Not objField Is Nothing Then
                            szValue = arrLineParts(i)

                            'Transform the data.
                            eFldType = objField.Type
                            Select Case eFldType
                                Case cFieldInfo.enumdbFieldType.DateTime
                                    'For current time restrictions, the value is held in dd/mm/yyyy for start date and end date
                                    '02/00/2004 05:00:00
                                    arrParts = szValue.Split(" "c)
                                    ' A value without exactly one space, such as a bare date, is
                                    ' not written. The first part (held in szTime) is the date and
                                    ' the second (held in szDate) is the time; "15/06/2004
                                    ' 13:30:00" gives day 15, month 6, year 2004, hour 13, minute
                                    ' 30, second 0.
                                    If arrParts.Length = 2 Then
                                        szTime = arrParts(0)
                                        Dim szDate As String = arrParts(1)

                                        Dim arrDate() As String
                                        Dim arrTime() As String

                                        arrDate = szTime.Split("/"c)
                                        arrTime = szDate.Split(":"c)

                                        If arrDate.Length = 3 Then
                                            ' A part that does not parse skips the field and
                                            ' leaves it unset.
                                            Try
                                                iStartDay = CInt(arrDate(0))
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                            Try
                                                iStartMon = CInt(arrDate(1))
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                            Try
                                                iStartYear = CInt(arrDate(2))
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                        End If
                                        If arrTime.Length = 3 Then
                                            Try
                                                iStartHour = CInt(arrTime(0))
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                            Try
                                                iStartMin = CInt(arrTime(1))
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                            Try
                                                iStartSecs = CInt(arrTime(2))
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                        End If

                                        ' cUtilities.MakeDate receives the parts in day, month,
                                        ' year, hour, minute, second order.
                                        dtNewDate = cUtilities.MakeDate(iStartDay, iStartMon, iStartYear, iStartHour, iStartMin, iStartSecs)
                                        Me.Fields(objField.FieldName) = dtNewDate
                                    End If

                                Case cFieldInfo.enumdbFieldType.BitField
                                    ' Only the exact text "1" sets the bit; "0", "true", a blank
                                    ' or anything else stores False.
                                    If arrLineParts(i) = "1" Then
                                        Me.Fields(objField.FieldName) = True
                                    Else
                                        Me.Fields(objField.FieldName) = False
                                    End If

                                Case Else
                                    ' Every other field type receives the raw text, and any
                                    ' conversion is left to the field assignment.
                                    Me.Fields(objField.FieldName) = szValue
                            End Select
                        End If
                    Next

                    ' One Update per line, after all its fields are set.
                    Me.Update()
                End If

                ' Close runs even when Open failed or no row was written, so each call leaves the
                ' recordset closed.
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every cached entry whose key starts with the numeric type value followed by a colon.
    ''' The colon stops type 1 from also matching keys of type 10 or 11. Keys are gathered first and
    ''' removed afterwards, because changing a Hashtable while it is being enumerated makes the
    ''' enumerator throw.
    ''' </summary>
    Sub ClearCache(ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes)
        Dim szKey As String
        Dim arrDelete As New ArrayList
        Dim enumCache As IDictionaryEnumerator
        Dim cDictRec As DictionaryEntry
        Dim oObject As Object

        If Not m_Cache Is Nothing Then
            enumCache = m_Cache.GetEnumerator()
            While enumCache.MoveNext()
                oObject = enumCache.Current
                cDictRec = CType(oObject, DictionaryEntry)
                szKey = CStr(cDictRec.Key)
                If Not szKey Is Nothing AndAlso szKey.StartsWith(CStr(eType) & ":") Then
                    arrDelete.Add(szKey)
                End If
            End While
        End If

        ' With no cache, arrDelete stays empty, so m_Cache is never touched here.
        For Each szKey In arrDelete
            If m_Cache.ContainsKey(szKey) Then
                m_Cache.Remove(szKey)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every instance works on the TimeRestrictions table. The shared collections are built only
    ''' while still Nothing, so later constructions reuse them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.TableName = "TimeRestrictions"

        If m_CollProgramInfo Is Nothing Then

            m_CollProgramInfo = New cCollection
            'Program info 
            With m_CollProgramInfo
                ' Through the filter string it is registered with, each program is tied to one
                ' RestrictionType value, from 1 to 9 in the order listed.
                AddProg(cProgramItems.enumProgramOptions.eAdjustMents, "AdjustmentTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(1), True, "RestrictionType=" & CStr(1))
                AddProg(cProgramItems.enumProgramOptions.eUpSelling, "UpSellingTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(2), True, "RestrictionType=" & CStr(2))
                AddProg(cProgramItems.enumProgramOptions.ePromptGroups, "PromptGroupTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(3), True, "RestrictionType=" & CStr(3))
                AddProg(cProgramItems.enumProgramOptions.eMacros, "MacroTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(4), True, "RestrictionType=" & CStr(4))
                AddProg(cProgramItems.enumProgramOptions.eMedias, "MediaTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(5), True, "RestrictionType=" & CStr(5))
                AddProg(cProgramItems.enumProgramOptions.eReceiptVoucherDesign, "ReceiptVoucherDesignTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(6), True, "RestrictionType=" & CStr(6))
                AddProg(cProgramItems.enumProgramOptions.eLoyaltyBonusOffer, "LoyaltyBonusOfferTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(7), True, "RestrictionType=" & CStr(7))
                AddProg(cProgramItems.enumProgramOptions.eRearImages, "RearImageTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(8), True, "RestrictionType=" & CStr(8))
                AddProg(cProgramItems.enumProgramOptions.eMediaPromptGroups, "MediaPromptGroupTimeRestrictions", "", 0, True, False, True, True, True, True, True, False, "RestrictionType=" & CStr(9), True, "RestrictionType=" & CStr(9))
            End With
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            With m_FieldInfo
                ' ID is the key field. RestrictionType, TypeOffset and LineNum together form the
                ' cache key, and StartTime and EndTime are five-character strings rather than
                ' DateTime columns.
                AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
                AddField("RestrictionType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RestrictionType")
                AddField("TypeOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "TypeOffset")
                AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "LineNum")
                AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
                AddField("Mon", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Mon")
                AddField("Tue", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Tue")
                AddField("Wed", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Wed")
                AddField("Thr", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Thr")
                AddField("Fri", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Fri")
                AddField("Sat", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Sat")
                AddField("Sun", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Sun")
                AddField("Enabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Enabled")
                AddField("StartTime", cFieldInfo.enumdbFieldType.StringField, 0, 5, False, "StartTime")
                AddField("EndTime", cFieldInfo.enumdbFieldType.StringField, 0, 5, False, "EndTime")
            End With
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' VB arrays are declared by upper bound, so (1) gives the two slots used below.
            Dim arrIndexParts(1) As String

            'Type and type id
            arrIndexParts(0) = "RestrictionType"
            arrIndexParts(1) = "TypeOffset"
            ' Index 1 covers RestrictionType then TypeOffset, the pair that the type-and-offset
            ' queries in this class filter on.
            AddIndex(1, arrIndexParts, False)
        End If
    End Sub

    ''' <summary>
    ''' Removes rows whose RestrictionType is below 1, then removes duplicate rows that share
    ''' RestrictionType, TypeOffset and LineNum. Reading in ID order keeps the lowest ID of each
    ''' group: if IDs 5 and 9 both give the key "3:12:1", 5 is kept and 9 is deleted.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim hshUnique As New Hashtable
        Dim arrDelete As New ArrayList
        Dim iCount As Integer

        DeleteALL("RestrictionType < 1")

        If Open("Select * from " & TableName & " order by ID", True) Then
            While Not EOF
                'get the key field
                Dim sTestKey As String = CStr(Fields("RestrictionType") & ":" & Fields("TypeOffset") & ":" & Fields("LineNum"))

                If Not hshUnique.ContainsKey(sTestKey) Then
                    hshUnique.Add(sTestKey, Nothing)
                Else
                    arrDelete.Add(Fields("ID"))
                End If
                MoveNext()
            End While
        End If

        ' IDs are deleted only after Close, so the recordset is never changed during the scan; a
        ' failed Open leaves arrDelete empty and nothing more is removed.
        Close()

        For iCount = 0 To arrDelete.Count - 1
            DeleteALL("ID=" & arrDelete(iCount))
        Next iCount
    End Sub

    ''' <summary>
    ''' Removes one entry by its exact key, in the form CacheKey builds. A Nothing or empty key, a
    ''' missing cache or an unknown key changes nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            If m_Cache.Contains(szKey) Then
                m_Cache.Remove(szKey)
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Dim szKey As String
            szKey = CStr(Fields("RestrictionType") & ":" & Fields("TypeOffset") & ":" & Fields("LineNum"))
            Return szKey
        End Get
    End Property


    ''' <summary>
    ''' Drops every cached restriction for one item, so all its line numbers go at once. It matches
    ''' on each record's own type and offset rather than on the key text. Keys are collected before
    ''' removal because the Hashtable cannot change while it is being enumerated.
    ''' </summary>
    Private Sub RemoveCache(ByVal lTypeOffset As Long, ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes)
        Dim cRec As cTimeRestrictionsRec
        Dim DictEnum As IDictionaryEnumerator
        Dim cDictRec As DictionaryEntry
        Dim oObject As Object
        Dim szKey As String
        Dim arrDelete As ArrayList

        If Not m_Cache Is Nothing Then
            arrDelete = New ArrayList
            DictEnum = m_Cache.GetEnumerator
            While DictEnum.MoveNext
                oObject = DictEnum.Current
                cDictRec = CType(oObject, DictionaryEntry)
                cRec = CType(cDictRec.Value, cTimeRestrictionsRec)
                If Not cRec Is Nothing Then
                    If cRec.m_eRestrictionType = eType And cRec.m_TypeOffset = lTypeOffset Then
                        szKey = CType(cDictRec.Key, String)
                        arrDelete.Add(szKey)
                    End If
                End If
            End While

            For Each szKey In arrDelete
                m_Cache.Remove(szKey)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds or refreshes the cache entry for the current row, creating the shared Hashtable on
    ''' first use. An existing cTimeRestrictionsRec is reused and reloaded in place, so code already
    ''' holding that object sees the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szKey As String
        Dim cRec As cTimeRestrictionsRec

        szKey = CStr(Fields("RestrictionType") & ":" & Fields("TypeOffset") & ":" & Fields("LineNum"))

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If

        If Not m_Cache Is Nothing Then
            If Not m_Cache.ContainsKey(szKey) Then
                cRec = New cTimeRestrictionsRec
                m_Cache.Add(szKey, cRec)
            Else
                cRec = CType(m_Cache(szKey), cTimeRestrictionsRec)
            End If

            cRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from every row in the table, and Clear keeps the same Hashtable
    ''' object. If Open fails the cache is left empty but not Nothing, so IsAllowed and
    ''' GetRestrictions will not try to load it again.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * From " & TableName, True) Then

            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns True when the item may be used at dtTestDate. The loop counts enabled restrictions
    ''' for this type and offset and stops at the first whose TimeAndDateValid is True. The return
    ''' value is inverted: a valid restriction, or no enabled restriction at all, gives True, and
    ''' only enabled restrictions that all reject the date give False. Example: two enabled rows,
    ''' neither valid at the test time, leave bAllowed True, so the result is False.
    ''' </summary>
    Public ReadOnly Property IsAllowed(ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long, ByVal dtTestDate As DateTime) As Boolean
        Get
            Dim cRec As cTimeRestrictionsRec = Nothing
            Dim DictEnum As IDictionaryEnumerator
            Dim cDictRec As DictionaryEntry
            Dim oObject As Object
            Dim bAllowed As Boolean = True
            Dim iRestrictions As Long = 0

            If lOffset < 1 Then
                '0 or less is always allowed. 
                Return True
            End If

            ' The first query against an unloaded cache loads the whole table.
            If m_Cache Is Nothing Then
                Cache()
            End If

            If Not m_Cache Is Nothing Then
                DictEnum = m_Cache.GetEnumerator
                While DictEnum.MoveNext
                    oObject = DictEnum.Current
                    cDictRec = CType(oObject, DictionaryEntry)
                    cRec = CType(cDictRec.Value, cTimeRestrictionsRec)
                    If Not cRec Is Nothing Then
                        If cRec.m_eRestrictionType = eType And cRec.m_Enabled And cRec.m_TypeOffset = lOffset Then
                            iRestrictions += 1
                            If cRec.TimeAndDateValid(dtTestDate) = True Then
                                bAllowed = False
                                Exit While
                            End If
                        End If
                    End If
                End While
            End If

            ' No enabled restriction means the item is unrestricted; setting bAllowed to False
            ' here makes the inverted return True.
            If iRestrictions = 0 Then
                bAllowed = False
            End If

            Return Not bAllowed
        End Get
    End Property

    ''' <summary>
    ''' Lists the enabled cached restrictions for one type and offset, loading the cache first if
    ''' needed. Disabled rows are left out, and the order follows the Hashtable rather than LineNum.
    ''' Unlike IsAllowed, there is no shortcut for offsets below 1, so an unmatched offset gives an
    ''' empty list.
    ''' </summary>
    Public Function GetRestrictions( _
                    ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes, _
                    ByVal lOffset As Long) As ArrayList

        Dim cRec As cTimeRestrictionsRec = Nothing
        Dim arrRestrictions As New ArrayList
        Dim DictEnum As IDictionaryEnumerator
        Dim cDictRec As DictionaryEntry
        Dim oObject As Object


        If m_Cache Is Nothing Then
            Cache()
        End If

        If Not m_Cache Is Nothing Then
            DictEnum = m_Cache.GetEnumerator
            While DictEnum.MoveNext
                oObject = DictEnum.Current
                cDictRec = CType(oObject, DictionaryEntry)
                cRec = CType(cDictRec.Value, cTimeRestrictionsRec)
                If Not cRec Is Nothing Then
                    If cRec.m_eRestrictionType = eType And cRec.m_Enabled And cRec.m_TypeOffset = lOffset Then
                        arrRestrictions.Add(cRec)
                    End If
                End If
            End While
        End If

        Return arrRestrictions
    End Function

    ''' <summary>
    ''' Applies the same rules as the dated overload, testing each restriction against Date.Now at
    ''' the moment it is checked.
    ''' </summary>
    Public ReadOnly Property IsAllowed(ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long) As Boolean
        Get
            Dim cRec As cTimeRestrictionsRec = Nothing
            Dim DictEnum As IDictionaryEnumerator
            Dim cDictRec As DictionaryEntry
            Dim oObject As Object
            Dim bAllowed As Boolean = True
            Dim iRestrictions As Long = 0

            If lOffset < 1 Then
                '0 or less is always allowed. 
                Return True
            End If

            If m_Cache Is Nothing Then
                Cache()
            End If

            If Not m_Cache Is Nothing Then
                DictEnum = m_Cache.GetEnumerator
                While DictEnum.MoveNext
                    oObject = DictEnum.Current
                    cDictRec = CType(oObject, DictionaryEntry)
                    cRec = CType(cDictRec.Value, cTimeRestrictionsRec)
                    If Not cRec Is Nothing Then
                        If cRec.m_eRestrictionType = eType And cRec.m_Enabled And cRec.m_TypeOffset = lOffset Then
                            iRestrictions += 1
                            If cRec.TimeAndDateValid(Date.Now) = True Then
                                bAllowed = False
                                Exit While
                            End If
                        End If
                    End If
                End While
            End If

            If iRestrictions = 0 Then
                bAllowed = False
            End If

            Return Not bAllowed
        End Get
    End Property
#Region "List View population Functions"

    ''' <summary>
    ''' Looks a sub-item up by its Name, so calling InitItem again on the same item overwrites the
    ''' text instead of adding another column.
    ''' </summary>
    Private Sub UpdateSubItem(ByVal cItem As ListViewItem, ByVal szKey As String, ByVal szText As String)
        Dim cSubItem As ListViewItem.ListViewSubItem

        If cItem.SubItems.ContainsKey(szKey) Then
            cItem.SubItems(szKey).Text = szText
        Else
            cSubItem = New ListViewItem.ListViewSubItem
            cSubItem.Text = szText
            cSubItem.Name = szKey
            cItem.SubItems.Add(cSubItem)
        End If
    End Sub

    ''' <summary>
    ''' Stores the record in Tag, which SaveListView reads back. The item's Text fills the first
    ''' column, and sub-items named "1" to "4" fill the rest in the order InitListView creates its
    ''' columns.
    ''' </summary>
    Public Sub InitItem(ByVal cItem As ListViewItem, ByVal objDetRec As cTimeRestrictionsRec)
        Dim szStartTime As String = String.Empty
        Dim szEndTime As String = String.Empty

        cItem.Tag = objDetRec

        If WantDescription Then
            cItem.Text = objDetRec.Description
            UpdateSubItem(cItem, "1", objDetRec.DaysText)
            UpdateSubItem(cItem, "2", objDetRec.m_StartTime)
            UpdateSubItem(cItem, "3", objDetRec.m_EndTime)
            UpdateSubItem(cItem, "4", CStr(objDetRec.m_Enabled))
        Else
            cItem.Text = objDetRec.DaysText
            UpdateSubItem(cItem, "1", objDetRec.m_StartTime)
            UpdateSubItem(cItem, "2", objDetRec.m_EndTime)
            UpdateSubItem(cItem, "3", CStr(objDetRec.m_Enabled))
        End If
    End Sub

    ''' <summary>
    ''' Only the first selected item is removed, even when several are selected; no database row
    ''' changes until SaveListView runs.
    ''' </summary>
    Public Sub RemoveSelectedItem(ByVal objListView As ListView)
        Dim cItem As ListViewItem

        If objListView.SelectedItems.Count <> 0 Then
            cItem = objListView.SelectedItems(0)
            If Not cItem Is Nothing Then
                RemoveItem(cItem, objListView)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the ListView changes here; the rows and the cache change when SaveListView rewrites the
    ''' whole set.
    ''' </summary>
    Public Sub RemoveItem(ByVal cItem As ListViewItem, ByVal objListView As ListView)
        If Not cItem Is Nothing Then
            objListView.Items.Remove(cItem)
        End If
    End Sub

    ''' <summary>
    ''' Each call builds a fresh item and appends it at the end, so list order follows call order.
    ''' </summary>
    Public Sub AddListItem(ByVal objDetRec As cTimeRestrictionsRec, ByVal objListView As ListView)
        Dim cItem As ListViewItem

        cItem = New ListViewItem
        InitItem(cItem, objDetRec)
        objListView.Items.Add(cItem)
    End Sub

#End Region

    ''' <summary>
    ''' Deletes all rows for one item of one type and, only when the SQL succeeds, drops their cache
    ''' entries. If the delete fails, False is returned and the cache is untouched.
    ''' </summary>
    Public Function DeleteRestriction(ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes, ByVal lOffset As Long) As Boolean
        Dim bResult As Boolean = False

        If Me.Execute("Delete From " & TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & CStr(eType), False) Then
            bResult = True
            RemoveCache(lOffset, eType)
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Replaces every row for this type and offset with the ListView contents. After the delete,
    ''' each item with a cTimeRestrictionsRec in its Tag becomes a new row, numbered from 1 in list
    ''' order. Items without a tag are skipped and take no line number: tagged, untagged, tagged
    ''' gives LineNum 1 and 2. A failed Update sets the result to False, but the remaining items are
    ''' still written.
    ''' </summary>
    Public Function SaveListView(ByVal lOffset As Long, ByVal objListView As ListView, ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes) As Boolean
        Dim bResult As Boolean = True
        Dim i As Integer
        Dim objRec As cTimeRestrictionsRec
        Dim lLineNum As Long = 1

        'Delete previous records before adding the new ones.
        If Execute("Delete From " & TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & CStr(eType), False) Then
            ' This item's cache entries are removed here, and the new rows are not added to the
            ' cache; they appear there after the next Cache or UpdateCache.
            RemoveCache(lOffset, eType)

            For i = 0 To objListView.Items.Count - 1
                'Get the restriction detail information
                objRec = CType(objListView.Items(i).Tag, cTimeRestrictionsRec)
                If Not objRec Is Nothing Then
                    'Open the Detail recordset and add a record
                    Me.Open("Select * From " & TableName & " Where ID=-1", False)
                    Me.AddNew()
                    ' RestrictionType and TypeOffset come from the arguments rather than from the
                    ' record, so every new row belongs to the item being saved.
                    Me.Fields("RestrictionType") = eType
                    Me.Fields("TypeOffset") = lOffset
                    Me.Fields("LineNum") = lLineNum
                    Me.Fields("Description") = objRec.Description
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
                    If Not Me.Update() Then
                        bResult = False
                    End If
                    Me.Close()
                    lLineNum += 1
                End If
            Next
        Else
            bResult = False
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Fills the ListView with the rows for one type and offset in LineNum order. Each row becomes
    ''' a new cTimeRestrictionsRec read from the database rather than from the cache. Columns are
    ''' added only when the view has none, so WantDescription must already have its final value on
    ''' the first call for the headers to match the sub-items InitItem writes.
    ''' </summary>
    Public Sub InitListView( _
                    ByVal lOffset As Long, _
                    ByVal objListView As ListView, _
                    ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes)

        Dim objRec As cTimeRestrictionsRec 'object to hold list view item

        'Dimension the listview as required
        If objListView.Columns.Count < 1 Then
            objListView.Columns.Clear()
            If WantDescription Then
                objListView.Columns.Add("Description", 140, HorizontalAlignment.Left)
            End If
            objListView.Columns.Add("Days", 150, HorizontalAlignment.Left)
            objListView.Columns.Add("From", 75, HorizontalAlignment.Left)
            objListView.Columns.Add("To", 75, HorizontalAlignment.Left)
            objListView.Columns.Add("Enabled", 80, HorizontalAlignment.Left)
        End If

        ' Existing items are cleared every time, so reloading never duplicates rows.
        objListView.Items.Clear()

        'Move through and add each restriction in line order, the record is held in the item's tag
        If Me.Open("Select * From " & TableName & " Where TypeOffset=" & lOffset & " AND RestrictionType=" & CStr(eType) & " Order By LineNum", False) Then
            While Not Me.EOF
                objRec = New cTimeRestrictionsRec
                objRec.InitFromDatabase(Me)
                AddListItem(objRec, objListView)
                Me.MoveNext()
            End While
        End If

        Me.Close()
    End Sub

    Public Function Find(ByVal lOffset As Long, ByVal eType As cTimeRestrictionsRec.eNumRestrictionTypes, ByVal lLineNum As Long) As Boolean
        Dim szFindSQL As String = "RestrictionType=" & CStr(eType)

        If lOffset > 0 Then
            szFindSQL = szFindSQL & " AND TypeOffset=" & lOffset
        End If
        If lLineNum > 0 Then
            szFindSQL = szFindSQL & " AND LineNum=" & lLineNum
        End If

        Me.OrderBy = "LineNum"

        Return MyBase.Find(szFindSQL, False)
    End Function
End Class
