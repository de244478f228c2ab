Imports System.Windows.Forms
Imports SyraFen.App
Imports SyraFen.Core.Boatrace
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Purchase
Imports SyraFen.Core.Results

''' <summary>Race results: the service and its collector against the race stand-in, the hits of a ticket, the results window and the live panel's hit line.</summary>
Public Class ResultsTests

    ''' <summary>
    ''' Each call gives a new path under the temp folder, so every service instance saves and reads
    ''' its results apart from other tests and earlier runs.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "results-" & Guid.NewGuid().ToString("N"))
    End Function

    <Fact>
    Public Async Function ServiceFetchesDetailsSavesThemAndReadsPastDaysFromTheFolder() As Task
        ' Reading Site starts the shared server once, and that sets the SYRAFEN_* URLs in the
        ' environment before the client below is built.
        Dim unused = StandIn.Site
        Dim folder = NewFolder()
        Dim yesterday = StandIn.Today.AddDays(-1)
        ' A MinInterval of zero keeps the client from spacing out its many requests (one list plus
        ' one detail per race) and slowing the test.
        Using client As New BoatraceClient(New ServerClock()) With {.MinInterval = TimeSpan.Zero}
            Dim service As New ResultsService(client, folder)
            Dim updates = 0
            ' The event may be raised off the test's thread, hence the interlocked count. Later
            ' the count must be above one, so a single refresh has to report progress more than
            ' once.
            AddHandler service.Updated, Sub() Threading.Interlocked.Increment(updates)
            ' The folder is new, so nothing for that day exists until the first refresh.
            Assert.Empty(service.GetResults(yesterday))
            Await service.RefreshAsync(yesterday, Threading.CancellationToken.None)
            ' 48 is the day's total: four venues of 12 races each, as the window test shows when
            ' hiding one venue leaves 36.
            Assert.Equal(48, service.GetResults(yesterday).Count)
            ' Once RefreshAsync returns, every race of the day has its details: no pending race is
            ' left, and each has six finishers.
            Assert.Equal(0, service.PendingDetails(yesterday))
            Assert.True(service.GetResults(yesterday).All(Function(r) r.IsDetailed AndAlso r.Finishers.Count = 6))
            Assert.True(service.LastRefreshedAt(yesterday).HasValue)
            Assert.True(updates > 1)
        End Using
        ' This service's source throws on every call, so its 48 results can only come from what
        ' the first service saved in the same folder.
        Dim reread As New ResultsService(New FailingSource(), folder)
        Assert.Equal(48, reread.GetResults(yesterday).Count)
        Dim failures As New List(Of String)
        AddHandler reread.LoadFailed, Sub(s, m) failures.Add(m)
        ' Today was never fetched into this folder, so the refresh has to reach the source. It
        ' fails there, and the test expects exactly one LoadFailed and IsRefreshing back to False
        ' after it.
        Await reread.RefreshAsync(StandIn.Today, Threading.CancellationToken.None)
        Assert.Single(failures)
        Assert.False(reread.IsRefreshing)
    End Function

    <Fact>
    Public Async Function CollectorKeepsTheMonitoredDayFilled() As Task
        Dim unused = StandIn.Site
        Using client As New BoatraceClient(New ServerClock()) With {.MinInterval = TimeSpan.Zero}
            Dim service As New ResultsService(client, NewFolder())
            ' The collector shares the client's clock. Start fixes the monitored date, which
            ' RaceDate then reports.
            Dim collector As New ResultsCollector(service, client.Clock)
            collector.Start(StandIn.Today)
            Assert.True(collector.IsRunning)
            Assert.Equal(StandIn.Today, collector.RaceDate)
            ' Waits up to 20 s for the background work to fill today's list and fetch every
            ' detail, with nothing pending.
            Assert.True(Await StandIn.WaitUntil(Function() service.GetResults(StandIn.Today).Count > 0 AndAlso service.PendingDetails(StandIn.Today) = 0, 20))
            ' A refresh is requested just before stopping, so StopAsync must still finish and
            ' leave IsRunning False.
            collector.RequestRefresh()
            Await collector.StopAsync()
            Assert.False(collector.IsRunning)
        End Using
    End Function

    ''' <summary>
    ''' Hits are matched per bet type. Orderless types (trio "5=3=1") match the sorted payout
    ''' "1=3=5". Every payout of a type counts, so two Place payouts can both hit.
    ''' </summary>
    <Fact>
    Public Sub HitsCompareUnorderedTypesSortedAndCountEveryDeadHeat()
        Dim result As New RaceResult()
        result.Payouts.Add(New PayoutEntry With {.BetType = BetType.Trio, .Combination = "1=3=5", .PayoutYen = 1230})
        result.Payouts.Add(New PayoutEntry With {.BetType = BetType.Place, .Combination = "2", .PayoutYen = 150})
        result.Payouts.Add(New PayoutEntry With {.BetType = BetType.Place, .Combination = "4", .PayoutYen = 320})
        Dim trio As New LedgerEntry With {.BetType = BetType.Trio, .UnitYen = 200, .Combinations = {"5=3=1", "1=2=3"}.ToList()}
        ' Payouts are per 100 yen and scale with the unit: 1230 × 200 / 100 = 2460. "1=2=3" is not
        ' paid, so it is left out.
        Assert.Equal({("5=3=1", 2460)}, BetHits.Find(trio, result))
        Dim place As New LedgerEntry With {.BetType = BetType.Place, .UnitYen = 100, .Combinations = {"2", "4", "6"}.ToList()}
        ' At a unit of 100 each hit returns its payout unchanged. "6" has no Place payout and
        ' drops out.
        Assert.Equal({("2", 150), ("4", 320)}, BetHits.Find(place, result))
        Dim exacta As New LedgerEntry With {.BetType = BetType.Exacta, .UnitYen = 100, .Combinations = {"3-1"}.ToList()}
        ' The result has no Exacta payout at all, so nothing hits.
        Assert.Empty(BetHits.Find(exacta, result))
    End Sub

    <Fact>
    Public Async Function ResultsWindowShowsFiltersSummarisesAndSelectsTheRace() As Task
        Using w = Await MainWindow.OpenAsync()
            Ui.Run(Sub() w.Tool("レース結果").PerformClick())
            ' Part and Field read the window's private fields by name, so renaming those fields
            ' breaks the test.
            Dim form = w.Part(Of ResultsForm)("_resultsForm")
            Dim grid = Ui.Run(Function() Ui.Field(Of DataGridView)(form, "_grid"))
            ' Yesterday is picked while the fetch of an earlier day is still reading its races.
            Dim picker = Ui.Run(Function() Ui.Field(Of DateTimePicker)(form, "_datePicker"))
            ' Three days ago is chosen first so a fetch is running. The wait below holds until
            ' that day's list is in but its details are still pending.
            Ui.Run(Sub() picker.Value = StandIn.Today.AddDays(-3))
            Assert.True(Await StandIn.WaitUntil(Function() w.Part(Of ResultsService)("_results").PendingDetails(StandIn.Today.AddDays(-3)) > 0, 30))
            Ui.Run(Sub() picker.Value = StandIn.Today.AddDays(-1))
            ' The grid may still show the earlier day's 48 races until its next rebuild.
            Assert.True(Await Ui.WaitFor(Function() grid.Rows.Count = 48 AndAlso CType(grid.Rows(0).Tag, RaceResult).Race.RaceDate = StandIn.Today.AddDays(-1), 90), "yesterday's 48 results")
            ' The summary and status labels must follow the new day as well as the grid.
            Assert.Contains("表示 48 レース", Ui.Run(Function() Ui.Field(Of Label)(form, "_summary").Text))
            Assert.Contains("最終更新", Ui.Run(Function() Ui.Field(Of Label)(form, "_status").Text))

            Dim toggles = Ui.Run(Function() Ui.Find(Of CheckBox)(Ui.Field(Of FlowLayoutPanel)(form, "_venueStrip")))
            ' One checkbox per venue of the day. Unchecking one hides its 12 races, 48 − 12 = 36.
            Assert.Equal(4, toggles.Count)
            Ui.Run(Sub() toggles(0).Checked = False)
            Assert.True(Await Ui.WaitFor(Function() grid.Rows.Count = 36, 5))
            ' The "すべて表示" button turns every venue back on, giving 48 rows again.
            Ui.Run(Sub() Ui.Find(Of Button)(form).First(Function(b) b.Text = "すべて表示").PerformClick())
            Assert.True(Await Ui.WaitFor(Function() grid.Rows.Count = 48, 5))

            ' Double-clicking a row selects that race in the main window (on its day).
            Dim race = Ui.Run(Function() CType(grid.Rows(5).Tag, RaceResult).Race)
            ' Calls the grid's protected OnCellDoubleClick for column 0, row 5, as a real
            ' double-click would.
            Ui.Call(grid, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 5))
            ' The selection may have to load that race's day first, hence up to 30 s.
            Assert.True(Await Ui.WaitFor(Function() w.SelectedRace.HasValue AndAlso w.SelectedRace.Value = race, 30))
            Ui.Run(Sub() form.Close())
        End Using
    End Function

    <Fact>
    Public Async Function LivePanelSaysWhetherThisRacesBetsHit() As Task
        ' The race on top has just closed: its result is out at once here.
        StandIn.Site.RaceSite.ResultDelayMinutes = 0
        Using w = Await MainWindow.OpenAsync()
            Dim top = w.Part(Of LivePanel)("_liveTop")
            Assert.True(Await Ui.WaitFor(Function() top.Race.HasValue, 20))
            Dim race = Ui.Run(Function() top.Race.Value)
            Dim results = w.Part(Of ResultsService)("_results")
            ' Waits until the shown race's result is in with its details, so its Trifecta payout
            ' can be read.
            Assert.True(Await StandIn.WaitUntil(Function() results.GetResults(race.RaceDate).Any(Function(r) r.Race = race AndAlso r.IsDetailed), 30))
            Dim winner = results.GetResults(race.RaceDate).First(Function(r) r.Race = race).PayoutOf(BetType.Trifecta)
            Dim ledger = w.Part(Of PurchaseLedger)("_purchaseLedger")
            ' The second combination always differs from the winner ("4-5-6" when the winner is
            ' "6-5-4"), so exactly one of the two hits.
            Dim order As New BetOrder With {.Race = race, .BetType = BetType.Trifecta, .UnitYen = 100, .Combinations = {winner.Combination, If(winner.Combination = "6-5-4", "4-5-6", "6-5-4")}.ToList()}
            ' A Confirmed entry for this race in the ledger is what the panel compares with the
            ' result.
            ledger.Append(PurchaseLedger.FromOrder(order, False, LedgerStatus.Confirmed, DateTime.Now))
            Dim resultLabel = Ui.Field(Of Label)(top, "_resultLabel")
            Assert.True(Await Ui.WaitFor(Function() resultLabel.Text.StartsWith("的中！"), 10))
            ' At a unit of 100 the hit pays PayoutYen itself, shown with a thousands separator,
            ' e.g. 1230 as "1,230円".
            Assert.Contains($"{winner.Combination} 払戻 {winner.PayoutYen:#,0}円", Ui.Run(Function() resultLabel.Text))
        End Using
        ' The server is shared by all tests, so its result delay is put back to 5 minutes.
        StandIn.Site.RaceSite.ResultDelayMinutes = 5
    End Function

    ''' <summary>A results source that cannot be reached.</summary>
    Private NotInheritable Class FailingSource
        Implements IResultsSource
        ''' <summary>
        ''' Both methods throw as soon as they are called, so every fetch through this source fails.
        ''' </summary>
        Public Function GetPayoutListAsync(raceDate As Date, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of RaceResult)) Implements IResultsSource.GetPayoutListAsync
            Throw New Net.Http.HttpRequestException("unreachable")
        End Function
        Public Function GetRaceResultAsync(race As RaceKey, ct As Threading.CancellationToken) As Task(Of RaceResult) Implements IResultsSource.GetRaceResultAsync
            Throw New Net.Http.HttpRequestException("unreachable")
        End Function
    End Class

End Class
