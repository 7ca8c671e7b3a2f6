' Maintains the table of countdown groups, where each row's Offset serves as the group number and
' carries a Description. The first instance of the recordset class builds the field, program and
' index definitions, and they are held in shared collections. The class fills list views, a list
' box and a combo box from rows ordered by Offset, skipping any Offset of zero or below. It also
' keeps a shared Hashtable cache of group records keyed by the Offset as a string. The cache is
' rebuilt by Cache, which calls UpdateCache for every row, and FindCache builds it on first use.
' RemoveCacheRec drops a group and has the detail class drop that group's cached PLU assignments
' too.
Imports System.Data.SqlServerCe
Imports CustomControl
Imports System.Management
Imports System.ServiceProcess

''' <summary>
''' Cached copy of one group row, filled from the database by InitFromDatabase and stored in the
''' shared cache.
''' </summary>
Public Class cPluCountDownGroupsRec
    Public m_lOffset As Long
    Public m_szDescription As String


    ''' <summary>
    ''' Reads the recordset's current row, so rst must already be positioned on a valid row.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal rst As cRecordset)

        m_lOffset = rst.LongValue("Offset")
        m_szDescription = rst.StringValue("Description")
    End Sub


End Class

Public Class cPluCountDownGroups
    Inherits cRecordset


    ''' <summary>
    ''' Field, program and index definitions are shared by every instance and built only while they
    ''' are still Nothing.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Nothing until UpdateCache or Cache first runs; keys are the string form of Offset produced
    ''' by CacheKey.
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
    ''' TableName is set on every instance. The shared definitions are created only by the first
    ''' instance, and later instances reuse them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        TableName = "PLUCountDownGroups"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePLUCountDownGroups, "PLU Countdown Groups", "frmPLUCountDownGroups", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "Offset")
            AddField("Description", cFieldInfo.enumdbFieldType.StringField, 0, 40, False, "Description")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szFields() As String = {"Offset"}
            AddIndex(1, szFields, False)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds objView with one item per group whose Offset is above zero, with the Offset also
    ''' stored as ItemData for selection lookups.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()

        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        ' The MakeFilter result is placed straight after the table name and before ORDER BY.
        Dim szFilterAdded As String = MakeFilter(szFilterField, szFilter)
        Dim szOrder As String

        szOrder = "Offset"

        If Open("SELECT Offset,Description FROM " + TableName & szFilterAdded + " ORDER BY " & szOrder, True) = True Then
            While Not EOF
                ' Offsets of zero or below are not listed. For example, a row with Offset 0 is
                ' read but produces no item.
                If CDec(Fields(szOrder)) > CDec(0) Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = Fields(szOrder)
                    objItem(2, 1) = Fields("Description")
                    objItem.ItemData = Fields(szOrder)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            End While
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Ignores a Nothing or empty key. The detail records are removed only when the group itself
    ''' was found in the cache.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then
            If Not m_Cache Is Nothing Then
                If m_Cache.Contains(szKey) = True Then
                    m_Cache.Remove(szKey)

                    ' The detail cache is keyed by PluNo, so RemoveAllCacheDets has to scan for
                    ' the entries whose Offset equals this group key.
                    Dim db As New cPLUCountDownGroupsDet
                    db.RemoveAllCacheDets(szKey)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' With ePlu this lists every PLU, otherwise every group. A row appears only when its ID
    ''' is above zero, its Description is not empty and a stock countdown record exists for it.
    ''' </summary>
    Public Sub InitListViewForStockCountDown(ByVal objView As CustomControl.RoundedListview, ByVal eType As cPluStockRec.eNumCountDownType, ByVal bShowAll As Boolean)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim objPluStockList As New cPluStock
        Dim objPluStockRec As cPluStockRec
        Dim szSQL As String = String.Empty
        Dim szIDField As String
        Dim bFirstTime As Boolean
        Dim dQty As Double

        ' Four columns are set up, and column 4 is a toggle the user can set per row to mark it
        ' for reset.
        objView.ClearCols()
        objView.AddCol(1, 1, "XXXXX", StringAlignment.Near, "Group")
        objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Description")
        objView.AddCol(3, 1, "XXXXXX", StringAlignment.Near, "Qty")
        objView.AddCol(4, 1, "XXXXXX", StringAlignment.Near, "Reset")
        objView.SetToggleCol(4, "Reset")
        objView.ClearItems()

        objView.ShowHeaders = True

        objView.MultiToggleMode = True

        ' With ePlu the rows come from the PLUS table and are identified by PluNo; any other type
        ' lists the groups identified by Offset.
        Select Case eType
            Case cPluStockRec.eNumCountDownType.ePlu
                szSQL = "Select * From PLUS order by PluNo"
                szIDField = "PluNo"
            Case Else
                szSQL = "SELECT Offset,Description FROM " + Me.TableName + " ORDER BY Offset"
                szIDField = "Offset"
        End Select
        ' Ensures the optional <<ALL>> row is added at most once. It is added just before the
        ' first row that has a stock countdown record, so an empty result shows no <<ALL>> row.
        bFirstTime = True
        If Open(szSQL, True) Then
            Do Until EOF
                If LongValue(szIDField) > 0 Then
                    If StringValue("Description") <> String.Empty Then
                        dQty = 0
                        ' The stock record is looked up by the countdown type together with the
                        ' row's ID, so a PLU and a group with the same number are kept apart.
                        objPluStockRec = objPluStockList.FindCache(eType, LongValue(szIDField))
                        If Not objPluStockRec Is Nothing Then
                            If bFirstTime = True Then
                                If bShowAll = True Then
                                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                                    ' The <<ALL>> row has ItemData 0 and no stock record, and
                                    ' SelectAllItem marks it as the entry that selects every row.
                                    objItem(1, 1) = 0
                                    objItem(2, 1) = "<<ALL>>"
                                    objItem(3, 1) = ""
                                    objItem.ItemData = 0
                                    objItem.ItemData2 = Nothing
                                    objItem.SelectAllItem = True
                                    objView.AddItem(objItem)
                                End If
                                bFirstTime = False
                            End If
                            dQty = objPluStockRec.m_dPluCountDownQty
                            objItem = New CustomControl.RoundedListview.RoundedListViewItem
                            objItem(1, 1) = LongValue(szIDField)
                            objItem(2, 1) = StringValue("Description")
                            ' The quantity is shown with two decimals. For example, 3.5 becomes
                            ' "3.50" and 0 becomes "0.00".
                            objItem(3, 1) = Format$(dQty, "#0.00")
                            objItem.ItemData = LongValue(szIDField)
                            objItem.ItemData2 = objPluStockRec
                            objView.AddItem(objItem)
                        End If

                    End If
                End If
                MoveNext()
            Loop
        End If
        ' Close is called whether or not Open succeeded.
        Close()
    End Sub

    ''' <summary>
    ''' The Long Offset is converted implicitly to a String. For example, Offset 7 gives the key
    ''' "7", which matches the conversion done in FindCache.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("Offset")
        End Get
    End Property

    ''' <summary>
    ''' Reads the current row into the cache, creating the Hashtable on first use. An existing entry
    ''' is refilled in place rather than replaced, so if two rows share an Offset the one read last
    ''' wins.
    ''' </summary>
    Public Overrides Sub UpdateCache() 'Updates the cache record for the current record
        Dim objCache As cPluCountDownGroupsRec
        Dim szKey As String

        szKey = CacheKey                        'Get the key for this recorset
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable()               'No cache initialised
        End If
        If Not m_Cache Is Nothing Then           'Cache now initialised?
            If m_Cache.Contains(szKey) = True Then  'Find item in cache
                objCache = m_Cache(szKey)           'Found it
            Else
                'Didn't find it, add a new one
                objCache = New cPluCountDownGroupsRec
                m_Cache.Add(szKey, objCache)
            End If
            objCache.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Discards any existing cache and reloads every row in Offset order. If Open fails, the cache
    ''' is left as an empty Hashtable instead of Nothing.
    ''' </summary>
    Public Overrides Sub Cache() 'Caches the whole table
        If Not m_Cache Is Nothing Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If

        m_Cache = New Hashtable
        If Open("Select * from " & Me.TableName & " order by Offset", True) Then
            Do Until EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()

    End Sub

    ''' <summary>
    ''' Builds the whole cache on first call, then returns the record for lOffset, or Nothing when
    ''' no group has that Offset.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cPluCountDownGroupsRec
        Dim szKey As String
        Dim objResult As cPluCountDownGroupsRec

        If m_Cache Is Nothing Then
            Cache()
        End If

        ' Converts to a String so the lookup matches the keys that CacheKey stores. Looking up the
        ' Long 7 directly would not find the key "7".
        szKey = lOffset

        If m_Cache.Contains(szKey) Then
            objResult = m_Cache(szKey)
        Else
            objResult = Nothing
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Clears the list box, then adds groups whose Offset is above zero. Returns True even when
    ''' Open fails.
    ''' </summary>
    Public Overloads Function InitListView(ByVal objView As ListBoxEx) As Boolean
        Dim objItem As ListBoxEx.ListBoxExItem

        objView.Items.Clear()
        If Open("SELECT Offset,Description FROM " + TableName + " ORDER BY Offset", True) = True Then
            Do Until EOF
                If LongValue("Offset") > CLng(0) Then
                    objItem = New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = LongValue("Offset")
                    objItem(2, 1) = StringValue("Description")
                    objItem.ItemData = LongValue("Offset")
                    objView.Items.Add(objItem)

                End If
                MoveNext()
            Loop
            Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' This overload does not clear objView, so items are appended to any already present. It
    ''' returns True regardless of the result of Open.
    ''' </summary>
    Public Overloads Function InitListView(ByVal objView As RoundedListview) As Boolean
        Dim szSQL As String
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem

        szSQL = "SELECT Offset,Description FROM " + TableName

        szSQL += " ORDER BY Offset"

        If Open(szSQL, True) = True Then
            Do Until EOF
                If LongValue("Offset") > CLng(0) Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = LongValue("Offset")
                    objItem(2, 1) = StringValue("Description")
                    objItem.ItemData = LongValue("Offset")
                    objView.AddItem(objItem)

                End If
                MoveNext()
            Loop
        End If
        Close()
        Return True
    End Function

    ''' <summary>
    ''' szNoneText must not be Nothing, since its Length is read. When it is non-empty, an extra
    ''' first item with value 0 represents choosing no group.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        Dim objItem As CustomControl.ComboBoxExItem

        objCombo.AddCol(1, objCombo.GetCharWidth("999"))
        objCombo.AddCol(2, 400)
        ' BeginUpdate and EndUpdate bracket the clear and all the adds, so the combo redraws once
        ' at the end.
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objItem.ItemData2 = 0
            objCombo.Items.Add(objItem)
        End If
        If Open("Select Offset,Description From " + TableName + " ORDER BY Offset", True) = True Then
            Do Until EOF
                ' Only Offsets above zero are added, so the value 0 stays reserved for the
                ' optional none item.
                If IntValue("Offset") > 0 Then
                    objItem = New CustomControl.ComboBoxExItem
                    objItem(1) = IntValue("Offset")
                    objItem(2) = Fields("Description")
                    objItem.ItemData = IntValue("Offset")
                    objCombo.Items.Add(objItem)
                End If
                MoveNext()
            Loop
        End If
        Close()
        objCombo.EndUpdate()
    End Sub


End Class
