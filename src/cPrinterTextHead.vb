''' <summary>
''' Manages the PrinterTextHead table, whose rows pair an ID key with one printed-text section type,
''' and supplies the labels and picker lists used when editing those sections. The constructor
''' registers table metadata once in shared collections. GetDesc turns a section type into the label
''' shown by InitProgramView. UpdateDet writes each printed line through cPrinterTextDetail records
''' rather than this table. Cache reads every row and calls UpdateCache per row to fill one shared
''' Hashtable keyed by TextType as a Long. FindCache, GetCache and SortedCache read that table, and
''' CacheKey and RemoveCacheRec use the TextType number as a string key to drop entries.
''' </summary>
Public Class cPrinterTextHead
	Inherits cRecordset

	''' <summary>
	''' The members are stored as integers in the TextType column, so their values must stay fixed.
	''' eNONE is 0, and the unnumbered members count up from there, so eBillFooterForServiceCharge
	''' is 18. Inserting a member mid-list would renumber every later member and change what
	''' existing rows mean.
	''' </summary>
	Public Enum eNumTextType
		eNONE
		eReceiptHeader
		eReceiptFooter1
		eReceiptFooter2
		eAdvertHeader
		eVat
		eReportHeader
		eRefundFooter
           eGivexFooter
           eFeedBackFooter
           eGiftCardFooter
           eBillFooter
           eCashBackLines
           eDepositTakenLines
           eNutritionHeader
           eRoomSignatureLines
           eNutritionFooter
           eTransactionCode
           eBillFooterForServiceCharge
           ''' <summary>
           ''' The explicit values carry on the implicit run (18 then 19), so the EFT members keep
           ''' their numbers even if the list above is edited.
           ''' </summary>
           eEFTReceiptHeader = 19
           eEFTReceiptFooter1 = 20
           eEFTReceiptFooter2 = 21
           eEFTBillFooter = 22
	End Enum

	''' <summary>
	''' These three collections are Shared. The first constructed instance fills them, and every
	''' later instance reuses them through the overriding properties.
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
		TableName = "PrinterTextHead"
		RenvaDexTableName = "PrinterTextHead"

		' Each block runs only while its collection is still Nothing, so only the first
		' construction adds program, field and index definitions, and repeat instances do not add
		' duplicates.
		If m_CollProgramInfo Is Nothing Then
			m_CollProgramInfo = New cCollection()

			AddProg(cProgramItems.enumProgramOptions.ePrinterText, "Printer Text", "frmPrinterText", 0, True, True, False, True, False, True, True, False, String.Empty, False, String.Empty)
		End If

		If m_FieldInfo Is Nothing Then
			m_FieldInfo = New cCollection()
			AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
			AddField("TextType", cFieldInfo.enumdbFieldType.Int, 0, 6, True, String.Empty)
		End If

		If m_CollIndexes Is Nothing Then
			m_CollIndexes = New cCollection()

			' Builds a one-column index on TextType, the column that both the cache key and the
			' Cache query order rely on.
			Dim szFields(0) As String
			szFields(0) = "TextType"
			AddIndex(1, szFields, False)
		End If
	End Sub

	''' <summary>
	''' Any value without a case returns the empty string below. That includes eNONE (0) and numbers
	''' outside the enum, such as a TextType of 23 cast from the database.
	''' </summary>
	Public Function GetDesc(ByVal eTextType As eNumTextType) As String
		Select Case eTextType
			Case eNumTextType.eReceiptHeader
				Return "Header"
			Case eNumTextType.eReceiptFooter1
				Return "Footer 1"
			Case eNumTextType.eReceiptFooter2
				Return "Footer 2"
			Case eNumTextType.eAdvertHeader
				Return "Advert Header"
			Case eNumTextType.eVat
				Return "Vat Footer"
			Case eNumTextType.eReportHeader
				Return "Report Header"
			Case eNumTextType.eRefundFooter
				Return "Refund Footer"
			Case eNumTextType.eGivexFooter
				Return "Givex Footer"
			Case eNumTextType.eFeedBackFooter
				Return "FeedBack Footer"
			Case eNumTextType.eGiftCardFooter
				Return "Giftcard Footer"
			Case eNumTextType.eBillFooter
				Return "Bill Footer"
               Case eNumTextType.eBillFooterForServiceCharge
                   Return "Bill Footer For Service Charge"
               Case eNumTextType.eCashBackLines
                   Return "Cash Back Signature"
               Case eNumTextType.eDepositTakenLines
                   Return "Deposit Taken"
               Case eNumTextType.eNutritionHeader
                   Return "Nutrition Header"
               Case eNumTextType.eNutritionFooter
                   Return "Nutrition Footer"
               Case eNumTextType.eRoomSignatureLines
                   Return "Rooms Signature"
               Case eNumTextType.eTransactionCode
                   Return "Transaction Code"
               Case eNumTextType.eEFTReceiptHeader
                   Return "EFT Header"
               Case eNumTextType.eEFTReceiptFooter1
                   Return "EFT Footer 1"
               Case eNumTextType.eEFTReceiptFooter2
                   Return "EFT Footer 2"
               Case eNumTextType.eEFTBillFooter
                   Return "EFT Bill Footer"
		End Select

		Return String.Empty
	End Function


   ''' <summary>
   ''' Writes one line through a new cPrinterTextDetail record and does not touch this table or its
   ''' cache. A Nothing text is treated as empty. When bDontPrintBlankLines is True and the text is
   ''' empty, nothing is written. For example, Nothing text with that flag set saves no line, while
   ''' the same call with the flag False saves an empty line at iLineNo.
   ''' </summary>
   Public Sub UpdateDet(ByVal iLineNo As Integer, ByVal szText As String, ByVal eType As eNumTextType, ByVal bDblHeight As Boolean, ByVal bDblWidth As Boolean, ByVal bBold As Boolean, ByVal eJustify As cOptionsRec.ePrintAlign, ByVal bDontPrintBlankLines As Boolean)
     Dim bAdd As Boolean = True

     If szText Is Nothing Then
       szText = String.Empty
     End If

     If bDontPrintBlankLines AndAlso szText.Length = 0 Then
       bAdd = False
     End If

     If bAdd Then
       Dim objPrinterTextDetail As New cPrinterTextDetail
       Dim objRec As New cPrinterTextDetail.cPrinterTextDetailRec

       objRec.m_eTextType = eType
       objRec.m_iLineNum = iLineNo
       objRec.m_szText = szText
       objRec.m_eJustification = eJustify
       objRec.m_bDBLWidth = bDblWidth
       objRec.m_bDBLHeight = bDblHeight
       objRec.m_bBold = bBold
       ' Persisting happens only here, after every field is set, so the saved row reflects all the
       ' formatting flags passed in.
       objRec.UpdateRec()
     End If
   End Sub


	''' <summary>
	''' The items are cleared first, so calling this again on the same combo rebuilds the three
	''' choices instead of appending duplicates. Each item carries its ePrintAlign value in
	''' ItemData, so callers should read the alignment from ItemData rather than from the displayed
	''' text or the index.
	''' </summary>
	Public Shared Sub InitJustifyCombo(ByRef objCombo As CustomControl.ComboBoxEx)
		objCombo.SuspendLayout()
		objCombo.AddCol(1, 400)

     objCombo.Items.Clear()

     Dim objItem As New CustomControl.ComboBoxExItem()

     objItem(1) = "Left"
     objItem.ItemData = cOptionsRec.ePrintAlign.eLeft
     objCombo.Items.Add(objItem)

     objItem = New CustomControl.ComboBoxExItem()
     objItem(1) = "Right"
     objItem.ItemData = cOptionsRec.ePrintAlign.eRight
     objCombo.Items.Add(objItem)

     objItem = New CustomControl.ComboBoxExItem()
     objItem(1) = "Center"
     objItem.ItemData = cOptionsRec.ePrintAlign.eCenter
     objCombo.Items.Add(objItem)

     objCombo.ResumeLayout()
	End Sub

	''' <summary>
	''' Lists every section type except eNONE, leaving column 1 blank and putting the GetDesc label
	''' in column 2. The enum value goes in ItemData for the selection handler. The display order is
	''' set here and differs from the enum order: Bill Footer comes fourth, and the service-charge
	''' footer follows Transaction Code.
	''' </summary>
	Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
		objView.ClearItems()

     Dim objItem As New CustomControl.RoundedListview.RoundedListViewItem()

     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eReceiptHeader)
     objItem.ItemData = eNumTextType.eReceiptHeader
		objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eReceiptFooter1)
     objItem.ItemData = eNumTextType.eReceiptFooter1
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eReceiptFooter2)
     objItem.ItemData = eNumTextType.eReceiptFooter2
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eBillFooter)
     objItem.ItemData = eNumTextType.eBillFooter
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eAdvertHeader)
     objItem.ItemData = eNumTextType.eAdvertHeader
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eVat)
     objItem.ItemData = eNumTextType.eVat
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eReportHeader)
     objItem.ItemData = eNumTextType.eReportHeader
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eRefundFooter)
     objItem.ItemData = eNumTextType.eRefundFooter
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eGivexFooter)
     objItem.ItemData = eNumTextType.eGivexFooter
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eFeedBackFooter)
     objItem.ItemData = eNumTextType.eFeedBackFooter
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eGiftCardFooter)
     objItem.ItemData = eNumTextType.eGiftCardFooter
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eCashBackLines)
     objItem.ItemData = eNumTextType.eCashBackLines
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eDepositTakenLines)
     objItem.ItemData = eNumTextType.eDepositTakenLines
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eNutritionHeader)
     objItem.ItemData = eNumTextType.eNutritionHeader
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eRoomSignatureLines)
     objItem.ItemData = eNumTextType.eRoomSignatureLines
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eNutritionFooter)
     objItem.ItemData = eNumTextType.eNutritionFooter
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eTransactionCode)
     objItem.ItemData = eNumTextType.eTransactionCode
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eBillFooterForServiceCharge)
     objItem.ItemData = eNumTextType.eBillFooterForServiceCharge
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eEFTReceiptHeader)
     objItem.ItemData = eNumTextType.eEFTReceiptHeader
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eEFTReceiptFooter1)
     objItem.ItemData = eNumTextType.eEFTReceiptFooter1
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eEFTReceiptFooter2)
     objItem.ItemData = eNumTextType.eEFTReceiptFooter2
     objView.AddItem(objItem)

     objItem = New CustomControl.RoundedListview.RoundedListViewItem()
     objItem(1, 1) = String.Empty
     objItem(2, 1) = GetDesc(eNumTextType.eEFTBillFooter)
     objItem.ItemData = eNumTextType.eEFTBillFooter
     objView.AddItem(objItem)
   End Sub

   ''' <summary>
   ''' Cached copy of one row, holding the ID and the section type.
   ''' </summary>
   Public Class cPrinterTextHeadRec
     Public m_lID As Long
     Public m_eType As eNumTextType

     Public Sub New()
     End Sub

     ''' <summary>
     ''' Reads the current row of the recordset passed in, so the caller must have it positioned on
     ''' a valid row. The integer TextType is cast to the enum without range checking.
     ''' </summary>
     Public Sub InitFromDatabase(ByVal rst As cRecordset)
       m_lID = rst.LongValue("ID")
       m_eType = CType(rst.IntValue("TextType"), eNumTextType)
     End Sub
   End Class

   ''' <summary>
   ''' Shared by all instances and keyed by TextType boxed as Long. A lookup with an Integer key of
   ''' the same value would not match a boxed Long, which is why every access below converts to Long
   ''' first.
   ''' </summary>
   Private Shared m_Cache As Hashtable = Nothing

   ''' <summary>
   ''' Rebuilds the shared cache from the whole table. An existing Hashtable is cleared rather than
   ''' replaced, and Close runs whether or not Open succeeded.
   ''' </summary>
   Public Overrides Sub Cache()
     If m_Cache Is Nothing Then
       m_Cache = New Hashtable
     Else
       m_Cache.Clear()
     End If

     ' Each row is added through UpdateCache, which reads the current row through this recordset's
     ' own field accessors.
     If Open("Select * from " & TableName & " Order By TextType", True) Then
       Do While Not EOF()
         UpdateCache()
         MoveNext()
       Loop
     End If

     Close()
   End Sub

   ''' <summary>
   ''' Loads the cache on first use. It returns a shallow clone (Hashtable.Clone), so callers can
   ''' add or remove keys without changing the shared table, but the record objects inside are the
   ''' same instances the cache holds.
   ''' </summary>
   Public ReadOnly Property GetCache() As Hashtable
     Get
       If m_Cache Is Nothing Then
         Cache()
       End If

       If m_Cache Is Nothing Then
         Return Nothing
       Else
         Return CType(m_Cache.Clone(), Hashtable)
       End If
     End Get
   End Property

   ''' <summary>
   ''' Copies the cache into a SortedList keyed by the Long TextType, so enumeration runs in
   ''' section-type order. The list is created only when the first entry is found, so an empty table
   ''' returns Nothing rather than an empty list, and callers must check for Nothing.
   ''' </summary>
   Public ReadOnly Property SortedCache() As SortedList
     Get
       Dim objReturn As SortedList = Nothing
       Dim objEntry As DictionaryEntry
       Dim objHash As Hashtable = GetCache

       If objHash IsNot Nothing Then
         Dim objEnum As IDictionaryEnumerator = objHash.GetEnumerator()

         Do While objEnum.MoveNext()
           Dim obj As Object = objEnum.Current
           objEntry = CType(obj, DictionaryEntry)

           If objReturn Is Nothing Then
             objReturn = New SortedList
           End If

           objReturn.Add(objEntry.Key, objEntry.Value)
         Loop
       End If
       Return objReturn
     End Get
   End Property

   ''' <summary>
   ''' Returns the shared record itself, not a copy, or Nothing when no row has that type. The cache
   ''' is loaded on first call.
   ''' </summary>
   Public Function FindCache(ByVal lTextType As Long) As cPrinterTextHeadRec
     If m_Cache Is Nothing Then
       Cache()
     End If

     If m_Cache.ContainsKey(lTextType) Then
       Return CType(m_Cache(lTextType), cPrinterTextHeadRec)
     Else
       Return Nothing
     End If
   End Function

   ''' <summary>
   ''' Takes the string produced by CacheKey and converts it back to Long so that it matches the
   ''' stored key. For example, "5" removes the eVat entry. Empty or Nothing keys, or a cache that
   ''' is not loaded yet, do nothing, while non-numeric text makes CLng throw.
   ''' </summary>
   Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
     If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
       If m_Cache IsNot Nothing Then
         Dim lTextType As Long = CLng(szKey)

         If m_Cache.Contains(lTextType) Then
           m_Cache.Remove(lTextType)
         End If
       End If
     End If
   End Sub

   ''' <summary>
   ''' The TextType of the current row as a string, paired with RemoveCacheRec, which parses it back
   ''' into the Long key.
   ''' </summary>
   Public Overrides ReadOnly Property CacheKey() As String
     Get
       Return CStr(Fields("TextType"))
     End Get
   End Property

   ''' <summary>
   ''' Works on the current row of this recordset. An existing entry for the same TextType is
   ''' refreshed in place, so references already handed out by FindCache or GetCache see the new
   ''' values. When two rows share a TextType, the row read later overwrites the one cached record.
   ''' </summary>
   Public Overrides Sub UpdateCache()
     Dim objRec As cPrinterTextHeadRec
     Dim lTextType As Long = LongValue("TextType")

     If m_Cache Is Nothing Then
       m_Cache = New Hashtable
     End If

     If m_Cache IsNot Nothing Then
       If m_Cache.ContainsKey(lTextType) Then
         objRec = CType(m_Cache(lTextType), cPrinterTextHeadRec)
       Else
         objRec = New cPrinterTextHeadRec
         m_Cache.Add(lTextType, objRec)
       End If

       objRec.InitFromDatabase(Me)
     End If
   End Sub
End Class
