''' <summary>
''' Adds and deletes tabs, keeps a market and settings per tab, and runs a tab's quick-pick list.
''' ComClass acts on whichever tab its tabIndex names, so each test sets tabIndex before the calls
''' meant for that tab.
''' </summary>
Public Class TabTests
    Inherits HostTest

    Public Sub New(ByVal fixture As HostFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub EachTabKeepsItsOwnMarket()
        Dim ba As ComClass = fixture.ba
        Dim count As Integer = ba.tabPageCount
        Dim race As Integer = ba.addTabPage()
        Dim match As Integer = ba.addTabPage()
        ' Tabs are numbered from 0, so a new tab's index equals the tab count before it was added.
        Assert.Equal(count, race)
        Assert.Equal(count + 2, ba.tabPageCount)
        ba.tabIndex = race
        ba.openMarket(1001, 1)
        ba.tabIndex = match
        ba.openMarket(2001, 1)
        Assert.Equal(2001, ba.marketId)
        ba.tabIndex = race
        Assert.Equal(1001, ba.marketId)
        ' deleteTabPage returns the tab count left after the delete.
        Assert.Equal(count + 1, ba.deleteTabPage(match))
        Assert.Equal(count + 1, ba.tabPageCount)
    End Sub

    <Fact>
    Public Sub ChangesATabsSettings()
        Dim ba As ComClass = fixture.NewTab()
        ba.refreshRate = 2.5
        ba.keepBetType = 2
        Assert.Equal(2.5, ba.refreshRate)
        Assert.Equal(2, ba.keepBetType)
        ba.tabIndex = 0
        ' Tab 0 keeps a refresh rate of 1.0 and a keepBetType of 0, which shows the settings are
        ' held per tab.
        Assert.Equal(1.0, ba.refreshRate)
        Assert.Equal(0, ba.keepBetType)
    End Sub

    <Fact>
    Public Sub RunsTheQuickPickList()
        Dim ba As ComClass = fixture.NewTab()
        Assert.Equal("OK", ba.loadQuickPickList(1))
        Assert.Equal("OK", ba.openFirstQuickPickMarket())
        Assert.Equal(1001, ba.marketId)
        Assert.Equal("OK", ba.openNextQuickPickMarket())
        Assert.Equal(1002, ba.marketId)
        ' The list holds just 1001 and 1002, so moving past the last market does not return "OK".
        Assert.NotEqual("OK", ba.openNextQuickPickMarket())
        Assert.Equal("OK", ba.openPreviousQuickPickMarket())
        Assert.Equal(1001, ba.marketId)
        Assert.Equal("OK", ba.openLastQuickPickMarket())
        Assert.Equal(1002, ba.marketId)
        Assert.Equal("OK", ba.setQuickPickAutoSelect(True, 5))

        Assert.True(ba.clearQuickPick(ba.tabIndex))
        Assert.NotEqual("OK", ba.openFirstQuickPickMarket())
        ' Market 999 cannot be added to the list, but 2001 can, and it then becomes the first
        ' entry.
        Assert.False(ba.addMarketToQuickPick("999", ba.tabIndex))
        Assert.True(ba.addMarketToQuickPick("2001", ba.tabIndex))
        Assert.Equal("OK", ba.openFirstQuickPickMarket())
        Assert.Equal(2001, ba.marketId)
    End Sub
End Class
