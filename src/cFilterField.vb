''' <summary>
''' Holds a description, a field name and a filter type from the eFilterType enumeration, all set
''' once by the constructor and exposed as public fields.
''' </summary>
Public Class cFilterField
  Public m_szDesc As String
  Public m_szFieldName As String
  Public m_eType As eFilterType

  Enum eFilterType
    eNONE = 0
    ePluNo = 1
    eSalesGroupNo = 3
    ePrinterGroup = 4
    eBool = 5
    eKeyboardGroup = 6
    ePromptGroup = 7
    eNumeric = 8
    eMajorGroup = 9
    eTaxCode = 10
    eClerkSecurity = 11
    eTerminals = 12
    eLocations = 13
    eMedias = 14
  End Enum

  Sub New(ByVal szDesc As String, ByVal szFieldName As String, ByVal eType As eFilterType)
    m_szDesc = szDesc
    m_szFieldName = szFieldName
    m_eType = eType

  End Sub

End Class
