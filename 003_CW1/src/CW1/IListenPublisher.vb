Namespace CW1
''' <summary>Where the listen link sends the station's mixed receive audio and its data messages for listeners.</summary>
Public Interface IListenPublisher
    Event StateChanged(ByVal newState As ListenPublisherState, ByVal detail As String)
    Event Diagnostic(ByVal message As String)
    Event AudienceChanged(ByVal count As Integer)
    ReadOnly Property ListenerCount As Integer
    ReadOnly Property State As ListenPublisherState
    Function StartAsync(ByVal serverUrl As String, ByVal token As String) As Task
    Sub PushPcmFrame(ByVal pcm16Mono48k() As Byte)
    Sub PublishData(ByVal jsonUtf8() As Byte)
    Function StopAsync() As Task
End Interface
End Namespace
