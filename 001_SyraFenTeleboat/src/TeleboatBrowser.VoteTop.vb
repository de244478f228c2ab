' Brings a Teleboat page to the voting top and removes leftover bets, by polling the DOM through
' Playwright locators. WaitForVoteTopAsync relies on IsVoteTopAsync to recognise the target page.
' ClearBetListAsync reads the bet counter through CurrentBetCountAsync, once before deleting and
' again while waiting for the list to empty. Both waits end in a TeleboatBetException on timeout.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports Microsoft.Playwright
Imports SyraFen.Core

Partial Public NotInheritable Class TeleboatBrowser

    ''' <summary>
    ''' ベット入力トップ（券種タブ /bet/selectBetTypeAction）に移動して投票準備する。
    ''' </summary>
    Private Shared Async Function WaitForVoteTopAsync(page As IPage) As Task
        If Await IsVoteTopAsync(page) Then Return

        Dim topLogoLoc = page.Locator("#toplogo a")
        ' The logo is clicked at most once; if it is absent, the loop below simply waits.
        If Await topLogoLoc.CountAsync() > 0 Then
            Await topLogoLoc.ClickAsync()
        End If

        ' Polls every 300 ms for about 20 seconds; the page check runs before the deadline test,
        ' so a page that appears on the last poll still succeeds.
        Dim deadline = DateTime.UtcNow.AddSeconds(20)
        Do
            If Await IsVoteTopAsync(page) Then Return
            If DateTime.UtcNow >= deadline Then
                Throw New TeleboatBetException("投票画面の読み込み待ちでタイムアウトしました（券種タブも開催一覧も表示されません）。", False)
            End If
            Await Task.Delay(300)
        Loop
    End Function

    Private Shared Async Function IsVoteTopAsync(page As IPage) As Task(Of Boolean)
        ' The venue list alone is enough; otherwise both the vote area and a non-blank title are
        ' required.
        If Await page.Locator("li[id^='jyo']").CountAsync() > 0 Then Return True
        If Await page.Locator("#voteArea").CountAsync() = 0 Then Return False

        Dim titleLoc = page.Locator("#boatraceTitle h2")
        If Await titleLoc.CountAsync() = 0 Then Return False
        Return (Await titleLoc.InnerTextAsync()).Trim().Length > 0
    End Function

    ''' <summary>
    ''' 前回のベットリストが残っていれば全て削除する。
    ''' </summary>
    Private Async Function ClearBetListAsync(page As IPage) As Task
        Dim betCountLoc = page.Locator("#betList .betNumber strong")
        Dim c = Await CurrentBetCountAsync(betCountLoc)
        ' Zero also covers a missing counter or unparsable text, so nothing is clicked then.
        If c = 0 Then Return

        Log("前回のベットリストが残っていたため、全削除します。", False)
        Await page.Locator("#betList .betlistbtn.allremove").ClickAsync()

        ' allremove は標準 confirm() を呼ぶため OK を自前でクリックする
        Dim okLoc = page.Locator("#errorPop #ok")
        Await okLoc.WaitForAsync(New LocatorWaitForOptions() With {
            .State = WaitForSelectorState.Visible,
            .Timeout = 5000
        })
        Await okLoc.ClickAsync()

        ' リストが空になるまで待機
        Dim deadline = DateTime.UtcNow.AddSeconds(10)
        ' Waits up to 10 seconds for the counter to reach zero after confirming.
        Do
            If Await CurrentBetCountAsync(betCountLoc) = 0 Then Exit Do
            If DateTime.UtcNow >= deadline Then
                Throw New TeleboatBetException("前回のベットリストを削除できませんでした。", False)
            End If
            Await Task.Delay(300)
        Loop
    End Function

    Private Shared Async Function CurrentBetCountAsync(countLoc As ILocator) As Task(Of Integer)
        If Await countLoc.CountAsync() = 0 Then Return 0
        Dim text = (Await countLoc.InnerTextAsync()).Trim()
        Dim c As Integer
        ' On parse failure c stays 0, so unreadable text counts as an empty list.
        Integer.TryParse(text, c)
        Return c
    End Function

    ''' <summary>
    ''' 現在表示中の競艇場タイトル（#boatraceTitle h2）を読み取る。
    ''' 取得できる状態（投票トップ画面）でない場合は空文字を返す。
    ''' </summary>
    Private Shared Async Function ReadVenueTitleAsync(page As IPage) As Task(Of String)
        Dim titleLoc = page.Locator("#boatraceTitle h2")
        If Await titleLoc.CountAsync() = 0 Then Return ""
        Return (Await titleLoc.InnerTextAsync()).Trim()
    End Function

End Class
