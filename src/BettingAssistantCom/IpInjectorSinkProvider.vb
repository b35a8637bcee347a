' Inserts an IpInjectorSink into a .NET Remoting server channel sink chain. When the channel
' builds its sinks, CreateSink gets the following provider's sink and wraps it, so the injector
' sink runs ahead of the rest.
Imports System.Runtime.Remoting.Channels

Namespace Global.BettingAssistantCom
Friend Class IpInjectorSinkProvider
  Implements IServerChannelSinkProvider

  Private _nextProvider As IServerChannelSinkProvider

  'Tell .NET how to construct the object
  Public Sub New()

  End Sub

  'Also need this constructor for serialization to work.
  Public Sub New(ByVal properties As System.Collections.IDictionary, ByVal providerData As System.Collections.ICollection)
  End Sub

  Public Function CreateSink(ByVal channel As IChannelReceiver) As IServerChannelSink Implements IServerChannelSinkProvider.CreateSink

    ' The rest of the chain is built first so it can be wrapped. This needs Next to be assigned
    ' beforehand, or the call throws a NullReferenceException.
    Dim nextSink As IServerChannelSink = _nextProvider.CreateSink(channel)
    Return New IpInjectorSink(nextSink)

  End Function


  Public Property [Next]() As IServerChannelSinkProvider Implements IServerChannelSinkProvider.Next

    Get
      Return _nextProvider
    End Get

    Set(ByVal Value As IServerChannelSinkProvider)
      _nextProvider = Value
    End Set

  End Property


  ''' <summary>
  ''' Adds nothing to the channel data.
  ''' </summary>
  Public Sub GetChannelData(ByVal channelData As IChannelDataStore) Implements IServerChannelSinkProvider.GetChannelData

  End Sub
End Class
End Namespace
