''' <summary>
''' In-memory copy of one dietary suitability row, shaped like cAllergenRec but with no parent link.
''' </summary>
Public Class cDietarySuitabilityRec
    Public m_lOffset As Long
    Private m_szDescription As String
    Private m_szShortName As String
    Private m_szThumbURL As String
    Private m_szIconURL As String
    Private m_szTooltip As String

    Public Sub New(ByVal lOffset As Long, ByVal szDesc As String)
        m_lOffset = lOffset
        m_szDescription = szDesc
    End Sub

    ''' <summary>
    ''' Returns String.Empty until loaded, since the constructor sets only Offset and Description.
    ''' </summary>
    Public ReadOnly Property ShortName() As String
        Get

            If m_szShortName Is Nothing Then
                ShortName = String.Empty
            Else
                ShortName = m_szShortName
            End If


        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get

            If m_szDescription Is Nothing Then
                Description = String.Empty
            Else
                Description = m_szDescription
            End If


        End Get
    End Property


    ''' <summary>
    ''' Overwrites every field from the current row of dbRec.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lOffset = dbRec.LongValue("Offset")
        m_szDescription = dbRec.StringValue("Description")
        m_szShortName = dbRec.StringValue("Shortname")
        m_szThumbURL = dbRec.StringValue("ThumbURL")
        m_szIconURL = dbRec.StringValue("IconURL")
        m_szTooltip = dbRec.StringValue("Tooltip")

    End Sub

End Class
