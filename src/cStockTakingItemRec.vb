''' <summary>
''' Holds one stock-take line in memory: product identity, SK and RU sizes, unit names and counts,
''' location, cost and a set of barcodes. Setters for counts, sizes and unit names set ItemChanged
''' only when the value really differs, while the BarCode setter sets ProductChanged, so a count
''' edit can be told from a product edit. Both flags stay set until a caller clears them. SKUTotal
''' adds the RU count, converted through cStockTakingUnits, to the SK count.
''' </summary>
Public Class cStockTakingItemRec

    Public m_lProductNo As Long
    Public m_szDescription As String
    Private m_szSKUnitName As String
    Private m_dSKSize As Double
    Public m_iTaxCode As Integer
    Public m_eItemType As cStockTakingProducts.eNumItemType '1 =Each, 2=Weighed, 3=Variable Price, 4=ListItem
    Private m_szRUUnitName As String
    Private m_dRUSize As Double

    Private m_dSKCountQty As Double
    Private m_dRUCountQty As Double 'Units Counted

    Public m_dOrigQty As Double 'Count Originally
    Public m_lLineNo As Long
    Public m_lCat As Long
    Public m_lSubCat As Long
    Public m_szSupplier As String
    Public m_lID As Long
    Public m_szLocation As String
    Public m_dProdCost As Double
    Private m_szBarCode As String
    Private m_bItemChanged As Boolean
    Private m_bProductChanged As Boolean

    Public Property RUSize() As Double
        Get
            Return m_dRUSize
        End Get
        Set(value As Double)
            If m_dRUSize <> value Then
                m_bItemChanged = True
                m_dRUSize = value
            End If
        End Set
    End Property

    Public Property SKCountQty() As Double
        Get
            Return m_dSKCountQty
        End Get
        Set(value As Double)
            If m_dSKCountQty <> value Then
                m_bItemChanged = True
                m_dSKCountQty = value
            End If
        End Set
    End Property

    Public Property RUCountQty() As Double
        Get
            Return m_dRUCountQty
        End Get
        Set(value As Double)
            If m_dRUCountQty <> value Then
                m_bItemChanged = True
                m_dRUCountQty = value
            End If
        End Set
    End Property

    Public Property SKSize() As Double
        Get
            Return m_dSKSize
        End Get
        Set(value As Double)
            If m_dSKSize <> value Then
                m_bItemChanged = True
                m_dSKSize = value
            End If
        End Set
    End Property

    Public Property RUUnitName() As String
        Get
            If m_szRUUnitName Is Nothing Then Return String.Empty
            Return m_szRUUnitName
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as empty, so assigning "" to an unset name does
            ' not flag a change.
            If m_szRUUnitName <> value Then
                m_bItemChanged = True
                m_szRUUnitName = value
            End If
        End Set
    End Property

    Public Property SKUnitName() As String
        Get
            If m_szSKUnitName Is Nothing Then Return String.Empty
            Return m_szSKUnitName
        End Get
        Set(value As String)
            If m_szSKUnitName <> value Then
                m_bItemChanged = True
                m_szSKUnitName = value
            End If
        End Set
    End Property

    Private m_arrBarCodes As Hashtable

    Public Sub New()
        m_arrBarCodes = New Hashtable
    End Sub

    ''' <summary>
    ''' Codes are stored in upper case, so later lookups ignore case. Empty codes and repeats are
    ''' ignored; Nothing must not be passed, since Length is read first.
    ''' </summary>
    Public Sub AddBarCode(ByVal szBarCode As String)
        If szBarCode.Length > 0 Then
            If m_arrBarCodes.ContainsKey(szBarCode.ToUpper) = False Then m_arrBarCodes.Add(szBarCode.ToUpper, szBarCode.ToUpper)
        End If
    End Sub

    Public Function HasBarCode(ByVal szBarCode As String) As Boolean
        Dim bRet As Boolean

        ' An empty code skips the lookup and returns the default False.
        If szBarCode.Length > 0 Then
            If m_arrBarCodes.ContainsKey(szBarCode.ToUpper) Then
                bRet = True
            Else
                bRet = False
            End If
        End If
        Return bRet
    End Function

    Public Property BarCode() As String
        Get
            If m_szBarCode Is Nothing Then Return String.Empty
            Return m_szBarCode
        End Get
        Set(value As String)
            ' BarCode is kept apart from the set built by AddBarCode, so HasBarCode only finds it
            ' if it was also added there.
            If m_szBarCode <> value Then
                m_szBarCode = value
                m_bProductChanged = True
            End If
        End Set
    End Property

    Public Property ItemChanged() As Boolean
        Get
            Return m_bItemChanged
        End Get
        Set(value As Boolean)
            m_bItemChanged = value
        End Set
    End Property

    Public Property ProductChanged() As Boolean
        Get
            Return m_bProductChanged
        End Get
        Set(value As Boolean)
            m_bProductChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from the SK count and, when the RU count is non-zero, adds it converted into SK size
    ''' and unit. For example, SK count 2 plus a conversion result of 1.5 gives 3.5. A failed
    ''' conversion silently drops the RU part. The result is rounded to 4 decimals.
    ''' </summary>
    Public ReadOnly Property SKUTotal() As Double
        Get
            Dim objConvert As cStockTakingUnits = New cStockTakingUnits
            Dim objItemUnit As cStockTakingUnits.cConvertResult
            Dim dQty As Double
            dQty = m_dSKCountQty
            If m_dRUCountQty <> 0 Then
                objItemUnit = objConvert.Convert(m_dRUCountQty, m_dRUSize, m_szRUUnitName, m_dSKSize, m_szSKUnitName)
                If objItemUnit.m_bError = False Then dQty = dQty + objItemUnit.m_dResult
            End If
            Return Math.Round(dQty, 4)
        End Get
    End Property
End Class
