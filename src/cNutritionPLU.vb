''' <summary>
''' Nutrition values per PLU, with a shared cache keyed by PluNo.
''' </summary>
Public Class cNutritionPLU
    Inherits cRecordset

    Public Class cNutritionPLURec
        
        Public m_lId As Long
        Public m_lPLuNo As Long
        Public m_lNutritionItem As Long
        Public m_dQty As Double
        Public m_dReferenceIntakePerc As Double

        Public Sub InitFromDataBase(ByVal rst As cRecordset)

            m_lId = rst.LongValue("ID")
            m_lPLuNo = rst.LongValue("PluNo")
            m_lNutritionItem = rst.LongValue("NutritionItem")
            m_dQty = rst.DoubleValue("Qty")
            m_dReferenceIntakePerc = rst.DoubleValue("ReferenceIntakePerc")

        End Sub

    End Class

    Private Shared m_FieldInfo As cCollection

    Private Shared m_CollProgramInfo As cCollection

    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' The keys are boxed Long values. A boxed Integer with the same number does not match one,
    ''' so every lookup must pass a Long.
    ''' </summary>
    Shared m_Cache As Hashtable = Nothing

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
    ''' Drops the cache entry for the PluNo of the current row.
    ''' </summary>
    Public Overrides Sub DeleteCacheRec()

        Dim lPluNo As Long = LongValue("PluNo")

        If (Not m_Cache Is Nothing) AndAlso m_Cache.ContainsKey(lPluNo) Then
            m_Cache.Remove(lPluNo)
        End If

    End Sub

    Public Sub New()

        MyBase.New()

        'Save the name
        TableName = "NutritionPLU"

        If m_CollProgramInfo Is Nothing Then

            m_CollProgramInfo = New cCollection

            AddProg(cProgramItems.enumProgramOptions.ePlus, "NutritionPLU", "frmPlus", 0, True, False, True, _
                    True, True, True, True, False, "", True )

        End If

        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 18, True, "PLU")
            AddField("NutritionItem", cFieldInfo.enumdbFieldType.NumericField, 0, 18, False, "")
            AddField("Qty", cFieldInfo.enumdbFieldType.NumericField, 4, 12, False, "")
            AddField("ReferenceIntakePerc", cFieldInfo.enumdbFieldType.NumericField, 4, 12, False, "")

        End If

        If m_CollIndexes Is Nothing Then

            m_CollIndexes = New cCollection

            AddIndex(1, New String() {"PluNo"}, False)

        End If

    End Sub

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)

        If Not szKey Is Nothing AndAlso szKey.Length > 0 Then

            If Not m_Cache Is Nothing Then

                ' Converting to Long is what lets the key match. A string key never equals a
                ' Long key. Text that is not numeric throws here.
                Dim i As Long = szKey

                If m_Cache.Contains(i) Then

                    m_Cache.Remove(i)

                End If

            End If

        End If

    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("PluNo").ToString
        End Get
    End Property

    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        ' Empties the whole table before the fetch. The cache is then dropped so the next
        ' FindCache reloads it from the table.
        If Execute("Delete From " & TableName, True) Then
            ClearCache()
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub ClearCache()

        If Not m_Cache Is Nothing Then

            m_Cache.Clear()
            ' Setting the cache to Nothing, not just clearing it, is what makes FindCache
            ' rebuild it on its next call.
            m_Cache = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Only one record is held per PluNo. If a later row has the same PluNo, it overwrites the
    ''' earlier record in place.
    ''' </summary>
    Public Overrides Sub UpdateCache()

        Dim lPluNo As Long = LongValue("PluNo")

        If m_Cache Is Nothing Then m_Cache = New HashTable

        Dim CacheRec As cNutritionPLURec
        If Not m_Cache Is Nothing Then

            If m_Cache.ContainsKey(lPluNo) Then
                CacheRec = m_Cache(lPluNo)
            Else
                CacheRec = New cNutritionPLURec
                m_Cache.Add(lPluNo, CacheRec)
            End If

            CacheRec.InitFromDataBase(Me)

        End If

    End Sub

    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New HashTable
        Else

            m_Cache.Clear()
        End If

        If Open("Select * from " & TableName & " Order By PluNo", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While

        End If

        Close()

    End Sub

    ''' <summary>
    ''' Loads the whole table on first use. Returns Nothing when the PluNo is absent. The record
    ''' returned is the cached instance itself, so changes to it are seen by every caller.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Int64) As cNutritionPLU.cNutritionPLURec

        If m_Cache Is Nothing Then Cache()

        If m_Cache.ContainsKey(lOffset) Then
            FindCache = m_Cache(lOffset)
        Else
            FindCache = Nothing
        End If

    End Function


End Class
