''' <summary>
''' Tracks a deadline: setting the timeout stamps a due time that many seconds from now, and
''' TimerNowDue turns true once the clock reaches it, or when the time left exceeds the timeout by
''' over two seconds, as after the clock moves back.
''' </summary>
Public Class cWaitTimer
    Private m_iTimeOutSeconds As Integer
    Private m_dtDue As Date = Date.Now

    Sub New(ByVal iTimeOutSeconds As Integer)
        TimeOutSeconds = iTimeOutSeconds
    End Sub

    Public Property TimeOutSeconds() As Integer
        Get
            TimeOutSeconds = m_iTimeOutSeconds
        End Get
        Set(ByVal Value As Integer)
            m_iTimeOutSeconds = Value
            m_dtDue = Date.Now.AddSeconds(m_iTimeOutSeconds)
        End Set
    End Property

    Public Property TimeOutMinutes() As Integer
        Get
            ' The / gives a fraction that is rounded on return, so 90 seconds reads as 2 minutes.
            TimeOutMinutes = m_iTimeOutSeconds / 60
        End Get
        Set(ByVal Value As Integer)
            m_iTimeOutSeconds = Value * 60
            m_dtDue = Date.Now.AddSeconds(m_iTimeOutSeconds)
        End Set
    End Property

    Public ReadOnly Property TimerNowDue() As Boolean
        Get
            Dim dtNow As Date = Date.Now
            Dim tsElapsed As TimeSpan = m_dtDue - dtNow

            If dtNow >= m_dtDue Then
                TimerNowDue = True
                'Timer was not reestablished after the system was idle
            ElseIf tsElapsed.TotalSeconds < 0 Then
                TimerNowDue = True
                'Timer was not reestablished after the system was idle
            ElseIf tsElapsed.TotalSeconds > m_iTimeOutSeconds + 2 Then
                ' Time left is due minus now, so with a 60-second timeout, 63 seconds left means
                ' the clock went back.
                TimerNowDue = True
            Else
                TimerNowDue = False
            End If
        End Get
    End Property
End Class
