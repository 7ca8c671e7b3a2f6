Imports System.ComponentModel

''' <summary>
''' Serializable so the record can be stored or passed on in serialized form.
''' </summary>
<Serializable()> _
Public Class cDRSValuesRec
    Private m_lOffset As Long
    Private m_szDescription As String
    Private m_dRate As Decimal

    Public Property Rate() As Decimal
        Get
            Return m_dRate
        End Get
        Set(ByVal value As Decimal)
            m_dRate = value
        End Set
    End Property
    Public Property Offset() As Long
        Get
            Return m_lOffset
        End Get
        Set(ByVal value As Long)
            m_lOffset = value
        End Set
    End Property
    ''' <summary>
    ''' Never returns Nothing, so callers can use the text directly.
    ''' </summary>
    Public Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                Return String.Empty
            Else
                Return m_szDescription
            End If
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Me.Offset = dbRec.LongValue("Offset")
        Me.Description = dbRec.StringValue("Description")
        ' Read as Double and converted to Decimal. The column is declared with 4 decimal
        ' places.
        Me.Rate = CDec(dbRec.DoubleValue("Rate"))
    End Sub


End Class
