' Shows one day's race results and payouts for every venue in a grid. Each venue has a toggle, a
' one-line summary sits below, and the form can ask the main screen to select a race. Anything
' that changes the data only sets a dirty flag: date changes, service updates, venue toggles and
' finished fetches. The UI timer's tick then does one rebuild and refreshes the status text.
' Fetching is either handed to a running background collector for the same day or done here
' through a single in-flight StartRefresh. Hidden venues are kept in the shared settings object,
' so the choice outlives this form.
Imports System.ComponentModel
Imports System.Threading
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models
Imports SyraFen.Core.Monitoring
Imports SyraFen.Core.Results
Imports SyraFen.Core.Settings

''' <summary>レース結果ビュア。日単位で全場の全レース結果と払戻しを一覧する。
''' 監視が終了していても過去日の結果を見返せる。</summary>
Partial Friend NotInheritable Class ResultsForm

    ''' <summary>
    ''' Supplies the results, pending-detail counts and last-refresh times, and raises Updated,
    ''' which OnServiceUpdated turns into a dirty mark.
    ''' </summary>
    Private ReadOnly _service As ResultsService
    ''' <summary>
    ''' Can be Nothing; IsCollectedInBackground checks for that before each use.
    ''' </summary>
    Private ReadOnly _collector As ResultsCollector
    ''' <summary>
    ''' Its venue list is added to the toggle strip only when its RaceDate equals the day in the
    ''' picker.
    ''' </summary>
    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _settings As AppSettings
    Private ReadOnly _clock As IClock
    ''' <summary>
    ''' Called with the race key when a row is double-clicked; it can be Nothing, hence the
    ''' null-conditional Invoke.
    ''' </summary>
    Private ReadOnly _onSelectRace As Action(Of RaceKey)

    ''' <summary>
    ''' Cancelled in OnFormClosed; its token goes to every RefreshAsync this form starts.
    ''' </summary>
    Private ReadOnly _cts As New CancellationTokenSource()

    ' ── 列構成 ──
    Private Const ColVenue As Integer = 0, ColRace As Integer = 1
    ''' <summary>
    ''' These indices must follow the order of the tuple array in BuildGrid, because cells and
    ''' formatting address columns by position.
    ''' </summary>
    Private Const ColOrder As Integer = 2, ColTechnique As Integer = 3, ColWinner As Integer = 4
    Private Const ColTri As Integer = 5, ColTriPop As Integer = 6
    Private Const ColTrio As Integer = 7, ColTrioPop As Integer = 8
    Private Const ColExa As Integer = 9, ColExaPop As Integer = 10
    Private Const ColQui As Integer = 11, ColQuiPop As Integer = 12
    Private Const ColWin As Integer = 13, ColPlace As Integer = 14
    Private Const ColNote As Integer = 15

    ''' <summary>万舟（3連単の高額払戻しの目安）。</summary>
    Private Const BigPayout As Integer = 10000

    ''' <summary>
    ''' Only OnTick reads and clears this flag, so many marks between two ticks cause a single
    ''' Rebuild. Starting as True makes the first tick build the grid from whatever the service
    ''' already holds.
    ''' </summary>
    Private _dirty As Boolean = True
    ''' <summary>
    ''' Holds the sorted venue codes of the current strip joined by commas, for example "2,12,24".
    ''' Setting it to Nothing forces the next RefreshVenueStrip to rebuild.
    ''' </summary>
    Private _venueKey As String = ""
    ''' <summary>
    ''' True while StartRefresh awaits a fetch. OnTick shows the fetching text while it is set.
    ''' </summary>
    Private _refreshing As Boolean

    ''' <summary>ユーザーがクリックで選んだレース（再構築後に選択を戻すために退避する）。</summary>
    Private _userSelected As RaceKey?

    ''' <summary>
    ''' The controls are added innermost first. WinForms docks the last-added control first, so the
    ''' summary takes the bottom, the header the top, the venue bar sits below it, and the grid
    ''' fills what is left.
    ''' </summary>
    Public Sub New(service As ResultsService, collector As ResultsCollector, monitor As OddsMonitor,
                   settings As AppSettings, clock As IClock, day As Date, onSelectRace As Action(Of RaceKey))
        _service = service
        _collector = collector
        _monitor = monitor
        _settings = settings
        _clock = clock
        _onSelectRace = onSelectRace

        Text = "レース結果"
        Theme.StyleForm(Me)
        Size = New Size(1360, 820)
        MinimumSize = New Size(900, 500)
        StartPosition = FormStartPosition.CenterParent

        ' ── ヘッダ（日付選択）──
        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 52,
                                      .BackColor = Theme.PanelColor, .Padding = New Padding(12, 0, 12, 0)}
        Dim heading As New Label With {.Text = "レース結果", .Font = Theme.HeadingFont,
                                       .ForeColor = Theme.AccentColor, .AutoSize = True, .Location = New Point(12, 14)}

        _datePicker.Format = DateTimePickerFormat.Custom
        _datePicker.CustomFormat = "yyyy/MM/dd (ddd)"
        _datePicker.Width = 150
        _datePicker.Location = New Point(130, 13)
        _datePicker.Value = day.Date
        ' Assigning the picker, as ShowDay does, also raises this event, so a programmatic date
        ' change gets the same reset and refresh.
        AddHandler _datePicker.ValueChanged,
            Sub()
                ' The key holds only venue codes, so the same set of venues on another day
                ' would not rebuild the strip. Nothing (no key, not even a day with no
                ' venues) forces new grade suffixes and states.
                _venueKey = Nothing
                _dirty = True
                RefreshNow()
            End Sub

        Dim refreshBtn As New Button With {.Text = "更新", .Size = New Size(64, 28), .Location = New Point(290, 12)}
        Theme.StyleButton(refreshBtn)
        AddHandler refreshBtn.Click, Sub() RefreshNow()

        _status.AutoSize = True
        _status.ForeColor = Theme.DimColor
        _status.Location = New Point(368, 18)

        header.Controls.AddRange({heading, _datePicker, refreshBtn, _status})

        ' ── 場選択バー（監視中と同じ操作感）──
        Dim venuePanel As New Panel With {.Dock = DockStyle.Top, .Height = 44,
                                          .Padding = New Padding(12, 8, 12, 4)}
        _venueStrip.Dock = DockStyle.Fill
        _venueStrip.WrapContents = True
        ' The strip wraps its toggles, so a width change can change the number of rows;
        ' FitVenueRow then resizes the bar.
        AddHandler _venueStrip.SizeChanged, Sub() FitVenueRow()
        Dim showAllBtn As New Button With {.Text = "すべて表示", .Size = New Size(86, 28), .Dock = DockStyle.Right}
        Dim hideAllBtn As New Button With {.Text = "すべて隠す", .Size = New Size(86, 28), .Dock = DockStyle.Right}
        Theme.StyleButton(showAllBtn)
        Theme.StyleButton(hideAllBtn)
        AddHandler showAllBtn.Click, Sub() SetAllVenues(True)
        AddHandler hideAllBtn.Click, Sub() SetAllVenues(False)
        venuePanel.Controls.Add(_venueStrip)
        venuePanel.Controls.Add(hideAllBtn)
        ' Added last, this button is docked first and ends up rightmost, with the hide button to
        ' its left and the strip filling the rest.
        venuePanel.Controls.Add(showAllBtn)

        ' ── グリッド ──
        BuildGrid()
        Dim gridPanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 4, 12, 0)}
        gridPanel.Controls.Add(_grid)

        ' ── サマリー ──
        _summary.Dock = DockStyle.Bottom
        _summary.Height = 34
        _summary.Padding = New Padding(14, 0, 0, 0)
        _summary.TextAlign = ContentAlignment.MiddleLeft
        _summary.ForeColor = Theme.TextColor
        _summary.BackColor = Theme.PanelColor

        Controls.Add(gridPanel)
        Controls.Add(venuePanel)
        Controls.Add(header)
        Controls.Add(_summary)

        ' Removed again in OnFormClosed so that the service stops calling into a closed form.
        AddHandler _service.Updated, AddressOf OnServiceUpdated
        AddHandler _uiTimer.Tick, AddressOf OnTick
    End Sub

    Private Sub BuildGrid()
        Theme.StyleGrid(_grid)
        _grid.Dock = DockStyle.Fill
        _grid.MultiSelect = False
        _grid.RowTemplate.Height = 28

        Dim columns As (Header As String, Width As Integer, IsYen As Boolean, Align As DataGridViewContentAlignment)() = {
            ("場", 78, False, DataGridViewContentAlignment.MiddleLeft),
            ("R", 40, False, DataGridViewContentAlignment.MiddleRight),
            ("着順", 104, False, DataGridViewContentAlignment.MiddleLeft),
            ("決まり手", 72, False, DataGridViewContentAlignment.MiddleCenter),
            ("1着", 104, False, DataGridViewContentAlignment.MiddleLeft),
            ("3連単", 86, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 50, False, DataGridViewContentAlignment.MiddleRight),
            ("3連複", 78, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 50, False, DataGridViewContentAlignment.MiddleRight),
            ("2連単", 74, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 50, False, DataGridViewContentAlignment.MiddleRight),
            ("2連複", 70, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 50, False, DataGridViewContentAlignment.MiddleRight),
            ("単勝", 64, True, DataGridViewContentAlignment.MiddleRight),
            ("複勝", 110, False, DataGridViewContentAlignment.MiddleRight),
            ("備考", 120, False, DataGridViewContentAlignment.MiddleLeft)
        }
        For Each c In columns
            ' Automatic sort compares cell values by ValueType. Without Integer, numbers would
            ' sort as text, putting 10 before 9.
            Dim column As New DataGridViewTextBoxColumn With {.HeaderText = c.Header, .Width = c.Width, .SortMode = DataGridViewColumnSortMode.Automatic}
            column.DefaultCellStyle.Alignment = c.Align
            column.HeaderCell.Style.Alignment = c.Align
            If c.IsYen Then
                column.ValueType = GetType(Integer)
                ' An Integer of 12340 in such a column displays as ¥12,340.
                column.DefaultCellStyle.Format = "¥#,0"
                column.DefaultCellStyle.Font = Theme.MonoFont
            End If
            _grid.Columns.Add(column)
        Next

        ' R と人気列は数値ソートさせる。
        For Each c In {ColRace, ColTriPop, ColTrioPop, ColExaPop, ColQuiPop}
            _grid.Columns(c).ValueType = GetType(Integer)
        Next
        _grid.Columns(ColNote).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        ' 場セルはペイントで左端に色帯を描くので、左に余白を空ける。
        _grid.Columns(ColVenue).DefaultCellStyle.Padding = New Padding(10, 0, 0, 0)
        ' 3連単は利益の柱なので目立たせる。
        _grid.Columns(ColTri).DefaultCellStyle.Font = Theme.MonoFontBold

        AddHandler _grid.CellPainting, AddressOf OnCellPainting
        AddHandler _grid.CellFormatting, AddressOf OnCellFormatting
        AddHandler _grid.CellClick,
            Sub(s, e)
                ' This is the only place that records a selection; Rebuild uses it to reselect the
                ' same race after rows are recreated.
                If e.RowIndex >= 0 Then _userSelected = TryCast(_grid.Rows(e.RowIndex).Tag, RaceResult)?.Race
            End Sub
        ' 結果の閲覧中にダブルクリックした行をメイン画面で選択する（閲覧が主目的なので閉じない）。
        AddHandler _grid.CellDoubleClick,
            Sub(s, e)
                If e.RowIndex < 0 Then Return
                Dim result = TryCast(_grid.Rows(e.RowIndex).Tag, RaceResult)
                If result IsNot Nothing Then _onSelectRace?.Invoke(result.Race)
            End Sub
    End Sub

    ''' <summary>
    ''' The timer starts here, and the first RefreshNow runs only once the form is shown, so the
    ''' first fetch is never started for a hidden form.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Theme.UseDarkScrollbars(_grid)
        _uiTimer.Start()
        RefreshNow()
    End Sub

    ''' <summary>
    ''' Cancelling the token makes any in-flight RefreshAsync end with OperationCanceledException,
    ''' which StartRefresh swallows.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        RemoveHandler _service.Updated, AddressOf OnServiceUpdated
        _uiTimer.Stop()
        _cts.Cancel()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>指定日の結果を表示する。</summary>
    Public Sub ShowDay(day As Date)
        If _datePicker.Value.Date <> day.Date Then _datePicker.Value = day.Date
    End Sub

    Private Sub OnServiceUpdated(sender As Object, e As EventArgs)
        ' BeginInvoke needs a window handle, so updates that arrive before the handle exists or
        ' after disposal are dropped.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        Try
            ' The flag is set through the form's message queue, so it is written only on the UI
            ' thread, like every other access. If the handle vanishes between the check and the
            ' call, the thrown InvalidOperationException drops the update.
            BeginInvoke(CType(Sub() _dirty = True, Action))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        If _dirty Then
            _dirty = False
            Rebuild()
        End If
        ' The status text is rebuilt on every tick, not only after a rebuild, so pending counts
        ' and times keep moving while the grid stays put.
        Dim day = _datePicker.Value.Date
        Dim pending = _service.PendingDetails(day)
        Dim last = _service.LastRefreshedAt(day)
        ' メイン画面の収集が自動で更新している日と一致するなら、
        ' 「裏で集まり続けている」ことを伝える（利用者が押す必要はない）。
        Dim collectedInBackground = IsCollectedInBackground(day)
        ' The parts are joined by two spaces and empty parts vanish. For example, a fetch in
        ' flight, 3 pending and a last refresh at 14:05:09 give "取得しています…  詳細を取得中（残り 3 レース）  最終更新
        ' 14:05:09".
        _status.Text = (If(_service.IsRefreshing OrElse _refreshing, "取得しています…", "")) &
                       (If(pending > 0, $"  詳細を取得中（残り {pending} レース）", "")) &
                       (If(last.HasValue, $"  最終更新 {last.Value:HH:mm:ss}", "")) &
                       (If(collectedInBackground, "  ※この日の結果はメイン画面が裏で自動取得しています", ""))
    End Sub

    ''' <summary>この日の結果を集めているのが自動収集かどうか。集めている間だけ、更新ボタンの仕事（入れ替え）を請け負える。</summary>
    Private Function IsCollectedInBackground(day As Date) As Boolean
        ' All three conditions must hold; a collector that is stopped, or is running for another
        ' day, leaves fetching to this form.
        Return _collector IsNot Nothing AndAlso _collector.IsRunning AndAlso _collector.RaceDate = day.Date
    End Function

    ''' <summary>表示中の日を自動収集している最中なら入れ替えを依頼し、
    ''' それ以外はこの画面が直接取得する。</summary>
    Private Sub RefreshNow()
        ' When the collector is gathering this day, the refresh is handed to it, so the form does
        ' not start a second fetch of the same day.
        If IsCollectedInBackground(_datePicker.Value.Date) Then
            _collector.RequestRefresh()
        Else
            StartRefresh()
        End If
    End Sub

    ''' <summary>対象日の場をチェックボックス行で並べる。結果のある場に加え、
    ''' 監視中の日なら番組表の場一覧も含める。</summary>
    Private Sub RefreshVenueStrip(results As IReadOnlyList(Of RaceResult))
        Dim day = _datePicker.Value.Date
        ' The set removes duplicates: a venue with results that also appears in the monitor's
        ' programme gets one toggle.
        Dim venues As New HashSet(Of Integer)(results.Select(Function(r) r.Jcd))
        Dim dayVenues = If(_monitor.RaceDate = day, _monitor.GetVenues(), Array.Empty(Of VenueDay)())
        For Each venue In dayVenues
            venues.Add(venue.Jcd)
        Next

        ' Ordering by code makes the key depend only on which venues exist, not on the order
        ' results arrive.
        Dim ordered = venues.OrderBy(Function(j) j).ToList()
        Dim key = String.Join(",", ordered)
        ' 作り直すと選択・スクロール位置が飛ぶため、場の並びが変わったときだけ再構築する。
        If _venueKey IsNot Nothing AndAlso key = _venueKey Then Return
        _venueKey = key
        _venueStrip.SuspendLayout()
        ' The old toggles are disposed, so their handles and handlers do not pile up.
        For Each old In _venueStrip.Controls.Cast(Of Control)().ToList()
            old.Dispose()
        Next
        _venueStrip.Controls.Clear()
        For Each jcd In ordered
            Dim programmeVenue = dayVenues.FirstOrDefault(Function(x) x.Jcd = jcd)
            ' Venue grades are appended after a space. No grade is shown when the venue is missing
            ' from the programme, when its grade is empty, or when it is "一般".
            Dim suffix = If(programmeVenue Is Nothing OrElse programmeVenue.Grade = "" OrElse programmeVenue.Grade = "一般", "", " " & programmeVenue.Grade)
            Dim cb As New CheckBox With {
                .Text = VenueCatalog.VenueName(jcd) & suffix, .Tag = jcd, .Appearance = Appearance.Button,
                .FlatStyle = FlatStyle.Flat, .Size = New Size(84, 28), .TextAlign = ContentAlignment.MiddleCenter,
                .Margin = New Padding(0, 0, 4, 4), .Font = Theme.SmallFont,
                .Checked = Not _settings.Ui.ResultHiddenVenues.Contains(jcd), .Cursor = Cursors.Hand}
            StyleToggle(cb)
            AddHandler cb.CheckedChanged,
                Sub(s, e)
                    StyleToggle(cb)
                    If cb.Checked Then
                        ' Only the settings set and the dirty flag change here. The next tick's
                        ' Rebuild filters the rows and finds the same key, so the strip is left
                        ' alone.
                        _settings.Ui.ResultHiddenVenues.Remove(CInt(cb.Tag))
                    Else
                        _settings.Ui.ResultHiddenVenues.Add(CInt(cb.Tag))
                    End If
                    _dirty = True
                End Sub
            _venueStrip.Controls.Add(cb)
        Next
        _venueStrip.ResumeLayout()
        ' スクロールバーが出ないよう、行に必要な高さへ上部バーを広げる。
        FitVenueRow()
    End Sub

    Private Sub FitVenueRow()
        Dim host = _venueStrip.Parent
        If host Is Nothing OrElse _venueStrip.Width <= 0 Then Return
        _venueStrip.PerformLayout()
        ' Thirty-two is one row of 28-pixel toggles plus the 4-pixel bottom margin, the minimum
        ' even for an empty strip.
        Dim needed = 32
        For Each control As Control In _venueStrip.Controls
            ' PerformLayout just above places the toggles first, so Bottom reflects wrapping. For
            ' example, a second row starting at 32 gives 32+28+4 = 64.
            needed = Math.Max(needed, control.Bottom + control.Margin.Bottom)
        Next
        ' With the bar's padding of 8 above and 4 below, one row needs 32+12 = 44, the bar's
        ' initial height. Two rows need 76.
        Dim total = needed + host.Padding.Vertical
        ' Assigning only on change avoids extra layout passes, since a height change resizes the
        ' strip and fires SizeChanged again.
        If host.Height <> total Then host.Height = total
    End Sub

    Private Shared Sub StyleToggle(cb As CheckBox)
        Dim color = Theme.VenueColor(CInt(cb.Tag))
        cb.FlatAppearance.BorderColor = If(cb.Checked, color, Theme.BorderColor)
        ' The checked back color is set even while unchecked, so the flat button shows the tint
        ' immediately when toggled on.
        cb.FlatAppearance.CheckedBackColor = Theme.Blend(Theme.PanelColor, color, 0.25)
        cb.BackColor = If(cb.Checked, Theme.Blend(Theme.PanelColor, color, 0.25), Theme.PanelColor)
        cb.ForeColor = If(cb.Checked, Theme.TextColor, Theme.FaintColor)
    End Sub

    Private Sub SetAllVenues(visible As Boolean)
        ' Each toggle whose state actually changes raises CheckedChanged, updating the hidden set
        ' and marking the grid dirty. Toggles already in the requested state are left untouched.
        For Each cb In _venueStrip.Controls.OfType(Of CheckBox)()
            cb.Checked = visible
        Next
    End Sub

    Private Sub Rebuild()
        Dim results = _service.GetResults(_datePicker.Value.Date)
        RefreshVenueStrip(results)
        ' Hidden venues are filtered out here and not in the service, so the summary counts only
        ' the rows on screen.
        Dim visible = results.Where(Function(r) Not _settings.Ui.ResultHiddenVenues.Contains(r.Jcd)).ToList()

        ' Sort, selection and scroll position are captured before Rows.Clear, which discards them.
        Dim sortColumn = _grid.SortedColumn
        Dim sortDirection = If(_grid.SortOrder = SortOrder.Descending, ListSortDirection.Descending,
                               ListSortDirection.Ascending)
        Dim selected = _userSelected
        Dim firstIndex = _grid.FirstDisplayedScrollingRowIndex

        _grid.SuspendLayout()
        _grid.Rows.Clear()
        Dim buffer As New List(Of DataGridViewRow)()
        For Each result In visible
            Dim row As New DataGridViewRow()
            row.CreateCells(_grid)
            row.Tag = result
            row.Cells(ColVenue).Value = VenueCatalog.VenueName(result.Jcd)
            row.Cells(ColRace).Value = result.RaceNo
            row.Cells(ColOrder).Value = result.OrderText
            row.Cells(ColTechnique).Value = result.Technique
            row.Cells(ColWinner).Value = If(result.Winner?.Name, "")

            SetPayout(row, ColTri, ColTriPop, result.PayoutOf(BetType.Trifecta))
            SetPayout(row, ColTrio, ColTrioPop, result.PayoutOf(BetType.Trio))
            SetPayout(row, ColExa, ColExaPop, result.PayoutOf(BetType.Exacta))
            SetPayout(row, ColQui, ColQuiPop, result.PayoutOf(BetType.Quinella))
            SetPayout(row, ColWin, -1, result.PayoutOf(BetType.Win))

            row.Cells(ColPlace).Value = String.Join(" / ", result.PayoutsOf(BetType.Place).
                                                    Select(Function(p) $"{p.Combination}:¥{p.PayoutYen:#,0}"))

            Dim notes As New List(Of String)
            If result.ReturnedBoats.Count > 0 Then notes.Add("返還 " & String.Join(",", result.ReturnedBoats))
            If result.Note <> "" Then notes.Add(result.Note)
            If Not result.IsDetailed Then notes.Add("詳細を取得中")
            row.Cells(ColNote).Value = String.Join("  ", notes)
            buffer.Add(row)
        Next
        ' Adding the rows in one AddRange avoids a per-row layout and paint while the grid fills.
        _grid.Rows.AddRange(buffer.ToArray())

        ' The sort is reapplied before the selection search because sorting changes row indices.
        If sortColumn IsNot Nothing Then _grid.Sort(sortColumn, sortDirection)
        If selected.HasValue Then
            For Each row As DataGridViewRow In _grid.Rows
                ' Every row added above carries a RaceResult in Tag, so the direct cast holds. The
                ' race is matched by key, not by index.
                If DirectCast(row.Tag, RaceResult).Race = selected.Value Then
                    _grid.CurrentCell = row.Cells(ColVenue)
                    Exit For
                End If
            Next
        End If
        ' With no recorded click the grid would otherwise select its first row on its own.
        If Not selected.HasValue Then _grid.CurrentCell = Nothing
        ' The old scroll index is reused only if still in range; with fewer rows than before it is
        ' skipped.
        If firstIndex >= 0 AndAlso firstIndex < _grid.RowCount Then _grid.FirstDisplayedScrollingRowIndex = firstIndex
        _grid.ResumeLayout()

        UpdateSummary(visible)
    End Sub

    Private Shared Sub SetPayout(row As DataGridViewRow, payoutCol As Integer, popCol As Integer, p As PayoutEntry)
        ' A missing or non-positive payout leaves both cells empty, not zero, so those rows show
        ' blanks.
        If p Is Nothing OrElse p.PayoutYen <= 0 Then Return
        row.Cells(payoutCol).Value = p.PayoutYen
        ' Win passes -1 for the popularity column because the grid has none for it.
        If popCol >= 0 AndAlso p.Popularity > 0 Then row.Cells(popCol).Value = p.Popularity
    End Sub

    ''' <summary>表示中の内容を即座に集計して下段に出す（配当傾向の確認に使う）。</summary>
    Private Sub UpdateSummary(visible As List(Of RaceResult))
        If visible.Count = 0 Then
            _summary.Text = "結果はまだありません。"
            Return
        End If
        Dim withWinner = visible.Where(Function(r) r.Winner IsNot Nothing).ToList()
        Dim tris = visible.Select(Function(r) r.PayoutOf(BetType.Trifecta)).
            Where(Function(p) p IsNot Nothing AndAlso p.PayoutYen > 0).ToList()
        Dim parts As New List(Of String) From {$"表示 {visible.Count} レース"}
        If withWinner.Count > 0 Then
            ' For example, 7 wins by boat 1 out of 12 races with a winner gives "7/12（58%）"; races
            ' without a winner are left out of both counts.
            Dim inCount = withWinner.Where(Function(r) r.Winner.Boat = 1).Count()
            parts.Add($"1号艇1着 {inCount}/{withWinner.Count}（{inCount * 100.0 / withWinner.Count:0}%）")
        End If
        If tris.Count > 0 Then
            Dim payouts = tris.Select(Function(p) p.PayoutYen).OrderBy(Function(v) v).ToList()
            ' With 4 payouts of 1200, 3400, 8800 and 15600 the median is (3400+8800)\2 = 6100.
            ' With an odd count such as 1200, 3400 and 8800 it is the middle value, 3400. The even
            ' case uses integer division and drops any half yen.
            Dim median = If(payouts.Count Mod 2 = 1,
                            payouts(payouts.Count \ 2), (payouts(payouts.Count \ 2 - 1) + payouts(payouts.Count \ 2)) \ 2)
            parts.Add($"3連単 平均 ¥{payouts.Average():#,0} / 中央値 ¥{median:#,0}")
            parts.Add($"万舟 {payouts.Where(Function(v) v >= BigPayout).Count()} 本")
            ' The share is taken over races with a positive trifecta payout, not over every
            ' visible race.
            Dim popular = tris.Where(Function(p) p.Popularity = 1).Count()
            parts.Add($"1番人気決着 {popular} 本（{popular * 100.0 / tris.Count:0}%）")
        End If
        _summary.Text = String.Join("    ", parts)
    End Sub

    ''' <summary>配当は額や人気で色味を変え、決まり手・複勝・備考は落ち着いた色で出す。</summary>
    Private Sub OnCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return
        Select Case e.ColumnIndex
            Case ColTri
                ' An empty cell counts as 0, so it keeps the default color. Payouts of 10000 to
                ' 49999 turn amber and 50000 or more turn red.
                Dim payout = If(TypeOf e.Value Is Integer, CInt(e.Value), 0)
                ' 3連単は大きく出ることが多いので、万舟以上を目立たせるだけに留める。
                If payout >= BigPayout Then e.CellStyle.ForeColor = If(payout >= 50000, Theme.RedColor, Theme.AmberColor)
            Case ColTriPop, ColTrioPop, ColExaPop, ColQuiPop
                Dim pop = If(TypeOf e.Value Is Integer, CInt(e.Value), 0)
                ' Only popularity 1 is accented; every other value, and empty cells, are dimmed.
                e.CellStyle.ForeColor = If(pop = 1, Theme.AccentColor, Theme.DimColor)
            Case ColTechnique, ColPlace, ColNote
                e.CellStyle.ForeColor = Theme.DimColor
        End Select
        ' Copying the color into the selection style keeps the highlight colors on the selected
        ' row.
        e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
    End Sub

    Private Sub OnCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex < 0 Then Return
        Dim result = TryCast(_grid.Rows(e.RowIndex).Tag, RaceResult)
        If result Is Nothing Then Return
        If e.ColumnIndex = ColVenue Then
            ' The whole cell is painted normally first, then a 4-pixel venue-colored bar is drawn
            ' 2 pixels from the left edge and inset 4 pixels top and bottom. The column's 10-pixel
            ' left padding keeps the text clear of it.
            e.Paint(e.CellBounds, DataGridViewPaintParts.All)
            Using brush As New SolidBrush(Theme.VenueColor(result.Jcd))
                e.Graphics.FillRectangle(brush, e.CellBounds.X + 2, e.CellBounds.Y + 4, 4, e.CellBounds.Height - 8)
            End Using
            e.Handled = True
        ElseIf e.ColumnIndex = ColOrder AndAlso result.OrderText <> "" Then
            ' Only the background is painted here and Theme.DrawCombination draws the order.
            ' Handled stops the default text from being drawn over it; an empty order falls
            ' through to normal painting.
            e.PaintBackground(e.CellBounds, True)
            Theme.DrawCombination(e.Graphics, result.OrderText, e.CellBounds, Theme.UiFontBold)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Only one fetch runs at a time. The flag is read and set on the UI thread, so a second
    ''' click while a fetch is in flight does nothing; a date picked meanwhile is fetched when
    ''' it ends.
    ''' </summary>
    Private Async Sub StartRefresh()
        If _refreshing Then Return
        _refreshing = True
        ' The day is read before the await, so the fetch and the later comparison refer to the
        ' date picked when the fetch started.
        Dim day = _datePicker.Value.Date
        Try
            ' Task.Run unwraps the Task returned by RefreshAsync, so the await lasts until the
            ' fetch itself completes.
            Await Task.Run(Function() _service.RefreshAsync(day, _cts.Token))
        Catch ex As OperationCanceledException
        Finally
            _refreshing = False
            ' Marking dirty in Finally means a cancelled fetch still leads to one rebuild on the
            ' next tick.
            _dirty = True
        End Try
        ' A date picked while that fetch ran gets its own fetch now.
        If Not IsDisposed AndAlso _datePicker.Value.Date <> day Then RefreshNow()
    End Sub
End Class
