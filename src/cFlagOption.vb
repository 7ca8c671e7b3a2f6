''' <summary>
''' Describes one flag by number and description, plus a hidden setting exposed as SectionHidden;
''' all three are set only at construction and read-only afterwards.
''' </summary>
Public Class cFlagOption

    Private m_iFlagNo As Integer
    Private m_szDescription As String
    Private m_bHidden As Boolean

    Public ReadOnly Property SectionHidden() As Boolean
        Get
            Return m_bHidden
        End Get
    End Property

    Public Sub New(ByVal lFlagNo As Integer, ByVal szDescription As String, ByVal bHidden As Boolean)
        m_iFlagNo = lFlagNo
        m_szDescription = szDescription
        m_bHidden = bHidden
    End Sub

    ''' <summary>
    ''' This overload never assigns the hidden setting, so it keeps the Boolean default False and
    ''' SectionHidden reports the section as not hidden.
    ''' </summary>
    Public Sub New(ByVal lFlagNo As Integer, ByVal szDescription As String)
        m_iFlagNo = lFlagNo
        m_szDescription = szDescription
    End Sub

    Public ReadOnly Property FlagNo() As Integer
        Get
            Return m_iFlagNo
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return m_szDescription
        End Get
    End Property
End Class
