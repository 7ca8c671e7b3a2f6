''' <summary>
''' Keeps one tax-group detail per seating area, keyed by the seating area as a string.
''' InitFromDatabase reads the current row of a cTaxGroupLinks recordset into that area's detail,
''' and the default Link property looks an area up by number, returning Nothing if it is absent.
''' </summary>
Public Class cTaxGroupLinksRec

  Public Class cTaxGroupLinksDetailRec
    Public m_lSeatingArea As Long
    Public m_lTaxGroup As Long
  End Class

  Private m_CollTaxLinks As cCollection

  Public Sub New()
    m_CollTaxLinks = New cCollection()
  End Sub
  Public Sub InitFromDatabase(cRec As cTaxGroupLinks)
    Dim szSeatingArea As String
    Dim cLinksRec As cTaxGroupLinksDetailRec
    szSeatingArea = CStr(cRec.Fields("SeatingArea"))
    ' Reusing an existing entry means a repeated seating area overwrites its tax group, so the
    ' last row read wins.
    If m_CollTaxLinks.Contains(szSeatingArea) Then
      cLinksRec = CType(m_CollTaxLinks.Item(szSeatingArea), cTaxGroupLinksDetailRec)
    Else
      cLinksRec = New cTaxGroupLinksDetailRec()
      m_CollTaxLinks.AddItem(szSeatingArea, cLinksRec)
    End If
    ' Update the attributes
    cLinksRec.m_lSeatingArea = CLng(cRec.Fields("SeatingArea"))
    cLinksRec.m_lTaxGroup = CLng(cRec.Fields("TaxGroup"))
  End Sub
  Public ReadOnly Property TaxLinks As cCollection
    Get
      Return m_CollTaxLinks
    End Get
  End Property

  Default Public ReadOnly Property Link(lSeatingArea As Long) As cTaxGroupLinksDetailRec
    Get
      ' Converting to the same string form used when adding means area 5 is looked up under "5".
      Dim szSeatingArea As String = CStr(lSeatingArea)
      Dim cLookup As cTaxGroupLinksDetailRec = Nothing
      If m_CollTaxLinks.Contains(szSeatingArea) Then
        cLookup = CType(m_CollTaxLinks.Item(szSeatingArea), cTaxGroupLinksDetailRec)
      End If
      Return cLookup
    End Get
  End Property

End Class
