' Mirrors the AdjustmentWatches table and keeps a shared in-memory cache of it, keyed by
' adjustment number, so that lookups such as basket group checks avoid repeated queries. FindCache
' builds the cache lazily through Cache. Cache makes one cache record per adjustment number,
' either from a SQL Compact result set or, on other databases, by walking every row through
' UpdateCache. An import calls RenvaDexGetDataPreFetch first, which empties the table and the
' cache, and then DecodeRenvaDexLine for each imported line. The cache and the metadata
' collections are Shared, so every instance sees the same data.
Option Explicit On

Public Class cAdjustmentWatches
	Inherits EposDatabase.cRecordset

	''' <summary>
	''' Shared by all instances; maps a Long adjustment number to the cAdjustmentWatchCacheRec that
	''' gathers every row with that number. It stays Nothing until Cache, UpdateCache or FindCache
	''' first creates it.
	''' </summary>
	Private Shared m_Cache As Hashtable = Nothing

#Region "    Class Fields   "
	''' <summary>
	''' These collections are built by the first constructor call and then reused by every later
	''' instance.
	''' </summary>
	Private Shared m_FieldInfo As cCollection
	Private Shared m_CollProgramInfo As cCollection
	Private Shared m_CollIndexes As cCollection

#End Region

#Region " Overrides "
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

	Public Overrides Sub UpdateCache()
		' Reads the current row's adjustment number, so the recordset must be positioned on a row.
		' Every line of one adjustment shares this key, so it lands in the same cache record, and
		' InitFromDatabase then updates that record from this row.
		Dim lOffset As Long = LongValue("AdjustMentNo")

    Dim objCacheRec As cAdjustmentWatchCacheRec

    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    End If

    If Not m_Cache Is Nothing Then
      If m_Cache.ContainsKey(lOffset) Then
        objCacheRec = DirectCast(m_Cache(lOffset), cAdjustmentWatchCacheRec)
      Else
        objCacheRec = New cAdjustmentWatchCacheRec
        m_Cache.Add(lOffset, objCacheRec)
      End If
      objCacheRec.InitFromDatabase(Me)
		End If

	End Sub

	''' <summary>
	''' Asks the adjustment's cache record whether it uses the given adjustment group. An adjustment
	''' number that is not cached gives False. The first call may build the whole cache through
	''' FindCache.
	''' </summary>
	Public Function AdjustMentUsesBasket(ByVal lAdjustmentNo As Long, ByVal iAdjustmentGroupNo As Integer) As Boolean
    Dim objCacheRec As cAdjustmentWatchCacheRec = FindCache(lAdjustmentNo)
    If Not objCacheRec Is Nothing Then
      Return objCacheRec.UsesGroup(iAdjustmentGroupNo)
		End If
		Return False
	End Function

	''' <summary>
	''' Deletes every row of the table before an import. The cache is emptied only when that delete
	''' succeeds, so it cannot serve rows that no longer exist. On failure the cache is left as it
	''' was and False is returned.
	''' </summary>
	Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
    If Execute("Delete From " & TableName, True) Then
      ClearCache()
      Return True
    Else
      Return False
    End If
  End Function

	''' <summary>
	''' Stores one imported line as a row. Fields are separated by Chr(3) and must match arrFields
	''' in count and order. An empty line or a count mismatch is ignored without any error.
	''' </summary>
	Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
		If Not szLine Is Nothing AndAlso szLine.Length > 0 Then
			Dim szFields As String() = Split(szLine, Chr(3))
			Dim objFieldInfo As cFieldInfo
			Dim szFieldData As String = String.Empty
			If szFields.Length = arrFields.Count Then
        ' The ID = -1 filter opens a recordset only to get a writable row. EOF then leads to
        ' AddNew, and if a row with ID -1 exists it is edited instead.
        If Open("Select * From " & TableName & " WHERE ID = -1", False) Then
          If RecordCount <= 1 Then
            'First Of ALL Scan The Recordset And Update / Update
            If EOF Then
              AddNew()
            Else
              Edit()
            End If
						'Populate The Fields
						For lLoop As Integer = 0 To arrFields.Count - 1
							objFieldInfo = DirectCast(arrFields(lLoop), cFieldInfo)
							If Not objFieldInfo Is Nothing Then
								szFieldData = szFields(lLoop)
								Select Case objFieldInfo.Type
									Case cFieldInfo.enumdbFieldType.DateTime
										' The value is expected as day/month/year and hour:min:sec
										' separated by one space. A value that does not split into
										' exactly two parts leaves the field unset. A date or time
										' part without three pieces, or a piece that fails CInt,
										' leaves those components at zero when MakeDate is called.
										Dim arrDateTime() As String = szFieldData.Split(New Char() {" "c})
										Dim szDate As String
										Dim szTime As String
										Dim arrDate() As String
										Dim arrTime() As String
										Dim lHour As Integer
										Dim lMin As Integer
										Dim lSec As Integer
										Dim lDay As Integer
										Dim lMonth As Integer
										Dim lYear As Integer
										If arrDateTime.Length = 2 Then
											szDate = arrDateTime(0)
											szTime = arrDateTime(1)
											arrDate = szDate.Split(New Char() {"/"c})
											arrTime = szTime.Split(New Char() {":"c})
											If arrDate.Length = 3 Then
												Try
													lDay = CInt(arrDate(0))
												Catch ex As Exception

												End Try
												Try
													lMonth = CInt(arrDate(1))
												Catch ex As Exception

												End Try
												Try
													lYear = CInt(arrDate(2))
												Catch ex As Exception

												End Try
											End If
											If arrTime.Length = 3 Then
												Try
													lHour = CInt(arrTime(0))
												Catch ex As Exception

												End Try
												Try
													lMin = CInt(arrTime(1))
												Catch ex As Exception

												End Try
												Try
													lSec = CInt(arrTime(2))
												Catch ex As Exception

												End Try
                      End If
                      Dim DDate As DateTime = cUtilities.MakeDate(lDay, lMonth, lYear, lHour, lMin, lSec)
											Fields(objFieldInfo.FieldName) = DDate
										End If
									Case cFieldInfo.enumdbFieldType.BitField
										' Only the exact text "1" gives True; any other text,
										' including an empty field, gives False.
										If szFields(lLoop) = "1" Then
											Fields(objFieldInfo.FieldName) = True
										Else
											Fields(objFieldInfo.FieldName) = False
										End If
									Case Else
										' Every other field type is assigned the raw text
										' unchanged.
										Fields(objFieldInfo.FieldName) = szFieldData
								End Select
              End If
						Next
            Update()
          End If
        End If
        ' Close runs whether or not Open succeeded and whether or not a row was written.
        Close()
			End If
		End If
	End Sub


	''' <summary>
	''' Empties the shared cache but keeps the Hashtable. FindCache therefore does not rebuild it
	''' and returns Nothing until the cache is refilled.
	''' </summary>
	Public Sub ClearCache()
    If m_Cache IsNot Nothing Then
      m_Cache.Clear()
    End If
  End Sub

	Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
    If Not szKey Is Nothing AndAlso szKey.Length > 0 Then
      If Not m_Cache Is Nothing Then
        Dim objCacheRec As cAdjustmentWatchCacheRec
        Dim arrKey() As String = szKey.Split(New Char() {":"c})
        Dim lAdjustMentNo As Long = cUtilities.StringToLong(arrKey(0))
        Dim iLineNo As Integer = -1
        If arrKey.Length >= 2 Then
          iLineNo = CInt(arrKey(1))
        Else
          iLineNo = 0
        End If
        If Not iLineNo = -1 Then
          If m_Cache.ContainsKey(lAdjustMentNo) Then
            objCacheRec = DirectCast(m_Cache(lAdjustMentNo), cAdjustmentWatchCacheRec)
            If iLineNo > 0 Then
              objCacheRec.RemoveLine(iLineNo)
            Else
              objCacheRec.Clear()
            End If
          End If
        End If
      End If
    End If
  End Sub

	''' <summary>
	''' Rebuilds the cache from scratch, reusing the existing Hashtable when there is one.
	''' </summary>
	Public Overrides Sub Cache()
    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    Else
      m_Cache.Clear()
    End If

		' On SQL Compact the rows are read through the AdjustMentNo index, and column 1 is taken
		' as the adjustment number. Rows with a number of zero or less are skipped.
		If cRecordset.DatabaseType = eDatabase.eSqlCompact Then
      If OpenResultSet(String.Empty, "AdjustMentNo") Then
        While OpenResultSetRead()
          Dim lAdjustMentNo As Long = CLng(OpenResultSetItemDecimal(1))
          If lAdjustMentNo > 0 Then
            Dim objCacheRec As cAdjustmentWatchCacheRec
            If m_Cache.ContainsKey(lAdjustMentNo) Then
              objCacheRec = DirectCast(m_Cache(lAdjustMentNo), cAdjustmentWatchCacheRec)
            Else
              objCacheRec = New cAdjustmentWatchCacheRec
              m_Cache.Add(lAdjustMentNo, objCacheRec)
            End If
            objCacheRec.InitFromSqlCeResultSet(lAdjustMentNo, Me)
          End If
        End While
      End If
    Else
      ' On other databases every row is walked in adjustment order, and UpdateCache merges each
      ' row into its record. Close runs after either path.
      If Open("Select * from " & TableName & " Order By AdjustMentNo", True) Then
        While Not EOF
          UpdateCache()
          MoveNext()
        End While
      End If
    End If
    Close()
	End Sub

	''' <summary>
	''' Identifies one row as AdjustMentNo:LineNum, for example "12:3". RemoveCacheRec parses keys
	''' in this same form.
	''' </summary>
	Public Overrides ReadOnly Property CacheKey() As String
		Get
			Return LongValue("AdjustMentNo") & ":" & LongValue("LineNum")
		End Get
	End Property

	''' <summary>
	''' Builds the whole cache on first use, then returns the record for the adjustment number, or
	''' Nothing when it is absent.
	''' </summary>
	Public Function FindCache(ByVal lOffset As Long) As cAdjustmentWatchCacheRec
    If m_Cache Is Nothing Then
      Call Cache()
    End If
    If m_Cache.ContainsKey(lOffset) Then
      Return DirectCast(m_Cache(lOffset), cAdjustmentWatchCacheRec)
    Else
      Return Nothing
    End If
  End Function
#End Region

	''' <summary>
	''' Rows are read in ID order, so for each AdjustMentNo:LineNum key the lowest ID survives. For
	''' example, if IDs 4 and 7 both have the key "5:1", row 4 is kept and row 7 is deleted. The
	''' deletes run only after Close, so the reading recordset is closed before any rows are
	''' removed.
	''' </summary>
	Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
		'Basically Find All Duplicate AdjustMentNo:LineNos And Delete Them!
    Dim lDeleteThese As New ArrayList
    Dim lStoreThis As New Hashtable
    If Open("Select * from " & TableName & " order by ID", True) Then
      While Not EOF
        Dim szKey As String = LongValue("AdjustMentNo") & ":" & LongValue("LineNum")
        If Not lStoreThis.ContainsKey(szKey) Then
          lStoreThis.Add(szKey, Nothing)
        Else
          lDeleteThese.Add(LongValue("ID"))
        End If
        MoveNext()
      End While
    End If
    Close()
    For lLoop As Integer = 0 To lDeleteThese.Count - 1
      DeleteALL("ID=" & lDeleteThese(lLoop))
    Next
  End Sub

	'Constructor
	Public Sub New()
		MyBase.New()
		TableName = "AdjustmentWatches"

		' Program, field and index metadata are Shared and built only by the first instance; later
		' instances find them already set and skip this work.
		If m_CollProgramInfo Is Nothing Then
			m_CollProgramInfo = New cCollection
			AddProg(cProgramItems.enumProgramOptions.eAdjustMents, "Adjustments Watch", "frmadjustments", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
		End If

		If m_FieldInfo Is Nothing Then
			m_FieldInfo = New cCollection
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
      AddField("AdjustMentNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "AdjustMentNo")
      AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LineNum")
      AddField("AdjustMentGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "AdjustMentGroupNo")
      AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
      AddField("RequireMentMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RequireMentMethod")
      AddField("RequireMentValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RequireMentValue")
      AddField("RequireMentMinValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RequireMentMinValue")
      AddField("RequireMentMaxValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RequireMentMaxValue")
      AddField("RewardMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RewardMethod")
      AddField("RewardValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RewardValue")
      AddField("RewardMinValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RewardMinValue")
      AddField("RewardMaxValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "RewardMaxValue")
      AddField("MinCovers", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MinCovers")
      AddField("ChargeExtraOver", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "ChargeExtraOver")
		End If

		If m_CollIndexes Is Nothing Then
			m_CollIndexes = New cCollection
      ' Creates a single index on AdjustMentNo, the same number the cache is keyed by and the SQL
      ' Compact read in Cache uses.
      Dim arrFields(0) As String
      arrFields(0) = "AdjustMentNo"
      AddIndex(1, arrFields, False)
    End If
  End Sub
#Region " View "
  ''' <summary>
  ''' Create List Information With Which To Populate A View For This Program
  ''' </summary>
  ''' <param name="objView">The View</param>
  ''' <param name="lProgNo">The Host Program Number</param>
  ''' <remarks></remarks>
  Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
    objView.ClearItems()
    Dim Itm As CustomControl.RoundedListview.RoundedListViewItem
    Dim szWhere As String
    Dim szKey As String
    szWhere = MakeFilter(szFilterField, szFilter)
    Dim sSQL As String = "SELECT AdjustMentNo,Description FROM " & TableName & szWhere
    szKey = "AdjustMentNo"
    'Always the First Item is Empty So....
    sSQL = sSQL & " ORDER BY " & szKey
    If Open(sSQL, True) Then
      While Not EOF
        ' Rows with an adjustment number of zero or less, such as the leading empty record, are
        ' left out of the view. ItemData keeps the adjustment number.
        If Fields(szKey) > 0 Then
          Itm = New CustomControl.RoundedListview.RoundedListViewItem
          Itm(1, 1) = Fields(szKey)
          Itm(2, 1) = StringValue("Description")
          Itm.ItemData = Fields(szKey)
          objView.AddItem(Itm)
        End If
        MoveNext()
      End While
      Close()
    End If
  End Sub
#End Region

#Region "  ListView "

  ''' <summary>
  ''' Unlike InitProgramView, this lists every row Find returns without skipping non-positive
  ''' numbers. It returns True even when Find fails.
  ''' </summary>
  Public Function InitListView(ByVal objView As CustomControl.ListBoxEx) As Boolean
    objView.Items.Clear()
    If Find("", True) Then
      While Not EOF
        Dim Itm As CustomControl.ListBoxEx.ListBoxExItem
        Itm = New CustomControl.ListBoxEx.ListBoxExItem
        Itm(1, 1) = Fields("AdjustMentNo")
        Itm(2, 1) = StringValue("Description")
        objView.Items.Add(Itm)
        MoveNext()
      End While
      Close()
    End If
    Return True
  End Function
#End Region

End Class
