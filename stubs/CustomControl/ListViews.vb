' Stands in for the CustomControl Windows Forms controls library (not to be had): the rounded
' list view, the multi-column list box and the list view sorter.
Namespace CustomControl

    ''' <summary>
    ''' List of RoundedListViewItem rows laid out in columns, with an optional toggle column
    ''' whose state each row keeps.
    ''' </summary>
    Public Class RoundedListview
        Inherits UserControl

        ''' <summary>A row of the view; ToggleState is its tick in the toggle column.</summary>
        Public Class RoundedListViewItem
            Inherits ComboBoxExItem

            Public Enum eSortOrder
                StringSortAsc
            End Enum

            Public ToggleState As Boolean
            Public SelectAllItem As Boolean
        End Class

        Private ReadOnly m_objCols As cColumnLayout
        Public ReadOnly Items As New List(Of RoundedListViewItem)
        Private ReadOnly m_arrSelected As New List(Of RoundedListViewItem)
        Private m_iUpdateCount As Integer = 0

        Public ItemPadding As Integer
        Public MultiToggleMode As Boolean
        Public ShowHeaders As Boolean
        Private m_iToggleCol As Integer = 0
        Private m_szToggleOnText As String = String.Empty
        Private m_szToggleOffText As String = String.Empty

        Public Sub New()
            m_objCols = New cColumnLayout(Me)
        End Sub

        Public ReadOnly Property SelectedItems() As List(Of RoundedListViewItem)
            Get
                m_arrSelected.RemoveAll(Function(objItem) Not Items.Contains(objItem))
                Return m_arrSelected
            End Get
        End Property

        Public Sub AddItem(ByVal objItem As RoundedListViewItem)
            Items.Add(objItem)
            SafeInvalidate()
        End Sub

        Public Sub ClearItems()
            Items.Clear()
            m_arrSelected.Clear()
            SafeInvalidate()
        End Sub

        Public Function GetItems() As List(Of RoundedListViewItem)
            Return New List(Of RoundedListViewItem)(Items)
        End Function

        ''' <summary>The rows whose toggle column is ticked, in list order.</summary>
        Public Function GetSelectedToggledItems() As List(Of RoundedListViewItem)
            Return Items.FindAll(Function(objItem) objItem.ToggleState)
        End Function

        Public Sub AddCol(ByVal iCol As Integer, ByVal iLine As Integer, ByVal fWidth As Single, ByVal eAlign As StringAlignment, Optional ByVal szHeading As String = "")
            m_objCols.AddCol(iCol, iLine, fWidth, eAlign, szHeading)
        End Sub

        ''' <summary>Adds a column as wide as the sample text szChars.</summary>
        Public Sub AddCol(ByVal iCol As Integer, ByVal iLine As Integer, ByVal szChars As String, ByVal eAlign As StringAlignment, Optional ByVal szHeading As String = "")
            AddCol(iCol, iLine, GetCharWidth(szChars), eAlign, szHeading)
        End Sub

        Public Sub ClearCols()
            m_objCols.m_dictCols.Clear()
        End Sub

        Public Property ColSize(ByVal iCol As Integer) As Single
            Get
                Return m_objCols.ColSize(iCol)
            End Get
            Set(ByVal Value As Single)
                m_objCols.ColSize(iCol) = Value
            End Set
        End Property

        Public Function GetCharWidth(ByVal szText As String, Optional ByVal fFontSize As Single = -1, Optional ByVal eStyle As FontStyle = FontStyle.Regular) As Single
            Return m_objCols.GetCharWidth(szText, fFontSize, eStyle)
        End Function

        ''' <summary>
        ''' Column iCol becomes the toggle column, captioned szOnText (szOffText for unticked rows).
        ''' </summary>
        Public Sub SetToggleCol(ByVal iCol As Integer, ByVal szOnText As String, Optional ByVal szOffText As String = "")
            m_iToggleCol = iCol
            m_szToggleOnText = szOnText
            m_szToggleOffText = szOffText
        End Sub

        ''' <summary>Widens the first iCols columns to share the view's width equally.</summary>
        Public Sub SizeToCols(ByVal iCols As Integer)
            If iCols < 1 Then Return
            Dim fWidth As Single = CSng(ClientSize.Width) / iCols
            For iCol As Integer = 1 To iCols
                m_objCols.ColSize(iCol) = fWidth
            Next
        End Sub

        ''' <summary>Orders the rows by the text of column iCol.</summary>
        Public Sub Sort(ByVal iCol As Integer, ByVal eOrder As RoundedListViewItem.eSortOrder)
            Items.Sort(Function(objA, objB) String.Compare(CStr(objA(iCol)), CStr(objB(iCol)), StringComparison.CurrentCultureIgnoreCase))
        End Sub

        Public Sub BeginUpdate()
            m_iUpdateCount += 1
        End Sub

        Public Sub EndUpdate()
            If m_iUpdateCount > 0 Then m_iUpdateCount -= 1
            SafeInvalidate()
        End Sub

        ''' <summary>Asks for a repaint from any thread, once any BeginUpdate has ended.</summary>
        Public Sub SafeInvalidate()
            SafeInvalidateControl(Me, m_iUpdateCount)
        End Sub

        Friend Shared Sub SafeInvalidateControl(ByVal objControl As Control, Optional ByVal iUpdateCount As Integer = 0)
            If iUpdateCount > 0 OrElse Not objControl.IsHandleCreated Then Return
            If objControl.InvokeRequired Then
                objControl.BeginInvoke(New MethodInvoker(AddressOf objControl.Invalidate))
            Else
                objControl.Invalidate()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' List box of ListBoxExItem rows laid out in columns.
    ''' </summary>
    Public Class ListBoxEx
        Inherits ListBox

        ''' <summary>A row of the list box.</summary>
        Public Class ListBoxExItem
            Inherits ComboBoxExItem
        End Class

        Private ReadOnly m_objCols As cColumnLayout

        Public Sub New()
            m_objCols = New cColumnLayout(Me)
        End Sub

        Public Sub AddCol(ByVal iCol As Integer, ByVal iLine As Integer, ByVal fWidth As Single, ByVal eAlign As StringAlignment, Optional ByVal szHeading As String = "")
            m_objCols.AddCol(iCol, iLine, fWidth, eAlign, szHeading)
        End Sub

        Public ReadOnly Property ColSize(ByVal iCol As Integer) As Single
            Get
                Return m_objCols.ColSize(iCol)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Orders ListView rows by their text.
    ''' </summary>
    Public Class ListViewItemComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return String.Compare(CType(x, ListViewItem).Text, CType(y, ListViewItem).Text, StringComparison.CurrentCultureIgnoreCase)
        End Function

    End Class

End Namespace
