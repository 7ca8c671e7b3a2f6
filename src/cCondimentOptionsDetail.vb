' Maps the CondimentOptionsDetail table and keeps a Shared, in-memory, three-level cache of its
' rows: by Offset, then SectionNo, then a padded row/button key. Cache reads the whole table and
' hands each row to UpdateCache. UpdateCache turns the row into a cCondimentOptionsDetailRec and
' files it under the nested cCondimentOptionsDetCache and cCollSectionRec lists. FindCache loads
' the table on first use, so lookups need no earlier call. DeleteDet and RemoveCacheRec remove
' entries from the cache. Field, program and index descriptions and the cache are Shared, so every
' instance sees the same data.
Imports CustomControl

Public Class cCondimentOptionsDetail
       Inherits cRecordset
       ''' <summary>
       ''' Filled once, by whichever instance is constructed first; later constructors find it
       ''' non-null and reuse it.
       ''' </summary>
       Private Shared m_FieldInfo As cCollection
       ''' <summary>
       ''' Maps a boxed Long Offset to its cCondimentOptionsDetCache. Lookups must also pass a Long,
       ''' because a boxed Integer with the same value is a different Hashtable key. It stays
       ''' Nothing until Cache, UpdateCache or FindCache creates it.
       ''' </summary>
       Private Shared m_Cache As Hashtable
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
           ' TableName is set for every instance, but the Shared descriptions below are built only
           ' when still Nothing.
           TableName = "CondimentOptionsDetail"

           If m_CollProgramInfo Is Nothing Then
               m_CollProgramInfo = New cCollection
               AddProg(cProgramItems.enumProgramOptions.eCondimentOptions, "PLU Options", "frmPLUOptionsSetup", 0, True, True, False, True, True, True, False, False, String.Empty, False, String.Empty)
           End If

           If m_FieldInfo Is Nothing Then
               m_FieldInfo = New cCollection
               AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
               AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
               AddField("SectionNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
               AddField("RowNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
               AddField("ButtonNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
               AddField("KeyText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, String.Empty)
               AddField("KeyColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
               AddField("KeyOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
               AddField("KeysRight", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
               AddField("FontFamily", cFieldInfo.enumdbFieldType.nVarCharField, 0, 35, False, String.Empty)
               AddField("FontSize", cFieldInfo.enumdbFieldType.NumericField, 2, 6, False, String.Empty)
               AddField("FontBold", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
               AddField("TextColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
               AddField("BtnImagePos", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
               AddField("ImageFileName", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, String.Empty)
               AddField("Factor", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
               AddField("Modifier", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
               AddField("IsDefault", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
               AddField("GroupGUID", cFieldInfo.enumdbFieldType.VarCharField, 0, 34, False, String.Empty)
               AddField("FactorPrice", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
               AddField("Flags1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
           End If

           If m_CollIndexes Is Nothing Then
               m_CollIndexes = New cCollection
               Dim arrFields() As String
               ' Index 1 covers the same four columns that Cache sorts by and the nested cache is
               ' keyed by. Index 2 covers Offset alone, the only column DeleteDet filters on.
               arrFields = New String() {"Offset", "SectionNo", "RowNo", "ButtonNo"}
               AddIndex(1, arrFields, False)

               arrFields = New String() {"Offset"}
               AddIndex(2, arrFields, False)
           End If
       End Sub

       ''' <summary>
       ''' Deletes every row for one Offset and then drops that Offset from the cache. It returns
       ''' True only when Execute succeeds; on failure the cache is left untouched.
       ''' </summary>
       Public Function DeleteDet(ByVal lOffset As Long) As Boolean
           DeleteDet = False
           If Execute("Delete From " & TableName & " Where Offset=" & lOffset, True) Then
               DeleteDet = True
               Dim objOptionMenu As cCondimentOptionsDetCache
               ' On a cold cache, FindCache reloads the whole table first. The rows just deleted
               ' are then absent, so Nothing comes back and no cache work is done.
               objOptionMenu = FindCache(lOffset)
               If objOptionMenu IsNot Nothing Then
                   objOptionMenu.ClearAll()
                   ' m_Cache cannot be Nothing here, because FindCache has already built it.
                   If m_Cache.ContainsKey(lOffset) Then
                       m_Cache.Remove(lOffset)
                   End If
               End If
           End If
       End Function

       ''' <summary>
       ''' Empties the Hashtable but keeps it, so FindCache will not reload; lookups return Nothing
       ''' until Cache or UpdateCache fills it again.
       ''' </summary>
       Public Sub ClearCache()
           If m_Cache IsNot Nothing Then
               m_Cache.Clear()
           End If
       End Sub
       ''' <summary>
       ''' Rebuilds the cache from scratch. Close runs even when Open fails, and in that case the
       ''' cache is left empty.
       ''' </summary>
       Public Overrides Sub Cache()
           If m_Cache Is Nothing Then
               m_Cache = New Hashtable
           Else
               m_Cache.Clear()
           End If
           ' Rows come sorted by offset, section, row and button. The SortedLists below would
           ' order them anyway, and the order has no other effect.
           If Open("Select * from " & TableName & " Order by Offset,SectionNo,RowNo,ButtonNo", True) Then
               Do While Not EOF
                   ' UpdateCache reads the recordset's current row, so it must run before
                   ' MoveNext.
                   UpdateCache()
                   MoveNext()
               Loop
           End If
           Close()
       End Sub

       ''' <summary>
       ''' Only the Offset text, for example "12", with no section, row or button parts.
       ''' </summary>
       Public Overrides ReadOnly Property CacheKey() As String
           Get
               Return CStr(Fields("Offset"))
           End Get
       End Property

       ''' <summary>
       ''' Expects "Offset,Section,Row,Button", for example "12,3,0,5", which removes row 0, button
       ''' 5 of section 3 under offset 12. Any other number of parts leaves all four at 0 and so
       ''' targets offset 0, section 0, row 0, button 0. A non-numeric part makes CLng throw.
       ''' </summary>
       Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
           Dim bits() As String
           bits = szKey.Split(CChar(","))
           Dim lOffset, lSectionNo, lRowNo, lButtonNo As Long
           lOffset = 0
           lSectionNo = 0
           lRowNo = 0
           lButtonNo = 0
           ' Passing -1 for both row and button, as in "12,3,-1,-1", clears every button in that
           ' section (see cCollSectionRec.RemoveDet).
           If bits.Length = 4 Then
               lOffset = CLng(bits(0))
               lSectionNo = CLng(bits(1))
               lRowNo = CLng(bits(2))
               lButtonNo = CLng(bits(3))
           End If
           If m_Cache IsNot Nothing AndAlso m_Cache.ContainsKey(lOffset) Then
               Dim objOptionMenu As cCondimentOptionsDetCache
               objOptionMenu = m_Cache.Item(lOffset)
               If objOptionMenu IsNot Nothing Then
                   objOptionMenu.RemoveDet(lSectionNo, lRowNo, lButtonNo)
               End If
           End If
       End Sub

       ''' <summary>
       ''' Files the recordset's current row into the cache and creates the Offset entry on first
       ''' sight. A row whose section, row and button match an existing one replaces it.
       ''' </summary>
       Public Overrides Sub UpdateCache()
           Dim lOffset As Long
           lOffset = LongValue("Offset")
           If m_Cache Is Nothing Then
               m_Cache = New Hashtable
           End If
           ' Always true after the lines above.
           If m_Cache IsNot Nothing Then
               Dim objOptionMenu As cCondimentOptionsDetCache
               If m_Cache.ContainsKey(lOffset) Then
                   objOptionMenu = m_Cache.Item(lOffset)
               Else
                   objOptionMenu = New cCondimentOptionsDetCache
                   m_Cache.Add(lOffset, objOptionMenu)
               End If
               Dim objRec As New cCondimentOptionsDetailRec
               ' A new record is built for every call, so the cache never shares an object with
               ' the recordset.
               objRec.InitFromDatabase(Me)
               objOptionMenu.AddDet(objRec)
           End If
       End Sub

       ''' <summary>
       ''' Returns Nothing for an Offset with no rows. The first call loads the full table.
       ''' </summary>
       Public Function FindCache(ByVal lOffset As Long) As cCondimentOptionsDetCache
           If m_Cache Is Nothing Then
               Cache()
           End If
           If m_Cache.ContainsKey(lOffset) Then
               FindCache = m_Cache.Item(lOffset)
           Else
               FindCache = Nothing
           End If
       End Function

       ''' <summary>
       ''' Walks Offset, then section, then row and button; returns Nothing as soon as any level is
       ''' missing.
       ''' </summary>
       Public Function FindCache(ByVal lOffset As Long, ByVal lSectionNo As Long, ByVal lRowNo As Long, ByVal lButtonNo As Long) As cCondimentOptionsDetailRec
           Dim objOptionDetCache As cCondimentOptionsDetCache
           Dim objOptionDet As cCondimentOptionsDetailRec = Nothing
           objOptionDetCache = FindCache(lOffset)
           If objOptionDetCache IsNot Nothing Then
               objOptionDet = objOptionDetCache.FindCache(lSectionNo, lRowNo, lButtonNo)
           End If
           Return objOptionDet
       End Function

       ''' <summary>
       ''' Holds all records for one Offset. Sections sit in a SortedList keyed by Long section
       ''' number, so enumeration runs in ascending section order.
       ''' </summary>
       Public Class cCondimentOptionsDetCache
           Public m_CollSections As SortedList

           Public Sub New()
               m_CollSections = New SortedList
           End Sub

           Public Sub AddDet(ByVal objRec As cCondimentOptionsDetailRec)
               Dim objSection As cCollSectionRec

               ' Every key stays a Long here and in RemoveDet and FindCache. SortedList needs
               ' mutually comparable keys, and a Long key is not found by an Integer lookup.
               If m_CollSections.ContainsKey(objRec.m_lSectionNo) Then
                   objSection = m_CollSections.Item(objRec.m_lSectionNo)
               Else
                   objSection = New cCollSectionRec
                   m_CollSections.Add(objRec.m_lSectionNo, objSection)
               End If

               objSection.AddDet(objRec)

           End Sub

           Public Sub ClearAll()
               m_CollSections.Clear()
           End Sub

           Public Sub RemoveDet(ByVal lSectionNo As Long, ByVal lRowNo As Long, ByVal lButtonNo As Long)
               Dim objSection As cCollSectionRec = Nothing
               If m_CollSections.ContainsKey(lSectionNo) Then
                   objSection = m_CollSections.Item(lSectionNo)
               End If
               If objSection IsNot Nothing Then
                   objSection.RemoveDet(lRowNo, lButtonNo)
               End If
           End Sub

           Public Function FindCache(ByVal lSectionNo As Long, ByVal lRowNo As Long, ByVal lButtonNo As Long) As cCondimentOptionsDetailRec
               Dim objSection As cCollSectionRec = Nothing
               If m_CollSections.ContainsKey(lSectionNo) Then
                   objSection = m_CollSections.Item(lSectionNo)
                   If objSection IsNot Nothing Then
                       Return objSection.FindCache(lRowNo, lButtonNo)
                   End If
               End If
               Return Nothing
           End Function

           ''' <summary>
           ''' Holds one section's records keyed by "RRRRRR:BBBBBB" strings, sorted by SortedList's
           ''' string comparison.
           ''' </summary>
           Public Class cCollSectionRec
               Public m_lSectionNo As Long
               Public m_CollButtons As SortedList

               Public Sub New()
                   m_CollButtons = New SortedList
               End Sub

               Public Sub AddDet(ByVal objRec As cCondimentOptionsDetailRec)
                   Dim szKey As String
                   ' Zero-padding to six digits makes string order follow numeric order for
                   ' non-negative values up to 999999. For example, row 2 button 15 gives
                   ' "000002:000015", which sorts before row 10's "000010:...". Longer numbers are
                   ' not cut, and -1 pads to "0000-1".
                   szKey = objRec.m_lRowNo.ToString.PadLeft(6, Chr(48)) & ":" & objRec.m_lButtonNo.ToString.PadLeft(6, Chr(48))
                   ' SortedList.Add throws on an existing key, so an earlier record with the same
                   ' row and button is removed first and the new one wins.
                   If m_CollButtons.ContainsKey(szKey) Then
                       m_CollButtons.Remove(szKey)
                   End If
                   m_CollButtons.Add(szKey, objRec)
               End Sub

               Public Sub RemoveDet(ByVal lRowNo As Long, ByVal lButtonNo As Long)
                   Dim szKey As String
                   szKey = lRowNo.ToString.PadLeft(6, Chr(48)) & ":" & lButtonNo.ToString.PadLeft(6, Chr(48))
                   Dim bClearAll As Boolean = False

                   ' Only when both numbers are negative is the whole section cleared; a single
                   ' negative number just looks up that exact key.
                   If lRowNo < 0 AndAlso lButtonNo < 0 Then
                       bClearAll = True
                   End If

                   If bClearAll Then
                       m_CollButtons.Clear()
                   Else
                       If m_CollButtons.ContainsKey(szKey) Then
                           m_CollButtons.Remove(szKey)
                       End If
                   End If
               End Sub

               Public Function FindCache(ByVal lRowNo As Long, ByVal lButtonNo As Long) As cCondimentOptionsDetailRec
                   Dim szKey As String
                   szKey = lRowNo.ToString.PadLeft(6, Chr(48)) & ":" & lButtonNo.ToString.PadLeft(6, Chr(48))
                   Dim objOptionDet As cCondimentOptionsDetailRec = Nothing

                   If m_CollButtons.ContainsKey(szKey) Then
                       objOptionDet = m_CollButtons.Item(szKey)
                   End If
                   Return objOptionDet

               End Function

               Public Sub ClearAll()
                   m_CollButtons.Clear()
               End Sub

           End Class
       End Class
       Public Class cCondimentOptionsDetailRec
           Public m_lOffset As Long
           Public m_lSectionNo As Long
           Public m_lRowNo As Long
           Public m_lButtonNo As Long
           Private m_KeyText As String
           Public m_KeyColour As Long
           Public m_KeyOffset As Long
           Public m_KeysRight As Integer
           Public m_FontFamily As String
           Public m_FontSize As Single
           Public m_bFontBold As Boolean
           Public m_TextColour As Long
           Public m_iFactor As Integer
           Public m_iModifier As Integer
           Public m_BtnImagePos As CustomControl.Theme.ImagePosition
           Public m_ID As Long
           Public m_szImageFileName As String
           Public m_bIsDefault As Boolean
           Public m_szGroupGUID As String
           Public m_dFactorPrice As Double
           Public m_lFlags1 As Long
           ''' <summary>
           ''' Not a column; InitFromDatabase derives it from Flags1.
           ''' </summary>
           Public m_bOverridePrice As Boolean
           Public Property KeyText() As String
               Get
                   ' Callers get String.Empty instead of Nothing when no text was loaded.
                   If m_KeyText Is Nothing Then
                       Return String.Empty
                   Else
                       Return m_KeyText
                   End If
               End Get
               Set(ByVal value As String)
                   m_KeyText = value
               End Set
           End Property
           ''' <summary>
           ''' Copies the current row of dbRec into the fields. Offset, ImageFileName and
           ''' BtnImagePos are read through Fields with direct conversions; the other columns use
           ''' the typed value helpers.
           ''' </summary>
           Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
               m_lOffset = CLng(dbRec.Fields("Offset"))
               m_lSectionNo = dbRec.LongValue("SectionNo")
               m_lRowNo = dbRec.LongValue("RowNo")
               m_lButtonNo = dbRec.LongValue("ButtonNo")
               m_KeyText = dbRec.StringValue("KeyText")
               m_KeyColour = dbRec.LongValue("KeyColour")
               m_KeyOffset = dbRec.LongValue("KeyOffset")
               m_KeysRight = CInt(dbRec.LongValue("KeysRight"))
               m_FontFamily = dbRec.StringValue("FontFamily")
               m_FontSize = CSng(dbRec.DoubleValue("FontSize"))
               m_bFontBold = dbRec.BoolValue("FontBold")
               m_TextColour = dbRec.LongValue("TextColour")
               m_iFactor = dbRec.IntValue("Factor")
               m_iModifier = dbRec.IntValue("Modifier")
               m_szImageFileName = CStr(dbRec.Fields("ImageFileName"))
               ' The stored integer is cast to ImagePosition without a range check, so any number
               ' is accepted.
               m_BtnImagePos = CType(CInt(dbRec.Fields("BtnImagePos")), CustomControl.Theme.ImagePosition)
               m_ID = dbRec.LongValue("ID")
               m_bIsDefault = dbRec.BoolValue("IsDefault")
               m_szGroupGUID = dbRec.StringValue("GroupGUID")
               m_dFactorPrice = dbRec.DoubleValue("FactorPrice")
               m_lFlags1 = dbRec.LongValue("Flags1")
               Dim lOptions As Long
               ' Flags1 is passed through a local copy, so nothing ConvertDecimalToFlag does to
               ' its first argument can alter m_lFlags1.
               lOptions = m_lFlags1
               ' Only m_bOverridePrice is taken from the flags; the other fifteen flag arguments
               ' are literal False.
               cRecordset.ConvertDecimalToFlag(lOptions, m_bOverridePrice, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False)
           End Sub
       End Class
   End Class
