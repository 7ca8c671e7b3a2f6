' Keeps per-slot settings for KP and KV outputs in the KPKVOptions table, one row per record type
' and offset. A shared Hashtable cache keyed "RecType:Offset" is filled by Cache and UpdateCache
' and read by FindCache, GetCacheArray, SortedCache and the description and list-view helpers.
' Mapping first checks shared redirect tables loaded from text files by ReadRedirectors, then
' falls back to the cache. A redirect file therefore overrides stored mappings until
' DeleteRedirector or another ReadRedirectors call clears it. The nested record class holds one
' row's values, reads them from an open recordset and writes them back with an insert-or-edit
' Update. Every shared field is common to all instances, so loading or clearing through one
' instance affects every other.
Imports System.IO
Imports CustomControl

Public Class cKPKVOptions
  Inherits cRecordset

#Region "Definitions"
  ''' <summary>
  ''' Both names are joined straight onto szAppPath with no separator added, so callers must pass a
  ''' path that already ends with one.
  ''' </summary>
  Const KVREDIRECT_FILENAME As String = "KVRedirect.txt"
  Const KPREDIRECT_FILENAME As String = "KPRedirect.txt"

  ''' <summary>
  ''' Stored as an integer in the RecType column (eKP = 1, eKV = 2). eNone matches no Select branch
  ''' below, so it gets no redirects, no flag text and no cache clearing.
  ''' </summary>
  Public Enum ePrinterRecType
    eNone
    eKP
    eKV
  End Enum
#End Region

  ''' <summary>
  ''' These three shared collections are built once by the first constructor call and then reused by
  ''' every instance.
  ''' </summary>
  Private Shared m_FieldInfo As cCollection
  Private Shared m_CollProgramInfo As cCollection
  Private Shared m_CollIndexes As cCollection
  ''' <summary>
  ''' Keyed by integer offset, holding records that carry only type, offset and mapping. They are
  ''' filled by ReadRedirectors, and any entry makes RedirectActive return True.
  ''' </summary>
  Private Shared m_arrKPRedirects As New Hashtable
  Private Shared m_arrKVRedirects As New Hashtable

  ''' <summary>
  ''' Returns True only when that type's redirect table has at least one entry; eNone always gives
  ''' False.
  ''' </summary>
  Public Shared ReadOnly Property RedirectActive(ByVal eRecType As ePrinterRecType) As Boolean
    Get
      Select Case eRecType
        Case ePrinterRecType.eKP
          If m_arrKPRedirects.Count > 0 Then Return True
        Case ePrinterRecType.eKV
          If m_arrKVRedirects.Count > 0 Then Return True
      End Select
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Clears the old descriptions first, so eNone leaves the control with no labels. The KP and KV
  ''' branches set identical text for each eFlags1 bit.
  ''' </summary>
  Public Shared Sub InitFlagDescriptions(ByVal eType As ePrinterRecType, ByRef objFlagControl As CustomControl.FlagsControl)
    objFlagControl.ClearFlagDescriptions()

    Select Case eType
      Case cKPKVOptions.ePrinterRecType.eKP
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eGroupedByCategory) = "Grouped By Category"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eConsolidated) = "Consolidated"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eSeatNumberOrder) = "Seat Number Order"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eAlwaysEnabled) = "Always Enabled"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eIgnorePriority) = "Ignore Priority"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eOnlySendIfTableOrTab) = "Only If Table Or Tab"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eDontPrintCovers) = "Dont Print Covers"
      Case cKPKVOptions.ePrinterRecType.eKV
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eGroupedByCategory) = "Grouped By Category"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eConsolidated) = "Consolidated"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eSeatNumberOrder) = "Seat Number Order"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eAlwaysEnabled) = "Always Enabled"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eIgnorePriority) = "Ignore Priority"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eOnlySendIfTableOrTab) = "Only If Table Or Tab"
        objFlagControl.FlagText(cKPKVOptionsRec.eFlags1.eDontPrintCovers) = "Dont Print Covers"
    End Select
  End Sub

  ''' <summary>
  ''' Fixed slot count; InitProgramView writes its own loop bound of 16 rather than reading these
  ''' properties.
  ''' </summary>
  Public ReadOnly Property MaxKV() As Integer
    Get
      Return 16
    End Get
  End Property

  Public ReadOnly Property MaxKP() As Integer
    Get
      Return 16
    End Get
  End Property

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
  ''' Deletes the rows that match the program's where clause, then drops that type's cache entries
  ''' so FindCache cannot return deleted rows. If the delete fails, it returns False and the cache
  ''' is left untouched.
  ''' </summary>
  Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
    If Execute("Delete From " & Me.TableName & " WHERE " & objProgInfo.szWhereClause, True) Then
      Select Case objProgInfo.ProgramNo
        Case Is = cProgramItems.enumProgramOptions.eKPOptions
          ClearCache(ePrinterRecType.eKP)
        Case Is = cProgramItems.enumProgramOptions.eKVOptions
          ClearCache(ePrinterRecType.eKV)
      End Select

      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Each instance sets its own TableName, but the shared metadata is built only while it is still
  ''' Nothing.
  ''' </summary>
  Public Sub New()
    TableName = "KPKVOptions"

    If m_CollProgramInfo Is Nothing Then
      m_CollProgramInfo = New cCollection
      ' The two program entries differ only in number, caption and the RecType filter passed as
      ' both filter arguments.
      AddProg(cProgramItems.enumProgramOptions.eKPOptions, "KP Options", "frmKPKVOptions", 0&, True, False, False, True, False, True, True, False, "RecType=" & ePrinterRecType.eKP, False, "RecType=" & ePrinterRecType.eKP)
      AddProg(cProgramItems.enumProgramOptions.eKVOptions, "KV Options", "frmKPKVOptions", 0&, True, False, False, True, False, True, True, False, "RecType=" & ePrinterRecType.eKV, False, "RecType=" & ePrinterRecType.eKV)
    End If


    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0&, 6&, False, String.Empty)
      AddField("RecType", cFieldInfo.enumdbFieldType.Int, 0&, 6&, False, "")
      AddField("Offset", cFieldInfo.enumdbFieldType.Int, 0&, 6&, True, "")
      AddField("Mapping", cFieldInfo.enumdbFieldType.Int, 0&, 40&, False, "")
      AddField("Flags1", cFieldInfo.enumdbFieldType.Int, 0&, 0&, False, "")
    End If

    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection
      ' Index 2 covers the RecType plus Offset pair, which is the same pair used as the cache key
      ' and as the lookup in cKPKVOptionsRec.Update.
      Dim arr() As String = {"RecType"}
      AddIndex(1&, arr, False)
      Dim arr2() As String = {"RecType", "Offset"}
      AddIndex(2&, arr2, False)
    End If
  End Sub

  ''' <summary>
  ''' Removes rows that share a RecType:Offset pair. Rows are read in ID order and the first key
  ''' seen wins, so the lowest ID survives. For example, IDs 3 and 7 both keyed "1:5" leads to ID 7
  ''' being deleted.
  ''' </summary>
  Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
    Dim arrDeletes As New ArrayList
    Dim szKey As String
    Dim lID As Long
    Dim arr As New Hashtable

    If Open("Select * from " & TableName & " order by ID", True) = True Then
      Do While EOF = False
        szKey = CStr(IntValue("RecType")) & ":" & CStr(IntValue("Offset"))
        lID = LongValue("ID")

        If arr.ContainsKey(szKey) = True Then
          arrDeletes.Add(lID)
        Else
          arr.Add(szKey, Nothing)
        End If

        MoveNext()
      Loop
    End If

    ' The duplicate IDs are only collected during the read; deletion happens after the recordset
    ' is closed.
    Close()

    If arrDeletes.Count > 0 Then
      For Each lID In arrDeletes
        DeleteALL("ID=" & lID)
      Next
      arrDeletes.Clear()
    End If
  End Sub

  Private Shared m_Cache As Hashtable

  ''' <summary>
  ''' Rebuilds the whole cache, reusing the existing Hashtable after clearing it. If Open fails, the
  ''' cache is left empty but not Nothing, so later FindCache calls do not try to load it again.
  ''' </summary>
  Public Overrides Sub Cache()
    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    Else
      m_Cache.Clear()
    End If

    If Open("Select * from " & TableName & " order by RecType,Offset", True) = True Then
      Do While EOF = False
        UpdateCache()
        MoveNext()
      Loop
    End If
    Close()
  End Sub


  ''' <summary>
  ''' Resolves the slot through Mapping, so redirects apply, then looks up the printer. It returns
  ''' the printer description, or "KPn" when the printer is missing or its description is empty. It
  ''' returns "KPn Not Mapped" for any mapping of 0 or below, including -1.
  ''' </summary>
  Public Function GetKPDescription(ByVal lKPNo As Integer) As String
    Dim lKPPrinterID As Long
    Dim objKP As cPrintersRec
    Dim objPrinters As New cPrinters
    Dim szDescription As String = String.Empty

    lKPPrinterID = Me.Mapping(cKPKVOptions.ePrinterRecType.eKP, lKPNo)
    If lKPPrinterID > 0 Then
      objKP = objPrinters.FindCache(CInt(lKPPrinterID))
      If objKP IsNot Nothing Then
        szDescription = objKP.Description
      End If
      If szDescription.Length = 0 Then
        szDescription = "KP" & lKPNo
      End If
    Else
      szDescription = "KP" & lKPNo & " Not Mapped"
    End If

    Return szDescription
  End Function


  ''' <summary>
  ''' Works the same way as GetKPDescription but uses the kitchen video cache. For example, slot 3
  ''' with mapping 0 gives "KV3 Not Mapped".
  ''' </summary>
  Public Function GetKVDescription(ByVal lKVNo As Integer) As String
    Dim lKVPrinterID As Long
    Dim objKV As cKitchenVideoRec
    Dim objKitchenVideo As New cKitchenVideo
    Dim szDescription As String = String.Empty

    lKVPrinterID = Me.Mapping(cKPKVOptions.ePrinterRecType.eKV, lKVNo)
    If lKVPrinterID > 0 Then
      objKV = objKitchenVideo.FindCache(lKVPrinterID)
      If objKV IsNot Nothing Then
        szDescription = objKV.Description
      End If
      If szDescription.Length = 0 Then
        szDescription = "KV" & lKVNo
      End If
    Else
      szDescription = "KV" & lKVNo & " Not Mapped"
    End If

    Return szDescription
  End Function

  ''' <summary>
  ''' Reads only the stored cache and ignores redirects, unlike Mapping. It returns 0 when no row
  ''' exists or when eRecType is eNone.
  ''' </summary>
  Default Public ReadOnly Property DefaultMapping(ByVal eRecType As ePrinterRecType, ByVal iNo As Integer) As Integer
    Get
      Dim objOptions As cKPKVOptions.cKPKVOptionsRec = Nothing
      Select Case eRecType
        Case Is = cKPKVOptions.ePrinterRecType.eKP
          objOptions = FindCache(cKPKVOptions.ePrinterRecType.eKP, iNo)
        Case Is = cKPKVOptions.ePrinterRecType.eKV
          objOptions = FindCache(cKPKVOptions.ePrinterRecType.eKV, iNo)
      End Select

      If objOptions IsNot Nothing Then
        Return objOptions.m_iMapping
      Else
        Return 0
      End If
    End Get
  End Property

  ''' <summary>
  ''' A redirect entry for the slot wins over the table. For example, a redirect line "2,9" makes
  ''' Mapping(eKP, 2) return 9 even if the stored row says 4.
  ''' </summary>
  Public ReadOnly Property Mapping(ByVal eRecType As ePrinterRecType, ByVal iNo As Integer) As Integer
    Get
      Dim objOptions As cKPKVOptions.cKPKVOptionsRec = Nothing
      Select Case eRecType
        Case Is = cKPKVOptions.ePrinterRecType.eKP
          If m_arrKPRedirects.ContainsKey(iNo) = True Then
            objOptions = CType(m_arrKPRedirects(iNo), cKPKVOptionsRec)
            If objOptions IsNot Nothing Then
              Return objOptions.m_iMapping
            End If
          End If
        Case Is = cKPKVOptions.ePrinterRecType.eKV
          If m_arrKVRedirects.ContainsKey(iNo) = True Then
            objOptions = CType(m_arrKVRedirects(iNo), cKPKVOptionsRec)
            If objOptions IsNot Nothing Then
              Return objOptions.m_iMapping
            End If
          End If
      End Select

      ' This is reached when no redirect supplied a value. It falls back to the cached row and
      ' returns 0 when neither source has the slot.
      If objOptions Is Nothing Then
        objOptions = FindCache(eRecType, iNo)
        If objOptions IsNot Nothing Then
          Return objOptions.m_iMapping
        End If
      End If
      Return 0
    End Get
  End Property

  ''' <summary>
  ''' Loads the cache on demand and returns a new list of one type's records keyed by offset, so
  ''' callers iterate in slot order whatever the Hashtable order. The result is empty, not Nothing,
  ''' when no records match.
  ''' </summary>
  Public Function GetCacheArray(ByVal eRecType As ePrinterRecType) As SortedList
    Dim objOptions As cKPKVOptions.cKPKVOptionsRec
    Dim objSortedList As SortedList

    If m_Cache Is Nothing Then Cache()

    objSortedList = New SortedList

    If m_Cache IsNot Nothing Then
      For Each objEnum As DictionaryEntry In m_Cache
        objOptions = CType(objEnum.Value, cKPKVOptionsRec)
        If (objOptions IsNot Nothing) AndAlso (objOptions.m_eRecType = eRecType) AndAlso (objSortedList.ContainsKey(objOptions.m_iOffset) = False) Then
          objSortedList.Add(objOptions.m_iOffset, objOptions)
        End If
      Next
    End If

    Return objSortedList
  End Function

  ''' <summary>
  ''' The key format must match UpdateCache, CacheKey, CleanUpRecords and the ClearCache prefix. For
  ''' example, eKV with offset 3 gives "2:3". Returns Nothing when the key is absent.
  ''' </summary>
  Public Function FindCache(ByVal eRecType As ePrinterRecType, ByVal iOffset As Integer) As cKPKVOptions.cKPKVOptionsRec
    If m_Cache Is Nothing Then Cache()
    Dim szKey As String = CInt(eRecType) & ":" & iOffset
    If m_Cache.ContainsKey(szKey) = True Then
      Return CType(m_Cache(szKey), cKPKVOptions.cKPKVOptionsRec)
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Clears the in-memory table after deleting the file, so RedirectActive turns False at once
  ''' without a reload.
  ''' </summary>
  Public Shared Sub DeleteRedirector(ByVal szAppPath As String, ByVal eRecType As ePrinterRecType)
    Select Case eRecType
      Case ePrinterRecType.eKP
        cUtilities.DeleteFile(szAppPath & KPREDIRECT_FILENAME)
      Case ePrinterRecType.eKV
        cUtilities.DeleteFile(szAppPath & KVREDIRECT_FILENAME)
    End Select
    ClearRedirects(eRecType)
  End Sub

  Private Shared Sub ClearRedirects(ByVal eRecType As ePrinterRecType)
    Select Case eRecType
      Case ePrinterRecType.eKP
        m_arrKPRedirects.Clear()
      Case ePrinterRecType.eKV
        m_arrKVRedirects.Clear()
    End Select
  End Sub

  ''' <summary>
  ''' Returns the first match in Hashtable enumeration order, which need not be the lowest offset;
  ''' GetCacheArray gives offset order.
  ''' </summary>
  Public Function FindFirstCache(ByVal eRecType As ePrinterRecType) As cKPKVOptions.cKPKVOptionsRec
    If m_Cache Is Nothing Then Cache()

    If m_Cache IsNot Nothing Then
      For Each objEnum As DictionaryEntry In m_Cache
        Dim objOption As cKPKVOptionsRec = CType(objEnum.Value, cKPKVOptionsRec)
        If objOption.m_eRecType = eRecType Then
          Return objOption
        End If
      Next
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Clears the type's redirects first, so a Nothing path or a missing file leaves none. Each line
  ''' is "offset,mapping"; a non-numeric part becomes 0, and the first line for an offset wins. For
  ''' example, "4,12" redirects slot 4 to 12, while "x,12" becomes offset 0.
  ''' </summary>
  Public Shared Sub ReadRedirectors(ByVal szAppPath As String, ByVal eRecType As ePrinterRecType)
    ClearRedirects(eRecType)
    If szAppPath Is Nothing = False Then
      Dim szFilePath As String = String.Empty
      Select Case eRecType
        Case ePrinterRecType.eKP
          szFilePath = szAppPath & KPREDIRECT_FILENAME
        Case ePrinterRecType.eKV
          szFilePath = szAppPath & KVREDIRECT_FILENAME
      End Select

      If (szFilePath.Length > 0) AndAlso (File.Exists(szFilePath) = True) Then
        Dim objStreamReader As StreamReader = Nothing
        Dim szLine As String = String.Empty
        Dim arrPoints As String()
        Dim lOffset As Integer
        Dim lMapping As Integer
        Dim objOption As cKPKVOptionsRec

        objStreamReader = cUtilities.OpenFileStreamReader(szFilePath)

        If (objStreamReader IsNot Nothing) Then
          Do
            Try
              ' A read error is treated like end of file and ends the loop.
              szLine = objStreamReader.ReadLine
            Catch ex As Exception
              szLine = Nothing
            End Try

            If szLine Is Nothing Then Exit Do

            ' Lines that do not split into exactly two parts, such as "1,2,3" or a blank line, are
            ' skipped.
            arrPoints = szLine.Split(CChar(","))
            If arrPoints.Length = 2 Then
              Try
                lOffset = CInt(arrPoints(0))
              Catch ex As Exception
                lOffset = 0
              End Try
              Try
                lMapping = CInt(arrPoints(1))
              Catch ex As Exception
                lMapping = 0
              End Try

              objOption = New cKPKVOptionsRec
              objOption.m_eRecType = eRecType
              objOption.m_iMapping = lMapping
              objOption.m_iOffset = lOffset

              Select Case eRecType
                Case Is = cKPKVOptions.ePrinterRecType.eKP
                  If m_arrKPRedirects.ContainsKey(lOffset) = False Then
                    m_arrKPRedirects.Add(lOffset, objOption)
                  End If
                Case Is = cKPKVOptions.ePrinterRecType.eKV
                  If m_arrKVRedirects.ContainsKey(lOffset) = False Then
                    m_arrKVRedirects.Add(lOffset, objOption)
                  End If
              End Select

            End If
          Loop

          cUtilities.CloseStreamReader(objStreamReader)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Unlike GetCacheArray, this does not load the cache. It returns Nothing, not an empty list,
  ''' when the cache is unloaded or the type has no records.
  ''' </summary>
  Public ReadOnly Property SortedCache(ByVal eRecType As ePrinterRecType) As SortedList
    Get
      Dim arr As SortedList = Nothing
      If m_Cache IsNot Nothing Then
        For Each objEnum As DictionaryEntry In m_Cache
          Dim objOption As cKPKVOptionsRec = CType(objEnum.Value, cKPKVOptionsRec)
          If objOption.m_eRecType = eRecType Then
            If arr Is Nothing Then
              arr = New SortedList
            End If

            If arr.ContainsKey(objOption.m_iOffset) = False Then
              arr.Add(objOption.m_iOffset, objOption)
            End If
          End If
        Next
      End If
      Return arr
    End Get
  End Property

  ''' <summary>
  ''' Does nothing for an empty key or an unloaded cache.
  ''' </summary>
  Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
    If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
      If m_Cache IsNot Nothing Then
        If m_Cache.Contains(szKey) Then
          m_Cache.Remove(szKey)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Built from the current row in the same "RecType:Offset" form used as the shared cache key.
  ''' </summary>
  Public Overrides ReadOnly Property CacheKey() As String
    Get
      Return CStr(IntValue("RecType")) & ":" & CStr(IntValue("Offset"))
    End Get
  End Property

  ''' <summary>
  ''' Keys are collected first and removed after the loop, because removing from a Hashtable while
  ''' enumerating it throws. The trailing colon in the prefix keeps type 1 from matching keys like
  ''' "11:2".
  ''' </summary>
  Public Sub ClearCache(ByVal eType As ePrinterRecType)
    Dim szKey As String
    Dim arrDeletes As New ArrayList

    If m_Cache IsNot Nothing Then
      For Each objEnum As DictionaryEntry In m_Cache
        szKey = CStr(objEnum.Key)
        If szKey IsNot Nothing AndAlso szKey.StartsWith(CInt(eType) & ":") = True Then
          arrDeletes.Add(szKey)
        End If
      Next
    End If

    ' When the cache is Nothing, arrDeletes is empty, so m_Cache is never touched here.
    For Each szKey In arrDeletes
      If m_Cache.ContainsKey(szKey) Then
        m_Cache.Remove(szKey)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Adds or refreshes the cache entry for the current row. An existing record object is updated in
  ''' place, so references callers already hold see the new values.
  ''' </summary>
  Public Overrides Sub UpdateCache()
    Dim szKey As String = CStr(IntValue("RecType")) & ":" & CStr(IntValue("Offset"))
    Dim objtype As cKPKVOptionsRec

    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    End If

    If m_Cache IsNot Nothing Then
      If m_Cache.ContainsKey(szKey) = True Then
        objtype = CType(m_Cache(szKey), cKPKVOptionsRec)
      Else
        objtype = New cKPKVOptionsRec
        m_Cache.Add(szKey, objtype)
      End If

      objtype.InitFromDatabase(Me)
    End If
  End Sub

  ''' <summary>
  ''' Always lists 16 slots, whether or not rows exist. A mapping of 0 shows "Not Mapped", -1 shows
  ''' "Local Receipt", and any other value shows the device description, or the raw ID if the device
  ''' is not cached. Uses FindCache, so redirects are not reflected.
  ''' </summary>
  Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
    objView.ClearItems()
    MakeFilter(szFilterField, szFilter)

    Dim objListViewItem As RoundedListview.RoundedListViewItem
    Dim objRec As cKPKVOptions.cKPKVOptionsRec
    Dim objPrinter As cPrintersRec
    Dim objPrinters As New cPrinters
    Dim objKitchenVideos As New cKitchenVideo
    Dim objKitchenVideo As cKitchenVideoRec
    Dim szDescription As String

    Select Case lProgNo
      Case Is = cProgramItems.enumProgramOptions.eKPOptions
        For lNo As Integer = 1 To 16
          objRec = FindCache(cKPKVOptions.ePrinterRecType.eKP, lNo)

          objListViewItem = New RoundedListview.RoundedListViewItem
          ' The slot number goes in column 1 and also in ItemData.
          objListViewItem.Item(1, 1) = lNo

          szDescription = "KP " & lNo
          If objRec IsNot Nothing Then
            If objRec.m_iMapping = 0 Then
              szDescription = "KP " & lNo & " - " & "Not Mapped"
            ElseIf objRec.m_iMapping = -1 Then
              szDescription = "KP " & lNo & " - " & "Local Receipt"
            Else
              objPrinter = objPrinters.FindCache(objRec.m_iMapping)
              If objPrinter IsNot Nothing Then
                szDescription = "KP " & lNo & " - " & objPrinter.Description
              Else
                szDescription = "KP " & lNo & " - " & "Printer " & objRec.m_iMapping
              End If
            End If
          End If
          objListViewItem.Item(2, 1) = szDescription

          objListViewItem.ItemData = lNo
          objView.AddItem(objListViewItem)
        Next

      Case Is = cProgramItems.enumProgramOptions.eKVOptions
        For lNo As Integer = 1 To 16
          objRec = FindCache(cKPKVOptions.ePrinterRecType.eKV, lNo)

          objListViewItem = New RoundedListview.RoundedListViewItem
          objListViewItem.Item(1, 1) = lNo

          szDescription = "KV " & lNo
          If objRec IsNot Nothing Then
            If objRec.m_iMapping = 0 Then
              szDescription = "KV " & lNo & " - " & "Not Mapped"
            ElseIf objRec.m_iMapping = -1 Then
              szDescription = "KV " & lNo & " - " & "Local Receipt"
            Else
              objKitchenVideo = objKitchenVideos.FindCache(objRec.m_iMapping)
              If objKitchenVideo IsNot Nothing Then
                szDescription = "KV " & lNo & " - " & objKitchenVideo.Description
              Else
                szDescription = "KV " & lNo & " - " & "Kitchen Video " & objRec.m_iMapping
              End If
            End If
          End If
          objListViewItem.Item(2, 1) = szDescription

          objListViewItem.ItemData = lNo
          objView.AddItem(objListViewItem)
        Next
    End Select
  End Sub

  ''' <summary>
  ''' Holds one row's values in public fields; it has no link back to the shared cache.
  ''' </summary>
  Public Class cKPKVOptionsRec
    Public m_eRecType As ePrinterRecType
    Public m_iOffset As Integer
    Public m_iMapping As Integer
    Public m_iFlags1 As Integer

    ''' <summary>
    ''' Passes the flag's enum value to BitSelected as the bit to test against m_iFlags1.
    ''' </summary>
    Default Public ReadOnly Property GetFlag(ByVal eFlag As eFlags1) As Boolean
      Get
        Return cRecordset.BitSelected(Me.m_iFlags1, CInt(eFlag))
      End Get
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
      Me.m_eRecType = CType(dbRec.IntValue("RecType"), ePrinterRecType)
      Me.m_iOffset = dbRec.IntValue("Offset")
      Me.m_iMapping = dbRec.IntValue("Mapping")
      Me.m_iFlags1 = dbRec.IntValue("Flags1")
    End Sub

    ''' <summary>
    ''' Opens the row by RecType and Offset, inserts it with those keys if none exists, otherwise
    ''' edits it, then writes Mapping and Flags1. Returns False if Open or Update fails. The shared
    ''' cache is not updated here.
    ''' </summary>
    Public Function Update() As Boolean
      Dim objRec As New cKPKVOptions
      Dim bAns As Boolean = False
      If objRec.Open("Select * From " & objRec.TableName & " WHERE RecType=" & CInt(Me.m_eRecType) & " AND Offset=" & Me.m_iOffset, False) = True Then
        If objRec.EOF = True Then
          objRec.AddNew()
          objRec.Fields("RecType") = Me.m_eRecType
          objRec.Fields("Offset") = Me.m_iOffset
        Else
          objRec.Edit()
        End If

        objRec.Fields("Mapping") = Me.m_iMapping
        objRec.Fields("Flags1") = Me.m_iFlags1
        bAns = objRec.Update()
      End If
      objRec.Close()

      Return bAns
    End Function

    ''' <summary>
    ''' Each value is the bit number that GetFlag and InitFlagDescriptions pass on, so reordering
    ''' these members changes which stored bit each flag reads.
    ''' </summary>
    Public Enum eFlags1
      eNone
      eGroupedByCategory
      eConsolidated
      eSeatNumberOrder
      eAlwaysEnabled
      eIgnorePriority
      eOnlySendIfTableOrTab
      eDontPrintCovers
    End Enum

  End Class

End Class
