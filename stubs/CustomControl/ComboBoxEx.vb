' Stands in for the CustomControl Windows Forms controls library (not to be had): the
' multi-column drop-down list, its items and the shared column layout.
Namespace CustomControl

    ''' <summary>
    ''' One row of a multi-column list: cells by column (from 1) and line (from 1), plus the
    ''' item data the caller reads back when the row is picked.
    ''' </summary>
    Public Class ComboBoxExItem

        Private m_arrLines As New List(Of List(Of Object))

        ''' <summary>A property, so that callers may write ItemData() = value.</summary>
        Public Property ItemData As Object
        Public ItemData2 As Object
        ''' <summary>Column whose text ToString shows; 0 shows every column.</summary>
        Public ToStringCol As Integer = 0

        Public Sub New()
        End Sub

        Public Sub New(ByVal szText As String, ByVal objItemData As Object)
            Item(1) = szText
            ItemData = objItemData
        End Sub

        ''' <summary>Cell at column eColIdx of line iLine; an unset cell reads as Nothing.</summary>
        Default Public Property Item(ByVal eColIdx As Integer, Optional ByVal iLine As Integer = 1) As Object
            Get
                If iLine < 1 OrElse iLine > m_arrLines.Count Then Return Nothing
                Dim arrCols As List(Of Object) = m_arrLines(iLine - 1)
                If eColIdx < 1 OrElse eColIdx > arrCols.Count Then Return Nothing
                Return arrCols(eColIdx - 1)
            End Get
            Set(ByVal Value As Object)
                Do While m_arrLines.Count < iLine
                    m_arrLines.Add(New List(Of Object))
                Loop
                Dim arrCols As List(Of Object) = m_arrLines(iLine - 1)
                Do While arrCols.Count < eColIdx
                    arrCols.Add(Nothing)
                Loop
                arrCols(eColIdx - 1) = Value
            End Set
        End Property

        Public WriteOnly Property Col(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property Cols(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property Cell(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property Text(Optional ByVal iCol As Integer = 1, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property SubItem(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property SubItems(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property Value(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property Values(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property iItem(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property ItemText(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public WriteOnly Property FormattedText(ByVal iCol As Integer, Optional ByVal iLine As Integer = 1) As Object
            Set(ByVal Value As Object)
                Item(iCol, iLine) = Value
            End Set
        End Property

        Public ReadOnly Property LongItemData() As Long
            Get
                Return CLng(ItemData)
            End Get
        End Property

        Public ReadOnly Property DoubleItemData() As Double
            Get
                Return CDbl(ItemData)
            End Get
        End Property

        ''' <summary>The ToStringCol column, or the first line's cells joined by spaces.</summary>
        Public Overrides Function ToString() As String
            If ToStringCol > 0 Then Return CStr(Item(ToStringCol))
            If m_arrLines.Count = 0 Then Return String.Empty
            Dim arrText As New List(Of String)
            For Each objCell As Object In m_arrLines(0)
                If objCell IsNot Nothing Then arrText.Add(CStr(objCell))
            Next
            Return String.Join(" ", arrText)
        End Function

    End Class

    ''' <summary>
    ''' Column layout shared by the list controls: width, line and alignment per column (from 1)
    ''' and the text measuring that turns sample characters into a width.
    ''' </summary>
    Friend Class cColumnLayout

        Friend Class cColumn
            Public m_iLine As Integer = 1
            Public m_fWidth As Single
            Public m_eAlign As StringAlignment = StringAlignment.Near
            Public m_szHeading As String = String.Empty
        End Class

        Private ReadOnly m_objOwner As Control
        Friend ReadOnly m_dictCols As New SortedDictionary(Of Integer, cColumn)

        Friend Sub New(ByVal objOwner As Control)
            m_objOwner = objOwner
        End Sub

        Friend Sub AddCol(ByVal iCol As Integer, ByVal iLine As Integer, ByVal fWidth As Single, ByVal eAlign As StringAlignment, ByVal szHeading As String)
            Dim objCol As New cColumn
            objCol.m_iLine = iLine
            objCol.m_fWidth = fWidth
            objCol.m_eAlign = eAlign
            objCol.m_szHeading = szHeading
            m_dictCols(iCol) = objCol
        End Sub

        Friend Property ColSize(ByVal iCol As Integer) As Single
            Get
                If m_dictCols.ContainsKey(iCol) Then Return m_dictCols(iCol).m_fWidth
                Return 0
            End Get
            Set(ByVal Value As Single)
                If Not m_dictCols.ContainsKey(iCol) Then m_dictCols(iCol) = New cColumn
                m_dictCols(iCol).m_fWidth = Value
            End Set
        End Property

        ''' <summary>
        ''' Width in pixels of szText in the owner's font, at fFontSize points when above 0.
        ''' </summary>
        Friend Function GetCharWidth(ByVal szText As String, ByVal fFontSize As Single, ByVal eStyle As FontStyle) As Single
            Dim objBase As Font = m_objOwner.Font
            Using objFont As New Font(objBase.FontFamily, If(fFontSize > 0, fFontSize, objBase.Size), eStyle)
                Return TextRenderer.MeasureText(If(szText, String.Empty), objFont).Width
            End Using
        End Function

    End Class

    ''' <summary>
    ''' Drop-down list of ComboBoxExItem rows laid out in columns. SelectedItemData picks a row by
    ''' its item data and reads the picked row's item data back.
    ''' </summary>
    Public Class ComboBoxEx
        Inherits ComboBox

        Private ReadOnly m_objCols As cColumnLayout

        Public Sub New()
            m_objCols = New cColumnLayout(Me)
        End Sub

        Public Sub AddCol(ByVal iCol As Integer, ByVal fWidth As Single)
            m_objCols.AddCol(iCol, 1, fWidth, StringAlignment.Near, String.Empty)
        End Sub

        ''' <summary>Sets column iCol as wide as the sample text szChars.</summary>
        Public Sub AddColFromChars(ByVal iCol As Integer, ByVal szChars As String)
            AddCol(iCol, GetCharWidth(szChars))
        End Sub

        Public Function GetCharWidth(ByVal szText As String, Optional ByVal fFontSize As Single = -1, Optional ByVal eStyle As FontStyle = FontStyle.Regular) As Single
            Return m_objCols.GetCharWidth(szText, fFontSize, eStyle)
        End Function

        Public ReadOnly Property ColSize(ByVal iCol As Integer) As Single
            Get
                Return m_objCols.ColSize(iCol)
            End Get
        End Property

        ''' <summary>
        ''' Item data of the selected row (Nothing when none). Setting it selects the first row
        ''' whose item data equals the value, or clears the selection when none does.
        ''' </summary>
        Public Property SelectedItemData() As Object
            Get
                Dim objItem As ComboBoxExItem = TryCast(SelectedItem, ComboBoxExItem)
                If objItem Is Nothing Then Return Nothing
                Return objItem.ItemData
            End Get
            Set(ByVal Value As Object)
                For i As Integer = 0 To Items.Count - 1
                    Dim objItem As ComboBoxExItem = TryCast(Items(i), ComboBoxExItem)
                    If objItem IsNot Nothing AndAlso ItemDataEquals(objItem.ItemData, Value) Then
                        SelectedIndex = i
                        Return
                    End If
                Next
                SelectedIndex = -1
            End Set
        End Property

        Private Shared Function ItemDataEquals(ByVal objA As Object, ByVal objB As Object) As Boolean
            If objA Is Nothing OrElse objB Is Nothing Then Return objA Is objB
            If IsNumeric(objA) AndAlso IsNumeric(objB) Then Return CDbl(objA) = CDbl(objB)
            Return objA.ToString() = objB.ToString()
        End Function

        Public Sub SelectFirstItem()
            If Items.Count > 0 Then SelectedIndex = 0
        End Sub

    End Class

    ''' <summary>The second drop-down style of the library; it behaves as ComboBoxEx.</summary>
    Public Class ComboBoxEx2
        Inherits ComboBoxEx
    End Class

End Namespace
