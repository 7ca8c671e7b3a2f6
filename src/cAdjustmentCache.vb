''' <summary>
''' Keeps adjustment lines in a Hashtable keyed by Integer line number, and defines the item type
''' each entry holds. Both loaders look up the line number first, reuse the item if it exists or
''' create and add one if not, and then let the item fill its own fields, so loading the same line
''' twice overwrites it rather than duplicating it. Callers read entries back as a shallow Hashtable
''' copy or as a key-sorted SortedList, and both share item objects with the cache. Each item turns
''' its stored requirement and reward codes into display text, fills editor combo boxes with those
''' codes and classifies its reward kind.
''' </summary>
Public Class cAdjustmentWatchCacheRec


    ''' <summary>
    ''' Keys are boxed Integers, and a boxed Integer never equals a boxed Long or Decimal of the
    ''' same number, so both loaders convert to Integer before lookup and RemoveLine takes an
    ''' Integer.
    ''' </summary>
    Private m_arrRecs As New Hashtable

    Public Sub InitFromDatabase(ByVal objRec As cRecordset)
        Dim objItem
        Dim ikey As Integer = objRec.Fields("LineNum")

        ' Reusing the existing item means a later row with the same LineNum overwrites the earlier
        ' row's fields in place.
        If m_arrRecs.ContainsKey(ikey) Then
            objItem = m_arrRecs.Item(ikey)
        Else
            objItem = New cAdjustmentWatchesItem
            m_arrRecs.Add(ikey, objItem)
        End If

        objItem.InitFromDatabase(objRec)

    End Sub
    ''' <summary>
    ''' Hashtable.Clone is shallow, so callers can add or remove keys in the copy without touching
    ''' the cache. The item objects are shared, though, so changing an item's fields through the
    ''' copy changes the cached item.
    ''' </summary>
    Public Function GetCache() As Hashtable
        If m_arrRecs IsNot Nothing Then
            Return m_arrRecs.Clone
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Neither loader touches these two open-discount fields, so reloading a line leaves them as
    ''' they were, and this loop is the shown path that resets them on every cached item.
    ''' </summary>
    Public Sub ResetOpenCalc()
        ' Any exception ends the loop and is discarded, so items after the failing entry keep
        ' their old values.
        Try

            Dim objItem As cAdjustmentWatchesItem
            Dim _key As DictionaryEntry

            Dim enumerator As IDictionaryEnumerator = m_arrRecs.GetEnumerator()
            While enumerator.MoveNext()
                _key = enumerator.Current


                ' The value is bound late to the typed variable, so a value that is not an item
                ' throws here and the Catch ends the scan.
                objItem = _key.Value
                If objItem IsNot Nothing Then
                    objItem.m_bOpenDiscEntered = False
                    objItem.m_bOpenDiscValueEntered = 0
                End If
            End While
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Entries come out ordered by Integer key, for example 1, 2, 10, rather than in the
    ''' Hashtable's unspecified order.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList 'NB.   DO Not USE THIS IN TH OLD INTERFACE
        Get
            Dim objRecItem As DictionaryEntry
            Dim sl As SortedList = Nothing


            If m_arrRecs IsNot Nothing Then
                Dim enumerator As IDictionaryEnumerator = m_arrRecs.GetEnumerator()
                While enumerator.MoveNext()
                    objRecItem = enumerator.Current

                    ' The list is only created for the first entry, so an empty cache returns
                    ' Nothing rather than an empty list.
                    If sl Is Nothing Then sl = New SortedList
                    ' SortedList.Add throws on a duplicate key, but these keys come from a
                    ' Hashtable and so are unique.
                    sl.Add(objRecItem.Key, objRecItem.Value)

                End While

            End If
            Return sl

        End Get
    End Property

    ''' <summary>
    ''' Returns True as soon as any cached item has the given group number. An empty cache, no
    ''' match, or an exception during the scan all give False.
    ''' </summary>
    Public ReadOnly Property UsesGroup(ByVal iAdjustmentGroupNo As Integer) As Boolean
        Get
            Try
                Dim objItem As cAdjustmentWatchesItem
                Dim _key As DictionaryEntry
                Dim enumerator As IDictionaryEnumerator = m_arrRecs.GetEnumerator()
                While enumerator.MoveNext()
                    _key = enumerator.Current


                    objItem = _key.Value
                    If objItem IsNot Nothing Then
                        If objItem.m_AdjustMentGroupNumber = iAdjustmentGroupNo Then
                            Return True
                        End If
                    End If
                End While
            Catch ex As Exception

            End Try
            Return False
        End Get
    End Property
    ''' <summary>
    ''' This is the same find-or-create step as InitFromDatabase. It reads positional result-set
    ''' columns, and it takes the adjustment number from the caller instead of the row.
    ''' </summary>
    Public Sub InitFromSqlCeResultSet(ByVal lAdjustMentNo As Long, ByRef objRec As cRecordset)
        Dim objItem As cAdjustmentWatchesItem
        ' Column 2 holds the line number. Convert.ToInt32 rounds a fractional Decimal to the
        ' nearest even integer, so 2.5 gives key 2 and 3.5 gives key 4.
        Dim ikey As Integer = Convert.ToInt32(objRec.OpenResultSetItemDecimal(2))

        If m_arrRecs.ContainsKey(ikey) Then
            objItem = m_arrRecs.Item(ikey)
        Else
            objItem = New cAdjustmentWatchesItem
            m_arrRecs.Add(ikey, objItem)
        End If
        ' The item re-reads column 2 into its own m_LineNum, so the key and the item's line number
        ' come from the same column.
        objItem.InitFromSqlCeResultSet(lAdjustMentNo, objRec)

    End Sub
    Public Sub Clear()
        m_arrRecs.Clear()
    End Sub


    ''' <summary>
    ''' Removing a line that is not cached does nothing.
    ''' </summary>
    Public Sub RemoveLine(ByVal iLineNo As Integer)
        If m_arrRecs.ContainsKey(iLineNo) Then
            m_arrRecs.Remove(iLineNo)
        End If

    End Sub
End Class

''' <summary>
''' One adjustment line, made up of a requirement that selects basket items and a reward that
''' changes the price, loaded from a named-column row or a positional result set.
''' </summary>
<Serializable()> Public Class cAdjustmentWatchesItem

    ''' <summary>
    ''' These numbers are what the loaders read from the requirement-method column and what the
    ''' combo ItemData carries, so renumbering them would change the meaning of stored rows.
    ''' </summary>
    Enum eNumReqMethod
        eReqMethodAllInBasket = 0
        eReqMethodOrderXItems = 1
        eReqMethodSelectedItem = 2
        eReqMethodOrderXSameItems = 3
    End Enum
    ''' <summary>
    ''' These numbers are stored in and read from the reward-method column and carried as combo
    ''' ItemData. The loaders do not range-check them, so an unlisted number shows as "Unknown" in
    ''' RewardMethodText.
    ''' </summary>
    Enum enumRewardMethod
        eNumRewardNONE = 0
        eNumRewardAmountDiscount = 1
        eNumRewardSetPrice = 2
        eNumRewardPercentageDisc = 3
        eNumRewardAmountSurcharge = 4
        eNumRewardPercentSurcharge = 5
        eNumRewardOpenPercDisc = 6
        eNumRewardOpenAmountDisc = 7
        eNumRewardOpenPercentSurcharge = 8
        eNumRewardOpenAmountSurcharge = 9
        eNumRewardAmountSurchargePerCover = 10
        eNumRewardPercentDiscCheapestItem = 11
        eNumRewardOpenSetPrice = 12
    End Enum


    Public m_lAdjustMentNo As Long
    Public m_LineNum As Integer
    Public m_AdjustMentGroupNumber As Integer
    Public m_Description As String

    Public m_RequireMentMethod As eNumReqMethod
    Public m_RequireMentValue As Double
    Public m_RequireMentMinValue As Double
    Public m_RequireMentMaxValue As Double

    Public m_RewardMethod As enumRewardMethod
    Public m_RewardValue As Double
    Public m_RewardMinValue As Double
    Public m_RewardMaxValue As Double

    Public m_dChargeExtraOver As Double = 0
    ''' <summary>
    ''' Neither loader sets this; it is cleared by the cache's ResetOpenCalc.
    ''' </summary>
    Public m_bOpenDiscEntered As Boolean = False
    ''' <summary>
    ''' Despite its prefix this is a Double, and it is reset to 0 alongside the flag.
    ''' </summary>
    Public m_bOpenDiscValueEntered As Double = 0


    ''' <summary>
    ''' Returns False only for eNumRewardNONE, so any other number, including one outside the enum,
    ''' counts as set.
    ''' </summary>
    Public ReadOnly Property HasRewardMethodSet() As Boolean
        Get
            If m_RewardMethod = enumRewardMethod.eNumRewardNONE Then
                Return False
            End If
            Return True

        End Get
    End Property
    ''' <summary>
    ''' For example, method 3 with value 10 gives "10% Discount" and method 2 with value 5 gives
    ''' "Set Price Of 5". The open percentage forms put a space before the sign, as in "10 Open %
    ''' Discount".
    ''' </summary>
    Public ReadOnly Property RewardMethodText() As String
        Get
            Dim sRes As String = "Unknown"

            Select Case m_RewardMethod
                Case enumRewardMethod.eNumRewardAmountDiscount
                    sRes = m_RewardValue & " Amount Discount"

                Case enumRewardMethod.eNumRewardOpenAmountDisc
                    sRes = m_RewardValue & " Open Amount Discount"

                Case enumRewardMethod.eNumRewardAmountSurcharge
                    sRes = m_RewardValue & " Amount Surcharge"

                Case enumRewardMethod.eNumRewardOpenAmountSurcharge
                    sRes = m_RewardValue & " Open Amount Surcharge"

                Case enumRewardMethod.eNumRewardAmountSurchargePerCover
                    sRes = m_RewardValue & " Surcharge Per Cover"

                Case enumRewardMethod.eNumRewardNONE
                    sRes = "None"

                Case enumRewardMethod.eNumRewardPercentageDisc
                    sRes = m_RewardValue & "% Discount"

                Case enumRewardMethod.eNumRewardPercentDiscCheapestItem
                    sRes = m_RewardValue & "% Discount Cheapest Item"

                Case enumRewardMethod.eNumRewardOpenPercDisc
                    sRes = m_RewardValue & " Open % Discount"

                Case enumRewardMethod.eNumRewardPercentSurcharge
                    sRes = m_RewardValue & "% Surcharge"

                Case enumRewardMethod.eNumRewardOpenPercentSurcharge
                    sRes = m_RewardValue & " Open % Surcharge"

                Case enumRewardMethod.eNumRewardSetPrice
                    sRes = "Set Price Of " & m_RewardValue

                Case enumRewardMethod.eNumRewardOpenSetPrice
                    sRes = m_RewardValue & " Open Set Price"

            End Select

            Return sRes
        End Get
    End Property

    Public ReadOnly Property RequirementText() As String
        Get
            Dim sRes As String = "Unknown"

            Select Case m_RequireMentMethod
                Case eNumReqMethod.eReqMethodAllInBasket
                    sRes = "All Items In Basket"

                Case eNumReqMethod.eReqMethodOrderXItems
                    ' Any count below 2 takes the singular noun, so 1 gives "Order 1 Item From
                    ' Basket", and 0 and 1.5 are also singular.
                    If m_RequireMentValue < 2 Then
                        sRes = "Order " & m_RequireMentValue & " Item From Basket"
                    Else
                        sRes = "Order " & m_RequireMentValue & " Items From Basket"
                    End If

                Case eNumReqMethod.eReqMethodOrderXSameItems
                    If m_RequireMentValue < 2 Then
                        sRes = "Order " & m_RequireMentValue & " Same Item From Basket"
                    Else
                        sRes = "Order " & m_RequireMentValue & " Same Items From Basket"
                    End If

                Case eNumReqMethod.eReqMethodSelectedItem
                    sRes = "Selected Item"

            End Select

            Return sRes

        End Get
    End Property
    ''' <summary>
    ''' The list order differs from the enum numbering, since value 3 is added before value 2. A
    ''' selection must therefore be mapped through ItemData, not through the list index.
    ''' </summary>
    Public Shared Sub InitRequirementCombo(ByRef comReqLevel As CustomControl.ComboBoxEx)
        comReqLevel.Items.Clear()
        comReqLevel.AddCol(1, 400)
        Dim Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "All Items In Basket"
        Item.ItemData = eNumReqMethod.eReqMethodAllInBasket
        comReqLevel.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "(x) Items From Basket"
        Item.ItemData = eNumReqMethod.eReqMethodOrderXItems
        comReqLevel.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "(x) Same Items From Basket"
        Item.ItemData = eNumReqMethod.eReqMethodOrderXSameItems
        comReqLevel.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Selected Item"
        Item.ItemData = eNumReqMethod.eReqMethodSelectedItem
        comReqLevel.Items.Add(Item)


    End Sub

    ''' <summary>
    ''' Every one of the thirteen reward methods appears once, but not in numeric order (value 7 is
    ''' second), so selections must be read through ItemData.
    ''' </summary>
    Public Shared Sub InitRewardMethodCombo(ByRef comReward As CustomControl.ComboBoxEx)
        comReward.Items.Clear()
        comReward.AddCol(1, 800)
        Dim Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "<<NONE>>"
        Item.ItemData = enumRewardMethod.eNumRewardNONE
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Amount Discount"
        Item.ItemData = enumRewardMethod.eNumRewardAmountDiscount
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Open Amount Discount"
        Item.ItemData = enumRewardMethod.eNumRewardOpenAmountDisc
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Set Price"
        Item.ItemData = enumRewardMethod.eNumRewardSetPrice
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Open Set Price"
        Item.ItemData = enumRewardMethod.eNumRewardOpenSetPrice
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Percentage Discount"
        Item.ItemData = enumRewardMethod.eNumRewardPercentageDisc
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Percentage Discount Cheapest Item"
        Item.ItemData = enumRewardMethod.eNumRewardPercentDiscCheapestItem
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Open Percentage Discount"
        Item.ItemData = enumRewardMethod.eNumRewardOpenPercDisc
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Amount Surcharge"
        Item.ItemData = enumRewardMethod.eNumRewardAmountSurcharge
        comReward.Items.Add(Item)


        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Open Amount Surcharge"
        Item.ItemData = enumRewardMethod.eNumRewardOpenAmountSurcharge
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Percentage Surcharge"
        Item.ItemData = enumRewardMethod.eNumRewardPercentSurcharge
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Open Percentage Surcharge"
        Item.ItemData = enumRewardMethod.eNumRewardOpenPercentSurcharge
        comReward.Items.Add(Item)

        Item = New CustomControl.ComboBoxExItem
        Item.Item(1) = "Amount Surcharge Per Cover"
        Item.ItemData = enumRewardMethod.eNumRewardAmountSurchargePerCover
        comReward.Items.Add(Item)

    End Sub
    ''' <summary>
    ''' Returns True for both set-price methods, fixed and open. IsAmountDiscount and
    ''' IsFixedValueAdjustment also include both of them.
    ''' </summary>
    Public ReadOnly Property SetPriceAdjustment() As Boolean
        Get
            If m_RewardMethod = enumRewardMethod.eNumRewardOpenSetPrice Then Return True
            If m_RewardMethod = enumRewardMethod.eNumRewardSetPrice Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns True for the same seven methods as IsFixedValueAdjustment: the set-price, amount and
    ''' per-cover ones, fixed or open. Every percentage method returns False, so a new reward method
    ''' must be added to both properties to keep them agreeing.
    ''' </summary>
    Public ReadOnly Property IsAmountDiscount() As Boolean
        Get
            If m_RewardMethod = enumRewardMethod.eNumRewardOpenSetPrice Then Return True
            If m_RewardMethod = enumRewardMethod.eNumRewardSetPrice Then Return True

            If m_RewardMethod = enumRewardMethod.eNumRewardAmountDiscount Then Return True
            If m_RewardMethod = enumRewardMethod.eNumRewardAmountSurcharge Then Return True

            If m_RewardMethod = enumRewardMethod.eNumRewardOpenAmountDisc Then Return True
            If m_RewardMethod = enumRewardMethod.eNumRewardOpenAmountSurcharge Then Return True
            If m_RewardMethod = enumRewardMethod.eNumRewardAmountSurchargePerCover Then Return True

            Return False
        End Get
    End Property
    Public ReadOnly Property IsFixedValueAdjustment() As Boolean
        Get
            Select Case m_RewardMethod
                Case enumRewardMethod.eNumRewardAmountDiscount, enumRewardMethod.eNumRewardAmountSurcharge, enumRewardMethod.eNumRewardAmountSurchargePerCover, _
                enumRewardMethod.eNumRewardOpenAmountDisc, enumRewardMethod.eNumRewardOpenAmountSurcharge, _
                enumRewardMethod.eNumRewardSetPrice, enumRewardMethod.eNumRewardOpenSetPrice
                    Return True
                Case Else
                    Return False
            End Select

        End Get
    End Property


    ''' <summary>
    ''' Returns True for the two requirement methods that use m_RequireMentValue as an item count,
    ''' which are also the cases where RequirementText prints that count.
    ''' </summary>
    Public ReadOnly Property XItemsAdjustment() As Boolean
        Get
            Select Case m_RequireMentMethod

                Case eNumReqMethod.eReqMethodOrderXItems
                    Return True
                Case eNumReqMethod.eReqMethodOrderXSameItems
                    Return True
                Case Else
                    Return False
            End Select

        End Get
    End Property

    ''' <summary>
    ''' The adjustment number comes from the caller because the positional columns read here do not
    ''' include it.
    ''' </summary>
    Public Sub InitFromSqlCeResultSet(ByVal lAdjustMentNo As Long, ByRef objRec As cRecordset)
        m_lAdjustMentNo = lAdjustMentNo
        ' Columns map by position: 2 is the line number, 3 the group, 4 the description, 5 and 6
        ' the requirement method and value, and 7 the requirement maximum with 8 its minimum.
        ' Columns 9 to 12 are the reward method, value, minimum and maximum, and 14 is
        ' m_dChargeExtraOver, so the query's column order must match.
        m_LineNum = objRec.OpenResultSetItemDecimal(2)
        m_AdjustMentGroupNumber = objRec.OpenResultSetItemDecimal(3)
        m_Description = objRec.OpenResultSetItemString(4)
        m_RequireMentMethod = objRec.OpenResultSetItemDecimal(5)
        m_RequireMentValue = objRec.OpenResultSetItemDecimal(6)
        m_RequireMentMaxValue = objRec.OpenResultSetItemDecimal(7)
        m_RequireMentMinValue = objRec.OpenResultSetItemDecimal(8)
        m_RewardMethod = objRec.OpenResultSetItemDecimal(9)
        m_RewardValue = objRec.OpenResultSetItemDecimal(10)
        m_RewardMinValue = objRec.OpenResultSetItemDecimal(11)
        m_RewardMaxValue = objRec.OpenResultSetItemDecimal(12)
        m_dChargeExtraOver = objRec.OpenResultSetItemDecimal(14)

    End Sub

    ''' <summary>
    ''' Reads by column name, so column order does not matter, and the adjustment number comes from
    ''' the row itself. Like the positional loader, it leaves the open-discount fields untouched.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lAdjustMentNo = dbRec.LongValue("AdjustMentNo")
        m_LineNum = dbRec.Fields("LineNum")
        m_AdjustMentGroupNumber = dbRec.Fields("AdjustMentGroupNo")
        m_Description = dbRec.StringValue("Description")

        m_RequireMentMethod = dbRec.Fields("RequireMentMethod")
        m_RequireMentValue = dbRec.Fields("RequireMentValue")

        m_RewardMethod = dbRec.Fields("RewardMethod")

        m_RequireMentMaxValue = dbRec.Fields("RequireMentMaxValue")
        m_RequireMentMinValue = dbRec.Fields("RequireMentMinValue")
        m_RewardValue = dbRec.Fields("RewardValue")
        m_RewardMinValue = dbRec.Fields("RewardMinValue")
        m_RewardMaxValue = dbRec.Fields("RewardMaxValue")
        m_dChargeExtraOver = dbRec.Fields("ChargeExtraOver")

    End Sub
End Class
