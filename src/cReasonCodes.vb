' Manages the ReasonCodes table. Each row is a numbered, described code that belongs to one reason
' type, and the class serves those codes to screens and lookups. The constructor builds the shared
' program, field and index definitions once, registering one maintenance program per reason type,
' each filtered by ReasonType. Cache loads every row into a shared Hashtable keyed "type:number",
' and the Find, sorted-list, count and clear members all work on that single table, so every
' instance sees the same cached data. The delete methods also drop or reload the affected cache
' entries. The list, combo and array fillers query the table directly rather than the cache.
Imports System.Collections
Imports System.Collections.Generic
Imports CustomControl
Imports CustomControl.ComboBoxEx
Imports CustomControl.ListBoxEx
Imports CustomControl.RoundedListview.RoundedListViewItem
Imports CustomControl.RoundedListview

Public Class cReasonCodes
    Inherits cRecordset

    ''' <summary>
    ''' Values are stored as numbers in the ReasonType column and used as the prefix of cache keys,
    ''' so changing a value detaches rows already saved under the old number. eUnknown is 0 and has
    ''' no program registered in New.
    ''' </summary>
    Public Enum eReasonCodes
        eUnknown = 0
        eComp = 1
        eTAJobCodes = 2
        eRefundReasons = 3
        eRoomChargeCodes = 4
        eAdjustmentReasons = 5
        ePaidOut = 6
        eRefusalReasons = 7
        ePaidIn = 8
        eErrorCorrect = 9
        eVoidTransaction = 10
        eMediaRoomChargeCodes = 11
        eCashlessTransaction = 12
        eKPMessages = 13
        eRoomSiteIDS = 14
        eSeatNames = 15
        eNoSaleReasons = 16
        eTrackName = 17
        eTableCourseStatus = 18
        eKVTicketTypes = 19
        ePluQtyAdjustments = 20
        eWastageReasons = 21
    End Enum

#Region " Class Data... "

    ''' <summary>
    ''' Shared by every instance: the field, program and index definitions are built once by the
    ''' first New and reused afterwards.
    ''' </summary>
    Dim Shared m_FieldInfo As cCollection
    Dim Shared m_CollProgramInfo As cCollection
    Dim Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared cache of rows keyed by reason type and number joined with a colon, e.g. type 4 number
    ''' 12 is "4:12". It stays Nothing until Cache or UpdateCache first creates it.
    ''' </summary>
    Dim Shared m_Cache As Hashtable

#End Region
    ''' <summary>
    ''' This property is used to store available recordset indexes
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    ''' <summary>
    ''' This property is used to store available program options
    ''' </summary>
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    ''' <summary>
    ''' This property is used to store available field names
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

   ''' <summary>
   ''' Deletes the rows selected by the program's where clause and returns whether the delete
   ''' succeeded; on failure nothing is removed from the cache.
   ''' </summary>
   Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
      ' Remove the data specified in the objProgInfo class...
      If Execute("Delete From " & TableName & " WHERE " & objProgInfo.szWhereClause, True) Then
         ' Rows deleted here are also dropped from the cache, so cached lookups stop returning
         ' them. A program number with no case here leaves its cached rows in place, so a
         ' program added in New needs a matching case.
         Select Case objProgInfo.ProgramNo
            Case cProgramItems.enumProgramOptions.eCompReasons : ClearCache(eReasonCodes.eComp)
            Case cProgramItems.enumProgramOptions.eTAJobCodes : ClearCache(eReasonCodes.eTAJobCodes)
            Case cProgramItems.enumProgramOptions.eNoSaleReasons : ClearCache(eReasonCodes.eNoSaleReasons)
            Case cProgramItems.enumProgramOptions.eRefundReasons : ClearCache(eReasonCodes.eRefundReasons)
            Case cProgramItems.enumProgramOptions.eRoomChargeCodes : ClearCache(eReasonCodes.eRoomChargeCodes)
            Case cProgramItems.enumProgramOptions.eMediaRoomChargeCodes : ClearCache(eReasonCodes.eMediaRoomChargeCodes)
            Case cProgramItems.enumProgramOptions.eAdjustmentReasons : ClearCache(eReasonCodes.eAdjustmentReasons)
            Case cProgramItems.enumProgramOptions.ePaidOutReasons : ClearCache(eReasonCodes.ePaidOut)
            Case cProgramItems.enumProgramOptions.eRefusalReasons : ClearCache(eReasonCodes.eRefusalReasons)
            Case cProgramItems.enumProgramOptions.ePaidInReasons : ClearCache(eReasonCodes.ePaidIn)
            Case cProgramItems.enumProgramOptions.eErrorCorrectReasons : ClearCache(eReasonCodes.eErrorCorrect)
            Case cProgramItems.enumProgramOptions.eVoidTransactionReasons : ClearCache(eReasonCodes.eVoidTransaction)
            Case cProgramItems.enumProgramOptions.eKPMessages : ClearCache(eReasonCodes.eKPMessages)
            Case cProgramItems.enumProgramOptions.eRoomSiteIDS : ClearCache(eReasonCodes.eRoomSiteIDS)
            Case cProgramItems.enumProgramOptions.eSeatNames : ClearCache(eReasonCodes.eSeatNames)
            Case cProgramItems.enumProgramOptions.eTrackName : ClearCache(eReasonCodes.eTrackName)
            Case cProgramItems.enumProgramOptions.eTableCourseStatus : ClearCache(eReasonCodes.eTableCourseStatus)
            Case cProgramItems.enumProgramOptions.eKVTicketTypes : ClearCache(eReasonCodes.eKVTicketTypes)
            Case cProgramItems.enumProgramOptions.ePluQtyAdjustments : ClearCache(eReasonCodes.ePluQtyAdjustments)
            Case cProgramItems.enumProgramOptions.eWastageReasons : ClearCache(eReasonCodes.eWastageReasons)
         End Select
         Return True
      Else
         Return False
      End If
   End Function

   ''' <summary>
   ''' Sets the table name on every instance, but fills the shared program, field and index
   ''' collections only while each is still Nothing, so later constructions reuse the existing
   ''' definitions.
   ''' </summary>
   Public Sub New()

      ' Initialises class variables...
      TableName = "ReasonCodes"

      If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            ' Each program registered below passes the same ReasonType filter twice, e.g.
            ' ReasonType=1 for complimentary reasons. RenvaDexGetDataPreFetch deletes by, and
            ' InitProgramView filters on, a program's where clause, so each program's data stays
            ' confined to its own reason type.
            AddProg(cProgramItems.enumProgramOptions.eCompReasons, _
                     "Complimentary Reasons", _
                     "frmCompReasons", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eComp, _
                     True, _
                     "ReasonType=" & eReasonCodes.eComp)

            AddProg(cProgramItems.enumProgramOptions.eTAJobCodes, _
                     "ClockIn Job Codes", _
                     "frmTAJobCodes", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eTAJobCodes, _
                     True, _
                     "ReasonType=" & eReasonCodes.eTAJobCodes)

            AddProg(cProgramItems.enumProgramOptions.eRefundReasons, _
                     "Refund Reasons", _
                     "frmRefundReasons", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eRefundReasons, _
                     True, _
                     "ReasonType=" & eReasonCodes.eRefundReasons)

            AddProg(cProgramItems.enumProgramOptions.eRoomChargeCodes, _
                     "Room Charge Codes", _
                     "frmRoomChargeCodes", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eRoomChargeCodes, _
                     True, _
                     "ReasonType=" & eReasonCodes.eRoomChargeCodes)

            AddProg(cProgramItems.enumProgramOptions.eAdjustmentReasons, _
                     "Adjustment Reasons", _
                     "frmAdjustmentReasons", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eAdjustmentReasons, _
                     True, _
                     "ReasonType=" & eReasonCodes.eAdjustmentReasons)

            AddProg(cProgramItems.enumProgramOptions.ePaidOutReasons, _
                     "Paid Out Reasons", _
                     "frmPaidOutReasons", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.ePaidOut, _
                     True, _
                     "ReasonType=" & eReasonCodes.ePaidOut)

            AddProg(cProgramItems.enumProgramOptions.eRefusalReasons, _
                     "Refusal Reasons", _
                     "frmRefusalReasons", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eRefusalReasons, _
                     True, _
                     "ReasonType=" & eReasonCodes.eRefusalReasons)

            AddProg(cProgramItems.enumProgramOptions.ePaidInReasons, _
                     "Paid In Reasons", _
                     "frmPaidInReasons", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.ePaidIn, _
                     True, _
                     "ReasonType=" & eReasonCodes.ePaidIn)

            AddProg(cProgramItems.enumProgramOptions.eErrorCorrectReasons, _
                     "Error Correct Reasons", _
                     "frmErrorCorrectReasons", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eErrorCorrect, _
                     True, _
                     "ReasonType=" & eReasonCodes.eErrorCorrect)

            AddProg(cProgramItems.enumProgramOptions.eVoidTransactionReasons, _
                     "Void Transaction Reasons", _
                     "frmVoidTransactionReasons", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eVoidTransaction, _
                     True, _
                     "ReasonType=" & eReasonCodes.eVoidTransaction)

            AddProg(cProgramItems.enumProgramOptions.eMediaRoomChargeCodes, _
                     "Media Room Charge Codes", _
                     "frmRoomMediaChargeCodes", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eMediaRoomChargeCodes, _
                     True, _
                     "ReasonType=" & eReasonCodes.eMediaRoomChargeCodes)

            AddProg(cProgramItems.enumProgramOptions.eKPMessages, _
                     "KP Messages", _
                     "frmKPMessages", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eKPMessages, _
                     True, _
                     "ReasonType=" & eReasonCodes.eKPMessages)

            AddProg(cProgramItems.enumProgramOptions.eRoomSiteIDS, _
                     "Room Site IDS", _
                     "frmRoomSiteIDS", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eRoomSiteIDS, _
                     True, _
                     "ReasonType=" & eReasonCodes.eRoomSiteIDS)

            AddProg(cProgramItems.enumProgramOptions.eSeatNames, _
                     "Seat Names", _
                     "frmSeatNames", 0, True, False, True, True, False, True, True, False, _
                     "ReasonType=" & eReasonCodes.eSeatNames, _
                     True, _
                     "ReasonType=" & eReasonCodes.eSeatNames)

            AddProg(cProgramItems.enumProgramOptions.eNoSaleReasons, _
               "No Sale Reasons", _
               "frmNoSaleReasons", 0, True, False, True, True, False, True, True, False, _
               "ReasonType=" & eReasonCodes.eNoSaleReasons, _
               True, _
               "ReasonType=" & eReasonCodes.eNoSaleReasons)

            AddProg(cProgramItems.enumProgramOptions.eTrackName, _
               "Track Names", _
               "frmTrackNames", 0, True, False, True, True, False, True, True, False, _
               "ReasonType=" & eReasonCodes.eTrackName, _
               True, _
               "ReasonType=" & eReasonCodes.eTrackName)

            AddProg(cProgramItems.enumProgramOptions.eTableCourseStatus, _
               "Table Course Status", _
               "frmTableStatusCodes", 15, True, False, True, True, False, True, True, False, _
               "ReasonType=" & eReasonCodes.eTableCourseStatus, _
               True, _
               "ReasonType=" & eReasonCodes.eTableCourseStatus)

            AddProg(cProgramItems.enumProgramOptions.eKVTicketTypes, _
               "KV Ticket Types", _
               "frmKVTicketTypes", 255, True, False, True, True, False, True, True, False, _
               "ReasonType=" & eReasonCodes.eKVTicketTypes, _
               True, _
               "ReasonType=" & eReasonCodes.eKVTicketTypes)

            AddProg(cProgramItems.enumProgramOptions.ePluQtyAdjustments, _
               "PLU Qty Adjustments", _
               "frmPluQtyAdjustments", 0, True, False, True, True, False, True, True, False, _
               "ReasonType=" & eReasonCodes.ePluQtyAdjustments, _
               True, _
               "ReasonType=" & eReasonCodes.ePluQtyAdjustments)

         AddProg(cProgramItems.enumProgramOptions.eWastageReasons, _
            "Wastage Reasons", _
            "frmWastageReasons", 0, True, False, True, True, False, True, True, False, _
            "ReasonType=" & eReasonCodes.eWastageReasons, _
            True, _
            "ReasonType=" & eReasonCodes.eWastageReasons)


      End If

      ' ID is the key field; each remaining definition maps a column to a field of the same name.
      If m_FieldInfo Is Nothing Then
         m_FieldInfo = New cCollection

         ' Add basic info...
         AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)

         ' Add additional info...
         AddField("ReasonType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReasonType")
         AddField("ReasonNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "ReasonNo")
         AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
         AddField("ItemData", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "ItemData")
         AddField("Flags1", cFieldInfo.enumdbFieldType.Int, 0, 0, False, "Flags1")
         AddField("Flags2", cFieldInfo.enumdbFieldType.Int, 0, 0, False, "Flags2")

         AddField("Disabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "Disabled")

         AddField("ItemData2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "ItemData2")
      End If

      ' Index 2 on ReasonType and ReasonNo matches the lookups in UpdateReason, DeleteReason and
      ' Find, which select by both columns. Index 1 matches whole-type queries such as
      ' DeleteReasons and the list fillers.
      If m_CollIndexes Is Nothing Then
         m_CollIndexes = New cCollection
         AddIndex(1, New String() {"ReasonType"}, False)
         AddIndex(2, New String() {"ReasonType", "ReasonNo"}, False)
      End If
   End Sub

   '********************************************************************
   '* This function will be called to download all records to the PC...
   '********************************************************************

   Public Overrides Sub Cache()
      ' Clears cache...
      If m_Cache Is Nothing Then
         ' Reuses the existing Hashtable when there is one, so the shared cache is emptied in
         ' place rather than replaced.
         m_Cache = New Hashtable
      Else
         m_Cache.Clear()
      End If

      ' Recache recordset data...
      If Open("Select * from ReasonCodes order by ReasonType,ReasonNo", True) Then
         ' Rows arrive ordered by type and number, and UpdateCache builds each key from the
         ' current row. That order does not survive in the Hashtable, which is why the getters
         ' sort again.
         While EOF = False
            UpdateCache()
            MoveNext()
         End While
      End If
      ' Close runs whether or not Open succeeded. If Open fails, the cache is left empty but not
      ' Nothing, so callers that test for Nothing will not reload it.
      Close()
   End Sub

    ''' <summary>
    ''' Loads the cache on first use and always returns a SortedList, empty when no row of the type
    ''' is cached; disabled records are included. Keys are m_lCodeNo, so enumerating gives ascending
    ''' code order, and a second record with the same number is skipped instead of raising.
    ''' </summary>
    Function GetCacheArray(ByVal eReasonType As eReasonCodes) As SortedList
        ' Returns the cached records of the given type sorted by number...
        Dim arrList As System.Collections.SortedList

        If m_Cache Is Nothing Then Cache()

        arrList = New SortedList

        Dim Rec As cReasonCodesRec = Nothing
        If m_Cache IsNot Nothing Then
            For Each keyPair As DictionaryEntry In m_Cache
                Rec = CType(keyPair.Value, cReasonCodesRec)
                If Rec IsNot Nothing Then
                    If Rec.m_eReasonType = eReasonType Then
                        If arrList.ContainsKey(Rec.m_lCodeNo) = False Then arrList.Add(Rec.m_lCodeNo, Rec)
                    End If
                End If
            Next
        End If

        Return arrList

    End Function

   ''' <summary>
   ''' Upserts one reason by type and number. It opens the row for writing, adds a new row carrying
   ''' the type and number when none exists, and otherwise edits the found row. Returns False when
   ''' Open fails.
   ''' </summary>
   Function UpdateReason(ByVal eReasonType As eReasonCodes, _
                         ByVal lReasonNo As Int64, _
                         ByVal szDescription As String, _
                         ByVal bDisabled As Boolean _
                         ) As Boolean
      Dim bRetVal As Boolean = False

      If Open("Select * From ReasonCodes Where ReasonType=" & eReasonType & " And ReasonNo=" & lReasonNo, False) Then
         If EOF Then
            AddNew()
            Fields("ReasonType") = eReasonType
            Fields("ReasonNo") = lReasonNo
         Else
            Edit()
         End If

         ' The description is trimmed before saving, so "  Void " is stored as "Void". ItemData,
         ' ItemData2 and the flag columns are not assigned here.
         Fields("Description") = Trim(szDescription)
         Fields("Disabled") = bDisabled

         ' When the trimmed text and the flag equal what is stored, no write happens and the call
         ' still reports success.
         If DataHasChanged Then
            bRetVal = Update()
         Else
            bRetVal = True
         End If

      End If
      Close()

      Return bRetVal

   End Function

   ''' <summary>
   ''' Deletes one reason and, only if the delete succeeds, removes its "type:number" key from the
   ''' cache; e.g. type 3 number 7 removes "3:7". A failed delete returns False and leaves the cache
   ''' as it was.
   ''' </summary>
   Function DeleteReason(ByVal eReasonType As eReasonCodes, _
                         ByVal lReasonNo As Int64) As Boolean
      Dim bRetVal As Boolean = False

      If Execute("Delete From ReasonCodes Where ReasonType=" & eReasonType & " And ReasonNo=" & lReasonNo, True) Then

         bRetVal = True

         ' Remove from cache also...
         Dim szFoundKey As String = eReasonType & ":" & lReasonNo
         If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(szFoundKey) Then
            m_Cache.Remove(szFoundKey)
         End If

      End If
      Close()

      Return bRetVal
   End Function

   ''' <summary>
   ''' Deletes every reason of one type. On success it drops that type's cache keys and then reloads
   ''' the whole cache from the database, so entries of all other types are refreshed too.
   ''' </summary>
   Function DeleteReasons(ByVal eReasonType As eReasonCodes) As Boolean
      Dim bRetVal As Boolean = False

      ' Remove records...
      If Execute("Delete From ReasonCodes Where ReasonType=" & eReasonType, True) Then

         bRetVal = True

         ' Remove from cache as well...
         ClearCache(eReasonType)

         ' Recache items...
         Cache()

      End If
      Close()

      Return bRetVal
   End Function

   ''' <summary>
   ''' Default property, so objCodes(eType) gives this count. It reads the cache as it stands and
   ''' does not load it, so it returns 0 before Cache has run. Disabled records are not counted.
   ''' </summary>
   Default ReadOnly Property CacheCount(ByVal eReasonType As eReasonCodes) As Integer

      Get
         ' Counts the enabled cached records of the given type...
         Dim Rec As cReasonCodesRec = Nothing

         Dim lRecCount As Integer = 0

         If m_Cache IsNot Nothing Then
            For Each keyPair As DictionaryEntry In m_Cache
               Rec = CType(keyPair.Value, cReasonCodesRec)
               If Rec.m_bDisabled = False AndAlso Rec.m_eReasonType = eReasonType Then
                  lRecCount += 1
               End If
            Next
         End If

         Return lRecCount

      End Get

   End Property


   ''' <summary>
   ''' Loads the cache on first use, then looks up the key built from type and number; e.g.
   ''' eRefundReasons and 7 give "3:7". Returns Nothing when no such record is cached. The second
   ''' argument is the reason number, not a position.
   ''' </summary>
   Function FindCache(ByVal eReasonType As eReasonCodes, ByVal lOffset As Int64) As cReasonCodesRec
      ' Finds a particular ReasonCodes record in the cache...
      Dim szKey As String
      Dim Rec As cReasonCodesRec = Nothing

      If m_Cache Is Nothing Then Cache()

      szKey = eReasonType & ":" & lOffset

      If m_Cache.ContainsKey(szKey) Then
         Rec = CType(m_Cache(szKey), cReasonCodesRec)
      Else
         Rec = Nothing
      End If

      Return Rec
   End Function

   ''' <summary>
   ''' Hashtable enumeration order is not defined, so the record returned is the first match the
   ''' enumeration reaches, not necessarily the lowest number; GetCacheArray gives number order.
   ''' Returns Nothing when the type has no cached record.
   ''' </summary>
   Function FindFirstCache(ByVal eReasonType As eReasonCodes) As cReasonCodesRec
      ' Finds the first cached ReasonCodes record of the given type...
      Dim Rec As cReasonCodesRec = Nothing

      If m_Cache Is Nothing Then Cache()
      If m_Cache IsNot Nothing Then
         For Each keyPair As DictionaryEntry In m_Cache
            Rec = CType(keyPair.Value, cReasonCodesRec)
            If Rec.m_eReasonType = eReasonType Then Return Rec
         Next
      End If

      Return Nothing
   End Function

   ''' <summary>
   ''' Unlike GetCacheArray, this does not load the cache. It returns Nothing rather than an empty
   ''' list when the cache is unloaded or no record qualifies, so callers must test for Nothing.
   ''' With bIncludeDisabled False, disabled records are left out.
   ''' </summary>
   ReadOnly Property SortedCache(ByVal eReasonType As eReasonCodes, ByVal bIncludeDisabled As Boolean) As SortedList
      Get
         ' Returns a list of cached records sorted by number...
         Dim arrList As SortedList = Nothing

         If m_Cache IsNot Nothing Then
            Dim Rec As cReasonCodesRec = Nothing
            For Each keyPair As DictionaryEntry In m_Cache
               Rec = CType(keyPair.Value, cReasonCodesRec)

               ' Check if this record matches the specified type...
               If Rec.m_eReasonType = eReasonType Then

                  Dim bAdd As Boolean
                  If bIncludeDisabled Then
                     bAdd = True
                  Else
                     If Rec.m_bDisabled = True Then
                        bAdd = False
                     Else
                        bAdd = True
                     End If
                  End If

                  If bAdd Then
                     If arrList Is Nothing Then arrList = New SortedList

                     arrList.Add(Rec.m_lCodeNo, Rec)
                  End If

               End If
            Next
         End If

         Return arrList

      End Get
   End Property

   ''' <summary>
   ''' Removes one entry by its full "type:number" key. A Nothing or empty key, an unloaded cache
   ''' and an absent key are all ignored.
   ''' </summary>
   Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
      If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
         If m_Cache IsNot Nothing AndAlso m_Cache.Contains(szKey) Then
            m_Cache.Remove(szKey)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Builds the current row's cache key in the same "type:number" form UpdateCache uses, e.g.
   ''' "4:12", so it can be passed to RemoveCacheRec.
   ''' </summary>
   Public Overrides ReadOnly Property CacheKey() As String
      Get
         Return Fields("ReasonType") & ":" & Fields("ReasonNo")
      End Get
   End Property

   ''' <summary>
   ''' Removes every cached record of one type. Keys are collected first and removed after the loop,
   ''' because removing from a Hashtable while enumerating it invalidates the enumerator.
   ''' </summary>
   Public Sub ClearCache(ByVal eType As eReasonCodes)
      Dim szDelKeys As New ArrayList
      Dim szKey As String

      If m_Cache IsNot Nothing Then
         For Each keyPair As DictionaryEntry In m_Cache
            szKey = CStr(keyPair.Key)
            ' The colon keeps the prefix exact: clearing type 1 matches "1:5" but not "12:5" or
            ' "14:3".
            If szKey IsNot Nothing AndAlso szKey.StartsWith(eType & ":") Then
               ' Add key to array of keys to remove...
               szDelKeys.Add(szKey)
            End If
         Next
      End If

      ' Remove from cache...
      For Each szKey In szDelKeys
         ' If the cache was never loaded, the key list is empty and this loop does nothing.
         If m_Cache.ContainsKey(szKey) Then m_Cache.Remove(szKey)
      Next
   End Sub

   ''' <summary>
   ''' Caches the current row, so the recordset must be positioned on a row, as Cache ensures while
   ''' walking its results. Creates the shared Hashtable if needed.
   ''' </summary>
   Public Overrides Sub UpdateCache()
      ' Updates cache with record data...
      Dim Rec As cReasonCodesRec
      Dim szKey As String

      szKey = Fields("ReasonType") & ":" & Fields("ReasonNo")
      If m_Cache Is Nothing Then m_Cache = New Hashtable


      If m_Cache IsNot Nothing Then
         ' An existing record object for the key is reused and passed to InitFromDatabase again,
         ' so references already handed out by FindCache or the sorted lists keep pointing at the
         ' cached object.
         If m_Cache.ContainsKey(szKey) Then
            Rec = CType(m_Cache(szKey), cReasonCodesRec)
         Else
            Rec = New cReasonCodesRec
            m_Cache.Add(szKey, Rec)
         End If

         Rec.InitFromDatabase(Me)
      End If
   End Sub

   ''' <summary>
   ''' Opens the rows of one type ordered by number and reports whether at least one was found,
   ''' leaving the recordset open on the first row for the caller to read and Close. A reason number
   ''' of 0 or below, such as the -1 the fillers pass, selects the whole type. For example, type 3
   ''' and number 7 gives WHERE ReasonType = 3 AND ReasonNo = 7.
   ''' </summary>
   Public Function Find(ByVal eReasonType As eReasonCodes, _
                        ByVal lReasonNo As Int64, _
                        ByVal bReadOnly As Boolean) As Boolean
      ' Finds the reason codes of the given type...
      Dim szSQL As String = ""
      Dim bResult As Boolean

      szSQL = "Select * From " & TableName
      szSQL &= " WHERE ReasonType = " & eReasonType
      If lReasonNo > 0 Then szSQL &= " AND ReasonNo = " & lReasonNo
      szSQL &= " ORDER BY ReasonNo"

      If Open(szSQL, bReadOnly) Then
         bResult = Not EOF
      Else
         bResult = False
      End If

      Return bResult
   End Function

   ''' <summary>
   ''' Fills a two-column list with the enabled reasons of one type, read from the table rather than
   ''' the cache, and returns how many were added. Rows numbered 0, disabled rows and, when
   ''' bIgnoreBlankDesc is set, rows with a blank description are skipped.
   ''' </summary>
   Public Function InitListView(ByVal objView As RoundedListview, _
                                ByVal eReasonType As eReasonCodes, _
                                ByVal bIgnoreBlankDesc As Boolean, _
                                ByVal objTransItem As cTransItem _
                                ) As Int64
      ' Initialises the listview...
      Dim lCount As Int64 = 0
      Dim objItem As RoundedListViewItem

      ' Columns are added and items cleared before the query, so the view is reset even when Open
      ' fails and the method returns 0.
      objView.AddCol(1, 1, 60, StringAlignment.Near)
      objView.AddCol(2, 1, 400, StringAlignment.Near)
      objView.ClearItems()

      Dim szSQL As String = "SELECT ReasonNo,Description,ItemData,Disabled FROM " & TableName
      Dim lReasonType As Int32 = eReasonType
      Dim szDesc As String = String.Empty

      ' Setup SQL...
      szSQL &= " WHERE ReasonType=" & lReasonType

      If Open(szSQL & " ORDER BY ReasonNo", False) Then
         While EOF = False

            If CLng(Fields("ReasonNo")) > 0 Then
               szDesc = CStr(Fields("Description"))

               Dim bAdd As Boolean = True
               If bIgnoreBlankDesc AndAlso szDesc.Length = 0 Then bAdd = False
               If CBool(Fields("Disabled")) Then bAdd = False


               ' Only complimentary reasons are checked against the transaction item. An ItemData
               ' of 3 is kept only when objTransItem.UsesBasket(3) is True, while an ItemData of 0
               ' or a missing item keeps the reason.
               If bAdd AndAlso eReasonType = eReasonCodes.eComp AndAlso objTransItem IsNot Nothing Then
                  If CLng(Fields("ItemData")) > 0 Then
                     If objTransItem.UsesBasket(CLng(Fields("ItemData"))) = False Then
                        ' This complimentary reason is not allowed on this item because it does not accept the basket type...
                        bAdd = False
                     End If
                  End If
               End If

               If bAdd Then
                  objItem = New RoundedListViewItem

                  ' Column 1 shows the number and column 2 the description. The same number and
                  ' text are also kept in ItemData and ItemData2, so the selection can be read
                  ' back without another query.
                  objItem(1, 1) = Fields("ReasonNo")
                  objItem(2, 1) = szDesc

                  ' Set as itemdata...
                  objItem.ItemData = Fields("ReasonNo")
                  objItem.ItemData2 = szDesc

                  objView.AddItem(objItem)

                  lCount += 1

               End If

            End If

            MoveNext()
         End While
      End If
      Close()

      Return lCount
   End Function

  ''' <summary>
  ''' Lists adjustment reasons that have a description, without reading the Disabled column, and
  ''' returns the count added. With lAdjustmentNo 0 every such reason is listed; with 5, a reason
  ''' whose LongItemData is 0 or 5 is kept and one with 7 is dropped.
  ''' </summary>
  Public Function InitAdjustmentListView(ByVal objView As RoundedListview, _
                                       ByVal lAdjustmentNo As Int64) As Int64
      ' Initialises the listview...
      Dim lCount As Int64 = 0
      Dim objItem As RoundedListViewItem

      objView.AddCol(1, 1, 60, StringAlignment.Near)
      objView.AddCol(2, 1, 400, StringAlignment.Near)
      objView.ClearItems()

      Dim szSQL As String = "SELECT ReasonNo,Description FROM " & TableName
      Dim lReasonType As Int32 = eReasonCodes.eAdjustmentReasons
      Dim szDesc As String = String.Empty

      Dim bAdd As Boolean
      ' One record object is reused for every row. It is passed to InitFromDatabase for each row
      ' that has a description, before its LongItemData is tested.
      Dim adjustRec As cReasonCodesRec = New cReasonCodesRec

      ' Setup SQL...
      szSQL &= " WHERE ReasonType=" & lReasonType

      If Open(szSQL & " ORDER BY ReasonNo", False) Then
         While EOF = False

            If Fields("ReasonNo") > 0 Then
               szDesc = Fields("Description")

               bAdd = True
               If szDesc.Length = 0 Then bAdd = False

               If bAdd Then
                  adjustRec.InitFromDatabase(Me)
                  ' if the lAdjustmentNo is non-zero, only add those that have a matching itemdata
                  If lAdjustmentNo > 0 Then
                     If adjustRec.LongItemData > 0 AndAlso adjustRec.LongItemData <> lAdjustmentNo Then
                        bAdd = False
                     End If
                  End If
               End If

               If bAdd Then
                  objItem = New RoundedListViewItem

                  objItem(1, 1) = Fields("ReasonNo")
                  objItem(2, 1) = szDesc

                  ' Set as itemdata...
                  objItem.ItemData = Fields("ReasonNo")
                  objItem.ItemData2 = szDesc

                  objView.AddItem(objItem)

                  lCount += 1

               End If

            End If

            MoveNext()
         End While
      End If
      Close()

      Return lCount
   End Function

   ''' <summary>
   ''' Fills the combo with every row of the type in number order, disabled ones included. When
   ''' szNoneText is not empty, a none entry numbered 0 comes first.
   ''' </summary>
   Public Sub InitCombo(ByVal eReasonType As eReasonCodes, ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
      ' Initialises the combo...
      Dim objItem As ComboBoxExItem

      objCombo.Items.Clear()
      objCombo.AddCol(1, 25)
      objCombo.AddCol(2, 200)

      ' Add none item...
      If szNoneText <> "" Then
         objItem = New ComboBoxExItem
         objItem(1) = 0
         objItem(2) = szNoneText
         objItem.ItemData = 0

         objCombo.Items.Add(objItem)
      End If

      ' Passing -1 makes Find select the whole type; when Find reports no rows, the recordset is
      ' still closed below.
      If Find(eReasonType, -1, True) Then
         While EOF = False

            objItem = New ComboBoxExItem

            objItem(1) = Fields("ReasonNo")
            objItem(2) = Fields("Description")

            ' Set as itemdata...
            objItem.ItemData = Fields("ReasonNo")

            objCombo.Items.Add(objItem)

            MoveNext()
         End While
      End If
      Close()
   End Sub

   ''' <summary>
   ''' Same filling as the ComboBoxEx overload but for ComboBoxEx2; keep the two in step when
   ''' changing either.
   ''' </summary>
   Public Sub InitCombo(ByVal eReasonType As eReasonCodes, ByRef objCombo As ComboBoxEx2, ByVal szNoneText As String)
      ' Initialises the combo...
      Dim objItem As ComboBoxExItem

      objCombo.Items.Clear()
      objCombo.AddCol(1, 25)
      objCombo.AddCol(2, 200)

      ' Add none item...
      If szNoneText <> "" Then
         objItem = New ComboBoxExItem
         objItem(1) = 0
         objItem(2) = szNoneText
         objItem.ItemData = 0

         objCombo.Items.Add(objItem)
      End If

      If Find(eReasonType, -1, True) Then
         While EOF = False

            objItem = New ComboBoxExItem

            objItem(1) = Fields("ReasonNo")
            objItem(2) = Fields("Description")

            ' Set as itemdata...
            objItem.ItemData = Fields("ReasonNo")

            objCombo.Items.Add(objItem)

            MoveNext()
         End While
      End If
      Close()
   End Sub

   ''' <summary>
   ''' Builds single-column items in an ArrayList instead of a control: column 1 holds the
   ''' description and ItemData holds the number as Long, with the optional none entry at ItemData 0
   ''' first. The caller's list is cleared first, so its existing items are lost.
   ''' </summary>
   Public Sub InitArray(ByVal eReasonType As eReasonCodes, ByRef arrItems As ArrayList, ByVal szNoneText As String)
      ' Initialises the array...
      Dim objItem As ComboBoxExItem

      arrItems.Clear()

      ' Add none item...
      If szNoneText <> "" Then
         objItem = New ComboBoxExItem
         objItem(1) = szNoneText
         objItem.ItemData = 0

         arrItems.Add(objItem)
      End If

      If Find(eReasonType, -1, True) Then
         While EOF = False

            objItem = New ComboBoxExItem

            objItem(1) = CStr(Fields("Description"))

            ' Set as itemdata...
            objItem.ItemData = CLng(Fields("ReasonNo"))

            arrItems.Add(objItem)

            MoveNext()
         End While
      End If
      Close()
   End Sub

   ''' <summary>
   ''' Lists rows for the program screen. MakeFilter's clause from szFilterField and szFilter is
   ''' combined with the where clause of each registered program whose number is lProgNo. If
   ''' MakeFilter returns an empty string, this yields " WHERE ReasonType=3" for refund reasons;
   ''' otherwise AND is added after MakeFilter's text.
   ''' </summary>
   Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
      Dim objItem As RoundedListViewItem
      Dim objProgInfo As cRecordset.cProgInfo
      Dim szWhere As String
      Dim szOrderBy As String

      ' Initialises the listview...
      objView.ClearItems()

      szWhere = MakeFilter(szFilterField, szFilter)

      ' Add with program defined...
      For Each objProgInfo In m_CollProgramInfo.Items
         If objProgInfo.ProgramNo = lProgNo Then
            If szWhere.Length = 0 Then szWhere &= " WHERE " Else szWhere &= " AND "
            szWhere &= objProgInfo.szWhereClause
         End If
      Next

      szOrderBy = "ReasonNo"

      If Open("SELECT ReasonNo,Description FROM " & TableName & szWhere & " ORDER BY " & szOrderBy, True) Then
         While EOF = False
            ' Rows numbered 0 are not listed. Close is only reached when Open succeeds.
            If Fields(szOrderBy) > 0 Then
               objItem = New RoundedListViewItem

               objItem(1, 1) = Fields(szOrderBy)
               objItem(2, 1) = Fields("Description")

               ' Set as itemdata...
               objItem.ItemData = Fields(szOrderBy)

               objView.AddItem(objItem)
            End If
            MoveNext()
         End While
         Close()
      End If
   End Sub

   ''' <summary>
   ''' Lists the numbers and descriptions of all reason types together, with no ReasonType filter
   ''' and disabled rows included, so numbers from different types can repeat in the list. Rows
   ''' numbered 0 are skipped, and Close is only reached when Open succeeds.
   ''' </summary>
   Public Sub InitListView(ByVal objView As ListBoxEx)
      ' Initialises the listview...
      Dim objItem As ListBoxExItem

      objView.Items.Clear()

      If Open("SELECT ReasonNo,Description FROM " & TableName & " ORDER BY ReasonNo", False) Then
         While EOF = False

            If Fields("ReasonNo") > 0 Then
               objItem = New ListBoxExItem

               objItem(1, 1) = Fields("ReasonNo")
               objItem(2, 1) = Fields("Description")

               ' Set as itemdata...
               objItem.ItemData = Fields("ReasonNo")

               objView.Items.Add(objItem)
            End If

            MoveNext()
         End While
         Close()
      End If
   End Sub

End Class
