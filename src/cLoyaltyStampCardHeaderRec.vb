''' <summary>
''' Holds one stamp card definition read from a recordset row and works out the stamps and rewards a
''' transaction earns on that card. CalcStamps checks the card's active dates and counts qualifying
''' items through the qualifying-items cache for this card's offset. It then applies the per-visit,
''' minimum-spend and daily limits, walks the stamp positions gained, and collects the rewards
''' configured at each position from the rewards cache. The outcome, including any error text, comes
''' back in a cCalcStampsResult with a cReward for each reward earned. CalcStamps relies on the
''' fields filled by InitFromDatabase.
''' </summary>
Public Class cLoyaltyStampCardHeaderRec

    ''' <summary>
    ''' Card identifier; CalcStamps uses it as the key into both the qualifying-items cache and the
    ''' rewards cache.
    ''' </summary>
    Public m_lOffset As Long
    Private m_szDescription As String
    ''' <summary>
    ''' Stamps per card. CalcStamps requires this to be positive and wraps the stamp position back
    ''' to 0 when it is reached.
    ''' </summary>
    Public m_iTotalStamps As Integer
    Private m_szStampDescription As String  'e.g. Stamp, Bean, sellotape, whatever 

    ''' <summary>
    ''' Minimum transaction subtotal; 0 or less disables the check.
    ''' </summary>
    Public m_dMinSpend As Double
    Public m_iFlags1 As Integer
    Public m_dtRewardActiveFrom As DateTime
    Public m_dtRewardActiveTo As DateTime
    ''' <summary>
    ''' Days a reward stays valid after the business date; 0 or less leaves the reward's expiry
    ''' unset.
    ''' </summary>
    Public m_iRewardVaildDays As Integer
    Public m_eQualifyMethod As eNumQualifyMehod
    Public m_eMaxRewardMethod As eNumMaxRewardMethod
    ''' <summary>
    ''' Caps the stamps gained in a single transaction; 0 disables the cap.
    ''' </summary>
    Public m_iMaxRewardsPerVisit As Integer
    ''' <summary>
    ''' Caps the stamps per day, counting the stamps already collected today; 0 disables the cap.
    ''' </summary>
    Public m_iMaxRewardsPerQty As Integer
    Public m_iMaxRewardStartOffset As Integer

    Public Enum eNumQualifyMehod
        eNone = 0
        ePerItem = 1
        ePerBasket = 2
    End Enum

    Public Enum eNumMaxRewardMethod
        eNone = 0
        ePerDay = 1
        ePerWeek = 2
        ePerMonth = 3
        ePerYear = 4
    End Enum

    Public Sub New()
    End Sub

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Me.m_lOffset = dbRec.LongValue("Offset")
        Me.m_szDescription = dbRec.StringValue("Description")
        Me.m_iTotalStamps = dbRec.IntValue("TotalStamps")
        Me.m_szStampDescription = dbRec.StringValue("StampDescription")

        Me.m_dMinSpend = dbRec.DoubleValue("MinSpend")
        Me.m_iFlags1 = dbRec.IntValue("Flags1")
        Me.m_dtRewardActiveFrom = dbRec.DateValue("RewardActiveFrom")
        Me.m_dtRewardActiveTo = dbRec.DateValue("RewardActiveTo")
        Me.m_iRewardVaildDays = dbRec.IntValue("RewardVaildDays")
        ' Enum fields are assigned straight from integers, so a stored qualify method outside the
        ' enum still loads; it then matches no Case in CalcStamps and earns no stamps.
        Me.m_eQualifyMethod = dbRec.IntValue("QualifyMethod")
        Me.m_iMaxRewardsPerQty = dbRec.IntValue("MaxRewardsPerQty")
        Me.m_iMaxRewardsPerVisit = dbRec.IntValue("MaxRewardPerVisit")
        Me.m_eMaxRewardMethod = dbRec.IntValue("MaxRewardMethod")
        Me.m_iMaxRewardStartOffset = dbRec.IntValue("MaxRewardStartOffset")
    End Sub


    ''' <summary>
    ''' Never returns Nothing: an unset description reads as an empty string.
    ''' </summary>
    Property Description() As String
        Get
            If m_szDescription Is Nothing = True Then
                Return String.Empty
            Else
                Return Me.m_szDescription
            End If
        End Get

        Set(ByVal Value As String)
            Me.m_szDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to "Stamp" when the value is unset or empty, so labels always have a noun.
    ''' </summary>
    Property StampDescription() As String
        Get
            If m_szStampDescription Is Nothing = True Then
                Return "Stamp"
            ElseIf m_szStampDescription.Length = 0 Then
                Return "Stamp"
            Else
                Return Me.m_szStampDescription
            End If
        End Get

        Set(ByVal value As String)
            Me.m_szStampDescription = value
        End Set
    End Property

    ''' <summary>
    ''' One reward earned in CalcStamps. m_dtExpire keeps its default value when the card has no
    ''' valid-days setting.
    ''' </summary>
    Public Class cReward
        Public m_dtExpire As Date
        Public m_lValidDays As Integer
        Public m_objReward As cLoyaltyStampCardRewardsRec
    End Class

    ''' <summary>
    ''' m_arrRewards stays Nothing when no reward is reached. m_iCurrentStampPos and m_iCardsFilled
    ''' are only filled when the reward walk runs.
    ''' </summary>
    Public Class cCalcStampsResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_iStampsGained As Integer
        Public m_dSubTotal As Decimal
        Public m_arrRewards() As cReward
        Public m_iCurrentStampPos As Integer
        Public m_iCardsFilled As Integer
    End Class

    ''' <summary>
    ''' iStampsToday is the count already collected on the business date, and iOpeningStampCount is
    ''' the position on the card before this transaction. Errors are reported through m_bError and
    ''' m_szError rather than thrown, and the first failing check decides the message.
    ''' </summary>
    Public Function CalcStamps(ByVal dtBusDate As Date, ByRef objTrans As cTransaction, ByVal iStampsToday As Integer, ByVal iOpeningStampCount As Integer) As cCalcStampsResult
        Dim objResults As New cCalcStampsResult
        Dim cLoyaltyQualifyList As New cLoyaltyStampCardQualifyItems
        Dim cStampCardRewards As New cLoyaltyStampCardRewards

        If objTrans Is Nothing = False Then
            If (Me.m_iTotalStamps > 0) Then
                If objResults.m_bError = False Then
                    ' An active-from or active-to date with a year of 1900 or earlier counts as
                    ' not set, so no limit applies.
                    If Me.m_dtRewardActiveFrom.Year > 1900 Then
                        If dtBusDate < Me.m_dtRewardActiveFrom Then
                            objResults.m_bError = True
                            objResults.m_szError = "Reward Active From: " & cUtilities.FormatDateString(Me.m_dtRewardActiveFrom, True, "/")
                        End If
                    End If
                End If
                If objResults.m_bError = False Then
                    If Me.m_dtRewardActiveTo.Year > 1900 Then
                        If dtBusDate > Me.m_dtRewardActiveTo Then
                            objResults.m_bError = True
                            objResults.m_szError = "Reward Active To: " & cUtilities.FormatDateString(Me.m_dtRewardActiveTo, True, "/")
                        End If
                    End If
                End If
                If objResults.m_bError = False Then
                    'Get Qualify List...
                    Dim objQualifyList As cLoyaltyStampCardQualifyItems.cCacheRec = cLoyaltyQualifyList.FindCache(Me.m_lOffset)
                    ' Without a qualifying list for this card no stamps can be earned, and the
                    ' result carries "No Qualifying Records".
                    If objQualifyList Is Nothing = False Then
                        Dim iCost As Integer = 0
                        ' The subtotal adds up every line flagged AddToSubTotal, whether or not it
                        ' qualifies; stamps come only from lines that ItemQualifies accepts.
                        For Each pItem As cTransItem In objTrans.ConsolidatedItems().Items
                            If pItem.AddToSubTotal Then
                                objResults.m_dSubTotal += pItem.TotalValue
                            End If
                            iCost = objQualifyList.ItemQualifies(pItem)
                            If iCost > 0 Then
                                ' Example with two qualifying lines of quantity 2 and 1: per item
                                ' gives 3 stamps. Per basket gives only the first line's 2,
                                ' because later lines are ignored once any stamps are held. eNone
                                ' gives 0.
                                Select Case Me.m_eQualifyMethod
                                    Case eNumQualifyMehod.eNone

                                    Case eNumQualifyMehod.ePerBasket
                                        'If it's per basket only add one
                                        If objResults.m_iStampsGained = 0 Then
                                            objResults.m_iStampsGained += iCost
                                        End If
                                    Case eNumQualifyMehod.ePerItem
                                        objResults.m_iStampsGained += iCost
                                End Select
                            End If
                        Next

                        ' The per-visit cap is applied before the minimum-spend check; for
                        ' example, 5 stamps with a cap of 3 become 3.
                        If Me.m_iMaxRewardsPerVisit > 0 Then
                            'Limit to per visit limit
                            If objResults.m_iStampsGained > Me.m_iMaxRewardsPerVisit Then
                                objResults.m_iStampsGained = Me.m_iMaxRewardsPerVisit
                            End If
                        End If

                        'Check MinSpend
                        If Me.m_dMinSpend > 0 Then
                            If objResults.m_dSubTotal < Me.m_dMinSpend Then
                                objResults.m_bError = True
                                objResults.m_szError = "SubTotal Need To Be > " & Me.m_dMinSpend
                            End If
                        End If
                        'Check MaxRewardsPerQty - not allowed to collect more than x per qty
                        If objResults.m_bError = False Then
                            ' Daily limit example: with 4 stamps today, 3 gained and a limit of 5,
                            ' the total of 7 exceeds 5, so only 1 is granted. With 5 already
                            ' collected today nothing remains, and the call fails with an error.
                            If Me.m_iMaxRewardsPerQty > 0 Then
                                If (iStampsToday + objResults.m_iStampsGained) > Me.m_iMaxRewardsPerQty Then
                                    Dim iGained As Integer = Me.m_iMaxRewardsPerQty - iStampsToday
                                    If iGained > 0 Then
                                        objResults.m_iStampsGained = iGained
                                    Else
                                        objResults.m_bError = True
                                        objResults.m_szError = "Only Allowed " & Me.m_iMaxRewardsPerQty & " Per Day"
                                    End If
                                End If
                            End If
                        End If

                        If objResults.m_bError = False Then
                            'Calculate Reward Offsets - and New Filled Count...
                            Dim objRewardList As cLoyaltyStampCardRewards.cCacheRec = cStampCardRewards.FindCache(Me.m_lOffset)
                            If objRewardList Is Nothing = False Then
                                If (Me.m_iTotalStamps > 0) Then
                                    'Add These to the Stamp Item Count...
                                    Dim iNumStamps As Integer = objResults.m_iStampsGained + iOpeningStampCount
                                    objResults.m_iCurrentStampPos = iOpeningStampCount
                                    ' Walks each new stamp position; iStamp only counts
                                    ' iterations, while m_iCurrentStampPos tracks the card
                                    ' position. Example with 10 stamps per card, an opening count
                                    ' of 8 and 4 gained: positions 9 and 10 are checked, then the
                                    ' card fills and wraps to 0. Positions 1 and 2 follow, so the
                                    ' walk ends at position 2 with one card filled.
                                    For iStamp As Long = iOpeningStampCount + 1 To iNumStamps
                                        objResults.m_iCurrentStampPos += 1    'Fow a pos
                                        ' Each reward stored at this position adds one cReward, so
                                        ' several rewards at one position are all granted.
                                        Dim objPos As Hashtable = objRewardList.GetRewards(objResults.m_iCurrentStampPos)
                                        If objPos Is Nothing = False Then
                                            If objPos.Count > 0 Then
                                                Dim objEs As IEnumerator = objPos.GetEnumerator
                                                While objEs.MoveNext
                                                    Dim objKVP As DictionaryEntry = CType(objEs.Current, DictionaryEntry)
                                                    Dim iStart As Integer = 0
                                                    If objResults.m_arrRewards Is Nothing Then
                                                        iStart = 0
                                                    Else
                                                        iStart = objResults.m_arrRewards.Length
                                                    End If
                                                    ' The array grows by one slot per reward and keeps
                                                    ' the earlier entries.
                                                    ReDim Preserve objResults.m_arrRewards(iStart)

                                                    objResults.m_arrRewards(iStart) = New cReward
                                                    objResults.m_arrRewards(iStart).m_lValidDays = Me.m_iRewardVaildDays
                                                    ' Expiry is the business date plus the valid days;
                                                    ' with 30 valid days it falls 30 days after the
                                                    ' business date.
                                                    If Me.m_iRewardVaildDays > 0 Then
                                                        objResults.m_arrRewards(iStart).m_dtExpire = dtBusDate.AddDays(Me.m_iRewardVaildDays)
                                                    End If
                                                    objResults.m_arrRewards(iStart).m_objReward = CType(objKVP.Value, cLoyaltyStampCardRewardsRec)

                                                End While
                                            End If
                                        End If
                                        ' Reaching the card's total resets the position to 0 and
                                        ' counts a filled card, so a single call can fill several
                                        ' cards.
                                        If objResults.m_iCurrentStampPos >= Me.m_iTotalStamps Then
                                            objResults.m_iCurrentStampPos = 0
                                            objResults.m_iCardsFilled += 1
                                        End If
                                    Next
                                End If
                            Else
                                ' Stamps were counted, but no rewards are set up for this card, so
                                ' the whole result is marked as an error.
                                objResults.m_bError = True
                                objResults.m_szError = "No Reward Records"
                            End If
                        End If
                    Else
                        objResults.m_bError = True
                        objResults.m_szError = "No Qualifying Records"
                    End If
                End If
            Else
                objResults.m_bError = True
                objResults.m_szError = "No Stamps Configured"
            End If
        Else
            objResults.m_bError = True
            objResults.m_szError = cUsrTxt.NoTransaction
        End If

        Return objResults
    End Function

End Class
