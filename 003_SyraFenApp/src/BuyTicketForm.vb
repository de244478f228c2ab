' Builds a betting form for one fixed race. The user picks a bet type and a method, enters boats
' with toggle buttons or typed combinations, and sees a preview of the resulting combinations
' against the latest stored odds. The constructor lays out the controls. A bet type change runs
' OnBetTypeChanged, which leads to OnMethodChanged, BuildInputs and then Recalculate. Recalculate
' turns the inputs into a BetSelection and orders, fills the preview, and ends in
' UpdateGuardState, which checks every order and enables the buttons. Current orders can be parked
' in a pending list, a one-second timer keeps the deadline and odds fresh, and PlaceAsync hands
' pending plus current orders to the purchase service.
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Models
Imports SyraFen.Core.Monitoring
Imports SyraFen.Core.Purchase

''' <summary>
''' Dialog for one race; its race key never changes after construction, while race details such as
''' the deadline are re-read through the supplied delegate whenever they are needed.
''' </summary>
Friend NotInheritable Class BuyTicketForm
    Inherits Form

    Private ReadOnly _purchase As PurchaseService
    Private ReadOnly _ledger As PurchaseLedger
    Private ReadOnly _history As OddsHistoryStore
    ''' <summary>
    ''' Called each time race details are needed (label, batch check, placement), so the form always
    ''' sees the current deadline rather than a copy taken at construction.
    ''' </summary>
    Private ReadOnly _getRace As Func(Of RaceInfo)
    Private ReadOnly _raceKey As RaceKey
    Private ReadOnly _clock As IClock

    Private ReadOnly _raceLabel As New Label
    ''' <summary>
    ''' Bet type selector; its Changed callback is ignored while _building is set.
    ''' </summary>
    Private ReadOnly _betTypeChoice As New ChoiceButtons(Of BetType)
    ''' <summary>
    ''' Method selector, refilled by OnBetTypeChanged because single-boat and multi-boat types offer
    ''' different methods.
    ''' </summary>
    Private ReadOnly _methodChoice As New ChoiceButtons(Of BetMethod)
    ''' <summary>
    ''' Editable list of per-combination amounts; typed text is parsed by UnitYen, so values outside
    ''' the list are allowed.
    ''' </summary>
    Private ReadOnly _unitCombo As New ComboBox
    Private ReadOnly _tips As New ToolTip

    ''' <summary>
    ''' Boat count of the previously selected bet type, used to tell whether a kept Box method
    ''' changes meaning across a type switch; it starts at 0.
    ''' </summary>
    Private _lastBoatCount As Integer

    ''' <summary>
    ''' Holds whatever inputs the current method needs: the text box, or one line of boat buttons
    ''' per row, plus the axis control line for ordered wheels.
    ''' </summary>
    Private ReadOnly _inputPanel As New TableLayoutPanel
    Private ReadOnly _hint As New Label
    Private ReadOnly _note As New Label
    Private ReadOnly _textBox As New TextBox
    Private ReadOnly _preview As New DataGridView
    Private ReadOnly _summary As New Label
    Private ReadOnly _payoutLine As New Label
    Private ReadOnly _problems As New Label
    Private ReadOnly _ledgerLine As New Label
    Private ReadOnly _placeButton As New Button
    ''' <summary>
    ''' Ticks every second to refresh the deadline label and to pick up newly fetched odds.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 1000}

    ''' <summary>
    ''' Axis pattern list and multi box, used only for the ordered wheel method; they are created
    ''' once and reattached on each rebuild.
    ''' </summary>
    Private ReadOnly _axisPattern As New ComboBox
    Private ReadOnly _multi As New CheckBox

    ''' <summary>
    ''' What a row of boat buttons means to BuildSelection: Box boats, one Formation group, a wheel
    ''' axis, or wheel opponents.
    ''' </summary>
    Private Enum RowRole
        Box
        Group
        Axis
        Opponents
    End Enum

    ''' <summary>
    ''' One line of six boat buttons. Role, Index and Position together identify the row so that its
    ''' selection can be carried across a rebuild; Position holds the finishing place only for
    ''' ordered wheel axis rows and is 0 elsewhere.
    ''' </summary>
    Private NotInheritable Class BoatRow
        Public Property Role As RowRole
        Public Property Index As Integer
        Public Property Position As Integer
        Public Property Buttons As New List(Of ButtonBase)
        Public Property AllButton As Button

        ''' <summary>
        ''' Returns the boat numbers (the button tags 1 to 6) of the buttons that are on, in button
        ''' order, so the result is always ascending.
        ''' </summary>
        Public Function Selected() As List(Of Integer)
            Return Buttons.Where(Function(b) IsOn(b)).Select(Function(b) CInt(b.Tag)).ToList()
        End Function

        ''' <summary>
        ''' Rows hold either CheckBoxes or RadioButtons, so each button is tested as a CheckBox
        ''' first and otherwise cast to RadioButton.
        ''' </summary>
        Private Shared Function IsOn(b As ButtonBase) As Boolean
            Dim c = TryCast(b, CheckBox)
            If c IsNot Nothing Then Return c.Checked
            Return CType(b, RadioButton).Checked
        End Function
    End Class

    ''' <summary>
    ''' Rows in the order they appear in the input panel.
    ''' </summary>
    Private ReadOnly _rows As New List(Of BoatRow)
    ''' <summary>
    ''' While True, change handlers skip Recalculate and row rebuilds, so programmatic changes do
    ''' not cascade. Most writers save the previous value and restore it, which lets these sections
    ''' nest.
    ''' </summary>
    Private _building As Boolean
    ''' <summary>
    ''' Snapshot used by the last Recalculate; OnTick compares it by reference to detect newly
    ''' fetched odds.
    ''' </summary>
    Private _lastSnapshot As OddsSnapshot
    ''' <summary>
    ''' Orders built from the current inputs only; empty while the unit amount is invalid.
    ''' </summary>
    Private _orders As IReadOnlyList(Of BetOrder) = Array.Empty(Of BetOrder)()
    ''' <summary>
    ''' Parse and input problems found by the last BuildSelection; reset on each call.
    ''' </summary>
    Private _inputProblems As New List(Of String)
    ''' <summary>
    ''' True while PlaceAsync is awaiting the purchase service; it disables both action buttons and
    ''' makes AddCombinations refuse input.
    ''' </summary>
    Private _placing As Boolean
    Private _baseTitle As String = ""

    ''' <summary>
    ''' Order sets added with the list button; they are sent together with the current orders.
    ''' </summary>
    Private ReadOnly _pendingOrders As New List(Of BetOrder)
    ''' <summary>
    ''' Labels captured when a set was added, keyed by OrderId, stored only when they differ from
    ''' the order's own Describe text.
    ''' </summary>
    Private ReadOnly _pendingLabels As New Dictionary(Of String, String)
    ''' <summary>
    ''' Notation of the current selection as returned by BetSelection.Notation in the last
    ''' Recalculate; DescribeOrder uses it.
    ''' </summary>
    Private _currentNotation As String = ""

    Private ReadOnly _pendingList As New ListBox
    Private ReadOnly _pendingLabel As New Label
    Private ReadOnly _addToListButton As New Button
    Private ReadOnly _clearListButton As New Button
    Private ReadOnly _banner As New Label
    ''' <summary>
    ''' Shared by every boat and "全" button on every instance of this form.
    ''' </summary>
    Private Shared ReadOnly BoatFont As New Font("Yu Gothic UI", 12, FontStyle.Bold)

    ''' <summary>
    ''' Race this dialog was opened for, fixed at construction.
    ''' </summary>
    Public ReadOnly Property TargetRace As RaceKey
        Get
            Return _raceKey
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole layout, fills the choices, runs the first recalculation, and wires the
    ''' timer and close handlers. The recalculation happens before the form is shown.
    ''' </summary>
    Public Sub New(purchase As PurchaseService, ledger As PurchaseLedger,
                   history As OddsHistoryStore, clock As IClock,
                   raceKey As RaceKey, getRace As Func(Of RaceInfo),
                   initialBetType As BetType)
        _purchase = purchase
        _ledger = ledger
        _history = history
        _clock = clock
        _raceKey = raceKey
        _getRace = getRace

        Text = $"舟券を買う - {raceKey.DisplayName}"
        _baseTitle = Text
        Theme.StyleForm(Me)
        Size = New Size(820, 940)
        MinimumSize = New Size(720, 780)
        StartPosition = FormStartPosition.CenterParent

        ' Thirteen rows: six AutoSize rows (0–5), one 100% row (6), then six more AutoSize rows
        ' (7–12). The controls below are added one per row in that order, so row 6, the preview
        ' grid, is the one that stretches when the form is resized.
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1,
                                               .Padding = New Padding(14, 10, 14, 10)}
        For r As Integer = 1 To 6
            root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        For r As Integer = 1 To 5
            root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        root.Controls.Add(BuildBanner())
        root.Controls.Add(BuildRaceLabel())
        root.Controls.Add(BuildTopControls())
        root.Controls.Add(BuildInputPanel())
        root.Controls.Add(BuildHint())
        root.Controls.Add(BuildNote())
        root.Controls.Add(BuildPreview())
        root.Controls.Add(BuildPendingList())
        root.Controls.Add(BuildSummary())
        root.Controls.Add(BuildPayoutLine())
        root.Controls.Add(BuildProblems())
        root.Controls.Add(BuildLedgerLine())
        root.Controls.Add(BuildButtons())
        Controls.Add(root)

        ' Filling the choices selects buttons, which would fire OnBetTypeChanged before the unit
        ' list exists; the flag suppresses that, and OnBetTypeChanged is then called once
        ' explicitly.
        _building = True
        For Each bt In BetTypeInfo.AllBetTypes
            _betTypeChoice.Add(BetTypeInfo.DisplayName(bt), bt)
        Next
        For Each u In {100, 200, 300, 500, 1000, 2000, 5000, 10000}
            _unitCombo.Items.Add(u.ToString())
        Next
        _unitCombo.SelectedIndex = 0
        ' IndexOf gives -1 for a type that is not listed, and Math.Max turns that into the first
        ' type.
        _betTypeChoice.SelectIndex(Math.Max(0, _betTypeChoice.IndexOf(initialBetType)))
        _building = False
        OnBetTypeChanged()

        AddHandler _timer.Tick, Sub() OnTick()
        ' The timer starts only once the form is on screen, so no tick runs against a form that is
        ' not yet shown.
        AddHandler Shown, Sub()
                               Theme.UseDarkScrollbars(_preview)
                               _timer.Start()
                           End Sub
        ' Asks before closing while orders are still waiting in the pending list.
        AddHandler FormClosing, AddressOf ConfirmPendingListBeforeClose
        ' The timer and tooltip are not part of the control tree, so they are disposed here when
        ' the form closes.
        AddHandler FormClosed, Sub()
                                   _timer.Dispose()
                                   _tips.Dispose()
                               End Sub

        ' First draw of the race label; after this the timer refreshes it.
        UpdateRaceLabel()
    End Sub

    ''' <summary>
    ''' Mode-dependent warning shown above everything else; its text comes from UpdateModeTexts.
    ''' </summary>
    Private Function BuildBanner() As Control
        _banner.AutoSize = True
        _banner.ForeColor = Theme.AmberColor
        _banner.Font = Theme.UiFontBold
        _banner.BackColor = Theme.RaisedColor
        _banner.Padding = New Padding(10, 8, 10, 8)
        _banner.Margin = New Padding(0, 0, 0, 8)
        _banner.MaximumSize = New Size(780, 0)
        UpdateModeTexts()
        Return _banner
    End Function

    ''' <summary>
    ''' Chooses the banner and place-button texts from the purchase service's current mode.
    ''' UpdateGuardState calls it on every refresh, so a mode changed in settings shows up within
    ''' one tick. Case Else covers the input-only mode and any other value. Each text is written
    ''' only when it differs, to avoid needless repaints and relayout.
    ''' </summary>
    Private Sub UpdateModeTexts()
        Dim bannerText As String
        Dim buttonText As String
        Select Case _purchase.Mode
            Case VoteMode.Submit
                bannerText = "「投票する」を押すと、テレボートに自動でログインして買い目を入れ、投票の確定（購入金額・投票用パスワード・「投票する」・確認の「OK」）まで行います。実際に購入します。結果（成立・要確認・失敗）はメイン画面のログと「購入記録」に残ります。（投票用パスワードを保存していなければ、投票内容確認の画面で止めます）"
                buttonText = "投票する（実際に購入）"
            Case VoteMode.DryRun
                bannerText = "【動作確認モード】「投票する」を押すと、テレボートで購入金額と投票用パスワードまで入れて、「投票する」は押さずに止めます。お金は使いません（設定の「テレボートでの購入」で切り替えられます）。"
                buttonText = "投票する（動作確認）"
            Case Else
                bannerText = "「テレボートに入力する」を押すと、テレボートの投票内容確認の画面まで買い目を入力します。開いたテレボートの画面で、購入金額と投票用パスワードを入れて「投票する」を押してください。"
                buttonText = "テレボートに入力する"
        End Select
        If _banner.Text <> bannerText Then _banner.Text = bannerText
        If _placeButton.Text <> buttonText Then _placeButton.Text = buttonText
    End Sub


    Private Function BuildRaceLabel() As Control
        _raceLabel.AutoSize = True
        _raceLabel.Font = Theme.HeadingFont
        _raceLabel.ForeColor = Theme.TextColor
        _raceLabel.Margin = New Padding(0, 0, 0, 6)
        Return _raceLabel
    End Function

    ''' <summary>
    ''' Two lines: the bet type buttons, and then the method buttons followed by the per-combination
    ''' amount.
    ''' </summary>
    Private Function BuildTopControls() As Control
        Dim col As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 1,
                                              .Margin = New Padding(0, 0, 0, 6)}

        Dim typeRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False,
                                                 .Margin = New Padding(0, 0, 0, 4)}
        typeRow.Controls.Add(RowLabel("券種", 34))
        ' Ignored while _building so that programmatic selections run OnBetTypeChanged only where
        ' it is called explicitly.
        _betTypeChoice.Changed = Sub()
                                     If Not _building Then OnBetTypeChanged()
                                 End Sub
        typeRow.Controls.Add(_betTypeChoice.Panel)
        col.Controls.Add(typeRow)

        Dim methodRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False,
                                                   .Margin = New Padding(0)}
        methodRow.Controls.Add(RowLabel("方式", 34))
        _methodChoice.Changed = Sub()
                                    If Not _building Then OnMethodChanged()
                                End Sub
        _methodChoice.Panel.MinimumSize = New Size(400, 0)
        methodRow.Controls.Add(_methodChoice.Panel)
        Dim unitLabel = FieldLabel("1点")
        unitLabel.Margin = New Padding(0, 9, 6, 0)
        methodRow.Controls.Add(unitLabel)
        ' StyleCombo makes the list DropDownList; switching it to DropDown afterwards is what lets
        ' the user type an amount, so this order must be kept.
        StyleCombo(_unitCombo, 100)
        _unitCombo.DropDownStyle = ComboBoxStyle.DropDown
        _unitCombo.Margin = New Padding(0, 5, 6, 0)
        ' TextChanged fires both for typing and for picking a list item, so either way triggers
        ' Recalculate.
        AddHandler _unitCombo.TextChanged, Sub() Recalculate()
        methodRow.Controls.Add(_unitCombo)
        methodRow.Controls.Add(New Label With {.Text = "円", .AutoSize = True,
                                               .ForeColor = Theme.DimColor,
                                               .Margin = New Padding(0, 9, 0, 0)})
        col.Controls.Add(methodRow)

        Return col
    End Function

    ''' <summary>
    ''' Sets up the text box, the axis pattern list and the multi box once. The panel is returned
    ''' empty; BuildInputs decides which of these goes into it for the current method.
    ''' </summary>
    Private Function BuildInputPanel() As Control
        _inputPanel.AutoSize = True
        _inputPanel.ColumnCount = 1
        _inputPanel.Margin = New Padding(0, 2, 0, 2)
        Theme.StyleTextBox(_textBox)
        _textBox.Multiline = True
        _textBox.ScrollBars = ScrollBars.Vertical
        _textBox.Size = New Size(560, 90)
        _textBox.Font = Theme.MonoFont
        AddHandler _textBox.TextChanged, Sub() Recalculate()
        StyleCombo(_axisPattern, 150)
        ' Changing the axis pattern changes how many axis rows exist, so the wheel rows are
        ' rebuilt while their selections are kept.
        AddHandler _axisPattern.SelectedIndexChanged, Sub()
                                                          If Not _building Then RebuildWheelRows()
                                                      End Sub
        _multi.Text = "マルチ（軸と相手の着順を問わない）"
        _multi.AutoSize = True
        _multi.ForeColor = Theme.TextColor
        _multi.Margin = New Padding(12, 6, 0, 0)
        ' Multi changes the available axis patterns (axis counts instead of places), so the
        ' patterns are refilled before the rows are rebuilt.
        AddHandler _multi.CheckedChanged, Sub()
                                              If Not _building Then
                                                  FillAxisPatterns()
                                                  RebuildWheelRows()
                                              End If
                                          End Sub
        Return _inputPanel
    End Function

    Private Function BuildHint() As Control
        _hint.AutoSize = True
        _hint.ForeColor = Theme.DimColor
        _hint.Font = Theme.SmallFont
        _hint.MaximumSize = New Size(780, 0)
        _hint.Margin = New Padding(0, 2, 0, 6)
        Return _hint
    End Function

    Private Function BuildNote() As Control
        _note.AutoSize = True
        _note.ForeColor = Theme.AmberColor
        _note.Font = Theme.SmallFont
        _note.MaximumSize = New Size(780, 0)
        _note.Margin = New Padding(0, 0, 0, 4)
        Return _note
    End Function



    ''' <summary>
    ''' Shows one bullet line per note from the selection; an empty list clears the label.
    ''' </summary>
    Private Sub UpdateNote(notes As IReadOnlyList(Of String))
        Dim text = String.Join(Environment.NewLine, notes.Select(Function(n) "・" & n))
        If _note.Text <> text Then _note.Text = text
    End Sub

    ''' <summary>
    ''' Read-only preview grid. The column names are used by Recalculate for cell lookups, and
    ''' column 0 holds the combination, which is compared against the expanded list to decide
    ''' whether rows must be rebuilt.
    ''' </summary>
    Private Function BuildPreview() As Control
        _preview.Dock = DockStyle.Fill
        Theme.StyleGrid(_preview)
        _preview.AllowUserToAddRows = False
        _preview.AllowUserToDeleteRows = False
        _preview.ReadOnly = True
        _preview.RowHeadersVisible = False
        _preview.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _preview.Columns.Add(NewCol("combo", "買い目", 120))
        _preview.Columns.Add(NewCol("amount", "金額", 90, right:=True))
        _preview.Columns.Add(NewCol("odds", "オッズ", 100, right:=True))
        _preview.Columns.Add(NewCol("pop", "人気", 70, right:=True))
        Dim payoutCol = NewCol("payout", "的中なら", 150, right:=True)
        payoutCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        _preview.Columns.Add(payoutCol)
        Return _preview
    End Function

    ''' <summary>
    ''' Header line with the pending summary and the add/clear buttons, and below it a list box with
    ''' one line per pending order set.
    ''' </summary>
    Private Function BuildPendingList() As Control
        Dim panel As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 1,
                                                .Margin = New Padding(0, 4, 0, 0)}

        Dim buttons As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False,
                                                 .Margin = New Padding(0, 0, 0, 2)}
        _pendingLabel.Text = "追加済みの買い目: なし"
        _pendingLabel.AutoSize = True
        _pendingLabel.ForeColor = Theme.DimColor
        _pendingLabel.Font = Theme.SmallFont
        _pendingLabel.Margin = New Padding(0, 7, 12, 0)
        buttons.Controls.Add(_pendingLabel)
        _addToListButton.Text = "この買い目をリストに追加"
        Theme.StyleButton(_addToListButton, Nothing)
        _addToListButton.AutoSize = True
        _addToListButton.MinimumSize = New Size(180, 30)
        AddHandler _addToListButton.Click, Sub() AddCurrentToPendingList()
        buttons.Controls.Add(_addToListButton)
        _clearListButton.Text = "リストを空にする"
        Theme.StyleButton(_clearListButton, Nothing)
        _clearListButton.AutoSize = True
        _clearListButton.MinimumSize = New Size(120, 30)
        _clearListButton.Margin = New Padding(8, 3, 0, 3)
        AddHandler _clearListButton.Click, Sub() ClearPendingList()
        buttons.Controls.Add(_clearListButton)
        panel.Controls.Add(buttons)

        _pendingList.Height = 80
        _pendingList.Width = 560
        _pendingList.BackColor = Theme.RaisedColor
        _pendingList.ForeColor = Theme.TextColor
        _pendingList.BorderStyle = BorderStyle.FixedSingle
        _pendingList.Font = Theme.SmallFont
        panel.Controls.Add(_pendingList)

        Return panel
    End Function

    ''' <summary>
    ''' Parks the current orders in the pending list. Labels are captured first because
    ''' DescribeOrder depends on _currentNotation and _orders, which ClearInputs replaces when it
    ''' recalculates from the emptied inputs. Does nothing when there are no current orders.
    ''' </summary>
    Private Sub AddCurrentToPendingList()
        If _orders.Count = 0 Then Return
        For Each o In _orders
            Dim label = DescribeOrder(o)
            If label <> o.Describe() Then _pendingLabels(o.OrderId) = label
        Next
        _pendingOrders.AddRange(_orders)
        ClearInputs()
        UpdatePendingListUi()
    End Sub

    ''' <summary>
    ''' Label lookup in three steps: a label stored when the set was added; otherwise, when this
    ''' order is the only current order and a notation exists, a line built from that notation (for
    ''' example "1-全-全 20点 × 100円 = 2,000円"); otherwise the order's own Describe text.
    ''' </summary>
    Private Function DescribeOrder(o As BetOrder) As String
        Dim storedLabel As String = Nothing
        If _pendingLabels.TryGetValue(o.OrderId, storedLabel) Then Return storedLabel
        ' The notation describes the whole selection, so it is used only when the selection
        ' produced exactly one order; per-line amounts can split it into several orders.
        If _currentNotation <> "" AndAlso _orders.Count = 1 AndAlso Object.ReferenceEquals(_orders(0), o) Then
            Return $"{o.Race.DisplayName} {BetTypeInfo.DisplayName(o.BetType)} {_currentNotation}  " &
                   $"{o.Combinations.Count}点 × {o.UnitYen:#,0}円 = {o.TotalYen:#,0}円"
        End If
        Return o.Describe()
    End Function

    ''' <summary>
    ''' Adds combinations supplied from outside this form and returns a message for the caller. It
    ''' refuses during placement and parses the combinations for the given type. On a type or method
    ''' mismatch it moves the current valid inputs to the pending list and switches to typed input
    ''' for that type. It then appends only combinations not already typed or pending for that type.
    ''' Example: text "1-2-3", pending 1-3-2, input {1-2-3, 1-3-2, 2-1-3} gives one appended
    ''' combination (2-1-3) and 2 duplicates.
    ''' </summary>
    Public Function AddCombinations(bt As BetType, combos As IReadOnlyList(Of String)) As String
        Dim typeName = BetTypeInfo.DisplayName(bt)
        If _placing Then
            Return $"{typeName} の買い目は入れませんでした（テレボートに入力している途中です）。"
        End If

        Dim parsed As List(Of String) = BetSelection.ParseText(bt, String.Join(" ", combos)).Combinations
        If parsed.Count = 0 Then
            Return $"{typeName} の買い目を読めませんでした: {String.Join(" ", combos)}"
        End If

        Dim switchNote As String = ""
        ' Typed entry (Normal) is the only method that can hold arbitrary combinations, so
        ' anything else forces a switch.
        If SelectedBetType <> bt OrElse SelectedMethod <> BetMethod.Normal Then
            ' Inputs are moved only when the add button would accept them (orders exist, no input
            ' problems, not placing); otherwise the text box is simply cleared below.
            If _orders.Count > 0 AndAlso _addToListButton.Enabled Then
                switchNote = $"（入力中だった{BetTypeInfo.DisplayName(SelectedBetType)}の買い目は「追加済みの買い目」に移しました）"
                AddCurrentToPendingList()
            End If
            ' The flag stops the selection from running OnBetTypeChanged itself. The explicit call
            ' below then runs exactly once, even when the type was already selected and only the
            ' method differed.
            _building = True
            _textBox.Clear()
            _betTypeChoice.SelectIndex(_betTypeChoice.IndexOf(bt))
            _building = False
            OnBetTypeChanged()
            ' With _building off, selecting Normal fires Changed and OnMethodChanged, which places
            ' the text box into the input panel.
            Dim normalIndex = _methodChoice.IndexOf(BetMethod.Normal)
            If normalIndex >= 0 Then _methodChoice.SelectIndex(normalIndex)
        End If

        ' Duplicates are checked against both the typed text and every pending order of the same
        ' type.
        Dim existing = New HashSet(Of String)(BetSelection.ParseText(bt, _textBox.Text).Combinations)
        For Each candidate In _pendingOrders.Where(Function(o) o.BetType = bt)
            existing.UnionWith(candidate.Combinations)
        Next
        Dim appended = parsed.Where(Function(c) Not existing.Contains(c)).ToList()
        Dim duplicates = parsed.Count - appended.Count
        If appended.Count > 0 Then
            Dim current = _textBox.Text.TrimEnd()
            ' New combinations go on a new line after the existing text. Assigning Text fires
            ' TextChanged and so Recalculate, which means the preview rows exist before the scroll
            ' below.
            _textBox.Text = If(current = "", "", current & Environment.NewLine) &
                            String.Join(" ", appended)
            _textBox.SelectionStart = _textBox.TextLength
            _textBox.ScrollToCaret()
            ' Setting the first displayed row can throw InvalidOperationException; the error is
            ' swallowed because scrolling only affects the view.
            Try
                If _preview.RowCount > 0 Then _preview.FirstDisplayedScrollingRowIndex = _preview.RowCount - 1
            Catch ex As InvalidOperationException
            End Try
        End If

        ' Every parsed combination was already present, so nothing was appended.
        If appended.Count = 0 Then
            Return $"{typeName} {String.Join(" ", parsed)} は、すでに舟券の画面に入っています。"
        End If
        Return $"{typeName} {String.Join(" ", appended)} を舟券の画面に入れました（{appended.Count}点）。" &
               If(duplicates > 0, $"すでに入っていた{duplicates}点は足していません。", "") &
               switchNote
    End Function

    ''' <summary>
    ''' Empties the pending list, drops the stored labels, and clears the current inputs as well.
    ''' </summary>
    Private Sub ClearPendingList()
        _pendingOrders.Clear()
        UpdatePendingListUi()
        ClearInputs()
    End Sub

    ''' <summary>
    ''' Removes stored labels whose order is no longer pending; iterating over a copy of the keys
    ''' allows removal while looping. Then it redraws the list and the summary.
    ''' </summary>
    Private Sub UpdatePendingListUi()
        For Each key In _pendingLabels.Keys.ToList()
            If Not _pendingOrders.Any(Function(o) o.OrderId = key) Then _pendingLabels.Remove(key)
        Next
        _pendingList.Items.Clear()
        For Each o In _pendingOrders
            _pendingList.Items.Add(DescribeOrder(o))
        Next
        If _pendingOrders.Count = 0 Then
            _pendingLabel.Text = "追加済みの買い目: なし"
        Else
            ' TotalYenLong is summed so a large total cannot overflow Integer.
            Dim total = _pendingOrders.Sum(Function(o) o.TotalYenLong)
            _pendingLabel.Text = $"追加済みの買い目: {_pendingOrders.Count}セット  合計 {total:#,0}円"
        End If
        ' The pending set is part of the batch check and enables the place button, so guard state
        ' must follow any change.
        UpdateGuardState()
    End Sub

    Private Function BuildSummary() As Control
        _summary.AutoSize = True
        _summary.Font = Theme.HeadingFont
        _summary.ForeColor = Theme.AccentColor
        _summary.Margin = New Padding(0, 8, 0, 2)
        Return _summary
    End Function

    Private Function BuildPayoutLine() As Control
        _payoutLine.AutoSize = True
        _payoutLine.ForeColor = Theme.DimColor
        _payoutLine.MaximumSize = New Size(780, 0)
        _payoutLine.Margin = New Padding(0, 0, 0, 2)
        Return _payoutLine
    End Function

    Private Function BuildProblems() As Control
        _problems.AutoSize = True
        _problems.ForeColor = Theme.RedColor
        _problems.MaximumSize = New Size(780, 0)
        _problems.Margin = New Padding(0, 2, 0, 2)
        Return _problems
    End Function

    Private Function BuildLedgerLine() As Control
        _ledgerLine.AutoSize = True
        _ledgerLine.ForeColor = Theme.FaintColor
        _ledgerLine.Font = Theme.SmallFont
        _ledgerLine.MaximumSize = New Size(780, 0)
        _ledgerLine.Margin = New Padding(0, 2, 0, 4)
        Return _ledgerLine
    End Function

    ''' <summary>
    ''' Falls back to the type's default value when nothing is selected; Recalculate returns early
    ''' in that case.
    ''' </summary>
    Private ReadOnly Property SelectedBetType As BetType
        Get
            Return _betTypeChoice.SelectedValue
        End Get
    End Property

    Private ReadOnly Property SelectedMethod As BetMethod
        Get
            ' Falls back to Normal while no method button is selected.
            Return If(_methodChoice.HasSelection, _methodChoice.SelectedValue, BetMethod.Normal)
        End Get
    End Property

    ''' <summary>
    ''' Refills the method buttons for the selected type: two methods for single-boat types, four
    ''' for the others. It keeps the previous method when the new type offers it. Box is reset to
    ''' the first method when the type moves between the single-boat and multi-boat groups, because
    ''' Box means picking boats in one and a box bet in the other. Example: Box on a single-boat
    ''' type, then Exacta: Box is found at index 2, but 1 ≠ 2 boats, so Formation (index 0) is
    ''' chosen.
    ''' </summary>
    Private Sub OnBetTypeChanged()
        Dim boats = BetTypeInfo.BoatCount(SelectedBetType)
        ' -1 is a sentinel that is never in the list, so IndexOf returns -1 and the first method
        ' is used.
        Dim keep = If(_methodChoice.HasSelection, SelectedMethod, CType(-1, BetMethod))

        _building = True
        ' Clear disposes the old buttons. With _building set, the new selection does not fire
        ' OnMethodChanged; it is called once at the end instead.
        _methodChoice.Clear()
        If boats = 1 Then
            _methodChoice.Add("艇を選ぶ", BetMethod.Box)
            _methodChoice.Add("組番を入力", BetMethod.Normal)
        Else
            _methodChoice.Add("フォーメーション", BetMethod.Formation)
            _methodChoice.Add("ながし", BetMethod.Wheel)
            _methodChoice.Add("ボックス", BetMethod.Box)
            _methodChoice.Add("組番を入力", BetMethod.Normal)
        End If
        Dim index = _methodChoice.IndexOf(keep)
        If index < 0 OrElse (keep = BetMethod.Box AndAlso (_lastBoatCount = 1) <> (boats = 1)) Then index = 0
        _methodChoice.SelectIndex(index)
        _lastBoatCount = boats
        _building = False
        OnMethodChanged()
    End Sub

    Private Sub OnMethodChanged()
        BuildInputs()
        Recalculate()
    End Sub


    ''' <summary>
    ''' Rebuilds the input area for the selected method. It first copies each row's key and
    ''' selection, then disposes the old lines, then builds the rows for the method, and finally
    ''' restores selections onto rows with the same Role, Index and Position. Example: Trifecta
    ''' formation to Exacta formation keeps groups 0 and 1 and drops group 2; a switch to Box keeps
    ''' nothing, since no Box row existed.
    ''' </summary>
    Private Sub BuildInputs()
        _building = True
        _inputPanel.SuspendLayout()

        Dim kept = _rows.Select(Function(r) New KeptRow With {.Role = r.Role, .Index = r.Index,
                                                              .Position = r.Position,
                                                              .Boats = r.Selected()}).ToList()

        ' Removes the text box and the axis control line without disposing them, so they can be
        ' reattached.
        _inputPanel.Controls.Clear()
        ' Each row's line is made anew below, so the old ones are disposed (the text box and
        ' the wheel's pattern list and multi box are kept).
        For Each r In _rows
            ' Each row's parent is its FlowLayoutPanel line; disposing it also disposes the six
            ' boat buttons and the "全" button.
            r.Buttons(0).Parent.Dispose()
        Next
        _rows.Clear()

        Dim bt = SelectedBetType
        Dim boats = BetTypeInfo.BoatCount(bt)
        Dim typeName = BetTypeInfo.DisplayName(bt)

        ' Each case sets the hint text and adds the matching inputs; only Normal shows the text
        ' box.
        Select Case SelectedMethod
            Case BetMethod.Normal
                _hint.Text = $"組番を空白・改行で区切って入力します（例：{ExampleCombos(bt)}）。" &
                    If(boats = 1, "",
                       If(BetTypeInfo.IsOrdered(bt), "着順どおりに「-」で区切るか「123」と続けて書きます。",
                          "着順なしなので順番は問いません（「1=2=3」「1-2-3」「123」）。")) &
                    "行の中に「500円」と書くと、その行の買い目だけ1点500円になります。" &
                    "メイン画面のオッズ表で行を右クリックしても入れられます（Ctrl・Shift で何行でも選べます）。" &
                    $"艇をボタンで選ぶときは「{If(boats = 1, "艇を選ぶ", "フォーメーション")}」などを使います。"
                _inputPanel.Controls.Add(_textBox)

            ' For single-boat types Box is plain boat picking with one combination per boat;
            ' otherwise the box needs at least as many boats as the type uses.
            Case BetMethod.Box
                If boats = 1 Then
                    _hint.Text = $"{typeName}で買う艇を押します（1艇1点）。「全」で6艇すべてを選びます。"
                    AddRow(RowRole.Box, 0, 0, "買う艇", radio:=False)
                Else
                    _hint.Text = $"押した艇の全ての{If(BetTypeInfo.IsOrdered(bt), "並び", "組み合わせ")}を買います（{boats}艇以上）。" &
                                 "「全」で6艇すべてを選びます。"
                    AddRow(RowRole.Box, 0, 0, "ボックス", radio:=False)
                End If

            Case BetMethod.Formation
                Dim labels = BetSelection.FormationLabels(bt)
                _hint.Text = If(BetTypeInfo.IsOrdered(bt),
                                "着ごとに艇を押します（何艇でも）。「全」でその着の6艇すべてを選びます（もう一度押すと外します）。同じ艇が2つの着に入る並びは自動で除きます。1点だけ買うときは、着ごとに1艇ずつ押します。",
                                "組ごとに艇を押し、各組から1艇ずつ取った組み合わせを買います（着順なし。同じ組み合わせは1点にまとめます）。「全」でその組の6艇すべてを選びます（もう一度押すと外します）。") &
                    $"例：{FormationExample(bt)}"
                ' One group row per finishing place or group, labelled from
                ' BetSelection.FormationLabels; two rows for two-boat types and three for
                ' three-boat types.
                For i = 0 To boats - 1
                    AddRow(RowRole.Group, i, 0, labels(i), radio:=False)
                Next

            Case BetMethod.Wheel
                ' Ordered wheels have one radio row per axis place, chosen by the pattern list.
                ' Unordered wheels have a single checkbox axis row allowing up to boats−1 axes,
                ' plus the opponents row.
                If BetTypeInfo.IsOrdered(bt) Then
                    _hint.Text = "軸の着を選び、その着に置く艇と相手を押します。「全」で軸以外の艇をすべて相手にします" &
                                 $"（例：1着 軸① 相手「全」→ {If(boats = 3, "1-全-全", "1-全")}）。マルチにすると軸と相手の着順を問いません。"
                    Dim controlLine As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False,
                                                                 .Margin = New Padding(0, 0, 0, 2)}
                    controlLine.Controls.Add(RowLabel("軸の着", 30))
                    controlLine.Controls.Add(_axisPattern)
                    controlLine.Controls.Add(_multi)
                    _inputPanel.Controls.Add(controlLine)
                    ' Patterns must be filled before AddWheelRows, because that reads the selected
                    ' pattern through AxisPositions.
                    FillAxisPatterns()
                    AddWheelRows()
                Else
                    _hint.Text = $"軸（{boats - 1}艇まで）と相手を押します。軸を必ず含む組み合わせを買います。「全」で軸以外の艇をすべて相手にします。"
                    AddRow(RowRole.Axis, 0, 0, $"軸（{boats - 1}艇まで）", radio:=False)
                    AddRow(RowRole.Opponents, 0, 0, "相手", radio:=False)
                End If
        End Select

        ' Radio rows can hold one boat, so only the first kept boat is restored there. Restoring
        ' fires the button handlers, but _building keeps them from recalculating.
        For Each r In _rows
            Dim k = kept.FirstOrDefault(Function(x) x.Role = r.Role AndAlso x.Index = r.Index AndAlso
                                                  x.Position = r.Position)
            If k IsNot Nothing AndAlso k.Boats.Count <> 0 Then
                SetSelected(r, If(TypeOf r.Buttons(0) Is RadioButton, k.Boats.Take(1).ToList(), k.Boats))
            End If
        Next
        ' Repaints every "全" button to match the restored selections.
        UpdateAllButtons()

        _inputPanel.ResumeLayout()
        ' _building is cleared unconditionally; OnMethodChanged runs Recalculate right after this.
        _building = False
    End Sub

    ''' <summary>
    ''' Fixed example text for the formation hint, per bet type.
    ''' </summary>
    Private Shared Function FormationExample(bt As BetType) As String
        Select Case bt
            Case BetType.Trifecta : Return "1着①・2着「全」・3着「全」→ 1-全-全（20点）"
            Case BetType.Trio : Return "1組目①・2組目「全」・3組目「全」→ 1=全=全（10点）"
            Case BetType.Exacta : Return "1着①・2着「全」→ 1-全（5点）"
            Case Else : Return "1組目①・2組目「全」→ 1=全（5点）"
        End Select
    End Function

    ''' <summary>
    ''' Refills the axis patterns. With multi on, there is one entry per axis count from 1 to
    ''' boats−1, using places 1..c. Ordered three-boat types get the six single and paired places,
    ''' and two-boat types get 1st or 2nd. The previous pattern's axis count is kept where possible:
    ''' "1・3着" (two places) becomes "軸2艇" when multi is turned on. With no previous pattern the
    ''' count is 1. _building hides the SelectedIndex change from RebuildWheelRows.
    ''' </summary>
    Private Sub FillAxisPatterns()
        Dim boats = BetTypeInfo.BoatCount(SelectedBetType)
        Dim prevCount = If(_axisPattern.SelectedItem IsNot Nothing,
                           CType(_axisPattern.SelectedItem, Item(Of Integer())).Value.Length, 1)
        Dim wasBuilding = _building
        _building = True
        _axisPattern.Items.Clear()
        If _multi.Checked Then
            For c = 1 To boats - 1
                _axisPattern.Items.Add(New Item(Of Integer())($"軸{c}艇", Enumerable.Range(1, c).ToArray()))
            Next
        ElseIf boats = 3 Then
            Dim patterns As Integer()() = {
                New Integer() {1}, New Integer() {2}, New Integer() {3},
                New Integer() {1, 2}, New Integer() {1, 3}, New Integer() {2, 3}}
            For Each p In patterns
                _axisPattern.Items.Add(New Item(Of Integer())(String.Join("・", p) & "着", p))
            Next
        Else
            Dim patterns As Integer()() = {New Integer() {1}, New Integer() {2}}
            For Each p In patterns
                _axisPattern.Items.Add(New Item(Of Integer())(CStr(p(0)) & "着", p))
            Next
        End If
        Dim pick As Integer = -1
        For i = 0 To _axisPattern.Items.Count - 1
            If CType(_axisPattern.Items(i), Item(Of Integer())).Value.Length = prevCount Then
                pick = i
                Exit For
            End If
        Next
        _axisPattern.SelectedIndex = If(pick >= 0, pick, 0)
        _building = wasBuilding
    End Sub

    ''' <summary>
    ''' Axis places of the selected pattern; {1} when nothing is selected yet.
    ''' </summary>
    Private ReadOnly Property AxisPositions As Integer()
        Get
            If _axisPattern.SelectedItem Is Nothing Then Return {1}
            Return CType(_axisPattern.SelectedItem, Item(Of Integer())).Value
        End Get
    End Property

    ''' <summary>
    ''' One single-choice row per axis place, then the opponents row. Radio rows get no "全" button
    ''' (see AddRow).
    ''' </summary>
    Private Sub AddWheelRows()
        For Each p In AxisPositions
            AddRow(RowRole.Axis, 0, p, If(_multi.Checked, $"軸{p}", $"軸（{p}着）"), radio:=True)
        Next
        AddRow(RowRole.Opponents, 0, 0, "相手", radio:=False)
    End Sub

    ''' <summary>
    ''' Replaces the wheel rows after a pattern or multi change. In wheel mode _rows holds only
    ''' wheel rows, so all of them are removed, while the control line stays. Axis selections are
    ''' carried over by order and opponents as a whole. Example: 1着 → 1・2着 keeps the first axis
    ''' boat, and the new second axis row starts empty.
    ''' </summary>
    Private Sub RebuildWheelRows()
        Dim wasBuilding = _building
        _building = True
        _inputPanel.SuspendLayout()
        Dim axisRows = _rows.Where(Function(r) r.Role = RowRole.Axis).
            Select(Function(r) r.Selected()).ToList()
        Dim opponents = Selected(RowRole.Opponents, 0)
        For Each r In _rows.ToList()
            _inputPanel.Controls.Remove(r.Buttons(0).Parent)
            r.Buttons(0).Parent.Dispose()
            _rows.Remove(r)
        Next
        AddWheelRows()
        Dim newAxes = _rows.Where(Function(r) r.Role = RowRole.Axis).ToList()
        For i = 0 To Math.Min(newAxes.Count, axisRows.Count) - 1
            SetSelected(newAxes(i), axisRows(i))
        Next
        Dim newOpp = _rows.FirstOrDefault(Function(r) r.Role = RowRole.Opponents)
        If newOpp IsNot Nothing Then SetSelected(newOpp, opponents)
        _inputPanel.ResumeLayout()
        _building = wasBuilding
        ' _building is back to its previous value here, so this refresh runs unless an outer
        ' caller is still building.
        Recalculate()
    End Sub

    ''' <summary>
    ''' Turns each button on exactly when its tag is in the list. Each change fires the button's
    ''' handler. For radio rows, callers pass at most one boat, since only one button per line can
    ''' stay checked.
    ''' </summary>
    Private Shared Sub SetSelected(row As BoatRow, boats As List(Of Integer))
        For Each b In row.Buttons
            Dim isOn = boats.Contains(CInt(b.Tag))
            Dim c = TryCast(b, CheckBox)
            If c IsNot Nothing Then
                c.Checked = isOn
            Else
                CType(b, RadioButton).Checked = isOn
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds one line: a title and six buttons tagged 1–6. RadioButtons are grouped by their
    ''' parent, so a radio row's buttons are mutually exclusive only within its own line. Checkbox
    ''' rows other than Axis get a "全" button. The row is added to both _rows and the input panel.
    ''' </summary>
    Private Sub AddRow(role As RowRole, index As Integer, position As Integer,
                       title As String, radio As Boolean)
        Dim row As New BoatRow With {.Role = role, .Index = index, .Position = position}
        Dim line As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False,
                                              .Margin = New Padding(0, 1, 0, 3)}
        line.Controls.Add(RowLabel(title, 36))
        For c = 1 To 6
            Dim b As ButtonBase = If(radio, CType(New RadioButton With {.Appearance = Appearance.Button}, ButtonBase),
                                     CType(New CheckBox With {.Appearance = Appearance.Button}, ButtonBase))
            b.Text = c.ToString()
            b.Tag = c
            b.Size = New Size(44, 36)
            b.Margin = New Padding(0, 0, 6, 0)
            b.TextAlign = ContentAlignment.MiddleCenter
            b.Font = BoatFont
            b.FlatStyle = FlatStyle.Flat
            b.Cursor = Cursors.Hand
            PaintBoatButton(b, False)
            ' A boat change repaints the button and every "全" button, since opponents' candidates
            ' depend on the axes, and recalculates unless building.
            Dim handler As EventHandler = Sub(s, e)
                                              PaintBoatButton(DirectCast(s, ButtonBase), IsChecked(s))
                                              UpdateAllButtons()
                                              If Not _building Then Recalculate()
                                          End Sub
            If radio Then
                AddHandler DirectCast(b, RadioButton).CheckedChanged, handler
            Else
                AddHandler DirectCast(b, CheckBox).CheckedChanged, handler
            End If
            row.Buttons.Add(b)
            line.Controls.Add(b)
        Next
        ' Unordered wheel axis rows have no "全", since they allow at most boats−1 axes.
        If Not radio AndAlso role <> RowRole.Axis Then
            Dim allButton As New Button With {.Text = "全", .Size = New Size(52, 36),
                                              .Margin = New Padding(6, 0, 0, 0),
                                              .Font = BoatFont, .FlatStyle = FlatStyle.Flat,
                                              .Cursor = Cursors.Hand, .UseVisualStyleBackColor = False}
            AddHandler allButton.Click, Sub() ToggleAll(row)
            _tips.SetToolTip(allButton, If(role = RowRole.Opponents,
                             "軸以外の艇をすべて相手にします（もう一度押すと外します）",
                             "6艇すべてを選びます（もう一度押すと外します）"))
            PaintAllButton(allButton, False)
            row.AllButton = allButton
            line.Controls.Add(allButton)
        End If
        _rows.Add(row)
        _inputPanel.Controls.Add(line)
    End Sub

    ''' <summary>
    ''' Boats that "全" would select. For opponents this is 1–6 minus any boat chosen in an axis row
    ''' (axis ① gives 2–6); for other rows it is all six.
    ''' </summary>
    Private Function AllCandidates(row As BoatRow) As List(Of Integer)
        If row.Role = RowRole.Opponents Then
            Dim used = New HashSet(Of Integer)(_rows.Where(Function(r) r.Role = RowRole.Axis).SelectMany(Function(r) r.Selected()))
            Return Enumerable.Range(1, 6).Where(Function(b) Not used.Contains(b)).ToList()
        End If
        Return Enumerable.Range(1, 6).ToList()
    End Function

    ''' <summary>
    ''' True when every candidate is on. Extra boats outside the candidates do not matter, and an
    ''' empty candidate set counts as not all.
    ''' </summary>
    Private Function IsAllSelected(row As BoatRow) As Boolean
        Dim selected = row.Selected()
        Dim candidates = AllCandidates(row)
        Return candidates.Count > 0 AndAlso candidates.All(Function(b) selected.Contains(b))
    End Function


    ''' <summary>
    ''' Toggles a row. If all candidates are on, the whole row is cleared; otherwise exactly the
    ''' candidates are selected and any other boat is turned off. _building stops each of the six
    ''' button changes from recalculating; one Recalculate runs at the end.
    ''' </summary>
    Private Sub ToggleAll(row As BoatRow)
        Dim wasBuilding = _building
        _building = True
        SetSelected(row, If(IsAllSelected(row), New List(Of Integer)(), AllCandidates(row)))
        _building = wasBuilding
        UpdateAllButtons()
        Recalculate()
    End Sub


    ''' <summary>
    ''' Repaints every row's "全" button, because an axis change can change whether the opponents row
    ''' is complete.
    ''' </summary>
    Private Sub UpdateAllButtons()
        For Each br In _rows
            If br.AllButton IsNot Nothing Then PaintAllButton(br.AllButton, IsAllSelected(br))
        Next
    End Sub

    ''' <summary>
    ''' Highlighted or plain look for a "全" button; the border is 2 px when on and 1 px when off.
    ''' </summary>
    Private Shared Sub PaintAllButton(btn As Button, isOn As Boolean)
        If isOn Then
            btn.BackColor = Theme.AccentColor
            btn.ForeColor = Theme.BgColor
            btn.FlatAppearance.BorderColor = Theme.AccentColor
            btn.FlatAppearance.MouseOverBackColor = Theme.AccentColor
        Else
            btn.BackColor = Theme.PanelColor
            btn.ForeColor = Theme.DimColor
            btn.FlatAppearance.BorderColor = Theme.BorderColor
            btn.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
        End If
        btn.FlatAppearance.BorderSize = If(isOn, 2, 1)
    End Sub

    ''' <summary>
    ''' An on button takes the boat's own colours from the theme. CheckedBackColor is set to the
    ''' same back colour so the flat checked style does not paint over it.
    ''' </summary>
    Private Shared Sub PaintBoatButton(btn As ButtonBase, isOn As Boolean)
        Dim boat = CInt(btn.Tag)
        If isOn Then
            btn.BackColor = Theme.BoatBack(boat)
            btn.ForeColor = Theme.BoatFore(boat)
            btn.FlatAppearance.BorderColor = Theme.AccentColor
            btn.FlatAppearance.BorderSize = 2
        Else
            btn.BackColor = Theme.PanelColor
            btn.ForeColor = Theme.FaintColor
            btn.FlatAppearance.BorderColor = Theme.BorderColor
            btn.FlatAppearance.BorderSize = 1
        End If
        btn.FlatAppearance.CheckedBackColor = btn.BackColor
    End Sub


    ''' <summary>
    ''' Same CheckBox-or-RadioButton test as BoatRow.IsOn, applied to an event sender.
    ''' </summary>
    Private Shared Function IsChecked(sender As Object) As Boolean
        Dim c = TryCast(sender, CheckBox)
        If c IsNot Nothing Then Return c.Checked
        Return DirectCast(sender, RadioButton).Checked
    End Function


    ''' <summary>
    ''' Empties the text and every row with a single Recalculate at the end. Bet type, method,
    ''' amount, axis pattern and multi are left unchanged.
    ''' </summary>
    Private Sub ClearInputs()
        Dim wasBuilding = _building
        _building = True
        _textBox.Clear()
        For Each r In _rows
            SetSelected(r, New List(Of Integer)())
        Next
        _building = wasBuilding
        Recalculate()
    End Sub


    ''' <summary>
    ''' Translates the visible inputs into a BetSelection and records input problems in
    ''' _inputProblems. Missing rows read as empty lists, so the third group of a two-boat formation
    ''' is empty. An ordered wheel takes axes only when every axis row has exactly one boat; a
    ''' partial choice adds a problem, and no choice adds none here. Example: pattern 1・3着 with
    ''' boats 2 and 5 gives AxisBoats [2,5] and AxisPositions [1,3].
    ''' </summary>
    Private Function BuildSelection() As BetSelection
        Dim sel As New BetSelection With {.BetType = SelectedBetType, .Method = SelectedMethod}
        _inputProblems = New List(Of String)
        Select Case sel.Method
            Case BetMethod.Normal
                Dim parsed = BetSelection.ParseText(sel.BetType, _textBox.Text)
                sel.Combinations.AddRange(parsed.Combinations)
                ' Amounts written on a line override the unit for that line's combinations.
                For Each entry In parsed.Amounts
                    sel.Amounts(entry.Key) = entry.Value
                Next
                _inputProblems.AddRange(parsed.Errors)
            Case BetMethod.Box
                sel.BoxBoats.AddRange(Selected(RowRole.Box))
            Case BetMethod.Formation
                sel.First.AddRange(Selected(RowRole.Group, 0))
                sel.Second.AddRange(Selected(RowRole.Group, 1))
                sel.Third.AddRange(Selected(RowRole.Group, 2))
            Case BetMethod.Wheel
                If BetTypeInfo.IsOrdered(sel.BetType) Then
                    sel.Multi = _multi.Checked
                    ' Ordered by Position so AxisBoats lines up index by index with AxisPositions.
                    Dim parts = _rows.Where(Function(r) r.Role = RowRole.Axis) _
                        .OrderBy(Function(r) r.Position).ToList()
                    If parts.All(Function(r) r.Selected().Count = 1) Then
                        For Each r In parts
                            sel.AxisBoats.Add(r.Selected()(0))
                            ' With multi the places are left out, since multi ignores the axes'
                            ' order.
                            If Not sel.Multi Then sel.AxisPositions.Add(r.Position)
                        Next
                    ElseIf parts.Any(Function(r) r.Selected().Count = 1) Then
                        _inputProblems.Add(
                            $"軸は{parts.Count}艇とも選んでください（" &
                            String.Join("・", parts.Select(Function(r) If(_multi.Checked, $"軸{r.Position}", $"{r.Position}着"))) & "）")
                    End If
                Else
                    sel.AxisBoats.AddRange(Selected(RowRole.Axis))
                End If
                sel.Opponents.AddRange(Selected(RowRole.Opponents))
        End Select
        Return sel
    End Function


    ''' <summary>
    ''' Boats of the first row with this role and index, or an empty list when no such row exists.
    ''' </summary>
    Private Function Selected(role As RowRole, Optional index As Integer = 0) As List(Of Integer)
        Dim row = _rows.FirstOrDefault(Function(r) r.Role = role AndAlso r.Index = index)
        If row IsNot Nothing Then Return row.Selected()
        Return New List(Of Integer)()
    End Function


    ''' <summary>
    ''' Reads the amount from the editable list. NFKC turns full-width digits such as "５００" into
    ''' "500", and if Normalize raises ArgumentException the raw text is used. Commas and "円" are
    ''' removed, so "1,000円" gives 1000. Text that does not parse gives 0.
    ''' </summary>
    Private Function UnitYen() As Integer
        Dim text As String
        Try
            text = _unitCombo.Text.Normalize(System.Text.NormalizationForm.FormKC)
        Catch ex As ArgumentException
            text = _unitCombo.Text
        End Try
        text = text.Replace(",", "").Replace("円", "").Trim()
        Dim value As Integer
        Return If(Integer.TryParse(text, value), value, 0)
    End Function


    ''' <summary>
    ''' Main refresh. It builds the selection and expands it into combinations, collects problems,
    ''' builds orders, looks up the latest odds, and fills the preview, summary and payout lines. It
    ''' then hands the problems to UpdateGuardState.
    ''' </summary>
    Private Sub Recalculate()
        ' Skipped during programmatic changes and before any bet type is selected.
        If _building OrElse Not _betTypeChoice.HasSelection Then Return
        Dim bt = SelectedBetType
        Dim sel = BuildSelection()
        Dim unit = UnitYen()
        Dim expanded As IReadOnlyList(Of String) = sel.Expand()
        _currentNotation = sel.Notation()

        ' Input problems come first, then validation messages that are not already listed.
        Dim problems As New List(Of String)(_inputProblems)
        For Each p In sel.Validate()
            If Not problems.Contains(p) Then problems.Add(p)
        Next
        If Not BetSelection.IsValidUnit(unit) Then problems.Add("1点の金額は100円単位で入れてください")
        UpdateNote(sel.Notes())

        ' No orders at all while the amount is invalid; "手動" is passed to ToOrders with the race
        ' key and unit.
        _orders = If(BetSelection.IsValidUnit(unit), sel.ToOrders(_raceKey, unit, "手動"), Array.Empty(Of BetOrder)())

        ' Latest odds for this race and type; kept so OnTick can detect a newer snapshot.
        Dim snapshot = _history.Latest(_raceKey, bt)
        _lastSnapshot = snapshot
        ' Only positive popularity ranks are shown; other combinations display "-".
        Dim popularity As Dictionary(Of String, Integer) =
            If(snapshot Is Nothing, New Dictionary(Of String, Integer)(),
               snapshot.Ranked().Where(Function(r) r.Popularity > 0).
                        ToDictionary(Function(r) r.Combination, Function(r) r.Popularity))

        ' Total stake using each combination's own amount, which can differ from the unit when a
        ' line carries an amount.
        Dim total = expanded.Sum(Function(c) sel.AmountOf(c, unit))

        Dim lowPayouts As New List(Of Double)
        Dim highPayouts As New List(Of Double)
        Dim shortfalls As Integer = 0
        ' Rows are rebuilt only when the list of combinations changed; otherwise the cells are
        ' updated in place, so the per-second refresh keeps the scroll position and selection.
        If _preview.Rows.Count <> expanded.Count OrElse
           Enumerable.Range(0, expanded.Count).Any(Function(r) CStr(_preview.Rows(r).Cells(0).Value) <> expanded(r)) Then
            _preview.Rows.Clear()
            For Each combo In expanded
                _preview.Rows.Add(combo, "", "", "", "")
            Next
        End If

        _preview.SuspendLayout()
        For r = 0 To expanded.Count - 1
            Dim combo = expanded(r)
            Dim amount = sel.AmountOf(combo, unit)
            Dim oddsText = "-", popText = "-", payoutText = "-"
            Dim rowColor As Color = _preview.DefaultCellStyle.ForeColor
            Dim value As OddsValue = Nothing
            ' Odds are shown only for combinations found in the snapshot and marked available; all
            ' others stay "-".
            If snapshot IsNot Nothing AndAlso snapshot.Values.TryGetValue(combo, value) AndAlso value.IsAvailable Then
                oddsText = value.ToString()
                Dim lo = Payout(value.Low, amount)
                Dim hi = Payout(value.High, amount)
                payoutText = If(value.IsRange, $"{lo:#,0}〜{hi:#,0}円", $"{lo:#,0}円")
                ' lowPayouts collects each row's lower payout and highPayouts its upper payout.
                ' The payout line shows the smallest of the first against the largest of the
                ' second.
                lowPayouts.Add(lo)
                highPayouts.Add(hi)
                ' A row is flagged when even its lowest payout is below the whole stake. Example:
                ' odds 1.5 on 100 yen pays 150, which is less than a 300 yen total.
                If lo < total Then
                    shortfalls += 1
                    rowColor = Theme.AmberColor
                End If
                Dim pop As Integer
                If popularity.TryGetValue(combo, pop) Then popText = $"{pop}番"
            End If
            With _preview.Rows(r)
                .Cells("amount").Value = $"{amount:#,0}円"
                .Cells("odds").Value = oddsText
                .Cells("pop").Value = popText
                .Cells("payout").Value = payoutText
                .Cells("payout").Style.ForeColor = rowColor
            End With
        Next
        _preview.ResumeLayout()

        ' A breakdown is needed when there are several order sets, or one set whose unit differs
        ' from the typed unit (all combinations carrying a line amount). Example: "1-2 500円" with
        ' unit 100 gives one set at 500 yen.
        Dim multiSets = _orders.Count > 1 OrElse (_orders.Count = 1 AndAlso _orders(0).UnitYen <> unit)
        Dim typeSummary As String = BetTypeInfo.DisplayName(bt) & If(_currentNotation = "", "", "  " & _currentNotation)
        If multiSets Then
            Dim breakdown = String.Join("、", _orders.Select(Function(o) $"{o.UnitYen:#,0}円×{o.Combinations.Count}点"))
            _summary.Text = $"{typeSummary}  {expanded.Count}点  合計 {total:#,0}円（{breakdown}）"
        Else
            _summary.Text = $"{typeSummary}  {expanded.Count}点 × {unit:#,0}円 = {total:#,0}円"
        End If

        ' Payout line: empty with no combinations, a notice when no odds exist for this type,
        ' otherwise the range of payouts against the total.
        If expanded.Count = 0 Then
            _payoutLine.Text = ""
        ElseIf snapshot Is Nothing Then
            _payoutLine.Text = "この券種のオッズはまだ取得していません（オッズ表でこの券種を表示すると取得します）。"
            _payoutLine.ForeColor = Theme.DimColor
        Else
            ' Final odds are labelled as closing odds; otherwise the fetch time is shown.
            Dim timeText = If(snapshot.State = OddsPageState.Final,
                              "締切時オッズ", $"{snapshot.FetchedAt:HH:mm:ss} 取得のオッズ")
            Dim line = $"的中時の払戻（{timeText}）: "
            If lowPayouts.Count = 0 Then
                line &= "オッズなし"
            ElseIf lowPayouts.Min() = highPayouts.Max() Then
                line &= $"{lowPayouts.Min():#,0}円  /  合計 {total:#,0}円"
            Else
                line &= $"{lowPayouts.Min():#,0}〜{highPayouts.Max():#,0}円  /  合計 {total:#,0}円"
            End If
            ' Combinations without odds are counted separately.
            If lowPayouts.Count < expanded.Count Then line &= $"  ※ {expanded.Count - lowPayouts.Count}点はオッズなし"
            If shortfalls > 0 Then
                line &= $"  ※ {shortfalls}点は当たっても合計額を下回ります（トリガミ）"
                _payoutLine.ForeColor = Theme.AmberColor
            Else
                _payoutLine.ForeColor = Theme.DimColor
            End If
            _payoutLine.Text = line
        End If
        ' Problems are kept in the label's Tag so UpdateGuardState can reuse them when called from
        ' the timer or the pending list without recalculating.
        _problems.Tag = problems
        UpdateGuardState()
    End Sub

    ''' <summary>
    ''' Pending sets first, then the current orders; the current list itself is returned when
    ''' nothing is pending.
    ''' </summary>
    Private Function AllOrders() As IReadOnlyList(Of BetOrder)
        If _pendingOrders.Count = 0 Then Return _orders
        Dim combined As New List(Of BetOrder)(_pendingOrders)
        combined.AddRange(_orders)
        Return combined
    End Function


    ''' <summary>
    ''' Decides which problems to show and which buttons to enable, and redraws the ledger line.
    ''' Input problems are shown only while the current inputs produce orders. The purchase
    ''' service's batch check runs over all orders with the current race details only when there are
    ''' no input problems. The place button needs no problems of either kind, and the add button
    ''' needs current orders and no input problems.
    ''' </summary>
    Private Sub UpdateGuardState()
        Dim problems = If(TryCast(_problems.Tag, List(Of String)), New List(Of String)())
        Dim baseProblems = If(_orders.Count > 0, problems, New List(Of String)())
        Dim all As New List(Of String)(baseProblems)
        Dim allOrders = Me.AllOrders()
        If baseProblems.Count = 0 AndAlso allOrders.Count > 0 Then
            For Each r In _purchase.CheckBatch(allOrders, _getRace(), Nothing).Reasons
                If Not all.Contains(r) Then all.Add(r)
            Next
        End If

        Dim problemsText = String.Join(Environment.NewLine, all.Select(Function(p) "・" & p))
        If _problems.Text <> problemsText Then _problems.Text = problemsText

        UpdateModeTexts()
        _placeButton.Enabled = Not _placing AndAlso all.Count = 0 AndAlso allOrders.Count > 0
        _addToListButton.Enabled = Not _placing AndAlso _orders.Count > 0 AndAlso problems.Count = 0

        ' Records for this race date that belong to this race and either may have been voted or
        ' were only prepared.
        Dim entries = _ledger.Entries(_raceKey.RaceDate).
            Where(Function(e) e.Race = _raceKey.ToString AndAlso (e.MayBeVoted OrElse e.Status = LedgerStatus.Prepared)).
            ToList()
        Dim recordItem As String
        If entries.Count = 0 Then
            recordItem = "このレースでテレボートに入れた買い目: まだありません"
        Else
            recordItem =
                $"このレースでテレボートに入れた買い目: {entries.Count}件  計 {entries.Sum(Function(e) e.TotalYen):#,0}円（" &
                String.Join("、", entries.Select(Function(e) $"{BetTypeInfo.DisplayName(e.BetType)} {e.Combinations.Count}点×{e.UnitYen:#,0}円・{StatusName(e.Status)}")) &
                "）"
        End If
        ' The ledger file path for the race date is shown so the user knows where records go.
        Dim ledgerText = $"{recordItem}   記録先: {_ledger.FilePath(_raceKey.RaceDate)}"

        If _ledgerLine.Text <> ledgerText Then _ledgerLine.Text = ledgerText
    End Sub

    ''' <summary>
    ''' Shows the deadline and time remaining. The colour changes only between 0 and 300 seconds
    ''' left: with a 14:30 deadline at 14:27, 180 s remain and the remaining-time colour is used.
    ''' Past the deadline, the normal text colour returns.
    ''' </summary>
    Private Sub UpdateRaceLabel()
        Dim race = _getRace()
        Dim labelText As String
        If race Is Nothing Then
            labelText = $"{_raceKey.DisplayName}  （レース情報がありません）"
            _raceLabel.ForeColor = Theme.DimColor
        Else
            Dim remaining = race.Deadline - _clock.Now
            labelText = $"{_raceKey.DisplayName}  締切 {race.Deadline:HH:mm}  {Theme.FormatRemaining(remaining)}"
            _raceLabel.ForeColor = If(remaining > TimeSpan.Zero AndAlso remaining.TotalSeconds <= 300,
                                      Theme.RemainingColor(remaining), Theme.TextColor)
        End If
        If _raceLabel.Text <> labelText Then _raceLabel.Text = labelText
    End Sub

    ''' <summary>
    ''' Each second: refresh the label, then recalculate fully when the store returns a different
    ''' snapshot object, or else only refresh the guard state, since deadline-based checks and the
    ''' ledger can change with time. Any exception stops the timer and disables placing, so the same
    ''' failure does not repeat every second.
    ''' </summary>
    Private Sub OnTick()
        Try
            UpdateRaceLabel()
            If _betTypeChoice.HasSelection AndAlso
               Not Object.ReferenceEquals(_history.Latest(_raceKey, SelectedBetType), _lastSnapshot) Then
                Recalculate()
            Else
                UpdateGuardState()
            End If
        Catch ex As Exception
            _timer.Stop()
            _placeButton.Enabled = False
            _problems.Text = $"・内部エラーのため、この画面の自動更新を止めました: {ex.Message}"
        End Try
    End Sub


    ''' <summary>
    ''' Prompts only when pending sets exist; any answer other than Yes cancels the close.
    ''' </summary>
    Private Sub ConfirmPendingListBeforeClose(sender As Object, e As FormClosingEventArgs)
        If _pendingOrders.Count = 0 Then Return
        If MessageBox.Show(Me,
               $"リストに追加した買い目（{_pendingOrders.Count}セット）を、まだテレボートに入れていません。閉じるとリストは消えます。閉じてよいですか？",
               "舟券を買う", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Short display names for ledger statuses; unknown values fall back to the enum name.
    ''' </summary>
    Private Shared Function StatusName(status As LedgerStatus) As String
        Select Case status
            Case LedgerStatus.Confirmed : Return "成立"
            Case LedgerStatus.Unknown : Return "要確認"
            Case LedgerStatus.DryRun : Return "動作確認"
            Case LedgerStatus.Prepared : Return "入力のみ"
            Case LedgerStatus.Failed : Return "失敗"
            Case Else : Return status.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Sends the pending and current orders to the purchase service. Submit mode asks for
    ''' confirmation first with a full list and totals. _placing is set before the await so input
    ''' and buttons stay blocked. Only the first returned entry's status is examined. Failed and
    ''' DryRun keep everything for another try. Unknown clears the inputs and the list but keeps the
    ''' form open. Any other status clears the list and closes the form.
    ''' </summary>
    Private Async Function PlaceAsync() As Task
        ' Orders are taken once here, so changes made while awaiting do not alter what is sent.
        Dim orders = AllOrders()
        If orders.Count = 0 Then Return
        Dim actionName = If(_purchase.Mode = VoteMode.PrepareOnly, "テレボートに入力", "テレボートで投票")

        ' Confirmation is asked only in Submit mode, and Cancel is the default button.
        If _purchase.Mode = VoteMode.Submit Then
            ' Combination count and total yen for the confirmation text, summed as Long.
            Dim totalCount = orders.Sum(Function(o) o.Combinations.Count)
            Dim totalYen = orders.Sum(Function(o) o.TotalYenLong)
            If MessageBox.Show(Me,
                   $"{_raceKey.DisplayName} で、次の買い目をテレボートで投票します（実際に購入します）。" &
                   Environment.NewLine & Environment.NewLine &
                   String.Join(Environment.NewLine, orders.Select(Function(o) "・" & DescribeOrder(o))) &
                   Environment.NewLine & Environment.NewLine &
                   $"合計 {totalCount}点  {totalYen:#,0}円" & Environment.NewLine & Environment.NewLine &
                   "投票してよいですか？",
                   actionName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question,
                   MessageBoxDefaultButton.Button2) <> DialogResult.OK Then Return
        End If

        _placing = True
        _placeButton.Enabled = False
        Dim entries As IReadOnlyList(Of LedgerEntry)
        Try
            ' Passed CancellationToken.None, so the request cannot be cancelled from this form.
            entries = Await _purchase.PrepareBatchAsync(orders, _getRace(), System.Threading.CancellationToken.None, Nothing)
            ' The form may have been closed during the await; nothing more is shown then.
            If IsDisposed Then Return
            ' No entries means nothing was entered; the batch check is run again to explain why.
            If entries.Count = 0 Then
                Dim check = _purchase.CheckBatch(orders, _getRace(), Nothing)
                MessageBox.Show(Me, "テレボートに入れませんでした。" & Environment.NewLine &
                                String.Join(Environment.NewLine, check.Reasons),
                                actionName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Dim status = entries(0).Status, message = entries(0).Message
            Select Case status
                ' Failed and DryRun keep the list and inputs so the same orders can be tried
                ' again.
                Case LedgerStatus.Failed
                    MessageBox.Show(Me, $"{_raceKey.DisplayName}" & Environment.NewLine &
                                    "テレボートで買えませんでした（投票はしていません）。" & Environment.NewLine & message,
                                    actionName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' The vote may have gone through, so the list and inputs are cleared to keep the
                ' same orders from being sent again by mistake.
                Case LedgerStatus.Unknown
                    _pendingOrders.Clear()
                    UpdatePendingListUi()
                    ClearInputs()
                    MessageBox.Show(Me, $"{_raceKey.DisplayName}" & Environment.NewLine &
                                    "投票の成立を確かめられませんでした。買えているかもしれません。" & Environment.NewLine &
                                    "テレボートの照会（契約一覧）で確かめてください（同じ買い目は、もう一度は買いません）。" &
                                    Environment.NewLine & Environment.NewLine & message,
                                    actionName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case LedgerStatus.DryRun
                    MessageBox.Show(Me, $"{_raceKey.DisplayName}" & Environment.NewLine & message &
                                    Environment.NewLine & "テレボートの画面で、入った買い目と金額を確かめてください。",
                                    actionName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The pending list is cleared before Close so ConfirmPendingListBeforeClose does
                ' not prompt.
                Case Else
                    _pendingOrders.Clear()
                    UpdatePendingListUi()
                    Close()
            End Select
        Finally
            ' Runs on every exit path, including early returns, so the buttons are re-enabled.
            _placing = False
            If Not IsDisposed Then UpdateGuardState()
        End Try
    End Function


    ''' <summary>
    ''' Right-to-left flow puts the place button at the far right, with clear and close to its left.
    ''' UpdateModeTexts runs first so the place button has its text before it is styled and
    ''' auto-sized.
    ''' </summary>
    Private Function BuildButtons() As Control
        Dim row As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft,
                                             .Dock = DockStyle.Top}
        UpdateModeTexts()
        Theme.StyleButton(_placeButton, Theme.AccentColor)
        _placeButton.AutoSize = True
        _placeButton.MinimumSize = New Size(210, 36)
        AddHandler _placeButton.Click, Async Sub() Await PlaceAsync()
        row.Controls.Add(_placeButton)

        Dim clearBtn As New Button With {.Text = "選択をクリア", .AutoSize = True,
                                         .MinimumSize = New Size(120, 36),
                                         .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(clearBtn, Nothing)
        AddHandler clearBtn.Click, Sub() ClearInputs()
        row.Controls.Add(clearBtn)

        Dim closeBtn As New Button With {.Text = "閉じる", .AutoSize = True,
                                         .MinimumSize = New Size(100, 36),
                                         .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(closeBtn, Nothing)
        AddHandler closeBtn.Click, Sub()
                                       Me.Close()
                                   End Sub
        row.Controls.Add(closeBtn)

        Return row
    End Function

    ''' <summary>
    ''' A row of button-style RadioButtons sharing one panel, so only one can be on. _buttons and
    ''' _values are parallel lists matched by index.
    ''' </summary>
    Private NotInheritable Class ChoiceButtons(Of T)
        Public ReadOnly Property Panel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False,
                                                                    .Margin = New Padding(0)}
        Public Property Changed As Action
        Private ReadOnly _buttons As New List(Of RadioButton)
        Private ReadOnly _values As New List(Of T)

        Public Sub Add(text As String, value As T)
            Dim b As New RadioButton With {.Appearance = Appearance.Button,
                                           .Text = text, .AutoSize = True,
                                           .MinimumSize = New Size(64, 34),
                                           .Padding = New Padding(8, 0, 8, 0),
                                           .Margin = New Padding(0, 0, 4, 0),
                                           .TextAlign = ContentAlignment.MiddleCenter,
                                           .FlatStyle = FlatStyle.Flat,
                                           .Font = Theme.UiFontBold,
                                           .Cursor = Cursors.Hand,
                                           .UseVisualStyleBackColor = False,
                                           .TabStop = False}
            PaintChoice(b)
            AddHandler b.CheckedChanged, Sub(s, e)
                                             PaintChoice(b)
                                             ' Changed is raised only by the button that becomes
                                             ' checked, so switching choices raises it once rather
                                             ' than twice.
                                             If b.Checked Then Changed?.Invoke()
                                         End Sub
            _buttons.Add(b)
            _values.Add(value)
            Panel.Controls.Add(b)
        End Sub


        ''' <summary>
        ''' Removes and disposes every button and empties both lists, which leaves nothing selected.
        ''' </summary>
        Public Sub Clear()
            Panel.Controls.Clear()
            For Each b In _buttons
                b.Dispose()
            Next
            _buttons.Clear()
            _values.Clear()
        End Sub


        ''' <summary>
        ''' -1 when no button is checked.
        ''' </summary>
        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _buttons.FindIndex(Function(b) b.Checked)
            End Get
        End Property

        Public ReadOnly Property HasSelection As Boolean
            Get
                Return SelectedIndex >= 0
            End Get
        End Property

        ''' <summary>
        ''' Default value of T when nothing is selected.
        ''' </summary>
        Public ReadOnly Property SelectedValue As T
            Get
                Dim i = SelectedIndex
                Return If(i >= 0, _values(i), Nothing)
            End Get
        End Property

        Public Function IndexOf(value As T) As Integer
            Return _values.IndexOf(value)
        End Function

        ''' <summary>
        ''' Out-of-range indexes, including -1 from a failed IndexOf, are ignored and leave the
        ''' selection unchanged.
        ''' </summary>
        Public Sub SelectIndex(index As Integer)
            If index >= 0 AndAlso index < _buttons.Count Then _buttons(index).Checked = True
        End Sub

        ''' <summary>
        ''' Same on and off look as the "全" buttons; CheckedBackColor follows BackColor so the
        ''' checked style does not override it.
        ''' </summary>
        Private Shared Sub PaintChoice(b As RadioButton)
            If b.Checked Then
                b.BackColor = Theme.AccentColor
                b.ForeColor = Theme.BgColor
                b.FlatAppearance.BorderColor = Theme.AccentColor
                b.FlatAppearance.MouseOverBackColor = Theme.AccentColor
            Else
                b.BackColor = Theme.PanelColor
                b.ForeColor = Theme.DimColor
                b.FlatAppearance.BorderColor = Theme.BorderColor
                b.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
            End If
            b.FlatAppearance.CheckedBackColor = b.BackColor
        End Sub
    End Class

    ''' <summary>
    ''' Key and boats of a row, copied before BuildInputs disposes the old rows.
    ''' </summary>
    Private NotInheritable Class KeptRow
        Public Property Role As RowRole
        Public Property Index As Integer
        Public Property Position As Integer
        Public Property Boats As List(Of Integer)
    End Class

    ''' <summary>
    ''' Combo box entry pairing display text with a value; ToString supplies the text the combo box
    ''' shows.
    ''' </summary>
    Private NotInheritable Class Item(Of T)
        Public ReadOnly Property Text As String
        Public ReadOnly Property Value As T
        Public Sub New(text As String, value As T)
            Me.Text = text
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>
    ''' Multiplies in Decimal and floors. In Double a product such as 2.3 × 100 can land just under
    ''' 230 and floor to 229, while CDec(2.3) × 100 gives exactly 230.
    ''' </summary>
    Friend Shared Function Payout(odds As Double, amountYen As Integer) As Double
        Return Math.Floor(CDec(odds) * amountYen)
    End Function

    ''' <summary>
    ''' Sample combinations for the typed-entry hint; the fallback covers single-boat types.
    ''' </summary>
    Private Shared Function ExampleCombos(bt As BetType) As String
        Select Case bt
            Case BetType.Trifecta : Return "1-2-3 1-3-2"
            Case BetType.Trio : Return "1=2=3 1=2=4"
            Case BetType.Exacta : Return "1-2 2-1"
            Case BetType.Quinella, BetType.QuinellaPlace : Return "1=2 1=3"
            Case Else : Return "1 3"
        End Select
    End Function

    Private Shared Function FieldLabel(text As String) As Label
        Return New Label With {.Text = text, .AutoSize = True, .ForeColor = Theme.DimColor,
                               .Margin = New Padding(0, 7, 6, 0)}
    End Function

    ''' <summary>
    ''' Fixed-width label of 110 px so the rows' buttons line up in one column.
    ''' </summary>
    Private Shared Function RowLabel(text As String, Optional height As Integer = 36) As Label
        Return New Label With {.Text = text, .AutoSize = False, .Size = New Size(110, height),
                               .ForeColor = Theme.DimColor, .TextAlign = ContentAlignment.MiddleLeft,
                               .Margin = New Padding(0, 0, 6, 0)}
    End Function

    ''' <summary>
    ''' Text column that cannot be sorted, optionally right-aligned.
    ''' </summary>
    Private Shared Function NewCol(name As String, header As String, width As Integer,
                                   Optional right As Boolean = False) As DataGridViewTextBoxColumn
        Dim column As New DataGridViewTextBoxColumn With {.Name = name, .HeaderText = header,
                                                          .Width = width}
        column.SortMode = DataGridViewColumnSortMode.NotSortable
        If right Then column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Return column
    End Function

    ''' <summary>
    ''' Applies the theme and makes the combo box list-only; callers that need typing change
    ''' DropDownStyle afterwards.
    ''' </summary>
    Private Shared Sub StyleCombo(c As ComboBox, width As Integer)
        c.DropDownStyle = ComboBoxStyle.DropDownList
        c.FlatStyle = FlatStyle.Flat
        c.BackColor = Theme.RaisedColor
        c.ForeColor = Theme.TextColor
        c.Font = Theme.UiFont
        c.Width = width
        c.Margin = New Padding(0, 3, 14, 3)
    End Sub


End Class
