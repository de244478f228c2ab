' Polls a boat-race odds source for one race day, keeps the day's venues and races in shared
' dictionaries, and stores each odds snapshot in History. Start or LoadScheduleAsync first clears
' all state for the chosen date; neither may be called while the loop is running. Each one-second
' tick may start a background schedule refresh, then asks PlanWork which (race, page) pairs are
' due and runs up to eight FetchAsync calls at once. FetchAsync updates the race's deadline, sale
' status and the page's retry state, then raises OddsUpdated. All shared state is read and written
' under _lock, and StopAsync cancels the loop and waits for it.
Imports System.Net.Http
Imports System.Threading
Imports SyraFen.Core.Boatrace
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models

Namespace Monitoring

    ''' <summary>
    ''' Payload of LogMessage; Time comes from the injected clock, not the system clock.
    ''' </summary>
    Public Class MonitorLogEventArgs
        Inherits EventArgs
        Public Property Time As DateTime
        Public Property Level As MonitorLogLevel
        Public Property Message As String
    End Class

    Public Class OddsUpdatedEventArgs
        Inherits EventArgs
        Public Property Race As RaceKey
        Public Property Page As OddsPage
        Public Property Result As BoatraceParsers.OddsPageResult
        ''' <summary>
        ''' Holds only the bet types whose snapshot History.Add accepted, so it can be empty even
        ''' when the fetch succeeded.
        ''' </summary>
        Public Property ChangedBetTypes As List(Of BetType)
    End Class

    '1秒間隔で取得計画を立て直し、取得したオッズを履歴に積んで通知する。
    Public NotInheritable Class OddsMonitor
        Implements IDisposable

        ''' <summary>
        ''' PlanWork lists focus pages first, so the cap trims background races before the focus
        ''' race; anything past the cap waits for a later tick.
        ''' </summary>
        Private Const MaxFetchesPerTick As Integer = 8

        Private ReadOnly _source As IBoatraceSource
        Private ReadOnly _clock As IClock
        Private ReadOnly _lock As New Object
        Private _venues As IReadOnlyList(Of VenueDay) = Array.Empty(Of VenueDay)()
        Private ReadOnly _races As New Dictionary(Of RaceKey, RaceInfo)
        ''' <summary>
        ''' An entry is created on the first fetch attempt, so a missing key means the page has
        ''' never been requested.
        ''' </summary>
        Private ReadOnly _fetchState As New Dictionary(Of (RaceKey, OddsPage), PageFetchState)
        Private _focus As RaceKey?
        ''' <summary>
        ''' MinValue makes the first tick after a reset start a schedule refresh at once.
        ''' </summary>
        Private _scheduleLoadedAt As DateTime = DateTime.MinValue
        Private _scheduleRequested As Boolean
        ''' <summary>
        ''' Starts completed so the first tick can launch a refresh; TickAsync starts a new one only
        ''' after this finishes, so at most one refresh is in flight.
        ''' </summary>
        Private _scheduleTask As Task = Task.CompletedTask
        Private _cts As CancellationTokenSource
        Private _loop As Task
        Private _initialLoadComplete As Boolean

        Public Event ScheduleUpdated As EventHandler
        Public Event OddsUpdated As EventHandler(Of OddsUpdatedEventArgs)
        Public Event LogMessage As EventHandler(Of MonitorLogEventArgs)

        Public Sub New(source As IBoatraceSource, clock As IClock, settings As MonitorSettings)
            _source = source
            _clock = clock
            Me.Settings = settings
        End Sub

        Public Property Settings As MonitorSettings

        Public ReadOnly Property History As OddsHistoryStore = New OddsHistoryStore()
        ''' <summary>
        ''' Set by Reset through its backing field; it is the date passed to every source call.
        ''' </summary>
        Public ReadOnly Property RaceDate As Date

        Public ReadOnly Property IsRunning As Boolean
            Get
                ' Read without _lock; it reflects only whether the loop task has finished.
                Return _loop IsNot Nothing AndAlso Not _loop.IsCompleted
            End Get
        End Property

        Public ReadOnly Property IsInitialLoadComplete As Boolean
            Get
                SyncLock _lock
                    Return _initialLoadComplete
                End SyncLock
            End Get
        End Property

        Public Property FocusRace As RaceKey?
            Get
                SyncLock _lock
                    Return _focus
                End SyncLock
            End Get
            Set(value As RaceKey?)
                SyncLock _lock
                    _focus = value
                End SyncLock
            End Set
        End Property

        Public Function GetVenues() As IReadOnlyList(Of VenueDay)
            SyncLock _lock
                Return _venues
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns copies ordered by deadline, then venue code, so callers cannot change the
        ''' monitored RaceInfo fields.
        ''' </summary>
        Public Function GetRaces() As IReadOnlyList(Of RaceInfo)
            SyncLock _lock
                Return _races.Values.OrderBy(Function(r) r.Deadline).ThenBy(Function(r) r.Key.Jcd) _
                                    .Select(Function(r) CloneRace(r)).ToList()
            End SyncLock
        End Function

        Public Function GetRace(key As RaceKey) As RaceInfo
            SyncLock _lock
                Dim r As RaceInfo = Nothing
                If _races.TryGetValue(key, r) Then Return CloneRace(r)
                Return Nothing
            End SyncLock
        End Function

        Private Shared Function CloneRace(r As RaceInfo) As RaceInfo
            Return New RaceInfo() With {.Key = r.Key, .Deadline = r.Deadline, .Status = r.Status, .StatusText = r.StatusText, .Racers = r.Racers}
        End Function

        ''' <summary>
        ''' Reset also clears History, so restarting drops all odds gathered before. The token is
        ''' captured before Task.Run so the loop keeps it even after StopAsync sets _cts to Nothing.
        ''' </summary>
        Public Sub Start(raceDate As Date)
            If IsRunning Then Throw New InvalidOperationException("監視はすでに動いています。")
            Reset(raceDate)
            _cts = New CancellationTokenSource()
            Dim ct = _cts.Token
            _loop = Task.Run(Function() RunAsync(ct))
        End Sub

        Private Sub Reset(raceDate As Date)
            _RaceDate = raceDate.Date
            SyncLock _lock
                _venues = Array.Empty(Of VenueDay)()
                _races.Clear()
                _fetchState.Clear()
                _scheduleLoadedAt = DateTime.MinValue
                _initialLoadComplete = False
            End SyncLock
            History.Clear()
        End Sub

        Public Sub RequestScheduleRefresh()
            SyncLock _lock
                _scheduleRequested = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Pure planning: it reads state under _lock but marks nothing as started; FetchAsync
        ''' stamps LastAttempt. Pages of the focus race come first, in OddsPageInfo.FocusFetchOrder,
        ''' and background work follows, sorted by time to the deadline.
        ''' </summary>
        Public Function PlanWork(now As DateTime) As IReadOnlyList(Of FetchWork)
            Dim result As New List(Of FetchWork)
            Dim c = Settings
            SyncLock _lock
                Dim focusRace As RaceInfo = Nothing
                Dim watchWindow = TimeSpan.FromMinutes(c.WatchWindowMinutes)

                If _focus IsNot Nothing AndAlso _races.TryGetValue(_focus.Value, focusRace) Then
                    Dim timeToClose = focusRace.Deadline - now
                    For Each page In OddsPageInfo.FocusFetchOrder
                        Dim st = GetState(focusRace.Key, page)
                        ' A focus page never attempted is queued right away, before the final and
                        ' cancelled checks below.
                        If st Is Nothing Then
                            result.Add(New FetchWork() With {.Race = focusRace.Key, .Page = page, .IsFocus = True}) : Continue For
                        End If
                        If st.FinalFetched OrElse focusRace.Status = RaceSaleStatus.Cancelled Then Continue For
                        ' Beyond the watch window the distance-based interval applies. Inside it,
                        ' before the deadline, FocusIntervalSeconds applies. After the deadline
                        ' the interval is at least 30 s: with FocusIntervalSeconds = 10 it becomes
                        ' 30.
                        Dim interval As TimeSpan
                        If timeToClose > watchWindow Then
                            interval = c.IntervalFor(timeToClose)
                        ElseIf timeToClose > TimeSpan.Zero Then
                            interval = TimeSpan.FromSeconds(c.FocusIntervalSeconds)
                        Else
                            interval = TimeSpan.FromSeconds(Math.Max(30, c.FocusIntervalSeconds))
                        End If
                        ' Holds off between the deadline and deadline + FinalFetchDelaySeconds.
                        ' With 60 s and a 15:00 deadline, nothing is fetched from 15:00:00 up to
                        ' 15:01:00. From then on a page is fetched every 30 s until a Final result
                        ' sets FinalFetched.
                        If now >= focusRace.Deadline AndAlso now < focusRace.Deadline.AddSeconds(c.FinalFetchDelaySeconds) Then Continue For
                        If now - st.LastAttempt >= WithBackoff(interval, st) Then
                            result.Add(New FetchWork() With {.Race = focusRace.Key, .Page = page, .IsFocus = True})
                        End If
                    Next
                End If

                Dim others As New List(Of (Work As FetchWork, TimeToClose As TimeSpan))
                For Each r In _races.Values
                    If focusRace IsNot Nothing AndAlso r.Key = focusRace.Key Then Continue For
                    ' Background races must be at a venue enabled in settings, not cancelled, and
                    ' within the watch window. A race already past its deadline has a negative
                    ' time to close, which also passes the window check.
                    If Not c.IsVenueEnabled(r.Key.Jcd) OrElse r.Status = RaceSaleStatus.Cancelled Then Continue For
                    Dim timeToClose = r.Deadline - now
                    If timeToClose > watchWindow Then Continue For
                    For Each page In c.BackgroundPages
                        Dim st = GetState(r.Key, page)
                        If st IsNot Nothing AndAlso st.FinalFetched Then Continue For
                        If timeToClose > TimeSpan.Zero Then
                            If st Is Nothing OrElse now - st.LastAttempt >= WithBackoff(c.IntervalFor(timeToClose), st) Then
                                others.Add((New FetchWork() With {.Race = r.Key, .Page = page}, timeToClose))
                            End If
                            Continue For
                        End If
                        ' After the deadline only pages that were attempted before it are polled,
                        ' so a race first seen late gets no background fetches.
                        If st Is Nothing Then Continue For
                        ' Post-deadline polling runs from deadline + FinalFetchDelaySeconds until
                        ' 30 minutes after the deadline, every 30 s or the backoff if longer.
                        If now < r.Deadline.AddSeconds(c.FinalFetchDelaySeconds) OrElse now > r.Deadline.AddMinutes(30) Then Continue For
                        If now - st.LastAttempt >= WithBackoff(TimeSpan.FromSeconds(30), st) Then
                            others.Add((New FetchWork() With {.Race = r.Key, .Page = page}, timeToClose))
                        End If
                    Next
                Next
                ' Races before their deadline come first, nearest first; post-deadline entries map
                ' to MaxValue and go last.
                result.AddRange(others.OrderBy(Function(b) If(b.TimeToClose < TimeSpan.Zero, TimeSpan.MaxValue, b.TimeToClose)).Select(Function(b) b.Work))
            End SyncLock
            Return result
        End Function

        Private Function GetState(race As RaceKey, page As OddsPage) As PageFetchState
            Dim st As PageFetchState = Nothing
            _fetchState.TryGetValue((race, page), st)
            Return st
        End Function

        ''' <summary>
        ''' Failures stretch the wait to 15 s per failure, capped at 120 s, but never shorten the
        ''' normal interval. With 3 failures and a 10 s interval the wait is 45 s; 10 failures give
        ''' 150 s, capped to 120 s.
        ''' </summary>
        Private Shared Function WithBackoff(interval As TimeSpan, st As PageFetchState) As TimeSpan
            If st.Failures = 0 Then Return interval
            Dim backoff = TimeSpan.FromSeconds(Math.Min(120, 15 * st.Failures))
            Return If(backoff > interval, backoff, interval)
        End Function

        ''' <summary>
        ''' Takes _lock because PlanWork reads Failures under it while fetches run on other threads.
        ''' </summary>
        Private Sub MarkFailure(st As PageFetchState)
            SyncLock _lock
                st.Failures += 1
            End SyncLock
        End Sub

        ''' <summary>Called under _lock; the deadline changes it finds go to deadlineChanges, for the caller to log once the lock is released.</summary>
        Private Sub ApplyPageInfo(race As RaceKey, res As BoatraceParsers.OddsPageResult, deadlineChanges As List(Of String))
            ' A page can carry deadlines for other races at the same venue. Each key is built from
            ' the fetched race's date and venue plus the entry's key, and only races already in
            ' _races are updated.
            For Each kv In res.Deadlines
                Dim targetKey = New RaceKey(race.RaceDate, race.Jcd, kv.Key)
                Dim targetRace As RaceInfo = Nothing
                If _races.TryGetValue(targetKey, targetRace) AndAlso targetRace.Deadline <> kv.Value Then
                    deadlineChanges.Add($"締切変更: {targetKey.DisplayName} {targetRace.Deadline:HH:mm} → {kv.Value:HH:mm}")
                    targetRace.Deadline = kv.Value
                End If
            Next
            Dim r As RaceInfo = Nothing
            If Not _races.TryGetValue(race, r) Then Return
            ' A Final page closes the race. A Live page sets OnSale only if the race is not
            ' already Closed, so a closed race is not reopened.
            If res.State = OddsPageState.Final Then
                r.Status = RaceSaleStatus.Closed
            ElseIf res.State = OddsPageState.Live AndAlso r.Status <> RaceSaleStatus.Closed Then
                r.Status = RaceSaleStatus.OnSale
            End If
        End Sub

        ''' <summary>
        ''' Handlers run synchronously on the calling thread, which is often the loop's pool thread.
        ''' </summary>
        Private Sub Log(level As MonitorLogLevel, message As String)
            RaiseEvent LogMessage(Me, New MonitorLogEventArgs() With {.Time = _clock.Now, .Level = level, .Message = message})
        End Sub

        ''' <summary>
        ''' Mutable per-page retry record; its fields are only touched under _lock.
        ''' </summary>
        Private NotInheritable Class PageFetchState
            Public LastAttempt As DateTime = DateTime.MinValue
            Public FinalFetched As Boolean
            Public Failures As Integer
        End Class

        ''' <summary>
        ''' Loads the schedule once without starting the polling loop; the refresh runs directly
        ''' instead of through _scheduleTask.
        ''' </summary>
        Public Async Function LoadScheduleAsync(raceDate As Date, ct As CancellationToken) As Task
            If IsRunning Then Throw New InvalidOperationException("監視中は使えません。")
            Reset(raceDate)
            Await RefreshScheduleAsync(ct).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Does nothing if Start was never called. Cancellation thrown by the loop or the pending
        ''' refresh is swallowed, so a normal stop does not surface as an error.
        ''' </summary>
        Public Async Function StopAsync() As Task
            If _cts Is Nothing Then Return
            _cts.Cancel()
            Try
                If _loop IsNot Nothing Then Await _loop.ConfigureAwait(False)
                Await _scheduleTask.ConfigureAwait(False)
            Catch ex As OperationCanceledException
            End Try
            _cts.Dispose()
            _cts = Nothing
            _loop = Nothing
        End Function

        ''' <summary>
        ''' Ticks run one after another with a one-second pause after each, so the real period is
        ''' the tick time plus one second.
        ''' </summary>
        Private Async Function RunAsync(ct As CancellationToken) As Task
            Log(MonitorLogLevel.Info, $"{RaceDate:yyyy/MM/dd} のオッズ監視を開始しました。")
                Do
                    Try
                        Await TickAsync(ct).ConfigureAwait(False)
                    Catch ex As OperationCanceledException When ct.IsCancellationRequested
                        Exit Do
                    Catch ex As Exception
                        Log(MonitorLogLevel.Error, $"監視中にエラー: {ex.Message}")
                    End Try

                    Try
                        Await Task.Delay(TimeSpan.FromSeconds(1), ct).ConfigureAwait(False)
                    Catch ex As OperationCanceledException
                        Exit Do
                    End Try
                Loop
            Log(MonitorLogLevel.Info, "オッズ監視を停止しました。")
        End Function

        Private Async Function TickAsync(ct As CancellationToken) As Task
            Dim now = _clock.Now
            SyncLock _lock
                ' A refresh starts when one was requested or the last load is older than
                ' ScheduleRefreshMinutes, with a minimum of 1 minute. It is not awaited here, so
                ' it runs alongside this tick's fetches.
                If (_scheduleRequested OrElse now - _scheduleLoadedAt >= TimeSpan.FromMinutes(Math.Max(1, Settings.ScheduleRefreshMinutes))) AndAlso
                   _scheduleTask.IsCompleted Then
                    _scheduleRequested = False
                    _scheduleTask = RefreshScheduleAsync(ct)
                End If
            End SyncLock

            Dim batch = PlanWork(_clock.Now).Take(MaxFetchesPerTick).ToList()
            If batch.Count = 0 Then Return
            ' FetchAsync handles parse, HTTP and timeout errors itself; anything else faults
            ' WhenAll and is logged by RunAsync.
            Await Task.WhenAll(batch.Select(Function(w) FetchAsync(w.Race, w.Page, ct))).ConfigureAwait(False)
        End Function

        Private Async Function FetchAsync(race As RaceKey, page As OddsPage, ct As CancellationToken) As Task
            Dim st As PageFetchState
            SyncLock _lock
                st = GetState(race, page)
                If st Is Nothing Then
                    st = New PageFetchState()
                    _fetchState((race, page)) = st
                End If
                ' Stamped before the request, so a failed attempt also waits out its interval
                ' before PlanWork offers the page again.
                st.LastAttempt = _clock.Now
            End SyncLock

            Dim result As BoatraceParsers.OddsPageResult
            Try
                result = Await _source.GetOddsAsync(race, page, ct).ConfigureAwait(False)
            Catch ex As BoatraceParseException
                MarkFailure(st)
                Log(MonitorLogLevel.Warning, $"{race.DisplayName} {OddsPageInfo.PathName(page)}: {ex.Message}")
                Return
            Catch ex As HttpRequestException
                MarkFailure(st)
                Log(MonitorLogLevel.Warning, $"{race.DisplayName} {OddsPageInfo.PathName(page)}: {ex.Message}")
                Return
            Catch ex As TimeoutException
                MarkFailure(st)
                Log(MonitorLogLevel.Warning, $"{race.DisplayName} {OddsPageInfo.PathName(page)}: {ex.Message}")
                Return
            End Try

            Dim deadlineChanges As New List(Of String)
            SyncLock _lock
                ' A success clears the backoff; a Final result stops all further planning of this
                ' page.
                st.Failures = 0
                If result.State = OddsPageState.Final Then st.FinalFetched = True
                ApplyPageInfo(race, result, deadlineChanges)
            End SyncLock
            ' Logged outside the lock, so a handler that waits for the UI thread cannot deadlock with it.
            For Each message In deadlineChanges
                Log(MonitorLogLevel.Info, message)
            Next

            Dim changed As New List(Of BetType)
            For Each s In result.Snapshots
                ' History.Add decides whether a snapshot is new, and only those bet types are
                ' reported as changed.
                If History.Add(s) Then changed.Add(s.BetType)
            Next
            RaiseEvent OddsUpdated(Me, New OddsUpdatedEventArgs() With {.Race = race, .Page = page, .Result = result, .ChangedBetTypes = changed})
        End Function

        Private Async Function RefreshScheduleAsync(ct As CancellationToken) As Task
            Dim isFirst As Boolean
            Dim venues As IReadOnlyList(Of VenueDay)
            Try
                venues = Await _source.GetVenuesAsync(RaceDate, ct).ConfigureAwait(False)
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is BoatraceParseException
                Log(MonitorLogLevel.Warning, $"開催場一覧の取得に失敗: {ex.Message}")
                SyncLock _lock
                    ' Backdates the load time so the staleness check in TickAsync fires one minute
                    ' later. With a 10-minute setting and a failure at 12:00, this stores 11:51,
                    ' and the retry comes at 12:01.
                    _scheduleLoadedAt = _clock.Now - TimeSpan.FromMinutes(Math.Max(1, Settings.ScheduleRefreshMinutes)) + TimeSpan.FromMinutes(1)
                End SyncLock
                Return
            End Try

            SyncLock _lock
                ' Having no races yet marks the first load: deadline changes are not logged, and a
                ' venue count is logged at the end.
                isFirst = _races.Count = 0
                _venues = venues
            End SyncLock
            RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)

            ' Skips venues whose known races are all Closed or Cancelled. A venue with no known
            ' races is still loaded.
            Dim eligible As New List(Of VenueDay)
            SyncLock _lock
                For Each v In venues
                    Dim venueRaces = _races.Values.Where(Function(r) r.Key.Jcd = v.Jcd).ToList()
                    Dim allDone = venueRaces.Count > 0 AndAlso
                                  venueRaces.All(Function(r) r.Status = RaceSaleStatus.Closed OrElse r.Status = RaceSaleStatus.Cancelled)
                    If Not allDone Then eligible.Add(v)
                Next
            End SyncLock

            ' Venues load in parallel; each logs its own failure, so one venue failing does not
            ' stop the others.
            Await Task.WhenAll(eligible.Select(Function(v) LoadVenueRacesAsync(v, isFirst, ct))).ConfigureAwait(False)
            SyncLock _lock
                _scheduleLoadedAt = _clock.Now
                ' Set even when some venues failed to load, so it marks a finished attempt rather
                ' than complete data.
                _initialLoadComplete = True
            End SyncLock
            If isFirst Then Log(MonitorLogLevel.Info, $"開催 {venues.Count} 場のレース一覧を読み込みました。")
            RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)
        End Function

        ''' <summary>
        ''' Merges the venue's race list into _races: new races are stored as given, and known ones
        ''' are updated in place so references held elsewhere stay current.
        ''' </summary>
        Private Async Function LoadVenueRacesAsync(v As VenueDay, isFirst As Boolean, ct As CancellationToken) As Task
            Try
                Dim races = Await _source.GetVenueRacesAsync(RaceDate, v.Jcd, ct).ConfigureAwait(False)
                Dim deadlineChanges As New List(Of String)
                SyncLock _lock
                    For Each r In races
                        Dim existing As RaceInfo = Nothing
                        If _races.TryGetValue(r.Key, existing) Then
                            If existing.Deadline <> r.Deadline AndAlso Not isFirst Then
                                deadlineChanges.Add($"締切変更: {r.Key.DisplayName} {existing.Deadline:HH:mm} → {r.Deadline:HH:mm}")
                            End If
                            existing.Deadline = r.Deadline
                            ' Keeps a Closed status set by a Final odds page unless the schedule
                            ' now reports the race as Cancelled.
                            If existing.Status <> RaceSaleStatus.Closed OrElse r.Status = RaceSaleStatus.Cancelled Then existing.Status = r.Status
                            existing.StatusText = r.StatusText
                            ' An empty racer list does not overwrite racers already loaded.
                            If r.Racers.Count > 0 Then existing.Racers = r.Racers
                        Else
                            _races(r.Key) = r
                        End If
                    Next
                End SyncLock
                For Each message In deadlineChanges
                    Log(MonitorLogLevel.Info, message)
                Next
                RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is BoatraceParseException
                Log(MonitorLogLevel.Warning, $"{v.Name}のレース一覧の取得に失敗: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' Only signals cancellation; StopAsync is what waits for the loop and releases the token
        ''' source.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _cts?.Cancel()
        End Sub
    End Class

    ''' <summary>
    ''' One planned fetch; IsFocus is set only for pages of the focus race.
    ''' </summary>
    Public NotInheritable Class FetchWork
        Public Property Race As RaceKey
        Public Property Page As OddsPage
        Public Property IsFocus As Boolean
    End Class
End Namespace
