Imports SyraFen.Core.Boatrace

Public Class ParserTests

    Private Shared ReadOnly Day As Date = #2026-12-15#

    ''' <summary>
    ''' Fixture pages are read from a Data folder next to the test assembly.
    ''' </summary>
    Private Shared Function Page(name As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", name))
    End Function

    <Fact>
    Public Sub VenueListKeepsTheDaysVenuesWithGradeAndPeriod()
        ' Single requires the page to yield exactly one venue. Grade, tags, time zone label,
        ' period and day text all come from that one entry.
        Dim v = BoatraceParsers.ParseVenueList(Page("venuelist.html"), Day).Single()
        Assert.Equal(4, v.Jcd)
        Assert.Equal("G1", v.Grade)
        Assert.Contains("オールレディース", v.Tags)
        Assert.Equal("ナイター", v.TimeZoneLabel)
        Assert.Equal("12/13-12/18", v.PeriodText)
        Assert.Equal("3日目", v.DayText)
    End Sub

    <Fact>
    Public Sub VenueRacesReadDeadlineStatusAndRacers()
        ' The page yields one race, race 3 at venue 4. Its deadline is 11:17 on the day and it is
        ' marked as Cancelled.
        Dim r = BoatraceParsers.ParseVenueRaces(Page("venueraces.html"), Day, 4).Single()
        Assert.Equal(New RaceKey(Day, 4, 3), r.Key)
        Assert.Equal(Day.AddHours(11).AddMinutes(17), r.Deadline)
        Assert.Equal(RaceSaleStatus.Cancelled, r.Status)
        Assert.Equal(6, r.Racers.Count)
        Assert.Equal(("4444", "山田 太郎", "A1"), (r.Racers(0).Toban, r.Racers(0).Name, r.Racers(0).RacerClass))
    End Sub

    <Fact>
    Public Sub OddsPageReadsBothSectionsRangesAndDeadlines()
        Dim race As New RaceKey(Day, 4, 1)
        ' The fourth argument is a time on the race day, here 14:00.
        Dim r = BoatraceParsers.ParseOddsPage(OddsPage.WinPlace, Page("odds_winplace.html"), race, Day.AddHours(14))
        Assert.Equal(OddsPageState.Live, r.State)
        Assert.Equal(New TimeSpan(14, 32, 0), r.SiteUpdatedAt)
        Assert.Equal(Day.AddHours(11).AddMinutes(17), r.Deadlines(2))
        Dim win = r.Snapshots(0)
        ' The win section keeps large odds such as 1234.0, and a boat with no odds is marked
        ' unavailable instead of being dropped.
        Assert.Equal(1234.0, win.Values("6").Low)
        Assert.False(win.Values("3").IsAvailable)
        Dim place = r.Snapshots(1)
        Assert.Equal(BetType.Place, place.BetType)
        ' Place odds are a range. Boat 4 reads from 2.0 to 3.1.
        Assert.Equal((2.0, 3.1), (place.Values("4").Low, place.Values("4").High))
    End Sub

    <Fact>
    Public Sub OddsPageWithOneSectionMissingKeepsTheOtherLive()
        ' Renaming the win heading makes only that section unreadable. It becomes NoData while the
        ' place section stays Live, and the page state follows the readable section.
        Dim html = Page("odds_winplace.html").Replace("単勝オッズ", "-")
        Dim r = BoatraceParsers.ParseOddsPage(OddsPage.WinPlace, html, New RaceKey(Day, 4, 1), Day)
        Assert.Equal(New List(Of OddsPageState) From {OddsPageState.NoData, OddsPageState.Live}, r.Snapshots.Select(Function(s) s.State).ToList())
        Assert.Equal(OddsPageState.Live, r.State)
    End Sub

    <Fact>
    Public Sub OddsPageWithTooFewCellsIsRefused()
        ' Removing one odds cell leaves too few cells. The parser throws BoatraceParseException
        ' instead of returning partial odds.
        Dim html = Page("odds_winplace.html").Replace("<td class=""oddsPoint"">1.5</td>", "")
        Assert.Throws(Of BoatraceParseException)(Function() BoatraceParsers.ParseOddsPage(OddsPage.WinPlace, html, New RaceKey(Day, 4, 1), Day))
    End Sub

    <Fact>
    Public Sub RaceCardReadsEachColumn()
        Dim e = BoatraceParsers.ParseRaceCard(Page("racecard.html")).Single()
        ' Each column of the single card entry is compared as a tuple: boat, number, class and
        ' name here, then branch, origin, age and weight, then flying count, start time, win
        ' rates, motor and boat.
        Assert.Equal((2, "4444", "A1", "山田 太郎"), (e.Boat, e.Toban, e.RacerClass, e.Name))
        Assert.Equal(("東京", "埼玉", 35, 52.0), (e.Branch, e.Origin, e.Age, e.WeightKg))
        Assert.Equal((1, 0.15, 6.5, 7.1, 23, 45), (e.FCount, e.AvgSt, e.NationalWinRate, e.LocalWinRate, e.MotorNo, e.BoatNo))
    End Sub

    <Fact>
    Public Sub PayoutListMergesCellsAndDropsUndecidedRaces()
        ' Merged cells are joined and undecided races are dropped. One race with one trifecta
        ' payout is left: 1-3-2, 2340 yen, 7th in popularity.
        Dim r = BoatraceParsers.ParsePayoutList(Page("payout.html"), Day).Single()
        Assert.Equal((4, 5), (r.Jcd, r.RaceNo))
        Dim p = r.Payouts.Single()
        Assert.Equal(("1-3-2", 2340, 7), (p.Combination, p.PayoutYen, p.Popularity))
    End Sub

    <Fact>
    Public Sub RaceResultReadsFinishersPayoutsAndTechnique()
        Dim r = BoatraceParsers.ParseRaceResult(Page("raceresult.html"), New RaceKey(Day, 4, 5))
        Assert.Equal({"1", "2"}, r.Finishers.Select(Function(f) f.Position))
        Assert.Equal(3, r.Finishers(1).Boat)
        Assert.Equal("1-3-2", r.PayoutOf(BetType.Trifecta).Combination)
        ' Both sides are sorted because the order of the place payouts is not fixed.
        Assert.Equal({250, 110}.OrderBy(Function(x) x), r.PayoutsOf(BetType.Place).Select(Function(p) p.PayoutYen).OrderBy(Function(x) x))
        Assert.Equal("逃げ", r.Technique)
        ' A page that has no result data gives Nothing instead of an exception.
        Assert.Null(BoatraceParsers.ParseRaceResult("<p>データはありません</p>", New RaceKey(Day, 4, 5)))
    End Sub

End Class
