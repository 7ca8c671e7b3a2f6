''' <summary>
''' Maps each PLU number to the dietary requirement offsets recorded for it in the PLUDietReq table,
''' and checks a customer's dietary data against them. Rows are read into a shared hashtable keyed
''' by PLU number. Each entry is a cPluDietReqHead whose sorted list holds one cPLUDietDetRec per
''' offset. Cache loads every row through UpdateCache, and FindCache loads on first use. ClearCache
''' and RenvaDexGetDataPreFetch drop the whole cache, RemoveCacheRec drops one PLU and
''' DeleteCacheRec drops one offset.
''' </summary>
Public Class cPLUDietReq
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

    ''' <summary>
    ''' Maps PLU number (Long) to cPluDietReqHead and is shared across instances. Nothing means not
    ''' loaded, which makes FindCache run a full Cache.
    ''' </summary>
    Private Shared m_Cache As System.Collections.Hashtable = Nothing

    ''' <summary>
    ''' Removes only the current row's DietRecOffset from its PLU's head. The head stays cached even
    ''' when its list becomes empty, and nothing happens if the PLU isn't cached.
    ''' </summary>
    Public Overrides Sub DeleteCacheRec()
        Dim lPluNo As Long = CType(Me.LongValue("PluNo"), Long)
        If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(lPluNo) = True Then
            Dim objRec As cPluDietReqHead = m_Cache(lPluNo)
            If objRec IsNot Nothing Then
                objRec.RemoveOffset(Me.LongValue("DietRecOffset"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each instance sets its table name, but only the first one to run fills the shared program,
    ''' field and index collections. Later instances find them non-Nothing and skip.
    ''' </summary>
    Sub New()
        MyBase.New()

        Me.TableName = "PLUDietReq"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            Me.AddProg(cProgramItems.enumProgramOptions.ePlus, "PLUDietReq", "frmPlus", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "PLU")
            Me.AddField("DietRecOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Offset")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrFields(0) As String

            arrFields(0) = "PluNo"
            Me.AddIndex(1, arrFields, False)
        End If
    End Sub

    ''' <summary>
    ''' Drops the whole head for one PLU. The CacheKey text is converted to Long to match the
    ''' hashtable keys, so non-numeric text raises InvalidCastException. An empty or Nothing key is
    ''' ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
            If m_Cache IsNot Nothing Then
                Dim key As Long = CType(szKey, Long)
                If m_Cache.Contains(key) Then
                    m_Cache.Remove(key)
                End If
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Dim lPluNo As Long = CType(Me.LongValue("PluNo"), Long)
            Return lPluNo.ToString
        End Get
    End Property

    ''' <summary>
    ''' Deletes every row in the table, then discards the cache. If the delete fails it returns
    ''' False and leaves the cache as it was.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        Dim bResult As Boolean

        If Me.Execute("Delete From " & Me.TableName(), True) Then
            ClearCache()
            bResult = True
        Else
            bResult = False
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Setting the field to Nothing, not just emptying it, makes the next FindCache reload from the
    ''' table.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Folds the current row into the cache: rows (PLU 100, offset 3) and (100, 7) give one head
    ''' holding keys 3 and 7. Reading the same pair again refreshes the existing detail.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cPluDietReqHead
        Dim lPluNo As Long = CType(Me.LongValue("PluNo"), Long)

        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lPluNo) Then
                objRec = m_Cache(lPluNo)
            Else
                objRec = New cPluDietReqHead
                m_Cache.Add(lPluNo, objRec)
            End If

            objRec.InitFromDatabase(Me)

        End If
    End Sub

    ''' <summary>
    ''' Close runs even when Open fails. The cache then stays empty but not Nothing, so FindCache
    ''' won't retry the load.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If

        If Me.Open("Select * from " & Me.TableName & " Order By PluNo", True) Then
            Do Until EOF()
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    Public Function FindCache(ByVal lOffset As Long) As cPluDietReqHead
        If m_Cache Is Nothing Then
            Me.Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache(lOffset)
        Else
            Return Nothing
        End If
    End Function

    Public Class cPluDietReqHead
        Implements IPluDietReq

        Public m_lPluNo As Long
        ''' <summary>
        ''' Maps offset (Long) to cPLUDietDetRec, sorted by offset. Only key membership is tested by
        ''' HasAllergen and CheckRequirements.
        ''' </summary>
        Public m_arrRecs As System.Collections.SortedList

        Public Sub New()
            m_arrRecs = New System.Collections.SortedList
        End Sub

        Public Class cPLUDietDetRec

            Public m_lDietReqOffset As Long

            Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
                m_lDietReqOffset = dbRec.LongValue("DietRecOffset")
            End Sub

        End Class

        Public Sub RemoveOffset(ByVal lOffset As Long)
            If m_arrRecs.ContainsKey(lOffset) Then
                m_arrRecs.Remove(lOffset)
            End If
        End Sub

        Public Function HasAllergen(ByVal lOffset As Long) As Boolean Implements IPluDietReq.HasAllergen
            If m_arrRecs.ContainsKey(lOffset) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            Dim lOffset As Long = dbRec.LongValue("DietRecOffset")
            Dim objDet As cPLUDietDetRec

            If m_arrRecs.ContainsKey(lOffset) Then
                objDet = m_arrRecs(lOffset)
            Else
                objDet = New cPLUDietDetRec
                m_arrRecs.Add(lOffset, objDet)
            End If

            objDet.InitFromDatabase(dbRec)

        End Sub

        ''' <summary>
        ''' Builds one message per unmet customer rule. Example: the PLU holds offsets 3 and 7, and
        ''' the customer wants 5 and does not want 7. The list gets "Does Not Contain: " with the
        ''' description of 5, and "Does Contain: " with that of 7.
        ''' </summary>
        Public Function CheckRequirements(ByVal szCustomerDietData As String) As System.Collections.ArrayList Implements IPluDietReq.CheckRequirements
            Dim arrMsg As New System.Collections.ArrayList

            ' A PLU with no dietary rows returns an empty list, even for rules that want
            ' something.
            If m_arrRecs.Count > 0 Then
                Dim objCustomer As New cCustomerInfo
                Dim objDietReq As New cDietaryRequirements

                objCustomer.InitDietRec(szCustomerDietData)

                If objCustomer.m_arrDietReq IsNot Nothing AndAlso objCustomer.m_arrDietReq.Length > 0 Then
                    Dim objRec As cDietaryRequirementsRec

                    For Each objCustRec As cCustomerInfo.cDietRequirementsRec In objCustomer.m_arrDietReq
                        If objCustRec IsNot Nothing Then
                            ' Requirements whose offset isn't in the cDietaryRequirements cache
                            ' are skipped, since their description is needed for the message.
                            objRec = objDietReq.FindCache(objCustRec.m_lOffset)
                            If objRec IsNot Nothing Then
                                Dim objCheck As cPLUDietDetRec = Nothing
                                If m_arrRecs.ContainsKey(objCustRec.m_lOffset) Then
                                    objCheck = m_arrRecs(objCustRec.m_lOffset)
                                End If

                                Select Case objCustRec.m_eRule
                                    Case cCustomerInfo.cDietRequirementsRec.eDietRule.eWant
                                        If objCheck Is Nothing Then
                                            arrMsg.Add("Does Not Contain: " & objRec.Description)
                                        End If

                                    Case cCustomerInfo.cDietRequirementsRec.eDietRule.eDoNotWant
                                        If objCheck IsNot Nothing Then
                                            arrMsg.Add("Does Contain: " & objRec.Description)
                                        End If
                                End Select
                            End If
                        End If
                    Next
                End If
            End If

            Return arrMsg
        End Function

    End Class

End Class
