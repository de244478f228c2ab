' Shows one day's purchase records from the app's own ledger in an upper grid and the Teleboat
' contract list in a lower grid, so the two can be compared side by side. Rebuild fills the upper
' grid from the ledger. It runs when the date changes, when the refresh button is pressed, and
' from a 2-second timer, but only when the day's entry set differs from what is shown.
' LayoutCombos lays out the combination cells, and that one layout drives both the custom painting
' and the row heights. The lower grid is filled only through the injected fetch delegate, once on
' show and again on each button press, and a flag stops fetches from overlapping.
Option Strict On

Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models
Imports SyraFen.Core.Purchase
Imports SyraFen.Teleboat

''' <summary>購入記録 —— 日付の帳簿 ＋ 実際の契約一覧の二部からなる「自動運転の監視盤」。
''' 上段=このアプリの帳簿、下段=テレボートの契約一覧そのもの。
''' 両者を見比べて「自動運転が何をしたか／してくれたか」を確かめる。下段は副作用ゼロ（照会のみ）。
''' 取得時だけブラウザを開き、終わったら閉じる（= その間テレボートにログインできるのは一人）。</summary>
Friend NotInheritable Class PurchaseHistoryForm
    Inherits Form

    ''' <summary>
    ''' Indexes into the ledger grid's columns. They must follow the order of the headers passed to
    ''' AddColumns in BuildLedgerSection, or formatting, painting and width handling will hit the
    ''' wrong column.
    ''' </summary>
    Private Const ColTime As Integer = 0
    Private Const ColVenue As Integer = 1
    Private Const ColRace As Integer = 2
    Private Const ColBetType As Integer = 3
    Private Const ColCombos As Integer = 4
    Private Const ColPoints As Integer = 5
    Private Const ColAmount As Integer = 6
    Private Const ColStatus As Integer = 7
    Private Const ColMessage As Integer = 8

    ''' <summary>
    ''' Indexes into the contract grid's columns, matching the order of the headers given to
    ''' AddColumns in BuildContractSection.
    ''' </summary>
    Private Const CColNo As Integer = 0
    Private Const CColTime As Integer = 1
    Private Const CColVenue As Integer = 2
    Private Const CColAmount As Integer = 3
    Private Const CColPayout As Integer = 4
    Private Const CColResult As Integer = 5

    ''' <summary>
    ''' Source of the upper grid. Here it is only read, by Rebuild and by the timer's comparison.
    ''' </summary>
    Private ReadOnly _ledger As PurchaseLedger
    Private ReadOnly _clock As IClock
    ''' <summary>
    ''' Invoked with the race of a double-clicked ledger row. It may be Nothing, in which case a
    ''' double-click does nothing.
    ''' </summary>
    Private ReadOnly _onSelectRace As Action(Of RaceKey)
    ''' <summary>
    ''' Supplies the lower grid and is awaited only inside FetchContractsAsync.
    ''' </summary>
    Private ReadOnly _fetchAccount As Func(Of Task(Of TeleboatAccountSnapshot))

    Private ReadOnly _datePicker As New DateTimePicker()
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _summary As New Label()

    Private ReadOnly _split As New SplitContainer()
    Private ReadOnly _contractGrid As New DataGridView()
    Private ReadOnly _contractSummary As New Label()
    Private ReadOnly _contractStatus As New Label()
    Private ReadOnly _fetchButton As New Button()
    ''' <summary>
    ''' Polls every 2000 ms. It is started in OnShown and stopped in OnFormClosed.
    ''' </summary>
    Private ReadOnly _uiTimer As New Timer() With {.Interval = 2000}
    ''' <summary>
    ''' True while a fetch is in flight, so a call during it returns at once instead of starting a
    ''' second session.
    ''' </summary>
    Private _fetching As Boolean
    ''' <summary>The ledger entries the grid shows, so the timer rebuilds it only when they change.</summary>
    Private _shownEntries As HashSet(Of LedgerEntry)

    ''' <summary>
    ''' Only builds controls and wires handlers. No data is loaded until OnShown, so both grids stay
    ''' empty until the form is first displayed.
    ''' </summary>
    Public Sub New(ledger As PurchaseLedger, clock As IClock, day As Date,
                   onSelectRace As Action(Of RaceKey),
                   fetchAccount As Func(Of Task(Of TeleboatAccountSnapshot)))
        _ledger = ledger
        _clock = clock
        _onSelectRace = onSelectRace
        _fetchAccount = fetchAccount

        Text = "購入記録"
        Theme.StyleForm(Me)
        Size = New Size(1100, 820)
        MinimumSize = New Size(760, 560)
        StartPosition = FormStartPosition.CenterParent

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 52,
            .BackColor = Theme.PanelColor, .Padding = New Padding(12, 0, 12, 0)}
        Dim title As New Label With {.Text = "購入記録", .Font = Theme.HeadingFont,
            .ForeColor = Theme.AccentColor, .AutoSize = True, .Location = New Point(12, 14)}
        _datePicker.Format = DateTimePickerFormat.Custom
        _datePicker.CustomFormat = "yyyy/MM/dd (ddd)"
        _datePicker.Width = 150
        _datePicker.Location = New Point(130, 13)
        ' Value is set before the ValueChanged handler is attached, so this assignment does not
        ' trigger Rebuild.
        _datePicker.Value = day.Date
        AddHandler _datePicker.ValueChanged, Sub() Rebuild()
        Dim refresh As New Button With {.Text = "更新", .Size = New Size(64, 28), .Location = New Point(300, 12)}
        Theme.StyleButton(refresh)
        AddHandler refresh.Click, Sub() Rebuild()
        header.Controls.AddRange(New Control() {title, _datePicker, refresh})

        _split.Dock = DockStyle.Fill
        _split.Orientation = Orientation.Horizontal
        _split.SplitterWidth = 6
        _split.BackColor = Theme.BorderColor
        _split.Panel1.BackColor = BackColor
        _split.Panel2.BackColor = BackColor
        BuildLedgerSection(_split.Panel1)
        BuildContractSection(_split.Panel2)

        ' The fill-docked split must be added before the top-docked header. WinForms docks the
        ' last-added control first, so the header takes its 52 pixels and the split fills what is
        ' left.
        Controls.Add(_split)
        Controls.Add(header)

        ' Rows are rebuilt only when the ledger changed, so the scroll position and selection stay.
        AddHandler _uiTimer.Tick, Sub() If Not _shownEntries.SetEquals(_ledger.Entries(_datePicker.Value.Date)) Then Rebuild()
    End Sub

    Private Sub BuildLedgerSection(host As Control)
        Theme.StyleGrid(_grid)
        _grid.Dock = DockStyle.Fill
        _grid.MultiSelect = False
        _grid.RowTemplate.Height = 28
        _grid.AllowUserToResizeRows = False
        AddColumns(_grid, {("時刻", 70, DataGridViewContentAlignment.MiddleCenter),
                           ("場", 70, DataGridViewContentAlignment.MiddleLeft),
                           ("R", 36, DataGridViewContentAlignment.MiddleRight),
                           ("券種", 56, DataGridViewContentAlignment.MiddleCenter),
                           ("組番", 260, DataGridViewContentAlignment.MiddleLeft),
                           ("点数", 50, DataGridViewContentAlignment.MiddleRight),
                           ("金額", 90, DataGridViewContentAlignment.MiddleRight),
                           ("状態", 90, DataGridViewContentAlignment.MiddleCenter),
                           ("備考", 200, DataGridViewContentAlignment.MiddleLeft)})
        ' The cell holds the plain number and the column format displays it, so 1200 shows as
        ' ¥1,200.
        _grid.Columns(ColAmount).DefaultCellStyle.Format = "¥#,0"
        _grid.Columns(ColAmount).DefaultCellStyle.Font = Theme.MonoFont
        ' The combinations column absorbs spare width but never drops below 260 pixels. Every
        ' change to its width re-runs the row heights through ScheduleRowHeights.
        With _grid.Columns(ColCombos)
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            .MinimumWidth = 260
        End With
        _grid.Columns(ColMessage).DefaultCellStyle.WrapMode = DataGridViewTriState.True
        ' 組番は折り返し表示＋動的行高で全体を示す。組番セルはグリフで描画するため自前ペイント。
        AddHandler _grid.CellPainting, AddressOf OnCombosCellPainting
        AddHandler _grid.ColumnWidthChanged, Sub(s, e)
                                                 If e.Column.Index = ColCombos Then ScheduleRowHeights()
                                             End Sub
        AddHandler _grid.CellFormatting, AddressOf OnCellFormatting
        AddHandler _grid.CellDoubleClick,
            Sub(s, e)
                ' Header double-clicks arrive with RowIndex -1 and are ignored.
                If e.RowIndex < 0 Then Return
                Dim entry = TryCast(_grid.Rows(e.RowIndex).Tag, LedgerEntry)
                If entry IsNot Nothing Then _onSelectRace?.Invoke(RaceKeyOf(entry))
            End Sub

        Dim caption = SectionCaption("このアプリで出した注文")
        Dim gridHost As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 0, 12, 0)}
        gridHost.Controls.Add(_grid)
        StyleSummary(_summary)
        ' The same docking rule applies here: the fill panel is added first, so the caption docks
        ' to the top and the summary to the bottom.
        host.Controls.Add(gridHost)
        host.Controls.Add(caption)
        host.Controls.Add(_summary)
    End Sub

    ''' <summary>組番を段ぐり（幅 <paramref name="width"/> ピクセルで折り返し）に並べ、各々の配置矩形と総段数を返す。</summary>
    Private Shared Function LayoutCombos(combos As IReadOnlyList(Of String), width As Integer) _
        As (Rects As List(Of Rectangle), Lines As Integer)
        Dim rects As New List(Of Rectangle)()
        Dim x = 0, line = 0
        For Each combo In combos
            ' Math.Max gives a combination that parses to zero cells the width of one cell.
            Dim cells = Math.Max(1, BetTypeInfo.ParseCombination(combo).Length)
            Dim w = 6 + cells * 20 + (cells - 1) * 12 + 8
            If x > 0 AndAlso x + w > width Then
                x = 0
                line += 1
            End If
            rects.Add(New Rectangle(x, line * ComboLineHeight, w, ComboLineHeight))
            x += w
        Next
        Return (rects, line + 1)
    End Function

    ''' <summary>
    ''' Merges a burst of ColumnWidthChanged events into one deferred UpdateRowHeights via
    ''' BeginInvoke. It is skipped before the grid has a handle, since BeginInvoke needs one.
    ''' </summary>
    Private Sub ScheduleRowHeights()
        If _rowHeightsPending OrElse Not _grid.IsHandleCreated Then Return
        _rowHeightsPending = True
        _grid.BeginInvoke(New Action(
            Sub()
                ' The flag is cleared before the pass runs, so the next width change schedules a
                ' fresh one. The disposed check covers the form closing before the queued call
                ' executes.
                _rowHeightsPending = False
                If Not _grid.IsDisposed Then UpdateRowHeights()
            End Sub))
    End Sub

    Private Sub UpdateRowHeights()
        ' Uses the same width minus 4 as OnCombosCellPainting, so the computed line count matches
        ' the painted lines. Height is lines × 26 + 4 but at least 28: one line gives 30, two
        ' lines give 56.
        Dim width = _grid.Columns(ColCombos).Width - 4
        For Each row As DataGridViewRow In _grid.Rows
            Dim entry = TryCast(row.Tag, LedgerEntry)
            If entry Is Nothing Then Continue For
            Dim h = Math.Max(28, LayoutCombos(entry.Combinations, width).Lines * ComboLineHeight + 4)
            If row.Height <> h Then row.Height = h
        Next
    End Sub

    ''' <summary>組番（グリフ × n）を段ぐりで描く。選択色のときも塗りつぶしは残し、グリフの色は変えない。</summary>
    Private Sub OnCombosCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex <> ColCombos Then Return
        Dim entry = TryCast(_grid.Rows(e.RowIndex).Tag, LedgerEntry)
        If entry Is Nothing Then Return
        ' Passing True paints the selection background when the cell is selected, and the glyphs
        ' are then drawn over it in their normal colours.
        e.PaintBackground(e.CellBounds, True)
        Dim layout = LayoutCombos(entry.Combinations, e.CellBounds.Width - 4)
        ' The clip keeps boxes that would run past the cell's bottom edge inside the cell, for
        ' example before the row heights have been updated.
        e.Graphics.SetClip(e.CellBounds)
        For i = 0 To layout.Rects.Count - 1
            Dim r = layout.Rects(i)
            ' The 2-pixel offset pairs with the 4 pixels taken off the layout width, leaving a
            ' margin on each side.
            r.Offset(e.CellBounds.X + 2, e.CellBounds.Y + 2)
            Theme.DrawCombination(e.Graphics, entry.Combinations(i), r, Theme.UiFontBold)
        Next
        e.Graphics.ResetClip()
        ' Handled stops the grid's default drawing of the space-joined text that Rebuild stores in
        ' this cell.
        e.Handled = True
    End Sub

    Private Sub OnCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.ColumnIndex <> ColStatus Then Return
        Dim entry = TryCast(_grid.Rows(e.RowIndex).Tag, LedgerEntry)
        If entry Is Nothing Then Return
        ' The colour comes from StatusColor for the entry held in the row's Tag and is set on the
        ' cell's own Style.
        _grid.Rows(e.RowIndex).Cells(ColStatus).Style.ForeColor = StatusColor(entry.Status)
    End Sub

    ''' <summary>帳簿（このアプリが書いた成否）＝当日分で更新する上段。下段（テレボート契約一覧）はここでは触らない。</summary>
    Private Sub Rebuild()
        ' Race is split on hyphens. Part 1 is the venue number looked up in VenueCatalog, and part
        ' 2 is the race number with leading zeros removed, so "07" shows as "7". With fewer parts,
        ' the venue cell shows the raw Race and the race cell is empty.
        Dim day = _datePicker.Value.Date
        Dim entries = _ledger.Entries(day).OrderByDescending(Function(e) e.Time).ToList()
        ' Records exactly what is shown. The timer compares this set with SetEquals to skip
        ' rebuilds that would reset scroll position and selection.
        _shownEntries = New HashSet(Of LedgerEntry)(entries)
        _grid.SuspendLayout()
        _grid.Rows.Clear()
        For Each entry In entries
            Dim parts = entry.Race.Split("-"c)
            Dim venue = If(parts.Length >= 2, VenueCatalog.VenueName(CInt(parts(1))), entry.Race)
            Dim rnum = If(parts.Length >= 3, parts(2).TrimStart("0"c), "")
            ' The status text gets the contract number appended only for Confirmed entries with a
            ' non-empty ReceiptNo. Points and amount are stored as numbers and formatted by the
            ' column styles.
            Dim row = _grid.Rows.Add(entry.Time.ToString("HH:mm:ss"), venue, rnum,
                                     BetTypeInfo.DisplayName(entry.BetType),
                                     String.Join(" ", entry.Combinations), entry.Combinations.Count, entry.TotalYen,
                                     StatusText(entry.Status) &
                                         If(entry.Status = LedgerStatus.Confirmed AndAlso entry.ReceiptNo <> "",
                                            $"（契約 {entry.ReceiptNo}）", ""),
                                     entry.Message)
            ' The Tag links each row to its entry. Painting, formatting, double-click and
            ' UpdateRowHeights all read the entry back from it.
            _grid.Rows(row).Tag = entry
        Next
        ' Heights are computed directly here, not scheduled, because every row was just replaced.
        UpdateRowHeights()
        _grid.ResumeLayout()

        ' Only Confirmed, Unknown and Prepared are totalled, while Reserved, Failed and DryRun
        ' rows are listed but not summed. The Confirmed total always appears, even as 0件 0円, and
        ' the other two appear only when present.
        Dim placed = entries.Where(Function(e) e.Status = LedgerStatus.Confirmed).ToList()
        Dim review = entries.Where(Function(e) e.Status = LedgerStatus.Unknown).ToList()
        Dim prepared = entries.Where(Function(e) e.Status = LedgerStatus.Prepared).ToList()
        Dim totals As New List(Of String)
        totals.Add($"成立: {placed.Count}件 計 {placed.Sum(Function(e) e.TotalYen):#,0}円")
        If review.Count > 0 Then totals.Add($"要確認: {review.Count}件 計 {review.Sum(Function(e) e.TotalYen):#,0}円")
        If prepared.Count > 0 Then totals.Add($"入力のみ: {prepared.Count}件 計 {prepared.Sum(Function(e) e.TotalYen):#,0}円")
        _summary.Text = String.Join("　", totals) & "（実際に買った分は、下のテレボートの契約一覧で確かめられます）"
    End Sub

    Private Sub OnContractCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Only the result and payout cells are coloured: accent for a hit contract and dim
        ' otherwise, using the Tag set in ShowContracts.
        If e.ColumnIndex <> CColResult AndAlso e.ColumnIndex <> CColPayout Then Return
        Dim entry = TryCast(_contractGrid.Rows(e.RowIndex).Tag, TeleboatContractEntry)
        If entry Is Nothing Then Return
        e.CellStyle.ForeColor = If(entry.Hit, Theme.AccentColor, Theme.DimColor)
    End Sub

    Private Sub ShowContracts(contracts As IReadOnlyList(Of TeleboatContractEntry))
        _contractGrid.SuspendLayout()
        _contractGrid.Rows.Clear()
        ' Sorts descending by ordinal comparison of the contract number strings. For digit strings
        ' of equal length, this puts the largest number first.
        For Each c In contracts.OrderByDescending(Function(x) x.ContractNo, StringComparer.Ordinal)
            Dim row = _contractGrid.Rows.Add(c.ContractNo, ShortTime(c.ContractTime), c.Venue,
                                             $"{c.TotalAmountYen:#,0}円",
                                             If(c.PayoutAmountYen.HasValue, $"{c.PayoutAmountYen.Value:#,0}円", ""),
                                             If(c.Hit, "的中", ""))
            _contractGrid.Rows(row).Tag = c
        Next
        _contractGrid.ResumeLayout()

        ' A missing payout counts as 0 in the paid total. The balance format always shows a sign,
        ' so paid 1,500 against bought 2,000 shows -500, and equal amounts show 0.
        Dim bought = contracts.Sum(Function(c) c.TotalAmountYen)
        Dim paid = contracts.Sum(Function(c) c.PayoutAmountYen.GetValueOrDefault())
        Dim hits = contracts.Where(Function(c) c.Hit).Count()
        _contractSummary.Text =
            $"本日 {contracts.Count}件　購入 {bought:#,0}円　払戻 {paid:#,0}円　収支 {paid - bought:+#,0;-#,0;0}円　的中 {hits}件"
    End Sub

    ''' <summary>
    ''' Turns text like "9時5分" into "09:05" by reading the hour and minute digits. Text without that
    ''' pattern is returned unchanged.
    ''' </summary>
    Private Shared Function ShortTime(contractTime As String) As String
        Dim m = System.Text.RegularExpressions.Regex.Match(contractTime, "(\d{1,2})時(\d{1,2})分")
        If Not m.Success Then Return contractTime
        Return $"{CInt(m.Groups(1).Value):00}:{CInt(m.Groups(2).Value):00}"
    End Function

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Theme.UseDarkScrollbars(_grid)
        Theme.UseDarkScrollbars(_contractGrid)
        ' Set here because the split's height is final only after layout. A split 700 pixels high
        ' gives the upper pane 385.
        _split.SplitterDistance = CInt(_split.Height * 0.55)
        ' Starting the timer before Rebuild works because ticks arrive through the message loop
        ' after OnShown returns. By then Rebuild has set _shownEntries, which the tick handler
        ' reads.
        _uiTimer.Start()
        Rebuild()
        ' Not awaited. FetchContractsAsync catches its own exceptions and reports them in the
        ' status label.
        FetchContractsAsync()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stops the ticks, so the ledger is no longer polled or the grid rebuilt after the form
        ' closes.
        _uiTimer.Stop()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>（開いているフォームへの再指定用）表示対象の日を切り替える。</summary>
    Public Sub ShowDay(day As Date)
        ' Assigning Value raises ValueChanged, which runs Rebuild. Passing the date already shown
        ' does nothing.
        If _datePicker.Value.Date <> day.Date Then _datePicker.Value = day.Date
    End Sub

    Private Shared Sub AddColumns(grid As DataGridView,
                                  cols As (Header As String, Width As Integer, Align As DataGridViewContentAlignment)())
        For Each c In cols
            Dim col As New DataGridViewTextBoxColumn With {.HeaderText = c.Header, .Width = c.Width}
            ' With sorting off, header clicks do not reorder rows, so rows stay in the order
            ' Rebuild or ShowContracts produced.
            col.SortMode = DataGridViewColumnSortMode.NotSortable
            col.DefaultCellStyle.Alignment = c.Align
            col.HeaderCell.Style.Alignment = c.Align
            grid.Columns.Add(col)
        Next
    End Sub

    Private Shared Function SectionCaption(text As String) As Label
        Return New Label With {.Text = text, .Dock = DockStyle.Top, .Height = 32,
            .Font = Theme.UiFontBold, .ForeColor = Theme.AccentColor,
            .Padding = New Padding(12, 8, 0, 0)}
    End Function

    Private Shared Sub StyleSummary(l As Label)
        ' Summaries dock at the bottom of their section, captions and bars at the top, and the
        ' grid fills the middle.
        l.Dock = DockStyle.Bottom
        l.Height = 32
        l.Padding = New Padding(14, 0, 0, 0)
        l.TextAlign = ContentAlignment.MiddleLeft
        l.ForeColor = Theme.TextColor
        l.BackColor = Theme.PanelColor
    End Sub

    Private Shared Function RaceKeyOf(entry As LedgerEntry) As RaceKey
        Dim parts = entry.Race.Split("-"c)
        ' Expects Race to hold a yyyyMMdd date in part 0 and numeric venue and race numbers in
        ' parts 1 and 2. The invariant culture keeps the user's locale from affecting the date
        ' parse.
        Dim d = Date.ParseExact(parts(0), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        Return New RaceKey(d, CInt(parts(1)), CInt(parts(2)))
    End Function

    Private Shared Function StatusText(s As LedgerStatus) As String
        Select Case s
            Case LedgerStatus.Reserved : Return "処理中"
            Case LedgerStatus.Confirmed : Return "成立"
            Case LedgerStatus.Failed : Return "失敗"
            Case LedgerStatus.DryRun : Return "動作確認"
            Case LedgerStatus.Unknown : Return "要確認"
            Case LedgerStatus.Prepared : Return "入力のみ"
            ' Any status not listed shows its enum name.
            Case Else : Return s.ToString()
        End Select
    End Function

    Private Shared Function StatusColor(s As LedgerStatus) As Color
        Select Case s
            Case LedgerStatus.Confirmed : Return Theme.AccentColor
            Case LedgerStatus.Failed : Return Theme.FaintColor
            Case LedgerStatus.Unknown : Return Theme.RedColor
            Case LedgerStatus.DryRun : Return Theme.DimColor
            Case LedgerStatus.Prepared : Return Theme.AmberColor
            ' Reserved and any unlisted status use the normal text colour.
            Case Else : Return Theme.TextColor
        End Select
    End Function

    ''' <summary>下段（テレボートの契約一覧）の取得＝ログインしてブラウザを一度開き、一覧を取り、ブラウザを閉じる。
    ''' 終わったら必ず閉じる（= その間テレボートにログインできるのは一人）。読み取りのみ（副作用ゼロ）。</summary>
    Private Async Function FetchContractsAsync() As Task
        ' The flag plus the disabled button keep only one fetch, and so one browser session,
        ' running at a time.
        If _fetching Then Return
        _fetching = True
        _fetchButton.Enabled = False
        _contractStatus.Text = "テレボートに接続しています…"
        _contractStatus.ForeColor = Theme.DimColor
        Try
            Dim snap = Await _fetchAccount()
            ' The form may close during the await, so each path checks IsDisposed before touching
            ' controls. The Await resumes on the UI thread's captured WinForms context.
            If IsDisposed Then Return
            ' A failed login leaves the previous contract rows and summary in place and only
            ' changes the status label.
            If Not snap.LoggedIn Then
                _contractStatus.Text = "ログインできませんでした（テレボート画面でログイン情報を確認してください）"
                _contractStatus.ForeColor = Theme.RedColor
                Return
            End If
            ShowContracts(snap.Contracts)
            _contractStatus.Text = $"最終取得 {_clock.Now:HH:mm:ss}"
        Catch ex As Exception
            If IsDisposed Then Return
            _contractStatus.Text = $"取得に失敗しました: {ex.Message}"
            _contractStatus.ForeColor = Theme.RedColor
        Finally
            ' Finally clears the flag on every path, including the early returns, so a later fetch
            ' can start.
            _fetching = False
            If Not IsDisposed Then _fetchButton.Enabled = True
        End Try
    End Function

    Private Sub BuildContractSection(host As Control)
        Theme.StyleGrid(_contractGrid)
        _contractGrid.Dock = DockStyle.Fill
        _contractGrid.MultiSelect = False
        _contractGrid.RowTemplate.Height = 28
        _contractGrid.AllowUserToResizeRows = False
        AddColumns(_contractGrid, {("契約番号", 80, DataGridViewContentAlignment.MiddleCenter),
                                  ("時刻", 70, DataGridViewContentAlignment.MiddleCenter),
                                  ("場", 80, DataGridViewContentAlignment.MiddleLeft),
                                  ("購入金額", 110, DataGridViewContentAlignment.MiddleRight),
                                  ("払戻金額", 110, DataGridViewContentAlignment.MiddleRight),
                                  ("結果", 80, DataGridViewContentAlignment.MiddleCenter)})
        ' The amount and payout columns use the monospaced font so digits line up across rows.
        For Each i In {CColAmount, CColPayout}
            _contractGrid.Columns(i).DefaultCellStyle.Font = Theme.MonoFont
        Next
        ' The result column takes up the leftover width.
        _contractGrid.Columns(CColResult).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        AddHandler _contractGrid.CellFormatting, AddressOf OnContractCellFormatting

        Dim bar As New Panel With {.Dock = DockStyle.Top, .Height = 40, .Padding = New Padding(12, 6, 12, 4)}
        Dim caption As New Label With {.Text = "テレボートの契約一覧（本日分・照会結果）",
            .AutoSize = True, .Font = Theme.UiFontBold, .ForeColor = Theme.AccentColor, .Location = New Point(12, 11)}
        _fetchButton.Text = "契約一覧を取得"
        _fetchButton.Size = New Size(120, 28)
        _fetchButton.Location = New Point(300, 6)
        Theme.StyleButton(_fetchButton)
        ' The click handler awaits the same guarded method, and the button stays disabled while a
        ' fetch runs.
        AddHandler _fetchButton.Click, Async Sub() Await FetchContractsAsync()
        _contractStatus.AutoSize = True
        _contractStatus.ForeColor = Theme.DimColor
        _contractStatus.Location = New Point(430, 12)
        _contractStatus.Text = "ログインして取得し、終わったらブラウザを閉じます。"
        bar.Controls.AddRange(New Control() {caption, _fetchButton, _contractStatus})

        Dim gridHost As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 0, 12, 0)}
        gridHost.Controls.Add(_contractGrid)
        StyleSummary(_contractSummary)
        host.Controls.Add(gridHost)
        host.Controls.Add(bar)
        host.Controls.Add(_contractSummary)
    End Sub
    ''' <summary>1行の高さ（組番が長い行は複数行にし、全体を示す）。</summary>
    Private Const ComboLineHeight As Integer = 26
    ''' <summary>
    ''' True between ScheduleRowHeights queuing a row-height pass and that pass starting.
    ''' </summary>
    Private _rowHeightsPending As Boolean

End Class
