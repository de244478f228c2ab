' Fetches pages and racer photos from the boat race site and hands the HTML to BoatraceParsers to
' build venues, race lists, odds, race cards, before-race info and results. Every fetch goes
' through SendAsync, which caps concurrent requests with a semaphore, spaces request starts at
' least MinInterval apart through a shared next-start time, and retries each URL up to three
' times. A 429 or 5xx response also pushes back the next start for every caller. Each response's
' Date header is passed to the ServerClock, and the request and error counters are updated
' atomically so they can be read from any thread.
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports SyraFen.Core.Models
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Monitoring
Imports SyraFen.Core.Racers
Imports SyraFen.Core.Results

Namespace Boatrace
    Public NotInheritable Class BoatraceClient
        Implements IDisposable, IBoatraceSource, IRacerDataSource, IResultsSource

        Private ReadOnly _http As HttpClient
        ''' <summary>
        ''' Caps how many requests are in flight; a slot is held through the spacing delay, the
        ''' request and the body read.
        ''' </summary>
        Private ReadOnly _inflight As SemaphoreSlim
        Private ReadOnly _spacingLock As New Object()
        ' 次に要求を発行してよい時刻(UTC)。ロック下でスロットリングにより前進。
        Private _nextStartUtc As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Incremented with Interlocked and read with Volatile.Read, so the counts stay consistent
        ''' under concurrent calls.
        ''' </summary>
        Private _requestCount As Integer
        Private _errorCount As Integer

        Public Sub New(clock As ServerClock,
                       Optional maxConcurrency As Integer = 2,
                       Optional handler As HttpMessageHandler = Nothing)
            Me.Clock = clock
            ' A maxConcurrency of zero or less is raised to 1, so requests then run one at a time.
            _inflight = New SemaphoreSlim(Math.Max(1, maxConcurrency), Math.Max(1, maxConcurrency))
            If handler Is Nothing Then
                ' Only the default handler gets gzip/deflate decompression; a handler passed in is
                ' used as it is.
                handler = New HttpClientHandler() With {
                    .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
                }
            End If
            ' When this 20-second timeout expires, HttpClient throws TaskCanceledException, which
            ' SendAsync turns into a TimeoutException and retries.
            _http = New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(20)}
            _http.DefaultRequestHeaders.UserAgent.ParseAdd(
                "Mozilla/5.0 (Windows NT 10.0; Win64; x64) SyraFen/0.1")
            _http.DefaultRequestHeaders.Accept.ParseAdd(
                "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8")
            _http.DefaultRequestHeaders.AcceptLanguage.ParseAdd("ja")
        End Sub

        Public ReadOnly Property Clock As ServerClock

        ''' <summary>
        ''' Read under the lock on each reservation, so a change applies from the next request
        ''' onward.
        ''' </summary>
        Public Property MinInterval As TimeSpan = TimeSpan.FromMilliseconds(300)

        Public ReadOnly Property RequestCount As Integer
            Get
                Return Volatile.Read(_requestCount)
            End Get
        End Property

        Public ReadOnly Property ErrorCount As Integer
            Get
                Return Volatile.Read(_errorCount)
            End Get
        End Property

        Public Function GetRacerPhotoAsync(toban As String, ct As Threading.CancellationToken) As Task(Of Byte()) Implements IRacerDataSource.GetRacerPhotoAsync
            Return SendAsync(
                BoatraceUrls.RacerPhoto(toban),
                Function(c, t) c.ReadAsByteArrayAsync(),
                ct)
        End Function

        Public Function GetHtmlAsync(url As String, ct As Threading.CancellationToken) As Task(Of String)
            Return SendAsync(url, Function(c, t) c.ReadAsStringAsync(), ct)
        End Function

        ''' <summary>
        ''' Claims the next start slot and returns how long the caller must wait for it. For
        ''' example, if _nextStartUtc is now+100ms and MinInterval is 300ms, the start is now+100ms,
        ''' the next slot becomes now+400ms, and 100ms is returned. If the slot is already past, the
        ''' wait is zero.
        ''' </summary>
        Private Function ReserveStart() As TimeSpan
            SyncLock _spacingLock
                Dim now = DateTime.UtcNow
                Dim start = If(_nextStartUtc > now, _nextStartUtc, now)
                _nextStartUtc = start + MinInterval
                Return start - now
            End SyncLock
        End Function

        ''' <summary>
        ''' Only ever moves the next start later. If it is already 8s ahead and the backoff is 5s,
        ''' it stays unchanged.
        ''' </summary>
        Private Sub PushBackStarts(backoff As TimeSpan)
            SyncLock _spacingLock
                Dim penalty = DateTime.UtcNow + backoff
                If penalty > _nextStartUtc Then _nextStartUtc = penalty
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _http.Dispose()
            _inflight.Dispose()
        End Sub

        Public Async Function GetVenuesAsync(raceDate As Date, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of VenueDay)) Implements IBoatraceSource.GetVenuesAsync
            Dim html = Await GetHtmlAsync(BoatraceUrls.RaceIndexOfDay(raceDate), ct).ConfigureAwait(False)
            Return BoatraceParsers.ParseVenueList(html, raceDate)
        End Function

        Public Async Function GetVenueRacesAsync(raceDate As Date, jcd As Integer, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of RaceInfo)) Implements IBoatraceSource.GetVenueRacesAsync
            Dim html = Await GetHtmlAsync(BoatraceUrls.VenueRaces(raceDate, jcd), ct).
                ConfigureAwait(False)
            Return BoatraceParsers.ParseVenueRaces(html, raceDate, jcd)
        End Function

        Public Async Function GetOddsAsync(race As RaceKey, page As OddsPage, ct As Threading.CancellationToken) As Task(Of BoatraceParsers.OddsPageResult) Implements IBoatraceSource.GetOddsAsync
            Dim html = Await GetHtmlAsync(BoatraceUrls.Odds(race, page), ct).
                ConfigureAwait(False)
            ' The odds are stamped with the server-adjusted time read after the page arrives.
            Return BoatraceParsers.ParseOddsPage(page, html, race, Clock.Now)
        End Function

        Public Async Function GetRaceCardAsync(race As RaceKey, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of RacerEntry)) Implements IRacerDataSource.GetRaceCardAsync
            Dim html = Await GetHtmlAsync(BoatraceUrls.RaceCard(race), ct).
                ConfigureAwait(False)
            Return BoatraceParsers.ParseRaceCard(html)
        End Function

        ''' <summary>
        ''' Returns the raw HTML along with the parsed info, so callers can keep or inspect the
        ''' page.
        ''' </summary>
        Public Async Function GetBeforeInfoAsync(race As RaceKey, ct As Threading.CancellationToken) As Task(Of (info As BeforeInfo, html As String))
            Dim html = Await GetHtmlAsync(BoatraceUrls.BeforeInfo(race), ct).
                ConfigureAwait(False)
            Return (BoatraceParsers.ParseBeforeInfo(html, race), html)
        End Function

        Public Async Function GetPayoutListAsync(raceDate As Date, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of RaceResult)) Implements IResultsSource.GetPayoutListAsync
            Dim html = Await GetHtmlAsync(BoatraceUrls.PayoutList(raceDate), ct).
                ConfigureAwait(False)
            Return BoatraceParsers.ParsePayoutList(html, raceDate)
        End Function

        Public Async Function GetRaceResultAsync(race As RaceKey, ct As Threading.CancellationToken) As Task(Of RaceResult) Implements IResultsSource.GetRaceResultAsync
            Dim html = Await GetHtmlAsync(BoatraceUrls.RaceResultPage(race), ct).
                ConfigureAwait(False)
            Return BoatraceParsers.ParseRaceResult(html, race)
        End Function

        Private Async Function SendAsync(Of T)(url As String, read As Func(Of HttpContent, Threading.CancellationToken, Task(Of T)), ct As Threading.CancellationToken) As Task(Of T)
            Const maxAttempts = 3
            Dim lastError As Exception = Nothing
            For attempt = 1 To maxAttempts
                ' The default backoff between attempts is 1s after the first failure and 2s after
                ' the second.
                Dim backoff = TimeSpan.FromSeconds(attempt)
                ' If ct is cancelled here, the exception escapes before the Try, so no slot is
                ' released that was never taken.
                Await _inflight.WaitAsync(ct).ConfigureAwait(False)
                Try
                    Dim wait = ReserveStart()
                    If wait > TimeSpan.Zero Then Await Task.Delay(wait, ct).ConfigureAwait(False)

                    Interlocked.Increment(_requestCount)
                    Dim sentUtc = DateTime.UtcNow
                    ' ResponseHeadersRead lets the status and Date be checked before the body is
                    ' read; the body is read inside the Using, before the response is disposed.
                    Using response = Await _http.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, ct).
                        ConfigureAwait(False)
                        ' Send and receive times bracket the round trip, so the clock can estimate
                        ' its offset from the server's Date header.
                        Clock.Observe(response.Headers.Date, sentUtc, DateTime.UtcNow)
                        If response.StatusCode = CType(429, HttpStatusCode) OrElse
                           CInt(response.StatusCode) >= 500 Then
                            ' A throttled or failing server gets a longer wait, 5s then 10s, and
                            ' every other caller's start is delayed as well.
                            backoff = TimeSpan.FromSeconds(5 * attempt)
                            PushBackStarts(backoff)
                            Throw New HttpRequestException($"HTTP {CInt(response.StatusCode)}")
                        End If
                        ' Any other non-success status, such as 404, also throws
                        ' HttpRequestException and is retried like a network error.
                        response.EnsureSuccessStatusCode()
                        Return Await read(response.Content, ct).ConfigureAwait(False)
                    End Using
                Catch ex As HttpRequestException
                    lastError = ex
                Catch ex As TaskCanceledException When Not ct.IsCancellationRequested
                    lastError = New TimeoutException($"タイムアウト: {url}", ex)
                Finally
                    _inflight.Release()
                End Try
                ' Counts failed attempts, not failed calls, so a URL that fails all three attempts
                ' adds 3.
                Interlocked.Increment(_errorCount)
                ' There is no delay after the final attempt; the loop falls through to the
                ' exception below.
                If attempt < maxAttempts Then Await Task.Delay(backoff, ct).ConfigureAwait(False)
            Next
            ' The last attempt's error is kept as the inner exception, and its message is added to
            ' the text.
            Throw New HttpRequestException($"取得に失敗しました: {url}（{lastError?.Message}）", lastError)
        End Function
    End Class
End Namespace
