Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Playwright
Imports SyraFen.Core.Models

Partial Public NotInheritable Class TeleboatBrowser

    ' ログイン後に開く投票画面（ベット入力 /bet/...）の URL。
    Private Shared ReadOnly _voteScreenUrlRegex As New Regex("/bet/", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' ブラウザを閉じ、ページとセッションを手放す。ロックは取らない（呼び出し側が持つ）。
    ''' 閉じていれば何もしない。
    ''' </summary>
    Public Async Function CloseAsync() As Task
        ' Fields are cleared before the await, so a second call made while the close is in
        ' progress finds _context Nothing and returns at once.
        If _context Is Nothing Then Return
        Dim context = _context
        _context = Nothing
        _loginPage = Nothing
        _VotePage = Nothing
        Try
            ' Errors from closing the context are swallowed so that the Playwright instance below
            ' is still disposed.
            Await context.CloseAsync()
        Catch ex As PlaywrightException
        End Try
        _playwright?.Dispose()
        _playwright = Nothing
    End Function

    ' ログインしてから購入限度額を読む。ログインできなければ Nothing。
    Private Async Function ReadBalanceCoreAsync(cred As TeleboatCredentials) As Task(Of Integer?)
        ' A failed login returns Nothing without touching the page; otherwise the limit is read
        ' from the vote page that the login set.
        If Not Await LoginAsync(cred) Then Return Nothing
        Return Await ReadBalanceAsync()
    End Function

    Private Function ParseContractsCoreAsync() As Task(Of IReadOnlyList(Of TeleboatContractEntry))
        Return ReadContractListAsync()
    End Function

    ''' <summary>
    ''' 1 点をベットリストに加える: 着順ごとに艇を選び、金額（100円単位の口数）を入れて「ベットリストに追加」。
    ''' 件数が 1 増えるまで待つ。
    ''' </summary>
    Private Async Function AddToBetListAsync(page As IPage, betType As BetType, combination As String, unitYen As Integer, ct As CancellationToken) As Task
        Dim countLoc = page.Locator("#betList .betNumber strong")
        ' The count taken before any click is the baseline; the add counts as done only when the
        ' list shows exactly one more.
        Dim before = Await CurrentBetCountAsync(countLoc)
        Dim boats = BetTypeInfo.ParseCombination(combination)
        ' Positions are 1-based and the button id pairs each position with the boat at that index,
        ' e.g. boat 4 in second place gives #regbtn_2_4.
        For position = 1 To boats.Length
            Await page.Locator($"#regbtn_{position}_{boats(position - 1)}").ClickAsync()
        Next
        ' The field takes units of 100 yen by integer division, e.g. 500 gives 5 and 150 gives 1.
        Await page.Locator("#betAmount").FillAsync((unitYen \ 100).ToString())
        Await page.Locator("#regBetListButton a").ClickAsync()

        Dim deadline = DateTime.UtcNow.AddSeconds(10)
        Do
            ct.ThrowIfCancellationRequested()
            ' The count is checked before the error popup, so an add that registered succeeds even
            ' if a popup is also showing.
            If Await CurrentBetCountAsync(countLoc) = before + 1 Then Exit Do
            If Await page.Locator("#errorPop").IsVisibleAsync() Then
                Throw New TeleboatBetException($"ベットリストに追加できませんでした（{BetTypeInfo.DisplayName(betType)} {combination}）: {Await PopupTextAsync(page)}", False)
            End If
            If DateTime.UtcNow >= deadline Then
                Throw New TeleboatBetException($"ベットリストに追加できませんでした（{BetTypeInfo.DisplayName(betType)} {combination}）。", False)
            End If
            ' The delay ignores ct; cancellation is seen only at the top of the next pass, within
            ' about 200 ms.
            Await Task.Delay(200)
        Loop
    End Function

    ''' <summary>ベットリストの件数を確かめてから、投票内容確認の画面へ進む。</summary>
    Private Async Function SubmitBetListAsync(page As IPage, expectedEntries As Integer, ct As CancellationToken) As Task
        ' The screen count is compared with the number of combinations entered before moving on.
        Dim count = Await CurrentBetCountAsync(page.Locator("#betList .betNumber strong"))
        If count <> expectedEntries Then
            Throw New TeleboatBetException($"ベットリストの件数が注文と違います（画面: {count}件 / 注文: {expectedEntries}件）。", False)
        End If
        ct.ThrowIfCancellationRequested()
        Await page.Locator("#betListConfirm a").ClickAsync()
        ' A timeout here propagates as a Playwright timeout, not as a TeleboatBetException.
        Await page.Locator("#betconfForm").WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
    End Function

    ''' <summary>投票内容確認の画面の合計金額（円）。</summary>
    Private Shared Async Function ReadConfirmTotalAsync(page As IPage) As Task(Of Integer)
        Dim text = (Await page.Locator("#betconfForm #totalAmount").InnerTextAsync()).Trim()
        Dim total As Integer
        ' The yen sign and separators are stripped, so "1,200円" parses to 1200; anything else
        ' throws.
        If Not Integer.TryParse(text.Replace("円", "").Replace(",", ""), total) Then
            Throw New TeleboatBetException($"投票内容確認の画面の合計金額を読めませんでした（{text}）。", False)
        End If
        Return total
    End Function

    ''' <summary>
    ''' 開いているページの画面と HTML（ログイン情報は伏字）を CaptureDirectory に残す。
    ''' </summary>
    Public Async Function CaptureAsync(label As String) As Task
        If Not IsOpen Then Return
        ' The lock serializes captures so _captureSeq gives each file a distinct number.
        Await _captureLock.WaitAsync()
        Try
            Directory.CreateDirectory(CaptureDirectory)
            ' ToList takes a snapshot of the open pages; each page gets its own sequence number.
            For Each page In _context.Pages.Where(Function(p) Not p.IsClosed).ToList()
                _captureSeq += 1
                ' Names use local time and a three-digit sequence, e.g. 7 becomes 007.
                Dim baseName = Path.Combine(CaptureDirectory, $"{DateTime.Now:yyyyMMdd_HHmmss}_{_captureSeq:000}_{label}")
                Await page.ScreenshotAsync(New PageScreenshotOptions With {.Path = baseName & ".png", .FullPage = True})
                ' The HTML goes through RedactText before it is written.
                File.WriteAllText(baseName & ".html", RedactText(Await page.ContentAsync()))
            Next
            Log($"画面を保存しました（{label}）: {CaptureDirectory}")
        Finally
            _captureLock.Release()
        End Try
    End Function

End Class
