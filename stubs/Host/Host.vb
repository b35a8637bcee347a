' Stand-in for the desktop trading application, which this machine lacks. It serves the remote
' interface that ComClass drives at ipc://BAIPCChannel_<port>/BettingAssistant, answering from a
' plain-text data file (sample.txt beside it by default), its tabs and the bets placed on it.
' Start: mono Host.exe [data file] [port]
Module Program
    Sub Main(ByVal args() As String)
        Dim dataFile As String = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.txt"))
        Dim port As String = If(args.Length > 1, args(1), "8000")
        Dim provider As New BinaryServerFormatterSinkProvider
        provider.TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Full
        Dim props As IDictionary = New Hashtable
        props("portName") = "BAIPCChannel_" & port
        ChannelServices.RegisterChannel(New IpcChannel(props, Nothing, provider), False)
        Dim host As New RemoteHost(dataFile)
        RemotingServices.Marshal(host, "BettingAssistant")
        Console.WriteLine("Serving " & dataFile & " at ipc://BAIPCChannel_" & port & "/BettingAssistant")
        host.Run()
    End Sub
End Module

''' <summary>
''' A sport (kind "S"), an event ("E") or a market ("M") of the data file.
''' </summary>
Friend Class Node
    Public kind As String
    Public id As Long
    Public parentId As Long
    Public name As String
    Public start As Date
    Public exchangeId As Integer
    Public turnInPlay As String
    Public bsp As String
    Public commission As Decimal
    Public winners As Integer
    Public delay As Integer
    Public quickPickType As Byte
    Public status As String
    Public score() As String
    Public runners As New List(Of Runner)
End Class

Friend Class Runner
    Public id As Integer
    Public name As String
    ''' <summary>
    ''' odds1, money1, odds2, money2, odds3, money3: level 1 is the best price.
    ''' </summary>
    Public back() As String
    Public lay() As String
    Public lastMatched As String
    Public totalMatched As String
    Public reductionFactor As String
    Public nonRunner As Boolean
    Public withdrawal As String
    Public form As String
    Public saddleCloth As String
    Public daysSinceLastRun As String
    Public meta As New List(Of String)
    Public depth As New List(Of String)
    Public volume As New List(Of String)
End Class

Friend Class Tab
    Public market As Node
    Public refreshRate As Double = 1
    Public keepBetType As Integer
    Public nextUpdate As Date
    Public quickPick As New List(Of Node)
    Public quickPickPos As Integer = -1
    Public waitUntilAfterOff As Boolean
    Public timeBeforeOff As Integer
End Class

Friend Class PlacedBet
    Public ref As Long
    Public tab As Tab
    Public market As Node
    Public runner As Runner
    Public selectionId As Integer
    Public betType As String
    Public price As Double
    Public stake As Double
    Public token As String
    Public placedAt As Date
    Public matched As Boolean
    Public avgPrice As Double
    Public matchedAt As Date
    Public cancelled As Boolean
    Public result As String

    Public ReadOnly Property isLay() As Boolean
        Get
            Return UCase(Left(betType, 1)) = "L"
        End Get
    End Property

    ''' <summary>
    ''' What the bet can lose: the stake of a back bet, the stake times (odds - 1) of a lay.
    ''' </summary>
    Public ReadOnly Property liability() As Double
        Get
            Return If(isLay, stake * (If(matched, avgPrice, price) - 1), stake)
        End Get
    End Property

    ''' <summary>
    ''' F fully matched, U unmatched, C cancelled.
    ''' </summary>
    Public ReadOnly Property status() As String
        Get
            Return If(matched, "F", If(cancelled, "C", "U"))
        End Get
    End Property
End Class

Public Class RemoteHost
    Inherits MarshalByRefObject
    Implements IRemote

    Private ReadOnly gate As New Object
    Private ReadOnly dataFile As String
    Private userName, currency, version As String
    Private balances As Dictionary(Of Integer, Double)
    Private nodes As List(Of Node)
    Private ReadOnly tabs As New List(Of Tab) From {New Tab}
    Private ReadOnly placed As New List(Of PlacedBet)
    Private lastRef As Long = 90000
    Private pricesUpdated, betPlaced, betsUpdated, depthComplete, volumeComplete, scoresUpdated As [Delegate]

    Public Sub New(ByVal dataFile As String)
        Me.dataFile = dataFile
        Load()
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Shared Function Num(ByVal s As String) As Double
        Return If(s = "", 0, Double.Parse(s, CultureInfo.InvariantCulture))
    End Function

    Private Shared Function Txt(ByVal d As Double) As String
        Return d.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function DateText(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads the data file: a runner belongs to the market above it, and form, meta, depth and
    ''' volume lines to the runner above them.
    ''' </summary>
    Private Sub Load()
        Dim newNodes As New List(Of Node)
        Dim newBalances As New Dictionary(Of Integer, Double)
        Dim node As Node = Nothing
        Dim runner As Runner = Nothing
        For Each line As String In IO.File.ReadAllLines(dataFile)
            Dim f() As String = line.Split("|"c)
            Select Case f(0)
                Case "account"
                    userName = f(1) : currency = f(2) : version = f(3)
                Case "balance"
                    newBalances(CInt(f(1))) = Num(f(2))
                Case "sport"
                    newNodes.Add(New Node With {.kind = "S", .id = CLng(f(1)), .name = f(2)})
                Case "event", "market"
                    node = New Node With {.kind = UCase(Left(f(0), 1)), .id = CLng(f(1)), .parentId = CLng(f(2)), .name = f(3),
                        .start = Date.Parse(f(4), CultureInfo.InvariantCulture), .exchangeId = CInt(f(5))}
                    If node.kind = "M" Then
                        node.turnInPlay = f(6) : node.bsp = f(7) : node.commission = Decimal.Parse(f(8), CultureInfo.InvariantCulture)
                        node.winners = CInt(f(9)) : node.delay = CInt(f(10)) : node.quickPickType = CByte(f(11)) : node.status = f(12)
                    End If
                    newNodes.Add(node)
                Case "score"
                    node.score = New String() {f(1), f(2), f(3), f(4)}
                Case "runner"
                    runner = New Runner With {.id = CInt(f(1)), .name = f(2), .back = f(3).Split("~"c), .lay = f(4).Split("~"c),
                        .lastMatched = f(5), .totalMatched = f(6), .reductionFactor = f(7), .nonRunner = (f(8) = "1"), .withdrawal = f(9)}
                    node.runners.Add(runner)
                Case "form"
                    runner.form = f(1) : runner.saddleCloth = f(2) : runner.daysSinceLastRun = f(3)
                Case "meta"
                    runner.meta.Add(f(1))
                Case "depth"
                    runner.depth.Add(f(1))
                Case "volume"
                    runner.volume.Add(f(1))
            End Select
        Next
        SyncLock gate
            nodes = newNodes
            balances = newBalances
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends the callback to every client that set one; a client that cannot be reached is dropped.
    ''' </summary>
    Private Sub Fire(ByRef target As [Delegate], ByVal ParamArray args() As Object)
        Dim clients() As [Delegate]
        SyncLock gate
            If target Is Nothing Then Return
            clients = target.GetInvocationList()
        End SyncLock
        For Each client As [Delegate] In clients
            Try
                client.DynamicInvoke(args)
            Catch ex As Exception
                SyncLock gate
                    target = [Delegate].Remove(target, client)
                End SyncLock
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sends callbacks after the call that caused them has answered.
    ''' </summary>
    Private Sub Later(ByVal action As Action)
        Threading.ThreadPool.QueueUserWorkItem(Sub(state) action())
    End Sub

    ''' <summary>
    ''' Sends pricesUpdated for each tab with a market open, once each refresh interval.
    ''' </summary>
    Public Sub Run()
        Do
            Threading.Thread.Sleep(100)
            Dim due As New List(Of Integer)
            SyncLock gate
                For i As Integer = 0 To tabs.Count - 1
                    If tabs(i).market IsNot Nothing AndAlso Now >= tabs(i).nextUpdate Then
                        tabs(i).nextUpdate = Now.AddSeconds(tabs(i).refreshRate)
                        due.Add(i)
                    End If
                Next
            End SyncLock
            For Each i As Integer In due
                Fire(pricesUpdated, i)
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Adds the client's callback to those already set, so that every client connected gets it.
    ''' </summary>
    Private Sub Subscribe(ByRef target As [Delegate], ByVal client As [Delegate])
        SyncLock gate
            target = [Delegate].Combine(target, client)
        End SyncLock
    End Sub

    Public WriteOnly Property pricesUpdatedCallBack As pricesUpdatedDelegate Implements IRemote.pricesUpdatedCallBack
        Set(ByVal value As pricesUpdatedDelegate)
            Subscribe(pricesUpdated, value)
        End Set
    End Property

    Public WriteOnly Property betPlacedCallBack As betPlacedDelegate Implements IRemote.betPlacedCallBack
        Set(ByVal value As betPlacedDelegate)
            Subscribe(betPlaced, value)
        End Set
    End Property

    Public WriteOnly Property betsUpdatedCallBack As betsUpdatedDelegate Implements IRemote.betsUpdatedCallBack
        Set(ByVal value As betsUpdatedDelegate)
            Subscribe(betsUpdated, value)
        End Set
    End Property

    Public WriteOnly Property getMarketDepthCompleteCallBack As getMarketDepthCompleteDelegate Implements IRemote.getMarketDepthCompleteCallBack
        Set(ByVal value As getMarketDepthCompleteDelegate)
            Subscribe(depthComplete, value)
        End Set
    End Property

    Public WriteOnly Property getAllTradedVolumeCompleteCallBack As getAllTradedVolumeCompleteDelegate Implements IRemote.getAllTradedVolumeCompleteCallBack
        Set(ByVal value As getAllTradedVolumeCompleteDelegate)
            Subscribe(volumeComplete, value)
        End Set
    End Property

    Public WriteOnly Property soccerScoresUpdatedCallBack As soccerScoresUpdatedDelegate Implements IRemote.soccerScoresUpdatedCallBack
        Set(ByVal value As soccerScoresUpdatedDelegate)
            Subscribe(scoresUpdated, value)
        End Set
    End Property

    ' Account and market tree

    Public Function getUserName(ByVal ip As String) As String Implements IRemote.getUserName
        Return userName
    End Function

    Public Function baVersion() As String Implements IRemote.baVersion
        Return version
    End Function

    Public Function userCurrency() As String Implements IRemote.userCurrency
        Return currency
    End Function

    ''' <summary>
    ''' available|balance|exposure, where exposure is what the live bets on that exchange can lose.
    ''' </summary>
    Public Function getBalance(ByVal exchangeId As Integer, ByVal ip As String) As String Implements IRemote.getBalance
        SyncLock gate
            Dim exposure As Double = placed.Where(Function(b) Not b.cancelled AndAlso b.market.exchangeId = exchangeId).Sum(Function(b) b.liability)
            Dim total As Double = balances(exchangeId)
            Return Txt(total - exposure) & "|" & Txt(total) & "|" & Txt(0 - exposure)
        End SyncLock
    End Function

    Public Function getSports(ByVal ip As String) As Object() Implements IRemote.getSports
        SyncLock gate
            Return nodes.Where(Function(n) n.kind = "S").Select(Function(n) CObj(n.name & "|" & n.id)).ToArray()
        End SyncLock
    End Function

    Public Function getEvents(ByVal id As Double, ByVal ip As String) As Object() Implements IRemote.getEvents
        SyncLock gate
            Return nodes.Where(Function(n) n.kind <> "S" AndAlso n.parentId = id).Select(Function(n) CObj(Join(New String() {
                n.kind, n.name, n.id, DateText(n.start), n.exchangeId, n.turnInPlay, n.bsp}, "|"))).ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the data file again; tabs keep the markets they have open.
    ''' </summary>
    Public Function refreshMarkets(ByVal ip As String) As Boolean Implements IRemote.refreshMarkets
        Try
            Load()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' One tab

    Private Function FindMarket(ByVal marketId As String) As Node
        SyncLock gate
            Return nodes.Find(Function(n) n.kind = "M" AndAlso n.id.ToString = marketId)
        End SyncLock
    End Function

    ''' <summary>
    ''' Opens the market in the tab and sends its score, if it has one.
    ''' </summary>
    Private Function Open(ByVal tabIndex As Integer, ByVal market As Node) As String
        If market Is Nothing Then Return "Market not found"
        SyncLock gate
            tabs(tabIndex).market = market
            tabs(tabIndex).nextUpdate = Now
        End SyncLock
        If market.score IsNot Nothing Then
            Later(Sub() Fire(scoresUpdated, CInt(market.id), market.score(0), market.score(1), CInt(market.score(2)), CInt(market.score(3))))
        End If
        Return "OK"
    End Function

    Public Function openMarket(ByVal marketId As Integer, ByVal exchangeId As Integer, ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemote.openMarket
        Return Open(tabIndex, FindMarket(marketId.ToString))
    End Function

    Private Function MarketOf(ByVal tabIndex As Integer) As Node
        SyncLock gate
            Return tabs(tabIndex).market
        End SyncLock
    End Function

    Public Function getMarketId(ByVal tabIndex As Integer) As Integer Implements IRemote.getMarketId
        Dim m As Node = MarketOf(tabIndex)
        Return If(m Is Nothing, 0, CInt(m.id))
    End Function

    Public Function getMarketName(ByVal tabIndex As Integer) As String Implements IRemote.getMarketName
        Dim m As Node = MarketOf(tabIndex)
        Return If(m Is Nothing, "", m.name)
    End Function

    Public Function getStartTime(ByVal tabIndex As Integer) As Date Implements IRemote.getStartTime
        Dim m As Node = MarketOf(tabIndex)
        Return If(m Is Nothing, Nothing, m.start)
    End Function

    Public Function getCommissionRate(ByVal tabIndex As Integer) As Decimal Implements IRemote.getCommissionRate
        Dim m As Node = MarketOf(tabIndex)
        Return If(m Is Nothing, 0, m.commission)
    End Function

    Public Function getRefreshRate(ByVal ip As String, ByVal tabIndex As Integer) As Double Implements IRemote.getRefreshRate
        SyncLock gate
            Return tabs(tabIndex).refreshRate
        End SyncLock
    End Function

    Public Sub setRefreshRate(ByVal value As Double, ByVal ip As String, ByVal tabIndex As Integer) Implements IRemote.setRefreshRate
        SyncLock gate
            tabs(tabIndex).refreshRate = value
            tabs(tabIndex).nextUpdate = Now.AddSeconds(value)
        End SyncLock
    End Sub

    Public Function getKeepBetType(ByVal tabIndex As Integer) As Integer Implements IRemote.getKeepBetType
        SyncLock gate
            Return tabs(tabIndex).keepBetType
        End SyncLock
    End Function

    Public Sub setKeepBetType(ByVal value As Integer, ByVal ip As String, ByVal tabIndex As Integer) Implements IRemote.setKeepBetType
        SyncLock gate
            tabs(tabIndex).keepBetType = value
        End SyncLock
    End Sub

    Public Function getTabCount() As Integer Implements IRemote.getTabCount
        SyncLock gate
            Return tabs.Count
        End SyncLock
    End Function

    Public Function addTabPage() As Integer Implements IRemote.addTabPage
        SyncLock gate
            tabs.Add(New Tab)
            Return tabs.Count - 1
        End SyncLock
    End Function

    Public Function deleteTabPage(ByVal tabIndex As Integer) As Integer Implements IRemote.deleteTabPage
        SyncLock gate
            tabs.RemoveAt(tabIndex)
            Return tabs.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' One row a runner; liability and average price matched come from the matched bets on it.
    ''' </summary>
    Public Function prices(ByVal tabIndex As Integer) As String Implements IRemote.prices
        SyncLock gate
            Dim m As Node = tabs(tabIndex).market
            If m Is Nothing Then Return ""
            Dim inPlay As Boolean = m.turnInPlay = "True" AndAlso Now >= m.start
            Dim rows As New Text.StringBuilder
            For Each r As Runner In m.runners
                Dim matched As List(Of PlacedBet) = placed.FindAll(Function(b) b.runner Is r AndAlso b.matched)
                Dim size As Double = matched.Sum(Function(b) b.stake)
                Dim avg As Double = If(size = 0, 0, matched.Sum(Function(b) b.stake * b.avgPrice) / size)
                rows.Append(Join(New String() {r.name, r.back(4), r.back(5), r.back(2), r.back(3), r.back(0), r.back(1),
                    r.lay(0), r.lay(1), r.lay(2), r.lay(3), r.lay(4), r.lay(5), Txt(matched.Sum(Function(b) b.liability)),
                    r.reductionFactor, r.lastMatched, r.totalMatched, Txt(avg), inPlay.ToString, (m.status = "SUSPENDED").ToString,
                    (m.status = "CLOSED").ToString, If(r.nonRunner, "1", "0"), r.withdrawal, m.id, m.winners, m.delay, r.id}, "~") & "|")
            Next
            Return rows.ToString
        End SyncLock
    End Function

    Public Function horseForm(ByVal tabIndex As Integer) As String Implements IRemote.horseForm
        Dim m As Node = MarketOf(tabIndex)
        If m Is Nothing Then Return ""
        Return Join(m.runners.Select(Function(r) Join(New String() {r.name, r.form, r.saddleCloth, r.daysSinceLastRun,
            Join(r.meta.ToArray, Chr(10))}, "|")).ToArray, "~")
    End Function

    Public Function getSelectionName(ByVal selectionId As String, ByVal tabIndex As Integer) As String Implements IRemote.getSelectionName
        SyncLock gate
            Dim r As Runner = nodes.SelectMany(Function(n) n.runners).FirstOrDefault(Function(x) x.id.ToString = selectionId)
            Return If(r Is Nothing, "", r.name)
        End SyncLock
    End Function

    ''' <summary>
    ''' The market id, then a row a runner: id~0~total matched~last matched~0~reduction factor~0~0
    ''' and far, near and actual SP, then its depth levels.
    ''' </summary>
    Public Function getMarketDepth(ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean) As String Implements IRemote.getMarketDepth
        Dim m As Node = MarketOf(tabIndex)
        If m Is Nothing Then Return ""
        Dim data As String = m.id & String.Concat(m.runners.Select(Function(r) ":" & r.id & "~0~" & r.totalMatched & "~" &
            r.lastMatched & "~0~" & r.reductionFactor & "~0~0~0~0~0|" & Join(r.depth.ToArray, "~")))
        If Not waitForResult Then Later(Sub() Fire(depthComplete, data, "OK", tabIndex))
        Return data
    End Function

    ''' <summary>
    ''' A row a runner: id~0 and its BSP figures, then odds~amount for each price traded.
    ''' </summary>
    Public Function getAllTradedVolume(ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean) As String Implements IRemote.getAllTradedVolume
        Dim m As Node = MarketOf(tabIndex)
        If m Is Nothing Then Return ""
        Dim data As String = Join(m.runners.Select(Function(r) r.id & "~0~0~0~0" & String.Concat(r.volume.Select(Function(v) "|" & v))).ToArray, ":")
        If Not waitForResult Then Later(Sub() Fire(volumeComplete, data, "OK", tabIndex))
        Return data
    End Function

    ''' <summary>
    ''' There is no Excel here: the request is only reported.
    ''' </summary>
    Public Sub processExcelTriggers(ByVal workbookName As String, ByVal worksheetName As String) Implements IRemote.processExcelTriggers
        Console.WriteLine("Excel triggers of workbook " & workbookName & ", worksheet " & worksheetName)
    End Sub

    ' Bets

    ''' <summary>
    ''' Refuses a bet on no runner of the market, a stake of 0 or less, or odds outside 1.01 to 1000.
    ''' </summary>
    Private Function Check(ByVal b As PlacedBet) As String
        If b.runner Is Nothing Then Return "INVALID_SELECTION"
        If b.stake <= 0 Then Return "INVALID_STAKE"
        If b.price < 1.01 OrElse b.price > 1000 Then Return "INVALID_ODDS"
        Return "OK"
    End Function

    ''' <summary>
    ''' Gives the bet a new ref and matches it in full at the best price when its odds reach it.
    ''' </summary>
    Private Sub Record(ByVal b As PlacedBet)
        lastRef += 1
        b.ref = lastRef
        b.placedAt = Now
        Dim best As Double = Num(If(b.isLay, b.runner.lay(0), b.runner.back(0)))
        If best > 0 AndAlso If(b.isLay, b.price >= best, b.price <= best) Then
            b.matched = True
            b.avgPrice = best
            b.matchedAt = Now
        End If
        placed.Add(b)
    End Sub

    Private Function Row(ByVal b As PlacedBet) As String
        Return Join(New String() {b.runner.name, b.ref, DateText(b.placedAt), b.betType, Txt(b.stake),
            Txt(If(b.matched, b.avgPrice, b.price)), b.status, b.selectionId, "0", b.market.id}, "~")
    End Function

    Private Function Rows(ByVal market As Node) As String()
        SyncLock gate
            Return placed.Where(Function(b) b.market Is market AndAlso Not b.cancelled).Select(AddressOf Row).ToArray
        End SyncLock
    End Function

    Private Sub BetsChanged(ByVal tab As Tab, ByVal market As Node)
        Dim tabIndex As Integer
        SyncLock gate
            tabIndex = tabs.IndexOf(tab)
        End SyncLock
        Fire(betsUpdated, Rows(market), tabIndex, CInt(market.id), market.name)
    End Sub

    Private Function FindBet(ByVal ref As String) As PlacedBet
        Return placed.Find(Function(b) b.ref.ToString = ref)
    End Function

    Public Function placeBets(ByVal selecIds() As Integer, ByVal betTypes() As String, ByVal odds() As Double, ByVal stakes() As Double, ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean, ByVal tokens() As String, ByVal fillKillDelay As Double, ByVal keepBetType() As Byte) As String() Implements IRemote.placeBets
        Dim res(selecIds.Length - 1) As String
        Dim made As New List(Of PlacedBet)
        Dim t As Tab
        SyncLock gate
            t = tabs(tabIndex)
            If t.market Is Nothing Then Return Enumerable.Repeat("NO_MARKET", selecIds.Length).ToArray
            For i As Integer = 0 To selecIds.Length - 1
                Dim id As Integer = selecIds(i)
                Dim b As New PlacedBet With {.tab = t, .market = t.market, .runner = t.market.runners.Find(Function(r) r.id = id),
                    .selectionId = id, .betType = betTypes(i), .price = odds(i), .stake = stakes(i), .token = If(tokens Is Nothing, "", tokens(i))}
                b.result = Check(b)
                If b.result = "OK" Then Record(b)
                res(i) = If(b.ref = 0, b.result, b.ref.ToString)
                made.Add(b)
            Next
        End SyncLock
        Later(Sub()
                  For Each b As PlacedBet In made
                      Fire(betPlaced, b.ref, b.selectionId, b.avgPrice, If(b.matched, b.stake, 0), b.result, b.token, tabIndex)
                  Next
                  BetsChanged(t, t.market)
              End Sub)
        Return res
    End Function

    Private Function Field(ByVal betType As String, ByVal odds As Double, ByVal stake As Double, ByVal tabIndex As Integer) As String()
        Dim ids() As Integer = MarketOf(tabIndex).runners.Where(Function(r) Not r.nonRunner).Select(Function(r) r.id).ToArray
        Return placeBets(ids, Enumerable.Repeat(betType, ids.Length).ToArray, Enumerable.Repeat(odds, ids.Length).ToArray,
            Enumerable.Repeat(stake, ids.Length).ToArray, "", tabIndex, True, Nothing, -1, Nothing)
    End Function

    Public Function backField(ByVal odds As Double, ByVal stake As Double, ByVal ip As String, ByVal tabIndex As Integer) As String() Implements IRemote.backField
        Return Field("B", odds, stake, tabIndex)
    End Function

    Public Function layField(ByVal odds As Double, ByVal stake As Double, ByVal ip As String, ByVal tabIndex As Integer) As String() Implements IRemote.layField
        Return Field("L", odds, stake, tabIndex)
    End Function

    Public Function bets(ByVal tabIndex As Integer) As String Implements IRemote.bets
        Dim m As Node = MarketOf(tabIndex)
        Return String.Concat(Rows(m).Select(Function(r) r & "|"))
    End Function

    ''' <summary>
    ''' ref|avgPrice|betStatus|betType|betCategoryType|matchedDate|matchedSize|price|remainingSize|
    ''' requestedSize|selectionId|selectionName|profitAndLoss|marketId|errorCode
    ''' </summary>
    Public Function getBet(ByVal ip As String, ByVal ref As String, ByVal exchangeId As Integer) As String Implements IRemote.getBet
        SyncLock gate
            Dim b As PlacedBet = FindBet(ref)
            If b Is Nothing Then Return ref & "|0|||||0|0|0|0|0||0|0|BET_NOT_FOUND"
            Return Join(New String() {b.ref, Txt(b.avgPrice), b.status, b.betType, "E", If(b.matched, DateText(b.matchedAt), ""),
                Txt(If(b.matched, b.stake, 0)), Txt(b.price), Txt(If(b.status = "U", b.stake, 0)), Txt(b.stake), b.selectionId,
                b.runner.name, "0", b.market.id, "OK"}, "|")
        End SyncLock
    End Function

    ''' <summary>
    ''' Cancels an unmatched bet with that ref, odds and stake and places it again at the new odds
    ''' and stake under a new ref.
    ''' </summary>
    Public Function updateBet(ByVal ip As String, ByVal ref As String, ByVal oldOdds As Double, ByVal oldStake As Double, ByVal newOdds As Double, ByVal newStake As Double, ByVal exchangeId As Integer) As String Implements IRemote.updateBet
        Dim renewed As PlacedBet
        SyncLock gate
            Dim b As PlacedBet = FindBet(ref)
            If b Is Nothing Then Return "BET_NOT_FOUND"
            If b.status <> "U" OrElse b.price <> oldOdds OrElse b.stake <> oldStake Then Return "BET_NOT_UPDATABLE"
            renewed = New PlacedBet With {.tab = b.tab, .market = b.market, .runner = b.runner, .selectionId = b.selectionId,
                .betType = b.betType, .price = newOdds, .stake = newStake, .token = b.token}
            renewed.result = Check(renewed)
            If renewed.result <> "OK" Then Return renewed.result
            b.cancelled = True
            Record(renewed)
        End SyncLock
        Later(Sub() BetsChanged(renewed.tab, renewed.market))
        Return renewed.ref & "|" & Txt(oldStake) & "|OK"
    End Function

    ''' <summary>
    ''' Cancels the bet's unmatched stake and answers it; 0 when there is none.
    ''' </summary>
    Public Function cancelBet(ByVal ref As String, ByVal tabIndex As Integer, ByVal ip As String, ByVal eventId As Integer) As Double Implements IRemote.cancelBet
        Dim b As PlacedBet
        SyncLock gate
            b = FindBet(ref)
            If b Is Nothing OrElse b.status <> "U" Then Return 0
            b.cancelled = True
        End SyncLock
        Later(Sub() BetsChanged(b.tab, b.market))
        Return b.stake
    End Function

    Public Function cancelAllBets(ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemote.cancelAllBets
        Dim t As Tab
        Dim count As Integer
        SyncLock gate
            t = tabs(tabIndex)
            For Each b As PlacedBet In placed.Where(Function(x) x.market Is t.market AndAlso x.status = "U")
                b.cancelled = True
                count += 1
            Next
        End SyncLock
        If t.market IsNot Nothing Then Later(Sub() BetsChanged(t, t.market))
        Return "OK: " & count & " bets cancelled"
    End Function

    ' Quick-pick list, one a tab

    Public Function loadQuickPickList(ByVal marketType As Byte, ByVal ip As String, ByVal tabIndex As Integer, ByVal clearExisting As Boolean) As String Implements IRemote.loadQuickPickList
        SyncLock gate
            Dim t As Tab = tabs(tabIndex)
            If clearExisting Then t.quickPick.Clear()
            t.quickPick.AddRange(nodes.Where(Function(n) n.kind = "M" AndAlso n.quickPickType = marketType).OrderBy(Function(n) n.start))
            t.quickPickPos = -1
            Return "OK"
        End SyncLock
    End Function

    Public Function addMarketToQuickPick(ByVal ip As String, ByVal marketId As String, ByVal tabIndex As Integer) As Boolean Implements IRemote.addMarketToQuickPick
        Dim m As Node = FindMarket(marketId)
        If m Is Nothing Then Return False
        SyncLock gate
            tabs(tabIndex).quickPick.Add(m)
        End SyncLock
        Return True
    End Function

    Public Function clearQuickPick(ByVal ip As String, ByVal tabIndex As Integer) As Boolean Implements IRemote.clearQuickPick
        SyncLock gate
            tabs(tabIndex).quickPick.Clear()
            tabs(tabIndex).quickPickPos = -1
        End SyncLock
        Return True
    End Function

    Public Function setQuickPickAutoSelect(ByVal waitUntilAfterOff As Boolean, ByVal timeBeforeOff As Integer, ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemote.setQuickPickAutoSelect
        SyncLock gate
            tabs(tabIndex).waitUntilAfterOff = waitUntilAfterOff
            tabs(tabIndex).timeBeforeOff = timeBeforeOff
        End SyncLock
        Return "OK"
    End Function

    ''' <summary>
    ''' Opens the market of the tab's quick-pick list at the position that position picks.
    ''' </summary>
    Private Function OpenQuickPick(ByVal tabIndex As Integer, ByVal position As Func(Of Tab, Integer)) As String
        Dim m As Node
        SyncLock gate
            Dim t As Tab = tabs(tabIndex)
            Dim p As Integer = position(t)
            If p < 0 OrElse p >= t.quickPick.Count Then Return "No quick-pick market there"
            t.quickPickPos = p
            m = t.quickPick(p)
        End SyncLock
        Return Open(tabIndex, m)
    End Function

    Public Function openNextQuickPickMarket(ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemote.openNextQuickPickMarket
        Return OpenQuickPick(tabIndex, Function(t) t.quickPickPos + 1)
    End Function

    Public Function openPreviousQuickPickMarket(ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemote.openPreviousQuickPickMarket
        Return OpenQuickPick(tabIndex, Function(t) t.quickPickPos - 1)
    End Function

    Public Function openFirstQuickPickMarket(ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemote.openFirstQuickPickMarket
        Return OpenQuickPick(tabIndex, Function(t) 0)
    End Function

    Public Function openLastQuickPickMarket(ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemote.openLastQuickPickMarket
        Return OpenQuickPick(tabIndex, Function(t) t.quickPick.Count - 1)
    End Function
End Class
