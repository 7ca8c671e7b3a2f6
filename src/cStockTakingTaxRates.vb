' Maps the StockTakingTaxRates table onto cRecordset and calculates tax from the rates stored in
' it. Rates are read through a shared Hashtable cache keyed by the TaxNo text in upper case.
' FindCache and GetCache load that cache on first use through Cache, which walks the table and
' calls UpdateCache for each row. The code-based calculations use only the cache, so they keep
' seeing the values it holds until Cache, UpdateCache or DeleteCacheRec changes it. Since the
' cache and the schema collections are Shared, every instance reads and changes the same objects.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports CustomControl


Public Class cStockTakingTaxRates
	Inherits cRecordset

    ''' <summary>
    ''' Plain in-memory copy of one tax rate row, held as a value in the shared cache.
    ''' </summary>
    Public Class cTaxRec
        Public m_iTaxNo As Integer
        Public m_szDescription As String
        Public m_eRoundMethod As Integer
        Public m_dTaxRate As Double

        Public Sub New()
            Return
        End Sub

        ''' <summary>
        ''' Reads whichever row the recordset passed in is positioned on, so the caller must have it
        ''' on a valid row.
        ''' </summary>
        Public Sub InitFromDataBase(rst As cRecordset)
            m_iTaxNo = rst.IntValue("TaxNo")
            m_szDescription = rst.StringValue("Description")
            m_eRoundMethod = rst.IntValue("RoundMethod")
            m_dTaxRate = rst.DoubleValue("TaxRate")

        End Sub

    End Class
    ''' <summary>
    ''' Holds the outcome of the code-based calculations: m_bError with m_szError on failure,
    ''' otherwise m_dTax. m_dGross is not set by the methods here.
    ''' </summary>
    Public Class cTaxResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_dGross As Double
        Public m_dTax As Double
    End Class
    ''' <summary>
    ''' These are Shared, so only the first constructor call builds the schema and index lists, and
    ''' all later instances reuse them.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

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
        TableName = "StockTakingTaxRates"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)

            AddField("TaxNo", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "")
            AddField("RoundMethod", cFieldInfo.enumdbFieldType.Int, 0, 12, False, "")
            AddField("TaxRate", cFieldInfo.enumdbFieldType.NumericField, 4, 10, False, "")

        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()

            Dim FieldNames() As String = {"TaxNo"}

            ' Index 1 covers TaxNo alone, the same column the cache is keyed by.
            AddIndex(1, FieldNames, False)

        End If

    End Sub


    ''' <summary>
    ''' Fills two columns, tax number and description, ordered by TaxNo, and stores TaxNo in
    ''' ItemData so a selection yields the tax number.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx2, ByVal szNoneText As String)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 60)
        objCombo.AddCol(2, 600)


        Dim SelItem As ComboBoxExItem
        ' An empty szNoneText adds no blank entry. Otherwise the blank entry uses 0 as both its
        ' number and its ItemData.
        If szNoneText.Length > 0 Then

            SelItem = New ComboBoxExItem()

            SelItem(1) = 0
            SelItem(2) = szNoneText
            SelItem.ItemData = 0
            objCombo.Items.Add(SelItem)
        End If


        Dim szQry As String = "Select * From " & TableName & " Order By TaxNo"

        If Open(szQry, True) Then


            While Not (EOF)

                SelItem = New ComboBoxExItem()

                SelItem(1) = IntValue("TaxNo")
                SelItem(2) = StringValue("Description")
                SelItem.ItemData = IntValue("TaxNo")
                objCombo.Items.Add(SelItem)
                MoveNext()
            End While

        End If
        ' Close runs whether or not Open succeeded.
        Close()

    End Sub

    ''' <summary>
    ''' With bAddOn False the gross already includes the tax, and the tax part is extracted: gross
    ''' 120 at rate 20 gives 20/120*120 = 20. With bAddOn True the rate is applied on top of the
    ''' amount: 20/100*120 = 24.
    ''' </summary>
    Public Function CalcTax(ByVal dGross As Double, ByVal dVatRate As Double, ByVal bAddOn As Boolean) As Double
        Dim dTax As Double


        If dVatRate = 0.0 Then
            Return 0
        End If

        If bAddOn = False Then

            dTax = dVatRate / (100 + dVatRate) * dGross
        Else
            dTax = dVatRate / 100 * dGross
        End If

        Return dTax



    End Function


    ''' <summary>
    ''' Applies the cached rate to a net price: net 100 at rate 20 gives tax 20. A missing code and
    ''' a rate of zero or below both set m_bError with the same message and leave the tax at 0.
    ''' </summary>
    Public Function CalcTaxFromNet(ByVal dNetPrice As Double, ByVal iTaxCode As Integer) As cTaxResult
        Dim Ret As New cTaxResult()
        Ret.m_szError = String.Empty


        Dim cRec As cTaxRec = FindCache(iTaxCode)
        If Not (cRec Is Nothing) Then
            If cRec.m_dTaxRate > 0 Then
                Dim dTaxRateMultiplier As Double = cRec.m_dTaxRate / 100.0
                Ret.m_dTax = dNetPrice * dTaxRateMultiplier
            Else
                Ret.m_bError = True
                Ret.m_szError = "Tax Code Not Found"
            End If
        Else
            Ret.m_bError = True
            Ret.m_szError = "Tax Code Not Found"
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Extracts the tax contained in dGross through the rate-based CalcTax with bAddOn False. Codes
    ''' of zero or below are rejected before any cache lookup.
    ''' </summary>
    Public Function CalcTax(ByVal dGross As Double, ByVal iTaxCode As Integer) As cTaxResult
        Dim Ret As New cTaxResult()
        Ret.m_szError = String.Empty

        If iTaxCode > 0 Then

            Dim cRec As cTaxRec = FindCache(iTaxCode)
            If Not (cRec Is Nothing) Then
                Ret.m_dTax = CalcTax(dGross, cRec.m_dTaxRate, False)
            Else
                Ret.m_bError = True
                Ret.m_szError = "Tax Code Not Found"
            End If
        Else
            Ret.m_bError = True
            Ret.m_szError = "Tax Code Not Found"

        End If
        Return Ret
    End Function

#Region "Static Recordset Cache"
    Private Shared m_Cache As Hashtable = Nothing

    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return StringValue("TaxNo").ToUpper()
        End Get
    End Property
    Public Overrides Sub DeleteCacheRec()
        Dim szKey As String = StringValue("TaxNo")
        If Not m_Cache Is Nothing Then
            If m_Cache.ContainsKey(szKey.ToUpper()) Then
                m_Cache.Remove(szKey.ToUpper())
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reuses an existing cTaxRec for the same key, so every holder of that object, including
    ''' entries copied by GetCache, sees the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim szKey As String = StringValue("TaxNo")
        If m_Cache Is Nothing Then m_Cache = New Hashtable()
        If Not m_Cache Is Nothing Then
            Dim rec As cTaxRec
            If m_Cache.ContainsKey(szKey.ToUpper()) Then
                rec = DirectCast(m_Cache(szKey.ToUpper()), cTaxRec)
            Else
                rec = New cTaxRec()
                m_Cache.Add(szKey.ToUpper(), rec)
            End If
            rec.InitFromDataBase(Me)
        End If
    End Sub
    ''' <summary>
    ''' Clears the existing Hashtable in place rather than replacing it. If Open fails, the cache
    ''' stays empty, and FindCache does not retry because m_Cache is no longer Nothing.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If
        If Open("Select * from " & TableName & " Order By TaxNo", True) Then
            While Not EOF
                UpdateCache()
                MoveNext()
            End While
        End If
        Close()
    End Sub
    ''' <summary>
    ''' Builds the key from the integer's text to match the keys stored from the TaxNo column, and
    ''' returns Nothing when the code is absent.
    ''' </summary>
    Public Function FindCache(ByVal iTaxNo As Integer) As cTaxRec

        If m_Cache Is Nothing Then
            Cache()
        End If
        Dim szKey As String = iTaxNo.ToString()
        If m_Cache.ContainsKey(szKey.ToUpper()) Then
            Return DirectCast(m_Cache(szKey.ToUpper()), cTaxRec)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns a shallow copy. Callers can add or remove entries without touching the shared cache,
    ''' but the cTaxRec objects are the same instances.
    ''' </summary>
    Public Function GetCache() As Hashtable

        If m_Cache Is Nothing Then
            Cache()
        End If
        If Not m_Cache Is Nothing Then
            Return DirectCast(m_Cache.Clone(), Hashtable)

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Keys are compared as strings, so "10" sorts before "2". Nothing is returned when the cache
    ''' is empty.
    ''' </summary>
    Public ReadOnly Property SortedCache() As SortedList
        Get
            Dim Return_Obj As SortedList = Nothing
            Dim hTable As Hashtable = GetCache()
            If hTable Is Nothing = False Then
                Dim DicEnum As IDictionaryEnumerator = hTable.GetEnumerator
                Do While DicEnum.MoveNext
                    Dim i As DictionaryEntry = DirectCast(DicEnum.Current, DictionaryEntry)
                    If Return_Obj Is Nothing Then Return_Obj = New SortedList
                    Return_Obj.Add(i.Key, i.Value)
                Loop
            End If
            Return Return_Obj
        End Get
    End Property
#End Region
End Class
