Imports System.Windows.Forms
Imports SyraFen.App
Imports SyraFen.Core.Settings

''' <summary>The main window's jobs, with the race stand-in running.</summary>
Public Class MainFormTests

    <Fact>
    Public Async Function FollowsTheNextRaceAndShowsItsCardAndOdds() As Task
        Using w = Await MainWindow.OpenAsync()
            ' Auto follow picks the next race to close, and the list hides finished races.
            Assert.True(Await Ui.WaitFor(Function() w.SelectedRace.HasValue, 10))
            ' Now is taken as UTC+9 to match the race deadlines.
            Dim now = DateTime.UtcNow.AddHours(9)
            Dim races = Ui.Run(Function() w.RaceList.Items.Cast(Of RaceInfo)().ToList())
            ' A listed race needs a deadline later than one minute before now, unless it is the
            ' selected race. For example, a 10:00 deadline is still listed at 10:00:30 but hidden
            ' from 10:01:00 on.
            Assert.All(races, Sub(r) Assert.True(r.Deadline.AddMinutes(1) > now OrElse r.Key = w.SelectedRace.Value))
            ' The race expected to be followed is the earliest one whose deadline is still in the
            ' future.
            Dim nextRace = races.Where(Function(r) r.Deadline > now).OrderBy(Function(r) r.Deadline).First()
            Assert.Equal(nextRace.Key, w.SelectedRace.Value)
            ' The title is the venue name, a space, and the race number followed by R.
            Assert.Equal($"{nextRace.Key.VenueName} {nextRace.Key.RaceNo}R", w.Part(Of Label)("_raceTitle").Text)
            Assert.StartsWith("次の締切", w.Part(Of Label)("_nextLabel").Text)

            ' The trifecta grid: 120 rows by popularity; the win tab shows 6.
            Assert.True(Await Ui.WaitFor(Function() w.Grid.Rows.Count = 120, 20))
            ' Once the grid is full, its info label must mention 最終確認.
            Assert.Contains("最終確認", w.Part(Of Label)("_gridInfo").Text)
            ' The bet-type tabs are radio buttons found by caption. Checking 単勝 has to reload the
            ' grid with 6 rows, and the first row's first cell reads "1".
            Dim winTab = Ui.Run(Function() Ui.Find(Of RadioButton)(w.Form).First(Function(r) r.Text = "単勝"))
            Ui.Run(Sub() winTab.Checked = True)
            Assert.True(Await Ui.WaitFor(Function() w.Grid.Rows.Count = 6, 10))
            Assert.Equal("1", Ui.Run(Function() CStr(w.Grid.Rows(0).Cells(0).Value)))

            ' The racer cards get the stand-in's card and photos.
            Dim racerInfo = w.Part(Of SyraFen.Core.Racers.RacerInfoService)("_racerInfo")
            ' The racer card loads in the background, so it is polled. The status label and the
            ' log are checked only after the card exists.
            Assert.True(Await StandIn.WaitUntil(Function() racerInfo.GetRaceCard(nextRace.Key) IsNot Nothing, 10))
            Assert.Contains("通信", Ui.Run(Function() w.Part(Of ToolStripStatusLabel)("_statusRequests").Text))
            Assert.Contains("オッズ監視を開始しました", Ui.Run(Function() w.Part(Of TextBox)("_logBox").Text))
        End Using
    End Function

    <Fact>
    Public Async Function VenueTogglesHideFinishedAndTheDatePickerChangeTheList() As Task
        Using w = Await MainWindow.OpenAsync()
            ' The strip holds one check box per venue, 4 on this day. Each Tag holds that venue's
            ' Jcd, which is compared against the listed races.
            Dim toggles = Ui.Run(Function() Ui.Find(Of CheckBox)(w.Part(Of FlowLayoutPanel)("_venueStrip")))
            Assert.Equal(4, toggles.Count)
            Dim off = CInt(toggles(0).Tag)
            ' Unchecking a toggle has to drop that venue's races from the list at once and leave 3
            ' venues enabled in the settings.
            Ui.Run(Sub() toggles(0).Checked = False)
            Assert.DoesNotContain(Ui.Run(Function() w.RaceList.Items.Cast(Of RaceInfo)().ToList()), Function(r) r.Key.Jcd = off)
            Assert.Equal(3, w.Part(Of AppSettings)("_settings").Monitor.EnabledVenues.Count)
            Ui.Run(Sub() toggles(0).Checked = True)

            ' The day has 48 races, 4 venues of 12. With finished races hidden the list is
            ' shorter, and showing them brings it back to all 48.
            Dim shown = Ui.Run(Function() w.RaceList.Items.Count)
            Ui.Run(Sub() w.Part(Of CheckBox)("_hideFinished").Checked = False)
            Assert.Equal(48, Ui.Run(Function() w.RaceList.Items.Count))
            Assert.True(shown < 48)

            ' Yesterday: the monitor moves to that day; 今日 brings it back.
            Dim picker = w.Part(Of DateTimePicker)("_datePicker")
            ' Picking yesterday has to move the monitor to that date and load its 48 races again.
            Ui.Run(Sub() picker.Value = StandIn.Today.AddDays(-1))
            Assert.True(Await Ui.WaitFor(Function() w.Monitor.RaceDate = StandIn.Today.AddDays(-1) AndAlso w.Monitor.GetRaces().Count = 48, 20))
            ' The 今日 button has to bring the monitor back to today's date.
            Ui.Run(Sub() Ui.Find(Of Button)(w.Form).First(Function(b) b.Text = "今日").PerformClick())
            Assert.True(Await Ui.WaitFor(Function() w.Monitor.RaceDate = StandIn.Today, 20))
        End Using
    End Function

    <Fact>
    Public Async Function GridMenuAndDoubleClickOpenTheGraphOfTheChosenRows() As Task
        Using w = Await MainWindow.OpenAsync()
            Assert.True(Await Ui.WaitFor(Function() w.Grid.Rows.Count > 2, 20))
            Ui.Run(Sub()
                       ' Rows 0 and 2 are selected and row 1 is skipped, so the plotted set has to
                       ' follow the actual selection, not a range of rows.
                       w.Grid.ClearSelection()
                       w.Grid.Rows(0).Selected = True
                       w.Grid.Rows(2).Selected = True
                   End Sub)
            ' The combinations are read before the menu opens, to compare with what the graph
            ' plots.
            Dim combos = Ui.Run(Function() w.Grid.SelectedCombinations())
            Dim menu = w.Part(Of ContextMenuStrip)("_gridMenu")
            ' The menu is shown over the grid so its items reflect the current selection. The
            ' first item has to name the 2 selected points.
            Ui.Run(Sub() menu.Show(w.Grid, New Drawing.Point(10, 40)))
            Dim items = Ui.Run(Function() menu.Items.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Text).ToList())
            Assert.Contains("2点 を舟券の画面に入れる", items(0))
            Ui.Run(Sub()
                       menu.Close()
                       ' The menu is closed first, and then the graph item is clicked directly.
                       menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "推移グラフを見る").PerformClick()
                   End Sub)
            Dim graph = w.Part(Of OddsGraphForm)("_graphForm")
            ' The graph has to plot exactly the selected combinations, in the same order.
            Assert.Equal(combos, Ui.Run(Function() graph.PlottedCombinations()))
            ' One row: the graph falls back to the most popular combinations.
            Ui.Run(Sub()
                       w.Grid.ClearSelection()
                       w.Grid.Rows(1).Selected = True
                   End Sub)
            ' ShowGraph is called by name. With a single row selected, the fallback plots 5
            ' combinations.
            Ui.Call(w.Form, "ShowGraph")
            Assert.Equal(5, Ui.Run(Function() graph.PlottedCombinations().Count))
        End Using
    End Function

    <Fact>
    Public Async Function ToolbarButtonsOpenTheirWindowsAndSettingsAreSaved() As Task
        Using w = Await MainWindow.OpenAsync()
            Assert.True(Await Ui.WaitFor(Function() w.SelectedRace.HasValue, 10))
            ' Each pair is a toolbar caption and the form type it must open. The caption is passed
            ' as the assert message, so a failure names the button.
            For Each opens In {("推移グラフ", GetType(OddsGraphForm)), ("レース結果", GetType(ResultsForm)), ("購入記録", GetType(PurchaseHistoryForm)), ("テレボート", GetType(TeleboatForm)), ("舟券を買う", GetType(BuyTicketForm))}
                Ui.Run(Sub() w.Tool(opens.Item1).PerformClick())
                Assert.True(Await Ui.WaitFor(Function() Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType() Is opens.Item2), 10), opens.Item1)
            Next
            ' Dialogs: help and licence close as a user closes them; settings OK saves.
            For Each dialog In {("ヘルプ", GetType(HelpForm)), ("ライセンス", GetType(LicenseForm)), ("設定", GetType(SettingsForm))}
                ' The click is queued with BeginInvoke, so the test is not held while the dialog
                ' is open and can find it and close it.
                w.Form.BeginInvoke(New Action(Sub() w.Tool(dialog.Item1).PerformClick()))
                Dim shown As Form = Nothing
                ' shown is set inside the lambda, so the form found by the wait can be closed
                ' below.
                Assert.True(Await Ui.WaitFor(Function()
                                                 shown = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType() Is dialog.Item2)
                                                 Return shown IsNot Nothing
                                             End Function, 10), dialog.Item1)
                Ui.Run(Sub()
                           ' DialogResult is set to OK before Close. For the settings dialog this
                           ' leads to the save, which the log line and the settings file then
                           ' confirm.
                           shown.DialogResult = DialogResult.OK
                           shown.Close()
                       End Sub)
            Next
            Assert.True(Await Ui.WaitFor(Function() Ui.Run(Function() w.Part(Of TextBox)("_logBox").Text.Contains("設定を保存しました")), 10))
            Assert.True(IO.File.Exists(SettingsStore.SettingsPath))
        End Using
    End Function

    <Fact>
    Public Async Function WindowSizeAndPlaceAreKeptAcrossStarts() As Task
        ' The window is moved and resized, but only the size is compared after the next start.
        Dim bounds As New Drawing.Rectangle(40, 30, 1300, 800)
        Using w = Await MainWindow.OpenAsync()
            Ui.Run(Sub() w.Form.Bounds = bounds)
        End Using
        Using w = Await MainWindow.OpenAsync(kept:=True)
            ' kept:=True keeps the saved settings, so the second window opens with the stored
            ' size.
            Assert.Equal(bounds.Size, Ui.Run(Function() w.Form.Size))
        End Using
    End Function

End Class
