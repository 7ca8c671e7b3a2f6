''' <summary>
''' Maps the StockTakingOrderDetail table, one row per product line of a stock-taking order, and
''' fills a rounded list view with the lines of one order. The constructor describes the table's
''' fields and index once in shared collections, which every instance then returns through FieldInfo
''' and IndexInfo. InitRoundedListView queries the lines of one order by location, supplier, order
''' type and order number. It turns each row into a cOrderDetRec through InitFromDatabase, adds
''' product descriptions from the product cache and attaches the record to its list item.
''' cOrderDetRec derives subtotal, net and gross amounts from the stored quantity, price and VAT.
''' </summary>
Public Class cStockTakingOrderDetail
    Inherits cRecordset

    ''' <summary>
    ''' Field, program and index metadata are Shared, so the first constructor call builds them and
    ''' every later instance of this table class reuses them.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides sub UpdateCache()
        
    End sub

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
        tablename = "StockTakingOrderDetail"

        ' Each block runs only while its shared collection is still Nothing, so the metadata is
        ' built once per process; without these checks every new instance would call AddField and
        ' AddIndex again.
        If m_CollProgramInfo Is Nothing = True Then
            m_CollProgramInfo = New cCollection
        End If

        If m_FieldInfo Is Nothing = True Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)

            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 6, False, "")
            AddField("OrderType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("Supplier", cFieldInfo.enumdbFieldType.nVarCharField, 0, 10, False, "")
            AddField("OrderNo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("ProdNum", cFieldInfo.enumdbFieldType.NumericField, 0, 18)
            AddField("Category", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("Price", cFieldInfo.enumdbFieldType.NumericField, 16, 29, False, "")
            AddField("Qty", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
            AddField("DelUnit", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("DelSize", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
            AddField("Discount", cFieldInfo.enumdbFieldType.NumericField, 16, 29, False, "")
            AddField("LineNum", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("VAT", cFieldInfo.enumdbFieldType.NumericField, 16, 29, False, "")
            AddField("SupLineNum", cFieldInfo.enumdbFieldType.Int, 0, 1, False, "")
            AddField("TaxNo", cFieldInfo.enumdbFieldType.Int, 0, 1, False, "")
            AddField("Temperature", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")
        End If

        If m_CollIndexes Is Nothing = True Then
            m_CollIndexes = New cCollection
            ' The index covers the same four columns that InitRoundedListView filters on, starting
            ' with Location.
            Dim aszIndex() As String = {"Location", "OrderType", "Supplier", "OrderNo"}
            AddIndex(1, aszIndex, False)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds objView from scratch: ClearItems removes earlier rows, then columns are added, then
    ''' one item is added per matching order line. Each item carries its cOrderDetRec in ItemData,
    ''' so a caller can read the full line back from a selected item.
    ''' </summary>
    Public Sub InitRoundedListView(ByVal eOrderType As cStockTakingOrderHeader.eNumOrderType, ByVal szLocation As String, ByVal szSupplier As String, ByVal szNoteNumber As String, ByRef objView As CustomControl.RoundedListview)
        objView.ClearItems()

        Dim objProducts As New cStockTakingProducts
        Dim objUnits As New cStockTakingUnits

        objView.ShowHeaders = True

        Call objView.AddCol(1, 1, "ProductNoXX", StringAlignment.Near, "Product No")
        Call objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Description")
        Call objView.AddCol(3, 1, "XXXXXXXXX", StringAlignment.Near, "Case Size")
        Call objView.AddCol(4, 1, "XXXXXX", StringAlignment.Far, "Cost")
        Call objView.AddCol(5, 1, "XXXXXX", StringAlignment.Far, "Recvd")
        Call objView.AddCol(6, 1, "SubTotalx", StringAlignment.Far, "SubTotal")
        Call objView.AddCol(7, 1, "XXXXXX", StringAlignment.Far, "Net")
        Call objView.AddCol(8, 1, "XXXXXX", StringAlignment.Far, "Vat")
        Call objView.AddCol(9, 1, "XXXXXX", StringAlignment.Far, "Gross")

        ' Only eDelivery gets the tenth Temp column; every other order type shows nine columns.
        Select Case eOrderType
            Case cStockTakingOrderHeader.eNumOrderType.eDelivery
                Call objView.AddCol(10, 1, "XXXXXX", StringAlignment.Far, "Temp")
        End Select


        Call objView.SizeToCols(2)
        objView.ItemPadding = 12

        Dim objProdRec As cStockTakingProducts.cProductRec
        Dim objOrderDet As cOrderDetRec
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem


        ' Each text filter has its single quotes doubled before it goes into the SQL text, so a
        ' supplier code A'B is sent as 'A''B'. The order type is sent as its enum number, so
        ' eDelivery is sent as 1. ORDER BY LineNum keeps the list in line order. The loop and
        ' Close run only when Open returns True.
        If Open("SELECT * FROM " & Me.TableName & " Where Location='" & Replace(szLocation, "'", "''") & "' AND Supplier='" & Replace(szSupplier, "'", "''") & "' AND OrderType=" & CInt(eOrderType) & " AND OrderNo='" & Replace(szNoteNumber, "'", "''") & "'" _
            & " ORDER BY LineNum", True) = True Then
            Do Until Me.EOF = True
                ' A new record is created for each row, so every list item owns its own
                ' cOrderDetRec.
                objOrderDet = New cOrderDetRec
                objOrderDet.InitFromDatabase(Me)


                objItem = New CustomControl.RoundedListview.RoundedListViewItem
                objItem.item(1, 1) = Me.LongValue("ProdNum")
                ' The lookup uses the szLocation argument, which equals the row's Location because
                ' of the WHERE clause, together with the row's Category, ProdNum and SupLineNum.
                objProdRec = objProducts.FindCache(szLocation, Me.LongValue("Category"), LongValue("ProdNum"), Me.LongValue("SupLineNum"))
                If objProdRec Is Nothing = False Then
                    objItem.item(2, 1) = objProdRec.m_szDescription
                    ' Setting BarCode raises ProductChanged when the code differs, so the flag is
                    ' reset right after it; a record loaded here therefore starts unchanged. With
                    ' no cached product, the record's description stays unset and the list shows a
                    ' fallback such as Product 1234.
                    objOrderDet.m_szDescription = objProdRec.m_szDescription
                    objOrderDet.BarCode = objProdRec.Barcode
                    objOrderDet.ProductChanged = False
                Else
                    objItem.item(2, 1) = "Product " & CStr(Me.LongValue("ProdNum"))
                End If
                ' Columns 3 to 10 are read from the record rather than the recordset, so the
                ' derived amounts use exactly the values that InitFromDatabase read.
                objItem.item(3, 1) = objOrderDet.FormattedUnit
                objItem.item(4, 1) = objOrderDet.m_dPrice
                objItem.item(5, 1) = objOrderDet.m_dQty
                objItem.item(6, 1) = objOrderDet.SubTotal
                objItem.item(7, 1) = objOrderDet.Net
                objItem.item(8, 1) = objOrderDet.m_dVAT
                objItem.item(9, 1) = objOrderDet.Gross
                objItem.item(10, 1) = objOrderDet.m_dTemperature


                objItem.ItemData = objOrderDet
                objView.AddItem(objItem)
                ' MoveNext must stay at the end of the loop; without it EOF never becomes True.
                Me.MoveNext()
            Loop

            Me.Close()
        End If
    End Sub


    ''' <summary>
    ''' In-memory copy of one order line, filled either from a product or from a database row, with
    ''' amounts derived each time they are read.
    ''' </summary>
    Public Class cOrderDetRec
        Public m_szLocation As String
        Public m_lProductNo As Long
        Public m_szDescription As String
        Public m_szSupplier As String
        Public m_szOrderNo As String
        Public m_iCategory As Integer
        Public m_dPrice As Double
        Public m_dQty As Double
        Public m_szDelUnit As String
        Public m_dDelSize As Double
        Public m_dDiscount As Double
        Public m_iLineNum As Integer
        Public m_dVAT As Double
        Public m_iSupLineNum As Integer
        Public m_iTaxCode As Integer
        Public m_lAllocat As Long
        Public m_dTemperature As Double
        ''' <summary>
        ''' Like m_lAllocat, the fields from here down to m_szComments are set by neither Init
        ''' method and keep their defaults unless a caller assigns them.
        ''' </summary>
        Public m_dDiscountPercent As Double
        Public m_bDiscountable As Boolean
        Public m_dQtyConfirmed As Double
        Public m_dQtyOS As Double
        Public m_dQtyRec As Double
        Public m_szManager As String
        Public m_szEDIComment As String
        Public m_dtExportDate As Date
        Public m_dtSellByDate As Date
        Public m_iReasonCode As Integer
        Public m_szComments As String
        ''' <summary>
        ''' ProductChanged becomes True only through the BarCode setter or an explicit assignment to
        ''' ProductChanged.
        ''' </summary>
        Private m_szBarCode As String
        Private m_bProductChanged As Boolean

        Public Property BarCode() As String
            Set(ByVal value As String)
                ' VB string comparison treats Nothing as equal to an empty string, so assigning an
                ' empty code to an unset barcode does not raise the flag. Reassigning the current
                ' code also leaves the flag as it is.
                If m_szBarCode <> value Then
                    m_bProductChanged = True
                    m_szBarCode = value
                End If
            End Set
            Get
                ' Never returns Nothing, so callers can compare or measure the result directly.
                If m_szBarCode Is Nothing = True Then
                    Return String.Empty
                Else
                    Return m_szBarCode
                End If
            End Get
        End Property

        Public Property ProductChanged() As Boolean
            Set(ByVal value As Boolean)
                m_bProductChanged = value
            End Set
            Get
                Return m_bProductChanged
            End Get
        End Property

        ''' <summary>
        ''' Copies a product's defaults into a new line; quantity, VAT, discount, order number and
        ''' line number are left untouched. The barcode is written to the field directly, bypassing
        ''' the setter, so ProductChanged is not raised here.
        ''' </summary>
        Public Sub InitFromProduct(ByVal objProd As cStockTakingProducts.cProductRec)
            m_szLocation = objProd.m_szLocation
            m_lProductNo = objProd.m_lProductNo
            m_szSupplier = objProd.m_szSupplier
            m_iCategory = objProd.m_lCategory
            m_dPrice = objProd.m_dProdCost
            m_szDelUnit = objProd.m_szSKUnit
            m_dDelSize = objProd.m_dSKSize
            m_iTaxCode = objProd.m_iTaxCode
            m_szDescription = objProd.m_szDescription
            m_iSupLineNum = objProd.m_lSuppProdLineNo
            m_szBarCode = objProd.Barcode
        End Sub


        ''' <summary>
        ''' Reads the stored columns of the current row. Description and barcode are not columns of
        ''' this table, which is why InitRoundedListView fills them from the product cache; the ID
        ''' column is not read.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal rst As cRecordset)
            m_szLocation = rst.StringValue("Location")
            m_lProductNo = rst.LongValue("ProdNum")
            m_szSupplier = rst.StringValue("Supplier")
            m_szOrderNo = rst.StringValue("OrderNo")
            m_iCategory = rst.IntValue("Category")
            m_dPrice = rst.DoubleValue("Price")
            m_dQty = rst.DoubleValue("Qty")
            m_szDelUnit = rst.StringValue("DelUnit")
            m_dDelSize = rst.DoubleValue("DelSize")
            m_dDiscount = rst.DoubleValue("Discount")
            m_iLineNum = rst.IntValue("LineNum")
            m_dVAT = rst.DoubleValue("VAT")
            m_iSupLineNum = rst.IntValue("SupLineNum")
            m_iTaxCode = rst.IntValue("TaxNo")
            m_dTemperature = rst.DoubleValue("Temperature")
        End Sub

        Public ReadOnly Property SubTotal() As Double
            Get
                ' Example: Qty 3 at Price 2.5 gives 7.5; m_dDiscount plays no part.
                Return m_dQty * m_dPrice
            End Get
        End Property

        Public ReadOnly Property FormattedUnit() As String
            Get
                ' A new cStockTakingUnits is created on each read; the text depends only on
                ' m_dDelSize and m_szDelUnit.
                Dim objUnits As New cStockTakingUnits
                Return objUnits.FormatUnit(m_dDelSize, m_szDelUnit)
            End Get
        End Property

        Public ReadOnly Property Net() As Double
            Get
                ' Same value as SubTotal: no discount is taken off and no VAT is added.
                Return SubTotal()
            End Get
        End Property

        Public ReadOnly Property Gross() As Double
            Get
                ' m_dVAT is a stored amount, not a rate: with SubTotal 7.5 and m_dVAT 1.5, Gross
                ' is 9.0.
                Return Me.SubTotal + Me.m_dVAT
            End Get
        End Property
    End Class
End Class
