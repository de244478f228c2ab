Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports SyraFen.Core.Models

Namespace Results

    ''' <summary>
    ''' 日ごとのレース結果。払戻し一覧を取り、まだ詳細のないレースの結果ページを 1 件ずつ取る。
    ''' 結果は日ごとに folder へ保存し、過去の日はそこから読む。失敗は LoadFailed で知らせ、例外は投げない。
    ''' </summary>
    Public NotInheritable Class ResultsService

        ''' <summary>
        ''' The converter writes enums as their names in the saved JSON files.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As JsonSerializerOptions = CreateJsonOptions()

        Private Shared Function CreateJsonOptions() As JsonSerializerOptions
            Dim options As New JsonSerializerOptions()
            options.Converters.Add(New JsonStringEnumConverter())
            Return options
        End Function

        Private ReadOnly _source As IResultsSource
        Private ReadOnly _folder As String
        Private ReadOnly _lock As New Object()
        ''' <summary>
        ''' Results per day, keyed by (Jcd, RaceNo). A day's dictionary is created on first access
        ''' by DayResults, which reads it from the saved file.
        ''' </summary>
        Private ReadOnly _byDay As New Dictionary(Of Date, Dictionary(Of (Integer, Integer), RaceResult))
        ''' <summary>
        ''' The local time of the last payout-list merge for each day. Loading from a file does not
        ''' set it.
        ''' </summary>
        Private ReadOnly _refreshedAt As New Dictionary(Of Date, Date)
        ''' <summary>
        ''' A counter rather than a flag, so overlapping refreshes keep IsRefreshing true until the
        ''' last one finishes.
        ''' </summary>
        Private _refreshing As Integer

        Public Event Updated As EventHandler
        Public Event LoadFailed As EventHandler(Of String)

        Public Sub New(source As IResultsSource, folder As String)
            _source = source
            _folder = folder
        End Sub

        Public ReadOnly Property IsRefreshing As Boolean
            Get
                Return Volatile.Read(_refreshing) > 0
            End Get
        End Property

        ''' <summary>その日の結果（場・レース順）。無ければ空。</summary>
        Public Function GetResults(day As Date) As IReadOnlyList(Of RaceResult)
            SyncLock _lock
                ' On the first access to a day, DayResults may read its file while this lock is
                ' held.
                Return DayResults(day.Date).Values.OrderBy(Function(r) r.Jcd).ThenBy(Function(r) r.RaceNo).ToList()
            End SyncLock
        End Function

        ''' <summary>詳細（結果ページ）をまだ取っていないレースの数。</summary>
        Public Function PendingDetails(day As Date) As Integer
            SyncLock _lock
                Return DayResults(day.Date).Values.Where(Function(r) Not r.IsDetailed).Count()
            End SyncLock
        End Function

        Public Function LastRefreshedAt(day As Date) As Date?
            SyncLock _lock
                Dim t As Date
                ' Nothing when the day has not been refreshed by this instance.
                If _refreshedAt.TryGetValue(day.Date, t) Then Return t
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>払戻し一覧を取り直し、詳細のないレースの結果ページを取る。</summary>
        Public Async Function RefreshAsync(day As Date, ct As CancellationToken) As Task
            day = day.Date
            ' Incremented before the Try and decremented in Finally, so every exit path restores
            ' the counter, including cancellation.
            Interlocked.Increment(_refreshing)
            Try
                Dim list As IReadOnlyList(Of RaceResult)
                Try
                    ' If the payout list fails, LoadFailed is raised and the method returns before
                    ' changing stored results or saving.
                    list = Await _source.GetPayoutListAsync(day, ct).ConfigureAwait(False)
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                    RaiseEvent LoadFailed(Me, $"{day:M/d} のレース結果を取得できませんでした: {ex.Message}")
                    Return
                End Try
                SyncLock _lock
                    Dim known = DayResults(day)
                    For Each r In list
                        ' A detailed result already holds everything the payout list has.
                        If Not known.ContainsKey((r.Jcd, r.RaceNo)) Then known((r.Jcd, r.RaceNo)) = r
                    Next
                    ' Uses the local clock directly, not an IClock.
                    _refreshedAt(day) = DateTime.Now
                End SyncLock
                ' Raised after the lock is released, on the refreshing thread.
                RaiseEvent Updated(Me, EventArgs.Empty)

                ' Iterates a snapshot, since the loop body replaces entries in the same
                ' dictionary.
                For Each summary In GetResults(day).Where(Function(r) Not r.IsDetailed).ToList()
                    Dim detail As RaceResult
                    Try
                        detail = Await _source.GetRaceResultAsync(summary.Race, ct).ConfigureAwait(False)
                    Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                        RaiseEvent LoadFailed(Me, $"{summary.Race.DisplayName} の結果を取得できませんでした: {ex.Message}")
                        ' A race that fails stays undetailed and is tried again on the next
                        ' refresh.
                        Continue For
                    End Try
                    If detail Is Nothing Then Continue For
                    SyncLock _lock
                        ' Keyed by the detail's own Jcd and RaceNo; this overwrites the summary
                        ' entry.
                        DayResults(day)((detail.Jcd, detail.RaceNo)) = detail
                    End SyncLock
                    RaiseEvent Updated(Me, EventArgs.Empty)
                Next
                ' Saves once, after all detail fetches. Cancellation jumps to the outer Catch, so
                ' it skips the save.
                Save(day)
            Catch ex As OperationCanceledException
            Finally
                Interlocked.Decrement(_refreshing)
            End Try
        End Function

        Private Function FilePath(day As Date) As String
            ' One file per day, named by the day in yyyyMMdd form.
            Return Path.Combine(_folder, $"Results_{day:yyyyMMdd}.json")
        End Function

        ' 呼び出し側がロックを持つ。まだ読んでいない日は保存ファイルから読む。
        Private Function DayResults(d As Date) As Dictionary(Of (Integer, Integer), RaceResult)
            Dim results As Dictionary(Of (Integer, Integer), RaceResult) = Nothing
            ' The dictionary is cached even if loading failed, so a bad file is reported once and
            ' that day starts empty until the next Save overwrites the file.
            If _byDay.TryGetValue(d, results) Then Return results
            results = New Dictionary(Of (Integer, Integer), RaceResult)
            Try
                If File.Exists(FilePath(d)) Then
                    For Each r In JsonSerializer.Deserialize(Of List(Of RaceResult))(File.ReadAllText(FilePath(d)), JsonOptions)
                        results((r.Jcd, r.RaceNo)) = r
                    Next
                End If
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is JsonException
                RaiseEvent LoadFailed(Me, $"{d:M/d} の保存済みの結果を読めませんでした: {ex.Message}")
            End Try
            _byDay(d) = results
            Return results
        End Function

        Private Sub Save(day As Date)
            Try
                Directory.CreateDirectory(_folder)
                ' GetResults takes the lock, so the file holds a sorted snapshot while the write
                ' itself runs outside the lock.
                File.WriteAllText(FilePath(day), JsonSerializer.Serialize(GetResults(day), JsonOptions))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ' Save failures are also reported through LoadFailed.
                RaiseEvent LoadFailed(Me, $"{day:M/d} の結果を保存できませんでした: {ex.Message}")
            End Try
        End Sub

    End Class

End Namespace
