' A client of the library, as a COM client would use it: start the stand-in first (see README).
Module Example
    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses below attach ba_pricesUpdated and
    ''' ba_betPlaced to the ComClass events as soon as Main assigns ba.
    ''' </summary>
    Private WithEvents ba As ComClass
    ''' <summary>
    ''' ShowEvents sets this to the first market it meets while walking the sports tree. Main reads
    ''' it to open that market, so the walk has to run before that step.
    ''' </summary>
    Private market As BfEvent

    Sub Main()
        ba = New ComClass
        Console.WriteLine("User " & ba.getUserName() & ", available balance " & ba.getBalance(1).availBalance & " " & ba.userCurrency)
        For Each sport As BfSport In ba.getSports()
            Console.WriteLine(sport.sport)
            ' Each sport id starts a walk down its tree, and the two-space indent marks the first
            ' level below the sport.
            ShowEvents(sport.sportId, "  ")
        Next

        Console.WriteLine("Open " & market.eventName & ": " & ba.openMarket(market.eventId, market.exchangeId))
        For Each p As Price In ba.getPrices()
            Console.WriteLine("  " & p.selection & " back " & p.backOdds1 & " lay " & p.layOdds1)
        Next
        Dim first As Price = ba.getPrices()(0)
        Console.WriteLine("Back " & first.selection & " at " & first.backOdds1 & ": ref " & ba.placeBet(first.selectionId, "B", first.backOdds1, 2))
        ' Pauses 3.5 seconds so that events such as betPlaced can be handled and printed before
        ' the bets are listed.
        Threading.Thread.Sleep(3500)
        For Each b As Bet In ba.getBets()
            Console.WriteLine("  bet " & b.ref & ": " & b.betType & " " & b.stake & " on " & b.selection & " at " & b.odds & If(b.matched, ", matched", ", unmatched"))
        Next
        ' Disposes ba before End, because End stops the program at once.
        ba.dispose()
        End
    End Sub

    ''' <summary>
    ''' Prints the tree below a sport or event, and keeps the first market met.
    ''' </summary>
    Private Sub ShowEvents(ByVal id As Long, ByVal indent As String)
        For Each ev As BfEvent In ba.getEvents(id)
            If ev Is Nothing Then Continue For
            Console.WriteLine(indent & ev.eventName & If(ev.isMarket, " (market " & ev.eventId & ")", ""))
            If Not ev.isMarket Then
                ShowEvents(ev.eventId, indent & "  ")
            ElseIf market Is Nothing Then
                market = ev
            End If
        Next
    End Sub

    Private Sub ba_pricesUpdated() Handles ba.pricesUpdated
        Console.WriteLine("pricesUpdated at " & Now.ToLongTimeString)
    End Sub

    Private Sub ba_betPlaced(ByVal ref As String, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String) Handles ba.betPlaced
        Console.WriteLine("betPlaced: ref " & ref & ", " & sizeMatched & " matched at " & avgPriceMatched & ", " & resultCode)
    End Sub
End Module
