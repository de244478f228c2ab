' Runs a Teleboat betting session in a Playwright-driven browser and switches its windows between
' minimized and normal through raw Chrome DevTools Protocol calls. VoteAsync checks the orders and
' the vote password, then takes the shared session lock. It closes any existing session, logs in
' fresh and fills the bets. Depending on the mode it stops at the confirm screen, enters and then
' clears the password, or submits. On failure it decides between keeping the browser open and
' closing it, based on whether a vote may already have gone out.
Imports System.Threading
Imports Microsoft.Playwright
Imports SyraFen.Core.Purchase

Partial Public NotInheritable Class TeleboatBrowser

    Private Async Function SetWindowStateAsync(state As String) As Task
        If Not IsOpen Then
            Log($"ウィンドウの表示切り替え（{state}）をスキップしました（ブラウザ未起動）。", True)
            Return
        End If
        Dim handledWindowIds As New HashSet(Of Integer)
        Dim changed As Integer = 0
        ' Enumerates a snapshot of the pages, so the live collection is not iterated across the
        ' awaits inside the loop.
        For Each page As IPage In _context.Pages.ToList()
            If page.IsClosed Then Continue For
            Try
                Dim session As ICDPSession = Await _context.NewCDPSessionAsync(page)
                Dim win As Nullable(Of System.Text.Json.JsonElement) = Await session.SendAsync("Browser.getWindowForTarget", Nothing)
                Dim windowId As Integer = win.Value.GetProperty("windowId").GetInt32()
                ' Several tabs can share one OS window, so each windowId is changed only once;
                ' later tabs in the same window just detach their CDP session and are skipped.
                If Not handledWindowIds.Add(windowId) Then
                    Await session.DetachAsync()
                    Continue For
                End If
                ' Only windowState is sent in bounds, so the window's size and position are left
                ' alone.
                Dim args As New Dictionary(Of String, Object) From {
                    {"windowId", windowId},
                    {"bounds", New Dictionary(Of String, Object) From {
                        {"windowState", state}
                    }}
                }
                Await session.SendAsync("Browser.setWindowBounds", args)
                Await session.DetachAsync()
                changed += 1
            Catch ex As PlaywrightException
                Log($"ブラウザウィンドウの表示切り替えに失敗しました（{RedactText(page.Url)}）: {ex.Message}", True)
            End Try
        Next
        If changed > 0 Then
            ' Any state other than "minimized" is reported as a restore.
            Log($"ブラウザウィンドウ（{changed}件）を{If(state = "minimized", "最小化", "元に戻")}しました。", False)
        End If
    End Function

    ''' <summary>
    ''' 買い目リストをまとめて入力し、必要に応じて購入金額の確認まで進めます。
    ''' mode = PrepareOnly: 金額確認まで。mode = DryRun: パスワードまで入力。
    ''' mode = Submit: 最後の「投票する」まで押します。
    ''' </summary>
    Public Async Function VoteAsync(cred As TeleboatCredentials, orders As IReadOnlyList(Of BetOrder), mode As VoteMode, ct As CancellationToken) As Task(Of TeleboatBetResult)
        ' Rejects null, an empty list, or lists where every order has zero combinations; a list
        ' mixing an empty order with a non-empty one passes.
        If orders Is Nothing OrElse orders.Count = 0 OrElse orders.All(Function(o) o.Combinations.Count = 0) Then
            Throw New TeleboatBetException("買い目がありません。", False)
        End If
        ' Every mode except PrepareOnly needs the vote password.
        If mode <> VoteMode.PrepareOnly AndAlso Not cred.HasVotePassword Then
            Throw New TeleboatBetException("投票用パスワードが保存されていません。", False)
        End If
        ' 購入操作は操作中ロックをかけ、画面に触れない常時監視と重ならないようにします。
        Await _sessionLock.WaitAsync(ct)
        Try
            Dim result As New TeleboatBetResult()
            ' VB cannot Await inside Catch, so the exception is stored here and rethrown after the
            ' async cleanup, keeping its original stack trace.
            Dim captured As System.Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
            Try
                ' 投票操作は毎回クリーンな状態から始めます。
                ' 前回の購入やログインが残っていても、ここでログアウトして作り直します。
                Await CloseAsync()
                If Not Await LoginAsync(cred, 30) Then
                    Throw New TeleboatBetException("テレボートに自動ログインできませんでした。テレボート接続の画面で、ログイン情報を確かめてください。", False)
                End If
                ' The confirm-screen total is read before the mode switch, so every mode reports
                ' it.
                result.ConfirmTotalYen = Await PrepareBetsCoreAsync(orders, ct)
                Select Case mode
                    Case VoteMode.PrepareOnly
                        ' 動作確認モード：金額確認画面に移って合計を読むところまで。投票は上げません。
                    Case VoteMode.DryRun
                        ' パスワード入力確認モード：金額確認画面の「投票用パスワード」欄まで入れ、最後に欄を空に戻します。
                        Await FillConfirmFormAsync(VotePage, result.ConfirmTotalYen, cred.VotePassword)
                        Log($"[動作確認] 購入金額（{result.ConfirmTotalYen:#,0}円）と投票用パスワードまで入れました。「投票する」は押しません。", False)
                        Await VotePage.Locator("#betconfForm input#pass").FillAsync("")
                    Case VoteMode.Submit
                        ' The expected count is the sum of combinations over all orders, e.g.
                        ' orders with 3 and 4 combinations give 7.
                        Dim submitted As TeleboatBetResult = Await SubmitConfirmAsync(VotePage, result.ConfirmTotalYen, cred.VotePassword, orders.Sum(Function(o) o.Combinations.Count), ct)
                        ' The submission result replaces result, so the total read earlier is
                        ' copied onto it first.
                        submitted.ConfirmTotalYen = result.ConfirmTotalYen
                        result = submitted
                End Select
            Catch ex As Exception
                captured = System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
            End Try
            If captured IsNot Nothing Then
                Dim betEx As TeleboatBetException = TryCast(captured.SourceException, TeleboatBetException)
                ' When a vote may already have been sent, the browser is kept open and shown for
                ' checking; a PlaywrightException during that restore is swallowed so the original
                ' error is the one rethrown.
                If betEx IsNot Nothing AndAlso betEx.SubmittedVote Then
                    Await TryCaptureOnErrorAsync("submitted")
                    Try
                        ' 投票を送った後の失敗では、画面を元に戻して確かめられるようにします。
                        Await RestoreAsync()
                        If IsLoggedIn Then
                            Await VotePage.BringToFrontAsync()
                        End If
                    Catch ex As PlaywrightException
                    End Try
                Else
                    ' 送信前の失敗では、例外時は明示的に閉じます。
                    Await CloseAsync()
                End If
                captured.Throw()
            End If
            ' 成功した場合でも、最後に後片付けをします。
            ' モードによって性質が異なります。
            '   実行 → ブラウザを閉じる。
            '   確認のみ、パスワードまで入力 → 画面を元に戻して前面に出す。
            If mode = VoteMode.Submit Then
                Await CloseAsync()
            Else
                Await RestoreAsync()
                Await VotePage.BringToFrontAsync()
            End If
            Return result
        Finally
            _sessionLock.Release()
        End Try
    End Function

End Class
