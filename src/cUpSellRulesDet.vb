''' <summary>
''' Maps the UpSellRulesDet table, whose rows tie a PLU or a sales group to a rule number, and sorts
''' those rows by RuleCat into two shared caches: entries that make a rule fire and entries that
''' list what to offer. Cache reloads both from the whole table through UpdateCache. Both
''' GetUpSellList overloads read those caches directly without loading them, so Cache must already
''' have run on some instance. Candidates come from the cPlu cache and display settings from the
''' cUpSellRulesHead cache, and each overload returns a GetUpSellListResult holding the chosen
''' rule's settings and the PLUs to offer.
''' </summary>
Public Class cUpSellRulesDet
    Inherits EposDatabase.cRecordset

    Private Shared m_FieldInfo As cCollection

    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Metadata is built once by the first instance, as in cUpSellRulesHead; index 2 is the
    ''' composite of RuleNo then RuleCat.
    ''' </summary>
    Public Sub New()
        Me.TableName = "UpSellRulesDet"

        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            Me.AddProg(EposDatabase.cProgramItems.enumProgramOptions.eUpSelling, "Up Selling", "frmUpSelling", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        '   Add fields to collection.
        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            '  <ID>
            '     <RuleNo>
            '  <RuleCat> (0=Applies to, 1=Show Items)
            '  <RuleType> (0=PLU, 1=Sales Group)
            '  <RuleOffsetNo> 
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)            'Key field
            Me.AddField("RuleNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)            'Non digits not allowed.
            Me.AddField("RuleCat", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            Me.AddField("RuleType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            Me.AddField("RuleOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            Dim arrKey(0) As String
            arrKey(0) = "RuleNo"
            Me.AddIndex(1, arrKey, False)

            Dim arrKey1(1) As String
            arrKey1(0) = "RuleNo"
            arrKey1(1) = "RuleCat"
            Me.AddIndex(2, arrKey1, False)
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
    ''' Entries whose RuleCat is eApplyiesTo, keyed by the CacheKey string: what a sale must match
    ''' for a rule to fire.
    ''' </summary>
    Private Shared m_ApplyCache As Hashtable = Nothing
    ''' <summary>
    ''' Entries whose RuleCat is eShowItems, keyed the same way: what a fired rule offers.
    ''' </summary>
    Private Shared m_ShowCache As Hashtable = Nothing

    ''' <summary>
    ''' Rule 3, type 1, offset 20 gives "3:1:20". RuleCat is left out because it chooses which of
    ''' the two caches the key goes into.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("RuleNo", Nothing) & ":" & Me.Fields("RuleType", Nothing) & ":" & Me.Fields("RuleOffset", Nothing)
        End Get
    End Property


    ''' <summary>
    ''' Rows with the same rule, type and offset collapse into one entry per category, the last row
    ''' read overwriting the earlier one. A RuleCat matching neither case leaves rec as Nothing, so
    ''' the row is not cached. Existing record objects are refreshed in place.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szKey As String = Me.Fields("RuleNo", Nothing) & ":" & Me.Fields("RuleType", Nothing) & ":" & Me.Fields("RuleOffset", Nothing)
        Dim eRuleCat As cUpSellRulesDetRec.eRuleCat = CType(Me.Fields("RuleCat", Nothing), cUpSellRulesDetRec.eRuleCat)
        Dim rec As cUpSellRulesDetRec = Nothing
        If (m_ApplyCache Is Nothing) Then
            m_ApplyCache = New Hashtable
        End If
        If (m_ShowCache Is Nothing) Then
            m_ShowCache = New Hashtable
        End If

        Select Case (eRuleCat)
            Case cUpSellRulesDetRec.eRuleCat.eApplyiesTo
                If (m_ApplyCache.ContainsKey(szKey) = True) Then
                    rec = CType(m_ApplyCache(szKey), cUpSellRulesDetRec)
                Else
                    rec = New cUpSellRulesDetRec
                    m_ApplyCache.Add(szKey, rec)
                End If
            Case cUpSellRulesDetRec.eRuleCat.eShowItems
                If (m_ShowCache.ContainsKey(szKey) = True) Then
                    rec = CType(m_ShowCache(szKey), cUpSellRulesDetRec)
                Else
                    rec = New cUpSellRulesDetRec
                    m_ShowCache.Add(szKey, rec)
                End If
        End Select

        If (rec Is Nothing = False) Then
            rec.InitFromDatabase(Me)
        End If

    End Sub

    ''' <summary>
    ''' Empties both caches and reloads every row, with UpdateCache sorting each row into one cache
    ''' by RuleCat; Close runs even when Find finds nothing.
    ''' </summary>
    Public Overrides Sub Cache()
        '  <m_Cache>  holds the cache
        If (m_ApplyCache Is Nothing = True) Then
            m_ApplyCache = New Hashtable
        Else
            m_ApplyCache.Clear()
        End If
        If (m_ShowCache Is Nothing = True) Then
            m_ShowCache = New Hashtable
        Else
            m_ShowCache.Clear()
        End If

        If (Me.Find("", True) = True) Then
            Do While Me.EOF = False
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Offers items that bring the transaction total up to the next whole unit, using only heads
    ''' marked ChangeRule.
    ''' </summary>
    Public Shared Function GetUpSellList(ByVal objTransaction As EposDatabase.cTransaction) As GetUpSellListResult
        ' <objTransaction> holds the transaction details. A check is 
        ' made to see if the amount is rounded to exactly, £x.00. If 
        ' not then a subsequent check is made to supply a suitable 
        ' plu.


        ' Check amount
        Dim dbRounded As Double = objTransaction.TotalToPay
        Dim objResult As New GetUpSellListResult

        Dim dbRequired As Double = 0.0
        Dim arrPrice() As String
        Dim iPence As Integer
        ' Steps the candidate total up a penny at a time until its two-decimal text has no
        ' fractional part. For 12.97 it tries 12.97, 12.98 and 12.99, then stops at 13, giving
        ' 0.03 required; a total that is already whole stops at once with 0 required.
        Do
            ' Rounding to two places each pass absorbs the error that repeated additions of 0.01
            ' build up in a Double before the text is split on the point.
            arrPrice = CStr(Math.Round(dbRounded, 2)).Split(New Char() {"."c})
            If arrPrice.Length > 1 Then
                iPence = CInt(arrPrice(1))
            Else
                iPence = 0
            End If

            If (iPence = 0) Then
                'It is the right amount Calculate the difference
                dbRequired = dbRounded - objTransaction.TotalToPay
                dbRequired = Math.Round(dbRequired, 2)
                Exit Do
            End If
            dbRounded += 0.01  'Next penny amount
        Loop
        Dim objPlu As New cPlu
        Dim arrGroup() As cPluRec = Nothing

        ' With nothing required no rule is examined and the new result goes back unchanged.
        If (dbRequired > 0) Then
            Dim arrAppliesTo As DictionaryEntry
            Dim objAppliesTo As cUpSellRulesDetRec
            Dim rec As cPluRec
            Dim objPricing As New cPluPrices
            Dim pricerec As cPluPricesRec
            'Check the RULES thats about changing the rules
            Dim objHead As cUpSellRulesHeadRec
            Dim arrRules As DictionaryEntry
            ' Works on a clone of the head cache, which is built first if needed.
            Dim objRulesCache As Hashtable = New cUpSellRulesHead().GetCache
            If (objRulesCache Is Nothing = False) Then
                For Each arrRules In objRulesCache
                    objHead = CType(arrRules.Value, cUpSellRulesHeadRec)
                    ' Each ChangeRule head overwrites the result's rule number and settings and
                    ' bumps the count. With several such heads the settings come from whichever
                    ' the Hashtable enumerates last, and that order is not defined.
                    If (objHead.m_bChangeRule = True) Then
                        objResult.m_lRuleNo = objHead.m_lRuleNo
                        objResult.m_lRulesFound += 1
                        objResult.m_szRuleDesc = objHead.m_szDescription

                        objResult.m_iTitleFontSize = objHead.m_iTitleFontSize
                        objResult.m_iItemFontSize = objHead.m_iItemsFontSize
                        objResult.m_iMaxToShow = objHead.m_iMaxItemsToShow
                        objResult.m_iSecondsToShow = objHead.m_iSecondsToShow

                        For Each arrAppliesTo In m_ShowCache
                            objAppliesTo = CType(arrAppliesTo.Value, cUpSellRulesDetRec)

                            If (objAppliesTo.m_lRuleNo = objHead.m_lRuleNo) Then
                                Select Case objAppliesTo.m_eRuleType
                                    Case cUpSellRulesDetRec.eRuleType.eSalesGroup
                                        ' The full PLU cache is fetched once and reused for every
                                        ' sales-group entry.
                                        If (arrGroup Is Nothing) Then arrGroup = objPlu.GetCache
                                        If (arrGroup Is Nothing = False) Then

                                            For Each rec In arrGroup
                                                'Is the rec relevant
                                                If (rec.m_iSalesGroup = objAppliesTo.m_lRuleOffset) Then
                                                    If (objResult.m_arrPlus.Contains(rec) = False) Then
                                                        If (objTransaction.HasSoldPlu(rec.m_lPluNo) = False) Then
                                                            pricerec = objPricing.FindCache(rec.m_lPluNo, objTransaction.PriceLevel, False)
                                                            ' A PLU is offered only if it is not yet listed, not
                                                            ' already sold in this transaction, and has a price
                                                            ' record at the transaction's price level whose
                                                            ' value at index 1 is above zero and no more than
                                                            ' the required amount; with 0.03 required, an item
                                                            ' at 0.05 is left out.
                                                            If (pricerec Is Nothing = False) AndAlso (pricerec(1) > 0 AndAlso (pricerec(1) <= dbRequired)) Then
                                                                objResult.m_arrPlus.Add(rec)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    ' Same checks for the single PLU named by RuleOffset; a number
                                    ' absent from the PLU cache is skipped.
                                    Case cUpSellRulesDetRec.eRuleType.ePLU
                                        rec = objPlu.FindCache(objAppliesTo.m_lRuleOffset)
                                        If (rec Is Nothing = False) Then
                                            If (objResult.m_arrPlus.Contains(rec) = False) Then
                                                If (objTransaction.HasSoldPlu(rec.m_lPluNo) = False) Then
                                                    pricerec = objPricing.FindCache(rec.m_lPluNo, objTransaction.PriceLevel, False)
                                                    If (pricerec Is Nothing = False) AndAlso (pricerec(1) > 0 AndAlso (pricerec(1) <= dbRequired)) Then
                                                        objResult.m_arrPlus.Add(rec)
                                                    End If
                                                End If
                                            End If
                                        End If
                                End Select
                            End If
                        Next
                    End If
                Next
            End If

        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Offers items to go with one sold PLU, using only heads not marked ChangeRule. The first pass
    ''' finds the rules the sale fires; the second collects what those rules offer.
    ''' </summary>
    Public Shared Function GetUpSellList(ByVal objPlu As cPluRec, ByVal objTransaction As EposDatabase.cTransaction) As GetUpSellListResult
        '   <objPLU> holds the sale PLU.
        '   Firstly check in <m_ApplyCache>
        Dim arrRuleNo As New ArrayList
        Dim bMatch As Boolean = False
        Dim arrMap As DictionaryEntry
        Dim objMap As cUpSellRulesDetRec
        Dim objAllPlus As New cPlu
        Dim lRuleNo As Long
        Dim arrPluRec As cPluRec
        Dim arrGroups() As cPluRec = Nothing

        Dim objRules As New cUpSellRulesHead
        Dim objHead As cUpSellRulesHeadRec
        Dim objResult As New GetUpSellListResult
        For Each arrMap In m_ApplyCache
            objMap = CType(arrMap.Value, cUpSellRulesDetRec)
            'Check if Rule is for sales group or PLU
            bMatch = False
            ' An entry matches when its type is ePLU and its offset equals the sold PLU number, or
            ' its type is eSalesGroup and its offset equals the PLU's sales group. A sold PLU 101
            ' in group 7 matches a sales-group entry of rule 5 whose offset is 7.
            If (objMap.m_eRuleType = cUpSellRulesDetRec.eRuleType.ePLU And objMap.m_lRuleOffset = objPlu.m_lPluNo) Then
                bMatch = True
            End If
            If (objMap.m_eRuleType = cUpSellRulesDetRec.eRuleType.eSalesGroup And objMap.m_lRuleOffset = objPlu.m_iSalesGroup) Then
                bMatch = True
            End If
            If (bMatch = True) Then
                ' arrRuleNo holds each rule number once, so a rule matched by several entries is
                ' counted only once. A rule whose head is missing or marked ChangeRule is dropped,
                ' and FindCache loads the head cache if needed.
                If (arrRuleNo.Contains(objMap.m_lRuleNo) = False) Then
                    objHead = objRules.FindCache(objMap.m_lRuleNo)
                    If (objHead Is Nothing = False) Then
                        If (objHead.m_bChangeRule = False) Then     'This is for UP SELLING or LOZENGES TO GO WITH MINTS
                            ' Each accepted rule overwrites these settings, so with several rules
                            ' they reflect the last one found.
                            objResult.m_lRuleNo = objMap.m_lRuleNo
                            objResult.m_lRulesFound += 1
                            objResult.m_szRuleDesc = objHead.m_szDescription

                            objResult.m_iTitleFontSize = objHead.m_iTitleFontSize
                            objResult.m_iItemFontSize = objHead.m_iItemsFontSize
                            objResult.m_iMaxToShow = objHead.m_iMaxItemsToShow
                            objResult.m_iSecondsToShow = objHead.m_iSecondsToShow

                            arrRuleNo.Add(objMap.m_lRuleNo)
                        End If
                    End If
                End If
            End If
        Next
        ' Every show entry of an accepted rule adds its PLUs. Unlike the total-rounding overload
        ' there is no price test; the only PLUs skipped are those already listed, those already
        ' sold in the transaction, and the PLU just sold.
        For Each lRuleNo In arrRuleNo
            For Each arrMap In m_ShowCache
                objMap = CType(arrMap.Value, cUpSellRulesDetRec)
                If (objMap.m_lRuleNo = lRuleNo) Then
                    Select Case objMap.m_eRuleType
                        Case cUpSellRulesDetRec.eRuleType.eSalesGroup
                            ' Fetched once on the first sales-group entry and reused for the rest.
                            If (arrGroups Is Nothing) Then arrGroups = objAllPlus.GetCache
                            If (arrGroups Is Nothing = False) Then
                                For Each arrPluRec In arrGroups
                                    If (arrPluRec.m_iSalesGroup = objMap.m_lRuleOffset) Then
                                        If (objResult.m_arrPlus.Contains(arrPluRec) = False) Then
                                            If (objTransaction.HasSoldPlu(arrPluRec.m_lPluNo) = False) Then
                                                If (objPlu.m_lPluNo <> arrPluRec.m_lPluNo) Then 'Dont add current purchased item
                                                    objResult.m_arrPlus.Add(arrPluRec)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Case cUpSellRulesDetRec.eRuleType.ePLU
                            arrPluRec = objAllPlus.FindCache(objMap.m_lRuleOffset)
                            If (arrPluRec Is Nothing = False) Then
                                If (objResult.m_arrPlus.Contains(arrPluRec) = False) Then
                                    If (objTransaction.HasSoldPlu(arrPluRec.m_lPluNo) = False) Then
                                        If (objPlu.m_lPluNo <> arrPluRec.m_lPluNo) Then    'Dont add current purchased item
                                            objResult.m_arrPlus.Add(arrPluRec)
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                End If
            Next
        Next
        Return objResult
    End Function


End Class
