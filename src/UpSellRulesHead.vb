' Maps the UpSellRulesHead table onto the shared recordset base and keeps a process-wide cache of
' its rows, keyed by rule number. Cache walks the whole table and calls UpdateCache once per row,
' which copies each row into a cUpSellRulesHeadRec; FindCache and GetCache build that cache on
' first use. Field, index and program metadata live in shared collections that only the first
' constructed instance fills. The list-filling methods read RuleNo and Description straight from
' the table in rule-number order and do not use the cache.
Imports System.Windows.Forms
''' <summary>
''' Holds one head row. Instances are the values of the shared cache and are handed out by
''' reference, so GetUpSellList in cUpSellRulesDet reads these fields directly.
''' </summary>
Public Class cUpSellRulesHeadRec
    Public m_lRuleNo As Long
    Public m_szDescription As String
    ''' <summary>
    ''' True marks a rule that rounds the whole transaction up to a whole amount; False marks a rule
    ''' fired by a single sold PLU, as split between the two GetUpSellList overloads.
    ''' </summary>
    Public m_bChangeRule As Boolean
    Public m_iMaxItemsToShow As Integer
    Public m_iTitleFontSize As Integer
    Public m_iItemsFontSize As Integer
    Public m_iSecondsToShow As Integer

    ''' <summary>
    ''' Reads the recordset's current row, so the caller must have it positioned on a record. Every
    ''' field is overwritten, which lets UpdateCache reuse an existing object when a row is
    ''' refreshed.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        'Copies the values from the open dbRec table
        m_lRuleNo = dbRec.LongValue("RuleNo")
        m_szDescription = dbRec.StringValue("Description")
        m_bChangeRule = dbRec.BoolValue("ChangeRule")
        m_iMaxItemsToShow = dbRec.IntValue("MaxItemsToShow")
        m_iTitleFontSize = dbRec.IntValue("TitleFontSize")
        m_iItemsFontSize = dbRec.IntValue("ItemsFontSize")
        m_iSecondsToShow = dbRec.IntValue("SecondsToShow")
    End Sub

End Class

Public Class cUpSellRulesHead
    Inherits EposDatabase.cRecordset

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

    ''' <summary>
    ''' TableName is set per instance, but each shared collection is created and filled only while
    ''' it is still Nothing, so the first instance builds the metadata once and later instances
    ''' return the same collections through the overridden properties.
    ''' </summary>
    Public Sub New()
        Me.TableName = "UpSellRulesHead"


        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            Me.AddProg(cProgramItems.enumProgramOptions.eUpSelling, "Up Selling", "frmUpSelling", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        '   Add fields to collection.
        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            '  <ID>
            '   <RuleNo>
            '   <Description>
            '   <ChangeRule> Used when suggesting a different product OursFor 10 plus theirs @ 5 Pounds then show this rule
            '   <MaxItemsToShow> 
            '   <TitleFontSize>
            '   <ItemsFontSize>  
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)               'Key field
            Me.AddField("RuleNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)        'Non digits not allowed.
            Me.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, String.Empty)
            Me.AddField("ChangeRule", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            Me.AddField("MaxItemsToShow", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("TitleFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("ItemsFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("SecondsToShow", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            Dim arrKey(0) As String
            arrKey(0) = "RuleNo"
            Me.AddIndex(1, arrKey, False)
        End If
    End Sub

    ''' <summary>
    ''' Cache keys are boxed Long values, so the text key goes through CLng first; "12" removes the
    ''' entry UpdateCache stored under 12. An empty or Nothing key, or a cache never built, is
    ''' ignored, and non-numeric text makes CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim lSection As Long
        If (szKey Is Nothing = False AndAlso szKey.Length > 0) Then
            If (m_Cache Is Nothing = False) Then
                lSection = CLng(szKey)
                If (m_Cache.Contains(lSection) = True) Then
                    m_Cache.Remove(lSection)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the rule number as text, the form RemoveCacheRec parses back into the Long cache
    ''' key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("RuleNo", Nothing)
        End Get
    End Property

    ''' <summary>
    ''' An existing record object is refreshed in place rather than replaced, so references already
    ''' taken from FindCache or an earlier GetCache clone see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim key As Long = Me.Fields("RuleNo", Nothing)
        Dim rec As cUpSellRulesHeadRec
        If (m_Cache Is Nothing) Then m_Cache = New Hashtable
        If (m_Cache Is Nothing = False) Then
            If (m_Cache.ContainsKey(key) = True) Then
                rec = CType(m_Cache(key), cUpSellRulesHeadRec)
            Else
                rec = New cUpSellRulesHeadRec
                m_Cache.Add(key, rec)
            End If
            rec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Clearing rather than replacing keeps the same shared Hashtable instance; Close runs whether
    ''' or not Find returned rows.
    ''' </summary>
    Public Overrides Sub Cache()
        '  <m_Cache>  holds the cache
        If (m_Cache Is Nothing = True) Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If (Me.Find("", True) = True) Then
            Do While Me.EOF = False
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Loads the cache only when it has never been built; an empty table still leaves an empty,
    ''' non-Nothing Hashtable, so later misses return Nothing without reloading.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cUpSellRulesHeadRec
        If (m_Cache Is Nothing) Then
            Me.Cache()
        End If

        If (m_Cache.ContainsKey(lOffset) = True) Then
            Return CType(m_Cache(lOffset), cUpSellRulesHeadRec)
        End If

        Return Nothing
    End Function
    '   <GetCache> Initializes the cache if it does not 
    '   exist and then returns a clone of the hash.
    Public ReadOnly Property GetCache() As Hashtable
        Get
            If (m_Cache Is Nothing) Then
                Me.Cache()
            End If

            If (m_Cache Is Nothing = False) Then
                ' Hashtable.Clone is shallow: callers may add or remove entries in the copy
                ' without touching the shared cache, but the record objects are the same ones the
                ' cache holds.
                Return CType(m_Cache.Clone, Hashtable)
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' BeginUpdate and EndUpdate bracket the refill so the control redraws once; RuleNo becomes
    ''' both the item text and its Tag, and Close is only reached when Find succeeded.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView)
        objView.BeginUpdate()
        objView.Items.Clear()
        Me.OrderBy = "RuleNo"
        If (Me.Find("", True) = True) Then
            Do While Me.EOF = False
                Dim lstItem As New ListViewItem
                lstItem.Text = Me.LongValue("RuleNo")
                lstItem.Tag = Me.LongValue("RuleNo")
                lstItem.SubItems.Add(Me.StringValue("Description"))
                objView.Items.Add(lstItem)
                Me.MoveNext()
            Loop
            Me.Close()
        End If
        objView.EndUpdate()
    End Sub

    ''' <summary>
    ''' The string from MakeFilter is placed between the table name and ORDER BY. Rules with RuleNo
    ''' of zero or less are skipped, and ItemData carries RuleNo for the caller.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As EposDatabase.cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        objView.ClearItems()

        Dim szFilterStr As String = MakeFilter(szFilterField, szFilter)
        Dim szOrderField As String = "RuleNo"
        If (Me.Open("SELECT RuleNo,Description FROM " & Me.TableName & szFilterStr & " ORDER BY " & szOrderField, True) = True) Then
            Do While Me.EOF = False
                If (Me.LongValue(szOrderField) > 0) Then
                    Dim rec As New CustomControl.RoundedListview.RoundedListViewItem

                    rec.SubItem(1, 1) = Me.Fields(szOrderField, Nothing)
                    rec.SubItem(2, 1) = Me.Fields("Description", Nothing)
                    rec.ItemData = Me.Fields(szOrderField, Nothing)
                    objView.AddItem(rec)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Same listing for a ListBoxEx, unfiltered; it returns True whether or not the query opened.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean

        objView.Items.Clear()
        If (Me.Open("SELECT RuleNo,Description FROM " & Me.TableName & " ORDER BY RuleNo", False) = True) Then
            Do While Me.EOF = False
                If (Me.LongValue("RuleNo") > 0) Then
                    Dim rec As New CustomControl.ListBoxEx.ListBoxExItem
                    rec.SubItem(1, 1) = Me.Fields("RuleNo", Nothing)
                    rec.SubItem(2, 1) = Me.Fields("Description", Nothing)
                    rec.ItemData = Me.Fields("RuleNo", Nothing)
                    objView.Items.Add(rec)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If

        Return True
    End Function


End Class
