''' <summary>
''' Tracks a due time of now plus a timeout; setting TimeOutSeconds or TimeOutMinutes, including
''' through the constructor, restarts it. TimerNowDue is True once that time has passed, and also
''' when it lies more than the timeout plus two seconds ahead, as happens if the system clock moves
''' backwards.
''' </summary>
Public Class cTimer
    Private m_iTimeOutSeconds As Integer
    Private m_dtDue As Date = Date.Now

    '-----------------------------------------------------------------------------------------
    Public Sub New(ByVal iTimeOutSeconds As Integer)
        TimeOutSeconds = iTimeOutSeconds
    End Sub

    '-----------------------------------------------------------------------------------------
    Public Property TimeOutSeconds() As Integer
        Get
            Return m_iTimeOutSeconds
        End Get
        Set(ByVal Value As Integer)
            m_iTimeOutSeconds = Value
            m_dtDue = Date.Now.AddSeconds(m_iTimeOutSeconds)
        End Set
    End Property

    '-----------------------------------------------------------------------------------------
    Public Property TimeOutMinutes() As Integer
        Get
            ' Dividing gives a Double that is rounded to the nearest even integer on return: 90
            ' seconds gives 2, and 150 seconds also gives 2.
            Return (m_iTimeOutSeconds / 60)
        End Get
        Set(ByVal Value As Integer)
            m_iTimeOutSeconds = Value * 60
            m_dtDue = Date.Now.AddSeconds(m_iTimeOutSeconds)
        End Set
    End Property

    '-----------------------------------------------------------------------------------------
    Public ReadOnly Property TimerNowDue() As Boolean
        Get
            Dim dtNow As Date = Date.Now
            Dim tsSpan As TimeSpan = m_dtDue.Subtract(dtNow)

            If (dtNow >= m_dtDue) Then
                Return True
            ElseIf (tsSpan.TotalSeconds < 0) Then ' Due date in past
                Return True
            ElseIf (tsSpan.TotalSeconds > (m_iTimeOutSeconds + 2)) Then ' Due date to far in future, with slight leeway
                Return True
            Else
                Return False
            End If
        End Get
    End Property


End Class
