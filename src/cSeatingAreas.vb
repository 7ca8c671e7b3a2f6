''' <summary>
''' Seating area table. Field, program and index definitions plus the cache are Shared, so all
''' instances see one copy. The cache holds one cSeatingAreasRec per AreaNo.
''' </summary>
Public Class cSeatingAreas
    Inherits cRecordset

    ''' <summary>
    ''' Filled once by the first constructor call and never rebuilt. Changing a definition therefore
    ''' needs a restart to take effect.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Keys are boxed Long AreaNo values. Every lookup must use a Long, because a Hashtable never
    ''' matches an Integer key against a Long one.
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

    Public Sub New()
        Me.TableName = "SeatingAreas"
        ' Each block below runs only while its shared collection is still Nothing. Later instances
        ' just set TableName.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eSeatingAreas, "Seating Areas", "frmSeatingAreas", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("AreaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "AreaNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 20, False, "Description")
            AddField("PriceLevelNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PriceLevelNo")
            AddField("AdjustPreviousPrices", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "AdjustPreviousPrices")
            AddField("ResCode", cFieldInfo.enumdbFieldType.StringField, 0, 10, False, "ResCode") 'Reservation code assigned to this area (when tables from another area are combined within resitable mode)
            AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Flags1")

            AddField("TransPrintMode", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TransPrintMode")
            AddField("TransPrinterNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TransPrinterNo")

            'loyal.Connection
            AddField("MainKeyboardNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "MainKeyboardNo")
            AddField("QuickServiceKeyboardNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "QuickServiceKeyboardNo")

            AddField("Flags2", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Flags2")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' AreaNo is indexed because it is the cache key and the sort order of every list this
            ' class fills.
            Dim arrFields() As String = {"AreaNo"}

            AddIndex(1, arrFields, False)
        End If

    End Sub
    ''' <summary>
    ''' Flag word 1 carries sixteen options, numbered 1 to 16. Flag word 2 so far carries only bit
    ''' 1. Any other iFlag leaves the control with no descriptions.
    ''' </summary>
    Public Sub InitFlagDescriptions(ByVal objControl As CustomControl.FlagsControl, ByVal iFlag As Integer)
        ' Cleared first so texts from the other flag word do not linger when the same control is
        ' reused.
        objControl.ClearFlagDescriptions()
        Select Case iFlag
            Case 1
                objControl.FlagText(1) = "Prompt For Loyalty Card"
                objControl.FlagText(2) = "Prompt For Customer Name"
                objControl.FlagText(3) = "Prompt For Customer Phone"
                objControl.FlagText(4) = "Prompt For Collection Time"
                objControl.FlagText(5) = "Dont Send To KPS On Store Send"
                objControl.FlagText(6) = "Allocate Order Number"
                objControl.FlagText(7) = "Send To Tab"
                objControl.FlagText(8) = "Prohibit Track Transfer"
                objControl.FlagText(9) = "Ignore Reservation Table Link"
                objControl.FlagText(10) = "Change Previous Areas"
                objControl.FlagText(11) = "Print Red"
                objControl.FlagText(12) = "Print DBL Height"
                objControl.FlagText(13) = "Compulsory Tables"
                objControl.FlagText(14) = "Compulsory Covers"
                objControl.FlagText(15) = "Dont Print On Receipt"
                objControl.FlagText(16) = "Dont Print On KP"
            Case 2
                objControl.FlagText(1) = "Exclude From Deposit Return Scheme"
        End Select
    End Sub
    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            ' Emptied before reloading so areas deleted from the table also drop out of the cache.
            m_Cache.Clear()
        End If

        ' Row order does not matter here because a Hashtable keeps none. SortedCache gives the
        ' ordered view.
        If Me.Open("Select * from " & TableName & " Order by AreaNo", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub
    ''' <summary>
    ''' Loads the cache on first use. Returns Nothing for an area number that is not in the table.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cSeatingAreasRec
        If m_Cache Is Nothing Then
            Me.Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache(lOffset)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns a shallow copy. Callers can add or remove entries without touching the cache, but
    ''' the record objects are shared with it.
    ''' </summary>
    Public ReadOnly Property GetCache() As System.Collections.Hashtable
        Get

            If m_Cache Is Nothing Then
                Me.Cache()
            End If

            If Not m_Cache Is Nothing Then
                Return m_Cache.Clone
            Else
                Return Nothing
            End If

        End Get
    End Property
    ''' <summary>
    ''' Ordered by AreaNo. Returns Nothing, not an empty list, when there are no areas.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim SL As SortedList = Nothing
            Dim DE As DictionaryEntry
            Dim objTmp As Hashtable = Me.GetCache
            If Not objTmp Is Nothing Then
                For Each KeyValue As DictionaryEntry In objTmp
                    DE = KeyValue
                    If SL Is Nothing Then
                        SL = New SortedList
                    End If
                    SL.Add(DE.Key, DE.Value)
                Next
            End If
            Return SL
        End Get
    End Property
    ''' <summary>
    ''' szKey is the AreaNo text from CacheKey. It is converted to Long so it matches the stored
    ''' keys. Nothing or an empty string is ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim K As Long
        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then
            If Not m_Cache Is Nothing Then
                K = CLng(szKey)
                If m_Cache.Contains(K) Then
                    m_Cache.Remove(K)
                End If
            End If
        End If
    End Sub
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("AreaNo")

        End Get
    End Property
    ''' <summary>
    ''' Does not trigger a load, so this is 0 until the cache has been filled.
    ''' </summary>
    Public Shared Function CacheCount() As Integer
        If m_Cache Is Nothing Then
            Return 0
        Else
            Return m_Cache.Count
        End If
    End Function
    Public Overrides Sub UpdateCache()
        Dim lAreaNo As Long
        Dim objRec As cSeatingAreasRec
        lAreaNo = Me.Fields("AreaNo")
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If Not m_Cache Is Nothing Then
            ' An existing record object is refreshed in place. References already handed out
            ' through GetCache or FindCache then see the new values.
            If m_Cache.ContainsKey(lAreaNo) = True Then
                objRec = m_Cache(lAreaNo)
            Else
                objRec = New cSeatingAreasRec
                m_Cache.Add(lAreaNo, objRec)
            End If

            objRec.InitFromDatabase(Me)
        End If
    End Sub
    Public Sub InitTransactionPrintType(ByRef objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim O As New CustomControl.ComboBoxExItem
        O.Text(1) = "Dont Print"
        O.ItemData = cSeatingAreasRec.eTransactionReceiptPrint.eDontPrint
        objCombo.Items.Add(O)

        O = New CustomControl.ComboBoxExItem
        O.Text(1) = "On Store"
        O.ItemData = cSeatingAreasRec.eTransactionReceiptPrint.ePrintOnStore
        objCombo.Items.Add(O)

        O = New CustomControl.ComboBoxExItem
        O.Text(1) = "On Finalize"
        O.ItemData = cSeatingAreasRec.eTransactionReceiptPrint.ePrintOnFinalize
        objCombo.Items.Add(O)

    End Sub
    ''' <summary>
    ''' Pass an empty string to leave out the "none" entry. When given, it comes first with ItemData
    ''' 0.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)

        Dim bFirst As Boolean = True
        Dim O As CustomControl.ComboBoxExItem
        Dim iCnt As Integer = 0

        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        If szNoneText.Length > 0 Then
            O = New CustomControl.ComboBoxExItem
            O.Text(1) = szNoneText
            O.ItemData = 0
            objCombo.Items.Add(O)
        End If
        If Me.Open("SELECT AreaNo,Description FROM " & Me.TableName & " ORDER BY AreaNo", True) Then
            While Not Me.EOF()
                O = New CustomControl.ComboBoxExItem
                O.Text(1) = Me.Fields("Description")
                O.ItemData = Me.Fields("AreaNo")
                objCombo.Items.Add(O)
                If bFirst = True Then
                    objCombo.SelectedIndex = iCnt
                    bFirst = False
                End If
                iCnt += 1
                Me.MoveNext()
            End While
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Seeds areas 1 to 8, named "Seating Area 1" and so on, only when the table has no rows at
    ''' all. A table with even one row is left alone.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        Dim I As Integer
        Dim lp As cSeatingAreas
        If GetRecordCount("") = 0 Then
            lp = New cSeatingAreas
            For I = 1 To 8
                ' Skips any area number that already exists, so the loop never inserts a duplicate
                ' AreaNo.
                If Not lp.Find("AreaNo = " & I) Then
                    lp.AddNew()
                    lp.Fields("AreaNo") = I
                    lp.Fields("Description") = "Seating Area " & I
                    lp.Update()
                End If
                lp.Close()
            Next
        End If
    End Sub

    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, _
                                          ByVal lProgNo As cProgramItems.enumProgramOptions, _
                                          ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szTemp As String
        Dim szFilterStr As String

        objView.ClearItems()

        szFilterStr = MakeFilter(szFilterField, szFilter)

        szTemp = "AreaNo"

        If Open("SELECT AreaNo,Description FROM " & TableName & szFilterStr & " ORDER BY " & szTemp, True) = True Then
            While Not EOF()
                ' Rows with AreaNo 0 or below are not listed.
                If Me.Fields(szTemp) > 0 Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = Fields(szTemp)
                    objItem(2, 1) = Fields("Description")
                    objItem.ItemData = Fields(szTemp)
                    objView.AddItem(objItem)
                End If
                MoveNext()
            End While
            Me.Close()
        End If

    End Sub
    Public Sub InitListView(ByVal objView As CustomControl.ListBoxEx)

        objView.Items.Clear()

        Dim objItem As CustomControl.ListBoxEx.ListBoxExItem

        If Me.Open("SELECT AreaNo,Description FROM " & Me.TableName & " ORDER BY AreaNo", False) = True Then
            While Not Me.EOF()
                ' As in InitProgramView, only area numbers above 0 appear.
                If Me.Fields("AreaNo") > 0 Then
                    objItem = New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = Fields("AreaNo")
                    objItem(2, 1) = Fields("Description")
                    objItem.ItemData = Fields("AreaNo")
                    objView.Items.Add(objItem)
                End If
                Me.MoveNext()
            End While
            Me.Close()
        End If


    End Sub


End Class
