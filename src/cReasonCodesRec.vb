''' <summary>
''' Holds one reason code row loaded from a recordset by InitFromDatabase, exposing the code number,
''' reason type, two flag integers and a disabled flag as public fields. The text properties never
''' hand out Nothing: ItemData and ItemData2 return an empty string in that case, and Description
''' also stores the empty string back. LongItemData parses ItemData with Val, which reads the
''' leading numeric part, so "42abc" gives 42 and text with no leading number gives 0. An overflow
''' in the conversion to Long is caught and also yields 0.
''' </summary>
Public Class cReasonCodesRec

	Public m_lCodeNo As Long
	Private m_szDescription As String = String.Empty
	Private m_szItemData As String = String.Empty
    Private m_szItemData2 As String = String.Empty
	Public m_eReasonType As cReasonCodes.eReasonCodes
	Public m_iFlags1 As Integer
	Public m_iFlags2 As Integer
    Public m_bDisabled As Boolean

    Public Property ItemData() As String
        Get
            If m_szItemData Is Nothing Then
                Return String.Empty
            Else
                Return m_szItemData
            End If
        End Get
        Set(ByVal value As String)
            m_szItemData = value
        End Set
    End Property

    Public Property ItemData2() As String
        Get
            If m_szItemData2 Is Nothing Then
                Return String.Empty
            Else
                Return m_szItemData2
            End If
        End Get
        Set(ByVal value As String)
            m_szItemData2 = value
        End Set
    End Property

    Public Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                m_szDescription = String.Empty
            End If
            Return m_szDescription
        End Get
        Set(ByVal Value As String)
            m_szDescription = Value
        End Set
    End Property

	Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
		m_lCodeNo = dbRec.LongValue("ReasonNo")
		m_szDescription = dbRec.StringValue("Description")
		m_szItemData = dbRec.StringValue("ItemData")
        m_eReasonType = dbRec.IntValue("ReasonType")
		m_iFlags1 = dbRec.IntValue("Flags1")
		m_iFlags2 = dbRec.IntValue("Flags2")
        m_bDisabled = dbRec.BoolValue("Disabled")
        m_szItemData2 = dbRec.StringValue("ItemData2")
	End Sub

	Public ReadOnly Property LongItemData() As Long
        Get
            Dim lVal As Long = 0

            Try
                lVal = CLng(Val(m_szItemData))
            Catch ex As Exception
                lVal = 0
            End Try

            Return lVal
		End Get
	End Property

End Class
