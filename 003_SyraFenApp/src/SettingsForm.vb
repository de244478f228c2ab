' Builds a modal settings dialog that edits a shared AppSettings object in place. The constructor
' lays out a scrollable three-column table by calling Section, Note, Number, Choice and Check in
' display order. Each input helper creates its control, seeded from the current setting, and
' queues a closure in _apply that writes the control's value back. Only the OK button runs those
' closures, in the order they were queued. Cancel runs none, so every field of the settings keeps
' its value.
Imports SyraFen.Core.Boatrace
Imports SyraFen.Core.Models
Imports SyraFen.Core.Monitoring
Imports SyraFen.Core.Purchase
Imports SyraFen.Core.Settings

Friend NotInheritable Class SettingsForm
    Inherits Form

    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' Write-back closures in creation order. Nothing touches the settings until OK runs them all.
    ''' </summary>
    Private ReadOnly _apply As New List(Of Action)                    ' OKで各controlの値を反映する処理
    ''' <summary>
    ''' Three columns: caption (300 px), input (110 px) and unit or remainder (fills the rest).
    ''' Helpers either fill one row's three cells or span all three, so rows stay aligned.
    ''' </summary>
    Private ReadOnly _layout As New TableLayoutPanel()

    ''' <summary>
    ''' The settings object is edited directly rather than copied, so the caller sees changes as
    ''' soon as OK's handler finishes.
    ''' </summary>
    Public Sub New(settings As AppSettings)
        _settings = settings
        Text = "設定"
        Theme.StyleForm(Me)

        Size = New Size(640, 820)
        MinimumSize = New Size(560, 500)
        StartPosition = FormStartPosition.CenterParent

        ' --- レイアウト：見出し＋ラベル・入力の表（スクロールする） ---
        _layout.Dock = DockStyle.Fill
        _layout.ColumnCount = 3
        _layout.AutoScroll = True
        _layout.Padding = New Padding(16, 8, 24, 16)
        _layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 300))
        _layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        _layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' --- オッズ取得設定（多い場合、MaxConcurrentRequestsの反映には再起動が必要） ---
        Dim watch = settings.Monitor
        Section("オッズの取得")
        Number("締切の何分前から自動で取得するか", watch.WatchWindowMinutes, 5, 180, "分", Sub(v) watch.WatchWindowMinutes = v)
        Number("取得間隔：締切まで15分超", watch.IntervalFarSeconds, 30, 600, "秒", Sub(v) watch.IntervalFarSeconds = v)
        Number("取得間隔：締切まで5〜15分", watch.IntervalMidSeconds, 15, 600, "秒", Sub(v) watch.IntervalMidSeconds = v)
        Number("取得間隔：締切まで2〜5分", watch.IntervalNearSeconds, 10, 300, "秒", Sub(v) watch.IntervalNearSeconds = v)
        Number("取得間隔：締切まで2分以内", watch.IntervalLastSeconds, 5, 120, "秒", Sub(v) watch.IntervalLastSeconds = v)
        Number("取得間隔：選択中のレース（全券種）", watch.FocusIntervalSeconds, 5, 120, "秒", Sub(v) watch.FocusIntervalSeconds = v)
        Number("リクエストの最低間隔（サイトへの負荷対策）", watch.MinRequestIntervalMs, 200, 5000, "ミリ秒", Sub(v) watch.MinRequestIntervalMs = v)
        Number("同時に取得する最大数（再起動後に反映）", watch.MaxConcurrentRequests, 1, 4, "本", Sub(v) watch.MaxConcurrentRequests = v)

        ' --- 選択していないレースで、常に取り続ける券種 ---
        Note("選択していないレースで取得する券種（多いほど通信が増えます）")
        ' One checkbox per odds page. Its caption joins the display names of the bet types in that
        ' page's sections.
        For Each page In OddsPageInfo.AllPages
            ' Remove first, then Add only when checked. Applying a checked box leaves the page
            ' listed exactly once even if it was already present, and applying an unchecked box
            ' drops it. Each closure uses the page from its own loop pass.
            Dim worker As Action(Of Boolean) = Sub(isOn As Boolean)
                                                   watch.BackgroundPages.Remove(page)
                                                   If isOn Then watch.BackgroundPages.Add(page)
                                               End Sub
            Dim pageName = String.Join("・", OddsPageInfo.Sections(page).Select(Function(x) BetTypeInfo.DisplayName(x.BetType)))
            Check(pageName, watch.BackgroundPages.Contains(page), worker)
        Next

        ' --- オッズの下落TOP欄の設定（「オッズ表の下落TOP」はレース内の順位） ---
        Dim mover = settings.Movers
        Section("オッズ表の下落TOP（レース内で、オッズが大きく下がった順の順位）")
        Number("表示する数", mover.TopCount, 1, 30, "位", Sub(v) mover.TopCount = v)
        ' CInt turns the stored value into a whole number for the spinner, so OK always writes
        ' back a whole percentage.
        Number("これより小さい下落は順位をつけない", CInt(mover.TopMinDropPct), 0, 50, "%", Sub(v) mover.TopMinDropPct = v)
        ' The selected index is cast straight to TopMoverBasis. The option strings must stay in
        ' the same order as the enum's values, or the wrong basis is saved.
        Choice("順位の基準", {"5分前比（序盤は監視開始比）", "監視開始比", "前回比"}, CInt(mover.TopBasis), Sub(i) mover.TopBasis = CType(i, TopMoverBasis))
        Number("これより高いオッズは順位をつけない", CInt(mover.MaxOdds), 5, 10000, "倍", Sub(v) mover.MaxOdds = v)

        ' --- 購入設定 ---
        Dim purchaseSettings = settings.Purchase
        Section("テレボートでの購入")
        ' When submitting is locked, the two checkboxes are shown disabled and unchecked, and
        ' their apply actions do nothing. AutoSubmit and DryRun therefore keep their stored values
        ' through this dialog.
        If purchaseSettings.SubmitLocked Then
            ' 本凍結版：投票の確定・動作確認は自動で進めない（ロックされたコントロール）。
            Note("「舟券を買う」の「テレボートに入力する」で、テレボートに自動でログインして、投票内容確認の画面まで買い目を入力します。開いたテレボートの画面で、内容を確かめ、購入金額と投票用パスワードを入れて「投票する」を押してください（投票は、ご自身で行います）。")
            Check("投票の確定まで自動で行う（オフにすると、投票内容確認の画面で止めて、ブラウザを渡します）", False, Sub(v)
                                                                                  End Sub, enabled:=False)        ' 凍結中はOFFロック（投票しないのが基本）
            Check("動作確認モード（投票用パスワードまで入れて、「投票する」は押さない。お金は使いません）", False, Sub(v)
                                                                                End Sub, enabled:=False)           ' 凍結中はOFFロック
            Note("この版では、投票の確定まで自動で行う動きは使えません。下の上限を超える入力や、締切が近すぎる入力は止めます。")
        Else
            Note("「舟券を買う」の「投票する」で、テレボートに自動でログインして買い目を入れ、投票の確定（購入金額・投票用パスワードの入力、「投票する」、確認の「OK」）まで行い、投票結果の画面で成立を確かめます（実際に投票します）。投票用パスワードはテレボート接続の画面で保存します（保存していなければ、投票内容確認の画面で止めます）。")
            Check("投票の確定まで自動で行う（オフにすると、投票内容確認の画面で止めて、ブラウザを渡します）", purchaseSettings.AutoSubmit, Sub(v) purchaseSettings.AutoSubmit = v)
            Check("動作確認モード（投票用パスワードまで入れて、「投票する」は押さない。お金は使いません）", purchaseSettings.DryRun, Sub(v) purchaseSettings.DryRun = v)
            Note("下の上限を超える投票や、締切が近すぎる投票は止めます。同じレースで、すでに投票した買い目（成立・要確認）は、もう一度は買いません。")
        End If
        ' Steps by 100 yen per click. Typed values in between are still accepted within 100 to
        ' 1,000,000.
        Number("1回の投票の上限", purchaseSettings.MaxPerRaceYen, 100, 1000000, "円", Sub(v) purchaseSettings.MaxPerRaceYen = v, 100)
        Number("1回の投票の最大点数", purchaseSettings.MaxPointsPerOrder, 1, 120, "点", Sub(v) purchaseSettings.MaxPointsPerOrder = v)
        Number("締切の何秒前を過ぎたら投票しないか", purchaseSettings.DeadlineMarginSeconds, 10, 600, "秒", Sub(v) purchaseSettings.DeadlineMarginSeconds = v)

        ' --- データ保存先の指定 ---
        Section("保存先")
        Dim dirBox As New TextBox() With {.Text = settings.DataDirectory, .Width = 300}
        Theme.StyleTextBox(dirBox)
        Dim pick As New Button() With {.Text = "参照…", .AutoSize = True}
        Theme.StyleButton(pick, Nothing)
        AddHandler pick.Click, Sub()
                                   ' The browser opens at the effective directory rather than the
                                   ' raw setting, so it has a sensible start even when the box is
                                   ' empty. Using disposes the dialog after each pick.
                                   Using picker As New FolderBrowserDialog() With {.SelectedPath = settings.EffectiveDataDirectory}
                                       If picker.ShowDialog(Me) = DialogResult.OK Then dirBox.Text = picker.SelectedPath
                                   End Using
                               End Sub
        Note("レース結果・買い目の記録の保存先（空欄なら %LOCALAPPDATA%\SyraFen）。変更は再起動後に反映されます。")
        Dim dirRow As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False}
        dirRow.Controls.Add(dirBox)
        dirRow.Controls.Add(pick)
        _layout.Controls.Add(dirRow)
        _layout.SetColumnSpan(dirRow, 3)
        ' Trimmed so that a blank or whitespace-only entry is stored as an empty string.
        _apply.Add(Sub() settings.DataDirectory = dirBox.Text.Trim())

        ' --- ボタン行 ---
        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 52,
            .Padding = New Padding(12, 10, 12, 10),
            .BackColor = Theme.PanelColor
        }
        Dim okButton As New Button() With {.Text = "OK", .Size = New Size(100, 30), .DialogResult = DialogResult.OK}
        Dim cancel As New Button() With {.Text = "キャンセル", .Size = New Size(100, 30), .DialogResult = DialogResult.Cancel}
        Theme.StyleButton(okButton, Theme.AccentColor)
        Theme.StyleButton(cancel, Nothing)
        ' OK carries DialogResult.OK, so the form also closes with that result. The closures run
        ' in this Click handler first, and only then does the caller see the updated settings.
        AddHandler okButton.Click, Sub()
                                       For Each a In _apply
                                           a()
                                       Next
                                   End Sub
        buttons.Controls.Add(okButton)
        buttons.Controls.Add(cancel)
        AcceptButton = okButton
        CancelButton = cancel

        ' Added before the bottom-docked button row. WinForms docks later-added controls first, so
        ' the buttons take the bottom strip and the table fills what remains instead of sliding
        ' underneath them.
        Controls.Add(_layout)
        Controls.Add(buttons)

        ' スクロールバーの暗色化（ハンドル作成後でないと効かないため表示直後に適用）
        AddHandler Shown, Sub() Theme.UseDarkScrollbars(_layout)
    End Sub

    Private Sub Section(title As String)
        Dim header As New Label() With {
            .Text = title,
            .AutoSize = True,
            .Font = Theme.UiFontBold,
            .ForeColor = Theme.AccentColor,
            .Margin = New Padding(0, 16, 0, 6)
        }
        _layout.Controls.Add(header)
        _layout.SetColumnSpan(header, 3)
    End Sub

    ''' <summary>
    ''' MaximumSize with height 0 caps the width at 560 px and lets the label grow downward, so long
    ''' explanations wrap instead of widening the table.
    ''' </summary>
    Private Sub Note(message As String)
        Dim memo As New Label() With {
            .Text = message,
            .AutoSize = True,
            .MaximumSize = New Size(560, 0),
            .ForeColor = Theme.DimColor,
            .Font = Theme.SmallFont,
            .Margin = New Padding(0, 4, 0, 4)
        }
        _layout.Controls.Add(memo)
        _layout.SetColumnSpan(memo, 3)
    End Sub

    ''' <summary>
    ''' Adds caption, spinner and unit as three consecutive cells, which together make one table
    ''' row.
    ''' </summary>
    Private Sub Number(caption As String, value As Integer, min As Integer, max As Integer, unit As String, apply As Action(Of Integer), Optional increment As Integer = 1)
        _layout.Controls.Add(New Label() With {
            .Text = caption,
            .AutoSize = True,
            .ForeColor = Theme.TextColor,
            .Margin = New Padding(0, 6, 0, 0)
        })
        Dim numeric As New NumericUpDown() With {
            .Minimum = min,
            .Maximum = max,
            .Value = Math.Max(min, Math.Min(max, value)),
            .Increment = increment,
            .Width = 100,
            .ThousandsSeparator = True
        }
        numeric.TextAlign = HorizontalAlignment.Right
        numeric.BackColor = Theme.PanelColor
        numeric.ForeColor = Theme.TextColor
        numeric.BorderStyle = BorderStyle.FixedSingle
        _layout.Controls.Add(numeric)
        _layout.Controls.Add(New Label() With {
            .Text = unit,
            .AutoSize = True,
            .ForeColor = Theme.DimColor,
            .Margin = New Padding(0, 6, 0, 0)
        })
        ' Reads the spinner only when OK runs, so the callback receives the final value. Decimal
        ' converts exactly to Integer here because Increment and the bounds are integers.
        _apply.Add(Sub() apply(CInt(numeric.Value)))
    End Sub

    Private Sub Choice(caption As String, options As String(), selectedIndex As Integer, apply As Action(Of Integer))
        _layout.Controls.Add(New Label() With {
            .Text = caption,
            .AutoSize = True,
            .ForeColor = Theme.TextColor,
            .Margin = New Padding(0, 6, 0, 0)
        })
        Dim combo As New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 220,
            .BackColor = Theme.PanelColor,
            .ForeColor = Theme.TextColor,
            .FlatStyle = FlatStyle.Flat
        }
        combo.Items.AddRange(options)
        ' Clamps the initial index into the option range, so an unexpected enum value selects the
        ' first or last option instead of throwing.
        combo.SelectedIndex = Math.Max(0, Math.Min(options.Length - 1, selectedIndex))
        _layout.Controls.Add(combo)
        ' The combo spans the input and unit columns, so caption plus combo still fills one row.
        _layout.SetColumnSpan(combo, 2)
        _apply.Add(Sub() apply(combo.SelectedIndex))
    End Sub

    ''' <summary>
    ''' When enabled is False, the box cannot be changed, but its apply action still runs on OK with
    ''' the initial value.
    ''' </summary>
    Private Sub Check(caption As String, value As Boolean, apply As Action(Of Boolean), Optional enabled As Boolean = True)
        Dim box As New CheckBox() With {
            .Text = caption,
            .Checked = value,
            .AutoSize = True,
            .ForeColor = Theme.TextColor,
            .Margin = New Padding(0, 4, 0, 0),
            .Enabled = enabled
        }
        _layout.Controls.Add(box)
        ' Spans all three columns, so a checkbox takes a full row with its caption as the box
        ' text.
        _layout.SetColumnSpan(box, 3)
        _apply.Add(Sub() apply(box.Checked))
    End Sub
End Class
