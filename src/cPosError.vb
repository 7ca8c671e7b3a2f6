''' <summary>
''' Holds one error report: a flag, a message, a title and whether the application should halt.
''' Reset returns every field to its empty state, and the Title and ErrorMessage getters return an
''' empty string rather than Nothing.
''' </summary>
Public Class cPosError
    Private m_bError As Boolean
    Private m_szError As String
    Private m_szTitle As String
    Private m_bHalt As Boolean

    Public Sub New()
    End Sub
    Public Sub Reset()
        m_bError = False
        m_szError = String.Empty
        m_szTitle = String.Empty
        m_bHalt = False
    End Sub
    Public Property Title() As String
        Get
            If (m_szTitle Is Nothing) Then
                Return String.Empty
            Else
                Return m_szTitle
            End If
        End Get
        Set(ByVal value As String)
            m_szTitle = value
        End Set
    End Property
    Public Property ErrorMessage() As String
        Get
            If (m_szError Is Nothing) Then
                Return String.Empty
            Else
                Return m_szError
            End If
        End Get
        Set(ByVal value As String)
            m_szError = value
        End Set
    End Property
    Public Property HaltApplication() As Boolean
        Get
            Return m_bHalt
        End Get
        Set(ByVal value As Boolean)
            m_bHalt = value
        End Set
    End Property

    ''' <summary>
    ''' HasError is set on its own; assigning ErrorMessage or Title does not change it.
    ''' </summary>
    Public Property HasError() As Boolean
        Get
            Return m_bError
        End Get
        Set(ByVal value As Boolean)
            m_bError = value
        End Set
    End Property
End Class
