Imports SyraFen.Core.Purchase
Imports SyraFen.Teleboat

''' <summary>
''' xUnit builds a new instance for each test, so DisposeAsync closes the browser after every test,
''' however the test ended.
''' </summary>
Public Class TeleboatTests
    Implements IAsyncLifetime

    ''' <summary>
    ''' The browser is given a "captures" folder under the temp folder.
    ''' </summary>
    Private ReadOnly _browser As New TeleboatBrowser(IO.Path.Combine(IO.Path.GetTempPath(), "captures"))

    ''' <summary>Two bets on the last race of the first venue, which is still on sale.</summary>
    Private Shared Function Orders() As IReadOnlyList(Of BetOrder)
        ' The race is race 12 of the day's first venue. Totals: Trifecta 2 × 200 = 400 plus
        ' Quinella 1 × 100 = 100, so 500 yen.
        Dim jcd = StandIn.Site.RaceSite.Venues(StandIn.Today)(0)
        Dim race As New RaceKey(StandIn.Today, jcd, 12)
        Return {New BetOrder With {.Race = race, .BetType = BetType.Trifecta, .UnitYen = 200, .Combinations = {"1-2-3", "2-1-3"}.ToList()},
                New BetOrder With {.Race = race, .BetType = BetType.Quinella, .UnitYen = 100, .Combinations = {"1=4"}.ToList()}}
    End Function

    Public Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        Return Task.CompletedTask
    End Function

    Public Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        Return _browser.CloseAsync()
    End Function

    <Fact>
    Public Async Function ReadsBalanceAndEveryPageOfContracts() As Task
        ' The account has more contracts than one page holds, so every page must be read for the
        ' count and the yen sum to match. The browser is closed again afterwards.
        Dim snap = Await _browser.ReadAccountAsync(StandIn.DemoCredentials(), True)
        Assert.True(snap.LoggedIn)
        Assert.Equal(StandIn.Site.BettingSite.DemoAccount.Balance, snap.Balance)
        Dim contracts = StandIn.Site.BettingSite.DemoAccount.Contracts
        Assert.Equal(contracts.Count, snap.Contracts.Count)
        Assert.True(contracts.Count > StandIns.BettingSite.PageSize)
        Assert.Equal(contracts.Sum(Function(c) c.Bets.Sum(Function(b) b.Yen)), snap.Contracts.Sum(Function(c) c.TotalAmountYen))
        Assert.False(_browser.IsOpen)
    End Function

    <Fact>
    Public Async Function WrongPinIsNotLoggedIn() As Task
        ' With the PIN replaced, login fails, and the snapshot then carries no balance.
        Dim snap = Await _browser.ReadAccountAsync(StandIn.DemoCredentials(pin:="0000"), False)
        Assert.False(snap.LoggedIn)
        Assert.Null(snap.Balance)
    End Function

    <Fact>
    Public Async Function PrepareOnlyAndDryRunStopBeforeVoting() As Task
        Dim assistant As New TeleboatBetAssistant(_browser, Function() StandIn.DemoCredentials())
        Dim before = StandIn.Site.BettingSite.DemoAccount.Balance
        ' PrepareOnly stops on the filled confirmation form, which must still be visible.
        Dim prepared = Await assistant.PrepareAsync(Orders(), VoteMode.PrepareOnly, Threading.CancellationToken.None)
        Assert.Equal(LedgerStatus.Prepared, prepared.Status)
        Assert.Equal(500, prepared.TotalYen)
        Assert.True(Await _browser.VotePage.Locator("#betconfForm").IsVisibleAsync())
        ' DryRun goes as far as the confirmation form but leaves its password field unfilled.
        ' Neither mode changes the balance.
        Dim dry = Await assistant.PrepareAsync(Orders(), VoteMode.DryRun, Threading.CancellationToken.None)
        Assert.Equal(LedgerStatus.DryRun, dry.Status)
        Assert.Equal("", Await _browser.VotePage.Locator("#betconfForm input#pass").InputValueAsync())
        Assert.Equal(before, StandIn.Site.BettingSite.DemoAccount.Balance)
    End Function

    <Fact>
    Public Async Function SubmitVotesAndReadsTheResultBack() As Task
        Dim account = StandIn.Site.BettingSite.DemoAccount
        Dim before = account.Balance
        Dim result = Await New TeleboatBetAssistant(_browser, Function() StandIn.DemoCredentials()).PrepareAsync(Orders(), VoteMode.Submit, Threading.CancellationToken.None)
        Assert.Equal(LedgerStatus.Confirmed, result.Status)
        ' The receipt number read back equals the last contract's number on the server. The
        ' balance drops by the 500 yen of the orders.
        Assert.Equal(account.Contracts.Last().No, result.ReceiptNo)
        Assert.Equal(before - 500, account.Balance)
        ' Each bet went in under its own bet type.
        Assert.Equal(New List(Of BetType) From {BetType.Trifecta, BetType.Trifecta, BetType.Quinella}, account.Contracts.Last().Bets.Select(Function(b) b.BetType).ToList())
    End Function

    <Fact>
    Public Async Function CancelAfterTheFinalOkLeavesTheBrowserOpenForChecking() As Task
        Dim account = StandIn.Site.BettingSite.DemoAccount
        Dim before = account.Contracts.Count
        Using cts As New Threading.CancellationTokenSource()
            ' Cancels right after the log reports OK on the final confirmation popup, when the
            ' vote may already be sent.
            AddHandler _browser.LogMessage, Sub(s, e) If e.Message.StartsWith("確認のポップアップで「OK」") Then cts.Cancel()
            Dim result = Await New TeleboatBetAssistant(_browser, Function() StandIn.DemoCredentials()).PrepareAsync(Orders(), VoteMode.Submit, cts.Token)
            ' At that point the outcome cannot be known, so the status is Unknown. The browser
            ' stays logged in so the user can check.
            Assert.Equal(LedgerStatus.Unknown, result.Status)
        End Using
        Assert.True(_browser.IsLoggedIn)
        ' The vote does reach the server, and one contract appears within 10 s.
        Assert.True(Await StandIn.WaitUntil(Function() account.Contracts.Count = before + 1, 10))
    End Function

    <Fact>
    Public Async Function LogsInAgainAfterTheUserClosedTheBrowser() As Task
        Assert.True(Await _browser.LoginAsync(StandIn.DemoCredentials()))
        ' Closing the page's context does what a user closing the browser does. IsOpen must notice
        ' this by itself.
        Await _browser.VotePage.Context.CloseAsync()
        Assert.True(Await StandIn.WaitUntil(Function() Not _browser.IsOpen, 10))
        Assert.True(Await _browser.LoginAsync(StandIn.DemoCredentials()))
    End Function

    <Fact>
    Public Async Function WrongOrMissingVotePasswordNeverVotes() As Task
        Dim account = StandIn.Site.BettingSite.DemoAccount
        Dim before = account.Contracts.Count
        ' A wrong vote password ends as Failed with the site's message.
        Dim wrong = Await New TeleboatBetAssistant(_browser, Function() StandIn.DemoCredentials("0000")).PrepareAsync(Orders(), VoteMode.Submit, Threading.CancellationToken.None)
        Assert.Equal(LedgerStatus.Failed, wrong.Status)
        Assert.Contains("投票用パスワードが違います", wrong.Message)
        ' Without a saved vote password the order stops at Prepared. Neither call adds a contract.
        Dim missing = Await New TeleboatBetAssistant(_browser, Function() StandIn.DemoCredentials("")).PrepareAsync(Orders(), VoteMode.Submit, Threading.CancellationToken.None)
        Assert.Equal(LedgerStatus.Prepared, missing.Status)
        Assert.Contains("投票用パスワードが保存されていない", missing.Message)
        Assert.Equal(before, account.Contracts.Count)
    End Function

End Class
