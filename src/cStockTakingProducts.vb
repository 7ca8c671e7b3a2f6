' Defines the StockTakingProducts table schema, keeps a process-wide cache of its rows, and fills
' a rounded list view from count records. The constructor builds the shared field and index lists
' once. Cache scans the whole table, and for each row UpdateCache copies the current recordset
' position into a cProductRec stored under an uppercased Location:Category:ProductNo:LineNum key.
' FindCache, GetCache and SortedCache load the cache on first use, so callers need not call Cache
' first. DeleteCacheRec and UpdateCache keep single entries in step with the row the recordset is
' positioned on.
Imports System.Drawing
Imports EposDatabase.FunctionFlags
Imports CustomControl

Public Class cStockTakingProducts
    Inherits cRecordset

    ''' <summary>
    ''' Rebuilds the view from scratch: it clears it, adds the columns for the chosen entry method,
    ''' adds one row per record in arritems that passes both filters, and finally sorts by the
    ''' description column. lSubCat of zero or less means any sub category, and eItemType of -1
    ''' means any item type; otherwise each must match exactly. For example, lSubCat 3 with
    ''' eItemType -1 keeps only records whose m_lSubCat is 3. An entry method outside the three
    ''' cases adds no columns and leaves each row without cell values.
    ''' </summary>
    Public Sub InitRoundedListView(ByRef objView As RoundedListview, ByVal arritems As ArrayList, ByVal lSubCat As Int64, ByVal eEntryMethod As cStockTaking.eEntryMethod, ByVal eItemType As Integer)
        objView.ClearItems()

        Dim objRoundedItem As RoundedListview.RoundedListViewItem
        ' One instance formats the size and unit text for every row.
        Dim objUnits As New cStockTakingUnits

        objView.ShowHeaders = True

        Select Case eEntryMethod

            ' eBoth shows the SKU and RSU size and quantity pairs side by side plus the SKU total;
            ' eRSU and eSKU show only their own pair.
            Case cStockTaking.eEntryMethod.eBoth
                objView.AddCol(1, 1, "XXXXXXXX", StringAlignment.Near, "No")
                objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Description")
                objView.AddCol(3, 1, "Case SizeXXXXXX", StringAlignment.Near, "Case Size")
                objView.AddCol(4, 1, "XXXXXXX", StringAlignment.Near, "Qty")
                objView.AddCol(5, 1, "Case SizeXXXXXX", StringAlignment.Near, "Case Size")
                objView.AddCol(6, 1, "XXXXXXX", StringAlignment.Near, "Qty")
                objView.AddCol(7, 1, "XXXXXXXXXX", StringAlignment.Near, "Total For SKU")

            Case cStockTaking.eEntryMethod.eRSU
                objView.AddCol(1, 1, "XXXXXXXX", StringAlignment.Near, "No")
                objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Description")
                objView.AddCol(3, 1, "Case SizeXXXXXX", StringAlignment.Near, "RSU Size")
                objView.AddCol(4, 1, "XXXXXXX", StringAlignment.Near, "Qty")

            Case cStockTaking.eEntryMethod.eSKU
                objView.AddCol(1, 1, "XXXXXXXX", StringAlignment.Near, "No")
                objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Description")
                objView.AddCol(3, 1, "Case SizeXXXXXX", StringAlignment.Near, "SKU Size")
                objView.AddCol(4, 1, "XXXXXXX", StringAlignment.Near, "Qty")

        End Select

        objView.SizeToCols(2)
        objView.ItemPadding = 12

        Dim rec As cStockTakingItemRec
        Dim bDoit As Boolean
        bDoit = False
        If arritems.Count > 0 Then
            For Each rec In arritems

                ' bDoit is assigned on every path here, so the previous record's result never
                ' carries over.
                If lSubCat > 0 Then
                    If rec.m_lSubCat = lSubCat Then
                        bDoit = True
                    Else
                        bDoit = False
                    End If
                Else
                    bDoit = True
                End If

                If bDoit Then
                    ' The item type test only runs for records that already passed the sub
                    ' category test, so both conditions must hold.
                    If eItemType <> -1 Then
                        If rec.m_eItemType = eItemType Then
                            bDoit = True
                        Else
                            bDoit = False
                        End If
                    End If
                End If


                If bDoit Then
                    objRoundedItem = New RoundedListview.RoundedListViewItem
                    Select Case eEntryMethod
                        Case cStockTaking.eEntryMethod.eBoth
                            objRoundedItem.Item(1, 1) = rec.m_lProductNo
                            objRoundedItem.Item(2, 1) = rec.m_szDescription
                            objRoundedItem.Item(3, 1) = objUnits.FormatUnit(rec.SKSize, rec.SKUnitName, "")
                            objRoundedItem.Item(4, 1) = rec.SKCountQty
                            objRoundedItem.Item(5, 1) = objUnits.FormatUnit(rec.RUSize, rec.RUUnitName, "")
                            objRoundedItem.Item(6, 1) = rec.RUCountQty
                            objRoundedItem.Item(7, 1) = rec.SKUTotal

                        Case cStockTaking.eEntryMethod.eRSU
                            objRoundedItem.Item(1, 1) = rec.m_lProductNo
                            objRoundedItem.Item(2, 1) = rec.m_szDescription
                            objRoundedItem.Item(3, 1) = objUnits.FormatUnit(rec.RUSize, rec.RUUnitName, "")
                            objRoundedItem.Item(4, 1) = rec.RUCountQty

                        Case cStockTaking.eEntryMethod.eSKU
                            objRoundedItem.Item(1, 1) = rec.m_lProductNo
                            objRoundedItem.Item(2, 1) = rec.m_szDescription
                            objRoundedItem.Item(3, 1) = objUnits.FormatUnit(rec.SKSize, rec.SKUnitName, "")
                            objRoundedItem.Item(4, 1) = rec.SKCountQty

                    End Select

                    objRoundedItem.ItemData = rec
                    objView.AddItem(objRoundedItem)
                End If
            Next rec
        End If

        ' Sorting happens after all rows are added and orders them by description as text,
        ' ascending.
        objView.Sort(2, RoundedListview.RoundedListViewItem.eSortOrder.StringSortAsc)
        objView.SafeInvalidate()
    End Sub


    ''' <summary>
    ''' Sets every existing row to a fixed value when one of two bit columns is named: InUse becomes
    ''' 1 and DontShowInCountSheet 0. The name is matched without regard to case, any other name
    ''' does nothing, and the name is placed into the SQL as given.
    ''' </summary>
    Public Overrides Sub OnNewFieldCreated(ByVal szFieldName As String)

        Select Case szFieldName.ToLower
            Case "inuse"
                Execute("UPDATE " & Me.TableName & " SET " & szFieldName & " = 1", True)

            Case "dontshowincountsheet"
                Execute("UPDATE " & Me.TableName & " SET " & szFieldName & " = 0", True)


        End Select
    End Sub

    ''' <summary>
    ''' These lists are Shared, so the first constructed instance builds them and every later
    ''' instance reuses them.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection

    Private Shared m_CollProgramInfo As cCollection

    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared cache of cProductRec objects keyed by the uppercased CacheKey; it stays Nothing until
    ''' Cache or UpdateCache first runs.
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
        Me.TableName = "StockTakingProducts"

        ' Only the first construction fills the shared lists; later instances just set their own
        ' TableName.
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 6, False, "")
            ' Category Type - Drinks, Draught, Wine etc - basic groupings
            AddField("Category", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("ProductNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "")

            ' Sub Cat Type - Spirits, Liquers inside the major category of drinks
            AddField("SubCat", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("LineNum", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")

            ' Description - Gin,Vodka etc etc
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")

            ' Case and normal sizes and units used
            ' 1,2,4,6 BOTTLES, 300ML etc


            AddField("SKSize", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
            AddField("SKUnit", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("RUSize", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
            AddField("RUUnit", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")

            ' Barcode and Supplier Code.
            AddField("BarCode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")

            AddField("ProdCost", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")

            AddField("Supplier", cFieldInfo.enumdbFieldType.nVarCharField, 0, 10, False, "")

            AddField("TaxNo", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")


            AddField("InUse", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")

            AddField("DontShowInCountSheet", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")


        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            AddIndex(1, New String() {"Location", "Category"}, False)
            ' This index covers the same four columns that make up CacheKey.
            AddIndex(2, New String() {"Location", "Category", "ProductNo", "LineNum"}, True)
        End If

    End Sub
    Public Enum eNumItemType
        eProduct = 0
        eRecipe = 1
    End Enum

    ''' <summary>
    ''' Joins the current row's key columns with colons; Location BAR, Category 2, ProductNo 105 and
    ''' LineNum 1 give BAR:2:105:1. This property does not change case, and the cache methods
    ''' uppercase it before every lookup.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.StringValue("Location") & ":" & Me.LongValue("Category").ToString & ":" & Me.LongValue("ProductNo").ToString & ":" & Me.LongValue("LineNum").ToString
        End Get
    End Property

    ''' <summary>
    ''' Removes the entry for the row the recordset is on; a missing cache or missing key is
    ''' ignored.
    ''' </summary>
    Public Overrides Sub DeleteCacheRec()
        Dim szKey As String
        szKey = Me.CacheKey.ToUpper

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(szKey) Then
                m_Cache.Remove(szKey)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the current row into the cached object for its key, creating the table and the entry
    ''' as needed. An existing cProductRec is overwritten in place, so anyone already holding that
    ''' object sees the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim rec As cProductRec
        Dim szKey As String

        szKey = Me.CacheKey


        If m_Cache Is Nothing Then m_Cache = New Hashtable
        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(szKey.ToUpper) Then
                rec = m_Cache(szKey.ToUpper)
            Else
                rec = New cProductRec
                m_Cache.Add(szKey.ToUpper, rec)
            End If

            rec.InitFromDatabase(Me)

        End If
    End Sub

    ''' <summary>
    ''' Deletes rows whose Location is blank.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Me.Execute("DELETE From " & Me.TableName & " Where Location = ''", True)
    End Sub


    ''' <summary>
    ''' Rebuilds the cache from a full table scan. An existing table is cleared rather than
    ''' replaced, so entries for rows no longer in the table disappear. Close runs whether or not
    ''' Open succeeded.
    ''' </summary>
    Public Overrides Sub Cache()

        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Me.Open("Select * from " & Me.TableName, True) Then
            Do While Me.EOF = False

                ' UpdateCache reads the current row, so it must run before MoveNext.
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    Public Function FindCache(ByVal szLocation As String, ByVal lCat As Long, ByVal lProdNo As Long, ByVal lLineNo As Long) As cProductRec

        Dim szKey As String
        If m_Cache Is Nothing Then
            Me.Cache()
        End If
        szKey = (szLocation & ":" & lCat & ":" & lProdNo & ":" & lLineNo).ToUpper
        If m_Cache.ContainsKey(szKey) Then
            FindCache = m_Cache(szKey)
        Else
            FindCache = Nothing
        End If
    End Function

    Public Function GetCache() As Hashtable
        If m_Cache Is Nothing Then
            Me.Cache()
        End If

        If m_Cache IsNot Nothing Then
            ' Hashtable.Clone is a shallow copy: callers may add or remove entries without
            ' touching the shared cache, but the cProductRec objects inside are the ones the cache
            ' holds.
            GetCache = m_Cache.Clone
        Else
            GetCache = Nothing
        End If
    End Function

    ''' <summary>
    ''' Copies the cache into a SortedList ordered by key text, so BAR:10:... sorts before
    ''' BAR:2:.... When the cache is empty the result is Nothing rather than an empty list.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim de As DictionaryEntry
            Dim coll As Hashtable
            Dim res As SortedList = Nothing

            coll = Me.GetCache
            If coll IsNot Nothing Then
                For Each de In coll
                    If res Is Nothing Then res = New SortedList
                    res.Add(de.Key, de.Value)
                Next
            End If
            Return res
        End Get
    End Property


    Public Class cProductSender
        Public Class cUpdateRec
            Public m_lCategory As Long, m_lProductno As Long, m_lLineNo As Integer, m_szBarCode As String
        End Class

        Private m_arrProductsToUpdate As New ArrayList

    End Class

    ' For caching
    Public Class cProductRec
        ''' <summary>
        ''' Each field mirrors one table column, and InitFromDatabase fills them from the current
        ''' row, with LineNum going into m_lSuppProdLineNo.
        ''' </summary>
        Public m_szLocation As String           ' Stock Location
        Public m_lCategory As Long              ' Main Category : Drinks/Draught/Wine etc
        Public m_lProductNo As Long             ' Item Product Number
        Public m_lSubCat As Long                ' Sub category eg : Spirits/Liqueurs inside the Drinks Main Category
        Public m_lSuppProdLineNo As Long        ' Supplier Product Line No.
        Public m_szDescription As String        ' Items description
        Public m_szSupplier As String           ' Item Suppier
        Public m_dSKSize As Double              ' Case, pack or smallest unit size
        Public m_iTaxCode As Integer
        Public m_bInUse As Boolean
        Public m_bDontShowInCountSheets As Boolean
        Public m_szSKUnit As String             ' Case/Pack unit - bottles/pieces etc
        Public m_dRUSize As Double              ' Normal size eg 300ML, 500ML etc
        Public m_szRUUnit As String             ' Normal unit size - ML, Grams etc

        Private m_szBarcode As String          ' Bar Code info
        Public m_dProdCost As Double           ' Buying cost

        Private m_bProductChanged As Boolean   ' Flag to say data changed to this item and needs updateing


        Public Property ProductChanged() As Boolean
            Get
                Return Me.m_bProductChanged
            End Get
            Set(ByVal value As Boolean)
                Me.m_bProductChanged = value
            End Set
        End Property


        ''' <summary>
        ''' The getter never returns Nothing. The setter flags ProductChanged only when the value
        ''' differs, and VB string comparison treats Nothing and an empty string as equal, so
        ''' setting an empty string on an unset barcode is not a change.
        ''' </summary>
        Public Property Barcode() As String
            Get
                If m_szBarcode Is Nothing Then
                    Barcode = String.Empty
                Else
                    Barcode = m_szBarcode
                End If

            End Get
            Set(ByVal value As String)
                If value <> m_szBarcode Then
                    m_szBarcode = value
                    Me.m_bProductChanged = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads the row the recordset is currently positioned on, so the caller must have an open
        ''' recordset that is not at EOF.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal rst As cRecordset)
            Me.m_szLocation = rst.StringValue("Location")
            Me.m_lCategory = rst.LongValue("Category")
            Me.m_lProductNo = rst.LongValue("ProductNo")
            Me.m_lSubCat = rst.LongValue("SubCat")
            Me.m_lSuppProdLineNo = rst.LongValue("LineNum")
            Me.m_szDescription = rst.StringValue("Description")
            Me.m_szSupplier = rst.StringValue("Supplier")

            Me.m_dSKSize = rst.DoubleValue("SKSize")
            Me.m_szSKUnit = rst.StringValue("SKUnit")
            Me.m_dRUSize = rst.DoubleValue("RUSize")
            Me.m_szRUUnit = rst.StringValue("RUUnit")

            ' Writing the field directly rather than through Barcode means loading a row never
            ' sets ProductChanged.
            Me.m_szBarcode = rst.StringValue("BarCode")
            Me.m_dProdCost = rst.DoubleValue("ProdCost")
            Me.m_iTaxCode = rst.IntValue("TaxNo")

            Me.m_bInUse = rst.BoolValue("Inuse")
            Me.m_bDontShowInCountSheets = rst.BoolValue("DontShowInCountSheet")

        End Sub
    End Class

End Class
