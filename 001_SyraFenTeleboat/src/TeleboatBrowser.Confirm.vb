' Drives the confirmation step of a Teleboat purchase in a Playwright page. It fills in the amount
' and vote password, presses the submit link and answers the confirmation popup. It then polls for
' the result page and reads it. The form must be filled and verified before anything is clicked.
' The failures it detects become TeleboatBetException, whose last argument is False before "OK" is
' pressed and True from then on.
Option Strict On
Option Explicit On

Imports System.Threading
Imports Microsoft.Playwright

Partial Public NotInheritable Class TeleboatBrowser

    ''' <summary>確認ダイアログの中の入力欄に、購入金額と投票用パスワードを入れてチェックする。</summary>
    Private Async Function FillConfirmFormAsync(page As IPage, totalYen As Integer, votePassword As String) As Task
        Dim amountInput = page.Locator("#betconfForm input#amount")
        Await amountInput.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
        ' Each attempt clears and refills both fields, then reads them back. Only an exact match
        ' of both values returns. Otherwise it waits 200 ms and tries again, throwing after the
        ' third miss.
        For attempt = 1 To 3
            Await amountInput.FillAsync("")
            Await amountInput.FillAsync(totalYen.ToString())
            Dim passwordInput = page.Locator("#betconfForm input#pass")
            Await passwordInput.FillAsync("")
            Await passwordInput.FillAsync(votePassword)

            Dim amountValue = Await amountInput.InputValueAsync()
            If amountValue = totalYen.ToString() AndAlso Await passwordInput.InputValueAsync() = votePassword Then Return

            Await Task.Delay(200)
        Next
        Throw New TeleboatBetException("投票内容確認の画面で、購入金額か投票用パスワードを入れられませんでした。", False)
    End Function

    ''' <summary>
    ''' 確認ダイアログの「投票する」→確認のポップアップの「OK」を実行し、投票結果の画面を読む。
    ''' </summary>
    Private Async Function SubmitConfirmAsync(page As IPage, totalYen As Integer, votePassword As String, expectedCount As Integer, ct As CancellationToken) As Task(Of TeleboatBetResult)
        Await FillConfirmFormAsync(page, totalYen, votePassword)

        ' #submitBet の中のリンク（a）をクリックする。
        Log("「投票する」を押します。", False)
        Await page.Locator("#submitBet a").ClickAsync()

        ' First resolves to whichever of #ok or #close is in the popup, so the wait ends as soon
        ' as either becomes visible.
        Dim popup = page.Locator("#errorPop #ok, #errorPop #close").First
        Try
            Await popup.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
        Catch ex As System.TimeoutException
            Throw New TeleboatBetException("「投票する」を押しても、確認のポップアップが出ませんでした（投票はしていません）。", ex, False)
        End Try

        ' A #close button means the site stopped the bet before submission. Its text becomes the
        ' error, and a failed close click is ignored so that this reason still surfaces.
        If Await page.Locator("#errorPop #close").CountAsync() > 0 Then
            Dim reason = Await PopupTextAsync(page)
            Try
                Await page.Locator("#errorPop #close").ClickAsync()
            Catch ex As PlaywrightException

            End Try
            Throw New TeleboatBetException($"投票する前に止まりました（投票はしていません）: {reason}", False)
        End If

        ' The marker exists only in the current document's window. If "OK" loads a new page, the
        ' marker no longer reads as true there, which the polling loop relies on.
        Await page.EvaluateAsync("() => { window.__oeConfirmDoc = true; }")

        Log("確認のポップアップで「OK」を押します。", False)
        Try
            Await page.Locator("#errorPop #ok").ClickAsync()
        Catch ex As PlaywrightException
            Throw New TeleboatBetException($"確認のポップアップの「OK」を押せませんでした: {ex.Message}", ex, True)
        End Try

        ' Polls about every 300 ms until 30 s after "OK", checking for cancellation at the start
        ' of each pass.
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        Do
            If ct.IsCancellationRequested Then Throw New TeleboatBetException("「OK」を押した後に取り消されたため、投票結果の画面を待たずに止めました。", New OperationCanceledException(ct), True)
            Try
                If Await IsResultPageAsync(page) Then Exit Do
                ' A rejection is recognised only on a new document (marker gone) that still shows
                ' the form with the popup open. Playwright errors, such as those raised
                ' mid-navigation, are swallowed and the loop polls again.
                If Not Await page.EvaluateAsync(Of Boolean)("() => window.__oeConfirmDoc === true") AndAlso Await page.Locator("#errorPop").IsVisibleAsync() AndAlso Await page.Locator("#betconfForm").CountAsync() > 0 Then
                    Dim reason = Await PopupTextAsync(page)
                    Throw New TeleboatBetException($"テレボートが投票を受け付けませんでした: {reason}", False)
                End If
            Catch ex As PlaywrightException

            End Try
            If DateTime.UtcNow >= deadline Then Throw New TeleboatBetException("「OK」を押してから30秒たっても、投票結果の画面が出ませんでした。", True)
            Await Task.Delay(300)
        Loop

        Dim result As TeleboatBetResult
        Try
            result = Await ReadResultAsync(page)
        Catch ex As PlaywrightException
            Throw New TeleboatBetException($"投票結果の画面を読めませんでした: {ex.Message}", ex, True)
        End Try
        result.Submitted = True

        ' Zero lines together with zero accepted count means nothing could be read. A line count
        ' that differs from expectedCount is only logged, so 3 lines against 4 expected still
        ' returns the result.
        If result.Lines.Count = 0 AndAlso result.AcceptedCount = 0 Then
            Throw New TeleboatBetException("投票結果の画面は出ましたが、成立した件数を読めませんでした。", True)
        End If
        If result.Lines.Count > 0 AndAlso result.Lines.Count <> expectedCount Then
            Log($"投票結果の画面の行数（{result.Lines.Count}）が、入れた点数（{expectedCount}）と違います。", True)
        End If
        Return result
    End Function

End Class
