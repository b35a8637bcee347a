''' <summary>
''' Places, lists, changes and cancels bets through ComClass and checks the betPlaced and
''' betsUpdated events. Events arrive on another thread, so handlers push into ConcurrentQueue and
''' HostFixture.WaitFor polls until the expected entry shows up or five seconds pass. Clients of
''' their own, made with NewClient, are used wherever events must be heard. The last test points a
''' client at a port where no host listens and checks the values each call gives when the call
''' fails.
''' </summary>
Public Class BetTests
    Inherits HostTest

    Public Sub New(ByVal fixture As HostFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub PlacesBetsAndHearsOfThem()
        Dim ba As ComClass = fixture.NewClient(2001)
        Dim placed As New Concurrent.ConcurrentQueue(Of String)
        Dim updated As New Concurrent.ConcurrentQueue(Of String)
        ' Join puts spaces between the six values, giving strings such as "ref 47999 1.5 10 OK
        ' mine".
        AddHandler ba.betPlaced, Sub(ref, selecId, avgPrice, size, code, token) placed.Enqueue(Join({ref, selecId, avgPrice, size, code, token}))
        AddHandler ba.betsUpdated, Sub(ByRef bets() As Object, count As Integer, tab As Integer, marketId As Integer, marketName As String) updated.Enqueue(count & " " & tab & " " & marketId & " " & marketName)

        Dim backRef As String = ba.placeBet(47999, "B", 1.45, 10, token:="mine")
        ' The back bet asked 1.45 but reports an average matched price of 1.5 and a matched size
        ' of 10.
        Assert.True(HostFixture.WaitFor(Function() placed.Contains(backRef & " 47999 1.5 10 OK mine")))
        ' The expected string is count, tab, market id and market name, here "1 <tab> 2001 Match
        ' Odds".
        Assert.True(HostFixture.WaitFor(Function() updated.Contains("1 " & ba.tabIndex & " 2001 Match Odds")))

        Dim refs() As String = ba.placeBets({48000, 58805, 999}, {"B", "L", "B"}, {9, 4.6, 2}, {5, 5, 5})
        ' The bad selection 999 gets a result code in its slot of the array instead of a
        ' reference, while the other two slots hold references.
        Assert.Equal("INVALID_SELECTION", refs(2))
        ' The back at 9 reports average price 0 and size 0, since nothing matched. With no token
        ' given, each string ends in a space.
        Assert.True(HostFixture.WaitFor(Function() placed.Contains(refs(0) & " 48000 0 0 OK ") AndAlso placed.Contains(refs(1) & " 58805 4.6 5 OK ")))
        ' Both field calls are expected to return three entries; layField's three entries are also
        ' all different.
        Assert.Equal(3, ba.backField(2, 1).Length)
        Assert.Equal(3, ba.layField(1000, 1).Distinct.Count)
    End Sub

    <Fact>
    Public Sub BetPlacedOnAnotherTabOnlyWithRaiseBetPlacedAllTabs()
        Dim other As ComClass = fixture.NewClient()
        Dim own As ComClass = fixture.NewClient(1001)
        Dim heardByOther As New Concurrent.ConcurrentQueue(Of String)
        Dim heardByOwn As New Concurrent.ConcurrentQueue(Of String)
        AddHandler other.betPlaced, Sub(ref, selecId, avgPrice, size, code, token) heardByOther.Enqueue(ref)
        AddHandler own.betPlaced, Sub(ref, selecId, avgPrice, size, code, token) heardByOwn.Enqueue(ref)

        ' The host calls its clients in the order they connected, so once own has heard of a bet
        ' other has already been told.
        Dim first As String = own.placeBet(501, "B", 3.4, 2)
        Assert.True(HostFixture.WaitFor(Function() heardByOwn.Contains(first)))
        ' Own's bet is on another tab, so other hears nothing while raiseBetPlacedAllTabs is
        ' False.
        Assert.Empty(heardByOther)
        other.raiseBetPlacedAllTabs = True
        Dim second As String = own.placeBet(501, "B", 3.4, 2)
        Assert.True(HostFixture.WaitFor(Function() heardByOther.Contains(second)))
    End Sub

    <Fact>
    Public Sub BetsUpdatedForAnEmptyListCarriesCountZero()
        Dim ba As ComClass = fixture.NewClient(1002)
        Dim counts As New Concurrent.ConcurrentQueue(Of Integer)
        AddHandler ba.betsUpdated, Sub(ByRef bets() As Object, count As Integer, tab As Integer, marketId As Integer, marketName As String) counts.Enqueue(count)
        ba.placeBet(601, "B", 3, 2)
        Assert.True(HostFixture.WaitFor(Function() counts.Contains(1)))
        ba.cancelAllBets()
        ' Once every bet is cancelled, betsUpdated still fires, with a count of 0.
        Assert.True(HostFixture.WaitFor(Function() counts.Contains(0)))
    End Sub

    <Fact>
    Public Sub ListsAndInspectsBets()
        Dim ba As ComClass = fixture.NewTab(1001)
        ' This lay at 9 for 4 matches at 8.4. The back at 9 for 3 stays unmatched.
        Dim matchedRef As String = ba.placeBet(504, "L", 9, 4)
        Dim unmatchedRef As String = ba.placeBet(504, "B", 9, 3)
        Dim bets() As Bet = ba.getBets().Cast(Of Bet).ToArray
        Dim matched As Bet = bets.Single(Function(b) b.ref = matchedRef)
        Assert.True(matched.matched)
        Assert.Equal(8.4, matched.odds)
        Assert.Equal(4.0, matched.stake)
        Assert.Equal("Northern Light", matched.selection)
        Assert.Equal(504, matched.selectionId)
        Assert.Equal(1001, matched.marketId)
        Assert.False(bets.Single(Function(b) b.ref = unmatchedRef).matched)

        Dim detail As BetDetail = ba.getBet(matchedRef)
        Assert.Equal(8.4, detail.avgPrice)
        Assert.Equal(4.0, detail.matchedSize)
        ' Only the matched bet has a matchedDate; the unmatched one keeps the default Date.
        Assert.NotEqual(Nothing, detail.matchedDate)
        detail = ba.getBet(unmatchedRef)
        Assert.Equal(Nothing, detail.matchedDate)
        Assert.Equal(3.0, detail.remainingSize)
        Assert.Equal("Northern Light", detail.selectionName)
        Assert.Equal("OK", detail.errorCode)
    End Sub

    <Fact>
    Public Sub ChangesAndCancelsBets()
        Dim ba As ComClass = fixture.NewTab(1001)
        Dim ref As String = ba.placeBet(503, "B", 7, 5)
        ' The arguments are old odds 7 and stake 5, then new odds 6 and stake 4. The whole old
        ' stake of 5 is cancelled, and a new bet of 4 takes a new reference.
        Dim result As UpdateBetResult = ba.updateBet(ref, 7, 5, 6, 4)
        Assert.Equal("OK", result.resultCode)
        Assert.Equal(5.0, result.stakeCancelled)
        Dim newRef As String = result.newRef
        Assert.Equal(4.0, ba.getBet(newRef).requestedSize)

        ' The old reference has been replaced, so a second update fails and newRef is empty.
        result = ba.updateBet(ref, 7, 5, 6, 4)
        Assert.Equal("BET_NOT_UPDATABLE", result.resultCode)
        Assert.Equal("", result.newRef)

        ' cancelBet returns the stake it cancelled, so cancelling the same bet again returns 0.
        Assert.Equal(4.0, ba.cancelBet(newRef))
        Assert.Equal(0.0, ba.cancelBet(newRef))
        ba.placeBet(503, "B", 7, 1)
        ba.placeBet(503, "B", 7, 1)
        Assert.Equal("OK: 2 bets cancelled", ba.cancelAllBets())
    End Sub

    <Fact>
    Public Sub BetCallsWithNoHostAnswerAsDocumented()
        Dim ba As New ComClass
        ' The fixture starts no host on port 8399, so every call fails.
        ba.setIPAddress("127.0.0.1", "8399")
        Assert.Equal("UNKNOWN ERROR", ba.updateBet("1", 2, 2, 3, 3).resultCode)
        Assert.Equal("", ba.placeBet(501, "B", 3.4, 2))
        ' placeBets gives Nothing for each bet, where placeBet gives an empty string.
        Assert.Equal({Nothing, Nothing}, ba.placeBets({501, 503}, {"B", "B"}, {3.4, 5}, {2, 2}))
    End Sub
End Class
