' Stands in for the CustomControl Windows Forms controls library (not to be had): the
' customer-facing rear screen form with its two display lines and its copy of the journal.
Namespace CustomControl

    ''' <summary>
    ''' The rear (customer) screen: two text lines with a value each, and a journal the sale path
    ''' fills with the same lines as the main journal.
    ''' </summary>
    Public Class frmRearScreen
        Inherits Form

        Public Enum eLineType
            eNormalLine
            eSmallLine
            eLargeLine
            eTotalLine
            eBalance
        End Enum

        ''' <summary>What one display line shows.</summary>
        Public Class cDisplayLine
            Public m_szText As String = String.Empty
            Public m_szCurrencySymbol As String = String.Empty
            Public m_iQuantity As Integer
            Public m_dValue As Double
            Public m_bShowValue As Boolean
            Public m_eLineType As eLineType
        End Class

        Public ReadOnly Journal As New CustomJournal
        Public ReadOnly Line1 As New cDisplayLine
        Public ReadOnly Line2 As New cDisplayLine

        Public Sub AddLine1WithValue(ByVal szText As String, ByVal szCurrencySymbol As String, ByVal iQuantity As Integer, ByVal dValue As Double, _
         ByVal bShowValue As Boolean, Optional ByVal eType As eLineType = eLineType.eNormalLine)
            SetLine(Line1, szText, szCurrencySymbol, iQuantity, dValue, bShowValue, eType)
        End Sub

        Public Sub AddLine2WithValue(ByVal szText As String, ByVal szCurrencySymbol As String, ByVal iQuantity As Integer, ByVal dValue As Double, _
         Optional ByVal bShowValue As Boolean = True, Optional ByVal eType As eLineType = eLineType.eNormalLine)
            SetLine(Line2, szText, szCurrencySymbol, iQuantity, dValue, bShowValue, eType)
        End Sub

        Private Sub SetLine(ByVal objLine As cDisplayLine, ByVal szText As String, ByVal szCurrencySymbol As String, ByVal iQuantity As Integer, _
         ByVal dValue As Double, ByVal bShowValue As Boolean, ByVal eType As eLineType)
            objLine.m_szText = If(szText, String.Empty)
            objLine.m_szCurrencySymbol = If(szCurrencySymbol, String.Empty)
            objLine.m_iQuantity = iQuantity
            objLine.m_dValue = dValue
            objLine.m_bShowValue = bShowValue
            objLine.m_eLineType = eType
            RoundedListview.SafeInvalidateControl(Me)
        End Sub

        Public Sub AddJournalItem(ByVal objItem As CustomJournal.CJournalItem, ByVal szKey As String, ByVal iQuantity As Integer, ByVal dValue As Double, _
         ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean, ByVal bNoUpdate As Boolean)
            Journal.AddItem(objItem, szKey, iQuantity, dValue, bErrorCorrected, bSelect, bScrollToLast, bNoUpdate)
        End Sub

        Public Sub InsertJournalItemAfter(ByVal objItem As CustomJournal.CJournalItem, ByVal szAfterKey As String, ByVal szKey As String, ByVal iQuantity As Integer, _
         ByVal dValue As Double, ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean)
            Journal.InsertItemAfter(objItem, szAfterKey, szKey, iQuantity, dValue, bErrorCorrected, bSelect, bScrollToLast)
        End Sub

        Public Sub SetErrorCorrect(ByVal szKey As String, ByVal bCorrected As Boolean)
            Journal.SetErrorCorrect(szKey, bCorrected)
        End Sub

        Public Sub AddSubTotal(ByVal dValue As Double)
            Journal.SubTotal += dValue
        End Sub

        Public Sub SetSubTotal(ByVal dValue As Double)
            Journal.SubTotal = dValue
        End Sub

        Public Sub ClearJournal()
            Journal.ClearItems()
        End Sub

        ''' <summary>Makes the rear journal a copy of objJournal's lines and sub total.</summary>
        Public Sub FillJournal(ByVal objJournal As CustomJournal)
            Journal.Items.Clear()
            If objJournal Is Nothing Then Return
            Journal.Items.AddRange(objJournal.Items)
            Journal.SubTotal = objJournal.SubTotal
            Journal.SafeUpdate()
        End Sub

    End Class

End Namespace
