' Test clock whose time changes only when Now is set or Advance adds a span; it never reads system
' time.
Namespace Infrastructure
    Public NotInheritable Class ManualClock
        Implements IClock

        Public Property Now As DateTime Implements IClock.Now

        Public Sub New(start As DateTime)
            Now = start
        End Sub

        Public Sub Advance(span As TimeSpan)
            Now = Now + span
        End Sub
    End Class
End Namespace
