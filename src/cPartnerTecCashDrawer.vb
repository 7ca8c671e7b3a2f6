''' <summary>
''' Holds a fixed list of cash drawer names and loads them into a combo box while keeping the
''' current choice selected. The constructor fills the list. FillCombo reads the old selection,
''' rebuilds the combo with one item per name and reselects the matching name.
''' </summary>
Public Class cPartnerTecCashDrawer
  Private m_arrCashDrawers As ArrayList
  Public Sub FillCombo(objCombo As CustomControl.ComboBoxEx)
     ' Defaults to empty so that, when the combo had no selection, no list name matches and
     ' nothing is reselected.
     Dim szParent As String = String.Empty
    ' The old selection has to be read here, before Items.Clear discards it.
    If (objCombo.SelectedItemData Is Nothing = False) Then
      szParent = CStr(objCombo.SelectedItemData)
    End If
      objCombo.Items.Clear()
      objCombo.AddCol(1, 400)
      For Each sz As String In m_arrCashDrawers
        Dim objItem As New CustomControl.ComboBoxExItem
        objItem(1) = sz
        objItem.ItemData = sz
        objCombo.Items.Add(objItem)
        ' Matching ignores case, so a stored "pt5710_casha" still reselects "PT5710_CashA". The
        ' combo then holds the list's own spelling.
        If sz.ToLower = szParent.ToLower Then
          objCombo.SelectedItemData = sz
        End If
      Next
  End Sub
  ''' <summary>
  ''' The order of these calls is the display order in the combo. Names come in A/B pairs, except
  ''' the final two entries, which have only an A name.
  ''' </summary>
  Public Sub New()
    m_arrCashDrawers = New System.Collections.ArrayList
    m_arrCashDrawers.Add("PT5710_CashA")
    m_arrCashDrawers.Add("PT5710_CashB")
    m_arrCashDrawers.Add("PT6900_CashA")
    m_arrCashDrawers.Add("PT6900_CashB")
    m_arrCashDrawers.Add("PT6910_CashA")
    m_arrCashDrawers.Add("PT6910_CashB")
    m_arrCashDrawers.Add("PT6212_CashA")
    m_arrCashDrawers.Add("PT6212_CashB")
    m_arrCashDrawers.Add("PT6515_CashA")
    m_arrCashDrawers.Add("PT6515_CashB")
    m_arrCashDrawers.Add("PT8800_CashA")
    m_arrCashDrawers.Add("PT8800_CashB")
    m_arrCashDrawers.Add("PT8850_CashA")
    m_arrCashDrawers.Add("PT8850_CashB")
    m_arrCashDrawers.Add("PT6200_CashA")
    m_arrCashDrawers.Add("PT6200_CashB")

    m_arrCashDrawers.Add("SP800_CashA")
    m_arrCashDrawers.Add("SP800_CashB")
    m_arrCashDrawers.Add("SP1000_CashA")
    m_arrCashDrawers.Add("SP1000_CashB")
    m_arrCashDrawers.Add("SP600_CashA")
    m_arrCashDrawers.Add("SP600_CashB")
    m_arrCashDrawers.Add("SP820_CashA")
    m_arrCashDrawers.Add("SP820_CashB")
    m_arrCashDrawers.Add("PT1300S_CashA")
    m_arrCashDrawers.Add("PT1300S_CashB")

    m_arrCashDrawers.Add("SP1030_CashA")
    m_arrCashDrawers.Add("SP1030_CashB")
    m_arrCashDrawers.Add("SP1060_CashA")

    m_arrCashDrawers.Add("SP5514_CashA")
  End Sub

End Class
