Imports SyraFen.Core.Infrastructure
Imports SyraFen.Core.Purchase

Public Class PurchaseRulesTests

    Private Shared ReadOnly Race As New RaceKey(#2026-12-15#, 4, 6)
    Private Shared ReadOnly Now As Date = #2026-12-15 14:00:00#

    Private Shared Function OpenRace() As RaceInfo
        Return New RaceInfo With {.Key = Race, .Deadline = Now.AddMinutes(5), .Status = RaceSaleStatus.OnSale}
    End Function

    <Fact>
    Public Sub EachBetMethodExpandsInPageOrder()
        ' Three inputs give two combinations. 3=1=2 is sorted into 1=2=3, and 1-2-3 adds nothing
        ' beyond it.
        Dim normal As New BetSelection With {.BetType = BetType.Trio, .Combinations = {"3=1=2", "1-2-3", "1=2=4"}.ToList()}
        Assert.Equal({"1=2=3", "1=2=4"}, normal.Expand())
        ' A box of 3 boats for an exacta gives every ordered pair, 3 × 2 = 6.
        Dim box As New BetSelection With {.BetType = BetType.Exacta, .Method = BetMethod.Box, .BoxBoats = {1, 2, 3}.ToList()}
        Assert.Equal(6, box.Expand().Count)
        ' One first boat, 2 second boats and 3 third boats give 6 orders. 1-2-2 and 1-3-3 repeat a
        ' boat and are dropped, which leaves 4.
        Dim formation As New BetSelection With {.BetType = BetType.Trifecta, .Method = BetMethod.Formation,
            .First = {1}.ToList(), .Second = {2, 3}.ToList(), .Third = {2, 3, 4}.ToList()}
        Assert.Equal({"1-2-3", "1-3-2", "1-2-4", "1-3-4"}.OrderBy(Function(c) c), formation.Expand().OrderBy(Function(c) c))
        ' Boat 1 fixed first against 2 and 3 gives 1-2 and 1-3, and Multi adds the reversed
        ' orders, 2-1 and 3-1.
        Dim wheel As New BetSelection With {.BetType = BetType.Exacta, .Method = BetMethod.Wheel,
            .AxisBoats = {1}.ToList(), .AxisPositions = {1}.ToList(), .Opponents = {2, 3}.ToList(), .Multi = True}
        Assert.Equal({"1-2", "1-3", "2-1", "3-1"}.OrderBy(Function(c) c), wheel.Expand().OrderBy(Function(c) c))
    End Sub

    <Fact>
    Public Sub PerLineAmountsSplitIntoOrdersByUnit()
        ' Line "1" has no amount of its own, so it takes the default of 100. Line "2" carries 500,
        ' so the lines split into two orders totalling 600.
        Dim s As New BetSelection With {.BetType = BetType.Win, .Combinations = {"1", "2"}.ToList()}
        s.Amounts("2") = 500
        Dim orders = s.ToOrders(Race, 100, "test")
        Assert.Equal({100, 500}, orders.Select(Function(o) o.UnitYen))
        Assert.Equal(600, orders.Sum(Function(o) o.TotalYen))
    End Sub

    <Fact>
    Public Sub GuardPassesAGoodBatchAndListsEveryFault()
        ' The limits are 1000 yen per race and 2 points per order. A ManualClock fixed at Now
        ' keeps the deadline checks repeatable.
        Dim guard As New PurchaseGuard(New PurchaseSettings With {.MaxPerRaceYen = 1000, .MaxPointsPerOrder = 2}, New ManualClock(Now))
        Dim ok As New BetOrder With {.Race = Race, .BetType = BetType.Win, .UnitYen = 200, .Combinations = {"1"}.ToList()}
        Assert.True(guard.Check(ok, OpenRace()).Allowed)

        ' Three points at 450 each make 1350, over the 1000 limit and far over the balance of 100.
        ' There are also 3 points against a cap of 2, a boat 7, a closed race and a deadline 10
        ' seconds away. Every fault is listed, not just the first.
        Dim bad As New BetOrder With {.Race = Race, .BetType = BetType.Win, .UnitYen = 450, .Combinations = {"1", "2", "7"}.ToList()}
        Dim closing = OpenRace()
        closing.Deadline = Now.AddSeconds(10)
        closing.Status = RaceSaleStatus.Closed
        Dim r = guard.CheckBatch({bad}, closing, balanceYen:=100)
        Assert.False(r.Allowed)
        Assert.Equal(7, r.Reasons.Count)  ' unit, format, points, closed, deadline, limit, balance
    End Sub

    <Fact>
    Public Sub LedgerEntriesAreWrittenAndReadBack()
        ' A unique temp folder keeps each run's ledger apart.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "ledger-" & Guid.NewGuid().ToString("N"))
        Dim ledger As New PurchaseLedger(dir)
        Dim order As New BetOrder With {.Race = Race, .BetType = BetType.Trifecta, .UnitYen = 100, .Combinations = {"1-2-3"}.ToList()}
        ' The same order is appended twice, Prepared and then Confirmed. Reading back yields a
        ' single entry with the Confirmed status.
        ledger.Append(PurchaseLedger.FromOrder(order, False, LedgerStatus.Prepared, Now))
        Dim entry = PurchaseLedger.FromOrder(order, False, LedgerStatus.Confirmed, Now.AddMinutes(1))
        ledger.Append(entry)
        ' A new PurchaseLedger over the same folder reads from the file, not from the first
        ' instance.
        Dim read = New PurchaseLedger(dir).Entries(Race.RaceDate).Single()
        Assert.Equal((order.OrderId, LedgerStatus.Confirmed, BetType.Trifecta, 100), (read.OrderId, read.Status, read.BetType, read.TotalYen))
        ' The status is written to the file as its quoted name.
        Assert.Contains("""Confirmed""", IO.File.ReadAllText(ledger.FilePath(Race.RaceDate)))
    End Sub

End Class
