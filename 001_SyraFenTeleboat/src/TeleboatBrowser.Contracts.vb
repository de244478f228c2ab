' Reads the contract list from the logged-in vote page by opening the vote menu, switching to its
' contract tab and paging forward with the next button, then closes the popup again. Each row goes
' through ParseContractRow and is kept once per contract number. Page turns are confirmed by
' WaitForFirstContractChangeAsync, which polls the first cell. A Playwright failure discards every
' collected row and returns an empty list. Window minimize and restore are thin calls to
' SetWindowStateAsync.
Imports Microsoft.Playwright

Partial Public NotInheritable Class TeleboatBrowser

    ''' <summary>
    ''' 契約一覧を読み取る。
    ''' 投票メニューを開いて「契約一覧」タブへ切り替え、次へボタンで最大 MaxContractPages ページまで読み取る。
    ''' 取得に失敗した場合は空の一覧を返す。
    ''' </summary>
    Public Async Function ReadContractListAsync() As Task(Of IReadOnlyList(Of TeleboatContractEntry))
        ' When not logged in, returns at once without touching the page.
        If Not IsLoggedIn Then
            Return Array.Empty(Of TeleboatContractEntry)()
        End If

        Dim page As IPage = VotePage
        Dim entries As New List(Of TeleboatContractEntry)()
        ' Set only in the catch block, so the decision to drop partial results is made after the
        ' popup is closed.
        Dim failed As Boolean = False

        Try
            Await ClosePopupMainAsync(page)    ' 開いている #popupMain を先に閉じる
            Dim menuBtn = page.Locator("#gnavi02")  ' 投票メニューを開くボタン
            Await menuBtn.WaitForAsync(New LocatorWaitForOptions() With {
                .State = WaitForSelectorState.Visible, .Timeout = 15000})
            Await menuBtn.ClickAsync()
            Dim tabContractBtn = page.Locator("#rcptlist_1")  ' 投票メニューの「契約一覧」タブへ
            Await tabContractBtn.WaitForAsync(New LocatorWaitForOptions() With {
                .State = WaitForSelectorState.Visible, .Timeout = 10_000})
            Await tabContractBtn.ClickAsync()

            ' 契約一覧パネルが表示されるまで待つ（最大 15 秒）
            Await page.Locator("#popupMain #contract").WaitForAsync(New LocatorWaitForOptions() With {
                .State = WaitForSelectorState.Visible, .Timeout = 15000})

            ' Shared across all pages, so a contract repeated on a later page keeps only its first
            ' occurrence.
            Dim seen As New HashSet(Of String)()
            Dim curPage As Integer = 1

            Do
                ' 現在ページの契約行を取得
                Dim dataRows = page.Locator("#popupMain #dataList table tr")
                ' Baseline for detecting the page turn; if no row parses it stays empty, and any
                ' non-empty first cell then counts as a change.
                Dim firstContractNo As String = ""
                Dim rowCount As Integer = Await dataRows.CountAsync()

                For r = 0 To rowCount - 1
                    Dim cellTexts As IReadOnlyList(Of String) =
                        Await dataRows.Nth(r).Locator("td").AllInnerTextsAsync()
                    Dim entry As TeleboatContractEntry = ParseContractRow(cellTexts)
                    If entry Is Nothing Then Continue For
                    If firstContractNo.Length = 0 Then firstContractNo = entry.ContractNo
                    If seen.Add(entry.ContractNo) Then
                        entries.Add(entry)
                    End If
                Next

                ' 次へボタンが無い、または無効（最終ページ）なら終了
                Dim nextBtn = page.Locator("#contractNextPageButton a")
                If Await nextBtn.CountAsync() = 0 Then Exit Do
                Dim btnClass As String = Await nextBtn.GetAttributeAsync("class")
                ' A substring test, so any class value containing "off" is treated as the disabled
                ' last-page button.
                If btnClass IsNot Nothing AndAlso btnClass.Contains("off") Then Exit Do

                ' 次ページへ
                Await nextBtn.ClickAsync()
                ' The click alone does not show that new rows loaded; without this wait the next
                ' pass could reread the same page.
                Dim changed As Boolean = Await WaitForFirstContractChangeAsync(page, firstContractNo)
                If Not changed Then
                    Log($"契約一覧の{curPage + 1}ページ目を読み込めませんでした（{curPage}ページ目までを表示します）。", True)
                    Exit Do
                End If
                ' The bound is checked after the increment: with MaxContractPages 3, pages 1–3 are
                ' read, a fourth page is clicked and loaded, then the loop ends unread.
                curPage += 1
            Loop While curPage <= MaxContractPages

        Catch ex As PlaywrightException
            Log($"契約一覧の取得に失敗しました: {ex.Message}", True)
            failed = True
        End Try

        ' 投票メニューを閉じる
        Await ClosePopupMainAsync(page)
        If failed Then
            Return Array.Empty(Of TeleboatContractEntry)()
        End If
        Return entries
    End Function

    ''' <summary>契約一覧の先頭セルが前ページの先頭契約番号から変わるまで待つ（最大 10 秒）。</summary>
    Private Shared Async Function WaitForFirstContractChangeAsync(page As IPage, previousFirst As String) As Task(Of Boolean)
        ' Polls every 300 ms, about 33 checks, before giving up.
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(10)
        Do
            Dim firstCell = page.Locator("#popupMain #dataList table tr td").First
            If Await firstCell.CountAsync() > 0 Then
                Dim text As String = (Await firstCell.InnerTextAsync()).Trim()
                ' Empty text is treated as still loading rather than changed.
                If text.Length > 0 AndAlso text <> previousFirst Then
                    Return True
                End If
            End If
            If DateTime.UtcNow >= deadline Then
                Return False
            End If
            Await Task.Delay(300)
        Loop
    End Function

    ''' <summary>ウィンドウを最小化する。</summary>
    Public Async Function MinimizeAsync() As Task
        Await SetWindowStateAsync("minimized")
    End Function

    ''' <summary>ウィンドウを元に戻す。</summary>
    Public Async Function RestoreAsync() As Task
        Await SetWindowStateAsync("normal")
    End Function
End Class
