''' <summary>
''' Opens markets in their own tabs and checks the price rows getPrices returns: its name, start
''' time and commission, the leaving out of non-runners unless includeNonRunners is set, and the
''' status flags. It also checks that a tab with no market gives one Nothing, and that pricesUpdated
''' reaches only the client whose tab has a market open.
''' </summary>
Public Class MarketTests
    Inherits HostTest

    Public Sub New(ByVal fixture As HostFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub OpensAMarketInItsTab()
        Dim ba As ComClass = fixture.NewTab()
        Assert.Equal("OK", ba.openMarket(1001, 1))
        Assert.Equal(1001, ba.marketId)
        Assert.Equal("13:30 2m Hcap", ba.marketName)
        Assert.Equal(New Date(2035, 6, 18, 13, 30, 0), ba.startTime)
        Assert.Equal(0.05D, ba.commissionRate)
    End Sub

    <Fact>
    Public Sub GetPricesDropsNonRunnersUnlessIncluded()
        Dim ba As ComClass = fixture.NewTab(1001)
        Dim prices() As Object = ba.getPrices()
        ' By default the non-runner is left out, so Iron Duke moves up to index 1.
        Assert.Equal({"Sea Breeze", "Iron Duke", "Northern Light"}, prices.Select(Function(p) CType(p, Price).selection))
        Dim duke As Price = prices(1)
        Assert.Equal(4.9, duke.backOdds2)
        Assert.Equal(5.2, duke.layOdds1)
        Assert.Equal(503, duke.selectionId)
        ' marketId comes as a string, while selectionId is an integer.
        Assert.Equal("1001", duke.marketId)
        Assert.False(duke.nonRunner)

        ' With non-runners included there are four rows, and the withdrawn runner sits at index 1
        ' with its reduction factor and withdrawal time.
        ba.includeNonRunners = True
        prices = ba.getPrices()
        Assert.Equal(4, prices.Length)
        Dim penny As Price = prices(1)
        Assert.Equal("Lucky Penny", penny.selection)
        Assert.True(penny.nonRunner)
        Assert.Equal(12.5, penny.reductionFactor)
        Assert.Equal("2035-06-17 09:15:00", penny.timeOfWithdrawal)
    End Sub

    <Fact>
    Public Sub OnlyFalseClearsInPlaySuspendedAndClosed()
        Dim race As Price = fixture.NewTab(1001).getPrices()(0)
        Assert.False(race.inPlay)
        Assert.False(race.suspended)
        Assert.False(race.closed)
        Dim match As Price = fixture.NewTab(2001).getPrices()(0)
        Assert.True(match.inPlay)
        Assert.True(match.suspended)
    End Sub

    <Fact>
    Public Sub AnEmptyReplyGivesOneNothing()
        Dim prices() As Object = fixture.NewTab().getPrices()
        ' Even with nothing to show, the array holds exactly one element, and that element is
        ' Nothing.
        Assert.Null(Assert.Single(prices))
    End Sub

    <Fact>
    Public Sub PricesUpdatedOnlyForItsOwnTab()
        Dim open As ComClass = fixture.NewClient(1001)
        Dim idle As ComClass = fixture.NewClient()
        Dim openCount, idleCount As Integer
        AddHandler open.pricesUpdated, Sub() Threading.Interlocked.Increment(openCount)
        AddHandler idle.pricesUpdated, Sub() Threading.Interlocked.Increment(idleCount)
        ' The open tab must see at least two updates, while the client with no market open sees
        ' none.
        Assert.True(HostFixture.WaitFor(Function() openCount >= 2))
        Assert.Equal(0, idleCount)
    End Sub
End Class
