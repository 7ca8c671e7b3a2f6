' Declares the StockTakingSuppliers table and fills a rounded list view with the in-use suppliers
' of one location. The constructor builds the Shared schema lists once, UpdateCache is an empty
' override, and cSupplierRec is a plain holder for one supplier.
Imports System.Drawing
Imports CustomControl

Public Class cStockTakingSuppliers
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection

    Private Shared m_CollProgramInfo As cCollection

    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so the cache-update step stores nothing for this table.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub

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
        Me.TableName = "StockTakingSuppliers"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 5, False, "")
            AddField("Supplier", cFieldInfo.enumdbFieldType.nVarCharField, 0, 10, False, "")

            ' Description 
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
            AddField("InUse", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            AddIndex(1, New String() {"Location", "Supplier"}, False)
        End If


    End Sub


    ''' <summary>
    ''' Clears the view, adds a code column and a name column, then adds one row per in-use supplier
    ''' of szLocation in code order, skipping rows whose code is empty. Single quotes in the
    ''' location are doubled, so St John's is sent as 'St John''s'. Each row's ItemData is the
    ''' supplier code. Close is only reached when Open succeeds.
    ''' </summary>
    Public Sub InitRoundedListView(ByVal szLocation As String, ByRef objView As RoundedListview)


        objView.ClearItems()
        objView.ShowHeaders = True
        objView.AddCol(1, 1, "SupplierXXX", StringAlignment.Near, "Supplier")
        objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Name")
        objView.ItemPadding = 12

        Dim fld As RoundedListview.RoundedListViewItem
        Dim szField As String

        ' The column name is held once and used for the ORDER BY, the emptiness check, the cell
        ' and the ItemData.
        szField = "Supplier"
        If Me.Open("SELECT * FROM " & Me.TableName & " Where Location='" & Replace(szLocation, "'", "''") & "' AND INUSE=1 ORDER BY " & szField, True) Then
            Do While Me.EOF = False
                If Me.StringValue(szField).Length > 0 Then
                    fld = New RoundedListview.RoundedListViewItem
                    fld.Item(1, 1) = Me.StringValue(szField)
                    fld.Item(2, 1) = Me.StringValue("Description")
                    fld.ItemData = Me.StringValue(szField)
                    objView.AddItem(fld)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Besides the table's columns it carries discount, pricing and display settings that the field
    ''' list above does not define.
    ''' </summary>
    Public Class cSupplierRec
        Public m_szLocation As String           ' Stock Location
        Public m_szSupplier As String
        Public m_szDescription As String
        Public m_bInUse As Boolean
        Public m_dDiscount As Double
        Public m_bFixedProductDiscount As Boolean
        Public m_bLockPrice As Boolean
        Public m_bIgnoreVAT As Boolean
        Public m_bHideDiscountColumn As Boolean
        Public m_bAllowChangeUnit As Boolean
        Public m_bTickDiscountWhenAddingRow As Boolean


    End Class

End Class
