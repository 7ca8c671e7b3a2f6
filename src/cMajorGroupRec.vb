''' <summary>
''' Holds one major group row as fields, filled by InitFromDatabase from the current row of a
''' cRecordset such as cMajorGroups. The packed Flags1 value is split into seven Booleans,
''' PrinterFlags goes to a cPrinterControlFlags object the record owns, and the description is
''' offered both with a generated fallback and in a punctuation-free form.
''' </summary>
Public Class cMajorGroupRec
  Public m_iMajorGroup As Integer
  Private m_szDescription As String
  Public m_lRoomChargeCode As Long
  Public m_bCompulsoryCovers As Boolean
  Public m_lPrimaryGroup As Integer
  Public m_bNoLoyaltyPointsOnItem As Boolean

  'Flags 1
  Private m_bCompulsoryTables As Boolean
  Private m_bCompulsoryBills As Boolean
  Private m_bCompulsoryPagerNo As Boolean
  Private m_bCompulsoryMobileNo As Boolean
  Private m_bCompulsoryTrackNumber As Boolean
  Private m_objPrinterControlFlags As New cPrinterControlFlags

  Public Property Description() As String
    Get
      ' Both Nothing and an empty string fall back to a generated name, so group 3 with no stored
      ' text reads as "Major Group 3".
      If m_szDescription Is Nothing Then
        Description = "Major Group " & m_iMajorGroup
      Else
        If m_szDescription.Length = 0 Then
          Description = "Major Group " & m_iMajorGroup
        Else
          Description = m_szDescription
        End If
      End If
    End Get
    Set(ByVal Value As String)
      m_szDescription = Value
    End Set
  End Property

  Public ReadOnly Property PrinterControlFlags() As cPrinterControlFlags
    Get
      Return m_objPrinterControlFlags
    End Get
  End Property

  Public ReadOnly Property CompulsoryBills() As Boolean
    Get
      Return m_bCompulsoryBills
    End Get
  End Property

  Public ReadOnly Property CompulsoryPagerNo() As Boolean
    Get
      Return m_bCompulsoryPagerNo
    End Get
  End Property

  Public ReadOnly Property CompulsoryMobileNo() As Boolean
    Get
      Return m_bCompulsoryMobileNo
    End Get
  End Property

  Public ReadOnly Property CompulsoryTrackNumbers() As Boolean
    Get
      Return m_bCompulsoryTrackNumber
    End Get
  End Property

  Public ReadOnly Property CompulsoryTables() As Boolean
    Get
      Return m_bCompulsoryTables
    End Get
  End Property


  Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
    m_iMajorGroup = dbRec.IntValue("MajorGroupNo")
    m_lPrimaryGroup = dbRec.IntValue("PrimaryGroupNo")
    m_szDescription = dbRec.StringValue("Description")
    m_lRoomChargeCode = dbRec.LongValue("RoomChargeCode")
    ' The targets are listed in the same order as flag labels 1 to 7 in
    ' cMajorGroups.InitFlagDescriptions (covers, loyalty points, tables, bills, track, pager,
    ' mobile), so keep both lists in step when adding a flag.
    cRecordset.ConvertDecimalToFlag(dbRec.LongValue("Flags1"), m_bCompulsoryCovers, m_bNoLoyaltyPointsOnItem, m_bCompulsoryTables, m_bCompulsoryBills, m_bCompulsoryTrackNumber, m_bCompulsoryPagerNo, m_bCompulsoryMobileNo)
    m_objPrinterControlFlags.InitFlags(dbRec, "PrinterFlags")
  End Sub


  ''' <summary>
  ''' Reading this property strips a copy of the stored description, so Description keeps the
  ''' original text.
  ''' </summary>
  ReadOnly Property XMLFriendlyDescription() As String
    Get
      Dim i As Integer
      If m_szDescription Is Nothing Then
        m_szDescription = String.Empty
      End If

      Dim szDesc As String = m_szDescription
      ' The ampersand is replaced before the loops run because it falls inside the first stripped
      ' range; "Fish & Chips!" becomes "Fish  And  Chips", with the padding spaces kept.
      If szDesc.Length > 0 Then
        'replace all '&' characters with ' And '
        szDesc = szDesc.Replace("&", " And ")
        'Punctuation
        For i = &H21 To &H2F
          ' The four ranges cover every printable ASCII character except space, digits and
          ' letters, plus the DEL code 7F.
          szDesc = szDesc.Replace(Chr(i), "")
        Next
        For i = &H3A To &H40
          szDesc = szDesc.Replace(Chr(i), "")
        Next
        For i = &H5B To &H60
          szDesc = szDesc.Replace(Chr(i), "")
        Next
        For i = &H7B To &H7F
          szDesc = szDesc.Replace(Chr(i), "")
        Next
      End If
      Return szDesc
    End Get
  End Property

End Class
