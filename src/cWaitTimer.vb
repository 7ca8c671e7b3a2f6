''' <summary>
''' A deadline timer. Assigning TimeOutSeconds or TimeOutMinutes restarts it from now.
''' </summary>
Public Class cWaitTimer
    Private m_iTimeOutSeconds As Integer
    ''' <summary>
    ''' Holds construction time until the constructor sets TimeOutSeconds, which moves the deadline
    ''' forward.
    ''' </summary>
    Private m_dtDue As Date = Date.Now
    Public Sub New(ByVal iTimeOutSeconds As Integer)
        TimeOutSeconds = iTimeOutSeconds
    End Sub
    Public Property TimeOutSeconds As Integer
        Get
            Return m_iTimeOutSeconds
        End Get
        Set(value As Integer)
            m_iTimeOutSeconds = value
            m_dtDue = Date.Now.AddSeconds(m_iTimeOutSeconds)
        End Set
    End Property
    Public Property TimeOutMinutes As Integer
        Get
            ' CInt rounds halves to even: 90 s gives 2, and 150 s also gives 2.
            Return CInt(m_iTimeOutSeconds / 60)
        End Get
        Set(value As Integer)
            ' Five minutes becomes 300 seconds and a deadline 300 s from now, so the minute setter
            ' shares all state with the seconds setter.
            m_iTimeOutSeconds = value * 60
            m_dtDue = Date.Now.AddSeconds(m_iTimeOutSeconds)
        End Set
    End Property
    Public ReadOnly Property TimerNowDue As Boolean
        Get
            Dim dtNow As Date = Date.Now
            ' Positive while the deadline is still ahead.
            Dim tsGap As TimeSpan = m_dtDue - dtNow
            If dtNow >= m_dtDue Then
                Return True
            ElseIf tsGap.TotalSeconds < 0 Then
                Return True
            ElseIf tsGap.TotalSeconds > m_iTimeOutSeconds + 2 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property
End Class
