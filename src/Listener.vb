''' <summary>
''' Acts as a remotable callback target. Each CallBack method re-raises its arguments unchanged as
''' the matching event, so local subscribers receive calls made on this object. betPlacedCallBack
''' and betsUpdatedCallBack log through ComClass.logDiagnostic before raising and log any exception
''' a handler throws. The other four callbacks swallow handler exceptions silently. Either way, a
''' failing subscriber never passes an exception back to the caller. InitializeLifetimeService
''' returns Nothing, which gives the remoted instance an infinite lease, so it is not disconnected
''' however long it sits idle between callbacks.
''' </summary>
Public Class Listener
  Inherits MarshalByRefObject

  Public Event betPlaced(ref As Long, selecId As Integer, avgPriceMatched As Double, sizeMatched As Double, resultCode As String, token As String, tabIndex As Integer)
  Public Event betsUpdated(bets() As String, tabIndex As Integer, marketId As Integer, marketName As String)
  Public Event pricesUpdated(tabIndex As Integer)
  Public Event getMarketDepthComplete(marketDepth As String, resultCode As String, tabIndex As Integer)
  Public Event getAllTradedVolumeComplete(tradedVolume As String, resultCode As String, tabIndex As Integer)
  Public Event soccerScoresUpdated(marketId As Integer, score As String, scorer As String, scorePeriod As Integer, scoreTime As Integer)

  Public Sub betPlacedCallBack(ByVal ref As Long, selecId As Integer, avgPriceMatched As Double, sizeMatched As Double, resultCode As String, token As String, tabIndex As Integer)
    Try
      ComClass.logDiagnostic("betPlacedCallBack called, ref:" & ref & ", tab index:" & tabIndex, Nothing)
      RaiseEvent betPlaced(ref, selecId, avgPriceMatched, sizeMatched, resultCode, token, tabIndex)
    Catch ex As Exception
      ComClass.logDiagnostic(ex.ToString, Nothing)
    End Try
  End Sub

  Public Sub betsUpdatedCallBack(ByVal bets() As String, tabIndex As Integer, marketId As Integer, marketName As String)
    Try
      ComClass.logDiagnostic("betsUpdatedlBack called, ref:TAB  index:" & tabIndex, Nothing)
      RaiseEvent betsUpdated(bets, tabIndex, marketId, marketName)
    Catch ex As Exception
      ComClass.logDiagnostic(ex.ToString, Nothing)
    End Try
  End Sub

  Public Sub pricesUpdatedCallBack(ByVal tabIndex As Integer)
    Try
      RaiseEvent pricesUpdated(tabIndex)
    Catch ex As Exception

    End Try
  End Sub

  Public Sub getMarketDepthCompleteCallBack(ByVal marketDepth As String, resultCode As String, tabIndex As Integer)
    Try
      RaiseEvent getMarketDepthComplete(marketDepth, resultCode, tabIndex)
    Catch ex As Exception

    End Try
  End Sub

  Public Sub getAllTradedVolumeCompleteCallBack(ByVal tradedVolume As String, resultCode As String, tabIndex As Integer)
    Try
      RaiseEvent getAllTradedVolumeComplete(tradedVolume, resultCode, tabIndex)
    Catch ex As Exception

    End Try
  End Sub

  Public Sub soccerScoresUpdatedCallBack(ByVal marketId As Integer, score As String, scorer As String, scorePeriod As Integer, scoreTime As Integer)
    Try
      RaiseEvent soccerScoresUpdated(marketId, score, scorer, scorePeriod, scoreTime)
    Catch ex As Exception

    End Try
  End Sub

  Public Overrides Function InitializeLifetimeService() As Object
    Return Nothing
  End Function


End Class
