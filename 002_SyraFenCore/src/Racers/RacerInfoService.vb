' Caches race cards and racer photos in memory behind one lock and fills them in the background on
' demand. Request starts a card load and photo loads, and a card load that returns entries also
' starts a photo load for every entry. Each load runs under a string key, so only one load per key
' runs at a time, and a failed key is refused for RetryAfter. Photos come from a disk file written
' within the last 30 days or else from the source, which also refreshes that file. Each successful
' store raises Updated, and a card exception raises LoadFailed.
Imports System.IO
Imports SyraFen.Core.Models

Namespace Racers

    ''' <summary>
    ''' 選手情報（出走表・写真）の取得と保持。
    ''' 全消費者（出走表ボード／マルチ表示／3連単）が読む単一の口。
    ''' 出走表が取れたときは、その全艇の選手写真も続けて揃える。
    ''' </summary>
    Public NotInheritable Class RacerInfoService

        Private ReadOnly _source As IRacerDataSource
        Private ReadOnly _photoDir As String
        Private ReadOnly _lock As New Object()
        ''' <summary>
        ''' Only non-empty lists are stored here, so Nothing from GetRaceCard always means "not
        ''' loaded yet".
        ''' </summary>
        Private ReadOnly _cards As New Dictionary(Of RaceKey, IReadOnlyList(Of RacerEntry))
        Private ReadOnly _photos As New Dictionary(Of String, Byte())
        ''' <summary>
        ''' Keys are "card:" plus the race text or "photo:" plus the toban, so card and photo loads
        ''' share this set without colliding.
        ''' </summary>
        Private ReadOnly _loading As New HashSet(Of String)
        ' 直近の取得失敗（レース／登番）の時刻。一定時間リトライしない（万一ループしても無駄にならないよう）
        Private ReadOnly _failedAt As New Dictionary(Of String, DateTime)

        ' 写真はほぼ変わらないのでディスクに長期キャッシュし、毎回は取りに行かない。
        ' 鮮度はファイルの最終更新時刻から判定する。
        ' ファイル名 = 登番 & ".jpg"。
        Private Shared ReadOnly PhotoMaxAge As TimeSpan = TimeSpan.FromDays(30)

        ''' <summary>どこからでも更新を受け取りたい共通通知（買い目入力モーダルの再描画など）。</summary>
        Public Event Updated As EventHandler

        ''' <summary>取得失敗を知らせる（メインログ用）。引数は利用者向けの説明文。</summary>
        Public Event LoadFailed As EventHandler(Of String)

        ' 取得失敗のときの再取得の目安（万一ループしても、短時間にサイトを連打しない）
        Private Shared ReadOnly RetryAfter As TimeSpan = TimeSpan.FromMinutes(10)

        Public Sub New(source As IRacerDataSource, photoDirectory As String)
            _source = source
            _photoDir = photoDirectory
        End Sub

        ''' <summary>レースの出走表。未取得なら Nothing（呼び出し側で表示を要求してから読む）。</summary>
        Public Function GetRaceCard(race As RaceKey) As IReadOnlyList(Of RacerEntry)
            SyncLock _lock
                Dim card As IReadOnlyList(Of RacerEntry) = Nothing
                _cards.TryGetValue(race, card)
                Return card
            End SyncLock
        End Function

        ''' <summary>選手写真（JPEGバイト列）。未取得なら Nothing。</summary>
        Public Function GetPhoto(toban As String) As Byte()
            If String.IsNullOrEmpty(toban) Then Return Nothing
            SyncLock _lock
                Dim data As Byte() = Nothing
                _photos.TryGetValue(toban, data)
                Return data
            End SyncLock
        End Function

        ''' <summary>
        ''' 表示に必要な情報の取得を要求する（未取得ならバックグラウンドで取得し、揃ったら Updated で通知）。
        ''' 出走表が取れれば写真もまとめて揃える。
        ''' </summary>
        Public Sub Request(race As RaceKey, tobans As IEnumerable(Of String))
            ' Neither load is awaited, so Request returns at once and results arrive only through
            ' Updated.
            LoadRaceCardAsync(race)
            ' Empty tobans and duplicates are dropped before any photo load starts.
            For Each t In tobans.Where(Function(x) Not String.IsNullOrEmpty(x)).Distinct()
                LoadPhotoAsync(t)
            Next
        End Sub

        ' 読み込み重複防止キーの始動。失敗直後はリトライまで待つ（万一ループしても無駄にならない）
        Private Function TryBeginLoad(key As String) As Boolean
            SyncLock _lock
                ' The in-flight check, the retry check and the Add all happen under one lock, so
                ' two concurrent callers cannot both start the same key.
                If _loading.Contains(key) Then Return False
                Dim failedAt As DateTime
                ' For example, a key that failed at 12:00 is refused at 12:05 (5 minutes is less
                ' than 10) and allowed again from 12:10.
                If _failedAt.TryGetValue(key, failedAt) AndAlso Date.Now - failedAt < RetryAfter Then
                    Return False
                End If
                _loading.Add(key)
                Return True
            End SyncLock
        End Function

        ' 読み込み終了。失敗なら失敗時刻を記録（成功ならお役御免）
        Private Sub EndLoad(key As String, failed As Boolean)
            SyncLock _lock
                _loading.Remove(key)
                If failed Then
                    ' Each new failure overwrites the earlier time, restarting the wait.
                    _failedAt(key) = Date.Now
                Else
                    _failedAt.Remove(key)
                End If
            End SyncLock
        End Sub

        Private Async Function LoadRaceCardAsync(race As RaceKey) As Task
            ' An already cached card is never refetched, and this check runs before any load key
            ' is claimed.
            If GetRaceCard(race) IsNot Nothing Then Return
            Dim loadKey = "card:" & race.ToString()
            If Not TryBeginLoad(loadKey) Then Return
            ' This starts as True so that every exit except storing a non-empty card, including
            ' zero items or an exception, is recorded as a failure in Finally.
            Dim failed As Boolean = True
            Try
                Dim items = Await _source.GetRaceCardAsync(race, Threading.CancellationToken.None).ConfigureAwait(False)
                If items.Count > 0 Then
                    SyncLock _lock
                        _cards(race) = items
                    End SyncLock
                    failed = False   ' 成功
                    ' After ConfigureAwait(False), Updated handlers may run on a thread-pool
                    ' thread rather than the caller's thread.
                    RaiseEvent Updated(Me, EventArgs.Empty)
                    ' 出走表と一緒に選手写真も揃える（ディスクキャッシュになければ取得）
                    For Each entry In items
                        ' These photo loads are fire-and-forget, each guarded by its own photo
                        ' key.
                        LoadPhotoAsync(entry.Toban)
                    Next
                End If
            Catch ex As Exception
                RaiseEvent LoadFailed(Me, $"{race.DisplayName} の出走表を取得できませんでした: {ex.Message}")
            Finally
                ' 0件や例外なら失敗として記録し、しばらく再取得しない
                EndLoad(loadKey, failed)
            End Try
        End Function

        Private Async Function LoadPhotoAsync(toban As String) As Task
            If String.IsNullOrEmpty(toban) Then Return
            If GetPhoto(toban) IsNot Nothing Then Return
            Dim loadKey = "photo:" & toban
            If Not TryBeginLoad(loadKey) Then Return
            Dim failed As Boolean = True
            Try
                Dim diskPath = IO.Path.Combine(_photoDir, toban & ".jpg")
                Dim data As Byte() = Nothing

                ' ディスクキャッシュがまだ新鮮なら使う
                If IO.File.Exists(diskPath) AndAlso Date.Now - IO.File.GetLastWriteTime(diskPath) < PhotoMaxAge Then
                    data = Await Task.Run(Function() IO.File.ReadAllBytes(diskPath)).ConfigureAwait(False)
                Else
                    ' なければ（または鮮度切れなら）サイトから取る
                    data = Await _source.GetRacerPhotoAsync(toban, Threading.CancellationToken.None).ConfigureAwait(False)
                    ' 鮮度切れのディスク写真は、取れた通信写真で上書き（無ければ残す＝0バイト誤書込みしない）
                    If data IsNot Nothing AndAlso data.Length > 0 Then
                        Try
                            IO.Directory.CreateDirectory(_photoDir)
                            ' Only IO and access errors are ignored here; any other exception
                            ' reaches the outer Catch and marks the load failed even though data
                            ' was fetched.
                            Await Task.Run(Sub() IO.File.WriteAllBytes(diskPath, data)).ConfigureAwait(False)
                        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                            ' ディスクへの保存失敗は致命的でない（表示はできている）ので続行
                        End Try
                    End If
                End If

                If data IsNot Nothing AndAlso data.Length > 0 Then
                    SyncLock _lock
                        _photos(toban) = data
                    End SyncLock
                    failed = False   ' 成功
                    RaiseEvent Updated(Me, EventArgs.Empty)
                End If
            Catch
                ' 写真は失敗しても致命的でない（フォールバック絵を出し続ける）
            Finally
                ' 取れなければ失敗として記録し、しばらく再取得しない
                EndLoad(loadKey, failed)
            End Try
        End Function

    End Class

End Namespace
