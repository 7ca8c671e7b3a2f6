''' <summary>
''' Holds one described boolean bit whose flag number and bit number are fixed once constructed,
''' while its value and description stay writable through their properties.
''' </summary>
Public Class cFlagBit

    Private m_szDescription As String
    Private m_bValue As Boolean

    Private m_iBitNo, m_iFlagNo As Integer

    Public ReadOnly Property BitNo() As Integer
        Get
            Return m_iBitNo
        End Get
    End Property

    Public ReadOnly Property FlagNo() As Integer
        Get
            Return m_iFlagNo
        End Get
    End Property

    Public Property Value() As Boolean
        Get
            Return m_bValue
        End Get
        Set(ByVal value As Boolean)
            m_bValue = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_szDescription
        End Get
        Set(ByVal value As String)
            m_szDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Arguments arrive flag number first, then bit number, so passing them swapped silently
    ''' misidentifies the bit; the value starts False unless one is given.
    ''' </summary>
    Public Sub New(ByVal iFlagNo As Integer, ByVal iBitNo As Integer, ByVal szDescription As String, Optional ByVal bValue As Boolean = False)
        m_bValue = bValue
        m_szDescription = szDescription
        m_iBitNo = iBitNo
        m_iFlagNo = iFlagNo
    End Sub

End Class
