Namespace CW1
''' <summary>Takes the radio's bytes that arrive over the remote link, for a scope adapter.</summary>
Public Interface IRemoteScopeSink
    Sub HandleInboundBytes(ByVal data As Byte())
End Interface
End Namespace
