Public Class cAdjustMentGroupsDetailCacheRec
    ''' <summary>
    ''' Result of one item check. m_bOK is True only when no exclusion matched and m_eInGroup was
    ''' set.
    ''' </summary>
    Class cBasketStatus
        Public m_eInGroup As cAdjustMentGroupsDetailRec.enumLinkType = cAdjustMentGroupsDetailRec.enumLinkType.eLinkNONE
        Public m_bExclude As Boolean = False
        Public m_bOK As Boolean = False
        Sub New()
        End Sub
    End Class
    Private m_iBasketNo As Integer
    Private m_arrItems As Hashtable = New Hashtable
    ''' <summary>
    ''' Keyed only on link type and offset, so of two lines differing only in ModifierNo the one
    ''' added last replaces the other. Example: link type 3 (PLU) with offset 1234 gives "3,1234".
    ''' </summary>
    Public Sub AddDet(ByVal objRec As cAdjustMentGroupsDetailRec)
        Dim szKey As String
        szKey = "" & CInt(objRec.LinkType) & "," & objRec.Offset

        ' Hashtable.Add throws on an existing key, so the old entry is removed first.
        If m_arrItems.ContainsKey(szKey) Then m_arrItems.Remove(szKey)
        m_arrItems.Add(szKey, objRec)
    End Sub
    Public Sub RemoveDet(ByVal eType As cAdjustMentGroupsDetailRec.enumLinkType, ByVal lOffset As Long)
        Dim szKey As String
        szKey = "" & CInt(eType) & "," & lOffset
        If m_arrItems.ContainsKey(szKey) Then m_arrItems.Remove(szKey)
    End Sub
    Public ReadOnly Property BasketNo() As Integer
        Get
            Return m_iBasketNo
        End Get
    End Property

    Sub New(ByVal iBasketNo As Integer)
        m_iBasketNo = iBasketNo

    End Sub
    ''' <summary>
    ''' Looks up the line for this exact link type and offset, falling back to the line with offset
    ''' 0, which acts as a catch-all for that link type. Example: PLU 1234 with no "3,1234" line
    ''' still matches a "3,0" line.
    ''' </summary>
    Private Function GetGroupItem(ByVal eType As cAdjustMentGroupsDetailRec.enumLinkType, ByVal lOffset As Long) As cAdjustMentGroupsDetailRec
        Dim objRec As cAdjustMentGroupsDetailRec
        Dim szKey As String
        szKey = "" & CInt(eType) & "," & lOffset
        If m_arrItems.Contains(szKey) Then
            objRec = m_arrItems(szKey)
        Else
            szKey = "" & CInt(eType) & "," & 0
            If m_arrItems.Contains(szKey) Then
                objRec = m_arrItems(szKey)
            Else
                objRec = Nothing
            End If
        End If
        Return objRec
    End Function

    ''' <summary>
    ''' Checks PLU, then sales group, then major group. An exclusion at any level stops the checks
    ''' and leaves m_bOK False, so a sales group exclusion overrides a PLU inclusion. Each later
    ''' inclusion overwrites m_eInGroup, so it ends on the broadest level matched.
    ''' </summary>
    Public Function BelongsToBasket(ByVal lPluNo As Long, ByVal lSalesGroup As Long, ByVal lMajorGroup As Long, ByVal iModifierNo As Integer) As cBasketStatus
        'Check each eType and offset
        Dim objRec As cAdjustMentGroupsDetailRec
        Dim objReturnData As New cBasketStatus

        'Check plu
        If objReturnData.m_bExclude = False Then
            ' A line whose modifier does not match counts as no line, and the offset 0 fallback is
            ' not tried in that case.
            objRec = GetGroupItem(cAdjustMentGroupsDetailRec.enumLinkType.eLinkPLU, lPluNo)
            If objRec IsNot Nothing AndAlso objRec.ModifierOK(iModifierNo) = True Then
                If objRec.Exclusion = True Then
                    objReturnData.m_bExclude = True
                Else
                    objReturnData.m_eInGroup = cAdjustMentGroupsDetailRec.enumLinkType.eLinkPLU
                End If

            End If
        End If

        'Check Sales
        If objReturnData.m_bExclude = False Then
            objRec = GetGroupItem(cAdjustMentGroupsDetailRec.enumLinkType.eLinkSalesGrp, lSalesGroup)
            If objRec IsNot Nothing AndAlso objRec.ModifierOK(iModifierNo) = True Then
                If objRec.Exclusion = True Then
                    objReturnData.m_bExclude = True
                Else
                    objReturnData.m_eInGroup = cAdjustMentGroupsDetailRec.enumLinkType.eLinkSalesGrp
                End If
            End If
        End If

        If objReturnData.m_bExclude = False Then
            objRec = GetGroupItem(cAdjustMentGroupsDetailRec.enumLinkType.eLinkMajor, lMajorGroup)
            If objRec IsNot Nothing AndAlso objRec.ModifierOK(iModifierNo) = True Then
                If objRec.Exclusion = True Then
                    objReturnData.m_bExclude = True
                Else
                    objReturnData.m_eInGroup = cAdjustMentGroupsDetailRec.enumLinkType.eLinkMajor
                End If
            End If
        End If
        If objReturnData.m_bExclude = False Then
            If objReturnData.m_eInGroup <> cAdjustMentGroupsDetailRec.enumLinkType.eLinkNONE Then objReturnData.m_bOK = True
        End If
        Return objReturnData
    End Function
End Class
Public Class cAdjustMentGroupsDetailRec
    Public Enum enumLinkType
        eLinkNONE
        eLinkMajor
        eLinkSalesGrp
        eLinkPLU
    End Enum
    Private m_iAdjustmentGroupNo As Integer
    Private m_iLineNum As Integer
    Private m_eLinkType As enumLinkType
    Private m_lOffset As Long
    Private m_bExclusion As Boolean
    Private m_iModifierNo As Integer
    ''' <summary>
    ''' An item sold without a modifier (0 or less) matches every line, and a line with no modifier
    ''' matches every item. Otherwise the two numbers must be equal.
    ''' </summary>
    Public Function ModifierOK(ByVal iMod As Integer) As Boolean
        If iMod > 0 Then
            'Modifier
            If m_iModifierNo > 0 Then
                If m_iModifierNo = iMod Then
                    Return True
                Else
                    Return False
                End If
            Else
                'Item not modified dependant
                Return True
            End If
        Else
            Return True
        End If

    End Function
    Public Property Exclusion() As Boolean
        Get
            Return m_bExclusion
        End Get
        Set(ByVal value As Boolean)
            m_bExclusion = value
        End Set
    End Property
    Public Property ModifierNo() As Integer
        Get
            Return m_iModifierNo
        End Get
        Set(ByVal value As Integer)
            m_iModifierNo = value
        End Set
    End Property

    Public Property LineNum() As Integer
        Get
            Return m_iLineNum
        End Get
        Set(ByVal value As Integer)
            m_iLineNum = value
        End Set
    End Property
    Public Property Offset() As Long
        Get
            Return m_lOffset
        End Get
        Set(ByVal value As Long)
            m_lOffset = value
        End Set
    End Property

    Public Property LinkType() As enumLinkType
        Get
            Return m_eLinkType
        End Get
        Set(ByVal value As enumLinkType)
            m_eLinkType = value
        End Set
    End Property
    Public Property AdjustmentGroupNo() As Integer
        Get
            Return m_iAdjustmentGroupNo
        End Get
        Set(ByVal value As Integer)
            m_iAdjustmentGroupNo = value
        End Set
    End Property

    ''' <summary>
    ''' LinkType is stored as the enum's integer value: 0 none, 1 major, 2 sales group, 3 PLU.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_iAdjustmentGroupNo = dbRec.IntValue("AdjustMentNo")
        m_iLineNum = dbRec.IntValue("LineNum")
        m_eLinkType = dbRec.IntValue("LinkType")
        m_lOffset = dbRec.LongValue("LinkOffset")
        m_bExclusion = dbRec.BoolValue("IsExclusion")
        m_iModifierNo = dbRec.IntValue("ModifierNo")
    End Sub
    Public Sub InitFromSqlCeResultSet(ByVal iAdjustMentGroupNo As Integer, ByRef objRec As cRecordset)
        m_iAdjustmentGroupNo = iAdjustMentGroupNo
        m_iLineNum = CInt(objRec.OpenResultSetItemDecimal(2))
        m_eLinkType = CInt(objRec.OpenResultSetItemDecimal(3))
        m_lOffset = CLng(objRec.OpenResultSetItemDecimal(4))
        m_bExclusion = objRec.OpenResultSetItemBool(5)
        m_iModifierNo = CInt(objRec.OpenResultSetItemDecimal(6))
    End Sub
End Class
Public Class cAdjustMentGroupsDetail
    Inherits cRecordset
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared, so every instance reads and updates one cache. Nothing means not loaded yet.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
  
    Public Function FindLine(ByVal lAdjustmentNo As Long, ByVal eLinkType As cAdjustMentGroupsDetailRec.enumLinkType, ByVal lOffset As Long) As Boolean
        Dim szSQL As String
        szSQL = "Select * From " & TableName & " Where "
        szSQL = szSQL & "AdjustMentNo=" & lAdjustmentNo & " AND "
        szSQL = szSQL & "LinkType=" & CInt(eLinkType) & " AND "
        szSQL = szSQL & "LinkOffset=" & lOffset
        ' On a match the recordset stays open on the first matching row.
        If Open(szSQL, False) = True Then
            Return Not (EOF)
        Else
            Return False
        End If

    End Function
    Public Function DeleteLine(ByVal lAdjustmentNo As Long, ByVal eLinkType As cAdjustMentGroupsDetailRec.enumLinkType, ByVal lOffset As Long) As Boolean
        Dim szSQL As String
        szSQL = "DELETE From " & TableName & " Where "
        szSQL = szSQL & "AdjustMentNo=" & lAdjustmentNo & " AND "
        szSQL = szSQL & "LinkType=" & CInt(eLinkType) & " AND "
        szSQL = szSQL & "LinkOffset=" & lOffset
        Dim bOK As Boolean
        bOK = Execute(szSQL)
        ' The cached line is removed only if the SQL delete succeeded. The delete matches rows of
        ' any ModifierNo.
        If bOK = True Then
            Dim objRec As cAdjustMentGroupsDetailCacheRec
            objRec = FindCache(lAdjustmentNo)
            If objRec IsNot Nothing Then objRec.RemoveDet(eLinkType, lOffset)
        End If
        Return bOK
    End Function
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
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        ' The whole table is wiped before the feed is imported. The cache is cleared only when the
        ' delete succeeded, keeping it in step with the table.
        If Execute("Delete From " & TableName) = True Then
            ClearCache()
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Fields are split on character code 3, and the line is skipped unless the count equals
    ''' arrFields.Count. DateTime values are "d/m/y h:m:s", split on space, "/" and ":".
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        If szLine Is Nothing OrElse szLine.Length <= 0 Then Exit Sub
        Dim i As Integer
        Dim szFields() As String
        szFields = szLine.Split(Chr(3))
        Dim objField As cFieldInfo
        Dim szField As String
        Dim szType() As String
        Dim szDate As String
        Dim szTime As String
        Dim szDateItems() As String
        Dim szTimeItems() As String
        Dim iDay As Integer
        Dim iMon As Integer
        Dim iYear As Integer
        Dim iHour As Integer
        Dim iMin As Integer
        Dim iSec As Integer
        Dim dDate As Date
        Dim szError As String = String.Empty
        If szFields Is Nothing OrElse szFields.Length <= 0 Then Exit Sub
        If szFields.Length <> arrFields.Count Then Exit Sub
        ' More than one row for ID -1 skips the line. One row is edited in place, and no row adds
        ' a new one.
        If Open("Select * From " & TableName & " WHERE ID = -1", False) = True Then
            If RecordCount > 1 Then GoTo exit_proc
            If EOF = True Then AddNew() Else Edit()
            For i = 0 To arrFields.Count - 1
                objField = arrFields(i)
                If objField Is Nothing Then Continue For
                szField = szFields(i)
                Select Case objField.Type
                    Case cFieldInfo.enumdbFieldType.DateTime
                        szType = szField.Split(Chr(32))
                        If szType.Length <> 2 Then Continue For
                        szDate = szType(0)
                        szTime = szType(1)
                        szDateItems = szDate.Split(Chr(47))
                        szTimeItems = szTime.Split(Chr(58))
                        ' A part that fails to parse, or a date or time without three parts, keeps
                        ' its previous value. That is 0 for the line's first DateTime field,
                        ' otherwise the value from the earlier one.
                        If szDateItems.Length = 3 Then
                            Try
                                iDay = CInt(szDateItems(0))
                            Catch ex As Exception

                            End Try
                            Try
                                iMon = CInt(szDateItems(1))
                            Catch ex As Exception

                            End Try
                            Try
                                iYear = CInt(szDateItems(2))
                            Catch ex As Exception

                            End Try
                        End If
                        If szTimeItems.Length = 3 Then
                            Try
                                iHour = CInt(szTimeItems(0))
                            Catch ex As Exception

                            End Try
                            Try
                                iMin = CInt(szTimeItems(1))
                            Catch ex As Exception

                            End Try
                            Try
                                iSec = CInt(szTimeItems(2))
                            Catch ex As Exception

                            End Try
                        End If
                        dDate = cUtilities.MakeDate(iDay, iMon, iYear, iHour, iMin, iSec)
                        Fields(objField.FieldName) = dDate
                    Case cFieldInfo.enumdbFieldType.BitField
                        ' Only the exact text "1" gives True.
                        If szFields(i) = "1" Then
                            Fields(objField.FieldName) = True
                        Else
                            Fields(objField.FieldName) = False
                        End If
                    Case Else
                        Fields(objField.FieldName) = szField
                End Select
            Next
            Call Update()

        End If
exit_proc:
        Call Close()
    End Sub
    ''' <summary>
    ''' Empties the table but leaves it non-null, so FindCache will not reload from the database.
    ''' Entries come back only through UpdateCache or Cache.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then m_Cache.Clear()
    End Sub
    ''' <summary>
    ''' Cache keys are boxed Integer AdjustMentNo values. A Long key with the same number does not
    ''' match in a Hashtable, so every lookup must pass an Integer.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim iOffset As Integer
        iOffset = Fields("AdjustMentNo")
        If m_Cache Is Nothing Then m_Cache = New Hashtable
        If m_Cache IsNot Nothing Then
            Dim objRec As cAdjustMentGroupsDetailCacheRec
            If m_Cache.ContainsKey(iOffset) Then
                objRec = m_Cache(iOffset)
            Else
                objRec = New cAdjustMentGroupsDetailCacheRec(iOffset)
                m_Cache.Add(iOffset, objRec)
            End If
            Dim objDet As New cAdjustMentGroupsDetailRec
            objDet.InitFromDatabase(Me)
            objRec.AddDet(objDet)
        End If
    End Sub
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim iOffset As Integer
        If szKey Is Nothing OrElse szKey.Length <= 0 OrElse m_Cache Is Nothing Then Exit Sub
        ' CInt gives the Integer key form used by UpdateCache and Cache. It throws if szKey is not
        ' numeric.
        iOffset = CInt(szKey)
        If m_Cache.ContainsKey(iOffset) Then m_Cache.Remove(iOffset)

    End Sub

    Public Sub DeleteCache(ByVal iOffset As Integer)

        If m_Cache IsNot Nothing Then
            ' An offset of 0 or less clears every basket.
            If iOffset > 0 Then
                If m_Cache.ContainsKey(iOffset) = True Then
                    m_Cache.Remove(iOffset)
                End If
            Else
                m_Cache.Clear()
            End If
        End If
    End Sub
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return IntValue("AdjustMentNo").ToString
        End Get
    End Property
    Public Function GetCache() As Hashtable
        If m_Cache Is Nothing Then
            Cache()
        End If
        ' Hashtable.Clone is shallow. Adding or removing baskets in the copy leaves the cache
        ' alone, but the basket records are shared.
        If m_Cache IsNot Nothing Then Return m_Cache.Clone Else Return Nothing
    End Function
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        Dim lOffset As Integer
        Dim bOK As Boolean
        ' On SQL Compact, columns are read by position and must keep the AddField order: 1
        ' AdjustMentNo, 2 LineNum, 3 LinkType, 4 LinkOffset, 5 IsExclusion, 6 ModifierNo.
        If cRecordset.DatabaseType = cRecordset.eDatabase.eSqlCompact Then
            bOK = OpenResultSet(String.Empty, "AdjustMentNo")
            If bOK = True Then
                While OpenResultSetRead()
                    lOffset = CInt(OpenResultSetItemDecimal(1))
                    ' Rows with AdjustMentNo 0 or less are skipped on this path only. UpdateCache
                    ' on the other path adds them.
                    If lOffset > 0 Then
                        Dim objRec As cAdjustMentGroupsDetailCacheRec
                        If m_Cache.ContainsKey(lOffset) Then
                            objRec = m_Cache(lOffset)
                        Else
                            objRec = New cAdjustMentGroupsDetailCacheRec(lOffset)
                            m_Cache.Add(lOffset, objRec)
                        End If
                        Dim objDet As New cAdjustMentGroupsDetailRec
                        objDet.InitFromSqlCeResultSet(lOffset, Me)
                        objRec.AddDet(objDet)
                    End If
                End While
            End If
        Else
            bOK = Open("Select * From " & TableName & " Order By AdjustMentNo")
            If bOK = True Then
                While EOF = False
                    UpdateCache()
                    MoveNext()
                End While
            End If
        End If
     

        Call Close()
    End Sub
    Public Function FindCache(ByVal iOffset As Integer) As cAdjustMentGroupsDetailCacheRec
        If m_Cache Is Nothing Then Cache()
        Return If(m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(iOffset), m_Cache(iOffset), Nothing)
    End Function
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        'Remove any duplicate
        Dim szSQL As String
        szSQL = "Select * From " & TableName
        Dim arr As New ArrayList
        Dim arrDeleteID As New ArrayList
        Dim szKey As String
        Dim lID As Long
        If Open(szSQL) = True Then
            While EOF = False
                ' Unlike the cache key, this key includes ModifierNo, so rows differing only in
                ' modifier are all kept. The first row read for each key is kept and later ones
                ' are deleted by ID.
                szKey = IntValue("AdjustMentNo") & ":" & IntValue("LinkType") & ":" & LongValue("LinkOffset") & ":" & IntValue("ModifierNo")
                lID = Fields("ID")
                If arr.Contains(szKey) = False Then
                    arr.Add(szKey)
                Else
                    arrDeleteID.Add(lID)
                End If
             
                MoveNext()
            End While
        End If
        ' Deletes run only after the read loop has finished and the recordset is closed.
        Call Close()
        For Each lID In arrDeleteID
            Execute("DELETE FROM " & TableName & " WHERE ID=" & lID.ToString)
        Next


    End Sub
    Public Function BelongsToBasket(ByVal iBasketNo As Integer, ByVal objPLU As cPluRec, ByVal iCurrentModifier As Integer, ByRef szBasketDesc As String, ByVal bLog As Boolean, ByVal szAppPath As String) As Boolean
        If m_Cache Is Nothing Then Cache()
        If szBasketDesc Is Nothing Then szBasketDesc = String.Empty
        If objPLU IsNot Nothing Then
            Dim objSalesGroups As New cSalesGroups
            Dim objSG As cSalesGroupRec = objSalesGroups.FindCache(objPLU.m_iSalesGroup)
            ' An unknown sales group leaves the major group at 0, which only a major-group line
            ' with offset 0 can match.
            Dim iMajorGroup As Long = 0
            Dim objGroups As New cAdjustMentGroups
            If objSG IsNot Nothing Then iMajorGroup = objSG.m_iMajorGroup
            Dim objBasketHead As cAdjustMentGroupsRec
            objBasketHead = objGroups.FindCache(iBasketNo)
            If objBasketHead IsNot Nothing Then
                ' The description is returned even when the item is then rejected.
                szBasketDesc = objBasketHead.Description
                'Modifier Check
                If iCurrentModifier > 0 Then
                    If objBasketHead.ModifierNo > 0 AndAlso iCurrentModifier <> objBasketHead.ModifierNo Then
                        If bLog = True Then cLog.Log(szAppPath, cLog.eLogType.eGetCompItem, "Mod Error: " & iCurrentModifier & "<>" & objBasketHead.ModifierNo)
                        Return False
                    End If
                End If
                Dim objBasket As cAdjustMentGroupsDetailCacheRec
                objBasket = FindCache(iBasketNo)
                If objBasket IsNot Nothing Then
                    Dim objItemStatus As cAdjustMentGroupsDetailCacheRec.cBasketStatus
                    objItemStatus = objBasket.BelongsToBasket(objPLU.m_lPluNo, objPLU.m_iSalesGroup, iMajorGroup, iCurrentModifier)
                    If objItemStatus.m_bOK = False Then
                        If bLog = True Then cLog.Log(szAppPath, cLog.eLogType.eGetCompItem, "BelongsToBasket False For P=" & objPLU.m_lPluNo & " S=" & objPLU.m_iSalesGroup & " M=" & iMajorGroup & " Mod=" & iCurrentModifier)
                    End If
                    Return objItemStatus.m_bOK
                Else
                    If bLog = True Then cLog.Log(szAppPath, cLog.eLogType.eGetCompItem, "objAdjustBasketRec Not Found For " & iBasketNo)
                End If
            Else
                If bLog = True Then cLog.Log(szAppPath, cLog.eLogType.eGetCompItem, "objAdjustBasketHeadRec Not Found For " & iBasketNo)
            End If
        Else
            If bLog = True Then cLog.Log(szAppPath, cLog.eLogType.eGetCompItem, "objplu NULL")
        End If
        Return False
    End Function

    Public Sub New()


        TableName = "AdjustmentGroupsDetail"
        'Static Program Info____________________________________
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            AddProg(cProgramItems.enumProgramOptions.eAdjustMentGroups, _
                    "Adjustment Groups Det", "frmAdjustmentGroups", 0, _
                    True, False, True, True, True, _
                    True, True, False, _
                    String.Empty, True, String.Empty)
        End If
        'Static Field Info_______________________________________
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("AdjustMentNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "AdjustMentNo")
            AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LineNum")
            AddField("LinkType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LinkType")
            AddField("LinkOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "LinkOffset")
            AddField("IsExclusion", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IsExclusion")
            AddField("ModifierNo", cFieldInfo.enumdbFieldType.Int, 0, 1, False, "ModifierNo")

        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szField(0) As String
            szField(0) = "AdjustMentNo"
            ' Not unique, because one basket has many lines.
            AddIndex(1, szField, False)
        End If
    End Sub
End Class
