' Fetches the update manifest over HTTP and wraps it, together with the running version, in an
' UpdateCheckResult; the source URL comes from an environment variable when that is set, otherwise
' from a built-in default.
Imports System.Net.Http
Namespace Updates

    ''' <summary>更新サーバの config.json を取得しアップデート有無を判定する</summary>
    Public NotInheritable Class UpdateChecker

        Public Const DefaultManifestUrl As String = "https://updates.example/boat/config.json"
        Public Const ManifestUrlVariable As String = "SYRAFEN_UPDATE_MANIFEST"

        Private Sub New()
        End Sub

        ''' <summary>取得元 URL。環境変数で上書き可（テスト時）</summary>
        Public Shared ReadOnly Property ManifestUrl As String
            Get
                Dim url = Environment.GetEnvironmentVariable(ManifestUrlVariable)
                ' An unset or whitespace-only variable falls back to the default, and a set value
                ' is trimmed.
                If String.IsNullOrWhiteSpace(url) Then Return DefaultManifestUrl
                Return url.Trim()
            End Get
        End Property

        ''' <summary>
        ''' 現在の Exe バージョンを渡して判定結果を返す。
        ''' </summary>
        Public Shared Async Function CheckAsync(http As HttpClient, currentVersion As Version,
                                                ct As Threading.CancellationToken) As Task(Of UpdateCheckResult)
            ' キャッシュバスト: 中間プロキシ/CDN のキャッシュを避けるためクエリにタイムスタンプを付ける
            Dim baseUrl = ManifestUrl
            ' A URL that already carries a query gets "&t=", otherwise "?t=", so "...json?a=1"
            ' becomes "...json?a=1&t=<ticks>".
            Dim sep = If(baseUrl.Contains("?"c), "&", "?")
            Dim url = $"{baseUrl}{sep}t={DateTime.UtcNow.Ticks}"
            Dim json As String
            Using resp = Await http.GetAsync(url, ct).ConfigureAwait(False)
                ' A non-success status throws here, so no manifest is parsed and no result is
                ' returned.
                resp.EnsureSuccessStatusCode()
                json = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
            End Using
            Dim manifest = UpdateManifest.Parse(json)
            Return New UpdateCheckResult(manifest, currentVersion)
        End Function
    End Class

End Namespace
