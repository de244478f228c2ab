' Builds the main window around one odds monitor, a results collector, a racer-info service and a
' purchase service, all created in the constructor and sharing a single ServerClock and
' BoatraceClient. Events from those services arrive on other threads; PostToUi hands them to the
' UI thread, where they only set dirty flags or append to the log. OnUiTick later drains those
' flags and redraws the venue buttons, race list, odds grid, header and live panels. The selected
' race and bet type are the shared state that the grid, racer strip, graph, buy-ticket window and
' live panels all read. OnShown starts monitoring and the timer. Closing is deferred until the
' services have stopped.
Imports System.Net.Http
Imports SyraFen.Core.Boatrace
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models
Imports SyraFen.Core.Monitoring
Imports SyraFen.Core.Purchase
Imports SyraFen.Core.Racers
Imports SyraFen.Core.Results
Imports SyraFen.Core.Settings
Imports SyraFen.Core.Updates
Imports SyraFen.Teleboat

''' <summary>
''' ZalriVan Boat の本体画面。
''' 上段にヘッダー（開催日・次の締切・状態ランプ・ツールバー）、左に開催場とレース一覧、
''' 中央の上に選んだレースの出走表と選手写真、その下に選択中の券種の全買い目オッズ、右にライブ中継とログを置く。
''' </summary>
Partial Friend NotInheritable Class MainForm
    Inherits Form

#Region "フィールド"

    ''' <summary>
    ''' Loaded once in the constructor and edited in place by the UI handlers. It is written to disk
    ''' only by SaveWindowSettings, ShowSettings and RecheckLicenseAsync, so most UI choices persist
    ''' only when the window closes.
    ''' </summary>
    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' One shared time source. Deadlines, countdowns, log stamps and the day rollover all read
    ''' _clock.Now rather than the PC clock, so they agree with the corrected server time.
    ''' </summary>
    Private ReadOnly _clock As New ServerClock()
    ''' <summary>
    ''' Every network service below is built on this one client, so request counts, error counts and
    ''' the minimum interval are shared by all of them. It is disposed only at the end of shutdown.
    ''' </summary>
    Private ReadOnly _client As BoatraceClient
    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _teleboat As TeleboatBrowser
    Private ReadOnly _racerInfo As RacerInfoService
    Private ReadOnly _results As ResultsService
    ''' <summary>
    ''' Collects results for the date shown in the picker. It is started and stopped together with
    ''' the monitor (OnShown, RestartMonitorAsync, OnFormClosing).
    ''' </summary>
    Private ReadOnly _resultsCollector As ResultsCollector
    Private _resultsForm As ResultsForm
    ''' <summary>
    ''' Decoded racer photos keyed by toban. Entries are added by GetPhotoImage and never removed,
    ''' so each photo is decoded only once per run.
    ''' </summary>
    Private ReadOnly _photoCache As New Dictionary(Of String, Image)
    Private _graphForm As OddsGraphForm
    Private _teleboatForm As TeleboatForm
    ''' <summary>
    ''' Shared by the purchase service, the buy-ticket and history windows, and UpdateLiveBets,
    ''' which reads it to show bets under the live video.
    ''' </summary>
    Private ReadOnly _purchaseLedger As PurchaseLedger
    Private ReadOnly _purchase As PurchaseService
    Private _buyForm As BuyTicketForm
    Private _purchaseHistoryForm As PurchaseHistoryForm

    ''' <summary>
    ''' Bet type shown in the grid. It is mirrored into _settings.Ui.SelectedBetType whenever a tab
    ''' changes.
    ''' </summary>
    Private _selectedBetType As BetType
    Private _selectedRace As RaceKey?
    ''' <summary>
    ''' The four dirty flags are set only inside PostToUi lambdas, so they are touched only on the
    ''' UI thread. OnUiTick clears and acts on them, batching bursts of background events into at
    ''' most one redraw per tick.
    ''' </summary>
    Private _oddsDirty As Boolean
    Private _listDirty As Boolean
    Private _racerDirty As Boolean
    Private _scheduleDirty As Boolean
    ''' <summary>
    ''' Time of the last race-list rebuild. OnUiTick uses it to rebuild the list at most once every
    ''' two seconds when only odds changed.
    ''' </summary>
    Private _lastListRefresh As Date = Date.MinValue
    ''' <summary>
    ''' Comma-joined venue codes of the buttons currently built. RefreshVenueStrip compares against
    ''' it to skip rebuilding, and emptying it forces a rebuild.
    ''' </summary>
    Private _venueStripKey As String = ""
    Private _shutdownDone As Boolean
    ''' <summary>
    ''' True while the picker shows today's date. Only then does OnUiTick roll the picker forward to
    ''' the new day.
    ''' </summary>
    Private _followToday As Boolean = True
    ''' <summary>
    ''' A race requested from another window that the monitor did not yet know. OnUiTick selects it
    ''' once GetRace finds it, for example after a date change has loaded.
    ''' </summary>
    Private _pendingSelect As RaceKey?
    ''' <summary>
    ''' Whether the selected race's deadline was still ahead when it was chosen. AutoFollow only
    ''' moves on from races that were live when selected.
    ''' </summary>
    Private _selectedWasLive As Boolean
    ''' <summary>
    ''' The three flags below are re-entry guards. Each stops a second overlapping run of its async
    ''' method while one is still waiting.
    ''' </summary>
    Private _balanceRefreshing As Boolean
    Private _updateResult As UpdateCheckResult
    Private _updateChecking As Boolean
    Private _licenseRechecking As Boolean
    ' 残高が取れたときの色。
    Private Shared ReadOnly BalanceOkColor As Color = ColorTranslator.FromHtml("#82E6B3")

#End Region

    Public Sub New()
        ' Settings come first because every service below reads its limits and paths from them.
        _settings = SettingsStore.Load(Nothing)
        ' 誤送信の防止：購入確定は起動するたびにロックしておく。
        _settings.Purchase.SubmitLocked = True
        ' 通信の同時接続数と間隔は監視の設定に揃える。
        _client = New BoatraceClient(_clock, _settings.Monitor.MaxConcurrentRequests, Nothing) With {
            .MinInterval = TimeSpan.FromMilliseconds(_settings.Monitor.MinRequestIntervalMs)
        }
        ' The monitor shares the client and clock built above. Its events are wired only after
        ' BuildLayout, because their handlers touch controls.
        _monitor = New OddsMonitor(_client, _clock, _settings.Monitor)
        ' Browser captures go under the effective data directory, while racer photos use the
        ' settings directory and results use the log directory.
        _teleboat = New TeleboatBrowser(IO.Path.Combine(_settings.EffectiveDataDirectory, "TeleboatCapture"))
        ' 選手の名前・写真。
        _racerInfo = New RacerInfoService(_client, IO.Path.Combine(AppPaths.SettingsDirectory, "RacerPhotos"))
        ' 過去の着順・払戻の保存先は ログ/Results。
        _results = New ResultsService(_client, IO.Path.Combine(_settings.LogDirectory, "Results"))
        ' Results collection runs over the same ResultsService that the results window reads.
        _resultsCollector = New ResultsCollector(_results, _clock)
        ' 購入まわり：履歴帳 → テレボートの自動操作の窓口 → 購入基盤 の順。
        Dim ledgerDir = IO.Path.Combine(_settings.EffectiveDataDirectory, "Purchase")
        ' The ledger is created before PurchaseService because it is passed in. The same instance
        ' is also handed to the buy-ticket and history windows.
        _purchaseLedger = New PurchaseLedger(ledgerDir)
        ' Credentials are passed as a delegate, not a value. They are therefore read from
        ' CredentialStore each time the assistant needs them, and a missing or unreadable store
        ' yields Nothing.
        Dim helper As IBetAssistant = New TeleboatBetAssistant(_teleboat, AddressOf ReadTeleboatCredentials)
        _purchase = New PurchaseService(_settings.Purchase, _purchaseLedger, helper, _clock)
        ' The bet type is restored before BuildOdds, which checks the matching tab from this
        ' field.
        _selectedBetType = _settings.Ui.SelectedBetType

        ' Window size is set before RestoreWindowBounds, so saved bounds override these defaults
        ' only when they parse and overlap a screen.
        Text = "ZalriVan Boat"
        Theme.StyleForm(Me)
        MinimumSize = New Size(1280, 760)
        Size = New Size(1680, 980)
        StartPosition = FormStartPosition.CenterScreen
        RestoreWindowBounds()

        ' Builds every control before any event handler can fire, because the handlers below reach
        ' into those controls.
        BuildLayout()

        ' A schedule change only raises a flag; OnUiTick then rebuilds the venue strip and race
        ' list together on the next tick.
        AddHandler _monitor.ScheduleUpdated, Sub()
                                                 PostToUi(Sub() _scheduleDirty = True)
                                             End Sub
        ' 監視側は他スレッドから来る。UIの更新はUIスレッドに渡してから行う。
        AddHandler _monitor.OddsUpdated, AddressOf OnOddsUpdated
        ' Warnings from the monitor get a "[注意]" prefix, while Info-level messages are logged
        ' bare. The time comes from the event, not from when it is shown.
        AddHandler _monitor.LogMessage, Sub(s, e) PostToUi(Sub() AppendLog(e.Time, If(e.Level = MonitorLogLevel.Info, "", "[注意] ") & e.Message))
        ' Browser log lines are stamped with the clock when posted, since the event carries no
        ' time of its own.
        AddHandler _teleboat.LogMessage,
            Sub(s, e) PostToUi(Sub() AppendLog(_clock.Now, "[テレボート] " & If(e.IsError, "[注意] ", "") & e.Message))
        ' Purchase messages carry their own time and are prefixed "[買い目]", with "[注意]" added for
        ' errors.
        AddHandler _purchase.LogMessage,
            Sub(s, e) PostToUi(Sub() AppendLog(e.Time, "[買い目] " & If(e.IsError, "[注意] ", "") & e.Message))
        ' Racer data arriving only marks the odds area dirty; the next tick redraws the racer
        ' strip and grid through RefreshOdds.
        AddHandler _racerInfo.Updated, Sub() PostToUi(Sub() _racerDirty = True)
        ' Load failures from racer info and results are only logged. They never stop the UI.
        AddHandler _racerInfo.LoadFailed, Sub(s, msg) PostToUi(Sub() AppendLog(_clock.Now, "[注意] " & msg))
        AddHandler _results.LoadFailed, Sub(s, msg) PostToUi(Sub() AppendLog(_clock.Now, "[注意] " & msg))
        ' The timer is wired here but started only in OnShown, after monitoring has begun.
        AddHandler _uiTimer.Tick, AddressOf OnUiTick
    End Sub

    ''' <summary>
    ''' テレボートログインの情報を読む。読めなければ Nothing を返す。
    ''' </summary>
    Private Function ReadTeleboatCredentials() As TeleboatCredentials
        ' Only crypto and IO failures are turned into Nothing. Any other exception from
        ' CredentialStore.Load reaches the caller.
        Try
            Return CredentialStore.Load()
        Catch ex As Exception When TypeOf ex Is Security.Cryptography.CryptographicException OrElse TypeOf ex Is IO.IOException
            Return Nothing
        End Try
    End Function

    ''' <summary>ヘッダーの状態欄にログイン後の残高、または失敗を表示します。</summary>
    Private Sub ShowBalance(snap As TeleboatAccountSnapshot)
        ' Login failure is checked first. A logged-in snapshot without a balance shows amber
        ' "取得失敗", unlike the red shown when the read throws in RefreshBalanceAsync.
        If Not snap.LoggedIn Then
            SetBalanceText("ログイン失敗", Theme.RedColor)
        ElseIf snap.Balance.HasValue Then
            ' The balance is formatted with thousands separators and a yen suffix, e.g. 12345
            ' becomes "12,345円".
            SetBalanceText($"{snap.Balance.Value:#,0}円", BalanceOkColor)
        Else
            SetBalanceText("取得失敗", Theme.AmberColor)
        End If
    End Sub

    ''' <summary>残高欄の表示を UI スレッドで更新します。</summary>
    Private Sub SetBalanceText(text As String, color As Color)
        ' Posted rather than set directly, so callers that resume after an await on another thread
        ' can still update the pill.
        PostToUi(Sub() _statusPill.SetBalance(text, color))
    End Sub

#Region "レイアウト"

    Private Sub BuildLayout()
        ' These labels are rewritten every tick, so double buffering is enabled on each before
        ' they are laid out.
        For Each lbl In {_nextLabel, _countdownLabel, _raceTitle, _raceMeta, _gridInfo}
            Theme.EnableDoubleBuffer(lbl)
        Next
        ' The parts are built first, then added with the Fill panel first and the status bar last.
        ' WinForms docks controls in reverse collection order, so the status bar takes the bottom,
        ' then the header the top, then the left column, and main fills what remains.
        Dim main = BuildMain()
        Dim left = BuildLeft()
        Dim header = BuildHeader()
        Dim statusBar = BuildStatusBar()
        Controls.Add(main)
        Controls.Add(left)
        Controls.Add(header)
        Controls.Add(statusBar)
    End Sub

    ' オッズ一覧と右の列を置く本体。Dock=Top のヘッダーとボトムバーを外した残り全部をこの器が受け取ります。
    Private Function BuildMain() As Control
        ' Outer host for the collapsible top band above the odds grid and side column.
        Dim host As New Panel With {.Dock = DockStyle.Fill, .BackColor = Theme.BgColor}

        ' オッズ一覧と右列（ライブ＋ログ）を入れる内側の器。右列の幅は器の幅に合わせて変える。
        Dim inner As New Panel With {.Dock = DockStyle.Fill}
        ' BuildSide runs before BuildOdds so that _liveTop and _liveBottom already have their
        ' handlers when the grid is built.
        Dim side = BuildSide()
        inner.Controls.Add(BuildOdds())   ' Fill なので残りを埋める
        inner.Controls.Add(side)          ' 器の右に寄る
        ' Keeps the side column at 44% of the inner width, clamped to 420–680. For example, an
        ' inner width of 1200 gives 528, 800 gives 420, and 2000 gives 680.
        AddHandler inner.Resize, Sub() side.Width = Math.Max(420, Math.Min(680, CInt(inner.Width * 0.44)))
        ' Stored in a field so ApplyFold can hide and show it later.
        _topBand = BuildTop()
        host.Controls.Add(inner)          ' Fill は先に追加する
        host.Controls.Add(_topBand)       ' 上端に出走表の帯を置く

        ' 上段を畳む設定の反映。ライブを大きく見せるときは出走表の帯をしまいます。
        _topBand.Visible = Not _settings.Ui.LiveWide
        _foldTop.Text = If(_settings.Ui.LiveWide, "▼ 出走表を戻す", "▲ ライブを大きく")
        Return host
    End Function

#Region "ヘッダー：開催日・次の締切・状態"
    ' ヘッダーは左にアプリ名・開催日・次の締切、右にツールバー（状態・購入・見る・管理）を置く。

    Private Function BuildHeader() As Control
        ' Fixed 70-pixel header. Labels and the picker are placed by absolute coordinates, and
        ' only the toolbar docks right.
        Dim host As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 70,
            .BackColor = Theme.PanelColor,
            .Padding = New Padding(16, 0, 12, 0)
        }
        ' Static title and tagline at the header's left.
        Dim title As New Label With {
            .Text = "ZALRIVAN BOAT",
            .Font = Theme.TitleFont,
            .ForeColor = Theme.AccentColor,
            .AutoSize = True,
            .Location = New Point(16, 8)
        }
        Dim tagline As New Label With {
            .Text = "競艇 リアルタイムオッズ",
            .Font = Theme.SmallFont,
            .ForeColor = Theme.DimColor,
            .AutoSize = True,
            .Location = New Point(19, 38)
        }

        ' 開催日。今開いている日を変える（変わったら監視をその日に付け替えます）。
        _datePicker.Format = DateTimePickerFormat.Custom
        ' The custom format shows the date with an abbreviated weekday.
        _datePicker.CustomFormat = "yyyy/MM/dd (ddd)"
        _datePicker.Font = Theme.UiFont
        _datePicker.Width = 150
        _datePicker.Location = New Point(220, 20)
        ' The value is set before the ValueChanged handler is attached, so this first assignment
        ' does not restart the monitor.
        _datePicker.Value = _clock.Now.Date
        ' Async Sub because the handler must await the restart. Every date change, including the
        ' automatic midnight rollover and outside selections, comes through here.
        AddHandler _datePicker.ValueChanged, Async Sub()
                                                 ' 今日を開いているときだけ、日付が変わったら自動で次の日へ進む。
                                                 _followToday = (_datePicker.Value.Date = _clock.Now.Date)
                                                 ' The restart returns early when the day is
                                                 ' unchanged and the monitor is running.
                                                 Await RestartMonitorAsync(_datePicker.Value.Date)
                                             End Sub
        ' "今日" sets the picker to the server date. ValueChanged fires, and so restarts the
        ' monitor, only if that differs from the current value.
        Dim todayButton As New Button With {
            .Text = "今日",
            .Size = New Size(56, 28),
            .Location = New Point(378, 18)
        }
        Theme.StyleButton(todayButton, Nothing)
        AddHandler todayButton.Click, Sub() _datePicker.Value = _clock.Now.Date

        ' The next-deadline label sits above the large countdown; both are filled by UpdateHeader
        ' each tick.
        _nextLabel.AutoSize = True
        _nextLabel.Font = Theme.UiFont
        _nextLabel.ForeColor = Theme.DimColor
        _nextLabel.Location = New Point(470, 12)
        _countdownLabel.AutoSize = True
        _countdownLabel.Font = Theme.CountdownFont
        _countdownLabel.ForeColor = Theme.TextColor
        _countdownLabel.Location = New Point(466, 30)

        ' 状態・購入・見る・管理のツールバー一行。
        Dim bar As New FlowLayoutPanel With {
            .Dock = DockStyle.Right,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoSize = True,
            .Padding = New Padding(0, 8, 0, 8),
            .BackColor = Theme.PanelColor
        }
        ' The pill shows the monitor state on the left and the balance on the right; clicking the
        ' balance part raises BalanceClicked.
        _toolTip.SetToolTip(_statusPill, "左: 監視の状態。右: テレボートの「購入限度額」（ログインすると自動で取得します。クリックで今すぐ更新）。")
        ' 「購入限度額」をクリックすると今すぐ取り直す。
        AddHandler _statusPill.BalanceClicked, Async Sub()
                                                   ' RefreshBalanceAsync ignores the click if a refresh
                                                   ' is already running.
                                                   Await RefreshBalanceAsync()
                                               End Sub

        ' ライブ中継は開催場を選ぶメニューから開く。
        _liveButton = MakeToolButton(ToolButtonKind.View, "ライブ中継 ▾", AddressOf ShowLiveMenu)

        ' Groups are added left to right: status, purchase, a divider, view, then management. The
        ' management group alone gets a left gap equal to ToolHeadingHeight.
        bar.Controls.Add(ToolGroup("状態", New Control() {_statusPill}, 0))
        ' The buy button opens the buy-ticket window for the selected race or prompts to choose
        ' one.
        bar.Controls.Add(ToolGroup("購入", New Control() {MakeToolButton(ToolButtonKind.Primary, "舟券を買う", AddressOf ShowBuyTicket)}, 0))

        bar.Controls.Add(ToolDivider())

        ' ライブ中継・推移グラフ・レース結果・購入記録。
        bar.Controls.Add(ToolGroup("見る",
                                   New Control() {_liveButton,
                                    MakeToolButton(ToolButtonKind.View, "推移グラフ", New Action(AddressOf ShowGraph)),
                                    MakeToolButton(ToolButtonKind.View, "レース結果", New Action(AddressOf ShowResults)),
                                    MakeToolButton(ToolButtonKind.View, "購入記録", New Action(AddressOf ShowPurchaseHistory))}, 0))
        ' テレボート・ログフォルダ・設定・ライセンス・ヘルプはアプリ全体の管理機能。左を少し空けて区切る。
        bar.Controls.Add(ToolGroup("管理",
                                   New Control() {MakeToolButton(ToolButtonKind.Quiet, "テレボート", AddressOf ShowTeleboat),
                                    MakeToolButton(ToolButtonKind.Quiet, "ログフォルダ", AddressOf OpenLogFolder),
                                    MakeToolButton(ToolButtonKind.Quiet, "設定", AddressOf ShowSettings),
                                    MakeToolButton(ToolButtonKind.Quiet, "ライセンス", AddressOf ShowLicense),
                                    MakeToolButton(ToolButtonKind.Quiet, "ヘルプ", AddressOf ShowHelp)}, ToolHeadingHeight))

        ' All header parts are added at once. Only the toolbar docks; the rest keep their fixed
        ' locations.
        host.Controls.AddRange(New Control() {title, tagline, _datePicker, todayButton, _nextLabel, _countdownLabel, bar})
        Return host
    End Function

    ' 種類（色）を指定して見栄えの共通する小ボタンを作ります（ツールバーの入口）。
    Private Function MakeToolButton(kind As ToolButtonKind, caption As String, onClick As Action) As ToolButton
        ' ToolButton's kind chooses its colour style.
        Dim b As New ToolButton(kind, caption)
        ' The click is wrapped in a lambda so any parameterless Action can be used, including
        ' methods passed through AddressOf.
        AddHandler b.Click, Sub() onClick()
        Return b
    End Function

    ''' <summary>
    ''' Builds a small heading label stacked above a row of controls. leftGap is the left margin of
    ''' the whole group.
    ''' </summary>
    Private Shared Function ToolGroup(title As String, items() As Control, leftGap As Integer) As Control
        Dim group As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoSize = True,
            .Margin = New Padding(leftGap, 0, 10, 0),
            .BackColor = Theme.PanelColor
        }
        ' The heading has a fixed 60×ToolHeadingHeight size and does not grow with its text.
        group.Controls.Add(New Label With {
            .Text = title,
            .AutoSize = False,
            .Size = New Size(60, ToolHeadingHeight),
            .Font = ToolHeadingFont,
            .ForeColor = ColorTranslator.FromHtml("#6F767B"),
            .Margin = New Padding(2, 0, 0, 3)
        })
        ' Inner row holding the group's controls, laid out left to right without wrapping.
        Dim row As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoSize = True,
            .Margin = New Padding(0),
            .BackColor = Theme.PanelColor
        }
        ' Each control gets a 6-pixel right margin except the last, so a group of three buttons
        ' has two 6-pixel gaps and no trailing space.
        For i = 0 To items.Length - 1
            items(i).Margin = New Padding(0, 0, If(i < items.Length - 1, 6, 0), 0)
            row.Controls.Add(items(i))
        Next
        group.Controls.Add(row)
        Return group
    End Function

    ' グループとグループの間の細い縦線（静かに区切る）。
    Private Shared Function ToolDivider() As Control
        ' A 1-pixel-wide line, pushed down 17 pixels so it lines up with the buttons rather than
        ' the headings.
        Return New Panel With {
            .Size = New Size(1, 34),
            .BackColor = ColorTranslator.FromHtml("#2C3237"),
            .Margin = New Padding(0, 17, 10, 0)
        }
    End Function

    ''' <summary>
    ''' Also used as the management group's left gap in BuildHeader.
    ''' </summary>
    Private Const ToolHeadingHeight As Integer = 14      ' 見出しの高さ（ピクセル）
    Private Const ToolHeadingGap As Integer = 3          ' 見出しとボタン列のすき間（ピクセル）

    ' ツールバーの見出し（「状態」「購入」など）の文字サイズ
    Private Shared ReadOnly ToolHeadingFont As Font = New Font("Yu Gothic UI", 7.5F)

#End Region

    ' 左列：開催場の切り替えとレース一覧。
    Private Function BuildLeft() As Control
        ' Fixed 400-pixel left column. The venue strip's maximum width of 380 fits inside its
        ' horizontal padding.
        Dim left As New Panel With {.Dock = DockStyle.Left, .Width = 400, .Padding = New Padding(12, 12, 6, 12), .BackColor = Theme.BgColor}

        ' Dock=Top controls stack in reverse add order, so this label, added last, ends up at the
        ' very top.
        Dim stripTitle As New Label With {.Text = "開催場（クリックで表示・監視の切り替え／右クリックでライブ中継）", .Dock = DockStyle.Top, .Height = 22, .ForeColor = Theme.DimColor, .Font = Theme.SmallFont}
        ' The strip grows and shrinks with its buttons. MaximumSize caps only the width (a height
        ' of 0 means unlimited), so the buttons wrap onto more rows.
        _venueStrip.Dock = DockStyle.Top
        _venueStrip.AutoSize = True
        _venueStrip.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _venueStrip.MaximumSize = New Size(380, 0)
        _venueStrip.Padding = New Padding(0, 0, 0, 6)
        Dim filterBar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 30, .WrapContents = False}
        _hideFinished.Text = "終了したレースを隠す"
        _hideFinished.AutoSize = True
        _hideFinished.ForeColor = Theme.DimColor
        ' The filter starts from the saved setting. Changing it saves the setting and rebuilds the
        ' list at once.
        _hideFinished.Checked = _settings.Ui.HideFinishedRaces
        AddHandler _hideFinished.CheckedChanged, Sub()
                                                     _settings.Ui.HideFinishedRaces = _hideFinished.Checked
                                                     RefreshRaceList()
                                                 End Sub
        _autoFollow.Text = "次の締切に自動で切り替え"
        _autoFollow.AutoSize = True
        _autoFollow.ForeColor = Theme.DimColor
        ' Auto-follow only updates the setting here; AutoFollow reads the checkbox itself on each
        ' tick.
        _autoFollow.Checked = _settings.Ui.AutoFollowNextRace
        AddHandler _autoFollow.CheckedChanged, Sub() _settings.Ui.AutoFollowNextRace = _autoFollow.Checked
        filterBar.Controls.Add(_hideFinished)
        filterBar.Controls.Add(_autoFollow)

        ' レース一覧。
        _raceList.Dock = DockStyle.Fill
        ' The list reads time from the server clock so its finished/remaining display matches the
        ' header.
        _raceList.NowProvider = Function() _clock.Now
        ' Clicks in the list select the race through SelectRace, which ignores reselecting the
        ' current race. Programmatic _raceList.SelectRace calls also land here harmlessly.
        AddHandler _raceList.SelectedRaceChanged,
            Sub(s, e)
                Dim sel = _raceList.SelectedRace
                If sel IsNot Nothing Then SelectRace(sel.Key)
            End Sub
        ' Right-click menus for rows are built on MouseUp in OnRaceListMouseUp. Venue buttons
        ' instead use the shared _venueMenu built in its Opening event.
        AddHandler _raceList.MouseUp, AddressOf OnRaceListMouseUp
        AddHandler _venueMenu.Opening, AddressOf OnVenueMenuOpening

        ' The list is added first so it fills the space left after the three Top-docked controls.
        left.Controls.Add(_raceList)
        left.Controls.Add(filterBar)
        left.Controls.Add(_venueStrip)
        left.Controls.Add(stripTitle)
        Return left
    End Function

    ' 上段バンド：レース名と出走表の一段。
    Private Function BuildTop() As Control
        ' 186-pixel band holding the title bar and the racer strip. ApplyFold hides it whole.
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 186, .Padding = New Padding(6, 12, 12, 8), .BackColor = Theme.BgColor}

        Dim content As New Panel With {.Dock = DockStyle.Fill}

        ' The title, meta text and live button share one 34-pixel bar.
        Dim titleBar As New Panel With {.Dock = DockStyle.Top, .Height = 34}
        _raceTitle.Font = Theme.HeadingFont
        _raceTitle.ForeColor = Theme.TextColor
        _raceTitle.AutoSize = True
        _raceTitle.Location = New Point(0, 4)
        _raceTitle.Text = "レースを選んでください"
        _raceMeta.Font = Theme.UiFont
        _raceMeta.ForeColor = Theme.DimColor
        _raceMeta.AutoSize = True
        ' Initial position only; the SizeChanged handler below keeps the meta text 16 pixels right
        ' of the title whatever its length.
        _raceMeta.Location = New Point(180, 9)
        ' その場のライブを開く小ボタン（選択中のレースの場の中継）。
        _liveRaceButton.Text = "▶ ライブ"
        _liveRaceButton.Size = New Size(92, 28)
        _liveRaceButton.Dock = DockStyle.Right
        ' Hidden until ShowRaceHeader has a race, so the click handler normally has a selected
        ' race.
        _liveRaceButton.Visible = False
        Theme.StyleButton(_liveRaceButton, Theme.AccentColor)
        _toolTip.SetToolTip(_liveRaceButton, "このレースの場のライブ中継・リプレイを開く（BOATCAST）")
        AddHandler _liveRaceButton.Click, Sub()
                                              ' Opens the selected race's venue stream in the
                                              ' external browser, not in the side panels.
                                              If _selectedRace.HasValue Then OpenLive(_selectedRace.Value.Jcd)
                                          End Sub
        titleBar.Controls.Add(_raceTitle)
        titleBar.Controls.Add(_raceMeta)
        titleBar.Controls.Add(_liveRaceButton)
        ' Keeps the meta text next to the title as the title's AutoSize width changes.
        AddHandler _raceTitle.SizeChanged, Sub() _raceMeta.Left = _raceTitle.Right + 16

        _racerStrip.Dock = DockStyle.Top
        ' The racer strip asks for photos through GetPhotoImage, which decodes and caches them by
        ' toban.
        _racerStrip.Height = 132
        _racerStrip.PhotoProvider = AddressOf GetPhotoImage
        ' Added before titleBar so the title bar docks at the very top and the strip sits under
        ' it.
        content.Controls.Add(_racerStrip)
        content.Controls.Add(titleBar)
        top.Controls.Add(content)
        Return top
    End Function

#Region "オッズ一覧（中央）"

    ' オッズ一覧：上に券種タブ、中にオッズ一覧、下にオッズの状態。
    Private Function BuildOdds() As Control
        ' Central area with bet-type tabs on top, a status line at the bottom and the grid filling
        ' the rest.
        Dim odds As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(6, 0, 6, 12), .BackColor = Theme.BgColor}

        _betTabs.Dock = DockStyle.Top
        _betTabs.Height = 36
        _betTabs.WrapContents = False
        ' One button-style radio per bet type, all in one FlowLayoutPanel, so checking one
        ' unchecks the others.
        For Each bt In BetTypeInfo.AllBetTypes
            Dim rb As New RadioButton()
            rb.Text = BetTypeInfo.DisplayName(bt)
            ' The BetType is kept in Tag and read back when the tab becomes checked.
            rb.Tag = bt
            rb.Appearance = Appearance.Button
            rb.FlatStyle = FlatStyle.Flat
            rb.Size = New Size(84, 30)
            rb.TextAlign = ContentAlignment.MiddleCenter
            rb.Margin = New Padding(0, 0, 6, 0)
            rb.Font = Theme.UiFontBold
            ' Checked is set before the CheckedChanged handler is attached, so building the tabs
            ' does not call RefreshOdds.
            rb.Checked = (bt = _selectedBetType)
            rb.Cursor = Cursors.Hand
            rb.FlatAppearance.BorderColor = Theme.BorderColor
            rb.FlatAppearance.CheckedBackColor = Theme.RaisedColor
            rb.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
            UpdateTabColors(rb)
            ' CheckedChanged fires on both the tab losing and the tab gaining the check. Both
            ' repaint, but only the newly checked one changes the bet type, saves it and refreshes
            ' the grid.
            AddHandler rb.CheckedChanged,
                Sub(s, e)
                    UpdateTabColors(rb)
                    If rb.Checked Then
                        _selectedBetType = CType(rb.Tag, BetType)
                        _settings.Ui.SelectedBetType = _selectedBetType
                        RefreshOdds()
                    End If
                End Sub
            _betTabs.Controls.Add(rb)
        Next

        _gridInfo.Dock = DockStyle.Bottom
        _gridInfo.Height = 24
        _gridInfo.ForeColor = Theme.DimColor
        _gridInfo.Font = Theme.SmallFont
        _gridInfo.TextAlign = ContentAlignment.MiddleLeft
        _grid.Dock = DockStyle.Fill
        ' A double-click anywhere in the grid opens the graph for the selected race and current
        ' rows.
        AddHandler _grid.CellDoubleClick, Sub(s, e) ShowGraph()
        ' The context menu's items are rebuilt each time it opens, in OnGridMenuOpening.
        _grid.ContextMenuStrip = _gridMenu
        AddHandler _gridMenu.Opening, AddressOf OnGridMenuOpening

        ' The grid is added first so it fills between the Top tabs and the Bottom info line.
        odds.Controls.Add(_grid)
        odds.Controls.Add(_gridInfo)
        odds.Controls.Add(_betTabs)
        Return odds
    End Function

    ' 券種タブの選択状態を目で分かる色にします（選択中はアクセントの縁取りを付ける）。
    Private Shared Sub UpdateTabColors(rb As RadioButton)
        ' Selected tabs get a raised background, accent text and an accent border; the others
        ' blend into the panel.
        rb.BackColor = If(rb.Checked, Theme.RaisedColor, Theme.PanelColor)
        rb.ForeColor = If(rb.Checked, Theme.AccentColor, Theme.DimColor)
        rb.FlatAppearance.BorderColor = If(rb.Checked, Theme.AccentColor, Theme.BorderColor)
    End Sub

#End Region

    Private Function BuildSide() As Control
        ' The 640-pixel starting width is replaced by the inner panel's Resize handler in
        ' BuildMain.
        Dim side As New Panel With {.Dock = DockStyle.Right, .Width = 640, .Padding = New Padding(6, 0, 12, 12), .BackColor = Theme.BgColor}

        ' ログ：右列の残りを埋める。
        Dim logTitle As New Label With {.Text = "ログ", .Dock = DockStyle.Top, .Height = 22, .ForeColor = Theme.DimColor, .Font = Theme.SmallFont, .TextAlign = ContentAlignment.BottomLeft}
        ' The log box fills whatever height the live panels leave; AppendLog keeps its text
        ' bounded.
        _logBox.Dock = DockStyle.Fill
        _logBox.Multiline = True
        _logBox.ReadOnly = True
        _logBox.ScrollBars = ScrollBars.Vertical
        _logBox.WordWrap = True
        Theme.StyleTextBox(_logBox)
        _logBox.Font = Theme.SmallFont

        ' ライブ中継の操作行。
        _autoLive.Text = "締切になったレースのライブに自動で切り替える（上が最新・音は上だけ）"
        _toolTip.SetToolTip(_autoLive, "チェックあり: 次のレースが締切になると、そのレースを上に映し、上に映していたレースを下へ移します。" & Environment.NewLine &
                                              "チェックなし: 上下それぞれの会場を、自分で選びます（「映さない」を選んだ画面は畳みます）。")
        _autoLive.AutoSize = True
        _autoLive.Location = New Point(0, 4)
        _autoLive.ForeColor = Theme.DimColor
        _autoLive.Font = Theme.SmallFont
        ' Auto mode starts from the saved setting. Toggling it saves the setting and re-plans both
        ' live panels through ApplyAutoLive.
        _autoLive.Checked = _settings.Ui.AutoLive
        AddHandler _autoLive.CheckedChanged,
            Sub()
                _settings.Ui.AutoLive = _autoLive.Checked
                ApplyAutoLive()
            End Sub
        ' 上段（出走表）を畳むボタン（LiveWide）。
        _foldTop.Size = New Size(138, 22)
        _foldTop.Dock = DockStyle.Right
        Theme.StyleButton(_foldTop, Nothing)
        _foldTop.Font = Theme.SmallFont
        _toolTip.SetToolTip(_foldTop, "上の出走表を畳んで、ライブ映像を大きくします（もう一度押すと戻ります）")
        AddHandler _foldTop.Click,
            Sub()
                ' The setting is flipped first because ApplyFold reads it to decide visibility and
                ' the button caption.
                _settings.Ui.LiveWide = Not _settings.Ui.LiveWide
                ApplyFold()
            End Sub
        Dim liveBar As New Panel With {.Dock = DockStyle.Top, .Height = 26}
        liveBar.Controls.Add(_autoLive)
        liveBar.Controls.Add(_foldTop)
        ' Kept in a field so LayoutLive can subtract its height.
        _liveBar = liveBar

        ' 上段（音あり）・下段（音なし）。同じ部品を2つ置き、入れ替えて使う。
        For Each lp In {_liveTop, _liveBottom}
            lp.Dock = DockStyle.Top
            ' Each panel's open-in-browser action goes through OpenLive, and so through OpenUrl's
            ' logging and error handling.
            lp.OpenInBrowser = AddressOf OpenLive
            ' Manual mode is the inverse of the auto-live checkbox; ApplyAutoLive keeps the two in
            ' step later.
            lp.ManualMode = Not _settings.Ui.AutoLive
            ' Panel log messages are appended directly without PostToUi, so this handler assumes
            ' the panels raise them on the UI thread.
            AddHandler lp.LogMessage, Sub(s, msg) AppendLog(_clock.Now, msg)
            AddHandler lp.SwapRequested, Sub() OnLiveSwap()
            AddHandler lp.VenueSelected, Sub() OnLiveVenueSelected()
            ' 購入情報の行数が変わったら動画の高さを割り直す。
            AddHandler lp.BetsHeightChanged, Sub() LayoutLive()
        Next

        ' ライブ動画の高さは LayoutLive で割り振る（スクロールは出しません）。
        AddHandler side.Resize, Sub() LayoutLive()
        ' Reverse add order makes the stack from the top: live bar, top panel, bottom panel, log
        ' title, then the log filling the remainder.
        side.Controls.Add(_logBox)
        side.Controls.Add(logTitle)
        side.Controls.Add(_liveBottom)
        side.Controls.Add(_liveTop)
        side.Controls.Add(liveBar)
        Return side
    End Function

    ' 上段を畳むかどうかの反映。
    Private Sub ApplyFold()
        ' Read from settings so the fold button and the constructor-time setup stay consistent.
        Dim wide = _settings.Ui.LiveWide
        ' Null-checked because the band is created in BuildMain.
        If _topBand IsNot Nothing Then _topBand.Visible = Not wide
        _foldTop.Text = If(wide, "▼ 出走表を戻す", "▲ ライブを大きく")
        ' Re-splits the live video heights after the band shows or hides.
        LayoutLive()
    End Sub

#Region "ステータスバー（最下段の一行）"

    ''' <summary>
    ''' 画面の最下段に置く一行（通信の合計、PC時計のずれ、保存先、バージョン）。
    ''' </summary>
    Private Function BuildStatusBar() As Control
        ' The status strip docks at the bottom by default.
        Dim bar As New StatusStrip With {.BackColor = Theme.PanelColor, .ForeColor = Theme.DimColor, .SizingGrip = False}
        For Each item In {_statusRequests, _statusClock, _statusDir}
            item.ForeColor = Theme.DimColor
            item.Margin = New Padding(8, 3, 16, 2)
        Next
        ' Spring makes the save-folder label take the spare width, pushing the version text to the
        ' far right.
        _statusDir.Spring = True
        _statusDir.TextAlign = ContentAlignment.MiddleRight
        ' Shows the log directory read at startup. Changing it in settings takes effect only after
        ' restart, so this text is not updated.
        _statusDir.Text = $"保存先: {_settings.LogDirectory}"
        _statusVersion.ForeColor = Theme.DimColor
        _statusVersion.Margin = New Padding(16, 3, 8, 2)
        _statusVersion.ToolTipText = "クリックで新しいバージョンを確認・更新"
        ' Clicking the version either offers an update already found or runs a check that reports
        ' its outcome in dialogs.
        AddHandler _statusVersion.Click, Async Sub()
                                             Await OnVersionClickedAsync()
                                         End Sub
        bar.ShowItemToolTips = True
        bar.Items.AddRange(New ToolStripItem() {_statusRequests, _statusClock, _statusDir, _statusVersion})
        Return bar
    End Function

#End Region

#End Region   ' レイアウト

#Region "ライフサイクル"

    Protected Overrides Sub OnShown(e As EventArgs)
        ' Everything below needs a created window handle, so it runs here and not in the
        ' constructor.
        MyBase.OnShown(e)
        ' Windows の明るいスクロールバーを消す。
        For Each c In {CType(_raceList, Control), _grid, _logBox}
            Theme.UseDarkScrollbars(c)
        Next
        AppendLog(_clock.Now, $"ZalriVan Boat を起動しました。ログの保存先: {_settings.LogDirectory}")
        ' The monitor and collector start on the picker's date, which the header set to the server
        ' date.
        _monitor.Start(_datePicker.Value.Date)
        _resultsCollector.Start(_datePicker.Value.Date)     ' レース結果を集め始める
        ' The timer starts only after the monitor does, so the first tick already sees a running
        ' monitor.
        _uiTimer.Start()
        ' Its task is not awaited: the update check and balance read continue in the background
        ' while the window is usable.
        RunStartupChecksAsync()
    End Sub

    ' ウィンドウの位置・大きさを設定に書き、設定を保存する。保存できなくても終了は止めない。
    Private Sub SaveWindowSettings()
        ' The maximized flag is saved separately from the bounds.
        _settings.Ui.Maximized = (WindowState = FormWindowState.Maximized)
        ' When the window is maximized or minimized, RestoreBounds gives the normal-state
        ' rectangle, so the saved size is the one to restore to.
        Dim rect = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
        ' Stored as "x,y,width,height", the format RestoreWindowBounds parses.
        _settings.Ui.WindowBounds = String.Format("{0},{1},{2},{3}", rect.X, rect.Y, rect.Width, rect.Height)
        Try
            ' IO and access failures are swallowed so closing or restarting is never blocked by an
            ' unwritable settings file.
            SettingsStore.Save(_settings, Nothing)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    ' 前回のウィンドウの位置・大きさを戻す（どの画面にも掛からない位置なら既定のまま）。
    Private Sub RestoreWindowBounds()
        ' Expects exactly four comma-separated integers. An empty string splits into one part, so
        ' a missing value keeps the default position.
        Dim parts = _settings.Ui.WindowBounds.Split({","c}, StringSplitOptions.None)
        If parts.Length = 4 Then
            Dim values(3) As Integer
            ' All four parts must parse; any failure leaves the centred default.
            If Enumerable.Range(0, 4).All(Function(i) Integer.TryParse(parts(i), values(i))) Then
                Dim rect As New Rectangle(values(0), values(1), values(2), values(3))
                ' The saved rectangle is used only if it overlaps the working area of some current
                ' screen, so a window saved on a now-missing monitor reopens centred.
                If Screen.AllScreens.Any(Function(sc) sc.WorkingArea.IntersectsWith(rect)) Then
                    StartPosition = FormStartPosition.Manual
                    Bounds = rect
                End If
            End If
        End If
        ' Maximizing after the bounds are set means un-maximizing later returns to the saved
        ' rectangle.
        If _settings.Ui.Maximized Then
            WindowState = FormWindowState.Maximized
        End If
    End Sub

    ' 他スレッドからの処理を UI スレッドへ渡す（画面が閉じていれば捨てる）。
    Private Sub PostToUi(action As Action)
        ' Posting needs a live window handle. Before the handle exists or after disposal, the
        ' action is dropped.
        If Not IsDisposed AndAlso IsHandleCreated Then
            Try
                ' BeginInvoke queues the action and returns at once, so background threads never
                ' wait on the UI.
                BeginInvoke(action)
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on the monitor's thread, so it only posts a closure that sets flags.
    ''' </summary>
    Private Sub OnOddsUpdated(sender As Object, e As OddsUpdatedEventArgs)
        PostToUi(Sub()
                     ' Any race's odds may change its row in the list, but only the selected
                     ' race's update forces a grid redraw.
                     _listDirty = True
                     If _selectedRace.HasValue AndAlso e.Race = _selectedRace.Value Then
                         _oddsDirty = True
                     End If
                 End Sub)
    End Sub

    ' 0.5 秒ごと：届いた更新をまとめて画面に反映する。
    Private Sub OnUiTick(sender As Object, e As EventArgs)
        Dim now = _clock.Now
        ' A schedule change takes priority: venue buttons and the list are rebuilt at once.
        ' Otherwise the list is rebuilt for odds changes no more often than every two seconds,
        ' e.g. after refreshing at 10:00:00 the next rebuild is the first tick after 10:00:02.
        If _scheduleDirty Then
            _scheduleDirty = False
            RefreshVenueStrip()
            RefreshRaceList()
        ElseIf _listDirty AndAlso now - _lastListRefresh > TimeSpan.FromSeconds(2) Then
            RefreshRaceList()
        Else
            ' With nothing to rebuild, the list is still repainted each tick so its time-dependent
            ' display keeps moving.
            _raceList.Invalidate()
        End If
        ' Odds and racer changes share one RefreshOdds, since it redraws both the racer strip and
        ' the grid.
        If _oddsDirty OrElse _racerDirty Then
            _oddsDirty = False
            _racerDirty = False
            RefreshOdds()
        End If
        ' 今日を開いているときは、朝 6 時を過ぎて日付が変わっていたら次の日へ進む。
        If _followToday AndAlso now.Hour >= 6 Then
            ' Rolls forward only when the server date is later than the picker's day. Setting the
            ' picker raises ValueChanged, which restarts monitoring and keeps _followToday True
            ' because the new value equals today.
            If now.Date > _datePicker.Value.Date Then
                AppendLog(now, "日付が変わったので、今日の開催に切り替えます。")
                _datePicker.Value = now.Date
            End If
        End If
        ' A pending outside selection waits until the monitor has loaded that race. It is cleared
        ' before the call, and SelectRaceFromOutside may set it again if still needed.
        If _pendingSelect.HasValue AndAlso _monitor.GetRace(_pendingSelect.Value) IsNot Nothing Then
            Dim key = _pendingSelect.Value
            _pendingSelect = Nothing
            SelectRaceFromOutside(key)
        End If
        ' Order matters: the selection may move first, then live panels, header and meta text all
        ' use the same now.
        AutoFollow(now)
        UpdateLive(now)
        UpdateHeader(now)
        UpdateRaceMeta(now)
        _statusRequests.Text = $"通信 {_client.RequestCount:#,0} 回（エラー {_client.ErrorCount}）"
        ' The clock offset is shown with an explicit sign and one decimal, e.g. an offset of 1.25
        ' s shows "+1.3" and zero shows "0.0".
        _statusClock.Text = If(_clock.IsSynced, $"PC時計のずれ {_clock.Offset.TotalSeconds:+0.0;-0.0;0.0} 秒（補正済み）", "時刻補正: 未取得")
        UpdateVersionStatus(now)
        ' Checked every tick, but the guard stops a second recheck from starting while one is
        ' waiting. The returned task is not awaited.
        If Not _licenseRechecking AndAlso LicenseManager.PassedExpiry(now) Then
            RecheckLicenseAsync()
        End If
    End Sub

    ' 開催日を変えたとき、監視と結果の収集をその日に付け替えて、画面を空にする。
    Private Async Function RestartMonitorAsync(day As Date) As Task
        ' Returns early if the monitor already runs for that day, such as when a pending selection
        ' sets the picker to the date already shown.
        If day = _monitor.RaceDate AndAlso _monitor.IsRunning Then Return
        ' Both background workers are stopped before any state is cleared, so no late update
        ' refers to the old day.
        Await _monitor.StopAsync()
        Await _resultsCollector.StopAsync()
        ' The selection and live swap state are cleared, and the manual live layout is set to be
        ' restored again from settings.
        _selectedRace = Nothing
        _liveSwappedAt = Nothing
        _liveRestorePending = True
        _monitor.FocusRace = Nothing
        _raceList.SetRaces(Array.Empty(Of RaceInfo)())
        _venueStripKey = ""
        ' The venue buttons are disposed, not just removed, and the strip key is cleared, so the
        ' new day's venues rebuild the strip from scratch.
        For Each old In _venueStrip.Controls.Cast(Of Control)().ToList()
            old.Dispose()
        Next
        _venueStrip.Controls.Clear()
        ' The header, racer strip and grid are blanked so no data from the previous day stays on
        ' screen.
        ShowRaceHeader(Nothing)
        _grid.SetRows(New List(Of OddsRow)())
        _gridInfo.Text = ""
        ' Restarted on the new day. The schedule event that follows will rebuild the venue strip
        ' and list.
        _monitor.Start(day)
        _resultsCollector.Start(day)
    End Function

    ' 監視・結果の収集・テレボートのブラウザを片付けてから終わる。
    Protected Overrides Async Sub OnFormClosing(e As FormClosingEventArgs)
        ' The base call runs first, so other FormClosing handlers or owned windows can already
        ' have cancelled the close.
        MyBase.OnFormClosing(e)
        ' The second Close() after cleanup comes through here with _shutdownDone set and is
        ' allowed to finish.
        If _shutdownDone Then Return   ' 片付けたあとの終了はそのまま通す
        ' An owned window (a purchase in progress) or a handler refused the close: everything
        ' keeps running.
        If e.Cancel Then Return
        ' The close is cancelled before the first Await. The Async Sub returns to WinForms at that
        ' point, so without this the form would close while the services were still stopping.
        e.Cancel = True
        ' The timer is stopped first so no tick touches services that are being stopped.
        _uiTimer.Stop()
        SaveWindowSettings()
        Try
            Await _monitor.StopAsync()
            Await _resultsCollector.StopAsync()
            ' The browser is closed last, after the monitor and results collector.
            Await _teleboat.CloseAsync()
        Catch ex As Exception
            ' 片付けに失敗しても終了は続ける。
        End Try
        ' Disposed outside the Try, after every stop attempt has finished or failed.
        _client.Dispose()
        _shutdownDone = True
        ' Triggers OnFormClosing again, which now passes straight through.
        Close()    ' 片付けが済んだので閉じ直す
    End Sub

#End Region

#Region "更新・ライセンス・残高"

    Private Sub UpdateVersionStatus(now As Date)
        ' Version text is rebuilt every tick from the current time and compared before assignment,
        ' so the control is touched only on change.
        Dim text = AppUpdate.VersionText(now)
        Dim fore = Theme.DimColor
        ' An available update outranks the near-expiry warning for the text colour.
        If _updateResult IsNot Nothing AndAlso _updateResult.IsNewer Then
            text &= $"　★新しいバージョン {AppVersion.ToDisplay(_updateResult.LatestVersion)} があります（クリックで更新）"
            fore = Theme.AccentColor
        ElseIf LicenseManager.IsNearExpiry(now) Then
            fore = Theme.AmberColor
        End If
        If _statusVersion.Text <> text Then _statusVersion.Text = text
        If _statusVersion.ForeColor <> fore Then _statusVersion.ForeColor = fore
    End Sub

    ''' <summary>
    ''' 更新を確かめる。新しいバージョンがあれば更新を勧める。
    ''' 自動の確認（<paramref name="userInitiated"/> = False）では、失敗や「最新です」をダイアログに出さない。
    ''' </summary>
    Private Async Function CheckForUpdateAsync(userInitiated As Boolean) As Task
        ' Flags are read and written only on the UI thread between awaits, so this guard is enough
        ' to stop overlapping checks.
        If _updateChecking Then Return
        _updateChecking = True
        Dim checkFailure As String = Nothing
        Try
            ' Only exceptions that AppUpdate.IsCheckFailure accepts are reported as failures;
            ' others propagate.
            _updateResult = Await AppUpdate.CheckAsync(Threading.CancellationToken.None)
        Catch ex As Exception When AppUpdate.IsCheckFailure(ex)
            checkFailure = ex.Message
        Finally
            ' The guard is released in Finally so a failed check does not block later clicks.
            _updateChecking = False
        End Try
        ' The window may have closed during the network wait; dialogs and logging are skipped
        ' then.
        If IsDisposed Then Return
        If checkFailure IsNot Nothing Then
            AppendLog(_clock.Now, $"新しいバージョンを確認できませんでした（{checkFailure}）。")
            If userInitiated Then MessageBox.Show(Me, $"新しいバージョンを確認できませんでした。{Environment.NewLine}{checkFailure}", "ZalriVan Boat", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf Not _updateResult.IsNewer Then
            If userInitiated Then MessageBox.Show(Me, $"お使いのバージョン（{AppVersion.ToDisplay(AppUpdate.CurrentVersion)}）が最新です。", "ZalriVan Boat", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            AppendLog(_clock.Now, $"新しいバージョン {AppVersion.ToDisplay(_updateResult.LatestVersion)} が公開されています" &
                      $"（今のバージョン: {AppVersion.ToDisplay(_updateResult.CurrentVersion)}）。")
            OfferUpdate()
        End If
    End Function

    ' バージョン表示のクリック：新しいバージョンが分かっていればすぐ更新を勧め、なければ確かめる。
    Private Async Function OnVersionClickedAsync() As Task
        If _updateResult IsNot Nothing AndAlso _updateResult.IsNewer Then
            OfferUpdate()
            Return
        End If
        Await CheckForUpdateAsync(True)
    End Function

    Private Sub OfferUpdate()
        ' An update is refused while a purchase is running and must be started again from the
        ' version text.
        If _purchase.IsBusy Then
            MessageBox.Show(Me, "購入の処理中です。終わってから、画面下のバージョン表示をクリックして更新してください。", "ZalriVan Boat",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf AppUpdate.OfferAndInstall(Me, _updateResult) Then
            AppendLog(_clock.Now, "更新を適用しました。再起動します。")
            Program.RestartAfterUpdate = True
            Close()     ' 一度閉じてから再起動する
        Else
            AppendLog(_clock.Now, "更新はあとからでもできます（画面下のバージョン表示をクリック）。")
        End If
    End Sub

    Private Sub ShowLicense()
        ' Opened modally in its non-enforcing mode; compare RecheckLicenseAsync, which passes
        ' True.
        Using form = New LicenseForm(_settings, False)
            form.ShowDialog(Me)
        End Using
    End Sub

    ' ライセンスの期限を過ぎたら確かめ直す。使えなければライセンス画面を出し、閉じられたら終了する。
    Private Async Function RecheckLicenseAsync() As Task
        ' Set before the first await so the next timer tick sees it.
        _licenseRechecking = True
        Try
            Dim decision = Await LicenseManager.CheckAsync(_settings, Threading.CancellationToken.None)
            ' Settings are saved after every check, before the disposed test, so the check result
            ' persists even if the window has closed.
            SettingsStore.Save(_settings, Nothing)
            If IsDisposed Then Return
            If decision.Allowed Then
                AppendLog(_clock.Now, $"ライセンスを確かめました（{LicenseManager.StatusText(_clock.Now)}）。")
                Return
            End If
            AppendLog(_clock.Now, $"[注意] ライセンスの期限が過ぎました: {decision.Message}")
            Using form = New LicenseForm(_settings, True)
                ' In the blocking mode, anything but OK closes the main window through the normal
                ' shutdown.
                If form.ShowDialog(Me) <> DialogResult.OK Then
                    Close()
                End If
            End Using
        Finally
            ' Cleared in Finally; if the license stays expired, a later tick can start another
            ' check.
            _licenseRechecking = False
        End Try
    End Function

    ' テレボートにログインして購入限度額を取り直す（ログイン情報がなければ「未ログイン」）。
    Private Async Function RefreshBalanceAsync() As Task
        ' Guards against overlapping refreshes from startup and repeated clicks on the pill.
        If _balanceRefreshing Then Return
        _balanceRefreshing = True
        Try
            Dim credentials = ReadTeleboatCredentials()
            ' Missing or incomplete credentials show "未ログイン" and never open the browser.
            If credentials Is Nothing OrElse Not credentials.IsComplete Then
                SetBalanceText("未ログイン", Theme.DimColor)
                Return
            End If
            SetBalanceText("確認中…", Theme.DimColor)
            ' ShowBalance chooses between failure, balance and no-balance text from the snapshot.
            ShowBalance(Await _teleboat.ReadAccountAsync(credentials, False))
        Catch ex As Exception
            AppendLog(_clock.Now, $"[テレボート] [注意] 購入可能額を確認できませんでした: {ex.Message}")
            SetBalanceText("取得失敗", Theme.RedColor)
        Finally
            _balanceRefreshing = False
        End Try
    End Function

    ' 購入記録の画面から呼ぶ：テレボートの口座情報を読み、残高欄も更新する。
    Private Async Function FetchTeleboatAccountAsync() As Task(Of TeleboatAccountSnapshot)
        ' Passed as a delegate to the purchase history window. Without usable credentials it
        ' returns a new default snapshot without touching the balance pill.
        Dim credentials = ReadTeleboatCredentials()
        If credentials Is Nothing OrElse Not credentials.IsComplete Then
            Return New TeleboatAccountSnapshot()
        End If
        ' Unlike RefreshBalanceAsync, this passes True and does not catch exceptions; failures
        ' reach the history window.
        Dim snap = Await _teleboat.ReadAccountAsync(credentials, True)
        ShowBalance(snap)
        Return snap
    End Function

    ' 起動直後：更新を確かめ、再起動しないなら残高を取る。
    Private Async Function RunStartupChecksAsync() As Task
        ' The balance is read only after the update check, and skipped if an update has already
        ' started a restart or the window closed.
        Await CheckForUpdateAsync(False)
        If IsDisposed OrElse Program.RestartAfterUpdate Then Return
        Await RefreshBalanceAsync()
    End Function

#End Region

#Region "開催場一覧"

    ' 左パネルの開催場ボタンを作り直します（開催場の顔ぶれが変わったときだけ）。
    Private Sub RefreshVenueStrip()
        ' Sorted by code so the key is stable regardless of the order the monitor returns venues
        ' in.
        Dim venues = _monitor.GetVenues().OrderBy(Function(v) v.Jcd).ToList()
        ' E.g. venues with codes 1, 5 and 9 give the key "1,5,9". Checkbox changes do not alter
        ' the key, so the strip is only rebuilt when the set of venues changes.
        Dim key = String.Join(",", venues.Select(Function(v) v.Jcd))
        If key = _venueStripKey Then Return
        _venueStripKey = key

        ' Layout is suspended while many buttons are replaced, then resumed once at the end.
        _venueStrip.SuspendLayout()
        ' The old buttons are disposed, so their handles and handlers do not pile up.
        For Each old In _venueStrip.Controls.Cast(Of Control)().ToList()
            old.Dispose()
        Next
        _venueStrip.Controls.Clear()
        For Each v In venues
            ' An empty grade or "一般" adds nothing; any other grade is appended after a space.
            Dim grade = If(v.Grade = "" OrElse v.Grade = "一般", "", " " & v.Grade)
            ' The venue code is kept in Tag and read back with CInt by the style, toggle and menu
            ' code.
            Dim cb As New CheckBox With {
                .Text = v.Name & grade,
                .Tag = v.Jcd,
                .Appearance = Appearance.Button,
                .FlatStyle = FlatStyle.Flat,
                .AutoSize = False,
                .Size = New Size(88, 28),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Margin = New Padding(0, 0, 4, 4),
                .Font = Theme.SmallFont,
                .Checked = _settings.Monitor.IsVenueEnabled(v.Jcd),
                .Cursor = Cursors.Hand
            }
            ' Tooltip parts that are blank after trimming are dropped. The right-click hint is
            ' always added, on its own line when there is other text.
            Dim tipParts = {v.Title, v.TimeZoneLabel, String.Join("・", v.Tags), $"{v.PeriodText} {v.DayText}"}
            Dim tip = String.Join(" / ", tipParts.Where(Function(s) s.Trim() <> ""))
            _toolTip.SetToolTip(cb, tip & If(tip = "", "", Environment.NewLine) & "右クリック：ライブ中継を開く")
            ' All venue buttons share one context menu; OnVenueMenuOpening finds which button
            ' opened it through SourceControl.
            cb.ContextMenuStrip = _venueMenu
            StyleVenueToggle(cb)
            AddHandler cb.CheckedChanged,
                Sub(s, e)
                    StyleVenueToggle(cb)
                    OnVenueToggled()
                End Sub
            _venueStrip.Controls.Add(cb)
        Next
        _venueStrip.ResumeLayout()
    End Sub

    ' 会場ボタンの色味は会場ごとに固定（Theme.VenueColor）。縁取りは監視中だけ会場色にする。
    ' 監視している場（Checked）の地は会場色を薄く混ぜた「点灯」色、外している場は背景に溶かしてテキストも暗くし、
    ' 監視していないことが色味で分かるようにします。
    Private Shared Sub StyleVenueToggle(cb As CheckBox)
        ' Tag holds the venue code, which picks the venue's fixed colour.
        Dim tone = Theme.VenueColor(CInt(cb.Tag))
        cb.FlatAppearance.BorderColor = If(cb.Checked, tone, Theme.BorderColor)
        ' CheckedBackColor matches the checked BackColor, so the Flat style does not swap in a
        ' different checked colour.
        cb.FlatAppearance.CheckedBackColor = Theme.Blend(Theme.PanelColor, tone, 0.25)
        cb.BackColor = If(cb.Checked, Theme.Blend(Theme.PanelColor, tone, 0.25),
                                      Theme.PanelColor)
        cb.ForeColor = If(cb.Checked, Theme.TextColor, Theme.FaintColor)
    End Sub

    Private Sub OnVenueToggled()
        ' Rebuilds the enabled set from every button's current state, not just the one clicked.
        Dim cbs = _venueStrip.Controls.OfType(Of CheckBox).ToList()
        Dim enabled = cbs.Where(Function(c) c.Checked).Select(Function(c) CInt(c.Tag)).ToList()
        _settings.Monitor.EnabledVenues.Clear()
        ' With every button checked, the set is left empty, which per the rule below enables all
        ' venues. With three of five checked, it holds exactly those three codes.
        If enabled.Count < cbs.Count Then _settings.Monitor.EnabledVenues.UnionWith(enabled)
        ' With every button unchecked the set holds only 0, which is no venue, since an empty
        ' set would enable them all.
        If enabled.Count = 0 Then _settings.Monitor.EnabledVenues.Add(0)
        ' レース一覧は「監視する開催場」だけ。場を外すと、その場のレースは一覧から外れます。
        RefreshRaceList()
    End Sub

#End Region

#Region "レース一覧"

    ''' <summary>
    ''' The race list's filter: enabled venues only, with finished races optionally hidden, but the
    ''' selected race always kept.
    ''' </summary>
    Private Function VisibleRaces(now As Date) As List(Of RaceInfo)
        Return _monitor.GetRaces() _
            .Where(Function(r)
                       If Not _settings.Monitor.IsVenueEnabled(r.Key.Jcd) Then Return False
                       ' 選んでいるレースは終了していても残す。
                       If _selectedRace IsNot Nothing AndAlso r.Key = _selectedRace.Value Then Return True
                       If Not _hideFinished.Checked Then Return True
                       ' A race counts as finished when its sales are closed or its deadline is
                       ' more than one minute past. E.g. a deadline of 14:30 stays visible until
                       ' just before 14:31:00 and is hidden from then on.
                       Return r.Status <> RaceSaleStatus.Closed AndAlso r.Deadline.AddMinutes(1) > now
                   End Function) _
            .ToList()
    End Function

    Private Sub RefreshRaceList()
        ' The flag and timestamp are reset first so OnUiTick's two-second throttle counts from
        ' this rebuild.
        _listDirty = False
        _lastListRefresh = _clock.Now
        _raceList.SetRaces(VisibleRaces(_lastListRefresh))
    End Sub

    ' 「次の締切に自動で切り替え」がオンのあいだ、選んでいるレースの締切から 90 秒過ぎたら次の締切のレースへ移る。
    ' 締切を過ぎたレースを自分で選んだときは動かない。
    Private Sub AutoFollow(now As Date)
        ' With a selected race, the selection moves only when that race was live when chosen and
        ' its deadline is at least 90 seconds past. E.g. a deadline of 15:00 holds until 15:01:30.
        ' With no selection, it waits until the monitor's first load is complete.
        If Not _autoFollow.Checked Then Return
        If _selectedRace.HasValue Then
            If Not _selectedWasLive Then Return
            ' If the selected race is no longer known to the monitor, the deadline check is
            ' skipped and the selection moves on.
            Dim current = _monitor.GetRace(_selectedRace.Value)
            If current IsNot Nothing AndAlso current.Deadline.AddSeconds(90) > now Then Return
        ElseIf Not _monitor.IsInitialLoadComplete Then
            Return
        End If
        ' The next race is the earliest open one ahead of now among visible races, so disabled
        ' venues are never picked.
        Dim nextRace = VisibleRaces(now).Where(Function(r) r.Deadline > now AndAlso r.Status <> RaceSaleStatus.Closed).OrderBy(Function(r) r.Deadline).FirstOrDefault()
        ' Does nothing when there is no upcoming race or the next one is already selected.
        If nextRace Is Nothing OrElse (_selectedRace IsNot Nothing AndAlso nextRace.Key = _selectedRace.Value) Then Return
        ' SelectRace first, then the list rebuild (which keeps the selected race), then
        ' highlighting in the list. Its SelectedRaceChanged leads back to SelectRace, which
        ' returns early for the same key.
        SelectRace(nextRace.Key)
        RefreshRaceList()
        _raceList.SelectRace(nextRace.Key)
    End Sub

    Private Sub SelectRace(key As RaceKey)
        ' Reselecting the current race is ignored, which stops the list and AutoFollow from
        ' bouncing selection events back and forth.
        If _selectedRace IsNot Nothing AndAlso _selectedRace.Value = key Then Return
        _selectedRace = key
        _monitor.FocusRace = key     ' オッズ更新をこのレースに向ける
        Dim race = _monitor.GetRace(key)
        ' A race unknown to the monitor counts as live, so AutoFollow may still move away from it.
        _selectedWasLive = race Is Nothing OrElse race.Deadline > _clock.Now
        ShowRaceHeader(race)
        ' Racer data is requested by the tobans on the race card, or with an empty list when the
        ' race is unknown. Results arrive later through the Updated event.
        _racerInfo.Request(key, If(race Is Nothing, Enumerable.Empty(Of String)(), race.Racers.Select(Function(r) r.Toban)))  ' 選手の名前・写真を取る
        RefreshOdds()
        ' An open graph window retargets to the new race, showing no particular combinations.
        _graphForm?.SetTarget(key, _selectedBetType, Nothing)
    End Sub

    ' 上段のレース名と、その場の等級・タイトル・日目（締切の横に出す分は Tag に置く）。
    Private Sub ShowRaceHeader(race As RaceInfo)
        _liveRaceButton.Visible = race IsNot Nothing
        If race Is Nothing Then
            _raceTitle.Text = "レースを選んでください"
            _raceMeta.Text = ""
            ' With no race, the title, meta text and racer strip are cleared and the live button
            ' is hidden.
            _racerStrip.SetData(Nothing, Nothing, Nothing, Nothing)
            Return
        End If
        _raceTitle.Text = $"{race.Key.VenueName} {race.Key.RaceNo}R"
        Dim venue = _monitor.GetVenues().FirstOrDefault(Function(v) v.Jcd = race.Key.Jcd)
        ' The venue's grade, title and day text, skipping empties, are stored in the title's Tag,
        ' and UpdateRaceMeta appends them after the deadline.
        _raceTitle.Tag = If(venue Is Nothing, "", String.Join("  ", {venue.Grade, venue.Title, venue.DayText}.Where(Function(s) s <> "")))
        ' Filled immediately so the meta text does not wait for the next tick.
        UpdateRaceMeta(_clock.Now)
    End Sub

    ' レース一覧でマウスが離されたとき（右クリック）だけメニューを出す。左クリックは行の選択なのでここでは何もしない。
    Private Sub OnRaceListMouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        ' A right-click on empty space below the rows shows no menu.
        Dim race = _raceList.RaceAt(e.Location)
        If race Is Nothing Then Return

        ' 開催場のライブ中継
        _raceMenu.Items.Clear()
        Theme.AddMenuItem(_raceMenu, $"{race.Key.VenueName}のライブ中継・リプレイを開く", Sub() OpenLive(race.Key.Jcd), "", True)

        _raceMenu.Items.Add(New ToolStripSeparator())

        ' 公式サイト
        Theme.AddMenuItem(_raceMenu, $"公式サイトで {race.Key.DisplayName} の出走表を開く", Sub() OpenUrl(BoatraceUrls.RaceCard(race.Key), $"{race.Key.DisplayName}の出走表"), "", True)

        Theme.AddMenuItem(_raceMenu, $"公式サイトで {race.Key.DisplayName} のオッズを開く", Sub() OpenUrl(BoatraceUrls.Odds(race.Key, OddsPage.WinPlace), $"{race.Key.DisplayName}のオッズ"), "", True)

        ' Shown at the mouse position relative to the list.
        _raceMenu.Show(_raceList, e.Location)
    End Sub

#End Region

#Region "オッズ読み込み、更新"

    Private Sub RefreshOdds()
        ' With no selection, the grid and status line are cleared. The racer strip is left as it
        ' is, since ShowRaceHeader clears it.
        If _selectedRace Is Nothing Then
            _grid.SetRows(New List(Of OddsRow))
            _gridInfo.Text = ""
            Return
        End If

        Dim key = _selectedRace.Value
        Dim store = _monitor.History
        Dim race = _monitor.GetRace(key)
        ' The racer strip always gets the latest win and place odds, whichever bet type the grid
        ' shows.
        _racerStrip.SetData(race, _racerInfo.GetRaceCard(key), store.Latest(key, BetType.Win), store.Latest(key, BetType.Place))

        Dim latest = store.Latest(key, _selectedBetType)
        ' With no snapshot yet for this bet type, an empty grid and a "fetching" message are
        ' shown.
        If latest Is Nothing Then
            _grid.SetRows(New List(Of OddsRow)())
            _gridInfo.Text = "オッズを取得しています…"
            Return
        End If

        ' 全買い目の行を作る（前回比・5分前比・監視開始比と下落TOPの順位つき）。
        Dim series = store.Series(key, _selectedBetType)
        Dim th = _settings.Movers
        ' Rows are built from the whole history, with series.Count - 1 as the index of the newest
        ' snapshot, and thresholds from the movers settings.
        Dim moverRows = TopMovers.BuildRows(series, series.Count - 1, th)
        ' OddsGrid が読む OddsRow に変換する。
        Dim rows = moverRows.Select(Function(r) New OddsRow With {.Popularity = r.Popularity, .Combination = r.Combination, .Odds = r.Odds, .PrevPct = r.PrevPct, .FiveMinPct = r.FiveMinPct, .StartPct = r.StartPct, .TopPct = r.TopPct, .TopRank = r.TopRank}).ToList()
        ' 下落TOPの件数を一覧に伝える。
        _grid.SetTopCount(th.TopCount)
        _grid.SetRows(rows)

        ' 一覧の下に、オッズの状態と最終確認の時刻を出す。
        Dim phaseText As String
        ' Live odds show the site's own update time, or "-" when it has none. Final odds and
        ' anything else get fixed texts.
        Select Case latest.State
            Case OddsPageState.Live : phaseText = $"発売中（サイトのオッズ更新 {If(latest.SiteUpdatedAt.HasValue, latest.SiteUpdatedAt.Value.ToString("hh\:mm"), "-")}）"
            Case OddsPageState.Final : phaseText = "締切時オッズ"
            Case Else : phaseText = "まだオッズがありません（発売前）"
        End Select
        ' The last-checked time and the series count describe the bet type on screen, not the race
        ' as a whole.
        Dim fetched = store.LastCheckedAt(key, _selectedBetType)
        _gridInfo.Text = $"{phaseText}    最終確認 {fetched:HH:mm:ss}    推移 {series.Count} 回    " &
                  $"※下落TOP{th.TopCount}は{TopBasisName(th.TopBasis)}の下落が大きい順（{th.MaxOdds:0}倍以下・{th.TopMinDropPct:0.#}%以上の下落）"
    End Sub

    ''' <summary>下落TOPの順位の基準名。</summary>
    Friend Shared Function TopBasisName(basis As TopMoverBasis) As String
        ' Any basis other than SinceStart and Previous is named "5分前比".
        Select Case basis
            Case TopMoverBasis.SinceStart : Return "監視開始比"
            Case TopMoverBasis.Previous : Return "前回比"
            Case Else : Return "5分前比"
        End Select
    End Function

    ' 選手の写真。Bitmap にして覚えておき、それを使い回す。
    Private Function GetPhotoImage(toban As String) As Image
        ' Empty or missing tobans give no photo and are never cached.
        If String.IsNullOrEmpty(toban) Then Return Nothing
        Dim img As Image = Nothing
        If _photoCache.TryGetValue(toban, img) Then Return img
        ' Only successful decodes are cached, so a toban without data or with bad data is tried
        ' again on later calls.
        Dim data = _racerInfo.GetPhoto(toban)
        If data Is Nothing Then Return Nothing
        Try
            ' Bitmap に写してからストリームを閉じる。
            Using ms = New IO.MemoryStream(data), src = Image.FromStream(ms)
                img = New Bitmap(src)
            End Using
        Catch ex As ArgumentException
            Return Nothing
        End Try
        ' Cached images are shared with the racer strip and never disposed by this class.
        _photoCache(toban) = img
        Return img
    End Function

#End Region

#Region "ヘッダーの更新"

    Private Sub UpdateHeader(now As Date)
        ' 監視している場の次の締切をヘッダーに出す。
        Dim nextRace = _monitor.GetRaces().
            Where(Function(r) r.Deadline > now AndAlso r.Status <> RaceSaleStatus.Closed AndAlso _settings.Monitor.IsVenueEnabled(r.Key.Jcd)).
            OrderBy(Function(r) r.Deadline).
            FirstOrDefault()
        If nextRace Is Nothing Then
            SetText(_nextLabel, "次の締切")
            SetText(_countdownLabel, "--:--")
            SetFore(_countdownLabel, Theme.FaintColor)
        Else
            Dim remaining = nextRace.Deadline - now
            SetText(_nextLabel, $"次の締切  {nextRace.Key.VenueName} {nextRace.Key.RaceNo}R  {nextRace.Deadline:HH:mm}")
            ' Under an hour the countdown is minutes and seconds, e.g. 4 m 30 s shows "04:30".
            ' From an hour up the hours are added, e.g. 1 h 5 m shows "1:05:00".
            SetText(_countdownLabel, If(remaining.TotalHours >= 1, remaining.ToString("h\:mm\:ss"), remaining.ToString("mm\:ss")))

            ' The colour steps from normal to amber at 300 seconds and to red at 60 seconds. E.g.
            ' 200 s left is amber and 45 s is red.
            SetFore(_countdownLabel, If(remaining.TotalSeconds <= 60, Theme.RedColor,
                                              If(remaining.TotalSeconds <= 300, Theme.AmberColor, Theme.TextColor)))
        End If

        ' ヘッダー右端の監視の状態ランプ。
        Dim running = _monitor.IsRunning
        ' The status lamp follows the monitor's running flag every tick.
        _statusPill.SetRunning(running)
    End Sub

    Private Sub UpdateRaceMeta(now As Date)
        ' タイトル横：選んでいるレースの締切と、締切までの時間。
        If _selectedRace IsNot Nothing Then
            Dim chosen = _monitor.GetRace(_selectedRace.Value)
            If chosen IsNot Nothing Then
                Dim span = chosen.Deadline - now
                ' The Tag text set by ShowRaceHeader is appended after the deadline and remaining
                ' time.
                SetText(_raceMeta, $"締切 {chosen.Deadline:HH:mm}  {Theme.FormatRemaining(span)}    {_raceTitle.Tag}")
                ' 締切まで5分を切ったら時間を色で知らせる。過ぎてしまったら普通の色に戻す。
                SetFore(_raceMeta, If(span > TimeSpan.Zero AndAlso span.TotalSeconds <= 300, Theme.RemainingColor(span), Theme.DimColor))
            End If
        End If
    End Sub

#End Region

#Region "ライブ面"

    Private Sub UpdateLive(now As Date)
        Dim changed As Boolean
        ' Exactly one of the two planners runs each tick, depending on the auto-live checkbox.
        If _autoLive.Checked Then
            changed = UpdateLiveAuto(now)
        Else
            changed = UpdateLiveManual(now)
        End If
        ' 購入情報は 2 秒ごとか、映すレースが変わったときに読み直す。
        Dim checkBetsNow = now - _liveCheckedAt >= TimeSpan.FromSeconds(2)
        If checkBetsNow Then _liveCheckedAt = now
        ' Bets are read for both panels when either the two-second interval has passed or a panel
        ' has switched races.
        If checkBetsNow OrElse changed Then
            UpdateLiveBets(_liveTop)
            UpdateLiveBets(_liveBottom)
        End If
    End Sub

    ' 「締切になったレースのライブに自動で切り替える」を入れている場合のライブ面を更新する。
    ' 次の締切の場を上段に映し、上段が映していたレースを下段へ移す。音は上段の 1 つだけ。
    Private Function UpdateLiveAuto(now As Date) As Boolean
        ' Auto mode waits for the first full load so it does not plan from a partial race list.
        If Not _monitor.IsInitialLoadComplete Then Return False
        ' Only enabled venues are planned.
        Dim races = _monitor.GetRaces().
            Where(Function(r) _settings.Monitor.IsVenueEnabled(r.Key.Jcd)).ToList()
        Dim plan = LiveFollow.Plan(races, now)   ' 上＝次の締切の場 / 下＝その前に映していた場
        ' 入れ替え中に上下どちらかが空いたり、上に映す予定のレースが変わったら、入れ替えを解く。
        If _liveSwappedAt IsNot Nothing AndAlso (plan.current Is Nothing OrElse plan.backup Is Nothing OrElse plan.current.Key <> _liveSwappedAt.Value) Then _liveSwappedAt = Nothing
        Dim topRace = If(_liveSwappedAt Is Nothing, plan.current, plan.backup)   ' 入れ替え中は位置を逆にする
        Dim bottomRace = If(_liveSwappedAt Is Nothing, plan.backup, plan.current)
        ' Runs before the panels are given races: when the plan only reverses the two venues, the
        ' panels are swapped instead of reloading both streams. A missing race is passed as venue
        ' 0.
        KeepLiveStreams(If(topRace Is Nothing, 0, topRace.Key.Jcd), If(bottomRace Is Nothing, 0, bottomRace.Key.Jcd))
        Dim changed As Boolean
        If topRace IsNot Nothing Then
            ' When there is no top race, the waiting text is shown only if the top panel shows no
            ' venue, so an existing stream keeps playing.
            changed = ShowLiveRace(_liveTop, topRace)
        ElseIf _liveTop.Venue = 0 Then
            ' 上に映すものがないときは次の締切を知らせる。
            _liveTop.ShowWaiting(NextDeadlineText(races, now), "")
        End If
        If bottomRace IsNot Nothing Then
            ' ShowLiveRace is evaluated first so it always runs; putting changed first would let
            ' OrElse skip it.
            changed = ShowLiveRace(_liveBottom, bottomRace) OrElse changed
        ElseIf _liveBottom.Venue = 0 OrElse _liveBottom.Venue = _liveTop.Venue Then
            ' 下に映すものがないときは案内を出す。
            changed = _liveBottom.Race.HasValue OrElse changed
            _liveBottom.ShowWaiting("別の場のレースが締切になると、上に映していたレースがここへ移ります（音は上の画面だけ）。", "")
        End If
        Return changed
    End Function

    ' 自動を切った手動モードの、上下二つのライブ面を更新する。
    ' どちらも自分で選んだ場を映し続け、締切になった場へ勝手には映し替えない。
    Private Function UpdateLiveManual(now As Date) As Boolean
        ' The venue choices are pushed to both panels every tick so new venues appear in their
        ' selectors.
        Dim choices = LiveVenueChoices()
        _liveTop.SetVenues(choices)
        _liveBottom.SetVenues(choices)
        ' 前回の映し方を、選択肢がそろった時点で復元する。
        If _liveRestorePending AndAlso choices.Count > 0 Then
            _liveRestorePending = False
            _liveTop.SelectedVenue = _settings.Ui.LiveTopVenue
            _liveBottom.SelectedVenue = _settings.Ui.LiveBottomVenue
        End If
        Dim races = _monitor.GetRaces()
        Dim changed = False
        ' 「0 = 映さない」を選んだ画面は畳む。
        For Each lp In {_liveTop, _liveBottom}
            Dim venue = lp.SelectedVenue
            If venue = 0 Then
                If lp.Race IsNot Nothing Then changed = True
                lp.ShowWaiting("", If(lp Is _liveTop, "上の画面（音あり）: 会場を選ぶと、ここに映します", "下の画面（音なし）: 会場を選ぶと、ここに映します"))
                Continue For
            End If
            ' The race to show for the venue is chosen by LiveFollow.CurrentRace from all races,
            ' regardless of which venues are enabled.
            Dim race = LiveFollow.CurrentRace(races, venue, now)
            If race Is Nothing Then
                ' その場に映すレースがないときは、場の中継だけを出す。
                If lp.Venue <> venue Then lp.ShowVenue(venue, VenueCatalog.VenueName(venue))
            Else
                changed = ShowLiveRace(lp, race) OrElse changed
            End If
        Next
        ' Heights are recomputed every tick in manual mode, since empty panels collapse.
        LayoutLive()
        Return changed
    End Function

    ' 手動モードの「映す場」の選択肢。開催場の一覧と同じその日の場。
    Private Function LiveVenueChoices() As List(Of KeyValuePair(Of Integer, String))
        ' Same day's venues as the venue strip, sorted by code and paired with their names.
        Return _monitor.GetVenues().OrderBy(Function(v) v.Jcd).Select(Function(v) New KeyValuePair(Of Integer, String)(v.Jcd, v.Name)).ToList()
    End Function

    ' 映す場が上下逆になっただけなら、画面ごと入れ替えて映像を切らさない。
    Private Sub KeepLiveStreams(topVenue As Integer, bottomVenue As Integer)
        ' a and b are the venues currently showing on top and bottom.
        Dim a = _liveTop.Venue, b = _liveBottom.Venue
        ' Swaps only when a planned venue is showing in the other panel and not already in its
        ' own. E.g. top showing 3 and bottom 7, with a plan of top 7 and bottom 3, gives a swap,
        ' so both streams keep playing in their new places.
        If (topVenue > 0 AndAlso topVenue = b AndAlso topVenue <> a) OrElse (bottomVenue > 0 AndAlso bottomVenue = a AndAlso bottomVenue <> b) Then SwapLivePanels()
    End Sub

    ' どちらかの画面で入れ替えが押されたとき、上下の画面を入れ替えます。
    Private Sub OnLiveSwap()
        Dim now = _clock.Now
        If _autoLive.Checked Then
            ' In auto mode the button toggles: the first press records the race planned for the
            ' top and reverses the slots, and a second press clears it. With no planned race,
            ' nothing is recorded.
            Dim preview = LiveFollow.Plan(_monitor.GetRaces().Where(Function(r) _settings.Monitor.IsVenueEnabled(r.Key.Jcd)), now).current   ' 自動では、いま上に来るレースを覚えて上下を逆にする（もう一度押すと戻す）
            _liveSwappedAt = If(_liveSwappedAt Is Nothing AndAlso preview IsNot Nothing, New RaceKey?(preview.Key), Nothing)
        Else
            ' In manual mode the panels themselves are exchanged, and the new top and bottom
            ' venues are written to settings.
            SwapLivePanels()       ' 手動では画面ごと入れ替えて、その配置を覚える
            SaveLiveVenues()
        End If
        ' Applies the change at once rather than on the next tick.
        UpdateLive(now)   ' すぐ映し直す
    End Sub

    ' どちらかの画面で会場を選んだとき、今の配置を記憶する。
    Private Sub OnLiveVenueSelected()
        ' A user choice ends any pending restore, so OnUiTick will not overwrite it with the saved
        ' venues.
        _liveRestorePending = False
        SaveLiveVenues()
        UpdateLive(_clock.Now)   ' 次のタイマーを待たずにすぐ映す
    End Sub

    ' 手動の上下の場を設定に書き込む（保存は終了時にまとめて行う）。
    Private Sub SaveLiveVenues()
        ' The settings are written to disk only on close, by SaveWindowSettings.
        _settings.Ui.LiveTopVenue = _liveTop.SelectedVenue
        _settings.Ui.LiveBottomVenue = _liveBottom.SelectedVenue
    End Sub

    ' 次の締切のレース名と時刻。映す場がまだないときに画面に出す。
    Private Shared Function NextDeadlineText(races As IEnumerable(Of RaceInfo), now As Date) As String
        ' Unlike UpdateHeader, this works on whatever races it is given; UpdateLiveAuto passes
        ' only enabled venues.
        Dim nextRace = races.
            Where(Function(r) r.Deadline > now AndAlso r.Status <> RaceSaleStatus.Closed).
            OrderBy(Function(r) r.Deadline).
            FirstOrDefault()
        Return If(nextRace Is Nothing, "締切になったレースの場のライブを、ここに映します。",
            $"次の締切（{nextRace.Key.VenueName} {nextRace.Key.RaceNo}R {nextRace.Deadline:HH:mm}）になったら、その場のライブを映します。")
    End Function

    ' 映しているレースと違うときだけ、ライブのレースを切り替える。
    ' 切り替えなかったら False。
    Private Shared Function ShowLiveRace(panel As LivePanel, race As RaceInfo) As Boolean
        ' Returns False when the panel already shows that race, so streams are not reloaded on
        ' every tick.
        If panel.Race.HasValue AndAlso panel.Race.Value = race.Key Then Return False
        panel.ShowRace(race)
        Return True
    End Function

    ' 上下のライブ面を入れ替える（並び順と、上・下の役割の両方）。
    Private Sub SwapLivePanels()
        ' Both panels share one parent. Exchanging their child indexes reverses their Top docking
        ' order on screen.
        Dim parent = _liveTop.Parent
        Dim iTop = parent.Controls.GetChildIndex(_liveTop)
        Dim iBottom = parent.Controls.GetChildIndex(_liveBottom)
        parent.SuspendLayout()
        parent.Controls.SetChildIndex(_liveTop, iBottom)
        parent.Controls.SetChildIndex(_liveBottom, iTop)
        ' The field references are exchanged too, so _liveTop always names the panel on top, which
        ' is the one marked main.
        Dim t = _liveTop
        _liveTop = _liveBottom
        _liveBottom = t
        _liveTop.IsMain = True
        _liveBottom.IsMain = False
        ' Layout resumes once, after both the indexes and the roles have changed.
        parent.ResumeLayout()
    End Sub

    ' ライブ動画の高さを、開いている画面の数で等分する（16:9 の幅を超えず、最低 120）。畳んだ画面は 0。
    Private Sub LayoutLive()
        Dim side = _liveTop.Parent
        ' Returns while the panels have no parent, such as during construction.
        If side Is Nothing Then Return
        Dim width = _liveTop.ClientSize.Width - _liveTop.Padding.Horizontal
        ' Height not available to video: side padding, the live bar, the 22-pixel log title,
        ' another fixed 64 pixels, both panel headers with padding, and both bet areas.
        Dim fixedHeight = side.Padding.Vertical + _liveBar.Height + 22 + 64 + 2 * (LivePanel.HeaderHeight + _liveTop.Padding.Vertical) + _liveTop.BetsHeight + _liveBottom.BetsHeight
        Dim openCount = {_liveTop, _liveBottom}.Where(Function(p) Not p.IsCollapsed).Count()
        ' Splits the remaining height among the open panels, capped at a 16:9 height for the width
        ' and never below 120. E.g. width 600 caps at 337. With 700 pixels left and two panels
        ' open, each gets min(337, 350) = 337.
        Dim videoHeight = If(openCount = 0, 0, Math.Max(120, Math.Min(width * 9 \ 16, (side.ClientSize.Height - fixedHeight) \ openCount)))
        ' Collapsed panels get zero video height.
        _liveTop.VideoHeight = If(_liveTop.IsCollapsed, 0, videoHeight)
        _liveBottom.VideoHeight = If(_liveBottom.IsCollapsed, 0, videoHeight)
    End Sub

    ' 「締切になったレースのライブに自動で切り替える」のON/OFFの反映。
    Private Sub ApplyAutoLive()
        Dim manual = Not _autoLive.Checked
        If manual Then
            ' 自動で映していた場を、手動の上下の選択に持ち越す。
            If _liveTop.Venue = 0 AndAlso _liveBottom.Venue = 0 Then
                _liveRestorePending = True       ' 何も映していなければ、前回の設定から復元する
            Else
                Dim choices = LiveVenueChoices()
                For Each lp In {_liveTop, _liveBottom}
                    lp.SetVenues(choices)
                    ' SetVenues runs first so the current venue exists among the choices before it
                    ' is selected.
                    lp.SelectedVenue = lp.Venue
                Next
                _liveRestorePending = False
                SaveLiveVenues()
            End If
        End If
        _liveTop.ManualMode = manual
        _liveBottom.ManualMode = manual
        ' Any auto-mode swap is cleared when the mode changes either way.
        _liveSwappedAt = Nothing
        LayoutLive()
        ' Re-plans both panels at once in the new mode.
        UpdateLive(_clock.Now)
    End Sub

    ''' <summary>
    ''' Last time live bets were read; starts at MinValue so the first update reads them.
    ''' </summary>
    Private _liveCheckedAt As Date = Date.MinValue
    ''' <summary>
    ''' Race that was planned for the top when the user swapped in auto mode. Nothing means no swap.
    ''' </summary>
    Private _liveSwappedAt As RaceKey?
    Private _liveRestorePending As Boolean = True   ' 手動の上下に、前回の映し方をまだ復元していない

    ' その画面のレースの購入記録があれば、動画の下に買い目と結果（的中・はずれ）を出します。
    Private Sub UpdateLiveBets(panel As LivePanel)
        If Not panel.Race.HasValue Then Return
        Dim key = panel.Race.Value
        Dim keyText = key.ToString()
        ' Ledger entries are matched by the race key's text form, and only entries counted as
        ' spent are shown.
        Dim entries = _purchaseLedger.Entries(key.RaceDate).Where(Function(e) e.Race = keyText AndAlso e.CountsAsSpent).ToList()
        ' With no matching entries, the panel's bet area is cleared, which can change its height
        ' and trigger LayoutLive.
        If entries.Count = 0 Then
            panel.SetBets("", "", False)
            Return
        End If
        Dim resultText = ""
        Dim hit = False
        ' Results are looked up by venue and race number within the race's date.
        Dim result = _results.GetResults(key.RaceDate).FirstOrDefault(Function(r) r.Jcd = key.Jcd AndAlso r.RaceNo = key.RaceNo)
        ' Results count as present only once a trifecta payout combination exists. Before that, no
        ' result text is shown.
        Dim winning = result?.Payouts.FirstOrDefault(Function(p) p.BetType = BetType.Trifecta)?.Combination
        If Not String.IsNullOrEmpty(winning) Then
            ' Every winning bet found by BetHits becomes one line with bet type, combination and
            ' payout.
            Dim hits = entries.SelectMany(Function(e) BetHits.Find(e, result).Select(Function(h) $"{BetTypeInfo.DisplayName(e.BetType)} {h.Combination} 払戻 {h.PayoutYen:#,0}円")).ToList()
            hit = hits.Count > 0
            ' 払戻の詳細がまだなら、3連単だけの購入のときに限って「はずれ」と言い切る。
            Dim settled = If(Not result.IsDetailed, entries.All(Function(e) e.BetType = BetType.Trifecta), True)
            resultText = If(hit, "的中！ " & String.Join("、", hits), $"結果 {winning}" & If(settled, "　はずれ", ""))
        End If
        ' The header shows the entry count and total, e.g. two entries of 300 and 500 yen give "2件
        ' 計 800円".
        Dim header = String.Format("買い目（{0}件 計 {1:#,0}円）", entries.Count, entries.Sum(Function(e) e.TotalYen))
        panel.SetBets(header & Environment.NewLine & String.Join(Environment.NewLine, entries.Select(Function(e) BetLine(e))), resultText, hit)
    End Sub

    ''' <summary>
    ''' 購入記録 1 件を 1 行の文字列にする（買い目は 12 点まで）。
    ''' </summary>
    Private Shared Function BetLine(entry As LedgerEntry) As String
        ' Up to 12 combinations are listed; e.g. 15 shows the first 12 and "…ほか3点".
        Dim combos = String.Join(" ", entry.Combinations.Take(12)) & If(entry.Combinations.Count > 12, $" …ほか{entry.Combinations.Count - 12}点", "")
        ' "各" with the unit price is shown only when unit × count equals the total, e.g. 100 yen ×
        ' 3 = 300. The multiplication is done as Long so large amounts cannot overflow.
        Dim amount = If(CLng(entry.UnitYen) * entry.Combinations.Count = entry.TotalYen, $"各{entry.UnitYen:#,0}円", $"計{entry.TotalYen:#,0}円")
        ' Prepared entries are marked as input-only, confirmed ones get no mark, and any other
        ' status is marked as needing checking.
        Dim mark = If(entry.Status = LedgerStatus.Prepared, "（入力のみ）", If(entry.Status = LedgerStatus.Confirmed, "", "（要確認）"))
        Return $"{BetTypeInfo.DisplayName(entry.BetType)} {combos}  {amount}{mark}"
    End Function

#End Region   ' ライブ面

#Region "外部画面の呼び出し"

    Private Sub ShowGraph()
        If _selectedRace Is Nothing Then
            AppendLog(_clock.Now, "推移グラフ: 先にレースを選んでください。")
            Return
        End If
        ' One graph window is reused while open. A new one is owned by this form, so it stays
        ' above it.
        If _graphForm Is Nothing OrElse _graphForm.IsDisposed Then
            _graphForm = New OddsGraphForm(_monitor)
            _graphForm.Show(Me)
        End If
        Dim combos = _grid.SelectedCombinations()
        ' Only a multi-row selection is passed on. One or no selected rows pass Nothing, leaving
        ' the graph to choose.
        _graphForm.SetTarget(_selectedRace.Value, _selectedBetType, If(combos.Count > 1, combos, Nothing))
        _graphForm.Activate()
    End Sub

    Private Sub ShowResults()
        If _resultsForm Is Nothing OrElse _resultsForm.IsDisposed Then
            ' The results window gets SelectRaceFromOutside so choosing a race there selects it
            ' here, switching date if needed.
            _resultsForm = New ResultsForm(_results, _resultsCollector, _monitor, _settings, _clock, _datePicker.Value.Date, AddressOf SelectRaceFromOutside)
            _resultsForm.Show(Me)
        Else
            ' An already-open results window switches to the picker's current day.
            _resultsForm.ShowDay(_datePicker.Value.Date)
        End If
        _resultsForm.Activate()
    End Sub

    Private Sub ShowPurchaseHistory()
        If _purchaseHistoryForm Is Nothing OrElse _purchaseHistoryForm.IsDisposed Then
            ' The history window can select races here and read the account, which also updates
            ' the balance pill.
            _purchaseHistoryForm = New PurchaseHistoryForm(_purchaseLedger, _clock, _datePicker.Value.Date,
                                                           AddressOf SelectRaceFromOutside, AddressOf FetchTeleboatAccountAsync)
            _purchaseHistoryForm.Show(Me)
        Else
            _purchaseHistoryForm.ShowDay(_datePicker.Value.Date)
        End If
        _purchaseHistoryForm.Activate()
    End Sub

    Private Sub ShowTeleboat()
        ' One browser window is reused while it is open.
        If _teleboatForm Is Nothing OrElse _teleboatForm.IsDisposed Then
            _teleboatForm = New TeleboatForm(_teleboat)
            _teleboatForm.Show(Me)
        End If
        _teleboatForm.Activate()
    End Sub

    ' 別の画面（レース結果・購入記録）からそのレースを選んだ場合。開催場のON/OFFは書き換えず、選択だけ。
    ' 別の日付のレースなら、日付を切り替えて、読み込めてから選ぶ。
    Private Sub SelectRaceFromOutside(key As RaceKey)
        ' For another day, the race is remembered and the picker changed. The restart and the
        ' tick's pending check select it after it loads.
        If key.RaceDate <> _datePicker.Value.Date Then
            _pendingSelect = key
            _datePicker.Value = key.RaceDate
            Return
        End If
        ' For today but not yet loaded, selection waits for OnUiTick to find it.
        If _monitor.GetRace(key) Is Nothing Then
            _pendingSelect = key
            Return
        End If
        ' Venue enablement is not changed, but VisibleRaces keeps a selected race only if its
        ' venue is enabled.
        SelectRace(key)
        RefreshRaceList()        ' 一覧でもそのレースを選ぶ
        _raceList.SelectRace(key)
        ' Brings the main window forward over the window that made the request.
        Activate()
    End Sub

    ''' <summary>この開催場のライブ中継を、公式サイトのライブ画面で開く。</summary>
    Private Sub OpenLive(jcd As Integer)
        OpenUrl(BoatraceUrls.LiveStream(jcd), $"{VenueCatalog.VenueName(jcd)}のライブ中継")
    End Sub

    ' 公式サイトのページを既定のブラウザで開く。
    Private Sub OpenUrl(url As String, what As String)
        Try
            ' UseShellExecute must be True for a URL to open in the default browser on modern
            ' .NET. Both success and failure are logged.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
            AppendLog(_clock.Now, $"{what}を開きました: {url}")
        Catch ex As ComponentModel.Win32Exception
            AppendLog(_clock.Now, $"[注意] {what}を開けませんでした: {ex.Message}")
        End Try
    End Sub

    ' ヘッダーの「ライブ中継」ボタン：その日の開催場のメニューを開く。
    ' 最後のレースが締め切られた場はリプレイも同じページなので、終了と分かる表示を添える。
    Private Sub ShowLiveMenu()
        ' The menu is rebuilt on each click so its notes use the current time.
        _liveMenu.Items.Clear()
        Dim now = _clock.Now
        Dim venues = _monitor.GetVenues().OrderBy(Function(v) v.Jcd).ToList()
        ' A disabled placeholder is shown until the venues load.
        If venues.Count = 0 Then Theme.AddMenuItem(_liveMenu, "開催場を読み込んでいます…", Nothing, "", False)
        Dim races = _monitor.GetRaces()
        For Each venue In venues
            Dim jcd = venue.Jcd
            ' The venue's next open race with a deadline ahead; if there is none, the note says
            ' the day is over.
            Dim inProgress = races.Where(Function(r) r.Key.Jcd = jcd AndAlso r.Deadline > now AndAlso
                                                     r.Status <> RaceSaleStatus.Closed).OrderBy(Function(r) r.Deadline).FirstOrDefault()
            Dim grade = If(venue.Grade = "" OrElse venue.Grade = "一般", "", " " & venue.Grade)
            Dim timeZone = If(venue.TimeZoneLabel = "", "", $"（{venue.TimeZoneLabel}）")
            Dim note = If(inProgress Is Nothing, "本日終了・リプレイ", $"次 {inProgress.Key.RaceNo}R {inProgress.Deadline:HH:mm}")
            ' jcd is a fresh local per loop pass, so each item's lambda opens its own venue.
            Theme.AddMenuItem(_liveMenu, $"{venue.Name}{grade}{timeZone}", Sub() OpenLive(jcd), note, True)
        Next
        ' Shown just under the button.
        _liveMenu.Show(_liveButton, New Point(0, _liveButton.Height))
    End Sub

    ' 開催場ボタンの右クリック：その場のライブ中継を開くメニュー。
    Private Sub OnVenueMenuOpening(sender As Object, e As ComponentModel.CancelEventArgs)
        _venueMenu.Items.Clear()
        Dim owner = _venueMenu.SourceControl
        ' This single-line If is closed by Return on the same line: both the cancel and the Return
        ' run only when the opener is missing or its Tag is not an Integer.
        If owner Is Nothing OrElse Not (TypeOf owner.Tag Is Integer) Then e.Cancel = True : Return
        Dim jcd = CInt(owner.Tag)
        Theme.AddMenuItem(_venueMenu, $"{VenueCatalog.VenueName(jcd)}のライブ中継・リプレイを開く", Sub() OpenLive(jcd), "", True)
    End Sub

    ' オッズ一覧の右クリック：選んだ買い目を舟券の画面へ入れる・推移グラフを見る（選んでいなければ開かない）。
    Private Sub OnGridMenuOpening(sender As Object, e As ComponentModel.CancelEventArgs)
        _gridMenu.Items.Clear()
        Dim combos = _grid.SelectedCombinations()
        ' The menu is cancelled without a selected race or selected rows.
        If Not _selectedRace.HasValue OrElse combos.Count = 0 Then
            e.Cancel = True
            Return
        End If
        Dim race = _selectedRace.Value
        Dim bt = _selectedBetType
        Dim what = If(combos.Count = 1, combos(0), $"{combos.Count}点")
        ' The race, bet type and rows are captured when the menu opens, so a later selection
        ' change does not alter what is added.
        Theme.AddMenuItem(_gridMenu, $"{BetTypeInfo.DisplayName(bt)} {what} を舟券の画面に入れる", Sub() AddToBuyTicket(race, bt, combos), "", True)
        ' Shows "ダブルクリック" as the hint for the same action.
        Theme.AddMenuItem(_gridMenu, "推移グラフを見る", AddressOf ShowGraph, "ダブルクリック", True)
        _gridMenu.Items.Add(New ToolStripSeparator())
        Theme.AddMenuItem(_gridMenu, "Ctrl・Shift を押しながらクリックすると、何行でも選べます", Nothing, "", False)
    End Sub

    ' 選んだ買い目を、そのレースの舟券の画面に入れる（画面がなければ開く）。
    Private Sub AddToBuyTicket(race As RaceKey, bt As BetType, combos As IReadOnlyList(Of String))
        Dim form = OpenBuyTicketFor(race)
        ' AddCombinations returns a message, which is logged after the race name. Nothing is
        ' logged if no form could be opened.
        If form IsNot Nothing Then AppendLog(_clock.Now, $"{race.DisplayName} {form.AddCombinations(bt, combos)}")
    End Sub

    Private Sub ShowBuyTicket()
        If _selectedRace Is Nothing Then
            MessageBox.Show(Me, "先に左の一覧からレースを選んでください。", "舟券を買う", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        OpenBuyTicketFor(_selectedRace.Value)
    End Sub

    ''' <summary>
    ''' 指定のレースの舟券の画面を開く（既にそのレースの画面があれば最前面へ、別のレースの画面なら置き換える）。
    ''' レースがいま一覧にない（日付が違うなど）ときや、閉じるのをやめたときは Nothing を返す。
    ''' </summary>
    Private Function OpenBuyTicketFor(key As RaceKey) As BuyTicketForm
        ' Races the monitor does not know, such as ones from another day, cannot be bought here.
        If _monitor.GetRace(key) Is Nothing Then Return Nothing
        ' The same race's window is restored from minimized and brought forward instead of being
        ' recreated.
        If _buyForm IsNot Nothing AndAlso Not _buyForm.IsDisposed AndAlso _buyForm.TargetRace = key Then
            If _buyForm.WindowState = FormWindowState.Minimized Then _buyForm.WindowState = FormWindowState.Normal
            _buyForm.Activate()
            Return _buyForm
        End If
        If _buyForm IsNot Nothing AndAlso Not _buyForm.IsDisposed Then
            ' Only one buy window exists at a time. If the old one refuses to close and so is not
            ' disposed, it is brought forward, and both the Activate and the Return run under this
            ' single-line If.
            _buyForm.Close()
            If Not _buyForm.IsDisposed Then _buyForm.Activate() : Return Nothing   ' キャンセル（閉じるのをやめた）
        End If
        ' Given a getter instead of a snapshot so the window always reads the monitor's current
        ' state of its race.
        _buyForm = New BuyTicketForm(_purchase, _purchaseLedger, _monitor.History, _clock, key, Function() _monitor.GetRace(key), _selectedBetType)
        ' Owned by the main window, so owned-form checks in OnFormClosing apply to it.
        _buyForm.Show(Me)
        _buyForm.Activate()
        Return _buyForm
    End Function

#End Region

#Region "設定などのユーティリティ"

    Private Sub ShowHelp()
        Using f As New HelpForm
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ShowSettings()
        ' Remembered so the log can say that a changed save folder needs a restart.
        Dim oldDirectory = _settings.LogDirectory
        Using form = New SettingsForm(_settings)
            ' Cancel leaves the settings unsaved; the form is disposed either way by Using.
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        ' 通信の間隔を新しい設定に合わせる。
        _client.MinInterval = TimeSpan.FromMilliseconds(_settings.Monitor.MinRequestIntervalMs)
        SettingsStore.Save(_settings, Nothing)
        AppendLog(_clock.Now, "設定を保存しました。")
        If oldDirectory <> _settings.LogDirectory Then
            AppendLog(_clock.Now, $"保存先の変更はアプリの再起動後に反映されます。")
        End If
        ' 開催場ボタンとレース一覧を作り直す。
        _venueStripKey = ""
        RefreshVenueStrip()
        RefreshRaceList()
    End Sub

    Private Sub OpenLogFolder()
        ' The folder is created if needed, then opened in Explorer with its path quoted so spaces
        ' are kept.
        Dim dir = AppPaths.EnsureDir(_settings.LogDirectory) ' フォルダがなければ作ってから開く
        Process.Start(New ProcessStartInfo("explorer.exe", $"""{dir}""") With {.UseShellExecute = True})
    End Sub

#End Region

#Region "小ヘルパー"

    Private Shared Sub SetText(c As Control, text As String)
        ' Assigns only on change, so the per-tick updates do not repaint unchanged labels.
        If c.Text <> text Then c.Text = text
    End Sub

    Private Shared Sub SetFore(c As Control, color As Color)
        If c.ForeColor <> color Then c.ForeColor = color
    End Sub

    Private Sub AppendLog(time As Date, message As String)
        ' Above 60,000 characters, the log keeps only its last 30,000, so the text box stays
        ' bounded over long sessions.
        If _logBox.TextLength > 60000 Then
            _logBox.Text = _logBox.Text.Substring(_logBox.TextLength - 30000)
        End If
        ' Each line is the given time as HH:mm:ss, a space, the message and a newline.
        _logBox.AppendText($"{time:HH:mm:ss} {message}{Environment.NewLine}")
    End Sub

#End Region

End Class
