' Keeps the card-reading rules from the MagCardConfig table in a process-wide cache keyed by
' RuleNo, and matches swiped track data or a keyed-in number against them to decide what kind of
' card was presented. Cache and UpdateCache fill the shared Hashtable. SortedCache and
' SortedPreferedCache turn it into a match order. GetCardType, GetAllCardTypes and InitRule walk
' that order through CheckRule, which picks a track, tests a substring window, then extracts the
' offset, second offset and VLAN substrings into instance fields before OffsetRangeOK checks them.
' Callers read the extracted values back through OffsetString and Offset2String after the call, so
' those properties reflect the last rule that reached extraction. CheckManualEntry and
' GetRuleFromNumberRange apply the window, length and range settings to a typed number instead of
' track data.
Imports CustomControl
Public Class cMagCardConfig
    Inherits cRecordset

    ''' <summary>
    ''' Shared field metadata, built by the first constructor call and then reused by every instance
    ''' through the FieldInfo override.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Shared program registration, built once by the first constructor and returned by
    ''' ProgramInfo.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Shared index list, built once by the first constructor and returned by IndexInfo.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Written by GetOffset during CheckRule, by SetDefaultOffsetString, and by GetCardType's
    ''' no-match paths. OffsetRangeOK reads it untrimmed, while the OffsetString property returns it
    ''' trimmed.
    ''' </summary>
    Private m_szOffsetString As String = String.Empty ' This is a variable providing an internal storage location for the combined offset string
    ''' <summary>
    ''' Filled by GetOffset2. For an offline scheme rule with no second offset window, it is
    ''' replaced by the looked-up scheme number through the Offset2String setter.
    ''' </summary>
    Private m_szOffset2String As String = String.Empty
    ''' <summary>
    ''' Filled by GetVlan and read only by OffsetRangeOK, which compares its numeric value with the
    ''' terminal's VLan.
    ''' </summary>
    Private m_szVlanString As String = String.Empty
    ''' <summary>
    ''' Values are stored as numbers in the RuleType column and are explicit and non-contiguous (no
    ''' member has 7 or 17), so existing members must keep their numbers when new ones are added.
    ''' </summary>
    Public Enum eNumCardTypes
        ''' <summary>
        ''' Passed as a filter, eNone means any type in CheckManualEntry and gives no preferred
        ''' group in SortedPreferedCache.
        ''' </summary>
        eNone = 0
        eClerkLogon = 1
        eOpenTable = 2
        ePelviVioLoyalty = 3
        eRoomsCard = 4
        eOpenTab = 5
        eSellPlu = 6
        ePelviVioGiftCard = 8
        eOffLineScheme = 9
        eAdjustment = 10
        eMacro = 11 ' MUST Add OK handler on all devices  using this card 
        eExternalLoyalty = 12
        eRedeemPelviVioVoucher = 13
        eGivexGiftCard = 14
        eGivexLoyaltyCard = 15
        ePreSalesBooking = 16
        eLogicGroupLoyalty = 18
        ePayPalPaymentCode_OLD = 19
        eRenvaDexCashLess = 20
        eYOYO = 21
        eToggleGiftCard = 22
        eDidixGiftCard = 23
        eLedgerSettleMent = 24
        eTrackPickupCard = 25
        eTescoClubCardVoucher = 26
        eComoLoyalty = 27
        eSellBarCode = 28
        eRedeemEagleEyeVoucher = 29
        eEagleEyeGift = 30
        e5Loyalty = 31
        ePelviVioEmployeeCode = 32
        eRedeemRippleEffectVoucher = 33
        eRedeemWhiteOctoberVoucher = 34
        eRedeemPassbookVoucher = 35
        eRedeemFlyPayVoucher = 36
        eRedeemAtreemoVoucher = 37
        eRedeemFishBowlVoucher = 38
        eRedeemHugggVoucher = 39
        ePepperQRCode = 40
        eRedeemiCoupon = 41
        eRedeemSodaVoucher = 42
        eAtreemoLoyalty = 43
        eViva = 44
        ePlaytechNeon = 45
        eThankQ = 46
        eGammaGiftCard = 47
        eEagleEyeStampCard = 48
        eEagleEyeRewardCard = 49
        ''' <summary>
        ''' InitTypesCombo offers no entry for this value or for ePayPalPaymentCode_OLD, so neither
        ''' can be picked from that combo.
        ''' </summary>
        eMagStripe = 50
    End Enum
    '       Declare sub-classes
    Public Class cCheckManualEntry
        ''' <summary>
        ''' Pairs a rule that accepted a typed number with the offset text GetOffsetString cut from
        ''' that number. The offset text is kept untrimmed, so it may end in padding spaces.
        ''' </summary>
        Public Class cRulesResult
            Public m_objRec As cMagCardConfigRec
            Public m_szOffset As String = "" ' if offset string is blank then this means no offset needed

            Public Sub New(ByVal objRec As cMagCardConfigRec, ByVal szOffset As String)
                m_objRec = objRec
                m_szOffset = szOffset
            End Sub
        End Class
        ''' <summary>
        ''' Set to True only when at least one rule of the requested type existed and none of them
        ''' accepted the number.
        ''' </summary>
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        ''' <summary>
        ''' Filled in SortedCache order, so the first entry is the highest-priority rule that
        ''' accepted the input.
        ''' </summary>
        Public m_arrValidRules As Generic.List(Of cRulesResult) = New Generic.List(Of cRulesResult)()
    End Class
    ''' <summary>
    ''' Returned by GetCardType. If no rule matched, m_eCardType stays eNone, m_szRuleDesc stays
    ''' empty and m_lRuleNo stays 0.
    ''' </summary>
    Public Class cGetCardTypeResult
        Public m_eCardType As eNumCardTypes = eNumCardTypes.eNone
        Public m_szRuleDesc As String
        Public m_lRuleNo As Int64
    End Class

    ''' <summary>
    ''' The metadata overrides return the shared collections, so every instance sees the same table
    ''' description whichever instance built it.
    ''' </summary>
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

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '           Class Reloaded
    '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub New()
        ' The table name is set on every instance. The three metadata collections are created only
        ' when still Nothing, so only the first construction in a process runs the AddProg,
        ' AddField and AddIndex calls.
        MyBase.New()

        '       Set the table name
        TableName() = "MagCardConfig"

        '       Declare Program Information

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            ' Registers this table with the program list under the eMagCardConfig option, tied to
            ' the frmMagCardConfig form; the flag arguments are passed through to AddProg
            ' unchanged.
            AddProg(cProgramItems.enumProgramOptions.eMagCardConfig, "Mag Card Configuration", "frmMagCardConfig", 0, True, False, True, True, False, True, True, False, "", True)
        End If


        '       Declare fields. 
        If m_FieldInfo Is Nothing Then
            ' Fields are registered in this order. The names given here are the ones read back by
            ' Fields(...) in this class and by cMagCardConfigRec.InitFromDatabase.
            m_FieldInfo = New cCollection()
            '       Declare Table Structure
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            ' RuleNo is also the cache key, so two rows with the same RuleNo share one cache entry
            ' and the row read last overwrites it.
            AddField("RuleNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "RuleNo") ' Rules are done in ascending order
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, , 30, , "Description")
            AddField("RuleType", cFieldInfo.enumdbFieldType.NumericField, , 10, , "RuleType")
            ' TrackNo 0 lets CheckRule try all three tracks. A value from 1 to 3 restricts the
            ' rule to that track alone.
            AddField("TrackNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "TrackNo")
            ' Rules with contains text are moved ahead of all others by SortedCache and
            ' SortedPreferedCache, whatever their RuleNo.
            AddField("ContainsString", cFieldInfo.enumdbFieldType.StringField, , 20, , "ContainsString")
            ' StartCheck and EndCheck give a 1-based inclusive character window for the contains
            ' test. A value of 0 means the start of the data or the end of the data respectively.
            AddField("StartCheck", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "StartCheck")
            AddField("EndCheck", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "EndCheck")
            ' The offset window is read from this track, or from the track that triggered the rule
            ' when the value is 0. Offset2 and VLAN use the same convention.
            AddField("TrackForOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "TrackForOffset")
            AddField("OffsetStartCheck", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "OffsetStartCheck")
            AddField("OffsetEndCheck", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "OffsetEndCheck")
            AddField("ReaderType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "ReaderType")
            AddField("TrackForOffset2", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "TrackForOffset2")
            AddField("OffsetStartCheck2", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "OffsetStartCheck2")
            AddField("OffsetEndCheck2", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "OffsetEndCheck2")
            ' Disabled rules stay in the cache and in both sorted lists. CheckRule rejects them
            ' first, and ActiveRuleCount leaves them out.
            AddField("RuleDisabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, , "RuleDisabled")
            ' Numeric bounds for the extracted offset in OffsetRangeOK, or for the whole typed
            ' number in CheckManualEntry and GetRuleFromNumberRange. A value of 0 means that bound
            ' is not set.
            AddField("OffsetRangeFrom", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "OffsetRangeFrom")
            AddField("OffsetRangeTo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "OffsetRangeTo")
            ' Together with VLANStartCheck and VLANEndCheck, this locates a substring whose number
            ' must equal the terminal's VLan for the rule to pass.
            AddField("TrackForVLAN", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "TrackForVLAN")
            AddField("VLANStartCheck", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "VLANStartCheck")
            AddField("VLANEndCheck", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "VLANEndCheck")
            ' When above 0, the track or typed number must have exactly this many characters. When
            ' 0, length is not checked.
            AddField("FixedLengthOf", cFieldInfo.enumdbFieldType.NumericField, 0, 10, , "FixedLengthOf")
            AddField("NFCEncoding", cFieldInfo.enumdbFieldType.Int, 0, 10, , "NFCEncoding")
        End If

        '       Declare Index's
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()

            '       Declare Index Structure
            AddIndex(1, New String() {"RuleNo"}, False)
        End If

    End Sub
    ''' <summary>
    ''' Tracks are checked in order 1, 2, 3, and each non-empty one overwrites the previous, so the
    ''' last non-empty track wins. For example, tracks "A", "" and "C" leave "C". If all three are
    ''' empty, the stored value is left as it was.
    ''' </summary>
    Public Sub SetDefaultOffsetString(ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String)
        If (szTrack1Data.Length > 0) Then
            m_szOffsetString = szTrack1Data
        End If
        If (szTrack2Data.Length > 0) Then
            m_szOffsetString = szTrack2Data
        End If
        If (szTrack3Data.Length > 0) Then
            m_szOffsetString = szTrack3Data
        End If
    End Sub
    ''' <summary>
    ''' Trims both ends, so the space padding that GetOffsetString adds when a window runs past the
    ''' data is not returned. For example, a stored "890  " reads back as "890".
    ''' </summary>
    Public ReadOnly Property OffsetString() As String
        Get
            If m_szOffsetString Is Nothing Then m_szOffsetString = String.Empty
            Return m_szOffsetString.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Trimmed on read like OffsetString. The setter is used to replace the extracted second offset
    ''' with a loyalty scheme number.
    ''' </summary>
    Public Property Offset2String() As String
        Get
            If m_szOffset2String Is Nothing Then m_szOffset2String = String.Empty
            Return m_szOffset2String.Trim()
        End Get
        Set(ByVal value As String)
            m_szOffset2String = value
        End Set
    End Property

#Region "Cache Code"
    ''' <summary>
    ''' Shared across all instances and keyed by RuleNo as a boxed Int64, holding one
    ''' cMagCardConfigRec per rule. It stays Nothing until Cache or UpdateCache first runs.
    ''' </summary>
    Shared m_Cache As Hashtable = Nothing
    ''' <summary>
    ''' Drops one rule from the shared cache. The string key is converted with CLng, so a
    ''' non-numeric key makes the conversion throw, while Nothing or an empty key does nothing.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (Not szKey Is Nothing) AndAlso (szKey.Length > 0) Then
            If Not m_Cache Is Nothing Then
                ' The key must be an Int64 to match the boxed Int64 keys added by UpdateCache; a
                ' Hashtable would not treat the string "5" as equal to the stored key 5.
                Dim lKey As Int64 = CLng(szKey)
                If m_Cache.Contains(lKey) Then
                    m_Cache.Remove(lKey)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The cache key is the current row's RuleNo. This is the same value UpdateCache uses and
    ''' RemoveCacheRec expects back as text.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Fields("RuleNo")
        End Get
    End Property
    ''' <summary>
    ''' Stores the current row in the shared cache. An existing entry is refreshed in place, so code
    ''' still holding that cMagCardConfigRec sees the new values; otherwise a new record is created
    ''' and added.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        '       Get Key
        Dim lKey As Int64 = Fields("RuleNo")
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable()
        End If
        If Not m_Cache Is Nothing Then
            Dim objRec As cMagCardConfigRec
            If m_Cache.ContainsKey(lKey) Then
                objRec = CType(m_Cache.Item(lKey), cMagCardConfigRec)
            Else
                objRec = New cMagCardConfigRec()
                m_Cache.Add(lKey, objRec)
            End If
            objRec.InitFromDatabase(Me)
        End If
    End Sub
    ''' <summary>
    ''' Reloads the whole cache from the table. If Open fails, the cache is left as an empty
    ''' Hashtable rather than Nothing, so GetCache will not try to load it again.
    ''' </summary>
    Public Overrides Sub Cache()

        '       Create the object if it doesnt exisit
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable()
        Else
            m_Cache.Clear()
        End If

        ' The Hashtable keeps no order, so this ORDER BY does not decide the match order.
        ' SortedCache and SortedPreferedCache sort by key afterwards.
        Dim SQL As String = "Select * from " & Me.TableName & " Order By RuleNo"
        If Open(SQL, True) Then

            '       Iterate through the table updating the cache
            Do Until Me.EOF
                ' UpdateCache reads the row the recordset is currently on, so it has to run before
                ' MoveNext.
                UpdateCache()

                '           Move to the next record in the results from the query
                Call Me.MoveNext()
            Loop
        End If

        '       Close the cachetable
        Call Me.Close()

    End Sub
    ''' <summary>
    ''' Loads the cache on first use, then returns a shallow clone. Callers can enumerate it while
    ''' entries are added or removed, but the rule objects inside are the same shared instances.
    ''' </summary>
    Public ReadOnly Property GetCache() As Hashtable
        Get
            If m_Cache Is Nothing Then
                Cache()
            End If
            If Not m_Cache Is Nothing Then
                Return CType(m_Cache.Clone(), Hashtable)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Counts enabled rules of one type, reading the shared cache directly without loading it, so
    ''' it returns 0 until some instance has called Cache or UpdateCache. Any exception is swallowed
    ''' and the count reached so far is returned.
    ''' </summary>
    Public Shared Function ActiveRuleCount(ByVal eType As eNumCardTypes) As Integer
        Dim cnt As Integer = 0
        Try
            If Not m_Cache Is Nothing Then
                If m_Cache.Count > 0 Then
                    ' Iterate with IDictionaryEnumerator.
                    Dim it As IDictionaryEnumerator = m_Cache.GetEnumerator()
                    While it.MoveNext()
                        Dim dictEntry As DictionaryEntry = it.Current
                        Dim objRule As cMagCardConfigRec = CType(dictEntry.Value, cMagCardConfigRec)
                        If Not objRule Is Nothing Then
                            If objRule.m_bRuleDisabled = False Then
                                If objRule.m_eRuleType = eType Then
                                    cnt += 1
                                End If
                            End If
                        End If
                    End While
                End If
            End If
        Catch ex As Exception
        End Try
        Return cnt
    End Function
    ''' <summary>
    ''' Builds the match order without a preferred type: rules with contains text first in ascending
    ''' RuleNo, then the rest in ascending RuleNo. For example, rule 5 with contains text and rules
    ''' 1 and 3 without give 5, 1, 3. It returns Nothing, not an empty list, when the cache is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property SortedCache() As ArrayList
        Get
            Dim objSortedCOntainsString As SortedList = Nothing
            Dim objCache As Hashtable = GetCache
            Dim objSortedNormal As SortedList = New SortedList()
            Dim objRule As cMagCardConfigRec
            Dim objNormalArray As ArrayList = Nothing

            If Not objCache Is Nothing Then
                If objCache.Count > 0 Then

                    '               Setup Arrays
                    objSortedCOntainsString = New SortedList()

                    '               Iterate through the objects
                    'Hybrid iteration.
                    If True Then
                        ' Iterate with IDictionaryEnumerator.
                        Dim it As IDictionaryEnumerator = objCache.GetEnumerator()
                        Dim dictEntry As DictionaryEntry
                        While it.MoveNext()
                            dictEntry = CType(it.Current, DictionaryEntry)
                            objRule = CType(dictEntry.Value, cMagCardConfigRec)
                            If Not objRule Is Nothing Then
                                '                           Add the message to the appropriate time queue.
                                If (objRule.ContainsStringOnly.Length > 0) Then
                                    ' SortedList.Add throws on a duplicate key. The keys come from
                                    ' one Hashtable, so they are already unique.
                                    objSortedCOntainsString.Add(dictEntry.Key, dictEntry.Value)
                                Else
                                    objSortedNormal.Add(dictEntry.Key, dictEntry.Value)
                                End If
                            End If
                        End While
                    End If

                    '               Create the list to return
                    objNormalArray = New ArrayList()

                    '               Add in the ContainsString first
                    Dim objEntryNormal As DictionaryEntry
                    'Hybrid iteration.
                    If True Then
                        ' Iterate with IDictionaryEnumerator.
                        Dim it As IDictionaryEnumerator = objSortedCOntainsString.GetEnumerator()
                        While it.MoveNext()
                            objEntryNormal = CType(it.Current, DictionaryEntry)

                            '           Add to the array
                            objNormalArray.Add(objEntryNormal.Value)
                        End While
                    End If

                    '               Add in Normal 
                    'Hybrid iteration.
                    If True Then
                        ' Iterate with IDictionaryEnumerator.
                        Dim it As IDictionaryEnumerator = objSortedNormal.GetEnumerator()
                        Dim dictEntry As DictionaryEntry
                        While it.MoveNext()
                            dictEntry = CType(it.Current, DictionaryEntry)

                            '           Add to the array
                            objNormalArray.Add(dictEntry.Value)
                        End While
                    End If
                End If
            End If

            Return objNormalArray
        End Get
    End Property
    ''' <summary>
    ''' Default property giving four groups in order: preferred-type rules with contains text, other
    ''' rules with contains text, preferred-type rules without it, then the rest, each group in
    ''' ascending RuleNo. For example, with eClerkLogon preferred, rule 1 (clerk, no text), rule 2
    ''' (gift, text) and rule 3 (clerk, text) come out as 3, 2, 1. Passing eNone gives the same
    ''' order as SortedCache.
    ''' </summary>
    Default Public ReadOnly Property SortedPreferedCache(ByVal eType As eNumCardTypes) As ArrayList
        Get
            Dim objSortedCOntainsString As SortedList = Nothing
            Dim objSortedNormal As SortedList = Nothing
            Dim objPreferedContainsString As SortedList = Nothing
            Dim objPreferedNormal As SortedList = Nothing
            Dim objCache As Hashtable = GetCache
            Dim objRule As cMagCardConfigRec
            Dim objNormalArray As ArrayList = Nothing

            If Not objCache Is Nothing Then
                If objCache.Count > 0 Then

                    '               Setup Arrays
                    objSortedCOntainsString = New SortedList()
                    objSortedNormal = New SortedList()
                    objPreferedContainsString = New SortedList()
                    objPreferedNormal = New SortedList()

                    '               Iterate through the objects
                    'Hybrid iteration.
                    If True Then
                        ' Iterate with IDictionaryEnumerator.
                        Dim it As IDictionaryEnumerator = objCache.GetEnumerator()
                        Dim dictEntry As DictionaryEntry
                        While it.MoveNext()
                            dictEntry = CType(it.Current, DictionaryEntry)
                            objRule = CType(dictEntry.Value, cMagCardConfigRec)
                            If Not objRule Is Nothing Then
                                '                           Add the message to the appropriate time queue.
                                If eType = eNumCardTypes.eNone Then
                                    If (objRule.ContainsStringOnly.Length > 0) Then
                                        objSortedCOntainsString.Add(dictEntry.Key, dictEntry.Value)
                                    Else
                                        objSortedNormal.Add(dictEntry.Key, dictEntry.Value)
                                    End If
                                Else
                                    If objRule.m_eRuleType = eType Then
                                        If (objRule.ContainsStringOnly.Length > 0) Then
                                            objPreferedContainsString.Add(dictEntry.Key, dictEntry.Value)
                                        Else
                                            objPreferedNormal.Add(dictEntry.Key, dictEntry.Value)
                                        End If
                                    Else
                                        If (objRule.ContainsStringOnly.Length > 0) Then
                                            objSortedCOntainsString.Add(dictEntry.Key, dictEntry.Value)
                                        Else
                                            objSortedNormal.Add(dictEntry.Key, dictEntry.Value)
                                        End If
                                    End If
                                End If
                            End If
                        End While
                    End If

                    '               Create the list to return
                    objNormalArray = New ArrayList()

                    '               Add in ContainsString
                    Dim objEntryNormal As DictionaryEntry
                    ' Add in the prefered contains first
                    'Hybrid iteration.
                    If True Then
                        ' Iterate with IDictionaryEnumerator.
                        Dim it As IDictionaryEnumerator = objPreferedContainsString.GetEnumerator()
                        While it.MoveNext()
                            objEntryNormal = CType(it.Current, DictionaryEntry)

                            '           Add to the array
                            objNormalArray.Add(objEntryNormal.Value)
                        End While
                    End If

                    '               Add in contains normal 
                    'Hybrid iteration.
                    If True Then
                        ' Iterate with IDictionaryEnumerator.
                        Dim it As IDictionaryEnumerator = objSortedCOntainsString.GetEnumerator()
                        Dim dictEntry As DictionaryEntry
                        While it.MoveNext()
                            dictEntry = CType(it.Current, DictionaryEntry)

                            '           Add to the array
                            objNormalArray.Add(dictEntry.Value)
                        End While
                    End If


                    ' Add in the prefered now
                    'Hybrid iteration.
                    If True Then
                        ' Iterate with IDictionaryEnumerator.
                        Dim it As IDictionaryEnumerator = objPreferedNormal.GetEnumerator()
                        Dim dictEntry As DictionaryEntry
                        While it.MoveNext()
                            dictEntry = CType(it.Current, DictionaryEntry)

                            '           Add to the array
                            objNormalArray.Add(dictEntry.Value)
                        End While
                    End If
                    '               Add in the rest 
                    'Hybrid iteration.
                    If True Then
                        ' Iterate with IDictionaryEnumerator.
                        Dim it As IDictionaryEnumerator = objSortedNormal.GetEnumerator()
                        Dim dictEntry As DictionaryEntry
                        While it.MoveNext()
                            dictEntry = CType(it.Current, DictionaryEntry)

                            '           Add to the array
                            objNormalArray.Add(dictEntry.Value)
                        End While
                    End If
                End If
            End If

            Return objNormalArray
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Validates a keyed-in card number against every rule of the requested type (or all rules for
    ''' eNone) in SortedCache order. A rule accepts the number when it passes the numeric range,
    ''' fixed length and contains-window tests; each accepted rule is returned with its offset text.
    ''' A Nothing or empty number returns a result with no error and no rules.
    ''' </summary>
    Public Function CheckManualEntry(ByVal szCardNo As String, ByVal eCardType As eNumCardTypes, ByVal objThisEcr As cECRRec) As cCheckManualEntry
        Dim objResult As New cCheckManualEntry()
        objResult.m_bError = False
        objResult.m_szError = String.Empty

        If Not szCardNo Is Nothing Then
            If szCardNo.Length > 0 Then
                Dim objRules As ArrayList = SortedCache
                ' Counts rules of the requested type whether or not they accept the number. The
                ' error decision after the loop depends on this count.
                Dim lRulesFound As Integer = 0

                If Not objRules Is Nothing Then
                    For Each objRule As cMagCardConfigRec In objRules
                        Dim bOKType As Boolean
                        If eCardType <> eNumCardTypes.eNone Then
                            If objRule.m_eRuleType = eCardType Then
                                bOKType = True
                            Else
                                bOKType = False
                            End If
                        Else
                            bOKType = True
                        End If
                        If bOKType Then
                            lRulesFound += 1

                            Dim bOK As Boolean = True
                            ' The range test applies only when both bounds are above 0, and
                            ' compares the whole typed number. For example, From 1000 and To 1999
                            ' accept "1500" and reject "2500".
                            If ((objRule.m_lOffsetRangeFrom > 0) AndAlso (objRule.m_lOffsetRangeTo > 0)) Then
                                Dim lV As Long = cUtilities.StringToLong(szCardNo)
                                If lV >= objRule.m_lOffsetRangeFrom Then
                                    If lV <= objRule.m_lOffsetRangeTo Then

                                    Else
                                        bOK = False
                                    End If
                                Else
                                    bOK = False
                                End If
                            End If

                            ' check for Fixed Length
                            If bOK Then
                                ' The fixed length is compared with the whole typed number, not
                                ' with a window of it.
                                If objRule.m_lFixedLengthOf > 0 Then
                                    If szCardNo.Length <> objRule.m_lFixedLengthOf Then
                                        bOK = False
                                    End If
                                End If
                            End If

                            If bOK Then
                                ' Window example: StartCheck 3 and EndCheck 5 give Mid(...,3,3),
                                ' which is characters 3 to 5. Both 0 on "12345" give start 1 and
                                ' length 5. StartCheck 4 and EndCheck 2 move the end to 5, giving
                                ' length 2.
                                Dim lStartCheck As Int32 = objRule.m_lStartCheck
                                Dim lEndCheck As Int32 = objRule.m_lEndCheck

                                Dim lLength As Int32 = 0
                                If lStartCheck < 1 Then lStartCheck = 1
                                If lEndCheck < 1 Then lEndCheck = szCardNo.Length
                                If lEndCheck < lStartCheck Then lEndCheck = lStartCheck + 1
                                lLength = lEndCheck - lStartCheck

                                ' Make sure the start of the string can be handled. If it is outside the rule
                                lLength += 1
                                Dim szLeftCheckString As String = szCardNo
                                ' Pads with spaces to start+length characters, so Mid always
                                ' yields the full window length even when the window runs past the
                                ' number.
                                If szLeftCheckString.Length < (lStartCheck + lLength) Then
                                    szLeftCheckString = szCardNo.PadRight(lStartCheck + lLength)
                                End If

                                Dim szData As String = Mid(szLeftCheckString, lStartCheck, lLength)
                                ' HasString is a case-insensitive substring test. The text
                                ' searched for comes from the rule's default property for this
                                ' terminal; when that text is empty, IndexOf returns 0, so the
                                ' window always passes.
                                If Not HasString(szData, objRule(objThisEcr)) Then
                                    bOK = False
                                End If
                            End If

                            If bOK Then
                                ' get the offset string if there is one.
                                Dim szOffsetString As String = GetOffsetString(objRule, szCardNo)
                                If szOffsetString.Length > 0 Then
                                    objResult.m_arrValidRules.Add(New cCheckManualEntry.cRulesResult(objRule, szOffsetString))
                                End If
                            End If
                        End If
                    Next
                End If

                ' No rules of the requested type means nothing to validate against, so the input
                ' is not treated as an error. Rules that existed but all rejected the number
                ' produce "Invalid Entry".
                If lRulesFound = 0 Then
                    objResult.m_bError = False
                Else
                    If objResult.m_arrValidRules.Count > 0 Then
                        objResult.m_bError = False
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Invalid Entry"
                    End If
                End If
            End If
        End If
        Return objResult
    End Function
    ''' <summary>
    ''' Finds the first rule, in SortedCache order, of the given type whose numeric range (both
    ''' bounds above 0) contains the whole card number. Returns Nothing for a Nothing, empty,
    ''' non-numeric or non-positive number, or when no range fits.
    ''' </summary>
    Public Function GetRuleFromNumberRange(ByVal eCardType As eNumCardTypes, ByVal szCardNo As String) As cMagCardConfigRec
        Dim objResult As cMagCardConfigRec = Nothing
        Dim lCardNo As Int64 = 0
        If Not szCardNo Is Nothing Then
            If szCardNo.Length > 0 Then
                Try
                    ' CLng throws on non-numeric text, and the catch turns that into 0, which then
                    ' skips the search.
                    lCardNo = CLng(szCardNo)
                Catch ex As Exception
                    lCardNo = 0
                End Try

            End If
        End If
        If lCardNo > 0 Then
            Dim objRules As ArrayList = SortedCache
            If Not objRules Is Nothing Then
                For Each objRule As cMagCardConfigRec In objRules
                    ' For example, a rule of this type with range 5000 to 5999 is returned for
                    ' "5123" unless an earlier rule in the sorted list also covers it.
                    If (objRule.m_eRuleType = eCardType) AndAlso (objRule.m_lOffsetRangeFrom > 0) AndAlso (objRule.m_lOffsetRangeTo > 0) AndAlso ((lCardNo >= objRule.m_lOffsetRangeFrom) And (lCardNo <= objRule.m_lOffsetRangeTo)) Then
                        objResult = objRule
                        Exit For
                    End If
                Next
            End If
        End If
        Return objResult
    End Function
    ''' <summary>
    ''' Decides the card type for swiped track data: the first rule in SortedPreferedCache order
    ''' that CheckRule accepts wins, is logged, and its type, number and description are returned.
    ''' Track arguments are ByRef, so a Nothing track is replaced by an empty string in the caller
    ''' too. Afterwards OffsetString and Offset2String hold the values extracted by the checks, or
    ''' the fallbacks set below.
    ''' </summary>
    Public Function GetCardType(ByVal szAppPath As String, ByVal eType As cKeyboardWedge.ReaderTypes, ByRef szTrack1Data As String, ByRef szTrack2Data As String, ByRef szTrack3Data As String, ByVal objThisEcr As cECRRec, ByVal ePreferedType As eNumCardTypes) As cGetCardTypeResult
        Dim objResult As cGetCardTypeResult = New cGetCardTypeResult()
        objResult.m_szRuleDesc = String.Empty

        If Not objThisEcr Is Nothing Then
            ' Set our defaults

            If szTrack1Data Is Nothing Then szTrack1Data = String.Empty
            If szTrack2Data Is Nothing Then szTrack2Data = String.Empty
            If szTrack3Data Is Nothing Then szTrack3Data = String.Empty

            '           Get the cached type objects
            Dim objRule As cMagCardConfigRec
            ' Preferred-type rules sort ahead of other rules in the same contains group, so a
            ' preferred type wins when both it and another type accept the same swipe.
            Dim objCache As ArrayList = SortedPreferedCache(ePreferedType)


            '           For each object
            If Not objCache Is Nothing Then
                If objCache.Count > 0 Then
                    Dim lRulesFound As Integer = 0

                    If True Then
                        For Each objRule In objCache
                            If Not objRule Is Nothing Then
                                ' CheckRule overwrites the three extracted strings whenever it
                                ' reaches extraction, even if its range check then fails. After
                                ' the loop they hold the values of the last rule that got that
                                ' far.
                                If CheckRule(eType, szTrack1Data, szTrack2Data, szTrack3Data, objRule, objThisEcr) Then
                                    lRulesFound += 1

                                    objResult.m_eCardType = CType(objRule.m_eRuleType, eNumCardTypes)
                                    objResult.m_lRuleNo = objRule.m_lRuleNo
                                    objResult.m_szRuleDesc = objRule.m_szDescription

                                    ' The log line records the rule number, its description, all
                                    ' three tracks and the numeric reader type.
                                    cLog.Log(szAppPath, cLog.eLogType.eMagCardRules, "Got Rule: " & objRule.m_lRuleNo & " Desc: " & objRule.m_szDescription & " For T1: " & szTrack1Data & " T2: " & szTrack2Data & " T3: " & szTrack3Data & " Type: " & eType)

                                    ' Store Offset
                                    If (objResult.m_eCardType = eNumCardTypes.eOffLineScheme) AndAlso (objRule.m_lOffsetStart2 = 0) And (objRule.m_lOffsetEnd2 = 0) Then
                                        Dim objScheme As cLoyaltySchemeCardRangeRec
                                        Dim objLoyaltyScheme As cLoyaltySchemeCardRange = New cLoyaltySchemeCardRange()
                                        objScheme = objLoyaltyScheme.GetSchemeFromCard(Me.OffsetString)
                                        If Not objScheme Is Nothing Then
                                            ' we found the card in the rnage
                                            Me.Offset2String = objScheme.m_lSchemeNo
                                        Else
                                            ' no card in any range
                                        End If
                                    End If
                                    ' Only the first accepting rule is used. GetAllCardTypes is
                                    ' the variant that collects every match.
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    ' No rule matched, so the last non-empty track becomes the offset (as in
                    ' SetDefaultOffsetString). Offset2 and VLAN keep whatever the last CheckRule
                    ' call left.
                    If lRulesFound = 0 Then
                        If (szTrack1Data.Length > 0) Then
                            m_szOffsetString = szTrack1Data
                        End If
                        If (szTrack2Data.Length > 0) Then
                            m_szOffsetString = szTrack2Data
                        End If
                        If (szTrack3Data.Length > 0) Then
                            m_szOffsetString = szTrack3Data
                        End If
                        cLog.Log(szAppPath, cLog.eLogType.eMagCardRules, "GetCardType No Rules Found For T1: " & szTrack1Data & " T2: " & szTrack2Data & " T3: " & szTrack3Data & " Type: " & eType)
                    End If
                Else
                    ' Without rules or without a terminal, the offset is the three tracks joined
                    ' in order. For example, "AB", "" and "C" give "ABC".
                    m_szOffsetString = szTrack1Data & szTrack2Data & szTrack3Data
                    cLog.Log(szAppPath, cLog.eLogType.eMagCardRules, "objCache = 0 ")
                End If
            Else
                m_szOffsetString = szTrack1Data & szTrack2Data & szTrack3Data
                cLog.Log(szAppPath, cLog.eLogType.eMagCardRules, "objCache NULL")
            End If
        Else
            m_szOffsetString = szTrack1Data & szTrack2Data & szTrack3Data
            cLog.Log(szAppPath, cLog.eLogType.eMagCardRules, "objThisEcr NULL")
        End If
        Return objResult
    End Function
    ''' <summary>
    ''' Converts hex text to its decimal string through cUtilities.hextoLong. Nothing or empty input
    ''' gives an empty string.
    ''' </summary>
    Private Function HexToDecimal(ByRef szStr As String) As String
        Dim szResult As String = ""
        If Not szStr Is Nothing Then
            If szStr.Length > 0 Then
                Dim lDecValue As Long = cUtilities.hextoLong(szStr)
                szResult = lDecValue.ToString()
            End If
        End If
        Return szResult
    End Function
    ''' <summary>
    ''' Converts the number to hex, pads it to an even length, then swaps the two digits inside each
    ''' pair while keeping the pairs in order before converting back. If StringToLong gives 4660,
    ''' Hex gives "1234", which becomes "2143"; 4095 gives "FFF", which is padded to "0FFF" and
    ''' becomes "F0FF".
    ''' </summary>
    Private Function ReverseHexToDecimal2(ByRef szStr As String) As String
        Dim szResult As String = ""
        If Not szStr Is Nothing Then
            If szStr.Length > 0 Then
                Dim hvString As String = Hex(cUtilities.StringToLong(szStr))

                If Not cUtilities.IsEven(hvString.Length) Then
                    hvString = "0" + hvString
                End If

                Dim szReveredHexString As String = ""
                Dim szTempHexByte As String = ""
                ' Characters are gathered two at a time, and each completed pair is appended with
                ' its digits reversed. The even-length padding above means no character is left
                ' over.
                For i As Integer = 0 To hvString.Length - 1
                    szTempHexByte &= hvString(i)
                    If szTempHexByte.Length = 2 Then
                        szReveredHexString &= szTempHexByte(1) & szTempHexByte(0)
                        szTempHexByte = "" '' Reset temphex string To empty
                    End If
                Next
                '' At this point the byte array is reversed and ready for conversion to a decimal string
                Dim lDecValue As Long = cUtilities.hextoLong(szReveredHexString)
                szResult = lDecValue.ToString()
            End If
        End If
        Return szResult
    End Function
    ''' <summary>
    ''' Runs CheckRule for one given rule only, so callers can read OffsetString and Offset2String
    ''' for that rule afterwards. Offset2String is cleared first; if the rule fails before
    ''' extraction, it stays empty, while OffsetString keeps its previous value.
    ''' </summary>
    Public Sub InitRule(ByVal objRule As cMagCardConfigRec, ByVal eType As cKeyboardWedge.ReaderTypes, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String, ByVal objThisEcr As cECRRec)
        Me.Offset2String = String.Empty
        If (Not objRule Is Nothing) AndAlso (Not objRule Is Nothing) Then
            ' The offline scheme lookup below uses the offset CheckRule has just extracted, so it
            ' must come after this call.
            If Me.CheckRule(eType, szTrack1Data, szTrack2Data, szTrack3Data, objRule, objThisEcr) Then
                ' Store Offset
                If (objRule.m_eRuleType = eNumCardTypes.eOffLineScheme) AndAlso (objRule.m_lOffsetStart2 = 0) And (objRule.m_lOffsetEnd2 = 0) Then
                    ' OffsetSTring is set by the CheckRule Call above
                    Dim objScheme As cLoyaltySchemeCardRangeRec
                    Dim objLoyaltyScheme As New cLoyaltySchemeCardRange()
                    objScheme = objLoyaltyScheme.GetSchemeFromCard(Me.OffsetString)
                    If Not objScheme Is Nothing Then
                        ' we found the card in the rnage
                        Me.Offset2String = objScheme.m_lSchemeNo
                    Else
                        ' we didnt find a match in the offset range
                        ' cant do anything with it as we are not returning it
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns every rule that accepts the swipe, in SortedCache order with no preferred type. When
    ''' a clerk logon rule is among two or more matches and no clerk is signed on (no clerk record
    ''' or ClerkID below 1), only that clerk logon rule is returned. The extracted strings
    ''' afterwards belong to the last rule that reached extraction.
    ''' </summary>
    Public Function GetAllCardTypes(ByVal eType As cKeyboardWedge.ReaderTypes, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String, ByVal objThisEcr As cECRRec, ByRef objCurrentClerk As cClerkRec) As ArrayList
        Dim objResult As New ArrayList()
        Dim lCurrentClerkID As Int64 = -1
        Dim objClerkLogOnRule As cMagCardConfigRec = Nothing

        If Not objCurrentClerk Is Nothing Then lCurrentClerkID = objCurrentClerk.ClerkID
        If Not objThisEcr Is Nothing Then
            ' Set our defaults

            If szTrack1Data Is Nothing Then szTrack1Data = String.Empty
            If szTrack2Data Is Nothing Then szTrack2Data = String.Empty
            If szTrack3Data Is Nothing Then szTrack3Data = String.Empty

            ' Get our track data
            For lRule As Integer = 1 To 3
                Dim szTrackData As String = String.Empty
                Select Case lRule
                    Case 1
                    Case 2
                    Case 3
                End Select
            Next
            '           Get the cached type objects
            Dim objCache As ArrayList = SortedCache

            '           For each object
            If Not objCache Is Nothing Then
                For Each objRule As cMagCardConfigRec In objCache
                    If Not objRule Is Nothing Then
                        If CheckRule(eType, szTrack1Data, szTrack2Data, szTrack3Data, objRule, objThisEcr) Then
                            ' Store Offset
                            If (objRule.m_eRuleType = eNumCardTypes.eOffLineScheme) AndAlso (objRule.m_lOffsetStart2 = 0) And (objRule.m_lOffsetEnd2 = 0) Then
                                ' OffsetSTring is set by the CheckRule Call above
                                Dim objScheme As cLoyaltySchemeCardRangeRec
                                Dim objLoyaltyScheme As cLoyaltySchemeCardRange = New cLoyaltySchemeCardRange()
                                objScheme = objLoyaltyScheme.GetSchemeFromCard(Me.OffsetString)
                                If Not objScheme Is Nothing Then
                                    ' we found the card in the rnage
                                    Me.Offset2String = objScheme.m_lSchemeNo
                                Else
                                    ' we didnt find a match in the offset range
                                    ' cant do anything with it as we are not returning it
                                End If
                            End If
                            ' If several clerk logon rules match, the one latest in the sorted
                            ' order is kept for the reduction below.
                            If objRule.m_eRuleType = eNumCardTypes.eClerkLogon Then
                                objClerkLogOnRule = objRule
                            End If
                            objResult.Add(objRule)
                        End If
                    End If
                Next
            End If
        End If

        ' For example, a swipe matching both a clerk logon rule and an open tab rule returns only
        ' the clerk logon rule when nobody is signed on, and both rules when clerk 7 is signed on.
        If objResult.Count > 1 Then
            If Not objClerkLogOnRule Is Nothing Then
                If lCurrentClerkID < 1 Then 'empty clerk record check for clerk logon rule and if so return only it.
                    objResult.Clear()
                    objResult.Add(objClerkLogOnRule)
                End If
            End If
        End If
        Return objResult
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Decides whether one rule accepts the swipe. A disabled rule, or a reader type that is set
    ''' and differs from the input, fails at once. Otherwise tracks 1 to 3 are tried in order. The
    ''' first track that passes the track, emptiness, fixed length and contains-window tests
    ''' triggers extraction of the offset, offset2 and VLAN strings, and its OffsetRangeOK result is
    ''' returned without trying later tracks.
    ''' </summary>
    Private Function CheckRule(ByVal eInputType As cKeyboardWedge.ReaderTypes, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String, ByVal objRule As cMagCardConfigRec, ByVal objThisEcr As cECRRec) As Boolean
        '       Check if it is in our range
        Dim lStartCheck As Int32 = objRule.m_lStartCheck
        Dim lEndCheck As Int32 = objRule.m_lEndCheck
        Dim lLength As Int32 = 0, szTrackData As String = String.Empty

        ' Check if the Rule is disabled
        If objRule.m_bRuleDisabled Then
            Return False
        End If
        ' Check if the reader type matches
        If (objRule.m_eReaderType <> cKeyboardWedge.ReaderTypes.eUnknown AndAlso objRule.m_eReaderType <> eInputType) Then
            Return False
        End If


        ' Get our track data
        For lRule As Integer = 1 To 3
            Dim bDoRule As Boolean = True
            Select Case lRule
                Case 1
                    szTrackData = szTrack1Data
                Case 2
                    szTrackData = szTrack2Data
                Case 3
                    szTrackData = szTrack3Data
            End Select

            ' A rule tied to one track skips the other two. TrackNo 0 lets every track through.
            If (objRule.m_lTrackNo > 0) AndAlso (objRule.m_lTrackNo <> lRule) Then
                bDoRule = False
            End If

            ' Nothing and empty tracks are skipped, so a rule never matches on absent data.
            If szTrackData Is Nothing Then bDoRule = False
            If (szTrackData IsNot Nothing) AndAlso (szTrackData.Length = 0) Then bDoRule = False
            If bDoRule Then
                ' Check fixed length
                If objRule.m_lFixedLengthOf > 0 Then
                    If szTrackData.Length <> objRule.m_lFixedLengthOf Then
                        bDoRule = False
                    End If
                End If

            End If

            If bDoRule Then
                ' The window is recomputed for each track because a 0 EndCheck means the end of
                ' this particular track.
                lStartCheck = objRule.m_lStartCheck
                lEndCheck = objRule.m_lEndCheck
                If lStartCheck < 1 Then lStartCheck = 1
                If lEndCheck < 1 Then lEndCheck = szTrackData.Length
                If lEndCheck < lStartCheck Then lEndCheck = lStartCheck + 1
                lLength = lEndCheck - lStartCheck

                ' Make sure the start of the string can be handled. If it is outside the rule
                lLength = lLength + 1
                Dim szLeftCheckString As String = szTrackData
                ' Space padding gives Mid the full window length when the window runs past the end
                ' of the track.
                If szLeftCheckString.Length < (lStartCheck + lLength) Then
                    szLeftCheckString = szTrackData.PadRight(lStartCheck + lLength)
                End If

                ' Get the data
                Dim szData As String = Mid(szLeftCheckString, lStartCheck, lLength)
                ' In Visual Basic, comparing Nothing with String.Empty gives equality, so a rule
                ' whose text is Nothing also takes the no-contains branch.
                If objRule(objThisEcr) <> String.Empty Then
                    ' CHeck if the string is contained in this part of the data
                    If Not HasString(szData, objRule(objThisEcr)) Then
                        ' A miss on this track moves on to the next track instead of failing the
                        ' rule.
                        Continue For
                    Else
                        ' get the offset values from a passing rule
                        GetOffset(lRule, szTrack1Data, szTrack2Data, szTrack3Data, objRule)
                        GetOffset2(lRule, szTrack1Data, szTrack2Data, szTrack3Data, objRule)
                        GetVlan(lRule, szTrack1Data, szTrack2Data, szTrack3Data, objRule)

                        ' The range and VLAN result for the first passing track is final, so a
                        ' range failure here fails the whole rule.
                        Return OffsetRangeOK(objRule, objThisEcr)
                    End If
                Else
                    ' get the offset values from a passing rule
                    GetOffset(lRule, szTrack1Data, szTrack2Data, szTrack3Data, objRule)
                    GetOffset2(lRule, szTrack1Data, szTrack2Data, szTrack3Data, objRule)
                    GetVlan(lRule, szTrack1Data, szTrack2Data, szTrack3Data, objRule)

                    Return OffsetRangeOK(objRule, objThisEcr)
                End If
            End If
        Next

        ' We do NOT have a rule to handle this
        Return False
    End Function
    ''' <summary>
    ''' Case-insensitive substring test via ToLower on both sides. An empty search string always
    ''' matches, because IndexOf returns 0.
    ''' </summary>
    Private Function HasString(ByVal szString1 As String, ByVal szString2 As String) As Boolean
        If szString1.ToLower().IndexOf(szString2.ToLower()) > -1 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Checks the extracted VLAN and offset against the rule and terminal, using the values that
    ''' GetOffset and GetVlan have just stored. It passes when no range is configured or when the
    ''' offset is not a positive number.
    ''' </summary>
    Private Function OffsetRangeOK(ByVal objRule As cMagCardConfigRec, ByVal objThisEcr As cECRRec) As Boolean
        ' checking range
        ' If there is no offset range specified we always succeed
        If (m_szVlanString IsNot Nothing) AndAlso (m_szVlanString.Length > 0) AndAlso (Not objThisEcr Is Nothing) AndAlso (objRule.m_lVlanStart > 0) Then
            Dim lVlanOFfset As Integer
            Try
                lVlanOFfset = CInt(Val(m_szVlanString))
            Catch ex As Exception
                lVlanOFfset = -1
            End Try
            ' A VLAN value of 0 or less skips the test. This covers non-numeric text, which Val
            ' reads as 0, and the -1 from a failed conversion.
            If (lVlanOFfset > 0) Then
                If Not objThisEcr.VLan = lVlanOFfset Then
                    Return False
                End If
            End If
        End If
        ' With both bounds below 1 there is no range, so the rule passes. For example, From 0 and
        ' To 0 accept any offset.
        If (objRule.m_lOffsetRangeFrom < 1) AndAlso (objRule.m_lOffsetRangeTo < 1) Then
            Return True
        End If
        Dim lOffsetValue As Int64 = 0
        ' We only need to throw false if we have a non-numeric field in POS Offset Range
        Try
            ' Val reads the leading number, so "00123AB" becomes 123 and text with no leading
            ' digits becomes 0, which skips the range test below.
            lOffsetValue = CLng(Val(m_szOffsetString))
        Catch ex As Exception
            lOffsetValue = 0
        End Try
        ' Each bound is applied only if set. For example, From 1000 and To 1999 reject an offset
        ' of 2500, while From 100 with To 0 checks only the lower bound.
        If lOffsetValue > 0 Then
            If objRule.m_lOffsetRangeFrom > 0 Then
                If lOffsetValue < objRule.m_lOffsetRangeFrom Then
                    Return False
                End If
            End If
            If objRule.m_lOffsetRangeTo > 0 Then
                If lOffsetValue > objRule.m_lOffsetRangeTo Then
                    Return False
                End If
            End If
        End If
        ' we are in range or have no range values set
        Return True
    End Function

    ''' <summary>
    ''' Chooses the track for the offset (the configured TrackForOffset, or the triggering track
    ''' when it is 0) and stores the cut window in m_szOffsetString. A TrackForOffset above 3
    ''' matches no Case, so the empty string is used, which is then padded with spaces.
    ''' </summary>
    Private Sub GetOffset(ByVal lTrackRuleTriggerd As Integer, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String, ByVal objRule As cMagCardConfigRec)
        Dim szTrackDatachosen As String = String.Empty
        ' clear out our store offset
        m_szOffsetString = String.Empty

        ' Set the Track 2 variable to the appropriate track # passed
        If objRule.m_lTrackForOffset > 0 Then
            Select Case objRule.m_lTrackForOffset
                Case 1
                    szTrackDatachosen = szTrack1Data
                Case 2
                    szTrackDatachosen = szTrack2Data
                Case 3
                    szTrackDatachosen = szTrack3Data
            End Select
        Else
            Select Case lTrackRuleTriggerd
                Case 1
                    szTrackDatachosen = szTrack1Data
                Case 2
                    szTrackDatachosen = szTrack2Data
                Case 3
                    szTrackDatachosen = szTrack3Data
            End Select
        End If


        m_szOffsetString = GetOffsetString(objRule, szTrackDatachosen)
    End Sub
    ''' <summary>
    ''' Cuts the 1-based inclusive window OffsetStartCheck to OffsetEndCheck from the given text,
    ''' with 0 meaning the start or the end. For example, "1234567890" with 3 and 6 gives "3456",
    ''' with 0 and 0 gives the whole text, and with 8 and 12 gives "890" followed by two spaces
    ''' because of the padding.
    ''' </summary>
    Private Function GetOffsetString(ByVal objRule As cMagCardConfigRec, ByVal szTestString As String) As String
        Dim lStart As Int32
        Dim lEnd As Int32
        Dim lLength As Int32
        Dim szReturn As String

        ' Set our offset to the fields 
        lStart = objRule.m_lOffsetStart
        lEnd = objRule.m_lOffsetEnd
        lLength = 0

        If lStart < 1 Then lStart = 1
        If lEnd < 1 Then lEnd = szTestString.Length
        ' An end before the start is moved to start+1, giving a two-character window; for example,
        ' 5 and 2 give characters 5 and 6.
        If lEnd < lStart Then lEnd = lStart + 1
        lLength = lEnd - lStart
        lLength = lLength + 1


        ' Padding to start+length characters makes Mid return exactly lLength characters, with
        ' trailing spaces where the text is short.
        If szTestString.Length < (lStart + lLength) Then
            szTestString = szTestString.PadRight(lStart + lLength)
        End If

        If (lLength > 0) Then

            szReturn = Mid(szTestString, lStart, lLength)
        Else
            szReturn = String.Empty
        End If
        Return szReturn
    End Function
    ''' <summary>
    ''' Same track choice and window rules as GetOffset, but using the second offset fields, and
    ''' writing m_szOffset2String directly. With both bounds 0, the whole chosen track is stored.
    ''' </summary>
    Private Sub GetOffset2(ByVal lTrackRuleTriggerd As Integer, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String, ByVal objRule As cMagCardConfigRec)
        Dim lStart As Int32 = objRule.m_lOffsetStart2
        Dim lEnd As Int32 = objRule.m_lOffsetEnd2
        Dim lLength As Int32 = 0

        Dim szTrackData As String = String.Empty
        ' Cleared first so a TrackForOffset2 above 3 leaves only padding spaces rather than a
        ' previous rule's value.
        m_szOffset2String = String.Empty

        ' Set the Track 2 variable to the appropriate track # passed
        If objRule.m_lTrackForOffset2 > 0 Then
            Select Case objRule.m_lTrackForOffset2
                Case 1
                    szTrackData = szTrack1Data
                Case 2
                    szTrackData = szTrack2Data
                Case 3
                    szTrackData = szTrack3Data
            End Select
        Else
            Select Case lTrackRuleTriggerd
                Case 1
                    szTrackData = szTrack1Data
                Case 2
                    szTrackData = szTrack2Data
                Case 3
                    szTrackData = szTrack3Data
            End Select
        End If


        If lStart < 1 Then lStart = 1
        If lEnd < 1 Then lEnd = szTrackData.Length
        If lEnd < lStart Then lEnd = lStart + 1
        lLength = lEnd - lStart
        lLength = lLength + 1


        If szTrackData.Length < (lStart + lLength) Then
            szTrackData = szTrackData.PadRight(lStart + lLength)
        End If

        If (lLength > 0) Then
            m_szOffset2String = Mid(szTrackData, lStart, lLength)
        Else
            m_szOffset2String = String.Empty
        End If
    End Sub
    ''' <summary>
    ''' Same track choice and window rules as GetOffset, but using the VLAN fields, and storing the
    ''' result for OffsetRangeOK to compare with the terminal.
    ''' </summary>
    Private Sub GetVlan(ByVal lTrackRuleTriggerd As Integer, ByVal szTrack1Data As String, ByVal szTrack2Data As String, ByVal szTrack3Data As String, ByVal objRule As cMagCardConfigRec)
        Dim lStart As Int32 = objRule.m_lVlanStart
        Dim lEnd As Int32 = objRule.m_lVlanEnd
        Dim lLength As Int32 = 0

        Dim szTrackData As String = String.Empty
        ' Cleared first so a VLAN string from an earlier rule cannot reach OffsetRangeOK for this
        ' one.
        m_szVlanString = String.Empty

        ' Set the Track 2 variable to the appropriate track # passed
        If objRule.m_lTrackForVlan > 0 Then
            Select Case objRule.m_lTrackForVlan
                Case 1
                    szTrackData = szTrack1Data
                Case 2
                    szTrackData = szTrack2Data
                Case 3
                    szTrackData = szTrack3Data
            End Select
        Else
            Select Case lTrackRuleTriggerd
                Case 1
                    szTrackData = szTrack1Data
                Case 2
                    szTrackData = szTrack2Data
                Case 3
                    szTrackData = szTrack3Data
            End Select
        End If


        If lStart < 1 Then lStart = 1
        If lEnd < 1 Then lEnd = szTrackData.Length
        If lEnd < lStart Then lEnd = lStart + 1
        lLength = lEnd - lStart
        lLength = lLength + 1


        If szTrackData.Length < (lStart + lLength) Then
            szTrackData = szTrackData.PadRight(lStart + lLength)
        End If

        If (lLength > 0) Then
            m_szVlanString = Mid(szTrackData, lStart, lLength)
        Else
            m_szVlanString = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Fills a one-column combo with a display name per card type, storing the enum value in
    ''' ItemData so a selection maps straight to the RuleType number. The list order is chosen here,
    ''' not taken from the enum, and a new card type is only selectable once an entry is added here.
    ''' </summary>
    Public Sub InitTypesCombo(ByRef comTypes As CustomControl.ComboBoxEx)
        comTypes.AddCol(1, 200)
        comTypes.Items.Clear()
        Dim objItem As CustomControl.ComboBoxExItem

        ' "Nothing" maps to eNone, the value that the matching methods treat as no specific type.
        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Nothing"
        objItem.ItemData = eNumCardTypes.eNone
        comTypes.Items.Add(objItem)

        ' Moved clerk logon and open table to the TOP of the list.
        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Clerk Logon"
        objItem.ItemData = eNumCardTypes.eClerkLogon
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Open Table"
        objItem.ItemData = eNumCardTypes.eOpenTable
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "PelviVio Loyalty"
        objItem.ItemData = eNumCardTypes.ePelviVioLoyalty
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Rooms Card"
        objItem.ItemData = eNumCardTypes.eRoomsCard
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Open Tab"
        objItem.ItemData = eNumCardTypes.eOpenTab
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Plu"
        objItem.ItemData = eNumCardTypes.eSellPlu
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "PelviVio Gift Card"
        objItem.ItemData = eNumCardTypes.ePelviVioGiftCard
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "OffLine Scheme Card"
        objItem.ItemData = eNumCardTypes.eOffLineScheme
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Adjustment"
        objItem.ItemData = eNumCardTypes.eAdjustment
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Macro"
        objItem.ItemData = eNumCardTypes.eMacro
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "External Loyalty"
        objItem.ItemData = eNumCardTypes.eExternalLoyalty
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "PelviVio Web Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemPelviVioVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Givex Gift Card"
        objItem.ItemData = eNumCardTypes.eGivexGiftCard
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Givex Loyalty Card"
        objItem.ItemData = eNumCardTypes.eGivexLoyaltyCard
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Pre Sales Booking"
        objItem.ItemData = eNumCardTypes.ePreSalesBooking
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Logic Group Loyalty"
        objItem.ItemData = eNumCardTypes.eLogicGroupLoyalty
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Renvadex Cashless"
        objItem.ItemData = eNumCardTypes.eRenvaDexCashLess
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "YOYO Payment"
        objItem.ItemData = eNumCardTypes.eYOYO
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Toggle Gift Card"
        objItem.ItemData = eNumCardTypes.eToggleGiftCard
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Didix Gift Card"
        objItem.ItemData = eNumCardTypes.eDidixGiftCard
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Ledger Settlement"
        objItem.ItemData = eNumCardTypes.eLedgerSettleMent
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Track Pickup Card"
        objItem.ItemData = eNumCardTypes.eTrackPickupCard
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Tesco ClubCard Voucher"
        objItem.ItemData = eNumCardTypes.eTescoClubCardVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Como Loyalty Card"
        objItem.ItemData = eNumCardTypes.eComoLoyalty
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Barcode"
        objItem.ItemData = eNumCardTypes.eSellBarCode
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "EagleEye Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemEagleEyeVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "EagleEye Gift"
        objItem.ItemData = eNumCardTypes.eEagleEyeGift
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "5 Loyalty"
        objItem.ItemData = eNumCardTypes.e5Loyalty
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "PelviVio Employee Code"
        objItem.ItemData = eNumCardTypes.ePelviVioEmployeeCode
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "RippleEffect Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemRippleEffectVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "White October Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemWhiteOctoberVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Passbook Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemPassbookVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Flypay Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemFlyPayVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Atreemo Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemAtreemoVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Fishbowl Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemFishBowlVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Huggg Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemHugggVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Pepper QR Code"
        objItem.ItemData = eNumCardTypes.ePepperQRCode
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "iCoupon Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemiCoupon
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Soda Voucher"
        objItem.ItemData = eNumCardTypes.eRedeemSodaVoucher
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Atreemo Loyalty"
        objItem.ItemData = eNumCardTypes.eAtreemoLoyalty
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Viva"
        objItem.ItemData = eNumCardTypes.eViva
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Playtech Neon"
        objItem.ItemData = eNumCardTypes.ePlaytechNeon
        comTypes.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "ThankQ"
        objItem.ItemData = eNumCardTypes.eThankQ
        comTypes.Items.Add(objItem)

        'GammaGiftCard
        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "Gamma Gift Card"
        objItem.ItemData = eNumCardTypes.eGammaGiftCard
        comTypes.Items.Add(objItem)

        'EagleEye Stamp Card
        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "EagleEye Stamp Card"
        objItem.ItemData = eNumCardTypes.eEagleEyeStampCard
        comTypes.Items.Add(objItem)

        'EagleEye Reward Card
        objItem = New CustomControl.ComboBoxExItem()
        objItem.Item(1) = "EagleEye Reward Card"
        objItem.ItemData = eNumCardTypes.eEagleEyeRewardCard
        comTypes.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' Lists each rule's number and description in RuleNo order, with an optional filter clause
    ''' from MakeFilter appended to the query. ItemData holds the RuleNo, which is also the cache
    ''' key, so a selected row can be looked up directly. The recordset is closed only when Open
    ''' succeeded.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        '       The program view shows the blocks
        '       Init the columns
        objView.ClearItems()
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem

        ' Create the filter
        Dim szFilterSQL As String = MakeFilter(szFilterField, szFilter)
        Dim szOrderBy As String = "RuleNo"

        If Me.Open("SELECT RuleNo,Description FROM " & Me.TableName & szFilterSQL & " ORDER BY " & szOrderBy, True) Then
            Do Until EOF
                ' Rows with a RuleNo of 0 or less are not shown.
                If (Fields(szOrderBy) > 0) Then
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem()
                    objItem(1, 1) = Fields(szOrderBy)
                    objItem(2, 1) = Fields("Description")
                    objItem.ItemData = Fields(szOrderBy)
                    objView.AddItem(objItem)
                End If

                MoveNext()
            Loop
            Close()
        End If
    End Sub
#End Region

End Class
