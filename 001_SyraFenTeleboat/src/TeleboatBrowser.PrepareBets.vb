' Drives the Teleboat vote page through venue and race selection, entry of each order's
' combinations into the bet list, submission, and a check of the confirmation screen's total
' against the orders. PrepareBetsCoreAsync needs a logged-in session and reads the venue and race
' from the first order only. Bet, Playwright and timeout errors become TeleboatBetException, a
' screenshot is attempted, and the exception is rethrown. ClosePopupMainCoreAsync clears a
' leftover popup and only logs when it cannot.
Imports System.Threading
Imports Microsoft.Playwright
Imports SyraFen.Core.Models
Imports SyraFen.Core.Purchase

Partial Public NotInheritable Class TeleboatBrowser

    Private Async Function PrepareBetsCoreAsync(
        orders As IReadOnlyList(Of BetOrder),
        ct As CancellationToken) As Task(Of Integer)

        If Not IsLoggedIn Then
            Throw New TeleboatBetException("テレボートにログインしていません。", False)
        End If

        ' An empty orders list fails here, before the Try, so no error capture is taken.
        Dim key As RaceKey = orders(0).Race
        Dim page As IPage = VotePage
        Dim failure As TeleboatBetException = Nothing

        Try
            Await ClosePopupMainAsync(page)
            Await WaitForVoteTopAsync(page)
            Await SelectJyoAsync(page, key.Jcd, ct)
            Await SelectRaceAsync(page, key.RaceNo, ct)

            Dim entries As Integer = 0

            ' 券種ごとに、通常モードへ戻して入力する。前の購入で通常モード以外に
            ' 切り替えていた場合でも誤入力しないよう毎回通常モードを選んでから入力する。
            For Each order In orders
                Await SelectBetTypeAsync(page, order.BetType, ct)
                Await SelectNormalModeAsync(page, ct)
                ' entries counts across all orders, so the list is cleared before the first
                ' combination is added, not between bet types.
                If entries = 0 Then Await ClearBetListAsync(page) ' 開始時に一度だけ
                For Each combination In order.Combinations
                    ct.ThrowIfCancellationRequested()
                    Await AddToBetListAsync(page, order.BetType, combination, order.UnitYen, ct)
                    entries += 1
                Next
            Next

            ' The entry count is passed along with the page.
            Await SubmitBetListAsync(page, entries, ct)

            Dim confirmed As Integer = Await ReadConfirmTotalAsync(page)
            ' For example, orders of 1,200 and 800 yen expect 2,000, and a screen showing 1,900
            ' throws.
            Dim expected As Integer = orders.Sum(Function(o) o.TotalYen)
            If confirmed <> expected Then
                Throw New TeleboatBetException(
                    $"投票内容確認の画面の合計金額が、注文と違います（画面: {confirmed:#,0}円 / 注文: {expected:#,0}円）。", False)
            End If

            Log($"投票内容確認の画面まで入力しました（{entries}件・合計 {confirmed:#,0}円）。", False)
            Return confirmed
        Catch ex As TeleboatBetException
            failure = ex
        Catch ex As PlaywrightException
            failure = New TeleboatBetException($"テレボートの操作に失敗しました: {ex.Message}", ex, False)
        Catch ex As TimeoutException
            failure = New TeleboatBetException($"テレボートの画面応答待ちでタイムアウトしました: {ex.Message}", ex, False)
        End Try

        ' Reached only from a Catch, so failure is set and the original error is still thrown even
        ' if capture fails.
        Await TryCaptureOnErrorAsync("err")
        Throw failure
    End Function

    Private Async Function TryCaptureOnErrorAsync(label As String) As Task
        Try
            Await CaptureAsync(label)
        Catch
            ' 見つけた原因を捕まえ損ねない
        End Try
    End Function

    Private Async Function ClosePopupMainCoreAsync(page As IPage) As Task
        Try
            Dim popup As ILocator = page.Locator("#popupMain")
            If Await popup.CountAsync() = 0 Then Exit Function

            Dim style As String = Await popup.GetAttributeAsync("style")
            ' A missing style attribute counts as closed.
            If style Is Nothing OrElse Not style.Contains("display: block") Then Exit Function

            ' 前回開いたままの契約一覧／残高照会等を閉じる。購入ボタンを埋もれさせない
            Log("前回開いたままのポップアップ（契約一覧・残高照会等）を閉じます。", False)
            ' Takes the first matching close, cancel or payment-close link in document order.
            Dim closer As ILocator = popup.Locator(".btn.close a, .btn.cancel a, .btn.paymentClose a").First
            If Await closer.CountAsync() = 0 Then Exit Function
            Await closer.ClickAsync()
            Await popup.WaitForAsync(New LocatorWaitForOptions With {
                .State = WaitForSelectorState.Hidden,
                .Timeout = 5000
            })
        Catch ex As PlaywrightException
            ' 閉じきれないポップアップが残っていても、後続の操作側に委ねる。ここで失敗を確定させず、ログに残すだけに留める
            Log($"ポップアップを閉じられませんでした: {ex.Message}", True)
        End Try
    End Function

End Class
