Imports SyraFen.Core.Boatrace
Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Monitoring
Imports SyraFen.Core.Racers

Public Class RaceSiteTests

    Private Shared Function NewClient() As BoatraceClient
        Dim unused = StandIn.Site
        ' MinInterval is zero so the client does not space its requests out during tests.
        Return New BoatraceClient(New ServerClock()) With {.MinInterval = TimeSpan.Zero}
    End Function

    <Fact>
    Public Async Function MonitorFindsTheDaysRacesAndItsHistoryGrows() As Task
        StandIn.Site.RaceSite.TickSeconds = 1
        ' Focus polling every second and no request gap let the history grow within the waits.
        Using client = NewClient(), monitor As New OddsMonitor(client, client.Clock, New MonitorSettings With {.FocusIntervalSeconds = 1, .MinRequestIntervalMs = 0})
            monitor.Start(StandIn.Today)
            Assert.True(Await StandIn.WaitUntil(Function() monitor.GetRaces().Count = 48, 20))
            Assert.Equal(4, monitor.GetVenues().Count)
            ' The focus race is the earliest one closing more than 2 minutes after the client
            ' clock, so it stays open while its odds are watched.
            Dim focus = monitor.GetRaces().OrderBy(Function(r) r.Deadline).First(Function(r) r.Deadline > client.Clock.Now.AddMinutes(2)).Key
            monitor.FocusRace = focus
            ' History keeps only changed points, so 2 or more entries mean the odds moved at least
            ' once.
            Assert.True(Await StandIn.WaitUntil(Function() monitor.History.Series(focus, BetType.Trifecta).Count >= 2, 30), "the focus race's odds never moved")
            Assert.NotNull(monitor.History.Latest(focus, BetType.Place))
            ' Races closing within the watch window are followed in the background.
            Dim soon = monitor.GetRaces().OrderBy(Function(r) r.Deadline).First(Function(r) r.Deadline > client.Clock.Now AndAlso r.Key <> focus).Key
            Assert.True(Await StandIn.WaitUntil(Function() monitor.History.Latest(soon, BetType.Trifecta) IsNot Nothing, 30))
            ' A deadline change is logged outside the monitor's lock: a handler may wait on a thread that reads the races.
            Dim readWhileLogging As Boolean? = Nothing
            ' The handler reads the races on another thread and waits up to 5 seconds. Wait
            ' returns False on a timeout, so False here would mean the read was blocked while the
            ' message was being logged.
            AddHandler monitor.LogMessage, Sub(s, e) If e.Message.StartsWith("締切変更") Then readWhileLogging = Task.Run(Function() monitor.GetRaces()).Wait(5000)
            ' Shifting Anchor by a minute has to produce a deadline change. The Finally block
            ' shifts it back for the later tests.
            StandIn.Site.RaceSite.Anchor += TimeSpan.FromMinutes(1)
            Try
                Assert.True(Await StandIn.WaitUntil(Function() readWhileLogging.HasValue, 20), "no deadline change was seen")
                Assert.True(readWhileLogging)
            Finally
                StandIn.Site.RaceSite.Anchor -= TimeSpan.FromMinutes(1)
            End Try
            Await monitor.StopAsync()
        End Using
    End Function

    <Fact>
    Public Async Function RestartOnAnotherDayIsNotLoadedBeforeThatDaysListIs() As Task
        Using client = NewClient(), monitor As New OddsMonitor(client, client.Clock, New MonitorSettings With {.MinRequestIntervalMs = 0})
            monitor.Start(StandIn.Today)
            Assert.True(Await StandIn.WaitUntil(Function() monitor.IsInitialLoadComplete, 20))
            Await monitor.StopAsync()
            ' The new day's first, partial schedule (its venue list) is not its initial load.
            Dim firstSeen As Boolean? = Nothing
            ' Only the first ScheduleUpdated after the restart is recorded. That update carries
            ' only the new day's venue list and must not count as the initial load.
            AddHandler monitor.ScheduleUpdated, Sub() If firstSeen Is Nothing Then firstSeen = monitor.IsInitialLoadComplete
            monitor.Start(StandIn.Today.AddDays(1))
            ' Completion is expected only together with all 48 races of the next day.
            Assert.True(Await StandIn.WaitUntil(Function() monitor.IsInitialLoadComplete AndAlso monitor.GetRaces().Count = 48, 20))
            Assert.False(firstSeen)
            Await monitor.StopAsync()
        End Using
    End Function

    <Fact>
    Public Async Function ClosedRacesHaveFinalOddsResultsAndTheSitesClock() As Task
        Using client = NewClient()
            Dim venues = Await client.GetVenuesAsync(StandIn.Today, Threading.CancellationToken.None)
            Dim races = Await client.GetVenueRacesAsync(StandIn.Today, venues(0).Jcd, Threading.CancellationToken.None)
            ' A closed race from the first venue gives a Final odds page with 12 deadlines, one
            ' for each race of that venue.
            Dim closed = races.First(Function(r) r.Status = RaceSaleStatus.Closed)
            Dim odds = Await client.GetOddsAsync(closed.Key, OddsPage.Trifecta, Threading.CancellationToken.None)
            Assert.Equal(OddsPageState.Final, odds.State)
            Assert.Equal(12, odds.Deadlines.Count)

            Dim payouts = Await client.GetPayoutListAsync(StandIn.Today, Threading.CancellationToken.None)
            Assert.Contains(payouts, Function(p) p.Race = closed.Key)
            Dim result = Await client.GetRaceResultAsync(closed.Key, Threading.CancellationToken.None)
            Assert.Equal(6, result.Finishers.Count)
            ' The payout list and the race result have to agree on the trifecta combination, and
            ' place pays 2 combinations.
            Assert.Equal(payouts.First(Function(p) p.Race = closed.Key).Payouts(0).Combination, result.PayoutOf(BetType.Trifecta).Combination)
            Assert.Equal(2, result.PayoutsOf(BetType.Place).Count)

            Assert.True(client.Clock.IsSynced)
            ' Once synced, the client clock must be within 2 seconds of UTC+9.
            Assert.InRange((client.Clock.Now - DateTime.UtcNow.AddHours(9)).TotalSeconds, -2, 2)
        End Using
    End Function

    <Fact>
    Public Async Function RacerInfoLoadsTheCardAndPhotos() As Task
        Using client = NewClient()
            Dim venues = Await client.GetVenuesAsync(StandIn.Today, Threading.CancellationToken.None)
            Dim race As New RaceKey(StandIn.Today, venues(1).Jcd, 3)
            ' Photos are stored in a unique temp folder for each run.
            Dim info As New RacerInfoService(client, IO.Path.Combine(IO.Path.GetTempPath(), "photos-" & Guid.NewGuid().ToString("N")))
            ' An empty racer list loads only the card. The second request passes the racer numbers
            ' so the photos are fetched.
            info.Request(race, {})
            Assert.True(Await StandIn.WaitUntil(Function() info.GetRaceCard(race) IsNot Nothing, 10))
            Dim card = info.GetRaceCard(race)
            Assert.Equal({1, 2, 3, 4, 5, 6}, card.Select(Function(r) r.Boat))
            ' Every entry must carry details, a racer number and a national win rate.
            Assert.True(card.All(Function(r) r.HasDetails AndAlso r.Toban <> "" AndAlso Not Double.IsNaN(r.NationalWinRate)))
            info.Request(race, card.Select(Function(r) r.Toban))
            Assert.True(Await StandIn.WaitUntil(Function() card.All(Function(r) info.GetPhoto(r.Toban) IsNot Nothing), 10))
            ' The stored photo bytes must decode as an image with a width.
            Using img = Drawing.Image.FromStream(New IO.MemoryStream(info.GetPhoto(card(0).Toban)))
                Assert.True(img.Width > 0)
            End Using
        End Using
    End Function

End Class
