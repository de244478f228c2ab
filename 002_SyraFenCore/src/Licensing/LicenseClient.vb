' Queries a license server and turns its reply, together with the last saved result, into an
' allow-or-deny decision. CheckAsync normalizes the key, posts a JSON body and hands the reply
' text to Parse, which replaces null strings with empty ones. Decide then records an online answer
' into the caller's LicenseSettings, or falls back to that saved record within a grace window when
' the reply is missing or an error. The offline fallback therefore works only from fields that an
' earlier online Decide wrote into saved.
Imports System.Net.Http
Imports System.Text.Json

Namespace Licensing
    ''' <summary>ライセンスチェック通信と判定ロジック（WinForms非依存・テスト対象）。</summary>
    Public Module LicenseClient
        Public Const DefaultUrl As String = "https://licensing.example/boat/api/license.php"
        Public Const SubscribeUrl As String = "https://licensing.example/boat/subscribe.html"

        ''' <summary>
        ''' Maximum time since the last online check for which the offline fallback still allows
        ''' startup; it is compared against fractional TotalDays, so 7.0 passes and 7.01 does not.
        ''' </summary>
        Public Const OfflineGraceDays As Integer = 7
        Public Const LicenseUrlVariable As String = "SYRAFEN_LICENSE_URL"

        ''' <summary>確認先 URL。環境変数で上書き可（テスト時）</summary>
        Public ReadOnly Property LicenseUrl As String
            Get
                ' A blank variable counts as unset. CheckAsync defaults to DefaultUrl, not this
                ' property, so the override applies only when a caller passes LicenseUrl as url.
                Dim url = Environment.GetEnvironmentVariable(LicenseUrlVariable)
                If String.IsNullOrWhiteSpace(url) Then Return DefaultUrl
                Return url.Trim()
            End Get
        End Property

        Private ReadOnly JsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True
        }

        Public Function Parse(json As String) As LicenseResponse
            ' A leading U+FEFF byte-order mark is stripped first, and a literal null body becomes
            ' an error response.
            Dim r As LicenseResponse = JsonSerializer.Deserialize(Of LicenseResponse)(json.TrimStart(ChrW(&HFEFF)), JsonOptions)

            If r Is Nothing Then
                Return New LicenseResponse With {.Status = "error"}
            Else
                ' Null strings become empty so Decide can compare with = and <> safely; a status
                ' missing from the JSON ends up as "", which Decide treats like "error".
                r.Status = If(r.Status, "")
                r.Kind = If(r.Kind, "")
                r.ExpiresUntil = If(r.ExpiresUntil, "")
                r.Today = If(r.Today, "")
                r.Message = If(r.Message, "")
                Return r
            End If
        End Function

        ' 全角英数記号を半角に、全角空白を半角空白にして大文字化する。
        Public Function NormalizeKey(key As String) As String
            If String.IsNullOrWhiteSpace(key) Then
                Return ""
            Else
                Dim sb As New System.Text.StringBuilder(key.Length)

                For Each c In key
                    ' Fullwidth U+FF01 to U+FF5E map onto ASCII U+0021 to U+007E by subtracting
                    ' 0xFEE0, e.g. fullwidth 'Ａ' (0xFF21) becomes 'A' (0x0041).
                    If c >= ChrW(&HFF01) AndAlso c <= ChrW(&HFF5E) Then
                        sb.Append(ChrW(AscW(c) - &HFEE0))
                    ElseIf c = ChrW(&H3000) Then
                        sb.Append(" "c)
                    Else

                        sb.Append(c)
                    End If
                Next
                Return sb.ToString().Trim().ToUpperInvariant()
            End If
        End Function

        Public Function Decide(response As LicenseResponse,
                               saved As LicenseSettings,
                               nowJst As Date) As LicenseDecision
            If response Is Nothing OrElse response.Status = "error" OrElse response.Status = "" Then
                ' 通信できない場合は前回の確認結果で猶予期間内のみ起動を許可する。
                Dim expOk As Date? = ParseDate(saved.LastExpires)
                ' Every condition must hold: the last stored status was ok, the stored expiry
                ' parses, today is on or before that expiry day, the clock is not earlier than the
                ' last check, and the grace window has not passed. E.g. a check 6.5 days ago with
                ' expiry tomorrow allows, but 7.2 days ago refuses.
                If saved.LastStatus = "ok" AndAlso expOk.HasValue _
                   AndAlso nowJst.Date <= expOk.Value AndAlso nowJst >= saved.LastCheckedAt _
                   AndAlso (nowJst - saved.LastCheckedAt).TotalDays <= OfflineGraceDays Then
                    Return New LicenseDecision With {
                        .Allowed = True,
                        .IsTrial = (saved.LastKind = "trial"),
                        .Expires = expOk,
                        .FromCache = True,
                        .Status = "offline",
                        .Message = "ライセンスのサーバーと通信できなかったため、前回の確認結果で起動しました。"}
                End If
                ' Status stays the server's "error" or "" when a response exists and is "offline"
                ' only when response is Nothing.
                Return New LicenseDecision With {
                    .Allowed = False,
                    .Status = If(response?.Status, "offline"),
                    .Message = If(response IsNot Nothing AndAlso response.Message <> "",
                              response.Message, "ライセンスのサーバーと通信できませんでした。インターネットにつながっているか確かめて、もう一度お試しください。")}
            End If

            ' Every online answer overwrites the saved record, so a denial also replaces an
            ' earlier ok and blocks later offline starts.
            Dim exp As Date? = ParseDate(response.ExpiresUntil)
            ' 前回の確認結果を保存する。
            saved.LastStatus = response.Status
            saved.LastKind = response.Kind
            saved.LastExpires = If(exp.HasValue, exp.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")
            saved.LastCheckedAt = nowJst
            ' Only status "ok" allows. An ok reply keeps its message even when empty, while a
            ' non-ok reply without one gets a generic message.
            Return New LicenseDecision With {
                .Allowed = (response.Status = "ok"),
                .IsTrial = (response.Kind = "trial"),
                .Expires = exp,
                .Status = response.Status,
                .Message = If(response.Message <> "" OrElse response.Status = "ok",
                          response.Message, "ライセンスを確認できませんでした。")}
        End Function

        Private Function ParseDate(s As String) As Date?
            Dim d As Date
            If Date.TryParseExact(s, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture,
                                  Globalization.DateTimeStyles.None, d) Then
                Return d
            Else
                Return Nothing
            End If
        End Function

        Public Async Function CheckAsync(http As HttpClient, hardwareId As String,
                                         key As String, clientVersion As String,
                                         ct As Threading.CancellationToken,
                                         Optional url As String = DefaultUrl) As Task(Of LicenseResponse)

            Dim body = JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                {"hardwareId", hardwareId},
                {"licenseKey", NormalizeKey(key)},
                {"clientVersion", clientVersion}
            })

            ' Content-Type: application/json、本文は上記JSONとする。
            Using content As New StringContent(body, System.Text.Encoding.UTF8, "application/json")
                Using resp = Await http.PostAsync(url, content, ct).ConfigureAwait(False)

                    ' Non-success HTTP status, network failure and cancellation surface as
                    ' exceptions, not as an error response.
                    resp.EnsureSuccessStatusCode()
                    Dim json = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
                    Return Parse(json)
                End Using
            End Using
        End Function
    End Module
End Namespace
