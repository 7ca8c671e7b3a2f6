''' <summary>
''' Stores a group GUID and button number per PLU in the PluOptions table. SaveTree rewrites a PLU's
''' rows from the checked items of a three-level tree. The cache maps PLU number to a nested
''' hashtable of cPluOptionsRec keyed by GroupGUID. It is filled by Cache and UpdateCache and read
''' by FindCache. Metadata collections are shared and built by the first constructor.
''' </summary>
Public Class cPluOptions
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Sub New()
        MyBase.New()

        Me.TableName = "PluOptions"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            Me.AddProg(cProgramItems.enumProgramOptions.ePlus, "Plu Options", "frmPlus", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, String.Empty)
            Me.AddField("GroupGUID", cFieldInfo.enumdbFieldType.VarCharField, 0, 34, False, String.Empty)
            Me.AddField("ButtonNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrFields(0) As String

            arrFields(0) = "PluNo"
            Me.AddIndex(1, arrFields, False)
        End If
    End Sub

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
    ''' Maps PLU number to a Hashtable of GroupGUID to cPluOptionsRec. It stays Nothing until first
    ''' loaded.
    ''' </summary>
    Private Shared m_Cache As System.Collections.Hashtable = Nothing

    ''' <summary>
    ''' All existing rows for the PLU are deleted first, so unchecked items end up with no row. If
    ''' the delete fails, nothing else is written.
    ''' </summary>
    Public Sub SaveTree(ByVal objTree As CustomControl.TriStateTreeViewEx, ByVal lPluNo As Long)
        ' Delete all records for this Plu then read the ticked items back in
        If Me.Execute("DELETE FROM " & Me.TableName & " Where PluNo=" & lPluNo, True) Then
            ' This removes only the PLU's entry. FindCache reloads only when the whole cache is
            ' Nothing, so it returns Nothing for this PLU until UpdateCache or Cache refills it.
            Me.RemoveCacheRec(lPluNo) ' Force cache to be re-read next time
            ' Only third-level nodes (category, group, item) are read, and each item's Tag must
            ' hold a cCondimentOptionsDetailRec.
            For Each objCat As System.Windows.Forms.TreeNode In objTree.Nodes
                For Each objGroup As System.Windows.Forms.TreeNode In objCat.Nodes
                    For Each objItem As System.Windows.Forms.TreeNode In objGroup.Nodes
                        Dim eState As CustomControl.CheckBoxState = objTree.GetTreeNodeState(objItem)
                        Dim objInfo As cCondimentOptionsDetail.cCondimentOptionsDetailRec = objItem.Tag
                        If eState = CustomControl.CheckBoxState.Checked Then
                            ' Rows are looked up by PLU and group, with quotes in the GUID doubled
                            ' for SQL. After the delete, a row is found only if an earlier checked
                            ' item in the same group wrote it. So checked items with buttons 2 and
                            ' 5 in one group leave one row with ButtonNo 5.
                            If Me.Open("Select * From " & Me.TableName & " Where PluNo=" & lPluNo & " AND GroupGUID='" & Replace(objInfo.m_szGroupGUID, "'", "''") & "'", False) Then
                                If Me.EOF Then
                                    Me.AddNew()
                                    Me.Fields("PluNo") = lPluNo
                                    Me.Fields("GroupGUID") = objInfo.m_szGroupGUID
                                Else
                                    Me.Edit()
                                End If

                                Me.Fields("ButtonNo") = objInfo.m_lButtonNo
                                Me.Update()
                            End If
                            Me.Close()
                        End If
                    Next
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Holds one cached PluOptions row, filled by InitFromDatabase from the current recordset row.
    ''' </summary>
    Public Class cPluOptionsRec
        Public m_lPluNo As Long
        Public m_szGroupGUID As String = String.Empty
        Public m_lButtonNo As Long
        Public m_szExistingLineItemGUID As String = String.Empty

        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lPluNo = dbRec.LongValue("PluNo")
            m_szGroupGUID = dbRec.StringValue("GroupGUID")
            m_lButtonNo = dbRec.LongValue("ButtonNo")
        End Sub

    End Class

    ''' <summary>
    ''' Removes every group for one PLU. The key text must be numeric, and empty or Nothing keys are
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

    ''' <summary>
    ''' Returns the Long PLU number as text, which RemoveCacheRec converts back.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.LongValue("PluNo")
        End Get
    End Property

    ''' <summary>
    ''' A second row with the same PLU and GroupGUID refreshes the existing record rather than
    ''' adding one.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cPluOptionsRec
        Dim lPluNo As Long = CType(Me.LongValue("PluNo"), Long)
        Dim szGroupGUID As String = Me.StringValue("GroupGUID")
        Dim arrGroups As System.Collections.Hashtable

        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        End If

        If m_Cache IsNot Nothing Then
            ' Each PLU holds its group rows by GroupGUID, one record per group.
            If m_Cache.ContainsKey(lPluNo) Then
                arrGroups = m_Cache(lPluNo)
            Else
                arrGroups = New System.Collections.Hashtable
                m_Cache.Add(lPluNo, arrGroups)
            End If
            If arrGroups.ContainsKey(szGroupGUID) Then
                objRec = arrGroups(szGroupGUID)
            Else
                objRec = New cPluOptionsRec
                arrGroups.Add(szGroupGUID, objRec)
            End If

            objRec.InitFromDatabase(Me)

        End If
    End Sub

    ''' <summary>
    ''' When Open fails, the cache stays empty but not Nothing, so FindCache won't retry.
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

    ''' <summary>
    ''' The arguments are matched against the PluNo and GroupGUID keys. Nothing is returned for a
    ''' PLU without options in that group.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long, ByVal szGroupGUID As String) As cPluOptionsRec
        If m_Cache Is Nothing Then
            Me.Cache()
        End If

        ' The inner table is reached late-bound through the outer Hashtable value. Both keys must
        ' be present, or Nothing is returned.
        If m_Cache.ContainsKey(lOffset) AndAlso m_Cache(lOffset).ContainsKey(szGroupGUID) Then
            Return m_Cache(lOffset)(szGroupGUID)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Class to store a list of affected condiment items.
    ''' </summary>
    Public Class cPluOptionsChargeItems
        Public m_lPluNo As Long
        Public m_dValue As Double
        Public m_szText As String
        Public m_iPos As Integer
        Public m_bIsNo As Boolean
        Public m_lButtonNo As Long
        Public m_iModifier As Integer
        Public m_objPluRec As cPluRec
        Public m_szPrefix As String
        Public m_szGroupGUID As String

        ''' <summary>
        ''' Identifies an entry by group and button: group "G1" with button 4 gives "G1:4", and a
        ''' Nothing GUID gives ":4".
        ''' </summary>
        Public ReadOnly Property Key() As String
            Get
                Return m_szGroupGUID & ":" & m_lButtonNo.ToString
            End Get
        End Property
    End Class

End Class
