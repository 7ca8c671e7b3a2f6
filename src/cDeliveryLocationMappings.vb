' Data access for the DeliveryLocationMappings table, built on cRecordset, plus helpers that fill
' UI controls from it. The constructor fills the shared field, program and index metadata the
' first time any instance is created. Rows are cached in three shared hashtables that all hold the
' same record objects: one keyed by Offset, one by trimmed Code and one by a
' "MappingType:MappingOffset" string. Cache rebuilds all three, UpdateCache adds or refreshes the
' current row, and RemoveCacheRec drops one entry. The lookups call Cache on demand.
' UpdateMappingFromCode checks the type-keyed cache before it writes a row.
Imports System.Windows.Forms

Public Class cDeliveryLocationMappings
    Inherits cRecordset


    '************************************************************************************
    'DeliveryLocationMappings
    ' Fields
    '   Name                                    Type            Key
    ' 1 ID                                      KeyField        Yes
    ' 2 Offset                                  Int             No
    ' 3 MappingType                             Int             No
    ' 4 MappingOffset                           BIGINT          No
    ' 5 Code                                    nVarCharField   No
    ' 6 DeliveryLocation                        nVarCharField   No
    '************************************************************************************

    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Shared by every instance and filled once in the constructor, so these stay Nothing until the
    ''' first cDeliveryLocationMappings is created.
    ''' </summary>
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
    ''' TableName is set on every instance, but each shared collection is built only while it is
    ''' still Nothing, so later instances reuse the metadata from the first one.
    ''' </summary>
    Public Sub New()

        TableName = "DeliveryLocationMappings"
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection()
            AddProg(cProgramItems.enumProgramOptions.eDeliveryLocationMappings, "Delivery Location Mappings", "frmDeliveryLocationMappings", 0, True, False, True, True, False, True, True)
        End If

        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection()
            ' ID is the database key, but the cache, the index and every list below use Offset as
            ' the record number.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("Offset", cFieldInfo.enumdbFieldType.Int, 0, 6, True)
            AddField("MappingType", cFieldInfo.enumdbFieldType.Int, 0, 10, False)
            AddField("MappingOffset", cFieldInfo.enumdbFieldType.BIGINT, 0, 10, False)
            AddField("Code", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False)
            AddField("DeliveryLocation", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False)
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection()
            ' A single index (number 1) over Offset.
            Dim strIndexFields As String() = {"Offset"}
            AddIndex(1, strIndexFields)
        End If

    End Sub


    ''' <summary>
    ''' Loads the cache on first use and returns a shallow clone, so callers can add or remove
    ''' entries without changing the shared table, though the record objects are shared. Cache
    ''' always creates m_Cache, so the Nothing return is reached only if that step fails.
    ''' </summary>
    Public Function GetCache() As Hashtable
        If (m_Cache Is Nothing) Then
            Cache()
        End If
        If (Not m_Cache Is Nothing) Then
            Return DirectCast(m_Cache.Clone, Hashtable)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills one column, 500 wide, with one row per mapping type, storing the enum value in
    ''' ItemData. eNone is shown as "Any".
    ''' </summary>
    Public Shared Sub InitTypesCombo(ByRef comType As CustomControl.ComboBoxEx2)

        comType.Items.Clear()
        comType.AddCol(1, 500)

        Dim item As New CustomControl.ComboBoxExItem
        item.ItemData = cDeliveryLocationMappingsRec.eMappingType.eNone
        item.Item(1) = "Any"
        comType.Items.Add(item)

        item = New CustomControl.ComboBoxExItem
        item.ItemData = cDeliveryLocationMappingsRec.eMappingType.eTable
        item.Item(1) = "Table"
        comType.Items.Add(item)

        item = New CustomControl.ComboBoxExItem
        item.ItemData = cDeliveryLocationMappingsRec.eMappingType.eTab
        item.Item(1) = "Tab"
        comType.Items.Add(item)


    End Sub

    ''' <summary>
    ''' Writes a mapping for a type and offset only if no cached record exists or its Code or
    ''' DeliveryLocation differs. The cached values are trimmed, so an argument with surrounding
    ''' spaces always counts as different. The result comes only from Update, so it is False when
    ''' nothing needed writing or the row could not be written. This method does not change the
    ''' cache tables.
    ''' </summary>
    Public Function UpdateMappingFromCode(ByVal eCode As cDeliveryLocationMappingsRec.eMappingType, ByVal lOffset As Long, ByVal szDeliveryLocation As String, ByVal szCode As String) As Boolean
        Dim rec As cDeliveryLocationMappingsRec = FindCacheFromType(eCode, lOffset)

        Dim bUpdate As Boolean = False

        If (Not rec Is Nothing) Then
            If (rec.Code <> szCode) Then
                bUpdate = True
            End If
            If (szDeliveryLocation <> rec.DeliveryLocation) Then
                bUpdate = True
            End If
        Else
            bUpdate = True
        End If

        If (bUpdate = True) Then
            ' Looks for the row by its type/offset pair rather than by Offset. The enum goes into
            ' the SQL as its integer value.
            If (Open("Select * From " & TableName & " WHERE MappingType=" & eCode & " AND MappingOffset=" & lOffset)) Then

                Dim lOff As Long

                ' No row exists yet, so a new one is added. Its Offset is one past MaxNo: if MaxNo
                ' gives 7, the new row gets 8. If MaxNo gives -1, lOff stays -1 and the lOff > 0
                ' test below skips the write.
                If (EOF = True) Then
                    AddNew()
                    lOff = MaxNo("Offset")
                    If (lOff > -1) Then
                        lOff = lOff + 1
                        Fields("Offset") = lOff
                        Fields("MappingType") = eCode
                        Fields("MappingOffset") = lOffset
                    End If
                Else
                    ' For an existing row its stored Offset is kept. An Offset of 0 or less also
                    ' makes the lOff > 0 test skip the write.
                    Edit()
                    lOff = LongValue("Offset")
                End If

                If (lOff > 0) Then
                    Fields("DeliveryLocation") = szDeliveryLocation
                    Fields("Code") = szCode
                    UpdateMappingFromCode = Update()
                End If


            End If
            ' Close runs whether or not Open succeeded.
            Close()
        End If

    End Function

    ''' <summary>
    ''' Copies the cache into a SortedList keyed by the Integer Offsets, so entries come out in
    ''' ascending Offset order. It returns Nothing when the cache is empty, because the list is
    ''' created only on the first entry.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim sorted As SortedList = Nothing
            Dim rec As DictionaryEntry

            Dim hs As Hashtable = GetCache()
            If (hs Is Nothing) = False Then

                For Each rec In hs
                    If (sorted Is Nothing) Then
                        sorted = New SortedList
                    End If
                    sorted.Add(rec.Key, rec.Value)
                Next
            End If

            Return sorted
        End Get
    End Property
    ''' <summary>
    ''' m_Cache is keyed by Integer Offset, m_Cache_ToCode by the trimmed Code, and m_Cache_ToType
    ''' by TypeKey. Cache and UpdateCache create all three together.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
    Private Shared m_Cache_ToCode As Hashtable = Nothing
    Private Shared m_Cache_ToType As Hashtable = Nothing

    ''' <summary>
    ''' Clears the existing tables instead of replacing them, then reads every row in Offset order.
    ''' If two rows share a Code, UpdateCache replaces the earlier entry, so the row with the higher
    ''' Offset wins in the code table.
    ''' </summary>
    Public Overrides Sub Cache()

        If (m_Cache Is Nothing = True) Then
            m_Cache = New Hashtable()
        Else
            m_Cache.Clear()
        End If

        If (m_Cache_ToCode Is Nothing = True) Then
            m_Cache_ToCode = New Hashtable()
        Else
            m_Cache_ToCode.Clear()
        End If

        If (m_Cache_ToType Is Nothing = True) Then
            m_Cache_ToType = New Hashtable()
        Else
            m_Cache_ToType.Clear()
        End If

        If (Open("Select * from " & Me.TableName & " order by Offset", True) = True) Then
            Do While (EOF = False)
                UpdateCache()
                Me.MoveNext()
            Loop
        End If

        Me.Close()

    End Sub


    ''' <summary>
    ''' The keys are boxed Integers from UpdateCache. The Integer parameter keeps the lookup key the
    ''' same type, because a boxed Long would not match a boxed Integer in a Hashtable.
    ''' </summary>
    Public Function FindCache(ByVal iOffset As Integer) As cDeliveryLocationMappingsRec

        If (m_Cache Is Nothing) Then
            Call Cache()
        End If
        If (Not m_Cache Is Nothing) Then
            If (m_Cache.ContainsKey(iOffset)) Then
                Return DirectCast(m_Cache.Item(iOffset), cDeliveryLocationMappingsRec)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The match is exact and case-sensitive against trimmed codes, so callers should pass a
    ''' trimmed code. If any table is missing, Cache rebuilds all three, so the later checks
    ''' normally find them present.
    ''' </summary>
    Public Function FindCacheFromCode(ByVal szCode As String) As cDeliveryLocationMappingsRec

        If (m_Cache_ToCode Is Nothing) Then
            Call Cache()
        End If

        If (m_Cache Is Nothing) Then
            Cache()
        End If

        If (m_Cache_ToType Is Nothing) Then
            Cache()
        End If

        If (Not m_Cache_ToCode Is Nothing) Then
            If (m_Cache_ToCode.ContainsKey(szCode)) Then
                Return DirectCast(m_Cache_ToCode.Item(szCode), cDeliveryLocationMappingsRec)
            End If
        End If
        Return Nothing
    End Function

    Public Function FindCacheFromType(ByVal eType As cDeliveryLocationMappingsRec.eMappingType, ByVal lOffset As Long) As cDeliveryLocationMappingsRec

        ' Built with the same expression as TypeKey so the keys match: eTab with offset 15 gives
        ' "2:15".
        Dim szKey As String = eType & ":" & lOffset

        If (m_Cache_ToType Is Nothing) Then
            Call Cache()
        End If

        If (m_Cache Is Nothing) Then
            Cache()
        End If

        If (Not m_Cache_ToType Is Nothing) Then
            If (m_Cache_ToType.ContainsKey(szKey)) Then
                Return DirectCast(m_Cache_ToType.Item(szKey), cDeliveryLocationMappingsRec)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' szKey is the text form of an Offset, as returned by CacheKey. It is converted to an Integer
    ''' before the main table is searched. In each secondary table only the first entry whose record
    ''' has that Offset is removed. The secondary tables are not checked for Nothing because they
    ''' are created together with m_Cache.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)

        If (szKey Is Nothing = False) Then
            If (szKey.Length > 0) Then
                If (m_Cache Is Nothing = False) Then

                    Dim iOffset As Integer = cUtilities.StringToInt(szKey)

                    If (m_Cache.Contains(iOffset)) Then
                        m_Cache.Remove(iOffset)

                        Dim szValue As String = String.Empty

                        For Each itm As DictionaryEntry In m_Cache_ToCode
                            If (CType(itm.Value, cDeliveryLocationMappingsRec).Offset = iOffset) Then
                                szValue = CType(itm.Key, String)
                                Exit For
                            End If
                        Next itm

                        If (szValue.Length > 0) Then
                            If (m_Cache_ToCode.ContainsKey(szValue)) Then
                                m_Cache_ToCode.Remove(szValue)
                            End If
                        End If

                        szValue = String.Empty

                        For Each itm As DictionaryEntry In m_Cache_ToType
                            If (CType(itm.Value, cDeliveryLocationMappingsRec).Offset = iOffset) Then
                                szValue = CType(itm.Key, String)
                                Exit For
                            End If
                        Next itm

                        If (szValue.Length > 0) Then
                            If (m_Cache_ToType.ContainsKey(szValue)) Then
                                m_Cache_ToType.Remove(szValue)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' The current row's Offset as text, which is the form RemoveCacheRec parses back to a number.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.StringValue("Offset")
        End Get
    End Property

    ''' <summary>
    ''' Caches the row the recordset is currently on. If a record already exists for that Offset,
    ''' the same object is refreshed, so references returned by earlier lookups see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()

        Dim rec As cDeliveryLocationMappingsRec

        Dim iOffset As Integer = Me.IntValue("Offset")

        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable()
        End If

        If (m_Cache_ToCode Is Nothing) Then
            m_Cache_ToCode = New Hashtable()
        End If

        If (m_Cache_ToType Is Nothing) Then
            m_Cache_ToType = New Hashtable()
        End If

        ' Always true after the lines above.
        If (m_Cache Is Nothing = False) Then

            If (m_Cache.ContainsKey(iOffset)) Then
                rec = DirectCast(m_Cache.Item(iOffset), cDeliveryLocationMappingsRec)
                ' The old code entry is removed only if it still points to this record, so another
                ' record that now owns that code keeps its entry.
                If (m_Cache_ToCode.ContainsKey(rec.Code) AndAlso m_Cache_ToCode.Item(rec.Code) Is rec) Then
                    m_Cache_ToCode.Remove(rec.Code)
                End If
            Else
                rec = New cDeliveryLocationMappingsRec()
                m_Cache.Add(iOffset, rec)
            End If

            rec.InitFromDatabase(Me)

            ' Records with an empty Code are left out of the code table.
            If (rec.Code.Length > 0) Then
                If (m_Cache_ToCode.ContainsKey(rec.Code)) Then
                    m_Cache_ToCode.Remove(rec.Code)
                End If

                m_Cache_ToCode.Add(rec.Code, rec)
            End If

            ' TypeKey always contains ":", so this test always passes. A later row with the same
            ' type/offset pair replaces the earlier entry.
            If (rec.TypeKey.Length > 0) Then
                If (m_Cache_ToType.ContainsKey(rec.TypeKey)) Then
                    m_Cache_ToType.Remove(rec.TypeKey)
                End If

                m_Cache_ToType.Add(rec.TypeKey, rec)
            End If
        End If

    End Sub
    ''' <summary>
    ''' A snapshot of one row. The string properties return trimmed text and turn Nothing into an
    ''' empty string.
    ''' </summary>
    Public Class cDeliveryLocationMappingsRec
        Private m_iOffset As Integer
        Private m_szCode As String
        Private m_szDeliveryLocation As String


        Private m_eMappingType As eMappingType
        Private m_lMappingOffset As Long

        Public Enum eMappingType As Integer
            eNone = 0
            eTable = 1
            eTab = 2
        End Enum

        Public ReadOnly Property Offset() As Integer
            Get
                ' Any stored value below 1 is raised to 1 and written back, so a row read with
                ' Offset 0 reports 1, including in the comparisons in RemoveCacheRec.
                If (m_iOffset < 1) Then m_iOffset = 1
                Return m_iOffset
            End Get
        End Property

        Public ReadOnly Property TypeKey() As String
            Get
                ' eTable with mapping offset 42 gives "1:42".
                Return m_eMappingType & ":" & m_lMappingOffset
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                If (m_szCode Is Nothing) Then
                    Return String.Empty
                Else
                    Return Trim(m_szCode)
                End If
            End Get
        End Property

        Public ReadOnly Property DeliveryLocation() As String
            Get
                If (m_szDeliveryLocation Is Nothing) Then
                    Return String.Empty
                Else
                    Return Trim(m_szDeliveryLocation)
                End If
            End Get
        End Property

        Public Property MappingType() As eMappingType
            Get
                Return m_eMappingType
            End Get
            Set(ByVal value As eMappingType)
                m_eMappingType = value
            End Set
        End Property

        Public Property MappingOffset() As Long
            Get
                Return m_lMappingOffset
            End Get
            Set(ByVal value As Long)
                m_lMappingOffset = value
            End Set
        End Property

        ''' <summary>
        ''' Reads all five columns from the current row of dbRec, so the row must include them. The
        ''' Select * in Cache provides them.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_iOffset = dbRec.IntValue("Offset")

            ' Any integer in the column is stored, including values outside the three named
            ' mapping types.
            m_eMappingType = dbRec.IntValue("MappingType")
            m_lMappingOffset = dbRec.LongValue("MappingOffset")

            m_szCode = dbRec.StringValue("Code")
            m_szDeliveryLocation = dbRec.StringValue("DeliveryLocation")
        End Sub

    End Class

    ''' <summary>
    ''' Lists Offset and DeliveryLocation, filtered by the text from MakeFilter and ordered by
    ''' Offset. Rows with Offset 0 or less are skipped, and ItemData holds the Offset. Close is
    ''' called only when Open succeeded.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        objView.ClearItems()

        Dim item As CustomControl.RoundedListview.RoundedListViewItem

        Dim szFilterText As String = MakeFilter(szFilterField, szFilter)

        Dim szOrderBy As String = "Offset"

        If (Open("SELECT Offset,DeliveryLocation FROM " & Me.TableName & szFilterText & " ORDER BY " & szOrderBy, True)) = True Then
            Do While (EOF = False)

                If (IntValue(szOrderBy) > 0) Then
                    item = New CustomControl.RoundedListview.RoundedListViewItem()

                    item.Item(1, 1) = IntValue(szOrderBy)
                    item.Item(2, 1) = StringValue("DeliveryLocation")
                    item.ItemData = Me.IntValue(szOrderBy)

                    objView.AddItem(item)
                End If

                MoveNext()
            Loop

            Close()

        End If


    End Sub


    ''' <summary>
    ''' BeginUpdate and EndUpdate hold off redrawing while the rows are added. Unlike the other list
    ''' fillers, this one keeps rows with Offset 0 or less. Text shows the Offset as a string and
    ''' Tag holds it as an Integer.
    ''' </summary>
    Public Sub InitListView(ByVal objView As System.Windows.Forms.ListView)

        objView.BeginUpdate()
        objView.Items.Clear()

        OrderBy = "Offset"

        If (Open("SELECT Offset,DeliveryLocation FROM " & TableName & " ORDER BY Offset", True)) = True Then

            Dim item As ListViewItem

            Do While (EOF = False)

                item = New ListViewItem()
                item.Text = IntValue("Offset")
                item.Tag = IntValue("Offset")
                item.SubItems.Add(StringValue("DeliveryLocation"))

                objView.Items.Add(item)

                MoveNext()
            Loop
            Close()
        End If

        objView.EndUpdate()

    End Sub

    ''' <summary>
    ''' The column widths come from sample text: six digits for the Offset and forty characters for
    ''' the Code. When szNoneText is given, a row with Offset and ItemData 0 comes first. This combo
    ''' shows Code rather than DeliveryLocation, and Close runs even if Open failed.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, Optional szNoneText As String = "")

        objCombo.Items.Clear()
        objCombo.AddColFromChars(1, "999999")
        objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")

        Dim item As CustomControl.ComboBoxExItem

        If (szNoneText <> "") Then
            item = New CustomControl.ComboBoxExItem
            item(1) = 0
            item(2) = szNoneText
            item.ItemData = 0

            objCombo.Items.Add(item)

        End If

        If (Open("SELECT Offset,Code FROM " & TableName & " ORDER BY Offset", True)) Then
            Do While (EOF = False)
                item = New CustomControl.ComboBoxExItem
                item(1) = IntValue("Offset")
                item(2) = StringValue("Code")
                item.ItemData = IntValue("Offset")
                objCombo.Items.Add(item)
                MoveNext()
            Loop
        End If
        Close()

    End Sub

    ''' <summary>
    ''' Fills the ListBoxEx with rows that have an Offset above zero, in Offset order. It returns
    ''' True even when Open fails and nothing is added.
    ''' </summary>
    Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean

        objView.Items.Clear()

        If (Open("SELECT Offset,DeliveryLocation FROM " & Me.TableName & " ORDER BY Offset")) = True Then

            Dim item As CustomControl.ListBoxEx.ListBoxExItem

            Do While (EOF = False)

                If (Me.IntValue("Offset") > 0) Then

                    item = New CustomControl.ListBoxEx.ListBoxExItem()

                    item.Item(1, 1) = Me.IntValue("Offset")
                    item.Item(2, 1) = Me.StringValue("DeliveryLocation")

                    item.ItemData = Me.IntValue("Offset")

                    objView.Items.Add(item)
                End If

                Me.MoveNext()
            Loop
            Me.Close()
        End If

        Return True
    End Function

End Class
