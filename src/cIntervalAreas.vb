Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO.Compression
Imports CustomControl
Imports System.ServiceProcess

''' <summary>
''' The field, index and program definitions are Shared, so the first instance builds them and every
''' later instance reuses them. The cache is Shared in the same way.
''' </summary>
Public Class cIntervalAreas
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keys are boxed Long values. A boxed Integer never equals a boxed Long, so every lookup must
    ''' pass a Long or it will miss.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

#Region "Properties"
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

#End Region

    Sub New()
        TableName = "IntervalAreas"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eIntervalAreas, "Interval Areas", "frmIntervalAreas", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("AreaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "AreaNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 100, False, "Description")
            AddField("KPRedirect", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "KPRedirect")
            AddField("KPFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "KPFlag")
            AddField("JournalDescription", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "JournalDescription")
            AddField("AddBillNumber", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "AddBillNumber")
            AddField("KVRedirect", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "KVRedirect")
            AddField("KVFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "KVFlag")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim Ind1() As String = {"AreaNo"}
            AddIndex(1, Ind1, False)
        End If
    End Sub

    ''' <summary>
    ''' Reloads every row into the shared table. The rows are read in AreaNo order, but the
    ''' Hashtable keeps no order.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * from " & TableName & " Order by " & "AreaNo", True) = True Then
            Do While EOF = False
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()

    End Sub

    ''' <summary>
    ''' The first call loads the cache. An area that does not exist returns Nothing.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cIntervalAreasRec
        If (m_Cache Is Nothing) Then Cache()

        If (m_Cache.ContainsKey(lOffset)) Then
            Return CType(m_Cache(lOffset), cIntervalAreasRec)
        End If

        Return Nothing
    End Function

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            Dim lKey As Long

            ' Converted to Long so that it matches the key type used in UpdateCache. Text that is
            ' not a number throws here.
            lKey = CLng(szKey)
            If m_Cache.Contains(lKey) Then
                m_Cache.Remove(lKey)
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CStr(Fields("AreaNo", Nothing))
        End Get
    End Property

    ''' <summary>
    ''' An existing record is refilled in place, so references to it that are already held elsewhere
    ''' see the new values. A duplicate AreaNo overwrites the same record.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lKey As Long

        lKey = CLng(Fields("AreaNo", Nothing))

        If m_Cache Is Nothing Then m_Cache = New Hashtable
        If (m_Cache IsNot Nothing) Then
            Dim NewRec As cIntervalAreasRec
            If (m_Cache.ContainsKey(lKey)) Then
                NewRec = CType(m_Cache(lKey), cIntervalAreasRec)
            Else
                NewRec = New cIntervalAreasRec
                m_Cache.Add(lKey, NewRec)
            End If
            NewRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' With a none text, the first entry is that text with ItemData 0.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim bSelected As Boolean = True

        objCombo.Items.Clear()

        objCombo.AddCol(1, 600)

        Dim Cnt As Integer = 0
        If szNoneText.Length > 0 Then
            Dim NewItem As New ComboBoxExItem
            NewItem.Item(1) = szNoneText
            NewItem.ItemData = 0
            objCombo.Items.Add(NewItem)
        End If

        If Open("SELECT AreaNo,Description FROM " & TableName & " ORDER BY AreaNo", True) = True Then
            Do While EOF = False
                Dim NewItem As New ComboBoxExItem
                NewItem.Item(1) = StringValue("Description")
                NewItem.ItemData = Fields("AreaNo", Nothing)

                objCombo.Items.Add(NewItem)
                ' Cnt starts at 0 whether or not the none entry was added. When the none entry is
                ' present, index 0 selects it; otherwise index 0 is the first area. Nothing is
                ' selected if no rows are returned.
                If bSelected = True Then
                    objCombo.SelectedIndex = Cnt
                    bSelected = False
                End If
                Cnt += 1
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        'Display programs that are stored in the program type
        Dim Itm As RoundedListview.RoundedListViewItem
        Dim szFilterString As String
        Dim szOrderBy As String = "AreaNo"

        objView.ClearItems()
        szFilterString = MakeFilter(szFilterField, szFilter)
        If Open("SELECT AreaNo,Description FROM " & TableName & szFilterString & " ORDER BY " & szOrderBy, True) = True Then
            Do While EOF = False
                ' Areas numbered 0 or below are left out of this view.
                If (LongValue(szOrderBy) > 0) Then
                    Itm = New RoundedListview.RoundedListViewItem
                    Itm.Item(1, 1) = Fields(szOrderBy, Nothing)    'display the number
                    Itm.Item(2, 1) = StringValue("Description")
                    ' ItemData carries the AreaNo so that a selection can be mapped back to its
                    ' row.
                    Itm.ItemData = Fields(szOrderBy, Nothing) 'need this for selection
                    objView.AddItem(Itm)
                End If
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    Public Sub InitListView(ByVal objView As CustomControl.ListBoxEx)
        'Initilize a list view

        objView.Items.Clear()
        If Open("SELECT AreaNo,Description FROM " & TableName & " ORDER BY AreaNo", False) = True Then
            Do While EOF = False
                ' As in the program view, areas numbered 0 or below are skipped.
                If LongValue("AreaNo") > 0 Then
                    Dim Itm As New ListBoxEx.ListBoxExItem

                    Itm.Item(1, 1) = Fields("AreaNo", Nothing)    'display the number
                    Itm.Item(2, 1) = StringValue("Description")
                    Itm.ItemData = Fields("AreaNo", Nothing) 'need this for selection
                    objView.Items.Add(Itm)
                End If
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Unlike the other views, this lists every row, including area 0. It returns the number of
    ''' items added, which is 0 if the query fails.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.RoundedListview) As Integer
        'Initilize a list view
        Dim lRetVal As Integer = 0
        Dim Itm As CustomControl.RoundedListview.RoundedListViewItem

        objView.ClearItems()
        objView.AddCol(1, 1, 999, StringAlignment.Near, String.Empty)

        If Open("SELECT * FROM " & TableName & " ORDER BY AreaNo", True) = True Then
            Do While EOF = False
                Itm = New CustomControl.RoundedListview.RoundedListViewItem
                Itm.Item(1, 1) = StringValue("Description")
                Itm.ItemData = Fields("AreaNo", Nothing) 'need this for selection
                objView.AddItem(Itm)
                lRetVal += 1
                MoveNext()
            Loop
            Close()
        End If

        Return lRetVal
    End Function

End Class
