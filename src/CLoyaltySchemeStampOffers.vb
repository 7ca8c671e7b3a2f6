''' <summary>
''' Holds stamp-card offers attached to loyalty schemes: each row of LoyaltySchemeStampOffers links
''' a SchemeNo to a stamp card header offset. cLoyaltySchemeStampOffers defines the table and keeps
''' a shared in-memory cache keyed by scheme number, in which each cCacheRec collects that scheme's
''' offer records keyed by their offset. Cache loads every row through UpdateCache and FindCache
''' reads one scheme's entry. ClearCache, or a full-table delete reported through
''' ExtractUpdate_Delete, empties the cache. cLoyaltySchemeStampOffersRec is the per-row value and
''' gets its display name from the stamp card header cache.
''' </summary>
Public Class cLoyaltySchemeStampOffersRec
    Public m_lSchemeNo As Long
    Public m_lLoyaltyStampOffset As Integer
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies the two columns from the recordset's current row; the caller is responsible for
    ''' positioning the recordset.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Me.m_lSchemeNo = dbRec.LongValue("SchemeNo")
        Me.m_lLoyaltyStampOffset = dbRec.IntValue("LoyaltyStampOffset")
    End Sub

    ''' <summary>
    ''' Uses the header's Description when the header cache holds this offset, and otherwise a
    ''' generated label; for example, offset 4 gives "Stamp Card 4".
    ''' </summary>
    Public ReadOnly Property StampDescription() As String
        Get
            Dim dbStamps As New cLoyaltyStampCardHeader
            Dim dbRec As cLoyaltyStampCardHeaderRec = dbStamps.FindCache(Me.m_lLoyaltyStampOffset)
            If dbRec Is Nothing = False Then
                Return dbRec.Description
            Else
                Return "Stamp Card " & Me.m_lLoyaltyStampOffset
            End If
        End Get
    End Property

End Class

Public Class cLoyaltySchemeStampOffers
    Inherits cRecordset
#Region "Db Definition"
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
#End Region

    ''' <summary>
    ''' The shared definitions are created once by the first instance and reused afterwards.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        MyBase.TableName = "LoyaltySchemeStampOffers"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            Me.AddProg(cProgramItems.enumProgramOptions.eLoyaltySchemes, "LoyaltySchemeStampOffers", "", 0, True, True, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("SchemeNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "SchemeNo")
            Me.AddField("LoyaltyStampOffset", cFieldInfo.enumdbFieldType.Int, 0, 6, False, "LoyaltyStampOffset")
            Me.AddField("LastUpdated", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrIndexFields() As String = New String() {"SchemeNo"}
            Me.AddIndex(1, arrIndexFields, False)
        End If
    End Sub

    'To ensure the cache is cleared call ClearCache.
    Private Shared m_Cache As New Hashtable

    ''' <summary>
    ''' Adds the recordset's current row to the cache. The scheme's cCacheRec is created the first
    ''' time that scheme is seen, and the row is stored in it by stamp offset, replacing any earlier
    ''' row with the same offset.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lSchemeNumber As Long = Me.LongValue("SchemeNo")
        Dim objCache As cCacheRec
        If m_Cache.ContainsKey(lSchemeNumber) Then
            objCache = CType(m_Cache.Item(lSchemeNumber), cCacheRec)
        Else
            objCache = New cCacheRec(lSchemeNumber)
            m_Cache.Add(lSchemeNumber, objCache)
        End If

        Dim objLoyalty As New cLoyaltySchemeStampOffersRec
        objLoyalty.InitFromDatabase(Me)
        objCache.AddItem(objLoyalty)
    End Sub

    ''' <summary>
    ''' A positive scheme number empties only that scheme's item list and keeps its cCacheRec in the
    ''' table; zero or a negative number clears every scheme.
    ''' </summary>
    Public Sub ClearCache(ByVal lSchemeOffset As Long)
        If lSchemeOffset > 0 Then
            If m_Cache.ContainsKey(lSchemeOffset) Then
                Dim objCache As cCacheRec = CType(m_Cache.Item(lSchemeOffset), cCacheRec)
                If objCache Is Nothing = False Then
                    objCache.ClearCache()
                End If
            End If
        Else
            m_Cache.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole cache from the table with one UpdateCache call per row. Order By SchemeNo
    ''' groups the rows by scheme, but any order would build the same cache.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Me.Open("Select * from " & Me.TableName & " Order By SchemeNo", True) = True Then
            Do Until Me.EOF = True
                UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the scheme's cCacheRec, or Nothing if the scheme has none. The reload through Cache
    ''' happens only when m_Cache is Nothing, so lookups find entries only after Cache has run.
    ''' </summary>
    Public Function FindCache(ByVal lSchemeNo As Long) As cCacheRec

        If m_Cache Is Nothing Then
            Me.Cache()
        End If

        Dim objCache As cCacheRec
        If m_Cache.ContainsKey(lSchemeNo) Then
            objCache = CType(m_Cache.Item(lSchemeNo), cCacheRec)
        Else
            objCache = Nothing
        End If

        Return objCache

    End Function

    ''' <summary>
    ''' A delete with no WHERE clause removes every row, so the whole cache is cleared; a filtered
    ''' delete leaves the cache as it is. Always returns True.
    ''' </summary>
    Public Overrides Function ExtractUpdate_Delete(ByVal szWhere As String) As Boolean
        If szWhere.Length = 0 Then
            Me.ClearCache(-1)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Per-scheme bucket of offer records, keyed by the text key built in AddItem.
    ''' </summary>
    Public Class cCacheRec
        Private m_lOffset As Long
        Private m_arrItems As New System.Collections.Hashtable

        Public Sub New(ByVal lOffset As Long)
            m_lOffset = lOffset
        End Sub

        Public Sub ClearCache()
            m_arrItems.Clear()
        End Sub

        ''' <summary>
        ''' Returns a shallow copy, so callers can add or remove entries without changing the cached
        ''' set; the records themselves are shared.
        ''' </summary>
        ReadOnly Property GetRecords() As System.Collections.Hashtable
            Get
                Return CType(m_arrItems.Clone, System.Collections.Hashtable)
            End Get
        End Property

        ''' <summary>
        ''' The offset is converted to a String to form the key. Removing before adding makes a
        ''' repeated offset replace the old record instead of throwing on a duplicate key.
        ''' </summary>
        Public Sub AddItem(ByVal objRec As cLoyaltySchemeStampOffersRec)
            Dim key As String = objRec.m_lLoyaltyStampOffset
            If m_arrItems.ContainsKey(key) Then
                m_arrItems.Remove(key)
            End If
            If m_arrItems.ContainsKey(key) = False Then
                m_arrItems.Add(key, objRec)
            End If
        End Sub

        ''' <summary>
        ''' Checks for a matching key in the order PLU, sales group, major group, primary group;
        ''' each key is the item-type value, a colon and the item's code. The first hit returns the
        ''' line's quantity. Non-PLU lines, Nothing and lines with no match return 0. Example: a PLU
        ''' line of quantity 3 whose sales group key is present returns 3.
        ''' </summary>
        Public Function ItemQualifies(ByVal objItem As cTransItem) As Integer
            Dim iCount As Integer = 0
            Dim key As String = String.Empty
            If objItem Is Nothing = False Then
                If objItem.LineType = cTransItem.eLineTypes.ePLU Then
                    key = cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePLU & ":" & objItem.Offset
                    If m_arrItems.ContainsKey(key) = True Then
                        'Item's plu specifically quailifies
                        iCount += objItem.Quantity
                        Return iCount
                    Else
                        key = cLoyaltyStampCardQualifyItemsRec.eNumItemType.eSalesGrp & ":" & objItem.SalesGroup
                        If m_arrItems.ContainsKey(key) = True Then
                            iCount += objItem.Quantity
                            Return iCount
                        Else
                            key = cLoyaltyStampCardQualifyItemsRec.eNumItemType.eMajorGrp & ":" & objItem.MajorGroup
                            If m_arrItems.ContainsKey(key) = True Then
                                iCount += objItem.Quantity
                                Return iCount
                            Else
                                key = cLoyaltyStampCardQualifyItemsRec.eNumItemType.ePrimaryGrp & ":" & objItem.PrimaryGroup
                                If m_arrItems.ContainsKey(key) = True Then
                                    iCount += objItem.Quantity
                                    Return iCount
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Return iCount
        End Function

    End Class

End Class
