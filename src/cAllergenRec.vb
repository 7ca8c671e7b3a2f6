' Json-serializable allergen record whose private description field is written by Json.NET, while
' the property returns an empty string instead of Nothing.
Imports Newtonsoft.Json
<Serializable()> <JsonObjectAttribute(MemberSerialization.Fields)>
Public Class cAllergenRec
    Public m_lOffset As Long
    Private m_szDesctiption As String
    Public m_bApplysToAll As Boolean
    Public m_bSelected As Boolean

    Public Property Desctiption() As String
        Get
            If m_szDesctiption Is Nothing Then
                Return String.Empty
            Else
                Return m_szDesctiption
            End If

        End Get
        Set(ByVal value As String)
            m_szDesctiption = value
        End Set
    End Property

End Class
