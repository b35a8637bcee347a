''' <summary>
''' Reads market depth, traded volume and runner form for market 1001 on a tab of its own, and asks
''' the host to process Excel triggers. One test calls the depth and volume requests without
''' waiting: each returns Nothing at once, and the result comes later through the
''' getMarketDepthComplete and getAllTradedVolumeComplete events. The test then checks that what the
''' events carry matches what the waiting calls return. Lookups by a runner name the market lacks
''' are checked to give empty results instead of failing.
''' </summary>
Public Class DepthAndFormTests
    Inherits HostTest

    Public Sub New(ByVal fixture As HostFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub ReadsMarketDepthDroppingLevelsOfZeroOdds()
        Dim ba As ComClass = fixture.NewTab(1001)
        ' The raw string begins with the market id, a colon, then the first selection id and a
        ' tilde.
        Assert.StartsWith("1001:501~", ba.getMarketDepthString())
        Dim depth() As Object = ba.getMarketDepth()
        ' Depth lists all four selections, including the non-runner that getPrices leaves out by
        ' default.
        Assert.Equal({"Sea Breeze", "Lucky Penny", "Iron Duke", "Northern Light"}, depth.Select(Function(d) CType(d, MarketDepthSelection).selection))
        Dim breeze As MarketDepthSelection = depth(0)
        Assert.Equal(5230.75, breeze.totalAmountMatched)
        Assert.Equal(3.4, breeze.lastPriceMatched)
        ' The first selection is expected to have just two price levels, at 3.4 and 3.45.
        Assert.Equal({3.4, 3.45}, breeze.prices.Select(Function(p) CType(p, MarketDepth).odds))
        Assert.Equal(120.5, breeze.prices(0).backAmountAvailable)
        Assert.Equal(80.0, breeze.prices(1).layAmountAvailable)
    End Sub

    <Fact>
    Public Sub ReadsTradedVolume()
        Dim ba As ComClass = fixture.NewTab(1001)
        Dim volume() As Object = ba.getAllTradedVolume()
        Assert.Equal(4, volume.Length)
        Dim breeze() As Object = ba.getTradedVolume("Sea Breeze")
        Assert.Equal({3.4, 3.5}, breeze.Select(Function(v) CType(v, TradedVolume).odds))
        Assert.Equal(1150.25, breeze(1).totalMatchedAmount)
        ' An unknown runner name gives Nothing, not an empty array.
        Assert.Null(ba.getTradedVolume("Nobody"))
    End Sub

    <Fact>
    Public Sub DepthAndVolumeEventsCarryWhatTheWaitedCallsAnswer()
        Dim ba As ComClass = fixture.NewClient(1001)
        Dim depth As Object = Nothing
        Dim volume As Object = Nothing
        Dim codes As String = ""
        AddHandler ba.getMarketDepthComplete, Sub(d, code)
                                                  ' Each event adds its result code, so two successful
                                                  ' replies make "OKOK".
                                                  codes &= code
                                                  depth = d
                                              End Sub
        AddHandler ba.getAllTradedVolumeComplete, Sub(v, code)
                                                      codes &= code
                                                      volume = v
                                                  End Sub
        ' With waitForResult False, the call returns Nothing and the data comes only through the
        ' event.
        Assert.Null(ba.getMarketDepth(False))
        Assert.Null(ba.getAllTradedVolume(False))
        Assert.True(HostFixture.WaitFor(Function() depth IsNot Nothing AndAlso volume IsNot Nothing))
        Assert.Equal("OKOK", codes)
        Dim waitedDepth() As Object = ba.getMarketDepth()
        Assert.Equal(waitedDepth.Select(Function(d) CType(d, MarketDepthSelection).selection), CType(depth, Object()).Select(Function(d) CType(d, MarketDepthSelection).selection))
        ' The waited and evented results are compared down to the odds of one level, not only the
        ' order of the names.
        Assert.Equal(waitedDepth(2).prices(1).odds, depth(2).prices(1).odds)
        Dim waitedVolume() As Object = ba.getAllTradedVolume()
        Assert.Equal(waitedVolume.Select(Function(v) CType(v, TradedVolumeSelection).selection), CType(volume, Object()).Select(Function(v) CType(v, TradedVolumeSelection).selection))
    End Sub

    <Fact>
    Public Sub ReadsRunnerForm()
        Dim ba As ComClass = fixture.NewTab(1001)
        Assert.Equal("1-2311", ba.getHorseForm("Sea Breeze"))
        Assert.Equal(3, ba.getSaddleCloth("Iron Duke"))
        Assert.Equal(14, ba.getDaysSinceLastRun("Iron Duke"))
        Dim meta As selectionMetaData = ba.getMetaData("Sea Breeze")
        Assert.Equal("R Moore", meta.jockey)
        Assert.Equal("A Brown", meta.trainer)
        Assert.Equal("5-9-7", meta.ageWeight)
        Assert.Equal("88", meta.officialRating)
        Assert.Equal("1", meta.saddleCloth)

        ' For an unknown runner, form gives an empty string, saddle cloth and days since last run
        ' give 0, and metadata gives Nothing.
        Assert.Equal("", ba.getHorseForm("Nobody"))
        Assert.Equal(0, ba.getSaddleCloth("Nobody"))
        Assert.Equal(0, ba.getDaysSinceLastRun("Nobody"))
        Assert.Null(ba.getMetaData("Nobody"))
    End Sub

    <Fact>
    Public Sub HasTheHostProcessExcelTriggers()
        fixture.ba.processExcelTriggers("Trading.xlsm", "Triggers")
        ' The host writes one line to its standard output for the request, and the fixture's
        ' Output reader reads it.
        Assert.Equal("Excel triggers of workbook Trading.xlsm, worksheet Triggers", fixture.Output.ReadLine())
    End Sub

    <Fact>
    Public Sub HearsSoccerScores()
        Dim ba As ComClass = fixture.NewClient()
        Dim heard As String = Nothing
        AddHandler ba.soccerScoresUpdated, Sub(marketId, score, scorer, period, minute) heard = marketId & " " & score & " " & scorer & " " & period & " " & minute
        ' Opening market 2001 makes the host send one score update, which the handler joins as
        ' market, score, scorer, period and minute.
        ba.openMarket(2001, 1)
        Assert.True(HostFixture.WaitFor(Function() heard IsNot Nothing))
        Assert.Equal("2001 1-0 Saka 1 23", heard)
    End Sub
End Class
