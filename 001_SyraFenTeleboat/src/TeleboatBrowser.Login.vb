' Logs in to the betting site in a single attempt, then hands the opened vote-screen popup to
' FinishLoginAsync. TryLoginOnceAsync makes sure there is a login page and closes every other
' page. It waits for reCAPTCHA through WaitForRecaptchaAsync, fills the three credential fields
' and clicks the login button. After the click it waits for the popup to reach a URL that matches
' the vote-screen pattern. CaptureLoginFailureAsync clears the same fields before saving the page
' state.
Option Strict On
Option Explicit On

Imports Microsoft.Playwright
Imports SyraFen.Core

Partial Public NotInheritable Class TeleboatBrowser
    ' 1 回のログイン試行。認証が通って次の画面へ進んだら True、それ以外なら False。
    ' 投票画面が時間内に開かなかったときは null を返す。
    Private Async Function TryLoginOnceAsync(cred As TeleboatCredentials, waitSeconds As Integer, reload As Boolean) As Task(Of Boolean?)
        ' Later steps all use _loginPage, so a closed page is replaced with a new one in the same
        ' context.
        If _loginPage.IsClosed Then
            _loginPage = Await _context.NewPageAsync()
        End If
        ' When no reload is asked for and the page is already on the login URL, any half-filled
        ' form stays as it is.
        If reload OrElse Not _loginPage.Url.StartsWith(LoginUrl, StringComparison.OrdinalIgnoreCase) Then
            Await _loginPage.GotoAsync(LoginUrl, New PageGotoOptions With {.WaitUntil = WaitUntilState.DOMContentLoaded})
        End If
        ' ToList takes a snapshot because closing pages changes the Pages collection. A page that
        ' fails to close is skipped.
        For Each p In _context.Pages.Where(Function(pg) pg IsNot _loginPage).ToList()
            Try
                Await p.CloseAsync()
            Catch ex As PlaywrightException
            End Try
        Next

        Await WaitForRecaptchaAsync()
        Await FillVerifiedAsync(_loginPage.Locator("#memberNo"), cred.MemberNo)
        Await FillVerifiedAsync(_loginPage.Locator("#pin"), cred.Pin)
        Await FillVerifiedAsync(_loginPage.Locator("#authPassword"), cred.AuthPassword)

        Log("ログインボタンを押します。", False)
        Dim sw = Stopwatch.StartNew()
        ' The wait starts before the click, so a popup that the click opens right away is not
        ' missed.
        Dim popupTask = _context.WaitForPageAsync(New BrowserContextWaitForPageOptions With {
            .Timeout = waitSeconds * 1000
        })
        Await _loginPage.Locator("#loginButton").ClickAsync()
        Dim popup As IPage = Nothing
        Try
            popup = Await popupTask
            ' The time already used is taken from the same budget, with a floor of one second. For
            ' example, with 30 seconds and the popup appearing after 29.5 seconds, 500 ms is
            ' raised to 1000 ms.
            Dim remaining = Math.Max(1000, waitSeconds * 1000 - CInt(sw.ElapsedMilliseconds))
            Await popup.WaitForURLAsync(Function(url) _voteScreenUrlRegex.IsMatch(url), New PageWaitForURLOptions With {
                .Timeout = remaining,
                .WaitUntil = WaitUntilState.DOMContentLoaded
            })
        Catch timeoutEx As TimeoutException
            ' Only timeouts mean "vote screen not opened"; other Playwright errors propagate to
            ' the caller. A popup that already shows the vote screen counts as opened: the wait
            ' misses a navigation that lands while it is being set up.
            If popup Is Nothing OrElse Not _voteScreenUrlRegex.IsMatch(popup.Url) Then Return Nothing
        End Try
        If sw.Elapsed.TotalSeconds >= 8 Then
            Log($"投票画面が開くまで {sw.Elapsed.TotalSeconds:0} 秒かかりました。", False)
        End If

        ' Whether the result is True or False is left to FinishLoginAsync.
        Return Await FinishLoginAsync(popup)
    End Function

    ' reCAPTCHA が有効なら、anchor iframe が現れて読み込まれるまで（最大 15 秒）待ち、
    ' さらに少し待ってから入力欄に触れる。
    Private Async Function WaitForRecaptchaAsync() As Task
        Dim recaptchaEnabled As Boolean
        Try
            ' The result is False only when the page flag is exactly false. A missing BOAT object,
            ' or a failed evaluation, is treated as enabled.
            recaptchaEnabled = Await _loginPage.EvaluateAsync(Of Boolean)("() => !(window.BOAT && BOAT.attribute && BOAT.attribute.isRecaptchaEnable === false)")
        Catch ex As PlaywrightException
            recaptchaEnabled = True
        End Try
        If Not recaptchaEnabled Then Return
        Dim recaptchaSw = Stopwatch.StartNew()
        Dim anchor As IFrame = Nothing
        Do
            ' Polls every 100 ms, for up to 15 seconds in total.
            anchor = _loginPage.Frames.FirstOrDefault(Function(f) f.Url.Contains("/recaptcha/") AndAlso f.Url.Contains("/anchor"))
            If anchor IsNot Nothing Then Exit Do
            If recaptchaSw.Elapsed.TotalSeconds >= 15 Then Exit Do
            Await Task.Delay(100)
        Loop
        If anchor Is Nothing Then
            Log("ログイン画面の reCAPTCHA の読み込みを確かめられませんでした。このままログインボタンを押します。", False)
            Return
        End If
        Try
            ' The load wait uses what is left of the same 15 seconds, with a minimum of one
            ' second.
            Await anchor.WaitForLoadStateAsync(LoadState.Load, New FrameWaitForLoadStateOptions With {
                .Timeout = Math.Max(1000L, 15000L - recaptchaSw.ElapsedMilliseconds)
            })
        Catch ex As Exception When TypeOf ex Is TimeoutException OrElse TypeOf ex Is PlaywrightException
            Log("ログイン画面の reCAPTCHA の読み込みを確かめられませんでした。このままログインボタンを押します。", False)
            Return
        End Try
        Await Task.Delay(1500)
        If recaptchaSw.Elapsed.TotalSeconds >= 5 Then
            Log($"ログイン画面の reCAPTCHA の読み込みに {recaptchaSw.Elapsed.TotalSeconds:0} 秒かかりました。", False)
        End If
    End Function

    ' ログインが失敗した直後のページ状態を、入力欄を空にしてからデバッグ用に保存する。
    Private Async Function CaptureLoginFailureAsync() As Task
        ' The fields are cleared so that the saved state holds no credentials. If clearing fails,
        ' the capture still runs.
        Try
            If _loginPage IsNot Nothing AndAlso Not _loginPage.IsClosed Then
                For Each sel As String In New String() {"#memberNo", "#pin", "#authPassword"}
                    Await _loginPage.Locator(sel).FillAsync("")
                Next
            End If
        Catch ex As PlaywrightException
        End Try
        Await TryCaptureOnErrorAsync("login")
    End Function
End Class
