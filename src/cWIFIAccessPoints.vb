' Describes a table of WiFi access points (SSID, password and signal threshold, ordered by Offset)
' and keeps a shared in-memory cache of them. The constructor builds the shared field, index and
' program definitions once. Cache reads every row in Offset order and passes each to UpdateCache,
' which copies the current row into a cWIFIAccessPointsRec keyed by its Integer Offset. FindCache
' and GetSSIDCache load the cache on first use, while RemoveCacheRec, DeleteCacheRec and
' UpdateCache keep it in step with single-row changes. Rows with Offset below 1 are never cached
' or listed, and CleanUpRecords deletes them.
Imports CustomControl.RoundedListview

Public Class cWIFIAccessPoints
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared by every instance, so a load done through one object serves all the others. Keys are
    ''' Integer Offsets and values are cWIFIAccessPointsRec objects.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

    Private Shared m_UpdLock As New Object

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
        TableName = "WIFIAccessPoints"

        ' The Is Nothing checks make these definitions run only for the first instance
        ' constructed; later instances reuse the same shared collections.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eWIFIAccessPoints, "WIFI Access Points", "frmWIFIAccessPoints", 0, True, False, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            AddField("SSID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False, String.Empty)
            AddField("Password", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False, String.Empty)
            AddField("Threshold", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Non-unique index on Offset, the column used as the cache key and the sort order.
            AddIndex(1, New String() {"Offset"}, False)
        End If
    End Sub

    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        'Delete no longer valid records.  
        DeleteAll("Offset < 1")
    End Sub

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not m_Cache Is Nothing Then
            ' The cache is keyed by Integer, so the string key must be converted before lookup,
            ' because a String key would never match. CInt throws on text that is not numeric.
            Dim iKey As Integer = CInt(szKey)
            If m_Cache.Contains(iKey) Then
                m_Cache.Remove(iKey)
            End If
        End If
    End Sub

    Public Overrides Sub DeleteCacheRec()
        ' Uses the row the recordset currently points at, so this must be called before moving off
        ' the deleted row.
        Dim lOffset As Integer = IntValue("Offset")
        If Not m_Cache Is Nothing AndAlso m_Cache.ContainsKey(lOffset) Then
            m_Cache.Remove(lOffset)
        End If
    End Sub

    Public Function GetSSIDCache() As Hashtable
        Dim rtn As New Hashtable
        If m_Cache Is Nothing Then Cache()

        If Not m_Cache Is Nothing Then
            ' Works on a shallow clone, so changes to the shared cache during the loop cannot
            ' invalidate the enumerator.
            Dim copy As Hashtable = CType(m_Cache.Clone, Hashtable)
            If Not copy Is Nothing AndAlso copy.Count > 0 Then
                Dim enumerator As IDictionaryEnumerator = copy.GetEnumerator()
                While enumerator.MoveNext()
                    Dim item As DictionaryEntry = CType(enumerator.Current, DictionaryEntry)
                    Dim rec As cWIFIAccessPoints.cWIFIAccessPointsRec = CType(item.Value, cWIFIAccessPoints.cWIFIAccessPointsRec)
                    ' Keys are upper-cased so lookups ignore case. When two records share an SSID,
                    ' only the first one enumerated is kept, and Hashtable enumeration order is
                    ' not tied to Offset.
                    If Not rtn.ContainsKey(rec.SSID.ToUpper) Then
                        rtn.Add(rec.SSID.ToUpper, rec)
                    End If
                End While
            End If
        Else
            Return Nothing
        End If

        Return rtn
    End Function

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("Offset")
        End Get
    End Property

    Public Overrides Sub UpdateCache()
        Dim rec As cWIFIAccessPointsRec = Nothing

        Dim lOffset As Integer = IntValue("Offset")
        ' Rows with Offset 0 or below are left out of the cache.
        If lOffset > 0 Then
            If m_Cache Is Nothing Then m_Cache = New Hashtable

            If Not m_Cache Is Nothing Then
                ' An existing record object is refreshed in place rather than replaced, so a
                ' caller already holding it from FindCache sees the new values.
                If m_Cache.ContainsKey(lOffset) Then
                    rec = CType(m_Cache(lOffset), cWIFIAccessPointsRec)
                Else
                    rec = New cWIFIAccessPointsRec
                    m_Cache.Add(lOffset, rec)
                End If
                rec.InitFromDatabase(Me)
            End If
        End If
    End Sub

    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        ' Each row is cached as it is read. Close runs whether or not Open succeeded.
        If Open("Select * From " & TableName & " Order By Offset", False) Then
            Do Until EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    Public Function FindCache(ByVal lOffset As Integer) As cWIFIAccessPointsRec
        If m_Cache Is Nothing Then
            Cache()
        End If

        ' Returns Nothing when no row has that Offset, which includes offsets below 1, because
        ' those are never cached.
        If m_Cache.ContainsKey(lOffset) Then
            Return CType(m_Cache(lOffset), cWIFIAccessPointsRec)
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()

        Dim szSelect As String = MakeFilter(szFilterField, szFilter)
        Dim szOrder As String = "Offset"

        ' Column 1 holds Offset and column 2 holds SSID. ItemData keeps the Offset so that a
        ' selected item can be passed to FindCache. The text from MakeFilter goes between the
        ' table name and ORDER BY.
        If Open(("SELECT Offset,SSID FROM " & TableName & szSelect & " ORDER BY " & szOrder), True) Then
            Do Until EOF
                ' Skips rows with Offset below 1, keeping the list consistent with the cache.
                If Fields(szOrder) > 0 Then
                    Dim item As New CustomControl.RoundedListview.RoundedListViewItem
                    item.Item(1, 1) = Fields(szOrder)
                    item.Item(2, 1) = StringValue("SSID")
                    item.ItemData = Fields(szOrder)
                    objView.AddItem(item)
                End If
                MoveNext()
            Loop
            Close()
        End If
    End Sub


    ''' <summary>
    ''' Holds one row's values, filled by InitFromDatabase from the recordset's current row.
    ''' </summary>
    Public Class cWIFIAccessPointsRec
        Public m_lOffset As Long
        Private m_szSSID As String
        Private m_szKey As String
        Private m_iThreshold As Integer

        Public Sub New()
        End Sub

        Public Sub InitFromDatabase(ByVal rst As cRecordset)
            m_lOffset = rst.LongValue("Offset")
            m_szSSID = rst.StringValue("SSID")
            m_szKey = rst.StringValue("Password")
            m_iThreshold = rst.IntValue("Threshold")
        End Sub

        ''' <summary>
        ''' Nothing becomes an empty string, so GetSSIDCache can call ToUpper without a null check.
        ''' </summary>
        Public ReadOnly Property SSID() As String
            Get
                If m_szSSID Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szSSID
                End If
            End Get
        End Property

        Public ReadOnly Property Threshold() As Integer
            Get
                ' Clamps the value to 0..100. A negative stored value is also overwritten with 0
                ' when read.
                If m_iThreshold > 100 Then
                    Return 100
                Else
                    If m_iThreshold < 0 Then m_iThreshold = 0
                    Return m_iThreshold
                End If
            End Get
        End Property

        Public ReadOnly Property FindMoreThreshold() As Integer
            Get
                Dim iValToCheck As Integer = 0
                If Threshold > 0 Then
                    ' Adds 10% of Threshold plus 1, then rounds. For example, Threshold 50 gives
                    ' 5, so the result is 50 + 5 + 1 = 56. Math.Round with 0 digits rounds halves
                    ' to even, so Threshold 25 gives 25 + 2.5 + 1 = 28.5, which is returned as 28.
                    ' A Threshold of 0 returns 0.
                    Dim iFivePercent As Double = (Threshold / 100) * 10
                    iValToCheck = CInt(Math.Round(Threshold + iFivePercent + 1, 0))
                End If
                Return iValToCheck
            End Get
        End Property

        Public ReadOnly Property Password() As String
            Get
                ' Nothing becomes an empty string, matching SSID.
                If m_szKey Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szKey
                End If
            End Get
        End Property
    End Class
End Class
