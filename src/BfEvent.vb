''' <summary>
''' Holds one event or market entry that is fixed at construction. Its name, id, start time and
''' exchange id can only be read, through properties, while turnInPlay and bspMarket stay public
''' fields that can be changed. isMarket is computed once as whether marketType equals "M", so any
''' other value, including Nothing, gives False. turnInPlay and bspMarket keep the raw strings
''' passed in, with no parsing.
''' </summary>
Public Class BfEvent
  Private event_ As String
  Private eventId_ As Long
  Private startTime_ As Date
  Private exchangeId_ As Integer
  Public ReadOnly isMarket As Boolean
  Public turnInPlay As String
  Public bspMarket As String

  Public Sub New( _
    eventValue As String, _
    eventIdValue As Long, _
    startTimeValue As Date, _
    exchangeId As Integer, _
    marketType As String, _
    turnInPlayValue As String, _
    bspMarketValue As String)

    event_ = eventValue
    eventId_ = eventIdValue
    startTime_ = startTimeValue
    exchangeId_ = exchangeId
    isMarket = (marketType = "M")
    turnInPlay = turnInPlayValue
    bspMarket = bspMarketValue
  End Sub

  Public ReadOnly Property eventName() As String
    Get
      Return event_
    End Get
  End Property

  Public ReadOnly Property eventId() As Long
    Get
      Return eventId_
    End Get
  End Property

  Public ReadOnly Property exchangeId() As Integer
    Get
      Return exchangeId_
    End Get
  End Property

  Public ReadOnly Property startTime() As Date
    Get
      Return startTime_
    End Get
  End Property
End Class
