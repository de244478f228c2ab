Imports System.Windows.Forms
Imports SyraFen.App
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Purchase
Imports SyraFen.Teleboat

''' <summary>Buying tickets and the purchase record, through the race and betting stand-ins.</summary>
Public Class BuyingTests

    ''' <summary>Selects a race that closes in more than ten minutes, so the guard's deadline margin never gets in the way.</summary>
    Private Shared Async Function SelectLaterRaceAsync(w As MainWindow) As Task(Of RaceKey)
        Ui.Run(Sub() w.Part(Of CheckBox)("_autoFollow").Checked = False)
        Dim now = DateTime.UtcNow.AddHours(9)
        ' FindIndex gives -1 when no listed race closes that late, and then no race can be read at
        ' that index below.
        Dim index = Ui.Run(Function() w.RaceList.Items.Cast(Of RaceInfo)().ToList().FindIndex(Function(r) r.Deadline > now.AddMinutes(10)))
        Ui.Run(Sub() w.RaceList.SelectedIndex = index)
        Dim key = Ui.Run(Function() CType(w.RaceList.Items(index), RaceInfo).Key)
        ' The wait needs more than the new selection. The grid must also hold more than two rows,
        ' so the tests that select rows 0 and 1 always find them.
        Assert.True(Await Ui.WaitFor(Function() w.SelectedRace.HasValue AndAlso w.SelectedRace.Value = key AndAlso w.Grid.Rows.Count > 2, 30))
        Return key
    End Function

    <Fact>
    Public Async Function GridRowsGoToTheTicketWindowAndAreEnteredOnTheBettingSite() As Task
        ' StandIn.Site is read only to touch it, and the value is thrown away.
        Dim unused = StandIn.Site
        CredentialStore.Save(StandIn.DemoCredentials())
        Using w = Await MainWindow.OpenAsync()
            Dim race = Await SelectLaterRaceAsync(w)
            Ui.Run(Sub()
                       w.Grid.ClearSelection()
                       w.Grid.Rows(0).Selected = True
                       w.Grid.Rows(1).Selected = True
                   End Sub)
            ' The combinations are read while rows 0 and 1 are selected and before the menu runs.
            ' These are what the ledger entry's combinations must match at the end.
            Dim combos = Ui.Run(Function() w.Grid.SelectedCombinations())
            Dim menu = w.Part(Of ContextMenuStrip)("_gridMenu")
            Ui.Run(Sub()
                       menu.Show(w.Grid, New Drawing.Point(10, 40))
                       menu.Close()
                       menu.Items.OfType(Of ToolStripMenuItem)().First().PerformClick()
                   End Sub)
            Dim buy = w.Part(Of BuyTicketForm)("_buyForm")
            Assert.Equal(race, Ui.Run(Function() buy.TargetRace))
            Ui.Run(Sub() Ui.Field(Of ComboBox)(buy, "_unitCombo").Text = "200")
            ' Two rows at a unit of 200 make 2 × 200 = 400 yen, the same total the ledger entry
            ' must show below.
            Assert.True(Await Ui.WaitFor(Function() Ui.Field(Of IReadOnlyList(Of BetOrder))(buy, "_orders").Sum(Function(o) o.TotalYen) = 400, 5))
            Assert.Equal("テレボートに入力する", Ui.Run(Function() Ui.Field(Of Button)(buy, "_placeButton").Text))

            ' Into the pending list, then entered on the betting site; the ledger keeps them as Prepared.
            Ui.Run(Sub() Ui.Field(Of Button)(buy, "_addToListButton").PerformClick())
            ' Both combinations become one pending item, not one item per row.
            Assert.Equal(1, Ui.Run(Function() Ui.Field(Of ListBox)(buy, "_pendingList").Items.Count))
            Ui.Run(Sub() Ui.Field(Of Button)(buy, "_placeButton").PerformClick())
            Assert.True(Await Ui.WaitFor(Function() buy.IsDisposed, 90), "the ticket window did not finish")
            Dim ledger = w.Part(Of PurchaseLedger)("_purchaseLedger")
            ' Last picks the newest entry for this race, so an older entry for the same race on
            ' that date is not the one checked.
            Dim entry = ledger.Entries(race.RaceDate).Last(Function(e) e.Race = race.ToString())
            Assert.Equal((LedgerStatus.Prepared, 400), (entry.Status, entry.TotalYen))
            ' Both sides are sorted, so only which combinations were recorded matters, not the
            ' order the rows were selected in.
            Assert.Equal(combos.OrderBy(Function(c) c), entry.Combinations.OrderBy(Function(c) c))
            Await w.Part(Of TeleboatBrowser)("_teleboat").CloseAsync()
        End Using
    End Function

    ''' <summary>
    ''' Opens the ticket window without grid rows and checks three refusals: a stake off the 100-yen
    ''' steps, a stake over the limit, and a race whose sale has closed.
    ''' </summary>
    <Fact>
    Public Async Function TicketWindowShowsTheGuardsRefusals() As Task
        Using w = Await MainWindow.OpenAsync()
            Dim race = Await SelectLaterRaceAsync(w)
            ' No rows are selected here, so the combination is added directly through
            ' AddCombinations.
            Ui.Run(Sub() w.Tool("舟券を買う").PerformClick())
            Dim buy = w.Part(Of BuyTicketForm)("_buyForm")
            Ui.Run(Sub()
                       buy.AddCombinations(BetType.Trifecta, {"1-2-3"})
                       Ui.Field(Of ComboBox)(buy, "_unitCombo").Text = "150"
                   End Sub)
            Dim problems = Ui.Field(Of Label)(buy, "_problems")
            ' A stake off the 100-yen steps makes no order, so nothing can be placed.
            Assert.True(Await Ui.WaitFor(Function() Ui.Field(Of IReadOnlyList(Of BetOrder))(buy, "_orders").Count = 0, 5))
            Assert.False(Ui.Run(Function() Ui.Field(Of Button)(buy, "_placeButton").Enabled))
            Ui.Run(Sub() Ui.Field(Of ComboBox)(buy, "_unitCombo").Text = "20000")
            ' 20000 yen on one trifecta must bring a message containing 上限 (upper limit). The
            ' label's text is the assertion message, so a failure shows what was written there
            ' instead.
            Assert.True(Await Ui.WaitFor(Function() problems.Text.Contains("上限"), 5), Ui.Run(Function() problems.Text))
            ' A race that has closed is refused whatever is entered.
            Ui.Run(Sub() w.Part(Of CheckBox)("_hideFinished").Checked = False)
            ' A Closed race can only be found while finished races are shown, which the line above
            ' makes sure of.
            Dim closedIndex = Ui.Run(Function() w.RaceList.Items.Cast(Of RaceInfo)().ToList().FindIndex(Function(r) r.Status = RaceSaleStatus.Closed))
            Ui.Run(Sub() w.RaceList.SelectedIndex = closedIndex)
            ' SelectedRace differing from the earlier race is the sign that the new selection has
            ' taken effect.
            Assert.True(Await Ui.WaitFor(Function() w.SelectedRace.HasValue AndAlso w.SelectedRace.Value <> race, 10))
            Ui.Run(Sub() w.Tool("舟券を買う").PerformClick())
            Dim closedBuy = w.Part(Of BuyTicketForm)("_buyForm")
            ' Choosing another race and opening the window again gives a new window object, not
            ' the one from before.
            Assert.NotSame(buy, closedBuy)
            Ui.Run(Sub() closedBuy.AddCombinations(BetType.Trifecta, {"1-2-3"}))
            Dim closedProblems = Ui.Field(Of Label)(closedBuy, "_problems")
            ' Both 発売は終了しています (sale has ended) and 締切 (deadline) must appear.
            Assert.True(Await Ui.WaitFor(Function() closedProblems.Text.Contains("発売は終了しています") AndAlso closedProblems.Text.Contains("締切"), 5), Ui.Run(Function() closedProblems.Text))
            Assert.False(Ui.Run(Function() Ui.Field(Of Button)(closedBuy, "_placeButton").Enabled))
        End Using
    End Function

    ''' <summary>
    ''' Drives PurchaseService directly, without the main window: first as a dry run, then as a real
    ''' submit. Each time it checks the returned status, the ledger, and the demo account's balance.
    ''' </summary>
    <Fact>
    Public Async Function DryRunAndSubmitModesReachTheBettingSiteAndAreRecorded() As Task
        Dim unused = StandIn.Site
        Dim jcd = StandIn.Site.RaceSite.Venues(StandIn.Today)(1)
        Dim key As New RaceKey(StandIn.Today, jcd, 12)
        Dim race As New RaceInfo With {.Key = key, .Deadline = StandIn.Site.RaceSite.Deadline(key), .Status = RaceSaleStatus.OnSale}
        Dim a = StandIn.Site.BettingSite.DemoAccount
        ' A new GUID gives each run its own ledger path, so the Single lookups below see only this
        ' run's entries.
        Dim ledger As New PurchaseLedger(IO.Path.Combine(IO.Path.GetTempPath(), "ledger-" & Guid.NewGuid().ToString("N")))
        Dim browser As New TeleboatBrowser(IO.Path.Combine(IO.Path.GetTempPath(), "captures"))
        Dim assistant As New TeleboatBetAssistant(browser, Function() StandIn.DemoCredentials())
        ' Each tuple pairs the DryRun flag with the status that must be recorded: True gives
        ' DryRun and False gives Confirmed.
        For Each mode In {(True, LedgerStatus.DryRun), (False, LedgerStatus.Confirmed)}
                Dim settings As New PurchaseSettings With {.DryRun = mode.Item1}
                Dim service As New PurchaseService(settings, ledger, assistant, New ServerClock())
                ' The dry run uses 1-2 and the submit uses 2-1, so the two orders differ.
                Dim order As New BetOrder With {.Race = key, .BetType = BetType.Exacta, .UnitYen = 100, .Combinations = {If(mode.Item1, "1-2", "2-1")}.ToList()}
                Dim before = a.Balance
                Dim entries = Await service.PrepareBatchAsync({order}, race, Threading.CancellationToken.None)
                Assert.Equal(mode.Item2, entries.Single().Status)
                Assert.Equal(mode.Item2, ledger.Entries(key.RaceDate).Single(Function(e) e.OrderId = order.OrderId).Status)
                ' A dry run leaves the balance as it was. The submit of one 100-yen exacta takes
                ' 100, so a balance of 10000 becomes 9900.
                Assert.Equal(before - If(mode.Item1, 0, 100), a.Balance)
        Next
        Await browser.CloseAsync()
    End Function

    <Fact>
    Public Async Function PurchaseRecordListsTheDayAndTheBettingSitesContracts() As Task
        Dim unused = StandIn.Site
        CredentialStore.Save(StandIn.DemoCredentials())
        Using w = Await MainWindow.OpenAsync()
            Dim ledger = w.Part(Of PurchaseLedger)("_purchaseLedger")
            Dim key As New RaceKey(StandIn.Today, StandIn.Site.RaceSite.Venues(StandIn.Today)(2), 3)
            Dim order As New BetOrder With {.Race = key, .BetType = BetType.Win, .UnitYen = 300, .Combinations = {"1", "2"}.ToList()}
            ' Win on two boats at 300 yen each is recorded as a Confirmed entry of 2 × 300 = 600
            ' yen. The next line adds a Prepared 100-yen Place entry.
            ledger.Append(PurchaseLedger.FromOrder(order, False, LedgerStatus.Confirmed, DateTime.Now))
            ledger.Append(PurchaseLedger.FromOrder(New BetOrder With {.Race = key, .BetType = BetType.Place, .UnitYen = 100, .Combinations = {"3"}.ToList()}, False, LedgerStatus.Prepared, DateTime.Now))
            Ui.Run(Sub() w.Tool("購入記録").PerformClick())
            Dim history = w.Part(Of PurchaseHistoryForm)("_purchaseHistoryForm")
            Dim grid = Ui.Field(Of DataGridView)(history, "_grid")
            ' The count is read after both appends and covers every entry for the day, not only
            ' the two added here.
            Dim count = ledger.Entries(StandIn.Today).Count
            Assert.True(Await Ui.WaitFor(Function() grid.Rows.Count = count, 10))
            ' The 2-second refresh leaves an unchanged ledger's rows, and so the selection, alone.
            Ui.Run(Sub() grid.Rows(count - 1).Selected = True)
            ' 2.5 seconds spans at least one 2-second refresh.
            Await Task.Delay(2500)
            Assert.True(Ui.Run(Function() grid.Rows(count - 1).Selected))
            Assert.Contains(Ui.Run(Function() grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.Tag, LedgerEntry).OrderId).ToList()), Function(id) id = order.OrderId)
            Dim placed = ledger.Entries(StandIn.Today).Where(Function(e) e.Status = LedgerStatus.Confirmed).ToList()
            ' The summary counts only Confirmed entries, so the Prepared 100-yen entry above adds
            ' nothing to the count or the yen total.
            Assert.Contains($"成立: {placed.Count}件 計 {placed.Sum(Function(e) e.TotalYen):#,0}円", Ui.Run(Function() Ui.Field(Of Label)(history, "_summary").Text))

            Ui.Run(Sub() Ui.Field(Of Button)(history, "_fetchButton").PerformClick())
            Dim contracts = Ui.Field(Of DataGridView)(history, "_contractGrid")
            Dim expected = StandIn.Site.BettingSite.DemoAccount.Contracts.Count
            Assert.True(Await Ui.WaitFor(Function() contracts.Rows.Count = expected, 90), "the contract list never came")

            ' The protected OnCellDoubleClick is called on the row whose Tag holds the confirmed
            ' order's entry. The main window must then select that entry's race.
            Ui.Call(grid, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, Ui.Run(Function() grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CType(r.Tag, LedgerEntry).OrderId = order.OrderId).Index)))
            Assert.True(Await Ui.WaitFor(Function() w.SelectedRace.HasValue AndAlso w.SelectedRace.Value = key, 10))
        End Using
    End Function

End Class
