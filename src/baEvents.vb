' Declares the callbacks a COM client receives as a dispatch-only interface, so late-bound clients
' can handle these events by name.
Imports System.Runtime.InteropServices
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface baEvents

#Region "Methods"

  Sub pricesUpdated()

  Sub betPlaced(ref As String, selecId As Integer, avgPriceMatched As Double, _
                                                                 sizeMatched As Double, resultCode As String, token As String)

  ''' <summary>
  ''' The bets array is passed ByRef together with an explicit count. Compared with Listener,
  ''' betPlaced here drops tabIndex and takes ref as a String.
  ''' </summary>
  Sub betsUpdated(ByRef bets() As Object, betsCount As Integer, tabIndex As Integer, marketId As Integer, marketName As String)

  Sub getMarketDepthComplete(marketDepth As Object, resultCode As String)

  Sub getAllTradedVolumeComplete(tradedVolume As Object, resultCode As String)

  Sub soccerScoresUpdated(marketId As Integer, score As String, scorer As String, scorePeriod As Integer, scoreTime As Integer)

#End Region

End Interface
