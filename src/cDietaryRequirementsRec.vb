''' <summary>
''' Holds one dietary requirement read from a recordset row: InitFromDatabase copies the Offset,
''' Description, ImageFileName, InUse and AppliesToAll fields into members. Offset and the two flags
''' are public fields, while Description and ImageFileName are read-only and return an empty string
''' instead of Nothing when unset.
''' </summary>
Public Class cDietaryRequirementsRec
    Public m_lOffset As Long
    Private m_szDescription As String
    Private m_szImageFileName As String
    Public m_bInUse As Boolean
    Public m_bAppliesToAll As Boolean
    Public Sub New()

    End Sub
    Public ReadOnly Property ImageFileName() As String
        Get
            If m_szImageFileName Is Nothing Then
                Return String.Empty
            Else
                Return m_szImageFileName
            End If
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                Return String.Empty
            Else
                Return m_szDescription
            End If
        End Get
    End Property
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lOffset = dbRec.LongValue("Offset")
        m_szDescription = dbRec.StringValue("Description")
        m_szImageFileName = dbRec.StringValue("ImageFileName")
        m_bInUse = dbRec.BoolValue("InUse")
        m_bAppliesToAll = dbRec.BoolValue("AppliesToAll")
    End Sub
End Class
