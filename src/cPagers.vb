' Holds individual pager records from the Pagers table, each with an offset, description, device
' type number and pager ID. The constructor builds shared field, program and index metadata once,
' and the list methods fill UI controls from offset and description. The cache methods keep
' cPagersRec copies in one shared Hashtable keyed by the Long PagerOffset. FindCache loads the
' whole table on first use, and UpdateCache, DeleteCacheRec and RemoveCacheRec keep single entries
' in step with row changes.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports EposDecisionData

Public Class cPagers
    Inherits cRecordset

    ''' <summary>
    ''' Shared across instances and filled only during the first construction.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection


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
    ''' Table names are set on every instance, but the program, field and index metadata are built
    ''' only while their shared collection is still Nothing.
    ''' </summary>
    Sub New()

        MyBase.New()
        Me.TableName = "Pagers"
        Me.RenvaDexTableName = "Pagers"


        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePagers, "Pagers", "frmPagers", 0, True, False, True, True, False, True, True, False, "", True, "")
        End If


        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            ' PagerOffset is the number every query, list and cache method here uses to identify a
            ' row, and it is the single indexed column; ID is only declared as the key field.
            AddField("PagerOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("PagerDeviceType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            AddField("PagerID", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
        End If


        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            Dim Indexes() As String
            ReDim Indexes(0)
            Indexes(0) = "PagerOffset"
            AddIndex(1, Indexes, False)
        End If

    End Sub

    ''' <summary>
    ''' Lists every row including offset 0, while InitProgramView and the ListBoxEx overload skip
    ''' non-positive offsets. EndUpdate sits outside the If, so repainting resumes even when Open
    ''' fails.
    ''' </summary>
    Public Sub InitListView(ByVal objView As System.Windows.Forms.ListView)

        Dim objItem As System.Windows.Forms.ListViewItem

        objView.BeginUpdate()
        objView.Items.Clear()

        Me.OrderBy = "PagerOffset"

        If (Me.Open("SELECT PagerOffset,Description FROM " & Me.TableName & " ORDER BY PagerOffset", True)) Then

            While (Not Me.EOF)

                objItem = New System.Windows.Forms.ListViewItem
                objItem.Text = Me.LongValue("PagerOffset")
                objItem.Tag = Me.LongValue("PagerOffset")
                objItem.SubItems.Add(Me.StringValue("Description"))
                objView.Items.Add(objItem)

                Me.MoveNext()
            End While

            Me.Close()
        End If

        objView.EndUpdate()

    End Sub


    ''' <summary>
    ''' When szAllText is non-empty, a first row with ItemData 0 is added, so 0 stands for that
    ''' choice. Close runs whether or not Open succeeded.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szAllText As String)

        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.Items.Clear()
        objCombo.AddCol(1, 30)
        objCombo.AddCol(2, 120)

        If szAllText <> "" Then
            objItem = New CustomControl.ComboBoxExItem
            objItem.Item(1) = "0"
            objItem.Item(2) = szAllText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If (Me.Open("SELECT PagerOffset,Description FROM " & Me.TableName & " ORDER BY PagerOffset", True)) Then

            While (Not Me.EOF)

                objItem = New CustomControl.ComboBoxExItem
                objItem.Item(1) = Me.LongValue("PagerOffset")
                objItem.Item(2) = Me.StringValue("Description")
                objItem.ItemData = Me.LongValue("PagerOffset")
                objCombo.Items.Add(objItem)

                Me.MoveNext()
            End While

        End If

        Me.Close()

    End Sub


    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem

        objView.ClearItems()

        ' The filter is concatenated between the table name and ORDER BY, so the result of
        ' MakeFilter must be empty or carry its own leading space and WHERE clause.
        Dim szWhere As String = Me.MakeFilter(szFilterField, szFilter)
        Dim szSort As String

        szSort = "PagerOffset"

        If (Me.Open("SELECT PagerOffset,Description FROM " & Me.TableName & szWhere & " ORDER BY " & szSort, True)) Then

            While (Not Me.EOF)
                ' Only positive offsets are shown, so a row with offset 0 stays out of this view.
                If (Me.LongValue(szSort) > 0) Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem.Item(1) = Me.LongValue(szSort)
                    objItem.Item(2) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue(szSort)
                    objView.AddItem(objItem)
                End If
                Me.MoveNext()
            End While

            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns True in every case, even when Open fails and the list stays empty.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean

        Dim objItem As CustomControl.ListBoxEx.ListBoxExItem

        objView.Items.Clear()

        If (Me.Open("SELECT PagerOffset,Description FROM " & Me.TableName & " ORDER BY PagerOffset", True)) Then

            While (Not Me.EOF)
                If (Me.LongValue("PagerOffset") > 0) Then
                    objItem = New CustomControl.ListBoxEx.ListBoxExItem
                    objItem.Item(1, 1) = Me.LongValue("PagerOffset")
                    objItem.Item(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue("PagerOffset")
                    objView.Items.Add(objItem)
                End If
                Me.MoveNext()
            End While

            Me.Close()
        End If

        Return True

    End Function


    ''' <summary>
    ''' One cache for all instances, keyed by PagerOffset as a boxed Long; a key boxed as an Integer
    ''' with the same number would not match.
    ''' </summary>
    Private Shared m_Cache As System.Collections.Hashtable = Nothing

    ''' <summary>
    ''' Accepts the text form from CacheKey and converts it to Long under Option Strict Off before
    ''' the lookup. Nothing, empty keys and a cache not yet built are ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)

        Dim lOffset As Long

        If szKey IsNot Nothing Then
            If szKey.Length > 0 Then
                If m_Cache IsNot Nothing Then
                    lOffset = szKey
                    If (m_Cache.Contains(lOffset)) Then
                        m_Cache.Remove(lOffset)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the current row's offset as text, the form RemoveCacheRec converts back.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            CacheKey = Me.LongValue("PagerOffset")
        End Get
    End Property

    ''' <summary>
    ''' Removes the entry for the row the recordset is on, and does nothing before the cache exists.
    ''' </summary>
    Public Overrides Sub DeleteCacheRec()
        Dim lOffset As Long

        lOffset = Me.LongValue("PagerOffset")
        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lOffset) Then
                m_Cache.Remove(lOffset)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Updates an existing cPagersRec in place, or adds a new one for the current row, so objects
    ''' already returned by FindCache reflect the refresh.
    ''' </summary>
    Public Overrides Sub UpdateCache()

        Dim oTeams As cPagersRec
        Dim lOffset As Long

        lOffset = Me.LongValue("PagerOffset")

        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lOffset) Then
                oTeams = m_Cache.Item(lOffset)
            Else
                oTeams = New cPagersRec
                m_Cache.Add(lOffset, oTeams)
            End If

            oTeams.InitFromDatabase(Me)
        End If

    End Sub

    ''' <summary>
    ''' Clears and reloads every row, selecting all columns because InitFromDatabase reads them. A
    ''' failed Open leaves an empty but non-Nothing cache, so FindCache will not reload it.
    ''' </summary>
    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If

        If Me.Open("Select * from " & TableName & " Order By PagerOffset", True) Then
            While Not Me.EOF
                UpdateCache()
                Me.MoveNext()
            End While
        End If
        Close()

    End Sub

    ''' <summary>
    ''' Loads the cache through this recordset on the first call, then returns the record for the
    ''' offset or Nothing.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cPagersRec

        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            FindCache = m_Cache.Item(lOffset)
        Else
            FindCache = Nothing
        End If

    End Function

    ''' <summary>
    ''' Cached copy of one Pagers row, with private fields read through properties that supply
    ''' fallbacks.
    ''' </summary>
    Public Class cPagersRec
        Private m_lPagerOffset As Long
        Private m_szDescription As String
        Private m_iPagerDeviceType As Integer
        Private m_lPagerID As Long

        Public Sub New()

        End Sub

#Region " Properties "


        ''' <summary>
        ''' Kept as a plain Integer rather than an enum, exactly as read from the PagerDeviceType
        ''' column.
        ''' </summary>
        Public Property PagerDeviceType() As Integer
            Get
                Return m_iPagerDeviceType
            End Get
            Set(ByVal value As Integer)
                m_iPagerDeviceType = value
            End Set
        End Property

        Public Property PagerOffset() As Long
            Get
                Return m_lPagerOffset
            End Get
            Set(ByVal value As Long)
                m_lPagerOffset = value
            End Set
        End Property

        ''' <summary>
        ''' A stored PagerID below 1 falls back to the offset: offset 7 with PagerID 0 returns 7,
        ''' while PagerID 42 returns 42. The setter stores the raw value, so the fallback applies
        ''' only on read.
        ''' </summary>
        Public Property PagerID() As Long
            Get
                If (m_lPagerID < 1) Then
                    Return m_lPagerOffset
                Else
                    Return m_lPagerID
                End If
            End Get
            Set(ByVal value As Long)
                m_lPagerID = value
            End Set
        End Property
        ''' <summary>
        ''' A missing or empty description reads as "Pager " followed by the offset, for example
        ''' "Pager 7".
        ''' </summary>
        Public Property Description() As String
            Get
                If (m_szDescription Is Nothing) Then
                    Return "Pager " & m_lPagerOffset
                Else
                    If (m_szDescription.Length = 0) Then
                        Return "Pager " & m_lPagerOffset
                    Else
                        Return m_szDescription
                    End If
                End If
            End Get
            Set(ByVal Value As String)
                m_szDescription = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Reads the current row of dbRec; PagerDeviceType arrives as a Long and is narrowed to
        ''' Integer implicitly under Option Strict Off.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lPagerOffset = dbRec.LongValue("PagerOffset")
            m_szDescription = dbRec.StringValue("Description")
            m_iPagerDeviceType = dbRec.LongValue("PagerDeviceType")
            m_lPagerID = dbRec.LongValue("PagerID")
        End Sub

    End Class

End Class
