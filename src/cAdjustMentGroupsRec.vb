''' <summary>
''' One adjustment group (basket) head row of the AdjustmentGroups table. Its lines are held by
''' cAdjustMentGroupsDetail.
''' </summary>
Public Class cAdjustMentGroupsRec

    ''' <summary>
    ''' Result of one item check. m_bOK is True only when the item belongs to the group.
    ''' </summary>
    Public Class cIsItemInGroup
        Public m_bOK As Boolean = False
    End Class

    Private m_iAdjustmentGroupNo As Integer
    Private m_szDescription As String = String.Empty
    Private m_iModifierNo As Integer
    Private m_bExcludeCondiments As Boolean

    Public ReadOnly Property AdjustmentGroupNo() As Integer
        Get
            Return m_iAdjustmentGroupNo
        End Get
    End Property

    ''' <summary>
    ''' Never Nothing.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            If m_szDescription Is Nothing Then Return String.Empty
            Return m_szDescription
        End Get
    End Property

    ''' <summary>
    ''' For example, group 3 named "Drinks" gives "3 - Drinks".
    ''' </summary>
    Public ReadOnly Property DescriptionWithNumber() As String
        Get
            Return m_iAdjustmentGroupNo & " - " & Description
        End Get
    End Property

    ''' <summary>
    ''' 0 or less means the group takes items sold with any modifier.
    ''' </summary>
    Public ReadOnly Property ModifierNo() As Integer
        Get
            Return m_iModifierNo
        End Get
    End Property

    ''' <summary>
    ''' The group's own rules come first: an item sold as a condiment when the group excludes
    ''' condiments, an item with a modifier other than the group's, or a price level on which the
    ''' group is prohibited (cPriceLevelRestrictions) is not in the group. Otherwise the group's
    ''' lines decide, as in cAdjustMentGroupsDetailCacheRec.BelongsToBasket; a group with no lines
    ''' holds no items.
    ''' </summary>
    Public Function BelongsToBasket(ByVal lPluNo As Long, ByVal lSalesGroup As Long, ByVal lMajorGroup As Long, _
                                    ByVal iModifierNo As Integer, ByVal bSoldAsCondiment As Boolean, ByVal lPriceLevel As Long) As cIsItemInGroup
        Dim objRet As New cIsItemInGroup

        If bSoldAsCondiment AndAlso m_bExcludeCondiments Then Return objRet
        If iModifierNo > 0 AndAlso m_iModifierNo > 0 AndAlso iModifierNo <> m_iModifierNo Then Return objRet
        If cPriceLevelRestrictions.IsRestricted(cPriceLevelRestrictionsRec.eNumRestrictionTypes.eAdjustmentGroups, m_iAdjustmentGroupNo, lPriceLevel) Then Return objRet

        Dim objBasket As cAdjustMentGroupsDetailCacheRec = (New cAdjustMentGroupsDetail).FindCache(m_iAdjustmentGroupNo)
        If objBasket IsNot Nothing Then
            objRet.m_bOK = objBasket.BelongsToBasket(lPluNo, lSalesGroup, lMajorGroup, iModifierNo).m_bOK
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' dbRec must be positioned on an AdjustmentGroups row.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_iAdjustmentGroupNo = dbRec.IntValue("AdjustMentNo")
        m_szDescription = dbRec.StringValue("Description")
        m_iModifierNo = dbRec.IntValue("ModifierNo")
        m_bExcludeCondiments = dbRec.BoolValue("ExcludeCondiments")
    End Sub
End Class
