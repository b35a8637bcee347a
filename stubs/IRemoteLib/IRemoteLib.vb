' Stand-in for the trading application's interface library: the remote interface that the
' application serves over IPC and that ComClass calls. It holds only the members ComClass uses.
Namespace IRemoteLib

  Public Delegate Sub pricesUpdatedDelegate(ByVal tabIndex As Integer)
  Public Delegate Sub betPlacedDelegate(ByVal ref As Long, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String, ByVal tabIndex As Integer)
  Public Delegate Sub betsUpdatedDelegate(ByVal bets() As String, ByVal tabIndex As Integer, ByVal marketId As Integer, ByVal marketName As String)
  Public Delegate Sub getMarketDepthCompleteDelegate(ByVal marketDepth As String, ByVal resultCode As String, ByVal tabIndex As Integer)
  Public Delegate Sub getAllTradedVolumeCompleteDelegate(ByVal tradedVolume As String, ByVal resultCode As String, ByVal tabIndex As Integer)
  Public Delegate Sub soccerScoresUpdatedDelegate(ByVal marketId As Integer, ByVal score As String, ByVal scorer As String, ByVal scorePeriod As Integer, ByVal scoreTime As Integer)

  Public Interface IRemoteLib
    WriteOnly Property pricesUpdatedCallBack As pricesUpdatedDelegate
    WriteOnly Property betPlacedCallBack As betPlacedDelegate
    WriteOnly Property betsUpdatedCallBack As betsUpdatedDelegate
    WriteOnly Property getMarketDepthCompleteCallBack As getMarketDepthCompleteDelegate
    WriteOnly Property getAllTradedVolumeCompleteCallBack As getAllTradedVolumeCompleteDelegate
    WriteOnly Property soccerScoresUpdatedCallBack As soccerScoresUpdatedDelegate

    ' Account and market tree
    Function getUserName(ByVal ip As String) As String
    Function baVersion() As String
    Function userCurrency() As String
    Function getBalance(ByVal exchangeId As Integer, ByVal ip As String) As String
    Function getSports(ByVal ip As String) As Object()
    Function getEvents(ByVal id As Double, ByVal ip As String) As Object()
    Function refreshMarkets(ByVal ip As String) As Boolean

    ' One tab
    Function openMarket(ByVal marketId As Integer, ByVal exchangeId As Integer, ByVal ip As String, ByVal tabIndex As Integer) As String
    Function getMarketId(ByVal tabIndex As Integer) As Integer
    Function getMarketName(ByVal tabIndex As Integer) As String
    Function getStartTime(ByVal tabIndex As Integer) As Date
    Function getCommissionRate(ByVal tabIndex As Integer) As Decimal
    Function getRefreshRate(ByVal ip As String, ByVal tabIndex As Integer) As Double
    Sub setRefreshRate(ByVal value As Double, ByVal ip As String, ByVal tabIndex As Integer)
    Function getKeepBetType(ByVal tabIndex As Integer) As Integer
    Sub setKeepBetType(ByVal value As Integer, ByVal ip As String, ByVal tabIndex As Integer)
    Function getTabCount() As Integer
    Function addTabPage() As Integer
    Function deleteTabPage(ByVal tabIndex As Integer) As Integer
    Function prices(ByVal tabIndex As Integer) As String
    Function horseForm(ByVal tabIndex As Integer) As String
    Function getSelectionName(ByVal selectionId As String, ByVal tabIndex As Integer) As String
    Function getMarketDepth(ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean) As String
    Function getAllTradedVolume(ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean) As String
    Sub processExcelTriggers(ByVal workbookName As String, ByVal worksheetName As String)

    ' Bets
    Function placeBets(ByVal selecIds() As Integer, ByVal betTypes() As String, ByVal odds() As Double, ByVal stakes() As Double, ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean, ByVal tokens() As String, ByVal fillKillDelay As Double, ByVal keepBetType() As Byte) As String()
    Function backField(ByVal odds As Double, ByVal stake As Double, ByVal ip As String, ByVal tabIndex As Integer) As String()
    Function layField(ByVal odds As Double, ByVal stake As Double, ByVal ip As String, ByVal tabIndex As Integer) As String()
    Function bets(ByVal tabIndex As Integer) As String
    Function getBet(ByVal ip As String, ByVal ref As String, ByVal exchangeId As Integer) As String
    Function updateBet(ByVal ip As String, ByVal ref As String, ByVal oldOdds As Double, ByVal oldStake As Double, ByVal newOdds As Double, ByVal newStake As Double, ByVal exchangeId As Integer) As String
    Function cancelBet(ByVal ref As String, ByVal tabIndex As Integer, ByVal ip As String, ByVal eventId As Integer) As Double
    Function cancelAllBets(ByVal ip As String, ByVal tabIndex As Integer) As String

    ' Quick-pick list, one a tab
    Function loadQuickPickList(ByVal marketType As Byte, ByVal ip As String, ByVal tabIndex As Integer, ByVal clearExisting As Boolean) As String
    Function addMarketToQuickPick(ByVal ip As String, ByVal marketId As String, ByVal tabIndex As Integer) As Boolean
    Function clearQuickPick(ByVal ip As String, ByVal tabIndex As Integer) As Boolean
    Function setQuickPickAutoSelect(ByVal waitUntilAfterOff As Boolean, ByVal timeBeforeOff As Integer, ByVal ip As String, ByVal tabIndex As Integer) As String
    Function openNextQuickPickMarket(ByVal ip As String, ByVal tabIndex As Integer) As String
    Function openPreviousQuickPickMarket(ByVal ip As String, ByVal tabIndex As Integer) As String
    Function openFirstQuickPickMarket(ByVal ip As String, ByVal tabIndex As Integer) As String
    Function openLastQuickPickMarket(ByVal ip As String, ByVal tabIndex As Integer) As String
  End Interface

End Namespace
