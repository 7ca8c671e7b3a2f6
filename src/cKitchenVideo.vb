''' <summary>
''' Keeps the rows of the KitchenVideoNetwork table in a process-wide Hashtable keyed by KVNo, and
''' fills UI combos and lists from the same table. The constructor defines the table's fields,
''' program entry and KVNo index once, into shared collections that the overridden properties return
''' to every instance. Cache reads every row and hands each one to UpdateCache, which builds or
''' refreshes one cKitchenVideoRec per KVNo. FindCache, GetKVForType, GetKVMappingDesc and GetCache
''' load the cache on first use and after that read it without touching the database. The KV combo
''' and list builders query the table directly on each call instead, so they can show rows the cache
''' does not yet hold.
''' </summary>
Public Class cKitchenVideo
    Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances and returned by FieldInfo; it is created only by the first
    ''' constructor call and then reused.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Shared program-entry metadata returned by ProgramInfo; it is created once, like the field
    ''' list.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Shared index metadata returned by IndexInfo; it is created once in the constructor.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Process-wide cache of cKitchenVideoRec keyed by KVNo stored as a boxed Long, and Nothing
    ''' until first loaded. Lookups must use Long keys because a boxed Integer does not equal a
    ''' boxed Long in a Hashtable, so an Int32 5 would miss the entry stored under 5L.
    ''' </summary>
    Shared m_Cache As Hashtable = Nothing

#Region "Enums"

    ''' <summary>
    ''' GetKVForType compares these against a cached record's model number, and InitPrinterModels
    ''' stores them in ItemData, so the numeric values must stay stable.
    ''' </summary>
    Public Enum eNumKVModels
        eNone = 0
        eMPAD = 1
        ePosLinkKVMonitor = 2
        ePosLinkKVMonitor2 = 3
        eQSR = 4
    End Enum

    ''' <summary>
    ''' Item categories that InitItemTypeCombo offers through ItemData; eNone is shown to the user
    ''' as Not Set.
    ''' </summary>
    Public Enum eNumItemTypes
        eNone = 0
        eFoodItem = 1
        eComboItem = 2
        ePieceDetail = 3
        eMixedItem = 4
        eSideItem = 5
        eCondiment = 6
        ePizzaSection = 7
        ePrepModifier = 8
        eAllergen = 9
    End Enum

    Public Enum eNumCommsType
        eUnknown = 0
        eTCPIP = 1
        eRS232 = 2
    End Enum

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Each of these overrides returns a shared collection, so every instance reports the same
    ''' table metadata. They return Nothing until a constructor has run.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property 'IndexInfo

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property 'ProgramInfo

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property 'FieldInfo


#End Region

#Region "Methods"

#Region "Get KV"

    ' Date        : 27/02/2015
    ' Notes       : Get Kitchen Video For Type

    Public Function GetKVForType(ByVal eModel As eNumKVModels) As cKitchenVideoRec

        ' Loads the cache on first use. Cache always leaves m_Cache non-Nothing, even when the
        ' query returns no rows.
        If m_Cache Is Nothing Then
            Cache()
        End If


        If m_Cache IsNot Nothing Then
            ' Linear scan that returns the first record whose model matches, or Nothing when none
            ' does. Hashtable enumeration order is not KVNo order, so if two networks share a
            ' model, which one comes back is not defined.
            For Each de As DictionaryEntry In m_Cache
                Dim blah As cKitchenVideoRec = CType(de.Value, cKitchenVideoRec)
                If blah.m_eModelNo = eModel Then
                    Return blah
                End If
            Next
        End If
        Return Nothing
    End Function


#End Region

#Region "Printer Models"

    ' Date        : 18/04/2019
    ' Notes       : Init Printer Models

    Public Shared Sub InitPrinterModels(comPrintModel As CustomControl.ComboBoxEx)
        ' Shared, so it can be called without an instance. It rebuilds the list from scratch, and
        ' each entry carries its eNumKVModels value in ItemData, so the stored value does not
        ' depend on display position.
        comPrintModel.Items.Clear()
        comPrintModel.AddCol(1, 350)

        Dim item As CustomControl.ComboBoxExItem
        item = New CustomControl.ComboBoxExItem()
        item(1) = "<<NONE>>"
        item.ItemData = eNumKVModels.eNone
        comPrintModel.Items.Add(item)

        item = New CustomControl.ComboBoxExItem()
        item(1) = "MPAD"
        item.ItemData = eNumKVModels.eMPAD
        comPrintModel.Items.Add(item)

        item = New CustomControl.ComboBoxExItem()
        item(1) = "PosLink KV1"
        item.ItemData = eNumKVModels.ePosLinkKVMonitor
        comPrintModel.Items.Add(item)

        item = New CustomControl.ComboBoxExItem()
        item(1) = "PosLink KV2"
        item.ItemData = eNumKVModels.ePosLinkKVMonitor2
        comPrintModel.Items.Add(item)

        item = New CustomControl.ComboBoxExItem()
        item(1) = "QSR"
        item.ItemData = eNumKVModels.eQSR
        comPrintModel.Items.Add(item)

    End Sub

#End Region

    ' Date        : 07/02/2020
    ' Notes       : Item Type Combo For Kitchen Video
    Sub InitItemTypeCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        ' Adds one display column 800 wide, then brackets the ten additions with BeginUpdate and
        ' EndUpdate so the control redraws once. Each ItemData holds the eNumItemTypes value.
        objCombo.AddCol(1, 800)
        objCombo.BeginUpdate()

        objCombo.Items.Clear()

        ' Not Set
        Dim objcomboitem As CustomControl.ComboBoxExItem
        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Not Set"
        objcomboitem.ItemData = eNumItemTypes.eNone
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Food Item"
        objcomboitem.ItemData = eNumItemTypes.eFoodItem
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Combo Item"
        objcomboitem.ItemData = eNumItemTypes.eComboItem
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Piece Detail"
        objcomboitem.ItemData = eNumItemTypes.ePieceDetail
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Mixed Item"
        objcomboitem.ItemData = eNumItemTypes.eMixedItem
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Side Item"
        objcomboitem.ItemData = eNumItemTypes.eSideItem
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Condiment"
        objcomboitem.ItemData = eNumItemTypes.eCondiment
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Pizza Section"
        objcomboitem.ItemData = eNumItemTypes.ePizzaSection
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Prep Modifier"
        objcomboitem.ItemData = eNumItemTypes.ePrepModifier
        objCombo.Items.Add(objcomboitem)

        objcomboitem = New CustomControl.ComboBoxExItem
        objcomboitem(1) = "Allergen"
        objcomboitem.ItemData = eNumItemTypes.eAllergen
        objCombo.Items.Add(objcomboitem)

        objCombo.EndUpdate()

    End Sub

#Region "Init"

    ' Date        : 10/02/2009 10:57:05
    ' Notes       : Init Database

    Sub New()
        MyBase.New()
        ' Cache, InitKVCombos, InitProgramView and InitListView build their SQL from TableName,
        ' while InitKVMappingsCombo and InitCombo name KitchenVideoNetwork literally, so renaming
        ' the table means changing both.
        TableName = "KitchenVideoNetwork"

        ' Each metadata block is guarded by a Nothing check on its shared collection, so the
        ' definitions below run only for the first instance and later instances reuse them.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            AddProg(cProgramItems.enumProgramOptions.eKitchenVideo, _
                     "Kitchen Video Network", _
                     "frmKitchenVideoNetwork", _
                     0, _
                     True, False, True, True, False, True, True, False, String.Empty, True, _
                     String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            ' ID is the key field, while KVNo is the number that the cache, the index and every
            ' combo use. GetKVMappingDesc treats KVNo 0 as not mapped and -1 as local receipt, and
            ' several builders skip rows whose KVNo is not above 0.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("KVNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "KVNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "Description")
            AddField("ModelNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ModelNo")
            AddField("CommsType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CommsType")
            AddField("AttachedToECR", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "AttachedToECR")

            AddField("IPAddress", cFieldInfo.enumdbFieldType.StringField, 0, 16, False, "IPAddress")
            AddField("CommPort", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CommPort")
            AddField("BaudRate", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BaudRate")

            ' 1 = Master KV
            ' 2 = Show Item Value
            ' 4 = Auto Backup Redirect
            ' 8 = Disable Semi Auto Redirect
            ' 16 = Do Card At Quickpay
            ' 32 = Combine Order Text
            AddField("PrinterFlags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "PrinterFlags1")

            AddField("BackupMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BackupMethod")
            AddField("BackupPrinterNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BackupPrinterNo")
            AddField("Timeout", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Timeout")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Single-column index over KVNo, the same column every query sorts by and the cache is
            ' keyed on.
            Dim ar(0) As String
            ar(0) = "KVNo"
            AddIndex(1, ar, False)
        End If

    End Sub 'New

#End Region

#Region "Cache"

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        ' Ignores a Nothing or empty key and an unloaded cache. The text is converted with CLng
        ' because entries are stored under Long keys, and a non-numeric string makes CLng throw.
        If szKey IsNot Nothing Then
            If szKey.Length > 0 Then
                If m_Cache IsNot Nothing Then
                    Dim lKey As Long = CLng(szKey)
                    If m_Cache.Contains(lKey) Then
                        m_Cache.Remove(lKey)
                    End If
                End If
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            ' Gives the key as text; RemoveCacheRec turns it back into the Long the Hashtable
            ' uses.
            Dim szKey As String = CStr(Fields("KVNo"))
            Return szKey
        End Get
    End Property

    Public Overrides Sub UpdateCache()
        Dim lKey As Long
        Dim pCache As cKitchenVideoRec

        ' Reads KVNo from the current row, so this must be called while the recordset is
        ' positioned on a valid row, as Cache does.
        lKey = LongValue("KVNo")

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If m_Cache IsNot Nothing Then
            ' Updates an existing record object in place instead of replacing it, so references
            ' already returned by FindCache or GetKVForType see the refreshed values.
            If m_Cache.ContainsKey(lKey) Then
                pCache = CType(m_Cache.Item(lKey), cKitchenVideoRec)
            Else
                pCache = New cKitchenVideoRec
                m_Cache.Add(lKey, pCache)
            End If
            pCache.InitFromDatabase(Me)
        End If

    End Sub

    Public Overrides Sub Cache()

        ' Clearing an existing table, rather than merging into it, lets a reload drop rows deleted
        ' from the database. Example: the cache holds 1, 2 and 3, and row 2 is deleted; after
        ' Cache only 1 and 3 remain, as new record objects that earlier references no longer
        ' follow.
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        ' Each row goes to UpdateCache before MoveNext. Close runs whether or not Open succeeded,
        ' so a failed query leaves an empty but non-Nothing cache.
        If Open("Select * from " & Me.TableName & " order by KVNo", True) Then
            Do While Not EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()

    End Sub

    Public Function GetKVMappingDesc(ByVal iKVNo As Int32) As String
        ' Description for Kitchen Video Mapping

        If iKVNo = 0 Then
            Return "<NOT MAPPED>"
        End If

        If iKVNo = -1 Then
            Return "Local Receipt"
        End If

        ' 0 and -1 are answered before any lookup, matching the ItemData values InitKVCombos gives
        ' its none and minus-one entries. Other numbers go through FindCache, where the Int32
        ' widens to Long so the key matches. Example: 4 with no network 4 cached gives <NOT
        ' MAPPED>, the same text as 0.
        Dim objRec As cKitchenVideoRec = FindCache(iKVNo)
        If objRec Is Nothing Then
            Return "<NOT MAPPED>"
        Else
            Return objRec.Description
        End If
    End Function

    Function FindCache(ByVal lOffset As Long) As cKitchenVideoRec
        ' Loads the cache on first use. It returns the cached record object itself, or Nothing for
        ' an unknown number.
        If m_Cache Is Nothing Then
            Cache()
        End If

        Dim pCache As cKitchenVideoRec

        If m_Cache.ContainsKey(lOffset) Then
            pCache = CType(m_Cache.Item(lOffset), cKitchenVideoRec)
        Else
            pCache = Nothing
        End If

        Return pCache
    End Function

    Public Function GetCache() As Hashtable
        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache Is Nothing Then
            Return Nothing
        End If

        ' Hashtable.Clone is shallow. Callers may add or remove entries in the copy without
        ' changing the cache, but the record objects are shared with it.
        Return CType(m_Cache.Clone, Hashtable)
    End Function

#End Region

#Region "Initialisation"

    Sub InitFlagDescriptions(ByVal szField As String, ByVal objControl As CustomControl.FlagsControl)

        ' Labels flag positions 1 to 4 for PrinterFlags1. Any other field name leaves the control
        ' with no descriptions after the clear.
        objControl.ClearFlagDescriptions()

        Select Case szField
            Case "PrinterFlags1"
                objControl.FlagText(1) = "Master KV"
                objControl.FlagText(2) = "Show Item Value"
                objControl.FlagText(3) = "Auto Backup Redirect"
                objControl.FlagText(4) = "Disable KV Redirect"
            Case Else

        End Select

    End Sub

    Sub InitKVCombos( _
        ByVal objCom1 As CustomControl.ComboBoxEx, _
        ByVal objCom2 As CustomControl.ComboBoxEx, _
        ByVal objCom3 As CustomControl.ComboBoxEx, _
        ByVal objCom4 As CustomControl.ComboBoxEx, _
        ByVal objCom5 As CustomControl.ComboBoxEx, _
        ByVal objCom6 As CustomControl.ComboBoxEx, _
        ByVal objCom7 As CustomControl.ComboBoxEx, _
        ByVal objCom8 As CustomControl.ComboBoxEx, _
        ByVal objCom9 As CustomControl.ComboBoxEx, _
        ByVal objCom10 As CustomControl.ComboBoxEx, _
        ByVal objCom11 As CustomControl.ComboBoxEx, _
        ByVal objCom12 As CustomControl.ComboBoxEx, _
        ByVal objCom13 As CustomControl.ComboBoxEx, _
        ByVal objCom14 As CustomControl.ComboBoxEx, _
        ByVal objCom15 As CustomControl.ComboBoxEx, _
        ByVal objCom16 As CustomControl.ComboBoxEx, _
        ByVal szNoneText As String, _
        ByVal szMinusOneText As String)

        ' The sixteen combos are gathered into a list so callers can pass Nothing for slots a form
        ' does not use; those slots are skipped below.
        Dim objBoxes As New ArrayList
        Dim objBoxExItems As New ArrayList

        Dim objCombo As CustomControl.ComboBoxEx
        Dim objComboItem As CustomControl.ComboBoxExItem

        objBoxes.Add(objCom1)
        objBoxes.Add(objCom2)
        objBoxes.Add(objCom3)
        objBoxes.Add(objCom4)
        objBoxes.Add(objCom5)
        objBoxes.Add(objCom6)
        objBoxes.Add(objCom7)
        objBoxes.Add(objCom8)
        objBoxes.Add(objCom9)
        objBoxes.Add(objCom10)
        objBoxes.Add(objCom11)
        objBoxes.Add(objCom12)
        objBoxes.Add(objCom13)
        objBoxes.Add(objCom14)
        objBoxes.Add(objCom15)
        objBoxes.Add(objCom16)

        ' Reads the table once to build one item list for all combos. Rows with KVNo 0 or below
        ' are left out, and 0 and -1 are supplied per combo further down.
        If Open("Select KVNo,Description From " & Me.TableName & " Order By KVNo", True) Then
            Do While Not EOF
                If IntValue("KVNo") > 0 Then
                    objComboItem = New CustomControl.ComboBoxExItem
                    objComboItem(1) = IntValue("KVNo")
                    objComboItem(2) = StringValue("Description")
                    objComboItem.ItemData = IntValue("KVNo")
                    objBoxExItems.Add(objComboItem)
                End If
                MoveNext()
            Loop
        End If
        Close()

        ' Each combo gets two columns, number and description. The optional entries appear only
        ' when their text is non-empty, minus-one first, so with both texts set the order is -1,
        ' 0, then networks by KVNo. The network items are the same object instances in every
        ' combo.
        For Each objCombo In objBoxes
            If objCombo Is Nothing = False Then
                objCombo.BeginUpdate()
                objCombo.Items.Clear()
                objCombo.AddCol(1, 25)
                objCombo.AddCol(2, 400)

                If szMinusOneText.Length > 0 Then
                    objComboItem = New CustomControl.ComboBoxExItem
                    objComboItem(1) = String.Empty
                    objComboItem(2) = szMinusOneText
                    objComboItem.ItemData = -1
                    objCombo.Items.Add(objComboItem)
                End If

                If szNoneText.Length > 0 Then
                    objComboItem = New CustomControl.ComboBoxExItem
                    objComboItem(1) = 0
                    objComboItem(2) = szNoneText
                    objComboItem.ItemData = 0
                    objCombo.Items.Add(objComboItem)
                End If

                For Each objComboItem In objBoxExItems
                    objCombo.Items.Add(objComboItem)
                Next objComboItem

                objCombo.EndUpdate()
            End If
        Next

    End Sub

    Sub InitKVMappingsCombo( _
                       ByRef comKvMap1 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap2 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap3 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap4 As CustomControl.ComboBoxEx,
                       ByRef comKvMap5 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap6 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap7 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap8 As CustomControl.ComboBoxEx,
                       ByRef comKvMap9 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap10 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap11 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap12 As CustomControl.ComboBoxEx,
                       ByRef comKvMap13 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap14 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap15 As CustomControl.ComboBoxEx, _
                       ByRef comKvMap16 As CustomControl.ComboBoxEx)

        ' Unlike InitKVCombos, this list always starts with a <NONE> entry of 0, includes every
        ' row even with KVNo 0 or below, and has no minus-one entry. The same item objects go into
        ' each non-Nothing combo, with no BeginUpdate bracket.
        Dim boxes As New ArrayList
        Dim comboitem As CustomControl.ComboBoxExItem
        boxes.Add(comKvMap1)
        boxes.Add(comKvMap2)
        boxes.Add(comKvMap3)
        boxes.Add(comKvMap4)
        boxes.Add(comKvMap5)
        boxes.Add(comKvMap6)
        boxes.Add(comKvMap7)
        boxes.Add(comKvMap8)
        boxes.Add(comKvMap9)
        boxes.Add(comKvMap10)
        boxes.Add(comKvMap11)
        boxes.Add(comKvMap12)
        boxes.Add(comKvMap13)
        boxes.Add(comKvMap14)
        boxes.Add(comKvMap15)
        boxes.Add(comKvMap16)

        Dim alKVItems As New System.Collections.ArrayList

        comboitem = New CustomControl.ComboBoxExItem
        comboitem(1) = 0
        comboitem(2) = "<NONE>"
        comboitem.ItemData = 0
        alKVItems.Add(comboitem)

        If Open("Select KVNo,Description From KitchenVideoNetwork Order By KVNo", True) Then
            Do While Not EOF
                comboitem = New CustomControl.ComboBoxExItem
                comboitem(1) = LongValue("KVNo")
                comboitem(2) = StringValue("Description")
                comboitem.ItemData = LongValue("KVNo")
                alKVItems.Add(comboitem)
                MoveNext()
            Loop
        End If
        Close()

        For Each combo As CustomControl.ComboBoxEx In boxes
            If combo IsNot Nothing Then
                combo.Items.Clear()
                combo.AddCol(1, 25)
                combo.AddCol(2, 100)

                For Each comboitm As CustomControl.ComboBoxExItem In alKVItems
                    combo.Items.Add(comboitm)
                Next comboitm
            End If
        Next combo
    End Sub

    Sub InitKVMappingsCombo( _
                       ByRef comKvMap1 As CustomControl.ComboBoxEx)

        ' Single-combo form of the sixteen-combo overload, with the same items and column layout.
        Dim boxes As New ArrayList
        Dim comboitem As CustomControl.ComboBoxExItem
        boxes.Add(comKvMap1)

        Dim alKVItems As New System.Collections.ArrayList

        comboitem = New CustomControl.ComboBoxExItem
        comboitem(1) = 0
        comboitem(2) = "<NONE>"
        comboitem.ItemData = 0
        alKVItems.Add(comboitem)

        If Open("Select KVNo,Description From KitchenVideoNetwork Order By KVNo", True) Then
            Do While Not EOF
                comboitem = New CustomControl.ComboBoxExItem
                comboitem(1) = LongValue("KVNo")
                comboitem(2) = StringValue("Description")
                comboitem.ItemData = LongValue("KVNo")
                alKVItems.Add(comboitem)
                MoveNext()
            Loop
        End If
        Close()

        For Each combo As CustomControl.ComboBoxEx In boxes
            If combo IsNot Nothing Then
                combo.Items.Clear()
                combo.AddCol(1, 25)
                combo.AddCol(2, 100)

                For Each comboitm As CustomControl.ComboBoxExItem In alKVItems
                    combo.Items.Add(comboitm)
                Next comboitm
            End If
        Next combo
    End Sub

    Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal iSelected As Integer, ByVal bWantNone As Boolean)
        ' bFirst makes the first item added the default selection, and a later row whose KVNo
        ' equals iSelected overrides it. Example: with bWantNone True, rows 1, 3 and 5 and
        ' iSelected 3, <<NONE>> is selected first, then 3 at index 2 wins. With iSelected 7 the
        ' selection stays at index 0, which is the first row when bWantNone is False.
        Dim bFirst As Boolean = True
        Dim comboitem As CustomControl.ComboBoxExItem

        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 100)
        Dim lIndex As Integer = 0
        If bWantNone Then
            comboitem = New CustomControl.ComboBoxExItem
            comboitem(1) = 0
            comboitem(2) = "<<NONE>>"
            comboitem.ItemData = 0
            objCombo.Items.Add(comboitem)
            If bFirst Then
                objCombo.SelectedIndex = lIndex
                bFirst = False
            End If
            lIndex = lIndex + 1
        End If

        If Open("Select KVNo,Description From KitchenVideoNetwork Order By KVNo", True) Then
            Do While Not EOF
                comboitem = New CustomControl.ComboBoxExItem
                comboitem(1) = Fields("KVNo")
                comboitem(2) = Fields("Description")
                comboitem.ItemData = Fields("KVNo")
                objCombo.Items.Add(comboitem)
                If bFirst Then
                    objCombo.SelectedIndex = lIndex
                    bFirst = False
                End If
                If iSelected = Fields("KVNo") Then
                    objCombo.SelectedIndex = lIndex
                End If
                lIndex = lIndex + 1
                MoveNext()
            Loop
        End If
        Close()

    End Sub

    Overrides Sub InitProgramView( _
                            ByRef objView As CustomControl.RoundedListview, _
                            ByVal lProgNo As cProgramItems.enumProgramOptions, _
                            ByVal szFilterField As String, _
                            ByVal szFilter As String, _
                            ByVal szAppPath As String)

        objView.ClearItems()

        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        ' The MakeFilter result is appended directly after the table name, so it must bring its
        ' own leading clause text or be empty.
        Dim szFilters As String = MakeFilter(szFilterField, szFilter)
        Dim szSortField As String = "KVNo"

        If Open("SELECT KVNo,Description FROM " & Me.TableName & szFilters & " ORDER BY " & szSortField, True) Then
            Do While Not EOF
                ' Rows with KVNo 0 or below are not listed. ItemData carries the KVNo for the
                ' caller to act on, and Close is reached only when Open succeeded.
                If Me.LongValue(szSortField) > 0 Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = Me.LongValue(szSortField)
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue(szSortField)
                    objView.AddItem(objItem)
                End If

                MoveNext()
            Loop
            Close()
        End If

    End Sub

    Sub InitListView(ByVal objView As CustomControl.ListBoxEx)

        objView.Items.Clear()

        ' Same listing as InitProgramView but with no filter: rows with KVNo above 0, in KVNo
        ' order, with the number in the first column and the description in the second.
        If Open("SELECT KVNo,Description FROM " & Me.TableName & " ORDER BY KVNo", False) Then
            Do While Not EOF
                If Me.LongValue("KVNo") > 0 Then
                    Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = Me.LongValue("KVNo")
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.LongValue("KVNo")
                    objView.Items.Add(objItem)
                End If

                MoveNext()
            Loop
            Close()
        End If

    End Sub

#End Region


#End Region


End Class 'cKitchenVideo
