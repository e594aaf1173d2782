' Stand-in for the engine's timer library ElnetoTimers, which can't be had here: only the members
' that RecurringEmail calls, written from its callers.

Namespace ElnetoTimers

    ''' <summary>
    ''' A periodic timer that ticks on the thread that started it (the UI thread in Outlook), so its
    ''' ticks also come while that thread runs Application.DoEvents. It ticks until it is stopped.
    ''' </summary>
    Public Class COutlookTimer

        Public Event TimerTick()

        Private WithEvents m_timer As New Timer

        Public Property CallerSection() As String
        Public Property CallerFriendlyName() As String

        ''' <summary>
        ''' Milliseconds between ticks.
        ''' </summary>
        Public Property Interval() As Integer
            Get
                Return m_timer.Interval
            End Get
            Set(ByVal value As Integer)
                m_timer.Interval = value
            End Set
        End Property

        Public Sub StartTimer()
            m_timer.Start()
        End Sub

        Public Sub StopTimer()
            m_timer.Stop()
        End Sub

        Private Sub m_timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
            RaiseEvent TimerTick()
        End Sub

    End Class

End Namespace
