' Stands in for the CustomControl Windows Forms controls library (not to be had): the sale
' journal that lists the lines of the current transaction.
Namespace CustomControl

    ''' <summary>
    ''' The journal of the sale on screen: the lines the sale path adds, inserts and removes, with
    ''' the transaction details shown above them.
    ''' </summary>
    Public Class CustomJournal
        Inherits UserControl

        Public Enum eJournalMode
            eNormal
            eLocalMode
            eEngineerMode
        End Enum

        ''' <summary>Line types the journal gives its own lines (apart from the sale's line types).</summary>
        Public Enum eLineTypes
            eMessageLineCentred = 1000
            eCashDrawerOpen = 1001
        End Enum

        ''' <summary>
        ''' One journal line as the sale path builds it, with the transaction items it stands for.
        ''' </summary>
        Public Class CJournalItem

            Public Enum eJournalLineType
                eSingleLine
                eJournalReceiptText
            End Enum

            ''' <summary>A transaction item shown on the line: its key, quantity and value.</summary>
            Public Class cItem
                Public Key As String
                Public Quantity As Integer
                Public Value As Double
                Public ErrorCorrected As Boolean
            End Class

            Public ReadOnly Items As New List(Of cItem)

            Public JournalLineType As eJournalLineType
            Public FontName As String
            Public FontSize As Integer
            Public JournalTextColour As Long
            Public BackColor As Long
            Public Description As String
            Public LineType As CustomJournal.eLineTypes
            Public ComplimentaryCode As Integer
            Public CondimentItem As Boolean
            Public CurrencySymbol As String
            Public Stored As Boolean
            Public Offset As Long
            Public FormatValueAsLong As Boolean
            Public ValueColoumHidden As Boolean
            Public QuantityColoumHidden As Boolean
            Public AltDescription As String
            Public SizeDescriptionOnJournal As Boolean
            Public AdjustedTimes As Integer
            Public ItemHeld As Boolean
            Public SoldDate As Date
            Public SentToKPKV As Boolean
            Public LinkedPluModGUID As String
            ''' <summary>Key of the transaction item the line was added for.</summary>
            Public VisibleKey As String = String.Empty

            Public Sub New(ByVal eJournalLine As eJournalLineType, ByVal szFontName As String, ByVal iFontSize As Integer, _
             ByVal lTextColour As Long, ByVal lBackColour As Long, ByVal szDescription As String, ByVal eLine As CustomJournal.eLineTypes, _
             ByVal iComplimentaryCode As Integer, ByVal bCondimentItem As Boolean, ByVal szCurrencySymbol As String, ByVal bStored As Boolean, _
             ByVal lOffset As Long, ByVal bFormatValueAsLong As Boolean, ByVal bValueColoumHidden As Boolean, ByVal bQuantityColoumHidden As Boolean, _
             ByVal szAltDescription As String, ByVal bSizeDescriptionOnJournal As Boolean, ByVal iAdjustedTimes As Integer, ByVal bItemHeld As Boolean, _
             ByVal dtSold As Date, ByVal bSentToKPKV As Boolean, ByVal szLinkedPluModGUID As String)
                JournalLineType = eJournalLine
                FontName = szFontName
                FontSize = iFontSize
                JournalTextColour = lTextColour
                BackColor = lBackColour
                Description = szDescription
                LineType = eLine
                ComplimentaryCode = iComplimentaryCode
                CondimentItem = bCondimentItem
                CurrencySymbol = szCurrencySymbol
                Stored = bStored
                Offset = lOffset
                FormatValueAsLong = bFormatValueAsLong
                ValueColoumHidden = bValueColoumHidden
                QuantityColoumHidden = bQuantityColoumHidden
                AltDescription = szAltDescription
                SizeDescriptionOnJournal = bSizeDescriptionOnJournal
                AdjustedTimes = iAdjustedTimes
                ItemHeld = bItemHeld
                SoldDate = dtSold
                SentToKPKV = bSentToKPKV
                LinkedPluModGUID = szLinkedPluModGUID
            End Sub

            ''' <summary>The item with key szKey on this line, or Nothing.</summary>
            Public Function GetItem(ByVal szKey As String) As cItem
                Return Items.Find(Function(objItem) objItem.Key = szKey)
            End Function

            Friend Sub AddItem(ByVal szKey As String, ByVal iQuantity As Integer, ByVal dValue As Double, ByVal bErrorCorrected As Boolean)
                Dim objItem As New cItem
                objItem.Key = szKey
                objItem.Quantity = iQuantity
                objItem.Value = dValue
                objItem.ErrorCorrected = bErrorCorrected
                Items.Add(objItem)
                If VisibleKey.Length = 0 Then VisibleKey = szKey
            End Sub

        End Class

        Public ReadOnly Items As New List(Of CJournalItem)
        Private m_objSelected As CJournalItem
        Private m_szMessage As String = String.Empty
        Private m_bMessageHighlighted As Boolean

        Public Mode As eJournalMode = eJournalMode.eNormal
        Public BillNo As Long
        Public Covers As Integer
        Public SeatingArea As String = String.Empty
        Public SeatNo As Integer
        Public ShowTransactionSelector As Boolean
        Public SubTotal As Double
        Public SubTotalIsShortMedia As Boolean
        Public SuspendUpdate As Boolean
        Public Training As Boolean
        Public TransactionName As String = String.Empty
        Public TransactionOffsetNo As Long
        Public TransactionType As Integer

        Public ReadOnly Property SelectedItem() As CJournalItem
            Get
                Return m_objSelected
            End Get
        End Property

        ''' <summary>
        ''' The one message shown on the journal; a new one replaces the last. bHighlight is kept
        ''' with it.
        ''' </summary>
        Public Property Message(Optional ByVal bHighlight As Boolean = False) As String
            Get
                Return m_szMessage
            End Get
            Set(ByVal Value As String)
                m_szMessage = If(Value, String.Empty)
                m_bMessageHighlighted = bHighlight
                SafeUpdate()
            End Set
        End Property

        ''' <summary>Appends objItem as the line for transaction item szKey.</summary>
        Public Sub AddItem(ByVal objItem As CJournalItem, ByVal szKey As String, ByVal iQuantity As Integer, ByVal dValue As Double, _
         ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean, ByVal bNoUpdate As Boolean)
            InsertItemAt(Items.Count, objItem, szKey, iQuantity, dValue, bErrorCorrected, bSelect, bScrollToLast, bNoUpdate)
        End Sub

        ''' <summary>
        ''' Puts objItem straight after the line holding szAfterKey, or last when no line holds it.
        ''' </summary>
        Public Sub InsertItemAfter(ByVal objItem As CJournalItem, ByVal szAfterKey As String, ByVal szKey As String, ByVal iQuantity As Integer, _
         ByVal dValue As Double, ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean)
            Dim iIndex As Integer = Items.IndexOf(GetItem(szAfterKey))
            InsertItemAt(If(iIndex < 0, Items.Count, iIndex + 1), objItem, szKey, iQuantity, dValue, bErrorCorrected, bSelect, bScrollToLast, False)
        End Sub

        Private Sub InsertItemAt(ByVal iIndex As Integer, ByVal objItem As CJournalItem, ByVal szKey As String, ByVal iQuantity As Integer, ByVal dValue As Double, _
         ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean, ByVal bNoUpdate As Boolean)
            objItem.AddItem(szKey, iQuantity, dValue, bErrorCorrected)
            Items.Insert(iIndex, objItem)
            If bSelect Then m_objSelected = objItem
            If bScrollToLast Then ScrollToLast(bSelect)
            If Not bNoUpdate Then SafeUpdate()
        End Sub

        ''' <summary>The line holding transaction item szKey, or Nothing.</summary>
        Public Function GetItem(ByVal szKey As String) As CJournalItem
            Return Items.Find(Function(objLine) objLine.GetItem(szKey) IsNot Nothing)
        End Function

        Public Sub RemoveItem(ByVal objItem As CJournalItem)
            Items.Remove(objItem)
            If m_objSelected Is objItem Then m_objSelected = Nothing
            SafeUpdate()
        End Sub

        Public Sub RemoveItem(ByVal szKey As String)
            Dim objItem As CJournalItem = GetItem(szKey)
            If objItem IsNot Nothing Then RemoveItem(objItem)
        End Sub

        Public Sub ClearItems()
            Items.Clear()
            m_objSelected = Nothing
            SubTotal = 0
            SafeUpdate()
        End Sub

        Public Sub SetAdjustedTimes(ByVal szKey As String, ByVal iAdjustedTimes As Integer)
            Dim objItem As CJournalItem = GetItem(szKey)
            If objItem IsNot Nothing Then objItem.AdjustedTimes = iAdjustedTimes
            SafeUpdate()
        End Sub

        Public Sub SetErrorCorrect(ByVal szKey As String, ByVal bCorrected As Boolean)
            Dim objItem As CJournalItem = GetItem(szKey)
            If objItem IsNot Nothing Then objItem.GetItem(szKey).ErrorCorrected = bCorrected
            SafeUpdate()
        End Sub

        Public Sub UpDateTotalValue(ByVal szKey As String, ByVal dValue As Double)
            Dim objItem As CJournalItem = GetItem(szKey)
            If objItem IsNot Nothing Then objItem.GetItem(szKey).Value = dValue
            SafeUpdate()
        End Sub

        ''' <summary>Shows the last line; bSelectLast also makes it the selected line.</summary>
        Public Sub ScrollToLast(ByVal bSelectLast As Boolean)
            If bSelectLast AndAlso Items.Count > 0 Then m_objSelected = Items(Items.Count - 1)
            SafeUpdate()
        End Sub

        Public Sub SafeInvalidate(ByVal bForce As Boolean)
            If bForce OrElse Not SuspendUpdate Then RoundedListview.SafeInvalidateControl(Me)
        End Sub

        Public Sub SafeUpdate()
            SafeInvalidate(False)
        End Sub

    End Class

End Namespace
