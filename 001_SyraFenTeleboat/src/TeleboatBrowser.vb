' Drives a visible Edge browser through Playwright to log in to Teleboat, keeps the vote page
' opened after login as the starting point for later work, and reads account data from it.
' OpenAsync launches a persistent browser context and loads the login URL, and LoginAsync opens
' the browser if needed, registers the credentials for log masking and retries a stalled login
' once. ReadAccountAsync runs its balance and contract reads as one delegate handed to
' RunExclusiveAsync. Log raises LogMessage, and RedactText masks credential values. The context's
' Close handler clears the context, login page and vote page, so IsOpen and IsLoggedIn turn false
' and the next OpenAsync starts fresh.
Imports System.IO
Imports System.Threading
Imports Microsoft.Playwright
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models

Partial Public NotInheritable Class TeleboatBrowser
    Implements IAsyncDisposable

    Public Const DefaultLoginUrl As String = "https://ib.mbrace.or.jp/"
    Public Const LoginUrlVariable As String = "SYRAFEN_TELEBOAT_URL"

    ''' <summary>ログイン画面の URL。環境変数で上書き可（テスト時）</summary>
    Public Shared ReadOnly Property LoginUrl As String
        Get
            ' A blank or whitespace-only variable falls back to DefaultLoginUrl, and a set value
            ' has its surrounding spaces trimmed.
            Dim url = Environment.GetEnvironmentVariable(LoginUrlVariable)
            If String.IsNullOrWhiteSpace(url) Then Return DefaultLoginUrl
            Return url.Trim()
        End Get
    End Property

    Private _playwright As IPlaywright
    Private _context As IBrowserContext
    Private _loginPage As IPage
    Private _captureSeq As Integer

    Public Event LogMessage As EventHandler(Of TeleboatLogEventArgs)

    ''' <summary>
    ''' Holds the credential values to mask, kept longest first by SetRedactions.
    ''' </summary>
    Private ReadOnly _redactions As New List(Of String)()

    ' 単一コンテキスト・単一ページは並行操作に耐えないため、全操作を直列化する。
    Private ReadOnly _captureLock As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' IsBusy reads this semaphore's count, so it reports busy whenever the single slot is taken.
    ''' </summary>
    Private ReadOnly _sessionLock As New SemaphoreSlim(1, 1)

    Private Const MaxContractPages As Integer = 20

    Public Sub New(captureDirectory As String)
        Me.CaptureDirectory = captureDirectory
    End Sub

    Public Property CaptureDirectory As String

    Public ReadOnly Property VotePage As IPage

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _context IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsLoggedIn As Boolean
        Get
            Return VotePage IsNot Nothing AndAlso Not VotePage.IsClosed
        End Get
    End Property

    Public ReadOnly Property IsBusy As Boolean
        Get
            Return _sessionLock.CurrentCount = 0
        End Get
    End Property

    ''' <summary>
    ''' Caps only the first login attempt's timeout, which lets a stall be detected before the full
    ''' timeout runs out.
    ''' </summary>
    Public Property LoginStallSeconds As Integer = 15

    ''' <summary>
    ''' 残高と締切済み契約の利益を、1つのブラウザ操作として直列に行う。
    ''' これにより、取得中に投票やクローズが割り込んでページを取り合うことがない。
    ''' </summary>
    Public Function ReadAccountAsync(cred As TeleboatCredentials, includeContracts As Boolean) As Task(Of TeleboatAccountSnapshot)
        ' LoggedIn is read after the balance read, so it reflects the state that read left behind,
        ' and Contracts keeps its default when includeContracts is False.
        Return RunExclusiveAsync(Async Function()
                                     Dim snap As New TeleboatAccountSnapshot()
                                     snap.Balance = Await ReadBalanceCoreAsync(cred)
                                     snap.LoggedIn = IsLoggedIn
                                     If includeContracts Then snap.Contracts = Await ParseContractsCoreAsync()
                                     Return snap
                                 End Function)
    End Function

    ''' <summary>
    ''' 契約一覧の1行を解析する。列は「契約No / 結果(「的中」or "-") / 時刻(HH:mm) / 場 /
    ''' 掛金(円) / 払戻金(円または "-")」。
    ''' </summary>
    Public Shared Function ParseContractRow(cells As IReadOnlyList(Of String)) As TeleboatContractEntry
        ' Rows with fewer than six cells, or with a blank contract number, give Nothing so callers
        ' can skip them.
        If cells Is Nothing OrElse cells.Count < 6 Then Return Nothing

        Dim contractNo As String = cells(0).Trim()
        If contractNo.Length = 0 Then Return Nothing

        Dim amount As Integer
        ' An amount that fails to parse leaves amount at 0 rather than rejecting the row.
        Integer.TryParse(CleanYen(cells(4)), amount)
        Dim payout As Integer? = Nothing
        Dim parsed As Integer
        ' A payout of "-" fails to parse and stays Nothing, while "1,230円" cleans to "1230" and
        ' becomes 1230.
        If Integer.TryParse(CleanYen(cells(5)), parsed) Then payout = parsed
        Return New TeleboatContractEntry() With {
            .ContractNo = contractNo,
            .Hit = cells(1).Contains("的中"),
            .ContractTime = cells(2).Trim(),
            .Venue = cells(3).Trim(),
            .TotalAmountYen = amount,
            .PayoutAmountYen = payout
        }
    End Function

    Private Shared Function CleanYen(text As String) As String
        ' Trims first, then drops thousands separators and the yen sign, so " 1,000円 " becomes
        ' "1000".
        Return text.Trim().Replace(",", "").Replace("円", "")
    End Function

    ''' <summary>
    ''' ベットタイプを勝式番号に変換する。
    ''' </summary>
    Private Shared Function KachishikiCode(bt As BetType) As Integer
        ' Any BetType not listed throws instead of producing a code.
        Select Case bt
            Case BetType.Win : Return 1
            Case BetType.Place : Return 2
            Case BetType.Exacta : Return 3
            Case BetType.Quinella : Return 4
            Case BetType.QuinellaPlace : Return 5
            Case BetType.Trifecta : Return 6
            Case BetType.Trio : Return 7
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(bt))
        End Select
    End Function

    ''' <summary>
    ''' ポップアップの親ウィンドウを閉じる。
    ''' </summary>
    Private Function ClosePopupMainAsync(page As IPage) As Task
        Return ClosePopupMainCoreAsync(page)
    End Function

    ''' <summary>
    ''' 予期しない新しいウィンドウが開いたことを記録する。
    ''' </summary>
    Private Sub OnNewPage(sender As Object, page As IPage)
        ' The URL goes through RedactText before it is logged.
        Log($"新しいウィンドウが開きました: {RedactText(page.Url)}")
    End Sub

    ' #################
    '  ログの伏字
    ' ################

    Private Sub SetRedactions(cred As TeleboatCredentials)
        ' Values under four characters are skipped.
        _redactions.Clear()
        For Each value As String In {cred.MemberNo, cred.Pin, cred.AuthPassword, cred.VotePassword}
            If Not String.IsNullOrEmpty(value) AndAlso value.Length >= 4 Then _redactions.Add(value)
        Next
        ' Longest first matters when one value contains another: with "123456" and "1234",
        ' replacing "1234" first would leave "****56" visible, while this order masks all six
        ' characters.
        _redactions.Sort(Function(x, y) y.Length.CompareTo(x.Length))
    End Sub

    Public Function RedactText(text As String) As String
        ' Nothing becomes an empty string, and each match is replaced by asterisks of the same
        ' length.
        If text Is Nothing Then Return ""
        Dim redacted As String = text
        For Each value As String In _redactions
            redacted = redacted.Replace(value, New String("*"c, value.Length))
        Next
        Return redacted
    End Function

    Public Sub UseCredentialsForRedaction(cred As TeleboatCredentials)
        ' A Nothing argument leaves the previous mask list in place.
        If cred IsNot Nothing Then SetRedactions(cred)
    End Sub


    Private Sub Log(message As String, Optional isError As Boolean = False)
        RaiseEvent LogMessage(Me, New TeleboatLogEventArgs() With {.Message = message, .IsError = isError})
    End Sub

    Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
        Return New ValueTask(CloseAsync())
    End Function

    ''' <summary>
    ''' ブラウザを開き、ログインページをロードする。
    ''' </summary>
    Public Async Function OpenAsync() As Task
        ' An open context is reused, and no second browser is launched.
        If IsOpen Then Return
        ' A Playwright left behind by a browser that the user closed is released first.
        _playwright?.Dispose()
        _playwright = Await Playwright.CreateAsync()

        ' The profile lives under the settings directory, so a persistent context keeps its
        ' browser data there between runs.
        Dim userDataDir As String = AppPaths.EnsureDir(Path.Combine(AppPaths.SettingsDirectory, "browser"))

        ' NoViewport … 固定サイズのビューポートをやめ、ウィンドウサイズに追従させる。
        ' これを付けないと Playwright の既定ビューポート(1280x720)に固定され、Ctrl+/-
        ' による拡大率変更が反映されない（ビューポートが全面を覆ってページが再描画されないため）。
        ' Locale(ja-JP)を固定しないとEdge自体の既定ロケールが反映されるため、日本語にする。
        Try
            _context = Await _playwright.Chromium.LaunchPersistentContextAsync(userDataDir, New BrowserTypeLaunchPersistentContextOptions With {
                .Channel = "msedge",
                .Headless = False,
                .ViewportSize = ViewportSize.NoViewport,
                .Locale = "ja-JP"
            })
        Catch
            ' On a failed launch the Playwright instance is released and cleared before
            ' rethrowing, so a later OpenAsync starts cleanly.
            _playwright.Dispose()
            _playwright = Nothing
            Throw
        End Try
        AddHandler _context.Page, AddressOf OnNewPage
        ' Comparing against _context keeps a close event from an earlier context from clearing a
        ' newer one.
        AddHandler _context.Close, Sub(sender, closed)
                                       Log("ブラウザが閉じられました。")
                                       ' Closed by the user (CloseAsync has already let go of it): the next OpenAsync opens a new one.
                                       If closed Is _context Then _context = Nothing : _loginPage = Nothing : _VotePage = Nothing
                                   End Sub

        ' If evaluates NewPageAsync only when the context has no page yet, so an existing first
        ' tab is reused.
        _loginPage = If(_context.Pages.FirstOrDefault(), Await _context.NewPageAsync())

        ' Waits only for DOMContentLoaded, not for every resource to finish.
        Await _loginPage.GotoAsync(LoginUrl, New PageGotoOptions() With {.WaitUntil = WaitUntilState.DOMContentLoaded})

        Log("テレボートのログイン画面を開きました。")
    End Function

    ''' <summary>
    ''' ログインする（戻り値: ログインできたか）。ログイン後に開く投票ページを以降の全操作の
    ''' 起点として残す。
    ''' </summary>
    Public Async Function LoginAsync(cred As TeleboatCredentials, Optional timeoutSeconds As Integer = 30) As Task(Of Boolean)
        ' Incomplete credentials throw before any browser is opened.
        If Not cred.IsComplete Then Throw New InvalidOperationException("ログイン情報が足りません。")
        Await OpenAsync()
        ' Masks are set before any login step can log credential text.
        SetRedactions(cred)
        If IsLoggedIn Then Return True
        ' 投票画面が一定時間開かない場合は、ログイン画面を開き直して1度だけやり直す。
        For attempt As Integer = 1 To 2
            ' With the defaults of 15 and 30, the first attempt waits 15 seconds and the second
            ' waits 30. A result of Nothing means the vote page did not open in time, so the loop
            ' retries.
            Dim result As Boolean? = Await TryLoginOnceAsync(cred, If(attempt = 1, Math.Min(LoginStallSeconds, timeoutSeconds), timeoutSeconds), attempt > 1)
            If result.HasValue Then
                ' A definite failure captures the page state before returning False.
                If Not result.Value Then Await CaptureLoginFailureAsync()
                Return result.Value
            End If
            If attempt = 1 Then Log($"投票画面が {LoginStallSeconds} 秒たっても開かないので、ログイン画面を開き直してやり直します。")
        Next

        ' Reached only when both attempts stalled without a definite result.
        Log("投票画面が開きませんでした。ブラウザに表示されたメッセージを確認し、必要なら手動でログインしてください。", True)

        Await CaptureLoginFailureAsync()
        Return False
    End Function

End Class
