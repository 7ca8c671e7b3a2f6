''' <summary>
''' Holds one price level copied from a cRecordset by InitFromDatabase, which reads PriceLevelNo,
''' Description and Disabled. When the stored description is empty or Nothing, Description returns
''' "Price Level " plus the number, so level 4 with no text reads "Price Level 4".
''' </summary>
Public Class cPriceLevelsRec
    Public m_PriceLevelNo As Long
    Private m_Description As String = String.Empty
    Private m_bDisabled As Boolean

    Public ReadOnly Property Disabled() As Boolean
        Get
            Return m_bDisabled
        End Get
    End Property
    Public Property Description() As String
        Get
            If m_Description Is Nothing Then
                m_Description = String.Empty
            End If
            If m_Description.Length = 0 Then
                Return "Price Level " & m_PriceLevelNo
            Else
                Return m_Description
            End If
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_PriceLevelNo = dbRec.LongValue("PriceLevelNo")
        m_Description = dbRec.StringValue("Description")
        m_bDisabled = dbRec.BoolValue("Disabled")
    End Sub
End Class
