Namespace Global.BettingAssistantCom
Friend Class IpInjectorSink
  Implements IServerChannelSink

  Private _nextSink As IServerChannelSink

  Public Sub New(ByVal nextSink As IServerChannelSink)
    _nextSink = nextSink
  End Sub

  ''' <summary>
  ''' Puts the caller's IP address from the request's transport headers into the call context
  ''' under "ClientIPAddress", then hands the message on to the next sink.
  ''' </summary>
  Public Function ProcessMessage(ByVal sinkStack As IServerChannelSinkStack, ByVal requestMsg As IMessage, ByVal requestHeaders As ITransportHeaders, ByVal requestStream As IO.Stream, ByRef responseMsg As IMessage, ByRef responseHeaders As ITransportHeaders, ByRef responseStream As IO.Stream) As ServerProcessing Implements IServerChannelSink.ProcessMessage

    CallContext.SetData("ClientIPAddress", requestHeaders(CommonTransportKeys.IPAddress))
    Return _nextSink.ProcessMessage(sinkStack, requestMsg, requestHeaders, requestStream, responseMsg, responseHeaders, responseStream)

  End Function

  ''' <summary>
  ''' This sink pushes nothing on the stack, so responses pass straight back.
  ''' </summary>
  Public Sub AsyncProcessResponse(ByVal sinkStack As IServerResponseChannelSinkStack, ByVal state As Object, ByVal msg As IMessage, ByVal headers As ITransportHeaders, ByVal stream As IO.Stream) Implements IServerChannelSink.AsyncProcessResponse
    sinkStack.AsyncProcessResponse(msg, headers, stream)
  End Sub

  Public Function GetResponseStream(ByVal sinkStack As IServerResponseChannelSinkStack, ByVal state As Object, ByVal msg As IMessage, ByVal headers As ITransportHeaders) As IO.Stream Implements IServerChannelSink.GetResponseStream
    Return Nothing
  End Function

  Public ReadOnly Property NextChannelSink() As IServerChannelSink Implements IServerChannelSink.NextChannelSink
    Get
      Return _nextSink
    End Get
  End Property

  Public ReadOnly Property Properties() As IDictionary Implements IChannelSinkBase.Properties
    Get
      Return Nothing
    End Get
  End Property
End Class
End Namespace
