''' <summary>
''' Maps the StockTakingOrderHeader table, one row per order with location, order type, supplier and
''' order number columns, and lists the orders of one location in a rounded list view. As in the
''' detail table class, the constructor builds field and index metadata once into shared collections
''' returned by FieldInfo and IndexInfo. InitRoundedListView queries headers by location and order
''' type, and also by supplier when one is given, and stores each order number as the item's data.
''' GetOrderType turns the order type into a one-letter code, and cOrderHeaderRec copies one header
''' row into plain fields.
''' </summary>
Public Class cStockTakingOrderHeader
    Inherits cRecordset

    ''' <summary>
    ''' These numbers are what the OrderType column holds, since both table classes write the enum
    ''' into their queries through CInt.
    ''' </summary>
    Public Enum eNumOrderType
        eNone = 0
        eDelivery = 1
        ePurchaseOrder = 2
        eReturn = 3
        eTransfer = 4
    End Enum

    ''' <summary>
    ''' Shared, so the first constructor call builds the metadata and every later instance returns
    ''' the same collections.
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
        tablename = "StockTakingOrderHeader"

        If m_CollProgramInfo Is Nothing = True Then
            m_CollProgramInfo = New cCollection
        End If

        ' Runs only while the shared collection is Nothing, so the fields are added once per
        ' process.
        If m_FieldInfo Is Nothing = True Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)

            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 6, False, "")
            AddField("OrderType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("Supplier", cFieldInfo.enumdbFieldType.nVarCharField, 0, 10, False, "")
            AddField("OrderNo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")

            AddField("OrderDate", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, "")
            AddField("Net", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("Vat", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("Comments", cFieldInfo.enumdbFieldType.nVarCharField, 0, 200, False, "")
            AddField("ChargeDate", cFieldInfo.enumdbFieldType.DateTime, 4, 10, False, "")
            AddField("ExpectedDate", cFieldInfo.enumdbFieldType.DateTime, 0, 40, False, "")
            AddField("PurNo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "")
            AddField("Discount", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "")
            AddField("DeliveryNum", cFieldInfo.enumdbFieldType.NumericField, 0, 18)
            AddField("Posted", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")

            AddField("Locked", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("AutoDelivery", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
            AddField("LocationTo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 6, False, "")
        End If

        If m_CollIndexes Is Nothing = True Then
            m_CollIndexes = New cCollection
            ' The index columns match the filters InitRoundedListView uses when a supplier is
            ' given.
            Dim aszIndex() As String = {"Location", "OrderType", "Supplier"}
            AddIndex(1, aszIndex, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns one letter per order type; for example, ePurchaseOrder gives P. eNone and any number
    ''' outside the enum fall through to an empty string.
    ''' </summary>
    Public Function GetOrderType(ByVal eOrderType As cStockTakingOrderHeader.eNumOrderType) As String
        Select Case eOrderType
            Case eNumOrderType.eDelivery
                Return "D"
            Case eNumOrderType.ePurchaseOrder
                Return "P"
            Case eNumOrderType.eReturn
                Return "R"
            Case eNumOrderType.eTransfer
                Return "T"
        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' szSupplier must not be Nothing, because its Length is read. An empty supplier drops the
    ''' supplier filter and lists orders of every supplier at the location.
    ''' </summary>
    Public Sub InitRoundedListView(ByVal eOrderType As cStockTakingOrderHeader.eNumOrderType, ByVal szLocation As String, ByVal szSupplier As String, ByRef objView As CustomControl.RoundedListview)
        objView.ClearItems()

        objView.ShowHeaders = True

        ' Three columns only; the Total column shows the stored Net amount, without VAT.
        Call objView.AddCol(1, 1, "OrderNoXXXXXXX", StringAlignment.Near, "Order No")
        Call objView.AddCol(2, 1, "XX/XX/XXXXX", StringAlignment.Near, "Date")
        Call objView.AddCol(3, 1, "XXXXXXXXX", StringAlignment.Near, "Total")
        objView.ItemPadding = 12

        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szOrder As String

        ' Both query forms sort by order number and double the single quotes in their text values.
        szOrder = "OrderNo"
        Dim szQuery As String = String.Empty

        If szSupplier.Length > 0 Then
            szQuery = "SELECT * FROM " & Me.TableName & " Where Location='" & Replace(szLocation, "'", "''") & "' AND Supplier='" & Replace(szSupplier, "'", "''") & "' AND OrderType=" & CInt(eOrderType) _
                & " ORDER BY " & szOrder
        Else
            szQuery = "SELECT * FROM " & Me.TableName & " Where Location='" & Replace(szLocation, "'", "''") & "' AND OrderType=" & CInt(eOrderType) _
                & " ORDER BY " & szOrder
        End If

        If Open(szQuery, True) = True Then
            Do Until Me.EOF = True
                objItem = New CustomControl.RoundedListview.RoundedListViewItem
                objItem.item(1, 1) = Me.StringValue("OrderNo")
                objItem.item(2, 1) = cUtilities.FormatDateString(Me.DateValue("OrderDate"))
                objItem.item(3, 1) = Me.DoubleValue("Net")
                ' ItemData holds the order number string, the value the detail class's
                ' InitRoundedListView takes as szNoteNumber to load that order's lines.
                objItem.ItemData = Me.StringValue("OrderNo")
                objView.AddItem(objItem)

                Me.MoveNext()
            Loop

            ' Close runs only when Open succeeded, after the last row has been read.
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Holds one header row as plain fields, filled by InitFromDatabase.
    ''' </summary>
    Public Class cOrderHeaderRec
        Public m_szLocation As String
        Public m_eOrderType As eNumOrderType
        Public m_szSupplier As String
        Public m_szOrderNo As String
        Public m_dtOrderDate As Date
        Public m_dNet As Double
        Public m_dVat As Double
        Public m_szComments As String
        Public m_dtChargeDate As Date
        Public m_dtExpectedDate As Date
        Public m_szToLocation As String
        Public m_szPurNo As String
        Public m_dDiscount As Double
        Public m_lDeliveryNum As Long
        Public m_bPosted As Boolean
        Public m_bLocked As Boolean
        Public m_bAutoDelivery As Boolean

        Public Sub InitFromDatabase(ByVal rst As cRecordset)
            m_szLocation = rst.StringValue("Location")
            ' The stored integer becomes eNumOrderType without a range check, so a number outside
            ' the enum is kept as it is.
            m_eOrderType = rst.IntValue("OrderType")
            m_szSupplier = rst.StringValue("Supplier")
            m_szOrderNo = rst.StringValue("OrderNo")
            m_dtOrderDate = rst.DateValue("OrderDate")
            m_dNet = rst.DoubleValue("Net")
            m_dVat = rst.DoubleValue("Vat")
            m_szComments = rst.StringValue("Comments")
            m_dtChargeDate = rst.DateValue("ChargeDate")
            m_dtExpectedDate = rst.DateValue("ExpectedDate")
            m_szPurNo = rst.StringValue("PurNo")
            m_dDiscount = rst.DoubleValue("Discount")
            m_lDeliveryNum = rst.LongValue("DeliveryNum")
            m_bPosted = rst.BoolValue("Posted")
            m_bLocked = rst.BoolValue("Locked")
            m_bAutoDelivery = rst.BoolValue("AutoDelivery")
            ' The LocationTo column is stored in m_szToLocation.
            m_szToLocation = rst.StringValue("LocationTo")
        End Sub
    End Class
End Class
