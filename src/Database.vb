Public Class cMembershipSchemesAdjustments
    Inherits cRecordset

    ''' <summary>
    ''' These lists are Shared. The first constructor fills them, and later instances reuse them
    ''' without rebuilding.
    ''' </summary>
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

    Public Sub New()
        TableName = "MembershipSchemesAdjustments"
        RenvaDexTableName = "MembershipSchemesAdjustments"
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LineNum")
            AddField("AdjustMentNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "AdjustMentNo")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrIndex() As String = {"Offset"}
            AddIndex(1, arrIndex, False)
        End If
    End Sub

    ''' <summary>
    ''' Cache and UpdateCache do nothing here, so rows of this table are never held in memory.
    ''' </summary>
    Public Overrides Sub Cache()
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return LongValue("Offset").ToString & ":" & LongValue("LineNum").ToString
        End Get
    End Property

    Public Overrides Sub UpdateCache()
    End Sub

    Public Class cMembershipSchemesAdjustmentsRec
        Public m_lOffset As Long
        Public m_iLineNum As Integer
        Public m_lAdjustmentNo As Long
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lOffset = dbRec.LongValue("Offset")
            m_lAdjustmentNo = dbRec.LongValue("AdjustmentNo")
            ' LineNum is read as a Long and narrowed to Integer. A value outside the Integer
            ' range raises OverflowException.
            m_iLineNum = dbRec.LongValue("LineNum")
        End Sub
    End Class
End Class

Public Class cPLUVariants
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' This field is Shared by all instances. Cache on any instance rebuilds the lookup that
    ''' every other instance reads.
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
        TableName = "PLUVariants"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePlus, "PLUVariants", "frmPlus", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "")
            AddField("VariantPlu", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrIndex() As String = {"PluNo", "VariantPlu"}
            AddIndex(1, arrIndex, False)
        End If
    End Sub

    ''' <summary>
    ''' Splits a "PluNo:VariantPlu" key; for example, "1234:5678" gives 1234 and 5678. A key
    ''' without exactly one colon gives 0 and 0, which callers skip through their lPLU &gt; 0
    ''' check.
    ''' </summary>
    Private Sub GetKeyParts(ByVal szKey As String, ByRef lPLU As Long, ByRef lPluVariant As Long)
        Dim arrParts() As String = szKey.Split(":"c)
        If arrParts.Length = 2 Then
            lPLU = cUtilities.StringToLong(arrParts(0))
            lPluVariant = cUtilities.StringToLong(arrParts(1))
            Return
        End If
        lPLU = 0
        lPluVariant = 0
    End Sub

    ''' <summary>
    ''' Removes only this one variant from its parent's list. The parent entry stays even when
    ''' its list becomes empty, so GetPLUVariants can then return a record with no PLUs.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim lPLU As Long
        Dim lPluVariant As Long
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            GetKeyParts(szKey, lPLU, lPluVariant)
            If lPLU > 0 AndAlso m_Cache.Contains(lPLU.ToString) Then
                Dim oCacheRec As PluVarientCacheRec = DirectCast(m_Cache(lPLU.ToString), PluVarientCacheRec)
                oCacheRec.RemovePLU(lPluVariant)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the parent and all its variants at once. A PLU that is not cached is ignored.
    ''' </summary>
    Public Sub RemoveCacheForPLU(ByVal lPLuNo As Long)
        If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(lPLuNo.ToString) Then
            m_Cache.Remove(lPLuNo.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Does not load the table. Returns Nothing until Cache or UpdateCache has run, and for any
    ''' PLU with no variants. The record returned is the shared cached one, so changing its list
    ''' changes the cache.
    ''' </summary>
    Public Function GetPLUVariants(ByVal lPLuNo As Long) As PluVarientCacheRec
        Dim oCacheRec As PluVarientCacheRec = Nothing
        If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(lPLuNo.ToString) Then
            oCacheRec = DirectCast(m_Cache(lPLuNo.ToString), PluVarientCacheRec)
        End If
        Return oCacheRec
    End Function

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return StringValue("PluNo") & ":" & StringValue("VariantPlu")
        End Get
    End Property

    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
        End If
    End Sub

    Public Overrides Sub UpdateCache()
        Dim oCacheRec As PluVarientCacheRec
        Dim szKey As String = CacheKey
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        Dim lPLU As Long
        Dim lPluVariant As Long
        If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
            GetKeyParts(szKey, lPLU, lPluVariant)
            ' Only the parent PLU is checked here, so a VariantPlu of 0 is still added to its
            ' list. AddPLU ignores a variant already listed, so reading the same row again
            ' does not duplicate it.
            If lPLU > 0 Then
                If m_Cache.ContainsKey(lPLU.ToString) Then
                    oCacheRec = DirectCast(m_Cache(lPLU.ToString), PluVarientCacheRec)
                Else
                    oCacheRec = New PluVarientCacheRec
                    m_Cache.Add(lPLU.ToString, oCacheRec)
                End If
                oCacheRec.AddPLU(lPluVariant)
            End If
        End If
    End Sub

    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        ' Variants are appended in the order rows are read. Only PluNo is sorted, so the order
        ' within one PLU's list is whatever the database returns.
        If Open("Select * from " & TableName & " Order By PluNo", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub

    Public Class cPLUVariantsRec

        Public m_lID As Long
        Public m_lPluNo As Long
        Public m_lVariantPlu As Long
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Returns "" when no variant is set (zero or less). When the PLU cache has no such
        ''' entry, returns "Unknown Plu " followed by the number, e.g. "Unknown Plu 5678".
        ''' </summary>
        Public Function GetDescription() As String
            If m_lVariantPlu > 0 Then
                Dim dbPLU As New cPlu
                Dim recPLu = dbPLU.FindCache(m_lVariantPlu)
                If Not recPLu Is Nothing Then
                    Return recPLu.Description
                End If
                Return "Unknown Plu " & m_lVariantPlu
            End If

            Return ""
        End Function
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_lPluNo = dbRec.LongValue("PluNo")
            m_lVariantPlu = dbRec.LongValue("VariantPlu")

        End Sub

    End Class
    Public Class PluVarientCacheRec
        Public m_arrPlus As ArrayList

        Public Sub New()
            m_arrPlus = New ArrayList
        End Sub

        ''' <summary>
        ''' Returns the live list, not a copy. Its items are boxed Long values.
        ''' </summary>
        Public Function GetPLUS() As ArrayList
            Return m_arrPlus
        End Function

        Public Sub RemovePLU(ByVal lPluNo As Long)
            If m_arrPlus.Contains(lPluNo) Then
                m_arrPlus.Remove(lPluNo)
            End If
        End Sub

        Public Sub AddPLU(ByVal lPluNo As Long)
            If Not m_arrPlus.Contains(lPluNo) Then
                m_arrPlus.Add(lPluNo)
            End If
        End Sub
    End Class
End Class

Public Class cPLUAllergens
    Inherits cRecordset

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

    Public Sub New()
        TableName = "PLUAllergens"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePlus, "PluAllergens", "frmPlus", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 6, False, "")
            AddField("PLU", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "")
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("LinkedAllergen", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("ContainsAllergens", cFieldInfo.enumdbFieldType.VarCharField, 0, 512, False, "")
            AddField("IsAllergenPresent", cFieldInfo.enumdbFieldType.VarCharField, 0, 512, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrIndex() As String = {"PLU", "Offset"}
            AddIndex(1, arrIndex, False)
        End If
    End Sub

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing AndAlso m_Cache.Contains(szKey) Then
            m_Cache.Remove(szKey)
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return StringValue("PLU")
        End Get
    End Property

    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
            ' Setting the table to Nothing makes the next FindCache reload from the database.
            ' The other classes here only empty their tables in ClearCache.
            m_Cache = Nothing
        End If
    End Sub

    Public Overrides Sub UpdateCache()
        Dim oHead As cPluDietReqHead
        Dim lPlu As Long = LongValue("PLU")
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If m_Cache IsNot Nothing Then
            ' Keys are boxed Long PLU numbers. Hashtable compares keys with Equals, so only a
            ' Long of the same value finds an entry. An Integer or a string of that number is
            ' a different key.
            If m_Cache.ContainsKey(lPlu) Then
                oHead = DirectCast(m_Cache(lPlu), cPluDietReqHead)
            Else
                oHead = New cPluDietReqHead
                m_Cache.Add(lPlu, oHead)
            End If
            ' All rows for one PLU go into the same head. A row whose offset is already held
            ' refreshes that record instead of adding a second one.
            oHead.InitFromDatabase(Me)
        End If
    End Sub

    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * from " & TableName & " Order By PLU", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Loads the whole table only on first use, or after ClearCache. The argument is matched
    ''' against the PLU keys that UpdateCache stores. Returns Nothing when that PLU has no
    ''' allergen rows.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cPluDietReqHead
        If m_Cache Is Nothing Then
            Cache()
        End If
        Dim oHead As cPluDietReqHead
        If m_Cache.ContainsKey(lOffset) Then
            oHead = DirectCast(m_Cache(lOffset), cPluDietReqHead)
        Else
            oHead = Nothing
        End If
        Return oHead
    End Function

    Public Class cPluDietReqHead
        Implements IPluDietReq
        Public m_lPluNo As Long
        ''' <summary>
        ''' Allergen rows are keyed by Offset as a boxed Long. SortedList orders keys through
        ''' IComparable, and comparing a boxed Long with another type throws ArgumentException,
        ''' so every key added must be a Long.
        ''' </summary>
        Public m_arrRecs As SortedList
        Public Sub New()
            m_arrRecs = New SortedList
        End Sub

        ''' <summary>
        ''' Returns one message per unmet wish and never returns Nothing. The list is empty when
        ''' this PLU has no allergen rows, when the customer data gives no requirements, or when
        ''' every wish is met. A wish with rule eNone, or whose offset has no dietary
        ''' requirements record, is skipped.
        ''' </summary>
        Public Function CheckRequirements(ByVal szCustomerDietData As String) As ArrayList Implements IPluDietReq.CheckRequirements
            Dim arrErrors As New ArrayList
            If m_arrRecs.Count > 0 Then
                Dim oCustomer As New cCustomerInfo
                Dim oDietReqs As New cDietaryRequirements

                oCustomer.InitDietRec(szCustomerDietData)

                If Not oCustomer.m_arrDietReq Is Nothing AndAlso oCustomer.m_arrDietReq.Length > 0 Then
                    For Each oCustDietRecs As cCustomerInfo.cDietRequirementsRec In oCustomer.m_arrDietReq
                        If Not oCustDietRecs Is Nothing Then
                            Dim oDietReq As cDietaryRequirementsRec = oDietReqs.FindCache(oCustDietRecs.m_lOffset)
                            If Not oDietReq Is Nothing Then
                                Dim oPluDietReq As cPLUAllergensRec = Nothing
                                If m_arrRecs.ContainsKey(oCustDietRecs.m_lOffset) Then
                                    oPluDietReq = m_arrRecs.Item(oCustDietRecs.m_lOffset)
                                End If

                                If oCustDietRecs.m_eRule <> cCustomerInfo.cDietRequirementsRec.eDietRule.eUnknown Then
                                    Select Case oCustDietRecs.m_eRule
                                        Case cCustomerInfo.cDietRequirementsRec.eDietRule.eWant
                                            ' For eWant, any row at the offset counts as
                                            ' containing it. The row's ContainsAllergens and
                                            ' IsAllergenPresent text is not read here, unlike in
                                            ' HasAllergen.
                                            If oPluDietReq Is Nothing Then
                                                arrErrors.Add("Does Not Contain: " & oDietReq.Description)
                                            End If
                                        Case cCustomerInfo.cDietRequirementsRec.eDietRule.eDoNotWant
                                            ' For eDoNotWant, a row at the offset produces the
                                            ' message even when its text makes IsAllergenPresent
                                            ' False.
                                            If Not oPluDietReq Is Nothing Then
                                                arrErrors.Add("Does Contain: " & oDietReq.Description)
                                            End If
                                    End Select
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return arrErrors
        End Function

        ''' <summary>
        ''' Affects only this in-memory head. The table row is left as it is.
        ''' </summary>
        Public Sub RemoveOffset(ByVal lOffset As Long)
            If m_arrRecs.ContainsKey(lOffset) Then
                m_arrRecs.Remove(lOffset)

            End If


        End Sub
        ''' <summary>
        ''' False when this PLU has no row at the offset.
        ''' </summary>
        Public Function HasAllergen(ByVal lOffset As Long) As Boolean Implements IPluDietReq.HasAllergen
            If m_arrRecs.ContainsKey(lOffset) Then
                Return DirectCast(m_arrRecs.Item(lOffset), cPLUAllergensRec).IsAllergenPresent
            End If
            Return False
        End Function
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            Dim lOffset As Long = dbRec.LongValue("Offset")
            Dim oRec As cPLUAllergensRec
            If m_arrRecs.ContainsKey(lOffset) Then
                oRec = m_arrRecs.Item(lOffset)
            Else
                oRec = New cPLUAllergensRec
                m_arrRecs.Add(lOffset, oRec)
            End If

            oRec.InitFromDatabase(dbRec)
        End Sub

        Public Class cPLUAllergensRec
            Public m_lPlu As Long
            Public m_lOffset As Long
            Public m_lLinkedAllergen As Long
            Public m_lID As Long
            Public m_szContainsAllergens As String = ""
            Public m_szIsAllergenPresent As String = ""

            ''' <summary>
            ''' True only when both texts are "yes" or "may contain", in any letter case. For
            ''' example, ContainsAllergens "No" with IsAllergenPresent "Yes" gives False. Any
            ''' other wording, such as "y", also gives False.
            ''' </summary>
            Public ReadOnly Property IsAllergenPresent() As Boolean
                Get
                    If ContainsAllergens AndAlso Not String.IsNullOrEmpty(m_szIsAllergenPresent) Then
                        Select Case m_szIsAllergenPresent.ToLower
                            Case "yes"
                                Return True
                            Case "may contain"
                                Return True
                        End Select
                    End If
                    Return False
                End Get
            End Property
            Public ReadOnly Property ContainsAllergens() As Boolean
                Get
                    If Not String.IsNullOrEmpty(m_szContainsAllergens) Then
                        Select Case m_szContainsAllergens.ToLower
                            Case "yes"
                                Return True
                            Case "may contain"
                                Return True
                        End Select

                    End If
                    Return False
                End Get
            End Property

            Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
                m_lID = dbRec.LongValue("ID")
                m_lPlu = dbRec.LongValue("Plu")
                m_lOffset = dbRec.LongValue("Offset")
                m_lLinkedAllergen = dbRec.LongValue("LinkedAllergen")
                m_szContainsAllergens = dbRec.StringValue("ContainsAllergens")
                m_szIsAllergenPresent = dbRec.StringValue("IsAllergenPresent")
            End Sub
        End Class
    End Class
End Class

Public Class cPLUDietarySuitability
    Inherits cRecordset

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

    Public Sub New()
        TableName = "PLUDietarySuitability"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.ePlus, "PLUDietarySuitability", "frmPlus", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 6, False, "")
            AddField("PLU", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "")
            AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")
            AddField("ContainsDietarySuitability", cFieldInfo.enumdbFieldType.VarCharField, 0, 512, False, "")
            AddField("IsDietarySuitabilityPresent", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrIndex() As String = {"PLU", "Offset"}
            AddIndex(1, arrIndex, False)
        End If
    End Sub

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing AndAlso m_Cache.Contains(szKey) Then
            m_Cache.Remove(szKey)
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            ' There is one cache entry per PLU and Offset pair. For example, PLU 1234 with
            ' Offset 2 gives "1234:2". RemoveCacheRec expects a key in this same form.
            Return StringValue("PLU") & ":" & StringValue("Offset")
        End Get
    End Property

    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            ' The table is emptied but kept, so FindRecords does not reload. It returns
            ' Nothing until Cache runs again.
            m_Cache.Clear()
        End If
    End Sub

    Public Overrides Sub UpdateCache()
        Dim oRec As cPLUDietarySuitabilityRec
        Dim szKey As String = CacheKey
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        End If
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            ' A re-read row refreshes the existing record in place. Records already returned
            ' by FindRecords therefore show the new values.
            If m_Cache.ContainsKey(szKey) Then
                oRec = DirectCast(m_Cache(szKey), cPLUDietarySuitabilityRec)
                oRec.InitFromDatabase(Me)
            Else
                oRec = New cPLUDietarySuitabilityRec
                oRec.InitFromDatabase(Me)
                m_Cache.Add(szKey, oRec)
            End If
        End If
    End Sub

    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * from " & TableName & " Order By Plu,Offset", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Scans every cached row, so the cost grows with the whole table rather than with one PLU.
    ''' Returns Nothing, not an empty list, when lPluNo is zero or less or when nothing matches.
    ''' Result order follows the Hashtable, not Offset.
    ''' </summary>
    Public Function FindRecords(ByVal lPluNo As Long) As ArrayList
        If m_Cache Is Nothing Then
            Cache()
        End If
        Dim arrRecords As ArrayList = Nothing
        If lPluNo > 0 AndAlso m_Cache IsNot Nothing Then
            ' An exception during the scan is swallowed, and the rows gathered before it are
            ' returned.
            Try
                Dim oRec As cPLUDietarySuitabilityRec
                For Each oEntry As DictionaryEntry In m_Cache
                    oRec = DirectCast(oEntry.Value, cPLUDietarySuitabilityRec)
                    If oRec IsNot Nothing AndAlso oRec.m_lPlu = lPluNo Then
                        If arrRecords Is Nothing Then
                            arrRecords = New ArrayList
                        End If
                        arrRecords.Add(oRec)
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
        Return arrRecords
    End Function

    Public Class cPLUDietarySuitabilityRec
        Public m_lPlu As Long
        Public m_lOffset As Long
        Public m_lID As Long
        Public m_szContainsDietarySuitability As String = ""
        Public m_bIsDietarySuitabilityPresent As Boolean
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_lPlu = dbRec.LongValue("Plu")
            m_lOffset = dbRec.LongValue("Offset")
            m_szContainsDietarySuitability = dbRec.StringValue("ContainsDietarySuitability")
            m_bIsDietarySuitabilityPresent = dbRec.BoolValue("IsDietarySuitabilityPresent")
        End Sub
    End Class

End Class
Public Class cEFTTransactionsComplete

    Inherits cRecordset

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

    Public Sub New()
        TableName = "EFTTransactionsComplete"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, "")
            AddField("HeaderID", cFieldInfo.enumdbFieldType.BIGINT, 0, 6, False, "")
            AddField("TransactionValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("ProcessedOnPOS", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrIndex() As String = {"HeaderID"}
            AddIndex(1, arrIndex, False)
        End If
    End Sub

    ''' <summary>
    ''' Stores the final value for the card payment whose header has EFTReference szEFTRef.
    ''' Returns False when no header matches, when the open fails, or when the write fails. Only
    ''' the first matching header, and the first complete row for it, are used.
    ''' </summary>
    Public Function AddFinal(ByVal szEFTRef As String, ByVal dFinalValue As Decimal) As Boolean
        Dim bOK As Boolean = False
        Dim oEFTHead As New cEFTTransactionsHead
        Dim lHeaderID As Long = 0
        ' Single quotes are doubled so the reference stays inside the SQL string literal; for
        ' example, AB'C becomes AB''C.
        If oEFTHead.Open("Select * From EFTTransactionsHead Where EFTReference='" & Replace(szEFTRef, "'", "''") & "'", False) AndAlso Not oEFTHead.EOF Then
            lHeaderID = oEFTHead.LongValue("ID")
        End If
        oEFTHead.Close()
        If lHeaderID > 0 Then
            If Open("Select * FROM EFTTransactionsComplete Where HeaderID=" & lHeaderID, False) Then
                ' An existing row keeps its ProcessedOnPOS flag, and only a new row starts as
                ' False. Changing the value of a row already processed therefore leaves it
                ' marked as processed.
                If Not EOF Then
                    Edit()
                Else
                    AddNew()
                    Fields("HeaderID") = lHeaderID
                    Fields("ProcessedOnPOS") = False
                End If
                Fields("TransactionValue") = dFinalValue
                bOK = Update()
            End If
            Close()
        End If
        Return bOK
    End Function

    Public Overrides Sub UpdateCache()
    End Sub

    Public Class cEFTTransactionsCompleteRec
        Public m_lID As Long
        Public m_lHeaderID As Long
        Public m_dTransactionValue As Decimal
        Public m_bProcessedOnPOS As Boolean


        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_lHeaderID = dbRec.LongValue("HeaderID")
            m_dTransactionValue = dbRec.DecimalValue("TransactionValue")
            m_bProcessedOnPOS = dbRec.BoolValue("ProcessedOnPOS")
        End Sub
        ''' <summary>
        ''' Returns False only when the open or the update fails. A row that is already marked,
        ''' or an ID with no row, returns True without writing. m_lID must be set by
        ''' InitFromDatabase first; otherwise the query looks for ID 0.
        ''' </summary>
        Public Function MarkAsProcessed() As Boolean
            Dim bOK As Boolean = True
            Dim oEFTFinal As New cEFTTransactionsComplete
            If oEFTFinal.Open("Select * From EFTTransactionsComplete Where ID=" & m_lID, False) Then
                If Not oEFTFinal.EOF Then
                    ' The write is skipped when the flag is already set, so a marked row is
                    ' never updated again.
                    If Not oEFTFinal.BoolValue("ProcessedOnPOS") Then
                        oEFTFinal.Edit()
                        oEFTFinal.Fields("ProcessedOnPOS") = True
                        If Not oEFTFinal.Update() Then
                            bOK = False
                        End If
                    Else
                        bOK = True
                    End If
                End If
            Else
                bOK = False
            End If
            oEFTFinal.Close()
            Return bOK
        End Function
    End Class
End Class
