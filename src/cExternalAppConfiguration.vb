''' <summary>
''' Maps the ExternalAppConfig table, which has one row per external app type and two numeric
''' columns, and keeps a shared cache of decoded records keyed by the app type enum. Cache clears
''' the cache and reloads the whole table in AppType order, calling UpdateCache for each row;
''' UpdateCache creates or reuses a cExterNalAppConfigRec and decodes the current row into it.
''' FindCache loads the cache on its first call and returns Nothing for a type with no row.
''' RemoveCacheRec drops an entry using the string key that CacheKey produces. The first constructor
''' call builds the field, index and program metadata once into shared collections, and every later
''' instance reuses them.
''' </summary>
Public Class cExternalAppConfiguration
  Inherits cRecordset

  ''' <summary>
  ''' Shared by all instances and filled only by the first constructor call, because of the Nothing
  ''' checks in New.
  ''' </summary>
  Private Shared m_FieldInfo As cCollection
  Private Shared m_CollProgramInfo As cCollection
  Private Shared m_CollIndexes As cCollection
  ''' <summary>
  ''' Keyed by the eAppType enum value, not by a string, with a cExterNalAppConfigRec as each value;
  ''' it stays Nothing until Cache or UpdateCache first runs.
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
    MyBase.New()

    TableName = "ExternalAppConfig" : RenvaDexTableName = "ExternalAppConfig"

    If m_CollProgramInfo Is Nothing Then
      m_CollProgramInfo = New cCollection
      AddProg(cProgramItems.enumProgramOptions.eExternalAppConfig, _
              "External App Config", "frmExternalAppConfig", , True, False, False, False, False, True)
    End If

    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField)
      ' AppType stores the eAppType number that the cache, the index and CacheKey all key on.
      AddField("AppType", cFieldInfo.enumdbFieldType.NumericField, , , True, "AppType")
      AddField("EnabledKPs", cFieldInfo.enumdbFieldType.NumericField, , , , "EnabledKPs")
      AddField("EnabledKVs", cFieldInfo.enumdbFieldType.NumericField, , , , "EnabledKVs")
    End If

    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection
      ' Index 1 on AppType supports the ordered full load in Cache.
      AddIndex(1, New String() {"AppType"})
    End If
  End Sub

  ''' <summary>
  ''' Lists the three fixed app types rather than table rows, and the filter and path arguments are
  ''' not used; ItemData holds the enum value, so a selection maps straight to a FindCache key.
  ''' eNONE is not offered.
  ''' </summary>
  Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, _
                                    ByVal lProgNo As cProgramItems.enumProgramOptions, _
                                    ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
    Dim objItem As CustomControl.RoundedListview.RoundedListViewItem

    objView.ClearItems()

    objItem = New CustomControl.RoundedListview.RoundedListViewItem
    objItem(1, 1) = String.Empty : objItem(2, 1) = "API Order"
    objItem.ItemData = cExternalAppConfiguration.cExterNalAppConfigRec.eAppType.eAPIOrder
    objView.AddItem(objItem)

    objItem = New CustomControl.RoundedListview.RoundedListViewItem
    objItem(1, 1) = String.Empty : objItem(2, 1) = "Kiosk"
    objItem.ItemData = cExternalAppConfiguration.cExterNalAppConfigRec.eAppType.eKiosk
    objView.AddItem(objItem)

    objItem = New CustomControl.RoundedListview.RoundedListViewItem
    objItem(1, 1) = String.Empty : objItem(2, 1) = "Web Orders"
    objItem.ItemData = cExternalAppConfiguration.cExterNalAppConfigRec.eAppType.eWebOrder
    objView.AddItem(objItem)
  End Sub

  ''' <summary>
  ''' szKey is the text from CacheKey, so "2" converts back to eKiosk and matches the enum key that
  ''' UpdateCache stored. A Nothing or empty key, or a cache that was never built, does nothing,
  ''' while a non-numeric key makes CInt throw.
  ''' </summary>
  Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
    If Not szKey Is Nothing AndAlso szKey.Length > 0 AndAlso Not m_Cache Is Nothing Then
      Dim eType As cExterNalAppConfigRec.eAppType = CType(CInt(szKey), cExterNalAppConfigRec.eAppType)
      If m_Cache.Contains(eType) Then
        m_Cache.Remove(eType)
      End If
    End If
  End Sub

  Public Overrides ReadOnly Property CacheKey() As String
    Get
      Return CStr(Fields("AppType"))
    End Get
  End Property

  ''' <summary>
  ''' Works on the recordset's current row. An existing object is refreshed in place rather than
  ''' replaced, so callers that already hold it see the new values.
  ''' </summary>
  Public Overrides Sub UpdateCache()
    Dim objRec As cExterNalAppConfigRec
    Dim eType As cExterNalAppConfigRec.eAppType = CType(IntValue("AppType"), cExterNalAppConfigRec.eAppType)

    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    End If

    If Not m_Cache Is Nothing Then
      If m_Cache.ContainsKey(eType) Then
        objRec = CType(m_Cache(eType), cExterNalAppConfigRec)
      Else
        objRec = New cExterNalAppConfigRec
        m_Cache.Add(eType, objRec)
      End If
      objRec.InitFromDatabase(Me)
    End If
  End Sub

  ''' <summary>
  ''' Clearing before reading means that types deleted from the table also leave the cache. Close
  ''' runs even when Open fails.
  ''' </summary>
  Public Overrides Sub Cache()
    If m_Cache Is Nothing Then
      m_Cache = New Hashtable
    Else
      m_Cache.Clear()
    End If

    If Open("Select * from " & TableName & " Order By AppType", True) Then
      Do Until EOF
        UpdateCache()
        MoveNext()
      Loop
    End If
    Close()
  End Sub

  ''' <summary>
  ''' Copies the entries into a SortedList so they enumerate by enum value (eAPIOrder 1, eKiosk 2,
  ''' eWebOrder 3). Returns Nothing, not an empty list, when the cache is unset or empty.
  ''' </summary>
  Public ReadOnly Property SortedCache() As SortedList
    Get
      Dim objList As SortedList = Nothing

      If Not m_Cache Is Nothing Then
        Dim objEntry As DictionaryEntry
        Dim objEnum As IDictionaryEnumerator = m_Cache.GetEnumerator()
        While objEnum.MoveNext()
          objEntry = CType(objEnum.Current, DictionaryEntry)
          If objList Is Nothing Then
            objList = New SortedList
          End If
          objList.Add(objEntry.Key, objEntry.Value)
        End While
      End If

      Return objList
    End Get
  End Property

  ''' <summary>
  ''' Only the first call reads the database. Later changes need Cache or UpdateCache before they
  ''' appear here.
  ''' </summary>
  Public Function FindCache(ByVal iOffset As cExterNalAppConfigRec.eAppType) As cExterNalAppConfigRec
    If m_Cache Is Nothing Then
      Cache()
    End If

    Dim objRec As cExterNalAppConfigRec
    If m_Cache.ContainsKey(iOffset) Then
      objRec = CType(m_Cache(iOffset), cExterNalAppConfigRec)
    Else
      objRec = Nothing
    End If
    Return objRec
  End Function

  Public Class cExterNalAppConfigRec
    ''' <summary>
    ''' Numbered 0 to 3 by declaration order, which is the integer stored in AppType.
    ''' </summary>
    Public Enum eAppType
      eNONE
      eAPIOrder
      eKiosk
      eWebOrder
    End Enum

    Public m_eAppType As eAppType

    Public m_lEnabledKPs As Long
    Public m_lEnabledKVs As Long
    ''' <summary>
    ''' Declared 0 To 16, which gives 17 slots. Only slots 1 to 16 are filled or copied, and slot 0
    ''' is left at False.
    ''' </summary>
    Public m_arrEnabledKPs(0 To 16) As Boolean
    Public m_arrEnabledKVs(0 To 16) As Boolean

    ''' <summary>
    ''' UBound is 16, so each loop copies slots 1 to 16 onto the ECR record and skips index 0. A
    ''' Nothing objEcr does nothing.
    ''' </summary>
    Public Sub UpdateEcrRec(ByRef objEcr As cECRRec)
      Dim lPos As Long

      If Not objEcr Is Nothing Then
        If Not m_arrEnabledKPs Is Nothing Then
          For lPos = 1 To UBound(m_arrEnabledKPs)
            objEcr.EnabledKPs(lPos) = m_arrEnabledKPs(lPos)
          Next
        End If

        If Not m_arrEnabledKVs Is Nothing Then
          For lPos = 1 To UBound(m_arrEnabledKVs)
            objEcr.EnabledKVs(lPos) = m_arrEnabledKVs(lPos)
          Next
        End If
      End If
    End Sub


    ''' <summary>
    ''' Reads the columns of the recordset's current row, so the caller must position it first, as
    ''' Cache does.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
      m_eAppType = dbRec.IntValue("AppType")
      m_lEnabledKPs = dbRec.LongValue("EnabledKPs")
      m_lEnabledKVs = dbRec.LongValue("EnabledKVs")

      ' Slots 1 to 16 are passed individually to ConvertDecimalToFlag together with the stored
      ' number; the KVs value gets the same treatment below.
      ConvertDecimalToFlag(m_lEnabledKPs, _
                            m_arrEnabledKPs(1), m_arrEnabledKPs(2), m_arrEnabledKPs(3), m_arrEnabledKPs(4), m_arrEnabledKPs(5), m_arrEnabledKPs(6), m_arrEnabledKPs(7), m_arrEnabledKPs(8), m_arrEnabledKPs(9), m_arrEnabledKPs(10), _
                            m_arrEnabledKPs(11), m_arrEnabledKPs(12), m_arrEnabledKPs(13), m_arrEnabledKPs(14), m_arrEnabledKPs(15), m_arrEnabledKPs(16))

      ConvertDecimalToFlag(m_lEnabledKVs, _
                            m_arrEnabledKVs(1), m_arrEnabledKVs(2), m_arrEnabledKVs(3), m_arrEnabledKVs(4), m_arrEnabledKVs(5), m_arrEnabledKVs(6), m_arrEnabledKVs(7), m_arrEnabledKVs(8), m_arrEnabledKVs(9), m_arrEnabledKVs(10), _
                            m_arrEnabledKVs(11), m_arrEnabledKVs(12), m_arrEnabledKVs(13), m_arrEnabledKVs(14), m_arrEnabledKVs(15), m_arrEnabledKVs(16))
    End Sub
  End Class


End Class
