
''' <summary>
''' Wraps the TaxGroupsHeader table, whose rows pair a TaxGroupNo with a Description, and keeps
''' every group in a shared in-memory cache keyed by TaxGroupNo. Filling the cache makes each header
''' row refresh a cTaxGroupsHeaderRec, which also loads that group's detail lines and sorts them
''' into four collections by TaxOrder. cTaxGroupsHeaderRec.CalcTax walks those collections in order
''' 1 to 4 and compounds add-on tax into the base used by later orders. It collects one cTaxRatesRec
''' per tax number as the result. The remaining methods fill combo boxes and list views from the
''' same table.
''' </summary>
Public Class cTaxGroupsHeader
    Inherits EposDatabase.cRecordset
    '      ************************************************************
    '      DESCRIPTION:  Programmatically produced by class builder...
    '      CREATED:      25/10/2012 11:16:08
    '      ************************************************************
    Private Shared m_FieldInfo As EposDatabase.cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    '*************************************************************************
    Private Shared m_Cache As Hashtable = Nothing
    '*************************************************************************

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
    ''' TableName is set on every instance, but each shared collection is filled only while it is
    ''' still Nothing, so AddProg, AddField and AddIndex run once per process.
    ''' </summary>
    Public Sub New()
        TableName = "TaxGroupsHeader"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            AddProg(cProgramItems.enumProgramOptions.eTaxGroups, "Tax Groups", _
                    "frmTaxGroups", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New EposDatabase.cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("TaxGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "TaxGroupNo")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")

        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New EposDatabase.cCollection

            ' The array bound is 0, so it holds one element: a single-column index on TaxGroupNo,
            ' the same column the cache is keyed by.
            Dim IndexFields(0) As String
            IndexFields(0) = "TaxGroupNo"
            AddIndex(1, IndexFields, False)

        End If

    End Sub

    ''' <summary>
    ''' Reports 0 rather than failing when the cache has not been built yet.
    ''' </summary>
    Public Shared Function CacheCount() As Integer
        If m_Cache IsNot Nothing Then Return m_Cache.Count
        Return 0
    End Function

    ''' <summary>
    ''' Seeds group 1 with the description "Zero" only when the table has no rows. A separate
    ''' instance does the insert so that Me's own cursor is not touched.
    ''' </summary>
    Public Overrides Sub InitStaticEntrys()
        If GetRecordCount("") = 0 Then

            Dim TmpHdr As New cTaxGroupsHeader
            ' The Find check stops a duplicate group 1 from being added if the count and the table
            ' ever disagree.
            If TmpHdr.Find("TaxGroupNo = 1", False) = False Then
                TmpHdr.AddNew()
                TmpHdr.Fields("TaxGroupNo") = 1
                TmpHdr.Fields("Description") = "Zero"
                TmpHdr.Update()
            End If

            TmpHdr.Close()


        End If


    End Sub


    ''' <summary>
    ''' Rebuilds the whole cache from every row. An existing Hashtable is cleared rather than
    ''' replaced, so a rebuild drops groups that have since been deleted. Me is closed afterwards,
    ''' so callers must not expect an open recordset after this call.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()

        End If
        If Me.Find("", True) Then

            ' UpdateCache reads the current row, so it must run before MoveNext.
            While EOF = False
                UpdateCache()
                MoveNext()
            End While
        End If
        Me.Close()

    End Sub
    ''' <summary>
    ''' Builds the cache on first use, then looks up by TaxGroupNo. The parameter is Long because
    ''' keys are stored as boxed Long, and a boxed Integer 1 would not equal a boxed Long 1. Returns
    ''' Nothing for an unknown group.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cTaxGroupsHeaderRec
        If m_Cache Is Nothing Then Cache()

        If m_Cache.ContainsKey(lOffset) Then
            Return CType(m_Cache.Item(lOffset), cTaxGroupsHeaderRec)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing or empty keys are ignored, and so is a cache that has not been built. The string is
    ''' converted back to Long so it matches the keys added by UpdateCache. A non-numeric key makes
    ''' CType throw an InvalidCastException.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing Then
            If szKey.Length > 0 Then
                If m_Cache IsNot Nothing Then
                    Dim lOffset As Long = CType(szKey, Long)
                    If m_Cache.Contains(lOffset) Then m_Cache.Remove(lOffset)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' This string form of TaxGroupNo is the form RemoveCacheRec parses back to a Long key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CType(Me.Fields("TaxGroupNo"), String)
        End Get
    End Property

    ''' <summary>
    ''' Refreshes or adds the cache entry for the current row. An existing entry object is updated
    ''' in place, so references already handed out by FindCache see the new values. InitFromDatabase
    ''' also runs one detail query per group.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lOffset As Long = CType(Me.Fields("TaxGroupNo"), Long)
        Dim TmpRec As cTaxGroupsHeaderRec


        If m_Cache Is Nothing Then m_Cache = New Hashtable
        If m_Cache Is Nothing = False Then
            If m_Cache.ContainsKey(lOffset) Then
                TmpRec = CType(m_Cache.Item(lOffset), cTaxGroupsHeaderRec)
            Else
                TmpRec = New cTaxGroupsHeaderRec
                m_Cache.Add(lOffset, TmpRec)
            End If
            TmpRec.InitFromDatabase(Me)
        End If
    End Sub

    ''' <summary>
    ''' Cached copy of one tax group, with its detail lines split by TaxOrder so that CalcTax can
    ''' apply them in stages.
    ''' </summary>
    Public Class cTaxGroupsHeaderRec
        Public m_TaxGroupNo As Long
        Private m_Description As String = String.Empty
        ''' <summary>
        ''' Collections 1 to 4 hold the detail lines whose TaxOrder is 1 to 4, respectively.
        ''' </summary>
        Public m_CollSubDetails1 As New EposDatabase.cCollection
        Public m_CollSubDetails2 As New EposDatabase.cCollection
        Public m_CollSubDetails3 As New EposDatabase.cCollection
        Public m_CollSubDetails4 As New EposDatabase.cCollection

        Public Property Description() As String
            Get
                ' Never returns Nothing, so callers can use the result without a null check.
                If m_Description Is Nothing Then Return String.Empty
                Return m_Description
            End Get
            Set(ByVal value As String)
                m_Description = value
            End Set
        End Property


        ''' <summary>
        ''' The collections are cleared first, so refreshing an existing cached record does not
        ''' duplicate its detail lines.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_TaxGroupNo = CType(dbRec.Fields("TaxGroupNo"), Long)
            m_Description = dbRec.StringValue("Description")

            m_CollSubDetails1.Clear()
            m_CollSubDetails2.Clear()
            m_CollSubDetails3.Clear()
            m_CollSubDetails4.Clear()


            Dim DbRecDetail As New cTaxGroupsDetail

            ' Sorting by TaxOrder and then LineNum leaves each collection in LineNum order, which
            ' is the order CalcTax processes lines within a stage.
            If DbRecDetail.Find("TaxGroupNo=" & m_TaxGroupNo & " ORDER BY TaxOrder,LineNum", True) Then
                Do While DbRecDetail.EOF = False
                    ' Lines with TaxOrder 0 or below are skipped here, and TaxOrder above 4
                    ' matches no Case, so those lines are dropped as well.
                    If DbRecDetail.LongValue("TaxOrder") > 0 Then
                        Dim TmpRec As New cTaxGroupsDetail.cTaxGroupsDetailRec
                        TmpRec.InitFromDatabase(DbRecDetail)

                        Select Case DbRecDetail.LongValue("TaxOrder")
                            Case 1
                                m_CollSubDetails1.AddItem(Nothing, TmpRec)
                            Case 2
                                m_CollSubDetails2.AddItem(Nothing, TmpRec)
                            Case 3
                                m_CollSubDetails3.AddItem(Nothing, TmpRec)
                            Case 4
                                m_CollSubDetails4.AddItem(Nothing, TmpRec)
                        End Select
                    End If
                    DbRecDetail.MoveNext()
                Loop
            End If
            DbRecDetail.Close()
        End Sub


        ''' <summary>
        ''' Applies the group's taxes in four stages. Every line in stage k is computed on dBaseVal
        ''' plus the add-on tax from stages before k. Non-add-on tax is recorded but never raises
        ''' the base. Example: base 100, a stage-1 add-on line yields 10, so stage-2 lines are
        ''' computed on 110. A stage-1 non-add-on line yielding 5 would leave stage 2 at 110.
        ''' </summary>
        Public Function CalcTax(ByVal dBaseVal As Double, _
                                                  ByVal bUseRoundMethod As Boolean, _
                                                 ByVal iTaxShiftNo As Integer) As cCollection
            '/* ----------------------------------
            '/* created 18/11/2005 8:22:52 PM
            '/* ----------------------------------
            Dim iTaxOrder As Integer
            ' Decimal running total of add-on tax from completed stages. It is added to the Double
            ' base at each use.
            Dim dSubCurrentTotal As Decimal = 0
            Dim dThisTaxTotal As Decimal = 0
            Dim CollAnswer As New cCollection
            Dim Tax As cTaxGroupsDetail.cTaxGroupsDetailRec.cCalcTaxResult
            Dim TaxItem As cTaxRatesRec
            Dim szTaxNo As String

            Dim DbRecTaxRates As New cTaxRates

            ' All four Case branches repeat the same steps on their own collection. A change to
            ' one branch must be copied to the other three to keep the stages consistent.
            For iTaxOrder = 1 To 4
                Select Case iTaxOrder
                    Case 1
                        dThisTaxTotal = 0

                        For Each TaxDetailRec As cTaxGroupsDetail.cTaxGroupsDetailRec In m_CollSubDetails1.Items
                            If (TaxDetailRec.m_lTaxNo > 0) Then

                                ' Tax numbers missing from the tax-rate cache are silently
                                ' skipped. DbRecTaxRates is used only for this cache lookup.
                                If DbRecTaxRates.FindCache(TaxDetailRec.m_lTaxNo) Is Nothing = False Then
                                    Tax = TaxDetailRec.CalcTax(dBaseVal + dSubCurrentTotal, bUseRoundMethod, iTaxShiftNo)
                                    szTaxNo = TaxDetailRec.m_lTaxNo.ToString()

                                    ' The first line with a given tax number creates the result
                                    ' entry, stamped with the group's number and description and
                                    ' with the base and rate from that first line. Later lines
                                    ' with the same number only add to its totals.
                                    If CollAnswer.Contains(szTaxNo) = True Then
                                        TaxItem = CType(CollAnswer.Item(szTaxNo), cTaxRatesRec)

                                    Else
                                        TaxItem = New cTaxRatesRec
                                        TaxItem.m_lTaxGroupUsed = Me.m_TaxGroupNo
                                        TaxItem.Description = Me.Description
                                        TaxItem.m_lTaxNo = TaxDetailRec.m_lTaxNo
                                        TaxItem.m_bAddOn = TaxDetailRec.m_bAddOn
                                        TaxItem.m_dBaseValueUsed = CType(dBaseVal, Decimal)
                                        TaxItem.m_dTaxRateUsed = CType(Tax.m_dTaxRateUsed, Decimal)
                                        CollAnswer.AddItem(szTaxNo, TaxItem)

                                    End If


                                    ' The subtotal fields are assigned, not added to, so they hold
                                    ' the taxable amount of the last matching line of that kind.
                                    If TaxDetailRec.m_bAddOn Then
                                        TaxItem.m_dAddOnTaxableSubtotal = CType(dBaseVal + dSubCurrentTotal, Decimal)

                                        dThisTaxTotal += Tax.m_dResult

                                        TaxItem.m_dTotalAddOnTax += Tax.m_dResult
                                    Else
                                        TaxItem.m_dNonAddTaxableSubtotal = CType(dBaseVal + dSubCurrentTotal, Decimal)
                                        TaxItem.m_dTotalNonAddOnTax += Tax.m_dResult
                                    End If
                                End If
                            End If
                        Next
                        ' The stage total is added only after the loop, so lines within one stage
                        ' never compound on each other.
                        dSubCurrentTotal += dThisTaxTotal

                    Case 2

                        dThisTaxTotal = 0

                        For Each TaxDetailRec As cTaxGroupsDetail.cTaxGroupsDetailRec In m_CollSubDetails2.Items
                            If (TaxDetailRec.m_lTaxNo > 0) Then
                                If DbRecTaxRates.FindCache(TaxDetailRec.m_lTaxNo) Is Nothing = False Then
                                    Tax = TaxDetailRec.CalcTax(dBaseVal + dSubCurrentTotal, bUseRoundMethod, iTaxShiftNo)
                                    szTaxNo = TaxDetailRec.m_lTaxNo.ToString()
                                    If CollAnswer.Contains(szTaxNo) = True Then
                                        TaxItem = CType(CollAnswer.Item(szTaxNo), cTaxRatesRec)

                                    Else
                                        TaxItem = New cTaxRatesRec
                                        TaxItem.m_lTaxGroupUsed = Me.m_TaxGroupNo
                                        TaxItem.Description = Me.Description
                                        TaxItem.m_lTaxNo = TaxDetailRec.m_lTaxNo
                                        TaxItem.m_dBaseValueUsed = CType(dBaseVal, Decimal)
                                        TaxItem.m_dTaxRateUsed = CType(Tax.m_dTaxRateUsed, Decimal)
                                        TaxItem.m_bAddOn = TaxDetailRec.m_bAddOn
                                        CollAnswer.AddItem(szTaxNo, TaxItem)
                                    End If
                                    If TaxDetailRec.m_bAddOn Then
                                        TaxItem.m_dAddOnTaxableSubtotal = CType(dBaseVal + dSubCurrentTotal, Decimal)

                                        dThisTaxTotal += Tax.m_dResult

                                        TaxItem.m_dTotalAddOnTax += Tax.m_dResult
                                    Else
                                        TaxItem.m_dNonAddTaxableSubtotal = CType(dBaseVal + dSubCurrentTotal, Decimal)
                                        TaxItem.m_dTotalNonAddOnTax += Tax.m_dResult
                                    End If

                                End If
                            End If
                        Next
                        dSubCurrentTotal += dThisTaxTotal

                    Case 3

                        dThisTaxTotal = 0

                        For Each TaxDetailRec As cTaxGroupsDetail.cTaxGroupsDetailRec In m_CollSubDetails3.Items
                            If (TaxDetailRec.m_lTaxNo > 0) Then
                                If DbRecTaxRates.FindCache(TaxDetailRec.m_lTaxNo) Is Nothing = False Then
                                    Tax = TaxDetailRec.CalcTax(dBaseVal + dSubCurrentTotal, bUseRoundMethod, iTaxShiftNo)
                                    szTaxNo = TaxDetailRec.m_lTaxNo.ToString()
                                    If CollAnswer.Contains(szTaxNo) = True Then
                                        TaxItem = CType(CollAnswer.Item(szTaxNo), cTaxRatesRec)

                                    Else
                                        TaxItem = New cTaxRatesRec
                                        TaxItem.m_dBaseValueUsed = CType(dBaseVal, Decimal)
                                        TaxItem.m_dTaxRateUsed = CType(Tax.m_dTaxRateUsed, Decimal)
                                        TaxItem.m_lTaxGroupUsed = Me.m_TaxGroupNo
                                        TaxItem.Description = Me.Description
                                        TaxItem.m_lTaxNo = TaxDetailRec.m_lTaxNo
                                        TaxItem.m_bAddOn = TaxDetailRec.m_bAddOn
                                        CollAnswer.AddItem(szTaxNo, TaxItem)
                                    End If
                                    If TaxDetailRec.m_bAddOn Then
                                        TaxItem.m_dAddOnTaxableSubtotal = CType(dBaseVal + dSubCurrentTotal, Decimal)
                                        dThisTaxTotal += Tax.m_dResult
                                        TaxItem.m_dTotalAddOnTax += Tax.m_dResult
                                    Else
                                        TaxItem.m_dNonAddTaxableSubtotal = CType(dBaseVal + dSubCurrentTotal, Decimal)

                                        TaxItem.m_dTotalNonAddOnTax += Tax.m_dResult
                                    End If
                                End If
                            End If
                        Next
                        dSubCurrentTotal += dThisTaxTotal

                    Case 4
                        dThisTaxTotal = 0

                        For Each TaxDetailRec As cTaxGroupsDetail.cTaxGroupsDetailRec In m_CollSubDetails4.Items
                            If (TaxDetailRec.m_lTaxNo > 0) Then

                                If DbRecTaxRates.FindCache(TaxDetailRec.m_lTaxNo) Is Nothing = False Then
                                    Tax = TaxDetailRec.CalcTax(dBaseVal + dSubCurrentTotal, bUseRoundMethod, iTaxShiftNo)
                                    szTaxNo = TaxDetailRec.m_lTaxNo.ToString()
                                    If CollAnswer.Contains(szTaxNo) = True Then
                                        TaxItem = CType(CollAnswer.Item(szTaxNo), cTaxRatesRec)

                                    Else
                                        TaxItem = New cTaxRatesRec
                                        TaxItem.Description = Me.Description
                                        TaxItem.m_dBaseValueUsed = CType(dBaseVal, Decimal)
                                        TaxItem.m_dTaxRateUsed = CType(Tax.m_dTaxRateUsed, Decimal)
                                        TaxItem.m_lTaxGroupUsed = Me.m_TaxGroupNo
                                        TaxItem.m_lTaxNo = TaxDetailRec.m_lTaxNo
                                        TaxItem.m_bAddOn = TaxDetailRec.m_bAddOn
                                        CollAnswer.AddItem(szTaxNo, TaxItem)
                                    End If
                                    If TaxDetailRec.m_bAddOn Then
                                        TaxItem.m_dAddOnTaxableSubtotal = CType(dBaseVal + dSubCurrentTotal, Decimal)
                                        dThisTaxTotal += Tax.m_dResult

                                        TaxItem.m_dTotalAddOnTax += Tax.m_dResult
                                    Else
                                        TaxItem.m_dNonAddTaxableSubtotal = CType(dBaseVal + dSubCurrentTotal, Decimal)

                                        TaxItem.m_dTotalNonAddOnTax += Tax.m_dResult
                                    End If

                                End If
                            End If

                        Next
                        dSubCurrentTotal += dThisTaxTotal
                End Select
            Next

            ' Keyed by tax number as a string. The collection is empty when the group has no
            ' usable lines.
            Return CollAnswer
        End Function

    End Class

    ''' <summary>
    ''' szNoneText must not be Nothing, because its Length is read. Pass an empty string to omit the
    ''' leading row with value 0. Each item shows TaxGroupNo and Description, and ItemData carries
    ''' TaxGroupNo.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)

        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)
        Dim TmpItem As CustomControl.ComboBoxExItem


        If szNoneText.Length > 0 Then
            TmpItem = New CustomControl.ComboBoxExItem
            TmpItem(1) = 0
            TmpItem(2) = szNoneText
            TmpItem.ItemData = 0
            objCombo.Items.Add(TmpItem)
        End If


        Dim szSQL As String
        ' Unlike the two list views below, this query keeps groups with TaxGroupNo 0 or below.
        szSQL = "SELECT TaxGroupNo,Description FROM " & Me.TableName & " ORDER BY TaxGroupNo"

        If Me.Open(szSQL, True) Then

            While Me.EOF = False
                TmpItem = New CustomControl.ComboBoxExItem

                TmpItem(1) = Me.Fields("TaxGroupNo")
                TmpItem(2) = Me.Fields("Description")

                TmpItem.ItemData() = Me.Fields("TaxGroupNo")
                objCombo.Items.Add(TmpItem)

                Me.MoveNext()
            End While
        End If
        ' Close runs whether or not Open succeeded.
        Me.Close()

    End Sub


    ''' <summary>
    ''' Fills the program's list view, with MakeFilter's result inserted between the table name and
    ''' ORDER BY. Rows with TaxGroupNo 0 or below are hidden. szOrderByField supplies the sort, the
    ''' first column and ItemData together.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        Dim szFilts As String
        Dim ListItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim szOrderByField As String


        objView.ClearItems()

        szFilts = MakeFilter(szFilterField, szFilter)


        szOrderByField = "TaxGroupNo"
        If Me.Open("SELECT TaxGroupNo,Description FROM " & Me.TableName & szFilts & " ORDER BY " & szOrderByField, True) Then
            While Me.EOF = False

                If Me.LongValue(szOrderByField) > 0 Then
                    ListItem = New CustomControl.RoundedListview.RoundedListViewItem
                    ' The first index selects the column, so column 1 shows the group number and
                    ' column 2 its description.
                    ListItem.Values(1, 1) = Me.Fields(szOrderByField)
                    ListItem.Values(2, 1) = Me.Fields("Description")

                    ListItem.ItemData = Me.Fields(szOrderByField)
                    objView.AddItem(ListItem)
                End If

                Me.MoveNext()
            End While
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Same listing as InitProgramView but with no filter. It also hides groups numbered 0 or
    ''' below.
    ''' </summary>
    Public Sub InitListView(ByVal objView As CustomControl.ListBoxEx)
        Dim TmpItem As CustomControl.ListBoxEx.ListBoxExItem

        objView.Items.Clear()
        If Me.Open("SELECT TaxGroupNo,Description FROM " & Me.TableName & " ORDER BY TaxGroupNo", False) Then
            While Me.EOF = False
                If Me.LongValue("TaxGroupNo") > 0 Then

                    TmpItem = New CustomControl.ListBoxEx.ListBoxExItem

                    TmpItem.Values(1, 1) = Me.Fields("TaxGroupNo")
                    TmpItem.Values(2, 1) = Me.Fields("Description")
                    TmpItem.ItemData = Me.Fields("TaxGroupNo")
                    objView.Items.Add(TmpItem)
                End If
                Me.MoveNext()
            End While
            Me.Close()
        End If
    End Sub


End Class

''' <summary>
''' One tax rate definition loaded from the database, reused by CalcTax as an accumulator for one
''' tax number within one group's calculation.
''' </summary>
<Serializable()> _
    Public Class cTaxRatesRec
    Implements ICloneable
    ''' <summary>
    ''' Stored as a number in the RoundMethod column. The cast in InitFromDatabase does not check
    ''' that the value is one of these four.
    ''' </summary>
    Enum eRoundMethod As Integer
        eNone = 0
        e54Method
        eRoundedUp
        eDiscarded
    End Enum

    Public m_lTaxNo As Long
    Private m_szDescription As String
    Private m_dTaxRate As Double
    Public m_eRoundMethod As eRoundMethod
    Public m_dShiftTaxRate1 As Double
    Public m_dShiftTaxRate2 As Double
    Public m_dShiftTaxRate3 As Double
    Public m_dShiftTaxRate4 As Double
    Public m_dMinVal As Double
    Public m_lFlags1 As Long
    Public m_bShowOnJournal As Boolean
    Private m_bShowOnReceipt As Boolean
    Private m_bShowOnReceiptIfNotZero As Boolean
    Public m_bAddOn As Boolean

    ''' <summary>
    ''' The fields from here down are filled by cTaxGroupsHeaderRec.CalcTax, not by
    ''' InitFromDatabase.
    ''' </summary>
    Public m_dBaseValueUsed As Decimal
    Public m_dTaxRateUsed As Decimal
    Public m_dAddOnTaxableSubtotal As Decimal
    Public m_dNonAddTaxableSubtotal As Decimal
    Public m_dTotalAddOnTax As Decimal
    Public m_dTotalNonAddOnTax As Decimal
    Public m_lTaxGroupUsed As Long = 0

    Public Property TaxRate() As Double
        Get
            Return m_dTaxRate
        End Get
        Set(ByVal value As Double)
            m_dTaxRate = value
        End Set
    End Property

    ''' <summary>
    ''' Clears only the four accumulators. The base, rate and group recorded by CalcTax are kept.
    ''' </summary>
    Public Sub ResetTotals()
        m_dAddOnTaxableSubtotal = 0
        m_dNonAddTaxableSubtotal = 0
        m_dTotalAddOnTax = 0
        m_dTotalNonAddOnTax = 0

    End Sub
    ''' <summary>
    ''' MemberwiseClone copies every field. All fields are value types or strings, so changing a
    ''' clone's totals does not affect the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return CType(Me.MemberwiseClone, cTaxRatesRec)
    End Function

    Public ReadOnly Property TotalTax() As Decimal
        Get

            Return (m_dTotalAddOnTax + m_dTotalNonAddOnTax)
        End Get
    End Property


    ''' <summary>
    ''' Returns False when the receipt flag is off. With the flag on, it returns True unless the
    ''' not-zero flag is also on and TotalTax is 0. For example, both flags on with a total of 0
    ''' returns False.
    ''' </summary>
    Public ReadOnly Property ShowOnReceipt() As Boolean
        Get
            If m_bShowOnReceipt = True Then
                If m_bShowOnReceiptIfNotZero = True Then
                    If TotalTax <> 0 Then Return True
                    Return False
                Else
                    Return True
                End If
            End If

            Return False


        End Get
    End Property

    Public ReadOnly Property TotalAddOnTax() As Double
        Get
            Return CType(m_dTotalAddOnTax, Double)

        End Get
    End Property
    Public ReadOnly Property TotalNonAddOnTax() As Double
        Get
            Return CType(m_dTotalNonAddOnTax, Double)

        End Get
    End Property
    ''' <summary>
    ''' Adds the last add-on and the last non-add-on taxable subtotals, so it double counts when one
    ''' tax number has both kinds of line.
    ''' </summary>
    Public ReadOnly Property TotalTaxSub() As Double
        Get
            Return CType((m_dAddOnTaxableSubtotal + m_dNonAddTaxableSubtotal), Double)

        End Get
    End Property
    ''' <summary>
    ''' With TotalTaxSub 110 and TotalTax 10, TotalNet is 100.
    ''' </summary>
    Public ReadOnly Property TotalNet() As Double
        Get
            Return TotalTaxSub - TotalTax


        End Get
    End Property
    Public Property Description() As String
        Get
            If m_szDescription Is Nothing Then Return String.Empty
            Return m_szDescription
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property


    ''' <summary>
    ''' Loads only the definition fields. The accumulators and m_bAddOn are left as they were.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lTaxNo = dbRec.LongValue("TaxNo")
        m_szDescription = dbRec.StringValue("Description")
        m_dTaxRate = dbRec.DoubleValue("TaxRate")
        m_eRoundMethod = CType(dbRec.LongValue("RoundMethod"), eRoundMethod)
        m_dShiftTaxRate1 = dbRec.DoubleValue("ShiftTaxRate1")
        m_dShiftTaxRate2 = dbRec.DoubleValue("ShiftTaxRate2")
        m_dShiftTaxRate3 = dbRec.DoubleValue("ShiftTaxRate3")
        m_dShiftTaxRate4 = dbRec.DoubleValue("ShiftTaxRate4")
        m_dMinVal = dbRec.DoubleValue("MinVal")
        m_lFlags1 = dbRec.LongValue("Flags1")
        ' m_bShowOnReceipt and m_bShowOnReceiptIfNotZero are set nowhere else in the class, so
        ' ShowOnReceipt depends on this conversion of Flags1.
        cRecordset.ConvertDecimalToFlag(m_lFlags1, m_bShowOnJournal, m_bShowOnReceipt, m_bShowOnReceiptIfNotZero)

    End Sub

End Class
