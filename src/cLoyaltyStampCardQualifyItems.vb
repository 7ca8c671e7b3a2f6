' Loads and caches qualifying-item rows, each naming either a PLU or a sales, major or primary
' group by type and number, and tests transaction lines against them. Rows are grouped in a shared
' Hashtable by Offset, one cCacheRec per Offset. Each cCacheRec stores its rows under a
' "type:number" key, so duplicates are dropped. Cache must run to fill the table, because
' FindCache reloads only when the Hashtable is Nothing; ItemQualifies on a group then returns the
' quantity of a matching PLU line. cLoyaltyStampCardQualifyItemsRec turns a row into display text
' through the PLU and group tables' caches.
Imports System.Collections
Imports System.Collections.Generic
Imports CustomControl

Public Class cLoyaltyStampCardQualifyItemsRec
    ''' <summary>
    ''' Offset is the grouping key shared by all rows of one set. ItemOffset is the PLU or group
    ''' number, and m_eItemType says which of these it is.
    ''' </summary>
    Public m_lOffset As Long        'Offset
    Public m_eItemType As eNumItemType    'ItemType
    Public m_lItemOffset As Long    'ItemOffset

    Public Enum eNumItemType
        eNone = 0
        ePLU = 1
        eSalesGrp = 2
        eMajorGrp = 3
        ePrimaryGrp = 4
    End Enum

    ''' <summary>
    ''' Looks the item up in the cache of the table its type points to and returns that record's
    ''' description. When the item is not found, it returns the type label and the number instead;
    ''' for example, sales group 7 not cached gives "Sales Group 7". eNone gives "None", and any
    ''' other value gives an empty string.
    ''' </summary>
    Public ReadOnly Property GetItemDesc() As String
        Get
            Select Case m_eItemType
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePLU
                    Dim objPluTab As New cPlu
                    Dim objPlu As cPluRec
                    objPlu = objPluTab.FindCache(m_lItemOffset)
                    If Not objPlu Is Nothing Then
                        GetItemDesc = objPlu.Description
                    Else
                        GetItemDesc = "PLU " & m_lItemOffset
                    End If
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.eSalesGrp
                    Dim objTab As New cSalesGroups
                    Dim objGroup As cSalesGroupRec
                    objGroup = objTab.FindCache(m_lItemOffset)
                    If Not objGroup Is Nothing Then
                        GetItemDesc = objGroup.Description
                    Else
                        GetItemDesc = "Sales Group " & m_lItemOffset
                    End If
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.eMajorGrp
                    Dim objTab As New cMajorGroups
                    Dim objGroup As cMajorGroupRec
                    objGroup = objTab.FindCache(m_lItemOffset)
                    If Not objGroup Is Nothing Then
                        GetItemDesc = objGroup.Description
                    Else
                        GetItemDesc = "Major Group " & m_lItemOffset
                    End If
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePrimaryGrp
                    Dim objTab As New cPrimaryGroups
                    Dim objGroup As cPrimaryGroupsRec
                    objGroup = objTab.FindCache(m_lItemOffset)
                    If Not objGroup Is Nothing Then
                        GetItemDesc = objGroup.Description
                    Else
                        GetItemDesc = "Primary Group " & m_lItemOffset
                    End If
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.eNone
                    GetItemDesc = "None"
                Case Else
                    GetItemDesc = String.Empty
            End Select

        End Get
    End Property


    ''' <summary>
    ''' Label for the type alone; unlike GetItemDesc, an unknown value gives "None" rather than an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property ItemTypeString() As String
        Get
            Select Case m_eItemType
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePLU
                    Return "PLU"
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.eSalesGrp
                    Return "Sales Group"
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.eMajorGrp
                    Return "Major Group"
                Case cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePrimaryGrp
                    Return "Primary Group"
                Case Else
                    Return "None"
            End Select
        End Get
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lOffset = dbRec.LongValue("Offset")
        ' The stored integer is converted to eNumItemType without a range check, so an unlisted
        ' value reaches the Case Else branches above.
        m_eItemType = dbRec.IntValue("ItemType")
        m_lItemOffset = dbRec.LongValue("ItemOffset")
    End Sub


End Class

Public Class cLoyaltyStampCardQualifyItems
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Maps an Offset to the cCacheRec holding every qualifying row with that Offset. It is created
    ''' at declaration, so it is not Nothing before Cache runs.
    ''' </summary>
    Private Shared m_Cache As New Hashtable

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
    ''' Fills the type picker with the four item types, storing each eNumItemType in ItemData and
    ''' selecting PLU; eNone is not offered.
    ''' </summary>
    Public Sub initItemTypeCombo(objCombo As CustomControl.ComboBoxEx)
        Dim objItem As CustomControl.ComboBoxExItem
        CType(objCombo, ComboBox).Items.Clear()
        objCombo.AddCol(1, 400)
        CType(objCombo, System.Windows.Forms.ComboBox).BeginUpdate()

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "PLU"
        objItem.ItemData = cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePLU
        CType(objCombo, ComboBox).Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Sales Groups"
        objItem.ItemData = cLoyaltyStampCardQualifyItemsRec.eNumItemType.eSalesGrp
        CType(objCombo, ComboBox).Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Major Groups"
        objItem.ItemData = cLoyaltyStampCardQualifyItemsRec.eNumItemType.eMajorGrp
        CType(objCombo, ComboBox).Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem.SubItems(1) = "Primary Groups"
        objItem.ItemData = cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePrimaryGrp
        CType(objCombo, ComboBox).Items.Add(objItem)



        objCombo.SelectedIndex = 0

        CType(objCombo, System.Windows.Forms.ComboBox).EndUpdate()
    End Sub

    Public Sub New()
        Me.TableName = "LoyaltyStampCardQualifyItems"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eLoyaltyStampCards, "Loyalty Stamp Cards", "frmLoyaltyStampCards", 0, True, False, True, True, True, True, False, False, String.Empty, True, String.Empty)

        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Offset", cFieldInfo.enumdbFieldType.Int, 0, 10, True, "")
            AddField("ItemType", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "")
            AddField("ItemOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szFields() As String = {"Offset"}
            AddIndex(1, szFields, False)
        End If

    End Sub

    ''' <summary>
    ''' Removes one Offset's group. FindCache then returns Nothing for that Offset until Cache
    ''' rebuilds the whole table, since only a Nothing Hashtable triggers a reload.
    ''' </summary>
    Public Sub ClearCache(ByVal lOffset As Long)
        If m_Cache.ContainsKey(lOffset) Then
            m_Cache.Remove(lOffset)
        End If
    End Sub

    ''' <summary>
    ''' Adds the current row to the group for its Offset and creates the group the first time that
    ''' Offset is seen. A fresh record is built on every call, but AddItem keeps the first one for a
    ''' given type and number, so calling this again for an already cached row does not refresh it.
    ''' Offsets of 0 or less are cached here too.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objData As cCacheRec
        Dim objRec As cLoyaltyStampCardQualifyItemsRec
        Dim lOffset As Long = LongValue("Offset")

        If m_Cache.ContainsKey(lOffset) Then
            objData = m_Cache(lOffset)
        Else
            objData = New cCacheRec(lOffset)
            m_Cache.Add(lOffset, objData)
        End If
        objRec = New cLoyaltyStampCardQualifyItemsRec
        objRec.InitFromDatabase(Me)
        objData.AddItem(objRec)
    End Sub

    ''' <summary>
    ''' Empties and refills the cache from every row, ordered by Offset, with each row going through
    ''' UpdateCache.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * from " & Me.TableName & " Order By Offset", True) Then
            Do While Not EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Returns the group for lOffset, or Nothing if no row had that Offset when the cache was last
    ''' filled.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cCacheRec
        If m_Cache Is Nothing Then
            Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            FindCache = m_Cache(lOffset)
        Else
            FindCache = Nothing
        End If
    End Function

    ''' <summary>
    ''' One Offset's qualifying rows, keyed by the item type's number, a colon and the item number;
    ''' for example, type 2 (sales group) and number 15 give "2:15".
    ''' </summary>
    Public Class cCacheRec
        Private m_lOffset As Long
        Private m_arrItems As New Hashtable

        Public Sub New(ByVal lOffset As Long)
            m_lOffset = lOffset
        End Sub

        ''' <summary>
        ''' Returns a shallow copy, so callers can add or remove entries without touching the cache,
        ''' but the record objects themselves are shared.
        ''' </summary>
        Public ReadOnly Property GetRecords() As Hashtable
            Get
                Return m_arrItems.Clone
            End Get
        End Property

        Public Sub AddItem(ByVal objRec As cLoyaltyStampCardQualifyItemsRec)
            Dim szKey As String = CStr(objRec.m_eItemType) & ":" & objRec.m_lItemOffset
            If Not m_arrItems.ContainsKey(szKey) Then
                m_arrItems.Add(szKey, objRec)
            End If
        End Sub

        ''' <summary>
        ''' Tests only PLU lines. It looks up the PLU number, then the sales, major and primary
        ''' groups in that order, using the key format AddItem builds. The first hit returns the
        ''' line's Quantity, so a line matching several entries still counts once. For example, a
        ''' line for PLU 101 in sales group 5, with "2:5" stored but not "1:101", returns its
        ''' quantity. A Nothing item, a non-PLU line or no match returns 0.
        ''' </summary>
        Public Function ItemQualifies(objItem As cTransItem) As Integer
            Dim iSumQty As Integer = 0
            Dim szKey As String = String.Empty
            If Not objItem Is Nothing AndAlso objItem.LineType = cTransItem.eLineTypes.ePLU Then
                szKey = cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePLU & ":" & objItem.Offset
                If m_arrItems.ContainsKey(szKey) Then
                    iSumQty = iSumQty + objItem.Quantity
                    Return iSumQty
                End If

                szKey = cLoyaltyStampCardQualifyItemsRec.eNumItemType.eSalesGrp & ":" & objItem.SalesGroup
                If m_arrItems.ContainsKey(szKey) Then
                    iSumQty = iSumQty + objItem.Quantity
                    Return iSumQty
                End If

                szKey = cLoyaltyStampCardQualifyItemsRec.eNumItemType.eMajorGrp & ":" & objItem.MajorGroup
                If m_arrItems.ContainsKey(szKey) Then
                    iSumQty = iSumQty + objItem.Quantity
                    Return iSumQty
                End If

                szKey = cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePrimaryGrp & ":" & objItem.PrimaryGroup
                If m_arrItems.ContainsKey(szKey) Then
                    iSumQty = iSumQty + objItem.Quantity
                    Return iSumQty
                End If
            End If
            Return iSumQty
        End Function
    End Class
End Class
