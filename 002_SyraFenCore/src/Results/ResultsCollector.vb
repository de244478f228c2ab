Imports System.Threading
Imports SyraFen.Core.Infrastructure

Namespace Results

    ''' <summary>監視している日の結果を裏で集め続ける（既定で 1 分ごと、RequestRefresh ですぐ）。</summary>
    Public NotInheritable Class ResultsCollector

        Private ReadOnly _results As ResultsService
        Private ReadOnly _clock As IClock
        Private _cts As CancellationTokenSource
        Private _loop As Task
        ''' <summary>
        ''' Each RequestRefresh adds one to the count, so several requests made during a refresh
        ''' each trigger one more immediate cycle.
        ''' </summary>
        Private _wake As New SemaphoreSlim(0)

        Public Property Interval As TimeSpan = TimeSpan.FromMinutes(1)

        Public Sub New(results As ResultsService, clock As IClock)
            _results = results
            _clock = clock
        End Sub

        Public ReadOnly Property RaceDate As Date

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _loop IsNot Nothing AndAlso Not _loop.IsCompleted
            End Get
        End Property

        ''' <summary>
        ''' Ignored while the loop is still running, so the day can only change after the loop has
        ''' stopped or ended.
        ''' </summary>
        Public Sub Start(day As Date)
            If IsRunning Then Return
            ' The read-only property is set through its backing field, with the time part dropped.
            _RaceDate = day.Date
            _cts = New CancellationTokenSource()
            Dim ct = _cts.Token
            ' Runs the loop on the thread pool, so Start returns at once.
            _loop = Task.Run(Function() RunAsync(ct))
        End Sub

        Public Sub RequestRefresh()
            _wake.Release()
        End Sub

        Public Async Function StopAsync() As Task
            ' Returns immediately if Start was never called.
            If _loop Is Nothing Then Return
            _cts.Cancel()
            Try
                ' Cancellation is expected and swallowed; any other exception from the loop comes
                ' out of StopAsync.
                Await _loop.ConfigureAwait(False)
            Catch ex As OperationCanceledException
            End Try
            _cts.Dispose()
            _cts = Nothing
            _loop = Nothing
        End Function

        Private Async Function RunAsync(ct As CancellationToken) As Task
            Do
                ' RefreshAsync swallows its own cancellation, so the loop ends through the wait
                ' below or through the Until check.
                Await _results.RefreshAsync(RaceDate, ct).ConfigureAwait(False)
                ' A past day is complete once every detail is in; it is fetched again only on request.
                Dim complete = RaceDate < _clock.Now.Date AndAlso _results.PendingDetails(RaceDate) = 0
                Try
                    ' Waits for Interval or for a RequestRefresh. A complete past day waits only
                    ' for a request or for cancellation.
                    Await _wake.WaitAsync(If(complete, Timeout.InfiniteTimeSpan, Interval), ct).ConfigureAwait(False)
                Catch ex As OperationCanceledException
                    Return
                End Try
            Loop Until ct.IsCancellationRequested
        End Function

    End Class

End Namespace
