Public Class cPluStockBuffer
   Inherits cRecordset

#Region "Declarations"
	Private Shared m_FieldInfo As cCollection
	Private Shared m_CollProgramInfo As cCollection
	Private Shared m_CollIndexes As cCollection
	Private Shared m_Cache As Hashtable = Nothing
#End Region

   Public Sub New()
     TableName = "StockBuffers"

     If m_CollProgramInfo Is Nothing Then
       m_CollProgramInfo = New cCollection
       AddProg(cProgramItems.enumProgramOptions.eStockBuffers, "Stock Count Buffers", "frmStockBuffers", 0, False, False, False, True, False, True, True, False, String.Empty, False, String.Empty)
     End If


     If m_FieldInfo Is Nothing Then
       m_FieldInfo = New cCollection
       AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
       AddField("PluNo", cFieldInfo.enumdbFieldType.BIGINT, 0, 6, True, "PluNo")
       AddField("StockBuffer", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "StockBuffer")
     End If

     If m_CollIndexes Is Nothing Then
       m_CollIndexes = New cCollection
       Dim szFields() As String = {"PluNo"}
       AddIndex(1, szFields, False)
     End If
   End Sub

   Public Class cPluStockBufferRec
     Public PluNo As Long
     Public StockBuffer As Long

     Public Sub InitFromDatabase(ByVal cRec As cPluStockBuffer)
       PluNo = cRec.LongValue("PluNo")
       StockBuffer = cRec.LongValue("StockBuffer")
     End Sub
   End Class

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

   Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
     Dim szSql As String = "Select * From " & TableName
     Dim arryPlu As New ArrayList
     Dim arryIds As New ArrayList
     Dim szPlu As String
     Dim lId As Long
     'Remove Duplicates  (Should not get duplicates)
     If Open(szSql, True) Then
       While Not EOF
         szPlu = LongValue("PluNo")
         lId = LongValue("ID")

         If arryPlu.Contains(szPlu) = False Then
           arryPlu.Add(szPlu)
         Else
           arryIds.Add(lId)
         End If
         MoveNext()
       End While
     End If
     Close()

     If arryIds.Count > 0 Then
        For Each lId In arryIds
          Execute("DELETE FROM " & TableName & " WHERE ID=" & lId, True)
        Next
     End If
   End Sub

   Public Overrides Sub Cache()
     If m_Cache Is Nothing Then
       m_Cache = New Hashtable
     Else
       m_Cache.Clear()
     End If

     If Find("", True) Then
       While Not EOF
         UpdateCache()
         MoveNext()
       End While
     End If
     Close()
   End Sub

   Public Function FindCache(ByVal lOffset As Long) As cPluStockBufferRec
     If m_Cache Is Nothing Then
       Cache()
     End If

     Dim szKey As String = lOffset

     If m_Cache.ContainsKey(szKey) Then
       Return CType(m_Cache(szKey), cPluStockBufferRec)
     Else
       Return Nothing
     End If

   End Function

   Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
     If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
       If m_Cache IsNot Nothing AndAlso m_Cache.Contains(szKey) = True Then
         m_Cache.Remove(szKey)
       End If
     End If

   End Sub

   Public Overrides ReadOnly Property CacheKey() As String
     Get
       Return LongValue("PluNo")
     End Get
   End Property

   Public Sub ClearCache()
     If m_Cache IsNot Nothing Then
       m_Cache.Clear()
       m_Cache = Nothing
     End If
   End Sub

   Public Overrides Sub UpdateCache()
     'Put a copy of the recordset in the cache
     Dim szKey As String = LongValue("PluNo")
     Dim cRecord As cPluStockBufferRec


     If m_Cache Is Nothing Then
       m_Cache = New Hashtable
     End If

     If m_Cache IsNot Nothing Then
       If m_Cache.ContainsKey(szKey) = True Then
         cRecord = CType(m_Cache(szKey), cPluStockBufferRec)
       Else
         cRecord = New cPluStockBufferRec
         m_Cache.Add(szKey, cRecord)
       End If
       cRecord.InitFromDatabase(Me)
     End If
   End Sub

   Public Shared Function BufferForPlu(ByVal lPLuNo As Long) As Long
     If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(lPLuNo.ToString) Then
       Dim cRec As cPluStockBufferRec = CType(m_Cache(lPLuNo.ToString), cPluStockBufferRec)
       If cRec IsNot Nothing Then
         Return cRec.StockBuffer
       End If
     End If

     Return 0
   End Function

   Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
     If Execute("Delete From " & TableName, True) = True Then
       ClearCache()
       Return True
     Else
       Return False
     End If
   End Function


   Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
     If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
       Dim arrLineParts() As String = szLine.Split(New Char() {Chr(3)})
       Dim szOriginalRestOfLine As String = String.Empty
       Dim objField As cFieldInfo
       If arrLineParts.Length = arrFields.Count Then
         If Open("Select * From " & TableName & " WHERE ID = -1") Then
           If RecordCount <= 1 Then
             If EOF Then
               AddNew()
             Else
               Edit()
             End If

             'Replace the field values from the actual data
             For iPos As Integer = 0 To arrFields.Count - 1
               objField = arrFields.Item(iPos)
               If Not (objField Is Nothing) Then
                 'Split up the strings and add the correct values
                 Dim szValue As String = arrLineParts(iPos)

                 Select Case objField.Type
                   Case cFieldInfo.enumdbFieldType.DateTime
                     Dim aValues() As String = szValue.Split(New Char() {" "})
                     If aValues.Length <> 2 Then Continue For
                     Dim aDate() As String = aValues(0).Split(New Char() {"/"})
                     Dim aTime() As String = aValues(1).Split(New Char() {":"})

                     Dim iDay As Integer
                     Dim iMonth As Integer
                     Dim iYear As Integer
                     Dim iHour As Integer
                     Dim iMin As Integer
                     Dim iSec As Integer
                     If aDate.Length = 3 Then
                       Try
                         iDay = CInt(aDate(0))
                       Catch ex As Exception

                       End Try

                       Try
                         iMonth = CInt(aDate(1))
                       Catch ex As Exception

                       End Try
                       Try
                         iYear = CInt(aDate(2))
                       Catch ex As Exception

                       End Try
                     End If

                     If aTime.Length = 3 Then
                       Try
                         iHour = CInt(aTime(0))
                       Catch ex As Exception

                       End Try
                       Try
                         iMin = CInt(aTime(1))
                       Catch ex As Exception

                       End Try
                       Try
                         iSec = CInt(aTime(2))
                       Catch ex As Exception

                       End Try
                     End If
                     Dim dtDate As Date = cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMin, iSec)
                     Fields(objField.FieldName) = dtDate
                   Case cFieldInfo.enumdbFieldType.BitField
                     If arrLineParts(iPos) = "1" Then
                       Fields(objField.FieldName) = True
                     Else
                       Fields(objField.FieldName) = False
                     End If
                   Case Else
                     Fields(objField.FieldName) = szValue
                 End Select


               End If
             Next

             Update()
           End If
         End If
         Close()
       End If
     End If
   End Sub

 End Class
