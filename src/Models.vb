''' <summary>
''' Plain data containers with public fields and no behaviour, for bets, account balance, bet
''' details, bet update results, traded volume and market depth. Balance, UpdateBetResult and the
''' BetDetail ref start at zero or empty strings, so readers see defined values when nothing is
''' filled in. The other fields keep the .NET defaults of 0, False, Nothing or the minimum Date.
''' TradedVolumeSelection and MarketDepthSelection add per-selection totals plus an untyped Object
''' array, tradedVolumes or prices, which stays Nothing until assigned.
''' </summary>
Public Class Bet
  Public selection As String
  Public ref As String
  Public betDate As String
  Public betType As String
  Public stake As Double
  Public odds As Double
  Public matched As Boolean
  Public selectionId As Integer
  Public subMarket As Integer
  Public marketId As Integer
End Class

Public Class Balance
  Public availBalance As Double = 0.0
  Public balance As Double = 0.0
  Public exposure As Double = 0.0
End Class

Public Class BetDetail
  Public ref As String = ""
  Public marketId As Integer
  Public avgPrice As Double
  Public betStatus As String
  Public betType As String
  Public betCategoryType As String
  Public matchedDate As Date
  Public matchedSize As Double
  Public price As Double
  Public remainingSize As Double
  Public requestedSize As Double
  Public selectionId As Integer
  Public selectionName As String
  Public errorCode As String
  Public profitAndLoss As Double
End Class

Public Class UpdateBetResult
  Public newRef As String = ""
  Public stakeCancelled As Double = 0.0
  Public resultCode As String = ""
End Class

Public Class TradedVolume
  Public odds As Double
  Public totalBspBackMatchedAmount As Double
  Public totalBspLiabilityMatchedAmount As Double
  Public totalMatchedAmount As Double
End Class

Public Class TradedVolumeSelection
  Public selection As String
  Public actualBsp As Double
  Public totalBspBackMatchedAmount As Double
  Public totalBspLiabilityMatchedAmount As Double
  Public tradedVolumes() As Object
End Class

Public Class MarketDepth
  Public odds As Double
  Public backAmountAvailable As Double
  Public layAmountAvailable As Double
  Public totalBSPBackAmountAvailable As Double
  Public totalBSPLayAmountAvailable As Double
End Class

Public Class MarketDepthSelection
  Public selection As String
  Public totalAmountMatched As Double
  Public lastPriceMatched As Double
  Public handicap As Double
  Public reductionFactor As Double
  Public farSPPrice As Double
  Public nearSPPrice As Double
  Public actualSPPrice As Double
  Public prices() As Object
End Class
