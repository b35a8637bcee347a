''' <summary>
''' Checks the account-level calls of ComClass against the test host. One test connects on the
''' configured port, then moves to a second host on another port through setIPAddress. Another
''' writes a diagnostic line and reads it back from the trace listener's file. The last two read
''' version, currency and balance, and walk the tree from sports to meetings to markets.
''' </summary>
Public Class AccountTests
    Inherits HostTest

    Public Sub New(ByVal fixture As HostFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub ConnectsOnTheConfiguredPortAndSwitchesPort()
        Dim ba As New ComClass
        Assert.Equal("sample.user", ba.getUserName())
        ' The second host serves other.txt on port 8312 and is killed in Finally, so it does not
        ' outlive the test when an assertion fails.
        Dim other As Process = HostFixture.StartHost(IO.Path.Combine(HostFixture.Dir, "other.txt"), "8312")
        Try
            ba.setIPAddress("127.0.0.1", "8312")
            Assert.Equal("other.user", ba.getUserName())
        Finally
            other.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub LogDiagnosticWritesTheDailyFile()
        ' The GUID makes the message unique, so Contains cannot match a line left by an earlier
        ' run.
        Dim msg As String = "log check " & Guid.NewGuid.ToString
        ComClass.logDiagnostic(msg)
        Dim log As Logging.FileLogTraceListener = Trace.Listeners.OfType(Of Logging.FileLogTraceListener).First()
        ' FileShare.ReadWrite lets the file be read while the listener still holds it open for
        ' writing.
        Using reader As New IO.StreamReader(New IO.FileStream(log.FullLogFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
            Dim text As String = reader.ReadToEnd()
            Assert.Contains(msg, text)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheAccount()
        Dim ba As ComClass = fixture.ba
        Assert.Equal("1.4.2", ba.baVersion)
        Assert.Equal("GBP", ba.userCurrency)
        Dim bal As Balance = ba.getBalance(2)
        Assert.Equal(250.0, bal.availBalance)
        Assert.Equal(250.0, bal.balance)
        Assert.Equal(0.0, bal.exposure)
    End Sub

    <Fact>
    Public Sub WalksTheMarketTree()
        Dim ba As ComClass = fixture.ba
        Assert.Equal({"Horse Racing", "Soccer"}, ba.getSports().Select(Function(s) CType(s, BfSport).sport))
        ' The first child of this event is a meeting, not a market, so its eventId is fed back to
        ' getEvents to go one level down.
        Dim meeting As BfEvent = ba.getEvents(70)(0)
        Assert.Equal("Ascot 18th Jun", meeting.eventName)
        Assert.False(meeting.isMarket)
        Dim race As BfEvent = ba.getEvents(meeting.eventId)(0)
        Assert.True(race.isMarket)
        Assert.Equal(1001, race.eventId)
        Assert.Equal(New Date(2035, 6, 18, 13, 30, 0), race.startTime)
        ' bspMarket is compared as the string "True", not as a Boolean.
        Assert.Equal("True", race.bspMarket)
        Assert.True(ba.refreshMarkets())
    End Sub
End Class
