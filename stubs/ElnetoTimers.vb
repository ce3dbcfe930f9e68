' Stand-in for ElnetoTimers, the suite's timer library: COutlookTimer is a real one-shot-capable
' timer on the UI thread (a WinForms timer), raising TimerTick every Interval milliseconds until
' it is stopped.
Namespace ElnetoTimers

    Public Class COutlookTimer
        Private WithEvents m_timer As New Timer

        Public Event TimerTick()

        Public Property CallerSection As String
        Public Property CallerFriendlyName As String

        ''' <summary>Milliseconds between ticks.</summary>
        Public Property Interval As Integer
            Get
                Return m_timer.Interval
            End Get
            Set(ByVal value As Integer)
                m_timer.Interval = value
            End Set
        End Property

        Public Sub StartTimer()
            m_timer.Stop()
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
