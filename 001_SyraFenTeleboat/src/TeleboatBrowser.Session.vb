' Handles logging in and using the browser session. WaitForManualLoginAsync opens the browser and
' waits for a new page. ConfirmVotePageAsync and FinishLoginAsync then check that the page has
' left about: and no longer shows the login button, and keep it as the vote page.
' RunExclusiveAsync runs one job at a time through a semaphore and closes the browser before and
' after each job. ReadBalanceAsync reads the purchase limit from the kept page, and
' FillVerifiedAsync retries filling a field until it holds the value.
Option Strict On
Option Explicit On

Imports System.Threading
Imports Microsoft.Playwright

Partial Public NotInheritable Class TeleboatBrowser

    ''' <summary>
    ''' ブラウザでログインされるのを待ち、投票画面が開いていることを確認する。
    ''' </summary>
    Public Async Function WaitForManualLoginAsync(timeout As TimeSpan) As Task(Of Boolean)
        Await OpenAsync()
        If IsLoggedIn Then Return True
        Log("ブラウザでログインしてください（投票画面が開くまで待ちます）。")

        Try
            ' Only a page opened after this call counts, and the timeout is converted to
            ' milliseconds as Playwright expects.
            Dim popup = Await _context.WaitForPageAsync(
                New BrowserContextWaitForPageOptions With {.Timeout = CSng(timeout.TotalMilliseconds)})
            Return Await ConfirmVotePageAsync(popup, 60)
        Catch ex As TimeoutException
            ' タイムアウト: ログインを待つのをやめる
            Log("ログインを待つのをやめました。", True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 開いたページが about: 以外の URL へ遷移するのを待ち、ログインが完了したか判定する。
    ''' </summary>
    Private Async Function ConfirmVotePageAsync(popup As IPage, timeoutSeconds As Integer) As Task(Of Boolean)
        ' A URL such as about:blank keeps the wait going; after 60 seconds the resulting
        ' TimeoutException reaches the caller's Catch.
        Await popup.WaitForURLAsync(Function(u As String) Not u.StartsWith("about:", StringComparison.OrdinalIgnoreCase),
            New PageWaitForURLOptions With {.Timeout = CSng(timeoutSeconds * 1000),
                                            .WaitUntil = WaitUntilState.DOMContentLoaded})

        Return Await FinishLoginAsync(popup)
    End Function

    ''' <summary>ログイン画面のままでないか確認し、開いたページを投票画面として保持する。</summary>
    Private Async Function FinishLoginAsync(popup As IPage) As Task(Of Boolean)
        Await Task.Delay(1500) ' 遷移の描画を待ってから判定

        ' A login button still present means the login was rejected, so the page is not kept.
        If Await popup.Locator("#loginButton").CountAsync() > 0 Then
            Log("ログインできませんでした（ログイン画面のままです）。入力内容を確認するか、手動でログインしてください。", True)
            Return False
        End If

        _VotePage = popup
        Log($"ログインしました: {RedactText(popup.Url)}")

        Return True
    End Function

    ''' <summary>入力欄に値が入ったことを確認する（クリア→入力→検証を最大 3 回試行）。</summary>
    Private Shared Async Function FillVerifiedAsync(loc As ILocator, value As String) As Task
        ' Each attempt clears the field and then fills it; after three mismatches with 200 ms
        ' pauses, the method throws.
        For i = 1 To 3
            Await loc.FillAsync("")
            Await loc.FillAsync(value)

            If (Await loc.InputValueAsync()) = value Then Return

            Await Task.Delay(200)
        Next

        Throw New InvalidOperationException("ログイン情報を入力できませんでした。")
    End Function

    ''' <summary>
    ''' この <see cref="TeleboatBrowser"/> を排他的に使ってブラウザ操作を実行する。
    ''' <para>作業の前後でブラウザを閉じる。作業で例外が起きてもブラウザを閉じてから
    ''' 例外を伝播させ、ロックは必ず解放する。</para>
    ''' </summary>
    Public Async Function RunExclusiveAsync(Of T)(work As Func(Of Task(Of T))) As Task(Of T)
        Await _sessionLock.WaitAsync()
        Try
            Dim resultFromTry As T = Nothing
            Dim exceptionInfo As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
            Try
                Await CloseAsync()
                resultFromTry = Await work()

            ' 例外発生時はブラウザを閉じた後に例外を伝播させ、この呼び出しの失敗とする。
            Catch ex As Exception

                ' Capturing keeps the original stack trace for the rethrow, which happens only
                ' after the browser is closed.
                exceptionInfo = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)

            End Try

            Await CloseAsync()

            If exceptionInfo IsNot Nothing Then exceptionInfo.Throw()

            Return resultFromTry

        Finally
            ' Releasing in Finally frees the lock even if CloseAsync or the rethrow raises.
            _sessionLock.Release()
        End Try
    End Function

    ''' <summary>投票画面から現在の購入限度額を読み取る。読み取れない場合は Nothing。</summary>
    Public Async Function ReadBalanceAsync() As Task(Of Integer?)
        If Not IsLoggedIn Then Return Nothing

        Try
            Dim balance As Integer
            Dim loc = VotePage.Locator("#currentBetLimitAmount")
            If Await loc.CountAsync() = 0 Then Return Nothing

            Dim text = Await loc.InnerTextAsync()
            ' For example, " 12,345 " becomes 12345, while non-numeric text returns Nothing.
            If Integer.TryParse(text.Trim().Replace(",", ""), balance) Then Return balance

            Return Nothing
        Catch ex As PlaywrightException
            Return Nothing
        End Try
    End Function

End Class
