' Stores which countdown group each PLU belongs to: every row links a PluNo to a group Offset. The
' shared Hashtable cache is keyed by PluNo as a Long, so each PLU maps to at most one group.
' FindCache builds that cache on demand through Cache and UpdateCache. The shared lookups
' FindGroupForPLU, FindPlusInGroup and FindPlusInGroupArray read only an already built cache and
' never build it themselves. The group class calls RemoveAllCacheDets to drop every member of a
' removed group. Incoming service data is handled in two parts: RenvaDexGetDataPreFetch empties
' the table, and DecodeRenvaDexLine writes one row per delimited line.
Imports System.Data.SqlServerCe
Imports CustomControl
Imports System.Collections
Imports System.Management
Imports System.ServiceProcess

''' <summary>
''' Cached copy of one assignment row: the PLU number and the Offset of the group it belongs to.
''' </summary>
Public Class cPLUCountDownGroupsDetRec
    Public m_lPluNo As Long
    Public m_lOffset As Long


    ''' <summary>
    ''' Reads the current row of objRec, so the recordset must already be positioned on a valid row.
    ''' </summary>
    Public Sub initFromDatabase(ByVal objRec As cPLUCountDownGroupsDet)

        m_lOffset = objRec.LongValue("Offset")
        m_lPluNo = objRec.LongValue("PluNo")
    End Sub


End Class

Public Class cPLUCountDownGroupsDet
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keyed by PluNo stored as a boxed Long, unlike the group cache's string keys. Lookups must
    ''' therefore use Long values.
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
    ''' Deletes every row of the table and returns whether the delete statement succeeded.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If Me.Execute("Delete From " + TableName, True) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Drops every cached assignment whose Offset equals the group key. Does nothing if the cache
    ''' has not been built.
    ''' </summary>
    Public Sub RemoveAllCacheDets(ByVal szKey As String)
        Dim lGroup As Long
        Dim arr As ArrayList
        Dim de As DictionaryEntry

        'Get the Group ID
        If Not m_Cache Is Nothing Then
            lGroup = 0
            Try
                ' The string key is converted implicitly, so "7" gives group 7. A non-numeric key
                ' fails to convert and leaves 0, which then removes the members of group 0.
                lGroup = szKey
            Catch ex As Exception
                'Probably a string value , not a number
                lGroup = 0
            End Try

            ' Keys are collected first and removed afterwards, because a Hashtable cannot be
            ' changed while it is being enumerated.
            arr = New ArrayList
            ' If the scan throws partway through, the exception is swallowed and the keys
            ' collected so far are still removed.
            Try
                For Each de In m_Cache
                    If CType(de.Value, cPLUCountDownGroupsDetRec).m_lOffset = lGroup Then   'This record is a member of the group we are looking for,so we can delete.
                        arr.Add(de.Key)
                    End If
                Next
            Catch ex As Exception
            End Try
            ' Each key is unboxed as a Long, which matches the Long keys that UpdateCache stores.
            For Each lKey As Long In arr
                If m_Cache.ContainsKey(lKey) Then
                    m_Cache.Remove(lKey)
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Converts the string key to a Long before the lookup, because a String key would never match
    ''' the boxed Long keys in this cache.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim lKey As Long

        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then
            lKey = 0
            Try
                ' A non-numeric key fails to convert and leaves lKey at 0, so only an entry for
                ' PluNo 0 could be removed.
                lKey = szKey
            Catch ex As Exception
                'Probably a string value , not a number
                lKey = 0
            End Try
            If Not m_Cache Is Nothing Then
                If m_Cache.Contains(lKey) = True Then
                    m_Cache.Remove(lKey)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the group Offset for the PLU, or 0 when the PLU has no entry. It also returns 0
    ''' while the cache is still Nothing, because this method does not build it.
    ''' </summary>
    Shared Function FindGroupForPLU(ByVal lPluNo As Long) As Long

        If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(lPluNo) Then
            Return (CType(m_Cache(lPluNo), cPLUCountDownGroupsDetRec)).m_lOffset
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Joins the numbers of the PLUs in the group with commas. For example, PLUs 12 and 40 in group
    ''' 3 give "12,40". The order follows Hashtable enumeration, not PluNo order, and an empty
    ''' string means no members or no cache.
    ''' </summary>
    Shared Function FindPlusInGroup(ByVal lGroupNo As Long) As String
        Dim objRec As cPLUCountDownGroupsDetRec
        Dim sz As String = String.Empty

        If Not m_Cache Is Nothing Then
            For Each de As DictionaryEntry In m_Cache
                objRec = de.Value
                If objRec.m_lOffset = lGroupNo Then
                    If sz.Length > 0 Then
                        sz += ","
                    End If
                    sz += CStr(objRec.m_lPluNo)
                End If
            Next
        End If
        Return sz
    End Function

    ''' <summary>
    ''' Same scan as FindPlusInGroup, but returns the PLU numbers as Long values in an ArrayList,
    ''' which is empty when nothing matches.
    ''' </summary>
    Shared Function FindPlusInGroupArray(ByVal lGroupNo As Long) As ArrayList
        Dim objRec As cPLUCountDownGroupsDetRec
        Dim lstPlus As New ArrayList

        If Not m_Cache Is Nothing Then
            For Each de As DictionaryEntry In m_Cache
                objRec = de.Value
                If objRec.m_lOffset = lGroupNo Then
                    lstPlus.Add(objRec.m_lPluNo)
                End If
            Next
        End If
        Return lstPlus
    End Function

    ''' <summary>
    ''' Returns PluNo converted to a String, while UpdateCache keys the cache with the Long PluNo
    ''' directly.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("PluNo")
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as the group class: the first instance builds the shared definitions, and
    ''' Offset and PluNo are numeric fields of width 10.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        TableName = "PLUCountDownGroupsDet"
        If m_CollProgramInfo Is Nothing Then        'Initialise program info collection
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePLUCountDownGroups, "PLU Countdown Groups", "frmPLUCountDownGroups", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "Offset")
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "PluNo")
        End If

        If m_CollIndexes Is Nothing Then                 'Initialise Indexes collection
            m_CollIndexes = New cCollection()
            Dim szFields() As String = {"Offset"}
            AddIndex(1, szFields, False)
        End If
    End Sub

    ''' <summary>
    ''' Lists the PLUs assigned to one group when lCountDownGroupFilter is above zero, or to every
    ''' group otherwise. A PLU is shown only if it exists in the PLU cache.
    ''' </summary>
    Public Sub InitListViewForStockCountDown(ByVal objView As RoundedListview, ByVal lCountDownGroupFilter As Long, ByVal bFilterByPluSearchFlag As Boolean)
        Dim lPluNo As Long
        Dim objPluStockRec As cPluStockRec

        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szFilter As String
        Dim szOrder As String
        Dim objPluStockList As cPluStock
        Dim szPluNo As String
        Dim lMaxLen As Integer = 0
        Dim bInitPlu As Boolean
        Dim objPluRec As cPluRec = New cPluRec


        objView.ClearCols()
        objView.AddCol(1, 1, 75, StringAlignment.Near, "Plu")
        objView.AddCol(2, 1, 400, StringAlignment.Near, "Description")
        objView.AddCol(3, 1, 70, StringAlignment.Near, "Qty")

        objView.ClearItems()


        szFilter = "SELECT * FROM " & TableName
        ' The group number is appended to the SQL text as a number, so only a positive Long ever
        ' reaches the WHERE clause.
        If lCountDownGroupFilter > 0 Then
            szFilter += " WHERE Offset=" & lCountDownGroupFilter
        End If
        szOrder = " ORDER BY PluNo"
        bInitPlu = False
        Dim oPluList As New cPlu
        Dim objPlu As cPluRec

        objPluStockList = New cPluStock
        If Open(szFilter & szOrder, False) Then
            Do Until EOF
                lPluNo = CLng(Fields("PluNo"))
                If lPluNo > CLng(0) Then
                    bInitPlu = True
                    ' When the flag is set, PLUs marked m_bDontShowInPluSearch are hidden. A PLU
                    ' that is missing from the PLU cache is not hidden here but is dropped by the
                    ' next check.
                    If bFilterByPluSearchFlag Then
                        objPlu = oPluList.FindCache(lPluNo)
                        If Not objPlu Is Nothing AndAlso objPlu.m_bDontShowInPluSearch = True Then
                            bInitPlu = False
                        End If
                    End If
                    If bInitPlu Then
                        szPluNo = lPluNo.ToString
                        ' Tracks the longest PLU number among the rows that pass the filter, which
                        ' is later used to widen the first column.
                        If szPluNo.Length > lMaxLen Then
                            lMaxLen = szPluNo.Length
                        End If
                        objPlu = oPluList.FindCache(lPluNo)
                        If Not objPlu Is Nothing Then
                            objItem = New CustomControl.RoundedListview.RoundedListViewItem
                            objItem(1, 1) = lPluNo
                            objItem(2, 1) = objPlu.Description

                            ' The stock countdown record is looked up with the eGroup type and the
                            ' PLU number. When there is no record, the quantity is shown as
                            ' "0.00".
                            objPluStockRec = objPluStockList.FindCache(cPluStockRec.eNumCountDownType.eGroup, lPluNo)
                            If Not objPluStockRec Is Nothing Then
                                objItem(3, 1) = Format$(objPluStockRec.m_dPluCountDownQty, "#0.00")
                            Else
                                objItem(3, 1) = Format$(0, "#0.00")
                            End If

                            objItem.ItemData = CLng(lPluNo)
                            objView.AddItem(objItem)
                        End If
                    End If
                End If
                MoveNext()
            Loop
            Close()
            ' Padding an empty string gives lMaxLen nines. For example, a longest PLU of 6 digits
            ' is measured as "999999" in bold. The column is only ever widened, never narrowed.
            If lMaxLen > 0 Then
                szPluNo = String.Empty
                szPluNo = szPluNo.PadLeft(lMaxLen, "9")
                Dim fWidth As Single = objView.GetCharWidth(szPluNo, , FontStyle.Bold)
                If fWidth > objView.ColSize(1) Then
                    objView.ColSize(1) = fWidth
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Discards the cache and reloads it in PluNo order. If Open fails, it is left as an empty
    ''' Hashtable.
    ''' </summary>
    Public Overrides Sub Cache() 'Caches the whole table
        If Not m_Cache Is Nothing Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If

        m_Cache = New Hashtable
        If Open("Select * from " & Me.TableName & " order by PluNo", True) Then
            Do Until EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()

    End Sub

    ''' <summary>
    ''' Builds the cache on first call. Returns the assignment for lPluNo, or Nothing when the PLU
    ''' belongs to no group.
    ''' </summary>
    Public Function FindCache(ByVal lPluNo As Long) As cPLUCountDownGroupsDetRec
        Dim objResult As cPLUCountDownGroupsDetRec

        If m_Cache Is Nothing Then
            Cache()
        End If
        If m_Cache.Contains(lPluNo) Then
            objResult = m_Cache(lPluNo)
        Else
            objResult = Nothing
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Creates the Hashtable if needed and refills the entry for the current row's PluNo. If two
    ''' rows share a PluNo, the one read last decides the group.
    ''' </summary>
    Public Overrides Sub UpdateCache() 'Updates the cache record for the current record
        Dim objCache As cPLUCountDownGroupsDetRec
        Dim lPluNo As Long

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable             'No cache initialised
        End If
        lPluNo = LongValue("PluNo")                'Get the key for this recorset
        If Not m_Cache Is Nothing Then              'Cache now initialised?
            If m_Cache.Contains(lPluNo) = True Then 'Find item in cache
                objCache = m_Cache(lPluNo)          'Found it
            Else
                'Didn't find it, add a new one
                objCache = New cPLUCountDownGroupsDetRec
                m_Cache.Add(lPluNo, objCache)
            End If
            objCache.initFromDatabase(Me)
        End If
    End Sub

    'Convert line from EPOS service into record
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        ' Writes one delimited line as a record, mapping parts to arrFields by position. For
        ' example, a line with three Chr(3)-separated parts is used only if arrFields has three
        ' entries.
        Dim szBuffer() As String
        Dim szCurr As String
        Dim objFieldInfo As cFieldInfo
        Dim i As Integer
        Dim szString As String
        Dim szDetails() As String
        Dim szDate As String
        Dim szTime As String
        Dim szDMY() As String
        Dim szHMS() As String
        Dim dtSale As Date
        Dim lHour As Integer
        Dim lMin As Integer
        Dim lSec As Integer
        Dim lDay As Integer
        Dim lMonth As Integer
        Dim lYear As Integer

        If szLine Is Nothing = False AndAlso szLine.Length > 0 Then
            szBuffer = szLine.Split(Chr(3))
            szCurr = String.Empty
            If szBuffer.Length = arrFields.Count Then
                ' Opens the rows with ID -1. With none it adds a new record, with one it edits
                ' that record, and with more than one nothing is written.
                If Me.Open("Select * From " & Me.TableName & " WHERE ID = -1", False) Then
                    If Me.RecordCount <= CLng(1) Then
                        If Me.EOF Then
                            Me.AddNew()
                        Else
                            Me.Edit()
                        End If
                        For i = 0 To arrFields.Count - 1
                            objFieldInfo = arrFields(i)           'Get field information
                            If objFieldInfo Is Nothing = False Then
                                szString = szBuffer(i)              'Get value
                                Select Case objFieldInfo.Type
                                    Case cFieldInfo.enumdbFieldType.DateTime
                                        ' Expects "day/month/year hour:min:sec". A value without
                                        ' exactly one space leaves the field untouched.
                                        szDetails = szString.Split(" ")
                                        If szDetails.Length = 2 Then        'Date and time
                                            szDate = szDetails(0)
                                            szTime = szDetails(1)
                                            szDMY = szDate.Split("/")
                                            szHMS = szTime.Split(":")
                                            ' A part that fails to convert keeps its previous
                                            ' value, which is 0 at first, or the value left by an
                                            ' earlier DateTime field in the same line.
                                            If szDMY.Length = 3 Then
                                                Try
                                                    lDay = szDMY(0)
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    lMonth = szDMY(1)
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    lYear = szDMY(2)
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            If szHMS.Length = 3 Then
                                                Try
                                                    lHour = szHMS(0)
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    lMin = szHMS(1)
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    lSec = szHMS(2)
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            dtSale = cUtilities.MakeDate(lDay, lMonth, lYear, lHour, lMin, lSec)
                                            Me.Fields(objFieldInfo.FieldName) = dtSale
                                        End If
                                    Case cFieldInfo.enumdbFieldType.BitField
                                        ' Only the exact text "1" sets the bit; any other text
                                        ' clears it.
                                        If szBuffer(i) = "1" Then
                                            Me.Fields(objFieldInfo.FieldName) = True

                                        Else
                                            Me.Fields(objFieldInfo.FieldName) = False

                                        End If
                                    Case Else
                                        ' Any other field type receives the raw text, and the
                                        ' conversion to the column type is left to the recordset.
                                        Me.Fields(objFieldInfo.FieldName) = szString    'Update record
                                End Select
                            End If
                        Next
                        ' Saves the added or edited record. Close below runs only when Open
                        ' succeeded.
                        Me.Update()
                    End If
                    Me.Close()
                End If
            End If
        End If

    End Sub


End Class
